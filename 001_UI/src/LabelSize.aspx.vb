''' <summary>
''' Lists label sizes in a grid bound on first load. Saving inserts the text box value as a new size
''' with the current time through BL.LabelSizes, then clears the box and rebinds, and any error is
''' shown in a message box.
''' </summary>
Public Class LabelSize
    Inherits Telerik.Web.UI.RadAjaxPage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Me.IsPostBack Then
            rgLabelSizes.DataBind()
        End If
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            Dim myValues As New Dictionary(Of String, Object)
            myValues.Add("LabelSize", txtLabelSizes.Text)
            myValues.Add("CreatedDate", Date.Now)
            BL.LabelSizes.InsertLabelSize(myValues)

            txtLabelSizes.Text = ""
            rgLabelSizes.DataBind()
        Catch ex As Exception
            WebMsgBox.ShowError(ex.Message, True)
        End Try
    End Sub
End Class
