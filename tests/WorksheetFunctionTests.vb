''' <summary>The text, JSON, XML, HTML-table, table, value and file worksheet functions and FGetVar, through cEvsaNia with Application.Caller set to the target cells.</summary>
Public Class WorksheetFunctionTests
    ''' <summary>
    ''' Opens a fresh, uniquely named workbook on each call, so every caller range sits in its own
    ''' book. It then sets that range as Application.Caller for the next worksheet-function call.
    ''' </summary>
    Private Shared Function Caller(lsRange As String) As Object
        Host.Excel.Caller = Host.OpenBook("caller-" & Guid.NewGuid().ToString("N") & ".xlsx").ActiveSheet.Range(lsRange)
        Return Host.Excel.Caller
    End Function
    ''' <summary>
    ''' Returns one column of a 2-D array across the full bounds of its first dimension, whatever
    ''' its lower bound is.
    ''' </summary>
    Private Shared Function Column(laTable As Object, liColumn As Integer) As Object()
        Return Enumerable.Range(LBound(laTable, 1), UBound(laTable, 1) - LBound(laTable, 1) + 1).Select(Function(r) laTable(r, liColumn)).ToArray()
    End Function

    <Fact>
    Public Sub DataTextReplacesMatchesAndShapesTheTableByTheCaller()
        Host.Start()
        Using loServer As New WebServer()
            ' Three numbers follow '=' signs, so the regex =\d+ finds three matches.
            loServer.Pages("/list") = "Prices: a=1, b=22, c=333"
            Dim lsUrl = loServer.Url & "list"
            Caller("A1:A5")
            ' Five caller rows have room for the three matches, which come back plain; "=(:)"
            ' strips the '=' from each.
            Assert.Equal({"1", "22", "333"}, Column(Host.EvsaNia.FGetDataText(lsUrl, "", "=\d+", "=(:)", ""), 0))
            Caller("A1:A2")
            ' Two caller rows cannot hold three matches, so each value gets the " /#Tbl!" suffix.
            Assert.Equal({"1 /#Tbl!", "22 /#Tbl!", "333 /#Tbl!"}, Column(Host.EvsaNia.FGetDataText(lsUrl, "", "=\d+", "=(:)", ""), 0))
            Host.Excel.Caller = Nothing
            ' With no caller, the matches are laid out as one row, at indices 0 to 2 of the second
            ' dimension.
            Dim laRow = Host.EvsaNia.FGetDataText(lsUrl, "", "=\d+", "=(:)", "")
            Assert.Equal({0, 2}, {UBound(laRow, 1), UBound(laRow, 2)})
            Caller("A1")
            ' Trace: i=0..3 reads (0,0)=F1, (0,1)=F2, (1,0)=x1 and (1,1)=y2, so AddLabels puts a
            ' label row above the transposed matches.
            Assert.Equal({"F1", "F2", "x1", "y2"}, {0, 1, 2, 3}.Select(Function(i) CStr(Host.EvsaNia.FGetDataText("x1 y2", "", "[a-z]\d", "", "Transpose=1;AddLabels=1")(i \ 2, i Mod 2))))
            ' Trace: "\s" becomes "_", then ",.*" with nothing after (:) removes everything from
            ' the first comma, giving "Prices:_a=1". The replacements run left to right.
            Assert.Equal("Prices:_a=1", Host.EvsaNia.FGetDataText(lsUrl, "\s(:)_ ,.*", "", "", ""))
            File.WriteAllText(Path.Combine(Host.Home, "t.txt"), "from file")
            ' A file path works as a source, just like a URL.
            Assert.Equal("FROM file", Host.EvsaNia.FGetDataText(Path.Combine(Host.Home, "t.txt"), "", "", "from(:)FROM", ""))
            ' A missing page gives a "#0:" error text instead of throwing.
            Assert.StartsWith("#0:", Host.EvsaNia.FGetDataText(loServer.Url & "missing"))
        End Using
    End Sub

    <Fact>
    Public Sub DataJsonGivesTheTableThePathOrTheText()
        Host.Start()
        Dim lsJson = "{""a"":[{""b"":1},{""b"":2}]}"
        ' Mode "1" gives a table with the joined path a.b as the header and one row per array
        ' element.
        Dim laTable = Host.EvsaNia.FGetDataJson(lsJson, "1")
        Assert.Equal({"a.b", "1", "2"}, Column(laTable, 0))
        ' Mode "0" gives a table whose first dimension has an upper bound of 1000 here.
        Assert.Equal(1000, UBound(Host.EvsaNia.FGetDataJson(lsJson, "0"), 1))
        ' Array indices in a path are zero-based, so a[1].b is the second element's b, returned as
        ' a number.
        Assert.Equal(2.0, Host.EvsaNia.FGetDataJson(lsJson, "a[1].b"))
        ' A path ending in ':' returns the input text unchanged.
        Assert.Equal(lsJson, Host.EvsaNia.FGetDataJson(lsJson, "a:"))
        ' Both a path past the data and invalid JSON give "#FGDJ0:".
        Assert.StartsWith("#FGDJ0:", Host.EvsaNia.FGetDataJson(lsJson, "a[5].b.c"))
        Assert.StartsWith("#FGDJ0:", Host.EvsaNia.FGetDataJson("{""n"": 1 + 1}", "n"))
        Dim laValues = Host.EvsaNia.FGetDataJson("{""t"":""12:30"",""u"":""http://x.example/p"",""l"":[1,2]}", "1")
        ' String values keep their quotes, and array elements fill successive rows under their
        ' key, so l's second element sits at (2,2).
        Assert.Equal({"t", """12:30""", "u", """http://x.example/p""", "l", "2"}, {laValues(0, 0), laValues(1, 0), laValues(0, 1), laValues(1, 1), laValues(0, 2), laValues(2, 2)})
        ' A one-element array still yields a header and one row.
        Assert.Equal({"l", "7"}, Column(Host.EvsaNia.FGetDataJson("{""l"":[7]}", "1"), 0))
        Dim lsLong = "{""a"":[" & String.Join(",", Enumerable.Range(1, 800).Select(Function(i) "{""b"":" & i & ",""c"":""" & New String("x"c, 30) & """}")) & "]}"
        ' The 800 objects come back as a header plus 800 rows, with the last object's b at row
        ' 800.
        Assert.Equal("800", CStr(Host.EvsaNia.FGetDataJson(lsLong, "1")(800, 0)))
    End Sub

    <Fact>
    Public Sub DataXmlGivesTableListValueOrXml()
        Host.Start()
        Dim lsXml = "<?xml version=""1.0""?><r><i><n>A</n><v>1</v></i><i><n>B</n><v>2</v></i></r>"
        ' out=T gives a table with a RowNo column first, followed by one column per child element.
        Dim laTable = Host.EvsaNia.FGetDataXml(lsXml, "/r/i", "out=T")
        Assert.Equal({"RowNo", "1", "2"}, Column(laTable, 0).Select(Function(v) CStr(v)))
        Assert.Equal({"v", "1", "2"}, Column(laTable, 2))
        ' out=L lists the first child of each matched node.
        Assert.Equal({"A", "B"}, Column(Host.EvsaNia.FGetDataXml(lsXml, "/r/i", "out=L"), 0))
        ' out=V returns a single value after the rpl2 replacement has been applied.
        Assert.Equal("a", Host.EvsaNia.FGetDataXml(lsXml, "/r/i", "out=V;rpl2=A(:)a"))
        Dim lsFile = Path.Combine(Host.Home, "nodes.xml")
        ' out=X returns the matched nodes under a root element, after a declaration joined by
        ' vbCr, and writes the same text to xmlfile.
        Dim lsNodes = Host.EvsaNia.FGetDataXml(lsXml, "/r/i[2]", "out=X;xmlfile=" & lsFile)
        Assert.Equal("<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCr & "<root><i><n>B</n><v>2</v></i></root>", lsNodes)
        Assert.Contains("<n>B</n>", File.ReadAllText(lsFile))
        ' Malformed XML returns the parser's message, which names the line.
        Assert.Contains("Line 1", Host.EvsaNia.FGetDataXml("<?xml version=""1.0""?><r>", "/r", "out=T"))
    End Sub

    <Fact>
    Public Sub DataXml2ReadsItsOwnSource()
        Host.Start()
        Caller("A1:A2")
        ' The two caller rows hold the two matches.
        Assert.Equal({"A", "B"}, Column(Host.EvsaNia.FGetDataXml2("<r><i>A</i><i>B</i></r>", "/r/i"), 0))
        Caller("A1")
        ' A single-cell caller cannot hold two matches and gets "#Tbl".
        Assert.Equal("#Tbl", Host.EvsaNia.FGetDataXml2("<r><i>A</i><i>B</i></r>", "/r/i"))
    End Sub

    <Fact>
    Public Sub HtmlTableThroughTheAddInMacroTheBrowserAndTheTableService()
        Host.Start()
        Using loProxy As New WebServer(True)
            loProxy.Pages("/t") = "<html><body><table><tr><td>a</td></tr></table><table><tr><td>x</td><td>9</td></tr><tr><td>z</td><td>8</td></tr></table></body></html>"
            loProxy.Pages("/ws/gethtmltable.php") = "<table><tr><td>svc</td></tr></table>"
            Dim lsUrl = loProxy.Url & "t"
            ' Table 2 has the rows x,9 and z,8. Mode 1 is read here at column 0 and mode 2 at
            ' column 1.
            Assert.Equal({"x", "z"}, Column(Host.EvsaNia.FGetHtmlTable(lsUrl, 2, 1), 0))
            Assert.Equal({"9", "8"}, Column(Host.EvsaNia.FGetHtmlTable(lsUrl, 2, 2), 1))
            ' Picking a single cell returns z; in mode 2, the replacement z(:)# turns that value
            ' into #.
            Assert.Equal("z", Host.EvsaNia.FGetHtmlTable(lsUrl, 2, 1, "", 1, 1))
            Assert.Equal("#", Host.EvsaNia.FGetHtmlTable(lsUrl, 2, 2, "z(:)#", 1, 1))
            ' A leading "!" sends the page address to the proxied gethtmltable.php service instead
            ' of fetching the page directly. The request carries the table index and the page
            ' address.
            Assert.Equal("svc", Host.EvsaNia.FGetHtmlTable("!http://page.example/x", 1, 1)(0, 0))
            Assert.Contains("GET http://tables.example:" & New Uri(loProxy.Url).Port & "/ws/gethtmltable.php?key=YOUR_API_KEY&inx=1&url=http://page.example/x ", loProxy.Requests)
            ' Returns a text of counts for the page instead of a table.
            Assert.Equal("t=2, r=2, c=2", Host.EvsaNia.FGetHtmlTableIE2(lsUrl))
            ' Mode 3 is rejected with a message naming liMode.
            Assert.Equal("Nieprawidłowo podany argument 'liMode'.", Host.EvsaNia.FGetHtmlTable(lsUrl, 1, 3))
            ' Counting browser instances before and after shows that a failed fetch leaves no
            ' extra browser running.
            Dim liBrowsers = SHDocVw.InternetExplorer.Running.Count
            Assert.StartsWith("#FGHT0!:", Host.EvsaNia.FGetHtmlTable(loProxy.Url & "missing", 1, 2))
            Assert.Equal(liBrowsers, SHDocVw.InternetExplorer.Running.Count)
        End Using
    End Sub

    <Fact>
    Public Sub RateTranslationAndSheetJsonThroughTheProxy()
        Host.Start()
        Using loProxy As New WebServer(True)
            loProxy.Pages("/api/exchangerates/rates/a/eur/2024-01-05/") = "{""table"":""A"",""rates"":[{""no"":""1"",""mid"":4.3}]}"
            loProxy.Pages("/ws/translate.php") = "Hallo"
            ' The request path carries the currency code and the day, and the first rate's mid
            ' value is returned.
            Assert.Equal(4.3, Host.EvsaNia.FGetRateNbp("eur", "2024-01-05"))
            ' There is no page for usd, so the result is "#0:".
            Assert.StartsWith("#0:", Host.EvsaNia.FGetRateNbp("usd", "2024-01-05"))
            Assert.Equal("Hallo", Host.EvsaNia.FGetTranslation("salt & pepper", "en", "de", 0))
            ' The text is URL-encoded into the query, with spaces as '+' and '&' as %26.
            Assert.Contains(loProxy.Requests, Function(r) r.Contains("/ws/translate.php?key=YOUR_API_KEY&text=salt+%26+pepper&from=en&to=de"))
            ' Mode 1 gives "#0:" here.
            Assert.StartsWith("#0:", Host.EvsaNia.FGetTranslation("hello", "en", "de", 1))
        End Using
        ' Parses the JSON argument itself, with no request.
        Dim laSheet = Host.EvsaNia.FGetDataGSheets("{""table"":{""cols"":[{""label"":""day""},{""label"":""n""}],""rows"":[{""c"":[{""v"":""Date(2024,0,5,13,7,9)""},{""v"":3}]},{""c"":[{""v"":""Date(2024,1,29)""},{""v"":4}]}]}}")
        ' Date(...) values become "yyyy-mm-dd hh:mm:ss" text, with the zero-based month raised by
        ' one and a missing time written as 00:00:00. Numbers stay numbers.
        Assert.Equal({"day", "n", "2024-01-05 13:07:09", "3", "2024-02-29 00:00:00"}, {laSheet(0, 0), laSheet(0, 1), laSheet(1, 0), CStr(laSheet(1, 1)), laSheet(2, 0)})
    End Sub

    <Fact>
    Public Sub TableFunctionsStackUnpivotAndTranspose()
        Host.Start()
        Dim loSheet = Host.OpenBook("tables.xlsx", "A1", "Key", "B1", "Jan", "C1", "Feb", "A2", "k1", "B2", "1", "C2", "2", "A3", "k2", "B3", "3").ActiveSheet
        ' The array's index-0 row and column are blank, so only its Key/Jan header and its k9 row
        ' hold data.
        Dim laUnion = Host.EvsaNia.FUnionAll(New Object() {loSheet.Range("A1:B3"), New Object(,) {{Nothing, Nothing, Nothing}, {Nothing, "Key", "Jan"}, {Nothing, "k9", ""}}})
        ' An Area_ID column tags each row with its source, Area_1 for the range and Area_2 for the
        ' array, under one shared header.
        Assert.Equal({"Area_ID", "Area_1", "Area_1", "Area_2"}, Column(laUnion, 0))
        Assert.Equal({"Key", "k1", "k2", "k9"}, Column(laUnion, 1))
        ' The empty string in the array's Jan cell becomes "#null".
        Assert.Equal("#null", laUnion(3, 2))
        Dim laUnpivot = Host.EvsaNia.FUnpivot(loSheet.Range("A1:C3"), 1)
        ' With one key column, each month column becomes rows of key, month name and value.
        Assert.Equal({"k1", "Jan", "1"}, {laUnpivot(1, 0), laUnpivot(1, 1), CStr(laUnpivot(1, 2))})
        Dim laTransposed = Host.EvsaNia.FTranspose(loSheet.Range("A1:C1"))
        ' A 1x3 row becomes a zero-based 3x1 array.
        Assert.Equal({2, 0, "Jan"}, {UBound(laTransposed, 1), UBound(laTransposed, 2), laTransposed(1, 0)})
        ' A single cell gives "#0:" instead of a 1x1 array.
        Assert.StartsWith("#0:", Host.EvsaNia.FTranspose(loSheet.Range("A1")))
    End Sub

    <Fact>
    Public Sub ValuesInWordsAndUrlEncoding()
        Host.Start()
        ' The currency defaults to EUR, and the cents are written as a fraction of 100.
        Assert.Equal("One hundred twenty three EUR 45/100", Host.EvsaNia.FVal2Str(123.45, "EN"))
        Assert.StartsWith("Dwadzieścia jeden PLN 50/100", Host.EvsaNia.FVal2Str(21.5, "PL", "PLN"))
        ' Negative values return "#ARG! (<0)".
        Assert.Equal("#ARG! (<0)", Host.EvsaNia.FVal2Str(-1, "EN"))
        ' Encoding uses UTF-8, so ż becomes the two bytes %C5%BC. A space becomes '+', and & and =
        ' are escaped; decoding reverses all of this.
        Assert.Equal("a+b%26c%3D%C5%BC", Host.EvsaNia.FUrlEncode("a b&c=ż"))
        Assert.Equal("a b&c=ż", Host.EvsaNia.FUrlDecode("a+b%26c%3D%C5%BC"))
    End Sub

    <Fact>
    Public Sub FileListingAndWritingText()
        Host.Start()
        Dim lsFolder = Path.Combine(Host.Home, "listing")
        Directory.CreateDirectory(Path.Combine(lsFolder, "sub"))
        File.WriteAllText(Path.Combine(lsFolder, "a.txt"), "12345")
        File.WriteAllText(Path.Combine(lsFolder, "b.csv"), "1")
        Dim laFiles = Host.EvsaNia.FGetDataFso(lsFolder)
        ' Folders are listed before files and marked "Folder:", all under a Filename header.
        Assert.Equal({"Filename", "Folder: sub", "a.txt", "b.csv"}, Column(laFiles, 0))
        ' Column 6 holds the size in bytes as a Long; "12345" is five bytes.
        Assert.Equal(5L, laFiles(2, 6))
        ' The second argument filters the listing by extension.
        Assert.Equal({"Filename", "b.csv"}, Column(Host.EvsaNia.FGetDataFso(lsFolder, ".csv"), 0))
        ' A missing folder gives a text starting with "0:".
        Assert.StartsWith("0:", Host.EvsaNia.FGetDataFso(Path.Combine(Host.Home, "none")))
        Dim lsOut = Path.Combine(lsFolder, "out.txt")
        ' Writes the text as UTF-16 and reports the character count, without showing a dialog.
        Assert.Equal("File saved. (5)", Host.EvsaNia.FPutDataText(lsOut, "hello"))
        Assert.Equal("hello", File.ReadAllText(lsOut, Text.Encoding.Unicode))
        Assert.Equal(1, Dialogs.Seen.Count)
        ' A missing target folder returns the exception's message.
        Assert.StartsWith("Could not find a part of the path", Host.EvsaNia.FPutDataText(Path.Combine(lsFolder, "none", "out.txt"), "hello"))
        Dim loLines = Host.OpenBook("put.xlsx", "A1", "one", "A2", "two", "A3", "three").ActiveSheet.Range("A1:A3")
        ' A range is written cell by cell with no separator: 3 + 3 + 5 = 11 characters.
        Assert.Equal("File saved. (11)", Host.EvsaNia.FPutDataText(lsOut, loLines))
        Assert.Equal("onetwothree", File.ReadAllText(lsOut, Text.Encoding.Unicode))
    End Sub

    <Fact>
    Public Sub VarLooksUpBuiltInsTheParametersTheTypedValuesThenAsks()
        Host.Start()
        Caller("B2:B3")
        Dim loBook = Host.OpenBook("vars.xlsx")
        loBook.ActiveSheet.Range("C3").Select()
        Dim loVar = Host.EvsaNia
        ' Built-in names cover the active cell, the active workbook, the caller's address and
        ' ENVIRON: lookups.
        Assert.Equal({"$C$3", "vars.xlsx", "$B$2:$B$3", Environment.GetEnvironmentVariable("HOME")},
                     {loVar.FGetVar("ACTIVECELL_ADDRESS"), loVar.FGetVar("ACTIVEWORKBOOK_NAME"), loVar.FGetVar("CALLER_ADDRESS"), loVar.FGetVar("ENVIRON:HOME")})
        ' Each reply is supplied before the call that prompts for it.
        Dialogs.Answer("OK", "typed")
        ' A plain name is asked for once and remembered, so the second call gets the same value
        ' without a prompt.
        Assert.Equal("typed", loVar.FGetVar("UserVarOnce"))
        Assert.Equal("typed", loVar.FGetVar("UserVarOnce"))
        Dialogs.Answer("OK", "first")
        Dialogs.Answer("OK", "second")
        ' A trailing '?' asks every time, taking the supplied replies in order.
        Assert.Equal({"first", "second"}, {loVar.FGetVar("AskAgain?"), loVar.FGetVar("AskAgain?")})
        Dialogs.Answer("OK", "secret")
        ' A trailing '!' also prompts for the value.
        Assert.Equal("secret", loVar.FGetVar("Password!"))
        Dialogs.Answer("OK", "tail")
        Assert.Equal({"tail", "tail"}, {loVar.FGetVar("VarOnce"), loVar.FGetVar("VarOnce")})
        ' Trace: the welcome, typed, first, second, secret and tail prompts make six dialogs.
        Assert.Equal(6, Dialogs.Seen.Count)
        ' #RESET# clears the remembered values.
        Assert.Equal("#Lista parametrów użytkownika została zresetowana.", loVar.FGetVar("#RESET#"))
        Dialogs.Answer("Cancel")
        ' After the reset, the name is asked for again, and Cancel gives a no-value message.
        Assert.Equal("#Brak wartości dla zmiennej  'UserVarOnce'.", loVar.FGetVar("UserVarOnce"))
    End Sub
End Class
