''' <summary>The parsing rules that the worksheet functions and script rows rest on (mFunctions).</summary>
Public Class RuleTests
    <Fact>
    Public Sub ParValueHandlesSpacesCaseEscapedSeparatorsAndOddSeparators()
        ' The text covers spaces around a name, a trailing space before ";", an escaped "\;", an
        ' upper-case name, an empty value, and a line feed in place of a separator.
        Dim lsPars = "Path = C:\a ; text=x\;y;  MODE=2;Empty=;" & vbLf & "Next=7"
        ' Names match regardless of case. The value keeps the space before ";". Empty and missing
        ' names both give "".
        Assert.Equal({"C:\a ", "x;y", "2", "", "7", ""}, {"Path", "Text", "mode", "Empty", "Next", "Missing"}.Select(Function(n) CStr(EvsaNia.mFunctions.FGetParValue(n, lsPars, ";"))))
        ' Only whole names match, so "ode" does not find MODE.
        Assert.Equal("", EvsaNia.mFunctions.FGetParValue("ode", lsPars, ";"))
        ' OddParSeparator=| makes "|" inside values come back as the real separator ";".
        Assert.Equal("a;b", EvsaNia.mFunctions.FGetParValue("List", "OddParSeparator=|;List=a|b", ";"))
        Assert.Equal("1", EvsaNia.mFunctions.FGetParValue("A", "A=1,B=2", ","))
    End Sub

    <Fact>
    Public Sub PartFromAddressSplitsBookSheetAndRange()
        Host.Start()
        Host.OpenBook("active.xlsx")
        Dim laParts = {"WBK", "SHT", "RNG"}
        ' A full address yields book, sheet and range.
        Assert.Equal({"Book 1.xlsx", "Data", "B4:G12"}, laParts.Select(Function(p) CStr(EvsaNia.mFunctions.FGetPartFromAddress(p, "[Book 1.xlsx]Data!B4:G12"))))
        ' A missing book part falls back to the active book.
        Assert.Equal({"active.xlsx", "Data", "B4"}, laParts.Select(Function(p) CStr(EvsaNia.mFunctions.FGetPartFromAddress(p, "Data!B4"))))
        ' A missing range part falls back to A1.
        Assert.Equal({"active.xlsx", "Data", "A1"}, laParts.Select(Function(p) CStr(EvsaNia.mFunctions.FGetPartFromAddress(p, "Data"))))
    End Sub

    <Fact>
    Public Sub RegexpPatternsMatchIntoAColumnAndReplaceInTurn()
        ' The third argument replaces "id=" with "#" in each match. Matches come back one per row
        ' in column 0.
        Dim laMatches = EvsaNia.mFunctions.FRegexpPatternsToMatch("id=1, id=22", "id=\d+", "id=(:)#")
        Assert.Equal({"#1", "#22"}, {laMatches(0, 0), laMatches(1, 0)})
        ' No match gives an array whose first dimension has UBound -1.
        Assert.Equal(-1, UBound(EvsaNia.mFunctions.FRegexpPatternsToMatch("none", "\d", ""), 1))
        ' Pattern/replacement pairs are expected to apply in turn, and "\n" in a replacement
        ' becomes a line feed.
        Assert.Equal("a-b" & vbLf & "b C", EvsaNia.mFunctions.FRegexpPatternsToReplace("a b c", "^a\s(:)a-b\n c(:)C"))
        ' A pattern with no replacement part deletes its matches.
        Assert.Equal("xyz", EvsaNia.mFunctions.FRegexpPatternsToReplace("x1y2z", "\d"))
        Assert.Equal("A", EvsaNia.mFunctions.FRegexpPatternsToReplace("a", "a[afrt]A"))
        ' An invalid pattern gives a "#0:" text instead of an array.
        Assert.StartsWith("#0:", EvsaNia.mFunctions.FRegexpPatternsToMatch("x", "(", ""))
    End Sub

    <Fact>
    Public Sub TextVariablesAndMessagesAreFilledIn()
        Host.Start()
        Host.OpenBook("rules.xlsx")
        ' Keys match regardless of case, and every occurrence is filled in.
        Assert.Equal("Sheet Sheet1 of rules.xlsx and Sheet1", EvsaNia.mFunctions.FCorrectTextVariable("Sheet {{activesheet_name}} of {{ACTIVEWORKBOOK_NAME}} and {{ACTIVESHEET_NAME}}"))
        ' A lone "{{" with no closing braces is left as it is.
        Assert.Equal("no {{ keys", EvsaNia.mFunctions.FCorrectTextVariable("no {{ keys"))
        Host.SetVariable("pv1", "one")
        Host.SetVariable("psEN", "EN {{pv1}}{{/}}{{psApplSelbezaName}} {{other}}")
        Host.SetVariable("psPL", "PL {{pv1}}")
        ' psLanguage is not set yet, and the Polish text psPL is expected.
        Assert.Equal("PL one", EvsaNia.mFunctions.FMB())
        Host.SetVariable("psLanguage", "EN")
        ' {{/}} becomes vbCr, {{psApplSelbezaName}} gives EvsaNia, and the unknown {{other}} stays
        ' as it is.
        Assert.Equal("EN one" & vbCr & "EvsaNia {{other}}", EvsaNia.mFunctions.FMB())
        ' Puts the language back to PL.
        Host.SetVariable("psLanguage", "PL")
    End Sub
End Class
