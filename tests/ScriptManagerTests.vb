''' <summary>Selbeza.ScriptManager rows (mScriptManager), run from PStartScript0 on a script sheet.</summary>
Public Class ScriptManagerTests
    Private Const SM As String = "Selbeza.ScriptManager"

    <Fact>
    Public Sub MessageShowsTheBoxOfItsFormatAndFormat4OnlyBeeps()
        Host.Start()
        ' Formats 1 to 3, a row without Format, and a Format=4 row without Text.
        Dim loBook = Host.RunScript("message.xlsx", 2, {SM, "", "Message", "Format=1;Text=info"}, {SM, "", "Message", "Format=2;Text=warn"},
                                    {SM, "", "Message", "Format=3;Text=stop"}, {SM, "", "Message", "Text=plain"}, {SM, "", "Message", "Format=4"})
        ' After the first dialog, each entry's text from the first "|" is compared. Exactly four
        ' boxes appear, so the Format=4 row shows none.
        Assert.Equal({"|info|Information", "|warn|Warning", "|stop|Error", "|plain|Default"}, Dialogs.Seen.Skip(1).Select(Function(s) s.Substring(s.IndexOf("|"c))))
        Assert.Equal("(!) Wykonanie skryptu zostało tu zatrzymane.", loBook.ActiveSheet.Range("E11").Value)
        ' E15 holds the status of the Format=4 row.
        Assert.Equal("Tylko dźwięk", loBook.ActiveSheet.Range("E15").Value)
    End Sub

    <Fact>
    Public Sub WaitSleepsAndMinusOneSendsEnterToAStopBox()
        Host.Start()
        Dim ldStart = Date.Now
        ' TimeSeconds=1.5 must sleep at least that long. -1 shows a Stop box and sends {ENTER} to
        ' close it.
        Host.RunScript("wait.xlsx", 2, {SM, "", "Wait", "TimeSeconds=1.5"}, {SM, "", "Wait", "TimeSeconds=-1"})
        Assert.True((Date.Now - ldStart).TotalSeconds >= 1.5)
        Assert.Equal("{ENTER}", Host.Excel.SentKeys.Last())
        Assert.Contains(Dialogs.Seen, Function(s) s.Contains("|Stop|"))
    End Sub

    <Fact>
    Public Sub RestartSchedulesTheScriptAgainThroughOnTime()
        Host.Start()
        Dim loBook = Host.RunScript("restart.xlsx", 2, {SM, "", "Restart", "AfterSeconds=30"})
        ' Exactly one OnTime call is expected: its key is the time and its value the macro.
        Dim loScheduled = Host.Excel.Scheduled.Single()
        Assert.Equal("'EvsaNia.xlam'!PStartScript0", loScheduled.Value)
        Assert.Equal("Następne uruchomienie: " & Format(loScheduled.Key, "yyyy-MM-dd HH:mm:ss"), loBook.ActiveSheet.Range("E11").Value)
        ' A window of 25 to 31 seconds leaves room for timing slack around the 30 seconds asked
        ' for.
        Assert.InRange((loScheduled.Key - Date.Now).TotalSeconds, 25, 31)
        loBook.ActiveSheet.Range("E11").Value = ""
        ' Running the due entry reruns the script, and the row writes its next-run status again
        ' into the cleared cell.
        Host.Excel.RunDue(loScheduled.Key)
        Assert.StartsWith("Następne uruchomienie: ", loBook.ActiveSheet.Range("E11").Value)
    End Sub

    <Fact>
    Public Sub StartScriptRunsAnotherScriptOnceForEachListRow()
        Host.Start()
        Dim lsLog = Path.Combine(Host.Home, "list.log")
        ' The second row holds an unknown command, so each run of this book fails there and writes
        ' a line to list.log.
        Dim loOther = Host.MakeScript("other.xlsx", {SM, lsLog, "SetErrorLog"}, {SM, "", "placeholder"})
        loOther.Sheets.Add(After:=loOther.Sheets(1))
        loOther.ActiveSheet.Name = "List"
        loOther.ActiveSheet.Range("A1").Value = "Command"
        loOther.ActiveSheet.Range("A2").Value = "First"
        loOther.ActiveSheet.Range("A3").Value = "Second"
        ' The book is saved and closed, so StartScript opens it from disk.
        loOther.Save()
        loOther.Close()
        Dim lsOther = Path.Combine(Host.Home, "other.xlsx")
        ' The first row runs the other script once. The second runs it once per List row below the
        ' header, putting each value into C12, the command cell of the placeholder row. The third
        ' row proves control came back to the caller.
        Dim loCaller = Host.RunScript("caller.xlsx", 2, {SM, lsOther, "StartScript", "LoopSht=Sheet1"}, {SM, lsOther, "StartScript", "LoopSht=Sheet1;ListSht=List;ParCol1=C12"},
                                      {"Selbeza.ExcelObjects", "", "SetAValue", "Sht=Sheet1;Rng=H1;Value=back"})
        Assert.Equal("back", loCaller.Sheets("Sheet1").Range("H1").Value)
        ' Each log line is cut at its last "| " before the final three characters, which leaves
        ' the command field. The header "Command" never runs as a command.
        Assert.Equal({"| placeholder | ", "| First | ", "| Second | "}, File.ReadAllLines(lsLog).Select(Function(l) l.Substring(l.LastIndexOf("| ", l.Length - 3))))
    End Sub

    <Fact>
    Public Sub SpeakHandsTheTextToTheVoice()
        Host.Start()
        Dim loBook = Host.RunScript("speak.xlsx", 2, {SM, "", "Speak", "Text=Good morning"})
        ' The text reaches the voice unchanged.
        Assert.Equal("Good morning", SAPI.SpVoice.Spoken.Last())
        Assert.Equal(4, loBook.ActiveSheet.Range("E11").Interior.ColorIndex)
    End Sub

    <Fact>
    Public Sub InfoShowsTheHelp()
        Host.Start()
        Host.RunScript("info.xlsx", 2, {SM, "", "Info"})
        ' The help text is shown in a dialog.
        Assert.Contains(Dialogs.Seen, Function(s) s.Contains("Selbeza.ScriptManager obsługuje"))
    End Sub
End Class
