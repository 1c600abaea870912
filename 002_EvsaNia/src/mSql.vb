' Runs SQL from Excel against ODBC, OLE DB and ADO sources. It can execute statements, paste query
' results into worksheet ranges, write them to an XML file or return them to a caller.
' PSqlCommands is the entry point: it fills in defaults, asks FSqlCommandExecutable whether the
' text is a DML/DDL statement or a query, and routes it to PExecuteSqlNet, PExecuteSqlAdoDb, an
' add-in macro, PSaveAsXmlFile, PIntoASheetNet or PIntoASheetVba. The routines report through
' module-level state instead of return codes: psErrorText ends as "OK" or a text starting with
' "#", psInfoText carries notices, and psEN/psPL hold the two-language message texts set before
' FMB is called. The sheet-pasting routines switch Excel to manual calculation and restore the
' saved mode on their exit path, while the FGetData functions return a value or an array, and most
' of them return a text instead when an error is caught.
Imports System.Data.Odbc      'OdbcConnection
Imports System.Data.OleDb     'OleDbConnection
Imports Excel = Microsoft.Office.Interop.Excel

Module mSql
    ''' <summary>
    ''' Procedure PInfo shows information about the Sql library.
    ''' </summary>
    Public Sub PInfo()
        On Error GoTo Err_
        psEN = "Selbeza.Sql library offers (object|command|parameters) :  {{/}}{{/}}" &
            "{ConnectionString} / {SqlNonExecutableQuery_DQL} / PasteTo=; Name={{/}}{ConnectionString} / {SqlExecutableQuery_DML_DDL} | no parameters" &
            "{{/}}{{/}}Would you like to get more help from internet site?"
        psPL = "Biblioteka Selbeza.Sql oferuje (obiekt|komenda|parametry) :  {{/}}{{/}}" &
            "{Ciąg połączenia / ConnectionString} / {niewykonywalny_DQL} / PasteTo=; Name={{/}}{Ciąg połączenia / ConnectionString} / {wykonywalny_DML_DDL} | bez parametrów" &
            "{{/}}{{/}}potrzebujesz więcej informacji z witryny internetowej?"
        ' DefaultButton2 makes No the preselected button, so pressing Enter just closes the box.
        ' PGoToUrl is called only when Yes is chosen.
        Select Case MsgBox(FMB, MsgBoxStyle.YesNo + MsgBoxStyle.Information + MsgBoxStyle.DefaultButton2, psApplSelbezaName)
            Case MsgBoxResult.Yes
                PGoToUrl("http://www.scripthelp.example/help", "")
        End Select
        Exit Sub
Err_:
        ' Errors here are not raised further. They only end up in psErrorText behind a leading
        ' '#', the marker the rest of the module also uses for failures.
        psErrorText = "#" & Err.Description
    End Sub

    ''' <summary>
    ''' Takes a connection string (lsObject), an SQL text (lsCommand) and ';'-separated key=value
    ''' parameters. It fills in defaults for empty input and hands the work to one executing or
    ''' pasting routine. The called routines leave their own status in psErrorText; an error raised
    ''' inside this procedure itself is reported with the '#0SC:' prefix.
    ''' </summary>
    Public Sub PSqlCommands(ByVal PustyArgument As String, ByVal lsObject As String, ByVal lsCommand As String, ByVal lsParameters As String)
        Dim lsMethod As String = ""
        Dim LsSaveAsXml As String = ""
        Dim lbSqlCommandExec As Boolean = False
        Dim lbInfoShow As Boolean = False
        On Error GoTo Err_
        ' Or evaluates all three tests, so 'info' in any position, in any letter case, shows the
        ' help box. psErrorText is set to OK so the call counts as handled, and psInfoText
        ' receives FMB's result after the two stopping texts are set.
        If UCase(lsObject) = "INFO" Or
            UCase(lsCommand) = "INFO" Or
            UCase(lsParameters) = "INFO" Then
            PInfo()
            psEN = psInfoAboutStoppingScriptEn
            psPL = psInfoAboutStoppingScriptPl
            psInfoText = FMB()
            psErrorText = "OK"
            Exit Sub
        End If
        ' An empty connection string falls back to the Excel ODBC driver, opened read-only on the
        ' workbook Excel reports as ThisWorkbook. A bare SQL command therefore queries the sheets
        ' of that file.
        If lsObject = "" Then
            lsObject = "Driver={Microsoft Excel Driver (*.xls, *.xlsx, *.xlsm, *.xlsb)};" &
                "ReadOnly=1;UID=admin;DBQ=" & poExcelApp.ThisWorkbook.FullName
        End If
        ' An empty command becomes a one-row query whose only column carries a hint, so an empty
        ' call still produces visible output.
        If lsCommand = "" Then
            lsCommand = "SELECT 'Enter the better SQL command.' AS [EvsaNia's advice:]"
        End If

        ' Only the first letter of the Method value counts, upper-cased: 'Method=net' gives N and
        ' 'ole' gives O. Without the key the method is V, so the default path is the add-in macro
        ' for statements and PIntoASheetVba for queries.
        lsMethod = UCase(Left(FGetParValue("Method", lsParameters, ";"), 1))
        If lsMethod = "" Then
            lsMethod = "V"
        End If
        ' Every routine in this module passes FSqlCommandExecutable the same ' / '-joined form of
        ' connection string and command. True means a DML/DDL statement to run; False means a
        ' query whose rows must be put somewhere.
        lbSqlCommandExec = FSqlCommandExecutable(lsObject & " / " & lsCommand)
        If lbSqlCommandExec = True Then
            If lbInfoShow = True Then
                MsgBox("mSql.pSqlCommands.Executable: " & lsCommand)
            End If
            ' For statements, N runs through .NET ODBC and O through an ADODB connection. Every
            ' other letter, including the default V, goes to the AdoDbConnExecute macro of the
            ' add-in, whose return value becomes psErrorText. Only that last branch corrects the
            ' connection string here, because the two Sub routines correct it themselves.
            If UCase(Left(lsMethod, 1)) = "N" Or lsMethod = "" Then
                Call PExecuteSqlNet("", lsObject, lsCommand)
            ElseIf UCase(Left(lsMethod, 1)) = "O" Then
                Call PExecuteSqlAdoDb("", lsObject, lsCommand)
            Else
                lsObject = FCorrectShortConnString(lsObject, False)
                psErrorText = _
                    poExcelApp.Run("'EvsaNia.xlam'!AdoDbConnExecute", lsObject, lsCommand)
            End If
        Else
            If lbSqlCommandExec = False Then
                ' For queries, a SaveAsXml parameter wins over any PasteTo: the rows go to that
                ' file and nothing is pasted. Otherwise N pastes through .NET ODBC and V through
                ' the add-in. A query with any other Method letter, such as O, is not run at all.
                LsSaveAsXml = FGetParValue("SaveAsXml", lsParameters, ";")
                If Len(LsSaveAsXml) > 0 Then
                    lsObject = FCorrectShortConnString(lsObject, False)
                    Call PSaveAsXmlFile(lsObject, lsCommand, LsSaveAsXml)
                Else
                    If UCase(Left(lsMethod, 1)) = "N" Or lsMethod = "" Then
                        Call PIntoASheetNet("", lsObject, lsCommand, lsParameters)
                    ElseIf UCase(Left(lsMethod, 1)) = "V" Then
                        Call PIntoASheetVba("", lsObject, lsCommand, lsParameters)
                    End If
                End If
            Else
                psEN = "Unrecognized type of SQL command"
                psEN = "Nierozpoznana komenda"
                MsgBox(FMB, MsgBoxStyle.Exclamation, psApplSelbezaName)
            End If
        End If
        Exit Sub
Err_:
        psErrorText = "#0SC:" & Err.Description
    End Sub

    ''' <summary>
    ''' Runs a query through an ADODB recordset and writes the rows as XML text to lsXmlFileName,
    ''' replacing any earlier file. psErrorText becomes OK on success, or '#SAXF:' followed by the
    ''' error description on failure.
    ''' </summary>
    Public Sub PSaveAsXmlFile(ByVal strConnStr As String, ByVal strSQL As String, ByVal lsXmlFileName As String)
        Dim lrRecordset As Object
        Dim lrFsyst As Object
        Dim lsFileTxt As Object
        Dim lsFileContent As String
        On Error GoTo Err_
        lrRecordset = CreateObject("ADODB.Recordset")

        ' Deleting the old file is allowed to fail, so a first run with no existing file goes on.
        ' Error handling is switched back before the query so that real failures still reach Err_.
        On Error Resume Next
        Kill(lsXmlFileName)
        On Error GoTo Err_

        ' Opened with only a source and a connection, so ADO's default forward-only, read-only
        ' cursor is used. That is enough because the rows are read once, by GetRows.
        lrRecordset.Open(strSQL, strConnStr)
        lsFileContent = FConvertRecordsetToXmlString(lrRecordset)
        lrFsyst = CreateObject("Scripting.FileSystemObject")

        ' FileSystemObject arguments: 2 opens the file for writing, True creates it when missing,
        ' and -1 selects Unicode text.
        lsFileTxt = lrFsyst.OpenTextFile(lsXmlFileName, 2, True, -1)
        lsFileTxt.Write(lsFileContent)

        lsFileTxt.Close()
        lrRecordset.Close()
        psErrorText = "OK"
        Exit Sub
