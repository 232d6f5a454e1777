Public Class FilesTests

    Private Shared ReadOnly TrashFolder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Trash", "files")

    <Fact>
    Public Sub G1_DeleteRecycleAndCollectionDeleteReportedByEvent()
        Using h As New FileJobsHost
            Dim a = h.MakeFile("a.txt"), b = h.MakeFile("recycled-" & Guid.NewGuid().ToString("N") & ".txt"), c = h.MakeFile("c.txt")
            Assert.True(Files.Action.PribenixShellDelete(a, FileIO.RecycleOption.DeletePermanently, False, False))
            Assert.False(IO.File.Exists(a))
            Assert.True(Files.Action.PribenixShellDelete(b, FileIO.RecycleOption.SendToRecycleBin, False, False))
            Assert.False(IO.File.Exists(b))
            Assert.True(IO.File.Exists(IO.Path.Combine(TrashFolder, IO.Path.GetFileName(b))))
            GaltaRel.Helper.cFilesCol.Add(c)
            Assert.True(Files.Action.PribenixShellDelete(True, FileIO.RecycleOption.DeletePermanently))
            Assert.Equal("Action|12|FileDelete|False", h.WaitFor("FileDelete"))
            Assert.False(IO.File.Exists(c))
        End Using
    End Sub

    <Fact>
    Public Sub G1_EraseByWildcardKillAndShred()
        Using h As New FileJobsHost
            Dim keep = h.MakeFile("sub/keep.txt"), tmp = h.MakeFile("sub/deep/x.tmp"), bak = h.MakeFile("y.bak")
            GaltaRel.Helper.cFilesCol.Add(h.Folder)
            Assert.True(Files.Action.DeleteWildcardFiles("tmp^bak", FileIO.RecycleOption.DeletePermanently))
            Assert.NotNull(h.WaitFor("FileDelete"))
            Assert.False(IO.File.Exists(tmp))
            Assert.False(IO.File.Exists(bak))
            Assert.True(IO.File.Exists(keep))

            Dim ro = h.MakeFile("ro.dat")
            IO.File.SetAttributes(ro, IO.FileAttributes.ReadOnly)
            Files.Action.KillFiles(ro, True)
            Assert.False(IO.File.Exists(ro))

            Dim s = h.MakeFile("s.dat", 3000)
            Assert.True(New Files.Action().Shred(s, False, False))
            Assert.False(IO.File.Exists(s))
        End Using
    End Sub

    <Fact>
    Public Sub G2_CopyAndMoveBothFormsAndBinaryCopy()
        Using h As New FileJobsHost
            Dim a = h.MakeFile("a.txt"), dest = IO.Path.Combine(h.Folder, "dest"), moved = IO.Path.Combine(h.Folder, "moved")
            Assert.True(Files.Action.PribenixShellCopyMove(a, dest, Files.Action.pribenixCopyMethod.sCopy, False, False, False))
            Assert.True(IO.File.Exists(IO.Path.Combine(dest, "a.txt")))
            Assert.True(IO.File.Exists(a))
            GaltaRel.Helper.cFilesCol.Add(a)
            Assert.True(Files.Action.PribenixShellCopyMove(True, moved, Files.Action.pribenixCopyMethod.sMove))
            Assert.Equal("Action|12|FileCopy|False", h.WaitFor("FileCopy"))
            Assert.False(IO.File.Exists(a))
            Assert.True(IO.File.Exists(IO.Path.Combine(moved, "a.txt")))

            Dim src = h.MakeFile("b.bin", 5000), copy = IO.Path.Combine(h.Folder, "out", "b.bin")
            IO.File.SetLastWriteTime(src, #2001-02-03 04:05:06#)
            Assert.True(Files.Action.BinaryReadWrite(src, copy, False, False, False))
            Assert.Equal(IO.File.ReadAllBytes(src), IO.File.ReadAllBytes(copy))
            Assert.Equal(#2001-02-03 04:05:06#, IO.File.GetLastWriteTime(copy))
        End Using
    End Sub

    <Fact>
    Public Sub AsyncDeleteAndCopyOfAMissingFile_StillReportTheirCompletionAsFailed()
        Using h As New FileJobsHost
            Dim missing = IO.Path.Combine(h.Folder, "missing.txt")
            Assert.True(Files.Action.PribenixShellDelete(missing, FileIO.RecycleOption.DeletePermanently, False, True))
            Assert.Equal("Action|12|FileDelete|True", h.WaitFor("FileDelete"))
            Assert.True(Files.Action.PribenixShellCopyMove(missing, IO.Path.Combine(h.Folder, "dest"), Files.Action.pribenixCopyMethod.sCopy, False, False, True))
            Assert.Equal("Action|12|FileCopy|True", h.WaitFor("FileCopy"))
        End Using
    End Sub

    <Fact>
    Public Sub PasteCopyRenamesOnCollisionWhilePlainCopyOverwrites()
        Using h As New FileJobsHost
            Dim a = h.MakeFile("a.txt", 10), dest = IO.Path.Combine(h.Folder, "dest")
            Dim old = IO.Path.Combine(dest, "a.txt")
            IO.Directory.CreateDirectory(dest)
            IO.File.WriteAllText(old, "old")
            Assert.True(Files.Action.PribenixShellCopyMove(a, dest, Files.Action.pribenixCopyMethod.sPasteCopy, False, False, False))
            Assert.Equal("old", IO.File.ReadAllText(old))
            Assert.Equal(2, IO.Directory.GetFiles(dest).Length)
            Assert.True(Files.Action.PribenixShellCopyMove(a, dest, Files.Action.pribenixCopyMethod.sCopy, False, False, False))
            Assert.Equal(IO.File.ReadAllBytes(a), IO.File.ReadAllBytes(old))
        End Using
    End Sub

    <Fact>
    Public Sub BinaryReadWrite_ReadOnlyTargetRefusedAndLoggedUnlessOverwriteAllowed()
        Using h As New FileJobsHost
            Dim src = h.MakeFile("src.bin", 300), target = h.MakeFile("target.bin", 10)
            IO.File.SetAttributes(target, IO.FileAttributes.ReadOnly)
            Dim rows = Files.Action.ActionLogTable.Rows.Count
            Assert.False(Files.Action.BinaryReadWrite(src, target, False, False, False))
            Assert.Equal(rows, Files.Action.ActionLogTable.Rows.Count)
            Assert.True(Files.Action.BinaryReadWrite(src, target, False, False, True))
            Assert.Equal(10, New IO.FileInfo(target).Length)
            Assert.Equal(rows + 1, Files.Action.ActionLogTable.Rows.Count)
            Dim row = CType(Files.Action.ActionLogTable.Rows(rows), HelperTables.ActionStatusRow)
            Assert.Equal(src, row.SourceFile)
            Assert.Equal(target, row.TargetFile)

            Assert.True(Files.Action.BinaryReadWrite(src, target, False, True, True))
            Assert.Equal(IO.File.ReadAllBytes(src), IO.File.ReadAllBytes(target))
            Assert.True(New IO.FileInfo(target).IsReadOnly)
        End Using
    End Sub

    <Fact>
    Public Sub BinaryReadWrite_WriteErrorFailsAndLeavesTheSourceClosed()
        Using h As New FileJobsHost
            ' /dev/full refuses every write as a full disk does: a large block fails in the loop, a
            ' small one when the target is flushed.
            For Each size In {5000, 1000}
                Dim src = h.MakeFile("src" & size & ".bin", size)
                Assert.False(Files.Action.BinaryReadWrite(src, "/dev/full", False, False, False))
                FileJobsHost.AssertNotOpen(src)
                Assert.Equal(0, FileJobsHost.OpenHandles("/dev/full"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub AsyncCopies_ANewJobTakesAnIdleSlotAndEveryJobReportsItsEnd()
        Using h As New FileJobsHost
            ' Each source is a FIFO, so its copy job runs until the test opens the FIFO for writing.
            Dim fifo = Function(n As String)
                           Dim p = IO.Path.Combine(h.Folder, n)
                           Process.Start("mkfifo", "'" & p & "'").WaitForExit()
                           Return p
                       End Function
            Dim copy = Sub(p As String) Assert.True(Files.Action.PribenixShellCopyMove(p, IO.Path.Combine(h.Folder, "dest"), Files.Action.pribenixCopyMethod.sCopy, False, False, True))
            Dim release = Sub(p As String) Assert.True(Threading.Tasks.Task.Run(Sub() Call New IO.FileStream(p, IO.FileMode.Open, IO.FileAccess.Write).Dispose()).Wait(10000))
            Dim f1 = fifo("f1"), f2 = fifo("f2"), f3 = fifo("f3"), f4 = fifo("f4")
            copy(f1) : copy(f2)
            release(f1) : Assert.NotNull(h.WaitFor("FileCopy", count:=1))
            ' f2's job still runs; f3's and then f4's must not take its slot.
            copy(f3)
            release(f3) : Assert.NotNull(h.WaitFor("FileCopy", count:=2))
            copy(f4)
            release(f2) : Assert.NotNull(h.WaitFor("FileCopy", count:=3))
            release(f4) : Assert.NotNull(h.WaitFor("FileCopy", count:=4))
        End Using
    End Sub

    <Fact>
    Public Sub CheckActionStatusAndIsPermission_RefuseWithoutAclsAndLogTheItem()
        Using h As New FileJobsHost
            Dim f = h.MakeFile("f.txt"), ro = h.MakeFile("ro.txt")
            IO.File.SetAttributes(ro, IO.FileAttributes.ReadOnly)
            Dim rows = Files.Action.ActionLogTable.Rows.Count
            Assert.False(Files.Action.CheckActionStatus(f, Files.Action.pribenixCopyMethod.sDelete, False))
            Assert.False(Files.Action.CheckActionStatus(ro, Files.Action.pribenixCopyMethod.sCopy, False))
            Dim deleted = CType(Files.Action.ActionLogTable.Rows(rows), HelperTables.ActionStatusRow)
            Dim copied = CType(Files.Action.ActionLogTable.Rows(rows + 1), HelperTables.ActionStatusRow)
            Assert.Equal({f, "", "f.txt"}, {deleted.SourceFile, deleted.TargetFile, deleted.FileName})
            Assert.NotEqual("", deleted.Status)
            Assert.Equal({"", ro, "File is read only"}, {copied.SourceFile, copied.TargetFile, copied.Status})
            Assert.NotNull(h.WaitFor("Warning|150", 0))

            Assert.False(Folders.IsPermission(h.Folder))
            Assert.NotNull(h.WaitFor("Errors|150", 0))
        End Using
    End Sub

    <Fact>
    Public Sub G3_RenameAndRenameUnicode()
        Using h As New FileJobsHost
            Dim a = h.MakeFile("a.txt"), b = IO.Path.Combine(h.Folder, "b.txt"), u = IO.Path.Combine(h.Folder, "zażółć ĘŁ.txt")
            Assert.True(Files.Action.PribenixShellRename(a, b))
            Assert.False(IO.File.Exists(a))
            Assert.True(IO.File.Exists(b))
            Assert.True(Files.Action.PribenixShellRenameUnicode(b, u))
            Assert.True(IO.File.Exists(u))

            Dim c = h.MakeFile("c.txt", 7)
            Assert.True(Files.Action.PribenixShellRename(c, u))
            Assert.False(IO.File.Exists(c))
            Assert.Equal(100, New IO.FileInfo(u).Length)
            Assert.Equal(2, IO.Directory.GetFiles(h.Folder).Length)
        End Using
    End Sub

    <Fact>
    Public Sub G4_NewFileEmptyZipAndNewFolderNaming()
        Using h As New FileJobsHost
            h.InputAnswer = "note.txt"
            Files.Action.CreateNewFile(h.Folder)
            Assert.Equal(0, New IO.FileInfo(IO.Path.Combine(h.Folder, "note.txt")).Length)
            h.InputAnswer = "empty.zip"
            Files.Action.CreateNewFile(h.Folder)
            Dim zip = IO.File.ReadAllBytes(IO.Path.Combine(h.Folder, "empty.zip"))
            Assert.Equal(22, zip.Length)
            Assert.Equal({80, 75, 5, 6}, zip.Take(4).Select(Function(x) CInt(x)).ToArray())

            Dim first = Folders.CreateNewFolder(h.Folder), second = Folders.CreateNewFolder(h.Folder)
            Assert.Equal(IO.Path.Combine(h.Folder, "New Folder"), first.ReturnString)
            Assert.Equal(IO.Path.Combine(h.Folder, "New Folder (2)"), second.ReturnString)
            Assert.True(second.Succes)
            Assert.True(IO.Directory.Exists(second.ReturnString))
            Assert.Equal(IO.Path.Combine(h.Folder, "made"), Folders.IfDirDontExistCreate(IO.Path.Combine(h.Folder, "made", "x.txt")))
            Assert.True(IO.Directory.Exists(IO.Path.Combine(h.Folder, "made")))
        End Using
    End Sub

    <Fact>
    Public Sub G4_NewFileWithATakenName_ShowsTheShippedEnglishText()
        Dim language = ValraBex.Helper.MyLang
        ValraBex.Helper.MyLang = "English"
        Try
            Using h As New FileJobsHost
                Dim taken = h.MakeFile("note.txt")
                h.InputAnswer = "note.txt"
                h.AnswerBoxes(DialogResult.OK)
                Files.Action.CreateNewFile(h.Folder)
                Assert.Equal({"A file with this name already exists:" & vbCr & taken & vbCr}, h.Boxes.Texts)
            End Using
        Finally
            ValraBex.Helper.MyLang = language
        End Try
    End Sub

    <Fact>
    Public Sub G5_ShortcutCreatedEditedReadBackAndResolved()
        Using h As New FileJobsHost
            Dim target = h.MakeFile("tool.exe"), link = IO.Path.Combine(h.Folder, "links", "tool.lnk")
            Assert.True(New Files.Action().CreateShortCut("My tool", target, link, "", "-x", "CTRL+ALT+K"))
            Call New Files.Info().GetLinkInfo(link)
            Assert.Equal({target, "My tool", "-x", "CTRL+ALT+K", h.Folder}, {Files.Info.FII.Path, Files.Info.FII.Description, Files.Info.FII.AttributesDesc, Files.Info.FII.Hotkey, Files.Info.FII.WorkingDirectory})
            Assert.True(Files.Info.FII.Exists)

            Assert.True(New Files.Action().EditShortCut(link, "Edited", target))
            Assert.Equal(target, Files.Info.IfLink(link, True))
            Assert.True(Files.Info.FII.LinkFile)
            Assert.Equal({"Edited", "-x", "CTRL+ALT+K"}, {Files.Info.FII.Description, Files.Info.FII.AttributesDesc, Files.Info.FII.Hotkey})
            Assert.Equal(target, Files.Info.IfLink(target))
            Assert.False(Files.Info.FII.LinkFile)
        End Using
    End Sub

    <Fact>
    Public Sub EditShortCut_WithoutANewTargetKeepsTheLinksOwn()
        Using h As New FileJobsHost
            Dim target = h.MakeFile("tool.exe"), link = IO.Path.Combine(h.Folder, "tool.lnk")
            Dim work = IO.Path.Combine(h.Folder, "work")
            Assert.True(New Files.Action().CreateShortCut("My tool", target, link, "", "", ""))
            Call New Files.Info().GetLinkInfo(link)
            Assert.True(New Files.Action().EditShortCut(link, WorkingDirectory:=work))
            Call New Files.Info().GetLinkInfo(link)
            Assert.True(New Files.Action().EditShortCut(link, "Edited"))
            Assert.Equal(target, Files.Info.IfLink(link, True))
            Assert.Equal({"Edited", work}, {Files.Info.FII.Description, Files.Info.FII.WorkingDirectory})
        End Using
    End Sub

    <Fact>
    Public Sub G6_SplitIntoPartsAndJoinBackToSameBytes()
        Using h As New FileJobsHost
            Dim src = h.MakeFile("data.bin", 5000), parts = IO.Path.Combine(h.Folder, "parts")
            IO.Directory.CreateDirectory(parts)
            Call New Files.Action().SplitFile(src, 2048, parts)
            Dim written = IO.Directory.GetFiles(parts).OrderBy(Function(p) p).ToArray()
            Assert.Equal({2048L, 2048L, 904L}, written.Select(Function(p) New IO.FileInfo(p).Length).ToArray())
            Assert.Equal("data.bin.001", IO.Path.GetFileName(written(0)))

            GaltaRel.Helper.JustFilesTable.Clear()
            For Each p In written : GaltaRel.Helper.JustFilesTable.Rows.Add(p) : Next
            Call New Files.Action().JoinFiles("joined.bin", h.Folder)
            Assert.Equal(IO.File.ReadAllBytes(src), IO.File.ReadAllBytes(IO.Path.Combine(h.Folder, "joined.bin")))
        End Using
    End Sub

    <Fact>
    Public Sub JoinFiles_FullDiskIsReportedAndLeavesEveryFileClosed()
        Using h As New FileJobsHost
            ' /dev/full refuses every write as a full disk does: a large part fails in the loop, a
            ' small one when the target is flushed at the end.
            Dim failures = 0
            For Each size In {5000, 1000}
                Dim part = h.MakeFile("part" & size & ".001", size)
                GaltaRel.Helper.JustFilesTable.Clear()
                GaltaRel.Helper.JustFilesTable.Rows.Add(part)
                Call New Files.Action().JoinFiles("full", "/dev")
                failures += 1
                Assert.NotNull(h.WaitFor("Warning|39|", 0, failures))
                FileJobsHost.AssertNotOpen(part)
                Assert.Equal(0, FileJobsHost.OpenHandles("/dev/full"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub SplitFile_PartsAboveOneMegabyteKeepTheSegmentSize_ExactMultipleWritesNoEmptyPart()
        Using h As New FileJobsHost
            Dim sizes As Func(Of String, Long, Long()) =
                Function(src, seg)
                    Dim parts = IO.Path.Combine(h.Folder, IO.Path.GetFileNameWithoutExtension(src))
                    IO.Directory.CreateDirectory(parts)
                    Call New Files.Action().SplitFile(src, seg, parts)
                    Return IO.Directory.GetFiles(parts).OrderBy(Function(p) p).Select(Function(p) New IO.FileInfo(p).Length).ToArray()
                End Function
            Assert.Equal({1572864L, 1572864L, 524288L}, sizes(h.MakeFile("big.bin", 3670016), 1572864L))
            Assert.Equal({2048L, 2048L}, sizes(h.MakeFile("even.bin", 4096), 2048L))
        End Using
    End Sub

    <Fact>
    Public Sub UserAbort_EndsTheSplitAfterThePartAndTheShredClosesItsFile()
        Using h As New FileJobsHost
            Dim src = h.MakeFile("data.bin", 5000), parts = IO.Path.Combine(h.Folder, "parts")
            IO.Directory.CreateDirectory(parts)
            h.AbortOn = "Files|36|"
            Call New Files.Action().SplitFile(src, 2048, parts)
            Assert.Equal({2048L}, IO.Directory.GetFiles(parts).Select(Function(p) New IO.FileInfo(p).Length).ToArray())

            GaltaRel.Helper.ScanResponse = GaltaRel.Helper.ScanFilesResponse.Accepted
            h.AbortOn = "Progres|"
            Dim s = h.MakeFile("s.dat", 3000)
            Call New Files.Action().Shred(s, False, False)
            Assert.Equal(0, FileJobsHost.OpenHandles(s))
        End Using
    End Sub

    <Fact>
    Public Sub CompareFilesContents_ReadsReadOnlyAndOpenFiles_AndLeavesNoneOpen()
        Using h As New FileJobsHost
            Dim f = h.MakeFile("a.txt", 1536), same = IO.Path.Combine(h.Folder, "same.txt")
            IO.File.Copy(f, same)
            IO.File.SetAttributes(same, IO.FileAttributes.ReadOnly)
            Assert.True(Files.Info.CompareFilesContents(f, same, True))
            Using held As New IO.FileStream(f, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                Assert.True(Files.Info.CompareFilesContents(f, same, True))
            End Using
            Using locked As New IO.FileStream(same, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None)
                Assert.False(Files.Info.CompareFilesContents(f, same, True))
            End Using
            FileJobsHost.AssertNotOpen(f)
        End Using
    End Sub

    <Fact>
    Public Sub G7_FileInformationAndChecks()
        Using h As New FileJobsHost
            Dim f = h.MakeFile("doc.txt", 1536), same = IO.Path.Combine(h.Folder, "same.txt")
            IO.File.Copy(f, same)
            Assert.True(Files.Info.OneFileInfo(f))
            Assert.Equal({1536D, 1.5D}, {Files.Info.FII.Size, Files.Info.FII.SizeKB})
            Assert.False(Files.Info.FII.ISDirectory)
            Assert.True(Files.Info.OneFileInfo(h.Folder))
            Assert.True(Files.Info.FII.ISDirectory)
            Files.Info.InitFileName(f)
            Assert.NotEqual("", Files.Info.FileDescription())

            Assert.True(Files.Info.CompareFilesContents(f, same, True))
            Dim bytes = IO.File.ReadAllBytes(same) : bytes(1000) = CByte(bytes(1000) Xor 1) : IO.File.WriteAllBytes(same, bytes)
            Assert.False(Files.Info.CompareFilesContents(f, same, True))
            Assert.False(Files.Info.IsOpen(f))
            Assert.True(Files.Info.IsOpen(IO.Path.Combine(h.Folder, "missing")))
            Assert.False(Files.Info.IsPathValid("a" & Chr(0) & "b", True))

            Assert.True(Folders.IsAccessible(h.Folder, False))
            Assert.False(Folders.IsAccessible(IO.Path.Combine(h.Folder, "missing"), False))
            IO.File.WriteAllLines(f, {"first", "a Needle here"})
            Assert.True(Files.Action.SearchTextInFile(f, "needle"))
            Assert.False(Files.Action.SearchTextInFile(f, "absent"))

            GaltaRel.Helper.cFilesCol.Add(f) : GaltaRel.Helper.cFilesCol.Add(same)
            Assert.Equal(IO.File.ReadAllBytes(f).Length + 1536L, Files.Info.CollectionFileSizes(0))
            Assert.True(Files.Info.CollectionFilesContains(UCase(same)))
            Assert.True(Files.Info.IfWebPath("http://x"))
            Assert.False(Files.Info.IfWebPath("C:\a\www.x"))
        End Using
    End Sub

    <Fact>
    Public Sub OneFileInfo_MissingFileFailsWithWarning56()
        Using h As New FileJobsHost
            Assert.False(Files.Info.OneFileInfo(IO.Path.Combine(h.Folder, "missing.txt"), 0))
            Assert.NotNull(h.WaitFor("Warning|56", 0))
        End Using
    End Sub

    <Fact>
    Public Sub IfWebPath_KnowsHttps()
        Assert.True(Files.Info.IfWebPath("https://host/x"))
    End Sub

    <Fact>
    Public Sub ArchivePathChecks_KnowEveryArchiveExtension()
        Using h As New FileJobsHost
            Dim zip = h.MakeFile("pack.zip")
            Assert.True(Files.Info.IfArchiveTypeFolder("a.ZIP"))
            Assert.True(Files.Info.IfArchiveTypeFolder("a.bzip"))
            Assert.False(Files.Info.IfArchiveTypeFolder("a.txt"))
            Dim inner = Files.Info.IsFileFromArchive(zip & "\dir\f.txt")
            Assert.True(inner.IsFromWithinArchive)
            Assert.Equal({zip, "dir\f.txt"}, {inner.MainPath, inner.BasePath})
            Assert.True(Files.Info.IsFileFromArchive("x.bzip").IsMainArchiveFile)
        End Using
    End Sub

    <Fact>
    Public Sub OneFileInfo_VersionProdIsTheProductVersion()
        Dim dll = GetType(FactAttribute).Assembly.Location
        Assert.True(Files.Info.OneFileInfo(dll))
        Dim vi = FileVersionInfo.GetVersionInfo(dll)
        Assert.Equal(vi.FileVersion, Files.Info.FII.Version)
        Assert.Equal(vi.ProductVersion, Files.Info.FII.VersionProd)
    End Sub

    <Fact>
    Public Sub SystemFileCheck_AsksTheUserAndBlocksOnNo()
        Using h As New FileJobsHost
            h.AnswerBoxes(DialogResult.No)
            Assert.True(Files.Info.NoSystemFile(IO.FileAttributes.System))
            Assert.False(Files.Info.NoSystemFile(IO.FileAttributes.Normal))
            Assert.Equal(1, h.Boxes.Texts.Count)
        End Using
    End Sub

    <Fact>
    Public Sub G8_PathHelpersAndLogs()
        Using h As New FileJobsHost
            Assert.Equal({"a\", "a\", "a/", "C:"}, {Files.MiscFileRoutines.AddSlash("a"), Files.MiscFileRoutines.AddSlash("a\"), Files.MiscFileRoutines.AddSlashWeb("a"), Files.MiscFileRoutines.RemoveSlash("C:\")})
            Dim report = h.MakeFile("Report.txt"), photos = IO.Path.Combine(h.Folder, "Photos")
            IO.Directory.CreateDirectory(photos)
            Assert.Equal(IO.Path.Combine(h.Folder, "Report 2.txt"), Files.MiscFileRoutines.IncFileName(report))
            Assert.Equal(IO.Path.Combine(h.Folder, "Photos (2)"), Files.MiscFileRoutines.IncDirName(photos))
            Dim fresh = IO.Path.Combine(h.Folder, "new.txt")
            Assert.Equal(fresh, Files.MiscFileRoutines.IncFileName(fresh))
            Assert.Equal({"/", "home", "cat", "", "c.txt"}, Files.MiscFileRoutines.ParsePath("/home/cat/c.txt", False).Cast(Of String).ToArray())
            Assert.Equal("/home/dog/c.txt", Files.MiscFileRoutines.ReplaceInPath("/home/cat/c.txt", "cat", "dog").ReturnString)

            ValraBex.Helper.SoftPath = h.Folder
            Files.MiscFileRoutines.CreateLog("jobs", "header")
            Files.MiscFileRoutines.Logs("jobs", "H", "one", "two", "three")
            Dim lines = IO.File.ReadAllLines(IO.Path.Combine(h.Folder, "Log", "jobs.txt"))
            Assert.Contains("HEADER", lines(0))
            Assert.Equal("H   one   two   three", lines(2))
        End Using
    End Sub

    <Fact>
    Public Sub RegisterOCX_ReturnsWhenRegsvr32CannotStart()
        Using h As New FileJobsHost
            Dim dll = h.MakeFile("x.dll", 10), cwd = Environment.CurrentDirectory
            Try
                Dim run = Threading.Tasks.Task.Run(Sub() Call New Files.Action().RegisterOCX(dll, True))
                Assert.True(run.Wait(10000))
            Finally
                Environment.CurrentDirectory = cwd
            End Try
        End Using
    End Sub

End Class
