Imports Focus = ValraBex.Helper.MyFormsFocuses

Public Class WindowTests

    Public Sub New()
        TestHost.Sandbox()
    End Sub

    <Fact>
    Public Sub V9_PlacementSavedOnCloseAndRestoredOnOpen_WinFullCoversTheScreen()
        Helper.SoftName = "V9"
        Reg.SetValue(True, "Options\WindowsModes", "WindowsPosition", "True")
        Using f As New Form With {.Name = "TextEditor"}
            f.SetBounds(30, 20, 620, 420)
            SoftInterface.WinSetOut(f, True, False, True)
        End Using
        Assert.Equal({30, 20, 620, 420, 0}, From v In {"Left", "Top", "Width", "Height", "State"} Select CInt(Reg.GetValue(True, "Windows\TextEditor", v)))
        Assert.False(SoftInterface.IsWindowOpen("TextEditor"))
        Using f As New Form With {.Name = "TextEditor"}
            Assert.Equal(FormWindowState.Maximized, SoftInterface.WinSetIn(f, True, False, True))
            Assert.Equal(New Rectangle(30, 20, 620, 420), f.Bounds)
            Assert.True(SoftInterface.IsWindowOpen(f))
        End Using
        ' Under the tabbed interface a form without its own WindowsModes flag is left in place.
        Using f As New Form With {.Name = "TextEditor"}
            Assert.Equal(FormWindowState.Minimized, SoftInterface.WinSetIn(f, True))
            Assert.NotEqual(New Rectangle(30, 20, 620, 420), f.Bounds)
        End Using
        SoftInterface.SetWindowStateOut(Focus.TextEditor)

        Using f As New Form
            SoftInterface.WinFull(f)
            Assert.Equal((FormBorderStyle.None, True, True), (f.FormBorderStyle, f.Visible, f.TopMost))
        End Using
    End Sub

    <Fact>
    Public Sub WindowPositions_RestoreKeepsOnScreenAndMinimumSize_LocationOnlyKeepsSize_OffGoesTo1x1()
        Helper.SoftName = "Positions"
        Reg.SetValue(True, "Windows\FileSearcher", "Left", -50, Microsoft.Win32.RegistryValueKind.DWord)
        Reg.SetValue(True, "Windows\FileSearcher", "Top", 40, Microsoft.Win32.RegistryValueKind.DWord)
        Reg.SetValue(True, "Windows\FileSearcher", "Width", 100, Microsoft.Win32.RegistryValueKind.DWord)
        Reg.SetValue(True, "Windows\FileSearcher", "Height", 99999, Microsoft.Win32.RegistryValueKind.DWord)
        Using f As New Form With {.Name = "FileSearcher"}
            f.SetBounds(300, 300, 610, 410)
            SoftInterface.WindowPositions(f, True, True)
            Assert.Equal(New Rectangle(1, 1, 610, 410), f.Bounds)
            Reg.SetValue(True, "Options\WindowsModes", "WindowsPosition", "True")
            SoftInterface.WindowPositions(f, True, False)
            Assert.Equal(New Rectangle(0, 40, 610, 410), f.Bounds)
            SoftInterface.WindowPositions(f, True, True)
            Assert.Equal(New Rectangle(0, 40, 600, Screen.PrimaryScreen.WorkingArea.Height), f.Bounds)
        End Using
    End Sub

    <Fact>
    Public Sub WinSetOut_Processor_SavesItsMonitorEvenWithPositionsOff()
        Helper.SoftName = "Processor"
        Using f As New Form With {.Name = "Processor"}
            SoftInterface.WinSetOut(f, True)
            Assert.Equal(Screen.FromHandle(f.Handle).DeviceName, Reg.GetValue(True, "Windows\Processor", "Monitor"))
        End Using
    End Sub

    <Fact>
    Public Sub V10_OpenWindowsTrackedByFormNameOrFocus()
        SoftInterface.SetWindowStateIn("Szyfry", False)
        Assert.True(SoftInterface.IsWindowOpen(Focus.Cryptography))
        Assert.True(SoftInterface.IsWindowOpen("szyfry"))
        Assert.False(SoftInterface.WindowAccessibility(Focus.Cryptography))
        SoftInterface.WindowAccessibility(Focus.Cryptography) = True
        Assert.True(SoftInterface.WindowAccessibility(Focus.Cryptography))
        SoftInterface.SetWindowStateOut("Szyfry")
        Assert.False(SoftInterface.IsWindowOpen(Focus.Cryptography))

        Assert.Equal(("Szyfry", "GenOptions", "Processor"), (SoftInterface.AsgFormaToName(Focus.Cryptography), SoftInterface.AsgFormaToName(Focus.GeneralOptions), SoftInterface.AsgFormaToName(Focus.Processor)))
        Assert.Equal((Focus.GeneralOptions, Focus.GeneralOptions, Focus.Processor), (SoftInterface.AsgFormaToFocuses("GenOptions"), SoftInterface.AsgFormaToFocuses("Options"), SoftInterface.AsgFormaToFocuses("Processor")))
    End Sub

End Class
