' Serves TapeColors rows: insert, update and delete by TapeColorID with a column-to-value
' dictionary, a full list in TapeColor order, and a paged list with a matching total count.
Namespace BL
Public Module TapeColors


    Public Function InsertTapeColor(dict As Dictionary(Of String, Object)) As Integer
        Return Core.DDA.Insert("TapeColors", dict)
    End Function

    Public Function UpdateTapeColor(dict As Dictionary(Of String, Object), TapeColorID As Integer) As Integer
        ' TapeColorID is an Integer, so the condition is always "TapeColorID=<digits>".
        Return Core.DDA.Update("TapeColors", dict, "TapeColorID=" & TapeColorID)
    End Function

    Public Function DeleteTapeColor(TapeColorID As Integer) As Integer
        Return Core.DDA.Delete("TapeColors", "TapeColorID=" & TapeColorID, False)
    End Function

    Public Function GetAllTapeColors() As IDataReader
        ' The full list is sorted alphabetically by TapeColor, not by ID.
        Dim query As String = "SELECT * FROM TapeColors Order By TapeColor ASC"
        Return Core.DDA.SelectData(query)
    End Function


    Public Function GetTapeColors(searchFor As String, criteria As String, startRowIndex As Integer, maximumRows As Integer, SortBy As String) As IDataReader
        Dim query As String = "SELECT * FROM TapeColors "
        ' An empty sort gives newest CreatedDate first; TapeColorsCount counts the same table for
        ' the pager.
        If (SortBy = "") Then
            SortBy = " CreatedDate Desc"
        End If
        Return Core.DDA.SelectDataPaginated(query, startRowIndex, maximumRows, SortBy)
    End Function


    Public Function TapeColorsCount(searchFor As String, criteria As String) As Integer
        Dim query As String = "SELECT * FROM TapeColors "

        Return Core.DDA.SelectDataCount(query)
    End Function

End Module
End Namespace
