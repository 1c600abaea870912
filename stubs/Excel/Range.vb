' Stand-in for Excel's Range, Font and Interior: a rectangle of cells of a ClosedXML worksheet.
Imports ClosedXML.Excel
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Excel
    Public Class Range
        Implements IEnumerable
        Friend ReadOnly moSheet As Worksheet
        Friend ReadOnly R1, C1, R2, C2 As Integer
        Private ReadOnly moAreas As List(Of Range)

        Friend Sub New(loSheet As Worksheet, liR1 As Integer, liC1 As Integer, liR2 As Integer, liC2 As Integer)
            moSheet = loSheet
            R1 = liR1 : C1 = liC1 : R2 = liR2 : C2 = liC2
            moAreas = New List(Of Range) From {Me}
        End Sub
        Friend Sub New(loAreas As List(Of Range))
            Me.New(loAreas(0).moSheet, loAreas(0).R1, loAreas(0).C1, loAreas(0).R2, loAreas(0).C2)
            moAreas = loAreas
        End Sub

        Private ReadOnly Property Xl As IXLRange
            Get
                Return moSheet.moXl.Range(R1, C1, R2, C2)
            End Get
        End Property
        Private Function XlCell(liRow As Integer, liCol As Integer) As IXLCell
            Return moSheet.moXl.Cell(liRow, liCol)
        End Function

        Public ReadOnly Property Application As Application
            Get
                Return moSheet.Application
            End Get
        End Property
        Public ReadOnly Property Worksheet As Worksheet
            Get
                Return moSheet
            End Get
        End Property
        Public ReadOnly Property Parent As Worksheet
            Get
                Return moSheet
            End Get
        End Property
        Public ReadOnly Property Row As Integer
            Get
                Return R1
            End Get
        End Property
        Public ReadOnly Property Column As Integer
            Get
                Return C1
            End Get
        End Property
        Public ReadOnly Property Count As Long
            Get
                ' Only the first area is counted, so a multi-area range counts just its first
                ' rectangle, unlike Excel, which adds up the cells of every area.
                Return CLng(R2 - R1 + 1) * (C2 - C1 + 1)
            End Get
        End Property
        Public ReadOnly Property Areas As Object
            Get
                Return moAreas
            End Get
        End Property

        ''' <summary>Cell (row, column) counted from the range's top-left cell; a single index runs along the rows.</summary>
        Default Public Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                Return Cell(RowIndex, ColumnIndex)
            End Get
            Set(value As Object)
                Cell(RowIndex, ColumnIndex).Value() = value
            End Set
        End Property
        Friend Function Cell(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Range
                Dim liRow As Integer = CInt(RowIndex), liCol As Integer
                If ColumnIndex Is Nothing Then
                    Dim liWidth As Integer = C2 - C1 + 1
                    liCol = (liRow - 1) Mod liWidth + 1
                    liRow = (liRow - 1) \ liWidth + 1
                ElseIf TypeOf ColumnIndex Is String Then
                    liCol = XLHelper.GetColumnNumberFromLetter(CStr(ColumnIndex))
                Else
                    liCol = CInt(ColumnIndex)
                End If
                Return New Range(moSheet, R1 + liRow - 1, C1 + liCol - 1, R1 + liRow - 1, C1 + liCol - 1)
        End Function
        Public Property Cells(Optional RowIndex As Object = Nothing, Optional ColumnIndex As Object = Nothing) As Object
            Get
                If RowIndex Is Nothing Then Return Me
                Return Cell(RowIndex, ColumnIndex)
            End Get
            Set(value As Object)
                Cell(RowIndex, ColumnIndex).Value() = value
            End Set
        End Property
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim loRel = moSheet.Range(Cell1, Cell2)
                Return New Range(moSheet, R1 + loRel.R1 - 1, C1 + loRel.C1 - 1, R1 + loRel.R2 - 1, C1 + loRel.C2 - 1)
            End Get
        End Property
        Public ReadOnly Property Rows(Optional RowIndex As Object = Nothing) As Range
            Get
                If RowIndex Is Nothing Then Return New RowsOrColumns(Me, True)
                Return New Range(moSheet, R1 + CInt(RowIndex) - 1, C1, R1 + CInt(RowIndex) - 1, C2)
            End Get
        End Property
        Public ReadOnly Property Columns(Optional ColumnIndex As Object = Nothing) As Range
            Get
                If ColumnIndex Is Nothing Then Return New RowsOrColumns(Me, False)
                Return New Range(moSheet, R1, C1 + CInt(ColumnIndex) - 1, R2, C1 + CInt(ColumnIndex) - 1)
            End Get
        End Property
        Public ReadOnly Property EntireRow As Range
            Get
                Return New Range(moSheet, R1, 1, R2, XLHelper.MaxColumnNumber)
            End Get
        End Property
        Public ReadOnly Property EntireColumn As Range
            Get
                Return New Range(moSheet, 1, C1, XLHelper.MaxRowNumber, C2)
            End Get
        End Property
        Public ReadOnly Property Offset(Optional RowOffset As Object = 0, Optional ColumnOffset As Object = 0) As Range
            Get
                ' No bounds check is made, so an offset past row 1 or column A gives a range with
                ' row or column numbers below 1, unlike Excel, which raises an error.
                Return New Range(moSheet, R1 + CInt(RowOffset), C1 + CInt(ColumnOffset), R2 + CInt(RowOffset), C2 + CInt(ColumnOffset))
            End Get
        End Property
        Public ReadOnly Property Resize(Optional RowSize As Object = Nothing, Optional ColumnSize As Object = Nothing) As Range
            Get
                Return New Range(moSheet, R1, C1, If(RowSize Is Nothing, R2, R1 + CInt(RowSize) - 1), If(ColumnSize Is Nothing, C2, C1 + CInt(ColumnSize) - 1))
            End Get
        End Property
        ''' <summary>The block of filled cells around the top-left cell, bounded by empty rows and columns.</summary>
        Public ReadOnly Property CurrentRegion As Range
            Get
                Dim loRegion = XlCell(R1, C1).CurrentRegion
                Return New Range(moSheet, loRegion.FirstRow().RowNumber(), loRegion.FirstColumn().ColumnNumber(), loRegion.LastRow().RowNumber(), loRegion.LastColumn().ColumnNumber())
            End Get
        End Property

        ''' <summary>
        ''' ReferenceStyle and RelativeTo are ignored and A1 style is always produced, unlike Excel,
        ''' which gives R1C1 addresses for xlR1C1.
        ''' </summary>
        Public Function Address(Optional RowAbsolute As Object = True, Optional ColumnAbsolute As Object = True, Optional ReferenceStyle As Object = 1,
                                Optional External As Object = False, Optional RelativeTo As Object = Nothing) As String
            Dim lsText As String = String.Join(",", moAreas.Select(Function(a) a.AreaAddress(CBool(RowAbsolute), CBool(ColumnAbsolute))))
            If CBool(External) Then
                Dim lsSheet As String = "[" & moSheet.Parent.Name & "]" & moSheet.Name
                If lsSheet.IndexOfAny({" "c, "-"c, "("c}) >= 0 Then lsSheet = "'" & lsSheet & "'"
                lsText = lsSheet & "!" & lsText
            End If
            Return lsText
        End Function
        Private Function AreaAddress(lbRow As Boolean, lbCol As Boolean) As String
            Dim lsR = If(lbRow, "$", ""), lsC = If(lbCol, "$", "")
            Dim lsFirst = lsC & XLHelper.GetColumnLetterFromNumber(C1) & lsR & R1
            If R1 = 1 And R2 = XLHelper.MaxRowNumber Then Return lsC & XLHelper.GetColumnLetterFromNumber(C1) & ":" & lsC & XLHelper.GetColumnLetterFromNumber(C2)
            If C1 = 1 And C2 = XLHelper.MaxColumnNumber Then Return lsR & R1 & ":" & lsR & R2
            If R1 = R2 And C1 = C2 Then Return lsFirst
            Return lsFirst & ":" & lsC & XLHelper.GetColumnLetterFromNumber(C2) & lsR & R2
        End Function

        ''' <summary>One value for a single cell; a 1-based 2-D array for a block, as Excel gives it.</summary>
        Public Property Value(Optional RangeValueDataType As Object = Nothing) As Object
            Get
                If R1 = R2 And C1 = C2 Then Return CellValue(XlCell(R1, C1))
                Dim liRows = Math.Min(R2, LastUsedRow()) - R1 + 1, liCols = Math.Min(C2, LastUsedColumn()) - C1 + 1
                Dim laValues As Array = Array.CreateInstance(GetType(Object), {R2 - R1 + 1, C2 - C1 + 1}, {1, 1})
                For liRow = 1 To liRows
                    For liCol = 1 To liCols
                        laValues.SetValue(CellValue(XlCell(R1 + liRow - 1, C1 + liCol - 1)), liRow, liCol)
                    Next
                Next
                Return laValues
            End Get
            Set(value As Object)
                If TypeOf value Is Array AndAlso CType(value, Array).Rank = 2 Then
                    Dim laValues As Array = CType(value, Array)
                    Dim liLb0 = laValues.GetLowerBound(0), liLb1 = laValues.GetLowerBound(1)
                    ' Cells outside a smaller array are left untouched here, unlike Excel, which
                    ' fills them with #N/A.
                    For liRow = 0 To Math.Min(laValues.GetLength(0), R2 - R1 + 1) - 1
                        For liCol = 0 To Math.Min(laValues.GetLength(1), C2 - C1 + 1) - 1
                            SetCell(XlCell(R1 + liRow, C1 + liCol), laValues.GetValue(liLb0 + liRow, liLb1 + liCol))
                        Next
                    Next
                ElseIf TypeOf value Is Array Then
                    Dim laValues As Array = CType(value, Array)
                    For liCol = 0 To Math.Min(laValues.Length, C2 - C1 + 1) - 1
                        For liRow = R1 To R2
                            SetCell(XlCell(liRow, C1 + liCol), laValues.GetValue(laValues.GetLowerBound(0) + liCol))
                        Next
                    Next
                Else
                    ' A whole column or row is filled only up to the last used row or column here,
                    ' unlike Excel, which writes the value into every cell.
                    For liRow = R1 To If(R2 = XLHelper.MaxRowNumber, LastUsedRow(), R2)
                        For liCol = C1 To If(C2 = XLHelper.MaxColumnNumber, LastUsedColumn(), C2)
                            SetCell(XlCell(liRow, liCol), value)
                        Next
                    Next
                    If TypeOf value Is String AndAlso CStr(value).StartsWith("=") Then Application.CallAddInFunction(Me, CStr(value))
                End If
                Application.RaiseSheetChange(moSheet, Me)
            End Set
        End Property
        Public Property Value2 As Object
            Get
                ' The same values as Value are returned, dates included, unlike Excel, whose
                ' Value2 gives dates as serial numbers.
                Return Value()
            End Get
            Set(value As Object)
                Me.Value() = value
            End Set
        End Property
        Public ReadOnly Property Text As String
            Get
                ' Only the top-left cell's formatted string is returned, with no column width
                ' taken into account, unlike Excel, which shows "####" when the column is too
                ' narrow and gives Null for a block whose cells read differently.
                Return XlCell(R1, C1).GetFormattedString()
            End Get
        End Property
        Public Property Formula As Object
            Get
                ' Only the top-left cell is read, unlike Excel, which returns an array of formulas
                ' for a block of several cells.
                Dim loCell = XlCell(R1, C1)
                If loCell.HasFormula Then Return "=" & loCell.FormulaA1
                Return If(loCell.IsEmpty(), "", loCell.GetFormattedString())
            End Get
            Set(value As Object)
                Me.Value() = value
            End Set
        End Property
        Public Property FormulaR1C1 As Object
            Get
                Dim loCell = XlCell(R1, C1)
                Return If(loCell.HasFormula, "=" & loCell.FormulaR1C1, Formula)
            End Get
            Set(value As Object)
                For Each loCell In Xl.Cells()
                    loCell.FormulaR1C1 = CStr(value).TrimStart("="c)
                Next
            End Set
        End Property
        ''' <summary>Marks the range for PasteSpecial (CutCopyMode xlCopy), as the user's copy does.</summary>
        Public Sub Copy()
            Application.Copied = Me
            Application.CutCopyMode = 1
        End Sub
        ''' <summary>Pastes the copied range from this range's first cell: xlPasteValues pastes values only, anything else formulas and values.</summary>
        Public Sub PasteSpecial(Optional Paste As Object = Nothing, Optional Operation As Object = Nothing, Optional SkipBlanks As Object = Nothing, Optional Transpose As Object = Nothing)
            ' Operation, SkipBlanks and Transpose are ignored, unlike Excel, which applies them
            ' when it pastes.
            Dim loSource = Application.Copied
            If loSource Is Nothing Then Throw New COMException("PasteSpecial method of Range class failed")
            For liRow = 0 To loSource.R2 - loSource.R1
                For liCol = 0 To loSource.C2 - loSource.C1
                    Dim loFrom = loSource.XlCell(loSource.R1 + liRow, loSource.C1 + liCol), loTo = XlCell(R1 + liRow, C1 + liCol)
                    If Paste IsNot Nothing AndAlso CInt(Paste) = XlPasteType.xlPasteValues Then SetCell(loTo, CellValue(loFrom)) Else loFrom.CopyTo(loTo)
                Next
            Next
        End Sub
        ''' <summary>There is no rendering, so column widths stay as they are.</summary>
        Public Sub AutoFit()
        End Sub

        Private Function LastUsedRow() As Integer
            Dim loUsed = moSheet.moXl.LastRowUsed(XLCellsUsedOptions.All)
            Return If(loUsed Is Nothing, R1, Math.Max(loUsed.RowNumber(), R1))
        End Function
        Private Function LastUsedColumn() As Integer
            Dim loUsed = moSheet.moXl.LastColumnUsed(XLCellsUsedOptions.All)
            Return If(loUsed Is Nothing, C1, Math.Max(loUsed.ColumnNumber(), C1))
        End Function

        Friend Shared Function CellValue(loCell As IXLCell) As Object
            Dim loValue As XLCellValue
            Try
                loValue = loCell.Value
            Catch
                loValue = loCell.CachedValue
            End Try
            Select Case loValue.Type
                Case XLDataType.Blank : Return Nothing
                Case XLDataType.Boolean : Return loValue.GetBoolean()
                Case XLDataType.Number : Return loValue.GetNumber()
                Case XLDataType.DateTime : Return loValue.GetDateTime()
                Case XLDataType.TimeSpan : Return loValue.GetTimeSpan().TotalDays
                Case XLDataType.Error : Return New ErrorWrapper(CInt(loValue.GetError()))
                Case Else : Return loValue.GetText()
            End Select
        End Function
        ''' <summary>Text that starts with "=" becomes a formula, with "'" it stays text, and a number in text becomes a number, as in Excel.</summary>
        Friend Shared Sub SetCell(loCell As IXLCell, loValue As Object)
            Dim ldNumber As Double
            If loValue Is Nothing OrElse TypeOf loValue Is DBNull Then
                loCell.Value = Blank.Value
            ElseIf TypeOf loValue Is String Then
                Dim lsText As String = CStr(loValue)
                If lsText.StartsWith("=") AndAlso lsText.Length > 1 Then
                    loCell.FormulaA1 = lsText.Substring(1)
                ElseIf lsText.StartsWith("'") Then
                    loCell.Value = lsText.Substring(1)
                ElseIf Double.TryParse(lsText, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, ldNumber) AndAlso lsText.Trim() = lsText Then
                    loCell.Value = ldNumber
                Else
                    loCell.Value = lsText
                End If
            ElseIf TypeOf loValue Is Date Then
                loCell.Value = CDate(loValue)
            ElseIf TypeOf loValue Is Boolean Then
                loCell.Value = CBool(loValue)
            ElseIf TypeOf loValue Is ErrorWrapper Then
                ' Every error value is written as #N/A here, unlike Excel, which keeps the
                ' particular error.
                loCell.Value = XLError.NoValueAvailable
            ElseIf IsNumeric(loValue) Then
                loCell.Value = CDbl(loValue)
            Else
                loCell.Value = CStr(loValue)
            End If
        End Sub

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me)
            End Get
        End Property
        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior(Me)
            End Get
        End Property
        Friend Sub Style(loAction As Action(Of IXLStyle))
            For Each loArea In moAreas
                If loArea.C1 = 1 And loArea.C2 = XLHelper.MaxColumnNumber Then
                    loAction(moSheet.moXl.Rows(loArea.R1, loArea.R2).Style)
                ElseIf loArea.R1 = 1 And loArea.R2 = XLHelper.MaxRowNumber Then
                    loAction(moSheet.moXl.Columns(loArea.C1, loArea.C2).Style)
                Else
                    loAction(loArea.Xl.Style)
                End If
            Next
        End Sub
        Friend ReadOnly Property FirstStyle As IXLStyle
            Get
                Return XlCell(R1, C1).Style
            End Get
        End Property
        Public Property NumberFormat As Object
            Get
                Return FirstStyle.NumberFormat.Format
            End Get
            Set(value As Object)
                Style(Sub(s) s.NumberFormat.Format = CStr(value))
            End Set
        End Property
        ''' <summary>-4131 left, -4108 centre, -4152 right, 1 general.</summary>
        Public Property HorizontalAlignment As Object
            Get
                Select Case FirstStyle.Alignment.Horizontal
                    Case XLAlignmentHorizontalValues.Left : Return -4131
                    Case XLAlignmentHorizontalValues.Right : Return -4152
                    Case XLAlignmentHorizontalValues.Center : Return -4108
                    Case Else : Return 1
                End Select
            End Get
            Set(value As Object)
                Dim loAlign As XLAlignmentHorizontalValues
                Select Case CInt(value)
                    Case -4131 : loAlign = XLAlignmentHorizontalValues.Left
                    Case -4152 : loAlign = XLAlignmentHorizontalValues.Right
                    Case -4108 : loAlign = XLAlignmentHorizontalValues.Center
                    Case Else : loAlign = XLAlignmentHorizontalValues.General
                End Select
                Style(Sub(s) s.Alignment.Horizontal = loAlign)
            End Set
        End Property
        Public Property WrapText As Object
            Get
                Return FirstStyle.Alignment.WrapText
            End Get
            Set(value As Object)
                Style(Sub(s) s.Alignment.WrapText = CBool(value))
            End Set
        End Property
        Public Property Hidden As Object
            Get
                If C1 = 1 And C2 = XLHelper.MaxColumnNumber Then Return moSheet.moXl.Row(R1).IsHidden
                Return moSheet.moXl.Column(C1).IsHidden
            End Get
            Set(value As Object)
                If C1 = 1 And C2 = XLHelper.MaxColumnNumber Then
                    If CBool(value) Then moSheet.moXl.Rows(R1, R2).Hide() Else moSheet.moXl.Rows(R1, R2).Unhide()
                Else
                    If CBool(value) Then moSheet.moXl.Columns(C1, C2).Hide() Else moSheet.moXl.Columns(C1, C2).Unhide()
                End If
            End Set
        End Property
        Public Property Name As Object
            Get
                Return New Names(moSheet.Parent, Nothing).Cast(Of Name)().FirstOrDefault(Function(n) n.RefersToRange.Address() = Address())
            End Get
            Set(value As Object)
                Dim lsName As String = CStr(value)
                If moSheet.Parent.moXl.DefinedNames.Contains(lsName) Then moSheet.Parent.moXl.DefinedNames.Delete(lsName)
                moSheet.Parent.moXl.DefinedNames.Add(lsName, Xl)
            End Set
        End Property

        Public Sub ClearContents()
            For Each loArea In moAreas
                For Each loCell In loArea.UsedCells()
                    loCell.Value = Blank.Value
                Next
            Next
        End Sub
        Public Sub ClearFormats()
            For Each loArea In moAreas
                For Each loCell In loArea.UsedCells()
                    loCell.Style = moSheet.Parent.moXl.Style
                Next
            Next
        End Sub
        Public Sub Clear()
            ClearContents()
            ClearFormats()
        End Sub
        Private Function UsedCells() As IEnumerable(Of IXLCell)
            Return moSheet.moXl.CellsUsed(XLCellsUsedOptions.All).Where(Function(c) c.Address.RowNumber >= R1 AndAlso c.Address.RowNumber <= R2 AndAlso c.Address.ColumnNumber >= C1 AndAlso c.Address.ColumnNumber <= C2).ToList()
        End Function

        ''' <summary>Inserts cells here, moving the others down (whole rows, or a block) or right (whole columns).</summary>
        Public Sub Insert(Optional Shift As Object = Nothing, Optional CopyOrigin As Object = Nothing)
            If C1 = 1 And C2 = XLHelper.MaxColumnNumber Then
                moSheet.moXl.Row(R1).InsertRowsAbove(R2 - R1 + 1)
            ElseIf R1 = 1 And R2 = XLHelper.MaxRowNumber Then
                moSheet.moXl.Column(C1).InsertColumnsBefore(C2 - C1 + 1)
            Else
                ' Shift is ignored, so a block always moves cells down, unlike Excel, which moves
                ' them right for xlShiftToRight.
                Xl.InsertRowsAbove(R2 - R1 + 1)
            End If
        End Sub
        ''' <summary>Deletes the cells, moving the others up (rows and blocks) or left (whole columns); the whole sheet is emptied.</summary>
        Public Sub Delete(Optional Shift As Object = Nothing)
            If C1 = 1 And C2 = XLHelper.MaxColumnNumber And R1 = 1 And R2 = XLHelper.MaxRowNumber Then
                moSheet.moXl.Clear()
            ElseIf C1 = 1 And C2 = XLHelper.MaxColumnNumber Then
                moSheet.moXl.Rows(R1, R2).Delete()
            ElseIf R1 = 1 And R2 = XLHelper.MaxRowNumber Then
                moSheet.moXl.Columns(C1, C2).Delete()
            Else
                ' Shift is ignored, so a block always moves cells up, unlike Excel, which moves
                ' them left for xlShiftToLeft.
                Xl.Delete(XLShiftDeletedCells.ShiftCellsUp)
            End If
        End Sub
        ''' <summary>
        ''' The empty body leaves formulas as they stand, unlike Excel, which recalculates the
        ''' range.
        ''' </summary>
        Public Sub Calculate()
        End Sub

        ''' <summary>Writes the recordset's rows, from its current one on, down from this cell; returns how many.</summary>
        Public Function CopyFromRecordset(Data As Object, Optional MaxRows As Object = Nothing, Optional MaxColumns As Object = Nothing) As Integer
            ' MaxRows and MaxColumns are ignored and every remaining record is written, unlike
            ' Excel, which stops at those limits.
            Dim loData = CType(Data, ADODB.Recordset)
            Dim liRow As Integer = 0
            While Not loData.EOF
                Dim laValues = loData.Current()
                For liCol = 0 To laValues.Length - 1
                    SetCell(XlCell(R1 + liRow, C1 + liCol), laValues(liCol))
                Next
                liRow += 1
                loData.MoveNext()
            End While
            Return liRow
        End Function

        ''' <summary>The pivot table whose cells hold this cell.</summary>
        Public ReadOnly Property PivotTable As PivotTable
            Get
                Dim loPivot = moSheet.PivotTables.moList.Cast(Of PivotTable)().FirstOrDefault(Function(p) p.TableRange1.Intersect(Me) IsNot Nothing)
                If loPivot Is Nothing Then Throw New COMException("Unable to get the PivotTable property of the Range class")
                Return loPivot
            End Get
        End Property

        ''' <summary>The table (ListObject) that holds this cell, if any.</summary>
        Public ReadOnly Property ListObject As ListObject
            Get
                Return moSheet.ListObjects.moList.Cast(Of ListObject)().FirstOrDefault(Function(l) l.Range.Intersect(Me) IsNot Nothing)
            End Get
        End Property

        Public Sub [Select]()
            moSheet.Activate()
            moSheet.SelectRange(Me)
        End Sub
        Public Sub Activate()
            [Select]()
        End Sub

        Friend Function Intersect(loOther As Range) As Range
            Dim liR1 = Math.Max(R1, loOther.R1), liC1 = Math.Max(C1, loOther.C1), liR2 = Math.Min(R2, loOther.R2), liC2 = Math.Min(C2, loOther.C2)
            If liR1 > liR2 Or liC1 > liC2 Then Return Nothing
            Return New Range(moSheet, liR1, liC1, liR2, liC2)
        End Function

        ''' <summary>Every cell, row by row, each as a Range.</summary>
        Public Overridable Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim loCells As New List(Of Range)
            For Each loArea In moAreas
                For liRow = loArea.R1 To loArea.R2
                    For liCol = loArea.C1 To loArea.C2
                        loCells.Add(New Range(moSheet, liRow, liCol, liRow, liCol))
                    Next
                Next
            Next
            Return loCells.GetEnumerator()
        End Function
    End Class

    ''' <summary>Range.Rows or Range.Columns: the same cells, counted and enumerated by rows or by columns.</summary>
    Public Class RowsOrColumns
        Inherits Range
        Private ReadOnly mbRows As Boolean
        Friend Sub New(loRange As Range, lbRows As Boolean)
            MyBase.New(loRange.moSheet, loRange.R1, loRange.C1, loRange.R2, loRange.C2)
            mbRows = lbRows
        End Sub
        Public Shadows ReadOnly Property Count As Long
            Get
                Return If(mbRows, R2 - R1 + 1, C2 - C1 + 1)
            End Get
        End Property
        Default Public Shadows ReadOnly Property Item(Index As Object, Optional Unused As Object = Nothing) As Range
            Get
                Return If(mbRows, MyBase.Rows(Index), MyBase.Columns(Index))
            End Get
        End Property
        Public Overrides Function GetEnumerator() As IEnumerator
            Dim loParts As New List(Of Range)
            For liIndex = 1 To CInt(Count)
                loParts.Add(Item(liIndex))
            Next
            Return loParts.GetEnumerator()
        End Function
    End Class

    Public Class Font
        Private ReadOnly moRange As Range
        Friend Sub New(loRange As Range)
            moRange = loRange
        End Sub
        Public Property Bold As Object
            Get
                Return moRange.FirstStyle.Font.Bold
            End Get
            Set(value As Object)
                moRange.Style(Sub(s) s.Font.Bold = CBool(value))
            End Set
        End Property
        Public Property Italic As Object
            Get
                Return moRange.FirstStyle.Font.Italic
            End Get
            Set(value As Object)
                moRange.Style(Sub(s) s.Font.Italic = CBool(value))
            End Set
        End Property
        Public Property Strikethrough As Object
            Get
                Return moRange.FirstStyle.Font.Strikethrough
            End Get
            Set(value As Object)
                moRange.Style(Sub(s) s.Font.Strikethrough = CBool(value))
            End Set
        End Property
        Public Property Size As Object
            Get
                Return moRange.FirstStyle.Font.FontSize
            End Get
            Set(value As Object)
                moRange.Style(Sub(s) s.Font.FontSize = CDbl(value))
            End Set
        End Property
        Public Property Name As Object
            Get
                Return moRange.FirstStyle.Font.FontName
            End Get
            Set(value As Object)
                moRange.Style(Sub(s) s.Font.FontName = CStr(value))
            End Set
        End Property
        Public Property Color As Object
            Get
                Return ColorOf(moRange.FirstStyle.Font.FontColor)
            End Get
            Set(value As Object)
                moRange.Style(Sub(s) s.Font.FontColor = FromColor(value))
            End Set
        End Property
        Public Property ColorIndex As Object
            Get
                Return IndexOf(moRange.FirstStyle.Font.FontColor)
            End Get
            Set(value As Object)
                moRange.Style(Sub(s) s.Font.FontColor = FromIndex(value))
            End Set
        End Property
        Public Property ThemeColor As Object
            Get
                Return If(moRange.FirstStyle.Font.FontColor.ColorType = XLColorType.Theme, CInt(moRange.FirstStyle.Font.FontColor.ThemeColor) + 1, 0)
            End Get
            Set(value As Object)
                moRange.Style(Sub(s) s.Font.FontColor = XLColor.FromTheme(CType(CInt(value) - 1, XLThemeColor)))
            End Set
        End Property

        ''' <summary>Excel's Color is BGR in the low 24 bits.</summary>
        Friend Shared Function FromColor(loValue As Object) As XLColor
            Dim liValue As Integer = CInt(CLng(loValue) And &HFFFFFF)
            Return XLColor.FromArgb(liValue And 255, (liValue >> 8) And 255, (liValue >> 16) And 255)
        End Function
        Friend Shared Function ColorOf(loColor As XLColor) As Integer
            If loColor.ColorType <> XLColorType.Color Then Return 0
            Dim loC = loColor.Color
            Return loC.R + loC.G * 256 + loC.B * 65536
        End Function
        ''' <summary>ColorIndex n is the file's indexed colour n + 7; -4105 is automatic and -4142 none.</summary>
        Friend Shared Function FromIndex(loValue As Object) As XLColor
            Dim liValue As Integer = CInt(loValue)
            If liValue = -4105 Then Return XLColor.FromIndex(64)
            If liValue <= 0 Then Return XLColor.NoColor
            Return XLColor.FromIndex(liValue + 7)
        End Function
        Friend Shared Function IndexOf(loColor As XLColor) As Integer
            If loColor.ColorType = XLColorType.Indexed Then Return If(loColor.Indexed = 64, -4105, loColor.Indexed - 7)
            Return -4142
        End Function
    End Class

    Public Class Interior
        Private ReadOnly moRange As Range
        Friend Sub New(loRange As Range)
            moRange = loRange
        End Sub
        Public Property Color As Object
            Get
                ' A cell with no colour fill reads 0 here, unlike Excel, which gives 16777215
                ' (white) for an unfilled interior.
                Return Font.ColorOf(moRange.FirstStyle.Fill.BackgroundColor)
            End Get
            Set(value As Object)
                moRange.Style(Sub(s) s.Fill.BackgroundColor = Font.FromColor(value))
            End Set
        End Property
        Public Property ColorIndex As Object
            Get
                Return Font.IndexOf(moRange.FirstStyle.Fill.BackgroundColor)
            End Get
            Set(value As Object)
                moRange.Style(Sub(s) s.Fill.BackgroundColor = Font.FromIndex(value))
            End Set
        End Property
        ''' <summary>
        ''' The value is only stored and never reaches the cell's fill, unlike Excel, where setting
        ''' Pattern changes the fill pattern.
        ''' </summary>
        Public Property Pattern As Object = 1
    End Class
End Namespace
