''' <summary>
''' Win32 shell declarations shared by the file, folder, search and archive classes. Inheritable,
''' so a class that inherits it reaches the members unqualified.
''' </summary>
Public Class SystemCommons
    ''' <summary>
    ''' Shell special folder numbers. NONE, USER, TEMPORARY, HOMEGROUP, LIBRARIES and PORTABLE have
    ''' no Windows CSIDL; their numbers are ones no CSIDL uses, so the shell finds no folder for them.
    ''' </summary>
    Public Enum CSIDL As Integer
        NONE = -1
        DESKTOP = &H0
        INTERNET = &H1
        PROGRAMS = &H2
        CONTROLS = &H3
        PRINTERS = &H4
        PERSONAL = &H5
        FAVORITES = &H6
        STARTUP = &H7
        RECENT = &H8
        SENDTO = &H9
        BITBUCKET = &HA
        STARTMENU = &HB
        MYDOCUMENTS = &HC
        MYMUSIC = &HD
        MYVIDEO = &HE
        DESKTOPDIRECTORY = &H10
        DRIVES = &H11
        NETWORK = &H12
        NETHOOD = &H13
        FONTS = &H14
        TEMPLATES = &H15
        COMMON_STARTMENU = &H16
        APPDATA = &H1A
        ALTSTARTUP = &H1D
        INTERNET_CACHE = &H20
        COOKIES = &H21
        HISTORY = &H22
        SYSTEM = &H25
        PROGRAM_FILES = &H26
        MYPICTURES = &H27
        ADMINTOOLS = &H30
        CDBURN_AREA = &H3B
        USER = &HF0
        TEMPORARY = &HF1
        HOMEGROUP = &HF2
        LIBRARIES = &HF3
        PORTABLE = &HF4
    End Enum

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure SHFILEOPSTRUCT
        Public hwnd As IntPtr
        Public wFunc As Integer
        Public pFrom As String
        Public pTo As String
        Public fFlags As UShort
        Public fAnyOperationsAborted As Integer
        Public hNameMappings As IntPtr
        Public lpszProgressTitle As String
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure WIN32_FIND_DATA
        Public dwFileAttributes As Integer
        Public ftCreationTime As ComTypes.FILETIME
        Public ftLastAccessTime As ComTypes.FILETIME
        Public ftLastWriteTime As ComTypes.FILETIME
        Public nFileSizeHigh As Integer
        Public nFileSizeLow As Integer
        Public dwReserved0 As Integer
        Public dwReserved1 As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public cFileName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=14)> Public cAlternateFileName As String
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure SHFILEINFO
        Public hIcon As IntPtr
        Public iIcon As Integer
        Public dwAttributes As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public szDisplayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> Public szTypeName As String
    End Structure

    <Flags()>
    Public Enum SHGFI As Integer
        LARGEICON = &H0
        SMALLICON = &H1
        PIDL = &H8
        USEFILEATTRIBUTES = &H10
        ICON = &H100
        DISPLAYNAME = &H200
        SYSICONINDEX = &H4000
    End Enum

    <Flags()>
    Public Enum SHCONTF As Integer
        FOLDERS = &H20
        NONFOLDERS = &H40
    End Enum

    <Flags()>
    Public Enum SFGAO As Integer
        FOLDER = &H20000000
    End Enum

    <Flags()>
    Public Enum SHGDN As Integer
        FORPARSING = &H8000
    End Enum

    Public Shared cbFileInfo As Integer = Marshal.SizeOf(GetType(SHFILEINFO))

    Public Declare Auto Function SHGetFileInfo Lib "shell32.dll" (ByVal pszPath As String, ByVal dwFileAttributes As Integer, ByRef psfi As SHFILEINFO, ByVal cbFileInfo As Integer, ByVal uFlags As Integer) As IntPtr
    Public Declare Auto Function SHGetFileInfo Lib "shell32.dll" (ByVal pidl As IntPtr, ByVal dwFileAttributes As Integer, ByRef psfi As SHFILEINFO, ByVal cbFileInfo As Integer, ByVal uFlags As Integer) As IntPtr
    Public Declare Unicode Function SHGetFileInfoW Lib "shell32.dll" (ByVal pidl As IntPtr, ByVal dwFileAttributes As Integer, ByVal psfi As IntPtr, ByVal cbFileInfo As Integer, ByVal uFlags As Integer) As IntPtr
    Public Declare Function DestroyIcon Lib "user32.dll" (ByVal hIcon As IntPtr) As Boolean
    Public Declare Auto Function SendMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    <DllImport("shlwapi.dll", CharSet:=CharSet.Auto)>
    Public Shared Function StrRetToBuf(pstr As IntPtr, pidl As IntPtr, pszBuf As StringBuilder, cchBuf As Integer) As Integer
    End Function

    <ComImport(), Guid("00000000-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IUnknown
    End Interface

    ''' <summary>
    ''' Methods in vtable order up to GetUIObjectOf, the one called through this declaration.
    ''' </summary>
    <ComImport(), Guid("000214E6-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IShellFolder
        Sub ParseDisplayName(hwnd As IntPtr, pbc As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> pszDisplayName As String, ByRef pchEaten As Integer, ByRef ppidl As IntPtr, ByRef pdwAttributes As Integer)
        Sub EnumObjects(hwnd As IntPtr, grfFlags As SHCONTF, ByRef ppenumIDList As IEnumIDList)
        Sub BindToObject(pidl As IntPtr, pbc As IntPtr, ByRef riid As Guid, ByRef ppv As IntPtr)
        Sub BindToStorage(pidl As IntPtr, pbc As IntPtr, ByRef riid As Guid, ByRef ppv As IntPtr)
        <PreserveSig()>
        Function CompareIDs(lParam As IntPtr, pidl1 As IntPtr, pidl2 As IntPtr) As Integer
        Sub CreateViewObject(hwndOwner As IntPtr, ByRef riid As Guid, ByRef ppv As IntPtr)
        Sub GetAttributesOf(cidl As Integer, <MarshalAs(UnmanagedType.LPArray)> apidl As IntPtr(), ByRef rgfInOut As SFGAO)
        Sub GetUIObjectOf(hwndOwner As IntPtr, cidl As Integer, <MarshalAs(UnmanagedType.LPArray)> apidl As IntPtr(), ByRef riid As Guid, ByRef rgfReserved As Integer, ByRef ppv As IUnknown)
    End Interface

    ''' <summary>
    ''' Alloc and Realloc stand before Free to keep the vtable order.
    ''' </summary>
    <ComImport(), Guid("00000002-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IMalloc
        <PreserveSig()>
        Function Alloc(cb As Integer) As IntPtr
        <PreserveSig()>
        Function Realloc(pv As IntPtr, cb As Integer) As IntPtr
        <PreserveSig()>
        Sub Free(pv As IntPtr)
    End Interface

    ''' <summary>
    ''' GetNext is the interface's Next method; it returns 0 (S_OK) or 1 (S_FALSE) when none is left.
    ''' </summary>
    <ComImport(), Guid("000214F2-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IEnumIDList
        <PreserveSig()>
        Function GetNext(celt As Integer, ByRef rgelt As IntPtr, ByRef pceltFetched As Integer) As Integer
    End Interface

    <ComImport(), Guid("BB2E617C-0920-11D1-9A0B-00C04FC2D6C1"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IExtractImage
        Sub GetLocation(<MarshalAs(UnmanagedType.LPWStr)> pszPathBuffer As StringBuilder, cch As Integer, ByRef pdwPriority As Integer, ByRef prgSize As Size, dwRecClrDepth As Integer, ByRef pdwFlags As Integer)
        Sub Extract(ByRef phBmpThumbnail As IntPtr)
    End Interface
End Class
