''' <summary>
''' Most file jobs rest on Folders.IsFolder, which goes through shlwapi's PathIsDirectoryA (stubs/win32).
''' </summary>
Public Class Win32Tests

    <Fact>
    Public Sub IsFolder_TellsAFolderFromAFile()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "isfolder.d")
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "file.txt"), "x")
        Assert.True(Folders.IsFolder(dir))
        Assert.False(Folders.IsFolder(Path.Combine(dir, "file.txt")))
        Assert.False(Folders.IsFolder(Path.Combine(dir, "missing")))
        Directory.CreateDirectory(Path.Combine(dir, "archive.zip"))
        Assert.False(Folders.IsFolder(Path.Combine(dir, "archive.zip")))
    End Sub

End Class
