#Region " Imports "
Imports System
Imports System.Xml
Imports System.Configuration
#End Region

''' <summary>
''' Each getter removes the attribute it reads from the node, so reading the same name twice on
''' one node finds nothing the second time. The removed node is returned, and Nothing means the
''' attribute was absent.
''' </summary>
Public Class ConfigurationParserHelper

#Region " Public Shared Methods "
    ''' <summary>
    ''' Method to validate the enum value of the specified attribute of the specified node.
    ''' </summary>
    ''' <param name="_node">XmlNode object</param>
    ''' <param name="_attribute">Attribute name.</param>
    ''' <param name="_enumType">Type of enum.</param>
    ''' <param name="_val">Return value.</param>
    ''' <returns>XmlNode object.</returns>
    Public Shared Function GetEnumValue(ByVal _node As XmlNode, ByVal _attribute As String, ByVal _enumType As Type, ByRef _val As Integer) As XmlNode
        ' Get and remove the attribute from the XmlNode
        Dim _attributeNode As XmlNode = _node.Attributes.RemoveNamedItem(_attribute)
        If _attributeNode IsNot Nothing Then
            ' Matches against member names only, case included, so a numeric string does not
            ' pass.
            If [Enum].IsDefined(_enumType, _attributeNode.Value) = False Then
                Throw New ConfigurationErrorsException(" Invalid Value. """ & _attributeNode.Value & """ is not a valid value for this property. Valid values can be " & BRALEVO.Helpers.Core.Concat([Enum].GetNames(_enumType), _
                 """", """", " or ", Nothing) & ".")
            End If
            _val = CInt([Enum].Parse(_enumType, _attributeNode.Value))
        End If
        Return _attributeNode
    End Function

    ''' <summary>
    ''' Method to parse getting string value from the specified attribute of the specified node.
    ''' </summary>
    ''' <param name="_node">XmlNode object</param>
    ''' <param name="_attribute">Attribute name.</param>
    ''' <param name="_val">Return value.</param>
    ''' <returns>XmlNode object.</returns>
    ''' <remarks>Method doesn't fire exception if attribute doesn't exist.</remarks>
    Public Shared Function GetStringValue(ByVal _node As XmlNode, ByVal _attribute As String, ByRef _val As String) As XmlNode
        ' Get and remove the attribute from the XmlNode
        Dim _attributeNode As XmlNode = _node.Attributes.RemoveNamedItem(_attribute)
        ' When the attribute is absent, _val is left untouched and the caller's default
        ' survives. A property passed ByRef is written back either way.
        If _attributeNode IsNot Nothing Then
            _val = _attributeNode.Value
        End If
        Return _attributeNode
    End Function

    ''' <summary>
    ''' Method to parse getting bool value from the specified attribute of the specified node.
    ''' </summary>
    ''' <param name="_node">XmlNode object</param>
    ''' <param name="_attribute">Attribute name.</param>
    ''' <param name="_val">Return value.</param>
    ''' <returns>XmlNode object.</returns>
    Public Shared Function GetBooleanValue(ByVal _node As XmlNode, ByVal _attribute As String, ByRef _val As Boolean) As XmlNode
        ' Get and remove the attribute from the XmlNode
        Dim _attributeNode As XmlNode = _node.Attributes.RemoveNamedItem(_attribute)
        If _attributeNode IsNot Nothing Then
            ' Make sure the value is valid
            If Boolean.TryParse(_attributeNode.Value, _val) = False Then
                Throw New ConfigurationErrorsException(" Invalid Value. """ & _attributeNode.Value & """ is not a valid Boolean value. The value for attribute """ & _attribute & """ can be ""True"" or ""False"" only.")
            End If
        End If
        Return _attributeNode
    End Function
#End Region

End Class
