Option Compare Text

#Region " Imports "
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.BZip2
Imports ICSharpCode.SharpZipLib.Checksum
Imports ICSharpCode.SharpZipLib.Tar
Imports ICSharpCode.SharpZipLib.GZip
Imports ValraBex
#End Region

''' <summary>
''' Packs the items in Helper.cFilesCol into one archive and unpacks or lists archives. It
''' reports progress and results only through the Connection event. On Error Resume Next in most
''' methods skips a failing statement and continues, so callers get events rather than
''' exceptions.
''' </summary>
Public Class Archives
#Region " Variables "
    ''' <summary>
    ''' Filled by ListZipArchiveToLister and read by UnzipSingleFiles. Both must refer to the
    ''' same archive.
    ''' </summary>
    Public FilesList() As ListViewItem
    ''' <summary>
    ''' Password for the archive in work. The host sets it when asked with "passarch"; the text
    ''' "cancel" stops the operation.
    ''' </summary>
    Public Shared CurrentPassword As String
#End Region

#Region " Events "
    ''' <summary>
    ''' The single channel for status. ID tells whether the call is current work, finished,
    ''' failed or an exception.
    ''' </summary>
    Public Event Connection(ByVal ID As Helper.ConnectionTypes, ByVal SIData1 As Short, ByVal SIData2 As Short, ByVal SIData3 As Short, ByVal PlainText As String, ByRef AddData As Object)
    Private WithEvents Eventy As New FastZipEvents()

    Public Delegate Sub Archiving()
#End Region

    Public Sub New()
        Eventy.Progress = AddressOf ProgressArchiving
    End Sub

#Region " Methods "
    ''' <summary>
    ''' Extracts only the entries listed in FilesList. Any extension but .zip or .tar does
    ''' nothing, not even an event.
    ''' </summary>
    Public Sub DecompressSingleFiles(ByVal ArchiveFilePath As String, _
                           ByVal DestinationFolder As String, _
                           Optional ByVal NewFileName As String = "")
        On Error Resume Next
        Select Case LCase$(Path.GetExtension(ArchiveFilePath))
            Case ".zip", ".tar"
                UnzipSingleFiles(ArchiveFilePath, DestinationFolder)
        End Select
    End Sub

    Public Function DecompressEntireArchive(ByVal ArchiveFilePath As String, _
                                ByVal DestinationFolder As String) As Boolean
        On Error Resume Next
        If Not Files.Info.IfArchiveTypeFolder(ArchiveFilePath) Then
            RaiseEvent Connection(Helper.ConnectionTypes.Common, 91, 0, 0, ArchiveFilePath, 0)
            ' Exits before any extraction and returns False.
            Exit Function
        End If

        Select Case LCase$(Path.GetExtension(ArchiveFilePath))

            Case ".zip"

                Dim ExtractName As String
                Dim DestPath As String
                ExtractName = Path.GetFileNameWithoutExtension(ArchiveFilePath)
                ' Example: "D:\in\pack.zip" into "D:\out" extracts to "D:\out\pack". Only ZIP
                ' gets its own subfolder, and the other types write straight into
                ' DestinationFolder.
                DestPath = Path.Combine(DestinationFolder, ExtractName)

                If My.Computer.FileSystem.DirectoryExists(DestPath) Then
                    ' DefaultButton2 makes No the default. No returns False with nothing
                    ' extracted.
                    If SoftFunctions.Message(Helper.Messkeys.Question, 98, ExtractName, 99, MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, 0) = MsgBoxResult.No Then Exit Function
                End If
                ' CreateDirectory does nothing when the folder already exists.
                Directory.CreateDirectory(DestPath)
                Unzip(ArchiveFilePath, DestPath)
                RaiseEvent Connection(Helper.ConnectionTypes.Finished, 84, 0, 0, ArchiveFilePath, 0)

            Case ".bz", ".bzip2", ".bzip", ".bz2"
                Unbzip(ArchiveFilePath, DestinationFolder)

            Case ".gz", ".gzip"
                UnGzip(ArchiveFilePath, DestinationFolder)

            Case ".tar"
                UnTar(ArchiveFilePath, DestinationFolder)

                'Other types need anoter stream.
            Case Else
                RaiseEvent Connection(Helper.ConnectionTypes.Failed, 91, 0, 0, ArchiveFilePath, 0)
        End Select
        ' Reached for every extension that gets past the folder check, including the Case Else
        ' branch.
        Return True
    End Function

    Public Function CompressToArchive(ByVal BaseFolder As String, _
                                  ByVal DestinationFolder As String, _
                                  Optional ByVal ArchiveFileName As String = "") As Boolean
        On Error Resume Next
        If Helper.cFilesCol.Count = 0 Then
            SoftFunctions.Message(Helper.Messkeys.Question, 2, 78, 0, MsgBoxStyle.Exclamation, 0)
            Exit Function
        End If
        Dim ArchiveType As String = CStr(Reg.GetValue(True, "Archiver\ArchiveGeneral", "ArchType", "ZIP"))
        Dim ArchivePath As String = ""
        ' Under Option Compare Text this is true for any non-empty name.
        If ArchiveFileName > "" Then
            If Path.HasExtension(ArchiveFileName) Then
                ' ChangeExtension replaces the last extension, e.g. "report.txt" with type ZIP
                ' becomes "report.zip".
                ArchiveFileName = Path.ChangeExtension(ArchiveFileName, "." & LCase$(ArchiveType))
            Else
                ArchiveFileName = ArchiveFileName & "." & LCase$(ArchiveType)
            End If
            ArchivePath = Path.Combine(DestinationFolder, ArchiveFileName)
        Else
            ' With no name given, the archive is named after the first selected item. The
            ' collection is indexed from 1.
            Dim iMeno As String = Path.GetFileName(CStr(Helper.cFilesCol(1)))
            If Path.HasExtension(iMeno) Then
                iMeno = Path.ChangeExtension(iMeno, "." & LCase$(ArchiveType))
            Else
                iMeno = iMeno & "." & LCase$(ArchiveType)
            End If
            ArchivePath = Path.Combine(DestinationFolder, iMeno)
        End If

        If My.Computer.FileSystem.FileExists(ArchivePath) Then
            If SoftFunctions.Message(Helper.Messkeys.YesNoQ, 55, ArchivePath, 54, MsgBoxStyle.DefaultButton2 + MsgBoxStyle.Question + MsgBoxStyle.YesNo, 0) = MsgBoxResult.No Then
                RaiseEvent Connection(Helper.ConnectionTypes.Finished, 0, 0, 0, "", 0)
                Exit Function
            Else
                ' The existing archive goes to the Recycle Bin before the new one is written.
                My.Computer.FileSystem.DeleteFile(ArchivePath, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin, FileIO.UICancelOption.ThrowException)
            End If
        End If

        ' Option Compare Text makes these cases case-insensitive, so a stored "zip" or "Tar"
        ' still picks its branch. An unknown type matches no case and writes nothing.
        Select Case ArchiveType

            Case "ZIP"
                CreateZipArchive(BaseFolder, ArchivePath)

            Case "BZIP2"
                CreateBZipArchive(BaseFolder, ArchivePath)

            Case "GZIP"
                CreateGZipArchive(BaseFolder, ArchivePath)

            Case "TAR"
                CreateTarArchive(BaseFolder, ArchivePath)
        End Select

        ' Cleared after every call that gets this far, whatever the type, so the next call
        ' needs a fresh selection.
        Helper.cFilesCol.Clear()
    End Function

