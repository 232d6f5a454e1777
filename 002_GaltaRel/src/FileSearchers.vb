' Walks folder trees with the Win32 FindFirstFileW, FindNextFile and FindClose calls and delivers
' each matching entry in the way OutputStyle picks: FoundFile events, full paths in cFilesCol and
' cFoldersCol, a running byte total, or numbered values written through SaveStrVal. Init or the
' property setters fix the pattern, start folder, subfolder flag and style, and FindFiles then
' resets the counters and hands the start folder to one recursive walker per style. Each walker
' lists Folder with the pattern, then lists it again with "*.*" and recurses into every directory,
' checking ScanResponse after each entry so that an abort unwinds the whole recursion. The walkers
' share the counters, inProgress, the m_iRecCount depth and Ticker, which paces RaiseMyEvent
' calls. SortCollection and SearchNextPrev work on the produced lists, either sorting them or
' stepping to a neighbouring file or folder. Option Compare Text makes the = and InStr tests here
' ignore case unless a call passes CompareMethod.Binary.
Option Compare Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports ValraBex
Imports GaltaRel.Files
''' <summary>
''' One instance holds a single set of counters, flags and settings that all of its walkers update,
''' so one instance runs one search at a time; the result lists are read as cFilesCol and
''' cFoldersCol rather than through members of the instance.
''' </summary>
Public Class FileSearchers
#Region "Declarations"
    Private Const MAX_LENGTH As Short = 512
    ''' <summary>
    ''' Returns a search handle as Integer and fills lpFindFileData with the first match. Every
    ''' walker reads that first record only when the handle is above zero.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function FindFirstFileW(ByVal filename As String, <Out()> ByRef lpFindFileData As SystemCommons.WIN32_FIND_DATA) As Integer
    End Function
    ''' <summary>
    ''' Moves the handle to the next entry and refills the same structure, returning nonzero while
    ''' entries remain; the walkers use the result directly as their loop condition.
    ''' </summary>
    <DllImport("kernel32", EntryPoint:="FindNextFileW", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
    Private Shared Function FindNextFile(ByVal hFindFile As Integer, ByRef lpFindFileData As SystemCommons.WIN32_FIND_DATA) As Integer
    End Function
    ''' <summary>
    ''' Releases a handle from FindFirstFileW. Each walker closes the pattern handle before it opens
    ''' the "*.*" handle for subfolders, and closes the current handle again on its abort path.
    ''' </summary>
    <DllImport("kernel32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
    Private Shared Function FindClose(ByVal hFindFile As Integer) As Integer
    End Function
    ''' <summary>
    ''' True while a run is active. The event, names-only and size walkers leave at once when it is
    ''' False, every abort path clears it, and changing OutputStyle clears it too.
    ''' </summary>
    Private inProgress As Boolean
    Private Ac As Integer
    ''' <summary>
    ''' Recursion depth for the event, names-only and size walkers. Each call adds one on entry and
    ''' its caller subtracts one after the call returns, so only the outermost call sees 1 at its
    ''' end. Example: the root enters (1), a child enters (2), the root subtracts after the child
    ''' returns (1), and the root then finishes the run.
    ''' </summary>
    Private m_iRecCount As Integer
    ''' <summary>
    ''' Extension of the latest entry from Path.GetExtension, passed by SetFiledataW32 as
    ''' FoundFile's vExt.
    ''' </summary>
    Private CurrExt As String
    Private m_bIncludeSubfolders As Boolean
    ''' <summary>
    ''' Set from Init's IncludeHidden and IncludeSystem. Of the shown methods, only SetFiledataW32
    ''' reads them to keep or drop entries.
    ''' </summary>
    Private bHidden As Boolean
    Private bSystem As Boolean
    ''' <summary>
    ''' Verdict for one entry in SetFiledataW32. The System test runs after the Hidden test, so an
    ''' entry that is both is decided by bSystem alone: with bHidden False and bSystem True, such an
    ''' entry is kept.
    ''' </summary>
    Private Allowed As Boolean
    ''' <summary>
    ''' How the counters are kept depends on the walker. The event and size walkers add one per
    ''' entry, the collection walkers copy cFilesCol.Count or cFoldersCol.Count, and
    ''' FindFilesTextOut also uses FilesCount as the number in each written key.
    ''' </summary>
    Private FilesCount As Integer
    Private FoldersCount As Integer
    Private m_osOutputStyle As EFileFinderOutputStyle
    Private m_sStartPath As String 'This is the path where the search should begin
    ''' <summary>
    ''' Joined to each folder for the first listing only, and Init makes sure it contains a "*". The
    ''' subfolder listings use "*.*" instead, so folders are entered whether or not their names
    ''' match.
    ''' </summary>
    Private m_sFilePattern As String
    <DllImport("shlwapi", EntryPoint:="PathIsDirectoryA", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
    Private Shared Function PathIsDirectory(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef pszPath As String) As Integer
    End Function
    ''' <summary>
    ''' Whether the latest entry is a folder, found by IsFolder on its full path; passed as
    ''' FoundFile's IsFolder argument.
    ''' </summary>
    Private FolderFile As Boolean
    ''' <summary>
    ''' Paces RaiseMyEvent in the per-file loops. It rises by one per FindNextFile record and is
    ''' reset when it reaches 6, so the call comes on every sixth record. FindFiles zeroes it, and
    ''' the subfolder loops call RaiseMyEvent on every record regardless.
    ''' </summary>
    Private Ticker As Byte
#End Region

#Region "Events"
    ''' <summary>
    ''' SetFiledataW32 raises it with attributes, size, times and the shell type name.
    ''' ListFilesNamesOnly raises it with attributes 0, size zero, dates Nothing and an empty
    ''' description, so handlers must not rely on those fields in that style.
    ''' </summary>
    Public Event FoundFile(ByRef FileName As String, vAtrib As System.IO.FileAttributes, ByRef vSize As Decimal, vDateModified As Date, vDateAccessed As Date, vDateCreated As Date, ByRef vExt As String, ByRef vDescription As String, ByRef IsFolder As Boolean) 'A file was discovered
    Public Event SearchingDirectory(ByRef Path As String) 'A directory has just been entered
    Public Event DirectorySearched(ByRef Path As String) 'A directory has just been searched
    ''' <summary>
    ''' Raised by the event, names-only and size walkers: once by the outermost call when a run
    ''' completes, and on an abort by each active level as it unwinds. The collection and text
    ''' walkers never raise it; for them, FindFiles returning marks the end.
    ''' </summary>
    Public Event SFinished() 'The search completed
#End Region

#Region "Enums"
    ''' <summary>
    ''' SearchNextPrev branches on these members. p_current matches no Case there, so SearchNextPrev
    ''' returns an empty string for it.
    ''' </summary>
    Public Enum Directions As Byte
        p_previous = 3
        p_next = 4
        p_shuffle = 7
        p_current = 10
        p_first = 11
    End Enum
    ''' <summary>
    ''' FindFiles picks one walker per member. A new instance starts with the zero member,
    ''' eFileFinderOutputStyle_UseEvents.
    ''' </summary>
    Public Enum EFileFinderOutputStyle As Integer
        eFileFinderOutputStyle_UseEvents
        ''' <summary>
        ''' Every non-dot match of the pattern, folders included, goes to cFilesCol; cFoldersCol is
        ''' cleared but not filled.
        ''' </summary>
        FillFilesFoldersCollection
        FillFilesFoldersDividedCollection
        ''' <summary>
        ''' Only entries that IsFolder rejects and that contain the pattern text are kept; FindFiles
        ''' clears the list only when ResetData is True.
        ''' </summary>
        FillFilesOnlyCollection
        FillFoldersOnlyCollection
        ''' <summary>
        ''' Adds up the sizes of non-directory matches into FileSizes and counts them; FoundFile is
        ''' not raised.
        ''' </summary>
        GetFileSizes
        ''' <summary>
        ''' Writes each file path through SaveStrVal under a numbered name instead of filling a
        ''' collection.
        ''' </summary>
        ListOfFiles
        ListFilesNamesOnly
        ''' <summary>
        ''' Keeps files whose name exactly equals the name part of ActionState.ReturnString.
        ''' </summary>
        FillSpecificFilesOnlyCollection
    End Enum
#End Region
    ''' <summary>
    ''' Byte total for the run. Init zeroes it but FindFiles does not, so several FindFiles calls
    ''' after one Init keep adding to it.
    ''' </summary>
    Private CurFileSizes As Decimal
    ''' <summary>
    ''' Size of the latest entry, 0 for folders, passed as FoundFile's vSize.
    ''' </summary>
    Private CurrSize As Decimal
    Private BytProcessId As Byte
    Public Property ProcessId As Byte
        Get
            On Error Resume Next
            Return BytProcessId
        End Get
        Set(value As Byte)
            On Error Resume Next
            BytProcessId = value
        End Set
    End Property
    Public ReadOnly Property FileSizes As Decimal
        Get
            On Error Resume Next
            Return CurFileSizes
        End Get
    End Property
    ''' <summary>
    ''' Both counters together. Styles that fill only one counter make this equal to that counter.
    ''' </summary>
    Public ReadOnly Property TotalFoundCount As Integer
        Get
            On Error Resume Next
            Return FilesCount + FoldersCount
        End Get
    End Property
    ''' <summary>
    ''' A caller can preset FilesCount. With FindFiles(False) the count continues from that value,
    ''' and FindFilesTextOut numbers its keys from it.
    ''' </summary>
    Public Property CountFiles As Integer
        Get
            On Error Resume Next
            Return FilesCount
        End Get
        Set(value As Integer)
            On Error Resume Next
            FilesCount = value
        End Set
    End Property
    Public ReadOnly Property CountFolders As Integer
        Get
            On Error Resume Next
            Return FoldersCount
        End Get
    End Property
    Public Property FilePattern As String
        Get
            On Error Resume Next
            Return m_sFilePattern
        End Get
        Set(ByVal Value As String)
            On Error Resume Next
            m_sFilePattern = Value
        End Set
    End Property
    Public Property IncludeSubfolders As Boolean
        Get
            On Error Resume Next
            Return m_bIncludeSubfolders
        End Get
        Set(ByVal Value As Boolean)
            On Error Resume Next
            m_bIncludeSubfolders = Value
        End Set
    End Property

    Public Property OutputStyle As EFileFinderOutputStyle
        Get
            On Error Resume Next
            Return m_osOutputStyle
        End Get
        Set(ByVal Value As EFileFinderOutputStyle)
            On Error Resume Next
            'Don't allow OutputStyle to change in the middle of the search:
            If m_osOutputStyle <> Value Then
                ' The walkers check inProgress only on entry, so running levels finish their
                ' current listings while new levels return at once. The collection and text
                ' walkers do not read inProgress at all.
                inProgress = False
                m_osOutputStyle = Value
            End If
        End Set
    End Property

    Public Property StartPath As String
        Get
            On Error Resume Next
            Return m_sStartPath
        End Get
        Set(ByVal Value As String)
            On Error Resume Next
            m_sStartPath = Value
        End Set
    End Property

    Public ReadOnly Property ProgressStatus As Boolean
        Get
            On Error Resume Next
            Return inProgress
        End Get
    End Property
    ''' <summary>
    ''' Resets state when ResetData is True, then runs the walker for m_osOutputStyle from
    ''' m_sStartPath and returns when that recursion ends. Without a reset, the counters,
    ''' m_iRecCount and inProgress keep their earlier values. FillFilesOnlyCollection then also
    ''' keeps earlier cFilesCol entries, so FindFiles(False) calls with different StartPath values
    ''' gather one list, while the other collection styles clear their lists every time.
    ''' </summary>
    Public Sub FindFiles(Optional ByRef ResetData As Boolean = True)
        On Error Resume Next

        ' Zeroed on every call, reset or not, so RaiseMyEvent pacing restarts with each run.
        Ticker = 0

        'Initialize all important counters and flags:
        If ResetData Then
            FilesCount = 0 'Reset the total count
            FoldersCount = 0 'Reset the total count
            ' The event, names-only and size walkers need this True, since they return at once
            ' when it is False.
            inProgress = True
            ' ScanResponse is the abort signal every walker compares with Aborted. Setting it back
            ' to Accepted lets a new run start after an aborted one.
            ScanResponse = ScanFilesResponse.Accepted
            ' Starting at zero makes the outermost walker call count 1, the value at which it
            ' raises SFinished.
            m_iRecCount = 0
        End If

        If m_osOutputStyle = EFileFinderOutputStyle.eFileFinderOutputStyle_UseEvents Then
            ' Folder is passed ByRef and the walker assigns AddSlash's result to it, so after the
            ' run m_sStartPath holds that result. The same happens for every style below.
            FindFilesInFolderAsync(m_sStartPath)

        ElseIf m_osOutputStyle = EFileFinderOutputStyle.FillFilesFoldersCollection Then
            cFilesCol.Clear()
            cFoldersCol.Clear()
            FindFilesInFolderSync(m_sStartPath)

        ElseIf m_osOutputStyle = EFileFinderOutputStyle.FillFilesFoldersDividedCollection Then
            cFilesCol.Clear()
            cFoldersCol.Clear()
            FindFilesInFolderSyncFF(m_sStartPath)

        ElseIf m_osOutputStyle = EFileFinderOutputStyle.FillFilesOnlyCollection Then
            If ResetData Then cFilesCol.Clear()
            FindFilesInFolderSyncFiles(m_sStartPath)

        ElseIf m_osOutputStyle = EFileFinderOutputStyle.FillFoldersOnlyCollection Then
            cFoldersCol.Clear()
            FindFoldersInSyncFiles(m_sStartPath)

        ElseIf m_osOutputStyle = EFileFinderOutputStyle.GetFileSizes Then
            GetSizesInFolderAsync(m_sStartPath)

        ElseIf m_osOutputStyle = EFileFinderOutputStyle.ListFilesNamesOnly Then
            ListFilesNamesOnly(m_sStartPath)

        ElseIf m_osOutputStyle = EFileFinderOutputStyle.ListOfFiles Then
            FindFilesTextOut(m_sStartPath)

        ElseIf m_osOutputStyle = EFileFinderOutputStyle.FillSpecificFilesOnlyCollection Then
            ' The name searched for comes from ActionState.ReturnString; m_sFilePattern only
            ' narrows the listing in which it is looked for.
            FindSpecificFile(m_sStartPath)

        End If

    End Sub
    ''' <summary>
    ''' Prepares a run without starting it or clearing any list or counter. An empty pattern becomes
    ''' "*.*", and a pattern with no "*" gets one in front: ".mp3" becomes "*.mp3" and "song.mp3"
    ''' becomes "*song.mp3", which FindFirstFileW then matches as an ending. FilePattern is ByRef,
    ''' so the caller's variable is rewritten as well.
    ''' </summary>
    Public Sub Init(ByRef FilePattern As String, ByRef StartPath As String, IncludeSubfolders As Boolean, OutputStyle As EFileFinderOutputStyle, IncludeHidden As Boolean, IncludeSystem As Boolean)
        On Error Resume Next
        ' Len also returns 0 for Nothing, so a Nothing pattern defaults to "*.*" as well.
        If Len(FilePattern) = 0 Or FilePattern = "" Then FilePattern = "*.*"
        If InStr(FilePattern, "*") = 0 Then FilePattern = "*" & FilePattern
        bHidden = IncludeHidden : bSystem = IncludeSystem
        m_sFilePattern = FilePattern
        m_sStartPath = StartPath
        m_bIncludeSubfolders = IncludeSubfolders
        m_osOutputStyle = OutputStyle

        ' Size totals are cleared only here, so FileSizes covers every FindFiles call since the
        ' last Init.
        CurFileSizes = 0
        CurrSize = 0

        ' Setting the flags here lets FindFiles(False) run right after Init without its own reset.
        inProgress = True
        ScanResponse = ScanFilesResponse.Accepted

        BytProcessId = 0
    End Sub

    ''' <summary>
    ''' Empties both result lists and counters and resets ScanResponse. It leaves the settings,
    ''' inProgress and CurFileSizes as they are.
    ''' </summary>
    Public Sub Deinit()
        On Error Resume Next
        cFilesCol.Clear()
        cFoldersCol.Clear()
        ScanResponse = ScanFilesResponse.Accepted
        FilesCount = 0 : FoldersCount = 0
    End Sub

    ''' <summary>
    ''' Turns one find record into a FoundFile event. It skips "." and "..", filters hidden and
    ''' system entries, uses IsFolder on the full path to count the entry as a folder or as a file
    ''' with its size, reads the three times and the shell type name, and raises the event. On Error
    ''' Resume Next skips a failing lookup, leaving that value at its default, and the event still
    ''' fires.
    ''' </summary>
    Private Sub SetFiledataW32(wfd As SystemCommons.WIN32_FIND_DATA, sFolder As String)
        On Error Resume Next
        Dim bCurAtrib As System.IO.FileAttributes
        Dim sFileName As String
        sFileName = wfd.cFileName
        If sFileName = "." Or sFileName = ".." Then
            Exit Sub
        Else
            ' The FileAttributes flags share their bit values with the Win32 attribute field, so
            ' the Hidden and System tests read the record's bits directly.
            bCurAtrib = wfd.dwFileAttributes
            Allowed = True
            If (bCurAtrib And System.IO.FileAttributes.Hidden) <> 0 Then Allowed = bHidden
            If (bCurAtrib And System.IO.FileAttributes.System) <> 0 Then Allowed = bSystem

            If Allowed = True Then
                CurrExt = System.IO.Path.GetExtension(sFileName)

                ' Folder or file is decided by IsFolder on the path, not by the directory bit of
                ' the record as the subfolder loops do.
                FolderFile = IsFolder(sFolder & sFileName)
                If FolderFile Then
                    CurrSize = 0
                    FoldersCount += 1
                Else
                    ' FileSizeWFD joins the two 32-bit halves of the record's size.
                    CurrSize = FileSizeWFD(wfd.nFileSizeHigh, wfd.nFileSizeLow)
                    CurFileSizes += CurrSize
                    FilesCount += 1
                End If
                Dim CreateTimeWFD As Date, AccessTimeWFD As Date, LastWriteTimeWFD As Date
                ' The times come from three separate GetFileInfo calls on the path at this moment,
                ' not from the time fields of the find record.
                LastWriteTimeWFD = My.Computer.FileSystem.GetFileInfo(sFolder & sFileName).LastWriteTime
                AccessTimeWFD = My.Computer.FileSystem.GetFileInfo(sFolder & sFileName).LastAccessTime
                CreateTimeWFD = My.Computer.FileSystem.GetFileInfo(sFolder & sFileName).CreationTime

                Dim lpSHFileInfo As SystemCommons.SHFILEINFO
                lpSHFileInfo = Nothing
                If FolderFile Then
                    ' &H400 requests the type name returned in szTypeName. For files, USEFILEATTRIBUTES is
                    ' added so the shell takes the type from the name and the given attributes
                    ' instead of opening the file.
                    SystemCommons.SHGetFileInfo(sFolder & sFileName, 0, lpSHFileInfo, Marshal.SizeOf(lpSHFileInfo), &H400)
                Else
                    SystemCommons.SHGetFileInfo(sFolder & sFileName, 0, lpSHFileInfo, Marshal.SizeOf(lpSHFileInfo), (SystemCommons.SHGFI.USEFILEATTRIBUTES Or &H400))
                End If

                RaiseEvent FoundFile(sFolder & sFileName, bCurAtrib, CurrSize, LastWriteTimeWFD, AccessTimeWFD, CreateTimeWFD, CurrExt, lpSHFileInfo.szTypeName, FolderFile)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Event walker running on the calling thread. It raises SearchingDirectory, passes each match
    ''' to SetFiledataW32 (which raises FoundFile), raises DirectorySearched, then visits subfolders
    ''' when IncludeSubfolders is set.
    ''' </summary>
    Private Sub FindFilesInFolderAsync(ByRef Folder As String)
        On Error Resume Next
        If Not inProgress Then Exit Sub 'Kill the thing if it's aborted
        Dim hSearch As Integer
        Dim sFileName As String
        Dim wfd As New SystemCommons.WIN32_FIND_DATA
        ' One more level of depth; the caller subtracts it again after this call returns.
        m_iRecCount += 1
        ' Only the outermost call changes a caller's variable, since recursive calls pass a joined
        ' expression.
        Folder = AddSlash(Folder)
        RaiseEvent SearchingDirectory(Folder)

        hSearch = FindFirstFileW(Folder & m_sFilePattern, wfd)
        If hSearch > 0 Then
            SetFiledataW32(wfd, Folder)
        End If
        'get all files
        If ScanResponse = ScanFilesResponse.Aborted Then
            inProgress = False : FindClose(hSearch) : RaiseEvent SFinished() : Exit Sub
        Else
            Do While FindNextFile(hSearch, wfd)
                Ticker += 1
                If Ticker = 6 Then
                    RaiseMyEvent(Messkeys.EventMessage, ConnectionTypes.Texts, 0, 0, 0, "", "", "", "", 0, 0)
                    Ticker = 0
                End If
                SetFiledataW32(wfd, Folder)
                ' Checked after each entry so a FoundFile handler can stop the run. The loop then
                ' ends and control reaches AbortSearch below.
                If ScanResponse = ScanFilesResponse.Aborted Then
                    Exit Do
                End If
            Loop
            FindClose(hSearch)
            If ScanResponse <> ScanFilesResponse.Aborted Then
                'get all folders
                RaiseEvent DirectorySearched(Folder)
                If m_bIncludeSubfolders Then
                    ' A second listing with "*.*", so subfolders are entered even when their names
                    ' do not match: pattern "*.mp3" still descends into "Music".
                    hSearch = FindFirstFileW(Folder & "*.*", wfd)
                    If hSearch > 0 Then
                        Do
                            RaiseMyEvent(Messkeys.EventMessage, ConnectionTypes.Texts, 0, 0, 0, "", "", "", "", 0, 0)
                            If ScanResponse = ScanFilesResponse.Aborted Then
                                Exit Do
                            Else
                                sFileName = wfd.cFileName
                                If sFileName = "." Or sFileName = ".." Then
                                    'do nothing
                                Else
                                    ' vbDirectory has the value of the directory attribute bit, so
                                    ' this test reads the find record rather than calling
                                    ' IsFolder.
                                    If CBool(wfd.dwFileAttributes And vbDirectory) Then
                                        FindFilesInFolderAsync(Folder & sFileName)
                                        ' Removes the callee's increment, so m_iRecCount again
                                        ' equals this call's own depth.
                                        m_iRecCount -= 1
                                    End If
                                End If
                            End If
                        Loop While FindNextFile(hSearch, wfd)
                        If ScanResponse = ScanFilesResponse.Aborted Then
                            GoTo AbortSearch
                        End If
                    End If
                    FindClose(hSearch)
                End If
                ' Only the outermost call sees 1 here. It clears inProgress, raises SFinished
                ' once, and sets the depth back to 0 for the next run.
                If m_iRecCount = 1 Then
                    inProgress = False
                    RaiseEvent SFinished()
                    m_iRecCount = 0
                End If
                Exit Sub
            End If
        End If
AbortSearch:
        ' Shared end for an abort at this level; each level above reaches its own AbortSearch as
        ' the recursion unwinds.
        inProgress = False : FindClose(hSearch) : RaiseEvent SFinished() : Exit Sub
    End Sub

    ''' <summary>
    ''' Same walk as FindFilesInFolderAsync, but it raises FoundFile itself with only the path,
    ''' extension and IsFolder result. Every non-dot entry counts in FilesCount, folders included,
    ''' and hidden or system entries are not filtered.
    ''' </summary>
    Private Sub ListFilesNamesOnly(ByRef Folder As String)
        On Error Resume Next
        If Not inProgress Then Exit Sub 'Kill the thing if it's aborted
        Dim hSearch As Integer
        Dim sFileName As String
        Dim wfd As New SystemCommons.WIN32_FIND_DATA
        m_iRecCount += 1
        Folder = AddSlash(Folder)
        RaiseEvent SearchingDirectory(Folder)

        'get all files
        hSearch = FindFirstFileW(Folder & m_sFilePattern, wfd)
        If hSearch > 0 Then
            sFileName = wfd.cFileName
            If sFileName = "." Or sFileName = ".." Then
                'do nothing
            Else
                ' Counted before the folder test, so matching folders add to FilesCount too.
                FilesCount += 1
                FolderFile = IsFolder(Folder & sFileName)
                RaiseEvent FoundFile(Folder & sFileName, 0, Decimal.Zero, Nothing, Nothing, Nothing, Path.GetExtension(sFileName), "", FolderFile)
            End If

            Do While FindNextFile(hSearch, wfd)
                Ticker += 1
                If Ticker = 6 Then
                    RaiseMyEvent(Messkeys.EventMessage, ConnectionTypes.Texts, 0, 0, 0, "", "", "", "", 0, 0)
                    Ticker = 0
                End If
                If ScanResponse = ScanFilesResponse.Aborted Then
                    Exit Do
                Else
                    sFileName = wfd.cFileName
                    If sFileName = "." Or sFileName = ".." Then
                        'do nothing
                    Else
                        FilesCount += 1
                        FolderFile = IsFolder(Folder & sFileName)
                        RaiseEvent FoundFile(Folder & sFileName, 0, Decimal.Zero, Nothing, Nothing, Nothing, Path.GetExtension(sFileName), "", FolderFile)
                    End If
                End If
            Loop
            If ScanResponse = ScanFilesResponse.Aborted Then
                GoTo AbortSearch
            End If
        End If
        FindClose(hSearch)
        RaiseEvent DirectorySearched(Folder)
        If m_bIncludeSubfolders Then
            hSearch = FindFirstFileW(Folder & "*.*", wfd)
            'get all folders
            If hSearch > 0 Then
                Do
                    RaiseMyEvent(Messkeys.EventMessage, ConnectionTypes.Texts, 0, 0, 0, "", "", "", "", 0, 0)
                    If ScanResponse = ScanFilesResponse.Aborted Then
                        Exit Do
                    Else
                        sFileName = wfd.cFileName
                        If sFileName = "." Or sFileName = ".." Then
                            'do nothing
                        Else
                            If CBool(wfd.dwFileAttributes And vbDirectory) Then
                                ListFilesNamesOnly(Folder & sFileName)
                                m_iRecCount -= 1
                            End If
                        End If
                    End If
                Loop While FindNextFile(hSearch, wfd)

                If ScanResponse = ScanFilesResponse.Aborted Then
                    GoTo AbortSearch
                End If
            End If
            FindClose(hSearch)
        End If

        ' As in the event walker, only the outermost level reaches this with depth 1 and ends the
        ' run.
        If m_iRecCount = 1 Then
            inProgress = False
            RaiseEvent SFinished()
            m_iRecCount = 0
        End If
        Exit Sub
AbortSearch:
        inProgress = False : FindClose(hSearch) : RaiseEvent SFinished()
    End Sub

    ''' <summary>
    ''' Adds the size of every non-directory match to CurFileSizes and counts it, deciding by the
    ''' record's directory bit. It raises SearchingDirectory but neither FoundFile nor
    ''' DirectorySearched, so call Init before each run to get a total for that run alone.
    ''' </summary>
    Private Sub GetSizesInFolderAsync(ByRef Folder As String)
        On Error Resume Next
        If Not inProgress Then Exit Sub 'Kill the thing if it's aborted
        Dim hSearch As Integer
        Dim sFileName As String
        Dim wfd As New SystemCommons.WIN32_FIND_DATA
        m_iRecCount += 1
        Folder = AddSlash(Folder)
        RaiseEvent SearchingDirectory(Folder)

        'get all files
        hSearch = FindFirstFileW(Folder & m_sFilePattern, wfd)
        If hSearch > 0 Then
            sFileName = wfd.cFileName
            If sFileName = "." Or sFileName = ".." Then
                'do nothing
            Else
                ' Directories matching the pattern add neither to the count nor to the size.
                If Not CBool(wfd.dwFileAttributes And vbDirectory) Then
                    FilesCount += 1
                    CurFileSizes += FileSizeWFD(wfd.nFileSizeHigh, wfd.nFileSizeLow)
                End If
            End If

            Do While FindNextFile(hSearch, wfd)
                Ticker += 1
                If Ticker = 6 Then
                    RaiseMyEvent(Messkeys.EventMessage, ConnectionTypes.Texts, 0, 0, 0, "", "", "", "", 0, 0)
                    Ticker = 0
                End If
                If ScanResponse = ScanFilesResponse.Aborted Then
                    Exit Do
                Else
                    sFileName = wfd.cFileName
                    If sFileName = "." Or sFileName = ".." Then
                        'do nothing
                    Else
                        If Not CBool(wfd.dwFileAttributes And vbDirectory) Then
                            FilesCount += 1
                            CurFileSizes += FileSizeWFD(wfd.nFileSizeHigh, wfd.nFileSizeLow)
                        End If
                    End If
                End If
            Loop
            If ScanResponse = ScanFilesResponse.Aborted Then
                GoTo AbortSearch
            End If
        End If
        FindClose(hSearch)

        If m_bIncludeSubfolders Then
            hSearch = FindFirstFileW(Folder & "*.*", wfd)
            'get all folders
            If hSearch > 0 Then
                Do
                    RaiseMyEvent(Messkeys.EventMessage, ConnectionTypes.Texts, 0, 0, 0, "", "", "", "", 0, 0)
                    If ScanResponse = ScanFilesResponse.Aborted Then
                        Exit Do
                    Else
                        sFileName = wfd.cFileName
                        If sFileName = "." Or sFileName = ".." Then
                            'do nothing
                        Else
                            If CBool(wfd.dwFileAttributes And vbDirectory) Then
                                GetSizesInFolderAsync(Folder & sFileName)
                                m_iRecCount -= 1
                            End If
                        End If
                    End If
                Loop While FindNextFile(hSearch, wfd)

                If ScanResponse = ScanFilesResponse.Aborted Then
                    GoTo AbortSearch
                End If
            End If
            FindClose(hSearch)
        End If

        If m_iRecCount = 1 Then
            inProgress = False
            RaiseEvent SFinished()
            m_iRecCount = 0
        End If
        Exit Sub

AbortSearch:
        inProgress = False : FindClose(hSearch)
        RaiseEvent SFinished()
    End Sub
    ''' <summary>
    ''' Joins the two halves as low + high × 2^32. A low half read as negative, because its top bit
    ''' is set in a signed field, is first lifted by 2^32. Example: high 1 and low 5 give 5 +
    ''' 4294967296 = 4294967301; high 0 and low −1 give 4294967295.
    ''' </summary>
    Private Function FileSizeWFD(ByRef plngFileSizeHigh As Decimal, ByRef plngFileSizeLow As Decimal) As Decimal
        On Error Resume Next
        Dim lngRetVal As Decimal
        lngRetVal = plngFileSizeLow
        ' Only a negative low half is corrected; a non-negative one is already the true value.
        If plngFileSizeLow < 0 Then lngRetVal = lngRetVal + &H100000000
        ' A zero or negative high half adds nothing, so sizes under 4 GiB come from the low half
        ' alone.
        If plngFileSizeHigh > 0 Then lngRetVal = lngRetVal + (plngFileSizeHigh * &H100000000)
        Return lngRetVal
    End Function
    ''' <summary>
    ''' Puts the full path of every non-dot match, folders included, into cFilesCol in listing
    ''' order, parent folder before its subfolders. It raises DirectorySearched for each folder, but
    ''' not SFinished, and neither checks nor sets inProgress on a normal end.
    ''' </summary>
    Private Sub FindFilesInFolderSync(ByRef Folder As String)
        On Error Resume Next
        Dim hSearch As Integer
        Dim sFileName As String
        Dim wfd As New SystemCommons.WIN32_FIND_DATA
        Folder = AddSlash(Folder)
        hSearch = FindFirstFileW(Folder & m_sFilePattern, wfd)
        'get all files
        If hSearch > 0 Then
            sFileName = wfd.cFileName
            If sFileName = "." Or sFileName = ".." Then
                'do nothing
            Else
                cFilesCol.Add(Folder & sFileName)
            End If
            Do While FindNextFile(hSearch, wfd)
                Ticker += 1
                If Ticker = 6 Then
                    RaiseMyEvent(Messkeys.EventMessage, ConnectionTypes.Texts, 0, 0, 0, "", "", "", "", 0, 0)
                    Ticker = 0
                End If
                If ScanResponse = ScanFilesResponse.Aborted Then
                    Exit Do
                Else
                    sFileName = wfd.cFileName
                    If sFileName = "." Or sFileName = ".." Then
                        'do nothing
                    Else
                        cFilesCol.Add(Folder & sFileName)
                    End If
                End If
            Loop

            ' Copied from the list after each folder's listing, so once the recursion ends it is
            ' the total for the whole tree.
            FilesCount = cFilesCol.Count
            If ScanResponse = ScanFilesResponse.Aborted Then
                GoTo AbortSearch
            End If
        End If
        FindClose(hSearch)


        'get all folders
        RaiseEvent DirectorySearched(Folder)
        If m_bIncludeSubfolders Then
            hSearch = FindFirstFileW(Folder & "*.*", wfd)
            If hSearch > 0 Then
                Do
                    RaiseMyEvent(Messkeys.EventMessage, ConnectionTypes.Texts, 0, 0, 0, "", "", "", "", 0, 0)
                    If ScanResponse = ScanFilesResponse.Aborted Then
                        Exit Do
                    Else
                        sFileName = wfd.cFileName
                        If sFileName = "." Or sFileName = ".." Then
                            'do nothing
                        Else
                            If CBool(wfd.dwFileAttributes And vbDirectory) Then
                                FindFilesInFolderSync(Folder & sFileName)
                            End If
                        End If
                    End If
                Loop While FindNextFile(hSearch, wfd)

                If ScanResponse = ScanFilesResponse.Aborted Then
                    GoTo AbortSearch
                End If
            End If
            FindClose(hSearch)
        End If
        Exit Sub
AbortSearch:
        inProgress = False : FindClose(hSearch)
        ' The count is refreshed even on abort, so it matches what was collected up to that point.
        FilesCount = cFilesCol.Count
    End Sub

    ''' <summary>
    ''' Sorts each match into cFilesCol or cFoldersCol by the test explained below, then refreshes
    ''' both counters from the list sizes after each folder.
    ''' </summary>
    Private Sub FindFilesInFolderSyncFF(ByRef Folder As String)
        On Error Resume Next
        Dim hSearch As Integer
        Dim sFileNamePattern As String
        Dim sFileName As String
        Dim wfd As New SystemCommons.WIN32_FIND_DATA
        ' Stripping "*" turns "*.txt" into ".txt" and "*.*" into "", which every name contains.
        ' That text is then matched by String.Contains with both sides lowercased, so ".TXT"
        ' matches ".txt". Anything that is a folder or fails the test goes to cFoldersCol, so that
        ' list is not folders only.
        sFileNamePattern = Replace(Replace(m_sFilePattern, "*.*", "*"), "*", "")
        Folder = AddSlash(Folder)
        hSearch = FindFirstFileW(Folder & m_sFilePattern, wfd)
        'get all files
        If hSearch > 0 Then
            sFileName = wfd.cFileName
            If sFileName = "." Or sFileName = ".." Then
                'do nothing
            Else
                CurrExt = Path.GetExtension(sFileName)
                ' VB's And evaluates both sides, so the Contains test runs even for folders; only
                ' the combined result decides the list.
                If IsFolder(Folder & sFileName) = False And LCase(sFileName).Contains(LCase(sFileNamePattern)) Then
                    cFilesCol.Add(Folder & sFileName)
                Else
                    cFoldersCol.Add(Folder & sFileName)
                End If
            End If
            Do While FindNextFile(hSearch, wfd)
                Ticker += 1
                If Ticker = 6 Then
                    RaiseMyEvent(Messkeys.EventMessage, ConnectionTypes.Texts, 0, 0, 0, "", "", "", "", 0, 0)
                    Ticker = 0
                End If
                If ScanResponse = ScanFilesResponse.Aborted Then
                    Exit Do
                Else
                    sFileName = wfd.cFileName
                    If sFileName = "." Or sFileName = ".." Then
                        'do nothing
                    Else
                        CurrExt = Path.GetExtension(sFileName)
                        If IsFolder(Folder & sFileName) = False And LCase(sFileName).Contains(LCase(sFileNamePattern)) Then
                            cFilesCol.Add(Folder & sFileName)
                        Else
                            cFoldersCol.Add(Folder & sFileName)
                        End If
                    End If
                End If
            Loop

            FilesCount = cFilesCol.Count
            ' Both counters reflect the whole tree once the recursion ends, and the abort path
            ' sets them again.
            FoldersCount = cFoldersCol.Count
            If ScanResponse = ScanFilesResponse.Aborted Then
                GoTo AbortSearch
            End If
        End If
        FindClose(hSearch)


        'get all folders
        RaiseEvent DirectorySearched(Folder)
        If m_bIncludeSubfolders Then
            hSearch = FindFirstFileW(Folder & "*.*", wfd)
            If hSearch > 0 Then
                Do
                    RaiseMyEvent(Messkeys.EventMessage, ConnectionTypes.Texts, 0, 0, 0, "", "", "", "", 0, 0)
                    If ScanResponse = ScanFilesResponse.Aborted Then
                        Exit Do
                    Else
                        sFileName = wfd.cFileName
                        If sFileName = "." Or sFileName = ".." Then
                            'do nothing
                        Else
                            If CBool(wfd.dwFileAttributes And vbDirectory) Then
                                FindFilesInFolderSyncFF(Folder & sFileName)
                            End If
                        End If
                    End If
                Loop While FindNextFile(hSearch, wfd)

                If ScanResponse = ScanFilesResponse.Aborted Then
                    GoTo AbortSearch
                End If
            End If
            FindClose(hSearch)
        End If
        Exit Sub
AbortSearch:
        inProgress = False : FindClose(hSearch)
        FilesCount = cFilesCol.Count : FoldersCount = cFoldersCol.Count
    End Sub

    ''' <summary>
    ''' Adds the paths of matching non-folders to cFilesCol; folders are left out of the list but
    ''' still entered below. Since FindFiles clears the list only with ResetData, repeated runs can
    ''' gather files from several start paths.
    ''' </summary>
    Private Sub FindFilesInFolderSyncFiles(ByRef Folder As String)
        On Error Resume Next
        Dim hSearch As Integer
        Dim sFileNamePattern As String
        Dim sFileName As String
        Dim wfd As New SystemCommons.WIN32_FIND_DATA
        ' Both sides are lowercased, so ".MP3" matches ".mp3". The test is containment, so "*.txt"
        ' keeps any file whose name contains ".txt"; "*.*" keeps every file.
        sFileNamePattern = LCase(Replace(Replace(m_sFilePattern, "*.*", "*"), "*", ""))
        Folder = AddSlash(Folder)

        hSearch = FindFirstFileW(Folder & m_sFilePattern, wfd)
        'get all files
        If hSearch > 0 Then
            sFileName = wfd.cFileName
            If sFileName = "." Or sFileName = ".." Then
                'do nothing
            Else
                CurrExt = Path.GetExtension(sFileName)
                ' IsFolder runs on every entry, so a folder whose name contains the pattern text
                ' is still left out.
                If IsFolder(Folder & sFileName) = False And LCase(sFileName).Contains(sFileNamePattern) Then
                    cFilesCol.Add(Folder & sFileName)
                End If
            End If


            Do While FindNextFile(hSearch, wfd)
                Ticker += 1
                If Ticker = 6 Then
                    RaiseMyEvent(Messkeys.EventMessage, ConnectionTypes.Texts, 0, 0, 0, "", "", "", "", 0, 0)
                    Ticker = 0
                End If
                If ScanResponse = ScanFilesResponse.Aborted Then
                    Exit Do
                Else
                    sFileName = wfd.cFileName
                    If sFileName = "." Or sFileName = ".." Then
                        'do nothing
                    Else
                        CurrExt = Path.GetExtension(sFileName)
                        If IsFolder(Folder & sFileName) = False And LCase(sFileName).Contains(sFileNamePattern) Then
                            cFilesCol.Add(Folder & sFileName)
                        End If
                    End If
                End If
            Loop

            FilesCount = cFilesCol.Count
            If ScanResponse = ScanFilesResponse.Aborted Then
                GoTo AbortSearch
            End If
        End If
        FindClose(hSearch)


        'get all folders
        RaiseEvent DirectorySearched(Folder)
        If m_bIncludeSubfolders Then
            hSearch = FindFirstFileW(Folder & "*.*", wfd)
            If hSearch > 0 Then
                Do
                    RaiseMyEvent(Messkeys.EventMessage, ConnectionTypes.Texts, 0, 0, 0, "", "", "", "", 0, 0)
                    If ScanResponse = ScanFilesResponse.Aborted Then
                        Exit Do
                    Else
                        sFileName = wfd.cFileName
                        If sFileName = "." Or sFileName = ".." Then
                            'do nothing
                        Else
                            If CBool(wfd.dwFileAttributes And vbDirectory) Then
                                FindFilesInFolderSyncFiles(Folder & sFileName)
                            End If
                        End If
                    End If
                Loop While FindNextFile(hSearch, wfd)

                If ScanResponse = ScanFilesResponse.Aborted Then
                    GoTo AbortSearch
                End If
            End If
            FindClose(hSearch)
        End If
        Exit Sub
AbortSearch:
        inProgress = False : FindClose(hSearch)
        FilesCount = cFilesCol.Count
    End Sub

    ''' <summary>
    ''' Adds each entry of the first listing that IsFolder reports as a folder. With "*.*" and
    ''' subfolders on, a root holding A and B, where A holds A1, yields A, B, A1: each folder's own
    ''' subfolders are listed before any of them is entered.
    ''' </summary>
    Private Sub FindFoldersInSyncFiles(ByRef Folder As String)
        On Error Resume Next
        Dim hSearch As Integer
        Dim sFileName As String
        Dim wfd As New SystemCommons.WIN32_FIND_DATA
        Folder = AddSlash(Folder)

        hSearch = FindFirstFileW(Folder & m_sFilePattern, wfd)
        'get all files
        If hSearch > 0 Then
            sFileName = wfd.cFileName
            If sFileName = "." Or sFileName = ".." Then
                'do nothing
            Else
                CurrExt = Path.GetExtension(sFileName)
                ' Files matching the pattern are skipped; only folders are kept, and FoldersCount
                ' follows the list size.
                If IsFolder(Folder & sFileName) Then
                    cFoldersCol.Add(Folder & sFileName)
                End If
            End If

            Do While FindNextFile(hSearch, wfd)
                Ticker += 1
                If Ticker = 6 Then
                    RaiseMyEvent(Messkeys.EventMessage, ConnectionTypes.Texts, 0, 0, 0, "", "", "", "", 0, 0)
                    Ticker = 0
                End If
                If ScanResponse = ScanFilesResponse.Aborted Then
                    Exit Do
                Else
                    sFileName = wfd.cFileName
                    If sFileName = "." Or sFileName = ".." Then
                        'do nothing
                    Else
                        CurrExt = Path.GetExtension(sFileName)
                        If IsFolder(Folder & sFileName) Then
                            cFoldersCol.Add(Folder & sFileName)
                        End If
                    End If
                End If
            Loop

            FoldersCount = cFoldersCol.Count
            If ScanResponse = ScanFilesResponse.Aborted Then
                GoTo AbortSearch
            End If
        End If
        FindClose(hSearch)

        'get all folders
        RaiseEvent DirectorySearched(Folder)
        If m_bIncludeSubfolders Then
            hSearch = FindFirstFileW(Folder & "*.*", wfd)
            If hSearch > 0 Then
                Do
                    RaiseMyEvent(Messkeys.EventMessage, ConnectionTypes.Texts, 0, 0, 0, "", "", "", "", 0, 0)
                    If ScanResponse = ScanFilesResponse.Aborted Then
                        Exit Do
                    Else
                        sFileName = wfd.cFileName
                        If sFileName = "." Or sFileName = ".." Then
                            'do nothing
                        Else
                            If CBool(wfd.dwFileAttributes And vbDirectory) Then
                                FindFoldersInSyncFiles(Folder & sFileName)
                            End If
                        End If
                    End If
                Loop While FindNextFile(hSearch, wfd)

                If ScanResponse = ScanFilesResponse.Aborted Then
                    GoTo AbortSearch
                End If
            End If
            FindClose(hSearch)
        End If
        Exit Sub
AbortSearch:
        inProgress = False : FindClose(hSearch)
        FoldersCount = cFoldersCol.Count
    End Sub

    ''' <summary>
    ''' Collects files whose name equals the name part of ActionState.ReturnString, compared with
    ''' CompareMethod.Binary, which overrides Option Compare Text: "A.txt" does not match "a.txt".
    ''' With subfolders on, every copy of that name in the tree is found.
    ''' </summary>
    Private Sub FindSpecificFile(ByRef Folder As String)
        On Error Resume Next
        ' GetFileName keeps only the last part of the path, so "dir\song.mp3" becomes "song.mp3".
        Dim sFileNamePattern As String = System.IO.Path.GetFileName(ActionState.ReturnString)
        Dim hSearch As Integer
        Dim sFileName As String
        Dim wfd As New SystemCommons.WIN32_FIND_DATA
        Folder = AddSlash(Folder)

        hSearch = FindFirstFileW(Folder & m_sFilePattern, wfd)
        'get all files
        If hSearch > 0 Then
            sFileName = wfd.cFileName
            If sFileName = "." Or sFileName = ".." Then
                'do nothing
            Else
                'get only files that equals the searched file
                If IsFolder(Folder & sFileName) = False Then
                    If StrComp(sFileName, sFileNamePattern, CompareMethod.Binary) = 0 Then
                        cFilesCol.Add(Folder & sFileName)
                    End If
                End If
            End If


            Do While FindNextFile(hSearch, wfd)
                Ticker += 1
                If Ticker = 6 Then
                    RaiseMyEvent(Messkeys.EventMessage, ConnectionTypes.Texts, 0, 0, 0, "", "", "", "", 0, 0)
                    Ticker = 0
                End If
                If ScanResponse = ScanFilesResponse.Aborted Then
                    Exit Do
                Else
                    sFileName = wfd.cFileName
                    If sFileName = "." Or sFileName = ".." Then
                        'do nothing
                    Else
                        'get only files that equals the searched file
                        If IsFolder(Folder & sFileName) = False Then
                            If StrComp(sFileName, sFileNamePattern, CompareMethod.Binary) = 0 Then
                                cFilesCol.Add(Folder & sFileName)
                            End If
                        End If
                    End If
                End If
            Loop

            ' The count is taken from the list size after each folder's listing, so it covers
            ' every copy found so far.
            FilesCount = cFilesCol.Count
            If ScanResponse = ScanFilesResponse.Aborted Then
                GoTo AbortSearch
            End If
        End If
        FindClose(hSearch)


        'get all folders
        RaiseEvent DirectorySearched(Folder)
        If m_bIncludeSubfolders Then
            hSearch = FindFirstFileW(Folder & "*.*", wfd)
            If hSearch > 0 Then
                Do
                    RaiseMyEvent(Messkeys.EventMessage, ConnectionTypes.Texts, 0, 0, 0, "", "", "", "", 0, 0)
                    If ScanResponse = ScanFilesResponse.Aborted Then
                        Exit Do
                    Else
                        sFileName = wfd.cFileName
                        If sFileName = "." Or sFileName = ".." Then
                            'do nothing
                        Else
                            If CBool(wfd.dwFileAttributes And vbDirectory) Then
                                FindSpecificFile(Folder & sFileName)
                            End If
                        End If
                    End If
                Loop While FindNextFile(hSearch, wfd)

                If ScanResponse = ScanFilesResponse.Aborted Then
                    GoTo AbortSearch
                End If
            End If
            FindClose(hSearch)
        End If
        Exit Sub
AbortSearch:
        inProgress = False : FindClose(hSearch)
        FilesCount = cFilesCol.Count
    End Sub
    ''' <summary>
    ''' 0 sorts cFilesCol, 1 cFoldersCol, 2 both, and any other value does nothing. Items are
    ''' compared as themselves in ascending order, ignoring case under Option Compare Text. An error
    ''' inside SortCollection ends that sort, and On Error Resume Next continues with the next
    ''' statement.
    ''' </summary>
    Public Sub SortAry(ByRef Fil0Fol1Both2 As Byte)
        On Error Resume Next
        Select Case Fil0Fol1Both2
            Case 0
                SortCollection(cFilesCol, "", True)
            Case 1
                SortCollection(cFoldersCol, "", True)
            Case 2
                SortCollection(cFilesCol, "", True)
                SortCollection(cFoldersCol, "", True)
            Case Else
                Exit Select
        End Select

    End Sub

    ''' <summary>
    ''' Passes each non-folder match's full path to SaveStrVal with "Files" and a name built from
    ''' FilesCount. With FilesCount at 0, the first two files get "File1" and "File2". It raises
    ''' neither FoundFile nor DirectorySearched, only RaiseMyEvent.
    ''' </summary>
    Private Sub FindFilesTextOut(ByRef Folder As String)
        On Error Resume Next
        Dim hSearch As Integer

        Dim sFileName As String
        Dim wfd As New SystemCommons.WIN32_FIND_DATA
        Folder = AddSlash(Folder)

        hSearch = FindFirstFileW(Folder & m_sFilePattern, wfd)
        'get all files
        If hSearch > 0 Then
            sFileName = wfd.cFileName
            If sFileName = "." Or sFileName = ".." Then
                'do nothing
            Else
                CurrExt = Path.GetExtension(sFileName)
                If IsFolder(Folder & sFileName) = False Then
                    ' Incremented before the write, so numbering is gap-free and continues from
                    ' any preset value of CountFiles.
                    FilesCount += 1
                    SaveStrVal("Files", "File" & FilesCount, Folder & sFileName)
                End If
            End If


            Do While FindNextFile(hSearch, wfd)
                Ticker += 1
                If Ticker = 6 Then
                    RaiseMyEvent(Messkeys.EventMessage, ConnectionTypes.Texts, 0, 0, 0, "", "", "", "", 0, 0)
                    Ticker = 0
                End If
                If ScanResponse = ScanFilesResponse.Aborted Then
                    Exit Do
                Else
                    sFileName = wfd.cFileName
                    If sFileName = "." Or sFileName = ".." Then
                        'do nothing
                    Else
                        CurrExt = Path.GetExtension(sFileName)
                        If IsFolder(Folder & sFileName) = False Then
                            FilesCount += 1
                            SaveStrVal("Files", "File" & FilesCount, Folder & sFileName)
                        End If
                    End If
                End If
            Loop


            If ScanResponse = ScanFilesResponse.Aborted Then
                GoTo AbortSearch
            End If
        End If
        FindClose(hSearch)


        'get all folders
        If m_bIncludeSubfolders Then
            hSearch = FindFirstFileW(Folder & "*.*", wfd)
            If hSearch > 0 Then
                Do
                    RaiseMyEvent(Messkeys.EventMessage, ConnectionTypes.Texts, 0, 0, 0, "", "", "", "", 0, 0)
                    If ScanResponse = ScanFilesResponse.Aborted Then
                        Exit Do
                    Else
                        sFileName = wfd.cFileName
                        If sFileName = "." Or sFileName = ".." Then
                            'do nothing
                        Else
                            If CBool(wfd.dwFileAttributes And vbDirectory) Then
                                FindFilesTextOut(Folder & sFileName)
                            End If
                        End If
                    End If
                Loop While FindNextFile(hSearch, wfd)

                If ScanResponse = ScanFilesResponse.Aborted Then
                    GoTo AbortSearch
                End If
            End If
            FindClose(hSearch)
        End If
        Exit Sub
AbortSearch:
        ' On abort, FilesCount already equals the number of values written, since it is advanced
        ' once per write.
        inProgress = False : FindClose(hSearch)
    End Sub

    ''' <summary>
    ''' Selection sort on a 1-based Collection. For each position it finds the smallest remaining
    ''' value (largest when descending), read through CallByName as Integer, or the item itself
    ''' when psSortPropertyName is empty, and moves that item in front of the position. Example,
    ''' ascending 3, 1, 2: the first pass gives 1, 3, 2 and the second gives 1, 2, 3. There is no
    ''' error handler here, so a failing CallByName or CInt goes back to the caller.
    ''' </summary>
    Public Sub SortCollection(col As Collection, psSortPropertyName As String, pbAscending As Boolean, Optional psKeyPropertyName As String = "")
        Dim lngCount As Integer
        Dim lngCount2 As Integer
        Dim lngChosenIndex As Integer
        Dim objItem As Object
        Dim strKey As String
        Dim objChosenValue As Object
        Dim objThisValue As Object
        Dim bNewIsBigger As Boolean
        Dim bKeyExists As Boolean

        ' Without a key property name, a moved item is added back without a key, so any key it had
        ' before Remove is lost.
        bKeyExists = (psKeyPropertyName <> "")
        ' Stops at Count − 1 because the last position then holds the only remaining item; an
        ' empty or one-item collection runs no pass.
        For lngCount = 1 To col.Count - 1
            objItem = col(lngCount)
            ' With a property name, values are converted by CInt and compared as integers, so a
            ' non-numeric property raises a conversion error.
            objChosenValue = If(psSortPropertyName = "", objItem, CInt(CallByName(objItem, psSortPropertyName, CallType.Get)))
            lngChosenIndex = lngCount
            For lngCount2 = lngCount + 1 To col.Count
                objItem = col(lngCount2)
                objThisValue = If(psSortPropertyName = "", objItem, CInt(CallByName(objItem, psSortPropertyName, CallType.Get)))
                If pbAscending Then
                    ' The strict comparison keeps the first of several equal values, so ties are
                    ' never moved.
                    bNewIsBigger = (objThisValue < objChosenValue)
                Else
                    bNewIsBigger = (objThisValue > objChosenValue)
                End If
                If bNewIsBigger Then
                    objChosenValue = objThisValue
                    lngChosenIndex = lngCount2
                End If
                objItem = Nothing
            Next
            ' Remove then Add before lngCount puts the chosen item at lngCount and moves every
            ' item from lngCount up to its old place one position later: a rotation, not a swap.
            If lngChosenIndex <> lngCount Then
                objItem = col(lngChosenIndex)
                col.Remove(lngChosenIndex)
                If bKeyExists Then
                    strKey = CallByName(objItem, psKeyPropertyName, CallType.Get)
                    col.Add(objItem, strKey, lngCount)
                Else
                    col.Add(objItem, , lngCount)
                End If
                objItem = Nothing
            End If
            objItem = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Returns the neighbour of CurrentPath among the files (FilesOnly) or subfolders of its
    ''' folder, or an empty string when there is none. Files come from Directory.GetFiles, or with
    ''' Wildcard from a FileSearchers run filtered by the extensions in WildList. p_previous and
    ''' p_next step in the sorted list, p_first gives its first entry, and p_shuffle picks a random
    ''' one.
    ''' </summary>
    Public Function SearchNextPrev(CurrentPath As String, Direction As Directions, OrderOfSort As SortOrder, FilesOnly As Boolean, Optional Wildcard As Boolean = True, Optional ByVal WildList As String = "") As String
        On Error Resume Next

        Dim sRetVal As String = ""
        Dim sAryOb() As String = {}
        Dim lngIndex As Integer
        Dim pathOnly As String = CurrentPath
        Dim i, iCt As Integer
        Dim objSortClass As ValraBex.DataRoutines.ArrayStringSorter

        'Find the directory to search
        If Not IsFolder(CurrentPath) Then pathOnly = IO.Path.GetDirectoryName(CurrentPath)
        If FilesOnly = True Then

            If Wildcard = False Then
                ' Without Wildcard every file in the folder is taken, with no extension filter.
                sAryOb = Directory.GetFiles(pathOnly, "*.*", SearchOption.TopDirectoryOnly)
            Else
                Dim Searcher As FileSearchers = New FileSearchers
                ' ".mp3 .wav" becomes "*.mp3 *.wav", the form the extension test below searches.
                WildList = Replace(WildList, ".", "*.")

                Dim wrds() As String = Text.RegularExpressions.Regex.Split(WildList, "\s+")

                ' Lists only the files directly in pathOnly; the results are read from cFilesCol
                ' directly, not through Searcher.
                Searcher.Init("*.*", pathOnly, False, FileSearchers.EFileFinderOutputStyle.FillFilesOnlyCollection, False, False)
                Searcher.FindFiles()

                If Direction = Directions.p_first Then
                    ' For p_first in a folder with no files, the search moves to the first
                    ' subfolder found and gathers files from its whole tree; with no subfolder at
                    ' all it returns an empty string.
                    If cFilesCol.Count = 0 Then

                        Searcher.Init("*.*", pathOnly, False, FileSearchers.EFileFinderOutputStyle.FillFoldersOnlyCollection, False, False)
                        Searcher.FindFiles()
                        If cFoldersCol.Count = 0 Then Return ""
                        Searcher.Init("*.*", cFoldersCol(1), True, FileSearchers.EFileFinderOutputStyle.FillFilesOnlyCollection, False, False)
                        Searcher.FindFiles()
                    End If
                End If
                Searcher = Nothing
                iCt = 0
                For i = 1 To cFilesCol.Count
                    ' Finds the file's extension anywhere in WildList, ignoring case, so "a.MP3"
                    ' passes with "*.mp3". It is a substring test, so ".mp" also passes against
                    ' "*.mp3".
                    If InStr(WildList, Path.GetExtension(cFilesCol(i)), CompareMethod.Text) > 0 Then
                        ' The array grows by one slot per kept file, keeping earlier entries.
                        ReDim Preserve sAryOb(iCt)
                        sAryOb(iCt) = cFilesCol(i)
                        iCt += 1
                    End If
                Next
            End If
            If sAryOb.Length = 0 Then Return ""
        Else
            ' Folder mode lists only the direct subfolders of pathOnly.
            sAryOb = Directory.GetDirectories(pathOnly, "*", SearchOption.TopDirectoryOnly)
            If sAryOb.Length = 0 Then Return ""
        End If

        Select Case Direction
            Case Directions.p_previous, Directions.p_next

                objSortClass = New ValraBex.DataRoutines.ArrayStringSorter
                objSortClass.OrderOfSort = OrderOfSort
                Array.Sort(sAryOb, 0, sAryOb.Length, objSortClass)
                objSortClass = Nothing
                ' IndexOf compares exactly, with case, and ignores Option Compare Text. When
                ' CurrentPath is not in the list, the index is −1: p_next then returns the first
                ' entry (−1 + 1 = 0), and p_previous returns an empty string (−2 < 0).
                lngIndex = Array.IndexOf(sAryOb, CurrentPath)

                If Direction = Directions.p_previous Then
                    lngIndex -= 1
                    If lngIndex < 0 Then Return ""
                    sRetVal = sAryOb(lngIndex)
                    Return sRetVal
                Else
                    lngIndex += 1
                    ' Stepping past the last entry gives an empty string; there is no wrap-around.
                    If lngIndex > sAryOb.Length - 1 Then Return ""
                    sRetVal = sAryOb(lngIndex)
                    Return sRetVal
                End If

            Case Directions.p_first
                objSortClass = New ValraBex.DataRoutines.ArrayStringSorter
                objSortClass.OrderOfSort = OrderOfSort
                Array.Sort(sAryOb, 0, sAryOb.Length, objSortClass)
                objSortClass = Nothing
                ' The list has at least one entry here, since empty lists returned earlier.
                sRetVal = sAryOb(0)
                Return sRetVal
            Case Directions.p_shuffle
                ' The index is drawn between 0 and Length − 1 from the unsorted list, so this case
                ' ignores OrderOfSort.
                lngIndex = ValraBex.Mathematic.RandomNumber(0, sAryOb.Length - 1, -1)
                sRetVal = sAryOb(lngIndex)
        End Select
        ' Reached by p_shuffle with its pick, and by p_current with the initial empty string.
        Return sRetVal
    End Function
End Class
