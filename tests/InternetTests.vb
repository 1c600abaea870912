''' <summary>Selbeza.Internet / WebService rows (mInternet) and Selbeza.InternetExplorer rows (mInternetExplorer), against the test's loopback servers.</summary>
Public Class InternetTests
    Private Const NET As String = "Selbeza.Internet"
    Private Const IE As String = "Selbeza.InternetExplorer"
    ''' <summary>
    ''' Two tables. The second has two rows, so TableNo=2 must pick it and paste "two" and "2" above
    ''' "three".
    ''' </summary>
    Private Const Page As String = "<html><body><p>Intro</p><table><tr><td>one</td><td>1</td></tr></table><table><tr><td>two</td><td>2</td></tr><tr><td>three</td><td>3</td></tr></table></body></html>"

    ''' <summary>
    ''' Reads the opener's log in Home through Eventually.FileText, handing it lsUntil. Callers pass
    ''' text expected in the last logged line.
    ''' </summary>
    Private Shared Function Opened(Optional lsUntil As String = "") As String
        Return Eventually.FileText(Path.Combine(Host.Home, "xdg-open.log"), lsUntil)
    End Function

    <Fact>
    Public Sub OpenAndPageCopyPasteHandTheAddressToTheOpener()
        Host.Start()
        ' A tab separates the two words, so pasting to Copy!B2 spreads them over B2 and C2.
        Windows.Forms.Clipboard.SetText("copied" & vbTab & "page") ' what the user's keys copy from the page
        ' The second row uses the library name AF.Internet, which must act like Selbeza.Internet.
        Dim loBook = Host.RunScript("open.xlsx", 2, {NET, "http://site.example/a?b=1", "Open", "Wait=10;SendKeys=a"}, {"AF.Internet", "http://site.example/page", "PageCopyPaste", "PasteTo=Copy!B2"})
        ' Each opened address is logged on its own line, in row order.
        Assert.Equal("http://site.example/a?b=1" & vbLf & "http://site.example/page" & vbLf, Opened("page"))
        Assert.Equal({"copied", "page"}, Host.Cells(loBook.Sheets("Copy"), "B2", "C2"))
        ' The Copy sheet must sit at index 2, directly after the first sheet.
        Assert.Equal(1, loBook.Sheets("Copy").Index - 1)
        Assert.Equal({4, 4}, {loBook.Sheets("Sheet1").Range("E11").Interior.ColorIndex, loBook.Sheets("Sheet1").Range("E12").Interior.ColorIndex})
    End Sub

    <Fact>
    Public Sub DownloadGetTableAndSaveHtml()
        Host.Start()
        Using loServer As New WebServer()
            loServer.Pages("/page") = Page
            Dim lsFile = Path.Combine(Host.Home, "got.html"), lsSaved = Path.Combine(Host.Home, "saved.html")
            ' The four rows fill rows 11 to 14. The fourth is the unknown command Juggle.
            Dim loBook = Host.RunScript("net.xlsx", 2, {NET, loServer.Url & "page", "Download", "LocalFile=" & lsFile}, {"Selbeza.WebService", loServer.Url & "page", "Get Table", "TableNo=2;PasteTo=Web!B2"},
                                        {NET, loServer.Url & "page", "SaveHtml", "SaveAs=" & lsSaved}, {NET, loServer.Url & "page", "Juggle"})
            Assert.Equal(Page, File.ReadAllText(lsFile))
            ' C2 goes through CStr because the pasted "2" may come back as a number.
            Assert.Equal({"two", "2", "three"}, {loBook.Sheets("Web").Range("B2").Value, CStr(loBook.Sheets("Web").Range("C2").Value), loBook.Sheets("Web").Range("B3").Value})
            Assert.Contains("<td>three</td>", File.ReadAllText(lsSaved))
            ' The unknown command's status in E14 is expected to be just ".".
            Assert.Equal(".", loBook.Sheets("Sheet1").Range("E14").Value)
        End Using
    End Sub

    <Fact>
    Public Sub UploadRunsTheFtpScriptThroughCmdAndFtp()
        Host.Start()
        Using loFtp As New FtpServer(2)
            Dim lsFile = Path.Combine(Host.Home, "report.txt"), lsDocuments = Path.Combine(Host.Home, "My Documents")
            File.WriteAllText(lsFile, "quarter")
            Directory.CreateDirectory(lsDocuments)
            ' The documents folder is redirected to an empty folder in Home. The check below then
            ' proves the upload leaves no file behind there.
            Host.SetVariable("psEvsaNiaDocumentsFolder", lsDocuments)
            ' The Ftp parameter gives host and port separated by a space.
            Host.RunScript("upload.xlsx", 2, {NET, lsFile, "Upload", "Ftp=localhost " & loFtp.Port & ";Uid=u;Pwd=p;Folder=up"})
            Assert.Equal("quarter", File.ReadAllText(Path.Combine(loFtp.Root, "up", "report.txt")))
            Assert.Empty(Directory.GetFiles(lsDocuments))
        End Using
    End Sub

    <Fact>
    Public Sub PutValuePostsToTheServiceThatTheIniNames()
        Host.Start()
        Using loServer As New WebServer()
            loServer.Pages("/put") = "stored"
            ' The ini file in Home\EvsaNia names the service address that PutValue posts to.
            File.WriteAllText(Path.Combine(Host.Home, "EvsaNia", "EvsaNia.ini"), "WebServiceUrl=" & loServer.Url & "put" & vbCrLf)
            Dim lsFile = Path.Combine(Host.Home, "value.txt")
            ' The value is written as UTF-16 and must be read as such.
            File.WriteAllText(lsFile, "4&2=ż", Text.Encoding.Unicode)
            Dim loBook = Host.RunScript("put.xlsx", 2, {NET, lsFile, "PutValue", "key=k1"})
            ' The posted body is form-encoded UTF-8. For example, "&" becomes %26, "=" becomes
            ' %3D, and "ż" becomes the two bytes %C5%BC.
            Assert.Equal("POST /put key=k1&val=4%262%3D%C5%BC", loServer.Requests.Single())
            ' The service's reply "stored" is shown in a dialog between the markers |> and <|.
            Assert.Contains(Dialogs.Seen, Function(s) s.Contains("|>stored<|"))
            Assert.Equal("{Enter}", Host.Excel.SentKeys.Last())
        End Using
    End Sub

    <Fact>
    Public Sub InfoBoxesAnswerNoAndYesGoesToTheSite()
        Host.Start()
        ' The answers are queued in the order the two info boxes appear. Only the first box gets
        ' Yes, so the log must hold exactly one address.
        Dialogs.Answer("Yes")
        Dialogs.Answer("No")
        Dim loBook = Host.RunScript("net-info.xlsx", 2, {NET, "Info"}, {IE, "Info"})
        Assert.Equal("http://product-help.example/" & vbLf, Opened())
        ' Count - 1 = 2 means three entries were recorded in Dialogs.Seen.
        Assert.Equal(2, Dialogs.Seen.Count - 1)
    End Sub

    <Fact>
    Public Sub PublicationWritesTheMirrorAndItsFormsAndUploadsTheHtm()
        Host.Start()
        Using loFtp As New FtpServer()
            ' B1 holds a formula whose value is 3, the length of "AFN".
            Dim loBook = Host.OpenBook("budget.xlsx", "B1", "=LEN(""AFN"")")
            Dim loProperties = loBook.Worksheets.Add()
            loProperties.Name = "#afproperties#"
            ' Five key/value pairs are stored flat in one array.
            Dim laProperties = {"FormatList", "PDF ODS HTM FTP", "FtpServer", "localhost:" & loFtp.Port, "FtpUid", "u", "FtpPwd", "p", "FtpFolder", "up"}
            For liRow = 1 To 5
                ' For row liRow, elements 2*liRow-2 and 2*liRow-1 form the pair. For example, row
                ' 2 takes elements 2 and 3, "FtpServer" and "localhost:" plus the port. The key
                ' gets the afpPublication prefix.
                loProperties.Range("A" & liRow).Value = "afpPublication" & laProperties(2 * liRow - 2)
                loProperties.Range("B" & liRow).Value = laProperties(2 * liRow - 1)
            Next
            ' Yes is queued to answer the publication prompt.
            Dialogs.Answer("Yes")
            Host.EvsaNia.PPublication()
            Assert.Contains("budget_mirror.htm", Dialogs.Seen.Last())
            Dim loMirror = Host.Excel.Workbooks.Open(Path.Combine(Host.Home, "budget_mirror.xlsx"))
            ' The mirror has a single sheet, and B1 holds the value 3 instead of the formula. The
            ' next check proves the source formula is kept.
            Assert.Equal({"1", "3"}, {CStr(loMirror.Sheets.Count), loMirror.Sheets(1).Range("B1").Formula})
            Assert.Equal("=LEN(""AFN"")", Host.Excel.Workbooks("budget.xlsx").Sheets("Sheet1").Range("B1").Formula)
            ' FormatList asks for PDF and ODS files next to the mirror, and for an HTM file sent
            ' by FTP into the folder up.
            Assert.True(File.Exists(Path.Combine(Host.Home, "budget_mirror.pdf")) And File.Exists(Path.Combine(Host.Home, "budget_mirror.ods")))
            Assert.Contains("3", File.ReadAllText(Path.Combine(loFtp.Root, "up", "budget_mirror.htm")))
            ' The second run starts while budget_mirror.xlsx is still open and must refuse with a
            ' message naming it.
            Host.Excel.Workbooks("budget.xlsx").Activate()
            Dialogs.Answer("Yes")
            Host.EvsaNia.PPublication()
            Assert.Contains("Ten otwarty skoroszyt uniemożliwia działanie publikacji: budget_mirror.xlsx", Dialogs.Seen.Last())
            ' ScreenUpdating and DisplayAlerts must both be on again after the refused run.
            Assert.Equal({True, True}, {Host.Excel.ScreenUpdating, Host.Excel.DisplayAlerts})
            ' The third run gets Yes then No and must end with the message asserted below. Both
            ' settings must again be restored.
            Dialogs.Answer("Yes")
            Dialogs.Answer("No")
            Host.EvsaNia.PPublication()
            Assert.Contains("sam jest już publikacją", Dialogs.Seen.Last())
            Assert.Equal({True, True}, {Host.Excel.ScreenUpdating, Host.Excel.DisplayAlerts})
        End Using
    End Sub

    <Fact>
    Public Sub InternetExplorerRowsFillAndSubmitTheFormAndReadThePage()
        Host.Start()
        Using loServer As New WebServer()
            ' Two text inputs q and r and a submit input go=Go are followed by two tables. The
            ' second table has a single cell.
            loServer.Pages("/form") = "<html><body><form action=""/send"" method=""post""><input name=""q""><input name=""r""><input type=""submit"" name=""go"" value=""Go""></form><table><tr><td>one</td><td>1</td></tr></table><table><tr><td>two</td></tr></table></body></html>"
            Dim lsUrl = loServer.Url & "form", lsFirst = Path.Combine(Host.Home, "first.html"), lsSaved = Path.Combine(Host.Home, "saved.html")
            ' The eight rows fill rows 11 to 18. Only the last has the malformed target Bad!1A.
            Dim loBook = Host.RunScript("ie.xlsx", 2, {IE, lsUrl, "Open", "LeaveOpen=1"}, {IE, lsUrl, "Open", "UseExisting=1"},
                                        {IE, lsUrl, "InputData", "Input1.Text=abc;Input1.Pos=1;Input2.Text=d e;Input2.Pos=2;Submit1.Pos=3;SaveAs=" & lsFirst},
                                        {IE, lsUrl, "InputData", "TestMode=1"}, {IE, lsUrl, "GetElement", "TagName=table;ElementNo=2;PasteTo=Element!A1"},
                                        {IE, lsUrl, "SaveHtml", "SaveAs=" & lsSaved}, {IE, lsUrl, "GetCopied", "PasteTo=Copied!A1"}, {IE, lsUrl, "GetCopied", "PasteTo=Bad!1A"})
            ' Rows 11 to 17 must have no status starting with "#", while E18 must start with
            ' "#0:".
            Assert.DoesNotContain(Host.Cells(loBook.Sheets("Sheet1"), "E11", "E12", "E13", "E14", "E15", "E16", "E17"), Function(s) s.StartsWith("#"))
            ' The Pos values map Input1 to q, Input2 to r and Submit1 to the third input, go.
            ' Spaces in posted values arrive as %20.
            Assert.Contains("POST /send q=abc&r=d%20e&go=Go", loServer.Requests)
            Assert.Contains("<input name=""q"">", File.ReadAllText(lsFirst))
            ' TestMode=1 lists the form's nodes on an HtmlNodeList sheet in the last workbook
            ' opened. Row 4 describes the third node, the submit input.
            Dim loList = Host.Excel.Workbooks(Host.Excel.Workbooks.Count).Sheets("HtmlNodeList")
            Assert.Equal({"3", "INPUT", "go", "Go"}, Host.Cells(loList, "A4", "B4", "C4", "F4"))
            ' ElementNo=2 with TagName=table selects the second table. Its HTML, with a tbody
            ' added, appears in exactly one dialog.
            Assert.Equal("EvsaNia|<table><tbody><tr><td>two</td></tr></tbody></table>|Default", Assert.Single(Dialogs.Seen, Function(s) s.Contains("<table>")))
            Assert.Equal({"two", ""}, Host.Cells(loBook.Sheets("Element"), "A1", "B1"))
            ' The saved HTML starts at the body element rather than at a document header.
            Assert.StartsWith("<body><form", File.ReadAllText(lsSaved))
            Assert.Equal({"one", "1"}, Host.Cells(loBook.Sheets("Copied"), "A1", "B1"))
            Assert.StartsWith("#0:", loBook.Sheets("Sheet1").Range("E18").Value)
        End Using
    End Sub

    <Fact>
    Public Sub InternetExplorerTestLoadsTheTwoSamplePagesThroughTheProxy()
        Host.Start()
        ' The server is created with True and serves the two sample pages under their path.
        Using loProxy As New WebServer(True)
            loProxy.Pages("/samples/Data/ODBC/SalesInHTML/Region.htm") = "<html><body>regions</body></html>"
            loProxy.Pages("/samples/Data/ODBC/SalesInHTML/Towar.htm") = "<html><body>goods</body></html>"
            Host.RunScript("ie-test.xlsx", 2, {IE, "", "Test"})
            ' Exactly two requests, one per sample page. The last dialog shows the second page's
            ' text.
            Assert.Equal(2, loProxy.Requests.Count)
            Assert.Equal("EvsaNia|goods|Default", Dialogs.Seen.Last())
        End Using
    End Sub
End Class
