''' <summary>
''' Copies the name, connection string and provider from a System.Configuration connection string
''' entry into a new BRALEVO.Helpers.ConnectionStringSettings, and returns Nothing when given
''' Nothing.
''' </summary>
Public Module ConnectionStringConverter
    Public Function ToDDAConnectionStringSettings(inp As System.Configuration.ConnectionStringSettings) As BRALEVO.Helpers.ConnectionStringSettings
        If inp Is Nothing Then Return Nothing

        Return New BRALEVO.Helpers.ConnectionStringSettings(inp.Name, inp.ConnectionString, inp.ProviderName)
    End Function
End Module
