''' <summary>
''' The jobs of a folder of script files, through LDCatalog.
''' </summary>
Public Class CatalogTests
    Inherits InAFolder

    ''' <summary>
    ''' Files get UIDs 1, 2, 3 in order; the first two get head type 1 and the rest head type 2, so
    ''' Loaded("Alpha", "Beta", "Gamma") puts Alpha and Beta under type 1 and Gamma, with UID 3,
    ''' under type 2.
    ''' </summary>
    Private Function Loaded(ByVal ParamArray scripts() As String) As LDCatalog
        For i = 0 To scripts.Length - 1
            MakeScript(folder, scripts(i), i + 1, CShort(If(i < 2, 1, 2)))
        Next
        Dim catalog As New LDCatalog
        Assert.Equal(0S, catalog.Initialize(folder))
        Return catalog
    End Function

    <Fact> Public Sub InitializeLoadsTheFolderByHeadType()
        MakeScript(folder, "Alpha", 1)
        MakeScript(folder, "Beta", 2)
        MakeScript(folder, "Gamma", 3, 2)
        ' broken.mdb lacks LoopTable and notes.txt is not an .mdb file: the first is reported
        ' through ProcessingFile but left out of TotalCount, the second is never reported, and
        ' Initialize still returns 0.
        Sql(MakeBlank(IO.Path.Combine(folder, "broken.mdb")), "DROP TABLE LoopTable")
        IO.File.WriteAllText(IO.Path.Combine(folder, "notes.txt"), "")
        Dim catalog As New LDCatalog
        Dim processed As New List(Of String)
        ' Backslashes become slashes so that GetFileName finds the bare name on any platform.
        AddHandler catalog.ProcessingFile, Sub(ByRef name As String) processed.Add(IO.Path.GetFileName(name.Replace("\", "/")))
        Assert.Equal(-1S, catalog.TotalCount)

        Assert.Equal(0S, catalog.Initialize(folder))

        ' The order in which files are visited is not asserted, so the names are sorted first.
        Assert.Equal({"Alpha.mdb", "Beta.mdb", "Gamma.mdb", "broken.mdb"}, processed.OrderBy(Function(n) n, StringComparer.Ordinal))
        Assert.Equal(3S, catalog.TotalCount)
        ' Alpha and Beta have head type 1, Gamma has type 2, and no script has type 5.
        Assert.Equal({2S, 1S, 0S}, {catalog.Count(1), catalog.Count(2), catalog.Count(5)})
        Assert.Contains("broken.mdb", catalog.LastError)
        Assert.Contains("LoopTable", catalog.LastError)

        IO.File.Delete(IO.Path.Combine(folder, "broken.mdb"))
        ' Calling Initialize again on the same catalog clears the earlier error to None.
        Assert.Equal(0S, catalog.Initialize(folder))
        Assert.Equal("None", catalog.LastError)
    End Sub

    <Fact> Public Sub ADuplicateUIDFailsUnlessIgnored()
        MakeScript(folder, "Alpha", 7)
        MakeScript(folder, "Beta", 7)
        Dim catalog As New LDCatalog

        ' Two files with UID 7 make Initialize fail outright; with IngoreDuplicates set, only one
        ' of them is counted.
        Assert.Equal(-1S, catalog.Initialize(folder))
        Assert.Contains("Failed to Initialize", catalog.LastError)
        Assert.Contains("Duplicate UID 7", catalog.LastError)

        catalog.IngoreDuplicates = 1
        Assert.Equal(0S, catalog.Initialize(folder))
        Assert.Equal(1S, catalog.TotalCount)
    End Sub

    <Fact> Public Sub FindsTheScriptOfTheRightFile()
        Dim catalog = Loaded("Alpha", "Beta", "Gamma")

        Assert.EndsWith("Beta.mdb", catalog.FindScript("Beta").FileName)
        Assert.EndsWith("Gamma.mdb", catalog.FindScriptByID(3).FileName)
        Dim list = catalog.FindList(1)
        Assert.Equal(2S, list.Count)
        Assert.Equal({"Alpha", "Beta"}, list.ListasString.Split("|"c).OrderBy(Function(n) n))
        Assert.Equal(list.FindName(list.Item(2).Info.LoopName), list.Item(2))
        Assert.EndsWith("Alpha.mdb", list.FindName("Alpha").FileName)
        Assert.EndsWith("Beta.mdb", list.FindID(2).FileName)
        Assert.Equal(1S, catalog.FindList(2).Count)

        ' Misses give Nothing rather than an error: list holds only head type 1, and its Item
        ' counts from 1, so 0 and 3 fall outside it.
        Assert.Null(catalog.FindScript("Delta"))
        Assert.Null(catalog.FindScriptByID(9))
        Assert.Null(catalog.FindList(5))
        Assert.Null(list.Item(0))
        Assert.Null(list.Item(3))
        Assert.Null(list.FindName("Gamma"))
        Assert.Null(list.FindID(3))
    End Sub

    <Fact> Public Sub ReloadReadsEachScriptFromItsFile()
        Dim catalog = Loaded("Alpha", "Beta", "Gamma")
        Dim reloaded As New List(Of String)
        AddHandler catalog.Reloading, Sub(ByRef name As String) reloaded.Add(name)
        For Each name In {"Alpha", "Beta", "Gamma"}
            ' Bond1X in each file becomes the length of its name: Alpha 5, Beta 4, Gamma 5.
            Sql(IO.Path.Combine(folder, name & ".mdb"), "UPDATE SimData SET Bond1X = @p0", name.Length)
        Next

        catalog.Reload(1)
        Assert.Equal({"Alpha", "Beta"}, reloaded.OrderBy(Function(n) n))
        ' Reload(1) rereads only the head type 1 scripts, so Gamma keeps the 12 from MakeScript
        ' until ReloadAll.
        Assert.Equal({5, 4, 12}, {"Alpha", "Beta", "Gamma"}.Select(Function(n) catalog.FindScript(n).SimData.x1))

        reloaded.Clear()
        catalog.ReloadAll()
        Assert.Equal({"Alpha", "Beta", "Gamma"}, reloaded.OrderBy(Function(n) n))
        Assert.Equal(5, catalog.FindScript("Gamma").SimData.x1)
    End Sub
End Class
