' Wraps the TapeWidths table: insert, update and delete by TapeWidthID from a column-to-value
' dictionary, a full list by descending ID, and paged rows with a total count over the same table.
Namespace BL
Public Module TapeWidths


    Public Function InsertTapeWidth(dict As Dictionary(Of String, Object)) As Integer
        Return Core.DDA.Insert("TapeWidths", dict)
    End Function

    Public Function UpdateTapeWidth(dict As Dictionary(Of String, Object), TapeWidthID As Integer) As Integer
        ' TapeWidthID is an Integer, so the condition is always "TapeWidthID=<digits>".
        Return Core.DDA.Update("TapeWidths", dict, "TapeWidthID=" & TapeWidthID)
    End Function

    Public Function DeleteTapeWidth(TapeWidthID As Integer) As Integer
        Return Core.DDA.Delete("TapeWidths", "TapeWidthID=" & TapeWidthID, False)
    End Function

    Public Function GetAllTapeWidths() As IDataReader
        Dim query As String = "SELECT * FROM TapeWidths Order By TapeWidthID DESC"
        Return Core.DDA.SelectData(query)
    End Function


    Public Function GetTapeWidths(searchFor As String, criteria As String, startRowIndex As Integer, maximumRows As Integer, SortBy As String) As IDataReader
        Dim query As String = "SELECT * FROM TapeWidths "
        ' With an empty sort, pages show newest CreatedDate first; TapeWidthsCount counts the same
        ' table, keeping the pager total consistent.
        If (SortBy = "") Then
            SortBy = " CreatedDate Desc"
        End If
        Return Core.DDA.SelectDataPaginated(query, startRowIndex, maximumRows, SortBy)
    End Function


    Public Function TapeWidthsCount(searchFor As String, criteria As String) As Integer
        Dim query As String = "SELECT * FROM TapeWidths "

        Return Core.DDA.SelectDataCount(query)
    End Function

End Module
End Namespace
