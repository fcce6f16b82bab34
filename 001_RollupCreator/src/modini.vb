' File helpers: an MD5 hash of a file as hex text, and delete, copy and move routines for single
' files and whole folder trees. Copying creates missing target folders and deletes an existing
' target first, and moving is a copy followed by deleting the source. Deletion clears read-only
' flags and retries up to ten times with one-second pauses, while DelTree raises an error whenever
' anything is left, which is what drives those retries.
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Module modini
    Public IniDatei, returnPath, _
    cmdline, AppStartDir As String
    Public SP, NextSP As Integer
    ''' <summary>
    ''' Blocks the calling thread; used for the pauses between retries.
    ''' </summary>
    Public Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)
    ''' <summary>
    ''' Returns an empty string when the file is missing or any step fails, otherwise 32 uppercase
    ''' hex characters.
    ''' </summary>
    Public Function GetMD5(ByVal file As String) As String
        GetMD5 = ""
        Try
            If Not IO.File.Exists(file) Then Exit Function
            ' Opened for reading only, shared with other readers, so neither a read-only flag nor
            ' another program reading the file makes it fail.
            Call RSchreibschutz(file)
            Dim S As FileStream = New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim MD5 As System.Security.Cryptography.MD5CryptoServiceProvider = _
                   New System.Security.Cryptography.MD5CryptoServiceProvider
            Dim hash As Byte() = MD5.ComputeHash(S)
            S.Close()
            Dim b As Byte
            For Each b In hash
                ' Each byte is padded to two digits, e.g. byte 10 gives "A", then "0A".
                GetMD5 &= b.ToString("X").PadLeft(2, "0"c)
            Next
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' A failed attempt waits one second, except after the tenth, and a final failure is swallowed.
    ''' </summary>
    Public Sub DelDirIfExist(ByVal dir As String)
        For i As Integer = 1 To 10
            Try
                If Not Directory.Exists(dir) Then Exit For
                DelTree(dir)
            Catch ex As Exception
                If i < 10 Then Sleep(1000)
                Continue For
            End Try
            Exit For
        Next
    End Sub
    ''' <summary>
    ''' Works depth first: subfolders, then this folder's files, then the folder itself.
    ''' </summary>
    Public Sub DelTree(ByVal Pathname As String)
        Dim success As Boolean = True
        Dim failedfiles As New Collection
        Dim dirs, fils As String
        For Each dirs In My.Computer.FileSystem.GetDirectories(Pathname)
            Try
                DelTree(dirs)
                ' DelTree has removed the folder itself unless it failed.
                If Directory.Exists(dirs) Then My.Computer.FileSystem.DeleteDirectory(dirs, _
                    FileIO.DeleteDirectoryOption.ThrowIfDirectoryNonEmpty)
            Catch ex As Exception
                success = False
            End Try
        Next
        ' Files are skipped once a subfolder failed, since this folder cannot be removed anyway.
        If success Then
            For Each fils In My.Computer.FileSystem.GetFiles(Pathname)
                Try
                    My.Computer.FileSystem.DeleteFile(fils)
                Catch ex As Exception
                    success = False
                    failedfiles.Add(fils)
                End Try
            Next fils
        End If
        If success Then
            Try
                My.Computer.FileSystem.DeleteDirectory(Pathname, _
                    FileIO.DeleteDirectoryOption.ThrowIfDirectoryNonEmpty)
            Catch ex As Exception
                success = False
            End Try
        End If
        ' Undeletable files lose their read-only flag so a later attempt can remove them.
        If Not success Then
            For Each fils In failedfiles
                Try
                    Dim ThisAttr As FileAttributes = _
                        IO.File.GetAttributes(fils)
                    If ThisAttr And FileAttributes.ReadOnly Then
                        ThisAttr = ThisAttr And Not FileAttributes.ReadOnly
                        IO.File.SetAttributes(fils, ThisAttr)
                    End If
                Catch ex As Exception
                End Try
            Next fils
            ' The raised error is what makes DelDirIfExist try again.
            Err.Raise(vbObjectError + 13)
        End If
    End Sub
    ' löschen einer Datei wenn diese vorhanden ist
    Public Sub DelFileIfExist(ByVal filename As String)
        ' Same retry pattern as DelDirIfExist, with the read-only flag cleared because deleting a
        ' read-only file fails.
        For i As Integer = 1 To 10
            Try
                If Not File.Exists(filename) Then Exit For
                If File.GetAttributes(filename) And FileAttributes.ReadOnly Then
                    File.SetAttributes(filename, _
                    File.GetAttributes(filename) And Not FileAttributes.ReadOnly)
                End If
                My.Computer.FileSystem.DeleteFile(filename)
            Catch ex As Exception
                If i < 10 Then Sleep(1000)
                Continue For
            End Try
            Exit For
        Next
    End Sub
    ' kopieren einer Datei wenn diese vorhanden ist
    Public Sub CopyFileIfExist(ByVal SrcPath As String, ByVal DstPath As String)
        If Not File.Exists(SrcPath) Then Exit Sub

        Dim IsDirectory As Boolean
        ' An existing folder or a path ending in a backslash is a target folder; anything else is
        ' a full file name whose parent folder is created.
        If Directory.Exists(DstPath) Then
            IsDirectory = True
        ElseIf DstPath.EndsWith("\") Then
            Directory.CreateDirectory(DstPath)
            IsDirectory = True
        Else
            If Not Directory.Exists(DstPath.Remove(DstPath.LastIndexOf("\"))) Then
                Directory.CreateDirectory(DstPath.Remove(DstPath.LastIndexOf("\")))
            End If
            IsDirectory = False
        End If
        My.Application.DoEvents()
        If IsDirectory Then
            If Not DstPath.EndsWith("\") Then DstPath &= "\"
            ' E.g. source "D:\a\x.dll" and target "C:\out" become "C:\out\x.dll".
            DstPath &= Path.GetFileName(SrcPath)
        End If
        ' Removes an existing target, clearing its read-only flag, before copying over it.
        DelFileIfExist(DstPath)
        File.Copy(SrcPath, DstPath, True)
    End Sub

    ' kopieren einer Directory wenn diese vorhanden ist
    Public Sub CopyDirIfExist(ByVal SrcPath As String, ByVal DstPath As String)
        ' The trailing backslashes make Substring(SrcPath.Length) a relative path, e.g. "C:\a\"
        ' and "C:\a\b\c.txt" give "b\c.txt".
        If Not SrcPath.EndsWith("\") Then SrcPath &= "\"
        If Not DstPath.EndsWith("\") Then DstPath &= "\"
        If Directory.Exists(SrcPath) Then
            ' Folders are created first so that empty subfolders are copied too.
            For Each dir As String In _
                My.Computer.FileSystem.GetDirectories(SrcPath, _
                FileIO.SearchOption.SearchAllSubDirectories)
                If Not Directory.Exists(DstPath & dir.Substring(SrcPath.Length)) Then
                    Directory.CreateDirectory(DstPath & dir.Substring(SrcPath.Length))
                End If
            Next
            For Each File As String In _
                My.Computer.FileSystem.GetFiles(SrcPath, _
                FileIO.SearchOption.SearchAllSubDirectories)
                CopyFileIfExist(File, DstPath & File.Substring(SrcPath.Length))
            Next
        End If
    End Sub

    ' verschieben einer Datei wenn diese vorhanden ist
    Public Sub MoveFileIfExist(ByVal SrcPath As String, ByVal DstPath As String)
        ' The source is deleted only if the copy returned without an error; a missing source makes
        ' both steps do nothing.
        CopyFileIfExist(SrcPath, DstPath)
        DelFileIfExist(SrcPath)
    End Sub

    ' verschieben einer Directory wenn diese vorhanden ist
    Public Sub MoveDirIfExist(ByVal SrcPath As String, ByVal DstPath As String)
        CopyDirIfExist(SrcPath, DstPath)
        DelDirIfExist(SrcPath)
    End Sub
    ''' <summary>
    ''' Returns True only when the flag was set and has now been cleared.
    ''' </summary>
    Public Function RSchreibschutz(ByVal filename As String) As Boolean 'Setzt den Readonlystatus von Dateien ab
        ' Any read-only file loses the flag, whatever its other attributes; others are left
        ' unchanged and return False.
        If File.GetAttributes(filename) And FileAttributes.ReadOnly Then
            File.SetAttributes(filename, File.GetAttributes(filename) And Not FileAttributes.ReadOnly)
            Return True
        Else
            Return False
        End If
    End Function
End Module
