' Translates between Windows special-folder identifiers (CSIDL values), shell namespace paths of
' the form ::{GUID}, real file system paths and English display names, using shell32 calls and
' fixed lookup tables. GUIDToPath chains GUIDToCLSID, CLSIDtoPath and GuidToLiteral to turn a
' namespace path into something displayable. The shared SpecFoldersTable is filled once by
' PopulateSpecFoldersTable through the private AddFoldersHelper: Known Folder entries are used on
' Vista and Windows 7, SHGetFileInfo entries elsewhere. FindSpecFolder fills the table on demand
' and searches it by display name. Most methods run under On Error Resume Next, so failures
' produce empty or default results instead of exceptions.
Option Compare Text
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text
Imports ValraBex

Partial Public Class Folders
    Public Class ShellFolders
#Region "ShellAPI"
        ''' <summary>
        ''' Two overloads of the same shell32 export differ only in the type of folder identifier
        ''' they accept. Both enums marshal as their underlying integer. A return of 0 (S_OK) means
        ''' out_ppidl holds a PIDL allocated by the shell.
        ''' </summary>
        Public Declare Ansi Function SHGetSpecialFolderLocation Lib "shell32.dll" (ByVal in_hwndOwner As IntPtr, ByVal csidl As SystemCommons.CSIDL, ByRef out_ppidl As IntPtr) As Integer

        Public Declare Ansi Function SHGetSpecialFolderLocation Lib "shell32.dll" (ByVal in_hwndOwner As IntPtr, ByVal specialFolder As Environment.SpecialFolder, ByRef out_ppidl As IntPtr) As Integer

        ''' <summary>
        ''' The Ansi variant writes the path into lpszPath and returns non-zero on success. With
        ''' fCreate False a missing folder is not created.
        ''' </summary>
        Public Declare Ansi Function SHGetSpecialFolderPath Lib "shell32.dll" Alias "SHGetSpecialFolderPathA" ( _
              ByVal hWndOwner As IntPtr, _
              ByVal lpszPath As System.Text.StringBuilder, _
              ByVal nFolder As Integer, _
              ByVal fCreate As Boolean) As Integer

        ''' <summary>
        ''' Writes the file system path for a PIDL into vPath and returns non-zero only when the
        ''' PIDL maps to a real path.
        ''' </summary>
        Public Declare Ansi Function SHGetPathFromIDList Lib "shell32.dll" ( _
                    ByVal pidl As IntPtr, ByVal vPath As StringBuilder) As Integer

        Public Declare Ansi Function GetFolderPath Lib "shell32.dll" Alias "SHGetFolderPathA" (ByVal hwndOwner As IntPtr, ByVal nFolder As Int32, ByVal hToken As Int32, ByVal dwFlags As Int32, ByVal lpszPath As String) As Integer

#End Region

#Region "CSLIDs"
        ''' <summary>
        ''' Shared cache of special folders. Every AddFoldersHelper method appends to it, and
        ''' PopulateSpecFoldersTable treats any existing row as meaning the table is already filled.
        ''' </summary>
        Public Shared SpecFoldersTable As HelperTables.SpecFolderDataTable = New HelperTables.SpecFolderDataTable

        ''' <summary>
        ''' Converts a PIDL, such as one from GetFolderPointerDirectly, into a file system path. A
        ''' virtual folder with no path, or any error, gives an empty string.
        ''' </summary>
        Public Shared Function GetPathFromIntPtr(cID As IntPtr) As String
            On Error Resume Next
            ' The capacity of 500 is the buffer size passed to the API. The initial single space
            ' is replaced by the call's output.
            Dim vPath As New System.Text.StringBuilder(" ", 500)
            Dim ret As Integer = SHGetPathFromIDList(cID, vPath)
            ' The path is returned only when the call reports success and the buffer is non-empty.
            ' Otherwise the result is an empty string.
            If ret <> 0 And vPath.Length > 0 Then GetPathFromIntPtr = vPath.ToString : Exit Function
            GetPathFromIntPtr = ""
        End Function

        ''' <summary>
        ''' Maps the codes 1 to 35 to folder paths. Codes 1 to 9 use My.Computer SpecialDirectories,
        ''' and the rest use Environment.GetFolderPath, with several codes sharing the System
        ''' folder. Any other code gives an empty string. A lookup that throws is skipped, so the
        ''' function returns Nothing. Callers must keep their codes in step with this table.
        ''' </summary>
        Public Shared Function SpecialFolderPath(ByVal FolderID As Short) As String
            On Error Resume Next
            Select Case FolderID
                Case 1
                    SpecialFolderPath = My.Computer.FileSystem.SpecialDirectories.AllUsersApplicationData
                Case 2
                    SpecialFolderPath = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData
                Case 3
                    SpecialFolderPath = My.Computer.FileSystem.SpecialDirectories.Desktop
                Case 4
                    SpecialFolderPath = My.Computer.FileSystem.SpecialDirectories.MyDocuments
                Case 5
                    SpecialFolderPath = My.Computer.FileSystem.SpecialDirectories.MyMusic
                Case 6
                    SpecialFolderPath = My.Computer.FileSystem.SpecialDirectories.MyPictures
                Case 7
                    SpecialFolderPath = My.Computer.FileSystem.SpecialDirectories.ProgramFiles
                Case 8
                    SpecialFolderPath = My.Computer.FileSystem.SpecialDirectories.Programs
                Case 9
                    SpecialFolderPath = My.Computer.FileSystem.SpecialDirectories.Temp
                Case 10
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.System)
                Case 11
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles)
                Case 12
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Templates) + "\system32"
                Case 13
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.System)
                Case 14
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.System)
                Case 15
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Favorites)
                Case 16
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Startup)
                Case 17
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Recent)
                Case 18
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.SendTo)
                Case 19
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.System)
                Case 20
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.StartMenu)
                Case 21
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
                Case 22
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.MyComputer)
                Case 23
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.System)
                Case 24
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.System)
                Case 25
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.System)
                Case 26
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.System)
                Case 27
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.System)
                Case 28
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.System)
                Case 29
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.System)
                Case 30
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
                Case 31
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.InternetCache)
                Case 32
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Templates)
                Case 33
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
                Case 34
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Cookies)
                Case 35
                    SpecialFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.History)
                Case Else
                    SpecialFolderPath = ""
            End Select
        End Function

        ''' <summary>
        ''' Returns the PIDL when the shell call reports 0, and the default IntPtr.Zero otherwise.
        ''' The caller owns the returned PIDL.
        ''' </summary>
        Public Shared Function GetFolderPointerDirectly(ByVal owner As IntPtr, ByVal specialFolder As Environment.SpecialFolder) As IntPtr
            On Error Resume Next
            Dim pidl As IntPtr
            If SHGetSpecialFolderLocation(owner, specialFolder, pidl) = 0 Then
                GetFolderPointerDirectly = pidl
            Else
            End If
        End Function

        ''' <summary>
        ''' Same behaviour as the overload above, but keyed by a CSIDL value.
        ''' </summary>
        Public Shared Function GetFolderPointerDirectly(ByVal owner As IntPtr, ByVal csidl As SystemCommons.CSIDL) As IntPtr
            On Error Resume Next
            Dim pidl As IntPtr
            If SHGetSpecialFolderLocation(owner, csidl, pidl) = 0 Then
                GetFolderPointerDirectly = pidl
            Else
            End If
        End Function

        'http://support.microsoft.com/kb/310294/EN
        Public Shared Function CLSIDtoGUID(ID As SystemCommons.CSIDL) As String
            ' Returns the namespace path for the eleven CSIDL values listed, and an empty string
            ' for any other. For example, BITBUCKET gives
            ' ::{645FF040-5081-101B-9F08-00AA002F954E}.
            On Error Resume Next

            Select Case ID
                Case SystemCommons.CSIDL.DESKTOP
                    CLSIDtoGUID = "00021400-0000-0000-C000-000000000046"
                Case SystemCommons.CSIDL.DRIVES
                    CLSIDtoGUID = "20D04FE0-3AEA-1069-A2D8-08002B30309D"
                Case SystemCommons.CSIDL.MYDOCUMENTS
                    CLSIDtoGUID = "450D8FBA-AD25-11D0-98A8-0800361B1103"
                Case SystemCommons.CSIDL.CONTROLS
                    CLSIDtoGUID = "21EC2020-3AEA-1069-A2DD-08002B30309D"
                Case SystemCommons.CSIDL.FAVORITES
                    CLSIDtoGUID = "1A9BA3A0-143A-11CF-8350-444553540000"
                Case SystemCommons.CSIDL.NETWORK
                    CLSIDtoGUID = "F02C1A0D-BE21-4350-88B0-7367FC96EF3C"
                Case SystemCommons.CSIDL.NETHOOD
                    CLSIDtoGUID = "208D2C60-3AEA-1069-A2D7-08002B30309D"
                Case SystemCommons.CSIDL.COMMON_STARTMENU
                    CLSIDtoGUID = "4622AD11-FF23-11D0-8D34-00A0C90F2719"
                Case SystemCommons.CSIDL.BITBUCKET
                    CLSIDtoGUID = "645FF040-5081-101B-9F08-00AA002F954E"
                Case SystemCommons.CSIDL.HOMEGROUP
                    CLSIDtoGUID = "B4FB3F98-C1EA-428D-A78A-D1F5659CBA93"
                Case SystemCommons.CSIDL.LIBRARIES
                    CLSIDtoGUID = "031E4825-7B94-4DC3-B131-E946B44C8DD5"
                Case Else : CLSIDtoGUID = ""
            End Select
            ' Comparing with > "" is true for any non-empty text, so the braces and the ::{ prefix
            ' are added only when a GUID was found.
            If CLSIDtoGUID > "" Then CLSIDtoGUID = "::{" & CLSIDtoGUID & "}"
        End Function

        ''' <summary>
        ''' Asks the shell for the real folder path first. If that fails, Desktop, My Computer,
        ''' Control Panel and Recycle Bin get fixed English names, and every other id returns the
        ''' empty string set below. GUIDToPath depends on that empty string to fall back to
        ''' GuidToLiteral.
        ''' </summary>
        Public Shared Function CLSIDtoPath(cID As SystemCommons.CSIDL) As String
            On Error Resume Next
            Dim ret As Integer
            CLSIDtoPath = ""
            Dim vPath As New System.Text.StringBuilder(" ", 500)
            ' cID is passed where the declaration expects an Integer, so VB converts the enum to
            ' its underlying value.
            ret = SHGetSpecialFolderPath(IntPtr.Zero, vPath, cID, False)
            If ret = 0 Then
                Select Case cID
                    Case SystemCommons.CSIDL.DESKTOP
                        CLSIDtoPath = "Desktop"
                    Case SystemCommons.CSIDL.DRIVES
                        CLSIDtoPath = "My Computer"
                    Case SystemCommons.CSIDL.CONTROLS
                        CLSIDtoPath = "Control Panel"
                    Case SystemCommons.CSIDL.BITBUCKET
                        CLSIDtoPath = "Recycle Bin"
                    Case SystemCommons.CSIDL.INTERNET
                    Case SystemCommons.CSIDL.PROGRAMS
                    Case SystemCommons.CSIDL.PRINTERS
                    Case SystemCommons.CSIDL.PERSONAL
                    Case SystemCommons.CSIDL.FAVORITES
                    Case SystemCommons.CSIDL.STARTUP
                    Case SystemCommons.CSIDL.RECENT
                    Case SystemCommons.CSIDL.SENDTO
                    Case SystemCommons.CSIDL.STARTMENU
                    Case SystemCommons.CSIDL.MYDOCUMENTS
                    Case SystemCommons.CSIDL.MYMUSIC
                    Case SystemCommons.CSIDL.MYVIDEO
                    Case SystemCommons.CSIDL.DESKTOPDIRECTORY

                    Case Else
                        Exit Function

                End Select
            Else : CLSIDtoPath = vPath.ToString
            End If
        End Function

        ''' <summary>
        ''' Uses DataRoutines.BetweenChars to take the text between { and }, then maps it to a
        ''' CSIDL. Many recognised GUIDs map to NONE, just as unrecognised ones do, so a NONE result
        ''' cannot tell them apart. Option Compare Text makes the Select Case match lower-case GUIDs
        ''' too.
        ''' </summary>
        Public Shared Function GUIDToCLSID(vpath As String) As SystemCommons.CSIDL
            On Error Resume Next
            Dim cID As String
            Dim vStartChars As String = "{"
            Dim vEndChars As String = "}"
            cID = DataRoutines.BetweenChars(vpath, vStartChars, vEndChars)
            Select Case cID
                Case "00021400-0000-0000-C000-000000000046" : GUIDToCLSID = SystemCommons.CSIDL.DESKTOP
                Case "00021401-0000-0000-C000-000000000046" : GUIDToCLSID = SystemCommons.CSIDL.NONE
                Case "00EEBF57-477D-4084-9921-7AB3C2C9459D" : GUIDToCLSID = SystemCommons.CSIDL.NONE
                Case "09799AFB-AD67-11D1-ABCD-00C04FC30936" : GUIDToCLSID = SystemCommons.CSIDL.NONE
                Case "0AFACED1-E828-11D1-9187-B532F1E9575D", "0D2E74C4-3C34-11D2-A27E-00C04FC30871", "0E5CBF21-D15F-11D0-8301-00AA005B4383" : GUIDToCLSID = SystemCommons.CSIDL.NONE
                Case "12518493-00B2-11D2-9FA5-9E3420524153" : GUIDToCLSID = SystemCommons.CSIDL.NONE
                Case "1A9BA3A0-143A-11CF-8350-444553540000" : GUIDToCLSID = SystemCommons.CSIDL.FAVORITES
                Case "1EBDCF80-A200-11D0-A3A4-00C04FD706EC" : GUIDToCLSID = SystemCommons.CSIDL.NONE
                Case "1F4DE370-D627-11D1-BA4F-00A0C91EEDBA" : GUIDToCLSID = SystemCommons.CSIDL.NONE
                Case "F02C1A0D-BE21-4350-88B0-7367FC96EF3C" : GUIDToCLSID = SystemCommons.CSIDL.NETWORK
                Case "208D2C60-3AEA-1069-A2D7-08002B30309D" : GUIDToCLSID = SystemCommons.CSIDL.NETHOOD
                Case "20B1CB23-6968-4EB9-B7D4-A66D00D07CEE" : GUIDToCLSID = SystemCommons.CSIDL.NONE
                Case "20D04FE0-3AEA-1069-A2D8-08002B30309D"
                    If InStr(vpath, "?\usb#", CompareMethod.Text) > 0 Then
                        GUIDToCLSID = SystemCommons.CSIDL.PORTABLE
                    Else
                        GUIDToCLSID = SystemCommons.CSIDL.DRIVES
                    End If

                Case "B4FB3F98-C1EA-428D-A78A-D1F5659CBA93" : GUIDToCLSID = SystemCommons.CSIDL.HOMEGROUP
                Case "031E4825-7B94-4DC3-B131-E946B44C8DD5" : GUIDToCLSID = SystemCommons.CSIDL.LIBRARIES
                Case "21EC2020-3AEA-1069-A2DD-08002B30309D" : GUIDToCLSID = SystemCommons.CSIDL.CONTROLS
                ' Three different GUIDs map to PRINTERS, and the next two lines likewise send
                ' three GUIDs to COMMON_STARTMENU.
                Case "2227A280-3AEA-1069-A2DE-08002B30309D", "24F14F01-7B1C-11D1-838F-0000F80461CF", "24F14F02-7B1C-11D1-838F-0000F80461CF" : GUIDToCLSID = SystemCommons.CSIDL.PRINTERS
                Case "26FDC864-BE88-46E7-9235-032D8EA5162E" : GUIDToCLSID = SystemCommons.CSIDL.NONE
                Case "3F454F0E-42AE-4D7C-8EA3-328250D6E272" : GUIDToCLSID = SystemCommons.CSIDL.NONE
                Case "3F6953F0-5359-47FC-BD99-9F2CB95A62FD" : GUIDToCLSID = SystemCommons.CSIDL.STARTMENU
                Case "450D8FBA-AD25-11D0-98A8-0800361B1103" : GUIDToCLSID = SystemCommons.CSIDL.MYDOCUMENTS
                Case "4622AD11-FF23-11D0-8D34-00A0C90F2719" : GUIDToCLSID = SystemCommons.CSIDL.COMMON_STARTMENU
                Case "48E7CAAB-B918-4E58-A94D-505519C795DC", "53C74826-AB99-4D33-ACA4-3117F51D3788" : GUIDToCLSID = SystemCommons.CSIDL.COMMON_STARTMENU
                Case "59031A47-3F72-44A7-89C5-5595FE6B30EE" : GUIDToCLSID = SystemCommons.CSIDL.PERSONAL
                Case "645FF040-5081-101B-9F08-00AA002F954E" : GUIDToCLSID = SystemCommons.CSIDL.BITBUCKET
                Case "66742402-F9B9-11D1-A202-0000F81FEDEE" : GUIDToCLSID = SystemCommons.CSIDL.NONE
                Case "7BE9D83C-A729-4D97-B5A7-1B7313C39E0A" : GUIDToCLSID = SystemCommons.CSIDL.PROGRAMS
                Case "84720068-F106-4B58-A4C6-189382AB39BD" : GUIDToCLSID = SystemCommons.CSIDL.NONE
                Case "A2A9545D-A0C2-42B4-9708-A0B2BADD77C8" : GUIDToCLSID = SystemCommons.CSIDL.NONE
                Case "E17D4FC0-5564-11D1-83F2-00A0C90DC849" : GUIDToCLSID = SystemCommons.CSIDL.NONE
                Case "F3364BA0-65B9-11CE-A9BA-00AA004AE837" : GUIDToCLSID = SystemCommons.CSIDL.NONE
                Case "F46316E4-FB1B-46EB-AEDF-9520BFBB916A" : GUIDToCLSID = SystemCommons.CSIDL.NONE
                Case "FBEB8A05-BEEE-4442-804E-409D6C4515E9" : GUIDToCLSID = SystemCommons.CSIDL.NONE
                Case "FEF10DED-355E-4E06-9381-9B24D7F7CC88", "FEF10FA2-355E-4E06-9381-9B24D7F7CC88" : GUIDToCLSID = SystemCommons.CSIDL.NONE
                Case Else : GUIDToCLSID = SystemCommons.CSIDL.NONE
            End Select

        End Function

        ''' <summary>
        ''' GUIDs that have a CSIDL go through CLSIDtoPath, falling back to GuidToLiteral when that
        ''' returns empty. GUIDs that map to NONE go straight to GuidToLiteral. For example, the
        ''' Recycle Bin GUID yields either the path reported by the shell or the fixed name Recycle
        ''' Bin.
        ''' </summary>
        Public Shared Function GUIDToPath(GuidPath As String) As String
            On Error Resume Next
            Dim Cs As Integer
            ' Cs is declared as Integer, so the enum result is compared with NONE by value.
            Cs = GUIDToCLSID(GuidPath)
            If Cs = SystemCommons.CSIDL.NONE Then
                GUIDToPath = GuidToLiteral(GuidPath) : Exit Function
            Else
                GUIDToPath = CLSIDtoPath(Cs)
                If GUIDToPath = "" Then GUIDToPath = GuidToLiteral(GuidPath)
            End If
        End Function

        ''' <summary>
        ''' Maps the GUID between the braces to an English display name. Any GUID that is not listed
        ''' gives 'Unknown'.
        ''' </summary>
        Private Shared Function GuidToLiteral(vpath As String) As String
            On Error Resume Next
            Dim cID As String
            Dim vStartChars As String = "{"
            Dim vEndChars As String = "}"
            cID = DataRoutines.BetweenChars(vpath, vStartChars, vEndChars)
            Select Case cID
                Case "00021400-0000-0000-C000-000000000046" : GuidToLiteral = "Desktop"
                Case "00021401-0000-0000-C000-000000000046" : GuidToLiteral = "Link"
                Case "00EEBF57-477D-4084-9921-7AB3C2C9459D" : GuidToLiteral = "Burn Merged Folder"
                Case "09799AFB-AD67-11D1-ABCD-00C04FC30936" : GuidToLiteral = "Open With Context Menu Handler"
                Case "0AFACED1-E828-11D1-9187-B532F1E9575D", "0D2E74C4-3C34-11D2-A27E-00C04FC30871", "0E5CBF21-D15F-11D0-8301-00AA005B4383" : GuidToLiteral = "Folder Shortcut"
                Case "12518493-00B2-11D2-9FA5-9E3420524153" : GuidToLiteral = "Mounted Volume"
                Case "1A9BA3A0-143A-11CF-8350-444553540000" : GuidToLiteral = "Favorites"
                Case "1EBDCF80-A200-11D0-A3A4-00C04FD706EC" : GuidToLiteral = "Thumbnails"
                Case "1F4DE370-D627-11D1-BA4F-00A0C91EEDBA" : GuidToLiteral = "Computer Search Results Folder"
                Case "F02C1A0D-BE21-4350-88B0-7367FC96EF3C" : GuidToLiteral = "Network"
                Case "208D2C60-3AEA-1069-A2D7-08002B30309D" : GuidToLiteral = "My Network Places"
                Case "20B1CB23-6968-4EB9-B7D4-A66D00D07CEE" : GuidToLiteral = "Folder View Host"
                Case "20D04FE0-3AEA-1069-A2D8-08002B30309D" : GuidToLiteral = "My Computer"
                Case "B4FB3F98-C1EA-428D-A78A-D1F5659CBA93" : GuidToLiteral = "Homegroup"
                Case "031E4825-7B94-4DC3-B131-E946B44C8DD5"
                    ' Any Libraries path containing 'ms' (case-insensitive) gets the name that
                    ' follows the closing brace. Mid is 1-based while LastIndexOf is 0-based, so
                    ' the +2 starts just after the brace. For example,
                    ' ::{031E4825-7B94-4DC3-B131-E946B44C8DD5}\Music.library-ms gives 'Libraries -
                    ' Music', because .library-ms is removed as the extension.
                    If InStr(vpath, "ms", CompareMethod.Text) > 0 Then
                        GuidToLiteral = "Libraries - " & IO.Path.GetFileNameWithoutExtension(Mid(vpath, vpath.LastIndexOf("}") + 2))
                    Else : GuidToLiteral = "Libraries"
                    End If
                Case "21EC2020-3AEA-1069-A2DD-08002B30309D" : GuidToLiteral = "Control Panel"
                Case "2227A280-3AEA-1069-A2DE-08002B30309D", "24F14F01-7B1C-11D1-838F-0000F80461CF", "24F14F02-7B1C-11D1-838F-0000F80461CF" : GuidToLiteral = "Printers"
                Case "26FDC864-BE88-46E7-9235-032D8EA5162E" : GuidToLiteral = "Merged Folder"
                Case "3F454F0E-42AE-4D7C-8EA3-328250D6E272" : GuidToLiteral = "Automation context menu "
                Case "3F6953F0-5359-47FC-BD99-9F2CB95A62FD" : GuidToLiteral = "Personal Start Menu"
                Case "450D8FBA-AD25-11D0-98A8-0800361B1103" : GuidToLiteral = "My Documents"
                Case "4622AD11-FF23-11D0-8D34-00A0C90F2719" : GuidToLiteral = "Common Start Menu "
                Case "48E7CAAB-B918-4E58-A94D-505519C795DC", "53C74826-AB99-4D33-ACA4-3117F51D3788" : GuidToLiteral = "Start Menu Folder"
                Case "59031A47-3F72-44A7-89C5-5595FE6B30EE" : GuidToLiteral = "Shared Documents Folder"
                Case "645FF040-5081-101B-9F08-00AA002F954E" : GuidToLiteral = "Recycle Bin"
                Case "66742402-F9B9-11D1-A202-0000F81FEDEE" : GuidToLiteral = "Unknown"
                Case "7BE9D83C-A729-4D97-B5A7-1B7313C39E0A" : GuidToLiteral = "Programs Folder"
                Case "84720068-F106-4B58-A4C6-189382AB39BD" : GuidToLiteral = "Virtual Storage Object"
                Case "A2A9545D-A0C2-42B4-9708-A0B2BADD77C8" : GuidToLiteral = "Start Menu Pin"
                Case "E17D4FC0-5564-11D1-83F2-00A0C90DC849" : GuidToLiteral = "Search Results Folder"
                Case "F3364BA0-65B9-11CE-A9BA-00AA004AE837" : GuidToLiteral = "Shell File System Folder"
                Case "F46316E4-FB1B-46EB-AEDF-9520BFBB916A" : GuidToLiteral = "Dynamic Storage Object"
                Case "FBEB8A05-BEEE-4442-804E-409D6C4515E9" : GuidToLiteral = "Shell Folder for CD Burning"
                Case "FEF10DED-355E-4E06-9381-9B24D7F7CC88", "FEF10FA2-355E-4E06-9381-9B24D7F7CC88" : GuidToLiteral = "Composite Folder"
                Case Else : GuidToLiteral = "Unknown"
            End Select
            Exit Function
        End Function

        ''' <summary>
        ''' Supplies English fallback names, used by AddShfiFolder when the shell returns no display
        ''' name. USER gives the current Windows user name, and any unlisted value gives 'Unknown'.
        ''' </summary>
        Private Shared Function CSLIDToLiteral(vCSLSID As SystemCommons.CSIDL) As String
            On Error Resume Next
            Select Case vCSLSID
                Case SystemCommons.CSIDL.USER : CSLIDToLiteral = Environment.UserName
                Case SystemCommons.CSIDL.DESKTOP : CSLIDToLiteral = "Desktop"
                Case SystemCommons.CSIDL.DRIVES : CSLIDToLiteral = "My Computer"
                Case SystemCommons.CSIDL.HOMEGROUP : CSLIDToLiteral = "Homegroup"
                Case SystemCommons.CSIDL.LIBRARIES : CSLIDToLiteral = "Libraries"
                Case SystemCommons.CSIDL.CONTROLS : CSLIDToLiteral = "Control Panel"
                Case SystemCommons.CSIDL.NETWORK : CSLIDToLiteral = "Network"
                Case SystemCommons.CSIDL.NETHOOD : CSLIDToLiteral = "My Network Places"
                Case SystemCommons.CSIDL.FAVORITES : CSLIDToLiteral = "Favorites"
                Case SystemCommons.CSIDL.BITBUCKET : CSLIDToLiteral = "Recycle Bin"
                Case SystemCommons.CSIDL.PROGRAMS : CSLIDToLiteral = "Programs Folder"
                Case SystemCommons.CSIDL.STARTMENU : CSLIDToLiteral = "Personal Start Menu"
                Case SystemCommons.CSIDL.MYDOCUMENTS : CSLIDToLiteral = "My Documents"
                Case SystemCommons.CSIDL.MYMUSIC : CSLIDToLiteral = "My Music"
                Case SystemCommons.CSIDL.MYPICTURES : CSLIDToLiteral = "My Pictures"
                Case SystemCommons.CSIDL.MYVIDEO : CSLIDToLiteral = "My Videos"
                Case SystemCommons.CSIDL.STARTUP : CSLIDToLiteral = "Startup Folder"
                Case SystemCommons.CSIDL.CDBURN_AREA : CSLIDToLiteral = "Burn Merged Folder"
                Case SystemCommons.CSIDL.ADMINTOOLS : CSLIDToLiteral = "Administrative Tools"
                Case SystemCommons.CSIDL.ALTSTARTUP : CSLIDToLiteral = "Alternative Startup"
                Case SystemCommons.CSIDL.APPDATA : CSLIDToLiteral = "Application Data"
                Case SystemCommons.CSIDL.COOKIES : CSLIDToLiteral = "Cookies"
                Case SystemCommons.CSIDL.FONTS : CSLIDToLiteral = "Fonts"
                Case SystemCommons.CSIDL.HISTORY : CSLIDToLiteral = "History" : Exit Function
                Case SystemCommons.CSIDL.PRINTERS : CSLIDToLiteral = "Printers"
                Case SystemCommons.CSIDL.RECENT : CSLIDToLiteral = "Recent"
                Case SystemCommons.CSIDL.SENDTO : CSLIDToLiteral = "Send To"
                Case SystemCommons.CSIDL.SYSTEM : CSLIDToLiteral = "System"
                Case SystemCommons.CSIDL.TEMPORARY : CSLIDToLiteral = "Temporary"
                Case SystemCommons.CSIDL.TEMPLATES : CSLIDToLiteral = "Templates"
                Case SystemCommons.CSIDL.COMMON_STARTMENU : CSLIDToLiteral = "Common Start Menu"
                Case SystemCommons.CSIDL.INTERNET_CACHE : CSLIDToLiteral = "Internet Cache"
                Case Else : CSLIDToLiteral = "Unknown"
            End Select
        End Function

        ''' <summary>
        ''' Fills SpecFoldersTable once. Later calls return at once if any row exists, so repeated
        ''' calls never duplicate rows. The rows keep the order of the calls below. An exception
        ''' shows a message box and keeps the rows already added.
        ''' </summary>
        Public Shared Sub PopulateSpecFoldersTable()
            Try
                If SpecFoldersTable.Rows.Count > 0 Then Exit Sub
                With New AddFoldersHelper
                    If SystemProcs.MyComputer.OS = SystemProcs.MyComputer.KomputerSystem.Win7 Or SystemProcs.MyComputer.OS = SystemProcs.MyComputer.KomputerSystem.Vista Then
                        ' The profile entry is named after the last segment of My.User.Name, so
                        ' DOMAIN\name becomes name. If that segment is empty, the whole name is
                        ' used.
                        Dim USF As String = System.IO.Path.GetFileName(My.User.Name)
                        If USF = "" Then
                            USF = My.User.Name
                        End If
                        ' AddKnownFolder skips any Known Folder whose path does not exist, so the
                        ' table holds only the folders found on this machine.
                        .AddKnownFolder(Microsoft.WindowsAPICodePack.Shell.KnownFolders.UserProfiles, "Users")
                        .AddEnviromentFolder(Environment.SpecialFolder.UserProfile, USF)
                        .AddKnownFolder(Microsoft.WindowsAPICodePack.Shell.KnownFolders.Desktop, "Desktop")
                        .AddEnviromentFolder(Environment.SpecialFolder.MyComputer, "My Computer")
                        .AddEnviromentFolder(Environment.SpecialFolder.NetworkShortcuts, "Network")
                        .AddKnownFolder(Microsoft.WindowsAPICodePack.Shell.KnownFolders.Documents, "Documents")
                        .AddKnownFolder(Microsoft.WindowsAPICodePack.Shell.KnownFolders.Libraries, "Libraries")
                        .AddKnownFolder(Microsoft.WindowsAPICodePack.Shell.KnownFolders.Downloads, "Downloads")
                        .AddKnownFolder(Microsoft.WindowsAPICodePack.Shell.KnownFolders.DocumentsLibrary, "Documents Library")
                        .AddKnownFolder(Microsoft.WindowsAPICodePack.Shell.KnownFolders.Pictures, "Pictures")
                        .AddKnownFolder(Microsoft.WindowsAPICodePack.Shell.KnownFolders.PicturesLibrary, "Pictures Library")
                        .AddKnownFolder(Microsoft.WindowsAPICodePack.Shell.KnownFolders.PublicPictures, "Public Pictures")
                        .AddKnownFolder(Microsoft.WindowsAPICodePack.Shell.KnownFolders.Music, "Music")
                        .AddKnownFolder(Microsoft.WindowsAPICodePack.Shell.KnownFolders.MusicLibrary, "MusicLibrary")
                        .AddKnownFolder(Microsoft.WindowsAPICodePack.Shell.KnownFolders.PublicMusic, "Public Music")
                        .AddKnownFolder(Microsoft.WindowsAPICodePack.Shell.KnownFolders.Videos, "Videos")
                        .AddKnownFolder(Microsoft.WindowsAPICodePack.Shell.KnownFolders.VideosLibrary, "Videos Library")
                        .AddKnownFolder(Microsoft.WindowsAPICodePack.Shell.KnownFolders.PublicVideos, "Public Videos")
                        .AddKnownFolder(Microsoft.WindowsAPICodePack.Shell.KnownFolders.Playlists, "Playlists")
                        .AddKnownFolder(Microsoft.WindowsAPICodePack.Shell.KnownFolders.Ringtones, "Ringtones")
                        .AddKnownFolder(Microsoft.WindowsAPICodePack.Shell.KnownFolders.Games, "Games")
                        .AddKnownFolder(Microsoft.WindowsAPICodePack.Shell.KnownFolders.Favorites, "Favorites")
                        .AddKnownFolder(Microsoft.WindowsAPICodePack.Shell.KnownFolders.Contacts, "Contacts")
                        .AddKnownFolder(Microsoft.WindowsAPICodePack.Shell.KnownFolders.RecycleBin, "Recycle Bin")

                        ' On 64-bit systems both Program Files folders are added.
                        ' AddEnviromentFolder corrects the ProgramFiles entry if it resolves to
                        ' the x86 folder.
                        If Environment.Is64BitOperatingSystem Then
                            .AddEnviromentFolder(Environment.SpecialFolder.ProgramFiles, "Program Files")
                            .AddEnviromentFolder(Environment.SpecialFolder.ProgramFilesX86, "Program Files (x86)")  ' http://stackoverflow.com/questions/6181223/26348078
                        Else : .AddEnviromentFolder(Environment.SpecialFolder.ProgramFiles, "Program Files")
                        End If
                        .AddKnownFolder(Microsoft.WindowsAPICodePack.Shell.KnownFolders.Cookies, "Cookies")
                        .AddKnownFolder(Microsoft.WindowsAPICodePack.Shell.KnownFolders.History, "History")
                        .AddKnownFolder(Microsoft.WindowsAPICodePack.Shell.KnownFolders.Templates, "Templates")
                        .AddKnownFolder(Microsoft.WindowsAPICodePack.Shell.KnownFolders.CDBurning, "CD Burning")
                    Else
                        ' On other systems each row gets its name and icon from SHGetFileInfo. For
                        ' Desktop, Computer and Network the plain word passed in is only stored as
                        ' the Path, because AddShfiFolder looks those three up by PIDL.
                        .AddShfiFolder(Environment.GetEnvironmentVariable("USERPROFILE"), SystemCommons.CSIDL.USER)
                        .AddShfiFolder("Desktop", SystemCommons.CSIDL.DESKTOP)
                        .AddShfiFolder("Computer", SystemCommons.CSIDL.DRIVES)
                        .AddShfiFolder("Network", SystemCommons.CSIDL.NETWORK)
                        .AddShfiFolder(Environment.GetFolderPath(Environment.SpecialFolder.Personal), SystemCommons.CSIDL.MYDOCUMENTS)
                        .AddShfiFolder(Environment.GetFolderPath(Environment.SpecialFolder.MyPictures), SystemCommons.CSIDL.MYPICTURES)
                        .AddShfiFolder(Environment.GetFolderPath(Environment.SpecialFolder.MyMusic), SystemCommons.CSIDL.MYMUSIC)
                        .AddShfiFolder(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), SystemCommons.CSIDL.PROGRAM_FILES)
                        .AddShfiFolder(Environment.GetFolderPath(Environment.SpecialFolder.Programs), SystemCommons.CSIDL.PROGRAMS)
                        .AddShfiFolder(Environment.GetFolderPath(Environment.SpecialFolder.Favorites), SystemCommons.CSIDL.FAVORITES)
                        .AddShfiFolder(Environment.GetFolderPath(Environment.SpecialFolder.Startup), SystemCommons.CSIDL.STARTUP)
                        .AddShfiFolder(Environment.GetFolderPath(Environment.SpecialFolder.StartMenu), SystemCommons.CSIDL.STARTMENU)
                        .AddShfiFolder(My.Computer.FileSystem.SpecialDirectories.Temp, SystemCommons.CSIDL.TEMPORARY)
                        .AddShfiFolder(Environment.GetFolderPath(Environment.SpecialFolder.Cookies), SystemCommons.CSIDL.COOKIES)
                        .AddShfiFolder(Environment.GetFolderPath(Environment.SpecialFolder.History), SystemCommons.CSIDL.HISTORY)
                        .AddShfiFolder(Environment.GetFolderPath(Environment.SpecialFolder.Recent), SystemCommons.CSIDL.RECENT)
                        .AddShfiFolder(Environment.GetFolderPath(Environment.SpecialFolder.InternetCache), SystemCommons.CSIDL.INTERNET_CACHE)
                        .AddShfiFolder(Environment.GetFolderPath(Environment.SpecialFolder.SendTo), SystemCommons.CSIDL.SENDTO)
                        .AddShfiFolder(Environment.GetFolderPath(Environment.SpecialFolder.System), SystemCommons.CSIDL.SYSTEM)
                        .AddShfiFolder(Environment.GetFolderPath(Environment.SpecialFolder.Templates), SystemCommons.CSIDL.TEMPLATES)
                    End If

                End With

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Sub


        ''' <summary>
        ''' Returns the first row whose DisplayName matches, case-insensitively under Option Compare
        ''' Text, after filling an empty table. When nothing matches the result is Nothing. Known
        ''' Folder rows store LocalizedName, so on a localized system an English name may not match
        ''' them.
        ''' </summary>
        Public Shared Function FindSpecFolder(DisplayName As String) As HelperTables.SpecFolderRow
            On Error Resume Next
            If SpecFoldersTable.Rows.Count = 0 Then PopulateSpecFoldersTable()
            Dim s As HelperTables.SpecFolderRow
            For intIndex As Integer = 0 To SpecFoldersTable.Rows.Count
                s = DirectCast(SpecFoldersTable.Rows(intIndex), HelperTables.SpecFolderRow)
                If s.DisplayName = DisplayName Then
                    Return s
                End If
            Next
        End Function
#End Region

        ''' <summary>
        ''' Each method builds one SpecFolderRow and appends it to SpecFoldersTable. A row holds the
        ''' icon as bytes, a display name and a path, plus a CSIDL in AddShfiFolder rows and a Known
        ''' Folder GUID in AddKnownFolder rows.
        ''' </summary>
        Private Class AddFoldersHelper

            Public Sub AddShfiFolder(nzPath As String, cidl As SystemCommons.CSIDL)
                'nzPath - natural path to that object,
                '         as opposed to a ::{GUID} path
                'Gets popullated with default icon

                On Error Resume Next
                Dim t As HelperTables.SpecFolderRow = SpecFoldersTable.NewSpecFolderRow()
                Dim shfi As New SystemCommons.SHFILEINFO
                ' SHGetFileInfo needs the size of the structure to know how much it may write into
                ' shfi.
                Dim shfiSize As Integer = Marshal.SizeOf(shfi.GetType)
                Select Case cidl
                    Case SystemCommons.CSIDL.DESKTOP,
                         SystemCommons.CSIDL.NETWORK,
                         SystemCommons.CSIDL.DRIVES

                        Dim pidl As IntPtr
                        ' For Desktop, Network and Drives the PIDL is passed with SHGFI.PIDL, so
                        ' nzPath plays no part in those lookups.
                        Folders.ShellFolders.SHGetSpecialFolderLocation(IntPtr.Zero, cidl, pidl)
                        SystemCommons.SHGetFileInfo(pidl, 0, shfi, shfiSize, _
                           SystemCommons.SHGFI.PIDL _
                           Or SystemCommons.SHGFI.DISPLAYNAME _
                           Or SystemCommons.SHGFI.ICON _
                           Or SystemCommons.SHGFI.SMALLICON)
                    Case Else
                        'since it doesn't seem possible to get special case
                        'icons using pidl, we just use the file path
                        'in those cases.
                        SystemCommons.SHGetFileInfo(nzPath, 0, shfi, shfiSize, _
                               SystemCommons.SHGFI.DISPLAYNAME _
                               Or SystemCommons.SHGFI.ICON _
                               Or SystemCommons.SHGFI.SMALLICON)

                End Select
                ' When the shell gives no name, the English fallback from CSLIDToLiteral is stored
                ' instead.
                If shfi.szDisplayName = "" Then shfi.szDisplayName = Folders.ShellFolders.CSLIDToLiteral(cidl)
                If shfi.hIcon = IntPtr.Zero Then 'for whatever reason there is no icon
                    ' With no icon handle, the default icon of the Favorites folder is used for
                    ' the row.
                    Dim ico As Image = SystemProcs.SystemImageListManager.GetDefaultIconFromFileDisk(Environment.GetFolderPath(Environment.SpecialFolder.Favorites), True).ToBitmap
                    t.Icon = GaltaRel.Picture.ImageConvert.BmpToBytes(ico)
                    ico.Dispose()
                Else
                    ' The icon handle is copied into a bitmap, converted to bytes, and the Image
                    ' is then disposed.
                    Dim ico As Image = Bitmap.FromHicon(shfi.hIcon)
                    t.Icon = GaltaRel.Picture.ImageConvert.BmpToBytes(ico)
                    ico.Dispose()
                End If

                t.DisplayName = shfi.szDisplayName
                t.Path = nzPath
                t.CSIDL = cidl
                t.GUID = Nothing
                ' DestroyIcon releases the handle obtained through SHGFI.ICON. It must come after
                ' FromHicon, which reads that handle, and it also runs when no icon was returned.
                SystemCommons.DestroyIcon(shfi.hIcon)
                Folders.ShellFolders.SpecFoldersTable.Rows.Add(t)
            End Sub

            ''' <summary>
            ''' Adds a row for an Environment.SpecialFolder under the given display name. Network
            ''' and My Computer get a fixed Path word and an icon from the resources, with no disk
            ''' lookup. These rows get no CSIDL.
            ''' </summary>
            Public Sub AddEnviromentFolder(fold As Environment.SpecialFolder, Nazwa As String)
                'Add a folder by an enviroment SpecialFolder reference
                On Error Resume Next
                Dim t As HelperTables.SpecFolderRow = Folders.ShellFolders.SpecFoldersTable.NewSpecFolderRow()
                Dim ico As Image

                '==============================================================
                If fold = Environment.SpecialFolder.NetworkShortcuts Then
                    t.Path = "Network" : ico = My.Resources.Network16
                ElseIf fold = Environment.SpecialFolder.MyComputer Then
                    t.Path = "Computer" : ico = My.Resources.MyComputer
                ElseIf fold = Environment.SpecialFolder.ProgramFiles And Environment.Is64BitOperatingSystem Then
                    ' http://stackoverflow.com/questions/6181223/26348078
                    t.Path = Environment.GetFolderPath(fold)
                    ico = SystemProcs.SystemImageListManager.GetDefaultIconFromFileDisk(t.Path, True).ToBitmap()
                    ' GetFolderPath(ProgramFiles) can return the x86 folder here. In that case
                    ' '(x86)' is removed and the path trimmed, so C:\Program Files (x86) becomes
                    ' C:\Program Files. If that directory does not exist, the original path is
                    ' restored. The icon was already taken from the original path.
                    If t.Path.Contains("x86") Then
                        t.Path = Replace(t.Path, "(x86)", "")
                        t.Path = Trim(t.Path)
                        If Not Directory.Exists(t.Path) Then t.Path = Environment.GetFolderPath(fold)
                    End If
                Else
                    t.Path = Environment.GetFolderPath(fold)
                    ico = SystemProcs.SystemImageListManager.GetDefaultIconFromFileDisk(t.Path, True).ToBitmap
                End If
                '=================================================================
                t.Icon = GaltaRel.Picture.ImageConvert.BmpToBytes(ico)
                ico.Dispose()
                'end icon
                t.DisplayName = Nazwa
                t.GUID = Nothing
                Folders.ShellFolders.SpecFoldersTable.Rows.Add(t)
            End Sub

            ''' <summary>
            ''' Adds a row only when the Known Folder's path exists, and does nothing otherwise. The
            ''' localized name is preferred and Nazwa is used only when it is empty. The folder id
            ''' goes into the GUID column.
            ''' </summary>
            Public Sub AddKnownFolder(fold As Microsoft.WindowsAPICodePack.Shell.IKnownFolder, Nazwa As String)
                On Error Resume Next
                If fold.PathExists = False Then Exit Sub
                Dim t As HelperTables.SpecFolderRow = Folders.ShellFolders.SpecFoldersTable.NewSpecFolderRow()
                Dim ico As Image
                ico = SystemProcs.SystemImageListManager.GetDefaultIconFromFileDisk(fold.Path, True).ToBitmap()
                t.Icon = GaltaRel.Picture.ImageConvert.BmpToBytes(ico)
                ico.Dispose()
                'end icon
                If fold.LocalizedName > "" Then
                    t.DisplayName = fold.LocalizedName
                Else
                    t.DisplayName = Nazwa
                End If

                t.GUID = fold.FolderId
                t.Path = fold.Path
                Folders.ShellFolders.SpecFoldersTable.Rows.Add(t)
            End Sub

        End Class

    End Class

End Class
