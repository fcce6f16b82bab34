''' <summary>
''' Keeps one INI section as an ordered list of raw "key=value" lines, with lookups by index or key,
''' set arithmetic between sections, placeholder substitution and text round-tripping. The
''' single-line Add overloads normalise spaces around the first "=" and first drop an equal stored
''' line, so re-adding moves a line to the end instead of doubling it. The operators work on a Copy,
''' leaving both operands unchanged. Remove matches whole lines exactly and case-sensitively.
''' </summary>
Public Class INISection
    Public Name As String
    Public mValues As New ArrayList
    Public Sub New()

    End Sub
    Public Sub New(ByVal sectionname As String)
        Name = sectionname
    End Sub
    Public Function getValue(ByVal index As Integer) As String
        If index < 0 Or index >= mValues.Count Then
            Return ""
        Else
            ' A line without "=" gives IndexOf -1, so Substring(0) returns the whole trimmed line;
            ' "a = b" gives "b".
            Return mValues.Item(index).Substring(mValues.Item(index).IndexOf("=") + 1).Trim
        End If
    End Function
    Public Function getKey(ByVal index As Integer) As String
        If index < 0 Or index >= mValues.Count Then
            Return ""
        ElseIf mValues.Item(index).IndexOf("=") = -1 Then
            Return ""
        Else
            Return mValues.Item(index).Substring(0, mValues.Item(index).IndexOf("=")).Trim
        End If
    End Function
    Public Function getValue(ByVal keyname As String) As String
        Dim s As String
        ' The match ignores case but needs "=" right after the key, so "Path=C:\x" matches "path"
        ' while "Path = x" does not; the returned value is not trimmed.
        keyname = LCase(keyname) & "="
        For Each s In mValues
            If LCase(s).StartsWith(keyname) Then
                Return s.Substring(keyname.Length)
            End If
        Next s
        Return ""
    End Function
    Public Shared Operator +(ByVal x As INISection, ByVal y As INISection) As INISection
        Dim newsection As INISection
        newsection = x.Copy
        newsection.Add(y)
        Return newsection
    End Operator
    Public Shared Operator -(ByVal x As INISection, ByVal y As INISection) As INISection
        Dim newsection As INISection
        newsection = x.Copy
        newsection.Remove(y)
        Return newsection
    End Operator
    Public Shared Operator -(ByVal x As INISection, ByVal y As INIFile) As INISection
        Dim j As Integer
        Dim newsection As INISection
        newsection = x.Copy
        ' Subtracts each section of y in turn, by index from 0 to Count - 1.
        For j = 0 To y.Count - 1
            newsection.Remove(y.Section(j))
        Next
        Return newsection
    End Operator

    Public ReadOnly Property Count() As Integer
        Get
            Return mValues.Count
        End Get
    End Property
    Public Sub Add(ByVal value As String)
        value = extendedTrim(value)
        Remove(value)
        mValues.Add(value)
    End Sub
    Public Sub Add(ByVal value As String, ByVal index As String)
        value = extendedTrim(value)
        Remove(value)
        ' The index is converted with CInt after the removal, so it counts positions in the
        ' shortened list; an index past the end throws from Insert.
        mValues.Insert(CInt(index), value)
    End Sub
    Public Sub Add(ByVal values As INISection)
        Dim i As Integer
        For i = 0 To values.Count - 1
            Add(values.Item(i))
        Next
    End Sub
    Public Sub Add(ByVal values As INISection, ByVal index As String)
        Dim chvals As New ArrayList
        Dim i As Integer
        For i = 0 To values.Count - 1
            ' Unlike the single-line overloads, these lines are not trimmed and go in as one block
            ' at index.
            Remove(values.Item(i))
            chvals.Add(values.Item(i))
        Next
        mValues.InsertRange(CInt(index), chvals)
    End Sub
    Public Sub Remove(ByVal value As String)
        If mValues.Contains(value) Then
            ' ArrayList.Remove drops only the first equal line.
            mValues.Remove(value)
        End If
    End Sub
    Public Sub Remove(ByVal index As Integer)
        If index >= 0 And index < mValues.Count Then
            mValues.RemoveAt(index)
        End If
    End Sub
    Public Sub Remove(ByVal values As INISection)
        Dim i As Integer
        For i = 0 To values.Count - 1
            Remove(values.Item(i))
        Next
    End Sub
    Default Public Property Item(ByVal index As Integer) As String
        Get
            Return CStr(mValues.Item(index))
        End Get
        Set(ByVal value As String)
            mValues.Item(index) = value
        End Set
    End Property
    Public Function Contains(ByVal value As String) As Boolean
        Return mValues.Contains(value)
    End Function
    Public Sub ReplacePlaceholders(ByVal values As INISection)
        Dim keyname As String
        Dim newtext As String
        Dim i As Integer
        Dim j As Integer
        Dim pos As Integer
        For i = 0 To values.Count - 1
            pos = values.Item(i).IndexOf("=")
            If Not pos = -1 Then
                ' With values holding "WIN = C:\Windows", every "%WIN%" becomes "C:\Windows";
                ' replacements run in the order of values, so text inserted earlier can still be
                ' replaced by a later key.
                keyname = "%" & values.Item(i).Substring(0, pos).Trim & "%"
                newtext = values.Item(i).Substring(pos + 1).Trim
                For j = 0 To mValues.Count - 1
                    mValues.Item(j) = mValues.Item(j).Replace(keyname, newtext)
                Next
            End If
        Next
        ' Substitution can turn different lines into equal ones, and only the first of each is
        ' kept.
        removeLookalikes()
    End Sub
    Public Sub Sort()
        ' An empty list gives lines(-1), an empty array, so Sort and getText still work.
        Dim lines(mValues.Count - 1) As String
        mValues.CopyTo(lines, 0)
        Array.Sort(lines)
        mValues.Clear()
        mValues.AddRange(lines)
    End Sub
    Public Function getText() As String
        Dim lines(mValues.Count - 1) As String
        mValues.CopyTo(lines, 0)
        Return Join(lines, vbCrLf)
    End Function
    Public Sub setText(ByVal newText As String)
        mValues.Clear()
        mValues.AddRange(newText.Split(ControlChars.Cr))
    End Sub
    Public ReadOnly Property Copy() As INISection
        Get
            Dim newsection As INISection
            newsection = New INISection
            newsection.Name = Name
            ' The shallow clone is enough because strings are immutable, and the new list can
            ' change without touching this one.
            newsection.mValues = CType(mValues.Clone, ArrayList)
            Return newsection
        End Get
    End Property
    Private Function extendedTrim(ByVal value As String) As String
        Dim pos As Integer
        pos = value.IndexOf("=")
        If pos = -1 Then
            Return value.Trim
        Else
            Return value.Substring(0, pos).Trim & "=" & value.Substring(pos + 1).Trim
        End If
    End Function
    Private Sub removeLookalikes()
        Dim i As Integer
        Dim j As Integer
        i = 0
        While i <> mValues.Count
            ' Walking j downward keeps the indices still to visit valid after RemoveAt; with
            ' ["a","b","a"], i = 0 removes index 2.
            For j = mValues.Count - 1 To i + 1 Step -1
                If mValues.Item(i) = mValues.Item(j) Then
                    mValues.RemoveAt(j)
                End If
            Next j
            i += 1
        End While
    End Sub
End Class
