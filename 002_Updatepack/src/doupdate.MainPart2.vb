Imports System.IO

Partial Public Class doupdate
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The rest of an integration into returnpath after the copy step: the wizard's twin of
    ''' autointegrate's steps 3 to 7, reporting on this form and ticking CheckedListBox1 item by item.
    ''' </summary>
    Private Sub Main_Part2()
        ' Any failing statement shows the error dialog, and Resume Next continues with the
        ' following statement, so later stages still run after an earlier one fails. errstep is
        ' updated at the start of each stage.
        On Error GoTo errorhandle
        ' Each cabinet with the folder beside I386 that it is unpacked into; mode 3 merges into these.
        Dim cabs()() As String = {New String() {"\I386\SP" & SP & ".CAB", "SP" & SP & "TMP"}, New String() {"\I386\DRIVER.CAB", "DRIVERTMP"}, New String() {"\SUPPORT\TOOLS\deploy.cab", "DEPLOYTMP"}, New String() {"\I386\mmssetup.cab", "MMSSETUPTMP"}}
        ' Declared outside both loops so the extraction loop and the repacking loop further down
        ' reuse it. In each entry of cabs, cab(0) is a path below returnpath that starts with "\",
        ' and cab(1) is a folder name.
        Dim cab() As String

        'CAB-Entpacken
        errstep = "part2-01"
        title.Text = "Cabinet-Dateien entpacken:"
        For Each cab In cabs
            detail.Text = Path.GetFileName(cab(0))
            ' Runs even when the cabinet is absent, so no leftover folder from an earlier run is
            ' repacked later. A missing cabinet therefore leaves no folder, and the repack loop
            ' skips it.
            DelDirIfExist(returnpath & "\" & cab(1))
            If File.Exists(returnpath & cab(0)) Then
                Directory.CreateDirectory(returnpath & "\" & cab(1))
                ' With SP = 3 this runs "…\Other\7z.exe" x "<returnpath>\I386\SP3.CAB" -y
                ' -o"<returnpath>\SP3TMP". -y answers prompts, and -o takes the folder with no
                ' space after it.
                ShellX(Chr(34) & Application.StartupPath & "\Other\7z.exe" & Chr(34) & " x " & Chr(34) & returnpath & cab(0) & Chr(34) & " -y -o" & Chr(34) & returnpath & "\" & cab(1) & Chr(34), False, AppWinStyle.Hide, True)
            End If
            ' The work runs on the UI thread, so DoEvents lets title and detail repaint between
            ' cabinets.
            Application.DoEvents()
        Next
        CheckedListBox1.SetItemCheckState(1, CheckState.Checked)

        'Addons: their files go through FileVerCheck, their entries inis join entries.ini
        errstep = "part2-02"
        title.Text = "Addons integrieren:"
        CheckedListBox1.SetItemCheckState(2, CheckState.Indeterminate)
        ' entries starts from the program's entries.ini. Each entries ini found in an addon is
        ' added to it, so later stages read one combined set.
        Dim entries As New INIFile(Application.StartupPath & "\entries.ini", Nothing, Nothing)
        For Each addon As ListViewItem In ListView3.Items
            Dim addonIni As String = ""
            Dim addonFiles As New Collection
            ' addon.Tag names the addon's folder under ADDONSTMP. Its subfolders are searched too.
            For Each addonFile As String In My.Computer.FileSystem.GetFiles(returnpath & "\ADDONSTMP\" & addon.Tag, FileIO.SearchOption.SearchAllSubDirectories)
                ' If one addon holds several entries inis, all of them are merged, but addonIni
                ' keeps only the last one found. An ini that fails isEntriesIni is handled like
                ' any other file.
                If LCase(Path.GetExtension(addonFile)) = ".ini" AndAlso isEntriesIni(addonFile) Then
                    addonIni = addonFile
                    entries += New INIFile(addonFile, Nothing, Nothing)
                Else
                    addonFiles.Add(addonFile)
                End If
            Next
            ' Runs only after the whole folder is scanned, so every file gets the addon's entries
            ' ini path, even files listed before the ini. With no entries ini, addonIni stays "".
            For Each addonFile As String In addonFiles
                detail.Text = Path.GetFileName(addonFile)
                FileVerCheck(addonFile, addonIni)
                Application.DoEvents()
            Next
        Next
        CheckedListBox1.SetItemCheckState(2, CheckState.Checked)

        'Dateien verknacken
        errstep = "part2-03"
        CheckedListBox1.SetItemCheckState(3, CheckState.Indeterminate)
        title.Text = "Komprimiere vorhandene Datei im I386 Ordner:"
        CopyOrCompressWithProgress(returnpath & "\SERETMP\", returnpath & "\I386\", 2, Me)
        ' Only the edition whose marker exists is integrated; both NEW\ip and NEW\ic go afterwards.
        For Each edition As String In {"ip", "ic"}
            ' With SP = 3 the marker is "win51ip.SP3". "ip" is tested first and Exit For stops at
            ' the first match, so at most one edition is handled even if both markers exist.
            If File.Exists(returnpath & "\win51" & edition & ".SP" & SP) Then
                If Directory.Exists(returnpath & "\I386\NEW\" & edition & "\") Then
                    CopyOrCompressWithProgress(returnpath & "\I386\NEW\" & edition & "\", returnpath & "\I386\", 4, Me)
                    CopyOrCompressWithProgress(returnpath & "\I386\NEW\" & edition & "\", returnpath & "\I386\", 2, Me)
                End If
                DelDirIfExist(returnpath & "\I386\NEW\ip\")
                DelDirIfExist(returnpath & "\I386\NEW\ic\")
                Exit For
            End If
        Next
        If Directory.Exists(returnpath & "\I386\NEW\root\cmpnents\TABLETPC\i386\") Then
            CopyOrCompressWithProgress(returnpath & "\I386\NEW\root\cmpnents\TABLETPC\i386\", returnpath & "\cmpnents\TABLETPC\i386\", 2, Me)
            DelDirIfExist(returnpath & "\I386\NEW\root\")
            DelDirIfExist(returnpath & "\cmpnents\TABLETPC\i386\NEW\")
        End If
        'I386 Archive
        For Each asms As String In {"10\msft\windows\gdiplus\gdiplus.dll", "10\msft\windows\gdiplus\gdiplus.cat", "60\msft\windows\common\controls\comctl32.dll", "60\msft\windows\common\controls\comctl32.cat"}
            ' Replaces the last character with "_", so "gdiplus.dll" looks for "gdiplus.dl_". Only
            ' an asset that already exists in compressed form is compressed again over that file,
            ' and the plain copy is then deleted.
            If File.Exists(returnpath & "\I386\ASMS\" & Mid(asms, 1, asms.Length - 1) & "_") Then
                ShellX("MAKECAB /D CompressionType=LZX /D CompressionMemory=21 " & Chr(34) & returnpath & "\I386\ASMS\" & asms & Chr(34) & "  " & Chr(34) & returnpath & "\I386\ASMS\" & Mid(asms, 1, asms.Length - 1) & "_" & Chr(34), False, AppWinStyle.Hide, True)
                DelFileIfExist(returnpath & "\I386\ASMS\" & asms)
            End If
        Next
        'Programmspezifische Archive
        title.Text = "Interne Dateien Aktualisieren:"
        CopyOrCompressWithProgress(returnpath & "\SERETMP\", returnpath, 3, Me)
        ' Each file named in KeepUncompressed moves out of NEW before NEW is compressed below, so
        ' it stays as it is in I386.
        Dim keep As INISection = entries("KeepUncompressed")
        For i As Integer = 0 To keep.Count - 1
            MoveFileIfExist(returnpath & "\I386\NEW\" & keep.Item(i), returnpath & "\I386\" & keep.Item(i))
        Next
        DelFileIfExist(returnpath & "\I386\NEW\msmsgs.exe")
        DelFileIfExist(returnpath & "\I386\NEW\setupcl.exe")
        ' Copied rather than moved, so NTDLL.DLL also remains in NEW for the compression passes
        ' below.
        CopyFileIfExist(returnpath & "\I386\NEW\NTDLL.DLL", returnpath & "\I386\SYSTEM32\NTDLL.DLL")
        title.Text = "Komprimiere neue Datei:"
        If Directory.Exists(returnpath & "\I386\NEW\") Then
            CopyOrCompressWithProgress(returnpath & "\I386\NEW\", returnpath & "\I386\", 4, Me)
            CopyOrCompressWithProgress(returnpath & "\I386\NEW\", returnpath & "\I386\", 5, Me)
            DelDirIfExist(returnpath & "\I386\NEW\")
        End If
        CheckedListBox1.SetItemCheckState(3, CheckState.Checked)

        'Einträge Zusammenfassen, aus entries.ini und den Addons
        errstep = "part2-04"
        CheckedListBox1.SetItemCheckState(4, CheckState.Indeterminate)
        title.Text = "Setup-Listen bearbeiten:"
        ' EditFiles reads its sections from inifiles.txt, so the merged entries must be written
        ' before any EditFiles call. The file is deleted once the last one has run.
        entries.writeToFile(returnpath & "\inifiles.txt")
        If File.Exists(returnpath & "\I386\dosnet.inf") Then
            detail.Text = "dosnet.inf"
            ' Opened for appending in ASCII, so an [OptionalSrcDirs] section naming svcpack is
            ' added at the end of dosnet.inf.
            Dim optionalDirs As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(returnpath & "\I386\dosnet.inf", True, System.Text.Encoding.ASCII)
            optionalDirs.WriteLine("[OptionalSrcDirs]")
            optionalDirs.WriteLine("svcpack")
            optionalDirs.Close()
            ' The dosnet_remove values are applied before dosnet_files is merged into [Files].
            ' txtsetup.sif follows the same order below.
            EditFiles(returnpath & "\inifiles.txt", returnpath & "\I386\dosnet.inf", "dosnet_remove", "", tmode.deletevalues, False, False)
            EditFiles(returnpath & "\inifiles.txt", returnpath & "\I386\dosnet.inf", "dosnet_files", "Files", tmode.combinesections, True, False)
        End If
        If File.Exists(returnpath & "\I386\txtsetup.sif") Then
            detail.Text = "txtsetup.sif"
            EditFiles(returnpath & "\inifiles.txt", returnpath & "\I386\txtsetup.sif", "txtsetup_remove", "", tmode.deletevalues, False, False)
            EditFiles(returnpath & "\inifiles.txt", returnpath & "\I386\txtsetup.sif", "txtsetup_dirs", "WinntDirectories", tmode.combinesections, False, False)
            EditFiles(returnpath & "\inifiles.txt", returnpath & "\I386\txtsetup.sif", "txtsetup_files", "SourceDisksFiles", tmode.combinesections, True, False)
            EditFiles(returnpath & "\inifiles.txt", returnpath & "\I386\txtsetup.sif", "txtsetup_fileflags", "FileFlags", tmode.combinesections, True, False)
            ' Each pair maps a marker suffix to a section suffix. WIN51IP.SP3 selects
            ' dosnet_files_pro and txtsetup_files_pro. Unlike the I386 step, every edition whose
            ' marker exists is processed here.
            For Each edition As String() In {New String() {"IC", "home"}, New String() {"IP", "pro"}}
                If File.Exists(returnpath & "\WIN51" & edition(0) & ".SP" & SP) Then
                    EditFiles(returnpath & "\inifiles.txt", returnpath & "\I386\dosnet.inf", "dosnet_files_" & edition(1), "Files", tmode.combinesections, True, False)
                    EditFiles(returnpath & "\inifiles.txt", returnpath & "\I386\txtsetup.sif", "txtsetup_files_" & edition(1), "SourceDisksFiles", tmode.combinesections, True, False)
                End If
            Next
        End If
        detail.Text = "sysoc.inf"
        ' sysoc.in_ is unpacked beside itself, edited, packed again over sysoc.in_, and the plain
        ' copy is removed. A sysoc.inf present without sysoc.in_ is still edited and compressed.
        If File.Exists(returnpath & "\I386\sysoc.in_") Then
            ShellX(Chr(34) & Application.StartupPath & "\Other\7z.exe" & Chr(34) & " x " & Chr(34) & returnpath & "\I386\sysoc.in_" & Chr(34) & " -y -o" & Chr(34) & returnpath & "\i386" & Chr(34), False, AppWinStyle.Hide, True)
        End If
        If File.Exists(returnpath & "\I386\sysoc.inf") Then
            EditFiles(returnpath & "\inifiles.txt", returnpath & "\I386\sysoc.inf", "sysoc", "Components", tmode.combinesections, False, False)
            ShellX("MAKECAB /D CompressionType=LZX /D CompressionMemory=21 " & Chr(34) & returnpath & "\I386\sysoc.inf" & Chr(34) & "  " & Chr(34) & returnpath & "\I386\sysoc.in_" & Chr(34), False, AppWinStyle.Hide, True)
            DelFileIfExist(returnpath & "\I386\sysoc.inf")
        End If
        EditFiles(returnpath & "\inifiles.txt", returnpath & "\", "EditFile", "unwichtig", tmode.executesection, False, False)
        'GUIRUNONCE
        Dim Command As String = Trim(entries("GUIRUNONCE").getText)
        If Command <> "" Then
            ' The batch is overwritten, while winnt.sif is appended to. The doubled quotes write
            ' the batch path in quotes into [GuiRunOnce].
            Dim serepack As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(returnpath & "\I386\serepack.bat", False, System.Text.Encoding.ASCII)
            serepack.WriteLine("@echo Off")
            serepack.WriteLine(Command)
            serepack.WriteLine("EXIT")
            serepack.Close()
            Dim winnt As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(returnpath & "\I386\winnt.sif", True, System.Text.Encoding.ASCII)
            winnt.WriteLine("[GuiRunOnce]")
            winnt.WriteLine("""%windir%\system32\serepack.bat""")
            winnt.WriteLine("")
            winnt.Close()
        Else
            DelFileIfExist(returnpath & "\I386\serepack.bat")
        End If
        DelFileIfExist(returnpath & "\inifiles.txt")
        CheckedListBox1.SetItemCheckState(4, CheckState.Checked)

        'svcpack
        errstep = "part2-05"
        CheckedListBox1.SetItemCheckState(5, CheckState.Indeterminate)
        title.Text = "Kataloge sortieren:"
        If File.Exists(returnpath & "\I386\svcpack.in_") Then
            ' The expanded svcpack.inf replaces the compressed file before catSort and
            ' WriteSvcpackINF run.
            ShellX("EXPAND " & Chr(34) & returnpath & "\i386\svcpack.in_" & Chr(34) & " " & Chr(34) & returnpath & "\I386\svcpack.inf" & Chr(34), False, AppWinStyle.Hide, True)
            DelFileIfExist(returnpath & "\I386\svcpack.in_")
        End If
        catSort(optionen.Label7.Text)
        WriteSvcpackINF()
        CheckedListBox1.SetItemCheckState(5, CheckState.Checked)

        'Kopierte Verzeichnisse neu Packen
        errstep = "part2-06"
        CheckedListBox1.SetItemCheckState(6, CheckState.Indeterminate)
        title.Text = "Cabinet-Dateien packen:"
        For Each cab In cabs
            ' Drops the last three characters, "TMP": "DRIVERTMP" gives "DRIVER", and with SP = 3
            ' "SP3TMP" gives "SP3".
            Dim cabName As String = Mid(cab(1), 1, cab(1).Length - 3)
            ' GetFiles without a search option lists only files directly in the folder. Files in
            ' subfolders are neither counted nor written to the directive file.
            If Directory.Exists(returnpath & "\" & cab(1)) AndAlso My.Computer.FileSystem.GetFiles(returnpath & "\" & cab(1)).Count > 0 Then
                detail.Text = cabName & ".CAB neu Packen:"
                Dim DiskDir As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(returnpath & "\" & cabName & ".ddf", False, System.Text.Encoding.ASCII)
                DiskDir.WriteLine(".Set Cabinet=on")
                DiskDir.WriteLine(".Set CabinetNameTemplate=" & cabName & ".cab")
                DiskDir.WriteLine(".Set Compress=on")
                DiskDir.WriteLine(".Set CompressionMemory=21")
                DiskDir.WriteLine(".Set CompressionType=LZX")
                ' MAKECAB writes <cabName>.cab into returnpath. It is then copied over the
                ' original cabinet path and removed together with the .ddf.
                DiskDir.WriteLine(".Set DiskDirectory1=""" & returnpath & "\" & """")
                DiskDir.WriteLine(".Set FolderSizeThreshold=5000000")
                ' Setting InfFileName and RptFileName to NUL keeps MAKECAB from writing its
                ' setup.inf and setup.rpt files.
                DiskDir.WriteLine(".Set InfFileName=NUL")
                DiskDir.WriteLine(".Set MaxDiskSize=CDROM")
                DiskDir.WriteLine(".Set RptFileName=NUL")
                For Each cabFile As String In My.Computer.FileSystem.GetFiles(returnpath & "\" & cab(1))
                    DiskDir.WriteLine("""" & cabFile & """")
                Next
                DiskDir.Close()
                ShellX("MAKECAB /f """ & returnpath & "\" & cabName & ".ddf""", False, AppWinStyle.Hide, True)
                CopyFileIfExist(returnpath & "\" & cabName & ".cab", returnpath & cab(0))
                DelFileIfExist(returnpath & "\" & cabName & ".cab")
                DelFileIfExist(returnpath & "\" & cabName & ".ddf")
            End If
            ' The extraction folder is deleted whether or not it was repacked.
            DelDirIfExist(returnpath & "\" & cab(1))
        Next
        DelDirIfExist(returnpath & "\SERETMP")
        DelDirIfExist(returnpath & "\ADDONSTMP")
        ' ADDONSTMP has just been deleted, so the addon list is emptied to match it.
        ListView3.Items.Clear()
        CheckedListBox1.SetItemCheckState(6, CheckState.Checked)

        title.Text = "Fertig"
        detail.Text = ""
        MsgBox("Die Integration ist abgeschlossen.", MsgBoxStyle.Information, "Fertig")
        ' Enabled only on this path, after every stage has run.
        Button6.Enabled = True
        Exit Sub
errorhandle:
        Dim ErrForm As New errorhandling(Err.GetException)
        ErrForm.ShowDialog(Me)
        ErrForm = Nothing
        Resume Next
    End Sub
End Class
