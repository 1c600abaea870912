' Stand-in for Excel's pivot tables: a plain model with no layout and no calculation. A pivot cache
' holds its source (a range, or a connection and command text); a pivot table holds one field for each
' column of that source, with the orientation, function and subtotals that the code sets.
Namespace Microsoft.Office.Interop.Excel
    Public Class PivotCaches
        Private ReadOnly moBook As Workbook
        Friend Sub New(loBook As Workbook)
            moBook = loBook
        End Sub
        ''' <summary>SourceData is a range address ("Sheet1!A1:B9"), whose first row names the fields.</summary>
        Public Function Create(SourceType As Object, Optional SourceData As Object = Nothing, Optional Version As Object = Nothing) As PivotCache
            Return New PivotCache(moBook) With {.SourceData = CStr(SourceData)}
        End Function
    End Class

    Public Class PivotCache
        Private ReadOnly moBook As Workbook
        Friend Sub New(loBook As Workbook)
            moBook = loBook
        End Sub
        Public Property SourceData As String
        Public Property Connection As Object
        Public Property CommandText As Object
        Public ReadOnly Property OLAP As Boolean = False
        Public Sub Refresh()
        End Sub
        Public Function CreatePivotTable(TableDestination As Object, Optional TableName As Object = Nothing) As PivotTable
            Dim loTarget As Range = If(TypeOf TableDestination Is Range, CType(TableDestination, Range), CType(moBook.ActiveSheet, Worksheet).Range(TableDestination))
            Dim loSource = CType(moBook.ActiveSheet, Worksheet).Range(SourceData)
            Dim loPivot As New PivotTable(Me, loTarget) With {.Name = CStr(If(TableName, "PivotTable" & (loTarget.moSheet.PivotTables.Count + 1)))}
            For liCol = loSource.C1 To loSource.C2
                loPivot.moFields.Add(New PivotField With {.Name = CStr(CType(loSource.moSheet.Cells(loSource.R1, liCol), Range).Value())})
            Next
            loTarget.moSheet.PivotTables.moList.Add(loPivot)
            Return loPivot
        End Function
    End Class

    Public Class PivotTables
        Implements IEnumerable
        Friend ReadOnly moList As New List(Of PivotTable)
        Public ReadOnly Property Count As Integer
            Get
                Return moList.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Object) As PivotTable
            Get
                If TypeOf Index Is String Then Return moList.First(Function(p) p.Name = CStr(Index))
                Return moList(CInt(Index) - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return moList.GetEnumerator()
        End Function
    End Class

    Public Class PivotTable
        Private ReadOnly moCache As PivotCache
        Friend ReadOnly moFields As New List(Of PivotField)
        Friend Sub New(loCache As PivotCache, loTarget As Range)
            moCache = loCache
            TableRange1 = loTarget
        End Sub
        Public Property Name As String
        Public ReadOnly Property TableRange1 As Range
        Public Property InGridDropZones As Boolean
        ''' <summary>The row layout that RowAxisLayout set last (xlCompactRow until then).</summary>
        Public Property Layout As XlLayoutRowType = XlLayoutRowType.xlCompactRow
        Public Function PivotCache() As PivotCache
            Return moCache
        End Function
        Public ReadOnly Property PivotFields(Optional Index As Object = Nothing) As Object
            Get
                If Index Is Nothing Then Return moFields
                If TypeOf Index Is String Then Return moFields.First(Function(f) f.Name = CStr(Index))
                Return moFields(CInt(Index) - 1)
            End Get
        End Property
        Public Sub RowAxisLayout(RowLayout As XlLayoutRowType)
            Layout = RowLayout
        End Sub
    End Class

    Public Class PivotField
        Public Property Name As String
        Public Property Orientation As XlPivotFieldOrientation = XlPivotFieldOrientation.xlHidden
        Public Property [Function] As XlConsolidationFunction = XlConsolidationFunction.xlSum
        ''' <summary>Twelve flags, Automatic first; Excel starts with the automatic subtotal on.</summary>
        Public Property Subtotals As Object = New Boolean() {True, False, False, False, False, False, False, False, False, False, False, False}
    End Class
End Namespace
