' Declares an HTML container control that adds nothing to its base.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class HTMLCodeBlock
    Inherits HtmlControls.HtmlContainerControl

End Class
