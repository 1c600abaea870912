''' <summary>
''' Runs spreadsheet-based scripts. PStartScript0 picks the script sheet, either from an
''' EvsaNiaWorksheet parameter or the active sheet, and hands it to PStartScript. PStartScript reads
''' rows from 11 down, sends each row's columns A to D to the handler matching column A, and writes
''' a status for each row into column E. Module-level state ties these steps together: psErrorText
''' and psInfoText carry each handler's result back, pbSilentMode and psFilesToCloseList last for
''' the whole run, and poEvsaNiaWorksheet points at the running sheet and is given back afterwards.
''' PInfo, PMsgBoxFormShow and PFormInputBoxShow show the messages and dialogs, with psEN and psPL
''' set before each FMB() call that feeds them.
''' </summary>
Module mStartScript

''' <summary>
''' Shows general help as a Yes/No box with No as the default button; only a Yes answer opens the
''' help site through PGoToUrl.
''' </summary>
Sub PInfo()
    Dim liResponse As Int32
    liResponse = MsgBox("This is a main info of " & psApplSelbezaName & " (process manager). " & vbCr &
    "It IS NOT specialized to any library even to " & psApplSelbezaName & "'s library." & vbCr &
    "If you intend to get help from the given library, say name of it AND THEN 'Info' into any left column." & vbCr &
    "Example: Selbeza.ScriptManager | Message | Text=Say hello in a message box. Hello!" & vbCr & vbCr &
    "Full list of commands, info how to use them, advice and samples" & vbCr & vbCr &
    "are ready for You on " & psApplSelbezaName & "'s internet site. You are welcome!" & vbCr & vbCr &
    "Would you like to get more help from " & psApplSelbezaName & " internet site?",
    vbInformation + vbDefaultButton2 + vbYesNo, psApplSelbezaName)
    If liResponse = vbYes Then PGoToUrl("http://scriptsite.example/script", "")
End Sub

''' <summary>
''' Chooses the script sheet: an EvsaNiaWorksheet value in the semicolon-separated lsParameters
''' wins, otherwise the active sheet runs; psMasterScriptSheetName is set for the run and cleared
''' again at Finish on every path.
''' </summary>
Sub PStartScript0(Optional ByVal lsParameters As String = "")
    ' Err1 guards only the read of the active sheet name, so a failure here means there is no
    ' active sheet and the user gets the Err1 message instead of a raw error.
    On Error GoTo Err1
    psMasterScriptSheetName = poExcelApp.ActiveSheet.name
    On Error GoTo Err2
    '-----------Run a specific (named) script---------
    If UCase(Left(poExcelApp.ActiveSheet.name, 4)) = "ACQ_" And UCase(Left(poExcelApp.ActiveWorkbook.Name, 15)) = "AFINCLOUDQUERY_" Then
        PPivotTableDataUpdate()
        Exit Sub
    End If
    Dim lsPar As String
    lsPar = FGetParValue("EvsaNiaWorksheet", lsParameters, ";")
    Dim lsNameSheet As String
    Dim lsNameWorkbook As String
    If lsPar <> "" Then
        ' The EvsaNiaWorksheet parameter holds an address with a workbook part and a sheet part.
        lsNameWorkbook = FGetPartFromAddress("WBK", lsPar)
        lsNameSheet = FGetPartFromAddress("SHT", lsPar)
        ' The extra parentheses pass the sheet as a value, so PStartScript setting its ByRef
        ' parameter to Nothing does not reach back into this call.
        PStartScript((poExcelApp.Workbooks(lsNameWorkbook).Sheets(lsNameSheet)), lsParameters)
    Else
        Dim lbFull As Boolean = False
        'Run the script of currently activated sheet.
        PStartScript((poExcelApp.ActiveSheet), lsParameters)
    End If
    GoTo Finish
Err1:
    psEN = "No active worksheet to start this {{psApplSelbezaName}} procedure."
    psPL = "Brak aktywnego arkusza uniemożliwia uruchomienie tej procedury {{psApplSelbezaName}}."
    MsgBox(FMB(), vbExclamation, psApplSelbezaName)
    GoTo Finish
Err2:
    ' Any later failure, such as a workbook or sheet name from the parameter that does not exist,
    ' is shown with its description and a #0 prefix.
    MsgBox("#0:" & Err.Description, vbCritical, psApplSelbezaName)
Finish:
    psMasterScriptSheetName = ""
End Sub

''' <summary>
''' Only for updating userforms checking
''' </summary>
Sub AF_Msgbox()
    ' pv1 and pv2 are set before the two message texts that name them in {{ }} placeholders; Rnd()
    ' makes pv2 differ from call to call.
    pv1 = 4
    pv2 = Rnd()
    psEN = "Alice {{pv1}} {{/}}has {{pv2}} a cat {{/}}{{/}}in {{psAppSelbezaName}}"
    psPL = "Ala {{pv1}} {{/}}ma {{pv2}} kota {{/}}{{/}}w {{psAppSelbezaName}}"
    MsgBox(FMB(), vbInformation, psApplSelbezaName)
