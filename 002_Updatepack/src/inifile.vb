' Reads INI-style text into an ordered table of sections and applies edits from one such file to
' another. EditFiles loads the source file and then the target, or in the execute mode each file
' named by a source line. It changes sections through the INIFile indexers and operators and
' writes the result back over the file it read. INIFile keys sections by lowercased name and
' treats the dictionary's key order as the section order. Delete and positioned Add rebuild the
' dictionary to keep that order. Reading a missing section through the indexer creates it, so only
' Contains tests for a section without adding one.
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports System.Text
Imports Microsoft.VisualBasic

Public Module INIHelper
	Public Enum tmode As Integer
		replaceplaceholders
		combinesections
		replacesection
		deletevalues
		executesection
	End Enum
	Public Sub EditFiles(ByVal filefrom As String, ByVal fileto As String, ByVal sectionfrom As String, ByVal sectionto As String, ByVal mode As tmode, Optional ByVal sort As Boolean = false, Optional ByVal removecomments As Boolean = false)
		' The read-only flag is cleared before writing so writeToFile can overwrite the target.
		' This runs outside the Try, so a missing fileto throws to the caller instead of showing a
		' message box.
		IO.File.SetAttributes(fileto, IO.File.GetAttributes(fileto) and not FileAttributes.ReadOnly)
		Dim comments() As Char
		' An empty array leaves every line in place, because the comment loop in readFromFile then
		' never matches.
		if removecomments Then comments = new char(){";"c, "#"c, "'"c} Else comments = new char(){}
		try
			dim filein,fileout as INIFile
			filein = new INIFile(filefrom, nothing, comments)
			fileout = new INIFile
			
			select case mode
				case tmode.replaceplaceholders
					fileout.readFromFile(fileto, nothing, comments)
					' An empty section name means every section on that side, which gives four
					' combinations below.
					If sectionfrom.Length > 0 Then
						If sectionto.Length > 0 Then
							' Nothing happens unless the target already has the section, because
							' the indexer getter would otherwise create it.
							If fileout.Contains(sectionto) Then
								If filein.Contains(sectionfrom) Then
									fileout(sectionto).ReplacePlaceholders(filein(sectionfrom))
								End If
								If sort Then
									fileout(sectionto).Sort()
								End If
							End If
						Else
							' Reading filein(sectionfrom) creates an empty source section if it is
							' missing, so the loop still runs.
							For j2 As Integer = 0 To fileout.Count - 1
								fileout(j2).ReplacePlaceholders(filein(sectionfrom))
								If sort Then
									fileout(j2).Sort()
								End If
							Next
						End If
					Else
						If sectionto.Length > 0 Then
							For j2 As Integer = 0 To filein.Count - 1
								If fileout.Contains(sectionto) Then
									fileout(sectionto).ReplacePlaceholders(filein(j2))
									If sort Then
										fileout(sectionto).Sort()
									End If
								End If
							Next
						Else
							' Every source section is applied to every target section, and the
							' target is sorted after each pass.
							For j1 As Integer = 0 To filein.Count - 1
								For j2 As Integer = 0 To fileout.Count - 1
									fileout(j2).ReplacePlaceholders(filein(j1))
									If sort Then
										fileout(j2).Sort()
									End If
								Next
							Next
						End If
					End If
					fileout.writeToFile()
				Case tmode.combinesections
					fileout.readFromFile(fileto, nothing, comments)
					' The getter creates sectionto when it is absent, so combining into a new
					' section name yields a new section. The setter then stores a copy of the sum.
					fileout(sectionto)+=filein(sectionfrom)
					If sort Then
						fileout(sectionto).Sort()
					End If
					fileout.writeToFile()
				Case tmode.replacesection
					fileout.readFromFile(fileto, nothing, comments)
					' The setter keeps the stored name's casing when the section already exists.
					' Otherwise it uses sectionto as given.
					fileout(sectionto)=filein(sectionfrom)
					If sort Then
						fileout(sectionto).Sort()
					End If
					fileout.writeToFile()
				Case tmode.deletevalues
					fileout.readFromFile(fileto, nothing, comments)
					' The four combinations choose the operator overload: file minus file, section
					' minus file, file minus section, or section minus section.
					If sectionfrom = "" Then
						If sectionto = "" Then
							fileout -= filein
							If sort Then fileout.SortAll
						Else
							fileout(sectionto)-=filein
							If sort Then
								fileout(sectionto).Sort()
							End If
						End If
					Else
						If sectionto = "" Then
							fileout -= filein(sectionfrom)
							If sort Then fileout.SortAll
						Else
							fileout(sectionto)-=filein(sectionfrom)
							If sort Then
								fileout(sectionto).Sort()
							End If
						End If
					End If
					fileout.writeToFile()
				Case tmode.executesection
					dim splitline() as String
					' Each source line has the form "file,targetsection,sourcesection", and the
					' file part is appended to fileto as a prefix. For example, with fileto
					' "C:\x\", the line "a.ini,Main,Extra" adds section Extra to Main in
					' C:\x\a.ini. A line with fewer than three fields throws, which ends the loop
					' at the message box.
					For j As Integer = 0 To filein(sectionfrom).Count - 1
						splitline = filein(sectionfrom)(j).Split(",")
						' A line whose file does not exist is skipped, so no other file gets its
						' sections.
						If File.Exists(FileTo & splitline.GetValue(0)) Then
							fileout.readFromFile(FileTo & splitline.GetValue(0),nothing,comments)
						Else
							Continue For
						End If
						' Both branches leave the source lines added to the target section, which
						' is created if needed.
						If fileout.Contains(splitline.GetValue(1)) Then
							fileout(splitline.GetValue(1)).add(filein(splitline.GetValue(2)))
						Else
							fileout.Add(splitline.GetValue(1),filein(splitline.GetValue(2)))
						End If
						
						If sort Then
							fileout(splitline.GetValue(1)).Sort
						End If
						
						' Each line writes its file at once. A later line that names the same file
						' re-reads it, so the changes accumulate.
						fileout.writeToFile()
						
						splitline = nothing
					Next
				Case Else
					' An unknown mode returns without writing anything.
					Return
			End Select
		Catch ex As Exception
			' Errors are shown and not rethrown, so files already written by earlier steps stay
			' changed.
			MsgBox(ex.Message)
		End Try
	End Sub
