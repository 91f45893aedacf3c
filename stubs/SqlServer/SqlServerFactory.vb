' Stand-in for SQL Server (System.Data.SqlClient), which can't be had here: an ADO.NET provider that hands
' every command on to SQLite through Mono.Data.Sqlite, after rewriting the T-SQL forms that the program
' sends and SQLite lacks (see TSql.vb). Registered in a configuration file under system.data/DbProviderFactories.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Public Class SqlServerFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New SqlServerFactory()

    Public Overrides Function CreateConnection() As DbConnection
        Return New SqlServerConnection()
    End Function

    Public Overrides Function CreateCommand() As DbCommand
        Return New SqlServerCommand()
    End Function

    Public Overrides Function CreateParameter() As DbParameter
        Return New SqlServerParameter()
    End Function
End Class

''' <summary>
''' A connection to a SQLite database file: "Data Source=path" (|DataDirectory| allowed). GUIDs are kept as text.
''' </summary>
Public Class SqlServerConnection
    Inherits DbConnection

    Friend ReadOnly Inner As New SqliteConnection()
    Private _connectionString As String = ""

    ''' <summary>
    ''' GUIDs as text; readers and writers on other connections don't block each other, as on SQL Server.
    ''' </summary>
    Friend Const Options As String = ";BinaryGUID=False;Journal Mode=WAL"

    Public Overrides Property ConnectionString As String
        Get
            Return _connectionString
        End Get
        Set(value As String)
            _connectionString = value
            Inner.ConnectionString = value & Options
        End Set
    End Property

    Public Overrides ReadOnly Property Database As String
        Get
            Return Inner.Database
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource As String
        Get
            Return Inner.DataSource
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String
        Get
            Return Inner.ServerVersion
        End Get
    End Property

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return Inner.State
        End Get
    End Property

    Public Overrides Sub Open()
        Inner.Open()
        OnStateChange(New StateChangeEventArgs(ConnectionState.Closed, ConnectionState.Open))
    End Sub

    Public Overrides Sub Close()
        If Inner.State = ConnectionState.Closed Then Return
        Inner.Close()
        OnStateChange(New StateChangeEventArgs(ConnectionState.Open, ConnectionState.Closed))
    End Sub

    Public Overrides Sub ChangeDatabase(databaseName As String)
        Inner.ChangeDatabase(databaseName)
    End Sub

    Private _transaction As SqliteTransaction

    Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
        ' SQL Server refuses a second transaction on a connection while one is open (Mono.Data.Sqlite would nest it);
        ' a transaction's Connection is Nothing once it is committed or rolled back.
        If _transaction?.Connection IsNot Nothing Then Throw New InvalidOperationException("SqlConnection does not support parallel transactions.")
        _transaction = Inner.BeginTransaction(isolationLevel)
        Return _transaction
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New SqlServerCommand() With {.Connection = Me}
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Close()
            Inner.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
