''' <summary>The agent's commands, run as a user runs the program.</summary>
Public Class AgentTests
    ''' <summary>
    ''' The agent is run from its Debug net48 build output under the root, so that project must be
    ''' built before these tests run.
    ''' </summary>
    Private Shared ReadOnly Agent As String = Path.Combine(Program.Root, "001_EvsaNiaAgent", "src", "bin", "Debug", "net48", "EvsaNiaAgent.exe")

    <Fact>
    Public Sub SayShowsTheText()
        ' The closing bracket is matched too, so any text after "hello there" inside the traced
        ' message would fail the test.
        Assert.Contains("TEXT TO SAY: hello there]", Program.Run(Agent, "SAY hello there"))
    End Sub

    <Fact>
    Public Sub AaaInAnyCaseShowsBbb()
        Assert.Matches(":bbb\]", Program.Run(Agent, "aAa"))
    End Sub

    <Fact>
    Public Sub AnythingElseIsUnrecognized()
        Assert.Contains(":Unrecognized command]", Program.Run(Agent, "SAY"))
    End Sub

    <Fact>
    Public Sub NoArgumentsRegistersAndUnblocks()
        ' A fresh folder per run stands in for Program Files, so files from an earlier run cannot
        ' satisfy the checks below.
        Dim lsProgramFiles = Path.Combine(Path.GetTempPath(), "evsania-pf-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(lsProgramFiles, "EvsaNia"))
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EvsaNia.dll"), Path.Combine(lsProgramFiles, "EvsaNia", "EvsaNia.dll"))
        File.WriteAllText(Path.Combine(lsProgramFiles, "EvsaNia", "EvsaNia.xlam"), "")
        Dim lsOutput = Program.Run(Agent, "", New Dictionary(Of String, String) From {
            {"WinDir", Path.Combine(Program.Root, "stubs", "windows")}, {"ProgramFiles", lsProgramFiles},
            {"PATH", Path.Combine(Program.Root, "stubs", "path") & ":" & Environment.GetEnvironmentVariable("PATH")}})
        Dim lsDll = Path.Combine(lsProgramFiles, "EvsaNia", "EvsaNia.dll")
        ' Split gives one part more than the matches, so two registrations give three parts; each
        ' mode (with and without /codebase) must appear exactly twice.
        Assert.Equal(2, Split(lsOutput, "RegAsm /codebase: types of '" & lsDll & "' registered").Length - 1)
        Assert.Equal(2, Split(lsOutput, "RegAsm: types of '" & lsDll & "' registered").Length - 1)
        Assert.Contains("unblock-file: '" & Path.Combine(lsProgramFiles, "EvsaNia", "EvsaNia.xlam") & "' unblocked", lsOutput)
    End Sub
End Class
