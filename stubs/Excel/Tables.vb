' Stand-in for Excel's QueryTables and ListObjects collections: what a sheet holds, refreshed by Workbook.RefreshAll.
Namespace Microsoft.Office.Interop.Excel
    Public Class QueryTables
        Implements IEnumerable
        Private ReadOnly moSheet As Worksheet
        Friend ReadOnly moList As New List(Of Object)
        Friend Sub New(loSheet As Worksheet)
            moSheet = loSheet
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return moList.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                Return moList(CInt(Index) - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return moList.ToList().GetEnumerator()
        End Function
    End Class

    Public Class ListObjects
        Implements IEnumerable
        Private ReadOnly moSheet As Worksheet
        Friend ReadOnly moList As New List(Of Object)
        Friend Sub New(loSheet As Worksheet)
            moSheet = loSheet
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return moList.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                Return moList(CInt(Index) - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return moList.ToList().GetEnumerator()
        End Function
    End Class
End Namespace
