#Region " Imports "
Imports System
Imports System.Xml
Imports System.Configuration
#End Region

''' <summary>
''' Builds AuditConfigurationSection from the attributes of the audit section node.
''' </summary>
Public Class AuditConfigurationHandler
    Implements IConfigurationSectionHandler

#Region " IConfigurationSectionHandler Implementation "
    ''' <summary>
    ''' Method to create a Configuration Object based on the input XML;
    ''' called by the .NET Framework.
    ''' </summary>
    ''' <param name="parent">Parent object (used when creating a hierarchy of objects).</param>
    ''' <param name="configContext">Page level configuration object (HttpContext).</param>
    ''' <param name="section">XmlNode object that has the small section of the Web.config file that is relevant to this configuration object.</param>
    ''' <returns>Configuration object (AuditConfigurationSection in our case).</returns>
    ''' <remarks>This method is called by the .NET Framework and shouldn't be used by any other code.</remarks>
    Public Overridable Function Create(ByVal parent As Object, ByVal configContext As Object, ByVal section As XmlNode) As Object Implements IConfigurationSectionHandler.Create
        Dim hasErrors As Boolean = False
        Dim message As String = ""

        ' Every failure, including an invalid Boolean value, is rethrown as a
        ' ConfigurationErrorsException with a generic text. The specific reason is only in
        ' InnerException.
        Try
            ' A new section starts with SetApplicationContextInDatabase False, so a missing
            ' attribute keeps that default.
            Dim config As New AuditConfigurationSection()
            ' Attributes on <Audit> node

            ' Optional attribute: "SetApplicationContextInDatabase"
            ConfigurationParserHelper.GetBooleanValue(section, "SetApplicationContextInDatabase", config.SetApplicationContextInDatabase)

            If hasErrors = True Then
                ' There were one or more errors raise an exception
                Throw New ConfigurationErrorsException(message)
            End If

            Return config
        Catch ex As Exception
            ' Wrap exception in a ConfigurationErrorsException
            Throw New ConfigurationErrorsException("An error occured while reading the configuration for BRALEVO.Helpers.Data module.", ex)
        End Try
    End Function
#End Region
End Class
