Imports System.Drawing
Imports NUnit.Framework
Imports BRALEVO.Helpers

''' <summary>
''' The jobs of the helpers library (002), grouped by purpose.
''' </summary>
<TestFixture>
Public Class HelpersTests
    <Test>
    Public Sub SettingsAndConnectionStringsComeFromConfiguration()
        ' The setting is read as a string, and a missing key gives Nothing rather than throwing.
        Assert.That(Core.GetAppSetting("Support.COMM.PollingInterval"), [Is].EqualTo("100"))
        Dim cs = Core.GetConnectionString("Sample")
        ' The converter keeps the provider name given in the configuration.
        Assert.That(ConnectionStringConverter.ToDDAConnectionStringSettings(cs).ProviderName, [Is].EqualTo("SqlServerStandIn"))
        Assert.That(Core.GetAppSetting("missing"), [Is].Null)
    End Sub

    <Test>
    Public Sub ConnectionSettingsAreRewrittenForAnotherServerAndUser()
        Dim parser As New ConnectionStringParserSettings() With {.DatabaseSourceKey = "Data Source", .DatabaseNameKey = "Initial Catalog", .DatabaseUsernameKey = "User ID", .DatabasePasswordKey = "Password"}
        Dim settings As New ConnectionStringSettings("x", "Data Source=old;Initial Catalog=shop;User ID=a;Password=b", "System.Data.SqlClient")
        ' All four keys are replaced by the new server, database, user and password.
        Dim updated = Data.CoreFunctions.GetUpdatedConnectionSetting(parser, settings, "new", "shop2", "sa", "secret")
        ' The result is parsed back into a dictionary and compared with EquivalentTo, so key order
        ' does not matter.
        Assert.That(Core.StringToDictionary(updated.ConnectionString), [Is].EquivalentTo(New Dictionary(Of String, String) From {
            {"Data Source", "new"}, {"Initial Catalog", "shop2"}, {"User ID", "sa"}, {"Password", "secret"}}))
        ' A setting read from the configuration file is read-only until the updater opens it.
        Dim fromConfig = Core.GetConnectionString("Sample")
        ' The updater changes the setting object it is given, so fromConfig itself now holds the
        ' new password.
        Call New Data.ConnectionSettingUpdater(parser, "sa", "secret").UpdateConnection(fromConfig)
        Assert.That(fromConfig.ConnectionString, Does.Contain("Password=secret"))
    End Sub

    <Test>
    Public Sub NullSafeValues()
        ' DBNull, an empty string and Guid.Empty each count as missing and give the default. With
        ' the third argument False, an empty string is kept.
        Assert.That(Core.ValueOrDefault(DBNull.Value, 5), [Is].EqualTo(5))
        Assert.That(Core.ValueOrDefault("", "x"), [Is].EqualTo("x"))
        Assert.That(Core.ValueOrDefault("", "x", False), [Is].EqualTo(""))
        Assert.That(Core.ValueOrDefault(Guid.Empty, "none"), [Is].EqualTo("none"))
        ' With DefaultOnInvalidDataType, text that does not parse as the second argument's type
        ' (Integer) is invalid, while 12 parses.
        Assert.That(Core.IsValidValue("abc", 1, DefaultOnInvalidDataType:=True), [Is].False)
        Assert.That(Core.IsValidValue("12", 1, DefaultOnInvalidDataType:=True), [Is].True)
        ' DefaultIf gives the default 0 because 3 is among the listed values, and NothingIf gives
        ' Nothing when its two values are equal.
        Assert.That(Core.DefaultIf(3, New Object() {1, 3}, 0), [Is].EqualTo(0))
        Assert.That(Core.NothingIf("", ""), [Is].Null)
    End Sub

    <Test>
    Public Sub StringsAreJoinedAndFormatted()
        Assert.That(Core.ToCSV({1, 2, 3}), [Is].EqualTo("1,2,3"))
        ' Each item gets the prefix and suffix, and then the items are joined by the separator.
        Assert.That(Core.Concat({"a", "b"}, "'", "'", ", "), [Is].EqualTo("'a', 'b'"))
        Assert.That(Core.ConcatCSV("a", "b"), [Is].EqualTo("a, b"))
        ' ConcatCSV leaves out an empty part, so there is no leading comma.
        Assert.That(Core.ConcatCSV("", "b"), [Is].EqualTo("b"))
        Assert.That(Core.Decorate("name"), [Is].EqualTo("[name]"))
        ' Decorate adds brackets only when they are missing.
        Assert.That(Core.Decorate("[name]"), [Is].EqualTo("[name]"))
        Assert.That(Core.ToProperCase("red TAPE roll"), [Is].EqualTo("Red Tape Roll"))
        Assert.That("One one ONE".ReplaceString("one", "two", StringComparison.OrdinalIgnoreCase), [Is].EqualTo("two two two"))
        ' The tags are stripped first, the text is cut to 8 characters (A long t), and " ..." is
        ' appended.
        Assert.That(Core.Ellipse("<b>A long</b> text here", 8), [Is].EqualTo("A long t ..."))
    End Sub

    <Test>
    Public Sub KeyValueTextAndDictionaries()
        ' Pairs split on ; and key from value on =. DictionaryToString gives back the same text in
        ' the same order.
        Dim d = Core.StringToDictionary("a=1;b=2")
        Assert.That(d("b"), [Is].EqualTo("2"))
        Assert.That(Core.DictionaryToString(d), [Is].EqualTo("a=1;b=2"))
        ' ParseCustomSettings uses : between key and value.
        Assert.That(Core.ParseCustomSettings("w:10;h:20")("h"), [Is].EqualTo("20"))
    End Sub

    <Test>
    Public Sub Conversions()
        Assert.That(Core.Parse(Of Integer)("42"), [Is].EqualTo(42))
        ' 1 and TRUE count as true, and no as false.
        Assert.That(Core.ToBoolean("1") AndAlso Core.ToBoolean("TRUE") AndAlso Not Core.ToBoolean("no"), [Is].True)
        Assert.That(Core.ToNumber(True), [Is].EqualTo(1))
        Dim bytes As Byte() = {0, 171, 255}
        ' The bytes 0, 171 and 255 give 00, AB and FF, in upper case with no separator.
        Assert.That(Core.ToHexString(bytes), [Is].EqualTo("00ABFF"))
        Assert.That(Core.ToByteArray("00ABFF"), [Is].EqualTo(bytes))
        ' With a separator, the hex text is split on it, so the round trip gives back the same
        ' bytes.
        Assert.That(Core.ToByteArray(Core.ToHexString(bytes, "-"), "-"), [Is].EqualTo(bytes))
        ' An odd count of hex digits gives an empty array rather than an error.
        Assert.That(Core.ToByteArray("ABC"), [Is].Empty)
        ' The ISO form carries seconds and three digits of milliseconds, with no time zone.
        Assert.That(Core.ToISODateString(New Date(2026, 1, 2, 3, 4, 5)), [Is].EqualTo("2026-01-02T03:04:05.000"))
        Dim id As Guid
        ' The text of Guid.Empty still parses as a GUID, while x does not.
        Assert.That(Core.IsGUID(Guid.Empty.ToString, id) AndAlso Not Core.IsGUID("x", id), [Is].True)
    End Sub

    ''' <summary>
    ''' Label is overridable and reads Name and Qty, so a derived copy shows the copied values
    ''' through it.
    ''' </summary>
    Public Class Item
        Public Property Name As String
        Public Property Qty As Integer
        Public Overridable Function Label() As String
            Return Name & " x" & Qty
        End Function
    End Class

    ''' <summary>
    ''' Only the base properties of this type have values to copy from an Item.
    ''' </summary>
    Public Class LabelledItem
        Inherits Item
        Public Property Shelf As String
    End Class

    Public Interface ILabel
        Function Label(prefix As String) As String
    End Interface

    Public Class Labeller
        Implements ILabel
        Public Function Label(prefix As String) As String Implements ILabel.Label
            Return prefix & "!"
        End Function
    End Class

    <Test>
    Public Sub ReflectionProxiesAndDerivedCopies()
        Dim item As New Item With {.Name = "tape", .Qty = 2}
        ' Properties are read and written by name, and SetProperty returns True after setting the
        ' value.
        Assert.That(Core.GetProperty(item, "Qty"), [Is].EqualTo(2))
        Assert.That(Core.SetProperty(item, "Name", "roll"), [Is].True)
        Assert.That(item.Name, [Is].EqualTo("roll"))
        ' ToDerived copies the item's values into a new LabelledItem, whose inherited Label gives
        ' roll x2.
        Dim derived = Converter.Convert.ToDerived(Of Item, LabelledItem)(item)
        Assert.That(derived.Label, [Is].EqualTo("roll x2"))
        ' The proxy forwards the interface call to the Labeller, so its result hi! shows the
        ' argument passed through.
        Assert.That(ProxyHelper(Of ILabel).Create(New Labeller()).Label("hi"), [Is].EqualTo("hi!"))
        ' An empty type name makes CallMethod use the object's own type, and calling set_Qty
        ' directly sets Qty to 5.
        Core.CallMethod(item, "", "set_Qty", New Object() {5})
        Assert.That(item.Qty, [Is].EqualTo(5), "CallMethod on the object's own type")
    End Sub

    <Test>
    Public Sub CloneAndSerialize()
        Dim list As New List(Of String) From {"a", "b"}
        ' Clone gives an equal list that is a separate object.
        Dim copy = CType(Core.Clone(list), List(Of String))
        Assert.That(copy, [Is].EqualTo(list).And.Not.SameAs(list))
        Assert.That(Core.Deserialize_Binary(Of List(Of String))(Core.Serialize_Binary(list)), [Is].EqualTo(list))
        Dim item As New Item With {.Name = "tape", .Qty = 3}
        ' XML serialization takes the type both ways, and Label on the result shows that Name and
        ' Qty came back.
        Dim back = CType(Core.Deserialize_XML(Core.Serialize_XML(item, GetType(Item)), GetType(Item)), Item)
        Assert.That(back.Label, [Is].EqualTo("tape x3"))
    End Sub

    <Test>
    Public Sub SafeTextForSqlScriptAndHtml()
        ' Single quotes are doubled for SQL text.
        Assert.That(Core.MakeSQLCompliant("O'Brien"), [Is].EqualTo("O''Brien"))
        ' The only rule checked is that no space remains in the name.
        Assert.That(Core.MakeSQLCompliantParameterName("Unit Price"), Does.Not.Contain(" "))
        Assert.That(Core.FixJSString("it's ""a""\" & vbLf & "é€"), [Is].EqualTo("it\'s \""a\""\\\n\u00E9\u20AC"))
        ' br becomes CRLF, &amp; is decoded, and the other tags are dropped, leaving nothing for
        ' the closing p.
        Assert.That(Core.StripHTML("<p>one<br/>two &amp; three</p>"), [Is].EqualTo("one" & vbCrLf & "two & three"))
        ' hr and the tags around bold vanish, and nothing trails Line2 bold.
        Assert.That(Core.StripHTML("Line1<br />Line2 <b>bold</b><hr>"), [Is].EqualTo("Line1" & vbCrLf & "Line2 bold"))
        ' With False, a paragraph still gives just its text.
        Assert.That(Core.StripHTML("<p>one</p>", False), [Is].EqualTo("one"))
        ' Tags are lower-cased and a CRLF inside text becomes <br />. The closing BR and the
        ' script tags are dropped, while the script's text bad() is kept.
        Assert.That(Core.CleanHtml("<P>one" & vbCrLf & "two</P><script>bad()</script><BR>"), [Is].EqualTo("<p>one<br />two</p>bad()"))
        ' iframe, input and body are removed along with their attributes, while i and blockquote
        ' survive.
        Assert.That(Core.CleanHtml("<iframe src='x'></iframe><input><body onload='x'><i>ok</i><blockquote>q</blockquote>"), [Is].EqualTo("<i>ok</i><blockquote>q</blockquote>"))
    End Sub

    <Test>
    Public Sub ReadersBecomeTablesAndLists()
        Dim table As New DataTable()
        table.Columns.Add("ID", GetType(Integer))
        table.Rows.Add(7) : table.Rows.Add(8)
        ' The first column's values come back in row order, as objects.
        Assert.That(Core.ToListOfFirstColumn(table.CreateDataReader), [Is].EqualTo(New Object() {7, 8}))
        Dim copy = Core.ToDataTable(table.CreateDataReader)
        ' FirstOrNothing gives the first row, and Nothing for an empty table.
        Assert.That(copy.FirstOrNothing()("ID"), [Is].EqualTo(7))
        ' ContainsColumn checks the column names the reader exposes.
        Assert.That(Core.ContainsColumn(table.CreateDataReader, "ID") AndAlso Not Core.ContainsColumn(table.CreateDataReader, "Name"), [Is].True)
        Assert.That(New DataTable().FirstOrNothing, [Is].Null)
    End Sub

    ''' <summary>A stream that gives at most two bytes a read, as a network stream may.</summary>
    Private Class TrickleStream
        Inherits IO.MemoryStream
        Public Sub New(bytes As Byte())
            MyBase.New(bytes)
        End Sub
        ''' <summary>
        ''' With five bytes, the reads return 2, 2, 1 and then 0, so StreamToBytes must keep reading
        ''' until Read returns 0.
        ''' </summary>
        Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
            Return MyBase.Read(buffer, offset, Math.Min(count, 2))
        End Function
    End Class

    <Test>
    Public Sub FilesAndPaths()
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath, "helpers-" & Guid.NewGuid.ToString("N"))
        Dim file = IO.Path.Combine(folder, "a.txt")
        IO.Directory.CreateDirectory(folder)
        ' The first save creates the file and returns True, and a second save to the same path
        ' throws.
        Assert.That(Core.SaveToFile({1, 2, 3}, file), [Is].True)
        Assert.Throws(Of Exception)(Sub() Core.SaveToFile({9}, file))
        Assert.That(Core.ReadFile(file), [Is].EqualTo(New Byte() {1, 2, 3}))
        Assert.That(Core.StreamToBytes(New TrickleStream({1, 2, 3, 4, 5})), [Is].EqualTo(New Byte() {1, 2, 3, 4, 5}), "a stream that gives two bytes a read")
        ' PathExists takes a wait of 2000 and reports True for the file and False for a missing
        ' one.
        Assert.That(Core.PathExists(file, 2000), [Is].True)
        Assert.That(Core.PathExists(file & ".missing", 2000), [Is].False)
        IO.File.WriteAllBytes(IO.Path.Combine(folder, "a_1.txt"), {1})
        ' a.txt and a_1.txt exist, so the first free name is a_2.txt.
        Assert.That(Paths.MakeFilePathUnique(file), [Is].EqualTo(IO.Path.Combine(folder, "a_2.txt")))
        Dim taken As New HashSet(Of String) From {"name", "name_1", "name_2"}
        ' The predicate says when a name is free. name, name_1 and name_2 are taken, so the
        ' counter goes to 3.
        Assert.That(Paths.MakeUnique("name", Function(s) Not taken.Contains(s)), [Is].EqualTo("name_3"))
        IO.Directory.CreateDirectory(IO.Path.Combine(folder, "sub"))
        IO.File.WriteAllBytes(IO.Path.Combine(folder, "sub", "b"), New Byte(9) {})
        ' Counting the top level only, a.txt's 3 bytes plus a_1.txt's 1 byte make 4; adding
        ' sub/b's 10 bytes gives a total of 14.
        Assert.That(FileSystem.DirectoryHelper.GetFolderSize(folder), [Is].EqualTo(4))
        Assert.That(FileSystem.DirectoryHelper.GetFolderSizeIncludingSubFolders(folder), [Is].EqualTo(14))
        IO.Directory.Delete(folder, True)
    End Sub

    <Test>
    Public Sub MimeTypesAndDataUris()
        ' An extension with its dot maps to a MIME type.
        Assert.That(Core.GetContentType(".png"), [Is].EqualTo("image/png"))
        ' The data URI is data:, the type and ;base64, followed by the Base64 of the two bytes of
        ' hi.
        Assert.That(Core.ToDataURI("text/plain", System.Text.Encoding.ASCII.GetBytes("hi")), [Is].EqualTo("data:text/plain;base64,aGk="))
        ' Only image types pass.
        Assert.That(ImageFunctions.IsContentTypeValidImage("image/jpeg") AndAlso Not ImageFunctions.IsContentTypeValidImage("text/html"), [Is].True)
    End Sub

    <Test>
    Public Sub ImagesAreResizedCroppedAndDecorated()
        ' The source is 200 by 100 and red, twice as wide as it is tall.
        Using source As New Bitmap(200, 100)
            Using g = Graphics.FromImage(source)
                g.Clear(Color.Red)
            End Using
            Dim png = ImageFunctions.ImageToByteArray(source)
            Assert.That(ImageFunctions.IsValidImage(png), [Is].True)
            Dim image = ImageFunctions.ByteArrayToImage(png)
            ' A resize to 50 by 50 keeps the box size; the padding check below shows the picture
            ' keeps its ratio inside it.
            Assert.That(ImageFunctions.ResizeImage(image, 50, 50).Size, [Is].EqualTo(New Size(50, 50)))
            ' A single number scales by percent, so 50 gives 100 by 50.
            Assert.That(ImageFunctions.ResizeImage(image, 50.0).Size, [Is].EqualTo(New Size(100, 50)))
            Assert.That(ImageFunctions.CropImage(image, 40, 40, ImageFunctions.AnchorPosition.Top).Size, [Is].EqualTo(New Size(40, 40)))
            ' In both calls the zero side is filled from the source's 2:1 ratio: width 100 gives
            ' height 50, and height 50 with zero width gives width 100.
            Assert.That({ImageFunctions.ResizeImage(image, 100, 0).Size, ImageFunctions.CropImage(image, 0, 50, ImageFunctions.AnchorPosition.Left).Size}, [Is].EqualTo({New Size(100, 50), New Size(100, 50)}), "a zero side")
            Assert.That(ImageFunctions.ResizeAndCropAndCenter(image, 30, 30).Size, [Is].EqualTo(New Size(30, 30)))
            ' The 60 by 20 box has a wider ratio (3:1) than the source (2:1), yet a pixel near the
            ' left edge is opaque, so the picture covers the box rather than leaving padding.
            Assert.That(CType(ImageFunctions.ResizeAndCropAndCenter(image, 60, 20), Bitmap).GetPixel(2, 10).A, [Is].EqualTo(255), "a box wider than the source is filled")
            ' Fitting 200 by 100 into 100 by 100 leaves a band at the top, and a pixel 5 rows down
            ' is transparent.
            Assert.That(CType(ImageFunctions.ResizeImage(image, 100, 100), Bitmap).GetPixel(50, 5).A, [Is].EqualTo(0), "the padding is transparent")
            ' The reflection adds a copy below, doubling the height to 200.
            Assert.That(ImageFunctions.DrawReflection(image, Color.White, 255).Size, [Is].EqualTo(New Size(200, 200)))
            Using g = Graphics.FromImage(image)
                g.Clear(Color.Blue)
            End Using
            ' With corners cut at radius 20, all four corner pixels become transparent while the
            ' center keeps the blue drawn just before.
            Dim rounded = ImageFunctions.MakeRoundedCorners(image, 20)
            Assert.That({rounded.GetPixel(0, 0).A, rounded.GetPixel(199, 0).A, rounded.GetPixel(0, 99).A, rounded.GetPixel(199, 99).A}, [Is].EqualTo({0, 0, 0, 0}))
            Assert.That(rounded.GetPixel(100, 50).ToArgb, [Is].EqualTo(Color.Blue.ToArgb))
            ' The thumbnail fits within the 20 by 20 bound.
            Assert.That(ThumbnailGenerator.CreateThumbnail(source, 20, 20).Width, [Is].LessThanOrEqualTo(20))
        End Using
    End Sub

    <Test>
    Public Sub ColoursAsHtml()
        ' Each channel becomes two upper-case hex digits: 244 is F4, 125 is 7D and 41 is 29.
        Assert.That(Colors.ColorInHTML(Color.FromArgb(244, 125, 41)), [Is].EqualTo("#F47D29"))
        Assert.That(Colors.GetColorFromHTML("#F47D29").ToArgb, [Is].EqualTo(Color.FromArgb(244, 125, 41).ToArgb))
        ' The fore colour for a black background is white.
        Assert.That(Colors.GetForeColor(Color.Black).ToArgb, [Is].EqualTo(Color.White.ToArgb))
    End Sub

    <Test>
    Public Sub DateDifferencesInWords()
        Dim span = New TimeSpan(2, 3, 5, 0)
        ' The units run from Day down to Minute, giving 2 days, 3 hours, 5 minutes in plural
        ' words.
        Assert.That(DateToText.GetDateDifferenceInWords(span, DateToText.DateUnits.Minute, DateToText.DateUnits.Day), [Is].EqualTo("2 days, 3 hours, 5 minutes"))
        ' With Second as both bounds, the whole span is counted in seconds (301) and not turned
        ' into minutes.
        Assert.That(DateToText.GetDateDifferenceInWords(TimeSpan.FromSeconds(301), DateToText.DateUnits.Second, DateToText.DateUnits.Second), [Is].EqualTo("301 seconds"))
    End Sub

    <Test>
    Public Sub ByteSizesPluralsAndDistances()
        ' 1500 bytes show as 1.5 KB, and zero shows as 0 B.
        Assert.That(Formatter.ByteSize(1500), [Is].EqualTo("1.5 KB"))
        Assert.That(Formatter.ByteSize(0), [Is].EqualTo("0 B"))
        ' Regular rules turn y into ies, f into ves and s into es, alongside the irregular child.
        Assert.That({"city", "day", "knife", "class", "child"}.Select(AddressOf Pingularizer.Core.ToPlural), [Is].EqualTo({"cities", "days", "knives", "classes", "children"}))
        Assert.That({"cities", "days", "leaves", "classes", "children"}.Select(AddressOf Pingularizer.Core.ToSingular), [Is].EqualTo({"city", "day", "leaf", "class", "child"}))
        ' series and fish have the same form in both numbers.
        Assert.That({"users", "promotions", "series", "fish"}.Select(AddressOf Pingularizer.Core.ToSingular), [Is].EqualTo({"user", "promotion", "series", "fish"}))
        Dim london As New Geography.GeoLocationPoint(51.5074, -0.1278), paris As New Geography.GeoLocationPoint(48.8566, 2.3522)
        ' With K as the unit, the two cities are about 344 apart, within 2.
        Assert.That(Geography.GeoHelper.CalculateDistanceUsingHaversine(london, paris, "K"c), [Is].EqualTo(344).Within(2))
        Dim aarhus As New Geography.GeoLocationPoint(56.4331, 10.0)
        ' The same point given twice must come out as exactly 0.
        Assert.That(Geography.GeoHelper.CalculateDistanceUsingSphericalLawOfCosines(aarhus, New Geography.GeoLocationPoint(56.4331, 10.0), "K"c), [Is].EqualTo(0), "one point twice")
        ' A latitude of 91 is past the 90 limit.
        Assert.That(Geography.GeoHelper.IsGeoLocationValid("91", "0"), [Is].False)
    End Sub

    <Test>
    Public Sub QRCodesOfEveryVersion()
        ' Encode is found by reflection on the helpers assembly. It takes the text, a version (0
        ' lets it search) and a third argument, passed here as 1.
        Dim encode = GetType(Core).Assembly.GetType("BRALEVO.Helpers.QRCode.HelperFunctions").GetMethod("Encode", {GetType(String), GetType(Byte), GetType(Integer)})
        Dim code = Function(text As String, version As Byte) CStr(encode.Invoke(Nothing, {text, version, 1}))
        ' The output is split on line feeds. The expected counts equal (modules + 1) / 2: 11 for
        ' 21 modules and 31 for 61.
        Assert.That(code("Hi", 0).Split(ChrW(10)).Length, [Is].EqualTo(11), "a short text in a version 1 symbol, 21 modules")
        Dim text300 = New String("a"c, 300)
        Assert.That(code(text300, 0).Split(ChrW(10)).Length, [Is].EqualTo(31), "version 11, 61 modules")
        ' Fixing version 11 must give the same text as the search that chose 11 for 300
        ' characters.
        Assert.That(code(text300, 11), [Is].EqualTo(code(text300, 0)), "a fixed version 11 writes the length as the search does")
    End Sub

    <Test>
    Public Sub MessageQueueSendKeepsTheMessage()
        ' A fresh root for each run means the one folder under it is the orders queue when it is
        ' listed. The variable stays set for the process after the test.
        Dim root = IO.Path.Combine(IO.Path.GetTempPath, "msmq-" & Guid.NewGuid.ToString("N"))
        Environment.SetEnvironmentVariable("MSMQ_ROOT", root)
        MSMQ.Send(".\private$\orders", "new order", "order 1")
        MSMQ.Send(".\private$\orders", "new order", "order 2")
        ' File names start with a UTC timestamp, so name order follows send order and the second
        ' message is order 2.
        Dim messages = IO.Directory.GetFiles(IO.Directory.GetDirectories(root).Single, "*.msg").OrderBy(Function(f) f).Select(AddressOf IO.File.ReadAllText).ToList
        Assert.That(messages.Count, [Is].EqualTo(2))
        ' Each file starts with the label header, followed by the XML of the string body.
        Assert.That(messages(1), Does.StartWith("Label: new order").And.Contain("<string>order 2</string>"))
        ' The label given at creation is kept with the queue, and a later send with its own
        ' message label leaves it unchanged.
        Using audit = MSMQ.CreateMessageQueue(".\private$\audit", Messaging.QueueAccessMode.SendAndReceive, "Audit log")
            Assert.That(audit.Label, [Is].EqualTo("Audit log"), "the label given when the queue is made")
            MSMQ.Send(".\private$\audit", "login", "user 1")
            Assert.That(audit.Label, [Is].EqualTo("Audit log"), "a send keeps the queue's label")
        End Using
    End Sub

    <Test>
    Public Sub SqlServerAdministrationScripts()
        Dim sql As New SaaS.SqlServer(SaaS.SqlServer.SqlServerVersions.Version2008)
        ' The name and the path go into the script as N'...' literals set into variables, not into
        ' the statements themselves.
        Assert.That(sql.PerformBackup_GetSQL("/b/shop.bak", "Shop"), Does.Contain("SET @database = N'Shop'").And.Contain("SET @path = N'/b/shop.bak'").And.Contain("BACKUP DATABASE @database"))
        ' Quotes inside the name and the path are doubled.
        Assert.That(sql.PerformBackup_GetSQL("/b/o'neil.bak", "O'Neil shop"), Does.Contain("N'O''Neil shop'").And.Contain("N'/b/o''neil.bak'"))
        Dim restore = sql.PerformRestore_GetSQL("/b/shop.bak", "Shop2", "/data/")
        ' The restore target is the folder plus the database name. The script for this version
        ' mentions TDEThumbprint and holds no < character.
        Assert.That(restore, Does.Contain("SET @database = N'Shop2'").And.Contain("SET @target = N'/data/Shop2'").And.Contain("RESTORE DATABASE @database").And.Contain("TDEThumbprint").And.Not.Contain("<"))
        ' The name holds a line feed. The check splits on line feeds and expects exactly two lines
        ' that start with the text after it.
        Dim broken = sql.PerformRestore_GetSQL("/b/shop.bak", "Shop2" & vbLf & "DROP DATABASE Shop", "/data/")
        Assert.That(broken.Split(CChar(vbLf)).Count(Function(l) l.StartsWith("DROP DATABASE Shop")), [Is].EqualTo(2), "a line break ends no comment")
        ' A folder without a trailing slash still gets one before the name.
        Assert.That(sql.PerformRestore_GetSQL("/b/o'neil.bak", "O'Neil", "/data"), Does.Contain("N'O''Neil'").And.Contain("N'/data/O''Neil'").And.Contain("N'/b/o''neil.bak'"))
        ' The 2005 script leaves TDEThumbprint out.
        Assert.That(New SaaS.SqlServer(SaaS.SqlServer.SqlServerVersions.Version2005).PerformRestore_GetSQL("/b/x.bak", "X", "/d"), Does.Not.Contain("TDEThumbprint"))
        ' In the bracketed login name, ] is doubled to ]], and in the password literal the quote
        ' is doubled.
        Assert.That(sql.CreateLogin_GetSQL("shop]user", "p'w"), Does.Contain("CREATE LOGIN [shop]]user] WITH PASSWORD = 'p''w'"))
    End Sub
End Class
