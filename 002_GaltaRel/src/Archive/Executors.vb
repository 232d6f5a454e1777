' Creates, extracts, copies between, edits and tests zip archives, and also handles single-stream
' bzip2 and gzip files and tar archives, all through SharpZipLib. Every public method takes its
' work list from the shared collection cFilesCol: ShellFileInfo items for the Create methods, and
' entry-name or path strings for the single-file methods. Most methods first call LoadArchOpt so
' that OPT holds the current buffer size, compression level and overwrite setting. Zip and tar
' extraction read the archive twice: a first pass totals entry sizes (and, for zip, gets a
' password), then a second pass writes the files and reports progress against that total. Between
' chunks the methods call EventDo and poll the shared ScanResponse field, so setting it to Aborted
' stops a run; Option Compare Text makes =, <>, InStr and VB Replace case-insensitive, which
' governs entry-name matching and the "cancel" password check.
Option Compare Text
Imports System.IO
Imports ValraBex
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.BZip2
Imports ICSharpCode.SharpZipLib.GZip
Imports ICSharpCode.SharpZipLib.Tar
Namespace Archive
''' <summary>
''' All public methods read cFilesCol, OPT, ScanResponse and MyMessSetup as they stand at call time
''' and change some of them. The caller must therefore fill cFilesCol before each call, and a "to
''' all" answer or an abort left in those fields can affect the next call unless the method resets
''' it.
''' </summary>
Public Class Executors : Inherits ArchHelper

