''' <summary>Selbeza.ExcelObjects / Selbeza.Excel rows (mExcelObjects), and FGetExcelValue, on workbooks that the test made.</summary>
Public Class ExcelObjectsTests
    ''' <summary>
    ''' Library name written in the first column of each script row in this class, so every row
    ''' addresses the same library.
    ''' </summary>
    Private Const EO As String = "Selbeza.ExcelObjects"

    ''' <summary>
    ''' Each script row reports its outcome in column E of Sheet1. MakeScript writes the first row
    ''' at row 11, so row 11 holds the first command's status, row 12 the second's, and so on.
    ''' </summary>
    Private Shared Function Status(loBook As Object, liRow As Integer) As Object
        Return loBook.Sheets("Sheet1").Range("E" & liRow).Value
    End Function

    <Fact>
    Public Sub WorkbookCommandsCreateOpenSaveAndClose()
        Host.Start()
        Dim lsBooks = Path.Combine(Host.Home, "books")
        Directory.CreateDirectory(lsBooks)
        ' These eight rows land in rows 11 to 18. The eighth row gives CreateAndSaveAs no Path,
        ' and its status at row 18 is expected to be an error.
        Dim loBook = Host.RunScript("wbk.xlsx", 2,
            {EO, "made.xlsx", "CreateAndSaveAs", "Path=" & lsBooks},
            {EO, "made.xlsx", "SetAValue", "Sht=Sheet1;Rng=B2;Value=42"},
            {EO, "made.xlsx", "SaveAWorkbookAs", "FileName=" & lsBooks & "\copy.csv"},
            {"Selbeza.Excel", "copy.csv", "CloseAWorkbook", "Save=0"},
            {EO, "copy.csv", "OpenAWorkbook", "Path=" & lsBooks},
            {EO, "copy.csv", "SaveAWorkbook"},
            {EO, "copy.csv", "CloseAWorkbook"},
            {EO, "no-path.xlsx", "CreateAndSaveAs"})
        ' Range(11, 7) yields rows 11 to 17, the seven rows expected to succeed. Only the first
        ' two characters are compared, so any text after the "00" code is ignored.
        Assert.Equal({"00", "00", "00", "00", "00", "00", "00"}, Enumerable.Range(11, 7).Select(Function(r) Left(Status(loBook, r), 2)))
        Assert.Equal("#Unknown object!", Status(loBook, 18))
        ' With no Path, no file may be created at the filesystem root.
        Assert.False(File.Exists("/no-path.xlsx"))
        ' SaveAWorkbookAs to a .csv name writes CSV text. The used range is A1:B2 with only B2 =
        ' 42, so the file reads "," then ",42".
        Assert.Equal({",", ",42"}, File.ReadAllLines(Path.Combine(lsBooks, "copy.csv")))
        Assert.True(File.Exists(Path.Combine(lsBooks, "made.xlsx")))
    End Sub

    <Fact>
    Public Sub SheetCommandsAddDeleteAndKeepTheAfSheets()
        Host.Start()
        Dim loTarget = Host.OpenBook("sheets.xlsx")
        ' The first five rows act on sheets.xlsx, a workbook opened before the script. The last
        ' row acts on the script workbook itself.
        Dim loBook = Host.RunScript("sheet-script.xlsx", 2,
            {EO, "sheets.xlsx", "AddASheet", "Sht=AF_Keep"},
            {EO, "sheets.xlsx", "AddASheet", "Sht=Gone;After=Sheet1"},
            {EO, "sheets.xlsx", "AddASheet", "Sht=Dropped"},
            {EO, "sheets.xlsx", "DeleteASheet", "Sht=Dropped"},
            {EO, "sheets.xlsx", "DeleteAllSheetsExceptAF"},
            {EO, "sheet-script.xlsx", "AddASheet", "Sht=Cover"})
        ' DeleteAllSheetsExceptAF leaves only the sheet whose name starts with AF_. Sheet1 and
        ' Gone are removed, and Dropped was already deleted by the row before.
        Assert.Equal({"AF_Keep"}, CType(loTarget.Sheets, IEnumerable).Cast(Of Object).Select(Function(s) CStr(s.Name)))
        ' AddASheet without After puts Cover ahead of Sheet1 in the script workbook.
        Assert.Equal({"Cover", "Sheet1"}, CType(loBook.Sheets, IEnumerable).Cast(Of Object).Select(Function(s) CStr(s.Name)))
        ' E15 is the status cell of the DeleteAllSheetsExceptAF row; its fill colour index is
        ' expected to be 4.
        Assert.Equal(4, loBook.Sheets("Sheet1").Range("E15").Interior.ColorIndex)
    End Sub

    <Fact>
    Public Sub PrintWritesThePdfAndTheSheetCopyAndSetsThePrintArea()
        Host.Start()
        Dim lsPdf = Path.Combine(Host.Home, "report.pdf"), lsXlsx = Path.Combine(Host.Home, "report.xlsx")
        ' The first four rows leave the object column empty and name the sheet in their
        ' parameters, while RefreshAll names print.xlsx.
        Dim loBook = Host.MakeScript("print.xlsx", {EO, "", "SetPrintArea", "Sht=Report;Rng=A1:B2"}, {EO, "", "Print", "Sht=Report;Fmt=PDF;FullName=" & lsPdf},
                                     {EO, "", "Print", "Sht=Report;Fmt=XLSX;FullName=" & lsXlsx}, {EO, "", "Calculate", "Sht=Report"}, {EO, "print.xlsx", "RefreshAll"})
        ' The Report sheet is added only after the rows are written. Sheet1 is activated again so
        ' the script starts from the sheet that holds them.
        loBook.Sheets.Add(After:=loBook.Sheets(1))
        loBook.ActiveSheet.Name = "Report"
        loBook.ActiveSheet.Range("A1").Value = "Total sales"
        loBook.ActiveSheet.Range("C3").Value = "outside"
        loBook.Sheets("Sheet1").Activate()
        ' This repeats the seeding that RunScript does before starting the script, keeping the
        ' draws repeatable.
        Rnd(-1) : Randomize(2)
        Host.EvsaNia.PStartScript0("ByUser=1")
        Assert.StartsWith("%PDF-1.4", File.ReadAllText(lsPdf))
        Assert.Contains("(Total sales", File.ReadAllText(lsPdf))
        ' C3 lies outside the print area A1:B2, so its text must be absent from the PDF.
        Assert.DoesNotContain("outside", File.ReadAllText(lsPdf))
        Dim loCopy = Host.Excel.Workbooks.Open(lsXlsx).Sheets("Report")
        ' The XLSX copy keeps both the cell text and the print area set by SetPrintArea.
        Assert.Equal({"Total sales", "A1:B2"}, {loCopy.Range("A1").Value, loCopy.PageSetup.PrintArea})
        Assert.Equal({"00", "00", "00", "00", "00"}, Enumerable.Range(11, 5).Select(Function(r) Left(Status(loBook, r), 2)))
    End Sub

    <Fact>
    Public Sub RefreshAllWithAShtRefreshesThatSheetsTablesAndQueries()
        Host.Start()
        Dim lsDb = "ODBC;" & Database.Make("refresh.db")
        Dim loBook = Host.MakeScript("refresh.xlsx", {EO, "refresh.xlsx", "RefreshAll", "Sht=Data"})
        Dim loData = loBook.Sheets.Add()
        loData.Name = "Data"
        ' One table and one query table are placed on Data. With Sht=Data, RefreshAll must fill
        ' both.
        loData.ListObjects.Add(0, lsDb, Destination:=loData.Range("A1")).QueryTable.CommandText = "SELECT region FROM sales"
        loData.QueryTables.Add(lsDb, loData.Range("E1"), "SELECT COUNT(*) AS n FROM sales")
        loBook.Sheets("Sheet1").Activate()
        Rnd(-1) : Randomize(2)
        Host.EvsaNia.PStartScript0("ByUser=1")
        ' After refresh the table shows header "region" with first value "North", and the count
        ' query shows header "n" with 3.
        Assert.Equal({"region", "North", "n", "3"}, Host.Cells(loData, "A1", "A2", "E1", "E2"))
        Assert.Equal("00", Left(Status(loBook, 11), 2))
    End Sub

    <Fact>
    Public Sub ConvertToXlsxTakesCsvAndXml()
        Host.Start()
        Dim lsCsv = Path.Combine(Host.Home, "data.csv"), lsXml = Path.Combine(Host.Home, "data.xml")
        ' The CSV has no header line. The expected cells show generated headers F1 and F2 in row
        ' 1, which pushes "a,1" to row 2 and "b,2" to row 3.
        File.WriteAllText(lsCsv, "a,1" & vbLf & "b,2" & vbLf)
        File.WriteAllText(lsXml, "<rows><row id=""7""><name>x</name></row><row id=""8""><name>y</name></row></rows>")
        ' The second row spells the command "Convert To Xlsx" with spaces, so that spelling must
        ' also be accepted.
        Host.RunScript("convert.xlsx", 2, {EO, lsCsv, "ConvertToXlsx", "SaveAs=" & Host.Home & "\fromcsv.xlsx"}, {EO, lsXml, "Convert To Xlsx", "SaveAs=" & Host.Home & "\fromxml.xlsx"})
        Dim loCsv = Host.Excel.Workbooks.Open(Path.Combine(Host.Home, "fromcsv.xlsx")).ActiveSheet
        Assert.Equal({"F1", "F2", "b"}, {loCsv.Range("A1").Value, loCsv.Range("B1").Value, loCsv.Range("A3").Value})
        Dim loXml = Host.Excel.Workbooks.Open(Path.Combine(Host.Home, "fromxml.xlsx")).ActiveSheet
        ' The id attribute becomes column A and the name element column B. The second row's id "8"
        ' is read back as the number 8.0.
        Assert.Equal({"id", "name", 8.0, "y"}, {loXml.Range("A1").Value, loXml.Range("B1").Value, loXml.Range("A3").Value, loXml.Range("B3").Value})
    End Sub

    <Fact>
    Public Sub InfoAndUnknownCommands()
        Host.Start()
        ' The first row holds only the library and "Info", with no object cell.
        Dim loBook = Host.RunScript("eo-info.xlsx", 2, {EO, "Info"}, {EO, "x.xlsx", "Juggle"})
        Assert.Contains(Dialogs.Seen, Function(s) s.Contains("Biblioteka Selbeza.ExcelObjects oferuje"))
        ' Row 12 is the unknown command Juggle; its status must equal the error text exactly.
        Assert.Equal("#1EOC:Nieznana komenda!", Status(loBook, 12))
    End Sub

    <Fact>
    Public Sub GetExcelValueReadsAClosedWorkbook()
        Host.Start()
        ' OpenBook takes address/value pairs, so B2 gets "7" and C2 gets "x".
        Dim loBook = Host.OpenBook("closed.xlsx", "B2", "7", "C2", "x")
        loBook.Close()
        ' The workbook is closed first, so the values must come from the file on disk. The range
        ' B2:C2 gives a one-row, two-column result.
        Dim laValue = Host.EvsaNia.FGetExcelValue(Path.Combine(Host.Home, "closed.xlsx"), "Sheet1", "B2:C2")
        ' The result is indexed from 1 as (row, column), and the "7" comes back as the number 7.0.
        Assert.Equal({7.0, "x"}, {laValue(1, 1), laValue(1, 2)})
        ' The workbook count must stay at 2 after reading.
        Assert.Equal(2, Host.Excel.Workbooks.Count)
    End Sub
End Class
