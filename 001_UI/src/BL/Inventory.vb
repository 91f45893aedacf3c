' Thin wrappers over the Inventory table: insert, update and delete by InventoryID with a
' column-to-value dictionary, a product's rows newest ID first, and a paged stock summary whose
' total comes from the same grouped query.
Namespace BL
Public Module Inventory


    Public Function InsertInventory(dict As Dictionary(Of String, Object)) As Integer
        Return Core.DDA.Insert("Inventory", dict)
    End Function

    Public Function UpdateInventory(dict As Dictionary(Of String, Object), InventoryID As Integer) As Integer
        ' InventoryID is an Integer, so the condition is always "InventoryID=<digits>".
        Return Core.DDA.Update("Inventory", dict, "InventoryID=" & InventoryID)
    End Function

    Public Function DeleteInventory(InventoryID As Integer) As Integer
        Return Core.DDA.Delete("Inventory", "InventoryID=" & InventoryID, False)
    End Function

    Public Function GetAllInventoryByProductID(ProductId As Integer) As IDataReader
        ' Newest InventoryID comes first, and the reader is the caller's to dispose.
        Dim query As String = "SELECT * FROM Inventory WHERE ProductID = " & ProductId & " Order By InventoryID DESC"
        Return Core.DDA.SelectData(query)
    End Function

    Public Function GetStock(searchFor As String, criteria As String, startRowIndex As Integer, maximumRows As Integer, SortBy As String) As IDataReader
        ' The LEFT JOINs keep every product, even one with no brand, category or inventory; ISNULL
        ' makes missing quantities 0, so no Inventory rows gives Stock 0 and rows of 5 and -2 give
        ' 3.
        Dim query As String = "SELECT Brands.BrandName,Categories.CategoryName, Products.ProductName,Products.ProductID, SUM(ISNULL(Inventory.Quantity,0)) As Stock FROM Products LEFT JOIN Brands ON Products.BrandID = Brands.BrandID LEFT JOIN Categories ON Products.CategoryID = Categories.CategoryID  LEFT JOIN Inventory ON Products.ProductID = Inventory.ProductID GROUP BY Brands.BrandName,Categories.CategoryName,Products.ProductName,Products.ProductID "
        If (SortBy = "") Then
            SortBy = " BrandName Asc"
        End If
        Return Core.DDA.SelectDataPaginated(query, startRowIndex, maximumRows, SortBy)
    End Function


    Public Function GetStockCount(searchFor As String, criteria As String) As Integer
        ' This is kept identical to the GetStock query so the count matches the pages.
        Dim query As String = "SELECT Brands.BrandName,Categories.CategoryName, Products.ProductName,Products.ProductID, SUM(ISNULL(Inventory.Quantity,0)) As Stock FROM Products LEFT JOIN Brands ON Products.BrandID = Brands.BrandID LEFT JOIN Categories ON Products.CategoryID = Categories.CategoryID  LEFT JOIN Inventory ON Products.ProductID = Inventory.ProductID GROUP BY Brands.BrandName,Categories.CategoryName,Products.ProductName,Products.ProductID "
        Return Core.DDA.SelectDataCount(query)
    End Function


End Module
End Namespace
