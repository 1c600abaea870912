' Groups Excel helper routines that all act on the shared poExcelApp object: writing text files,
' pasting values, opening a template or the workbook at psEvsaNiaDB, browse dialogs that put a
' chosen path into the active cell, and pivot layout changes. The longest path turns a
' GETPIVOTDATA formula in the active cell into an =AFnOdbc(connection, SQL) formula. It first
' renames the formula to EvsaNiaTemporalFunction, then reads the argument list from
' paSelbezaTemporalFunctionArgs, which FEvsaNiaTemporalFunction fills, and merges it with the
' pivot cache's connection, command text and page filters. A second path builds a sheet named with
' psGroupNamePrefix that lists and hides the selected worksheets; its buttons run the hide, unhide
' and delete routines, which all go through pDoWithGroupOfSheets. Every user-facing text is set in
' both psEN and psPL before FMB() is called, with pv1 and pv2 set first when the texts hold
' {{pv1}} or {{pv2}}.
Imports Microsoft.Office.Interop.Excel

Module nOther
    ''' <summary>
    ''' pMakeGroupOfSheets names new group sheets with this prefix, and pDoWithGroupOfSheets accepts
    ''' a sheet as a group only when the upper-cased start of its name equals this value, so the
    ''' prefix must stay in upper case.
    ''' </summary>
    Public Const psGroupNamePrefix As String = "GR_"
    ''----------------------------------------------------------------------
    ''   Zapis do pliku tekstowego
    ''----------------------------------------------------------------------
    Function PWriteToTextFile(ByVal lsTextFileFullPath As String _
            , ByVal lsText As String _
            , Optional ByVal lbAppend As Boolean = True) As Object
        ' Returns a boxed Boolean: True once WriteAllText finishes, False for any error raised
        ' while writing, for example a missing folder or a locked file. With lbAppend left at
        ' True, text is added to the end of an existing file.
        On Error GoTo L0
        My.Computer.FileSystem.WriteAllText(lsTextFileFullPath, lsText, lbAppend)
        Return True
L0:
        Return False
    End Function

    ''----------------------------------------------------------------------
    '' pasteValues
    '' copy & paste as values
    ''----------------------------------------------------------------------
    Sub PPasteSpecialOnlyValues()
        ' Pastes the clipboard over the current Selection as values only, with no arithmetic,
        ' blanks pasted and no transposing. Any failure, such as an empty clipboard, is ignored.
        On Error Resume Next
        poExcelApp.Selection.PasteSpecial(Paste:=XlPasteType.xlPasteValues _
                                      , Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone _
                                      , SkipBlanks:=False, Transpose:=False)
    End Sub

    ''----------------------------------------------------------------------
    '' dataStructureCollapse
    '' collapse all pivot rows and columns
    ''----------------------------------------------------------------------
    Sub PDataStructureCollapse()
        On Error GoTo L0
        Dim oRowFirst As Integer
        For oRowFirst = 1 To 200
            poExcelApp.StatusBar = oRowFirst
        Next
        poExcelApp.StatusBar = False
        poExcelApp.EnableEvents = True
        ' '%' stands for Alt in SendKeys, so this replays ribbon access keys and depends on the
        ' ribbon of the running Excel. Events are switched on just before the keys are sent and
        ' stay on at L1, for the queued keys and the add-in's other handlers.
        poExcelApp.SendKeys("%UH2")
        GoTo L1
L0:
        MsgBox(Err.Description, vbCritical + vbOKOnly, psApplSelbezaName)
L1:
        poExcelApp.EnableEvents = True
        ' When DataEntryMode reads 1, it is set to xlOff and an Esc key is queued after the keys
        ' sent above. This step runs after both a success and a shown error.
        If poExcelApp.DataEntryMode = 1 Then
            poExcelApp.DataEntryMode = Microsoft.Office.Interop.Excel.Constants.xlOff
            poExcelApp.SendKeys("{ESC}")
        End If
    End Sub

    ''----------------------------------------------------------------------
    '' dataStructureExpand
    '' expand all pivot rows and columns
    ''----------------------------------------------------------------------
    Sub PDataStructureExpand()
        On Error GoTo L0
        Dim oRowFirst As Integer
        For oRowFirst = 1 To 200
            poExcelApp.StatusBar = oRowFirst
        Next
        poExcelApp.StatusBar = False
        poExcelApp.EnableEvents = True
        ' Sends different access keys through the same pattern as PDataStructureCollapse, so it
        ' depends on the running Excel's ribbon in the same way. Errors are shown, and the events
        ' and data-entry clean-up at L1 runs afterwards.
        poExcelApp.SendKeys("%UJ")
        GoTo L1
L0:
        MsgBox(Err.Description, vbCritical + vbOKOnly, psApplSelbezaName)
L1:
        poExcelApp.EnableEvents = True
        If poExcelApp.DataEntryMode = 1 Then
            poExcelApp.DataEntryMode = Microsoft.Office.Interop.Excel.Constants.xlOff
            poExcelApp.SendKeys("{ESC}")
        End If
    End Sub

    ''----------------------------------------------------------------------
    '' openTheBasicTemplate - Otwieranie szablonu
    ''----------------------------------------------------------------------
    Sub POpenTheBasicTemplate()
        On Error Resume Next
        ' Changes the current directory to the Samples folder under psMyDocumentsFolder before the
        ' dialog is shown. Under Resume Next, a missing folder does not stop the routine.
        ChDir(psMyDocumentsFolder & "\EvsaNia\Samples")
        psEN = "Excel Templates (*.xltx) or other Excel files, *.xl*"
        psPL = "Szablony Excela (*.xltx) lub inne pliki Excela, *.xl*"
        Dim vFile As Object
        Dim lsTemplatesFolder As String = FMB()
        psEN = "Select an EvsaNia template/sample"
        psPL = "Wskaż szablon lub plik przykładu"
        Dim lsTitle As String = FMB()
        ' lsTemplatesFolder holds the dialog's file filter text, not a folder. If the user
        ' cancels, GetOpenFilename returns False, the Open call on the next line then raises an
        ' error, and Resume Next ignores it, so nothing opens.
        vFile = poExcelApp.GetOpenFilename(FileFilter:=lsTemplatesFolder, Title:=lsTitle)
        poExcelApp.Workbooks.Open(vFile)
    End Sub

    ''----------------------------------------------------------------------
    '' openEvsaNiaDB.
    ''----------------------------------------------------------------------
    Sub POpenEvsaNiaDB()
        On Error GoTo L0
        ' Opens the workbook whose path is held in psEvsaNiaDB. An empty or unusable path goes to
        ' L0, which puts the error description in pv1 for the {{pv1}} placeholder of the bilingual
        ' message.
        poExcelApp.Workbooks.Open(psEvsaNiaDB)
        Exit Sub
L0:
        pv1 = Err.Description
        psEN = "'EvsaNiaDB' parameter not defined or it is not an Excel workbook.{{/}}{{/}}Error description: {{pv1}}"
        psPL = "Niezdefiniowany parametr 'EvsaNiaDB' lub nie jest to plik Excela.{{/}}{{/}}Opis błędu: {{pv1}}"
        MsgBox(FMB(), vbCritical + vbOKOnly, psApplSelbezaName)
    End Sub

    ''----------------------------------------------------------------------
    '' resetEvsaNiaUserVariables - odświeża tablicę parametrów użytkownika
    ''----------------------------------------------------------------------
    Sub PResetEvsaNiaUserVariables()
        On Error Resume Next
        psEN = "Do you want to refresh the list of user variables?"
        psPL = "Czy chcesz odświeżyć tablicę parametrów użytkownika?"
        ' Only a Yes answer clears psVariablesFromUser and calls FSetEvsaNiaDB(). A No answer
        ' leaves both untouched.
        If MsgBox(FMB(), vbQuestion + vbYesNo, psApplSelbezaName) = vbYes Then
            ' Emptied before FSetEvsaNiaDB() is called. The object it returns is not used.
            psVariablesFromUser = ""
            FSetEvsaNiaDB()
        End If
    End Sub

    ''----------------------------------------------------------------------
    '' Dialog Wyboru Katalogu
    ''----------------------------------------------------------------------
    Sub PBrowseForFolder()
        Dim lloItem As Object
        With poExcelApp.FileDialog(Microsoft.Office.Core.MsoFileDialogType.msoFileDialogFolderPicker)
            .Show()
            ' The folder picker fills SelectedItems only when a folder is chosen, so on cancel the
            ' loop does not run and the active cell keeps its value. Each non-empty item is
            ' written to the same cell, so the last item wins.
            For Each lloItem In .SelectedItems
                If Len(CStr(lloItem)) > 0 Then
                    poExcelApp.ActiveCell.Value = lloItem
                End If
            Next
        End With
    End Sub

    ''----------------------------------------------------------------------
    '' Dialog Wyboru Pliku
    ''----------------------------------------------------------------------
    Sub PBrowseForFile()
        Dim lsFile As Object
        psEN = "All files"
        psPL = "Wszystkie pliki"
        ' The filter ", *.*" has an empty description and shows every file.
        lsFile = poExcelApp.GetOpenFilename(FileFilter:=", *.*", Title:=FMB())
        ' On cancel GetOpenFilename returns the Boolean False, and CStr of it is the non-empty
        ' "False", so the TypeOf test is what keeps that text out of the cell. VB's And evaluates
        ' both sides here.
        If Len(CStr(lsFile)) > 0 And Not TypeOf lsFile Is Boolean Then
            poExcelApp.ActiveCell.Value = lsFile
        End If
    End Sub

    ''----------------------------------------------------------------------
    '' Clear Field Sums - Odznacza opcje podsumowania pól tabel przestawnych
    ''----------------------------------------------------------------------
    Sub PClearFieldSums()
        Dim lloPivotTable As Object
        Dim lloPivotField As Object
        ' The 12 elements, indices 0 to 11, all start as False.
        Dim liArray(11) As Boolean ' array(0 to 11)
        On Error Resume Next
        For Each lloPivotTable In poExcelApp.ActiveWorkbook.ActiveSheet.PivotTables
            For Each lloPivotField In lloPivotTable.PivotFields
                ' Assigning the 12-element all-False array to Subtotals turns off every subtotal
                ' kind for the field. Fields that refuse the assignment, such as data fields,
                ' raise errors that Resume Next skips.
                lloPivotField.Subtotals = liArray
            Next
            ' psExcelVerNo is compared as a string, so ">= 15" is a text comparison. When the test
            ' passes, the pivot is switched to in-grid drop zones and tabular row layout.
            If psExcelVerNo = "12" Or psExcelVerNo >= "15" Then
                With lloPivotTable
                    .InGridDropZones = True
                    .RowAxisLayout(XlLayoutRowType.xlTabularRow)
                End With
            End If
        Next
    End Sub

    ''----------------------------------------------------------------------
    '' PWizardGetDataOdbcFromPivot 
    '' Wizzard do tworzenia funkcji Data Odbc Get
    ''----------------------------------------------------------------------
    Sub PWizardGetDataOdbcFromPivot()
        On Error GoTo L0
        Dim lsA As String 'Przechowuje adres aktywnej komórki
        Dim lvOrg As Object 'Przechowuje oryginalny adres aktywnej komórki
        Dim lvAkt As Object 'Przechowuje adres aktywnej komórki po wskazaniu zakresu
        Dim lvNew As Object 'Zawartość do komórki
        Dim lvPos As Object 'Pozycja ]

        ' Saves the external address of the starting cell, for example [Book1.xlsx]Sheet1!$A$1,
        ' before the user picks another range.
        lvOrg = poExcelApp.ActiveCell.Address(External:=True)

        psEN = "Select a range"
        psPL = "Zaznacz komórkę"
        ' Type:=8 makes InputBox return a Range. On cancel it returns False, the .parent calls
        ' below fail, and control goes to L0.
        Dim lvRange As Object = poExcelApp.InputBox(FMB(), psApplSelbezaName, Type:=8)

        'Aktywuj skoroszyt i arkusz wskazanego zakresu:
        poExcelApp.Workbooks(Replace(lvRange.parent.parent.name, "'", "")).Activate()
        poExcelApp.Sheets(Replace(lvRange.parent.name, "'", "")).Activate()
        poExcelApp.Range(lvRange.address).Select()

        lsA = poExcelApp.ActiveCell.Address(External:=True)
        ' Puts single quotes around the workbook and sheet part of the saved address. Example:
        ' [Book1.xlsx]Sheet1!$A$1 has "[" but no quote, so it becomes '[Book1.xlsx]Sheet1'!$A$1.
        ' An address with neither "[" nor a quote gets a leading quote and a quote before "!".
        If InStr(1, lvOrg, "[") = 0 And InStr(1, lvOrg, "'") = 0 Then
            lvOrg = "'" & lvOrg
            lvOrg = Replace(lvOrg, "!", "'!")
        Else
            If InStr(1, lvOrg, "[") > 0 And InStr(1, lvOrg, "'") = 0 Then
                lvOrg = Replace(lvOrg, "[", "'[")
                lvOrg = Replace(lvOrg, "!", "'!")
            End If
        End If
        lvPos = InStr(1, lvOrg, "]")
        ' In the example, "]" is at position 13, so lvNew is the quote plus everything after it:
        ' 'Sheet1'!$A$1. lvPos keeps 13 for the comparison below.
        lvNew = "'" & Mid(lvOrg, InStr(1, lvOrg, "]") + 1, 1000)

        lvAkt = poExcelApp.ActiveCell.Address(External:=True)
        If InStr(1, lvAkt, "'") = 0 Then
            lvAkt = Replace(lvAkt, "[", "'[")
            lvAkt = Replace(lvAkt, "!", "'!")
        End If

        lsA = poExcelApp.ActiveCell.Address
        If InStr(1, lsA, "'") = 0 Then
            lsA = Replace(lsA, "[", "'[")
            lsA = Replace(lsA, "!", "'!")
        End If

        ' Compares the first lvPos characters, which is the quoted workbook part such as
        ' '[Book1.xlsx], of the starting and the picked addresses. Both branches type "=" into the
        ' picked cell, press F5 (Go To), type the starting reference and press Enter twice. The
        ' second branch first presses Ctrl+F6 to move to another workbook window.
        If Left(lvOrg, lvPos) = Left(lvAkt, lvPos) Then
            poExcelApp.SendKeys("={F5}" & lvNew & "{ENTER}{ENTER}") 'Zapisz nadrzędna i aktywna kom.
        Else
            poExcelApp.SendKeys("=^{F6}{F5}" & lvNew & "{ENTER}{ENTER}") 'Przerzuc nadrzędna do aktywnej 
        End If
        GoTo L1
L0:
        MsgBox("#WGDOFP0:" & Err.Description, , psApplSelbezaName)
L1:
        ' Screen updating is switched back on after both success and a shown error.
        poExcelApp.ScreenUpdating = True
    End Sub

    '----------------------------------------------------------------------
    ' PGetPivotData2GetDataOdbc - 
    ' Zamienia funkcję GETPIVOTDATA w aktywnej komórce na funkcję AFnOdbc
    '----------------------------------------------------------------------
    Sub PGetPivotData2GetDataOdbc()
        Dim lvAkt As Object
        Dim lvPivotCache As Object
        Dim lvABAR() As Object = {}
        Dim lvABA As Object
        Dim lsSQL As String
        Dim lsSelectPart As String
        Dim lsAggregation As String
        Dim lsPivot As String
        Dim lsCriteriaOfFunctionArgs As String
        Dim lsCriteriaOfPivotFilters As String = ""
        Dim lsA As String
        Dim lsPivotAddress As String
        Dim lsPivotComma As String
        Dim lsWorkbookName As String
        Dim lsSheetName As String
        Dim lsPivotCache As String
        Dim lsActCellFunctionSQL As String
        Dim lsConnString As String
        Dim lsFunctionSQL As String
        Dim lsQueryTableDefinedNameOrSheet_SheetName As String
        Dim lsSheet As String
        Dim lsOpenPar As String
        Dim lsClosePar As String
        Dim lsFstPmtField As String
        Dim lsActSheet As String
        Dim lsPivotFirstCell As String
        Dim lsLab_SelInd As String
        Dim lsDefinedName As String = ""
        Dim lsActAddress As String = ""
        Dim liPos1, liPos2, liPos3, liPos4, liPos5, liPos6, liPos7, liPos8, liPos9, liPos10, liPos11 As Integer
        Dim liCOL As Integer
        Dim loPivotField As Object
        Dim lvPivotItem As Object
        Dim lvPivotData As Object
        Dim lsDimName As String = ""
        Dim lsPivotFieldName_n_Value As String
        Dim lsPivotFieldLabelsValue As String
        Dim lsTypePfx As String = ""
        Dim lvPivotFieldDataType As Object
        Dim lbTest As Boolean = False
        Dim lvConnection As Object
        On Error GoTo L9

        lvAkt = poExcelApp.ActiveCell
        ' Saves the cell's formula text. Every failure path at L9 writes this text back into the
        ' cell.
        lsActCellFunctionSQL = lvAkt.Formula
        If lbTest Then MsgBox(lsActCellFunctionSQL)
        'Jeżeli to funkcja GETPIVOTDATA... 
        If Left(lsActCellFunctionSQL, 14) = "=GETPIVOTDATA(" Or Left(lsActCellFunctionSQL, 15) = "=WEŹDANETABELI(" Then
            If lbTest Then MsgBox(1)
            'rozdziel parametry funkcji PK GETPIVOTDATA (jako, że wszystko zakleszczone jest jako tekst - nieźle to wygląda:
            liPos1 = InStr(1, lsActCellFunctionSQL, ",")
            ' Cuts the first argument out of the quoted text. For =GETPIVOTDATA("Amount",$A$3),
            ' the opening quote is at 15, the name starts at 16, and the first comma is at 23, so
            ' the length is 23-17=6, giving Amount.
            lsAggregation = Mid(lsActCellFunctionSQL, 16, liPos1 - 17)
            lsLab_SelInd = lsAggregation
            liPos2 = InStr(18 + Len(lsAggregation), lsActCellFunctionSQL, ",")
            liPos2 = IIf(liPos2 = 0, InStr(18 + Len(lsAggregation), lsActCellFunctionSQL, ")"), liPos2)
            ' The second argument ends at the next comma, or at ")" when there are only two
            ' arguments. In the example, liPos2 is the ")" at 29 and lsPivotComma is $A$3, the
            ' cell that identifies the pivot table.
            lsPivotComma = Mid(lsActCellFunctionSQL, (liPos1) + 1, (liPos2) - (liPos1) - 1)

            'Przygotwanie do Range(Adres_Komórki_z_Funkcją) -> Nazwa Tabeli Przestawnej 
            lsA = poExcelApp.Range(lsPivotComma).PivotTable.TableRange1.Address(External:=True)
            lsPivotAddress = Replace(lsA, "'", "")

            'poszukaj nazwy pliku i arkusza na którym znajduje się tabela przestawna
            liPos3 = InStr(1, lsA, ":")
            lsActSheet = Left(lsA, liPos3 - 1)
            liPos4 = InStr(1, lsPivotAddress, ":")
            lsPivotFirstCell = Left(lsPivotAddress, liPos4 - 1)

            liPos5 = InStr(1, lsPivotAddress, "!")
            liPos6 = InStr(1, lsPivotAddress, "]")

            ' lsActSheet is the external address of the table's first cell, and lsPivotCache
            ' receives the pivot table's name, not a cache.
            lsPivotCache = poExcelApp.Range(lsActSheet).PivotTable.Name
            lsWorkbookName = Mid(lsPivotAddress, 2, liPos6 - 2)
            lsSheetName = Mid(lsPivotAddress, liPos6 + 1, liPos5 - liPos6 - 1)

            lvAkt = poExcelApp.ActiveCell

            ' Only non-OLAP pivots are converted. For an OLAP cache the whole block is skipped and
            ' the cell keeps its formula.
            If Not poExcelApp.Range(lsPivotComma).PivotTable.PivotCache().OLAP Then
                poExcelApp.ScreenUpdating = False
                'Najpierw formuła przerinacza sie na EvsaNiaTemporalFunction:
                lvPivotCache = lvAkt.Value
                ' Renames the function in the cell to EvsaNiaTemporalFunction with the same
                ' arguments. The argument list read from paSelbezaTemporalFunctionArgs below comes
                ' from FEvsaNiaTemporalFunction.
                lvAkt.Formula = Replace(Replace(lsActCellFunctionSQL, "GETPIVOTDATA", "EvsaNiaTemporalFunction"), "WEŹDANETABELI", "EvsaNiaTemporalFunction")
                If lbTest Then MsgBox(lsActCellFunctionSQL)

                'Połączenie i zapytanie z pamięci podręcznej tabeli przestawnej:
                On Error Resume Next
                lvConnection = poExcelApp.Workbooks(lsWorkbookName).Sheets(lsSheetName).PivotTables(lsPivotCache).PivotCache.Connection
                lsSQL = poExcelApp.Workbooks(lsWorkbookName).Sheets(lsSheetName).PivotTables(lsPivotCache).PivotCache.CommandText

                On Error GoTo L9
                'Tu spradzamy generalnie foemultę agregującą - teraz pole może być już obliczeniowe...
                lvPivotData = poExcelApp.Workbooks(lsWorkbookName).Sheets(lsSheetName).PivotTables(lsPivotCache)
                ' Hidden data items raise an error from Position and are skipped. lsDimName ends
                ' up holding the aggregate of the last visible data item: SUM, COUNT, AVG, or the
                ' FMB() text telling the user to type it in by hand.
                For Each lvPivotItem In lvPivotData.DataPivotField.PivotItems
                    If IsError(lvPivotItem.Position) Then 'jeżeli error, to nie raportuj - bo to pole ukryte

                    Else
                        Select Case lvPivotItem.LabelRange.PivotField.Function
                            Case XlConsolidationFunction.xlSum
                                lsDimName = "SUM"
                            Case XlConsolidationFunction.xlCount
                                lsDimName = "COUNT"
                            Case XlConsolidationFunction.xlAverage
                                lsDimName = "AVG"
                            Case Else
                                psEN = "UnrecognizedAggregationFunction_TypeManually"
                                psPL = "NierozpoznanaFunkcjaAgregująca_WpiszRęcznie"
                                lsDimName = FMB()
                        End Select
                    End If
                    If lbTest Then MsgBox(lsDimName)
                Next

                ' In this branch the cache's SourceData is treated as a name. Goto selects it, the
                ' sheet of the selection is found, and the ListObject with that name supplies the
                ' QueryTable's connection and full command text.
                If IsNothing(lvConnection) And lsSQL = "" Then
                    'Zlokalizuj (ponownie) arkusz z bazą wstawku SQL i jeżeli trzeba otwórz go:
                    lsQueryTableDefinedNameOrSheet_SheetName = poExcelApp.Workbooks(lsWorkbookName).Sheets(lsSheetName).PivotTables(lsPivotCache).PivotCache.SourceData
                    poExcelApp.Goto(lsQueryTableDefinedNameOrSheet_SheetName)
                    lsSheet = poExcelApp.Selection.Parent.Name
                    lvConnection = poExcelApp.Workbooks(lsWorkbookName).Sheets(lsSheet).ListObjects(lsQueryTableDefinedNameOrSheet_SheetName).QueryTable.Connection
                    ' Drops the first five characters of the connection, for example the ODBC;
                    ' prefix, so the remainder starts at the first keyword, such as DSN=.
                    lsConnString = Mid(lvConnection, 6)
                    lsSQL = poExcelApp.Workbooks(lsWorkbookName).Sheets(lsSheet).ListObjects(lsQueryTableDefinedNameOrSheet_SheetName).QueryTable.CommandText 'w ten sposób jest wszystko !
                Else
                    lvAkt = poExcelApp.ActiveCell
                    lsConnString = Mid(lvConnection, 6)
                End If
                ' Turns line breaks into spaces, so the keyword and field searches below, and the
                ' formula text, work on one line.
                lsSQL = Replace(Replace(lsSQL, vbCrLf, " "), vbLf, " ")

                ' Connection strings that mention SQL Server, Excel or Access get square-bracket
                ' quoting, for example [Region]. All others get backticks, for example `Region`.
                If InStr(1, lsConnString, "SQL Server", vbTextCompare) > 0 Or InStr(1, lsConnString, "Excel", vbTextCompare) > 0 Or InStr(1, lsConnString, "Access", vbTextCompare) > 0 Then
                    lsOpenPar = "["
                    lsClosePar = "]"
                Else
                    lsOpenPar = "`"
                    lsClosePar = "`"
                End If

                'Obsłuż PivotFields - Filtr Pivota bez tego może być przenoszony na formualę SELECT
                For Each loPivotField In lvPivotData.PivotFields
                    lsPivotFieldName_n_Value = loPivotField.Name
                    ' Only page (filter) fields add criteria. When a single item is chosen, the
                    ' criterion is " AND [Region]='East'". The value is wrapped in # for dates, '
                    ' for text, and nothing for numbers.
                    If loPivotField.Orientation = XlPivotFieldOrientation.xlPageField Then
                        lvPivotFieldDataType = loPivotField.Value
                        lsPivotFieldLabelsValue = loPivotField.CurrentPage.Name
                        ' "(All)" adds no criterion. If multiple-item selection is also enabled,
                        ' the user is told the function will be written without that filter.
                        If lsPivotFieldLabelsValue = "(All)" Then
                            If loPivotField.EnableMultiplePageItems Then
                                pv1 = lvPivotFieldDataType
                                psEN = "In the pivot filter drop down list, uncheck the box 'Multiple page selection' on the pivot filter {{pv1}}. {{/}}{{/}}The function will be inserted WITHOUT the filter."
                                psPL = "W filtrze tabeli, w liście rozwijalnej, odznacz opcję 'wielokrotny wybór' {{pv1}}. {{/}}{{/}}Funkcja zostanie wpisana BEZ filtra."
                                MsgBox(FMB(), vbOKOnly + vbInformation, psApplSelbezaName)
                            Else

                            End If
                        Else
                            Select Case loPivotField.DataType
                                Case XlPivotFieldDataType.xlNumber
                                    lsTypePfx = ""
                                Case XlPivotFieldDataType.xlDate
                                    lsTypePfx = "#"
                                Case XlPivotFieldDataType.xlText
                                    lsTypePfx = "'"
                            End Select

                            lsCriteriaOfPivotFilters = lsCriteriaOfPivotFilters & " AND " & lsOpenPar & lvPivotFieldDataType & lsClosePar & "=" & lsTypePfx & lsPivotFieldLabelsValue & lsTypePfx
                        End If
                    End If
                Next

                If lbTest Then MsgBox(5)

                lsSQL = Replace(lsSQL, """", "")

                'Oznacz Agregację selbezaTemporalFunctionArgs:
                If IsArray(paSelbezaTemporalFunctionArgs) Then
                    lsAggregation = paSelbezaTemporalFunctionArgs(0)
                Else
                    lsAggregation = paSelbezaTemporalFunctionArgs
                End If
                If lbTest Then MsgBox(6)

                'TEST IMMED. Jeżeli Kolumn aggr. DataPivot nie ma na SQL to błąd stop...:
                liPos7 = InStr(1, lsSQL, "SELECT ", vbTextCompare)
                liPos9 = InStr(1, lsSQL, " FROM ", vbTextCompare)
                If lbTest Then MsgBox(65)
                lsCriteriaOfFunctionArgs = ""
                ' Steps through the field and item pairs. Text items are wrapped in single quotes,
                ' for example 'East'. A Double item becomes #yyyy-MM-dd# only when the original
                ' formula contains "DATE(". Each pair adds " AND field=item" to
                ' lsCriteriaOfFunctionArgs.
                For liCOL = 2 To UBound(paSelbezaTemporalFunctionArgs) Step 2

                    If VarType(paSelbezaTemporalFunctionArgs(liCOL + 1)) = VariantType.String Then
                        paSelbezaTemporalFunctionArgs(liCOL + 1) = "'" & paSelbezaTemporalFunctionArgs(liCOL + 1) & "'"
                    ElseIf VarType(paSelbezaTemporalFunctionArgs(liCOL + 1)) = VariantType.Double And InStr(1, lsActCellFunctionSQL, "DATE(") > 0 Then
                        paSelbezaTemporalFunctionArgs(liCOL + 1) = "#" & Format(Date.FromOADate(paSelbezaTemporalFunctionArgs(liCOL + 1)), "yyyy-MM-dd") & "#"
                    End If
                    If lbTest Then MsgBox(7)

                    'TEST. Błąd dla SQLPivota nie na DataOdb srodowisko SQL może wywołać nie wcześniej, dlatego test tu:
                    If InStr(1, lsSQL, paSelbezaTemporalFunctionArgs(liCOL)) = 0 Then
                        pv1 = paSelbezaTemporalFunctionArgs(liCOL)
                        pv2 = lsSQL
                        psEN = "(This is an error occured while converting pivot cache to SQL - the possible reason is 'grouping'.){{/}}{{/}}This is no such a field: {{/}}{{/}}{{pv1}}{{/}}{{/}}on the query's fields' list: {{/}}{{/}}{{pv2}}{{/}}{{/}}Do you still wish be trying to enter a function despite this error?{{/}}(This could be succeded by a little modyfication of SQL.)"
                        psPL = "(Błąd podczas zamiany tabeli przestawnej na SQL - możliwy powód to 'grupowanie'.){{/}}{{/}}Nie ma takiego pola: {{/}}{{/}}{{pv1}}{{/}}{{/}}na liście pól zapytania: {{/}}{{/}}{{pv2}}{{/}}{{/}}Czy pomimo to chcesz kontynuować?{{/}}(Może to zakończyć się sukcesem przy małej modyfikacji SQL.)"
                        If MsgBox(FMB(), vbQuestion + vbYesNo + vbDefaultButton2, Nothing) = vbNo Then GoTo L9
                    End If

                    If lbTest Then MsgBox(8)

                    ' Spaces are turned into commas so that a table-qualified column is found as
                    ' ".Field,". Example: for SELECT t.Region, t.Amount FROM tbl t, the search
                    ' text is SELECT,t.Region,,t.Amount,FROM,tbl,t, and .Region, starts at 9.
                    liPos8 = InStr(1, Replace(lsSQL, " ", ","), "." & paSelbezaTemporalFunctionArgs(liCOL) & ",")

                    lsSelectPart = Mid(lsSQL, liPos7, liPos9 - liPos7)

                    If lbTest Then MsgBox(9)
                    liPos10 = InStr(liPos8 + 1, Replace(lsSelectPart, " ", ","), "." & paSelbezaTemporalFunctionArgs(liCOL) & ",")
                    liPos11 = InStrRev(lsSelectPart, " ", liPos8 - 1)
                    ' The qualifier between the preceding space and the dot is used, for example
                    ' [t]., only when ".Field," also appears again later in the SELECT part. In
                    ' the example it appears once, so liPos10 is 0, no qualifier is added, and
                    ' Region is appended to lsLab_SelInd, which becomes Amount,Region.
                    If liPos8 > 0 And liPos10 > 0 Then
                        lsFstPmtField = lsOpenPar & Mid(lsSelectPart, liPos11 + 1, liPos8 - liPos11 - 1) & lsClosePar & "."
                    Else
                        lsFstPmtField = ""
                        lsLab_SelInd = lsLab_SelInd & "," & paSelbezaTemporalFunctionArgs(liCOL)
                    End If
                    If lbTest Then MsgBox(10)

                    lsCriteriaOfFunctionArgs = lsCriteriaOfFunctionArgs & " AND " & lsFstPmtField & lsOpenPar & paSelbezaTemporalFunctionArgs(liCOL) & lsClosePar & "=" & paSelbezaTemporalFunctionArgs(liCOL + 1)
                Next

                If lbTest Then MsgBox(68)
                'Dla każdego pola dla Agregacji
                lvABAR = Split(lsLab_SelInd, ",")
                For Each lvABA In lvABAR
                    lsDefinedName = lsDefinedName & "," & lsOpenPar & lvABA & lsClosePar
                Next
                'Wersja SQL:
                lsDefinedName = "SELECT " & Mid(lsDefinedName, 2)
                If lbTest Then MsgBox(11)

                ' Each criteria string starts with " AND " (5 characters), which Mid(…, 6) drops
                ' from whichever part comes first. Example: args " AND [Region]='East'" with no
                ' pivot filters gives " WHERE [Region]='East'". Both parts empty gives no WHERE
                ' clause.
                If Len(lsCriteriaOfFunctionArgs) > 5 And Len(lsCriteriaOfPivotFilters) > 5 Then
                    lsPivot = " WHERE " & Mid(lsCriteriaOfFunctionArgs, 6) & lsCriteriaOfPivotFilters
                Else
                    If Len(lsCriteriaOfFunctionArgs) > 5 And Len(lsCriteriaOfPivotFilters) <= 5 Then
                        lsPivot = " WHERE " & Mid(lsCriteriaOfFunctionArgs, 6)
                    Else
                        If Len(lsCriteriaOfFunctionArgs) <= 5 And Len(lsCriteriaOfPivotFilters) > 5 Then
                            lsPivot = " WHERE " & Mid(lsCriteriaOfPivotFilters, 6)
                        Else
                            lsPivot = ""
                        End If
                    End If
                End If
                ' The argument list is cleared once it has been used.
                paSelbezaTemporalFunctionArgs = ""

                lsActAddress = lsDefinedName & Mid(lsSQL, liPos9)
                ' Wraps the cache's query as a derived table. Example: SELECT SUM([Amount]) FROM
                ' (SELECT t.Region, t.Amount FROM tbl t) t, followed by the WHERE clause.
                lsFunctionSQL = "SELECT " & lsDimName & "(" & lsOpenPar & lsAggregation & lsClosePar & ") FROM (" & lsSQL & ") t"
                lsFunctionSQL = Replace(lsFunctionSQL, vbCrLf, " ") & lsPivot 'na wszelki wypadek

                If lbTest Then MsgBox(12)

                ' The connection string is passed with a list of keyword names to
                ' FRemoveUnusedParsFromConnStr, and the result replaces it.
                lsConnString = FRemoveUnusedParsFromConnStr(lsConnString, New String() {"CollatingSequence", "DefaultDir", "FIL", "Deleted", "PageTimeout", "Statistics", "SafeTransactions", "DriverId", "MaxBufferSize", "MaxScanRows", "Threads", "UserCommitSync", "WSID", "APP"})
                ' Inserts a closing quote, & and an opening quote before DSN= and DBQ=. Inside the
                ' formula's literal this splits the text into several quoted pieces joined with &,
                ' because Excel limits each string constant in a formula to 255 characters.
                lsConnString = Replace(lsConnString, "DSN=", " ""&""DSN=", Compare:=vbTextCompare)
                lsConnString = Replace(lsConnString, "DBQ=", " ""&""DBQ=", Compare:=vbTextCompare)

                If lbTest Then MsgBox(13)

                ' Applies the same split before each SQL keyword and after each ", ". Example: "
                ' FROM" becomes ' "&"FROM', so the formula reads "SELECT …"&"FROM …".
                lsFunctionSQL = Replace(lsFunctionSQL, " FROM", " ""&""FROM", Compare:=vbTextCompare)
                lsFunctionSQL = Replace(lsFunctionSQL, " JOIN", " ""&""JOIN", Compare:=vbTextCompare)
                lsFunctionSQL = Replace(lsFunctionSQL, " WHERE", " ""&""WHERE", Compare:=vbTextCompare)
                lsFunctionSQL = Replace(lsFunctionSQL, " AND", " ""&""AND", Compare:=vbTextCompare)
                lsFunctionSQL = Replace(lsFunctionSQL, " OR", " ""&""OR", Compare:=vbTextCompare)
                lsFunctionSQL = Replace(lsFunctionSQL, " GROUP BY", " ""&""GROUP BY", Compare:=vbTextCompare)
                lsFunctionSQL = Replace(lsFunctionSQL, " HAVING", " ""&""HAVING", Compare:=vbTextCompare)
                lsFunctionSQL = Replace(lsFunctionSQL, " ORDER BY", " ""&""ORDER BY", Compare:=vbTextCompare)
                lsFunctionSQL = Replace(lsFunctionSQL, ", ", " ""&"", ", Compare:=vbBinaryCompare)

                ' Only the formula assignment is routed to L10. There the error is reported and
                ' the composed text, prefixed with #GPDTGDO1:, is written into the cell as plain
                ' text, because it does not start with "=".
                On Error GoTo L10 'Dla Excela 2000 i 2003 - gdzie formuaa tablicowa ma do 255 znaków:
                lvAkt.Formula = "=AFnOdbc(""" & lsConnString & """,""" & lsFunctionSQL & """)"
                On Error GoTo L9 'a dla wszystkich - się nie uda...

            End If
        End If
        GoTo L12
L9:
        If Err.Number <> 0 Then MsgBox("#GPDTGDO0:" & Err.Description, vbExclamation + vbOKOnly, psApplSelbezaName)
        On Error GoTo L12
        ' Runs for every failure, including a No answer to the missing-field question, so a
        ' half-converted EvsaNiaTemporalFunction formula does not stay in the cell: the user's own
        ' formula comes back, with events off so that it is not converted again.
        poExcelApp.EnableEvents = False
        lvAkt.Formula = lsActCellFunctionSQL   'gdyby nie mogła wstawić
        poExcelApp.EnableEvents = True
        GoTo L12
L10:    'Dla Excela 2000 i 2003 - gdzie formuaa tablicowa ma do 255 znaków:
        pv1 = lsConnString
        pv2 = lsFunctionSQL
        psEN = "This is an error while entering a function:{{/}}{{/}}=AFnODBC(""{{pv1}}"",""{{pv2}}"") (ex.GETDATAODBC)"
        psPL = "Błąd podczas wpisywania funkcji:{{/}}{{/}}=AFnOdbc(""{{pv1}}"",""{{pv2}}"") (d.GETDATAODBC)"
        MsgBox(FMB(), vbCritical + vbOKOnly, psApplSelbezaName)
        lvAkt.formula = "#GPDTGDO1:=AFnOdbc(""" & lsConnString & """,""" & lsFunctionSQL & """)"
L12:
        ' Every path ends here: the cell's sheet is activated, the cell is selected and screen
        ' updating is switched back on.
        lvAkt.Parent.Activate()
        lvAkt.Select()
        poExcelApp.ScreenUpdating = True
    End Sub

    ''----------------------------------------------------------------------
    '' Zrób grupę ulotnych arkuszy
    ''----------------------------------------------------------------------
    Sub pMakeGroupOfSheets()
        Dim lComparedSheet As Object
        Dim lSelectedSheets As Object
        Dim LastRow As Long
        Dim lNextGroupElementsIndex As Long
        Dim lGroupSheet As Object
        Dim lDoesFirstGroupElExist As Long
        Const liIndex As Integer = 1, liWorksheet As Integer = 2, liHyperlink As Integer = 3, liA1 As Integer = 4
        lSelectedSheets = poExcelApp.ActiveWindow.SelectedSheets

        ' 1000000 is larger than any sheet index, so after the loop this holds the
        ' smallest selected index.
        lDoesFirstGroupElExist = 1000000 'Wierzę, że jeszcze nie istnieje - aby dotrzeć do niego... (W stosunku do każdego nowego arkusza wartość ta maleje - co wg MS nie przekroczy kiedyś 15-tu cyfr)
        ' Row 5 holds the headers, so the first listed sheet goes to row 6.
        lNextGroupElementsIndex = 5
        LastRow = lSelectedSheets.Count 'Last Row Number
        ' Any selected sheet that is not a worksheet aborts the routine before anything is
        ' created. The other sheets lower lDoesFirstGroupElExist to the leftmost selected index.
        For Each lComparedSheet In lSelectedSheets
            If lComparedSheet.Type <> XlSheetType.xlWorksheet Then
                psEN = "The other types of sheets like charts or macro sheets can not be grouped." & Chr(13) & "Grouping aborted."
                psPL = "Grupa nie może zawierać arkuszy innych typów, np. arkuszy wykresów." & Chr(13) & "Nie stworzono grupy arkuszy."
                MsgBox(FMB(), vbExclamation + vbOKOnly, psApplSelbezaName)
                GoTo L1
            ElseIf lDoesFirstGroupElExist > lComparedSheet.Index Then
                lDoesFirstGroupElExist = lComparedSheet.Index 'Mniejszy od tego co daje num index który wierzę że nie istnieje - aby dotrzeć do niego...
            End If
        Next
        ' Adds one new sheet before the leftmost selected sheet.
        lGroupSheet = poExcelApp.Sheets.Add(poExcelApp.Sheets(lDoesFirstGroupElExist), , 1) 'w ten sposób biors mniejszy wg indexu
        On Error GoTo L0
        ' The name is GR_ followed by the current date and time to the second. If the rename
        ' fails, for example because a sheet with that name already exists, L0 shows the error and
        ' deletes the new sheet.
        lGroupSheet.Name = psGroupNamePrefix & Format(Now, "yyyyMMdd_HHmmss")
        On Error GoTo 0
        With lGroupSheet
            .Select()
            .Tab.Color = 10498160
        End With

        ' Each button calls one of the group routines by macro name: >>> unhides, <<< hides, X
        ' deletes. All three act on whichever sheet is active when the button is clicked.
        lGroupSheet.Buttons.Add(5, 5, 100, 10).Select()
        With poExcelApp.Selection
            .OnAction = "pUnhideGroupOfSheets"
            .Characters.Text = ">>>"
        End With

        lGroupSheet.Buttons.Add(5, 20, 100, 10).Select()
        With poExcelApp.Selection
            .OnAction = "pHideGroupOfSheets"
            .Characters.Text = "<<<"
        End With

        lGroupSheet.Buttons.Add(5, 35, 100, 10).Select()
        With poExcelApp.Selection
            .OnAction = "pDeleteGroupOfSheets"
            .Characters.Text = "X"
        End With

        poExcelApp.Range("A1").Select()

        With lGroupSheet
            .range("A5").value = "ID"
            .range("B5").value = "Worksheet"
            .range("C5").value = "Hyperlink"
            .range("D5").value = "A1"
        End With

        For Each lComparedSheet In lSelectedSheets
            lNextGroupElementsIndex = lNextGroupElementsIndex + 1
            With lGroupSheet
                ' The ID column counts from 1: row 6 gives 6-1-4=1.
                .Cells(lNextGroupElementsIndex, liIndex).Value = lNextGroupElementsIndex - 1 - 4
                .Cells(lNextGroupElementsIndex, liWorksheet).Value = lComparedSheet.Name
                If lComparedSheet.Type = XlSheetType.xlWorksheet Then
                    .Hyperlinks.Add(Anchor:=lGroupSheet.Cells(lNextGroupElementsIndex, liHyperlink), Address:="", SubAddress:="'" + lComparedSheet.Name + "'!A1", TextToDisplay:=lComparedSheet.Name + "!A1")
                    ' RC2 is column B of the same row (the sheet name) and R5C is row 5 of the
                    ' same column, where D5 holds "A1". The formula therefore shows the listed
                    ' sheet's A1 value, or "(-)" when it is empty. Changing D5 changes the cell
                    ' shown for every listed sheet.
                    .Cells(lNextGroupElementsIndex, liA1).FormulaR1C1 = "=IF(LEN(INDIRECT(""'""&RC2&""'!""&R5C))>0,INDIRECT(""'""&RC2&""'!""&R5C),""(-)"")"
                Else
                    .Cells(lNextGroupElementsIndex, liWorksheet).Value = "<NoWorksheet>" & lComparedSheet.Name
                End If
            End With
        Next
        ' All captured sheets are hidden in one assignment, after the list has been filled.
        lSelectedSheets.Visible = False
        With lGroupSheet
            .Activate()
            .Columns("A:D").EntireColumn.AutoFit()
        End With
        GoTo L1
L0:
        MsgBox(Err.Description, vbCritical + vbOKOnly, psApplSelbezaName)
        lGroupSheet.Delete()
L1:
        lGroupSheet = Nothing
        lComparedSheet = Nothing
        lSelectedSheets = Nothing
    End Sub

    ''----------------------------------------------------------------------
    '' Kasuj grupę arkuszy
    ''----------------------------------------------------------------------
    Sub pDeleteGroupOfSheets()
        pDoWithGroupOfSheets(1)
    End Sub

    ''----------------------------------------------------------------------
    '' Ukryj grupę arkuszy
    ''----------------------------------------------------------------------
    Sub pHideGroupOfSheets()
        pDoWithGroupOfSheets(2)
    End Sub

    ''----------------------------------------------------------------------
    '' Uwidocznij grupę arkuszy
    ''----------------------------------------------------------------------
    Sub pUnhideGroupOfSheets()
        pDoWithGroupOfSheets(3)
    End Sub

    ''' <summary>
    ''' liOptionNo 1 deletes the group, 2 hides its sheets and 3 unhides them. Only option 1 asks
    ''' for confirmation, and No exits at once.
    ''' </summary>
    Sub pDoWithGroupOfSheets(ByVal liOptionNo As Integer)
        Dim lcCell As Object
        Dim lsSheetName As String
        Dim lsWorksheetName As String
        If liOptionNo = 1 Then
            psEN = "This group of sheets is about to be deleted. Continue?"
            psPL = "Czy na pewno chcesz skasować tę grupę arkuszy?"
            If MsgBox(FMB(), vbQuestion + vbYesNo, psApplSelbezaName) = vbNo Then Exit Sub
        End If
        lsSheetName = poExcelApp.ActiveSheet.Name
        If UCase(Left(lsSheetName, Len(psGroupNamePrefix))) <> psGroupNamePrefix Then
            psEN = "This is not a group."
            psPL = "To nie jest grupa."
            MsgBox(FMB(), vbExclamation + vbOKOnly, psApplSelbezaName)
            GoTo L2
        End If

        ' Reads the names in column B from row 6 down, limited to the used range. Option 2 hides
        ' each listed worksheet that has no <NoWorksheet> marker. Options 1 and 3 make every
        ' listed sheet visible, so a deleted group leaves its sheets shown.
        For Each lcCell In poExcelApp.Intersect(poExcelApp.ActiveSheet.UsedRange, poExcelApp.Range("B6:B100000")).Cells
            ' Errors for a single row, such as an empty cell or a sheet that no longer exists, are
            ' skipped. After each row the handler is set to L1, and the next iteration sets Resume
            ' Next again.
            On Error Resume Next  'Gdy napotka pustą komórkę ?!
            lsWorksheetName = Replace(lcCell.Value, "<NoWorksheet>", "")

            If (liOptionNo = 2) And (poExcelApp.Sheets(lsWorksheetName).Type = XlSheetType.xlWorksheet) And (InStr(1, lcCell.Value, "<NoWorksheet>") = 0) Then
                poExcelApp.Sheets(lsWorksheetName).Visible = False
            Else
                poExcelApp.Sheets(lsWorksheetName).Visible = True
            End If
            On Error GoTo L1
        Next
        On Error Resume Next
        If liOptionNo = 1 Then
            ' Alerts are switched off so that Excel's delete confirmation does not appear, and
            ' switched back on right after. Deletion errors are ignored under Resume Next.
            poExcelApp.DisplayAlerts = False
            poExcelApp.Sheets(lsSheetName).Delete()
            poExcelApp.DisplayAlerts = True
        End If
        On Error GoTo L1
        GoTo L2
DF1:    MsgBox(Err.Description & "(" & lsWorksheetName & ")", vbCritical + vbOKOnly, psApplSelbezaName)
        Resume Next
L1:
        MsgBox(Err.Description, vbCritical + vbOKOnly, psApplSelbezaName)
L2:
    End Sub

    ''----------------------------------------------------------------------
    '' Definicja pustej funkcji tymczasowej EvsaNiaTemporalFunction
    ''----------------------------------------------------------------------
    Function FEvsaNiaTemporalFunction(ByVal loArgsArray As Object) As Object
        ' Any error inside the function returns the text "(...)".
        On Error GoTo L0
        With poExcelApp
            ' Volatile(False) keeps the function from recalculating on every sheet change. The
            ' cancel key and the calculation interrupt key are disabled while it runs.
            .Volatile(False)
            .EnableCancelKey = XlEnableCancelKey.xlDisabled
            .CalculationInterruptKey = XlCalculationInterruptKey.xlNoKey
        End With
        paSelbezaTemporalFunctionArgs = ""
        ' Stores the raw argument list in the module-level paSelbezaTemporalFunctionArgs, which
        ' PGetPivotData2GetDataOdbc reads.
        paSelbezaTemporalFunctionArgs = loArgsArray
        ' Returns the function's own implicit result variable, which nothing in this function
        ' assigns.
        Return FEvsaNiaTemporalFunction
L0:
        Return "(...)"
    End Function
End Module
