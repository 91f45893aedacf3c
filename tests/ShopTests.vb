Imports NUnit.Framework

''' <summary>
''' The shop's jobs through its pages, on the started host with a fresh database.
''' </summary>
<TestFixture, NonParallelizable>
Public Class ShopTests
    ''' <summary>
    ''' One host serves the whole fixture, started once and stopped at the end. Rows saved by
    ''' earlier tests stay in its database, so tests look up IDs and current stock rather than
    ''' assuming them.
    ''' </summary>
    Private Site As WebSite

    <OneTimeSetUp>
    Public Sub StartHost()
        Site = New WebSite(IO.Path.Combine(WebSite.RepoRoot, "001_UI", "src"), 8181)
    End Sub

    <OneTimeTearDown>
    Public Sub StopHost()
        Site.Stop()
    End Sub

    ''' <summary>
    ''' Like a row map but for form fields. A repeated name keeps its last value, because the
    ''' indexer overwrites.
    ''' </summary>
    Private Shared Function Fields(ParamArray pairs As String()) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For i = 0 To pairs.Length - 1 Step 2
            d(pairs(i)) = pairs(i + 1)
        Next
        Return d
    End Function

    ''' <summary>
    ''' The empty case opens the site root and "controls/" opens that folder.
    ''' </summary>
    <TestCase("Default.aspx"), TestCase("Home.aspx"), TestCase("admin/brands.aspx"), TestCase("admin/Categories.aspx"),
     TestCase("admin/Colors.aspx"), TestCase("admin/CoreDiameters.aspx"), TestCase("admin/LabelSize.aspx"), TestCase("admin/Price.aspx"),
     TestCase("admin/ProductInventory.aspx"), TestCase("admin/AdjustmentSessions.aspx"), TestCase("admin/CycleCount.aspx?sessionid=1"),
     TestCase("admin/Clients.aspx"), TestCase("admin/dashboard.aspx"), TestCase(""), TestCase("controls/")>
    Public Sub PageOpens(page As String)
        Dim html = Site.Get(page)
        Assert.That(html, Does.Contain("</html>"))
        ' Every admin page must render the shared menu link to the inventory page.
        If page.StartsWith("admin/") Then Assert.That(html, Does.Contain("href=""ProductInventory.aspx"">Inventory</a>"))
    End Sub

    <Test>
    Public Sub HomeShowsCategoriesAndProductTiles()
        Dim html = Site.Get("admin/Categories.aspx")
        Site.Post("admin/Categories.aspx", html, Fields("txtCategoryName", "Tags & Labels", "btnSave", "Save"))
        ' No page adds products: this one goes straight into the site's database.
        Dim shop As New BRALEVO.Helpers.Data.DirectDataAccess(BRALEVO.Helpers.ConnectionStringConverter.ToDDAConnectionStringSettings(
            New Configuration.ConnectionStringSettings("Shop", "Data Source=/tmp/proofs-test-8181/web/App_Data/Shop.db", "SqlServerStandIn")))
        ' Straight into Products, the table the Home page tiles read.
        shop.Insert("Products", New Dictionary(Of String, Object) From {{"ProductName", "Nuts & Bolts"}, {"Price", 2}})
        html = Site.Get("Home.aspx")
        ' The ampersand is HTML-encoded in the tile link.
        Assert.That(html, Does.Contain("<a href='#'>Nuts &amp; Bolts</a>"))
        ' The new category, whatever its ID, must be listed directly before the seeded Tapes
        ' category, which has value 1.
        Assert.That(html, Does.Match("<option value='\d+'>Tags &amp; Labels</option><option value='1'>Tapes</option>"))
        Assert.That(html, Does.Contain("</span>Tags &amp; Labels</a></li>"))
        Assert.That(html, Does.Contain("src='img/products/tape-red.jpg'"))
        ' Checks the seeded Blue tape tile with its special price, down to the exact markup
        ' between the price and the name.
        Assert.That(html, Does.Contain("<span class='special-price'>$5.25</span>  </div>  <h2 class='product-name'><a href='#'>Blue tape</a>"))
    End Sub

    <TestCase("admin/brands.aspx", "txtBrand", "rgBrands"), TestCase("admin/Categories.aspx", "txtCategoryName", "rgCategories"),
     TestCase("admin/Colors.aspx", "txtColor", "rgColors"), TestCase("admin/CoreDiameters.aspx", "txtCoreDiameter", "rgCoreDiameter"),
     TestCase("admin/LabelSize.aspx", "txtLabelSizes", "rgLabelSizes"), TestCase("admin/Price.aspx", "txtPriceRange", "rgPriceRanges")>
    Public Sub SaveInsertsAndTheGridListsIt(page As String, textBox As String, grid As String)
        Dim html = Site.Get(page)
        ' Each Post sends the previous response's html, so every save continues from the last page
        ' state.
        html = Site.Post(page, html, Fields(textBox, "first " & grid, "btnSave", "Save"))
        html = Site.Post(page, html, Fields(textBox, "second " & grid, "btnSave", "Save"))
        Dim rows = WebSite.Rows(html, grid)
        ' Matching between pipes counts only whole cells, so each saved text is found once.
        Assert.That(rows.Where(Function(r) r.Contains("|first " & grid & "|") OrElse r.Contains("|second " & grid & "|")).Count, [Is].EqualTo(2))
        Assert.That(rows.First, Does.Contain("|second " & grid & "|"), "newest first")
    End Sub

    <Test>
    Public Sub FailedSaveAlertsAndKeepsTheText()
        Dim html = Site.Get("admin/brands.aspx")
        ' 101 characters, a length the page refuses.
        Dim tooLong = New String("x"c, 101)
        html = Site.Post("admin/brands.aspx", html, Fields("txtBrand", tooLong, "btnSave", "Save"))
        Assert.That(html, Does.Contain("alert('"))
        ' The refused text is written back into the text box.
        Assert.That(html, Does.Contain("value=""" & tooLong & """"))
    End Sub

    <Test>
    Public Sub InventorySaveAddsStockAndRefusesANonNumber()
        Dim page = "admin/ProductInventory.aspx"
        Dim html = Site.Get(page)
        Dim blue = Text.RegularExpressions.Regex.Match(html, "<option value=""(\d+)"">Blue tape").Groups(1).Value
        ' The current stock is the last cell of the Blue tape row, because earlier tests may
        ' already have changed it.
        Dim stock = CInt(WebSite.Rows(html, "rgProductInventory").First(Function(r) r.StartsWith("Blue tape|")).Split("|"c).Last)
        html = Site.Post(page, html, Fields("ddlProducts", blue, "txtQuantity", "7", "btnSave", "Save"))
        html = Site.Post(page, html, Fields("ddlProducts", blue, "txtQuantity", "3", "btnSave", "Save"))
        ' Two saves of 7 and 3 add 10 to the starting stock.
        Assert.That(WebSite.Rows(html, "rgProductInventory"), Does.Contain("Blue tape|House brand|Tapes|" & stock + 10))
        html = Site.Post(page, html, Fields("ddlProducts", blue, "txtQuantity", "many", "btnSave", "Save"))
        Assert.That(html, Does.Contain("alert('"))
        ' A fresh GET shows the refused "many" left the stock unchanged.
        Assert.That(WebSite.Rows(Site.Get(page), "rgProductInventory"), Does.Contain("Blue tape|House brand|Tapes|" & stock + 10))
    End Sub

    ''' <summary>Creates a count session through its page and returns the CycleCount address its ShowDetails opens.</summary>
    Private Function NewSession(description As String) As String
        Dim html = Site.Get("admin/AdjustmentSessions.aspx")
        html = Site.Post("admin/AdjustmentSessions.aspx", html, Fields("txtDescription", description, "btnSave", "Save"))
        ' Finds the new session's row by its description cell.
        Dim row = WebSite.Rows(html, "rgSessions").FindIndex(Function(r) r.Contains("|" & description & "|"))
        Assert.That(row, [Is].GreaterThanOrEqualTo(0))
        ' Posts the row's ShowDetails link as the event target. Grid controls number the first
        ' data row ctl02, so index 0 gives rgSessions$ctl02$lbShowDetails.
        Site.Post("admin/AdjustmentSessions.aspx", html, New Dictionary(Of String, String), "rgSessions$ctl" & (row + 2).ToString("00") & "$lbShowDetails")
        ' LastUrl is the address the post ended on. Trimming the slash makes it usable with Get.
        Return Site.LastUrl.TrimStart("/"c)
    End Function

    <Test>
    Public Sub SessionSnapshotsProductsAndShowDetailsOpensItsCount()
        Dim url = NewSession("first count")
        Assert.That(url, Does.Match("^admin/CycleCount\.aspx\?sessionid=\d+$"))
        Dim id = url.Split("="c).Last
        ' Keeps only the rows that start with this session's ID, which the new session's snapshot
        ' of existing products supplies.
        Dim rows = WebSite.Rows(Site.Get(url), "rgProductInventory").Where(Function(r) r.StartsWith(id & "|")).ToList
        Assert.That(rows.Any(Function(r) r.StartsWith(id & "|Red tape|")), [Is].True)
        Assert.That(rows.Any(Function(r) r.StartsWith(id & "|Blue tape|")), [Is].True)
    End Sub

    <Test>
    Public Sub CountingARowSavesItAndPostAllSetsInventory()
        Dim html = Site.Get("admin/ProductInventory.aspx")
        Dim red = Text.RegularExpressions.Regex.Match(html, "<option value=""(\d+)"">Red tape").Groups(1).Value
        Dim blue = Text.RegularExpressions.Regex.Match(html, "<option value=""(\d+)"">Blue tape").Groups(1).Value
        ' Red tape gets two inventory rows, 5 and 7, so the session should show 12.
        html = Site.Post("admin/ProductInventory.aspx", html, Fields("ddlProducts", red, "txtQuantity", "5", "btnSave", "Save"))
        html = Site.Post("admin/ProductInventory.aspx", html, Fields("ddlProducts", red, "txtQuantity", "7", "btnSave", "Save"))
        Site.Post("admin/ProductInventory.aspx", html, Fields("ddlProducts", blue, "txtQuantity", "4", "btnSave", "Save"))
        Dim url = NewSession("second count")
        Dim id = url.Split("="c).Last
        html = Site.Get(url)
        Dim rows = WebSite.Rows(html, "rgProductInventory")
        Assert.That(rows.All(Function(r) r.StartsWith(id & "|")), [Is].True, "only this session's rows")
        ' One row for Red tape with 12 shows the snapshot sums a product's inventory rows.
        Dim redRow = rows.FindIndex(Function(r) r.StartsWith(id & "|Red tape|12|"))
        Assert.That(redRow, [Is].GreaterThanOrEqualTo(0), "one row with the stock of both inventory rows")
        Dim box = "rgProductInventory$ctl" & (redRow + 2).ToString("00") & "$txtFrozen"
        ' Posts the row's text box as the event target with 9, saving that one count at once.
        html = Site.Post(url, html, Fields(box, "9"), box)
        rows = WebSite.Rows(html, "rgProductInventory")
        ' Uncounted rows end in three empty cells. The counted row shows 3, the difference between
        ' 12 and 9.
        Assert.That(rows.Where(Function(r) Not r.EndsWith("|||")), [Is].EqualTo({id & "|Red tape|12||3|"}), "only the counted row changed")

        html = Site.Post(url, html, Fields("txtKeywords", "red", "btnSearch", "Search"))
        Assert.That(WebSite.Rows(html, "rgProductInventory").All(Function(r) r.Contains("|Red tape|")), [Is].True)

        Dim other = NewSession("third count")
        html = Site.Get(other)
        Assert.That(WebSite.Rows(html, "rgProductInventory").All(Function(r) r.StartsWith(other.Split("="c).Last & "|")), [Is].True, "a second session lists its own rows")
        ' Processed filters to posted rows, and nothing in this session has been posted.
        Assert.That(WebSite.Rows(Site.Post(other, html, Fields("chkProcessed", "on", "btnSearch", "Search")), "rgProductInventory"), [Is].Empty, "Processed: none posted")

        ' Blue tape's stock is captured before Post All, to compare afterwards.
        Dim blueStock = WebSite.Rows(Site.Get("admin/ProductInventory.aspx"), "rgProductInventory").Where(Function(r) r.StartsWith("Blue tape|")).ToList
        html = Site.Post(url, Site.Get(url), Fields("btnPostAll", "Post All"))
        Dim stock = WebSite.Rows(Site.Get("admin/ProductInventory.aspx"), "rgProductInventory")
        ' Posting sets Red tape's inventory to the counted 9, replacing the 12.
        Assert.That(stock, Does.Contain("Red tape|House brand|Tapes|9"))
        Assert.That(stock.Where(Function(r) r.StartsWith("Blue tape|")), [Is].EqualTo(blueStock), "an uncounted product keeps its stock")
        Dim postedRow = WebSite.Rows(html, "rgProductInventory").FindIndex(Function(r) r.StartsWith(id & "|Red tape|"))
        ' After posting, the red row's count box is rendered disabled, using the same ctl
        ' numbering as above.
        Assert.That(html, Does.Match("name=""ctl00\$ContentPlaceHolder1\$rgProductInventory\$ctl" & (postedRow + 2).ToString("00") & "\$txtFrozen""[^>]*disabled=""disabled"""))
    End Sub
End Class
