''' <summary>The add-in's start and end, and a start of the script on a sheet that is no script, through cEvsaNia as EvsaNia.xlam calls it.</summary>
Public Class StartTests
    ''' <summary>
    ''' Looks up a command bar of the running Excel by name, for the menu asserts below.
    ''' </summary>
    Private Shared Function Bar(lsName As String) As Object
        Return Host.Excel.CommandBars(lsName)
    End Function

    <Fact>
    Public Sub StartMakesTheHiddenInfoWorkbookAddsTheMenusAndRunsAsDemo()
        Host.Start()
        ' Start shows a welcome dialog that mentions the demo mode; the dialog's title and text
        ' are recorded joined by "|".
        Assert.Contains(Dialogs.Seen, Function(s) s.StartsWith("EvsaNia (C) SELBEZA 2016+|Witamy w EvsaNia!") And s.Contains("wersją DEMO"))
        ' The first workbook is the hidden info book. Its window is hidden and carries a fixed
        ' caption, and its active sheet holds three lines of text in A1:A3.
        Dim loHidden = Host.Excel.Workbooks(1)
        Assert.False(loHidden.Windows(1).Visible)
        Assert.Equal("PozostawTenSkoroszytOtwarty", loHidden.Windows(1).Caption)
        Assert.Equal("Informacja", loHidden.ActiveSheet.Name)
        Assert.StartsWith("Wiadomość EvsaNia dla tych", loHidden.ActiveSheet.Range("A1").Value)
        Assert.StartsWith("To jest wyłącznie", loHidden.ActiveSheet.Range("A2").Value)
        Assert.StartsWith("Ten skoroszyt nie zawiera makr", loHidden.ActiveSheet.Range("A3").Value)
        ' The add-in's entry is the last control of the Cell bar, so its nested item is reached
        ' through the current count.
        Dim liBefore As Integer = Bar("Cell").Controls.Count
        Assert.Equal("PasteSpecialOnlyValues", Bar("Cell").Controls(liBefore).Controls(1).Controls(1).OnAction)
        Assert.Equal("pMakeGroupOfSheets", Bar("Ply").Controls(Bar("Ply").Controls.Count).OnAction)
        Assert.Equal("ClearFieldSums", Bar("PivotTable Context Menu").Controls(1).Controls(2).OnAction)
        Assert.Equal("GetDefFromQuery", Bar("List Range Popup").Controls(1).Controls(1).OnAction)
        For Each lsBar In {"Column", "Row"}
            Assert.Equal("&EvsaNia ...", Bar(lsBar).Controls(1).Caption)
        Next
        ' A second start adds one more control to the Cell bar instead of reusing the existing
        ' one.
        Host.EvsaNia.PStartSelbeza()
        Assert.Equal(liBefore + 1, Bar("Cell").Controls.Count)
    End Sub

    <Fact>
    Public Sub EndClosesEveryWorkbookAndQuits()
        Host.Start()
        Host.OpenBook("end.xlsx")
        Host.EvsaNia.PEndSelbeza()
        Assert.Equal(0, Host.Excel.Workbooks.Count)
        ' After the end, no Excel instance is left running.
        Assert.Null(Microsoft.Office.Interop.Excel.Application.Running)
    End Sub

    <Fact>
    Public Sub ScriptStartOnAnEmptySheetLeavesItAndTellsTheUser()
        Host.Start()
        Dim loBook = Host.OpenBook("plain.xlsx", "A1", "title", "B11", "not a library")
        ' Without ByUser=1, a sheet that is not a script is left untouched and no dialog beyond
        ' the welcome appears.
        Host.EvsaNia.PStartScript0("")
        Assert.Null(loBook.ActiveSheet.Range("E11").Value)
        Assert.Equal(1, Dialogs.Seen.Count)
        ' With ByUser=1, the same check tells the user that the sheet is not a valid program
        ' sheet, and still nothing is written to E11.
        Host.EvsaNia.PStartScript0("ByUser=1")
        Assert.Contains(Dialogs.Seen, Function(s) s.StartsWith("EvsaNia (DEMO)|") And s.Contains("nie jest poprawnym arkuszem programu"))
        Assert.Null(loBook.ActiveSheet.Range("E11").Value)
    End Sub
End Class