Err_:
        psErrorText = "#SAXF:" & Err.Description
        lrRecordset = Nothing
        lrFsyst = Nothing
        lsFileTxt = Nothing
    End Sub

    ''' <summary>
    ''' Turns an open recordset into an XML string with one row element per record and one attribute
    ''' per field, named after the column. GetRows reads the recordset through to its end. With more
    ''' than 3001 records, a message is shown and no string is assigned to the result.
    ''' </summary>
    Public Function FConvertRecordsetToXmlString(ByVal loRecordset As Object)
        ' Holds one slot per field, indexed from 0 like the recordset's Fields collection.
        Dim xColumnNames(0 To loRecordset.Fields.Count - 1)
        Dim xRows
        Dim xTableData
        Dim lnX As Long
        Dim lnY As Long
        Dim lnMaxRows As Long
        Dim lnXmlString As String
        For lnX = LBound(xColumnNames) To UBound(xColumnNames)
            xColumnNames(lnX) = loRecordset.Fields(lnX).Name
        Next
        ' GetRows returns a 2-D array indexed (field, record), so UBound of the second dimension
        ' is the last record index: a value of 3000 means 3001 records.
        xRows = loRecordset.getrows
        If UBound(xRows, 2) > 3000 Then
            psPL = "Ponad 3000 wierszy. Kończę."
            psEN = "Over 3000 rows. I quit."
            MsgBox(FMB, MsgBoxStyle.Critical, psApplSelbezaName)
        Else
            ' Transposes into (record, field) order so the outer loops below walk rows. Example: 2
            ' fields and 3 records give xRows(0 To 1, 0 To 2) and xTableData(0 To 2, 0 To 1), with
            ' xTableData(2, 1) = xRows(1, 2).
            ReDim xTableData(UBound(xRows, 2), UBound(xRows))
            For lnX = LBound(xTableData, 1) To UBound(xTableData, 1)
                For lnY = LBound(xTableData, 2) To UBound(xTableData, 2)
                    xTableData(lnX, lnY) = xRows(lnY, lnX)
                Next lnY
            Next lnX

            ' PSaveAsXmlFile writes the text as Unicode (UTF-16), as the declaration says.
            lnXmlString = "<?xml version=""1.0"" encoding=""UTF-16""?>" & vbCr
            lnXmlString &= "<root>" & vbCr
            For lnX = LBound(xTableData, 1) To UBound(xTableData, 1)
                ' rid numbers rows from 1, so the first record gets rid="1".
                lnXmlString &= "<row rid=""" & lnX + 1 & """"
                For lnY = LBound(xTableData, 2) To UBound(xTableData, 2)
                    ' VarType 0 (Empty) and 1 (Null) become an empty attribute, and dates take the
                    ' sortable yyyy-MM-ddTHH:mm:ss form. Numbers, and text that IsNumeric accepts,
                    ' have any comma turned into a dot, so a value held as "1,5" is written as
                    ' 1.5.
                    If VarType(xTableData(lnX, lnY)) <= 1 Then
                        xTableData(lnX, lnY) = ""
                    ElseIf VarType(xTableData(lnX, lnY)) = vbDate Then
                        xTableData(lnX, lnY) = Format(xTableData(lnX, lnY), "yyyy-MM-ddTHH:mm:ss")
                    ElseIf IsNumeric(xTableData(lnX, lnY)) Then
                        xTableData(lnX, lnY) = Replace(xTableData(lnX, lnY), ",", ".")
                    End If
                    ' Names and values are escaped for XML: "unit price" becomes unit_x0020_price, and & becomes &amp;.
                    lnXmlString = lnXmlString + " " + Xml.XmlConvert.EncodeName(xColumnNames(lnY)) + "=" + """" + Security.SecurityElement.Escape(CStr(xTableData(lnX, lnY))) + """"
                Next lnY
                ' Each record becomes a self-closing element followed by a carriage return, e.g.
                ' <row rid="1" id="7" name="x"/>.
                lnXmlString &= "/>" & vbCr
            Next lnX
            lnXmlString &= "</root>" & vbCr

            FConvertRecordsetToXmlString = lnXmlString
        End If
    End Function

    ''' <summary>
    ''' Pastes a query's result into a sheet through an ADODB recordset: a header row of field names
    ''' at the target cell, with the records below it. The target comes from the PasteTo parameter
    ''' as workbook, sheet and range parts. A workbook lookup that fails falls back to the active
    ''' workbook, a missing sheet is created, and a missing range gives A1. Pasting onto the program
    ''' sheet itself is refused.
    ''' </summary>
    Public Sub PIntoASheetAdoDb(ByVal PustyArgument As String, ByVal lsConnStr As String, ByVal lsQueryText As String, ByVal lsPars As String)
        Dim lrRS As Object
        Dim lrWorkbook As Object
        Dim lrWorksheet As Object
        Dim lnI As Integer
        Dim lsWorkbookName As String
        Dim lsWorksheetName As String
        Dim lsRangeName As String
        Dim lsPasteTo As String
        Dim lbDebug As Boolean = False
        Dim llCalcState As Object

        lsConnStr = FCorrectShortConnString(lsConnStr, False)

        ' A DML/DDL statement is rejected with a two-language message before Excel's calculation
        ' mode is read or changed, so there is nothing to restore when the routine leaves here.
        If FSqlCommandExecutable(lsConnStr & " / " & lsQueryText) = True Then
            psEN = "#The 'executable' SQL command (DML/DDL) used as a query (DQL). Erase 'PasteTo=' parameter."
            psPL = "#Wykonywalna komenda SQL (DML/DDL) jest tu użyta jako zapytanie (DQL). Usuń parametr 'PasteTo=' ."
            psErrorText = FMB()
            Exit Sub
        End If

        llCalcState = poExcelApp.Calculation
        ' Manual calculation means that pasting many cells does not trigger a
        ' recalculation for each write. The old mode is saved first so Exit_ can put it back.
        poExcelApp.Calculation = Excel.XlCalculation.xlCalculationManual
        On Error GoTo Err_5

        lsPasteTo = FGetParValue("PasteTo", lsPars, ";")

        ' Each lookup has its own handler, set just before the step. Err_1 replaces an unknown
        ' workbook with the active one, Err_2 adds a sheet with the requested name, and Err_3
        ' falls back to A1. Each handler ends with Resume Next, so execution continues with the
        ' statement after the one that failed.
        On Error GoTo Err_1
        lsWorkbookName = FGetPartFromAddress("WBK", lsPasteTo)
        lrWorkbook = poExcelApp.Workbooks.Item(lsWorkbookName)
        On Error GoTo Err_2

        lsWorksheetName = FGetPartFromAddress("SHT", lsPasteTo)
        lrWorksheet = lrWorkbook.Worksheets(lsWorksheetName)

        ' The program sheet is matched by its name and by its parent workbook's name. Both must
        ' match, so a sheet with the same name in another workbook can still receive data.
        If (lrWorksheet.name = poEvsaNiaWorksheet.name) And
            (lrWorkbook.name = poEvsaNiaWorksheet.parent.name) Then
            psEN = "#Pasting values into the active program sheet of {{psApplSelbezaName}} is blocked."
            psPL = "#Wklejanie wartości do aktywnego arkusza programu (skryptu) {{psApplSelbezaName}} jest zablokowane"
            psErrorText = FMB()
            If lbDebug = True Then
                MsgBox("#Trying to paste to " & psApplSelbezaName & " program sheet.")
            End If
            GoTo Exit_
        End If

        On Error GoTo Err_3
        lsRangeName = FGetPartFromAddress("RNG", lsPasteTo)
        If lsRangeName = "" Then
            lsRangeName = "A1"
        End If
        On Error GoTo Err_5

        ' A trailing '+' asks for clearing first: 'B2+' clears the current region around B2, the
        ' block of filled cells touching it, and then pastes at B2.
        If Right(lsRangeName, 1) = "+" Then
            lsRangeName = Left(lsRangeName, Len(lsRangeName) - 1)
            lrWorksheet.Range(lsRangeName).CurrentRegion.ClearContents()
        End If

        lrRS = CreateObject("ADODB.Recordset")
        ' ADO constants 2 and 4 select a dynamic cursor with batch-optimistic locking.
        lrRS.Open(lsQueryText, lsConnStr, 2, 4)
        lrRS.UpdateBatch()

        ' Field names go across the target row, one column per field. CopyFromRecordset then fills
        ' from the row below, so with C3 as target the headers are in row 3 and the first record
        ' in row 4.
        For lnI = 0 To lrRS.Fields.Count - 1
            lrWorksheet.Range(lsRangeName).Offset(0, lnI).Value = lrRS.Fields(lnI).Name
        Next

        lrWorksheet.Range(lsRangeName).Offset(1, 0).CopyFromRecordset(lrRS)
        lrRS.close()
        lrRS = Nothing

        psErrorText = "OK"
        GoTo Exit_
