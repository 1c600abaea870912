' Stand-in for SAPI.SpVoice, the Windows speech device: speaks through espeak-ng where it is installed,
' and notes each text it was given in Spoken.
Imports System.Runtime.InteropServices

Namespace SAPI
    <ComVisible(True), ProgId("SAPI.SpVoice")>
    Public Class SpVoice
        Public Shared ReadOnly Spoken As New List(Of String)

        ''' <summary>Speaks synchronously, as SpVoice.Speak does without flags.</summary>
        Public Function Speak(Text As String, Optional Flags As Integer = 0) As Integer
            Spoken.Add(Text)
            Dim lsEspeak = Environment.GetEnvironmentVariable("PATH").Split(IO.Path.PathSeparator).Select(Function(d) IO.Path.Combine(d, "espeak-ng")).FirstOrDefault(AddressOf IO.File.Exists)
            If lsEspeak IsNot Nothing Then
                Dim loStart As New ProcessStartInfo(lsEspeak, """" & Text.Replace("""", "\""") & """") With {.UseShellExecute = False, .RedirectStandardError = True}
                Process.Start(loStart).WaitForExit()
            End If
            Return 1
        End Function
    End Class
End Namespace
