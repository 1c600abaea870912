''' <summary>The script engine's rules (mStartScript), run through cEvsaNia.PStartScript0 on a script sheet.</summary>
Public Class ScriptEngineTests
    ''' <summary>
    ''' Command name in column A of each script-manager row.
    ''' </summary>
    Private Const SM As String = "Selbeza.ScriptManager"

    <Fact>
    Public Sub RowsRunDownToTheFirstEmptyAAndColourTheirStatuses()
        Host.Start()
        ' Script rows start at row 11. Row 12 is a comment, row 14 an unknown command, and row 15
        ' is italicised below.
        Dim loBook = Host.MakeScript("engine.xlsx",
            {SM, "", "Start"},
            {"# only a comment"},
            {SM, "", "Message", "Format=4;Text=hello"},
            {SM, "", "Bogus"},
            {SM, "", "Message", "Format=4;Text=skipped"})
        Dim loSheet = loBook.ActiveSheet
        ' An italic command cell is expected to skip its row: E15 gets "." and the "skipped"
        ' message never appears.
        loSheet.Range("A15").Font.Italic = True
        ' A stale value below the script must be cleared by the run.
        loSheet.Range("E20").Value = "old"
        Rnd(-1) : Randomize(2)
        Host.EvsaNia.PStartScript0("ByUser=1")
        ' The Start row writes a time in minutes, seconds and fraction.
        Assert.Matches("^\d\d:\d\d\.\d+$", loSheet.Range("E11").Value)
        ' Exact colour indexes for rows 11 to 16: 3 falls on the failing row and on the end row
        ' after the last script row.
        Assert.Equal({4, 4, 6, 3, 4, 3}, Enumerable.Range(11, 6).Select(Function(r) CInt(loSheet.Range("E" & r).Interior.ColorIndex)))
        Assert.Equal(".", loSheet.Range("E12").Value)
        Assert.Equal("hello", loSheet.Range("E13").Value)
        Assert.Equal("#1SMC:Nieznane polecenie!", loSheet.Range("E14").Value)
        Assert.Equal(".", loSheet.Range("E15").Value)
        ' The row after the last script row gets a time with a leading space.
        Assert.Matches("^ \d\d:\d\d\.\d+$", loSheet.Range("E16").Value)
        Assert.Null(loSheet.Range("E20").Value)
    End Sub

    <Fact>
    Public Sub EndStopsTheScriptThenSavesWithSaveChangesAndClosesWithAutoClose()
        Host.Start()
        ' The row after EvsaNiaEnd must not run.
        Host.MakeScript("end-row.xlsx", {SM, "", "Start"}, {"EvsaNiaEnd"}, {SM, "", "Message", "Format=4;Text=after"})
        Rnd(-1) : Randomize(2)
        Host.EvsaNia.PStartScript0("ByUser=1;SaveChanges=1;AutoClose=1")
        ' AutoClose=1 closed the book after the run.
        Assert.DoesNotContain("end-row.xlsx", CType(Host.Excel.Workbooks, IEnumerable).Cast(Of Object).Select(Function(b) CStr(b.Name)))
        ' No dialog containing "#0PSS" was shown during the save.
        Assert.DoesNotContain(Dialogs.Seen, Function(s) s.Contains("#0PSS"))
        ' Reopening from disk shows that SaveChanges=1 stored the statuses.
        Dim loSheet = Host.Excel.Workbooks.Open(Path.Combine(Host.Home, "end-row.xlsx")).ActiveSheet
        Assert.NotNull(loSheet.Range("E11").Value)
        Assert.Matches("^ \d\d:\d\d\.\d+$", loSheet.Range("E12").Value)
        ' The Message row after EvsaNiaEnd never ran, so E13 is empty.
        Assert.Null(loSheet.Range("E13").Value)
    End Sub

    <Fact>
    Public Sub SetErrorLogWritesEachFailingRow()
        Host.Start()
        Dim lsLog = Path.Combine(Host.Home, "errors.log")
        ' The SetErrorLog row gives the log path in column B. Of the rows that follow, two fail
        ' and one succeeds.
        Host.RunScript("log.xlsx", 2, {SM, lsLog, "SetErrorLog"}, {SM, "", "Bogus"}, {SM, "", "Message", "Format=4;Text=fine"}, {SM, "", "Nonsense"})
        Dim laLines = File.ReadAllLines(lsLog)
        ' Only the two failing rows are logged, one line each.
        Assert.Equal(2, laLines.Length)
        ' Fields are joined by " | ": status, book, sheet, command, the row's second and third
        ' cells, then a parameter text ending "ByUser=1;".
        Assert.EndsWith(" #1SMC:Nieznane polecenie! | log.xlsx | Sheet1 | Selbeza.ScriptManager |  | Bogus | ByUser=1;", laLines(0))
        Assert.Contains("| Nonsense |", laLines(1))
    End Sub

    <Fact>
    Public Sub VariablesAreAskedOnceAndFilledIn()
        Host.Start()
        Dialogs.Answer("OK", "Ann")
        ' The variable appears in two letter cases and also in column B.
        Dim loBook = Host.RunScript("vars.xlsx", 2, {SM, "", "Message", "Format=4;Text={{WhoEngine}} and {{whoengine}}"}, {SM, "{{WhoEngine}}", "Message", "Format=4;Text={{ACTIVESHEET_NAME}}"})
        Assert.Equal("Ann and Ann", loBook.ActiveSheet.Range("E11").Value)
        Assert.Equal("Sheet1", loBook.ActiveSheet.Range("E12").Value)
        ' It is asked only once: one answer serves both case forms and the next row.
        Assert.Single(Dialogs.Seen, Function(s) s.Contains("WhoEngine"))
    End Sub

    <Fact>
    Public Sub SilentSwitchesScreenUpdating()
        Host.Start()
        Host.RunScript("silent.xlsx", 2, {SM, "", "Message", "Silent=1;Format=4;Text=quiet"})
        ' Silent=1 leaves screen updating off after the run.
        Assert.False(Host.Excel.ScreenUpdating)
        Host.RunScript("loud.xlsx", 2, {SM, "", "Message", "Silent=1;Format=4;Text=quiet"}, {SM, "", "Message", "Silent=0;Format=4;Text=loud"})
        ' A later Silent=0 row turns it back on.
        Assert.True(Host.Excel.ScreenUpdating)
    End Sub

    <Fact>
    Public Sub EvsaNiaWorksheetRunsThatSheet()
        Host.Start()
        Dim loBook = Host.MakeScript("other-sheet.xlsx", {SM, "", "Message", "Format=4;Text=ran"})
        loBook.ActiveSheet.Name = "Job"
        loBook.Sheets.Add()
        ' The run targets the sheet named in EvsaNiaWorksheet, not the newly added active sheet.
        Host.EvsaNia.PStartScript0("EvsaNiaWorksheet=[other-sheet.xlsx]Job")
        Assert.Equal("ran", loBook.Sheets("Job").Range("E11").Value)
    End Sub

    <Fact>
    Public Sub DemoSkipsTheRowItDrawsAndMarksIt()
        Host.Start()
        ' The second argument is 2125 here instead of 2. The test expects row 12 to be replaced by
        ' the demo note with P=1/100 instead of running.
        Dim loBook = Host.RunScript("demo.xlsx", 2125, {SM, "", "Message", "Format=4;Text=one"}, {SM, "", "Message", "Format=4;Text=two"}, {SM, "", "Message", "Format=4;Text=three"})
        Assert.Equal({"one", "#DEMO version Of EvsaNia (P=1/100)", "three"}, Enumerable.Range(11, 3).Select(Function(r) loBook.ActiveSheet.Range("E" & r).Value))
        ' The demo row gets colour index 3, as the failing rows do.
        Assert.Equal(3, loBook.ActiveSheet.Range("E12").Interior.ColorIndex)
    End Sub
End Class
