' Stand-in for the Windows Script Host's shortcut object (IWshRuntimeLibrary), which no registry
' serves here. Only the members Files.vb calls; CreateShortcut loads an existing .lnk file and Save
' writes one, both in the Shell Link binary format (MS-SHLLINK).
Imports System.IO
Imports System.Text

Namespace IWshRuntimeLibrary

  Public Interface IWshShortcut
    Property TargetPath As String
    Property Description As String
    Property Arguments As String
    Property WorkingDirectory As String
    Property IconLocation As String
    Property Hotkey As String
    Property WindowStyle As Integer
    Sub Save()
  End Interface

  Public Class WshShellClass
    Public Function CreateShortcut(PathLink As String) As Object
      Return New WshShortcut(PathLink)
    End Function
  End Class

  Friend Class WshShortcut
    Implements IWshShortcut

    ' LinkFlags of the Shell Link header.
    Private Const HasLinkTargetIDList = &H1, HasLinkInfo = &H2, HasName = &H4, HasRelativePath = &H8,
      HasWorkingDir = &H10, HasArguments = &H20, HasIconLocation = &H40, IsUnicode = &H80
    Private Shared ReadOnly LinkCLSID As New Guid("00021401-0000-0000-C000-000000000046")

    Private ReadOnly LinkPath As String

    Public Property TargetPath As String = "" Implements IWshShortcut.TargetPath
    Public Property Description As String = "" Implements IWshShortcut.Description
    Public Property Arguments As String = "" Implements IWshShortcut.Arguments
    Public Property WorkingDirectory As String = "" Implements IWshShortcut.WorkingDirectory
    Public Property IconLocation As String = ",0" Implements IWshShortcut.IconLocation
    Public Property Hotkey As String = "" Implements IWshShortcut.Hotkey
    Public Property WindowStyle As Integer = 1 Implements IWshShortcut.WindowStyle

    Friend Sub New(PathLink As String)
      LinkPath = PathLink
      If File.Exists(PathLink) Then Load()
    End Sub

    Private Sub Load()
      Dim data As Byte() = File.ReadAllBytes(LinkPath)
      Dim r As New BinaryReader(New MemoryStream(data))
      If r.ReadInt32() <> &H4C OrElse New Guid(r.ReadBytes(16)) <> LinkCLSID Then Throw New InvalidDataException("Not a shell link: " & LinkPath)
      Dim flags As Integer = r.ReadInt32()
      r.BaseStream.Position = &H38
      Dim iconIndex As Integer = r.ReadInt32()
      WindowStyle = r.ReadInt32()
      Hotkey = HotkeyText(r.ReadUInt16())
      r.BaseStream.Position = &H4C
      If (flags And HasLinkTargetIDList) <> 0 Then
        Dim idListSize As Integer = r.ReadUInt16()
        r.BaseStream.Position += idListSize
      End If

      If (flags And HasLinkInfo) <> 0 Then
        Dim start As Integer = CInt(r.BaseStream.Position)
        Dim size As Integer = r.ReadInt32(), headerSize As Integer = r.ReadInt32(), infoFlags As Integer = r.ReadInt32()
        r.ReadInt32() ' VolumeIDOffset
        Dim baseOffset As Integer = r.ReadInt32()
        r.ReadInt32() ' CommonNetworkRelativeLinkOffset
        Dim suffixOffset As Integer = r.ReadInt32()
        If (infoFlags And 1) <> 0 Then
          If headerSize >= &H24 Then
            TargetPath = ZString(data, start + r.ReadInt32(), True) & ZString(data, start + r.ReadInt32(), True)
          Else
            TargetPath = ZString(data, start + baseOffset, False) & ZString(data, start + suffixOffset, False)
          End If
        End If
        r.BaseStream.Position = start + size
      End If

      Dim unicode As Boolean = (flags And IsUnicode) <> 0
      If (flags And HasName) <> 0 Then Description = CountedString(r, unicode)
      If (flags And HasRelativePath) <> 0 Then
        Dim relative As String = CountedString(r, unicode)
        If TargetPath = "" Then TargetPath = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(Path.GetFullPath(LinkPath)), relative))
      End If
      If (flags And HasWorkingDir) <> 0 Then WorkingDirectory = CountedString(r, unicode)
      If (flags And HasArguments) <> 0 Then Arguments = CountedString(r, unicode)
      Dim iconFile As String = ""
      If (flags And HasIconLocation) <> 0 Then iconFile = CountedString(r, unicode)
      IconLocation = iconFile & "," & iconIndex
    End Sub

    Public Sub Save() Implements IWshShortcut.Save
      ' IconLocation is "file,index"; the index goes into the header, the file into StringData.
      Dim iconFile As String = IconLocation & "", iconIndex As Integer = 0
      Dim comma As Integer = InStrRev(iconFile, ",")
      If comma > 0 Then
        If Trim(Mid(iconFile, comma + 1)) <> "" Then iconIndex = CInt(Mid(iconFile, comma + 1))
        iconFile = Trim(Left(iconFile, comma - 1))
      End If

      Dim flags As Integer = IsUnicode
      If TargetPath <> "" Then flags = flags Or HasLinkInfo
      If Description <> "" Then flags = flags Or HasName
      If WorkingDirectory <> "" Then flags = flags Or HasWorkingDir
      If Arguments <> "" Then flags = flags Or HasArguments
      If iconFile <> "" Then flags = flags Or HasIconLocation

      ' The header repeats the target's attributes, times and size when the target exists.
      Dim attributes As Integer = 0, created As Long = 0, accessed As Long = 0, written As Long = 0, size As UInteger = 0
      Dim target As FileSystemInfo = Nothing
      If File.Exists(TargetPath) Then
        target = New FileInfo(TargetPath)
        size = CUInt(CType(target, FileInfo).Length And &HFFFFFFFFL) ' low 32 bits
      ElseIf Directory.Exists(TargetPath) Then
        target = New DirectoryInfo(TargetPath)
      End If
      If target IsNot Nothing Then
        attributes = CInt(target.Attributes) : created = target.CreationTimeUtc.ToFileTimeUtc()
        accessed = target.LastAccessTimeUtc.ToFileTimeUtc() : written = target.LastWriteTimeUtc.ToFileTimeUtc()
      End If

      Dim ms As New MemoryStream()
      Dim w As New BinaryWriter(ms)
      w.Write(&H4C) : w.Write(LinkCLSID.ToByteArray()) : w.Write(flags) : w.Write(attributes)
      w.Write(created) : w.Write(accessed) : w.Write(written) : w.Write(size)
      w.Write(iconIndex) : w.Write(WindowStyle) : w.Write(HotkeyCode(Hotkey))
      w.Write(CShort(0)) : w.Write(0) : w.Write(0) ' Reserved1-3

      If TargetPath <> "" Then
        ' LinkInfo: a VolumeID with an empty label, the target as LocalBasePath (ANSI and Unicode)
        ' and an empty CommonPathSuffix.
        Dim ansi As Byte() = Encoding.Default.GetBytes(TargetPath)
        Dim uni As Byte() = Encoding.Unicode.GetBytes(TargetPath)
        Dim volumeOffset As Integer = &H24, baseOffset As Integer = volumeOffset + &H11
        Dim suffixOffset As Integer = baseOffset + ansi.Length + 1
        Dim baseOffsetUnicode As Integer = suffixOffset + 1
        Dim suffixOffsetUnicode As Integer = baseOffsetUnicode + uni.Length + 2
        w.Write(suffixOffsetUnicode + 2) : w.Write(&H24) : w.Write(1) ' size, header size, VolumeIDAndLocalBasePath
        w.Write(volumeOffset) : w.Write(baseOffset) : w.Write(0) : w.Write(suffixOffset)
        w.Write(baseOffsetUnicode) : w.Write(suffixOffsetUnicode)
        w.Write(&H11) : w.Write(3) : w.Write(0) : w.Write(&H10) : w.Write(CByte(0)) ' VolumeID: DRIVE_FIXED, serial, label
        w.Write(ansi) : w.Write(CByte(0)) : w.Write(CByte(0))
        w.Write(uni) : w.Write(CShort(0)) : w.Write(CShort(0))
      End If

      For Each s As String In {Description, WorkingDirectory, Arguments, iconFile}
        If s <> "" Then w.Write(CUShort(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
      Next
      w.Write(0) ' TerminalBlock of ExtraData
      File.WriteAllBytes(LinkPath, ms.ToArray())
    End Sub

    Private Shared Function CountedString(r As BinaryReader, unicode As Boolean) As String
      Dim count As Integer = r.ReadUInt16()
      If unicode Then Return Encoding.Unicode.GetString(r.ReadBytes(count * 2))
      Return Encoding.Default.GetString(r.ReadBytes(count))
    End Function

    Private Shared Function ZString(data As Byte(), start As Integer, unicode As Boolean) As String
      Dim i As Integer = start
      If unicode Then
        While data(i) <> 0 OrElse data(i + 1) <> 0 : i += 2 : End While
        Return Encoding.Unicode.GetString(data, start, i - start)
      End If
      While data(i) <> 0 : i += 1 : End While
      Return Encoding.Default.GetString(data, start, i - start)
    End Function

    ' HotKey: low byte a virtual key code (A-Z, 0-9, F1-F24), high byte SHIFT 1, CTRL 2, ALT 4.
    Private Shared Function HotkeyCode(text As String) As UShort
      Dim key As Integer = 0, modifiers As Integer = 0
      For Each part As String In UCase(text & "").Split("+"c)
        part = part.Trim()
        Select Case part
          Case "SHIFT" : modifiers = modifiers Or 1
          Case "CTRL" : modifiers = modifiers Or 2
          Case "ALT" : modifiers = modifiers Or 4
          Case ""
          Case Else
            If part.Length = 1 Then
              key = AscW(part(0))
            ElseIf part(0) = "F"c AndAlso IsNumeric(part.Substring(1)) Then
              key = &H6F + CInt(part.Substring(1))
            End If
        End Select
      Next
      Return CUShort(modifiers << 8 Or key)
    End Function

    Private Shared Function HotkeyText(code As UShort) As String
      Dim key As Integer = code And &HFF, modifiers As Integer = code >> 8
      If key = 0 Then Return ""
      Dim text As String = ""
      If (modifiers And 2) <> 0 Then text &= "CTRL+"
      If (modifiers And 4) <> 0 Then text &= "ALT+"
      If (modifiers And 1) <> 0 Then text &= "SHIFT+"
      If key >= &H70 AndAlso key <= &H87 Then Return text & "F" & (key - &H6F)
      Return text & ChrW(key)
    End Function

  End Class

End Namespace
