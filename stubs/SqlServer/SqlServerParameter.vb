' Stand-in for SQL Server's parameters (see SqlServerFactory.vb): they take every direction, as SqlClient's do
' (a procedure's return value), and the command hands their input values on to SQLite by name.
Imports System.Data.Common

Public Class SqlServerParameter
    Inherits DbParameter

    Private _dbType As DbType = DbType.String
    Friend DbTypeSet As Boolean

    ''' <summary>
    ''' Unlike SqlClient, which reports the type inferred from Value until one is set, this getter
    ''' reads String until the setter runs; only then does the command hand the type on to SQLite.
    ''' </summary>
    Public Overrides Property DbType As DbType
        Get
            Return _dbType
        End Get
        Set(value As DbType)
            _dbType = value
            DbTypeSet = True
        End Set
    End Property

    Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
    Public Overrides Property IsNullable As Boolean
    Public Overrides Property ParameterName As String = ""
    Public Overrides Property Size As Integer
    Public Overrides Property SourceColumn As String = ""
    Public Overrides Property SourceColumnNullMapping As Boolean
    Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current
    Public Overrides Property Value As Object

    ''' <summary>
    ''' SqlClient goes back to inferring the type from Value after a reset; here the type reads
    ''' String again and the command stops forwarding it.
    ''' </summary>
    Public Overrides Sub ResetDbType()
        _dbType = DbType.String
        DbTypeSet = False
    End Sub
End Class

Public Class SqlServerParameterCollection
    Inherits DbParameterCollection

    Friend ReadOnly Items As New List(Of DbParameter)

    Public Overrides ReadOnly Property Count As Integer
        Get
            Return Items.Count
        End Get
    End Property

    Public Overrides ReadOnly Property SyncRoot As Object
        Get
            Return Items
        End Get
    End Property

    Public Overrides Function Add(value As Object) As Integer
        Items.Add(CType(value, DbParameter))
        Return Items.Count - 1
    End Function

    Public Overrides Sub AddRange(values As Array)
        For Each v In values
            Add(v)
        Next
    End Sub

    Public Overrides Sub Clear()
        Items.Clear()
    End Sub

    Public Overrides Function Contains(value As Object) As Boolean
        Return Items.Contains(TryCast(value, DbParameter))
    End Function

    Public Overrides Function Contains(value As String) As Boolean
        Return IndexOf(value) >= 0
    End Function

    Public Overrides Sub CopyTo(array As Array, index As Integer)
        CType(Items, ICollection).CopyTo(array, index)
    End Sub

    Public Overrides Function GetEnumerator() As IEnumerator
        Return Items.GetEnumerator()
    End Function

    Public Overrides Function IndexOf(value As Object) As Integer
        Return Items.IndexOf(TryCast(value, DbParameter))
    End Function

    Public Overrides Function IndexOf(parameterName As String) As Integer
        Return Items.FindIndex(Function(p) p.ParameterName.TrimStart("@"c).Equals(parameterName.TrimStart("@"c), StringComparison.OrdinalIgnoreCase))
    End Function

    Public Overrides Sub Insert(index As Integer, value As Object)
        Items.Insert(index, CType(value, DbParameter))
    End Sub

    Public Overrides Sub Remove(value As Object)
        Items.Remove(TryCast(value, DbParameter))
    End Sub

    Public Overrides Sub RemoveAt(index As Integer)
        Items.RemoveAt(index)
    End Sub

    Public Overrides Sub RemoveAt(parameterName As String)
        Items.RemoveAt(IndexOf(parameterName))
    End Sub

    Protected Overrides Sub SetParameter(index As Integer, value As DbParameter)
        Items(index) = value
    End Sub

    Protected Overrides Sub SetParameter(parameterName As String, value As DbParameter)
        Items(IndexOf(parameterName)) = value
    End Sub

    Protected Overrides Function GetParameter(index As Integer) As DbParameter
        Return Items(index)
    End Function

    Protected Overrides Function GetParameter(parameterName As String) As DbParameter
        Return Items(IndexOf(parameterName))
    End Function
End Class
