' Reads three configuration sections once, in the shared constructor, and hands out the same
' cached objects through read-only shared properties. The first access to any member of the class
' triggers all three loads.
#Region " Imports "
Imports System.Configuration
#End Region

Public Class ApplicationConfiguration
#Region " Configuration "
    ''' <summary>
    ''' Each field stays Nothing when its section is absent from the configuration file, so the
    ''' matching property then returns Nothing.
    ''' </summary>
    Private Shared _AuditConfiguration As AuditConfigurationSection
    Private Shared _DirectDataAccessConfiguration As DirectDataAccessConfigurationSection
    Private Shared _MultiTenantConfiguration As MultiTenantConfigurationSection

    Public Shared ReadOnly Property AuditConfiguration() As AuditConfigurationSection
        Get
            Return _AuditConfiguration
        End Get
    End Property

    Public Shared ReadOnly Property DirectDataAccessConfiguration() As DirectDataAccessConfigurationSection
        Get
            Return _DirectDataAccessConfiguration
        End Get
    End Property

    Public Shared ReadOnly Property MultiTenantConfiguration() As MultiTenantConfigurationSection
        Get
            Return _MultiTenantConfiguration
        End Get
    End Property

#End Region

    ''' <summary>
    ''' If reading any section throws, the exception surfaces as a TypeInitializationException, and
    ''' the class stays unusable for the rest of the process.
    ''' </summary>
    Shared Sub New()
        ' Load the various Configurations
        _AuditConfiguration = CType(ConfigurationManager.GetSection("BRALEVO.Configuration/Data/Audit"), AuditConfigurationSection)
        _DirectDataAccessConfiguration = CType(ConfigurationManager.GetSection("BRALEVO.Configuration/Data/DirectDataAccess"), DirectDataAccessConfigurationSection)
        _MultiTenantConfiguration = CType(ConfigurationManager.GetSection("BRALEVO.Configuration/Data/MultiTenant"), MultiTenantConfigurationSection)
    End Sub
End Class
