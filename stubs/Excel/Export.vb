' Stand-in for Excel's rendering: Excel is the renderer, so a "printed" sheet is a plain PDF of its cells' text.
Imports System.Text

Namespace Microsoft.Office.Interop.Excel
    Public Class PageSetup
        Private ReadOnly moXl As ClosedXML.Excel.IXLWorksheet
        Friend Sub New(loXl As ClosedXML.Excel.IXLWorksheet)
            moXl = loXl
        End Sub
        ''' <summary>Kept in the sheet's own page setup, so that the workbook saves it.</summary>
        Public Property PrintArea As String
            Get
                ' Areas come back without dollar signs, as A1:C10, where Excel gives absolute
                ' addresses such as $A$1:$C$10.
                Return String.Join(",", moXl.PageSetup.PrintAreas.Select(Function(a) a.RangeAddress.ToStringRelative()))
            End Get
            Set(value As String)
                moXl.PageSetup.PrintAreas.Clear()
                If value <> "" Then moXl.PageSetup.PrintAreas.Add(value)
            End Set
        End Property
    End Class

    Partial Friend NotInheritable Class PlainExport
        ''' <summary>One page a sheet, the sheet's name on top and its used cells (its print area, unless ignored) below, in Helvetica.</summary>
        Friend Shared Sub WritePdf(lsFile As String, laSheets As IEnumerable(Of Worksheet), loIgnorePrintAreas As Object)
            Dim loObjects As New List(Of String) From {"<< /Type /Catalog /Pages 2 0 R >>", Nothing, "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>"}
            Dim loKids As New List(Of String)
            For Each loSheet In laSheets
                ' Each sheet gets one A4 page, its text starting 800 points up with 12-point
                ' leading, so lines after about the 67th fall below the page, where Excel would go
                ' on to further pages.
                Dim loText As New StringBuilder("BT /F1 10 Tf 40 800 Td 12 TL")
                For Each lsLine In {loSheet.Name, ""}.Concat(loSheet.TextLines(loIgnorePrintAreas Is Nothing OrElse Not CBool(loIgnorePrintAreas)))
                    loText.Append(" (" & lsLine.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)").Replace(vbTab, "    ") & ") '")
                Next
                loText.Append(" ET")
                loObjects.Add("<< /Length " & PdfText.Latin1Length(loText.ToString()) & " >>" & vbLf & "stream" & vbLf & loText.ToString() & vbLf & "endstream")
                loObjects.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & loObjects.Count & " 0 R >>")
                loKids.Add(loObjects.Count & " 0 R")
            Next
            loObjects(1) = "<< /Type /Pages /Kids [" & String.Join(" ", loKids) & "] /Count " & loKids.Count & " >>"
            Dim loPdf As New StringBuilder("%PDF-1.4" & vbLf)
            Dim loOffsets As New List(Of Integer)
            For liObject = 0 To loObjects.Count - 1
                loOffsets.Add(PdfText.Latin1Length(loPdf.ToString()))
                loPdf.Append((liObject + 1) & " 0 obj" & vbLf & loObjects(liObject) & vbLf & "endobj" & vbLf)
            Next
            Dim liXref As Integer = PdfText.Latin1Length(loPdf.ToString())
            loPdf.Append("xref" & vbLf & "0 " & (loObjects.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each liOffset In loOffsets
                loPdf.Append(liOffset.ToString("0000000000") & " 00000 n " & vbLf)
            Next
            loPdf.Append("trailer << /Size " & (loObjects.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & liXref & vbLf & "%%EOF" & vbLf)
            IO.File.WriteAllBytes(lsFile.Replace("\"c, "/"c), PdfText.Latin1.GetBytes(loPdf.ToString()))
        End Sub
    End Class

    Friend Module PdfText
        Friend ReadOnly Latin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)
        Friend Function Latin1Length(lsText As String) As Integer
            Return Latin1.GetByteCount(lsText)
        End Function
    End Module
End Namespace
