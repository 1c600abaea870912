Partial Module mFunctions

    ''' <summary>
    ''' The source may be an http, https or file URL, an existing file path, or the literal text
    ''' itself. The result is text of at most 32500 characters, an array, or an error string
    ''' starting with "#0:".
    ''' </summary>
    Public Function FGetDataText(lsTextSource As String, Optional lsPatternToReplaceBefore As String = "", Optional lsPatternToMatch As String = "", Optional lsPatternToReplaceAfter As String = "", Optional lsWhatToDoWithTableReturned As String = "")
        '------------------------------------------------------------------------------------------------
        Dim loClient As New System.Net.WebClient
        Dim liStreamReader As IO.StreamReader = Nothing
        Dim lsText As String, lvText
        Dim lsFilePath As String

        '------------------------------------------------------------------------------------------------
        On Error GoTo ErrorHandler
        '----------------------------------------------------------------------------
        ' Import web page or document to string variable
        '----------------------------------------------------------------------------
        If InStr(1, lsTextSource, "http://", vbTextCompare) > 0 Or
            InStr(1, lsTextSource, "https://", vbTextCompare) > 0 Or
            InStr(1, lsTextSource, "file:///", vbTextCompare) > 0 Or
            My.Computer.FileSystem.FileExists(lsTextSource) Then

            ' The extension check ignores case. Only .doc and .docx go through Word, and
            ' everything else is read as a stream.
            If UCase(Right(lsTextSource, 4)) = ".DOC" Or UCase(Right(lsTextSource, 5)) = ".DOCX" Then    ' doc
                lsText = FGetWordText(lsTextSource)
            Else
                liStreamReader = New IO.StreamReader(loClient.OpenRead(lsTextSource)) ' Downloads the resource with the specified URI as a stream to read data.
                lsText = liStreamReader.ReadToEnd ' Read the contents of liStreamReader as a string.
            End If
        Else
            ' A source that is neither a URL nor an existing file is processed as the text itself.
            lsText = lsTextSource
        End If
        FGetDataText = lsText
        '----------------------------------------------------------------------------
        ' Replacing words from the first list prior to extraction
        '----------------------------------------------------------------------------
        If lsPatternToReplaceBefore <> "" Then
            lsText = FRegexpPatternsToReplace(lsText, lsPatternToReplaceBefore)
        End If

        '----------------------------------------------------------------------------
        ' If the pattern to find is specified, selecting the text by a RegExp pattern
        '----------------------------------------------------------------------------
        If lsPatternToMatch <> "" Then
            lvText = FRegexpPatternsToMatch(lsText, lsPatternToMatch, lsPatternToReplaceAfter)
        Else
            '----------------------------------------------------------------------------
            ' If the pattern to find is not specified, the whole file is subject to replacing procedure.
            '----------------------------------------------------------------------------
            If lsPatternToReplaceAfter <> "" Then
                lsText = FRegexpPatternsToReplace(lsText, lsPatternToReplaceAfter)
            End If
            lvText = lsText
        End If

        If Not IsArray(lvText) Then
            ' 32500 keeps the text below the 32767-character limit of an Excel cell.
            FGetDataText = Left(lvText, 32500)
        Else
            ' An empty array has UBound -1 and is passed on without a shape check.
            If UBound(lvText) = -1 Then
                If lsWhatToDoWithTableReturned = "" Then
                    FGetDataText = lvText
                Else
                    FGetDataText = FConvertTable(lvText, lsWhatToDoWithTableReturned)
                End If
            Else
                ' A 1x1 result is returned as a single value, so it fits one cell.
                If UBound(lvText, 1) = 0 And UBound(lvText, 2) = 0 Then
                    If lsWhatToDoWithTableReturned = "" Then
                        FGetDataText = lvText(0, 0)
                    Else
                        FGetDataText = FConvertTable(lvText(0, 0), lsWhatToDoWithTableReturned)
                    End If
                Else
                    ' Application.Caller is a Range only when the function is entered in worksheet
                    ' cells; otherwise reading its rows raises an error, and ErrorHandler2 returns
                    ' the transposed array instead.
                    On Error GoTo ErrorHandler2
                    Dim llRowCnt As Integer, llColCnt As Integer
                    llRowCnt = poExcelApp.Caller.rows.count
                    llColCnt = poExcelApp.Caller.columns.count

                    ' The main handler is restored so later errors return the "#0:" text rather
                    ' than a transposed array.
                    On Error GoTo ErrorHandler
                    ' With UBound(lvText, 1) = 4 (five rows), a caller spanning five or more rows,
                    ' or more than one column, gets the raw array; one column of up to four rows
                    ' gets the converted table.
                    If llRowCnt > UBound(lvText, 1) Or llColCnt > 1 Then ' this function cannot be inserted as matrix
                        FGetDataText = lvText
                    Else
                        If lsWhatToDoWithTableReturned = "" Then
                            FGetDataText = FAddTblInfo(lvText)
                        Else
                            FGetDataText = FConvertTable(lvText, lsWhatToDoWithTableReturned)
                        End If
                    End If
                End If
            End If
        End If
        GoTo Finally_
ErrorHandler2:
        FGetDataText = FTranspose(lvText)
        GoTo Finally_
ErrorHandler:
        psErrorText = "#0:" & Err.Description
        FGetDataText = psErrorText
Finally_:
        ' Cleanup runs on every path, and Resume Next keeps a failing Close from replacing the
        ' result.
        On Error Resume Next
        If Not IsNothing(liStreamReader) Then
            liStreamReader.Close()
            liStreamReader = Nothing
        End If
        loClient = Nothing
    End Function

    Function FPutDataText(lsPath As String, loTextOrTableOrRange As Object) ' writes the text table on to HDD after saving
        Dim loFile, lvText
        Dim llCharCnt As Long, llLinCnt As Long
        llCharCnt = 0

        Dim lbDebug As Boolean = False
        On Error GoTo ErrorHandler
        If lbDebug Then MsgBox(0)

        loFile = CreateObject("Scripting.FileSystemObject")


        Dim lo2FW
        ' FileSystemObject arguments: 2 opens for writing and replaces existing content, 1 creates
        ' a missing file, -1 writes Unicode.
        lo2FW = loFile.opentextfile(lsPath, 2, 1, -1)       ' tristate opens file in unicode
        lvText = loTextOrTableOrRange

        ' Text and numbers are IConvertible; a range or an array is not.
        If Not TypeOf loTextOrTableOrRange Is IConvertible Then
            If Not IsArray(loTextOrTableOrRange) Then
                If lbDebug Then MsgBox("pdt1")
                lvText = loTextOrTableOrRange.Value
            Else
                If lbDebug Then MsgBox("pdt2")
                lvText = loTextOrTableOrRange
            End If

            ' Only the first column is written, starting at LBound, and lines are written one
            ' after another with no separator added.
            If UBound(lvText, 1) > 1 Then
                If lbDebug Then MsgBox("pdt3")
                For llLinCnt = LBound(lvText, 1) To UBound(lvText, 1)
                    lo2FW.write(lvText(llLinCnt, 1))            ' writes the line according to the defined enclosure
                    llCharCnt = llCharCnt + Len(lvText(llLinCnt, 1))
                Next
                FPutDataText = "File saved. (" & llCharCnt & ")"
            Else
                If lbDebug Then MsgBox("pdt4")
                lo2FW.write(loTextOrTableOrRange)
                FPutDataText = "File saved. (" & Len(loTextOrTableOrRange) & ")"
            End If
        Else
            If lbDebug Then MsgBox("pdt5")
            If Not IsNothing(loTextOrTableOrRange) Then
                If lbDebug Then MsgBox("pdt6")
                lvText = loTextOrTableOrRange.ToString
            Else
                If lbDebug Then MsgBox("pdt7")
                lvText = loTextOrTableOrRange
            End If
            lo2FW.write(lvText)
            FPutDataText = "File saved. (" & Len(loTextOrTableOrRange) & ")"
        End If
        GoTo Finally_
ErrorHandler:
        FPutDataText = Err.Description
Finally_:
        ' When the file could not be opened (a missing folder, a locked file), Close is skipped.
        If Not IsNothing(lo2FW) Then
            lo2FW.Close()   ' closing the file I opened to write at la source
        End If
        lo2FW = Nothing
        loFile = Nothing
    End Function

    Function FGetHtmlTable(lsUrl As String, Optional liTableNo As Integer = 1, Optional liMode As Integer = 1, Optional lsPatternsToReplace As String = "", Optional llRowNo As Integer = 0, Optional llColNo As Integer = 0)
        Dim lsFstEmptyCell As String = "<.?td> <[^<>]*> &nbsp; "

        On Error GoTo ErrorHandler
        ' Zero and negative table numbers fall back to the first table.
        If liTableNo <= 0 Then liTableNo = 1       ' to avoid errors for negative and zero values

        If liMode <= 0 Then liMode = 1
        Dim lvTbl
        ' A leading "!" sends the rest of the address through the online table service, with the
        ' table number passed as inx.
        If Left(lsUrl, 1) = "!" Then
            Dim lsApi As String
            lsApi = "http://tables.example/ws/gethtmltable.php?key=YOUR_API_KEY&inx=" & liTableNo & "&url="
            ' Mid drops the "!" and keeps up to 10000 characters.
            lsUrl = lsApi & Mid(lsUrl, 2, 10000)
        End If

        ' Only modes 1 and 2 exist. Any other mode returns the FMB message built from psEN and
        ' psPL.
        Select Case liMode
            Case 1
                lvTbl = FGetHtmlTableHtmlFile(lsUrl, liTableNo, lsPatternsToReplace, llRowNo, llColNo)
            Case 2
                lvTbl = FGetHtmlTableIe3(lsUrl, liTableNo, lsPatternsToReplace, 0, 0) ' the cell is picked below, as in mode 1
            Case Else
                psEN = "Argument 'liMode' specified incorrectly."
                psPL = "Nieprawidłowo podany argument 'liMode'."
                Return FMB()
        End Select

        If llRowNo > 0 And llColNo > 0 And liMode < 3 Then       ' only for modes below 3, the mode 3 is separated to another function
            ' The row index is used as given and the column is reduced by one. For example, row 2
            ' and column 3 return lvTbl(2, 2). If either is 0, the whole table is returned.
            FGetHtmlTable = lvTbl(llRowNo, llColNo - 1)
        Else
            FGetHtmlTable = lvTbl
        End If

        Exit Function
ErrorHandler:
        FGetHtmlTable = "#FGHT0!:" & Err.Description
    End Function

    Private Function FGetHtmlTableSelbezaHttpParser(lvUrl As Object, liTableNo As Integer, Optional lsPatternsToRemove As String = "")
        '-----------------------------------------------------------------------------------------------
        ' Defining function local variables
        '-----------------------------------------------------------------------------------------
        Dim lvText, lsText As String, lvTbls, lvTbl, lvRows, lvRow, lvCells, lvCell
        Dim lvOutput As Object, llOutputSize As Integer, llCellCnt As Long
        Dim llCntRow As Long, llCntCol As Long, llTableCnt As Integer = 1       ' counters
        Const lcCellMaxNo As Integer = 1000
        Const lcColumnCount As Integer = 100
        Dim lvListOfCells(lcCellMaxNo, lcColumnCount) ' array with all cell contents
        Dim lvCellCntRowMax As Long, lvCellCntColMax As Long, lvCellCnt As Long ' counters for parsing

        Dim lvOutputModel(0, 0), lvContent
        Dim llCnt As Long
        Dim lsUrl As String = ""
        '-----------------------------------------------------------------------------------------------
        On Error GoTo ErrorHandler
        ' A multi-cell argument is joined down its first column, from row 1, so a URL split over
        ' several cells becomes one string.
        If IsArray(lvUrl) Then
            For llCnt = 1 To UBound(lvUrl)
                lsUrl = lsUrl & lvUrl(llCnt, 1)
            Next
        Else
            lsUrl = lvUrl.value2
        End If


        If InStr(1, lsUrl, "http://", vbTextCompare) > 0 Or InStr(1, lsUrl, "https://", vbTextCompare) > 0 Then ' extraction of page from the Internet
            lsText = FTxtFromUrl(lsUrl)
        Else
            lsText = lsUrl
        End If

        ' Text starting with ";\" is converted by s2f and wrapped as one table, so it parses as
        ' table number 1.
        If Mid(lsText, 1, 2) = ";\" Then    'there should be no ":\Name.afn" format of the command as there is no filename at this stage
            lsText = s2f(lsText)
            lsText = "<html><body><table>" & lsText & "</table></body></html>"
        End If

        '-----------------------------------------------------------------------------------------------
        ' *** Separating the specified table from the web page ***
        '-----------------------------------------------------------------------------------------
        lvTbls = FHtmlElementsToTable(lsText, "table") ' extraction to rows, headers needed to take place of the cnt line
        For Each lvTbl In lvTbls
            ' Table numbers are 1-based. Other tables are only counted, so lvRows and lvCells come
            ' only from the chosen table.
            If llTableCnt = liTableNo Then
                lvRows = FHtmlElementsToTable(lvTbl, "tr")     ' rows - the cnt = no of rows
                For Each lvRow In lvRows
                    lvCells = FHtmlElementsToTable(lvRow, "td")     ' cells - cnt =  no of cells
                    For Each lvCell In lvCells
                        If Len(lvCell) = 0 Then
                            lvCell = "Null"
                        End If

                        ' The buffer holds rows 0 to 1000 and columns 0 to 100. A larger table
                        ' raises an error and the function returns "#FGHTAHP0!:".
                        lvListOfCells(llCellCnt, lvCellCnt) = lvCell
                        lvCellCnt = lvCellCnt + 1        ' without control - in the case of going beyond the array, it will cause an error and will be tied with lcCellMaxNo
                    Next
                    llCellCnt = llCellCnt + 1
                    lvCellCnt = 0
                Next
            End If
            llTableCnt = llTableCnt + 1
        Next
        '------------------------------------------------------
        ' *** Replacing patterns from the list of additional arguments and covering the result with appropriate format ***
        '-------------------------------------------------------------------------------------------------------------------------------
        ReDim lvOutputModel(UBound(lvRows), UBound(lvCells))
        ' The size comes from lvRows and lvCells left by the loops: the row count of the chosen
        ' table and the cell count of its last row. Longer rows are cut, and shorter rows fill
        ' with Empty.
        For llCellCnt = LBound(lvOutputModel) To UBound(lvOutputModel)
            For lvCellCnt = LBound(lvOutputModel, 2) To UBound(lvOutputModel, 2)
                lvOutputModel(llCellCnt, lvCellCnt) = FRegexpPatternsToReplace(lvListOfCells(llCellCnt, lvCellCnt), lsPatternsToRemove)
                ' A "#NULL" cell becomes "." after pattern replacement.
                If lvOutputModel(llCellCnt, lvCellCnt) = "#NULL" Then lvOutputModel(llCellCnt, lvCellCnt) = "." 'to remove the problem table from excel
            Next
        Next
        '----------------------------------------------------------------------------------------------------
        ' ***  Transposition in case of a straight table ***
        '----------------------------------------------------------------------------------------------------
        If UBound(lvRows) = 0 And UBound(lvCells) > 0 Then
            ReDim lvOutput(0, UBound(lvCells))
            For lvCellCnt = LBound(lvOutputModel, 2) To UBound(lvOutputModel, 2)
                lvOutput(0, lvCellCnt) = lvOutputModel(0, lvCellCnt)

            Next
        ElseIf UBound(lvRows) > 0 And UBound(lvCells) = 0 Then
            ReDim lvOutput(UBound(lvRows), 0)
            For llCellCnt = LBound(lvOutputModel) To UBound(lvOutputModel)

                lvOutput(llCellCnt, 0) = lvOutputModel(llCellCnt, 0)

            Next
        ElseIf UBound(lvRows) = 0 And UBound(lvCells) = 0 Then
            ReDim lvOutput(0, 0)
            ' A 1x1 result replaces the array with the single value, so the cell gets a scalar.
            lvOutput = lvOutputModel(0, 0) ' in this case, the value in the cell is the result of the function
        Else
            lvOutput = lvOutputModel
        End If
        '-----------------------------------------------------------------------------------------------------------------------------
        ' *** Return the value of the function and the error message ***
        '-----------------------------------------------------------------------------------------------------------------------
        FGetHtmlTableSelbezaHttpParser = lvOutput
        Exit Function
ErrorHandler:
        FGetHtmlTableSelbezaHttpParser = "#FGHTAHP0!:"
    End Function

    '===========================================================================================================================================================================================
    '  SERVICE FUNCTION - GETTING THE CONTENT OF THE SELECTED TABLE IN THE SPECIFIED PAGE - AN ALTERNATIVE SOLUTION TO THE ONE WHICH CALLS FGetHtmlTable IN THE CASE OF MODULE AVAILABLITY
    '===========================================================================================================================================================================================
    Function FGetHtmlTableHtmlFile(strUrl As String, lngTableNo As Long, lsPatternsToReplace As String, llRowNo As Long, llColNo As Long)
        '-----------------------------------------------------------------------------------------------
        ' Defining function local variables
        '-----------------------------------------------------------------------------------------
        Dim lvOutputTbl, lvTemp, lvCellTemp
        Dim llRowCnt As Long, llColCnt As Long      ' indices for the table checking
        '-----------------------------------------------------------------------------------------------
        On Error GoTo ErrorHandler
        '-----------------------------------------------------------------------------------------------
        ' *** We use the selbeza module function ***
        '-----------------------------------------------------------------------------------------
        If lngTableNo < 1 Then lngTableNo = 1 ' in case of exceeding the limits of the array
        ' Application.Run calls the macro of the same name in the loaded EvsaNia.xlam workbook;
        ' if that add-in is not open, the call raises an error and the "FGHTHF0!:" text is
        ' returned.
        lvOutputTbl = poExcelApp.Run("EvsaNia.xlam!FGetHtmlTableHtmlFile", strUrl, lngTableNo)


        If IsArray(lvOutputTbl) Then
            '----------------------------------------------------------------------------------------------------------------------
            ' *** Defining the table ***
            '-----------------------------------------------------------------------------------------
            ReDim lvTemp(UBound(lvOutputTbl, 1), UBound(lvOutputTbl, 2))
            '----------------------------------------------------------------------------------------------------------------------
            ' *** Replacing the patterns from lsPatternsToReplace argument with '' (clearing) and '.' (for table formatting) ***
            '-----------------------------------------------------------------------------------------
            For llRowCnt = LBound(lvTemp) To UBound(lvTemp)
                For llColCnt = LBound(lvTemp, 2) To UBound(lvTemp, 2)
                    lvCellTemp = lvOutputTbl(llRowCnt, llColCnt)

                    ' With no patterns, cells are copied unchanged, including empty ones.
                    If Len(lsPatternsToReplace) = 0 Then
                        lvTemp(llRowCnt, llColCnt) = lvCellTemp
                    Else
                        If Len(lvCellTemp) > 0 Then
                            lvTemp(llRowCnt, llColCnt) = FRegexpPatternsToReplace(lvCellTemp, lsPatternsToReplace)
                        Else
                            ' With patterns, empty cells become "." instead of staying blank.
                            lvTemp(llRowCnt, llColCnt) = "."
                        End If
                    End If
                Next
            Next
            '----------------------------------------------------------------------------------------------------------------------
            ' *** Outputting the table with replaced patterns ***
            '-----------------------------------------------------------------------------------------
            FGetHtmlTableHtmlFile = lvTemp
        Else
            ' Any non-array result from the macro, including an error value, is returned as ".".
            FGetHtmlTableHtmlFile = "."
        End If

        Exit Function
ErrorHandler:
        FGetHtmlTableHtmlFile = "FGHTHF0!:" & Err.Description
    End Function

    ''' <summary>
    ''' Converts a table as the parameters say, with the words of PArrayDataIntoASheet:
    ''' UnPivot=1, else Transpose=1 (UnPivot wins when both are set), then AddLabels=1 (a row of F1, F2... on top).
    ''' </summary>
    Function FConvertTable(ByVal lvTable As Object, ByVal lsWhatToDo As String)
        Dim lbTranspose As Boolean = False
        Dim lbUnpivot As Boolean = False
        Dim lbAddLabels As Boolean = False
        Dim lvOut(0, 0)
        Dim llRow, llCol As Long
        On Error Resume Next
        lbTranspose = "0" & FGetParValue("Transpose", lsWhatToDo, ";")
        lbUnpivot = "0" & FGetParValue("UnPivot", lsWhatToDo, ";")
        lbAddLabels = "0" & FGetParValue("AddLabels", lsWhatToDo, ";")
        On Error GoTo L0
        If Not IsArray(lvTable) Then
            If Not lbAddLabels Then Return lvTable
            ReDim lvOut(1, 0)
            lvOut(0, 0) = "F1"
            lvOut(1, 0) = lvTable
            Return lvOut
        End If
        If UBound(lvTable) = -1 Then Return lvTable
        If lbUnpivot Then
            lvTable = FUnpivot2(lvTable)
        ElseIf lbTranspose Then
            lvTable = FTranspose(lvTable)
        End If
        If lbAddLabels Then
            ReDim lvOut(UBound(lvTable, 1) - LBound(lvTable, 1) + 1, UBound(lvTable, 2) - LBound(lvTable, 2))
            For llCol = 0 To UBound(lvOut, 2)
                lvOut(0, llCol) = "F" & llCol + 1
                For llRow = 1 To UBound(lvOut, 1)
                    lvOut(llRow, llCol) = lvTable(LBound(lvTable, 1) + llRow - 1, LBound(lvTable, 2) + llCol)
                Next
            Next
            lvTable = lvOut
        End If
        Return lvTable
L0:
        Return "#0:" & Err.Description
    End Function

    ''' <summary>
    ''' Turns ";\"-separated text, as FGetDataOdbcNetOK gives it with AF.Out=H, into table rows: each ";"
    ''' starts a row and each "\" a cell, so ";\A\B;\1\2" gives two rows of two cells.
    ''' </summary>
    Function s2f(ByVal lsText As String) As String
        Dim lsRow As String
        s2f = ""
        For Each lsRow In Split(Mid(lsText, 2), ";")
            s2f = s2f & "<tr><td>" & Replace(Mid(lsRow, 2), "\", "</td><td>") & "</td></tr>"
        Next
    End Function
End Module

