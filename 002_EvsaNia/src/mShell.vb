''' <summary>
''' Runs command lines through the Windows shell and reports results through shared text fields or
''' the return value. PShellCommands reads "Mode" and "NoCmd" from a semicolon-separated parameter
''' string and prefixes "cmd.exe /c " unless NoCmd is "1". It sets psErrorText to "OK" when it
''' finishes, or to "#0:" plus the error text when an error is raised. FGetFromShell instead returns
''' the command's standard output as one string. Callers should read psErrorText and psInfoText
''' after PShellCommands returns.
''' </summary>
Module mShell

    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" _
(ByVal hwnd As Long, ByVal lpOperation As String, _
 ByVal lpFile As String, ByVal lpParameters As String, _
 ByVal lpDirectory As String, ByVal nShowCmd As Long) As Long

    Public Sub PShellCommands(PustyArgument As String, lsLibrary As String, lsObject As String, lsCommand As String, lsParameters As String)

        Dim WShellObject1, WShellObject2 As Object

        Dim X As Long
        Dim Test As Boolean
        Test = False
        If Test Then MsgBox("mShell.pShellCommands.Start")
        If Test Then MsgBox(lsCommand & " / " & lsParameters)

        On Error GoTo ObsCykli
        ' An empty command builds psErrorText with FMB from the psEN/psPL pair and returns before
        ' any process starts.
        If lsCommand = "" Then
            psEN = "#A lack of parameters to start Shell command. (Command)"
            psPL = "#Za mało parametrów, żeby uruchomić komendę Shell. (Command)"
            psErrorText = FMB()
            Exit Sub

        End If

        Dim CmdExe As String

        ' Without the cmd.exe prefix, the command must name an executable, because shell built-ins
        ' need cmd to run.
        If FGetParValue("NoCmd", lsParameters, ";") = "1" Then
            CmdExe = ""
        Else
            CmdExe = "cmd.exe /c "
        End If

        Dim ltMode As String
        ltMode = FGetParValue("Mode", lsParameters, ";")

        ' Mode "1" or a missing Mode runs hidden (style 0) and waits (True), so the stored result
        ' is the exit code.
        If ltMode = "1" Or ltMode = "" Then

            If Test Then MsgBox("mShell.pShellCommands.Start.WShellObject1")
            X = 0
            WShellObject1 = CreateObject("WScript.Shell")
            WShellObject2 = WShellObject1.run(CmdExe & lsCommand, 0, True)

        Else
            If ltMode = "2" Then

                If Test Then MsgBox("mShell.pShellCommands.Start.WShellObject2")
                X = 0
                WShellObject1 = CreateObject("WScript.Shell")
                WShellObject2 = WShellObject1.Exec(CmdExe & lsCommand)
                ' The output is read to its end, so that a command that writes more than the pipe
                ' holds is not left waiting for a reader.
                WShellObject2.StdOut.ReadAll()

                ' Status stays 0 while the process runs, and it is polled every 100 ms, so X=5
                ' means about half a second.
                Do While WShellObject2.Status = 0
                    System.Threading.Thread.Sleep(100)
                    X = X + 1
                Loop
                If Test Then MsgBox(X)

            Else

                ' VB Shell starts the process minimized without focus and does not wait for it.
                If ltMode = "0" Then

                    If Test Then MsgBox("mShell.pShellCommands.Start.NoObject")
                    WShellObject1 = Shell(CmdExe & lsCommand, vbMinimizedNoFocus)
                    If Test Then MsgBox(WShellObject1.ToString)

                Else
                    ' Mode "4" creates Shell.Application but only reports "Mode unknown", like any
                    ' other unlisted value.
                    If ltMode = "4" Then

                        If Test Then MsgBox("mShell.pShellCommands.Start.Object")
                        Dim oApp As Object
                        oApp = CreateObject("shell.application")
                        psEN = "#Mode unknown"
                        psPL = "#Tryb nieokreślony"
                        psInfoText = FMB()
                        oApp = Nothing
                    Else

                        psEN = "#Mode unknown"
                        psPL = "#Tryb nieokreślony"
                        psInfoText = FMB()
                    End If
                End If
            End If
        End If
        If Test Then MsgBox("mShell.pShellCommands.End")
        ' This line is also reached for unknown modes, so psErrorText is "OK" even when psInfoText
        ' holds the unknown-mode message.
        psErrorText = "OK"
        Exit Sub
ObsCykli:
        psErrorText = "#0:" & Err.Description
        Exit Sub

    End Sub

    Public Function FGetFromShell(lsShellCommand As String) As Object

        Dim WScript As Object
        Dim loExec As Object

        On Error GoTo ObsCykli

        ' The check is a case-insensitive substring match, so "format" anywhere, even inside a
        ' file name, blocks the command.
        If InStr(1, lsShellCommand, "FORMAT", CompareMethod.Text) > 0 Or InStr(1, lsShellCommand, "SHUTDOWN", CompareMethod.Text) > 0 Then
            psEN = "Unsafe Shell commands are blocked by default."
            psPL = "Niebezpieczne komendy Shella są zablokowane."
            Return FMB()

        Else

            Dim ltTekst, ltLinia As String

            ltTekst = ""

            WScript = CreateObject("WScript.Shell")
            loExec = WScript.Exec("cmd.exe /c " & lsShellCommand)

            ' Each line is prefixed with vbLf, and Mid drops the first one: lines "a" and "b"
            ' return "a"&vbLf&"b". With no output, the result is "".
            Do Until loExec.StdOut.AtEndOfStream
                ltLinia = loExec.StdOut.ReadLine
                ltTekst = ltTekst & vbLf & ltLinia
            Loop

            Return Mid(ltTekst, 2)
        End If

' On an error, "#GFS0:" plus the message becomes the result and both COM references are released.
ObsCykli:
        FGetFromShell = "#GFS0:" & Err.Description
        WScript = Nothing
        loExec = Nothing
        Exit Function

    End Function

End Module
