' A dashboard page whose load handler does nothing.
Imports Telerik.Web.UI

Public Class dashboard
    Inherits Global.Telerik.Web.UI.RadAjaxPage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
