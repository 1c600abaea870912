''' <summary>
''' Runs script commands of the form object|command|parameters against Internet Explorer through
''' late-bound COM, where the object is a web address and the parameters are a semicolon-separated
''' list read with FGetParValue. PInternetExplorerCommands picks a procedure by command text. Most
''' of those procedures create or attach to an IE instance, navigate, poll Busy until loading stops,
''' and then read, fill or save the page. Page text reaches Excel through PPasteTableData, which
''' pastes via the clipboard into a recreated sheet, or reaches disk through PWriteToTextFile. The
''' outcome is left in mDeclarations.psErrorText: "OK" on success, or text carrying Err.Description
''' on failure.
''' </summary>
Module mInternetExplorer
    Private Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    Public Declare Function SetForegroundWindow Lib "user32.dll" (ByVal hwnd As IntPtr) As Integer

    ''' <summary>
    ''' Shows the command syntax in a Yes/No box whose default button is No. Only an explicit Yes
    ''' opens the help page through mInternet.PGoToUrl.
    ''' </summary>
    Public Sub PInfo()
        Dim i As Integer
        i = MsgBox("Selbeza.InternetExplorer library offers (object|command|parameters):" & vbCr _
                 & vbCr _
                 & "{Web address} | Open | " _
                 & "UseExisting={0,1}; " _
                 & "LeaveOpen={0,1}; " _
                 & "Debug={0,1}" & vbCr _
                 & vbCr _
                 & "{Web address} | InputData | " _
                 & "Input(1-10).Text=; " _
                 & "Input(1-10).Pos=; " _
                 & "Submit(1-10).Pos; " _
                 & "LeaveOpen={0,1}; " _
                 & "TestMode={0,1}; " _
                 & "AllTags={0,1}; " _
                 & "Debug={0,1}" & vbCr _
                 & vbCr _
                 & "{Web address} | GetElement | " _
                 & "TagName={HtmlTagName}; " _
                 & "ElementNo={ElementIdInteger}; " _
                 & "TestMode={0,1}; " _
                 & "PasteTo=[{Wbk}]{Sht}!{Rng}; " _
                 & "Debug={0,1}" & vbCr _
                 & vbCr _
                 & "Would you like to get more help from " & mDeclarations.psApplSelbezaName & " internet site?" _
                 , vbYesNo + vbInformation + vbDefaultButton2 _
                 , mDeclarations.psApplSelbezaName _
                 )
        If i = vbYes Then mInternet.PGoToUrl("http://vendor.example/scripting", "")
    End Sub

    ''' <summary>
    ''' Commands are matched case-insensitively, and the two-word ones are accepted with or without
    ''' the space, so "Get Element" and "GETELEMENT" both reach PGetElement. A command matching no
    ''' branch does nothing and leaves psErrorText unchanged.
    ''' </summary>
    Public Sub PInternetExplorerCommands(ByVal PustyArgument As String, ByVal lsObject As String, ByVal lsCommand As String, ByVal lsParameters As String)
        On Error GoTo L0

        ' INFO in any of the three fields takes priority over the command, so "x|Open|INFO" shows
        ' help instead of opening the page.
        If UCase(lsObject) = "INFO" Or UCase(lsCommand) = "INFO" Or UCase(lsParameters) = "INFO" Then
            PInfo()
            mDeclarations.psEN = mDeclarations.psInfoAboutStoppingScriptEn
            mDeclarations.psPL = mDeclarations.psInfoAboutStoppingScriptPl
            mDeclarations.psInfoText = FMB()
            mDeclarations.psErrorText = "OK"
        ElseIf UCase(lsCommand) = "OPEN" Then
            POpen(lsObject, lsParameters)
        ElseIf UCase(lsCommand) = "INPUTDATA" Or UCase(lsCommand) = "INPUT DATA" Then
            PInputData(lsObject, lsParameters)
        ElseIf UCase(lsCommand) = "GETELEMENT" Or UCase(lsCommand) = "GET ELEMENT" Then
            PGetElement(lsObject, lsParameters)
        ElseIf UCase(lsCommand) = "SAVEHTML" Or UCase(lsCommand) = "SAVE HTML" Then
            PSaveHtml(lsObject, lsParameters)
        ElseIf UCase(lsCommand) = "GETCOPIED" Or UCase(lsCommand) = "GET COPIED" Then
            PGetPageContentByCopyAndPaste(lsObject, lsParameters)
        ElseIf UCase(lsCommand) = "TEST" Then
            PTest()
        End If
        Exit Sub
' Catches errors that escape the called procedure, such as the one PPasteTableData re-raises, and
' reports them with a "#" prefix.
L0:
        mDeclarations.psErrorText = "#" & Err.Description
    End Sub

    ''' <summary>
    ''' Opens the address in a visible browser. Each flag is read by prefixing "0" to its value and
    ''' letting VB convert the string to Boolean: a missing value gives "0", which is False, and "1"
    ''' gives "01", which is True.
    ''' </summary>
    Public Sub POpen(ByVal lsUrl As String, ByVal lsParameters As String)
        Dim loIeApp As Object
        Dim loIeDoc As Object
        Dim lbLeaveOpen As Boolean = False
        Dim lbUseExisting As Boolean = False
        Dim lbDebug As Boolean = False
        ' Debug is read under Resume Next, so a malformed value leaves debugging off instead of
        ' failing the command.
        On Error Resume Next
        lbDebug = "0" & FGetParValue("Debug", lsParameters, ";")

        On Error GoTo L0
        If lbDebug Then MsgBox("mInternetExplorer.pOpen.Start")
        lbLeaveOpen = "0" & FGetParValue("LeaveOpen", lsParameters, ";")
        lbUseExisting = "0" & FGetParValue("UseExisting", lsParameters, ";")
        If lbDebug Then MsgBox("mInternetExplorer.pOpen.10")
        ' UseExisting=1 takes the GetObject route instead of CreateObject to obtain the browser
        ' object.
        If lbUseExisting Then
            loIeApp = GetObject(vbNullString, "InternetExplorer.Application")
        Else
            loIeApp = CreateObject("InternetExplorer.Application") 'open IE as an object
        End If
        loIeApp.Visible = 1
        If lbDebug Then MsgBox("mInternetExplorer.pOpen.20")

        loIeApp.navigate(lsUrl) '~~> Load the page

        ' Polls once a second with no timeout, so the command waits for as long as IE reports
        ' Busy.
        Do While loIeApp.Busy '~~> Wait until page is fully loaded
            Threading.Thread.Sleep(1000)
        Loop
        If lbDebug Then MsgBox("mInternetExplorer.pOpen.30")
        loIeApp.Visible = 1
        If lbDebug Then MsgBox("mInternetExplorer.pOpen.End")
        mDeclarations.psErrorText = "OK"

        ' Success jumps past the handler, but both paths meet at l1, so the close-down below runs
        ' after errors too.
        GoTo l1
