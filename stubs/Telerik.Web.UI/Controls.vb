' Stand-in for Telerik UI for ASP.NET AJAX (Telerik.Web.UI), a commercial library that no registry serves.
' It holds only the members that the UI's code and markup use, each on ASP.NET's own control of that kind.
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>A page of the application (the AJAX part is not stood in for).</summary>
Public Class RadAjaxPage
    Inherits Page
End Class

''' <summary>The page's script manager: ASP.NET's ScriptManager, which registers startup scripts.</summary>
Public Class RadScriptManager
    Inherits ScriptManager
End Class

''' <summary>AJAX settings holders; the page posts back in full, so they render nothing.</summary>
Public Class RadAjaxManager
    Inherits Control
End Class

Public Class RadAjaxManagerProxy
    Inherits Control
End Class

Public Class RadAjaxLoadingPanel
    Inherits Control
End Class

''' <summary>A text box for numbers; Value is Nothing while the text is empty or not a number.</summary>
Public Class RadNumericTextBox
    Inherits TextBox

    Public Property Value As Double?
        Get
            Dim d As Double
            If Double.TryParse(Text, d) Then Return d
            Return Nothing
        End Get
        Set(value As Double?)
            Text = If(value.HasValue, value.Value.ToString, "")
        End Set
    End Property
End Class

''' <summary>A file posted by an upload control.</summary>
Public MustInherit Class UploadedFile
    Public MustOverride ReadOnly Property FileName As String
    Public MustOverride ReadOnly Property ContentType As String
    Public MustOverride ReadOnly Property ContentLength As Long
    Public MustOverride ReadOnly Property InputStream As Stream
End Class
