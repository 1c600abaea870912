' Reads values from "name=value" parameter strings, splits workbook-style addresses such as
' "[Book.xlsx]Sheet!B4:G12" into parts, decides whether SQL text changes data, transposes 2D
' arrays, and fetches remote JSON. FGetDataGSheets and FGetRateNbp both check text with
' FIsJsonText before evaluating it in a JScript scriptcontrol and reading fields through a
' generated function named myFun1. If the scriptcontrol cannot be created at the call,
' FGetDataGSheets falls back to the single instance cached by CreateObjectx86, and it releases
' that cache on every exit. Failures come back as values rather than exceptions: "" from
' FGetParValue, "0:" plus the error text from FGetDataGSheets, and "#0:" plus the error text from
' FGetRateNbp.
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Partial Module mFunctions
    Public Function FGetParValue(lsParStr As String, lsAllPars As String, Optional lsSeparator As String = ";")
        ' The value is the text between "name=" and the next separator, found after the list is
        ' normalised; for lsParStr "Sht" and lsAllPars "a=1; Sht = X;b=2", the list becomes
        ' ";a=1;Sht=X;b=2;" and the result is "X".
        Dim lnFound, lnFound2, i1, i2 As Integer
        Dim lsSeparator0 As String = ""
        Dim lbTest As Boolean = False
        FGetParValue = ""
        ' Whatever FGetDataText returns here is swapped back to lsSeparator in the result, so a
        ' value can carry a different character wherever it needs a separator.
        If InStr(1, lsAllPars, "OddParSeparator=", vbBinaryCompare) > 0 Then
            lsSeparator0 = FGetDataText(lsAllPars, "", "OddParSeparator=[^;]*;*", "OddParSeparator= ;", "")
        End If
        ' An escaped "\;" is hidden as "{afsc}" so it is not taken as a separator, and it is
        ' restored as ";" after extraction; this is skipped if "\\;" occurs anywhere.
        If InStr(1, lsAllPars, "\;", vbBinaryCompare) > 0 And InStr(1, lsAllPars, "\\;", vbBinaryCompare) = 0 Then
            lsAllPars = Replace(lsAllPars, "\;", "{afsc}")
        End If
        ' With a separator on both ends, the first parameter has a separator before it and the
        ' last one has a separator after it, so the end search below always finds one.
        lsAllPars = lsSeparator & lsAllPars & lsSeparator
        On Error GoTo L0
        ' Each pass removes one space after a separator and one on each side of "=", so the three
        ' passes strip up to three such spaces.
        lsAllPars = Replace(lsAllPars, "  ", " ")
        For i1 = 1 To 3
            lsAllPars = Replace(lsAllPars, lsSeparator & " ", lsSeparator)
            lsAllPars = Replace(lsAllPars, " " & "=", "=")
            lsAllPars = Replace(lsAllPars, "=" & " ", "=")
        Next i1
        If lbTest = True Then MsgBox(lsAllPars)
        i2 = Len(lsParStr)
        ' The match ignores case. An occurrence that ends a longer name, such as "Sht=" in "MySht=",
        ' is passed over for the next one.
        lnFound = InStr(1, lsAllPars, lsParStr & "=", vbTextCompare)
        ' A character with code 10 or lower, such as a line feed, also counts as a boundary before
        ' the name.
        Do While lnFound > 1 AndAlso Mid(lsAllPars, lnFound - 1, 1) <> lsSeparator AndAlso Asc(Mid(lsAllPars, lnFound - 1, 1)) > 10
            lnFound = InStr(lnFound + 1, lsAllPars, lsParStr & "=", vbTextCompare)
        Loop
        If lnFound = 0 Then Return ""
        ' The list ends with a separator, so lnFound2 is never 0 here.
        lnFound2 = InStr(lnFound, lsAllPars, lsSeparator, vbBinaryCompare)
        If Mid(lsAllPars, lnFound + i2, 1) = "=" And Mid(lsAllPars, lnFound - 1, 1) = lsSeparator Then
            FGetParValue = Mid(lsAllPars, lnFound + i2 + 1, lnFound2 - lnFound - i2 - 1)
        Else
            If Mid(lsAllPars, lnFound + i2, 1) = "=" And Asc(Mid(lsAllPars, lnFound - 1, 1)) <= 10 Then
                FGetParValue = Mid(lsAllPars, lnFound + i2 + 1, lnFound2 - lnFound - i2 - 1)
            Else
                FGetParValue = ""
            End If
        End If
        ' Compared as text, so the alternate separator is matched without regard to case.
        If lsSeparator0 <> "" Then FGetParValue = Replace(FGetParValue, lsSeparator0, lsSeparator, , , CompareMethod.Text)
        FGetParValue = Replace(FGetParValue, "{afsc}", ";")
        If IsNothing(FGetParValue) Then Return ""
        Exit Function