End Module

Public Class INIFile
	Public Filename As String
	''' <summary>
	''' Keys are lowercased names, while each INISection keeps its original casing for output.
	''' Lookups are therefore case-insensitive.
	''' </summary>
	Private mDictionary As New Generic.Dictionary(Of String, INISection)
	Public Sub New()
		
	End Sub
	Public Sub New(ByVal sfilename As String, Optional ByVal encoding As Encoding = nothing, Optional ByVal removecomments() As Char = nothing)
		Filename = sfilename
		readFromFile(encoding, removecomments)
	End Sub
	''' <summary>
	''' The result takes x's sections as copies, then merges each section of y into the section of
	''' the same name, creating it if needed. Filename comes from x.
	''' </summary>
	Public Shared Operator +(ByVal x As INIFile, ByVal y As INIFile) As INIFile
		Dim sectionfile As New INIFile
		sectionfile.Filename=x.Filename
		'IMPORTANT values out of y///
		For z As Integer = 0 To x.Count-1
			sectionfile(x(z).Name) = x(z)
		Next
		For z As Integer = 0 To y.Count-1
			sectionfile.Add(y(z))
		Next
		Return sectionfile
	End Operator
	''' <summary>
	''' Each of x's sections is copied and then reduced by the whole of y through the
	''' section-minus-file operator.
	''' </summary>
	Public Shared Operator -(ByVal x As INIFile, ByVal y As INIFile) As INIFile
		Dim sectionfile As New INIFile
		sectionfile.Filename=x.Filename
		'IMPORTANT values out of y///
		For z As Integer = 0 To x.Count-1
			sectionfile(x(z).Name) = x(z)
			sectionfile(x(z).Name) -= y
		Next
		Return sectionfile
	End Operator
	''' <summary>
	''' Each copied section of x has Remove applied with y.
	''' </summary>
	Public Shared Operator -(ByVal x As INIFile, ByVal y As INISection) As INIFile
		Dim sectionfile As New INIFile
		sectionfile.Filename=x.Filename
		'IMPORTANT values out of y///
		For z As Integer = 0 To x.Count-1
			sectionfile(x(z).Name) = x(z)
			sectionfile(x(z).Name).Remove(y)
		Next
		Return sectionfile
	End Operator
	''' <summary>
	''' Parsing trims each line and drops blank lines and lines that start with one of the comment
	''' characters. Lines before the first header are dropped as well. Comments later in a line are
	''' kept.
	''' </summary>
	Public Sub readFromFile(Optional ByVal encoding As Encoding = nothing, Optional ByVal removecomments() As Char = nothing)
		Dim currentsection, line As String
		Dim index As Integer
		currentsection = ""
		If encoding is nothing Then encoding = System.Text.Encoding.Default
		' The table is cleared before the file is opened, so a failed open leaves the object
		' empty.
		mDictionary.Clear()
		Dim inputfile As StreamReader = My.Computer.FileSystem.OpenTextFileReader(Filename, encoding)
		While Not inputfile.EndOfStream
			line = inputfile.ReadLine.Trim
			If removecomments IsNot Nothing
				For Each comment As char In removecomments
					If line.StartsWith(comment) Then
						line=""
						Exit For
					End If
				Next
			End If
			If line.Length > 0 Then
				If line.StartsWith("[") Then
					'this is a section
					index = line.IndexOf("]")
					'if index = -1 then ignore the missing bracket ;)
					If index = -1 Then index = line.Length
					' The name is the text between "[" and the first "]", or the rest of the line
					' when there is no "]". For example, "[Main] x" and "[Main" both give "Main".
					currentsection = line.Substring(1, index - 1)
					' A repeated header merges into the first section and keeps the first header's
					' casing.
					If Not mDictionary.ContainsKey(LCase(currentsection)) Then
						mDictionary.Add(LCase(currentsection), new INISection(currentsection))
					End If
				Else
					' After an empty header such as "[]", currentsection is "", so the lines that
					' follow are dropped.
					If currentsection.Length > 0 Then
						mDictionary(LCase(currentsection)).Add(line)
					End If
				End If
			End If
		End While
		inputfile.Close()
		inputfile = nothing
	End Sub
	Public Sub readFromFile(ByVal sfilename As String, Optional ByVal encoding As Encoding = nothing, Optional ByVal removecomments() As Char = nothing)
		Filename = sfilename
		readFromFile(encoding, removecomments)
	End Sub
	Public Sub writeToFile(Optional ByVal encoding As Encoding = nothing)
		if encoding is nothing Then encoding = System.Text.Encoding.Default
		Dim elementkey As String
		' The file is overwritten rather than appended to. Comments and blank lines removed while
		' reading are not restored.
		Dim outputfile As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(Filename, False, encoding)
		For Each elementkey In mDictionary.Keys
			outputfile.WriteLine("[" & mDictionary(elementkey).Name & "]")
			outputfile.WriteLine(mDictionary(elementkey).getText)
			'Delimiter
			outputfile.WriteLine()
		Next
		outputfile.Close()
		outputfile = nothing
	End Sub
	Public Sub writeToFile(ByVal sfilename As String, Optional ByVal encoding As Encoding = nothing)
		Filename = sfilename
		writeToFile(encoding)
	End Sub
	''' <summary>
	''' The property has no declared type, so it returns Object.
	''' </summary>
	Public ReadOnly Property Count
		Get
			Return mDictionary.Count
		End Get
	End Property
	Default Public Property Section(ByVal sectionname As String) As INISection
		Get
			' The getter adds a missing section, so even a read can change the file's contents.
			If Not mDictionary.ContainsKey(LCase(sectionname)) Then
				Add(sectionname)
			End If
			Return mDictionary(LCase(sectionname))
		End Get
		Set(value As INISection)
			' A copy is stored, so later changes to value do not reach this file.
			Dim section As INISection = value.Copy
			If mDictionary.ContainsKey(LCase(sectionname)) Then
				section.Name = mDictionary(LCase(sectionname)).Name
				mDictionary(LCase(sectionname)) = section
			Else
				section.Name = sectionname
				mDictionary.Add(LCase(sectionname),section)
			End If
		End Set
	End Property
	Default Public Property Section(ByVal index as Integer) As INISection
		Get
			' An out-of-range index maps to the name "", so the getter then creates or returns a
			' section named "".
			Return Section(getNameOf(index))
		End Get
		Set(value As INISection)
			Section(getNameOf(index)) = value
		End Set
	End Property
	Public Function Contains(ByVal sectionname As String) As Boolean
		Return mDictionary.ContainsKey(LCase(sectionname))
	End Function
	Public Function getIndexOf(ByVal sectionname As String) As Integer
		Dim keys(0 To mDictionary.Keys.Count - 1) As String
		mDictionary.Keys.copyto(keys, 0)
		' Returns -1 when the name is absent. The name is lowercased to match the keys.
		Return array.IndexOf(of String)(keys, LCase(sectionname))
	End Function
	Public Function getNameOf(ByVal index As Integer) As String
		If index < 0 orelse index >= mDictionary.Count Then
			Return ""
		Else
			Dim keys(0 To mDictionary.Keys.Count - 1) As String
			mDictionary.Keys.copyto(keys, 0)
			Return keys(index)
		End If
	End Function
	Public Overloads Sub Add(ByVal sectionname As String)
		'Add an empty section
		If Not mDictionary.ContainsKey(LCase(sectionname)) Then
			mDictionary.Add(LCase(sectionname), new INISection(sectionname))
		End If
	End Sub
	Public Overloads Sub Add ( ByVal values As INISection)
		'Add values to a (existing) section
		Add(values.Name, values)
	End Sub
	Public Overloads Sub Add ( ByVal sectionname As String, ByVal values As INISection)
		'Add values to a (existing) section
		Section(sectionname).Add(values)
	End Sub
	Public Overloads Sub Add ( ByVal sectionname As String, ByVal values As INISection, ByVal aftersectionname as String)
		'add a section after a specified section
		dim insection As INISection
		dim pos as integer
		' The getter creates the section when absent. It is then removed and later reinserted with
		' values merged in, after aftersectionname or at the end.
		insection = Section(sectionname)
		Delete(sectionname)
		insection.Add(values)
		' Trace for sections a,b,c with Add("a",v,"b"): deleting a leaves b,c, pos is 0, and the
		' insert at 1 gives b,a,c. For "c", pos is 1, and index 2 equals Count, so the section is
		' appended.
		pos = getIndexOf(aftersectionname)
		If pos < 0 Then
			Add(insection)
		Else
			Add(pos + 1, insection)
		End If
	End Sub
	Public Overloads Sub Add ( ByVal values As INISection, ByVal aftersectionname As String)
		'add a section after a specified section
		'to prevent the last sections from beeing moved after, please use ("until"-String or ""- String)
		Add(values.Name, values, aftersectionname)
	End Sub
	Public Overloads Sub Add ( ByVal values As INISection, ByVal aftersection As INISection)
		'add a section after a specified section
		'to prevent the last sections from beeing moved after, please use nothing
		Add(values, If(aftersection Is Nothing, "", aftersection.Name))
	End Sub
	Public Overloads Sub Add ( ByVal sectionname As String, ByVal index As Integer, ByVal values As INISection)
		Dim reordered As New Generic.Dictionary(Of String, INISection)
		Dim nextsection As Integer = 0
		Dim insection As INISection
		insection = Section(sectionname)
		Delete(sectionname)
		insection.Add(values)
		' An index equal to Count is also treated as out of range and appended, which is the same
		' final position.
		If index < 0 OrElse index >= mDictionary.Count Then
			'index out of bounds, just add it to the end
			Add(insection)
		Else
			' A new dictionary is built in key order, with the section inserted when the running
			' position reaches index. It then replaces the old dictionary.
			For Each el As String In mDictionary.Keys
				If nextsection = index Then
					reordered.Add(LCase(sectionname), insection)
					' This extra step keeps nextsection in line with the inserted key.
					nextsection += 1
				End If
				reordered.Add(el, mDictionary(el))
				nextsection += 1
			Next
			mDictionary = reordered
		End If
	End Sub
	Public Sub SortAll
		For Each section As INISection In mDictionary.Values
			section.Sort()
		Next
	End Sub
	Public Overloads Sub Add (ByVal index As Integer, ByVal values As INISection)
		Add(values.Name, index, values)
	End Sub
	Public Sub Delete(ByVal sectionname As String)
		sectionname = LCase(sectionname)
		If mDictionary.ContainsKey(sectionname) Then
			mDictionary.Remove(sectionname)
			' A new dictionary has no freed slot, so a section added next goes to the end.
			mDictionary = New Generic.Dictionary(Of String, INISection)(mDictionary)
		End If
	End Sub
	
	Public Sub Delete(ByVal index As Integer)
		' An out-of-range index resolves to "", which deletes a section named "" if one exists.
		Delete(getNameOf(index))
	End Sub
	Public Sub Delete(ByVal section As INISection)
		Delete(section.Name)
	End Sub
	''' <summary>
	''' Parses a resource string by the same rules as readFromFile. Filename is not changed, so a
	''' later writeToFile uses the previous path.
	''' </summary>
	Public Sub readFromResource(ByVal filename As String, Optional ByVal removecomments() As Char = nothing)
		Dim currentsection, line As String
		Dim index As Integer
		currentsection = ""
		mDictionary.Clear()
		Dim inputfile As New StringReader(My.Resources.ResourceManager.GetString(filename))
		Do
			line = inputfile.ReadLine
			' StringReader returns Nothing at the end of the text, which ends the loop.
			If line Is Nothing Then Exit Do
			line = line.Trim
			If removecomments IsNot Nothing
				For Each comment As char In removecomments
					If line.StartsWith(comment) Then
						line=""
						Exit For
					End If
				Next
			End If
			If line.Length > 0 Then
				If line.StartsWith("[") Then
					'this is a section
					index = line.IndexOf("]")
					'if index = -1 then ignore the missing bracket ;)
					If index = -1 Then index = line.Length
					currentsection = line.Substring(1, index - 1)
					If Not mDictionary.ContainsKey(LCase(currentsection)) Then
						mDictionary.Add(LCase(currentsection), new INISection(currentsection))
					End If
				Else
					If currentsection.Length > 0 Then
						mDictionary(LCase(currentsection)).Add(line)
					End If
				End If
			End If
		Loop
		inputfile.Close()
		inputfile = Nothing
	End Sub
End Class
