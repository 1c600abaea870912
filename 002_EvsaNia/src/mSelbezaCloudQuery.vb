''' <summary>
''' Rebuilds the data behind an Excel pivot table by turning the pivot's current layout into a query
''' against an outside source and writing the result to a sheet. When a pivot named ACQ_PivotTable
''' is updated and still shows "(?)" placeholder cells, the event handler asks the user and then
''' calls PPivotTableDataUpdate. That routine reads the source name and table from ACQ_DataSheet and
''' fetches the column names. It then builds a SELECT with GROUP BY from the visible row or column
''' fields and aggregates from the data fields, and writes the rows from row 10 down. Fields the
''' query did not return get "(?)" values, so a later pivot update sees them and asks again.
''' </summary>
Module mSelbezaCloudQuery

    'On SheetPivotTableUpdate Event

    Sub PSheetPivotTableUpdateEventHandler(loArg)
        On Error GoTo L0

        ' Reacts only to a pivot named ACQ_PivotTable whose workbook name starts with the 15
        ' characters "AFINCLOUDQUERY_", compared case-insensitively.
        If (UCase(loArg.Name) = "ACQ_PIVOTTABLE") And _
           (UCase(Left(loArg.parent.parent.Name, 15)) = "AFINCLOUDQUERY_") Then
            ' "(?)" cells in the pivot mean it uses placeholder data, so a refresh is offered only
            ' then.
            If FDetermineNullValues() Then
                If MsgBox("I have to refresh data..." & vbCr & vbCr & "Continue?", vbYesNo + vbQuestion, _
                                psApplSelbezaName & " - SelbezaCloudQuery") = vbYes Then
                    PPivotTableDataUpdate()
                End If
            End If
        End If

        Exit Sub
L0:
        MsgBox("An error occured." & vbCr & vbCr & _
               "Do " & vbCr & _
                "1. Remove the fields while not refreshing data" & vbCr & _
                "2. Run the SelbezaCloudQuery refresh (by clicking 'Start' on a sheet named 'ACQ_(...)'", vbCritical, psApplSelbezaName & " - SelbezaCloudQuery")
    End Sub

    '
    Sub PPivotTableDataUpdate()
        Dim lvGroup
        Dim lvFieldsFromHeader As Object = ""
        Dim lvData As Object = ""
        Dim lvResult As Object = ""
        Dim lvSelect As String = ""
        Dim lvSelect1 As String = ""
        Dim lvSelect2 As String = ""
        Dim lvSelect3 As String = ""
        Dim lvName As String
        Dim lvDataSheetName As String
        Dim lvTable As String
        Dim lvFunction As String = ""
        Dim lvChar1, lvChar2 As String
        Dim lvCnt, lvCnt1, lvCnt2, lvIType As Integer

        Dim lvFieldsOnly As Boolean
        Dim lvFoundInFromheader As Boolean
        Dim lvDoRefreshDataDesc As Boolean = False

        On Error GoTo L6

        ' Later steps always use PivotTables(1), so a sheet with two or more pivots is refused.
        If poExcelApp.Sheets("ACQ_PivotTable").PivotTables.Count > 1 Then
            MsgBox("Too much pivots.", vbCritical, "EvsaNia - SelbeZaCloudQuery")
            Exit Sub
        End If


        lvDataSheetName = poExcelApp.Sheets("ACQ_DataSheet").Range("$A$2").value
        lvTable = poExcelApp.Sheets("ACQ_DataSheet").Range("$A$3").value

        ' Clears the column-name row, the query cell A7 and the data block from row 10 so no
        ' earlier result is left behind.
        poExcelApp.Sheets("ACQ_DataSheet").Range("A5:ZZ5, A7, A10:ZZ10000").ClearContents()

        ' A source name of exactly 44 characters takes the FGetDataGSheets path (type 1); any
        ' other length takes the ODBC path (type 2).
        lvIType = IIf(Len(lvDataSheetName) = 44, 1, 2)

        Select Case lvIType
            Case 1
                ' Both queries return column names and no data rows; row 0 of the result holds the
                ' names, which lvData copies below.
                lvFieldsFromHeader = FGetDataGSheets(lvDataSheetName, lvTable, "", "SELECT * LIMIT 1")
            Case 2
                lvFieldsFromHeader = FGetDataOdbcNetOK(lvDataSheetName, "SELECT t.* FROM " & lvTable & " t WHERE 1=0")
        End Select

        ReDim lvData(UBound(lvFieldsFromHeader, 2))
        For lvCnt = LBound(lvFieldsFromHeader, 2) To UBound(lvFieldsFromHeader, 2)
            lvData(lvCnt) = lvFieldsFromHeader(0, lvCnt)
            If lvDoRefreshDataDesc Then poExcelApp.Sheets("ACQ_DataSheet").Cells(5, lvCnt + 1) = lvFieldsFromHeader(0, lvCnt)
        Next

        'Process pivot-table
        With poExcelApp.Sheets("ACQ_PivotTable").PivotTables(1)
            ' Each field with a readable Position and an orientation other than hidden goes into
            ' the grouping list, with ", " placed before it; type 1 uses its column letter instead
            ' of its name.
            For Each lvGroup In .PivotFields
                If Not IsError(lvGroup.Position) Then
                    If lvGroup.orientation > Excel.XlPivotFieldOrientation.xlHidden Then
                        Select Case lvIType
                            Case 1
                                lvSelect = lvSelect & ", " & FName2Letter(lvGroup.Name, lvData)
                            Case 2
                                lvSelect = lvSelect & ", " & lvGroup.Name
                        End Select
                    End If
                End If
            Next

            'If there exists an outside data region (called "DataHierarchy" at MS), make sure that the measurement fields are in the "SELECT" SQL-statement.
            If Not IsError(.DataPivotField.Orientation) Then
                If .DataPivotField.Orientation <> Excel.XlPivotFieldOrientation.xlHidden Then
                    ' Removes the data field's own name from the grouping list in case it was also
                    ' added there.
                    lvSelect = Replace(lvSelect, ", " & .DataPivotField.Name, "") 'Delete it if it is also a group ==> it may be a double group
                End If
            End If

            For Each lvGroup In .DataPivotField.PivotItems
                If Not IsError(lvGroup.Position) Then

                    ' The data field's source column, whatever its caption ("Sum of unit price").
                    lvName = lvGroup.LabelRange.PivotField.SourceName
                    ' SourceName gives the underlying column, not the caption such as "Sum of
                    ' price"; single quotes are removed before it is put in the query.
                    lvName = Replace(lvName, "'", "")

                    If lvIType = 1 Then lvName = FName2Letter(lvName, lvData)

                    '6. Now things are getting hard: the 'Functions' need to be translated
                    Select Case lvGroup.LabelRange.PivotField.Function
                        Case Excel.XlConsolidationFunction.xlSum
                            lvFunction = "SUM"
                        Case Excel.XlConsolidationFunction.xlCount
                            lvFunction = "COUNT"
                        Case Excel.XlConsolidationFunction.xlAverage
                            lvFunction = "AVG"
                        Case Excel.XlConsolidationFunction.xlMax
                            lvFunction = "MAX"
                        Case Excel.XlConsolidationFunction.xlMin
                            lvFunction = "MIN"
                    End Select

                    ' Square brackets are used when the source name contains "SQL Server" and
                    ' backticks otherwise; only the type 2 query uses them.
                    If InStr(1, lvDataSheetName, "SQL Server", vbTextCompare) > 0 Then
                        lvChar1 = "["
                        lvChar2 = "]"
                    Else
                        lvChar1 = "`"
                        lvChar2 = "`"
                    End If

                    If lvIType = 1 Then
                        lvSelect1 = lvSelect1 & ", " & lvFunction & "(" & lvName & ")"
                        ' Builds the LABEL part, e.g. SUM(C) "price", where FLetter2Name turns C
                        ' back into the third field name.
                        lvSelect2 = lvSelect2 & ", " & lvFunction & "(" & lvName & ") """ & FLetter2Name(lvName, lvData) & """"
                    Else
                        If lvIType = 2 Then
                            lvSelect1 = lvSelect1 & ", " & lvFunction & "(t." & lvChar1 & lvName & lvChar2 & ") AS " & lvChar1 & lvName & lvChar2
                        End If
                    End If

                End If
            Next
        End With

        ' Removes the leading ", ". lvSelect1 keeps its own leading comma, which separates it from
        ' the group fields. Example, type 2: "SELECT region , SUM(t.`price`) AS `price` FROM tbl t
        ' GROUP BY region".
        lvSelect = Mid(lvSelect, 3)

        If lvSelect = "" And lvSelect1 = "" Then
            lvSelect3 = ""
        Else
            If lvSelect = "" Then
                lvSelect1 = Mid(lvSelect1, 3)
                If lvIType = 1 Then
                    lvSelect3 = "SELECT " & lvSelect1
                Else
                    If lvIType = 2 Then
                        lvSelect3 = "SELECT " & lvSelect1 & " FROM " & lvTable & " t"
                    End If
                End If
            Else
                If lvSelect1 = "" Then
                    If lvIType = 1 Then
                        ' With group fields but no data fields, type 1 adds COUNT(A) while type 2
                        ' selects only the grouped columns.
                        lvSelect3 = "SELECT " & lvSelect & ", COUNT(A) GROUP BY " & lvSelect
                    Else
                        If lvIType = 2 Then
                            lvSelect3 = "SELECT " & lvSelect & " FROM " & lvTable & " t GROUP BY " & lvSelect
                        End If
                    End If
                Else
                    If lvIType = 1 Then
                        lvSelect3 = "SELECT " & lvSelect & " " & lvSelect1 & " GROUP BY " & lvSelect
                    Else
                        If lvIType = 2 Then
                            lvSelect3 = "SELECT " & lvSelect & " " & lvSelect1 & " FROM " & lvTable & " t GROUP BY " & lvSelect
                        End If
                    End If
                End If
            End If
        End If

        ' Appends the LABEL clause only for type 1, and only when at least one data field added a
        ' label.
        If lvIType = 1 And Len(lvSelect2) > 3 Then lvSelect3 = lvSelect3 & " LABEL " & Mid(lvSelect2, 3)

        If lvDoRefreshDataDesc Then
            poExcelApp.Sheets("ACQ_DataSheet").Range("A7").Value = lvSelect3
        End If

        Select Case lvIType
            Case 1
                ' An empty query becomes one that returns only the header, so the field list can
                ' still be built.
                If lvSelect3 = "" Then lvSelect3 = "SELECT * LIMIT 0"

                lvResult = FGetDataGSheets(lvDataSheetName, lvTable, "", lvSelect3)

                If IsArray(lvResult) Then
                    ' An error value in the first data row is treated like a failed query and
                    ' leads to the fields-only layout.
                    If IsError(lvResult(1, 0)) Then lvResult = "#"
                End If
            Case 2
                If lvSelect3 = "" Then lvSelect3 = "SELECT t.* FROM " & lvTable & " t WHERE 1=0"

                lvResult = FGetDataOdbcNetOK(lvDataSheetName, lvSelect3)
        End Select


        'Here the parameters are passed to Excel, to generate the pivot-table
        On Error Resume Next
        lvFieldsOnly = False
        ' A string result starting with "#", a result that is not an array, or a layout with no
        ' fields all lead to writing only the field names.
        If VarType(lvResult) = vbString Then
            If Left(lvResult, 1) = "#" Then lvFieldsOnly = True
        End If

        If Not IsArray(lvResult) Or (Len(lvSelect1) < 1 And Len(lvSelect) < 1) Then
            lvFieldsOnly = True
        End If

        On Error GoTo L6

        If lvFieldsOnly Then
            PFieldsOnly(lvData)
        Else

            ' Fills the full target block with "(?)" first, covering every header field across as
            ' many rows as the result has; result columns then overwrite their part.
            poExcelApp.Sheets("ACQ_DataSheet").Range(poExcelApp.Sheets("ACQ_DataSheet").Cells(10, 1).address & ":" & poExcelApp.Sheets("ACQ_DataSheet").Cells(UBound(lvResult, 1) + 10, UBound(lvData, 1) + 1).address).Value = "(?)"

            ' If writing a cell fails, L5 replaces that value with "." and Resume repeats the
            ' write.
            On Error GoTo L5
            For lvCnt1 = LBound(lvResult, 1) To UBound(lvResult, 1)
                For lvCnt2 = LBound(lvResult, 2) To UBound(lvResult, 2)
                    poExcelApp.Sheets("ACQ_DataSheet").Cells(lvCnt1 + 10, lvCnt2 + 1) = lvResult(lvCnt1, lvCnt2)
                Next
            Next

            On Error GoTo L6

            lvCnt1 = 1
            ' Header fields missing from the result row 0 are appended to row 10 after the last
            ' result column, so the pivot keeps every field. Their cells below keep "(?)".
            For lvCnt = LBound(lvData, 1) To UBound(lvData, 1)
                lvFoundInFromheader = False
                For lvCnt2 = LBound(lvResult, 2) To UBound(lvResult, 2)
                    If lvData(lvCnt) = lvResult(0, lvCnt2) Then lvFoundInFromheader = True
                Next
                If Not lvFoundInFromheader Then
                    poExcelApp.Sheets("ACQ_DataSheet").Cells(10, lvCnt1 + UBound(lvResult, 2) + 1).Value = lvData(lvCnt)
                    lvCnt1 = lvCnt1 + 1
                End If

            Next

            ' Any column whose row 10 cell still reads "(?)" is cleared down to the last result
            ' row.
            For lvCnt = UBound(lvData, 1) To LBound(lvData, 1) Step -1
                If poExcelApp.Sheets("ACQ_DataSheet").Cells(10, lvCnt + 1).value = "(?)" Then poExcelApp.Sheets("ACQ_DataSheet").Range(poExcelApp.Sheets("ACQ_DataSheet").Cells(10, lvCnt + 1).address & ":" & poExcelApp.Sheets("ACQ_DataSheet").Cells(10 + UBound(lvResult, 1), lvCnt + 1).address).ClearContents()
            Next
        End If

        ' The block around A10 is named PivotSource before the pivot cache is refreshed.
        poExcelApp.Sheets("ACQ_DataSheet").Range("A10").CurrentRegion.Name = "PivotSource"

        On Error Resume Next
        poExcelApp.Sheets("ACQ_PivotTable").PivotTables(1).PivotCache.Refresh()

        Exit Sub
L5:
        lvResult(lvCnt1, lvCnt2) = "."
        Resume
' Reports the error, then writes field names with one "(?)" row and hides all pivot fields so the
' pivot is left in an empty layout.
L6: 'Copy field names, if no errors occur (such as type defined as TEXT)
        MsgBox("#0PTDU:" & Err.Description, vbCritical, psApplSelbezaName & " - SelbezaCloudQuery")
        If Not IsArray(lvData) Then Exit Sub
        PFieldsOnly(lvData)
        poExcelApp.Sheets("ACQ_DataSheet").Range("A10").CurrentRegion.Name = "PivotSource"
        poExcelApp.Sheets("ACQ_PivotTable").PivotTables(1).PivotCache.Refresh()
        PPivotRestore()
    End Sub

    ''' <summary>
    ''' Writes each name into row 10 and "(?)" in row 11 below it, giving one placeholder row that
    ''' the update handler will find.
    ''' </summary>
    Sub PFieldsOnly(ByVal tTbl)
        Dim lvCnt As Long

        For lvCnt = LBound(tTbl) To UBound(tTbl)
            poExcelApp.Sheets("ACQ_DataSheet").Cells(10, lvCnt + 1) = tTbl(lvCnt)
            poExcelApp.Sheets("ACQ_DataSheet").Cells(11, lvCnt + 1) = "(?)"
        Next
    End Sub

    ''' <summary>
    ''' Index 0 gives A and 25 gives Z. Index 26 gives "A" &amp; Chr(65) = AA, and 27 gives AB.
    ''' Returns "" when the name is not found.
    ''' </summary>
    Function FName2Letter(ByVal lsTxt As String, ByVal lvTable As Object)
        'Translate a fieldname to a letter (A-ZZ)
        Dim lvCnt As Integer

        FName2Letter = ""
        For lvCnt = LBound(lvTable) To UBound(lvTable)
            If lsTxt = lvTable(lvCnt) Then
                If lvCnt < 26 Then
                    FName2Letter = Chr(65 + lvCnt)
                Else
                    FName2Letter = "A" & Chr(39 + lvCnt)
                End If
                Exit For
            End If
        Next
    End Function

    Function FLetter2Name(ByVal lsTxt As String, ByVal lvTable As Object)
        ' Finds the letter's column on the sheet, e.g. C gives column 3, then subtracts one to get
        ' index 2 in the name array.
        FLetter2Name = lvTable(poExcelApp.Sheets("ACQ_DataSheet").Range(lsTxt & "1").Column - 1)
    End Function

    Function FDetermineNullValues()
        On Error GoTo L0

        Dim lvGroup
        Dim lvResultValue

        lvResultValue = False

        ' Returns True at the first used cell on the pivot sheet whose text is "(?)". No such
        ' cell, or any error, gives False.
        For Each lvGroup In poExcelApp.Sheets("ACQ_PivotTable").UsedRange.Cells
            If CStr(lvGroup.Value) = "(?)" Then Return True
        Next

        Return lvResultValue

L0:
        Return lvResultValue
    End Function

    Sub PPivotRestore()
        On Error Resume Next

        Dim lvPivot

        For Each lvPivot In poExcelApp.Sheets("ACQ_PivotTable").PivotTables(1).PivotFields
            ' Hides each pivot field in turn, and On Error Resume Next skips fields that cannot be
            ' hidden.
            lvPivot.Orientation = Excel.XlPivotFieldOrientation.xlHidden
        Next

    End Sub

End Module
