' Stand-in for SQL Server's command (see SqlServerFactory.vb): rewrites the T-SQL text for SQLite and runs it
' on the connection's SQLite connection; a stored procedure runs the body that CREATE PROCEDURE kept.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Public Class SqlServerCommand
    Inherits DbCommand

    Private ReadOnly _inner As New SqliteCommand()
    Private ReadOnly _parameters As New SqlServerParameterCollection()
    Private _connection As SqlServerConnection

    Public Overrides Property CommandText As String
    Public Overrides Property CommandTimeout As Integer = 30
    Public Overrides Property CommandType As CommandType = CommandType.Text
    Public Overrides Property DesignTimeVisible As Boolean
    Public Overrides Property UpdatedRowSource As UpdateRowSource
    Protected Overrides Property DbTransaction As DbTransaction

    Protected Overrides Property DbConnection As DbConnection
        Get
            Return _connection
        End Get
        Set(value As DbConnection)
            _connection = CType(value, SqlServerConnection)
        End Set
    End Property

    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return _parameters
        End Get
    End Property

    Protected Overrides Function CreateDbParameter() As DbParameter
        Return New SqlServerParameter()
    End Function

    Public Overrides Sub Cancel()
        _inner.Cancel()
    End Sub

    Public Overrides Sub Prepare()
    End Sub

    ''' <summary>
    ''' Hands the rewritten text, the input parameters, the connection and the transaction on to the SQLite command.
    ''' </summary>
    Private Function Ready() As SqliteCommand
        _inner.Parameters.Clear()
        For Each p As DbParameter In _parameters
            If p.Direction = ParameterDirection.Input OrElse p.Direction = ParameterDirection.InputOutput Then
                Dim sp = _inner.Parameters.AddWithValue(If(p.ParameterName.StartsWith("@"), p.ParameterName, "@" & p.ParameterName), If(p.Value, DBNull.Value))
                If TryCast(p, SqlServerParameter)?.DbTypeSet Then sp.DbType = p.DbType
                ' SQL Server's date type keeps no time of day.
                If sp.DbType = DbType.Date AndAlso TypeOf sp.Value Is Date Then sp.Value = CDate(sp.Value).Date
            End If
        Next
        _inner.Connection = _connection.Inner
        _inner.Transaction = CType(DbTransaction, SqliteTransaction)
        _inner.CommandTimeout = CommandTimeout
        If CommandType = CommandType.StoredProcedure Then
            _inner.CommandText = TSql.ProcedureBody(_connection.Inner, CommandText, _inner.Parameters)
        Else
            _inner.CommandText = TSql.Rewrite(CommandText)
        End If
        ' A return value is SQL Server's own; the procedure's result is 0 when it ran.
        For Each p As DbParameter In _parameters
            If p.Direction = ParameterDirection.ReturnValue Then p.Value = 0
        Next
        Return _inner
    End Function

    Public Overrides Function ExecuteNonQuery() As Integer
        Dim cmd = Ready()
        If cmd.CommandText.Trim = "" Then Return -1
        Return cmd.ExecuteNonQuery()
    End Function

    Public Overrides Function ExecuteScalar() As Object
        Dim cmd = Ready()
        If cmd.CommandText.Trim = "" Then Return Nothing
        Return cmd.ExecuteScalar()
    End Function

    Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
        Return Ready().ExecuteReader(behavior)
    End Function
End Class
