' Keeps form windows where the user left them, tracks which windows are open, and supplies
' localized captions and descriptions. WinSetIn and WinSetOut work as a pair. On entry, a form is
' marked open in MyWindows, and for the form names they select, its saved bounds and state are
' restored through WindowPositions. On exit, the bounds are written back under "Windows\<name>"
' registry keys and the entry is removed. AsgFormaToFocuses and AsgFormaToName translate between
' form names and Helper.MyFormsFocuses values, so the name-based and enum-based overloads share
' one dictionary. Captions come either from a section loaded by Preprocess or PreprocessCustom,
' read by index until Release, or from per-language .dat files. Option Compare Text makes the =
' and > string comparisons and the Select Case on form names case-insensitive.
Option Compare Text
Imports System.Windows.Forms

Public Class SoftInterface
    ''' <summary>
    ''' Handles are passed as Integer, so callers convert Form.Handle with ToInt32 before the call.
    ''' </summary>
    Private Declare Function SetWindowPos Lib "user32" (ByVal hwnd As Integer, ByVal hWndInsertAfter As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer

    ''' <summary>
    ''' Insert-after values for the second SetWindowPos argument: WinPos picks -1 to keep a form
    ''' above all non-topmost windows or -2 to put it back among them, and WinFull uses 0.
    ''' </summary>
    Private Const hWnd_NOTOPMOST As Short = -2
    Private Const hWnd_TOP As Short = 0
    Private Const hWnd_TOPMOST As Short = -1
    ''' <summary>
    ''' SetWindowPos flags, combined with Or in WinPos; SWP_NOSIZE and SWP_NOMOVE make the call
    ''' ignore the size or position arguments, which is why WinPos can pass zeros for them.
    ''' </summary>
    Private Const SWP_SHOWWINDOW As Short = &H40
    Private Const SWP_HIDEWINDOW As Short = &H80
    Private Const SWP_NOMOVE As Short = &H2
    Private Const SWP_NOSIZE As Short = &H1 'Do not change size
    'Obszar Roboczy
    Private Declare Function GetSystemMetrics Lib "user32" (ByVal nIndex As Integer) As Integer


    ''' <summary>
    ''' Set by Preprocess and PreprocessCustom only when the loaded section has at least one entry,
    ''' and cleared by Release; while True, GetCaption and GetDescription answer from IniStrings
    ''' instead of the language files.
    ''' </summary>
    Private Shared Preprocessed As Boolean
    Public Shared Starting As Boolean

    Public Shared AllowSettings As Boolean
    ''' <summary>
    ''' Lines of the preprocessed section, read with a 1-based position, so position "1" is element
    ''' 0.
    ''' </summary>
    Public Shared IniStrings() As String

    Public Shared Property StartModeTray() As Boolean
        Get
            Return vStartModeTray
        End Get
        Set(ByVal value As Boolean)
            vStartModeTray = value
        End Set
    End Property
    Private Shared vStartModeTray As Boolean

    ''' <summary>
    ''' Prepares a form for showing and returns the window state the caller should apply. Processor
    ''' and the fixed dialog list always get their saved placement and Normal. Any other form gets
    ''' its placement and Maximized only when its per-form option under "Options\WindowsModes" is
    ''' set, the tabbed interface is off, or ForceIn is passed; otherwise no placement is read and
    ''' Minimized is returned. Every branch also marks the form open and accessible in MyWindows.
    ''' </summary>
    Public Shared Function WinSetIn(ByRef GenForma As System.Windows.Forms.Form, ByVal AllPositions As Boolean, Optional ByVal GetParentScreen As Boolean = False, Optional ByVal ForceIn As Boolean = False) As FormWindowState
        ' A failed registry read is skipped and leaves its Boolean at False; if the Tabbed read
        ' fails, Not TabbedOpts is True and a non-dialog form is placed and maximized.
        On Error Resume Next
        ' Manual start position stops the form from repositioning itself when shown, so the Left,
        ' Top and bounds set by WindowPositions stay in effect.
        GenForma.StartPosition = FormStartPosition.Manual
        Select Case GenForma.Name 'Form
            ' GetParentScreen is not passed here, so the parent's screen is never used to place
            ' Processor.
            Case "Processor"
                WindowPositions(GenForma, True, AllPositions)
                SetWindowStateIn(GenForma.Name, True)
                Return FormWindowState.Normal
            ' These dialogs keep their saved placement regardless of the tabbed interface setting;
            ' the same list appears in WinSetOut, and both must change together so that what is
            ' restored is also saved.
            Case "GenOptions", "GenOptionsPlayers", "ArchiverOptions", _
                 "CopyMoveTo", "FloatBrowser", "DictionariesManager", _
                 "DailySchedulerWizard", "WeeklySchedulerWizard", _
                 "BookmarksWizard", "GettingStartWizard", "NotepadSelector", _
                 "PrizesEditorStand", "PathEditors"
                WindowPositions(GenForma, True, AllPositions, GetParentScreen)
                SetWindowStateIn(GenForma.Name, True)
                Return FormWindowState.Normal
            Case Else
                Dim SetName As String = GenForma.Name
                ' The per-form value is stored as text with the default "False", and implicit
                ' conversion turns it into a Boolean.
                Dim OptionIn As Boolean = Reg.GetValue(True, "Options\WindowsModes", SetName, "False")
                Dim TabbedOpts As Boolean = Reg.GetValue(True, "Interface", "Tabbed", True)
                SetWindowStateIn(GenForma.Name, True)
                ' Example: option False, Tabbed True, ForceIn False gives (False Or False) Or
                ' False, so Minimized is returned and no saved placement is applied; with Tabbed
                ' False the same form is placed and Maximized.
                If (OptionIn Or Not TabbedOpts) Or ForceIn Then
                    WindowPositions(GenForma, True, AllPositions, GetParentScreen)
                    Return FormWindowState.Maximized
                Else
                    Return FormWindowState.Minimized
                End If
        End Select

    End Function

    
    ''' <summary>
    ''' Saves a form's placement when it is left, following the same name rules as WinSetIn.
    ''' Processor and the fixed dialogs are always saved. Other forms are saved only when their
    ''' per-form option is set, the tabbed interface is off or ForceOut is passed. In every case the
    ''' form's entry in MyWindows is removed at the end.
    ''' </summary>
    Public Shared Sub WinSetOut(ByRef GenForma As System.Windows.Forms.Form, ByVal AllPositions As Boolean, _
                                Optional ByVal GetParentScreen As Boolean = False, Optional ByVal ForceOut As Boolean = False)
        On Error Resume Next
        Select Case GenForma.Name
            Case "Processor"
                WindowPositions(GenForma, False, AllPositions)
                Dim Monitor As Screen = Screen.FromHandle(GenForma.Handle)
                ' Runs after WindowPositions, which may already have written a "Monitor" value
                ' under this key. For Processor the stored device name is therefore the monitor
                ' holding the window, even when RememberMonitor is off and the primary screen's
                ' name was written first.
                Reg.SetValue(True, "Windows\Processor", "Monitor", Monitor.DeviceName)
            Case "GenOptions", "GenOptionsPlayers", "ArchiverOptions", _
                "CopyMoveTo", "FloatBrowser", "DictionariesManager", _
                "DailySchedulerWizard", "WeeklySchedulerWizard", _
                "BookmarksWizard", "GettingStartWizard", "NotepadSelector", _
                "PrizesEditorStand", "PathEditors"
                WindowPositions(GenForma, False, AllPositions, GetParentScreen)
            Case Else
                ' A failed read leaves OptionOut False, and the other two conditions decide.
                Dim OptionOut As Boolean = CBool(Reg.GetValue(True, "Options\WindowsModes", GenForma.Name, CStr(False)))
                Dim TabbedOpts As Boolean = CBool(Reg.GetValue(True, "Interface", "Tabbed", True))
                If (OptionOut Or Not TabbedOpts) Or ForceOut Then
                    WindowPositions(GenForma, False, AllPositions, GetParentScreen)
                End If
        End Select
        ' The name is converted to its enum value first; names AsgFormaToFocuses does not list
        ' yield the enum's default value.
        SetWindowStateOut(AsgFormaToFocuses(GenForma.Name))
    End Sub

    ''' <summary>
    ''' Turns a form into a borderless window that covers one whole monitor and stays above other
    ''' windows. The monitor comes from the "FullScreenMonitor" option. "Primary", the default,
    ''' selects the monitor that holds the Processor window. Any other text starts from the primary
    ''' screen and, when more than one monitor exists, switches to the first screen whose device
    ''' name contains that text.
    ''' </summary>
    Public Shared Sub WinFull(ByVal GlbForm As System.Windows.Forms.Form, Optional ByVal MakeVisible As Boolean = True)
        On Error Resume Next
        GlbForm.FormBorderStyle = FormBorderStyle.None
        'Screen Properites
        Dim GeneralMonitorIndex As Integer

        Dim Monitor As Screen
        Dim UseMonitor As String
        UseMonitor = Reg.GetValue(True, "Options\WindowsModes", "FullScreenMonitor", "Primary")
        ' Under Option Compare Text, "primary" in any letter case also matches here.
        If UseMonitor = "Primary" Then
            Monitor = Screen.FromHandle(Helper.ProcessorHwnd)
        Else
            Monitor = Screen.PrimaryScreen
        End If

        If Screen.AllScreens.Length > 1 Then
            ' UseMonitor > "" holds for any non-empty text; with a single monitor this search is
            ' skipped and the earlier choice stands.
            If UseMonitor > "" And UseMonitor <> "Primary" Then
                For GeneralMonitorIndex = 0 To Screen.AllScreens.Length - 1
                    ' Substring match without regard to case, so a stored "display2" selects the
                    ' screen whose DeviceName contains "DISPLAY2".
                    If InStr(Screen.AllScreens(GeneralMonitorIndex).DeviceName, UseMonitor, CompareMethod.Text) > 0 Then
                        Monitor = Screen.AllScreens(GeneralMonitorIndex)
                        Exit For
                    End If
                Next
            End If
        End If
        ' The window is placed at the monitor's X and Y offsets. The size comes from the full
        ' Bounds, not WorkingArea, so the taskbar area is covered too. The window is placed while
        ' hidden, and the Show call below displays it already in position.
        SetWindowPos(GlbForm.Handle.ToInt32, hWnd_TOP, Monitor.Bounds.X, Monitor.Bounds.Y, _
                         Monitor.Bounds.Width, Monitor.Bounds.Height, SWP_HIDEWINDOW)
        GlbForm.Show()
        If MakeVisible Then GlbForm.Visible = True
        GlbForm.TopLevel = True
        ' TopMost keeps the full-screen form above non-topmost windows after it has been shown.
        GlbForm.TopMost = True
    End Sub

    ''' <summary>
    ''' Reads or changes whether a registered window allows access. The form must already have an
    ''' entry in MyWindows, made by SetWindowStateIn, because the dictionary indexer throws for an
    ''' absent key and neither accessor catches it.
    ''' </summary>
    Public Shared Property WindowAccessibility(ByVal Wnd As Helper.MyFormsFocuses) As Boolean
        Get
            Return MyWindows(Wnd).AllowAcces
        End Get
        Set(ByVal value As Boolean)
            ' MyWindowsSetStruct is a value type, so the stored entry is copied out, changed and
            ' written back; changing the field through MyWindows(Wnd) directly would not update
            ' the stored entry.
            Dim Temp As MyWindowsSetStruct
            Temp = MyWindows(Wnd)
            Temp.AllowAcces = value
            MyWindows(Wnd) = Temp
        End Set

    End Property

    ''' <summary>
    ''' Builds the saved rectangle for a key under "Windows\", which may carry a monitor suffix such
    ''' as "Processor2". The monitor is used only for the size: Height and Width go through
    ''' Mathematic.InRange with 400 and 600 alongside the monitor's working-area height and width.
    ''' </summary>
    Private Shared Function ReadWindowLocation(ByRef GlbFormReadKeyName As String, ByVal Monitor As Screen) As Rectangle
        On Error Resume Next
        ReadWindowLocation = New Rectangle
        ReadWindowLocation.X = Reg.GetValue(True, "Windows\" & GlbFormReadKeyName, "Left", Nothing)
        ' Saved coordinates left of or above the desktop of all monitors are raised to its edge. A
        ' window saved at Left -1280 on a monitor left of the primary comes back there.
        If ReadWindowLocation.X < SystemInformation.VirtualScreen.X Then ReadWindowLocation.X = SystemInformation.VirtualScreen.X
        ReadWindowLocation.Y = Reg.GetValue(True, "Windows\" & GlbFormReadKeyName, "Top", Nothing)
        If ReadWindowLocation.Y < SystemInformation.VirtualScreen.Y Then ReadWindowLocation.Y = SystemInformation.VirtualScreen.Y
        ReadWindowLocation.Height = Mathematic.InRange(400, CLng(Reg.GetValue(True, "Windows\" & GlbFormReadKeyName, "Height", Nothing)), CLng(Monitor.WorkingArea.Height))
        ReadWindowLocation.Width = Mathematic.InRange(600, CLng(Reg.GetValue(True, "Windows\" & GlbFormReadKeyName, "Width", Nothing)), CLng(Monitor.WorkingArea.Width))
    End Function

    ''' <summary>
    ''' Restores (Odczyt True) or saves (Odczyt False) a form's bounds and window state under
    ''' "Windows\&lt;form name&gt;". AllPos chooses between restoring size and state or only the
    ''' location and minimized state. With RememberMonitor on and GetParentScreen off, the key gets
    ''' the 1-based monitor index, so each monitor keeps its own placement: GenOptions saved on the
    ''' second screen lands under "Windows\GenOptions2". Odczyt and AllPos are ByRef but only read.
    ''' </summary>
    Public Shared Sub WindowPositions(ByRef GlbForm As System.Windows.Forms.Form, ByRef Odczyt As Boolean, ByRef AllPos As Boolean, _
                               Optional ByVal GetParentScreen As Boolean = False)
        On Error Resume Next

        Dim RememberMonitor As Boolean
        ' Master switch: with window positions turned off, restoring just puts the form at (1, 1)
        ' and saving writes nothing.
        If Not CBool(Reg.GetValue(True, "Options\WindowsModes", "WindowsPosition", False)) Then
            If Odczyt Then
                GlbForm.Left = 1
                GlbForm.Top = 1
            End If
            Exit Sub
        End If
        Dim GlbFormName As String

        With GlbForm
            GlbFormName = GlbForm.Name
            RememberMonitor = Reg.GetValue(True, "Options\WindowsModes", "RememberMonitor", False)

            If Odczyt Then
                'Wybieranie Monitora
                Dim MonitorDelta As Screen = Screen.PrimaryScreen
                ' Dialogs opened with GetParentScreen follow the monitor of their parent form and
                ' skip the remembered monitor below.
                If GetParentScreen Then MonitorDelta = Screen.FromControl(GlbForm.ParentForm)
                Dim GeneralMonitorIndex As Integer

                Dim SavedMonitor As String

                ' This block also runs with one monitor; only the device-name search needs more
                ' than one, and the suffix is always added, so a single screen gives "1".
                If RememberMonitor And Not GetParentScreen Then
                    If Screen.AllScreens.Length > 1 Then
                        ' The "Monitor" value lives under the unsuffixed name, which is why it is
                        ' read before the suffix is appended below.
                        SavedMonitor = Reg.GetValue(True, "Windows\" & GlbFormName, "Monitor", "Primary")
                        If SavedMonitor > "" And SavedMonitor <> "Primary" Then
                            For GeneralMonitorIndex = 0 To Screen.AllScreens.Length - 1
                                If InStr(Screen.AllScreens(GeneralMonitorIndex).DeviceName, SavedMonitor, CompareMethod.Text) > 0 Then
                                    MonitorDelta = Screen.AllScreens(GeneralMonitorIndex)
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                    Dim MonitorIndex As Short
                    ' The chosen screen's position in Screen.AllScreens, plus one, becomes the key
                    ' suffix.
                    MonitorIndex = GetMonitorIndex(MonitorDelta.DeviceName)
                    GlbFormName = GlbFormName & CStr(MonitorIndex + 1)
                End If

                ' Without a saved key, for example the first time on this monitor, the Else branch
                ' puts the form at the top-left corner of a monitor instead.
                If Reg.KeyExists(True, "Windows\" & GlbFormName, Reg.ERegRoot.eRegRoot_HKeyCurrentUser) Then
                    Dim GlbFormWinState As Integer
                    ' State holds the FormWindowState number written on save: 0 Normal, 1
                    ' Minimized, 2 Maximized; the default 0 restores as Normal.
                    GlbFormWinState = Reg.GetValue(True, "Windows\" & GlbFormName, "State", 0)
                    Dim Bounds As Rectangle = ReadWindowLocation(GlbFormName, MonitorDelta)

                    If AllPos Then 'Wszystkie wlasiwoci
                        Select Case (GlbFormWinState)
                            Case FormWindowState.Normal 'Normalna
                                GlbForm.Activate()
                                GlbForm.WindowState = FormWindowState.Normal
                                GlbForm.SetBounds(Bounds.X, Bounds.Y, Bounds.Width, Bounds.Height)
                            Case FormWindowState.Minimized 'Zminimalizowana
                                GlbForm.Activate()
                                ' On a secondary monitor the bounds are set before minimizing, so
                                ' the form restores onto that monitor; the minimize after the If
                                ' applies in both cases.
                                If Not MonitorDelta.Primary Then
                                    GlbForm.SetBounds(Bounds.X, Bounds.Y, Bounds.Width, Bounds.Height)
                                    GlbForm.WindowState = FormWindowState.Minimized
                                End If
                                GlbForm.WindowState = FormWindowState.Minimized
                            Case FormWindowState.Maximized 'Maksymalizowana
                                GlbForm.Activate()
                                ' The form is truly maximized only on the primary screen;
                                ' elsewhere it is sized to the monitor's full Bounds, taskbar area
                                ' included, and its WindowState is left unchanged.
                                If MonitorDelta.Primary Then
                                    GlbForm.WindowState = FormWindowState.Maximized
                                Else
                                    GlbForm.SetBounds(MonitorDelta.Bounds.Left, MonitorDelta.Bounds.Top, MonitorDelta.Bounds.Width, MonitorDelta.Bounds.Height)
                                End If
                        End Select
                    Else 'Tylko pozycje
                        GlbForm.Activate()
                        ' Width and height of 0 are ignored because BoundsSpecified.Location
                        ' limits SetBounds to X and Y.
                        GlbForm.SetBounds(Bounds.X, Bounds.Y, 0, 0, BoundsSpecified.Location)
                        If GlbFormWinState = FormWindowState.Minimized Then GlbForm.WindowState = FormWindowState.Minimized
                    End If
                Else 'Nie moge odczytac punktu zacieplenia
                    GlbForm.Activate()
                    ' Processor falls back to the monitor chosen above; every other form goes to
                    ' the monitor showing the Processor window, found through
                    ' Helper.ProcessorHwnd.
                    If GlbForm.Name <> "Processor" Then
                        MonitorDelta = Screen.FromHandle(Helper.ProcessorHwnd)
                    End If
                    GlbForm.SetBounds(MonitorDelta.Bounds.Left, MonitorDelta.Bounds.Y, 0, 0, BoundsSpecified.Location)
                End If
            Else 'Zapis
                Dim MonitorDelta As Screen
                GlbForm.Activate()
                ' Starts from the primary or parent screen as on the read side, but with
                ' RememberMonitor the form's actual screen replaces it, so the suffix records
                ' where the window is now.
                MonitorDelta = Screen.PrimaryScreen
                If GetParentScreen Then MonitorDelta = Screen.FromControl(GlbForm.ParentForm)

                If RememberMonitor And Not GetParentScreen Then
                    MonitorDelta = Screen.FromHandle(GlbForm.Handle)
                    Dim MonitorIndex As Short
                    MonitorIndex = GetMonitorIndex(MonitorDelta.DeviceName)
                    GlbFormName = GlbFormName & CStr(MonitorIndex + 1)
                End If

                ' Written under the plain form name without a suffix, matching the read at the top
                ' of the restore branch.
                Reg.SetValue(True, "Windows\" & GlbForm.Name, "Monitor", MonitorDelta.DeviceName, Microsoft.Win32.RegistryValueKind.String)
                Reg.SetValue(True, "Windows\" & GlbFormName, "State", GlbForm.WindowState, Microsoft.Win32.RegistryValueKind.DWord)
                ' A minimized form reports a parked off-screen location instead of its restored
                ' one, so Left and Top keep their previous values; Width and Height are written in
                ' every state.
                If GlbForm.WindowState <> FormWindowState.Minimized Then
                    Reg.SetValue(True, "Windows\" & GlbFormName, "Left", GlbForm.Left, Microsoft.Win32.RegistryValueKind.DWord)
                    Reg.SetValue(True, "Windows\" & GlbFormName, "Top", GlbForm.Top, Microsoft.Win32.RegistryValueKind.DWord)
                End If
                Reg.SetValue(True, "Windows\" & GlbFormName, "Width", GlbForm.Width, Microsoft.Win32.RegistryValueKind.DWord)
                Reg.SetValue(True, "Windows\" & GlbFormName, "Height", GlbForm.Height, Microsoft.Win32.RegistryValueKind.DWord)
            End If
        End With

    End Sub

    'Pobieranie ekranu
    Private Shared Function GetMonitorIndex(ByVal DeviceName As String) As Short
        On Error Resume Next
        Dim MonitorIndex As Integer
        For MonitorIndex = 0 To Screen.AllScreens.Length - 1
            If InStr(Screen.AllScreens(MonitorIndex).DeviceName, DeviceName, CompareMethod.Text) > 0 Then Return CShort(MonitorIndex)
        Next
    End Function

    ''' <summary>
    ''' Sets a form's z-order, topmost when OnTop and not topmost otherwise, and moves the form
    ''' first when UsePoz is set. The position is the cursor plus the offsets, or the offsets alone
    ''' when UseMouseCoordOffset is False. With the cursor at (500, 300) and offsets 10 and 20, the
    ''' top-left lands at (510, 320). Without UsePoz the form is brought to front and only its
    ''' z-order is set. The size is never changed.
    ''' </summary>
    Public Shared Sub WinPos(ByVal GlbForm As System.Windows.Forms.Form, ByRef UsePoz As Boolean, ByRef PozXOffset As Integer, ByRef PozYOffset As Integer, ByRef OnTop As Boolean, _
                             Optional ByRef UseMouseCoordOffset As Boolean = True)
        On Error Resume Next
        Dim OffsetX As Integer
        Dim OffsetY As Integer
        With GlbForm
            Dim SetPoz As Integer
            ' SetPoz starts at 0, so it ends as -1 or -2, the insert-after values declared above.
            If OnTop Then
                SetPoz = SetPoz + hWnd_TOPMOST
            Else
                SetPoz = SetPoz + hWnd_NOTOPMOST
            End If

            If UsePoz Then
                If UseMouseCoordOffset Then
                    OffsetX = Windows.Forms.Cursor.Position.X + PozXOffset
                    OffsetY = Windows.Forms.Cursor.Position.Y + PozYOffset
                Else
                    OffsetX = PozXOffset
                    OffsetY = PozYOffset
                End If
                SetWindowPos(.Handle.ToInt32, SetPoz, OffsetX, OffsetY, 0, 0, _
                             (SWP_NOSIZE Or SWP_SHOWWINDOW))
                ' The second call repeats only the z-order and show flags; SWP_NOMOVE keeps the
                ' position the first call set.
                SetWindowPos(.Handle.ToInt32, SetPoz, 0, 0, 0, 0, _
                             (SWP_NOSIZE Or SWP_NOMOVE Or SWP_SHOWWINDOW))
            Else 'ToolTip
                .BringToFront()
                SetWindowPos(.Handle.ToInt32, SetPoz, 0, 0, 0, 0, _
                            (SWP_NOMOVE Or SWP_NOSIZE Or SWP_SHOWWINDOW))
            End If
        End With
    End Sub

#Region "My Own Preprocessor for INI files"
    ''' <summary>
    ''' Loads one section through Ini.InitCommon and Ini.GetINISection and keeps its entries in
    ''' IniStrings for indexed lookups. Release runs first, so a failed load leaves Preprocessed
    ''' False and the lookups fall back to the language files. If no array comes back, the Length
    ''' test fails, On Error Resume Next skips it, and the flag stays False. The flag stays on until
    ''' Release or the next preprocess call.
    ''' </summary>
    Public Shared Sub Preprocess(ByVal IniOnlyFilename As String, ByVal IniSection As String)
        On Error Resume Next
        Release()
        Ini.InitCommon(IniOnlyFilename)
        IniStrings = Ini.GetINISection(IniSection)
        Preprocessed = IniStrings.Length > 0
    End Sub
    ''' <summary>
    ''' Same as Preprocess but from a file named by the caller; either variant replaces whatever the
    ''' other loaded.
    ''' </summary>
    Public Shared Sub PreprocessCustom(ByVal IniFilename As String, ByVal IniSection As String)
        On Error Resume Next
        Release()
        Ini.InitCustom(IniFilename)
        IniStrings = Ini.GetINISectionCustom(IniSection)
        Preprocessed = IniStrings.Length > 0
    End Sub
    ''' <summary>
    ''' After this, GetCaption and GetDescription read the language files again.
    ''' </summary>
    Public Shared Sub Release()
        IniStrings = Nothing
        Preprocessed = False
    End Sub
#End Region

    ''' <summary>
    ''' Returns a localized description. When a section is preloaded, Feature is ignored and
    ''' Position is a 1-based index into IniStrings. Otherwise the text is read from
    ''' Lang\&lt;Helper.MyLang&gt;\Descriptions.dat under the application folder, with Feature as
    ''' the section and Position as the key.
    ''' </summary>
    Public Shared Function GetDescription(ByVal Feature As String, ByVal Position As String, ByVal DefaultLoc As String) As String
        On Error Resume Next

        If Preprocessed Then
            ' An empty or missing position returns DefaultLoc as given; the language-file path
            ' below trims it instead.
            If Position Is Nothing Or Position = "" Then Return DefaultLoc
            ' Position "3" reads IniStrings(2). A non-numeric or out-of-range position raises an
            ' error here; On Error Resume Next skips the assignment, Outstring stays Nothing, and
            ' DefaultLoc is returned.
            Dim Outstring As String = IniStrings(CInt(Position) - 1)
            If Outstring Is Nothing Then Outstring = DefaultLoc
            Return Outstring
        End If

        ' The API buffer is 1024 spaces, and its length is passed as nSize; longer entries are
        ' truncated by the API.
        Dim StringOut As String = Space(1024)
        Dim Defin As String = ""
        Dim MaxSize As Integer = StringOut.Length
        Dim LookupFile As String
        LookupFile = IO.Path.Combine(My.Application.Info.DirectoryPath, "Lang\" & Helper.MyLang & "\" & "Descriptions.dat")
        ' The return value is the number of characters copied, so Substring keeps only the text
        ' the API wrote; the empty default makes a missing key come back as 0.
        Dim result As Integer = GetPrivateProfileString(Feature, Position, Defin, StringOut, MaxSize, LookupFile)
        If result > 0 Then Return StringOut.Substring(0, result)
        ' Zero characters, whether from no entry or an empty one, gives the trimmed default.
        Return Trim(DefaultLoc)
    End Function

    ''' <summary>
    ''' Same lookup as GetDescription but reading Interface.dat; the preloaded path is shared, so
    ''' both functions index the same IniStrings.
    ''' </summary>
    Public Shared Function GetCaption(ByVal Feature As String, ByVal Position As String, ByVal DefaultLoc As String) As String
        On Error Resume Next

        If Preprocessed Then
            If Position Is Nothing Or Position = "" Then Return DefaultLoc
            Dim Outstring As String = IniStrings(CInt(Position) - 1)
            If Outstring Is Nothing Then Outstring = DefaultLoc
            Return Outstring
        End If

        Dim StringOut As String = Space(1024)
        Dim Defin As String = ""
        Dim MaxSize As Integer = StringOut.Length
        Dim LookupFile As String
        LookupFile = IO.Path.Combine(My.Application.Info.DirectoryPath, "Lang\" & Helper.MyLang & "\" & "Interface.dat")
        Dim result As Integer = GetPrivateProfileString(Feature, Position, Defin, StringOut, MaxSize, LookupFile)
        If result > 0 Then Return StringOut.Substring(0, result)
        Return Trim(DefaultLoc)

    End Function

    ''' <summary>
    ''' Doubles every &amp; so WinForms shows a literal ampersand instead of treating it as a
    ''' mnemonic prefix. Text that already holds "&amp;&amp;" is returned unchanged, and so is text
    ''' without any &amp;. "Save &amp; Exit" becomes "Save &amp;&amp; Exit", while "A &amp;&amp; B
    ''' &amp; C" stays as it is. The work passes through the shared Declarations.Tempstring.
    ''' </summary>
    Public Shared Function CheckCaptionSyntax(ByVal Kaption As String) As String
        On Error Resume Next
        Declarations.Tempstring = Kaption
        If InStr(Declarations.Tempstring, "&", CompareMethod.Text) > 0 Then
            If InStr(Declarations.Tempstring, "&&", CompareMethod.Text) = 0 Then Declarations.Tempstring = Declarations.Tempstring.Replace("&", "&&")
        End If
        Return Declarations.Tempstring
    End Function

#Region "Borders"
    ''' <summary>
    ''' Unicode entry point; the caller-allocated string receives the text, and the return value is
    ''' its length in characters.
    ''' </summary>
    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32.dll" Alias "GetPrivateProfileStringW" _
      (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, _
       ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' One entry per Helper.MyFormsFocuses value for each window marked open; a missing key means
    ''' closed. The form, name and enum overloads below all share it.
    ''' </summary>
    Private Shared MyWindows As New Dictionary(Of Helper.MyFormsFocuses, MyWindowsSetStruct)

    ''' <summary>
    ''' Opened is True for every entry added by SetWindowStateIn; AllowAcces takes the SetAccesible
    ''' argument and can later be changed through WindowAccessibility.
    ''' </summary>
    Public Structure MyWindowsSetStruct
        Public Opened As Boolean
        Public AllowAcces As Boolean
    End Structure

    ''' <summary>
    ''' Maps a form Name to its enum value without regard to case, under Option Compare Text. Some
    ''' names share a value: "GenOptions" and "Options" both give GeneralOptions. A name not listed
    ''' falls into the empty Case Else, and the function ends without a Return, giving the enum's
    ''' default value.
    ''' </summary>
    Public Shared Function AsgFormaToFocuses(ByRef NazwaFormy As String) As Helper.MyFormsFocuses
        On Error Resume Next
        Select Case NazwaFormy
            Case "Processor"
                Return Helper.MyFormsFocuses.Processor
            Case "ProcessorMetro"
                Return Helper.MyFormsFocuses.ProcessorMetro
            Case "ReplaceSearch"
                Return Helper.MyFormsFocuses.ReplaceSearch
            Case "VisualAnalyser"
                Return Helper.MyFormsFocuses.VisualAnalyser
            Case "MathAnalyser"
                Return Helper.MyFormsFocuses.MathAnalyser
            Case "BuyTicketsOnline"
                Return Helper.MyFormsFocuses.BuyTicketsOnline
            Case "AdvancedTickets"
                Return Helper.MyFormsFocuses.AdvancedTickets
            Case "DrawManager"
                Return Helper.MyFormsFocuses.DrawManager
            Case "CheckGameHits"
                Return Helper.MyFormsFocuses.CheckGameHits
            Case "GamesDatabases"
                Return Helper.MyFormsFocuses.GamesDatabases
            Case "Financial"
                Return Helper.MyFormsFocuses.StatisticsFinancial
            Case "LottoNotepad"
                Return Helper.MyFormsFocuses.LottoNotepad
            Case "NumbersReports"
                Return Helper.MyFormsFocuses.NumbersReports
            Case "FileViewer"
                Return Helper.MyFormsFocuses.FileViewer
            Case "Szyfry"
                Return Helper.MyFormsFocuses.Cryptography
            Case "DrivesInfo"
                Return Helper.MyFormsFocuses.DrivesInfo
            Case "PicturesConverter"
                Return Helper.MyFormsFocuses.PicturesConventer
            Case "FolderInformation"
                Return Helper.MyFormsFocuses.FolderInformation
            Case "MacrosEditor"
                Return Helper.MyFormsFocuses.MacrosEditor
            Case "StartManager"
                Return Helper.MyFormsFocuses.StartManager
            Case "Synchronizer"
                Return Helper.MyFormsFocuses.Synchronizer
            Case "FTPClient"
                Return Helper.MyFormsFocuses.FTPClient
            Case "FTPSites"
                Return Helper.MyFormsFocuses.FTPSites
            Case "GenOptions"
                Return Helper.MyFormsFocuses.GeneralOptions
            Case "Options"
                Return Helper.MyFormsFocuses.GeneralOptions
            Case "LinkValidator"
                Return Helper.MyFormsFocuses.LinkValidator
            Case "CDDVDWriter"
                Return Helper.MyFormsFocuses.CDDVDWriter
            Case "PicViewer"
                Return Helper.MyFormsFocuses.MainPictureView
            Case "TextEditor"
                Return Helper.MyFormsFocuses.TextEditor
            Case "FileSearcher"
                Return Helper.MyFormsFocuses.FileSearcher
            Case "LinkEditor"
                Return Helper.MyFormsFocuses.LinkEditor
            Case "DictionariesManager"
                Return Helper.MyFormsFocuses.DictionariesManager
            Case "ArchiverOptions"
                Return Helper.MyFormsFocuses.ArchiverOptions
            Case "Renamer"
                Return Helper.MyFormsFocuses.Renamer
            Case "CopyMoveTo"
                Return Helper.MyFormsFocuses.CopyMoveTo
            Case "WindowsExplorer"
                Return Helper.MyFormsFocuses.WindowsExplorer
            Case "WindowsManager"
                Return Helper.MyFormsFocuses.WindowsManager
            Case "DailyScheduler"
                Return Helper.MyFormsFocuses.DailyScheduler
            Case "PlaylistManager"
                Return Helper.MyFormsFocuses.PlaylistManager
            Case "SimpleScheduler"
                Return Helper.MyFormsFocuses.PlaybackScheduler
            Case "BookScheduler"
                Return Helper.MyFormsFocuses.Bookmarks
            Case "MediaPlayer"
                Return Helper.MyFormsFocuses.MediaPlayer
            Case "VideoPlayer"
                Return Helper.MyFormsFocuses.VideoPlayer
            Case "Statistics"
                Return Helper.MyFormsFocuses.StatisticsPlayback
            Case "WeeklyScheduler"
                Return Helper.MyFormsFocuses.WeeklyScheduler
            Case "FullScreen"
                Return Helper.MyFormsFocuses.FullScreen
            Case "PicViewer"
                Return Helper.MyFormsFocuses.MainPictureView
            Case "SmallPlayer"
                Return Helper.MyFormsFocuses.SmallPlayer
            Case "DirectCreator"
                Return Helper.MyFormsFocuses.DirectCreator
            Case "CDDB"
                Return Helper.MyFormsFocuses.Cddb
            Case "RadioStations"
                Return Helper.MyFormsFocuses.RadioStation
            Case "LyricsEditor"
                Return Helper.MyFormsFocuses.LyricsEditor
            Case "AudioEditor"
                Return Helper.MyFormsFocuses.AudioEditor
            Case "CDGrabber"
                Return Helper.MyFormsFocuses.CDGrabber
            Case "Recorder"
                Return Helper.MyFormsFocuses.Recorder
            Case "VisualEditor"
                Return Helper.MyFormsFocuses.VisualEditor
            Case "Predictions"
                Return Helper.MyFormsFocuses.Predictions
            Case "Tagger"
                Return Helper.MyFormsFocuses.Tagger
            Case "CDCatalog"
                Return Helper.MyFormsFocuses.CDCataloger
            Case "PhotoAlbums"
                Return Helper.MyFormsFocuses.PhotoAlbums
            Case "PlaylistDatabase"
                Return Helper.MyFormsFocuses.PlaylistDatabase
            Case "MediaLibrary"
                Return Helper.MyFormsFocuses.MediaLibrary
            Case "MediaScan"
                Return Helper.MyFormsFocuses.MediaScanner
            Case "MathSystemsEditor"
                Return Helper.MyFormsFocuses.MathSystemsEditor
            Case "CreateTickets"
                Return Helper.MyFormsFocuses.CreateTickets
            Case "ManageMyTickets"
                Return Helper.MyFormsFocuses.ManageMyTickets
            Case "MathematicalSystems"
                Return Helper.MyFormsFocuses.MathematicalSystems
            Case "SystemPerformance"
                Return Helper.MyFormsFocuses.SystemPerformance
            Case "GetDrawingsOnline"
                Return Helper.MyFormsFocuses.GetDrawingsOnline
            Case "HistorySearch"
                Return Helper.MyFormsFocuses.HistorySearch
            Case "LicenseStatus"
                Return Helper.MyFormsFocuses.LicenseStatus
            Case "PlaylistConverter"
                Return Helper.MyFormsFocuses.PlaylistConventer
            Case "EasyEditor"
                Return Helper.MyFormsFocuses.EasyPlaylistEditor
            Case "PlaylistConverterWizard"
                Return Helper.MyFormsFocuses.PlaylistConverterWizard
            Case "PlaylistDatabaseWizard"
                Return Helper.MyFormsFocuses.PlaylistDatabaseWizard
            Case "PlaylisterWizard"
                Return Helper.MyFormsFocuses.PlaylisterWizard
            Case "GamesDatabasesMetro"
                Return Helper.MyFormsFocuses.GamesDatabasesMetro
            Case "PrizesEditorStand"
                Return Helper.MyFormsFocuses.PrizesEditor
            Case "Welcome"
                Return Helper.MyFormsFocuses.Welcome
            Case "GettingStartWizard"
                Return Helper.MyFormsFocuses.GettingStartWizard
            Case "GameSelector"
                Return Helper.MyFormsFocuses.GameSelector
            Case "DrawingsAddManual"
                Return Helper.MyFormsFocuses.DrawingsManual
            Case "EditDrawingsTime"
                Return Helper.MyFormsFocuses.EditDrawingsTime
            Case "SlipPrintingWizard"
                Return Helper.MyFormsFocuses.SlipPrintingWizard
            Case "GameDrawingTime"
                Return Helper.MyFormsFocuses.GameDrawingTime
            Case "DirectCreatorWizard"
                Return Helper.MyFormsFocuses.DirectCreatorWizard
            Case "CookiesManager"
                Return Helper.MyFormsFocuses.CookiesManager
            Case "PathEditors"
                Return Helper.MyFormsFocuses.PathEditors
            Case Else
        End Select
    End Function

    ''' <summary>
    ''' Maps an enum value back to a form name. Values not listed fall back to the enum's own name,
    ''' which is how Processor comes out as "Processor". GeneralOptions always maps back to
    ''' "GenOptions", so "Options" does not survive a round trip.
    ''' </summary>
    Public Shared Function AsgFormaToName(ByRef MyFocus As Helper.MyFormsFocuses) As String
        On Error Resume Next
        Select Case MyFocus
            Case Helper.MyFormsFocuses.ProcessorMetro
                Return "ProcessorMetro"
            Case Helper.MyFormsFocuses.ReplaceSearch
                Return "ReplaceSearch"
            Case Helper.MyFormsFocuses.VisualAnalyser
                Return "VisualAnalyser"
            Case Helper.MyFormsFocuses.MathAnalyser
                Return "MathAnalyser"
            Case Helper.MyFormsFocuses.BuyTicketsOnline
                Return "BuyTicketsOnline"
            Case Helper.MyFormsFocuses.DrawManager
                Return "DrawManager"
            Case Helper.MyFormsFocuses.CheckGameHits
                Return "CheckGameHits"
            Case Helper.MyFormsFocuses.GamesDatabases
                Return "GamesDatabases"
            Case Helper.MyFormsFocuses.GamesDatabasesMetro
                Return "GamesDatabasesMetro"
            Case Helper.MyFormsFocuses.StatisticsFinancial
                Return "Financial"
            Case Helper.MyFormsFocuses.LottoNotepad
                Return "LottoNotepad"
            Case Helper.MyFormsFocuses.NumbersReports
                Return "NumbersReports"
            Case Helper.MyFormsFocuses.FileViewer
                Return "FileViewer"
            Case Helper.MyFormsFocuses.Cryptography
                Return "Szyfry"
            Case Helper.MyFormsFocuses.DrivesInfo
                Return "DrivesInfo"
            Case Helper.MyFormsFocuses.PicturesConventer
                Return "PicturesConverter"
            Case Helper.MyFormsFocuses.FolderInformation
                Return "FolderInformation"
            Case Helper.MyFormsFocuses.MacrosEditor
                Return "MacrosEditor"
            Case Helper.MyFormsFocuses.StartManager
                Return "StartManager"
            Case Helper.MyFormsFocuses.Synchronizer
                Return "Synchronizer"
            Case Helper.MyFormsFocuses.FTPClient
                Return "FTPClient"
            Case Helper.MyFormsFocuses.FTPSites
                Return "FTPSites"
            Case Helper.MyFormsFocuses.GeneralOptions
                Return "GenOptions"
            Case Helper.MyFormsFocuses.LinkValidator
                Return "LinkValidator"
            Case Helper.MyFormsFocuses.CDDVDWriter
                Return "CDDVDWriter"
            Case Helper.MyFormsFocuses.MainPictureView
                Return "PicViewer"
            Case Helper.MyFormsFocuses.TextEditor
                Return "TextEditor"
            Case Helper.MyFormsFocuses.FileSearcher
                Return "FileSearcher"
            Case Helper.MyFormsFocuses.LinkEditor
                Return "LinkEditor"
            Case Helper.MyFormsFocuses.DictionariesManager
                Return "DictionariesManager"
            Case Helper.MyFormsFocuses.ArchiverOptions
                Return "ArchiverOptions"
            Case Helper.MyFormsFocuses.Renamer
                Return "Renamer"
            Case Helper.MyFormsFocuses.CopyMoveTo
                Return "CopyMoveTo"
            Case Helper.MyFormsFocuses.WindowsExplorer
                Return "WindowsExplorer"
            Case Helper.MyFormsFocuses.WindowsManager
                Return "WindowsManager"
            Case Helper.MyFormsFocuses.DailyScheduler
                Return "DailyScheduler"
            Case Helper.MyFormsFocuses.PlaylistManager
                Return "PlaylistManager"
            Case Helper.MyFormsFocuses.PlaybackScheduler
                Return "SimpleScheduler"
            Case Helper.MyFormsFocuses.Bookmarks
                Return "BookScheduler"
            Case Helper.MyFormsFocuses.MediaPlayer
                Return "MediaPlayer"
            Case Helper.MyFormsFocuses.VideoPlayer
                Return "VideoPlayer"
            Case Helper.MyFormsFocuses.StatisticsPlayback
                Return "Statistics"
            Case Helper.MyFormsFocuses.WeeklyScheduler
                Return "WeeklyScheduler"
            Case Helper.MyFormsFocuses.FullScreen
                Return "FullScreen"
            Case Helper.MyFormsFocuses.MainPictureView
                Return "PicViewer"
            Case Helper.MyFormsFocuses.SmallPlayer
                Return "SmallPlayer"
            Case Helper.MyFormsFocuses.DirectCreator
                Return "DirectCreator"
            Case Helper.MyFormsFocuses.Cddb
                Return "CDDB"
            Case Helper.MyFormsFocuses.RadioStation
                Return "RadioStations"
            Case Helper.MyFormsFocuses.LyricsEditor
                Return "LyricsEditor"
            Case Helper.MyFormsFocuses.AudioEditor
                Return "AudioEditor"
            Case Helper.MyFormsFocuses.CDGrabber
                Return "CDGrabber"
            Case Helper.MyFormsFocuses.Recorder
                Return "Recorder"
            Case Helper.MyFormsFocuses.VisualEditor
                Return "VisualEditor"
            Case Helper.MyFormsFocuses.Tagger
                Return "Tagger"
            Case Helper.MyFormsFocuses.CDCataloger
                Return "CDCatalog"
            Case Helper.MyFormsFocuses.PhotoAlbums
                Return "PhotoAlbums"
            Case Helper.MyFormsFocuses.PlaylistDatabase
                Return "PlaylistDatabase"
            Case Helper.MyFormsFocuses.MediaLibrary
                Return "MediaLibrary"
            Case Helper.MyFormsFocuses.MediaScanner
                Return "MediaScan"
            Case Helper.MyFormsFocuses.MathSystemsEditor
                Return "MathSystemsEditor"
            Case Helper.MyFormsFocuses.CreateTickets
                Return "CreateTickets"
            Case Helper.MyFormsFocuses.ManageMyTickets
                Return "ManageMyTickets"
            Case Helper.MyFormsFocuses.MathematicalSystems
                Return "MathematicalSystems"
            Case Helper.MyFormsFocuses.SystemPerformance
                Return "SystemPerformance"
            Case Helper.MyFormsFocuses.GetDrawingsOnline
                Return "GetDrawingsOnline"
            Case Helper.MyFormsFocuses.HistorySearch
                Return "HistorySearch"
            Case Helper.MyFormsFocuses.LicenseStatus
                Return "LicenseStatus"
            Case Helper.MyFormsFocuses.PlaylistConventer
                Return "PlaylistConverter"
            Case Helper.MyFormsFocuses.EasyPlaylistEditor
                Return "EasyEditor"
            Case Helper.MyFormsFocuses.PlaylistConverterWizard
                Return "PlaylistConverterWizard"
            Case Helper.MyFormsFocuses.PlaylistDatabaseWizard
                Return "PlaylistDatabaseWizard"
            Case Helper.MyFormsFocuses.PlaylisterWizard
                Return "PlaylisterWizard"
            Case Helper.MyFormsFocuses.PrizesEditor
                Return "PrizesEditorStand"
            Case Helper.MyFormsFocuses.DrawingsManual
                Return "DrawingsAddManual"
            Case Helper.MyFormsFocuses.EditDrawingsTime
                Return "EditDrawingsTime"
            Case Helper.MyFormsFocuses.SlipPrintingWizard
                Return "SlipPrintingWizard"
            Case Else
                Return MyFocus.ToString
        End Select
    End Function

    ''' <summary>
    ''' Converts the name through AsgFormaToFocuses and registers that value.
    ''' </summary>
    Public Shared Sub SetWindowStateIn(ByVal FormName As String, Optional ByVal SetAccesible As Boolean = True)
        On Error Resume Next
        Dim WindowFocus As Helper.MyFormsFocuses = AsgFormaToFocuses(FormName)
        SetWindowStateIn(WindowFocus, SetAccesible)
    End Sub
    Public Shared Sub SetWindowStateIn(ByVal FormFocus As Helper.MyFormsFocuses, Optional ByVal SetAccesible As Boolean = True)
        Try
            Dim nowy_stan As New MyWindowsSetStruct
            nowy_stan.Opened = True
            nowy_stan.AllowAcces = SetAccesible
            ' Remove followed by Add replaces an existing entry, so reopening a registered window
            ' refreshes its access flag instead of failing on a duplicate key; any error is caught
            ' and dropped.
            If MyWindows.ContainsKey(FormFocus) Then MyWindows.Remove(FormFocus)
            MyWindows.Add(FormFocus, nowy_stan)
        Catch ex As Exception
            Dim e As String = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Removing an absent key from a Dictionary only returns False, so closing a window that was
    ''' never registered changes nothing.
    ''' </summary>
    Public Shared Sub SetWindowStateOut(ByVal FormName As String)
        On Error Resume Next
        Dim WindowFocus As Helper.MyFormsFocuses = AsgFormaToFocuses(FormName)
        MyWindows.Remove(WindowFocus)
    End Sub
    Public Shared Sub SetWindowStateOut(ByVal FormFocus As Helper.MyFormsFocuses)
        On Error Resume Next
        MyWindows.Remove(FormFocus)
    End Sub

    ''' <summary>
    ''' The three overloads funnel into the enum version; a window counts as open only while it has
    ''' an entry whose Opened is True.
    ''' </summary>
    Public Shared Function IsWindowOpen(ByVal Forma As Form) As Boolean
        On Error Resume Next
        Dim WindowFocus As Helper.MyFormsFocuses = AsgFormaToFocuses(Forma.Name)
        Return IsWindowOpen(WindowFocus)
    End Function
    Public Shared Function IsWindowOpen(ByVal FormaName As String) As Boolean
        On Error Resume Next
        Dim WindowFocus As Helper.MyFormsFocuses = AsgFormaToFocuses(FormaName)
        Return IsWindowOpen(WindowFocus)
    End Function
    Public Shared Function IsWindowOpen(ByVal Fokus As Helper.MyFormsFocuses) As Boolean
        On Error Resume Next
        ' Checking the key first avoids the indexer's exception for windows never registered.
        If Not MyWindows.ContainsKey(Fokus) Then Return False
        Return MyWindows(Fokus).Opened
    End Function

#End Region
End Class
