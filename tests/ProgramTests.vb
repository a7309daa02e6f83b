' Runs the built FenneRio.exe under Mono, as the README's start command does, and reads the stand-in's lines.
' The update test opens windows: run under Xvfb with a window manager (README). One class, so no test runs beside another.
Public Class ProgramTests
    Implements IDisposable

    ''' <summary>
    ''' Four levels up from the test output folder: a base of
    ''' repo/tests/bin/Debug/&lt;framework&gt;/ resolves to repo/, where the built program and the
    ''' stubs folder are looked for.
    ''' </summary>
    Private ReadOnly Root As String = IO.Path.GetFullPath(IO.Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own empty temporary tree,
    ''' which Dispose removes.
    ''' </summary>
    Private ReadOnly Temp As String = IO.Directory.CreateTempSubdirectory("fennerio").FullName
    ''' <summary>
    ''' Filled by the stderr handler on another thread and read by Said on the test thread, so both
    ''' lock it.
    ''' </summary>
    Private ReadOnly Output As New List(Of String)
    ''' <summary>
    ''' Milliseconds, so two minutes, shared by every wait and deadline in the class.
    ''' </summary>
    Private Const Limit As Integer = 120000

    Public Sub New()
        ' These two folders back READDRIVE and WRITEDRIVE in Start.
        IO.Directory.CreateDirectory(IO.Path.Combine(Temp, "C"))
        IO.Directory.CreateDirectory(IO.Path.Combine(Temp, "D"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(Temp, True)
    End Sub

    Private Function Start(Optional ByVal Failing As String = "") As Process
        Dim Info As New ProcessStartInfo("mono", IO.Path.Combine(Root, "src", "bin", "Debug", "net48", "FenneRio.exe"))
        Info.UseShellExecute = False
        Info.RedirectStandardError = True
        ' Makes Mono ignore case and backslashes in paths, so upper-case names such as
        ' FENNERIO1.EXE still match the files the tests create.
        Info.Environment("MONO_IOMAP") = "all"
        Info.Environment("LD_LIBRARY_PATH") = IO.Path.Combine(Root, "stubs")
        Info.Environment("WRITEDRIVE") = IO.Path.Combine(Temp, "D") & "/"
        Info.Environment("READDRIVE") = IO.Path.Combine(Temp, "C") & "/"
        ' An empty value, the default, asks for no failure.
        Info.Environment("EWFFAIL") = Failing
        Dim Program As Process = Process.Start(Info)
        AddHandler Program.ErrorDataReceived, Sub(s, e)
                                                  ' A Nothing line marks the end of the stream and is
                                                  ' skipped.
                                                  If e.Data IsNot Nothing Then SyncLock Output : Output.Add(e.Data) : End SyncLock
                                              End Sub
        ' Called only after the handler is attached, so no early line is missed.
        Program.BeginErrorReadLine()
        Return Program
    End Function

    Private Function Said(ByVal Text As String) As Integer
        SyncLock Output
            ' The index of the first line starting with Text, or -1; later tests compare indices
            ' to check the order of calls.
            Return Output.FindIndex(Function(l) l.StartsWith(Text))
        End SyncLock
    End Function

    Private Sub Ends(ByVal Program As Process)
        Assert.True(Program.WaitForExit(Limit), "the program did not end")
        ' After a timed wait succeeds, the untimed wait also lets the redirected output finish, so
        ' Said sees every line.
        Program.WaitForExit()
        Assert.Equal(0, Program.ExitCode)
    End Sub

    ' Answers each message box until the program ends.
    Private Sub Answers(ByVal Program As Process)
        Dim Deadline As Date = Now.AddMilliseconds(Limit)
        ' Presses Return every two seconds until the program exits, giving up at the deadline so
        ' that Ends fails instead of hanging.
        Do Until Program.WaitForExit(2000) OrElse Now > Deadline
            Process.Start("xdotool", "key Return").WaitForExit()
        Loop
        Ends(Program)
    End Sub

    ''' <summary>
    ''' Only a prefix, matched with StartsWith, so the rest of the logged call may vary.
    ''' </summary>
    Private Const HandOver As String = "ShellExecute(0, ""open"", ""C:\nbsctl\nbsctl.exe"""

    <Fact>
    Public Sub NoUpdateHandsOverToTheControlProgram()
        Ends(Start())
        Assert.True(Said(HandOver) >= 0)
    End Sub

    <Fact>
    Public Sub WaitsWhileTheControlProgramRuns()
        Dim Control As String = IO.Path.Combine(Temp, "nbsctl")
        ' A copy of sleep named nbsctl gives a running process with that name for the program to
        ' wait on.
        IO.File.Copy("/bin/sleep", Control)
        Dim Running As Process = Process.Start(Control, "600")
        Dim Program As Process = Start()
        Try
            Assert.False(Program.WaitForExit(5000), "the program ended while the control program ran")
            Assert.Equal(-1, Said("ShellExecute"))
        Finally
            ' Killed in Finally so the ten-minute sleep never outlives a failed assertion.
            Running.Kill()
        End Try
        Ends(Program)
        Assert.True(Said(HandOver) >= 0)
    End Sub

    <Fact>
    Public Sub UpdateCopiesCommitsAndReboots()
        Dim C As String = IO.Path.Combine(Temp, "C")
        Dim D As String = IO.Path.Combine(Temp, "D")
        Dim Update As String = IO.Path.Combine(D, "UPDATE")
        IO.Directory.CreateDirectory(IO.Path.Combine(Update, "DRIVE_C", "folder"))
        IO.Directory.CreateDirectory(IO.Path.Combine(Update, "DRIVE_D"))
        IO.File.WriteAllText(IO.Path.Combine(Update, "DRIVE_C", "a.txt"), "a")
        IO.File.WriteAllText(IO.Path.Combine(Update, "DRIVE_C", "folder", "b.txt"), "b")
        IO.File.WriteAllText(IO.Path.Combine(Update, "DRIVE_C", "FenneRio.exe"), "new exe")
        ' A dash-prefixed name is expected to delete old.txt from C and not to be copied itself.
        IO.File.WriteAllText(IO.Path.Combine(Update, "DRIVE_C", "-old.txt"), "")
        IO.File.WriteAllText(IO.Path.Combine(Update, "DRIVE_D", "d.txt"), "d")
        IO.File.WriteAllText(IO.Path.Combine(C, "FENNERIO1.EXE"), "old exe")
        IO.File.WriteAllText(IO.Path.Combine(C, "old.txt"), "old")

        Dim Program As Process = Start()
        Dim Deadline As Date = Now.AddMilliseconds(Limit)
        ' Polls until the manager is closed, before any box is answered, to check that the commit
        ' came first and no reboot happened yet.
        Do While Said("EwfMgrClose") < 0 AndAlso Not Program.HasExited AndAlso Now < Deadline
            Threading.Thread.Sleep(200)
        Loop
        Assert.True(Said("EwfMgrCommit(1 ""\\.\C:"") = TRUE") >= 0)
        Assert.Equal(-1, Said("ExitWindowsEx"))
        Answers(Program)

        Assert.True(Said("ExitWindowsEx(6, 0) = TRUE") > Said("EwfMgrCommit"))
        Assert.Equal("a", IO.File.ReadAllText(IO.Path.Combine(C, "a.txt")))
        Assert.Equal("b", IO.File.ReadAllText(IO.Path.Combine(C, "folder", "b.txt")))
        Assert.Equal("new exe", IO.File.ReadAllText(IO.Path.Combine(C, "FENNERIO2.EXE")))
        Assert.Equal("old exe", IO.File.ReadAllText(IO.Path.Combine(C, "FENNERIO1.EXE")))
        Assert.Equal("d", IO.File.ReadAllText(IO.Path.Combine(D, "d.txt")))
        Assert.False(IO.File.Exists(IO.Path.Combine(C, "old.txt")))
        Assert.False(IO.File.Exists(IO.Path.Combine(C, "-old.txt")))
        Assert.False(IO.Directory.Exists(Update))
    End Sub

    ''' <summary>
    ''' Runs once for each call named here, making that call fail through EWFFAIL.
    ''' </summary>
    <Theory>
    <InlineData("EwfMgrOpenProtected")>
    <InlineData("EwfMgrCommit")>
    Public Sub FailedCommitKeepsTheUpdateAndDoesNotReboot(ByVal Failing As String)
        Dim Update As String = IO.Path.Combine(Temp, "D", "UPDATE")
        IO.Directory.CreateDirectory(IO.Path.Combine(Update, "DRIVE_C"))
        Answers(Start(Failing))
        Assert.True(Said(Failing) >= 0)
        Assert.Equal(-1, Said("ExitWindowsEx"))
        ' The update folder must survive a failed commit.
        Assert.True(IO.Directory.Exists(Update))
    End Sub
End Class
