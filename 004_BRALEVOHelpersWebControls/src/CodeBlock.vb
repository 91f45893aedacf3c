Imports System.Web.UI
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Web

''' <summary>
''' A container control for the HoverButton which allows it
''' to work correctly inside of ContentTemplate controls
''' for DetailsView, GridView etc. 
''' </summary>
Public Class CodeBlock
    Inherits Control
    Implements IAttributeAccessor
    ''' <summary>
    ''' Attributes collection - Make sure you turn off enableViewState for default Attributes collection!
    ''' </summary>
    <Browsable(True), _
     NotifyParentProperty(True), _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property Attributes As System.Web.UI.AttributeCollection
        Get
            Return _attributes
        End Get
        Set(value As System.Web.UI.AttributeCollection)
            _attributes = value
        End Set
    End Property

    ''' <summary>
    ''' Internal attributes collection and the StateBag behind it
    ''' </summary>
    Friend _attributes As System.Web.UI.AttributeCollection
    Friend attrBag As StateBag

    ''' <summary>
    ''' Private state bag used to store values
    ''' </summary>
    Friend stateBag As StateBag


    ''' <summary>
    '''  Default constructor. Don't forget to usethe Attributes collection, which doesn't use ViewState automatically in this control.
    ''' </summary>
    Public Sub New()
        stateBag = New StateBag(True)
        If IsTrackingViewState Then
            CType(stateBag, IStateManager).TrackViewState()
        End If
        attrBag = New StateBag(True)
        If IsTrackingViewState Then
            CType(attrBag, IStateManager).TrackViewState()
        End If
        _attributes = New System.Web.UI.AttributeCollection(attrBag)
    End Sub

    Private Sub SetAttribute(name As String, value As String) Implements IAttributeAccessor.SetAttribute
        _attributes(name) = value
    End Sub

    Private Function GetAttribute(name As String) As String Implements IAttributeAccessor.GetAttribute
        Return _attributes(name)
    End Function

End Class

Public Class CodeBlockContainer
    Inherits Control
End Class
