Imports System.IO
Imports System.text
Public Class welcome
	Private Sub SearchInfVer(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
		If search1.ShowDialog() = Windows.Forms.DialogResult.OK Then infandverpath.Text = search1.SelectedPath
	End Sub
	
	Private Sub SearchTarget(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
		If search1.ShowDialog() = Windows.Forms.DialogResult.OK Then target.Text = search1.SelectedPath
	End Sub
	
	Private Sub SearchRoot(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
		If search1.ShowDialog() = Windows.Forms.DialogResult.OK Then rootfolder.Text = search1.SelectedPath
	End Sub
	
	Private Sub StartButton(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
		Button2.Enabled = False
		' An error inside work() keeps this form, so its fields can be mended and Start pressed
		' again; after that, Resume Next goes on with the statement after the one that failed.
		Dim worked As Boolean = False
		On Error GoTo error_handler
		work()
		worked = True
		Me.Hide()
		edittext.Show()
		' Any argument text containing rollup-quiet selects quiet mode, with or without the slash;
		' End then stops the program here.
		If cmdline.Contains("/rollup-quiet") Or cmdline.Contains("rollup-quiet") Then
			edittext.Button4.PerformClick()
			End
		Else
			edittext.Opacity = 100
		End If

		' Outside quiet mode, the user is asked whether to create at once, and Yes clicks the same
		' edittext button.
		If MsgBox("Sofort erstellen?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
			edittext.Button4.PerformClick()
		End If
Exit Sub
error_handler:
		Dim er = New errorhandling(Err.GetException)

		er.ShowDialog(Me)
		er = Nothing
		' When work() itself failed, Start is enabled again and the handler leaves.
		If Not worked Then Button2.Enabled = True : Exit Sub
		Resume Next
	End Sub
	
	Private Sub welcome_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
		' Application.StartupPath and AppStartDir hold the same path once Load has run.
		If File.Exists(Application.StartupPath & "\tmp.txt") Then DelFileIfExist(AppStartDir & "\tmp.txt")
	End Sub

	Private Sub welcome_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' With no arguments, the array is empty and Join yields an empty string.
		Dim args(My.Application.CommandLineArgs.Count - 1) As String
		My.Application.CommandLineArgs.CopyTo(args, 0)
		cmdline = LCase(Join(args))
		If cmdline = Nothing Then cmdline = ""
		AppStartDir = Application.StartupPath
		Dim ordner As String = AppStartDir
		SP = 2
		NextSP = 3
		' The last seven characters of the startup path are cut off; this runs outside the Try, so
		' a shorter path throws.
		ordner = ordner.Remove(ordner.Length - 7, 7)
		Try
			' Val turns the third character of servicepack into SP, so "xx3" gives SP 3 and NextSP
			' 4. A non-digit character gives 0, and any exception falls back to 2.
			SP = LCase(Val((New INIFile(ordner & "\entries.ini"))("general").getValue("servicepack").Chars(2)))
		Catch ex As Exception
			SP = 2
		End Try
		NextSP = SP + 1
		If File.Exists(Application.StartupPath & "\rollupcreator.ini") Then
			RollupName.Text = (New INIFile(AppStartDir & "\rollupcreator.ini"))("data").getValue("name")
			version.Text = (New INIFile(AppStartDir & "\rollupcreator.ini"))("data").getValue("version")
			infandverpath.Text = AppStartDir & "\inf-ver-files"
			target.Text = AppStartDir
			rootfolder.Text = ordner
			If cmdline.Contains("/rollup-quiet") Or cmdline.Contains("rollup-quiet") Then Button2.PerformClick()
		Else
			target.Text = AppStartDir
		End If
	End Sub
	
	Private Sub work()
		Dim verLines As String
		Dim infdateien() As String
		Dim verdateien() As String
		Dim alleini As INIFile
		
		' Existing tmp.txt content is overwritten, not appended.
		Dim tmpWriter As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(AppStartDir & "\tmp.txt", False, System.Text.Encoding.Default)
        tmpWriter.WriteLine("[Data]")
        tmpWriter.WriteLine("version=" & version.Text)
        tmpWriter.WriteLine("name=" & RollupName.Text)
        tmpWriter.Close()
		tmpWriter = Nothing
		
		If File.Exists(AppStartDir & "\rollupcreator.ini") Then
            INIHelper.EditFiles(AppStartDir & "\tmp.txt", AppStartDir & "\rollupcreator.ini", "data", "data", INIHelper.tmode.replacesection, False, False, Nothing)
        Else
            ' Without an existing ini, the temp file itself becomes rollupcreator.ini, so no
            ' tmp.txt is left.
            My.Computer.FileSystem.RenameFile(AppStartDir & "\tmp.txt", "rollupcreator.ini")
        End If
		
		If File.Exists(AppStartDir & "\tmp.txt") Then DelFileIfExist(AppStartDir & "\tmp.txt")
		' Deleting and recreating the folder keeps section files from earlier runs out of the
		' output.
		If Directory.Exists(AppStartDir & "\sections") Then DelDirIfExist(AppStartDir & "\sections")
		If Not Directory.Exists(AppStartDir & "\sections") Then Directory.CreateDirectory(AppStartDir & "\sections")

		' Only the top level is searched, and both letter cases are matched; an empty result makes
		' an empty array.
		Dim verList As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(infandverpath.Text, FileIO.SearchOption.SearchTopLevelOnly, "*.VER", "*.ver")
		ReDim verdateien(verList.Count - 1)
		verList.CopyTo(verdateien, 0)
		verList = Nothing
		Dim infList As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(infandverpath.Text, FileIO.SearchOption.SearchTopLevelOnly, "*.INF", "*.inf")
		ReDim infdateien(infList.Count - 1)
		infList.CopyTo(infdateien, 0)
		infList = Nothing
		
		alleini = New INIFile
		
		Dim datei As String
		For Each datei In infdateien
			' Sections of all .inf files are gathered into alleini through its + operator, in the
			' order GetFiles returned them.
			alleini += New INIFile(datei)
		Next

        For Nr As Integer = 0 To alleini.Count - 1
            ' Two sections with the same Name write the same file, so the later one wins.
            File.WriteAllText(AppStartDir & "\sections\" & alleini(Nr).Name & ".txt", alleini(Nr).getText(), System.Text.Encoding.Default)

        Next
		
		verLines = ""
		For Each datei In verdateien
			Using reader As System.IO.StreamReader = My.Computer.FileSystem.OpenTextFileReader(datei, System.Text.Encoding.Default)
			Dim line As String
			' The first line of each .ver file is skipped.
			reader.ReadLine()
			While reader.EndOfStream <> True
				line = LCase(reader.ReadLine())
				' With SP 2, only lines starting with "sp2qfe\" are checked.
				If line.StartsWith("sp" & SP & "qfe\") Then
					' The part before the first "=" is a path below rootfolder.
					Dim dateiname = Split(line, "=")(0)


					' Lines already collected from earlier .ver files are skipped, as are files
					' missing under rootfolder.
					If Not verLines.Contains(line) And File.Exists(rootfolder.Text & "\" & dateiname) Then
                        Dim st As String = LCase(GetMD5(rootfolder.Text & "\" & dateiname))
						' The checksum must be the 32 characters right after "="; the computed
						' hash is lowercased because the line already is. A line without "=" or
						' with a shorter checksum does not match.
						If st = Mid(line, line.IndexOf("=") + 2, 32) Then
							verLines &= line & ControlChars.CrLf
						End If
					End If
				End If
			End While
			reader.Close()
			End Using
		Next
		' The file is written even when no line matched.
		File.WriteAllText(AppStartDir & "\sections\update-ver.txt", verLines)
	End Sub
End Class
