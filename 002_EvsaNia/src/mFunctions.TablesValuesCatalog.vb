' Provides worksheet-style helper functions: stacking several tables under one header, unpivoting
' a matrix into long form, URL encoding, spelling an amount in words, loading text from a URL or
' file, and listing the tables and columns of an OleDb source. Most functions return a 2D array
' whose row 0 holds headers. On failure they return a string that starts with "#" instead of the
' array. FVal2Str delegates each group below one thousand to FValToStr2. The OleDb listers build
' their connection through LFnSetOleDbConnStr and an ADOX catalog.
Imports System.Math

Partial Module mFunctions


    ''' <summary>
    ''' Stacks every block in rngRange under the first block's header, prefixing each data row with
    ''' "Area_n", where n is the 1-based position of the block. A block may be a range-like object
    ''' or a 1-based 2D array. For example, two blocks of three rows each (a header and two data
    ''' rows) give llCnt = 4, so the rows run 0..4: row 0 is the header, rows 1-2 are Area_1 and
    ''' rows 3-4 are Area_2.
    ''' </summary>
    Function FUnionAll(rngRange)
        Dim lsHdr, lvCel, lvRng, lvOut
        Dim llCnt As Long = 0
        Dim llRow As Long
        Dim liCol, liNoOfCols As Integer
        Dim llGap As Long = 1
        Dim llArrdim1, llArrdim2 As Long
        Dim lvTmp

        Dim llCtr As Integer = 1
        Dim lbNix As Boolean = False

        For Each lvRng In rngRange
            ' Reading Rows.Count is only a probe: if it fails, L0 sets lbNix and resumes at the
            ' next line, so the element is then treated as a plain array. Any later error jumps to
            ' L1.
            On Error GoTo L0
            lvTmp = lvRng.Rows.Count
            On Error GoTo L1
            If lbNix Then
                ' Each block contributes its row count minus its own header row.
                llCnt = llCnt + UBound(lvRng, 1) - 1
            Else
                llCnt = llCnt + lvRng.Rows.Count - 1
            End If
            ' Only the first block fixes the column count and header, so later blocks should not
            ' have more columns than the first.
            If llCtr = 1 Then
                If lbNix Then
                    liNoOfCols = UBound(lvRng, 2)
                    lsHdr = lvRng
                Else
                    liNoOfCols = lvRng.Columns.Count
                    lsHdr = lvRng.Value
                End If
            End If

            llCtr = llCtr + 1
            lbNix = False
        Next
        ' Bounds are inclusive, so row 0 is left for the header and rows 1..llCnt hold the data.
        ReDim lvOut(llCnt, liNoOfCols)
        llCnt = 1
        lvOut(0, 0) = "Area_ID"
        For liCol = 1 To liNoOfCols
            lvOut(0, liCol) = lsHdr(1, liCol)
        Next

        For Each lvRng In rngRange
            On Error GoTo L0
            ' The second pass uses Address as the same kind of probe to tell range objects from
            ' arrays.
            lvTmp = lvRng.Address
            On Error GoTo L1
            If lbNix Then
                lsHdr = lvRng
            Else
                lsHdr = lvRng.Value
            End If
            lbNix = False
            llArrdim1 = UBound(lsHdr, 1)
            llArrdim2 = UBound(lsHdr, 2)
            ' Row 1 of every block is its header and is skipped. Empty cells become "#null", so
            ' blanks stay distinguishable in the output.
            For llRow = 2 To llArrdim1
                lvOut(llGap, 0) = "Area_" & llCnt
                For liCol = 1 To llArrdim2
                    lvCel = lsHdr(llRow, liCol)
                    If Len(lvCel) > 0 Then
                        lvOut(llGap, liCol) = lvCel
                    Else
                        lvOut(llGap, liCol) = "#null"
                    End If
                Next
                llGap = llGap + 1
            Next
            llCnt = llCnt + 1
        Next

        FUnionAll = lvOut
        Exit Function
L0:
        lbNix = True
        Resume Next
L1:
        ' Errors other than the probe failures replace the whole result with "# " and the error
        ' message.
        FUnionAll = "# " & Err.Description
    End Function


    ''' <summary>
    ''' Turns a 0-based matrix into long form. Cell (0,0) is the table id, row 0 holds the column
    ''' ids and column 0 holds the row ids. Each data cell becomes a row of TblId, RowId, ColId and
    ''' Value, ordered column by column. For example, a 3x3 input (UBound 2, 2) yields 4 data rows
    ''' after the header row.
    ''' </summary>
    Function FUnpivot2(laArrayIn)
        Dim lvOut(0, 0)
        Dim llRow, llCol, llOut As Long
        llOut = 1
        On Error GoTo L0
        ReDim lvOut(UBound(laArrayIn, 1) * UBound(laArrayIn, 2), 3)
        lvOut(0, 0) = "TblId"
        lvOut(0, 1) = "RowId"
        lvOut(0, 2) = "ColId"
        lvOut(0, 3) = "Value"
        For llCol = LBound(laArrayIn, 2) + 1 To UBound(laArrayIn, 2)
            For llRow = LBound(laArrayIn, 1) + 1 To UBound(laArrayIn, 1)
                lvOut(llOut, 0) = laArrayIn(0, 0)
                lvOut(llOut, 1) = laArrayIn(llRow, 0)
                lvOut(llOut, 2) = laArrayIn(0, llCol)
                lvOut(llOut, 3) = laArrayIn(llRow, llCol)
                llOut = llOut + 1
            Next
        Next
        FUnpivot2 = lvOut
        Exit Function
L0:
        FUnpivot2 = "#0:" & Err.Description
    End Function


    ''' <summary>
    ''' Uses WebUtility rules, under which a space encodes to "+".
    ''' </summary>
    Function FUrlEncode(ByVal lsTxt As String)
        FUrlEncode = System.Net.WebUtility.UrlEncode(lsTxt)
    End Function

    Function FUrlDecode(ByVal lsTxt As String)
        FUrlDecode = System.Net.WebUtility.UrlDecode(lsTxt)
    End Function

    ''' <summary>
    ''' Copies the table and appends the " /#Tbl!" marker to every cell. The copy keeps the upper
    ''' bounds of the input.
    ''' </summary>
    Private Function FAddTblInfo(ltTable)
        Dim lvOut(0, 0)
        Dim llRow, llCol As Long
        ReDim lvOut(UBound(ltTable, 1), UBound(ltTable, 2))
        For llRow = LBound(ltTable, 1) To UBound(ltTable, 1)
            For llCol = LBound(ltTable, 2) To UBound(ltTable, 2)
                lvOut(llRow, llCol) = ltTable(llRow, llCol) & " /#Tbl!"
            Next
        Next
        FAddTblInfo = lvOut
    End Function

    ''' <summary>
    ''' Spells a non-negative amount below 10^12 in Polish or English words. Whole units are split
    ''' into billions, millions, thousands and units, and each group is spelled by FValToStr2. The
    ''' cents are appended as digits followed by centsStr. For example, 1234.56 in EN gives "One
    ''' thousand two hundred thirty four EUR 56/100".
    ''' </summary>
    Function FVal2Str(ByVal value As Double, Optional language As String = "EN", Optional currencyStr As String = "EUR", Optional centsStr As String = "/100", Optional ThreeLetters As Boolean = False)
        Dim intg, dec As Double
        Dim groszy As Integer
        Dim i, j, k As Integer
        Dim jed, tys, mln, mld As Long
        Dim strTys1, strMln1, strMld, staStr As String
        Dim tysl(), mlnl(), mldl() As String
        Dim strStr As String = ""
        Dim strJedTxt As String = ""
        Dim strTysTxt As String = ""
        Dim strMlnTxt As String = ""
        Dim strMldTxt As String = ""

        intg = Fix(value)
        ' Cents are rounded to two places before scaling, so 0.2 stored as 0.19999… still gives
        ' 20.
        dec = Round(value - intg, 2)
        groszy = CInt(dec * 100)

        If value > 999999999999.0# Then
            Return "#ARG! (>=10^12)"
        End If
        If value < 0 Then
            Return "#ARG! (<0)"
        End If

        ' ThreeLetters mode spells each digit as a three-letter code joined by "#". For example,
        ' 305.20 gives "THR#ZER#FIV#20/100"; Mid drops the leading "#".
        If ThreeLetters Then
            Dim strValue As String
            Dim strOut As String = ""
            strValue = Format(intg, "###########0")
            For ctr As Integer = 1 To Len(strValue)
                If UCase(language) = "PL" Then
                    strTys1 = "ZER,JED,DWA,TRZ,CZT,PIE,SZE,SIE,OSI,DZI"
                    tysl = strTys1.Split(",")
                Else
                    strTys1 = "ZER,ONE,TWO,THR,FOU,FIV,SIX,SEV,EIG,NIN"
                    tysl = strTys1.Split(",")
                End If
                strOut = strOut & "#" & tysl(CInt(Val(Mid(strValue, ctr, 1))))
            Next ctr

            strStr = Mid(strOut & "#" & Format(groszy, "00") & "/100", 2)
        Else

            ' The unit words are stems, and the arrays supply three endings picked by index: 0 for
            ' exactly one, 1 when the last digit is 2-4 and the number is outside the teens, and 2
            ' otherwise.
            If UCase(language) = "PL" Then
                strTys1 = "y,e,ych"
                tysl = strTys1.Split(",")
                strMln1 = "ąc,ące,ęcy"
                mlnl = strMln1.Split(",")
                strMld = ",y,ów"
                mldl = strMld.Split(",")
                staStr = "złot,tysi,milion,miliard"
            Else
                strTys1 = "y,ys,ys"
                tysl = strTys1.Split(",")
                strMln1 = ",,"
                mlnl = strMln1.Split(",")
                strMld = ",,"
                mldl = strMld.Split(",")
                staStr = "Polish Zlot,thousand,milion,bilion"
            End If


            Dim staArr = staStr.Split(",")

            If intg = 0 Then
                strStr = "zero " & IIf(currencyStr <> "", currencyStr, staArr(0) & tysl(2)) & " " & groszy & centsStr
            Else
                If value >= 1000000000.0# Then
                    mld = Int(value / 1000000000.0#)
                    If mld = 1 Then
                        j = 0
                    Else
                        ' For the billions group, the teen check compares the whole count rather
                        ' than its last two digits.
                        If (mld Mod 10) > 1 And (mld Mod 10) < 5 And (mld < 10 Or mld > 20) Then
                            j = 1
                        Else
                            j = 2
                        End If
                    End If
                    strMldTxt = " " & FValToStr2(mld, language) & " " & staArr(3) & mldl(j)
                End If

                ' Each group is subtracted after it is spelled, so the next test sees only the
                ' remainder. The counters start at 0 when a group is absent.
                value = value - mld * 1000000000.0#

                If value >= 1000000.0# Then
                    mln = Int(value / 1000000.0#)
                    If mln = 1 Then
                        j = 0
                    Else
                        If (mln Mod 10) > 1 And (mln Mod 10) < 5 And ((mln Mod 100) < 10 Or (mln Mod 100) > 20) Then
                            j = 1
                        Else
                            j = 2
                        End If
                    End If
                    strMlnTxt = " " & FValToStr2(mln, language) & " " & staArr(2) & mldl(j)
                End If

                value = value - mln * 1000000.0#

                If value >= 1000.0# Then
                    tys = Int(value / 1000.0#)
                    If tys = 1 Then
                        i = 0
                    Else
                        If (tys Mod 10) > 1 And (tys Mod 10) < 5 And ((tys Mod 100) < 10 Or (tys Mod 100) > 20) Then
                            i = 1
                        Else
                            i = 2
                        End If
                    End If
                    strTysTxt = " " & FValToStr2(tys, language) & " " & staArr(1) & mlnl(i)
                End If

                value = value - tys * 1000.0#


                If value >= 0 Then
                    jed = Int(value)
                    If jed = 1 Then
                        k = 0
                    Else
                        If (jed Mod 10) > 1 And (jed Mod 10) < 5 And ((jed Mod 100) < 10 Or (jed Mod 100) > 20) Then
                            k = 1
                        Else
                            k = 2
                        End If
                    End If
                    ' When currencyStr is empty, the currency word is built from the stem plus an
                    ' ending; otherwise currencyStr is used as given.
                    strJedTxt = " " & FValToStr2(jed, language) & " " & _
                    IIf(currencyStr = "", staArr(0) & tysl(k), currencyStr)
                End If

                strStr = strMldTxt & strMlnTxt & strTysTxt & strJedTxt & " " & groszy & centsStr

            End If

        End If

        ' Removes the doubled spaces left by empty group pieces, then capitalizes only the first
        ' letter.
        FVal2Str = Trim(Replace(strStr, "  ", " "))
        FVal2Str = UCase(Left(FVal2Str, 1)) & Mid(FVal2Str, 2)

    End Function

    ''' <summary>
    ''' Spells a value from 0 to 999: the hundreds come from arrSetkiE, 10-19 from arrSetki, and
    ''' other values from tens plus units. For example, 234 gives "two hundred", then "thirty" and
    ''' "four". A value of 1000 or more would index past the 10-entry arrays.
    ''' </summary>
    Private Function FValToStr2(ByVal ldValue As Double, language As String) As String
        Dim staSetki, staDziesiatki, staSetkiE, staDziesiatkiE As String
        Dim arrJednostki(), arrSetki(), arrDziesiatki(), arrSetkiE() As String
        If UCase(language) = "PL" Then
            staSetki = ",jeden,dwa,trzy,cztery,pięć,sześć,siedem,osiem,dziewięć"
            arrJednostki = staSetki.Split(",")
            staDziesiatki = "dziesięć,jedenaście,dwanaście,trzynaście,czternaście,piętnaście,szesnaście,siedemnaście,osiemnaście,dziewiętnaście"
            arrSetki = staDziesiatki.Split(",")
            staDziesiatkiE = ",dziesięć,dwadzieścia,trzydzieści,czterdzieści,pięćdziesiąt,sześćdziesiąt,siedemdziesiąt,osiemdziesiąt,dziewięćdziesiąt"
            arrDziesiatki = staDziesiatkiE.Split(",")
            staSetkiE = ",sto,dwieście,trzysta,czterysta,pięćset,sześćset,siedemset,osiemset,dziewięćset"
            arrSetkiE = staSetkiE.Split(",")
        Else
            staSetki = ",one,two,three,four,five,six,seven,eight,nine"
            arrJednostki = staSetki.Split(",")
            staDziesiatki = "ten,eleven,twelve,thirteen,fourteen,fifteen,sixteen,seventeen,eighteen,nineteen"
            arrSetki = staDziesiatki.Split(",")
            staDziesiatkiE = ",ten,twenty,thirty,fourty,fifty,sixty,seventy,eighty,ninety"
            arrDziesiatki = staDziesiatkiE.Split(",")
            staSetkiE = ",one hundred,two hundred,three hundred,four hundred,five hundred,six hundred,seven hundred,eight hundred,nine hundred"
            arrSetkiE = staSetkiE.Split(",")
        End If

        Dim staSet, staUlo As String
        Dim ldSet, ldDzi As Double
        ldSet = Int(ldValue / 100)
        staSet = arrSetkiE(ldSet)
        ldDzi = Int(ldValue - ldSet * 100)

        If (ldDzi > 9 And ldDzi < 20) Then
            staUlo = arrSetki(Int(ldDzi - 10))
        Else
            staUlo = arrDziesiatki(Int(ldDzi / 10)) & " " & arrJednostki(ldDzi Mod 10)
        End If

        FValToStr2 = Trim(staSet & " " & staUlo)

    End Function

    Function FGetTextFromTextSource(ByVal lsTextSource As String)
        On Error GoTo L1

        Dim objWebClient As New Net.WebClient()
        Dim oTextSourceStream As IO.StreamReader = Nothing
        Dim staText As String

        If InStr(1, lsTextSource, "http://", CompareMethod.Text) > 0 _
        Or InStr(1, lsTextSource, "https://", CompareMethod.Text) > 0 _
        Or InStr(1, lsTextSource, "file:///", CompareMethod.Text) > 0 _
        Or My.Computer.FileSystem.FileExists(lsTextSource) Then
            If UCase(Right(lsTextSource, 4)) = ".DOC" Or _
               UCase(Right(lsTextSource, 5)) = ".DOCX" Then
                staText = FGetWordText(lsTextSource)
            Else
                oTextSourceStream = New IO.StreamReader(objWebClient.OpenRead(lsTextSource))
                staText = oTextSourceStream.ReadToEnd
            End If
        Else
            staText = lsTextSource
        End If
        FGetTextFromTextSource = staText
        GoTo L2

L1:
        ' The error text is also kept in psErrorText for other callers to read.
        psErrorText = "#0:" & Err.Description
        FGetTextFromTextSource = psErrorText
L2:
        ' This cleanup runs on both the success and the error path, closing the reader if one was
        ' opened.
        On Error Resume Next
        If Not IsNothing(oTextSourceStream) Then
            oTextSourceStream.Close()
            oTextSourceStream = Nothing
        End If
        objWebClient = Nothing

    End Function

    ''' <summary>
    ''' Returns a one-column 2D array with the header "TableName" followed by the names of the
    ''' catalog entries whose Type is "TABLE".
    ''' </summary>
    Function ListOfTablesOleDb(ByVal lsFileName As String)
        On Error GoTo L0
        Dim catalog, table As Object
        Dim colArr0 As Object
        Dim colArr1 As Object


        lsFileName = FCorrectTextVariable(lsFileName)

        catalog = CreateObject("ADOX.Catalog")

        Dim llRow As Long = 1

        catalog.ActiveConnection = LFnSetOleDbConnStr(lsFileName)

        ' Sized for every catalog entry plus the header. Entries of other types are skipped, so
        ' the array is trimmed afterwards. For example, 5 entries of which 2 are tables give
        ' colArr1(2, 0): the header and two names.
        ReDim colArr0(catalog.Tables.Count)

        colArr0(0) = "TableName"

        For Each table In catalog.Tables
            If table.Type = "TABLE" Then
                colArr0(llRow) = table.Name
                llRow = llRow + 1
            End If
        Next

        Dim iCol As Long
        ReDim colArr1(llRow - 1, 0)
        For iCol = LBound(colArr1, 1) To UBound(colArr1, 1)
            colArr1(iCol, 0) = colArr0(iCol)
        Next iCol

        ListOfTablesOleDb = colArr1

        Exit Function
L0:
        ListOfTablesOleDb = "#Err:" & Err.Description
        table = Nothing
        catalog = Nothing

    End Function

    ''' <summary>
    ''' Lists the table name, column name and type for each column of every "TABLE" entry.
    ''' </summary>
    Function ListOfColumnsOleDb(ByVal lsFileName As String)
        On Error GoTo L0
        Dim catalog, table, column As Object
        Dim colArr0(,) As Object
        Dim typeTxt As String
        Dim colArr1(,) As Object


        lsFileName = FCorrectTextVariable(lsFileName)

        catalog = CreateObject("ADOX.Catalog")

        Dim llRow As Long = 1

        catalog.ActiveConnection = LFnSetOleDbConnStr(lsFileName)

        ' Preallocates 100 rows per catalog entry. More columns than that raise an error, which
        ' returns the "#Err:" text.
        ReDim colArr0(catalog.Tables.Count * 100, 2)

        colArr0(0, 0) = "TableName"
        colArr0(0, 1) = "ColumnName"
        colArr0(0, 2) = "DataTypeEnum"

        For Each table In catalog.Tables
            For Each column In table.Columns
                If table.Type = "TABLE" Then
                    typeTxt = CStr(column.Type)
                    ' Only type codes 202, 7, 5 and 3 get names; any other code stays as its
                    ' numeric text.
                    Select Case typeTxt
                        Case "202"
                            typeTxt = "text"
                        Case "7"
                            typeTxt = "date"
                        Case "5"
                            typeTxt = "number"
                        Case "3"
                            typeTxt = "number_integer"
                    End Select
                    colArr0(llRow, 0) = table.Name
                    colArr0(llRow, 1) = column.Name
                    colArr0(llRow, 2) = typeTxt

                    llRow = llRow + 1
                End If
            Next
        Next

        Dim iRow As Long
        ' Trims the result to the header plus the llRow - 1 rows actually filled.
        ReDim colArr1(llRow - 1, 2)
        For iRow = LBound(colArr1, 1) To UBound(colArr1, 1)
            colArr1(iRow, 0) = colArr0(iRow, 0)
            colArr1(iRow, 1) = colArr0(iRow, 1)
            colArr1(iRow, 2) = colArr0(iRow, 2)
        Next iRow

        ListOfColumnsOleDb = colArr1

        Exit Function
L0:
        ' The object references are cleared only on this error path.
        ListOfColumnsOleDb = "#Err:" & Err.Description
        table = Nothing
        catalog = Nothing

    End Function

End Module
