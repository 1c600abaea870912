' Stand-in for Excel's external data: QueryTables, ListObjects and their QueryTable. Refresh runs the
' query itself: ODBC through System.Data.Odbc, OLEDB through ODBC when its provider is MSDASQL, and a web
' query (URL;) over HTTP, its HTML tables read by AngleSharp. Also the defined names (Names, Name).
Imports AngleSharp.Html.Parser

Namespace Microsoft.Office.Interop.Excel
    ''' <summary>What a sheet holds of one kind: Count, Item from 1 or by name, and For Each.</summary>
    Public MustInherit Class SheetObjects
        Implements IEnumerable
        Friend ReadOnly moList As New List(Of Object)
        Public ReadOnly Property Count As Integer
            Get
                Return moList.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                ' An unknown name makes First throw InvalidOperationException, unlike Excel, which
                ' raises a COM error for a missing item.
                If TypeOf Index Is String Then Return moList.First(Function(o) CStr(CallByName(o, "Name", CallType.Get)) = CStr(Index))
                Return moList(CInt(Index) - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return moList.ToList().GetEnumerator()
        End Function
    End Class

    Public Class QueryTables
        Inherits SheetObjects
        Public Function Add(Connection As Object, Destination As Object, Optional Sql As Object = Nothing) As QueryTable
            Dim loTable As New QueryTable(CType(Destination, Range), CStr(Connection)) With {.CommandText = Sql}
            moList.Add(loTable)
            Return loTable
        End Function
    End Class

    Public Class ListObjects
        Inherits SheetObjects
        ''' <summary>SourceType 0 is external data, whose query is given in Source.</summary>
        Public Function Add(Optional SourceType As Object = 0, Optional Source As Object = Nothing, Optional LinkSource As Object = Nothing,
                            Optional XlListObjectHasHeaders As Object = Nothing, Optional Destination As Object = Nothing, Optional TableStyleName As Object = Nothing) As ListObject
            Dim loList As New ListObject(Me, New QueryTable(CType(Destination, Range), CStr(Source))) With {.Name = "Table_" & (moList.Count + 1)}
            moList.Add(loList)
            Return loList
        End Function
    End Class

    Public Class ListObject
        Private ReadOnly moOwner As ListObjects
        Friend Sub New(loOwner As ListObjects, loQuery As QueryTable)
            moOwner = loOwner
            QueryTable = loQuery
        End Sub
        Public Property Name As String
        Public ReadOnly Property QueryTable As QueryTable
        Public ReadOnly Property Range As Range
            Get
                Return If(QueryTable.ResultRange, QueryTable.Destination)
            End Get
        End Property
        ''' <summary>Removes the table and its cells.</summary>
        Public Sub Delete()
            Range.ClearContents()
            moOwner.moList.Remove(Me)
        End Sub
        ''' <summary>Drops the link to the data source; the cells stay.</summary>
        Public Sub Unlink()
            QueryTable.Connection = ""
        End Sub
        ''' <summary>Turns the table into plain cells.</summary>
        Public Sub Unlist()
            moOwner.moList.Remove(Me)
        End Sub
    End Class

    Public Class QueryTable
        Friend Sub New(loDestination As Range, lsConnection As String)
            Destination = loDestination
            Connection = lsConnection
        End Sub
        Public Property Connection As Object
        Public Property CommandText As Object
        Public Property Sql As Object
            Get
                Return CommandText
            End Get
            Set(value As Object)
                CommandText = value
            End Set
        End Property
        ''' <summary>2 SQL, 3 a table name.</summary>
        Public Property CommandType As Object = 2
        ''' <summary>
        ''' Every query table starts named ExternalData_1 here, whatever others the sheet holds,
        ''' unlike Excel, which numbers each new one; Refresh replaces the defined name of that
        ''' text, so two such tables end up sharing one name.
        ''' </summary>
        Public Property Name As String = "ExternalData_1"
        Public Property FieldNames As Boolean = True
        Public Property RowNumbers As Boolean
        Public Property PostText As String = ""
        ''' <summary>1 the entire page, 3 the tables listed in WebTables ("1,3").</summary>
        Public Property WebSelectionType As Object = 1
        Public Property WebTables As Object = ""
        ' Settings that change nothing in this plain stand-in.
        Public Property FillAdjacentFormulas As Object
        Public Property PreserveFormatting As Object
        Public Property RefreshOnFileOpen As Object
        Public Property BackgroundQuery As Object
        Public Property RefreshStyle As Object
        Public Property SavePassword As Object
        Public Property SaveData As Object
        Public Property AdjustColumnWidth As Object
        Public Property RefreshPeriod As Object
        Public Property WebFormatting As Object
        Public Property WebPreFormattedTextToColumns As Object
        Public Property WebConsecutiveDelimitersAsOne As Object
        Public Property WebSingleBlockTextImport As Object
        Public Property WebDisableDateRecognition As Object
        Public Property WebDisableRedirections As Object
        Public Property PreserveColumnInfo As Object
        Public ReadOnly Property Destination As Range
        Public Property ResultRange As Range

        ''' <summary>Runs the query and writes its table at Destination; the sheet-level name Name covers it.</summary>
        Public Function Refresh(Optional BackgroundQuery As Object = Nothing) As Boolean
            ' The BackgroundQuery argument and property are ignored: the query runs to its end
            ' before Refresh returns, and the result is always True, unlike Excel, where a
            ' background query returns at once.
            Dim loRows = Fetch()
            If RowNumbers Then loRows = loRows.Select(Function(r, i) {If(i = 0 And FieldNames, CObj(Nothing), CObj(If(FieldNames, i, i + 1)))}.Concat(r).ToArray()).ToList()
            If ResultRange IsNot Nothing Then ResultRange.ClearContents()
            Dim liWidth = Math.Max(1, loRows.Select(Function(r) r.Length).DefaultIfEmpty(1).Max())
            Dim loSheet = Destination.moSheet
            For liRow = 0 To loRows.Count - 1
                For liCol = 0 To loRows(liRow).Length - 1
                    Range.SetCell(loSheet.moXl.Cell(Destination.R1 + liRow, Destination.C1 + liCol), loRows(liRow)(liCol))
                Next
            Next
            ResultRange = New Range(loSheet, Destination.R1, Destination.C1, Destination.R1 + Math.Max(loRows.Count, 1) - 1, Destination.C1 + liWidth - 1)
            Dim lsName = Name.Replace(" "c, "_"c)
            If loSheet.moXl.DefinedNames.Contains(lsName) Then loSheet.moXl.DefinedNames.Delete(lsName)
            loSheet.moXl.DefinedNames.Add(lsName, loSheet.moXl.Range(ResultRange.R1, ResultRange.C1, ResultRange.R2, ResultRange.C2))
            Return True
        End Function

        Private Function Fetch() As List(Of Object())
            Dim lsConnection = CStr(Connection)
            Dim liSemicolon = lsConnection.IndexOf(";"c)
            Dim lsKind = lsConnection.Substring(0, Math.Max(liSemicolon, 0)).ToUpperInvariant()
            Dim lsSource = lsConnection.Substring(liSemicolon + 1)
            If lsKind = "URL" Then Return WebTablesOf(lsSource)
            ' A TEXT; connection, which Excel reads as a text file, throws here like any kind
            ' other than URL, ODBC and OLEDB.
            If lsKind <> "ODBC" And lsKind <> "OLEDB" Then Throw New System.Runtime.InteropServices.COMException("The query connection is not valid.")
            Dim lsSql = CStr(CommandText)
            If CInt(CommandType) = 3 Then lsSql = "SELECT * FROM """ & lsSql.Replace("""", """""") & """"
            ' The ADO stand-in runs it through ODBC; it makes an OLE DB string whose provider is MSDASQL an ODBC one.
            Dim loRecords As New ADODB.Recordset()
            loRecords.Open(lsSql, lsSource)
            Return loRecords.Table().Skip(If(FieldNames, 0, 1)).ToList()
        End Function

        Private Function WebTablesOf(lsUrl As String) As List(Of Object())
            Dim loRequest = CType(Net.WebRequest.Create(lsUrl), Net.HttpWebRequest)
            If PostText <> "" Then
                loRequest.Method = "POST"
                loRequest.ContentType = "application/x-www-form-urlencoded"
                Dim laBody = Text.Encoding.UTF8.GetBytes(PostText)
                Using loStream = loRequest.GetRequestStream()
                    loStream.Write(laBody, 0, laBody.Length)
                End Using
            End If
            Dim lsHtml As String
            Using loResponse = loRequest.GetResponse(), loReader As New IO.StreamReader(loResponse.GetResponseStream())
                lsHtml = loReader.ReadToEnd()
            End Using
            ' WebSelectionType 1 takes only the rows of the page's tables, or its text lines when
            ' it has none, unlike Excel, which imports the text around the tables as well; any
            ' type but 3 reads every table.
            Return HtmlTables.Rows(lsHtml, If(CInt(WebSelectionType) = 3, CStr(WebTables), ""))
        End Function
    End Class

    ''' <summary>The cell texts of an HTML page's tables, read by AngleSharp.</summary>
    Public NotInheritable Class HtmlTables
        ''' <summary>Rows of the tables listed by number ("1,3"), or of every table; a page without tables gives its text lines.</summary>
        Public Shared Function Rows(lsHtml As String, lsTables As String) As List(Of Object())
            Dim loDocument = New HtmlParser().ParseDocument(lsHtml)
            Dim loTables = loDocument.QuerySelectorAll("table").ToList()
            If lsTables <> "" Then loTables = lsTables.Split(","c).Select(Function(n) loTables(CInt(n.Trim()) - 1)).ToList()
            Dim loRows As New List(Of Object())
            For Each loTable In loTables
                For Each loRow In loTable.QuerySelectorAll("tr").Where(Function(r) r.Closest("table") Is loTable)
                    loRows.Add(loRow.Children.Where(Function(c) c.LocalName = "td" Or c.LocalName = "th").Select(Function(c) CObj(c.TextContent.Trim())).ToArray())
                Next
            Next
            If loTables.Count = 0 AndAlso loDocument.Body IsNot Nothing Then
                loRows.AddRange(loDocument.Body.TextContent.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.Trim() <> "").Select(Function(l) New Object() {l.Trim()}))
            End If
            Return loRows
        End Function
    End Class

    ''' <summary>The defined names of a workbook (its own and its sheets') or of one sheet.</summary>
    Public Class Names
        Implements IEnumerable
        Private ReadOnly moBook As Workbook
        Private ReadOnly moSheet As Worksheet
        Friend Sub New(loBook As Workbook, loSheet As Worksheet)
            moBook = loBook
            moSheet = loSheet
        End Sub
        Private Function All() As List(Of Name)
            Dim loNames As New List(Of Name)
            If moSheet Is Nothing Then loNames.AddRange(moBook.moXl.DefinedNames.Select(Function(n) New Name(moBook, Nothing, n)))
            For Each loSheet In moBook.moSheets.moList.Where(Function(s) moSheet Is Nothing OrElse s Is moSheet)
                loNames.AddRange(loSheet.moXl.DefinedNames.Select(Function(n) New Name(moBook, loSheet, n)))
            Next
            Return loNames
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return All().Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Object) As Name
            Get
                ' An unknown name makes First throw InvalidOperationException, unlike Excel's COM
                ' error.
                If TypeOf Index Is String Then Return All().First(Function(n) String.Equals(n.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return All()(CInt(Index) - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return All().GetEnumerator()
        End Function
    End Class

    Public Class Name
        Private ReadOnly moBook As Workbook
        Private ReadOnly moSheet As Worksheet
        Private ReadOnly moXl As ClosedXML.Excel.IXLDefinedName
        Friend Sub New(loBook As Workbook, loSheet As Worksheet, loXl As ClosedXML.Excel.IXLDefinedName)
            moBook = loBook
            moSheet = loSheet
            moXl = loXl
        End Sub
        ''' <summary>A sheet-level name reads "Sheet!Name", as in Excel.</summary>
        Public ReadOnly Property Name As String
            Get
                Return If(moSheet Is Nothing, "", moSheet.Name & "!") & moXl.Name
            End Get
        End Property
        Public ReadOnly Property NameLocal As String
            Get
                Return Name
            End Get
        End Property
        ''' <summary>
        ''' Visible is a flag on this object alone: each access to Names builds new Name objects
        ''' that read True again, and nothing reaches the file, unlike Excel, where hiding a name is
        ''' kept in the workbook.
        ''' </summary>
        Public Property Visible As Boolean = True
        Public ReadOnly Property RefersToRange As Range
            Get
                Dim loXlRange = moXl.Ranges.First()
                Dim loSheet = moBook.moSheets.moList.First(Function(s) s.moXl Is loXlRange.Worksheet)
                Return New Range(loSheet, loXlRange.FirstRow().RowNumber(), loXlRange.FirstColumn().ColumnNumber(), loXlRange.LastRow().RowNumber(), loXlRange.LastColumn().ColumnNumber())
            End Get
        End Property
        Public Sub Delete()
            If moSheet Is Nothing Then moBook.moXl.DefinedNames.Delete(moXl.Name) Else moSheet.moXl.DefinedNames.Delete(moXl.Name)
        End Sub
    End Class
End Namespace
