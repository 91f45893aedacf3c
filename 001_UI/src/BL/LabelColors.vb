' Passes LabelColors rows to and from the data layer: insert, update and delete by LabelColorID
' using a column-to-value dictionary, a full list newest ID first, and a paged list with a total
' count.
Namespace BL
Public Module LabelColors


    Public Function InsertLabelColor(dict As Dictionary(Of String, Object)) As Integer
        Return Core.DDA.Insert("LabelColors", dict)
    End Function

    Public Function UpdateLabelColor(dict As Dictionary(Of String, Object), LabelColorID As Integer) As Integer
        ' LabelColorID is an Integer, so the condition is always "LabelColorID=<digits>".
        Return Core.DDA.Update("LabelColors", dict, "LabelColorID=" & LabelColorID)
    End Function

    Public Function DeleteLabelColor(LabelColorID As Integer) As Integer
        Return Core.DDA.Delete("LabelColors", "LabelColorID=" & LabelColorID, False)
    End Function

    Public Function GetAllLabelColors() As IDataReader
        Dim query As String = "SELECT * FROM LabelColors Order By LabelColorID DESC"
        Return Core.DDA.SelectData(query)
    End Function


    Public Function GetLabelColors(searchFor As String, criteria As String, startRowIndex As Integer, maximumRows As Integer, SortBy As String) As IDataReader
        Dim query As String = "SELECT * FROM LabelColors "
        ' With no sort given, pages come newest CreatedDate first; LabelColorsCount reads the same
        ' table, so its total fits these pages.
        If (SortBy = "") Then
            SortBy = " CreatedDate Desc"
        End If
        Return Core.DDA.SelectDataPaginated(query, startRowIndex, maximumRows, SortBy)
    End Function


    Public Function LabelColorsCount(searchFor As String, criteria As String) As Integer
        Dim query As String = "SELECT * FROM LabelColors "

        Return Core.DDA.SelectDataCount(query)
    End Function

End Module
End Namespace
