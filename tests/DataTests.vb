Imports System.Configuration
Imports NUnit.Framework
Imports BRALEVO.Helpers.Data

''' <summary>
''' The jobs of the data layer (003) on the SQL Server stand-in, each on a fresh database.
''' </summary>
<TestFixture, NonParallelizable>
Public Class DataTests
    ''' <summary>
    ''' The path of this test's database file and the accessor on it; NewDatabase replaces both
    ''' before every test.
    ''' </summary>
    Private File As String
    Private DDA As DirectDataAccess

    ''' <summary>
    ''' The smallest IDataAccessContext, used to hand a user identifier to the constructors that
    ''' take one.
    ''' </summary>
    Private Class User
        Implements IDataAccessContext
        Public Property UserIdentifier As String Implements IDataAccessContext.UserIdentifier
    End Class

    <SetUp>
    Public Sub NewDatabase()
        ' Databases.Create builds a new file from Data.sql and points DataDirectory at its folder
        ' before the accessor is made.
        File = Databases.Create(IO.Path.Combine(Databases.TestData, "Data.sql"))
        DDA = New DirectDataAccess("Data")
    End Sub

    ''' <summary>
    ''' One row of Items as column values. Qty defaults to 1 and ParentID to Nothing, which makes a
    ''' top-level item.
    ''' </summary>
    Private Function Item(name As String, Optional qty As Integer = 1, Optional parent As Object = Nothing) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {{"Name", name}, {"Qty", qty}, {"ParentID", parent}}
    End Function

    ''' <summary>
    ''' The first column of each row of the query, in order, for comparing with a list of names.
    ''' </summary>
    Private Function Names(sql As String) As List(Of Object)
        Return BRALEVO.Helpers.Core.ToListOfFirstColumn(DDA.SelectData(sql))
    End Function

    <Test>
    Public Sub EachConstructorReachesTheConfiguredDatabase()
        ' One row is inserted first, so every accessor that reaches this database counts 1.
        DDA.Insert("Items", Item("a"))
        Dim settings = BRALEVO.Helpers.ConnectionStringConverter.ToDDAConnectionStringSettings(ConfigurationManager.ConnectionStrings("Data"))
        Dim user As New User With {.UserIdentifier = "u"}
        ' Six constructor forms: with or without a user, by connection name, by settings, or by
        ' string and provider. Those given no name must fall back to this same configured
        ' database.
        For Each d In {New DirectDataAccess(user), New DirectDataAccess(user, "Data"), New DirectDataAccess(user, settings),
                       New DirectDataAccess(user, settings.ConnectionString, settings.ProviderName), New DirectDataAccess("Data"), New DirectDataAccess(settings)}
            Assert.That(d.ExecuteScalar("SELECT COUNT(*) FROM Items"), [Is].EqualTo(1))
        Next
        ' A connection name missing from the configuration throws already in the constructor.
        Assert.Throws(Of ConfigurationErrorsException)(Sub()
                                                            Dim missing As New DirectDataAccess("Nowhere")
                                                        End Sub)
    End Sub

    <Test>
    Public Sub InsertReturnsTheNewId()
        ' On a fresh database the ids start at 1, and a table name with an alias is accepted too.
        Assert.That(DDA.Insert("Items", Item("a")), [Is].EqualTo(1))
        Assert.That(DDA.Insert("Items AS i", Item("b")), [Is].EqualTo(2))
        Assert.That(Names("SELECT Name FROM Items ORDER BY ID"), [Is].EqualTo({"a", "b"}))
        Dim added = New Date(2026, 1, 2, 3, 4, 5)
        ' Added is given both a date and a time, and the value read back must match to the second.
        DDA.Insert("Items", New Dictionary(Of String, Object) From {{"Name", "c"}, {"Added", added}})
        Assert.That(DDA.ExecuteScalar("SELECT Added FROM Items WHERE Name = 'c'"), [Is].EqualTo(added), "the time of day is kept")
    End Sub

    <Test>
    Public Sub InsertWithIdentityAndReseed()
        Dim values = Item("ten")
        values.Add("ID", 10)
        ' An explicit ID of 10 is written and returned, and the counter moves on from it, so the
        ' next plain insert gets 11.
        Assert.That(DDA.InsertWithIdentity("Items", values), [Is].EqualTo(10))
        Assert.That(DDA.Insert("Items", Item("next")), [Is].EqualTo(11))
        ' Reseeding to 100 makes the next insert 101.
        DDA.ReseedIdentity("Items", ReSeedValue:=100)
        Assert.That(DDA.Insert("Items", Item("after reseed")), [Is].EqualTo(101))
        Dim twenty = Item("twenty")
        twenty.Add("ID", 20)
        ' With ReSeedValue 200, the explicit row keeps ID 20 and the next plain insert gets 201.
        Assert.That(DDA.InsertWithIdentity("Items", twenty, ReSeedValue:=200), [Is].EqualTo(20))
        Assert.That(DDA.Insert("Items", Item("after 200")), [Is].EqualTo(201))
        ' The last argument False removes row 201 outright. ReseedIdentity without a value then
        ' leaves the counter at 201, so the next id is 202, not 201 again.
        DDA.Delete("Items", "ID", 201, False)
        DDA.ReseedIdentity("Items")
        Assert.That(DDA.Insert("Items", Item("top row deleted")), [Is].EqualTo(202), "a reseed without a value never lowers the counter")
    End Sub

    <Test>
    Public Sub UpdateUpsertAndDelete()
        DDA.Insert("Items", Item("a", 1))
        DDA.Insert("Items", Item("b", 2))
        ' Update returns the count of rows changed, here the one row named a.
        Assert.That(DDA.Update("Items", New Dictionary(Of String, Object) From {{"Qty", 5}}, "Name = 'a'"), [Is].EqualTo(1))
        Dim isInsert As Boolean
        ' The where clause uses @Name, filled from the Name in the values. The first call finds no
        ' row c and inserts it; the second finds it and sets Qty to 4, leaving one row c.
        DDA.UpdateOrInsert("Items", Item("c", 3), "Name = @Name", IsInsert:=isInsert)
        Assert.That(isInsert, [Is].True)
        DDA.UpdateOrInsert("Items", Item("c", 4), "Name = @Name", IsInsert:=isInsert)
        Assert.That(isInsert, [Is].False)
        ' Each name followed by its Qty: a updated to 5, b untouched at 2, and c at 4.
        Assert.That(Names("SELECT Name || Qty FROM Items ORDER BY ID"), [Is].EqualTo({"a5", "b2", "c4"}))
        ' Delete with a where clause only deactivates: a drops out of the IsActive = 1 list but is
        ' still in the full list below.
        Assert.That(DDA.Delete("Items", "Name = 'a'"), [Is].EqualTo(1))
        Assert.That(Names("SELECT Name FROM Items WHERE IsActive = 1 ORDER BY ID"), [Is].EqualTo({"b", "c"}))
        ' Delete by key with False removes b for good, so the full list is a and c.
        Assert.That(DDA.Delete("Items", "ID", 2, False), [Is].EqualTo(1))
        Assert.That(Names("SELECT Name FROM Items ORDER BY ID"), [Is].EqualTo({"a", "c"}))
    End Sub

    <Test>
    Public Sub CommandsWithParametersAndStoredProcedures()
        Dim p As New Dictionary(Of String, Object) From {{"Name", "x"}, {"Qty", 7}}
        ' The parameters are matched to @Name and @Qty by name, and the insert reports 1 row.
        Assert.That(DDA.ExecuteNonQuery("INSERT INTO Items (Name, Qty) VALUES (@Name, @Qty)", p), [Is].EqualTo(1))
        DDA.Insert("Items", Item("x", 2))
        ' Two rows are named x, with Qty 7 and 2, and they sum to 9.
        Assert.That(DDA.ExecuteScalar("SELECT SUM(Qty) FROM Items WHERE Name = @Name", p), [Is].EqualTo(9))
        Using r = DDA.ExecuteReader("SELECT Qty FROM Items WHERE Qty > @Qty", New Dictionary(Of String, Object) From {{"Qty", 5}})
            ' Only the row with Qty 7 passes Qty > 5, so one Read succeeds and the next one fails.
            Assert.That(r.Read AndAlso CInt(r(0)) = 7 AndAlso Not r.Read, [Is].True)
        End Using
        ' ItemsNamed with MinQty 5 gives the one x row with Qty 7, read through a reader into a
        ' table.
        Dim rows = BRALEVO.Helpers.Core.ToDataTable(DDA.ExecuteStoredProcedure("ItemsNamed", New Dictionary(Of String, Object) From {{"Name", "x"}, {"MinQty", 5}}))
        Assert.That(rows.Rows.Count, [Is].EqualTo(1))
        ' The NonQuery form returns a count, expected to be 0 here. The Scalar form returns the
        ' single value, 2 for the two x rows.
        Assert.That(DDA.ExecuteStoredProcedure("ItemsNamed", New Dictionary(Of String, Object) From {{"Name", "x"}}, DirectDataAccess.StoredProcedueReturnTypes.NonQuery), [Is].EqualTo(0))
        Assert.That(DDA.ExecuteStoredProcedure("ItemsCount", New Dictionary(Of String, Object) From {{"Name", "x"}}, DirectDataAccess.StoredProcedueReturnTypes.Scalar), [Is].EqualTo(2))
    End Sub

    <Test>
    Public Sub SelectsPagesAndCounts()
        For Each n In {"d", "a", "c", "b"}
            ' Qty is the character code of the name: a 97, b 98, c 99, d 100. Insert order gives d
            ' ID 1, a 2, c 3 and b 4.
            DDA.Insert("Items", Item(n, Asc(n)))
        Next
        Dim p As New Dictionary(Of String, Object) From {{"Min", Asc("b")}}
        ' Qty >= 98 keeps b, c and d.
        Assert.That(BRALEVO.Helpers.Core.ToListOfFirstColumn(DDA.SelectData("SELECT Name FROM Items WHERE Qty >= @Min ORDER BY Name", p)), [Is].EqualTo({"b", "c", "d"}))
        ' The table, columns, where clause, an empty argument and the ORDER BY are passed as
        ' separate parts; Qty < 100 drops d.
        Assert.That(BRALEVO.Helpers.Core.ToListOfFirstColumn(DDA.SelectData("Items", "Name", "Qty < 100", "", "ORDER BY Name")), [Is].EqualTo({"a", "b", "c"}))
        ' ID 3 is c, the third row inserted.
        Using r = DDA.GetRecord("Items", "ID", 3)
            Assert.That(r.Read AndAlso r("Name").ToString = "c", [Is].True)
        End Using
        ' The second argument acts as a row offset. Sorted by Name DESC the rows are d, c, b, and
        ' skipping 1 then taking 2 gives c, b.
        Assert.That(BRALEVO.Helpers.Core.ToListOfFirstColumn(DDA.SelectDataPaginated("SELECT Name FROM Items WHERE Qty >= @Min", 1, 2, "Name DESC", p)), [Is].EqualTo({"c", "b"}))
        ' The count ignores paging: three rows have Qty >= 98.
        Assert.That(DDA.SelectDataCount("SELECT * FROM Items WHERE Qty >= @Min", p), [Is].EqualTo(3))
        Assert.That(DDA.SelectDataCount("SELECT * FROM Items"), [Is].EqualTo(4))
        ' The pre-SQL runs before the count. Its temp table holds a (97) and b (98), the rows
        ' under 99.
        Assert.That(DDA.SelectDataCount("SELECT * FROM Wanted", CType(Nothing, Dictionary(Of String, Object)), "CREATE TEMP TABLE Wanted AS SELECT Name FROM Items WHERE Qty < 99;"), [Is].EqualTo(2), "the pre-SQL runs")
        Dim query As New SQLQuery With {.SQL = "SELECT Name FROM Items WHERE Qty >= @Min", .Parameters = p, .SortBy = "Name"}
        ' SortBy on the SQLQuery orders by Name ascending, and offset 0 with 2 rows gives b, c.
        Assert.That(BRALEVO.Helpers.Core.ToListOfFirstColumn(DDA.SelectDataPaginated(query, 0, 2)), [Is].EqualTo({"b", "c"}))
        Assert.That(DDA.SelectDataCount(query), [Is].EqualTo(3))
    End Sub

    <Test>
    Public Sub TransactionsCommitRollBackAndNest()
        ' A reader opened and closed inside the transaction must not break it: both inserts are
        ' kept and the commit returns True.
        DDA.BeginTransaction()
        DDA.Insert("Items", Item("kept"))
        Using r = DDA.ExecuteReader("SELECT COUNT(*) FROM Items", New Dictionary(Of String, Object))
            r.Read()
        End Using
        DDA.Insert("Items", Item("also kept"))
        Assert.That(DDA.CommitTransaction(), [Is].True)
        DDA.BeginTransaction()
        ' This insert is rolled back, so dropped never appears.
        DDA.Insert("Items", Item("dropped"))
        DDA.RollbackTransaction()
        ' After two begins and two commits, a third commit finds no transaction open and returns
        ' False, while nested stays committed.
        DDA.BeginTransaction()
        DDA.BeginTransaction()
        DDA.Insert("Items", Item("nested"))
        DDA.CommitTransaction()
        DDA.CommitTransaction()
        Assert.That(DDA.CommitTransaction(), [Is].False)
        Assert.That(Names("SELECT Name FROM Items ORDER BY ID"), [Is].EqualTo({"kept", "also kept", "nested"}))
    End Sub

    <Test>
    Public Sub CommandsTakeTheConfiguredTimeoutAndCloseTheirConnectionOnAnError()
        ' DBHelper takes the command timeout from configuration, and 77 is the value this test
        ' expects there.
        Dim helper As New DBHelper("Data")
        Assert.That(helper.GetCommand("SELECT 1", Nothing, Nothing).CommandTimeout, [Is].EqualTo(77))
        ' ExecuteScalar, ExecuteNonQuery and ExecuteReader each run on a new command against a
        ' missing table. Each must throw and leave that command's connection closed.
        Dim runs As New List(Of Action(Of Common.DbCommand)) From {Sub(c) helper.ExecuteScalar(c), Sub(c) helper.ExecuteNonQuery(c), Sub(c) helper.ExecuteReader(c)}
        For Each run In runs
            Dim cmd = helper.GetCommand("SELECT * FROM Missing", Nothing, Nothing)
            Assert.That(Sub() run(cmd), Throws.Exception)
            Assert.That(cmd.Connection.State, [Is].EqualTo(ConnectionState.Closed))
        Next
    End Sub

    <Test>
    Public Sub WritesAreTaggedWithTheUserWhenAuditAsksForIt()
        ' The rest of the test relies on the audit setting being on in the configuration.
        Assert.That(ApplicationConfiguration.AuditConfiguration.SetApplicationContextInDatabase, [Is].True)
        ' A write by an accessor with a user logs that user's identifier. The default DDA has no
        ' user and logs unknown, one ContextLog row per write.
        Call New DirectDataAccess(New User With {.UserIdentifier = "alice"}).Insert("Items", Item("a"))
        DDA.Update("Items", Item("b"), "ID = 1")
        Assert.That(Names("SELECT Data FROM ContextLog"), [Is].EqualTo({"alice", "unknown"}))
    End Sub

    <Test>
    Public Sub HierarchyOfItems()
        ' The items form root, child and grandchild through ParentID, plus an unrelated top-level
        ' item that no result may include.
        Dim root = DDA.Insert("Items", Item("root"))
        Dim child = DDA.Insert("Items", Item("child", 1, root))
        Dim grandChild = DDA.Insert("Items", Item("grandchild", 1, child))
        DDA.Insert("Items", Item("other"))
        Dim h As New Hierarchy(DDA)
        ' The descendant ids below root come out comma-joined without spaces, child before
        ' grandchild.
        Assert.That(h.GetTreeSubElementsAsCSV("Items", "ID", "ParentID", root), [Is].EqualTo(child & "," & grandChild))
        Assert.That(h.GetIDOfTopMostParent("Items", "ID", "ParentID", grandChild), [Is].EqualTo(root))
        Assert.That(h.GetParentID("Items", "ID", "ParentID", grandChild), [Is].EqualTo(child))
        ' The breadcrumb names the ancestors only, joined by " > ". The id list with True also
        ' holds the item itself, joined by ", ".
        Assert.That(h.GetBreadCrumb("Items", "Name", "ID", "ParentID", grandChild), [Is].EqualTo("root > child"))
        Assert.That(h.GetBreadCrumbIDCSV("Items", "ID", "ParentID", grandChild, True), [Is].EqualTo(root & ", " & child & ", " & grandChild))
        Dim all As New DataTable, count As Integer
        ' The returned table has the two rows below root.
        Assert.That(h.GetSubLevels("Items", "ID", "ParentID", root, all, count).Rows.Count, [Is].EqualTo(2))
    End Sub

    <Test>
    Public Sub CsvToAndFromTablesStringsAndFiles()
        Dim table As New DataTable()
        table.Columns.Add("Name") : table.Columns.Add("Size")
        table.Rows.Add("a.b", "1|2") : table.Rows.Add("c", "3")
        Dim exporter As New Exporter()
        ' A header line comes first, then each row with its fields joined by the delimiter, and
        ' every line ends with vbNewLine. With ; as delimiter, the dot and pipe inside values are
        ' left as they are.
        Dim text = exporter.DataTable2CSVString(table, ";")
        Assert.That(text, [Is].EqualTo("Name;Size" & vbNewLine & "a.b;1|2" & vbNewLine & "c;3" & vbNewLine))
        ' This round trip uses | as the delimiter while a value holds |, and the first cell still
        ' reads back as a.b.
        Dim back = exporter.CSVString2DataTable(exporter.DataTable2CSVString(table, "|"), "|")
        Assert.That(back.Rows(0)(0), [Is].EqualTo("a.b"))
        Dim path = IO.Path.GetTempFileName()
        ' The file uses . as the delimiter while the first row's name holds a dot, and the check
        ' reads the second row, whose values hold none.
        exporter.DataTable2CSV(table, path, ".")
        Assert.That(exporter.CSV2DataTable(path, ".").Rows(1)("Size"), [Is].EqualTo("3"))
        ' The export with True holds the value 1|2 in double quotes.
        Assert.That(Exporter.ExportTableToCSV(table, True), Does.Contain("""1|2"""))
        ' A line with one field leaves the second column empty, a blank line gives a row of two
        ' empty cells, and e.5 splits into e and 5.
        IO.File.WriteAllText(path, "Name.Size" & vbLf & "d" & vbLf & vbLf & "e.5" & vbLf)
        Assert.That(exporter.CSV2DataTable(path, ".").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString & "=" & r(1).ToString), [Is].EqualTo({"d=", "=", "e=5"}), "short and blank lines")
        ' A single data line after the header, ending with a plain line feed, is read as one row.
        Assert.That(exporter.CSVString2DataTable("a;b" & vbLf & "1", ";").Rows(0)("a"), [Is].EqualTo("1"))
    End Sub

    <Test>
    Public Sub ConfigurationSectionsAreRead()
        ' These values come from the sections of the test configuration.
        Assert.That(ApplicationConfiguration.DirectDataAccessConfiguration.DefaultConnectionString.ConnectionString, Does.Contain("data.db"))
        Assert.That(ApplicationConfiguration.DirectDataAccessConfiguration.DefaultTenantConnectionString.Name, [Is].EqualTo("Tenant"))
        Assert.That(ApplicationConfiguration.MultiTenantConfiguration.ForceSingleTenant, [Is].True)
        Assert.That(ApplicationConfiguration.MultiTenantConfiguration.ConnectionStringParserSettings.DatabaseNameKey, [Is].EqualTo("Initial Catalog"))
        Dim doc As New Xml.XmlDocument()
        doc.LoadXml("<Data Kind=""DateTime"" />")
        Dim kind As Integer
        ' GetEnumValue reads the Kind attribute by name and sets kind to the number of
        ' DbType.DateTime.
        ConfigurationParserHelper.GetEnumValue(doc.DocumentElement, "Kind", GetType(DbType), kind)
        Assert.That(kind, [Is].EqualTo(CInt(DbType.DateTime)))
    End Sub
End Class
