' Declares a WebControl subclass that adds no members.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class WebCodeBlock
    Inherits WebControl

End Class
