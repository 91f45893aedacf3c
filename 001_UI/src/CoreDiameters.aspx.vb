''' <summary>
''' Lists core diameters in a grid that is bound on first load, and on save passes the typed value,
''' still as text, with the current time to the business layer.
''' </summary>
Public Class CoreDiameters
    Inherits Telerik.Web.UI.RadAjaxPage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Postbacks skip this bind, and the save handler rebinds after each insert.
        If Not IsPostBack Then
            rgCoreDiameter.DataBind()
        End If
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click

        Try

            Dim dicFields As New Dictionary(Of String, Object)
            dicFields.Add("CoreDiameter", txtCoreDiameter.Text)
            dicFields.Add("CreatedDate", Date.Now)

            UI.BL.CoreDiameters.InsertCoreDiameter(dicFields)

            rgCoreDiameter.DataBind()
            txtCoreDiameter.Text = ""

        Catch ex As Exception
            WebMsgBox.ShowError(ex.Message, True)
        End Try

    End Sub

End Class
