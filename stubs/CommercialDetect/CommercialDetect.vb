' Stand-in for the outside commercial detector CommercialDetect.exe, which cannot be had here. It
' takes the arguments as CommercialDetectManager passes them, reads the recording (the last
' argument) to its end and writes the number of bytes read to the result file that the manager
' looks for: the recording's base name with ".txt", in the same folder. It detects no commercials.
Module CommercialDetect
    Sub Main(ByVal sArgs() As String)
        Dim sRecording As String = sArgs(sArgs.Length - 1)
        Dim nBytes As Long = 0
        Dim buffer(65535) As Byte
        Using input As System.IO.Stream = System.IO.File.OpenRead(sRecording)
            Dim nRead As Integer = input.Read(buffer, 0, buffer.Length)
            While nRead > 0
                nBytes += nRead
                nRead = input.Read(buffer, 0, buffer.Length)
            End While
        End Using
        System.IO.File.WriteAllText(System.IO.Path.ChangeExtension(sRecording, ".txt"), nBytes & " bytes read" & Environment.NewLine)
    End Sub
End Module
