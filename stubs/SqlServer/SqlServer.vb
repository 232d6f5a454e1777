' Stand-in for SQL Server, which no registry serves here: a console program that listens on
' 127.0.0.1 and speaks just the TDS that Mono's System.Data.SqlClient uses for DB.SQL's calls
' (PRELOGIN without encryption, LOGIN7, SQL batches, RPC sp_executesql with its parameters).
' Each statement runs on SQLite (Mono.Data.Sqlite), one database file per Initial Catalog in
' the given folder; the replies carry SQLite's own rows, column types, row counts and errors.
' Usage: mono SqlServer.exe <port> <folder>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Mono.Data.Sqlite

Module SqlServer
    Private Folder As String
    ' Latin1_General_CI_AS, the collation sent for every character column and parameter.
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Const PacketSize As Integer = 4096

    Sub Main(args As String())
        Folder = args(1)
        Directory.CreateDirectory(Folder)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Dim db As SqliteConnection = Nothing
        Try
            Using client
                Dim s As NetworkStream = client.GetStream()
                Do
                    Dim type As Byte
                    Dim msg As Byte() = ReadMessage(s, type)
                    If msg Is Nothing Then Exit Do
                    Dim o As New MemoryStream
                    Dim w As New BinaryWriter(o, Encoding.Unicode)
                    Select Case type
                        Case 18 ' PRELOGIN: VERSION, ENCRYPTION = not supported, terminator
                            w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2})
                        Case 16 ' LOGIN7
                            Dim name As String = Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, 68), 2 * BitConverter.ToUInt16(msg, 70))
                            If name = "" Then name = "master"
                            db = New SqliteConnection("Data Source=" & Path.Combine(Folder, name & ".db") & ";Default Timeout=30")
                            db.Open()
                            EnvChange(w, 1, UcsB(name), UcsB("master"))
                            EnvChange(w, 7, New Byte() {5}.Concat(Collation).ToArray(), New Byte() {0})
                            EnvChange(w, 4, UcsB(CStr(PacketSize)), UcsB(CStr(PacketSize)))
                            Dim ack As Byte() = New Byte() {1, &H74, 0, 0, 4}.Concat(UcsB("SqlServer stand-in")).Concat(New Byte() {11, 0, 0, 0}).ToArray()
                            w.Write(CByte(&HAD)) : w.Write(CUShort(ack.Length)) : w.Write(ack)
                            Done(w, &HFD, 0, 0, 0)
                        Case 1, 3 ' SQL batch, RPC
                            Run(w, db, msg, type = 3)
                    End Select
                    Send(s, o.ToArray())
                Loop
            End Using
        Catch ex As Exception ' a broken connection ends only its own session
        End Try
        If db IsNot Nothing Then db.Dispose()
    End Sub

    ' Runs a batch's text, or sp_executesql's statement with its parameters; writes the result
    ' sets, the row count or SQLite's error.
    Private Sub Run(w As BinaryWriter, db As SqliteConnection, msg As Byte(), rpc As Boolean)
        Dim doneToken As Byte = If(rpc, &HFF, &HFD)
        Try
            Dim q As New BinaryReader(New MemoryStream(msg), Encoding.Unicode)
            q.ReadBytes(q.ReadInt32() - 4) ' ALL_HEADERS
            Using cmd As New SqliteCommand("", db)
                If Not rpc Then
                    cmd.CommandText = New String(q.ReadChars(CInt(msg.Length - q.BaseStream.Position) \ 2))
                Else ' the procedure's id or name, option flags, then @stmt, @params and the parameters
                    Dim id As UShort = q.ReadUInt16()
                    q.ReadBytes(If(id = &HFFFF, 2, 2 * id) + 2)
                    Dim n As Integer = 0
                    While q.BaseStream.Position < msg.Length
                        Dim name As New String(q.ReadChars(q.ReadByte()))
                        q.ReadByte()
                        Dim v As Object = ReadValue(q)
                        If n = 0 Then cmd.CommandText = CStr(v)
                        If n > 1 Then cmd.Parameters.AddWithValue(name, v)
                        n += 1
                    End While
                End If
                Console.WriteLine(cmd.CommandText)
                Using r As SqliteDataReader = cmd.ExecuteReader()
                    Do
                        If r.FieldCount > 0 Then WriteRows(w, r, doneToken)
                    Loop While r.NextResult()
                    Done(w, doneToken, If(r.RecordsAffected >= 0, &H10, 0), 0, Math.Max(r.RecordsAffected, 0))
                End Using
            End Using
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Dim e As New MemoryStream
            Dim ew As New BinaryWriter(e, Encoding.Unicode)
            ew.Write(If(TypeOf ex Is SqliteException, CInt(DirectCast(ex, SqliteException).ErrorCode), 50000))
            ew.Write(CByte(1)) : ew.Write(CByte(16))
            ew.Write(CUShort(ex.Message.Length)) : ew.Write(ex.Message.ToCharArray())
            ew.Write(UcsB("SqlServer")) : ew.Write(CByte(0)) : ew.Write(0)
            w.Write(CByte(&HAA)) : w.Write(CUShort(e.Length)) : w.Write(e.ToArray())
            Done(w, doneToken, 2, 0, 0)
        End Try
        If Not rpc Then Return
        w.Write(CByte(&H79)) : w.Write(0) ' RETURNSTATUS 0
        Done(w, &HFE, 0, 0, 0)
    End Sub

    ' COLMETADATA, then a ROW for each row, then DONE with the count. A column's type is that of
    ' its values; a column whose values differ in type goes as text.
    Private Sub WriteRows(w As BinaryWriter, r As SqliteDataReader, doneToken As Byte)
        Dim rows As New List(Of Object())
        While r.Read()
            Dim row(r.FieldCount - 1) As Object
            r.GetValues(row)
            rows.Add(row)
        End While
        Dim kinds(r.FieldCount - 1) As Integer
        w.Write(CByte(&H81)) : w.Write(CUShort(r.FieldCount))
        For i As Integer = 0 To r.FieldCount - 1
            Dim col As Integer = i
            Dim found = rows.Where(Function(v) Not IsDBNull(v(col))).Select(Function(v) Kind(v(col))).Distinct().ToArray()
            kinds(i) = If(found.Length = 1, found(0), &HE7FF)
            w.Write(0) : w.Write(CUShort(1)) : w.Write(CByte(kinds(i) >> 8))
            Select Case kinds(i) >> 8
                Case &HE7 : w.Write(CUShort(&HFFFF)) : w.Write(Collation)
                Case &HA5 : w.Write(CUShort(&HFFFF))
                Case Else : w.Write(CByte(kinds(i) And &HFF))
            End Select
            w.Write(UcsB(r.GetName(i)))
        Next
        For Each row In rows
            w.Write(CByte(&HD1))
            For i As Integer = 0 To row.Length - 1
                WriteValue(w, kinds(i), row(i))
            Next
        Next
        Done(w, doneToken, &H11, &HC1, rows.Count)
    End Sub

    ' TDS type (high byte) and length (low byte) for a value that SQLite gives.
    Private Function Kind(v As Object) As Integer
        Select Case Type.GetTypeCode(v.GetType())
            Case TypeCode.Boolean : Return &H6801
            Case TypeCode.Byte : Return &H2601
            Case TypeCode.Int16 : Return &H2602
            Case TypeCode.Int32 : Return &H2604
            Case TypeCode.Int64 : Return &H2608
            Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal : Return &H6D08
            Case TypeCode.DateTime : Return &H6F08
            Case Else : Return If(TypeOf v Is Byte(), &HA5FF, &HE7FF)
        End Select
    End Function

    Private Sub WriteValue(w As BinaryWriter, k As Integer, v As Object)
        If k >> 8 = &HE7 OrElse k >> 8 = &HA5 Then ' PLP: total length, one chunk, terminator
            If IsDBNull(v) Then w.Write(ULong.MaxValue) : Return
            Dim b As Byte() = If(k >> 8 = &HA5, DirectCast(v, Byte()), Encoding.Unicode.GetBytes(Convert.ToString(v)))
            w.Write(CULng(b.Length))
            If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
            w.Write(0)
            Return
        End If
        If IsDBNull(v) Then w.Write(CByte(0)) : Return
        w.Write(CByte(k And &HFF))
        Select Case k
            Case &H6801 : w.Write(CBool(v))
            Case &H2601 : w.Write(CByte(v))
            Case &H2602 : w.Write(CShort(v))
            Case &H2604 : w.Write(CInt(v))
            Case &H2608 : w.Write(CLng(v))
            Case &H6D08 : w.Write(CDbl(v))
            Case &H6F08
                Dim d As Date = CDate(v)
                w.Write((d.Date - #1/1/1900#).Days) : w.Write(CInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
        End Select
    End Sub

    ' An RPC parameter's TYPE_INFO and value, for the types DB.SQL's parameters are sent as.
    Private Function ReadValue(r As BinaryReader) As Object
        Dim t As Byte = r.ReadByte()
        Select Case t
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24 ' INTN, BITN, FLTN, MONEYN, DATETIMN, UNIQUEIDENTIFIER
                r.ReadByte()
                Dim b As Byte() = r.ReadBytes(r.ReadByte())
                Select Case If(b.Length = 0, 0, t * 256 + b.Length)
                    Case 0 : Return DBNull.Value
                    Case &H2601 : Return b(0)
                    Case &H2602 : Return BitConverter.ToInt16(b, 0)
                    Case &H2604 : Return BitConverter.ToInt32(b, 0)
                    Case &H2608 : Return BitConverter.ToInt64(b, 0)
                    Case &H6801 : Return b(0) <> 0
                    Case &H6D04 : Return BitConverter.ToSingle(b, 0)
                    Case &H6D08 : Return BitConverter.ToDouble(b, 0)
                    Case &H6E04 : Return BitConverter.ToInt32(b, 0) / 10000D
                    Case &H6E08 : Return (CLng(BitConverter.ToInt32(b, 0)) << 32 Or BitConverter.ToUInt32(b, 4)) / 10000D
                    Case &H2410 : Return New Guid(b)
                    Case &H6F08 : Return #1/1/1900#.AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(BitConverter.ToUInt32(b, 4) / 0.3)
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN: sign, then the magnitude
                r.ReadBytes(2)
                Dim scale As Byte = r.ReadByte()
                Dim b As Byte() = r.ReadBytes(r.ReadByte())
                If b.Length = 0 Then Return DBNull.Value
                Dim m(15) As Byte
                Array.Copy(b, 1, m, 0, b.Length - 1)
                Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), b(0) = 0, scale)
            Case &HE7, &HA5 ' NVARCHAR, VARBINARY: sized or PLP
                Dim max As UShort = r.ReadUInt16()
                If t = &HE7 Then r.ReadBytes(5)
                Dim b As Byte()
                If max = &HFFFF Then
                    If r.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
                    Dim m As New MemoryStream
                    Do
                        Dim n As Integer = r.ReadInt32()
                        If n = 0 Then Exit Do
                        m.Write(r.ReadBytes(n), 0, n)
                    Loop
                    b = m.ToArray()
                Else
                    Dim n As UShort = r.ReadUInt16()
                    If n = &HFFFF Then Return DBNull.Value
                    b = r.ReadBytes(n)
                End If
                Return If(t = &HE7, CObj(Encoding.Unicode.GetString(b)), b)
            Case &H22 ' IMAGE
                r.ReadInt32()
                Dim n As Integer = r.ReadInt32()
                Return If(n = -1, CObj(DBNull.Value), r.ReadBytes(n))
        End Select
        Throw New NotSupportedException("SqlServer stand-in: parameter type 0x" & t.ToString("X2"))
    End Function

    Private Sub Done(w As BinaryWriter, token As Byte, status As Integer, curCmd As Integer, count As Long)
        w.Write(token) : w.Write(CUShort(status)) : w.Write(CUShort(curCmd)) : w.Write(count)
    End Sub

    Private Sub EnvChange(w As BinaryWriter, type As Byte, newValue As Byte(), oldValue As Byte())
        w.Write(CByte(&HE3)) : w.Write(CUShort(1 + newValue.Length + oldValue.Length))
        w.Write(type) : w.Write(newValue) : w.Write(oldValue)
    End Sub

    ' B_VARCHAR: a length in characters, then UTF-16.
    Private Function UcsB(s As String) As Byte()
        Return {CByte(s.Length)}.Concat(Encoding.Unicode.GetBytes(s)).ToArray()
    End Function

    Private Function ReadMessage(s As Stream, ByRef type As Byte) As Byte()
        Dim m As New MemoryStream
        Dim h(7) As Byte
        Do
            If Not ReadFull(s, h) Then Return Nothing
            type = h(0)
            Dim data(h(2) * 256 + h(3) - 9) As Byte
            If Not ReadFull(s, data) Then Return Nothing
            m.Write(data, 0, data.Length)
        Loop Until (h(1) And 1) = 1
        Return m.ToArray()
    End Function

    Private Function ReadFull(s As Stream, b As Byte()) As Boolean
        Dim n As Integer = 0
        While n < b.Length
            Dim k As Integer = s.Read(b, n, b.Length - n)
            If k = 0 Then Return False
            n += k
        End While
        Return True
    End Function

    ' Sends a reply as TABULAR RESULT packets of at most PacketSize bytes.
    Private Sub Send(s As Stream, data As Byte())
        Dim at As Integer = 0, id As Byte = 1
        Do
            Dim n As Integer = Math.Min(PacketSize - 8, data.Length - at)
            Dim last As Boolean = at + n = data.Length
            s.Write({4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 0, id, 0}, 0, 8)
            s.Write(data, at, n)
            at += n : id = CByte((id + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub
End Module
