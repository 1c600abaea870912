''' <summary>
''' Serves Word-related script commands and reads content out of Word documents. PWordCommands
''' mirrors the Outlook dispatcher: it shows a usage box for INFO and passes SEND to
''' mOutlook.PSendMailOutlook. FGetWordText and FGetWordTable open a document through GetObject and
''' return either its plain text, taken from the WordOpenXML, or the cells of one table. Afterwards
''' they quit Word if its application is not visible. Both return text starting with "#" instead of
''' content when something fails.
''' </summary>
Module mWord
    ''' <summary>
    ''' pWord.Info
    ''' </summary>
    ''' <remarks>Show information about how to use pWord's commands.</remarks>
    Sub PInfo()
        psEN = "Selbeza.Word library offers (object|command|parameters):{{/}}" + _
            "{{/}}1. ={{/}}2. (...)" + _
            "{{/}}{{/}}Would you like to get more help from internet site?"
        psPL = "Biblioteka Selbeza.Word oferuje (obiekt|komenda|parametry):{{/}}" + _
            "{{/}}1. ={{/}}2. (...)" + _
            "{{/}}{{/}}Czy potrzebujesz więcej informacji ze strony internetowej?"
        Dim liAnswer As Integer
        liAnswer = MsgBox(FMB(), MsgBoxStyle.Information + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo, _
            psApplSelbezaName)
        ' Only a Yes opens the help page.
        If liAnswer = vbYes Then PGoToUrl("http://help.example/scripting", "")
    End Sub 'PInfo
    ''' <param name="lsObject">Can be something like "[Mail body]"</param>
    ''' <param name="lsParameters">Can be something like "To=...; Title=...; Attachment=..."</param>
    Sub PWordCommands(PustyArgument As String, lsObject As String, lsCommand As String, lsParameters As String)
        ' Any runtime error is reported in psErrorText as a description prefixed with #0:.
        On Error GoTo L0
        If UCase(lsObject) = "INFO" Or UCase(lsCommand) = "INFO" Or
                UCase(lsParameters) = "INFO" Then
            PInfo()
            psEN = psInfoAboutStoppingScriptEn : psPL = psInfoAboutStoppingScriptPl
            psInfoText = FMB()
            psErrorText = "OK"
            Exit Sub
        ElseIf UCase(lsCommand) = "SEND" Then
            mOutlook.PSendMailOutlook(lsObject, lsParameters)
        End If
        Exit Sub
L0:
        psErrorText = "#0:" & Err.Description
    End Sub 'PWordCommands
    ''' <summary>
    ''' Returns Nothing for an empty file name; otherwise it returns the joined text of every w:t
    ''' element in the document.
    ''' </summary>
    Function FGetWordText(lsWordFileName As String)
        On Error GoTo L3
        If lsWordFileName = "" Then
            Exit Function
        End If
        Dim lsStr As String = ""
        Dim lsText As String = ""
        Dim liStartPosition As Integer = 0
        Dim liEndPosition As Integer = 0
        Dim wad = GetObject(lsWordFileName)
        Dim lsWd As String = wad.wordopenxml
        ' Text runs written with xml:space="preserve" are normalised to a bare <w:t>, so a single
        ' search string finds every run.
        lsWd = Replace(lsWd, "<w:t xml:space=""preserve"">", "<w:t>")
        ' Each w:rsidRDefault attribute, which Word places on paragraphs, becomes an extra text
        ' element holding a line feed, so paragraphs come out on separate lines.
        lsWd = Replace(lsWd, "w:rsidRDefault", "<w:t>" & vbLf & "</w:t>")
        Do
            ' InStr is 1-based, and each search resumes just after the previous closing tag; when
            ' no further <w:t> is found, liStartPosition is 0 and the loop ends.
            liStartPosition = InStr(liEndPosition + 1, lsWd, "<w:t>")
            liEndPosition = InStr(liStartPosition + 1, lsWd, "</w:t>")
            If liStartPosition > 0 Then
                ' Skips the five characters of <w:t>: for <w:t>Hi</w:t> at position 1, the start
                ' is 1 and the end is 8, so Mid(lsWd, 6, 2) yields Hi.
                lsStr = Mid(lsWd, liStartPosition + 5, liEndPosition - liStartPosition - 5)
                lsText = lsText & lsStr
            Else
                Exit Do
            End If
        Loop
        ' Appending an empty string makes the result a String even for a document with no text.
        FGetWordText = lsText & ""
        ' A Word that GetObject started for the document (not shown) is ended with it; a document
        ' that the user has open in Word stays open.
        If Not wad.Application.Visible Then wad.Application.Quit(False)
        wad = Nothing
        Exit Function
L3:
        ' On error, the #0:-prefixed description is returned in place of the text.
        FGetWordText = "#0:" & Err.Description
        If Not IsNothing(wad) AndAlso Not wad.Application.Visible Then wad.Application.Quit(False)
    End Function 'FGetWordText
    ''' <summary>
    ''' Returns the whole table as a zero-based 2-D array, or a single cell when a row or column
    ''' number is given; liTableNo is Word's 1-based table index.
    ''' </summary>
    Function FGetWordTable(lsWordFileName As String, Optional liTableNo As Object = 1, Optional liRowNo As Object = 0,
            Optional liColNo As Object = 0)
        Dim laWdTable(,) As Object
        ReDim laWdTable(0, 0)
        If lsWordFileName = "" Then
            Exit Function
        End If
        On Error Resume Next
        ' Val turns a numeric string such as "2" into a number, and Resume Next keeps a conversion
        ' error from ending the call.
        liTableNo = Val(liTableNo)
        On Error GoTo L0
        Dim wad = GetObject(lsWordFileName)
        With wad
            Dim liTablesCount As Integer = wad.tables.Count
            If liTablesCount = 0 Then
                ' A document without tables returns the text #No tables instead of an array.
                FGetWordTable = "#No tables"
                If Not wad.Application.Visible Then wad.Application.Quit(False)
                Exit Function
            End If
            With .tables(liTableNo)
                Dim liRowsCount As Integer = .Rows.Count
                Dim liColsCount As Integer = .Columns.Count
                ' Word rows and columns count from 1, so the array is sized one smaller in each
                ' dimension and each cell is stored at its index minus one.
                ReDim laWdTable(liRowsCount - 1, liColsCount - 1)
                For liRowN As Long = 1 To liRowsCount
                    For liColN As Integer = 1 To liColsCount
                        ' Word cell text ends with Chr(13) & Chr(7), the end-of-cell mark, which is
                        ' removed here.
                        laWdTable(liRowN - 1, liColN - 1) =
                            Replace(.cell(liRowN, liColN).Range.Text, Chr(13) & Chr(7), "")
                    Next
                Next
            End With
        End With
        If liRowNo > 0 Or liColNo > 0 Then
            ' The row and column numbers are 1-based here too: liRowNo 2 and liColNo 3 read
            ' laWdTable(1, 2).
            FGetWordTable = laWdTable(liRowNo - 1, liColNo - 1)
        Else
            FGetWordTable = laWdTable
        End If
        ' As in FGetWordText, Word is quit without saving only when it is not visible.
        If Not wad.Application.Visible Then wad.Application.Quit(False)
        wad = Nothing
        Exit Function
L0:
        ' On error, the #0:-prefixed description is returned in place of the table data.
        FGetWordTable = "#0:" & Err.Description
        If Not IsNothing(wad) AndAlso Not wad.Application.Visible Then wad.Application.Quit(False)
    End Function 'FGetWordTable
End Module 'mWord
