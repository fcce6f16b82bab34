' Integrates a service pack and hotfix set into an unpacked Windows install source whose root path
' comes from cmdline. Everything runs from the form's Load handler in seven titled stages. First
' the files are staged in a SERETMP folder under that root and two cabinets are unpacked. Then the
' files are copied or compressed into I386 through CopyOrCompressWithProgress, and setup INF files
' are edited from the rules in inifiles.txt. Last, the unpacked cabinets are rebuilt with MAKECAB
' and the temporary folders are removed. Any runtime error jumps to errorhandle, which shows the
' exception and resumes at the next statement, so one failed step doesn't stop the steps after it.
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Public Class autointegrate


    ''' <summary>
    ''' The whole integration runs inside Load, and End closes the application when it finishes, so
    ''' the form is a one-shot progress window. Show and DoEvents are called first so the window
    ''' paints before the long work blocks the UI thread.
    ''' </summary>
    Private Sub autointegrate_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
On Error GoTo errorhandle
        Me.Icon = willkommen.Icon
        Me.Show()
        Application.DoEvents()

        ' Staged files are read from the SP<SP>QFE folder beside the executable. Without that
        ' folder nothing can be integrated, so End quits at once.
        If Not Directory.Exists(Application.StartupPath & "\SP" & SP & "QFE\") Then
            MsgBox("Der SP" & SP & "QFE Ordner existiert nicht!", MsgBoxStyle.Critical, "Fehler")
            End
        End If

        ' Uses And, not AndAlso, so both checks always run. The program quits only when neither
        ' entries.ini nor its entries_org.ini backup exists, because either one can be restored
        ' into the other below.
        If Not File.Exists(Application.StartupPath & "\entries.ini") And Not File.Exists(Application.StartupPath & "\entries_org.ini") Then
            MsgBox("entries.ini nicht Vorhanden! Bitte überprüfen Sie den Ordner mit dem Updatepack und versuchen es erneut.", MsgBoxStyle.Critical, "Fehler")
            End
        End If

        ' returnpath is the root of the install source, for example a folder that holds I386 and
        ' SUPPORT; every target path below is built from it.
        returnpath = cmdline
        Application.DoEvents()

        ' A SERETMP left over from an earlier run is removed so stale files aren't integrated
        ' again.
        DelDirIfExist(returnpath & "\SERETMP")

        'Schreibschutz Aufheben
        errstep = "nlite-01"
        title.Text = "1/7: Schreibschutz entfernen"
        ' Collects every file under the root, including subfolders, so that the loop below can
        ' clear read-only attributes before any copy or delete tries to touch them.
        Dim allFiles As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(returnpath & "\", FileIO.SearchOption.SearchAllSubDirectories, "*")
        Application.DoEvents()

        For i = 0 To allFiles.Count - 1
            Application.DoEvents()

            ' Masks out only the ReadOnly bit and keeps the other attributes. For example,
            ' ReadOnly|Archive becomes Archive.
            SetAttr(allFiles.Item(i), GetAttr(allFiles.Item(i)) And (Not FileAttribute.ReadOnly))

            Application.DoEvents()
        Next
        allFiles = Nothing
        stat.Text = "100 %"

        'Kopieren und Pathfiles Legen
        errstep = "nlite-02"
        title.Text = "2/7: Kopiere Dateien"

        ' Stages the SP<SP>QFE content into SERETMP with mode 1. The later passes read from this
        ' staging copy, not from the source folder.
        CopyOrCompressWithProgress(Application.StartupPath & "\SP" & SP & "QFE\", returnpath & "\SERETMP\", 1, Me)

        CopyFileIfExist(Application.StartupPath & "\update\fixccs.exe", returnpath & "\SERETMP\fixccs.exe")

        ' The rename happens only when mmc.chm is absent, so an mmc.chm that is already staged is
        ' never overwritten.
        If File.Exists(returnpath & "\SERETMP\mmcs.chm") And Not File.Exists(returnpath & "\SERETMP\mmc.chm") Then
            My.Computer.FileSystem.RenameFile(returnpath & "\SERETMP\mmcs.chm", "mmc.chm")
        End If

        'Programmspezifische Ordner

        errstep = "nlite-03"

        ' ASMS and svcpack are moved out of SERETMP into I386 before SERETMP is processed again in
        ' stages 4 and 6, so those folders are not handled a second time.
        MoveDirIfExist(returnpath & "\SERETMP\ASMS\", returnpath & "\I386\ASMS")

        MoveDirIfExist(returnpath & "\SERETMP\svcpack\", returnpath & "\I386\svcpack")

        ' kb_delete.txt works as a one-time marker. When it is present, the KB catalog files in
        ' I386\svcpack are removed, and then the marker is deleted so the next run does not repeat
        ' this.
        If File.Exists(returnpath & "\kb_delete.txt") Then
            For Each catalog As String In My.Computer.FileSystem.GetFiles(returnpath & "\I386\svcpack\", FileIO.SearchOption.SearchTopLevelOnly, "KB*.CAT", "KB*.cat")
                DelFileIfExist(catalog)
            Next

            DelFileIfExist(returnpath & "\kb_delete.txt")
        End If

        detail.Text = ""

        stat.Text = "0 %"
        pbar1.Value = 0

        'CAB-Entpacken

        errstep = "nlite-04"
        title.Text = "3/7: Cabinet-Dateien entpacken:"

        pbar1.Maximum = 100
        pbar1.Value = 1

        detail.Text = "deploy.cab"

        ' deploy.cab is unpacked with 7z into DEPLOYTMP. The top-level files of DEPLOYTMP are
        ' packed back into DEPLOY.CAB near the end. The fourth ShellX argument is True in every
        ' call, and the output is used right after each call.
        If File.Exists(returnpath & "\SUPPORT\TOOLS\deploy.cab") Then
            DelDirIfExist(returnpath & "\DEPLOYTMP")
            Directory.CreateDirectory(returnpath & "\DEPLOYTMP\")
            ShellX(Chr(34) & Application.StartupPath & "\Other\7z.exe" & Chr(34) & " x " & Chr(34) & returnpath & "\SUPPORT\TOOLS\deploy.cab" & Chr(34) & " -y -o" & Chr(34) & returnpath & "\DEPLOYTMP" & Chr(34), False, AppWinStyle.Hide, True)
        End If

        Application.DoEvents()

        errstep = "nlite-05"

        pbar1.Value = 99
        stat.Text = "99 %"
        detail.Text = "mmssetup.cab"

        ' mmssetup.cab gets the same unpack step, into MMSSETUPTMP. It is rebuilt as MMSSETUP.CAB
        ' at the end.
        If File.Exists(returnpath & "\i386\mmssetup.cab") Then
            DelDirIfExist(returnpath & "\MMSSETUPTMP")
            Directory.CreateDirectory(returnpath & "\MMSSETUPTMP\")
            ShellX(Chr(34) & Application.StartupPath & "\Other\7z.exe" & Chr(34) & " x " & Chr(34) & returnpath & "\I386\mmssetup.cab" & Chr(34) & " -y -o" & Chr(34) & returnpath & "\MMSSETUPTMP" & Chr(34), False, AppWinStyle.Hide, True)
        End If

        pbar1.Value = 100
        stat.Text = "100 %"

        'Dateien die nicht gelöscht werden sollen selektieren !Aber erst nach den Cab-Entpacken aufrufen!!!!!!!!!!!=)

        If Not File.Exists(Application.StartupPath & "\entries_org.ini") Then
            ' The backup is taken only on the first run, while entries_org.ini doesn't yet exist,
            ' so it keeps the entries.ini content from that first run.
            CopyFileIfExist(Application.StartupPath & "\entries.ini", Application.StartupPath & "\entries_org.ini")
        End If

        ' Restoring entries.ini from the backup on every run throws away the sections that an
        ' earlier run merged into it in the GuiRunOnce branch below.
        CopyFileIfExist(Application.StartupPath & "\entries_org.ini", Application.StartupPath & "\entries.ini")

        Application.DoEvents()

        'Aktualisierte Dateien Selektieren
        If File.Exists(returnpath & "\hotfix_select.txt") Then
            ' A hotfix_select.txt file makes this form hide and open doupdate modally on its
            ' second tab. Stage 4 waits until that dialog closes. The marker is then deleted, so
            ' the selection is asked only once.
            doupdate.TabControl1.SelectTab(1)
            Me.Hide()
            doupdate.ShowDialog()
            DelFileIfExist(returnpath & "\hotfix_select.txt")
        End If

        'Dateien verknacken
        title.Text = "4/7: Komprimiere vorhandene Datei im I386 Ordner:"

        ' Stage 4 pushes the staged files into I386 with mode 2.
        CopyOrCompressWithProgress(returnpath & "\SERETMP\", returnpath & "\I386\", 2, Me)

        ' The edition is detected from a win51ip or win51ic marker file in the root. The ip marker
        ' is tested first, so when both exist only the ip branch runs. Each branch runs modes 4
        ' and then 2 over its own NEW subfolder.
        If File.Exists(returnpath & "\win51ip.SP" & SP & "") Then
            errstep = "nlite-06"
            If Directory.Exists(returnpath & "\I386\NEW\ip\") Then
                CopyOrCompressWithProgress(returnpath & "\I386\NEW\ip\", returnpath & "\I386\", 4, Me)
                CopyOrCompressWithProgress(returnpath & "\I386\NEW\ip\", returnpath & "\I386\", 2, Me)
            End If
            ' Both the ip and ic subfolders are removed in either branch, so the content of the
            ' other edition never reaches stage 7, where all of I386\NEW is integrated.
            DelDirIfExist(returnpath & "\I386\NEW\ip\")
            DelDirIfExist(returnpath & "\I386\NEW\ic\")
        ElseIf File.Exists(returnpath & "\win51ic.SP" & SP & "") Then
            errstep = "nlite-07"
            If Directory.Exists(returnpath & "\I386\NEW\ic\") Then
                CopyOrCompressWithProgress(returnpath & "\I386\NEW\ic\", returnpath & "\I386\", 4, Me)
                CopyOrCompressWithProgress(returnpath & "\I386\NEW\ic\", returnpath & "\I386\", 2, Me)
            End If
            DelDirIfExist(returnpath & "\I386\NEW\ip\")
            DelDirIfExist(returnpath & "\I386\NEW\ic\")
        End If

        title.Text = "5/7: Komprimiere vorhandene Datei im cmpnents Ordner:"

        ' Tablet PC component files get their own mode-2 pass into cmpnents. After it, the
        ' NEW\root tree and any NEW folder under the target are removed.
        If Directory.Exists(returnpath & "\I386\NEW\root\cmpnents\TABLETPC\i386\") Then
            errstep = "nlite-08"
            CopyOrCompressWithProgress(returnpath & "\I386\NEW\root\cmpnents\TABLETPC\i386\", returnpath & "\cmpnents\TABLETPC\i386\", 2, Me)
            DelDirIfExist(returnpath & "\I386\NEW\root\")
            DelDirIfExist(returnpath & "\cmpnents\TABLETPC\i386\NEW\")
        End If

        'I386 Archive
        errstep = "nlite-09"
        ' Each of the four blocks below runs only when the compressed form (.dl_ or .ca_) already
        ' exists. MAKECAB then rebuilds it from the uncompressed file with LZX at memory level 21,
        ' and the uncompressed copy is deleted. The result is that only the compressed form stays
        ' in ASMS.
        If File.Exists(returnpath & "\I386\ASMS\10\msft\windows\gdiplus\gdiplus.dl_") Then
            ShellX("MAKECAB /D CompressionType=LZX /D CompressionMemory=21 " & Chr(34) & returnpath & "\I386\ASMS\10\msft\windows\gdiplus\gdiplus.dll" & Chr(34) & "  " & Chr(34) & returnpath & "\I386\ASMS\10\msft\windows\gdiplus\gdiplus.dl_" & Chr(34), False, AppWinStyle.Hide, True)
            DelFileIfExist(returnpath & "\I386\ASMS\10\msft\windows\gdiplus\gdiplus.dll")
        End If

        errstep = "nlite-10"
        If File.Exists(returnpath & "\I386\ASMS\10\msft\windows\gdiplus\gdiplus.ca_") Then
            ShellX("MAKECAB /D CompressionType=LZX /D CompressionMemory=21 " & Chr(34) & returnpath & "\I386\ASMS\10\msft\windows\gdiplus\gdiplus.cat" & Chr(34) & "  " & Chr(34) & returnpath & "\I386\ASMS\10\msft\windows\gdiplus\gdiplus.ca_" & Chr(34), False, AppWinStyle.Hide, True)
            DelFileIfExist(returnpath & "\I386\ASMS\10\msft\windows\gdiplus\gdiplus.cat")
        End If

        errstep = "nlite-11"
        If File.Exists(returnpath & "\I386\ASMS\60\msft\windows\common\controls\comctl32.dl_") Then
            ShellX("MAKECAB /D CompressionType=LZX /D CompressionMemory=21 " & Chr(34) & returnpath & "\I386\ASMS\60\msft\windows\common\controls\comctl32.dll" & Chr(34) & "  " & Chr(34) & returnpath & "\I386\ASMS\60\msft\windows\common\controls\comctl32.dl_" & Chr(34), False, AppWinStyle.Hide, True)
            DelFileIfExist(returnpath & "\I386\ASMS\60\msft\windows\common\controls\comctl32.dll")
        End If

        errstep = "nlite-12"
        If File.Exists(returnpath & "\I386\ASMS\60\msft\windows\common\controls\comctl32.ca_") Then
            ShellX("MAKECAB /D CompressionType=LZX /D CompressionMemory=21 " & Chr(34) & returnpath & "\I386\ASMS\60\msft\windows\common\controls\comctl32.cat" & Chr(34) & "  " & Chr(34) & returnpath & "\I386\ASMS\60\msft\windows\common\controls\comctl32.ca_" & Chr(34), False, AppWinStyle.Hide, True)
            DelFileIfExist(returnpath & "\I386\ASMS\60\msft\windows\common\controls\comctl32.cat")
        End If
        
        'Programmspezifische Archive
        errstep = "nlite-13"
        title.Text = "6/7: Interne Dateien Aktualisieren:"

        ' Stage 6 runs mode 3 on the same staging folder, with the install root as the target
        ' instead of I386.
        CopyOrCompressWithProgress(returnpath & "\SERETMP\", returnpath, 3, Me)


        'entries.inf bearbeiten
        errstep = "nlite-14"

        ' entries.ini has just been restored from its backup. Each entry in its KeepUncompressed
        ' section names a file that is moved from I386\NEW straight into I386. This takes it out
        ' of NEW before stage 7 processes NEW, so it stays uncompressed.
        Dim entries As INIFile = New INIFile(Application.StartupPath & "\entries.ini", Nothing, Nothing)
        Dim keep As INISection = entries("KeepUncompressed")
        For i = 0 To keep.Count - 1
            MoveFileIfExist(returnpath & "\I386\NEW\" & keep.Item(i), returnpath & "\I386\" & keep.Item(i))
        Next
        keep = Nothing

        ' These two files are deleted from NEW, so stage 7 never integrates them.
        DelFileIfExist(returnpath & "\I386\NEW\msmsgs.exe")
        DelFileIfExist(returnpath & "\I386\NEW\setupcl.exe")

        ' NTDLL.DLL is also copied into I386\SYSTEM32. The copy in NEW stays there and still goes
        ' through stage 7.
        CopyFileIfExist(returnpath & "\I386\NEW\NTDLL.DLL", returnpath & "\I386\SYSTEM32\NTDLL.DLL")

        'Zusammenkopieren und Packen

        title.Text = "7/7: Komprimiere neue Datei:"

        If Directory.Exists(returnpath & "\I386\NEW\") Then

            errstep = "nlite-15"

            ' All of NEW is processed with mode 4 and then mode 5 into I386, and then the folder
            ' is removed. Later runs therefore only see a NEW that was created again.
            CopyOrCompressWithProgress(returnpath & "\I386\NEW\", returnpath & "\I386\", 4, Me)
            CopyOrCompressWithProgress(returnpath & "\I386\NEW\", returnpath & "\I386\", 5, Me)

            DelDirIfExist(returnpath & "\I386\NEW\")

        End If

        ' GetProcessesByName returns an empty array when no process called nlite is running, and
        ' then GetUpperBound(0) is -1. The INF editing below runs only in that case.
        If Process.GetProcessesByName("nlite").GetUpperBound(0) < 0 Then


            pbar1.Maximum = 10
            pbar1.Value = 0

            'Einträge Zusammenfassen
            If File.Exists(returnpath & "\I386\dosnet.inf") Then
                detail.Text = "dosnet.inf"

                errstep = "nlite-16"

                ' The file is opened in append mode, so the OptionalSrcDirs section with svcpack
                ' is added at the end of dosnet.inf. Every run adds it again, because nothing
                ' checks whether it is already there.
                Dim dosnet As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(returnpath & "\I386\dosnet.inf", True, System.Text.Encoding.ASCII)
                dosnet.WriteLine("[OptionalSrcDirs]")
                dosnet.WriteLine("svcpack")
                dosnet.Close()
                dosnet = Nothing

                'nur wenn inifiles vorhanden
                If File.Exists(returnpath & "\inifiles.txt") Then
                    ' Every EditFiles call is guarded by a check that inifiles.txt exists. The
                    ' third argument names the section of inifiles.txt to apply, and the fourth
                    ' names the target section. Values to remove are applied before the combine
                    ' calls that follow.
                    EditFiles(returnpath & "\inifiles.txt", returnpath & "\I386\dosnet.inf", "dosnet_remove", "", tmode.deletevalues, False, False)
                End If
                pbar1.Value = 1
                stat.Text = "10 %"
                Application.DoEvents()

                If File.Exists(returnpath & "\inifiles.txt") Then
                    EditFiles(returnpath & "\inifiles.txt", returnpath & "\I386\dosnet.inf", "dosnet_files", "Files", tmode.combinesections, True, False)
                End If
                pbar1.Value = 2
                stat.Text = "20 %"
                Application.DoEvents()
            End If

            If File.Exists(returnpath & "\I386\txtsetup.sif") Then
                detail.Text = "txtsetup.sif"

                errstep = "nlite-17"
                'nur wenn inifiles vorhanden
                If File.Exists(returnpath & "\inifiles.txt") Then
                    EditFiles(returnpath & "\inifiles.txt", returnpath & "\I386\txtsetup.sif", "txtsetup_remove", "", tmode.deletevalues, False, False)
                End If
                pbar1.Value = 3
                stat.Text = "30 %"
                Application.DoEvents()

                If File.Exists(returnpath & "\inifiles.txt") Then
                    EditFiles(returnpath & "\inifiles.txt", returnpath & "\I386\txtsetup.sif", "txtsetup_dirs", "WinntDirectories", tmode.combinesections, False, False)
                End If
                pbar1.Value = 4
                stat.Text = "40 %"
                Application.DoEvents()

                If File.Exists(returnpath & "\inifiles.txt") Then
                    EditFiles(returnpath & "\inifiles.txt", returnpath & "\I386\txtsetup.sif", "txtsetup_files", "SourceDisksFiles", tmode.combinesections, True, False)
                End If
                pbar1.Value = 5
                stat.Text = "50 %"
                Application.DoEvents()

                If File.Exists(returnpath & "\inifiles.txt") Then
                    EditFiles(returnpath & "\inifiles.txt", returnpath & "\I386\txtsetup.sif", "txtsetup_fileflags", "FileFlags", tmode.combinesections, True, False)
                End If
                pbar1.Value = 6
                stat.Text = "60 %"
                Application.DoEvents()

                ' This check is not an ElseIf. The Home and Pro blocks are tested on their own, so
                ' both run when both marker files exist. Both blocks set the same 65 % status.
                If File.Exists(returnpath & "\inifiles.txt") And File.Exists(returnpath & "\WIN51IC.SP" & SP & "") Then
                    'Files
                    EditFiles(returnpath & "\inifiles.txt", returnpath & "\I386\dosnet.inf", "dosnet_files_home", "Files", tmode.combinesections, True, False)
                    EditFiles(returnpath & "\inifiles.txt", returnpath & "\I386\txtsetup.sif", "txtsetup_files_home", "SourceDisksFiles", tmode.combinesections, True, False)
                    stat.Text = "65 %"

                    Application.DoEvents()
                End If

                If File.Exists(returnpath & "\inifiles.txt") And File.Exists(returnpath & "\WIN51IP.SP" & SP & "") Then
                    'Files
                    EditFiles(returnpath & "\inifiles.txt", returnpath & "\I386\dosnet.inf", "dosnet_files_pro", "Files", tmode.combinesections, True, False)
                    EditFiles(returnpath & "\inifiles.txt", returnpath & "\I386\txtsetup.sif", "txtsetup_files_pro", "SourceDisksFiles", tmode.combinesections, True, False)
                    stat.Text = "65 %"

                    Application.DoEvents()
                End If
            End If

            'sysoc.inf
            detail.Text = "sysoc.inf"

            errstep = "nlite-18"

            ' sysoc.in_ is unpacked with 7z into I386, then edited as sysoc.inf, and then
            ' compressed back to sysoc.in_ by MAKECAB at the end of the next block. The plain .inf
            ' is then deleted.
            If File.Exists(returnpath & "\I386\sysoc.in_") Then
                ShellX(Chr(34) & Application.StartupPath & "\Other\7z.exe" & Chr(34) & " x " & Chr(34) & returnpath & "\I386\sysoc.in_" & Chr(34) & " -y -o" & Chr(34) & returnpath & "\i386" & Chr(34), False, AppWinStyle.Hide, True)
            End If

            If File.Exists(returnpath & "\I386\sysoc.inf") Then
                detail.Text = "sysoc.inf"
                pbar1.Value = 7
                stat.Text = "70 %"

                If File.Exists(returnpath & "\inifiles.txt") Then
                    EditFiles(returnpath & "\inifiles.txt", returnpath & "\I386\sysoc.inf", "sysoc", "Components", tmode.combinesections, False, False)
                End If
                Application.DoEvents()

                ShellX("MAKECAB /D CompressionType=LZX /D CompressionMemory=21 " & Chr(34) & returnpath & "\I386\sysoc.inf" & Chr(34) & "  " & Chr(34) & returnpath & "\I386\sysoc.in_" & Chr(34), False, AppWinStyle.Hide, True)
                DelFileIfExist(returnpath & "\I386\sysoc.inf")
            End If

            'Datei Bearbeiten
            errstep = "nlite-19"

            If File.Exists(returnpath & "\inifiles.txt") Then
                ' The executesection mode runs the EditFile section against the install root. The
                ' "unwichtig" target section is passed only because the parameter has to be
                ' filled.
                EditFiles(returnpath & "\inifiles.txt", returnpath & "\", "EditFile", "unwichtig", tmode.executesection, False, False)
            End If
            pbar1.Value = 9
            stat.Text = "90 %"
            Application.DoEvents()
            pbar1.Value = 10
            stat.Text = "100 %"
            Application.DoEvents()

            errstep = "nlite-20"

        End If


        '#########KOMMANDOS ZUM STARTEN#############

        'GUIRUNONCE
        Dim Command As String = ""

        If File.Exists(returnpath & "\inifiles.txt") Then
            Dim commands As INIFile = New INIFile(returnpath & "\inifiles.txt", Nothing, Nothing)
            ' Command stays empty when inifiles.txt is missing. The trimmed text of the GUIRUNONCE
            ' section decides which branch runs below.
            Command = Trim(commands("GUIRUNONCE").getText)
        End If

        If Command <> "" Then
            ' serepack.bat is rewritten each run with the command between @echo Off and EXIT. The
            ' GuiRunOnce entry appended to winnt.sif points to it under %windir%\system32.
            Dim serepack As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(returnpath & "\I386\serepack.bat", False, System.Text.Encoding.ASCII)
            serepack.WriteLine("@echo Off")
            serepack.WriteLine(Command)
            serepack.WriteLine("EXIT")
            serepack.Close()
            serepack = Nothing

            'winnt.sif Schreiben
            Dim winnt As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(returnpath & "\I386\winnt.sif", True, System.Text.Encoding.ASCII)
            winnt.WriteLine("[GuiRunOnce]")
            winnt.WriteLine("""%windir%\system32\serepack.bat""" & "")
            winnt.WriteLine("")
            winnt.Close()
            winnt = Nothing
        Else
            'serepack.bat Löschen
            DelFileIfExist(returnpath & "\I386\serepack.bat")

            'txtsetup Einträge Entfernen
            Dim removeLines As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(returnpath & "\inifiles.txt", False, System.Text.Encoding.ASCII)
            removeLines.WriteLine("[TXTSETUP_Remove]")
            removeLines.WriteLine("serepack.bat = 1,,,,,,,2,0,0")
            removeLines.WriteLine("")
            removeLines.WriteLine("[DOSNET_Remove]")
            removeLines.WriteLine("d1,serepack.bat")
            removeLines.WriteLine("")
            removeLines.Close()
            removeLines = Nothing

            If File.Exists(returnpath & "\inifiles.txt") Then
                EditFiles(returnpath & "\inifiles.txt", Application.StartupPath & "\entries.ini", "TXTSETUP_Remove", "TXTSETUP_Remove", tmode.combinesections, False, False)
            End If
            If File.Exists(returnpath & "\inifiles.txt") Then
                EditFiles(returnpath & "\inifiles.txt", Application.StartupPath & "\entries.ini", "DOSNET_Remove", "DOSNET_Remove", tmode.combinesections, False, False)
            End If
        End If

        'kommandos löschen
        DelFileIfExist(returnpath & "\inifiles.txt")

        'svcpack.in_ zu svcpack.inf entpacken
        If File.Exists(returnpath & "\I386\svcpack.in_") Then
            ' EXPAND unpacks svcpack.in_ into svcpack.inf. The compressed copy is removed, so only
            ' the plain file is left.
            ShellX("EXPAND " & Chr(34) & returnpath & "\i386\svcpack.in_" & Chr(34) & " " & Chr(34) & returnpath & "\I386\svcpack.inf" & Chr(34), False, AppWinStyle.Hide, True)
            DelFileIfExist(returnpath & "\I386\svcpack.in_")
        End If

        errstep = "nlite-21"

        catSort(optionen.Label7.Text)

        errstep = "nlite-22"

        'Kopierte Verzeichnisse neu Packen
        Dim AnzFiles As Long
        ' This one Process object is reused for every cabinet. StartInfo is set again each time,
        ' and Close at the end of each pass releases the previous run before the next Start.
        Dim makecab As New Process
        Dim fileIndex As Long
        Dim cabFiles As ReadOnlyCollection(Of String)
        Dim commaGroups As NumberFormatInfo = New NumberFormatInfo
        commaGroups.NumberGroupSeparator = ","
        Dim cabFolders() As String = {"DEPLOYTMP", "MMSSETUPTMP"}
        Dim dropped As Integer = 0
        Dim index As Long

        ' Drops folders that are missing or have no top-level files, shifting the rest left by the
        ' number dropped so far. Example: DEPLOYTMP missing gives dropped 1, MMSSETUPTMP moves to
        ' index 0, and ReDim to UBound 0 leaves {"MMSSETUPTMP"}. If both are missing, ReDim to -1
        ' leaves an empty array and the loops below do nothing.
        For index = 0 To UBound(cabFolders)
            If Not My.Computer.FileSystem.DirectoryExists(returnpath & "\" & cabFolders(index)) OrElse My.Computer.FileSystem.GetFiles(returnpath & "\" & cabFolders(index)).Count = 0 Then
                dropped = dropped + 1
            ElseIf dropped > 0 Then
                cabFolders(index - dropped) = cabFolders(index)
            End If
        Next
        ReDim Preserve cabFolders(UBound(cabFolders) - dropped)


        errstep = "nlite-23"

        For index = 0 To UBound(cabFolders)
            ' AnzFiles first holds the total number of top-level files across the remaining
            ' folders, which becomes the progress maximum. It is then reset and reused as the
            ' count of files already packed in earlier folders.
            AnzFiles = AnzFiles + My.Computer.FileSystem.GetFiles(returnpath & "\" & cabFolders(index)).Count
        Next
        pbar1.Maximum = AnzFiles
        AnzFiles = 0
        pbar1.Value = 0

        errstep = "nlite-24"

        For index = 0 To UBound(cabFolders)
            ' Mid drops the last three characters, so DEPLOYTMP becomes DEPLOY and MMSSETUPTMP
            ' becomes MMSSETUP. These names give the .ddf directive file and the .cab that MAKECAB
            ' writes into the root.
            detail.Text = "" & Mid(cabFolders(index), 1, cabFolders(index).Length - 3) & ".CAB neu Packen:"
            Dim DiskDir As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(returnpath & "\" & Mid(cabFolders(index), 1, cabFolders(index).Length - 3) & ".ddf", False, System.Text.Encoding.ASCII)
            DiskDir.WriteLine(".Set Cabinet=on")
            DiskDir.WriteLine(".Set CabinetNameTemplate=" & Mid(cabFolders(index), 1, cabFolders(index).Length - 3) & ".cab")
            DiskDir.WriteLine(".Set Compress=on")
            DiskDir.WriteLine(".Set CompressionMemory=21")
            DiskDir.WriteLine(".Set CompressionType=LZX")
            ' DiskDirectory1 makes MAKECAB write the cabinet into the install root. Setting
            ' InfFileName and RptFileName to NUL stops it from writing report files there.
            DiskDir.WriteLine(".Set DiskDirectory1=""" & returnpath & "\" & """")
            DiskDir.WriteLine(".Set FolderSizeThreshold=5000000")
            DiskDir.WriteLine(".Set InfFileName=NUL")
            DiskDir.WriteLine(".Set MaxDiskSize=CDROM")
            DiskDir.WriteLine(".Set RptFileName=NUL")
            ' GetFiles without a search option lists only top-level files, so the cabinet is built
            ' only from files directly inside the folder.
            cabFiles = My.Computer.FileSystem.GetFiles(returnpath & "\" & cabFolders(index))

            For fileIndex = 0 To cabFiles.Count - 1
                DiskDir.WriteLine("""" & cabFiles.Item(fileIndex) & """")
            Next

            DiskDir.Close()
            DiskDir = Nothing
            errstep = "nlite-25"

            With makecab.StartInfo
                detail.Text = cabFolders(index)
                .FileName = "MAKECAB"
                .Arguments = "/f """ & returnpath & "\" & Mid(cabFolders(index), 1, cabFolders(index).Length - 3) & ".ddf"""
                .CreateNoWindow = True
                .RedirectStandardInput = True
                .RedirectStandardOutput = True
                .RedirectStandardError = True
                .UseShellExecute = False
            End With

            errstep = "nlite-26"

            makecab.Start()
            Dim ErrRead As StreamReader
            Dim StdWriter As StreamWriter
            Dim StdReader As StreamReader
            Dim CurReadLine As String
            Dim StrStart As Integer
            Dim StrEnd As Integer
            Dim fileNumber As Integer

            StdWriter = makecab.StandardInput
            StdWriter.AutoFlush = True
            StdReader = makecab.StandardOutput
            ErrRead = makecab.StandardError

            ' ReadLine blocks until MAKECAB writes a line, and it returns Nothing at the end of
            ' the stream. The loop stops once the process has exited.
            Do While Not makecab.HasExited
                CurReadLine = StdReader.ReadLine
                detail.Text = CurReadLine

                If Not CurReadLine Is Nothing Then

                    errstep = "nlite-27"

                    ' MAKECAB writes progress lines ending in "(n of N)", with thousands grouped
                    ' by commas. commaGroups fixes that separator whatever the UI culture is, so 1234
                    ' files match " of 1,234)". "#,###" gives an empty string for 0, but no empty
                    ' folder reaches this loop.
                    If CurReadLine.EndsWith(" of " & cabFiles.Count.ToString("#,###", commaGroups) & ")") Then
                        StrStart = CurReadLine.LastIndexOf("(")
                        StrEnd = CurReadLine.IndexOf(" ", StrStart)
                        ' The text between the last "(" and the next space is the file number, and
                        ' its commas are removed. With "(1,234 of 1,500)" the result is 1234. The
                        ' bar value then adds the earlier folders' total. For example, 40 files
                        ' already packed plus file 5 gives 40+5-1 = 44.
                        fileNumber = CInt(CurReadLine.Substring(StrStart + 1, StrEnd - StrStart - 1).Replace(",", ""))
                        pbar1.Value = AnzFiles + fileNumber - 1
                    End If

                    ' The Double ratio is rounded into a Long. For example, 44 of 52 gives 84.6,
                    ' which becomes 85.
                    Dim Percent As Long = (pbar1.Value / pbar1.Maximum) * 100
                    stat.Text = "" & Percent & " %"

                    Application.DoEvents()
                End If

            Loop

            StdWriter.Close()
            StdReader.Close()
            ErrRead.Close()
            makecab.Close()

            ' The offset moves forward by this folder's file count, so the next cabinet's progress
            ' continues from where this one ended.
            AnzFiles = AnzFiles + cabFiles.Count
        Next

        errstep = "nlite-28"

        pbar1.Value = pbar1.Maximum
        stat.Text = "100 %"

        ' A fixed pause comes before the new cabinets are copied into place.
        Sleep(7000)

        errstep = "nlite-29"

        ' The rebuilt DEPLOY.CAB goes to SUPPORT\TOOLS, where the original was unpacked from. The
        ' root copy and DEPLOYTMP are then removed.
        CopyFileIfExist(returnpath & "\DEPLOY.CAB", returnpath & "\SUPPORT\TOOLS\DEPLOY.CAB")
        DelFileIfExist(returnpath & "\DEPLOY.CAB")
        DelDirIfExist(returnpath & "\DEPLOYTMP")

        errstep = "nlite-30"

        CopyFileIfExist(returnpath & "\MMSSETUP.CAB", returnpath & "\I386\MMSSETUP.CAB")
        DelFileIfExist(returnpath & "\MMSSETUP.CAB")
        DelDirIfExist(returnpath & "\MMSSETUPTMP")

        errstep = "nlite-31"

        ' The .ddf directive files that were written for each cabinet are removed from the root.
        For Each ddfFile As String In My.Computer.FileSystem.GetFiles(returnpath, FileIO.SearchOption.SearchTopLevelOnly, "*.ddf")
            DelFileIfExist(ddfFile)
        Next

        errstep = "nlite-32"

        ' End terminates the application here, so execution never falls through into the error
        ' handler below.
        DelDirIfExist(returnpath & "\SERETMP")
        End
' Control reaches this point only through On Error. errstep is set before each stage but not
' declared here, so it is shared state. Resume Next continues at the statement after the one that
' failed.
errorhandle:
Dim ErrForm As New errorhandling(Err.GetException())
ErrForm.ShowDialog(Me)
ErrForm = Nothing
Resume Next
    End Sub
End Class