L0:
        If lbDebug Then MsgBox("mInternetExplorer.pOpen.Err0")
        mDeclarations.psErrorText = "#0:" & Err.Description
l1:
        ' Unless LeaveOpen=1, the browser is quit. A LeaveOpen value that fails conversion leaves
        ' the flag False, so the browser is closed.
        If lbLeaveOpen = False Then
            loIeApp.Quit
            loIeDoc = Nothing
            loIeApp = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Fills a form by position. Each element of document.all, in document order, whose nodename is
    ''' INPUT or BUTTON (or every element when AllTags=1) gets the next 1-based number.
    ''' Input{n}.Text is written into the element numbered Input{n}.Pos, and the element numbered
    ''' Submit{n}.Pos is focused and clicked, for n from 1 to 10. Example:
    ''' Input1.Pos=2;Input1.Text=abc;Submit1.Pos=3 writes abc into the second counted element and
    ''' clicks the third.
    ''' </summary>
    Public Sub PInputData(ByVal lsUrl As String, ByVal lsParameters As String)
        Dim loHtmlElement As Object
        Dim loIeApp As Object
        Dim loIeDoc As Object
        Dim loWbk As Object
        Dim lsText1 As String = ""
        Dim liPos1 As Integer = 1
        Dim liPos2 As Integer = 1
        Dim liCurElement As Integer = 0
        Dim liTestMode As Integer = 0
        Dim lbLeaveOpen As Boolean = False
        Dim lbAllTags As Boolean = False
        Dim lsSaveAs As String
        Dim lsrowHtml As String
        Dim lbDebug As Boolean = False
        On Error Resume Next
        lbDebug = "0" & FGetParValue("Debug", lsParameters, ";")

        On Error GoTo L0
        If lbDebug Then MsgBox("mInternetExplorer.pInputData.Start")
        ' CBool yields True or False, which stored in an Integer becomes -1 or 0. The later If
        ' tests treat any non-zero value as test mode.
        liTestMode = CBool("0" & FGetParValue("TestMode", lsParameters, ";"))
        lbLeaveOpen = "0" & FGetParValue("LeaveOpen", lsParameters, ";")
        lbAllTags = "0" & FGetParValue("AllTags", lsParameters, ";")
        loWbk = ""