' Any runtime error in the steps above lands here and gives an empty result.
L0:
        FGetParValue = ""
    End Function
    '================================================================================================================================================
    Public Function FGetPartFromAddress(lsParStr As String, lsExcelAddress As String)
        ' The key selects the part: "WBK" gives the workbook, "SHT" the sheet, "RNG" the range,
        ' and "PTH" gives the literal text "Path"; any other key gives "". For
        ' "[Book1.xlsx]Sheet1!B4:G12" these are Book1.xlsx, Sheet1 and B4:G12.
        Dim lbTest As Boolean = False
        Dim s As String = ""
        Dim i, i2 As Integer
        If lsParStr = "PTH" Then s = "Path" ' {path}\{filename}.{xls or whatever}
        If lsParStr = "WBK" Then           ' {filename}.{xls or whatever}
            i = InStrRev(lsExcelAddress, "[", Len(lsExcelAddress), vbTextCompare) ' '[' in lsExcelAddress, if any
            If i > 0 Then
                i2 = InStr(i + 1, lsExcelAddress, "]", vbTextCompare) ' ']' in lsExcelAddress, if any
                If lbTest = True Then MsgBox(i2)
                s = Mid(lsExcelAddress, i + 1, i2 - i - 1)
            Else
                ' With no "[" in the address, the name of poExcelApp's active workbook is used.
                s = poExcelApp.ActiveWorkbook.Name
            End If
        End If
        If lsParStr = "SHT" Then
            i = InStrRev(lsExcelAddress, "!", Len(lsExcelAddress), vbTextCompare) ' !ex. 'B4:G12' in lsExcelAddress
            ' When there is no "!", i is 0 and the start is -1, and InStrRev then searches the
            ' whole string; this lets the "]"-only case below work.
            i2 = InStrRev(lsExcelAddress, "]", i - 1, vbTextCompare) '          ']' in lsExcelAddress, if any
            If i > 0 And i2 > 0 Then
                s = Mid(lsExcelAddress, i2 + 1, i - i2 - 1)
            ElseIf i > 0 And i2 = 0 Then
                s = Mid(lsExcelAddress, 1, i - 1)
            ElseIf i = 0 And i2 > 0 Then
                s = Mid(lsExcelAddress, i2 + 1)
            Else
                ' Text with neither "!" nor "]" is taken as the sheet name itself.
                If lsExcelAddress <> "" Then s = lsExcelAddress Else s = poExcelApp.ActiveSheet.Name
            End If
        End If
        If lsParStr = "RNG" Then        ' ex. B4:G12
            i = InStrRev(lsExcelAddress, "!", Len(lsExcelAddress), vbTextCompare) ' !ex. 'B4:G12' in address
            If i > 0 Then
                s = Mid(lsExcelAddress, i + 1)
            Else
                ' A non-empty address without "!" names only a sheet, so the range defaults to
                ' "A1"; an empty address uses the active cell.
                If lsExcelAddress <> "" Then s = "A1" Else s = poExcelApp.ActiveCell.Address()
            End If
        End If
        Return s
    End Function
    Public Function FSqlCommandExecutable(lsTextToTest As String)
        FSqlCommandExecutable = False
        ' The explicit markers override the keyword scan, and "ExplicitExecutable" is checked
        ' first, so it wins when both appear.
        If InStr(1, lsTextToTest, "ExplicitExecutable", vbTextCompare) > 0 Then FSqlCommandExecutable = True : Exit Function
        If InStr(1, lsTextToTest, "ExplicitNotExecutable", vbTextCompare) > 0 Then FSqlCommandExecutable = False : Exit Function
        ' The keywords must be followed by a space and may appear anywhere, ignoring case: "SELECT
        ' * INTO t" gives True, while "SELECT x FROM t" gives False.
        If InStr(1, lsTextToTest, "INSERT ", vbTextCompare) > 0 Or InStr(1, lsTextToTest, "CREATE ", vbTextCompare) > 0 _
        Or InStr(1, lsTextToTest, "DROP ", vbTextCompare) > 0 _
        Or InStr(1, lsTextToTest, "DELETE ", vbTextCompare) > 0 _
        Or InStr(1, lsTextToTest, "UPDATE ", vbTextCompare) > 0 _
        Or InStr(1, lsTextToTest, "INTO ", vbTextCompare) > 0 _
        Or InStr(1, lsTextToTest, "EXEC ", vbTextCompare) > 0 Or InStr(1, lsTextToTest, "EXECUTE ", vbTextCompare) > 0 _
        Or InStr(1, lsTextToTest, "GRANT ", vbTextCompare) > 0 Or InStr(1, lsTextToTest, "DENY ", vbTextCompare) > 0 _
        Or InStr(1, lsTextToTest, "ALTER ", vbTextCompare) > 0 _
        Then FSqlCommandExecutable = True
    End Function
    Public Function FTranspose2dArray(Of T)(ByVal inArray As T(,)) As T(,)
        Dim j As Integer
        Dim c As Integer = inArray.GetLength(1)
        Dim r As Integer = inArray.GetLength(0)
        ' The dimensions are swapped, so a 3×2 input gives a 2×3 result; each cell keeps the
        ' original value only when its string form is non-empty, and otherwise it holds "".
        Dim ouArray(c - 1, r - 1) As Object
        For i = 0 To c - 1
            For j = 0 To r - 1
                ouArray(i, j) = inArray(j, i).ToString
                If ouArray(i, j) <> "" Then ouArray(i, j) = inArray(j, i)
            Next
        Next
        FTranspose2dArray = ouArray
    End Function
    '================================================================================================================================================
    '================================================================================================================================================
    '================================================================================================================================================
    ' alternatively, if lsGoogleSheetId contains entire URL, https://docs.google.com/spreadsheets/d/{SheetId}/edit?usp=sharing,
    ' its leading part will be used as the spreadsheet address.
    Public Function FGetDataGSheets(lsGoogleSheetId As String, Optional lsSheetName As String = "", _
                                    Optional lsRangeAddress As String = "", _
                                    Optional lsQueryText As String = "")
        ' With no sheet and no range, lsGoogleSheetId is parsed as JSON text itself. Otherwise a
        ' gviz query URL is built and read. The result is a 2D array, with a label row on top when
        ' the first column has a label.
        Dim lv, lsValueOriginal As Object
        Dim laData(0, 0), laData2(0, 0), laData3(0, 0) As Object
        Dim lsUrl, lsValue As String
        Dim sResponse2, lStr, lsVOJ As String
        Dim lnRow, lnCol, lnMinCol, lnMaxRow, lnMaxCol As Long
        Dim laDateTime()
        Dim lnHeaders, lnFound As Integer
        Dim lbOneColOnly As Boolean = False
        On Error GoTo L3
        If lsSheetName = "" And lsRangeAddress = "" Then
            sResponse2 = lsGoogleSheetId
        Else
            ' A trailing ":" on the range makes the call return the raw response text, without
            ' parsing.
            If Right(lsRangeAddress, 1) = ":" Then
                lbOneColOnly = True
                lsRangeAddress = Left(lsRangeAddress, Len(lsRangeAddress) - 1)
            End If
            If Len(lsSheetName) > 0 Then lsSheetName = "sheet=" & lsSheetName
            ' The range and the query are added only when a sheet name is given.
            If Len(lsSheetName) > 0 And Len(lsRangeAddress) > 0 Then lsRangeAddress = "&range=" & lsRangeAddress
            If Len(lsSheetName) > 0 And Len(lsQueryText) > 0 Then lsQueryText = "&tq=" & Replace(lsQueryText, vbLf, " ")
            If Left(lsGoogleSheetId, 39) = "https://docs.google.com/spreadsheets/d/" Then
                ' The first 83 characters are kept: the 39-character prefix plus 44 more
                ' characters.
                lsUrl = Left(lsGoogleSheetId, 83) & "/gviz/tq?" & lsSheetName & lsRangeAddress & lsQueryText
            Else
                lsUrl = "https://docs.google.com/spreadsheets/d/" & _
                lsGoogleSheetId & "/gviz/tq?" & lsSheetName & lsRangeAddress & lsQueryText
            End If
            Dim client As New WebClient
            Dim reader As StreamReader
            On Error GoTo L3
            sResponse2 = lsUrl
            ' Remote URLs, file URLs and existing local paths are read as text, and .doc/.docx
            ' paths go through FGetWordText; any other text is kept as the response itself.
            If InStr(1, lsUrl, "http://", vbTextCompare) > 0 Or InStr(1, lsUrl, "https://", vbTextCompare) > 0 _
            Or InStr(1, lsUrl, "file:///", vbTextCompare) > 0 Or My.Computer.FileSystem.FileExists(lsUrl) Then
                reader = New StreamReader(client.OpenRead(lsUrl))
                If UCase(Right(lsUrl, 4)) = ".DOC" Or UCase(Right(lsUrl, 5)) = ".DOCX" Then
                    sResponse2 = FGetWordText(lsUrl)
                Else
                    sResponse2 = reader.ReadToEnd
                End If
                reader.Close()
            Else
                sResponse2 = lsUrl
            End If
            If lbOneColOnly = True Then
                FGetDataGSheets = sResponse2
                GoTo L4
            End If
        End If
        ' If CreateObject fails, handler L0 takes the cached instance from CreateObjectx86 and
        ' resumes.
        On Error GoTo L0
        lv = CreateObject("scriptcontrol")
        On Error GoTo L3
        lv.Language = "JScript"
        lnFound = InStr(1, sResponse2, "Response(")
        ' The JSON inside the "Response(" wrapper is kept: it starts just after the nine
        ' characters of "Response(" and drops the last two characters, such as ");".
        If lnFound > 0 Then sResponse2 = Mid(sResponse2, lnFound + 9, Len(sResponse2) - lnFound - 10)
        ' Text that fails the JSON check raises error 5, so L3 returns "0:" plus the description
        ' and nothing is evaluated.
        If Not FIsJsonText(sResponse2) Then Err.Raise(5)
        lv.Eval("var obj=" & "(" & sResponse2 & ")")
        On Error GoTo L1
        ' Up to 100 column labels are read, and myFun1 is redefined before each read; a missing
        ' column raises an error, L1 blanks that label, and the empty label ends the loop.
        ReDim laData(0, 99)
        For lnCol = LBound(laData, 2) To UBound(laData, 2)
            lv.AddCode("function myFun1(){return obj.table.cols[" & lnCol & "].label;}")
            ReDim Preserve laData(0, lnCol)
            laData(0, lnCol) = lv.Run("myFun1")
            If laData(0, lnCol) <> "" Then lnMinCol = lnCol Else Exit For
        Next
        lnHeaders = IIf(laData(0, 0) = "", 0, 1)
        ' A cell that is missing or unreadable becomes "" through L2. The extent grows by one only
        ' for a non-empty cell just past it. For example, values in columns 0–2 with column 3
        ' empty give lnMaxCol 2 and end that row. The first row that is entirely empty ends the
        ' scan.
        ReDim laData2(999, 99)
        On Error GoTo L2
        For lnRow = 0 To 999
            For lnCol = 0 To 99
                lsValueOriginal = ""
                lStr = "function myFun1(){return obj.table.rows[" & lnRow & "].c[" & lnCol & "].v;}"
                lv.AddCode(lStr)
                lsValueOriginal = lv.Run("myFun1")
                If CStr(lsValueOriginal) <> "" Then
                    If lnCol > lnMaxCol Then lnMaxCol += 1
                    If lnRow > lnMaxRow Then lnMaxRow += 1
                    laData2(lnRow, lnCol) = lsValueOriginal
                End If
                If lnCol - lnMaxCol > 0 Then Exit For
            Next
            If lnRow - lnMaxRow > 0 Then Exit For
        Next
        ' The buffer is trimmed to the extent found.
        ReDim Preserve laData2(lnMaxRow, lnMaxCol)
        ReDim laDateTime(2)
        If lnHeaders = 0 Then
            ReDim laData3(lnMaxRow, lnMaxCol)
            For lnRow = 0 To lnMaxRow
                For lnCol = 0 To lnMaxCol
                    lsVOJ = laData2(lnRow, lnCol)
                    ' Date values of the form "Date(y,m,d[,h,mi,s])" become "yyyy-MM-dd HH:mm:ss".
                    ' Each part is zero-padded and the month part gets one added, so month 0
                    ' becomes "01" and day 5 becomes "05".
                    If UCase(Left(lsVOJ, 5)) = "DATE(" Then
                        laDateTime = Split(Mid(lsVOJ, 6, Len(lsVOJ) - 6), ",")
                        ReDim Preserve laDateTime(5) ' a date alone has no time parts: 00:00:00
                        lsValue = Right("0000" & laDateTime(0), 4) & "-" & Right("00" & (laDateTime(1) + 1), 2) & "-" & Right("00" & laDateTime(2), 2) & " " _
                        & Right("00" & laDateTime(3), 2) & ":" & Right("00" & laDateTime(4), 2) & ":" & Right("00" & laDateTime(5), 2)
                        lsVOJ = lsValue
                    End If
                    laData3(lnRow, lnCol) = lsVOJ
                Next
            Next
        Else
            ' Row 0 takes the labels, and each data row moves down by one.
            ReDim laData3(lnMaxRow + 1, lnMaxCol)
            For lnCol = 0 To lnMaxCol
                laData3(0, lnCol) = laData(0, lnCol)
                For lnRow = 0 To lnMaxRow
                    lsVOJ = laData2(lnRow, lnCol)
                    If UCase(Left(lsVOJ, 5)) = "DATE(" Then
                        laDateTime = Split(Mid(lsVOJ, 6, Len(lsVOJ) - 6), ",")
                        ReDim Preserve laDateTime(5) ' a date alone has no time parts: 00:00:00
                        lsValue = Right("0000" & laDateTime(0), 4) & "-" & Right("00" & (laDateTime(1) + 1), 2) & "-" & Right("00" & laDateTime(2), 2) & " " _
                        & Right("00" & laDateTime(3), 2) & ":" & Right("00" & laDateTime(4), 2) & ":" & Right("00" & laDateTime(5), 2)
                        lsVOJ = lsValue
                    End If
                    laData3(lnRow + 1, lnCol) = lsVOJ
                Next
            Next
        End If
        FGetDataGSheets = laData3
        GoTo L4
