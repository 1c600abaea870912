' Stand-in for Windows' shell execution of a document or URL through Process.Start, which Mono cannot do here
' (seen to fail with "Cannot find the specified file"). In the global namespace, it shadows
' System.Diagnostics.Process for the add-in's code without a change of the call: a URL or a document goes to
' the desktop's opener, xdg-open (a stand-in under stubs/path that notes what it was asked to open).
Imports System.IO

Public Class Process
    Inherits System.Diagnostics.Process

    Public Shared Overloads Function Start(fileName As String) As System.Diagnostics.Process
        Dim lsFile = fileName.Replace("\"c, "/"c)
        If fileName.Contains("://") OrElse (IO.File.Exists(lsFile) AndAlso Not lsFile.EndsWith(".exe", StringComparison.OrdinalIgnoreCase)) Then
            Return System.Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("xdg-open", """" & fileName & """") With {.UseShellExecute = False})
        End If
        Return System.Diagnostics.Process.Start(fileName)
    End Function
End Class