L10:
        loIeApp = CreateObject("InternetExplorer.Application") 'open IE as an object
        loIeApp.Visible = 1

        loIeApp.navigate(lsUrl) '~~> Load the page

l20:    Do While loIeApp.Busy '~~> Wait until page is fully loaded
            Threading.Thread.Sleep(1000)
        Loop

        loIeDoc = loIeApp.document

        ' The body HTML is captured before any field is filled or clicked, so the SaveAs file
        ' holds the page as first loaded.
        lsrowHtml = loIeDoc.body.outerhtml()
        ' In test mode a new workbook gets a header row and a sheet named HtmlNodeList. The walk
        ' then lists one row per counted element, starting at row 2.
        If liTestMode Then
            loWbk = poExcelApp.Workbooks.Add
            With loWbk.sheets(1)
                .range("A1").value = "Pos"
                .range("B1").value = "TagName"
                .range("C1").value = "Name"
                .range("D1").value = "Id"
                .range("E1").value = "Text"
                .range("F1").value = "Value"
                .name = "HtmlNodeList"
            End With
        End If
        liCurElement = 0
        For Each loHtmlElement In loIeDoc.all
            If UCase(loHtmlElement.nodename) = "INPUT" _
            Or UCase(loHtmlElement.nodename) = "BUTTON" _
            Or lbAllTags Then
                liCurElement = liCurElement + 1
                If lbDebug Then MsgBox("mInternetExplorer.pInputData.34")
                If liTestMode Then
                    ' Not every element exposes name, id, text or value through late binding, so
                    ' errors are ignored while a row is written. The element's value is set to its
                    ' number so the page shows which Pos to use.
                    On Error Resume Next
                    With loWbk.sheets(1)
                        .cells(liCurElement + 1, 1).value = liCurElement
                        .cells(liCurElement + 1, 2).value = loHtmlElement.nodename
                        .cells(liCurElement + 1, 3).value = loHtmlElement.name
                        .cells(liCurElement + 1, 4).value = loHtmlElement.id
                        .cells(liCurElement + 1, 5).value = loHtmlElement.text
                        .cells(liCurElement + 1, 6).value = loHtmlElement.value
                    End With
                    loHtmlElement.Value = liCurElement
                    On Error GoTo L0
                Else
                    On Error Resume Next
                    If lbDebug Then MsgBox("mInternetExplorer.pInputData.40")

                    ' All ten Input slots are checked for every counted element. A missing Pos
                    ' becomes Val("0")=0 and never matches, because numbering starts at 1. A slot
                    ' with empty Text is skipped even when its Pos matches.
                    For liInput As Integer = 1 To 10
                        lsText1 = FGetParValue("Input" & liInput & ".Text", lsParameters, ";")
                        liPos1 = Val("0" & FGetParValue("Input" & liInput & ".Pos", lsParameters, ";"))
                        If (liCurElement = liPos1) Then
                            If lsText1 <> "" And liPos1 <> 0 Then
                                loHtmlElement.Value = lsText1
                            End If
                        End If
                    Next liInput
                    ' Clicks happen during the same walk, in position order. A field numbered
                    ' after a Submit position is therefore filled only after that element has been
                    ' clicked.
                    For liSubmit As Integer = 1 To 10
                        liPos2 = Val("0" & FGetParValue("Submit" & liSubmit & ".Pos", lsParameters, ";"))
                        If (liCurElement = liPos2) Then
                            If liPos2 <> 0 Then
                                loHtmlElement.Focus
                                loHtmlElement.click
                            End If
                        End If
                    Next liSubmit
                    On Error GoTo L0
                End If
            End If
        Next loHtmlElement

        ' Waits again after the walk. While Busy, each pass sleeps and then spins until readyState
        ' is non-zero.
        Do While loIeApp.Busy '~~> Wait until page is fully loaded
            Threading.Thread.Sleep(1000)
            Do
            Loop Until loIeApp.readystate <> 0
        Loop
        lsSaveAs = FGetParValue("SaveAs", lsParameters, ";")
        PWriteToTextFile(lsSaveAs, lsrowHtml, True)
        loIeApp.Visible = 1
        If lbDebug Then MsgBox("mInternetExplorer.pInputData.End")
        mDeclarations.psErrorText = "OK"

        GoTo l1
