Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Collections.Specialized

''' <summary>
''' This radio button renders its name as the raw GroupName, not a container-prefixed name, so
''' buttons in different naming containers form one group.
''' </summary>
<ToolboxData("<{0}:GroupRadioButton runat=server></{0}:GroupRadioButton>")> _
Public Class GroupRadioButton
    Inherits RadioButton
    Implements IPostBackDataHandler

    ''' <summary>
    ''' The value is unique per button, so the posted group value identifies which button was
    ''' checked. For example, UniqueID "ctl00$r1" with value "A" gives "ctl00$r1_A"; with no
    ''' value attribute it is just "ctl00$r1".
    ''' </summary>
    Private ReadOnly Property Value() As String
        Get
            Dim v As String = Me.Attributes("value")
            If v Is Nothing Then
                v = Me.UniqueID
            Else
                v = Me.UniqueID & "_" & v
            End If
            Return v
        End Get
    End Property

    ' Intercept the standard Render method to allow AddAttribute to stop
    ' the name attribute being written.
    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        Dim w As New GroupedRadioButtonTextWriter(writer, Me.GroupName, Me.Value)
        MyBase.Render(w)
    End Sub

    ' We load the value posted for our group name, but compare it with the
    ' value attribute we stored in Render(), not with the GroupName value.
    Private Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As System.Collections.Specialized.NameValueCollection) As Boolean Implements System.Web.UI.IPostBackDataHandler.LoadPostData
        Dim ret As Boolean = False
        ' The post data is read under the raw GroupName, matching the name written in Render,
        ' not postDataKey.
        Dim s As String = postCollection(Me.GroupName)
        If s IsNot Nothing AndAlso s = Me.Value Then
            ' The method returns True only when the button becomes checked. Becoming unchecked
            ' raises no change event.
            If Not Me.Checked Then
                Me.Checked = True
                ret = True
            End If
        Else
            If Me.Checked Then
                Me.Checked = False
            End If
        End If
        Return ret
    End Function


    Friend Class GroupedRadioButtonTextWriter
        Inherits HtmlTextWriter

        Private _GroupName As String
        Private _Value As String


        Public Sub New(ByVal baseWriter As HtmlTextWriter, ByVal groupName As String, ByVal value As String)
            MyBase.New(baseWriter)
            _GroupName = groupName
            _Value = value
        End Sub

        ' Override AddAttribute to prevent name and value attributes rendering
        Public Overrides Sub AddAttribute(ByVal key As System.Web.UI.HtmlTextWriterAttribute, ByVal value As String)
            Select Case key
                ' These empty cases discard the name and value the base control writes, so
                ' that only the forced ones appear.
                Case Is = HtmlTextWriterAttribute.Name
                Case Is = HtmlTextWriterAttribute.Value
                Case Else
                    MyBase.AddAttribute(key, value)
            End Select
        End Sub

        ' Mono writes the control's own attributes (a value="..." set in markup) by name.
        Public Overrides Sub AddAttribute(ByVal name As String, ByVal value As String)
            If Not {"name", "value"}.Contains(name.ToLowerInvariant) Then MyBase.AddAttribute(name, value)
        End Sub

        ' Override RenderBeginTag to force render our own name and value
        ' attributes.
        Public Overrides Sub RenderBeginTag(ByVal tagKey As System.Web.UI.HtmlTextWriterTag)
            ' Only the input tag gets the group name and value; the label and wrapper tags
            ' render unchanged.
            If tagKey = HtmlTextWriterTag.Input Then
                ForceAddAttribute(HtmlTextWriterAttribute.Name, _GroupName)
                ForceAddAttribute(HtmlTextWriterAttribute.Value, _Value)
            End If
            MyBase.RenderBeginTag(tagKey)
        End Sub

        ' A new method added to force render some attributes
        Public Sub ForceAddAttribute(ByVal key As System.Web.UI.HtmlTextWriterAttribute, ByVal value As String)
            MyBase.AddAttribute(key, value)
        End Sub
    End Class

End Class
