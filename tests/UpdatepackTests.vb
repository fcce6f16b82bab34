Imports Updatepack
Imports UpForms = Updatepack.My.MyProject

' Updatepack's windows, run from the pack folder with an XP source of the tests' own in xpsrc.
Public Class UpdatepackTests
    ' Three hotfixes: KB100002 brings a newer kernel32.dll than KB100001, so KB100001 depends on it.
    Private Sub MakePack()
        ' Each hotfix lists its files with versions in brackets; KB100001 and KB100002 both bring
        ' kernel32.dll, at 5.1.2600.100 and 5.1.2600.200, and the wizard is expected to report the
        ' higher one as KB100001's dependency. SelectedUpdates gives KB100001 the value 2 and
        ' KB100002 the value 1, while Extra1 has none. Hotfix.Reg.Del names hotfix.inf with its
        ' section, and Extra1's own files section, so lines of unchecked hotfixes can be taken out
        ' of it.
        Put("Updatepack.ini", "[Hotfix.Files]", "KB100001=kernel32.dll(5.1.2600.100),ntdll.dll(5.1.2600.1)", "KB100002=kernel32.dll(5.1.2600.200)", "Extra1=extra.dll(1.0)",
            "[Descriptions]", "KB100001=Erster Fix", "[SelectedUpdates]", "KB100001=2", "KB100002=1",
            "[Hotfix.Reg.Del]", "Destfile=hotfix.inf", "Section=Product.Add.Reg", "Extra1=Extra1.Files")
        ' extra.dll is listed in the dosnet list here as well; the hotfix-page test expects that
        ' line gone once Extra1 is left out. The GUIRUNONCE command is expected to end up in
        ' serepack.bat.
        Put("entries.ini", "[general]", "servicepack=sp2", "[dosnet_files]", "d1,newfile.dll", "d1,extra.dll", "[txtsetup_files]", "newfile.dll = 1,,,,,,,2,0,0", "[GUIRUNONCE]", "cmd /c echo hi")
        ' Deleted so every test starts without an entries_org.ini left behind by an earlier test.
        File.Delete(Pack & "/entries_org.ini")
        ' Emptied first because other tests add files here, such as setup.exe and the KB300001 to
        ' KB300003 libraries, which would otherwise carry over.
        Clear("SP2QFE")
        ' This content is what AssertIntegrated looks for inside NTDLL.DL_ after integration,
        ' where the source holds "ntdll old".
        Put("SP2QFE\ntdll.dll", "ntdll new")
        Put("SP2QFE\newfile.dll", "new file")
        ' Newer than the spfile.dll that MakeSource packs into SP2.CAB, so the cabinet must be
        ' rebuilt for AssertIntegrated to pass.
        Put("SP2QFE\spfile.dll", "sp file new")
        Put("SP2QFE\extra.dll", "extra")
        ' One line per hotfix under Product.Add.Reg lets the hotfix-page test check that
        ' KB100001's line stays while Extra1's is removed.
        Put("SP2QFE\hotfix.inf", "[Product.Add.Reg]", "KB100001 key", "Extra1 key", "[Extra1.Files]", "extra.dll")
        ' Only KB100001 and Extra1 bring catalogs from the pack; KB100002's catalog already sits
        ' in the source's svcpack folder.
        Put("SP2QFE\svcpack\KB100001.CAT", "cat1")
        Put("SP2QFE\svcpack\Extra1.CAT", "cat3")
    End Sub

    ' An XP source with SP2: compressed files, cabinets and setup lists.
    Private Sub MakeSource()
        ' Rebuilt from nothing each time, because integration rewrites the source's files and
        ' cabinets in place.
        Clear("xpsrc")
        ' The source gets both empty marker files; the picker test's nosp folder has only win51
        ' and is expected to be refused with the Service Pack 2 message.
        Put("xpsrc\WIN51", "")
        Put("xpsrc\WIN51IP.SP2", "")
        ' The doubled quotes yield the value "\" for directory 1; ntdll.dll is the one file setup
        ' already knows.
        Put("xpsrc\I386\txtsetup.sif", "[WinntDirectories]", "1 = ""\""", "[SourceDisksFiles]", "ntdll.dll = 1,,,,,,,2,0,0", "[FileFlags]")
        Put("xpsrc\I386\dosnet.inf", "[Files]", "d1,ntdll.dll")
        Put("xpsrc\I386\ntdll.dll", "ntdll old")
        Put("xpsrc\I386\sysoc.inf", "[Components]", "old=1")
        Put("xpsrc\I386\svcpack.inf", "[Version]")
        Put("xpsrc\I386\svcpack\KB100002.CAT", "cat2")
        Put("xpsrc\cabin\spfile.dll", "sp file old")
        Put("xpsrc\cabin\drv.sys", "driver")
        Put("xpsrc\cabin\mms.dll", "mms")
        Put("xpsrc\cabin\setup.exe", "deploy")
        ' Each pair is a plain file and the cabinet it goes into, so the source ends up holding
        ' only compressed forms, like a real one: NTDLL.DL_ holds ntdll.dll, and SP2.CAB holds
        ' spfile.dll.
        For Each c() As String In {New String() {"I386\ntdll.dll", "I386\NTDLL.DL_"}, New String() {"I386\sysoc.inf", "I386\sysoc.in_"}, New String() {"I386\svcpack.inf", "I386\svcpack.in_"},
                                   New String() {"cabin\spfile.dll", "I386\SP2.CAB"}, New String() {"cabin\drv.sys", "I386\DRIVER.CAB"}, New String() {"cabin\mms.dll", "I386\mmssetup.cab"}, New String() {"cabin\setup.exe", "SUPPORT\TOOLS\deploy.cab"}}
            ' MAKECAB is given the target folder only after it has been made; SUPPORT\TOOLS would
            ' not exist otherwise.
            Directory.CreateDirectory(Path.GetDirectoryName(Pack & "/xpsrc/" & c(1).Replace("\", "/")))
            ' WaitForExit lets the cabinet be finished before the plain file is deleted on the
            ' next line.
            Process.Start("MAKECAB", "/D CompressionType=LZX " & Pack & "/xpsrc/" & c(0).Replace("\", "/") & " " & Pack & "/xpsrc/" & c(1).Replace("\", "/")).WaitForExit()
            File.Delete(Pack & "/xpsrc/" & c(0).Replace("\", "/"))
        Next
    End Sub

    ' The text of the files in a cabinet below the pack folder.
    Private Function CabText(ByVal relative As String) As String
        ' With -p, cabextract writes every member of the cabinet to standard output, and -q keeps
        ' its messages out. The text read is therefore the members' contents joined together,
        ' which the asserts search with Contains.
        Dim p As New Process
        p.StartInfo = New ProcessStartInfo("cabextract", "-q -p " & Pack & "/" & relative.Replace("\", "/")) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        p.Start()
        Return p.StandardOutput.ReadToEnd()
    End Function

    ' A fresh wizard, loaded as willkommen opens it.
    Private Function Wizard() As doupdate
        ' Assigning Nothing drops the default instance, so the next read builds a new doupdate and
        ' Show runs its Load again, reading the pack's ini files afresh.
        UpForms.Forms.doupdate = Nothing
        UpForms.Forms.doupdate.Show()
        Return UpForms.Forms.doupdate
    End Function

    <Fact>
    Public Sub StartPageOpensEachWizardPageAndBackComesBack()
        MakePack()
        Run(Sub()
                ' The wizard is reset so the start page's button opens a new one and not one left
                ' by an earlier test.
                UpForms.Forms.doupdate = Nothing
                Dim w As willkommen = UpForms.Forms.willkommen
                ' The runner's own arguments would be taken as a source folder, so Load is left out.
                RemoveHandler w.Load, CType([Delegate].CreateDelegate(GetType(EventHandler), w, "willkommen_Load"), EventHandler)
                w.Show()
                ' Button1 is expected to show the wizard on its first tab and hide the start page;
                ' the wizard's Button6 brings the start page back, and Button2 opens the wizard on
                ' tab 2.
                w.Button1.PerformClick()
                Assert.True(UpForms.Forms.doupdate.Visible)
                Assert.Equal(0, UpForms.Forms.doupdate.TabControl1.SelectedIndex)
                Assert.False(w.Visible)
                UpForms.Forms.doupdate.Button6.PerformClick()
                Assert.True(w.Visible)
                w.Button2.PerformClick()
                Assert.Equal(2, UpForms.Forms.doupdate.TabControl1.SelectedIndex)
                UpForms.Forms.doupdate.Hide()
            End Sub)
    End Sub

    <Fact>
    Public Sub HotfixPresetsDependenciesAndDescription()
        MakePack()
        Seen.Clear()
        Run(Sub()
                Dim d As doupdate = Wizard()
                d.TabControl1.SelectTab(1)
                Dim list As CheckedListBox = d.CheckedListBox2
                ' The items follow the order of Hotfix.Files in Updatepack.ini.
                Assert.Equal({"KB100001", "KB100002", "Extra1"}, list.Items.Cast(Of String).ToArray())
                d.ComboBox2.Focus()
                ' Preset index 1 is expected to check all three hotfixes, index 3 only Extra1,
                ' which has no SelectedUpdates value, index 2 KB100001 and KB100002, with values 2
                ' and 1, and index 0 none.
                d.ComboBox2.SelectedIndex = 1
                Assert.Equal(3, list.CheckedItems.Count)
                d.ComboBox2.SelectedIndex = 3
                Assert.Equal({"Extra1"}, list.CheckedItems.Cast(Of String).ToArray())
                d.ComboBox2.SelectedIndex = 2
                Assert.Equal({"KB100001", "KB100002"}, list.CheckedItems.Cast(Of String).ToArray())
                d.ComboBox2.SelectedIndex = 0
                Assert.Equal(0, list.CheckedItems.Count)
                d.CheckedListBox2.Focus()
                ' Checking KB100001 is expected to check KB100002 too, because of the newer
                ' kernel32.dll, and to switch the preset box to Benutzerdefiniert.
                list.SetItemChecked(0, True)
                Assert.True(list.GetItemChecked(1))
                Assert.Equal("Benutzerdefiniert", d.ComboBox2.SelectedItem)
                ' Unchecking the dependency takes KB100001 off as well, and the message box naming
                ' it is recorded in Seen by the UI helper.
                list.SetItemChecked(1, False)
                Assert.False(list.GetItemChecked(0))
                Assert.Contains(Seen, Function(s) s.Contains("KB100001") AndAlso s.Contains("abgewählt"))
                ' Selecting a hotfix shows its Descriptions text. Its file row lists kernel32.dll
                ' with its own version, then the hotfix bringing a newer one, KB100002, and that
                ' version.
                list.SelectedItem = "KB100001"
                Assert.Equal("Erster Fix", d.Label6.Text)
                Dim row As ListViewItem = d.ListView1.Items(0)
                Assert.Equal({"kernel32.dll", "5.1.2600.100", "KB100002", "5.1.2600.200"}, row.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text).ToArray())
                ' The cursor is put 3 pixels inside the cell naming KB100002 before the
                ' double-click handler is called directly. The selection is then expected to jump
                ' to that hotfix.
                Dim cell As Drawing.Rectangle = row.SubItems(2).Bounds
                Cursor.Position = d.ListView1.PointToScreen(New Drawing.Point(cell.X + 3, cell.Y + 3))
                CallPrivate(d, "ListView1_DoubleClick", d.ListView1, EventArgs.Empty)
                Assert.Equal("KB100002", list.SelectedItem)
                d.Hide()
            End Sub)
    End Sub

    <Fact>
    Public Sub SourcePickerRefusesWrongFoldersAndRemembersGoodOne()
        MakePack()
        MakeSource()
        Clear("nosp")
        Put("nosp\win51", "")
        ' Removed so the folder preselected in the second wizard can only come from the choice
        ' made in this test.
        File.Delete(Pack & "/destdirs.ini")
        Seen.Clear()
        Run(Sub()
                Dim d As doupdate = Wizard()
                ' The update folder is not a source, nosp lacks the SP2 marker, and only xpsrc is
                ' expected to reach ComboBox1 and enable Button5.
                For Each folder As String In {Pack & "/update", Pack & "/nosp", Pack & "/xpsrc"}
                    d.FolderBrowse.SelectedPath = folder
                    d.browse.PerformClick()
                Next
                Assert.Equal({Pack & "/xpsrc"}, d.ComboBox1.Items.Cast(Of String).ToArray())
                Assert.True(d.Button5.Enabled)
                d.Hide()
                d = Wizard()
                Assert.Equal(Pack & "/xpsrc", d.ComboBox1.SelectedItem)
                d.Hide()
            End Sub)
        Assert.Contains(Seen, Function(s) s.Contains("Richtigen Dateipfad suchen!"))
        Assert.Contains(Seen, Function(s) s.Contains("integriertem Service Pack 2"))
    End Sub

    ''' <summary>
    ''' Every entry of CheckedListBox1 must end up Checked; the indexed Select is what lets
    ''' GetItemCheckState read each entry's state by position.
    ''' </summary>
    Private Sub AssertIntegrated(ByVal d As doupdate)
        Assert.True(d.CheckedListBox1.Items.Cast(Of Object).Select(Function(x, i) d.CheckedListBox1.GetItemCheckState(i)).All(Function(s) s = CheckState.Checked))
        Assert.Contains("ntdll new", CabText("xpsrc\I386\NTDLL.DL_"))
        Assert.Contains("sp file new", CabText("xpsrc\I386\SP2.CAB"))
        ' Both spellings are accepted, so the test does not depend on the case the compressed name
        ' is written in.
        Assert.True(File.Exists(Pack & "/xpsrc/I386/newfile.dl_") OrElse File.Exists(Pack & "/xpsrc/I386/NEWFILE.DL_"))
        Assert.Contains("d1,newfile.dll", Read("xpsrc\I386\dosnet.inf"))
        Assert.Contains("d1,addon.dll", Read("xpsrc\I386\dosnet.inf"))
        ' The add-on's file is expected in the source compressed, and its unpacking folder
        ' ADDONSTMP is expected to be gone afterwards.
        Assert.Contains("addon", CabText("xpsrc\I386\addon.dl_"))
        Assert.False(Directory.Exists(Pack & "/xpsrc/ADDONSTMP"))
        ' The entry is expected without the blanks around the equals sign: "newfile.dll =
        ' 1,,,,,,,2,0,0" from entries.ini becomes "newfile.dll=1,,,,,,,2,0,0".
        Assert.Contains("newfile.dll=1,,,,,,,2,0,0", Read("xpsrc\I386\txtsetup.sif"))
        Assert.Contains("cmd /c echo hi", Read("xpsrc\I386\serepack.bat"))
        Assert.Contains("serepack.bat", Read("xpsrc\I386\winnt.sif"))
        ' Catalogs are expected under numbered names. With three catalogs in play, the straight-on
        ' test finds 002.CAT, while the hotfix-page test, which leaves Extra1 out, expects two
        ' .CAT files.
        Assert.Contains("000.CAT", Read("xpsrc\I386\svcpack.inf"))
        Assert.False(Directory.Exists(Pack & "/xpsrc/SERETMP") OrElse Directory.Exists(Pack & "/xpsrc/SP2TMP") OrElse Directory.Exists(Pack & "/xpsrc/DEPLOYTMP"))
    End Sub

    ' A fresh wizard on xpsrc with add-on x, with or without option S0063, after its Start button.
    Private Function StartOnSource(ByVal chooseHotfixes As Boolean) As doupdate
        ' Cleared first because 7z's a command adds to an archive that already exists, which would
        ' leave files from earlier runs in x.7z.
        Clear("addons")
        Put("addons\x\entries_x.ini", "[general]", "title=X", "[dosnet_files]", "d1,addon.dll", "[txtsetup_files]", "addon.dll = 1,,,,,,,2,0,0")
        Put("addons\x\addon.dll", "addon")
        Process.Start("7z", "a -bd " & Pack & "/addons/x.7z " & Pack & "/addons/x/*").WaitForExit()
        Dim d As doupdate = Wizard()
        ' With S0063 on, Start is expected to stop on the hotfix tab; with it off, integration
        ' runs straight through.
        UpForms.Forms.optionen.S0063.Checked = chooseHotfixes
        ' The source and Button5 are set by hand, bypassing the folder picker that would otherwise
        ' fill and enable them.
        d.ComboBox1.Items.Add(Pack & "/xpsrc")
        d.ComboBox1.SelectedIndex = 0
        Drop(d, Pack & "/addons/x.7z")
        d.Button5.Enabled = True
        d.Button5.PerformClick()
        Return d
    End Function

    <Fact>
    Public Sub StartIntegratesStraightOn()
        MakePack()
        MakeSource()
        Seen.Clear()
        Run(Sub()
                Dim d As doupdate = StartOnSource(False)
                AssertIntegrated(d)
                Assert.True(d.Button6.Enabled)
                d.Hide()
            End Sub)
        ' These checks run after Run returns, when every dialog answered on the UI thread has been
        ' recorded in Seen.
        Assert.DoesNotContain(Seen, Function(s) s.StartsWith("error"))
        Assert.Contains(Seen, Function(s) s.Contains("Integration ist abgeschlossen"))
        Assert.True(File.Exists(Pack & "/xpsrc/I386/svcpack/002.CAT"))
    End Sub

    <Fact>
    Public Sub StartWithoutChosenSourceDoesNothing()
        MakePack()
        Seen.Clear()
        ' Answer is No while Start runs and is set back to Yes before Run returns, so later tests
        ' get Yes again. Seen must stay empty, meaning no dialog came up at all.
        Answer = DialogResult.No
        Run(Sub()
                Dim d As doupdate = Wizard()
                d.ComboBox1.SelectedIndex = -1
                d.Button5.Enabled = True
                d.Button5.PerformClick()
                Answer = DialogResult.Yes
                d.Hide()
            End Sub)
        Assert.Empty(Seen)
    End Sub

    <Fact>
    Public Sub HotfixPageFirstRemovesWhatUncheckedHotfixesBring()
        MakePack()
        MakeSource()
        Seen.Clear()
        Run(Sub()
                Dim d As doupdate = StartOnSource(True)
                Assert.Equal(1, d.TabControl1.SelectedIndex)
                ' With nothing checked, the hotfix tab's Button7 is expected to warn that at least
                ' one update is needed; preset 2 then checks KB100001 and KB100002 and leaves
                ' Extra1 out.
                d.Button7.PerformClick()
                Assert.Contains(Seen, Function(s) s.Contains("mindestens 1 Update"))
                d.ComboBox2.Focus()
                d.ComboBox2.SelectedIndex = 2
                d.Button7.PerformClick()
                AssertIntegrated(d)
                ' optionen's default instance outlives this test, so S0063 is switched off again
                ' for the tests after it.
                UpForms.Forms.optionen.S0063.Checked = False
                d.Hide()
            End Sub)
        ' hotfix.in_ is the rebuilt cabinet of the pack's hotfix.inf; Extra1's line must be gone
        ' through its Hotfix.Reg.Del entry, while KB100001's stays.
        Assert.DoesNotContain("Extra1 key", CabText("xpsrc\I386\hotfix.in_"))
        Assert.Contains("KB100001 key", CabText("xpsrc\I386\hotfix.in_"))
        Assert.False(File.Exists(Pack & "/xpsrc/I386/extra.dll") OrElse File.Exists(Pack & "/xpsrc/I386/extra.dl_"))
        Assert.DoesNotContain("extra.dll", Read("entries.ini"))
        Assert.Equal(2, Directory.GetFiles(Pack & "/xpsrc/I386/svcpack", "*.CAT").Length)
    End Sub
    <Fact>
    Public Sub FolderOnCommandLineRunsAutomaticIntegrationAndEnds()
        MakePack()
        MakeSource()
        Put("SP2QFE\setup.exe", "deploy new")
        ' inifiles.txt in the source folder carries entries.ini-style sections plus sysoc; its
        ' sysoc line and its GUIRUNONCE command are expected in sysoc.in_ and serepack.bat.
        Put("xpsrc\inifiles.txt", "[dosnet_files]", "d1,newfile.dll", "[txtsetup_files]", "newfile.dll = 1,,,,,,,2,0,0", "[sysoc]", "new=1", "[GUIRUNONCE]", "cmd /c echo auto")
        ' The program runs as its own process under mono with the source folder as its argument,
        ' with no form driven by the test, and is given at most 180000 ms, three minutes.
        Dim p As Process = Process.Start(New ProcessStartInfo("mono", Pack & "/Updatepack.exe " & Pack & "/xpsrc") With {.UseShellExecute = False})
        Assert.True(p.WaitForExit(180000))
        Assert.Contains("ntdll new", CabText("xpsrc\I386\NTDLL.DL_"))
        Assert.Contains("d1,newfile.dll", Read("xpsrc\I386\dosnet.inf"))
        Assert.Contains("new=1", CabText("xpsrc\I386\sysoc.in_"))
        Assert.Contains("cmd /c echo auto", Read("xpsrc\I386\serepack.bat"))
        Assert.Contains("serepack.bat", Read("xpsrc\I386\winnt.sif"))
        Assert.Contains("deploy new", CabText("xpsrc\SUPPORT\TOOLS\deploy.cab"))
        Assert.True(File.Exists(Pack & "/xpsrc/I386/svcpack/000.CAT"))
        Assert.False(Directory.Exists(Pack & "/xpsrc/SERETMP") OrElse Directory.Exists(Pack & "/xpsrc/DEPLOYTMP"))
    End Sub
    Private Sub Drop(ByVal d As doupdate, ParamArray files() As String)
        ' The drop carries the paths under the FileDrop format name, which ListView3_DragDrop is
        ' called with directly, with Link as both allowed and chosen effect.
        CallPrivate(d, "ListView3_DragDrop", d.ListView3, New DragEventArgs(New DataObject("FileDrop", files), 0, 0, 0, DragDropEffects.Link, DragDropEffects.Link))
    End Sub

    <Fact>
    Public Sub AddonsAreAddedOnceRefusedByFormatAndRemoved()
        MakePack()
        Clear("addons")
        Clear("xpsrc")
        Put("addons\a\entries_a.ini", "[general]", "title=Addon A", "version=1.2", "website=http://addon.example/a", "[dosnet_files]", "d1,addon.dll")
        Put("addons\a\sub\entries_a2.ini", "[general]", "title=Addon A2", "[dosnet_files]", "d1,addon2.dll")
        Put("addons\b\entries_b.ini", "[general]", "title=Addon B", "version=2.0", "website=http://addon.example/b", "[txtsetup_files]", "b.dll = 1,,,,,,,2,0,0")
        Put("addons\c.txt", "no addon")
        Process.Start("7z", "a -bd " & Pack & "/addons/a.7z " & Pack & "/addons/a/*").WaitForExit()
        Process.Start("7z", "a -bd " & Pack & "/addons/b.zip " & Pack & "/addons/b/entries_b.ini").WaitForExit()
        Seen.Clear()
        Run(Sub()
                Dim d As doupdate = Wizard()
                ' returnpath points at xpsrc, so dropped add-ons are unpacked below
                ' xpsrc/ADDONSTMP, where the last asserts look.
                funktionen.returnpath = Pack & "/xpsrc"
                Drop(d, Pack & "/addons/a.7z", Pack & "/addons/b.zip")
                ' a.7z holds entries_a.ini and sub/entries_a2.ini, and b.zip holds entries_b.ini,
                ' so three rows are expected. Their columns are title, version, size ending in "
                ' MB", and website.
                Assert.Equal(3, d.ListView3.Items.Count)
                Assert.Equal({"Addon A", "1.2", "http://addon.example/a"}, {d.ListView3.Items(0).Text, d.ListView3.Items(0).SubItems(1).Text, d.ListView3.Items(0).SubItems(3).Text})
                Assert.EndsWith(" MB", d.ListView3.Items(1).SubItems(2).Text)
                ' Dropping a.7z again and a plain text file is expected to add no row, but to give
                ' one message each.
                Drop(d, Pack & "/addons/a.7z", Pack & "/addons/c.txt")
                Assert.Equal(3, d.ListView3.Items.Count)
                d.TabControl1.SelectTab(3)
                d.ListView3.Items(0).Selected = True
                ' Removing Addon A's row leaves only Addon B, so both rows from a.7z go: the count
                ' drops from 3 to 1. ADDONSTMP/a is deleted, while b's unpacked ini stays.
                d.remove.PerformClick()
                Assert.Equal({"Addon B"}, d.ListView3.Items.Cast(Of ListViewItem).Select(Function(r) r.Text).ToArray())
                d.Hide()
            End Sub)
        Assert.Contains(Seen, Function(s) s.Contains("a.7z"" wird bereits integriert"))
        Assert.Contains(Seen, Function(s) s.Contains("kein gültiges Addon-Format"))
        Assert.False(Directory.Exists(Pack & "/xpsrc/ADDONSTMP/a"))
        Assert.True(File.Exists(Pack & "/xpsrc/ADDONSTMP/b/entries_b.ini"))
    End Sub

    <Fact>
    Public Sub InstallRunsRollupCreatorOnCheckedUpdatesAndUpdateExe()
        MakePack()
        Clear("update\inf-ver-files")
        ' KB300002 brings kb.dll 2.0 against KB300001's 1.0, so KB300001 depends on KB300002.
        Put("Updatepack.ini", "[Hotfix.Files]", "KB300001=kb.dll(1.0)", "KB300002=kb.dll(2.0)")
        File.Delete(Pack & "/update/rollupcreator.ini")
        For Each kb As String In {"KB300001", "KB300002", "KB300003"}
            Put("SP2QFE\" & kb & ".dll", kb)
            Put("update\inf-ver-files\" & kb & ".inf", "[" & kb & ".Files]", kb & ".dll")
            ' Each .ver line gives the lowercase sp2qfe path, the file's MD5, a version and a
            ' number.
            Put("update\inf-ver-files\" & kb & ".ver", "[SourceFileInfo]", "sp2qfe\" & kb & ".dll=" & Md5("SP2QFE\" & kb & ".dll") & ",1.0,2")
        Next
        File.Delete(Pack & "/update/update.log")
        ' With this key present, KB300003 is expected to be missing from the list and from
        ' update_SP2QFE.inf and update.ver.
        Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Updates\Windows XP\SP3\KB300003").Close()
        Seen.Clear()
        Run(Sub()
                Dim d As doupdate = Wizard()
                d.TabControl1.SelectTab(2)
                Dim list As CheckedListBox = d.CheckedListBox3
                ' Sorted before comparing, so the order of the list's items does not matter.
                Assert.Equal({"KB300001", "KB300002"}, list.Items.Cast(Of String).OrderBy(Function(x) x).ToArray())
                ' Without RollupCreator's settings nothing is installed.
                Answer = DialogResult.No
                d.Button8.PerformClick()
                Answer = DialogResult.Yes
                Assert.Contains(Seen, Function(s) s.Contains("Benötigte Dateien"))
                Put("update\rollupcreator.ini", "[data]", "name=Rollup", "version=1")
                ' KB300001 needs KB300002's newer kb.dll; unchecking KB300002 asks first.
                list.SetItemChecked(list.Items.IndexOf("KB300001"), True)
                Assert.Equal(2, list.CheckedItems.Count)
                ' Cancel on the question that names KB300001 is expected to keep both hotfixes
                ' checked.
                Answer = DialogResult.Cancel
                list.SetItemChecked(list.Items.IndexOf("KB300002"), False)
                Answer = DialogResult.Yes
                Assert.Contains(Seen, Function(s) s.Contains("Folgende Hotfixes werden auch abgewählt"))
                Assert.Equal(2, list.CheckedItems.Count)
                d.Button8.PerformClick()
                d.Hide()
            End Sub)
        Dim inf As String = Read("update\update_SP2QFE.inf")
        Assert.Contains("[KB300001.Files]", inf)
        Assert.Contains("[KB300002.Files]", inf)
        Assert.DoesNotContain("KB300003", inf & Read("update\update.ver"))
        ' The path is expected in lowercase: "sp2qfe\KB300002.dll" from the .ver file appears as
        ' "sp2qfe\kb300002.dll=".
        Assert.Contains("sp2qfe\kb300002.dll=", Read("update\update.ver"))
        ' Three hotfixes with one .inf and one .ver each: all six source files must still be there
        ' after the install.
        Assert.Equal(6, Directory.GetFiles(Pack & "/update/inf-ver-files").Length)
        ' update.log may appear only after Install returns, so the loop checks for it every 100
        ' ms, up to 50 times, about five seconds.
        For i As Integer = 1 To 50
            If File.Exists(Pack & "/update/update.log") Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Contains("update.ver: sp2qfe\kb300001.dll", Read("update\update.log"))
    End Sub
End Class