L0:
        If lbDebug Then MsgBox("mInternetExplorer.pInputData.Err0")
        mDeclarations.psErrorText = "#0:" & Err.Description
l1:
        ' In test mode the browser stays open even without LeaveOpen, so the numbered page can be
        ' inspected.
        If lbLeaveOpen = False Then
            If Not liTestMode Then
                loIeApp.Quit
                loIeDoc = Nothing
                loIeApp = Nothing
                loHtmlElement = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses no browser. The text that FGetTextFromTextSource returns for the address goes straight
    ''' to PPasteTableData, whose PasteTo and SaveAsTxt parameters decide where it ends up.
    ''' </summary>
    Public Sub PGetPageContentByCopyAndPaste(ByVal lsUrl As String _
                                           , ByVal lsParameters As String _
                                           )
        Dim lbDebug As Boolean = False
        Dim lsContent As String
        On Error Resume Next
        ' Without the "0" prefix, a missing Debug value is an empty string that fails conversion,
        ' and Resume Next leaves lbDebug False.
        lbDebug = FGetParValue("Debug", lsParameters, ";")
        On Error GoTo L0

        lsContent = FGetTextFromTextSource(lsUrl)

        PPasteTableData(lsContent, lsParameters)
        mDeclarations.psErrorText = "OK"
        Exit Sub