Err_1:
        lrWorkbook = poExcelApp.ActiveWorkbook
        Resume Next
Err_2:
        lrWorksheet = lrWorkbook.Sheets.Add
        lrWorksheet.name = lsWorksheetName
        psInfoText = "$" & lsWorksheetName & " added."
        Resume Next
Err_3:
        lsRangeName = "A1"
        Resume Next
' Err_5 has no jump of its own and runs on into Exit_, so the calculation mode is restored after a
' failure too.
Err_5:
        psErrorText = "#IASAD:" & Err.Description
Exit_:
        lrWorksheet = Nothing
        lrWorkbook = Nothing
        ' The saved mode is put back only while calculation is still manual. If something switched
        ' it away from manual in the meantime, that setting is left as it is.
        If poExcelApp.Calculation = Excel.XlCalculation.xlCalculationManual Then
            poExcelApp.Calculation = llCalcState
        End If
    End Sub

    ''' <summary>
    ''' Pastes a query's result into a sheet through .NET ODBC. The rows are loaded into a
    ''' DataTable, copied into two arrays and written in two range assignments: the header row, then
    ''' the data block. Parameters choose the target (PasteTo or the short '&gt;' form), how much is
    ''' cleared first (Clear) and an optional workbook name for the pasted block (Name). Once past
    ''' the statement check, paths end at Exit_, which closes the connection and restores
    ''' calculation.
    ''' </summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Security", "CA2100:Review SQL queries for security vulnerabilities")>
    Public Sub PIntoASheetNet(ByVal PustyArgument As String, ByVal lsConnStr As String, ByVal lsQueryText As String, ByVal lsPars As String)
        Dim loCn As New System.Data.Odbc.OdbcConnection  ' OdbcConnection
        Dim loCmd As New System.Data.Odbc.OdbcCommand
        Dim loDataAdapter As New System.Data.Odbc.OdbcDataAdapter
        Dim loDataReader As System.Data.Odbc.OdbcDataReader
        Dim loDataSet As New System.Data.DataSet
        Dim lrWorkbook As Object = "" '// Object
        Dim lrWorksheet As Object = "" '// Object, Workseet in target workbook
        Dim lsOutArrayO(0)
        Dim lsOutArray(0, 0)
        Dim lp As Object
        Dim lsPasteTo As String = ""
        Dim lsPasteAt As String = ""
        Dim lsWorkbookName As String = ""
        Dim lsWorksheetName As String = ""
        Dim lsRangeName As String = ""
        Dim lsClear As String = ""
        Dim lsName As String = ""
        Dim lnI As Integer = 0
        Dim lnDataCountOut As Long = 1
        Dim lbDebug As Boolean = False
        Dim llCalcState As Object

        On Error GoTo Err_

        ' Unlike PIntoASheetAdoDb, this check sees the connection string before
        ' FCorrectShortConnString is applied.
        If FSqlCommandExecutable(lsConnStr & " / " & lsQueryText) = True Then
            psEN = _
                "#1IASN: The 'executable' SQL command (DML/DDL) used as a query (DQL)."
            psPL = _
                "#1IASN: Wykonywalna kommenda SQL (DML/DDL) użyta jako zapytanie (DQL)."
            psErrorText = FMB()

            Exit Sub
        End If

        lsConnStr = FCorrectShortConnString(lsConnStr, False)

        llCalcState = poExcelApp.Calculation
        poExcelApp.Calculation = Excel.XlCalculation.xlCalculationManual

        On Error GoTo Err_

        ' The short form '>Target' uses the same text both as the paste address and as Name.
        ' Without it, PasteTo and Name are read as separate parameters.
        lsPasteTo = FGetParValue(">", lsPars, ";")
        If lsPasteTo <> "" Then
            lsPasteAt = lsPasteTo
            lsName = lsPasteTo
        Else
            lsPasteTo = FGetParValue("PasteTo", lsPars, ";")
            lsName = FGetParValue("Name", lsPars, ";")
        End If

        On Error GoTo Err_1
        lsWorkbookName = FGetPartFromAddress("WBK", lsPasteTo)
        If lsWorkbookName <> "" Then
            lrWorkbook = poExcelApp.Workbooks(lsWorkbookName)
        End If

        On Error GoTo Err_2
        lsWorksheetName = FGetPartFromAddress("SHT", lsPasteTo)
        If lsWorksheetName <> "" Then
            lrWorksheet = lrWorkbook.Worksheets(lsWorksheetName)
        End If

        ' With neither a workbook nor a sheet in the address there is no target, so the routine
        ' leaves through Exit_ without pasting anything.
        If lsWorkbookName = "" And lsWorksheetName = "" Then
            GoTo Exit_
        End If

        On Error GoTo Err_3
        lsRangeName = FGetPartFromAddress("RNG", lsPasteTo)
        If lsRangeName = "" Then
            lsRangeName = "A1"
        End If

        On Error GoTo Err_5
        ' Without a program sheet, the target is simply activated. With one, rows 1 to 10 of the
        ' program sheet stay writable as an output area, and only targets below row 10 there are
        ' refused.
        If IsNothing(poEvsaNiaWorksheet) = True Then
            lrWorksheet.activate()
        ElseIf ((lrWorksheet.name = poEvsaNiaWorksheet.name) And _
                (lrWorkbook.name = poEvsaNiaWorksheet.parent.name)) And _
                (lrWorksheet.range(lsRangeName).row > 10) Then
            psEN = _
                "#2IASN: Pasting values into the active program sheet of {{psApplSelbezaName}} is blocked."
            psPL = _
                "#2IASN: Wklejanie wartości do aktywnego arkusza programu (skryptu) {{psApplSelbezaName}} jest zablokowane"
            psErrorText = FMB()
            GoTo Exit_
        End If

        '*** Default Clear
        lsClear = FGetParValue("Clear", lsPars, ";")
        If lsClear = "" Then
            lsClear = "3"
        End If

        ' Clear values: 0 leaves the sheet alone, 1 clears just the target range, 2 its current
        ' region, and 3 (the default) the used range, or rows 1 to 10 on the program sheet. 4
        ' deletes all cells. Any other text clears nothing.
        Select Case lsClear
            Case "0"
                'Do nothing
            Case "1"
                lrWorksheet.Range(lsRangeName).ClearContents()
            Case "2"
                lrWorksheet.Range(lsRangeName).CurrentRegion.ClearContents()
            Case "3"
                ' On the program sheet the script rows (from 11) stay: only rows 1 to 10 are cleared.
                If Not IsNothing(poEvsaNiaWorksheet) AndAlso lrWorksheet.name = poEvsaNiaWorksheet.name AndAlso lrWorkbook.name = poEvsaNiaWorksheet.parent.name Then
                    lrWorksheet.Range("1:10").ClearContents()
                Else
                    lrWorksheet.usedrange.cells.ClearContents()
                End If
            Case "4"
                lrWorksheet.cells.delete()
        End Select

        On Error GoTo Err_
        '*** End of Clear

        loCn.ConnectionString = lsConnStr
        loCn.Open()

        loCmd.Connection = loCn
        loCmd.CommandText = lsQueryText

        loDataAdapter.SelectCommand = loCmd

        loDataReader = loCmd.ExecuteReader()
        On Error GoTo Err_

        ' Load the resultset into a table
        loDataSet.Tables.Add("MyData")
        ' DataTable.Load reads every row into memory at once, so the row and column counts are
        ' known before the arrays are sized.
        loDataSet.Tables(0).Load(loDataReader)

        ' psErrorText is set here, and again before the paste, because from the next step on
        ' failures go to Err_5, which writes only psInfoText. If a later step fails, the last
        ' preset text remains as the error, and only the success path replaces it with OK.
        psEN = "#3IASN: Error while reading dataset to a table."
        psPL = "#3IASN: Błąd podczas czytania danych do tabeli"
        psErrorText = FMB()

        On Error GoTo Err_5
        With lrWorksheet.range(lsRangeName)
            ' The data array is (row, column) without the header. The header is a separate
            ' one-dimensional array, which Excel writes across a single row.
            ReDim lsOutArray(loDataSet.Tables(0).Rows.Count - 1, loDataSet.Tables(0).Columns.Count - 1)
            ReDim lsOutArrayO(loDataSet.Tables(0).Columns.Count - 1)
            For lnI = 0 To loDataSet.Tables(0).Columns.Count - 1
                lsOutArrayO(lnI) = _
                    loDataSet.Tables(0).Columns(lnI).ColumnName
                For lnDataCountOut = 0 To (loDataSet.Tables(0).Rows.Count - 1)
                    lp = _
                        loDataSet.Tables(0).Rows(lnDataCountOut).ItemArray(lnI)
                    ' Nothing and DBNull values are written as '.', so empty values still show as
                    ' a filled cell.
                    If IsNothing(lp) = True Or IsDBNull(lp) Then
                        lsOutArray(lnDataCountOut, lnI) = "."
                    Else
                        lsOutArray(lnDataCountOut, lnI) = lp
                    End If
                Next
            Next

            psErrorText = "#4IASN: Error while pasting values."
            ' Example: with B2 as target, 3 rows and 2 columns, the header goes to B2:C2 (offset
            ' 0, columns - 1) and the data to B3:C5 (offset 1, 0 through offset rows, columns -
            ' 1).
            lrWorksheet.range(lrWorksheet.Range(lsRangeName), lrWorksheet.Range(lsRangeName).offset(0, loDataSet.Tables(0).Columns.Count - 1)).value = lsOutArrayO
            lrWorksheet.range(lrWorksheet.Range(lsRangeName).offset(1, 0), lrWorksheet.Range(lsRangeName).offset(loDataSet.Tables(0).Rows.Count, loDataSet.Tables(0).Columns.Count - 1)).value = lsOutArray

            On Error GoTo Err_4
            If Len(lsName) > 0 Then
                ' After the loops, lnI equals the column count and lnDataCountOut equals the row
                ' count. The named range therefore runs from the target cell over the header and
                ' every row: B2:C5 in the example above. A name Excel rejects jumps to Err_4.
                lrWorksheet.range(lrWorksheet.cells(lrWorksheet.range(lsRangeName).row, lrWorksheet.range(lsRangeName).column), lrWorksheet.cells(lrWorksheet.range(lsRangeName).row + lnDataCountOut, lrWorksheet.range(lsRangeName).column + lnI - 1)).name = lsName
            End If
            On Error GoTo Err_
        End With

        psErrorText = "OK"
        GoTo Exit_

