' Stand-in for SQL Server's sqlcmd (see SqlServerFactory.vb): runs a T-SQL script file against a SQLite database
' file, creating the file when it is missing.
'   mono SqlServerStandIn.exe <database file> <script.sql>
Imports Mono.Data.Sqlite

Public Module Program
    Public Function Main(args As String()) As Integer
        If args.Length <> 2 Then
            Console.Error.WriteLine("usage: SqlServerStandIn.exe <database file> <script.sql>")
            Return 2
        End If
        Using connection As New SqliteConnection("Data Source=" & args(0) & SqlServerConnection.Options)
            connection.Open()
            TSql.RunScript(connection, IO.File.ReadAllText(args(1)))
        End Using
        Return 0
    End Function
End Module