L0:
        mDeclarations.psErrorText = "#0:" & Err.Description
    End Sub
    ''' <summary>
    ''' Loads the page in a hidden browser, waiting until it is no longer Busy and readyState is 4
    ''' (complete). It then picks the ElementNo-th element of the requested TagName, shows it and
    ''' pastes it. TagName defaults to table.
    ''' </summary>
    Public Sub PGetElement(ByVal lsUrl As String _
                         , ByVal lsParameters As String _
                         )
        Dim loIeApp
        Dim loIeDoc
        Dim loHtmlElement
        Dim lsTagName As String
        Dim lsRowHtml As String
        Dim lsCellHtml As String
        Dim liElementNo As Integer
        Dim liCurElementNo As Integer
        Dim lbDebug As Boolean = False

        On Error Resume Next
        lbDebug = FGetParValue("Debug", lsParameters, ";")

        On Error GoTo L21
        loIeApp = Nothing
        If lbDebug Then MsgBox("mInternetExplorer.pGetElement.Start")
        loIeApp = CreateObject("InternetExplorer.Application")       'open IE as an object
        loIeApp.Visible = 0
        liElementNo = Val("0" & FGetParValue("ElementNo", lsParameters, ";"))
        lsTagName = FGetParValue("TagName", lsParameters, ";")
        If lsTagName = "" Then lsTagName = "table"
        If lbDebug Then MsgBox("mInternetExplorer.pGetElement.10")

        liCurElementNo = 1
        ' ElementNo missing or 0 overrides any TagName and selects the first body element.
        If liElementNo = 0 Then lsTagName = "body" : liElementNo = 1
        loIeApp.navigate(lsUrl)      '~~> Load the web page


        Do While loIeApp.Busy Or loIeApp.readystate <> 4    '~~> Wait until whole page is fully loaded
            Threading.Thread.Sleep(1000)
        Loop
        If lbDebug Then MsgBox("mInternetExplorer.pGetElement.20")

        loIeDoc = Nothing
        loIeDoc = loIeApp.document
        If lbDebug Then MsgBox("mInternetExplorer.pGetElement.30")
        loHtmlElement = Nothing
        For Each loHtmlElement In loIeDoc.all
            If lbDebug Then MsgBox("mInternetExplorer.pGetElement.32")
            lsRowHtml = ""
            lsCellHtml = ""
            ' The branch is chosen by the requested TagName; lsRowHtml is the text that an element
            ' of that kind gives, by which the element is picked below.
            Select Case LCase(lsTagName)
                Case "all"
                    lsRowHtml = "[all]"
                    ' With "all" every element matches, so ElementNo only decides on which pass
                    ' the walk stops. The content is always the whole page text from
                    ' FGetTextFromTextSource.
                    lsCellHtml = FGetTextFromTextSource(lsUrl)
                Case "body"
                    lsRowHtml = "[object HTMLBodyElement]"
                    ' For body, table and row, innerHTML is wrapped in tags built from the TagName
                    ' itself, so row gives <row>...</row>. The remaining kinds return innerHTML
                    ' unwrapped.
                    lsCellHtml = "<" & LCase(lsTagName) & ">" _
                               & loHtmlElement.innerhtml _
                               & "</" & LCase(lsTagName) & ">"
                Case "table"
                    lsRowHtml = "[object HTMLTableElement]"
                    lsCellHtml = "<" & LCase(lsTagName) & ">" _
                               & loHtmlElement.innerhtml _
                               & "</" & LCase(lsTagName) & ">"
                Case "row"
                    lsRowHtml = "[object HTMLTableRowElement]"
                    lsCellHtml = "<" & LCase(lsTagName) & ">" _
                               & loHtmlElement.innerhtml _
                               & "</" & LCase(lsTagName) & ">"
                Case "cell"
                    lsRowHtml = "[object HTMLTableDataCellElement]"
                    lsCellHtml = loHtmlElement.innerhtml
                Case "link"
                    lsRowHtml = "[object HTMLLinkElement]"
                    lsCellHtml = loHtmlElement.innerhtml
                Case "head"
                    lsRowHtml = "[object HTMLHeadElement]"
                    lsCellHtml = loHtmlElement.innerhtml
                Case "meta"
                    lsRowHtml = "[object HTMLMetaElement]"
                    lsCellHtml = loHtmlElement.innerhtml
                Case "style"
                    lsRowHtml = "[object HTMLStyleElement]"
                    lsCellHtml = loHtmlElement.innerhtml
                Case "div"
                    lsRowHtml = "[object HTMLDivElement]"
                    lsCellHtml = loHtmlElement.innerhtml
            End Select
            ' Only the ElementNo-th element of that kind is shown and pasted ("all" is the page).
            If lsRowHtml = "[all]" Or lsRowHtml = loHtmlElement.toString() Then
                ' Example: TagName=table;ElementNo=2. The first table raises the counter from 1 to
                ' 2, the second table matches, and the walk ends after pasting.
                If liCurElementNo = liElementNo Then
                    ' The message box appears whether or not Debug is set.
                    MsgBox(lsCellHtml)
                    PPasteTableData(lsCellHtml, lsParameters)
                    Exit For
                End If
                liCurElementNo = liCurElementNo + 1
            End If

            If lbDebug Then MsgBox("mInternetExplorer.pGetElement.40")
            If lbDebug Then MsgBox("mInternetExplorer.pGetElement.NodeName=" & loHtmlElement.nodename)
        Next loHtmlElement
        mDeclarations.psErrorText = "OK"

        GoTo L22
L21:
        mDeclarations.psErrorText = "#0:" & Err.Description
' Runs after both success and error, so the browser is always quit.
L22:
        loHtmlElement = Nothing
        loIeDoc = Nothing
        loIeApp.Quit      '~~> Close when done
        loIeApp = Nothing
    End Sub
    ''' <summary>
    ''' Splits PasteTo of the form [Wbk]Sht!Rng with FGetPartFromAddress. The target sheet is
    ''' deleted and then looked up; the failed lookup drops into L0, which recreates the sheet, so
    ''' the paste lands on a fresh sheet.
    ''' </summary>
    Public Sub PPasteTableData(ByVal lsTextToPaste As Object _
                             , ByVal lsParameters As Object _
                             )
        Dim loNewWorksheet As Object
        Dim lsWbk As String = "" _
          , lsSht As String = "" _
          , lsRng As String = "" _
          , lsPasteTo As String = "" _
          , lsName As String = ""
        Dim loSheet As Object
        Dim lbDebug As Boolean = False
        On Error GoTo L1

        lsPasteTo = FGetParValue("PasteTo", lsParameters, ";")
        If lsPasteTo <> "" Then
            lsWbk = FGetPartFromAddress("WBK", lsPasteTo)
            lsSht = FGetPartFromAddress("SHT", lsPasteTo)
            lsRng = FGetPartFromAddress("RNG", lsPasteTo)
            ' An empty workbook part defaults to the workbook that holds poEvsaNiaWorksheet.
            If lsWbk = "" Then lsWbk = poEvsaNiaWorksheet.parent.name

            ' Alerts are turned off so Excel does not ask for confirmation before deleting. Errors
            ' are ignored because the sheet may not exist yet.
            On Error Resume Next
            poExcelApp.DisplayAlerts = False
            poExcelApp.Workbooks(lsWbk).Sheets(lsSht).delete
            poExcelApp.DisplayAlerts = True

            On Error GoTo L0
            ' With the sheet just deleted, this lookup normally fails into L0, whose Resume runs
            ' this line again once the sheet exists.
            loSheet = poExcelApp.Workbooks(lsWbk).Sheets(lsSht)

            On Error GoTo L1

            ' An empty range part makes the paste start at A1.
            If lsRng = "" Then lsRng = "A1"

            If lbDebug Then MsgBox("mInternetExplorer.pPasteTableData.Pars: " _
                           & "Wbk=" & lsWbk _
                           & ", loNewSheet=" & lsSht _
                           & ", Rng=" & lsRng _
                           )

            If lsWbk = "" Then lsWbk = poEvsaNiaWorksheet.parent.name

            ' The workbook, sheet and range are activated and selected because the sheet's Paste
            ' puts clipboard contents at the current selection. Clearing the cells first covers
            ' the case where the delete above did not remove the sheet.
            With poExcelApp.Workbooks(lsWbk)
                .Sheets(lsSht).cells.delete
                .Activate
                .Sheets(lsSht).activate
                .Sheets(lsSht).range(lsRng).select
            End With
            My.Computer.Clipboard.SetText(lsTextToPaste, TextDataFormat.UnicodeText)  'Copy to Clipboard
            poExcelApp.DisplayAlerts = False
            poExcelApp.Workbooks(lsWbk).Sheets(lsSht).Paste
            poExcelApp.DisplayAlerts = True
            poExcelApp.CutCopyMode = False
            ' After the paste the selection covers the pasted block, which gets the Name parameter
            ' or "_" plus the sheet name. Example: PasteTo=Data!B2 with no Name gives the range
            ' name "_Data".
            lsName = FGetParValue("Name", lsParameters, ";")
            If lsName <> "" Then
                poExcelApp.Selection.name = lsName
            Else
                poExcelApp.Selection.name = "_" & lsSht
            End If
        End If
        ' SaveAsTxt is independent of PasteTo, so the text can be pasted, saved, both or neither.
        ' lsPasteTo is reused only to hold the file name.
        lsPasteTo = FGetParValue("SaveAsTxt", lsParameters, ";")
        If lsPasteTo <> "" Then
            PWriteToTextFile(lsPasteTo, lsTextToPaste, True)
        End If

        Exit Sub
