' The path rules that pair a recording with its result files, on a path of this platform.
Public Class PathTests
    Private ReadOnly Sep As String = Path.DirectorySeparatorChar

    <Fact>
    Public Sub PathKeepsItsTrailingSeparatorAndNameLosesItsExtension()
        Dim sRecording As String = Sep & "rec" & Sep & "show.mpg"
        Assert.Equal(Sep & "rec" & Sep, CommercialDetectManager.Module1.GetPathFromPathAndName(sRecording))
        Assert.Equal("show", CommercialDetectManager.Module1.GetNameWithNoExtensionFromPathAndName(sRecording))
    End Sub
End Class
