''' <summary>
''' Archive jobs G16 to G19 run through GaltaRel's Archives and Archive.* classes, as a program
''' calls them, with ArchCryptHost answering the library's questions.
''' </summary>
Public Class ArchiveTests

    ''' <summary>A source tree: src/a.txt (1000 bytes), src/sub/b.bin (3000 bytes), src/sub/deep/c.txt (10 bytes).</summary>
    Private Shared Function MakeTree(ByVal h As ArchCryptHost, ByRef A As String, ByRef B As String, ByRef SubDir As String) As String
        Dim src As String = h.Dir("src")
        A = h.MakeFile("src/a.txt", 1000, 1)
        B = h.MakeFile("src/sub/b.bin", 3000, 2)
        h.MakeFile("src/sub/deep/c.txt", 10, 3)
        SubDir = IO.Path.Combine(src, "sub")
        Return src & IO.Path.DirectorySeparatorChar
    End Function

    ''' <summary>Extracts with tar or unzip into a new folder; returns the folder, or Nothing if the tool refused.</summary>
    Private Shared Function Unpack(ByVal h As ArchCryptHost, ByVal Archive As String) As String
        Dim dest As String = h.Dir("x-" & IO.Path.GetFileName(Archive))
        Dim rc As Integer
        If Archive.EndsWith(".zip") Then
            rc = ArchCryptHost.Tool("unzip", "-q """ & Archive & """ -d """ & dest & """")
        Else
            rc = ArchCryptHost.Tool("tar", "-xf """ & Archive & """ -C """ & dest & """")
        End If
        Return If(rc = 0, dest, Nothing)
    End Function

    ''' <summary>Decompresses a single-stream archive with bzip2/gzip (-d -k) and returns the output's path.</summary>
    Private Shared Function Decompress(ByVal Exe As String, ByVal Archive As String) As String
        Dim suffix As String = If(Exe = "gzip", "-S " & IO.Path.GetExtension(Archive) & " ", "")
        If ArchCryptHost.Tool(Exe, "-d -k -f " & suffix & """" & Archive & """") <> 0 Then Return Nothing
        Return IO.Path.ChangeExtension(Archive, Nothing)
    End Function

    ''' <summary>
    ''' Archives of the source tree made by Debian's tools (python3's zipfile for ZIP): t.zip and t.tar
    ''' hold a.txt, sub/b.bin and sub/deep/c.txt; t.bz, t.bz2 and t.gz hold a.txt. Returns their folder.
    ''' </summary>
    Private Shared Function ToolArchives(ByVal h As ArchCryptHost, ByVal Src As String) As String
        Dim d As String = h.Dir("in")
        Dim t As String = IO.Path.Combine(d, "t")
        Assert.Equal(0, ArchCryptHost.Tool("tar", "--sort=name -cf """ & t & ".tar"" -C """ & Src & """ a.txt sub"))
        Dim py As String = "import zipfile,os;os.chdir('" & Src & "');z=zipfile.ZipFile('" & t & ".zip','w',zipfile.ZIP_DEFLATED);[z.write(n) for n in ('a.txt','sub','sub/b.bin','sub/deep','sub/deep/c.txt')];z.close()"
        Assert.Equal(0, ArchCryptHost.Tool("python3", "-c """ & py & """"))
        IO.File.Copy(IO.Path.Combine(Src, "a.txt"), t)
        Assert.Equal(0, ArchCryptHost.Tool("bzip2", "-k """ & t & """"))
        Assert.Equal(0, ArchCryptHost.Tool("gzip", "-k """ & t & """"))
        IO.File.Copy(t & ".bz2", t & ".bz")
        IO.File.Delete(t)
        Return d
    End Function

    <Fact>
    Public Sub G16_ZipTarBZip2GZip_FromFilesAndFolders_ReadByDebianTools()
        Using h As New ArchCryptHost()
            Dim a As String = Nothing, b As String = Nothing, subDir As String = Nothing
            Dim base As String = MakeTree(h, a, b, subDir)
            Dim outDir As String = h.Dir("out")
            Dim o As Func(Of String, String) = Function(n) IO.Path.Combine(outDir, n)

            Dim arc As New Archives()
            ArchCryptHost.SelectNames(subDir, a, b)
            arc.CreateZipArchive(base, o("arc.zip"))
            ArchCryptHost.SelectNames(a, b)
            ' A file another program holds open for reading is still packed.
            Using held As New IO.FileStream(a, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                arc.CreateTarArchive(base, o("arc.tar"))
            End Using
            arc.CreateTarArchive(base.TrimEnd(IO.Path.DirectorySeparatorChar), o("nosep.tar"))
            ArchCryptHost.SelectNames(a)
            arc.CreateBZipArchive(base, o("arc.bz"))
            arc.CreateGZipArchive(base, o("arc.gz"))
            h.SetOption("Archiver\ArchiveGeneral", "ArchType", "TAR")
            ArchCryptHost.SelectNames(a, b)
            arc.CompressToArchive(base, outDir, "packed")

            Dim ex As New Archive.Executors()
            ArchCryptHost.SelectShell(subDir, a, b)
            Assert.True(ex.CreateZipArchive(base, o("exe.zip")).Succes)
            ArchCryptHost.SelectShell(subDir, a, b)
            Assert.True(ex.CreateTarArchive(base, o("exe.tar")).Succes)
            ArchCryptHost.SelectShell(a)
            Assert.True(ex.CreateBZipArchive(base, o("exe.bz2")).Succes)
            Assert.True(ex.CreateGZipArchive(base, o("exe.gz")).Succes)

            For Each name As String In {"arc.zip", "arc.tar", "packed.tar", "exe.zip", "exe.tar"}
                Dim x As String = Unpack(h, o(name))
                Assert.True(x IsNot Nothing, name & " refused by the Debian tool")
                Assert.True(ArchCryptHost.SameBytes(a, IO.Path.Combine(x, "a.txt")), name & ": a.txt")
                Assert.True(ArchCryptHost.SameBytes(b, IO.Path.Combine(x, "sub", "b.bin")), name & ": sub/b.bin")
            Next
            ' A base folder given without its trailing separator gives the same member names.
            Dim names As String = Nothing
            ArchCryptHost.Tool("tar", "-tf """ & o("nosep.tar") & """", names)
            Assert.Equal("a.txt" & vbLf & "sub/b.bin" & vbLf, names)
            Assert.True(ArchCryptHost.SameBytes(a, Decompress("bzip2", o("arc.bz"))), "arc.bz")
            Assert.True(ArchCryptHost.SameBytes(a, Decompress("gzip", o("arc.gz"))), "arc.gz")
            Assert.True(ArchCryptHost.SameBytes(a, Decompress("bzip2", o("exe.bz2"))), "exe.bz2")
            Assert.True(ArchCryptHost.SameBytes(a, Decompress("gzip", o("exe.gz"))), "exe.gz")

            Dim plain As Byte() = IO.File.ReadAllBytes(b)
            IO.File.WriteAllBytes(o("bytes.gz"), New Archive.Compressions().CompressByteArray(plain))
            Assert.True(ArchCryptHost.SameBytes(b, Decompress("gzip", o("bytes.gz"))), "CompressByteArray")
        End Using
    End Sub

    <Fact>
    Public Sub G17_WholeAndSelectedExtraction_GiveBackTheSameBytesAndFolders()
        Using h As New ArchCryptHost()
            Dim a As String = Nothing, b As String = Nothing, subDir As String = Nothing
            Dim src As String = MakeTree(h, a, b, subDir)
            Dim d As String = ToolArchives(h, src)
            Dim t As String = IO.Path.Combine(d, "t")
            Dim x As Func(Of String, String) = Function(n) h.Dir("out-" & n)

            Dim arc As New Archives()
            Assert.True(arc.DecompressEntireArchive(t & ".zip", x("arc")))
            Assert.True(arc.DecompressEntireArchive(t & ".tar", x("arc")))
            Assert.True(arc.DecompressEntireArchive(t & ".bz", x("arc")))
            Assert.True(arc.DecompressEntireArchive(t & ".bz2", x("arcbz2")))
            Assert.True(arc.DecompressEntireArchive(t & ".gz", x("arc")))
            Assert.True(ArchCryptHost.SameBytes(a, IO.Path.Combine(x("arc"), "t", "a.txt")), "Archives zip a.txt")
            Assert.True(ArchCryptHost.SameBytes(b, IO.Path.Combine(x("arc"), "t", "sub", "b.bin")), "Archives zip sub/b.bin")
            Assert.True(ArchCryptHost.SameBytes(b, IO.Path.Combine(x("arc"), "sub", "b.bin")), "Archives tar sub/b.bin")
            Assert.True(ArchCryptHost.SameBytes(a, IO.Path.Combine(x("arc"), "t.bz_extracted")), "Archives bz")
            Assert.True(ArchCryptHost.SameBytes(a, IO.Path.Combine(x("arcbz2"), "t.bz_extracted")), "Archives bz2")
            Assert.True(ArchCryptHost.SameBytes(a, IO.Path.Combine(x("arc"), "t.gz_extracted")), "Archives gz")

            ' Selected entries: the rows of the listing the user picked.
            Assert.True(arc.ListZipArchiveToLister(t & ".zip"))
            arc.FilesList = arc.FilesList.Where(Function(r) r.Text = "b.bin").ToArray()
            arc.DecompressSingleFiles(t & ".zip", x("arcone"))
            Assert.True(ArchCryptHost.SameBytes(b, IO.Path.Combine(x("arcone"), "sub", "b.bin")), "DecompressSingleFiles")
            Assert.Equal(1, IO.Directory.GetFiles(x("arcone"), "*", IO.SearchOption.AllDirectories).Length)
            ' A .tar is read as TAR; its rows come from the host (Archives lists only ZIPs).
            arc.FilesList = {New ListViewItem("b.bin") With {.Tag = New GaltaRel.Helper.ShellFileInfo With {.Path = "sub/b.bin"}}}
            arc.DecompressSingleFiles(t & ".tar", x("arctar"))
            Assert.True(ArchCryptHost.SameBytes(b, IO.Path.Combine(x("arctar"), "sub", "b.bin")), "DecompressSingleFiles tar")

            Dim ex As New Archive.Executors()
            Assert.True(ex.Unzip(t & ".zip", x("exe")))
            Assert.True(ex.UnTar(t & ".tar", x("exetar")))
            ex.Unbzip(t & ".bz2", x("exebz"))
            ex.UnGzip(t & ".gz", x("exegz"))
            For Each dir As String In {IO.Path.Combine(x("exe"), "t"), IO.Path.Combine(x("exetar"), "t")}
                Assert.True(ArchCryptHost.SameBytes(a, IO.Path.Combine(dir, "a.txt")), dir & " a.txt")
                Assert.True(ArchCryptHost.SameBytes(b, IO.Path.Combine(dir, "sub", "b.bin")), dir & " sub/b.bin")
            Next
            Assert.True(ArchCryptHost.SameBytes(a, IO.Path.Combine(x("exebz"), "t")), "Unbzip")
            Assert.True(ArchCryptHost.SameBytes(a, IO.Path.Combine(x("exegz"), "t")), "UnGzip")

            ArchCryptHost.SelectNames("sub/b.bin")
            Assert.True(ex.UnzipSingleFiles(t & ".zip", x("one"), "", False))
            ArchCryptHost.SelectNames("a.txt")
            Assert.True(ex.UnTarSingleFiles(t & ".tar", x("onetar"), "", False))
            Assert.True(ArchCryptHost.SameBytes(b, IO.Path.Combine(x("one"), "sub", "b.bin")), "UnzipSingleFiles")
            Assert.False(IO.File.Exists(IO.Path.Combine(x("one"), "a.txt")), "UnzipSingleFiles took an unselected entry")
            Assert.True(ArchCryptHost.SameBytes(a, IO.Path.Combine(x("onetar"), "t", "a.txt")), "UnTarSingleFiles")
            Assert.False(IO.Directory.Exists(IO.Path.Combine(x("onetar"), "t", "sub")), "UnTarSingleFiles took an unselected entry")
            ' With a BasePath (the archive folder the user is browsing) the entry lands below it.
            ArchCryptHost.SelectNames("sub/deep/c.txt")
            Assert.True(ex.UnzipSingleFiles(t & ".zip", x("base"), "sub", False))
            Assert.True(ex.UnTarSingleFiles(t & ".tar", x("basetar"), "sub", False))
            Assert.True(IO.File.Exists(IO.Path.Combine(x("base"), "deep", "c.txt")), "UnzipSingleFiles with a BasePath")
            Assert.True(IO.File.Exists(IO.Path.Combine(x("basetar"), "t", "deep", "c.txt")), "UnTarSingleFiles with a BasePath")
        End Using
    End Sub

    <Fact>
    Public Sub G18_ZipAndTarListings_GiveRowsSizesAndFolderTree()
        Using h As New ArchCryptHost()
            Dim a As String = Nothing, b As String = Nothing, subDir As String = Nothing
            Dim src As String = MakeTree(h, a, b, subDir)
            Dim t As String = IO.Path.Combine(ToolArchives(h, src), "t")
            Dim names As Func(Of IEnumerable(Of Object), String) =
                Function(rows) String.Join(",", rows.Select(Function(r) CType(CType(r, Object).Tag, GaltaRel.Helper.ShellFileInfo).Path))
            Dim size As Func(Of ListViewItem, Object) = Function(r) CType(r.Tag, GaltaRel.Helper.ShellFileInfo).Data1

            Dim arc As New Archives()
            Assert.True(arc.ListZipArchiveToLister(t & ".zip"))
            Assert.Equal("a.txt,sub/,sub/b.bin,sub/deep/,sub/deep/c.txt", names(arc.FilesList))
            Assert.Equal(3000L, CLng(size(arc.FilesList(2))))
            Assert.Equal("b.bin", arc.FilesList(2).Text)

            For Each tar As Boolean In {False, True}
                Dim lister As New Archive.ArchiveLister()
                If tar Then
                    Assert.True(lister.ListTarArchiveToLister(t & ".tar", False))
                Else
                    Assert.True(lister.ListZipArchiveToLister(t & ".zip", False, False))
                End If
                Dim kind As String = If(tar, "tar ", "zip ")
                Assert.True(lister.ListZipPathsTree(""))
                Assert.Equal(kind & "sub/,a.txt", kind & names(lister.FilesListCombined))
                Assert.True(lister.ListZipPathsTree("sub"))
                Assert.Equal(kind & "sub/deep/,sub/b.bin", kind & names(lister.FilesListCombined))
                Assert.Equal(3000L, CLng(size(lister.FilesListCombined(1))))
                Assert.True(lister.ListZipPathsNodesTree("sub"))
                Assert.Equal(kind & "deep,b.bin", kind & String.Join(",", lister.FilesListNodesCombined.Select(Function(n) n.Text)))
                Assert.Equal(1, lister.FilesListNodesCombined(0).Nodes.Count)
                lister.TraverseArchiveFolder("sub", True)
                Assert.Equal(kind & "sub/,sub/deep/,sub/b.bin,sub/deep/c.txt", kind & String.Join(",", GaltaRel.Helper.cFilesCol.Cast(Of String)()))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub G19_EditAndTestZip_AddCopyFolderDelete()
        Using h As New ArchCryptHost()
            Dim a As String = Nothing, b As String = Nothing, subDir As String = Nothing
            Dim src As String = MakeTree(h, a, b, subDir)
            Dim t As String = IO.Path.Combine(ToolArchives(h, src), "t")
            Dim edit As String = IO.Path.Combine(h.Root, "edit.zip")
            IO.File.Copy(t & ".zip", edit)
            Dim more As String = h.Dir("more")
            Dim n As String = h.MakeFile("more/new.txt", 700, 4)
            Dim emptyDir As String = h.Dir("more/empty")

            Dim ex As New Archive.Executors()
            ArchCryptHost.SelectNames(n, emptyDir)
            ' A file another program holds open for reading is still added.
            Using held As New IO.FileStream(n, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                Assert.True(ex.AddSingleFilesToZipArchive(edit, "", more & IO.Path.DirectorySeparatorChar, "in"))
            End Using
            ArchCryptHost.SelectNames("sub/b.bin", "sub/deep/")
            Assert.True(ex.UnzipSingleFilesToArchive(t & ".zip", edit, "", "", "sub", "copied"))
            ' The target archive is closed afterwards, so it opens with no sharing.
            Using New IO.FileStream(edit, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
            End Using
            Assert.True(ex.CreateFolderZipArchive(edit, "", "in", "made"))
            ArchCryptHost.SelectNames("a.txt")
            Assert.True(ex.DeleteSingleFilesFromZipArchive(edit, "").Succes)

            Dim listing As String = Nothing
            Assert.Equal(0, ArchCryptHost.Tool("unzip", "-Z1 """ & edit & """", listing))
            Assert.Equal("copied/b.bin,copied/deep/,copied/deep/c.txt,in/empty/,in/made/,in/new.txt,sub/,sub/b.bin,sub/deep/,sub/deep/c.txt",
                         String.Join(",", listing.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).OrderBy(Function(e) e, StringComparer.Ordinal)))
            Dim x As String = Unpack(h, edit)
            Assert.True(ArchCryptHost.SameBytes(n, IO.Path.Combine(x, "in", "new.txt")), "added")
            Assert.True(ArchCryptHost.SameBytes(b, IO.Path.Combine(x, "copied", "b.bin")), "copied")

            Assert.True(ex.TestZipArchive(edit), "sound ZIP")
            Dim damaged As String = IO.Path.Combine(h.Root, "damaged.zip")
            Dim bytes As Byte() = IO.File.ReadAllBytes(t & ".zip")
            For i As Integer = 200 To 260 : bytes(i) = CByte(bytes(i) Xor &HFF) : Next
            IO.File.WriteAllBytes(damaged, bytes)
            Assert.False(ex.TestZipArchive(damaged), "damaged ZIP")

            Assert.Equal(Archive.ArchHelper.ArchType.GZIP, Archive.ArchHelper.GetArchType("x.tar.gz"))
            Assert.Equal(Archive.ArchHelper.ArchType.BZIP2, Archive.ArchHelper.GetArchType("x.BZ"))
            Assert.Equal(Archive.ArchHelper.ArchType.BZIP2, Archive.ArchHelper.GetArchType("x.tar.bz2"))
            Assert.Equal(Archive.ArchHelper.ArchType.TAR, Archive.ArchHelper.GetArchType("x.tar"))
        End Using
    End Sub

    <Fact>
    Public Sub CreateZip_FileOf20MiBOrMore_IsWhole()
        Using h As New ArchCryptHost()
            Dim big As String = h.MakeFile("src/big.bin", 20 * 1024 * 1024 + 1)
            ArchCryptHost.SelectNames(big)
            Dim zip As String = IO.Path.Combine(h.Root, "big.zip")
            Call New Archives().CreateZipArchive(h.Dir("src") & IO.Path.DirectorySeparatorChar, zip)
            Dim x As String = Unpack(h, zip)
            Assert.True(x IsNot Nothing, "unzip refused the archive")
            Assert.True(ArchCryptHost.SameBytes(big, IO.Path.Combine(x, "big.bin")))
        End Using
    End Sub

    <Fact>
    Public Sub PasswordZip_ExtractedWithTheHostsPassword_WrongOneRefused()
        Using h As New ArchCryptHost()
            Dim a As String = Nothing, b As String = Nothing, subDir As String = Nothing
            Dim base As String = MakeTree(h, a, b, subDir)
            Dim zip As String = IO.Path.Combine(h.Root, "locked.zip")
            Dim copy As String = IO.Path.Combine(h.Root, "copy.zip")
            Dim ex As New Archive.Executors()
            ArchCryptHost.SelectShell(a)
            Assert.True(ex.CreateZipArchive(base, copy).Succes)
            h.SetOption("Archiver\ZIP\ZIPPassword", "ZIPUsePass", "True")
            Archives.CurrentPassword = "s3cret-pass"
            ArchCryptHost.SelectShell(a, b)
            Assert.True(ex.CreateZipArchive(base, zip).Succes)
            Assert.Equal(0, ArchCryptHost.Tool("unzip", "-t -P s3cret-pass """ & zip & """"))

            ' Each extraction asks the host for the password ("passarch").
            h.ArchPassword = "wrong-pass"
            Assert.False(ex.Unzip(zip, h.Dir("bad")))
            h.ArchPassword = "s3cret-pass"
            Assert.True(ex.Unzip(zip, h.Dir("good")))
            Assert.True(ArchCryptHost.SameBytes(b, IO.Path.Combine(h.Root, "good", "locked", "sub", "b.bin")), "Unzip")
            ArchCryptHost.SelectNames("sub/b.bin")
            Assert.True(ex.UnzipSingleFiles(zip, h.Dir("one"), "", False), "UnzipSingleFiles")
            Assert.True(ArchCryptHost.SameBytes(b, IO.Path.Combine(h.Root, "one", "sub", "b.bin")), "UnzipSingleFiles bytes")
            ' "cancel" stops before any try with it as the password.
            h.ArchPassword = "cancel"
            h.Seen.Clear()
            Assert.False(ex.UnzipSingleFiles(zip, h.Dir("cancelled"), "", False), "UnzipSingleFiles cancel")
            Assert.DoesNotContain(h.Seen, Function(e) e.StartsWith("ErrorMessage"))
            h.ArchPassword = "s3cret-pass"
            ' Copying into another ZIP takes the source's password as an argument.
            ArchCryptHost.SelectNames("sub/b.bin")
            Assert.True(ex.UnzipSingleFilesToArchive(zip, copy, "s3cret-pass", "", "", ""), "UnzipSingleFilesToArchive")
            Assert.True(ArchCryptHost.SameBytes(b, IO.Path.Combine(Unpack(h, copy), "sub", "b.bin")), "UnzipSingleFilesToArchive bytes")
        End Using
    End Sub

    <Fact>
    Public Sub StreamedZip_EntriesWithoutSizes_AreExtracted()
        Using h As New ArchCryptHost()
            Dim a As String = Nothing, b As String = Nothing, subDir As String = Nothing
            Dim src As String = MakeTree(h, a, b, subDir)
            ' Written to a pipe, so every entry's sizes follow its data (a data descriptor).
            Dim zip As String = IO.Path.Combine(h.Root, "streamed.zip")
            Dim py As String = "import zipfile,sys,os;os.chdir('" & src & "');z=zipfile.ZipFile(sys.stdout.buffer,'w',zipfile.ZIP_DEFLATED);[z.write(n) for n in ('a.txt','sub/b.bin')];z.close()"
            Assert.Equal(0, ArchCryptHost.Tool("sh", "-c ""python3 -c \""" & py & "\"" | cat > '" & zip & "'"""))
            Dim ex As New Archive.Executors()
            Assert.True(ex.Unzip(zip, h.Dir("all")), "Unzip failed")
            Assert.True(ArchCryptHost.SameBytes(b, IO.Path.Combine(h.Root, "all", "streamed", "sub", "b.bin")), "Unzip")
            ArchCryptHost.SelectNames("sub/b.bin")
            Assert.True(ex.UnzipSingleFiles(zip, h.Dir("one"), "", False), "UnzipSingleFiles failed")
            Assert.True(ArchCryptHost.SameBytes(b, IO.Path.Combine(h.Root, "one", "sub", "b.bin")), "UnzipSingleFiles")
            Dim target As String = IO.Path.Combine(h.Root, "target.zip")
            IO.File.Copy(IO.Path.Combine(ToolArchives(h, src), "t.zip"), target)
            ArchCryptHost.SelectNames("sub/b.bin")
            Assert.True(ex.UnzipSingleFilesToArchive(zip, target, "", "", "", "copied"), "UnzipSingleFilesToArchive failed")
            Assert.True(ArchCryptHost.SameBytes(b, IO.Path.Combine(Unpack(h, target), "copied", "sub", "b.bin")), "UnzipSingleFilesToArchive")
        End Using
    End Sub

    <Fact>
    Public Sub Unzip_OverwriteAnswers_FolderNoStops_FileNoKeepsBoth_CancelStops()
        Using h As New ArchCryptHost()
            Dim a As String = Nothing, b As String = Nothing, subDir As String = Nothing
            Dim src As String = MakeTree(h, a, b, subDir)
            Dim zip As String = IO.Path.Combine(ToolArchives(h, src), "t.zip")
            Dim d As String = h.Dir("out")
            Dim ex As New Archive.Executors()
            Assert.True(ex.Unzip(zip, d), "first extraction")
            Dim at As String = IO.Path.Combine(d, "t", "a.txt")
            IO.File.WriteAllText(at, "old")

            h.Boxes.Answers.Enqueue(DialogResult.No)
            Assert.False(ex.Unzip(zip, d), "No to the existing folder")
            For Each answer In {DialogResult.Yes, DialogResult.No, DialogResult.Cancel} : h.Boxes.Answers.Enqueue(answer) : Next
            Assert.False(ex.Unzip(zip, d), "Cancel at sub/b.bin")
            Assert.Equal(4, h.Boxes.Texts.Count)
            Assert.Equal("old", IO.File.ReadAllText(at))
            Assert.True(ArchCryptHost.SameBytes(a, IO.Path.Combine(d, "t", "a 2.txt")), "No keeps both")
            Assert.False(IO.File.Exists(IO.Path.Combine(d, "t", "sub", "b 2.bin")))
        End Using
    End Sub

    <Fact>
    Public Sub SelectedExtractionAndAdding_HostAnswers_NoKeepsBoth_CancelStops_YesReplaces()
        Using h As New ArchCryptHost()
            Dim a As String = Nothing, b As String = Nothing, subDir As String = Nothing
            Dim src As String = MakeTree(h, a, b, subDir)
            Dim zip As String = IO.Path.Combine(ToolArchives(h, src), "t.zip")
            Dim d As String = h.Dir("out")
            Dim ex As New Archive.Executors()
            Dim target As String = IO.Path.Combine(d, "a.txt")
            IO.File.WriteAllText(target, "old")
            ArchCryptHost.SelectNames("a.txt")
            h.MesAnswer = SoftFunctions.MessageResponsesEnum.No
            Assert.True(ex.UnzipSingleFiles(zip, d, "", False))
            Assert.True(ArchCryptHost.SameBytes(a, IO.Path.Combine(d, "a 2.txt")), "No keeps both")
            h.MesAnswer = SoftFunctions.MessageResponsesEnum.Cancel
            Assert.False(ex.UnzipSingleFiles(zip, d, "", False), "Cancel")
            Assert.Equal("old", IO.File.ReadAllText(target))
            h.MesAnswer = SoftFunctions.MessageResponsesEnum.Yes
            Assert.True(ex.UnzipSingleFiles(zip, d, "", False))
            Assert.True(ArchCryptHost.SameBytes(a, target), "Yes replaces")
            ' With the overwrite option on, an existing file is replaced without a question.
            h.SetOption("Archiver\ArchiveGeneral\GenDecompression", "Overwrite", "True")
            IO.File.WriteAllText(target, "old")
            Assert.True(ex.UnzipSingleFiles(zip, d, "", False))
            Assert.True(ArchCryptHost.SameBytes(a, target), "the overwrite option replaces")

            ' Adding a file whose entry exists: No leaves the entry, Yes replaces it.
            Dim newer As String = h.Dir("newer")
            IO.File.WriteAllText(IO.Path.Combine(newer, "a.txt"), "newer")
            ArchCryptHost.SelectNames(IO.Path.Combine(newer, "a.txt"))
            For Each answer In {SoftFunctions.MessageResponsesEnum.No, SoftFunctions.MessageResponsesEnum.Yes}
                h.MesAnswer = answer
                Assert.True(ex.AddSingleFilesToZipArchive(zip, "", newer & IO.Path.DirectorySeparatorChar, ""))
                Dim text As String = Nothing
                ArchCryptHost.Tool("unzip", "-p """ & zip & """ a.txt", text)
                Assert.Equal(answer = SoftFunctions.MessageResponsesEnum.Yes, text = "newer")
            Next
            Assert.Equal(5, h.Seen.Where(Function(e) e.StartsWith("DoDialog:mymess")).Count())
        End Using
    End Sub

    ''' <summary>keep.txt (500 B), skip.tmp (500 B), .hidden.txt (500 B), big.bin (3 KiB), tiny.txt (10 B), old.txt (500 B, written in 2000).</summary>
    Private Shared Function FilterTree(ByVal h As ArchCryptHost) As String
        For Each f As String In {"keep.txt", "skip.tmp", ".hidden.txt", "old.txt"}
            h.MakeFile("flt/" & f, 500)
        Next
        h.MakeFile("flt/big.bin", 3072)
        h.MakeFile("flt/tiny.txt", 10)
        Dim dir As String = h.Dir("flt")
        IO.File.SetLastWriteTime(IO.Path.Combine(dir, "old.txt"), New Date(2000, 1, 1))
        Return dir
    End Function

    <Fact>
    Public Sub Filters_CompressionOptions_ExcludeByMaskHiddenDateAndSize()
        Using h As New ArchCryptHost()
            Dim dir As String = FilterTree(h)
            Const K As String = "Archiver\ArchiveGeneral\GenCompression"
            h.SetOption(K, "ExcludeFilesCompress0", "True")
            h.SetOption(K, "ExcludeFilesCompress1", "*.TMP;*.bak")
            h.SetOption(K & "\ExcludeSizeCompress", "SizeLargerCompress0", "True")
            h.SetOption(K & "\ExcludeSizeCompress", "SizeLargerCompress1", "2")
            h.SetOption(K & "\ExcludeSizeCompress", "SizeLargerCompress2", "KB")
            h.SetOption(K & "\ExcludeSizeCompress", "SizeSmallerCompress0", "True")
            h.SetOption(K & "\ExcludeSizeCompress", "SizeSmallerCompress1", "100")
            h.SetOption(K & "\ExcludeSizeCompress", "SizeSmallerCompress2", "B")
            h.SetOption(K & "\ExcludeDateCompress", "BeforeDateCompress0", "True")
            h.SetOption(K & "\ExcludeDateCompress", "BeforeDateCompress1", New Date(2010, 1, 1))
            h.SetOption(K & "\ExcludeDateCompress", "BeforeDateCompress2", "Modif")
            Dim all As String() = IO.Directory.GetFiles(dir)
            Dim ex As New Archive.Executors()
            Dim entries As Func(Of String, String) =
                Function(archive)
                    Dim listing As String = Nothing
                    ArchCryptHost.Tool("unzip", "-Z1 """ & archive & """", listing)
                    Return String.Join(",", listing.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).OrderBy(Function(e) e, StringComparer.Ordinal))
                End Function

            ArchCryptHost.SelectShell(all)
            Assert.True(ex.CreateZipArchive(dir, IO.Path.Combine(h.Root, "f.zip")).Succes)
            Assert.Equal("keep.txt", entries(IO.Path.Combine(h.Root, "f.zip")))

            h.SetOption(K, "IncludehiddenCompress", "True")
            h.SetOption(K, "ExcludeFilesCompress0", "False")
            h.SetOption(K & "\ExcludeDateCompress", "BeforeDateCompress0", "False")
            ArchCryptHost.SelectShell(all)
            Assert.True(ex.CreateZipArchive(dir, IO.Path.Combine(h.Root, "g.zip")).Succes)
            Assert.Equal(".hidden.txt,keep.txt,old.txt,skip.tmp", entries(IO.Path.Combine(h.Root, "g.zip")))
        End Using
    End Sub

    <Fact>
    Public Sub Filters_DecompressionOptions_ExcludeByMaskDateSizeAndSkipOlder()
        Using h As New ArchCryptHost()
            Dim dir As String = FilterTree(h)
            Dim zip As String = IO.Path.Combine(h.Root, "f.zip")
            Dim py As String = "import zipfile,os;os.chdir('" & dir & "');z=zipfile.ZipFile('" & zip & "','w');[z.write(n) for n in sorted(os.listdir('.'))];z.close()"
            Assert.Equal(0, ArchCryptHost.Tool("python3", "-c """ & py & """"))
            Const K As String = "Archiver\ArchiveGeneral\GenDecompression"
            h.SetOption(K, "ExcludeFilesDecompress0", "True")
            h.SetOption(K, "ExcludeFilesDecompress1", "*.tmp;.h*")
            h.SetOption(K & "\ExcludeSizeDecompress", "SizeLargerDecompress0", "True")
            h.SetOption(K & "\ExcludeSizeDecompress", "SizeLargerDecompress1", "2")
            h.SetOption(K & "\ExcludeSizeDecompress", "SizeLargerDecompress2", "KB")
            h.SetOption(K & "\ExcludeSizeDecompress", "SizeSmallerDecompress0", "True")
            h.SetOption(K & "\ExcludeSizeDecompress", "SizeSmallerDecompress1", "100")
            h.SetOption(K & "\ExcludeSizeDecompress", "SizeSmallerDecompress2", "B")
            h.SetOption(K & "\ExcludeDateDecompress", "BeforeDateDecompress0", "True")
            h.SetOption(K & "\ExcludeDateDecompress", "BeforeDateDecompress1", New Date(2010, 1, 1))
            Dim ex As New Archive.Executors()
            Dim names As Func(Of String, String) =
                Function(d) String.Join(",", IO.Directory.GetFiles(d).Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(e) e, StringComparer.Ordinal))
            ArchCryptHost.SelectNames("keep.txt", "skip.tmp", "big.bin", "tiny.txt", "old.txt")
            Assert.True(ex.UnzipSingleFiles(zip, h.Dir("s"), "", False))
            Assert.Equal("keep.txt", names(IO.Path.Combine(h.Root, "s")))

            ' An entry older than the file it would replace is skipped without a question.
            h.SetOption(K, "SkipIfOlder", "True")
            Dim kept As String = IO.Path.Combine(h.Root, "s", "keep.txt")
            IO.File.WriteAllText(kept, "newer")
            IO.File.SetLastWriteTime(kept, Date.Now.AddDays(1))
            ArchCryptHost.SelectNames("keep.txt")
            Assert.True(ex.UnzipSingleFiles(zip, h.Dir("s"), "", False))
            Assert.Equal("newer", IO.File.ReadAllText(kept))
            Assert.Equal("keep.txt", names(IO.Path.Combine(h.Root, "s")))
            Assert.DoesNotContain(h.Seen, Function(e) e.StartsWith("DoDialog:mymess"))
        End Using
    End Sub

End Class
