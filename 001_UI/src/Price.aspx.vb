''' <summary>
''' Inserts the entered price range text with the current time through BL.PriceRanges, then clears
''' the box and rebinds the grid. A failure shows its message in a message box, and page load does
''' nothing.
''' </summary>
Public Class Price
    Inherits Telerik.Web.UI.RadAjaxPage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            Dim myValues As New Dictionary(Of String, Object)
            myValues.Add("PriceRange", txtPriceRange.Text)
            myValues.Add("CreatedDate", Date.Now)
            BL.PriceRanges.InsertPriceRange(myValues)

            txtPriceRange.Text = ""
            rgPriceRanges.DataBind()
        Catch ex As Exception
            WebMsgBox.ShowError(ex.Message, True)
        End Try
    End Sub
End Class
