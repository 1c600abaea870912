' Stand-ins for Windows' WScript.Shell and Shell.Application. A command line runs with /bin/sh, so the
' Windows programs that it names must be on PATH (cmd.exe is a stand-in under stubs/path).
Imports System.Runtime.InteropServices

Namespace IWshRuntimeLibrary
    <ComVisible(True), ProgId("WScript.Shell")>
    Public Class WshShell
        Friend Shared Function Start(lsCommand As String, lbRedirect As Boolean) As Diagnostics.Process
            Dim loStart As New ProcessStartInfo("/bin/sh") With {.UseShellExecute = False, .RedirectStandardOutput = lbRedirect}
            loStart.Arguments = "-c """ & lsCommand.Replace("\", "\\").Replace("""", "\""") & """"
            Return Diagnostics.Process.Start(loStart)
        End Function

        ''' <summary>Runs the command; with WaitOnReturn it waits and gives the exit code, else 0.</summary>
        Public Function Run(Command As String, Optional WindowStyle As Object = Nothing, Optional WaitOnReturn As Object = False) As Integer
            Dim loProcess = Start(Command, False)
            If WaitOnReturn Is Nothing OrElse Not CBool(WaitOnReturn) Then Return 0
            loProcess.WaitForExit()
            Return loProcess.ExitCode
        End Function
        Public Function Exec(Command As String) As WshExec
            Return New WshExec(Start(Command, True))
        End Function
    End Class

    Public Class WshExec
        Private ReadOnly moProcess As Diagnostics.Process
        Friend Sub New(loProcess As Diagnostics.Process)
            moProcess = loProcess
            StdOut = New Scripting.TextStream(loProcess.StandardOutput)
        End Sub
        ''' <summary>0 while the command runs, 1 once it has ended.</summary>
        Public ReadOnly Property Status As Integer
            Get
                Return If(moProcess.HasExited, 1, 0)
            End Get
        End Property
        Public ReadOnly Property StdOut As Scripting.TextStream
    End Class
End Namespace

Namespace Shell32
    <ComVisible(True), ProgId("Shell.Application")>
    Public Class Shell
    End Class
End Namespace
