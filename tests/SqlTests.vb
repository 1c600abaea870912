''' <summary>Selbeza.SQL rows (mSql.PSqlCommands) against the test's SQLite database, and the rules they rest on.</summary>
Public Class SqlTests
    ''' <summary>
    ''' Type tag written in the first cell of each script row. The asserts find a row's type in
    ''' column A, its command in column C and its status in column E, with the first row at row 11.
    ''' </summary>
    Private Const SQ As String = "Selbeza.SQL"

    <Fact>
    Public Sub QueriesGoIntoASheetThroughNetAndThroughTheAddInMacro()
        Host.Start()
        Dim lsDb = Database.Make("q.db")
        ' Both rows run the same query: the first through Method=N, the second through the macro
        ' path. Each row's status reports the sheet it added for its PasteTo target.
        Dim loBook = Host.RunScript("sql-query.xlsx", 2,
            {SQ, lsDb, "SELECT region, amount FROM sales ORDER BY region", "Method=N;PasteTo=[sql-query.xlsx]Net!B2;Name=NetSales"},
            {SQ, lsDb, "SELECT region, amount FROM sales ORDER BY region", "PasteTo=[sql-query.xlsx]Macro!B2+;Name=MacroSales"})
        ' The block holds a header and three data rows. The West row has no amount, which the N
        ' path writes as "." and the macro path leaves empty.
        Assert.Equal({"region", "amount", "North", "10.5", "West", "."}, Host.Cells(loBook.Sheets("Net"), "B2", "C2", "B3", "C3", "B5", "C5"))
        Assert.Equal({"region", "amount", "North", "10.5", "West", ""}, Host.Cells(loBook.Sheets("Macro"), "B2", "C2", "B3", "C3", "B5", "C5"))
        ' Name= covers the whole pasted block, header included, so a 2-column, 4-row result at B2
        ' gives B2:C5.
        Assert.Equal("$B$2:$C$5", loBook.Names("NetSales").RefersToRange.Address)
        Assert.Equal("$B$2:$C$5", loBook.Names("MacroSales").RefersToRange.Address)
        Assert.Equal({"EvsaNia Info: $Net added.", "EvsaNia Info: $Macro added."}, Host.Cells(loBook.Sheets("Sheet1"), "E11", "E12"))
    End Sub

    <Fact>
    Public Sub DmlRunsThroughNetAdoAndTheAddInMacro()
        Host.Start()
        Dim lsDb = Database.Make("dml.db")
        ' The four rows use Method=N, Method=O and the default method; the last row targets a
        ' table that does not exist.
        Dim loBook = Host.RunScript("sql-dml.xlsx", 2,
            {SQ, lsDb, "INSERT INTO sales VALUES ('East', 5, NULL)", "Method=N"},
            {SQ, lsDb, "UPDATE sales SET amount = 7 WHERE region = 'East'", "Method=O"},
            {SQ, lsDb, "DELETE FROM sales WHERE region = 'West'"},
            {SQ, lsDb, "UPDATE nothing SET a = 1", "Method=O"})
        ' Trace: East is inserted with 5 and then updated to 7, and West is deleted, leaving three
        ' regions. This shows that each method committed its change.
        Assert.Equal({"East|7", "North|10.5", "South|20"}, Database.Query(lsDb, "SELECT region, amount FROM sales ORDER BY region"))
        ' The three successful rows write a status starting with "00"; the failing fourth row gets
        ' "#2:" instead.
        Assert.Equal({"00", "00", "00"}, Host.Cells(loBook.ActiveSheet, "E11", "E12", "E13").Select(Function(s) Left(s, 2)))
        Assert.StartsWith("#2:", loBook.ActiveSheet.Range("E14").Value)
    End Sub

    <Fact>
    Public Sub SaveAsXmlWritesTheRowsWithSortableDates()
        Host.Start()
        Dim lsDb = Database.Make("xml.db"), lsXml = Path.Combine(Host.Home, "sales.xml")
        ' The alias with a space and the concatenated ampersand check how column names and values
        ' are escaped in the file.
        Host.RunScript("sql-xml.xlsx", 2, {SQ, lsDb, "SELECT region, day, region || ' & co' AS ""trade name"" FROM sales WHERE day IS NOT NULL ORDER BY region", "SaveAsXml=" & lsXml})
        ' The file is read as UTF-16, the encoding the writer produces.
        Dim lsText = File.ReadAllText(lsXml, Text.Encoding.Unicode)
        ' Rows carry a 1-based rid, a space in a column name becomes _x0020_, & is escaped as
        ' &amp;, and dates use the sortable yyyy-mm-ddThh:mm:ss form.
        Assert.Contains("<row rid=""1"" region=""North"" day=""2024-01-05T00:00:00"" trade_x0020_name=""North &amp; co""/>", lsText)
        Assert.Contains("<row rid=""2"" region=""South"" day=""2024-02-29T00:00:00"" trade_x0020_name=""South &amp; co""/>", lsText)
        ' Loading the file with XDocument shows that the escaped attribute reads back as the
        ' original value.
        Assert.Equal("North & co", Xml.Linq.XDocument.Load(lsXml).Root.Element("row").Attribute("trade_x0020_name").Value)
    End Sub

    <Fact>
    Public Sub ErrorCasesReportTheirStatus()
        Host.Start()
        Dim lsDb = Database.Make("err.db")
        ' Five rows: a paste into the script sheet itself, an unknown driver, an empty PasteTo, an
        ' insert into a missing table, and a paste into Sheet1 at H1.
        Dim loBook = Host.RunScript("sql-err.xlsx", 2,
            {SQ, lsDb, "SELECT region FROM sales", "Method=N;PasteTo=Sheet1!B20"},
            {SQ, "Driver=NoSuchDriver;Database=x", "SELECT 1", "Method=N;PasteTo=Out!A1"},
            {SQ, lsDb, "SELECT region FROM sales", "Method=N;PasteTo="},
            {SQ, lsDb, "INSERT INTO nothing VALUES (1)", "Method=N"},
            {SQ, lsDb, "SELECT region FROM sales", "Method=N;PasteTo=Sheet1!H1"})
        ' The first row's paste into B20 of the script sheet is refused with a #2IASN status, and
        ' B20 stays empty.
        Assert.StartsWith("#2IASN: Wklejanie wartości do aktywnego arkusza", loBook.ActiveSheet.Range("E11").Value)
        ' A connection failure gives #0IASN, while a failed statement gives #0ESN, so the prefix
        ' tells the paste path from the execute path.
        Assert.StartsWith("#0IASN:", loBook.ActiveSheet.Range("E12").Value)
        Assert.StartsWith("#0ESN:", loBook.ActiveSheet.Range("E14").Value)
        Assert.Null(loBook.ActiveSheet.Range("B20").Value)
        ' H1 lies to the right of the script columns, so that paste succeeds, and the row's type
        ' in A11 and command in C15 are left as written.
        Assert.Equal({"region", "Selbeza.SQL", "SELECT region FROM sales"}, Host.Cells(loBook.ActiveSheet, "H1", "A11", "C15"))
    End Sub

    <Fact>
    Public Sub ClearModesClearTheTargetItsRegionTheUsedRangeOrTheSheet()
        Host.Start()
        Dim lsDb = Database.Make("clear.db")
        Dim loBook = Host.OpenBook("clear.xlsx")
        Dim laResults As New List(Of String)
        ' Each mode gets its own sheet with a 2x2 block at D4:E5 next to the target and a lone
        ' value at H9, away from that block.
        For Each lsMode In {"0", "1", "2", "3", "4"}
            Dim loSheet = loBook.Sheets.Add()
            loSheet.Name = "C" & lsMode
            loSheet.Range("D4:E5").Value = "old"
            loSheet.Range("H9").Value = "far"
            ' The result is a header plus one row, filling exactly D4:D5, so only the clear mode
            ' decides what happens to E4:E5 and H9.
            EvsaNia.mSql.PIntoASheetNet("", lsDb, "SELECT 1 AS one", "PasteTo=[clear.xlsx]C" & lsMode & "!D4:D5;Clear=" & lsMode)
            laResults.Add(String.Join(",", Host.Cells(loSheet, "D4", "D5", "E4", "E5", "H9")))
        Next
        ' Modes 0 and 1 keep E4:E5. Mode 2 clears the block around the target but keeps the
        ' distant H9. Modes 3 and 4 clear H9 as well.
        Assert.Equal({"one,1,old,old,far", "one,1,old,old,far", "one,1,,,far", "one,1,,,", "one,1,,,"}, laResults)
    End Sub

    <Fact>
    Public Sub SqlCommandExecutableRules()
        ' The cases probe letter case, a keyword after other text, the
        ' ExplicitExecutable/ExplicitNotExecutable markers overriding the keyword, and a line feed
        ' instead of a space after the keyword.
        Dim laCases = {"INSERT INTO t", "create table x", "x / DROP t", "SELECT 1 ExplicitExecutable", "DELETE FROM t ExplicitNotExecutable", "SELECT * FROM t", "UPDATE" & vbLf & "t", "EXECUTE p"}
        ' Trace: "create table x" is executable though lower-case, and "x / DROP t" is executable
        ' though DROP is not first. "DELETE ... ExplicitNotExecutable" is not executable. "UPDATE"
        ' followed by a line feed is not either, unlike "INSERT INTO t".
        Assert.Equal({True, True, True, True, False, False, False, True}, laCases.Select(Function(c) CBool(EvsaNia.mFunctions.FSqlCommandExecutable(c))))
    End Sub

    <Fact>
    Public Sub ShortConnectionStringsBecomeOdbcStrings()
        Dim lsExcel = "Driver={Microsoft Excel Driver (*.xls, *.xlsx, *.xlsm, *.xlsb)};ReadOnly=0;UID=admin;DBQ="
        ' An XLSX= prefix and a bare .xlsm path both become the same Excel ODBC string, with the
        ' path after DBQ=.
        Assert.Equal(lsExcel & "C:\a.xlsx", EvsaNia.mFunctions.FCorrectShortConnString("XLSX=C:\a.xlsx"))
        Assert.Equal(lsExcel & "C:\a.xlsm", EvsaNia.mFunctions.FCorrectShortConnString("C:\a.xlsm"))
        Assert.Equal("Driver={Microsoft Access Driver (*.mdb, *.accdb)};ReadOnly=0;UID=admin;DBQ=C:\db.accdb", EvsaNia.mFunctions.FCorrectShortConnString("ACCDB=C:\db.accdb"))
        ' The .xls form uses a different driver and ReadOnly=False, with no UID.
        Assert.Equal("Driver={Microsoft Excel Driver (*.xls)};ReadOnly=False;DBQ=C:\old.xls", EvsaNia.mFunctions.FCorrectShortConnString("XLS=C:\old.xls"))
        ' The second argument True adds the "ODBC;" prefix to a dsn string. Text that matches no
        ' known form is returned unchanged.
        Assert.Equal("ODBC;dsn=Sales", EvsaNia.mFunctions.FCorrectShortConnString("dsn=Sales", True))
        Assert.Equal("plain text", EvsaNia.mFunctions.FCorrectShortConnString("plain text"))
    End Sub

    <Fact>
    Public Sub UnusedConnectionParametersAreRemoved()
        ' Trace: the DefaultDir and FIL pairs are dropped, and the absent Threads name has no
        ' effect. The result ends in a space where the line break stood.
        Assert.Equal("DSN=x;DBQ=C:\a.xls; ", EvsaNia.mQuery.FRemoveUnusedParsFromConnStr("DSN=x;DefaultDir=C:\data;DBQ=C:\a.xls;" & vbCrLf & "FIL=excel 8.0;", "DefaultDir", "FIL", "Threads"))
    End Sub
End Class
