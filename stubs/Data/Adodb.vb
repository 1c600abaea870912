' Stand-in for ADO (ADODB.Connection, ADODB.Recordset), handing on to System.Data.Odbc. An ODBC
' connection string is used as it is; "Provider=MSDASQL" (ODBC through OLE DB) is dropped, and any other
' OLE DB provider is reported missing, as ADO does when it is not installed.
Imports System.Data.Odbc
Imports System.Runtime.InteropServices

Namespace ADODB
    <ComVisible(True), ProgId("ADODB.Connection")>
    Public Class Connection
        Friend moOdbc As OdbcConnection
        Public Property ConnectionString As String = ""
        ''' <summary>0 closed, 1 open, as ADO's ObjectStateEnum.</summary>
        Public ReadOnly Property State As Integer
            Get
                Return If(moOdbc IsNot Nothing AndAlso moOdbc.State = ConnectionState.Open, 1, 0)
            End Get
        End Property

        Public Sub Open(Optional ConnectionString As String = Nothing, Optional UserID As Object = Nothing, Optional Password As Object = Nothing, Optional Options As Object = Nothing)
            If ConnectionString IsNot Nothing Then Me.ConnectionString = ConnectionString
            ' UserID and Password are ignored, whereas ADO uses them to log in.
            moOdbc = New OdbcConnection(OdbcString(Me.ConnectionString))
            moOdbc.Open()
        End Sub

        Public Function Execute(CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional Options As Object = Nothing) As Recordset
            Using loCommand As New OdbcCommand(CommandText, moOdbc)
                RecordsAffected = loCommand.ExecuteNonQuery()
            End Using
            ' ADO returns a Recordset even for a statement that yields no rows, but this stub
            ' always returns Nothing and hands back no rows from a SELECT.
            Return Nothing
        End Function

        Public Sub Close()
            If moOdbc IsNot Nothing Then moOdbc.Close()
        End Sub

        Friend Shared Function OdbcString(lsConnection As String) As String
            Dim loParts = lsConnection.Split(";"c).Where(Function(p) p.Trim() <> "").ToList()
            Dim lsProvider = loParts.FirstOrDefault(Function(p) p.Trim().StartsWith("Provider=", StringComparison.OrdinalIgnoreCase))
            If lsProvider IsNot Nothing Then
                If Not lsProvider.Trim().Substring(9).StartsWith("MSDASQL", StringComparison.OrdinalIgnoreCase) Then
                    Throw New COMException("Provider cannot be found. It may not be properly installed.")
                End If
                loParts.Remove(lsProvider)
            End If
            Return String.Join(";", loParts)
        End Function
    End Class

    <ComVisible(True), ProgId("ADODB.Recordset")>
    Public Class Recordset
        Private moNames As New List(Of String)
        Private moRows As New List(Of Object())
        Private miPosition As Integer

        ''' <summary>Runs the query and keeps all its rows, as a client-side cursor does.</summary>
        Public Sub Open(Optional Source As Object = Nothing, Optional ActiveConnection As Object = Nothing, Optional CursorType As Object = Nothing,
                        Optional LockType As Object = Nothing, Optional Options As Object = Nothing)
            Dim loConnection As Connection = TryCast(ActiveConnection, Connection)
            Dim lbOwn As Boolean = loConnection Is Nothing
            If lbOwn Then
                loConnection = New Connection()
                loConnection.Open(CStr(ActiveConnection))
            End If
            Try
                ' CursorType, LockType and Options are ignored.
                Using loCommand As New OdbcCommand(CStr(Source), loConnection.moOdbc), loReader = loCommand.ExecuteReader()
                    moNames = Enumerable.Range(0, loReader.FieldCount).Select(Function(i) loReader.GetName(i)).ToList()
                    moRows.Clear()
                    While loReader.Read()
                        Dim laValues(loReader.FieldCount - 1) As Object
                        loReader.GetValues(laValues)
                        moRows.Add(laValues)
                    End While
                End Using
            Finally
                If lbOwn Then loConnection.Close()
            End Try
            miPosition = 0
        End Sub

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Me)
            End Get
        End Property
        Friend ReadOnly Property Names As List(Of String)
            Get
                Return moNames
            End Get
        End Property
        Friend Function Current() As Object()
            Return moRows(miPosition)
        End Function
        ''' <summary>All the rows, the field names first.</summary>
        Friend Function Table() As List(Of Object())
            Return {moNames.Cast(Of Object)().ToArray()}.Concat(moRows).ToList()
        End Function
        Public ReadOnly Property EOF As Boolean
            Get
                Return miPosition >= moRows.Count
            End Get
        End Property
        Public Sub MoveNext()
            miPosition += 1
        End Sub

        ''' <summary>The rows from the current one on, as a 0-based array of (field, record).</summary>
        Public Function GetRows(Optional Rows As Object = Nothing, Optional Start As Object = Nothing, Optional Fields As Object = Nothing) As Object
            ' Rows, Start and Fields are ignored, so every remaining row and field is returned. At
            ' EOF, ADO raises an error, while this stub returns an array with no records.
            Dim liCount As Integer = moRows.Count - miPosition
            Dim laRows(moNames.Count - 1, liCount - 1) As Object
            For liRecord = 0 To liCount - 1
                For liField = 0 To moNames.Count - 1
                    laRows(liField, liRecord) = moRows(miPosition + liRecord)(liField)
                Next
            Next
            miPosition = moRows.Count
            Return laRows
        End Function

        ''' <summary>The rows are kept whole, so there is no pending change to send.</summary>
        Public Sub UpdateBatch(Optional AffectRecords As Object = Nothing)
        End Sub

        Public Sub Close()
            moRows.Clear()
        End Sub
    End Class

    Public Class Fields
        Implements IEnumerable
        Private ReadOnly moRecordset As Recordset
        Friend Sub New(loRecordset As Recordset)
            moRecordset = loRecordset
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return moRecordset.Names.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                ' A name that is not found gives index -1 and a Field that fails only when it is
                ' read, whereas ADO raises an error at the lookup itself.
                Dim liIndex As Integer = If(TypeOf Index Is String, moRecordset.Names.FindIndex(Function(n) String.Equals(n, CStr(Index), StringComparison.OrdinalIgnoreCase)), CInt(Index))
                Return New Field(moRecordset, liIndex)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Enumerable.Range(0, Count).Select(Function(i) New Field(moRecordset, i)).GetEnumerator()
        End Function
    End Class

    Public Class Field
        Private ReadOnly moRecordset As Recordset
        Private ReadOnly miIndex As Integer
        Friend Sub New(loRecordset As Recordset, liIndex As Integer)
            moRecordset = loRecordset
            miIndex = liIndex
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return moRecordset.Names(miIndex)
            End Get
        End Property
        Public ReadOnly Property Value As Object
            Get
                Return moRecordset.Current()(miIndex)
            End Get
        End Property
    End Class
End Namespace
