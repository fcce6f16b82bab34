Imports Updatepack

' FileVerCheck on the folder fvc: its I386 holds files as an XP source names them, upd holds the
' update's files. Mono's own assemblies give two product versions, 4.0.0.0 and 4.6.57.0.
Public Class FileVerCheckTests
    Private Const Older As String = "/usr/lib/mono/4.5/Mono.Posix.dll"
    Private Const Newer As String = "/usr/lib/mono/4.5/Accessibility.dll"

    ' Copies a file below fvc under a name, packed into the cabinet packedAs if that is given.
    Private Sub Place(ByVal source As String, ByVal relative As String, Optional ByVal packedAs As String = Nothing)
        Directory.CreateDirectory(Path.GetDirectoryName(Pack & "/fvc/" & relative))
        File.Copy(source, Pack & "/fvc/" & relative)
        If packedAs Is Nothing Then Return
        Process.Start("MAKECAB", "/D CompressionType=LZX " & Pack & "/fvc/" & relative & " " & Pack & "/fvc/" & packedAs).WaitForExit()
        File.Delete(Pack & "/fvc/" & relative)
    End Sub

    ' The MD5 of the one file in a cabinet below fvc.
    Private Function CabMd5(ByVal relative As String) As String
        Clear("fvc/out")
        Process.Start("cabextract", "-q -d " & Pack & "/fvc/out " & Pack & "/fvc/" & relative).WaitForExit()
        Return Md5("fvc/out/" & Path.GetFileName(Directory.GetFiles(Pack & "/fvc/out")(0)))
    End Function

    <Fact>
    Public Sub NewerVersionReplacesI386CopyInItsCompression()
        Clear("fvc")
        Place(Older, "I386/newer.dll", "I386/NEWER.DL_")
        Place(Newer, "upd/newer.dll")
        Place(Newer, "I386/OLDER.DLL")
        Place(Older, "upd/older.dll")
        Place(Older, "I386/CMP.DLL")
        Place(Newer, "upd/cmp.dll", "upd/cmp.dl_")
        funktionen.returnpath = Pack & "/fvc"
        Run(Sub()
                For Each f As String In {"newer.dll", "older.dll", "cmp.dl_"}
                    funktionen.FileVerCheck(Pack & "/fvc/upd/" & f)
                Next
            End Sub)
        Assert.Equal(Md5(Newer), CabMd5("I386/NEWER.DL_"))
        Assert.Equal(Md5(Newer), Md5("fvc/I386/OLDER.DLL"))
        Assert.Equal(Md5(Newer), Md5("fvc/I386/CMP.DLL"))
        Assert.Empty(Directory.GetFiles(Pack & "/fvc/upd"))
        Assert.False(Directory.Exists(Pack & "/fvc/FILEVERCHECK"))
    End Sub

    <Fact>
    Public Sub FileNotInI386IsAddedAsTheEntriesIniSays()
        Clear("fvc")
        Put("fvc\upd\entries_u.ini", "[txtsetup_files]", "packed.dll = 1,,,,,,,2,0,0", "[dosnet_files]", "d1,plain.dll,_x")
        Put("fvc\upd\packed.dll", "packed")
        Put("fvc\upd\plain.dll", "plain")
        Put("fvc\upd\unlisted.dll", "unlisted")
        ' Names ending in "_" that hold no cabinet, in the update and in I386.
        Put("fvc\upd\fake.dl_", "no cabinet")
        Put("fvc\upd\fake2.dll", "fake2")
        Put("fvc\I386\FAKE2.DL_", "no cabinet")
        Dim packed As String = Md5("fvc\upd\packed.dll")
        funktionen.returnpath = Pack & "/fvc"
        Run(Sub()
                For Each f As String In {"packed.dll", "plain.dll", "unlisted.dll", "fake.dl_", "fake2.dll"}
                    funktionen.FileVerCheck(Pack & "/fvc/upd/" & f, Pack & "/fvc/upd/entries_u.ini")
                Next
            End Sub)
        Assert.Equal(packed, CabMd5("I386/packed.dl_"))
        Assert.Equal("plain", Read("fvc\I386\plain.dll").Trim())
        Assert.True(File.Exists(Pack & "/fvc/upd/fake.dl_"))
        Assert.Equal({"FAKE2.DL_", "packed.dl_", "plain.dll"}, Directory.GetFiles(Pack & "/fvc/I386").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
        Assert.True(File.Exists(Pack & "/fvc/upd/unlisted.dll"))
        Assert.False(File.Exists(Pack & "/fvc/upd/packed.dll") OrElse File.Exists(Pack & "/fvc/upd/plain.dll"))
    End Sub
End Class
