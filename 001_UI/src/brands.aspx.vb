' Page that saves a new brand name with the current server time and then refreshes the brands
' grid.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI

Public Class Brands 
    Inherits Telerik.Web.UI.RadAjaxPage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Try
            Dim dic As New Dictionary(Of String, Object)
            dic.Add("BrandName", Me.txtBrand.Text)
            dic.Add("CreatedDate", DateTime.Now)
            BL.Brands.InsertBrand(dic)
            ' The box is cleared before the rebind, so only a failed insert keeps the typed name.
            Me.txtBrand.Text = ""
            Me.rgBrands.DataBind()
        Catch ex As Exception
            WebMsgBox.ShowError(ex.Message, True)
        End Try
    End Sub
End Class
