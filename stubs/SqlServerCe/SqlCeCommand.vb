' Stand-in for SQL Server Compact's ADO.NET types (System.Data.SqlServerCe), a Windows-only engine that no
' registry serves. Only what DirectDataAccess.AddParametersSQLCe calls: typed parameters on a command.
Imports System.Data.Common

Namespace System.Data.SqlServerCe

    Public MustInherit Class SqlCeCommand
        Inherits DbCommand

        Public Shadows ReadOnly Property Parameters As New SqlCeParameterCollection(Me)
    End Class

    Public Class SqlCeParameter
        Friend Inner As DbParameter
        ''' <summary>
        ''' Only stored here: it never reaches the inner parameter, whereas SQL Server Compact's
        ''' parameter binds its value with this type.
        ''' </summary>
        Public Property SqlDbType As SqlDbType

        Public Property Value As Object
            Get
                Return Inner.Value
            End Get
            Set(value As Object)
                Inner.Value = value
            End Set
        End Property
    End Class

    Public Class SqlCeParameterCollection
        Private ReadOnly _command As DbCommand

        Public Sub New(command As DbCommand)
            _command = command
        End Sub

        Public Function Add(name As String, type As SqlDbType) As SqlCeParameter
            Return AddWithValue(name, Nothing, type)
        End Function

        Public Function AddWithValue(name As String, value As Object, Optional type As SqlDbType = SqlDbType.NVarChar) As SqlCeParameter
            Dim p = _command.CreateParameter
            p.ParameterName = name
            p.Value = value
            _command.Parameters.Add(p)
            Return New SqlCeParameter With {.Inner = p, .SqlDbType = type}
        End Function
    End Class

End Namespace
