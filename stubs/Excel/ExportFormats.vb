' Stand-in for Excel's HTML (FileFormat 44) and OpenDocument (60) saving: plain exports of the cells' text.
Imports System.IO.Compression
Imports System.Net
Imports System.Text

Namespace Microsoft.Office.Interop.Excel
    Partial Friend NotInheritable Class PlainExport
        ''' <summary>Each sheet as an HTML table of its used cells' text.</summary>
        Friend Shared Sub WriteHtml(lsFile As String, laSheets As IEnumerable(Of Worksheet))
            Dim loHtml As New StringBuilder("<html><head><meta charset=""utf-8""></head><body>")
            For Each loSheet In laSheets
                loHtml.Append("<h1>" & WebUtility.HtmlEncode(loSheet.Name) & "</h1><table>")
                For Each lsLine In loSheet.TextLines()
                    loHtml.Append("<tr><td>" & String.Join("</td><td>", lsLine.Split(ControlChars.Tab).Select(AddressOf WebUtility.HtmlEncode)) & "</td></tr>")
                Next
                loHtml.Append("</table>")
            Next
            IO.File.WriteAllText(lsFile, loHtml.Append("</body></html>").ToString())
        End Sub

        ''' <summary>Each sheet as a table of an OpenDocument spreadsheet, its cells as text.</summary>
        Friend Shared Sub WriteOds(lsFile As String, laSheets As IEnumerable(Of Worksheet))
            Dim loContent As New StringBuilder("<?xml version=""1.0"" encoding=""UTF-8""?><office:document-content xmlns:office=""urn:oasis:names:tc:opendocument:xmlns:office:1.0"" " &
                "xmlns:table=""urn:oasis:names:tc:opendocument:xmlns:table:1.0"" xmlns:text=""urn:oasis:names:tc:opendocument:xmlns:text:1.0"" office:version=""1.2""><office:body><office:spreadsheet>")
            For Each loSheet In laSheets
                loContent.Append("<table:table table:name=""" & WebUtility.HtmlEncode(loSheet.Name) & """>")
                For Each lsLine In loSheet.TextLines()
                    ' Every cell is typed as a string, so numbers and dates are saved as text,
                    ' where Excel's OpenDocument save keeps them as numbers and dates.
                    loContent.Append("<table:table-row>" & String.Concat(lsLine.Split(ControlChars.Tab).Select(Function(c) "<table:table-cell office:value-type=""string""><text:p>" & WebUtility.HtmlEncode(c) & "</text:p></table:table-cell>")) & "</table:table-row>")
                Next
                loContent.Append("</table:table>")
            Next
            loContent.Append("</office:spreadsheet></office:body></office:document-content>")
            Dim loParts As New Dictionary(Of String, String) From {
                {"mimetype", "application/vnd.oasis.opendocument.spreadsheet"},
                {"META-INF/manifest.xml", "<?xml version=""1.0"" encoding=""UTF-8""?><manifest:manifest xmlns:manifest=""urn:oasis:names:tc:opendocument:xmlns:manifest:1.0"" manifest:version=""1.2"">" &
                    "<manifest:file-entry manifest:full-path=""/"" manifest:media-type=""application/vnd.oasis.opendocument.spreadsheet""/><manifest:file-entry manifest:full-path=""content.xml"" manifest:media-type=""text/xml""/></manifest:manifest>"},
                {"content.xml", loContent.ToString()}}
            If IO.File.Exists(lsFile) Then IO.File.Delete(lsFile)
            Using loZip = ZipFile.Open(lsFile, ZipArchiveMode.Create)
                For Each loPart In loParts
                    Using loWriter As New IO.StreamWriter(loZip.CreateEntry(loPart.Key, If(loPart.Key = "mimetype", CompressionLevel.NoCompression, CompressionLevel.Optimal)).Open())
                        loWriter.Write(loPart.Value)
                    End Using
                Next
            End Using
        End Sub
    End Class
End Namespace
