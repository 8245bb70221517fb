''' <summary>
''' Runs as a console manager that repeatedly scans the video directories named on the command line.
''' It removes side files whose .mpg recording is gone, then runs an external detection executable
''' on each recording that lacks a .txt of the same base name, oldest first. Main parses the
''' arguments and sets the module-wide fields that RunProc and ComSkipProcess read (window
''' visibility and the executable's folder), then alternates ComSkipCleanupOrphans and
''' ComSkipProcess every three minutes unless /once is given; /p and /r instead pause or resume
''' running detection processes through a helper executable and exit. The path helpers split names
''' at the last directory separator and the last dot, both scans use them, and SaveTextToFile
''' appends each event to a log in the working directory. A key generator and checker decide whether
''' a trial notice is printed, but the notice does not stop processing.
''' </summary>
Module Module1
    ''' <summary>
    ''' Set by RunProc to the handle of the most recently started child process; nothing in the
    ''' module resets it after the child exits.
    ''' </summary>
    Public ProcessHandle As IntPtr
    
    Private Declare Function GetShortPathName Lib "kernel32" Alias "GetShortPathNameA" _
            (ByVal lpszLongPath As String, ByVal lpszShortPath As String, _
            ByVal cchBuffer As Integer) As Integer

    Public Declare Function SuspendThread Lib "kernel32" (ByVal hThread As Long) As Long

    Private Declare Function GetPrivateProfileString Lib "KERNEL32.DLL" () As Object


    'Generate Unique Key for a user
    Private Const VALID_CHARACTERS As String = "0123456789ABCDEFGHJKLMNPQRSTUVWXYZ"
    Private Const DEFAULT_FORMAT As String = "&&&&-&&&&-&&&&-&&&&"
    Private Const ApplicationKey As String = "1234"

    ''' <summary>
    ''' Builds one key character per '&amp;' in sFormat, ignoring where the ampersands sit, so the
    ''' default format gives 16 characters in four dash-separated groups, 19 in all. Each character
    ''' starts from the lowercased, trimmed name at position i Mod length + 1, so it begins at the
    ''' second letter and wraps; an empty name makes that Mod divide by zero. The ApplicationKey
    ''' parameter hides the module constant of the same name.
    ''' </summary>
    Public Function CreateKey(ByVal ApplicationKey As String, ByVal UserName As String, Optional ByVal sFormat As String = DEFAULT_FORMAT, Optional ByVal ValidCharacters As String = VALID_CHARACTERS) As String
        Dim i As Integer
        Dim Mix As String
        Dim Mix2 As String
        Dim KeyModulo As Integer
        Dim C As String
        Dim KeyPartSum As Object = 0
        Dim KeyPart As String
        Dim UserModName As String
        UserModName = LCase$(Trim$(UserName))
        'replace each ampersand with a key number
        For i = 1 To CountAmpersands(sFormat)
            ' KeyPartSum counts characters since the last dash; the check comes before the append,
            ' so dashes land before the fifth, ninth and thirteenth characters and never at the
            ' end.
            If KeyPartSum = 4 Then
                KeyPart = KeyPart & "-"
                KeyPartSum = 0
            End If
            'At one time I used the SIN to make the key
            'unique, but in my case the same name is often
            ' used with different numbers or different names
            'are used with the same number. This was not
            ' unique enough and you could use some other
            ' information from the user like email address
            'or other info that the user might enter, this
            'is gathered from your registration program.

            C = Mid$(UserModName, i Mod Len(UserModName) + 1, 1)
            'Easy way to add up the characters
            Mix2 = Mid$(ApplicationKey, i Mod Len(ApplicationKey) + 1, 1)
            ' Both XOR masks fall in 1 to Len(ValidCharacters); for example an application-key
            ' character with code 65 at i = 2 and a 4-character application key gives (65*2*4+1)
            ' Mod 34 + 1 = 521 Mod 34 + 1 = 12 with the default 34 valid characters.
            KeyModulo = (Asc(Mix2) * i * (Len(ApplicationKey)) + 1) Mod (Len(ValidCharacters)) + 1
            C = Chr(Asc(C) Xor KeyModulo)
            ' This mask uses the untrimmed UserName length, so surrounding spaces change the key
            ' even though the characters were taken from the trimmed name.
            KeyModulo = (Asc(Mix2) * i * (Len(UserName)) + 1) Mod (Len(ValidCharacters)) + 1
            C = Chr(Asc(C) Xor KeyModulo)

            ' Mix is a 1-based index from 1 to Len(ValidCharacters), so Mid always picks one
            ' character of the set and the key holds only those characters.
            Mix = CStr(((Asc(C)) Xor Asc(Mix2)) Mod Len(ValidCharacters) + 1)
            KeyPart = KeyPart & Mid$(ValidCharacters, CInt(Mix), 1)
            KeyPartSum = KeyPartSum + 1
        Next i
        CreateKey = KeyPart
    End Function

    ''' <summary>
    ''' Counts '&amp;' characters one at a time; an empty or Nothing format gives 0, and CreateKey
    ''' then skips its loop and returns Nothing.
    ''' </summary>
    Private Function CountAmpersands(ByVal Format As String) As Integer
        Dim i As Integer
        Dim AS_Num As Integer
        AS_Num = 0
        ' loop through the Format and
        ' count these ampersands
        For i = 1 To Len(Format)
            If (Mid(Format, i, 1)) = "&" Then
                AS_Num = AS_Num + 1
            End If
        Next i
        CountAmpersands = AS_Num
    End Function

    ''' <summary>
    ''' Regenerates the key with CreateKey and compares it with Key after trimming Key and
    ''' lowercasing both, so letter case and surrounding spaces in the supplied key don't matter;
    ''' the application key, format and character set must be the ones the key was made with.
    ''' </summary>
    Public Function IsGoodKey(ByVal ApplicationKey As String, ByVal UserName As String, ByVal Key As String, Optional ByVal sFormat As String = DEFAULT_FORMAT, Optional ByVal ValidCharacters As String = VALID_CHARACTERS) As Boolean

          'Purpose   :   Compares a given key with the one generated
          '              for the given UserName.
          'Inputs    :   UserName    - the name of the person
          '              Key         - the key for the person
          '              Format      - the format of the key number
          '              ValidCharacters - the characters allowed to appear
          'Outputs   :   Returns true if the given username and key combination
          '              match what CreateKey would generate for that username,
          '              false otherwise

        If LCase(Trim(Key)) = LCase(CreateKey(ApplicationKey, UserName, sFormat, ValidCharacters)) Then
            IsGoodKey = True
            Exit Function
        End If
        IsGoodKey = False
    End Function


    ''' <summary>
    ''' Reads the whole file as text and returns it; on any exception it stores the message in
    ''' ErrInfo and returns Nothing, so callers must test ErrInfo or the result for Nothing.
    ''' </summary>
    Public Function GetFileContents(ByVal FullPath As String, Optional ByRef ErrInfo As String = "") As String
        'Create New StreamReader instance.
        Try
            Dim DataIn As New System.IO.StreamReader(FullPath)
            Dim strData As String = DataIn.ReadToEnd()
            DataIn.Close()
            Return (strData)
        Catch exc As Exception
            ErrInfo = exc.Message
        End Try
    End Function

    ''' <summary>
    ''' Appends strData plus a line break, creating the file if it is missing; a relative FullPath,
    ''' such as the log name used throughout, resolves against the process's current directory. On
    ''' failure it returns False with the message in ErrInfo instead of throwing, so logging never
    ''' stops the scans.
    ''' </summary>
    Public Function SaveTextToFile(ByVal FullPath As String, ByVal strData As String, Optional ByRef ErrInfo As String = "") As Boolean
        Dim bAns As Boolean = False
        Dim objWriter As System.IO.TextWriter
        Try
            objWriter = System.IO.File.AppendText(FullPath)
            objWriter.WriteLine(strData)
            objWriter.Flush()
            objWriter.Close()
            bAns = True
        Catch exc As Exception
            ErrInfo = exc.Message
        End Try
        Return bAns
    End Function


    ''' <summary>
    ''' Drives CreateNoWindow in RunProc; /show sets it to False so the child windows appear.
    ''' </summary>
    Public bHideDebug As Boolean = True
    ''' <summary>
    ''' Holds the id of the child RunProc is waiting on and is reset to 0 when that child exits;
    ''' CheckComSkipProcess also writes it.
    ''' </summary>
    Public ProcessID As Integer = 0
    ''' <summary>
    ''' Folder holding the detection executable, also used as its working directory; "." means the
    ''' current directory, and /comskipdir= replaces it.
    ''' </summary>
    Public sComSkipDirectory As String = "."

    ''' <summary>
    ''' Starts cmdLine with Args in WorkingDirectory and blocks until it exits, so callers run
    ''' children strictly one after another. UseShellExecute must be False for CreateNoWindow to
    ''' take effect. The function sets no return value, so callers get 0.
    ''' </summary>
    Public Function RunProc(ByVal cmdLine As String, ByVal Args As String, ByVal WorkingDirectory As String) As Integer
        Dim myProcess As New Process()
        myProcess.StartInfo.FileName = cmdLine
        myProcess.StartInfo.Arguments = Args
        myProcess.StartInfo.WorkingDirectory = WorkingDirectory
        myProcess.StartInfo.UseShellExecute = False
        myProcess.StartInfo.CreateNoWindow = bHideDebug
        myProcess.StartInfo.RedirectStandardInput = False
        myProcess.StartInfo.RedirectStandardOutput = False
        myProcess.StartInfo.RedirectStandardError = False
        myProcess.Start()
        ProcessHandle = myProcess.Handle
        ProcessID = myProcess.Id
        myProcess.WaitForExit()
        ProcessID = 0
        If Not myProcess.HasExited Then
            myProcess.Kill()
        End If
        myProcess.Close()
    End Function

    Public Function GetNameWithNoExtensionFromPathAndName(ByVal sThePathAndName As String) As String
        
        Dim sName As String
        Dim sExt As String
        Dim sFile As String

        sName = GetNameFromPathAndName(sThePathAndName)
        ' Only the extension's length is used here; the file-part output of
        ' GetExtensionFromFileName is discarded.
        sExt = GetExtensionFromFileName(sThePathAndName, sFile)

        ' The extension and its dot are cut from the name, so "show.mpg" (8 characters) keeps the
        ' left 4, "show"; a name with no extension found is kept whole.
        If Len(sExt) > 0 Then sName = Left(sName, Len(sName) - Len(sExt) - 1)
        GetNameWithNoExtensionFromPathAndName = sName

    End Function

    ''' <summary>
    ''' Strips the directory part by taking everything after the path from GetPathFromPathAndName:
    ''' "C:\V\a.mpg" gives the path "C:\V\" (5 characters) and the name from position 6, "a.mpg".
    ''' With no separator the path is Nothing, InStr with an empty search string returns 1, and Mid
    ''' from position 1 returns the whole input.
    ''' </summary>
    Public Function GetNameFromPathAndName(ByVal sThePathAndName As String) As String
        Dim s As String, sPath As String

        s = Trim(sThePathAndName)
        sPath = GetPathFromPathAndName(s)

        If InStr(sThePathAndName, sPath) > 0 Then
            s = Mid(sThePathAndName, Len(sPath) + 1)
        End If

        GetNameFromPathAndName = s

    End Function

    Public Function GetPathFromPathAndName(ByVal sThePathAndName As String) As String
        Dim s As String
        Dim i As Integer

        s = Trim(sThePathAndName)

        ' InStr's position is treated as a Boolean, so any non-zero position runs the backward
        ' scan, which stops at the last separator.
        If InStr(s, System.IO.Path.DirectorySeparatorChar) Then
            For i = Len(s) To 1 Step -1
                If Mid(s, i, 1) = System.IO.Path.DirectorySeparatorChar Then
                    ' The result keeps the trailing separator, so "C:\V\a.mpg" gives "C:\V\"; with
                    ' no separator the function returns Nothing.
                    GetPathFromPathAndName = Mid(s, 1, i)
                    Exit For
                End If
            Next
        End If

    End Function

    Public Function GetExtensionFromFileName(ByVal sTheFileAndExt As String, ByRef sTheFile As String) As String
        '=====================================================================
        '  Purpose: Parse the extension from a file

        Dim s As String, sExt As String, sFile As String
        Dim iIndex As Integer, i As Integer, J As Integer

        ' The '+' sentinels mark both ends, so the text after the last dot keeps a trailing '+',
        ' and a length of 2 to 6 means an extension of 1 to 5 characters; "show.mpg" becomes
        ' "+show.mpg+", the dot is at 6, "mpg+" gives "mpg", and the file part is "show".
        s = "+" & Trim(sTheFileAndExt) & "+"

        ' With no dot at all, the whole input is the file part and the function returns Nothing.
        If InStr(sTheFileAndExt, ".") = 0 Then
            sTheFile = sTheFileAndExt
            Exit Function
        End If

        J = Len(s)         ' find dot
        For i = J To 1 Step -1
            If Mid(s, i, 1) = "." Then
                iIndex = i   ' iIndex is the location of the period
                sExt = Mid(s, i + 1)
                If Len(sExt) > 1 And Len(sExt) < 7 Then      ' here is the extension
                    sExt = Mid(sExt, 1, Len(sExt) - 1)
                    sFile = Mid(s, 1, i - 1)
                    ' A length of 1 means only the leading '+' precedes the dot, as in ".mpg", so
                    ' there is no file part and both outputs become empty.
                    If Len(sFile) > 1 Then
                        sFile = Mid(s, 2, i - 2)
                        Exit For
                    Else
                        GoTo Jumpout
                    End If
                Else
                    ' An extension longer than five characters yields empty outputs; this includes
                    ' the text after a folder-name dot, as in "C:\a.b\file".
                    GoTo Jumpout
                End If
            End If
        Next i

        sTheFile = sFile
        GetExtensionFromFileName = sExt

        Exit Function

