' Wraps the TapeLengths table: insert, update and delete by TapeLengthID with a column-to-value
' dictionary, a full list newest ID first, and a paged list whose total comes from a count over
' the same table.
Namespace BL
Public Module TapeLengths


    Public Function InsertTapeLength(dict As Dictionary(Of String, Object)) As Integer
        Return Core.DDA.Insert("TapeLengths", dict)
    End Function

    Public Function UpdateTapeLength(dict As Dictionary(Of String, Object), TapeLengthID As Integer) As Integer
        ' TapeLengthID is an Integer, so the condition is always "TapeLengthID=<digits>".
        Return Core.DDA.Update("TapeLengths", dict, "TapeLengthID=" & TapeLengthID)
    End Function

    Public Function DeleteTapeLength(TapeLengthID As Integer) As Integer
        Return Core.DDA.Delete("TapeLengths", "TapeLengthID=" & TapeLengthID, False)
    End Function

    Public Function GetAllTapeLengths() As IDataReader
        Dim query As String = "SELECT * FROM TapeLengths Order By TapeLengthID DESC"
        Return Core.DDA.SelectData(query)
    End Function


    Public Function GetTapeLengths(searchFor As String, criteria As String, startRowIndex As Integer, maximumRows As Integer, SortBy As String) As IDataReader
        Dim query As String = "SELECT * FROM TapeLengths "
        ' When no sort arrives, pages are ordered by newest CreatedDate; TapeLengthsCount reads
        ' the same table, so the total fits.
        If (SortBy = "") Then
            SortBy = " CreatedDate Desc"
        End If
        Return Core.DDA.SelectDataPaginated(query, startRowIndex, maximumRows, SortBy)
    End Function


    Public Function TapeLengthsCount(searchFor As String, criteria As String) As Integer
        Dim query As String = "SELECT * FROM TapeLengths "

        Return Core.DDA.SelectDataCount(query)
    End Function

End Module
End Namespace
