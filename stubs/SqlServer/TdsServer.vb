' Stands in for Microsoft SQL Server on this machine: it speaks the part of TDS 7.4 that Mono's
' System.Data.SqlClient uses (PRELOGIN without encryption, LOGIN7, SQL batches, sp_executesql RPC,
' transaction requests, connection reset, attention) on 127.0.0.1 only, answers SQL Browser
' requests on UDP 127.0.0.1:1434, and hands every statement to SQLite (TSqlSession).
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class TdsServer
    Public ReadOnly DataFolder As String
    Public ReadOnly Instance As String
    Public Property Port As Integer
    Private mListener As TcpListener
    Private mBrowser As UdpClient
    Private mStopped As Boolean

    Public Sub New(dataFolder As String, port As Integer, Optional instance As String = "SQLEXPRESS")
        Me.DataFolder = Path.GetFullPath(dataFolder)
        Me.Port = port
        Me.Instance = instance
        Directory.CreateDirectory(Me.DataFolder)
        TSqlSession.PrepareMaster(Me.DataFolder)
    End Sub

    ''' <summary>Listens on 127.0.0.1 (port 0 picks a free one) and, when asked, answers the SQL Browser on UDP 1434.</summary>
    Public Sub Start(withBrowser As Boolean)
        mListener = New TcpListener(IPAddress.Loopback, Port)
        mListener.Start()
        Port = CType(mListener.LocalEndpoint, IPEndPoint).Port
        Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        t.Start()
        If withBrowser Then
            Try
                mBrowser = New UdpClient(New IPEndPoint(IPAddress.Loopback, 1434))
                Dim b As New Thread(AddressOf BrowserLoop) With {.IsBackground = True}
                b.Start()
            Catch ex As SocketException
                Console.Error.WriteLine("SQL Browser port 1434 is in use: " & ex.Message)
            End Try
        End If
    End Sub

    Public Sub [Stop]()
        mStopped = True
        mListener?.Stop()
        mBrowser?.Close()
    End Sub

    Private Sub AcceptLoop()
        Do Until mStopped
            Try
                Dim client = mListener.AcceptTcpClient()
                Dim t As New Thread(Sub() Call New TdsConnection(Me, client).Run()) With {.IsBackground = True}
                t.Start()
            Catch ex As Exception
                If mStopped Then Exit Do
            End Try
        Loop
    End Sub

    ' SSRP: CLNT_UCAST_INST (0x04 + instance name) and the broadcast forms get SVR_RESP (0x05).
    Private Sub BrowserLoop()
        Do Until mStopped
            Try
                Dim from As New IPEndPoint(IPAddress.Any, 0)
                Dim req = mBrowser.Receive(from)
                If req.Length = 0 Then Continue Do
                If req(0) = 4 Then
                    Dim name = Encoding.ASCII.GetString(req, 1, req.Length - 1).TrimEnd(ChrW(0))
                    If Not String.Equals(name, Instance, StringComparison.OrdinalIgnoreCase) Then Continue Do
                ElseIf req(0) <> 2 AndAlso req(0) <> 3 Then
                    Continue Do
                End If
                Dim text = $"ServerName;{Environment.MachineName};InstanceName;{Instance};IsClustered;No;Version;15.0.2000.5;tcp;{Port};;"
                Dim body = Encoding.ASCII.GetBytes(text)
                Dim reply(body.Length + 2) As Byte
                reply(0) = 5
                reply(1) = CByte(body.Length And &HFF)
                reply(2) = CByte(body.Length >> 8)
                Array.Copy(body, 0, reply, 3, body.Length)
                mBrowser.Send(reply, reply.Length, from)
            Catch ex As Exception
                If mStopped Then Exit Do
            End Try
        Loop
    End Sub
End Class

''' <summary>One client connection: TDS packets in, token streams out.</summary>
Friend Class TdsConnection
    Private ReadOnly mServer As TdsServer
    Private ReadOnly mClient As TcpClient
    Private ReadOnly mStream As NetworkStream
    Private mPacketSize As Integer = 4096
    Private mSession As TSqlSession

    Public Sub New(server As TdsServer, client As TcpClient)
        mServer = server
        mClient = client
        mClient.NoDelay = True
        mStream = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte, status As Byte
                Dim payload = ReadMessage(type, status)
                If payload Is Nothing Then Exit Do
                If (status And &H8) <> 0 AndAlso mSession IsNot Nothing Then mSession.Reset()
                Select Case type
                    Case 18 : SendPrelogin()
                    Case 16 : If Not Login(payload) Then Exit Do
                    Case 1 : SqlBatch(payload)
                    Case 3 : Rpc(payload)
                    Case 14 : TransactionRequest(payload)
                    Case 6
                        Dim w As New TokenWriter()
                        w.Done(&H20, 0)
                        Send(w)
                End Select
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        Finally
            mSession?.Close()
            mClient.Close()
        End Try
    End Sub

    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadExact(header, 8) Then Return Nothing
            type = header(0)
            status = If(ms.Length = 0, header(1), status Or (header(1) And &HF7))
            Dim length = (CInt(header(2)) << 8) Or header(3)
            Dim body(length - 9) As Byte
            If Not ReadExact(body, length - 8) Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (header(1) And 1) <> 0 Then Exit Do
        Loop
        Return ms.ToArray()
    End Function

    Private Function ReadExact(buffer As Byte(), count As Integer) As Boolean
        Dim done = 0
        While done < count
            Dim n = mStream.Read(buffer, done, count - done)
            If n <= 0 Then Return False
            done += n
        End While
        Return True
    End Function

    Private Sub Send(w As TokenWriter, Optional type As Byte = 4)
        Dim data = w.ToArray()
        Dim max = mPacketSize - 8, offset = 0, id As Byte = 1
        Do
            Dim n = Math.Min(max, data.Length - offset)
            Dim last = offset + n >= data.Length
            Dim packet(n + 7) As Byte
            packet(0) = type
            packet(1) = CByte(If(last, 1, 0))
            packet(2) = CByte((n + 8) >> 8)
            packet(3) = CByte((n + 8) And &HFF)
            packet(6) = id
            Array.Copy(data, offset, packet, 8, n)
            mStream.Write(packet, 0, packet.Length)
            offset += n
            id = CByte((id + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub

    ' Options VERSION, ENCRYPTION (NOT_SUP), INSTOPT, THREADID (empty) and MARS (off).
    Private Sub SendPrelogin()
        Dim w As New TokenWriter()
        Dim options = {(0, 6), (1, 1), (2, 1), (3, 0), (4, 1)}
        Dim offset = options.Length * 5 + 1
        For Each o In options
            w.U8(o.Item1) : w.U16BE(offset) : w.U16BE(o.Item2)
            offset += o.Item2
        Next
        w.U8(&HFF)
        w.Bytes({15, 0, 7, &HD0, 0, 0})
        w.U8(2)
        w.U8(0)
        w.U8(0)
        Send(w)
    End Sub

    Private Function Login(p As Byte()) As Boolean
        Dim field = Function(index As Integer) As String
                        Dim off = BitConverter.ToUInt16(p, 36 + index * 4), len = BitConverter.ToUInt16(p, 38 + index * 4)
                        Return Encoding.Unicode.GetString(p, off, len * 2)
                    End Function
        Dim requested = BitConverter.ToInt32(p, 8)
        Dim user = field(1), database = field(8)
        mSession = New TSqlSession(mServer.DataFolder)
        Dim w As New TokenWriter()
        If Not mSession.Login(user, database, w) Then
            w.Done(2, 0)
            Send(w)
            Return False
        End If
        w.Collation()
        ' LOGINACK: SQL interface, TDS 7.4, program name and version 15.0.2000.
        Dim name = "Microsoft SQL Server"
        w.U8(&HAD) : w.U16(1 + 4 + 1 + name.Length * 2 + 4)
        w.U8(1) : w.Bytes({&H74, 0, 0, 4}) : w.BVarChar(name) : w.Bytes({15, 0, 7, &HD0})
        Dim size = If(requested >= 512 AndAlso requested <= 32767, requested, 4096)
        w.EnvChange(4, size.ToString(), mPacketSize.ToString())
        w.Done(0, 0)
        Send(w)
        mPacketSize = size
        Return True
    End Function

    ' ALL_HEADERS: its total length comes first.
    Private Shared Function SkipHeaders(p As Byte()) As Integer
        Return BitConverter.ToInt32(p, 0)
    End Function

    Private Sub SqlBatch(p As Byte())
        Dim start = SkipHeaders(p)
        Dim text = Encoding.Unicode.GetString(p, start, p.Length - start)
        Dim w As New TokenWriter()
        mSession.ExecuteBatch(text, Nothing, w)
        w.Done(If(w.HadError, 2, 0), 0)
        Send(w)
    End Sub

    Private Sub Rpc(p As Byte())
        Dim r As New TdsReader(p, SkipHeaders(p))
        Dim nameLength = r.U16()
        Dim procName As String
        If nameLength = &HFFFF Then
            Dim id = r.U16()
            procName = If(id = 10, "sp_executesql", "proc" & id)
        Else
            procName = r.Chars(nameLength)
        End If
        r.U16()
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While r.Position < p.Length
            Dim pname = r.Chars(r.U8())
            Dim flags = r.U8()
            Dim value = r.Value()
            ' A parameter whose value is Nothing is sent as "default": sp_executesql has none to give.
            If (flags And 2) <> 0 Then value = TSqlSession.NotSupplied
            values.Add(New KeyValuePair(Of String, Object)(pname, value))
        End While
        Dim w As New TokenWriter() With {.InProc = True}
        If String.Equals(procName, "sp_executesql", StringComparison.OrdinalIgnoreCase) AndAlso values.Count > 0 Then
            Dim params As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For i = 2 To values.Count - 1
                params(values(i).Key) = values(i).Value
            Next
            mSession.ExecuteBatch(CStr(values(0).Value), params, w)
        ElseIf Not String.Equals(procName, "sp_reset_connection", StringComparison.OrdinalIgnoreCase) Then
            w.ErrorToken(2812, 16, $"Could not find stored procedure '{procName}'.")
        End If
        w.U8(&H79) : w.I32(0)
        w.InProc = False
        w.U8(&HFE) : w.U16(If(w.HadError, 2, 0)) : w.U16(0) : w.I64(0)
        Send(w)
    End Sub

    ' TM_BEGIN_XACT (5), TM_COMMIT_XACT (7), TM_ROLLBACK_XACT (8); others are answered with DONE.
    Private Sub TransactionRequest(p As Byte())
        Dim start = SkipHeaders(p)
        Dim request = BitConverter.ToUInt16(p, start)
        Dim w As New TokenWriter()
        Select Case request
            Case 5 : mSession.BeginTransaction(w)
            Case 7 : mSession.CommitTransaction(w)
            Case 8 : mSession.RollbackTransaction(w)
        End Select
        w.Done(If(w.HadError, 2, 0), 0)
        Send(w)
    End Sub
End Class

''' <summary>Reads RPC parameter values (TYPE_INFO followed by the value).</summary>
Friend Class TdsReader
    Private ReadOnly p As Byte()
    Public Position As Integer

    Public Sub New(data As Byte(), start As Integer)
        p = data
        Position = start
    End Sub

    Public Function U8() As Integer
        Position += 1
        Return p(Position - 1)
    End Function

    Public Function U16() As Integer
        Position += 2
        Return BitConverter.ToUInt16(p, Position - 2)
    End Function

    Public Function I32() As Integer
        Position += 4
        Return BitConverter.ToInt32(p, Position - 4)
    End Function

    Public Function Take(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Array.Copy(p, Position, b, 0, n)
        Position += n
        Return b
    End Function

    Public Function Chars(n As Integer) As String
        Return Encoding.Unicode.GetString(Take(n * 2))
    End Function

    Private Function Plp() As Byte()
        Dim total = BitConverter.ToUInt64(p, Position)
        Position += 8
        If total = UInt64.MaxValue Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim n = I32()
            If n = 0 Then Exit Do
            ms.Write(p, Position, n)
            Position += n
        Loop
        Return ms.ToArray()
    End Function

    Public Function Value() As Object
        Dim type = U8()
        Select Case type
            Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMN
                U8()
                Dim n = U8()
                If n = 0 Then Return Nothing
                Dim b = Take(n)
                Select Case type
                    Case &H26 : Return If(n = 1, CLng(b(0)), If(n = 2, CLng(BitConverter.ToInt16(b, 0)), If(n = 4, CLng(BitConverter.ToInt32(b, 0)), BitConverter.ToInt64(b, 0))))
                    Case &H68 : Return b(0) <> 0
                    Case &H6D : Return If(n = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                    Case Else
                        Dim d = New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0))
                        Return If(n = 4, d.AddMinutes(BitConverter.ToUInt16(b, 2)), New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddTicks(CLng(Math.Round(BitConverter.ToUInt32(b, 4) * (TimeSpan.TicksPerSecond / 300.0)))))
                End Select
            Case &H28, &H29, &H2A ' DATEN, TIMEN, DATETIME2N
                Dim scale = If(type = &H28, 0, U8())
                Dim n = U8()
                If n = 0 Then Return Nothing
                Dim b = Take(n)
                Dim timeBytes = If(type = &H28, 0, n - If(type = &H2A, 3, 0))
                Dim ticks As Long = 0
                For i = timeBytes - 1 To 0 Step -1
                    ticks = (ticks << 8) Or b(i)
                Next
                ticks *= CLng(Math.Pow(10, 7 - scale))
                If type = &H29 Then Return New TimeSpan(ticks)
                Dim days = b(timeBytes) Or (CInt(b(timeBytes + 1)) << 8) Or (CInt(b(timeBytes + 2)) << 16)
                Return New Date(1, 1, 1).AddDays(days).AddTicks(ticks)
            Case &H6C, &H6A ' NUMERICN, DECIMALN
                U8()
                U8()
                Dim scale = U8()
                Dim n = U8()
                If n = 0 Then Return Nothing
                Dim b = Take(n)
                Dim v As Decimal = 0
                For i = n - 1 To 1 Step -1
                    v = v * 256D + b(i)
                Next
                v /= CDec(Math.Pow(10, scale))
                Return If(b(0) = 1, v, -v)
            Case &H24 ' GUID
                U8()
                Dim n = U8()
                Return If(n = 0, Nothing, CObj(New Guid(Take(n)).ToString()))
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' NVARCHAR, NCHAR, VARCHAR, CHAR, VARBINARY, BINARY
                Dim maxLen = U16()
                If type <> &HA5 AndAlso type <> &HAD Then Take(5)
                Dim b As Byte()
                If maxLen = &HFFFF Then
                    b = Plp()
                Else
                    Dim n = U16()
                    b = If(n = &HFFFF, Nothing, Take(n))
                End If
                If b Is Nothing Then Return Nothing
                If type = &HA5 OrElse type = &HAD Then Return b
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(b), Encoding.Default.GetString(b))
            Case &H63, &H23 ' NTEXT, TEXT
                I32()
                Take(5)
                Dim n = I32()
                If n = -1 Then Return Nothing
                Dim b = Take(n)
                Return If(type = &H63, Encoding.Unicode.GetString(b), Encoding.Default.GetString(b))
            Case Else
                Throw New NotSupportedException("Parameter type 0x" & type.ToString("X2"))
        End Select
    End Function
End Class

''' <summary>Builds a token stream.</summary>
Public Class TokenWriter
    Private ReadOnly ms As New MemoryStream()
    Public InProc As Boolean
    Public HadError As Boolean

    Public Function ToArray() As Byte()
        Return ms.ToArray()
    End Function

    Public Sub U8(v As Integer)
        ms.WriteByte(CByte(v And &HFF))
    End Sub

    Public Sub U16(v As Integer)
        U8(v) : U8(v >> 8)
    End Sub

    Public Sub U16BE(v As Integer)
        U8(v >> 8) : U8(v)
    End Sub

    Public Sub I32(v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub I64(v As Long)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub Bytes(b As Byte())
        ms.Write(b, 0, b.Length)
    End Sub

    Public Sub BVarChar(s As String)
        U8(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub USVarChar(s As String)
        U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        U8(&HE3) : U16(3 + (newValue.Length + oldValue.Length) * 2)
        U8(type) : BVarChar(newValue) : BVarChar(oldValue)
    End Sub

    ''' <summary>Transaction ENVCHANGE: 8 begin (new descriptor), 9 commit and 10 rollback (old descriptor).</summary>
    Public Sub TransactionChange(type As Integer, descriptor As Long)
        U8(&HE3) : U16(11) : U8(type)
        If type = 8 Then
            U8(8) : I64(descriptor) : U8(0)
        Else
            U8(0) : U8(8) : I64(descriptor)
        End If
    End Sub

    ' Latin1_General_CI_AS.
    Public Shared ReadOnly CollationBytes As Byte() = {9, 4, &HD0, 0, &H34}

    Public Sub Collation()
        U8(&HE3) : U16(8) : U8(7) : U8(5) : Bytes(CollationBytes) : U8(0)
    End Sub

    Private Sub Message(token As Integer, number As Integer, cls As Integer, text As String)
        U8(token)
        U16(4 + 1 + 1 + 2 + text.Length * 2 + 1 + 1 + 4)
        I32(number) : U8(1) : U8(cls) : USVarChar(text) : U8(0) : U8(0) : I32(1)
    End Sub

    Public Sub Info(number As Integer, text As String)
        Message(&HAB, number, 0, text)
    End Sub

    Public Sub ErrorToken(number As Integer, cls As Integer, text As String)
        HadError = True
        Message(&HAA, number, cls, text)
    End Sub

    ''' <summary>DONE (or DONEINPROC inside an RPC); 0x10 marks a valid row count. The client counts rows affected only where the command is no SELECT (0xC1).</summary>
    Public Sub Done(status As Integer, count As Long, Optional command As Integer = 0)
        U8(If(InProc, &HFF, &HFD)) : U16(status) : U16(command) : I64(count)
    End Sub
End Class
