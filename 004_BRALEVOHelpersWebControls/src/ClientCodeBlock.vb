Imports System.Web.UI
Imports System.Runtime.InteropServices
Imports System.ComponentModel.Design
Imports System.Web

''' <summary>
''' A general-purpose client-code block.
''' </summary>
Public Class ClientCodeBlock
    Inherits CodeBlock

    ''' <summary>
    ''' You can render this control as a startup script
    ''' </summary>
    Private _StartupScript As Boolean
    Public Property StartupScript As Boolean
        Get
            Return Me._StartupScript
        End Get
        Set(ByVal value As Boolean)
            Me._StartupScript = value
        End Set
    End Property

    Public Enum ClientCodeBlockScopes
        Page
        Control
    End Enum

    ''' <summary>
    ''' You can render this block as either a page-level or control level block of code
    ''' </summary>
    Private _Scope As ClientCodeBlockScopes
    Public Property Scope As ClientCodeBlockScopes
        Get
            Return Me._Scope
        End Get
        Set(ByVal value As ClientCodeBlockScopes)
            Me._Scope = value
        End Set
    End Property

    ''' <summary>
    ''' This is a toggle that can be used to force the control client
    ''' script to be registered in the page even if a ScriptManager 
    ''' is detected on the page.
    ''' </summary>
    Private _ForcePageClientScript As Boolean
    Public Property ForcePageClientScript As Boolean
        Get
            Return Me._ForcePageClientScript
        End Get
        Set(ByVal value As Boolean)
            Me._ForcePageClientScript = value
        End Set
    End Property

    ''' <summary>
    ''' You can tell the control to output code that is only executed once and in some cases needs
    ''' to be associated with a client ID. You can choose to specify a key for the outputted
    ''' code to be unique or specify the outputted object (by default only if rendered from the control)
    ''' </summary>
    Private _Key As String
    Public Property Key As String
        Get
            Return Me._Key
        End Get
        Set(ByVal value As String)
            Me._Key = value
        End Set
    End Property

    Private flgDoNotOutput As Boolean

    Public Sub New()
        Me.StartupScript = False
        Me.Scope = ClientCodeBlockScopes.Page
        Me.ForcePageClientScript = False
        Me.Key = ""

        Me.flgDoNotOutput = False
    End Sub

    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        If Not Me.flgDoNotOutput Then
            MyBase.Render(writer)
        End If
    End Sub

    Private Sub ClientCodeBlock_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        Dim blockKey As String = Helpers.Core.ValueOrDefault(Me.Key, Me.ClientID).ToString()
        Dim currentManager As System.Web.UI.ScriptManager = System.Web.UI.ScriptManager.GetCurrent(Me.Page)
        Dim code As String

        code = Core.RenderControl(Me).Trim()

        If currentManager Is Nothing Or Me.ForcePageClientScript Then
            Me.flgDoNotOutput = True
            Me.DoClientScriptRegistration(blockKey, code)
        ElseIf currentManager.IsInAsyncPostBack Then
            Me.flgDoNotOutput = True
            Me.DoScriptManagerRegistration(blockKey, code)
        End If
    End Sub

    Public Sub DoClientScriptRegistration(ByVal key As String, ByVal code As String)
        If Me.Scope = ClientCodeBlockScopes.Page Then
            If Me.StartupScript Then
                Me.Page.ClientScript.RegisterStartupScript(GetType(Page), key, code, False)
            Else
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(Page), key, code, False)
            End If
        Else
            If Me.StartupScript Then
                Me.Page.ClientScript.RegisterStartupScript(Me.NamingContainer.GetType(), key, code, False)
            Else
                Me.Page.ClientScript.RegisterClientScriptBlock(Me.NamingContainer.GetType(), key, code, False)
            End If
        End If
    End Sub


    Public Sub DoScriptManagerRegistration(ByVal key As String, ByVal code As String)
        If Me.Scope = ClientCodeBlockScopes.Page Then
            If Me.StartupScript Then
                System.Web.UI.ScriptManager.RegisterStartupScript(Me.Page, GetType(Page), key, code, False)
            Else
                System.Web.UI.ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), key, code, False)
            End If
        Else
            If Me.StartupScript Then
                System.Web.UI.ScriptManager.RegisterStartupScript(Me.NamingContainer, Me.NamingContainer.GetType(), key, code, False)
            Else
                System.Web.UI.ScriptManager.RegisterClientScriptBlock(Me.NamingContainer, Me.NamingContainer.GetType(), key, code, False)
            End If
        End If
    End Sub

    Private Function RemoveScriptTags(ByVal code As String) As String
        Return Helpers.Core.StripHTML(code, True)
    End Function
End Class
