' Keeps hotfix selections in CheckedListBox2 consistent with the file lists in Updatepack.ini, and
' shows details for the item selected in CheckedListBox3. Checking a hotfix reads its
' "Hotfix.Files" entry and also checks every other hotfix in newFixes that owns one of its
' versioned files. It records each such link in dependencies, indexed by the required hotfix's
' list position. Unchecking reverses this: dependants are unchecked too, and required hotfixes
' whose set empties may be offered for unchecking. The nested ItemCheck events that SetItemChecked
' raises carry these changes on through the chain, and the count labels are refreshed by a
' deferred call once the events settle.
Imports System.IO

Partial Public Class doupdate
    Inherits System.Windows.Forms.Form

    Dim inst_newFixes As Collection ' Listen der benötigten Updates
    ''' <summary>
    ''' When True, the handlers ask for confirmation with message boxes; when False, dependants are
    ''' unchecked silently and hotfixes that are no longer required stay checked.
    ''' </summary>
    Dim dotest As Boolean
    ''' <summary>
    ''' Collects one "dependent -&gt; required" line for each hotfix pulled in automatically; it is
    ''' only appended to here.
    ''' </summary>
    Dim depList As String
    ''' <summary>
    ''' Set just before the handler unchecks its own item, so that the nested ItemCheck it raises
    ''' returns at once instead of running the dependency logic a second time.
    ''' </summary>
    Dim skipHotfixCheck As Boolean

    Private Sub CheckedListBox2_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles CheckedListBox2.ItemCheck
        On Error GoTo err
        ' Anzahl der ausgewählten Updates anzeigen
        If skipHotfixCheck Then
            ' Reset at once so that only that single nested event is skipped.
            skipHotfixCheck = False
            Exit Sub
        End If
        ' Counted once this change and those it brings have been applied.
        BeginInvoke(New MethodInvoker(AddressOf showCheckedCounts))
        ' While notChecked is set, the click is undone by keeping the current state.
        ' CheckedListBox2_Click sets it when a click lands more than 15 pixels right of the list's
        ' edge.
        If notChecked Then
            e.NewValue = e.CurrentValue
            Exit Sub
        End If
        ' A change made by hand switches the preset combo to "Benutzerdefiniert". This is skipped
        ' while ComboBox2 has focus, so changes made while the combo is in use leave its selection
        ' alone.
        If Not ComboBox2.SelectedItem = "Benutzerdefiniert" And ComboBox2.Focused = False Then
            ComboBox2.SelectedItem = "Benutzerdefiniert"
        End If
        Select Case e.NewValue
            Case CheckState.Checked
                Dim DependItems As INISection = New INIFile(Application.StartupPath & "\Updatepack.ini").Section("Hotfix.Files")
                ' The ini value is a comma list of file names. Only entries with a "(" version
                ' part count, and the name is the text before "(", so "a.dll(1.2.3)" gives
                ' "a.dll".
                For Each Item As String In DependItems.getValue(CheckedListBox2.Items(e.Index)).Split(New Char() {","c})
                    If Item.IndexOf(")") <> -1 Then
                        Item = Item.Substring(0, Item.IndexOf("("))
                        If newFixes.Contains(Item) Then
                            ' Files owned by the hotfix being checked are skipped, so a hotfix
                            ' never depends on itself.
                            If newFixes(Item).hotfix <> CheckedListBox2.Items(e.Index) Then
                                depList &= CheckedListBox2.Items(e.Index) & " -> " & newFixes(Item).hotfix & vbNewLine
                                ' This raises a nested ItemCheck for the required hotfix, which
                                ' pulls in that hotfix's own requirements in turn.
                                CheckedListBox2.SetItemChecked(CheckedListBox2.Items.IndexOf(newFixes(Item).hotfix), True)
                                ' dependencies(i) holds the names of the hotfixes that required
                                ' item i. The collection is keyed by name, and the Contains test
                                ' keeps out duplicates.
                                If dependencies(CheckedListBox2.Items.IndexOf(newFixes(Item).hotfix)) Is Nothing Then dependencies(CheckedListBox2.Items.IndexOf(newFixes(Item).hotfix)) = New Collection
                                If Not dependencies(CheckedListBox2.Items.IndexOf(newFixes(Item).hotfix)).Contains(CheckedListBox2.Items(e.Index)) Then dependencies(CheckedListBox2.Items.IndexOf(newFixes(Item).hotfix)).Add(CheckedListBox2.Items(e.Index), CheckedListBox2.Items(e.Index))
                            End If
                        End If
                    End If
                Next
            Case CheckState.Unchecked
                ' Unchecking a hotfix that others required also unchecks those others.
                If Not dependencies(e.Index) Is Nothing Then
                    Dim BoxText As String = "Folgende Hotfixes werden auch abgewählt:"
                    For Each Item As String In dependencies(e.Index)
                        BoxText &= vbNewLine & Item
                    Next

                    If dotest Then
                        If MsgBox(BoxText, MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then
                            ' Cancel keeps the item checked and leaves its dependants untouched.
                            e.NewValue = CheckState.Checked
                            Exit Sub
                        End If
                    End If
                    skipHotfixCheck = True
                    ' The item is unchecked before its dependants. When their nested handlers
                    ' reach this hotfix in the release step below, they find it already unchecked
                    ' and do not ask about it.
                    CheckedListBox2.SetItemChecked(e.Index, False)
                    For Each Item As String In dependencies(e.Index)
                        CheckedListBox2.SetItemChecked(CheckedListBox2.Items.IndexOf(Item), False)
                    Next
                    dependencies(e.Index) = Nothing
                End If
                ' Release step: this hotfix is removed from the dependency set of each hotfix it
                ' required. When a set becomes empty, nothing needs that hotfix any more, so with
                ' dotest on the user may uncheck it if it is still checked.
                With New INIFile(Application.StartupPath & "\Updatepack.ini")
                    Dim DependItems As INISection = .Section("Hotfix.Files")
                    For Each Item As String In DependItems.getValue(CheckedListBox2.Items(e.Index)).Split(New Char() {","c})
                        If Item.IndexOf(")") <> -1 Then
                            Item = Item.Substring(0, Item.IndexOf("("))
                            If newFixes.Contains(Item) Then
                                If newFixes(Item).hotfix <> CheckedListBox2.Items(e.Index) Then
                                    If Not dependencies(CheckedListBox2.Items.IndexOf(newFixes(Item).hotfix)) Is Nothing Then
                                        If dependencies(CheckedListBox2.Items.IndexOf(newFixes(Item).hotfix)).Contains(CheckedListBox2.Items(e.Index)) Then
                                            dependencies(CheckedListBox2.Items.IndexOf(newFixes(Item).hotfix)).Remove(CheckedListBox2.Items(e.Index))
                                            If dependencies(CheckedListBox2.Items.IndexOf(newFixes(Item).hotfix)).Count = 0 Then
                                                dependencies(CheckedListBox2.Items.IndexOf(newFixes(Item).hotfix)) = Nothing
                                                If dotest Then
                                                    If CheckedListBox2.GetItemChecked(CheckedListBox2.Items.IndexOf(newFixes(Item).hotfix)) Then
                                                        If MsgBox("Soll auch folgendes abgewählt werden?" & vbNewLine & newFixes(Item).hotfix, MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                                            CheckedListBox2.SetItemChecked(CheckedListBox2.Items.IndexOf(newFixes(Item).hotfix), False)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End With
        End Select
        Exit Sub
err:
        With New errorhandling(Err.GetException)
            .ShowDialog(Me)
        End With
        ' Resume Next carries on after the failing statement, so one bad entry shows the error
        ' dialog but does not stop the remaining work.
        Resume Next
    End Sub

    Private Sub CheckedListBox2_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckedListBox2.DoubleClick
        ' A double-click runs the same hit test as a single click.
        CheckedListBox2_Click(sender, e)
    End Sub

    Private Sub CheckedListBox3_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckedListBox3.SelectedIndexChanged
        On Error GoTo err
        Label11.Text = CheckedListBox3.CheckedItems.Count & " von " & CheckedListBox3.Items.Count
        ' With nothing selected, only the count is updated.
        If CheckedListBox3.SelectedIndex = -1 Then Exit Sub
        If File.Exists(Application.StartupPath & "\Updatepack.ini") Then
            Dim ini As INIFile = New INIFile(Application.StartupPath & "\Updatepack.ini")
            Dim BoxText, FileName, FileVersion As String
            BoxText = ini.Section("Descriptions").getValue(CheckedListBox3.SelectedItem)
            Label13.Text = BoxText
            Label14.Text = "Beschreibung des Updates " & CheckedListBox3.SelectedItem & ":"
            ListView2.Items.Clear()
            For Each Item As String In ini.Section("Hotfix.Files").getValue(CheckedListBox3.SelectedItem).Split(New Char() {","c})
                FileName = Item
                FileVersion = ""
                ' Versions are split off the end, so "a.dll(1.2.3)" becomes the name "a.dll" and
                ' the version "1.2.3", after the trailing ")" is removed.
                If FileName.EndsWith(")") Then
                    FileVersion = FileName.Substring(FileName.IndexOf("(") + 1)
                    FileVersion = FileVersion.Remove(FileVersion.Length - 1)
                    FileName = FileName.Substring(0, FileName.IndexOf("("))
                End If
                ' The columns are file name, version, and, when another hotfix in inst_newFixes
                ' claims the file, that hotfix and its version.
                With ListView2.Items.Add(FileName)
                    If FileVersion.Length > 0 Then
                        .SubItems.Add(FileVersion)

                        FileVersion = formatVersion(FileVersion)
                        If inst_newFixes.Contains(FileName) Then
                            If inst_newFixes(FileName).hotfix <> CheckedListBox3.SelectedItem Then
                                .SubItems.Add(inst_newFixes(FileName).hotfix)
                                .SubItems.Add(unformatVersion(inst_newFixes(FileName).version))

                            End If
                        End If
                    End If
                End With
            Next
            ini = Nothing
        End If
        Exit Sub
err:
        With New errorhandling(Err.GetException)
            .ShowDialog(Me)
        End With
        Resume Next
    End Sub

    ' The "n von m" counts under both lists.
    Private Sub showCheckedCounts()
        Label8.Text = CheckedListBox2.CheckedItems.Count & " von " & CheckedListBox2.Items.Count
        Label11.Text = CheckedListBox3.CheckedItems.Count & " von " & CheckedListBox3.Items.Count
    End Sub

    Private Sub CheckedListBox3_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckedListBox3.Click
        ' Finds the item under the cursor by testing item rectangles in screen coordinates,
        ' starting at the first visible item.
        For i As Integer = CheckedListBox3.TopIndex To CheckedListBox3.Items.Count - 1
            If CheckedListBox3.RectangleToScreen(CheckedListBox3.GetItemRectangle(i)).Contains(Control.MousePosition) Then
                ' A click more than 15 pixels from the list's left edge lands on the text rather
                ' than the check box. It sets the shared notChecked flag, which
                ' CheckedListBox2_ItemCheck tests to keep the current state.
                If CheckedListBox3.PointToClient(Control.MousePosition).X > 15 Then
                    notChecked = True
                    Exit Sub
                End If
            End If
        Next
        ' Clicks in the check box area or outside any item clear the flag, so toggling works
        ' normally.
        notChecked = False
    End Sub

End Class
