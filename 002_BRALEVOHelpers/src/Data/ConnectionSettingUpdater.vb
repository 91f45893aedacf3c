Namespace Data
''' <summary>
''' Rewrites the credentials, and optionally the server and database, inside a connection string,
''' using the key names from the parser settings it is built with.
''' </summary>
Public Class ConnectionSettingUpdater
    Public Property DataSource As String
    Public Property InitialCatalog As String
    Public Property LoginName As String
    Public Property Password As String
    ''' <summary>
    ''' Supplies every key name used by UpdateConnectionString, so it must not be Nothing when an
    ''' update runs.
    ''' </summary>
    Private ParserSettings As BRALEVO.Helpers.ConnectionStringParserSettings

    ''' <summary>
    ''' Private flag that makes a configuration element read-only; the lookup takes whichever of the
    ''' two field names the running framework defines, so that UpdateConnection can unlock entries
    ''' loaded from configuration.
    ''' </summary>
    Private Shared ReadOnlyFieldInfo As System.Reflection.FieldInfo = If(GetType(System.Configuration.ConfigurationElement).GetField("_bReadOnly", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance), GetType(System.Configuration.ConfigurationElement).GetField("readOnly", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance))

    Public Sub New(ParserSettings As BRALEVO.Helpers.ConnectionStringParserSettings, LoginName As String, Password As String)
        Me.ParserSettings = ParserSettings
        Me.LoginName = LoginName
        Me.Password = Password
    End Sub

    Public Sub New(ParserSettings As BRALEVO.Helpers.ConnectionStringParserSettings, InitialCatalog As String, LoginName As String, Password As String)
        Me.ParserSettings = ParserSettings
        Me.InitialCatalog = InitialCatalog
        Me.LoginName = LoginName
        Me.Password = Password
    End Sub


    Public Sub New(ParserSettings As BRALEVO.Helpers.ConnectionStringParserSettings, DataSource As String, InitialCatalog As String, LoginName As String, Password As String)
        Me.ParserSettings = ParserSettings
        Me.DataSource = DataSource
        Me.InitialCatalog = InitialCatalog
        Me.LoginName = LoginName
        Me.Password = Password
    End Sub

    ''' <summary>
    ''' Changes the passed object in place and returns that same instance, so the caller's reference
    ''' sees the new connection string.
    ''' </summary>
    Public Function UpdateConnection(conn As BRALEVO.Helpers.ConnectionStringSettings) As BRALEVO.Helpers.ConnectionStringSettings
        Dim newConnString As String = UpdateConnectionString(conn.ConnectionString)

        conn.ConnectionString = newConnString

        Return conn
    End Function

    ''' <summary>
    ''' Configuration entries loaded from a config file are read-only, and setting ConnectionString
    ''' on them throws unless the flag is cleared first.
    ''' </summary>
    Public Function UpdateConnection(conn As System.Configuration.ConnectionStringSettings) As System.Configuration.ConnectionStringSettings
        Dim newConnString As String = UpdateConnectionString(conn.ConnectionString)

        ' Clearing the flag must come before the assignment below.
        ReadOnlyFieldInfo.SetValue(conn, False)
        conn.ConnectionString = newConnString

        Return conn
    End Function


    ''' <summary>
    ''' The string is split on ";" and "=" into key/value pairs, changed, and joined back the same
    ''' way; for example, with DatabaseNameKey "Database" and InitialCatalog "c",
    ''' "Server=a;Database=b" keeps Server=a, gets Database=c, and gains user and password entries.
    ''' </summary>
    Public Function UpdateConnectionString(connString As String) As String
        Dim dicConnString As Dictionary(Of String, String) = Core.StringToDictionary(connString, "=", ";")

        ' Server and database are replaced only when the key already exists and the new value is
        ' non-empty; in VB, Nothing compares equal to "", so an unset property also leaves the key
        ' unchanged.
        If dicConnString.ContainsKey(ParserSettings.DatabaseSourceKey) And DataSource <> "" Then dicConnString(ParserSettings.DatabaseSourceKey) = DataSource
        If dicConnString.ContainsKey(ParserSettings.DatabaseNameKey) And Me.InitialCatalog <> "" Then dicConnString(ParserSettings.DatabaseNameKey) = InitialCatalog

        ' Username and password are always written and are added when absent, even if the new
        ' value is empty.
        dicConnString(ParserSettings.DatabaseUsernameKey) = LoginName
        dicConnString(ParserSettings.DatabasePasswordKey) = Password

        Dim newConnString As String = Core.DictionaryToString(dicConnString, "=", ";")

        Return newConnString
    End Function

End Class
End Namespace
