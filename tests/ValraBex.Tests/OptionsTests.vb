Imports Microsoft.Win32
Imports MT = ValraBex.Helper.MediaTyps

Public Class OptionsTests

    Public Sub New()
        TestHost.Sandbox()
    End Sub

    <Fact>
    Public Sub V7_LoadOptionsReadsStoredSettings_FontAndColorComeBack()
        Helper.SoftName = "V7"
        Reg.SetValue(True, "Options\GridView\Alpha", "AlphaRow", 100, RegistryValueKind.DWord)
        Reg.SetValue(True, "Options\GridView\Alpha", "AlphaOddRow", 300, RegistryValueKind.DWord)
        Reg.SetValue(True, "Options\Playback", "TimelineMain", "True")
        Reg.SetValue(True, "Options\Cryptography", "OpenEncrypted", "True")
        Reg.SetValue(True, "Options\PictureViewer", "SlideshowInterval", 2500, RegistryValueKind.DWord)
        Reg.SetValue(True, "User", "SpecialUser", " sp ")
        Reg.SetValue(True, "Options\Colors", "Back", Color.Teal.ToArgb, RegistryValueKind.DWord)
        Options.SaveFont(New Font(FontFamily.GenericSansSerif, 12, FontStyle.Bold Or FontStyle.Italic), "Options\GeneralFont", "GridFont")

        Options.LoadOptions()
        Assert.Equal((255, 100, 255), (Options.Alpha.Empty, Options.Alpha.Row, Options.Alpha.OddRow))
        Assert.Equal(Options.TimelineTypes.None Or Options.TimelineTypes.Main Or Options.TimelineTypes.Auto, Options.TimelineUse)
        Assert.True(Options.OpenEncrypted)
        Assert.Equal(2500S, Options.SlideshowInterval)
        Assert.Equal("sp", SpecialFeatures.SpecialPassword)
        Assert.Equal((FontFamily.GenericSansSerif.Name, 12.0F, FontStyle.Bold Or FontStyle.Italic), (Options.SoftFont.Name, Options.SoftFont.Size, Options.SoftFont.Style))
        Assert.Equal("Bold-Italic,No Strikeout,No Underline,12", Reg.GetValue(True, "Options\GeneralFont", "GridFontProp"))
        Assert.Equal(Color.Teal.ToArgb, Options.GetColor("Options\Colors", "Back", Color.Red).ToArgb)
        Assert.Equal(Color.Red, Options.GetColor("Options\Colors", "Missing", Color.Red))
    End Sub

    <Fact>
    Public Sub GetFont_NothingStoredGivesTahoma8_OddSizeResetOnlyForSoftFontOrFileBrowser()
        Helper.SoftName = "Fonts"
        Assert.Equal((New Font("Tahoma", 8).Name, 8.0F), (Options.GetFont("Options\None", "F", False).Name, Options.GetFont("Options\None", "F", False).Size))
        Dim big As New Font(FontFamily.GenericSansSerif, 30)
        Options.SaveFont(big, "Options\Big", "F")
        Options.SaveFont(big, "Options\FileBrowser", "F")
        Assert.Equal(30.0F, Options.GetFont("Options\Big", "F", False).Size)
        Assert.Equal(8.0F, Options.GetFont("Options\Big", "F", True).Size)
        Assert.Equal(8.0F, Options.GetFont("Options\FileBrowser", "F", False).Size)
    End Sub

    <Fact>
    Public Sub LoadOptions_StoredTextTypesDoNotBecomeUserFiles()
        Helper.SoftName = "UserFiles"
        Reg.SetValue(True, "Options\Media", "MyText", ".txt .log")
        Options.LoadOptions()
        Assert.Equal(".txt .log ", Options.UserText)
        Assert.Equal(".pdf .mht .htm .html .mhtml .odt .zip .gzip .bz .tar .bzip2", Options.UserFiles)
    End Sub

    <Fact>
    Public Sub PagesPic_SkinPictureBeforeGridPicture_SwitchedOffGivesNothing()
        Helper.SoftName = "Pages"
        Dim dir As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "pages-" & Guid.NewGuid.ToString("N"), "Textures")).FullName
        Dim pic = Function(side As Integer) As String
                      Dim path As String = IO.Path.Combine(dir, side & ".png")
                      Using b As New Bitmap(side, side) : b.Save(path, Imaging.ImageFormat.Png) : End Using
                      Return path
                  End Function
        Reg.SetValue(True, "Options\GridView", "GridPicPath", pic(2))
        Reg.SetValue(True, "Options\Backgrounds\Dark_Blue", "GridPicPath", pic(3))
        Reg.SetValue(True, "Options\OtherStyles", "PagesPicPath", pic(4))
        Reg.SetValue(True, "Options\Backgrounds\MetroBackground", "GridPicPath", pic(5))
        Assert.Null(Options.PagesPic(0, "Dark Blue"))
        Assert.Null(Options.PagesPic(1, "Dark Blue"))
        Reg.SetValue(True, "Options\GridView", "UseGridPic", "True")
        Reg.SetValue(True, "Options\OtherStyles", "UsePagesPic", "True")
        Assert.Equal(3, Options.PagesPic(0, "Dark Blue").Width)
        Assert.Equal(2, Options.PagesPic(0, "Light").Width)
        Assert.Equal(4, Options.PagesPic(1, "").Width)
        Assert.Equal(5, Options.PagesPic(2, "").Width)
        ' A picture kept in the program's Textures folder, stored the Windows way.
        Helper.SoftPath = IO.Path.GetDirectoryName(dir)
        Reg.SetValue(True, "Options\Backgrounds\MetroBackground", "GridPicPath", "[Software Path]\" & IO.Path.GetFileName(pic(6)))
        Assert.Equal(6, Options.PagesPic(2, "").Width)
    End Sub

    <Fact>
    Public Sub V8_MediaTypeByExtension_UserListsAndBuiltInLists()
        Helper.SoftName = "V8"
        Reg.SetValue(True, "Options\Media", "MyAudio", ".abc .mp3")
        Options.LoadOptions()
        Assert.Equal(MT.audio, Options.MediaFileTypUser(MT.all, "song.ABC"))
        Assert.Equal(MT.unknown, Options.MediaFileTypUser(MT.all, "song.flac"))
        Assert.Equal(MT.audio, Options.MediaFileTypSupported(MT.all, "song.flac"))
        Assert.Equal(MT.unknown, Options.MediaFileTypSupported(MT.all, "song.abc"))
        Assert.Equal(MT.video, Options.MediaFileTypUser(MT.all, "/films/clip.MKV"))
        Assert.Equal(MT.playlist, Options.MediaFileTypUser(MT.all, "list.m3u8"))
        Assert.Equal(MT.text, Options.MediaFileTypUser(MT.all, "notes.csv"))
        Assert.Equal(MT.zip, Options.MediaFileTypSupported(MT.all, "a.tar"))
        Assert.Equal(MT.files, Options.MediaFileTypSupported(MT.all, "a.pdf"))
    End Sub

    <Fact>
    Public Sub MediaType_FirstMatchingTypeWins_LookForNarrows_NoExtensionIsUnknown()
        Helper.SoftName = "V8b"
        Options.LoadOptions()
        For Each find As Func(Of MT, String, MT) In {Function(l As MT, n As String) Options.MediaFileTypUser(l, n), Function(l As MT, n As String) Options.MediaFileTypSupported(l, n)}
            Assert.Equal(MT.audio, find(MT.all, "a.mp3"))
            Assert.Equal(MT.tag, find(MT.tag, "a.mp3"))
            Assert.Equal(MT.convert, find(MT.convert, "a.mp3"))
            Assert.Equal(MT.unknown, find(MT.picture, "a.mp3"))
            Assert.Equal(MT.unknown, find(MT.all, "mp3"))
        Next
    End Sub

End Class