End Sub
''' <summary>
''' Runs one script sheet row by row and reports each row's outcome in column E, then writes a
''' summary row, closes listed files and restores the selection and the shared sheet reference.
''' </summary>
Sub PStartScript(ByRef loScriptSheet As Object, Optional ByVal lsParameters As String = "")
    Dim lsStart As String

    Dim ltPartialTimeTotal As TimeSpan
    Dim ltPartialTimeEnd As Date
    Dim ltPartialTimeNow As Date
    Dim ltPartialTimeValue As TimeSpan
    Dim loCommandColumnA As Object = ""
    Dim loCommandColumnB As Object = ""
    Dim loCommandColumnC As Object = ""
    Dim loCommandColumnD As Object = ""
    ' Script rows begin at row 11; after the loop this index names the row that gets the run's
    ' summary.
    Dim liLineEnd As Long = 11
    Dim liProcessedLinesCount As Long = 0
    ' Per-row status level: 0 for plain success or a comment, 1 for a row with an info text, 2 for
    ' an error; the highest level seen picks the summary cell's fill after the loop.
    Dim liCurrentErrorColor As Integer = 0
    Dim liMaxErrorColor As Integer = 0
    Dim lbExecute As Boolean = False
    Dim lbFinish As Boolean = False
    Dim lbDemoSymbol As Boolean = False
    Dim lsCurrentSheetName As String
    Dim lsFile As String
    Dim lvAllFiles As Object()
    Dim lvFile As String
    Dim lsMomentEnd As Date
    ' Turned on by a Start row when the run parameters hold Debug=1; from then on each stage shows
    ' a MsgBox trace.
    Dim lbTrace As Boolean = False
    ' The sheet of the script that started this one (StartScript), given back when this run ends.
    Dim loOuterScriptSheet As Object = poEvsaNiaWorksheet

    If lbTrace Then MsgBox("pStartScript.Start")
    'Remove \n from parameters
    If InStr(1, lsParameters, vbLf) > 0 Then
        lsParameters = Replace(lsParameters, vbLf, "")
    End If
    On Error GoTo Err2
    ' Both are reset for each run: the close list collects names during the run, and silent mode
    ' is switched on only by a row's Silent=1.
    psFilesToCloseList = ""
    pbSilentMode = False
    If lbTrace Then MsgBox("pStartScript.Silent=" & pbSilentMode)

    If pbSilentMode Then poExcelApp.ScreenUpdating = False
    ' Err3 covers taking over the sheet, reading the active cell and recalculating; a failure
    ' there is reported as the sheet not being a proper script.
    On Error GoTo Err3
    '-----------Run script-----------------
    poEvsaNiaWorksheet = loScriptSheet

    ' The active cell's address is kept so the same address can be reselected on the script sheet
    ' after a non-silent run.
    lsStart = poExcelApp.ActiveCell.Address
    loScriptSheet.calculate()

    On Error GoTo Err2
    If lbTrace Then MsgBox("pStartScript.StartLoop")
    ' And binds tighter than Or, so the loop stops at an empty column A cell, at an End row, or at
    ' row 100 when nothing has executed by then; row 100 itself is then never read.
    Do Until Len(CStr(loScriptSheet.Cells(liLineEnd, 1).Value)) = 0 Or lbFinish Or liLineEnd = 100 And Not lbExecute
        ' With piDemo above zero each row is skipped with chance 1/piDemo: for piDemo = 10, Rnd()
        ' * 10 < 1 holds when Rnd() is below 0.1, about one row in ten; the skipped row gets the
        ' demo text as its error status.
        If piDemo > 0 And Rnd() * piDemo < 1 Then
            psErrorText = "#DEMO version Of " & psApplSelbezaName & " (P=1/" & piDemo & ")"
            GoTo NextLine

        End If
        ltPartialTimeNow = DateTime.Now

        ' Cleared for every row so a handler's result from the row above cannot be taken for this
        ' row's.
        psErrorText = ""
        psInfoText = ""

        loCommandColumnA = loScriptSheet.Cells(liLineEnd, 1).Value
        loCommandColumnB = loScriptSheet.Cells(liLineEnd, 2).Value
        loCommandColumnC = loScriptSheet.Cells(liLineEnd, 3).Value
        loCommandColumnD = loScriptSheet.Cells(liLineEnd, 4).Value

        If InStr(1, loCommandColumnD, vbLf) > 0 Then
            loCommandColumnD = Replace(loCommandColumnD, vbLf, "")
        End If
        ' With ByUser=1 in the run parameters, every row's column D gets ByUser=1 prepended so the
        ' handlers see it too.
        If FGetParValue("ByUser", lsParameters, ";") = "1" Then
            loCommandColumnD = "ByUser=1;" & loCommandColumnD
        End If
        lsCurrentSheetName = ""
        If Len(psMasterScriptSheetName) > 0 And psMasterScriptSheetName <> loScriptSheet.Name Then
            lsCurrentSheetName = lsCurrentSheetName & "; Sht0=" & psMasterScriptSheetName
        End If
        ' Builds the status bar text: master sheet Menu, sheet Main, row 12 and command Message
        ' give '; Sht0=Menu; Sht=Main; Row=12; Cmd=Message...', and Mid from position 3 then drops
        ' the leading '; '. Cmd keeps at most 100 characters, with carriage returns turned into
        ' spaces.
        lsCurrentSheetName = lsCurrentSheetName + "; Sht=" + loScriptSheet.Name + "; Row=" + CStr(liLineEnd) + "; Cmd=" + Left(Replace(loCommandColumnC, vbCr, " "), 100) + "..."

        psEN = "Executing: "
        psPL = "Wykonuję: "
        poExcelApp.StatusBar = FMB() & Mid(lsCurrentSheetName, 3, 1000)
        ' An italic or struck-through column A cell switches the row off, so it gets no variable
        ' substitution and no Silent change.
        If Not loScriptSheet.Cells(liLineEnd, 1).font.italic And Not loScriptSheet.Cells(liLineEnd, 1).font.Strikethrough Then
            loCommandColumnB = FCorrectTextVariable(loCommandColumnB)
            loCommandColumnC = FCorrectTextVariable(loCommandColumnC)
            loCommandColumnD = FCorrectTextVariable(loCommandColumnD)

            ' Line feeds are stripped again after FCorrectTextVariable so the Silent lookup and
            ' the handlers get column D as one line.
            If InStr(1, loCommandColumnD, vbLf) > 0 Then
                loCommandColumnD = Replace(loCommandColumnD, vbLf, "")
            End If

            ' Check and handle 'Silent' parameter
            lsFile = FGetParValue("Silent", loCommandColumnD, ";")
            If lbTrace Then MsgBox("pStartScript.SilentPar=" & lsFile)
            ' Silent=1 turns screen updating off and Silent=0 turns it back on; any other value
            ' keeps the current mode, which carries over to the following rows.
            If lsFile = "1" Then
                pbSilentMode = True
                poExcelApp.ScreenUpdating = False
                If lbTrace Then MsgBox("pStartScript.SilentPar(change)=" & lsFile)
            ElseIf lsFile = "0" Then
                pbSilentMode = False
                poExcelApp.ScreenUpdating = True
                If lbTrace Then MsgBox("pStartScript.SilentPar(change)=" & lsFile)
            End If
        End If

        ' Shows progress by selecting the current row, but only outside silent mode and only once
        ' an earlier row has counted.
        If liProcessedLinesCount > 0 And Not pbSilentMode Then
            If lbTrace Then MsgBox("pStartScript.SelectRow=" & liLineEnd)
            loScriptSheet.activate()
            loScriptSheet.Rows(liLineEnd).Select
        End If

        'Process skipping of the line
        If Not loScriptSheet.Cells(liLineEnd, 1).font.italic And Not loScriptSheet.Cells(liLineEnd, 1).font.Strikethrough Then

            If lbTrace Then MsgBox("pStartScript.ExecuteLine")

            ' Column A is compared in upper case; a COMMENT: prefix, '#' or '@' marks a comment,
            ' which counts as processed only if execution has already started.
            If UCase(Left(loCommandColumnA, 8)) = "COMMENT:" Or Left(loCommandColumnA, 1) = "#" Or Left(loCommandColumnA, 1) = "@" Then
                ' Comment
                psErrorText = "Comment"
            ElseIf (UCase(loCommandColumnA) = "SELBEZA.SCRIPTMANAGER" And UCase(loCommandColumnC) = "START") Or UCase(loCommandColumnA) = "EVSANIASTART" Then
                ' Start beginning of Script
                If FGetParValue("Debug", lsParameters, ";") = "1" Then lbTrace = True
                If lbTrace Then MsgBox("pStartScript.ScriptManager.Start")
                psErrorText = "OK"
                lbExecute = True
            ElseIf (UCase(loCommandColumnA) = "SELBEZA.SCRIPTMANAGER" And UCase(loCommandColumnC) = "END") Or UCase(loCommandColumnA) = "EVSANIAEND" Then
                ' Extend the Script range and end it
                ' SaveChanges and AutoClose apply once the run has written its statuses (below the loop).
                psErrorText = "OK"
                ' lbFinish stops the loop and also keeps liLineEnd on this row, so the summary
                ' lands in column E of the End row.
                lbExecute = True
                lbFinish = True

            ElseIf UCase(Replace(loCommandColumnC, " ", "")) = "SETERRORLOG" Then
                psErrorLog = loCommandColumnB
                psErrorText = "OK"
                lbExecute = True
            ElseIf UCase(loCommandColumnA) = "SELBEZA.SQL" Then
                ' Each handler reports through psErrorText (and psInfoText); only a non-empty
                ' psErrorText turns execution on, so a handler that leaves it empty before Start
                ' leaves the row uncounted.
                Call PSqlCommands("", loCommandColumnB, loCommandColumnC, loCommandColumnD)
                If psErrorText <> "" Then lbExecute = True
            ElseIf UCase(loCommandColumnA) = "SELBEZA.SHELL" Then
                Call PShellCommands("", loCommandColumnA, loCommandColumnB, loCommandColumnC, loCommandColumnD)
                If psErrorText <> "" Then lbExecute = True
            ElseIf UCase(loCommandColumnA) = "SELBEZA.VBA" Then
                Call PVbaCommands("", loCommandColumnB, loCommandColumnC, loCommandColumnD)
                If psErrorText <> "" Then lbExecute = True
            ElseIf UCase(loCommandColumnA) = "SELBEZA.WEBSERVICE" Or UCase(loCommandColumnA) = "AF.WEBSERVICE" Or UCase(loCommandColumnA) = "SELBEZA.INTERNET" Or UCase(loCommandColumnA) = "AF.INTERNET" Then
                Call PInternetCommands("", loCommandColumnB, loCommandColumnC, loCommandColumnD)
                If psErrorText <> "" Then lbExecute = True
            ElseIf UCase(loCommandColumnA) = "SELBEZA.OUTLOOK" Then
                Call POutlookCommands("", loCommandColumnB, loCommandColumnC, loCommandColumnD)
                If psErrorText <> "" Then lbExecute = True
            ElseIf UCase(loCommandColumnA) = "SELBEZA.WORD" Then
                Call PWordCommands("", loCommandColumnB, loCommandColumnC, loCommandColumnD)
                If psErrorText <> "" Then lbExecute = True
            ElseIf UCase(loCommandColumnA) = "SELBEZA.INTERNETEXPLORER" Then
                Call PInternetExplorerCommands("", loCommandColumnB, loCommandColumnC, loCommandColumnD)
                If psErrorText <> "" Then lbExecute = True
            ElseIf UCase(loCommandColumnA) = "SELBEZA.ACCESS" Then
                Call PAccessCommands("", loCommandColumnB, loCommandColumnC, loCommandColumnD)
                If psErrorText <> "" Then lbExecute = True
            ElseIf UCase(loCommandColumnA) = "SELBEZA.EXCELOBJECTS" Or UCase(loCommandColumnA) = "SELBEZA.EXCEL" Then
                Call PExcelObjectsCommands("", loCommandColumnB, loCommandColumnC, loCommandColumnD)
                If psErrorText <> "" Then lbExecute = True
            ElseIf UCase(loCommandColumnA) = "SELBEZA.QUERY" Then
                Call PQueryCommands("", loCommandColumnB, loCommandColumnC, loCommandColumnD)
                If psErrorText <> "" Then lbExecute = True
            ElseIf UCase(loCommandColumnA) = "SELBEZA.SCRIPTMANAGER" Then
                Call PScriptManagerCommands("", loCommandColumnA, loCommandColumnB, loCommandColumnC, loCommandColumnD)
                If psErrorText <> "" Then lbExecute = True

            ElseIf UCase(Right(loCommandColumnA, 8)) = " LIBRARY" Then
                ' A.Library, A.xlsm, libraries
                If lbTrace Then MsgBox("pStartScript.ForeignLibrary")
                ' Column A ending in ' LIBRARY' (in any case) names another library; Left drops
                ' those 8 characters, so 'Tools Library' is passed on as 'Tools'.
                Call PForeignLibraryCommands("", Left(loCommandColumnA, Len(CStr(loCommandColumnA)) - 8), loCommandColumnB, loCommandColumnC, loCommandColumnD)
                If psErrorText <> "" Then lbExecute = True
            End If
            ' Rows that ran get their font colour reset, while switched-off rows below get theme
            ' colour 7, so the two kinds look different on the sheet.
            loScriptSheet.Rows(liLineEnd).font.colorindex = -4105
        Else
            ' INFO is recognised only in switched-off rows, where it shows the general help.
            If UCase(loCommandColumnA) = "INFO" Then
                'Info about the library package (if called from its rows)
                PInfo()
            End If
            loScriptSheet.Rows(liLineEnd).font.themecolor = 7
        End If
