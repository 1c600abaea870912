''' <summary>Selbeza.Shell rows and FGetFromShell (mShell), Selbeza.Outlook and Selbeza.Word rows and the Word functions (mOutlook, mWord).</summary>
Public Class ShellOfficeTests
    ''' <summary>
    ''' Builds a minimal .docx holding only word/document.xml: two paragraphs, the second split over
    ''' two runs with a preserved space, and a 2×2 table a, b, c, d.
    ''' </summary>
    Private Shared Function Docx(lsName As String) As String
        Dim lsFile = Path.Combine(Host.Home, lsName)
        Using loZip = IO.Compression.ZipFile.Open(lsFile, IO.Compression.ZipArchiveMode.Create), loWriter As New StreamWriter(loZip.CreateEntry("word/document.xml").Open())
            loWriter.Write("<w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body>" &
                           "<w:p><w:r><w:t>First line</w:t></w:r></w:p><w:p><w:r><w:t xml:space=""preserve"">Second </w:t></w:r><w:r><w:t>line</w:t></w:r></w:p>" &
                           "<w:tbl><w:tr><w:tc><w:p><w:r><w:t>a</w:t></w:r></w:p></w:tc><w:tc><w:p><w:r><w:t>b</w:t></w:r></w:p></w:tc></w:tr>" &
                           "<w:tr><w:tc><w:p><w:r><w:t>c</w:t></w:r></w:p></w:tc><w:tc><w:p><w:r><w:t>d</w:t></w:r></w:p></w:tc></w:tr></w:tbl></w:body></w:document>")
        End Using
        Return lsFile
    End Function

    <Fact>
    Public Sub ShellRowsRunEachMode()
        Host.Start()
        Dim lsOut = Path.Combine(Host.Home, "shell")
        ' Rows: the default mode, Mode=2, NoCmd=1 running sh -c directly, an undefined Mode=7, and
        ' a command printing 200000 lines under Mode=2.
        Dim loBook = Host.RunScript("shell.xlsx", 2, {"Selbeza.Shell", "", "echo one > " & lsOut & "1.txt"}, {"Selbeza.Shell", "", "echo two > " & lsOut & "2.txt", "Mode=2"},
                                    {"Selbeza.Shell", "", "sh -c 'echo three > " & lsOut & "3.txt'", "NoCmd=1"}, {"Selbeza.Shell", "", "echo x", "Mode=7"}, {"Selbeza.Shell", "", "seq 1 200000", "Mode=2"})
        ' echo ends each file with a line feed.
        Assert.Equal("one" & vbLf, File.ReadAllText(lsOut & "1.txt"))
        Assert.Equal("two" & vbLf, File.ReadAllText(lsOut & "2.txt"))
        Assert.Equal("three" & vbLf, File.ReadAllText(lsOut & "3.txt"))
        ' E14 belongs to the Mode=7 row.
        Assert.Equal("#Tryb nieokreślony", loBook.ActiveSheet.Range("E14").Value)
        ' The long output must finish without an error status.
        Assert.DoesNotContain("#", CStr(loBook.ActiveSheet.Range("E15").Value))
    End Sub

    <Fact>
    Public Sub GetFromShellGivesTheOutputLinesAndRefusesUnsafeCommands()
        Host.Start()
        Assert.Equal("hello world", Host.EvsaNia.FGetFromShell("echo hello world"))
        ' A command with no output gives "".
        Assert.Equal("", Host.EvsaNia.FGetFromShell("true"))
        Assert.Equal("Niebezpieczne komendy Shella są zablokowane.", Host.EvsaNia.FGetFromShell("format c:"))
    End Sub

    <Fact>
    Public Sub OutlookAndWordSendWriteTheMailIntoTheOutbox()
        Host.Start()
        Dim lsAttachment = Path.Combine(Host.Home, "a.txt")
        File.WriteAllText(lsAttachment, "x")
        ' Answers are queued in the order the dialogs ask for them.
        Dialogs.Answer("No")
        Dialogs.Answer("Yes")
        Host.RunScript("mail.xlsx", 2, {"Selbeza.Outlook", "Body one", "Send", "To=a@b.example;Cc=c@d.example;Subject=Hi;Attachment=" & lsAttachment},
                       {"Selbeza.Word", "Body two", "Send", "To=e@f.example;Title=Report"}, {"Selbeza.Outlook", "Info"}, {"Selbeza.Word", "Info"})
        ' Sorting the Outbox files by name gives the Outlook mail first, then the Word mail.
        Dim laMails = Directory.GetFiles(Path.Combine(Host.Home, "Outbox")).OrderBy(Function(f) f).Select(AddressOf File.ReadAllText).ToList()
        ' Headers end in CRLF, the attachment goes in an X-Attachment header, and a blank line
        ' separates the headers from the body.
        Assert.Equal("To: a@b.example" & vbCrLf & "Cc: c@d.example" & vbCrLf & "Subject: Hi" & vbCrLf & "X-Attachment: " & lsAttachment & vbCrLf & vbCrLf & "Body one", laMails(0))
        ' The Word row has no Cc, so the Cc header stays empty, and Title becomes the Subject.
        Assert.StartsWith("To: e@f.example" & vbCrLf & "Cc: " & vbCrLf & "Subject: Report", laMails(1))
        ' The second word after the first "|" of each later dialog is the command name, with
        ' Outlook spelt "SelbeZa" as expected.
        Assert.Equal({"SelbeZa.Outlook", "Selbeza.Word"}, Dialogs.Seen.Skip(1).Select(Function(s) s.Split("|"c)(1).Split(" "c)(1)))
        ' The help page is opened in the background, so the log is awaited.
        Assert.Equal("http://help.example/scripting" & vbLf, Eventually.FileText(Path.Combine(Host.Home, "xdg-open.log")))
    End Sub

    <Fact>
    Public Sub WordFunctionsReadTheDocument()
        Host.Start()
        Dim lsDoc = Docx("doc.docx")
        ' The text starts with a line feed, and every paragraph and table cell follows on its own
        ' line.
        Assert.Equal(vbLf & "First line" & vbLf & "Second line" & vbLf & "a" & vbLf & "b" & vbLf & "c" & vbLf & "d", Host.EvsaNia.FGetWordText(lsDoc))
        Dim laTable = Host.EvsaNia.FGetWordTable(lsDoc, 1)
        Assert.Equal({"a", "b", "c", "d"}, {laTable(0, 0), laTable(0, 1), laTable(1, 0), laTable(1, 1)})
        ' With row and column both 2, the function returns the single cell "d".
        Assert.Equal("d", Host.EvsaNia.FGetWordTable(lsDoc, 1, 2, 2))
        ' The "^\n" pattern is expected to drop the leading line feed.
        Assert.StartsWith("First line" & vbLf & "Second line" & vbLf, Host.EvsaNia.FGetDataText(lsDoc, "^\n", "", "", ""))
    End Sub
End Class
