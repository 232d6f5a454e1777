Public Class LibrariesTests

    <Fact>
    Public Sub G12_LibraryCreatedGivenFoldersListedAndDeleted()
        Using h As New FileJobsHost
            Dim name = "Lib" & Guid.NewGuid().ToString("N"), libs As New Libraries
            Dim one = IO.Path.Combine(h.Folder, "one"), two = IO.Path.Combine(h.Folder, "two")
            IO.Directory.CreateDirectory(one) : IO.Directory.CreateDirectory(two)
            h.InputAnswer = name
            Assert.True(libs.CreateLibrary())
            Dim libPath = IO.Path.Combine(Libraries.GetLibraryPath(), name & ".library-ms")
            Assert.True(IO.File.Exists(libPath))
            Assert.True(Libraries.IsLibraryPath(libPath))

            GaltaRel.Helper.cFoldersCol.Add(one) : GaltaRel.Helper.cFoldersCol.Add(two)
            Assert.True(libs.AddFolder(libPath))
            Assert.Equal(one, libs.GetDefaultSaveLocation(libPath))
            Assert.True(Microsoft.WindowsAPICodePack.Shell.ShellLibrary.Load(name, True).Contains(two))

            GaltaRel.Helper.cFilesCol.Add(IO.Path.Combine(one, "file.txt"))
            Assert.True(libs.DeleteFolderFromLibrary(libPath))
            Assert.Equal(two, libs.GetDefaultSaveLocation(libPath))

            h.AnswerBoxes(DialogResult.Yes)
            Assert.True(libs.DeleteLibrary(New GaltaRel.Helper.ShellFileInfo With {.Path = libPath}))
            Assert.False(IO.File.Exists(libPath))
        End Using
    End Sub

End Class
