' Carries the default and tenant connection string names together with the settings the handler
' resolved from those names.
#Region " Imports "
Imports System.Configuration
#End Region

Public Class DirectDataAccessConfigurationSection
    Public Property DefaultConnectionStringName() As String
    Public Property DefaultConnectionString() As ConnectionStringSettings
    Public Property DefaultTenantConnectionStringName() As String
    Public Property DefaultTenantConnectionString() As ConnectionStringSettings
End Class
