''' <summary>
''' Page that lists inventory in a grid and saves a new entry from the chosen product, typed
''' quantity and current time.
''' </summary>
Public Class ProductInventory
    Inherits Telerik.Web.UI.RadAjaxPage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' Binds only on the first request; later postbacks rebind after each save.
            rgProductInventory.DataBind()
        End If
    End Sub

#Region "button events"

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Try
            Dim params As New Dictionary(Of String, Object)
            params.Add("ProductID", ddlProducts.SelectedValue)
            params.Add("Quantity", txtQuantity.Text)
            params.Add("CreatedDate", DateTime.Now)

            BL.Inventory.InsertInventory(params)

            ' Rebinding shows the new row; inputs reset only when the insert succeeds, since a
            ' failure jumps to the catch and keeps them.
            rgProductInventory.DataBind()
            txtQuantity.Text = ""
            ddlProducts.SelectedIndex = 0
        Catch ex As Exception
            WebMsgBox.ShowError(ex.Message, True)
        End Try
    End Sub

#End Region


End Class
