Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Partial Public Class _default
    Inherits RadAjaxPage

    ''' <summary>
    ''' Empty Load handler; the page adds nothing on load beyond its RadAjaxPage base.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub


End Class
