' Loads INI-style text into an ordered, case-insensitive set of sections, edits it, and writes it
' back, with a helper that applies one file's sections to another. INIFile keeps its sections in a
' dictionary keyed by the lower-cased section name, while each section keeps its own display name.
' readFromFile or readFromResource fill that dictionary, the Section properties and the Add/Delete
' overloads change it, and writeToFile writes it out in dictionary order. Filename links reading
' and writing, and the + and - operators copy it from the left operand, so a result still saves to
' the left file. EditFiles reads a source file and a target, applies one tmode operation through
' these members, and then overwrites each target it changed.
Option Explicit On
Option Strict Off
Option Infer On

Imports Microsoft.VisualBasic.FileIO.FileSystem

Public Class INIFile
    ''' <summary>
    ''' Path used by the parameterless readFromFile and writeToFile; the overloads that take a name
    ''' set it first.
    ''' </summary>
    Public Filename As String
    ''' <summary>
    ''' Keys are lower-cased section names, so "Main" and "MAIN" are one section, and the INISection
    ''' value keeps the header's casing for output. The enumeration order of this dictionary is the
    ''' file order used by getIndexOf, getNameOf and writeToFile.
    ''' </summary>
    Private mDictionary As New Dictionary(Of String, INISection)

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Reads the file immediately, so a missing file or read error surfaces from the constructor.
    ''' </summary>
    Public Sub New(ByVal sfilename As String, Optional ByVal encoding As System.Text.Encoding = Nothing, Optional ByVal removecomments As Char() = Nothing)
        Filename = sfilename
        readFromFile(encoding, removecomments)
    End Sub
    ''' <summary>
    ''' Builds a new file with x's Filename: each section of x is stored as a Copy through the
    ''' Section setter, then each section of y is passed to Add on the section with the same name,
    ''' which is created at the end when x has none.
    ''' </summary>
    Public Shared Operator +(ByVal x As INIFile, ByVal y As INIFile) As INIFile
        Dim i As Integer
        Dim sectionfile As New INIFile()
        sectionfile.Filename = x.Filename
        For i = 0 To x.Count - 1
            sectionfile.Section(x.Section(i).Name) = x.Section(i)
        Next
        For i = 0 To y.Count - 1
            sectionfile.Add(y.Section(i))
        Next
        Return sectionfile
    End Operator
    ''' <summary>
    ''' Copies each section of x, then replaces it with the result of subtracting the whole file y
    ''' from it through the section-minus-file operator; sections that only y has are not added.
    ''' </summary>
    Public Shared Operator -(ByVal x As INIFile, ByVal y As INIFile) As INIFile
        Dim i As Integer
        Dim sectionfile As New INIFile()
        sectionfile.Filename = x.Filename
        For i = 0 To x.Count - 1
            sectionfile.Section(x.Section(i).Name) = x.Section(i)
            sectionfile.Section(x.Section(i).Name) -= y
        Next
        Return sectionfile
    End Operator
    ''' <summary>
    ''' Uses the same copy-then-trim pattern, but calls Remove with the single section y on every
    ''' copied section.
    ''' </summary>
    Public Shared Operator -(ByVal x As INIFile, ByVal y As INISection) As INIFile
        Dim i As Integer
        Dim sectionfile As New INIFile()
        sectionfile.Filename = x.Filename
        For i = 0 To x.Count - 1
            sectionfile.Section(x.Section(i).Name) = x.Section(i)
            sectionfile.Section(x.Section(i).Name).Remove(y)
        Next
        Return sectionfile
    End Operator
    ''' <summary>
    ''' Clears the current sections, then parses line by line: each line is trimmed, and a line
    ''' starting with any character in removecomments becomes empty and is skipped. A line starting
    ''' with "[" opens a section, and any other line is added to the current section. Lines before
    ''' the first header are dropped.
    ''' </summary>
    Public Sub readFromFile(Optional ByVal encoding As System.Text.Encoding = Nothing, Optional ByVal removecomments As Char() = Nothing)
        Dim right As Integer
        Dim line As String
        Dim c As Char
        Dim cursectionname As String = ""
        Dim INIReader As IO.StreamReader
        If encoding Is Nothing Then
            encoding = System.Text.Encoding.Default
        End If
        mDictionary.Clear()
        INIReader = My.Computer.FileSystem.OpenTextFileReader(Filename, encoding)
        While Not INIReader.EndOfStream
            line = INIReader.ReadLine.Trim
            If Not removecomments Is Nothing Then
                For Each c In removecomments
                    If line.StartsWith(CStr(c)) Then
                        line = ""
                        Exit For
                    End If
                Next
            End If
            If line.Length > 0 Then
                If line.StartsWith("[") Then
                    right = line.IndexOf("]")
                    ' A header without "]" takes the rest of the line, so "[Main]" and "[Main"
                    ' both give Main, and text after "]" is ignored. "[]" gives an empty name,
                    ' which is stored as a section but, because of the Length check below,
                    ' receives no lines.
                    If right = -1 Then right = line.Length
                    cursectionname = line.Substring(1, right - 1)
                    ' A repeated header, in any casing, reopens the first section of that name, so
                    ' its later lines are added there.
                    If Not mDictionary.ContainsKey(LCase(cursectionname)) Then
                        mDictionary.Add(LCase(cursectionname), New INISection(cursectionname))
                    End If
                Else
                    If cursectionname.Length > 0 Then
                        mDictionary.Item(LCase(cursectionname)).Add(line)
                    End If
                End If
            End If
        End While
        INIReader.Close()
        INIReader = Nothing
    End Sub
    Public Sub readFromFile(ByVal sfilename As String, Optional ByVal encoding As System.Text.Encoding = Nothing, Optional ByVal removecomments As Char() = Nothing)
        Filename = sfilename
        readFromFile(encoding, removecomments)
    End Sub
    ''' <summary>
    ''' Overwrites the file named by Filename (append is False). In dictionary order, each section
    ''' is written as its bracketed stored name, then the text from getText, then a blank line.
    ''' </summary>
    Public Sub writeToFile(Optional ByVal encoding As System.Text.Encoding = Nothing)
        Dim tsection As String
        Dim INIWriter As IO.StreamWriter
        If encoding Is Nothing Then
            encoding = System.Text.Encoding.Default
        End If
        INIWriter = My.Computer.FileSystem.OpenTextFileWriter(Filename, False, encoding)
        For Each tsection In mDictionary.Keys
            INIWriter.WriteLine("[" & mDictionary.Item(tsection).Name & "]")
            INIWriter.WriteLine(mDictionary.Item(tsection).getText)
            INIWriter.WriteLine()
        Next tsection
        INIWriter.Close()
        INIWriter = Nothing
    End Sub
    Public Sub writeToFile(ByVal sfilename As String, Optional ByVal encoding As System.Text.Encoding = Nothing)
        Filename = sfilename
        writeToFile(encoding)
    End Sub
    ''' <summary>
    ''' Declared without a type, so under Option Strict Off it returns Object; callers use it as an
    ''' Integer loop bound.
    ''' </summary>
    Public ReadOnly Property Count
        Get
            Return mDictionary.Count
        End Get
    End Property
    Default Public Property Section(ByVal sectionname As String) As INISection
        Get
            ' Reading a missing name creates and stores an empty section, so a lookup alone
            ' changes the contents and the order; Contains tests for a name without that side
            ' effect.
            If Not mDictionary.ContainsKey(LCase(sectionname)) Then Add(sectionname)
            Return mDictionary.Item(LCase(sectionname))
        End Get
        Set(ByVal value As INISection)
            Dim section As INISection
            ' The stored value is a Copy, so later changes to the passed section do not reach this
            ' file. An existing section keeps its original header casing, and only its contents
            ' are replaced.
            section = value.Copy
            If mDictionary.ContainsKey(LCase(sectionname)) Then
                section.Name = mDictionary.Item(LCase(sectionname)).Name
                mDictionary.Item(LCase(sectionname)) = section
            Else
                section.Name = sectionname
                mDictionary.Add(LCase(sectionname), section)
            End If
        End Set
    End Property
    Default Public Property Section(ByVal index As Integer) As INISection
        Get
            ' getNameOf returns "" for an index outside 0 to Count-1, so an out-of-range read
            ' creates a section with an empty name.
            Return Section(getNameOf(index))
        End Get
        Set(ByVal value As INISection)
            Section(getNameOf(index)) = value
        End Set
    End Property
    Public Function Contains(ByVal sectionname As String) As Boolean
        Return mDictionary.ContainsKey(LCase(sectionname))
    End Function
    ''' <summary>
    ''' Positions follow dictionary enumeration order, and the result is -1 when the name is absent.
    ''' An empty file gives a zero-length array, so the lookup still works.
    ''' </summary>
    Public Function getIndexOf(ByVal sectionname As String) As Integer
        Dim sectionnames(mDictionary.Keys.Count - 1) As String
        mDictionary.Keys.CopyTo(sectionnames, 0)
        Return Array.IndexOf(Of String)(sectionnames, LCase(sectionname))
    End Function
    ''' <summary>
    ''' Returns the lower-cased key, not the section's stored Name.
    ''' </summary>
    Public Function getNameOf(ByVal index As Integer) As String
        If index >= 0 AndAlso index < mDictionary.Count Then
            Dim sectionnames(mDictionary.Keys.Count - 1) As String
            mDictionary.Keys.CopyTo(sectionnames, 0)
            Return sectionnames(index)
        Else
            Return ""
        End If
    End Function
    Public Sub Add(ByVal sectionname As String)
        If Not mDictionary.ContainsKey(LCase(sectionname)) Then
            mDictionary.Add(LCase(sectionname), New INISection(sectionname))
        End If
    End Sub
    ''' <summary>
    ''' Passes values to Add on the section named values.Name, creating that section at the end when
    ''' it is absent.
    ''' </summary>
    Public Sub Add(ByVal values As INISection)
        Add(values.Name, values)
    End Sub
    Public Sub Add(ByVal sectionname As String, ByVal values As INISection)
        Section(sectionname).Add(values)
    End Sub
    ''' <summary>
    ''' Moves the named section (creating it if absent) so that it follows aftersectionname, after
    ''' adding values to it. The position is looked up after the Delete, so it counts the sections
    ''' without the moved one. With a,b,c, moving c after a gives i=0, an insert at 1, and a,c,b;
    ''' moving a after c gives i=1, index 2 equals Count, so a is appended and the result is b,c,a.
    ''' A missing aftersectionname appends at the end.
    ''' </summary>
    Public Sub Add(ByVal sectionname As String, ByVal values As INISection, ByVal aftersectionname As String)
        Dim i As Integer
        Dim insection As INISection
        insection = Section(sectionname)
        Delete(sectionname)
        insection.Add(values)
        i = getIndexOf(aftersectionname)
        If i < 0 Then
            Add(insection)
        Else
            Add(i + 1, insection)
        End If
    End Sub
    Public Sub Add(ByVal values As INISection, ByVal aftersectionname As String)
        Add(values.Name, values, aftersectionname)
    End Sub
    Public Sub Add(ByVal values As INISection, ByVal aftersection As INISection)
        ' A Nothing aftersection becomes the empty name, which getIndexOf misses unless an
        ' empty-named section exists, so the section goes to the end.
        Add(values, If(aftersection Is Nothing, "", aftersection.Name))
    End Sub
    ''' <summary>
    ''' Rebuilds the dictionary with the section inserted before the entry now at index. nextsection
    ''' counts positions in the new dictionary, so the insert happens once: for a,b,c and index 1
    ''' the result is a,X,b,c. An index below 0 or at least Count appends instead.
    ''' </summary>
    Public Sub Add(ByVal sectionname As String, ByVal index As Integer, ByVal values As INISection)
        Dim reordered As New Dictionary(Of String, INISection)
        Dim nextsection As Integer = 0
        Dim insection As INISection
        ' When reached from the move overload, this getter recreates the section just deleted
        ' there as an empty one, and the Add below passes the moved section into it.
        insection = Section(sectionname)
        Delete(sectionname)
        insection.Add(values)
        If index < 0 OrElse index >= mDictionary.Count Then
            Add(insection)
        Else
            For Each currentsection As String In mDictionary.Keys
                If nextsection = index Then
                    ' The key is lower-cased to match every other lookup.
                    reordered.Add(LCase(sectionname), insection)
                    nextsection += 1
                End If
                reordered.Add(currentsection, mDictionary(currentsection))
                nextsection += 1
            Next
            mDictionary = reordered
        End If
    End Sub
    Public Sub SortAll()
        Dim currentsection As INISection
        For Each currentsection In mDictionary.Values
            currentsection.Sort()
        Next
    End Sub
    Public Sub Add(ByVal index As Integer, ByVal values As INISection)
        Add(values.Name, index, values)
    End Sub
    ''' <summary>
    ''' Matching ignores case, and a missing name is ignored.
    ''' </summary>
    Public Sub Delete(ByVal sectionname As String)
        sectionname = LCase(sectionname)
        If mDictionary.ContainsKey(sectionname) Then
            mDictionary.Remove(sectionname)
            ' A new dictionary has no freed slot, so a section added next goes to the end.
            mDictionary = New Dictionary(Of String, INISection)(mDictionary)
        End If
    End Sub
    Public Sub Delete(ByVal index As Integer)
        ' An out-of-range index maps to the empty name, so only a section with an empty name could
        ' be removed.
        Delete(getNameOf(index))
    End Sub
    Public Sub Delete(ByVal section As INISection)
        Delete(section.Name)
    End Sub
    ''' <summary>
    ''' Uses the same parsing as readFromFile, but the text is the string resource named filename.
    ''' GetString returns Nothing for an unknown name, and the StringReader constructor then throws
    ''' after the sections have already been cleared.
    ''' </summary>
    Public Sub readFromResource(ByVal filename As String, Optional ByVal removecomments As Char() = Nothing)
        Dim right As Integer
        Dim line As String
        Dim c As Char
        Dim cursectionname As String = ""
        Dim INIReader As IO.StringReader
        mDictionary.Clear()
        INIReader = New IO.StringReader(My.Resources.ResourceManager.GetString(filename))
        Do
            line = INIReader.ReadLine()
            If line Is Nothing Then Exit Do
            line = line.Trim
            If Not removecomments Is Nothing Then
                For Each c In removecomments
                    If line.StartsWith(CStr(c)) Then
                        line = ""
                        Exit For
                    End If
                Next
            End If
            If line.Length > 0 Then
                If line.StartsWith("[") Then
                    right = line.IndexOf("]")
                    If right = -1 Then right = line.Length
                    cursectionname = line.Substring(1, right - 1)
                    If Not mDictionary.ContainsKey(LCase(cursectionname)) Then
                        mDictionary.Add(LCase(cursectionname), New INISection(cursectionname))
                    End If
                Else
                    If cursectionname.Length > 0 Then
                        mDictionary.Item(LCase(cursectionname)).Add(line)
                    End If
                End If
            End If
        Loop
        INIReader.Close()
        INIReader = Nothing
    End Sub
