''' <summary>The script engine's rules (mStartScript), run through cEvsaNia.PStartScript0 on a script sheet.</summary>
Public Class ScriptEngineTests
    Private Const SM As String = "Selbeza.ScriptManager"

    <Fact>
    Public Sub RowsRunDownToTheFirstEmptyAAndColourTheirStatuses()
        Host.Start()
        Dim loBook = Host.MakeScript("engine.xlsx",
            {SM, "", "Start"},
            {"# only a comment"},
            {SM, "", "Message", "Format=4;Text=hello"},
            {SM, "", "Bogus"},
            {SM, "", "Message", "Format=4;Text=skipped"})
        Dim loSheet = loBook.ActiveSheet
        loSheet.Range("A15").Font.Italic = True
        loSheet.Range("E20").Value = "old"
        Rnd(-1) : Randomize(2)
        Host.EvsaNia.PStartScript0("ByUser=1")
        Assert.Matches("^\d\d:\d\d\.\d+$", loSheet.Range("E11").Value)
        Assert.Equal({4, 4, 6, 3, 4, 3}, Enumerable.Range(11, 6).Select(Function(r) CInt(loSheet.Range("E" & r).Interior.ColorIndex)))
        Assert.Equal(".", loSheet.Range("E12").Value)
        Assert.Equal("hello", loSheet.Range("E13").Value)
        Assert.Equal("#1SMC:Nieznane polecenie!", loSheet.Range("E14").Value)
        Assert.Equal(".", loSheet.Range("E15").Value)
        Assert.Matches("^ \d\d:\d\d\.\d+$", loSheet.Range("E16").Value)
        Assert.Null(loSheet.Range("E20").Value)
    End Sub
End Class
