' Each test runs the built program as a user does, "mono CommercialDetectManager.exe ...", in a
' temporary folder that is its current directory.
Public Class ProgramTests
    Implements IDisposable

    Private ReadOnly ProgramPath As String = GetType(CommercialDetectManager.Module1).Assembly.Location
    Private ReadOnly WorkDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    Private Function Run(ByVal ParamArray sArgs() As String) As String
        Dim info As New ProcessStartInfo("mono", """" & ProgramPath & """ " & String.Join(" ", sArgs))
        info.WorkingDirectory = WorkDir
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using proc As Process = Process.Start(info)
            Dim sOutput As String = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit()
            Assert.Equal(0, proc.ExitCode)
            Return sOutput
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(WorkDir, True)
    End Sub

    <Fact>
    Public Sub NoArgumentsPrintsUsage()
        Dim sOutput As String = Run()
        Assert.Contains("Command Line Options:", sOutput)
        Assert.Contains("/once to Process Each Video Directory one time and then Exit", sOutput)
    End Sub
End Class