NextLine:
        Debug.Print(loScriptSheet.name)
        If lbExecute Then

            'This applies not only to the "execution", but certainly also for simple comments and line errors.

            liProcessedLinesCount = liProcessedLinesCount + 1
            loScriptSheet.calculate()
        End If
        If lbTrace Then MsgBox("pStartScript.FormattingLine")

        ltPartialTimeEnd = DateTime.Now
        ltPartialTimeValue = ltPartialTimeEnd - ltPartialTimeNow
        ' Each row's duration is added into the total shown on the summary row.
        ltPartialTimeTotal = ltPartialTimeTotal + ltPartialTimeValue

        ' Column E is written only once a row has counted; the branches are tried in order, so
        ' Comment wins over OK, and an info text starting with '$' is written without the '$'.
        If liProcessedLinesCount > 0 Then

            With loScriptSheet.Cells(liLineEnd, 5)
                If psErrorText = "Comment" Then
                    ' Comment - green background
                    .entirerow.font.color = -11489280
                    .interior.colorindex = 4
                    .Value = "."
                    .HorizontalAlignment = -4131
                    liCurrentErrorColor = 0
                ElseIf psErrorText = "OK" And psInfoText = "" And Left(psInfoText, 1) <> "$" Then
                    'Save execution time
                    .Value = "'" & Mid(ltPartialTimeValue.ToString, 4, 9)
                    .interior.colorindex = 4
                    .NumberFormat = "#,##0.000"
                    .HorizontalAlignment = -4152
                    liCurrentErrorColor = 0

                ElseIf psErrorText = "OK" And psInfoText <> "" And Left(psInfoText, 1) = "$" Then
                    ' An info text of '$Done' is shown as 'Done' with the success fill and level
                    ' 0.
                    .interior.colorindex = 4
                    .Value = Mid(psInfoText, 2, 1000)
                    .HorizontalAlignment = -4131
                    liCurrentErrorColor = 0

                ElseIf psErrorText = "OK" And psInfoText <> "" And Left(psInfoText, 1) <> "$" Then
                    'Save Query result
                    .interior.colorindex = 6
                    .Value = psInfoText
                    .HorizontalAlignment = -4131
                    .entirerow.hidden = False

                    liCurrentErrorColor = 1
                ElseIf psErrorText <> "OK" And psErrorText <> "" Then
                    'Save Error Code
                    .Value = psErrorText
                    .interior.colorindex = 3
                    .HorizontalAlignment = -4131
                    .entirerow.hidden = False
                    .WrapText = False

                    liCurrentErrorColor = 2
                Else
                    ' Line successfully executed without info - green background
                    .interior.colorindex = 4
                    .Value = "."
                    .HorizontalAlignment = -4131
                    liCurrentErrorColor = 0
                End If
            End With

        End If

        ' Running maximum: levels 0, 1, 0 over three rows leave 1, which gives the summary the
        ' info fill.
        If liCurrentErrorColor > liMaxErrorColor Then liMaxErrorColor = liCurrentErrorColor

        ' At an End row the index stays put, so the summary overwrites that row's status.
        If Not lbFinish Then
            liLineEnd = liLineEnd + 1
        End If
        'Use the error log if set.
        If Len(psErrorLog) > 0 And Len(psErrorText) > 0 And psErrorText <> "OK" And psErrorText <> "Comment" Then
            ' This runs after the column E write because psErrorText is rewritten here into a log
            ' line with a timestamp, the workbook, the sheet and columns A to D before it goes to
            ' SaveToFile.
            psErrorText = Now() & " " & psErrorText & " | " & loScriptSheet.parent.name & " | " & loScriptSheet.name & " | " & loCommandColumnA & " | " & loCommandColumnB & " | " & loCommandColumnC & " | " & loCommandColumnD
            SaveToFile(psErrorLog, psErrorText, "A")
        End If
    Loop

    poExcelApp.StatusBar = False
    ' psFilesToCloseList holds names each preceded by '/'; '/A.xlsx/B.xlsx' splits into A.xlsx and
    ' B.xlsx, and each is closed without saving and removed from the list.
    If Len(psFilesToCloseList) > 1 Then
        If lbTrace Then MsgBox(psFilesToCloseList)
        lvAllFiles = Split(Mid(psFilesToCloseList, 2, 10000), "/")
        For Each lvFile In lvAllFiles
            If lbTrace Then MsgBox(lvFile)
            poExcelApp.Workbooks(lvFile).Close(False)
            psFilesToCloseList = Replace(psFilesToCloseList, "/" & lvFile, "")
        Next
    End If
    ' Set Any background for ending entire row
    If lbTrace Then MsgBox("pStartScript.FormattingWorksheet")
    ' After the loop, liLineEnd is the End row or the first row with an empty column A; its column
    ' E gets the total time, prefixed with a space, and the fill of the highest level.
    If liProcessedLinesCount > 0 Then
        lsMomentEnd = Now()
        With loScriptSheet.Cells(liLineEnd, 5)
            .font.colorindex = -4105
            If liMaxErrorColor = 2 Then
                .interior.colorindex = 3
            ElseIf liMaxErrorColor = 1 Then
                .interior.colorindex = 6
            ElseIf liMaxErrorColor = 0 Then
                .interior.colorindex = 4
            Else
                .interior.colorindex = 0
            End If

            .value = " " & Mid(ltPartialTimeTotal.ToString, 4, 9)
            .HorizontalAlignment = -4152
        End With
        ' The last used row is the first used row plus the row count minus one; for a used range
        ' over rows 3 to 40 that is 3 + 38 - 1 = 40. Old results below the summary row are cleared
        ' so a shorter run leaves no stale statuses; with none below, nothing is cleared.
        If loScriptSheet.UsedRange.Rows(1).Row + loScriptSheet.UsedRange.Rows.Count - 1 > liLineEnd Then
        ' Format with #0 gives plain row numbers, e.g. $E$13:$E$40 when the summary sits on row 12
        ' and the used range ends at row 40.
        With loScriptSheet.Range("$E$" & Format(liLineEnd + 1, "#0") & ":$E$" & Format(loScriptSheet.UsedRange.Rows(1).Row + loScriptSheet.UsedRange.Rows.Count - 1, "#0"))
            If lbTrace Or lbDemoSymbol Then MsgBox("pStartScript.ClearingAddress: " & .address)
            .clearcontents()
            .clearformats()
        End With
        End If
    Else
        ' Nothing counted: only a run started by the user is told that the sheet is not a script;
        ' other callers get no message.
        If FGetParValue("ByUser", lsParameters, ";") = "1" Then
            psEN = "You have run ""Start Script"" procedure from an icon or by a shortcut [F5] (or [Crtl+q]), {{/}}but this sheet (either no one) does not seem to be a proper {{psApplSelbezaName}} program."
            psPL = "Uruchomiłeś procedurę ""Start Script"" ikonką lub skrótem [F5] (lub [Crtl+q]), {{/}}ale ten arkusz (lub jego brak) nie jest poprawnym arkuszem programu (skryptu) {{psApplSelbezaName}}."
            PMsgBoxFormShow(FMB(), psApplSelbezaName)
        End If
    End If

    ' Counts a restart job counter down, never below zero.
    If piRestartJobCount > 0 Then piRestartJobCount = piRestartJobCount - 1
    ' Outside silent mode the script sheet is shown again with the starting address reselected; in
    ' silent mode the master sheet, if one is set, is activated in the active workbook.
    If pbSilentMode = False Then
        loScriptSheet.activate()
        loScriptSheet.Range(lsStart).Select()
    Else
        If Len(psMasterScriptSheetName) > 0 Then
            'If MasterScriptSheet has been active, turn back to it once it has scrolled back in Silent mode.
            poExcelApp.ActiveWorkbook.Sheets(psMasterScriptSheetName).Activate()
        End If
    End If
    ' SaveChanges and AutoClose from the run parameters apply only when an End row was reached;
    ' AutoClose closes the script's workbook without saving, so any save has to come from
    ' SaveChanges, which runs first.
    If lbFinish Then
        If FGetParValue("SaveChanges", lsParameters, ";") = "1" Then
            loScriptSheet.parent.save()
        End If
        If FGetParValue("AutoClose", lsParameters, ";") = "1" Then
            loScriptSheet.parent.close(False)
        End If
    End If
    GoTo FinishSheet
