' Each test runs the built program as a user does, "mono CommercialDetectManager.exe ...", in a
' temporary folder that is its current directory, by default with the stand-ins of stubs/bin on
' its PATH.
Public Class ProgramTests
    Implements IDisposable

    ''' <summary>
    ''' Path of the built program's assembly, which Start passes to mono so the tests exercise the
    ''' real executable.
    ''' </summary>
    Private ReadOnly ProgramPath As String = GetType(CommercialDetectManager.Module1).Assembly.Location
    ''' <summary>
    ''' Resolves stubs/bin four folders above the test output folder, so it relies on that build
    ''' output layout.
    ''' </summary>
    Private ReadOnly StubsDir As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/bin"))
    ''' <summary>
    ''' Not ReadOnly, because ComSkipDirNamesTheDetectorsFolder swaps it for the plain PATH before
    ''' calling Run; the colon is the Unix PATH separator.
    ''' </summary>
    Private SearchPath As String = StubsDir & ":" & Environment.GetEnvironmentVariable("PATH")
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own random temporary folder
    ''' and log.
    ''' </summary>
    Private ReadOnly WorkDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly RecDir As String = Directory.CreateDirectory(Path.Combine(WorkDir, "rec")).FullName

    ''' <summary>
    ''' Deletes the folder recursively, taking the recordings, results and the program's log with
    ''' it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(WorkDir, True)
    End Sub

    Private Function Start(ByVal ParamArray sArgs() As String) As Process
        ' Each argument is wrapped in double quotes so that paths holding spaces reach the program
        ' as one argument.
        Dim info As New ProcessStartInfo("mono", """" & ProgramPath & """" & String.Concat(sArgs.Select(Function(s) " """ & s & """")))
        info.WorkingDirectory = WorkDir
        info.EnvironmentVariables("PATH") = SearchPath
        ' Must be False for RedirectStandardOutput and the changed PATH to take effect.
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Return Process.Start(info)
    End Function

    Private Function Run(ByVal ParamArray sArgs() As String) As String
        Using proc As Process = Start(sArgs)
            ' Reads all output before WaitForExit, so a full pipe cannot block the child while the
            ' test waits on it.
            Dim sOutput As String = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit()
            Assert.Equal(0, proc.ExitCode)
            Return sOutput
        End Using
    End Function

    Private Function Rec(ByVal sName As String) As String
        Return Path.Combine(RecDir, sName)
    End Function

    <Fact>
    Public Sub NoArgumentsPrintsUsage()
        Dim sOutput As String = Run()
        Assert.Contains("Command Line Options:", sOutput)
        Assert.Contains("/once to Process Each Video Directory one time and then Exit", sOutput)
    End Sub

    <Fact>
    Public Sub OncePassDetectsRecordingsAndDeletesOrphans()
        File.WriteAllText(Rec("show.mpg"), "recording")
        ' None of these names matches a recording, so they count as orphans; station.logo.txt is
        ' expected to survive the pass.
        For Each sName In {"gone.txt", "gone.vprj", "gone.ccno", "gone.ccyes", "gone.log", "station.logo.txt"}
            File.WriteAllText(Rec(sName), "")
        Next
        Dim sOutput As String = Run("/once", RecDir)
        Assert.Contains("This Test Verson has Expired", sOutput)
        ' Sorted because Directory.GetFiles gives no fixed order; only the recording, its new
        ' result and the logo file may remain.
        Assert.Equal({"show.mpg", "show.txt", "station.logo.txt"}, Directory.GetFiles(RecDir).Select(AddressOf Path.GetFileName).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub SecondPassKeepsTheResultAndDetectsNothing()
        File.WriteAllText(Rec("show.mpg"), "recording")
        Run("/once", RecDir)
        Run("/once", RecDir)
        Assert.True(File.Exists(Rec("show.txt")))
        ' Exactly one detector line in the log shows that the second pass saw show.txt and did not
        ' run the detector again.
        Assert.Single(File.ReadAllLines(Path.Combine(WorkDir, "CommercialDetectManager.log")).Where(Function(s) s.Contains("CommercialDetect: ")))
    End Sub

    <Fact>
    Public Sub PauseAndResumeARunningDetector()
        Dim sRecording As String = Rec("live.mpg")
        Process.Start("mkfifo", sRecording).WaitForExit()
        Using detector As Process = Process.Start(Path.Combine(StubsDir, "CommercialDetect.exe"), sRecording)
            Try
                Assert.Contains("Commercial Detect Processes Found and Paused", Run("/p"))
                ' The third field of /proc/<pid>/stat is the process state, and "T" means stopped.
                Assert.Equal("T", File.ReadAllText("/proc/" & detector.Id & "/stat").Split(" "c)(2))
                Assert.Contains("Commercial Detect Processes Found and Resumed", Run("/r"))
                Assert.NotEqual("T", File.ReadAllText("/proc/" & detector.Id & "/stat").Split(" "c)(2))
            Finally
                ' Without this kill the detector would wait on the FIFO forever.
                If Not detector.HasExited Then Process.GetProcessById(detector.Id).Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub PauseWithNoDetectorRunning()
        Assert.Contains("No Commercial Detect Processes to Pause", Run("/p"))
    End Sub

    <Fact>
    Public Sub ComSkipDirNamesTheDetectorsFolder()
        ' Takes stubs/bin off PATH, so the detector can be found only through /comskipdir.
        SearchPath = Environment.GetEnvironmentVariable("PATH")
        File.WriteAllText(Rec("show.mpg"), "recording")
        Run("/once", "/comskipdir=" & StubsDir, RecDir)
        Assert.True(File.Exists(Rec("show.txt")))
    End Sub

    <Fact>
    Public Sub MissingFolderIsReportedAndTheOthersProcessed()
        File.WriteAllText(Rec("show.mpg"), "recording")
        ' The missing folder is listed first, so the check on show.txt shows that the error did
        ' not stop the later folder.
        Dim sOutput As String = Run("/once", Path.Combine(WorkDir, "missing"), RecDir)
        Assert.Contains("Error Processing Directory: " & Path.Combine(WorkDir, "missing"), sOutput)
        Assert.True(File.Exists(Rec("show.txt")))
    End Sub

    <Fact>
    Public Sub WithoutOnceItWaitsForTheNextPass()
        File.WriteAllText(Rec("show.mpg"), "recording")
        Using proc As Process = Start(RecDir)
            Try
                Dim sLine As String = proc.StandardOutput.ReadLine()
                ' ReadLine returns Nothing at end of output, so the loop also ends if the program
                ' exits before printing the waiting line.
                While sLine IsNot Nothing AndAlso Not sLine.Contains("All Files have been Processed, Waiting 3 minutes...")
                    sLine = proc.StandardOutput.ReadLine()
                End While
                Assert.NotNull(sLine)
                ' WaitForExit(1000) returning False means the program was still running one second
                ' after that line.
                Assert.False(proc.WaitForExit(1000))
                Assert.True(File.Exists(Rec("show.txt")))
            Finally
                If Not proc.HasExited Then Process.GetProcessById(proc.Id).Kill()
            End Try
        End Using
    End Sub
End Class
