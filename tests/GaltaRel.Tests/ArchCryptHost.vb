''' <summary>
''' The host side of the archive and cryptography tests: a temporary folder, a registry branch of
''' its own (a fresh SoftName), and the answers a program gives through ValraBex.Helper.Connection
''' ("passarch", "pass", "salt", "mymess"). A message box the library shows itself is closed by
''' Boxes with the next of its Answers, Yes once they run out.
''' </summary>
Friend NotInheritable Class ArchCryptHost
    Implements IDisposable

    Public ReadOnly Root As String
    Public ArchPassword As String = ""
    Public PassAnswer As String = ""
    Public MesAnswer As SoftFunctions.MessageResponsesEnum = SoftFunctions.MessageResponsesEnum.NotAnswered
    Public ReadOnly Boxes As New BoxCloser(DialogResult.Yes)
    Public ReadOnly Seen As New List(Of String)
    Private ReadOnly SoftNameBefore As String = ValraBex.Helper.SoftName

    Public Sub New()
        Root = IO.Path.Combine(IO.Path.GetTempPath(), "galtarel-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(Root)
        ' A registry branch of its own, so options of one test never reach another.
        ValraBex.Helper.SoftName = "GaltaRelTests" & Guid.NewGuid().ToString("N")
        ' As at program start: nothing loaded, nothing selected, nothing aborted.
        Archive.ArchHelper.OPT = New Archive.ArchHelper.ArchOptions()
        GaltaRel.Helper.cFilesCol.Clear()
        GaltaRel.Helper.ScanResponse = GaltaRel.Helper.ScanFilesResponse.Accepted
        Archives.CurrentPassword = ""
        AddHandler ValraBex.Helper.Connection, AddressOf OnConnection
    End Sub

    ''' <summary>Writes an option where the program keeps it (HKCU under the program's key).</summary>
    Public Sub SetOption(ByVal KeyName As String, ByVal ValueName As String, ByVal Value As Object)
        Reg.SetValue(True, KeyName, ValueName, Value)
    End Sub

    Public Function MakeFile(ByVal RelPath As String, ByVal Size As Integer, Optional ByVal Seed As Integer = 1) As String
        Return TestFiles.WriteFile(IO.Path.Combine(Root, RelPath), Size, Seed)
    End Function

    Public Function Dir(ByVal RelPath As String) As String
        Dim full As String = IO.Path.Combine(Root, RelPath)
        IO.Directory.CreateDirectory(full)
        Return full
    End Function

    ''' <summary>Selects items the way the Archive.Executors read them: ShellFileInfo with FileInfo/DirectoryInfo in Data2.</summary>
    Public Shared Sub SelectShell(ParamArray Paths() As String)
        GaltaRel.Helper.cFilesCol.Clear()
        For Each p As String In Paths
            Dim sfi As New GaltaRel.Helper.ShellFileInfo
            sfi.Path = p
            sfi.IsFolder = IO.Directory.Exists(p)
            If sfi.IsFolder Then sfi.Data2 = New IO.DirectoryInfo(p) Else sfi.Data2 = New IO.FileInfo(p)
            GaltaRel.Helper.cFilesCol.Add(sfi)
        Next
    End Sub

    ''' <summary>Selects plain strings: paths on disk or entry names in an archive.</summary>
    Public Shared Sub SelectNames(ParamArray Names() As String)
        GaltaRel.Helper.cFilesCol.Clear()
        For Each n As String In Names
            GaltaRel.Helper.cFilesCol.Add(n)
        Next
    End Sub

    ''' <summary>Runs a Debian tool; returns its exit code, stdout in Output.</summary>
    Public Shared Function Tool(ByVal Exe As String, ByVal Args As String, Optional ByRef Output As String = Nothing) As Integer
        Dim psi As New ProcessStartInfo(Exe, Args)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        Using p As Process = Process.Start(psi)
            Output = p.StandardOutput.ReadToEnd()
            p.StandardError.ReadToEnd()
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

    Public Shared Function SameBytes(ByVal A As String, ByVal B As String) As Boolean
        Return IO.File.Exists(A) AndAlso IO.File.Exists(B) AndAlso IO.File.ReadAllBytes(A).SequenceEqual(IO.File.ReadAllBytes(B))
    End Function

    Private Sub OnConnection(ByVal HpId As ValraBex.Helper.Messkeys, ByVal ID As ValraBex.Helper.ConnectionTypes, ByVal D1 As Object, ByVal D2 As Object,
                             ByVal D3 As Object, ByVal P1 As String, ByVal P2 As String, ByVal P3 As String, ByVal Plain As String,
                             ByRef AddData As Object, ByRef AddData2 As Object)
        Seen.Add(ID.ToString() & ":" & Plain & ":" & CStr(D1) & ":" & CStr(D2))
        Select Case Plain
            Case "passarch" : Archives.CurrentPassword = ArchPassword
            Case "pass" : Cryptography.CryptographyHelper.SaltStr = PassAnswer
            ' The salt a program derives from the password it is given.
            Case "salt" : Cryptography.CryptographyHelper.SaltStr = StrReverse(P3) & "#salt"
            Case "mymess" : SoftFunctions.MyMessSetup.Response = MesAnswer
        End Select
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler ValraBex.Helper.Connection, AddressOf OnConnection
        Boxes.Dispose()
        GaltaRel.Helper.cFilesCol.Clear()
        ValraBex.Helper.SoftName = SoftNameBefore
        Try
            IO.Directory.Delete(Root, True)
        Catch
        End Try
    End Sub
End Class
