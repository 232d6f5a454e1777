''' <summary>
''' G24 against the FTP server that tests/run starts on 127.0.0.1 (FTP_PORT, FTP_ROOT).
''' </summary>
Public Class FtpTests

    Private ReadOnly Root As String = Environment.GetEnvironmentVariable("FTP_ROOT")
    Private ReadOnly Events As New List(Of FTPServer.ConnectionEnums)

    Private Function Connect(Optional password As String = "secret", Optional mode As FTPServer.ConnectionModeEnums = FTPServer.ConnectionModeEnums.Synch) As FTPServer
        Dim ftp As New FTPServer
        AddHandler ftp.Connection, Sub(ID, Dane)
                                       SyncLock Events
                                           Events.Add(ID)
                                       End SyncLock
                                   End Sub
        ftp.ServerStatuses.ConnectionMode = mode
        ftp.RemoteHost = "127.0.0.1"
        ftp.RemotePort = CInt(Environment.GetEnvironmentVariable("FTP_PORT"))
        ftp.RemoteUser = "tester"
        ftp.RemotePassword = password
        ftp.ConnectToServer()
        Return ftp
    End Function

    Private Function NewRemoteFolder(name As String) As String
        Dim folder As String = Path.Combine(Root, name)
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    <Fact>
    Public Sub G24_ConnectListUploadDownload()
        File.WriteAllText(Path.Combine(NewRemoteFolder("g24"), "old.txt"), "old")
        Dim local As String = Path.Combine(Path.GetTempPath(), "g24-up.bin")
        Dim data(3000) As Byte
        Call New Random(24).NextBytes(data)
        ' A CR LF pair, which an ASCII-type transfer would store as LF alone.
        data(1000) = 13
        data(1001) = 10
        File.WriteAllBytes(local, data)

        Dim ftp As FTPServer = Connect()
        Assert.True(ftp.ServerStatuses.LoggedIN)
        ftp.ServerDir("/g24")
        Assert.Equal("old.txt", ftp.FilesList.Single().Text)
        ' The local file may be open elsewhere for reading while it is uploaded.
        Using File.OpenRead(local)
            ftp.upload(local)
        End Using
        Assert.Equal(data, File.ReadAllBytes(Path.Combine(Root, "g24", "g24-up.bin")))
        ftp.SetBinaryMode(True)
        Assert.Equal(3001L, ftp.GetFileSize("g24-up.bin"))
        Dim back As String = local & ".back"
        File.Delete(back)
        ftp.DownloadFiles("g24-up.bin", back, False, "g24-up.bin")
        Assert.Equal(data, File.ReadAllBytes(back))
        Assert.Contains(FTPServer.ConnectionEnums.TransferComplete, Events)
        Dim names As Func(Of String()) = Function() Directory.GetFileSystemEntries(Path.Combine(Root, "g24")).Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n).ToArray()
        ftp.mkdir("inner")
        ftp.renameRemoteFile("old.txt", "b.txt")
        Assert.Equal({"b.txt", "g24-up.bin", "inner"}, names())
        ftp.deleteRemoteFile("b.txt")
        ftp.rmdir("inner")
        Assert.Equal({"g24-up.bin"}, names())
        ftp.GoUp()
        Assert.Equal("/", ftp.RemotePath)
        ftp.close()
        Assert.False(ftp.ServerStatuses.LoggedIN)
    End Sub

    <Fact>
    Public Sub DownloadReplacesOrResumesTheLocalFile()
        Dim remote As String = Path.Combine(NewRemoteFolder("down"), "r.txt")
        File.WriteAllText(remote, "0123456789")
        Dim local As String = Path.Combine(Path.GetTempPath(), "down-r.txt")
        Dim ftp As FTPServer = Connect()
        ftp.ServerDir("/down")
        File.WriteAllText(local, "a much longer local file")
        ftp.DownloadFiles("r.txt", local, False, "r.txt")
        Assert.Equal("0123456789", File.ReadAllText(local))
        File.WriteAllText(local, "01234")
        ftp.DownloadFiles("r.txt", local, True, "r.txt")
        Assert.Equal("0123456789", File.ReadAllText(local))
        ftp.close()
    End Sub

    <Fact>
    Public Sub LongListingAndOneMixingYearsAndTimesAreReadWhole()
        Dim folder As String = NewRemoteFolder("long")
        For i As Integer = 1 To 400
            File.WriteAllText(Path.Combine(folder, "file-with-a-rather-long-name-" & i & ".txt"), "x")
        Next
        folder = NewRemoteFolder("mixed")
        File.WriteAllText(Path.Combine(folder, "old.txt"), "o")
        File.SetLastWriteTime(Path.Combine(folder, "old.txt"), New DateTime(2020, 1, 2))
        File.WriteAllText(Path.Combine(folder, "new.txt"), "n")
        Dim ftp As FTPServer = Connect()
        ftp.ServerDir("/long")
        Assert.Equal(400, ftp.FilesList.Length)
        ftp.ServerDir("/mixed")
        Assert.Equal({"new.txt", "old.txt"}, ftp.FilesList.Select(Function(item) item.Text).OrderBy(Function(n) n))
        ftp.close()
    End Sub

    <Fact>
    Public Sub UploadResumeSendsOnlyTheMissingPart()
        Dim remote As String = Path.Combine(NewRemoteFolder("resume"), "resume.txt")
        File.WriteAllText(remote, "abcde")
        Dim local As String = Path.Combine(Path.GetTempPath(), "resume.txt")
        File.WriteAllText(local, "0123456789")
        Dim ftp As FTPServer = Connect()
        ftp.ServerDir("/resume")
        ftp.upload(local, True)
        Assert.Equal("abcde56789", File.ReadAllText(remote))
        File.Delete(remote)
        ftp.upload(local, True)
        Assert.Equal("0123456789", File.ReadAllText(remote))
        ftp.close()
    End Sub

    <Fact>
    Public Sub ErrorsAreReportedToTheHost()
        Dim reported As New List(Of String)
        Dim onConnection As ValraBex.Helper.ConnectionEventHandler =
            Sub(HpId, ID, D1, D2, D3, P1, P2, P3, Plain, ByRef AddData, ByRef AddData2) reported.Add(HpId & "/" & ID & "/" & Plain)
        AddHandler ValraBex.Helper.Connection, onConnection
        Try
            Dim refused As FTPServer = Connect("wrong")
            Assert.False(refused.ServerStatuses.LoggedIN)
            Assert.Contains(FTPServer.ConnectionEnums.ErrorOcurredStop, Events)
            Assert.Contains(reported, Function(r) r.StartsWith("19/3/"))

            File.WriteAllText(Path.Combine(NewRemoteFolder("errs"), "two.txt"), "ab")
            Directory.CreateDirectory(Path.Combine(Root, "errs", "taken"))
            Dim ftp As FTPServer = Connect()
            ftp.ServerDir("/errs")
            reported.Clear()
            ftp.ServerDir("/missing")
            Assert.Equal("/errs/", ftp.RemotePath)
            Assert.Contains(reported, Function(r) r.StartsWith("19/3/"))

            Events.Clear()
            reported.Clear()
            ftp.DownloadFiles("missing.txt", Path.Combine(Path.GetTempPath(), "missing.txt"), False, "missing.txt")
            Assert.Equal(FTPServer.ConnectionEnums.ErrorOcurredStop, Assert.Single(Events))
            Assert.Contains(reported, Function(r) r.StartsWith("19/3/"))
            ' The refused download leaves the local file closed.
            File.WriteAllText(Path.Combine(Path.GetTempPath(), "missing.txt"), "")

            Events.Clear()
            reported.Clear()
            ftp.DownloadFiles("two.txt", Path.Combine(Path.GetTempPath(), "no-such-folder", "two.txt"), False, "two.txt")
            Assert.Equal(FTPServer.ConnectionEnums.ErrorOcurredStop, Assert.Single(Events))
            Assert.Contains(reported, Function(r) r.StartsWith("19/3/"))

            ' STOR onto a remote folder's name is refused; the file is not sent and the next
            ' command reads its own reply.
            reported.Clear()
            Dim taken As String = Path.Combine(Path.GetTempPath(), "taken")
            File.WriteAllText(taken, "data")
            ftp.upload(taken)
            Assert.Contains(reported, Function(r) r.StartsWith("19/3/"))
            Assert.Equal(2L, ftp.GetFileSize("two.txt"))
            ftp.close()
        Finally
            RemoveHandler ValraBex.Helper.Connection, onConnection
        End Try
    End Sub

    <Fact>
    Public Sub AsynchConnectSendsUserOnceConnectedAndDisconnects()
        Dim reported As New List(Of String)
        Dim onConnection As ValraBex.Helper.ConnectionEventHandler =
            Sub(HpId, ID, D1, D2, D3, P1, P2, P3, Plain, ByRef AddData, ByRef AddData2)
                SyncLock reported
                    reported.Add(HpId & "/" & ID & "/" & D1)
                End SyncLock
            End Sub
        AddHandler ValraBex.Helper.Connection, onConnection
        Try
            Dim ftp As FTPServer = Connect(mode:=FTPServer.ConnectionModeEnums.Asynch)
            ' The send of USER completes (19/4/24) only on a connected socket.
            Assert.True(Threading.SpinWait.SpinUntil(Function() reported.Contains("19/4/24"), 10000))
            Assert.Equal(FTPServer.ConnectionEnums.Connected, Assert.Single(Events))
            ftp.Disconnect()
            Assert.True(Threading.SpinWait.SpinUntil(Function() Events.Contains(FTPServer.ConnectionEnums.Disconected), 10000))

            ' Nothing listens on port 1, so the connect fails and is reported as an error.
            Events.Clear()
            ftp.RemotePort = 1
            ftp.ConnectToServer()
            Assert.True(Threading.SpinWait.SpinUntil(Function() Events.Count > 0, 10000))
            Assert.Equal(FTPServer.ConnectionEnums.ErrorOcurredStop, Assert.Single(Events))
        Finally
            RemoveHandler ValraBex.Helper.Connection, onConnection
        End Try
    End Sub

End Class
