Module nEvents
    'Module zawierający procedury zdarzeniowe Excela - wywoływane na podstawie deklaracji WithEvents

    '################################################################################
    Public Sub PDoubleClickEventHandler()
        On Error GoTo ErrorHandler
        'Obsługuje zdarzenie podwójnego kliknięcia PRAWYM przyciskiem myszy.
        Dim llEvent As Boolean
        Dim lsFormula As String
        Dim loCell As Object
        With poExcelApp
            loCell = .ActiveCell
            lsFormula = UCase(loCell.formula)
            ' The formula is upper-cased, so either function name matches in any case and anywhere
            ' in the formula, including nested calls.
            llEvent = InStr(1, lsFormula, "AFNAFQL") > 0 Or InStr(1, lsFormula, "GETDATAAFQL") > 0
            If llEvent Then GETDATAAFQL_OnDoubleClick()
        End With
        Exit Sub
ErrorHandler:
        ' The "#0DCEH" prefix shows which handler raised the error.
        MsgBox("#0DCEH:" & Err.Description, vbCritical, psApplSelbezaName)
    End Sub
    '################################################################################
    Public Sub PTemplateWorkbookHandler()
        On Error GoTo ErrorHandler
        'Zastępuje średniki przecinkami.
        'System Ofisowy generuje formuły z dodatkowymi średnikami. Normalny Excel z <=2003 ich nie akceptuje.
        'Niniejsza macro służy do probowania wstawić przecinki nawet w środku formuły.
        'Dlatego należy ją używać tylko test przypadków gdy średniki są np. tylko na początku formuły lub jej części.
        Dim loSheet As Object 'Excel.Worksheet
        Dim Celka 'As Excel.Range
        ' A sheet whose used range does not overlap A1:F10 has nothing to convert; any other error
        ' ends the loop for all remaining sheets without a message.
        For Each loSheet In poExcelApp.ActiveWorkbook.Worksheets
            If IsNothing(poExcelApp.Intersect(loSheet.usedrange, loSheet.range("A1:F10"))) Then Continue For
            'dla każdej celki w używanym obszarze tabeli w A1:F10
            For Each Celka In poExcelApp.Intersect(loSheet.usedrange, loSheet.range("A1:F10")).Cells
                'sprawdza czy zaczyna się od funkcji tablicowej
                If Left(Celka.Formula, 3) = "{=}" Then
                    'usuwa funkcję tablicową
                    'zamienia kolejne średniki na przecinki
                    Celka.Formula = "=" & Replace(Mid(Celka.Formula, 4, 1000), ";", ",")
                End If
            Next
        Next
        Exit Sub
ErrorHandler:
    End Sub
    '################################################################################
    Public Sub PWorkbookBeforeSaveHandler(ByVal loWorkbook As Object)
        'Nie robi nic wbrew pozorom:
        'Nie wiem dlaczego ale tylko taka deklaracja powoduje poprawne działanie
        'wczytania funkcji głównych na zdarzenie poExcelApp.FileNew
        'Na zdarzenie poExcelApp.WorkbookNewSheet funkcja pod spodem
        'nie jest wywoływana: PWorkbookNewSheetHandler - dlatego funkcja pod spodem "wymagana tymczasowa" :-(
        On Error GoTo ErrorHandler
        Exit Sub
ErrorHandler:
        MsgBox("#0WBSH: " & Err.Description, vbCritical, psApplSelbezaName)
    End Sub
    '################################################################################
    Public Sub PSheetChangeEventHandler(ByVal loTarget As Object)
        'Działa lokalnie na arkuszu activesheet i na io_macro.
        On Error Resume Next 'obsłużone
        ' Only formulas that start with the English or the Polish function name are converted; any
        ' error here is ignored.
        If Left(loTarget.formula, 14) = "=GETPIVOTDATA(" Or Left(loTarget.formula, 15) = "=WEŹDANETABELI(" Then PGetPivotData2GetDataOdbc()
    End Sub
    '################################################################################
    Public Sub PSheetActivateEventHandler(ByVal loSh As Object)
        'Działa lokalnie na arkuszu activesheet i na io_macro.
        On Error Resume Next 'obsłużone
        If psAlwaysManual = "1" Then Call PSetCalculationManual()
    End Sub
    '################################################################################
    Public Sub PSheetCalculateEventHandler(ByVal loSh As Object)
        On Error Resume Next 'obsłużone
        ' Calculation is put back to manual after every recalculation while the setting is exactly
        ' "1".
        If psAlwaysManual = "1" Then Call PSetCalculationManual()
    End Sub
    '################################################################################
    Public Sub PWorkbookOpenEventHandler(ByVal loWb As Object)
        ' Hooked in mDeclarations; there is nothing to do here yet.
        On Error Resume Next 'obsłużone
        Exit Sub
    End Sub
    '################################################################################
    Public Sub PWorkbookActivateEventHandler(ByVal loWb As Object)
        ' Hooked in mDeclarations; there is nothing to do here yet.
        On Error Resume Next 'obsłużone
        Exit Sub
    End Sub
    '################################################################################
    Public Sub PWorkbookSheetFollowHyperlinkEventHandler(ByVal loSh As Object, ByVal lsTargetAddress As String)
        'Excel.Workbook.SheetFollowHyperlink(ByVal Sh As Object, ByVal Target As Excel.Hyperlink)
        Dim llPos As Long
        Dim lsValue, lsSheet, lsCell As String
        On Error GoTo ErrorHandler
        lsValue = lsTargetAddress
        llPos = InStr(1, lsValue, "!")
        ' An address without "!" names no sheet, so nothing is opened.
        If llPos = 0 Then Exit Sub
        ' The address is split at the first "!", e.g. "Data!B5" gives sheet "Data" and cell "B5";
        ' at most 100 characters after it are kept.
        lsSheet = Replace(Mid(lsValue, 1, llPos - 1), "'", "") ' a name with spaces comes quoted: 'My sheet'!A1
        lsCell = Mid(lsValue, llPos + 1, 100)
        With poExcelApp.Sheets(lsSheet)
            ' The sheet is made visible first because a hidden sheet cannot be activated, and a
            ' range can only be selected on the active sheet, so this order matters.
            .Visible = True
            .Activate()
            .Range(lsCell).Select()
        End With
        Exit Sub
ErrorHandler:
        MsgBox(Err.Description, vbCritical, psApplSelbezaName)
    End Sub

    '################################################################################
    ''' <summary>
    ''' A double-click on an =AFnAFQL (old: GETDATAAFQL) cell shows the query that the cell holds.
    ''' </summary>
    Public Sub GETDATAAFQL_OnDoubleClick()
        PMsgBoxFormShow(poExcelApp.ActiveCell.Formula, psApplSelbezaName)
    End Sub
End Module
