Imports NUnit.Framework

''' <summary>
''' The web controls (004) in their example page, served by the same host under /controls.
''' </summary>
<TestFixture, NonParallelizable>
Public Class ControlsTests
    ''' <summary>
    ''' Every test loads this one page, and PostBack posts back to it; Site is shared by all tests
    ''' from StartHost to StopHost.
    ''' </summary>
    Private Const Page As String = "controls/Default.aspx"
    Private Site As WebSite

    <OneTimeSetUp>
    Public Sub StartHost()
        ' Serves the UI source folder under the repository root on port 8282 once for the whole
        ' fixture.
        Site = New WebSite(IO.Path.Combine(WebSite.RepoRoot, "001_UI", "src"), 8282) With {.FieldPrefix = ""}
    End Sub

    <OneTimeTearDown>
    Public Sub StopHost()
        Site.Stop()
    End Sub

    ''' <summary>
    ''' Takes names and values in turn, so an odd count fails on pairs(i + 1), and a repeated name
    ''' keeps its last value. It fetches the page afresh and hands that HTML to Post, so each
    ''' postback starts from a new first view. For example, ("size", "second$rbLarge_L",
    ''' "btnChoose", "Choose") gives two fields.
    ''' </summary>
    Private Function PostBack(ParamArray pairs As String()) As String
        Dim fields As New Dictionary(Of String, String)
        For i = 0 To pairs.Length - 1 Step 2
            fields(pairs(i)) = pairs(i + 1)
        Next
        Return Site.Post(Page, Site.Get(Page), fields)
    End Function

    <Test>
    Public Sub EditPanelSwitchesViewsAndKeepsItsModeAcrossPostBacks()
        ' At first load the read view shows and the edit view is hidden, and the edit link gets a
        ' click handler that calls ShowEditView.
        Dim html = Site.Get(Page)
        Assert.That(html, Does.Contain("id=""epName_ReadView"" class=""ReadView"" style=""display:;""").And.Contain("id=""epName_EditView"" class=""EditView"" style=""display:none;"""))
        Assert.That(html, Does.Contain("$('#epName_lnkEdit').on('click', function () { $('#epName').ShowEditView();").And.Contain("$.fn.ShowEditView = function()"))
        ' Posting the hidden CurrentMode field as Edit must flip both displays, echo Edit back in
        ' that field and define ShowReadView.
        html = PostBack("epName$CurrentMode", "Edit")
        Assert.That(html, Does.Contain("id=""epName_ReadView"" class=""ReadView"" style=""display:none;""").And.Contain("id=""epName_EditView"" class=""EditView"" style=""display:;"""))
        Assert.That(html, Does.Contain("name=""epName$CurrentMode"" value=""Edit""").And.Contain("$.fn.ShowReadView = function()"))
    End Sub

    <Test>
    Public Sub GroupedRadioButtonsInTwoContainersFormOneGroup()
        Dim html = Site.Get(Page)
        ' Both radios render with the one group name size although they sit in different
        ' containers; each value is the container-qualified control name plus its own suffix.
        Assert.That(html, Does.Contain("<input id=""first_rbSmall"" type=""radio"" name=""size"" value=""first$rbSmall_S"" />"))
        Assert.That(html, Does.Contain("<input id=""second_rbLarge"" type=""radio"" name=""size"" value=""second$rbLarge_L"" />"))
        ' Posting the group name with the second radio's value plus the button's name picks Large.
        ' The first radio must come back unchecked, since its type attribute is followed straight
        ' by the name.
        html = PostBack("size", "second$rbLarge_L", "btnChoose", "Choose")
        Assert.That(html, Does.Contain("id=""second_rbLarge"" type=""radio"" checked=""checked""").And.Contain("Large chosen"))
        Assert.That(html, Does.Contain("<input id=""first_rbSmall"" type=""radio"" name=""size"""))
    End Sub

    <Test>
    Public Sub HoverImageButtonSwapsItsImage()
        Dim html = Site.Get(Page)
        ' The hover button renders both mouse handlers, with the single quotes encoded as &#39;.
        Assert.That(html, Does.Contain("onmouseover=""this.src=&#39;/controls/images/on.png&#39;;"" onmouseout=""this.src=&#39;/controls/images/off.png&#39;;"""))
        ' The regex takes the first input tag that holds hibPlain in quotes; that button keeps its
        ' off image and gets no swap handler.
        Assert.That(Text.RegularExpressions.Regex.Match(html, "<input[^>]*""hibPlain""[^>]*>").Value, Does.Contain("off.png").And.Not.Contain("onmouseover"), "no hover image, no swap")
    End Sub

    <Test>
    Public Sub ClientCodeBlockRegistersItsScriptOnce()
        Dim html = Site.Get(Page)
        Dim script = "<script type=""text/javascript"">var greeting = 'registered by ClientCodeBlock';</script>"
        ' An index above zero rules out a missing script (-1), and the upper bound places the
        ' script ahead of the EditPanel heading. Equal first and last indexes then mean it appears
        ' once.
        Assert.That(html.IndexOf(script), [Is].GreaterThan(0).And.LessThan(html.IndexOf("<h2>EditPanel</h2>")))
        Assert.That(html.IndexOf(script), [Is].EqualTo(html.LastIndexOf(script)))
    End Sub

    <Test>
    Public Sub RenderToControlRendersIntoItsTarget()
        Dim html = Site.Get(Page)
        Assert.That(html, Does.Contain("<div id=""target""><b>rendered into the target</b></div>"))
        ' Equal first and last positions mean the text is rendered only once.
        Assert.That(html.IndexOf("rendered into the target"), [Is].EqualTo(html.LastIndexOf("rendered into the target")))
    End Sub

    <Test>
    Public Sub CodeBlocksRenderTheirContent()
        ' Each code block renders its child markup, and the HTMLCodeBlock keeps its own span with
        ' id hcb around it.
        Assert.That(Site.Get(Page), Does.Contain("<span>inside a SecureCodeBlock</span>").And.Contain("<span id=""hcb""><span>inside an HTMLCodeBlock</span></span>"))
    End Sub

    <Test>
    Public Sub ViewStateIsKeptInTheCache()
        Dim html = Site.Get(Page)
        ' The hidden __VIEWSTATE field goes out empty, and a _ViewStatePersistanceKey field goes
        ' out instead.
        Assert.That(html, Does.Contain("<input type=""hidden"" name=""__VIEWSTATE"" id=""__VIEWSTATE"" value="""" />").And.Contain("name=""_ViewStatePersistanceKey"""))
        ' Each post sends back the previous response, so the same key returns; the first GET and
        ' two posts make the count 3.
        html = Site.Post(Page, html, New Dictionary(Of String, String) From {{"btnCount", "Post back"}})
        html = Site.Post(Page, html, New Dictionary(Of String, String) From {{"btnCount", "Post back"}})
        Assert.That(html, Does.Contain("Requests in this view state: 3"))
        ' Inserting a 0 after the opening brace changes the key, and no other fields are posted.
        ' With no state under that key, the count restarts at 1.
        html = Site.Post(Page, html.Replace("name=""_ViewStatePersistanceKey"" id=""_ViewStatePersistanceKey"" value=""{", "name=""_ViewStatePersistanceKey"" id=""_ViewStatePersistanceKey"" value=""{0"), New Dictionary(Of String, String))
        Assert.That(html, Does.Contain("Requests in this view state: 1"), "another key finds no state")
    End Sub
End Class