Err2:
    ' Errors after setup are shown with a #0PSS prefix and still pass through FinishSheet.
    MsgBox("#0PSS: " & Err.Description, vbCritical, psApplSelbezaName)
    GoTo FinishSheet
Err3:
    psEN = "You have run ""Start Script"" procedure from an icon or by a shortcut [F5] (or [Crtl+q]), {{/}}but this sheet (or no one) does not seem to be a proper {{psApplSelbezaName}} program."
    psPL = "Uruchomiłeś procedurę ""Start Script"" ikonką lub skrótem [F5] (lub [Crtl+q]), {{/}}ale ten arkusz (lub jego brak) nie jest poprawnym arkuszem programu (skryptu) {{psApplSelbezaName}}."
    PMsgBoxFormShow(FMB(), psApplSelbezaName)
    Exit Sub
FinishSheet:
    ' Gives the shared script-sheet reference back to whatever it held before this run started.
    poEvsaNiaWorksheet = loOuterScriptSheet
    loScriptSheet = Nothing
    lvAllFiles = Nothing
    ltPartialTimeValue = Nothing
    ltPartialTimeTotal = Nothing
    loCommandColumnA = Nothing
    loCommandColumnB = Nothing
    loCommandColumnC = Nothing
    loCommandColumnD = Nothing
