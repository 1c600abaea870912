Imports System.Math
Imports System.IO
Imports System.Text
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Module mInternet

    ''' <summary>
    ''' Loads both language variants of the help text into the shared psEN and psPL before FMB is
    ''' called, then shows the result in a Yes/No box. Only a Yes answer opens the help site through
    ''' PGoToUrl. Errors go only into psErrorText, and the normal path does not write "OK" there.
    ''' </summary>
    Sub PInfo()
      'v1.0
      On Error GoTo pxError
Dim lsHelpEN As String
' The "{{/}}" markers sit between the lines of help and are passed on unchanged in psEN and psPL.
lsHelpEN = "Selbeza.Internet library offers (object|command|parameters):" _
    & "{{/}}" _
    & "{{/}}{Web address} / {one default command = open} / Wait={Number of mili(!)seconds} ; SendKeys={Any keys as standard VBA 'SendKeys' value}" _
    & "{{/}}{File web address} / Download / LocalFile={local file full path}" _
    & "{{/}}{Web address} / Get table / PasteTo={[Wbk]Sht!Rng}; TableNo={TableNoInteger}" _
    & "{{/}}{Web address} / PageCopyPaste / PasteTo={[Wbk]Sht!Rng}" _
    & "{{/}}{{/}}Would you like to get more help from internet site?"
Dim lsHelpPL As String
lsHelpPL = "Bibliotka Selbeza.Internet oferuje (obiekt|komenda|parametry):" _
    & "{{/}}" _
    & "{{/}}{adres URL} / {wykonywana komenda = open} / Wait={ilość mili(!)sekund} ; SendKeys={zestaw klawiszy jak w standardzie 'SendKeys' VBA}" _
    & "{{/}}{adres URL pliku} / Download / LocalFile={adres lokalny plku}" _
    & "{{/}}{adres URL} / Get table / PasteTo={[Wbk]Sht!Rng}; TableNo={numer tabeli}" _
    & "{{/}}{adres URL} / PageCopyPaste / PasteTo={[Wbk]Sht!Rng}" _
    & "{{/}}{{/}}Czy potrzebujesz więcej informacji?"
psEN = lsHelpEN
psPL = lsHelpPL
Dim liAnswer As Integer
' vbDefaultButton2 makes No the default button, so pressing Enter closes the box without opening
' any page.
liAnswer = MsgBox(FMB, vbYesNo + vbInformation + vbDefaultButton2, psApplSelbezaName)
If liAnswer = vbYes Then
    ' An empty parameter string gives no Wait and no SendKeys, so the page is only opened.
    PGoToUrl("http://product-help.example/", "")
End If
Exit Sub
pxError:
    psErrorText = "#" & Err.Description
End Sub

    ''' <summary>
    ''' lsObject is the address or local file, lsCommand picks the handler, and lsParameters is a
    ''' ";"-separated list of Name=Value pairs read with FGetParValue. Commands match
    ''' case-insensitively. A command that matches no branch does nothing and leaves psErrorText as
    ''' it was.
    ''' </summary>
    Sub PInternetCommands(ByVal PustyArgument As String, ByVal lsObject As String, ByVal lsCommand As String, ByVal lsParameters As String)
        'v1.0
        On Error GoTo pxError

            ' "INFO" in any of the three arguments wins over the command, so ("INFO", "Download",
            ' ...) shows help and downloads nothing.
            If UCase(lsObject) = "INFO" Or UCase(lsCommand) = "INFO" Or UCase(lsParameters) = "INFO" Then
                'further help
                PInfo()
                ' After the help box, the script-stopping messages replace psEN and psPL. The
                ' answer from FMB is kept in psInfoText, and psErrorText is then forced to "OK"
                ' whatever PInfo wrote.
                psEN = psInfoAboutStoppingScriptEn
                psPL = psInfoAboutStoppingScriptPl
                psInfoText = FMB()
            psErrorText = "OK"
            Exit Sub
        End If


        If UCase(lsCommand) = "OPEN" Then
            PGoToUrl(lsObject, lsParameters)
        ElseIf UCase(lsCommand) = "DOWNLOAD" Then
            PHttpDownload(lsObject, lsParameters)
        ElseIf UCase(lsCommand) = "UPLOAD" Then
            PHttpUpload(lsObject, lsParameters)
        ElseIf UCase(lsCommand) = "GETTABLE" Or UCase(lsCommand) = "GET TABLE" Then
            PGetTable(lsObject, lsCommand, lsParameters)
        ElseIf UCase(lsCommand) = "PAGECOPYPASTE" Or UCase(lsCommand) = "PAGE COPY PASTE" Then
            PPageCopyPaste(lsObject, lsParameters)
        ElseIf UCase(lsCommand) = "SAVEHTML" Or UCase(lsCommand) = "SAVE HTML" Then
            PSaveHtml(lsObject, lsParameters)
        ElseIf UCase(lsCommand) = "PUTVALUE" Then
            PrSelbeZaWebService(lsObject, lsCommand, lsParameters)
        End If
        Exit Sub
pxError:
    ' Each handler called above sets psErrorText through its own error label, so this label sees
    ' only errors raised by the dispatch itself.
    psErrorText = "#0IC:" & Err.Description ' error for (psInternetCommands)
End Sub

    ''' <summary>
    ''' Opens the address with the shell's default handler through Process.Start. It can then pause
    ''' and type keys into whichever window has the focus.
    ''' </summary>
    Sub PGoToUrl(ByVal lsWebAddress As String, Optional ByVal lsParameters As String = "")
        Dim liMiliSeconds As Integer = 0, lsSendKeys As String = ""
        On Error GoTo pxError
        Process.Start(lsWebAddress)
        'parameter Wait
        liMiliSeconds = CInt("0" & FGetParValue("Wait", lsParameters, ";"))
        If liMiliSeconds > 0 Then
            System.Threading.Thread.Sleep(liMiliSeconds)
        End If
        'parameter SendKeys
        lsSendKeys = FGetParValue("SendKeys", lsParameters, ";")
        ' SendWait blocks until the keys are processed. The keys go to the foreground window,
        ' which is why the Wait delay comes first.
        If Len(lsSendKeys) > 0 Then
            SendKeys.SendWait(lsSendKeys)
        End If
        psErrorText = "OK"
        Exit Sub
pxError:
    psErrorText = "#0:" & Err.Description
    End Sub

    ''' <summary>
    ''' Copies the resource at lsFtpFile to the path given as LocalFile in the parameters.
    ''' </summary>
    Sub PHttpDownload(ByVal lsFtpFile As String, ByVal lsParameters As String)
        On Error GoTo pxError
        Dim lsLocalFile As String
        lsLocalFile = FGetParValue("LocalFile", lsParameters, ";")
        ' Delete the eventually existing file
        If Dir(lsLocalFile) <> "" Then Kill(lsLocalFile)

        ' Perform the transfer.
        My.Computer.Network.DownloadFile(lsFtpFile, lsLocalFile)
        psErrorText = "OK"
        Exit Sub
