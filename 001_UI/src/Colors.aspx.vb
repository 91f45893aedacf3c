''' <summary>
''' Lists colors in a grid that is bound on first load, and on save passes the typed color and the
''' current time to the business layer.
''' </summary>
Public Class Colors
    Inherits Telerik.Web.UI.RadAjaxPage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            rgColors.DataBind()
        End If
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click

        Try

            Dim dicFields As New Dictionary(Of String, Object)
            dicFields.Add("Color", txtColor.Text)
            dicFields.Add("CreatedDate", Date.Now)

            UI.BL.Colors.InsertColor(dicFields)

            rgColors.DataBind()
            txtColor.Text = ""

        Catch ex As Exception
            ' Errors from the insert or the rebind are shown as a message, and the typed color
            ' stays in place.
            WebMsgBox.ShowError(ex.Message, True)
        End Try

    End Sub

End Class
