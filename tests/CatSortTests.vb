Imports Updatepack

' catSort's "date count" pairs and limits over the catalogs of i386\svcpack.
Public Class CatSortTests
    ''' <summary>
    ''' Each catalog's content is its own name, so after catSort renames it the content still shows
    ''' which catalog it was.
    ''' </summary>
    Private Sub MakeCatalogs(ParamArray namesAndDates() As String)
        Clear("cats")
        For i As Integer = 0 To namesAndDates.Length - 1 Step 2
            Put("cats\I386\svcpack\" & namesAndDates(i), namesAndDates(i))
            ' The paired date becomes the file's last write time, which is what the dates in
            ' catSort's "date count" pairs are tested against.
            File.SetLastWriteTime(Pack & "/cats/I386/svcpack/" & namesAndDates(i), Date.Parse(namesAndDates(i + 1)))
        Next
        funktionen.returnpath = Pack & "/cats"
    End Sub

    Private Function Catalogs() As String()
        Dim names() As String = Directory.GetFiles(Pack & "/cats/I386/svcpack", "*.CAT").Select(Function(f) Path.GetFileName(f)).ToArray()
        Array.Sort(names)
        Return names
    End Function

    <Fact>
    Public Sub PairsKeepNewestUpToCountAndDeleteTheRest()
        MakeCatalogs("a.cat", "2021-06-01", "B.CAT", "2021-01-01", "C.CAT", "2019-01-01", "D.CAT", "2018-01-01", "KB900462.CAT", "2022-01-01")
        ' Trace: a.cat is the newest after 2020-01-01 and becomes 000.CAT, and B.CAT is dropped;
        ' of the rest, C.CAT is the newest and becomes 001.CAT, and D.CAT is dropped.
        Run(Sub() funktionen.catSort("2020-01-01 1, * 1"))
        Assert.Equal({"000.CAT", "001.CAT"}, Catalogs())
        Assert.Equal("a.cat", Read("cats\I386\svcpack\000.CAT").Trim())
        Assert.Equal("C.CAT", Read("cats\I386\svcpack\001.CAT").Trim())
        ' Dropped catalogs are listed in deleted.txt in lower case, KB900462 among them although
        ' it is the newest.
        Assert.Equal("KB900462.cat" & vbLf & "b.cat" & vbLf & "d.cat" & vbLf, Read("cats\I386\svcpack\deleted.txt"))
    End Sub

    <Fact>
    Public Sub NamesSortByTheValueOfTheirDigitRuns()
        Dim names() As String = {"KB20070101120000", "KB9", "KB20060101120000", "KB10"}
        Array.Sort(names, New sortExplorer())
        ' KB9 comes before KB10 because the digit runs compare as numbers, not as text.
        Assert.Equal({"KB9", "KB10", "KB20060101120000", "KB20070101120000"}, names)
    End Sub

    <Fact>
    Public Sub NewNamesAndAlreadySortedCatalogs()
        MakeCatalogs("A.CAT", "2021-06-01", "B.CAT", "2021-01-01")
        Run(Sub()
                Updatepack.My.MyProject.Forms.optionen.NewCatRename.Checked = True
                funktionen.catSort("* *")
                ' The check is reset because the options form is a shared default instance that
                ' later tests also read.
                Updatepack.My.MyProject.Forms.optionen.NewCatRename.Checked = False
            End Sub)
        Assert.Equal({"00.CAT", "0A.CAT"}, Catalogs())
        ' A second run, even with a count of 1, leaves the already renamed catalogs unchanged.
        Run(Sub() funktionen.catSort("* 1"))
        Assert.Equal({"00.CAT", "0A.CAT"}, Catalogs())
    End Sub
End Class
