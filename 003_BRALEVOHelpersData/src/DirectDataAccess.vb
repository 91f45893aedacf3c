Imports System.Data.Common
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports System.Xml.Linq
Imports System.Configuration
Imports BRALEVO.Helpers

''' <summary>
''' Builds parameterised SQL from table names and dictionaries of column values and runs it
''' through DBHelper. While a transaction is open, all commands share one connection and are not
''' auto-closed.
''' </summary>
Public Class DirectDataAccess

    Inherits Object

    Implements IDisposable


#Region " Properties "
    Private WithEvents db As DBHelper
    Private _AccessContext As IDataAccessContext
    Private _CurrentTransaction As DbTransaction
    ''' <summary>
    ''' Shared by every command while at least one transaction is open. It is Nothing otherwise.
    ''' </summary>
    Dim TransactedConnection As DbConnection
    ''' <summary>
    ''' Transactions in the order begun. The last one is always CurrentTransaction while the
    ''' list is not empty.
    ''' </summary>
    Dim listOfTransactions As New List(Of DbTransaction)
    ''' <summary>
    ''' Maps CLR types to DbType values. It is filled on the first GetDBType call and then only
    ''' read.
    ''' </summary>
    Dim htDBType As New Hashtable

    ''' <summary>
    ''' Gets or sets the context that knows about the logged in user
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AccessContext As IDataAccessContext
        Get
            Return _AccessContext
        End Get
        Set(value As IDataAccessContext)
            _AccessContext = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the database helper object used by this instance
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DatabaseHelperObject As DBHelper
        Get
            Return db
        End Get
    End Property
#End Region '" Properties "

#Region " Constructors "
    ''' <summary>
    ''' Creates a new instance of DirectDataAccess object
    ''' </summary>
    ''' <param name="AccessContext">This is an implementation of IDataAccessContext that can know about the logged in user</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal AccessContext As IDataAccessContext)
        Me.AccessContext = AccessContext
        db = New DBHelper
        Initialize()
    End Sub
    ''' <summary>
    ''' Creates a new instance of DirectDataAccess object
    ''' </summary>
    ''' <param name="AccessContext">This is an implementation of IDataAccessContext that can know about the logged in user</param>
    ''' <param name="ConnectionStringName">Connection String name that is present in the web.config file connection strings node.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal AccessContext As IDataAccessContext, ByVal ConnectionStringName As String)
        Me.AccessContext = AccessContext
        db = New DBHelper(ConnectionStringName)
        Initialize()
    End Sub

    ''' <summary>
    ''' Creates a new instance of DirectDataAccess object
    ''' </summary>
    ''' <param name="AccessContext">This is an implementation of IDataAccessContext that can know about the logged in user</param>
    ''' <param name="ConnectionString">ConnectionStringSettings object instance</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal AccessContext As IDataAccessContext, ByVal ConnectionString As ConnectionStringSettings)
        Me.AccessContext = AccessContext
        db = New DBHelper(ConnectionString)
        Initialize()
    End Sub

    ''' <summary>
    ''' Creates a new instance of DirectDataAccess object
    ''' </summary>
    ''' <param name="AccessContext">This is an implementation of IDataAccessContext that can know about the logged in user</param>
    ''' <param name="ConnectionString">Connection String</param>
    ''' <param name="providerName">Provider Name</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal AccessContext As IDataAccessContext, ByVal ConnectionString As String, ByVal providerName As String)
        ' The settings object gets an empty name, since it is built straight from the string
        ' and provider.
        Dim cs As New ConnectionStringSettings("", ConnectionString, providerName)
        Me.AccessContext = AccessContext
        db = New DBHelper(cs)
        Initialize()
    End Sub

    Sub New(ConnectionStringName As String)
        ' With no access context, connections are tagged "unknown" when user information is
        ' recorded.
        AccessContext = Nothing
        db = New DBHelper(ConnectionStringName)
        Initialize()
    End Sub

    Sub New(ConnectionString As ConnectionStringSettings)
        AccessContext = Nothing
        db = New DBHelper(ConnectionString)
        Initialize()
    End Sub

#End Region '" Constructors "

    Public Sub Initialize()
    End Sub

    Public ReadOnly Property IsSQLCe As Boolean
        Get
            ' SQL Server Compact is detected from the namespace of the provider factory type,
            ' compared in lower case.
            Return DatabaseHelperObject.DatabaseProviderFactory.GetType.Namespace.ToLower = "system.data.sqlserverce"
        End Get
    End Property

    ''' <summary>
    ''' Gets a new connection object from the Databhase helper class
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetConnection(Optional forceNew As Boolean = False) As DbConnection
        If forceNew Then
            Return db.GetConnection
        End If
        ' While a transaction is open, this returns the shared transacted connection, so every
        ' command joins that transaction. forceNew skips that and always asks the helper for a
        ' separate connection.
        Return CType(Core.ValueOrDefault(TransactedConnection, db.GetConnection), DbConnection)
    End Function

    ''' <summary>
    ''' Gets the connection string used by the database helper
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ConnectionString As String
        Get
            Return db.ConnectionString.ConnectionString
        End Get
    End Property

    Protected Sub StateChanged(ByVal sender As Object, ByVal e As System.Data.StateChangeEventArgs)
        ' The user is recorded only when a connection reaches Open, and only while the
        ' helper's active command type is not SELECT, so plain reads skip this extra round
        ' trip.
        If e.CurrentState = ConnectionState.Open And db.ActiveSQLType <> DBHelper.SQLCommandTypes.SELECT Then
            SetAuthenticatedUserInformation(CType(sender, DbConnection))
        End If
    End Sub

    Public Sub SetAuthenticatedUserInformation(ByVal connection As DbConnection)
        Try
            ' Without an access context, the connection is tagged "unknown". Any exception
            ' from setting the context is swallowed, so the operation that opened the
            ' connection still goes on.
            If AccessContext Is Nothing Then
                DBHelper.SetContextInfo(connection, "unknown")
                Exit Sub
            End If
            DBHelper.SetContextInfo(connection, AccessContext.UserIdentifier)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub db_ConnectionCreated(conn As DbConnection, e As EventArgs) Handles db.ConnectionCreated
        ' The StateChange handler is attached only when the helper is set to write application
        ' context. Otherwise connections are never tagged with a user.
        If Not db.SetApplicationContextInDatabase Then Exit Sub
        AddHandler conn.StateChange, AddressOf StateChanged
    End Sub

