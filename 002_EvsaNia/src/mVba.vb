''' <summary>
''' Runs a procedure or function from an Excel macro workbook through the shared poExcelApp object
''' and writes a function's result into a worksheet. PVbaCommands finds the macro file and opens it
''' if it is not already open, adding its name to psFilesToCloseList. It collects up to ten ArgN
''' values, calls Application.Run and reads optional Info4EvsaNia text, then passes the result and
''' the PasteTo, Clear and shaping options to PArrayDataIntoASheet. That method resolves a
''' [Wbk]Sht!Rng target, clears, reshapes, writes and names the block. Both report through the
''' shared psErrorText, which is "OK" on success and otherwise starts with "#", using messages that
''' FMB builds from psEN and psPL; PInfo shows the usage text.
''' </summary>
Module mVba
    '- - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - 
    Public Sub PInfo()

        ' The English and Polish texts are both set before FMB is called to build the message.
        psEN = "Warning! This 'Info' comes from process manager." _
             & "{{/}}It can (should) be followed by 'Info' from the specified VBA library." _
             & "{{/}}{{/}}Selbeza.VBA library offers (object|command|parameters):" _
             & "{{/}}{{/}}{Macro workbook file name} | {Name of procedure or function to run} | Arg1=; Arg2; ...; Arg5=" _
             & "{{/}}(If it is a function, additionally): PasteTo=[{WbkName}]{ShtName}!{RngAddress}" _
             & "{{/}}{{/}}Would you like to get more help from internet site?"
        psPL = "Uwaga! Ta informacja pochodzi od menedżera procesu." _
             & "{{/}}Może ona (powinna) być uzupełniona o 'Info' z konkretnej biblioteki VBA ." _
             & "{{/}}{{/}}Biblioteka Selbeza.VBA oferuje (obiekt|komenda|parametry):" _
             & "{{/}}{{/}}{Nazwa pliku z makrami} | {Nazwa procedury VBA do uruchomienia} | Arg1=; Arg2; ...; Arg5=" _
             & "{{/}}(Jeżeli użyte jako funkcja, dodatkowo): PasteTo=[{WbkName}]{ShtName}!{RngAddress}" _
             & "{{/}}{{/}}Czy potrzebujesz więcej informacji?"
        ' vbDefaultButton2 makes "No" the default, so the help page opens only when the user
        ' actively picks "Yes".
        If MsgBox(FMB, vbYesNo + vbInformation + vbDefaultButton2, psApplSelbezaName) = vbYes Then
            PGoToUrl("http://scripts.example/help", "")
        End If

    End Sub

    '- - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - 
    Public Sub PVbaCommands(ByVal PustyArgument As String, ByVal lsObject As String, ByVal lsCommand As String, ByVal lsParameters As String)
        'Faza Runtime, bez podziału na newralgiczne miejsca.
        Dim lv1 As Object = 0
        Dim lvActiveWorkbook, lvMacroWorkbook As Object
        Dim lsInfo4Vba, lsPasteTo, lsClear, lsTranspose, lsUnpivot, lsName, lsAddLabels As String
        Dim lsObject4Vba, lsCommand4Vba, lsParameters4Vba As String
        Dim liPos As Integer
        Dim lsArg1, lsArg2, lsArg3, lsArg4, lsArg5 As String
        Dim lsArg6, lsArg7, lsArg8, lsArg9, lsArg10 As String
        lsInfo4Vba = ""
        lsPasteTo = ""
        lsClear = ""
        lsTranspose = ""
        lsName = ""
        Dim lbErrorButton As Boolean = False
        ' This stays False here, so the step messages at start, after the run, and at end are
        ' shown only if it is set to True.
        Dim lbDebugEnabled As Boolean = False

        On Error GoTo L3
        ' The active workbook is remembered so that handler L1 can reactivate it after opening the
        ' macro file.
        lvActiveWorkbook = poExcelApp.ActiveWorkbook
        lsObject4Vba = lsObject
        lsCommand4Vba = lsCommand
        lsParameters4Vba = lsParameters
        ' The check ignores case and looks at all three inputs, and execution continues after the
        ' info dialog instead of exiting.
        If UCase(lsObject4Vba) = "INFO" Or UCase(lsCommand4Vba) = "INFO" Or UCase(lsParameters4Vba) = "INFO" Then PInfo()

        'Nie zdefiniowano pliku z makrami
        On Error GoTo L3
        If lbDebugEnabled Then MsgBox("mVba.Start")
        ' An empty object falls back to psStartAddInName.
        If lsObject4Vba = "" Then lsObject4Vba = psStartAddInName
        'Nie zdefiniowano procedury lub funkcji w module VBA do uruchomienia
        If lsCommand4Vba = "" Then
            ' A missing command ends the call before any file check, leaving this text in
            ' psErrorText.
            psEN = "#No command."
            psPL = "#Brak komendy."
            psErrorText = FMB()
            Exit Sub
        End If
        'Nie ma pliku z makrami
        On Error GoTo L0
        ' FileDateTime raises an error for a missing path, and handler L0 resumes at the next
        ' statement.
        If Len(FileDateTime(lsObject4Vba)) < 1 Then
            psEN = "No Macro file."
            psPL = "Brak pliku z makrami."
            psErrorText = FMB()
            Exit Sub
        Else
            ' Only the file name after the last backslash is kept, because Workbooks() and Run
            ' address an open workbook by name, e.g. "C:\Macros\Lib.xlsm" gives "Lib.xlsm"; with
            ' no backslash InStrRev returns 0 and the whole string is kept.
            liPos = InStrRev(lsObject4Vba, "\")
            lsInfo4Vba = Mid(lsObject4Vba, liPos + 1, 1000)
        End If
        ' Each ArgN is looked up by name in the ";"-separated parameters, so their order in the
        ' text does not matter.
        lsArg1 = FGetParValue("Arg1", lsParameters4Vba, ";")
        lsArg2 = FGetParValue("Arg2", lsParameters4Vba, ";")
        lsArg3 = FGetParValue("Arg3", lsParameters4Vba, ";")
        lsArg4 = FGetParValue("Arg4", lsParameters4Vba, ";")
        lsArg5 = FGetParValue("Arg5", lsParameters4Vba, ";")
        lsArg6 = FGetParValue("Arg6", lsParameters4Vba, ";")
        lsArg7 = FGetParValue("Arg7", lsParameters4Vba, ";")
        lsArg8 = FGetParValue("Arg8", lsParameters4Vba, ";")
        lsArg9 = FGetParValue("Arg9", lsParameters4Vba, ";")
        lsArg10 = FGetParValue("Arg10", lsParameters4Vba, ";")
        'Sprawdzic, czy plik z makrami jest (juz) WbkOpen.
        'Jezeli nie jest, to zrobic open!
        On Error GoTo L1
        ' This raises an error when the workbook is not open, so L1 opens it and resumes on the
        ' next line.
        lvMacroWorkbook = poExcelApp.Workbooks(lsInfo4Vba)
        On Error GoTo L3
        If lsArg1 = "" And lsArg2 = "" And lsArg3 = "" And lsArg4 = "" And lsArg5 = "" _
        And lsArg6 = "" And lsArg7 = "" And lsArg8 = "" And lsArg9 = "" And lsArg10 = "" Then
            ' The workbook name is quoted in the Run target so that names containing spaces still
            ' resolve.
            lv1 = poExcelApp.Run("'" & lsInfo4Vba & "'!" & lsCommand4Vba)
        Else
            If lsArg1 <> "" And lsArg2 = "" And lsArg3 = "" And lsArg4 = "" And lsArg5 = "" _
            And lsArg6 = "" And lsArg7 = "" And lsArg8 = "" And lsArg9 = "" And lsArg10 = "" Then
                lv1 = poExcelApp.Run("'" & lsInfo4Vba & "'!" & lsCommand4Vba, lsArg1)
            Else
                If lsArg2 <> "" And lsArg3 = "" And lsArg4 = "" And lsArg5 = "" _
                And lsArg6 = "" And lsArg7 = "" And lsArg8 = "" And lsArg9 = "" And lsArg10 = "" Then
                    lv1 = poExcelApp.Run("'" & lsInfo4Vba & "'!" & lsCommand4Vba, lsArg1, lsArg2)
                Else
                    If lsArg3 <> "" And lsArg4 = "" And lsArg5 = "" _
                    And lsArg6 = "" And lsArg7 = "" And lsArg8 = "" And lsArg9 = "" And lsArg10 = "" Then
                        lv1 = poExcelApp.Run("'" & lsInfo4Vba & "'!" & lsCommand4Vba, lsArg1, lsArg2, lsArg3)
                    Else
                        If lsArg4 <> "" And lsArg5 = "" _
                        And lsArg6 = "" And lsArg7 = "" And lsArg8 = "" And lsArg9 = "" And lsArg10 = "" Then
                            lv1 = poExcelApp.Run("'" & lsInfo4Vba & "'!" & lsCommand4Vba, lsArg1, lsArg2, lsArg3, lsArg4)
                        Else
                            If lsArg5 <> "" _
                            And lsArg6 = "" And lsArg7 = "" And lsArg8 = "" And lsArg9 = "" And lsArg10 = "" Then
                                lv1 = poExcelApp.Run("'" & lsInfo4Vba & "'!" & lsCommand4Vba, lsArg1, lsArg2, lsArg3, lsArg4, lsArg5)
                            Else
                                If lsArg6 <> "" _
                                And lsArg7 = "" And lsArg8 = "" And lsArg9 = "" And lsArg10 = "" Then
                                    lv1 = poExcelApp.Run("'" & lsInfo4Vba & "'!" & lsCommand4Vba, lsArg1, lsArg2, lsArg3, lsArg4, lsArg5, lsArg6)
                                Else
                                    If lsArg7 <> "" _
                                    And lsArg8 = "" And lsArg9 = "" And lsArg10 = "" Then
                                        lv1 = poExcelApp.Run("'" & lsInfo4Vba & "'!" & lsCommand4Vba, lsArg1, lsArg2, lsArg3, lsArg4, lsArg5, lsArg6, lsArg7)
                                    Else
                                        If lsArg8 <> "" _
                                        And lsArg9 = "" And lsArg10 = "" Then
                                            lv1 = poExcelApp.Run("'" & lsInfo4Vba & "'!" & lsCommand4Vba, lsArg1, lsArg2, lsArg3, lsArg4, lsArg5, lsArg6, lsArg7, lsArg8)
                                        Else
                                            If lsArg9 <> "" _
                                            And lsArg10 = "" Then
                                                lv1 = poExcelApp.Run("'" & lsInfo4Vba & "'!" & lsCommand4Vba, lsArg1, lsArg2, lsArg3, lsArg4, lsArg5, lsArg6, lsArg7, lsArg8, lsArg9)
                                            Else
                                                If lsArg10 <> "" Then
                                                    lv1 = poExcelApp.Run("'" & lsInfo4Vba & "'!" & lsCommand4Vba, lsArg1, lsArg2, lsArg3, lsArg4, lsArg5, lsArg6, lsArg7, lsArg8, lsArg9, lsArg10)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        If lbDebugEnabled Then MsgBox(lv1)

        'Milczacy ON ERROR!, gdyż dowolna procedura moze nie miec Info
        On Error Resume Next
        ' Not every macro workbook provides Info4EvsaNia. If the call fails, psInfoText keeps its
        ' previous value.
        psInfoText = poExcelApp.Run(lsInfo4Vba & "!" & "Info4EvsaNia")
        On Error GoTo L3

        ' An explicit PasteTo value takes precedence over one given under the ">" key.
        lsPasteTo = "PasteTo=" & FGetParValue("PasteTo", lsParameters4Vba, ";")
        If lsPasteTo = "PasteTo=" Then lsPasteTo = "PasteTo=" & FGetParValue(">", lsParameters, ";")

        ' Each option is rebuilt as "Key=value" so it can be joined into a parameter string for
        ' PArrayDataIntoASheet.
        lsClear = "Clear=" & FGetParValue("Clear", lsParameters4Vba, ";")
        lsTranspose = "Transpose=" & FGetParValue("Transpose", lsParameters4Vba, ";")
        lsAddLabels = "AddLabels=" & FGetParValue("AddLabels", lsParameters4Vba, ";")
        lsUnpivot = "UnPivot=" & FGetParValue("UnPivot", lsParameters4Vba, ";")
        lsName = "Name=" & FGetParValue("Name", lsParameters4Vba, ";")
        ' The macro has already run at this point; only the pasting of its result is skipped and
        ' reported.
        If lsPasteTo = "PasteTo=" Then
            psEN = "#The UDF function value has not been pasted. 'PasteTo=' parameter not specified. "
            psPL = "#Wartość funkcji użytkownika nie została wklejona do arkusza. Nie został podany parametr 'PasteTo='. "
            psErrorText = FMB()
            Exit Sub
        End If
        ' PArrayDataIntoASheet replaces "OK" with its own text when it refuses or fails.
        psErrorText = "OK"
        ' Array results also receive the Transpose and UnPivot options, while scalar results do
        ' not.
        If IsArray(lv1) Then
            PArrayDataIntoASheet(lv1, lsPasteTo & "; " & lsClear & "; " & lsTranspose & "; " & lsUnpivot & "; " & lsAddLabels & "; " & lsName)
        Else
            'Funkcja zwrócila string
            If Len(CStr(lv1)) > 0 Then
                ' An empty scalar result pastes nothing and leaves psErrorText at "OK".
                PArrayDataIntoASheet(lv1, lsPasteTo & "; " & lsClear & "; " & lsAddLabels & "; " & lsName)
                If lbDebugEnabled Then MsgBox("result: " & lv1)
            End If

        End If
        If lbDebugEnabled Then MsgBox("mVba.End")
        ' Success jumps past the handlers so psErrorText stays as the paste left it.
        GoTo L4

L0:
        ' Used only around the file-existence check, so the error is skipped and execution
        ' continues.
        Resume Next

L1:     'Nie ma wczesniej Open w pliku z makrami
        ' A failure inside this handler jumps to L2 instead of looping back into L1.
        On Error GoTo L2
        poExcelApp.Workbooks.Open(lsObject4Vba)
        ' The opened file is recorded with a "/" separator, so it can be closed later.
        psFilesToCloseList = psFilesToCloseList & "/" & lsInfo4Vba
        lvActiveWorkbook.activate()
        ' Resume Next returns to the line after the Workbooks() lookup that failed.
        Resume Next

L2:     'Błąd Open: mimo, że plik istnieje to nie jest otwarty!!!
        ' pv1 is set before FMB builds the message, matching the {{pv1}} placeholder in both
        ' texts.
        pv1 = lsInfo4Vba
        psEN = "#1:The macro file {{pv1}} is not open."
        psPL = "#1:Plik {{pv1}}, zawierający makra, nie jest otwarty."
        psErrorText = FMB()
        GoTo L4

L3:
        ' Any other runtime error is reported with the "#0:" prefix and then falls through to L4.
        psErrorText = "#0:" & Err.Description

L4:
        lv1 = Nothing

    End Sub

    '- - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - 
    Public Sub PArrayDataIntoASheet( _
            ByVal lvDataToPaste As Object,
            ByVal lsParameters As String)

        'Faza Runtime, bez podziału na newralgiczne miejsca.
        Dim lvWorkbook, lvWorksheet, lvRange As Object
        ' lv1 ends as the range covering everything written, which is the target for the optional
        ' Name.
        Dim lv1 As Object = ""
        Dim lvCalculation, lvH1Array(0) As Object
        Dim lsName As String = ""
        Dim lsWbk, lsSht, lsRng, lsPasteTo, lsClear As String
        Dim liI As Long
        Dim lbTranspose As Boolean = False
        Dim lbAddLabels As Boolean = False
        Dim lbUnpivot As Boolean = False
        Dim lbErrorButton As Boolean = False

        ' The calculation mode is saved and set to manual while pasting. Every exit path
        ' passes through L4, which restores it.
        lvCalculation = poExcelApp.Calculation
        poExcelApp.Calculation = Excel.XlCalculation.xlCalculationManual
        lsPasteTo = FGetParValue("PasteTo", lsParameters, ";")
        If lsPasteTo = "" Then lsPasteTo = FGetParValue(">", lsParameters, ";")

        'WbkName
        On Error GoTo L0
        ' The target address has the form [Wbk]Sht!Rng; an unknown workbook falls back to the
        ' active one through L0.
        lsWbk = FGetPartFromAddress("WBK", lsPasteTo)
        lvWorkbook = poExcelApp.Workbooks(lsWbk)
        'ShtName: Jesli nie ma, to dodac nowy arkusz
        On Error GoTo L1
        lsSht = FGetPartFromAddress("SHT", lsPasteTo)
        ' A missing sheet is created under the requested name by L1.
        lvWorksheet = lvWorkbook.Worksheets(lsSht)
        'RngName
        On Error GoTo L2
        lsRng = FGetPartFromAddress("RNG", lsPasteTo)
        If lsRng = "" Then lsRng = "A1"
        lvRange = lvWorksheet.range(Replace(lsRng, "+", ""))

        'Skasowanie zawartosci obszaru programu, jezeli to on
        'Jezeli plus, to po _+. Jezeli 'Clear', to po nadpisaniu
        On Error GoTo L3
        ' Column 7 is G, so any target starting in A:F of the program sheet is refused and nothing
        ' is written.
        If lvWorksheet.name = poEvsaNiaWorksheet.name And lvWorkbook.name = poEvsaNiaWorksheet.parent.name _
        And lvRange.column < 7 Then
            psEN = "#Pasting values into columns 'A:F' of the active program sheet of {{psApplSelbezaName}}{{/}}" _
                  & " is blocked to avoid program changes."
            psPL = "#Wklejanie wartości w kolumny 'A:F' aktywnego programu {{psApplSelbezaName}}{{/}}" _
                  & " jest zablokowane, żeby uniknąć nadpisania kodu programu."
            psErrorText = FMB()
            GoTo L4
        End If
        If Right(lsRng, 1) = "+" Then
            lsRng = Left(lsRng, Len(lsRng) - 1)
            lvWorksheet.Range(lsRng).CurrentRegion.ClearContents()
        End If

        On Error GoTo L3
        lsClear = FGetParValue("Clear", lsParameters, ";")
        ' With no Clear value, mode 3 applies: 1 clears the target range, 2 its current region, 3
        ' the used range, 4 deletes all cells, and 0 clears nothing.
        If lsClear = "" Then lsClear = "3"
        If lsClear = "0" Then
            'Nic. Domyślnie.
        Else
            'Przed nadpisaniem program
            If lsClear = "1" Then lvWorksheet.Range(lsRng).ClearContents()
            'Przed nadpisaniem program_
            If lsClear = "2" Then lvWorksheet.Range(lsRng).CurrentRegion.ClearContents()
            'Przed nadpisaniem cały arkusz.
            If lsClear = "3" Then
                ' On the program sheet its columns A:F stay: only the columns from G on are cleared.
                If lvWorksheet.name = poEvsaNiaWorksheet.name And lvWorkbook.name = poEvsaNiaWorksheet.parent.name Then
                    ' G:XFD runs to the last worksheet column, so A:F of the program sheet stay
                    ' untouched.
                    lvWorksheet.Range("G:XFD").ClearContents
                Else
                    lvWorksheet.usedrange.cells.ClearContents
                End If
            End If
            'Przed nadpisaniem cały arkusz.
            If lsClear = "4" Then
                lvWorksheet.cells.delete
            End If
        End If

        'Transpose
        On Error Resume Next
        ' Prefixing "0" turns an absent value into "0", which is False, and "1" into "01", which
        ' converts as 1, which is True; a value that cannot convert raises an error that Resume
        ' Next skips, leaving False.
        lbTranspose = "0" & FGetParValue("Transpose", lsParameters, ";")
        lbUnpivot = "0" & FGetParValue("UnPivot", lsParameters, ";")
        lbAddLabels = "0" & FGetParValue("AddLabels", lsParameters, ";")
        lsName = FGetParValue("Name", lsParameters, ";")
        On Error GoTo L3
        If IsArray(lvDataToPaste) Then
            ' UnPivot takes precedence, so Transpose is ignored when both are set.
            If lbUnpivot Then
                lvDataToPaste = FUnpivot2(lvDataToPaste)
            Else
                If lbTranspose Then
                    lvDataToPaste = FTranspose(lvDataToPaste)
                End If
            End If
            If lbAddLabels Then
                ' One label is made per column, starting at "F1", e.g. three columns with index 0
                ' to 2 give F1, F2, F3.
                ReDim lvH1Array(UBound(lvDataToPaste, 2))
                For liI = 0 To UBound(lvDataToPaste, 2)
                    lvH1Array(liI) = "F" & liI + 1
                Next
                lvWorksheet.range(lvWorksheet.Range(lsRng), lvWorksheet.Range(lsRng).offset(0, UBound(lvDataToPaste, 2) - LBound(lvDataToPaste, 2))).value = lvH1Array

                ' The data block starts one row below the labels and has the same width.
                lvWorksheet.range(lvWorksheet.Range(lsRng).offset(1, 0), lvWorksheet.Range(lsRng).offset(UBound(lvDataToPaste, 1) - LBound(lvDataToPaste, 1) + 1, UBound(lvDataToPaste, 2) - LBound(lvDataToPaste, 2))).value = lvDataToPaste
                ' The named range spans the label row plus all data rows.
                lv1 = lvWorksheet.range(lvWorksheet.Range(lsRng), lvWorksheet.Range(lsRng).offset(UBound(lvDataToPaste, 1) - LBound(lvDataToPaste, 1) + 1, UBound(lvDataToPaste, 2) - LBound(lvDataToPaste, 2)))
            Else
                ' Offsetting by rows-1 and columns-1 sizes the range to the array exactly, e.g. a
                ' 3x2 array at B2 fills B2:C4.
                lv1 = lvWorksheet.range(lvWorksheet.Range(lsRng), lvWorksheet.Range(lsRng).offset(UBound(lvDataToPaste, 1) - LBound(lvDataToPaste, 1), _
                           UBound(lvDataToPaste, 2) - LBound(lvDataToPaste, 2)))
                lv1.value = lvDataToPaste
            End If
        Else
            'Jedna wartość

            If lbAddLabels Then
                ' A single value with labels becomes a header "F1" with the value in the cell
                ' below it.
                lvWorksheet.Range(lsRng).value = "F" & 1
                lvWorksheet.Range(lsRng).offset(1, 0).value = lvDataToPaste
                lv1 = lvWorksheet.range(lvWorksheet.Range(lsRng), lvWorksheet.Range(lsRng).offset(1, 0))
            Else
                lvWorksheet.Range(lsRng).value = lvDataToPaste
                lv1 = lvWorksheet.Range(lsRng)
            End If

        End If
        ' The name covers the whole written block, including any label row.
        If Len(lsName) > 0 Then lv1.name = lsName

        ' Only reaching this point sets "OK", because each handler path either resumes here or
        ' sets its own text.
        psErrorText = "OK"
        GoTo L4

L0:     'BŁĄD WBK
        lvWorkbook = poExcelApp.ActiveWorkbook
        Resume Next

L1:     'BŁĄD SHT
        ' The new sheet takes the name taken from the address, and Resume Next continues with the
        ' range lookup.
        lvWorksheet = lvWorkbook.Sheets.Add
        lvWorksheet.name = lsSht
        Resume Next

L2:     'BŁĄD RNG
        ' An invalid range address falls back to A1.
        lsRng = "A1"
        Resume Next

L3:
        'BŁĄD ZAPISU
        psErrorText = "#0:" & Err.Description

L4:
        lvWorksheet = Nothing
        ' The saved mode is restored only if the mode is still manual at exit.
        If poExcelApp.Calculation = Excel.XlCalculation.xlCalculationManual Then
            poExcelApp.Calculation = lvCalculation
        End If

    End Sub

End Module
