' Builds an updated install source in two handlers on one form. The start handler checks the
' chosen source folder and clears read-only flags. It then stages the SP<n>QFE files in SERETMP,
' places ASMS and svcpack under I386, resets entries.ini from its backup, and either stops at the
' second tab or calls Main_Part2. The install handler cuts inf-ver-files down to the checked
' updates, runs RollupCreator.exe quietly, renames its output for update.exe, launches that and
' restores the folder. Both handlers pump messages with Application.DoEvents and show errors in
' the errorhandling dialog before resuming.
Imports System.Runtime.InteropServices
Imports System.Security.Principal

Partial Public Class doupdate
    Inherits System.Windows.Forms.Form

    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents browse As System.Windows.Forms.Button
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents CheckedListBox1 As System.Windows.Forms.CheckedListBox
    Friend WithEvents Button10 As System.Windows.Forms.Button
    Public WithEvents stat As System.Windows.Forms.Label
    Public WithEvents detail As System.Windows.Forms.Label
    Friend WithEvents title As System.Windows.Forms.Label

    ''' <summary>
    ''' All inf/ver pairs are parked in inf-ver-save and only the checked ones are put back, so
    ''' RollupCreator sees just those. Afterwards only Button10 is re-enabled; Button8 and the list
    ''' controls stay disabled.
    ''' </summary>
    Private Sub Win_Install(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button8.Click
        On Error GoTo errorhandle

        If Not System.IO.File.Exists(Application.StartupPath & "\update\rollupcreator.ini") Or Not System.IO.File.Exists(Application.StartupPath & "\update\RollupCreator.exe") Then
            MsgBox("Benötigte Dateien sind nicht vorhanden", MsgBoxStyle.Exclamation, "Fehler")
            Exit Sub
        End If

        If MsgBox("Möchten Sie wirklich die ausgewählten Updates installieren?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Rollup erstellen") = MsgBoxResult.No Then
            Exit Sub
        End If

        Button8.Enabled = False
        Button10.Enabled = False
        CheckedListBox3.Enabled = False
        ListView2.Enabled = False
        ComboBox3.Enabled = False

        wait.Show()

        pbar1.Value = 0
        ' The fixed steps are the folder reset, the IE7 scan, the rollup run and the rename. Each
        ' checked update adds two more, one for its .inf and one for its .ver, so 3 checked
        ' updates give a maximum of 4 + 6 = 10.
        pbar1.Maximum = 4 + (2 * CheckedListBox3.CheckedIndices.Count)

        Dim Index As Integer

        ' Emptying the save folder first keeps leftovers from an earlier run from being moved back
        ' into inf-ver-files.
        funktionen.DelDirIfExist(Application.StartupPath & "\update\inf-ver-save")
        System.IO.Directory.CreateDirectory(Application.StartupPath & "\update\inf-ver-save")
        pbar1.PerformStep()
        Application.DoEvents()

        ' When isIE7 is true, each .inf whose text contains "IE7" has its .inf and .ver moved into
        ' inf-ver-save before the bulk move.
        If isIE7() Then
            Dim removeIEList(-1) As String
            Dim ieupdate As String


            For Each ieupdate In My.Computer.FileSystem.GetFiles(Application.StartupPath & "\update\inf-ver-files", FileIO.SearchOption.SearchTopLevelOnly, "*.inf")
                ' Strips the four-character ".inf" extension, so "KB123.inf" becomes "KB123", the
                ' base name used for both the .inf and .ver paths.
                ieupdate = Mid(My.Computer.FileSystem.GetName(ieupdate), 1, My.Computer.FileSystem.GetName(ieupdate).Length - 4)
                If My.Computer.FileSystem.ReadAllText(Application.StartupPath & "\update\inf-ver-files\" & ieupdate & ".inf").Contains("IE7") Then
                    ReDim Preserve removeIEList(UBound(removeIEList) + 1)
                    removeIEList(UBound(removeIEList)) = ieupdate
                End If
            Next

            If UBound(removeIEList) >= 0 Then
                For Each removeupdate As String In removeIEList
                    MoveFileIfExist(Application.StartupPath & "\update\inf-ver-files\" & removeupdate & ".inf", Application.StartupPath & "\update\inf-ver-save\" & removeupdate & ".inf")
                    MoveFileIfExist(Application.StartupPath & "\update\inf-ver-files\" & removeupdate & ".ver", Application.StartupPath & "\update\inf-ver-save\" & removeupdate & ".ver")
                Next
            End If
        End If

        pbar1.PerformStep()
        Application.DoEvents()

        funktionen.MoveDirIfExist(Application.StartupPath & "\update\inf-ver-files", Application.StartupPath & "\update\inf-ver-save")

        System.IO.Directory.CreateDirectory(Application.StartupPath & "\update\inf-ver-files")


        For Each Index In CheckedListBox3.CheckedIndices
            ' Selecting the index makes SelectedItem the checked entry's text, which is the base
            ' file name of the pair to move back.
            CheckedListBox3.SelectedIndex = Index
            MoveFileIfExist(Application.StartupPath & "\update\inf-ver-save\" & CheckedListBox3.SelectedItem & ".inf", Application.StartupPath & "\update\inf-ver-files\" & CheckedListBox3.SelectedItem & ".inf")
            pbar1.PerformStep()
            My.Application.DoEvents()

            MoveFileIfExist(Application.StartupPath & "\update\inf-ver-save\" & CheckedListBox3.SelectedItem & ".ver", Application.StartupPath & "\update\inf-ver-files\" & CheckedListBox3.SelectedItem & ".ver")
            pbar1.PerformStep()
            My.Application.DoEvents()
        Next

        ' Quoting the path keeps a startup path with spaces as one command; the process runs
        ' hidden.
        ShellX("""" & Application.StartupPath & "\update\RollupCreator.exe"" /rollup-quiet", False, AppWinStyle.Hide, True)

        ' Busy-waits on ShellXRunning while pumping messages, so the renames below run only after
        ' RollupCreator has finished.
        Do
            Application.DoEvents()
        Loop Until ShellXRunning = False

        pbar1.PerformStep()

        ' The output is renamed to update_SP<n>QFE.inf, using the current service pack number, and
        ' to update.ver.
        MoveFileIfExist(Application.StartupPath & "\update\rollup.inf", Application.StartupPath & "\update\update_SP" & funktionen.SP & "QFE.inf")
        MoveFileIfExist(Application.StartupPath & "\update\rollup.ver", Application.StartupPath & "\update\update.ver")
        pbar1.PerformStep()

        wait.Hide()
        Application.DoEvents()

        ' Shell does not wait by default, so the restore below runs while update.exe is still
        ' open.
        Shell(Application.StartupPath & "\update\update.exe", AppWinStyle.NormalFocus)

        ' Every parked file goes back into inf-ver-files, checked or not, and the save folder is
        ' then removed.
        For Each fileiter As String In My.Computer.FileSystem.GetFiles(Application.StartupPath & "\update\inf-ver-save\", FileIO.SearchOption.SearchTopLevelOnly)
            MoveFileIfExist(fileiter, Application.StartupPath & "\update\inf-ver-files\" & System.IO.Path.GetFileName(fileiter))
        Next

        funktionen.DelDirIfExist(Application.StartupPath & "\update\inf-ver-save")

        Button10.Enabled = True
        Exit Sub
' Resume Next continues after the failing statement, so once the dialog closes the run keeps going
' instead of stopping.
errorhandle:
        Dim ErrForm As New errorhandling(Err.GetException)
        ErrForm.ShowDialog(Me)
        ErrForm = Nothing
        Resume Next
    End Sub
    Private Sub CDUPDATE_START(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        On Error GoTo errorhandle

        stat.Text = "0 %"
        pbar1.Value = 0
        returnpath = ComboBox1.SelectedItem
        ' Without a chosen source there is nothing to work on.
        If returnpath = "" Then Exit Sub
        ' Drops one trailing backslash so that paths built as returnpath & "\..." have no doubled
        ' separator, e.g. "D:\CD\" becomes "D:\CD".
        If returnpath.Substring(returnpath.Length - 1, 1) = "\" Then
            returnpath = returnpath.Substring(0, returnpath.Length - 1)
        End If

        If MsgBox("Möchten Sie wirklich beginnen?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Wirklich Starten?") = MsgBoxResult.No Then Exit Sub

        If Not System.IO.Directory.Exists(Application.StartupPath & "\SP" & SP & "QFE") Then
            MsgBox("Der SP" & SP & "QFE Ordner existiert nicht!", MsgBoxStyle.Critical, "Fehler")
            Exit Sub
        End If

        Button2.Enabled = False
        Button3.Enabled = False
        Button5.Enabled = False
        Button6.Enabled = False
        browse.Enabled = False
        ComboBox1.Enabled = False

        ' Removing an old SERETMP means the copy starts into an empty staging folder.
        funktionen.DelDirIfExist(returnpath & "\SERETMP")

        'Attributes Zurüksetzen
        errstep = "main-01"
        title.Text = "Entferne Schreibschutz ..."
        Application.DoEvents()
        ' The recursive file list is fetched once. Clearing only the ReadOnly bit with And Not
        ' keeps the other attributes.
        With My.Computer.FileSystem.GetFiles(returnpath & "\", FileIO.SearchOption.SearchAllSubDirectories, "*")
            Application.DoEvents()
            For x As Integer = 0 To .Count - 1
                Application.DoEvents()
                FileSystem.SetAttr(.Item(x), FileSystem.GetAttr(.Item(x)) And Not FileAttribute.ReadOnly)
                Application.DoEvents()
            Next
        End With

        errstep = "main-02"
        title.Text = "Kopiere:"
        ' Checklist items show Indeterminate while their stage runs and Checked when it completes.
        CheckedListBox1.SetItemCheckState(0, CheckState.Indeterminate)


        CopyOrCompressWithProgress(Application.StartupPath & "\SP" & SP & "QFE\", returnpath & "\SERETMP\", 1, Me)

        CopyFileIfExist(Application.StartupPath & "\update\fixccs.exe", returnpath & "\SERETMP\fixccs.exe")

        ' The rename is skipped when mmc.chm already exists, so that file is never overwritten.
        If System.IO.File.Exists(returnpath & "\SERETMP\mmcs.chm") And Not System.IO.File.Exists(returnpath & "\SERETMP\mmc.chm") Then
            My.Computer.FileSystem.RenameFile(returnpath & "\SERETMP\mmcs.chm", "mmc.chm")
        End If

        errstep = "main-03"
        ' ASMS is copied but svcpack is moved, so SERETMP keeps ASMS and loses svcpack.
        CopyDirIfExist(returnpath & "\SERETMP\ASMS\", returnpath & "\I386\ASMS")
        MoveDirIfExist(returnpath & "\SERETMP\svcpack\", returnpath & "\I386\svcpack")
        CheckedListBox1.SetItemCheckState(0, CheckState.Checked)


        detail.Text = ""
        stat.Text = "0%"
        pbar1.Value = 0

        CheckedListBox1.SetItemCheckState(1, CheckState.Indeterminate)

        ' The first run saves entries.ini as entries_org.ini. Every run then restores entries.ini
        ' from that copy, so edits from an earlier run do not carry over.
        If Not System.IO.File.Exists(Application.StartupPath & "\entries_org.ini") Then
            CopyFileIfExist(Application.StartupPath & "\entries.ini", Application.StartupPath & "\entries_org.ini")
        End If

        CopyFileIfExist(Application.StartupPath & "\entries_org.ini", Application.StartupPath & "\entries.ini")

        ' One slot per item in CheckedListBox2; with no items, ReDim (-1) gives an empty array.
        ReDim dependencies(CheckedListBox2.Items.Count - 1)

        ' Both branches return with the buttons and combo box still disabled.
        If optionen.S0063.Checked Then
            TabControl1.SelectTab(1)
            Exit Sub
        Else
            Main_Part2()
        End If
        Exit Sub
' As in the install handler, the run continues after the failing statement once the dialog closes.
errorhandle:
        Dim ErrForm As New errorhandling(Err.GetException)
        ErrForm.ShowDialog(Me)
        ErrForm = Nothing
        Resume Next
    End Sub

End Class
