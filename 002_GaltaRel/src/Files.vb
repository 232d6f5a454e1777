Option Compare Text

Imports ValraBex
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Drawing
Imports System.Security.AccessControl
Imports System.Security.Cryptography
Imports System.Security.Principal

''' <summary>
''' Container only; all the work is in its four nested classes Action, Info, MiscFileRoutines and
''' Search.
''' </summary>
Public Class Files

  ''' <summary>
  ''' Shared members work without an instance, but RegisterOCX, CreateShortCut, EditShortCut,
  ''' SignFile, JoinFiles, SplitFile and Shred are instance members and need a New Action first.
  ''' </summary>
  Public Class Action

    ''' <summary>
    ''' PribenixShellCopyMove uses the value to choose the shell function and whether a name clash
    ''' gets a new name; CheckActionStatus uses it only to tell sDelete, which logs the path as
    ''' source, from every other value, which logs it as target.
    ''' </summary>
    Enum pribenixCopyMethod
      sNone = 0
      sCopy = 1
      sMove = 2
      sPasteCopy = 3
      sPasteMove = 4
      sDelete = 5
    End Enum

    'Win Api Deletion
    Public Declare Unicode Function SHFileOperation Lib "shell32.dll" Alias "SHFileOperation" (ByRef FileOp As SystemCommons.SHFILEOPSTRUCT) As Integer
    Private Declare Function GetProcAddressRegister Lib "kernel32" Alias "GetProcAddress" (ByVal hModule As Integer, ByVal lpProcName As String) As Integer
    Private Declare Function LoadLibraryRegister Lib "kernel32" Alias "LoadLibraryA" (ByVal lpLibFileName As String) As Integer
    Private Declare Function FreeLibraryRegister Lib "kernel32" Alias "FreeLibrary" (ByVal hLibModule As Integer) As Integer
    Private Const STATUS_WAIT_0 As Short = 0
    Private Const WAIT_OBJECT_0 As Integer = STATUS_WAIT_0 + 0
    Private Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer
    Private Declare Function GetExitCodeThread Lib "kernel32" (ByVal hThread As Integer, ByRef lpExitCode As Integer) As Integer
    Private Declare Function CreateThreadForRegister Lib "kernel32" Alias "CreateThread" (ByRef lpThreadAttributes As Long, ByVal dwStackSize As Integer, ByVal lpStartAddress As Integer, ByVal lpparameter As Integer, ByVal dwCreationFlags As Integer, ByRef lpThreadID As Integer) As Integer
    Private Declare Sub ExitThread Lib "kernel32" (ByVal dwExitCode As Integer)
    Private Const FO_COPY As UShort = &H2        ' File Operations: Copy
    Private Const FO_DELETE As UShort = &H3      ' File Operations: Delete
    Private Const FO_MOVE As UShort = &H1        ' File Operations: Move
    Private Const FO_RENAME As UShort = &H4      ' File Operations: Rename
    Private Const FOF_SILENT As UShort = &H4
    Private Const FOF_ALLOWUNDO As UShort = &H40
    Private Const FOF_CREATEPROGRESSDLG As UShort = &H0
    Private Const FOF_MULTIDESTFILES As UShort = &H1
    Private Const FOF_FILESONLY As UShort = &H80
    Private Const FOF_NOCONFIRMATION As UShort = &H10
    Private Const FOF_NOCONFIRMMKDIR As UShort = 512 'If no folder then just skip the operation
    Private Const FOF_RENAMEONCOLLISION As UShort = &H8
    ''' <summary>
    ''' Pool of copy/move workers. The worker at index i always runs the operation held in
    ''' FileOperationCopy(i), and i is handed to the worker as its RunWorkerAsync argument.
    ''' </summary>
    Private Shared bWorker() As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Pool of delete workers, paired by index with FileOperationDelete in the same way as bWorker
    ''' with FileOperationCopy.
    ''' </summary>
    Private Shared bWorkerDelete() As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' The structures live here rather than in locals because the DoWork handler runs after
    ''' PribenixShellCopyMove has returned and finds its structure by slot index; the completion
    ''' handler resets the slot.
    ''' </summary>
    Private Shared FileOperationCopy() As SystemCommons.SHFILEOPSTRUCT
    Private Shared FileOperationDelete() As SystemCommons.SHFILEOPSTRUCT
    ''' <summary>
    ''' Collects one row per item that CheckActionStatus, BinaryReadWrite or Shred refused or failed
    ''' on; rows are only added here, so callers that show the table also decide when to empty it.
    ''' </summary>
    Public Shared ActionLogTable As New HelperTables.ActionStatusDataTable

    ''' <summary>
    ''' Deletes one file permanently, without the recycle bin. With KillHiddenEtc a hidden,
    ''' read-only, encrypted or system file first loses those attributes so the delete is not
    ''' refused; On Error Resume Next means a failure in any step is passed over silently.
    ''' </summary>
    Public Shared Function KillFiles(ByVal FileSpec As String, ByVal KillHiddenEtc As Boolean) As Long
      On Error Resume Next

      If KillHiddenEtc Then 'remove hidden filesystem attributes so file is deletable
        Dim fa As FileAttributes = My.Computer.FileSystem.GetFileInfo(FileSpec).Attributes

        If (fa And (FileAttributes.Hidden Or FileAttributes.ReadOnly Or
          FileAttributes.Encrypted Or FileAttributes.System)) <> 0 Then
          ' Assigning Archive replaces the whole attribute set rather than removing single flags,
          ' e.g. Hidden Or ReadOnly (3) becomes Archive (32) in one step.
          My.Computer.FileSystem.GetFileInfo(FileSpec).Attributes = FileAttributes.Archive
        End If

      End If

      My.Computer.FileSystem.DeleteFile(FileSpec, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently, FileIO.UICancelOption.DoNothing)

    End Function

    'For using collection items
    Public Shared Function PribenixShellDelete(ByVal GetFromCollectionFiles As Boolean, ByVal Action As FileIO.RecycleOption, Optional ByVal Konfirm As Boolean = False) As Boolean
      On Error Resume Next

      Dim sFromFile As String = ""
      Dim Count As Integer

      If GetFromCollectionFiles Then
        For Count = 1 To Helper.cFilesCol.Count
          ' Items may be Helper.ShellFileInfo objects or plain strings; only the first kind is
          ' read through its Path, and the type-name test is case-insensitive under Option Compare
          ' Text.
          If Helper.cFilesCol(Count).GetType.ToString = "GaltaRel.Helper+ShellFileInfo" Then
            Dim ShellItem As Helper.ShellFileInfo
            ShellItem = Helper.cFilesCol(Count)
            sFromFile &= ShellItem.Path & Chr(0)
          Else
            sFromFile &= CStr(Helper.cFilesCol(Count)) & Chr(0)
          End If
        Next
        ' The collection is emptied before the delete is even started, so its items are consumed
        ' whether the deletion later succeeds, fails or is cancelled.
        Helper.cFilesCol.Clear()
      Else
        For Count = 1 To Helper.cFoldersCol.Count
          sFromFile &= CStr(Helper.cFoldersCol(Count)) & Chr(0)
        Next
        Helper.cFoldersCol.Clear()
      End If

      ' Add terminating empty char
      sFromFile = sFromFile & Chr(0)

      Return PribenixShellDelete(sFromFile, Action, Konfirm)

    End Function

    ''' <summary>
    ''' Deletes the paths in FileName through SHFileOperation. With Asynch (the default) it only
    ''' starts a worker and returns True at once, so True then means started and the real outcome
    ''' arrives later through the events raised by bWorkerDelete_RunWorkerCompleted; with Asynch
    ''' False it blocks and returns True only when the shell returned 0 and nothing was aborted. An
    ''' exception puts its message in ReturnString and returns False.
    ''' </summary>
    Public Shared Function PribenixShellDelete(ByVal FileName As String, ByVal Action As FileIO.RecycleOption,
                                          Optional ByVal Konfirm As Boolean = False, Optional ByVal Asynch As Boolean = True) As Boolean

      Try
        ' Cleared first so that a caller reading ReturnString after a False result sees only this
        ' call's error text.
        ValraBex.Helper.ActionState.ReturnString = ""

        Dim T As Integer
        Dim lReturn As Integer
        Dim ieCount As Short = 0
        If Asynch = True Then
          ieCount = 0

          ' The first asynchronous call creates the pool with a single worker in slot 0.
          If IsNothing(bWorkerDelete) Then
            ReDim bWorkerDelete(0)
            bWorkerDelete(0) = New System.ComponentModel.BackgroundWorker
          Else
            ' The scan stops at the first idle worker. Example: with three slots where 0 and 1 are
            ' busy, ieCount ends at 2 and slot 2 gets a new worker; with all three busy it ends at
            ' 3, one past UBound, and the array grows to four slots. An idle slot normally holds a
            ' worker already disposed by the completion handler, so a fresh one is created instead
            ' of reusing it.
            For T = 0 To UBound(bWorkerDelete)
              If bWorkerDelete(T).IsBusy Then ieCount += 1 Else Exit For
            Next
            ' The new slot is the first idle one, or a new one past the end when every worker is
            ' busy; a busy worker keeps its slot. The same index selects the SHFILEOPSTRUCT the
            ' worker reads, which is why FileOperationDelete is sized to the same bound right
            ' after.
            If ieCount > UBound(bWorkerDelete) Then ReDim Preserve bWorkerDelete(ieCount)
            bWorkerDelete(ieCount) = New System.ComponentModel.BackgroundWorker
          End If

          ' Growing with Preserve keeps the structures that running workers are still reading at
          ' their own indexes.
          ReDim Preserve FileOperationDelete(UBound(bWorkerDelete))

        Else
          ieCount = 0
          ' The synchronous path always works in slot 0 of a newly dimensioned one-element array.
          ReDim FileOperationDelete(0)
        End If

        If Not FileName.EndsWith(Chr(0)) Then
          FileName &= ""
        End If

        With FileOperationDelete(ieCount)
          ' Delete
          .hNameMappings = IntPtr.Zero
          .hwnd = Helper.ProcessorHwnd
          .wFunc = FO_DELETE
          ' The shell reads pFrom as a list of names ended by an empty entry, so the extra nulls
          ' close the list; a list from the collection overload that already ends in nulls just
          ' carries more empty entries after the end.
          .pFrom = FileName & Chr(0) & Chr(0)

          If Action = FileIO.RecycleOption.SendToRecycleBin Then '<-- Carefull
            .fFlags = FOF_ALLOWUNDO                       '<-- will put on recycle bin so user can undo
          Else
            .fFlags = 3
          End If

          ' Konfirm False suppresses the shell's "are you sure" prompts; DeleteWildcardFiles
          ' passes True, so its deletions do show them.
          If Konfirm = False Then
            .fFlags = .fFlags Or FOF_NOCONFIRMATION        ' <-- auto confirm yes to all
          End If

        End With

        ' The handlers are attached to each newly created worker and detached again in
        ' bWorkerDelete_RunWorkerCompleted before the worker is disposed, so a worker never holds
        ' more than one pair.
        If Asynch Then
          AddHandler bWorkerDelete(ieCount).DoWork, AddressOf bWorkerDelete_DoWork
          AddHandler bWorkerDelete(ieCount).RunWorkerCompleted, AddressOf bWorkerDelete_RunWorkerCompleted
          bWorkerDelete(ieCount).WorkerReportsProgress = True
          bWorkerDelete(ieCount).WorkerSupportsCancellation = True
          ' The slot index travels as e.Argument; bWorkerDelete_DoWork uses it to find its
          ' structure in FileOperationDelete.
          bWorkerDelete(ieCount).RunWorkerAsync(ieCount)
          Return True
        End If

        lReturn = SHFileOperation(FileOperationDelete(ieCount))

        If lReturn = 0 Then
          PribenixShellDelete = True
        Else
          PribenixShellDelete = False
        End If
        ' The shell sets fAnyOperationsAborted when the user cancelled during the operation; the
        ' call is then reported as failed and an action event with True as the failure flag is
        ' raised.
        If FileOperationDelete(ieCount).fAnyOperationsAborted = 1 Then
          PribenixShellDelete = False
          Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.Action, 12,
      0, 0, "", "", "", "FileDelete", True, 0)
        End If

        ' Resetting the slot drops the path list once the synchronous call is done.
        FileOperationDelete(ieCount) = New SystemCommons.SHFILEOPSTRUCT
        ieCount -= 1

      Catch ex As Exception
        ValraBex.Helper.ActionState.ReturnString = ex.Message
        Return False

      End Try

    End Function

    ''' <summary>
    ''' Runs on a pool thread. Setting e.Cancel is how failure is passed on: BackgroundWorker then
    ''' reports e.Cancelled as True to the completion handler, which forwards it in its second
    ''' event. Any error in the call is skipped by On Error Resume Next.
    ''' </summary>
    Private Shared Sub bWorkerDelete_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
      On Error Resume Next
      Dim returnValue As Integer
      returnValue = SHFileOperation(FileOperationDelete(e.Argument))
      If returnValue <> 0 Then e.Cancel = True
      If FileOperationDelete(e.Argument).fAnyOperationsAborted = 1 Then e.Cancel = True
    End Sub

    ''' <summary>
    ''' Runs when a delete worker finishes; frees the slot's structure, detaches and disposes the
    ''' worker, then raises a results event followed by an action event tagged "FileDelete" whose
    ''' flag is e.Cancelled, True when the shell call failed or was aborted.
    ''' </summary>
    Private Shared Sub bWorkerDelete_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
      On Error Resume Next
      Dim FinishedSlot As Integer
      Dim Slot As Integer
      For Slot = 0 To UBound(bWorkerDelete)
        ' The finished worker's slot is found by comparing the sender with each stored worker.
        ' If none matches, FinishedSlot stays 0.
        If sender.Equals(bWorkerDelete(Slot)) Then
          FinishedSlot = Slot
        End If
      Next
      ' After completion the worker reports IsBusy as False, so the next PribenixShellDelete call
      ' can claim this slot again.
      FileOperationDelete(FinishedSlot) = New SystemCommons.SHFILEOPSTRUCT
      RemoveHandler bWorkerDelete(FinishedSlot).DoWork, AddressOf bWorkerDelete_DoWork
      RemoveHandler bWorkerDelete(FinishedSlot).RunWorkerCompleted, AddressOf bWorkerDelete_RunWorkerCompleted
      bWorkerDelete(FinishedSlot).Dispose()

      Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.ActionResults, 12,
      0, 0, "", "", "", "", 0, 0)

      Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.Action, 12,
      0, 0, "", "", "", "FileDelete", e.Cancelled, 0)

    End Sub

    'For using collection items
    Public Shared Function PribenixShellCopyMove(ByVal GetFromCollectionFiles As Boolean, ByRef DestDir As String, ByVal Action As pribenixCopyMethod, Optional ByVal Konfirm As Boolean = False, Optional ByVal MultDest As Boolean = False, Optional ByVal Asynch As Boolean = True, Optional ByVal ClearCollection As Boolean = True) As Boolean
      On Error Resume Next
      Dim sFromFile As String = ""
      Dim Count As Integer

      If GetFromCollectionFiles Then
        For Count = 1 To Helper.cFilesCol.Count
          sFromFile &= CStr(Helper.cFilesCol(Count)) & Chr(0)
        Next
        If ClearCollection Then
          Helper.cFilesCol.Clear()
        End If

      Else
        For Count = 1 To Helper.cFoldersCol.Count
          sFromFile &= CStr(Helper.cFoldersCol(Count)) & Chr(0)
        Next
        If ClearCollection Then
          Helper.cFoldersCol.Clear()
        End If

      End If

      ' Each item already ends in one null here; the string overload appends the final one that
      ' closes the list.
      Return PribenixShellCopyMove(sFromFile, DestDir, Action, Konfirm, MultDest, Asynch)
    End Function

    ''' <summary>
    ''' Copies or moves the listed paths to DestDir with the same worker-slot scheme as
    ''' PribenixShellDelete, using bWorker and FileOperationCopy, and the same meaning of its True
    ''' and False results. With MultDest the shell pairs sources and targets one to one: pFrom "a",
    ''' "b" with pTo "x", "y" copies a to x and b to y; without it pTo is read as a single
    ''' destination folder.
    ''' </summary>
    Public Shared Function PribenixShellCopyMove(ByVal FileName As String, ByRef DestDir As String, ByVal Action As pribenixCopyMethod, Optional ByVal Konfirm As Boolean = False, Optional ByVal MultDest As Boolean = False, Optional ByVal Asynch As Boolean = True) As Boolean
      Try
        ValraBex.Helper.ActionState.ReturnString = ""
        Dim T As Integer
        Dim lReturn As Integer
        Dim ieCount As Short = 0
        If Asynch = True Then
          ieCount = 0

          If IsNothing(bWorker) Then
            ReDim bWorker(0)
            bWorker(0) = New System.ComponentModel.BackgroundWorker
          Else
            For T = 0 To UBound(bWorker)
              If bWorker(T).IsBusy Then ieCount += 1 Else Exit For
            Next
            ' The new slot is the first idle one, or a new one past the end when every worker is
            ' busy; a busy worker keeps its slot. FileOperationCopy is sized to the same bound
            ' below so that the worker and its struct share an index.
            If ieCount > UBound(bWorker) Then ReDim Preserve bWorker(ieCount)
            bWorker(ieCount) = New System.ComponentModel.BackgroundWorker
          End If

          ReDim Preserve FileOperationCopy(UBound(bWorker))

        Else
          ieCount = 0
          ReDim FileOperationCopy(0)
        End If
        If Not FileName.EndsWith(Chr(0)) Then
          FileName &= ""
        End If

        With FileOperationCopy(ieCount)
          .fAnyOperationsAborted = 0
          .hNameMappings = IntPtr.Zero
          .hwnd = Helper.ProcessorHwnd
          ' One null here is enough for lists built by the collection overload, since every item
          ' there already ends in a null.
          .pFrom = FileName & Chr(0)
          .pTo = DestDir & Chr(0) & Chr(0)

          ' Every copy or move starts from FOF_NOCONFIRMMKDIR; the paste variants add
          ' FOF_RENAMEONCOLLISION so that an existing target name makes the shell create a copy
          ' under a new name instead of overwriting it.
          .fFlags = FOF_NOCONFIRMMKDIR
          Select Case Action
            Case pribenixCopyMethod.sCopy
              .wFunc = FO_COPY
            Case pribenixCopyMethod.sMove
              .wFunc = FO_MOVE
            Case pribenixCopyMethod.sPasteCopy
              .wFunc = FO_COPY
              .fFlags = .fFlags Or FOF_RENAMEONCOLLISION
            Case pribenixCopyMethod.sPasteMove
              .wFunc = FO_MOVE
              .fFlags = .fFlags Or FOF_RENAMEONCOLLISION
          End Select

          If Konfirm = False Then
            .fFlags = .fFlags Or FOF_NOCONFIRMATION
          End If

          If MultDest Then
            .fFlags = .fFlags Or FOF_MULTIDESTFILES
          End If

        End With

        If Asynch Then
          AddHandler bWorker(ieCount).DoWork, AddressOf bWorker_DoWork
          AddHandler bWorker(ieCount).RunWorkerCompleted, AddressOf bWorker_RunWorkerCompleted
          bWorker(ieCount).WorkerReportsProgress = True
          bWorker(ieCount).WorkerSupportsCancellation = True
          ' The slot index passed here is read back in bWorker_DoWork as e.Argument to pick this
          ' call's structure.
          bWorker(ieCount).RunWorkerAsync(ieCount)
          Return True
        End If

        lReturn = SHFileOperation(FileOperationCopy(ieCount))

        If lReturn = 0 Then
          PribenixShellCopyMove = True
        Else
          PribenixShellCopyMove = False
        End If

        ' Same cancellation handling as in PribenixShellDelete, tagged "FileCopy" for copies and
        ' moves alike.
        If FileOperationCopy(ieCount).fAnyOperationsAborted = 1 Then
          PribenixShellCopyMove = False
          Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.Action, 12,
      0, 0, "", "", "", "FileCopy", True, 0)
        End If

        FileOperationCopy(ieCount) = New SystemCommons.SHFILEOPSTRUCT
        ieCount -= 1

      Catch ex As Exception
        ValraBex.Helper.ActionState.ReturnString = ex.Message
        Return False
      End Try
    End Function

    ''' <summary>
    ''' Mirror of bWorkerDelete_DoWork for copy and move: a non-zero shell result or an aborted
    ''' operation is signalled by setting e.Cancel.
    ''' </summary>
    Private Shared Sub bWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
      On Error Resume Next
      Dim returnValue As Integer
      returnValue = SHFileOperation(FileOperationCopy(e.Argument))
      If returnValue <> 0 Then e.Cancel = True
      If FileOperationCopy(e.Argument).fAnyOperationsAborted = 1 Then e.Cancel = True
    End Sub

    ''' <summary>
    ''' Mirror of bWorkerDelete_RunWorkerCompleted; the final action event is tagged "FileCopy"
    ''' whether the worker copied or moved.
    ''' </summary>
    Private Shared Sub bWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
      On Error Resume Next
      Dim FinishedSlot As Integer
      Dim Slot As Integer
      For Slot = 0 To UBound(bWorker)
        If sender.Equals(bWorker(Slot)) Then
          FinishedSlot = Slot
        End If
      Next
      FileOperationCopy(FinishedSlot) = New SystemCommons.SHFILEOPSTRUCT
      RemoveHandler bWorker(FinishedSlot).DoWork, AddressOf bWorker_DoWork
      RemoveHandler bWorker(FinishedSlot).RunWorkerCompleted, AddressOf bWorker_RunWorkerCompleted
      bWorker(FinishedSlot).Dispose()

      Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.ActionResults, 12,
      0, 0, "", "", "", "", 0, 0)

      Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.Action, 12,
      0, 0, "", "", "", "FileCopy", e.Cancelled, 0)

    End Sub

    ''' <summary>
    ''' Renames one item synchronously, with no progress window and no prompts.
    ''' FOF_RENAMEONCOLLISION lets the shell choose another name when NewName is taken, and NewName
    ''' is not updated with that choice although it is ByRef; any runtime error jumps to ErrorHandle
    ''' and gives False.
    ''' </summary>
    Public Shared Function PribenixShellRename(ByRef OldName As String, ByRef NewName As String) As Boolean
      Dim lReturn As Integer
      Dim FileOperation As New SystemCommons.SHFILEOPSTRUCT

      On Error GoTo ErrorHandle

      With FileOperation
        .pFrom = OldName & Chr(0)
        .pTo = NewName & Chr(0)
        .fFlags = FOF_SILENT Or FOF_NOCONFIRMATION Or FOF_RENAMEONCOLLISION
        .wFunc = FO_RENAME
      End With

      lReturn = SHFileOperation(FileOperation)

      If lReturn = 0 Then
        Return True
      Else
        Return False
      End If

ErrorHandle:
      Return False
    End Function


    ''' <summary>
    ''' Same as PribenixShellRename. SHFileOperation is declared Unicode, so both pass the names
    ''' the same way.
    ''' </summary>
    Public Shared Function PribenixShellRenameUnicode(ByRef OldName As String, ByRef NewName As String) As Boolean
      Dim lReturn As Integer
      Dim FileOperation As New SystemCommons.SHFILEOPSTRUCT

      On Error GoTo ErrorHandle

      With FileOperation
        .pFrom = OldName & Chr(0)
        .pTo = NewName & Chr(0)
        .fFlags = FOF_SILENT Or FOF_NOCONFIRMATION Or FOF_RENAMEONCOLLISION
        .wFunc = FO_RENAME

      End With

      lReturn = SHFileOperation(FileOperation)

      If lReturn = 0 Then
        Return True
      Else
        Return False

      End If

ErrorHandle:
      Return False
    End Function

    ''' <summary>
    ''' Registers the component with Regsvr32, or unregisters it with "/u" when Doregister is False,
    ''' waiting for the tool to exit; any other extension only shows a message. Errors at any step
    ''' are skipped by On Error Resume Next.
    ''' </summary>
    Public Sub RegisterOCX(ByRef vPath As String, ByRef Doregister As Boolean)
      On Error Resume Next
      Select Case LCase(Path.GetExtension(vPath))
        Case ".ocx", ".dll", ".ax"
          Dim myprocess As New Process
          ' Regsvr32 gets only the bare file name, so the process current directory is moved to
          ' the file's folder first; it stays there after the call, for every thread of the
          ' process.
          Directory.SetCurrentDirectory(Path.GetDirectoryName(vPath))
          Dim myProcessStartInfo As ProcessStartInfo
          If Doregister Then
            myProcessStartInfo = New ProcessStartInfo("Regsvr32.exe", Path.GetFileName(vPath))
          Else
            myProcessStartInfo = New ProcessStartInfo("Regsvr32.exe", "/u " & Path.GetFileName(vPath))
          End If
          myProcessStartInfo.CreateNoWindow = True

          myProcessStartInfo.WindowStyle = ProcessWindowStyle.Normal
          myProcessStartInfo.UseShellExecute = False
          myProcessStartInfo.RedirectStandardInput = True
          myProcessStartInfo.RedirectStandardError = True
          myProcessStartInfo.RedirectStandardOutput = True
          myprocess.StartInfo = myProcessStartInfo
          myprocess.Start()
          ' This waits without pumping messages, so the UI does not respond until Regsvr32
          ' exits.
          myprocess.WaitForExit()
          myprocess.Close()
        Case Else
          SoftFunctions.Message(ValraBex.Helper.Messkeys.ActionError, 144, 0, 0, vbExclamation, Helper.SoftName)
      End Select

    End Sub

    ''' <summary>
    ''' Deletes matching files from the entries in Helper.cFilesCol through PribenixShellDelete with
    ''' prompts on, and returns True when that deletion was started, not when it finished. An empty
    ''' collection returns False at once; the collection itself is not cleared.
    ''' </summary>
    Public Shared Function DeleteWildcardFiles(ByVal Wildcards As String, ByVal Action As FileIO.RecycleOption) As Boolean
      On Error Resume Next
      ' Supports multiple wildcards separated by ^
      ' and flexible wildcards without * required.
      If Helper.cFilesCol.Count = 0 Then
        Exit Function
      End If

      Dim Deleted As Boolean
      Dim Count As Integer
      Dim i As Integer
      Dim vOut As String
      Dim WC() As String = Split(Wildcards, "^")
      ' Thirteen search patterns are always built: each piece of Wildcards gets a leading "*",
      ' pieces past the thirteenth are dropped and unused slots repeat the first piece. Example:
      ' "tmp^bak" gives "*tmp", "*bak", then "*tmp" eleven more times.
      Dim lookFor(12) As String
      Dim WildcardsFinal() As String

      vOut = ""
      For Count = 0 To 12
        If Count <= WC.Length - 1 Then
          ' No dot is added, so "*tmp" also matches a name such as "notmp". An empty piece, as
          ' after a trailing "^", becomes "*" and matches every file under a folder entry.
          lookFor(Count) = "*" & WC(Count)
        Else
          lookFor(Count) = "*" & WC(0)
        End If
      Next

      WildcardsFinal = New String() {lookFor(0), lookFor(1), lookFor(2), lookFor(3), lookFor(4), lookFor(5), lookFor(6), lookFor(7), lookFor(8),
                                     lookFor(9), lookFor(10), lookFor(11), lookFor(12)}

      For Count = 1 To Helper.cFilesCol.Count
        Dim fName As String = Helper.cFilesCol(Count)

        ' A folder entry is searched with all subfolders, and every file matching any of the
        ' patterns is queued.
        If Folders.IsFolder(fName) Then
          Dim SearchResult As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
          SearchResult = My.Computer.FileSystem.GetFiles(fName, FileIO.SearchOption.SearchAllSubDirectories, WildcardsFinal)
          For i = 0 To SearchResult.Count - 1
            vOut &= SearchResult(i) & Chr(0)
          Next
        Else
          ' A plain file entry is matched by whether its path contains a piece anywhere; it is
          ' queued once for each piece found, so "a.tmp.bak" with "tmp^bak" appears twice in the
          ' list.
          For i = 0 To WC.Length - 1
            ' Empty pieces are skipped here, unlike in the folder search above, since any path
            ' would contain an empty string.
            If WC(i) > "" Then
              If InStr(fName, WC(i), CompareMethod.Text) > 0 Then
                vOut &= fName & Chr(0)
              End If
            End If
          Next
        End If

      Next

      If vOut > "" Then

        If PribenixShellDelete(vOut, Action, True) Then
          Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.SpecificInfo, ValraBex.Helper.ConnectionTypes.Web, 21, 0, 0, "", "", "", "", 0, 0)
          Deleted = True
        Else
          Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.SpecificInfo, ValraBex.Helper.ConnectionTypes.Web, 26, ValraBex.Helper.ActionState.ReturnString, 0, "", "", "", "", 0, 0)
        End If

      Else
        Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.Web, 151, 0, 0, "", "", "", "", 0, 0)
      End If
      vOut = ""
      DeleteWildcardFiles = Deleted
    End Function

    ''' <summary>
    ''' Reads the file line by line and returns True at the first line containing SearchWord,
    ''' compared without regard to case; a word split across two lines is not found. An empty file
    ''' gives False, while an empty SearchWord gives True for any file with at least one line, since
    ''' InStr finds an empty string at position 1. The reader is opened before the Try, so a file
    ''' that cannot be opened throws to the caller; only read errors set FII.Erroro and return
    ''' False.
    ''' </summary>
    Public Shared Function SearchTextInFile(ByVal vFilePath As String, ByVal SearchWord As String) As Boolean
      Dim sFileText As String = String.Empty
      Dim oStreamReader As StreamReader ' object for the text file
      Dim Found As Boolean = False
      oStreamReader = New StreamReader(vFilePath) ' open text file
      Try

        Do While oStreamReader.Peek() <> -1 ' loop until reach the end of the file
          sFileText = oStreamReader.ReadLine() ' read one line
          If InStr(sFileText, SearchWord, CompareMethod.Text) > 0 Then Found = True : Exit Do
        Loop
      Catch ex As Exception
        Info.FII.Erroro = ex.Message
        Return False
      Finally
        If Not oStreamReader Is Nothing Then oStreamReader.Close()
      End Try

      oStreamReader.Dispose()

ErrHandler:
      Return Found
    End Function

    ''' <summary>
    ''' Writes a new shortcut through the Windows Script Host, creating the shortcut's folder first.
    ''' WindowStyle 1 is the script host's normal window, and the working directory is always the
    ''' target's folder. The icon is IconFile with IconNumber when IconNumber is 0 or more, else
    ''' IconFile alone, else the target itself; errors go to ReturnString and give False.
    ''' </summary>
    Public Function CreateShortCut(ShortCutDescription As String,
      TargetFilePath As String, ShortcutPath As String,
      IconFile As String, Args As String, Hotkeyo As String, Optional IconNumber As Integer = -1) As Boolean
      Dim wshLink As IWshRuntimeLibrary.IWshShortcut
      Try

        ' Check that the target directory exists
        If Not Directory.Exists(Path.GetDirectoryName(ShortcutPath)) Then
          Directory.CreateDirectory(Path.GetDirectoryName(ShortcutPath))
        End If
        wshLink = CType(New IWshRuntimeLibrary.WshShellClass().CreateShortcut(ShortcutPath), IWshRuntimeLibrary.IWshShortcut)
        wshLink.TargetPath = TargetFilePath
        wshLink.WindowStyle = 1
        If ShortCutDescription = "" Then
          ' FileDescription reads the path stored by InitFileName, so the two calls must stay in
          ' this order; the description then becomes the shell's type name for the target, such as
          ' the name shown for its extension.
          Files.Info.InitFileName(TargetFilePath)
          ShortCutDescription = Files.Info.FileDescription()
        End If
        wshLink.Description = ShortCutDescription ' FILEDESC 
        wshLink.Arguments = Args
        wshLink.WorkingDirectory = Path.GetDirectoryName(TargetFilePath)

        If IconNumber > -1 Then
          wshLink.IconLocation = IconFile & ", " & IconNumber
        Else
          If IconFile > "" Then
            wshLink.IconLocation = IconFile
          Else
            wshLink.IconLocation = TargetFilePath
          End If
        End If
        wshLink.Hotkey = Hotkeyo

        wshLink.Save()
        Return True

      Catch ex As Exception
        ValraBex.Helper.ActionState.ReturnString = ex.Message
        Return False
      End Try

    End Function

    ''' <summary>
    ''' Loads the shortcut at EditedLinkPath and rewrites it. Every argument left empty or at -1
    ''' falls back to the matching field of Info.FII, so FII must have been filled from this same
    ''' link by IfLink or GetLinkInfo beforehand; otherwise values of whatever path FII last
    ''' described are written. Arguments fall back to FII.AttributesDesc, the field those two
    ''' routines fill with the link's arguments.
    ''' </summary>
    Public Function EditShortCut(EditedLinkPath As String,
                                 Optional ShortCutDescription As String = "",
                                 Optional TargetFilePath As String = "",
                                 Optional IconFile As String = "",
                                 Optional Args As String = "", Optional IconNumber As Integer = -1,
                                 Optional Hotkey As String = "", Optional StartWindow As Short = -1,
                                 Optional WorkingDirectory As String = "") As Boolean
      Dim wshLink As IWshRuntimeLibrary.IWshShortcut
      Try
        wshLink = CType(New IWshRuntimeLibrary.WshShellClass().CreateShortcut(EditedLinkPath), IWshRuntimeLibrary.IWshShortcut)
        If TargetFilePath > "" Then
          wshLink.TargetPath = TargetFilePath
        Else
          wshLink.TargetPath = Info.FII.Path
        End If

        If StartWindow > -1 Then
          wshLink.WindowStyle = StartWindow
        Else
          wshLink.WindowStyle = Info.FII.WindowStyle
        End If


        If ShortCutDescription > "" Then
          wshLink.Description = ShortCutDescription ' FILEDESC 
        Else
          wshLink.Description = Info.FII.Description  ' FILEDESC 
        End If
        ' Covers both an empty argument and an empty stored description by using the shell type
        ' name of the resulting target.
        If wshLink.Description = "" Then
          Files.Info.InitFileName(wshLink.TargetPath)
          wshLink.Description = Files.Info.FileDescription()
        End If

        If IconNumber > -1 Then
          wshLink.IconLocation = IconFile & ", " & IconNumber
        Else
          If IconFile > "" Then
            wshLink.IconLocation = IconFile
          Else
            wshLink.IconLocation = Info.FII.IconLocation
          End If
        End If

        If Args > "" Then wshLink.Arguments = Args Else wshLink.Arguments = Info.FII.AttributesDesc

        If Hotkey > "" Then wshLink.Hotkey = Hotkey Else wshLink.Hotkey = Info.FII.Hotkey
        If WorkingDirectory > "" Then wshLink.WorkingDirectory = WorkingDirectory Else wshLink.WorkingDirectory = Info.FII.WorkingDirectory
        ' An empty working directory after the fallback is replaced by the target's folder, as in
        ' CreateShortCut.
        If wshLink.WorkingDirectory = "" Then wshLink.WorkingDirectory = Path.GetDirectoryName(wshLink.TargetPath) 'DESTDIRECT

        wshLink.Save()
        Return True
      Catch ex As Exception
        ValraBex.Helper.ActionState.ReturnString = ex.Message
        Return False
      End Try
    End Function

    ''' <summary>
    ''' Signs FileToSign with Signcode.exe or Signtool.exe, which must lie directly in the Windows
    ''' folder, using paths, description, URL and time-stamp server stored under the "Sign"
    ''' settings. A missing tool raises an event and returns False. Inside, the function name is
    ''' used as a failure flag set on the error paths, and the last line returns its inverse.
    ''' </summary>
    Public Function SignFile(ByVal FileToSign As String, ByVal UseSignExe As Boolean) As Boolean
      Dim sProc As System.Diagnostics.Process
      Dim ErrorString As String

      Dim SignPfx As String = CStr(Reg.GetValue(True, "Sign", "Pfx", Nothing))
      Dim SignPvk As String = CStr(Reg.GetValue(True, "Sign", "Pvk", Nothing))
      Dim SignDescription As String = CStr(Reg.GetValue(True, "Sign", "Description", Nothing))
      Dim SignSpc As String = CStr(Reg.GetValue(True, "Sign", "Spc", Nothing))
      Dim SignTimeStamp As String = CStr(Reg.GetValue(True, "Sign", "TimeStamp", Nothing))
      Dim SignUrl As String = CStr(Reg.GetValue(True, "Sign", "Url", Nothing))

      ' The Windows folder is taken as the parent of the system directory, e.g.
      ' "C:\Windows\System32" gives "C:\Windows"; the process current directory is moved there and
      ' stays there.
      Dim winDir As String = Path.GetDirectoryName(System.Environment.SystemDirectory)
      ChDir(winDir)

      sProc = New System.Diagnostics.Process
      sProc.StartInfo.CreateNoWindow = True
      sProc.StartInfo.UseShellExecute = False
      sProc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden

      If UseSignExe Then

        If Not My.Computer.FileSystem.FileExists(IO.Path.Combine(winDir, "Signcode.exe")) Then
          Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.EventTools, 136, 137, 0, "", "", "", "Signcode.exe", "", "")

          sProc = Nothing
          Return False
        End If
        sProc.StartInfo.FileName = winDir & "\Signcode.exe"

        sProc.StartInfo.Arguments = "-spc " & Chr(34) & SignSpc & Chr(34) & " -v " & Chr(34) & SignPvk & Chr(34) & " -n " & Chr(34) &
                          SignDescription & Chr(34) & " -i " & SignUrl &
                          " -$ individual -t " & SignTimeStamp & " " & Chr(34) & FileToSign & Chr(34)
        sProc.StartInfo.RedirectStandardOutput = True
        sProc.Start()

        ' Waits for the tool while SoftFunctions.EventDo keeps the program's messages flowing; the
        ' loop has no time limit.
        Do
          SoftFunctions.EventDo()
        Loop Until sProc.HasExited
        If sProc.ExitCode <> 0 Then
          ErrorString = sProc.StandardOutput.ReadToEnd

          If ErrorString > "" Then
            If InStr(LCase(ErrorString), "succedded", CompareMethod.Text) = 0 Then
              SignFile = True
              Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.Warning, 126, ErrorString, 0, "", "", "", "", "", "")
            End If
          End If
        End If
      Else

        If Not My.Computer.FileSystem.FileExists(IO.Path.Combine(winDir, "Signtool.exe")) Then
          Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.EventTools, 136, 137, 0, "", "", "", "Signtool.exe", "", "")

          sProc = Nothing
          Return False
        End If

        sProc.StartInfo.FileName = winDir & "\Signtool.exe"

        ' The value after "/p" is whatever ValraBex.Helper.ActionState.ReturnString holds when
        ' SignFile is called, so the caller must place it there first.
        sProc.StartInfo.Arguments = "sign /f " & Chr(34) & SignPfx & Chr(34) &
                                    " /p " & ValraBex.Helper.ActionState.ReturnString &
                                    " /d " & Chr(34) & SignDescription & Chr(34) &
                                    " /du " & SignUrl & " /t " & SignTimeStamp &
                                    " " & Chr(34) & FileToSign & Chr(34)

        sProc.StartInfo.RedirectStandardOutput = True
        sProc.StartInfo.RedirectStandardError = True
        sProc.Start()

        Do
          SoftFunctions.EventDo()
        Loop Until sProc.HasExited
        ' A positive exit code counts as failure: the error text comes from standard error, or
        ' from standard output when standard error is empty, and is raised as a warning.
        If sProc.ExitCode > 0 Then

          ErrorString = sProc.StandardError.ReadToEnd()

          If ErrorString = "" Then ErrorString = sProc.StandardOutput.ReadToEnd
          SignFile = True
          Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.Warning, 126, ErrorString, 0, "", "", "", "", "", "")
        End If
      End If
      sProc = Nothing
      Return Not SignFile
    End Function

    ''' <summary>
    ''' Rebuilds one file from the parts listed in Helper.JustFilesTable, appending them in row
    ''' order into DestLocFolder\FileTarget, which is created or overwritten. An empty table, an
    ''' empty target name or an inaccessible folder ends the call before anything is opened. Each
    ''' part's Location is combined with DestLocFolder, so a rooted Location is used as it stands.
    ''' </summary>
    Public Sub JoinFiles(ByVal FileTarget As String, ByVal DestLocFolder As String)
      If Helper.JustFilesTable.Rows.Count = 0 Then
        SoftFunctions.Message(ValraBex.Helper.Messkeys.FileTools, 44, 45, 0, MsgBoxStyle.Information, 0)
        Exit Sub
      End If
      If FileTarget = "" Then
        SoftFunctions.Message(ValraBex.Helper.Messkeys.FileTools, 40, 0, 0, MsgBoxStyle.Information, 0)
        Exit Sub
      End If
      If Not Folders.IsAccessible(DestLocFolder, True) Then
        Exit Sub
      End If

      Dim Failed As Boolean
      Dim TargetStream As FileStream
      Dim TargetPath As String = Path.Combine(DestLocFolder, FileTarget)
      Failed = False
      TargetStream = New FileStream(TargetPath, FileMode.Create, FileAccess.Write, FileShare.Write)
      Dim Counter As Integer
      Dim SourceStream As FileStream
      Dim BufferSize As Integer
      Dim Buffer() As Byte
      Dim PartName As String
      Dim BytesRead As Integer
      Try
        For Counter = 1 To Helper.JustFilesTable.Rows.Count
          PartName = CType(Helper.JustFilesTable.Rows(Counter - 1), HelperTables.JustFilesRow).Location
          Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.FileTools, ValraBex.Helper.ConnectionTypes.Files, 46, PartName, 0, "", "", "", "", 0, 0)
          SourceStream = New FileStream(Path.Combine(DestLocFolder, PartName), FileMode.Open, FileAccess.Read, FileShare.Read)
          ' The buffer is at most 1 MiB (1048576 bytes) and no larger than the part; a zero-length
          ' part gets an empty buffer, its first Read returns 0 and the part adds nothing.
          BufferSize = 1048576
          If SourceStream.Length < BufferSize Then
            BufferSize = CInt(SourceStream.Length)
          End If
          Buffer = New Byte(BufferSize - 1) {}
          ' The first chunk is always copied before the abort flag is checked; after an abort the
          ' outer loop stops before the next part.
          Do
            BytesRead = SourceStream.Read(Buffer, 0, Buffer.Length)
            If BytesRead <= 0 Then Exit Do
            TargetStream.Write(Buffer, 0, BytesRead)
            SoftFunctions.EventDo()
          Loop While Helper.ScanResponse <> Helper.ScanFilesResponse.Aborted

          ' Progress is the share of parts done, e.g. part 3 of 4 gives PercentOf(3, 4).
          Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.Progress, Mathematic.PercentOf(Counter, Helper.JustFilesTable.Rows.Count), 0, 0, "", "", "", "", 0, 0)
          SourceStream.Close()
          SourceStream.Dispose()
          SoftFunctions.EventDo()
          If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
            Exit For
          End If
        Next
        TargetStream.Flush()
      Catch ex As Exception
        Failed = True
        ' Close flushes what the target still buffers; when that cannot be written it throws
        ' again, after the handle is closed.
        Try
          ' Closing here, before the warning event, releases the files so the user can act on
          ' them; the outer Close below then runs on an already closed stream.
          If SourceStream IsNot Nothing Then SourceStream.Close()
          TargetStream.Close()
        Catch
        End Try
        Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.FileTools, ValraBex.Helper.ConnectionTypes.Warning, 39, ex.Message, 0, "", "", "", "", 0, 0)
      Finally
        If Not Failed Then
          Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.FileTools, ValraBex.Helper.ConnectionTypes.Action, TargetStream.Name, "", "", "", "", "", "UpdateFileInfo", 0, 0)
          Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.ActionResults, 133, TargetPath, 0, "", "", "", "", 0, 0)
        End If
      End Try

      TargetStream.Close()
      TargetStream.Dispose()
    End Sub

    Public Sub SplitFile(ByVal FileToSplit As String, ByVal SegSize As Long, ByVal DestLocFolder As String)
      Dim Failed As Boolean
      Dim SourceStream As FileStream
      Dim BufferSize As Integer
      Dim SourceInfo As FileInfo
      Dim SourceLength As Long
      Dim EndReached As Boolean
      Dim FreeSpace As Long
      Dim PartsCount As Integer
      Dim RemovableTarget As Boolean
      Dim Counter As Integer
      Dim PartStream As FileStream
      Dim PartWritten As Integer
      Dim Buffer() As Byte
      Dim PartName As String
      Dim BytesRead As Integer

      If SegSize = 0 Then
        Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.FileTools, ValraBex.Helper.ConnectionTypes.EventTools, 34, 32, 0, "", "", "", "", 0, 0)
        Exit Sub
      End If
      If SegSize < 1024 Then
        Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.FileTools, ValraBex.Helper.ConnectionTypes.EventTools, 34, 35, 0, "", "", "", "", 0, 0)
        Exit Sub
      End If
      If Not Folders.IsAccessible(DestLocFolder, True) Then
        Exit Sub
      End If

      SourceInfo = New FileInfo(FileToSplit)
      SourceLength = SourceInfo.Length
      SourceInfo = Nothing
      If SegSize >= SourceLength Then
        Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.FileTools, ValraBex.Helper.ConnectionTypes.EventTools, 34, 33, 0, "", "", "", "", 0, 0)
        Exit Sub
      End If

      ' CInt rounds, so this can exceed the parts needed but never falls short; the loop stops on
      ' EndReached instead. Example: 2500 bytes in 1000-byte parts gives CInt(2.5) = 2, plus 1 = 3
      ' parts of 1000, 1000 and 500; 3500 bytes gives 4 + 1 = 5, but the fourth part of 500 bytes
      ' reaches the end and stops the loop.
      PartsCount = CInt(SourceLength / SegSize) + 1
      BufferSize = 1048576
      If SegSize < BufferSize Then
        BufferSize = CInt(SegSize)
      End If
      EndReached = False
      RemovableTarget = False
      FreeSpace = 0

      ' For a CD or removable target the free space is read once, here; a single part larger than
      ' it refuses the split, and the value is used after each part to ask whether to go on.
      Drives.OneDriveInfo(DestLocFolder)
      If Drives.DRW.DriveType = DriveType.CDRom Or Drives.DRW.DriveType = DriveType.Removable Then
        If SegSize > Drives.DRW.FreeSizeB Then
          Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.FileTools, ValraBex.Helper.ConnectionTypes.EventTools, 34, 37, 0, "", "", "", "", 0, 0)
          Exit Sub
        End If
        RemovableTarget = True
        FreeSpace = CLng(Drives.DRW.FreeSizeB)
      End If

      SourceStream = New FileStream(FileToSplit, FileMode.Open, FileAccess.Read, FileShare.Read)
      Try
        For Counter = 1 To PartsCount
          PartName = Path.GetFileName(FileToSplit) & "." & Format(Counter, "000")
          Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.FileTools, ValraBex.Helper.ConnectionTypes.Files, 36, PartName, 0, "", "", "", "", 0, 0)
          PartStream = New FileStream(Path.Combine(DestLocFolder, PartName), FileMode.Create, FileAccess.Write, FileShare.Write)
          Buffer = New Byte(BufferSize - 1) {}
          BytesRead = 0
          PartWritten = 0
          Do
            ' The read is capped at what the current part still needs, so a part never grows past
            ' SegSize even when the buffer is larger than the remainder.
            BytesRead = SourceStream.Read(Buffer, 0, CInt(Math.Min(Buffer.Length, SegSize - PartWritten)))
            PartWritten += BytesRead
            If BytesRead > 0 Then
              PartStream.Write(Buffer, 0, BytesRead)
            End If
            ' Reaching the source length marks the final part, so the outer loop exits after
            ' closing it.
            If SourceStream.Position >= SourceLength Then
              EndReached = True
              Exit Do
            End If
            If PartWritten >= SegSize Then Exit Do
            SoftFunctions.EventDo()
          Loop Until Helper.ScanResponse = Helper.ScanFilesResponse.Aborted

          PartStream.Flush()
          PartStream.Close()
          PartStream.Dispose()
          Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.Progress, Mathematic.PercentOf(Counter, PartsCount), 0, 0, "", "", "", "", 0, 0)
          Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.FileTools, ValraBex.Helper.ConnectionTypes.Action, PartStream.Name, "", "", "", "", "", "UpdateFileInfo", 0, 0)
          ' An abort stops before the next part; the parts written so far stay.
          If EndReached Or Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then
            Exit For
          End If
          ' The prompt appears only when the next buffer would reach the free space measured
          ' before the split; answering Cancel stops before the next part and keeps the parts
          ' already written.
          If RemovableTarget AndAlso PartWritten + BufferSize >= FreeSpace AndAlso
            SoftFunctions.Message(ValraBex.Helper.Messkeys.FileTools, 38, 0, 0, MsgBoxStyle.OkCancel Or MsgBoxStyle.YesNo Or MsgBoxStyle.Information, Helper.SoftName) = MsgBoxResult.Cancel Then
            Exit For
          End If
        Next
      Catch ex As Exception
        Failed = True
        ' Close flushes what the part still buffers; when that cannot be written it throws again,
        ' after the handle is closed.
        Try
          If PartStream IsNot Nothing Then PartStream.Close()
        Catch
        End Try
        Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.Warning, 39, ex.Message, 0, "", "", "", "", 0, 0)
      Finally
        If Not Failed Then
          Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.ActionResults, 132, FileToSplit, 0, "", "", "", "", 0, 0)
        End If
      End Try

      SourceStream.Close()
      SourceStream.Dispose()
    End Sub

    ''' <summary>
    ''' Forwards the shell item's path and folder flag to the string overload.
    ''' </summary>
    Public Shared Function CheckActionStatus(ByVal vFile As Helper.ShellFileInfo, ByVal ForAction As pribenixCopyMethod) As Boolean
      On Error Resume Next
      Return CheckActionStatus(vFile.Path, ForAction, vFile.IsFolder)
    End Function

    ''' <summary>
    ''' Decides whether an item may be acted on. Empty paths and shell namespace paths starting
    ''' "::{" always pass. A read-only item is refused unless the AllowShredOverwrite option is on;
    ''' otherwise its access rules, explicit and inherited, are read and the first rule of type
    ''' Allow, for any account and any rights, lets it pass. A refusal adds an ActionLogTable row
    ''' and returns False.
    ''' </summary>
    Public Shared Function CheckActionStatus(ByVal vFile As String, ByVal ForAction As pribenixCopyMethod, ByVal isFolder As Boolean) As Boolean
      Dim Allowed As Boolean = False
      ValraBex.Helper.ActionState.ReturnString = ""
      If vFile.StartsWith("::{") Or vFile = "" Then
        Return True
      End If

      Dim AllowOverwrite As Boolean
      Dim ReadOnlyBlocked As Boolean = False
      Dim StatusIcon As Bitmap
      Dim StatusRow As HelperTables.ActionStatusRow

      Try
        ' Uses the same option as Shred. Any error while reading the option or the read-only flag
        ' is ignored, and the check then goes on to the access rules.
        AllowOverwrite = CBool(Reg.GetValue(True, "Options\FileBrowser", "AllowShredOverwrite", False))
        If Not AllowOverwrite Then
          If My.Computer.FileSystem.GetFileInfo(vFile).IsReadOnly Then
            ValraBex.Helper.ActionState.ReturnString = "File is read only"
            ReadOnlyBlocked = True
          End If
        End If
      Catch ex As Exception
      End Try

      If Not ReadOnlyBlocked Then
        Try
          If isFolder Then
            Dim FolderRules As AuthorizationRuleCollection = Directory.GetAccessControl(vFile).GetAccessRules(True, True, GetType(NTAccount))
            If FolderRules.Count > 0 Then
              For Each Rule As FileSystemAccessRule In FolderRules
                If Rule.AccessControlType = AccessControlType.Allow Then
                  Allowed = True
                  Exit For
                End If
              Next
            Else
              ' With no rules at all the item is refused with this text; with rules that contain
              ' no Allow entry it is refused too, but ReturnString stays empty and the logged
              ' row's status is blank.
              ValraBex.Helper.ActionState.ReturnString = "Unauthorized Access"
            End If
          Else
            Dim FileRules As AuthorizationRuleCollection = File.GetAccessControl(vFile).GetAccessRules(True, True, GetType(NTAccount))
            If FileRules.Count > 0 Then
              For Each Rule As FileSystemAccessRule In FileRules
                If Rule.AccessControlType = AccessControlType.Allow Then
                  Allowed = True
                  Exit For
                End If
              Next
            Else
              ValraBex.Helper.ActionState.ReturnString = "Unauthorized Access"
            End If
          End If
        Catch ex As UnauthorizedAccessException
          Allowed = False
          ValraBex.Helper.ActionState.ReturnString = ex.Message
          Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.Warning, 150, ex.Message, 0, "", "", "", "", 0, 0)
        Catch ex As Exception
          Allowed = False
          ValraBex.Helper.ActionState.ReturnString = ex.Message
          Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.Warning, 150, ex.Message, 0, "", "", "", "", 0, 0)
        End Try
      End If

      If Not Allowed Then
        StatusRow = ActionLogTable.NewActionStatusRow()
        StatusIcon = SystemProcs.SystemImageListManager.GetDefaultImageFromFileAttr(vFile, True)
        StatusRow.Icon = GaltaRel.Picture.ImageConvert.BmpToBytes(StatusIcon)
        StatusIcon.Dispose()
        ' For sDelete the path is logged as the source, for every other action as the target, with
        ' the other column left empty.
        Select Case ForAction
          Case pribenixCopyMethod.sDelete
            StatusRow.TargetFile = ""
            StatusRow.SourceFile = vFile
          Case Else
            StatusRow.TargetFile = vFile
            StatusRow.SourceFile = ""
        End Select
        StatusRow.FileName = Path.GetFileName(vFile)
        StatusRow.Status = ValraBex.Helper.ActionState.ReturnString
        ActionLogTable.Rows.Add(StatusRow)
        Return False
      End If
      Return Allowed
    End Function

    ''' <summary>
    ''' Asks the user for a name and creates that file in vDirpath: an empty zip archive for a
    ''' ".zip" name, a zero-length file for any other. A cancelled dialog does nothing, an existing
    ''' file only shows a message, and errors are raised as an event with the exception text.
    ''' </summary>
    Public Shared Sub CreateNewFile(ByVal vDirpath As String)
      Dim NewFilePath As String
      Dim EmptyZip() As Byte
      Dim FileExt As String
      Try
        If Not Folders.IsAccessible(vDirpath, True) Then
          Exit Sub
        End If

        SoftFunctions.SetInputDialog(Helper.SoftName, SoftFunctions.SI(ValraBex.Helper.Messkeys.ActionError, 111), "", False, 0, 0)
        If SoftFunctions.InputDialogSet.Accepted Then
          NewFilePath = Path.Combine(vDirpath, SoftFunctions.InputDialogSet.UserAnswer)
          If My.Computer.FileSystem.FileExists(NewFilePath) Then
            SoftFunctions.Message(ValraBex.Helper.Messkeys.SpecificInfo, 55, NewFilePath, 0, MsgBoxStyle.Exclamation, Helper.SoftName)
            Exit Sub
          End If

          FileExt = LCase(Path.GetExtension(NewFilePath))
          If FileExt = ".zip" Then
            ' Empty zip archive (end of central directory record only)
            EmptyZip = New Byte(21) {}
            EmptyZip(0) = 80
            EmptyZip(1) = 75
            EmptyZip(2) = 5
            EmptyZip(3) = 6
            File.WriteAllBytes(NewFilePath, EmptyZip)
          Else
            ' File.Create returns an open stream; disposing it at once leaves the new file closed
            ' and free for other programs.
            File.Create(NewFilePath).Dispose()
          End If

          If My.Computer.FileSystem.FileExists(NewFilePath) Then
            Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.SpecificInfo, ValraBex.Helper.ConnectionTypes.ActionResults, 152, 0, 0, "", "", "", "", 0, 0)
          End If
        End If
      Catch ex As Exception
        Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.SpecificInfo, ValraBex.Helper.ConnectionTypes.ActionResults, 153, 0, 0, "", "", "", ex.Message, 0, 0)
      End Try
    End Sub

    ''' <summary>
    ''' Copies SourceFile byte by byte and gives the copy the source's time stamp and attributes. It
    ''' returns False only when FeedToActionTable is False and something went wrong; with
    ''' FeedToActionTable every refusal, length mismatch or exception becomes an ActionLogTable row
    ''' and the function still returns True, so the table must be checked.
    ''' </summary>
    Public Shared Function BinaryReadWrite(ByVal SourceFile As String, ByVal DestinationFile As String, ByVal ErrorMessages As Boolean, ByVal AllowOverwriteHidden As Boolean, ByVal FeedToActionTable As Boolean) As Boolean
      Dim Failed As Boolean
      Dim Proceed As Boolean
      Dim NewAttributes As FileAttributes
      Dim SourceInfo As FileInfo
      Dim ShowProgress As Boolean
      Dim Percent As Integer
      Dim DestInfo As FileInfo
      Dim StatusIcon As Bitmap
      Dim StatusRow As HelperTables.ActionStatusRow
      Dim SourceStream As FileStream
      Dim TargetStream As FileStream
      Dim Buffer() As Byte
      Dim CopiedInfo As FileInfo
      Dim BytesRead As Integer
      Dim TotalRead As Long
      Try
        Proceed = True
        ShowProgress = False
        SourceInfo = My.Computer.FileSystem.GetFileInfo(SourceFile)
        NewAttributes = SourceInfo.Attributes

        If My.Computer.FileSystem.FileExists(DestinationFile) Then
          DestInfo = My.Computer.FileSystem.GetFileInfo(DestinationFile)
          ' A hidden or read-only destination is either replaced, when AllowOverwriteHidden is
          ' set, or left alone and the copy skipped.
          If (DestInfo.Attributes And FileAttributes.ReadOnly) <> 0 Or (DestInfo.Attributes And FileAttributes.Hidden) <> 0 Then
            If FeedToActionTable And Not AllowOverwriteHidden Then
              StatusRow = ActionLogTable.NewActionStatusRow()
              StatusIcon = SystemProcs.SystemImageListManager.GetDefaultImageFromFileAttr(DestinationFile, True)
              StatusRow.Icon = GaltaRel.Picture.ImageConvert.BmpToBytes(StatusIcon)
              StatusIcon.Dispose()
              StatusRow.TargetFile = DestinationFile
              StatusRow.SourceFile = SourceFile
              StatusRow.FileName = Path.GetFileName(DestinationFile)
              StatusRow.Status = SoftFunctions.SI(ValraBex.Helper.Messkeys.FileTools, 17)
              ActionLogTable.Rows.Add(StatusRow)
            End If
            If AllowOverwriteHidden Then
              ' When replacing, the copy later receives the old destination's attributes rather
              ' than the source's, and the old file is deleted after its attributes are cleared so
              ' the delete is allowed.
              NewAttributes = DestInfo.Attributes
              DestInfo.Attributes = FileAttributes.Archive
              DestInfo.Delete()
            Else
              Proceed = False
              ' Without the table the refusal is told by returning False, as below.
              If Not FeedToActionTable Then Failed = True
            End If
          End If
        End If

        If Proceed Then
          Folders.IfDirDontExistCreate(DestinationFile)
          SourceStream = New FileStream(SourceFile, FileMode.Open, FileAccess.Read, FileShare.Read)
          TargetStream = New FileStream(DestinationFile, FileMode.Create, FileAccess.Write, FileShare.Write)
          ' Files over 10 MiB (10485760 bytes) open the progress window first, and only those get
          ' progress events while copying.
          If SourceStream.Length > 10485760 Then
            Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.ProgressWindow, 0, 0, 0, "", "", "", "openprogress", 0, 0)
            Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.ProgressWindow, 0, 0, 0, "", "", "", "destlistviewendupdate", 0, 0)
            ShowProgress = True
          End If

          ' A VB array bound is its last index, so this buffer holds 1048577 bytes.
          Buffer = New Byte(1048576) {}
          ' An abort ends the copy with a shorter destination, which the length comparison below
          ' then reports.
          Do
            BytesRead = SourceStream.Read(Buffer, 0, Buffer.Length)
            If BytesRead <= 0 Then Exit Do
            TargetStream.Write(Buffer, 0, BytesRead)
            If ShowProgress Then
              TotalRead += BytesRead
              Percent = Mathematic.PercentOf(TotalRead, SourceStream.Length)
              Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.Progress, Percent, SourceStream.Length, 0, "", "", "", "", 0, 0)
            End If
            SoftFunctions.EventDo()
          Loop While Helper.ScanResponse <> Helper.ScanFilesResponse.Aborted

          ' Files over 250 MiB (262144000 bytes) raise one more Files event with the source path
          ' once the copy loop ends.
          If SourceStream.Length > 262144000 Then
            Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.FileTools, ValraBex.Helper.ConnectionTypes.Files, 100, SourceFile, 0, "", "", "", "", 0, 0)
          End If

          TargetStream.Flush()
          TargetStream.Close()
          TargetStream.Dispose()
          SourceStream.Close()
          SourceStream.Dispose()

          ' The time stamp and attributes are applied only after both streams are closed, so the
          ' copy's final attributes, such as ReadOnly, are set after all writing is done.
          CopiedInfo = My.Computer.FileSystem.GetFileInfo(DestinationFile)
          CopiedInfo.LastWriteTime = SourceInfo.LastWriteTime
          CopiedInfo.Attributes = NewAttributes
          If CopiedInfo.Length <> SourceInfo.Length Then
            If FeedToActionTable Then
              StatusRow = ActionLogTable.NewActionStatusRow()
              StatusIcon = SystemProcs.SystemImageListManager.GetDefaultImageFromFileAttr(SourceFile, True)
              StatusRow.Icon = GaltaRel.Picture.ImageConvert.BmpToBytes(StatusIcon)
              StatusIcon.Dispose()
              StatusRow.TargetFile = DestinationFile
              StatusRow.SourceFile = SourceFile
              StatusRow.FileName = Path.GetFileName(DestinationFile)
              StatusRow.Status = SoftFunctions.SI(ValraBex.Helper.Messkeys.ActionError, 165)
              ActionLogTable.Rows.Add(StatusRow)
            Else
              Failed = True
            End If
          End If
        End If
      Catch ex As Exception
        ' Close flushes what the target still buffers; when that cannot be written it throws
        ' again, after the handle is closed.
        Try
          If SourceStream IsNot Nothing Then SourceStream.Close()
          If TargetStream IsNot Nothing Then TargetStream.Close()
        Catch
        End Try
        If ErrorMessages Then
          SoftFunctions.Message(ValraBex.Helper.Messkeys.ActionError, 112, ex.Message, 0, MsgBoxStyle.Critical, 0)
        End If
        If FeedToActionTable Then
          StatusRow = ActionLogTable.NewActionStatusRow()
          StatusIcon = SystemProcs.SystemImageListManager.GetDefaultImageFromFileAttr(SourceFile, True)
          StatusRow.Icon = GaltaRel.Picture.ImageConvert.BmpToBytes(StatusIcon)
          StatusIcon.Dispose()
          StatusRow.TargetFile = DestinationFile
          StatusRow.SourceFile = SourceFile
          StatusRow.FileName = Path.GetFileName(DestinationFile)
          StatusRow.Status = ex.Message
          ActionLogTable.Rows.Add(StatusRow)
        Else
          Failed = True
        End If
        ValraBex.Helper.ActionState.ReturnString = ex.Message
      End Try
      Return Not Failed
    End Function

    ''' <summary>
    ''' Overwrites the file in place twice, first with zeros and then with random bytes from
    ''' RNGCryptoServiceProvider, and then deletes it permanently. A path that does not exist
    ''' returns True without doing anything. A hidden or read-only file is refused, logged and
    ''' returns False unless AllowShredOverwrite is on, in which case its attributes are cleared
    ''' first.
    ''' </summary>
    Public Function Shred(ByVal filepath As String, ByVal UseProgres As Boolean, Optional ByVal GiveMess As Boolean = True) As Boolean
      Dim Failed As Boolean
      Dim Percent As Integer
      Dim AllowOverwrite As Boolean
      Dim TargetInfo As FileInfo
      Dim Randomizer As RNGCryptoServiceProvider
      Dim BytesRead As Integer
      Dim StatusIcon As Bitmap
      Dim StatusRow As HelperTables.ActionStatusRow
      Dim ShredStream As FileStream
      Dim Buffer() As Byte
      Dim Pass As Long
      Dim Writer As BinaryWriter
      Try
        If Not My.Computer.FileSystem.FileExists(filepath) Then
          Exit Try
        End If
        Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.Web, 117, filepath, 0, "", "", "", "", 0, 0)
        AllowOverwrite = CBool(Reg.GetValue(True, "Options\FileBrowser", "AllowShredOverwrite", False))
        Randomizer = New RNGCryptoServiceProvider()
        TargetInfo = My.Computer.FileSystem.GetFileInfo(filepath)
        If UseProgres AndAlso TargetInfo.Length > 1048576 Then
          Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.ProgressWindow, 0, 0, 0, "", "", "", "openprogress", 0, 0)
        End If

        If (TargetInfo.Attributes And FileAttributes.ReadOnly) <> 0 Or (TargetInfo.Attributes And FileAttributes.Hidden) <> 0 Then
          If Not AllowOverwrite Then
            StatusRow = ActionLogTable.NewActionStatusRow()
            StatusIcon = SystemProcs.SystemImageListManager.GetDefaultImageFromFileAttr(filepath, True)
            StatusRow.Icon = GaltaRel.Picture.ImageConvert.BmpToBytes(StatusIcon)
            StatusIcon.Dispose()
            StatusRow.TargetFile = ""
            StatusRow.SourceFile = filepath
            StatusRow.FileName = Path.GetFileName(filepath)
            StatusRow.Status = SoftFunctions.SI(ValraBex.Helper.Messkeys.FileTools, 19)
            ActionLogTable.Rows.Add(StatusRow)
            Return False
          End If
          TargetInfo.Attributes = FileAttributes.Archive
        End If

        For Pass = 1 To 2
          ' The file is reopened for each pass, and every pass starts again from offset 0.
          ShredStream = New FileStream(filepath, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
          Writer = New BinaryWriter(ShredStream)
          Buffer = New Byte(1048576) {}
          ShredStream.Seek(0, SeekOrigin.Begin)
          Select Case Pass
            Case 1
              ' First pass: zeros
              Do
                ' Each chunk is read only to learn how many bytes exist at this position; the
                ' stream then steps back by that count and overwrites exactly those bytes, so the
                ' file keeps its length. Example: a 2,500,000-byte file is covered in chunks of
                ' 1048577, 1048577 and 402846 bytes.
                BytesRead = ShredStream.Read(Buffer, 0, Buffer.Length)
                Array.Clear(Buffer, 0, Buffer.Length)
                If BytesRead <= 0 Then Exit Do
                ShredStream.Seek(-BytesRead, SeekOrigin.Current)
                Writer.Write(Buffer, 0, BytesRead)
                SoftFunctions.EventDo()
                Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.Progress, Percent, ShredStream.Length, 0, "", "", "", "", 0, 0)
                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Do
                ' Progress spans both passes: position plus length times (Pass - 1), over twice
                ' the length. Example: a 1000-byte file at position 500 gives 25% in pass 1 and
                ' (500 + 1000) / 2000 = 75% in pass 2.
                Percent = CInt(Mathematic.PercentOfCurr(CDec(ShredStream.Position + ShredStream.Length * (Pass - 1)), CDec(ShredStream.Length * 2)))
              Loop
            Case 2
              ' Second pass: random bytes
              Do
                BytesRead = ShredStream.Read(Buffer, 0, Buffer.Length)
                ' The whole buffer is refilled with random bytes, but only the BytesRead bytes
                ' just read are written back.
                Randomizer.GetBytes(Buffer)
                If BytesRead <= 0 Then Exit Do
                ShredStream.Seek(-BytesRead, SeekOrigin.Current)
                Writer.Write(Buffer, 0, BytesRead)
                SoftFunctions.EventDo()
                Percent = CInt(Mathematic.PercentOfCurr(CDec(ShredStream.Position + ShredStream.Length * (Pass - 1)), CDec(ShredStream.Length * 2)))
                Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.Progress, Percent, ShredStream.Length, 0, "", "", "", "", 0, 0)
                If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit Do
              Loop
          End Select
          Writer.Flush()
          Writer.Close()
          ShredStream.Close()
          ShredStream.Dispose()
          ' An abort skips the remaining pass, but the file is still deleted below in its partly
          ' overwritten state.
          If Helper.ScanResponse = Helper.ScanFilesResponse.Aborted Then Exit For
        Next

        ' ThrowException turns a cancelled error dialog into an exception, so the catch reports
        ' the shred as failed.
        My.Computer.FileSystem.DeleteFile(filepath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently, FileIO.UICancelOption.ThrowException)
      Catch ex As Exception
        Failed = True
        If GiveMess Then
          SoftFunctions.Message(ValraBex.Helper.Messkeys.ActionError, 112, ex.Message, 0, MsgBoxStyle.Critical, 0)
        End If
      End Try

      ' The close request is sent whenever UseProgres is set, also for files of 1 MiB or less for
      ' which no progress window was opened.
      If UseProgres Then
        Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.ProgressWindow, 0, 0, 0, "", "", "", "closeprogress", 0, 0)
      End If
      Return Not Failed
    End Function

  End Class

  ''' <summary>
  ''' Reads file, link and path facts; most members are Shared and write their results into the
  ''' shared FII record or return them directly.
  ''' </summary>
  Public Class Info

    Private m_sFileVerMajor As String
    Private m_sFileVerMinor As String
    Private m_sFileRevMinor As String
    Private m_sFileRevMajor As String
    Private m_sProdVerMajor As String
    Private m_sProdVerMinor As String
    Private m_sProdRevMinor As String
    Private m_sProdRevMajor As String
    Public CommonResponse As String
    Public Shared CommonSet As String
    Public CommonResponseInt As Integer
    Private Const EWX_SHUTDOWN As Short = 1
    Private Const MAX_PATH As Integer = 260
    Private Const StartF_USESHOWWINDOW As Short = 1
    Private Const NORMAL_PRIORITY_CLASS As Integer = 32
    Private Const INFINITE As Short = -1
    Private Const S_ERR_InvalidDriveLetter As String = "Invalid drive letter value"
    Private Const hWnd_NOTOPMOST As Short = -2
    Private Const hWnd_TOP As Short = 0
    Private Const hWnd_TOPMOST As Short = -1
    Private Const SWP_SHOWWINDOW As Short = &H40S
    Private Const SWP_NOMOVE As Short = &H2S
    Private Const SWP_NOSIZE As Short = &H1S
    Private Const SYNCHRONIZE As Integer = &H100000
    Private Const READ_CONTROL As Integer = &H20000
    Private Const STANDARD_RIGHTS_ALL As Integer = &H1F0000
    Private Const STANDARD_RIGHTS_READ As Integer = (READ_CONTROL)
    Private Const STANDARD_RIGHTS_WRITE As Integer = (READ_CONTROL)
    Private Const KEY_QUERY_VALUE As Short = &H1S
    Private Const KEY_SET_VALUE As Short = &H2S
    Private Const ERROR_MORE_DATA As Short = 234
    Private Const KEY_CREATE_LINK As Short = &H20S
    Private Const KEY_CREATE_SUB_KEY As Short = &H4S  'Required to create a subkey.
    Private Const KEY_ENUMERATE_SUB_KEYS As Short = &H8S  'Required to  enumerate subkeys.
    Private Const KEY_NOTIFY As Short = &H10S 'Required to request change notifications.
    Private Const FILE_ATTRIBUTE_NORMAL As Integer = &H80
    Private Const KEY_READ As Boolean = True
    Private Const KEY_ALL_ACCESS As Boolean = True
    Private Const KEY_WRITE As Boolean = True
    Private Const SEE_MASK_INVOKEIDLIST As Integer = &HC ' 12
    Private Const SW_SHOW As Integer = 5

    ''' <summary>
    ''' Single shared record: each call of OneFileInfo, IfLink or GetLinkInfo overwrites only the
    ''' fields it sets, so other fields keep values from an earlier path. For example, OneFileInfo
    ''' on a folder leaves Size and Version as they were for the last file.
    ''' </summary>
    Public Shared FII As FileInformation
    Public Shared FII_Extended As FileExtendedInformation
    ''' <summary>
    ''' Path written by InitFileName and read by FileDescription, so it only holds what the most
    ''' recent InitFileName call set.
    ''' </summary>
    Private Shared m_sFileName As String

    ''' <summary>
    ''' Declared Auto, matching the LPTStr string fields of SHELLEXECUTEINFO, so both sides use the
    ''' same character width.
    ''' </summary>
    Private Declare Auto Function ShellExecuteEx Lib "Shell32" Alias "ShellExecuteEx" (ByRef lpExecInfo As SHELLEXECUTEINFO) As Boolean

    ''' <summary>
    ''' Information about one file or link; for links AttributesDesc holds the shortcut's arguments,
    ''' not attribute text.
    ''' </summary>
    Public Structure FileInformation
      Dim Size As Decimal
      Dim SizeStr As String
      Dim SizeKB As Decimal
      Dim SizeStrKB As String
      Dim SizeMB As Decimal
      Dim SizeStrMB As String
      Dim SizeGB As Decimal
      Dim SizeStrGB As String
      Dim Attributes As FileAttributes
      Dim DateCreated As Date
      Dim DateModified As Date
      Dim DateAccessed As Date
      Dim IconIndex As Integer
      Dim Erroro As String
      Dim Description As String
      Dim ISDirectory As Boolean
      Dim Version As String
      Dim VersionProd As String
      Dim ShortName As String
      Dim Hotkey As String
      Dim IconLocation As String
      Dim WorkingDirectory As String
      Dim WindowStyle As Short
      Dim Exists As Boolean
      Dim LinkFile As Boolean
      Dim Extension As String
      Dim Path As String
      Dim AttributesDesc As String
    End Structure

    Public Structure AudioInfos
      Dim Bitrate As Integer
      Dim BitrateMin As Integer
      Dim BitrateMax As Integer
      Dim BitrateStr As String
      Dim Other As String
      Dim Version As Byte
      Dim Samples As Double
      Dim Duration As Double
      Dim Frequency As Integer
      Dim StereoMode As String
      Dim StereoModeVal As Short
      Dim Size As Long
      Dim TimeLength As String
      Dim FormString As String
      Dim FormatData As String
      Dim LastError As String

    End Structure

    Public Structure VideoInfos
      Dim Other As String
      Dim Version As Byte
      Dim Samples As Long
      Dim Duration As Double
      Dim Frequency As Integer
      Dim StereoMode As String
      Dim StereoModeVal As Short
      Dim Size As Long
      Dim BitrateStr As String
      Dim AudioBitrate As Single
      Dim VideoBitrate As Single
      Dim TimeLength As String
      Dim LastError As String
      Dim FormString As String
      Dim FormatData As String
      Dim MediaRectangle As Rectangle
      Dim FrameRate As Integer
      Dim FrameCount As Integer
    End Structure

    ''' <summary>
    ''' Combines the basic record with audio, video and picture details for one file.
    ''' </summary>
    Public Structure FileExtendedInformation
      Dim Basic As FileInformation
      Dim Audio As AudioInfos
      Dim Video As VideoInfos
      Dim Picture As GaltaRel.Picture.PictureInfo.PicturePopertiesStruct
    End Structure

    ''' <summary>
    ''' Field order follows the Win32 SHELLEXECUTEINFO structure, and cbSize is filled from
    ''' Marshal.SizeOf so the shell can check the layout.
    ''' </summary>
    Private Structure SHELLEXECUTEINFO
      Public cbSize As Integer
      Public fMask As Integer
      Public hwnd As IntPtr
      <MarshalAs(UnmanagedType.LPTStr)>
      Public lpVerb As String
      <MarshalAs(UnmanagedType.LPTStr)>
      Public lpFile As String
      <MarshalAs(UnmanagedType.LPTStr)>
      Public lpParameters As String
      <MarshalAs(UnmanagedType.LPTStr)>
      Public lpDirectory As String
      Public nShow As Integer
      Public hInstApp As IntPtr
      Public lpIDList As IntPtr
      <MarshalAs(UnmanagedType.LPTStr)>
      Public lpClass As String
      Public hkeyClass As IntPtr
      Public dwHotKey As Integer
      Public hIcon As IntPtr
      Public hProcess As IntPtr
    End Structure

