' Pulls data out of XML text and web sources for worksheet-style callers. FGetDataXml loads XML,
' either inline or through FGetTextFromTextSource, and can rewrite it with regex patterns. It then
' runs an XPath query through an MSXML DOM and reshapes the matched nodes into a table, list,
' single value or XML string, chosen by its "out" parameter. FGetDataXml2 is a lighter XPath
' reader that returns one value or a row of texts, using the module's shared counter i and the
' Excel caller range. FGetTranslation sends text to a translation web service or page and returns
' the translated text or a "#0:" error string.
Partial Module mFunctions

    Public Function FGetDataXml(ByVal lsXmlOrFileOrUrl As String, Optional ByVal lsXPath As String = "", Optional ByVal lsParametres As String = "")
        'https://www.w3.org/TR/xpath/
        Dim lExcelRows As Long
        Dim lExcelColumns As Long
        Dim j As Long
        Dim laDataOut As Object
        Dim lsSelCaption As String, lsSelStatement As String
        Dim loXmlDoc As Object, loSelect As Object, loNode As Object, lNodeChild As Object
        Dim lsXmlString As String = "", lsOut As String = "", lsXmlFile As String = ""
        Dim lsRpl1 As String = "", lsRpl2 As String = ""
        Dim liXmlValue As Long
        Dim lbDebug As Boolean
        Dim lxValues As Object
        '
        lbDebug = False
        ' Fixed-size staging grid: row 0 holds captions, column 0 holds row numbers and data
        ' starts at (1,1). More than 100000 matched nodes, or more than 100 children in one node,
        ' overflows it and ends in the error handler.
        ReDim laDataOut(100000, 100)
        '
        If lbDebug Then MsgBox("mFunctions.fGetDataXml.Start")
        '-------------------------------------------------------------------------------------------------
        On Error GoTo L0
        Dim lsXmlDocLoad As String
        '
        If LCase(Left(lsXmlOrFileOrUrl, 6)) = "<?xml " Then     ' FILE IS "// MSXML //"
            lsXmlDocLoad = lsXmlOrFileOrUrl
        Else
            lsXmlDocLoad = FGetTextFromTextSource(lsXmlOrFileOrUrl)
        End If
        '
        If lsXPath = "" Or lsXPath = "?" Or Right(lsXPath, 1) = ":" Then
            Return lsXmlDocLoad
        End If
        '
        If Len(lsParametres) > 0 Then
            lsOut = FGetParValue("out", lsParametres, ";")       ' X, V,
            lsXmlFile = FGetParValue("xmlfile", lsParametres, ";")
            lsRpl1 = FGetParValue("rpl1", lsParametres, ";")
            lsRpl2 = FGetParValue("rpl2", lsParametres, ";")
        End If
        '
        If Len(lsRpl1) > 0 Then
            lsXmlDocLoad = FRegexpPatternsToReplace(lsXmlDocLoad, lsRpl1)
        End If
        '
        If UCase(Left(lsOut, 1)) = "0" Then
            Return Left(lsXmlDocLoad, 1000)
        End If
        '
        '-------------------------------------------------------------------------------------------------
        loXmlDoc = CreateObject("MSXML2.DOMDocument")
        ' The load is synchronous, with no validation and no external resolution, so LoadXML has
        ' finished parsing before its result is checked.
        loXmlDoc.async = False
        loXmlDoc.validateOnParse = False
        loXmlDoc.resolveExternals = False
        ' On a parse failure, the parser's reason text becomes the function value.
        If Not CBool(loXmlDoc.LoadXML(lsXmlDocLoad)) Then
            Return loXmlDoc.parseError.reason
        End If
        '
        loXmlDoc.setProperty("SelectionLanguage", "XPath")
        loSelect = loXmlDoc.SelectNodes(lsXPath)
        '
        If UCase(Left(lsOut, 1)) = "X" Then
            ' X output wraps the matched nodes' XML in one root element, so the concatenation
            ' stays a single document.
            lsXmlString = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCr & "<root>"
        End If
        '
        For Each loNode In loSelect
            If UCase(Left(lsOut, 1)) = "X" Then
                lsXmlString += loNode.xml    ' WRITE XML CELL
            End If
            ' Each child of a matched node becomes one column. Text nodes have an empty BaseName,
            ' so a node holding only text uses its own name as the caption: a matched <a>5</a>
            ' gives caption "a" and value "5".
            For Each lNodeChild In loNode.ChildNodes
                lsSelCaption = lNodeChild.BaseName
                If lsSelCaption = "" Then
                    lsSelCaption = loNode.BaseName
                End If
                '
                If j = 0 Then laDataOut(0, liXmlValue + 1) = lsSelCaption
                lsSelStatement = lNodeChild.Text
                psEN = "No child node"  '"Brak wezlow potomnych"
                psPL = "Brak pod-węzłów"
                ' Empty child text is stored as "#". This tells an empty element apart from a cell
                ' that no node filled, which later becomes ".".
                If lsSelStatement = "" Then
                    lsSelStatement = "#"
                End If
                laDataOut(j + 1, liXmlValue + 1) = lsSelStatement
                ' lExcelColumns and lExcelRows keep the largest zero-based child index and node
                ' index, which size the output arrays.
                If liXmlValue > lExcelColumns Then lExcelColumns = liXmlValue
                '
                liXmlValue = liXmlValue + 1
            Next lNodeChild
            If j > lExcelRows Then lExcelRows = j
            '
            j = j + 1
            liXmlValue = 0
            ' After j advances, column 0 of that data row gets its 1-based row number. For
            ' example, the first node's values sit in row 1 with 1 in column 0.
            laDataOut(j, 0) = j
            '
        Next loNode
        '
        If UCase(Left(lsOut, 1)) = "X" Then
            lsXmlString += "</root>"
            If Len(lsRpl2) > 0 Then
                lsXmlString = FRegexpPatternsToReplace(lsXmlString, lsRpl2)
            End If
            If Len(lsXmlFile) > 0 Then
                PWriteToTextFile(lsXmlFile, lsXmlString, False)
            End If
            Return lsXmlString
        ElseIf UCase(Left(lsOut, 1)) = "" Then
            lsOut = "T"
        End If
        '
        If UCase(Left(lsOut, 1)) = "L" Then
            ' L returns the first value column as a one-column array with one row per matched node
            ' and no caption. Three nodes give lExcelRows 2, and rows 0..2 are read from grid rows
            ' 1..3.
            ReDim lxValues(lExcelRows, 0)
            For j = 0 To lExcelRows
                lsSelStatement = laDataOut(j + 1, 1)
                If Len(lsRpl2) > 0 Then
                    lsSelStatement = FRegexpPatternsToReplace(lsSelStatement, lsRpl2)
                End If
                If lsSelStatement = "" Then lsSelStatement = "."
                lxValues(j, 0) = lsSelStatement
            Next j
        ElseIf UCase(Left(lsOut, 1)) = "T" Then
            ' T copies the grid, including the caption row and the row-number column, and rpl2
            ' applies to those cells too. Two nodes with two children each give lExcelRows =
            ' lExcelColumns = 1, so the result is 3 by 3.
            ReDim lxValues(lExcelRows + 1, lExcelColumns + 1)
            For j = 0 To lExcelRows + 1
                For liXmlValue = 0 To lExcelColumns + 1
                    lsSelStatement = laDataOut(j, liXmlValue)
                    If Len(lsRpl2) > 0 Then
                        lsSelStatement = FRegexpPatternsToReplace(lsSelStatement, lsRpl2)
                    End If
                    If lsSelStatement = "" Then lsSelStatement = "."
                    lxValues(j, liXmlValue) = lsSelStatement
                Next liXmlValue
            Next j
            lxValues(0, 0) = "RowNo"
            '
        ElseIf UCase(Left(lsOut, 1)) = "V" Then
            ' V returns only the first child value of the first matched node.
            lsSelStatement = laDataOut(1, 1)
            If lsSelStatement = "" Then lsSelStatement = "."
            If Len(lsRpl2) > 0 Then lsSelStatement = FRegexpPatternsToReplace(lsSelStatement, lsRpl2)
            lxValues = lsSelStatement
        Else
            ' Any other out letter returns "Out=?" as a marker.
            lxValues = "Out=?"
        End If
        FGetDataXml = lxValues
        If lbDebug Then MsgBox("mFunctions.fGetDataXml.End")
        Exit Function
        '-------------------------------------------------------------------------------------------------