' Adds a sheet after the current last sheet, gives it the requested name, and Resume retries the
' lookup that failed.
L0:
        If lbDebug Then MsgBox("mInternetExplorer.pPasteTableData.Err1")
        loNewWorksheet = poExcelApp.Workbooks(lsWbk).Sheets.Add(, poExcelApp.Workbooks(lsWbk).Sheets(poExcelApp.Workbooks(lsWbk).Sheets.Count))
        loNewWorksheet.name = lsSht
        loNewWorksheet = Nothing
        Resume

' DisplayAlerts is restored before the error is passed on, in case the failure came while alerts
' were off.
L1:
        poExcelApp.DisplayAlerts = True
        ' The caller's handler reports the failure, so that it does not go on to report OK.
        Err.Raise(Err.Number, , Err.Description)
    End Sub

    ''' <summary>
    ''' Loads the page in a hidden browser, waiting only on Busy, and writes body.outerHTML to the
    ''' SaveAs file. Errors are reported with a "0#:" prefix, and the browser is quit on both paths.
    ''' </summary>
    Public Sub PSaveHtml(ByVal lsUrl As String _
                       , ByVal lsParameters As String _
                       )
        Dim loIeApp As Object
        Dim lbDebug As Boolean = False
        On Error Resume Next
        lbDebug = FGetParValue("Debug", lsParameters, ";")
        On Error GoTo L0
        loIeApp = Nothing
        loIeApp = CreateObject("InternetExplorer.Application")      'open IE as an object
        loIeApp.Visible = 0

        loIeApp.navigate(lsUrl)        '~~> Load the page

        Do While loIeApp.Busy                '~~> Wait until page is fully loaded
            Threading.Thread.Sleep(1000)
        Loop
        Dim lsSaveAs As String
        Dim lsHtmlContent As String

        lsSaveAs = FGetParValue("SaveAs", lsParameters, ";")
        lsHtmlContent = loIeApp.Document.body.outerhtml()

        PWriteToTextFile(lsSaveAs, lsHtmlContent, True)
        mDeclarations.psErrorText = "OK"
        GoTo l1

L0:
        mDeclarations.psErrorText = "0#:" & Err.Description
l1:
        loIeApp.Quit      '~~> Close when done
        loIeApp = Nothing
    End Sub
    ''' <summary>
    ''' Opens two fixed pages one after the other in a visible browser, spinning on Busy without
    ''' sleeping, and shows the second page's body HTML in a message box.
    ''' </summary>
    Public Sub PTest()
        Dim IE

        IE = CreateObject("InternetExplorer.Application")
        IE.visible = True
        IE.Navigate("http://www.vendor.example/samples/Data/ODBC/SalesInHTML/Region.htm")

        Do While IE.Busy
        Loop

        psErrorText = "OK"
        IE.Navigate("http://www.vendor.example/samples/Data/ODBC/SalesInHTML/Towar.htm")

        Do While IE.Busy
        Loop

        MsgBox(IE.Document.Body.innerHTML)
        psErrorText = "OK"
        IE.Quit
        IE = Nothing
    End Sub

End Module
