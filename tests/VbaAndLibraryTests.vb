''' <summary>Selbeza.Vba rows (mVba with PArrayDataIntoASheet) and "X Library" rows (mForeignLibrary).</summary>
Public Class VbaAndLibraryTests
    ''' <summary>The user's macros of macros.xlsm, as its VBA project would hold them.</summary>
    Public Class UserMacros
        ''' <summary>
        ''' Returns a 2x3 array: the header T, x, y and one row r holding the two arguments.
        ''' </summary>
        Public Function Table(a As String, b As String) As Object
            Return New Object(,) {{"T", "x", "y"}, {"r", a, b}}
        End Function
        Public Function Hello() As Object
            Return "hello"
        End Function
        ''' <summary>
        ''' The value returned here is what the script writes as the row's status in E11.
        ''' </summary>
        Public Function Info4EvsaNia() As Object
            Return "macros for tests"
        End Function
    End Class

    ''' <summary>
    ''' Opens and closes macros.xlsm so the file exists, registers UserMacros as its macro server,
    ''' and returns its full path for the script rows.
    ''' </summary>
    Private Shared Function MacroBook() As String
        Host.OpenBook("macros.xlsm").Close()
        Host.Excel.MacroServers("macros.xlsm") = New UserMacros()
        Return Host.Home & "\macros.xlsm"
    End Function

    <Fact>
    Public Sub VbaRowRunsTheMacroPastesItsTableAndClosesTheBookItOpened()
        Host.Start()
        Dim lsMacros = MacroBook()
        ' Set before the run and checked after it, showing that the row leaves the calculation
        ' mode as it found it.
        Host.Excel.Calculation = Microsoft.Office.Interop.Excel.XlCalculation.xlCalculationAutomatic
        ' Arg1 and Arg2 become the macro's arguments a and b. The table lands at Out!B2, and
        ' Result names B2:D3.
        Dim loBook = Host.RunScript("vba.xlsx", 2, {"Selbeza.Vba", lsMacros, "Table", "Arg1=1;Arg2=2;PasteTo=[vba.xlsx]Out!B2;Name=Result"})
        Dim loOut = loBook.Sheets("Out")
        Assert.Equal({"T", "x", "y", "r", "1", "2"}, {"B2", "C2", "D2", "B3", "C3", "D3"}.Select(Function(a) CStr(loOut.Range(a).Value)))
        Assert.Equal("$B$2:$D$3", loOut.Range("Result").Address)
        Assert.Equal("macros for tests", loBook.Sheets("Sheet1").Range("E11").Value)
        ' The macro book was closed before the run, so the row opened it and must have closed it
        ' again.
        Assert.DoesNotContain("macros.xlsm", CType(Host.Excel.Workbooks, IEnumerable).Cast(Of Object).Select(Function(b) CStr(b.Name)))
        Assert.Equal(Microsoft.Office.Interop.Excel.XlCalculation.xlCalculationAutomatic, Host.Excel.Calculation)
    End Sub

    <Fact>
    Public Sub PasteOptionsTransposeUnpivotLabelClearAndRefuseTheScriptColumns()
        Host.Start()
        Dim lsMacros = MacroBook()
        ' MakeScript only writes the rows; the script runs later, after the Labels sheet has been
        ' prepared.
        Dim loBook = Host.MakeScript("paste.xlsx",
            {"Selbeza.Vba", lsMacros, "Table", "Arg1=1;Arg2=2;PasteTo=Out!A1;Transpose=1;Clear=0"},
            {"Selbeza.Vba", lsMacros, "Table", "Arg1=1;Arg2=2;PasteTo=Out!E1;UnPivot=1;Clear=0"},
            {"Selbeza.Vba", lsMacros, "Hello", ">=Out!J1;AddLabels=1;Clear=0"},
            {"Selbeza.Vba", lsMacros, "Hello", "PasteTo=Labels!C5+"},
            {"Selbeza.Vba", lsMacros, "Hello", "PasteTo=Sheet1!B20"},
            {"Selbeza.Vba", lsMacros, "Hello", "Clear=0"},
            {"Selbeza.Vba", lsMacros, "Hello", "PasteTo=Sheet1!H1"})
        loBook.Sheets.Add().Name = "Labels"
        ' The old block is larger than the one-cell result, so any leftover cells show whether the
        ' default clear ran.
        loBook.Sheets("Labels").Range("C5:D7").Value = "old"
        loBook.Sheets("Sheet1").Activate()
        ' Resets and seeds the VBA random generator, so any random values drawn during the run are
        ' the same on every run.
        Rnd(-1) : Randomize(2)
        Host.EvsaNia.PStartScript0("ByUser=1")
        Dim loOut = loBook.Sheets("Out")
        ' Transpose turns the 2x3 table into 3x2: T and r head the first row, and y and 2 end up
        ' in row 3.
        Assert.Equal({"T", "r", "y", "2"}, {"A1", "B1", "A3", "B3"}.Select(Function(a) CStr(loOut.Range(a).Value)))
        ' UnPivot writes a header running from TblId to Value in E1:H1, with one row per value
        ' below it.
        Assert.Equal({"TblId", "Value", "T", "r", "y", "2"}, {"E1", "H1", "E2", "F2", "G3", "H3"}.Select(Function(a) CStr(loOut.Range(a).Value)))
        ' The ">=" shorthand targets J1, and AddLabels puts the label F1 above the single value.
        Assert.Equal({"F1", "hello"}, {loOut.Range("J1").Value, loOut.Range("J2").Value})
        ' Without Clear=0, the old cells around C5 are cleared, leaving only the new value.
        Assert.Equal({"hello", Nothing, Nothing}, {loBook.Sheets("Labels").Range("C5").Value, loBook.Sheets("Labels").Range("D5").Value, loBook.Sheets("Labels").Range("C6").Value})
        Assert.Null(loBook.Sheets("Sheet1").Range("B20").Value)
        ' Pastes into columns A:F of the script sheet are refused with a message, and a row with
        ' no target reports that the value was not pasted.
        Assert.StartsWith("#Wklejanie wartości w kolumny 'A:F'", loBook.Sheets("Sheet1").Range("E15").Value)
        Assert.StartsWith("#Wartość funkcji użytkownika nie została wklejona", loBook.Sheets("Sheet1").Range("E16").Value)
        ' H1 lies outside A:F, so it receives the value, and the script cells stay intact.
        Assert.Equal({"hello", "Selbeza.Vba", "Hello"}, Host.Cells(loBook.Sheets("Sheet1"), "H1", "A11", "C17"))
        ' Only Sheet1, Out and Labels exist, so the row with no target added no sheet.
        Assert.Equal(3, loBook.Sheets.Count)
    End Sub

    <Fact>
    Public Sub LibraryRowCallsPublicFunctionAndPastesItsResult()
        Host.Start()
        ' Each row names a library, an object, a command and parameters. Arg1 becomes the third
        ' argument of PublicFunction.
        Dim loBook = Host.RunScript("lib.xlsx", 2, {"Tally Library", "apples", "count", "Arg1=3;PasteTo=Out!H2"}, {"Tally Library", "pears", "note", ""}, {"Missing Library", "x", "y", ""},
                                    {"Tally Library", "plums", "table", "Arg1=5;PasteTo=Table!A1"}, {"Tally Library", "figs", "table", "PasteTo=Sheet1!B20"}, {"Tally Library", "kiwis", "fail", ""})
        Dim loSheet = loBook.Sheets("Sheet1")
        Assert.Equal("apples:count:3", loBook.Sheets("Out").Range("H2").Value)
        Assert.Equal({"plums", "5"}, Host.Cells(loBook.Sheets("Table"), "A1", "B1"))
        Assert.StartsWith("#Wklejanie wartości w kolumny 'A:F'", loSheet.Range("E15").Value)
        ' A result starting with "#" is written as the status with the "#" removed.
        Assert.Equal("Done pears", loSheet.Range("E12").Value)
        ' An unknown library gives a "#1FLC" status that names its .dll.
        Assert.StartsWith("#1FLC: Biblioteka Missing.dll nie jest", loSheet.Range("E13").Value)
        ' An exception thrown by the library becomes a "#0FLC:" status carrying the exception's
        ' message.
        Assert.Equal("#0FLC:no kiwis", loSheet.Range("E16").Value)
    End Sub
End Class

Namespace Global.Tally
    ''' <summary>A user's library, made by CreateObject("Tally.Tally") for a "Tally Library" row.</summary>
    Public Class Tally
        ''' <summary>
        ''' Dispatches on the command: note returns a "#"-prefixed text, table returns a 1x2 array,
        ''' and fail throws. Any other command joins the three arguments with colons.
        ''' </summary>
        Public Function PublicFunction(lsObject As String, lsCommand As String, lsArgument As String) As Object
            If lsCommand = "note" Then Return "#Done " & lsObject
            If lsCommand = "table" Then Return New Object(,) {{lsObject, lsArgument}}
            If lsCommand = "fail" Then Throw New InvalidOperationException("no " & lsObject)
            Return lsObject & ":" & lsCommand & ":" & lsArgument
        End Function
    End Class
End Namespace
