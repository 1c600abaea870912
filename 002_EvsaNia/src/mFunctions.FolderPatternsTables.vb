Partial Module mFunctions

    Public Function FGetHtmlTableIE2(ByVal lsUrl As String, Optional liTableNo As Integer = 1, Optional liRowNo As Integer = 0, Optional liColNo As Integer = 0)
        'retrieve texnical informations about a table in a html page
        'parameters: url, tableNum, rowNum,colNum
        'in rows is the list of tables
        'for every table, info on number of rows
        'for every row, info on number of columns
        'returns a string with number of tables and rows
        Dim lo As Object

        Dim laList(20, 10) As Object

        On Error GoTo L0

        '//Internet Explorer
        lo = CreateObject("InternetExplorer.Application")
        lo.Visible = 0

        '//Go to webpage
        lo.navigate(lsUrl)

        ' Busy-wait until the browser reports ReadyState 4 (complete), so the document is fully
        ' loaded before it is read.
        While (lo.Busy Or lo.ReadyState <> 4)
        End While

        '//Get entire document
        Dim lodoc As Object = lo.Document

        Dim larows As Object
        Dim lacols As Object

        Dim aival As Long = 0
        Dim aivalr As Long
        Dim aivalc As Long

        Dim ltable As Object
        Dim ltr As Object
        Dim ltd As Object

        '//Get elements by html tags
        Dim latables = lodoc.getElementsByTagName("Table")

        For Each ltable In latables
            Dim line As Boolean = True
            aivalr = 0
            larows = ltable.getElementsByTagName("TR") 'with linebreak
            For Each ltr In larows
                Dim cell As Boolean = True
                aivalc = 0
                lacols = ltr.getElementsByTagName("TD")
                For Each ltd In lacols
                    aivalc = aivalc + 1
                Next
                aivalr = aivalr + 1
            Next

            aival = aival + 1
        Next

        ' t counts every table, but r and c are reset per table and per row, so they hold the row
        ' count of the last table and the cell count of that table's last row.
        FGetHtmlTableIE2 =
            "t=" & CStr(aival) & ", " &
            "r=" & CStr(aivalr) & ", " &
            "c=" & CStr(aivalc)

        GoTo L1

L0:
        FGetHtmlTableIE2 = "#0:" & Err.Description

