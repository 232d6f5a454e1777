Option Compare Text

Imports System
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports ValraBex
Imports System.Drawing

Public Class FTPServer


#Region "Class Variables"

#Region "Internal Processing"
    'offers multiple connection modes
    Public ServerStatuses As ServerStatusesStruct

    Public Event Connection As ConnectionEventHandler

    Dim sEvents As SocketAsyncEventArgs 'Nowa funkcja za pomocą, której można przechwycić zdarzenia
    Dim sHandler As EventHandler(Of SocketAsyncEventArgs) 'Handler do każdego ze zdarzeń

    Private Event Completed As EventHandler(Of SocketAsyncEventArgs) 'Event otrzymujący SocketAsyncEventargs

#End Region

#Region "FTP Server Properties"
    'host name or ip address of the FTP server
    Public RemoteHost As String
    'remote path - current folder on the ftp site
    Public RemotePath As String
    'user name to login
    Public RemoteUser As String
    'password to login
    Public RemotePassword As String
    'port # to the ftp site - server port
    Public RemotePort As Integer
#End Region

    Private bytes As Integer
    Private ServerSocket As Socket
    Private retValue As Integer
    Private mes As String
    Private Reply As String
    Private Pending As String = ""

    ''' <summary>
    ''' BLOCK_SIZE is Shared, so it is set before any instance field, and the buffer is always 512
    ''' bytes even though its declaration comes later.
    ''' </summary>
    Private buffer() As Byte = New Byte((BLOCK_SIZE - 1)) {}
    Private ASCII As Encoding = Encoding.ASCII
    ''' <summary>
    ''' Joined into one pattern, so each listing line is read by the first of them that fits it.
    ''' The first five read Unix-style lines, with a year or an hh:mm time; the last reads lines
    ''' like "03-15-21 02:30PM &lt;DIR&gt; name".
    ''' </summary>
    Private ParseFormats() As String = { _
        "(?<dir>[\-d])(?<permission>([\-r][\-w][\-xs]){3})\s+\d+\s+\w+\s+\w+\s+(?<size>\d+)\s+(?<timestamp>\w+\s+\d+\s+\d{4})\s+(?<name>.+)", _
        "(?<dir>[\-d])(?<permission>([\-r][\-w][\-xs]){3})\s+\d+\s+\d+\s+(?<size>\d+)\s+(?<timestamp>\w+\s+\d+\s+\d{4})\s+(?<name>.+)", _
        "(?<dir>[\-d])(?<permission>([\-r][\-w][\-xs]){3})\s+\d+\s+\d+\s+(?<size>\d+)\s+(?<timestamp>\w+\s+\d+\s+\d{1,2}:\d{2})\s+(?<name>.+)", _
        "(?<dir>[\-d])(?<permission>([\-r][\-w][\-xs]){3})\s+\d+\s+\w+\s+\w+\s+(?<size>\d+)\s+(?<timestamp>\w+\s+\d+\s+\d{1,2}:\d{2})\s+(?<name>.+)", _
        "(?<dir>[\-d])(?<permission>([\-r][\-w][\-xs]){3})(\s+)(?<size>(\d+))(\s+)(?<ctbit>(\w+\s\w+))(\s+)(?<size2>(\d+))\s+(?<timestamp>\w+\s+\d+\s+\d{2}:\d{2})\s+(?<name>.+)", _
        "(?<timestamp>\d{2}\-\d{2}\-\d{2}\s+\d{2}:\d{2}[Aa|Pp][mM])\s+(?<dir>\<\w+\>){0,1}(?<size>\d+){0,1}\s+(?<name>.+)"}
    Private Shared BLOCK_SIZE As Integer = &H200

#End Region

   
#Region "Class Constructor"

    Sub New()

        Try
            RemoteHost = "192.168.1.62"
            RemotePath = "/"
            RemoteUser = "anonymous"
            RemotePassword = ""
            RemotePort = 21
            ServerStatuses.LoggedIN = False

            sEvents = New SocketAsyncEventArgs 'Inicjuje zmienna do przechwytywania eventów

            sHandler = AddressOf FTPServer_Completed
            AddHandler sEvents.Completed, sHandler

        Catch ex As Exception
            Dim Message As String = ex.Message
        End Try
    End Sub

#End Region

#Region "Private Methods"


#Region "Parse Data"

    Public DirsList() As ListViewItem
    Public FilesList() As ListViewItem

    ''' <summary>
    ''' Changes to dirName, reads its listing, and fills DirsList and FilesList. ListingReady is
    ''' raised on every path that gets past the LIST reply check.
    ''' </summary>
    Public Sub ServerDir(ByVal dirName As String)
        On Error Resume Next

        If CheckConnection() = False Then Exit Sub

        dirName = Files.MiscFileRoutines.AddSlashWeb(dirName)

        If dirName.Equals(".") Then
            Exit Sub
        End If

        Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.WebTools, ValraBex.Helper.ConnectionTypes.Info, 9, 0, 0, "", "", "", dirName, 0, 0)
        SendCommand("CWD " & dirName)
        ' RemotePath changes only after the server accepts CWD with 250, so a refused change keeps
        ' the previous folder.
        If (retValue <> 250) Then
            RaiseEvent Connection(ConnectionEnums.ErrorOcurredStop, 0)
            Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.WebTools, ValraBex.Helper.ConnectionTypes.ErrorStop, 1, 0, 0, "", "", "", Reply.Substring(4), 0, 0)
            Return
        End If
        RemotePath = dirName
        ' PASV has to be sent before LIST so the server has a data port ready for the listing.
        Dim dataSocket As Socket = Me.createDataSocket
        SendCommand("LIST")
        If ((retValue <> 150) And (retValue <> 125)) Then
            RaiseEvent Connection(ConnectionEnums.ErrorOcurredStop, 0)
            Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.WebTools, ValraBex.Helper.ConnectionTypes.ErrorStop, 1, 0, 0, "", "", "", Reply.Substring(4), 0, 0)
            Return
        End If
        Dim s As String = ""
        Do
            Dim bytes As Integer = dataSocket.Receive(Me.buffer, Me.buffer.Length, SocketFlags.None)
            s = (s & Me.ASCII.GetString(Me.buffer, 0, bytes))
            If (bytes <= 0) Then
                Exit Do
            End If
        Loop
        Dim lineFeed As Char() = New Char() {Microsoft.VisualBasic.ChrW(10)}
        ' The data connection is closed before the 226 completion reply is read from the control
        ' connection.
        dataSocket.Close()
        ReadServerReply()
        If (retValue = 226) Then
            Dim folderImage As Integer = SystemProcs.SystemImageListManager.IconIndexFromFileDisk(Environment.SystemDirectory, True)
            Dim Items As Integer = 10

            ' Both arrays start with 11 slots (0 to 10). Past that they grow by one slot per item,
            ' and at the end they are trimmed to the real count, e.g. 3 folders leave DirsList(0
            ' to 2).
            ReDim FilesList(Items)
            ReDim DirsList(Items)

            Dim dirCount As Integer = 0, fileCount As Integer = 0
            Dim matches As MatchCollection = Me.GetMatchingRegex(s)
            Dim lines As String() = Nothing
            If (((matches.Count = 0) Or (matches Is Nothing))) Then
                lines = s.Split(lineFeed)
            Else
                Dim FI As Helper.ShellFileInfo
                Dim i As Integer
                For i = 0 To matches.Count - 1
                    Dim m As Match = matches.Item(i)
                    FI = Nothing
                    Dim NameString As String = m.Groups("name").Value
                    FI.DisplayName = NameString.Trim.Trim(Char.Parse(" "))
                    Dim LI As New ListViewItem(FI.DisplayName)
                    Dim dat As String = (DateTime.Parse(m.Groups("timestamp").Value)).ToString
                    Dim perm As String = m.Groups("permission").Value
                    FI.Path = dirName & FI.DisplayName
                    Dim dirString As String = m.Groups("dir").Value
                    ' The "d" of a Unix line and the "<DIR>" of the last format both count as
                    ' folders. Files give "-" or an empty group.
                    If dirString <> "" And dirString <> "-" Then
                        LI.SubItems.Add("")
                        LI.SubItems.Add(dat)
                        LI.SubItems.Add(perm)
                        LI.ImageIndex = folderImage
                        FI.IsFolder = True
                        FI.Data1 = 0
                        LI.Tag = FI
                        ' The hidden last column holds "A" + name for folders and "B" + name for
                        ' files, so sorting on it puts folders before files.
                        LI.SubItems.Add("A" & FI.DisplayName)
                        DirsList(dirCount) = LI
                        dirCount = dirCount + 1

                        If dirCount > Items Then

                            ReDim Preserve DirsList(dirCount)

                            ' Notify screen there are new items
                            Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.General, ValraBex.Helper.ConnectionTypes.EventDo, 0, 0, 0, "", "", "", "", 0, 0)
                        End If

                    Else
                        Dim fileSize As Long
                        ' A size that does not parse leaves fileSize at 0.
                        Long.TryParse(m.Groups("size").Value, fileSize)
                        Dim sizeText As String = Mathematic.CurrencyToString(False, fileSize, Mathematic.CurrencyMethoda.Auto, True)
                        FI.Data1 = fileSize
                        LI.SubItems.Add(sizeText)

                        LI.SubItems.Add(dat)
                        LI.SubItems.Add(perm)
                        LI.ImageIndex = SystemProcs.SystemImageListManager.IconIndexFromFileAttr(FI.DisplayName, True)
                        FI.IsFolder = False
                        LI.Tag = FI
                        LI.SubItems.Add("B" & FI.DisplayName)
                        FilesList(fileCount) = LI
                        fileCount = fileCount + 1

                        If fileCount > Items Then
                            ReDim Preserve FilesList(fileCount)

                            ' Notify screen there are new items
                            Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.General, ValraBex.Helper.ConnectionTypes.EventDo, 0, 0, 0, "", "", "", "", 0, 0)
                        End If
                    End If
                Next
            End If

            ' An empty group leaves the list as Nothing, not as an empty array.
            If fileCount = 0 Then
                FilesList = Nothing
            Else
                ReDim Preserve FilesList(fileCount - 1)
            End If

            If dirCount = 0 Then
                DirsList = Nothing
            Else
                ReDim Preserve DirsList(dirCount - 1)
            End If
        Else
            Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.WebTools, ValraBex.Helper.ConnectionTypes.ErrorStop, 1, 0, 0, "", "", "", Reply.Substring(4), 0, 0)
        End If

        RaiseEvent Connection(ConnectionEnums.ListingReady, 0)
    End Sub

    Private Function GetMatchingRegex(ByVal line As String) As MatchCollection
        On Error Resume Next

        Return New Regex(String.Join("|", Me.ParseFormats)).Matches(line)
    End Function

#End Region

    ''' <summary>
    ''' Cuts the last part off RemotePath, e.g. "/a/b/" becomes "/a/b" and then "/a". A path with
    ''' only its leading slash left, like "/a", goes to the root.
    ''' </summary>
    Public Sub GoUp()
        On Error Resume Next

        Dim _ParentDir As String = Me.RemotePath

        If (_ParentDir.EndsWith("/")) Then
            _ParentDir = _ParentDir.TrimEnd
            _ParentDir = _ParentDir.TrimEnd(Char.Parse("/"))
        End If

        Dim i As Integer = _ParentDir.LastIndexOf("/")

        If i = 0 Then
            ServerDir("/")
            Exit Sub
        End If

        Dim Path As String = Left(_ParentDir, i)

        ServerDir(Path)
    End Sub

    Private Function CheckConnection() As Boolean
        On Error Resume Next

        If ServerSocket.Connected = False Then
            Dim ID As Short
            RaiseEvent Connection(ConnectionEnums.ErrorOcurredStop, 0)

            ' With no operation done yet, or after a disconnect, a different message ID is
            ' reported than after a lost connection.
            If sEvents.LastOperation = SocketAsyncOperation.None Or sEvents.LastOperation = SocketAsyncOperation.Disconnect Then
                ID = 20
            Else
                ID = 14
            End If

            Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.WebTools, ValraBex.Helper.ConnectionTypes.Status, ID, 0, 0, "", "", "", "", 0, 0)

            Return False
        End If

        Return True
    End Function

    Public Sub Disconnect()
        On Error Resume Next
        ' Asynchroniczne rozłączanie
        Select Case ServerStatuses.ConnectionMode

            Case ConnectionModeEnums.Asynch

                Dim Stan As Boolean = False

                ' DisconnectAsync returns False when it finished at once, and then Completed is
                ' not raised, so the Disconected event is sent here.
                Stan = ServerSocket.DisconnectAsync(sEvents)

                If Stan = False Then
                    RaiseEvent Connection(ConnectionEnums.Disconected, 0)
                    ServerStatuses.LoggedIN = False
                End If
            Case ConnectionModeEnums.Synch
                ServerSocket.Disconnect(False)

                RaiseEvent Connection(ConnectionEnums.Disconected, 0)

                ServerStatuses.LoggedIN = False
        End Select

    End Sub

    Private Sub ConnectionEstablished()
        On Error Resume Next

        Select Case ServerStatuses.ConnectionMode

            Case ConnectionModeEnums.Asynch

                SendCommand("USER " & Me.RemoteUser)

            Case ConnectionModeEnums.Synch
                Me.SendCommand("USER " & Me.RemoteUser)
                ' USER may answer 331, which asks for a password, or 230, already logged in. PASS
                ' must then give 230 or 202.
                If ((Me.retValue <> 331) And (Me.retValue <> 230)) Then
                    Me.cleanup()
                Else
                    If (Me.retValue <> 230) Then
                        Me.SendCommand("PASS " & Me.RemotePassword)
                        If ((Me.retValue <> 230) And (Me.retValue <> 202)) Then
                            Me.cleanup()
                            GoTo LoginFailed
                        End If
                    End If
                    ' After a successful login the listing of RemotePath is loaded straight away.
                    ServerStatuses.LoggedIN = True

                    ServerDir(Me.RemotePath)

                    Exit Sub
                End If
LoginFailed:
                RaiseEvent Connection(ConnectionEnums.ErrorOcurredStop, 0)
                Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.WebTools, ValraBex.Helper.ConnectionTypes.ErrorStop, 1, 0, 0, "", "", "", Reply.Substring(4), 0, 0)

        End Select


    End Sub

    Public Sub ConnectToServer()
        
        Dim IPEndPoint As IPEndPoint
        Dim Stan As Boolean

        Me.ServerStatuses.LoggedIN = False

        Select Case ServerStatuses.ConnectionMode

            Case ConnectionModeEnums.Asynch

                Try

                    Me.ServerSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

                    IPEndPoint = New System.Net.IPEndPoint(System.Net.Dns.GetHostEntry(Me.RemoteHost).AddressList(0), Me.RemotePort)

                    sEvents.RemoteEndPoint = IPEndPoint

                    Stan = False

                    Stan = Me.ServerSocket.ConnectAsync(sEvents)

                    If Stan = False Then
                        If sEvents.SocketError <> SocketError.Success Then Throw New SocketException(sEvents.SocketError)
                        RaiseEvent Connection(ConnectionEnums.Connected, 0)
                        ConnectionEstablished()
                    End If

                Catch ex As Exception
                    RaiseEvent Connection(ConnectionEnums.ErrorOcurredStop, 0)
                    Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.WebTools, ValraBex.Helper.ConnectionTypes.ErrorStop, 1, 0, 0, "", "", "", ex.Message, 0, 0)

                End Try

            Case ConnectionModeEnums.Synch
                Try
                    Me.ServerSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    IPEndPoint = New System.Net.IPEndPoint(Dns.GetHostEntry(Me.RemoteHost).AddressList(0), Me.RemotePort)
                    sEvents.RemoteEndPoint = IPEndPoint
                    Me.ServerSocket.Connect(IPEndPoint)
                Catch ex As Exception
                    RaiseEvent Connection(ConnectionEnums.ErrorOcurredStop, 0)
                    Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.WebTools, ValraBex.Helper.ConnectionTypes.ErrorStop, 1, 0, 0, "", "", "", "", 0, 0)
                    Return
                End Try

                ReadServerReply()
                ' A new connection must greet with 220 before USER is sent.
                If (Me.retValue <> 220) Then
                    Me.close()
                Else
                    ConnectionEstablished()
                    Exit Sub
                End If

                RaiseEvent Connection(ConnectionEnums.ErrorOcurredStop, 0)
                Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.WebTools, ValraBex.Helper.ConnectionTypes.ErrorStop, 1, 0, 0, "", "", "", Reply.Substring(4), 0, 0)

        End Select

    End Sub

    Private Sub SendCommand(ByVal command As String)
        On Error Resume Next

        Dim data() As Byte = Encoding.ASCII.GetBytes(CType(command & ControlChars.CrLf, Char()))
        Select Case ServerStatuses.ConnectionMode

            Case ConnectionModeEnums.Asynch

                ' In asynch mode the reply is not read, so Reply and retValue still hold an
                ' earlier reply when the caller checks them.
                sEvents.SetBuffer(data, 0, data.Length)
                Me.ServerSocket.SendAsync(sEvents)

            Case ConnectionModeEnums.Synch

                ' In synch mode the reply is read at once, so retValue belongs to this command
                ' when the call returns.
                Me.ServerSocket.Send(data, data.Length, SocketFlags.None)
                Me.ReadServerReply()
        End Select

    End Sub

    Public Sub Abort()
        On Error Resume Next

        If CheckConnection() = False Then Exit Sub

        SendCommand("ABOR")
        If ServerStatuses.ConnectionMode = ConnectionModeEnums.Synch Then
            If (Me.retValue = 200) Then
                Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.WebTools, ValraBex.Helper.ConnectionTypes.ErrorStop, 23, 0, 0, "", "", "", Reply.Substring(4), 0, 0)
            Else
                Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.WebTools, ValraBex.Helper.ConnectionTypes.ErrorStop, 0, 0, 0, "", "", "", Reply.Substring(4), 0, 0)
            End If
        End If
    End Sub
#End Region

#Region "File operations"

    ''' <summary>
    ''' The local file is created empty when missing so it can be opened with FileMode.Open. Resume
    ''' then starts from its current length.
    ''' </summary>
    Public Sub DownloadFiles(ByVal remFileName As String, ByVal locFileName As String, ByVal ResumeTransfer As Boolean, ByVal CurrentFile As String)
        Dim output As FileStream = Nothing
        Try
            Dim dataSocket As Socket
            Dim offset As Long
            Dim str As Stream
            Dim fPosition As Long


            If CheckConnection() = False Then Exit Sub
            Me.SetBinaryMode(True)
            If Not File.Exists(locFileName) Then
                str = File.Create(locFileName)
                str.Close()
            End If
            output = New FileStream(locFileName, FileMode.Open)
            If Not ResumeTransfer Then output.SetLength(0)
            ' The data socket is opened before REST and RETR, which keeps the order PASV, REST,
            ' RETR.
            dataSocket = Me.createDataSocket


            offset = 0
            If ResumeTransfer Then
                offset = output.Length
                If (offset > 0) Then
                    ' REST is sent only for a non-empty local file. If the server does not answer
                    ' 350, the transfer restarts from offset 0 into the emptied local file.
                    Me.SendCommand(("REST " & offset))
                    If (Me.retValue <> 350) Then
                        Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.WebTools, ValraBex.Helper.ConnectionTypes.ErrorStop, 25, 0, 0, "", "", "", Reply.Substring(4), 0, 0)
                        offset = 0
                        output.SetLength(0)
                    End If
                End If
                If (offset > 0) Then
                    fPosition = output.Seek(offset, SeekOrigin.Begin)
                End If
            End If
            Me.SendCommand(("RETR " & remFileName))
            If ((Me.retValue <> 150) And (Me.retValue <> 125)) Then
                output.Close()
                dataSocket.Close()
                RaiseEvent Connection(ConnectionEnums.ErrorOcurredStop, 0)
                Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.WebTools, ValraBex.Helper.ConnectionTypes.ErrorStop, 25, 0, 0, "", "", "", Reply.Substring(4), 0, 0)
                Return
            Else
                RaiseEvent Connection(ConnectionEnums.TransferStart, CurrentFile)
                Try
                    Do
                        ' The loop ends when Receive returns 0, meaning the server closed the data
                        ' connection. The Downloading event carries the size of this chunk, not a
                        ' running total.
                        Me.bytes = dataSocket.Receive(Me.buffer, Me.buffer.Length, SocketFlags.None)
                        output.Write(Me.buffer, 0, Me.bytes)

                        If bytes > 0 Then

                            RaiseEvent Connection(ConnectionEnums.Downloading, bytes)

                        Else
                            Exit Do
                        End If
                    Loop
                Catch ex As SocketException
                    output.Close()
                    dataSocket.Close()
                    RaiseEvent Connection(ConnectionEnums.ErrorOcurredStop, 0)

                    Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.WebTools, ValraBex.Helper.ConnectionTypes.ErrorStop, 25, 0, 0, "", "", "", ex.Message, 0, 0)
                    Return
                End Try
            End If
            output.Close()
            If dataSocket.Connected Then
                dataSocket.Close()
            End If
            ReadServerReply()
            ' After the data connection closes, the server must confirm with 226 or 250.
            If ((Me.retValue <> 226) And (Me.retValue <> 250)) Then
                Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.WebTools, ValraBex.Helper.ConnectionTypes.ErrorStop, 25, 0, 0, "", "", "", Me.Reply.Substring(4), 0, 0)
                RaiseEvent Connection(ConnectionEnums.ErrorOcurredStop, CurrentFile)
            Else
                RaiseEvent Connection(ConnectionEnums.TransferComplete, CurrentFile)
            End If
        Catch ex As Exception
            Dim Error_Message As String = ex.Message
            If output IsNot Nothing Then output.Close()
            RaiseEvent Connection(ConnectionEnums.ErrorOcurredStop, 0)
            Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.WebTools, ValraBex.Helper.ConnectionTypes.ErrorStop, 25, 0, 0, "", "", "", Error_Message, 0, 0)
        End Try
    End Sub
    'get file size
    Public Function GetFileSize(ByVal vFileName As String) As Long
        On Error Resume Next
        Me.SendCommand("SIZE " & vFileName)
        Dim size As Long = 0
        If Me.retValue = 213 Then
            size = Long.Parse(Me.Reply.Substring(4))
            Return size
        End If

        Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.WebTools, ValraBex.Helper.ConnectionTypes.ErrorStop, 13, 0, 0, "", "", "", Reply.Substring(4), 0, 0)
        Return -1
    End Function
    'Sets the data transfer mode binary or ASCII
    Public Sub SetBinaryMode(ByVal mode As Boolean)
        If mode Then
            Me.SendCommand("TYPE I")
        Else
            Me.SendCommand("TYPE A")
        End If
        ' A reply other than 200 is not acted on, and the transfer that follows goes ahead.
        If (Me.retValue <> 200) Then
        End If
    End Sub

    Overloads Sub upload(ByVal fileName As String)
        upload(fileName, False)
    End Sub

    Overloads Sub upload(ByVal fileName As String, ByVal [resume] As Boolean)
        Dim dataSocket As Socket
        Dim offset As Long
        Dim input As FileStream

        If Not ServerStatuses.LoggedIN Then
            ConnectToServer()
        End If
        dataSocket = createDataSocket()
        offset = 0
        SetBinaryMode(True)

        If [resume] Then
            Try
                ' A -1 from GetFileSize fails the offset > 0 tests below, so the whole file is
                ' sent.
                offset = GetFileSize(System.IO.Path.GetFileName(fileName))
            Catch ex As Exception
                offset = 0
            End Try
        End If

        If offset > 0 Then
            SendCommand("REST " & offset)
            If retValue <> 350 Then
                offset = 0
            End If
        End If

        ' Only the file name is sent, so the file is stored in the current remote folder.
        SendCommand("STOR " & System.IO.Path.GetFileName(fileName))
        If retValue <> 125 And retValue <> 150 Then
            Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.WebTools, ValraBex.Helper.ConnectionTypes.ErrorStop, 1, 0, 0, "", "", "", Reply.Substring(4), 0, 0)
            dataSocket.Close()
            Return
        End If

        input = New FileStream(fileName, FileMode.Open, FileAccess.Read)
        If offset > 0 Then
            ' Skips the part the server already has, so the local and remote positions match after
            ' REST.
            input.Seek(offset, SeekOrigin.Begin)
        End If

        Console.WriteLine("Uploading file " & fileName & " to " & RemotePath)
        ' InlineAssignHelper stores the read count in bytes and returns it, so reading and testing
        ' happen in one expression. The loop stops when Read returns 0.
        While (InlineAssignHelper(bytes, input.Read(buffer, 0, buffer.Length))) > 0
            dataSocket.Send(buffer, bytes, SocketFlags.None)
        End While
        input.Close()
        Console.WriteLine("")
        If dataSocket.Connected Then dataSocket.Close()

        ReadServerReply()
        If retValue <> 226 And retValue <> 250 Then
            Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.WebTools, ValraBex.Helper.ConnectionTypes.ErrorStop, 1, 0, 0, "", "", "", Reply.Substring(4), 0, 0)
        End If
    End Sub

    Sub deleteRemoteFile(ByVal fileName As String)
        If Not ServerStatuses.LoggedIN Then
            ConnectToServer()
        End If

        SendCommand("DELE " & fileName)
        If retValue <> 250 Then
            Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.WebTools, ValraBex.Helper.ConnectionTypes.ErrorStop, 1, 0, 0, "", "", "", Reply.Substring(4), 0, 0)
        End If
    End Sub

    Sub renameRemoteFile(ByVal oldFileName As String, ByVal newFileName As String)
        If Not ServerStatuses.LoggedIN Then
            ConnectToServer()
        End If

        SendCommand("RNFR " & oldFileName)
        If retValue <> 350 Then
            Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.WebTools, ValraBex.Helper.ConnectionTypes.ErrorStop, 1, 0, 0, "", "", "", Reply.Substring(4), 0, 0)
        End If
        SendCommand("RNTO " & newFileName)
        If retValue <> 250 Then
            Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.WebTools, ValraBex.Helper.ConnectionTypes.ErrorStop, 1, 0, 0, "", "", "", Reply.Substring(4), 0, 0)
        End If
    End Sub

    Sub mkdir(ByVal dirName As String)
        If Not ServerStatuses.LoggedIN Then
            ConnectToServer()
        End If

        SendCommand("MKD " & dirName)
        ' Replies up to 400 count as success.
        If retValue > 400 Then
            Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.WebTools, ValraBex.Helper.ConnectionTypes.ErrorStop, 1, 0, 0, "", "", "", Reply.Substring(4), 0, 0)
        End If
    End Sub

    Sub rmdir(ByVal dirName As String)
        If Not ServerStatuses.LoggedIN Then
            ConnectToServer()
        End If

        SendCommand("RMD " & dirName)
        If retValue <> 250 Then
            Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.WebTools, ValraBex.Helper.ConnectionTypes.ErrorStop, 1, 0, 0, "", "", "", Reply.Substring(4), 0, 0)
        End If
    End Sub
    'closes connection to server and quits
    Sub close()
        ' QUIT is sent only when a control socket exists. cleanup always runs and clears LoggedIN.
        If Not (ServerSocket Is Nothing) Then
            SendCommand("QUIT")
        End If
        cleanup()
        Console.WriteLine("Closing...")
    End Sub

    ' :: FTP server reply
    Private Sub ReadServerReply()
        On Error Resume Next

        Me.mes = ""
        Me.Reply = Me.ReadReplyLine
        ' The first three characters are the numeric reply code that every caller tests through
        ' retValue.
        Me.retValue = Integer.Parse(Me.Reply.Substring(0, 3))

    End Sub

    ''' <summary>
    ''' Closes the control socket, sets it to Nothing and marks the session as logged out.
    ''' </summary>
    Private Sub cleanup()
        On Error Resume Next

        If Not (Me.ServerSocket Is Nothing) Then
            Me.ServerSocket.Close()
            Me.ServerSocket = Nothing
        End If
        ServerStatuses.LoggedIN = False
    End Sub

    ''' <summary>
    ''' Reads until a complete line has arrived and returns the first one. Replies that came with
    ''' it (such as 226 right behind 125) stay in Pending for the next call.
    ''' </summary>
    Private Function ReadReplyLine() As String
        On Error Resume Next

        Do While Me.Pending.IndexOf(ControlChars.Lf) < 0
            Me.bytes = 0
            Me.bytes = Me.ServerSocket.Receive(Me.buffer, Me.buffer.Length, SocketFlags.None)
            If Me.bytes <= 0 Then Return Me.mes
            Me.Pending = (Me.Pending & Me.ASCII.GetString(Me.buffer, 0, Me.bytes))
        Loop

        Dim lineEnd As Integer = Me.Pending.IndexOf(ControlChars.Lf)
        Me.mes = Me.Pending.Substring(0, lineEnd)
        Me.Pending = Me.Pending.Substring(lineEnd + 1)
        ' A dash after the three-digit code marks a multi-line reply that is still going, so the
        ' next line is read in its place until a line with a space there arrives.
        If Not Me.mes.Substring(3, 1).Equals(" ") Then
            Return Me.ReadReplyLine
        End If
        Return Me.mes
    End Function

    Private Function createDataSocket() As Socket
        Me.SendCommand("PASV")
        If (Me.retValue <> 227) Then
            Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.WebTools, ValraBex.Helper.ConnectionTypes.ErrorStop, 1, 0, 0, "", "", "", Reply.Substring(4), 0, 0)
        End If
        Dim index As Integer = Me.Reply.IndexOf("("c)
        Dim closeParen As Integer = Me.Reply.IndexOf(")"c)
        Dim s As String = Me.Reply.Substring((index + 1), ((closeParen - index) - 1))
        Dim numbers As Integer() = New Integer(5) {}
        Dim length As Integer = s.Length
        Dim part As Integer = -1
        Dim digits As String = ""
        Dim i As Integer = 0
        ' Scans the text between the parentheses digit by digit; any character other than a digit
        ' or a comma throws IOException with the whole reply.
        Do While ((i < length) And (part <= 6))
            Dim chr As Char = Char.Parse(s.Substring(i, 1))
            If Char.IsDigit(chr) Then
                digits = (digits & chr)
            ElseIf (chr <> ","c) Then
                Throw New IOException(("Malformed PASV reply: " & Me.Reply))
            End If
            If (((chr = ","c) Or ((i + 1) = length))) Then
                Try

                    ' part starts at -1 and is incremented before use, so the first number lands
                    ' in slot 0 and each comma moves to the next slot.
                    part += 1
                    numbers(part) = Integer.Parse(digits)
                    digits = ""
                Catch ex As Exception
                    Throw New IOException(("Malformed PASV reply: " & Me.Reply))
                End Try
            End If
            i += 1
        Loop
        ' The data port is the fifth number times 256 plus the sixth, e.g. "(192,168,1,2,19,137)"
        ' gives 19 * 256 + 137 = 5001. The address is the control connection's peer, not the first
        ' four numbers.
        Dim port As Integer = ((numbers(4) << 8) + numbers(5))
        Dim dataSocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim remoteEP As New IPEndPoint(CType(Me.ServerSocket.RemoteEndPoint, IPEndPoint).Address, port)
        Try
            dataSocket.Connect(remoteEP)
        Catch ex As Exception
            Throw New IOException("Can't connect to remote server")
        End Try
        Return dataSocket
    End Function
