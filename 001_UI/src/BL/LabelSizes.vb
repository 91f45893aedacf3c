' Handles LabelSizes rows for callers: insert, update and delete by LabelSizeID with a
' column-to-value dictionary, a full list ordered by descending ID, and a paged list paired with a
' row count.
Namespace BL
Public Module LabelSizes


    Public Function InsertLabelSize(dict As Dictionary(Of String, Object)) As Integer
        Return Core.DDA.Insert("LabelSizes", dict)
    End Function

    Public Function UpdateLabelSize(dict As Dictionary(Of String, Object), LabelSizeID As Integer) As Integer
        ' Because LabelSizeID is an Integer, the condition is always "LabelSizeID=<digits>".
        Return Core.DDA.Update("LabelSizes", dict, "LabelSizeID=" & LabelSizeID)
    End Function

    Public Function DeleteLabelSize(LabelSizeID As Integer) As Integer
        Return Core.DDA.Delete("LabelSizes", "LabelSizeID=" & LabelSizeID, False)
    End Function

    Public Function GetAllLabelSizes() As IDataReader
        Dim query As String = "SELECT * FROM LabelSizes Order By LabelSizeID DESC"
        Return Core.DDA.SelectData(query)
    End Function


    Public Function GetLabelSizes(searchFor As String, criteria As String, startRowIndex As Integer, maximumRows As Integer, SortBy As String) As IDataReader
        Dim query As String = "SELECT * FROM LabelSizes "
        ' An empty sort orders pages by newest CreatedDate; LabelSizesCount counts the same table,
        ' so the pager's total matches.
        If (SortBy = "") Then
            SortBy = " CreatedDate Desc"
        End If
        Return Core.DDA.SelectDataPaginated(query, startRowIndex, maximumRows, SortBy)
    End Function


    Public Function LabelSizesCount(searchFor As String, criteria As String) As Integer
        Dim query As String = "SELECT * FROM LabelSizes "

        Return Core.DDA.SelectDataCount(query)
    End Function

End Module
End Namespace
