' The INI rules both programs rest on, checked on RollupCreator's mod_ini and Updatepack's inifile.
Public Class IniTests
    ''' <summary>
    ''' Each test runs on both programs' INIFile types through late binding, so one set of
    ''' assertions checks both.
    ''' </summary>
    Private ReadOnly fileTypes() As Type = {GetType(RollupCreator.INIFile), GetType(Updatepack.INIFile)}
    ''' <summary>
    ''' Both EditFiles methods get the same lambda shape, with the integer mode cast to each
    ''' program's own tmode enum.
    ''' </summary>
    Private ReadOnly editors() As Action(Of String, String, String, String, Integer, Boolean) = {
        Sub(a, b, c, d, m, s) RollupCreator.INIHelper.EditFiles(a, b, c, d, CType(m, RollupCreator.INIHelper.tmode), s),
        Sub(a, b, c, d, m, s) Updatepack.INIHelper.EditFiles(a, b, c, d, CType(m, Updatepack.INIHelper.tmode), s)}
    ' tmode values, the same in both programs.
    Private Const replaceplaceholders As Integer = 0, combinesections As Integer = 1, deletevalues As Integer = 3, executesection As Integer = 4

    <Fact>
    Public Sub ReadingHeadersCommentsAndRepeatedSections()
        ' Trace: the line before the first header is dropped, "[Main" without its bracket still
        ' opens Main, spaces around key and value are trimmed, and [MAIN] adds to the first Main,
        ' which keeps its spelling.
        Put("ini\read.ini", "dropped=before header", "[Main", " a = 1 ", "; comment", "[other]", "b=2", "[MAIN]", "c=3")
        For Each t As Type In fileTypes
            ' The third argument lists the comment characters; with ";" the comment line is
            ' dropped, so Main holds only a and c.
            Dim ini As Object = Activator.CreateInstance(t, Pack & "/ini/read.ini", Nothing, New Char() {";"c})
            Assert.Equal(2, ini.Count)
            Assert.Equal("Main", ini("main").Name)
            Assert.Equal("a=1" & vbCrLf & "c=3", ini("MAIN").getText())
            Assert.Equal("1", ini("Main").getValue("A"))
            Assert.Equal("b", ini("other").getKey(0))
            Dim keep As Object = Activator.CreateInstance(t, Pack & "/ini/read.ini", Nothing, Nothing)
            ' With no comment characters the comment line is kept as an entry, giving 3.
            Assert.Equal(3, keep("main").Count)
        Next
    End Sub

    <Fact>
    Public Sub MergingFilesJoinsSectionsAndMovesRepeatedValuesToTheEnd()
        Put("ini\x.ini", "[Files]", "a=1", "b=2")
        Put("ini\y.ini", "[files]", "a = 1", "c=3", "[New]", "n=1")
        For Each t As Type In fileTypes
            Dim x As Object = Activator.CreateInstance(t, Pack & "/ini/x.ini", Nothing, Nothing)
            ' a=1, present in both files once spaces are trimmed, ends up after b=2 in the joined
            ' copy, while x itself stays unchanged.
            Dim joined As Object = x + Activator.CreateInstance(t, Pack & "/ini/y.ini", Nothing, Nothing)
            Assert.Equal("b=2" & vbCrLf & "a=1" & vbCrLf & "c=3", joined("Files").getText())
            Assert.Equal("n=1", joined("new").getText())
            Assert.Equal("a=1" & vbCrLf & "b=2", x("Files").getText())
        Next
    End Sub

    <Fact>
    Public Sub MovingASectionToTheEndOrAfterNothing()
        Dim ini As New Updatepack.INIFile()
        For Each name As String In {"a", "b", "c"}
            ini.Add(name)
        Next
        ' Moves a behind c, giving b, c, a.
        ini.Add(ini("a"), "c")
        Assert.Equal({"b", "c", "a"}, {ini.getNameOf(0), ini.getNameOf(1), ini.getNameOf(2)})
        Dim nothingAfter As Updatepack.INISection = Nothing
        ' A Nothing position moves the section to the end.
        ini.Add(ini("b"), nothingAfter)
        Assert.Equal({"c", "a", "b"}, {ini.getNameOf(0), ini.getNameOf(1), ini.getNameOf(2)})
        ' An index past the end, 7 of 3, also puts c last.
        ini.Add(7, ini("c"))
        Assert.Equal({"a", "b", "c"}, {ini.getNameOf(0), ini.getNameOf(1), ini.getNameOf(2)})
    End Sub

    <Fact>
    Public Sub ExecuteStepForAMissingFileEditsNoOtherFile()
        Put("ini\steps.ini", "[steps]", "ini\target3.ini,Main,add", "ini\missing.ini,Lost,add", "[add]", "z=9")
        Put("ini\target3.ini", "[Main]", "k=1")
        ' Each [steps] line names a file under the base path, a target section and a source
        ' section; the step for the missing file is skipped rather than creating it.
        Updatepack.INIHelper.EditFiles(Pack & "/ini/steps.ini", Pack & "/", "steps", "x", Updatepack.INIHelper.tmode.executesection)
        Assert.Equal("[Main]" & vbLf & "k=1" & vbLf & "z=9" & vbLf & vbLf, Read("ini\target3.ini"))
        Assert.False(File.Exists(Pack & "/ini/missing.ini"))
    End Sub

    <Fact>
    Public Sub EditModesCombineReplaceDeleteAndExecute()
        For Each edit In editors
            Put("ini\from.ini", "[data]", "name=Roll", "[add]", "z=9", "a=1", "[remove]", "b=2", "[steps]", "ini\target2.ini,Extra,add", "ini\target2.ini,Main,data")
            Put("ini\target.ini", "[Main]", "b=2", "t=%name%", "[Side]", "b=2", "s=%name%")
            Put("ini\target2.ini", "[Main]", "k=1")
            edit(Pack & "/ini/from.ini", Pack & "/ini/target.ini", "data", "", replaceplaceholders, False)
            Assert.Contains("t=Roll", Read("ini\target.ini"))
            Assert.Contains("s=Roll", Read("ini\target.ini"))
            ' With the last flag True the combined Main comes out in key order, while the False
            ' run below keeps source order, as Extra's z=9 before a=1 shows.
            edit(Pack & "/ini/from.ini", Pack & "/ini/target.ini", "add", "Main", combinesections, True)
            Assert.Contains("[Main]" & vbLf & "a=1" & vbLf & "b=2" & vbLf & "t=Roll" & vbLf & "z=9", Read("ini\target.ini"))
            edit(Pack & "/ini/from.ini", Pack & "/ini/target.ini", "remove", "", deletevalues, False)
            ' Values listed in [remove] go from every section, Main and Side alike.
            Assert.DoesNotContain("b=2", Read("ini\target.ini"))
            edit(Pack & "/ini/from.ini", Pack & "/", "steps", "x", executesection, False)
            Assert.Equal("[Main]" & vbLf & "k=1" & vbLf & "name=Roll" & vbLf & vbLf & "[Extra]" & vbLf & "z=9" & vbLf & "a=1" & vbLf & vbLf, Read("ini\target2.ini"))
        Next
    End Sub
End Class