Err_1:
        lrWorkbook = poExcelApp.ActiveWorkbook
        Resume Next

Err_2:
        lrWorksheet = lrWorkbook.Sheets.Add
        lrWorksheet.name = lsWorksheetName
        psInfoText = _
            psApplSelbezaName & " Info: $" & lsWorksheetName & " added."
        Resume Next

Err_3:
        lsRangeName = "A1"
        Resume Next

' A rejected name is only reported in psInfoText, and Resume Next carries on. The pasted data
' stays, and the run still ends with OK.
Err_4:
        psInfoText = _
            "'" & lsName & "' is a bad name."
        Resume Next

' Failures from the program-sheet check through the paste land here. This reports an address
' problem that quotes the Name text and leaves, without changing psErrorText.
Err_5:
        psInfoText = _
            "$Bad address!: '" & lsName & "'"
        GoTo Exit_

Err_:
        psErrorText = "#0IASN:" & Err.Description
' Runs on success and on failure alike. It releases the DataSet, closes the ODBC connection and
' restores the calculation mode saved at the start.
Exit_:
        loDataSet.Dispose()
        loDataSet = Nothing
        loCn.Close()
        loCn = Nothing

        lrWorksheet = Nothing
        lrWorkbook = Nothing

        If poExcelApp.Calculation = Excel.XlCalculation.xlCalculationManual Then
            poExcelApp.Calculation = llCalcState
        End If
    End Sub

    ''' <summary>
    ''' Handles the target the same way as PIntoASheetNet, but the query is run by the add-in's
    ''' AdoDbIntoASheet macro. The macro receives the connection string, the SQL and the resolved
    ''' workbook, sheet, range, name and SaveAsXml values, and its return text is stored in
    ''' psErrorText. Either a paste target or a SaveAsXml file is required.
    ''' </summary>
    Public Sub PIntoASheetVba(ByVal PustyArgument As String, ByVal lsConnStr As String, ByVal lsQueryText As String, ByVal lsPars As String)
        Dim lrWorkbook As Object = "" '// Object
        Dim lrWorksheet As Object = "" '// Object, Workseet in target workbook
        Dim lsPasteTo As String = ""
        Dim lsPasteAt As String = ""
        Dim lsWorkbookName As String = ""
        Dim lsWorksheetName As String = ""
        Dim lsRangeName As String = ""
        Dim lnI As Integer = 0
        Dim lnDataCountOut As Long = 1
        Dim lsName As String = ""
        Dim lsSAXF As String        'SaveAsXml  Fully Qualified
        Dim lsClear As String = ""
        Dim lbDebug As Boolean = False
        Dim llCalcState As Object

        On Error GoTo Err_4

        If FSqlCommandExecutable(lsConnStr & " / " & lsQueryText) = True Then
            psEN = _
                "#1IASV: The 'executable' SQL command (DML/DDL) used as a query (DQL)."
            psPL = _
                "#1IASV: Wykonywalna komenda SQL (DML/DDL) użyta jako zapytanie (DQL)."
            psErrorText = FMB()

            Exit Sub
        End If

        lsConnStr = FCorrectShortConnString(lsConnStr, False)

        llCalcState = poExcelApp.Calculation
        poExcelApp.Calculation = Excel.XlCalculation.xlCalculationManual

        On Error GoTo Err_4

        lsPasteTo = FGetParValue(">", lsPars, ";")
        If lsPasteTo <> "" Then
            lsPasteAt = lsPasteTo
            lsName = lsPasteTo
        Else
            lsPasteTo = FGetParValue("PasteTo", lsPars, ";")
            lsName = FGetParValue("Name", lsPars, ";")
        End If

        ' SaveAsXml alone is enough. The target block below is then skipped, and the macro gets
        ' empty workbook, sheet and range names along with the file name.
        lsSAXF = FGetParValue("SaveAsXml", lsPars, ";")
        If lsPasteTo = "" And lsSAXF = "" Then
            psEN = "#PIAS:No PasteTo (or SaveAsXml) parameter."
            psPL = "#PIAS:Brak parametru PasteTo (lub SaveAsXml)."
            psErrorText = FMB()
            GoTo Exit_
        End If

        On Error GoTo Err_
        If lsPasteTo <> "" Then
            lsWorkbookName = FGetPartFromAddress("WBK", lsPasteTo)
            If lsWorkbookName <> "" Then
                lrWorkbook = poExcelApp.Workbooks.Item(lsWorkbookName)
            End If

            On Error GoTo Err_2
            lsWorksheetName = FGetPartFromAddress("SHT", lsPasteTo)
            If lsWorksheetName <> "" Then
                lrWorksheet = lrWorkbook.Worksheets(lsWorksheetName)
            End If

            If lsWorkbookName = "" And lsWorksheetName = "" Then
                GoTo Exit_
            End If

            On Error GoTo Err_3
            lsRangeName = FGetPartFromAddress("RNG", lsPasteTo)
            If lsRangeName = "" Then
                lsRangeName = "A1"
            End If

            On Error GoTo Err_4
            If IsNothing(poEvsaNiaWorksheet) = True Then
                lrWorksheet.activate()
            ElseIf ((lrWorksheet.name = poEvsaNiaWorksheet.name) And
                    (lrWorkbook.name = poEvsaNiaWorksheet.parent.name)) AndAlso
                    (lrWorksheet.range(lsRangeName).row > 10) Then
                psEN = _
                    "#2IASV: Pasting values into the active program sheet of '" & psApplSelbezaName & "' is blocked."
                psPL = _
                    "#2IASV: Wklejanie wartości do aktywnego arkusza programu (skryptu {{psApplSelbezaName}} jest zablokowane."
                psErrorText = FMB()
                GoTo Exit_
            End If
            '*** End of procedure common for PIntoASheetVba and PIntoASheetNet ***

            '*** Default Clear
            lsClear = FGetParValue("Clear", lsPars, ";")
            If lsClear = "" Then
                lsClear = "3"
            End If

            Select Case lsClear
                Case "0"
                    'Do nothing
                Case "1"
                    lrWorksheet.Range(lsRangeName).ClearContents()
                Case "2"
                    lrWorksheet.Range(lsRangeName).CurrentRegion.ClearContents()
                Case "3"
                    If Not IsNothing(poEvsaNiaWorksheet) AndAlso lrWorksheet.name = poEvsaNiaWorksheet.name AndAlso lrWorkbook.name = poEvsaNiaWorksheet.parent.name Then
                        lrWorksheet.Range("1:10").ClearContents()
                    Else
                        lrWorksheet.usedrange.cells.ClearContents()
                    End If
                Case "4"
                    lrWorksheet.cells.delete()
            End Select
            '*** End of Clear
        End If

        On Error GoTo Err_4
        psErrorText = _
            poExcelApp.Run("'EvsaNia.xlam'!AdoDbIntoASheet", lsConnStr, lsQueryText, lsWorkbookName, lsWorksheetName, lsRangeName, lsName, lsSAXF)
        GoTo Exit_