#Region "Electronic File Properties "

    ''' <summary>
    ''' Creates Properties window
    ''' </summary>
    Public Sub ShowProps(ByVal FileName As String)
      Try

        Dim ExecInfo As New SHELLEXECUTEINFO
        With ExecInfo
          .cbSize = System.Runtime.InteropServices.Marshal.SizeOf(ExecInfo)
          .lpVerb = "properties"
          .lpFile = FileName
          .nShow = SW_SHOW
          ' SEE_MASK_INVOKEIDLIST makes the shell resolve the "properties" verb through the item's
          ' own context menu, which opens the Properties window.
          .fMask = SEE_MASK_INVOKEIDLIST
        End With

        ShellExecuteEx(ExecInfo)

        ExecInfo = Nothing
      Catch ex As Exception
        Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.Errors, ex.Message, 0, 0, "", "", "", "", 0, 0)
      End Try
    End Sub

    ''' <summary>
    ''' It gets the information of a file placed in the CLASS property FILEINFO BYREF GIVENPATH AS STRING
    ''' giving the error in FII.Erroro if failed
    ''' combined example use would be 
    '''   If Info.OneFileInfo(Filename) Then...
    ''' </summary>
    Public Shared Function OneFileInfo(ByRef GivenPath As String, Optional ByRef ShowoInfo As Short = -1) As Boolean

    ' OneFileInfo fills FII for GivenPath and returns True when FII.Erroro ends up empty. Folders
    ' skip size and version and still get dates, type name and icon index; a non-negative
    ' ShowoInfo also raises progress and warning events.
    Dim ShFi As SystemCommons.SHFILEINFO

      Try

        Try
          If ShowoInfo > -1 Then Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.Web, 45, 0, 0, "", "", "", GivenPath, 0, 0)


          With FII
            FII.Erroro = ""
            '/////////////////////////////////////////////////////////////////
            '   ATTRIBUTES
            '/////////////////////////////////////////////////////////////////
            .Attributes = File.GetAttributes(GivenPath)
            '/////////////////////////////////////////////////////////////////
            '   Is Directory ?
            '/////////////////////////////////////////////////////////////////
            If (.Attributes And FileAttributes.Directory) <> 0 Then
              .ISDirectory = True
              GoTo SkipIfFolder
            Else
              .ISDirectory = False
            End If

            '/////////////////////////////////////////////////////////////////
            '   SIZE
            '/////////////////////////////////////////////////////////////////
            .Size = My.Computer.FileSystem.GetFileInfo(GivenPath).Length
            ' Sizes are Decimal and divided by 1024 for each step, e.g. 1572864 bytes gives 1536
            ' KB and 1.5 MB.
            .SizeKB = .Size / 1024
            .SizeMB = .Size / 1024 / 1024
            .SizeGB = .Size / 1024 / 1024 / 1024


            .SizeStr = Mathematic.CurrencyToString(False, FII.Size,
                                               Mathematic.CurrencyMethoda.bytes, False)

            .SizeStrKB = Mathematic.CurrencyToString(False, FII.Size, Mathematic.CurrencyMethoda.KB, False)
            .SizeStrMB = Mathematic.CurrencyToString(False, FII.Size, Mathematic.CurrencyMethoda.MB, False)
            .SizeStrGB = Mathematic.CurrencyToString(False, FII.Size, Mathematic.CurrencyMethoda.GB, False)

            '/////////////////////////////////////////////////////////////////
            '   VERSION INFO
            '/////////////////////////////////////////////////////////////////
            .Version = FileVersionInfo.GetVersionInfo(GivenPath).FileVersion
            ' The product version is read only when a file version exists; files without version
            ' data get empty strings for both.
            If .Version > "" Then
              .VersionProd = FileVersionInfo.GetVersionInfo(GivenPath).ProductVersion
            Else
              .VersionProd = ""
            End If

            .ShortName = FileVersionInfo.GetVersionInfo(GivenPath).InternalName

SkipIfFolder:
            '/////////////////////////////////////////////////////////////////
            '   DATES
            '/////////////////////////////////////////////////////////////////
            .DateCreated = My.Computer.FileSystem.GetFileInfo(GivenPath).CreationTime
            .DateModified = My.Computer.FileSystem.GetFileInfo(GivenPath).LastWriteTime
            .DateAccessed = My.Computer.FileSystem.GetFileInfo(GivenPath).LastAccessTime
          End With

          ShFi = New SystemCommons.SHFILEINFO()

          Dim iSize As Integer
          Dim sOut As IntPtr

          iSize = System.Runtime.InteropServices.Marshal.SizeOf(ShFi.GetType())
          sOut = IntPtr.Zero
          ' SYSICONINDEX Or TYPENAME Or USEFILEATTRIBUTES Or SMALLICON
          sOut = SystemCommons.SHGetFileInfo(GivenPath, 0, ShFi, iSize, &H4411)

          FII.Description = ShFi.szTypeName
          ' Return the icon index 
          FII.IconIndex = ShFi.iIcon

        Catch ex As Exception
          FII.Erroro = ex.Message
          If ShowoInfo > -1 Then _
                        Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.Warning, 56,
                                 0, 0, Path.GetFileName(GivenPath),
                                 "", "", ex.Message, 0, 0)

          Return False
        End Try

      Finally
        If FII.Erroro = "" Then
          OneFileInfo = True
        Else
          OneFileInfo = False
        End If
      End Try

    End Function


    ''' <summary>
    ''' Must be called before FileDescription, which reads the path stored here.
    ''' </summary>
    Public Shared Sub InitFileName(ByRef FileName As String)
      On Error Resume Next
      m_sFileName = FileName

    End Sub

    ''' <summary>
    ''' Returns the shell type name for the path last stored by InitFileName, worked out from its
    ''' name and extension; any error leaves the result empty.
    ''' </summary>
    Public Shared Function FileDescription() As String
      Dim ShFi As SystemCommons.SHFILEINFO
      On Error Resume Next
      ShFi = New SystemCommons.SHFILEINFO()

      ' TYPENAME Or USEFILEATTRIBUTES
      SystemCommons.SHGetFileInfo(m_sFileName, 0, ShFi, Marshal.SizeOf(ShFi), &H410)

      Return ShFi.szTypeName

    End Function

    ''' <summary>
    ''' Result of IsFileFromArchive: whether the path is an archive itself or lies inside one, with
    ''' the archive path in MainPath and the inner path in BasePath.
    ''' </summary>
    Public Structure ArchPathStatus
      Dim IsMainArchiveFile As Boolean
      Dim IsFromWithinArchive As Boolean
      Dim MainPath As String
      Dim BasePath As String
    End Structure

