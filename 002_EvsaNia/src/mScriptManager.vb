' Carries out script commands for the Selbeza script manager. PScriptManagerCommands receives the
' library, object, command and parameter strings and reads named values from the parameters with
' FGetParValue, using ';' as the separator. It handles Message and Restart itself and passes Start
' Script, Wait and Speak to PRunAnotherScript, PWait and PSpeak. Results are not returned: each
' routine writes "OK" or a '#'-prefixed error into psErrorText and user text into psInfoText.
' Messages are set as English and Polish pairs in psEN and psPL before each FMB call. poExcelApp
' runs the timer macro and opens, fills and runs other script workbooks, and pbSilentMode decides
' whether they are activated.
Imports Microsoft.VisualBasic.FileIO
Imports System.Math

Module mScriptManager

''============================================================================================================================
'' mSelbeza Script Manager
''============================================================================================================================

''============================================================================================================================

    ''==========================================
    ''PInfo
    Sub PInfo()

        ' The first pair is stored in psInfoText. The pair is then replaced by the command list,
        ' which is what the message box at the end shows.
        psEN = "OK. Disactivate this line, because it stops the program by showing a message box!"
        psPL = "OK. Deaktywuj tę linię, ponieważ zatrzymuje ona wykonywanie programu!"
        psInfoText = FMB()

        psEN = "Selbeza.ScriptManager offers (command|parameters):" & _
                                          "{{/}}" & _
                                          "{{/}}" & _
                                          "Start | SilentMode={0,1}" & _
               "{{/}}" & _
               "End | no parameters" & _
              "{{/}}" & _
              "{Message} | Text=; Format={0,1,2,3}" & _
              "{{/}}" & _
              "Wait | TimeSeconds=; (If TimeSeconds=-1 > blink a message box - useful if you need stop a code " & _
                     "for just a moment.)"

        psPL = "Selbeza.ScriptManager obsługuje (komendy|parametry):" & _
                                          "{{/}}" & _
                                          "{{/}}" & _
                                          "Start | SilentMode={0,1}" & _
               "{{/}}" & _
               "End | no parameters" & _
              "{{/}}" & _
              "{Message} | Text=; Format={0,1,2,3}" & _
              "{{/}}" & _
              "Wait | TimeSeconds=; (Jeżeli TimeSeconds=-1 wyświetla i zaraz gasi okienko message box - przydatne, " & _
                     "jeśli chcesz zastopować kod tylko na moment.)"
        ' This box is modal, so execution stops here until the user closes it.
        MsgBox(FMB(), MsgBoxStyle.Information, psApplSelbezaName)
    End Sub 'PInfo [End of Sub]  
    ''============================================================================================================================

    ''======================================================
    ''PScriptManagerCommands
    Sub PScriptManagerCommands(ByVal PustyArgument As String, lsLibrary As String, lsObject As String, _
                                 lsCommand As String, lsParameters As String)
        ' One timestamp is taken at entry, so Restart computes the next start from the moment the
        ' command arrived.
        Dim ldCurrentDateTime As DateTime = DateTime.Now
        ' ldDate is only a starting value; the Restart branch overwrites it before it is read.
        Dim ldDate As Date = New Date(ldCurrentDateTime.Year, ldCurrentDateTime.Month, ldCurrentDateTime.Day, 0, 0, 0, 59)
        Dim liAfterSeconds As Long
        Dim lsRestartJobs, lsByUser, lsText, lsFormat As String
        Dim lsRestartFromByUser As String = ""
        Dim lsAfterSeconds As String = ""
        Dim lbTemporaryScriptManagerTests As Boolean = False

        ' lbTemporaryScriptManagerTests is a local set to False, so this trace box appears only if
        ' that line is edited.
        If lbTemporaryScriptManagerTests Then
            MsgBox("mScriptManager.pScriptManagerCommands.Start")
        End If
        ' The error is preset to an unknown-object message. Each branch that completes overwrites
        ' it with "OK" or its own error. A Message call that matches no case, such as Format=1
        ' with empty Text or Format=5, leaves it as set here.
        psEN = "#Unknown object!"
        psPL = "#Nieznany obiekt!"
        psErrorText = FMB()

        ' The word INFO in the object, command or parameters shows the command list and reports
        ' success without dispatching a command. The comparison ignores case.
        If UCase(lsObject) = "INFO" Or UCase(lsCommand) = "INFO" Or UCase(lsParameters) = "INFO" Then
            PInfo()

            psEN = psInfoAboutStoppingScriptEn
            psPL = psInfoAboutStoppingScriptPl
            psInfoText = FMB()
            psErrorText = "OK"
        Else
            Try

                ' Command names are compared upper-cased, so message, Message and MESSAGE all
                ' match.
                If UCase(lsCommand) = "MESSAGE" Then
                    lsText = FGetParValue("Text", lsParameters, ";")
                    lsFormat = FGetParValue("Format", lsParameters, ";")

                    psEN = psInfoAboutStoppingScriptEn
                    psPL = psInfoAboutStoppingScriptPl

                    ' Formats 1, 2 and 3 choose the information, exclamation and critical icons
                    ' and need non-empty Text. Format 4 is handled further down.
                    If lsText <> "" And Len(lsFormat) > 0 Then
                        If Trim(lsFormat) = "1" Then
                            MsgBox(lsText, MsgBoxStyle.Information)
                            psInfoText = FMB()
                            psErrorText = "OK"
                        ElseIf Trim(lsFormat) = "2" Then
                            MsgBox(lsText, MsgBoxStyle.Exclamation)
                            psInfoText = FMB()
                            psErrorText = "OK"
                        ElseIf Trim(lsFormat) = "3" Then
                            MsgBox(lsText, MsgBoxStyle.Critical)
                            psInfoText = FMB()
                            psErrorText = "OK"
                        ElseIf Trim(lsFormat) = "4" Then
                        End If
                    End If

                    ' With no Format, the text is shown in a plain box, even when Text is empty.
                    If lsFormat = "" Then
                        MsgBox(lsText)

                        psEN = psInfoAboutStoppingScriptEn
                        psPL = psInfoAboutStoppingScriptPl
                        psInfoText = FMB()
                        psErrorText = "OK"
                    End If

                    ' Format 4 shows no box. It beeps and puts Text into psInfoText, or a
                    ' beep-only note when Text is empty.
                    If Trim(lsFormat) = "4" Then
                        Beep()
                        If Len(lsText) > 0 Then
                            psInfoText = lsText
                        Else
                            psEN = "$Beep only."
                            psPL = "$Tylko dźwięk"
                            psInfoText = FMB()
                        End If
                        psErrorText = "OK"
                    End If
                ElseIf UCase(lsCommand) = "RESTART" Then

                    ' A missing AfterSeconds means 0. Text that CLng cannot convert raises an
                    ' error, which the Catch reports as #0SMC.
                    lsAfterSeconds = FGetParValue("AfterSeconds", lsParameters, ";")
                    If lsAfterSeconds <> "" Then
                        liAfterSeconds = CLng(lsAfterSeconds)
                    Else
                        liAfterSeconds = 0
                    End If

                    ' Delays under 10 seconds, including 0 and negatives, turn the restart off by
                    ' forcing the delay to 0. For example, AfterSeconds=5 becomes 0, so the next
                    ' start equals now and no next-start text is added.
                    If liAfterSeconds < 10 Then
                        psEN = "Restart OFF. Minimum is 10."
                        psPL = "Restart Wyłączony. Minimalna wartość to 10."
                        psInfoText = FMB()
                        liAfterSeconds = 0
                    Else
                        psInfoText = ""
                    End If

                    ldDate = ldCurrentDateTime.AddSeconds(liAfterSeconds)

                    ' pvNextStartTime is written even when the restart is off.
                    pvNextStartTime = ldDate

                    ' The counter decides whether the add-in's timer macro runs. Without ByUser,
                    ' starting from 0: the first call runs it and sets 1, the second sees 1, runs
                    ' it again and sets 2, and later calls skip it.
                    If piRestartJobCount <= 1 Then
                        poExcelApp.Run("'EvsaNia.xlam'!EvsaNiaOnTimeStart")
                        piRestartJobCount = piRestartJobCount + 1
                    End If
                    ' ByUser=1 adds one more. Starting from 0 with AfterSeconds=30: the macro run
                    ' gives 1 and ByUser gives 2; 2-1=1 is not above 1, so the next start is
                    ' shown. A second such call gives 3, and 3-1=2 reports the limit.
                    lsByUser = FGetParValue("ByUser", lsParameters, ";")
                    If lsByUser = "1" Then
                        piRestartJobCount = piRestartJobCount + 1
                    End If

                    If liAfterSeconds > 0 Then
                        If ((piRestartJobCount) - 1) > 1 Then
                            psEN = "Restart job count exceeds 1."
                            psPL = "Liczba zadań przekracza 1."
                            psInfoText = FMB()
                        Else
                            psEN = "$Next start: "
                            psPL = "$Następne uruchomienie: "

                            ' The time is appended as yyyy-MM-dd HH:mm:ss; 30 seconds after
                            ' 08:00:00 gives 08:00:30.
                            psInfoText = FMB() & Format(pvNextStartTime, "yyyy-MM-dd HH:mm:ss")
                        End If
                    End If
                    psErrorText = "OK"
                ElseIf Replace(UCase(lsCommand), " ", "") = "STARTSCRIPT" Then
                    PRunAnotherScript("", lsLibrary, lsObject, lsCommand, lsParameters)
                ElseIf UCase(lsCommand) = "WAIT" Then
                    PWait("", lsLibrary, lsObject, lsCommand, lsParameters)
                ElseIf UCase(lsCommand) = "SPEAK" Then
                    PSpeak("", lsLibrary, lsObject, lsCommand, lsParameters)
                Else
                    psEN = "#1SMC:Unknown command!"
                    psPL = "#1SMC:Nieznane polecenie!"
                    psErrorText = FMB()
                End If

            Catch excpt As Exception
                ' An exception raised in the branches above ends here with its text after #0SMC.
                ' This includes a failed CLng or an error from the macro call.
                psErrorText = "#0SMC:" & excpt.Message
            End Try
        End If
    End Sub 'PScriptManagerCommands [End of Sub] 
    ''=========================================================================================================

    ''==============================================================
    ''PRunAnotherScript
    '(used by ScriptManager)
    Sub PRunAnotherScript(ByVal PustyArgument As String, lsLibrary As String, lsObject As String, _
                                 lsCommand As String, lsParameters As String)

        Dim lsOpenBySheet, lsOpenSheet, lsLR As String
        Dim lsOpenBySheetSheet As String = ""
        Dim lsFile As String = ""
        Dim lsPath As String = ""
        Dim lsSheet As String = ""
        Dim liFoundAt As Integer
        Dim loWBR, loShR As Object
        Dim liR As Integer
        Dim li As Integer
        Dim liOpenBySheetLastRow As Integer
        Dim lbListBySheet As Boolean = False
        Dim lsListSht, lsParCol1, lsParCol2, lsParCol3, lsParCol4, lsParCol5 As String
        Dim lsV1 As String = ""
        Dim lsV2 As String = ""
        Dim lsV3 As String = ""
        Dim lsV4 As String = ""
        Dim lsV5 As String = ""

        ' Errors below end at ErrHandler as #0RAC plus the error text. The workbook lookup is the
        ' exception and has its own handlers.
        On Error GoTo ErrHandler

        ' lsObject holds the full path of the script workbook, and LoopSht names the sheet to run.
        ' ListSht and ParCol1 to ParCol5 are optional and drive the row loop.
        lsOpenSheet = lsObject
        lsOpenBySheet = FGetParValue("LoopSht", lsParameters, ";")

        lsListSht = FGetParValue("ListSht", lsParameters, ";")

        lsParCol1 = FGetParValue("ParCol1", lsParameters, ";")
        lsParCol2 = FGetParValue("ParCol2", lsParameters, ";")
        lsParCol3 = FGetParValue("ParCol3", lsParameters, ";")
        lsParCol4 = FGetParValue("ParCol4", lsParameters, ";")
        lsParCol5 = FGetParValue("ParCol5", lsParameters, ";")

        If lsOpenSheet = "" Or lsOpenBySheet = "" Then
            psEN = "#A lack of parameters to run this script."
            psPL = "#Za mało parametrów aby uruchomić ten program (skrypt)."
            psErrorText = FMB()
            Exit Sub
        End If

        ' FileDateTime raises an error for a path that does not exist, so a missing file lands at
        ' ErrHandler.
        If Len(FileDateTime(lsOpenSheet)) < 1 Then
            psEN = "#No Script file."
            psPL = "#Brak pliku programu (skryptu)."
            psErrorText = FMB()
            Exit Sub
        End If

        ' Starting the active sheet of the active workbook is refused; the check compares the full
        ' path and the sheet name.
        If (lsOpenSheet = poExcelApp.ActiveWorkbook.FullName) And (lsOpenBySheet = poExcelApp.ActiveSheet.name) Then
            psEN = "#With this command you have to specify an ANOTHER script only."
            psPL = "#Tą komendą można uruchomić tylko INNY skrypt."
            psErrorText = FMB()
            Exit Sub
        End If

        ' Workbooks are looked up by file name, so only the part after the last backslash is kept.
        ' C:\Jobs\Run.xlsm gives Run.xlsm, and a name without a backslash is kept whole because
        ' InStrRev returns 0.
        liFoundAt = InStrRev(lsOpenSheet, "\")
        lsOpenBySheetSheet = Mid(lsOpenSheet, liFoundAt + 1, 1000)

        ' Only a call made with ByUser=1 may open another script; every other call gets the
        ' refusal in the Else branch.
        If FGetParValue("ByUser", lsParameters, ";") = "1" Then
            ' If the workbook is not open, this lookup fails and ErrHandler0 opens it from the
            ' full path.
            On Error GoTo ErrHandler0
            loWBR = poExcelApp.Workbooks(lsOpenBySheetSheet)

            ' In silent mode the workbook and sheet are not activated, so Excel's visible window
            ' stays as it was.
            If pbSilentMode = False Then
                loWBR.activate()
            End If


            On Error GoTo ErrHandler
            loShR = loWBR.sheets(lsOpenBySheet)

            If pbSilentMode = False Then
                loShR.activate()
            End If
            If lsListSht = "" Then

                ' Without a list sheet, the script sheet runs once.
                PStartScript(loShR, "")
            Else
                ' The loop bound is the row count of the list sheet's used range.
                liOpenBySheetLastRow = poExcelApp.Workbooks(lsOpenBySheetSheet).Sheets(lsListSht).usedrange.rows.count

                ' Reading starts at row 2. Column N is read only when ParColN is given, and its
                ' value is written to the cell ParColN names on the script sheet only when
                ' non-empty. For example, ParCol1=B2 with A3 holding North puts North into B2
                ' before row 3 runs.
                For liR = 2 To liOpenBySheetLastRow
                    If Len(lsParCol1) > 0 Then
                        lsV1 = poExcelApp.Workbooks(lsOpenBySheetSheet).Sheets(lsListSht).cells(liR, 1).value
                    End If
                    If Len(lsParCol2) > 0 Then
                        lsV2 = poExcelApp.Workbooks(lsOpenBySheetSheet).Sheets(lsListSht).cells(liR, 2).value
                    End If
                    If Len(lsParCol3) > 0 Then
                        lsV3 = poExcelApp.Workbooks(lsOpenBySheetSheet).Sheets(lsListSht).cells(liR, 3).value
                    End If
                    If Len(lsParCol4) > 0 Then
                        lsV4 = poExcelApp.Workbooks(lsOpenBySheetSheet).Sheets(lsListSht).cells(liR, 4).value
                    End If
                    If Len(lsParCol5) > 0 Then
                        lsV5 = poExcelApp.Workbooks(lsOpenBySheetSheet).Sheets(lsListSht).cells(liR, 5).value
                    End If


                    If Len(lsParCol1) > 0 And Len(lsV1) > 0 Then
                        poExcelApp.Workbooks(lsOpenBySheetSheet).Sheets(loShR.name).range(lsParCol1).value = lsV1
                    End If
                    If Len(lsParCol2) > 0 And Len(lsV2) > 0 Then
                        poExcelApp.Workbooks(lsOpenBySheetSheet).Sheets(loShR.name).range(lsParCol2).value = lsV2
                    End If
                    If Len(lsParCol3) > 0 And Len(lsV3) > 0 Then
                        poExcelApp.Workbooks(lsOpenBySheetSheet).Sheets(loShR.name).range(lsParCol3).value = lsV3
                    End If
                    If Len(lsParCol4) > 0 And Len(lsV4) > 0 Then
                        poExcelApp.Workbooks(lsOpenBySheetSheet).Sheets(loShR.name).range(lsParCol4).value = lsV4
                    End If
                    If Len(lsParCol5) > 0 And Len(lsV5) > 0 Then
                        poExcelApp.Workbooks(lsOpenBySheetSheet).Sheets(loShR.name).range(lsParCol5).value = lsV5
                    End If

                    ' A row runs only if at least one value read from it is non-empty, so blank
                    ' rows are skipped.
                    If Len(lsV1 & lsV2 & lsV3 & lsV4 & lsV5) > 0 Then
                        With loWBR
                            PStartScript(.sheets(lsOpenBySheet), "")
                        End With
                    End If

                Next liR
            End If
        Else
            psEN = "#The script run from an another script or in any automatic mode cannot run the next one."
            psPL = "#Skrypt, uruchomiony przez inny skrypt w trybie automatycznym, nie może uruchamiać już kolejnego skryptu."
            psErrorText = FMB()
            Exit Sub
        End If

        On Error GoTo ErrHandler

        ' SaveChanges=1 saves the script workbook after all runs. Val turns a missing or
        ' non-numeric value into 0, which skips the save.
        If Val(FGetParValue("SaveChanges", lsParameters, ";")) = 1 Then
            loWBR.save()
        End If
        ' AutoClose=1 closes the workbook with False as the save argument, so changes not saved
        ' just above are dropped.
        If Val(FGetParValue("AutoClose", lsParameters, ";")) = 1 Then
            loWBR.close(False)
        End If

        psErrorText = "OK"
        Exit Sub

' Reached only from the workbook lookup. Resume Next continues after that lookup, with loWBR now
' holding the opened workbook.
ErrHandler0:
        'When a file name is wrong
        On Error GoTo ErrHandler1

        loWBR = poExcelApp.Workbooks.Open(lsOpenSheet)

        Resume Next
' ErrHandler0 sets this as the handler while it opens the file. The message names the file, not
' its full path.
ErrHandler1:
        psEN = "#2RAC:The script file is closed: "
        psPL = "#2RAC:Plik skryptu jest zamknięty: "
        psErrorText = FMB() & lsOpenBySheetSheet
        Exit Sub
ErrHandler:
        psErrorText = "#0RAC:" & Err.Description
    End Sub 'PRunAnotherScript [End of Sub] 
    ''===================================================================================================================================================


    ''==============================================
    ''PWait
    Sub PWait(ByVal PustyArgument As String, lsLibrary As String, lsObject As String, _
                                 lsCommand As String, lsParameters As String)
        Dim lsTimeSeconds As String = ""
        Dim ldTimeSeconds As Double = 1

        On Error GoTo ErrHandler

        ' A missing TimeSeconds is treated as 0.
        lsTimeSeconds = FGetParValue("TimeSeconds", lsParameters, ";")
        If lsTimeSeconds = "" Then
            lsTimeSeconds = "0"
        End If

        ' -1 queues an Enter keystroke through Excel before the box opens, so the box closes
        ' almost as soon as it appears.
        If CDbl(lsTimeSeconds) = -1 Then
            poExcelApp.sendkeys("{ENTER}")
            MsgBox("Stop")
        Else
            ' Zero, including a missing value, goes to the Else branch and waits one second. A
            ' positive value waits that long, so 2.5 sleeps 2500 ms. Other negatives do not wait.
            ' Text that CDbl cannot read ends at ErrHandler.
            If CDbl(lsTimeSeconds) <> 0 And CDbl(lsTimeSeconds) <> -1 Then
                ldTimeSeconds = CDbl(lsTimeSeconds) ' as the checks above read it

                If ldTimeSeconds > 0 Then
                    System.Threading.Thread.Sleep(CInt(ldTimeSeconds * 1000))
                End If
            Else
                System.Threading.Thread.Sleep(1000)
            End If
        End If

        psErrorText = "OK"

        Exit Sub
ErrHandler:
        psErrorText = "#0W:" & Err.Description
    End Sub 'PWait [End of Sub] 
    ''============================================================================================================================

    ''==============================================
    ''PSpeak
    '' Speaking Text

    Sub PSpeak(ByVal PustyArgument As String, lsLibrary As String, lsObject As String, _
                                 lsCommand As String, lsParameters As String)
        Dim oVoice As Object
        Dim lsText As String = ""

        On Error GoTo ErrHandler

        ' A new SAPI voice object is created through COM on each call.
        oVoice = CreateObject("SAPI.SpVoice")

        lsText = FGetParValue("Text", lsParameters, ";")

        ' Empty Text speaks nothing but still reports OK.
        If lsText <> "" Then
            ' Speak with no flags returns only after the text has been spoken.
            oVoice.Speak(lsText)
        End If

        oVoice = Nothing

        psErrorText = "OK"
        Exit Sub
ErrHandler:
        ' A failure to create the voice or to speak ends here as #0S with the error text.
        psErrorText = "#0S:" & Err.Description
    End Sub
    ''=============================================================================================================================

End Module
