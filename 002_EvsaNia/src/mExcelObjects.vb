''' <summary>
''' Drives the Excel application held in poExcelApp from text commands. PExcelObjectsCommands
''' matches a command name, reads that command's arguments from a "Key=value;" parameter string
''' through FGetParValue, acts on the workbook named by lsObject, and reports the outcome in the
''' shared psErrorText, either "OK" or an error text. ConvertToXlsx is reached through that
''' dispatcher and reports in the same way. FGetExcelValue and AFnExternalFileData read a range from
''' a file through a separate hidden Excel instance and return either the value or an error string.
''' Messages are set as psEN/psPL pairs before each FMB call.
''' </summary>
Module mExcelObjects


    ''' <summary>
    ''' Shows the list of supported commands, then offers to open the documentation page through
    ''' PGoToUrl; every path through the Select ends the sub.
    ''' </summary>
    Public Sub PInfo()

        'pfInitializeExcelObjects
        psEN = "OK. Disactivate this line, because it stops the program by showing a message box!" : psPL = "OK. Dezaktywuj tę linię, ponieważ zatrzymuje ona wykonanie programu!" : psInfoText = FMB()
        ' Each {{/}} token separates one entry of the listing; both language texts must be kept in
        ' step when a command is added.
        psEN = "Selbeza.ExcelObjects library offers (command|parameters):{{/}}{{/}}OpenAWorkbook | FileName={{/}}AddASheet | Wbk=; Sht={{/}}SetAValue | Wbk=; Sht=; Rng=;Value={{/}}DeleteASheet | Wbk=; Sht={{/}}DeleteAllSheetsExceptAF | Wbk={{/}}RefreshAll | (opt)Sht={{/}}SaveAWorkbook{{/}}SaveAWorkbookAs | Wbk=; FileName={{/}}CloseAWorkbook | Wbk=; Save={1,0}{{/}}(Waiting for extensions' ideas)"
        psPL = "Biblioteka Selbeza.ExcelObjects oferuje (komenda|parametry):{{/}}{{/}}OpenAWorkbook | FileName={{/}}AddASheet | Wbk=; Sht={{/}}SetAValue | Wbk=; Sht=; Rng=;Value={{/}}DeleteASheet | Wbk=; Sht={{/}}DeleteAllSheetsExceptAF | Wbk={{/}}RefreshAll | (opt)Sht={{/}}SaveAWorkbook{{/}}SaveAWorkbookAs | Wbk=; FileName={{/}}CloseAWorkbook | Wbk=; Save={1,0}{{/}}(Czekamy na pomysły nowych funkcjonalności)"
        ' Yes/No box with No as the default button, so pressing Enter just closes it.
        Select Case MsgBox(FMB(), vbYesNo + vbInformation + vbDefaultButton2, "EvsaNia")

            Case vbYes
                PGoToUrl("http://www.scripttool.example/docs", "")
                Exit Sub

            Case Else
                Exit Sub

        End Select

    End Sub


    ''' <summary>
    ''' lsObject is normally a workbook name, or a file name for the create, open and convert
    ''' commands. Commands are matched case-insensitively, with or without spaces. The result goes
    ''' only to psErrorText: "OK", the default "#Unknown object!" when a command's required
    ''' arguments are missing, "#1EOC:" for an unknown command, or "#0EOC:" plus the runtime error
    ''' text.
    ''' </summary>
    Sub PExcelObjectsCommands(ByVal PustyArgument As String, _
                               ByVal lsObject As String, _
                               ByVal lsCommand As String, _
                               ByVal lsParameters As String)

        Dim lsArgument1 As String = ""
        Dim lsArgument2 As String = ""
        Dim lsArgument3 As String = ""
        Dim lsArgument4 As String = ""
        Dim lsSheetName As String
        Dim liXlFileFormat As Integer
        Dim loSheet
        Dim loQueryTable As Object
        Dim lbDebug As Boolean = False

        ' Prefixing "0" turns a missing Debug into "0", which is False, and "1" into "01", which
        ' is True. A value such as "yes" fails CBool and, under Resume Next, leaves lbDebug False.
        On Error Resume Next : lbDebug = CBool("0" & FGetParValue("Debug", lsParameters, ";"))

        On Error GoTo ErrorHandler

        'Cannot leave psErrorText = "" as it breaks the script: 
        psErrorText = "#Unknown object!" 'Default value will only be left in the case of succes

        ' An empty object means the workbook that contains poEvsaNiaWorksheet. The INFO check
        ' below runs only when lsObject is not empty.
        If UCase(lsObject) = "" Then

            'If object==""
            lsObject = poEvsaNiaWorksheet.parent.name

        Else

            'If sheet or any other object is given
            If UCase(lsObject) = "INFO" Or UCase(lsCommand) = "INFO" Or UCase(lsParameters) = "INFO" Then

                ' Besides the command list, the caller gets the stop-script notice in psInfoText
                ' and "OK" as the result.
                PInfo()

                psEN = psInfoAboutStoppingScriptEn
                psPL = psInfoAboutStoppingScriptPl
                psInfoText = FMB()
                psErrorText = "OK"

                Exit Sub

            End If

        End If

        'Excel
        poExcelApp.DisplayAlerts = False

        If UCase(lsCommand) = "CREATEANDSAVEAS" Or UCase(lsCommand) = "CREATE AND SAVE AS" Then

            ' Example: Path=C:\Data and lsObject=Report.xlsx give C:\Data\Report.xlsx.
            lsArgument1 = FGetParValue("Path", lsParameters, ";")

            ' Adds the separator so the path and the file name in lsObject join into one full
            ' name; with no Path the command does nothing.
            If lsArgument1 <> "" And Right(lsArgument1, 1) <> "\" Then lsArgument1 = lsArgument1 & "\"


            If lsArgument1 <> "" Then

                'kill the file if already exist:
                If Dir(lsArgument1 & lsObject, vbNormal) <> "" Then

                    ' The existing file is removed first so that SaveAs below does not run into a
                    ' file of the same name.
                    Kill(lsArgument1 & lsObject)

                End If

                'fileformat
                lsArgument4 = FGetParValue("FileFormat", lsParameters, ";")

                ' The numeric format passed to SaveAs comes from FFileFormatType, given the target
                ' file name and the FileFormat parameter.
                liXlFileFormat = FFileFormatType(lsObject, lsArgument4)

                Dim wb
                ' The new workbook stays open after it is saved.
                wb = poExcelApp.Workbooks.Add()
                wb.saveas(lsArgument1 & lsObject, liXlFileFormat)

                psInfoText = ""
                psErrorText = "OK"

            End If

        ElseIf UCase(lsCommand) = "OPENAWORKBOOK" Or UCase(lsCommand) = "OPEN A WORKBOOK" Then

            ' Only a Path parameter is read here; lsObject supplies the file name, joined to the
            ' path exactly as in CreateAndSaveAs.
            lsArgument1 = FGetParValue("Path", lsParameters, ";")

            If lsArgument1 <> "" And Right(lsArgument1, 1) <> "\" Then lsArgument1 = lsArgument1 & "\"

            If lsArgument1 <> "" Then

                poExcelApp.Workbooks.Open(lsArgument1 & lsObject)

                psInfoText = ""
                psErrorText = "OK"

            End If


        ElseIf UCase(lsCommand) = "SAVEAWORKBOOKAS" Or UCase(lsCommand) = "SAVE A WORKBOOK AS" Then

            'Arguments--------------------------------------------
            lsArgument1 = lsObject 'Wbk
            lsArgument2 = FGetParValue("FileName", lsParameters, ";")
            lsArgument3 = FGetParValue("FileType", lsParameters, ";")
            'Arguments--------------------------------------------

            If lsArgument1 <> "" Then

                ' The file format is derived from the new file name and the FileType parameter,
                ' both taken from the parameter string.
                liXlFileFormat = FFileFormatType(lsArgument2, lsArgument3)

                If lbDebug = True Then

                    MsgBox("mExcelObjects.pExcelObjectsCommands.Info: type=" & liXlFileFormat)

                End If

                poExcelApp.Workbooks(lsArgument1).SaveAs(lsArgument2, liXlFileFormat)

                'End of the command
                psErrorText = "OK"

            End If

            'CloseAWorkbook
        ElseIf UCase(lsCommand) = "CLOSEAWORKBOOK" Or UCase(lsCommand) = "CLOSE A WORKBOOK" Then

            'Arguments--------------------------------------------
            lsArgument1 = lsObject 'Wbk
            lsArgument2 = FGetParValue("Save", lsParameters, ";")

            If lsArgument2 = "" Then lsArgument2 = "1"
            'Arguments--------------------------------------------

            If lsArgument1 <> "" Then

                ' Save defaults to "1", and CInt passes 1 or 0 as Close's SaveChanges argument, so
                ' by default changes are saved. A non-numeric value makes CInt raise an error that
                ' lands in ErrorHandler.
                poExcelApp.Workbooks(lsArgument1).Close(CInt(lsArgument2))

                'End of the command
                psErrorText = "OK"

            End If

        ElseIf UCase(lsCommand) = "CALCULATE" Then

            'Arguments--------------------------------------------
            lsArgument1 = lsObject            'Wbk
            lsArgument2 = FGetParValue("Sht", lsParameters, ";")
            'Arguments--------------------------------------------

            If lsArgument1 = "" Then

                ' The active workbook is only used when Sht is given; otherwise the whole
                ' application recalculates.
                lsArgument1 = poExcelApp.ActiveWorkbook.Name

            End If

            If lsArgument2 <> "" Then

                poExcelApp.Workbooks(lsArgument1).Sheets(lsArgument2).calculate()

            Else

                ' Application-level Calculate covers all open workbooks, not just lsArgument1.
                poExcelApp.Calculate()

            End If

            'End of the command
            psErrorText = "OK"


        ElseIf UCase(lsCommand) = "PRINT" Then

            'Arguments--------------------------------------------
            lsArgument1 = lsObject                         'Wbk=''
            lsArgument2 = FGetParValue("Sht", lsParameters, ";")  'Sht=AF_RAP
            lsArgument3 = FGetParValue("Fmt", lsParameters, ";")  'pdf
            lsArgument4 = FGetParValue("FullName", lsParameters, ";")
            'Arguments--------------------------------------------

            If lsArgument1 = "" Then

                lsArgument1 = poExcelApp.ActiveWorkbook.Name

            End If

            ' A PDF export needs Sht, Fmt=pdf and FullName; any other combination falls through
            ' and leaves the default error text.
            If lsArgument2 <> "" And UCase(lsArgument3) = "PDF" And lsArgument4 <> "" Then

                'pdf
                poExcelApp.Workbooks(lsArgument1).Sheets(lsArgument2).ExportAsFixedFormat(Type:=Excel.XlFixedFormatType.xlTypePDF, Filename:=lsArgument4, Quality:=0, IncludeDocProperties:=True, IgnorePrintAreas:=False, OpenAfterPublish:=False)

                psErrorText = "OK"

            ElseIf lsArgument2 <> "" And (UCase(lsArgument3) = "XLSX" Or UCase(lsArgument3) = "XLS") And lsArgument4 <> "" Then

                poExcelApp.DisplayAlerts = False

                With poExcelApp.Workbooks(lsArgument1)

                    ' Copy with no target puts the sheet into a new workbook, which becomes the
                    ' active one, so the next two blocks act on that copy.
                    .sheets(lsArgument2).copy()

                End With

                With poExcelApp.ActiveWorkbook

                    ' Format 51 is passed for both the XLSX and the XLS choice; the sixth
                    ' positional argument is CreateBackup.
                    .SaveAs(lsArgument4, 51, , , , False)

                End With

                '----------
                With poExcelApp.ActiveWorkbook

                    ' The temporary copy is closed without saving again, because SaveAs has
                    ' already written it.
                    .Close(False)

                End With

                'End of the command
                psErrorText = "OK"

            End If

        ElseIf UCase(lsCommand) = "REFRESHALL" Or UCase(lsCommand) = "REFRESH ALL" Then

            lsArgument1 = lsObject                     'Wbk=
            lsArgument2 = FGetParValue("Sht", lsParameters, ";")

            If lsArgument1 <> "" Then

                If lsArgument2 <> "" Then

                    For Each loQueryTable In poExcelApp.Workbooks(lsArgument1).Worksheets(lsArgument2).ListObjects
                        ' Turning off background querying makes Refresh wait until the data
                        ' arrives, so the next step sees refreshed tables.
                        loQueryTable.QueryTable.BackgroundQuery = False
                        loQueryTable.QueryTable.Refresh()
                    Next

                    For Each loQueryTable In poExcelApp.Workbooks(lsArgument1).Worksheets(lsArgument2).QueryTables
                        ' Passing False refreshes each sheet-level query table synchronously as
                        ' well.
                        loQueryTable.Refresh(False)
                    Next

                Else

                    ' Without Sht, background querying is switched off on every table in the
                    ' workbook before RefreshAll, so that RefreshAll also waits for those tables.
                    For Each loSheet In poExcelApp.Workbooks(lsArgument1).Worksheets
                        For Each loQueryTable In loSheet.ListObjects
                            loQueryTable.QueryTable.BackgroundQuery = False
                        Next
                    Next

                    poExcelApp.Workbooks(lsArgument1).RefreshAll()

                End If

                'End of the command
                psErrorText = "OK"

            End If

        ElseIf UCase(lsCommand) = "SAVEAWORKBOOK" Or UCase(lsCommand) = "SAVE A WORKBOOK" Then

            'SAVEALLSTUFF
            lsArgument1 = lsObject                     'Wbk=

            If lsArgument1 <> "" Then

                poExcelApp.Workbooks(lsArgument1).Save()

                'End of the command
                psErrorText = "OK"

            End If

        ElseIf UCase(Replace(lsCommand, " ", "")) = "SETPRINTAREA" Then

            ' Removing spaces lets "Set Print Area" and "SETPRINTAREA" both match.
            lsArgument1 = lsObject
            lsArgument2 = FGetParValue("Sht", lsParameters, ";")
            lsArgument3 = FGetParValue("Rng", lsParameters, ";")


            If Len(lsArgument1) = 0 Then

                lsArgument1 = poExcelApp.ActiveWorkbook.Name

            End If

            If Len(lsArgument2) > 0 Then

                If Len(lsArgument3) > 0 Then

                    ' PrintArea is set through ActiveSheet, so the workbook and then the sheet
                    ' must be activated first and in this order. This branch reports "OK" even
                    ' when Sht or Rng is missing.
                    poExcelApp.Workbooks(lsArgument1).Activate()

                    poExcelApp.ActiveWorkbook.Sheets(lsArgument2).activate()

                    poExcelApp.ActiveSheet.PageSetup.PrintArea = lsArgument3

                End If

            End If

            'End of the command
            psErrorText = "OK"

        ElseIf UCase(lsCommand) = "ADDASHEET" Or UCase(lsCommand) = "ADD A SHEET" Then

            'ADDASHEET
            'Arguments--------------------------------------------
            lsArgument1 = lsObject                           'Wbk=Arkusz1.xlsm
            lsArgument2 = FGetParValue("Sht", lsParameters, ";")  'Sht=AF_NEW
            lsArgument3 = FGetParValue("After", lsParameters, ";")  'After=AF_OLD
            'Arguments--------------------------------------------

            If lsArgument1 <> "" And lsArgument2 <> "" Then
                If lsArgument3 = "" Then
                    ' Without After, the sheet is inserted before the active sheet. The new sheet
                    ' becomes active either way, which is what the rename below relies on.
                    poExcelApp.Workbooks(lsArgument1).Sheets.Add()
                Else
                    ' The second argument of Sheets.Add is After, so the first is left empty.
                    poExcelApp.Workbooks(lsArgument1).Sheets.Add(, poExcelApp.Workbooks(lsArgument1).Sheets(lsArgument3))
                End If
                poExcelApp.Workbooks(lsArgument1).ActiveSheet.name = lsArgument2

                'End of the command
                psErrorText = "OK"

            End If

        ElseIf UCase(lsCommand) = "DELETEASHEET" Or UCase(lsCommand) = "DELETE A SHEET" Then

            'DELETEASHEET
            'Arguments--------------------------------------------
            lsArgument1 = lsObject                           'Wbk=Arkusz1.xlsm
            lsArgument2 = FGetParValue("Sht", lsParameters, ";")  'Sht=AF_UDZIALY

            If lsArgument1 <> "" Then

                ' Sht is not checked for emptiness here, unlike Wbk.
                poExcelApp.Workbooks(lsArgument1).Sheets(lsArgument2).Delete()

                'End of the command
                psErrorText = "OK"

            End If

        ElseIf Replace(UCase(lsCommand), " ", "") = "DELETEALLSHEETSEXCEPTAF" Then

            'Arguments--------------------------------------------
            lsArgument1 = lsObject                           'Wbk=Arkusz1.xlsm

            If lsArgument1 <> "" Then

                For Each loSheet In poExcelApp.Workbooks(lsArgument1).Sheets
                    ' Names are compared in upper case, so the patterns below match regardless of
                    ' case.
                    lsSheetName = UCase(loSheet.name)
                    ' Kept sheets: any name starting with AF (which also covers "AF" itself),
                    ' ending in _AF, containing _AF_, or starting with GR_, !, _, # or a dot.
                    ' Example: "af_report" and "GR_1" stay, while "Data" is deleted.
                    If lsSheetName = "AF" Or _
                            Left(lsSheetName, 2) = "AF" Or _
                            Right(lsSheetName, 3) = "_AF" Or _
                            InStr(1, lsSheetName, "_AF_") > 0 Or _
                            InStr(1, lsSheetName, "GR_") = 1 Or _
                            InStr(1, lsSheetName, "!") = 1 Or _
                            InStr(1, lsSheetName, "_") = 1 Or _
                            InStr(1, lsSheetName, "#") = 1 Or _
                            InStr(1, lsSheetName, ".") = 1 Then
                        'DoNothing
                    Else
                        ' The deletion does not prompt because DisplayAlerts was switched off
                        ' before the commands ran.
                        loSheet.delete()
                    End If
                Next

                'End of the command
                psErrorText = "OK"

            End If


        ElseIf UCase(lsCommand) = "SETAVALUE" Or UCase(lsCommand) = "SET A VALUE" Then

            'SETA VALUE
            'Arguments--------------------------------------------
            lsArgument1 = lsObject                             'Wbk=Arkusz1.xlsm
            lsArgument2 = FGetParValue("Sht", lsParameters, ";")    'Sht=Arkusz1
            lsArgument3 = FGetParValue("Rng", lsParameters, ";")    'Rng=CV
            lsArgument4 = FGetParValue("Value", lsParameters, ";")  'Value=nazwa pliku
            'Arguments--------------------------------------------

            If lsArgument1 <> "" And lsArgument2 <> "" And lsArgument3 <> "" And lsArgument4 <> "" Then

                ' All four arguments are required, so this command cannot clear a cell. The value
                ' is written as text from the parameter string.
                poExcelApp.Workbooks(lsArgument1).Sheets(lsArgument2).range(lsArgument3).value = lsArgument4

                psErrorText = "OK"

            End If

        ElseIf UCase(lsCommand) = "CONVERTTOXLSX" Or _
                    UCase(lsCommand) = "CONVERT TO XLSX" Then

            ' ConvertToXlsx sets psErrorText itself and keeps its own error handling.
            ConvertToXlsx(lsObject, lsParameters)

        Else

            psEN = "#1EOC:Unknown command!"
            psPL = "#1EOC:Nieznana komenda!"

            psErrorText = FMB()

        End If

        Exit Sub