pxError:
        psErrorText = "#0:" & Err.Description
    End Sub

    ''' <summary>
    ''' Uploads by writing a Windows ftp.exe command script into the documents folder and running it
    ''' hidden. It reads the parameters Ftp, Uid, Pwd, CharSet, Folder and TempFiles.
    ''' </summary>
    Sub PHttpUpload(ByVal lsLocalFile As String, ByVal lsParameters As String)
        On Error GoTo pxError
        Dim lsFtpScript As String
        Dim lsFtpLog As String
        Dim lsFtpServer As String
        Dim lsUser As String
        Dim lsPwd As String
        Dim lsCharset As String
        Dim lsFolder As String
        Dim lbTempFilesNotDelete As Boolean
        Dim fso As Object
        Dim sbStringBuilder As New System.Text.StringBuilder
        ' A missing local file returns "#FUF1" through pxEnd before any script is written, and
        ' skips both the "OK" and the error text.
        If Dir(Trim(lsLocalFile)) = "" Then
            psErrorText = "#FUF1: No file"
            GoTo pxEnd
        End If
        lsFtpServer = FGetParValue("Ftp", lsParameters, ";")
        lsUser = FGetParValue("Uid", lsParameters, ";")
        lsPwd = FGetParValue("Pwd", lsParameters, ";")
        lsCharset = FGetParValue("CharSet", lsParameters, ";")
        lsFolder = FGetParValue("Folder", lsParameters, ";")
        ' The "0" prefix turns a missing TempFiles into CBool("0") = False, so the temp files are
        ' deleted. TempFiles=1 gives CBool("01") = True, which keeps them and logs the output.
        lbTempFilesNotDelete = CBool("0" & FGetParValue("TempFiles", lsParameters, ";"))
        lsFtpScript = psEvsaNiaDocumentsFolder & "\" & "$Temp_EvsaNiaFtpScriptFile.txt"
        lsFtpLog = psEvsaNiaDocumentsFolder & "\" & "$Temp_EvsaNiaFtpLogFile.txt"
        Using lwFtpScript As StreamWriter = IO.File.CreateText(lsFtpScript)
            ' "ftp." is put before the host, so Ftp=host opens ftp.host.
            lwFtpScript.WriteLine("open ftp." & lsFtpServer & "")
            ' In script mode, ftp.exe reads the user name and then the password as the lines that
            ' follow open, so this order must stay.
            lwFtpScript.WriteLine(lsUser)
            lwFtpScript.WriteLine(lsPwd)
            ' Sends PASV to the server as a raw command.
            lwFtpScript.WriteLine("quote pasv")
            lwFtpScript.WriteLine("cd " & lsFolder)
            ' CharSet is written as a line of its own, so its value must be a complete ftp
            ' command.
            If Len(Trim(lsCharset)) > 0 Then
                lwFtpScript.WriteLine(lsCharset)
            End If
            lwFtpScript.WriteLine("prompt")
            ' The local path is quoted so that spaces in it survive.
            lwFtpScript.WriteLine("put " & Chr(34) & lsLocalFile & Chr(34))
            lwFtpScript.WriteLine("disconnect")
            lwFtpScript.WriteLine("bye")
            lwFtpScript.WriteLine("exit")
        End Using
        ' The paths are quoted, as the documents folder may hold spaces, and the run is waited for, so
        ' that the script with the password is deleted only once ftp.exe has finished with it.
        Shell("cmd /c ftp.exe -i -s:""" & lsFtpScript & """" & IIf(lbTempFilesNotDelete, " > """ & lsFtpLog & """", ""), AppWinStyle.Hide, True)
        ' Without TempFiles no log is ever created, so Kill may fail. Resume Next ignores that,
        ' and the handler is restored afterwards so later errors still reach pxError.
        If Not lbTempFilesNotDelete Then
            On Error Resume Next
            System.Threading.Thread.Sleep(1000)
            Kill(lsFtpScript)
            Kill(lsFtpLog)
            On Error GoTo pxError
        End If
        fso = Nothing
        psErrorText = "OK"
        Exit Sub
pxError:
        ' "#FUF0" marks failures from the transfer itself, as opposed to "#FUF1" for a missing
        ' file.
        psErrorText = "#FUF0:" & Err.Description
pxEnd:
    End Sub

    ''' <summary>
    ''' Reads the whole local file lsObject, URL-encodes it as the val field and posts it after
    ''' lsParameters. Only a reply that does not start with "#" sets psErrorText to "OK".
    ''' </summary>
    Sub PrSelbeZaWebService(ByVal lsObject As String, ByVal lsCommand As String, ByVal lsParameters As String)
        'v1.0
        On Error GoTo pxError
        Dim lsResults As String = ""

        Dim lsFileText As String
        Dim fsoFile As Object
        fsoFile = CreateObject("Scripting.FileSystemObject")
        ' Arguments 1 and -1 are the FileSystemObject constants for reading and for Unicode text.
        With fsoFile.OpenTextFile(lsObject, 1, , -1)
            lsFileText = .ReadAll()
            .Close()
        End With
        Dim loc As Long
        ' If "ByUser" appears anywhere, case-insensitively, the first nine characters are dropped
        ' and at most 1000 are kept from the tenth on. For example, a 20-character string keeps
        ' characters 10 to 20.
        loc = InStr(lsParameters, "ByUser", CompareMethod.Text)
        If loc > 0 Then lsParameters = Mid(lsParameters, 10, 1000)
        lsResults = AFnAwsPutValueByHttpPost(lsParameters & "&val=" & FUrlEncode(lsFileText))
        poExcelApp.SendKeys("{Enter}")
        ' The reply is shown between ">" and "<", so an empty or blank answer is still visible.
        MsgBox(">" & lsResults & "<")
        ' Errors from AFnAwsPutValueByHttpPost start with "#AWS1:". In that case psErrorText is
        ' not set here and keeps its earlier value.
        If UCase(Mid(lsResults, 1, 1)) <> "#" Then
            psErrorText = "OK"
        End If
        GoTo pxEnd
pxError:
        psErrorText = "#AWS0:" & Err.Description & vbCr & vbCr & lsResults ' error for (psInternetCommands)
pxEnd:
        ' pxEnd runs on both the normal and the error path, and releases the FileSystemObject.
        fsoFile = Nothing
    End Sub

    ''' <summary>
    ''' Fetches text from lsUrl through FGetTextFromTextSource and writes it to the SaveAs path,
    ''' removing any older file first.
    ''' </summary>
    Sub PSaveHtml(ByVal lsUrl As String, Optional ByVal lsParameters As String = "")
        'v1.0
        On Error GoTo pxError
        Dim lsHtml As String
        Dim lsSaveAs As String
        lsHtml = FGetTextFromTextSource(lsUrl)
        lsSaveAs = FGetParValue("SaveAs", lsParameters, ";")
        ' Delete the eventually existing file
        If Dir(lsSaveAs) <> "" Then Kill(lsSaveAs)
        nOther.PWriteToTextFile(lsSaveAs, lsHtml, True)
        psErrorText = "OK"
        Exit Sub
pxError:
        psErrorText = "#0:" & Err.Description
    End Sub

    ''' <summary>
    ''' Downloads the page and picks either the whole text (TableNo 0 or missing) or the TableNo-th
    ''' table block. It puts that on the clipboard as Unicode text and pastes it at PasteTo. The
    ''' target sheet is created if absent and cleared before pasting.
    ''' </summary>
    Sub PGetTable(ByVal lsUrl As String, ByVal lsCommand As String, ByVal lsParameters As String)
        'finall version: 2013-06-10
        'finall version: 2013-04-03 vbYes
        'finall version: 2013-04-01

        Dim loWEB As Object
        Dim lsData As String
        Dim lsTable As String
        Dim loNewSheet As Object
        Dim lsWbk As String = ""
        Dim lsSht As String = ""
        Dim lsRng As String = ""
        Dim lsPasteTo As String = ""
        Dim lsDebugSelbezaImp As String = ""
        Dim lsNewSheetName As String = ""
        Dim lsW As String = ""
        Dim qq As Object
        Dim lbDebug As Boolean = False
        On Error GoTo pxError
        If lbDebug Then MsgBox("mInternet.pGetTable.Start")
        ' Alerts stay off while sheets are cleared and pasted into. They are turned back on both
        ' at the end and in pxError.
        poExcelApp.DisplayAlerts = False
        Dim liTablePosition As Integer = 0, liTableNo As Long, lsTagOpen As String = "table"
        ' Val of a missing value is 0, so no TableNo means the whole response text is pasted.
        liTableNo = Val(FGetParValue("TableNo", lsParameters, ";"))
        If lbDebug Then MsgBox("mInternet.pGetTable.nr=" & liTableNo)

        Dim liStartPosition As Integer, liEndPosition As Integer
        loWEB = CreateObject("MSXML2.XMLHTTP") ' Visual basic 6 late bind
        ' The third argument, False, makes the request synchronous, so send blocks until the
        ' response is in.
        loWEB.Open("GET", lsUrl, False)
        loWEB.send

        lsData = loWEB.responseText

        lsPasteTo = FGetParValue("PasteTo", lsParameters, ";")
        ' PasteTo is split into workbook, sheet and range parts. A missing workbook falls back to
        ' the workbook of poEvsaNiaWorksheet, and a missing range falls back to A1.
        If lsPasteTo <> "" Then
            lsWbk = FGetPartFromAddress("WBK", lsPasteTo)
            lsSht = FGetPartFromAddress("SHT", lsPasteTo)
            lsRng = FGetPartFromAddress("RNG", lsPasteTo)
            If lbDebug Then MsgBox("mInternet.pGetTable.10")
            If lsWbk = "" Then
                lsWbk = poEvsaNiaWorksheet.parent.name
            End If
            ' set loNewSheet.. and delete if exists.. another Function
            On Error GoTo pxCreateNewSheet
            loNewSheet = poExcelApp.Workbooks(lsWbk).Sheets(lsSht)
            On Error GoTo pxError
            If lbDebug Then MsgBox("mInternet.pGetTable.15")
            If lsRng = "" Then
                lsRng = "A1"
            End If
            If lbDebug Then MsgBox("mInternet.pGetTable.Pars: Wbk=" & lsWbk & ", loNewSheet=" & lsSht & ", Rng=" & lsRng)
            If lsWbk = "" Then
                lsWbk = poEvsaNiaWorksheet.parent.name
            End If
            ' Deleting all cells clears the target sheet, so each run replaces its earlier
            ' contents.
            poExcelApp.Workbooks(lsWbk).Sheets(lsSht).cells.delete()
        End If
        If lbDebug Then MsgBox("mInternet.pGetTable.20")
        'copy table to clipboard and 
        If liTableNo = 0 Then
            If lbDebug Then MsgBox("mInternet.pGetTable.22")
            My.Computer.Clipboard.SetText(lsData, TextDataFormat.UnicodeText)
            If lbDebug Then MsgBox("mInternet.pGetTable.24")
            poExcelApp.Workbooks(lsWbk).Sheets(lsSht).Paste(poExcelApp.Workbooks(lsWbk).Sheets(lsSht).range(lsRng))
            If lbDebug Then MsgBox("mInternet.pGetTable.26")
            poExcelApp.CutCopyMode = False
            If lbDebug Then MsgBox("mInternet.pGetTable.28")
        Else
            'get X table
            Dim i As Long
            ' Each pass searches from one character past the previous hit, so TableNo=3 lands on
            ' the third "<table" occurrence, matched case-insensitively. If fewer exist, InStr
            ' returns 0 and the loop stops.
            For i = 1 To liTableNo
                liTablePosition = InStr(liTablePosition + 1, lsData, "<" & lsTagOpen, CompareMethod.Text)
                If liTablePosition = 0 Then Exit For
            Next i
            If liTablePosition > 0 Then
                If lbDebug Then MsgBox("mInternet.pGetTable.30")
                liStartPosition = liTablePosition
                liEndPosition = InStr(liStartPosition + 1, lsData, "</" & lsTagOpen, CompareMethod.Text)
                ' The slice runs from "<table" through the first "</table" after it, because
                ' Len("table") + 2 = 7 is the length of "</table". With start 10 and end 50, the
                ' length is 50 - 10 + 7 = 47, covering positions 10 to 56. With nested tables, the
                ' first closing tag found ends the slice.
                lsTable = Mid(lsData, liStartPosition, liEndPosition - liStartPosition + Len(lsTagOpen) + 2)
                'copy table to clipboard
                If lbDebug Then MsgBox("mInternet.pGetTable.32")
                My.Computer.Clipboard.SetText(lsTable, TextDataFormat.UnicodeText)
                If lbDebug Then MsgBox("mInternet.pGetTable.34")
                poExcelApp.Workbooks(lsWbk).Sheets(lsSht).Paste(poExcelApp.Workbooks(lsWbk).Sheets(lsSht).range(lsRng))
                If lbDebug Then MsgBox("mInternet.pGetTable.36")
                poExcelApp.CutCopyMode = False
                If lbDebug Then MsgBox("mInternet.pGetTable.38")
            Else
                ' When fewer than TableNo tables exist, a short note is written into the target
                ' cell instead of a paste.
                poExcelApp.Workbooks(lsWbk).Sheets(lsSht).range(lsRng).Value = "No table: " & liTableNo
            End If
        End If
        If lbDebug Then MsgBox("mInternet.pGetTable.End")

        poExcelApp.DisplayAlerts = True
        psErrorText = "OK"
        Exit Sub
' Adds the sheet after the last sheet and gives it the requested name. Resume then re-executes the
' lookup that failed.
pxCreateNewSheet:
        If lbDebug Then MsgBox("mInternet.pGetTable.Err1")
        qq = poExcelApp.Workbooks(lsWbk).Sheets.Add(After:=poExcelApp.Workbooks(lsWbk).Sheets(poExcelApp.Workbooks(lsWbk).Sheets.Count))
        qq.name = lsSht
        qq = Nothing
        Resume
pxError:
        poExcelApp.DisplayAlerts = True
        ' The error text here starts with "0:" and has no "#" prefix.
        psErrorText = "0:" & Err.Description
    End Sub

    ''' <summary>
    ''' Opens the page like PGoToUrl, with the same Wait and SendKeys handling. The sent keys must
    ''' leave the page content on the clipboard, because the paste takes whatever the clipboard
    ''' holds at that moment.
    ''' </summary>
    Sub PPageCopyPaste(ByVal lsUrl As String, ByVal lsParameters As String)
        'finall version: 2013-06-10
        'finall version: 2013-04-03 vbYes
        'finall version: 2013-04-01

        Dim loNewSheet As Object
        Dim lsWbk As String = ""
        Dim lsSht As String = ""
        Dim lsRng As String = ""
        Dim lsPasteTo As String = ""
        Dim lsDebugSelbezaImp As String = ""
        Dim lsNewSheetName As String = ""
        Dim lsW As String = ""
        Dim qq As Object
        Dim liMiliSeconds As Integer = 0, lsSendKeys As String = ""
        Dim lbDebug As Boolean = False
        On Error GoTo pxError
        Process.Start(lsUrl)
        'parameter Wait
        liMiliSeconds = CInt("0" & FGetParValue("Wait", lsParameters, ";"))
        If liMiliSeconds > 0 Then
            System.Threading.Thread.Sleep(liMiliSeconds)
        End If
        'parameter SendKeys
        lsSendKeys = FGetParValue("SendKeys", lsParameters, ";")
        If Len(lsSendKeys) > 0 Then
            SendKeys.SendWait(lsSendKeys)
        End If

        lsPasteTo = FGetParValue("PasteTo", lsParameters, ";")
        ' Without PasteTo the page is only opened and the keys sent, and nothing is pasted.
        If lsPasteTo <> "" Then
            lsWbk = FGetPartFromAddress("WBK", lsPasteTo)
            lsSht = FGetPartFromAddress("SHT", lsPasteTo)
            lsRng = FGetPartFromAddress("RNG", lsPasteTo)
            If lbDebug Then MsgBox("mInternet.pPageCopyPaste.10")
            If lsWbk = "" Then
                lsWbk = poEvsaNiaWorksheet.parent.name
            End If
            ' set loNewSheet.. and delete if exists.. another Function
            On Error GoTo pxCreateNewSheet
            loNewSheet = poExcelApp.Workbooks(lsWbk).Sheets(lsSht)
            On Error GoTo pxError
            If lbDebug Then MsgBox("mInternet.pPageCopyPaste.15")
            If lsRng = "" Then
                lsRng = "A1"
            End If
            If lbDebug Then MsgBox("mInternet.pPageCopyPaste.Pars: Wbk=" & lsWbk & ", loNewSheet=" & lsSht & ", Rng=" & lsRng)
            If lsWbk = "" Then
                lsWbk = poEvsaNiaWorksheet.parent.name
            End If
            poExcelApp.Workbooks(lsWbk).Sheets(lsSht).cells.delete()
            ' What the keys copied from the page is pasted at the target.
            poExcelApp.Workbooks(lsWbk).Sheets(lsSht).Paste(poExcelApp.Workbooks(lsWbk).Sheets(lsSht).range(lsRng))
            poExcelApp.CutCopyMode = False
        End If
        If lbDebug Then MsgBox("mInternet.pPageCopyPaste.20")

        psErrorText = "OK"
        Exit Sub
pxCreateNewSheet:
        If lbDebug Then MsgBox("mInternet.pPageCopyPaste.Err1")
        qq = poExcelApp.Workbooks(lsWbk).Sheets.Add(After:=poExcelApp.Workbooks(lsWbk).Sheets(poExcelApp.Workbooks(lsWbk).Sheets.Count))
        qq.name = lsSht
        qq = Nothing
        Resume
pxError:
        poExcelApp.DisplayAlerts = True
        ' The error text here is the bare description, with no code prefix.
        psErrorText = Err.Description
    End Sub

    ''' <summary>
    ''' Puts lsText on the clipboard through a late-bound COM object created from its class id:
    ''' SetText fills the object and PutInClipboard publishes it.
    ''' </summary>
    Sub PCopyTextToClipboard(ByVal lsText As String)
        Dim lbDebug As Boolean = False
        If lbDebug Then MsgBox("mInternet.pCopyToCipboard.Start")
        Dim loClipboard As Object
        loClipboard = CreateObject("new:{1C3B4210-F441-11CE-B9EA-00AA006B1A69}")
        loClipboard.SetText(lsText)
        loClipboard.PutInClipboard()
        loClipboard = Nothing
    End Sub

    ''' <summary>
    ''' Counts all running processes, writes the count to the console, then compares the first seven
    ''' characters of each process name, upper-cased, with a fixed name.
    ''' </summary>
    Sub Main()

        Dim allProcesses As Process() = _
            Process.GetProcesses
        Console.WriteLine("Count: {0}", allProcesses.Length)

        For Each oneProcess In allProcesses
            If UCase(Left(oneProcess.ProcessName, 7)) = "FIREFOX" Then
            End If
        Next oneProcess
    End Sub


    ''' <summary>
    ''' Posts the query (name=value pairs joined by "&amp;") to the web service and returns its answer.
    ''' The service address is WebServiceUrl= in EvsaNia.ini, so a run can point it at any host.
    ''' </summary>
    Function AFnAwsPutValueByHttpPost(ByVal lsQuery As String) As String
        On Error GoTo LError
        Dim lsUrl As String = FGetDataText(psEvsaNiaDocumentsFolder & "\EvsaNia.ini", "", "WebServiceUrl=.*\r?", "WebServiceUrl= \r", "")
        Using loClient As New System.Net.WebClient
            loClient.Headers(System.Net.HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            ' UploadString with "POST" sends the query as the form body and returns the response
            ' text. Leaving through Return still disposes the client. Any network or HTTP failure
            ' goes to LError, and the leading "#" there makes PrSelbeZaWebService treat the result
            ' as a failure.
            Return loClient.UploadString(lsUrl, "POST", lsQuery)
        End Using
LError:
        Return "#AWS1:" & Err.Description
    End Function
End Module