Jumpout:
        sTheFile = ""
        GetExtensionFromFileName = ""
    End Function

    Public Function AppPath() As String
        Dim s As String, sPath As String
        ' This is the folder of the running executable, with a trailing separator.
        s = System.Reflection.Assembly.GetExecutingAssembly.Location()
        sPath = GetPathFromPathAndName(s)
        AppPath = AddBackslash(sPath)
    End Function


    ''' <summary>
    ''' Appends the platform separator only when it is missing, so "C:\V" and "C:\V\" both give
    ''' "C:\V\"; an empty or Nothing path becomes just the separator.
    ''' </summary>
    Public Function AddBackslash(ByVal sThePath As String) As String
        If Right$(sThePath, 1) <> System.IO.Path.DirectorySeparatorChar Then
            sThePath = sThePath & System.IO.Path.DirectorySeparatorChar
        End If
        AddBackslash = sThePath
    End Function

    ''' <summary>
    ''' Sums the sizes of the files directly in strDirectory, not in its subfolders. strExtension is
    ''' compared exactly with FileInfo.Extension, so it needs the leading dot and the same letter
    ''' case, and an empty string counts every file. A missing directory makes GetFiles throw to the
    ''' caller.
    ''' </summary>
    Public Function DirSize(ByVal strDirectory As String, ByVal strExtension As String) As Long

        Dim objFSO As System.IO.DirectoryInfo
        Dim aryFI() As System.IO.FileInfo
        Dim new_size As Long = 0
        Dim fi As System.IO.FileInfo

        objFSO = New System.IO.DirectoryInfo(strDirectory)
        aryFI = objFSO.GetFiles
        For Each fi In aryFI
            If strExtension = "" Then
                new_size += fi.Length
            Else
                If fi.Extension = strExtension Then
                    new_size += fi.Length
                End If
            End If
        Next fi

        DirSize = new_size
    End Function

    ''' <summary>
    ''' Clears attributes such as read-only first, since Kill fails on a read-only file. Any error
    ''' is written to the console and swallowed, so callers see no failure and always get 0.
    ''' </summary>
    Public Function DestroyFile(ByVal sFileName As String) As Integer

        Try
            SetAttr(sFileName, vbNormal)
            Kill(sFileName)
        Catch ex As Exception
            Console.WriteLine(Now() & ": Version C Error Report:" & ex.ToString())
        End Try

    End Function

    ''' <summary>
    ''' Empties strDirectory recursively but leaves the directory itself: files go first, then each
    ''' subfolder is emptied by recursion before Directory.Delete, which removes only empty folders.
    ''' If a file could not be removed, that Delete throws and the exception reaches the caller.
    ''' </summary>
    Public Function DestroyDirectory(ByVal strDirectory As String) As Integer

        Dim objFSO As System.IO.DirectoryInfo
        Dim aryFI() As System.IO.FileInfo
        Dim aryDI() As System.IO.DirectoryInfo
        Dim fi As System.IO.FileInfo
        Dim di As System.IO.DirectoryInfo

        objFSO = New System.IO.DirectoryInfo(strDirectory)
        aryFI = objFSO.GetFiles
        aryDI = objFSO.GetDirectories

        For Each fi In aryFI
            DestroyFile(fi.FullName)
        Next fi

        For Each di In aryDI
            DestroyDirectory(di.FullName)
            System.IO.Directory.Delete(di.FullName)
        Next di

    End Function

    ''' <summary>
    ''' Returns Nothing when Dir$ finds no matching file. Otherwise GetShortPathName fills the
    ''' 255-space buffer and returns the length it wrote, and Left keeps just that many characters;
    ''' On Error Resume Next skips any error instead of raising it.
    ''' </summary>
    Public Function GetShortFileName(ByVal FullPath As String) As String
        'Purpose   :   Gets a valid 8.3 short filename from a given long filename.
        'Inputs    :   FullPath    - the long filename
        'Outputs   :   Returns the 8.3 filename on success

        On Error Resume Next
        Dim rc As Long
        Dim ShortPath As String
        
        If Dir$(FullPath) = "" Then
            Exit Function
        End If

        ShortPath = Space(255)
        rc = GetShortPathName(FullPath, ShortPath, 255)
        GetShortFileName = Left(ShortPath, rc)
    End Function

    ''' <summary>
    ''' Uses the same buffer-and-length approach as GetShortFileName, but without the existence
    ''' check or the error suppression.
    ''' </summary>
    Private Function GetShortName(ByVal sLongFileName As String) As String
        Dim lRetVal As Long, sShortPathName As String, iLen As Integer
        'Create a buffer
        sShortPathName = Space(255)
        iLen = Len(sShortPathName)
        'Call the function
        lRetVal = GetShortPathName(sLongFileName, sShortPathName, iLen)
        'Strip out the short path name by getting the left part of the returned string.
        GetShortName = Left(sShortPathName, lRetVal)
    End Function


    ''' <summary>
    ''' Logs each step, then empties strDirectory and recreates it along with a "working" subfolder.
    ''' Each step has its own empty Catch, so a failure in one, such as a locked file, still lets
    ''' the later steps run; CreateDirectory does nothing when the folder already exists.
    ''' </summary>
    Public Function ResetDirectory(ByVal strDirectory As String) As Integer

        SaveTextToFile("CommercialDetectManager.log", Now() & ": Removing Directory and all Sub Directories " & strDirectory)
        Try
            DestroyDirectory(strDirectory)
        Catch

        End Try

        SaveTextToFile("CommercialDetectManager.log", Now() & ": Creating Directory " & strDirectory)
        Try
            System.IO.Directory.CreateDirectory(strDirectory)
        Catch

        End Try


        SaveTextToFile("CommercialDetectManager.log", Now() & ": Creating Directory " & strDirectory & "\working")
        Try
            System.IO.Directory.CreateDirectory(strDirectory & "\working")
        Catch

        End Try

    End Function

    ''' <summary>
    ''' Orders FileInfo objects by CreationTime, oldest first: negating Compare(y, x) equals
    ''' Compare(x, y), so a file created earlier sorts before a later one. ArrayList.Sort is not
    ''' stable, so files with equal times may come in any order.
    ''' </summary>
    Private Class CreateTimeComparer
        Implements IComparer

        Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Return DateTime.Compare(DirectCast(y, System.IO.FileInfo).CreationTime, DirectCast(x, System.IO.FileInfo).CreationTime) * -1
        End Function 'Compare
    End Class


    ''' <summary>
    ''' Collects every .mpg recording across all the directories that has no .txt of the same base
    ''' name, sorts them oldest first, and runs the detection executable on each in turn. A
    ''' directory that cannot be read is logged and skipped, and any files already added from it are
    ''' kept.
    ''' </summary>
    Public Function ComSkipProcess(ByVal sVideoDirectories() As String) As Integer

        Dim list As New ArrayList
        Dim nComparer As New CreateTimeComparer

        Dim nDir As Integer = 0

        While nDir < sVideoDirectories.Length
            Dim sDirectory As String = sVideoDirectories(nDir)
            Dim sFiles As String()
            Try
                sFiles = System.IO.Directory.GetFiles(sDirectory)
                Dim sTestFile As String
                For Each sTestFile In sFiles

                    ' The match is a substring test on the whole uppercased path, so names such as
                    ' "a.mpg.old" also qualify.
                    If InStr(UCase(sTestFile), ".MPG") Then
                        If Not System.IO.File.Exists(GetPathFromPathAndName(sTestFile) & System.IO.Path.DirectorySeparatorChar & GetNameWithNoExtensionFromPathAndName(sTestFile) & ".txt") Then
                            list.Add(New System.IO.FileInfo(sTestFile))
                        End If
                    End If

                Next
                ' nDir advances in both the Try and the Catch, so an unreadable directory cannot
                ' stall the loop.
                nDir += 1

            Catch
                Console.WriteLine(Now() & ": Error Processing Directory: " & sDirectory)
                SaveTextToFile("CommercialDetectManager.log", Now() & ": Error Processing Directory: " & sDirectory)
                nDir += 1
            End Try
        End While

        list.Sort(nComparer)

        Dim fi As System.IO.FileInfo
        For Each fi In list
            ' The .txt test is repeated here because each run blocks for its whole duration, and a
            ' recording whose .txt has appeared in the meantime is skipped.
            If Not System.IO.File.Exists(GetPathFromPathAndName(fi.FullName) & System.IO.Path.DirectorySeparatorChar & GetNameWithNoExtensionFromPathAndName(fi.FullName) & ".txt") Then

                Console.WriteLine(Now() & ": CommercialDetect: " & fi.FullName)
                SaveTextToFile("CommercialDetectManager.log", Now() & ": CommercialDetect: " & fi.FullName)
                ' The executable runs from the /comskipdir folder (by default the current
                ' directory), which is also its working directory, so the ini file resolves there
                ' too, and recordings are processed one at a time.
                RunProc(AddBackslash(sComSkipDirectory) & "CommercialDetect.exe", "--ini=CommercialDetect.ini """ & fi.FullName & """", sComSkipDirectory)
            End If
        Next


    End Function

    ''' <summary>
    ''' In each listed directory, deletes side files (.txt, .vprj, .ccno, .ccyes, .log) when the
    ''' .mpg with the same base name no longer exists; unreadable directories are logged and
    ''' skipped.
    ''' </summary>
    Public Function ComSkipCleanupOrphans(ByVal sVideoDirectories() As String) As Integer

        Dim nDir As Integer = 0

        While nDir < sVideoDirectories.Length
            Dim sDirectory As String = sVideoDirectories(nDir)
            Dim sFiles As String()
            Try
                sFiles = System.IO.Directory.GetFiles(sDirectory)
                Dim sTestFile As String
                For Each sTestFile In sFiles

                    ' Each InStr gives a position, and Or on those integers is non-zero when any
                    ' of the extensions appears anywhere in the uppercased path.
                    If (InStr(UCase(sTestFile), ".TXT") Or InStr(UCase(sTestFile), ".VPRJ") Or InStr(UCase(sTestFile), ".CCNO") Or InStr(UCase(sTestFile), ".CCYES") Or InStr(UCase(sTestFile), ".LOG")) Then
                        ' Names containing .logo.txt are kept: stripping one extension from
                        ' "show.logo.txt" leaves "show.logo", so the check would look for
                        ' "show.logo.mpg" and delete the file.
                        If InStr(UCase(sTestFile), ".LOGO.TXT") = 0 Then
                            If Not System.IO.File.Exists(GetPathFromPathAndName(sTestFile) & System.IO.Path.DirectorySeparatorChar & GetNameWithNoExtensionFromPathAndName(sTestFile) & ".mpg") Then
                                Console.WriteLine(Now() & ": Deleting Orphan: " & sTestFile)
                                SaveTextToFile("CommercialDetectManager.log", Now() & ": Deleteing Orphan: " & sTestFile)
                                DestroyFile(sTestFile)
                            End If
                        End If
                    End If

                Next
                nDir += 1

            Catch
                Console.WriteLine(Now() & ": Error Processing Directory: " & sDirectory)
                SaveTextToFile("CommercialDetectManager.log", Now() & ": Error Processing Directory: " & sDirectory)
                nDir += 1
            End Try
        End While

    End Function

    ''' <summary>
    ''' Runs the helper executable once for each running process with that name, passing its id and
    ''' /p, and each call waits for the helper to finish. GetProcessesByName takes the name without
    ''' the .exe extension.
    ''' </summary>
    Public Function SuspendComSkipProcess() As Integer
        Dim prs As Process
        Dim pid As Integer
        Dim last_pid As Integer = 0
        For Each prs In Process.GetProcessesByName("CommercialDetect")
            pid = prs.Id
            RunProc("ProcManager.exe", pid & " /p", ".")
            ' This keeps the id of the last matching process; it is 0 only when no
            ' process matched, which is all the caller tests.
            last_pid = pid
        Next
        Return last_pid
    End Function

    ''' <summary>
    ''' Mirrors SuspendComSkipProcess but passes /r, with the same rule for the returned id.
    ''' </summary>
    Public Function ResumeComSkipProcess() As Integer
        Dim prs As Process
        Dim pid As Integer
        Dim last_pid As Integer = 0
        For Each prs In Process.GetProcessesByName("CommercialDetect")
            pid = prs.Id
            RunProc("ProcManager.exe", pid & " /r", ".")
            last_pid = pid
        Next

        Return last_pid
    End Function

    ''' <summary>
    ''' Finds running detection processes without touching them; ProcessID and the result are left
    ''' at the last one found, and the result is 0 when none is running.
    ''' </summary>
    Public Function CheckComSkipProcess() As Integer

        Dim last_pid As Integer = 0
        For Each prs In Process.GetProcessesByName("CommercialDetect")
            ProcessID = prs.Id
            last_pid = ProcessID
        Next

        Return last_pid
    End Function

    ''' <summary>
    ''' Prints the notice only; it returns 0 and Main keeps processing afterwards.
    ''' </summary>
    Public Function ShowTrialModeNotice() As Integer

        Console.WriteLine("This Test Verson has Expired")
        Console.WriteLine("Please Check for Forums for a New Build")

    End Function


    ''' <summary>
    ''' Options are matched by lowercased prefix, so "/P" or "/pause" act as /p, and any argument
    ''' that matches no option is taken as a video directory. /p and /r act as soon as they are met
    ''' and End the process, so later arguments are never read and the Finished lines are not
    ''' logged.
    ''' </summary>
    Sub Main(ByVal sArgs() As String)
        ' Untyped, so it is an Object holding a Boolean.
        Dim bOnlyOnce
        Dim dtInstalled As String
        Dim bTrialMode As Boolean = True
        Dim bValidHome As Boolean = False


        bOnlyOnce = False


        ' pos is the number of days from today until a fixed date, positive while that date is
        ' still ahead; DateValue parses both strings with the current culture.
        Dim pos As Long = DateDiff(DateInterval.Day, DateValue(CStr(Today)), DateValue("1/31/05"))
        Try

            If sArgs.Length = 0 Then
                Console.WriteLine("Command Line Options:")
                Console.WriteLine("/p to Pause Commercial Detection")
                Console.WriteLine("/r to Resume Commercial Detection")
                Console.WriteLine("/once to Process Each Video Directory one time and then Exit")


                Console.WriteLine("Examples:")
                Console.WriteLine("CommercialDetectManager.exe ""C:\Video Archives"" ""C:\Videos""")
                End
            End If


            Dim dirs_count As Integer = 0
            Dim sVideoDirectories() As String


            Dim i As Integer
            For i = 1 To sArgs.Length
                If Left(LCase(sArgs(i - 1)), 2) = "/p" Then
                    Console.WriteLine(Now() & ": Pausing all Commercial Detect Processes")
                    Dim last_pid = SuspendComSkipProcess()
                    If last_pid = 0 Then
                        Console.WriteLine(Now() & ": No Commercial Detect Processes to Pause")
                    Else
                        Console.WriteLine(Now() & ": Commercial Detect Processes Found and Paused")
                        SaveTextToFile("CommercialDetectManager.log", Now() & ": Commercial Detect Processes Found and Paused")
                    End If
                    End

                ElseIf Left(LCase(sArgs(i - 1)), 2) = "/r" Then
                    Console.WriteLine(Now() & ": Resuming all Commercial Detect Processes")
                    Dim last_pid = ResumeComSkipProcess()
                    If last_pid = 0 Then
                        Console.WriteLine(Now() & ": No Commercial Detect Processes to Resume")
                    Else
                        Console.WriteLine(Now() & ": Commercial Detect Processes Found and Resumed")
                        SaveTextToFile("CommercialDetectManager.log", Now() & ": Commercial Detect Processes Found and Resumed")
                    End If

                    End

                ElseIf Left(LCase(sArgs(i - 1)), 5) = "/once" Then
                    bOnlyOnce = True
                    Console.WriteLine(Now() & ": Run one time through each video directory")
                    SaveTextToFile("CommercialDetectManager.log", Now() & ": /once")
                ElseIf Left(LCase(sArgs(i - 1)), 5) = "/show" Then
                    bHideDebug = False
                    Console.WriteLine(Now() & ": Show Commercial Detection Window as it runs")
                    SaveTextToFile("CommercialDetectManager.log", Now() & ": /show")
                ElseIf Left(LCase(sArgs(i - 1)), 12) = "/comskipdir=" Then
                    Dim sArg As String
                    sArg = sArgs(i - 1)
                    ' Removes the 12-character "/comskipdir=" prefix, so "/comskipdir=C:\Tools"
                    ' leaves "C:\Tools", with the value's original case kept.
                    sArg = Right(sArg, Len(sArg) - 12) 'compensate for / and =
                    sComSkipDirectory = sArg
                    Console.WriteLine(Now() & ": Commercial Detect Directory = " & sArg)
                    SaveTextToFile("CommercialDetectManager.log", Now() & ": /comskipdir=" & sArg)
                Else
                    ' ReDim Preserve grows the array by one each time and keeps earlier entries.
                    ' With no directory arguments the array stays Nothing, and the first .Length
                    ' in ComSkipCleanupOrphans throws into the outer Catch.
                    ReDim Preserve sVideoDirectories(dirs_count)
                    sVideoDirectories(dirs_count) = sArgs(i - 1)

                    Console.WriteLine(Now() & ": Directory to Process: " & sArgs(i - 1))
                    SaveTextToFile("CommercialDetectManager.log", Now() & ": Directory to Process: " & sArgs(i - 1))
                    dirs_count += 1
                End If
            Next

            SaveTextToFile("CommercialDetectManager.log", Now() & ": Commercial Detect Version C Started")
            'Trial and registration code
            bValidHome = IsGoodKey(ApplicationKey, "Trial User", dtInstalled, DEFAULT_FORMAT, VALID_CHARACTERS)
            ' Trial mode ends when the key matches or while pos is still positive; otherwise the
            ' notice prints, but the scans below run either way.
            If bValidHome Then
                bTrialMode = False
            Else
                If pos > 0 Then
                    bTrialMode = False
                End If
            End If

            If bTrialMode = True Then
                Call ShowTrialModeNotice()
            End If


            ' Orphans are removed before each processing pass. Unless /once set bOnlyOnce, the
            ' pair repeats every 180000 ms (three minutes) until the process is stopped.
            ComSkipCleanupOrphans(sVideoDirectories)
            ComSkipProcess(sVideoDirectories)


            While Not (bOnlyOnce)
                Console.WriteLine(Now() & ": All Files have been Processed, Waiting 3 minutes...")
                System.Threading.Thread.Sleep(180000)
                ComSkipCleanupOrphans(sVideoDirectories)
                ComSkipProcess(sVideoDirectories)
            End While

        Catch ex As Exception
            Console.WriteLine(Now() & ": Version C Error Report:" & ex.ToString())

        End Try

        ' Reached only after a /once pass or an exception; the empty line separates runs in the
        ' log.
        SaveTextToFile("CommercialDetectManager.log", Now() & ": Commercial Detect Version C Finished")
        SaveTextToFile("CommercialDetectManager.log", "")

    End Sub


End Module