L1:
        ''ripuliamo la memoria
        If Not IsNothing(lo) Then lo.Quit
        lo = Nothing
        lodoc = Nothing
        latables = Nothing
        larows = Nothing
        lacols = Nothing
        ltable = Nothing
        ltr = Nothing
        ltd = Nothing

    End Function


    Public Function FGetDataFso(ByVal lsPath As String, Optional lsMatch As String = "")
        'ripetitive dir operations
        On Error GoTo L0

        lsPath = FCorrectTextVariable(lsPath)

        If (lsPath = "") Then
            ' An empty path falls back to the folder of the workbook that holds the calling cell.
            lsPath = poExcelApp.Caller.parent.parent.Path
        End If

        Dim lsFso As Object = CreateObject("Scripting.FileSystemObject")
        Dim lsFolder As Object = lsFso.getfolder(lsPath)
        Dim lsList As Object = lsFolder.SubFolders
        Dim lsFiles As Object = lsFolder.Files
        Dim lsFileList As Object
        Dim lsItem As Object
        Dim lsitemfile As String
        Dim lnOutVal As Object
        Dim lnj As Long
        Dim lnik As Long = 0
        Dim lnjk As Long = 0

        Dim lnarows As Long
        Dim lnacols As Long
        Dim lnendRow As Long
        Dim lnCount As Long

        'linea
        ReDim lnOutVal(lsFiles.Count + lsList.Count, 6)
        lnOutVal(0, 0) = "Filename"
        lnOutVal(0, 1) = "Created"
        lnOutVal(0, 2) = "LastAccessed"
        lnOutVal(0, 3) = "LastModified"
        lnOutVal(0, 4) = "Type"
        lnOutVal(0, 5) = "Attr"
        lnOutVal(0, 6) = "Size"

        For Each lsItem In lsList
            lsitemfile = lsItem.Name
            ' The "Folder: " prefix contains ":", so with an empty lsMatch every subfolder is
            ' kept. A non-empty lsMatch is a case-insensitive substring test, not a pattern.
            If InStrRev("Folder: " & lsitemfile, IIf(lsMatch = "", ":", lsMatch), , vbTextCompare) > 0 Then
                lnik = lnik + 1
                If Len(lsitemfile) > 0 Then
                    lnOutVal(lnik, 0) = "Folder: " & lsitemfile
                    lnOutVal(lnik, 1) = lsItem.DateCreated
                    lnOutVal(lnik, 2) = lsItem.DateLastAccessed
                    lnOutVal(lnik, 3) = lsItem.DateLastModified
                    lnOutVal(lnik, 4) = lsItem.Type    'solo in folder
                    lnOutVal(lnik, 5) = lsItem.Attributes
                    ' If reading Size raises an error, L1 writes "." into this cell and Resume
                    ' Next continues at the following line, which restores the L0 handler.
                    On Error GoTo L1
                    lnOutVal(lnik, 6) = lsItem.Size
                    On Error GoTo L0
                End If
            Else
                lnjk = lnjk + 1
            End If
        Next
        For Each lsItem In lsFiles
            lsitemfile = lsItem.Name
            ' With an empty lsMatch only names containing "." are kept. Skipped items are counted
            ' in lnjk so the output can be shrunk later.
            If InStrRev(lsitemfile, IIf(lsMatch = "", ".", lsMatch), , vbTextCompare) > 0 Then
                lnik = lnik + 1
                If Len(lsitemfile) > 0 Then
                    lnOutVal(lnik, 0) = lsitemfile
                    lnOutVal(lnik, 1) = lsItem.DateCreated
                    lnOutVal(lnik, 2) = lsItem.DateLastAccessed
                    lnOutVal(lnik, 3) = lsItem.DateLastModified
                    lnOutVal(lnik, 4) = lsItem.Type
                    lnOutVal(lnik, 5) = lsItem.Attributes
                    lnOutVal(lnik, 6) = lsItem.Size
                End If
            Else
                lnjk = lnjk + 1
            End If
        Next

        ' Drops the lnjk unused rows at the end. Example: 3 folders, 5 files and 2 skipped give 9
        ' rows before and 7 rows (0..6) after.
        ReDim lsFileList(UBound(lnOutVal, 1) - lnjk, UBound(lnOutVal, 2))

        For lnarows = LBound(lsFileList, 1) To UBound(lsFileList, 1)
            For lnendRow = LBound(lsFileList, 2) To UBound(lsFileList, 2)
                lsFileList(lnarows, lnendRow) = lnOutVal(lnarows, lnendRow)
            Next
        Next

        FGetDataFso = lsFileList
        GoTo L2

L0:
        FGetDataFso = "0:" & Err.Description
        GoTo L2


L1:
        lnOutVal(lnik, 6) = "."
        Resume Next

L2:
        lsFso = Nothing
        lsFolder = Nothing
        lsList = Nothing
        lsFiles = Nothing

    End Function


    Public Function FRegexpPatternsToMatch(ByVal lsText As String, ByVal lsPatternsList As String, ByVal lsPatternToReplaceAfter As String)
        'cerca piu pattern in una lista di pattern
        'cerca piu pattern in una lista di pattern
        'lsPatternsList should be formatted as "oct|ave|foot"
        Dim lsRegExpMatch As Object
        Dim lsListOut() As Object = {}
        Dim lnk As Long = -1

        On Error GoTo L0

        'separa gli elementi trovati
        lsRegExpMatch = System.Text.RegularExpressions.Regex.Matches(lsText, lsPatternsList)

        For Each r As Object In lsRegExpMatch
            lnk = lnk + 1
            ReDim Preserve lsListOut(lnk)
            lsListOut(lnk) = r.value
            ' Each match is passed through FRegexpPatternsToReplace only when the replace list has
            ' non-space text.
            If lsListOut(lnk) <> "" And Replace(lsPatternToReplaceAfter, " ", "") <> "" Then
                lsListOut(lnk) = FRegexpPatternsToReplace(lsListOut(lnk), lsPatternToReplaceAfter)
            End If
        Next

        Dim lbDone As Boolean = True
        ' The matches are returned as a single column (n rows by 1), which suits a vertical spill
        ' in the sheet.
        Dim laOut(UBound(lsListOut), 0) As Object
        For lnk = LBound(lsListOut) To UBound(lsListOut)
            laOut(lnk, 0) = lsListOut(lnk)
        Next
        FRegexpPatternsToMatch = laOut
        Exit Function

