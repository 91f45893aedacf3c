' Keeps Products rows through the data layer: insert, update and delete by ProductID with a
' column-to-value dictionary, full and paged lists, a lookup by ID, and GetFileIdsByProductID,
' which reads that lookup's FileIds column and hands it back as a string.
Namespace BL
Public Module Products


    Public Function InsertProduct(dict As Dictionary(Of String, Object)) As Integer
        Return Core.DDA.Insert("Products", dict)
    End Function

    Public Function UpdateProduct(dict As Dictionary(Of String, Object), ProductID As Integer) As Integer
        Return Core.DDA.Update("Products", dict, "ProductID=" & ProductID)
    End Function

    Public Function DeleteProduct(ProductID As Integer) As Integer
        Return Core.DDA.Delete("Products", "ProductID=" & ProductID, False)
    End Function

    Public Function GetAllProducts() As IDataReader
        Dim query As String = "SELECT * FROM Products Order By ProductID DESC"
        Return Core.DDA.SelectData(query)
    End Function


    Public Function GetProducts(searchFor As String, criteria As String, startRowIndex As Integer, maximumRows As Integer, SortBy As String) As IDataReader
        Dim query As String = "SELECT * FROM Products "
        ' Without a sort, newest CreatedDate comes first; ProductsCount reads the same table for
        ' the total.
        If (SortBy = "") Then
            SortBy = " CreatedDate Desc"
        End If
        Return Core.DDA.SelectDataPaginated(query, startRowIndex, maximumRows, SortBy)
    End Function


    Public Function ProductsCount(searchFor As String, criteria As String) As Integer
        Dim query As String = "SELECT * FROM Products "

        Return Core.DDA.SelectDataCount(query)
    End Function

    Public Function GetProductByProductID(ProductID As Integer) As IDataReader
        ' The Integer ID keeps the condition to "ProductID = <digits>", and the caller disposes
        ' the reader.
        Dim query As String = "SELECT * FROM Products WHERE ProductID = " & ProductID

        Return Core.DDA.SelectData(query)
    End Function

    ''' <summary>
    ''' Returns "" when no row has this ID; otherwise the FileIds value passes through
    ''' ValueOrDefault with "" as the fallback.
    ''' </summary>
    Public Function GetFileIdsByProductID(ProductID As Integer) As String
        Dim FileIDs As String = ""
        Dim dataReader As IDataReader = GetProductByProductID(ProductID)
        Try
            If dataReader.Read Then
                FileIDs = BRALEVO.Helpers.Core.ValueOrDefault(dataReader("FileIds"), "", True).ToString
            End If
            ' Close runs on the normal path; Finally still disposes the reader if Read or the
            ' column access throws.
            dataReader.Close()
        Finally
            If dataReader IsNot Nothing Then dataReader.Dispose()
        End Try

        Return FileIDs
    End Function
End Module
End Namespace
