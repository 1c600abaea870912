Imports Microsoft.Office.Interop

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Does Excel's part, as the example host does: one Excel stand-in for the whole run (the add-in's
''' poExcelApp attaches to it once), the add-in workbook EvsaNia.xlam whose macros are a cEvsaNia made
''' with CreateObject, and HOME (EvsaNia.runsettings) emptied for each start.
''' </summary>
Public NotInheritable Class Host
    Public Shared ReadOnly Excel As New Excel.Application()
    Public Shared AddIn As Object
    Public Shared EvsaNia As Object
    Public Shared Home As String

    ''' <summary>
    ''' The stand-ins of Windows programs (cmd.exe, ftp.exe, the desktop's opener) go first on PATH. Mono's HttpListener (the
    ''' WebServer's) reads the system code page once, which fails after AngleSharp (the HTML stand-ins) registers the Windows
    ''' code pages, so it reads it now.
    ''' </summary>
    Shared Sub New()
        Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(GetType(Net.HttpListener).Assembly.GetType("System.Net.HttpListenerRequestUriBuilder").TypeHandle)
        Environment.SetEnvironmentVariable("PATH", Path.Combine(Program.Root, "stubs", "path") & ":" & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    ''' <summary>Starts the add-in as Excel does when it opens it; the demo welcome is answered with OK.</summary>
    Public Shared Sub Start()
        Dialogs.Reset()
        Excel.Quit()
        Excel.EnableEvents = True ' a new Excel session starts with its events on
        Microsoft.Office.Interop.Excel.Application.Running = Excel
        Home = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        ' A program that an earlier test started in the background (the opener, a shell command) may still be
        ' writing there, so the folder is emptied again until it is gone.
        For liTry = 1 To 20
            Try
                If Directory.Exists(Home) Then Directory.Delete(Home, True)
                Exit For
            Catch loError As IOException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Directory.CreateDirectory(Path.Combine(Home, "EvsaNia"))
        AddIn = Excel.Workbooks.Open(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EvsaNia.xlam"))
        EvsaNia = CreateObject("EvsaNia.EvsaNia")
        AddIn.Macros = EvsaNia
        EvsaNia.PStartSelbeza()
    End Sub

    ''' <summary>Sets a public variable of the add-in (mDeclarations), found by reflection so that no test touches the module before the Excel stand-in runs.</summary>
    Public Shared Sub SetVariable(lsName As String, loValue As Object)
        GetType(EvsaNia.cEvsaNia).Assembly.GetType("EvsaNia.mDeclarations").GetField(lsName).SetValue(Nothing, loValue)
    End Sub

    ''' <summary>A script workbook made by the test: each row (library, object, command, parameters) from row 11, then the script started as the user starts it (ByUser=1), with the demo draws made repeatable by the seed.</summary>
    Public Shared Function RunScript(lsName As String, liSeed As Integer, ParamArray laRows()() As String) As Object
        Dim loBook = MakeScript(lsName, laRows)
        Rnd(-1)
        Randomize(liSeed)
        EvsaNia.PStartScript0("ByUser=1")
        Return loBook
    End Function
    Public Shared Function MakeScript(lsName As String, ParamArray laRows()() As String) As Object
        Dim loBook = OpenBook(lsName)
        For liRow = 0 To laRows.Length - 1
            For liCol = 0 To laRows(liRow).Length - 1
                loBook.ActiveSheet.Cells(11 + liRow, liCol + 1).Value = laRows(liRow)(liCol)
            Next
        Next
        Return loBook
    End Function

    ''' <summary>The cells' values as text, empty for a blank cell.</summary>
    Public Shared Function Cells(loSheet As Object, ParamArray laAddresses() As String) As String()
        Return laAddresses.Select(Function(a) CStr(loSheet.Range(a).Value & "")).ToArray()
    End Function

    ''' <summary>A workbook made by the test and opened as the user would open it.</summary>
    Public Shared Function OpenBook(lsName As String, ParamArray laCells() As String) As Object
        Dim loBook = Excel.Workbooks.Add()
        For liCell = 0 To laCells.Length - 1 Step 2
            loBook.ActiveSheet.Range(laCells(liCell)).Value = laCells(liCell + 1)
        Next
        Dim lsFile = Path.Combine(Home, lsName)
        loBook.SaveAs(lsFile)
        loBook.Close()
        Return Excel.Workbooks.Open(lsFile)
    End Function
End Class