L0:     ' On error
        If lbDebug Then MsgBox(Err.Description)
        ' The error text is also kept in the shared psErrorText.
        psErrorText = "#0: " & Err.Description
        Return psErrorText
    End Function

    '###################################################################################################
    Public Function FGetDataXml2(ByVal lsXmlOrFileOrUrl As String, Optional ByVal myXPath As String = "")
        '-----------------------------------------------------------------------------------------------------------
        Dim lvCell As Object
        Dim lvArr(,) = New Object(0, 0) {}

        '-----------------------------------------------------------------------------------------------------------
        Dim loXmlDoc As Object
        '-----------------------------------------------------------------------------------------------------------

        loXmlDoc = CreateObject("Msxml2.DOMDocument")
        loXmlDoc.validateOnParse = False
        loXmlDoc.resolveExternals = False

        ' The source always goes through FGetTextFromTextSource here; there is no inline-XML check
        ' as in FGetDataXml.
        If loXmlDoc.Loadxml(FGetTextFromTextSource(lsXmlOrFileOrUrl)) Then
            loXmlDoc.setProperty("SelectionLanguage", "XPath")
            i = 0 ' the shared counter starts again for each call
            For Each lvCell In loXmlDoc.SelectNodes(myXPath)
                ' ReDim Preserve can only grow the last dimension, so results form one row of i+1
                ' columns. Each text is cut to 255 characters.
                ReDim Preserve lvArr(0, i)
                lvArr(0, i) = Left(lvCell.Text, 255)
                i += 1
            Next
            ' A single match returns a plain value. With no match, the array keeps its one empty
            ' cell, and that cell is returned.
            If UBound(lvArr, 2) = 0 Then
                FGetDataXml2 = lvArr(0, 0)
            Else
                ' Several matches go to FTranspose only when the calling range spans more than one
                ' cell; a single-cell caller gets "#Tbl".
                If poExcelApp.Caller.Rows.count > 1 Or poExcelApp.Caller.columns.count > 1 Then
                    FGetDataXml2 = FTranspose(lvArr)
                Else
                    FGetDataXml2 = "#Tbl"
                End If
            End If

        Else
            FGetDataXml2 = loXmlDoc.parseError.reason
        End If
    End Function

    '###########################################################################################
    Public Function FGetTranslation(ByVal lsText As String, ByVal lsLangFrom As String, Optional ByVal lsLangTo As String = "en", Optional ByVal liMode As Integer = 0)
        '###########################################################################################
        '
        Dim http As Object, strURL As String, lsTextTemp As String
        Dim lsSearchInner As Object, lsSearchInnerOut As Object
        '
        Dim MyWebClient As New System.Net.WebClient()
        Dim objStreamReader As System.IO.StreamReader = Nothing
        Dim s_htm As Object
        Dim startTime As Date, currentTime As Date, durationTimeSpan As TimeSpan
        '
        On Error GoTo L0
        '
        If liMode = 0 Then
            strURL = "http://vendor.example/ws/translate.php?key=YOUR_API_KEY&text=" & FUrlEncode(lsText) & "&from=" & lsLangFrom & "&to=" & lsLangTo
            objStreamReader = New System.IO.StreamReader(MyWebClient.OpenRead(strURL))
            FGetTranslation = objStreamReader.ReadToEnd()
        Else
            strURL = "https://translate.google.com/m?sl=" & lsLangFrom & "&tl=" & lsLangTo & "&hl=en&ie=UTF-8&q=" & FUrlEncode(lsText)
            http = CreateObject("MSXML2.ServerXMLHTTP")  ' C1=ok, OK EN-US
            ' False makes the request synchronous, so responseText is complete once send returns.
            http.Open("GET", strURL, False)
            http.setRequestHeader("User-Agent", "Mozilla/5.0 (compatible:MSIE 6.0; Windows NT 10.0))")
            http.send("")
            ' The response is written into an HTML document object so elements can be found by
            ' class name.
            s_htm = CreateObject("HTMLFile")
            With s_htm
                .Open()
                .write(http.responseText)
                .Close()
            End With
            lsSearchInnerOut = s_htm.getElementsByClassName("result-container")(0) ' class="result-container", Google Translate
            ' If no result element is found, the function value stays unassigned.
            If lsSearchInnerOut Is Nothing Then
            Else
                FGetTranslation = lsSearchInnerOut.innertext              ' translated text
            End If
        End If
        GoTo LEnd
