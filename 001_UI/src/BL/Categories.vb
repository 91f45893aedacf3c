Namespace BL
''' <summary>
''' Lookup list of categories with paged and full listings.
''' </summary>
Public Module Categories

    ''' <summary>
    ''' Adds one Categories row from the column-name/value pairs and returns what Core.DDA.Insert
    ''' returns.
    ''' </summary>
    Public Function InsertCategory(dict As Dictionary(Of String, Object)) As Integer
        Return Core.DDA.Insert("Categories", dict)
    End Function

    ''' <summary>
    ''' Every category in one unpaged reader, highest CategoryID first, unlike GetCategories, which
    ''' pages and sorts by CreatedDate by default.
    ''' </summary>
    Public Function GetAllCategories() As IDataReader
        Dim query As String = "SELECT * FROM Categories Order By CategoryID DESC"
        Return Core.DDA.SelectData(query)
    End Function

    Public Function GetCategories(searchFor As String, criteria As String, startRowIndex As Integer, maximumRows As Integer, SortBy As String) As IDataReader
        Dim query As String = "SELECT * FROM Categories "
        ' A null SortBy equals "" here too, so both give the newest CreatedDate first.
        If (SortBy = "") Then
            SortBy = " CreatedDate Desc"
        End If
        Return Core.DDA.SelectDataPaginated(query, startRowIndex, maximumRows, SortBy)
    End Function

    ''' <summary>
    ''' Uses the same query as GetCategories, so the count fits its pages.
    ''' </summary>
    Public Function CategoriesCount(searchFor As String, criteria As String) As Integer
        Dim query As String = "SELECT * FROM Categories "
        Return Core.DDA.SelectDataCount(query)
    End Function

End Module
End Namespace
