' STAND-IN, not a SQL Server: a small server for tests and tries that speaks the part of MS-TDS
' that System.Data.SqlClient uses (PRELOGIN without encryption, LOGIN7 with one SQL login, SQL
' batches, sp_executesql calls, attention) and runs every statement on SQLite through
' Mono.Data.Sqlite. Each database is the file <name>.db in the data folder; master is its own.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Module Program
    ' Arguments: data folder, port (1433 when left out), login name, password.
    Public Function Main(args As String()) As Integer
        If args.Length = 3 Then args = {args(0), "1433", args(1), args(2)}
        If args.Length <> 4 Then
            Console.Error.WriteLine("usage: mono SqlServerStub.exe <data folder> [port] <login> <password>")
            Return 2
        End If
        Dim server As New TdsServer(args(0), CInt(args(1)), args(2), args(3))
        server.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & server.Port & ", data in " & Path.GetFullPath(args(0)))
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function
End Module

Public Class TdsServer
    Private ReadOnly _folder As String
    Private ReadOnly _user As String
    Private ReadOnly _pwd As String
    Private ReadOnly _listener As TcpListener
    Private _lastSpid As Integer = 50

    ' Port 0 takes a free port; Port tells which.
    Public Sub New(folder As String, port As Integer, user As String, pwd As String)
        _folder = folder
        _user = user
        _pwd = pwd
        _listener = New TcpListener(IPAddress.Loopback, port)
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start()
        _listener.Start()
        Dim t As New Thread(AddressOf AcceptLoop)
        t.IsBackground = True
        t.Start()
    End Sub

    Public Sub [Stop]()
        _listener.Stop()
    End Sub

    Private Sub AcceptLoop()
        Do
            Dim client As TcpClient
            Try
                client = _listener.AcceptTcpClient()
            Catch ex As Exception
                Return
            End Try
            Dim spid As Integer = Interlocked.Increment(_lastSpid)
            Dim t As New Thread(Sub() Serve(client, spid))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient, spid As Integer)
        Dim session As SqlSession = Nothing
        Dim packetSize As Integer = 4096
        Try
            Using client
                Dim stream As NetworkStream = client.GetStream()
                Do
                    Dim type, status As Byte
                    Dim msg As Byte() = ReadMessage(stream, type, status)
                    If msg Is Nothing Then Exit Do
                    Dim w As New TokenWriter()
                    Dim keep As Boolean = True
                    Select Case type
                        Case 18 ' PRELOGIN: version, encryption not supported, instance ok, no MARS
                            ' The reply ignores the client's PRELOGIN options and always says
                            ' encryption is not supported, so a client that requires encryption
                            ' cannot connect, unlike SQL Server.
                            w.Bytes(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                                15, 0, 7, &HD0, 0, 0, 2, 0, 0})
                        Case 16 ' LOGIN7
                            session = Login(msg, w, spid, packetSize)
                            keep = session IsNot Nothing
                        Case 1, 3 ' SQL batch, RPC
                            If (status And &H18) <> 0 Then session.Reset(w, (status And &H8) <> 0)
                            If type = 1 Then
                                Dim start As Integer = BitConverter.ToInt32(msg, 0)
                                session.Execute(Encoding.Unicode.GetString(msg, start, msg.Length - start), Nothing, w, False)
                            Else
                                Rpc(msg, session, w)
                            End If
                        Case 6 ' attention
                            ' Each batch runs to its end before the next message is read, so an
                            ' attention only gets this acknowledgement and cancels nothing, unlike
                            ' SQL Server.
                            w.Done(&HFD, &H20, 0, 0)
                    End Select
                    Send(stream, w.ToArray(), packetSize)
                    If Not keep Then Exit Do
                Loop
            End Using
        Catch ex As Exception
        Finally
            If session IsNot Nothing Then session.Close()
        End Try
    End Sub

    Private Function Login(msg As Byte(), w As TokenWriter, spid As Integer, ByRef packetSize As Integer) As SqlSession
        Dim user As String = Field(msg, 40, False)
        Dim pwd As String = Field(msg, 44, True)
        Dim database As String = Field(msg, 68, False)
        ' Integrated authentication is always refused here, and only the one login given to the
        ' server is accepted, its name compared without regard to case and its password exactly.
        If (msg(25) And &H80) <> 0 Then
            w.Error(18452, "Login failed. The login is from an untrusted domain and cannot be used with Integrated authentication.", 14)
        ElseIf Not String.Equals(user, _user, StringComparison.OrdinalIgnoreCase) OrElse pwd <> _pwd Then
            w.Error(18456, "Login failed for user '" & user & "'.", 14)
        Else
            Dim session As New SqlSession(_folder, spid)
            Try
                session.Use(If(database = "", "master", database))
            Catch ex As Exception
                w.Error(4060, "Cannot open database """ & database & """ requested by the login. The login failed.", 11)
                w.Done(&HFD, 2, 0, 0)
                Return Nothing
            End Try
            packetSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(msg, 8)))
            w.EnvChange(1, session.Database, "master")
            w.U8(&HE3) : w.U16(8) : w.U8(7) : w.U8(5) : w.Bytes(TokenWriter.Collation) : w.U8(0)
            Dim prog As String = "SQL Server stand-in"
            w.U8(&HAD) : w.U16(10 + prog.Length * 2) : w.U8(1)
            w.Bytes(New Byte() {&H74, 0, 0, 4}) : w.BVarChar(prog) : w.Bytes(New Byte() {15, 0, 7, &HD0})
            w.EnvChange(4, CStr(packetSize), "4096")
            w.Done(&HFD, 0, 0, 0)
            Return session
        End If
        w.Done(&HFD, 2, 0, 0)
        Return Nothing
    End Function

    ' A LOGIN7 text field from its offset and length; the password is stored scrambled.
    Private Shared Function Field(msg As Byte(), at As Integer, password As Boolean) As String
        Dim offset As Integer = BitConverter.ToUInt16(msg, at)
        Dim len As Integer = BitConverter.ToUInt16(msg, at + 2) * 2
        Dim b(len - 1) As Byte
        Array.Copy(msg, offset, b, 0, len)
        If password Then
            For i As Integer = 0 To len - 1
                Dim x As Integer = b(i) Xor &HA5
                b(i) = CByte(((x << 4) And &HF0) Or (x >> 4))
            Next
        End If
        Return Encoding.Unicode.GetString(b)
    End Function

    ' An RPC request: only sp_executesql, whose parameters after the statement and its
    ' declarations are bound by name.
    Private Shared Sub Rpc(msg As Byte(), session As SqlSession, w As TokenWriter)
        Dim pos As Integer = BitConverter.ToInt32(msg, 0)
        Dim nameLen As Integer = BitConverter.ToUInt16(msg, pos)
        Dim proc As String = "sp_executesql"
        If nameLen = &HFFFF Then
            ' Only sp_executesql, by name or by procedure id 10, is run; every other procedure,
            ' which SQL Server would run, gets error 2812.
            If BitConverter.ToUInt16(msg, pos + 2) <> 10 Then proc = "#" & BitConverter.ToUInt16(msg, pos + 2)
            pos += 6
        Else
            proc = Encoding.Unicode.GetString(msg, pos + 2, nameLen * 2)
            pos += 4 + nameLen * 2
        End If
        If Not String.Equals(proc, "sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            w.Error(2812, "Could not find stored procedure '" & proc & "'.", 16)
            w.U8(&H79) : w.Bytes(BitConverter.GetBytes(0))
            w.Done(&HFE, 2, 0, 0)
            Return
        End If
        Dim values As New List(Of Object)
        Dim params As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Do While pos < msg.Length AndAlso msg(pos) < &H80
            Dim name As String = Encoding.Unicode.GetString(msg, pos + 1, msg(pos) * 2)
            pos += 2 + msg(pos) * 2
            Dim value As Object = ReadValue(msg, pos)
            If values.Count >= 2 Then params(name) = value
            values.Add(value)
        Loop
        ' Output parameters are never sent back and the return status is always 0, unlike SQL
        ' Server.
        session.Execute(CStr(values(0)), params, w, True)
    End Sub

    ' One parameter's TYPE_INFO and value, as the value that SQLite stores.
    Private Shared Function ReadValue(msg As Byte(), ByRef pos As Integer) As Object
        Dim type As Byte = msg(pos)
        Dim data As Byte()
        Select Case type
            Case &HE7, &HEF, &HA5, &HAD ' nvarchar, nchar, varbinary, binary
                Dim plp As Boolean = BitConverter.ToUInt16(msg, pos + 1) = &HFFFF
                pos += If(type >= &HE7, 8, 3)
                If plp Then
                    Dim total As ULong = BitConverter.ToUInt64(msg, pos)
                    pos += 8
                    If total = ULong.MaxValue Then Return DBNull.Value
                    Dim ms As New MemoryStream()
                    Do
                        Dim chunk As Integer = BitConverter.ToInt32(msg, pos)
                        ms.Write(msg, pos + 4, chunk)
                        pos += 4 + chunk
                        If chunk = 0 Then Exit Do
                    Loop
                    data = ms.ToArray()
                Else
                    Dim len As Integer = BitConverter.ToUInt16(msg, pos)
                    If len = &HFFFF Then pos += 2 : Return DBNull.Value
                    data = Slice(msg, pos + 2, len)
                    pos += 2 + len
                End If
                If type >= &HE7 Then Return Encoding.Unicode.GetString(data)
                Return data
            Case &H22, &H23, &H63 ' image, text, ntext
                pos += If(type = &H22, 5, 10)
                Dim len As Integer = BitConverter.ToInt32(msg, pos)
                pos += 4
                If len = -1 Then Return DBNull.Value
                data = Slice(msg, pos, len)
                pos += len
                If type = &H63 Then Return Encoding.Unicode.GetString(data)
                If type = &H23 Then Return Encoding.UTF8.GetString(data)
                Return data
            Case &H6A, &H6C ' decimal, numeric
                Dim scale As Byte = msg(pos + 3)
                Dim len As Integer = msg(pos + 4)
                pos += 5 + len
                If len = 0 Then Return DBNull.Value
                Dim m(15) As Byte
                Array.Copy(msg, pos - len + 1, m, 0, Math.Min(len - 1, 12))
                ' decimal and numeric arrive as Double, so digits beyond a Double's precision are
                ' rounded, while SQL Server keeps them exact.
                Return CDbl(New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), msg(pos - len) = 0, scale))
        End Select
        ' The nullable fixed types: a maximum length, then a length and the bytes.
        Dim size As Integer = msg(pos + 2)
        pos += 3 + size
        If size = 0 Then Return DBNull.Value
        Dim p As Integer = pos - size
        Select Case type
            Case &H26 ' int
                If size = 1 Then Return CLng(msg(p))
                If size = 2 Then Return CLng(BitConverter.ToInt16(msg, p))
                If size = 4 Then Return CLng(BitConverter.ToInt32(msg, p))
                Return BitConverter.ToInt64(msg, p)
            Case &H68 ' bit
                Return If(msg(p) <> 0, 1L, 0L)
            Case &H6D ' float
                If size = 4 Then Return CDbl(BitConverter.ToSingle(msg, p))
                Return BitConverter.ToDouble(msg, p)
            Case &H6F ' datetime, smalldatetime
                Dim d As DateTime
                If size = 4 Then
                    d = New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(msg, p)).AddMinutes(BitConverter.ToUInt16(msg, p + 2))
                Else
                    d = New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(msg, p)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(msg, p + 4) * 10 / 3))
                End If
                Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
            Case &H24 ' uniqueidentifier, stored as its text
                Return New Guid(Slice(msg, p, 16)).ToString()
        End Select
        ' Parameter types not handled above, such as date, datetime2, time or money, throw here;
        ' Serve then drops the connection without any reply, where SQL Server accepts them.
        Throw New NotSupportedException("TDS type 0x" & Hex(type) & " is not supported by the stand-in.")
    End Function

    Private Shared Function Slice(msg As Byte(), pos As Integer, len As Integer) As Byte()
        Dim b(len - 1) As Byte
        Array.Copy(msg, pos, b, 0, len)
        Return b
    End Function

    ' A whole message from its packets, or Nothing when the client has gone.
    Private Shared Function ReadMessage(stream As Stream, ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFull(stream, header, 8) Then Return Nothing
            If ms.Length = 0 Then
                type = header(0)
                status = header(1)
            End If
            Dim body((CInt(header(2)) << 8 Or header(3)) - 9) As Byte
            If Not ReadFull(stream, body, body.Length) Then Return Nothing
            ms.Write(body, 0, body.Length)
        Loop While (header(1) And 1) = 0
        Return ms.ToArray()
    End Function

    Private Shared Function ReadFull(stream As Stream, buf As Byte(), count As Integer) As Boolean
        Dim got As Integer = 0
        Do While got < count
            Dim n As Integer = stream.Read(buf, got, count - got)
            If n <= 0 Then Return False
            got += n
        Loop
        Return True
    End Function

    ' Sends a reply as tabular-result packets of the negotiated size.
    Private Shared Sub Send(stream As Stream, data As Byte(), packetSize As Integer)
        Dim pos As Integer = 0
        Dim id As Byte = 1
        Do
            Dim len As Integer = Math.Min(packetSize - 8, data.Length - pos)
            Dim last As Boolean = pos + len >= data.Length
            stream.Write(New Byte() {4, If(last, 1, 0), CByte((len + 8) >> 8), CByte((len + 8) And &HFF), 0, 0, id, 0}, 0, 8)
            stream.Write(data, pos, len)
            pos += len
            id = CByte((id + 1) And &HFF)
            If last Then Exit Do
        Loop
        stream.Flush()
    End Sub
End Class

' Writes the tokens of one reply, little-endian as TDS wants.
Public Class TokenWriter
    Public Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    Private ReadOnly _ms As New MemoryStream()

    Public Sub Bytes(b As Byte())
        _ms.Write(b, 0, b.Length)
    End Sub

    Public Sub U8(v As Integer)
        _ms.WriteByte(CByte(v))
    End Sub

    Public Sub U16(v As Integer)
        Bytes(BitConverter.GetBytes(CUShort(v)))
    End Sub

    Public Sub BVarChar(s As String)
        U8(s.Length)
        Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub Done(token As Byte, status As Integer, curCmd As Integer, count As Long)
        U8(token) : U16(status) : U16(curCmd) : Bytes(BitConverter.GetBytes(count))
    End Sub

    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        U8(&HE3) : U16(3 + 2 * (newValue.Length + oldValue.Length)) : U8(type)
        BVarChar(newValue) : BVarChar(oldValue)
    End Sub

    Public Sub [Error](number As Integer, message As String, severity As Integer)
        Dim server As String = "localhost"
        U8(&HAA) : U16(14 + 2 * (message.Length + server.Length))
        Bytes(BitConverter.GetBytes(number)) : U8(1) : U8(severity)
        U16(message.Length) : Bytes(Encoding.Unicode.GetBytes(message))
        BVarChar(server) : U8(0) : Bytes(BitConverter.GetBytes(1))
    End Sub

    ' Column kinds: i bigint, b bit, f float, d datetime, g uniqueidentifier, x varbinary(max),
    ' s nvarchar(max).
    Public Sub ColMetadata(names As String(), kinds As Char())
        U8(&H81) : U16(names.Length)
        For c As Integer = 0 To names.Length - 1
            Bytes(New Byte() {0, 0, 0, 0, 1, 0})
            Select Case kinds(c)
                Case "i"c : U8(&H26) : U8(8)
                Case "b"c : U8(&H68) : U8(1)
                Case "f"c : U8(&H6D) : U8(8)
                Case "d"c : U8(&H6F) : U8(8)
                Case "g"c : U8(&H24) : U8(16)
                Case "x"c : U8(&HA5) : U16(&HFFFF)
                Case Else : U8(&HE7) : U16(&HFFFF) : Bytes(Collation)
            End Select
            BVarChar(names(c))
        Next
    End Sub

    Public Sub Row(kinds As Char(), values As Object())
        Dim inv As IFormatProvider = Globalization.CultureInfo.InvariantCulture
        U8(&HD1)
        For c As Integer = 0 To values.Length - 1
            Dim v As Object = values(c)
            Dim k As Char = kinds(c)
            If IsDBNull(v) OrElse v Is Nothing Then
                If k = "x"c OrElse k = "s"c Then Bytes(BitConverter.GetBytes(ULong.MaxValue)) Else U8(0)
                Continue For
            End If
            Select Case k
                Case "i"c : U8(8) : Bytes(BitConverter.GetBytes(Convert.ToInt64(v, inv)))
                Case "b"c : U8(1) : U8(If(Convert.ToBoolean(v, inv), 1, 0))
                Case "f"c : U8(8) : Bytes(BitConverter.GetBytes(Convert.ToDouble(v, inv)))
                Case "d"c
                    Dim d As DateTime = Convert.ToDateTime(v, inv)
                    U8(8) : Bytes(BitConverter.GetBytes((d.Date - New DateTime(1900, 1, 1)).Days))
                    Bytes(BitConverter.GetBytes(CUInt(Math.Min(25919999, Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))))
                Case "g"c : U8(16) : Bytes(If(TypeOf v Is Guid, CType(v, Guid), New Guid(CStr(v))).ToByteArray())
                Case "x"c : Plp(If(TypeOf v Is Byte(), CType(v, Byte()), Encoding.UTF8.GetBytes(CStr(v))))
                Case Else : Plp(Encoding.Unicode.GetBytes(Convert.ToString(v, inv)))
            End Select
        Next
    End Sub

    Private Sub Plp(b As Byte())
        Bytes(BitConverter.GetBytes(CULng(b.Length)))
        If b.Length > 0 Then Bytes(BitConverter.GetBytes(b.Length)) : Bytes(b)
        Bytes(BitConverter.GetBytes(0))
    End Sub

    Public Function ToArray() As Byte()
        Return _ms.ToArray()
    End Function
End Class
