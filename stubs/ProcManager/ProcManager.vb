' Stand-in for the outside tool ProcManager.exe, which cannot be had here: "ProcManager.exe <pid> /p"
' stops the process with that id (SIGSTOP), and "ProcManager.exe <pid> /r" lets it go on (SIGCONT).
Module ProcManager
    Private Const SIGCONT As Integer = 18
    Private Const SIGSTOP As Integer = 19

    Private Declare Function SendSignal Lib "libc" Alias "kill" (ByVal pid As Integer, ByVal sig As Integer) As Integer

    Sub Main(ByVal sArgs() As String)
        If sArgs(1) = "/p" Then
            SendSignal(CInt(sArgs(0)), SIGSTOP)
        ElseIf sArgs(1) = "/r" Then
            SendSignal(CInt(sArgs(0)), SIGCONT)
        End If
    End Sub
End Module
