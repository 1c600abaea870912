' Stand-in for Access's engine (ADOX.Catalog, DAO.DBEngine.36/.120, Access.Application), a host program.
' An Access database file here is an SQLite database, reached through the SQLite ODBC driver. A catalog
' of an Excel workbook lists its sheets as Sheet$ tables, with the first row as columns; a catalog of a folder
' (the text driver's source) lists its .csv and .txt files.
Imports System.Data.Odbc
Imports System.Runtime.InteropServices
Imports System.Xml.Linq

Namespace ADOX
    <ComVisible(True), ProgId("ADOX.Catalog")>
    Public Class Catalog
        Private msSource As String

        ''' <summary>The file named by Data Source= in an OLE DB connection string.</summary>
        Friend Shared Function DataSource(lsConnection As String) As String
            Dim loMatch = Text.RegularExpressions.Regex.Match(lsConnection, "Data Source=([^;]*)", Text.RegularExpressions.RegexOptions.IgnoreCase)
            If Not loMatch.Success Then Throw New COMException("No Data Source in the connection string.")
            Return Scripting.FileSystemObject.Local(loMatch.Groups(1).Value.Trim())
        End Function

        ''' <summary>Makes the empty database file and returns an open connection to it.</summary>
        Public Function Create(ConnectString As String) As ADODB.Connection
            ' Unlike ADOX, whose Create also makes the new connection the catalog's
            ' ActiveConnection, this Create leaves the catalog without a source, so Tables fails
            ' until ActiveConnection is set.
            Dim lsFile = DataSource(ConnectString)
            If IO.File.Exists(lsFile) Then Throw New COMException("Database already exists.")
            Dim loConnection As New ADODB.Connection()
            loConnection.Open(Engine.OdbcString(lsFile))
            loConnection.Execute("PRAGMA user_version = 1")
            Return loConnection
        End Function

        Public Property ActiveConnection As Object
            Get
                ' ADOX hands back the Connection object here, but this stub gives the resolved
                ' file or folder path instead.
                Return msSource
            End Get
            Set(value As Object)
                msSource = DataSource(CStr(value))
                If Not IO.File.Exists(msSource) And Not IO.Directory.Exists(msSource) Then Throw New COMException("Could not find file '" & msSource & "'.")
            End Set
        End Property

        ''' <summary>
        ''' This plain list cannot be indexed by table name, unlike ADOX's Tables collection.
        ''' </summary>
        Public ReadOnly Property Tables As List(Of Table)
            Get
                If msSource.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase) Or msSource.EndsWith(".xlsm", StringComparison.OrdinalIgnoreCase) Then
                    Using loBook As New ClosedXML.Excel.XLWorkbook(msSource)
                        Return loBook.Worksheets.Select(Function(s) New Table(s.Name & "$", s.FirstRowUsed()?.CellsUsed().Select(Function(c) New Column(c.GetString(), If(c.CellBelow().DataType = ClosedXML.Excel.XLDataType.Number, 5, 202))).ToList())).ToList()
                    End Using
                End If
                ' A folder is the text driver's source: each delimited file is a table (sales.csv as sales#csv), its first line the columns.
                If IO.Directory.Exists(msSource) Then
                    Return IO.Directory.GetFiles(msSource).Where(Function(f) f.EndsWith(".csv", StringComparison.OrdinalIgnoreCase) Or f.EndsWith(".txt", StringComparison.OrdinalIgnoreCase)).
                        Select(Function(f) New Table(IO.Path.GetFileName(f).Replace("."c, "#"c), If(IO.File.ReadLines(f).FirstOrDefault(), "").Split(","c).Select(Function(c) New Column(c.Trim().Trim(""""c), 202)).ToList())).ToList()
                End If
                Dim loTables As New List(Of Table)
                Using loOdbc As New OdbcConnection(Engine.OdbcString(msSource))
                    loOdbc.Open()
                    Dim loNames As New List(Of String)
                    Using loCommand As New OdbcCommand("SELECT name FROM sqlite_master WHERE type = 'table' ORDER BY name", loOdbc), loReader = loCommand.ExecuteReader()
                        While loReader.Read()
                            loNames.Add(loReader.GetString(0))
                        End While
                    End Using
                    For Each lsName In loNames
                        Dim loColumns As New List(Of Column)
                        Using loCommand As New OdbcCommand("SELECT name, type FROM pragma_table_info(?)", loOdbc)
                            loCommand.Parameters.AddWithValue("table", lsName)
                            Using loReader = loCommand.ExecuteReader()
                                While loReader.Read()
                                    loColumns.Add(New Column(loReader.GetString(0), Engine.AdoType(loReader.GetString(1))))
                                End While
                            End Using
                        End Using
                        loTables.Add(New Table(lsName, loColumns))
                    Next
                End Using
                Return loTables
            End Get
        End Property
    End Class

    Public Class Table
        Friend Sub New(lsName As String, loColumns As List(Of Column))
            Name = lsName
            Columns = If(loColumns, New List(Of Column))
        End Sub
        Public ReadOnly Property Name As String
        ''' <summary>
        ''' Every table reports TABLE, while ADOX also reports types such as VIEW and SYSTEM TABLE.
        ''' </summary>
        Public ReadOnly Property Type As String = "TABLE"
        Public ReadOnly Property Columns As List(Of Column)
    End Class

    Public Class Column
        Friend Sub New(lsName As String, liType As Integer)
            Name = lsName
            Type = liType
        End Sub
        Public ReadOnly Property Name As String
        ''' <summary>ADO's DataTypeEnum: 202 text, 7 date, 5 double, 3 integer.</summary>
        Public ReadOnly Property Type As Integer
    End Class

    Friend NotInheritable Class Engine
        Friend Shared Function OdbcString(lsFile As String) As String
            Return "Driver=SQLite3;Database=" & lsFile
        End Function
        Friend Shared Function AdoType(lsType As String) As Integer
            Select Case lsType.ToUpperInvariant()
                Case "INTEGER", "INT", "LONG" : Return 3
                Case "REAL", "DOUBLE", "FLOAT", "NUMERIC" : Return 5
                Case "DATE", "DATETIME" : Return 7
                Case Else : Return 202
            End Select
        End Function
    End Class
End Namespace

Namespace DAO
    <ComVisible(True), ProgId("DAO.DBEngine.36")>
    Public Class DBEngine36
        ''' <summary>Writes a compacted copy of the database to the destination.</summary>
        Public Sub CompactDatabase(SrcName As String, DstName As String, Optional DstLocale As Object = Nothing, Optional Options As Object = Nothing, Optional SrcLocale As Object = Nothing)
            ' DstLocale, Options and SrcLocale are ignored, so a locale or encryption change that
            ' DAO would make does not happen here.
            Dim lsDestination = Scripting.FileSystemObject.Local(DstName)
            If IO.File.Exists(lsDestination) Then Throw New COMException("Database already exists.")
            IO.File.Copy(Scripting.FileSystemObject.Local(SrcName), lsDestination)
            Using loOdbc As New OdbcConnection(ADOX.Engine.OdbcString(lsDestination)), loCommand As New OdbcCommand("VACUUM", loOdbc)
                loOdbc.Open()
                loCommand.ExecuteNonQuery()
            End Using
        End Sub
    End Class

    <ComVisible(True), ProgId("DAO.DBEngine.120")>
    Public Class DBEngine120
        Inherits DBEngine36
    End Class
