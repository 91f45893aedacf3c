' Runs stock-count sessions. InsertInventoryAdjustments creates the session row and then snapshots
' every product's current total quantity as detail rows under the new session ID. Details are
' listed and filtered through the paged detail queries, and UpdateInventoryAfterProcessing writes
' the details marked posted and counted back into Inventory. The rest page, count, update and
' delete sessions and details by ID.
Namespace BL
Public Module InventoryAdjustments


    Public Function InsertInventoryAdjustments(dict As Dictionary(Of String, Object)) As Integer
        ' The session must be inserted first, since its returned ID is the session key on every
        ' snapshot row.
        Dim InventoryAdjustmentID As Integer = Core.DDA.Insert("InventoryAdjustmentSessions", dict)
        InsertProductsForInventoryAdjustment(InventoryAdjustmentID)
        Return InventoryAdjustmentID
    End Function

    Public Function UpdateInventoryAdjustments(dict As Dictionary(Of String, Object), InventorySessionID As Integer) As Integer
        Return Core.DDA.Update("InventoryAdjustmentSessions", dict, "InventorySessionID=" & InventorySessionID)
    End Function

    Public Function DeleteInventoryAdjustments(InventorySessionID As Integer) As Integer
        Return Core.DDA.Delete("InventoryAdjustmentSessions", "InventorySessionID=" & InventorySessionID, False)
    End Function

    ''' <summary>
    ''' The Integer session ID is written into the SELECT list as a constant, so every snapshot row
    ''' carries it; the return is the ExecuteNonQuery result.
    ''' </summary>
    Public Function InsertProductsForInventoryAdjustment(InventoryAdjustmentID As Integer) As Integer
        ' Because of the LEFT JOIN, a product with no Inventory row gets a detail with
        ' OriginalQuantity NULL. A product with several Inventory rows gets one detail with their sum.
        Dim query As String = "INSERT INTO InventoryAdjustmentDetails(InventorySessionID,ProductID,OriginalQuantity) " & _
                              " SELECT " & InventoryAdjustmentID & ", Products.ProductID,SUM(Inventory.Quantity) FROM Products LEFT JOIN Inventory ON Products.ProductID = Inventory.ProductID GROUP BY Products.ProductID"

        Return Core.DDA.ExecuteNonQuery(query)
    End Function

    Public Function GetAllInventorySessions() As IDataReader
        Dim query As String = "SELECT * FROM InventoryAdjustmentSessions Order By InventorySessionID DESC"
        Return Core.DDA.SelectData(query)
    End Function


    ''' <summary>
    ''' Sessions are paged newest CreatedDate first unless a sort is given.
    ''' </summary>
    Public Function GetAllInventorySessions(searchFor As String, criteria As String, startRowIndex As Integer, maximumRows As Integer, SortBy As String) As IDataReader
        Dim query As String = "SELECT * FROM InventoryAdjustmentSessions "

        If (SortBy = "") Then
            SortBy = " CreatedDate Desc"
        End If

        Return Core.DDA.SelectDataPaginated(query, startRowIndex, maximumRows, SortBy)
    End Function


    Public Function GetAllInventorySessionCount(searchFor As String, criteria As String) As Integer

        Dim query As String = "SELECT * FROM InventoryAdjustmentSessions "

        Return Core.DDA.SelectDataCount(query)
    End Function

    Public Function GetInventoryAdjustmentDetails(searchFor As String, criteria As String, startRowIndex As Integer, maximumRows As Integer, SortBy As String) As IDataReader
        ' Products drives the join, so a product with no detail row still shows with NULL detail
        ' columns, and a product with details in two sessions shows twice unless criteria selects
        ' one session.
        Dim query As String = "SELECT InventoryAdjustmentDetails.*, Products.ProductName FROM Products LEFT JOIN InventoryAdjustmentDetails ON Products.ProductID = InventoryAdjustmentDetails.ProductID "
        If (searchFor <> "") Then
            ' Doubling single quotes keeps a search like O'Brien inside the literal; % and _ typed
            ' in the search still act as LIKE wildcards.
            query += " WHERE (Products.ProductName LIKE '%" & searchFor.Replace("'", "''") & "%') "
        End If
        ' criteria is appended as SQL text: "InventorySessionID=4" alone yields " WHERE
        ' InventorySessionID=4", and with a search it yields "... AND InventorySessionID=4".
        If (criteria <> "") Then
            If (query.Contains("WHERE") = False) Then
                query += " WHERE " & criteria
            Else
                query += " AND " & criteria
            End If
        End If
        If (SortBy = "") Then
            SortBy = " ProductName ASC"
        End If
        Return Core.DDA.SelectDataPaginated(query, startRowIndex, maximumRows, SortBy)
    End Function


    Public Function GetInventoryAdjustmentDetailsCount(searchFor As String, criteria As String) As Integer

        ' The query is built the same way as in GetInventoryAdjustmentDetails so the total agrees
        ' with its pages.
        Dim query As String = "SELECT InventoryAdjustmentDetails.*, Products.ProductName FROM Products LEFT JOIN InventoryAdjustmentDetails ON Products.ProductID = InventoryAdjustmentDetails.ProductID "
        If (searchFor <> "") Then
            query += " WHERE (Products.ProductName LIKE '%" & searchFor.Replace("'", "''") & "%') "
        End If
        If (criteria <> "") Then
            If (query.Contains("WHERE") = False) Then
                query += " WHERE " & criteria
            Else
                query += " AND " & criteria
            End If
        End If
        Return Core.DDA.SelectDataCount(query)
    End Function

    Public Function InsertInventoryAdjustmentDetails(dict As Dictionary(Of String, Object)) As Integer
        Return Core.DDA.Insert("InventoryAdjustmentDetails", dict)
    End Function

    ''' <summary>
    ''' The condition is on InventorySessionID, so the dictionary's values are written to every
    ''' detail of that session, not to one detail.
    ''' </summary>
    Public Function UpdateInventoryAdjustmentDetail(dict As Dictionary(Of String, Object), InventorySessionID As Integer) As Integer
        Return Core.DDA.Update("InventoryAdjustmentDetails", dict, "InventorySessionID=" & InventorySessionID)
    End Function

    ''' <summary>
    ''' Removes a single detail by DetailID, unlike the session-wide update above.
    ''' </summary>
    Public Function DeleteInventoryAdjustmentDetail(DetailID As Integer) As Integer
        Return Core.DDA.Delete("InventoryAdjustmentDetails", "DetailID=" & DetailID, False)
    End Function

    ''' <summary>
    ''' LastUpdatedDate takes the detail's PostedDate, so it shows when the count was posted rather
    ''' than when this ran; a product with no Inventory row is left alone, since the join needs a
    ''' matching row.
    ''' </summary>
    Public Function UpdateInventoryAfterProcessing(InventorySessionID As Integer) As Integer
        ' Sets Quantity to the counted value rather than adding the difference. Original 10 and
        ' counted 7 gives 7, and running it twice gives the same result. Only posted, counted
        ' details of this session apply. If a product has several Inventory rows, its newest one
        ' gets the counted quantity and the others 0, so the product's stock is the count.
        Dim query As String = " UPDATE Inventory set Inventory.Quantity = CASE WHEN Inventory.InventoryID = (SELECT MAX(Newest.InventoryID) FROM Inventory Newest WHERE Newest.ProductID = Inventory.ProductID) THEN InventoryAdjustmentDetails.CountedQuantity ELSE 0 END, " & _
                              " Inventory.LastUpdatedDate = InventoryAdjustmentDetails.PostedDate " & _
                              " FROM Inventory, InventoryAdjustmentDetails WHERE InventoryAdjustmentDetails.ProductID = Inventory.ProductID " & _
                              " AND InventoryAdjustmentDetails.IsPosted = 1 AND InventoryAdjustmentDetails.IsCounted = 1 AND InventoryAdjustmentDetails.InventorySessionID = " & InventorySessionID

        Return Core.DDA.ExecuteNonQuery(query)
    End Function

End Module
End Namespace
