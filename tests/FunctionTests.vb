''' <summary>Rules of the project's functions that the first commit called and did not hold.</summary>
Public Class FunctionTests
    <Fact>
    Public Sub ConvertTableTakesTheWordsOfThePasteOptions()
        Dim laTable(,) As Object = {{"T", "c1", "c2"}, {"r1", 1, 2}}
        Dim laTransposed = EvsaNia.mFunctions.FConvertTable(laTable, "Transpose=1")
        Assert.Equal("c2", laTransposed(2, 0))
        Dim laUnpivoted = EvsaNia.mFunctions.FConvertTable(laTable, "UnPivot=1;Transpose=1")
        Assert.Equal({"TblId", "RowId", "ColId", "Value"}, Enumerable.Range(0, 4).Select(Function(i) laUnpivoted(0, i)))
        Assert.Equal(2, laUnpivoted(2, 3))
        Dim laLabelled = EvsaNia.mFunctions.FConvertTable(laTable, "AddLabels=1")
        Assert.Equal({"F1", "F2", "F3"}, Enumerable.Range(0, 3).Select(Function(i) laLabelled(0, i)))
        Assert.Equal("r1", laLabelled(2, 0))
        Assert.Equal("F1", EvsaNia.mFunctions.FConvertTable("x", "AddLabels=1")(0, 0))
        Assert.Same(laTable, EvsaNia.mFunctions.FConvertTable(laTable, "Transpose=yes"))
    End Sub

    <Fact>
    Public Sub S2fMakesOneTableRowForEachPart()
        Assert.Equal("<tr><td>A</td><td>B</td></tr><tr><td>1</td><td></td></tr>", EvsaNia.mFunctions.s2f(";\A\B;\1\"))
    End Sub

    <Fact>
    Public Sub SaveToFileAppendsWithAAndReplacesOtherwise()
        Dim lsFile = Path.GetTempFileName()
        EvsaNia.mFunctions.SaveToFile(lsFile, "one", "W")
        EvsaNia.mFunctions.SaveToFile(lsFile, "two", "A")
        Assert.Equal({"one", "two"}, File.ReadAllLines(lsFile))
        EvsaNia.mFunctions.SaveToFile(lsFile, "three", "W")
        Assert.Equal({"three"}, File.ReadAllLines(lsFile))
    End Sub

    <Fact>
    Public Sub ExternalFileDataGivesTheRangeAsAOneBasedTable()
        Host.Start()
        Dim loBook = Host.Excel.Workbooks.Add()
        loBook.ActiveSheet.Name = "tParameters"
        loBook.ActiveSheet.Range("A1").Value = "ParName"
        loBook.ActiveSheet.Range("B2").Value = "7"
        loBook.SaveAs(Path.Combine(Host.Home, "ext.xlsx"))
        loBook.Close()
        Dim laData = EvsaNia.mExcelObjects.AFnExternalFileData(Host.Home, "ext.xlsx", "tParameters", "A1:B3")
        Assert.Equal({1, 3, 1, 2}, {LBound(laData, 1), UBound(laData, 1), LBound(laData, 2), UBound(laData, 2)})
        Assert.Equal("ParName", laData(1, 1))
        Assert.Equal(7.0, laData(2, 2))
        Assert.StartsWith("#0:", EvsaNia.mExcelObjects.AFnExternalFileData(Host.Home, "none.xlsx", "tParameters", "A1:B3"))
    End Sub
End Class
