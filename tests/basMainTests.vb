' Each test starts the built program with mono, as a user does, and talks to it through its files.
Public Class basMainTests
    Implements IDisposable
    ''' <summary>
    ''' Each test instance gets its own temporary folder, so tests running side by side never share
    ''' command or reply files; Dispose deletes the folder.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory("QuateVio").FullName
    Private ReadOnly CommandFile As String = Path.Combine(Folder, "cmd.txt")
    Private ReadOnly ReplyFile As String = Path.Combine(Folder, "reply.txt")
    Private Program As Process

    Private Sub Start(ParamArray Args As String())
        Dim Info As New ProcessStartInfo("mono") With {.RedirectStandardOutput = True}
        ' The path climbs four levels from the test output folder to the built program, so a
        ' different build layout breaks every test.
        Info.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "../../../../src/bin/Debug/net48/QuateVio.exe"))
        For Each Arg In Args
            Info.ArgumentList.Add(Arg)
        Next
        Program = Process.Start(Info)
    End Sub

    Private Sub StartOnFiles(ParamArray Extra As String())
        ' The program takes the command file first, then the reply file, then any extra switches.
        Start({CommandFile, ReplyFile}.Concat(Extra).ToArray())
    End Sub

    ' Writes the command beside its place and moves it in, so the program never reads half a file.
    Private Sub Put(Command As String)
        File.WriteAllText(CommandFile & ".tmp", Command)
        File.Move(CommandFile & ".tmp", CommandFile)
    End Sub

    ' Waits (bounded) for the reply to the command.
    Private Function Send(Command As String) As String
        Put(Command)
        Dim Limit = DateTime.Now.AddSeconds(30)
        ' Polls every 50 ms for up to 30 seconds, and an IOException (file not there yet or still
        ' held) just means try again. Deleting the reply keeps the next Send from reading an old
        ' one.
        Do While DateTime.Now < Limit
            Try
                Dim Reply = File.ReadAllText(ReplyFile)
                If Reply <> "" Then
                    File.Delete(ReplyFile)
                    Return Reply
                End If
            Catch ex As IOException
            End Try
            Thread.Sleep(50)
        Loop
        Throw New TimeoutException("No reply to " & Command)
    End Function

    Private Sub Close()
        ' CLOSE goes through the same command file, and the process must then exit within 30
        ' seconds.
        Put("CLOSE")
        Assert.True(Program.WaitForExit(30000))
    End Sub

    ' A program left waiting by a failed test is ended.
    Public Sub Dispose() Implements IDisposable.Dispose
        If Program IsNot Nothing AndAlso Not Program.HasExited Then Program.Kill()
        Directory.Delete(Folder, True)
    End Sub

    <Fact>
    Public Sub TooFewArgumentsPrintsErrorAndExits999()
        Start(CommandFile)
        Assert.Equal("Invalid arguments", Program.StandardOutput.ReadToEnd().Trim())
        Assert.True(Program.WaitForExit(30000))
        ' The exit status is checked as its low byte, so 999 is expected as 999 Mod 256 = 231.
        Assert.Equal(999 Mod 256, Program.ExitCode)
    End Sub

    <Fact>
    Public Sub TestInAnyCaseRepliesTestOkAndRemovesCommandFile()
        StartOnFiles()
        Assert.Equal("TEST OK", Send("TEST"))
        Assert.Equal("TEST OK", Send("tEsT"))
        Assert.False(File.Exists(CommandFile))
        Close()
    End Sub

    <Fact>
    Public Sub EngineRepliesWithBackslashesAsTyped()
        StartOnFiles()
        Assert.Equal("C:\data\in.txt", Send("C:\data\in.txt"))
        Close()
    End Sub

    <Fact>
    Public Sub FailingEngineRepliesMinusOneAndGoesOn()
        StartOnFiles()
        ' An empty command makes the engine throw, and the reply is -1; the TEST that follows
        ' proves the program keeps running.
        Assert.Equal("-1", Send(""))
        Assert.Equal("TEST OK", Send("TEST"))
        Close()
    End Sub

    <Fact>
    Public Sub CloseEndsWithStatusZeroAndNoReply()
        StartOnFiles()
        Close()
        Assert.Equal(0, Program.ExitCode)
        Assert.False(File.Exists(ReplyFile))
    End Sub

    <Fact>
    Public Sub ShowPrintsFilesCommandAndReply()
        StartOnFiles("/SHOW")
        Send("ab\c")
        Close()
        ' Output is read only after exit, so ReadToEnd returns everything without waiting on a
        ' live process.
        Dim Printed = Program.StandardOutput.ReadToEnd()
        Assert.Contains("input file=" & CommandFile, Printed)
        Assert.Contains("output file=" & ReplyFile, Printed)
        ' The input line shows the command with each backslash doubled, while the output line
        ' shows the engine's reply with single backslashes again.
        Assert.Contains("input=ab\\c", Printed)
        Assert.Contains("output=ab\c", Printed)
    End Sub
End Class
