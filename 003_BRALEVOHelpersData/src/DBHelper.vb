' Wraps provider-neutral ADO.NET access around one connection-string setting. The provider factory
' named by its ProviderName creates connections and commands. GetCommand and ValidateCommand fill
' in the timeout and, if needed, a new connection. The Execute methods then open that connection,
' run the command and by default close it again. Each run also records a rough SQL category in
' ActiveSQLType, and the timeout and category are instance state that every later call sees and
' overwrites.
Imports System.Configuration
Imports System.Data
Imports System.Data.Common
Imports BRALEVO.Helpers.Data.ApplicationConfiguration

Public Class DBHelper
#Region "private _ConnectionString [property]"
    Public Property ConnectionString As ConnectionStringSettings
#End Region

#Region "DefaultTimeout [property]"
    ''' <summary>
    ''' Used by ValidateCommand for every command; GetCommand can replace it from the app setting,
    ''' and the new value then sticks for all later commands on this instance.
    ''' </summary>
    Public Property DefaultTimeout As Integer = 30
#End Region

#Region " constructor: Default (with app config) "
    Public Sub New()
        MyBase.new()
        Try
            ConnectionString = BRALEVO.Helpers.Data.ApplicationConfiguration.DirectDataAccessConfiguration.DefaultConnectionString
            Initialize()
        Catch ex As Exception
            Throw
        End Try
    End Sub