L0:
        lv = CreateObjectx86("scriptcontrol", False)
        Resume Next
L1:
        laData(0, lnCol) = ""
        Resume Next
L2:
        lsValueOriginal = ""
        Resume Next
' Errors that have no resume handler end here with "0:" and the description, then fall through to
' L4.
L3:
        FGetDataGSheets = "0:" & Err.Description
L4:
        ' Every exit passes here: the cached instance is released and lv ends as Nothing, so the
        ' next fallback creates a new object.
        lv = CreateObjectx86("scriptcontrol", True)
        lv = Nothing
    End Function
    Public Function FGetRateNbp(ByVal myCurrency As String, ByVal myDate As String)
        On Error GoTo Err_Handler
        Dim objHTTP, lv As Object
        Dim sURL, sResponse As String
        ' The response must carry rates[0].mid; the request is sent synchronously because the
        ' async flag is False.
        sURL = "http://api.nbp.pl/api/exchangerates/rates/a/" & myCurrency & "/" & myDate & "/"

        objHTTP = CreateObject("WinHttp.WinHttpRequest.5.1")
        objHTTP.Open("GET", sURL, False)
        objHTTP.setRequestHeader("User-Agent", "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.0)")
        objHTTP.setRequestHeader("Content-type", "application/x-www-form-urlencoded")
        objHTTP.send("keyword=php")
        sResponse = objHTTP.responseText
        lv = CreateObject("scriptcontrol")
        lv.Language = "JScript"
        If Not FIsJsonText(sResponse) Then Err.Raise(5)
        lv.Eval("var obj=" & "(" & sResponse & ")")
        lv.AddCode("function myFun1(){return obj.rates[0].mid;}")
        FGetRateNbp = lv.Run("myFun1")
        Exit Function