#Region " List Zip "
    ' Here we have all kinds of things.
    ''' <summary>
    ''' A function thanks what we can list .zip-files. Perfect!!!
    ''' I use currently sharpziplib but this function restores a invisible ListView for showing all the files and dirs on the Lister.
    ''' </summary>
    Public Function ListZipArchiveToLister(ByVal FileName As String) As Boolean
        Const ShilfUsagePathFile As Integer = &H4000 Or &H400 Or &H1
        Const ShilfUsagePathTypeUse As Integer = &H400
        Const ShilfUsagePathFileAttributes As Integer = &H4000 Or &H400 Or &H10 Or &H1

        Dim Failed As Boolean
        Dim Nr As Integer
        Dim returnValue As New SystemCommons.SHFILEINFO() ' Return Value from Shell Class
        ' The archive is opened outside the Try, so a missing or locked file throws to the
        ' caller without any event.
        Dim MyZip As New ZipInputStream(File.OpenRead(FileName))
        Dim sfi As Integer = ShilfUsagePathFile ' It's simple: How do we want to work
        Dim iIconIndex As Integer

        SystemCommons.SHGetFileInfo(Path.GetExtension(My.Application.Info.DirectoryPath & "\Lang"), 0, returnValue, SystemCommons.cbFileInfo, sfi)
        ' Every folder entry reuses this one icon index instead of querying the shell per
        ' folder.
        iIconIndex = returnValue.iIcon
        returnValue = Nothing
        Try
            RaiseEvent Connection(Helper.ConnectionTypes.Current, 3, 0, 0, FileName, 0)

            Dim ArraySizeMax As Integer = 5
            ReDim FilesList(ArraySizeMax)

            Dim TheEntry As ZipEntry = MyZip.GetNextEntry()
            Dim sfi_new As Helper.ShellFileInfo
            While Not IsNothing(TheEntry)
                Dim returnValueXX As New SystemCommons.SHFILEINFO()
                sfi_new = New Helper.ShellFileInfo
                sfi_new.Pidl = IntPtr.Zero
                sfi_new.Path = TheEntry.Name.ToString
                sfi_new.IsFolder = TheEntry.IsDirectory
                sfi_new.Attribute = IO.FileAttributes.Compressed
                If sfi_new.IsFolder Then
                    sfi_new.DisplayName = Files.MiscFileRoutines.RemoveSlash(sfi_new.Path)
                Else
                    sfi_new.DisplayName = Path.GetFileName(sfi_new.Path)
                End If

                Dim lvi As New ListViewItem(sfi_new.DisplayName)
                If sfi_new.IsFolder Then
                    ' When we have folders...
                    sfi_new.Attribute = sfi_new.Attribute Or IO.FileAttributes.Directory
                    lvi.ImageIndex = iIconIndex
                    sfi = ShilfUsagePathTypeUse
                    SystemCommons.SHGetFileInfo(Path.GetExtension(My.Application.Info.DirectoryPath & "\Lang"), 0, returnValueXX, SystemCommons.cbFileInfo, sfi)
                    lvi.SubItems.Add(returnValueXX.szTypeName)
                    lvi.SubItems.Add("")
                    lvi.SubItems.Add("")
                Else
                    ' When we have files...
                    sfi = ShilfUsagePathFileAttributes
                    SystemCommons.SHGetFileInfo(Path.GetExtension(sfi_new.Path), 0, returnValueXX, SystemCommons.cbFileInfo, sfi)
                    lvi.ImageIndex = returnValueXX.iIcon
                    lvi.SubItems.Add(returnValueXX.szTypeName)
                    lvi.SubItems.Add(Mathematic.CurrencyToString(False, CDec(TheEntry.Size), Mathematic.CurrencyMethoda.Bytes, True))
                    lvi.SubItems.Add(Mathematic.CurrencyToString(False, CDec(TheEntry.CompressedSize), Mathematic.CurrencyMethoda.Bytes, True))
                End If

                If TheEntry.IsCrypted Then
                    sfi_new.Attribute = sfi_new.Attribute Or FileAttributes.Encrypted
                    lvi.ForeColor = Color.Red
                End If

                ' Using the display text as Name lets ListView key lookups find the item.
                lvi.Name = lvi.Text
                sfi_new.Data2 = TheEntry.CompressedSize
                sfi_new.Data1 = TheEntry.Size
                lvi.SubItems.Add(TheEntry.DateTime.ToString)
                lvi.SubItems.Add(CStr(TheEntry.IsCrypted))
                lvi.SubItems.Add("B" & sfi_new.DisplayName)
                ' Tag carries the ShellFileInfo whose Path is the raw entry name.
                ' UnzipSingleFiles matches selected items through it.
                lvi.Tag = sfi_new

                FilesList(Nr) = lvi

                Nr += 1

                ' There are 6 slots at first (0 to 5). Once Nr passes 5, each new entry grows
                ' the array by one, e.g. Nr = 6 gives FilesList(6) with 7 slots. One spare
                ' slot always remains.
                If Nr > ArraySizeMax Then
                    ReDim Preserve FilesList(Nr)
                    Application.DoEvents()
                End If

                TheEntry = MyZip.GetNextEntry()
                returnValueXX = Nothing
            End While
        Catch ex As Exception
            ' Items read before the failure stay in FilesList, and the function returns False.
            Failed = True
            RaiseEvent Connection(Helper.ConnectionTypes.Exception, 75, 0, 0, ex.Message, 0)
        Finally

            If Nr = 0 Then FilesList = Nothing
            ' Trims the spare slot so Length equals the entry count. With no entries this
            ' leaves a zero-length array, which UnzipSingleFiles' loop then skips.
            ReDim Preserve FilesList(Nr - 1)
            MyZip.Close()
        End Try

        ' Raised even after an Exception event, so callers always get a Finished.
        RaiseEvent Connection(Helper.ConnectionTypes.Finished, 0, 0, 0, "", 0)
        Return Not Failed
    End Function
