Imports System.Web.UI
Imports BRALEVO.Helpers.Web.ControlAdapters

''' <summary>
''' One page using each control of BRALEVO.Helpers.Web.Controls; its view state is kept in the ASP.NET cache.
''' </summary>
Public Class _Default
    Inherits Page

    Protected WithEvents btnChoose As Global.System.Web.UI.WebControls.Button
    Protected WithEvents lblChosen As Global.System.Web.UI.WebControls.Label
    Protected WithEvents rbSmall As Global.BRALEVO.Helpers.Web.Controls.GroupRadioButton
    Protected WithEvents rbLarge As Global.BRALEVO.Helpers.Web.Controls.GroupRadioButton
    Protected WithEvents lblVisits As Global.System.Web.UI.WebControls.Label

    Private _persister As PageStatePersister

    Protected Overrides ReadOnly Property PageStatePersister As PageStatePersister
        Get
            If _persister Is Nothing Then _persister = New HttpCachePageStatePersister(Me)
            Return _persister
        End Get
    End Property

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The count lives only in view state: it goes up only if the state came back from the cache.
        ViewState("visits") = CInt(If(ViewState("visits"), 0)) + 1
        lblVisits.Text = "Requests in this view state: " & ViewState("visits").ToString
    End Sub

    Private Sub btnChoose_Click(sender As Object, e As EventArgs) Handles btnChoose.Click
        lblChosen.Text = If(rbSmall.Checked, "Small", If(rbLarge.Checked, "Large", "none")) & " chosen"
    End Sub
End Class
