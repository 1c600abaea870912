' Stand-in for Excel's Application: a host program, so no UI and no calculation engine of its own.
' Workbooks are kept through ClosedXML. Early-bound like the interop type; everything it hands out is late-bound.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Interop.Excel
    <ComVisible(True), ProgId("Excel.Application")>
    Public Class Application
        ''' <summary>The running instance that GetObject(, "Excel.Application") attaches to.</summary>
        Public Shared Running As Application
        Private moWorkbooks As Workbooks
        Friend moActive As Workbook
        Private moAddIns As New List(Of Workbook)
        Public ReadOnly SentKeys As New List(Of String)
        ''' <summary>The objects that serve the macros of workbooks by file name, as a workbook's VBA project would; Workbooks.Open hands each to its workbook.</summary>
        Public ReadOnly MacroServers As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Scheduled As New List(Of KeyValuePair(Of Date, String))

        Public Event SheetBeforeDoubleClick(Sh As Object, Target As Object, ByRef Cancel As Boolean)
        Public Event SheetChange(Sh As Object, Target As Object)
        Public Event SheetActivate(Sh As Object)
        Public Event SheetCalculate(Sh As Object)
        Public Event WorkbookBeforeSave(Wb As Object, SaveAsUI As Boolean, ByRef Cancel As Boolean)
        Public Event WorkbookOpen(Wb As Object)
        Public Event WorkbookActivate(Wb As Object)
        Public Event SheetFollowHyperlink(Sh As Object, Target As Object)
        Public Event NewWorkbook(Wb As Object)
        Public Event SheetPivotTableUpdate(Sh As Object, Target As Object)

        Public Sub New()
            If Running Is Nothing Then Running = Me
            moWorkbooks = New Workbooks(Me)
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return Me
            End Get
        End Property
        Public ReadOnly Property Name As String = "Microsoft Excel"
        ''' <summary>
        ''' Always 16.0, whatever is installed.
        ''' </summary>
        Public ReadOnly Property Version As String = "16.0"
        ''' <summary>
        ''' ScreenUpdating, DisplayAlerts and StatusBar are only stored, so changing them has no
        ''' effect on display or prompts here.
        ''' </summary>
        Public Property ScreenUpdating As Boolean = True
        Public Property DisplayAlerts As Boolean = True
        Public Property EnableEvents As Boolean = True
        Public Property StatusBar As Object = False
        Private miCalculation As XlCalculation = XlCalculation.xlCalculationAutomatic
        ''' <summary>Only a mode of XlCalculation is taken, as in Excel.</summary>
        Public Property Calculation As XlCalculation
            Get
                Return miCalculation
            End Get
            Set(value As XlCalculation)
                If Not [Enum].IsDefined(GetType(XlCalculation), value) Then Throw New COMException("Unable to set the Calculation property of the Application class")
                miCalculation = value
            End Set
        End Property
        Public Property CalculateBeforeSave As Boolean = True
        Public Property CutCopyMode As Object = False
        Friend Copied As Range
        Public Property DataEntryMode As Object = Constants.xlOff
        Public Property EnableCancelKey As XlEnableCancelKey = XlEnableCancelKey.xlInterrupt
        Public Property CalculationInterruptKey As XlCalculationInterruptKey = XlCalculationInterruptKey.xlAnyKey
        ''' <summary>The cells of the worksheet function that runs; the host sets it.</summary>
        Public Property Caller As Object
        Public ReadOnly Property CommandBars As Object = New CommandBars

        Public ReadOnly Property Workbooks As Object
            Get
                Return moWorkbooks
            End Get
        End Property
        Friend ReadOnly Property Books As Workbooks
            Get
                Return moWorkbooks
            End Get
        End Property
        ''' <summary>The add-in workbook whose code runs: the first add-in loaded.</summary>
        Public ReadOnly Property ThisWorkbook As Object
            Get
                Return moAddIns.FirstOrDefault()
            End Get
        End Property
        Friend ReadOnly Property AddIns As List(Of Workbook)
            Get
                Return moAddIns
            End Get
        End Property
        Public ReadOnly Property ActiveWorkbook As Object
            Get
                Return moActive
            End Get
        End Property
        Public ReadOnly Property ActiveWindow As Object
            Get
                Return If(moActive Is Nothing, Nothing, moActive.Window)
            End Get
        End Property
        Public ReadOnly Property ActiveSheet As Object
            Get
                Return If(moActive Is Nothing, Nothing, moActive.ActiveSheet)
            End Get
        End Property
        Public ReadOnly Property ActiveCell As Object
            Get
                Dim loSheet As Worksheet = TryCast(ActiveSheet, Worksheet)
                Return If(loSheet Is Nothing, Nothing, loSheet.ActiveCell)
            End Get
        End Property
        Public ReadOnly Property Selection As Object
            Get
                Dim loSheet As Worksheet = TryCast(ActiveSheet, Worksheet)
                Return If(loSheet Is Nothing, Nothing, loSheet.Selection)
            End Get
        End Property
        Public ReadOnly Property Sheets As Object
            Get
                Return If(moActive Is Nothing, Nothing, moActive.Sheets)
            End Get
        End Property
        Public ReadOnly Property Worksheets As Object
            Get
                Return Sheets
            End Get
        End Property
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Object
            Get
                Return CType(ActiveSheet, Worksheet).Range(Cell1, Cell2)
            End Get
        End Property

        ''' <summary>Runs "'Book'!Macro" on the object that serves that workbook's macros.</summary>
        Public Function Run(Macro As Object, ParamArray Args() As Object) As Object
            Dim lsMacro As String = CStr(Macro)
            Dim liBang As Integer = lsMacro.LastIndexOf("!"c)
            Dim loBook As Workbook = Nothing
            If liBang > 0 Then
                Dim lsBook As String = lsMacro.Substring(0, liBang).Trim("'"c)
                lsMacro = lsMacro.Substring(liBang + 1)
                loBook = FindWorkbook(lsBook)
                If loBook Is Nothing AndAlso IO.File.Exists(lsBook) Then loBook = moWorkbooks.Open(lsBook)
            Else
                loBook = moWorkbooks.Cast(Of Workbook)().Concat(moAddIns).FirstOrDefault(Function(w) MacroOf(w, lsMacro) IsNot Nothing)
            End If
            If loBook Is Nothing OrElse loBook.Macros Is Nothing Then
                Throw New COMException("Cannot run the macro '" & CStr(Macro) & "'. The macro may not be available in this workbook or all macros may be disabled.")
            End If
            Return CallByName(loBook.Macros, lsMacro, CallType.Method, Args)
        End Function
        ''' <summary>The procedure of that name (any case) that serves the workbook's macros, if any.</summary>
        Private Shared Function MacroOf(loBook As Workbook, lsMacro As String) As System.Reflection.MethodInfo
            If loBook.Macros Is Nothing Then Return Nothing
            Return loBook.Macros.GetType().GetMethod(lsMacro, System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance)
        End Function

        ''' <summary>
        ''' Excel calls an add-in's worksheet function when a formula that uses it is entered. The arguments are evaluated
        ''' (text, numbers, TRUE and FALSE, DATE(y,m,d) as a date serial, a reference as its value), and a function that takes
        ''' one argument gets them all as one array, as the add-in workbook's ParamArray wrapper hands them on.
        ''' </summary>
        Friend Sub CallAddInFunction(loCell As Range, lsFormula As String)
            Dim loMatch = Regex.Match(lsFormula, "^=\s*([A-Za-z_][\w.]*)\((.*)\)\s*$", RegexOptions.Singleline)
            If Not loMatch.Success Then Return
            For Each loAddIn In moAddIns
                Dim loMethod = MacroOf(loAddIn, loMatch.Groups(1).Value)
                If loMethod Is Nothing OrElse loMethod.ReturnType Is GetType(Void) Then Continue For
                Dim laArgs = SplitArguments(loMatch.Groups(2).Value).Select(Function(a) Argument(loCell.moSheet, a)).ToArray()
                Dim loCaller = Caller
                Caller = loCell
                Try
                    ' The value the function returns is discarded and is not written into the
                    ' cell, where Excel would show it.
                    If loMethod.GetParameters().Length = 1 And laArgs.Length <> 1 Then loMethod.Invoke(loAddIn.Macros, {laArgs}) Else CallByName(loAddIn.Macros, loMethod.Name, CallType.Method, laArgs)
                Finally
                    Caller = loCaller
                End Try
                Return
            Next
        End Sub
        Private Shared Function SplitArguments(lsText As String) As List(Of String)
            Dim loArgs As New List(Of String)
            Dim liDepth = 0, liStart = 0, lbQuoted = False
            For liPos = 0 To lsText.Length - 1
                Select Case lsText(liPos)
                    Case """"c : lbQuoted = Not lbQuoted
                    Case "("c : If Not lbQuoted Then liDepth += 1
                    Case ")"c : If Not lbQuoted Then liDepth -= 1
                    Case ","c
                        If Not lbQuoted And liDepth = 0 Then
                            loArgs.Add(lsText.Substring(liStart, liPos - liStart).Trim())
                            liStart = liPos + 1
                        End If
                End Select
            Next
            If lsText.Trim() <> "" Then loArgs.Add(lsText.Substring(liStart).Trim())
            Return loArgs
        End Function
        Private Shared Function Argument(loSheet As Worksheet, lsArgument As String) As Object
            Dim ldNumber As Double
            Dim loDate = Regex.Match(lsArgument, "^DATE\((\d+),(\d+),(\d+)\)$", RegexOptions.IgnoreCase)
            If lsArgument.StartsWith("""") Then Return lsArgument.Substring(1, lsArgument.Length - 2).Replace("""""", """")
            If Double.TryParse(lsArgument, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, ldNumber) Then Return ldNumber
            If lsArgument.ToUpperInvariant() = "TRUE" Or lsArgument.ToUpperInvariant() = "FALSE" Then Return lsArgument.ToUpperInvariant() = "TRUE"
            If loDate.Success Then Return New Date(CInt(loDate.Groups(1).Value), CInt(loDate.Groups(2).Value), CInt(loDate.Groups(3).Value)).ToOADate()
            Return loSheet.Range(lsArgument).Value()
        End Function

        Friend Function FindWorkbook(lsName As String) As Workbook
            Return moWorkbooks.Cast(Of Workbook)().Concat(moAddIns).FirstOrDefault(Function(w) String.Equals(w.Name, IO.Path.GetFileName(lsName), StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Schedules a Run of the procedure; RunDue runs what is due, as Excel's idle loop would.</summary>
        Public Sub OnTime(EarliestTime As Object, Procedure As String, Optional LatestTime As Object = Nothing, Optional Schedule As Object = True)
            ' LatestTime is ignored, so a late procedure still runs when RunDue reaches it,
            ' instead of being skipped as Excel does.
            Dim loItem As New KeyValuePair(Of Date, String)(CDate(EarliestTime), Procedure)
            ' Unscheduling an entry that is not there does nothing here, where Excel raises an
            ' error.
            If Schedule Is Nothing OrElse CBool(Schedule) Then Scheduled.Add(loItem) Else Scheduled.Remove(loItem)
        End Sub

        Public Sub RunDue(ldNow As Date)
            For Each loItem In Scheduled.Where(Function(s) s.Key <= ldNow).ToList()
                Scheduled.Remove(loItem)
                Run(loItem.Value)
            Next
        End Sub

        ''' <summary>Keys sent to Excel are recorded, since there is no keyboard to send them to.</summary>
        Public Sub SendKeys(Keys As Object, Optional Wait As Object = Nothing)
            SentKeys.Add(CStr(Keys))
        End Sub

        Public Function Intersect(Arg1 As Object, Arg2 As Object) As Object
            ' Only two ranges are taken, where Excel's Intersect takes up to 30.
            Return CType(Arg1, Range).Intersect(CType(Arg2, Range))
        End Function

        Public Sub Calculate()
            For Each loBook As Workbook In moWorkbooks
                For Each loSheet As Worksheet In loBook.Sheets
                    loSheet.Calculate()
                Next
            Next
        End Sub

        ''' <summary>There is no calculation engine, so marking a function volatile changes nothing.</summary>
        Public Sub Volatile(Optional Volatile As Object = True)
        End Sub

        Public Property Visible As Boolean

        ''' <summary>Excel's own dialogs are a plain text prompt here. Type 8 takes a cell address and gives the Range; Cancel gives False.</summary>
        Public Function InputBox(Prompt As String, Optional Title As Object = Nothing, Optional [Default] As Object = Nothing, Optional Left As Object = Nothing,
                                 Optional Top As Object = Nothing, Optional HelpFile As Object = Nothing, Optional HelpContextID As Object = Nothing, Optional Type As Object = Nothing) As Object
            Dim lsAnswer As String = Interaction.InputBox(Prompt, If(Title Is Nothing, "Input", CStr(Title)), If([Default] Is Nothing, "", CStr([Default])))
            ' An empty answer counts as Cancel and gives False, whereas Excel returns False only
            ' for Cancel and otherwise the empty text.
            If lsAnswer = "" Then Return False
            ' Types other than 8 are ignored, so a number asked for with Type 1 comes back as
            ' text.
            If Type IsNot Nothing AndAlso CInt(Type) = 8 Then Return CType(ActiveSheet, Worksheet).Parse(lsAnswer.TrimStart("="c))
            Return lsAnswer
        End Function
        Public Function GetOpenFilename(Optional FileFilter As Object = Nothing, Optional FilterIndex As Object = Nothing, Optional Title As Object = Nothing,
                                        Optional ButtonText As Object = Nothing, Optional MultiSelect As Object = Nothing) As Object
            ' FileFilter, FilterIndex, ButtonText and MultiSelect are ignored, so a single path
            ' comes back even where Excel would return an array.
            Dim lsAnswer As String = Interaction.InputBox(If(Title Is Nothing, "Open", CStr(Title)), "Open")
            Return If(lsAnswer = "", CObj(False), lsAnswer)
        End Function
        Public ReadOnly Property FileDialog(FileDialogType As MsoFileDialogType) As Object
            Get
                ' The dialog type asked for is not passed on.
                Return New FileDialog()
            End Get
        End Property

        Public Sub [Goto](Optional Reference As Object = Nothing, Optional Scroll As Object = Nothing)
            ' Scroll is ignored.
            Dim loTarget As Range = If(TypeOf Reference Is Range, CType(Reference, Range), CType(ActiveSheet, Worksheet).Parse(CStr(Reference)))
            loTarget.Select()
        End Sub

        Public Sub Quit()
            ' Every workbook is closed unsaved without a prompt, whereas Excel asks about unsaved
            ' changes while DisplayAlerts is True.
            For Each loBook In moWorkbooks.Cast(Of Workbook)().ToList()
                loBook.Close(False)
            Next
            moAddIns.Clear()
            If Running Is Me Then Running = Nothing
        End Sub

        Friend Sub Activated(loBook As Workbook)
            moActive = loBook
            If EnableEvents Then RaiseEvent WorkbookActivate(loBook)
        End Sub
        Friend Sub RaiseWorkbookOpen(loBook As Workbook)
            If EnableEvents Then RaiseEvent WorkbookOpen(loBook)
        End Sub
        Friend Sub RaiseNewWorkbook(loBook As Workbook)
            If EnableEvents Then RaiseEvent NewWorkbook(loBook)
        End Sub
        Friend Sub RaiseSheetActivate(loSheet As Object)
            If EnableEvents Then RaiseEvent SheetActivate(loSheet)
        End Sub
        Friend Sub RaiseSheetChange(loSheet As Object, loTarget As Range)
            If EnableEvents Then RaiseEvent SheetChange(loSheet, loTarget)
        End Sub
        Friend Sub RaiseSheetCalculate(loSheet As Object)
            If EnableEvents Then RaiseEvent SheetCalculate(loSheet)
        End Sub
        Friend Function RaiseWorkbookBeforeSave(loBook As Workbook, lbSaveAsUI As Boolean) As Boolean
            Dim lbCancel As Boolean = False
            If EnableEvents Then RaiseEvent WorkbookBeforeSave(loBook, lbSaveAsUI, lbCancel)
            Return lbCancel
        End Function
        Public Function DoubleClick(loTarget As Range) As Boolean
            Dim lbCancel As Boolean = False
            loTarget.Select() ' the double-clicked cell becomes the active cell first
            If EnableEvents Then RaiseEvent SheetBeforeDoubleClick(loTarget.Worksheet, loTarget, lbCancel)
            Return lbCancel
        End Function
        Friend Sub RaiseSheetFollowHyperlink(loSheet As Object, loTarget As Object)
            If EnableEvents Then RaiseEvent SheetFollowHyperlink(loSheet, loTarget)
        End Sub
        Friend Sub RaiseSheetPivotTableUpdate(loSheet As Object, loTarget As Object)
            If EnableEvents Then RaiseEvent SheetPivotTableUpdate(loSheet, loTarget)
        End Sub
    End Class
End Namespace
