' Moves this block's rendered output into another control on the page. When RenderTo names a
' server ID, PreRender renders the block to a string and places it in a Literal inside that
' target. Render then writes nothing at the original position. With RenderTo empty, the block
' renders in place.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BRALEVO.Helpers

Public Class RenderToControl
    Inherits CodeBlock

    ''' <summary>
    ''' A 32-digit hex GUID is created once and kept in stateBag, so repeated reads return the same
    ''' Literal ID.
    ''' </summary>
    Private ReadOnly Property ControlID As String
        Get
            If stateBag("ID") Is Nothing Then stateBag("ID") = Guid.NewGuid.ToString("N")
            Return Core.ValueOrDefault(stateBag("ID"), "").ToString
        End Get
    End Property

    Public Property RenderTo As String
        Set(Value As String)
            If Value Is Nothing Then Value = ""
            stateBag("RenderTo") = Value
        End Set
        Get
            Return Core.ValueOrDefault(stateBag("RenderTo"), "").ToString
        End Get
    End Property

    Private Function RenderToString() As String
        flgRenderingToString = True
        Dim result As String = Core.RenderControl(Me)
        flgRenderingToString = False

        Return result
    End Function

    Protected Overrides Sub OnPreRender(e As EventArgs)
        MyBase.OnPreRender(e)

        ' A missing target throws with its ID in the message, and an existing Literal with this ID
        ' has its text replaced.
        If RenderTo <> "" Then
            Dim c As Control = Core.FindControlRecursiveServerID(Page, RenderTo)
            If c Is Nothing Then Throw New IndexOutOfRangeException("A control with the specified ID """ & RenderTo & """ in the RenderTo was not found.")

            Dim l As Literal = CType(c.FindControl(ControlID), Literal)
            If l Is Nothing Then
                l = New Literal() With {.ID = ControlID}
            End If
            l.Text = RenderToString()

            c.Controls.Add(l)
        End If
    End Sub

    ''' <summary>
    ''' Lets Render write output while RenderToString runs.
    ''' </summary>
    Private flgRenderingToString As Boolean = False

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        If RenderTo = "" Or flgRenderingToString Then
            MyBase.Render(writer)
        End If
    End Sub
End Class