L0:
        FRegexpPatternsToMatch = "#0:" & Err.Description
        Exit Function

    End Function

    Public Function FRegexpPatternsToReplace(ByVal lsText As String, ByVal lsPatternsList As String)
        'cerca un pattern e sostituisce il/i match
        'lsPatternsList should be formatted as "oct|ave|foot"
        'To sustitute one, write: "oct:ave" 
        'To sustitute many, write: "oct:ave oct:ave"
        'Case accepted from old-regexp:
        'start     = "^"
        'end       = "$"
        'oneOfChar = "[oneOfChar]"

        Dim lsListIn() As Object = {}
        Dim lsValToFind As String
        Dim lsValToReplace As String = ""
        Dim lsValReplacement As String = ""
        Dim lnPatternPos As Short = 0

        On Error GoTo L0

        ' Items are separated by spaces, so a pattern cannot contain a literal space.
        lsListIn = Split(lsPatternsList, " ")
        For Each lsValToFind In lsListIn
            ' Each item has the form find(:)replacement. A literal "[afrt]", matched
            ' case-insensitively, is turned into the same separator.
            lsValToFind = Replace(lsValToFind, "[afrt]", "(:)", , , vbTextCompare)
            lnPatternPos = InStr(1, lsValToFind, "(:)", vbBinaryCompare)
            If lnPatternPos > 0 Then
                ' Splits at the first "(:)". For example, "oct(:)ave" replaces oct with ave. With
                ' no separator, the matches are deleted.
                lsValToReplace = Left(lsValToFind, lnPatternPos - 1)
                lsValReplacement = Mid(lsValToFind, lnPatternPos + 3)
            Else
                lsValToReplace = lsValToFind
                lsValReplacement = ""
            End If

            lsText = System.Text.RegularExpressions.Regex.Replace(lsText, lsValToReplace, lsValReplacement)
            ' After each replace, literal "\s" and "\n" left in the text become a space and a line
            ' feed. This is the only way to produce a space through this spec.
            lsText = Replace(lsText, "\s", " ", , , vbTextCompare)
            lsText = Replace(lsText, "\n", vbLf, , , vbTextCompare)

        Next

        FRegexpPatternsToReplace = lsText
        Exit Function

L0:
        ' Error 5 (invalid argument) is reported as "#NULL" rather than as an error text.
        If Err.Number = 5 Then
            FRegexpPatternsToReplace = "#NULL"
        Else
            FRegexpPatternsToReplace = "#0:" & Err.Description & " (" & Err.Number & ")"
        End If
        Exit Function

    End Function

    Public Function FTranspose(ByVal laArrayIn)
        'return a transposed array (from horizontal to vertical or from vertical to horizontal)
        Dim laArrayOut(0, 0)
        Dim i, j As Long

        On Error GoTo L0

        ' The output is zero-based with the bounds swapped. A 1-based range value of 1..2 by 1..3
        ' gives 0..2 by 0..1.
        ReDim laArrayOut(UBound(laArrayIn, 2) - LBound(laArrayIn, 2), UBound(laArrayIn, 1) - LBound(laArrayIn, 1))
        For i = LBound(laArrayIn, 1) To UBound(laArrayIn, 1)
            For j = LBound(laArrayIn, 2) To UBound(laArrayIn, 2)
                laArrayOut(j - LBound(laArrayIn, 2), i - LBound(laArrayIn, 1)) = laArrayIn(i, j)
            Next
        Next

        FTranspose = laArrayOut

        Exit Function

