''' <summary>Right-click menu commands, through cEvsaNia under the OnAction names the menus give them.</summary>
Public Class MenuTests
    <Fact>
    Public Sub BrowseForFileAndFolderWriteTheAnswerIntoTheActiveCell()
        Host.Start()
        ' A1 starts as "old" and is the active cell.
        Dim loSheet = Host.OpenBook("browse.xlsx", "A1", "old").ActiveSheet
        ' The dialog is answered with OK and the path, which must end up in the active cell.
        Dialogs.Answer("OK", "/data/file.csv")
        Host.EvsaNia.BrowseForFile()
        Assert.Equal("/data/file.csv", loSheet.Range("A1").Value)
        ' Cancel must leave the cell as the earlier answer set it.
        Dialogs.Answer("Cancel")
        Host.EvsaNia.BrowseForFile()
        Assert.Equal("/data/file.csv", loSheet.Range("A1").Value)
        ' Selecting B1 first shows that the folder is written to whichever cell is active.
        loSheet.Range("B1").Select()
        Dialogs.Answer("OK", "/data")
        Host.EvsaNia.BrowseForFolder()
        Assert.Equal("/data", loSheet.Range("B1").Value)
    End Sub

    <Fact>
    Public Sub ResetUserVariablesReloadsTheParametersFromTheDatabase()
        Host.Start()
        ' FGetVar asks the user for an unknown variable; the queued answer supplies "typed".
        Dialogs.Answer("OK", "typed")
        Assert.Equal("typed", Host.EvsaNia.FGetVar("ResetMenuVar"))
        ' A parameter database is built: a tParameters sheet with a ParName header and one
        ' name/value row. It is saved under Home\EvsaNia as EvsaNiaDb.xlsx.
        Dim loDb = Host.Excel.Workbooks.Add()
        loDb.ActiveSheet.Name = "tParameters"
        loDb.ActiveSheet.Range("A1").Value = "ParName"
        loDb.ActiveSheet.Range("A2").Value = "ResetMenuVar"
        loDb.ActiveSheet.Range("B2").Value = "from database"
        loDb.SaveAs(Path.Combine(Host.Home, "EvsaNia", "EvsaNiaDb.xlsx"))
        loDb.Close()
        ' Yes confirms the reset, which must replace the typed value with the database one.
        Dialogs.Answer("Yes")
        Host.EvsaNia.PResetEvsaNiaUserVariables()
        Assert.Equal("from database", Host.EvsaNia.FGetVar("ResetMenuVar"))
    End Sub

    <Fact>
    Public Sub HelpCalculationAndManualMode()
        Host.Start()
        Dim loBook = Host.OpenBook("calc.xlsx")
        Host.EvsaNia.PHelp()
        ' PHelp hands the help address to the opener, which logs it in Home.
        Assert.Contains("http://help.example/addin", Eventually.FileText(Path.Combine(Host.Home, "xdg-open.log")))
        ' The added sheet becomes the active sheet.
        loBook.Sheets.Add()
        Dim loCalculated As New List(Of Object)
        Dim loHandler As Microsoft.Office.Interop.Excel.Application.SheetCalculateEventHandler = Sub(s) loCalculated.Add(s)
        AddHandler Host.Excel.SheetCalculate, loHandler
        Host.EvsaNia.PCalc()
        RemoveHandler Host.Excel.SheetCalculate, loHandler
        ' Exactly one SheetCalculate event, for the active sheet only.
        Assert.Same(loBook.ActiveSheet, Assert.Single(loCalculated))
        Host.EvsaNia.PSetCalculationManual()
        Assert.Equal(Microsoft.Office.Interop.Excel.XlCalculation.xlCalculationManual, Host.Excel.Calculation)
        ' Manual mode must also turn off calculation before save.
        Assert.False(Host.Excel.CalculateBeforeSave)
    End Sub

    <Fact>
    Public Sub CollapseAndExpandSendTheirKeys()
        Host.Start()
        Host.OpenBook("pivot-keys.xlsx")
        Host.EvsaNia.PDataStructureCollapse()
        Host.EvsaNia.PDataStructureExpand()
        ' The last two key sequences sent are Collapse's and then Expand's.
        Assert.Equal({"%UH2", "%UJ"}, Host.Excel.SentKeys.Skip(Host.Excel.SentKeys.Count - 2))
        Assert.True(Host.Excel.EnableEvents)
        ' Afterwards events are on again and the status bar is handed back with False.
        Assert.Equal(False, Host.Excel.StatusBar)
    End Sub

    <Fact>
    Public Sub OpenTheTemplateAndTheDatabase()
        Host.Start()
        ' The template is saved and closed so the open dialog can pick it from disk.
        Dim loTemplate = Host.OpenBook("template.xlsx")
        loTemplate.Close()
        Dialogs.Answer("OK", Path.Combine(Host.Home, "template.xlsx"))
        Host.EvsaNia.POpenTheBasicTemplate()
        Assert.Equal("template.xlsx", Host.Excel.ActiveWorkbook.Name)
        Host.EvsaNia.POpenEvsaNiaDB()
        ' With no EvsaNiaDB parameter defined, the command shows an error naming that parameter.
        Assert.Contains("Niezdefiniowany parametr 'EvsaNiaDB'", Dialogs.Seen.Last())
        ' Copying the template into place as EvsaNiaDb.xlsx gives the reset a database file to
        ' read.
        File.Copy(Path.Combine(Host.Home, "template.xlsx"), Path.Combine(Host.Home, "EvsaNia", "EvsaNiaDb.xlsx"))
        Dialogs.Answer("Yes")
        Host.EvsaNia.PResetEvsaNiaUserVariables()
        Host.EvsaNia.POpenEvsaNiaDB()
        Assert.Equal("EvsaNiaDb.xlsx", Host.Excel.ActiveWorkbook.Name)
    End Sub

    <Fact>
    Public Sub LibraryInfoBoxesSendYesToTheirSites()
        Host.Start()
        ' One Yes for each of the five info boxes, so each one sends its site to the opener.
        For liBox = 1 To 5
            Dialogs.Answer("Yes")
        Next
        ' The last row holds only "Info", with no library name.
        Dim loBook = Host.MakeScript("infos.xlsx", {"Selbeza.SQL", "Info"}, {"Selbeza.Access", "Info"}, {"Selbeza.Vba", "Info"}, {"Selbeza.Query", "Info"}, {"Info"})
        loBook.ActiveSheet.Range("A15").Font.Italic = True
        Host.EvsaNia.PStartScript0("ByUser=1")
        ' Five non-empty lines in the opener's log, one per box, read once "scriptsite" appears.
        Assert.Equal(5, Eventually.FileText(Path.Combine(Host.Home, "xdg-open.log"), "scriptsite").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Length)
    End Sub

    <Fact>
    Public Sub GroupOfSheetsListsLinksHidesUnhidesAndDeletes()
        Host.Start()
        ' The book gets Sheet1 with "one", "My Sheet" with "two", and a third sheet that is left
        ' active alone.
        Dim loBook = Host.OpenBook("group.xlsx", "A1", "one")
        Dim loSecond = loBook.Sheets.Add(After:=loBook.Sheets(1))
        loSecond.Name = "My Sheet"
        loSecond.Range("B2").Value = "two"
        Dim loOther = loBook.Sheets.Add(After:=loSecond)
        loOther.Activate()
        ' With a single sheet selected, hiding a group must refuse with the message below.
        Host.EvsaNia.pHideGroupOfSheets()
        Assert.Contains("To nie jest grupa.", Dialogs.Seen.Last())
        ' Type -4109 is Excel's chart-sheet type. The chart is selected together with My Sheet,
        ' and grouping must refuse without adding a sheet, leaving 4.
        loBook.Sheets.Add(Type:=-4109).Select()
        loSecond.Select(False)
        Host.EvsaNia.pMakeGroupOfSheets()
        Assert.Contains("Nie stworzono grupy arkuszy.", Dialogs.Seen.Last())
        Assert.Equal(4, loBook.Sheets.Count)
        ' Sheet1 and My Sheet are selected together, which forms a valid group.
        loBook.Sheets(1).Select()
        loSecond.Select(False)
        Host.EvsaNia.pMakeGroupOfSheets()
        Dim loGroup = Host.Excel.ActiveSheet
        ' The group sheet's name is GR_ followed by eight digits, an underscore and six digits.
        Assert.Matches("^GR_\d{8}_\d{6}$", loGroup.Name)
        ' The list's header sits in row 5, with one row per grouped sheet from row 6. Each row's
        ' hyperlink points to A1 of that sheet.
        Assert.Equal({"ID", "Worksheet", "Hyperlink", "A1", "1", "Sheet1", "Sheet1!A1", "2", "My Sheet"}, Host.Cells(loGroup, "A5", "B5", "C5", "D5", "A6", "B6", "C6", "A7", "B7"))
        ' Both grouped sheets are hidden (Visible 0), and the group sheet is moved to position 1.
        Assert.Equal({0, 0, 1}, {loBook.Sheets("Sheet1").Visible, loSecond.Visible, loGroup.Index})
        Assert.Equal({">>>", "<<<", "X"}, {loGroup.Buttons(1).Text, loGroup.Buttons(2).Text, loGroup.Buttons(3).Text})
        ' Following the second link must unhide My Sheet (Visible -1) and select its A1.
        loGroup.Hyperlinks(2).Follow()
        Assert.Equal({"-1", "My Sheet", "$A$1"}, {CStr(loSecond.Visible), Host.Excel.ActiveSheet.Name, Host.Excel.ActiveCell.Address})
        loGroup.Activate()
        ' The first button unhides the group's sheets, and the second hides them again.
        loGroup.Buttons(1).Click()
        Assert.Equal(-1, loBook.Sheets("Sheet1").Visible)
        loGroup.Buttons(2).Click()
        Assert.Equal({0, 0}, {loBook.Sheets("Sheet1").Visible, loSecond.Visible})
        ' After Yes, the X button unhides both sheets and deletes the group sheet. The count falls
        ' from 5 back to 4.
        Dialogs.Answer("Yes")
        loGroup.Buttons(3).Click()
        Assert.Equal({"-1", "-1", "4"}, {CStr(loBook.Sheets("Sheet1").Visible), CStr(loSecond.Visible), CStr(loBook.Sheets.Count)})
    End Sub

    <Fact>
    Public Sub GroupOfAnOpenedBookTakesItsActiveSheetAndIsSavedWithItsLinksAndTabColour()
        Host.Start()
        Dim lsFile = Path.Combine(Host.Home, "group-saved.xlsx")
        Dim loBook = Host.OpenBook("group-saved.xlsx")
        ' The book is saved with two sheets and reopened, so the group is made in a workbook
        ' opened from a file.
        loBook.Sheets.Add(After:=loBook.Sheets(1))
        loBook.Save()
        loBook.Close()
        loBook = Host.Excel.Workbooks.Open(lsFile)
        ' Sheet2 joins the selection while Sheet1 stays active, grouping both.
        loBook.Sheets(2).Select(False)
        Host.EvsaNia.pMakeGroupOfSheets()
        Dim lsGroup As String = Host.Excel.ActiveSheet.Name
        loBook.Save()
        loBook.Close()
        Dim loGroup = Host.Excel.Workbooks.Open(lsFile).Sheets(lsGroup)
        Assert.Equal({"Sheet1", "Sheet2"}, Host.Cells(loGroup, "B6", "B7"))
        ' After saving and reopening, the link targets carry quoted sheet names.
        Assert.Equal({"'Sheet1'!A1", "'Sheet2'!A1"}, {loGroup.Hyperlinks(1).SubAddress, loGroup.Hyperlinks(2).SubAddress})
        Assert.Equal(10498160, loGroup.Tab.Color)
    End Sub

    <Fact>
    Public Sub PasteSpecialPastesTheCopiedValuesOnly()
        Host.Start()
        ' B1 = A1*3 evaluates to 6.
        Dim loSheet = Host.OpenBook("paste.xlsx", "A1", "2", "B1", "=A1*3").ActiveSheet
        loSheet.Range("A1:B1").Copy()
        loSheet.Range("D1").Select()
        Host.EvsaNia.PasteSpecialOnlyValues()
        ' E1 must hold the value 6 with no formula, so its Formula reads "6".
        Assert.Equal({"2", "6", "6"}, {CStr(loSheet.Range("D1").Value), CStr(loSheet.Range("E1").Value), loSheet.Range("E1").Formula})
    End Sub

    <Fact>
    Public Sub ClearFieldSumsTurnsOffSubtotalsAndSetsTheTabularLayout()
        Host.Start()
        Dim loBook = Host.OpenBook("pivot.xlsx", "A1", "Region", "B1", "Amount", "A2", "North", "B2", "5")
        ' A pivot named Sales built from A1:B2 is placed at D1.
        Dim loPivot = loBook.PivotCaches.Create(1, "Sheet1!A1:B2").CreatePivotTable("D1", "Sales")
        Host.EvsaNia.ClearFieldSums()
        Assert.Equal({False, False}, {loPivot.PivotFields("Region").Subtotals(0), loPivot.PivotFields("Amount").Subtotals(0)})
        ' Layout 1 is the tabular layout, and InGridDropZones True reads back as -1.
        Assert.Equal({1, -1}, {CInt(loPivot.Layout), CInt(loPivot.InGridDropZones)})
    End Sub


    <Fact>
    Public Sub GetPivotDataOnAnOdbcPivotBecomesAnOdbcFunctionAndTheWizardGoesToThePivot()
        Host.Start()
        Dim lsConnection = Database.Make("sales.db")
        Dim loSheet = Host.OpenBook("pivot-odbc.xlsx").ActiveSheet
        ' The pivot cache reads an ODBC query that has a line break before FROM.
        Dim loCache = loSheet.Parent.PivotCaches.Create(2)
        loCache.Connection = "ODBC;" & lsConnection
        loCache.CommandText = "select region, amount, day" & vbLf & "from sales"
        Dim loPivot = loCache.CreatePivotTable("D1", "Sales")
        ' region becomes a row field and amount a page field filtered to 10.5. amount is also
        ' summed as a data field.
        loPivot.PivotFields("region").Orientation = 1
        loPivot.PivotFields("amount").Orientation = 3
        loPivot.PivotFields("amount").CurrentPage = "10.5"
        loPivot.AddDataField(loPivot.PivotFields("amount"), "Sum of amount", -4157)
        loPivot.RefreshTable()
        loSheet.Range("H1").Select()
        ' Entering GETPIVOTDATA on this pivot must turn the formula into AFnOdbc. The pivot's
        ' query is wrapped as subquery t, the item North becomes a WHERE condition, and the page
        ' filter becomes AND amount=10.5.
        loSheet.Range("H1").Formula = "=GETPIVOTDATA(""amount"",$D$1,""region"",""North"")"
        Assert.Equal("=AFnOdbc(""" & lsConnection & """,""SELECT SUM(`amount`) ""&""FROM (select region ""&"", amount ""&"", day ""&""FROM sales) t ""&""WHERE `region`='North' ""&""AND `amount`=10.5"")", loSheet.Range("H1").Formula)
        ' The wizard's prompt is answered with E2. The keys sent then point back to the active
        ' cell H1.
        Dialogs.Answer("OK", "E2")
        Host.EvsaNia.WizardGetDataOdbcFromPivot()
        Assert.Equal("={F5}'Sheet1'!$H$1{ENTER}{ENTER}", Host.Excel.SentKeys.Last())
        loSheet.Range("J1").Select()
        ' $A$20 holds no pivot, so a warning names the failed PivotTable lookup. The typed formula
        ' is left unchanged.
        loSheet.Range("J1").Formula = "=GETPIVOTDATA(""amount"",$A$20)"
        Assert.Equal("EvsaNia|#GPDTGDO0:Unable to get the PivotTable property of the Range class|Warning", Dialogs.Seen.Last())
        Assert.Equal("=GETPIVOTDATA(""amount"",$A$20)", loSheet.Range("J1").Formula)
    End Sub
End Class
