Namespace BL
''' <summary>
''' Lookup list of core diameters with a paged listing.
''' </summary>
Public Module CoreDiameters

    ''' <summary>
    ''' Adds one CoreDiameters row from column-name/value pairs, returning what Core.DDA.Insert
    ''' returns.
    ''' </summary>
    Public Function InsertCoreDiameter(dict As Dictionary(Of String, Object)) As Integer
        Return Core.DDA.Insert("CoreDiameters", dict)
    End Function

    Public Function GetCoreDiameters(searchFor As String, criteria As String, startRowIndex As Integer, maximumRows As Integer, SortBy As String) As IDataReader
        Dim query As String = "SELECT * FROM CoreDiameters "
        ' Visual Basic treats Nothing as "" here, so a missing sort also falls back to the newest
        ' CreatedDate first.
        If (SortBy = "") Then
            SortBy = " CreatedDate Desc"
        End If
        Return Core.DDA.SelectDataPaginated(query, startRowIndex, maximumRows, SortBy)
    End Function

    ''' <summary>
    ''' Built on the same query as GetCoreDiameters, so the total matches the paged rows.
    ''' </summary>
    Public Function CoreDiametersCount(searchFor As String, criteria As String) As Integer
        Dim query As String = "SELECT * FROM CoreDiameters "
        Return Core.DDA.SelectDataCount(query)
    End Function

End Module
End Namespace
