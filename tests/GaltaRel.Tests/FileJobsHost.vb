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
    Private ReadOnly OnConnection As ValraBex.Helper.ConnectionEventHandler = AddressOf Connection
    Private WithEvents BoxCloser As Timer
    Private BoxAnswer As DialogResult
    Public BoxesClosed As Integer
    Public ReadOnly Boxes As New List(Of String)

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
        SyncLock Events
            Events.Add(ID.ToString & "|" & CStr(D1) & "|" & Plain & "|" & CStr(AddData))
        End SyncLock
    End Sub

    ''' <summary>Path of a file in the test folder, written with the given bytes count.</summary>
    Public Function MakeFile(name As String, Optional size As Integer = 100) As String
        Dim p = IO.Path.Combine(Folder, name)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(p))
        Dim data(size - 1) As Byte
        For i = 0 To size - 1 : data(i) = CByte((i * 7 + name.Length) Mod 251) : Next
        IO.File.WriteAllBytes(p, data)
        Return p
    End Function

    ''' <summary>Every MsgBox the library shows from now on is answered with this result.</summary>
    Public Sub AnswerBoxes(answer As DialogResult)
        BoxAnswer = answer
        BoxCloser = New Timer With {.Interval = 200}
        BoxCloser.Start()
    End Sub

    Private Sub BoxCloser_Tick(sender As Object, e As EventArgs) Handles BoxCloser.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If Not f.Modal Then Continue For
            ' Mono's message box keeps its text in a private field.
            Boxes.Add(CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(f)))
            f.DialogResult = BoxAnswer : BoxesClosed += 1
        Next
    End Sub

    ''' <summary>Waits, pumping messages, until an event whose text contains what turns up.</summary>
    Public Function WaitFor(what As String, Optional seconds As Integer = 20) As String
        Dim until = Now.AddSeconds(seconds)
        Do
            SyncLock Events
                Dim hit = Events.FirstOrDefault(Function(s) s.Contains(what))
                If hit IsNot Nothing Then Return hit
            End SyncLock
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop While Now < until
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler ValraBex.Helper.Connection, OnConnection
        If BoxCloser IsNot Nothing Then BoxCloser.Dispose()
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
