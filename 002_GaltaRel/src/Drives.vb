' Gathers size and identity details for one drive into a single shared record, and wraps Windows
' shell and network dialogs for copying, formatting and mapping drives. OneDriveInfo resets the
' shared DRW record, finds the drive through FindDriveIndex by matching the first character of a
' path, then fills byte counts, 1024-based unit values and formatted strings. Callers read DRW
' after the call, so each call overwrites the last result and every caller sees the same record.
' The instance members check a letter with IsValidDriveLetter, turn it into a zero-based drive
' number (A is 0) and pass it to a Windows API or rundll32. GetDiskDefaultIcon maps a drive type
' to an embedded 48-pixel bitmap.
Option Compare Text

Imports System.Windows.Forms
Imports System.Security
Imports System.Resources
Imports System.Drawing

Imports System.IO
Imports Microsoft.WindowsAPICodePack.Shell
Imports ValraBex

Public Class Drives

    ''' <summary>
    ''' OneDriveInfo fills the byte fields, the KB to TB decimals, the formatted strings, the type,
    ''' label, root name, description and readiness. The B-suffixed values are raw bytes and the
    ''' others are divided down from them.
    ''' </summary>
    Public Structure DriveInformation
        Dim TotalSizeB As Decimal
        Dim FreeSizeB As Decimal
        Dim UsedSizeB As Decimal
        Dim TotalSizeMB As Decimal
        Dim FreeSizeMB As Decimal
        Dim UsedSizeMB As Decimal
        Dim TotalSizeGB As Decimal
        Dim FreeSizeGB As Decimal
        Dim UsedSizeGB As Decimal
        Dim TotalSizeKB As Decimal
        Dim FreeSizeKB As Decimal
        Dim UsedSizeKB As Decimal
        Dim TotalSizeTB As Decimal
        Dim FreeSizeTB As Decimal
        Dim UsedSizeTB As Decimal
        Dim TotalSizeBstr As String
        Dim FreeSizeBstr As String
        Dim UsedSizeBstr As String
        Dim TotalSizeKBstr As String
        Dim FreeSizeKBstr As String
        Dim UsedSizeKBstr As String
        Dim TotalSizeMBstr As String
        Dim FreeSizeMBstr As String
        Dim UsedSizeMBstr As String
        Dim TotalSizeGBstr As String
        Dim FreeSizeGBstr As String
        Dim UsedSizeGBstr As String
        Dim TotalSizeTBstr As String
        Dim FreeSizeTBstr As String
        Dim UsedSizeTBstr As String
        Dim DriveDesc As String
        Dim DriveLabel As String
        Dim RootName As String
        Dim FileSystemType As String
        Dim VolumeSerial As Integer
        Dim DriveType As IO.DriveType
        Dim DriveNTFS As Boolean
        Dim Flags As Integer
        Dim MaxNameSize As Integer
        Dim SectorSize As Integer
        Dim ClusterSize As Integer
        Dim UsedPercent As Integer
        Dim FreePercent As Integer
        Dim Erroro As String
        Dim IsReady As Boolean
    End Structure

    ''' <summary>
    ''' The one shared result record for all callers. It stays valid only until the next
    ''' OneDriveInfo call resets it.
    ''' </summary>
    Public Shared DRW As DriveInformation
#Region "API Calls"

    Private Declare Function GetDesktopWindow Lib "user32" () As Integer
    Private Declare Function WNetConnectionDialog Lib "mpr.dll" (ByVal hwnd As Integer, ByVal dwType As Integer) As Integer
    Private Declare Function WNetDisconnectDialog Lib "mpr.dll" (ByVal hwnd As Integer, ByVal dwType As Integer) As Integer
    ''' <summary>
    ''' The ANSI GetDriveType returns Win32 codes whose values match System.IO.DriveType, which is
    ''' why Copy can compare the result against IO.DriveType.Removable.
    ''' </summary>
    Private Declare Function APIGetDriveType Lib "kernel32" Alias "GetDriveTypeA" (ByVal nDrive As String) As Integer
    Private Declare Function SHFormatDrive Lib "Shell32" (ByVal hwnd As Integer, ByVal Drive As Integer, ByVal fmtID As Integer, ByVal Options As Integer) As Integer
#End Region

    ''' <summary>
    ''' Under On Error Resume Next, a failing line such as TotalSize on a drive that is not ready is
    ''' skipped and keeps its reset value. The function returns True in every case, so callers must
    ''' check DRW.IsReady or the values rather than the return value.
    ''' </summary>
    Public Shared Function OneDriveInfo(ByRef GivenPath As String) As Boolean
        On Error Resume Next

        DRW.TotalSizeB = Nothing
        DRW.FreeSizeB = Nothing
        DRW.UsedSizeB = Nothing
        DRW.TotalSizeMB = Nothing
        DRW.FreeSizeMB = Nothing
        DRW.UsedSizeMB = Nothing
        DRW.TotalSizeGB = Nothing
        DRW.FreeSizeGB = Nothing
        DRW.UsedSizeGB = Nothing
        DRW.TotalSizeTB = Nothing
        DRW.FreeSizeTB = Nothing
        DRW.UsedSizeTB = Nothing
        DRW.TotalSizeBstr = ""
        DRW.FreeSizeBstr = ""
        DRW.UsedSizeBstr = ""
        DRW.TotalSizeMBstr = ""
        DRW.FreeSizeMBstr = ""
        DRW.UsedSizeMBstr = ""
        DRW.TotalSizeGBstr = ""
        DRW.FreeSizeGBstr = ""
        DRW.UsedSizeGBstr = ""
        DRW.TotalSizeTBstr = ""
        DRW.FreeSizeTBstr = ""
        DRW.UsedSizeTBstr = ""
        DRW.DriveLabel = ""
        DRW.RootName = ""
        DRW.FileSystemType = ""
        DRW.VolumeSerial = 0
        DRW.DriveType = DriveType.Unknown
        DRW.DriveNTFS = True
        DRW.Flags = 0
        DRW.MaxNameSize = 0
        DRW.SectorSize = 0
        DRW.ClusterSize = 0
        DRW.UsedPercent = 0
        DRW.FreePercent = 0
        DRW.Erroro = ""

        ' FindDriveIndex returns 0 when no drive letter matches, so an unknown letter reads the
        ' first drive in the list instead of failing.
        Dim dr = My.Computer.FileSystem.Drives(FindDriveIndex(GivenPath))
        DRW.DriveType = dr.DriveType
        Select Case dr.DriveType
            Case DriveType.CDRom
                ' CD drives report AvailableFreeSpace, the space free to the current user, while
                ' the other branch uses TotalFreeSpace. Used space is total minus free, e.g. 100
                ' GB total and 40 GB free gives 60 GB used.
                DRW.TotalSizeB = dr.TotalSize
                DRW.FreeSizeB = dr.AvailableFreeSpace
                DRW.UsedSizeB = DRW.TotalSizeB - DRW.FreeSizeB
                DRW.IsReady = dr.IsReady
                DRW.RootName = dr.RootDirectory.Root.Name
                DRW.DriveLabel = dr.VolumeLabel
                DRW.DriveDesc = "CD Drive"
            Case Else
                DRW.TotalSizeB = dr.TotalSize
                DRW.FreeSizeB = dr.TotalFreeSpace
                DRW.UsedSizeB = DRW.TotalSizeB - DRW.FreeSizeB
                DRW.IsReady = dr.IsReady
                DRW.RootName = dr.RootDirectory.Root.Name
                DRW.DriveLabel = dr.VolumeLabel
        End Select

        DRW.FreeSizeMBstr = Mathematic.CurrencyToString(True, DRW.FreeSizeB, Mathematic.CurrencyMethoda.MB, False)
        DRW.FreeSizeKBstr = Mathematic.CurrencyToString(True, DRW.FreeSizeB, Mathematic.CurrencyMethoda.KB, False)
        DRW.FreeSizeGBstr = Mathematic.CurrencyToString(True, DRW.FreeSizeB, Mathematic.CurrencyMethoda.GB, False)
        DRW.FreeSizeTBstr = Mathematic.CurrencyToString(True, DRW.FreeSizeB, Mathematic.CurrencyMethoda.TB, False)
        DRW.TotalSizeMBstr = Mathematic.CurrencyToString(True, DRW.TotalSizeB, Mathematic.CurrencyMethoda.MB, False)
        DRW.TotalSizeKBstr = Mathematic.CurrencyToString(True, DRW.TotalSizeB, Mathematic.CurrencyMethoda.KB, False)
        DRW.TotalSizeGBstr = Mathematic.CurrencyToString(True, DRW.TotalSizeB, Mathematic.CurrencyMethoda.GB, False)
        DRW.TotalSizeTBstr = Mathematic.CurrencyToString(True, DRW.TotalSizeB, Mathematic.CurrencyMethoda.TB, False)
        DRW.UsedSizeBstr = CStr(DRW.TotalSizeB - DRW.FreeSizeB)
        DRW.UsedSizeKBstr = Mathematic.CurrencyToString(True, DRW.UsedSizeB, Mathematic.CurrencyMethoda.KB, False)
        DRW.UsedSizeMBstr = Mathematic.CurrencyToString(True, DRW.UsedSizeB, Mathematic.CurrencyMethoda.MB, False)
        DRW.UsedSizeGBstr = Mathematic.CurrencyToString(True, DRW.UsedSizeB, Mathematic.CurrencyMethoda.GB, False)
        DRW.UsedSizeTBstr = Mathematic.CurrencyToString(True, DRW.UsedSizeB, Mathematic.CurrencyMethoda.TB, False)

        ' These byte-unit strings are assigned after the unit strings, and UsedSizeBstr here
        ' replaces the plain CStr value set just above.
        DRW.FreeSizeBstr = Mathematic.CurrencyToString(True, DRW.FreeSizeB, Mathematic.CurrencyMethoda.Bytes, False)
        DRW.TotalSizeBstr = Mathematic.CurrencyToString(True, DRW.TotalSizeB, Mathematic.CurrencyMethoda.Bytes, False)
        DRW.UsedSizeBstr = Mathematic.CurrencyToString(True, DRW.UsedSizeB, Mathematic.CurrencyMethoda.Bytes, False)

        ' Each step divides by 1024 in Decimal, which keeps fractions. For example 1,073,741,824
        ' bytes gives 1,048,576 KB, 1024 MB and 1 GB.
        DRW.FreeSizeKB = DRW.FreeSizeB / 1024
        DRW.FreeSizeMB = DRW.FreeSizeB / 1024 / 1024
        DRW.FreeSizeGB = DRW.FreeSizeB / 1024 / 1024 / 1024
        DRW.FreeSizeTB = DRW.FreeSizeB / 1024 / 1024 / 1024 / 1024

        DRW.TotalSizeKB = DRW.TotalSizeB / 1024
        DRW.TotalSizeMB = DRW.TotalSizeB / 1024 / 1024
        DRW.TotalSizeGB = DRW.TotalSizeB / 1024 / 1024 / 1024
        DRW.TotalSizeTB = DRW.TotalSizeB / 1024 / 1024 / 1024 / 1024

        DRW.UsedSizeKB = DRW.UsedSizeB / 1024
        DRW.UsedSizeMB = DRW.UsedSizeB / 1024 / 1024
        DRW.UsedSizeGB = DRW.UsedSizeB / 1024 / 1024 / 1024
        DRW.UsedSizeTB = DRW.UsedSizeB / 1024 / 1024 / 1024 / 1024

        ' Choose is 1-based, so the DriveType value 0 to 6 is shifted by one. Fixed (3) picks the
        ' fourth entry, "Local Disk". This line also replaces the "CD Drive" text set in the CDRom
        ' branch with "CD Disk".
        DRW.DriveDesc = CStr(Choose(DRW.DriveType + 1, "Unknown", "Unknown - No root dir", _
                                    "Removable Drive", "Local Disk", "Network Drive", _
                                    "CD Disk", "Ram Disk"))

        Return True
    End Function

    ''' <summary>
    ''' Compares only the first character, lower-cased on both sides, so "d:\data" matches drive
    ''' "D:\". An empty path or an unmatched letter leaves the default result of 0.
    ''' </summary>
    Public Shared Function FindDriveIndex(ByVal Pathtodrive As String) As Integer
        On Error Resume Next
        For Index = 0 To My.Computer.FileSystem.Drives.Count - 1
            If LCase(Left(My.Computer.FileSystem.Drives.Item(Index).Name, 1)) = LCase(Left(Pathtodrive, 1)) Then FindDriveIndex = Index : Exit For
        Next
    End Function

    ''' <summary>
    ''' Accepts a single letter A to Z in either case, e.g. "c" becomes 67 and passes, while "1" is
    ''' 49 and fails. For an empty string, Asc raises an error that is skipped, so Asciivalue stays
    ''' 0 and the result is False. ByRef is not used to change the value.
    ''' </summary>
    Public Shared Function IsValidDriveLetter(ByRef Value As String) As Boolean
        On Error Resume Next
        Dim Asciivalue As Integer
        If Len(Value) > 1 Then Exit Function
        Asciivalue = Asc(UCase(Value))
        If (Asciivalue < 65) Or (Asciivalue > 90) Then Exit Function
        IsValidDriveLetter = True
    End Function

#Region "Instance members"

    Public Sub Copy(ByRef DriveLetter As String)
        On Error Resume Next
        Dim DriveNumber As Integer
        Dim Result As Integer
        Dim DriveType As Integer
        If IsValidDriveLetter(DriveLetter) = False Then Exit Sub
        DriveLetter = UCase(DriveLetter)
        ' Zero-based drive number, e.g. "B" gives 66 - 65 = 1.
        DriveNumber = Asc(DriveLetter) - 65
        DriveType = APIGetDriveType(DriveLetter & ":\")
        ' The same drive number is passed as both source and target of the disk copy. Other drive
        ' types only set Err.Description, which is the sole failure signal because the Sub returns
        ' nothing.
        If DriveType = IO.DriveType.Removable Then
            Result = Shell("rundll32.exe diskcopy.dll,DiskCopyRunDll " & _
                        CStr(DriveNumber) & "," & CStr(DriveNumber), AppWinStyle.NormalFocus)
        Else
            Err.Description = "Only Floppies Can Be Disk Copied"
        End If

    End Sub

    ''' <summary>
    ''' A vType of 0 opens the connect dialog and any other value opens the disconnect dialog. Both
    ''' use the desktop window as owner and resource type 1, which means disk. The function returns
    ''' True when the API returns 0, meaning no error.
    ''' </summary>
    Public Function Map(ByRef vType As Byte) As Boolean
        On Error Resume Next
        If vType = 0 Then
            Map = WNetConnectionDialog(GetDesktopWindow(), 1) = 0
        Else
            Map = WNetDisconnectDialog(GetDesktopWindow(), 1) = 0
        End If
    End Function

    Public Sub FormatDrive(ByRef DriveLetter As String)
        On Error Resume Next
        Dim DriveNumber As Integer
        Dim Result As Integer
        If Not IsValidDriveLetter(DriveLetter) Then
            Err.Description = "Invalid drive letter"
            Exit Sub
        End If
        DriveNumber = Asc(UCase(DriveLetter)) - 65
        ' The API returns a result here that is not checked further, so the outcome of the format
        ' dialog is not reported to the caller.
        Result = SHFormatDrive(GetDesktopWindow(), DriveNumber, 0, 0)
    End Sub
#End Region

    ''' <summary>
    ''' Removable drives whose path contains "a:" or "b:" in any case get the floppy icon, e.g.
    ''' "A:\" gives Floppy48. Other removable drives, RAM drives and unknown drives share
    ''' Removable48. A value outside the listed cases returns Nothing.
    ''' </summary>
    Public Shared Function GetDiskDefaultIcon(ByVal vDriveType As DriveType, ByVal vPath As String) As Bitmap
        On Error Resume Next
        Select Case vDriveType
            Case DriveType.CDRom
                Return My.Resources.CD48
            Case DriveType.Removable
                If InStr(vPath, "a:", vbTextCompare) > 0 Or InStr(vPath, "b:", vbTextCompare) > 0 Then
                    Return My.Resources.Floppy48
                Else
                    Return My.Resources.Removable48
                End If
            Case DriveType.Fixed
                Return My.Resources.Disk48
            Case DriveType.Network
                Return My.Resources.Network48
            Case DriveType.NoRootDirectory
                Return My.Resources.Disk48
            Case DriveType.Ram
                Return My.Resources.Removable48
            Case DriveType.Unknown
                Return My.Resources.Removable48

        End Select

    End Function

End Class
