Imports Root = ValraBex.Reg.ERegRoot

''' <summary>
''' Jobs that go through the kernel32 and advapi32 stand-in (stubs/win32).
''' </summary>
Public Class IniTests

    <Fact>
    Public Sub V2_IniFile_WrittenAndReadBack()
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".ini")
        Ini.InitCustom(file)
        Assert.Equal("", Ini.GetStrValue("Main", "Name"))
        Ini.SaveStrVal("Main", "Name", "Value one")
        Ini.SaveNumVal("Main", "Count", 42)
        Ini.SaveStrVal("Other", "Key", "x")
        Ini.SaveStrVal("Other", "City", "Łódź")
        Assert.Equal("Value one", Ini.GetStrValue("main", "NAME"))
        Assert.Equal(42, Ini.GetNumVal("Main", "Count"))
        Assert.Equal(0, Ini.GetNumVal("Main", "Missing"))
        Assert.Equal({"Value one", "42"}, Ini.GetINISection("Main"))
        Ini.WriteINISectionCustom("Main", {"a=1", "b=2"})
        Assert.Equal({"a=1", "b=2"}, Ini.GetINISectionCustom("Main"))
        Assert.Null(Ini.GetINISection("Missing"))
        Assert.Equal("x", Ini.GetStrValue("Other", "Key"))
        Assert.Equal({"x", "Łódź"}, Ini.GetINISection("Other"))
        ' Values keep a "#" and the section's own name.
        Ini.SaveStrVal("Tag", "Title", "Tag #1")
        Ini.SaveStrVal("Tag", "Tags", "a#b")
        Assert.Equal({"Tag #1", "a#b"}, Ini.GetINISection("Tag"))
        Assert.Equal({"Title=Tag #1", "Tags=a#b"}, Ini.GetINISectionCustom("Tag"))
    End Sub

    <Fact>
    Public Sub V3_LanguageTexts_ReadFromTheLangFolder()
        Dim dir As String = Path.Combine(Path.GetDirectoryName(GetType(Ini).Assembly.Location), "Lang", "Testish")
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "Resources.dat"), "[General]" & vbCrLf & "7=Seven" & vbCrLf)
        File.WriteAllText(Path.Combine(dir, "Errors.dat"), "[Net]" & vbCrLf & "3=Broken" & vbCrLf)
        File.WriteAllText(Path.Combine(dir, "Interface.dat"), "[Main]" & vbCrLf & "1=&Open" & vbCrLf & "2=Close" & vbCrLf)
        File.WriteAllText(Path.Combine(dir, "Descriptions.dat"), "[Main]" & vbCrLf & "1=Opens a file" & vbCrLf)
        Dim language As String = Helper.MyLang
        Helper.MyLang = "Testish"
        Try
            Assert.Equal("Seven", SoftFunctions.SI(Helper.Messkeys.General, 7))
            Assert.Equal("Broken", SoftFunctions.GetSpecErrorMessage("Net", 3))
            Assert.Equal("&Open", SoftInterface.GetCaption("Main", "1", "x"))
            Assert.Equal("Opens a file", SoftInterface.GetDescription("Main", "1", "x"))
            Assert.Equal("fallback", SoftInterface.GetCaption("Main", "9", " fallback "))
            SoftInterface.Preprocess("Interface.dat", "Main")
            Assert.Equal("Close", SoftInterface.GetCaption("Anything", "2", "x"))
            SoftInterface.Release()
            Assert.Equal("x", SoftInterface.GetCaption("Anything", "2", "x"))
            SoftInterface.Preprocess("Interface.dat", "NoSuchSection")
            Assert.Equal("Close", SoftInterface.GetCaption("Main", "2", "x"))
            SoftInterface.PreprocessCustom(Path.Combine(dir, "Interface.dat"), "NoSuchSection")
            Assert.Equal("Close", SoftInterface.GetCaption("Main", "2", "x"))
            Assert.Equal("&&Open", SoftInterface.CheckCaptionSyntax(SoftInterface.GetCaption("Main", "1", "x")))
        Finally
            Helper.MyLang = language
            SoftInterface.Release()
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub V5_SubKeysAndValueNamesListWhatSetValueWrote()
        TestHost.Sandbox()
        Helper.SoftName = "Listing"
        Reg.RootKey = Root.eRegRoot_HKeyCurrentUser
        Reg.SetValue(True, "List\One", "First", "1")
        Reg.SetValue(True, "List\One", "Second", "2")
        Reg.SetValue(True, "List\Two", "Third", "3")
        Dim subKeys() As String = Nothing
        Assert.Equal(2, Reg.GetAllSubKeys("SOFTWARE\Ixvonix Software\Listing\List", subKeys))
        Assert.Equal({"one", "two"}, subKeys.Skip(1).Select(Function(k) k.ToLower()).OrderBy(Function(k) k))
        Assert.Equal({"First", "Second"}, Reg.GetAllValueNames("SOFTWARE\Ixvonix Software\Listing\List\One").Cast(Of String).OrderBy(Function(k) k))
        Assert.Equal(0, Reg.GetAllSubKeys("SOFTWARE\Ixvonix Software\Listing\Missing", subKeys))
        Assert.Null(subKeys)
    End Sub

End Class
