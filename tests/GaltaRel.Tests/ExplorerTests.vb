Imports System.IO

''' <summary>
''' G25: the Explorer control on a form under Xvfb, on a folder each test makes, driven the way a
''' calling program drives it: it answers the input dialog with InputAnswer, records the copy,
''' move and delete jobs the library reports finished, and closes and records its message boxes.
''' </summary>
Public Class ExplorerTests
    Implements IDisposable

    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "g25-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Host As New Form With {.Size = New Size(800, 500)}
    Private ReadOnly Browser As New Explorer With {.Dock = DockStyle.Fill}
    Private ReadOnly Said As New List(Of String)
    Private ReadOnly Finished As New List(Of String)
    Private InputAnswer As String
    Private ReadOnly OnRequest As ValraBex.Helper.ConnectionEventHandler = AddressOf Answer
    Private ReadOnly Boxes As New BoxCloser

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Root, "sub"))
        File.WriteAllText(Path.Combine(Root, "a.txt"), "a")
        File.WriteAllText(Path.Combine(Root, "sub", "c.txt"), "c")
        AddHandler Browser.Connection, Sub(id, d1, d2) Said.Add(id.ToString & "|" & d1)
        AddHandler ValraBex.Helper.Connection, OnRequest
        Host.Controls.Add(Browser)
        Host.Show()
        Browser.SpecialActions(BrowserActions.Dir, Root)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler ValraBex.Helper.Connection, OnRequest
        Boxes.Dispose()
        Host.Dispose()
        Directory.Delete(Root, True)
    End Sub

    Private Sub Answer(k As ValraBex.Helper.Messkeys, id As ValraBex.Helper.ConnectionTypes, d1 As Object, d2 As Object, d3 As Object,
                       p1 As String, p2 As String, p3 As String, plain As String, ByRef a1 As Object, ByRef a2 As Object)
        If plain = "myinput" Then SoftFunctions.InputDialogSet.UserAnswer = InputAnswer : SoftFunctions.InputDialogSet.Accepted = True
        If id = ValraBex.Helper.ConnectionTypes.Action Then Finished.Add(plain)
    End Sub

    ' Selects the named items of the view as clicks would (the stand-in's ListView).
    Private Sub SelectItems(ParamArray names As String())
        For Each row As ListViewItem In Browser.Controls(0).Controls.OfType(Of ListView)().Single().Items
            row.Selected = names.Contains(row.Text)
        Next
    End Sub

    Private Function InRoot(ParamArray parts As String()) As String
        Return Path.Combine({Root}.Concat(parts).ToArray())
    End Function

    ' Pumps messages until done: a finished job reaches the host through them.
    Private Shared Sub WaitFor(done As Func(Of Boolean))
        Dim until = Now.AddSeconds(10)
        Do Until done() OrElse Now > until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    <Fact>
    Public Sub G25_Explorer_NewFolderRenameCopyAndPasteOnTheShownFolder()
        Browser.SpecialActions(BrowserActions.NewFolder)
        Assert.True(Directory.Exists(InRoot("New Folder")))

        Browser.SpecialActions(BrowserActions.Refresh)
        SelectItems("a.txt")
        InputAnswer = "b.txt"
        Browser.SpecialActions(BrowserActions.Rename)
        Assert.Equal({InRoot("b.txt")}, Directory.GetFiles(Root))

        Browser.SpecialActions(BrowserActions.Refresh)
        SelectItems("b.txt")
        Browser.SpecialActions(BrowserActions.CopySelected)
        Browser.SpecialActions(BrowserActions.Dir, InRoot("New Folder"))
        Browser.SpecialActions(BrowserActions.PasteSelected)
        WaitFor(Function() Finished.Count = 1)
        Assert.Equal("a", File.ReadAllText(InRoot("New Folder", "b.txt")))
        Assert.True(File.Exists(InRoot("b.txt")))
        Assert.Empty(Boxes.Texts)
    End Sub

    <Fact>
    Public Sub Run_OpensAPlainADottedAndALinkedFolderInPlace_HandsAFileToTheHost()
        Directory.CreateDirectory(InRoot("v1.2"))
        SelectItems("sub")
        Browser.SpecialActions(BrowserActions.Shortcut)
        Browser.SpecialActions(BrowserActions.Refresh)
        Said.Clear()
        For Each name In {"sub", "v1.2", "sub - Shortcut.lnk", "a.txt"}
            Browser.SpecialActions(BrowserActions.Dir, Root)
            SelectItems(name)
            Browser.SpecialActions(BrowserActions.Run)
        Next
        Assert.Equal({"AfterFolderChanged|" & InRoot("sub"), "AfterFolderChanged|" & InRoot("v1.2"), "AfterFolderChanged|" & InRoot("sub"), "CheckMojeStart|" & InRoot("a.txt")},
                     Said.Where(Function(s) (s.StartsWith("After") OrElse s.StartsWith("Check")) AndAlso s <> "AfterFolderChanged|" & Root))
    End Sub

    <Fact>
    Public Sub CopyTo_TakesTheSelectionAsItIs_EraseFolder_OnlyTheFilesInSelectedFolders()
        Directory.CreateDirectory(InRoot("to"))
        SelectItems("sub", "a.txt")
        Browser.SpecialActions(BrowserActions.CopyTo, InRoot("to"))
        WaitFor(Function() Finished.Count = 1)
        Browser.SpecialActions(BrowserActions.EraseFolder)
        WaitFor(Function() Finished.Count = 2)
        Assert.Equal({"FileCopy", "FileDelete"}, Finished)
        Assert.Equal({InRoot("a.txt"), InRoot("to", "a.txt"), InRoot("to", "sub", "c.txt")},
                     Directory.GetFiles(Root, "*", SearchOption.AllDirectories).OrderBy(Function(f) f, StringComparer.Ordinal))
        Assert.True(Directory.Exists(InRoot("sub")))
    End Sub

    <Fact>
    Public Sub CurrentSelectedPath_WithSeveralItems_IsTheFirstOfThemInTheView()
        SelectItems("a.txt", "sub")
        Assert.Equal(InRoot("sub"), Browser.CurrentSelectedPath)
        Assert.Equal((InRoot("sub"), True), (Browser.CurrentSelectedShellInfo.Path, Browser.CurrentSelectedShellInfo.IsFolder))
    End Sub

    <Fact>
    Public Sub DriveLine_CountsTheShownItemsAndTheDriveSpace_OnlyWithShowDriveStat()
        Said.Clear()
        Browser.SpecialActions(BrowserActions.Refresh)
        Browser.ShowDriveStat = True
        Browser.SpecialActions(BrowserActions.Refresh)
        Assert.Matches("^DriveInfo\|/ Total 2 object\(s\) Free: [\d,.]+ MB of [\d,.]+ MB total$", Assert.Single(Said.Where(Function(s) s.StartsWith("DriveInfo"))))
    End Sub

    <Fact>
    Public Sub ListingFiles_GivesTheFilesOfSelectedFoldersAndSelectedFiles_ListingFolderItemsTheItemsWithIsFolder()
        Dim listed As New List(Of String)
        AddHandler Browser.ListFiles, Sub(name, isFolder) listed.Add(name & "|" & isFolder)
        SelectItems("sub", "a.txt")
        Browser.ListingFiles(True)
        Assert.Equal({InRoot("sub", "c.txt") & "|False", InRoot("a.txt") & "|False"}, listed)
        listed.Clear()
        Browser.ListingFolderItems(True)
        Assert.Equal({InRoot("sub") & "|True", InRoot("a.txt") & "|False"}, listed)
    End Sub

    <Fact>
    Public Sub ShellObjectCollector_TakesTheSelectedFoldersOwnFilesBesideItsSubfolders()
        Directory.CreateDirectory(InRoot("sub", "deep"))
        Browser.SpecialActions(BrowserActions.Refresh)
        SelectItems("sub")
        Browser.GetAllFilesAsIsRecurse_ShellObject(True)
        Assert.Contains(InRoot("sub", "c.txt"), GaltaRel.Helper.cFilesCol.Cast(Of GaltaRel.Helper.ShellFileInfo).Select(Function(f) f.Path))
    End Sub

    <Fact>
    Public Sub WildcardCollector_LeavesOutAFileWithoutExtension()
        File.WriteAllText(InRoot("notes"), "n")
        Browser.SpecialActions(BrowserActions.Refresh)
        SelectItems("a.txt", "notes")
        Browser.GetFilesToCollectionNoRecurseWildcards(True, "*.txt;*.zip")
        Assert.Equal({InRoot("a.txt")}, GaltaRel.Helper.cFilesCol.Cast(Of String))
    End Sub

End Class
