' Keeps the hotfix checklist consistent with the file dependencies in Updatepack.ini, and applies
' selection presets to both update checklists. refreshDependencies must run before any item is
' checked. It maps each file to the hotfix that ships its newest version and sizes
' inst_dependencies to the list. CheckedListBox3_ItemCheck uses that map: for each file a hotfix
' lists, it also checks the hotfix holding the newer copy, and records who required it so
' unchecking can cascade. The preset handlers bulk-set check states with dotest cleared, so these
' cascades run without prompts.
Imports System.IO
Partial Public Class doupdate
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Indexed like CheckedListBox3.Items. Slot i holds, keyed by name, the checked hotfixes that
    ''' caused item i to be checked, or Nothing when there are none. Only refreshDependencies sizes
    ''' it, so it must be called again whenever the item list changes.
    ''' </summary>
    Dim inst_dependencies() As Collection


#Region "Functions"

    ''' <summary>
    ''' Runs before the new state is applied, so e.NewValue can still be overwritten and
    ''' CheckedItems does not yet reflect the change.
    ''' </summary>
    Private Sub CheckedListBox3_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles CheckedListBox3.ItemCheck
        On Error GoTo fehlerstelle
        ' Static locals keep their values between calls. skipDependencyCheck lets exactly one
        ' re-entrant call return at once.
        Static strDepList As String
        Static skipDependencyCheck As Boolean

        If skipDependencyCheck = True Then
            skipDependencyCheck = False
            Exit Sub
        End If

        ' Counted once this change and those it brings have been applied.
        BeginInvoke(New MethodInvoker(AddressOf showCheckedCounts))

        ' While notChecked is set, the list is frozen and every change is reverted.
        If notChecked = True Then
            e.NewValue = e.CurrentValue
            Exit Sub
        End If
        ' A change switches the preset combo to the custom entry. While the combo has focus, as
        ' when a preset is being picked, the selection is left as it is.
        If Not ComboBox3.SelectedItem = "Benutzerdefiniert" And ComboBox3.Focused = False Then
            ComboBox3.SelectedItem = "Benutzerdefiniert"
        End If
        If e.NewValue = CheckState.Checked Then
            Dim Dependencies As INISection = New INIFile(Application.StartupPath & "\Updatepack.ini").Section("Hotfix.Files")
            ' The Hotfix.Files value is a comma list such as a.dll(1.0),b.dll(2.0). Entries
            ' without parentheses are ignored.
            For Each Dependency As String In Dependencies.getValue(CheckedListBox3.Items(e.Index)).Split(",")
                If Dependency.IndexOf(")") <> -1 Then
                    Dependency = Dependency.Substring(0, Dependency.IndexOf("("))
                    ' This applies only when the newest copy of the file belongs to another listed
                    ' hotfix. Checking that hotfix raises ItemCheck for it in turn, so chains of
                    ' dependencies are followed recursively.
                    If inst_newFixes.Contains(Dependency) AndAlso inst_newFixes(Dependency).hotfix <> CheckedListBox3.Items(e.Index) Then
                        If CheckedListBox3.Items.Contains(inst_newFixes(Dependency).hotfix) Then
                            strDepList &= CheckedListBox3.Items(e.Index) & " -> " & inst_newFixes(Dependency).hotfix & vbNewLine
                            CheckedListBox3.SetItemChecked(CheckedListBox3.Items.IndexOf(inst_newFixes(Dependency).hotfix), True)
                            ' Records the current item as a dependent of the hotfix just checked.
                            ' The name doubles as the key, so it is added only once.
                            If inst_dependencies(CheckedListBox3.Items.IndexOf(inst_newFixes(Dependency).hotfix)) Is Nothing Then inst_dependencies(CheckedListBox3.Items.IndexOf(inst_newFixes(Dependency).hotfix)) = New Collection
                            If inst_dependencies(CheckedListBox3.Items.IndexOf(inst_newFixes(Dependency).hotfix)).Contains(CheckedListBox3.Items(e.Index)) = False Then inst_dependencies(CheckedListBox3.Items.IndexOf(inst_newFixes(Dependency).hotfix)).Add(CheckedListBox3.Items(e.Index), CheckedListBox3.Items(e.Index))
                        End If
                    End If
                End If
            Next
        ElseIf e.NewValue = CheckState.Unchecked Then
            ' Unchecking a hotfix that others rely on unchecks those dependents too. When dotest
            ' is set, the user confirms first, and Cancel keeps the item checked.
            If inst_dependencies(e.Index) Is Nothing = False Then
                Dim BoxText As String = "Folgende Hotfixes werden auch abgewählt:"
                For Each Hotfix As String In inst_dependencies(e.Index)
                    BoxText = BoxText & vbNewLine & Hotfix
                Next
                If dotest = True AndAlso MsgBox(BoxText, vbOKCancel) = MsgBoxResult.Cancel Then e.NewValue = CheckState.Checked : Exit Sub
                ' SetItemChecked on the item still being processed raises ItemCheck again. The
                ' flag makes that nested call return at once instead of repeating this cascade.
                skipDependencyCheck = True
                CheckedListBox3.SetItemChecked(e.Index, False)
                ' Each dependent goes through a full ItemCheck of its own, so its own dependents
                ' are unchecked as well.
                For Each Hotfix As String In inst_dependencies(e.Index)
                    CheckedListBox3.SetItemChecked(CheckedListBox3.Items.IndexOf(Hotfix), False)
                Next
                inst_dependencies(e.Index) = Nothing
            End If
            Dim ini As INIFile = New INIFile(Application.StartupPath & "\Updatepack.ini")
            Dim Dependencies As INISection = ini.Section("Hotfix.Files")
            ' This second pass removes the item from the dependent lists of the hotfixes it pulled
            ' in. When such a list becomes empty, nothing requires that hotfix any more, and the
            ' user is offered to uncheck it if it is still checked.
            For Each Dependency As String In Dependencies.getValue(CheckedListBox3.Items(e.Index)).Split(",")
                If Dependency.IndexOf(")") <> -1 Then
                    Dependency = Dependency.Substring(0, Dependency.IndexOf("("))
                    If inst_newFixes.Contains(Dependency) AndAlso inst_newFixes(Dependency).hotfix <> CheckedListBox3.Items(e.Index) AndAlso inst_dependencies(CheckedListBox3.Items.IndexOf(inst_newFixes(Dependency).hotfix)) Is Nothing = False Then
                        If inst_dependencies(CheckedListBox3.Items.IndexOf(inst_newFixes(Dependency).hotfix)).Contains(CheckedListBox3.Items(e.Index)) Then
                            inst_dependencies(CheckedListBox3.Items.IndexOf(inst_newFixes(Dependency).hotfix)).Remove(CheckedListBox3.Items(e.Index))
                            If inst_dependencies(CheckedListBox3.Items.IndexOf(inst_newFixes(Dependency).hotfix)).Count = 0 Then
                                inst_dependencies(CheckedListBox3.Items.IndexOf(inst_newFixes(Dependency).hotfix)) = Nothing
                                If dotest AndAlso CheckedListBox3.Items.Contains(inst_newFixes(Dependency).hotfix) AndAlso CheckedListBox3.GetItemChecked(CheckedListBox3.Items.IndexOf(inst_newFixes(Dependency).hotfix)) AndAlso MsgBox("Soll auch folgendes abgewählt werden?" & vbNewLine & inst_newFixes(Dependency).hotfix, MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                    CheckedListBox3.SetItemChecked(CheckedListBox3.Items.IndexOf(inst_newFixes(Dependency).hotfix), False)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ini = Nothing
        End If
        Exit Sub
' On any failure, the error dialog is shown and execution resumes at the statement after the
' failing one, so the handler carries on.
fehlerstelle:
        Dim ErrForm As New errorhandling(Err.GetException)
        ErrForm.ShowDialog(Me)
        ErrForm = Nothing
        Resume Next
    End Sub

    ''' <summary>
    ''' Rebuilds inst_newFixes, which maps each file named by any listed hotfix to the hotfix
    ''' carrying its highest formatted version. For example, if X lists a.dll(1.0) and Y lists
    ''' a.dll(2.0), a.dll maps to Y. Reallocating inst_dependencies also discards all recorded
    ''' dependencies.
    ''' </summary>
    Private Sub refreshDependencies()
        On Error GoTo fehlerstelle

        inst_newFixes = New Collection
        Dim ini As INIFile = New INIFile(Application.StartupPath & "\Updatepack.ini")
        Dim Dependencies As INISection = ini.Section("Hotfix.Files")
        For Each Hotfix As String In CheckedListBox3.Items
            For Each Dependency As String In Dependencies.getValue(Hotfix).Split(",")
                Dim fixVersion As String = ""
                If Dependency.EndsWith(")") Then
                    ' Takes the text between "(" and the closing ")", so a.dll(1.2) gives 1.2.
                    fixVersion = Dependency.Substring(Dependency.IndexOf("(") + 1)
                    fixVersion = fixVersion.Remove(fixVersion.Length - 1)
                    fixVersion = funktionen.formatVersion(fixVersion)
                    Dependency = Dependency.Substring(0, Dependency.IndexOf("("))
                    Dim fix As FixFile = Nothing
                    fix.Hotfix = Hotfix
                    fix.Version = fixVersion
                    ' A Collection item cannot be replaced in place, so it is removed and
                    ' re-added. This happens only for a strictly greater version, so on a tie the
                    ' hotfix listed first keeps the file.
                    If inst_newFixes.Contains(Dependency) Then
                        Dim storedFix As Object = inst_newFixes(Dependency)
                        If storedFix.version < fixVersion Then
                            inst_newFixes.Remove(Dependency)
                            inst_newFixes.Add(fix, Dependency)
                        End If
                        storedFix = Nothing
                    Else
                        inst_newFixes.Add(fix, Dependency)
                    End If
                End If
            Next
        Next
        Dependencies = Nothing
        ' Creates one slot per item, all Nothing. ItemCheck indexes this array by item position.
        ReDim inst_dependencies(CheckedListBox3.Items.Count - 1)
        Exit Sub
fehlerstelle:
        Dim ErrForm As New errorhandling(Err.GetException)
        ErrForm.ShowDialog(Me)
        ErrForm = Nothing
        Resume Next
    End Sub


    Private Sub ListView1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView1.DoubleClick
        On Error GoTo fehler
        Dim pos As Point = ListView1.PointToClient(Cursor.Position)
        ' Selects the CheckedListBox2 entry whose name equals the clicked cell's text. On empty
        ' space, GetItemAt returns Nothing and the resulting error is silently ignored.
        CheckedListBox2.SelectedItem = ListView1.GetItemAt(pos.X, pos.Y).GetSubItemAt(pos.X, pos.Y).Text
        Exit Sub
fehler:
    End Sub

    Private Sub ListView2_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView2.SelectedIndexChanged
        On Error GoTo fehler
        Dim pos As Point = ListView2.PointToClient(Cursor.Position)
        ' Uses the cursor position at the moment of the event to find the cell, then selects the
        ' matching CheckedListBox3 entry. A miss is ignored the same way.
        CheckedListBox3.SelectedItem = ListView2.GetItemAt(pos.X, pos.Y).GetSubItemAt(pos.X, pos.Y).Text
        Exit Sub
fehler:
    End Sub
#End Region

    ''' <summary>
    ''' Presets for CheckedListBox2: index 0 clears all, 1 checks all, 2 checks the entries marked
    ''' in SelectedUpdates, 3 checks every entry not named like a KB number, 4 combines 2 and 3, and
    ''' 5 keeps the current checks. Without Updatepack.ini the combo is disabled.
    ''' </summary>
    Private Sub ComboBox2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox2.SelectedIndexChanged
        If File.Exists(Application.StartupPath & "\Updatepack.ini") Then
            Dim ini As INIFile = New INIFile(Application.StartupPath & "\Updatepack.ini")
            Dim selectedUpdates As INISection = ini.Section("SelectedUpdates")
            Dim checkAll As Boolean = ComboBox2.SelectedIndex = 1
            ' Every preset, including index 5, unlocks the list before the early exit.
            notChecked = False
            If ComboBox2.SelectedIndex = 5 Then Exit Sub
            ' dotest stays cleared during bulk setting so that dependency handling shows no
            ' message boxes.
            dotest = False
            For i As Integer = 0 To CheckedListBox2.Items.Count - 1
                CheckedListBox2.SetItemChecked(i, checkAll)
            Next
            dotest = True
            If ComboBox2.SelectedIndex = 2 Or ComboBox2.SelectedIndex = 4 Then
                For i As Integer = 0 To selectedUpdates.Count - 1
                    ' This is a string comparison: "2" and "3" pass, but "10" fails because "1"
                    ' sorts before "2".
                    If selectedUpdates.getValue(i) >= "2" Then
                        Dim index As Integer = CheckedListBox2.Items.IndexOf(selectedUpdates.getKey(i))
                        If index <> -1 Then
                            CheckedListBox2.SetItemChecked(index, True)
                        End If
                    End If
                Next
            End If

            If ComboBox2.SelectedIndex = 3 Or ComboBox2.SelectedIndex = 4 Then
                For i As Integer = 0 To CheckedListBox2.Items.Count - 1
                    ' The pattern is KB followed by exactly six characters. For example, KB123456
                    ' stays unchecked, while KB1234567 is checked.
                    If Not CheckedListBox2.Items(i) Like "KB??????" Then
                        CheckedListBox2.SetItemChecked(i, True)
                    End If
                Next
            End If
        Else
            ComboBox2.Enabled = False
        End If
        ' Shows checked versus total. The index-5 exit skips this update.
        Label8.Text = CheckedListBox2.CheckedItems.Count & " von " & CheckedListBox2.Items.Count
    End Sub


    ''' <summary>
    ''' Applies the same presets to the hotfix list. Each SetItemChecked here raises
    ''' CheckedListBox3_ItemCheck, so dependent hotfixes follow the preset automatically.
    ''' </summary>
    Private Sub ComboBox3_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox3.SelectedIndexChanged
        If File.Exists(Application.StartupPath & "\Updatepack.ini") Then
            Dim ini As INIFile = New INIFile(Application.StartupPath & "\Updatepack.ini")
            Dim selectedUpdates As INISection = ini.Section("SelectedUpdates")
            Dim checkAll As Boolean = ComboBox3.SelectedIndex = 1
            notChecked = False
            If ComboBox3.SelectedIndex = 5 Then Exit Sub
            dotest = False
            For i As Integer = 0 To CheckedListBox3.Items.Count - 1
                CheckedListBox3.SetItemChecked(i, checkAll)
            Next
            dotest = True
            If ComboBox3.SelectedIndex = 2 Or ComboBox3.SelectedIndex = 4 Then
                For i As Integer = 0 To selectedUpdates.Count - 1
                    If selectedUpdates.getValue(i) >= "2" Then
                        Dim index As Integer = CheckedListBox3.Items.IndexOf(selectedUpdates.getKey(i))
                        If index <> -1 Then
                            CheckedListBox3.SetItemChecked(index, True)
                        End If
                    End If
                Next
            End If

            If ComboBox3.SelectedIndex = 3 Or ComboBox3.SelectedIndex = 4 Then
                For i As Integer = 0 To CheckedListBox3.Items.Count - 1
                    If Not CheckedListBox3.Items(i) Like "KB??????" Then
                        CheckedListBox3.SetItemChecked(i, True)
                    End If
                Next
            End If
        Else
            ComboBox3.Enabled = False
        End If
        ' Runs after all SetItemChecked calls have returned, so the count includes hotfixes added
        ' by the dependency cascades.
        Label11.Text = CheckedListBox3.CheckedItems.Count & " von " & CheckedListBox3.Items.Count
    End Sub
End Class
