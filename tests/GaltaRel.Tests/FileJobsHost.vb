''' <summary>
''' The calling program's side for the file-job tests: answers the input dialog raised through
''' ValraBex.Helper.Connection, records every raised event, closes the library's own MsgBox with a
''' chosen answer from a timer (recording its text), and gives each test a fresh temporary folder.
''' </summary>
Public Class FileJobsHost
    Implements IDisposable

    Public ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "gr-files-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Events As New List(Of String)
    Public InputAnswer As String
    ''' <summary>When a raised event's text contains this, the host answers with an abort (ScanResponse).</summary>
    Public AbortOn As String
    Private ReadOnly OnConnection As ValraBex.Helper.ConnectionEventHandler = AddressOf Connection
    Public Boxes As BoxCloser

    Public Sub New()
        IO.Directory.CreateDirectory(Folder)
        AddHandler ValraBex.Helper.Connection, OnConnection
        GaltaRel.Helper.cFilesCol.Clear()
        GaltaRel.Helper.cFoldersCol.Clear()
        GaltaRel.Helper.ScanResponse = GaltaRel.Helper.ScanFilesResponse.Accepted
    End Sub

    Private Sub Connection(HpId As ValraBex.Helper.Messkeys, ID As ValraBex.Helper.ConnectionTypes, D1 As Object, D2 As Object, D3 As Object,
                           P1 As String, P2 As String, P3 As String, Plain As String, ByRef AddData As Object, ByRef AddData2 As Object)
        If ID = ValraBex.Helper.ConnectionTypes.DoDialog AndAlso Plain = "myinput" Then
            SoftFunctions.InputDialogSet.Accepted = InputAnswer IsNot Nothing
            SoftFunctions.InputDialogSet.UserAnswer = InputAnswer
        End If
        Dim text = ID.ToString & "|" & CStr(D1) & "|" & Plain & "|" & CStr(AddData)
        If AbortOn IsNot Nothing AndAlso text.Contains(AbortOn) Then GaltaRel.Helper.ScanResponse = GaltaRel.Helper.ScanFilesResponse.Aborted
        SyncLock Events
            Events.Add(text)
        End SyncLock
    End Sub

    ''' <summary>Path of a file in the test folder, written with the given bytes count.</summary>
    Public Function MakeFile(name As String, Optional size As Integer = 100) As String
        Return TestFiles.WriteFile(IO.Path.Combine(Folder, name), size, name.Length)
    End Function

    ''' <summary>Every MsgBox the library shows from now on is answered with this result.</summary>
    Public Sub AnswerBoxes(answer As DialogResult)
        Boxes = New BoxCloser(answer)
    End Sub

    ''' <summary>Waits, pumping messages, until count events whose text contains what have turned up; gives the first.</summary>
    Public Function WaitFor(what As String, Optional seconds As Integer = 20, Optional count As Integer = 1) As String
        Dim until = Now.AddSeconds(seconds)
        Do
            SyncLock Events
                Dim hits = Events.Where(Function(s) s.Contains(what)).ToList()
                If hits.Count >= count Then Return hits(0)
            End SyncLock
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop While Now < until
        Return Nothing
    End Function

    <Runtime.InteropServices.DllImport("libc")>
    Private Shared Function readlink(path As String, buf As Byte(), size As IntPtr) As IntPtr
    End Function

    ''' <summary>How many of this process's open handles are on the given file (read from /proc).</summary>
    Public Shared Function OpenHandles(file As String) As Integer
        Dim buf(4095) As Byte, n = 0
        For Each fd In IO.Directory.GetFileSystemEntries("/proc/self/fd")
            Dim len = readlink(fd, buf, New IntPtr(buf.Length)).ToInt32()
            If len > 0 AndAlso System.Text.Encoding.UTF8.GetString(buf, 0, len).StartsWith(file) Then n += 1
        Next
        Return n
    End Function

    ''' <summary>Throws while this process still holds the file open (Mono keeps sharing between its own streams).</summary>
    Public Shared Sub AssertNotOpen(file As String)
        Using New IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler ValraBex.Helper.Connection, OnConnection
        If Boxes IsNot Nothing Then Boxes.Dispose()
        GaltaRel.Helper.cFilesCol.Clear()
        GaltaRel.Helper.cFoldersCol.Clear()
        GaltaRel.Helper.ScanResponse = GaltaRel.Helper.ScanFilesResponse.Accepted
        Try
            For Each f In IO.Directory.GetFiles(Folder, "*", IO.SearchOption.AllDirectories)
                IO.File.SetAttributes(f, IO.FileAttributes.Normal)
            Next
            IO.Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub
End Class
