Public Class Hierarchy

    ''' <summary>
    ''' The assigned Data Access Business Logic Class. Required for database interactions.
    ''' </summary>
    ''' <remarks></remarks>
    Private _DataAccessBL As DirectDataAccess
    Private Property DataAccessBL As DirectDataAccess
        Get
            Return _DataAccessBL
        End Get
        Set(ByVal value As DirectDataAccess)
            _DataAccessBL = value
        End Set
    End Property


    ''' <summary>
    ''' Initializes a new hierarchy class logic wrapper using the required data access business logic for database interaction.
    ''' </summary>
    ''' <param name="da"></param>
    ''' <remarks>Requires the initialized data access object.</remarks>
    Public Sub New(ByVal da As DirectDataAccess)
        If da Is Nothing Then
            Throw New Exception("A Data Access Object is required to perform hierarchy operations.")
        Else
            DataAccessBL = da
        End If
    End Sub
    

#Region "Hierarchy Functions"

    ''' <summary>
    ''' Retrieve all sub elements of a specific start node. For example level 0 and down
    ''' or level 1 and down etc. This way you can get your tree sub nodes.
    ''' Includes the start node itself as well.
    ''' </summary>
    ''' <param name="TableName">Table name to use.</param>
    ''' <param name="IDColumnName">The name of the ID attribute in the table.</param>
    ''' <param name="ParentIDColumnName">Name of the parent ID attribute.</param>
    ''' <param name="StartID">ID to start retrieval</param>
    ''' <returns>CSV formatted string containing all sub elements of the start element including the start element itself.</returns>
    ''' <remarks></remarks>
    Public Function GetTreeSubElementsAsCSV(ByVal TableName As String, ByVal IDColumnName As String, ByVal ParentIDColumnName As String, ByVal StartID As Integer, Optional ByVal IncludeCurrentElement As Boolean = False, Optional ByVal AutoRemoveAliasFromTableName As Boolean = True) As String
        Return GetTreeSubElementsAsCSV(TableName, IDColumnName, ParentIDColumnName, StartID.ToString, IncludeCurrentElement, AutoRemoveAliasFromTableName)
    End Function


    ''' <summary>
    ''' Retrieve all sub elements of a specific start node. For example level 0 and down
    ''' or level 1 and down etc. This way you can get your tree sub nodes.
    ''' Includes the start node itself as well.
    ''' </summary>
    ''' <param name="TableName">Table name to use.</param>
    ''' <param name="IDColumnName">The name of the ID attribute in the table.</param>
    ''' <param name="ParentIDColumnName">Name of the parent ID attribute.</param>
    ''' <param name="StartID">ID to start retrieval</param>
    ''' <returns>CSV formatted string containing all sub elements of the start element including the start element itself.</returns>
    ''' <remarks></remarks>
    Public Function GetTreeSubElementsAsCSV(ByVal TableName As String, ByVal IDColumnName As String, ByVal ParentIDColumnName As String, ByVal StartID As String, Optional ByVal IncludeCurrentElement As Boolean = False, Optional ByVal AutoRemoveAliasFromTableName As Boolean = True) As String
        If AutoRemoveAliasFromTableName Then TableName = DirectDataAccess.RemoveAliasFromTableName(TableName)

        Dim SubDT As DataTable = Me.GetTreeSubElements(TableName, IDColumnName, ParentIDColumnName, StartID)

        Dim SubElementsArray As String = ""

        If SubDT.Rows.Count > 0 Then
            For Each dr As DataRow In SubDT.Rows
                'If (current element included in case) dr != StartID
                If IncludeCurrentElement Or (Not IncludeCurrentElement And Not dr(IDColumnName).ToString = StartID) Then SubElementsArray = SubElementsArray & dr(IDColumnName).ToString & ","
            Next

        End If

        'Remove the last ","
        SubElementsArray = SubElementsArray.TrimEnd(","c)

        Return SubElementsArray
    End Function

    ''' <summary>
    ''' Retrieve all sub elements of a specific start node. For example level 0 and down
    ''' or level 1 and down etc. This way you can get your tree sub nodes.
    ''' Includes the start node itself as well.
    ''' </summary>
    ''' <param name="TableName">Table name to use.</param>
    ''' <param name="IDColumnName">The name of the ID attribute in the table.</param>
    ''' <param name="ParentIDColumnName">Name of the parent ID attribute.</param>
    ''' <param name="StartID">ID to start retrieval</param>
    ''' <returns>Datatable containing all sub elements of the start element including the start element itself.</returns>
    ''' <remarks>Source: http://stackoverflow.com/questions/12844034/how-do-recursive-self-referring-cte-expressions-work/12848611#12848611</remarks>
    Public Function GetTreeSubElements(ByVal TableName As String, ByVal IDColumnName As String, ByVal ParentIDColumnName As String, ByVal StartID As String, Optional ByVal AutoRemoveAliasFromTableName As Boolean = True) As DataTable
        If AutoRemoveAliasFromTableName Then TableName = DirectDataAccess.RemoveAliasFromTableName(TableName)

        Dim SQL As String = ""
        SQL &= "WITH SubNodes(distance, " & IDColumnName & ", " & ParentIDColumnName & ") AS "

        '* using the Constant Start Value in the WHERE clause
        'This select gets the root elements
        SQL &= "("
        SQL &= "SELECT 0, h." & IDColumnName & ", h." & ParentIDColumnName & " "
        SQL &= "FROM " & TableName & " h where CONVERT(VARCHAR(250), " & "h." & IDColumnName & ") = '" & Replace(StartID, "'", "''") & "' "
        If BRALEVO.Helpers.Core.ValueOrDefault(StartID, "").ToString = "" Then SQL &= "OR CONVERT(VARCHAR(250), " & "h." & ParentIDColumnName & ") = '" & Replace(StartID, "'", "''") & "' OR h." & ParentIDColumnName & " IS NULL "
        SQL &= "UNION ALL "
        '*** UNION ALL
        '* Now we use the Recursive Nature of CTE
        '* This select gets the next levels.
        SQL &= "SELECT distance+1, h." & IDColumnName & ", h." & ParentIDColumnName & " "
        SQL &= "FROM " & TableName & " h INNER JOIN SubNodes sn on h." & ParentIDColumnName & " = sn." & IDColumnName & ") "
        '* thus it joines the infinite combinations of the above rows
        ' finally we convert the Cte(s) into an Sql Query
        SQL &= "SELECT * FROM SubNodes "

        Dim Result As DataTable
        Result = BRALEVO.Helpers.Core.ToDataTable(DataAccessBL.SelectData(SQL))
        Return Result

    End Function

    ''' <summary>
    ''' Gets a datatable containing all levels below of current parent
    ''' </summary>
    ''' <param name="TableName">The table to use</param>
    ''' <param name="IDColumnName">The ID column of the table hierarchy</param>
    ''' <param name="ParentIDColumnName">The parent ID column of the table hierarchy</param>
    ''' <param name="ParentID">The parent ID</param>
    ''' <param name="OriginalDT">A datatable that's updated in the function. Contains all levels below.</param>
    ''' <param name="RefCount">A referenced counter/param.</param>
    ''' <returns>A datatable containing all levels below</returns>
    ''' <remarks></remarks>
    Public Function GetSubLevels(ByVal TableName As String, ByVal IDColumnName As String, ByVal ParentIDColumnName As String, ByVal ParentID As Integer, ByRef OriginalDT As DataTable, ByRef RefCount As Integer) As DataTable
        Dim SQL As String = ""
        Dim dr As DataRow

        SQL = "SELECT " & IDColumnName & " FROM " & TableName & " WHERE " & ParentIDColumnName & " = " & ParentID & " "

        'If Parent ID is 0, don't look for parent ID's eqaul to 0
        'Parent ID's equal to 0 might not exist
        If ParentID = 0 Then SQL = SQL & "OR " & ParentIDColumnName & " IS NULL "

        Dim SubDT As DataTable = BRALEVO.Helpers.Core.ToDataTable(DataAccessBL.SelectData(SQL))

        'If RefCount = 0, then it's the first and original datatable
        'Set it here and then merge all subsequent datatables
        If RefCount = 0 Then OriginalDT = SubDT.Clone

        OriginalDT.Merge(SubDT)

        For Each dr In SubDT.Rows
            RefCount = RefCount + 1
            GetSubLevels(TableName, IDColumnName, ParentIDColumnName, CInt(dr(IDColumnName).ToString), OriginalDT, RefCount)
        Next

        Return OriginalDT
    End Function

    ''' <summary>
    ''' Retrieves the Bread Crumb for a given element. A Bread Crumb is a string that 
    ''' has the value of all parent elements of a specific element in
    ''' reverse order seperated by a ">" character.
    ''' </summary>
    ''' <param name="TableName">Table to work with</param>
    ''' <param name="DisplayTextColumnName">The attribute name of the Display Text attribute.</param>
    ''' <param name="IDColumnName">The name of the ID attribute.</param>
    ''' <param name="ParentIDColumnName">Name of the parent ID attribute.</param>
    ''' <param name="ElementID">The ID of the element to get the Bread Crumb for.</param>
    ''' <param name="Prefix">The optional prefix for all Display Text entries. For example the constant text "Root".</param>
    ''' <param name="Suffix">The optional suffix for all Display Text entries.</param>
    ''' <param name="Seperator">The Seperator. Set to " > " by default. But can be changed to any character/text.</param>
    ''' <returns>A string containing the bread crumb. For example "Root • Folder 1 • Folder 2 • Current Element"</returns>
    ''' <remarks>Example parameters: 
    ''' TableName = "tbl_Folders"
    ''' IDColumnName = "FolderID"
    ''' ParentIDColumnName = "ParentID"
    ''' DisplayTextColumnName = "Title"
    ''' </remarks>
    Public Function GetBreadCrumb(ByVal TableName As String, ByVal DisplayTextColumnName As String, ByVal IDColumnName As String, ByVal ParentIDColumnName As String, ByVal ElementID As Integer, Optional ByVal Prefix As String = "", Optional ByVal Suffix As String = "", Optional ByVal Seperator As String = " > ", Optional ByVal IncludeCurrentElement As Boolean = False) As String

        'Setup variables
        Dim SQL As String = ""
        Dim ParentID As Integer
        Dim Text As String = ""
        Dim BreadCrumbString As String

        BreadCrumbString = ""

        If IncludeCurrentElement Then
            'Get text of current element
            SQL = "SELECT ISNULL(" & DisplayTextColumnName & ",'') FROM " & TableName & " WHERE " & IDColumnName & " = " & ElementID
            Text = BRALEVO.Helpers.Core.ValueOrDefault(DataAccessBL.ExecuteScalar(SQL), "").ToString
            BreadCrumbString = Prefix & Text.ToString() & Suffix
        End If

        ParentID = 0
        'Get First Parent ID
        ParentID = Me.GetParentID(TableName, IDColumnName, ParentIDColumnName, ElementID)

        If ParentID > 0 Then
            'Get the text of the first parent
            SQL = "SELECT ISNULL(" & DisplayTextColumnName & ",'') FROM " & TableName & " WHERE " & IDColumnName & " = " & ParentID
            Text = BRALEVO.Helpers.Core.ValueOrDefault(DataAccessBL.ExecuteScalar(SQL), "").ToString
            If Not BreadCrumbString = "" Then
                BreadCrumbString = Prefix & Text.ToString() & Suffix & Seperator & BreadCrumbString
            Else
                BreadCrumbString = Prefix & Text.ToString() & Suffix
            End If
        End If


        Do While ParentID > 0
            'Now set new ParentID
            ParentID = Me.GetParentID(TableName, IDColumnName, ParentIDColumnName, ParentID)
            If ParentID > 0 Then
                'Get the text of the nth parent
                SQL = "SELECT ISNULL(" & DisplayTextColumnName & ",'') FROM " & TableName & " WHERE " & IDColumnName & " = " & ParentID
                Text = BRALEVO.Helpers.Core.ValueOrDefault(DataAccessBL.ExecuteScalar(SQL), "").ToString
                BreadCrumbString = Prefix & Text.ToString() & Suffix & Seperator & BreadCrumbString
            End If
        Loop

        Return BreadCrumbString

    End Function

    ''' <summary>
    ''' Retrieves the ID of the topmost parent of a specific element. (Root)
    ''' </summary>
    ''' <param name="TableName">Table to work with</param>
    ''' <param name="IDColumnName">The name of the ID attribute.</param>
    ''' <param name="ParentIDColumnName">Name of the parent ID attribute.</param>
    ''' <param name="ElementID">The ID of the element to get the topmost Parent for.</param>
    ''' <returns>The ID of the top most parent.</returns>
    ''' <remarks>Example parameters: 
    ''' TableName = "tbl_Folders"
    ''' IDColumnName = "FolderID"
    ''' ParentIDColumnName = "ParentID"
    ''' </remarks>
    Public Function GetIDOfTopMostParent(ByVal TableName As String, ByVal IDColumnName As String, ByVal ParentIDColumnName As String, ByVal ElementID As Integer) As Integer

        'Setup variables
        Dim SQL As String = ""
        Dim ParentID As Integer
        Dim TopMostParentID As Integer

        ParentID = 0
        TopMostParentID = ElementID

        'Get First Parent ID
        ParentID = Me.GetParentID(TableName, IDColumnName, ParentIDColumnName, ElementID)

        Do While ParentID > 0
            TopMostParentID = ParentID
            'Now set new ParentID
            ParentID = Me.GetParentID(TableName, IDColumnName, ParentIDColumnName, ParentID)
        Loop

        Return TopMostParentID

    End Function


    ''' <summary>
    ''' Retrieves all element nodes of a specific element up to and including the topmost element (Root) as datatable.
    ''' </summary>
    ''' <param name="TableName">Table to work with</param>
    ''' <param name="IDColumnName">The name of the ID attribute.</param>
    ''' <param name="ParentIDColumnName">Name of the parent ID attribute.</param>
    ''' <param name="ElementID">The ID of the element to get the nodes for and up to the topmost parent element.</param>
    ''' <returns>A datatable containing all nodes of the ID of the specific element up to the topmost element.</returns>
    ''' <remarks></remarks>
    ''' 
    Public Function GetNodeToTopMostParent(ByVal TableName As String, ByVal IDColumnName As String, ByVal ParentIDColumnName As String, ByVal ElementID As Integer, Optional ByVal IncludeCurrentElement As Boolean = False) As DataTable
        Dim Result As New DataTable
        Result.Columns.Add(IDColumnName)
        Result.Columns.Add(ParentIDColumnName)
        Result.Columns.Add("ReverseRank")

        Dim ParentID As Integer
        Dim dr As DataRow
        Dim SQL As String
        Dim id As Integer
        Dim ReverseRank As Integer
        ParentID = 0
        SQL = ""

        'Set Rank to 0
        ReverseRank = 0

        'Get First Parent ID
        ParentID = Me.GetParentID(TableName, IDColumnName, ParentIDColumnName, ElementID)

        If IncludeCurrentElement Then
            'Set element ID as a node
            dr = Result.NewRow
            dr(IDColumnName) = ElementID
            dr(ParentIDColumnName) = ParentID
            dr("ReverseRank") = ReverseRank
            Result.Rows.Add(dr)
            SQL = ElementID.ToString
        End If

        Do While ParentID > 0
            id = ParentID
            'Now set new ParentID
            ParentID = Me.GetParentID(TableName, IDColumnName, ParentIDColumnName, ParentID)
            'Add element ID as a node
            ReverseRank = ReverseRank + 1
            dr = Result.NewRow
            dr(IDColumnName) = id
            dr(ParentIDColumnName) = ParentID
            dr("ReverseRank") = ReverseRank
            Result.Rows.Add(dr)
        Loop

        Return Result

    End Function

    ''' <summary>
    ''' Retrieves the Bread Crumb for a given element. A Bread Crumb is a CSV string which has the IDs of all parent elements in reversed order separated by commas.
    ''' </summary>
    ''' <param name="TableName">Table to work with</param>
    ''' <param name="IDColumnName">The name of the ID attribute.</param>
    ''' <param name="ParentIDColumnName">Name of the parent ID attribute.</param>
    ''' <param name="ElementID">The ID of the element to get the Bread Crumb for.</param>
    ''' <returns>A CSV string containing the IDs of all parent elements of a given element ID in reverse order. For example "12,8,5"</returns>
    ''' <remarks>Example parameters: 
    ''' TableName = "tbl_Folders"
    ''' IDColumnName = "FolderID"
    ''' ParentIDColumnName = "ParentID"
    ''' </remarks>
    Public Function GetBreadCrumbIDCSV(ByVal TableName As String, ByVal IDColumnName As String, ByVal ParentIDColumnName As String, ByVal ElementID As Integer, Optional ByVal IncludeCurrentElement As Boolean = False) As String
        'Setup variables
        Dim ParentID As Integer
        Dim BreadCrumbString As String

        ParentID = 0
        BreadCrumbString = ""

        If IncludeCurrentElement Then
            BreadCrumbString = ElementID.ToString
        End If

        'Get First Parent ID
        ParentID = Me.GetParentID(TableName, IDColumnName, ParentIDColumnName, ElementID)

        If ParentID > 0 Then
            If Not BreadCrumbString = "" Then
                BreadCrumbString = ParentID.ToString & ", " & BreadCrumbString
            Else
                BreadCrumbString = ParentID.ToString
            End If
        End If


        Do While ParentID > 0
            'Now set new ParentID
            ParentID = Me.GetParentID(TableName, IDColumnName, ParentIDColumnName, ParentID)
            If ParentID > 0 Then
                BreadCrumbString = ParentID.ToString & ", " & BreadCrumbString
            End If
        Loop


        Return BreadCrumbString

    End Function


    ''' <summary>
    ''' Get's the Parent ID of an element if exists. Otherwise 0.
    ''' </summary>
    ''' <param name="TableName">Table to work with</param>
    ''' <param name="IDColumnName">The name of the ID attribute.</param>
    ''' <param name="ParentIDColumnName">Name of the parent ID attribute.</param>
    ''' <param name="ElementID">The ID of the element to get the parent ID for.</param>
    ''' <returns>Returns the parent ID or 0</returns>
    ''' <remarks>Example parameters: 
    ''' TableName = "tbl_Folders"
    ''' IDColumnName = "FolderID"
    ''' ParentIDColumnName = "ParentID"
    ''' </remarks>
    Public Function GetParentID(ByVal TableName As String, ByVal IDColumnName As String, ByVal ParentIDColumnName As String, ByVal ElementID As Integer) As Integer
        'Setup variables
        Dim ParentID As Integer
        Dim SQL As String

        SQL = "SELECT ISNULL(" & ParentIDColumnName & ",0) FROM " & TableName & " WHERE " & IDColumnName & " = " & ElementID

        ParentID = CInt(DataAccessBL.ExecuteScalar(SQL))

        Return ParentID

    End Function

#End Region
End Class
