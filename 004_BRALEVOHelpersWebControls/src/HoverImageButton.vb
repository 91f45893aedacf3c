Imports System.ComponentModel
Imports System.Web.UI

Public Class HoverImageButton
    Inherits System.Web.UI.WebControls.ImageButton

#Region "Properties"

    ''' <summary>
    ''' Gets or sets the hover image url.
    ''' </summary>
    <Browsable(True), Category("Appearance"), Themeable(True), Bindable(True), Localizable(True)> _
    Public Overridable Property HoverImageUrl() As String
        Get
            ' Both null and empty come back as String.Empty, never Nothing.
            Dim imgHover = ViewState("HoverImageUrl")
            If (imgHover IsNot Nothing AndAlso Not String.IsNullOrEmpty(imgHover.ToString)) Then Return DirectCast(imgHover, String)
            Return String.Empty
        End Get
        Set(ByVal value As String)
            ViewState("HoverImageUrl") = value
        End Set
    End Property

#End Region ' Properties

#Region " ASP.NET Control "

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        ' The attributes are set at render time, so they use the final URLs after any later
        ' property changes. ResolveUrl turns "~/" paths into paths the browser can use. Without a
        ' hover image the button keeps its own image.
        If Me.HoverImageUrl <> "" Then
            MyBase.Attributes("onmouseover") = "this.src='" & Page.ResolveUrl(Me.HoverImageUrl) & "';"
            MyBase.Attributes("onmouseout") = "this.src='" & Page.ResolveUrl(Me.ImageUrl) & "';"
        End If
        MyBase.Render(writer)
    End Sub

#End Region ' ASP.NET Control

End Class