#Region "Zip"
    ''' <summary>
    ''' Creates zip archive 
    ''' </summary>
    ''' <param name="BaseFolder">Source folder path</param>
    ''' <param name="TargetDestArchive">Target archive path</param>
    Public Function CreateZipArchive(ByVal BaseFolder As String, ByVal TargetDestArchive As String) As ValraBex.Helper.ActionResults
        ' LoadArchOpt runs before any OPT value is read, so ZIPLevel and BufferSize reflect the
        ' current settings. The output file is created before the Try, so if File.Create fails the
        ' exception reaches the caller instead of the error events below, and an existing file at
        ' TargetDestArchive is truncated.
        LoadArchOpt()
        Dim myArchiveStream As New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(File.Create(TargetDestArchive))
        ' Succes starts True and each failure path sets it False. The Finally writes the success
        ' log entry only when it is still True.
        CreateZipArchive.Succes = True
        Dim Scurrent As String
        Dim myArchive_crc As ICSharpCode.SharpZipLib.Checksum.Crc32
        Dim myArchive_FactoryEntry As ICSharpCode.SharpZipLib.Zip.ZipEntryFactory
        Dim Password As String
        Dim TotalDataToScan As Long
        Dim BytesDone As Long
        Dim MyUsePasord As Boolean
        Dim BufferSize As Integer
        Try
            Password = ""
            ' ScanResponse is reset to Accepted first, so an abort left over from an earlier run
            ' does not stop this one at the first chunk.
            ScanResponse = ScanFilesResponse.Accepted
            ' TotalDataToScan is the total size reported for the collection. It is both the
            ' denominator for the progress percentage and the figure compared with the 1 MiB
            ' threshold that decides whether a progress window is opened.
            TotalDataToScan = Files.Info.CollectionFileSizes_Shell(0)
            BytesDone = 0
            ' Password use is read from the registry and defaults to False. When it is on, an
            ' empty password or "cancel" (in any letter case, because of Option Compare Text) ends
            ' the method before any entry is written. The Finally still finishes and closes the
            ' stream, so the target is left as an archive with no entries.
            MyUsePasord = CBool(Reg.GetValue(True, "Archiver\ZIP\ZIPPassword", "ZIPUsePass", False))
            If MyUsePasord Then
                Password = Archives.CurrentPassword
                If Password = "" Or Password = "cancel" Then
                    SoftFunctions.Message(ValraBex.Helper.Messkeys.MsgBox, 121, 120, 0, MsgBoxStyle.Exclamation, SoftName)
                    CreateZipArchive.Succes = False
                    Exit Function
                End If
            End If
            ' 1048576 bytes is 1 MiB. The same threshold guards the per-chunk progress updates
            ' inside the loop, so for smaller jobs no progress window is opened and no bar events
            ' are raised.
            If TotalDataToScan > 1048576 Then
                RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.MyEvents, , , , , , , "openprogress")
            End If
            Scurrent = ""
            myArchive_crc = New ICSharpCode.SharpZipLib.Checksum.Crc32
            CreateZipArchive.ReturnString = TargetDestArchive
            ' The password and the deflate level are set before the first PutNextEntry, so they
            ' apply to every entry in the archive. SharpZipLib accepts levels 0 to 9, and a value
            ' outside that range throws into the general Catch.
            myArchiveStream.Password = Password
            myArchiveStream.SetLevel(OPT.ZIPLevel)
            myArchive_FactoryEntry = New ICSharpCode.SharpZipLib.Zip.ZipEntryFactory
            ' cFilesCol is indexed from 1. Items are processed in collection order, and each
            ' folder item becomes its own directory entry at the point where it appears.
            For Idx As Integer = 1 To cFilesCol.Count
                Dim FFile As ShellFileInfo = cFilesCol(Idx)
                Dim FFilex As String = FFile.Path
                RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.TaskStatus, 79, 82, 0, TargetDestArchive, IO.Path.GetFileName(FFilex))
                If FFile.IsFolder Then
                    Scurrent = FFilex
                    ' The entry name is the item path with BaseFolder removed and a trailing
                    ' backslash added. For example, BaseFolder "C:\Data" and folder "C:\Data\Pics"
                    ' give "\Pics\", then "Pics\", and TransformDirectory turns that into "Pics/".
                    ' String.Replace is case-sensitive and removes every occurrence of BaseFolder,
                    ' not only the leading one.
                    Scurrent = Scurrent.Replace(BaseFolder, "") & "\"
                    If Scurrent.StartsWith("\") Then
                        Scurrent = Scurrent.Remove(0, 1)
                    End If
                    Scurrent = myArchive_FactoryEntry.NameTransform.TransformDirectory(Scurrent)
                    Dim newEntry As New ICSharpCode.SharpZipLib.Zip.ZipEntry(Scurrent)
                    ' Directory entries carry no data: size 0, and the folder's last write time
                    ' taken from FFile.Data2. For folder items Data2 must hold a DirectoryInfo,
                    ' because otherwise the cast throws and the general Catch ends the run.
                    newEntry.Size = 0L
                    Dim bytes(0) As Byte
                    myArchive_crc.Reset()
                    myArchive_crc.Update(0)
                    newEntry.Crc = myArchive_crc.Value
                    newEntry.DateTime = CType(FFile.Data2, DirectoryInfo).LastWriteTime
                    myArchiveStream.PutNextEntry(newEntry)
                Else
                    ' FilterFilesForCompression decides for each file whether it goes into the
                    ' archive. A rejected file gets no entry at all and adds nothing to BytesDone,
                    ' so in that case the progress bar will not reach the total.
                    If Archives.FilterFilesForCompression(FFilex, FFile) Then
                        Scurrent = FFilex
                        Scurrent = Scurrent.Replace(BaseFolder, "")
                        If Scurrent.StartsWith("\") Then
                            Scurrent = Scurrent.Remove(0, 1)
                        End If
                        ' Same relative naming as for folders, but with no trailing separator. For
                        ' example, "C:\Data\Pics\a.jpg" becomes "Pics/a.jpg" after TransformFile
                        ' converts the separators.
                        Scurrent = myArchive_FactoryEntry.NameTransform.TransformFile(Scurrent)
                        Dim entry As New ICSharpCode.SharpZipLib.Zip.ZipEntry(Scurrent)
                        Dim fs As IO.FileStream = IO.File.OpenRead(FFilex)
                        Dim nBytes As Integer = CInt(fs.Length - 1)
                        entry.DateTime = CType(FFile.Data2, IO.FileInfo).LastWriteTime
                        ' Size and time are set before PutNextEntry, which writes the entry's
                        ' local header. The data that follows is copied in chunks of
                        ' OPT.BufferSize.
                        entry.Size = fs.Length
                        myArchiveStream.PutNextEntry(entry)
                        BufferSize = OPT.BufferSize
                        ' The buffer is capped at the file length. With a 65536-byte buffer and a
                        ' 1000-byte file, one read returns 1000 bytes and the next returns 0,
                        ' which ends the loop. For an empty file the buffer has length 0, so the
                        ' first read returns 0 and the entry is left empty.
                        If BufferSize > fs.Length Then BufferSize = CInt(fs.Length)
                        Dim proceed As Boolean = False
                        Do
                            ' The abort flag is tested before each read and again after each
                            ' write, so an abort stops within one chunk. BufferSize is taken again
                            ' from OPT for every file because the cap above changes it.
                            If ScanResponse = ScanFilesResponse.Aborted Then Exit Do
                            Dim buffor(BufferSize - 1) As Byte
                            Dim i As Integer = fs.Read(buffor, 0, BufferSize)
                            If i <= 0 Then Exit Do
                            myArchiveStream.Write(buffor, 0, i)
                            If TotalDataToScan > 1048576 Then
                                ' BytesDone accumulates across all files, so the bar tracks the
                                ' whole archive rather than the current file.
                                BytesDone += i
                                RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.ProgressBar, PercentOf(BytesDone, TotalDataToScan))
                            End If
                            If ScanResponse = ScanFilesResponse.Aborted Then
                                Exit Do
                            End If
                            EventDo()
                        Loop
                        myArchiveStream.Flush()
                        fs.Close()
                        ' After an abort the For loop ends with this file. The Finally still calls
                        ' Finish, so the archive is closed with whatever entries were written up
                        ' to that point.
                        If ScanResponse = ScanFilesResponse.Aborted Then
                            Exit For
                        End If
                    End If
                End If
                EventDo()
                FFile = Nothing
            Next
        Catch zEx As ICSharpCode.SharpZipLib.Zip.ZipException
            CreateZipArchive.Succes = False
            RaiseMyEvent(ValraBex.Helper.Messkeys.MsgBox, ValraBex.Helper.ConnectionTypes.ErrorMessage, 121, zEx.Message)
        Catch ex As Exception
            CreateZipArchive.Succes = False
            RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.ErrorMessage, 172, ex.Message)
        Finally
            ' Finish writes the archive's central directory and must come before Close. It runs on
            ' every path, including the early exit after a refused password.
            myArchiveStream.Finish()
            myArchiveStream.Close()
            myArchiveStream.Dispose()
            If CreateZipArchive.Succes Then RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.LogStatus, 92, , , TargetDestArchive)
        End Try
    End Function
    ''' <summary>
    ''' Extracts every entry of a zip into DestinationFolder. Returns False when the user refuses
    ''' the target folder, cancels the password or an overwrite prompt, or when the extraction pass
    ''' throws.
    ''' </summary>
    Public Function Unzip(ByVal ZipFilePath As String, ByVal DestinationFolder As String) As Boolean
        LoadArchOpt()
        Dim Failed As Boolean
        Dim Fdir As String
        Dim BufferSize As Integer
        Dim FileCount As Integer
        Dim FileCountExtract As Integer
        Dim BytesDone As Long
        Dim FilesSizeInBytes As Long = 0
        Dim ArchUnc As Boolean
        'Get files size in zip before extract
        Archives.CurrentPassword = ""
        Try
            ' With CreateArchiveDir on, the output goes into a subfolder named after the archive.
            ' For example, "D:\in\photos.zip" with destination "E:\out" extracts into
            ' "E:\out\photos". If that folder already exists, the user is asked Yes/No with No as
            ' the default, and No ends the method.
            If OPT.CreateArchiveDir Then
                Fdir = IO.Path.GetFileNameWithoutExtension(ZipFilePath)
                DestinationFolder = IO.Path.Combine(DestinationFolder, IO.Path.GetFileNameWithoutExtension(ZipFilePath))
                If My.Computer.FileSystem.DirectoryExists(DestinationFolder) Then
                    If SoftFunctions.Message(ValraBex.Helper.Messkeys.Progress, 98, DestinationFolder, 158, MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) = MsgBoxResult.No Then
                        RaiseMyEvent(ValraBex.Helper.Messkeys.MsgBox, ValraBex.Helper.ConnectionTypes.LogAction, 37)
                        Failed = True
                        ' Exit Try skips the size scan, and Failed makes the method return False
                        ' just after the Try.
                        Exit Try
                    End If
                End If
            End If
            ' This first pass only reads entry headers. It sums the entry sizes for the progress
            ' total and requests a password whenever it meets an encrypted entry.
            Using buff As New ICSharpCode.SharpZipLib.Zip.ZipInputStream(File.OpenRead(ZipFilePath))
                Dim theEntry1 As ICSharpCode.SharpZipLib.Zip.ZipEntry
                While True
                    theEntry1 = buff.GetNextEntry
                    If IsNothing(theEntry1) Then
                        Exit While
                    End If
                    ' In this method the "passarch" event is raised for every encrypted entry, not
                    ' just the first. A handler that leaves "cancel" in CurrentPassword stops the
                    ' scan and the method.
                    If theEntry1.IsCrypted Then
                        RaiseMyEvent(ValraBex.Helper.Messkeys.x__Confirm, ValraBex.Helper.ConnectionTypes.MyEvents, , , , , , , "passarch", ZipFilePath)
                        If Archives.CurrentPassword = "cancel" Then
                            Failed = True
                            Exit While
                        End If
                    End If
                    FilesSizeInBytes = FilesSizeInBytes + theEntry1.Size
                End While
                ' Exceptions from this scan are caught and discarded, so a damaged or unreadable
                ' archive is only reported when the extraction pass fails on it. Only the user's
                ' choices set Failed here.
                buff.Close()
            End Using
        Catch ex As Exception
        Finally
        End Try
        If Failed Then Return False
        'Filter files that need extraction 
        DestinationFolder = Folders.IfDirDontExistCreate(DestinationFolder)
        FileCount = 0
        FileCountExtract = 0
        BytesDone = 0
        Try
            Using s As New ICSharpCode.SharpZipLib.Zip.ZipInputStream(File.OpenRead(ZipFilePath))
                RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.TaskStatus, 83, , , ZipFilePath)
                ' The password found in the first pass is applied before any entry data is read.
                ' Entries that need a different password fail in the filtered Catch below.
                s.Password = Archives.CurrentPassword
                ArchUnc = False
                BufferSize = OPT.BufferSize
                ' The progress window opens only when the total is larger than one buffer. For
                ' example, with a 32768-byte buffer, an archive totalling 10000 bytes opens no
                ' window and raises no bar events.
                If FilesSizeInBytes > BufferSize Then
                    RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.MyEvents, , , , , , , "openprogress")
                End If
                While True
                    Dim theEntry As ICSharpCode.SharpZipLib.Zip.ZipEntry = s.GetNextEntry
                    If IsNothing(theEntry) Then
                        Exit While
                    End If
                    ' Entry names are split into folder and file parts. On Windows,
                    ' GetDirectoryName also turns forward slashes into backslashes, so
                    ' "docs/a.txt" extracted into "E:\out" gives "E:\out\docs\a.txt", and a
                    ' root-level "a.txt" gives "E:\out\a.txt".
                    Dim directoryName As String = IO.Path.GetDirectoryName(theEntry.Name)
                    Dim fileName As String = IO.Path.GetFileName(theEntry.Name)
                    Dim newPath As String = ""
                    If directoryName.Length > 0 Then
                        newPath = IO.Path.Combine(IO.Path.Combine(DestinationFolder, directoryName), fileName)
                    Else
                        newPath = IO.Path.Combine(DestinationFolder, fileName)
                    End If
                    ' An entry whose resolved path falls outside DestinationFolder, such as
                    ' "../x.txt", is skipped without a message and without being counted.
                    If Not IsInsideFolder(DestinationFolder, newPath) Then
                        Continue While
                    End If
                    If theEntry.IsFile Then
                        ' FilterFilesForDeCompression decides for each file entry whether to
                        ' extract it. FileCount counts every file entry that reaches the filter,
                        ' and FileCountExtract counts only those written, which gives the
                        ' "Extracted X of Y" text in the log.
                        ArchUnc = Archives.FilterFilesForDeCompression(theEntry.Name, newPath, theEntry.DateTime, theEntry.ExternalFileAttributes, theEntry.Size, True)
                        FileCount += 1
                    Else
                        ' Directory entries bypass the filter, so their folders are always created
                        ' when missing.
                        ArchUnc = True
                    End If
                    If ArchUnc Then
                        ' The parent folder is created on demand. A directory's timestamp is set
                        ' only when the folder was created by this entry; for a directory entry
                        ' the file-name part is empty, so newPath is the folder itself.
                        If directoryName.Length > 0 Then
                            Dim destDir As String = IO.Path.Combine(DestinationFolder, directoryName)
                            If Not Directory.Exists(destDir) Then
                                Directory.CreateDirectory(destDir)
                                If theEntry.IsDirectory Then
                                    System.IO.Directory.SetLastWriteTime(newPath, theEntry.DateTime)
                                End If
                            End If
                        End If
                        If Not theEntry.IsDirectory Then
                            RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.TaskStatus, 93, fileName)
                            EventDo()
                            FileCountExtract += 1
                            If fileName <> String.Empty Then
                                ' When OverwiteDE is off and the target already exists, the user
                                ' picks Yes, No or Cancel. Yes turns OverwiteDE on for every later
                                ' file in this run. No makes IncFileName choose a different name.
                                ' Cancel logs the action and ends the method with False.
                                If Not OPT.OverwiteDE Then
                                    If My.Computer.FileSystem.FileExists(newPath) Then
                                        Dim OverwriteOption As MsgBoxResult = SoftFunctions.Message(ValraBex.Helper.Messkeys.Progress, 157, fileName, 99, MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel, SoftName)
                                        If OverwriteOption = MsgBoxResult.Yes Then
                                            OPT.OverwiteDE = True
                                        End If
                                        If OverwriteOption = MsgBoxResult.No Then
                                            newPath = Files.MiscFileRoutines.IncFileName(newPath)
                                        End If
                                        If OverwriteOption = MsgBoxResult.Cancel Then
                                            RaiseMyEvent(ValraBex.Helper.Messkeys.MsgBox, ValraBex.Helper.ConnectionTypes.LogAction, 37)
                                            Failed = True
                                            Exit Try
                                        End If
                                    End If
                                End If
                                ' Whatever file is still at newPath is sent to the recycle bin
                                ' before writing. Because the option ThrowException is used,
                                ' cancelling that operation raises an exception that the general
                                ' Catch reports.
                                If My.Computer.FileSystem.FileExists(newPath) Then
                                    My.Computer.FileSystem.DeleteFile(newPath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin, FileIO.UICancelOption.ThrowException)
                                End If
                                Using ofs As Stream = File.Create(newPath)
                                    ' The buffer is capped at the entry size when that is smaller;
                                    ' for example, a 500-byte entry with a 65536-byte buffer gets
                                    ' a 500-byte buffer. The check for a size of at least 0 keeps
                                    ' a negative size from producing a negative array length.
                                    If BufferSize > theEntry.Size And theEntry.Size >= 0 Then BufferSize = CInt(theEntry.Size)
                                    Dim proceed As Boolean = False
                                    Do
                                        If ScanResponse = ScanFilesResponse.Aborted Then Exit Do
                                        Dim Bfer(BufferSize - 1) As Byte
                                        ' Read returns decompressed bytes of the current entry
                                        ' only and returns 0 at the entry's end, which ends the
                                        ' loop. A wrong password surfaces here or in GetNextEntry
                                        ' as a ZipException.
                                        Dim i As Integer = s.Read(Bfer, 0, BufferSize)
                                        If i <= 0 Then
                                            Exit Do
                                        End If
                                        ofs.Write(Bfer, 0, i)
                                        ' BytesDone accumulates across all entries against the
                                        ' first-pass total, under the same one-buffer threshold
                                        ' that decided whether the progress window was opened.
                                        If FilesSizeInBytes > BufferSize Then
                                            BytesDone += i
                                            RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.ProgressBar, PercentOf(BytesDone, FilesSizeInBytes))
                                        End If
                                        EventDo()
                                    Loop
                                End Using
                                ' The timestamp is set only after the Using has closed the output
                                ' stream. Setting it while the file was still open would be
                                ' overwritten by the final write.
                                File.SetLastWriteTime(newPath, theEntry.DateTime)
                                ' BufferSize is restored here because the cap above lowers it for
                                ' small entries, and the next entry would otherwise read with the
                                ' smaller buffer.
                                BufferSize = OPT.BufferSize
                                If ScanResponse = ScanFilesResponse.Aborted Then Exit While
                            End If
                        End If
                    End If
                End While
            End Using
        Catch zEx As ICSharpCode.SharpZipLib.Zip.ZipException When zEx.Message = "Invalid password"
            Failed = True
            RaiseMyEvent(ValraBex.Helper.Messkeys.MsgBox, ValraBex.Helper.ConnectionTypes.ErrorMessage, 121, zEx.Message)
        Catch ex As Exception
            Failed = True
            RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.ErrorMessage, 172, ex.Message)
        Finally
            If Not Failed Then
                RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.LogStatus, 84, ZipFilePath, , " - Extracted " & FileCountExtract & " of " & FileCount)
            End If
        End Try
        Return Not Failed
    End Function
    ''' <summary>
    ''' Extracts only the entries whose full names equal one of the strings in cFilesCol. BasePath
    ''' is stripped from each entry's folder part, NewName replaces the file name when given, and
    ''' ForceOverwriteForViewer puts files directly in DestinationFolder without the filter or
    ''' overwrite checks.
    ''' </summary>
    Public Function UnzipSingleFiles( _
    ByVal ZipFilePath As String, _
    ByVal DestinationFolder As String, _
    ByVal BasePath As String, _
    ByVal ForceOverwriteForViewer As Boolean, _
    Optional ByVal NewName As String = "") As Boolean
        Dim Failed As Boolean
        LoadArchOpt()
        Dim FileCount As Integer = 0
        Dim FileCountExtract As Integer = 0
        Dim FilesSizeInBytes As Long = 0
        Archives.CurrentPassword = ""
        Dim Solidm As ICSharpCode.SharpZipLib.Zip.ZipEntry
        'Calculate files size in bytes for operations queue in proccessing volume
        Try
            ' The first pass totals sizes for progress. It asks for a password only once, at the
            ' first encrypted entry met while CurrentPassword is still empty, and applies that
            ' password to the scan stream.
            Using SolidSearchFiles As New ICSharpCode.SharpZipLib.Zip.ZipInputStream(IO.File.OpenRead(ZipFilePath))
                While True
                    Solidm = SolidSearchFiles.GetNextEntry
                    If IsNothing(Solidm) Then Exit While
                    If Solidm.IsCrypted And Archives.CurrentPassword = "" Then RaiseMyEvent(ValraBex.Helper.Messkeys.x__Confirm, ValraBex.Helper.ConnectionTypes.MyEvents, , , , , , , "passarch", ZipFilePath)
                    If Archives.CurrentPassword = "cancel" Then
                        Failed = True
                        Exit While
                    End If
                    SolidSearchFiles.Password = Archives.CurrentPassword
                    If Solidm.IsFile Then
                        For Idx As Integer = 1 To cFilesCol.Count
                            ' The size total uses a case-insensitive substring test, which is
                            ' looser than the exact match used for extraction. An item "a.txt"
                            ' also counts the size of "data.txt", so the total can exceed the
                            ' bytes actually extracted.
                            If InStr(Solidm.Name, cFilesCol(Idx)) > 0 Then
                                FilesSizeInBytes += Solidm.Size
                                Exit For
                            End If
                        Next
                    End If
                    EventDo()
                    ' An abort during the scan makes the method return False before anything is
                    ' written.
                    If ScanResponse = ScanFilesResponse.Aborted Then
                        Failed = True
                        Exit While
                    End If
                End While
                SolidSearchFiles.Close()
            End Using
        Catch ex As Exception
            Failed = True
            RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.ErrorMessage, 172, ex.Message)
        Finally
        End Try
        If Failed Then Return False
        'start procesing entries
        Dim theEntry As ICSharpCode.SharpZipLib.Zip.ZipEntry
        Dim proceed As Boolean
        Dim fFile As String
        Dim BytesDone As Integer
        Dim newPath As String
        Dim rest As ValraBex.Helper.ActionResults
        Dim BufferSize As Integer
        ' Clearing the stored response makes SeeIfTargetCanBeOverwritten prompt again instead of
        ' reusing a "to all" answer from an earlier call.
        MyMessSetup.Response = MessageResponsesEnum.NoResponse
        Try
            Using s As New ICSharpCode.SharpZipLib.Zip.ZipInputStream(File.OpenRead(ZipFilePath))
                RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.TaskStatus, 93, , , ZipFilePath)
                s.Password = Archives.CurrentPassword
                theEntry = s.GetNextEntry
                ' Each entry is compared with each item until one matches exactly. The archive is
                ' read sequentially, so the data of a matched entry must be copied before
                ' GetNextEntry moves on.
                While Not IsNothing(theEntry)
                    For xidx As Integer = 1 To cFilesCol.Count
                        EventDo()
                        proceed = False
                        fFile = cFilesCol(xidx)
                        newPath = ""
                        Dim directoryName As String = IO.Path.GetDirectoryName(theEntry.Name)
                        Dim fileName As String = IO.Path.GetFileName(theEntry.Name)
                        ' The match is whole-name equality, case-insensitive under Option Compare
                        ' Text, and only file entries can match. FileCount therefore counts
                        ' matched files, not items.
                        If fFile = theEntry.Name And theEntry.IsFile Then
                            proceed = True
                            FileCount += 1
                        End If
                        If proceed Then
                            If NewName > "" And theEntry.IsFile Then fileName = NewName
                            RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.TaskStatus, 93, fileName)
                            EventDo()
                            If Not ForceOverwriteForViewer Then
                                ' The folder part is made relative by removing BasePath. For
                                ' example, entry "proj/src/a.vb" with BasePath "proj" and
                                ' destination "E:\x" gives folder part "proj\src", then "\src",
                                ' then "src", and the target "E:\x\src\a.vb". The StartsWith test
                                ' is case-sensitive and sees backslashes, because GetDirectoryName
                                ' has already converted the slashes.
                                If directoryName.Length > 0 Then
                                    If directoryName.StartsWith(BasePath) Then
                                        directoryName = directoryName.Remove(0, BasePath.Length)
                                    End If
                                    If directoryName.StartsWith("\") Or directoryName.StartsWith("/") Then
                                        directoryName = directoryName.Remove(0, 1)
                                    End If
                                    newPath = IO.Path.Combine( _
                                    IO.Path.Combine(DestinationFolder, directoryName), fileName)
                                Else
                                    newPath = IO.Path.Combine(DestinationFolder, fileName)
                                End If
                            Else
                                ' In viewer mode every matched file lands directly in
                                ' DestinationFolder with no subfolders, so two matches with the
                                ' same file name write to the same path.
                                newPath = IO.Path.Combine(DestinationFolder, fileName)
                            End If
                            ' An empty file name or a target outside DestinationFolder abandons
                            ' this entry, and the While loop moves on to the next one.
                            If fileName = String.Empty Then Exit For
                            If Not IsInsideFolder(DestinationFolder, newPath) Then Exit For
                            If proceed Then
                                If Not ForceOverwriteForViewer Then
                                    ' The filter may reject the file. SeeIfTargetCanBeOverwritten
                                    ' may rename newPath through its ByRef parameter. Proceed
                                    ' False means the user cancelled, which stops the whole
                                    ' extraction, while Succes decides whether this one file is
                                    ' written.
                                    proceed = Archives.FilterFilesForDeCompression(theEntry.Name, newPath, theEntry.DateTime, theEntry.ExternalFileAttributes, theEntry.Size, True)
                                    If proceed Then
                                        rest = SeeIfTargetCanBeOverwritten(newPath, False)
                                        If Not rest.Proceed Then
                                            Failed = True
                                            Exit While
                                        End If
                                        proceed = rest.Succes
                                    End If
                                End If
                                If proceed Then
                                    Dim destDir As String = IO.Path.GetDirectoryName(newPath)
                                    ' Folders are created only for paths longer than three
                                    ' characters, so a drive root such as "C:\" (three characters)
                                    ' is never passed to CreateDirectory.
                                    If destDir > "" And destDir.Length > 3 Then
                                        If Not Directory.Exists(destDir) Then
                                            Directory.CreateDirectory(destDir)
                                        End If
                                    End If
                                    BufferSize = OPT.BufferSize
                                    ' The progress window is requested for each extracted file
                                    ' when the selection totals more than 1 MiB. The closeprogress
                                    ' event in the Finally is raised on every path.
                                    If FilesSizeInBytes > 1048576 Then
                                        RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.MyEvents, , , , , , , "openprogress")
                                    End If
                                    ' File.Create replaces any file still at newPath. At this
                                    ' point that can only be a file the user agreed to overwrite
                                    ' or one that OverwiteDE allows.
                                    Dim ofs As IO.FileStream = File.Create(newPath)
                                    If BufferSize > theEntry.Size And theEntry.Size >= 0 Then BufferSize = CInt(theEntry.Size)
                                    FileCountExtract += 1
                                    Do
                                        If ScanResponse = ScanFilesResponse.Aborted Then Exit Do
                                        Dim Bfer(BufferSize - 1) As Byte
                                        Dim i_f As Integer = s.Read(Bfer, 0, BufferSize)
                                        If i_f <= 0 Then
                                            Exit Do
                                        End If
                                        ofs.Write(Bfer, 0, i_f)
                                        If FilesSizeInBytes > 1048576 Then
                                            BytesDone += i_f
                                            RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.ProgressBar, PercentOf(BytesDone, FilesSizeInBytes))
                                        End If
                                        EventDo()
                                    Loop
                                    ofs.Flush()
                                    ofs.Close()
                                    ofs.Dispose()
                                    ' The timestamp is set after the stream is closed, and
                                    ' BufferSize is restored because the per-entry cap above may
                                    ' have lowered it.
                                    File.SetLastWriteTime(newPath, theEntry.DateTime)
                                    BufferSize = OPT.BufferSize
                                    ' When the written length differs from the size recorded in
                                    ' the entry, for example after an abort partway through a
                                    ' file, a row is added to the action log through
                                    ' FeedLogActionMessage.
                                    If My.Computer.FileSystem.GetFileInfo(newPath).Length <> theEntry.Size Then
                                        FeedLogActionMessage(theEntry.Name, newPath)
                                    End If
                                End If
                                If ScanResponse = ScanFilesResponse.Aborted Or NewName > "" Then
                                    Exit For
                                End If
                            End If
                            Exit For
                        End If
                    Next
                    If ScanResponse = ScanFilesResponse.Aborted Then Exit While
                    theEntry = s.GetNextEntry
                End While
            End Using
        Catch zEx As ICSharpCode.SharpZipLib.Zip.ZipException When zEx.Message = "Invalid password"
            Failed = True
            RaiseMyEvent(ValraBex.Helper.Messkeys.MsgBox, ValraBex.Helper.ConnectionTypes.ErrorMessage, 121, zEx.Message)
        Catch ex As Exception
            Failed = True
            RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.ErrorMessage, 172, ex.Message)
        Finally
            RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.MyEvents, , , , , , , "closeprogress")
            If Not Failed Then
                RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.LogStatus, 84, ZipFilePath, , " - Extracted " & FileCountExtract & " of " & FileCount)
            End If
        End Try
        Return Not Failed
    End Function
    ''' <summary>
    ''' Adds one row to the shared action log table describing an extracted file whose size did not
    ''' match. The row holds the file's icon as bytes, the source entry name, the target path and
    ''' its file name.
    ''' </summary>
    Private Sub FeedLogActionMessage(ByVal FileToExtract As String, ByVal FileExtracted As String)
        ' On Error Resume Next lets every remaining step run even if the icon lookup or conversion
        ' fails. The row is then still added, possibly without an icon.
        On Error Resume Next
        Dim RowLog As HelperTables.ActionStatusRow
        RowLog = Files.Action.ActionLogTable.NewActionStatusRow
        With RowLog
            Dim MyImageIco As System.Drawing.Bitmap = SystemProcs.SystemImageListManager.GetDefaultImageFromFileAttr(FileExtracted, True)
            .Icon = Picture.ImageConvert.BmpToBytes(MyImageIco)
            ' The bitmap is disposed once it has been turned into bytes, so the row keeps only the
            ' byte array.
            MyImageIco.Dispose()
            .TargetFile = FileExtracted
            .SourceFile = FileToExtract
            .FileName = IO.Path.GetFileName(FileExtracted)
            .Status = SI(ValraBex.Helper.Messkeys.Progress, 204)
        End With
        Files.Action.ActionLogTable.Rows.Add(RowLog)
    End Sub
    ''' <summary>
    ''' Adds files from disk, named by the path strings in cFilesCol, to an existing zip. Each file
    ''' is committed separately, so every file added before a failure or abort stays in the archive.
    ''' </summary>
    Public Function AddSingleFilesToZipArchive(ByVal OutputZipFilePath As String, _
                           ByVal HasloDest As String, _
                           ByVal BasePath As String, _
                            ByVal DestBasepath As String, _
                            Optional ByVal NewName As String = "") As Boolean
        Dim Failed As Boolean
        LoadArchOpt()
        Dim FileCount As Integer = 0
        Dim FileCountAdd As Integer = 0
        ' The ZipFile constructor opens and reads OutputZipFilePath, so the file must already
        ' exist as a zip archive. It runs before the Try, so a failure here reaches the caller.
        Dim outZipFile As New ICSharpCode.SharpZipLib.Zip.ZipFile(OutputZipFilePath)
        MyMessSetup.Response = MessageResponsesEnum.NoResponse
        Try
            outZipFile.BufferSize = OPT.BufferSize
            ' IsStreamOwner makes Close in the Finally also close the underlying file.
            outZipFile.IsStreamOwner = True
            For idx As Integer = 1 To cFilesCol.Count
                Dim filePath As String = cFilesCol(idx)
                ' OneFileInfo fills Files.Info.FII, which the directory tests below read, so it
                ' must run before them. Items for which it returns False are skipped without being
                ' counted.
                If Files.Info.OneFileInfo(filePath, -1) Then
                    Dim newPath As String = filePath
                    Dim fileName As String = IO.Path.GetFileName(filePath)
                    If NewName > "" Then
                        ' The archive name is built from the disk path. For example,
                        ' "C:\src\report.txt" with NewName "final.txt", BasePath "C:\src" and
                        ' DestBasepath "\docs" becomes "final.txt", then "docs\final.txt", and
                        ' after TransformFile "docs/final.txt". String.Replace substitutes every
                        ' occurrence of the file name in the path, not only the last one.
                        newPath = newPath.Replace(fileName, NewName)
                    End If
                    RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.TaskStatus, 82, fileName)
                    RaiseMyEvent(ValraBex.Helper.Messkeys.MsgBox, ValraBex.Helper.ConnectionTypes.HiProgress)
                    If newPath.StartsWith(BasePath) Then
                        newPath = newPath.Remove(0, BasePath.Length)
                    End If
                    If newPath.StartsWith("\") Then
                        newPath = newPath.Remove(0, 1)
                    End If
                    If DestBasepath > "" Then
                        If DestBasepath.StartsWith("\") Then DestBasepath = DestBasepath.Remove(0, 1)
                        ' The leading backslash is removed from DestBasepath itself, so the
                        ' trimmed value is reused for every later item.
                        newPath = DestBasepath & "\" & newPath
                    End If
                    outZipFile.Password = HasloDest
                    FileCount += 1
                    Dim proceed As Boolean = True
                    If Not Files.Info.FII.ISDirectory Then
                        newPath = outZipFile.NameTransform.TransformFile(newPath)
                        ' FindEntry ignores case here. For a duplicate, the stored response
                        ' decides: Yes and No are reset to NoResponse so the next duplicate
                        ' prompts again, YesToAll and NoToAll stay in force, and Cancel ends the
                        ' method with False.
                        If outZipFile.FindEntry(newPath, True) > -1 Then
                            Select Case MyMessSetup.Response
                                Case MessageResponsesEnum.NoResponse
                                    MyMes(ValraBex.Helper.Messkeys.MsgBox, 55, newPath, 54, 3)
                                    Select Case MyMessSetup.Response
                                        Case MessageResponsesEnum.YesToAll
                                            proceed = True
                                        Case MessageResponsesEnum.Yes
                                            MyMessSetup.Response = MessageResponsesEnum.NoResponse
                                            proceed = True
                                        Case MessageResponsesEnum.No
                                            MyMessSetup.Response = MessageResponsesEnum.NoResponse
                                            proceed = False
                                        Case MessageResponsesEnum.NoToAll
                                            proceed = False
                                        Case MessageResponsesEnum.Cancel
                                            Failed = True
                                            Exit Try
                                    End Select
                                Case MessageResponsesEnum.Yes, MessageResponsesEnum.YesToAll
                                    proceed = True
                                Case MessageResponsesEnum.No, MessageResponsesEnum.NoToAll
                                    proceed = False
                                ' Any other stored response leaves proceed True, so the duplicate
                                ' entry is replaced.
                                Case Else
                            End Select
                        End If
                        If proceed Then
                            If fileName <> String.Empty Then
                                ' Each file is read whole into memory and added inside its own
                                ' BeginUpdate and CommitUpdate pair. The archive is rewritten once
                                ' per file rather than once per call.
                                outZipFile.BeginUpdate()
                                Dim fs As New IO.FileStream(filePath, FileMode.Open, FileAccess.Read)
                                ' The array is sized from the file length. For a 0-byte file,
                                ' CInt(-1) gives an upper bound of -1, which is an empty array,
                                ' and the entry is added with no data.
                                Dim SourceFileBytes(CInt(fs.Length - 1)) As Byte
                                Dim i_a As Integer = fs.Read(SourceFileBytes, 0, SourceFileBytes.Length)
                                fs.Close()
                                fs.Dispose()
                                ' MemoryDataSource hands the bytes to ZipFile, which reads them
                                ' through GetSource when the update is committed.
                                Dim m As New Executors.MemoryDataSource(SourceFileBytes)
                                m.GetSource()
                                outZipFile.Add(m, newPath)
                                FileCountAdd += 1
                                m = Nothing
                                RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.TaskStatus, 7, IO.Path.GetFileName(filePath))
                                RaiseMyEvent(ValraBex.Helper.Messkeys.MsgBox, ValraBex.Helper.ConnectionTypes.HiProgress)
                                outZipFile.CommitUpdate()
                            End If
                        End If
                    End If
                    ' A directory entry is added only when no entry with the same name exists.
                    ' Unlike the duplicate check for files, this lookup is case-sensitive.
                    If Files.Info.FII.ISDirectory Then
                        newPath = outZipFile.NameTransform.TransformDirectory(newPath)
                        If outZipFile.FindEntry(newPath, False) = -1 Then
                            outZipFile.BeginUpdate()
                            outZipFile.AddDirectory(newPath)
                            RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.TaskStatus, 7, fileName)
                            RaiseMyEvent(ValraBex.Helper.Messkeys.MsgBox, ValraBex.Helper.ConnectionTypes.HiProgress)
                            FileCountAdd += 1
                            outZipFile.CommitUpdate()
                        End If
                    End If
                    ' An abort discards any pending update and leaves the Try. Failed stays False,
                    ' so the method returns True and logs the counts reached so far.
                    If ScanResponse = ScanFilesResponse.Aborted Then
                        outZipFile.AbortUpdate()
                        Exit Try
                    End If
                End If
            Next
        Catch ex As Exception
            Failed = True
            RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.ErrorMessage, 171, ex.Message)
        Finally
            If Not Failed Then
                RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.LogStatus, 84, OutputZipFilePath, , " - Added " & FileCountAdd & " of " & FileCount)
            End If
            outZipFile.Close()
        End Try
        Return Not Failed
    End Function
    ''' <summary>
    ''' Copies selected entries from one zip into another existing zip, decompressing each entry
    ''' with HasloSrc and recompressing it under HasloDest. An item ending in "/" selects a whole
    ''' folder, and any other item must equal an entry name.
    ''' </summary>
    Public Function UnzipSingleFilesToArchive( _
                                  ByVal SourceZipFilePath As String, _
                                  ByVal OutputZipFilePath As String, _
                                  ByVal HasloSrc As String, _
                                  ByVal HasloDest As String, _
                                  ByVal BasePath As String, _
                                  ByVal DestBasePath As String, _
                                  Optional ByVal NewName As String = "") As Boolean
        Dim Failed As Boolean
        LoadArchOpt()
        Dim FileCount As Integer = 0
        Dim FileCountAdd As Integer = 0
        ' As in AddSingleFilesToZipArchive, the output archive must already exist, and it is
        ' opened before the Try.
        Dim outZipFile As New ICSharpCode.SharpZipLib.Zip.ZipFile(OutputZipFilePath)
        MyMessSetup.Response = MessageResponsesEnum.NoResponse
        Try
            outZipFile.IsStreamOwner = True
            Using s As New ICSharpCode.SharpZipLib.Zip.ZipInputStream(File.OpenRead(SourceZipFilePath))
                s.Password = HasloSrc
                RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.TaskStatus, 93, , , SourceZipFilePath)
                Dim theEntry As ICSharpCode.SharpZipLib.Zip.ZipEntry = s.GetNextEntry
                Dim proceed As Boolean
                While Not IsNothing(theEntry)
                    For xidx As Integer = 1 To cFilesCol.Count
                        EventDo()
                        proceed = False
                        Dim filePath As String = cFilesCol(xidx)
                        ' Folder items match by case-insensitive substring after both sides switch
                        ' to backslashes. "docs/" matches "docs/a.txt" and "docs/sub/b.txt", and
                        ' also "old/docs/c.txt", since the folder path can appear anywhere in the
                        ' name.
                        If filePath.EndsWith("/") Then
                            Dim entryPath As String = Replace(theEntry.Name, "/", "\")
                            Dim folderPath As String = Replace(filePath, "/", "\")
                            If InStr(entryPath, folderPath) > 0 Then
                                proceed = True
                            End If
                        ElseIf filePath = theEntry.Name Then
                            proceed = True
                        End If
                        If proceed Then
                            If theEntry.IsCrypted Then
                                s.Password = HasloSrc
                            End If
                            Dim newPath As String = ""
                            Dim directoryName As String = IO.Path.GetDirectoryName(theEntry.Name)
                            Dim fileName As String = IO.Path.GetFileName(theEntry.Name)
                            If NewName > "" And theEntry.IsFile Then fileName = NewName
                            RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.TaskStatus, 93, fileName)
                            EventDo()
                            ' The target name keeps the entry's folder part, loses BasePath and
                            ' any leading backslash, and gains DestBasePath. For example,
                            ' "proj/src/a.vb" with BasePath "proj" and DestBasePath "\lib" becomes
                            ' "lib\src\a.vb", and TransformFile later makes it "lib/src/a.vb".
                            If directoryName.Length > 0 Then
                                newPath = IO.Path.Combine(directoryName, fileName)
                            Else
                                newPath = fileName
                            End If
                            If newPath.StartsWith("\") Then
                                newPath = newPath.Remove(0, 1)
                            End If
                            If newPath.StartsWith(BasePath) Then
                                newPath = newPath.Remove(0, BasePath.Length)
                            End If
                            If newPath.StartsWith("\") Then
                                newPath = newPath.Remove(0, 1)
                            End If
                            If DestBasePath > "" Then
                                ' DestBasePath is trimmed in place, so its leading backslash is
                                ' removed once and the trimmed form is used for all later entries.
                                If DestBasePath.StartsWith("\") Then DestBasePath = DestBasePath.Remove(0, 1)
                                newPath = DestBasePath & "\" & newPath
                            End If
                            ' The output password is set only when HasloDest is non-empty.
                            ' Otherwise the output ZipFile keeps whatever password it had.
                            If HasloDest > "" Then
                                outZipFile.Password = HasloDest
                            End If
                            If theEntry.IsFile Then
                                newPath = outZipFile.NameTransform.TransformFile(newPath)
                                FileCount += 1
                                ' Duplicates are handled with the same response rules as in
                                ' AddSingleFilesToZipArchive. A Cancel answer ends the copy with
                                ' False, but entries already committed stay in the output.
                                If outZipFile.FindEntry(newPath, True) > -1 Then
                                    Select Case MyMessSetup.Response
                                        Case MessageResponsesEnum.NoResponse
                                            MyMes(ValraBex.Helper.Messkeys.MsgBox, 55, newPath, 54, 2)
                                            Select Case MyMessSetup.Response
                                                Case MessageResponsesEnum.YesToAll
                                                    proceed = True
                                                Case MessageResponsesEnum.Yes
                                                    MyMessSetup.Response = MessageResponsesEnum.NoResponse
                                                    proceed = True
                                                Case MessageResponsesEnum.No
                                                    MyMessSetup.Response = MessageResponsesEnum.NoResponse
                                                    proceed = False
                                                Case MessageResponsesEnum.NoToAll
                                                    proceed = False
                                                Case MessageResponsesEnum.Cancel
                                                    Failed = True
                                                    Exit Try
                                            End Select
                                        Case MessageResponsesEnum.Yes, MessageResponsesEnum.YesToAll
                                            proceed = True
                                        Case MessageResponsesEnum.No, MessageResponsesEnum.NoToAll
                                            proceed = False
                                        Case Else
                                    End Select
                                End If
                                If proceed Then
                                    If fileName <> String.Empty Then
                                        outZipFile.BeginUpdate()
                                        ' The entry is buffered whole.
                                        Dim ms As New MemoryStream
                                        ' CopyTo on the ZipInputStream stops at the end of the
                                        ' current entry. The bytes collected are therefore this
                                        ' entry's decompressed data only.
                                        s.CopyTo(ms)
                                        Dim SourceFileBytes() As Byte = ms.ToArray
                                        Dim m As New Executors.MemoryDataSource(SourceFileBytes)
                                        m.GetSource()
                                        outZipFile.Add(m, newPath)
                                        FileCountAdd += 1
                                        m = Nothing
                                        RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.TaskStatus, 7, theEntry.Name)
                                        outZipFile.CommitUpdate()
                                    End If
                                End If
                            End If
                            If theEntry.IsDirectory Then
                                newPath = outZipFile.NameTransform.TransformDirectory(newPath)
                                ' Directory entries are created only when absent; this lookup
                                ' ignores case.
                                If outZipFile.FindEntry(newPath, True) = -1 Then
                                    outZipFile.BeginUpdate()
                                    outZipFile.AddDirectory(newPath)
                                    outZipFile.CommitUpdate()
                                End If
                            End If
                            ' Only the first matching item is used for an entry, so an entry
                            ' selected by two items is copied once.
                            Exit For
                        End If
                    Next
                    EventDo()
                    If ScanResponse = ScanFilesResponse.Aborted Then
                        Exit While
                    End If
                    theEntry = s.GetNextEntry
                End While
            End Using
        Catch zEx As ICSharpCode.SharpZipLib.Zip.ZipException When zEx.Message = "Invalid password"
            Failed = True
            RaiseMyEvent(ValraBex.Helper.Messkeys.MsgBox, ValraBex.Helper.ConnectionTypes.ErrorMessage, 121, zEx.Message)
        Catch ex As Exception
            Failed = True
            RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.ErrorMessage, 172, ex.Message)
        Finally
            If Not Failed Then
                ' The log counts compare entries added with matched file entries.
                RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.LogStatus, 84, SourceZipFilePath, , " - Extracted " & FileCountAdd & " of " & FileCount)
            End If
            outZipFile.Close()
        End Try
        Return Not Failed
    End Function
    ''' <summary>
    ''' Removes from a zip every entry whose name equals one of the strings in cFilesCol, and
    ''' records the archive's entry count before and after. Items ending in "/" are skipped, so
    ''' folders are not deleted.
    ''' </summary>
    Public Function DeleteSingleFilesFromZipArchive( _
                                                    ByVal ZipFilePath As String, _
                      ByVal BasePath As String) As ValraBex.Helper.ActionResults
        Dim FilesCount As Integer = 0
        Dim FilesCountDeleted As Integer = 0
        Dim outZipFile As New ICSharpCode.SharpZipLib.Zip.ZipFile(ZipFilePath)
        DeleteSingleFilesFromZipArchive.InitCount = CInt(outZipFile.Count)
        BasePath = BasePath.Replace("\", "/")
        Try
            outZipFile.IsStreamOwner = True
            For idx As Integer = 1 To cFilesCol.Count
                Dim filePath As String = cFilesCol(idx)
                If filePath.EndsWith("/") Then
                Else
                    Dim fileName As String = IO.Path.GetFileName(filePath)
                    RaiseMyEvent(ValraBex.Helper.Messkeys.MsgBox, ValraBex.Helper.ConnectionTypes.TaskStatus, 25, fileName)
                    RaiseMyEvent(ValraBex.Helper.Messkeys.MsgBox, ValraBex.Helper.ConnectionTypes.HiProgress)
                    ' GetEntry looks up the exact entry name. Missing names are skipped without
                    ' counting, so FilesCount and FilesCountDeleted both count only deleted
                    ' entries.
                    Dim entry As ICSharpCode.SharpZipLib.Zip.ZipEntry = outZipFile.GetEntry(filePath)
                    If entry IsNot Nothing Then
                        outZipFile.BeginUpdate()
                        outZipFile.Delete(entry)
                        FilesCount += 1
                        FilesCountDeleted += 1
                        RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.TaskStatus, 7, fileName)
                        RaiseMyEvent(ValraBex.Helper.Messkeys.MsgBox, ValraBex.Helper.ConnectionTypes.HiProgress)
                        outZipFile.CommitUpdate()
                    End If
                End If
                ' An abort discards any pending update and ends the loop. Earlier deletions have
                ' already been committed and remain.
                If ScanResponse = ScanFilesResponse.Aborted Then
                    outZipFile.AbortUpdate()
                    Exit For
                End If
            Next
        Catch ex As Exception
            ' Within this method Succes holds the failure flag: the Catch sets it True and the
            ' Finally logs only while it is False. The last line inverts it, so the caller
            ' receives True when no exception occurred.
            DeleteSingleFilesFromZipArchive.Succes = True
            RaiseMyEvent(ValraBex.Helper.Messkeys.MsgBox, ValraBex.Helper.ConnectionTypes.ErrorMessage, 26, ex.Message)
        Finally
            If Not DeleteSingleFilesFromZipArchive.Succes Then
                RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.LogStatus, 84, ZipFilePath, , " - Deleted " & FilesCountDeleted & " of " & FilesCount)
            End If
            ' OutCount is read before Close, while the ZipFile still reflects the committed
            ' deletions.
            DeleteSingleFilesFromZipArchive.OutCount = CInt(outZipFile.Count)
            outZipFile.Close()
        End Try
        DeleteSingleFilesFromZipArchive.Succes = Not DeleteSingleFilesFromZipArchive.Succes
    End Function
    ''' <summary>
    ''' Adds one empty directory entry to an existing zip. For example, BasePath "docs" and NewName
    ''' "new" give "docs/" &amp; "new", which TransformDirectory turns into "docs/new/".
    ''' </summary>
    Public Function CreateFolderZipArchive( _
                                   ByVal OutputZipFilePath As String, _
                                   ByVal HasloDest As String, _
                                   ByVal BasePath As String, _
                                   ByVal NewName As String) As Boolean
        Dim Failed As Boolean
        LoadArchOpt()
        Dim FileCount As Integer = 0
        Dim FileCountAdd As Integer = 0
        Dim outZipFile As New ICSharpCode.SharpZipLib.Zip.ZipFile(OutputZipFilePath)
        Try
            outZipFile.BufferSize = OPT.BufferSize
            outZipFile.IsStreamOwner = True
            Dim newPath As String = BasePath
            If Not newPath.EndsWith("/") Then
                newPath = newPath & "/"
            End If
            newPath = outZipFile.NameTransform.TransformDirectory(newPath & NewName)
            ' If the folder already exists, a message is shown and the Try is left with Failed
            ' still False. The method then logs the folder name and returns True without adding
            ' anything.
            If outZipFile.FindEntry(newPath, True) > -1 Then
                SoftFunctions.Message(ValraBex.Helper.Messkeys.Progress, 98, 0, 0, MsgBoxStyle.Exclamation)
                Exit Try
            Else
                outZipFile.BeginUpdate()
                outZipFile.AddDirectory(newPath)
                RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.TaskStatus, 7, NewName)
                RaiseMyEvent(ValraBex.Helper.Messkeys.MsgBox, ValraBex.Helper.ConnectionTypes.HiProgress)
                FileCountAdd += 1
                outZipFile.CommitUpdate()
            End If
        Catch ex As Exception
            Failed = True
            RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.ErrorMessage, 171, ex.Message)
        Finally
            If Not Failed Then
                RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.LogStatus, 71, NewName)
            End If
            outZipFile.Close()
        End Try
        Return Not Failed
    End Function
    ''' <summary>
    ''' Callback for TestArchive. It reports the start and the intermediate status messages as task
    ''' status and logs the tested file name with its error count on completion. On Error Resume
    ''' Next keeps a failed report from interrupting the test.
    ''' </summary>
    Private Sub ZipTestResults(ByVal status As ICSharpCode.SharpZipLib.Zip.TestStatus, ByVal statusMessage As String)
        On Error Resume Next
        Select Case status.Operation
            Case ICSharpCode.SharpZipLib.Zip.TestOperation.Initialising
                RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.TaskStatus, 191, statusMessage)
            Case ICSharpCode.SharpZipLib.Zip.TestOperation.Complete
                RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.LogAction, status.File.Name, "Errors: " & status.ErrorCount)
            Case Else
                If statusMessage IsNot Nothing Then
                    RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.TaskStatus, 191, statusMessage)
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Verifies an existing zip with SharpZipLib's test routine and returns True only when the test
    ''' reports no errors and throws nothing. FileCount and FileCountAdd take no part in the result.
    ''' </summary>
    Public Function TestZipArchive(ByVal ZipFilePath As String) As Boolean
        Dim Failed As Boolean
        LoadArchOpt()
        Dim FileCount As Integer = 0
        Dim FileCountAdd As Integer = 0
        Dim outZipFile As New ICSharpCode.SharpZipLib.Zip.ZipFile(ZipFilePath)
        Try
            ' The data is tested as well as the headers, stopping at the first error.
            Failed = Not outZipFile.TestArchive(True, ICSharpCode.SharpZipLib.Zip.TestStrategy.FindFirstError, New ICSharpCode.SharpZipLib.Zip.ZipTestResultHandler(AddressOf ZipTestResults))
        Catch ex As Exception
            Failed = True
            RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.ErrorMessage, 172, ex.Message)
        Finally
            outZipFile.Close()
        End Try
        Return Not Failed
    End Function
