' A Windows Forms wizard step that picks the XP source folder, lists the hotfixes from
' Updatepack.ini and lists the pending updates found under update\inf-ver-files. Load builds the
' newFixes table, mapping each file name to the hotfix that carries its highest version. It then
' calls win_load_fixes to fill CheckedListBox3. Later, selecting a hotfix in CheckedListBox2 reads
' newFixes to show which of its files another hotfix also supplies. The ComboBox1 selection is
' copied into the shared returnpath, which both close handlers use to delete the ADDONSTMP folder
' before ending the process.
Imports Microsoft.Win32
Imports System.IO

Partial Public Class doupdate
    Inherits System.Windows.Forms.Form

    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents FolderBrowse As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents ComboBox2 As System.Windows.Forms.ComboBox
    Friend WithEvents CheckedListBox2 As System.Windows.Forms.CheckedListBox
    Friend WithEvents ListView1 As System.Windows.Forms.ListView
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents ComboBox3 As System.Windows.Forms.ComboBox
    Friend WithEvents CheckedListBox3 As System.Windows.Forms.CheckedListBox
    Friend WithEvents Button8 As System.Windows.Forms.Button
    Friend WithEvents ListView2 As System.Windows.Forms.ListView
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Public WithEvents pbar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents version As System.Windows.Forms.ColumnHeader
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents remove As System.Windows.Forms.Button
    Friend WithEvents add As System.Windows.Forms.Button
    Friend WithEvents Button12 As System.Windows.Forms.Button
    Friend WithEvents OpenFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip

    ''' <summary>
    ''' Keyed by file name, each value is the FixFile (hotfix name and formatted version) with the
    ''' highest version seen for that file across all hotfixes. Load fills it and
    ''' CheckedListBox2_SelectedIndexChanged reads it.
    ''' </summary>
    Private newFixes As New Collection
    ''' <summary>
    ''' Resized in Load to one slot per hotfix in CheckedListBox2, and only when Updatepack.ini
    ''' exists; otherwise it stays Nothing.
    ''' </summary>
    Private dependencies() As Collection
    ''' <summary>
    ''' Set by CheckedListBox2_Click: True when the click hit an item more than 15 pixels from the
    ''' list's left edge, False for any other click.
    ''' </summary>
    Private notChecked As Boolean

    ''' <summary>
    ''' The prompt appears only when cmdline is empty. Answering yes removes ADDONSTMP under
    ''' returnpath and terminates the process with End, so the close never finishes normally.
    ''' Answering no, or any close while cmdline is set, cancels the close.
    ''' </summary>
    Private Sub doupdate_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If cmdline = "" Then
            If MsgBox("Möchten Sie den Wizard schließen?", vbQuestion + vbYesNo, "Beenden?") = vbYes Then
                DelDirIfExist(returnpath & "\ADDONSTMP")
                End
            Else
                e.Cancel = True
            End If
        Else
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' One handler serves three buttons with the same confirmation as closing, but declining simply
    ''' leaves the wizard open.
    ''' </summary>
    Private Sub Abbrechen_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button4.Click, Button1.Click, Button9.Click
        If MsgBox("Möchten Sie den Wizard schließen?", vbQuestion + vbYesNo, "Beenden?") = vbYes Then
            DelDirIfExist(returnpath & "\ADDONSTMP")
            End
        End If
    End Sub

    Private Sub doupdate_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Any error shows the errorhandling dialog and then Resume Next continues with the
        ' following statement, so one bad INI entry does not stop the rest of the setup.
        On Error GoTo weiter
        willkommen.Hide()
        Me.Hide()

        Me.Icon = willkommen.Icon
        ' The bar is drawn white here.
        SendMessage(pbar1.Handle, PBM_SETBARCOLOR, 0, RGB(255, 255, 255))
        PictureBox1.Height = 55
        wait.Show()
        Application.DoEvents()
        Dim updIni As INIFile
        Dim section As INISection
        Dim hotfix As String
        Dim filename As String
        Dim filever As String
        Dim fix As FixFile
        Dim storedFix As Object
        Dim hlp As Integer
        ' Only remembered folders that still contain win51 are restored. Removing and then
        ' re-adding an item prevents duplicates, and the last valid folder ends up selected, which
        ' also enables Button3 and Button5.
        If System.IO.File.Exists(Application.StartupPath & "\destdirs.ini") Then
            Dim destdirs As INIFile = New INIFile(Application.StartupPath & "\destdirs.ini", Nothing, Nothing)
            Dim destsec As INISection = destdirs("DestDirs")
            For hlp = 0 To destsec.Count - 1
                If System.IO.File.Exists(destsec(hlp) & "\win51") Then
                    Me.ComboBox1.Items.Remove(destsec(hlp))
                    Me.ComboBox1.Items.Add(destsec(hlp))
                    Me.ComboBox1.SelectedItem = destsec(hlp)
                    Me.Button3.Enabled = True
                    Me.Button5.Enabled = True
                End If
            Next
            destsec = Nothing
        End If
        ' Index 0 ("Nichts") is the default selection mode.
        Me.ComboBox2.Items.Add("Nichts")
        Me.ComboBox2.Items.Add("Alle")
        Me.ComboBox2.Items.Add("Kritische")
        Me.ComboBox2.Items.Add("Extras")
        Me.ComboBox2.Items.Add("Kritische + Extras")
        Me.ComboBox2.Items.Add("Benutzerdefiniert")
        Me.ComboBox2.SelectedIndex = 0

        If System.IO.File.Exists(Application.StartupPath & "\Updatepack.ini") Then
            updIni = New INIFile(Application.StartupPath & "\Updatepack.ini", Nothing, Nothing)
            section = updIni("Hotfix.Files")
            ' Each key is a hotfix name and its value is a comma list such as
            ' "a.dll(5.1.2600.10),b.sys". The first entry yields file "a.dll" with version
            ' "5.1.2600.10" before formatVersion is applied. The entry without parentheses adds
            ' nothing to newFixes.
            For hlp = 0 To section.Count - 1
                hotfix = section.getKey(hlp)
                Me.CheckedListBox2.Items.Add(hotfix, False)
                For Each filename In section.getValue(hlp).Split(",")
                    filever = ""
                    If filename.EndsWith(")") Then
                        filever = filename.Substring(filename.IndexOf("(") + 1)
                        filever = filever.Remove(filever.Length - 1)
                        filever = formatVersion(filever)
                        filename = filename.Substring(0, filename.IndexOf("("))
                        Application.DoEvents()
                        fix = New FixFile
                        fix.Hotfix = hotfix
                        fix.Version = filever

                        ' A VB Collection key lookup ignores case. The stored fix is replaced only
                        ' when its formatted version compares lower as a string, so on equal
                        ' versions the hotfix listed first keeps the file.
                        If newFixes.Contains(filename) Then
                            storedFix = newFixes(filename)
                            If storedFix.version < filever Then
                                newFixes.Remove(filename)
                                newFixes.Add(fix, filename)
                            End If
                            storedFix = Nothing
                        Else
                            newFixes.Add(fix, filename)
                        End If
                    End If
                Next
            Next
            section = Nothing
            ' Sized from the item count, so the hotfix at index i in CheckedListBox2 has slot i.
            ReDim dependencies(Me.CheckedListBox2.Items.Count - 1)
        End If

        Me.ComboBox3.Items.Add("Nichts")
        Me.ComboBox3.Items.Add("Alle")
        Me.ComboBox3.Items.Add("Kritische")
        Me.ComboBox3.Items.Add("Extras")
        Me.ComboBox3.Items.Add("Kritische + Extras")
        Me.ComboBox3.Items.Add("Benutzerdefiniert")
        Me.ComboBox3.SelectedIndex = 0

        ' The form is shown only after the update list is built; until then the wait window is
        ' visible.
        win_load_fixes()
        wait.Hide()
        Me.Show()
        Exit Sub
