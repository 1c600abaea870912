' Stand-in for Excel's Worksheet, over a ClosedXML worksheet.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Public Class Worksheet
        Private ReadOnly moBook As Workbook
        Friend ReadOnly moXl As IXLWorksheet
        Private moActiveCell As Range
        Private moSelection As Object

        Friend Sub New(loBook As Workbook, loXl As IXLWorksheet)
            moBook = loBook
            moXl = loXl
            PageSetup = New PageSetup(loXl)
            Tab = New SheetTab(loXl)
            Hyperlinks = New Hyperlinks(Me)
        End Sub
        Public ReadOnly Property Application As Application
            Get
                Return moBook.Application
            End Get
        End Property
        Public ReadOnly Property Parent As Workbook
            Get
                Return moBook
            End Get
        End Property
        Public Property Name As String
            Get
                Return moXl.Name
            End Get
            Set(value As String)
                moXl.Name = value
            End Set
        End Property
        Public ReadOnly Property Index As Integer
            Get
                Return moBook.moSheets.moList.IndexOf(Me) + 1
            End Get
        End Property
        ''' <summary>A chart sheet (Sheets.Add with Type:=xlChart) is an empty sheet of that type here.</summary>
        Public Property Type As XlSheetType = XlSheetType.xlWorksheet
        ''' <summary>-1 visible, 0 hidden, 2 very hidden, as Excel's XlSheetVisibility.</summary>
        Public Property Visible As Object
            Get
                Return If(moXl.Visibility = XLWorksheetVisibility.Visible, -1, If(moXl.Visibility = XLWorksheetVisibility.Hidden, 0, 2))
            End Get
            Set(value As Object)
                Dim liValue As Integer = CInt(value)
                moXl.Visibility = If(liValue = -1 Or liValue = 1, XLWorksheetVisibility.Visible, If(liValue = 0, XLWorksheetVisibility.Hidden, XLWorksheetVisibility.VeryHidden))
            End Set
        End Property

        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim loFirst As Range = If(TypeOf Cell1 Is Range, CType(Cell1, Range), Parse(CStr(Cell1)))
                If Cell2 Is Nothing Then Return loFirst
                Dim loLast As Range = If(TypeOf Cell2 Is Range, CType(Cell2, Range), Parse(CStr(Cell2)))
                Return New Range(Me, Math.Min(loFirst.R1, loLast.R1), Math.Min(loFirst.C1, loLast.C1), Math.Max(loFirst.R2, loLast.R2), Math.Max(loFirst.C2, loLast.C2))
            End Get
        End Property

        Friend Function Parse(lsAddress As String) As Range
            lsAddress = lsAddress.Trim()
            Dim liBang As Integer = lsAddress.LastIndexOf("!"c)
            If liBang > 0 Then
                Dim lsSheet As String = lsAddress.Substring(0, liBang).Trim("'"c)
                If lsSheet.Contains("]") Then lsSheet = lsSheet.Substring(lsSheet.IndexOf("]"c) + 1)
                Return moBook.Sheets.Item(lsSheet).Parse(lsAddress.Substring(liBang + 1))
            End If
            Dim loAreas As New List(Of Range)
            For Each lsPart In lsAddress.Split(","c)
                loAreas.Add(ParseArea(lsPart.Trim()))
            Next
            If loAreas.Count = 1 Then Return loAreas(0)
            Return New Range(loAreas)
        End Function

        Private Function ParseArea(lsArea As String) As Range
            Dim loMatch = Text.RegularExpressions.Regex.Match(lsArea.Replace("$", ""), "^([A-Za-z]{0,3})(\d*)(?::([A-Za-z]{0,3})(\d*))?$")
            If Not loMatch.Success OrElse (loMatch.Groups(1).Value = "" And loMatch.Groups(2).Value = "") Then
                Dim loName As IXLDefinedName = Nothing
                If Not moXl.DefinedNames.TryGetValue(lsArea, loName) AndAlso Not moBook.moXl.DefinedNames.TryGetValue(lsArea, loName) Then
                    ' Excel raises this failure as COM error 1004; here it is an
                    ' ArgumentException, so code that checks Err.Number sees another number.
                    Throw New ArgumentException("Method 'Range' of object '_Worksheet' failed")
                End If
                Dim loXlRange = loName.Ranges.First()
                Dim loSheet = moBook.moSheets.moList.First(Function(s) s.moXl Is loXlRange.Worksheet)
                Return New Range(loSheet, loXlRange.FirstRow().RowNumber(), loXlRange.FirstColumn().ColumnNumber(), loXlRange.LastRow().RowNumber(), loXlRange.LastColumn().ColumnNumber())
            End If
            Dim lsCol1 = loMatch.Groups(1).Value, lsRow1 = loMatch.Groups(2).Value
            Dim lsCol2 = If(loMatch.Groups(3).Success, loMatch.Groups(3).Value, lsCol1)
            Dim lsRow2 = If(loMatch.Groups(4).Success, loMatch.Groups(4).Value, lsRow1)
            Dim liR1 = If(lsRow1 = "", 1, CInt(lsRow1)), liR2 = If(lsRow2 = "", XLHelper.MaxRowNumber, CInt(lsRow2))
            Dim liC1 = If(lsCol1 = "", 1, XLHelper.GetColumnNumberFromLetter(lsCol1)), liC2 = If(lsCol2 = "", XLHelper.MaxColumnNumber, XLHelper.GetColumnNumberFromLetter(lsCol2))
            Return New Range(Me, Math.Min(liR1, liR2), Math.Min(liC1, liC2), Math.Max(liR1, liR2), Math.Max(liC1, liC2))
        End Function

        Public Property Cells(Optional RowIndex As Object = Nothing, Optional ColumnIndex As Object = Nothing) As Object
            Get
                Dim loAll As New Range(Me, 1, 1, XLHelper.MaxRowNumber, XLHelper.MaxColumnNumber)
                If RowIndex Is Nothing Then Return loAll
                Return loAll.Cell(RowIndex, ColumnIndex)
            End Get
            Set(value As Object)
                CType(Cells(RowIndex, ColumnIndex), Range).Value() = value
            End Set
        End Property
        Public ReadOnly Property Rows(Optional RowIndex As Object = Nothing) As Range
            Get
                If RowIndex Is Nothing Then Return CType(Cells(), Range)
                ' Excel's Rows also takes a string such as "2:5"; here any string goes through
                ' CInt, so only a single row number works.
                Return New Range(Me, CInt(RowIndex), 1, CInt(RowIndex), XLHelper.MaxColumnNumber)
            End Get
        End Property
        Public ReadOnly Property Columns(Optional ColumnIndex As Object = Nothing) As Range
            Get
                If ColumnIndex Is Nothing Then Return CType(Cells(), Range)
                If TypeOf ColumnIndex Is String AndAlso CStr(ColumnIndex).Contains(":") Then Return Parse(CStr(ColumnIndex))
                Dim liCol As Integer = If(TypeOf ColumnIndex Is String, XLHelper.GetColumnNumberFromLetter(CStr(ColumnIndex)), CInt(ColumnIndex))
                Return New Range(Me, 1, liCol, XLHelper.MaxRowNumber, liCol)
            End Get
        End Property
        ''' <summary>From A1 to the last used cell; A1 alone on an empty sheet.</summary>
        Public ReadOnly Property UsedRange As Range
            Get
                Dim loUsed = moXl.RangeUsed(XLCellsUsedOptions.AllContents)
                If loUsed Is Nothing Then Return New Range(Me, 1, 1, 1, 1)
                Return New Range(Me, loUsed.FirstRow().RowNumber(), loUsed.FirstColumn().ColumnNumber(), loUsed.LastRow().RowNumber(), loUsed.LastColumn().ColumnNumber())
            End Get
        End Property
        Public ReadOnly Property ActiveCell As Range
            Get
                If moActiveCell Is Nothing Then moActiveCell = New Range(Me, 1, 1, 1, 1)
                Return moActiveCell
            End Get
        End Property
        Public ReadOnly Property Selection As Object
            Get
                Return If(moSelection, ActiveCell)
            End Get
        End Property
        Friend Sub SelectRange(loRange As Range)
            moSelection = loRange
            moActiveCell = loRange.Cell(1, 1)
        End Sub

        Public Sub Activate()
            moBook.Activate()
            moBook.moActiveSheet = Me
            If Not moBook.moSelected.Contains(Me) Then moBook.moSelected.Clear() : moBook.moSelected.Add(Me)
            Application.RaiseSheetActivate(Me)
        End Sub
        ''' <summary>Replace:=False adds the sheet to the selected sheets (as Ctrl+click on its tab); otherwise it becomes the one selected sheet.</summary>
        Public Sub [Select](Optional Replace As Object = Nothing)
            If Replace IsNot Nothing AndAlso Not CBool(Replace) Then
                If Not moBook.moSelected.Contains(Me) Then moBook.moSelected.Add(Me)
                Return
            End If
            moBook.moSelected.Clear()
            Activate()
        End Sub
        Friend Sub SelectObject(loObject As Object)
            moSelection = loObject
        End Sub
        Public ReadOnly Property Tab As SheetTab
        Public ReadOnly Property Buttons As New Buttons(Me)
        Public ReadOnly Property Hyperlinks As Hyperlinks
        Public ReadOnly Property PivotTables As New PivotTables()
        Public Sub Calculate()
            ' Excel recalculates the sheet's formulas here; this stub computes nothing and only
            ' raises SheetCalculate.
            Application.RaiseSheetCalculate(Me)
        End Sub
        Public ReadOnly Property PageSetup As PageSetup
        Public ReadOnly Property Names As Names
            Get
                Return New Names(moBook, Me)
            End Get
        End Property
        ''' <summary>Query tables and tables on the sheet.</summary>
        Public ReadOnly Property QueryTables As New QueryTables()
        Public ReadOnly Property ListObjects As New ListObjects()

        ''' <summary>Copies the sheet into a new workbook, which becomes the active one, as Excel's Copy with no argument.</summary>
        Public Sub Copy(Optional Before As Object = Nothing, Optional After As Object = Nothing)
            ' Before and After are ignored: with either one, Excel copies the sheet into the same
            ' workbook beside that sheet, but here the copy always goes to a new workbook.
            Dim loBook As Workbook = CType(Application.Books.Add(), Workbook)
            Dim loEmpty As Worksheet = CType(loBook.Sheets.Item(1), Worksheet)
            Dim loCopy As New Worksheet(loBook, moXl.CopyTo(loBook.moXl, Name))
            loBook.moSheets.moList.Add(loCopy)
            loEmpty.Delete()
            loCopy.Activate()
        End Sub

        ''' <summary>Excel renders the PDF; this plain export writes the used cells' text, one row a line.</summary>
        Public Sub ExportAsFixedFormat(Type As Object, Optional Filename As Object = Nothing, Optional Quality As Object = Nothing, Optional IncludeDocProperties As Object = Nothing,
                                       Optional IgnorePrintAreas As Object = Nothing, Optional From As Object = Nothing, Optional [To] As Object = Nothing,
                                       Optional OpenAfterPublish As Object = Nothing, Optional FixedFormatExtClassPtr As Object = Nothing)
            ' Type, Quality, From, To and OpenAfterPublish are ignored, so an XPS type still goes
            ' to the PDF writer, no page range applies and nothing is opened afterwards, unlike
            ' Excel.
            PlainExport.WritePdf(CStr(Filename), {Me}, IgnorePrintAreas)
        End Sub

        ''' <summary>Pastes the clipboard's text at the active cell: HTML tables as cells, other text by lines and tabs.</summary>
        Public Sub Paste(Optional Destination As Object = Nothing, Optional Link As Object = Nothing)
            ' Link is ignored, where Excel pastes a link to the source when it is True.
            Dim lsText = Windows.Forms.Clipboard.GetText()
            Dim loRows As List(Of Object())
            If lsText.IndexOf("<table", StringComparison.OrdinalIgnoreCase) >= 0 Then
                loRows = HtmlTables.Rows(lsText, "")
            Else
                loRows = lsText.Replace(vbCrLf, vbLf).TrimEnd(ControlChars.Lf).Split(ControlChars.Lf).Select(Function(l) l.Split(ControlChars.Tab).Cast(Of Object)().ToArray()).ToList()
            End If
            Dim loTarget As Range = If(TypeOf Destination Is Range, CType(Destination, Range), ActiveCell)
            For liRow = 0 To loRows.Count - 1
                For liCol = 0 To loRows(liRow).Length - 1
                    Excel.Range.SetCell(moXl.Cell(loTarget.R1 + liRow, loTarget.C1 + liCol), loRows(liRow)(liCol))
                Next
            Next
        End Sub

        Friend Function TextLines(Optional lbPrintArea As Boolean = False) As List(Of String)
            Dim loLines As New List(Of String)
            Dim loUsed = If(lbPrintArea AndAlso moXl.PageSetup.PrintAreas.Any(), moXl.PageSetup.PrintAreas.First(), moXl.RangeUsed())
            If loUsed Is Nothing Then Return loLines
            For Each loRow In loUsed.Rows()
                loLines.Add(String.Join(vbTab, loRow.Cells().Select(Function(c) c.GetFormattedString())))
            Next
            Return loLines
        End Function

        Public Sub Delete()
            ' Excel asks for confirmation while DisplayAlerts is on and refuses to delete the last
            ' visible sheet; this stub deletes at once with neither.
            moBook.moSheets.Removed(Me)
            moXl.Delete()
        End Sub
    End Class

    ''' <summary>A sheet's tab: only its colour (Excel's BGR number), kept in the sheet so that the workbook saves it.</summary>
    Public Class SheetTab
        Private ReadOnly moXl As IXLWorksheet
        Friend Sub New(loXl As IXLWorksheet)
            moXl = loXl
        End Sub
        Public Property Color As Object
            Get
                If Not moXl.TabColor.HasValue Then Return False
                Dim loColor = moXl.TabColor.Color
                Return CInt(loColor.R) + CInt(loColor.G) * 256 + CInt(loColor.B) * 65536
            End Get
            Set(value As Object)
                Dim liColor = CInt(value)
                moXl.TabColor = XLColor.FromArgb(liColor And 255, (liColor >> 8) And 255, (liColor >> 16) And 255)
            End Set
        End Property
    End Class

    ''' <summary>The form buttons on a sheet. Click does what the user's click does: it runs the macro that OnAction names.</summary>
    Public Class Buttons
        Inherits SheetObjects
        Private ReadOnly moSheet As Worksheet
        Friend Sub New(loSheet As Worksheet)
            moSheet = loSheet
        End Sub
        Public Function Add(Left As Object, Top As Object, Width As Object, Height As Object) As Button
            ' Left, Top, Width and Height are ignored, where Excel places and sizes the button by
            ' them.
            Dim loButton As New Button(moSheet)
            moList.Add(loButton)
            Return loButton
        End Function
    End Class

    Public Class Button
        Private ReadOnly moSheet As Worksheet
        Friend Sub New(loSheet As Worksheet)
            moSheet = loSheet
        End Sub
        Public Property OnAction As String = ""
        Public Property Text As String = ""
        ''' <summary>The caption's characters; here the whole caption, so Characters.Text is the button's text.</summary>
        Public ReadOnly Property Characters(Optional Start As Object = Nothing, Optional Length As Object = Nothing) As Button
            Get
                Return Me
            End Get
        End Property
        Public Sub [Select]()
            moSheet.SelectObject(Me)
        End Sub
        Public Sub Click()
            moSheet.Application.Run(OnAction)
        End Sub
    End Class

    ''' <summary>A sheet's hyperlinks. Follow does what the user's click does: Excel raises SheetFollowHyperlink with the link.</summary>
    Public Class Hyperlinks
        Inherits SheetObjects
        ''' <summary>The links that the sheet was saved with.</summary>
        Friend Sub New(loSheet As Worksheet)
            For Each loXlLink In loSheet.moXl.Hyperlinks
                moList.Add(New Hyperlink With {.Range = loSheet.Range(loXlLink.Cell.Address.ToStringRelative()), .Address = If(loXlLink.IsExternal, loXlLink.ExternalAddress.ToString(), ""), .SubAddress = If(loXlLink.InternalAddress, "")})
            Next
        End Sub
        ''' <summary>The link is kept on its cell too, so that the workbook saves it.</summary>
        Public Function Add(Anchor As Object, Address As String, Optional SubAddress As Object = Nothing, Optional ScreenTip As Object = Nothing, Optional TextToDisplay As Object = Nothing) As Hyperlink
            Dim loLink As New Hyperlink With {.Range = CType(Anchor, Range), .Address = Address, .SubAddress = CStr(If(SubAddress, ""))}
            loLink.Range.Value() = If(TextToDisplay, Address & loLink.SubAddress)
            loLink.Range.moSheet.moXl.Cell(loLink.Range.R1, loLink.Range.C1).SetHyperlink(If(Address = "", New XLHyperlink(loLink.SubAddress), New XLHyperlink(New Uri(Address, UriKind.RelativeOrAbsolute))))
            moList.Add(loLink)
            Return loLink
        End Function
    End Class

    Public Class Hyperlink
        Public Property Range As Range
        Public Property Address As String
        Public Property SubAddress As String
        Public Sub Follow(Optional NewWindow As Object = Nothing, Optional AddHistory As Object = Nothing, Optional ExtraInfo As Object = Nothing, Optional Method As Object = Nothing, Optional HeaderInfo As Object = Nothing)
            ' The arguments are ignored and nothing is opened: Excel goes to Address or
            ' SubAddress, while this stub only raises the event.
            Range.moSheet.Application.RaiseSheetFollowHyperlink(Range.moSheet, Me)
        End Sub
    End Class
End Namespace