#End Region
#Region "BZip"
    ''' <summary>
    ''' Decompresses a single bzip2 stream into DestinationFolder, naming the output after the
    ''' archive minus its last extension; for example, "D:\a\log.txt.bz2" becomes "E:\out\log.txt".
    ''' Under On Error Resume Next a failing step is skipped and the next line runs, so errors are
    ''' neither raised nor reported.
    ''' </summary>
    Public Sub Unbzip(ByVal BZipFilePath As String, ByVal DestinationFolder As String)
        On Error Resume Next
        LoadArchOpt()
        Dim ArchUnc As Boolean = False
        Dim DestFilePath As String = IO.Path.Combine(DestinationFolder, IO.Path.GetFileNameWithoutExtension(BZipFilePath))
        Dim OverwriteOption As MsgBoxResult
        ' The overwrite prompt works as in Unzip. Yes turns OverwiteDE on, No picks an incremented
        ' name, and Cancel logs the action and leaves before any file is touched.
        If Not OPT.OverwiteDE Then
            If My.Computer.FileSystem.FileExists(DestFilePath) Then
                OverwriteOption = SoftFunctions.Message(ValraBex.Helper.Messkeys.Progress, 157, DestFilePath, 99, MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel, SoftName)
                If OverwriteOption = MsgBoxResult.Yes Then
                    OPT.OverwiteDE = True
                End If
                If OverwriteOption = MsgBoxResult.No Then
                    DestFilePath = Files.MiscFileRoutines.IncFileName(DestFilePath)
                End If
                If OverwriteOption = MsgBoxResult.Cancel Then
                    RaiseMyEvent(ValraBex.Helper.Messkeys.MsgBox, ValraBex.Helper.ConnectionTypes.LogAction, 37)
                    ArchUnc = True
                    Exit Sub
                End If
            End If
        End If
        If My.Computer.FileSystem.FileExists(DestFilePath) Then
            My.Computer.FileSystem.DeleteFile(DestFilePath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin, FileIO.UICancelOption.ThrowException)
        End If
        RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.TaskStatus, 83, , , BZipFilePath)
        Dim fsIn As System.IO.FileStream = System.IO.File.OpenRead(BZipFilePath)
        Dim outStream As System.IO.FileStream = System.IO.File.Create(DestFilePath)
        ' Passing isStreamOwner True makes Decompress close both the input and output streams when
        ' it finishes.
        ICSharpCode.SharpZipLib.BZip2.BZip2.Decompress(fsIn, outStream, True)
        fsIn.Close()
        fsIn.Dispose()
        outStream.Flush()
        outStream.Close()
        outStream.Dispose()
        RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.LogStatus, 84, , , DestFilePath)
    End Sub
    ''' <summary>
    ''' Compresses only the first item of cFilesCol into TargetDestPath as one bzip2 stream;
    ''' BaseFolder is not used. An empty collection makes cFilesCol(1) throw, which ends in the
    ''' Catch with Succes False.
    ''' </summary>
    Public Function CreateBZipArchive(ByVal BaseFolder As String, ByVal TargetDestPath As String) As ValraBex.Helper.ActionResults
        CreateBZipArchive.Succes = True
        Try
            Dim xFiledata As ShellFileInfo = cFilesCol(1)
            Dim XFile As String = xFiledata.Path
            Dim level As Integer
            ' The block-size level comes from the registry and defaults to 5. SharpZipLib's BZip2
            ' uses levels 1 to 9.
            level = CInt(Reg.GetValue(True, "Archiver\BZIP2", "BZIP2Level", 5))
            Dim InStream As System.IO.FileStream = System.IO.File.OpenRead(XFile)
            Dim OutStream As System.IO.FileStream = System.IO.File.Create(TargetDestPath)
            ' With isStreamOwner True, Compress closes both streams itself. The explicit Close and
            ' Dispose calls that follow act on streams that are already closed.
            ICSharpCode.SharpZipLib.BZip2.BZip2.Compress(InStream, OutStream, True, level)
            InStream.Close()
            InStream.Dispose()
            OutStream.Close()
            OutStream.Dispose()
            RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.LogStatus, 92, , , TargetDestPath)
        Catch ex As Exception
            CreateBZipArchive.Succes = False
            RaiseMyEvent(ValraBex.Helper.Messkeys.MsgBox, ValraBex.Helper.ConnectionTypes.ErrorMessage, 121, ex.Message)
        Finally
            If CreateBZipArchive.Succes Then RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.LogStatus, 92, , , TargetDestPath)
        End Try
        ' ReturnString is set after the Try on every path, including failures, so callers receive
        ' the target path whether or not it was written.
        CreateBZipArchive.ReturnString = TargetDestPath
    End Function
#End Region
#Region "GZip"
    ''' <summary>
    ''' Decompresses a single gzip stream into DestinationFolder under the archive name minus its
    ''' last extension, with the same overwrite prompt as Unbzip. The copy runs through a 4096-byte
    ''' buffer, and errors are skipped by On Error Resume Next.
    ''' </summary>
    Public Sub UnGzip(ByVal ZipFilePath As String, ByVal DestinationFolder As String)
        On Error Resume Next
        LoadArchOpt()
        Dim ArchUnc As Boolean = False
        Dim DestFilePath As String = IO.Path.Combine(DestinationFolder, IO.Path.GetFileNameWithoutExtension(ZipFilePath))
        Dim OverwriteOption As MsgBoxResult
        If Not OPT.OverwiteDE Then
            If My.Computer.FileSystem.FileExists(DestFilePath) Then
                OverwriteOption = SoftFunctions.Message(ValraBex.Helper.Messkeys.Progress, 157, DestFilePath, 99, MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel, SoftName)
                If OverwriteOption = MsgBoxResult.Yes Then
                    OPT.OverwiteDE = True
                End If
                If OverwriteOption = MsgBoxResult.No Then
                    DestFilePath = Files.MiscFileRoutines.IncFileName(DestFilePath)
                End If
                If OverwriteOption = MsgBoxResult.Cancel Then
                    RaiseMyEvent(ValraBex.Helper.Messkeys.MsgBox, ValraBex.Helper.ConnectionTypes.LogAction, 37)
                    ArchUnc = True
                    Exit Sub
                End If
            End If
        End If
        If My.Computer.FileSystem.FileExists(DestFilePath) Then
            My.Computer.FileSystem.DeleteFile(DestFilePath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin, FileIO.UICancelOption.ThrowException)
        End If
        Dim buffer(4095) As Byte
        Using s As System.IO.Stream = New ICSharpCode.SharpZipLib.GZip.GZipInputStream(System.IO.File.OpenRead(ZipFilePath))
            Using fs As System.IO.FileStream = System.IO.File.Create(DestFilePath)
                ICSharpCode.SharpZipLib.Core.StreamUtils.Copy(s, fs, buffer)
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Compresses only the first item of cFilesCol into one gzip stream at TargetDestPath;
    ''' BaseFolder is not used.
    ''' </summary>
    Public Function CreateGZipArchive(ByVal BaseFolder As String, ByVal TargetDestPath As String) As ValraBex.Helper.ActionResults
        CreateGZipArchive.Succes = True
        Try
            Dim buffer(4095) As Byte
            Dim xFiledata As ShellFileInfo = cFilesCol(1)
            Dim XFile As String = xFiledata.Path
            ' The Using blocks are nested so that the source file closes first and the gzip stream
            ' is disposed last. That final disposal writes the gzip trailer and closes the target
            ' file.
            Using s As System.IO.Stream = New ICSharpCode.SharpZipLib.GZip.GZipOutputStream(System.IO.File.Create(TargetDestPath))
                Using fs As System.IO.FileStream = System.IO.File.OpenRead(XFile)
                    ICSharpCode.SharpZipLib.Core.StreamUtils.Copy(fs, s, buffer)
                End Using
            End Using
        Catch ex As Exception
            CreateGZipArchive.Succes = False
            RaiseMyEvent(ValraBex.Helper.Messkeys.MsgBox, ValraBex.Helper.ConnectionTypes.ErrorMessage, 121, ex.Message)
        Finally
            If CreateGZipArchive.Succes Then RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.LogStatus, 92, , , TargetDestPath)
        End Try
        CreateGZipArchive.ReturnString = TargetDestPath
    End Function
