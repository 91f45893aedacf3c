''' <summary>
''' Lists categories in a grid that is bound on first load, and on save sends the typed name and the
''' current time to the business layer.
''' </summary>
Public Class Categories
    Inherits Telerik.Web.UI.RadAjaxPage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            rgCategories.DataBind()
        End If
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click

        Try

            Dim dicFields As New Dictionary(Of String, Object)
            dicFields.Add("CategoryName", txtCategoryName.Text)
            dicFields.Add("CreatedDate", Date.Now)

            UI.BL.Categories.InsertCategory(dicFields)

            ' Rebinding after the insert shows the new row; if anything fails, the text box keeps
            ' its value.
            rgCategories.DataBind()
            txtCategoryName.Text = ""

        Catch ex As Exception
            WebMsgBox.ShowError(ex.Message, True)
        End Try

    End Sub

End Class
