' Adds temporary items to Excel's right-click menus for cells, columns, rows, sheet tabs, pivot
' tables and list ranges, each item naming a macro by string in OnAction. Captions are built the
' same way every time: the shared psEN and psPL fields are assigned, then mFunctions.FMB() is
' called with no arguments to produce the caption. PContextMenuAdd is the entry point that calls
' the other builders in order. PHelp and PCalc are small standalone commands.
Imports System.Windows.Forms
Imports Microsoft.Office.Core
Imports Microsoft.Office.Core.MsoControlType
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Module nInterface

    ''' <summary>
    ''' Adds one button to the sheet-tab menu ("Ply") that runs pMakeGroupOfSheets. Temporary:=True
    ''' means Excel drops the button when it closes, so this must run again in each session.
    ''' </summary>
    Public Sub DodajMenuArkuszPPM()
        Dim lArkuszMenuItem As CommandBarControl
        With poExcelApp.CommandBars("Ply")
            lArkuszMenuItem = .Controls.Add(Type:=msoControlButton, _
                Temporary:=True)
            psEN = psApplSelbezaName & "... Group selected sheets"
            psPL = psApplSelbezaName & "... Zgrupuj zaznaczone arkusze"
            ' FMB takes no arguments, so psEN and psPL must be assigned just before this call;
            ' each later pair overwrites them.
            lArkuszMenuItem.Caption = mFunctions.FMB()
            lArkuszMenuItem.OnAction = "pMakeGroupOfSheets"
        End With
    End Sub

    ''' <summary>
    ''' Builds a nested popup in the named command bar: the add-in popup, then an edit submenu
    ''' holding three buttons. It is called once each for "Cell", "Column" and "Row", so every call
    ''' adds another copy to its bar.
    ''' </summary>
    Public Sub DodajMenuPPM(ByVal lsCommandBarName As String)
        Dim CellMenuItem1 As CommandBarControl
        With poExcelApp.CommandBars(lsCommandBarName)
            ' Before = Count + 1 places the popup after all existing controls, at the bottom of
            ' the menu.
            CellMenuItem1 = .Controls.Add(Type:=msoControlPopup, _
                Temporary:=True, _
                Before:=.Controls.Count + 1)
            CellMenuItem1.Caption = "&" & psApplSelbezaName & " ..."
            ' BeginGroup draws a separator above the popup, setting it apart from Excel's own
            ' items.
            CellMenuItem1.BeginGroup = True
            ' CObj gives late binding: the CommandBarControl type has no Controls member, but the
            ' popup created above has one at run time.
            With CObj(CellMenuItem1).Controls.Add(Type:=msoControlPopup, _
                    Temporary:=True)
                psEN = "Edit..."
                psPL = "Edycja..."
                .Caption = mFunctions.FMB()
                With .Controls.Add(Type:=msoControlButton, _
                        Temporary:=True)
                    psEN = "Paste special - only values   [Ctrl+Shift+V]"
                    psPL = "Wklej specjalnie - tylko wartości   [Ctrl+Shift+V]"
                    .Caption = mFunctions.FMB()
                    .OnAction = "PasteSpecialOnlyValues"
                End With
                With .Controls.Add(Type:=msoControlButton, _
                        Temporary:=True)
                    psEN = "Browse for a file name"
                    psPL = "Wskaż plik na dysku i wpisz do komórki jako tekst"
                    .Caption = mFunctions.FMB()
                    .OnAction = "BrowseForFile"
                End With
                With .Controls.Add(Type:=msoControlButton, _
                        Temporary:=True)
                    psEN = "Browse for folder name"
                    psPL = "Wskaż folder i wpisz do komórki jako tekst"
                    .Caption = mFunctions.FMB
                    .OnAction = "BrowseForFolder"
                    ' The separator sets the folder button apart from the two buttons above it.
                    .BeginGroup = True
                End With
            End With
        End With
    End Sub

    Public PliPasUzy As String
    ''' <summary>
    ''' Bounds 0 to 20 give 21 slots.
    ''' </summary>
    Public PaskiUz(20) As String
    Public PliPasUzy2 As String
    Public psUserBarsFile As String
    Public i As Integer
    Public IlePasUzy As Integer
    Public PozStd As Integer
    Public Bar As Object
    Public pbRightClickMenu As Boolean
    Public CzyPaskiSELBEZA As Boolean
    Private moSelbezaCommandbar

    ''' <summary>
    ''' With On Error, any missing command bar or failed Add jumps to PexError. That ends the sub
    ''' with no message and skips every later menu addition.
    ''' </summary>
    Public Sub PContextMenuAdd()
        Dim DEBUG_ON As Boolean = False
        Const lcsTemporary As Boolean = True
        On Error GoTo PexError
        If DEBUG_ON Then MsgBox("nInterface.pContextMenuAdd.Start")
        If DEBUG_ON Then MsgBox("nInterface.pContextMenuAdd poExcelVerNo=" & psExcelVerNo)
        DodajMenuPPM("Cell")
        DodajMenuPPM("Column")
        DodajMenuPPM("Row")
        DodajMenuArkuszPPM()
        ' Declared without a type, so it holds the command bar as Object and its members are late
        ' bound.
        Dim lcontextMenue
        With poExcelApp
            lcontextMenue = .CommandBars("PivotTable Context Menu")
            With lcontextMenue.Controls.Add(Type:=msoControlPopup, _
                    Before:=lcontextMenue.Controls.Count + 1, _
                    Temporary:=lcsTemporary)
                .Caption = "&" & psApplSelbezaName & " ..."
                With .Controls.Add(Type:=msoControlButton, _
                        Temporary:=lcsTemporary)
                    psEN = "Wizard =AFnOdbc(...) (ex.GETDATAODBC) function from pivot table based on a query"
                    psPL = "Kreator funkcji =AFnOdbc(...) (d.GETDATAODBC) z tabeli przestawnej, bazujący na użytym w niej zapytaniu"
                    .Caption = mFunctions.FMB()
                    .OnAction = "WizardGetDataOdbcFromPivot"
                    ' The same tag is given to both pivot buttons, so they share a common marker.
                    .Tag = "brccm"
                End With
                With .Controls.Add(Type:=msoControlButton, _
                        Temporary:=lcsTemporary)
                    psEN = "Clear field sums and set " & "a classic/'old' Pivot Table view"
                    psPL = "Ukryj sumy pól w klasycznym/'starym' widoku tabeli przestwanej"
                    .Caption = mFunctions.FMB()
                    .OnAction = "ClearFieldSums"
                    .Tag = "brccm"
                End With
            End With
            ' The version is compared as text. "12" matches exactly, and "14", "15" and "16" pass
            ' the >= "14" test, so the List Range Popup items are added for those versions.
            If psExcelVerNo = "12" Or psExcelVerNo >= "14" Then
                With .CommandBars("List Range Popup")
                    With .Controls.Add(Type:=msoControlPopup, _
                            Before:=.Controls.Count + 1, _
                            Temporary:=lcsTemporary)
                        If DEBUG_ON Then MsgBox("nInterface.pContextMenuAdd.10")
                        .Caption = "&" & psApplSelbezaName & " ..."
                        With .Controls.Add(Type:=msoControlButton, _
                                Temporary:=lcsTemporary)
                            ' The name goes in as the literal token {{psApplSelbezaName}}, not
                            ' concatenated like the other captions.
                            psEN = "Get query definition into " & "{{psApplSelbezaName}}"
                            psPL = "Pobierz definicj" & "ę" & " zapytania do skryptu {{psApplSelbezaName}}"
                            .Caption = mFunctions.FMB()
                            .OnAction = "GetDefFromQuery"
                        End With
                        If DEBUG_ON Then MsgBox("nInterface.pContextMenuAdd.20")
                        With .Controls.Add(Type:=msoControlButton, _
                                Temporary:=lcsTemporary)
                            psEN = "Get query definition into " & "=AFnOdbc(...) (ex.GETDATAODBC) " & "function"
                            psPL = "Pobierz definicj" & "ę" & " kwerendy (zapytania SQL) do funkcji =AFnOdbc(...) (d.GETDATAODBC)"
                            .Caption = mFunctions.FMB()
                            .OnAction = "WizardGetDataOdbc"
                        End With
                    End With
                End With
            End If
            ' Assigning an empty string to StatusBar clears any message left on Excel's status
            ' bar.
            .StatusBar = ""
        End With
        Exit Sub
PexError:
    End Sub

    Public Sub PHelp()
        ' Hands the help address to mInternet.PGoToUrl, with an empty second argument.
        mInternet.PGoToUrl("http://help.example/addin", "")
    End Sub
    'Obliczenie aktywnego arkusza.
    Public Sub PCalc()
        On Error GoTo L0
        ' If there is no active sheet, for example when no workbook is open, the error jumps to
        ' L0.
        poExcelApp.ActiveSheet.Calculate()
        Exit Sub
L0:
        ' Clearing the error makes the command end quietly instead of reporting the failure.
        Err.Clear()
    End Sub

End Module
