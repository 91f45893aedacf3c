#Region " Imports "
Imports System
Imports System.Xml
Imports System.Configuration
#End Region

''' <summary>
''' Builds DirectDataAccessConfigurationSection. Both DefaultConnectionStringName and
''' DefaultTenantConnectionStringName are required, and each must name an entry in the
''' connectionStrings section.
''' </summary>
Public Class DirectDataAccessConfigurationHandler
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
        ' hasErrors lets both attributes be checked before a single exception is raised.
        Dim hasErrors As Boolean = False
        Dim message As String = ""

        ' All failures end up wrapped by the outer Catch, so callers see the generic message
        ' and the specific one is in InnerException.
        Try
            Dim config As New DirectDataAccessConfigurationSection()

            Dim DefaultConnectionStringNameAttribute As XmlNode = ConfigurationParserHelper.GetStringValue(section, "DefaultConnectionStringName", config.DefaultConnectionStringName)

            ' Nothing here means the attribute is absent. An empty value still takes the Else
            ' path.
            If DefaultConnectionStringNameAttribute Is Nothing Then
                hasErrors = True
                message = "You must specify a connection string name using the ""DefaultConnectionStringName"" attribute or specify the connection string directly using the ""DefaultConnectionStringName"" attribute. "
            Else
                ' No need to check the structure of the connection string.
                Try
                    ' Here's just see if the connectio string name exists or not
                    If ConfigurationManager.ConnectionStrings(config.DefaultConnectionStringName) Is Nothing Then
                        hasErrors = True
                        message = "The DefaultConnectionStringName """ & config.DefaultConnectionStringName & """ you have specified was not found. You must specify a Valid connection string name using the ""DefaultConnectionStringName"" attribute."
                    Else
                        ' Read settings from ConnectionStringSettings and assign to DefaultConnectionString
                        config.DefaultConnectionString = ConnectionStringConverter.ToDDAConnectionStringSettings(ConfigurationManager.ConnectionStrings(config.DefaultConnectionStringName))
                    End If
                Catch ex As Exception
                    ' Any exception from the lookup or the conversion is reported as a missing
                    ' name, and the original exception is dropped.
                    hasErrors = True
                    message = "The DefaultConnectionStringName """ & config.DefaultConnectionStringName & """ you have specified was not found. You must specify a Valid connection string name using the ""DefaultConnectionStringName"" attribute."
                End Try
            End If
            ' Checked even when the default connection failed, so both attributes are always
            ' consumed before the combined check.
            Dim DefaultTenantConnectionStringNameAttribute As XmlNode = ConfigurationParserHelper.GetStringValue(section, "DefaultTenantConnectionStringName", config.DefaultTenantConnectionStringName)

            If DefaultTenantConnectionStringNameAttribute Is Nothing Then
                hasErrors = True
                message = "You must specify a connection string name using the ""DefaultTenantConnectionStringName"" attribute or specify the connection string directly using the ""ConnectionString"" attribute. "
            Else
                ' No need to check the structure of the connection string.
                Try
                    ' Here's just see if the connectio string name exists or not
                    If ConfigurationManager.ConnectionStrings(config.DefaultTenantConnectionStringName) Is Nothing Then
                        hasErrors = True
                        message = "The DefaultTenantConnectionStringName """ & config.DefaultTenantConnectionStringName & """ you have specified was not found. You must specify a Validconnection string name using the ""ConnectionStringName"" attribute."
                    Else
                        ' Read settings from ConnectionStringSettings and assign to DefaultTenantConnectionString
                        config.DefaultTenantConnectionString = ConnectionStringConverter.ToDDAConnectionStringSettings(ConfigurationManager.ConnectionStrings(config.DefaultTenantConnectionStringName))
                    End If
                Catch ex As Exception
                    hasErrors = True
                    message = "The DefaultTenantConnectionStringName """ & config.DefaultTenantConnectionStringName & """ you have specified was not found. You must specify a Validconnection string name using the ""ConnectionStringName"" attribute."
                End Try
            End If

            ' message is overwritten by each failure, so when both names fail only the tenant
            ' error is reported.
            If hasErrors = True Then
                ' There were one or more errors raise an exception
                Throw New ConfigurationErrorsException(message)
            End If

            ' Returned only when both named entries were found and converted.
            Return config
        Catch ex As Exception
            ' Wrap exception in a ConfigurationErrorsException
            Throw New ConfigurationErrorsException("An error occured while reading the configuration for BRALEVO.Helpers.Data module.", ex)
        End Try
    End Function
#End Region
End Class
