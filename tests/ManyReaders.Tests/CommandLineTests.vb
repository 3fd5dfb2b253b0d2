Imports Ralvaria.Utilities

' runProcess runs "cmd.exe /c <command>"; on Linux stubs/cmd/cmd.exe stands in for cmd.exe.
Public Class CommandLineTests
    Private Shared Function PathWithStub() As String
        ' The search climbs from the test binaries' folder until a stubs/cmd folder appears. That
        ' folder is put first on PATH so its cmd.exe is found before any other.
        Dim d As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until Directory.Exists(Path.Combine(d.FullName, "stubs", "cmd"))
            d = d.Parent
        Loop
        Return Path.Combine(d.FullName, "stubs", "cmd") & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH")
    End Function

    <Fact>
    Public Sub RunsTheCommandInTheFolderAndReturnsWhatItPrinted()
        Environment.SetEnvironmentVariable("PATH", PathWithStub())
        Dim sDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "mr_cmd_" & Guid.NewGuid().ToString("N"))).FullName
        Dim sErr As String = ""
        ' The stub's output shows that "&&" ran both commands and that pwd printed sDir, so the
        ' command ran in the given folder. Each line ends in LF.
        Assert.Equal("hello there" & vbLf & sDir & vbLf, modCommandLine.runProcess("echo", sDir, "hello there && pwd", sErr))
        Assert.Equal("", sErr)
        Directory.Delete(sDir)
    End Sub

    <Fact>
    Public Sub ErrorTextComesBackEvenWhenThereIsMoreThanAPipeHolds()
        Environment.SetEnvironmentVariable("PATH", PathWithStub())
        Dim sErr As String = ""
        ' Twenty thousand lines on stderr overflow a pipe buffer. The task and its 20-second wait
        ' turn a blocked read into a failed assertion instead of a hang.
        Dim t As Task(Of String) = Task.Run(Function() modCommandLine.runProcess("seq", "", "20000 >&2; echo done", sErr))
        Assert.True(t.Wait(20000))
        Assert.Equal("done" & vbLf, t.Result)
        Assert.Equal(String.Join(vbLf, Enumerable.Range(1, 20000)) & vbLf, sErr)
    End Sub

    <Fact>
    Public Sub EmptyCommandAndMissingShellAreReported()
        ' An empty command returns the text "Empty Command!" in place of output.
        Assert.Equal("Empty Command!", modCommandLine.runProcess(""))
        Dim sPath As String = Environment.GetEnvironmentVariable("PATH")
        ' With no cmd.exe on PATH, runProcess returns "" and sErr begins "Failed to Run Process:
        ' ". The Finally block puts PATH back for the other tests.
        Environment.SetEnvironmentVariable("PATH", "/nonexistent")
        Dim sErr As String = ""
        Try
            Assert.Equal("", modCommandLine.runProcess("echo", "", "x", sErr))
        Finally
            Environment.SetEnvironmentVariable("PATH", sPath)
        End Try
        Assert.StartsWith("Failed to Run Process: ", sErr)
    End Sub
End Class
