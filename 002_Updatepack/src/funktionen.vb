' Provides shared helpers for building an updated installation source under returnpath: running
' console tools and waiting for them, copying and deleting files and folders with retries,
' downloading, comparing file versions, and renaming and listing catalogs. The public fields
' errstep, returnpath and SP are read and written across these routines, and errstep is set before
' risky steps so that it names the last stage reached. FileVerCheck builds on ShellX,
' CopyFileIfExist and DelFileIfExist to replace a file under I386 only when the incoming version
' is not older, compressing or extracting the file to match the form already there.
' WriteSvcpackINF lists whatever .cat files are in i386\svcpack when it runs, so renames or
' deletions made later by catSort would not appear in it.
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports Microsoft.Win32

Module funktionen

    Public Const PBM_SETBKCOLOR As Integer = &H2001
    Public Const PBM_SETBARCOLOR As Integer = &H409

    Public Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    Private Declare Function GetExitCodeProcess Lib "kernel32" (ByVal hProcess As Integer, ByRef lpExitCode As Integer) As Integer
    Private Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal dwProcessId As Integer) As Integer
    Public Declare Auto Function SendMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    ''' <summary>
    ''' Overwritten with a stage tag before each risky step in this module, so after a failure it
    ''' still holds the last stage reached.
    ''' </summary>
    Public errstep As String = ""           'Aktueller Schritt während Fehler aufter
    ''' <summary>
    ''' Root of the source being updated. Paths are built as returnpath plus a subfolder such as
    ''' \I386 or \i386\svcpack, so it is expected without a trailing separator.
    ''' </summary>
    Public returnpath As String = ""        'Update-Pfad
    Public cmdline As String = ""           'Kommandozeilen-Modus
    ''' <summary>
    ''' Picks the SP&lt;n&gt;TMP folder and the SP&lt;n&gt;.CAB label in CopyOrCompressWithProgress
    ''' mode 3; with the default value of 2 that folder is SP2TMP.
    ''' </summary>
    Public SP As Integer = 2                'Nächstes ServicePack
    Public NextSP As Integer = 3            'Nach n Stunden nächstes ServicePack

    ''' <summary>
    ''' True only while ShellX is waiting on a child process, so code run from its message pumping
    ''' can tell that a command is still in progress.
    ''' </summary>
    Public ShellXRunning As Boolean = False
    ''' <summary>
    ''' Runs PathName through cmd.exe /C, waits for the process to end and returns its exit code,
    ''' which for cmd is that of the last command it ran. While waiting it polls the exit code. When
    ''' Events is True it also pumps window messages, so the form stays responsive.
    ''' </summary>
    Public Function ShellX(ByVal PathName As String, Optional ByVal DoDebug As Boolean = False, Optional ByVal WindowStyle As AppWinStyle = AppWinStyle.Hide, Optional ByVal Events As Boolean = True) As Integer

        Dim iProcID As Integer      'Die Prozess ID
        Dim ProcHnd As Integer      'Das Handle des Prozesses
        Dim rc As Integer

        ' Debug mode appends a pause inside the quoted command and forces a visible, focused
        ' window, so the console stays open until a key is pressed.
        If DoDebug = True Then
            PathName &= " & pause "
            WindowStyle = AppWinStyle.NormalFocus
        End If

        Const PROCESS_QUERY_INFORMATION As Integer = &H400

        ' The whole command is wrapped in one pair of quotes, which cmd strips. This lets PathName
        ' itself contain quoted paths, as the MAKECAB calls do. Shell returns the process ID
        ' needed to open a handle.
        iProcID = Shell("cmd.exe /C " & Chr(34) & PathName & Chr(34), WindowStyle)
        My.Application.DoEvents()
        ShellXRunning = True

        ' A query-only handle is enough for GetExitCodeProcess, which keeps reporting the
        ' still-active code until the process ends.
        ProcHnd = OpenProcess(PROCESS_QUERY_INFORMATION, True, iProcID)
        Do

            If Events = True Then Application.DoEvents()
            GetExitCodeProcess(ProcHnd, rc)
        Loop Until rc <> 259                    'warten bis fertig
        'STILL_ACTIVE = 259

        CloseHandle(ProcHnd)
        ShellXRunning = False
        Return rc
    End Function

    ''' <summary>
    ''' Builds a short name from the OS major and minor version and appends the upper-cased short
    ''' service pack tag. For example, 5.1 with "Service Pack 3" gives XP plus SP3, which is XPSP3.
    ''' Versions other than 5.0 to 5.2 and 6.x keep the Unknown text, still with the tag added.
    ''' </summary>
    Public Function GetOSVer() As String
        GetOSVer = "Unknown Windows Version"
        Dim osv As System.OperatingSystem = System.Environment.OSVersion()

        With osv.Version
            Select Case .Major
                Case 5
                    If .Minor = 0 Then
                        GetOSVer = "2K"
                    ElseIf .Minor = 1 Then
                        GetOSVer = "XP"
                    ElseIf .Minor = 2 Then
                        GetOSVer = "2K3"
                    End If
                Case 6
                    GetOSVer = "Vista"
            End Select
        End With

        If LCase(GetSPLevel).StartsWith("service pack") Then GetOSVer = GetOSVer & UCase(GetShortSPLevel())

    End Function


    Public Function GetSPLevel() As String
        Return System.Environment.OSVersion.ServicePack
    End Function

    ''' <summary>
    ''' "Service Pack " is 13 characters long, so for "Service Pack 3" the remaining "3" gives sp3.
    ''' Only one digit is taken. A string of 13 characters or fewer, or a digit of 0, gives rtm.
    ''' </summary>
    Public Function GetShortSPLevel() As String
        Dim SPString As String
        Dim SPId As Integer = 0

        If GetSPLevel.Length > 13 Then SPId = GetSPLevel.Remove(0, 13).Substring(0, 1)
        SPString = "sp" & SPId
        If SPString = "sp0" Then SPString = "rtm"

        Return SPString

    End Function

    ''' <summary>
    ''' Applies one of five operations to every file under strPathFrom, subfolders included. Mode 1
    ''' copies; mode 2 compresses only files already compressed at the target; mode 3 refreshes
    ''' copies in the unpacked cabinet folders; mode 4 replaces files that already exist at the
    ''' target and removes the source; mode 5 compresses everything. Caller must provide pbar1,
    ''' detail and stat, which are reached late-bound.
    ''' </summary>
    Public Sub CopyOrCompressWithProgress(ByVal strPathFrom As String, ByVal strPathTo As String, ByVal mode As Integer, ByRef Caller As Object)
        ' An error shows the errorhandling dialog with the exception and then resumes at the
        ' statement after the one that failed, so the loop carries on with the remaining files.
        On Error GoTo ErrorHandler

        Dim i, percent As Long
        Dim files() As String
        Dim fileList As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
        fileList = My.Computer.FileSystem.GetFiles(strPathFrom, FileIO.SearchOption.SearchAllSubDirectories)
        ReDim files(0 To fileList.Count - 1)
        fileList.CopyTo(files, 0)
        For i = 0 To UBound(files)
            ' Cuts strPathFrom off the front to leave a relative path. For example, with C:\src
            ' and the file C:\src\a\b.dll this gives \a\b.dll, which is then appended directly to
            ' both roots.
            files(i) = Mid(files(i), strPathFrom.Length + 1)            'Alles vor der Pfadangabe abschneiden
        Next
        Caller.pbar1.Maximum = UBound(files) + 1

        'Kopieren
        Caller.pbar1.Value = 0
        errstep = "copycompress-01"
        For i = 0 To UBound(files)
            If mode = 1 Then
                '### Kopieren ###
                errstep = "copycompress-02"
                Caller.detail.Text = files(i)
                CopyFileIfExist(strPathFrom & files(i), strPathTo & files(i))
            ElseIf mode = 2 Then
                '### Compression ###
                errstep = "copycompress-03"
                ' GetExtension includes the dot, so a length of 4 is a three-letter extension
                ' whose last letter becomes the underscore (foo.dll gives foo.dl_). Shorter
                ' extensions, or none, get the underscore appended (foo.sy gives foo.sy_).
                If Path.GetExtension(strPathFrom & files(i)).Length = 4 Then
                    ' Only files already present at the target in compressed form are compressed
                    ' over it; any other file is copied into the NEW subfolder instead.
                    If File.Exists(strPathTo & Mid(files(i), 1, files(i).Length - 1) & "_") Then
                        Caller.detail.Text = files(i)
                        ' ShellX blocks until MAKECAB exits, so the next file does not start
                        ' early.
                        ShellX("MAKECAB /D CompressionType=LZX /D CompressionMemory=21 """ & strPathFrom & files(i) & """  """ & strPathTo & Mid(files(i), 1, files(i).Length - 1) & "_""", False, , True)
                    Else
                        CopyFileIfExist(strPathFrom & files(i), strPathTo & "\NEW\" & files(i))
                    End If
                ElseIf Path.GetExtension(strPathFrom & files(i)).Length <= 3 Then
                    If File.Exists(strPathTo & files(i) & "_") Then
                        Caller.detail.Text = files(i)
                        ShellX("MAKECAB /D CompressionType=LZX /D CompressionMemory=21 """ & strPathFrom & files(i) & """  """ & strPathTo & files(i) & "_""", False, , True)
                    Else
                        CopyFileIfExist(strPathFrom & files(i), strPathTo & "\NEW\" & files(i))
                    End If
                End If

            ElseIf mode = 3 Then
                errstep = "copycompress-04"
                '###Integrieren###
                Caller.detail.Text = "SP" & SP & ".CAB"
                ' A file found in SP<n>TMP is first removed from DRIVERTMP, so the DRIVERTMP check
                ' below no longer sees it. Each hit also deletes the copy under I386\NEW, so the
                ' file is kept in one place.
                If File.Exists(strPathTo & "\SP" & SP & "TMP\" & files(i)) Then
                    DelFileIfExist(strPathTo & "\DRIVERTMP\" & files(i))
                    CopyFileIfExist(strPathFrom & files(i), strPathTo & "\SP" & SP & "TMP\" & files(i))
                    DelFileIfExist(strPathTo & "\I386\NEW\" & files(i))
                End If
                Caller.detail.Text = "DRIVER.CAB"
                If File.Exists(strPathTo & "\DRIVERTMP\" & files(i)) Then
                    CopyFileIfExist(strPathFrom & files(i), strPathTo & "\DRIVERTMP\" & files(i))
                    DelFileIfExist(strPathTo & "\I386\NEW\" & files(i))
                End If
                Caller.detail.Text = "DEPLOY.CAB"
                If File.Exists(strPathTo & "\DEPLOYTMP\" & files(i)) Then
                    CopyFileIfExist(strPathFrom & files(i), strPathTo & "\DEPLOYTMP\" & files(i))
                    DelFileIfExist(strPathTo & "\I386\NEW\" & files(i))
                End If
                Caller.detail.Text = "MMSSETUP.CAB"
                If File.Exists(strPathTo & "\MMSSETUPTMP\" & files(i)) Then
                    CopyFileIfExist(strPathFrom & files(i), strPathTo & "\MMSSETUPTMP\" & files(i))
                    DelFileIfExist(strPathTo & "\I386\NEW\" & files(i))
                End If
            ElseIf mode = 4 Then
                errstep = "copycompress-05"
                '### Update ###
                If File.Exists(strPathTo & files(i)) Then
                    Caller.detail.Text = files(i)
                    CopyFileIfExist(strPathFrom & files(i), strPathTo & files(i))
                    DelFileIfExist(strPathFrom & files(i))
                End If
            ElseIf mode = 5 Then
                errstep = "copycompress-06"
                '###Compression von Update###
                Caller.detail.Text = files(i)
                ' Uses the same naming rule as mode 2 but does not require a compressed copy at
                ' the target.
                If Path.GetExtension(strPathFrom & files(i)).Length = 4 Then
                    ShellX("MAKECAB /D CompressionType=LZX /D CompressionMemory=21 """ & strPathFrom & files(i) & """  """ & strPathTo & Mid(files(i), 1, files(i).Length - 1) & "_""", False, , True)
                ElseIf Path.GetExtension(strPathFrom & files(i)).Length <= 3 Then
                    ShellX("MAKECAB /D CompressionType=LZX /D CompressionMemory=21 """ & strPathFrom & files(i) & """  """ & strPathTo & files(i) & "_""", False, , True)
                End If
            End If
            errstep = "copycompress-07"
            Caller.pbar1.Value = i + 1
            ' Assigning to a Long rounds the ratio; for example, 1 of 3 files gives 33.33, which
            ' shows as 33 %.
            percent = (Caller.pbar1.Value / Caller.pbar1.Maximum) * 100
            Caller.stat.Text = percent & " %"
            ' Pumps messages once per file so the progress bar and labels repaint during long
            ' runs.
            My.Application.DoEvents()
        Next

        Exit Sub
ErrorHandler:
        Dim ErrForm As New errorhandling(Err.GetException)
        ErrForm.ShowDialog(Caller)
        ErrForm.Close()
        Resume Next
    End Sub

    ''' <summary>
    ''' Streams the HTTP response into path_local in chunks of up to 999 bytes. Returns True only
    ''' when the stream was read to its end. Any exception is swallowed and gives False, and
    ''' path_local is then left created or truncated, holding whatever was written so far.
    ''' </summary>
    Public Function Download(ByVal path_download As String, ByVal path_local As String) As Boolean
        Download = False

        Dim fs As New FileStream(path_local, FileMode.Create)

        Try
            Const size As Integer = 999
            Dim b(size) As Byte
            Dim r As Integer

            Dim req As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create(path_download)
            Dim incomingStream As System.IO.Stream = req.GetResponse().GetResponseStream()

            Do
                r = incomingStream.Read(b, 0, size)

                fs.Write(b, 0, r)
                My.Application.DoEvents()
            Loop Until r <= 0
            incomingStream.Close()
            Download = True
        Catch ex As Exception
        Finally
            fs.Close()

        End Try

    End Function

    ''' <summary>
    ''' Tries up to 10 times, sleeping one second after each failed attempt except the last, so
    ''' files locked or cleared of read-only by DelTree can go on the next attempt. After the tenth
    ''' failure it gives up without raising, and a missing folder counts as success.
    ''' </summary>
    Public Sub DelDirIfExist(ByVal dir As String)
        'L?schen
        For x = 1 To 10
            Try
                If Directory.Exists(dir) = True Then
                    DelTree(dir)
                End If
                Exit For
            Catch ex As Exception
                If x < 10 Then
                    Sleep(1000)
                End If
            End Try
        Next
    End Sub

    'L?schen eines Ordners mit allen Unterordnern
    Public Sub DelTree(ByVal Pathname As String)
        ' Deletes the subfolders by recursion, then this folder's files, then the folder itself; a
        ' failure skips the later stages at this level. On failure it clears the read-only flag on
        ' the files it could not delete and raises an error, so that a retrying caller can succeed
        ' next time.
        Dim ok As Boolean = True

        Dim dirs, files As String
        Dim failedfiles As New Collection

        For Each dirs In My.Computer.FileSystem.GetDirectories(Pathname)
            Try
                DelTree(dirs)
                ' DelTree has removed the folder itself unless it failed.
                If Directory.Exists(dirs) Then My.Computer.FileSystem.DeleteDirectory(dirs, FileIO.DeleteDirectoryOption.ThrowIfDirectoryNonEmpty)

            Catch ex As System.Exception
                ok = False

            End Try
        Next

        If ok = True Then
            For Each files In My.Computer.FileSystem.GetFiles(Pathname)
                Try
                    My.Computer.FileSystem.DeleteFile(files)

                Catch ex As System.Exception
                    ok = False
                    failedfiles.Add(files)
                End Try
            Next
        End If

        If ok = True Then
            Try
                ' ThrowIfDirectoryNonEmpty treats any leftover entry as a failure instead of
                ' deleting the folder recursively.
                My.Computer.FileSystem.DeleteDirectory(Pathname, FileIO.DeleteDirectoryOption.ThrowIfDirectoryNonEmpty)
            Catch ex As System.Exception
                ok = False
            End Try
        End If

        If ok = False Then
            For Each files In failedfiles
                Try
                    Dim attrs As IO.FileAttributes
                    attrs = IO.File.GetAttributes(files)
                    If attrs <> 0 Then _
                        IO.File.SetAttributes(files, attrs And Not IO.FileAttributes.ReadOnly)
                Catch ex As System.Exception
                End Try
            Next

            ' The error reaches the parent level's Catch, so every level above a failure also
            ' marks itself as failed.
            Err.Raise(vbObjectError + 13)
        End If
    End Sub

    ''' <summary>
    ''' Clears the read-only flag first, because File.Delete refuses read-only files. Retries like
    ''' DelDirIfExist: up to 10 times, with one-second pauses.
    ''' </summary>
    Public Sub DelFileIfExist(ByVal filename As String)
        'L?schen
        For x = 1 To 10
            Try
                If File.Exists(filename) = True Then
                    If File.GetAttributes(filename) <> 0 Then File.SetAttributes(filename, File.GetAttributes(filename) And Not FileAttributes.ReadOnly)
                    File.Delete(filename)

                End If
                Exit For
            Catch ex As Exception
                If x < 10 Then
                    Sleep(1000)
                End If
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Copies only when SrcPath exists. DstPath counts as a folder when it exists as one or ends in
    ''' a separator, and the source name is then appended, e.g. x.dll to D:\b\ gives D:\b\x.dll.
    ''' Otherwise DstPath is a file path, and its parent folder is created if needed.
    ''' </summary>
    Public Sub CopyFileIfExist(ByVal SrcPath As String, ByVal DstPath As String)
        If File.Exists(SrcPath) Then
            Dim IsDirectory As Boolean
            If Directory.Exists(DstPath) Then
                IsDirectory = True
            Else
                If DstPath.EndsWith("\") Then
                    Directory.CreateDirectory(DstPath)
                    IsDirectory = True
                Else
                    If Directory.Exists(DstPath.Remove(DstPath.LastIndexOfAny("\/".ToCharArray()))) = False Then Directory.CreateDirectory(DstPath.Remove(DstPath.LastIndexOfAny("\/".ToCharArray())))
                    IsDirectory = False
                End If
            End If
            My.Application.DoEvents()
            If IsDirectory Then
                If DstPath.EndsWith("\") = False Then DstPath &= "\"
                DstPath &= Path.GetFileName(SrcPath)
            End If
            ' Deleting the target first, with its read-only flag cleared, keeps the overwriting
            ' copy from failing on a read-only file.
            DelFileIfExist(DstPath)
            File.Copy(SrcPath, DstPath, True)

        End If
    End Sub

    ''' <summary>
    ''' Both roots get a trailing separator, so Substring(SrcPath.Length) gives a relative path; for
    ''' example, C:\s\a\f.txt becomes a\f.txt. Every subfolder is recreated, empty ones included,
    ''' before the files are copied.
    ''' </summary>
    Public Sub CopyDirIfExist(ByVal SrcPath As String, ByVal DstPath As String)
        If SrcPath.EndsWith("\") = False Then SrcPath &= "\"
        If DstPath.EndsWith("\") = False Then DstPath &= "\"
        Dim subDir, srcFile As String

        If Directory.Exists(SrcPath) Then

            For Each subDir In My.Computer.FileSystem.GetDirectories(SrcPath, FileIO.SearchOption.SearchAllSubDirectories)
                If Directory.Exists(DstPath & subDir.Substring(SrcPath.Length)) = False Then Directory.CreateDirectory(DstPath & subDir.Substring(SrcPath.Length))
            Next

            For Each srcFile In My.Computer.FileSystem.GetFiles(SrcPath, FileIO.SearchOption.SearchAllSubDirectories)
                CopyFileIfExist(srcFile, DstPath & srcFile.Substring(SrcPath.Length))
            Next
        End If
    End Sub

    ''' <summary>
    ''' A copy failure raises from CopyFileIfExist before the delete runs, so the source is kept. A
    ''' missing source makes both steps do nothing.
    ''' </summary>
    Public Sub MoveFileIfExist(ByVal SrcPath As String, ByVal DstPath As String)
        CopyFileIfExist(SrcPath, DstPath)
        DelFileIfExist(SrcPath)
    End Sub

    Public Sub MoveDirIfExist(ByVal SrcPath As String, ByVal DstPath As String)
        CopyDirIfExist(SrcPath, DstPath)
        DelDirIfExist(SrcPath)
    End Sub

    ''' <summary>
    ''' Pads each part to four digits, so 6,0,2900,2180 becomes 0006.0000.2900.2180. This lets
    ''' results be compared as strings, as long as no part has more than four digits. Empty input,
    ''' or any part that CInt rejects, gives 0.0.0.0.
    ''' </summary>
    Public Function formatVersion(ByVal Version As String) As String
        ' Writes VersionNumber to 0000.0000.0000.0000
        Try
            formatVersion = ""
            If Version = "" Then
                formatVersion = "0.0.0.0"
                Exit Function
            End If
            If Version.Contains(",") Then Version = Version.Replace(",", ".")   'vbHack (einige Versionen benutzen , statt . als Trennzeichen)
            Dim part As String
            For Each part In Version.Split(".")
                formatVersion = formatVersion & Format(CInt(part), "0000") & "."
            Next
            formatVersion = formatVersion.Remove(formatVersion.Length - 1)
        Catch ex As Exception
            formatVersion = "0.0.0.0"
        End Try
    End Function

    ''' <summary>
    ''' Reverses the padding by passing each part through CInt, so 0007.0000.5730.0013 becomes
    ''' 7.0.5730.13. A non-numeric part raises.
    ''' </summary>
    Public Function unformatVersion(ByVal Version As String) As String
        'Macht . und 000 weg
        unformatVersion = ""
        Dim part As String
        For Each part In Version.Split(".")
            unformatVersion = unformatVersion & CInt(part) & "."
        Next
        unformatVersion = unformatVersion.Remove(unformatVersion.Length - 1)
    End Function

    ''' <summary>
    ''' Holds a file name, whether the file is in cabinet form, and its version. Compressed must be
    ''' set before Filename, because the setter then stores the name with ? in place of the
    ''' underscore. That ? acts as a one-character wildcard when the extracted file is looked up.
    ''' The getter turns the last character back, so foo.dl? gives foo.dl_.
    ''' </summary>
    Private Structure compFileInfo
        Dim Name As String
        Dim Compressed As Boolean
        Dim Version As FileVersionInfo

        Public Property Filename() As String
            Get
                If Compressed = False Or Name.Length = 0 Then Return Name
                Return Name.Remove(Name.Length - 1) & "_"
            End Get
            Set(ByVal value As String)
                ' A name without a trailing underscore always counts as uncompressed. A name with
                ' one is stored unchanged while Compressed is False.
                If value.EndsWith("_") = False Then
                    Name = value
                    Compressed = False
                ElseIf Compressed = True Then
                    Name = value.Remove(value.Length - 1) & "?"
                Else
                    Name = value
                End If
            End Set
        End Property

    End Structure

    ''' <summary>
    ''' Requires a string registry Version with major part 7 or more, both DLLs present, and a
    ''' major file version of at least 7 in mshtml.dll.
    ''' </summary>
    Public Function isIE7() As Boolean
        'Checkt, ob die IE-Files vollst?ndig sind (IE7)
        Dim IERegKey As RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Internet Explorer")
        Dim version_info As Object
        Dim version_type As RegistryValueKind
        version_info = IERegKey.GetValue("Version", Nothing)
        ' The value kind is read while the key is still open; a value that is not a string then
        ' counts as absent.
        If Not version_info Is Nothing Then version_type = IERegKey.GetValueKind("Version")
        IERegKey.Close()
        IERegKey = Nothing
        If version_info Is Nothing Then Return False
        If version_type <> RegistryValueKind.String Then Return False
        If version_info.Length = 0 Then Return False
        ' Val reads the number before the first dot, so 7.0.5730.13 gives 7.
        If Val(version_info.split(".")(0)) < 7 Then Return False

        Dim system32 As String = Environment.GetEnvironmentVariable("WINDIR") & "\SYSTEM32\"
        If File.Exists(system32 & "ieframe.dll") = False Then Return False
        If File.Exists(system32 & "mshtml.dll") = False Then Return False
        If FileVersionInfo.GetVersionInfo(system32 & "mshtml.dll").FileMajorPart < 7 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Returns True as soon as the INIFile reports any listed name. The six file sections that
    ''' FileVerCheck reads are among these names.
    ''' </summary>
    Public Function isEntriesIni(ByVal filename As String) As Boolean
        With New INIFile(filename, Nothing, Nothing)
            If .Contains("dosnet_files") Then GoTo trueexit
            If .Contains("filenames") Then GoTo trueexit
            If .Contains("txtsetup_dirs") Then GoTo trueexit
            If .Contains("txtsetup_files") Then GoTo trueexit
            If .Contains("txtsetup_fileflags") Then GoTo trueexit
            If .Contains("sysoc") Then GoTo trueexit
            If .Contains("txtsetup_remove") Then GoTo trueexit
            If .Contains("dosnet_remove") Then GoTo trueexit
            If .Contains("EditFile") Then GoTo trueexit
            If .Contains("guirunonce") Then GoTo trueexit
            If .Contains("addhive") Then GoTo trueexit
            If .Contains("addreg") Then GoTo trueexit
            If .Contains("delreg") Then GoTo trueexit
            If .Contains("txtsetup_files_pro") Then GoTo trueexit
            If .Contains("txtsetup_files_home") Then GoTo trueexit
            If .Contains("dosnet_files_pro") Then GoTo trueexit
            If .Contains("dosnet_files_home") Then GoTo trueexit
        End With
        Return False
trueexit:
        Return True
    End Function

    ''' <summary>
    ''' Places an updated file, plain or compressed with a name ending in _, into returnpath\I386 in
    ''' the same form as the copy already there. Compressed files are extracted into a scratch
    ''' FILEVERCHECK folder so their versions can be read. If I386 has no copy, EntriesIni can
    ''' declare the file instead. An update older than the I386 copy is deleted.
    ''' </summary>
    Public Sub FileVerCheck(ByVal Filename As String, Optional ByVal EntriesIni As String = "")
        Dim updateFile, i386File As compFileInfo
        If Filename.EndsWith("_") Then
            ' Emptying and recreating the scratch folder means the lookup below only sees this
            ' extraction.
            DelDirIfExist(returnpath & "\FILEVERCHECK\")
            Directory.CreateDirectory(returnpath & "\FILEVERCHECK\")
            updateFile.Compressed = True
            updateFile.Filename = Filename
            ' The extractor in the Other folder unpacks the cabinet, and ShellX waits for it to
            ' finish before the folder is searched.
            ShellX(Chr(34) & Application.StartupPath & "\Other\7z.exe" & Chr(34) & " " & "x" & " " & Chr(34) & updateFile.Filename & Chr(34) & " -o" & Chr(34) & returnpath & "\FILEVERCHECK\" & Chr(34), False, , True)
            ' Searches for the ? pattern stored in Name, as stored and in lower and upper case, so
            ' foo.dl? finds foo.dll in each of those casings. The first hit becomes the path the
            ' version is read from.
            With My.Computer.FileSystem.GetFiles(returnpath & "\FILEVERCHECK\", FileIO.SearchOption.SearchTopLevelOnly, Path.GetFileName(updateFile.Name), LCase(Path.GetFileName(updateFile.Name)), UCase(Path.GetFileName(updateFile.Name)))
                If .Count > 0 Then
                    updateFile.Compressed = True
                    updateFile.Name = .Item(0)
                Else
                    ' Name takes the "_" form first; clearing Compressed before would keep "?".
                    updateFile.Name = updateFile.Filename
                    updateFile.Compressed = False
                End If
            End With
        Else
            updateFile.Compressed = False
            updateFile.Filename = Filename
        End If
        updateFile.Version = FileVersionInfo.GetVersionInfo(updateFile.Name)
        ' From here on, Name is the bare file name that the I386 search and the EntriesIni pattern
        ' use.
        updateFile.Name = Path.GetFileName(updateFile.Name)
        ' This matches either the plain name or its compressed form, for example foo.dll or
        ' foo.dl_, also in capitals as an XP source names them (Mono matches wildcards by case).
        With My.Computer.FileSystem.GetFiles(returnpath & "\I386\", FileIO.SearchOption.SearchTopLevelOnly, updateFile.Name, Mid(updateFile.Name, 1, updateFile.Name.Length - 1) & "_", UCase(updateFile.Name), UCase(Mid(updateFile.Name, 1, updateFile.Name.Length - 1) & "_"))
            If .Count > 0 Then
                If .Item(0).EndsWith("_") Then
                    DelDirIfExist(returnpath & "\FILEVERCHECK\")
                    Directory.CreateDirectory(returnpath & "\FILEVERCHECK\")
                    i386File.Compressed = True
                    ' This extraction replaces the update's extracted file in the scratch folder,
                    ' which is harmless because the update's version has already been read.
                    i386File.Filename = .Item(0)
                    ShellX(Chr(34) & Application.StartupPath & "\Other\7z.exe" & Chr(34) & " " & "x" & " " & Chr(34) & i386File.Filename & Chr(34) & " -o" & Chr(34) & returnpath & "\FILEVERCHECK\" & Chr(34), False, , True)
                    With My.Computer.FileSystem.GetFiles(returnpath & "\FILEVERCHECK\", FileIO.SearchOption.SearchTopLevelOnly, Path.GetFileName(i386File.Name), LCase(Path.GetFileName(i386File.Name)), UCase(Path.GetFileName(i386File.Name)))
                        If .Count > 0 Then
                            i386File.Compressed = True
                            i386File.Name = .Item(0)
                        Else
                            i386File.Name = i386File.Filename
                            i386File.Compressed = False
                        End If
                    End With
                Else
                    i386File.Compressed = False
                    i386File.Filename = .Item(0)
                End If
                i386File.Version = FileVersionInfo.GetVersionInfo(i386File.Name)
                i386File.Name = Path.GetFileName(i386File.Name)
            ElseIf EntriesIni.Length > 0 Then
                If File.Exists(EntriesIni) = True Then
                    If isEntriesIni(EntriesIni) Then
                        With New INIFile(EntriesIni, Nothing, Nothing)
                            Dim section As INISection
                            Dim i As Integer
                            For Each sectionname As String In {"txtsetup_files", "txtsetup_files_pro", "txtsetup_files_home", "dosnet_files", "dosnet_files_pro", "dosnet_files_home"}
                                section = .Section(sectionname)
                                For i = 0 To section.Count - 1
                                    ' Matches lines such as d1,foo.dll or foo.dll = in any case.
                                    ' Dots in the name are escaped so that they match only a
                                    ' literal dot.
                                    If System.Text.RegularExpressions.Regex.IsMatch(section.Item(i), "D.{1,2}," & updateFile.Name.Replace(".", "\.") & "|" & updateFile.Name.Replace(".", "\.") & " ?=", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                                        ' A line containing _x gives an uncompressed target; any
                                        ' other match gives the underscore form.
                                        If section.Item(i).Contains("_x") Then
                                            i386File.Compressed = False
                                            i386File.Filename = updateFile.Name
                                        Else
                                            i386File.Compressed = True
                                            i386File.Filename = Mid(updateFile.Name, 1, updateFile.Name.Length - 1) & "_"
                                        End If
                                        ' Taking the update's own version makes the two versions
                                        ' equal, so the comparison below never rejects this
                                        ' update.
                                        i386File.Version = updateFile.Version
                                        Exit For
                                    End If
                                Next
                                section = Nothing
                                ' Setting Filename also set Name, which ends the search after the
                                ' first match.
                                If i386File.Name IsNot Nothing Then Exit For
                            Next
                        End With
                    End If
                End If
            End If
        End With
        If i386File.Name IsNot Nothing Then
            ' Compares the padded strings, so only a strictly older update is discarded; an equal
            ' version still replaces the I386 copy.
            If formatVersion(updateFile.Version.ProductVersion) < formatVersion(i386File.Version.ProductVersion) Then
                DelFileIfExist(Filename)
                DelDirIfExist(returnpath & "\FILEVERCHECK\")
                Exit Sub
            End If

            ' Filename gives the bare name in each side's form, such as foo.dl_ for a compressed
            ' target. It is joined to I386 for the target and to the update's own folder for the
            ' source.
            i386File.Filename = Path.Combine(returnpath & "\i386\", i386File.Filename)
            updateFile.Filename = Path.Combine(Path.GetDirectoryName(Filename), updateFile.Filename)

            ' The target is removed first because the CopyFile call below does not overwrite.
            DelFileIfExist(i386File.Filename)

            ' When both sides have the same form, the file is copied as is. Otherwise the update
            ' is compressed into the target's underscore name, or extracted straight into I386
            ' when only the update is compressed. Each branch then deletes the original update
            ' file.
            If i386File.Compressed = updateFile.Compressed Then
                My.Computer.FileSystem.CopyFile(updateFile.Filename, i386File.Filename)
                DelFileIfExist(Filename)
            ElseIf i386File.Compressed Then
                ShellX("MAKECAB /D CompressionType=LZX /D CompressionMemory=21 """ & updateFile.Filename & """  """ & i386File.Filename & """", False, , True)
                DelFileIfExist(Filename)
            Else
                ShellX(Chr(34) & Application.StartupPath & "\Other\7z.exe" & Chr(34) & " " & "x" & " " & Chr(34) & updateFile.Filename & Chr(34) & " -o" & Chr(34) & returnpath & "\i386\" & Chr(34), False, , True)
                DelFileIfExist(Filename)
            End If
        End If
        DelDirIfExist(returnpath & "\FILEVERCHECK\")
    End Sub
    ''' <summary>
    ''' Returns the MD5 hash as 32 upper-case hex digits, padding each byte to two digits (0x0A
    ''' gives 0A). Returns an empty string if the file is missing or any error occurs.
    ''' </summary>
    Public Function GetMD5(ByVal file As String) As String
        GetMD5 = ""
        Try
            If IO.File.Exists(file) Then
                ' Opened for reading only, shared with other readers, so neither a read-only flag
                ' nor another program reading the file makes it fail.
                RSchreibschutz(file)
                Dim oFS As FileStream = New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.Read)
                Dim MD5 As New System.Security.Cryptography.MD5CryptoServiceProvider
                Dim Bytes As Byte() = MD5.ComputeHash(oFS)
                oFS.Close()
                Dim nByte As Byte
                For Each nByte In Bytes
                    GetMD5 &= nByte.ToString("X").PadLeft(2, "0")
                Next
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Clears the ReadOnly flag, whatever the other attributes are. Returns True if it changed
    ''' anything.
    ''' </summary>
    Public Function RSchreibschutz(ByVal filename As String) As Boolean
        ' And with the flag is nonzero only when ReadOnly is set, and that converts to True.
        If File.GetAttributes(filename) And FileAttributes.ReadOnly Then
            File.SetAttributes(filename, File.GetAttributes(filename) And Not FileAttributes.ReadOnly)
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Renames the catalogs in i386\svcpack to short sequential names, newest first, and deletes
    ''' the ones not kept. strDates holds comma-separated pairs of a date and a count, where * means
    ''' no limit. The names of deleted catalogs are written to deleted.txt.
    ''' </summary>
    Public Sub catSort(ByVal strDates As String)
        'L?schen-Liste
        For Each catalog As String In My.Computer.FileSystem.GetFiles(returnpath & "\i386\svcpack\", FileIO.SearchOption.SearchTopLevelOnly, "??.CAT")
            ' A two-character name or a three-digit name shows the folder was already renamed, so
            ' the method returns without changing anything.
            If Path.GetFileNameWithoutExtension(catalog) Like "[0-9A-Z][0-9A-Z]" Then
                Exit Sub
            End If
        Next
        For Each catalog As String In My.Computer.FileSystem.GetFiles(returnpath & "\i386\svcpack\", FileIO.SearchOption.SearchTopLevelOnly, "???.CAT")
            If Path.GetFileNameWithoutExtension(catalog) Like "###" Then
                Exit Sub
            End If
        Next

        Dim deletedpacks As String = ""

        If File.Exists(returnpath & "\i386\svcpack\KB900462.CAT") Then
            DelFileIfExist(returnpath & "\i386\svcpack\KB900462.CAT")
            deletedpacks = "KB900462.cat" & vbNewLine
        End If

        Dim catalogs() As String
        Dim i As Integer

        'Liste mit Datum
        With My.Computer.FileSystem.GetFiles(returnpath & "\i386\svcpack\", FileIO.SearchOption.SearchTopLevelOnly, "*.CAT", "*.cat")
            'Liste mit Datum sortieren
            ReDim catalogs(0 To .Count - 1)
            .CopyTo(catalogs, 0)
        End With
        errstep = "catSort-01"
        Dim catalogDates() As Date
        ReDim catalogDates(catalogs.GetUpperBound(0))
        For i = 0 To catalogs.GetUpperBound(0)
            catalogDates(i) = My.Computer.FileSystem.GetFileInfo(catalogs(i)).LastWriteTime
        Next

        errstep = "catSort-02"
        For i = 0 To catalogs.GetUpperBound(0)
            catalogs(i) = LCase(Path.GetFileNameWithoutExtension(catalogs(i)))
        Next

        errstep = "catSort-03"
        ' Sorting by date carries the names along with their dates. Both arrays are then reversed,
        ' so an index is the same catalog in each, newest first.
        Array.Sort(Of Date, String)(catalogDates, catalogs)
        Array.Reverse(catalogs)
        Array.Sort(Of Date)(catalogDates)
        Array.Reverse(catalogDates)
        errstep = "catSort-04"
        Dim minDate As Date   'Immer 00:00
        Dim maxCount As Long
        Dim catIndex As Integer = 0
        Dim renamed As Integer = 0
        Dim number As Integer = 0
        ' In each pair, up to the count of catalogs dated on or after the date are renamed, and
        ' the further catalogs still on or after it are deleted. Example with the pairs X 2 and *
        ' * and five catalogs, three newer than X: the two newest become 000 and 001, the third is
        ' deleted, and the two older become 002 and 003.
        For Each pair As String In Split(strDates, ",")
            With Split(Trim(pair), " ")
                If .GetValue(0) = "*" Then
                    ' Nothing is the earliest possible Date, so every catalog passes the date
                    ' test.
                    minDate = Nothing
                Else
                    ' The date is parsed with a fixed culture, so the expected format does not
                    ' depend on the machine's settings.
                    minDate = DateTime.Parse(.GetValue(0), System.Globalization.CultureInfo.CreateSpecificCulture("en-CA"))
                End If
                If .GetValue(1) = "*" Then
                    maxCount = -1
                Else
                    maxCount = .GetValue(1)
                End If
            End With
            errstep = "catSort-05"
            renamed = 0
            Do Until catIndex > catalogs.GetUpperBound(0) Or (Not maxCount = -1 And renamed >= maxCount)
                If catalogDates(catIndex) >= minDate Then
                    ' The optionen setting chooses between formatExplorer names and three-digit
                    ' numbers; for example, number 5 gives 0E or 005.
                    If My.Forms.optionen.NewCatRename.Checked Then
                        Rename(returnpath & "\i386\svcpack\" & catalogs(catIndex) & ".cat", returnpath & "\i386\svcpack\" & formatExplorer(number) & ".CAT")
                    Else
                        Rename(returnpath & "\i386\svcpack\" & catalogs(catIndex) & ".cat", returnpath & "\i386\svcpack\" & number.ToString("000") & ".CAT")
                    End If
                    catIndex += 1
                    renamed += 1
                    ' number is not reset between pairs, so numbering carries on across all pairs
                    ' without repeats.
                    number += 1
                Else
                    Exit Do
                End If
            Loop
            Do Until catIndex > catalogs.GetUpperBound(0) OrElse catalogDates(catIndex) < minDate
                DelFileIfExist(returnpath & "\i386\svcpack\" & catalogs(catIndex) & ".cat")
                deletedpacks = deletedpacks & catalogs(catIndex) & ".cat" & vbNewLine
                catIndex += 1
            Loop
        Next
        errstep = "catSort-06"
        ' Catalogs that no pair reached are deleted.
        Do Until catIndex > catalogs.GetUpperBound(0)
            DelFileIfExist(returnpath & "\i386\svcpack\" & catalogs(catIndex) & ".cat")
            deletedpacks = deletedpacks & catalogs(catIndex) & ".cat" & vbNewLine
            catIndex += 1
        Loop
        errstep = "catSort-07"
        ' The file is written only when something was deleted, and it replaces any earlier list.
        If deletedpacks.Length > 0 Then My.Computer.FileSystem.WriteAllText(returnpath & "\i386\svcpack\deleted.txt", deletedpacks, False)
    End Sub

    ''' <summary>
    ''' Maps a number to a distinct two-character name. Below 270, multiples of 27 give 00 to 09 and
    ''' other values give a digit and a letter: 1 gives 0A, 26 gives 0Z, 27 gives 01, 28 gives 1A.
    ''' The values 270 to 359 give 10 to 99. From 360 on, blocks of 36 give a letter and then a
    ''' digit or letter: 360 gives A0, 370 gives AA, 396 gives B0.
    ''' </summary>
    Public Function formatExplorer(ByVal Value As Long) As String
        If Value < 270 Then
            If Value Mod 27 = 0 Then
                formatExplorer = "0" & Value / 27
            Else
                errstep = "catFormat-01"
                formatExplorer = Int(Value / 27) & Mid("ABCDEFGHIJKLMNOPQRSTUVWXYZ", Value Mod 27, 1)
            End If
        ElseIf Value < 360 Then
            formatExplorer = Value - 260
        Else
            errstep = "catFormat-02"
            formatExplorer = Mid("ABCDEFGHIJKLMNOPQRSTUVWXYZ", Int((Value - 360) / 36) + 1, 1)
            ' Because 360 is a multiple of 36, Value Mod 36 restarts at 0 for each new leading
            ' letter: 0 to 9 add that digit, and 10 to 35 add A to Z.
            If Value Mod 36 < 10 Then
                errstep = "catFormat-03"
                formatExplorer = formatExplorer & Value Mod 36
            Else
                errstep = "catFormat-04"
                formatExplorer = formatExplorer & Mid("ABCDEFGHIJKLMNOPQRSTUVWXYZ", Value Mod 36 - 9, 1)
            End If
        End If
    End Function

    ''' <summary>
    ''' Regenerates I386\svcpack.inf as ASCII, overwriting any earlier copy. Every .cat file in
    ''' i386\svcpack is listed in upper case, in the order set by the sortExplorer comparer.
    ''' SetupHotfixesToRun is left empty, and svcpack.txt is deleted afterwards.
    ''' </summary>
    Public Sub WriteSvcpackINF()
        errstep = "writeSvcpackINF"
        Dim catalogs() As String
        Dim i As Integer
        With My.Computer.FileSystem.GetFiles(returnpath & "\i386\svcpack", FileIO.SearchOption.SearchTopLevelOnly, "*.CAT", "*.cat")
            ReDim catalogs(0 To .Count - 1)
            .CopyTo(catalogs, 0)
        End With
        Array.Sort(catalogs, New sortExplorer)
        errstep = "writeSvcpackINF-01"
        Dim svcpack As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(returnpath & "\I386\svcpack.inf", False, System.Text.Encoding.ASCII)
        svcpack.WriteLine("[Version]")
        svcpack.WriteLine("Signature=""$Windows NT$""")
        svcpack.WriteLine("MajorVersion=5")
        svcpack.WriteLine("MinorVersion=1")
        svcpack.WriteLine("BuildNumber=2600")
        svcpack.WriteLine("")
        svcpack.WriteLine("[SetupData]")
        svcpack.WriteLine("CatalogSubDir=""\i386\svcpack""")
        svcpack.WriteLine("")
        svcpack.WriteLine("[ProductCatalogsToInstall]")
        errstep = "writeSvcpackINF-05"
        For i = 0 To UBound(catalogs)
            svcpack.WriteLine(UCase(Path.GetFileName(catalogs(i))))
        Next
        svcpack.WriteLine("")
        svcpack.WriteLine("[SetupHotfixesToRun]")

        svcpack.Close()
        svcpack = Nothing
        DelFileIfExist(returnpath & "\svcpack.txt")
    End Sub

End Module
