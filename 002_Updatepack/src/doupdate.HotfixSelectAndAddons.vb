' Prunes a working copy of an update pack down to the hotfixes the user keeps checked, and manages
' the list of addon archives. HOTFIX_SELECT finds every unchecked hotfix and clears its registry
' sections and its lines in the registry ini under SERETMP. It then removes the entries.ini lines
' and SERETMP files used only by unchecked hotfixes, deletes their catalog files, and passes
' control on to automatic integration or to Main_Part2. Addon archives picked in a dialog or
' dropped on ListView3 are each extracted into their own folder under ADDONSTMP, and remove_Click
' deletes that folder together with every row tagged with it.
Imports System.IO
Imports System.Text.RegularExpressions

Partial Public Class doupdate
    Inherits System.Windows.Forms.Form
    Private Structure FixFile
        Dim Version As String
        Dim Hotfix As String
    End Structure

    ''' <summary>
    ''' Each row is one addon ini found in an extracted archive, with columns title, version, size
    ''' in MB and website. Its Tag holds the archive's base name, which is also the name of its
    ''' folder under ADDONSTMP.
    ''' </summary>
    Friend WithEvents ListView3 As System.Windows.Forms.ListView

    ''' <summary>
    ''' Registry edits are finished and written before any file or entries.ini work starts. A file
    ''' is deleted only if no checked hotfix lists it, so the checked set must be final before this
    ''' runs.
    ''' </summary>
    Private Sub HOTFIX_SELECT(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click
        ' Any failure shows the errorhandling dialog, and Resume Next then carries on with the
        ' next statement, so one bad entry does not stop the rest of the cleanup.
        On Error GoTo error1
        If CheckedListBox2.CheckedItems.Count <= 0 Then
            MsgBox("Es muss mindestens 1 Update ausgewählt werden")
            Exit Sub
        End If
        ' The wait form is shown and DoEvents is pumped here and inside the loops so the UI keeps
        ' repainting during the long file work.
        Me.Hide()
        wait.Show()
        My.Application.DoEvents()
        Dim files As New Collection
        Dim j As Integer
        Dim k As Integer
        Dim regSections As String
        Dim Hotfix As String
        Dim filename As String
        Dim regSection As String
        Dim i, l, x, y As Integer

        Dim iniDB As New INIFile(Application.StartupPath + "\Updatepack.ini", Nothing, Nothing)
        ' Hotfix.Reg.Del supplies three things: Destfile, the registry ini inside SERETMP;
        ' Section, the name of a section holding per-line entries; and, keyed by hotfix name,
        ' comma-separated lists of section names.
        Dim iniSec As INISection = iniDB("Hotfix.Reg.Del")

        Dim RegFile As New INIFile(returnpath & "\SERETMP\" & iniSec.getValue("Destfile"), Nothing, Nothing)


        Dim RegDelSec As INISection
        Dim hotfixFiles As INISection
        Dim hotfixstr As String

        For k = 0 To (CheckedListBox2.Items.Count - 1)
            Application.DoEvents()
            ' Only unchecked hotfixes are stripped; checked ones keep all their registry data.
            If CheckedListBox2.GetItemChecked(k) = False Then
                hotfixstr = CheckedListBox2.Items(k)

                ' A value such as "A,B" makes sections A and B each get deleted and added again by
                ' name, but only if RegFile already contains them. A missing key must come back as
                ' an empty string, or the Length check fails.
                regSections = iniSec.getValue(hotfixstr)
                If regSections.Length > 0 Then
                    Dim parts() As String = regSections.Split(",")
                    Dim it As Integer = 0
                    While (it < parts.Length)
                        regSection = parts(it)
                        If RegFile.Contains(regSection) = True Then
                            RegFile.Delete(regSection)
                            RegFile.Add(regSection)
                        End If
                        it += 1
                    End While
                End If

                ' The four sections whose names are the hotfix name plus a fixed suffix get the
                ' same delete-and-re-add treatment.
                If RegFile.Contains(hotfixstr & ".AddReg") = True Then
                    RegFile.Delete(hotfixstr & ".AddReg")
                    RegFile.Add(hotfixstr & ".AddReg")
                End If
                If RegFile.Contains(hotfixstr & ".DelReg") = True Then
                    RegFile.Delete(hotfixstr & ".DelReg")
                    RegFile.Add(hotfixstr & ".DelReg")
                End If
                If RegFile.Contains(hotfixstr & ".Register") = True Then
                    RegFile.Delete(hotfixstr & ".Register")
                    RegFile.Add(hotfixstr & ".Register")
                End If
                If RegFile.Contains(hotfixstr & ".Shortcut") = True Then
                    RegFile.Delete(hotfixstr & ".Shortcut")
                    RegFile.Add(hotfixstr & ".Shortcut")
                End If
                RegDelSec = RegFile(iniSec.getValue("Section"))
                ' The loop walks backwards so that Remove(x) does not shift lines that have not
                ' been checked yet. Any line containing the hotfix name as a substring is dropped.
                For x = (RegDelSec.Count - 1) To 0 Step -1
                    If RegDelSec.Item(x).IndexOf(hotfixstr) <> -1 Then
                        RegDelSec.Remove(x)
                    End If
                Next
                RegDelSec = Nothing
            End If
            Application.DoEvents()
        Next
        RegFile.writeToFile()
        iniSec = Nothing

        ' Hotfix.Files maps each hotfix to the files it ships. First, every file named by any
        ' hotfix is gathered into the set.
        hotfixFiles = iniDB("Hotfix.Files")
        For j = 0 To hotfixFiles.Count - 1
            ' Parenthesised parts are stripped before splitting, so "a.dll(x),b.cab" becomes the
            ' two names "a.dll" and "b.cab".
            Dim str As String = Regex.Replace(hotfixFiles.getValue(j), "\(.*?\)", "")
            Dim parts() As String = str.Split(",")
            For Each filename In parts
                Application.DoEvents()
                filename = LCase(filename)
                ' The lowercased name is used as the Collection key. The Contains check stops a
                ' file listed by two hotfixes from raising a duplicate-key error on Add.
                If files.Contains(filename) <> True Then
                    files.Add(filename, filename)
                End If
            Next
        Next

        ' Files of checked hotfixes are taken back out of the set. For example, if unchecked X
        ' lists a.dll and b.dll and checked Y lists b.dll, only a.dll is left to delete.
        For Each Hotfix In CheckedListBox2.CheckedItems
            Dim str As String = Regex.Replace(hotfixFiles.getValue(Hotfix), "\(.*?\)", "")
            Dim parts() As String = str.Split(",")
            For Each filename In parts
                Application.DoEvents()
                filename = LCase(filename)
                If files.Contains(filename) = True Then files.Remove(filename)
            Next
        Next
        Dim entries As New INIFile(Application.StartupPath + "\entries.ini", Nothing, Nothing)
        ' For each leftover file, every line in every entries.ini section that contains the name,
        ' case-insensitively, is removed walking backwards. The file itself is then deleted from
        ' SERETMP.
        For Each filename In files
            For y = 0 To entries.Count - 1
                For i = (entries(y).Count - 1) To 0 Step -1
                    Application.DoEvents()
                    If entries(y)(i).ToLower.IndexOf(LCase(filename)) <> -1 Then entries(y).Remove(i)
                Next
            Next
            DelFileIfExist(returnpath & "\SERETMP\" & filename)
        Next
        entries.writeToFile()
        entries = Nothing
        Application.DoEvents()
        ' Catalog files of unchecked hotfixes are deleted from i386\svcpack. A few names map to
        ' fixed catalog names; any other name falls through to its own name plus ".cat", so
        ' "KB123456" removes KB123456.cat.
        For l = 0 To (CheckedListBox2.Items.Count - 1)
            Application.DoEvents()
            If CheckedListBox2.GetItemChecked(l) = False Then
                If CheckedListBox2.Items(l) = "KB888111" Then
                    DelFileIfExist(returnpath & "\i386\svcpack\hdaudio.cat")
                ElseIf CheckedListBox2.Items(l) = "KB909520" Then
                    DelFileIfExist(returnpath & "\i386\svcpack\basecsp.cat")
                ElseIf CheckedListBox2.Items(l) = "Script56" Or CheckedListBox2.Items(l) = "Script57" Then
                    DelFileIfExist(returnpath & "\i386\svcpack\scriptde.cat")
                    DelFileIfExist(returnpath & "\i386\svcpack\scripten.cat")
                    DelFileIfExist(returnpath & "\i386\svcpack\script.cat")
                ElseIf CheckedListBox2.Items(l) = "MSUpdate" Then
                    DelFileIfExist(returnpath & "\i386\svcpack\wusetup.cat")
                    DelFileIfExist(returnpath & "\i386\svcpack\wuweb.cat")
                    DelFileIfExist(returnpath & "\i386\svcpack\MSUpdate.cat")
                ElseIf CheckedListBox2.Items(l) = "Msxml2" Then
                    DelFileIfExist(returnpath & "\i386\svcpack\MSXML2.CAT")
                ElseIf CheckedListBox2.Items(l) = "Msxml3" Then
                    DelFileIfExist(returnpath & "\i386\svcpack\MSXML3.CAT")
                ElseIf CheckedListBox2.Items(l) = "Msxml4" Then
                    DelFileIfExist(returnpath & "\i386\svcpack\MSXML4.CAT")
                Else
                    DelFileIfExist(returnpath & "\i386\svcpack\" & CheckedListBox2.Items(l) & ".cat")
                End If
            End If
        Next
        hotfixFiles = Nothing
        iniDB = Nothing
        Application.DoEvents()
        wait.Hide()
        Me.Visible = True
        ' When a command line was given, the pruned pack goes straight to the automatic
        ' integration form. Otherwise the first tab is shown and Main_Part2 continues the
        ' interactive flow.
        If cmdline <> "" Then
            Me.Hide()
            autointegrate.Visible = True
        Else
            TabControl1.SelectTab(0)
            Call Main_Part2()
        End If
        GoTo weiter1
' Only reached through On Error. After the dialog, Resume Next returns into the body, so the GoTo
' above is what keeps normal flow from falling into this handler.
error1:
        Dim ErrForm As New errorhandling(Err.GetException())
        ErrForm.ShowDialog(Me)
        ErrForm = Nothing
        Resume Next
weiter1:
    End Sub

    ''' <summary>
    ''' Handles both back buttons by returning to the welcome form.
    ''' </summary>
    Private Sub Zurück(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button10.Click, Button6.Click
        Me.Hide()
        willkommen.Show()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        optionen.ShowDialog()
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        TabControl1.SelectTab(3)
    End Sub

    Private Sub Button12_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button12.Click
        TabControl1.SelectTab(0)
    End Sub

    ''' <summary>
    ''' Each chosen archive is extracted and listed, and the buttons are disabled while it is
    ''' processed.
    ''' </summary>
    Private Sub add_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles add.Click
        On Error GoTo error1
        OpenFile.InitialDirectory = "::{20D04FE0-3AEA-1069-A2D8-08002B30309D}"
        OpenFile.Filter = "Unterstützte Archive|*.CAB;*.7z;*.rar;*.zip"
        OpenFile.FilterIndex = 1
        OpenFile.RestoreDirectory = True
        If OpenFile.ShowDialog = Windows.Forms.DialogResult.OK Then
            Dim filename As String
            For Each filename In OpenFile.FileNames
                Dim addon_size As String
                Dim file As System.IO.FileInfo
                Dim inipath As String
                Dim lvitem As ListViewItem
                add.Enabled = False
                remove.Enabled = False
                Button12.Enabled = False
                If Directory.Exists(returnpath & "\ADDONSTMP\") = False Then Directory.CreateDirectory(returnpath & "\ADDONSTMP\")
                ' The folder under ADDONSTMP is named after the archive's base name. If it already
                ' exists, the archive counts as already added, so "x.7z" and "x.zip" also collide.
                If Directory.Exists(returnpath & "\ADDONSTMP\" & Path.GetFileNameWithoutExtension(filename) & "") = False Then
                    Directory.CreateDirectory(returnpath & "\ADDONSTMP\" & Path.GetFileNameWithoutExtension(filename) & "")
                    file = My.Computer.FileSystem.GetFileInfo(filename)
                    ' Sizes over 1 MiB are shown in MiB, cut to four characters: 3,000,000 bytes
                    ' gives 2.86102… and then "2.86". Smaller files are divided by 1,024,000
                    ' instead, so 500,000 bytes gives "0.48".
                    If file.Length > 1048576 Then
                        addon_size = Mid(file.Length / 1024 / 1024, 1, 4)
                    Else
                        addon_size = Mid(file.Length / 1024000, 1, 4)
                    End If
                    ' Extracts the archive into its folder with the bundled extractor. Every path
                    ' is quoted so that paths containing spaces survive.
                    ShellX("""" & Application.StartupPath & "\Other\7z.exe"" x """ & filename & """ -o""" & returnpath & "\ADDONSTMP\" & Path.GetFileNameWithoutExtension(filename) & """", False, AppWinStyle.Hide, True)
                    ' Every ini file anywhere under the extracted folder that isEntriesIni accepts
                    ' adds one row, taken from its "general" section. One archive can therefore
                    ' add several rows, or none.
                    For Each inipath In My.Computer.FileSystem.GetFiles(returnpath & "\ADDONSTMP\" & Path.GetFileNameWithoutExtension(filename), FileIO.SearchOption.SearchAllSubDirectories, "*.ini")
                        If isEntriesIni(inipath) = True Then
                            Dim iniDB As New INIFile(inipath, Nothing, Nothing)
                            Dim iniSec As INISection = iniDB("general")
                            lvitem = New ListViewItem(iniSec.getValue("title"), 0)
                            lvitem.SubItems.Add(iniSec.getValue("version"))
                            lvitem.SubItems.Add(addon_size + " MB")
                            lvitem.SubItems.Add(iniSec.getValue("website"))
                            lvitem.Tag = Path.GetFileNameWithoutExtension(filename)
                            ListView3.Items.AddRange(New ListViewItem() {lvitem})
                            iniSec = Nothing
                        End If
                    Next
                    add.Enabled = True
                    remove.Enabled = True
                    Button12.Enabled = True
                Else
                    MsgBox("Das Addon """ + Path.GetFileName(filename) + """ wird bereits integriert!")
                    add.Enabled = True
                    remove.Enabled = True
                    Button12.Enabled = True
                End If
            Next
        End If
        GoTo weiter1
error1:
        Dim ErrForm As New errorhandling(Err.GetException())
        ErrForm.ShowDialog(Me)
        ErrForm = Nothing
        Resume Next
weiter1:
    End Sub

    Private Sub remove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles remove.Click
        Dim lvitem As ListViewItem
        ' Each selected row takes its archive folder and every row sharing its Tag with it.
        For Each lvitem In ListView3.SelectedItems
            DelDirIfExist(returnpath & "\ADDONSTMP\" & lvitem.Tag)
            ' Rows from the same archive share that folder, so they go with it.
            For Each sibling As ListViewItem In ListView3.Items
                If sibling.Tag = lvitem.Tag Then sibling.Selected = True
            Next
            For Each removal As ListViewItem In ListView3.SelectedItems
                ListView3.Items.Remove(removal)
            Next
        Next
    End Sub

    Private Sub ListView3_DragDrop(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles ListView3.DragDrop
        On Error GoTo error1
        ' Follows the same extract-and-list steps as add_Click, but for dropped files, and first
        ' rejects any extension other than cab, 7z, zip or rar, checked case-insensitively.
        If e.Data.GetDataPresent("FileDrop") Then
            Dim filename As String
            For Each filename In CType(e.Data.GetData("FileDrop"), Array)
                If LCase(Path.GetExtension(filename)) = ".cab" Or LCase(Path.GetExtension(filename)) = ".7z" Or LCase(Path.GetExtension(filename)) = ".zip" Or LCase(Path.GetExtension(filename)) = ".rar" Then
                    Dim addon_size As String
                    Dim file As System.IO.FileInfo
                    Dim inipath As String
                    Dim lvitem As ListViewItem
                    add.Enabled = False
                    remove.Enabled = False
                    Button12.Enabled = False
                    If My.Computer.FileSystem.DirectoryExists(returnpath & "\ADDONSTMP\") = False Then My.Computer.FileSystem.CreateDirectory(returnpath & "\ADDONSTMP\")
                    If My.Computer.FileSystem.DirectoryExists(returnpath & "\ADDONSTMP\" & Path.GetFileNameWithoutExtension(filename) & "") = False Then
                        My.Computer.FileSystem.CreateDirectory(returnpath & "\ADDONSTMP\" & Path.GetFileNameWithoutExtension(filename) & "")
                        file = My.Computer.FileSystem.GetFileInfo(filename)
                        If file.Length > 1048576 Then
                            addon_size = Mid(file.Length / 1024 / 1024, 1, 4)
                        Else
                            addon_size = Mid(file.Length / 1024000, 1, 4)
                        End If
                        ShellX("""" & Application.StartupPath & "\Other\7z.exe"" x """ & filename & """ -o""" & returnpath & "\ADDONSTMP\" & Path.GetFileNameWithoutExtension(filename) & """", False, AppWinStyle.Hide, True)
                        For Each inipath In My.Computer.FileSystem.GetFiles(returnpath & "\ADDONSTMP\" & Path.GetFileNameWithoutExtension(filename), FileIO.SearchOption.SearchAllSubDirectories, "*.ini")
                            If isEntriesIni(inipath) = True Then
                                Dim iniDB As New INIFile(inipath, Nothing, Nothing)
                                Dim iniSec As INISection = iniDB("general")
                                lvitem = New ListViewItem(iniSec.getValue("title"), 0)
                                lvitem.SubItems.Add(iniSec.getValue("version"))
                                lvitem.SubItems.Add(addon_size + " MB")
                                lvitem.SubItems.Add(iniSec.getValue("website"))
                                lvitem.Tag = Path.GetFileNameWithoutExtension(filename)
                                ListView3.Items.AddRange(New ListViewItem() {lvitem})
                                iniSec = Nothing
                            End If
                        Next
                        add.Enabled = True
                        remove.Enabled = True
                        Button12.Enabled = True
                    Else
                        MsgBox("Das Addon """ + Path.GetFileName(filename) + """ wird bereits integriert!")
                        add.Enabled = True
                        remove.Enabled = True
                        Button12.Enabled = True
                    End If
                Else
                    MsgBox("Das ist kein gültiges Addon-Format")
                End If
            Next
        End If
        GoTo weiter1
error1:
        Dim ErrForm As New errorhandling(Err.GetException())
        ErrForm.ShowDialog(Me)
        ErrForm = Nothing
        Resume Next
weiter1:
    End Sub

    Private Sub ListView3_DragEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles ListView3.DragEnter
        ' Only file drops are given the Link effect, which lets them be dropped.
        If e.Data.GetDataPresent("FileDrop") Then
            e.Effect = DragDropEffects.Link
        End If
    End Sub

    ''' <summary>
    ''' Only a click inside a row's website cell does anything. The text must parse as an absolute
    ''' http or https URI before it is opened; other schemes are ignored, and any exception is
    ''' swallowed.
    ''' </summary>
    Private Sub ListView3_MouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ListView3.MouseClick
        Try
            Dim url As ListViewItem
            For Each url In ListView3.Items
                If url.SubItems(3).Bounds.Contains(e.Location) Then
                    Dim target As Uri = Nothing
                    If Uri.TryCreate(url.SubItems(3).Text, UriKind.Absolute, target) AndAlso (target.Scheme = Uri.UriSchemeHttp OrElse target.Scheme = Uri.UriSchemeHttps) Then
                        Process.Start(target.AbsoluteUri)
                    End If
                    ' Stops at the first row whose website cell holds the click point.
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' These three links each open a fixed web page in the default browser.
    ''' </summary>
    Private Sub LinkLabel3_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel3.LinkClicked
        Process.Start("http://updatepack-home.example/index.php?cat=xu_addons")
    End Sub

    Private Sub LinkLabel2_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel2.LinkClicked
        Process.Start("http://www.addon-forum.example/forum/viewforum.php?f=7")
    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Process.Start("http://www.msfn.org/board/index.php?showforum=132")
    End Sub

    ''' <summary>
    ''' Hides this form behind the wait form while win_load_fixes reloads the hotfix list. DoEvents
    ''' runs before and after so both forms repaint.
    ''' </summary>
    Private Sub PictureBox2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox2.Click
        Me.Visible = False
        wait.Visible = True
        My.Application.DoEvents()
        win_load_fixes()
        My.Application.DoEvents()
        wait.Visible = False
        Me.Visible = True
    End Sub

    Private Sub PictureBox2_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox2.MouseHover
        ToolTip1.SetToolTip(Me.PictureBox2, "Lädt die Liste der zu Installierenden Hotfixes neu")
    End Sub
End Class