#End Region

#Region " Create Zip "
    ''' <summary>
    ''' Here we can create zip-files, thanks www.icsharpcode.net
    ''' </summary>
    ''' <param name="TargetDestPath">Where should we create the ZipFile, for example: "d:\test.zip"?</param>
    Public Sub CreateZipArchive(ByVal BaseFolder As String, ByVal TargetDestPath As String)
        On Error Resume Next

        Dim Level As Integer
        Dim Storepath As Boolean

        RaiseEvent Connection(Helper.ConnectionTypes.Current, 79, 0, 0, TargetDestPath, 0)

        Dim ZipOS As New ZipOutputStream(File.Create(TargetDestPath))
        ' The defaults are level 7 and stored paths when the registry has no value.
        Level = CInt(Reg.GetValue(True, "Archiver\ZIP\ZIPCompress", "ZIPLevel", 7))
        Storepath = CBool(Reg.GetValue(True, "Archiver\ZIP\ZIPCompress", "ZIPStorePath", True))
        ZipOS.SetLevel(Level)
        Dim CrCrcObj As New Crc32
        Dim SrcEntry As String = ""

        For Counter As Integer = 1 To Helper.cFilesCol.Count
            Dim SrcFile As New FileInfo(CStr(Helper.cFilesCol.Item(Counter)))
            Dim IsFolder As Boolean = ((SrcFile.Attributes) And FileAttributes.Directory) <> 0
            If IsFolder And Storepath Then
                SrcEntry = CStr(Helper.cFilesCol(Counter))
                ' Example: BaseFolder "C:\Data" and folder "C:\Data\Sub" give "\Sub\", then
                ' "Sub\", then "Sub/". The trailing slash marks a directory entry in ZIP.
                SrcEntry = SrcEntry.Replace(BaseFolder, "") & "\"

                If SrcEntry.StartsWith("\") Then
                    SrcEntry = SrcEntry.Remove(0, 1)
                End If

                ' ZIP entry names use forward slashes.
                SrcEntry = SrcEntry.Replace("\", "/")

                Dim myEntry As New ZipEntry(SrcEntry)
                myEntry.Size = 0
                Dim vl As Byte()
                ReDim vl(0)
                CrCrcObj.Reset()
                CrCrcObj.Update(0)
                myEntry.Crc = CrCrcObj.Value
                Dim dirInfo As New DirectoryInfo(CStr(Helper.cFilesCol(Counter)))
                myEntry.DateTime = dirInfo.CreationTime
                ZipOS.PutNextEntry(myEntry)

            Else
                If Storepath Then
                    SrcEntry = CStr(Helper.cFilesCol.Item(Counter))
                    ' Example: "C:\Data\a\b.txt" with BaseFolder "C:\Data" becomes "a\b.txt".
                    SrcEntry = SrcEntry.Replace(BaseFolder, "")

                    If SrcEntry.StartsWith("\") Then
                        SrcEntry = SrcEntry.Remove(0, 1)
                    End If
                Else
                    SrcEntry = Path.GetFileName(CStr(Helper.cFilesCol.Item(Counter)))
                End If

                Dim FileEntry As New ZipEntry(SrcEntry)
                Dim SrcFileStream As FileStream = File.OpenRead(CStr(Helper.cFilesCol(Counter)))
                ' This is the upper bound for a VB array, not the length: a 100-byte file
                ' gives buffer(99), which holds 100 bytes.
                Dim Lenght As Integer = CInt(SrcFileStream.Length - 1)
                FileEntry.DateTime = SrcFile.CreationTime
                ' Size is set before PutNextEntry so the entry header carries it.
                FileEntry.Size = SrcFileStream.Length
                ZipOS.PutNextEntry(FileEntry)

                ' Files under 20971520 bytes (20 MiB) are read in one buffer. Larger ones are
                ' copied in 1 MiB chunks so memory stays bounded.
                If Lenght < 20971520 Then
                    Dim buffer(Lenght) As Byte
                    SrcFileStream.Read(buffer, 0, buffer.Length)
                    CrCrcObj.Reset()
                    CrCrcObj.Update(buffer)
                    FileEntry.Crc = CrCrcObj.Value
                    ZipOS.Write(buffer, 0, buffer.Length)
                Else

                    Dim Count As Int32 = 1024 * 1024
                    Dim buffer(Count - 1) As Byte

                    Do
                        Count = SrcFileStream.Read(buffer, 0, buffer.Length)
                        If Count > 0 Then
                            ZipOS.Write(buffer, 0, Count)
                        Else : Exit Do
                        End If

                        SoftFunctions.EventDo()
                    Loop

                End If

                ZipOS.Flush()
                SrcFileStream.Close()
            End If
            SoftFunctions.EventDo()
        Next

        ' Finish writes the central directory that lists all entries. Without it ZIP readers
        ' cannot list the archive.
        ZipOS.Finish()
        'Closing ZipOutputstream
        ZipOS.Close()
        'Freing space, should be used ;)
        ZipOS.Dispose()

        'CreationDone
        RaiseEvent Connection(Helper.ConnectionTypes.Finished, 92, 0, 0, TargetDestPath, 0)
    End Sub

    ''' <summary>
    ''' Here we can unzip files, thanks www.icsharpcode.net
    ''' </summary>
    ''' <param name="ZipFilePath">The name of the ZipFile like "d:\1.zip"</param>
    ''' <param name="DestinationFolder">The destination like "d:\Test".</param>
    Private Sub Unzip(ByVal ZipFilePath As String, ByVal DestinationFolder As String)
        On Error Resume Next

        RaiseEvent Connection(Helper.ConnectionTypes.Current, 83, 0, 0, ZipFilePath, 0)
        'Displaying Events in the GUI while unzipping
        'Reading in a ZipFile
        Using MyZip As New ZipInputStream(File.OpenRead(ZipFilePath))

            Dim TheEntry As ZipEntry = MyZip.GetNextEntry
            Dim directoryName As String
            Dim pathToZip As String
            Dim fileName As String

            'Up to now I don't know how to count (in percent) how much we have unzipped we can
            'display files which we are currently unzip, so we have some action on the screen
            Do While Not IsNothing(TheEntry)
                'Getting dirName(eg C:\Test, for a file which is stored in C:\Test)
                pathToZip = TheEntry.Name
                'Now thanks ICSharp dirName contains a string like C:\Test
                directoryName = Path.GetDirectoryName(pathToZip)
                'And filename contains now a name like test.doc
                fileName = Path.GetFileName(pathToZip)

                ' An entry whose path resolves outside DestinationFolder (for example
                ' "..\x.txt" or a rooted "C:\x.txt") is skipped without writing or raising any
                ' event, and the loop moves on to the next entry.
                If Not IsWithinFolder(DestinationFolder, pathToZip) Then
                    TheEntry = MyZip.GetNextEntry
                    Continue Do
                End If

                RaiseEvent Connection(Helper.ConnectionTypes.Current, 93, 0, 0, fileName, 0)
                SoftFunctions.EventDo()
                Dim FileDest As String = ""
                'If the name of the file includes a path like C:\Test\test.doc
                'we have to devide this
                If directoryName.Length > 0 Then
                    Dim DestDir As String
                    'Getting DestDir
                    DestDir = Path.Combine(DestinationFolder, directoryName)
                    'Creating MainDir with subdirectories, as we currently unzip
                    Directory.CreateDirectory(DestDir)
                    'Creating FileDest which lits like D:\Test\Test.doc
                    FileDest = Path.Combine(DestDir, fileName)
                Else
                    FileDest = Path.Combine(DestinationFolder, fileName)
                End If

                'Now we have to see, if we realy have to create a directory, or a file.
                'Simplest way is to create first all files for the directory. In version 1.1 this might be changed.
                If fileName <> String.Empty Then
                    'Create file = open Filestream
                    Using fs As FileStream = File.Create(FileDest)

                        'Now come we to the last part of getting files out of a zip.
                        Dim size As Int32 = 2048
                        Dim data(2047) As Byte
                        Do
                            ' ZipInputStream.Read returns 0 at the end of the current entry,
                            ' not of the archive. GetNextEntry then moves on.
                            size = MyZip.Read(data, 0, data.Length())
                            If size > 0 Then
                                'Write files
                                fs.Write(data, 0, size)
                            Else
                                'After we have got written all files, size is 0
                                'The loop should end because size is 0
                                Exit Do
                            End If
                            SoftFunctions.EventDo()
                        Loop
                    End Using
                End If

                TheEntry = MyZip.GetNextEntry
            Loop

        End Using
    End Sub

    Private Shared Function IsWithinFolder(ByVal BaseFolder As String, ByVal EntryPath As String) As Boolean
        Try
            Dim BaseFull As String
            ' An empty base folder means the current directory.
            If String.IsNullOrEmpty(BaseFolder) Then
                BaseFull = Path.GetFullPath(".")
            Else
                BaseFull = Path.GetFullPath(BaseFolder)
            End If
            ' The trailing separator keeps a sibling folder from passing the prefix test: base
            ' "C:\Data\" does not match "C:\DataX\a.txt", while a plain "C:\Data" prefix
            ' would.
            If Not BaseFull.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                BaseFull &= Path.DirectorySeparatorChar
            End If
            ' GetFullPath collapses "..", so "sub\..\..\x" under "C:\Data\" becomes "C:\x" and
            ' fails the test. Path.Combine returns a rooted EntryPath unchanged, which also
            ' fails.
            Dim TargetFull As String = Path.GetFullPath(Path.Combine(BaseFull, EntryPath))
            ' The comparison ignores case, matching Windows paths, so "c:\data\" still counts
            ' as inside "C:\Data\".
            Return TargetFull.StartsWith(BaseFull, StringComparison.OrdinalIgnoreCase)
        Catch
            ' An entry path that GetFullPath rejects counts as outside, so that entry is
            ' skipped rather than stopping the extraction.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Here we can unzip single compressed files, thanks www.icsharpcode.net
    ''' </summary>
    ''' <param name="ZipFilePath">The name of the ZipFile like "d:\1.zip"</param>
    ''' <param name="DestinationFolder">The destination like "d:\Test".</param>
    Private Sub UnzipSingleFiles(ByVal ZipFilePath As String, ByVal DestinationFolder As String)
        On Error Resume Next

        RaiseEvent Connection(Helper.ConnectionTypes.Current, 93, 0, 0, ZipFilePath, 0)
        'Displaying Events in the GUI while unzipping
        Dim DirStruct As Boolean = CBool(Reg.GetValue(True, "Archiver\ZIP\ZIPDecompress", "ZIPRecreateDirs", True))

        'Reading in a ZipFile, or a TarFile for a .tar (its entries are read late-bound)
        Using MyZip As Stream = If(LCase$(Path.GetExtension(ZipFilePath)) = ".tar", CType(New TarInputStream(File.OpenRead(ZipFilePath)), Stream), New ZipInputStream(File.OpenRead(ZipFilePath)))

            Dim TheEntry As Object = CObj(MyZip).GetNextEntry
            Dim directoryName As String
            Dim pathToZip As String
            Dim fileName As String


            'Up to now I don't know how to count (in percent) how much we have unzipped we can
            'display files which we are currently unzip, so we have some action on the screen
            While Not IsNothing(TheEntry)
                ' Each archive entry is compared with every listed item, so the work grows as
                ' entries times listed items.
                For Counter As Integer = 0 To Me.FilesList.Length - 1
                    SoftFunctions.EventDo()
                    Dim lvi As ListViewItem = FilesList(Counter)
                    Dim sfi As Helper.ShellFileInfo = DirectCast(lvi.Tag, Helper.ShellFileInfo)

                    ' Matches on the full entry path stored in Tag by ListZipArchiveToLister.
                    ' Option Compare Text makes this case-insensitive, so "Docs/a.txt" matches
                    ' "docs/A.TXT".
                    If sfi.Path = TheEntry.Name Then
                        Dim DestPath As String = ""
                        'Getting dirName(eg C:\Test, for a file which is stored in C:\Test)
                        pathToZip = TheEntry.Name
                        'Now thanks ICSharp dirName contains a string like C:\Test
                        directoryName = Path.GetDirectoryName(pathToZip)
                        'And filename contains now a name like test.doc
                        fileName = Path.GetFileName(pathToZip)
                        ' The containment check is only needed when directories are recreated.
                        ' Without them only Path.GetFileName is used, so the target always
                        ' lies directly in DestinationFolder.
                        If DirStruct AndAlso Not IsWithinFolder(DestinationFolder, pathToZip) Then Exit For
                        RaiseEvent Connection(Helper.ConnectionTypes.Current, 93, 0, 0, fileName, 0)
                        SoftFunctions.EventDo()
                        If DirStruct Then
                            If directoryName.Length > 0 Then
                                Dim DestDir As String
                                'Getting DestDir
                                DestDir = Path.Combine(DestinationFolder, directoryName)
                                'Creating MainDir with subdirectories, as we currently unzip
                                Directory.CreateDirectory(DestDir)
                                'Creating FileDest which lits like D:\Test\Test.doc
                                DestPath = Path.Combine(DestDir, fileName)
                            Else
                                DestPath = Path.Combine(DestinationFolder, fileName)
                            End If
                        Else : DestPath = Path.Combine(DestinationFolder, fileName)
                        End If


                        'Now we have to see, if we realy have to create a directory, or a file.
                        'Simplest way is to create first all files for the directory. In version 1.1 this might be changed.
                        If fileName = String.Empty Then Exit For
                        If My.Computer.FileSystem.FileExists(DestPath) Then
                            ' Attention:
                            ' This is currently potentially unstable! Because a File can be a file
                            ' or a DIR! So it should be changed later.
                            If SoftFunctions.Message(Helper.Messkeys.YesNoQ, _
                                                     55, fileName, 54, _
                                                     MsgBoxStyle.Critical + _
                                                     MsgBoxStyle.Question + _
                                                     MsgBoxStyle.YesNo + _
                                                     MsgBoxStyle.DefaultButton2, 0) = _
                            MsgBoxResult.No Then GoTo EndPoint
                            ' The old file goes to the Recycle Bin, not a permanent delete.
                            My.Computer.FileSystem.DeleteFile(DestPath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin, FileIO.UICancelOption.ThrowException)
                        End If

                        Using fs As FileStream = File.Create(DestPath)

                            'Now come we to the last part of getting files out of a zip.
                            Dim size As Integer = 2048
                            Dim buffer(2047) As Byte
                            Do
                                size = MyZip.Read(buffer, 0, buffer.Length())
                                If size > 0 Then
                                    ' Write files
                                    fs.Write(buffer, 0, size)
                                Else
                                    ' After we have got written all files, size is 0
                                    ' The loop should end because size is 0
                                    Exit Do
                                End If
                                SoftFunctions.EventDo()
                            Loop
                        End Using
                        ' Only one selected item can match an entry, so the scan stops here.
                        ' The next archive entry is then checked against the whole selection
                        ' again.
                        Exit For
                    End If
                Next
                TheEntry = CObj(MyZip).GetNextEntry
            End While

        End Using

EndPoint:
        ' Raised after a normal end and after a No answer alike.
        RaiseEvent Connection(Helper.ConnectionTypes.Finished, 0, 0, 0, "", 0)
    End Sub

    Public Sub ProgressArchiving(ByVal sender As Object, ByVal e As ICSharpCode.SharpZipLib.Core.ProgressEventArgs)
        On Error Resume Next
    End Sub

#End Region

#Region " Un & Create BZip2 "
    ''' <summary>
    ''' Used to unbzip2 compressed archives with .bz or .bz2 extensions.
    ''' </summary>
    ''' <param name="BZipFilePath">The path to the bz file(2).</param>
    Private Sub Unbzip(ByVal BZipFilePath As String, ByVal DestinationFolder As String)
        On Error Resume Next

        RaiseEvent Connection(Helper.ConnectionTypes.Current, 83, 0, 0, BZipFilePath, 0)

        Dim MyBZip As FileStream = File.OpenRead(BZipFilePath)
        Dim NewFileName As String = Path.Combine(DestinationFolder, Path.GetFileNameWithoutExtension(BZipFilePath)) & ".bz_extracted"
        NewFileName = Files.MiscFileRoutines.IncFileName(NewFileName)
        Dim MyNewFile As FileStream = File.Create(NewFileName)

        BZip2.Decompress(MyBZip, MyNewFile, True)
        MyBZip.Close()
        MyBZip.Dispose()
        MyNewFile.Flush()
        MyNewFile.Close()
        MyNewFile.Dispose()

        RaiseEvent Connection(Helper.ConnectionTypes.Finished, 84, 0, 0, NewFileName, 0)
    End Sub

    Public Sub CreateBZipArchive(ByVal BaseFolder As String, ByVal TargetDestPath As String)
        On Error Resume Next

        ' Only the first selected item is compressed. BZip2 holds a single stream.
        Dim strFile As String = CStr(Helper.cFilesCol.Item(1))
        Dim MyStream As FileStream = File.OpenRead(strFile)
        ' The file is always written with ".bz", e.g. "a.bzip2" becomes "a.bz".
        TargetDestPath = IO.Path.ChangeExtension(TargetDestPath, ".bz")
        Dim MyBZip As FileStream = File.Create(TargetDestPath)

        BZip2.Compress(MyStream, MyBZip, True, 4096 - 70)
        MyStream.Close()
        MyStream.Dispose()
        MyBZip.Close()
        MyBZip.Dispose()

        RaiseEvent Connection(Helper.ConnectionTypes.Finished, 92, 0, 0, TargetDestPath, 0)
    End Sub
#End Region

#Region " GunZip & GZip "
    ''' <summary>
    ''' Used to unzip GZip Extensions
    ''' </summary>
    Private Sub UnGzip(ByVal ZipFilePath As String, ByVal DestinationFolder As String)
        On Error Resume Next

        Dim DataForFile As Byte() = New Byte(4096 - 1) {}
        Dim GZIPStream As System.IO.Stream = New ICSharpCode.SharpZipLib.GZip.GZipInputStream(File.OpenRead(ZipFilePath))

        Using GZIPStream
            ' Example: "log.gz" gives "log.gz_extracted" in DestinationFolder.
            Dim NewFileName As String = Path.Combine(DestinationFolder, Path.GetFileNameWithoutExtension(ZipFilePath)) & ".gz_extracted"
            NewFileName = Files.MiscFileRoutines.IncFileName(NewFileName)
            Using Target As FileStream = File.Create(NewFileName)
                ICSharpCode.SharpZipLib.Core.StreamUtils.Copy(GZIPStream, Target, DataForFile)
            End Using
        End Using
    End Sub

    Public Sub CreateGZipArchive(ByVal BaseFolder As String, ByVal TargetDestPath As String)
        On Error Resume Next

        Dim DataForFile As Byte() = New Byte(4096 - 1) {}
        ' Only the first selected item is compressed. GZip holds a single stream.
        Dim StrFile As String = CStr(Helper.cFilesCol.Item(1))
        TargetDestPath = Path.ChangeExtension(TargetDestPath, ".gz")
        Dim GZOutputStream As IO.Stream = New ICSharpCode.SharpZipLib.GZip.GZipOutputStream(File.Create(TargetDestPath))

        ' Disposing the GZip stream writes the GZip trailer, so Finished is raised only after
        ' the archive is complete.
        Using GZOutputStream
            Using MyStream As FileStream = File.OpenRead(StrFile)
                ICSharpCode.SharpZipLib.Core.StreamUtils.Copy(MyStream, GZOutputStream, DataForFile)
            End Using
        End Using

        RaiseEvent Connection(Helper.ConnectionTypes.Finished, 92, 0, 0, TargetDestPath, 0)
    End Sub
#End Region

#Region " UnTar & Tar "
    ''' <summary>
    ''' Used to unzip Tar compresses files
    ''' </summary>
    Private Sub UnTar(ByVal ZipFilePath As String, ByVal DestinationFolder As String)
        On Error Resume Next

        RaiseEvent Connection(Helper.ConnectionTypes.Current, 83, 0, 0, ZipFilePath, 0)

        'Reading in a TarFile
        Using MyZip As New TarInputStream(File.OpenRead(ZipFilePath))

            Dim TheEntry As TarEntry = MyZip.GetNextEntry
            Dim directoryName As String
            Dim pathToZip As String
            Dim fileName As String

            While Not IsNothing(TheEntry)
                'Getting dirName(eg C:\Test, for a file which is stored in C:\Test)
                pathToZip = TheEntry.Name
                'Now thanks ICSharp dirName contains a string like C:\Test
                directoryName = Path.GetDirectoryName(pathToZip)
                'And filename contains now a name like test.doc 
                fileName = Path.GetFileName(pathToZip)

                ' Same rule as for ZIP: entries resolving outside DestinationFolder are
                ' skipped.
                If Not IsWithinFolder(DestinationFolder, pathToZip) Then
                    TheEntry = MyZip.GetNextEntry
                    Continue While
                End If

                RaiseEvent Connection(Helper.ConnectionTypes.Current, 93, 0, 0, fileName, 0)
                SoftFunctions.EventDo()
                Dim fileDest As String = ""
                If directoryName.Length > 0 Then
                    Dim destDir As String
                    destDir = Path.Combine(DestinationFolder, directoryName)
                    Directory.CreateDirectory(destDir)
                    fileDest = Path.Combine(destDir, fileName)
                Else
                    fileDest = Path.Combine(DestinationFolder, fileName)
                End If


                ' Directory entries have an empty file name and only get their folder created.
                If fileName <> String.Empty Then
                    Using fs As FileStream = File.Create(fileDest)
                        Dim size As Integer = 2048
                        Dim data(2047) As Byte
                        Do
                            ' TarInputStream.Read stops at the end of the current entry's
                            ' data.
                            size = MyZip.Read(data, 0, data.Length())
                            If size > 0 Then
                                fs.Write(data, 0, size)
                            Else
                                Exit Do
                            End If

                            SoftFunctions.EventDo()
                        Loop
                    End Using
                End If
                TheEntry = MyZip.GetNextEntry
            End While

        End Using
    End Sub
    Public Sub CreateTarArchive(ByVal BaseFolder As String, ByVal TargetDestPath As String)
        On Error Resume Next

        RaiseEvent Connection(Helper.ConnectionTypes.Current, 79, 0, 0, TargetDestPath, 0)
        Dim SrcEntry As String
        Dim TarOS As TarOutputStream = New TarOutputStream(New FileStream(TargetDestPath, FileMode.Create, FileAccess.ReadWrite))
        Dim MyEntry As New TarEntry(New TarHeader)

        For i As Integer = 1 To Helper.cFilesCol.Count
            SrcEntry = CStr(Helper.cFilesCol.Item(i))
            SrcEntry = SrcEntry.Replace(BaseFolder, "")

            If SrcEntry.StartsWith("\") Or SrcEntry.StartsWith("/") Then
                SrcEntry = SrcEntry.Remove(0, 1)
            End If

            ' CreateEntryFromFile takes size, time and mode from the file on disk. The name is
            ' then replaced with the path relative to BaseFolder.
            Dim FileEntry As TarEntry = TarEntry.CreateEntryFromFile(CStr(Helper.cFilesCol.Item(i)))
            FileEntry.Name = SrcEntry
            TarOS.PutNextEntry(FileEntry)

            Dim SrcFileStream As New FileStream(CStr(Helper.cFilesCol(i)), FileMode.Open, FileAccess.Read)
            Dim Lenght As Integer = CInt(SrcFileStream.Length - 1)

            ' Same 20 MiB threshold and 1 MiB chunks as for ZIP. The bytes written must total
            ' the size in the entry header.
            If Lenght < 20971520 Then
                Dim DataForFile(Lenght) As Byte
                SrcFileStream.Read(DataForFile, 0, DataForFile.Length)
                TarOS.Write(DataForFile, 0, DataForFile.Length)
            Else
                Dim Counter As Int32 = 1024 * 1024
                Dim DataForFile(Counter - 1) As Byte

                Do
                    Counter = SrcFileStream.Read(DataForFile, 0, DataForFile.Length)

                    If Counter > 0 Then
                        TarOS.Write(DataForFile, 0, Counter)
                    Else : Exit Do
                    End If

                    SoftFunctions.EventDo()
                Loop

            End If

            TarOS.CloseEntry()
            TarOS.Flush()
            SrcFileStream.Dispose()
        Next

        ' Finish writes the end-of-archive blocks that TAR readers look for.
        TarOS.Finish()
        TarOS.Close()
        'Freing space, should be used ;)
        TarOS.Dispose()

        RaiseEvent Connection(Helper.ConnectionTypes.Finished, 92, 0, 0, TargetDestPath, 0)
    End Sub
#End Region

#Region " Filters "
    ''' <summary>
    ''' True when the file is to be packed by the compression options of Archive.ArchHelper.OPT
    ''' (LoadArchOpt fills them): its name and attributes are not excluded, it is not hidden
    ''' unless hidden files are included, and its date and size are within the set limits.
    ''' </summary>
    Public Shared Function FilterFilesForCompression(ByVal FilePath As String, ByVal FileItem As Helper.ShellFileInfo) As Boolean
        On Error Resume Next
        Dim ArchOpt As Archive.ArchHelper.ArchOptions = Archive.ArchHelper.OPT
        Dim FileInf As New FileInfo(FilePath)
        If ArchOpt.ExcludeFilesUseCM AndAlso MatchesMask(FileInf.Name, ArchOpt.ExcludeFilesDataCM) Then Return False
        If ArchOpt.ExcludeAttrUseCM AndAlso MatchesAttribute(FileInf.Attributes, ArchOpt.ExcludeAttrDataCM) Then Return False
        If Not ArchOpt.IncludeHiddenCM AndAlso (FileInf.Attributes And FileAttributes.Hidden) <> 0 Then Return False
        If ArchOpt.BeforeDateUseCM AndAlso DateOfType(FileInf, ArchOpt.BeforeDateTypeCM) < ArchOpt.BeforeDateDataCM Then Return False
        If ArchOpt.AfterDateUseCM AndAlso DateOfType(FileInf, ArchOpt.AfterDateTypeCM) > ArchOpt.AfterDateDataCM Then Return False
        If ArchOpt.SizeLargerUseCM AndAlso FileInf.Length > ArchOpt.SizeLargerDataCM * UnitBytes(ArchOpt.SizeLargerTypeCM) Then Return False
        If ArchOpt.SizeSmallerUseCM AndAlso FileInf.Length < ArchOpt.SizeSmallerDataCM * UnitBytes(ArchOpt.SizeSmallerTypeCM) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' True when the entry is to be extracted by the decompression options of
    ''' Archive.ArchHelper.OPT. Attributes of -1 (TAR) are not checked. With SkipIfOlder an entry
    ''' older than an existing TargetPath is skipped. UseFilters False passes every entry.
    ''' </summary>
    Public Shared Function FilterFilesForDeCompression(ByVal EntryName As String, ByVal TargetPath As String, ByVal EntryDate As Date, ByVal Attributes As Integer, ByVal Size As Long, ByVal UseFilters As Boolean) As Boolean
        On Error Resume Next
        Dim ArchOpt As Archive.ArchHelper.ArchOptions = Archive.ArchHelper.OPT
        If Not UseFilters Then Return True
        If ArchOpt.ExcludeFilesUseDE AndAlso MatchesMask(Path.GetFileName(EntryName), ArchOpt.ExcludeFilesDataDE) Then Return False
        If ArchOpt.ExcludeAttrUseDE AndAlso Attributes <> -1 AndAlso MatchesAttribute(CType(Attributes And &HFFFF, FileAttributes), ArchOpt.ExcludeAttrDataDE) Then Return False
        If ArchOpt.BeforeDateUseDE AndAlso EntryDate < ArchOpt.BeforeDateDataDE Then Return False
        If ArchOpt.AfterDateUseDE AndAlso EntryDate > ArchOpt.AfterDateDataDE Then Return False
        If ArchOpt.SizeLargerUseDE AndAlso Size > ArchOpt.SizeLargerDataDE * UnitBytes(ArchOpt.SizeLargerTypeDE) Then Return False
        If ArchOpt.SizeSmallerUseDE AndAlso Size < ArchOpt.SizeSmallerDataDE * UnitBytes(ArchOpt.SizeSmallerTypeDE) Then Return False
        If ArchOpt.SkipIfOlderDE AndAlso File.Exists(TargetPath) AndAlso EntryDate < File.GetLastWriteTime(TargetPath) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Masks are separated by ";" or ",", e.g. "*.tmp;*.bak".
    ''' </summary>
    Private Shared Function MatchesMask(ByVal FileName As String, ByVal Masks As String) As Boolean
        For Each Mask As String In (Masks & "").Split(";"c, ","c)
            If Trim(Mask) > "" AndAlso FileName Like Trim(Mask) Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Names are those of IO.FileAttributes, e.g. "hidden;system", separated by ";", "," or spaces.
    ''' </summary>
    Private Shared Function MatchesAttribute(ByVal Attr As FileAttributes, ByVal Names As String) As Boolean
        For Each Name As String In (Names & "").Split(";"c, ","c, " "c)
            If Name > "" AndAlso Array.IndexOf(Split(Attr.ToString.ToLower, ", "), Name.ToLower) >= 0 Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Date type "created" or "accessed"; anything else ("modif") is the last write time.
    ''' </summary>
    Private Shared Function DateOfType(ByVal FI As FileInfo, ByVal DateType As String) As Date
        Select Case DateType
            Case "created" : Return FI.CreationTime
            Case "accessed" : Return FI.LastAccessTime
            Case Else : Return FI.LastWriteTime
        End Select
    End Function
    ''' <summary>
    ''' Size unit B, KB, MB or GB in bytes.
    ''' </summary>
    Private Shared Function UnitBytes(ByVal Unit As String) As Long
        Select Case Unit
            Case "KB" : Return 1024
            Case "MB" : Return 1048576
            Case "GB" : Return 1073741824
            Case Else : Return 1
        End Select
    End Function
#End Region

#End Region
End Class
