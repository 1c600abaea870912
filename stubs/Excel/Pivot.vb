' Stand-in for Excel's pivot tables: a plain model with no calculation. A pivot cache holds its source
' (a range or defined name, or a connection and command text); a pivot table holds one field for each
' column of that source and the data fields added to it. Its only layout, written at its destination when
' it is refreshed, is the source rows of the fields in use, not summed; then SheetPivotTableUpdate is raised.
Namespace Microsoft.Office.Interop.Excel
    Public Class PivotCaches
        Private ReadOnly moBook As Workbook
        Friend Sub New(loBook As Workbook)
            moBook = loBook
        End Sub
        Public Function Create(SourceType As Object, Optional SourceData As Object = Nothing, Optional Version As Object = Nothing) As PivotCache
            Return New PivotCache(moBook) With {.SourceData = CStr(If(SourceData, ""))}
        End Function
    End Class

    Public Class PivotCache
        Private ReadOnly moBook As Workbook
        Private ReadOnly moTables As New List(Of PivotTable)
        Friend Sub New(loBook As Workbook)
            moBook = loBook
        End Sub
        Public Property SourceData As String
        Public Property Connection As Object
        Public Property CommandText As Object
        Public ReadOnly Property OLAP As Boolean = False

        ''' <summary>The source's rows, field names first: the source range, or the command run through the ADO stand-in.</summary>
        Friend Function Rows() As List(Of Object())
            If Connection IsNot Nothing Then
                Dim loRecords As New ADODB.Recordset()
                loRecords.Open(CStr(CommandText), CStr(Connection).Substring(CStr(Connection).IndexOf(";"c) + 1))
                Return loRecords.Table()
            End If
            Dim loRows As New List(Of Object())
            Dim loSource = CType(moBook.ActiveSheet, Worksheet).Range(SourceData)
            For liRow = loSource.R1 To loSource.R2
                loRows.Add(Enumerable.Range(loSource.C1, loSource.C2 - loSource.C1 + 1).Select(Function(c) Range.CellValue(loSource.moSheet.moXl.Cell(liRow, c))).ToArray())
            Next
            Return loRows
        End Function

        Public Sub Refresh()
            moTables.ForEach(Sub(t) t.RefreshTable())
        End Sub

        Public Function CreatePivotTable(TableDestination As Object, Optional TableName As Object = Nothing) As PivotTable
            Dim loTarget As Range = If(TypeOf TableDestination Is Range, CType(TableDestination, Range), CType(moBook.ActiveSheet, Worksheet).Range(TableDestination))
            Dim loPivot As New PivotTable(Me, loTarget) With {.Name = CStr(If(TableName, "PivotTable" & (loTarget.moSheet.PivotTables.Count + 1)))}
            Dim loRows = Rows()
            For Each loName In loRows(0)
                Dim liCol = loPivot.moFields.Count
                Dim loValues = loRows.Skip(1).Select(Function(r) r(liCol)).Where(Function(v) v IsNot Nothing AndAlso Not TypeOf v Is DBNull).ToList()
                Dim liType = If(loValues.Count > 0 AndAlso loValues.All(Function(v) TypeOf v Is Date), XlPivotFieldDataType.xlDate,
                             If(loValues.Count > 0 AndAlso loValues.All(Function(v) Not TypeOf v Is String AndAlso IsNumeric(v)), XlPivotFieldDataType.xlNumber, XlPivotFieldDataType.xlText))
                loPivot.moFields.Add(New PivotField With {.Name = CStr(loName), .Position = liCol + 1, .DataType = liType})
            Next
            loTarget.moSheet.PivotTables.moList.Add(loPivot)
            moTables.Add(loPivot)
            Return loPivot
        End Function
    End Class

    Public Class PivotTables
        Inherits SheetObjects
    End Class

    Public Class PivotTable
        Private ReadOnly moCache As PivotCache
        Friend ReadOnly moFields As New List(Of PivotField)
        Private ReadOnly moDataFields As New List(Of PivotField)
        Private moTableRange As Range
        Friend Sub New(loCache As PivotCache, loTarget As Range)
            moCache = loCache
            moTableRange = loTarget
        End Sub
        Public Property Name As String
        Public ReadOnly Property Parent As Worksheet
            Get
                Return moTableRange.moSheet
            End Get
        End Property
        Public ReadOnly Property TableRange1 As Range
            Get
                Return moTableRange
            End Get
        End Property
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
        ''' <summary>The "Values" field, whose items are the data fields.</summary>
        Public ReadOnly Property DataPivotField As PivotField
            Get
                Return New PivotField With {.Name = "Values", .Orientation = If(moDataFields.Count > 1, XlPivotFieldOrientation.xlColumnField, XlPivotFieldOrientation.xlHidden),
                                            .Items = moDataFields.Select(Function(f) New PivotItem With {.Name = f.Name, .Position = moDataFields.IndexOf(f) + 1, .LabelRange = New PivotItemLabel With {.PivotField = f}}).ToList()}
            End Get
        End Property
        Public Function AddDataField(Field As Object, Optional Caption As Object = Nothing, Optional [Function] As Object = Nothing) As PivotField
            Dim loField As New PivotField With {.Name = CStr(If(Caption, "Sum of " & CType(Field, PivotField).Name)), .SourceName = CType(Field, PivotField).Name, .Orientation = XlPivotFieldOrientation.xlDataField,
                                                .Function = CType(If([Function], XlConsolidationFunction.xlSum), XlConsolidationFunction), .Position = moDataFields.Count + 1}
            moDataFields.Add(loField)
            Return loField
        End Function
        Public Sub RowAxisLayout(RowLayout As XlLayoutRowType)
            Layout = RowLayout
        End Sub
        ''' <summary>Writes the plain layout at the destination: the row, column and page fields and the data fields' sources, one source row a line.</summary>
        Public Function RefreshTable() As Boolean
            moTableRange.ClearContents()
            Dim loRows = moCache.Rows()
            Dim loNames = loRows(0).Select(Function(n) CStr(n)).ToList()
            Dim loColumns = moFields.Where(Function(f) f.Orientation <> XlPivotFieldOrientation.xlHidden).Select(Function(f) New KeyValuePair(Of String, Integer)(f.Name, loNames.IndexOf(f.Name))).
                Concat(moDataFields.Select(Function(f) New KeyValuePair(Of String, Integer)(f.Name, loNames.IndexOf(f.SourceName)))).ToList()
            If loColumns.Count = 0 Then Return True
            Dim laValues(loRows.Count - 1, loColumns.Count - 1) As Object
            For liCol = 0 To loColumns.Count - 1
                laValues(0, liCol) = loColumns(liCol).Key
                For liRow = 1 To loRows.Count - 1
                    laValues(liRow, liCol) = loRows(liRow)(loColumns(liCol).Value)
                Next
            Next
            moTableRange = moTableRange.Cell(1, 1).Resize(loRows.Count, loColumns.Count)
            moTableRange.Value() = laValues
            moTableRange.moSheet.Application.RaiseSheetPivotTableUpdate(moTableRange.moSheet, Me)
            Return True
        End Function
    End Class

    Public Class PivotField
        Public Property Name As String
        Public Property SourceName As String
        Public Property Position As Integer
        Public Property Orientation As XlPivotFieldOrientation = XlPivotFieldOrientation.xlHidden
        Public Property [Function] As XlConsolidationFunction = XlConsolidationFunction.xlSum
        ''' <summary>The type of the field's values in the cache: xlDate or xlNumber where all are, else xlText.</summary>
        Public Property DataType As XlPivotFieldDataType = XlPivotFieldDataType.xlText
        Public Property EnableMultiplePageItems As Boolean
        ''' <summary>Twelve flags, Automatic first; Excel starts with the automatic subtotal on.</summary>
        Public Property Subtotals As Object = New Boolean() {True, False, False, False, False, False, False, False, False, False, False, False}
        Public ReadOnly Property Value As String
            Get
                Return Name
            End Get
        End Property
        Private msPage As String = "(All)"
        ''' <summary>A page field's selected item, "(All)" until one is set by its name.</summary>
        Public Property CurrentPage As Object
            Get
                Return New PivotItem With {.Name = msPage}
            End Get
            Set(value As Object)
                msPage = CStr(value)
            End Set
        End Property
        Friend Items As New List(Of PivotItem)
        Public ReadOnly Property PivotItems(Optional Index As Object = Nothing) As Object
            Get
                If Index Is Nothing Then Return Items
                Return Items.First(Function(i) i.Name = CStr(Index) OrElse i.Position.ToString() = CStr(Index))
            End Get
        End Property
    End Class

    Public Class PivotItem
        Public Property Name As String
        Public Property Position As Integer
        Public Property LabelRange As PivotItemLabel
    End Class

    ''' <summary>An item's label cell: only the field that it belongs to.</summary>
    Public Class PivotItemLabel
        Public Property PivotField As PivotField
    End Class
End Namespace