#Region " Methods "
    ''' <summary>
    ''' Gets whether connections are closed automatically after each operation. This is true when no transaction is active.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property AutoCloseConnection As Boolean
        Get
            ' While a transaction is open, commands pass False for auto-close, so the shared
            ' connection stays open until the last commit or rollback.
            Return CurrentTransaction Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the current transaction has been.. i mean will be started.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CurrentTransaction As DbTransaction
        Get
            Return _CurrentTransaction
        End Get
        Set(value As DbTransaction)
            _CurrentTransaction = value
        End Set
    End Property

    ''' <summary>
    ''' Begin a transaction with the default IsolationLevel being ReadCommitted. Remember that every Begin statement needs a commit/rollback
    ''' </summary>
    ''' <param name="isolationLevel">Isolation Level to use. Read UnCommitted is the least strict. Serialised is the most strict.</param>
    ''' <remarks></remarks>
    Public Function BeginTransaction(Optional ByVal isolationLevel As IsolationLevel = System.Data.IsolationLevel.ReadCommitted) As DbTransaction
        ' Only the first BeginTransaction opens the shared connection and begins the transaction.
        ' A connection holds one transaction at a time, so later calls join it: each is listed
        ' again and needs its own commit or rollback.
        If Me.TransactedConnection Is Nothing Then
            TransactedConnection = Me.GetConnection
            db.OpenConnection(TransactedConnection)
        End If
        If CurrentTransaction Is Nothing Then CurrentTransaction = TransactedConnection.BeginTransaction(isolationLevel)
        listOfTransactions.Add(CurrentTransaction)
        Return CurrentTransaction
    End Function

    ''' <summary>
    ''' Commits the last transaction (if it exists).
    ''' </summary>
    ''' <remarks></remarks>
    Function CommitTransaction() As Boolean
        If CurrentTransaction IsNot Nothing Then
            ' A joined begin only counts down; the outermost commit commits.
            listOfTransactions.Remove(CurrentTransaction)
            If Not listOfTransactions.Contains(CurrentTransaction) Then
                CurrentTransaction.Commit()
                CurrentTransaction.Dispose()
            End If
            CurrentTransaction = Nothing
            ' When the last tracked transaction ends, the shared connection is disposed and
            ' cleared, so the next GetConnection asks the helper for a fresh one. Otherwise
            ' the joined transaction stays current.
            If listOfTransactions.Count = 0 Then
                TransactedConnection.Dispose()
                TransactedConnection = Nothing
            Else
                CurrentTransaction = listOfTransactions.Last
            End If
            Return True
        Else
            ' False means no transaction was open, and nothing was committed.
            Return False
        End If
    End Function

    ''' <summary>
    ''' Rolls back the last transaction (if it exists).
    ''' </summary>
    ''' <remarks></remarks>
    Function RollbackTransaction() As Boolean
        If CurrentTransaction IsNot Nothing Then
            ' As on SQL Server, a rollback at any depth rolls back the whole transaction and
            ' ends every begin that joined it.
            CurrentTransaction.Rollback()
            listOfTransactions.RemoveAll(Function(t) t Is CurrentTransaction)
            CurrentTransaction.Dispose()
            CurrentTransaction = Nothing
            ' Same bookkeeping as commit: with no transactions left, the shared connection is
            ' released. Otherwise the one begun before this becomes current.
            If listOfTransactions.Count = 0 Then
                TransactedConnection.Dispose()
                TransactedConnection = Nothing
            Else
                CurrentTransaction = listOfTransactions.Last
            End If
            Return True
        Else
            ' False means no transaction was open, and nothing was rolled back.
            Return False
        End If
    End Function

    ''' <summary>
    ''' Deletes a record (s) from the database
    ''' </summary>
    ''' <param name="TableName">Name of the table which needs to be operated on.</param>
    ''' <param name="Criteria">The criteria clause string. For e.g. "OriginalID = 4 and Status = "mmm""</param>
    ''' <param name="params">Any parameters passed in to the criteria</param>
    ''' <param name="SoftDelete">If true then instead of actually deleting a row, we will set "IsActive" field to "false". The table MUST contain a field called "IsActive" for this to work.</param>
    ''' <param name="SoftDeleteFieldName">Field Name</param>
    ''' <remarks></remarks>
    Public Function Delete(ByVal TableName As String, ByVal Criteria As String, ByVal params As Dictionary(Of String, Object), Optional ByVal SoftDelete As Boolean = True, Optional SoftDeleteFieldName As String = "IsActive", Optional AutoRemoveAliasFromTableName As Boolean = True) As Integer
        If AutoRemoveAliasFromTableName Then
            TableName = RemoveAliasFromTableName(TableName)
        End If
        Dim cmd As DbCommand
        Dim ret As Integer
        Dim SQLQuery As String
        If SoftDelete Then
            ' A soft delete sets the flag column to 0 instead of removing rows. For example,
            ' "Clients as C" with criteria "ID = @ID" gives "UPDATE Clients SET IsActive = 0
            ' WHERE ID = @ID".
            SQLQuery = "UPDATE " & TableName & " SET " & SoftDeleteFieldName & " = 0 "
        Else
            SQLQuery = "DELETE FROM " & TableName & " "
        End If
        ' An empty Criteria leaves out WHERE, so the soft or hard delete affects every row of
        ' the table.
        If Criteria <> "" Then SQLQuery = SQLQuery & "WHERE " & Criteria
        cmd = db.GetCommand(SQLQuery, CurrentTransaction, TransactedConnection)
        AddParameters(cmd, params)

        ret = db.ExecuteNonQuery(cmd, Me.AutoCloseConnection)
        Return ret
    End Function

    ''' <summary>
    ''' Deletes a record (s) from the database
    ''' </summary>
    ''' <param name="TableName">Name of the table which needs to be operated on.</param>
    ''' <param name="Criteria">The criteria clause string. For e.g. "OriginalID = 4 and Status = "mmm""</param>
    ''' <param name="SoftDelete">If true then instead of actually deleting a row, we will set "IsActive" field to "false". The table MUST contain a field called "IsActive" for this to work.</param>
    ''' <param name="SoftDeleteFieldName">Field Name</param>
    ''' <remarks></remarks>
    Public Function Delete(ByVal TableName As String, ByVal Criteria As String, Optional ByVal SoftDelete As Boolean = True, Optional SoftDeleteFieldName As String = "IsActive", Optional AutoRemoveAliasFromTableName As Boolean = True) As Integer
        If AutoRemoveAliasFromTableName Then
            TableName = RemoveAliasFromTableName(TableName)
        End If
        ' No parameters are bound, so Criteria must hold literal values only.
        Return Delete(TableName, Criteria, Nothing, SoftDelete, SoftDeleteFieldName)
    End Function

    ''' <summary>
    ''' Deletes a record (s) from the database
    ''' </summary>
    ''' <param name="TableName">Name of the table which needs to be operated on.</param>
    ''' <param name="PrimaryKeyName">Name of primary key field</param>
    ''' <param name="OriginalID">Primary Key Value</param>
    ''' <param name="SoftDelete">If true then instead of actually deleting a row, we will set "IsActive" field to "false". The table MUST contain a field called "IsActive" for this to work.</param>
    ''' <remarks></remarks>
    Public Function Delete(ByVal TableName As String, ByVal PrimaryKeyName As String, ByVal OriginalID As Object, Optional ByVal SoftDelete As Boolean = True, Optional AutoRemoveAliasFromTableName As Boolean = True) As Integer
        If AutoRemoveAliasFromTableName Then
            TableName = RemoveAliasFromTableName(TableName)
        End If
        Dim keyParams As New Dictionary(Of String, Object)
        keyParams.Add("OriginalID", OriginalID)
        ' The key is bound as a parameter named from "OriginalID". This overload always uses
        ' "IsActive" as the soft-delete column.
        Return Delete(TableName, PrimaryKeyName & " = @" & Core.MakeSQLCompliantParameterName("OriginalID"), keyParams, SoftDelete, "IsActive", True)
    End Function

    ''' <summary>
    ''' This function selects data using the criteria provided and if no rows are found it will attempt to use this data to perform an "Insert". If rows are found then this data performs an "Update".
    ''' </summary>
    ''' <param name="TableName">Name of the table which needs to be operated on.</param>
    ''' <param name="params">Any parameters passed in to the criteria</param>
    ''' <param name="Criteria">The criteria clause string. For e.g. "OriginalID = 4 and Status = "mmm""</param>
    ''' <param name="AutoRemoveAliasFromTableName">If true, removes any alias from the table name. "Clients as C" becomes "Clients"</param>
    ''' <param name="IsInsert">[Optional] - This value is set to true if the saving operation turned out to be an insert, otherwise if it was an update then this will remain false.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateOrInsert(ByVal TableName As String, ByVal params As Dictionary(Of String, Object), ByVal Criteria As String, Optional ByVal AutoRemoveAliasFromTableName As Boolean = True, Optional ByRef IsInsert As Boolean = False) As Integer
        ' Every key in params is used twice: as a parameter for this criteria, and as a column
        ' to write in the Update or Insert that follows. A parameter used only in the criteria
        ' must therefore also be a real column of the table. The table name still carries any
        ' alias in this counting SELECT; only Update and Insert strip it.
        If Criteria <> "" AndAlso Left(Criteria, 6).ToUpper <> "WHERE " Then Criteria = "WHERE " & Criteria
        Dim SQL As String = "SELECT * FROM " & TableName & " " & Criteria
        ' The row count decides the branch: one or more matching rows means Update and
        ' IsInsert = False, none means Insert and IsInsert = True. The count and the write are
        ' separate commands.
        If SelectDataCount(SQL, params) > 0 Then
            IsInsert = False
            Return Update(TableName, params, Criteria, AutoRemoveAliasFromTableName)
        Else
            IsInsert = True
            Return Insert(TableName, params, AutoRemoveAliasFromTableName)
        End If
    End Function

    ''' <summary>
    ''' This function selects data using the criteria provided and if no rows are found it will attempt to use this data to perform an "Insert". If rows are found then this data performs an "Update".
    ''' </summary>
    ''' <param name="TableName">Name of the table which needs to be operated on.</param>
    ''' <param name="PrimaryKeyName">Name of primary key field</param>
    ''' <param name="OriginalID">Primary Key Value</param>
    ''' <param name="params">Any parameters passed in to the criteria</param>
    ''' <param name="Criteria">The criteria clause string. For e.g. "OriginalID = 4 and Status = "mmm""</param>
    ''' <param name="AutoRemoveAliasFromTableName">If true, removes any alias from the table name. "Clients as C" becomes "Clients"</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateOrInsert(ByVal TableName As String, ByVal PrimaryKeyName As String, ByVal OriginalID As Integer, ByVal params As Dictionary(Of String, Object), Optional ByVal Criteria As String = "", Optional ByVal AutoRemoveAliasFromTableName As Boolean = True) As Integer
        If params Is Nothing Then Return 0
        If params.Count = 0 Then Return 0
        If AutoRemoveAliasFromTableName Then TableName = RemoveAliasFromTableName(TableName)
        Criteria = Criteria.Trim
        ' Criteria that already begins with AND or OR is appended as it stands, and any other
        ' non-empty criteria gets AND in front. For example, PrimaryKeyName "ClientID",
        ' OriginalID 7 and Criteria "Status = 1" give "WHERE (ClientID = 7) AND Status = 1".
        If Criteria <> "" AndAlso (Left(Criteria, 4).ToUpper <> "AND " And Left(Criteria, 3).ToUpper <> "OR ") Then Criteria = "AND " & Criteria
        Criteria = "WHERE (" & PrimaryKeyName & " = " & CType(OriginalID, String) & ") " & Criteria
        ' The table name was already stripped above, so passing True here only runs the alias
        ' removal again on a plain name.
        Return UpdateOrInsert(TableName, params, Criteria, True)
    End Function

    ''' <summary>
    ''' Updates a record (s) in the database
    ''' </summary>
    ''' <param name="TableName">Name of the table which needs to be operated on.</param>
    ''' <param name="params">Any parameters passed in to the criteria</param>
    ''' <param name="Criteria">The criteria clause string. For e.g. "OriginalID = 4 and Status = "mmm""</param>
    ''' <param name="AutoRemoveAliasFromTableName">If true, removes any alias from the table name. "Clients as C" becomes "Clients"</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Update(ByVal TableName As String, ByVal params As Dictionary(Of String, Object), ByVal Criteria As String, Optional ByVal AutoRemoveAliasFromTableName As Boolean = True) As Integer
        ' With no values to set there is no valid SET clause, so 0 rows is returned without
        ' touching the database.
        If params Is Nothing Then Return 0
        If params.Count = 0 Then Return 0
        If AutoRemoveAliasFromTableName Then
            TableName = RemoveAliasFromTableName(TableName)
        End If
        ' An empty Criteria leaves out WHERE and updates every row. Criteria that does not
        ' start with "WHERE " gets it added.
        If Criteria <> "" AndAlso Left(Criteria, 6).ToUpper <> "WHERE " Then Criteria = "WHERE " & Criteria
        Dim SQLQuery As String = "UPDATE " & TableName & " SET "
        Dim SQLWhere As String = Criteria

        Dim MyKey As KeyValuePair(Of String, Object)
        For Each MyKey In params
            ' Every dictionary key becomes a bracketed column with a matching parameter,
            ' giving "[Key] = @<compliant name>,"; the trailing comma is trimmed below.
            SQLQuery = SQLQuery & Core.Decorate(MyKey.Key, "[", "]", False, False) & " = @" & Core.MakeSQLCompliantParameterName(MyKey.Key) & ","
        Next
        SQLQuery = SQLQuery.TrimEnd(","c) & " "
        SQLQuery &= SQLWhere

        Dim cmd As DbCommand
        Dim ret As Integer
        cmd = db.GetCommand(SQLQuery, CurrentTransaction, TransactedConnection)
        AddParameters(cmd, params)

        ret = db.ExecuteNonQuery(cmd, Me.AutoCloseConnection)
        Return ret
    End Function

    ''' <summary>
    ''' Updates a record (s) in the database
    ''' </summary>
    ''' <param name="TableName">Name of the table which needs to be operated on.</param>
    ''' <param name="PrimaryKeyName">Name of primary key field</param>
    ''' <param name="OriginalID">Primary Key Value</param>
    ''' <param name="params">Any parameters passed in to the criteria</param>
    ''' <param name="Criteria">The criteria clause string. For e.g. "OriginalID = 4 and Status = "mmm""</param>
    ''' <param name="AutoRemoveAliasFromTableName">If true, removes any alias from the table name. "Clients as C" becomes "Clients"</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Obsolete("This method is deprecated, use the update overload function with explicit criteria.")>
    Public Function Update(ByVal TableName As String, ByVal PrimaryKeyName As String, ByVal OriginalID As Integer, ByVal params As Dictionary(Of String, Object), Optional ByVal Criteria As String = "", Optional ByVal AutoRemoveAliasFromTableName As Boolean = True) As Integer
        If params Is Nothing Then Return 0
        If params.Count = 0 Then Return 0
        If AutoRemoveAliasFromTableName Then TableName = RemoveAliasFromTableName(TableName)
        Criteria = Criteria.Trim
        If Criteria <> "" AndAlso (Left(Criteria, 4).ToUpper <> "AND " And Left(Criteria, 3).ToUpper <> "OR ") Then Criteria = "AND " & Criteria
        Criteria = "WHERE (" & PrimaryKeyName & " = " & CType(OriginalID, String) & ") " & Criteria
        Return Update(TableName, params, Criteria, True)
    End Function

    ''' <summary>
    ''' Reseeds a table's primary key value
    ''' </summary>
    ''' <param name="TableName">Name of table</param>
    ''' <param name="AutoRemoveAliasFromTableName">If true, we will remove the alias from any table name so that we don't get any SQL exceptions.</param>
    ''' <param name="ReSeedValue">The re-seed value</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReseedIdentity(ByVal TableName As String, Optional ByVal AutoRemoveAliasFromTableName As Boolean = True, Optional ReSeedValue As Integer? = Nothing) As Integer
        If AutoRemoveAliasFromTableName Then TableName = RemoveAliasFromTableName(TableName)
        Dim SQL As String
        If ReSeedValue IsNot Nothing Then
            ' Without a value, CHECKIDENT RESEED runs without an explicit seed, and SQL Server
            ' picks the new seed itself.
            SQL = "DBCC CHECKIDENT('" & TableName & "', RESEED, " & CType(ReSeedValue.Value, String) & ")"
        Else
            SQL = "DBCC CHECKIDENT('" & TableName & "', RESEED)"
        End If
        Dim dbCmd = db.GetCommand(SQL, CurrentTransaction, TransactedConnection)
        Return db.ExecuteNonQuery(dbCmd, Me.AutoCloseConnection)
    End Function

    ''' <summary>
    ''' Inserts a new record
    ''' </summary>
    ''' <param name="TableName">Name of the table which needs to be operated on.</param>
    ''' <param name="params">Any parameters passed in to the criteria</param>
    ''' <param name="ReSeedValue">If a reseed value is a valid int value, then we will reseed the identity seed to this value after the insert operation.</param>
    ''' <param name="AutoRemoveAliasFromTableName">If true, removes any alias from the table name. "Clients as C" becomes "Clients"</param>
    ''' <returns>Returns the new ID of the record.</returns>
    ''' <remarks></remarks>
    Public Function InsertWithIdentity(ByVal TableName As String, ByVal params As Dictionary(Of String, Object), Optional ByVal AutoRemoveAliasFromTableName As Boolean = True, Optional ReSeedValue As Integer? = Nothing) As Integer
        Dim PreFix As String = ""
        Dim PostFix As String = ""
        If AutoRemoveAliasFromTableName Then TableName = RemoveAliasFromTableName(TableName)
        ' IDENTITY_INSERT ON lets the identity column's value come from params. It is switched
        ' OFF after the insert in the same batch.
        PreFix = "SET IDENTITY_INSERT " & TableName & " ON "
        PostFix = "SET IDENTITY_INSERT " & TableName & " OFF "
        ' The reseed runs after IDENTITY_INSERT is switched OFF, in the same command.
        If ReSeedValue IsNot Nothing Then
            PostFix = PostFix & vbCrLf & "DBCC CHECKIDENT('" & TableName & "', RESEED, " & CType(ReSeedValue.Value, String) & ")"
        End If
        Return Insert(TableName, params, AutoRemoveAliasFromTableName, PreFix, PostFix)
    End Function

    ''' <summary>
    ''' Inserts a new record
    ''' </summary>
    ''' <param name="TableName">Name of the table which needs to be operated on.</param>
    ''' <param name="params">Any parameters passed in to the criteria</param>
    ''' <param name="AutoRemoveAliasFromTableName">If true, removes any alias from the table name. "Clients as C" becomes "Clients"</param>
    ''' <returns>Returns the new ID of the record.</returns>
    ''' <remarks></remarks>
    Public Function Insert(ByVal TableName As String, ByVal params As Dictionary(Of String, Object), Optional ByVal AutoRemoveAliasFromTableName As Boolean = True, Optional PrefixSQL As String = "", Optional PostfixSQL As String = "") As Integer
        ' A missing dictionary is treated as empty. No columns then gives INSERT ... DEFAULT
        ' VALUES.
        If params Is Nothing Then params = New Dictionary(Of String, Object)
        If AutoRemoveAliasFromTableName Then
            TableName = RemoveAliasFromTableName(TableName)
        End If
        Dim SQLQuery As String
        Dim SQLDataFields As String = ""
        Dim SQLDataValues As String = ""

        Dim MyKey As KeyValuePair(Of String, Object)
        For Each MyKey In params
            SQLDataFields = SQLDataFields & Core.Decorate(MyKey.Key, "[", "]", False, False) & ","
            SQLDataValues = SQLDataValues & "@" & Core.MakeSQLCompliantParameterName(MyKey.Key) & ","
        Next

        SQLDataFields = SQLDataFields.TrimEnd(","c) & " "
        SQLDataValues = SQLDataValues.TrimEnd(","c) & " "
        If Not SQLDataFields.Trim = "" And Not SQLDataValues.Trim = "" Then
            SQLQuery = "INSERT INTO " & TableName & " (" & SQLDataFields & ") VALUES (" & SQLDataValues & ") "
        Else
            SQLQuery = "INSERT INTO " & TableName & " DEFAULT VALUES "
        End If

        ' For SqlClient, SELECT SCOPE_IDENTITY() runs in the same batch as the insert, so
        ' ExecuteScalar returns the new key. Any PostfixSQL is appended after this SELECT and
        ' runs after the key is read.
        If TypeOf (db.DatabaseProviderFactory) Is SqlClientFactory Then
            SQLQuery &= " SELECT SCOPE_IDENTITY() "
        End If

        SQLQuery = PrefixSQL & " " & SQLQuery & " " & PostfixSQL

        Dim dbCmd As DbCommand

        Dim InsertID As Object

        dbCmd = db.GetCommand(SQLQuery, CurrentTransaction, TransactedConnection)
        If params.Count > 0 Then AddParameters(dbCmd, params)
        ' Providers other than SqlClient get the insert and the identity read as two separate
        ' commands, since SCOPE_IDENTITY is only appended for SqlClient. The insert passes
        ' False for auto-close so the connection stays open for the SELECT @@IDENTITY that
        ' follows. @@IDENTITY is read per connection, so a new connection would not see the
        ' new value.
        If Not TypeOf (db.DatabaseProviderFactory) Is SqlClientFactory Then
            InsertID = db.ExecuteNonQuery(dbCmd, False)
            dbCmd.CommandText = "SELECT @@IDENTITY"
            InsertID = db.ExecuteScalar(dbCmd, Me.AutoCloseConnection)
        Else
            InsertID = db.ExecuteScalar(dbCmd, Me.AutoCloseConnection)
        End If

        ' A DBNull result, such as from a table without an identity column, comes back as 0.
        ' CType to Integer throws OverflowException for keys beyond the Integer range.
        If IsDBNull(InsertID) Then Return 0
        Return CType(InsertID, Integer)

    End Function

    ''' <summary>
    ''' Executes a generic SQL with a generic system query and returns a data reader
    ''' </summary>
    ''' <param name="sql">Valid SQL string. ( Can be a select query )</param>
    ''' <returns>Command object</returns>
    ''' <remarks></remarks>
    Public Function ExecuteReader(sql As String) As IDataReader
        Return ExecuteReader(sql, Nothing)
    End Function

    ''' <summary>
    ''' Executes a generic SQL with a generic system query and returns a data reader
    ''' </summary>
    ''' <param name="sql">Valid SQL string. ( Can be a select query )</param>
    ''' <param name="params">Any parameters passed in to the criteria</param>
    ''' <returns>SqlCommand object</returns>
    ''' <remarks></remarks>
    Public Function ExecuteReader(sql As String, ByVal params As Dictionary(Of String, Object)) As IDataReader
        Dim cmd As DbCommand

        cmd = db.GetCommand(sql, CurrentTransaction, TransactedConnection)
        AddParameters(cmd, params)

        Return db.ExecuteReader(cmd, AutoCloseConnection)
    End Function

    ''' <summary>
    ''' Executes a generic SQL with a generic system query and returns a scalar object
    ''' </summary>
    ''' <param name="sql">Valid SQL string. ( Can be a select query )</param>
    ''' <returns>Scalar object</returns>
    ''' <remarks></remarks>
    Public Function ExecuteScalar(ByVal sql As String) As Object
        Return ExecuteScalar(sql, Nothing)
    End Function
    ''' <summary>
    ''' Executes a generic SQL with a generic system query and returns a scalar object
    ''' </summary>
    ''' <param name="sql">Valid SQL string. ( Can be a select query )</param>
    ''' <param name="params">Any parameters passed in to the criteria</param>
    ''' <returns>Scalar object</returns>
    ''' <remarks></remarks>
    Public Function ExecuteScalar(ByVal sql As String, ByVal params As Dictionary(Of String, Object)) As Object
        Dim cmd As DbCommand

        cmd = db.GetCommand(sql, CurrentTransaction, TransactedConnection)
        AddParameters(cmd, params)

        Dim objRet As Object
        objRet = db.ExecuteScalar(cmd, Me.AutoCloseConnection)
        Return objRet
    End Function

    Enum StoredProcedueReturnTypes
        Reader
        Scalar
        NonQuery
    End Enum

    ''' <summary>
    ''' Executes a stored procedure with the give parameters and returns a data reader
    ''' </summary>
    ''' <param name="NameOfStoredProcedure">The name of the stored procedure that you need to execute.</param>
    ''' <returns>Return the desired contents.</returns>
    ''' <remarks></remarks>
    Public Function ExecuteStoredProcedure(NameOfStoredProcedure As String, params As Dictionary(Of String, Object)) As IDataReader
        Dim cmd As DbCommand
        cmd = db.GetCommand(NameOfStoredProcedure, CurrentTransaction, TransactedConnection)
        cmd.CommandType = CommandType.StoredProcedure
        AddParameters(cmd, params)

        Return db.ExecuteReader(cmd, AutoCloseConnection)
    End Function

    ''' <summary>
    ''' Executes a stored procedure with the give parameters and returns a data reader
    ''' </summary>
    ''' <param name="NameOfStoredProcedure">The name of the stored procedure that you need to execute.</param>
    ''' <param name="returnType">The enumeration to denote the type of return that you desire from a stored procedure. Thes can be a reader, scalar or just a non query. For non query based calls, the ultimate ReturnValue is returned.</param>
    ''' <returns>Return the desired contents.</returns>
    ''' <remarks></remarks>
    Public Function ExecuteStoredProcedure(NameOfStoredProcedure As String, params As Dictionary(Of String, Object), returnType As StoredProcedueReturnTypes) As Object
        Dim cmd As DbCommand
        cmd = db.GetCommand(NameOfStoredProcedure, CurrentTransaction, TransactedConnection)
        cmd.CommandType = CommandType.StoredProcedure
        AddParameters(cmd, params)

        ' The return parameter must be added before execution so the provider fills it in. It
        ' is read back by the name "ReturnValue".
        Dim returnParam As DbParameter = cmd.CreateParameter()
        returnParam.ParameterName = "ReturnValue"
        returnParam.Direction = ParameterDirection.ReturnValue

        db.AddInParameter(cmd, returnParam)

        ' Reader returns the reader and Scalar the first value the procedure selects. NonQuery
        ' and any other value run ExecuteNonQuery and return the procedure's return value.
        Select Case returnType
            Case StoredProcedueReturnTypes.Reader
                Return db.ExecuteReader(cmd, AutoCloseConnection)
            Case StoredProcedueReturnTypes.Scalar
                Return db.ExecuteScalar(cmd, AutoCloseConnection)
            Case StoredProcedueReturnTypes.NonQuery
                db.ExecuteNonQuery(cmd, AutoCloseConnection)
            Case Else
                db.ExecuteNonQuery(cmd, AutoCloseConnection)
        End Select
        Return cmd.Parameters("ReturnValue").Value

    End Function

    ''' <summary>
    ''' Executes a generic SQL with a generic system query and returns a data reader
    ''' </summary>
    ''' <param name="sql">Valid SQL string. ( Can be a select query )</param>
    ''' <returns>No of rows affected</returns>
    ''' <remarks></remarks>
    Public Function ExecuteNonQuery(ByVal sql As String) As Integer
        Return ExecuteNonQuery(sql, Nothing)
    End Function
    ''' <summary>
    ''' Executes a generic SQL with a generic system query and returns a data reader
    ''' </summary>
    ''' <param name="sql">Valid SQL string. ( Can be a select query )</param>
    ''' <param name="params">Any parameters passed in to the criteria</param>
    ''' <returns>No of rows affected</returns>
    ''' <remarks></remarks>
    Public Function ExecuteNonQuery(ByVal sql As String, ByVal params As Dictionary(Of String, Object)) As Integer
        Dim cmd As DbCommand

        cmd = db.GetCommand(sql, CurrentTransaction, TransactedConnection)
        AddParameters(cmd, params)
        Dim ret As Integer
        ret = db.ExecuteNonQuery(cmd, Me.AutoCloseConnection)
        Return ret
    End Function

    ''' <summary>
    ''' Get a single record based on primary key value
    ''' </summary>
    ''' <param name="TableName">Name of the table which needs to be operated on.</param>
    ''' <param name="PrimaryKeyName">Primary key name</param>
    ''' <param name="OriginalID">Primary key value</param>
    ''' <param name="preSQL">[Optional]Criteria clause that you may want to add</param>
    ''' <param name="postSQL">[Optional]Postfix stuff ( like sort by )</param>
    ''' <returns>SqlDataReader object</returns>
    ''' <remarks></remarks>
    Public Function GetRecord(ByVal TableName As String, ByVal PrimaryKeyName As String, ByVal OriginalID As Object, Optional ByVal preSQL As String = "", Optional ByVal postSQL As String = "") As IDataReader
        Dim cmd As DbCommand
        Dim reader As IDataReader

        Dim SQL As String = ""
        SQL = SQL & "SELECT * FROM " & TableName & " WHERE " & PrimaryKeyName & " = @OriginalID "
        ' preSQL is placed before the SELECT and postSQL after it, each on its own line.
        If preSQL <> "" Then SQL = preSQL & vbCrLf & SQL
        If postSQL <> "" Then SQL = SQL & vbCrLf & postSQL
        cmd = db.GetCommand(SQL, CurrentTransaction, TransactedConnection)
        ' The key is always bound as its trimmed string form, typed with the DbType of its
        ' runtime type. A Nothing OriginalID throws, because GetType is called on it. The SQL
        ' text must keep the fixed name @OriginalID.
        db.AddInParameter(cmd, "@OriginalID", GetDBType(OriginalID.GetType), OriginalID.ToString.Trim)

        reader = db.ExecuteReader(cmd, Me.AutoCloseConnection)
        Return reader
    End Function

    ''' <summary>
    ''' Gets data when passed in a command object
    ''' </summary>
    ''' <param name="cmd">Command Object</param>
    ''' <returns>SqlDataReader object</returns>
    ''' <remarks></remarks>
    Public Function SelectData(ByVal cmd As DbCommand) As IDataReader
        If cmd Is Nothing Then Return Nothing
        Dim reader As IDataReader
        reader = db.ExecuteReader(cmd, Me.AutoCloseConnection)
        Return reader
    End Function

    ''' <summary>
    ''' Gets data based on an SQL string passed in
    ''' </summary>
    ''' <param name="query">Query to be executed</param>
    ''' <returns>SqlDataReader object</returns>
    ''' <remarks></remarks>
    Public Function SelectData(query As SQLQuery) As IDataReader
        If query Is Nothing Then Throw New Exception("Query request cannot be empty.")
        ' PreSQL and PostSQL lists are joined with line breaks into single strings.
        Return SelectData(query.SQL, query.Parameters, Core.ToCSV(query.PreSQL, vbCrLf), Core.ToCSV(query.PostSQL, vbCrLf))
    End Function

    ''' <summary>
    ''' Gets data based on an SQL string passed in
    ''' </summary>
    ''' <param name="sql">Valid SQL statement. ( Can be just the name of a stored procedue passed in sql variable )</param>
    ''' <param name="params">Any parameters passed in to the criteria</param>
    ''' <param name="preSQL">[Optional]Criteria clause that you may want to add</param>
    ''' <param name="postSQL">[Optional]Postfix stuff ( like sort by )</param>
    ''' <returns>SqlDataReader object</returns>
    ''' <remarks></remarks>
    Public Function SelectData(ByVal sql As String, ByVal params As Dictionary(Of String, Object), Optional ByVal preSQL As String = "", Optional ByVal postSQL As String = "") As IDataReader
        ' Without parameters, the parameterless overload builds the same SQL.
        If params Is Nothing Then Return SelectData(sql, preSQL, postSQL)

        If preSQL <> "" Then sql = preSQL & vbCrLf & sql
        If postSQL <> "" Then sql = sql & vbCrLf & postSQL
        Dim cmd As DbCommand
        Dim reader As IDataReader

        cmd = db.GetCommand(sql, CurrentTransaction, TransactedConnection)
        AddParameters(cmd, params)

        reader = db.ExecuteReader(cmd, Me.AutoCloseConnection)
        Return reader
    End Function

    ''' <summary>
    ''' Gets data based on an SQL string passed in
    ''' </summary>
    ''' <param name="sql">Valid SQL statement. ( Can be just the name of a stored procedue passed in sql variable )</param>
    ''' <param name="preSQL">[Optional]Criteria clause that you may want to add</param>
    ''' <param name="postSQL">[Optional]Postfix stuff ( like sort by )</param>
    ''' <returns>SqlDataReader object</returns>
    ''' <remarks></remarks>
    Public Function SelectData(ByVal sql As String, Optional ByVal preSQL As String = "", Optional ByVal postSQL As String = "") As IDataReader
        If preSQL <> "" Then sql = preSQL & vbCrLf & sql
        If postSQL <> "" Then sql = sql & vbCrLf & postSQL
        Dim dbCMD As DbCommand = db.GetCommand(sql, CurrentTransaction, TransactedConnection)
        Dim reader As IDataReader = db.ExecuteReader(dbCMD, Me.AutoCloseConnection)
        Return reader
    End Function

    ''' <summary>
    ''' Gets data based on an SQL string passed in
    ''' </summary>
    ''' <param name="TableName">Name of the table which needs to be operated on.</param>
    ''' <param name="Fields">Fields to fetch [ Default is * ]</param>
    ''' <param name="Criteria">Criteria</param>
    ''' <param name="preSQL">Criteria clause that you may want to add</param>
    ''' <param name="postSQL">Postfix stuff ( like sort by )</param>
    ''' <returns>SqlDataReader object</returns>
    ''' <remarks></remarks>

    Public Function SelectData(ByVal TableName As String, ByVal Fields As String, ByVal Criteria As String, Optional ByVal preSQL As String = "", Optional ByVal postSQL As String = "") As IDataReader
        Dim cmd As DbCommand
        Dim reader As IDataReader

        Dim SQL As String = ""
        SQL = SQL & "SELECT " & Fields & " FROM " & TableName & " "
        ' Criteria is inserted as raw text after WHERE, and no parameters are bound in this
        ' overload.
        If Criteria <> "" Then SQL = SQL & "WHERE " & Criteria
        If preSQL <> "" Then SQL = preSQL & vbCrLf & SQL
        If postSQL <> "" Then SQL = SQL & vbCrLf & postSQL
        cmd = db.GetCommand(SQL, CurrentTransaction, TransactedConnection)
        reader = db.ExecuteReader(cmd, Me.AutoCloseConnection)
        Return reader
    End Function


    ''' <summary>
    ''' Gets data based on an SQL string passed in
    ''' </summary>
    ''' <param name="sql">Valid SQL statement. ( Can be just the name of a stored procedue passed in sql variable )</param>
    ''' <param name="ROWIDFieldName">This denotes the field which is used as a ROWID counter field. It could be a PK field or an autonumber field. This field mus exist in the SELECT fields of the SQL string.</param>
    ''' <param name="startRowIndex">Denotes the start index of the record to be fetched.</param>
    ''' <param name="maximumRows">Denotes the maximum rows desired. Leave blank to specify as zero. If this is zero then all rows are returned.</param>
    ''' <param name="SortCriteria">[Optional]Sort by stuff for e.g. "OrderNo desc, Date asc". [Default] is blank meaning no sort criteria specified.</param>
    ''' <param name="params">Any parameters passed in to the criteria</param>
    ''' <param name="preSQL">Criteria clause that you may want to add</param>
    ''' <param name="postSQL">Postfix stuff ( like sort by )</param>
    ''' <returns>SqlDataReader object</returns>
    ''' <remarks></remarks>
    Public Function SelectDataPaginated(ByVal sql As String, ByVal ROWIDFieldName As String, ByVal startRowIndex As Integer, ByVal maximumRows As Integer, Optional ByVal SortCriteria As String = "", Optional ByVal params As Dictionary(Of String, Object) = Nothing, Optional ByVal preSQL As String = "", Optional ByVal postSQL As String = "") As IDataReader
        ' Only a negative maximumRows or Integer.MaxValue removes the TOP limit. Any other
        ' value, including 0, becomes TOP n.
        If maximumRows = Integer.MaxValue Then maximumRows = -1
        If maximumRows < 0 Then
            ' startRowIndex is exclusive. With ROWID counting from 1, startRowIndex 20 and
            ' maximumRows 10 return ROWIDs 21 to 30. ROWIDFieldName must be a column of the
            ' inner query's result.
            sql = "SELECT * FROM (" & sql & ") AS tbl WHERE " & ROWIDFieldName & " > " & startRowIndex & " "
        Else
            sql = "SELECT TOP " & maximumRows & " * FROM (" & sql & ") AS tbl WHERE " & ROWIDFieldName & " > " & startRowIndex & " "
        End If

        SortCriteria = Core.ValueOrDefault(SortCriteria, "").ToString().Trim()
        ' The sort is applied to the outer query after the ROWID filter. An "ORDER BY " prefix
        ' is added when missing, so "Name desc" and "ORDER BY Name desc" give the same SQL.
        If SortCriteria <> "" AndAlso Left(SortCriteria, 9).ToUpper <> "ORDER BY " Then SortCriteria = "ORDER BY " & SortCriteria

        sql = sql & SortCriteria

        Dim datareader As IDataReader
        If params IsNot Nothing Then
            datareader = SelectData(sql, params, preSQL, postSQL)
        Else
            datareader = SelectData(sql, preSQL, postSQL)
        End If
        Return datareader
    End Function

    Public Function SelectDataPaginated(ByVal query As SQLQuery, ByVal startRowIndex As Integer, ByVal maximumRows As Integer) As IDataReader
        If query Is Nothing Then Throw New Exception("Query request cannot be empty.")
        Return SelectDataPaginated(query.SQL, startRowIndex, maximumRows, query.SortBy, query.Parameters, Core.ToCSV(query.PreSQL, vbCrLf), Core.ToCSV(query.PostSQL, vbCrLf))
    End Function

    ''' <summary>
    ''' Gets paginated data based on an SQL string passed in
    ''' </summary>
    ''' <param name="sql">Valid SQL statement. ( Can be just the name of a stored procedue passed in sql variable )</param>
    ''' <param name="startRowIndex">Denotes the start index of the record to be fetched.</param>
    ''' <param name="maximumRows">Denotes the maximum rows desired. Leave blank to specify as zero. If this is zero then all rows are returned.</param>
    ''' <param name="SortCriteria">[Optional]Sort by stuff for e.g. "OrderNo desc, Date asc". [Default] is blank meaning no sort criteria specified.</param>
    ''' <param name="params">Any parameters passed in to the criteria</param>
    ''' <param name="preSQL">[Optional]Criteria clause that you may want to add</param>
    ''' <param name="postSQL">[Optional]Postfix stuff ( like sort by )</param>
    ''' <returns>SqlDataReader object</returns>
    ''' <remarks></remarks>
    Public Function SelectDataPaginated(ByVal sql As String, ByVal startRowIndex As Integer, ByVal maximumRows As Integer, Optional ByVal SortCriteria As String = "", Optional ByVal params As Dictionary(Of String, Object) = Nothing, Optional ByVal preSQL As String = "", Optional ByVal postSQL As String = "") As IDataReader
        Dim orderbySQL As String = Core.ValueOrDefault(SortCriteria, "").ToString().Trim()
        If Not IsSQLCe Then
            If orderbySQL <> "" Then
                If Left(orderbySQL, 9).ToUpper <> "ORDER BY " Then orderbySQL = "ORDER BY " & SortCriteria
            Else
                orderbySQL = "ORDER BY (SELECT 1)"
            End If

            ' ROW_NUMBER needs an ORDER BY inside OVER, so when no sort is given, ORDER BY
            ' (SELECT 1) is used. The derived table's alias gets the current second as a
            ' suffix. For example, sql "SELECT * FROM Clients", sort "Name", startRowIndex 0
            ' and maximumRows 10 give "SELECT TOP 10 * FROM (SELECT *, ROW_NUMBER() OVER(ORDER
            ' BY Name) AS ROWID FROM (SELECT * FROM Clients) AS TempTableN ) AS tbl WHERE
            ' ROWID > 0 ORDER BY Name", which returns rows 1 to 10.
            sql = "SELECT *, ROW_NUMBER() OVER(" & orderbySQL & ") AS ROWID FROM (" & sql & ") AS TempTable" & Now.TimeOfDay.Seconds & " "
            Return SelectDataPaginated(sql, "ROWID", startRowIndex, maximumRows, SortCriteria, params, preSQL, postSQL)
        Else
            'Theoritically only works for SQLCE - other data providers beware - You have been put to notice!
            If orderbySQL <> "" AndAlso Left(orderbySQL, 9).ToUpper <> "ORDER BY " Then orderbySQL = "ORDER BY " & SortCriteria
            sql = sql & " " & orderbySQL
            Return SelectData(sql, params, preSQL, postSQL)
        End If
    End Function

    ''' <summary>
    ''' Another one of those recursive functions that gets data based on an SQL string passed in
    ''' </summary>
    ''' <param name="query">Query to be counted</param>
    ''' <returns>No of records returned</returns>
    ''' <remarks></remarks>
    Public Function SelectDataCount(query As SQLQuery) As Integer
        If query Is Nothing Then Throw New Exception("Query request cannot be empty.")
        Return SelectDataCount(query.SQL, query.Parameters, Core.ToCSV(query.PreSQL, vbCrLf), Core.ToCSV(query.PostSQL, vbCrLf))
    End Function

    ''' <summary>
    ''' Another one of those recursive functions that gets data based on an SQL string passed in
    ''' </summary>
    ''' <param name="sql">Valid SQL statement. ( Can be just the name of a stored procedue passed in sql variable )</param>
    ''' <param name="params">Any parameters passed in to the criteria</param>
    ''' <param name="preSQL">[Optional]Criteria clause that you may want to add</param>
    ''' <param name="postSQL">[Optional]Postfix stuff ( like sort by )</param>
    ''' <returns>No of records returned</returns>
    ''' <remarks></remarks>
    Public Function SelectDataCount(ByVal sql As String, ByVal params As Dictionary(Of String, Object), Optional ByVal preSQL As String = "", Optional ByVal postSQL As String = "") As Integer
        If params Is Nothing Then Return SelectDataCount(sql, preSQL, postSQL)
        Dim cmd As DbCommand
        Dim ret As Integer
        Dim r As New Random
        ' Wrapping the query in a derived table lets any SELECT be counted. The derived table
        ' must have an alias, hence the random suffix from 0 to 99. As in any SQL Server
        ' derived table, every column of the inner query must have a name, and an ORDER BY
        ' inside it needs TOP.
        sql = "SELECT COUNT(*) FROM (" & sql & ") AS TempTable" & r.Next(0, 100) & " "
        If preSQL <> "" Then sql = preSQL & vbCrLf & sql
        If postSQL <> "" Then sql = sql & vbCrLf & postSQL

        cmd = db.GetCommand(sql, CurrentTransaction, TransactedConnection)
        AddParameters(cmd, params)

        ' COUNT(*) gives a single integer. CInt converts it for callers that compare with 0.
        ret = CInt(db.ExecuteScalar(cmd, Me.AutoCloseConnection))
        Return ret
    End Function

    ''' <summary>
    ''' Another one of those recursive functions that gets data based on an SQL string passed in
    ''' </summary>
    ''' <param name="sql">Valid SQL statement. ( Can be just the name of a stored procedue passed in sql variable )</param>
    ''' <param name="preSQL">[Optional]Criteria clause that you may want to add</param>
    ''' <param name="postSQL">[Optional]Postfix stuff ( like sort by )</param>
    ''' <returns>No of records returned</returns>
    ''' <remarks></remarks>
    Public Function SelectDataCount(ByVal sql As String, Optional ByVal preSQL As String = "", Optional ByVal postSQL As String = "") As Integer
        Dim r As New Random
        ' Same wrapping as the parameterised overload. The SQL text cannot carry @
        ' placeholders here, because no parameters are bound.
        sql = "SELECT COUNT(*) FROM (" & sql & ") AS TempTable" & r.Next(0, 100) & " "

        If preSQL <> "" Then sql = preSQL & vbCrLf & sql
        If postSQL <> "" Then sql = sql & vbCrLf & postSQL


        Dim cmd As DbCommand
        Dim ret As Integer

        cmd = db.GetCommand(sql, CurrentTransaction, TransactedConnection)

        ret = CInt(db.ExecuteScalar(cmd, Me.AutoCloseConnection))
        Return ret
    End Function

    ''' <summary>
    ''' Gets the appropriate db type based on the given system type.
    ''' </summary>
    ''' <param name="SystemType">system type</param>
    ''' <returns>DbType</returns>
    ''' <remarks></remarks>
    Public Function GetDBType(ByVal SystemType As System.Type) As DbType
        SyncLock htDBType
            Dim DBT As DbType = DbType.AnsiString
            ' The map is filled on the first call and read on later calls. The SyncLock keeps
            ' two threads from filling it at the same time.
            If htDBType.Count > 0 Then
                Dim o = htDBType(SystemType)
                If o IsNot Nothing Then DBT = CType(o, DbType)
            Else
                htDBType.Add(GetType(Boolean), DbType.Boolean)
                htDBType.Add(GetType(Byte), DbType.Byte)
                htDBType.Add(GetType(Byte()), DbType.Binary)
                htDBType.Add(GetType(DateTime), DbType.DateTime)
                htDBType.Add(GetType(DateTimeOffset), DbType.DateTimeOffset)
                htDBType.Add(GetType(Decimal), DbType.Decimal)
                htDBType.Add(GetType(Double), DbType.Double)
                htDBType.Add(GetType(Guid), DbType.Guid)
                htDBType.Add(GetType(Int32), DbType.Int32)
                htDBType.Add(GetType(Int16), DbType.Int16)
                htDBType.Add(GetType(Int64), DbType.Int64)
                htDBType.Add(GetType(Object), DbType.Object)
                htDBType.Add(GetType(SByte), DbType.SByte)
                htDBType.Add(GetType(Single), DbType.Single)
                htDBType.Add(GetType(String), DbType.String)
                htDBType.Add(GetType(UInt16), DbType.UInt16)
                htDBType.Add(GetType(UInt32), DbType.UInt32)
                htDBType.Add(GetType(UInt64), DbType.UInt64)
                htDBType.Add(GetType(DBNull), DbType.String)
                ' A type missing from the map gives Nothing here. That converts to AnsiString,
                ' the zero DbType, and below it becomes String, just as the lookup branch does
                ' for unmapped types.
                DBT = CType(htDBType(SystemType), DbType)
            End If
            ' SQL Server Compact gets DateTime in place of Date for DateTime values.
            If IsSQLCe Then
                'Dirty Fix for SQLCE
                If DBT = DbType.Date Then DBT = DbType.DateTime
            End If
            ' AnsiString is only the fallback for unmapped types. Binding such values as
            ' String sends them as Unicode text.
            If DBT = DbType.AnsiString Then
                DBT = DbType.String
            End If
            Return DBT
        End SyncLock
    End Function

    Public Sub AddParametersSQLCe(cmd As System.Data.Common.DbCommand, params As Dictionary(Of String, Object))
        If params Is Nothing Then Exit Sub
        If Not IsSQLCe Then
            AddParameters(cmd, params)
            Exit Sub
        End If
        For Each kv In params
            ' Values rejected by Core.IsValidValue are sent as DBNull. They are typed Binary
            ' when the value is a byte array, and String otherwise.
            If Not Core.IsValidValue(kv.Value, Nothing, False, True, True, False, False, True, True, Nothing, Nothing) Then
                If TypeOf kv.Value Is Byte() Then
                    db.AddInParameter(cmd, "@" & Core.MakeSQLCompliantParameterName(kv.Key), DbType.Binary, System.DBNull.Value)
                Else
                    db.AddInParameter(cmd, "@" & Core.MakeSQLCompliantParameterName(kv.Key), DbType.String, System.DBNull.Value)
                End If
            Else
                ' SQL Server Compact limits nvarchar to 4000 characters. Values whose text
                ' form is 4000 characters or longer are bound explicitly as NText instead of
                ' letting AddWithValue infer the type. The length is measured on ToString,
                ' whatever the value's type.
                If kv.Value.ToString.Length < 4000 Then
                    CType(cmd, SqlCeCommand).Parameters.AddWithValue("@" & Core.MakeSQLCompliantParameterName(kv.Key), kv.Value)
                Else
                    Dim param As SqlCeParameter
                    param = CType(cmd, SqlCeCommand).Parameters.Add("@" & Core.MakeSQLCompliantParameterName(kv.Key), System.Data.SqlDbType.NText)
                    param.Value = kv.Value
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds parameters to a command based on the dictionary object passed in.
    ''' </summary>
    ''' <param name="cmd">Command object</param>
    ''' <param name="params">Dictonary object containing the list of parameters</param>
    ''' <remarks></remarks>
    Public Sub AddParameters(cmd As DbCommand, params As Dictionary(Of String, Object))
        If params Is Nothing Then Exit Sub
        ' SQL Server Compact commands are routed to AddParametersSQLCe. That method routes
        ' non-Compact commands back here, and since IsSQLCe gives the same answer both times,
        ' the two never call each other in a loop.
        If IsSQLCe Then
            'For sqlce - use the other function
            AddParametersSQLCe(cmd, params)
            Exit Sub
        End If
        For Each kv In params
            ' Same null handling as the SQL Server Compact path. Valid values take their
            ' DbType from GetDBType, based on their runtime type.
            If Not Core.IsValidValue(kv.Value, Nothing, False, True, True, False, False, True, True, Nothing, Nothing) Then
                If TypeOf kv.Value Is Byte() Then
                    db.AddInParameter(cmd, "@" & Core.MakeSQLCompliantParameterName(kv.Key), DbType.Binary, System.DBNull.Value)
                Else
                    db.AddInParameter(cmd, "@" & Core.MakeSQLCompliantParameterName(kv.Key), DbType.String, System.DBNull.Value)
                End If
            Else
                db.AddInParameter(cmd, "@" & Core.MakeSQLCompliantParameterName(kv.Key), GetDBType(kv.Value.GetType), kv.Value)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Removes any alias from a table name 
    ''' </summary>
    ''' <param name="tableName">tablename eg "CLIENTS as C"</param>
    ''' <returns>tablename eg "CLIENTS"</returns>
    ''' <remarks></remarks>
    Public Shared Function RemoveAliasFromTableName(ByVal tableName As String) As String
        Dim tableNameWithNoAlias As String = ""
        ' Only an alias written with " as " is removed, in any letter case; "Clients as C"
        ' becomes "Clients". An alias without AS, as in "Clients C", is kept.
        If tableName.ToLower.Contains(" as ") Then
            tableNameWithNoAlias = Left(tableName, tableName.ToLower.IndexOf(" as "))
        Else
            tableNameWithNoAlias = tableName
        End If
        Return tableNameWithNoAlias
    End Function

#End Region '" Methods "

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' A transaction still open is rolled back with its shared connection.
                If TransactedConnection IsNot Nothing Then TransactedConnection.Dispose()
                db = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
