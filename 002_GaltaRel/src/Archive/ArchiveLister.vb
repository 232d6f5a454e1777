' Builds an in-memory listing of a ZIP or TAR archive as ListView items, then answers
' folder-by-folder queries against that listing. ListZipArchiveToLister or ListTarArchiveToLister
' must run first. They read every entry once and put file items in FilesList. They also put one
' made-up item per folder prefix in FoldersList, and each item's Tag holds a Helper.ShellFileInfo.
' ListZipPathsTree and ListZipPathsNodesTree then pick the direct children of one in-archive path,
' folders before files, as ListView items or TreeView nodes, while TraverseArchiveFolder copies
' every path below a folder into Helper.cFilesCol. Progress, questions and errors go out through
' Helper.RaiseMyEvent, and Option Compare Text makes the =, <> and > string tests
' case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports ValraBex.Mathematic
Imports GaltaRel.SystemCommons
Imports GaltaRel.SystemProcs.SystemImageListManager
Imports GaltaRel.Files.MiscFileRoutines
Imports ValraBex.Helper

Imports ICSharpCode

Namespace Archive
''' <summary>
''' Holds the listing of one archive at a time. Each successful lister call replaces FilesList and
''' FoldersList, and a listing cancelled after the stream opens clears them through CleanUp.
''' </summary>
Public Class ArchiveLister
    '''<summary> Name of Current Archive </summary>
    Public CurrentArchive, CurrentPassword As String
    ''' <summary>
    ''' Made-up folder items, one per distinct folder prefix found in entry paths. The Tag of each
    ''' is a ShellFileInfo whose Path has no leading slash and ends with a slash.
    ''' </summary>
    Private FoldersList() As ListViewItem
    ''' <summary>
    ''' File items only, one per non-folder entry, in archive order. After a successful listing the
    ''' array is trimmed to the exact count.
    ''' </summary>
    Private FilesList() As ListViewItem
    ''' <summary>
    ''' Result of ListZipPathsTree: the same ListViewItem objects held in FoldersList and FilesList,
    ''' folders first, or Nothing when no child matched.
    ''' </summary>
    Public FilesListCombined() As ListViewItem
    ''' <summary>
    ''' Result of ListZipPathsNodesTree: new TreeNodes built from the listed items, in the same
    ''' order and with the same Nothing-on-empty rule.
    ''' </summary>
    Public FilesListNodesCombined() As TreeNode
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Drops all four listing arrays. A cancelled listing calls this, so no partial arrays remain
    ''' from it.
    ''' </summary>
    Public Sub CleanUp()
        On Error Resume Next
        FilesListCombined = Nothing
        FilesList = Nothing
        FoldersList = Nothing
        FilesListNodesCombined = Nothing
    End Sub
    '''<summary>Prepares listing Archive subdirectory into internal files collection</summary>
    Public Sub TraverseArchiveFolder(ByVal InWithinArchivePath As String, ByVal ClearFiles As Boolean)
        ' Unlike the tree methods, this matches by prefix, so it collects every descendant at any
        ' depth, not just direct children. Example: with path "a", Helper.cFilesCol gets "a/",
        ' "a/b/", "a/b/c.txt" and "a/x.txt", because the folder's own path also starts with "a/".
        ' Any runtime error is skipped by On Error Resume Next.
        On Error Resume Next
        Dim k, j As Integer
        Dim sDInfo As Helper.ShellFileInfo
        Dim sInfo As String
        ' With ClearFiles False the matches are appended to what Helper.cFilesCol already holds,
        ' so calls for several folders build one combined collection.
        If ClearFiles = True Then Helper.cFilesCol.Clear()
        ' Empty input means the archive root. The next three steps turn forms such as "\a\b" or
        ' "/a/b/" into "a/b/", and turn the root into "/" because the leading slash is removed and
        ' then added back at the end.
        If InWithinArchivePath = "" Then InWithinArchivePath = "/"
        InWithinArchivePath = Replace(InWithinArchivePath, "\", "/")
        If InWithinArchivePath.StartsWith("/") = True Then InWithinArchivePath = InWithinArchivePath.Remove(0, 1)
        If InWithinArchivePath.EndsWith("/") = False Then InWithinArchivePath &= "/"
        For k = 0 To FoldersList.Length - 1
            sDInfo = CType(Me.FoldersList(k).Tag, Helper.ShellFileInfo)
            With sDInfo
                If .IsFolder = True Then
                    ' At the root every folder is taken, whatever its depth.
                    If InWithinArchivePath = "/" Then
                        Helper.cFilesCol.Add(sDInfo.Path)
                    Else
                        ' Backslashes are turned into slashes only for the prefix test. The
                        ' unchanged Path is what gets added.
                        sInfo = Replace(.Path, "\", "/")
                        If sInfo.StartsWith(InWithinArchivePath) = True Then
                            Helper.cFilesCol.Add(sDInfo.Path)
                        End If
                    End If
                End If
            End With
        Next
        ' Files follow folders in the collection, under the same root and prefix rules.
        For j = 0 To FilesList.Length - 1
            sDInfo = CType(Me.FilesList(j).Tag, Helper.ShellFileInfo)
            With sDInfo
                If .IsFolder = False Then
                    If InWithinArchivePath = "/" Then
                        Helper.cFilesCol.Add(sDInfo.Path)
                    Else
                        sInfo = Replace(.Path, "\", "/")
                        If sInfo.StartsWith(InWithinArchivePath) = True Then
                            Helper.cFilesCol.Add(sDInfo.Path)
                        End If
                    End If
                End If
            End With
        Next
    End Sub
    '''<summary>Lists archive folder content of specified path to Files collection. TREEVIEW</summary>
    Public Function ListZipPathsTree(ByVal InWithinArchivePath As String) As Boolean
        ' Keeps only direct children: it splits the rest of the path on "/" and requires exactly
        ' two parts. Under "a/", folder "a/b/" leaves "b/", which splits into "b" and an empty
        ' part and matches, while "a/b/c/" leaves three parts and is skipped. Returns True with
        ' items, False for an empty root, and True with FilesListCombined set to Nothing for an
        ' empty subfolder.
        On Error Resume Next
        Dim k, j, i As Integer
        Dim sDInfo As Helper.ShellFileInfo
        Dim ItmList As ListViewItem
        Dim FoundMatch As Boolean
        Dim TmpPath() As String
        Dim TmpCurrent, sInfo As String
        Dim IsCanceled As Boolean
        i = 0
        ' The result grows in steps of five, raising a Processing event each time. With 6 matches
        ' the array starts as 0..5; the sixth match makes i 6, so it grows to 0..10, and at the
        ' end it is trimmed back to 0..5.
        Dim ArraySizeMax As Integer = 5
        ReDim FilesListCombined(ArraySizeMax)
        ' Same normalization as TraverseArchiveFolder. An empty path still ends as "/" because the
        ' trailing slash is appended to it.
        InWithinArchivePath = Replace(InWithinArchivePath, "\", "/")
        If InWithinArchivePath.StartsWith("/") = True Then InWithinArchivePath = InWithinArchivePath.Remove(0, 1)
        If InWithinArchivePath.EndsWith("/") = False Then InWithinArchivePath &= "/"
        'FOLDERS FIRST
        For k = 0 To FoldersList.Length - 1
            sDInfo = CType(Me.FoldersList(k).Tag, Helper.ShellFileInfo)
            FoundMatch = False
            ' At the root the whole folder path is split, so only one-level paths like "a/" give
            ' two parts.
            If InWithinArchivePath = "/" Then
                'Path = "Folder/" without leading "/"
                TmpPath = Strings.Split(sDInfo.Path, "/")
                If TmpPath.Length = 2 Then FoundMatch = True
            Else
                ' StartsWith is the case-sensitive .NET comparison, not affected by Option Compare
                ' Text.
                If sDInfo.Path.StartsWith(InWithinArchivePath) = True Then
                    'Path = "Folder/" without leading "/"
                    sInfo = sDInfo.Path.Remove(0, InWithinArchivePath.Length)
                    TmpPath = Strings.Split(sInfo, "/")
                    If TmpPath.Length = 2 Then FoundMatch = True
                End If
            End If
            If FoundMatch = True Then
                ' The same ListViewItem object is stored here as a reference, not a copy, so a
                ' change to it shows in both arrays.
                FilesListCombined(i) = FoldersList(k)
                i += 1
                If i > ArraySizeMax Then
                    ArraySizeMax += 5
                    ReDim Preserve FilesListCombined(ArraySizeMax)
                    'ProcessingEvent
                    Helper.RaiseMyEvent(Messkeys.Processing, ConnectionTypes.None, 0, 0, 0, "", "", "", "", 0, 0)
                    'ProcessingEvent
                End If
            End If
        Next
        'FILES SECOND
        For j = 0 To FilesList.Length - 1
            sDInfo = CType(Me.FilesList(j).Tag, Helper.ShellFileInfo)
            FoundMatch = False
            If InWithinArchivePath = "/" Then
                'Path = "Folder/" without leading "/"
                TmpCurrent = sDInfo.Path + "/"
                TmpPath = Strings.Split(TmpCurrent, "/")
                If TmpPath.Length = 2 Then FoundMatch = True
            Else
                If sDInfo.Path.StartsWith(InWithinArchivePath) = True Then
                    'Path = "Folder/" without leading "/"
                    TmpCurrent = sDInfo.Path.Remove(0, InWithinArchivePath.Length) + "/"
                    TmpPath = Strings.Split(TmpCurrent, "/")
                    If TmpPath.Length = 2 Then FoundMatch = True
                End If
            End If
            If FoundMatch = True Then
                FilesListCombined(i) = FilesList(j)
                i += 1
                If i > ArraySizeMax Then
                    ArraySizeMax += 5
                    ReDim Preserve FilesListCombined(ArraySizeMax)
                    'ProcessingEvent
                    Helper.RaiseMyEvent(Messkeys.Processing, ConnectionTypes.None, 0, 0, 0, "", "", "", "", 0, 0)
                    'ProcessingEvent
                End If
            End If
        Next
        ' Return Nothing in a Boolean function yields False. The path always ends in "/" here, so
        ' only the root reaches False.
        If i = 0 Then
            FilesListCombined = Nothing
            If InWithinArchivePath > "" And InWithinArchivePath <> "/" Then IsCanceled = True Else Return Nothing
            Return IsCanceled
        Else
            ' Trims the unused slots so that Length equals the number of items.
            ReDim Preserve FilesListCombined(i - 1)
            Return True
        End If
    End Function
    '''<summary>Lists archive folder content of specified path to Files collection. TREEVIEW</summary>
    Public Function ListZipPathsNodesTree(ByVal InWithinArchivePath As String) As Boolean
        ' Same selection and return rules as ListZipPathsTree, but each match becomes a new
        ' TreeNode. The node carries the item's text, icon index and ShellFileInfo, so the
        ' TreeView holds different objects from the ListView.
        On Error Resume Next
        Dim k, j, i As Integer
        Dim sDInfo As Helper.ShellFileInfo
        Dim ItmList As TreeNode
        Dim FoundMatch As Boolean
        Dim TmpPath() As String
        Dim TmpCurrent, sInfo As String
        Dim DummyNode As TreeNode
        Dim IsCanceled As Boolean
        i = 0
        Dim ArraySizeMax As Integer = 5
        ReDim FilesListNodesCombined(ArraySizeMax)
        InWithinArchivePath = Replace(InWithinArchivePath, "\", "/")
        If InWithinArchivePath.StartsWith("/") = True Then InWithinArchivePath = InWithinArchivePath.Remove(0, 1)
        If InWithinArchivePath.EndsWith("/") = False Then InWithinArchivePath &= "/"
        'FOLDERS FIRST
        For k = 0 To FoldersList.Length - 1
            sDInfo = CType(Me.FoldersList(k).Tag, Helper.ShellFileInfo)
            FoundMatch = False
            If InWithinArchivePath = "/" Then
                'Path = "Folder/" without leading "/"
                TmpPath = Strings.Split(sDInfo.Path, "/")
                If TmpPath.Length = 2 Then FoundMatch = True
            Else
                If sDInfo.Path.StartsWith(InWithinArchivePath) = True Then
                    'Path = "Folder/" without leading "/"
                    sInfo = sDInfo.Path.Remove(0, InWithinArchivePath.Length)
                    TmpPath = Strings.Split(sInfo, "/")
                    If TmpPath.Length = 2 Then FoundMatch = True
                End If
            End If
            If FoundMatch = True Then
                ' Node Name is set to the display text so that nodes can be looked up by key among
                ' their siblings.
                ItmList = New TreeNode(FoldersList(k).Text, FoldersList(k).ImageIndex, FoldersList(k).ImageIndex)
                ItmList.Tag = sDInfo
                ItmList.Name = ItmList.Text
                ' The A or B tooltip prefix matches the last subitem of the folder and file list
                ' items.
                If sDInfo.IsFolder = True Then
                    ItmList.ToolTipText = "A" + ItmList.Text
                Else
                    ItmList.ToolTipText = "B" + ItmList.Text
                End If
                ' Colour order matters: hidden gives red, but the Compressed test comes last and
                ' wins with blue. Every file item from the listers carries Compressed, so even an
                ' Encrypted file shows blue, while made-up folders carry only Directory and keep
                ' the default colour.
                If sDInfo.IsHidden = True Then ItmList.ForeColor = Color.Red
                If sDInfo.SystemFile = True And sDInfo.IsHidden = True Then ItmList.ForeColor = Color.Red
                If sDInfo.Attribute And IO.FileAttributes.Compressed Then ItmList.ForeColor = Color.Blue
                FilesListNodesCombined(i) = ItmList
                i += 1
                ' Each folder node gets a placeholder child "[:]", so the TreeView draws it as
                ' expandable even though its contents are not added here. File nodes get none.
                DummyNode = New TreeNode("[:]", 0, 0)
                FilesListNodesCombined(i - 1).Nodes.Add(DummyNode)
                If i > ArraySizeMax Then
                    ArraySizeMax += 5
                    ReDim Preserve FilesListNodesCombined(ArraySizeMax)
                    'ProcessingEvent
                    Helper.RaiseMyEvent(Messkeys.Processing, ConnectionTypes.None, 0, 0, 0, "", "", "", "", 0, 0)
                    'ProcessingEvent
                End If
            End If
        Next
        'FILES SECOND
        For j = 0 To FilesList.Length - 1
            sDInfo = CType(Me.FilesList(j).Tag, Helper.ShellFileInfo)
            FoundMatch = False
            If InWithinArchivePath = "/" Then
                'Path = "Folder/" without leading "/"
                TmpCurrent = sDInfo.Path + "/"
                TmpPath = Strings.Split(TmpCurrent, "/")
                If TmpPath.Length = 2 Then FoundMatch = True
            Else
                If sDInfo.Path.StartsWith(InWithinArchivePath) = True Then
                    'Path = "Folder/" without leading "/"
                    TmpCurrent = sDInfo.Path.Remove(0, InWithinArchivePath.Length) + "/"
                    TmpPath = Strings.Split(TmpCurrent, "/")
                    If TmpPath.Length = 2 Then FoundMatch = True
                End If
            End If
            If FoundMatch = True Then
                ItmList = New TreeNode(FilesList(j).Text, FilesList(j).ImageIndex, FilesList(j).ImageIndex)
                ItmList.Tag = sDInfo
                ItmList.Name = ItmList.Text
                If sDInfo.IsFolder = True Then
                    ItmList.ToolTipText = "A" + ItmList.Text
                Else
                    ItmList.ToolTipText = "B" + ItmList.Text
                End If
                If sDInfo.IsHidden = True Then ItmList.ForeColor = Color.Red
                If sDInfo.SystemFile = True And sDInfo.IsHidden = True Then ItmList.ForeColor = Color.Red
                If sDInfo.Attribute And IO.FileAttributes.Compressed Then ItmList.ForeColor = Color.Blue
                FilesListNodesCombined(i) = ItmList
                i += 1
                If i > ArraySizeMax Then
                    ArraySizeMax += 5
                    ReDim Preserve FilesListNodesCombined(ArraySizeMax)
                    'ProcessingEvent
                    Helper.RaiseMyEvent(Messkeys.Processing, ConnectionTypes.None, 0, 0, 0, "", "", "", "", 0, 0)
                    'ProcessingEvent
                End If
            End If
        Next
        If i = 0 Then
            FilesListNodesCombined = Nothing
            If InWithinArchivePath > "" And InWithinArchivePath <> "/" Then IsCanceled = True Else Return Nothing
            Return IsCanceled
        Else
            ReDim Preserve FilesListNodesCombined(i - 1)
            Return True
        End If
    End Function
    '''<summary>Prepares listing Archive .ZIP into internal collection</summary>
    Public Function ListZipArchiveToLister(ByVal FileName As String, ByVal HasloReady As Boolean, ByVal GetThumbs As Boolean) As Boolean
        ' Reads the ZIP once with a forward-only ZipInputStream. Returns True when every entry was
        ' read or the scan was aborted. Returns False when a header was found, the password prompt
        ' was cancelled, or reading threw.
        Dim PasswordAsked As Boolean
        Dim i, j, k, n, folders_size, files_size, folders_count, files_count As Integer
        Dim fi As SHFILEINFO
        Dim ZipInput As ICSharpCode.SharpZipLib.Zip.ZipInputStream
        Dim sTypeName As String
        Dim isCanceled As Boolean
        Dim ex As Exception
        Dim LItem As Helper.ShellFileInfo
        Dim EntryItem As ListViewItem
        Dim Entry As ICSharpCode.SharpZipLib.Zip.ZipEntry
        Dim fattrs As SHFILEINFO
        Dim fullFolder As String
        Dim rc() As String
        Dim newFolder As String
        Dim hdri As Cryptography.CryptographyHelper.HeaderInfo
        Try
            ' A file for which CryptographyHelper.ReadHeader reports an existing header is refused
            ' before any zip parsing. Exceptions from this check are swallowed and listing goes
            ' on.
            hdri = Cryptography.CryptographyHelper.ReadHeader(FileName, System.Security.Cryptography.CryptoStreamMode.Read, False, False)
            If hdri.Existing = True Then
                'MessagePlugin
                Helper.RaiseMyEvent(Messkeys.QuestionMessage, ConnectionTypes.IncorrectEncryptionFile, 94, FileName, 95, "", "", "", "", "", 0)
                'MessagePlugin
                isCanceled = True
            End If
        Catch ex
        End Try
        ' Return Nothing gives False. Nothing has been opened or cleared yet, so the previous
        ' listing stays as it was.
        If isCanceled = True Then Return Nothing
        ' Reset so that an Aborted value left from an earlier scan does not stop this one. The
        ' loop checks it after each per-entry Processing event.
        Helper.ScanResponse = Helper.ScanFilesResponse.Accepted
        ' Opened outside the Try, so an error opening the file reaches the caller instead of the
        ' error event.
        ZipInput = New ICSharpCode.SharpZipLib.Zip.ZipInputStream(IO.File.OpenRead(FileName))
        fi = New SHFILEINFO
        ' Helper.cFoldersCol is shared scratch space: it is cleared here and again in Finally, and
        ' during the loop it only keys made-up folders by path.
        Helper.cFoldersCol.Clear()
        CurrentArchive = FileName
        k = 17409
        ' The shell type name and icon index read here are reused for every made-up folder item. k
        ' and i are flag values passed to SHGetFileInfo, and k is also used for entries without an
        ' extension.
        SHGetFileInfo(IO.Path.GetExtension(My.Application.Info.DirectoryPath & "\Lang"), 0, fi, cbFileInfo, k)
        sTypeName = fi.szTypeName
        j = fi.iIcon
        fi = New SHFILEINFO
        i = 17425
        Try
            'MessagePlugin00
            Helper.RaiseMyEvent(Messkeys.InformationSet, ConnectionTypes.ArchivePrepare, 93, FileName, 0, "", "", "", "", "", 0)
            'MessagePlugin00
            files_size = 5
            ' Both arrays start with six slots (0..5) and grow by five whenever the count passes
            ' the upper bound.
            ReDim FilesList(files_size)
            folders_size = 5
            ReDim FoldersList(folders_size)
            Do
                Entry = ZipInput.GetNextEntry()
                If IsNothing(Entry) = True Then Exit Do
                If Entry.IsCrypted = True Then
                    ' The first encrypted entry asks once for the password. PasswordAsked then marks
                    ' that it was given, and the stream keeps it for later entries.
                    If HasloReady = False Then
                        If PasswordAsked = False Then
                            'MessagePlugin
                            Helper.RaiseMyEvent(Messkeys.QuestionMessage, ConnectionTypes.PasswordEncryptionFile, 0, 0, 0, "", "", "", "passarch", FileName, 0)
                            'MessagePlugin
                            If Archives.CurrentPassword = "cancel" Then
                                ' Reached when the prompt left "cancel" in
                                ' Archives.CurrentPassword, compared without case. The stream is
                                ' closed, Finally runs CleanUp, and the method returns False.
                                ZipInput.Close()
                                'ProcessingEvent
                                Helper.RaiseMyEvent(Messkeys.Processing, ConnectionTypes.ArchiveCanceled, 37, FileName, 0, "", "", "", "", 0, 0)
                                'ProcessingEvent
                                isCanceled = True
                                Exit Do
                            Else
                                ' The accepted answer is kept in this lister's CurrentPassword, so
                                ' a later call with HasloReady True can reuse it.
                                ZipInput.Password = Archives.CurrentPassword
                                CurrentPassword = Archives.CurrentPassword
                                PasswordAsked = True
                            End If
                        End If
                    Else
                        ' When the caller says the password is ready, the stored CurrentPassword
                        ' is applied to each encrypted entry without a prompt.
                        ZipInput.Password = CurrentPassword
                    End If
                End If
                fattrs = New SHFILEINFO
                LItem = New Helper.ShellFileInfo
                LItem.Pidl = IntPtr.Zero
                LItem.Path = Entry.Name
                ' Entries whose names end in .zip, in any case, are listed as files even if the
                ' archive flags them as directories. Other entries take the directory flag from
                ' the archive.
                If LCase(LItem.Path).EndsWith(".zip") = True Then LItem.IsFolder = False Else LItem.IsFolder = Entry.IsDirectory
                LItem.IsArchiveFile = True
                ' Folders show their path without the trailing slash, through RemoveSlash. Files
                ' show only the last path segment.
                If LItem.IsFolder = True Then LItem.DisplayName = RemoveSlash(LItem.Path) Else LItem.DisplayName = IO.Path.GetFileName(LItem.Path)
                EntryItem = New ListViewItem(LItem.DisplayName)
                EntryItem.Name = EntryItem.Text
                ' Data1 holds the uncompressed size and Data2 the compressed size, and the list
                ' columns below follow the same order.
                LItem.Data2 = Entry.CompressedSize
                LItem.Data1 = Entry.Size
                ' Data3 packs the remaining entry details into one caret-separated record tagged
                ' ZIP. The fields are date, encrypted flag, AES key size, can-decompress flag,
                ' comment, index, method and CRC, in that order.
                LItem.Data3 = "ZIP^" + Entry.DateTime.ToString + "^" + Entry.IsCrypted.ToString + "^" + Entry.AESKeySize.ToString + "^" + Entry.CanDecompress.ToString + "^"
                LItem.Data3 += CStr(IIf(IsNothing(Entry.Comment) = False, Entry.Comment, "")) + "^" + Entry.ZipFileIndex.ToString + "^" + Entry.CompressionMethod.ToString + "^" + Entry.Crc.ToString
                ' Directory entries get no item of their own here. The prefix step below makes
                ' their folder item, since GetDirectoryName of "a/b/" gives "a\b", which yields
                ' the folders "a/" and "a/b/".
                If LItem.IsFolder = False Then
                    ' For files the Attribute is set, not combined: Compressed always, plus
                    ' Encrypted for encrypted entries, which are also drawn red.
                    LItem.Attribute = IO.FileAttributes.Compressed
                    If Entry.IsCrypted = True Then
                        LItem.Attribute = LItem.Attribute Or IO.FileAttributes.Encrypted
                        EntryItem.ForeColor = Color.Red
                    End If
                    ' Names with an extension get their shell icon and type name through flags i.
                    ' Names without one are looked up as *.* with flags k.
                    If IO.Path.HasExtension(LItem.Path) = True Then
                        SHGetFileInfo(IO.Path.GetExtension(LItem.Path), 0, fattrs, cbFileInfo, i)
                        EntryItem.ImageIndex = fattrs.iIcon
                        EntryItem.SubItems.Add(fattrs.szTypeName)
                    Else
                        SHGetFileInfo("*.*", 0, fattrs, cbFileInfo, k)
                        EntryItem.ImageIndex = fattrs.iIcon
                        EntryItem.SubItems.Add(fattrs.szTypeName)
                    End If
                    ' Subitems after the name are type name, size, compressed size, date,
                    ' encrypted flag, then "B" plus the name. Folder items use the same positions
                    ' ending with "A", so sorting on the last column puts folders before files.
                    EntryItem.SubItems.Add(CurrencyToString(False, Entry.Size, CurrencyMethoda.Auto, True)) 'Data1
                    EntryItem.SubItems.Add(CurrencyToString(False, Entry.CompressedSize, CurrencyMethoda.Auto, True)) 'Data2
                    EntryItem.SubItems.Add(Entry.DateTime.ToString)
                    EntryItem.SubItems.Add(Entry.IsCrypted)
                    EntryItem.SubItems.Add("B" & LItem.DisplayName)
                    ' Thumbnails are made only on request, with one GetThumbnail call per item.
                    If GetThumbs = True Then LItem.Thumb = GetThumbnail(LItem, 0)
                    EntryItem.Tag = LItem
                    ' Example: the sixth file lands in slot 5 and files_count becomes 6, which
                    ' passes files_size 5. The array then grows to 0..10 and a Processing event is
                    ' raised.
                    FilesList(files_count) = EntryItem
                    files_count += 1
                    If files_count > files_size Then
                        files_size += 5
                        ReDim Preserve FilesList(files_size)
                        'ProcessingEvent
                        Helper.RaiseMyEvent(Messkeys.Processing, ConnectionTypes.None, 0, 0, 0, "", "", "", "", 0, 0)
                        'ProcessingEvent
                    End If
                End If
                '/ .. FX
                If InStr(LItem.Path, "/") > 0 Then
                    ' Each entry with a slash in its path adds its ancestor folders. For
                    ' "a/b/c.txt", GetDirectoryName gives "a\b", backslashes become slashes, and
                    ' the loop builds "a/" then "a/b/", each passed through MakeMyFolderPath. A
                    ' root-level name has no slash and adds none.
                    fullFolder = IO.Path.GetDirectoryName(LItem.Path)
                    fullFolder = Replace(fullFolder, "\", "/")
                    rc = Split(fullFolder, "/")
                    fullFolder = ""
                    For n = 0 To UBound(rc)
                        fullFolder = fullFolder + rc(n) + "/"
                        newFolder = MakeMyFolderPath(fullFolder)
                        ' Keyed by folder path, so each folder is created once per listing however
                        ' many entries share it. The stored value is just the first entry that
                        ' needed it.
                        If Helper.cFoldersCol.Contains(newFolder) = False Then
                            Helper.cFoldersCol.Add(LItem.Path, newFolder)
                            Dim FolderInfo As Helper.ShellFileInfo = New Helper.ShellFileInfo
                            Dim FolderItem As ListViewItem
                            FolderInfo.Pidl = IntPtr.Zero
                            FolderInfo.Path = newFolder
                            FolderInfo.IsFolder = True
                            FolderInfo.IsArchiveFile = True
                            FolderInfo.Attribute = IO.FileAttributes.Directory
                            ' The display name is only the last segment, while Path keeps the full
                            ' folder path with the trailing slash that the query methods rely on.
                            FolderInfo.DisplayName = rc(n)
                            FolderItem = New ListViewItem(FolderInfo.DisplayName)
                            FolderItem.Name = FolderItem.Text
                            ' All folder items share the icon index and type name read before the
                            ' loop.
                            FolderItem.ImageIndex = j
                            FolderItem.SubItems.Add(sTypeName)
                            FolderItem.SubItems.Add("") 'Data1
                            FolderItem.SubItems.Add("") 'Data2
                            FolderItem.SubItems.Add("") 'ModDate
                            FolderItem.SubItems.Add("") 'Crc32
                            FolderItem.SubItems.Add("A" & FolderInfo.DisplayName)
                            If GetThumbs = True Then FolderInfo.Thumb = GetThumbnail(FolderInfo, 0)
                            FolderItem.Tag = FolderInfo
                            FoldersList(folders_count) = FolderItem
                            folders_count += 1
                            If folders_count > folders_size Then
                                folders_size += 5
                                ReDim Preserve FoldersList(folders_size)
                            End If
                        End If
                    Next
                End If
                '/ --- END
                fattrs = New SHFILEINFO
                'ProcessingEvent
                Helper.RaiseMyEvent(Messkeys.Processing, ConnectionTypes.None, 0, 0, 0, "", "", "", "", 0, 0)
                'ProcessingEvent
                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Do
            Loop
        Catch ziperror As ICSharpCode.SharpZipLib.Zip.ZipException When ziperror.Message = "Invalid password"
            ' Reached for a ZipException whose message is exactly "Invalid password". Exit
            ' Function returns the default False after Finally has closed the stream and called
            ' CleanUp.
            isCanceled = True
            'MessagePlugin
            Helper.RaiseMyEvent(Messkeys.Processing, ConnectionTypes.ErrorMessage, 121, ziperror.Message, 0, "", "", "", "", "", 0)
            'MessagePlugin
            Exit Function
        Catch ee As Exception
            ' Any other exception is reported through the error event and likewise returns False,
            ' with the lists cleared.
            isCanceled = True
            'MessagePlugin
            Helper.RaiseMyEvent(Messkeys.InformationSet, ConnectionTypes.ErrorMessage, 75, ee.Message, 0, "", "", "", "", "", 0)
            'MessagePlugin
            Exit Function
        Finally
            ' Runs on every way out of the Try, including Exit Function in the handlers and Exit
            ' Do after a cancel.
            ZipInput.Close()
            ZipInput.Dispose()
            Helper.cFoldersCol.Clear()
            If isCanceled = False Then
                ' On success both arrays are cut to their counts. ReDim Preserve to -1 gives a
                ' zero-length array, so an archive with no files or no folders ends with an empty
                ' array rather than Nothing.
                If files_count = 0 Then FilesList = Nothing
                ReDim Preserve FilesList(files_count - 1)
                ReDim Preserve FoldersList(folders_count - 1)
                'ProcessingEvent
                Helper.RaiseMyEvent(Messkeys.InformationSet, ConnectionTypes.ArchiveReady, 0, 0, 0, "", "", "", "", "", 0)
                'ProcessingEvent
            Else
                ' A cancelled listing drops all arrays, including earlier combined results.
                CleanUp()
            End If
        End Try
        ' An Aborted scan is not a cancel, so it returns True with the entries read so far.
        Return Not isCanceled
    End Function
    '''<summary>Prepares listing Archive .TAR into internal collection</summary>
    Public Function ListTarArchiveToLister(ByVal FileName As String, ByVal GetThumbs As Boolean) As Boolean
        ' Mirrors the ZIP lister over a TarInputStream, with no password handling. Processing is
        ' raised only when an array grows and ScanResponse is never checked, so the archive is
        ' read to its end unless an exception occurs.
        Dim i, k, j, v_size, f_size, v_count, f_count As Integer
        Dim fi As SHFILEINFO
        Dim TarInput As ICSharpCode.SharpZipLib.Tar.TarInputStream
        Dim sTypeName As String
        Dim isCanceled As Boolean
        Dim ex As Exception
        Dim LItem As Helper.ShellFileInfo
        Dim EntryItem, FolderItem As ListViewItem
        Dim Entry As ICSharpCode.SharpZipLib.Tar.TarEntry
        Dim fattrs As SHFILEINFO
        Dim fullFolder As String
        Dim rc() As String
        Dim newFolder As String
        Dim hdri As Cryptography.CryptographyHelper.HeaderInfo
        Try
            hdri = Cryptography.CryptographyHelper.ReadHeader(FileName, System.Security.Cryptography.CryptoStreamMode.Read, False, False)
            If hdri.Existing = True Then
                'MessagePlugin
                Helper.RaiseMyEvent(Messkeys.QuestionMessage, ConnectionTypes.IncorrectEncryptionFile, 94, FileName, 95, "", "", "", "", "", 0)
                'MessagePlugin
                isCanceled = True
            End If
        Catch ex
        End Try
        If isCanceled = True Then Return Nothing
        ' Opened outside the Try, as in the ZIP lister, so errors opening the file reach the
        ' caller.
        TarInput = New ICSharpCode.SharpZipLib.Tar.TarInputStream(IO.File.OpenRead(FileName))
        fi = New SHFILEINFO
        Helper.cFoldersCol.Clear()
        CurrentArchive = FileName
        k = 17409
        SHGetFileInfo(IO.Path.GetExtension(My.Application.Info.DirectoryPath & "\Lang"), 0, fi, cbFileInfo, k)
        sTypeName = fi.szTypeName
        ' Here i holds the shared folder icon index and j the flag value for file lookups, the
        ' reverse of the ZIP method's use of these names.
        i = fi.iIcon
        fi = New SHFILEINFO
        Try
            'MessagePlugin00
            Helper.RaiseMyEvent(Messkeys.InformationSet, ConnectionTypes.ArchivePrepare, 93, 0, 0, FileName, "", "", "", "", 0)
            'MessagePlugin00
            f_size = 5
            ReDim FilesList(f_size)
            v_size = 5
            ReDim FoldersList(v_size)
            Do
                Entry = TarInput.GetNextEntry()
                If IsNothing(Entry) = True Then Exit Do
                fattrs = New SHFILEINFO
                LItem = New Helper.ShellFileInfo
                LItem.Pidl = IntPtr.Zero
                LItem.Path = Entry.Name
                If LCase(LItem.Path).EndsWith(".Tar") = True Then LItem.IsFolder = False Else LItem.IsFolder = Entry.IsDirectory
                LItem.IsArchiveFile = True
                If LItem.IsFolder = True Then LItem.DisplayName = RemoveSlash(LItem.Path) Else LItem.DisplayName = IO.Path.GetFileName(LItem.Path)
                EntryItem = New ListViewItem(LItem.DisplayName)
                EntryItem.Name = EntryItem.Text
                ' Data2 takes the entry size and Data1 the header size. The columns below show the
                ' header size first, then the entry size.
                LItem.Data2 = Entry.Size
                LItem.Data1 = Entry.TarHeader.Size
                ' Data3 is a caret-separated record tagged TAR: modification time, group, user,
                ' checksum, version, then device major and minor numbers. A missing group, user or
                ' version becomes an empty field.
                LItem.Data3 = "TAR^" + Entry.ModTime.ToString + "^" + CStr(IIf(IsNothing(Entry.GroupName) = False, Entry.GroupName, "")) + "^" + CStr(IIf(IsNothing(Entry.UserName) = False, Entry.UserName, "")) + "^"
                LItem.Data3 += Entry.TarHeader.Checksum.ToString + "^" + CStr(IIf(IsNothing(Entry.TarHeader.Version) = False, Entry.TarHeader.Version, "")) + "^" + Entry.TarHeader.DevMajor.ToString + "^" + Entry.TarHeader.DevMinor.ToString
                If LItem.IsFolder = False Then
                    LItem.Attribute = IO.FileAttributes.Compressed
                    j = 17425
                    ' Every file is looked up by its extension, with no separate case for names
                    ' without one.
                    SHGetFileInfo(IO.Path.GetExtension(LItem.Path), 0, fattrs, cbFileInfo, j)
                    EntryItem.ImageIndex = fattrs.iIcon
                    EntryItem.SubItems.Add(fattrs.szTypeName)
                    EntryItem.SubItems.Add(CurrencyToString(False, Entry.TarHeader.Size, CurrencyMethoda.Auto, True)) 'Data1
                    EntryItem.SubItems.Add(CurrencyToString(False, Entry.Size, CurrencyMethoda.Auto, True)) 'Data2
                    EntryItem.SubItems.Add(Entry.ModTime.ToString)
                    ' The encrypted column is always False for TAR entries.
                    EntryItem.SubItems.Add(False)
                    EntryItem.SubItems.Add("B" & LItem.DisplayName)
                    If GetThumbs = True Then LItem.Thumb = GetThumbnail(LItem, 0)
                    EntryItem.Tag = LItem
                    FilesList(f_count) = EntryItem
                    f_count += 1
                    If f_count > f_size Then
                        f_size += 5
                        ReDim Preserve FilesList(f_size)
                        'ProcessingEvent
                        Helper.RaiseMyEvent(Messkeys.Processing, ConnectionTypes.None, 0, 0, 0, "", "", "", "", 0, 0)
                        'ProcessingEvent
                    End If
                End If
                '/ .. FX
                If InStr(LItem.Path, "/") > 0 Then
                    ' Same ancestor-folder step as the ZIP lister, with k reused as the loop
                    ' index. Here the Processing event is also raised when FoldersList grows.
                    fullFolder = IO.Path.GetDirectoryName(LItem.Path)
                    fullFolder = Replace(fullFolder, "\", "/")
                    rc = Split(fullFolder, "/")
                    fullFolder = ""
                    For k = 0 To UBound(rc)
                        fullFolder = fullFolder + rc(k) + "/"
                        newFolder = MakeMyFolderPath(fullFolder)
                        If Helper.cFoldersCol.Contains(newFolder) = False Then
                            Helper.cFoldersCol.Add(LItem.Path, newFolder)
                            Dim FolderInfo As Helper.ShellFileInfo = New Helper.ShellFileInfo
                            FolderInfo.Pidl = IntPtr.Zero
                            FolderInfo.Path = newFolder
                            FolderInfo.IsFolder = True
                            FolderInfo.IsArchiveFile = True
                            FolderInfo.Attribute = IO.FileAttributes.Directory
                            FolderInfo.DisplayName = rc(k)
                            FolderItem = New ListViewItem(FolderInfo.DisplayName)
                            FolderItem.Name = FolderItem.Text
                            FolderItem.ImageIndex = i
                            FolderItem.SubItems.Add(sTypeName)
                            FolderItem.SubItems.Add("") 'Data1
                            FolderItem.SubItems.Add("") 'Data2
                            FolderItem.SubItems.Add("") 'ModDate
                            FolderItem.SubItems.Add("") 'Crc32
                            FolderItem.SubItems.Add("A" & FolderInfo.DisplayName)
                            If GetThumbs = True Then FolderInfo.Thumb = GetThumbnail(FolderInfo, 0)
                            FolderItem.Tag = FolderInfo
                            FoldersList(v_count) = FolderItem
                            v_count += 1
                            If v_count > v_size Then
                                v_size += 5
                                ReDim Preserve FoldersList(v_size)
                                'ProcessingEvent
                                Helper.RaiseMyEvent(Messkeys.Processing, ConnectionTypes.None, 0, 0, 0, "", "", "", "", 0, 0)
                                'ProcessingEvent
                            End If
                        End If
                    Next
                End If
                '/ --- END
                fattrs = New SHFILEINFO
            Loop
        Catch ziperror As ICSharpCode.SharpZipLib.Tar.TarException When ziperror.Message = "Invalid password"
            isCanceled = True
            'MessagePlugin
            Helper.RaiseMyEvent(Messkeys.Processing, ConnectionTypes.ErrorMessage, 121, ziperror.Message, 0, "", "", "", "", "", 0)
            'MessagePlugin
            Exit Function
        Catch ee As Exception
            isCanceled = True
            'MessagePlugin
            Helper.RaiseMyEvent(Messkeys.InformationSet, ConnectionTypes.ErrorMessage, 75, ee.Message, 0, "", "", "", "", "", 0)
            'MessagePlugin
            Exit Function
        Finally
            TarInput.Close()
            TarInput.Dispose()
            Helper.cFoldersCol.Clear()
            If isCanceled = False Then
                ' Same trimming as the ZIP lister: an empty list ends as a zero-length array.
                If f_count = 0 Then FilesList = Nothing
                ReDim Preserve FilesList(f_count - 1)
                ReDim Preserve FoldersList(v_count - 1)
                'ProcessingEvent
                Helper.RaiseMyEvent(Messkeys.InformationSet, ConnectionTypes.ArchiveReady, 0, 0, 0, "", "", "", "", "", 0)
                'ProcessingEvent
            Else
                CleanUp()
            End If
        End Try
        ' True after a full read. False if the header check, an exception, or a TarException with
        ' the message "Invalid password" stopped it.
        Return Not isCanceled
    End Function
    Private Function MakeMyFolderPath(ByVal vPath As String) As String
        ' Normalizes to forward slashes, no leading slash and a trailing slash, so "\a\b" becomes
        ' "a/b/". All folder Path values and query paths share this form.
        On Error Resume Next
        vPath = Replace(vPath, "\", "/")
        If vPath.StartsWith("/") = True Then vPath = vPath.Remove(0, 1)
        If vPath.EndsWith("/") = False Then vPath &= "/"
        Return vPath
    End Function
End Class
End Namespace
