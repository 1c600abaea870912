' Does Excel's part for EvsaNia, and no more: starts the Excel stand-in, loads the add-in workbook
' EvsaNia.xlam (its macros are a cEvsaNia made with CreateObject), opens the workbook, runs one job,
' prints what it returned, saves the workbook and ends the add-in.
'
'   Example WORKBOOK [JOB [ARGUMENT...]]
' JOB is a cEvsaNia member, such as PStartScript0. A worksheet function is written TARGET=NAME, such as
' B2:C4=FGetVar: TARGET is Application.Caller and the result goes into those cells as Excel puts it.
' An ARGUMENT written @A1:C3 is that range of the active sheet; @A1:B3,D1:E4 is an array of such ranges.
Imports Microsoft.Office.Interop

Module Program
    Function Main(args() As String) As Integer
        If args.Length = 0 Then
            Console.WriteLine("usage: Example WORKBOOK [JOB [ARGUMENT...]]")
            Return 2
        End If
        Dim loExcel As New Excel.Application()
        Dim loAddIn = loExcel.Workbooks.Open(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EvsaNia.xlam"))
        loAddIn.Macros = CreateObject("EvsaNia.EvsaNia")
        loAddIn.Macros.PStartSelbeza()
        Dim loBook = loExcel.Workbooks.Open(args(0))
        If args.Length > 1 Then
            Dim lsJob As String = args(1), loTarget As Object = Nothing
            If lsJob.Contains("=") Then
                loTarget = loBook.ActiveSheet.Range(lsJob.Substring(0, lsJob.IndexOf("="c)))
                lsJob = lsJob.Substring(lsJob.IndexOf("="c) + 1)
                loExcel.Caller = loTarget
            End If
            Dim laArgs = args.Skip(2).Select(Function(a) Argument(loBook.ActiveSheet, a)).ToArray()
            Dim loResult = CallByName(loAddIn.Macros, lsJob, CallType.Method, laArgs)
            If loTarget IsNot Nothing Then PutIntoCells(loTarget, loResult)
            Console.WriteLine(Show(loResult))
        End If
        ' A job may have closed the workbook (AutoClose=1, PPublication).
        If CType(loExcel.Workbooks, IEnumerable).Cast(Of Object).Contains(loBook) Then loBook.Save()
        loAddIn.Macros.PEndSelbeza()
        Return 0
    End Function

    ''' <summary>A range of the sheet for @A1:C3, an array of ranges for @A1:B3,D1:E4 (as a ParamArray hands them on), else the text.</summary>
    Function Argument(loSheet As Object, lsArg As String) As Object
        If Not lsArg.StartsWith("@") Then Return lsArg
        Dim laAreas = lsArg.Substring(1).Split(","c)
        If laAreas.Length = 1 Then Return loSheet.Range(laAreas(0))
        Return laAreas.Select(Function(a) loSheet.Range(a)).ToArray()
    End Function

    ''' <summary>As Excel fills an array formula: an array from its first element on, #N/A where it ends, a single value in every cell.</summary>
    Sub PutIntoCells(loTarget As Object, loResult As Object)
        Dim laResult As Array = TryCast(loResult, Array)
        For liRow = 1 To loTarget.Rows.Count
            For liCol = 1 To loTarget.Columns.Count
                Dim loValue As Object = loResult
                If laResult IsNot Nothing AndAlso laResult.Rank = 2 Then
                    Dim liR = laResult.GetLowerBound(0) + liRow - 1, liC = laResult.GetLowerBound(1) + liCol - 1
                    loValue = If(liR <= laResult.GetUpperBound(0) And liC <= laResult.GetUpperBound(1), laResult.GetValue(liR, liC), "#N/A")
                ElseIf laResult IsNot Nothing Then
                    Dim liC = laResult.GetLowerBound(0) + liCol - 1
                    loValue = If(liC <= laResult.GetUpperBound(0), laResult.GetValue(liC), "#N/A")
                End If
                loTarget.Cells(liRow, liCol).Value = loValue
            Next
        Next
    End Sub

    Function Show(loResult As Object) As String
        Dim laResult As Array = TryCast(loResult, Array)
        If laResult Is Nothing Then Return CStr(loResult)
        If laResult.Rank = 1 Then Return String.Join(vbTab, laResult.Cast(Of Object))
        Dim loLines As New List(Of String)
        For liRow = laResult.GetLowerBound(0) To laResult.GetUpperBound(0)
            Dim loCells As New List(Of String)
            For liCol = laResult.GetLowerBound(1) To laResult.GetUpperBound(1)
                loCells.Add(CStr(laResult.GetValue(liRow, liCol)))
            Next
            loLines.Add(String.Join(vbTab, loCells))
        Next
        Return String.Join(vbLf, loLines)
    End Function
End Module
