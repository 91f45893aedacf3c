#Region " Imports "
#End Region

Public Module Core
    ''' <summary>
    ''' Linear scan. The = comparison follows Option Compare and is case-sensitive under the
    ''' default Binary.
    ''' </summary>
    Public Function ContainsColumn(ByVal reader As System.Data.IDataReader, ByVal columnName As String) As Boolean
        For i As Integer = 0 To reader.FieldCount - 1
            If reader.GetName(i) = columnName Then
                Return True
            End If
        Next
        Return False
    End Function
End Module
