' Declares a CodeBlock whose markup is parsed with the placeholder control builder.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

<System.Web.UI.ControlBuilder(GetType(Global.System.Web.UI.WebControls.PlaceHolderControlBuilder))> _
Public Class SecureCodeBlock
    Inherits CodeBlock

End Class