weiter:
        With New errorhandling(Err.GetException())
            .ShowDialog(Me)
        End With
        Resume Next
    End Sub

    ''' <summary>
    ''' A folder is accepted if it contains win51 or i386\txtsetup.sif, is on neither a CD drive nor
    ''' a network drive, and has a win51*.SP&lt;SP&gt; marker file at the top level. A cancelled
    ''' dialog leaves SelectedPath empty and passes silently.
    ''' </summary>
    Private Sub browse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles browse.Click
        FolderBrowse.Description = "Wählen Sie den Ordner mit den XP-CD-Quelldateien"
        FolderBrowse.ShowDialog()
        If Not System.IO.File.Exists(FolderBrowse.SelectedPath & "\win51") And Not System.IO.File.Exists(FolderBrowse.SelectedPath & "\i386\txtsetup.sif") Then
            If FolderBrowse.SelectedPath <> "" Then
                MsgBox("Suchen Sie bitte den Ordner auf ihrer Festplatte aus in dem sich die Windows XP Service Pack " & SP & " Installationsdateien befinden!", vbInformation, "Richtigen Dateipfad suchen!")
            End If
        Else
            Dim curdrive As New DriveInfo(FolderBrowse.SelectedPath)
            If curdrive.DriveType = DriveType.CDRom Then
                MsgBox("Es kann nicht direkt auf die CD Integriert werden! Bitte kopieren Sie zunächst den CD inhalt auf die Festplatte und versuchen es nochmal.", vbInformation, "Fehler")
            Else
                If curdrive.DriveType = DriveType.Network Then
                    MsgBox("Die Integration in ein Netzlaufwerk wird nicht unterstützt.", vbInformation, "Fehler")
                Else
                    If My.Computer.FileSystem.GetFiles(FolderBrowse.SelectedPath, FileIO.SearchOption.SearchTopLevelOnly, "win51*.SP" & SP & "", "WIN51*.SP" & SP & "").Count = 0 Then
                        MsgBox("Das Updatepack kann nur in ein Windows XP mit integriertem Service Pack " & SP & " integriert werden!", MsgBoxStyle.Critical, "Fehler")
                    Else
                        ComboBox1.Items.Remove(FolderBrowse.SelectedPath)
                        ComboBox1.Items.Add(FolderBrowse.SelectedPath)
                        ComboBox1.SelectedItem = FolderBrowse.SelectedPath
                        ' The file is overwritten, not appended, with a [DestDirs] header and one
                        ' folder per line, which is the section Load walks by index on the next
                        ' start.
                        Dim destdirs As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(Application.StartupPath & "\destdirs.ini", False)
                        destdirs.WriteLine("[DestDirs]")
                        Dim hlp As Long
                        For hlp = 0 To ComboBox1.Items.Count - 1
                            destdirs.WriteLine("" & ComboBox1.Items(hlp) & "")
                        Next
                        destdirs.Close()
                        destdirs = Nothing
                        Button3.Enabled = True
                        Button5.Enabled = True
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' returnpath holds the folder used for ADDONSTMP cleanup in both close handlers.
    ''' </summary>
    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        returnpath = ComboBox1.SelectedItem
    End Sub

    ''' <summary>
    ''' Rebuilds CheckedListBox3 from scratch. It first deletes earlier rollup and update output and
    ''' all .CAT files in update. It then lists each .inf base name that has no registry entry under
    ''' SP&lt;NextSP&gt; and drops entries that the checks below rule out.
    ''' </summary>
    Private Sub win_load_fixes()
        DelFileIfExist(Application.StartupPath & "\update\rollup.inf")
        DelFileIfExist(Application.StartupPath & "\update\rollup.ver")
        DelFileIfExist(Application.StartupPath & "\update\update_SP" & SP & "QFE.inf")
        DelFileIfExist(Application.StartupPath & "\update\update.ver")
        Me.Label14.Text = "Beschreibung des Updates:"
        Me.Label13.Text = ""
        Me.ListView2.Items.Clear()

        Dim file As String
        Dim reg As RegistryKey
        Dim item As String
        Dim updpath As RegistryKey
        Dim badupdates() As String
        If System.IO.Directory.Exists(Application.StartupPath & "\update") Then
            For Each file In My.Computer.FileSystem.GetFiles(Application.StartupPath & "\update", FileIO.SearchOption.SearchTopLevelOnly, "*.CAT")
                DelFileIfExist(file)
            Next

            If System.IO.Directory.Exists(Application.StartupPath & "\update\inf-ver-files") Then
                Me.CheckedListBox3.Enabled = True
                ComboBox3.Enabled = True
                Me.Button8.Enabled = True
                Me.CheckedListBox3.Items.Clear()

                For Each file In My.Computer.FileSystem.GetFiles(Application.StartupPath & "\update\inf-ver-files", FileIO.SearchOption.SearchTopLevelOnly, "*.inf")
                    My.Application.DoEvents()
                    ' The loop variable is reused for the upper-cased base name:
                    ' "...\kb123456.inf" becomes "KB123456". That name is the registry subkey, the
                    ' list item, and later the key used to rebuild the .inf path.
                    file = UCase(IO.Path.GetFileNameWithoutExtension(file))
                    updpath = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Updates\Windows XP\SP" & NextSP & "\" & file)
                    My.Application.DoEvents()
                    ' A missing key counts as not installed, so the update is listed. A key that
                    ' opened is closed again straight away.
                    If updpath Is Nothing Then
                        Me.CheckedListBox3.Items.Add(file)
                    Else
                        updpath.Close()
                    End If
                Next

                ' If the GdiDetectionTool key exists, KB873374 is dropped. Likewise, if
                ' Royale.msstyles already exists under WINDIR, MSROYALE is dropped.
                reg = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\GdiDetectionTool")
                If Not reg Is Nothing Then
                    Me.CheckedListBox3.Items.Remove("KB873374")
                    reg.Close()
                End If

                If System.IO.File.Exists(System.Environment.GetEnvironmentVariable("WINDIR") & "\Resources\Themes\Royale\Royale.msstyles") Then
                    Me.CheckedListBox3.Items.Remove("MSROYALE")
                End If

                If isIE7() Then
                    ' Matches are gathered first and removed afterwards, because removing from
                    ' Items inside the For Each over Items would break the enumeration. The empty
                    ' array has UBound -1, and each ReDim Preserve grows it by one.
                    badupdates = New String() {}
                    For Each item In Me.CheckedListBox3.Items
                        My.Application.DoEvents()
                        If My.Computer.FileSystem.ReadAllText(Application.StartupPath & "\update\inf-ver-files\" & item & ".inf").Contains("IE7InstallBlock") Then ReDim Preserve badupdates(0 To UBound(badupdates) + 1) : badupdates(UBound(badupdates)) = item
                    Next
                    If UBound(badupdates) >= 0 Then
                        For Each item In badupdates
                            My.Application.DoEvents()
                            Me.CheckedListBox3.Items.Remove(item)
                        Next
                    End If
                End If
            End If
        End If

        ' The counter reads checked count "von" total, for example "0 von 12" right after a
        ' rebuild.
        refreshDependencies()
        Me.Label11.Text = Me.CheckedListBox3.CheckedItems.Count & " von " & Me.CheckedListBox3.Items.Count
        ' With an empty list, every control for this group is disabled, so nothing can be chosen.
        If Me.CheckedListBox3.Items.Count = 0 Then
            ComboBox3.Enabled = False
            Me.CheckedListBox3.Enabled = False
            Me.ListView2.Enabled = False
            Me.Button8.Enabled = False
        Else
            ComboBox3.Enabled = True
            Me.CheckedListBox3.Enabled = True
            Me.ListView2.Enabled = True
            Me.Button8.Enabled = True
        End If
    End Sub

    Private Sub CheckedListBox2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckedListBox2.Click
        ' Scanning starts at TopIndex because rows scrolled above it are not on screen. Each row
        ' rectangle is converted to screen coordinates so it can be compared with
        ' Control.MousePosition.
        For i As Integer = Me.CheckedListBox2.TopIndex To Me.CheckedListBox2.Items.Count - 1
            If Me.CheckedListBox2.RectangleToScreen(Me.CheckedListBox2.GetItemRectangle(i)).Contains(Control.MousePosition) Then ' geklickt auf item
                ' Clicks within 15 pixels of the left edge are taken as clicks on the check box.
                If Me.CheckedListBox2.PointToClient(Control.MousePosition).X > 15 Then
                    notChecked = True
                    Exit Sub
                End If
            End If
        Next
        ' Reached for clicks on the check box or on empty space below the items.
        notChecked = False
        Exit Sub
    End Sub

    ''' <summary>
    ''' Updatepack.ini is reread on every selection change. The handler shows the hotfix description
    ''' and one row per listed file.
    ''' </summary>
    Private Sub CheckedListBox2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckedListBox2.SelectedIndexChanged
        Me.Label8.Text = Me.CheckedListBox2.CheckedItems.Count & " von " & Me.CheckedListBox2.Items.Count
        Dim desc As String
        Dim FileVersion As String
        Dim FileName As String
        If System.IO.File.Exists(Application.StartupPath & "\Updatepack.ini") Then
            Dim updIni As INIFile = New INIFile(Application.StartupPath & "\Updatepack.ini", Nothing, Nothing)
            desc = updIni("Descriptions").getValue(Me.CheckedListBox2.SelectedItem)
            Me.Label6.Text = desc
            Me.Label5.Text = "Beschreibung des Updates " & Me.CheckedListBox2.SelectedItem & ":"
            Me.ListView1.Items.Clear()
            For Each FileName In updIni("Hotfix.Files").getValue(Me.CheckedListBox2.SelectedItem).Split(New Char() {","c})
                FileVersion = ""
                If FileName.EndsWith(")") Then
                    FileVersion = FileName.Substring(FileName.IndexOf("(") + 1)
                    FileVersion = FileVersion.Remove(FileVersion.Length - 1)
                    FileName = FileName.Substring(0, FileName.IndexOf("("))
                End If
                ' Columns are filled in order: file name, the version as written in the INI, then,
                ' only when newFixes credits the file to a different hotfix, that hotfix and its
                ' version turned back by unformatVersion.
                Dim row As ListViewItem = Me.ListView1.Items.Add(FileName)
                If FileVersion.Length > 0 Then
                    row.SubItems.Add(FileVersion)
                    FileVersion = formatVersion(FileVersion)

                    ' Files without a version are never in newFixes, so their rows keep only the
                    ' name column.
                    If newFixes.Contains(FileName) Then
                        If newFixes(FileName).hotfix <> Me.CheckedListBox2.SelectedItem Then
                            row.SubItems.Add(newFixes(FileName).hotfix)
                            row.SubItems.Add(unformatVersion(newFixes(FileName).version))
                        End If
                    End If
                End If
                row = Nothing
            Next
            updIni = Nothing
        End If
    End Sub
End Class
