#Region " Imports "
Imports System
Imports System.Xml
Imports System.Configuration
#End Region

''' <summary>
''' Builds MultiTenantConfigurationSection. ForceSingleTenant and the four key attributes are
''' optional. BaseConnectionStringName and TenantConnectionStringName are required and must name
''' entries in the connectionStrings section.
''' </summary>
Public Class MultiTenantConfigurationHandler
    Implements IConfigurationSectionHandler

#Region " IConfigurationSectionHandler Implementation "
    ''' <summary>
    ''' Method to create a Configuration Object based on the input XML;
    ''' called by the .NET Framework.
    ''' </summary>
    ''' <param name="parent">Parent object (used when creating a hierarchy of objects).</param>
    ''' <param name="configContext">Page level configuration object (HttpContext).</param>
    ''' <param name="section">XmlNode object that has the small section of the Web.config file that is relevant to this configuration object.</param>
    ''' <returns>Configuration object.</returns>
    ''' <remarks>This method is called by the .NET Framework and shouldn't be used by any other code.</remarks>
    Public Overridable Function Create(ByVal parent As Object, ByVal configContext As Object, ByVal section As XmlNode) As Object Implements IConfigurationSectionHandler.Create
        Dim hasErrors As Boolean = False
        Dim message As String = ""

        ' An invalid ForceSingleTenant value or any validation failure leaves through the
        ' outer Catch with the generic MultiTenant message. The specific text is in
        ' InnerException.
        Try
            ' The four key attributes below write through ByRef into
            ' ConnectionStringParserSettings, which the section constructor creates. An absent
            ' attribute leaves that object's own default.
            Dim config As New MultiTenantConfigurationSection()

            ' Attributes on the section node

            ' Optional attribute: "ForceSingleTenant"
            ConfigurationParserHelper.GetBooleanValue(section, "ForceSingleTenant", config.ForceSingleTenant)

            ' Optional attribute: "DatabaseSourceKey"
            ConfigurationParserHelper.GetStringValue(section, "DatabaseSourceKey", config.ConnectionStringParserSettings.DatabaseSourceKey)

            ' Optional attribute: "DatabaseNameKey"
            ConfigurationParserHelper.GetStringValue(section, "DatabaseNameKey", config.ConnectionStringParserSettings.DatabaseNameKey)

            ' Optional attribute: "DatabaseUsernameKey"
            ConfigurationParserHelper.GetStringValue(section, "DatabaseUsernameKey", config.ConnectionStringParserSettings.DatabaseUsernameKey)

            ' Optional attribute: "DatabasePasswordKey"
            ConfigurationParserHelper.GetStringValue(section, "DatabasePasswordKey", config.ConnectionStringParserSettings.DatabasePasswordKey)

            ' Required attribute: "BaseConnectionStringName"
            Dim baseConnectionStringNameAttribute As XmlNode = ConfigurationParserHelper.GetStringValue(section, "BaseConnectionStringName", config.BaseConnectionStringName)

            ' Nothing means the attribute is absent, and BaseConnectionStringName then keeps
            ' its default empty string.
            If baseConnectionStringNameAttribute Is Nothing Then
                hasErrors = True
                message = "You must specify a connection string name using the ""BaseConnectionStringName"" attribute or specify the connection string directly using the ""DefaultConnectionStringName"" attribute. "
            Else
                ' No need to check the structure of the connection string.
                Try
                    ' Here's just see if the connectio string name exists or not
                    If ConfigurationManager.ConnectionStrings(config.BaseConnectionStringName) Is Nothing Then
                        hasErrors = True
                        message = "The BaseConnectionStringName """ & config.BaseConnectionStringName & """ you have specified was not found. You must specify a Valid connection string name using the ""TenantConnectionStringName"" attribute. "
                    Else
                        ' Read settings from ConnectionStringSettings and assign to BaseConnectionSetting
                        config.BaseConnectionSetting = ConnectionStringConverter.ToDDAConnectionStringSettings(ConfigurationManager.ConnectionStrings(config.BaseConnectionStringName))
                    End If
                Catch ex As Exception
                    ' Lookup or conversion exceptions are reported as a missing name, and the
                    ' original exception is discarded.
                    hasErrors = True
                    message = "The BaseConnectionStringName """ & config.BaseConnectionStringName & """ you have specified was not found. You must specify a Valid connection string name using the ""TenantConnectionStringName"" attribute. "
                End Try
            End If

            ' Required attribute: "TenantConnectionStringName"
            Dim tenantConnectionStringNameAttribute As XmlNode = ConfigurationParserHelper.GetStringValue(section, "TenantConnectionStringName", config.TenantConnectionStringName)

            ' Validated even when the base check failed, so a single run covers both names.
            If tenantConnectionStringNameAttribute Is Nothing Then
                hasErrors = True
                message = "You must specify a connection string name using the ""TenantConnectionStringName"" attribute or specify the connection string directly using the ""DefaultConnectionStringName"" attribute. "
            Else
                ' No need to check the structure of the connection string.
                Try
                    ' Here's just see if the connectio string name exists or not
                    If ConfigurationManager.ConnectionStrings(config.TenantConnectionStringName) Is Nothing Then
                        hasErrors = True
                        message = "The TenantConnectionStringName """ & config.TenantConnectionStringName & """ you have specified was not found. You must specify a Valid connection string name using the ""TenantConnectionStringName"" attribute. "
                    Else
                        ' Read settings from ConnectionStringSettings and assign to TenantConnectionSetting
                        config.TenantConnectionSetting = ConnectionStringConverter.ToDDAConnectionStringSettings(ConfigurationManager.ConnectionStrings(config.TenantConnectionStringName))
                    End If
                Catch ex As Exception
                    hasErrors = True
                    message = "The TenantConnectionStringName """ & config.TenantConnectionStringName & """ you have specified was not found. You must specify a Valid connection string name using the ""TenantConnectionStringName"" attribute. "
                End Try
            End If

            ' Each failure overwrites message, so with both names wrong only the tenant error
            ' is thrown.
            If hasErrors = True Then
                ' There were one or more errors raise an exception
                Throw New ConfigurationErrorsException(message)
            End If
            ' Reaching here means both BaseConnectionSetting and TenantConnectionSetting were
            ' assigned from existing entries.
            Return config
        Catch ex As Exception
            ' Wrap exception in a ConfigurationErrorsException
            Throw New ConfigurationErrorsException("An error occured while reading the configuration for the MultiTenant Data module.", ex)
        End Try
    End Function
#End Region
End Class
