Namespace BL
''' <summary>
''' Lookup list of colors with a paged listing.
''' </summary>
Public Module Colors

    ''' <summary>
    ''' Adds one Colors row from column-name/value pairs; the result is whatever Core.DDA.Insert
    ''' returns.
    ''' </summary>
    Public Function InsertColor(dict As Dictionary(Of String, Object)) As Integer
        Return Core.DDA.Insert("Colors", dict)
    End Function

    Public Function GetColors(searchFor As String, criteria As String, startRowIndex As Integer, maximumRows As Integer, SortBy As String) As IDataReader
        Dim query As String = "SELECT * FROM Colors "
        ' An empty or null SortBy becomes newest CreatedDate first before the query is paged.
        If (SortBy = "") Then
            SortBy = " CreatedDate Desc"
        End If
        Return Core.DDA.SelectDataPaginated(query, startRowIndex, maximumRows, SortBy)
    End Function

    ''' <summary>
    ''' Counts the query that GetColors pages, so pager totals agree with the listing.
    ''' </summary>
    Public Function ColorsCount(searchFor As String, criteria As String) As Integer
        Dim query As String = "SELECT * FROM Colors "
        Return Core.DDA.SelectDataCount(query)
    End Function

End Module
End Namespace