#End Region
#Region " constructor: ConnectionString name "
    Public Sub New(ConnectionStringName As String)
        MyBase.New()

        Try
            ' A Nothing result from the converter is turned into a ConfigurationErrorsException
            ' that names the requested string, rather than failing later at first use.
            ConnectionString = ConnectionStringConverter.ToDDAConnectionStringSettings(Core.GetConnectionString(ConnectionStringName))
            If ConnectionString Is Nothing Then Throw New ConfigurationErrorsException("Invalid ConnectionStringName """ & ConnectionStringName & """")
            Initialize()
        Catch ex As Exception
            Throw
        End Try
    End Sub
#End Region

#Region " constructor: ConnectionString Settings "
    Public Sub New(ConnectionString As ConnectionStringSettings)
        MyBase.New()

        Try
            Me.ConnectionString = ConnectionString
            If Me.ConnectionString Is Nothing Then Throw New ConfigurationErrorsException("Invalid ConnectionString object.")
            Initialize()
        Catch ex As Exception
            Throw
        End Try
    End Sub
#End Region

#Region "Initialize [sub]"
    ''' <summary>
    ''' Copies the audit flag when an audit configuration exists; otherwise
    ''' SetApplicationContextInDatabase keeps its current value, False for a new instance.
    ''' </summary>
    Public Sub Initialize()
        If AuditConfiguration IsNot Nothing Then
            SetApplicationContextInDatabase = AuditConfiguration.SetApplicationContextInDatabase
        End If
    End Sub
#End Region

#Region "SetApplicationContextInDatabase [property]"
    Public Property SetApplicationContextInDatabase As Boolean
#End Region
#Region "ActiveSQLType [property]"
    Public ReadOnly Property ActiveSQLType As SQLCommandTypes
        Get
            Return _currentType
        End Get
    End Property
#End Region
#Region "SetActiveSQLType [sub]"
    ''' <summary>
    ''' A forced type other than UNKNOWN wins outright. Callers pass Nothing for non-procedures,
    ''' which converts to UNKNOWN, the enum's zero value, so text detection runs.
    ''' </summary>
    Private Sub SetActiveSQLType(sql As String, Optional forceType As SQLCommandTypes = SQLCommandTypes.UNKNOWN)
        If forceType <> SQLCommandTypes.UNKNOWN Then
            _currentType = forceType
            Exit Sub
        End If

        Dim s As Boolean = False
        Dim d As Boolean = False
        Dim u As Boolean = False
        Dim x As Boolean = False

        ' A keyword counts wherever it appears followed by a space, in any case and at any
        ' position.
        If sql.IndexOf("SELECT ", StringComparison.OrdinalIgnoreCase) >= 0 Then s = True
        If sql.IndexOf("UPDATE ", StringComparison.OrdinalIgnoreCase) >= 0 Then u = True
        If sql.IndexOf("DELETE ", StringComparison.OrdinalIgnoreCase) >= 0 Then d = True
        If sql.IndexOf("EXEC ", StringComparison.OrdinalIgnoreCase) >= 0 Then x = True

        ' Precedence is EXEC or UPDATE plus DELETE, then UPDATE, DELETE, SELECT. For example,
        ' "UPDATE t SET a = 1 WHERE id IN (SELECT id FROM s)" sets u and s and yields UPDATE,
        ' while "exec p" yields COMPLEX.
        If x Or (u And d) Then
            _currentType = SQLCommandTypes.COMPLEX
        ElseIf (u) Then
            _currentType = SQLCommandTypes.UPDATE
        ElseIf (d) Then
            _currentType = SQLCommandTypes.DELETE
        ElseIf (s) Then
            _currentType = SQLCommandTypes.SELECT
        Else
            _currentType = SQLCommandTypes.UNKNOWN
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Holds the category of the most recent command handled by GetCommand or an Execute method on
    ''' this instance.
    ''' </summary>
    Private _currentType As SQLCommandTypes = SQLCommandTypes.UNKNOWN

#Region "ConnectionCreated [event]"
    ''' <summary>
    ''' Raised by GetConnection after the connection string is set but before the connection is
    ''' opened, so handlers can adjust it.
    ''' </summary>
    Public Event ConnectionCreated(ByVal conn As DbConnection, ByVal e As EventArgs)
#End Region


#Region "DatabaseProviderFactory [property]"
    Public ReadOnly Property DatabaseProviderFactory As DbProviderFactory
        Get
            ' The factory is looked up again on each access; DbProviderFactories.GetFactory throws
            ' when the provider name is not registered.
            Return System.Data.Common.DbProviderFactories.GetFactory(ConnectionString.ProviderName)
        End Get
    End Property
#End Region


#Region "GetConnection [function]"
    ''' <summary>
    ''' The returned connection is not opened here; the caller or the Execute methods open it, and
    ''' closing it is the caller's job unless auto-close is used.
    ''' </summary>
    Public Function GetConnection() As DbConnection
        Dim conn As DbConnection = DatabaseProviderFactory.CreateConnection

        If conn Is Nothing Then Throw New Exception("Could not obtain connection from factory")

        conn.ConnectionString = ConnectionString.ConnectionString

        RaiseEvent ConnectionCreated(conn, New EventArgs)

        Return conn
    End Function
#End Region
#Region "GetCommand [function]"
    Public Function GetCommand(ByVal commandText As String, ByVal transaction As DbTransaction, ByVal conn As DbConnection) As DbCommand
        ' The command comes from the provider factory, not from conn, so it works even when conn
        ' is Nothing; ValidateCommand then supplies a connection.
        Dim cmd As DbCommand = DatabaseProviderFactory.CreateCommand

        cmd.CommandText = commandText
        cmd.Transaction = transaction
        cmd.Connection = conn

        ' check web.config for the default value for CommantTimeout; ValidateCommand applies it as DefaultTimeout
        Dim t As String = ValueOrDefault(GetAppSetting("BRALEVO.Helpers.Data.DefaultCommandTimeout"), "").ToString()
        ' A missing or non-numeric setting leaves DefaultTimeout as it was, 30 unless changed
        ' earlier. The setting is read again on every call.
        If IsNumeric(t) Then
            DefaultTimeout = CInt(t)
        End If

        SetActiveSQLType(cmd.CommandText, IIf(cmd.CommandType = CommandType.StoredProcedure, SQLCommandTypes.COMPLEX, Nothing))

        ValidateCommand(cmd)

        Return cmd
    End Function
#End Region

#Region "OpenConnection [sub]"
    Public Sub OpenConnection(conn As DbConnection)
        ' Only Closed or Broken connections are opened, so Open and Connecting connections are
        ' left alone and no second Open is attempted.
        If conn.State = ConnectionState.Closed Or conn.State = ConnectionState.Broken Then
            conn.Open()
        End If
    End Sub
#End Region
#Region "CloseConnection [sub]"
    Public Sub CloseConnection(conn As DbConnection)
        If conn.State = ConnectionState.Closed Then Exit Sub
        conn.Close()
    End Sub
#End Region

    ''' <summary>
    ''' UNKNOWN must stay first, because Nothing passed as a forced type maps to the zero value.
    ''' </summary>
    Public Enum SQLCommandTypes
        UNKNOWN
        [SELECT]
        UPDATE
        [DELETE]
        [COMPLEX]
    End Enum

#Region "Command Methods"

    ''' <summary>
    ''' Overwrites any timeout already set on the command with DefaultTimeout. A command without a
    ''' connection gets a new one from GetConnection, which raises ConnectionCreated.
    ''' </summary>
    Public Sub ValidateCommand(ByRef cmd As System.Data.Common.DbCommand)
        cmd.CommandTimeout = DefaultTimeout
        If cmd.Connection Is Nothing Then cmd.Connection = GetConnection()

    End Sub

    Public Function ExecuteScalar(cmd As DbCommand, Optional ByVal autoCloseConnection As Boolean = True) As Object
        SetActiveSQLType(cmd.CommandText, IIf(cmd.CommandType = CommandType.StoredProcedure, SQLCommandTypes.COMPLEX, Nothing))
        ValidateCommand(cmd)
        OpenConnection(cmd.Connection)
        Dim o As Object
        Try
            o = cmd.ExecuteScalar()
        Finally
            ' With autoCloseConnection False, the connection stays open for later commands and the
            ' caller must close it. With it, the connection closes on an error too.
            If autoCloseConnection Then CloseConnection(cmd.Connection)
        End Try
        Return o
    End Function

    ''' <summary>
    ''' With auto-close, the connection's lifetime passes to the reader: disposing or closing the
    ''' reader closes the connection. Without it, the caller must close the connection after the
    ''' reader.
    ''' </summary>
    Public Function ExecuteReader(cmd As DbCommand, Optional ByVal autoCloseConnection As Boolean = True) As IDataReader
        SetActiveSQLType(cmd.CommandText, IIf(cmd.CommandType = CommandType.StoredProcedure, SQLCommandTypes.COMPLEX, Nothing))
        ValidateCommand(cmd)
        OpenConnection(cmd.Connection)
        Try
            If autoCloseConnection Then
                Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Else
                Return cmd.ExecuteReader()
            End If
        Catch
            ' No reader was made to close the connection, so it is closed here.
            If autoCloseConnection Then CloseConnection(cmd.Connection)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the provider's affected-row count. The Finally block closes the connection on
    ''' success and on error when auto-close is set.
    ''' </summary>
    Public Function ExecuteNonQuery(cmd As DbCommand, Optional ByVal autoCloseConnection As Boolean = True) As Integer
        SetActiveSQLType(cmd.CommandText, IIf(cmd.CommandType = CommandType.StoredProcedure, SQLCommandTypes.COMPLEX, Nothing))
        ValidateCommand(cmd)
        OpenConnection(cmd.Connection)
        Dim o As Integer
        Try
            o = cmd.ExecuteNonQuery()
        Finally
            If autoCloseConnection Then CloseConnection(cmd.Connection)
        End Try
        Return o
    End Function

    ''' <summary>
    ''' Adds one parameter to a DbCommand's parameter collection.
    ''' </summary>
    ''' <param name="ParameterName">The name of the parameter.</param>
    ''' <param name="ValueDataType">The DbType of the parameter.</param>
    ''' <param name="ParameterValue">The value of the parameter.</param>
    Public Sub AddInParameter(ByVal cmd As DbCommand, ParameterName As String, ValueDataType As System.Data.DbType, ParameterValue As Object)
        ' The parameter is made by the command itself, so its type matches the command's provider.
        Dim param As DbParameter = cmd.CreateParameter
        param.ParameterName = ParameterName
        param.DbType = ValueDataType
        param.Value = ParameterValue

        cmd.Parameters.Add(param)
    End Sub
    ''' <summary>
    ''' Adds one parameter to a DbCommand's parameter collection.
    ''' </summary>
    Public Sub AddInParameter(ByVal cmd As DbCommand, ByVal param As DbParameter)
        cmd.Parameters.Add(param)
    End Sub
#End Region

    ''' <summary>
    ''' Runs the stored procedure dbo.SetContextInfo on the given connection. ExecuteNonQuery
    ''' requires that connection to be open already, because this method does not open it.
    ''' </summary>
    Public Shared Sub SetContextInfo(ByVal connection As DbConnection, ByVal data As String)
        Dim cmd As DbCommand = connection.CreateCommand
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "dbo.SetContextInfo"
        Dim param As DbParameter = cmd.CreateParameter
        param.Direction = ParameterDirection.Input
        param.ParameterName = "@data"
        param.DbType = DbType.String
        ' DBNull.Value is the fallback passed to ValueOrDefault, so that a missing value can be
        ' sent as a database null.
        param.Value = ValueOrDefault(data, DBNull.Value)
        cmd.Parameters.Add(param)
        cmd.ExecuteNonQuery()
    End Sub

End Class