' In this routine Err_ is the workbook fallback, which switches to the active workbook. General
' errors go to Err_4.
Err_:
        lrWorkbook = poExcelApp.ActiveWorkbook
        Resume Next

Err_2:
        lrWorksheet = lrWorkbook.Sheets.Add
        lrWorksheet.name = lsWorksheetName
        psInfoText = _
            psApplSelbezaName & " Info: $" & lsWorksheetName & " added."
        Resume Next

Err_3:
        lsRangeName = "A1"
        Resume Next

Err_4:
        psErrorText = _
            "#0IASN: " & Err.Description
        GoTo Exit_

Exit_:
        lrWorksheet = Nothing
        lrWorkbook = Nothing

        If poExcelApp.Calculation = Excel.XlCalculation.xlCalculationManual Then
            poExcelApp.Calculation = llCalcState
        End If
    End Sub

    ''' <summary>
    ''' Runs a DML/DDL statement through an ADODB connection. The error prefix tells which stage
    ''' failed: '#0:' creating the connection object, '#1:' opening it, '#2:' executing. Success
    ''' sets OK, and a query is refused with a hint to use PasteTo instead.
    ''' </summary>
    Public Sub PExecuteSqlAdoDb(ByVal PustyArgument As String, ByVal lsConnStr As String, ByVal lsQueryText As String)
        Dim lrConnection As Object
        Dim lbDebug As Boolean = False

        lsConnStr = FCorrectShortConnString(lsConnStr, False)

        If FSqlCommandExecutable(lsConnStr & " / " & lsQueryText) = False Then
            psErrorText = _
                "#A query (DQL) used as an 'executable' SQL command (DML/DDL). Use 'PasteTo=MySheetName!MyRange' parameter."

            Exit Sub
        End If

        On Error GoTo Err_0
        lrConnection = CreateObject("ADODB.Connection")
        If lbDebug = True Then
            MsgBox(lsConnStr)
        End If
        On Error GoTo Err_1
        lrConnection.Open(lsConnStr)
        If lbDebug = True Then
            MsgBox(lsQueryText)
        End If
        On Error GoTo Err_2
        lrConnection.Execute(lsQueryText)
        lrConnection.Close()
        psErrorText = "OK"
        GoTo Exit_

Err_0:
        psErrorText = "#0:" & Err.Description
        GoTo Exit_

Err_1:
        psErrorText = "#1:" & Err.Description
        GoTo Exit_

' After a failed Execute the connection is closed here, so Exit_ finds it closed and skips a
' second Close.
Err_2:
        If lbDebug = True Then
            MsgBox("Err2:" & Err.Description, MsgBoxStyle.Critical)
        End If
        psErrorText = "#2:" & Err.Description
        lrConnection.Close()

Exit_:
        ' State 0 means closed in ADO, so Close runs only for a connection that is still open. A
        ' connection whose Open failed is not closed again.
        If Not IsNothing(lrConnection) Then
            If lrConnection.State <> 0 Then
                lrConnection.close()
            End If
            GC.SuppressFinalize(lrConnection)
        End If
    End Sub

    ''' <summary>
    ''' Runs a DML/DDL statement through .NET ODBC with ExecuteNonQuery. psErrorText becomes OK, or
    ''' '#0ESN:' plus the error message. An optional command timeout is read from the connection
    ''' string itself.
    ''' </summary>
    Public Sub PExecuteSqlNet(ByVal PustyArgument As String, ByVal lsConnStr As String, ByVal lsQueryText As String)
        Dim loCmd As Object = ""
        Dim lnRecordsAffected As Long = 0
        Dim lsCommandTimeout As String
        Dim lbDebug As Boolean = False

        lsConnStr = FCorrectShortConnString(lsConnStr, False)

        If FSqlCommandExecutable(lsConnStr & " / " & lsQueryText) = False Then
            psEN = "#A query (DQL) used as an 'executable' SQL command (DML/DDL)."
            psPL = "#Kwerenda/zapytanie typu DQL użyta jako wykonywalna komenda SQL (DML/DDL)."
            psErrorText = FMB()
            Exit Sub
        End If

        On Error GoTo Err_

        loCmd = New Odbc.OdbcCommand
        With loCmd
            If lbDebug = True Then
                MsgBox("mSql.pExecuteSqlNet.1")
            End If

            .Connection = New Odbc.OdbcConnection(lsConnStr)

            'timeout -- AF.Timeout=20
            lsCommandTimeout = FGetParValue("AF.Timeout", lsConnStr, ";")
            ' 'AF.Timeout=20' gives 20 seconds. The leading '0' makes Val return 0 for text that
            ' does not start with digits, and a timeout of 0 means an ODBC command waits without
            ' limit.
            If lsCommandTimeout <> "" Then
                .commandtimeout = Val("0" & lsCommandTimeout)
            End If

            .Connection.Open()
            .CommandText = lsQueryText
            lnRecordsAffected = .ExecuteNonQuery()
        End With

        psErrorText = "OK"

        loCmd.Connection.Close()
        GoTo Cleanup

