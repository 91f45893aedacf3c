' Page that saves a new adjustment session from the typed description and opens a per-session
' detail page when a grid row sends its details command.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI

Public Class AdjustmentSessions 
    Inherits Telerik.Web.UI.RadAjaxPage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
        End If
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Try

            Dim dic As New Dictionary(Of String, Object)
            dic.Add("SessionDescription", Me.txtDescription.Text)
            ' CreatedDate comes from the web server's clock at save time, not from user input.
            dic.Add("CreatedDate", DateTime.Now)
            BL.InventoryAdjustments.InsertInventoryAdjustments(dic)
            ' Rebinding makes the grid fetch its rows again, so the new session shows up.
            Me.rgSessions.DataBind()
            Me.txtDescription.Text = ""

        Catch ex As Exception
            ' If the insert or rebind fails, the clearing line is skipped and the typed
            ' description stays for another try.
            WebMsgBox.ShowError(ex.Message, True)
        End Try
    End Sub

    Private Sub rgSessions_ItemCommand(sender As Object, e As GridCommandEventArgs) Handles rgSessions.ItemCommand

        If e.CommandName = "ShowDetails" Then

            ' The row's command argument becomes the sessionid query value.
            Me.Response.Redirect("~/admin/CycleCount.aspx?sessionid=" & e.CommandArgument)

        End If
    End Sub
End Class