#End Region
#Region "Tar"
    ''' <summary>
    ''' Extracts every entry of a tar archive into DestinationFolder. The two passes, the folder
    ''' prompt, the path check, the overwrite prompts and the counts all work as in Unzip. Tar has
    ''' no passwords here, modification times come from ModTime, and -1 stands in for attributes in
    ''' the filter call.
    ''' </summary>
    Public Function UnTar(ByVal TarFilePath As String, ByVal DestinationFolder As String) As Boolean
        LoadArchOpt()
        Dim Failed As Boolean
        Dim fDir As String
        Dim BufferSize As Integer
        Dim FileCount As Integer
        Dim FileCountExtract As Integer
        Dim BytesDone As Long
        Dim FilesSizeInBytes As Long = 0
        Dim ArchUnc As Boolean
        'Get files size in tar before extract
        Archives.CurrentPassword = ""
        Try
            If OPT.CreateArchiveDir Then
                fDir = IO.Path.GetFileNameWithoutExtension(TarFilePath)
                DestinationFolder = IO.Path.Combine(DestinationFolder, IO.Path.GetFileNameWithoutExtension(TarFilePath))
                If My.Computer.FileSystem.DirectoryExists(DestinationFolder) Then
                    If SoftFunctions.Message(ValraBex.Helper.Messkeys.Progress, 98, DestinationFolder, 158, MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) = MsgBoxResult.No Then
                        RaiseMyEvent(ValraBex.Helper.Messkeys.MsgBox, ValraBex.Helper.ConnectionTypes.LogAction, 37)
                        Failed = True
                        Exit Try
                    End If
                End If
            End If
            ' The first pass only totals entry sizes for progress. As in Unzip, exceptions from
            ' this pass are caught and discarded.
            Using buff As New ICSharpCode.SharpZipLib.Tar.TarInputStream(File.OpenRead(TarFilePath))
                Dim theEntry1 As ICSharpCode.SharpZipLib.Tar.TarEntry
                While True
                    theEntry1 = buff.GetNextEntry
                    If IsNothing(theEntry1) Then
                        Exit While
                    End If
                    FilesSizeInBytes = FilesSizeInBytes + theEntry1.Size
                End While
                buff.Close()
            End Using
        Catch ex As Exception
        Finally
        End Try
        If Failed Then Return False
        'Filter files that need extraction 
        DestinationFolder = Folders.IfDirDontExistCreate(DestinationFolder)
        FileCount = 0
        FileCountExtract = 0
        BytesDone = 0
        Try
            Using s As New ICSharpCode.SharpZipLib.Tar.TarInputStream(File.OpenRead(TarFilePath))
                RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.TaskStatus, 83, , , TarFilePath)
                BufferSize = OPT.BufferSize
                ArchUnc = False
                If FilesSizeInBytes > BufferSize Then
                    RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.MyEvents, , , , , , , "openprogress")
                End If
                While True
                    Dim theEntry As ICSharpCode.SharpZipLib.Tar.TarEntry = s.GetNextEntry
                    If IsNothing(theEntry) Then
                        Exit While
                    End If
                    Dim directoryName As String = IO.Path.GetDirectoryName(theEntry.Name)
                    Dim fileName As String = IO.Path.GetFileName(theEntry.Name)
                    Dim newPath As String = ""
                    If directoryName.Length > 0 Then
                        newPath = IO.Path.Combine(IO.Path.Combine(DestinationFolder, directoryName), fileName)
                    Else
                        newPath = IO.Path.Combine(DestinationFolder, fileName)
                    End If
                    ' Entries resolving outside DestinationFolder are skipped and not counted.
                    If Not IsInsideFolder(DestinationFolder, newPath) Then
                        Continue While
                    End If
                    If Not theEntry.IsDirectory Then
                        ' Directory entries bypass the filter. Every other entry type is treated
                        ' as a file, counted in FileCount and passed to
                        ' FilterFilesForDeCompression.
                        ArchUnc = Archives.FilterFilesForDeCompression(theEntry.Name, newPath, theEntry.ModTime, -1, theEntry.Size, True)
                        FileCount += 1
                    Else
                        ArchUnc = True
                    End If
                    If ArchUnc Then
                        If directoryName.Length > 0 Then
                            Dim destDir As String = IO.Path.Combine(DestinationFolder, directoryName)
                            If Not Directory.Exists(destDir) Then
                                Directory.CreateDirectory(destDir)
                                If theEntry.IsDirectory Then
                                    System.IO.Directory.SetLastWriteTime(newPath, theEntry.ModTime)
                                End If
                            End If
                        End If
                        If Not theEntry.IsDirectory Then
                            RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.TaskStatus, 93, fileName)
                            EventDo()
                            FileCountExtract += 1
                            If fileName <> String.Empty Then
                                If Not OPT.OverwiteDE Then
                                    If My.Computer.FileSystem.FileExists(newPath) Then
                                        Dim OverwriteOption As MsgBoxResult = SoftFunctions.Message(ValraBex.Helper.Messkeys.Progress, 157, fileName, 99, MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel, SoftName)
                                        If OverwriteOption = MsgBoxResult.Yes Then
                                            OPT.OverwiteDE = True
                                        End If
                                        If OverwriteOption = MsgBoxResult.No Then
                                            newPath = Files.MiscFileRoutines.IncFileName(newPath)
                                        End If
                                        If OverwriteOption = MsgBoxResult.Cancel Then
                                            RaiseMyEvent(ValraBex.Helper.Messkeys.MsgBox, ValraBex.Helper.ConnectionTypes.LogAction, 37)
                                            Failed = True
                                            Exit Try
                                        End If
                                    End If
                                End If
                                If My.Computer.FileSystem.FileExists(newPath) Then
                                    My.Computer.FileSystem.DeleteFile(newPath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin, FileIO.UICancelOption.ThrowException)
                                End If
                                Using ofs As Stream = File.Create(newPath)
                                    ' The buffer is capped at the entry size, so a 0-byte entry
                                    ' gets an empty buffer, its first read returns 0 and an empty
                                    ' file is written.
                                    If BufferSize > theEntry.Size Then BufferSize = CInt(theEntry.Size)
                                    Dim proceed As Boolean = False
                                    Do
                                        If ScanResponse = ScanFilesResponse.Aborted Then Exit Do
                                        Dim Bfer(BufferSize - 1) As Byte
                                        ' TarInputStream.Read returns data of the current entry
                                        ' only and 0 at its end, so each loop writes exactly one
                                        ' entry.
                                        Dim i As Integer = s.Read(Bfer, 0, BufferSize)
                                        If i <= 0 Then
                                            Exit Do
                                        End If
                                        ofs.Write(Bfer, 0, i)
                                        If FilesSizeInBytes > BufferSize Then
                                            BytesDone += i
                                            RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.ProgressBar, PercentOf(BytesDone, FilesSizeInBytes))
                                        End If
                                        EventDo()
                                    Loop
                                End Using
                                ' The timestamp is set after the Using has closed the file, and
                                ' BufferSize is restored after the per-entry cap.
                                File.SetLastWriteTime(newPath, theEntry.ModTime)
                                BufferSize = OPT.BufferSize
                                If ScanResponse = ScanFilesResponse.Aborted Then Exit While
                            End If
                        End If
                    End If
                End While
            End Using
        Catch zEx As ICSharpCode.SharpZipLib.Tar.TarException When zEx.Message = "Invalid password"
            Failed = True
            RaiseMyEvent(ValraBex.Helper.Messkeys.MsgBox, ValraBex.Helper.ConnectionTypes.ErrorMessage, 121, zEx.Message)
        Catch ex As Exception
            Failed = True
            RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.ErrorMessage, 172, ex.Message)
        Finally
            If Not Failed Then
                RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.LogStatus, 84, TarFilePath, , " - Extracted " & FileCountExtract & " of " & FileCount)
            End If
        End Try
        Return Not Failed
    End Function
    ''' <summary>
    ''' Builds a tar archive from cFilesCol in the same order and with the same relative naming as
    ''' CreateZipArchive, with no compression or password. A zip name transform is used only to
    ''' produce forward-slash entry names.
    ''' </summary>
    Public Function CreateTarArchive(ByVal BaseFolder As String, ByVal TargetDestArchive As String) As ValraBex.Helper.ActionResults
        LoadArchOpt()
        ' The target is created before the Try, and IsStreamOwner lets Close in the Finally close
        ' the file too.
        Dim myTar As New ICSharpCode.SharpZipLib.Tar.TarOutputStream(File.Create(TargetDestArchive))
        CreateTarArchive.Succes = True
        Dim Scurrent As String
        Dim myArchive_FactoryEntry As ICSharpCode.SharpZipLib.Zip.ZipNameTransform
        Dim TotalDataToScan As Long
        Dim BytesDone As Long
        Dim BufferSize As Integer
        Try
            ScanResponse = ScanFilesResponse.Accepted
            TotalDataToScan = Files.Info.CollectionFileSizes_Shell(0)
            BytesDone = 0
            If TotalDataToScan > 1048576 Then
                RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.MyEvents, , , , , , , "openprogress")
            End If
            Scurrent = ""
            myArchive_FactoryEntry = New ICSharpCode.SharpZipLib.Zip.ZipNameTransform
            myTar.IsStreamOwner = True
            For Idx As Integer = 1 To cFilesCol.Count
                Dim FFile As ShellFileInfo = cFilesCol(Idx)
                Dim FFilex As String = FFile.Path
                RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.TaskStatus, 79, 82, 0, TargetDestArchive, IO.Path.GetFileName(FFilex))
                If FFile.IsFolder Then
                    Scurrent = FFilex
                    Scurrent = Scurrent.Replace(BaseFolder, "") & "\"
                    If Scurrent.StartsWith("\") Then
                        Scurrent = Scurrent.Remove(0, 1)
                    End If
                    Scurrent = myArchive_FactoryEntry.TransformDirectory(Scurrent)
                    ' CreateEntryFromFile fills the header from the folder on disk. The name, size
                    ' and time are then overwritten, so the entry is stored under its relative
                    ' name with the folder's last write time from Data2.
                    Dim tarEntry As ICSharpCode.SharpZipLib.Tar.TarEntry = ICSharpCode.SharpZipLib.Tar.TarEntry.CreateEntryFromFile(FFilex)
                    tarEntry.Name = Scurrent
                    tarEntry.Size = 0
                    tarEntry.ModTime = CType(FFile.Data2, DirectoryInfo).LastWriteTime
                    myTar.PutNextEntry(tarEntry)
                Else
                    If Archives.FilterFilesForCompression(FFilex, FFile) Then
                        Scurrent = FFilex
                        Scurrent = Scurrent.Replace(BaseFolder, "")
                        If Scurrent.StartsWith("\") Then
                            Scurrent = Scurrent.Remove(0, 1)
                        End If
                        Scurrent = myArchive_FactoryEntry.TransformFile(Scurrent)
                        ' The entry size must match the bytes written before CloseEntry, so it is
                        ' taken from the open file stream just before the data is copied.
                        Dim tarEntry As ICSharpCode.SharpZipLib.Tar.TarEntry = ICSharpCode.SharpZipLib.Tar.TarEntry.CreateEntryFromFile(FFilex)
                        Dim fs As IO.FileStream = IO.File.OpenRead(FFilex)
                        tarEntry.Name = Scurrent
                        tarEntry.Size = fs.Length
                        myTar.PutNextEntry(tarEntry)
                        BufferSize = OPT.BufferSize
                        ' The buffer is capped at the file length, as in CreateZipArchive.
                        If BufferSize > fs.Length Then BufferSize = CInt(fs.Length)
                        Do
                            If ScanResponse = ScanFilesResponse.Aborted Then Exit Do
                            Dim Bfer(BufferSize - 1) As Byte
                            Dim i As Integer = fs.Read(Bfer, 0, BufferSize)
                            If i <= 0 Then
                                Exit Do
                            End If
                            myTar.Write(Bfer, 0, i)
                            If TotalDataToScan > 1048576 Then
                                BytesDone += i
                                RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.ProgressBar, PercentOf(BytesDone, TotalDataToScan))
                            End If
                            EventDo()
                        Loop
                        myTar.Flush()
                        fs.Close()
                        fs.Dispose()
                        If ScanResponse = ScanFilesResponse.Aborted Then
                            Exit For
                        End If
                    End If
                End If
                ' CloseEntry runs after every item, folders included. It completes the current
                ' entry's data in the archive's fixed-size records before the next header is
                ' written.
                myTar.CloseEntry()
                EventDo()
            Next
        Catch Tex As ICSharpCode.SharpZipLib.Tar.TarException
            CreateTarArchive.Succes = False
            RaiseMyEvent(ValraBex.Helper.Messkeys.MsgBox, ValraBex.Helper.ConnectionTypes.ErrorMessage, 121, Tex.Message)
        Catch ex As Exception
            CreateTarArchive.Succes = False
            RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.ErrorMessage, 172, ex.Message)
        Finally
            ' Finish writes the end-of-archive marker before Close, and it runs on every path
            ' through the Try.
            myTar.Finish()
            myTar.Close()
            myTar.Dispose()
            If CreateTarArchive.Succes Then RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.LogStatus, 92, , , TargetDestArchive)
        End Try
        CreateTarArchive.ReturnString = TargetDestArchive
    End Function
    ''' <summary>
    ''' Extracts only tar entries whose full names equal a string in cFilesCol, keeping each entry's
    ''' folder part minus BasePath. Unlike UnzipSingleFiles it honours CreateArchiveDir, and
    ''' ForceOverwriteForViewer only skips the filter and overwrite checks without flattening paths.
    ''' </summary>
    Public Function UnTarSingleFiles( _
           ByVal TarFilePath As String, _
           ByVal DestinationFolder As String, _
           ByVal BasePath As String, _
           ByVal ForceOverwriteForViewer As Boolean, _
           Optional ByVal NewName As String = "") As Boolean
        Dim Failed As Boolean
        Dim BytesDone As Integer
        LoadArchOpt()
        Dim FileCount As Integer = 0
        Dim FileCountExtract As Integer = 0
        Dim FilesSizeInBytes As Long = 0
        Archives.CurrentPassword = ""
        Try
            If OPT.CreateArchiveDir Then
                DestinationFolder = IO.Path.Combine(DestinationFolder, IO.Path.GetFileNameWithoutExtension(TarFilePath))
                ' The existing-folder prompt is shown only while OverwiteDE is off. No logs the
                ' action and returns False before the archive is read.
                If My.Computer.FileSystem.DirectoryExists(DestinationFolder) And Not OPT.OverwiteDE Then
                    If SoftFunctions.Message(ValraBex.Helper.Messkeys.Progress, 98, DestinationFolder, 158, MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) = MsgBoxResult.No Then
                        RaiseMyEvent(ValraBex.Helper.Messkeys.MsgBox, ValraBex.Helper.ConnectionTypes.LogAction, 37)
                        Failed = True
                        Exit Try
                    End If
                End If
            End If
            Using SolidSearchFiles As New ICSharpCode.SharpZipLib.Tar.TarInputStream(IO.File.OpenRead(TarFilePath))
                Dim Solidm As ICSharpCode.SharpZipLib.Tar.TarEntry
                While True
                    Solidm = SolidSearchFiles.GetNextEntry
                    If IsNothing(Solidm) Then Exit While
                    If Not Solidm.IsDirectory Then
                        For Idx As Integer = 1 To cFilesCol.Count
                            ' The size total uses a case-insensitive substring test, so it can
                            ' include entries that the exact match below does not extract.
                            If InStr(Solidm.Name, cFilesCol(Idx)) > 0 Then
                                FilesSizeInBytes += Solidm.Size
                                Exit For
                            End If
                        Next
                    End If
                    EventDo()
                    If ScanResponse = ScanFilesResponse.Aborted Then
                        Failed = True
                        Exit While
                    End If
                End While
                SolidSearchFiles.Close()
            End Using
        Catch ex As Exception
            Failed = True
            RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.ErrorMessage, 172, ex.Message)
        Finally
        End Try
        If Failed Then Return False
        MyMessSetup.Response = MessageResponsesEnum.NoResponse
        Try
            Using s As New ICSharpCode.SharpZipLib.Tar.TarInputStream(File.OpenRead(TarFilePath))
                RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.TaskStatus, 93, , , TarFilePath)
                Dim theEntry As ICSharpCode.SharpZipLib.Tar.TarEntry = s.GetNextEntry
                While Not IsNothing(theEntry)
                    For xidx As Integer = 1 To cFilesCol.Count
                        EventDo()
                        Dim proceed As Boolean = False
                        Dim FileCollx As String = cFilesCol(xidx)
                        Dim newPath As String = ""
                        Dim directoryName As String = IO.Path.GetDirectoryName(theEntry.Name)
                        Dim fileName As String = IO.Path.GetFileName(theEntry.Name)
                        ' The match is whole-name equality, case-insensitive, and only
                        ' non-directory entries can match.
                        If FileCollx = theEntry.Name And Not theEntry.IsDirectory Then
                            proceed = True
                            FileCount += 1
                        End If
                        If proceed Then
                            If NewName > "" And Not theEntry.IsDirectory Then fileName = NewName
                            RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.TaskStatus, 93, fileName)
                            EventDo()
                            ' The path is built as in UnzipSingleFiles. For example, entry
                            ' "proj/src/a.vb" with BasePath "proj" and destination "E:\x" gives
                            ' "E:\x\src\a.vb".
                            If directoryName.Length > 0 Then
                                If directoryName.StartsWith(BasePath) Then
                                    directoryName = directoryName.Remove(0, BasePath.Length)
                                End If
                                If directoryName.StartsWith("\") Or directoryName.StartsWith("/") Then
                                    directoryName = directoryName.Remove(0, 1)
                                End If
                                newPath = IO.Path.Combine( _
                                IO.Path.Combine(DestinationFolder, directoryName), fileName)
                            Else
                                newPath = IO.Path.Combine(DestinationFolder, fileName)
                            End If
                            If fileName = String.Empty Then Exit For
                            If Not IsInsideFolder(DestinationFolder, newPath) Then Exit For
                            If proceed Then
                                If Not ForceOverwriteForViewer Then
                                    proceed = Archives.FilterFilesForDeCompression(theEntry.Name, newPath, theEntry.ModTime, -1, theEntry.Size, True)
                                    If proceed Then
                                        ' Proceed False from SeeIfTargetCanBeOverwritten means the
                                        ' user cancelled, which ends the whole extraction with
                                        ' False. Succes decides whether this one file is written,
                                        ' and newPath may come back renamed.
                                        Dim rest As ValraBex.Helper.ActionResults = SeeIfTargetCanBeOverwritten(newPath, False)
                                        If Not rest.Proceed Then
                                            Failed = True
                                            Exit While
                                        End If
                                        proceed = rest.Succes
                                    End If
                                End If
                                If proceed Then
                                    Dim destDir As String = IO.Path.GetDirectoryName(newPath)
                                    ' Folders are created only for paths longer than three
                                    ' characters, which leaves drive roots such as "C:\" alone.
                                    If destDir > "" And destDir.Length > 3 Then
                                        If Not Directory.Exists(destDir) Then Directory.CreateDirectory(destDir)
                                    End If
                                    Dim BufferSize As Integer = OPT.BufferSize
                                    If FilesSizeInBytes > 1048576 Then
                                        RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.MyEvents, , , , , , , "openprogress")
                                    End If
                                    Dim ofs As Stream = File.Create(newPath)
                                    ' The buffer is capped at the entry size for this file, and
                                    ' BufferSize is declared inside the block, so each file starts
                                    ' again from OPT.BufferSize.
                                    If BufferSize > theEntry.Size Then BufferSize = CInt(theEntry.Size)
                                    FileCountExtract += 1
                                    Do
                                        If ScanResponse = ScanFilesResponse.Aborted Then Exit Do
                                        Dim Bfer(BufferSize - 1) As Byte
                                        Dim i_f As Integer = s.Read(Bfer, 0, BufferSize)
                                        If i_f <= 0 Then
                                            Exit Do
                                        End If
                                        ofs.Write(Bfer, 0, i_f)
                                        If FilesSizeInBytes > 1048576 Then
                                            BytesDone += i_f
                                            RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.ProgressBar, PercentOf(BytesDone, FilesSizeInBytes))
                                        End If
                                        EventDo()
                                    Loop
                                    ofs.Flush()
                                    ofs.Close()
                                    ofs.Dispose()
                                    ' The timestamp is set after the stream is closed so the final
                                    ' write does not replace it.
                                    File.SetLastWriteTime(newPath, theEntry.ModTime)
                                    BufferSize = OPT.BufferSize
                                End If
                                If ScanResponse = ScanFilesResponse.Aborted Or NewName > "" Then
                                    Exit For
                                End If
                            End If
                            Exit For
                        End If
                    Next
                    If ScanResponse = ScanFilesResponse.Aborted Then
                        Exit While
                    End If
                    theEntry = s.GetNextEntry
                End While
            End Using
        Catch ex As Exception
            Failed = True
            RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.ErrorMessage, 172, ex.Message)
        Finally
            ' closeprogress is raised only under the same 1 MiB threshold that opened the window.
            If FilesSizeInBytes > 1048576 Then
                RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.MyEvents, , , , , , , "closeprogress")
            End If
            If Not Failed Then
                RaiseMyEvent(ValraBex.Helper.Messkeys.Progress, ValraBex.Helper.ConnectionTypes.LogStatus, 84, TarFilePath, , " - Extracted " & FileCountExtract & " of " & FileCount)
            End If
        End Try
        Return Not Failed
    End Function