#End Region


#Region "Private Functions"

    ''' <summary>
    ''' Assigns value to target and returns it, for use inside a condition.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function
#End Region

#Region "Events"

    Private Sub FTPServer_Completed(sender As Object, e As SocketAsyncEventArgs) Handles Me.Completed
        On Error Resume Next

        Select Case e.LastOperation
            Case SocketAsyncOperation.Disconnect ' Rozłączenie
                RaiseEvent Connection(ConnectionEnums.Disconected, 0)
                ServerStatuses.LoggedIN = False
            Case SocketAsyncOperation.Connect ' Nawiązywanie połączenia
                If e.SocketError <> SocketError.Success Then
                    RaiseEvent Connection(ConnectionEnums.ErrorOcurredStop, 0)
                    Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.WebTools, ValraBex.Helper.ConnectionTypes.ErrorStop, 1, 0, 0, "", "", "", e.SocketError.ToString, 0, 0)
                    Exit Sub
                End If
                RaiseEvent Connection(ConnectionEnums.Connected, 0)
                ConnectionEstablished()
            Case SocketAsyncOperation.Send ' Wysłanie
                Helper.RaiseMyEvent(ValraBex.Helper.Messkeys.WebTools, ValraBex.Helper.ConnectionTypes.Info, 24, 0, 0, "", "", "", "", 0, 0)
            Case SocketAsyncOperation.Receive ' Odbiór
            Case SocketAsyncOperation.ReceiveFrom
            Case SocketAsyncOperation.ReceiveMessageFrom
            Case Else
        End Select
    End Sub

#End Region

#Region "Enumerators"

    ''' <summary>
    ''' Synch is the default value, so a new instance works synchronously until ConnectionMode is
    ''' changed.
    ''' </summary>
    Public Enum ConnectionModeEnums
        Synch
        Asynch
    End Enum

    ''' <summary>
    ''' Dane carries 0, a byte count for Downloading, or the CurrentFile name for transfer start,
    ''' finish and failure.
    ''' </summary>
    Public Delegate Sub ConnectionEventHandler(ByVal ID As ConnectionEnums, ByVal Dane As Object)
    Public Enum ConnectionEnums
        ErrorOcurredStop
        ErrorOcurredSkip
        Connected
        Disconected
        ListingReady
        Downloading
        TransferStart
        Uploading
        TransferComplete
    End Enum

#End Region

#Region "Structures"
    Public Structure ServerStatusesStruct

        Public LoggedIN As Boolean 'Current login status
        Public ConnectionMode As ConnectionModeEnums

    End Structure
#End Region


End Class
