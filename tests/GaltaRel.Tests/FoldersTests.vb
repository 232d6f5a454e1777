Public Class FoldersTests

    <Fact>
    Public Sub G10_SpecialFoldersMapToThisMachinesFolders()
        Assert.Equal(FileIO.SpecialDirectories.Temp, Folders.ShellFolders.SpecialFolderPath(9))
        Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.Favorites), Folders.ShellFolders.SpecialFolderPath(15))
        Dim docs = "::{450D8FBA-AD25-11D0-98A8-0800361B1103}"
        Assert.Equal(docs, Folders.ShellFolders.CLSIDtoGUID(SystemCommons.CSIDL.MYDOCUMENTS))
        Assert.Equal(SystemCommons.CSIDL.MYDOCUMENTS, Folders.ShellFolders.GUIDToCLSID(docs))
        Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.Personal), Folders.ShellFolders.CLSIDtoPath(SystemCommons.CSIDL.PERSONAL))
        Assert.Equal("My Computer", Folders.ShellFolders.GUIDToPath("::{20D04FE0-3AEA-1069-A2D8-08002B30309D}"))
        Assert.Equal("Homegroup", Folders.ShellFolders.GUIDToPath("::{B4FB3F98-C1EA-428D-A78A-D1F5659CBA93}"))

        Folders.ShellFolders.PopulateSpecFoldersTable()
        Dim rows = Folders.ShellFolders.SpecFoldersTable.Rows.Cast(Of HelperTables.SpecFolderRow).ToArray()
        Dim temp = rows.Single(Function(r) r.CSIDL = SystemCommons.CSIDL.TEMPORARY)
        Assert.Equal(FileIO.SpecialDirectories.Temp, temp.Path)
        Assert.Same(temp, Folders.ShellFolders.FindSpecFolder(temp.DisplayName))
    End Sub

    <Fact>
    Public Sub GetPathFromIntPtr_GivesTheFoldersPath_AndNothingForAFolderWithoutOne()
        Dim pidl As IntPtr
        Assert.Equal(0, Folders.ShellFolders.SHGetSpecialFolderLocation(IntPtr.Zero, SystemCommons.CSIDL.PERSONAL, pidl))
        Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.Personal), Folders.ShellFolders.GetPathFromIntPtr(pidl))
        Runtime.InteropServices.Marshal.FreeCoTaskMem(pidl)
        ' My Computer has no file-system path: its PIDL (none from the stand-in) gives no path.
        Folders.ShellFolders.SHGetSpecialFolderLocation(IntPtr.Zero, SystemCommons.CSIDL.DRIVES, pidl)
        Assert.Equal("", Folders.ShellFolders.GetPathFromIntPtr(pidl))
    End Sub

End Class