#End Region
#Region "ssshelp"
    ''' <summary>
    ''' Check that a target path resolves to a location inside the given folder
    ''' </summary>
    Private Function IsInsideFolder(ByVal BaseFolder As String, ByVal TargetPath As String) As Boolean
        ' Both paths are made absolute before comparing, and an empty BaseFolder means the current
        ' directory. Base "C:\Out" becomes "C:\Out\". Target "C:\Out\a.txt" becomes
        ' "C:\Out\a.txt\" and passes, "C:\Outside\x" fails because of the trailing separator, and
        ' "C:\Out\..\x" resolves to "C:\x" and fails.
        Dim basePath As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(BaseFolder), ".", BaseFolder))
        If Not basePath.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then
            basePath &= IO.Path.DirectorySeparatorChar
        End If
        ' The separator appended to the target lets the base folder itself pass: "C:\Out" becomes
        ' "C:\Out\", which starts with the base. The comparison ignores case.
        Dim fullPath As String = IO.Path.GetFullPath(TargetPath) & IO.Path.DirectorySeparatorChar
        Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Check if target file exist. If yes ipnut dialog 
    ''' </summary>
    Private Function SeeIfTargetCanBeOverwritten(ByRef destpath As String, ByVal FileSInfoSupplied As Boolean) As ValraBex.Helper.ActionResults
        ' Checks an existing target before extraction. Proceed comes back False only when the user
        ' cancels, and Succes True means the caller may write to destpath, which may have been
        ' deleted or replaced by an incremented name through the ByRef parameter.
        On Error Resume Next
        SeeIfTargetCanBeOverwritten.Proceed = True
        If My.Computer.FileSystem.FileExists(destpath) Then
            Files.Info.OneFileInfo(destpath, -1)
            ' A prompt is needed when OverwiteDE is off, or in any case when the file is hidden,
            ' system or read-only. Such protected files use a different message number even when
            ' OverwiteDE is on.
            Dim suspect As Boolean = Not OPT.OverwiteDE
            Dim msgnum As Short = 86
            If CBool(Files.Info.FII.Attributes And FileAttributes.Hidden) Or CBool(Files.Info.FII.Attributes And FileAttributes.System) Or CBool(Files.Info.FII.Attributes And FileAttributes.ReadOnly) Then
                suspect = True
                msgnum = 17
            End If
            If suspect Then
                ' A stored YesToAll or NoToAll applies without asking, while single Yes and No
                ' answers are reset so the next conflict prompts again. Any other stored response
                ' leaves Succes unset, and the caller then skips the file.
                Select Case MyMessSetup.Response
                    Case MessageResponsesEnum.NoResponse
                        MyMes(ValraBex.Helper.Messkeys.x__Confirm, msgnum, destpath, 87, 3)
                        Select Case MyMessSetup.Response
                            Case MessageResponsesEnum.YesToAll
                                My.Computer.FileSystem.DeleteFile(destpath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin, FileIO.UICancelOption.ThrowException)
                                SeeIfTargetCanBeOverwritten.Succes = True
                                Exit Function
                            Case MessageResponsesEnum.Yes
                                My.Computer.FileSystem.DeleteFile(destpath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin, FileIO.UICancelOption.ThrowException)
                                MyMessSetup.Response = MessageResponsesEnum.NoResponse
                                SeeIfTargetCanBeOverwritten.Succes = True
                                Exit Function
                            Case MessageResponsesEnum.No
                                destpath = Files.MiscFileRoutines.IncFileName(destpath)
                                MyMessSetup.Response = MessageResponsesEnum.NoResponse
                                SeeIfTargetCanBeOverwritten.Succes = True
                                Exit Function
                            Case MessageResponsesEnum.NoToAll
                                destpath = Files.MiscFileRoutines.IncFileName(destpath)
                                SeeIfTargetCanBeOverwritten.Succes = True
                                Exit Function
                            Case MessageResponsesEnum.Cancel
                                RaiseMyEvent(ValraBex.Helper.Messkeys.MsgBox, ValraBex.Helper.ConnectionTypes.LogAction, 37)
                                SeeIfTargetCanBeOverwritten.Proceed = False
                                Exit Function
                        End Select
                    Case MessageResponsesEnum.Yes, MessageResponsesEnum.YesToAll
                        My.Computer.FileSystem.DeleteFile(destpath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin, FileIO.UICancelOption.ThrowException)
                        SeeIfTargetCanBeOverwritten.Succes = True
                    Case MessageResponsesEnum.No, MessageResponsesEnum.NoToAll
                        destpath = Files.MiscFileRoutines.IncFileName(destpath)
                        SeeIfTargetCanBeOverwritten.Succes = True
                        Exit Function
                    Case Else
                End Select
            Else : SeeIfTargetCanBeOverwritten.Succes = True
            End If
        Else : SeeIfTargetCanBeOverwritten.Succes = True
        End If
    End Function
#End Region

    ''' <summary>
    ''' Adapts a byte array to SharpZipLib's IStaticDataSource so ZipFile.Add can take in-memory
    ''' data. Each GetSource call returns a new MemoryStream positioned at 0 over the same array,
    ''' and the array is wrapped rather than copied. Any change to StreamData before CommitUpdate
    ''' therefore changes what is written.
    ''' </summary>
    Friend Class MemoryDataSource
        Implements ICSharpCode.SharpZipLib.Zip.IStaticDataSource
        Public StreamData As Byte()
        Public Function GetSource() As Stream Implements ICSharpCode.SharpZipLib.Zip.IStaticDataSource.GetSource
            Dim ms As New MemoryStream(StreamData)
            ms.Position = 0L
            Return ms
        End Function
        Public Sub New(ByVal Strdata As Byte())
            StreamData = Strdata
        End Sub
    End Class
End Class
End Namespace