ErrorHandler:

        ' The Err description is kept after the "#0EOC:" prefix, so callers can tell runtime
        ' failures from "#1EOC:" unknown commands.
        psErrorText = "#0EOC:" & Err.Description

        If lbDebug = True Then MsgBox(psErrorText)

    End Sub


    ''' <summary>
    ''' Opens the workbook in a new, hidden Excel instance rather than poExcelApp, reads the range,
    ''' then closes the workbook without saving and quits. A multi-cell range comes back as the
    ''' array that Range.Value gives.
    ''' </summary>
    Function FGetExcelValue(ByVal lsWbkName As String, _
                             ByVal lsShtName As String, _
                             ByVal lsRngAddr As String) As Object

        'Arguments--------------------------------------------

        On Error GoTo ErrorHandler

        Dim objExcel As Object
        objExcel = CreateObject("Excel.Application")

        'SetVisible=0
        objExcel.Visible = False

        Dim objWbk As Object
        objWbk = objExcel.Workbooks.Open(lsWbkName)

        Dim objSht As Object
        objSht = objWbk.Sheets(lsShtName)

        Dim objRng As Object
        objRng = objSht.Range(lsRngAddr)

        ' The value is copied out before the workbook is closed, because the range object cannot
        ' be read afterwards.
        FGetExcelValue = objRng.Value

        objWbk.Close(False)

        objExcel.Quit()

        GoTo SkipErrorHandlerUsage

ErrorHandler:

        ' On failure the error text is returned as the value itself, prefixed with "#0:", and the
        ' hidden instance is closed too.
        FGetExcelValue = "#0:" & Err.Description
        If Not IsNothing(objWbk) Then objWbk.Close(False)
        If Not IsNothing(objExcel) Then objExcel.Quit()


SkipErrorHandlerUsage:

        ' Releasing both references on every path lets the separate Excel process end.
        objExcel = Nothing
        objWbk = Nothing

    End Function

    ''' <summary>
    ''' Converts the file named in lsFileToConvertName and saves it under SaveAs, or under the
    ''' source name plus "_converted.xlsx" when no SaveAs is given. Excel's alerts, screen updating
    ''' and status bar are changed for the run and restored on every exit.
    ''' </summary>
    Sub ConvertToXlsx(ByVal lsFileToConvertName As String, ByVal lsParameters As String)

        'Arguments--------------------------------------------
        Dim liCounter As Integer
        Dim lsFileName As String = ""
        'Arguments--------------------------------------------

        Dim wb, sh
        Dim lsSaveAsFullPath As String

        On Error GoTo ErrorHandler

        With poExcelApp

            .DisplayAlerts = False
            .ScreenUpdating = False

            .StatusBar = "Converting to XLSX ..."

        End With

        ' A web address with no SaveAs takes the empty branch below and ends in the "#1CTX"
        ' missing-argument message.
        lsSaveAsFullPath = FGetParValue("SaveAs", lsParameters, ";")  'SaveAs=classifieds.xlsx

        'Logic
        If lsSaveAsFullPath = "" And (InStr(1, lsFileToConvertName, "http://", CompareMethod.Text) > 0 Or InStr(1, lsFileToConvertName, "https://", CompareMethod.Text) > 0) Then

            'do not save, just copy of the data?

        Else

            If lsSaveAsFullPath = "" Then
                ' Example: a source "C:\in\data.csv" with no SaveAs becomes
                ' "C:\in\data.csv_converted.xlsx".
                lsFileName = lsFileToConvertName & "_converted.xlsx"
            Else
                lsFileName = lsSaveAsFullPath
            End If


            'If XML then change FileFormat!------------------------------------
            If UCase(Right(lsFileToConvertName, 4)) = ".XML" Then

                ' An .xml source is opened with OpenXML, and the result is saved directly with no
                ' header row added.
                wb = poExcelApp.Workbooks.OpenXML(lsFileToConvertName, , 2)

                wb.SaveAs(FileName:=lsFileName, FileFormat:=51, Password:="", WriteResPassword:="", ReadOnlyRecommended:=False, CreateBackup:=False)

                'Then convert it to XLSX!------------------------------------ 
            Else

                wb = poExcelApp.Workbooks.Open(lsFileToConvertName)

                For Each sh In wb.worksheets

                    ' The inserted row becomes the header row, and every data row moves down by
                    ' one.
                    sh.Rows(1).Insert()

                    ' Headers F1, F2 and so on are written, one for each column of the sheet's
                    ' used range; for example, three used columns give F1, F2 and F3 in the first
                    ' three cells of row 1.
                    For liCounter = 1 To sh.UsedRange.Columns.Count

                        sh.Cells(1, liCounter).value = "F" & liCounter

                    Next

                Next

                wb.SaveAs(FileName:=lsFileName, FileFormat:=51, Password:="", WriteResPassword:="", ReadOnlyRecommended:=False, CreateBackup:=False)

            End If

            ' The converted workbook is closed without saving again, because SaveAs has already
            ' written the file.
            wb.Close(False)

            psErrorText = "OK"

            GoTo SkipErrorHandlerUsage

        End If

        ' Reached only through the web-address case above; the conversion branch jumps past it.
        psEN = "#1CTX: Bad or missing 'SaveAs=' argument"
        psPL = "#1CTX: Brak argumentu 'SaveAs='"
        psErrorText = FMB()

        GoTo SkipErrorHandlerUsage

ErrorHandler:

        psErrorText = "#0CTX:" & Err.Description

SkipErrorHandlerUsage:

        ' Runs after success, failure and the missing-argument case alike. Setting StatusBar to
        ' False hands the status bar back to Excel.
        With poExcelApp
            .DisplayAlerts = True
            .ScreenUpdating = True
            .StatusBar = False
        End With

        wb = Nothing

    End Sub


    ''' <summary>
    ''' The values of a range of a closed workbook, as Range.Value gives them, through FGetExcelValue.
    ''' </summary>
    Function AFnExternalFileData(ByVal lsFolder As String, ByVal lsFileName As String, ByVal lsShtName As String, ByVal lsRngAddr As String) As Object
        ' A failure comes back as the "#0:" string from FGetExcelValue rather than as an
        ' exception, so callers must check the returned value.
        Return FGetExcelValue(lsFolder & "\" & lsFileName, lsShtName, lsRngAddr)
    End Function
End Module
