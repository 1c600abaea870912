''' <summary>
''' Runs spreadsheet data imports for Selbeza.Query commands and helps build such commands from
''' existing queries. PQueryCommands reads a semicolon-separated parameter string and prepares or
''' creates the target sheet. It then adds a URL or ODBC QueryTable or an OLEDB list object,
''' refreshes it synchronously and names the result range. FGetArgsFromQuery reads back the
''' connection and SQL of the active sheet's query, which PGetDefFromQuery and PWizardGetDataOdbc
''' write into a command row or an AFnODBC formula in a cell the user picks. Messages and results
''' travel through shared globals: psEN and psPL are set before each FMB call, and psErrorText or
''' psInfoText carry the outcome.
''' </summary>
Module mQuery

    Public Sub PInfo()
        ' pv1 gets the application name before the texts carrying the {{pv1}} token are handed to
        ' FMB.
        pv1 = psApplSelbezaName
        '------ info_txt -------------------
        psEN = "Selbeza.Query library offers (object|command|parameters):{{/}}" & _
               "{{/}}1. URL;{Internet address} / {empty cell} / PasteTo=; Name" & _
               "={{/}}2. ODBC;{a DSN- Or DSN-less command string} / {SQL command} / PasteTo=; Name" & _
               "={{/}}" & _
               "{{/}}Would you Like to get more help from {{pv1}} internet site?"
        '------ info_PL -------------------
        psPL = "Biblioteka Selbeza.Query oferuje (obiekt|komenda|parametry):{{/}}" & _
               "{{/}}1. URL;{adres internetowy} / {pusta komórka} / PasteTo=; Name" & _
               "={{/}}2. ODBC;{tekst DSN lub tekst nie-DSN} / {komenda SQL} / PasteTo=; Name" & _
               "={{/}}" & _
               "{{/}}Czy potrzebujesz więcej informacji z witryny {{pv1}}?"
        Dim liAnswer As Integer
        ' DefaultButton2 makes No the default, so pressing Enter does not open the help site; only
        ' a Yes answer calls PGoToUrl.
        liAnswer = MsgBox(FMB(), MsgBoxStyle.Information + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, psApplSelbezaName)
        If liAnswer = vbYes Then PGoToUrl("http://www.script-tools.example/help", "")
    End Sub


    ''' <summary>
    ''' Handles one command row: lsObject is the connection (URL;, ODBC; or OLEDB; prefix),
    ''' lsCommand the SQL, table name or web table switch, and lsParameters the semicolon-separated
    ''' options such as PasteTo, Clear, RowNumbers, Unlist, TableNo, PostText and Name. The outcome
    ''' goes to psErrorText, "OK" on success or a text starting with "#" otherwise; the first
    ''' argument is not read.
    ''' </summary>
    Public Sub PQueryCommands(ByVal PustyArgument As String, ByVal lsObject As String, ByVal lsCommand As String, ByVal lsParameters As String)

        Dim lsWorkbook As String = ""
        Dim lsSheet As String = ""
        Dim lsRange As String = ""
        Dim lsName As String
        Dim lsTargetAddress As String = ""
        Dim lsClear As String = ""
        Dim lsPostText As String = ""
        Dim oSheet As Object
        Dim oName As Object
        Dim liMode As String
        Dim lsCurrentAddress As String
        Dim lbRowOn As Boolean
        Dim lbUnList As Boolean

        Dim DEBUG As Boolean = False
        ' Debug is read under Resume Next, so a missing or non-Boolean value leaves DEBUG False
        ' instead of aborting the command.
        On Error Resume Next
        DEBUG = FGetParValue("Debug", lsParameters, ";")
        On Error GoTo L1

        psEN = "#Unknown object!"
        psPL = "#Nieznany objekt!"
        ' psErrorText starts as the unknown-object message and becomes "OK" only when a branch
        ' completes.
        psErrorText = FMB()
        ' Prefixing "0" turns an empty value into "0" (False) and "1" into "01" (True); a
        ' non-numeric value such as "yes" makes CBool fail, and L1 records the error.
        lbRowOn = CBool("0" & FGetParValue("RowNumbers", lsParameters, ";"))
        lbUnList = CBool("0" & FGetParValue("Unlist", lsParameters, ";"))

        '------------------------------------------------------------------------------
        If UCase(lsObject) = "INFO" Or UCase(lsCommand) = "INFO" Or UCase(lsParameters) = "INFO" Then
            ' Any of the three arguments equal to INFO in any case shows help and ends with
            ' psErrorText "OK" before any sheet is touched.
            PInfo()
            psEN = psInfoAboutStoppingScriptEn
            psPL = psInfoAboutStoppingScriptPl
            psInfoText = FMB()
            psErrorText = "OK"
            Exit Sub
        End If
        '------------------------------------------------------------------------------
        lsTargetAddress = FGetParValue("PasteTo", lsParameters, ";")
        ' Workbook, sheet and range come from the PasteTo address; an empty workbook part means
        ' the workbook holding poEvsaNiaWorksheet.
        If lsTargetAddress <> "" Then
            lsWorkbook = FGetPartFromAddress("WBK", lsTargetAddress)
            lsSheet = FGetPartFromAddress("SHT", lsTargetAddress)
            lsRange = FGetPartFromAddress("RNG", lsTargetAddress)
            If lsWorkbook = "" Then lsWorkbook = poEvsaNiaWorksheet.parent.name
            ' If the sheet does not exist, L0 creates it under that name and Resume retries the
            ' lookup, after which errors go to L1 again.
            On Error GoTo L0
            oSheet = poExcelApp.Workbooks(lsWorkbook).Sheets(lsSheet)
            On Error GoTo L1
            If lsRange = "" Then lsRange = "A1"
            lsClear = FGetParValue("Clear", lsParameters, ";")
            If DEBUG = True Then MsgBox("Clear=" & lsClear)
            ' Clear modes: 0 leaves the sheet as is, 1 clears the target range, 2 its current
            ' region, 3 (the default) the used range, and 4 deletes all cells; other values clear
            ' nothing.
            If lsClear = "" Then lsClear = "3"
            If lsClear = "0" Then
            ElseIf lsClear = "1" Then
                oSheet.Range(lsRange).ClearContents()
            ElseIf lsClear = "2" Then
                oSheet.Range(lsRange).CurrentRegion.ClearContents()
            ElseIf lsClear = "3" Then
                oSheet.usedrange.cells.ClearContents
            ElseIf lsClear = "4" Then
                oSheet.cells.delete()
            End If
        Else
            ' Without PasteTo only the range is set; workbook and sheet stay empty until a branch
            ' below fills them.
            lsRange = "A1"
        End If
        '------------------------------------------------------------------------------
        If UCase(Left(lsObject, 4)) <> "URL;" And _
           UCase(Left(lsObject, 5)) <> "ODBC;" And _
           UCase(Left(lsObject, 6)) <> "OLEDB;" Then
           
           ' Objects without a known prefix go through FCorrectShortConnString; if the result
           ' still lacks one, the final Else reports an unknown command.
           lsObject = FCorrectShortConnString(lsObject, True)

        End If
        '------------------------------------------------------------------------------
        If UCase(Left(lsObject, 4)) = "URL;" Then
            ' In this branch both workbook and sheet fall back to those of poEvsaNiaWorksheet.
            If lsWorkbook = "" Then lsWorkbook = poEvsaNiaWorksheet.parent.name
            If lsSheet = "" Then lsSheet = poEvsaNiaWorksheet.name
            With poExcelApp.Workbooks(lsWorkbook).Sheets(lsSheet).QueryTables.Add(Connection:=lsObject, Destination:=poExcelApp.Workbooks(lsWorkbook).Sheets(lsSheet).Range(lsRange))
                .Name = "Query"
                .FieldNames = True
                .RowNumbers = lbRowOn
                .FillAdjacentFormulas = False
                .PreserveFormatting = True
                .RefreshOnFileOpen = False
                .BackgroundQuery = True
                lsPostText = FGetParValue("PostText", lsParameters, ";")
                If lsPostText <> "" Then .PostText = lsPostText
                ' RefreshStyle 2 inserts whole rows for the data, while the ODBC and OLEDB
                ' branches use 1, which inserts cells.
                .RefreshStyle = 2
                .SavePassword = False
                .SaveData = True
                .AdjustColumnWidth = False
                .RefreshPeriod = 0

                If Len(lsCommand) > 0 Then
                    .WebSelectionType = 3 ' xlSpecifiedTables idx
                    .WebTables = FGetParValue("TableNo", lsParameters, ";") '	TableNo=12;
                Else
                    .WebSelectionType = 1 '= xlEntirePage
                End If
                .WebFormatting = 3 'xlWebFormattingNone
                .WebPreFormattedTextToColumns = True
                .WebConsecutiveDelimitersAsOne = True
                .WebSingleBlockTextImport = False
                .WebDisableDateRecognition = False
                .WebDisableRedirections = False
                ' The refresh runs in the foreground, so the data and the query's sheet name exist
                ' before the naming steps below.
                .Refresh(BackgroundQuery:=False)

            End With
            psInfoText = ""
            psErrorText = "OK"
        ElseIf UCase(Left(lsObject, 5)) = "ODBC;" Then
            ' Only the workbook gets a default here; the sheet comes from PasteTo.
            If lsWorkbook = "" Then lsWorkbook = poEvsaNiaWorksheet.parent.name
            With poExcelApp.Workbooks(lsWorkbook).Sheets(lsSheet).QueryTables.Add(Connection:=lsObject, Destination:=poExcelApp.Workbooks(lsWorkbook).Sheets(lsSheet).Range(lsRange))
                .CommandText = lsCommand
                .Name = "Query"
                .FieldNames = True
                .RowNumbers = lbRowOn
                .FillAdjacentFormulas = False
                .PreserveFormatting = True
                .RefreshOnFileOpen = False
                .BackgroundQuery = True
                .RefreshStyle = 1
                .SavePassword = True
                .SaveData = True
                .AdjustColumnWidth = False
                .RefreshPeriod = 0
                .PreserveColumnInfo = True
                .Refresh(BackgroundQuery:=False)
            End With
            ' With row numbers on, the top-left target cell is overwritten with the header
            ' "RowNo".
            If lbRowOn Then
                With poExcelApp.Workbooks(lsWorkbook).Sheets(lsSheet)
                    .Range(lsRange).value = "RowNo"
                End With
            End If
            psInfoText = ""
            psErrorText = "OK"
        ElseIf UCase(Left(lsObject, 6)) = "OLEDB;" Then
            If lsWorkbook = "" Then lsWorkbook = poEvsaNiaWorksheet.parent.name
            On Error GoTo L1
            ' Existing list objects on the target sheet are deleted before the new one is added at
            ' the target range.
            For Each oName In poExcelApp.Workbooks(lsWorkbook).Sheets(lsSheet).ListObjects
                oName.Delete
            Next

            '---------------------
            With poExcelApp.Workbooks(lsWorkbook).Sheets(lsSheet).ListObjects.Add(SourceType:=0, Source:=lsObject, Destination:=poExcelApp.Workbooks(lsWorkbook).Sheets(lsSheet).Range(lsRange)).QueryTable
                'xlCmdSql = 2
                If InStr(1, lsCommand, "SELECT", CompareMethod.Text) > 0 Then
                    ' Any command containing SELECT in any case runs as SQL (CommandType 2);
                    ' anything else, e.g. "Orders", is taken as a table name (3).
                    .CommandType = 2
                Else
                    .CommandType = 3 '	xlCmdTable = 3
                End If
                .CommandText = lsCommand
                .RowNumbers = lbRowOn
                .BackgroundQuery = True
                .RefreshStyle = 1
                .Refresh(BackgroundQuery:=False)
            End With

            psInfoText = ""
            psErrorText = "OK"

        Else
            psEN = "#1S:Unknown command!"
            psPL = "#1S:Nieznane polecenie!"
            psErrorText = FMB()
            Exit Sub
        End If
        '----------------------------------------------------------------------

        poExcelApp.Workbooks(lsWorkbook).Sheets(lsSheet).activate
        ' The sheet's first name, created by the refresh, marks the imported range. It is selected
        ' before the loop below deletes the sheet's names, so the selection still covers the data
        ' afterwards.
        lsName = poExcelApp.Workbooks(lsWorkbook).Sheets(lsSheet).Names(1).Name
        poExcelApp.Range(lsName).Select()
        For Each oName In poExcelApp.Workbooks(lsWorkbook).Names
            ' Sheet-scoped names appear as "Sheet!Name" in NameLocal, so this prefix test removes
            ' every name local to the target sheet, and also any name that merely begins with the
            ' sheet name.
            If Left(oName.namelocal, Len(lsSheet)) = lsSheet Then oName.Delete()
        Next
        For Each oSheet In poExcelApp.Workbooks(lsWorkbook).Sheets(lsSheet).ListObjects
            ' oSheet is reused for list objects here: each one is unlinked from its source and,
            ' with Unlist=1, also turned into a plain range.
            oSheet.unlink()
            If lbUnList = True Then
                oSheet.unlist()
            End If
        Next
        lsName = FGetParValue("Name", lsParameters, ";")
        If lsName = "" Then lsName = "Query"
        ' The selected data range gets the Name parameter, or "Query" when none is given.
        poExcelApp.Selection.Name = lsName
        Exit Sub
L0:
        ' Reached only from the sheet lookup: adds the missing sheet to the target workbook, and
        ' Resume retries that lookup.
        poExcelApp.Workbooks(lsWorkbook).Activate()
        poExcelApp.Workbooks(lsWorkbook).Sheets.Add()
        poExcelApp.ActiveSheet.name = lsSheet
        Resume
L1:
        ' Any other runtime error ends the command with "#0S:" plus the error description in
        ' psErrorText.
        psErrorText = "#0S:" & Err.Description
    End Sub
    
    Public Sub PGetDefFromQuery()
        ' Both arguments are read from the active sheet's query before the user picks the target
        ' cell.
        Dim lsArg1 As String = FGetArgsFromQuery(1)
        Dim lsArg2 As String = FGetArgsFromQuery(2)
        psEN = "Select a range"
        psPL = "Zaznacz komórkę"
        ' InputBox type 8 asks for a range and returns a Range object.
        Dim oTarget = poExcelApp.InputBox(FMB(), psApplSelbezaName, , , , , , 8)
        ' Cancel gives False instead of a range, and nothing is written.
        If TypeOf oTarget Is Boolean Then Exit Sub
        ' Apostrophes are stripped from the workbook and sheet names before activating them.
        poExcelApp.Workbooks(Replace(oTarget.parent.parent.name, "'", "")).Activate()
        poExcelApp.Sheets(Replace(oTarget.parent.name, "'", "")).Activate()
        poExcelApp.Range(oTarget.address).Select()
        ' The four-cell command row (object type, connection, SQL, PasteTo placeholder) is written
        ' only when the target is in column A; elsewhere a warning is shown and nothing is
        ' written.
        If poExcelApp.Range(oTarget.address).Column = 1 Then
            poExcelApp.Range(oTarget.address).Value = "selbeza.sql"
            poExcelApp.Range(oTarget.address).Offset(0, 1).Value = lsArg1
            poExcelApp.Range(oTarget.address).Offset(0, 2).Value = lsArg2
            poExcelApp.Range(oTarget.address).Offset(0, 3).Value = "PasteTo=SheetNameForDataHere"
        Else
            psEN = "Try to select a cell in 'A' column"
            psPL = "Zaznacz komórkę w kolumne 'A'"
            MsgBox(FMB(), MsgBoxStyle.Exclamation, psApplSelbezaName)
        End If
    End Sub

    ''' <summary>
    ''' Returns the active sheet query's connection text for 1 and its SQL for any other number, or
    ''' "#0GAFQ" on any error, e.g. when the sheet has no query.
    ''' </summary>
    Public Function FGetArgsFromQuery(ByVal liArgNo As Integer) As String
        Dim lsArg1 As String
        Dim lsConnectionString As String
        Dim lsSelect As String
        Dim lsDBQ As String
        Dim oQuery As Object

        '------------------------------------------------------------------
        On Error GoTo L0
        '------------------------------------------------------------------
        If psExcelVerNo >= "12" Then
            ' With list objects on the sheet, the query of the list holding the selection is used;
            ' otherwise the sheet's first QueryTable.
            If poExcelApp.ActiveSheet.ListObjects.Count > 0 Then
                oQuery = poExcelApp.Selection.ListObject.QueryTable
            Else
                oQuery = poExcelApp.ActiveSheet.QueryTables(1)
            End If
        Else
            oQuery = poExcelApp.ActiveSheet.QueryTables(1)
        End If
        '------------------------------------------------------------------
        With oQuery
            lsConnectionString = .Connection
            ' Once the prefix is found, Replace removes every "ODBC;" in the string.
            If UCase(Left(lsConnectionString, 5)) = "ODBC;" Then lsConnectionString = Replace(lsConnectionString, "ODBC;", "")
            ' "; *." sequences are hidden behind a marker so that only the other semicolons get a
            ' line break after them; they are then restored unchanged.
            lsArg1 = Replace(lsConnectionString, "; *.", "xxxxxxxxxx")
            lsArg1 = Replace(lsArg1, ";", ";" & vbCrLf)
            lsArg1 = Replace(lsArg1, "xxxxxxxxxx", "; *.")
            lsSelect = .sql
            lsDBQ = FGetParValue("DBQ", lsArg1, ";")
            'If Excel file is a source, the SQL would start with excel sheet info:
            'SELECT `sheet1$`.Name, `SHEET1$`.Height FROM `..\..\sheetfile.xls`.`sheet1$` sheet1
            If InStr(1, UCase(lsDBQ), ".XLS") > 0 And InStr(1, UCase(lsSelect), ".XLS") = 0 Then
                ' For an .xls DBQ whose name the SQL lacks, DBQ is cut before the extension:
                ' "C:\d\book.xls" becomes "C:\d\book", so "`C:\d\book`." can be stripped from
                ' table references, leaving e.g. `sheet1$`.
                lsDBQ = Mid(lsDBQ, 1, InStr(1, UCase(lsDBQ), ".XLS") - 1)
            End If
            If InStr(1, lsSelect, lsDBQ, CompareMethod.Text) > 0 Then
                lsSelect = Replace(lsSelect, "`" & lsDBQ & "`.", "")
            End If
            ' Listed driver options are dropped, and this call also turns the line breaks into
            ' spaces.
            lsArg1 = FRemoveUnusedParsFromConnStr(lsArg1, "CollatingSequence", "DefaultDir", "FIL", "Deleted", _
             "PageTimeout", "Statistics", "SafeTransactions", "DriverId", "MaxBufferSize" _
             , "MaxScanRows", "Threads", "UserCommitSync")
            ' A DBQ entry is appended when missing, so the result always has one to fill in.
            If InStr(1, UCase(lsArg1), "DBQ=") = 0 Then lsArg1 = lsArg1 & ";DBQ="
            '------------------------------------------------------------------
        End With
        FGetArgsFromQuery = IIf(liArgNo = 1, lsArg1, lsSelect)
        Exit Function
L0:
        FGetArgsFromQuery = ("#0GAFQ")
        Exit Function
    End Function


    Public Sub PWizardGetDataOdbc()

        On Error GoTo L0
        Dim lsArg1 As String = FGetArgsFromQuery(1)
        ' The connection loses its line breaks, the SQL's line breaks become spaces, and quotes
        ' are doubled so both can sit inside formula string literals.
        lsArg1 = Replace(lsArg1, vbCrLf, "")
        Dim lsArg2 As String = FGetArgsFromQuery(2)
        lsArg2 = Replace(lsArg2, vbCrLf, " ")
        lsArg2 = Replace(lsArg2, """", """""")
        '-----
        psEN = "Select a range"
        psPL = "Zaznacz komórkę"
        Dim oTarget = poExcelApp.InputBox(FMB(), psApplSelbezaName, , , , , , 8)
        poExcelApp.Workbooks(Replace(oTarget.parent.parent.name, "'", "")).Activate()
        poExcelApp.Sheets(Replace(oTarget.parent.name, "'", "")).Activate()
        poExcelApp.Range(oTarget.address).Select()
     
        On Error GoTo L0
        ' Each clause keyword and each ", " gets " "&" inserted before it, splitting the SQL into
        ' concatenated literals: "SELECT a, b FROM t" becomes SELECT a "&", b "&"FROM t, which the
        ' formula evaluates to "SELECT a , b FROM t". Because " OR" runs first, ORDER BY is
        ' already split by that step.
        lsArg2 = Replace(lsArg2, " FROM", " ""&""FROM", 1, , vbTextCompare)
        lsArg2 = Replace(lsArg2, " JOIN", " ""&""JOIN", 1, , vbTextCompare)
        lsArg2 = Replace(lsArg2, " WHERE", " ""&""WHERE", 1, , vbTextCompare)
        lsArg2 = Replace(lsArg2, " AND", " ""&""AND", 1, , vbTextCompare)
        lsArg2 = Replace(lsArg2, " OR", " ""&""OR", 1, , vbTextCompare)
        lsArg2 = Replace(lsArg2, " GROUP BY", " ""&""GROUP BY", 1, , vbTextCompare)
        lsArg2 = Replace(lsArg2, " HAVING", " ""&""HAVING", 1, , vbTextCompare)
        lsArg2 = Replace(lsArg2, " ORDER BY", " ""&""ORDER BY", 1, , vbTextCompare)
        lsArg2 = Replace(lsArg2, ", ", " ""&"", ", 1, , vbTextCompare)

        ' The active cell receives an AFnODBC formula whose first argument is the connection with
        ' ";AF.out=v;" appended and whose second is the split SQL.
        poExcelApp.ActiveCell.Formula = "=AFnODBC(""" & lsArg1 & ";AF.out=v;"",""" & lsArg2 & """)"
        Exit Sub
L0:
        ' Any error is shown in a message box, and no formula is written.
        MsgBox(Err.Description, MsgBoxStyle.Critical, psApplSelbezaName)

    End Sub
    '======================================================================
    Function FRemoveUnusedParsFromConnStr(ByVal lsStringToChange As String, ByVal ParamArray laStringsArray() As String)
        Dim lsText As String
        Dim lsPar As String
        Dim lsValue As String
        lsText = Replace(lsStringToChange, vbCrLf, " ")
        For Each lsPar In laStringsArray
            If InStr(1, lsText, lsPar & "=") > 0 Then
                lsValue = FGetParValue(lsPar, lsText, ";")
                lsText = Replace(lsText, lsPar & "=" & lsValue & ";", "", , , vbTextCompare)
            End If
        Next
        FRemoveUnusedParsFromConnStr = lsText

    End Function

End Module