End Class

Public Module INIHelper
''' <summary>
''' Selects the operation EditFiles performs.
''' </summary>
Public Enum tmode
    replaceplaceholders
    combinesections
    replacesection
    deletevalues
    executesection
End Enum

''' <summary>
''' Reads filefrom as the source, then applies mode to the target and rewrites it with the same
''' encoding. For replaceplaceholders and deletevalues, an empty sectionfrom or sectionto means
''' every section on that side. Any exception is shown in a message box and ends the call, and files
''' written before it stay changed.
''' </summary>
Public Sub EditFiles(ByVal filefrom As String, ByVal fileto As String, ByVal sectionfrom As String, ByVal sectionto As String, ByVal mode As tmode, Optional ByVal sort As Boolean = False, Optional ByVal removecomments As Boolean = False, Optional ByVal encoding As System.Text.Encoding = Nothing)
    Dim comments As Char()
    Dim sourcefile, targetfile As INIFile
    Dim frompos As Integer
    Dim topos As Integer
    Dim fromposall As Integer
    Dim toposall As Integer
    If removecomments Then
        comments = {";"c, "#"c, "'"c}
    Else
        ' An empty array rather than Nothing, so the comment loop in readFromFile runs zero times.
        ReDim comments(-1)
    End If
    Try
        sourcefile = New INIFile(filefrom, encoding, comments)
        targetfile = New INIFile()
        Select Case mode
            Case INIHelper.tmode.replaceplaceholders
                targetfile.readFromFile(fileto, encoding, comments)
                If sectionfrom.Length > 0 Then
                    If sectionto.Length > 0 Then
                        If targetfile.Contains(sectionto) Then
                            ' The target section is still sorted when the source lacks
                            ' sectionfrom.
                            If sourcefile.Contains(sectionfrom) Then targetfile.Section(sectionto).ReplacePlaceholders(sourcefile.Section(sectionfrom))
                            If sort Then targetfile.Section(sectionto).Sort()
                        End If
                    Else
                        For toposall = 0 To targetfile.Count - 1
                            ' sourcefile.Section creates an empty sectionfrom in memory when it is
                            ' missing; the source file on disk is never written.
                            targetfile.Section(toposall).ReplacePlaceholders(sourcefile.Section(sectionfrom))
                            If sort Then targetfile.Section(toposall).Sort()
                        Next
                    End If
                Else
                    If sectionto.Length > 0 Then
                        For frompos = 0 To sourcefile.Count - 1
                            If targetfile.Contains(sectionto) Then
                                targetfile.Section(sectionto).ReplacePlaceholders(sourcefile.Section(frompos))
                                If sort Then targetfile.Section(sectionto).Sort()
                            End If
                        Next
                    Else
                        ' Every source section is applied to every target section, source first,
                        ' so 2 source and 3 target sections give 6 ReplacePlaceholders calls.
                        For fromposall = 0 To sourcefile.Count - 1
                            For topos = 0 To targetfile.Count - 1
                                targetfile.Section(topos).ReplacePlaceholders(sourcefile.Section(fromposall))
                                If sort Then targetfile.Section(topos).Sort()
                            Next
                        Next
                    End If
                End If
                targetfile.writeToFile(encoding)
            Case INIHelper.tmode.combinesections
                targetfile.readFromFile(fileto, encoding, comments)
                ' Both getters create a missing section, so sectionto always exists afterward, and
                ' the sum is stored as a copy through the setter.
                targetfile.Section(sectionto) += sourcefile.Section(sectionfrom)
                If sort Then targetfile.Section(sectionto).Sort()
                targetfile.writeToFile(encoding)
            Case INIHelper.tmode.replacesection
                targetfile.readFromFile(fileto, encoding, comments)
                ' The setter stores a copy, and an existing target section keeps its header
                ' casing.
                targetfile.Section(sectionto) = sourcefile.Section(sectionfrom)
                If sort Then targetfile.Section(sectionto).Sort()
                targetfile.writeToFile(encoding)
            Case INIHelper.tmode.deletevalues
                targetfile.readFromFile(fileto, encoding, comments)
                If sectionfrom = "" Then
                    If sectionto = "" Then
                        ' The operator returns a new INIFile that carries the target's Filename,
                        ' so writeToFile below still overwrites fileto.
                        targetfile -= sourcefile
                        If sort Then targetfile.SortAll()
                    Else
                        targetfile.Section(sectionto) -= sourcefile
                        If sort Then targetfile.Section(sectionto).Sort()
                    End If
                Else
                    If sectionto = "" Then
                        ' Removes the single source section's values from every target section.
                        targetfile -= sourcefile.Section(sectionfrom)
                        If sort Then targetfile.SortAll()
                    Else
                        targetfile.Section(sectionto) -= sourcefile.Section(sectionfrom)
                        If sort Then targetfile.Section(sectionto).Sort()
                    End If
                End If
                targetfile.writeToFile(encoding)
            Case INIHelper.tmode.executesection
                Dim stepindex As Integer
                For stepindex = 0 To sourcefile.Section(sectionfrom).Count - 1
                    ' Each entry is a step "file,target section,source section", and fileto is a
                    ' prefix joined to the first field: fileto "conf\" with step
                    ' "a.ini,Main,Extra" adds source section Extra to Main of conf\a.ini. A step
                    ' with fewer than three fields throws on GetValue; the outer Catch reports it,
                    ' and the remaining steps do not run.
                    With sourcefile.Section(sectionfrom).Item(stepindex).Split(","c)
                        ' readFromFile clears targetfile first, so no sections carry over from the
                        ' previous step.
                        targetfile.readFromFile(CStr(fileto & .GetValue(0)), encoding, comments)
                        If targetfile.Contains(CStr(.GetValue(1))) Then
                            targetfile.Section(.GetValue(1)).add(sourcefile.Section(.GetValue(2)))
                        Else
                            ' Creates the section at the end and adds the source section to it.
                            targetfile.Add(.GetValue(1), sourcefile.Section(.GetValue(2)))
                        End If
                        If sort Then targetfile.Section(.GetValue(1)).Sort()
                        targetfile.writeToFile(encoding)
                    End With
                Next
        End Select
    Catch ex As Exception
        MsgBox(ex.Message)
    End Try
End Sub
End Module