L0:
        ' Errors from either mode return "#0:" with the message, then fall through to LEnd so
        ' cleanup still runs.
        FGetTranslation = "#0:" & Err.Description
LEnd:
        ' objStreamReader exists only in mode 0, hence the check. The WebClient is created on
        ' every call and disposed here.
        If Not IsNothing(objStreamReader) Then objStreamReader.Close()
        MyWebClient.Dispose()
        s_htm = Nothing
        http = Nothing
        Exit Function
        '############################################################
        Dim http2, objDoc2, lsSearchInner2

        FGetTranslation = "(...)"
        lsTextTemp = Replace(lsText, " ", "+")
        strURL = "http://translate.google.pl/translate_t?hl=&ie=UTF-8&text=" & lsTextTemp & "&sl=" & lsLangFrom & "&tl=" & lsLangTo & "#"
        http2 = CreateObject("MSXML2.XMLHTTP")  ' Microsoft XML, v6.0

        With http2
            .navigate(strURL)
            .Visible = False
            startTime = Date.Now()
            Do
                currentTime = Date.Now()
                durationTimeSpan = currentTime - startTime
                If (durationTimeSpan.Ticks > 100000000) Then
                    FGetTranslation = "GT#1:TimeOut>10s"
                    GoTo LEnd
                End If
            Loop Until .readyState = 4

            ' == translate
            objDoc2 = .Document
            lsSearchInner = objDoc2.getElementsByTagName("span")
            lsSearchInner2 = objDoc2.getElementsByTagName("div")

            Select Case liMode         ' IdEn20180719 \IdPl20180719
                Case 1              'Transliteration \Transkrypcja
                    FGetTranslation = lsSearchInner2("res-translit").outerText
                    If IsNothing(FGetTranslation) Then FGetTranslation = lsSearchInner("result_box").outerText & " (-)"
                    Exit Select
                Case 2      'Language \Język
                    lsSearchInner2("gt-res-listen").click()
                    FGetTranslation = lsSearchInner("result_box").outerText
                    Threading.Thread.Sleep(5000)
                    Exit Select
                Case Else
                    ' Google (pl)
                    FGetTranslation = lsSearchInner("ryNqvb").outerText
            End Select
        End With
        GoTo LEnd
L1:
        FGetTranslation = "GT#0:" & Err.Description
        GoTo LEnd
ErrorHandler:
        On Error Resume Next
        If Not (http2 Is Nothing) Then http2 = Nothing
        objDoc2 = Nothing
        lsSearchInner = Nothing
    End Function

End Module
