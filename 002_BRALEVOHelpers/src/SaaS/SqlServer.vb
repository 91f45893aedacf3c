Namespace SaaS
''' <summary>
''' Produces T-SQL text for backup, restore, login and user creation; nothing is executed here, and
''' the caller runs the returned script.
''' </summary>
Public Class SqlServer
    ''' <summary>
    ''' Chooses between the two embedded restore scripts; backup and the login or user statements
    ''' ignore it.
    ''' </summary>
    Private version As SqlServerVersions

    Public Enum SqlServerVersions
        Version2005
        Version2008
    End Enum

    Public Sub New(ServerVersion As SqlServerVersions)
        Me.version = ServerVersion
    End Sub

    ''' <summary>
    ''' Brackets an identifier and doubles any "]" inside it so it stays one name, for example "a]b"
    ''' becomes "[a]]b]"; Nothing becomes "[]".
    ''' </summary>
    Private Shared Function QuoteName(name As String) As String
        Return "[" & If(name, "").Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Loads an SQL script embedded in this assembly and fills in its placeholders; if the resource
    ''' name is missing, GetManifestResourceStream returns Nothing and the StreamReader constructor
    ''' throws.
    ''' </summary>
    Public Function PerformBackup_GetSQL(BackupPathWithFileName As String, DatabaseName As String) As String
        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly

        Dim resourceName As String = ""
        resourceName = "BRALEVO.Helpers.BackupDatabase.SQL.ALL.sql"

        Dim sqlQuery As String = ""
        Using rs As New System.IO.StreamReader(asm.GetManifestResourceStream(resourceName))
            sqlQuery = rs.ReadToEnd

            ' The script holds each value in a string literal, so its quotes are doubled.
            sqlQuery = sqlQuery.Replace("<DATABASE_TO_BACKUP>", If(DatabaseName, "").Replace("'", "''"))
            sqlQuery = sqlQuery.Replace("<PATH_TO_BACKUP_WITH_FILEEXTENSION>", If(BackupPathWithFileName, "").Replace("'", "''"))
        End Using

        Return sqlQuery
    End Function

    ''' <summary>
    ''' Uses the same fill-in approach as the backup method, with a per-version script and one more
    ''' placeholder for the target file path.
    ''' </summary>
    Public Function PerformRestore_GetSQL(BackupFilePath As String, RestoreToDatabaseName As String, RestorePath As String) As String
        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly

        Dim resourceName As String = ""
        ' Any version other than Version2005 uses the 2008 script.
        If version = SqlServerVersions.Version2005 Then
            resourceName = "BRALEVO.Helpers.RestoreDatabase.SQL.2005.sql"
        Else
            resourceName = "BRALEVO.Helpers.RestoreDatabase.SQL.2008.sql"
        End If

        Dim sqlQuery As String = ""
        Using rs As New System.IO.StreamReader(asm.GetManifestResourceStream(resourceName))
            sqlQuery = rs.ReadToEnd

            ' The script holds each value in a string literal, so its quotes are doubled.
            sqlQuery = sqlQuery.Replace("<RESTORE_TO_DATABASENAME>", If(RestoreToDatabaseName, "").Replace("'", "''"))
            ' Trailing slashes and backslashes are trimmed before "/" and the database name are
            ' added, for example "D:\Data\" with "Shop" gives "D:\Data/Shop". Unlike the other
            ' arguments, RestorePath is not defaulted and must not be Nothing.
            sqlQuery = sqlQuery.Replace("<PATH_TO_RESTORE_WITHOUT_FILEEXTENSION>", (RestorePath.TrimEnd("/\".ToCharArray) & "/" & RestoreToDatabaseName).Replace("'", "''"))
            sqlQuery = sqlQuery.Replace("<PATH_TO_BACKUP_WITH_FILEEXTENSION>", If(BackupFilePath, "").Replace("'", "''"))
        End Using

        Return sqlQuery
    End Function

    ''' <summary>
    ''' Switches to master and creates a login for an existing Windows account; both names go
    ''' through QuoteName.
    ''' </summary>
    Public Function CreateWindowsLogin_GetSQL(LoginName As String, DefaultDatabase As String) As String
        Dim sql As String = "USE master" & vbCrLf & _
            "CREATE LOGIN " & QuoteName(LoginName) & " FROM WINDOWS, DEFAULT_DATABASE = " & QuoteName(DefaultDatabase) & " " & vbCrLf

        Return sql
    End Function

    ''' <summary>
    ''' The password is embedded as a string literal with its single quotes doubled, while the names
    ''' are bracket-quoted; the default database is master unless given.
    ''' </summary>
    Public Function CreateLogin_GetSQL(LoginName As String, Password As String, Optional DefaultDatabase As String = "master") As String
        Dim sql As String = "USE master " & vbCrLf & _
            "CREATE LOGIN " & QuoteName(LoginName) & " WITH PASSWORD = '" & If(Password, "").Replace("'", "''") & "', DEFAULT_DATABASE = " & QuoteName(DefaultDatabase) & vbCrLf

        Return sql
    End Function

    ''' <summary>
    ''' Switches to the target database and maps a new user to an existing login, with dbo as its
    ''' default schema.
    ''' </summary>
    Public Function CreateUser_GetSQL(DatabaseName As String, LoginName As String, Username As String) As String
        Dim sql As String = "USE " & QuoteName(DatabaseName) & " " & vbCrLf & _
            "CREATE USER " & QuoteName(Username) & " FOR LOGIN " & QuoteName(LoginName) & " WITH DEFAULT_SCHEMA = [dbo] " & vbCrLf

        Return sql
    End Function
End Class
End Namespace