End Namespace

Namespace Access
    <ComVisible(True), ProgId("Access.Application")>
    Public Class Application
        Private msDatabase As String

        Public Function NewCurrentDatabase(filepath As String, Optional FileFormat As Object = Nothing, Optional Template As Object = Nothing) As Object
            ' FileFormat and Template are ignored.
            Dim loConnection = New ADOX.Catalog().Create("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filepath)
            loConnection.Close()
            msDatabase = Scripting.FileSystemObject.Local(filepath)
            Return Nothing
        End Function
        Public Sub OpenCurrentDatabase(filepath As String, Optional Exclusive As Object = Nothing, Optional bstrPassword As Object = Nothing)
            ' Exclusive and bstrPassword are ignored.
            msDatabase = Scripting.FileSystemObject.Local(filepath)
            If Not IO.File.Exists(msDatabase) Then Throw New COMException("Could not find file '" & filepath & "'.")
        End Sub
        Public Sub CloseCurrentDatabase()
            msDatabase = Nothing
        End Sub

        ''' <summary>Each repeated child of the root is a record of the table that it names; its child elements are the fields.
        ''' ImportOptions 0 makes the tables only, 1 makes them and adds the data, 2 adds the data to tables that exist.</summary>
        Public Sub ImportXML(DataSource As String, Optional ImportOptions As Integer = 1)
            Dim loXml = XDocument.Load(Scripting.FileSystemObject.Local(DataSource))
            Using loOdbc As New OdbcConnection(ADOX.Engine.OdbcString(msDatabase))
                loOdbc.Open()
                For Each loGroup In loXml.Root.Elements().GroupBy(Function(e) e.Name.LocalName)
                    Dim loFields = loGroup.SelectMany(Function(r) r.Elements().Select(Function(f) f.Name.LocalName)).Distinct().ToList()
                    If ImportOptions <> 2 Then
                        Using loCommand As New OdbcCommand("CREATE TABLE """ & loGroup.Key & """ (" & String.Join(", ", loFields.Select(Function(f) """" & f & """ TEXT")) & ")", loOdbc)
                            loCommand.ExecuteNonQuery()
                        End Using
                    End If
                    If ImportOptions = 0 Then Continue For
                    For Each loRecord In loGroup
                        Using loCommand As New OdbcCommand("INSERT INTO """ & loGroup.Key & """ (" & String.Join(", ", loFields.Select(Function(f) """" & f & """")) & ") VALUES (" & String.Join(", ", loFields.Select(Function(f) "?")) & ")", loOdbc)
                            For Each lsField In loFields
                                loCommand.Parameters.AddWithValue(lsField, If(CObj(loRecord.Element(lsField)?.Value), DBNull.Value))
                            Next
                            loCommand.ExecuteNonQuery()
                        End Using
                    Next
                Next
            End Using
        End Sub
        ''' <summary>
        ''' Option_ is ignored, and Quit only forgets the current database.
        ''' </summary>
        Public Sub Quit(Optional Option_ As Object = Nothing)
            msDatabase = Nothing
        End Sub
    End Class
End Namespace