#End Region

    ''' <summary>
    ''' For a ".lnk" path, in any letter case, IfLink returns the shortcut's target and fills the
    ''' link fields of FII; any other path is returned unchanged with FII.LinkFile False. With
    ''' CheckBreakOnErrror a missing target shows a message and makes the return value empty. Errors
    ''' are skipped by On Error Resume Next.
    ''' </summary>
    Public Shared Function IfLink(ByRef vPathToCheck As String,
                                  Optional ByVal CheckBreakOnErrror As Boolean = False) As String
      On Error Resume Next
      Dim vExt As String
      vExt = IO.Path.GetExtension(vPathToCheck)

      If LCase(vExt) = ".lnk" Then
        FII.LinkFile = True

        Dim wsh As New IWshRuntimeLibrary.WshShellClass
        Dim MyShortcut As IWshRuntimeLibrary.IWshShortcut
        Dim targetFileAttr As FileAttributes
        MyShortcut = CType(wsh.CreateShortcut(vPathToCheck), IWshRuntimeLibrary.IWshShortcut)

        ' The path to the file that will be accessed by the shortcut. 
        IfLink = MyShortcut.TargetPath
        vExt = IO.Path.GetExtension(MyShortcut.TargetPath)
        FII.Extension = vExt

        FII.Path = MyShortcut.TargetPath
        FII.Description = MyShortcut.Description
        FII.AttributesDesc = MyShortcut.Arguments
        FII.Hotkey = MyShortcut.Hotkey
        FII.IconLocation = MyShortcut.IconLocation
        FII.WorkingDirectory = MyShortcut.WorkingDirectory
        FII.WindowStyle = MyShortcut.WindowStyle
        targetFileAttr = My.Computer.FileSystem.GetFileInfo(MyShortcut.TargetPath).Attributes

        If (targetFileAttr And FileAttributes.Directory) <> 0 Then
          FII.Exists = My.Computer.FileSystem.DirectoryExists(MyShortcut.TargetPath)
          FII.ISDirectory = True
        Else
          FII.Exists = My.Computer.FileSystem.FileExists(MyShortcut.TargetPath)
          FII.ISDirectory = False
        End If

        If CheckBreakOnErrror Then
          If Not FII.Exists Then
            SoftFunctions.Message(ValraBex.Helper.Messkeys.ActionError, 47, 46, MyShortcut.TargetPath, vbCritical, 0)
            IfLink = ""
          End If
        End If
        Exit Function


      End If

      FII.LinkFile = False
      Return vPathToCheck

    End Function

    ''' <summary>
    ''' Returns False when both names are equal (case-insensitive under Option Compare Text, so
    ''' "C:\A.txt" and "c:\a.txt" count as equal), when either file is missing, or when the lengths
    ''' differ. Equal lengths alone count as equal contents unless DeepCompare asks for the
    ''' byte-by-byte check. Errors close the streams, put the message in Declarations.Tempstring and
    ''' return False.
    ''' </summary>
    Public Shared Function CompareFilesContents(ByRef SourceFiles As String, ByVal TargetFile As String, ByVal DeepCompare As Boolean) As Boolean
      ' Performs a very fast file compare between 2 files.
      ' This method is best utilized when a file compare must be
      ' performed in a tight loop.
      Dim myFileStream1 As FileStream
      Dim myFileStream2 As FileStream
      Dim byteA As Integer
      Dim byteB As Integer
      Dim sameContents As Boolean
      Try
        ' Invoke the FileStream class to open file1 and file2.
        If SourceFiles <> TargetFile Then
          If File.Exists(SourceFiles) AndAlso File.Exists(TargetFile) Then
            myFileStream1 = New FileStream(SourceFiles, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            myFileStream2 = New FileStream(TargetFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

            ' If the files are different lengths then the contents are
            ' also different, and there is no need for a byte comparison.
            If (myFileStream1.Length <> myFileStream2.Length) Then
              myFileStream1.Close()
              myFileStream1.Dispose()
              myFileStream2.Close()
              myFileStream2.Dispose()
              Return False
            End If

            ' If detailed byte comparison is requested then perform it.
            If DeepCompare Then
              sameContents = True
              ' Both streams have the same length here, so they return -1 together at the end and
              ' the loop stops there when no byte differed.
              Do
                ' Read one byte from each file.
                byteA = myFileStream1.ReadByte()
                byteB = myFileStream2.ReadByte()
                If byteA <> byteB Then
                  SoftFunctions.EventDo()

                  ' The contents, are different so return false.
                  sameContents = False
                  Exit Do
                End If
              Loop While byteA <> -1

              ' Close the files.
              myFileStream1.Close()
              myFileStream1.Dispose()
              myFileStream2.Close()
              myFileStream2.Dispose()
              Return sameContents
            End If

            'if lengths are the same we have atleast reached here
            myFileStream1.Close()
            myFileStream1.Dispose()
            myFileStream2.Close()
            myFileStream2.Dispose()
            Return True
          Else
            Return False

          End If
        Else
          Return False
        End If

      Catch ex As Exception
        If myFileStream1 IsNot Nothing Then myFileStream1.Close()
        If myFileStream2 IsNot Nothing Then myFileStream2.Close()
        Declarations.Tempstring = ex.Message
        Return False
      End Try

    End Function

    ''' <summary>
    ''' Returns False, with a message unless Quaiet, when the path contains characters invalid in
    ''' paths or its name part contains characters invalid in file names; only the name without
    ''' extension is checked against the file-name rule.
    ''' </summary>
    Public Shared Function IsPathValid(ByVal PathToCheck As String, Optional ByVal Quaiet As Boolean = False) As Boolean
      On Error Resume Next

      If (PathToCheck.IndexOfAny(Path.GetInvalidPathChars())) > -1 Then GoTo ErrorHandel
      Dim NamePart As String = Path.GetFileNameWithoutExtension(PathToCheck)

      If NamePart > "" Then
        If NamePart.IndexOfAny(Path.GetInvalidFileNameChars()) > -1 Then
          GoTo ErrorHandel
        End If
      End If
      Return True

ErrorHandel:
      If Not Quaiet Then _
          SoftFunctions.Message(ValraBex.Helper.Messkeys.ActionError, PathToCheck, 44, Err.Description, MsgBoxStyle.Critical, 0)
      Return False

    End Function

    ''' <summary>
    ''' True when the extension, in any letter case, is one of the listed archive types; only the
    ''' last extension counts, so "a.tar.gz" matches through ".gz".
    ''' </summary>
    Public Shared Function IfArchiveTypeFolder(ByVal ifPath As String) As Boolean
      On Error Resume Next
      Declarations.Tempstring = Right(ifPath, 5)
      Select Case LCase(Path.GetExtension(ifPath))
        Case ".zip", ".cab", ".rar", ".tar", ".bz", ".bz2", ".tib", ".gz", ".bzip", ".bzip2", ".gzip"
          Return True

      End Select

      Return False

    End Function


    ''' <summary>
    ''' Only the first six characters are examined, so a prefix counts only at the very start of
    ''' ifPath.
    ''' </summary>
    Public Shared Function IfWebPath(ByVal ifPath As String) As Boolean
      On Error Resume Next
      Declarations.Tempstring = Left(ifPath, 6)
      If InStr(Declarations.Tempstring, "https:", CompareMethod.Text) > 0 Or
         InStr(Declarations.Tempstring, "mms:", CompareMethod.Text) > 0 Or
         InStr(Declarations.Tempstring, "http:", CompareMethod.Text) > 0 Or
         InStr(Declarations.Tempstring, "www.", CompareMethod.Text) > 0 Or
          InStr(Declarations.Tempstring, "ftp.", CompareMethod.Text) > 0 Then Return True

      Return False
    End Function


    ''' <summary>
    ''' File.Open with FileMode.Open asks for read and write access with no sharing, so True means
    ''' any failure to open that way: a lock by another process, but also a missing file, a
    ''' read-only file or denied access.
    ''' </summary>
    Public Shared Function IsOpen(ByVal vPath As String) As Boolean

      Try
        Dim fs As FileStream = File.Open(vPath, FileMode.Open)
        fs.Close()
        Return False

      Catch ex As Exception
        Return True
      End Try


    End Function

    ''' <summary>
    ''' Later tests override earlier ones, so the last matching type wins: ".bzip2" replaces
    ''' ".bzip", ".gzip" replaces ".gz". A path ending in that type is the archive itself; for zip
    ''' and tar the part after the archive name is the inner path, e.g. "C:\d\a.zip\sub\f.txt" gives
    ''' MainPath "C:\d\a.zip" and BasePath "sub\f.txt" when "C:\d\a.zip" exists as a file.
    ''' </summary>
    Public Shared Function IsFileFromArchive(ByVal PathToExamine As String) As ArchPathStatus
      On Error Resume Next
      Dim ArcType As String = ""
      Dim LowerPath As String = LCase(PathToExamine)
      If InStr(LowerPath, ".zip", CompareMethod.Text) > 0 Then ArcType = ".zip"
      If InStr(LowerPath, ".tar", CompareMethod.Text) > 0 Then ArcType = ".tar"
      If InStr(LowerPath, ".bzip", CompareMethod.Text) > 0 Then ArcType = ".bzip"
      If InStr(LowerPath, ".bzip2", CompareMethod.Text) > 0 Then ArcType = ".bzip2"
      If InStr(LowerPath, ".gz", CompareMethod.Text) > 0 Then ArcType = ".gz"
      If InStr(LowerPath, ".gzip", CompareMethod.Text) > 0 Then ArcType = ".gzip"

      Dim PathStatus As ArchPathStatus = Nothing

      If ArcType > "" Then
        If LowerPath.EndsWith(ArcType) Then
          PathStatus.IsMainArchiveFile = True
          PathStatus.MainPath = PathToExamine
          PathStatus.BasePath = ""
        Else
          Select Case ArcType

            Case ".zip", ".tar"
              Dim parsePath As String() = Split(PathToExamine, ArcType & "\")
              If My.Computer.FileSystem.FileExists(parsePath(0) & ArcType) Then
                PathStatus.MainPath = parsePath(0) & ArcType
                PathStatus.BasePath = parsePath(1)
                PathStatus.IsFromWithinArchive = True
              End If
          End Select
        End If

      End If

      Return PathStatus
    End Function

#Region "Static Checks"

    ''' <summary>
    ''' This procedure reads the infromation of links and places them into the FILEINFO objects' LINK properties.
    ''' </summary>
    Public Sub GetLinkInfo(ByVal vLinkToCheck As String)
      ' Like IfLink, but without a return value and without setting FII.LinkFile; the ".lnk" test
      ' is case-insensitive under Option Compare Text.
      On Error Resume Next

      Dim MyShortcut As IWshRuntimeLibrary.IWshShortcut
      Dim vExt As String
      Dim targetFileAttr As FileAttributes

      vExt = IO.Path.GetExtension(vLinkToCheck)

      If vExt = ".lnk" Then

        MyShortcut = CType(New IWshRuntimeLibrary.WshShellClass().CreateShortcut(vLinkToCheck), IWshRuntimeLibrary.IWshShortcut)

        ' The path to the file that will be accessed by the shortcut. 
        FII.Extension = System.IO.Path.GetExtension(MyShortcut.TargetPath)
        FII.Path = MyShortcut.TargetPath
        FII.Description = MyShortcut.Description
        FII.AttributesDesc = MyShortcut.Arguments
        FII.Hotkey = MyShortcut.Hotkey
        FII.IconLocation = MyShortcut.IconLocation
        FII.WorkingDirectory = MyShortcut.WorkingDirectory
        FII.WindowStyle = MyShortcut.WindowStyle
        targetFileAttr = My.Computer.FileSystem.GetFileInfo(MyShortcut.TargetPath).Attributes

        If (targetFileAttr And FileAttributes.Directory) <> 0 Then
          FII.Exists = My.Computer.FileSystem.DirectoryExists(MyShortcut.TargetPath)
          FII.ISDirectory = True
        Else
          FII.Exists = My.Computer.FileSystem.FileExists(MyShortcut.TargetPath)
          FII.ISDirectory = False
        End If


      End If

    End Sub

#End Region

    ''' <summary>
    ''' Checks if Path is system folder
    ''' </summary>
    Public Shared Function NoWinFold(ByRef PathExam As String) As Boolean
      ' True only when the path contains the Windows folder's path and the user answers No; the
      ' match is on containment, so "C:\Windows.old" also triggers the question.
      On Error Resume Next
      If InStr(LCase(PathExam), LCase(Environment.GetEnvironmentVariable("windir")), CompareMethod.Text) > 0 Then
        If SoftFunctions.Message(ValraBex.Helper.Messkeys.ActionError, 61, 62, 63, vbQuestion Or vbCritical Or vbYesNo Or vbDefaultButton2, 0) = MsgBoxResult.No Then
          Return True
        End If
      End If
    End Function

    ''' <summary>
    '''  Checks if Path is system drive folder
    ''' </summary>
    Public Shared Function NoEntireSystem(ByRef PathExam As String) As Boolean
      ' True, after a message, for a bare drive root such as "C:\" or "C:" at which the system
      ' directory starts; no question is asked. StartsWith is a .NET call and so compares
      ' case-sensitively, outside Option Compare Text.
      On Error Resume Next
      If System.IO.Path.IsPathRooted(PathExam) = True Then

        If (PathExam.Length = 3 And PathExam.EndsWith("\")) _
         Or (PathExam.Length = 2 And PathExam.EndsWith(":")) Then

          If Environment.SystemDirectory.StartsWith(PathExam) Then
            SoftFunctions.Message(ValraBex.Helper.Messkeys.ActionError,
             SoftFunctions.SI(ValraBex.Helper.Messkeys.SpecificInfo, 121), 61, PathExam, vbCritical, 0)

            Return True
          End If

        End If

      End If


    End Function

    ''' <summary>
    ''' Checks if Path is Windows drive
    ''' </summary>
    Public Shared Function NoEntireDrive(ByRef PathExam As String) As Boolean
      ' For any bare drive root, such as "D:\" or "D:", asks the user and returns True when Cancel
      ' is chosen; every other path returns False without a question.
      On Error Resume Next

      If System.IO.Path.IsPathRooted(PathExam) = True Then

        If (PathExam.Length = 3 And PathExam.EndsWith("\")) _
        Or (PathExam.Length = 2 And PathExam.EndsWith(":")) Then

          Dim ret As MsgBoxResult
          ret = SoftFunctions.Message(ValraBex.Helper.Messkeys.ActionError,
          203, PathExam, 101, vbCritical Or vbQuestion Or vbOKCancel Or vbDefaultButton2,
                                      SoftFunctions.SI(ValraBex.Helper.Messkeys.SpecificInfo, 133))
          If ret = MsgBoxResult.Cancel Then
            Return True
          End If

        End If
      End If

    End Function

    ''' <summary>
    ''' Checks if file is System type file
    ''' </summary>
    Public Shared Function NoSystemFile(ByRef vAttr As FileAttributes) As Boolean
      ' True when the System attribute is set and the user answers No to the warning.
      On Error Resume Next
      If (vAttr And FileAttributes.System) <> 0 Then
        If SoftFunctions.Message(ValraBex.Helper.Messkeys.ActionError, 73, 62, 63, vbCritical Or vbQuestion Or vbYesNo Or vbDefaultButton2, 0) = MsgBoxResult.No Then
          Return True
        End If

      End If

    End Function

    ''' <summary>
    ''' Checks if file is System type file
    ''' </summary>
    Public Shared Function NoSystemFile(ByRef FilePath As String) As Boolean
      ' The attributes are written back after the check; the attribute overload does not change
      ' them, so the file keeps its attributes.
      On Error Resume Next
      Dim rf As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(FilePath)
      Dim attributess As FileAttributes = rf.Attributes

      NoSystemFile = NoSystemFile(attributess)
      rf.Attributes = attributess

    End Function

#Region "here"
    Public Structure Extension
      Dim Name As String
      Dim Description As String
    End Structure

    ''' <summary>
    ''' Lists every file extension registered under HKEY_CLASSES_ROOT with the description of the
    ''' class its default value names. A missing or unreadable class leaves the description empty,
    ''' and Nothing compares equal to an empty string, so both cases become "None".
    ''' </summary>
    Public Function GetExtensions() As ObjectModel.Collection(Of Extension)
      Dim ExtensionList As New ObjectModel.Collection(Of Extension)
      Dim Extensions As Extension

      For Each subKeyName As String In My.Computer.Registry.ClassesRoot.GetSubKeyNames
        If subKeyName.Substring(0, 1) = "." Then

          Extensions = New Extension
          Extensions.Name = subKeyName
          Try
            Extensions.Description = CStr(My.Computer.Registry.ClassesRoot.OpenSubKey(CStr(My.Computer.Registry.ClassesRoot.OpenSubKey(subKeyName).GetValue(""))).GetValue(""))
          Catch
          End Try
          If Extensions.Description = Nothing Then
            Extensions.Description = "None"
          End If
          ExtensionList.Add(Extensions)
        End If
      Next
      Return ExtensionList
    End Function


    ''' <summary>
    ''' Adds up the sizes of the files in the files collection to see if they add up enough to unpack without problems.
    ''' Stops as soon as the total reaches EnoughToCheck (when above 0) and returns the total.
    ''' </summary>
    Public Shared Function CollectionFileSizes(ByVal EnoughToCheck As Long) As Long
      ' A limit of 0 or less sums every file. Example: sizes 5, 7 and 9 with EnoughToCheck 10 stop
      ' after the second file with 12. A file whose size cannot be read adds nothing, because On
      ' Error Resume Next skips that statement.
      Dim i As Integer
      On Error Resume Next
      For i = 1 To Helper.cFilesCol.Count
        CollectionFileSizes += My.Computer.FileSystem.
                               GetFileInfo(Helper.cFilesCol(i)).Length
        If CollectionFileSizes >= EnoughToCheck And EnoughToCheck > 0 Then
          Exit For
        End If
      Next
    End Function


    ''' <summary>
    ''' Adds up the sizes of the shell items in the files collection to see if they add up enough to unpack without problems.
    ''' Stops as soon as the total reaches EnoughToCheck (when above 0) and returns the total.
    ''' </summary>
    Public Shared Function CollectionFileSizes_Shell(
    ByVal EnoughToCheck As Long) As Long
      ' Same as CollectionFileSizes, but each item is read as a Helper.ShellFileInfo and sized
      ' through its Path.
      On Error Resume Next

      Dim i As Integer
      For i = 1 To Helper.cFilesCol.Count
        Dim ShellItem As Helper.ShellFileInfo = Helper.cFilesCol(i)
        Dim location As String = ShellItem.Path
        CollectionFileSizes_Shell += My.Computer.FileSystem.
                                     GetFileInfo(location).Length
        If CollectionFileSizes_Shell >= EnoughToCheck And EnoughToCheck > 0 Then
          Exit For
        End If
      Next
    End Function

    ''' <summary>
    ''' Scans the files collection for the given file path.
    ''' Returns True if the path is one of the files.
    ''' </summary>
    Public Shared Function CollectionFilesContains(ByVal VPath As String) As Boolean
      ' The comparison ignores case under Option Compare Text; when no item matches, the
      ' function's default value False is returned.
      On Error Resume Next
      Dim i As Integer
      For i = 1 To Helper.cFilesCol.Count
        If CStr(Helper.cFilesCol(i)) = VPath Then Return True
      Next

    End Function

    Public Shared Function ShutDown(Optional ByVal Force As Boolean = True) As Boolean

    End Function

#End Region

    Public Sub New()

    End Sub


  End Class

  ''' <summary>
  ''' Log files and path string helpers used across the program.
  ''' </summary>
  Public Class MiscFileRoutines

    ''' <summary>
    ''' Appends one line to the log "&lt;SoftPath&gt;\Log\&lt;LogName&gt;.txt", its four parts
    ''' separated by three spaces. The Log folder is not created here; CreateLog does that, so it
    ''' should run first.
    ''' </summary>
    Public Shared Sub Logs(ByVal LogName As String, ByVal sHeader As String, Optional ByRef Mes1 As String = "", Optional ByVal sMidle As String = "", Optional ByVal Mes2 As String = "")
      On Error Resume Next
      Dim mfso As Microsoft.VisualBasic.MyServices.FileSystemProxy = My.Computer.FileSystem
      mfso.WriteAllText(AddSlash(Helper.SoftPath) & "Log\" & LogName & ".txt", sHeader & Space(3) & Mes1 & Space(3) & sMidle & Space(3) & Mes2 & vbCrLf, True, System.Text.Encoding.Default)
    End Sub

    ''' <summary>
    ''' Creates or empties the log file and writes a header of the creation time, four spaces and
    ''' the header text in capitals, then a line of 90 dashes; later lines are appended by Logs.
    ''' </summary>
    Public Shared Sub CreateLog(ByVal LogName As String, ByVal LogHeader As String)
      On Error Resume Next

      Dim sFileName As String = ""
      Dim strHeader As String

      Dim LogPath As String = Path.Combine(Helper.SoftPath, "Log")
      Folders.IfDirDontExistCreate(LogPath)
      sFileName = Path.Combine(LogPath, LogName) & ".txt"

      My.Computer.FileSystem.WriteAllText(sFileName, String.Empty, False, System.Text.Encoding.Default)
      strHeader = "Created on: " & Now.ToString & Space(4) & UCase(LogHeader)
      ' Add one line of 90 dashes 
      strHeader &= vbCrLf
      strHeader &= StrDup(90, "-")
      strHeader &= vbCrLf

      My.Computer.FileSystem.WriteAllText(sFileName, strHeader, True, System.Text.Encoding.Default)

    End Sub

    ''' <summary>
    ''' Makes sure the path ends in one backslash, e.g. "C:\a" becomes "C:\a\" and "C:\a\" stays as
    ''' it is.
    ''' </summary>
    Public Shared Function AddSlash(ByVal PathToCheck As String) As String

      On Error Resume Next
      If Not PathToCheck.EndsWith("\") Then
        AddSlash = PathToCheck & "\" : Exit Function
      Else
        AddSlash = PathToCheck
      End If

    End Function

    Public Shared Function AddSlashWeb(ByVal PathToCheck As String) As String

      On Error Resume Next
      If Not PathToCheck.EndsWith("/") Then
        AddSlashWeb = PathToCheck & "/" : Exit Function
      Else
        AddSlashWeb = PathToCheck
      End If

    End Function

    ''' <summary>
    ''' Drops one trailing separator of either kind, e.g. "C:\a\" gives "C:\a" and "C:\" gives "C:".
    ''' </summary>
    Public Shared Function RemoveSlash(ByVal PathToCheck As String) As String
      On Error Resume Next
      If PathToCheck.EndsWith("\") Or PathToCheck.EndsWith("/") Then
        RemoveSlash = Left(PathToCheck, Len(PathToCheck) - 1) : Exit Function
      Else
        RemoveSlash = PathToCheck : Exit Function
      End If

    End Function

    ''' <summary>
    ''' Increments Filename if present as per:
    ''' Filename.txt to Filename 2.txt
    ''' </summary>
    Public Shared Function IncFileName(ByRef PathToCheck As String) As String
      ' Str puts a leading space before a positive number, which gives the space in "Filename
      ' 2.txt"; counting starts at 2 and goes up until a free name is found. A path that does not
      ' exist yet is returned unchanged.
      On Error Resume Next
      Dim Number As Single
      Dim FileNameSansExt As String
      Dim tempPath As String
      Dim Gofirth As Boolean = True
      Number = 1 'For new files

      If My.Computer.FileSystem.FileExists(PathToCheck) Then
        FileNameSansExt = Path.GetFileNameWithoutExtension(PathToCheck)
        Do While Gofirth = True
          Number += 1
          tempPath = Path.Combine(Path.GetDirectoryName(PathToCheck), FileNameSansExt) & Str(Number) & Path.GetExtension(PathToCheck)
          If Not My.Computer.FileSystem.FileExists(tempPath) Then
            IncFileName = tempPath
            Exit Function
          End If
          'now you have tempost as a valid path
        Loop

      End If
      Return PathToCheck

    End Function


    ''' <summary>
    ''' Increments Dirname if present as per:
    ''' Dirname to Dirname (2)
    ''' </summary>
    Public Shared Function IncDirName(ByRef PathToCheck As String) As String
      ' Uses & with the number, which adds no space, so the space is written out before the
      ' parentheses: "Dirname (2)", then "Dirname (3)" and so on until a free name is found.
      On Error Resume Next

      Dim Number As Single
      Dim FileNameSansExt As String
      Dim tempPath As String

      Dim Gofirth As Boolean = True

      Number = 1 'For new files

      If My.Computer.FileSystem.DirectoryExists(PathToCheck) Then

        FileNameSansExt = Path.GetFileName(PathToCheck)
        Do While Gofirth = True
          Number += 1
          tempPath = Path.Combine(Path.GetDirectoryName(PathToCheck), FileNameSansExt) & " " & "(" & Number & ")"

          If Not My.Computer.FileSystem.DirectoryExists(tempPath) Then
            Return tempPath

          End If
          'now you have tempost as a valid path

        Loop

      End If
      Return PathToCheck

    End Function


    ''' <summary>
    ''' Gets folder sections of the path into different elements of collection
    ''' </summary>
    ''' <param name="vpath">Path to analise</param>
    ''' <param name="ThreeWay">True to get only three elemnts of path: Root, Folder, Filename, False the folders section by section</param>
    ''' <returns>Collection of strings</returns>
    Public Shared Function ParsePath(ByVal vpath As String, ByVal ThreeWay As Boolean) As System.Collections.Specialized.StringCollection
      ' Example: "C:\a\b\f.txt" gives "C:\", "a\b\", "f.txt" with ThreeWay, and otherwise "C:\",
      ' "a", "b", "", "f.txt", where the empty item comes from splitting the trailing backslash.
      On Error Resume Next
      Dim ParseResults As New System.Collections.Specialized.StringCollection

      Dim i As Integer
      Dim TargetCollection() As String
      Dim Root As String = vpath
      Dim Folder As String = ""


      Dim AmLookin As Integer
      Dim DirSep As String
      DirSep = Path.DirectorySeparatorChar.ToString()

      ' For a network path the root ends at the backslash after the host name:
      ' "\\host\share\f.txt" gives "\\host\" as root and "share\" as folder.
      If Root.StartsWith("\\") Then
        AmLookin = Root.IndexOf(DirSep, 3)

        Root = Root.Substring(0, AmLookin)
        If Not Root.EndsWith(DirSep) Then
          Root &= DirSep
        End If
      Else
        Root = Path.GetPathRoot(Root)
      End If
      ParseResults.Add(Root)
      Folder = Mid(vpath, Len(Root) + 1)
      Folder = Path.GetDirectoryName(Folder)
      If Folder > "" Then
        If Folder.StartsWith(DirSep) Then
          Folder = Folder.Remove(0, 1)
        End If

        If Not Folder.EndsWith(DirSep) Then
          Folder &= DirSep
        End If
      End If
      If ThreeWay Then
        ParseResults.Add(Folder)
      Else
        If Folder > "" Then
          TargetCollection = Split(Folder, DirSep)
          For i = 0 To TargetCollection.Length - 1
            ParseResults.Add(TargetCollection(i))
          Next
        End If

      End If
      ParseResults.Add(Path.GetFileName(vpath))
      Return ParseResults

    End Function

    ''' <summary>
    ''' Replaces text in a path without touching its extension and returns the result in
    ''' ReturnString. An empty Replacement returns the path with Proceed True; an invalid
    ''' Replacement or ReplaceWith returns the path with Proceed False.
    ''' </summary>
    Public Shared Function ReplaceInPath(ByVal vPath As String, ByVal Replacement As String, ByVal ReplaceWith As String) As ValraBex.Helper.ActionResults
      On Error Resume Next

      ReplaceInPath = Nothing
      ReplaceInPath.ReturnString = vPath
      If Replacement = "" Then
        ReplaceInPath.Proceed = True
        Exit Function
      End If
      If Not Info.IsPathValid(Replacement) Then
        Exit Function
      End If

      If ReplaceWith > "" Then
        If Not Info.IsPathValid(ReplaceWith) Then
          Exit Function

        End If
      End If

      Dim ReplaceExt As String = Replace(vPath, Path.GetExtension(vPath), "")
      Dim s As String = ""


      ' When Replacement contains the drive letter, replacing starts at the second character,
      ' since Replace with a start returns only the text from there; the first character is put
      ' back in front. Example: "c:\cc\x.txt" with "c" to "d" gives "c:\dd\x.txt".
      If System.IO.Path.IsPathRooted(vPath) And LCase(Replacement).IndexOf(Left(LCase(vPath), 1)) > -1 Then
        s = Left(vPath, 1) & Replace(ReplaceExt, Replacement, ReplaceWith, 2) & Path.GetExtension(vPath)
      Else
        s = Replace(ReplaceExt, Replacement, ReplaceWith) & Path.GetExtension(vPath)
      End If


      Dim DirSep As String = Path.DirectorySeparatorChar.ToString()
      ' Collapses doubled separators left by an empty ReplaceWith, e.g. "C:\a\b\f" with "b"
      ' removed becomes "C:\a\f".
      ReplaceInPath.ReturnString = s.Replace(DirSep & DirSep, DirSep)
      ReplaceInPath.Succes = True
      ReplaceInPath.Proceed = True

    End Function

  End Class


  ''' <summary>
  ''' Fills Helper.cFilesCol through FileSearchers, with an event before the search and another when
  ''' nothing was found.
  ''' </summary>
  Public Class Search


    ''' <summary>
    ''' Fills the files collection with all the files matching the wildcard
    ''' in the target folder and its subfolders.
    ''' </summary>
    Public Shared Sub GetAllOnlyFilesToCollectionRecurse(ByVal FolderToSearchIn As String,
                                                         ByVal PerformCheckIfIsFoder As Boolean, Optional ByVal Wildkard As String = "*.*")
      On Error Resume Next

      ' The collection is emptied first, so it stays empty when the folder check below fails.
      Helper.cFilesCol.Clear()

      If PerformCheckIfIsFoder Then
        If Not Folders.IsFolder(FolderToSearchIn) Then
          Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.SpecificInfo, ValraBex.Helper.ConnectionTypes.EventTools, 6, 3, 0, "", "", "", "", 0, 0)
          Exit Sub
        End If
      End If

      Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.SpecificInfo, ValraBex.Helper.ConnectionTypes.Files, 93, 0, 0, "", "", "", "", 0, 0)

      Dim hd As New FileSearchers
      hd.Init(Wildkard, FolderToSearchIn, True, FileSearchers.EFileFinderOutputStyle.FillFilesOnlyCollection, False, False)
      hd.FindFiles(True)
      hd = Nothing
      If Helper.cFilesCol.Count = 0 Then
        Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.Files, 49, FolderToSearchIn, 0, "", "", "", "", 0, 0)
      End If


    End Sub

    ''' <summary>
    ''' Replaces the collection's contents with the array in order; the collection is 1-based, so
    ''' vAry(0) becomes item 1.
    ''' </summary>
    Public Shared Sub FeedFilesToCollectionFromArray(ByVal vAry() As String)
      On Error Resume Next
      Dim i As Integer
      Helper.cFilesCol.Clear()
      For i = 0 To vAry.Length - 1
        Helper.cFilesCol.Add(vAry(i))
      Next


    End Sub
    Public Shared Sub GetAllOnlySpecificFileToCollectionRecurse(ByVal FolderToSearchIn As String,
                                                                ByVal PerformCheckIfIsFoder As Boolean,
                                                                ByVal FileToLookFor As String)
      On Error Resume Next
      ' Cleared first, as in GetAllOnlyFilesToCollectionRecurse, so a failed folder check leaves
      ' an empty collection.
      Helper.cFilesCol.Clear()

      If PerformCheckIfIsFoder Then
        If Not Folders.IsFolder(FolderToSearchIn) Then
          Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.SpecificInfo, ValraBex.Helper.ConnectionTypes.EventTools, 6, 3, 0, "", "", "", "", 0, 0)
          Exit Sub
        End If
      End If

      Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.SpecificInfo, ValraBex.Helper.ConnectionTypes.Files, 93, 0, 0, "", "", "", "", 0, 0)

      Dim hd As New FileSearchers

      ' The name to find is placed in ReturnString before Init and FindFiles and is still there
      ' after the call, since the search is started with the "*.*" pattern rather than the name.
      ValraBex.Helper.ActionState.ReturnString = FileToLookFor
      hd.Init("*.*", FolderToSearchIn, True, FileSearchers.EFileFinderOutputStyle.FillSpecificFilesOnlyCollection, False, False)
      hd.FindFiles(True)
      hd = Nothing

      If Helper.cFilesCol.Count = 0 Then
        Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.ActionError, ValraBex.Helper.ConnectionTypes.Files, 49, FolderToSearchIn, 0, "", "", "", "", 0, 0)
      End If

    End Sub



  End Class

End Class
