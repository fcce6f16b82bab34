Imports System.IO
''' <summary>
''' Edits the text files in the sections folder and builds rollup.inf and rollup.ver from them.
''' </summary>
Public Class edittext
	' The section file whose text TextBox1 shows; "" before the first choice.
	Private shownFile As String = ""

	Private Sub edittext_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Me.Icon = welcome.Icon
		For Each sectionFile As String In SectionFiles()
			ListBox1.Items.Add(Path.GetFileName(sectionFile))
		Next
	End Sub

	' The section files in name order.
	Private Function SectionFiles() As String()
		Dim files() As String = Directory.GetFiles(AppStartDir & "\sections", "*.txt")
		' Directory.GetFiles gives no set order, so sorting keeps the list and the sections in a
		' stable order.
		Array.Sort(files)
		Return files
	End Function

	Private Sub SaveShown()
		' Nothing is written before the first choice, so no file is overwritten then.
		If shownFile <> "" Then File.WriteAllText(shownFile, TextBox1.Text, System.Text.Encoding.Default)
	End Sub

	Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
		SaveShown()
		' The list shows names only, so the folder is added back. The previous file was already
		' saved under its own name.
		shownFile = AppStartDir & "\sections\" & ListBox1.SelectedItem
		TextBox1.Text = File.ReadAllText(shownFile, System.Text.Encoding.Default)
	End Sub

	Private Sub Build(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
		SaveShown()
		Dim rollup As New INIFile
		For Each sectionFile As String In SectionFiles()
			' update-ver.txt is left out here because it becomes rollup.ver instead.
			If LCase(Path.GetFileName(sectionFile)) <> "update-ver.txt" Then
				' setText splits on CR only, so every line ending becomes CR first, and TrimEnd
				' drops trailing empty lines.
				rollup(Path.GetFileNameWithoutExtension(sectionFile)).setText(File.ReadAllText(sectionFile, System.Text.Encoding.Default).Replace(vbCrLf, vbCr).Replace(vbLf, vbCr).TrimEnd(vbCr))
			End If
		Next
		rollup.writeToFile(welcome.target.Text & "\rollup.inf")
		File.WriteAllText(welcome.target.Text & "\rollup.ver", "[SourceFileInfo]" & vbCrLf & File.ReadAllText(AppStartDir & "\sections\update-ver.txt"), System.Text.Encoding.Default)
		INIHelper.EditFiles(AppStartDir & "\rollupcreator.ini", welcome.target.Text & "\rollup.inf", "data", "", INIHelper.tmode.replaceplaceholders)
	End Sub

	Private Sub edittext_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
		' The start window is only hidden; closing it runs its cleanup and ends the program.
		welcome.Close()
	End Sub
End Class
