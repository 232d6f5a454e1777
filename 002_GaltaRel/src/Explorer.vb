Option Compare Text
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.WindowsAPICodePack.Shell
Imports ValraBex.Helper
Imports ValraBex.SoftFunctions
Imports System.Runtime.InteropServices

Public Class Explorer
    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> Public Shared Function SetParent(ByVal hWndChild As IntPtr, ByVal hWndNewParent As IntPtr) As Integer
    End Function
    Const WM_SYSCOMMAND As Integer = &H112
    Const WM_KEYDOWN As Integer = &H100
    Const WM_KEYUP As Integer = &H101
    Const SC_MAXIMIZE As Int32 = &HF030

    Public Enum Connections As Integer
        CheckMojeStart
        ListingItems
        AfterFolderChanged
        DriveInfo
        ProgresOn
        ProgresOff
        PassedData
        ActionLogExists
    End Enum
    Public Event Informacja(ByVal One As BarInfoTypes, ByVal Two As Object, ByVal Three As Object)
    ''' <summary>
    ''' Data2 is -1 for AfterFolderChanged, 5 for ActionLogExists, and 0 for every other Connection
    ''' raised here.
    ''' </summary>
    Public Event Connection(ByVal ID As Connections, ByVal Data1 As String, ByVal Data2 As Integer)
    Public Event NowSource(ByVal MainParentDir As Boolean, ByVal She As Helper.ShellFileInfo)
    Public Event GetGui()
    Public Event ListFiles(ByVal FileName As String, ByVal IsFolder As Boolean)
    Private LastShellInfo As Microsoft.WindowsAPICodePack.Shell.ShellObject
    Private ShowTree As Boolean
    Public CurrentGui As Guid
    Public LetsGo As Boolean
    Public ShowDriveStat As Boolean
    Private UseExtensionFiltr As Boolean
    Private CheckFloppies As Boolean
    Private BeingEdited As Boolean
    Private UsePhraseFiltr As Boolean
    Public ShowSystemFiles As Boolean
    Public ShowHiddenFiles As Boolean
    Public ShowFiles As Boolean
    Public ShowFolders As Boolean
    Public ShowArchives As Boolean
    Public NotAllowFoldersChange As Boolean
    Private FiltowanieExt, FiltowaniePhrase As String
    ''' <summary>
    ''' There is no error handler here, so reading this before the first completed navigation throws
    ''' to the caller. For virtual locations it returns the "::{" parsing name, not a file path.
    ''' </summary>
    ReadOnly Property FolderPathName As String
        Get
            FolderPathName = LastShellInfo.ParsingName
        End Get
    End Property
    Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Returns 0 when SelectedItems cannot be read.
    ''' </summary>
    Function ItemSelectedCount() As Integer
        On Error Resume Next
        ItemSelectedCount = explorerBrowser.SelectedItems.Count
    End Function
    ''' <summary>
    ''' Shows or hides only the navigation tree pane; other panes keep their state.
    ''' </summary>
    Sub Init(ByVal vShowTree As Boolean)
        On Error Resume Next
        ShowTree = vShowTree
        If ShowTree Then
            explorerBrowser.NavigationOptions.PaneVisibility.Navigation = Microsoft.WindowsAPICodePack.Controls.PaneVisibilityState.Show
        Else
            explorerBrowser.NavigationOptions.PaneVisibility.Navigation = Microsoft.WindowsAPICodePack.Controls.PaneVisibilityState.Hide
        End If
    End Sub
    Sub SetViewStyle(ByVal ViewListStyle As ListViewStyle)
        On Error Resume Next
        Select Case ViewListStyle
            Case ListViewStyle.Details
                explorerBrowser.ContentOptions.ViewMode = Microsoft.WindowsAPICodePack.Controls.ExplorerBrowserViewMode.Details
            Case ListViewStyle.LargeIcon
                explorerBrowser.ContentOptions.ViewMode = Microsoft.WindowsAPICodePack.Controls.ExplorerBrowserViewMode.Icon
            Case ListViewStyle.List
                explorerBrowser.ContentOptions.ViewMode = Microsoft.WindowsAPICodePack.Controls.ExplorerBrowserViewMode.List
            Case ListViewStyle.SmallIcon
                explorerBrowser.ContentOptions.ViewMode = Microsoft.WindowsAPICodePack.Controls.ExplorerBrowserViewMode.SmallIcon
            Case ListViewStyle.Thumbnail
                explorerBrowser.ContentOptions.ViewMode = Microsoft.WindowsAPICodePack.Controls.ExplorerBrowserViewMode.Thumbnail
            Case ListViewStyle.Tile
                explorerBrowser.ContentOptions.ViewMode = Microsoft.WindowsAPICodePack.Controls.ExplorerBrowserViewMode.Tile
            Case Else
        End Select
    End Sub
    Sub LoadingFilesContents(ByVal vpath As String)
        On Error Resume Next
        ' Any text other than these keywords is taken as a shell parsing name. Option Compare Text
        ' already makes the Case match case-insensitive.
        Select Case LCase(vpath)
            Case "desktop"
                explorerBrowser.Navigate(KnownFolders.Desktop)
            Case "network"
                explorerBrowser.Navigate(KnownFolders.Network)
            Case "computer", "mycomputer", "my computer"
                explorerBrowser.Navigate(KnownFolders.Computer)
            Case Else
                Dim Stemp As Microsoft.WindowsAPICodePack.Shell.ShellObject
                ' An unparsable path makes FromParsingName fail. Navigate and Dispose then fail in
                ' turn and are skipped, so the view stays where it was and no message appears.
                Stemp = Microsoft.WindowsAPICodePack.Shell.ShellObject.FromParsingName(vpath)
                explorerBrowser.Navigate(Stemp)
                Stemp.Dispose()
        End Select
    End Sub
    ''' <summary>
    ''' Single entry point for browser commands. Under On Error Resume Next, a failed step in any
    ''' case leaves the method running at the next statement.
    ''' </summary>
    Sub SpecialActions(ByVal Akcja As BrowserActions, Optional SpecPath As String = "")
        On Error Resume Next
        Dim i As Integer
        Dim NewFolderResult As ValraBex.Helper.ActionResults
        Select Case Akcja
            Case BrowserActions.Dir
                LoadingFilesContents(SpecPath)
            Case BrowserActions.FiltrBy
            Case BrowserActions.Redraw
                ' Redraw also drops the current selection.
                explorerBrowser.SelectedItems.Clear()
                explorerBrowser.Refresh()
                explorerBrowser.Focus()
            Case BrowserActions.GoUp
                explorerBrowser.Navigate(LastShellInfo.Parent)
            Case BrowserActions.Refresh
                ' Navigating to the current location re-enumerates it. This raises
                ' NavigationComplete and ViewEnumerationComplete again and so refreshes the drive
                ' line.
                explorerBrowser.Navigate(LastShellInfo)
            Case BrowserActions.Rename
                If explorerBrowser.SelectedItems.Count = 0 Then
                    Message(ValraBex.Helper.Messkeys.General, 2, 40, 0, MsgBoxStyle.Exclamation, 0)
                Else
                    Dim FromName As String
                    Dim ToName As String
                    SetInputDialog(Helper.SoftName, SI(ValraBex.Helper.Messkeys.General, 111), System.IO.Path.GetFileName(CurrentSelectedPath), False, 0, 0)
                    If InputDialogSet.Accepted Then
                        FromName = CurrentSelectedPath
                        ' The new name stays in the original folder: "C:\d\a.txt" renamed to
                        ' "b.txt" gives "C:\d\b.txt". Only the first selected item in view order
                        ' is renamed.
                        ToName = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(CurrentSelectedPath), InputDialogSet.UserAnswer)
                        Dim Renamed As Boolean = Files.Action.PribenixShellRename(FromName, ToName)
                        CurrentSelectedPath = FromName
                        If Renamed Then
                            RaiseEvent Informacja(BarInfoTypes.Information, SI(ValraBex.Helper.Messkeys.Results, 37), "")
                        End If
                    End If
                End If
            Case BrowserActions.Delete
                Deleting(RecycleOption.DeletePermanently)
            Case BrowserActions.Recycle
                Deleting(RecycleOption.SendToRecycleBin)
            Case BrowserActions.CutSelected
                If explorerBrowser.SelectedItems.Count = 0 Then
                    Message(ValraBex.Helper.Messkeys.General, 2, 40, 0, MsgBoxStyle.Exclamation, 0)
                    ' ActionState.Succes is set only by the cut and copy cases; other actions
                    ' leave its previous value.
                    ActionState.Succes = False
                Else
                    CopyToClipboard(True)
                    ActionState.Succes = True
                End If
            Case BrowserActions.CopySelected
                If explorerBrowser.SelectedItems.Count = 0 Then
                    Message(ValraBex.Helper.Messkeys.General, 2, 40, 0, MsgBoxStyle.Exclamation, 0)
                    ActionState.Succes = False
                Else
                    CopyToClipboard(False)
                    ActionState.Succes = True
                End If
            Case BrowserActions.PasteSelected
                PasteFiles()
            Case BrowserActions.NewFolder
                NewFolderResult = Folders.CreateNewFolder(LastShellInfo.ParsingName)
            Case BrowserActions.Shortcut
                Dim source As String
                source = CurrentSelectedPath
                Dim ShName As String
                ' The shortcut is created in the current folder, not next to the source.
                ' "C:\d\report.doc" with current folder "C:\e" gives "C:\e\report - Shortcut.lnk".
                ShName = System.IO.Path.Combine(LastShellInfo.ParsingName, System.IO.Path.GetFileNameWithoutExtension(source) & " - Shortcut.lnk")
                Dim ConFile As Files.Action = New Files.Action
                If Not ConFile.CreateShortCut(System.IO.Path.GetFileName(source), source, ShName, "", "", "", 0) Then
                    RaiseEvent Informacja(BarInfoTypes.Error, SI(ValraBex.Helper.Messkeys.General, 54), ActionState.ReturnString)
                End If
                ConFile = Nothing
            Case BrowserActions.Run
                For i = 0 To explorerBrowser.SelectedItems.Count - 1
                    Dim Stemp As String
                    Stemp = explorerBrowser.SelectedItems.Item(i).ParsingName
                    If My.Computer.FileSystem.DirectoryExists(Stemp) Then
                        If System.IO.Path.HasExtension(Stemp) AndAlso InStr(".zip" & ".tar", explorerBrowser.SelectedItems(i).Properties.System.FileExtension.Value.ToLower, CompareMethod.Text) > 0 Then
                            RaiseEvent Connection(Connections.CheckMojeStart, explorerBrowser.SelectedItems(i).ParsingName, 0)
                        Else
                            LoadingFilesContents(Stemp)
                        End If
                        ' Run stops at the first selected folder, at the first link to an existing
                        ' folder, and at the first existing plain file. Links to files do not
                        ' return, so every selected link to a file is started.
                        Return
                    ElseIf explorerBrowser.SelectedItems(i).Properties.System.FileExtension.Value.ToLower = ".lnk" Then
                        ' The link is resolved to its target. A target that no longer exists
                        ' raises a warning with the target path, and the loop moves on to the next
                        ' item.
                        Stemp = GaltaRel.Files.Info.IfLink(Stemp, False)
                        If Folders.IsFolder(Stemp) Then
                            If My.Computer.FileSystem.DirectoryExists(Stemp) Then
                                LoadingFilesContents(Stemp)
                                Return
                            Else
                                RaiseEvent Informacja(BarInfoTypes.Warning, SI(ValraBex.Helper.Messkeys.General, 46), Stemp)
                            End If
                        Else
                            If My.Computer.FileSystem.FileExists(Stemp) Then
                                RaiseEvent Connection(Connections.CheckMojeStart, Stemp, 0)
                            Else
                                RaiseEvent Informacja(BarInfoTypes.Warning, SI(ValraBex.Helper.Messkeys.General, 46), Stemp)
                            End If
                        End If
                    Else
                        If My.Computer.FileSystem.FileExists(Stemp) Then
                            RaiseEvent Connection(Connections.CheckMojeStart, Stemp, 0)
                            Return
                        End If
                        If My.Computer.FileSystem.DirectoryExists(Stemp) Then
                            LoadingFilesContents(Stemp)
                            Return
                        End If
                        ' Reached for items that are neither an existing file nor a directory,
                        ' such as shell items without a file-system path. A failure of
                        ' Process.Start is skipped by On Error Resume Next.
                        System.Diagnostics.Process.Start(Stemp)
                        RaiseEvent Informacja(BarInfoTypes.Information, "", "")
                    End If
                Next
            Case BrowserActions.FilInfoDialog
                Dim Stemp As String
                Stemp = ""
                If explorerBrowser.SelectedItems.Count > 0 Then
                    For i = 0 To explorerBrowser.SelectedItems.Count - 1
                        ' Selected paths are joined the same way, each ending with vbNullChar.
                        ' With nothing selected, the first three characters of the current path
                        ' are used, so "C:\Users\x" gives the drive root "C:\".
                        Stemp = Stemp & explorerBrowser.SelectedItems.Item(i).ParsingName & vbNullChar
                    Next
                Else
                    Stemp = Microsoft.VisualBasic.Left(FolderPathName, 3)
                End If
                Dim FileInfo As Files.Info = New Files.Info
                FileInfo.ShowProps(Stemp)
                FileInfo = Nothing
            Case BrowserActions.ToggleView
                If explorerBrowser.Items.Count > 0 Then
                    For i = 0 To explorerBrowser.Items.Count - 1
                    Next
                End If
            Case BrowserActions.Deselect
                explorerBrowser.SelectedItems.Clear()
                explorerBrowser.Focus()
            Case BrowserActions.SelectAll
                explorerBrowser.SelectedItems.Clear()
                explorerBrowser.Focus()
                ' Focus is set first because SendKeys types into whichever window has focus.
                SendKeys.Send("^A")
            Case BrowserActions.DeselectChecked
                If explorerBrowser.Items.Count > 0 Then
                    For i = 0 To explorerBrowser.Items.Count - 1
                    Next
                End If
                explorerBrowser.Focus()
            Case BrowserActions.SelectAllChecked
                If explorerBrowser.Items.Count > 0 Then
                    For i = 0 To explorerBrowser.Items.Count - 1
                    Next
                End If
            Case BrowserActions.SelectWord
                Dim j As Integer
                j = 0
            Case BrowserActions.SelectExtensions
            Case BrowserActions.SelectFile

            Case BrowserActions.SelectFiles
            Case BrowserActions.SelectFolders
            Case BrowserActions.SelectArchives
            Case BrowserActions.RenameDisk
            Case BrowserActions.CopyTo
                ' Copy and move take the selection one level deep, with folders as single entries,
                ' and send it to SpecPath.
                GetAllFilesAsIsNoRecurse(True)
                If cFilesCol.Count = 0 Then
                    RaiseEvent Informacja(BarInfoTypes.Warning, SI(ValraBex.Helper.Messkeys.General, 2), SI(ValraBex.Helper.Messkeys.General, 40))
                Else
                    RaiseEvent Informacja(BarInfoTypes.Progress, SI(ValraBex.Helper.Messkeys.Operations, 19), "")
                    Files.Action.PribenixShellCopyMove(True, SpecPath, Files.Action.pribenixCopyMethod.sCopy, True, False, True, True)
                End If
            Case BrowserActions.MoveTo
                GetAllFilesAsIsNoRecurse(True)
                If cFilesCol.Count = 0 Then
                    RaiseEvent Informacja(BarInfoTypes.Warning, SI(ValraBex.Helper.Messkeys.General, 2), SI(ValraBex.Helper.Messkeys.General, 40))
                Else
                    RaiseEvent Informacja(BarInfoTypes.Progress, SI(ValraBex.Helper.Messkeys.Operations, 102), "")
                    Files.Action.PribenixShellCopyMove(True, SpecPath, Files.Action.pribenixCopyMethod.sMove, True, False, True, True)
                End If
            Case BrowserActions.EraseFolder
                RaiseEvent Informacja(BarInfoTypes.Confirmation, SI(ValraBex.Helper.Messkeys.Operations, 93), "")
                ' Only files found under selected folders are collected. Files selected directly,
                ' and the folders themselves, are not in cFilesCol.
                GetAllOnlyFilesToCollectionRecurse(True, True)
                If cFilesCol.Count = 0 Then
                    RaiseEvent Informacja(BarInfoTypes.Confirmation, SI(ValraBex.Helper.Messkeys.General, 72), "")
                Else
                    Files.Action.PribenixShellDelete(True, RecycleOption.DeletePermanently, True)
                    RaiseEvent Informacja(BarInfoTypes.Information, "", "")
                End If
        End Select
    End Sub
    Sub DriveInfoStat()
        On Error Resume Next
        Dim dname, dStat As String
        ' With ShowDriveStat False, no DriveInfo event is raised at all.
        If Not ShowDriveStat Then Return
        dStat = ""
        dname = LastShellInfo.ParsingName
        Dim knownFolder As Microsoft.WindowsAPICodePack.Shell.IKnownFolder
        ' A location that matches no known folder, or whose lookup fails, is handled as a plain
        ' drive path. Known folders not named below still fall through to the drive statistics in
        ' Case Else.
        knownFolder = Microsoft.WindowsAPICodePack.Shell.KnownFolderHelper.FromParsingName(LastShellInfo.ParsingName)
        If knownFolder Is Nothing Then
            If Drives.OneDriveInfo(dname) Then
                ' Example output: "C:\ Total 12 object(s) Free: <free> of <total> total", with
                ' sizes from Drives.DRW formatted by CurrencyToString. When OneDriveInfo fails,
                ' the root is shown with Drives.DRW.Erroro instead.
                dStat = System.IO.Path.GetPathRoot(dname) & " Total " & explorerBrowser.Items.Count & " object(s) Free: " & ValraBex.Mathematic.CurrencyToString(False, Drives.DRW.FreeSizeB, ValraBex.Mathematic.CurrencyMethoda.MB, True) & " of " & ValraBex.Mathematic.CurrencyToString(False, Drives.DRW.TotalSizeB, ValraBex.Mathematic.CurrencyMethoda.MB, True) & " total"
            Else
                dStat = System.IO.Path.GetPathRoot(dname) & " " & Drives.DRW.Erroro
            End If
        ElseIf Libraries.IsLibraryPath(dname) Then
            dStat = "Total " & explorerBrowser.Items.Count & " library items"
        Else
            ' Option Compare Text makes these canonical-name matches case-insensitive.
            Select Case knownFolder.CanonicalName
                Case "Homegroup", "Desktop", "NetworkShareFolders", "NetworkPlacesFolder", "RecycleBin"
                    dStat = "Total " & explorerBrowser.Items.Count & " object(s)"
                Case "MyComputerFolder"
                    dStat = SystemProcs.MyComputer.GetMyComputerText() & " Total " & explorerBrowser.Items.Count & " devices"
                Case "Network"
                    dStat = "Total " & explorerBrowser.Items.Count & " connections"
                Case Else
                    If Drives.OneDriveInfo(dname) Then
                        dStat = System.IO.Path.GetPathRoot(dname) & " Total " & explorerBrowser.Items.Count & " object(s) Free: " & ValraBex.Mathematic.CurrencyToString(False, Drives.DRW.FreeSizeB, ValraBex.Mathematic.CurrencyMethoda.MB, True) & " of " & ValraBex.Mathematic.CurrencyToString(False, Drives.DRW.TotalSizeB, ValraBex.Mathematic.CurrencyMethoda.MB, True) & " total"
                    Else
                        dStat = System.IO.Path.GetPathRoot(dname) & " " & Drives.DRW.Erroro
                    End If
            End Select
        End If
        RaiseEvent Connection(Connections.DriveInfo, dStat, 0)
    End Sub

    Property CurrentSelectedPath As String
        Get
            On Error Resume Next
            Dim i As Integer

            Select Case explorerBrowser.SelectedItems.Count
                Case 0
                    CurrentSelectedPath = ""
                    Exit Property
                Case 1
                    CurrentSelectedPath = explorerBrowser.SelectedItems.Item(0).ParsingName
                    Exit Property
                ' This branch is reached only for two or more selected items. It returns the first
                ' selected item in view order (Items), not in selection order;
                ' CurrentSelectedShellInfo follows the same rule.
                Case Is > 0
                    For i = 0 To explorerBrowser.Items.Count - 1
                        If explorerBrowser.SelectedItems.Contains(explorerBrowser.Items(i)) Then
                            Return explorerBrowser.Items(i).ParsingName
                        End If
                    Next

            End Select
        End Get
        Set
        End Set
    End Property
    ReadOnly Property CurrentSelectedShellInfo As Helper.ShellFileInfo
        Get
            On Error Resume Next
            Dim i As Integer
            Dim bsc As Helper.ShellFileInfo
            Dim she As Microsoft.WindowsAPICodePack.Shell.ShellObject
            bsc = New Helper.ShellFileInfo
            Select Case explorerBrowser.SelectedItems.Count
                Case 0
                    ' Exit Property returns the property's own unassigned return value, not bsc.
                    ' With no selection, callers such as the NowSource event therefore receive
                    ' that default, not a filled ShellFileInfo.
                    Exit Property
                Case 1
                    she = Microsoft.WindowsAPICodePack.Shell.ShellObject.FromParsingName(explorerBrowser.SelectedItems.Item(0).ParsingName)
                    bsc = ConvertToBSC(she)
                Case Is > 0
                    For i = 0 To explorerBrowser.Items.Count - 1
                        If explorerBrowser.SelectedItems.Contains(explorerBrowser.Items(i)) Then
                            she = Microsoft.WindowsAPICodePack.Shell.ShellObject.FromParsingName(explorerBrowser.Items(i).ParsingName)
                            bsc = ConvertToBSC(she)
                            Return bsc
                        End If
                    Next
            End Select
            Return bsc
        End Get
    End Property

    WriteOnly Property SetSelectedPath As String
        Set(ByVal value As String)
        End Set
    End Property
    Sub Deleting(ByVal Action As RecycleOption)
        On Error Resume Next
        Dim BSDel As Boolean
        Dim Stemp As String
        If explorerBrowser.SelectedItems.Count = 0 Then
            Message(ValraBex.Helper.Messkeys.Operations, 6, 0, 0, MsgBoxStyle.Exclamation, 0)
        Else
            Stemp = LastShellInfo.ParsingName
            ' With Option Compare Text this matches "Computer" in any case. Deleting is refused
            ' while that folder is shown.
            If LastShellInfo.Name = "Computer" Then
                Message(ValraBex.Helper.Messkeys.General, 122, 0, 0, MsgBoxStyle.Information, 0)
            Else
                If Folders.IsAccessible(Stemp, True) Then
                    ' When NoWinFold returns True for the current folder, nothing is deleted and
                    ' only a cleared information bar is raised.
                    If Files.Info.NoWinFold(Stemp) Then
                        RaiseEvent Informacja(BarInfoTypes.Information, "", "")
                        Exit Sub
                    End If
                    ' More than 100 selected items raises a Confirmation event. Execution
                    ' continues after the event returns, and nothing here reads a reply.
                    If explorerBrowser.SelectedItems.Count > 100 Then RaiseEvent Informacja(BarInfoTypes.Confirmation, SI(ValraBex.Helper.Messkeys.Operations, 24), Nothing)
                    ' Only items that CheckActionStatus accepts for sDelete are collected.
                    ' ActionLogTable is cleared first, so the row check below sees only rows added
                    ' since that clear.
                    GetAllFilesAsIsNoRecurse(True, True, Files.Action.pribenixCopyMethod.sDelete)
                    If cFilesCol.Count > 0 Then
                        BSDel = Files.Action.PribenixShellDelete(True, Action, True)
                        If BSDel = False Then
                            ' Err.Description holds the last error trapped by On Error Resume Next
                            ' in this method. It may be empty when PribenixShellDelete returned False
                            ' without throwing.
                            RaiseEvent Informacja(BarInfoTypes.Error, SI(ValraBex.Helper.Messkeys.Operations, 26), Err.Description)
                        Else
                            RaiseEvent Informacja(BarInfoTypes.Information, "", "")
                        End If
                    Else
                        RaiseEvent Informacja(BarInfoTypes.Confirmation, SI(ValraBex.Helper.Messkeys.General, 151), "")
                    End If
                    If Files.Action.ActionLogTable.Rows.Count > 0 Then
                        RaiseEvent Connection(Connections.ActionLogExists, "", 5)
                    End If
                    ' RefreshGui is sent after every attempt that got past the access checks,
                    ' including when nothing was collected.
                    Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.Operations, ValraBex.Helper.ConnectionTypes.RefreshGui, 0, 0, 0, "", "", "", "", 0, 0)
                End If
            End If
        End If
    End Sub
    Private Sub CopyToClipboard(ByVal cut As Boolean)
        On Error Resume Next
        Dim i As Integer
        Dim j As Integer

        ' The array has exactly SelectedItems.Count slots. Callers in SpecialActions check for at
        ' least one selected item first.
        Dim iData(explorerBrowser.SelectedItems.Count - 1) As String
        i = 0
        For j = 0 To explorerBrowser.SelectedItems.Count - 1
            iData(i) = explorerBrowser.SelectedItems(j).ParsingName
            i += 1
        Next

        If iData IsNot Nothing Then
            Dim data As New DataObject(DataFormats.FileDrop, iData)

            Dim dropEffect As New System.IO.MemoryStream(4)
            ' The shell's "Preferred DropEffect" format is a 4-byte little-endian DWORD. 2 is
            ' DROPEFFECT_MOVE for cut, and 5 is DROPEFFECT_COPY (1) plus DROPEFFECT_LINK (4) for
            ' copy. PasteFiles reads these same two values back, so a change on one side needs the
            ' same change on the other.
            Dim effectBytes As Byte() = New Byte(3) {CByte(If(cut, 2, 5)), 0, 0, 0}
            dropEffect.Write(effectBytes, 0, effectBytes.Length)
            ' Rewound, so that PasteFiles reads the value from the start of the stream.
            dropEffect.Position = 0
            data.SetData("Preferred DropEffect", dropEffect)

            Clipboard.SetDataObject(data)
        End If
    End Sub
    Private Sub PasteFiles()
        Try
            Dim data As IDataObject = Clipboard.GetDataObject()
            If Not data.GetDataPresent(DataFormats.FileDrop) Then
                Return
            End If
            Dim paths As String() = DirectCast(data.GetData(DataFormats.FileDrop), String())
            ' If the clipboard holds a file list without "Preferred DropEffect", dropEffect is
            ' Nothing and ReadByte throws. The Catch then reports this through Informacja as an
            ' error.
            Dim dropEffect As System.IO.MemoryStream = DirectCast(data.GetData("Preferred DropEffect", True), System.IO.MemoryStream)
            ' Only the low byte of the DWORD is read, which equals the whole value for 2 and 5.
            ' Any other value, such as 1 written by another program, matches no Case below, and
            ' the paste then does nothing.
            Dim effect As Integer = dropEffect.ReadByte()
            dropEffect.Dispose()
            Select Case effect
                Case 2, 5
                    Dim move As Boolean = (effect = 2)
                    ' Do copy/move file operation
                    Dim StCol As String = ""

                    For Each s As String In paths
                        ' Each path is followed by a NUL, so "C:\a.txt" and "C:\b.txt" become
                        ' "C:\a.txt" & vbNullChar & "C:\b.txt" & vbNullChar. The paste target is
                        ' always the current folder.
                        StCol += s & vbNullChar
                    Next
                    If move Then
                        Files.Action.PribenixShellCopyMove(StCol, LastShellInfo.ParsingName, Files.Action.pribenixCopyMethod.sPasteMove, False, False, True)
                    Else
                        Files.Action.PribenixShellCopyMove(StCol, LastShellInfo.ParsingName, Files.Action.pribenixCopyMethod.sPasteCopy, False, False, True)
                    End If
            End Select
        Catch ex As Exception
            RaiseEvent Informacja(BarInfoTypes.Error, SI(ValraBex.Helper.Messkeys.General, 57), ex.Message)
        End Try
    End Sub
    Sub SetFocus()
    End Sub
    Sub GetAllFilesToCollectionRecurse(ByVal SearchSelected As Boolean)
        On Error Resume Next
        Dim i As Integer
        Dim iFName, iFile As String
        ' ScanResponse is reset to Accepted so that an abort left from an earlier scan does not
        ' end this one. Aborted is tested after each added item, so an aborted scan leaves both
        ' collections holding what was gathered up to that point.
        ScanResponse = ScanFilesResponse.Accepted
        cFilesCol.Clear()
        cFoldersCol.Clear()
        RaiseEvent Connection(Connections.ListingItems, "", 0)
        If SearchSelected Then
            For i = 0 To explorerBrowser.SelectedItems.Count - 1
                If IsFolder(explorerBrowser.SelectedItems.Item(i).ParsingName) Then
                    cFoldersCol.Add(explorerBrowser.SelectedItems.Item(i).ParsingName, Nothing, Nothing, Nothing)
                    ' GetFiles with SearchAllSubDirectories returns the files of the whole
                    ' subtree. Only the selected folder itself goes to cFoldersCol; its subfolders
                    ' are not listed, and an empty folder adds nothing to cFilesCol.
                    For Each iFName In My.Computer.FileSystem.GetFiles(explorerBrowser.SelectedItems.Item(i).ParsingName, FileIO.SearchOption.SearchAllSubDirectories)
                        ValraBex.SoftFunctions.EventDo()
                        cFilesCol.Add(iFName, Nothing, Nothing, Nothing)
                        If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
                    Next
                Else
                    cFilesCol.Add(explorerBrowser.SelectedItems.Item(i).ParsingName, Nothing, Nothing, Nothing)
                    ValraBex.SoftFunctions.EventDo()
                    If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
                End If
            Next
        Else
            For i = 0 To explorerBrowser.Items.Count - 1
                If IsFolder(explorerBrowser.Items.Item(i).ParsingName) Then
                    cFoldersCol.Add(explorerBrowser.Items.Item(i).ParsingName, Nothing, Nothing, Nothing)
                    For Each iFile In My.Computer.FileSystem.GetFiles(explorerBrowser.Items.Item(i).ParsingName, FileIO.SearchOption.SearchAllSubDirectories)
                        cFilesCol.Add(iFile, Nothing, Nothing, Nothing)
                        ValraBex.SoftFunctions.EventDo()
                        If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
                    Next
                Else
                    cFilesCol.Add(explorerBrowser.Items.Item(i).ParsingName, Nothing, Nothing, Nothing)
                    ValraBex.SoftFunctions.EventDo()
                    If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Sorts items one level deep, files to cFilesCol and folders to cFoldersCol, without looking
    ''' inside folders.
    ''' </summary>
    Sub GetAllFilesToCollectionNoRecurse(ByVal SearchSelected As Boolean)
        On Error Resume Next
        Dim i As Integer
        ScanResponse = ScanFilesResponse.Accepted
        cFilesCol.Clear()
        cFoldersCol.Clear()
        RaiseEvent Connection(Connections.ListingItems, "", 0)
        If SearchSelected Then
            For i = 0 To explorerBrowser.SelectedItems.Count - 1
                If Not IsFolder(explorerBrowser.SelectedItems.Item(i).ParsingName) Then
                    cFilesCol.Add(explorerBrowser.SelectedItems.Item(i).ParsingName, Nothing, Nothing, Nothing)
                Else
                    cFoldersCol.Add(explorerBrowser.SelectedItems.Item(i).ParsingName, Nothing, Nothing, Nothing)
                End If
                If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
            Next
        Else
            For i = 0 To explorerBrowser.Items.Count - 1
                If Not IsFolder(explorerBrowser.Items.Item(i).ParsingName) Then
                    cFilesCol.Add(explorerBrowser.Items.Item(i).ParsingName, Nothing, Nothing, Nothing)
                Else
                    cFoldersCol.Add(explorerBrowser.Items.Item(i).ParsingName, Nothing, Nothing, Nothing)
                End If
                If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
            Next
        End If
    End Sub
    ''' <summary>
    ''' Collects folders only. Descendant folders are always added, while a folder in the view or
    ''' selection is itself added only when IncludeTop is True. Files are ignored and cFilesCol is
    ''' left untouched.
    ''' </summary>
    Sub GetAllFoldersToCollectionRecurse(ByVal SearchSelected As Boolean, Optional IncludeTop As Boolean = False)
        On Error Resume Next
        Dim i As Integer
        Dim iFName, iFile As String
        ScanResponse = ScanFilesResponse.Accepted
        cFoldersCol.Clear()
        RaiseEvent Connection(Connections.ListingItems, "", 0)
        If SearchSelected Then
            For i = 0 To explorerBrowser.SelectedItems.Count - 1
                If IsFolder(explorerBrowser.SelectedItems.Item(i).ParsingName) Then
                    If IncludeTop Then
                        cFoldersCol.Add(explorerBrowser.SelectedItems.Item(i).ParsingName, Nothing, Nothing, Nothing)
                    End If
                    For Each iFName In My.Computer.FileSystem.GetDirectories(explorerBrowser.SelectedItems.Item(i).ParsingName, FileIO.SearchOption.SearchAllSubDirectories)
                        cFoldersCol.Add(iFName, Nothing, Nothing, Nothing)
                        ValraBex.SoftFunctions.EventDo()
                        If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
                    Next
                End If
            Next
        Else
            For i = 0 To explorerBrowser.Items.Count - 1
                If IsFolder(explorerBrowser.Items.Item(i).ParsingName) Then
                    If IncludeTop Then
                        cFoldersCol.Add(explorerBrowser.Items.Item(i).ParsingName, Nothing, Nothing, Nothing)
                    End If
                    For Each iFile In My.Computer.FileSystem.GetDirectories(explorerBrowser.Items.Item(i).ParsingName, FileIO.SearchOption.SearchAllSubDirectories)
                        cFoldersCol.Add(iFile, Nothing, Nothing, Nothing)
                        ValraBex.SoftFunctions.EventDo()
                        If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
                    Next
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Collects files only, recursing into folders. With GetOnlyFromSelFolders True, files chosen
    ''' directly are skipped and only files found under folders are taken. cFoldersCol is left
    ''' untouched.
    ''' </summary>
    Sub GetAllOnlyFilesToCollectionRecurse(ByVal SearchSelected As Boolean, ByVal GetOnlyFromSelFolders As Boolean)
        On Error Resume Next
        Dim i As Integer
        Dim iFName, iFile As String
        ScanResponse = ScanFilesResponse.Accepted
        cFilesCol.Clear()
        RaiseEvent Connection(Connections.ListingItems, "", 0)
        If SearchSelected Then
            For i = 0 To explorerBrowser.SelectedItems.Count - 1
                If IsFolder(explorerBrowser.SelectedItems.Item(i).ParsingName) Then
                    For Each iFName In My.Computer.FileSystem.GetFiles(explorerBrowser.SelectedItems.Item(i).ParsingName, FileIO.SearchOption.SearchAllSubDirectories)
                        cFilesCol.Add(iFName, Nothing, Nothing, Nothing)
                        ValraBex.SoftFunctions.EventDo()
                        If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
                    Next
                Else
                    If Not GetOnlyFromSelFolders Then
                        cFilesCol.Add(explorerBrowser.SelectedItems.Item(i).ParsingName, Nothing, Nothing, Nothing)
                        ValraBex.SoftFunctions.EventDo()
                        If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
                    End If
                End If
            Next
        Else
            For i = 0 To explorerBrowser.Items.Count - 1
                If IsFolder(explorerBrowser.Items.Item(i).ParsingName) Then
                    For Each iFile In My.Computer.FileSystem.GetFiles(explorerBrowser.Items.Item(i).ParsingName, FileIO.SearchOption.SearchAllSubDirectories)
                        cFilesCol.Add(iFile, Nothing, Nothing, Nothing)
                        ValraBex.SoftFunctions.EventDo()
                        If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
                    Next
                Else
                    If Not GetOnlyFromSelFolders Then
                        cFilesCol.Add(explorerBrowser.Items.Item(i).ParsingName, Nothing, Nothing, Nothing)
                        ValraBex.SoftFunctions.EventDo()
                        If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
                    End If
                End If
            Next
        End If
    End Sub

    Sub GetAllOnlyFilesToCollectionRecurse_ShellObject(ByVal SearchSelected As Boolean, ByVal GetOnlyFromSelFolders As Boolean)
        On Error Resume Next
        Dim i As Integer
        Dim iFName, iFile As String
        Dim she As Microsoft.WindowsAPICodePack.Shell.ShellObject
        Dim bsc As Helper.ShellFileInfo
        ScanResponse = ScanFilesResponse.Accepted
        cFilesCol.Clear()
        RaiseEvent Connection(Connections.ListingItems, "", 0)
        If SearchSelected Then
            For i = 0 To explorerBrowser.SelectedItems.Count - 1
                she = Microsoft.WindowsAPICodePack.Shell.ShellObject.FromParsingName(explorerBrowser.SelectedItems.Item(i).ParsingName)
                bsc = ConvertToBSC(she)
                ' ConvertToBSC marks .zip and .tar as IsFolder with IsZip, so this test keeps
                ' archives as single entries instead of enumerating into them. Both operands of
                ' And are always evaluated.
                If bsc.IsFolder And Not bsc.IsZip Then
                    For Each iFName In My.Computer.FileSystem.GetFiles(bsc.Path, FileIO.SearchOption.SearchAllSubDirectories)
                        she = Microsoft.WindowsAPICodePack.Shell.ShellObject.FromParsingName(iFName)
                        bsc = ConvertToBSC(she)
                        ' In the _ShellObject variants, cFilesCol receives Helper.ShellFileInfo
                        ' entries, while the other collectors add path strings. Consumers of
                        ' cFilesCol must know which method filled it last.
                        cFilesCol.Add(bsc, Nothing, Nothing, Nothing)
                        ValraBex.SoftFunctions.EventDo()
                        If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
                    Next
                Else
                    If Not GetOnlyFromSelFolders Then
                        cFilesCol.Add(bsc, Nothing, Nothing, Nothing)
                        ValraBex.SoftFunctions.EventDo()
                        If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
                    End If
                End If
            Next
        Else
            For i = 0 To explorerBrowser.Items.Count - 1
                she = Microsoft.WindowsAPICodePack.Shell.ShellObject.FromParsingName(explorerBrowser.Items(i).ParsingName)
                bsc = ConvertToBSC(she)
                If bsc.IsFolder And Not bsc.IsZip Then
                    For Each iFile In My.Computer.FileSystem.GetFiles(bsc.Path, FileIO.SearchOption.SearchAllSubDirectories)
                        she = Microsoft.WindowsAPICodePack.Shell.ShellObject.FromParsingName(iFile)
                        bsc = ConvertToBSC(she)
                        cFilesCol.Add(bsc, Nothing, Nothing, Nothing)
                        ValraBex.SoftFunctions.EventDo()
                        If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
                    Next
                Else
                    If Not GetOnlyFromSelFolders Then
                        cFilesCol.Add(bsc, Nothing, Nothing, Nothing)
                        ValraBex.SoftFunctions.EventDo()
                        If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
                    End If
                End If
            Next
        End If
    End Sub
    Sub GetAllOnlyFilesToCollectionNoRecurse(ByVal SearchSelected As Boolean)
        On Error Resume Next
        Dim i As Integer
        ScanResponse = ScanFilesResponse.Accepted
        cFilesCol.Clear()
        RaiseEvent Connection(Connections.ListingItems, "", 0)
        If SearchSelected Then
            For i = 0 To explorerBrowser.SelectedItems.Count - 1
                If Not IsFolder(explorerBrowser.SelectedItems.Item(i).ParsingName) Then
                    cFilesCol.Add(explorerBrowser.SelectedItems.Item(i).ParsingName, Nothing, Nothing, Nothing)
                End If
            Next
        Else
            For i = 0 To explorerBrowser.Items.Count - 1
                If Not IsFolder(explorerBrowser.Items.Item(i).ParsingName) Then
                    cFilesCol.Add(explorerBrowser.Items.Item(i).ParsingName, Nothing, Nothing, Nothing)
                End If
            Next
        End If
    End Sub
    Sub GetAllFoldersToCollectionNoRecurse(ByVal SearchSelected As Boolean)
        On Error Resume Next
        Dim i As Integer
        ScanResponse = ScanFilesResponse.Accepted
        cFoldersCol.Clear()
        RaiseEvent Connection(Connections.ListingItems, "", 0)
        If SearchSelected Then
            For i = 0 To explorerBrowser.SelectedItems.Count - 1
                If IsFolder(explorerBrowser.SelectedItems.Item(i).ParsingName) Then
                    cFoldersCol.Add(explorerBrowser.SelectedItems.Item(i).ParsingName, Nothing, Nothing, Nothing)
                End If
            Next
        Else
            For i = 0 To explorerBrowser.Items.Count - 1
                If IsFolder(explorerBrowser.Items.Item(i).ParsingName) Then
                    cFoldersCol.Add(explorerBrowser.Items.Item(i).ParsingName, Nothing, Nothing, Nothing)
                End If
            Next
        End If
    End Sub
    Sub GetFilesToCollectionNoRecurseWildcards(ByVal SearchSelected As Boolean, ByVal Wildcards As String)
        On Error Resume Next
        Dim i As Integer
        ScanResponse = ScanFilesResponse.Accepted
        cFilesCol.Clear()
        RaiseEvent Connection(Connections.ListingItems, "", 0)
        If SearchSelected Then
            For i = 0 To explorerBrowser.SelectedItems.Count - 1
                If Not IsFolder(explorerBrowser.SelectedItems.Item(i).ParsingName) Then
                    ' The extension is matched as a case-insensitive substring of Wildcards, so
                    ' with "*.jpg;*.png" a file "a.JPG" matches. A file without extension is left
                    ' out.
                    If System.IO.Path.HasExtension(explorerBrowser.SelectedItems.Item(i).ParsingName) AndAlso InStr(Wildcards, System.IO.Path.GetExtension(explorerBrowser.SelectedItems.Item(i).ParsingName), CompareMethod.Text) > 0 Then
                        cFilesCol.Add(explorerBrowser.SelectedItems.Item(i).ParsingName, Nothing, Nothing, Nothing)
                    End If
                End If
            Next
        Else
            For i = 0 To explorerBrowser.Items.Count - 1
                If Not IsFolder(explorerBrowser.Items.Item(i).ParsingName) Then
                    If System.IO.Path.HasExtension(explorerBrowser.Items.Item(i).ParsingName) AndAlso InStr(Wildcards, System.IO.Path.GetExtension(explorerBrowser.Items.Item(i).ParsingName), CompareMethod.Text) > 0 Then
                        cFilesCol.Add(explorerBrowser.Items.Item(i).ParsingName, Nothing, Nothing, Nothing)
                    End If
                End If
            Next
        End If
    End Sub
    Sub GetAllOnlyFilesAsIsNoRecurseChecked()
        On Error Resume Next
        ScanResponse = ScanFilesResponse.Accepted
        cFilesCol.Clear()
        RaiseEvent Connection(Connections.ListingItems, "", 0)
    End Sub
    ''' <summary>
    ''' Collects items as they are, with folders as single entries, into cFilesCol. With
    ''' CheckPermissions, ActionLogTable is cleared first and an item is kept only when
    ''' Files.Action.CheckActionStatus accepts it for Akcja.
    ''' </summary>
    Sub GetAllFilesAsIsNoRecurse(ByVal SearchSelected As Boolean, Optional ByVal CheckPermissions As Boolean = False, Optional ByVal Akcja As GaltaRel.Files.Action.pribenixCopyMethod = Files.Action.pribenixCopyMethod.sNone)
        On Error Resume Next
        Dim i As Integer
        ScanResponse = ScanFilesResponse.Accepted
        cFilesCol.Clear()
        RaiseEvent Connection(Connections.ListingItems, "", 0)
        If CheckPermissions Then
            Files.Action.ActionLogTable.Rows.Clear()
        End If
        If SearchSelected Then
            For i = 0 To explorerBrowser.SelectedItems.Count - 1
                ValraBex.SoftFunctions.EventDo()
                If CheckPermissions Then
                    If Files.Action.CheckActionStatus(explorerBrowser.SelectedItems.Item(i).ParsingName, Akcja, IsFolder(explorerBrowser.SelectedItems.Item(i).ParsingName)) Then
                        cFilesCol.Add(explorerBrowser.SelectedItems.Item(i).ParsingName, Nothing, Nothing, Nothing)
                    End If
                Else
                    cFilesCol.Add(explorerBrowser.SelectedItems.Item(i).ParsingName, Nothing, Nothing, Nothing)
                End If
                If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
            Next
        Else
            For i = 0 To explorerBrowser.Items.Count - 1
                ValraBex.SoftFunctions.EventDo()
                If CheckPermissions Then
                    If Files.Action.CheckActionStatus(explorerBrowser.Items.Item(i).ParsingName, Akcja, IsFolder(explorerBrowser.Items.Item(i).ParsingName)) Then
                        cFilesCol.Add(explorerBrowser.Items.Item(i).ParsingName, Nothing, Nothing, Nothing)
                    End If
                Else
                    cFilesCol.Add(explorerBrowser.Items.Item(i).ParsingName, Nothing, Nothing, Nothing)
                End If
                If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
            Next
        End If
    End Sub
    ''' <summary>
    ''' For each folder, the folder itself is added first, then all its descendant folders, then all
    ''' its files. Every folder in cFilesCol therefore precedes the files under it.
    ''' </summary>
    Sub GetAllFilesAsIsRecurse(ByVal SearchSelected As Boolean)
        On Error Resume Next
        Dim i As Integer
        Dim iDName, iFName, iFile As String
        ScanResponse = ScanFilesResponse.Accepted
        cFilesCol.Clear()
        RaiseEvent Connection(Connections.ListingItems, "", 0)
        If SearchSelected Then
            For i = 0 To explorerBrowser.SelectedItems.Count - 1
                If IsFolder(explorerBrowser.SelectedItems.Item(i).ParsingName) Then
                    cFilesCol.Add(explorerBrowser.SelectedItems.Item(i).ParsingName, Nothing, Nothing, Nothing)
                    For Each iDName In My.Computer.FileSystem.GetDirectories(explorerBrowser.SelectedItems.Item(i).ParsingName, FileIO.SearchOption.SearchAllSubDirectories)
                        ValraBex.SoftFunctions.EventDo()
                        cFilesCol.Add(iDName, Nothing, Nothing, Nothing)
                        If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
                    Next
                    For Each iFName In My.Computer.FileSystem.GetFiles(explorerBrowser.SelectedItems.Item(i).ParsingName, FileIO.SearchOption.SearchAllSubDirectories)
                        ValraBex.SoftFunctions.EventDo()
                        cFilesCol.Add(iFName, Nothing, Nothing, Nothing)
                        If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
                    Next
                Else
                    cFilesCol.Add(explorerBrowser.SelectedItems.Item(i).ParsingName, Nothing, Nothing, Nothing)
                    ValraBex.SoftFunctions.EventDo()
                    If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
                End If
            Next
        Else
            For i = 0 To explorerBrowser.Items.Count - 1
                If IsFolder(explorerBrowser.Items.Item(i).ParsingName) Then
                    cFilesCol.Add(explorerBrowser.Items.Item(i).ParsingName, Nothing, Nothing, Nothing)
                    For Each iDName In My.Computer.FileSystem.GetDirectories(explorerBrowser.Items.Item(i).ParsingName, FileIO.SearchOption.SearchAllSubDirectories)
                        ValraBex.SoftFunctions.EventDo()
                        cFilesCol.Add(iDName, Nothing, Nothing, Nothing)
                        If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
                    Next
                    For Each iFile In My.Computer.FileSystem.GetFiles(explorerBrowser.Items.Item(i).ParsingName, FileIO.SearchOption.SearchAllSubDirectories)
                        ValraBex.SoftFunctions.EventDo()
                        cFilesCol.Add(iFile, Nothing, Nothing, Nothing)
                        If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
                    Next
                Else
                    cFilesCol.Add(explorerBrowser.Items.Item(i).ParsingName, Nothing, Nothing, Nothing)
                    ValraBex.SoftFunctions.EventDo()
                    If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
                End If
            Next
        End If
    End Sub

    Sub GetAllFilesAsIsRecurse_ShellObject(ByVal SearchSelected As Boolean)
        On Error Resume Next
        Dim i As Integer
        Dim iDName, iFName, iFile As String
        Dim she As Microsoft.WindowsAPICodePack.Shell.ShellObject
        Dim bsc As Helper.ShellFileInfo
        ScanResponse = ScanFilesResponse.Accepted
        cFilesCol.Clear()
        RaiseEvent Connection(Connections.ListingItems, "", 0)
        If SearchSelected Then
            For i = 0 To explorerBrowser.SelectedItems.Count - 1
                she = Microsoft.WindowsAPICodePack.Shell.ShellObject.FromParsingName(explorerBrowser.SelectedItems.Item(i).ParsingName)
                bsc = ConvertToBSC(she)
                ' Archives, which ConvertToBSC marks IsZip, are added as single entries and not
                ' enumerated.
                If Not bsc.IsZip And bsc.IsFolder Then
                    cFilesCol.Add(bsc, Nothing, Nothing, Nothing)
                    For Each iDName In My.Computer.FileSystem.GetDirectories(bsc.Path, FileIO.SearchOption.SearchAllSubDirectories)
                        she = Microsoft.WindowsAPICodePack.Shell.ShellObject.FromParsingName(iDName)
                        bsc = ConvertToBSC(she)
                        ValraBex.SoftFunctions.EventDo()
                        cFilesCol.Add(bsc, Nothing, Nothing, Nothing)
                        If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
                    Next
                    For Each iFName In My.Computer.FileSystem.GetFiles(explorerBrowser.SelectedItems.Item(i).ParsingName, FileIO.SearchOption.SearchAllSubDirectories)
                        she = Microsoft.WindowsAPICodePack.Shell.ShellObject.FromParsingName(iFName)
                        bsc = ConvertToBSC(she)
                        ValraBex.SoftFunctions.EventDo()
                        cFilesCol.Add(bsc, Nothing, Nothing, Nothing)
                        If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
                    Next
                Else
                    cFilesCol.Add(bsc, Nothing, Nothing, Nothing)
                    ValraBex.SoftFunctions.EventDo()
                    If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
                End If
            Next
        Else
            For i = 0 To explorerBrowser.Items.Count - 1
                she = Microsoft.WindowsAPICodePack.Shell.ShellObject.FromParsingName(explorerBrowser.Items.Item(i).ParsingName)
                bsc = ConvertToBSC(she)
                If Not bsc.IsZip And bsc.IsFolder Then
                    cFilesCol.Add(bsc, Nothing, Nothing, Nothing)
                    For Each iDName In My.Computer.FileSystem.GetDirectories(bsc.Path, FileIO.SearchOption.SearchAllSubDirectories)
                        she = Microsoft.WindowsAPICodePack.Shell.ShellObject.FromParsingName(iDName)
                        bsc = ConvertToBSC(she)
                        ValraBex.SoftFunctions.EventDo()
                        cFilesCol.Add(bsc, Nothing, Nothing, Nothing)
                        If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
                    Next
                    For Each iFile In My.Computer.FileSystem.GetFiles(explorerBrowser.Items.Item(i).ParsingName, FileIO.SearchOption.SearchAllSubDirectories)
                        she = Microsoft.WindowsAPICodePack.Shell.ShellObject.FromParsingName(iFile)
                        bsc = ConvertToBSC(she)
                        ValraBex.SoftFunctions.EventDo()
                        cFilesCol.Add(bsc, Nothing, Nothing, Nothing)
                        If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
                    Next
                Else
                    cFilesCol.Add(bsc, Nothing, Nothing, Nothing)
                    ValraBex.SoftFunctions.EventDo()
                    If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub
                End If
            Next
        End If
    End Sub
    Sub GetCheckedFolders()
        On Error Resume Next
        cFoldersCol.Clear()
        RaiseEvent Connection(Connections.ListingItems, "", 0)
    End Sub
    Sub ListingFiles(ByVal SelectedTylko As Boolean)
        On Error Resume Next
        Dim i As Integer
        Dim dir1 As IO.DirectoryInfo
        Dim dir2 As IO.DirectoryInfo
        Dim dfiles() As IO.FileInfo
        Dim dfile As IO.FileInfo
        ScanResponse = ScanFilesResponse.Accepted
        ' ProgresOn is paired with ProgresOff at Tu, and every path through this method reaches
        ' Tu.
        RaiseEvent Connection(Connections.ListingItems, FolderPathName, 0)
        RaiseEvent Connection(Connections.ProgresOn, FolderPathName, 0)
        If SelectedTylko Then
            For i = 0 To explorerBrowser.SelectedItems.Count - 1
                ValraBex.SoftFunctions.EventDo()
                If ScanResponse = ScanFilesResponse.Aborted Then Exit For
                ' A selected file is listed itself and a selected folder by its files.
                If Not IsFolder(explorerBrowser.SelectedItems.Item(i).ParsingName) Then
                    RaiseEvent ListFiles(explorerBrowser.SelectedItems.Item(i).ParsingName, False)
                Else
                    dir1 = New IO.DirectoryInfo(explorerBrowser.SelectedItems.Item(i).ParsingName)
                    dfiles = dir1.GetFiles()
                    For Each dfile In dfiles
                        ValraBex.SoftFunctions.EventDo()
                        ' GoTo leaves both the inner and the outer loop at once and lands on Tu,
                        ' so ProgresOff is still raised. Exit For would only leave the inner loop.
                        If ScanResponse = ScanFilesResponse.Aborted Then GoTo Tu
                        RaiseEvent ListFiles(dfile.FullName, False)
                    Next
                End If
            Next
        Else
            dir2 = New IO.DirectoryInfo(LastShellInfo.ParsingName)
            dfiles = dir2.GetFiles()
            For Each dfile In dfiles
                ValraBex.SoftFunctions.EventDo()
                If ScanResponse = ScanFilesResponse.Aborted Then Exit For
                RaiseEvent ListFiles(dfile.FullName, False)
            Next
        End If
Tu:     RaiseEvent Connection(Connections.ProgresOff, "", 0)
        RaiseEvent Informacja(BarInfoTypes.Information, "", "")
        ' Reset after finishing, so an abort used to stop this listing does not stop the next
        ' scan.
        ScanResponse = ScanFilesResponse.Accepted
    End Sub
    Sub ListingFolderItems(ByVal SelectedTylko As Boolean)
        On Error Resume Next
        Dim i As Integer

        RaiseEvent Connection(Connections.ListingItems, "", 0)
        For i = 0 To explorerBrowser.SelectedItems.Count - 1
            ' ScanResponse is not reset in this method, so a value still Aborted from an earlier
            ' scan ends the loop before the first item.
            If ScanResponse = ScanFilesResponse.Aborted Then Exit Sub

            If IsFolder(explorerBrowser.SelectedItems.Item(i).ParsingName) Then
                ' The second argument is True for folders and False for items IsFolder rejects,
                ' as ListingFiles gives False for files.
                RaiseEvent ListFiles(explorerBrowser.SelectedItems.Item(i).ParsingName, True)
            Else
                RaiseEvent ListFiles(explorerBrowser.SelectedItems.Item(i).ParsingName, False)
            End If
        Next
    End Sub
    Private Function ConvertToBSC(ByVal she As Microsoft.WindowsAPICodePack.Shell.ShellObject) As Helper.ShellFileInfo
        ' Under On Error Resume Next, a failing property read, such as an item with no
        ' FileAttributes value, leaves that field at its default while the remaining fields are
        ' still filled.
        On Error Resume Next
        Dim bsc As Helper.ShellFileInfo
        Dim newinfoDriv As System.IO.DriveInfo
        Dim newinfoDir As System.IO.DirectoryInfo
        Dim newinfoFile As System.IO.FileInfo
        bsc = New Helper.ShellFileInfo
        bsc.Path = she.ParsingName
        bsc.Pidl = IntPtr.Zero
        If System.IO.Path.HasExtension(she.ParsingName) Then
            ' Any item with extension .zip or .tar counts as a folder with IsZip set, whatever its
            ' attributes.
            Select Case she.Properties.System.FileExtension.Value.ToLower
                Case ".zip", ".tar"
                    bsc.IsFolder = True
                    bsc.IsZip = True
                Case Else
                    ' FileAttributes is masked with the Directory flag, so a value of 16 or 48
                    ' gives True and 32 gives False. Items without an extension take the same test
                    ' below.
                    bsc.IsFolder = CBool(CLng(she.Properties.System.FileAttributes.Value) And CLng(System.IO.FileAttributes.Directory))
            End Select
        Else
            bsc.IsFolder = CBool(CLng(she.Properties.System.FileAttributes.Value) And CLng(System.IO.FileAttributes.Directory))
        End If
        bsc.IsHidden = CBool(CLng(she.Properties.System.FileAttributes.Value) And CLng(System.IO.FileAttributes.Hidden))
        bsc.SystemFile = CBool(CLng(she.Properties.System.FileAttributes.Value) And CLng(System.IO.FileAttributes.System))

        ' A three-character path ending in ":\", such as "C:\", marks a drive root. "C:\Temp" or a
        ' UNC share root does not.
        If bsc.Path.Length = 3 Then
            If bsc.Path.EndsWith(":\") Then bsc.IsDisk = True
        End If
        bsc.Data3 = she.Properties.System.ItemTypeText.Value

        bsc.DisplayName = she.Name
        If bsc.IsDisk Then
            newinfoDriv = New System.IO.DriveInfo(bsc.Path)
            ' Data2 holds a DriveInfo, DirectoryInfo or FileInfo depending on the branch, so
            ' readers must check its type. Drives get Attribute Device.
            bsc.Data2 = newinfoDriv
            bsc.Attribute = IO.FileAttributes.Device
            If newinfoDriv.IsReady Then
                bsc.DisplayName = she.Name
                SystemProcs.SystemImageListManager.IconIndexFromFileAttr(bsc.Path, True)
            End If
        ElseIf bsc.IsFolder Then
            newinfoDir = New System.IO.DirectoryInfo(bsc.Path)
            bsc.Data2 = newinfoDir
            bsc.Attribute = newinfoDir.Attributes
        Else
            newinfoFile = New System.IO.FileInfo(bsc.Path)
            bsc.Data2 = newinfoFile
            bsc.Attribute = newinfoFile.Attributes
        End If
        ' Data1 receives the system image list icon index for the path.
        bsc.Data1 = SystemProcs.SystemImageListManager.IconIndexFromFileAttr(bsc.Path, True)

        Return bsc
    End Function
    Private Sub explorerBrowser_NavigationComplete(ByVal sender As Object, ByVal e As Microsoft.WindowsAPICodePack.Controls.NavigationCompleteEventArgs) Handles explorerBrowser.NavigationComplete
        On Error Resume Next
        ' LastShellInfo is set only here and stays Nothing until the first navigation completes.
        ' FolderPathName, GoUp, Refresh, NewFolder, Shortcut, Deleting, DriveInfoStat and
        ' ListingFiles all read it.
        LastShellInfo = e.NewLocation
        ' Parsing names starting with "::{" are CLSID-based shell locations with no file-system
        ' path, so the display name is sent instead. Data2 is -1 in both branches.
        If e.NewLocation.ParsingName.StartsWith("::{") Then
            'folder specjalny
            RaiseEvent Connection(Connections.AfterFolderChanged, e.NewLocation.Name, -1)
        Else
            RaiseEvent Connection(Connections.AfterFolderChanged, e.NewLocation.ParsingName, -1)
        End If
    End Sub
    Private Sub explorerBrowser_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles explorerBrowser.SelectionChanged
        On Error Resume Next
        RaiseEvent GetGui()
        ' GetGui is always raised first. NowSource follows only when LetsGo is True, and carries
        ' the property default when nothing is selected.
        If LetsGo Then RaiseEvent NowSource(False, CurrentSelectedShellInfo)
    End Sub
    Private Sub explorerBrowser_ViewEnumerationComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles explorerBrowser.ViewEnumerationComplete
        ' Runs after each view enumeration, so the item counts in the drive line reflect the newly
        ' listed folder.
        Call DriveInfoStat()
    End Sub
    Private Sub explorerBrowser_ViewSelectedItemChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles explorerBrowser.ViewSelectedItemChanged
    End Sub
End Class
