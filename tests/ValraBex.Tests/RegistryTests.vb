Imports Microsoft.Win32
Imports Root = ValraBex.Reg.ERegRoot

Public Class RegistryTests

    Private Const Preset As String = "SOFTWARE\Ixvonix Software\Registry\"
    ' The program's own keys under HKEY_CLASSES_ROOT are named after the assembly that holds Reg.
    Private Shared ReadOnly ProgDir As String = IO.Path.GetDirectoryName(GetType(Reg).Assembly.Location)

    Public Sub New()
        TestHost.Sandbox()
        Helper.SoftName = "Registry"
    End Sub

    <Fact>
    Public Sub V5_SettingsSavedReadAndDeleted()
        Reg.RootKey = Root.eRegRoot_HKeyCurrentUser
        Reg.SetValue(True, "V5\Sub", "Name", "value")
        Reg.SetValue(True, "V5\Sub", "Count", 7, RegistryValueKind.DWord)
        Assert.Equal("value", Reg.GetValue(True, "V5\Sub", "Name"))
        Assert.Equal(7, Reg.GetValue(True, "V5\Sub", "Count"))
        Assert.Equal("none", Reg.GetValue(True, "V5\Sub", "Missing", "none"))
        Assert.True(Reg.KeyExists(True, "V5\Sub", Root.eRegRoot_HKeyCurrentUser))
        Assert.True(Reg.DeleteValue(False, Preset & "V5\Sub", "Name", False))
        Assert.Null(Reg.GetValue(True, "V5\Sub", "Name"))

        Dim key As String = "V5\Created"
        Assert.True(Reg.CreateKey(True, key))
        Assert.Equal(Preset & "V5\Created", key)
        Reg.SetValueOtherKeys(True, "V5\Created", "Other", "x")
        Assert.Equal("x", Reg.GetValueOtherKeys(Preset & "V5\Created", "Other"))
        Reg.DeleteKey(True, "V5\Created")
        Assert.False(Reg.KeyExists(True, "V5\Created", Root.eRegRoot_HKeyCurrentUser))
        Assert.Equal("HKEY_CURRENT_USER", Reg.GetRegistryPath(Root.eRegRoot_HKeyCurrentUser))
    End Sub

    <Fact>
    Public Sub DeleteValue_MissingValueGivesFalse_AndTellsTheUserOnlyWhenAsked()
        Reg.RootKey = Root.eRegRoot_HKeyCurrentUser
        Reg.SetValue(True, "Del", "Kept", "1")
        Using host As New TestHost
            Assert.False(Reg.DeleteValue(False, Preset & "Del", "Missing", False))
            Assert.Empty(host.Boxes)
            Assert.False(Reg.DeleteValue(False, Preset & "Del", "Missing", True))
            Assert.EndsWith(Preset & "Del\Missing", Assert.Single(host.Boxes))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteValue_RemovesTheValueUnderThePresetKeyAndUnderEachRoot()
        Reg.RootKey = Root.eRegRoot_HKeyCurrentUser
        Reg.SetValue(True, "Del", "Gone", "1")
        Assert.True(Reg.DeleteValue(True, "Del", "Gone", False))
        Assert.Null(Reg.GetValue(True, "Del", "Gone"))
        Reg.RootKey = Root.eRegRoot_HKeyClassesRoot
        Assert.True(Reg.CreateKey(False, ".v5del"))
        Reg.SetValueOtherKeys(False, ".v5del", "Gone", "1")
        Assert.Equal("1", Reg.GetValueOtherKeys(".v5del", "Gone"))
        Assert.True(Reg.DeleteValue(False, ".v5del", "Gone", False))
        Assert.Null(Reg.GetValueOtherKeys(".v5del", "Gone"))
        Reg.RootKey = Root.eRegRoot_HKeyCurrentUser
    End Sub

    <Fact>
    Public Sub OtherKeys_MissingKeyGivesTheDefault_AndSetValueNeverCreatesTheKey()
        Reg.RootKey = Root.eRegRoot_HKeyCurrentUser
        Reg.SetValueOtherKeys(True, "Absent", "Name", "x")
        Assert.False(Reg.KeyExists(True, "Absent", Root.eRegRoot_HKeyCurrentUser))
        Assert.Equal("none", Reg.GetValueOtherKeys(Preset & "Absent", "Name", "none"))
    End Sub

    <Fact>
    Public Sub V6_AssociateFile_TypeByExtension_RecheckReassociatesAfterOneYes()
        Assert.True(Reg.AssociateFile(".v6a", "v6 files", ""))
        SoftFunctions.SetAssociateFileType(".mp3", "/icons/a.ico")
        Reg.RootKey = Root.eRegRoot_HKeyClassesRoot
        Assert.Equal("ValraBex.v6a", Reg.GetValueOtherKeys(".v6a", ""))
        Assert.Equal("application/v6 files", Reg.GetValueOtherKeys(".v6a", "ContentType"))
        Assert.Equal("v6 files", Reg.GetValueOtherKeys("ValraBex.v6a", ""))
        Assert.Equal(IO.Path.Combine(ProgDir, "Main.ico"), Reg.GetValueOtherKeys("ValraBex.v6a\DefaultIcon", ""))
        Assert.Equal("""" & IO.Path.Combine(ProgDir, "ValraBex.exe") & """ ""%1""", Reg.GetValueOtherKeys("ValraBex.v6a\shell\open\command", ""))
        Assert.Equal("MP3 Ixvonix Audio", Reg.GetValueOtherKeys("ValraBex.mp3", ""))
        Assert.Equal("/icons/a.ico", Reg.GetValueOtherKeys("ValraBex.mp3\DefaultIcon", ""))

        Reg.SetValue(True, "General", "Associated", ".v6a .png .m3u")
        Using host As New TestHost With {.BoxAnswer = DialogResult.Yes}
            Assert.False(SoftFunctions.RecheckAssociations())
            Assert.Single(host.Boxes)
            Assert.True(SoftFunctions.RecheckAssociations())
            Assert.Single(host.Boxes)
        End Using
        Reg.RootKey = Root.eRegRoot_HKeyClassesRoot
        Assert.Equal("PNG Ixvonix Picture", Reg.GetValueOtherKeys("ValraBex.png", ""))
        Assert.Equal("M3U Ixvonix Playlist", Reg.GetValueOtherKeys("ValraBex.m3u", ""))
    End Sub

    <Fact>
    Public Sub RecheckAssociations_NoLeavesExtensionsAlone()
        Reg.SetValue(True, "General", "Associated", ".v6n")
        Using host As New TestHost With {.BoxAnswer = DialogResult.No}
            Assert.False(SoftFunctions.RecheckAssociations())
            Assert.Single(host.Boxes)
        End Using
        Assert.False(Reg.KeyExists(False, ".v6n", Root.eRegRoot_HKeyClassesRoot))
        Assert.Equal(Root.eRegRoot_HKeyCurrentUser, Reg.RootKey)
    End Sub

End Class
