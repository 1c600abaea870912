Imports System.Windows.Forms
Imports Microsoft.Office
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.VisualBasic

Module mDeclarations

    Public poMyTimer As System.Timers.Timer
    ''' <summary>
    ''' GetObject with an empty path attaches to an Excel instance that is already running, when the
    ''' module is first used. With no instance running it raises an error. WithEvents lets handlers
    ''' subscribe to its events.
    ''' </summary>
    Public WithEvents poExcelApp As Excel.Application = GetObject(, "Excel.Application")

    ' Excel's events reach their handlers in nEvents (and mSelbezaCloudQuery).
    Private Sub poExcelApp_SheetBeforeDoubleClick(Sh As Object, Target As Object, ByRef Cancel As Boolean) Handles poExcelApp.SheetBeforeDoubleClick
        ' Cancel is not passed on, so the handler cannot set it and Excel's own double-click
        ' action still runs after the handler returns.
        PDoubleClickEventHandler()
    End Sub
    Private Sub poExcelApp_NewWorkbook(Wb As Object) Handles poExcelApp.NewWorkbook
        ' The new workbook Wb is not passed to the handler.
        PTemplateWorkbookHandler()
    End Sub
    Private Sub poExcelApp_SheetChange(Sh As Object, Target As Object) Handles poExcelApp.SheetChange
        ' Only the changed range is forwarded; the handler can still reach the sheet through
        ' Target.Worksheet.
        PSheetChangeEventHandler(Target)
    End Sub
    Private Sub poExcelApp_SheetActivate(Sh As Object) Handles poExcelApp.SheetActivate
        PSheetActivateEventHandler(Sh)
    End Sub
    Private Sub poExcelApp_SheetCalculate(Sh As Object) Handles poExcelApp.SheetCalculate
        PSheetCalculateEventHandler(Sh)
    End Sub
    Private Sub poExcelApp_WorkbookBeforeSave(Wb As Object, SaveAsUI As Boolean, ByRef Cancel As Boolean) Handles poExcelApp.WorkbookBeforeSave
        ' Neither Cancel nor SaveAsUI is forwarded, so the handler cannot stop the save.
        PWorkbookBeforeSaveHandler(Wb)
    End Sub
    Private Sub poExcelApp_WorkbookOpen(Wb As Object) Handles poExcelApp.WorkbookOpen
        PWorkbookOpenEventHandler(Wb)
    End Sub
    Private Sub poExcelApp_WorkbookActivate(Wb As Object) Handles poExcelApp.WorkbookActivate
        PWorkbookActivateEventHandler(Wb)
    End Sub
    Private Sub poExcelApp_SheetFollowHyperlink(Sh As Object, Target As Object) Handles poExcelApp.SheetFollowHyperlink
        ' Target is late-bound here; its SubAddress is the in-workbook part of the link, such as a
        ' sheet and cell reference, and is empty for a link that only points outside the workbook.
        PWorkbookSheetFollowHyperlinkEventHandler(Sh, Target.SubAddress)
    End Sub
    Private Sub poExcelApp_SheetPivotTableUpdate(Sh As Object, Target As Object) Handles poExcelApp.SheetPivotTableUpdate
        ' Target is the PivotTable that was refreshed.
        PSheetPivotTableUpdateEventHandler(Target)
    End Sub

    ''' <summary>
    ''' Visual Basic reads date literals month first, whatever the machine's culture settings.
    ''' </summary>
    Public pvNextStartTime As Date = #1/1/2018 1:01:01 AM# 'czas pie przeliczeniem
    ''' <summary>
    ''' These fields have no As clause, so they are typed Object and start as Nothing.
    ''' </summary>
    Public poHiddenWbk, poSampleObj, poEvsaNiaWorksheet
    ''' <summary>
    ''' An Object array with no bounds, so it stays Nothing until it is ReDim'd or assigned.
    ''' </summary>
    Public poForeignLibraryTable()

    Public paSelbezaTemporalFunctionArgs

    Public psMasterScriptSheetName As String = ""
    Public psApplSelbezaName As String = "EvsaNia"
    ''' <summary>
    ''' Unlike psApplSelbezaName, this field has no initializer, so it starts as Nothing rather than
    ''' "".
    ''' </summary>
    Public psApplSelbezaNameDemo As String

    Public psFilesToCloseList As String
    Public psInfoText As String
    Public psErrorText As String
    Public psErrorLog As String

    Public psExcelVerNo As String
    Public psStartAddInName As String
    Public psEvsaNiaProgramFolder As String
    Public psMyDocumentsFolder As String
    Public psEvsaNiaDocumentsFolder As String
    Public psInfoAboutStoppingScriptEn As String = "$(!) The script stopped here."
    Public psInfoAboutStoppingScriptPl As String = "$(!) Wykonanie skryptu zostało tu zatrzymane."
    Public poCurrentInputBoxText As String = ""
    Public psEvsaNiaDB As String = ""

    Public pbTimerSet As Boolean = False
    Public pbSilentMode As Boolean

    Public piRestartJobCount As Integer = 0

    Public piDemo As Integer = 100
    Public pbDemo As Boolean = True
    Public psDemoInfoText As String = ""
    Public psExpired As String = ""
    ''' <summary>
    ''' Typed Object, unlike psExpired, although it also starts as an empty string.
    ''' </summary>
    Public poExpired = ""
    Public psExpiredNew As String = ""
    Public psUserEmail As String = ""
    Public psVariablesFromUser As String = ""

    Public pv1 As String
    Public pv2 As String
    Public pv3 As String
    Public pv4 As String
    Public pv5 As String

    '=== Worksheet declarations Arkusz
    Public psEN, psPL As String
    Public psLanguage As String = "PL"
    ''' <summary>
    ''' Kept as the text "0" rather than a Boolean, so any test against it has to compare strings.
    ''' </summary>
    Public psAlwaysManual As String = "0"

    ''' <summary>
    ''' Bounds are inclusive, so this holds 100 rows (0 to 99) by 2 columns (0 to 1).
    ''' </summary>
    Public ptTableOfParameters(99, 1) As String

End Module
