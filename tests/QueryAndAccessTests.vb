''' <summary>Selbeza.Query rows (mQuery), Selbeza.Access rows (mAccess), the database worksheet functions and the query menu commands.</summary>
Public Class QueryAndAccessTests
    ''' <summary>
    ''' Command name that goes in the first cell of each query row, so every row array below reads
    ''' command, connection, SQL, then the parameter text.
    ''' </summary>
    Private Const QY As String = "Selbeza.Query"

    <Fact>
    Public Sub OdbcQueriesWriteTheirTableWithRowNumbersAndAName()
        Host.Start()
        Dim lsDb = Database.Make("query.db")
        ' Both rows use the same SQLite database: the first with an "ODBC;" prefix, the second
        ' with the bare connection string. RowNumbers=1 adds a RowNo column in front of the data,
        ' and Name names the block that was written.
        Dim loBook = Host.MakeScript("query.xlsx",
            {QY, "ODBC;" & lsDb, "SELECT region, amount FROM sales ORDER BY region", "PasteTo=Out!B2;RowNumbers=1;Name=Regions"},
            {QY, lsDb, "SELECT COUNT(*) AS n FROM sales", "PasteTo=Count!A1"})
        ' The target sheets are added only after the script book exists. Sheets.Add makes each new
        ' sheet active, so Sheet1, which holds the script rows, is activated again before the run.
        loBook.Sheets.Add().Name = "Out"
        loBook.Sheets.Add().Name = "Count"
        loBook.Sheets("Sheet1").Activate()
        ' Rnd(-1) followed by Randomize(2) fixes the random-number sequence, so any random choice
        ' made during the run repeats on every run.
        Rnd(-1) : Randomize(2)
        Host.EvsaNia.PStartScript0("ByUser=1")
        ' The sales table has North, South and West. With the header at B2, the RowNo, region and
        ' amount columns land in B, C and D. North is row 3 with RowNo 1, and West is the third
        ' data row at row 5; its amount is NULL.
        Assert.Equal({"RowNo", "region", "amount", "1", "North", "3", "West"}, Host.Cells(loBook.Sheets("Out"), "B2", "C2", "D2", "B3", "C3", "B5", "C5"))
        ' The name spans the header and three data rows across three columns: B2 to D5.
        Assert.Equal("$B$2:$D$5", loBook.Names("Regions").RefersToRange.Address)
        Assert.Equal({"n", "3"}, Host.Cells(loBook.Sheets("Count"), "A1", "A2"))
    End Sub

    <Fact>
    Public Sub UrlQueriesWriteTheChosenTableOfThePage()
        Host.Start()
        Using loServer As New WebServer()
            ' The page has two tables. The first holds only "skip", so TableNo=2 must select the
            ' second one.
            loServer.Pages("/rates") = "<html><body><table><tr><td>skip</td></tr></table><table><tr><th>code</th><th>rate</th></tr><tr><td>EUR</td><td>4.3</td></tr></table></body></html>"
            ' The SQL column is filler for URL rows. The first row sends day=1 as a POST body and
            ' pastes to Web!A1. The second row has no PasteTo.
            Dim loBook = Host.MakeScript("url.xlsx", {QY, "URL;" & loServer.Url & "rates", "x", "PasteTo=Web!A1;TableNo=2;PostText=day=1"}, {QY, "URL;" & loServer.Url & "rates", "x", "TableNo=2"})
            loBook.Sheets.Add().Name = "Web"
            loBook.Sheets("Sheet1").Activate()
            Rnd(-1) : Randomize(2)
            Host.EvsaNia.PStartScript0("ByUser=1")
            ' A3 must be empty, so only the header and the single data row were written.
            Assert.Equal({"code", "rate", "EUR", "4.3", ""}, Host.Cells(loBook.Sheets("Web"), "A1", "B1", "A2", "B2", "A3"))
            Assert.Equal("POST /rates day=1", loServer.Requests.First())
            ' Without PasteTo, the second row's table is expected at A1 of the script sheet
            ' itself.
            Assert.Equal({"code", "EUR"}, Host.Cells(loBook.Sheets("Sheet1"), "A1", "A2"))
            ' The two-row table did not reach row 11, where the script rows begin, so the first
            ' row's command cell is still intact.
            Assert.Equal("Selbeza.Query", loBook.Sheets("Sheet1").Range("A11").Value)
            Assert.DoesNotContain("#", CStr(loBook.Sheets("Sheet1").Range("E12").Value))
        End Using
    End Sub

    <Fact>
    Public Sub OledbQueriesGoThroughOdbcOrReportTheMissingProvider()
        Host.Start()
        Dim lsDb = Database.Make("oledb.db")
        ' The first row passes the ODBC connection through the MSDASQL provider and names a table
        ' instead of SQL. The second names a provider expected to be absent here.
        Dim loBook = Host.MakeScript("oledb.xlsx", {QY, "OLEDB;Provider=MSDASQL;" & lsDb, "sales", "PasteTo=Table!A1"},
                                     {QY, "OLEDB;Provider=Microsoft.ACE.OLEDB.12.0;Data Source=x.accdb", "sales", "PasteTo=Other!A1"})
        loBook.Sheets.Add().Name = "Table"
        loBook.Sheets("Sheet1").Activate()
        Rnd(-1) : Randomize(2)
        Host.EvsaNia.PStartScript0("ByUser=1")
        ' Naming a bare table returns all of its columns, including day.
        Assert.Equal({"region", "amount", "day", "North"}, Host.Cells(loBook.Sheets("Table"), "A1", "B1", "C1", "A2"))
        ' E12 is the status cell of the second script row. The error text is the "#0S:" prefix
        ' followed by the provider's message.
        Assert.Equal("#0S:Provider cannot be found. It may not be properly installed.", loBook.Sheets("Sheet1").Range("E12").Value)
    End Sub

    <Fact>
    Public Sub AccessRowsCreateCompactAndImportXmlAndTheCatalogListsIt()
        Host.Start()
        Dim lsDb1 = Host.Home & "\one.accdb", lsDb2 = Host.Home & "\two.accdb", lsXml = Path.Combine(Host.Home, "people.xml")
        File.WriteAllText(lsXml, "<data><people><name>Ann</name><age>30</age></people><people><name>Bob</name><age>41</age></people></data>")
        ' The rows run in this order: create one.accdb; create two.accdb with the spaced command
        ' spelling and Method=2; import the XML into one.accdb; compact it; then try CreateFile on
        ' the existing XML file.
        Dim loBook = Host.RunScript("access.xlsx", 2, {"Selbeza.Access", lsDb1, "CreateFile"}, {"Selbeza.Access", lsDb2, "Create File", "Method=2"},
                                    {"Selbeza.Access", lsDb1, "ImportXml", "XmlFile=" & lsXml}, {"Selbeza.Access", lsDb1, "Compact"}, {"Selbeza.Access", lsXml, "CreateFile"})
        ' Status cells E11 to E14 belong to the first four rows. Only their first two characters
        ' are compared.
        Assert.Equal({"00", "00", "00", "00"}, Host.Cells(loBook.ActiveSheet, "E11", "E12", "E13", "E14").Select(Function(s) Left(s, 2)))
        Assert.Equal("#CDF1:Nie utworzono pliku bazy danych.", loBook.ActiveSheet.Range("E15").Value)
        ' The failed CreateFile left the existing XML file unchanged.
        Assert.StartsWith("<data>", File.ReadAllText(lsXml))
        Assert.True(File.Exists(Path.Combine(Host.Home, "two.accdb")))
        ' Compacting leaves no "_Compacted" copy next to the database.
        Assert.False(File.Exists(Path.Combine(Host.Home, "one_Compacted.accdb")))
        ' Here the .accdb file is read through the SQLite ODBC driver. The import made a table
        ' named after the repeated people element, with one column per child element.
        Assert.Equal({"Ann|30", "Bob|41"}, Database.Query("Driver=SQLite3;Database=" & Path.Combine(Host.Home, "one.accdb"), "SELECT name, age FROM people ORDER BY name"))
        Dim laTables = Host.EvsaNia.ListOfTablesOleDb(lsDb1)
        ' Row 0 of the table list is a header, and each table follows on its own row.
        Assert.Equal({"TableName", "people"}, {laTables(0, 0), laTables(1, 0)})
        Dim laColumns = Host.EvsaNia.ListOfColumnsOleDb(lsDb1)
        ' Each row after the header describes one column: table, column name, type.
        Assert.Equal({"people", "name", "text"}, {laColumns(1, 0), laColumns(1, 1), laColumns(1, 2)})
    End Sub

    <Fact>
    Public Sub CatalogOfAWorkbookListsItsSheetsAndHeaders()
        Host.Start()
        ' The book is given cell/value pairs and then closed, so the catalog functions read the
        ' saved file.
        Host.OpenBook("catalog.xlsx", "A1", "Name", "B1", "Amount", "B2", "3").Close()
        Dim laColumns = Host.EvsaNia.ListOfColumnsOleDb(Path.Combine(Host.Home, "catalog.xlsx"))
        ' A worksheet is listed as a table named after the sheet with "$" appended. The Name
        ' column holds text, so it is typed text; B2 holds 3, so Amount is typed number.
        Assert.Equal({"Sheet1$", "Name", "text", "Sheet1$", "Amount", "number"}, {laColumns(1, 0), laColumns(1, 1), laColumns(1, 2), laColumns(2, 0), laColumns(2, 1), laColumns(2, 2)})
        ' A missing file gives a text starting "#Err:" instead of an array.
        Assert.StartsWith("#Err:", Host.EvsaNia.ListOfTablesOleDb(Path.Combine(Host.Home, "none.accdb")))
        File.WriteAllText(Path.Combine(Host.Home, "sales.csv"), "region,amount" & vbLf & "North,1")
        laColumns = Host.EvsaNia.ListOfColumnsOleDb(Path.Combine(Host.Home, "sales.csv"))
        ' A CSV file is listed as a table named after the file, with the dot replaced by "#".
        Assert.Equal({"sales#csv", "region", "sales#csv", "amount"}, {laColumns(1, 0), laColumns(1, 1), laColumns(2, 0), laColumns(2, 1)})
    End Sub

    <Fact>
    Public Sub OdbcFunctionGivesTheTableTheFirstValueOrText()
        Host.Start()
        Dim lsDb = Database.Make("fn.db")
        ' The calling range A1:B4 gives the array four rows by two columns. That is exactly the
        ' header plus the three sales rows.
        Host.Excel.Caller = Host.OpenBook("fn.xlsx").ActiveSheet.Range("A1:B4")
        Dim laTable = Host.EvsaNia.FGetDataOdbcNetOK(lsDb, "SELECT region, amount FROM sales ORDER BY region")
        ' The NULL amount of West comes back as ".".
        Assert.Equal({"region", "amount", "North", "10.5", "West", "."}, {laTable(0, 0), laTable(0, 1), laTable(1, 0), laTable(1, 1), laTable(3, 0), laTable(3, 1)}.Select(Function(v) CStr(v)))
        ' AF.Out=V returns only the first value, as a number.
        Assert.Equal(20.0, Host.EvsaNia.FGetDataOdbcNetOK(lsDb & ";AF.Out=V;", "SELECT amount FROM sales WHERE region = 'South'"))
        ' AF.Out=H returns one text. Each row, header included, is expected as ";\" & first column
        ' & "\" & second column. The West row is excluded by amount > 0, and ToLower folds the N
        ' and S of the first column.
        Assert.Equal(";\n\amount;\n\10.5;\s\20", Host.EvsaNia.FGetDataOdbcNetOK(lsDb & ";AF.Out=H", "SELECT substr(region, 1, 1) AS n, amount FROM sales WHERE amount > 0 ORDER BY 1").ToLower())
        ' The queued answer fills the {{PickRegionSql}} variable in the SQL when it is asked for.
        ' The lower-case "v" below must work like "V".
        Dialogs.Answer("OK", "South")
        Assert.Equal(20.0, Host.EvsaNia.FGetDataOdbcNetOK(lsDb & ";AF.Out=v", "SELECT amount FROM sales WHERE region = '{{PickRegionSql}}'"))
        Assert.StartsWith("#", Host.EvsaNia.FGetDataOdbcNetOK(lsDb, "SELECT nothing FROM nowhere"))
    End Sub

    <Fact>
    Public Sub OtherDatabaseFunctions()
        Host.Start()
        Dim lsDb = Database.Make("fn2.db")
        ' The expected value is West, the last row in region order.
        Assert.Equal("West", Host.EvsaNia.FGetDataOdbcNet(lsDb, "SELECT region FROM sales ORDER BY region"))
        Assert.StartsWith("#0:", Host.EvsaNia.FGetDataOdbcNet(lsDb, "SELECT nothing FROM nowhere"))
        ' Lists this process's open file descriptors under /proc/<pid>/fd, so any open handle on
        ' fn2.db would show up.
        Dim loOpenFiles = Diagnostics.Process.Start(New ProcessStartInfo("/bin/ls", "-l /proc/" & Diagnostics.Process.GetCurrentProcess().Id & "/fd") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Assert.DoesNotContain("fn2.db", loOpenFiles.StandardOutput.ReadToEnd()) ' both connections were closed
        Dim laRows = Host.EvsaNia.FGetDataOdbc(lsDb, "SELECT region, amount FROM sales ORDER BY region")
        ' Unlike FGetDataOdbcNetOK, this array has no header row: index 0 is North.
        Assert.Equal({"North", "10.5", "South"}, {laRows(0, 0), laRows(0, 1), laRows(1, 0)}.Select(Function(v) CStr(v)))
        Assert.StartsWith("#0:", Host.EvsaNia.FGetDataOledbNet("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=x.accdb", "SELECT 1"))
        ' The same missing provider gives "#0:" from FGetDataOledbNet but just "." from
        ' FGetDataOledbNet2.
        Assert.Equal(".", Host.EvsaNia.FGetDataOledbNet2("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=x.accdb", "SELECT 1"))
    End Sub

    <Fact>
    Public Sub QueryDefinitionBecomesAScriptRowOrAnOdbcFormula()
        Host.Start()
        Dim lsDb = Database.Make("def.db")
        Dim loBook = Host.RunScript("def.xlsx", 2, {QY, "ODBC;" & lsDb & ";Threads=3;", "SELECT region FROM sales", "PasteTo=Data!A1"})
        ' The connection expected back differs from the row's own text: Threads=3 is gone, a space
        ' follows the first ";", and ";  ;DBQ=" is appended.
        Dim lsConnection = "Driver=SQLite3; Database=" & Path.Combine(Host.Home, "def.db") & ";  ;DBQ="
        loBook.Sheets("Data").Activate()
        ' Data is active because the query pasted there. The answer names Sheet1!A20 as the cell
        ' for the new script row.
        Dialogs.Answer("OK", "Sheet1!A20")
        Host.EvsaNia.GetDefFromQuery()
        Assert.Equal({"selbeza.sql", lsConnection, "SELECT region FROM sales", "PasteTo=SheetNameForDataHere"}, Host.Cells(loBook.Sheets("Sheet1"), "A20", "B20", "C20", "D20"))
        ' A cancelled dialog must not raise an error.
        Dialogs.Answer("Cancel")
        Host.EvsaNia.GetDefFromQuery()
        loBook.Sheets("Data").Activate()
        Dialogs.Answer("OK", "Data!H2")
        Host.EvsaNia.WizardGetDataOdbc()
        ' The wizard writes an AFnODBC formula with ";AF.out=v;" added to the connection. The SQL
        ' is split into quoted pieces joined with &.
        Assert.Equal("=AFnODBC(""" & lsConnection & ";AF.out=v;"",""SELECT region ""&""FROM sales"")", loBook.Sheets("Data").Range("H2").Formula)
    End Sub
End Class
