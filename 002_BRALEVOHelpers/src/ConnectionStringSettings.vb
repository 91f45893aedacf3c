''' <summary>
''' Serializable holder with settable name, connection string and provider name; the two-argument
''' constructor leaves the provider Nothing, and the parameterless one leaves all three properties
''' Nothing.
''' </summary>
<System.Serializable()> _
Public Class ConnectionStringSettings
    Public Property Name As String
    Public Property ConnectionString As String
    Public Property ProviderName As String

    Public Sub New()
    End Sub

    Public Sub New(name As String, connectionString As String)
        Me.Name = name
        Me.ConnectionString = connectionString
    End Sub

    Public Sub New(name As String, connectionString As String, providerName As String)
        Me.Name = name
        Me.ConnectionString = connectionString
        Me.ProviderName = providerName
    End Sub

End Class
