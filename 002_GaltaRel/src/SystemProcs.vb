' Collects Windows helpers for a file-browsing UI: hardware and OS queries, drive substitution,
' the shell's own context menu for files, system icons and image lists, and thumbnail extraction.
' MyComputer reads hardware IDs through WMI and calls kernel32 and user32 directly.
' ShellContextMenu routes each request through one private NativeWindow that holds the shell's
' menu object while the popup is open, so owner-draw messages can be forwarded to it.
' SystemImageListManager fetches icons through SHGetFileInfo and, on XP or for archives, builds
' thumbnails with ShellThumbnail, which walks a folder with IShellFolder and IExtractImage;
' elsewhere it uses ShellObject from the Windows API Code Pack. The system image list handles
' exist only after Initializer has run, and MyComputer.OS must be set before GetThumbnail relies
' on it.
Option Compare Text
Option Explicit On

Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Management
Imports Microsoft.WindowsAPICodePack.Shell
Imports ValraBex
Imports ValraBex.Options
Imports GaltaRel.SystemCommons
Imports GaltaRel.Picture.PictureEdit
Imports GaltaRel.Drives
Imports GaltaRel.Folders

''' <summary>
''' Outer container for the nested helper classes; it holds no state of its own, and callers reach
''' the nested classes through it.
''' </summary>
Public Class SystemProcs
    Public Class MyComputer
        ''' <summary>
        ''' Backing value for OS. It stays NotSupported, the enum's default member, until the OS
        ''' setter has run once.
        ''' </summary>
        Protected Shared vOS As KomputerSystem
        Public Enum KomputerSystem
            NotSupported
            WinXP
            Vista
            Win7
            Win8
        End Enum
        Public Shared Property OS() As KomputerSystem
            Get
                Return vOS
            End Get
            Set(sOS As KomputerSystem)
                ' The incoming value is stored first but is always replaced by the detection
                ' below, because every integer major version is either at most 5 or at least 6.
                ' For example, version 6.0 gives Vista, 6.1 or 6.2 gives Win7, and 5.1 gives
                ' WinXP. This setter never produces Win8 or NotSupported.
                vOS = sOS
                Dim smajor, sMinor As Integer
                smajor = Environment.OSVersion.Version.Major
                sMinor = Environment.OSVersion.Version.Minor
                If smajor <= 5 Then vOS = KomputerSystem.WinXP
                If smajor >= 6 Then
                    If sMinor = 0 Then vOS = KomputerSystem.Vista Else vOS = KomputerSystem.Win7
                End If
            End Set
        End Property
        ''' <summary>
        ''' Queries every Win32_Processor instance through WMI and returns the processorId of the
        ''' last one enumerated. It returns an empty string when nothing is found.
        ''' </summary>
        Public Function CompGetProcessorId() As String
            On Error Resume Next
            Dim s As String = String.Empty
            Dim oquery As New SelectQuery("Win32_processor")
            Dim mos As ManagementObjectSearcher = New ManagementObjectSearcher(oquery)
            Dim oReturn As ManagementObjectCollection = mos.Get
            Dim item As ManagementObject
            ' Each pass overwrites s. If one item's property is null, ToString raises an error, On
            ' Error Resume Next skips the assignment, and the earlier value is kept.
            For Each item In oReturn
                s = item("processorId").ToString
            Next
            Return s
        End Function
        ''' <summary>
        ''' Returns the MAC address of the first IP-enabled network adapter configuration that WMI
        ''' reports, with the colons removed. If no adapter is IP-enabled, the result is an empty
        ''' string.
        ''' </summary>
        Public Function CompGetMACAddress() As String
            On Error Resume Next
            Dim mc As ManagementClass = New ManagementClass("Win32_NetworkAdapterConfiguration")
            Dim moc As ManagementObjectCollection = mc.GetInstances()
            Dim MACAddress As String = String.Empty
            For Each mo As ManagementObject In moc
                ' Once an address has been found, later adapters are not inspected and are not
                ' disposed. Only the adapters examined before the match are disposed here.
                If MACAddress.Equals(String.Empty) Then
                    If CBool(mo("IPEnabled")) Then MACAddress = mo("MacAddress").ToString()
                    mo.Dispose()
                End If
                ' Runs on every pass, so the stored address loses its separators. For example,
                ' AA:BB:CC:DD:EE:FF becomes AABBCCDDEEFF.
                MACAddress = MACAddress.Replace(":", String.Empty)
            Next
            Return MACAddress
        End Function
        ''' <summary>
        ''' Reads the volume serial number of the drive that holds the Windows system folder, via a
        ''' WMI Win32_LogicalDisk object keyed by drive letter.
        ''' </summary>
        Public Function CompGetVolumeSerial() As String
            On Error Resume Next
            ' Takes only the drive letter. For example, C:\Windows\system32 gives C, and the
            ' object path becomes win32_logicaldisk.deviceid="C:".
            Dim strDrivePath As String = Left(Environment.GetFolderPath(Environment.SpecialFolder.System), 1)
            Dim disk As New ManagementObject(String.Format("win32_logicaldisk.deviceid=""{0}:""", strDrivePath))
            disk.Get()
            Dim strVolumeSerial As String = disk("VolumeSerialNumber").ToString
            disk.Dispose()
            Return strVolumeSerial
        End Function
        ''' <summary>
        ''' Returns the SerialNumber of the last Win32_BaseBoard instance WMI enumerates, or an
        ''' empty string if there is none.
        ''' </summary>
        Public Function CompGetMotherBoardID() As String
            On Error Resume Next
            Dim s As String = String.Empty
            Dim oquery As New SelectQuery("Win32_BaseBoard")
            Dim mos As ManagementObjectSearcher = New ManagementObjectSearcher(oquery)
            Dim oReturn As ManagementObjectCollection = mos.Get
            Dim item As ManagementObject
            For Each item In oReturn
                s = item("SerialNumber").ToString
            Next
            Return s
        End Function
        ''' <summary>
        ''' Opens the Programs control panel applet in a minimized window. Nothing assigns the
        ''' Boolean result, so callers get False.
        ''' </summary>
        Public Function OpenAddRemovePrograms() As Boolean
            On Error Resume Next
            ' Only the first character of the version string is converted to a number. For
            ' example, a string that starts with "6.1" gives 6, which is below 7, so rundll32 is
            ' used.
            If Val(Left(My.Computer.Info.OSVersion, 1)) >= 7 Then
                Shell("control.exe appwiz.cpl", AppWinStyle.MinimizedFocus)
            Else
                Shell("rundll32.exe shell32.dll,Control_RunDLL appwiz.cpl", AppWinStyle.MinimizedFocus)
            End If
        End Function
        ''' <summary>
        ''' Reads a window's title through the ANSI GetWindowText declared below.
        ''' </summary>
        Public Function GetComputerWindowText(vHwnd As IntPtr) As String
            On Error Resume Next
            ' A buffer of 255 spaces is passed in. The call returns the number of characters
            ' written, and Left trims the buffer to that length, so a window with no title gives
            ' an empty string.
            Dim sWindowText As String = Space(255)
            Dim sWindowTextLen As Integer = GetWindowText(vHwnd, sWindowText, 255)
            sWindowText = Left(sWindowText, sWindowTextLen)
            Return sWindowText
        End Function
        ''' <summary>
        ''' Flag for DefineDosDevice that removes an existing drive mapping instead of creating one.
        ''' </summary>
        Private Const DDD_REMOVE_DEFINITION As Long = 2
        ''' <summary>
        ''' Maps a drive name such as "X:" to a folder path in the way the SUBST command does. A
        ''' nonzero return from DefineDosDevice means success, and errors give False through On
        ''' Error Resume Next.
        ''' </summary>
        Public Function Subst(Drive As String, Path As String) As Boolean
            On Error Resume Next
            Return (DefineDosDevice(0, Drive, Path) <> 0)
        End Function
        ''' <summary>
        ''' Removes a mapping created by Subst. There is no error trap here, so a failure inside the
        ''' call propagates to the caller.
        ''' </summary>
        Public Function UnSubst(Drive As String) As Boolean
            Return (DefineDosDevice(DDD_REMOVE_DEFINITION, Drive, Nothing) <> 0)
        End Function
        ''' <summary>
        ''' ANSI entry point. Drive and path strings are converted from .NET strings when
        ''' marshalled.
        ''' </summary>
        Private Declare Function DefineDosDevice Lib "kernel32" Alias "DefineDosDeviceA" (
                                                                ByVal dwFlags As Integer,
                                                                ByVal lpDeviceName As String,
                                                                Optional ByVal lpTargetPath As String = Nothing
                                                                ) As Integer
        Private Declare Function GetWindowText Lib "user32" Alias "GetWindowTextA" (
                                                                ByVal hwnd As IntPtr,
                                                                ByVal lpString As String,
                                                                ByVal cch As Integer
                                                                ) As Integer
        ''' <summary>
        ''' Gets the localized display name of the My Computer shell folder. It returns an empty
        ''' string when either shell call fails.
        ''' </summary>
        Public Shared Function GetMyComputerText() As String
            Dim pidlMyComputer As IntPtr   'receives PIDL for My Computer
            Dim ptrfInfo As IntPtr
            Dim nr, nrfInfo As Int32
            Dim sretString As String
            ' Obtains the folder's PIDL from its CSIDL. A nonzero result means failure, and the
            ' method returns before any memory is allocated.
            nr = ShellFolders.SHGetSpecialFolderLocation(IntPtr.Zero, CSIDL.DRIVES, pidlMyComputer)
            If nr <> 0 Then Return ""
            Try
                ' A fixed-size unmanaged buffer receives the file info. The PIDL flag tells
                ' SHGetFileInfoW that the first argument is an item ID list rather than a path.
                ptrfInfo = Marshal.AllocCoTaskMem(692)
                nrfInfo = CInt(SHGFI.DISPLAYNAME Or SHGFI.PIDL)
                nr = CInt(SHGetFileInfoW(pidlMyComputer, _
                        0, ptrfInfo, 692, nrfInfo))
                If nr = 0 Then Return ""
                ' The display name is read as a Unicode string at a fixed offset into the returned
                ' buffer.
                Dim ptrDisplayName As IntPtr = New IntPtr( _
                        ptrfInfo.ToInt32 + 12)
                sretString = Marshal.PtrToStringUni(ptrDisplayName)
            Finally
                ' The Finally block also runs on the early Return inside the Try, so both the info
                ' buffer and the PIDL are freed on every path after allocation.
                If Not ptrfInfo.Equals(IntPtr.Zero) Then    'Release the memory used for infos
                    Marshal.FreeCoTaskMem(ptrfInfo)
                End If
                If Not pidlMyComputer.Equals(IntPtr.Zero) Then  'Release the pointer 
                    Marshal.FreeCoTaskMem(pidlMyComputer)
                End If
            End Try
            Return sretString
        End Function

    End Class
    ''' <summary>
    ''' Public front for showing the Explorer context menu of a special folder, a single path or
    ''' several paths. It reports which well-known command the user picked.
    ''' </summary>
    Public Class ShellContextMenu
        ''' <summary>
        ''' Values returned by PopupMenu. They are mapped from fixed menu command ids in
        ''' PopupContextMenu, and any id not listed there leaves NoUserFeedback.
        ''' </summary>
        Public Enum ContextMenuResult
            NoUserFeedback = 0
            Cut = 1
            Copy = 2
            Paste = 3
            CreateShortcut = 4
            Delete = 5
            Rename = 6
            Properties = 7
            ContextMenuError = 8
            SharingAndSecurity = 9
        End Enum
        ''' <summary>
        ''' One instance serves every call, so only one shell menu object is alive at a time.
        ''' </summary>
        Private iscm As internalShellContextMenu = New internalShellContextMenu
        Public Function PopupMenu(specialFolder As System.Environment.SpecialFolder, parent As IntPtr) As ContextMenuResult
            Return iscm.PopupMenu(specialFolder, parent)
        End Function
        Public Function PopupMenu(path As String, parent As IntPtr) As ContextMenuResult
            Return iscm.PopupMenu(path, parent)
        End Function

        Public Function PopupMenu(paths As List(Of String), parent As IntPtr) As ContextMenuResult
            Return iscm.PopupMenu(paths, parent)
        End Function
        ''' <summary>
        ''' Subclasses the parent window for the duration of a popup, so that menu messages reach
        ''' WndProc and can be passed to the shell's menu handler.
        ''' </summary>
        Private Class internalShellContextMenu
            Inherits NativeWindow
            ''' <summary>
            ''' Kept as a field rather than a local so that WndProc can reach the menu while
            ''' TrackPopupMenu is running. The menu is released only when the next popup replaces
            ''' it.
            ''' </summary>
            Private contextMenu2 As Win32.IContextMenu2
            Public Function PopupMenu(specialFolder As System.Environment.SpecialFolder, parent As IntPtr) As ContextMenuResult
                ' Attaching to the parent handle must happen before the popup and be undone
                ' afterwards; otherwise the parent would keep being routed through this
                ' NativeWindow.
                AssignHandle(parent)
                Dim result = PopupContextMenu(ShellFolders.GetFolderPointerDirectly(parent, specialFolder), parent)
                ReleaseHandle()
                Return result
            End Function
            Public Function PopupMenu(path As String, parent As IntPtr) As ContextMenuResult
                AssignHandle(parent)
                Dim result = PopupContextMenu(Win32.ILCreateFromPath(path), parent)
                ReleaseHandle()
                Return result
            End Function
            ''' <summary>
            ''' Turns each path into an absolute item ID list. A path that cannot be parsed yields
            ''' IntPtr.Zero, which PopupContextMenu skips.
            ''' </summary>
            Public Function PopupMenu(paths As List(Of String), parent As IntPtr) As ContextMenuResult
                AssignHandle(parent)
                Dim pidls = New List(Of IntPtr)
                For Each filePath As String In paths
                    pidls.Add(Win32.ILCreateFromPath(filePath))
                Next
                Dim result = PopupContextMenu(pidls.ToArray(), parent)
                ReleaseHandle()
                Return result
            End Function
            ''' <summary>
            ''' Single-item case, wrapped into a one-element array for the common routine.
            ''' </summary>
            Private Function PopupContextMenu(pidl As IntPtr, parent As IntPtr) As ContextMenuResult
                Return PopupContextMenu(New IntPtr() {pidl}, parent)
            End Function
            ''' <summary>
            ''' Builds the shell menu into a temporary WinForms ContextMenu handle, shows it at the
            ''' mouse position, runs the chosen command, and maps the command id to
            ''' ContextMenuResult. Any exception becomes ContextMenuError.
            ''' </summary>
            Private Function PopupContextMenu(pidls As IntPtr(), parent As IntPtr) As ContextMenuResult

                Dim result As ContextMenuResult = ContextMenuResult.NoUserFeedback
                Dim popup As New ContextMenu()
                Dim pidlsRel As New List(Of IntPtr)
                Dim folderPtr As IShellFolder = Nothing
                Try
                    ' Each absolute PIDL is split into its parent folder and a child-relative ID.
                    ' folderPtr is overwritten on each bind, so it ends up as the parent of the
                    ' last item bound, and all relative IDs are later resolved against that one
                    ' folder. The items are therefore expected to share a parent.
                    For Each pidl In pidls
                        Dim pidlRel As IntPtr = Nothing
                        If Not pidl.Equals(IntPtr.Zero) Then
                            If Win32.SHBindToParent(pidl, New Guid("{000214E6-0000-0000-C000-000000000046}"), folderPtr, pidlRel) = Win32.ERROR_SUCCESS AndAlso folderPtr IsNot Nothing Then
                                pidlsRel.Add(pidlRel)
                            End If
                        End If
                    Next
                    ' If no item could be bound, folderPtr is still Nothing, and the call below
                    ' throws and is reported as ContextMenuError.
                    Dim pidlsRelArr() As IntPtr = pidlsRel.ToArray()
                    Dim prgf As UInt32 = 0
                    Dim iidContextMenu As Guid = Win32.IID_IContextMenu
                    Dim contextMenuPtr As IUnknown = Nothing
                    folderPtr.GetUIObjectOf(IntPtr.Zero, pidlsRelArr.Length, pidlsRelArr, iidContextMenu, Convert.ToInt32(prgf), contextMenuPtr)
                    ' Releases the menu object left from a previous popup before a new one is
                    ' stored.
                    If contextMenu2 IsNot Nothing Then
                        Marshal.ReleaseComObject(contextMenu2)
                        contextMenu2 = Nothing
                    End If
                    contextMenu2 = TryCast(contextMenuPtr, Win32.IContextMenu2)
                    If contextMenu2 IsNot Nothing Then
                        ' The cursor position is captured now, so the menu appears where the click
                        ' happened even if the mouse moves while the shell builds the menu.
                        Dim screenCursorPos As Point = Control.MousePosition
                        Dim flags As UInt32
                        ' Holding Shift passes a different query flag to the shell, so that the
                        ' menu the shell builds can differ from the normal one.
                        If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
                            flags = &H100
                        Else
                            flags = 0
                        End If
                        ' Menu items are numbered from 1 up to &HFFFF. Id 0 stays free to mean
                        ' that nothing was chosen.
                        contextMenu2.QueryContextMenu(popup.Handle, CType((0), UInt32), CType(1, UInt32), CType(&HFFFF, UInt32), flags)
                        ' The selected command id comes back as the return value; 0 means the menu
                        ' was dismissed.
                        Dim iSelected As UInt32 = Win32.TrackPopupMenu(popup.Handle, &H100UI, screenCursorPos.X, screenCursorPos.Y, 0, parent, IntPtr.Zero)
                        If Not iSelected = 0 Then
                            Dim gcmi As New Win32.CMINVOKECOMMANDINFO()
                            gcmi.cbSize = Marshal.SizeOf(gcmi)
                            gcmi.fMask = 0
                            gcmi.hwnd = Me.Handle
                            ' The shell expects an offset from the first id, so 1 is subtracted.
                            ' For example, choosing id 20 sends offset 19 and later maps to
                            ' Properties.
                            gcmi.lpVerb = CType(iSelected - 1 And &HFFFF, IntPtr)
                            gcmi.lpParameters = IntPtr.Zero
                            gcmi.lpDirectory = IntPtr.Zero
                            gcmi.nShow = 1
                            gcmi.dwHotKey = 0
                            gcmi.hIcon = IntPtr.Zero
                            contextMenu2.InvokeCommand(gcmi)
                        End If
                        ' These fixed ids only classify the result for the caller; the command
                        ' itself has already run through InvokeCommand.
                        Select Case iSelected
                            Case 0 ' No action
                                result = ContextMenuResult.NoUserFeedback
                            Case 25 ' Cut
                                result = ContextMenuResult.Cut
                            Case 26 ' Copy
                                result = ContextMenuResult.Copy
                            Case 27 ' Paste
                                result = ContextMenuResult.Paste
                            Case 17 ' CreateShortcut
                                result = ContextMenuResult.CreateShortcut
                            Case 18 ' Delete
                                result = ContextMenuResult.Delete
                            Case 19 ' Rename
                                result = ContextMenuResult.Rename
                            Case 20 ' Properties
                                result = ContextMenuResult.Properties
                            Case 94 ' SharingAndSecurity
                                result = ContextMenuResult.SharingAndSecurity
                        End Select
                    End If

                Catch ex As Exception
                    result = ContextMenuResult.ContextMenuError
                Finally
                    If folderPtr IsNot Nothing Then
                        Marshal.ReleaseComObject(folderPtr)
                        folderPtr = Nothing
                    End If
                    If popup IsNot Nothing Then
                        popup.Dispose()
                    End If
                End Try
                Return result
            End Function
            ''' <summary>
            ''' While the popup is open, initialization and owner-draw messages go to the shell menu
            ''' so that shell-drawn items and submenus can fill and paint themselves.
            ''' </summary>
            Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
                Select Case m.Msg
                    Case Win32.WM.INITMENUPOPUP, Win32.WM.DRAWITEM, Win32.WM.MEASUREITEM
                        If contextMenu2 IsNot Nothing Then
                            Try
                                contextMenu2.HandleMenuMsg(m.Msg, m.WParam, m.LParam)
                            Catch
                                ' Sometimes the method fails without reason (within the .NET wrapper)
                            End Try
                        End If
                        Exit Select
                    ' Swallowed so the parent does not open a second context menu while this one
                    ' is in use.
                    Case Win32.WM.CONTEXTMENU
                        Exit Select
                    Case Else
                        MyBase.WndProc(m)
                End Select
            End Sub

            ''' <summary>
            ''' Private interop declarations for the context menu. It inherits SystemCommons, so
            ''' shared declarations from there are in scope.
            ''' </summary>
            Private Class Win32
                Inherits SystemCommons
                Public Const ERROR_SUCCESS As Integer = 0
                ''' <summary>
                ''' Interface id requested from GetUIObjectOf; the returned object is then cast to
                ''' IContextMenu2.
                ''' </summary>
                Public Shared IID_IContextMenu As New Guid("{000214E4-0000-0000-C000-000000000046}")
                <DllImport("shell32.dll", CharSet:=CharSet.Auto)> _
                Public Shared Function ILCreateFromPath(<MarshalAs(UnmanagedType.LPTStr)> pszPath As String) As IntPtr
                End Function
                ''' <summary>
                ''' Splits an absolute PIDL into the parent folder interface and a pointer to the
                ''' last ID within it. ERROR_SUCCESS, zero, marks success.
                ''' </summary>
                <DllImport("shell32.dll")> _
                Public Shared Function SHBindToParent(pidl As IntPtr, <MarshalAs(UnmanagedType.LPStruct)> riid As Guid, <Out()> ByRef ppv As IShellFolder, <Out()> ByRef ppidlLast As IntPtr) As Integer
                End Function
                <DllImport("user32.dll")> _
                Public Shared Function TrackPopupMenu(hMenu As IntPtr, uFlags As UInt32, x As Integer, y As Integer, nReserved As Integer, hWnd As IntPtr, prcRect As IntPtr) As UInt32
                End Function

                ''' <summary>
                ''' Field order and types must match the native command-info layout, because cbSize
                ''' is computed from this structure and the shell reads it by position.
                ''' </summary>
                Public Structure CMINVOKECOMMANDINFO
                    Public cbSize As Integer
                    Public fMask As Integer
                    Public hwnd As IntPtr
                    Public lpVerb As IntPtr
                    Public lpParameters As IntPtr
                    Public lpDirectory As IntPtr
                    Public nShow As Integer
                    Public dwHotKey As Integer
                    Public hIcon As IntPtr
                End Structure
                Public Class WM
                    Public Const CONTEXTMENU As Integer = &H7B
                    Public Const INITMENUPOPUP As Integer = &H117
                    Public Const DRAWITEM As Integer = &H2B
                    Public Const MEASUREITEM As Integer = &H2C
                End Class

                ''' <summary>
                ''' COM reads this interface by vtable slot, so the members must stay in this order.
                ''' Members marked PreserveSig return raw HRESULTs instead of throwing.
                ''' </summary>
                <ComImport> _
                <Guid("000214F4-0000-0000-c000-000000000046")> _
                <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
                Public Interface IContextMenu2
                    <PreserveSig()> _
                    Function QueryContextMenu(hMenu As IntPtr, indexMenu As UInt32, idCmdFirst As UInt32, idCmdLast As UInt32, uFlags As UInt32) As Integer
                    <PreserveSig()> _
                    Function InvokeCommand(ByRef pici As CMINVOKECOMMANDINFO) As Integer
                    ''' <summary>
                    ''' Not PreserveSig, so a failing HRESULT from this member surfaces as an
                    ''' exception.
                    ''' </summary>
                    Sub GetCommandString(idCmd As UInt32, uFlags As UInt32, ByRef pwReserved As Integer, commandstring As IntPtr,
                                         cch As UInt32)
                    <PreserveSig()> _
                    Function HandleMenuMsg(uMsg As Integer, wParam As System.IntPtr, lParam As IntPtr) As Integer
                End Interface
            End Class
        End Class
    End Class
    ''' <summary>
    ''' Shared helpers for system icons: icon indexes, icons and bitmaps taken from the shell,
    ''' attaching the system image lists to list and tree views, and thumbnails.
    ''' </summary>
    Public Class SystemImageListManager
        Private Declare Function ImageList_GetIcon Lib "comctl32" (ByVal himl As IntPtr, ByVal i As Integer, ByVal flags As Integer) As IntPtr
        ''' <summary>
        ''' Set by Initializer so the two system image list handles are fetched only once per
        ''' process.
        ''' </summary>
        Private Shared Initialized As Boolean = False
        Private Shared smImgList As IntPtr = IntPtr.Zero
        Private Shared lgImgList As IntPtr = IntPtr.Zero
        Private Const LVS_SHAREIMAGELISTS As Integer = 64
        Private Const LVM_FIRST As Integer = &H1000
        Private Const LVM_SETIMAGELIST As Integer = (LVM_FIRST + 3)
        Private Const LVSIL_NORMAL As Integer = 0
        Private Const LVSIL_SMALL As Integer = 1
        Private Const LVSIL_STATE As Integer = 2
        Private Const TV_FIRST As Integer = &H1100
        Private Const TVM_SETIMAGELIST As Integer = (TV_FIRST + 9)
        Private Const TVSIL_NORMAL As Integer = 0
        Private Const TVSIL_STATE As Integer = 2
        Public Shared ImgList As ImageList = New ImageList
        Private Shared Table As Hashtable = New Hashtable(128)
        Private Shared Mutex As Mutex = New Mutex
        Private Shared mCnt, bCnt As Integer
        Public Shared ThumbIcon As Icon
        ''' <summary>
        ''' Returns the system image list index for a name based only on its attributes and
        ''' extension, so the file need not exist. Returns 0 when the shell call fails.
        ''' </summary>
        Public Shared Function IconIndexFromFileAttr(ByVal FileName As String, Optional ByVal smallIcon As Boolean = False) As Integer
            On Error Resume Next
            Dim shFi As SHFILEINFO = New SHFILEINFO()
            Dim FileInfoSize As Integer = Marshal.SizeOf(shFi.GetType)
            Dim hImgList As IntPtr = IntPtr.Zero
            If smallIcon Then
                hImgList = SHGetFileInfo(FileName, 0, shFi, FileInfoSize,
                                         CInt(SHGFI.SYSICONINDEX Or SHGFI.SMALLICON Or SHGFI.USEFILEATTRIBUTES))
            Else
                hImgList = SHGetFileInfo(FileName, 0, shFi, FileInfoSize,
                                         CInt(SHGFI.SYSICONINDEX Or SHGFI.LARGEICON Or SHGFI.USEFILEATTRIBUTES))
            End If
            ' A zero handle means SHGetFileInfo failed, and 0 is returned instead of an unset
            ' index.
            If hImgList.Equals(IntPtr.Zero) Then
                Return 0
            End If
            Return shFi.iIcon
        End Function
        ''' <summary>
        ''' Same as IconIndexFromFileAttr but without USEFILEATTRIBUTES, so the shell inspects the
        ''' real file or folder and can return per-file icons.
        ''' </summary>
        Public Shared Function IconIndexFromFileDisk(ByVal FileName As String, Optional ByVal smallIcon As Boolean = False) As Integer
            On Error Resume Next
            Dim shFi As SHFILEINFO = New SHFILEINFO()
            Dim FileInfoSize As Integer = Marshal.SizeOf(shFi.GetType)
            Dim hImgList As IntPtr = IntPtr.Zero
            If smallIcon Then
                hImgList = SHGetFileInfo(FileName, 0, shFi, FileInfoSize,
                                         CInt(SHGFI.SYSICONINDEX Or SHGFI.SMALLICON))
            Else
                hImgList = SHGetFileInfo(FileName, 0, shFi, FileInfoSize,
                                         CInt(SHGFI.SYSICONINDEX Or SHGFI.LARGEICON))
            End If
            If hImgList.Equals(IntPtr.Zero) Then
                Return 0
            End If
            Return shFi.iIcon
        End Function
        ''' <summary>
        ''' Fetches the shared small and large system image list handles by asking for the icon of a
        ''' ".txt" name with a fixed attribute value. Only the returned handles are kept.
        ''' </summary>
        Private Shared Sub Initializer()
            On Error Resume Next
            If Initialized Then Return
            Dim iFlag As Integer = SHGFI.SYSICONINDEX Or SHGFI.SMALLICON Or SHGFI.USEFILEATTRIBUTES
            Dim shfI As New SHFILEINFO
            smImgList = SHGetFileInfo(".txt", 128, shfI, cbFileInfo, iFlag)
            iFlag = SHGFI.SYSICONINDEX Or SHGFI.LARGEICON Or SHGFI.USEFILEATTRIBUTES
            lgImgList = SHGetFileInfo(".txt", 128, shfI, cbFileInfo, iFlag)
            Initialized = True
        End Sub
        ''' <summary>
        ''' Returns IntPtr.Zero until a method that calls Initializer has run, such as
        ''' GetIconFromSysImageList or SetListViewImageList.
        ''' </summary>
        Public Shared ReadOnly Property hSmallImageList As IntPtr
            Get
                Return smImgList
            End Get
        End Property
        Public Shared ReadOnly Property hLargeImageList As IntPtr
            Get
                Return lgImgList
            End Get
        End Property
        ''' <summary>
        ''' Builds an Icon from an entry of the small or large system image list, initializing the
        ''' handles first if needed.
        ''' </summary>
        Public Shared Function GetIconFromSysImageList(ByVal Index As Integer, Optional ByVal smallIcon As Boolean = False) As Icon
            On Error Resume Next
            Initializer()
            Dim vicon As Icon = Nothing
            Dim hIcon As IntPtr = IntPtr.Zero
            If smallIcon Then
                hIcon = ImageList_GetIcon(smImgList, Index, 0)
            Else
                hIcon = ImageList_GetIcon(lgImgList, Index, 0)
            End If
            If Not (IsNothing(hIcon)) Then
                vicon = Icon.FromHandle(hIcon)
            End If
            Return vicon
        End Function
        ''' <summary>
        ''' Gets the real file's shell icon as a Bitmap. The icon handle from SHGetFileInfo is
        ''' converted first and destroyed afterwards, so no handle is left open.
        ''' </summary>
        Public Shared Function GetDefaultImageFromFileDisk(ByVal FileName As String, ByVal SmallIcon As Boolean) As Bitmap
            On Error Resume Next
            Dim shfi As New SHFILEINFO
            If SmallIcon Then
                SHGetFileInfo(FileName, 0, shfi, Marshal.SizeOf(shfi), CInt(SHGFI.ICON Or SHGFI.SMALLICON))
            Else
                SHGetFileInfo(FileName, 0, shfi, Marshal.SizeOf(shfi), CInt(SHGFI.ICON Or SHGFI.LARGEICON))
            End If
            Dim B As Bitmap = Bitmap.FromHicon(shfi.hIcon)
            DestroyIcon(shfi.hIcon)
            Return B
        End Function
        ''' <summary>
        ''' Returns a new Icon sized 16x16 or 32x32, built from the shell's icon before the native
        ''' handle is destroyed. The result is set by assigning to the function name.
        ''' </summary>
        Public Shared Function GetDefaultIconFromFileDisk(ByVal FileName As String, ByVal SmallIcon As Boolean) As Icon
            On Error Resume Next
            Dim shfi As New SHFILEINFO
            Dim StructSize As Integer = Marshal.SizeOf(shfi)
            If SmallIcon Then
                SHGetFileInfo(FileName, 0, shfi, StructSize, CInt(SHGFI.ICON Or SHGFI.SMALLICON))
                Dim myImageIcon As Icon = New Icon(Icon.FromHandle(shfi.hIcon), 16, 16)
                GetDefaultIconFromFileDisk = myImageIcon
            Else
                SHGetFileInfo(FileName, 0, shfi, StructSize, CInt(SHGFI.ICON Or SHGFI.LARGEICON))
                Dim myImageIcon As Icon = New Icon(Icon.FromHandle(shfi.hIcon), 32, 32)
                GetDefaultIconFromFileDisk = myImageIcon
            End If
            DestroyIcon(shfi.hIcon)
        End Function
        ''' <summary>
        ''' Attribute-only variant of GetDefaultImageFromFileDisk: it works for names that do not
        ''' exist on disk, since the icon comes from the extension.
        ''' </summary>
        Public Shared Function GetDefaultImageFromFileAttr(ByVal FileName As String, ByVal SmallIcon As Boolean) As Bitmap
            On Error Resume Next
            Dim shfi As New SHFILEINFO
            If SmallIcon Then
                SHGetFileInfo(FileName, 0, shfi, Marshal.SizeOf(shfi),
                              CInt(SHGFI.ICON Or SHGFI.SMALLICON Or SHGFI.USEFILEATTRIBUTES))
            Else
                SHGetFileInfo(FileName, 0, shfi, Marshal.SizeOf(shfi),
                              CInt(SHGFI.ICON Or SHGFI.LARGEICON Or SHGFI.USEFILEATTRIBUTES))
            End If
            Dim B As Bitmap = Bitmap.FromHicon(shfi.hIcon)
            DestroyIcon(shfi.hIcon)
            Return B
        End Function
        Public Shared Function GetDefaultIconFromFileAttr(ByVal FileName As String, ByVal SmallIcon As Boolean) As Icon
            On Error Resume Next
            Dim shfi As New SHFILEINFO
            Dim StructSize As Integer = Marshal.SizeOf(shfi)
            If SmallIcon Then
                SHGetFileInfo(FileName, 0, shfi, StructSize,
                              CInt(SHGFI.ICON Or SHGFI.SMALLICON Or SHGFI.USEFILEATTRIBUTES))
            Else
                SHGetFileInfo(FileName, 0, shfi, StructSize,
                              CInt(SHGFI.ICON Or SHGFI.LARGEICON Or SHGFI.USEFILEATTRIBUTES))
            End If
            ' The icon is cloned before DestroyIcon, so the returned object does not rely on the
            ' handle destroyed below.
            Dim I As Icon = CType(Icon.FromHandle(shfi.hIcon).Clone(), Icon)
            GetDefaultIconFromFileAttr = I
            DestroyIcon(shfi.hIcon)
        End Function
        ''' <summary>
        ''' With ForSystemImages, both the small and normal slots of the list view get the shared
        ''' system lists. Otherwise only the normal slot gets the caller's handle.
        ''' </summary>
        Public Shared Sub SetListViewImageList(ByVal listView As ListView, ByVal ForSystemImages As Boolean,
                                               ByVal ImgListHandle As IntPtr)
            On Error Resume Next
            Initializer()
            If ForSystemImages Then
                SendMessage(listView.Handle, LVM_SETIMAGELIST, CType(LVSIL_SMALL, IntPtr), smImgList)
                SendMessage(listView.Handle, LVM_SETIMAGELIST, CType(LVSIL_NORMAL, IntPtr), lgImgList)
            Else
                SendMessage(listView.Handle, LVM_SETIMAGELIST, CType(LVSIL_NORMAL, IntPtr), ImgListHandle)
            End If
        End Sub
        ''' <summary>
        ''' Attaches the small system list to the tree view, either as its normal image list or as
        ''' its state image list.
        ''' </summary>
        Public Shared Sub SetTreeViewImageList(ByVal treeView As TreeView, ByVal forStateImages As Boolean)
            On Error Resume Next
            Initializer()
            Dim wParam As Integer = TVSIL_NORMAL
            If forStateImages Then wParam = TVSIL_STATE
            SendMessage(treeView.Handle, TVM_SETIMAGELIST, CType(wParam, IntPtr), smImgList)
        End Sub
        ''' <summary>
        ''' Convenience wrapper that builds a ShellFileInfo for a path and asks GetThumbnail for the
        ''' default medium size.
        ''' </summary>
        Public Shared Function GetThumbnailKnownFile(ByVal vPath As String) As Bitmap
            On Error Resume Next
            Dim shf As Helper.ShellFileInfo = New Helper.ShellFileInfo
            shf.Path = vPath
            Dim B As Bitmap = GetThumbnail(shf)
            shf = Nothing
            Return B
        End Function

        ''' <summary>
        ''' Returns a preview bitmap for a shell item. On WinXP, or for archive files, it uses fixed
        ''' resources, SHGetFileInfo icons and ShellThumbnail; elsewhere it uses ShellObject
        ''' thumbnails, where GetLargeSize 0, 1 and 2 select medium, large and extra-large. Any
        ''' other size leaves the result Nothing.
        ''' </summary>
        Public Shared Function GetThumbnail(she As Helper.ShellFileInfo, Optional GetLargeSize As Byte = 0) As Bitmap
            On Error Resume Next
            ' Or evaluates both sides, so she must not be Nothing here.
            If (MyComputer.OS = MyComputer.KomputerSystem.WinXP) Or (she.IsArchiveFile) Then
                ' Archive items and UNC paths starting with \\ get resource images or
                ' attribute-based icons, so no real file needs to be opened.
                If she.IsArchiveFile Or she.Path.StartsWith("\\") Then
                    If she.IsDisk Then Return MakeTransp(My.Resources.Network48)
                    If she.IsFolder Then Return MakeTransp(My.Resources.Folder)
                    If she.IsArchiveFile Then Return New Bitmap(GetDefaultImageFromFileAttr(she.Path, False))
                End If
                ' Virtual shell paths that start with ::{ are matched by display name against a
                ' few known folders, ignoring case. Anything else gets the generic folder or file
                ' image.
                If she.Path.StartsWith("::{") Then
                    Select Case LCase(she.DisplayName)
                        Case "computer" : Return MakeTransp(My.Resources.Computer)
                        Case "libraries" : Return MakeTransp(My.Resources.Libs)
                        Case "homegroup" : Return MakeTransp(My.Resources.HomeGroup)
                        Case "network" : Return MakeTransp(My.Resources.NetworkComputer)
                        Case "recycle bin" : Return MakeTransp(My.Resources.Recycle)
                        Case Else
                            If she.IsFolder Then
                                Return MakeTransp(My.Resources.Folder)
                            Else
                                Return MakeTransp(My.Resources.File)
                            End If
                    End Select
                End If
                ' Data2 is expected to hold a DriveInfo for disk items; its drive type picks the
                ' default disk image.
                If she.IsDisk Then Return GetDiskDefaultIcon(CType(she.Data2, IO.DriveInfo).DriveType, she.Path)
                ' The thumbnail is requested at 80 by 100. If extraction fails, ShellThumbnail
                ' falls back to a resource or shell icon, and rz.FromSgfi reports that fallback.
                Dim sth As ShellThumbnail = New ShellThumbnail
                sth.DesiredSize = New Size(80, 100)
                Dim rz As ShellThumbnail.RezultStructure = sth.GetThumbnail(she)
                Dim NewThumbnail As Bitmap = New Bitmap(sth.ThumbNail)
                Dim sExt As String = LCase(Path.GetExtension(she.Path))
                ' Transparency is applied to extracted folder previews and to the listed
                ' extensions. The InStr test is a substring match, so ".png" is found at position
                ' 5. An empty extension also matches, because InStr returns 1 for an empty search
                ' string.
                If (Not rz.FromSgfi) And (she.IsFolder) Then
                    NewThumbnail.MakeTransparent()
                ElseIf InStr(".gif.png.lnk", sExt) > 0 Then
                    NewThumbnail.MakeTransparent()
                End If
                sth = Nothing
                Return NewThumbnail
            Else
                ' On later systems the Code Pack parses the path into a ShellObject. A path it
                ' cannot resolve falls back to the folder or file resource.
                Dim iShellItem As ShellObject = ShellObject.FromParsingName(she.Path)
                If iShellItem Is Nothing Then
                    If she.IsFolder Then
                        GetThumbnail = My.Resources.Folder
                    Else
                        GetThumbnail = My.Resources.File
                    End If
                Else
                    Dim sExt As String = LCase(Path.GetExtension(she.Path))
                    ' A non-empty extension selects per-type handling. Items without one, such as
                    ' folders, always go through MakeTransp.
                    If sExt > "" Then
                        Select Case GetLargeSize
                            Case 0
                                ' This placeholder is then overwritten below. It survives only if
                                ' the conversion raises an error, which On Error Resume Next
                                ' skips, for example when New Bitmap receives Nothing.
                                If iShellItem.Thumbnail.MediumBitmap Is Nothing Then
                                    If she.IsFolder Then
                                        GetThumbnail = My.Resources.Folder
                                    Else
                                        GetThumbnail = My.Resources.File
                                    End If
                                End If
                                ' Video and common image formats keep their thumbnail as-is.
                                ' Extensions in RenderedThumbnails go through MakeTranspForSquare,
                                ' and the rest through MakeTransp.
                                If InStr(".mpg.mpeg.asf.avi.wmv", sExt) > 0 Then
                                    GetThumbnail = New Bitmap(iShellItem.Thumbnail.MediumBitmap)
                                ElseIf InStr(RenderedThumbnails, sExt) > 0 Then
                                    GetThumbnail = MakeTranspForSquare(iShellItem.Thumbnail.MediumBitmap)
                                ElseIf InStr(".jpg.jpeg.gif.bmp.png.tif", sExt) > 0 Then
                                    GetThumbnail = New Bitmap(iShellItem.Thumbnail.MediumBitmap)
                                Else
                                    GetThumbnail = MakeTransp(iShellItem.Thumbnail.MediumBitmap)
                                End If
                            Case 1
                                If InStr(".mpg.mpeg.asf.avi.wmv", sExt) > 0 Then
                                    GetThumbnail = New Bitmap(iShellItem.Thumbnail.LargeBitmap)
                                ElseIf InStr(RenderedThumbnails, sExt) > 0 Then
                                    GetThumbnail = MakeTranspForSquare(iShellItem.Thumbnail.LargeBitmap)
                                ElseIf InStr(".jpg.jpeg.gif.bmp.png.tif", sExt) > 0 Then
                                    GetThumbnail = New Bitmap(iShellItem.Thumbnail.LargeBitmap)
                                Else
                                    GetThumbnail = MakeTransp(iShellItem.Thumbnail.LargeBitmap)
                                End If
                            Case 2
                                If InStr(".mpg.mpeg.asf.avi.wmv", sExt) > 0 Then
                                    GetThumbnail = New Bitmap(iShellItem.Thumbnail.ExtraLargeBitmap)
                                ElseIf InStr(RenderedThumbnails, sExt) > 0 Then
                                    GetThumbnail = MakeTranspForSquare(iShellItem.Thumbnail.ExtraLargeBitmap)
                                ElseIf InStr(".jpg.jpeg.gif.bmp.png.tif", sExt) > 0 Then
                                    GetThumbnail = New Bitmap(iShellItem.Thumbnail.ExtraLargeBitmap)
                                Else
                                    GetThumbnail = MakeTransp(iShellItem.Thumbnail.ExtraLargeBitmap)
                                End If
                        End Select
                    Else
                        Select Case GetLargeSize
                            Case 0 : GetThumbnail = MakeTransp(iShellItem.Thumbnail.MediumBitmap)
                            Case 1 : GetThumbnail = MakeTransp(iShellItem.Thumbnail.LargeBitmap)
                            Case 2 : GetThumbnail = MakeTransp(iShellItem.Thumbnail.ExtraLargeBitmap)
                        End Select
                    End If
                    ' The ShellObject is disposed after its bitmap has been copied or converted.
                    iShellItem.Dispose()
                End If
            End If
        End Function
    End Class
    ''' <summary>
    ''' Extracts a thumbnail for one file by enumerating its parent folder through IShellFolder and
    ''' asking the matching item for IExtractImage. Each call replaces the held bitmap, which stays
    ''' valid until the next GetThumbnail or Dispose.
    ''' </summary>
    Private Class ShellThumbnail
        Implements IDisposable
        Private _desiredSize As Size
        ''' <summary>
        ''' Shell allocator used to free PIDLs returned by the shell. It is obtained lazily and
        ''' released in Dispose.
        ''' </summary>
        Private alloc As IMalloc = Nothing
        Private disposed As Boolean = False
        Public Structure RezultStructure
            Public FromSgfi As Boolean
            Public Success As Boolean
        End Structure
        Private _thumbNail As Bitmap
        Public ReadOnly Property ThumbNail As Bitmap
            Get
                Return _thumbNail
            End Get
        End Property
        Public Property DesiredSize As Size
            Get
                Return _desiredSize
            End Get
            Set(ByVal value As Size)
                _desiredSize = value
            End Set
        End Property
        ''' <summary>
        ''' Fetches the allocator on first use. After Dispose it is no longer fetched, and Nothing
        ''' is returned.
        ''' </summary>
        Private ReadOnly Property Allocator As IMalloc
            Get
                If Not disposed AndAlso alloc Is Nothing Then
                    UnmanagedMethods.SHGetMalloc(alloc)
                End If
                Return alloc
            End Get
        End Property
        ''' <summary>
        ''' Tries one enumerated child. If its file name does not match the target,
        ''' case-insensitively, it returns Success False so the caller keeps looking. On a match it
        ''' extracts a bitmap or falls back to a default image.
        ''' </summary>
        Private Function GetThumbNailPicture(fileName As String, pidl As IntPtr,
                                             item As IShellFolder, IsFolder As Boolean) As RezultStructure

            Dim hBmp As IntPtr = IntPtr.Zero
            Dim NoFolderIcon As Boolean
            Dim Extract As IExtractImage = Nothing
            Dim rez As New RezultStructure
            NoFolderIcon = True
            Try
                Dim itemPath As String
                itemPath = PathFromPidl(pidl, item)
                ' Only the file-name parts are compared. For example, C:\a\Photo.JPG matches
                ' photo.jpg; the folder is already fixed by the enumeration.
                If IO.Path.GetFileName(itemPath).ToUpper().Equals(IO.Path.GetFileName(fileName).ToUpper()) Then
                    Dim prgf As Integer = Nothing
                    ' The out parameter is typed as IExtractImage, so the GUID passed must be that
                    ' interface's id. A Nothing result means the item has no extractor, and Exit
                    ' Try goes straight to the fallback in Finally.
                    item.GetUIObjectOf(IntPtr.Zero, 1,
                                       pidl, New Guid("BB2E617C-0920-11d1-9A0B-00C04FC2D6C1"),
                                       prgf, Extract)
                    If Extract Is Nothing Then Exit Try
                    Dim thumbSize As Size
                    thumbSize = New Size
                    thumbSize.Width = DesiredSize.Width
                    thumbSize.Height = DesiredSize.Height
                    ' The extractor is told the requested size, 32-bit colour and the quality,
                    ' no-border and original-size flags before Extract. A COMException from either
                    ' call leaves hBmp zero, which leads to the fallback.
                    Dim pathBuffer As New StringBuilder(260, 260)
                    Dim priority, colorDepth As Integer
                    priority = 0
                    colorDepth = 32
                    Dim extractFlags As EIEIFLAG = _
                         EIEIFLAG.IEIFLAG_QUALITY Or _
                        EIEIFLAG.IEIFLAG_NOBORDER Or _
                        EIEIFLAG.IEIFLAG_ORIGSIZE
                    Dim flags As Integer
                    flags = CInt(extractFlags)
                    Try
                        Extract.GetLocation(pathBuffer, pathBuffer.Capacity,
                                                                   priority, thumbSize, colorDepth, flags)
                        Extract.Extract(hBmp)
                    Catch comex As System.Runtime.InteropServices.COMException
                    End Try
                    ' The GDI bitmap is copied into a managed Bitmap here and deleted in Finally.
                    If hBmp <> IntPtr.Zero Then
                        _thumbNail = Image.FromHbitmap(hBmp)
                        rez.Success = True
                    End If
                    ' Cleared after release so that Finally does not release the same object a
                    ' second time.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(Extract)
                    Extract = Nothing
                Else
                    ' A non-matching item must not trigger the fallback, or the first child
                    ' enumerated would end the search with a default image.
                    NoFolderIcon = False
                End If
            Catch ex As Exception
            Finally
                If hBmp <> IntPtr.Zero Then
                    UnmanagedMethods.DeleteObject(hBmp)
                End If
                If Extract IsNot Nothing Then
                    Marshal.ReleaseComObject(Extract)
                End If
                ' For the matching item only: when extraction produced nothing, folders get the
                ' folder resource and files their shell icon. FromSgfi is set so callers can tell
                ' a fallback from a real thumbnail.
                If (NoFolderIcon) And (Not rez.Success) Then
                    If IsFolder Then
                        _thumbNail = My.Resources.Folder
                    Else
                        _thumbNail = SystemImageListManager.GetDefaultImageFromFileDisk(fileName, False)
                    End If
                    If Not _thumbNail Is Nothing Then
                        rez.Success = True
                        rez.FromSgfi = True
                    End If
                End If
            End Try
            Return rez
        End Function
        ''' <summary>
        ''' Resolves the item's parent folder from the desktop, enumerates it one child at a time,
        ''' and tries each child until one succeeds or the enumeration ends. Returns a
        ''' RezultStructure, with both flags False when nothing was produced.
        ''' </summary>
        Public Function GetThumbnail(she As Helper.ShellFileInfo) As RezultStructure

            ' An empty path returns the structure's default value, with Success and FromSgfi both
            ' False.
            If String.IsNullOrEmpty(she.Path) = True Then Return Nothing
            ' The previous bitmap is disposed before a new one can be produced, so a bitmap taken
            ' from ThumbNail earlier becomes invalid.
            If _thumbNail IsNot Nothing Then
                _thumbNail.Dispose()
                _thumbNail = Nothing
            End If
            Dim desktop As IShellFolder = Nothing
            Dim rez As New RezultStructure

            Try
                desktop = getDesktopFolder
            Catch ex As Exception
                Return Nothing
            End Try

            If desktop IsNot Nothing Then
                Dim pidlParent As IntPtr = IntPtr.Zero
                Try
                    Dim eaten As Integer = 0
                    Dim attribs As Integer = 0
                    ' Virtual ::{ paths are parsed whole; ordinary paths are parsed as their
                    ' containing directory, whose children are then searched.
                    If she.Path.StartsWith("::{") Then
                        desktop.ParseDisplayName(0, IntPtr.Zero, she.Path, eaten, pidlParent, attribs)
                    Else
                        Dim vPath As String = IO.Path.GetDirectoryName(she.Path)
                        desktop.ParseDisplayName(0, IntPtr.Zero, vPath, eaten, pidlParent, attribs)
                    End If
                Catch ex As Exception
                    Marshal.ReleaseComObject(desktop)
                    Return rez
                End Try
                ' Each early exit below releases the COM objects and the parent PIDL obtained so
                ' far before returning.
                If (pidlParent <> IntPtr.Zero) Then
                    Dim folder As IShellFolder = Nothing
                    Try
                        desktop.BindToObject(pidlParent, IntPtr.Zero, New Guid("000214E6-0000-0000-C000-000000000046"),
                                                   folder)
                    Catch ex As Exception
                        Marshal.ReleaseComObject(desktop)
                        Allocator.Free(pidlParent)
                        Return rez
                    End Try
                    If folder IsNot Nothing Then
                        Dim enu As IEnumIDList = Nothing
                        Try
                            ' Folders and non-folders are both enumerated, so the target is found
                            ' whether it is a file or a subfolder.
                            folder.EnumObjects(IntPtr.Zero,
                                                      SHCONTF.FOLDERS Or SHCONTF.NONFOLDERS,
                                                      enu)
                        Catch ex As Exception
                            Marshal.ReleaseComObject(folder)
                            Marshal.ReleaseComObject(desktop)
                            Allocator.Free(pidlParent)
                            Return rez
                        End Try
                        If enu IsNot Nothing Then
                            Dim n As Integer = 0
                            Dim s As IntPtr = IntPtr.Zero
                            Dim e As Integer = 0
                            Dim fetched As Boolean = False
                            ' A nonzero result from GetNext ends the loop, whether the list is
                            ' exhausted or an error occurred. Each returned PIDL is freed with the
                            ' shell allocator after it has been tried.
                            While Not fetched
                                n = enu.GetNext(1, s, e)
                                If n <> 0 Then
                                    s = IntPtr.Zero
                                    fetched = True
                                Else
                                    Dim sp As String = ShellFolders.GetPathFromIntPtr(s)
                                    rez = GetThumbNailPicture(she.Path, s, folder, she.IsFolder)
                                    If rez.Success Then
                                        fetched = True
                                    End If
                                End If
                                If s <> IntPtr.Zero Then Allocator.Free(s)
                            End While
                            Marshal.ReleaseComObject(enu)
                        End If
                        Marshal.ReleaseComObject(folder)
                    End If
                    Allocator.Free(pidlParent)
                End If
                Marshal.ReleaseComObject(desktop)
            End If
            Return rez
        End Function
        ''' <summary>
        ''' Gets the parsing name of a child PIDL by having the folder fill a STRRET buffer and
        ''' converting it with StrRetToBuf. Errors leave an empty string.
        ''' </summary>
        Private Function PathFromPidl(ByVal filepidl As IntPtr, MyFolder As IShellFolder) As String
            On Error Resume Next
            Dim result As StringBuilder
            Dim retVal As Integer
            Dim flags As SHGDN = SHGDN.FORPARSING
            ' The unmanaged buffer is allocated and its first four bytes cleared before the shell
            ' writes into it. It is freed right after conversion.
            Dim strr As IntPtr = Marshal.AllocCoTaskMem(524)
            Marshal.WriteInt32(strr, 0, 0)
            result = New StringBuilder(524)
            MyFolder.GetDisplayNameOf(filepidl, flags, strr)
            retVal = StrRetToBuf(strr, filepidl, result, 524)
            Marshal.FreeCoTaskMem(strr)
            Return result.ToString
        End Function
        ''' <summary>
        ''' Returns the desktop IShellFolder, or Nothing if the call fails; the result code is not
        ''' checked.
        ''' </summary>
        Private ReadOnly Property getDesktopFolder() As IShellFolder
            Get
                Dim RezDesktop As IShellFolder = Nothing
                Dim result As Integer
                result = UnmanagedMethods.SHGetDesktopFolder(RezDesktop)
                Return RezDesktop
            End Get
        End Property
        ''' <summary>
        ''' Releases the allocator and the held bitmap once. Later calls do nothing because of the
        ''' disposed flag.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Not disposed Then
                If alloc IsNot Nothing Then
                    Marshal.ReleaseComObject(alloc)
                End If
                alloc = Nothing
                If _thumbNail IsNot Nothing Then
                    _thumbNail.Dispose()
                End If
                disposed = True
            End If
        End Sub
        ''' <summary>
        ''' The finalizer falls back to Dispose, so the allocator is released even when callers
        ''' never dispose.
        ''' </summary>
        Protected Overrides Sub Finalize()
            Try
                Dispose()
            Finally
                MyBase.Finalize()
            End Try
        End Sub
        ''' <summary>
        ''' Flag bits for IExtractImage.GetLocation. GetThumbNailPicture combines QUALITY, NOBORDER
        ''' and ORIGSIZE.
        ''' </summary>
        Private Enum EIEIFLAG As Integer
            IEIFLAG_ASYNC = &H1
            IEIFLAG_CACHE = &H2
            IEIFLAG_ASPECT = &H4
            IEIFLAG_OFFLINE = &H8
            IEIFLAG_GLEAM = &H10
            IEIFLAG_SCREEN = &H20
            IEIFLAG_ORIGSIZE = &H40
            IEIFLAG_NOSTAMP = &H80
            IEIFLAG_NOBORDER = &H100
            IEIFLAG_QUALITY = &H200
        End Enum
        ''' <summary>
        ''' COM calls this interface by vtable slot, so the member order must follow the native
        ''' IShellFolder. This private copy types GetUIObjectOf's output as IExtractImage.
        ''' </summary>
        <System.Runtime.InteropServices.ComImport(), _
                              Guid("000214E6-0000-0000-C000-000000000046"), _
         System.Runtime.InteropServices.InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
        Private Interface IShellFolder
            Function ParseDisplayName(hwndOwner As Integer, pbcReserved As IntPtr,
                                      <MarshalAsAttribute(UnmanagedType.LPWStr)> lpszDisplayName As [String],
                                      ByRef pchEaten As Integer, ByRef ppidl As IntPtr, ByRef pdwAttributes As Integer) As Integer

            Sub EnumObjects(hwndOwner As IntPtr, <MarshalAs(UnmanagedType.U4)> grfFlags As SHCONTF, ByRef ppenumIDList As IEnumIDList)

            Function BindToObject(pidl As IntPtr, pbcReserved As IntPtr, ByRef riid As Guid,
                                  ByRef ppvOut As IShellFolder) As Integer

            Sub BindToStorage(pidl As IntPtr, pbcReserved As IntPtr, ByRef riid As Guid, ppvObj As IntPtr)

            <PreserveSig()> _
            Function CompareIDs(lParam As IntPtr, pidl1 As IntPtr, pidl2 As IntPtr) As Integer

            Sub CreateViewObject(hwndOwner As IntPtr, ByRef riid As Guid, ppvOut As IntPtr)
            Sub GetAttributesOf(cidl As Integer, apidl As IntPtr, <MarshalAs(UnmanagedType.U4)> ByRef rgfInOut As SFGAO)

            Sub GetUIObjectOf(hwndOwner As IntPtr, cidl As Integer, ByRef apidl As IntPtr, ByRef riid As Guid, ByRef prgfInOut As Integer, ByRef ppvOut As IExtractImage)
            Function GetDisplayNameOf(pidl As IntPtr, <MarshalAs(UnmanagedType.U4)> uFlags As SHGDN, lpName As IntPtr) As Integer

            Sub SetNameOf(hwndOwner As IntPtr, pidl As IntPtr,
                          <MarshalAs(UnmanagedType.LPWStr)> lpszName As String,
                          <MarshalAs(UnmanagedType.U4)> uFlags As SHCONTF, ByRef ppidlOut As IntPtr)

        End Interface
        ''' <summary>
        ''' Direct shell and GDI entry points used by ShellThumbnail for the allocator, the desktop
        ''' folder and releasing extracted bitmaps.
        ''' </summary>
        Private Class UnmanagedMethods
            <DllImport("shell32", CharSet:=CharSet.Auto)> _
            Friend Shared Function SHGetMalloc(ByRef ppMalloc As IMalloc) As Integer
            End Function
            <DllImport("shell32", CharSet:=CharSet.Auto)> _
            Friend Shared Function SHGetDesktopFolder(ByRef ppshf As SystemProcs.ShellThumbnail.IShellFolder) As Integer
            End Function
            <DllImport("shell32", CharSet:=CharSet.Auto)> _
            Friend Shared Function SHGetPathFromIDList(pidl As IntPtr, pszPath As [StringBuilder]) As Integer
            End Function
            <DllImport("gdi32", CharSet:=CharSet.Auto)> _
            Friend Shared Function DeleteObject(hObject As IntPtr) As Integer
            End Function
        End Class
    End Class
End Class
