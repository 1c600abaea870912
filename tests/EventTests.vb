''' <summary>Excel's events, raised by the Excel stand-in, reach the handlers in nEvents.</summary>
Public Class EventTests
    <Fact>
    Public Sub DoubleClickOnAnAfqlCellShowsItsQuery()
        Host.Start()
        Dim loSheet = Host.OpenBook("afql.xlsx").ActiveSheet
        loSheet.Range("B2").Formula = "=AFnAFQL(""SELECT 1"")"
        loSheet.Range("B2").Select()
        Host.Excel.DoubleClick(loSheet.Range("B2"))
        Assert.Contains(Dialogs.Seen, Function(s) s.Contains("=AFnAFQL(""SELECT 1"")"))
        loSheet.Range("B3").Select()
        Dim liSeen = Dialogs.Seen.Count
        Host.Excel.DoubleClick(loSheet.Range("B3"))
        Assert.Equal(liSeen, Dialogs.Seen.Count)
    End Sub

    <Fact>
    Public Sub NewWorkbookFromATemplateTurnsItsArrayMarksIntoFormulas()
        Host.Start()
        Host.OpenBook("template.xlsx", "A1", "{=}SUM(1;2)", "G1", "{=}SUM(3;4)").Close()
        Dim loBook = Host.Excel.Workbooks.Add(Path.Combine(Host.Home, "template.xlsx"))
        Assert.Equal("=SUM(1,2)", loBook.ActiveSheet.Range("A1").Formula)
        Assert.Equal("{=}SUM(3;4)", loBook.ActiveSheet.Range("G1").Formula)
    End Sub

    <Fact>
    Public Sub SheetActivateKeepsCalculationManualWhileAlwaysManual()
        Host.Start()
        Dim loBook = Host.OpenBook("manual.xlsx")
        loBook.Sheets.Add()
        Host.Excel.Calculation = Microsoft.Office.Interop.Excel.XlCalculation.xlCalculationAutomatic
        Host.SetVariable("psAlwaysManual", "1")
        loBook.Sheets(2).Activate()
        Host.SetVariable("psAlwaysManual", "0")
        Assert.Equal(Microsoft.Office.Interop.Excel.XlCalculation.xlCalculationManual, Host.Excel.Calculation)
    End Sub

    <Fact>
    Public Sub HelpFormLinksAndInputBoxKeys()
        Host.Start()
        Host.OpenBook("template.xlsx").Close()
        Dim loSheet = Host.OpenBook("links.xlsx").ActiveSheet
        loSheet.Range("B2").Formula = "=GETDATAAFQL(""SELECT 2"")"
        loSheet.Range("B2").Select()
        Dialogs.Answer("lWww")
        Host.Excel.DoubleClick(loSheet.Range("B2"))
        Assert.Equal("http://vendor.example/script" & vbLf, Eventually.FileText(Path.Combine(Host.Home, "xdg-open.log")))
        Dialogs.Answer("lBasicTemplate")
        Dialogs.Answer("OK", Path.Combine(Host.Home, "template.xlsx"))
        Host.Excel.DoubleClick(loSheet.Range("B2"))
        Assert.Equal("template.xlsx", Host.Excel.ActiveWorkbook.Name)
        Dialogs.Answer("{Enter}", "pressed")
        Assert.Equal("pressed", Host.EvsaNia.FGetVar("EnterVar"))
        Dialogs.Answer("{Esc}", "dropped")
        Assert.StartsWith("#", Host.EvsaNia.FGetVar("Hidden!"))
        Assert.EndsWith("Hidden!|*", Dialogs.Seen.Last())
    End Sub
End Class
