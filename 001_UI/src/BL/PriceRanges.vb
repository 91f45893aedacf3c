' Moves PriceRanges rows between callers and the data layer: insert, update and delete by
' PriceRangeID from a column-to-value dictionary, a full list newest ID first, and paged rows with
' a matching total count.
Namespace BL
Public Module PriceRanges


    Public Function InsertPriceRange(dict As Dictionary(Of String, Object)) As Integer
        Return Core.DDA.Insert("PriceRanges", dict)
    End Function

    Public Function UpdatePriceRange(dict As Dictionary(Of String, Object), PriceRangeID As Integer) As Integer
        ' PriceRangeID is an Integer, so the condition is always "PriceRangeID=<digits>".
        Return Core.DDA.Update("PriceRanges", dict, "PriceRangeID=" & PriceRangeID)
    End Function

    Public Function DeletePriceRange(PriceRangeID As Integer) As Integer
        Return Core.DDA.Delete("PriceRanges", "PriceRangeID=" & PriceRangeID, False)
    End Function

    Public Function GetAllPriceRanges() As IDataReader
        Dim query As String = "SELECT * FROM PriceRanges Order By PriceRangeID DESC"
        Return Core.DDA.SelectData(query)
    End Function


    Public Function GetPriceRanges(searchFor As String, criteria As String, startRowIndex As Integer, maximumRows As Integer, SortBy As String) As IDataReader
        Dim query As String = "SELECT * FROM PriceRanges "
        ' If no sort is passed, pages run newest CreatedDate first; PriceRangesCount uses the same
        ' table, so its count lines up with them.
        If (SortBy = "") Then
            SortBy = " CreatedDate Desc"
        End If
        Return Core.DDA.SelectDataPaginated(query, startRowIndex, maximumRows, SortBy)
    End Function


    Public Function PriceRangesCount(searchFor As String, criteria As String) As Integer
        Dim query As String = "SELECT * FROM PriceRanges "

        Return Core.DDA.SelectDataCount(query)
    End Function

End Module
End Namespace