End Sub

''' <summary>
''' Shows the help form modally with the prompt in Label5; an empty title falls back to the
''' application name.
''' </summary>
Sub PMsgBoxFormShow(ByVal lsPromptText As String, Optional ByVal lsFormTitle As String = "")
    Dim loForm As New fHelp
    If lsFormTitle = "" Then lsFormTitle = psApplSelbezaName
    ' The application name in the title and label is replaced by psApplSelbezaNameDemo.
    loForm.Text = Replace(lsFormTitle, psApplSelbezaName, psApplSelbezaNameDemo)
    loForm.Label1.Text = Replace(loForm.Label1.Text, psApplSelbezaName, psApplSelbezaNameDemo)
    loForm.Label5.Text = lsPromptText
    loForm.ShowDialog()
    loForm = Nothing
End Sub
''' <summary>
''' Shows the input form modally; poCurrentInputBoxText is emptied first so it starts blank for this
''' dialog, lbHidden sets the form's hidden check box, and an empty title stays empty here.
''' </summary>
Sub PFormInputBoxShow(ByVal lsPromptText As String, Optional ByVal lbHidden As Boolean = False, Optional ByVal lsFormTitle As String = "")
    Dim loForm As New fInputBox
    poCurrentInputBoxText = ""
    loForm.Text = Replace(lsFormTitle, psApplSelbezaName, psApplSelbezaNameDemo)
    loForm.lPrompt.Text = Replace(lsPromptText, psApplSelbezaName, psApplSelbezaNameDemo)
    loForm.cCheckBoxHidden.Checked = lbHidden
    loForm.ShowDialog()
    loForm = Nothing
End Sub

End Module
