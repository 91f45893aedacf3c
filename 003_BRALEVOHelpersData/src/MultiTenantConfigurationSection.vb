' Holds the multi-tenant options: a single-tenant switch, the parser key names, and the base and
' tenant connection string names with their resolved settings.
#Region " Imports "
Imports System.Configuration

#End Region

Public Class MultiTenantConfigurationSection
    Public Property ForceSingleTenant() As Boolean = False
    Public ConnectionStringParserSettings As ConnectionStringParserSettings
    Public Property TenantConnectionStringName() As String = ""
    Public Property TenantConnectionSetting() As ConnectionStringSettings = Nothing
    Public Property BaseConnectionStringName() As String = ""
    Public Property BaseConnectionSetting() As ConnectionStringSettings = Nothing


    ''' <summary>
    ''' The parser settings object must exist before the handler writes the optional key attributes
    ''' into its properties.
    ''' </summary>
    Public Sub New()
        ConnectionStringParserSettings = New ConnectionStringParserSettings()
    End Sub
End Class