Err_Handler:
        ' The error text is also stored in psErrorText before it is returned.
        psErrorText = "#0:" & Err.Description
        FGetRateNbp = psErrorText
    End Function
    Private Function FIsJsonText(lsText As String) As Boolean
        If lsText Is Nothing Then Return False
        ' Escapes become "@", and strings, literals and numbers become "]". After that, "[" runs
        ' following the start, ":" or "," are removed. Text is accepted when only structural
        ' characters and whitespace remain: '{"a":[1,2]}' reduces to "{]],]]}" and passes, while
        ' "abc" fails.
        Dim s As String = Regex.Replace(lsText, "\\(?:[""\\/bfnrt]|u[0-9a-fA-F]{4})", "@")
        s = Regex.Replace(s, """[^""\\\n\r]*""|true|false|null|-?[0-9]+(?:\.[0-9]*)?(?:[eE][+\-]?[0-9]+)?", "]")
        s = Regex.Replace(s, "(?:^|:|,)(?:\s*\[)+", "")
        Return Regex.IsMatch(s, "^[\],:{}\s]*\z")
    End Function
    ''' <summary>
    ''' A single instance shared across calls; FGetDataGSheets fills it as a fallback and clears it
    ''' at its end.
    ''' </summary>
    Private moObjectx86 As Object
    ''' <summary>
    ''' Makes the object once and keeps it for the next calls, for where CreateObject could not make
    ''' it at the call; lbRelease lets it go and returns Nothing.
    ''' </summary>
    Public Function CreateObjectx86(ByVal lsProgId As String, Optional ByVal lbRelease As Boolean = False) As Object
        If lbRelease Then
            moObjectx86 = Nothing
            Return Nothing
        End If
        ' lsProgId is used only while nothing is cached, so a later call with a different ProgId
        ' still gets the earlier object.
        If moObjectx86 Is Nothing Then moObjectx86 = CreateObject(lsProgId)
        Return moObjectx86
    End Function
End Module