Err_:
        psErrorText = "#0ESN:" & Err.Description

Cleanup:
        ' Cleanup runs under Resume Next, so a failing Dispose, for example on a connection that
        ' never opened, cannot raise out of the routine.
        On Error Resume Next
        loCmd.Connection.Dispose()
        loCmd.Connection = Nothing
        loCmd.Dispose()

        loCmd = Nothing
    End Sub

    ''' <summary>
    ''' Returns a query's rows as an array read from an ADODB recordset after
    ''' FCorrectShortConnString. GetRows yields (field, record) order, and the result is passed
    ''' through FTranspose2dArray. On failure it returns '#0:' plus the message instead of an array.
    ''' </summary>
    Public Function FGetDataOdbc(ByVal strConnStr As String, ByVal strSQL As String)
        Dim loRs As Object   ' ADODB.Recordset
        Dim lsArr As Object
        Dim lbDebug As Boolean = False  '// Boolean
        strConnStr = FCorrectShortConnString(strConnStr, False)
        Try
            If lbDebug Then MsgBox(strConnStr & " / " & strSQL)
            loRs = CreateObject("ADODB.Recordset")
            loRs.Open(strSQL, strConnStr)
            lsArr = loRs.GetRows
            loRs.close()
        Catch ex As Exception
            If lbDebug Then MsgBox(ex.Message)
            FGetDataOdbc = "#0:" & ex.Message
            GoTo Exit_
        End Try
        FGetDataOdbc = FTranspose2dArray(lsArr)

Exit_:
        loRs = Nothing
        lsArr = Nothing
    End Function

    ''' <summary>
    ''' Returns a single value: the first column of the last row the query produces, so rows holding
    ''' 5 and then 7 give 7. It returns '#Err' when there are no rows, and '#0:' plus the message on
    ''' an exception.
    ''' </summary>
    Public Function FGetDataOdbcNet(ByVal lsConnStr As String, ByVal lsQueryText As String)
        Dim loDbCmd As System.Data.Odbc.OdbcCommand
        Dim loDbRdr As System.Data.Odbc.OdbcDataReader
        Dim lnChk As Object
        Dim lbDebug As Boolean = False

        ' Create and configure the OdbcCommand object.
        lsConnStr = FCorrectShortConnString(lsConnStr, False)
        If lbDebug = True Then
            MsgBox(lsConnStr & " / " & lsQueryText)
        End If

        FGetDataOdbcNet = "#Err"
        Try
            loDbCmd = New Odbc.OdbcCommand
            With loDbCmd
                .Connection = New Odbc.OdbcConnection(lsConnStr)
                .Connection.Open()
                .CommandText = lsQueryText
                loDbRdr = .ExecuteReader
            End With

            Try
                ' Each row overwrites the result, so only the last one is kept. The Finally block
                ' closes the reader and the connection whether reading succeeds or not.
                Do While loDbRdr.Read() = True
                    FGetDataOdbcNet = loDbRdr.Item(0)
                    If lbDebug = True Then
                        MsgBox(loDbRdr.Item(0))
                    End If
                Loop
            Finally
                loDbRdr.Close()
                loDbCmd.Connection.Close()
                loDbCmd.Dispose()
            End Try
        Catch ex As Exception
            FGetDataOdbcNet = "#0:" & ex.Message
            ' A query that fails leaves its connection open too.
            loDbCmd?.Connection?.Close()
        End Try

        lnChk = Nothing
    End Function

    ''' <summary>
    ''' Works like FGetDataOdbcNet but over OLE DB, and uses the connection string exactly as given,
    ''' without FCorrectShortConnString. It returns the last row's first column, '#Err' when there
    ''' are no rows, and '.' on any exception.
    ''' </summary>
    Public Function FGetDataOledbNet2(ByVal lsConnStr As String, ByVal lsQueryText As String)
        FGetDataOledbNet2 = "#Err"
        Dim myConnection As System.Data.OleDb.OleDbConnection
        Try
            myConnection = New System.Data.OleDb.OleDbConnection(lsConnStr)
            myConnection.Open()

            Dim myCmd As System.Data.OleDb.OleDbCommand
            myCmd = New System.Data.OleDb.OleDbCommand(lsQueryText, myConnection)

            Dim loDbRdr As System.Data.OleDb.OleDbDataReader
            loDbRdr = myCmd.ExecuteReader()

            Do While loDbRdr.Read() = True
                FGetDataOledbNet2 = loDbRdr.Item(0)
            Loop
            loDbRdr.Close()
            myCmd.Dispose()
            myConnection.Close()

        Catch ex As Exception
            FGetDataOledbNet2 = "."
        End Try

    End Function

    ''' <summary>
    ''' Returns all rows of an OLE DB query as a 2-D array (row, column), or an error text. Rows are
    ''' first collected in a fixed buffer, then copied into an array sized to what was read.
    ''' </summary>
    Public Function FGetDataOledbNet(ByVal lsConnStr As String, ByVal lsQueryText As String)
        Dim loDbCmd As System.Data.OleDb.OleDbCommand
        Dim loDbRdr As System.Data.OleDb.OleDbDataReader
        Dim lsOut
        Dim lsArr
        Dim lnR As Short = 0  'Row
        Dim lnC As Short    'Column
        Dim lnI As Short
        Dim lnJ As Short

        lsConnStr = FCorrectShortConnString(lsConnStr, False)
        ' Create and configure the OleDbCommand object.

        FGetDataOledbNet = "#Err"
        Try
            loDbCmd = New System.Data.OleDb.OleDbCommand
            With loDbCmd
                .Connection = New System.Data.OleDb.OleDbConnection(lsConnStr)
                .Connection.Open()
                .CommandText = lsQueryText
                loDbRdr = .ExecuteReader
            End With

            ' The buffer holds rows 0 to 1000 and columns 0 to 100, that is 1001 rows and 101
            ' columns. A larger result makes the index fail, and after Finally the outer Catch
            ' turns that into '#0:' plus the message.
            lsOut = New Object(1000, 100) {}  'row, column
            Try
                Do While loDbRdr.Read() = True
                    lnC = loDbRdr.FieldCount - 1
                    For lnJ = 0 To lnC
                        lsOut(lnR, lnJ) = loDbRdr.Item(lnJ)
                    Next
                    lnR = lnR + 1
                Loop
                ' After the For loop, lnJ is one past the last column, that is FieldCount, and lnR
                ' is the row count: 2 rows of 3 fields give lsArr(0 To 1, 0 To 2). lnC is reused
                ' here as the column index for the copy.
                ReDim lsArr(lnR - 1, lnJ - 1)  'row, column
                For lnI = 0 To lnR - 1
                    For lnC = 0 To lnJ - 1
                        lsArr(lnI, lnC) = (lsOut(lnI, lnC))
                    Next
                Next

                FGetDataOledbNet = lsArr

            Finally
                loDbRdr.Close()
                loDbCmd.Connection.Close()
                loDbCmd.Dispose()
            End Try
        Catch ex As Exception
            FGetDataOledbNet = "#0:" & ex.Message
        End Try

        loDbCmd = Nothing
        loDbRdr = Nothing
    End Function

    Public Function FGetDataOdbcNet3(ByVal lsConnStr As String, ByVal lsQueryText As String)
        Dim lsA3 As String
        Dim lbDebug As Boolean
        lbDebug = False
        lsA3 = "Select SUM(wart_net) from faktura"
        Dim odbcConnection1 As New System.Data.Odbc.OdbcConnection _
      ("Driver={Microsoft Excel Driver (*.xls)};DBQ=C:\KursExcela\Dane\Sprzedaz2015.xls")
        Dim odbcCommand1 As New System.Data.Odbc.OdbcCommand(lsA3)

        odbcConnection1.Open()
        odbcConnection1.Close()

        Return "OK"

    End Function

    Public Function FGetDataOdbcNet3a(ByVal lsConnStr As String, ByVal lsQueryText As String)
        Dim lnChk As Object
        Dim lbDebug As Boolean
        lbDebug = False

        lsConnStr = FCorrectShortConnString(lsConnStr, False)
        ' Create and configure the OdbcCommand object.

        FGetDataOdbcNet3a = "#Err"
        Using loDbCmd As New Odbc.OdbcCommand
            Try
                If lbDebug = True Then
                    MsgBox("mSql.fGetDataOdbc3.1")
                End If
                With loDbCmd
                    .Connection = New Odbc.OdbcConnection(lsConnStr)
                    .Connection.Open()

                    .CommandText = lsQueryText
                End With

            Catch ex As Exception
                FGetDataOdbcNet3a = "#0:" & ex.Message
            End Try
        End Using

        If lbDebug = True Then
            MsgBox("mSql.fGetDataOdbc3.End")
        End If

        lnChk = Nothing
    End Function

    ''' <summary>
    ''' Returns query data through .NET ODBC in a form chosen by 'AF.Out' in the connection string:
    ''' T (the default) returns the whole table with a header row, V the first data value, and H a
    ''' single text. Both input strings pass through FCorrectShortConnString and
    ''' FCorrectTextVariable first. The result starts as '#', each stage has its own Try, and a
    ''' caught error gives '#' plus the message.
    ''' </summary>
    Public Function FGetDataOdbcNetOK(ByVal lsConnStr As String, ByVal lsQueryText As String)
        Dim loDbConn As Odbc.OdbcConnection
        Dim loDbCmd As Odbc.OdbcCommand
        Dim loDbDataAdapter As Odbc.OdbcDataAdapter
        Dim loDbRdr As Odbc.OdbcDataReader
        Dim loDataSet As DataSet
        Dim lnRowCount As Long
        Dim lnColCount As Integer
        Dim lnR As Long   'Row
        Dim lnC As Integer   'Column
        Dim lsSigma As String
        Dim lsOut As String
        Dim lbDebug As Boolean = False

        lsConnStr = FCorrectShortConnString(lsConnStr, False)
        lsConnStr = FCorrectTextVariable(lsConnStr)
        lsQueryText = FCorrectTextVariable(lsQueryText)

        FGetDataOdbcNetOK = "#"
        lsOut = ""
        ' Create and configure the OdbcCommand object.

        loDbConn = New System.Data.Odbc.OdbcConnection
        loDbCmd = New System.Data.Odbc.OdbcCommand
        loDbDataAdapter = New System.Data.Odbc.OdbcDataAdapter
        loDataSet = New DataSet

        Try
            loDbConn.ConnectionString = lsConnStr
            loDbConn.Open()
            loDbCmd.Connection = loDbConn
            loDbCmd.CommandText = lsQueryText
            loDbDataAdapter.SelectCommand = loDbCmd
        Catch ex As Exception
            FGetDataOdbcNetOK = "#" & ex.Message
            GoTo Cleanup
        End Try

        Try
            loDbRdr = loDbCmd.ExecuteReader()
        Catch ex As Exception
            FGetDataOdbcNetOK = "#" & ex.Message
            loDbConn.Close()
            GoTo Cleanup
        End Try

        Try
            ' Load the resultset into a table
            loDataSet.Tables.Add("MyData")
            loDataSet.Tables(0).Load(loDbRdr)

            lnRowCount = loDataSet.Tables(0).Rows.Count
            lnColCount = loDataSet.Tables(0).Columns.Count

            ' Row 0 holds the column names and rows 1 to n the data, so the array has one row more
            ' than the table: 2 rows and 3 columns give (0 To 2, 0 To 2). DBNull values become
            ' '.'.
            Dim lsOutArrayO(0 To lnRowCount, 0 To lnColCount - 1)

            For lnC = 0 To lnColCount - 1
                lsOutArrayO(0, lnC) = loDataSet.Tables(0).Columns.Item(lnC).ColumnName
                For lnR = 0 To lnRowCount - 1
                    If IsDBNull(loDataSet.Tables(0).Rows.Item(lnR).ItemArray(lnC)) Then
                        lsOutArrayO(lnR + 1, lnC) = "."
                    Else
                        lsOutArrayO(lnR + 1, lnC) = loDataSet.Tables(0).Rows.Item(lnR).ItemArray(lnC)
                    End If
                Next
            Next

            Dim lnRowCount2 As Integer

            Try
                lnRowCount2 = poExcelApp.Caller.cells.count 'System.Runtime.InteropServices.COMException
            Catch ex As Exception
                lnRowCount2 = 0
            End Try

            lnRowCount2 = 0

            ' Only the first letter of AF.Out counts, upper-cased. An unknown letter matches none
            ' of the branches below, so the result stays '#'.
            lsOut = Left(UCase(FGetParValue("AF.Out", lsConnStr, ";")), 1) 'T,H,V
            If lsOut = "" Then lsOut = "T"

            If lsOut = "T" Then
                FGetDataOdbcNetOK = lsOutArrayO
            ElseIf lsOut = "V" Then
                ' V returns row 1, column 0, the first column of the first data row. With no data
                ' rows that index does not exist, and the Catch returns the error text.
                FGetDataOdbcNetOK = lsOutArrayO(1, 0)
            ElseIf lsOut = "H" Then
                ' H flattens the table, header included: each row starts with ';' and each cell
                ' with '\'. Columns a, b with one row 1, 2 give ;\a\b;\1\2. The Mid call keeps at
                ' most 100,000,000 characters.
                For lnR = LBound(lsOutArrayO, 1) To UBound(lsOutArrayO, 1)
                    lsSigma = lsSigma & ";"
                    For lnC = LBound(lsOutArrayO, 2) To UBound(lsOutArrayO, 2)
                        lsSigma = lsSigma & "\" & lsOutArrayO(lnR, lnC)
                    Next
                Next
                FGetDataOdbcNetOK = Mid(lsSigma, 1, 100000000)
            End If

        Catch ex As Exception
            FGetDataOdbcNetOK = "#" & ex.Message
            loDbConn.Close()
            GoTo Cleanup
        End Try

' Reached after success or after any caught error. The reader and the connection are closed only
' if they were created, so a failure before ExecuteReader skips the reader.
Cleanup:

        If Not IsNothing(loDbRdr) Then
            loDbRdr.Close()
        End If
        If Not IsNothing(loDbConn) Then
            loDbConn.Close()
        End If
        loDbConn = Nothing
        loDbCmd = Nothing
        loDbDataAdapter = Nothing
        loDbRdr = Nothing
        loDataSet = Nothing
    End Function


End Module
