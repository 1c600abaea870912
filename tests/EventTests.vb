''' <summary>Excel's events, raised by the Excel stand-in, reach the handlers in nEvents.</summary>
Public Class EventTests
    <Fact>
    Public Sub DoubleClickOnAnAfqlCellShowsItsQuery()
        Host.Start()
        Dim loSheet = Host.OpenBook("afql.xlsx").ActiveSheet
        loSheet.Range("B2").Formula = "=AFnAFQL(""SELECT 1"")"
        ' A formula cell shows its query in a dialog, which Dialogs notes in Seen.
        Host.Excel.DoubleClick(loSheet.Range("B2"))
        Assert.Contains(Dialogs.Seen, Function(s) s.Contains("=AFnAFQL(""SELECT 1"")"))
        loSheet.Range("B3").Select()
        ' B3 holds no formula, so the count taken here must not grow by the second double-click.
        Dim liSeen = Dialogs.Seen.Count
        Host.Excel.DoubleClick(loSheet.Range("B3"))
        Assert.Equal(liSeen, Dialogs.Seen.Count)
    End Sub

    <Fact>
    Public Sub NewWorkbookFromATemplateTurnsItsArrayMarksIntoFormulas()
        Host.Start()
        ' OpenBook takes address and value in pairs; the book is closed so that it is only a file
        ' when Add uses it as a template.
        Host.OpenBook("template.xlsx", "A1", "{=}SUM(1;2)", "G1", "{=}SUM(3;4)").Close()
        Dim loBook = Host.Excel.Workbooks.Add(Path.Combine(Host.Home, "template.xlsx"))
        ' The mark in A1 becomes an array formula with ";" turned to ",", while the same mark in
        ' G1 must stay as it is.
        Assert.Equal("=SUM(1,2)", loBook.ActiveSheet.Range("A1").Formula)
        Assert.Equal("{=}SUM(3;4)", loBook.ActiveSheet.Range("G1").Formula)
    End Sub

    <Fact>
    Public Sub SheetActivateKeepsCalculationManualWhileAlwaysManual()
        Host.Start()
        Dim loBook = Host.OpenBook("manual.xlsx")
        loBook.Sheets.Add()
        ' Automatic is set first, so only the handler can bring back manual; the variable is reset
        ' before the assert so later tests start with it off.
        Host.Excel.Calculation = Microsoft.Office.Interop.Excel.XlCalculation.xlCalculationAutomatic
        Host.SetVariable("psAlwaysManual", "1")
        loBook.Sheets(2).Activate()
        Host.SetVariable("psAlwaysManual", "0")
        Assert.Equal(Microsoft.Office.Interop.Excel.XlCalculation.xlCalculationManual, Host.Excel.Calculation)
    End Sub

    <Fact>
    Public Sub HelpFormLinksAndInputBoxKeys()
        Host.Start()
        Dim loSheet = Host.OpenBook("links.xlsx").ActiveSheet
        loSheet.Range("B2").Formula = "=GETDATAAFQL(""SELECT 2"")"
        loSheet.Range("B2").Select()
        Dialogs.Answer("lWww")
        Host.Excel.DoubleClick(loSheet.Range("B2"))
        Assert.Equal("http://vendor.example/script" & vbLf, Eventually.FileText(Path.Combine(Host.Home, "xdg-open.log")))
        ' Each answer is queued before FGetVar opens its input box: Enter keeps the typed
        ' "pressed", while Esc drops "dropped" and the variable is given a value starting with
        ' "#".
        Dialogs.Answer("{Enter}", "pressed")
        Assert.Equal("pressed", Host.EvsaNia.FGetVar("EnterVar"))
        Dialogs.Answer("{Esc}", "dropped")
        Assert.StartsWith("#", Host.EvsaNia.FGetVar("Hidden!"))
        ' "|*" shows that the input box for Hidden! masked its text.
        Assert.EndsWith("Hidden!|*", Dialogs.Seen.Last())
    End Sub


    ''' <summary>A cloud-query workbook on the table: its data sheet (connection, table, the three fields over "(?)" in row 10) and the pivot table on it.</summary>
    Private Shared Function CloudQueryPivot(lsConnection As String, lsTable As String, lsField1 As String, lsField2 As String, lsField3 As String) As Object
        ' The header row 10 with one placeholder row below makes A10's CurrentRegion A10:C11 when
        ' it is named PivotSource.
        Dim loBook = Host.OpenBook("AFINCLOUDQUERY_" & lsTable & ".xlsx", "A10", lsField1, "B10", lsField2, "C10", lsField3, "A11", "(?)", "B11", "(?)", "C11", "(?)")
        loBook.ActiveSheet.Name = "ACQ_DataSheet"
        loBook.ActiveSheet.Range("A2").Value = lsConnection
        loBook.ActiveSheet.Range("A3").Value = lsTable
        loBook.ActiveSheet.Range("A10").CurrentRegion.Name = "PivotSource"
        loBook.Sheets.Add().Name = "ACQ_PivotTable"
        ' 1 is xlDatabase, a source range in the workbook.
        Return loBook.PivotCaches.Create(1, "PivotSource").CreatePivotTable("A3", "ACQ_PivotTable")
    End Function

    <Fact>
    Public Sub CloudQuerySheetUpdatesFromThePivotUpdateEventAndFromItsStart()
        Host.Start()
        Dim lsConnection = Database.Make("cloud.db")
        Dim loPivot = CloudQueryPivot(lsConnection, "sales", "region", "amount", "day")
        Dim loPivotSheet = loPivot.Parent, loBook = loPivotSheet.Parent, loData = loBook.Sheets("ACQ_DataSheet")
        ' 1 is xlRowField; -4157 is xlSum.
        loPivot.PivotFields("region").Orientation = 1
        loPivot.AddDataField(loPivot.PivotFields("amount"), "Sum of amount", -4157)
        ' Yes answers the Continue? question that RefreshTable raises before the data is fetched
        ' again.
        Dialogs.Answer("Yes")
        loPivot.RefreshTable()
        Assert.Equal("EvsaNia - SelbezaCloudQuery|I have to refresh data..." & vbCr & vbCr & "Continue?|Question", Dialogs.Seen.Last())
        ' Cells are read as text; the day column with no value shows "(?)".
        Assert.Equal({"North", "10.5", "(?)", "South", "20"}, Host.Cells(loData, "A11", "B11", "C11", "A12", "B12"))
        Database.Query(lsConnection, "INSERT INTO sales VALUES ('North', 1, NULL)")
        ' After a new row for North, starting the script again must refresh the data: North
        ' becomes 10.5 + 1 = 11.5 on both sheets, and PivotSource is widened to row 13 while it
        ' stays on the data sheet.
        Host.EvsaNia.PStartScript0("ByUser=1")
        Dim loSource = loBook.Names("PivotSource").RefersToRange
        Assert.Equal({"11.5", "11.5", "ACQ_DataSheet", "$A$10:$C$13"}, {Host.Cells(loData, "B11")(0), Host.Cells(loPivotSheet, "B4")(0), loSource.Worksheet.Name, loSource.Address})
    End Sub

    <Fact>
    Public Sub CloudQueryAveragesAColumnWithASpaceAndTakesAMaximum()
        Host.Start()
        Dim lsConnection = Database.Make("stock.db")
        ' The quoted column name has a space, which the query built for it must keep quoted.
        Database.Query(lsConnection, "CREATE TABLE stock (item TEXT, ""unit price"" REAL, qty INTEGER)")
        Database.Query(lsConnection, "INSERT INTO stock VALUES ('a', 2, 1), ('a', 4, 5), ('b', 10, 3)")
        Dim loPivot = CloudQueryPivot(lsConnection, "stock", "item", "unit price", "qty")
        loPivot.PivotFields("item").Orientation = 1
        ' -4106 is xlAverage and -4136 is xlMax.
        loPivot.AddDataField(loPivot.PivotFields("unit price"), "Average of unit price", -4106)
        loPivot.AddDataField(loPivot.PivotFields("qty"), "Max of qty", -4136)
        Dialogs.Answer("Yes")
        loPivot.RefreshTable()
        ' Item a has prices 2 and 4 and quantities 1 and 5, so its average is 3 and its maximum 5;
        ' b has a single row, 10 and 3.
        Assert.Equal({"item", "unit price", "qty", "a", "3", "5", "b", "10", "3"}, Host.Cells(loPivot.Parent.Parent.Sheets("ACQ_DataSheet"), "A10", "B10", "C10", "A11", "B11", "C11", "A12", "B12", "C12"))
    End Sub
End Class
