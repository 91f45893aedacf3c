''' <summary>
''' Page whose load handler is empty, so it adds no behavior of its own.
''' </summary>
Public Class Clients
    Inherits Telerik.Web.UI.RadAjaxPage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
