' Stand-in for Excel's Workbooks, Workbook, Sheets and Window. Files go through ClosedXML (.xlsx, .xlsm)
' or plain text (.csv). An add-in (.xlam) holds no sheets: its macros are the object set in Macros.
Imports System.IO
Imports System.Reflection
Imports ClosedXML.Excel
Imports System.Xml.Linq

Namespace Microsoft.Office.Interop.Excel
    Public Class Workbooks
        Implements IEnumerable
        Private ReadOnly moApp As Application
        Friend ReadOnly moList As New List(Of Workbook)
        Private miNew As Integer

        Friend Sub New(loApp As Application)
            moApp = loApp
        End Sub
        Public ReadOnly Property Application As Application
            Get
                Return moApp
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return moList.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Object) As Workbook
            Get
                If TypeOf Index Is String Then
                    Dim loBook = moApp.FindWorkbook(CStr(Index))
                    ' A missing name throws IndexOutOfRangeException, unlike Excel, which raises
                    ' COM error 9, Subscript out of range; Sheets.Item does the same.
                    If loBook Is Nothing Then Throw New IndexOutOfRangeException("Subscript out of range")
                    Return loBook
                End If
                Return moList(CInt(Index) - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return moList.ToList().GetEnumerator()
        End Function

        Public Function Add(Optional Template As Object = Nothing) As Workbook
            Dim loBook As Workbook
            If TypeOf Template Is String AndAlso File.Exists(CStr(Template)) Then
                loBook = New Workbook(moApp, CStr(Template))
                miNew += 1
                loBook.SetName(Path.GetFileNameWithoutExtension(CStr(Template)) & miNew, "")
            Else
                miNew += 1
                loBook = New Workbook(moApp, Nothing)
                loBook.SetName("Book" & miNew, "")
            End If
            moList.Add(loBook)
            moApp.Activated(loBook)
            moApp.RaiseNewWorkbook(loBook)
            Return loBook
        End Function

        Public Function Open(Filename As String, Optional UpdateLinks As Object = Nothing, Optional [ReadOnly] As Object = Nothing, Optional Format As Object = Nothing,
                             Optional Password As Object = Nothing, Optional WriteResPassword As Object = Nothing, Optional IgnoreReadOnlyRecommended As Object = Nothing,
                             Optional Origin As Object = Nothing, Optional Delimiter As Object = Nothing, Optional Editable As Object = Nothing, Optional Notify As Object = Nothing,
                             Optional Converter As Object = Nothing, Optional AddToMru As Object = Nothing, Optional Local As Object = Nothing, Optional CorruptLoad As Object = Nothing) As Workbook
            ' ReadOnly and Password are ignored, so the file opens writable, unlike Excel, where
            ' ReadOnly True blocks a Save over the file.
            Dim lsFull As String = Path.GetFullPath(Filename.Replace("\"c, "/"c))
            Dim loOpen = moApp.FindWorkbook(lsFull)
            If loOpen IsNot Nothing Then
                loOpen.Activate()
                Return loOpen
            End If
            ' An add-in holds only macros, so it needs no file here.
            If lsFull.EndsWith(".xlam", StringComparison.OrdinalIgnoreCase) Then
                Dim loAddIn As New Workbook(moApp, Nothing, True)
                loAddIn.SetName(Path.GetFileName(lsFull), Path.GetDirectoryName(lsFull))
                moApp.AddIns.Add(loAddIn)
                Return loAddIn
            End If
            ' A missing file throws FileNotFoundException, where Excel raises a COM error.
            If Not File.Exists(lsFull) Then Throw New FileNotFoundException("'" & Filename & "' could not be found.", Filename)
            Dim loBook As New Workbook(moApp, lsFull)
            loBook.SetName(Path.GetFileName(lsFull), Path.GetDirectoryName(lsFull))
            moApp.MacroServers.TryGetValue(loBook.Name, loBook.Macros)
            moList.Add(loBook)
            moApp.Activated(loBook)
            moApp.RaiseWorkbookOpen(loBook)
            Return loBook
        End Function

        ''' <summary>Imports an XML file as a list: one row for each child of the root, one column for each of their attributes and child elements.</summary>
        Public Function OpenXML(Filename As String, Optional Stylesheets As Object = Nothing, Optional LoadOption As Object = Nothing) As Workbook
            Dim loXml = XDocument.Load(Filename.Replace("\"c, "/"c))
            Dim loBook = Add()
            Dim loSheet = CType(loBook.Sheets.Item(1), Worksheet).moXl
            Dim loColumns As New List(Of String)
            Dim liRow As Integer = 1
            For Each loRecord In loXml.Root.Elements()
                liRow += 1
                Dim loFields = loRecord.Attributes().Select(Function(a) New KeyValuePair(Of String, String)(a.Name.LocalName, a.Value)).Concat(
                               loRecord.Elements().Select(Function(e) New KeyValuePair(Of String, String)(e.Name.LocalName, e.Value)))
                If Not loRecord.HasElements AndAlso Not loRecord.HasAttributes Then loFields = {New KeyValuePair(Of String, String)(loRecord.Name.LocalName, loRecord.Value)}
                For Each loField In loFields
                    If Not loColumns.Contains(loField.Key) Then loColumns.Add(loField.Key)
                    Range.SetCell(loSheet.Cell(liRow, loColumns.IndexOf(loField.Key) + 1), loField.Value)
                Next
            Next
            For liCol = 0 To loColumns.Count - 1
                loSheet.Cell(1, liCol + 1).Value = loColumns(liCol)
            Next
            loBook.SetName(Path.GetFileName(Filename), Path.GetDirectoryName(Path.GetFullPath(Filename.Replace("\"c, "/"c))))
            Return loBook
        End Function

        Friend Sub Removed(loBook As Workbook)
            moList.Remove(loBook)
            moApp.AddIns.Remove(loBook)
            If moApp.moActive Is loBook Then moApp.moActive = moList.LastOrDefault(Function(w) w.Window.Visible)
        End Sub
    End Class

    Public Class Workbook
        Private ReadOnly moApp As Application
        Friend moXl As XLWorkbook
        Private msName As String
        Private msPath As String
        Friend ReadOnly moSheets As Sheets
        Friend moActiveSheet As Object
        Friend ReadOnly moSelected As New List(Of Worksheet)
        Private ReadOnly moWindow As Window

        Friend Sub New(loApp As Application, lsFile As String, Optional lbAddIn As Boolean = False)
            moApp = loApp
            moWindow = New Window(Me)
            moSheets = New Sheets(Me)
            If lbAddIn Then Return
            If lsFile Is Nothing Then
                moXl = New XLWorkbook()
                moXl.AddWorksheet("Sheet1")
            ElseIf lsFile.EndsWith(".csv", StringComparison.OrdinalIgnoreCase) Then
                moXl = New XLWorkbook()
                ReadCsv(moXl.AddWorksheet(IO.Path.GetFileNameWithoutExtension(lsFile)), lsFile)
            Else
                ' ClosedXML reads the source again when saving, so it keeps a copy of the file in memory.
                moXl = New XLWorkbook(New MemoryStream(File.ReadAllBytes(lsFile)))
            End If
            moSheets.Load()
            moActiveSheet = moSheets.Item(1)
            moSelected.Add(moSheets.Item(1))
        End Sub

        Friend Sub SetName(lsName As String, lsPath As String)
            msName = lsName
            msPath = lsPath
            moWindow.Caption = lsName
        End Sub

        ''' <summary>The object that serves this workbook's macros for Application.Run; whoever opened the workbook supplies it.</summary>
        Public Property Macros As Object
        Public ReadOnly Property Application As Application
            Get
                Return moApp
            End Get
        End Property
        Public ReadOnly Property Parent As Application
            Get
                Return moApp
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return msName
            End Get
        End Property
        Public ReadOnly Property Path As String
            Get
                Return msPath
            End Get
        End Property
        Public ReadOnly Property FullName As String
            Get
                Return If(msPath = "", msName, IO.Path.Combine(msPath, msName))
            End Get
        End Property
        Public Property Saved As Boolean
        Public ReadOnly Property Sheets As Sheets
            Get
                Return moSheets
            End Get
        End Property
        Public ReadOnly Property Worksheets As Sheets
            Get
                Return moSheets
            End Get
        End Property
        Public ReadOnly Property ActiveSheet As Object
            Get
                Return moActiveSheet
            End Get
        End Property
        Friend ReadOnly Property Window As Window
            Get
                Return moWindow
            End Get
        End Property
        Public ReadOnly Property Windows(Optional Index As Object = Nothing) As Object
            Get
                If Index Is Nothing Then Return New Window() {moWindow}
                Return moWindow
            End Get
        End Property

        Public Sub Activate()
            moApp.Activated(Me)
        End Sub

        Public Sub Save()
            If msPath = "" Then
                SaveAs(IO.Path.Combine(Environment.CurrentDirectory, msName & ".xlsx"))
                Return
            End If
            If moApp.RaiseWorkbookBeforeSave(Me, False) Then Return
            WriteFile(FullName, Nothing)
            Saved = True
        End Sub

        ''' <summary>FileFormat: 6 is CSV, 44 HTML and 60 ODS (plain exports); 51, 52 and the others are written as Open XML workbooks.</summary>
        Public Sub SaveAs(Optional Filename As Object = Nothing, Optional FileFormat As Object = Nothing, Optional Password As Object = Nothing,
                          Optional WriteResPassword As Object = Nothing, Optional ReadOnlyRecommended As Object = Nothing, Optional CreateBackup As Object = Nothing,
                          Optional AccessMode As Object = Nothing, Optional ConflictResolution As Object = Nothing, Optional AddToMru As Object = Nothing,
                          Optional TextCodepage As Object = Nothing, Optional TextVisualLayout As Object = Nothing, Optional Local As Object = Nothing)
            ' An omitted Filename becomes an empty path, which GetFullPath rejects with an
            ' ArgumentException, unlike Excel, which keeps the workbook's current name.
            Dim lsFull As String = IO.Path.GetFullPath(CStr(Filename).Replace("\"c, "/"c))
            If moApp.RaiseWorkbookBeforeSave(Me, True) Then Return
            WriteFile(lsFull, FileFormat)
            SetName(IO.Path.GetFileName(lsFull), IO.Path.GetDirectoryName(lsFull))
            Saved = True
        End Sub

        Private Sub WriteFile(lsFull As String, loFormat As Object)
            If (loFormat IsNot Nothing AndAlso CInt(loFormat) = 6) OrElse (loFormat Is Nothing AndAlso lsFull.EndsWith(".csv", StringComparison.OrdinalIgnoreCase)) Then
                WriteCsv(CType(moActiveSheet, Worksheet).moXl, lsFull)
            ElseIf loFormat IsNot Nothing AndAlso CInt(loFormat) = 44 Then
                PlainExport.WriteHtml(lsFull, moSheets.moList)
            ElseIf loFormat IsNot Nothing AndAlso CInt(loFormat) = 60 Then
                PlainExport.WriteOds(lsFull, moSheets.moList)
            Else
                ' ClosedXML reads the stream it last saved to when it saves again, so that stream stays open in memory.
                Dim loStream As New MemoryStream()
                moXl.SaveAs(loStream)
                File.WriteAllBytes(lsFull, loStream.ToArray())
            End If
        End Sub

        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing, Optional RouteWorkbook As Object = Nothing)
            ' An omitted SaveChanges closes without saving or asking, and no WorkbookBeforeClose
            ' event is raised, unlike Excel, which raises that event and prompts for unsaved
            ' changes when alerts are on.
            If SaveChanges IsNot Nothing AndAlso CBool(SaveChanges) Then
                If Filename IsNot Nothing Then SaveAs(Filename) Else Save()
            End If
            moApp.Books.Removed(Me)
            If moXl IsNot Nothing Then moXl.Dispose()
        End Sub

        Public ReadOnly Property Names As Names
            Get
                Return New Names(Me, Nothing)
            End Get
        End Property
        Public ReadOnly Property PivotCaches As PivotCaches
            Get
                Return New PivotCaches(Me)
            End Get
        End Property

        ''' <summary>Refreshes every query table and table query of every sheet.</summary>
        Public Sub RefreshAll()
            ' Only query tables and table queries are refreshed here; Excel's RefreshAll also
            ' refreshes pivot caches and other connections.
            For Each loSheet In moSheets.moList
                For Each loTable In loSheet.QueryTables.moList.Concat(loSheet.ListObjects.moList.Select(Function(l) CallByName(l, "QueryTable", CallType.Get)))
                    CallByName(loTable, "Refresh", CallType.Method, False)
                Next
            Next
        End Sub

        Public Sub ExportAsFixedFormat(Type As Object, Optional Filename As Object = Nothing, Optional Quality As Object = Nothing, Optional IncludeDocProperties As Object = Nothing,
                                       Optional IgnorePrintAreas As Object = Nothing, Optional From As Object = Nothing, Optional [To] As Object = Nothing,
                                       Optional OpenAfterPublish As Object = Nothing, Optional FixedFormatExtClassPtr As Object = Nothing)
            ' Type, Quality, From and To are ignored and every call goes to WritePdf, unlike
            ' Excel, where Type 1 asks for XPS and From and To limit the pages.
            PlainExport.WritePdf(CStr(Filename), moSheets.moList, IgnorePrintAreas)
        End Sub

        ''' <summary>One row a line, empty lines included, as Excel opens a CSV file.</summary>
        Private Shared Sub ReadCsv(loSheet As IXLWorksheet, lsFile As String)
            Dim laLines = File.ReadAllLines(lsFile)
            For liRow = 1 To laLines.Length
                If laLines(liRow - 1) = "" Then Continue For
                Using loParser As New FileIO.TextFieldParser(New StringReader(laLines(liRow - 1)))
                    loParser.SetDelimiters(",")
                    loParser.HasFieldsEnclosedInQuotes = True
                    Dim laFields = loParser.ReadFields()
                    For liCol = 0 To laFields.Length - 1
                        Dim ldNumber As Double
                        ' A field becomes a number or text only: a date-like field stays text,
                        ' unlike Excel, which turns it into a date.
                        If Double.TryParse(laFields(liCol), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, ldNumber) Then
                            loSheet.Cell(liRow, liCol + 1).Value = ldNumber
                        ElseIf laFields(liCol) <> "" Then
                            loSheet.Cell(liRow, liCol + 1).Value = laFields(liCol)
                        End If
                    Next
                End Using
            Next
        End Sub

        Private Shared Sub WriteCsv(loSheet As IXLWorksheet, lsFile As String)
            Dim loText As New Text.StringBuilder()
            Dim loUsed = loSheet.RangeUsed()
            If loUsed IsNot Nothing Then
                For liRow = 1 To loUsed.LastRow().RowNumber()
                    Dim laCells As New List(Of String)
                    For liCol = 1 To loUsed.LastColumn().ColumnNumber()
                        Dim lsText As String = loSheet.Cell(liRow, liCol).GetFormattedString()
                        If lsText.IndexOfAny({","c, """"c, ControlChars.Lf}) >= 0 Then lsText = """" & lsText.Replace("""", """""") & """"
                        laCells.Add(lsText)
                    Next
                    loText.AppendLine(String.Join(",", laCells))
                Next
            End If
            File.WriteAllText(lsFile, loText.ToString())
        End Sub
    End Class

    Public Class Sheets
        Implements IEnumerable
        Private ReadOnly moBook As Workbook
        Friend ReadOnly moList As New List(Of Worksheet)

        Friend Sub New(loBook As Workbook, Optional loSheets As IEnumerable(Of Worksheet) = Nothing)
            moBook = loBook
            If loSheets IsNot Nothing Then moList.AddRange(loSheets)
        End Sub
        Friend Sub Load()
            For Each loXl In moBook.moXl.Worksheets
                moList.Add(New Worksheet(moBook, loXl))
            Next
        End Sub
        Public ReadOnly Property Parent As Workbook
            Get
                Return moBook
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return moList.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Object) As Worksheet
            Get
                If TypeOf Index Is String Then
                    Dim loSheet = moList.FirstOrDefault(Function(s) String.Equals(s.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If loSheet Is Nothing Then Throw New IndexOutOfRangeException("Subscript out of range")
                    Return loSheet
                End If
                Return moList(CInt(Index) - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return moList.ToList().GetEnumerator()
        End Function
        Public WriteOnly Property Visible As Object
            Set(value As Object)
                moList.ForEach(Sub(s) s.Visible = value)
            End Set
        End Property

        ''' <summary>
        ''' Count is ignored, so one sheet is added, unlike Excel, which adds Count sheets; a chart
        ''' Type still gives a ClosedXML worksheet with only its Type set.
        ''' </summary>
        Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing, Optional Count As Object = Nothing, Optional Type As Object = Nothing) As Worksheet
            Dim liPos As Integer = Math.Max(0, moList.IndexOf(TryCast(moBook.ActiveSheet, Worksheet)))
            If Before IsNot Nothing Then liPos = moList.IndexOf(CType(Before, Worksheet))
            If After IsNot Nothing Then liPos = moList.IndexOf(CType(After, Worksheet)) + 1
            Dim liNo As Integer = moList.Count + 1
            While moList.Any(Function(s) s.Name.Equals("Sheet" & liNo, StringComparison.OrdinalIgnoreCase))
                liNo += 1
            End While
            Dim loSheet As New Worksheet(moBook, moBook.moXl.AddWorksheet("Sheet" & liNo, liPos + 1)) With {.Type = CType(If(Type, XlSheetType.xlWorksheet), XlSheetType)}
            moList.Insert(liPos, loSheet)
            loSheet.Activate()
            Return loSheet
        End Function

        Friend Sub Removed(loSheet As Worksheet)
            moList.Remove(loSheet)
            If moBook.moActiveSheet Is loSheet Then moBook.moActiveSheet = moList.FirstOrDefault()
        End Sub
    End Class

    Public Class Window
        Private ReadOnly moBook As Workbook
        Private mbVisible As Boolean = True
        Friend Sub New(loBook As Workbook)
            moBook = loBook
        End Sub
        Public Property Caption As Object
        ''' <summary>Hiding the active workbook's window makes another visible workbook active, or none.</summary>
        Public Property Visible As Boolean
            Get
                Return mbVisible
            End Get
            Set(value As Boolean)
                mbVisible = value
                Dim loApp = moBook.Application
                If Not value AndAlso loApp.moActive Is moBook Then
                    loApp.moActive = loApp.Books.moList.LastOrDefault(Function(w) w.Window.Visible)
                ElseIf value Then
                    loApp.moActive = moBook
                End If
            End Set
        End Property
        Default Public ReadOnly Property Item(Index As Object) As Window
            Get
                Return Me
            End Get
        End Property
        ''' <summary>The selected sheet tabs: the active sheet and any that Select(False) added.</summary>
        Public ReadOnly Property SelectedSheets As Sheets
            Get
                Return New Sheets(moBook, If(moBook.moSelected.Count > 0, moBook.moSelected, New List(Of Worksheet) From {CType(moBook.ActiveSheet, Worksheet)}))
            End Get
        End Property
        Public Sub Activate()
            moBook.Activate()
        End Sub
    End Class
End Namespace
