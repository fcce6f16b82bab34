Imports RollupCreator

' RollupCreator's start, editor, quiet mode and error dialog, run from pack\update as Updatepack
' starts it.
Public Class RollupCreatorTests
    ' Two INF/VER pairs: KB111111.VER holds a good and a wrong-MD5 line, kb222222.ver repeats the
    ' good one; the INF files share [ProductFiles].
    Private Sub MakePack()
        ' Clears the working folders so each test starts from the same INF/VER pairs with no
        ' sections left from before.
        Clear("update\inf-ver-files")
        Clear("update\sections")
        Put("entries.ini", "[general]", "servicepack=sp2")
        Put("SP2QFE\filea.dll", "filea content")
        Put("SP2QFE\FileB.dll", "fileb content")
        ' The stored name and version are what quiet mode, which has no form to fill, writes into
        ' Title.
        Put("update\rollupcreator.ini", "[data]", "name=Old", "version=0.1")
        Put("update\inf-ver-files\KB111111.INF", "[Version]", "Signature=""$Windows NT$""", "[ProductFiles]", "filea.dll", "Title=%name% %version%")
        Put("update\inf-ver-files\kb222222.inf", "[ProductFiles]", "fileb.dll", "[Other]", "x=1")
        ' The path spelling differs from the folder's case, and only the first line's MD5 matches
        ' its file.
        Put("update\inf-ver-files\KB111111.VER", "[SourceFileInfo]", "sp2qfe\filea.dll=" & Md5("SP2QFE\filea.dll") & ",5.1.2600.1,14", "SP2QFE\FileB.dll=00000000000000000000000000000000,5.1.2600.2,14")
        Put("update\inf-ver-files\kb222222.ver", "[SourceFileInfo]", "sp2qfe\filea.dll=" & Md5("SP2QFE\filea.dll") & ",5.1.2600.1,14")
    End Sub

    Private Function Start() As welcome
        MakePack()
        ' Sets the module's start folder, command line and service pack, then fills the start
        ' window's fields as a user would.
        modini.AppStartDir = Pack & "\update"
        modini.cmdline = ""
        modini.SP = 2
        Dim w As welcome = Global.RollupCreator.My.MyProject.Forms.welcome
        w.infandverpath.Text = Pack & "\update\inf-ver-files"
        w.rootfolder.Text = Pack
        w.target.Text = Pack & "\update"
        w.RollupName.Text = "MyRollup"
        w.version.Text = "2.5"
        Return w
    End Function

    <Fact>
    Public Sub StartWritesSettingsSectionsAndCheckedVerLines()
        Run(Sub()
                Dim w As welcome = Start()
                ' An earlier run's sections twelve folders deep, and a root-folder file that another
                ' program is reading (named as the VER line names it).
                Put("update\sections\" & String.Join("\", Enumerable.Repeat("old", 12)) & "\x.txt", "old")
                ' The file stays open for reading during work; the expected update-ver.txt line
                ' shows it is still read and checked.
                Using reader As New FileStream(Pack & "/sp2qfe/filea.dll", FileMode.Open, FileAccess.Read, FileShare.Read)
                    ' Calls work directly rather than going through the start button.
                    CallPrivate(w, "work")
                End Using
            End Sub)
        ' The old sections tree is removed even when it is twelve levels deep.
        Assert.False(Directory.Exists(Pack & "/update/sections/old"))
        Assert.Contains("name=MyRollup", Read("update\rollupcreator.ini"))
        Assert.Contains("version=2.5", Read("update\rollupcreator.ini"))
        Assert.Contains("fileb.dll", Read("update\sections\ProductFiles.txt"))
        Assert.Contains("filea.dll", Read("update\sections\ProductFiles.txt"))
        Assert.Equal("x=1", Read("update\sections\Other.txt"))
        ' Only the line whose MD5 matches is kept, and its repeat from kb222222.ver appears just
        ' once.
        Assert.Equal("sp2qfe\filea.dll=" & Md5("SP2QFE\filea.dll") & ",5.1.2600.1,14" & vbLf, Read("update\sections\update-ver.txt"))
        Assert.False(File.Exists(Pack & "/update/tmp.txt"))
    End Sub

    <Fact>
    Public Sub EditorSavesEditsAndBuildsRollupWithNameAndVersion()
        Run(Sub()
                CallPrivate(Start(), "work")
                Dim ed As edittext = Global.RollupCreator.My.MyProject.Forms.edittext
                ed.Show()
                ' Changing the selection saves the shown text, so the edit to Other.txt is written
                ' before Button4 builds the rollup.
                ed.ListBox1.SelectedItem = "Other.txt"
                ed.TextBox1.Text = "x=1" & vbCrLf & "edited=yes"
                ed.ListBox1.SelectedItem = "ProductFiles.txt"
                ed.Button4.PerformClick()
                ed.Hide()
            End Sub)
        Dim inf As String = Read("update\rollup.inf")
        Assert.Contains("edited=yes", Read("update\sections\Other.txt"))
        Assert.Contains("[Other]" & vbLf & "x=1" & vbLf & "edited=yes", inf)
        Assert.Contains("Title=MyRollup 2.5", inf)
        ' The VER lines end up in rollup.ver, and the INF carries no trace of update-ver.
        Assert.DoesNotContain("update-ver", inf)
        Assert.StartsWith("[SourceFileInfo]" & vbLf & "sp2qfe\filea.dll=", Read("update\rollup.ver"))
    End Sub

    <Fact>
    Public Sub QuietModeBuildsWithoutWindowAndEnds()
        MakePack()
        ' Deleted first so the checks below can only pass on a file this run wrote.
        File.Delete(Pack & "/update/rollup.inf")
        Dim p As New Process
        p.StartInfo.FileName = "mono"
        ' Runs as a separate process under mono, with the switch Updatepack passes and the update
        ' folder as working directory.
        p.StartInfo.Arguments = Pack & "/update/RollupCreator.exe /rollup-quiet"
        p.StartInfo.WorkingDirectory = Pack & "/update"
        p.StartInfo.UseShellExecute = False
        p.Start()
        ' Quiet mode must end by itself within 60 seconds.
        Assert.True(p.WaitForExit(60000))
        Assert.Contains("Title=Old 0.1", Read("update\rollup.inf"))
        Assert.Contains("filea.dll=", Read("update\rollup.ver"))
    End Sub

    <Fact>
    Public Sub MissingInfVerFolderShowsErrorDialogAndKeepsTheStartWindow()
        ' Cleared so that only the dialogs shown during this test's Run are checked below.
        Seen.Clear()
        ' Deleted so its absence below shows that no rollup was built.
        File.Delete(Pack & "/update/rollup.ver")
        Run(Sub()
                Dim w As welcome = Start()
                w.infandverpath.Text = Pack & "\update\missing"
                w.Show()
                CallPrivate(w, "StartButton", Nothing, EventArgs.Empty)
                ' After the error the start window stays open with Button2 enabled and the editor
                ' hidden.
                Assert.True(w.Visible)
                Assert.True(w.Button2.Enabled)
                Assert.False(Global.RollupCreator.My.MyProject.Forms.edittext.Visible)
                w.Hide()
            End Sub)
        Assert.Contains(Seen, Function(s) s.StartsWith("error: "))
        ' No prompt to build at once follows the error.
        Assert.DoesNotContain(Seen, Function(s) s.Contains("Sofort erstellen?"))
        Assert.False(File.Exists(Pack & "/update/rollup.ver"))
    End Sub

    <Fact>
    Public Sub ClosingTheEditorClosesTheStartWindowWhichRemovesTmpTxt()
        Run(Sub()
                ' Loading the start window makes the runner's folder, the pack folder, its own.
                Dim w As welcome = Global.RollupCreator.My.MyProject.Forms.welcome
                w.Show()
                w.Hide()
                Put("tmp.txt", "left over")
                ' The editor's FormClosed handler disposes the start window, and that closing
                ' deletes tmp.txt from the pack folder.
                CallPrivate(Global.RollupCreator.My.MyProject.Forms.edittext, "edittext_FormClosed", Nothing, New FormClosedEventArgs(CloseReason.UserClosing))
                Assert.True(w.IsDisposed)
            End Sub)
        Assert.False(File.Exists(Pack & "/tmp.txt"))
    End Sub
End Class
