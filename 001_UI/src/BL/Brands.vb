Namespace BL
''' <summary>
''' Lookup list of brands with a paged listing.
''' </summary>
Public Module Brands

    ''' <summary>
    ''' Adds one Brands row from the column-name/value pairs and returns what Core.DDA.Insert
    ''' returns.
    ''' </summary>
    Public Function InsertBrand(dict As Dictionary(Of String, Object)) As Integer
        Return Core.DDA.Insert("Brands", dict)
    End Function

    Public Function GetBrands(searchFor As String, criteria As String, startRowIndex As Integer, maximumRows As Integer, SortBy As String) As IDataReader
        Dim query As String = "SELECT * FROM Brands "
        ' Nothing compares equal to "" in Visual Basic, so a null or an empty SortBy both fall
        ' back to the newest CreatedDate first.
        If (SortBy = "") Then
            SortBy = " CreatedDate Desc"
        End If
        Return Core.DDA.SelectDataPaginated(query, startRowIndex, maximumRows, SortBy)
    End Function

    ''' <summary>
    ''' Counts over the same query that GetBrands pages, so a pager's total matches the listing.
    ''' </summary>
    Public Function BrandsCount(searchFor As String, criteria As String) As Integer
        Dim query As String = "SELECT * FROM Brands "
        Return Core.DDA.SelectDataCount(query)
    End Function

End Module
End Namespace