L0:
        FTranspose = "#0:" & Err.Description
        Exit Function

    End Function

    Public Function FUnpivot(ByVal rngTableRange As Object, Optional intFixedColumns As Integer = 1)
        ' https://it.wikipedia.org/wiki/Tabella_pivot
        's/quella sottostante/quella da trasformare.
        ' Conditions:
        ' - the 1.header row of the table must contains column names
        ' - one of the first columns should has different values for every record (should contains primary key)
        '      Columns before key column are cosidered formatting or categorizing columns; 
        '      columns after key column are considered dynamic fields

        Dim lsarrayin As Object
        Dim lsarrayout As Object
        Dim lntotrows, lnablocks, lnaNewRows, lnaNewCols As Long
        Dim lncol, lnrow, lnj As Long
        Dim laVal As Object

        On Error GoTo L0
        lsarrayin = rngTableRange.Value

        '#### Start: check input table
        'check dimensions
        On Error GoTo L3
        lntotrows = UBound(lsarrayin, 1)
        lnablocks = UBound(lsarrayin, 2)
        ' Each data row yields one row per non-fixed column, plus a header. For example, 4 rows
        ' and 5 columns with 2 fixed give 3*3+1 = 10 rows and 4 columns.
        lnaNewRows = (lntotrows - 1) * (lnablocks - intFixedColumns) + 1
        lnaNewCols = (intFixedColumns + 2)

        lnj = 1

        'if table doesn't contain columns or rows
        If lntotrows < 1 Or lnablocks < 1 Or intFixedColumns < 0 Or intFixedColumns >= lnablocks Then
            FUnpivot = "#"
            Exit Function
        End If

        'end "check input table"
        '### Start: fill in output table
        ReDim lsarrayout(lnaNewRows - 1, lnaNewCols - 1)

        'first fill title_row
        For lncol = 1 To intFixedColumns
            lsarrayout(0, lncol - 1) = lsarrayin(1, lncol)
        Next
        'per il titolo della colonna trasformata dei pivot nella tabella nuova
        lsarrayout(0, lncol - 1) = "Col_ID"
        ' After the loop lncol is intFixedColumns + 1, so Col_ID goes at index intFixedColumns and
        ' Value at the next index.
        lsarrayout(0, lncol + 1 - 1) = "Value"

        'then fill other rows
        For i As Long = 1 To lnablocks - intFixedColumns
            For lnrow = 1 To lntotrows - 1
                For lncol = 1 To intFixedColumns
                    laVal = lsarrayin(1 + lnrow, lncol)
                    If Len(laVal) > 0 Then
                        lsarrayout(lnj + 1 - 1, lncol - 1) = laVal
                    Else
                        lsarrayout(lnj + 1 - 1, lncol - 1) = "#null"
                    End If
                Next
                lsarrayout(1 + lnj - 1, lnaNewCols - 1 - 1) = lsarrayin(1, intFixedColumns + i)
                laVal = lsarrayin(1 + lnrow, intFixedColumns + i)
                If Len(laVal) > 0 Then
                    lsarrayout(1 + lnj - 1, lnaNewCols - 1) = laVal
                Else
                    lsarrayout(1 + lnj - 1, lnaNewCols - 1) = "#null"
                End If
                lnj = lnj + 1
            Next
        Next
        '### Start: output
        FUnpivot = lsarrayout

        Exit Function

L0:
        Dim lbError As Boolean

        lbError = True
        ' If .Value fails, the argument is used as the array itself and execution resumes. An
        ' input that is not an array then fails at UBound and returns "#FUP:".
        lsarrayin = rngTableRange
        Resume Next

L3:
        FUnpivot = "#FUP:" & Err.Description
        Exit Function

    End Function

End Module
