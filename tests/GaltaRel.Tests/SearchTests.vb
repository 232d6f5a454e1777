''' <summary>
''' G9 on a small tree: root\a.txt (10 bytes), root\b.log (20), root\sub\c.txt (30),
''' root\sub\deep\d.txt (40), root\sub2 (empty). The searcher joins folder and name with "\".
''' </summary>
Public Class SearchTests

    Private Shared Function Tree(h As FileJobsHost) As String
        h.MakeFile("a.txt", 10) : h.MakeFile("b.log", 20) : h.MakeFile("sub/c.txt", 30) : h.MakeFile("sub/deep/d.txt", 40)
        IO.Directory.CreateDirectory(IO.Path.Combine(h.Folder, "sub2"))
        Return h.Folder
    End Function

    Private Shared Function Run(mask As String, root As String, subfolders As Boolean, style As FileSearchers.EFileFinderOutputStyle) As FileSearchers
        Dim s As New FileSearchers
        s.Init(mask, root, subfolders, style, False, False)
        s.FindFiles()
        Return s
    End Function

    Private Shared Function Names(col As Collection, root As String) As String()
        Return col.Cast(Of String).Select(Function(p) p.Substring(root.Length + 1)).OrderBy(Function(p) p).ToArray()
    End Function

    <Fact>
    Public Sub G9_SearchByMaskWithAndWithoutSubfoldersInEachStyle()
        Using h As New FileJobsHost
            Dim root = Tree(h), style = FileSearchers.EFileFinderOutputStyle.FillFilesOnlyCollection
            Run("*.txt", root, False, style)
            Assert.Equal({"a.txt"}, Names(GaltaRel.Helper.cFilesCol, root))
            Run(".txt", root, True, style)
            Assert.Equal({"a.txt", "sub\c.txt", "sub\deep\d.txt"}, Names(GaltaRel.Helper.cFilesCol, root))
            Run("*.*", root, False, FileSearchers.EFileFinderOutputStyle.FillFilesFoldersCollection)
            Assert.Equal({"a.txt", "b.log", "sub", "sub2"}, Names(GaltaRel.Helper.cFilesCol, root))
            Run("*.*", root, True, FileSearchers.EFileFinderOutputStyle.FillFilesFoldersDividedCollection)
            Assert.Equal({"a.txt", "b.log", "sub\c.txt", "sub\deep\d.txt"}, Names(GaltaRel.Helper.cFilesCol, root))
            Assert.Equal({"sub", "sub\deep", "sub2"}, Names(GaltaRel.Helper.cFoldersCol, root))
            Run("*.*", root, True, FileSearchers.EFileFinderOutputStyle.FillFoldersOnlyCollection)
            Assert.Equal({"sub", "sub\deep", "sub2"}, Names(GaltaRel.Helper.cFoldersCol, root))
            Dim sizes = Run("*.*", root, True, FileSearchers.EFileFinderOutputStyle.GetFileSizes)
            Assert.Equal({4D, 100D}, {CDec(sizes.CountFiles), sizes.FileSizes})

            Ini.InitCustom(IO.Path.Combine(root, "list.ini"))
            Run("*.txt", root, True, FileSearchers.EFileFinderOutputStyle.ListOfFiles)
            Assert.Equal(root & "\sub\deep\d.txt", Ini.GetStrValue("Files", "File3"))

            Files.Search.GetAllOnlySpecificFileToCollectionRecurse(root, True, "c.txt")
            Assert.Equal({"sub\c.txt"}, Names(GaltaRel.Helper.cFilesCol, root))
            Files.Search.GetAllOnlyFilesToCollectionRecurse(root, True, "*.log")
            Assert.Equal({"b.log"}, Names(GaltaRel.Helper.cFilesCol, root))
        End Using
    End Sub

    <Fact>
    Public Sub G9_EventStylesReportFilesAndFinishAndAbortThroughScanResponse()
        Using h As New FileJobsHost
            Dim root = Tree(h), found As New List(Of String), finished = 0
            Dim s As New FileSearchers
            AddHandler s.FoundFile, Sub(ByRef name, atr, ByRef size, m, a, c, ByRef ext, ByRef desc, ByRef isFolder) found.Add(name.Substring(root.Length + 1) & "|" & size & "|" & isFolder)
            AddHandler s.SFinished, Sub() finished += 1
            s.Init("*.txt", root, True, FileSearchers.EFileFinderOutputStyle.eFileFinderOutputStyle_UseEvents, False, False)
            s.FindFiles()
            Assert.Equal({"a.txt|10|False", "sub\c.txt|30|False", "sub\deep\d.txt|40|False"}, found.OrderBy(Function(x) x).ToArray())
            Assert.Equal(1, finished)

            found.Clear()
            s.Init("*.*", root, True, FileSearchers.EFileFinderOutputStyle.ListFilesNamesOnly, False, False)
            s.FindFiles()
            Assert.Equal(7, found.Count)
            Assert.Contains("sub\deep|0|True", found)
            Assert.Equal(2, finished)

            found.Clear()
            AddHandler s.FoundFile, Sub(ByRef name, atr, ByRef size, m, a, c, ByRef ext, ByRef desc, ByRef isFolder) GaltaRel.Helper.ScanResponse = GaltaRel.Helper.ScanFilesResponse.Aborted
            s.Init("*.*", root, True, FileSearchers.EFileFinderOutputStyle.eFileFinderOutputStyle_UseEvents, False, False)
            s.FindFiles()
            Assert.Single(found)
            Assert.Equal(3, finished)
            Assert.False(s.ProgressStatus)
        End Using
    End Sub

    <Fact>
    Public Sub G9_SearchNextPrevAndSortCollection()
        Using h As New FileJobsHost
            Dim root = Tree(h), s As New FileSearchers, a = IO.Path.Combine(root, "a.txt"), b = IO.Path.Combine(root, "b.log")
            Assert.Equal(b, s.SearchNextPrev(a, FileSearchers.Directions.p_next, SortOrder.Ascending, True, False))
            Assert.Equal(a, s.SearchNextPrev(b, FileSearchers.Directions.p_previous, SortOrder.Ascending, True, False))
            Assert.Equal("", s.SearchNextPrev(b, FileSearchers.Directions.p_next, SortOrder.Ascending, True, False))
            Assert.Equal(root & "\a.txt", s.SearchNextPrev(root & "\b.log", FileSearchers.Directions.p_first, SortOrder.Ascending, True, True, ".txt .log"))
            Assert.Equal(IO.Path.Combine(root, "sub"), s.SearchNextPrev(root, FileSearchers.Directions.p_first, SortOrder.Ascending, False))

            Dim col As New Collection From {"ccc", "a", "bb"}
            s.SortCollection(col, "Length", True)
            Assert.Equal({"a", "bb", "ccc"}, col.Cast(Of String).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub Masks_TakeAFileWithoutExtensionOrInAnotherCaseAsAFile()
        Using h As New FileJobsHost
            h.MakeFile("notes")
            Run("*.*", h.Folder, False, FileSearchers.EFileFinderOutputStyle.FillFilesOnlyCollection)
            Assert.Equal({"notes"}, Names(GaltaRel.Helper.cFilesCol, h.Folder))
            Run("*.*", h.Folder, False, FileSearchers.EFileFinderOutputStyle.FillFilesFoldersDividedCollection)
            Assert.Equal({"notes"}, Names(GaltaRel.Helper.cFilesCol, h.Folder))
            Assert.Empty(GaltaRel.Helper.cFoldersCol)
            ' A mask matches a name whose extension differs in case.
            h.MakeFile("A.TXT")
            Run("*.txt", h.Folder, False, FileSearchers.EFileFinderOutputStyle.FillFilesFoldersDividedCollection)
            Assert.Equal({"A.TXT"}, Names(GaltaRel.Helper.cFilesCol, h.Folder))
            Assert.Empty(GaltaRel.Helper.cFoldersCol)
        End Using
    End Sub

    <Fact>
    Public Sub SortAry_SortsTheFoundPathsThemselves()
        Using h As New FileJobsHost
            For Each p In {"c", "a", "b"} : GaltaRel.Helper.cFilesCol.Add(p) : Next
            Call New FileSearchers().SortAry(0)
            Assert.Equal({"a", "b", "c"}, GaltaRel.Helper.cFilesCol.Cast(Of String).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub SearchNextPrev_FirstInAFolderWithOnlyASubfolderIsTheSubfoldersFirstFile()
        Using h As New FileJobsHost
            h.MakeFile("only/inner/x.txt")
            Dim only = IO.Path.Combine(h.Folder, "only")
            Assert.Equal(only & "\inner\x.txt", New FileSearchers().SearchNextPrev(only, FileSearchers.Directions.p_first, SortOrder.Ascending, True, True, ".txt"))
        End Using
    End Sub

    <Fact>
    Public Sub Search_EntersSubfoldersWhateverTheirOtherAttributes()
        Using h As New FileJobsHost
            Dim root = Tree(h), locked = IO.Path.Combine(root, "sub")
            h.MakeFile(".hidden/h.txt", 5)
            IO.File.SetAttributes(locked, IO.FileAttributes.Directory Or IO.FileAttributes.ReadOnly)
            Try
                Run("*.txt", root, True, FileSearchers.EFileFinderOutputStyle.FillFilesOnlyCollection)
                Assert.Equal({".hidden\h.txt", "a.txt", "sub\c.txt", "sub\deep\d.txt"}, Names(GaltaRel.Helper.cFilesCol, root))
                Dim sizes = Run("*.*", root, True, FileSearchers.EFileFinderOutputStyle.GetFileSizes)
                Assert.Equal({5D, 105D}, {CDec(sizes.CountFiles), sizes.FileSizes})
            Finally
                IO.File.SetAttributes(locked, IO.FileAttributes.Directory)
            End Try
        End Using
    End Sub

End Class
