Namespace Data
Public Module CoreFunctions
    ''' <summary>
    ''' Builds a one-off ConnectionSettingUpdater and applies it to ConnectionSetting, which is
    ''' changed in place and returned.
    ''' </summary>
    Public Function GetUpdatedConnectionSetting(ParserSettings As BRALEVO.Helpers.ConnectionStringParserSettings, ConnectionSetting As BRALEVO.Helpers.ConnectionStringSettings, DatabaseSourceName As String, DatabaseName As String, DatabaseUsername As String, DatabasePassword As String) As BRALEVO.Helpers.ConnectionStringSettings
        ' A non-empty source name goes into the updater as DataSource.
        If DatabaseSourceName <> "" Then
            Dim connUpdater As New BRALEVO.Helpers.Data.ConnectionSettingUpdater(ParserSettings, DatabaseSourceName, DatabaseName, DatabaseUsername, DatabasePassword)
            Return connUpdater.UpdateConnection(ConnectionSetting)
        Else
            ' Without a source name, the updater's DataSource stays Nothing, so the existing
            ' server entry is kept; an empty DatabaseName likewise keeps the existing database.
            Dim connUpdater As New BRALEVO.Helpers.Data.ConnectionSettingUpdater(ParserSettings, DatabaseName, DatabaseUsername, DatabasePassword)
            Return connUpdater.UpdateConnection(ConnectionSetting)
        End If
    End Function
End Module
End Namespace
