Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>A DAB text client on loopback: sends one CR-terminated command and reads the reply.</summary>
Friend Class DabClient
    Implements IDisposable
    Private ReadOnly mClient As TcpClient
    Private ReadOnly mStream As NetworkStream

    ''' <summary>
    ''' The 5 s read timeout makes ReadByte throw rather than hang when no reply comes.
    ''' </summary>
    Public Sub New(port As Integer)
        mClient = New TcpClient("127.0.0.1", port)
        mStream = mClient.GetStream()
        mStream.ReadTimeout = 5000
    End Sub

    ''' <summary>
    ''' Appends the carriage return that ends each command, sends the ASCII bytes, and waits for one
    ''' reply line.
    ''' </summary>
    Public Function Send(command As String) As String
        Dim bytes = Encoding.ASCII.GetBytes(command & vbCr)
        mStream.Write(bytes, 0, bytes.Length)
        Return ReadReply()
    End Function

    ''' <summary>
    ''' Reads byte by byte until a carriage return or the end of the stream (ReadByte returns -1);
    ''' neither is included. Each byte becomes one character, so ASCII replies read back exactly as
    ''' sent.
    ''' </summary>
    Public Function ReadReply() As String
        Dim reply As New StringBuilder
        Do
            Dim b = mStream.ReadByte()
            If b < 0 OrElse b = 13 Then Exit Do
            reply.Append(ChrW(b))
        Loop
        Return reply.ToString()
    End Function

    ''' <summary>
    ''' Runs the session steps in the order the server demands. RS_DLS_CLIENT is answered with
    ''' RS_DLS_SERVER, then version 1, the service name and the password are each answered OK.
    ''' </summary>
    Public Sub Handshake(service As String, password As String)
        Assert.Equal("RS_DLS_SERVER", Send("RS_DLS_CLIENT"))
        Assert.Equal("OK", Send("RS_DLS_VERSION 1"))
        Assert.Equal("OK", Send("SERVICE " & service))
        Assert.Equal("OK", Send("PASSWORD " & password))
    End Sub

    ''' <summary>
    ''' Closing the TcpClient also closes the stream taken from GetStream.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        mClient.Close()
    End Sub
End Class

''' <summary>Tests whose timings (the late-update timers, the silence triggers) don't stand the load of the other tests beside them: they run alone.</summary>
<CollectionDefinition("Timed", DisableParallelization:=True)>
Public Class TimedCollection
End Class

''' <summary>
''' These tests are in the Timed collection because the UpdateTimeout timers and 5 s waits need the
''' tests not to run beside others.
''' </summary>
<Collection("Timed")>
Public Class DabServerTests
    ''' <summary>
    ''' Starts a loopback server on a port from SmtpSink.FreePort, forwarding each TextUpdated text
    ''' to the queue; the handler is attached before StartServer.
    ''' </summary>
    Private Shared Function StartServer(service As String, password As String, texts As BlockingCollection(Of String)) As DabServer
        Dim server As New DabServer(IPAddress.Loopback, SmtpSink.FreePort(), service, password)
        AddHandler server.TextUpdated, Sub(s, e) texts.Add(e.Text)
        Assert.True(server.StartServer(), server.LastError)
        Return server
    End Function

    ''' <summary>
    ''' Reads the listening port back from LocalEndpoint.
    ''' </summary>
    Private Shared Function PortOf(server As DabServer) As Integer
        Return CType(server.LocalEndpoint, IPEndPoint).Port
    End Function

    <Fact>
    Public Sub ClientSessionSetsAndClearsTextAndTheEventCarriesIt()
        Dim texts As New BlockingCollection(Of String)
        Using server = StartServer("Radio One", "secret", texts), client As New DabClient(PortOf(server))
            client.Handshake("Radio One", "secret")
            ' Everything after SET_DLS and its space becomes the text.
            Assert.Equal("OK", client.Send("SET_DLS Now: The Morning Show"))
            Dim text As String = Nothing
            Assert.True(texts.TryTake(text, 5000))
            Assert.Equal("Now: The Morning Show", text)
            ' After CLEAR_DLS, a SET_DLS with only the space gives an empty text.
            Assert.Equal("OK", client.Send("CLEAR_DLS"))
            Assert.Equal("OK", client.Send("SET_DLS "))
            Assert.True(texts.TryTake(text, 5000))
            Assert.Equal("", text)
            Assert.Equal("OK", client.Send("CLOSE_DLS"))
            server.StopServer()
        End Using
    End Sub

    <Fact>
    Public Sub CommandsOutOfOrderOrWithWrongCredentialsFailAndSetNoText()
        Dim texts As New BlockingCollection(Of String)
        Using server = StartServer("Radio One", "secret", texts), client As New DabClient(PortOf(server))
            ' Before RS_DLS_CLIENT, both SET_DLS and RS_DLS_VERSION answer FAIL.
            Assert.Equal("FAIL", client.Send("SET_DLS too early"))
            Assert.Equal("FAIL", client.Send("RS_DLS_VERSION 1"))
            Assert.Equal("RS_DLS_SERVER", client.Send("RS_DLS_CLIENT"))
            ' Only version 1 is accepted; the failed version does not end the session, and version
            ' 1 then succeeds.
            Assert.Equal("FAIL", client.Send("RS_DLS_VERSION 2"))
            Assert.Equal("OK", client.Send("RS_DLS_VERSION 1"))
            ' PASSWORD before SERVICE fails, and both the service name and the password are
            ' matched with case; after a wrong password, SET_DLS still fails.
            Assert.Equal("FAIL", client.Send("PASSWORD secret"))
            Assert.Equal("FAIL", client.Send("SERVICE radio one"))
            Assert.Equal("OK", client.Send("SERVICE Radio One"))
            Assert.Equal("FAIL", client.Send("PASSWORD Secret"))
            Assert.Equal("FAIL", client.Send("SET_DLS still not allowed"))
            ' An unknown command answers FAIL.
            Assert.Equal("FAIL", client.Send("HELLO"))
            ' No SET_DLS was accepted, so TextUpdated was never raised.
            Assert.Equal(0, texts.Count)
            server.StopServer()
        End Using
    End Sub

    <Fact>
    Public Sub CommandsArrivingInOneReadAreEachAnsweredOnTheirOwn()
        Using server = StartServer("Radio One", "secret", New BlockingCollection(Of String)), client As New DabClient(PortOf(server))
            ' Three commands arrive in one write, and the server must split them at each carriage
            ' return and answer each. Send reads the first reply, and the two ReadReply calls read
            ' the others in order.
            Assert.Equal("RS_DLS_SERVER", client.Send("RS_DLS_CLIENT" & vbCr & "RS_DLS_VERSION 2" & vbCr & "RS_DLS_VERSION 1"))
            Assert.Equal("FAIL", client.ReadReply())
            Assert.Equal("OK", client.ReadReply())
            Assert.Equal("OK", client.Send("SERVICE Radio One"))
            server.StopServer()
        End Using
    End Sub

    ''' <summary>A downstream DAB server on its own thread: it answers each command at once and records it.</summary>
    Private Shared Function StartDownstream(commands As BlockingCollection(Of String)) As Integer
        ' Port 0 lets the system pick the port, which is read back from LocalEndpoint after Start.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' The worker accepts a single client and runs on a background thread, so it does not keep
        ' the test process alive.
        Dim worker As New Threading.Thread(Sub()
                                               Using client = listener.AcceptTcpClient(), stream = client.GetStream()
                                                   ' Received text builds up in pending because a read
                                                   ' can end partway through a command. Each complete
                                                   ' line up to a carriage return is recorded and
                                                   ' answered, and the rest waits for the next read.
                                                   Dim buffer(149) As Byte, pending = ""
                                                   Do
                                                       Dim n = stream.Read(buffer, 0, buffer.Length)
                                                       ' A read of 0 bytes means the other side closed the
                                                       ' connection.
                                                       If n = 0 Then Exit Do
                                                       pending &= Encoding.ASCII.GetString(buffer, 0, n)
                                                       While pending.Contains(vbCr)
                                                           Dim command = pending.Substring(0, pending.IndexOf(vbCr))
                                                           pending = pending.Substring(command.Length + 1)
                                                           commands.Add(command)
                                                           ' Answers RS_DLS_SERVER to the hello and OK to
                                                           ' everything else, which is enough for the sender's
                                                           ' handshake.
                                                           Dim reply = Encoding.ASCII.GetBytes(If(command = "RS_DLS_CLIENT", "RS_DLS_SERVER", "OK") & vbCr)
                                                           stream.Write(reply, 0, reply.Length)
                                                       End While
                                                   Loop Until pending = "" AndAlso commands.Contains("CLOSE_DLS")
                                               End Using
                                               ' Stopping the listener after its one client
                                               ' finishes ends the downstream server.
                                               listener.Stop()
                                           End Sub) With {.IsBackground = True}
        worker.Start()
        Return CType(listener.LocalEndpoint, IPEndPoint).Port
    End Function

    <Fact>
    Public Sub NewTextIsPassedThroughToAnotherServerOnceAndRepeatsAreNotReported()
        Dim downstream As New BlockingCollection(Of String), texts As New BlockingCollection(Of String)
        Using server = StartServer("Radio One", "secret", texts)
            ' The pass-through settings are set before any client connects, and forwarded texts
            ' use the downstream's own service name and password.
            server.PassThroughEnabled = True
            server.PassThroughIP = "127.0.0.1"
            server.PassThroughPort = StartDownstream(downstream)
            server.PassThroughServiceName = "Downstream"
            server.PassThroughServicePassword = "pw2"
            Using client As New DabClient(PortOf(server))
                client.Handshake("Radio One", "secret")
                Assert.Equal("OK", client.Send("SET_DLS Traffic news"))
                ' The same text is sent twice, but it reaches the downstream once and TextUpdated
                ' is raised once.
                Assert.Equal("OK", client.Send("SET_DLS Traffic news"))
                Dim received As New List(Of String), command As String = Nothing
                ' Collects forwarded commands until CLOSE_DLS or a 5 s gap. The expected list
                ' shows one whole session for the single new text: handshake, SET_DLS, then
                ' CLOSE_DLS.
                While downstream.TryTake(command, 5000)
                    received.Add(command)
                    If command = "CLOSE_DLS" Then Exit While
                End While
                Assert.Equal({"RS_DLS_CLIENT", "RS_DLS_VERSION 1", "SERVICE Downstream", "PASSWORD pw2", "SET_DLS Traffic news", "CLOSE_DLS"}, received)
                Assert.Equal(1, texts.Count)
            End Using
            server.StopServer()
        End Using
    End Sub

    <Fact>
    Public Sub NoUpdateWithinTheTimeoutSendsTheLateUpdateEmail()
        SmtpSink.Start()
        Dim logId = LoggingDb.NewLog("DAB late", "/tmp/")
        ' Setting DAB.SendLateEmail to 1 turns the late email on for this log.
        LoggingDb.Exec("INSERT INTO [LogSettings] (LogID,Name,Value) VALUES (@Id,'DAB.SendLateEmail','1')", "@Id", logId)
        Using server = StartServer("Radio One", "secret", New BlockingCollection(Of String))
            ' The log details are set after the server has started; then UpdateTimeout passes with
            ' no SET_DLS, and the mail subject names the log.
            server.ConnectionStr = LoggingDb.ConnectionString()
            server.LogId = logId
            server.LogName = "DAB late"
            server.UpdateTimeout = TimeSpan.FromMilliseconds(300)
            Dim mail = SmtpSink.WaitFor("DAB Update Not Received (DAB late)")
            server.StopServer()
            Assert.NotNull(mail)
            ' The &nbsp; pairs are the HTML spacing between a label and its value in the body.
            Assert.Contains("Service name:&nbsp;&nbsp;Radio One", mail)
        End Using
    End Sub
End Class

<Collection("Timed")>
Public Class NowPlayingAndEpgTests
    ''' <summary>
    ''' Sends the text on a fresh connection and keeps it open for 200 ms before closing.
    ''' </summary>
    Private Shared Sub SendTo(port As Integer, text As String)
        Using client As New TcpClient("127.0.0.1", port)
            Dim bytes = Encoding.UTF8.GetBytes(text)
            client.GetStream().Write(bytes, 0, bytes.Length)
            Threading.Thread.Sleep(200)
        End Using
    End Sub

    <Fact>
    Public Sub NowPlayingXmlItemArrivesAsAnEvent()
        Dim items As New BlockingCollection(Of NowPlayingServer.DataReceivedEventArgs)
        Using server As New NowPlayingServer With {.Port = CUShort(SmtpSink.FreePort())}
            AddHandler server.DataReceived, Sub(s, e) items.Add(e)
            server.Start()
            ' The ampersand is escaped twice: XML parsing gives &amp;, and the server decodes that
            ' once more to a plain ampersand.
            SendTo(server.Port, "<nowPlaying><description>Artist &amp;amp; Band - Song</description><startTime>2026-12-15T10:00:00Z</startTime><endTime>2026-12-15T10:03:30Z</endTime></nowPlaying>")
            Dim item As NowPlayingServer.DataReceivedEventArgs = Nothing
            Assert.True(items.TryTake(item, 5000))
            server.Stop()
            Assert.Equal("Artist & Band - Song", item.Description)
            Assert.Equal(NowPlayingServer.DataFormatEnum.Xml, item.Format)
            ' Times ending in Z come back as UTC Date values.
            Assert.Equal(New Date(2026, 12, 15, 10, 0, 0, DateTimeKind.Utc), item.StartTimeUTC)
            Assert.Equal(New Date(2026, 12, 15, 10, 3, 30, DateTimeKind.Utc), item.EndTimeUTC)
            ' Sender is the connecting client's IP address.
            Assert.Equal(IPAddress.Loopback, item.Sender)
        End Using
    End Sub

    <Fact>
    Public Sub NowPlayingDropsItemsWithoutDescriptionOrTimesAndTakesTextEndingInABlankLine()
        Dim items As New BlockingCollection(Of NowPlayingServer.DataReceivedEventArgs)
        Using server As New NowPlayingServer With {.Port = CUShort(SmtpSink.FreePort())}
            AddHandler server.DataReceived, Sub(s, e) items.Add(e)
            server.Start()
            ' A blank description is dropped, and so is an item whose start time does not parse.
            SendTo(server.Port, "<nowPlaying><description> </description><startTime>2026-12-15T10:00:00Z</startTime><endTime>2026-12-15T10:03:30Z</endTime></nowPlaying>")
            SendTo(server.Port, "<nowPlaying><description>Song</description><startTime>soon</startTime><endTime>2026-12-15T10:03:30Z</endTime></nowPlaying>")
            ' Plain text is taken only once a blank line ends it. This text has none, so nothing
            ' is raised.
            SendTo(server.Port, "Plain text without a blank line")
            SendTo(server.Port, "Station ident" & Environment.NewLine & Environment.NewLine)
            Dim item As NowPlayingServer.DataReceivedEventArgs = Nothing
            Assert.True(items.TryTake(item, 5000))
            server.Stop()
            Assert.Equal("Station ident", item.Description)
            Assert.Equal(NowPlayingServer.DataFormatEnum.Text, item.Format)
            ' Only the last of the four sends produced an item.
            Assert.Equal(0, items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub NowPlayingItemWithNonAsciiTextArrives()
        Dim items As New BlockingCollection(Of NowPlayingServer.DataReceivedEventArgs)
        Using server As New NowPlayingServer With {.Port = CUShort(SmtpSink.FreePort())}
            AddHandler server.DataReceived, Sub(s, e) items.Add(e)
            server.Start()
            Using client As New TcpClient("127.0.0.1", server.Port)
                ' The text is encoded with Encoding.Default rather than UTF-8, and the non-ASCII
                ' letters must still arrive intact.
                Dim bytes = Encoding.Default.GetBytes("<nowPlaying><description>Café Müller – Señora</description><startTime>2026-12-15T10:00:00Z</startTime><endTime>2026-12-15T10:03:30Z</endTime></nowPlaying>")
                client.GetStream().Write(bytes, 0, bytes.Length)
                Dim item As NowPlayingServer.DataReceivedEventArgs = Nothing
                Assert.True(items.TryTake(item, 5000))
                Assert.Equal("Café Müller – Señora", item.Description)
            End Using
            server.Stop()
        End Using
    End Sub

    <Fact>
    Public Sub NowPlayingServesAClientWhileAnotherHasSentNothingYet()
        Dim items As New BlockingCollection(Of NowPlayingServer.DataReceivedEventArgs)
        Using server As New NowPlayingServer With {.Port = CUShort(SmtpSink.FreePort())}
            AddHandler server.DataReceived, Sub(s, e) items.Add(e)
            server.Start()
            ' A connected client that sends nothing must not stop the server from reading a second
            ' client's data.
            Using quiet As New TcpClient("127.0.0.1", server.Port)
                Threading.Thread.Sleep(200)
                SendTo(server.Port, "Station ident" & Environment.NewLine & Environment.NewLine)
                Dim item As NowPlayingServer.DataReceivedEventArgs = Nothing
                Assert.True(items.TryTake(item, 5000))
                Assert.Equal("Station ident", item.Description)
            End Using
            server.Stop()
        End Using
    End Sub

    ''' <summary>
    ''' The document has two items: p1 with every programme field, and p2 with only a title.
    ''' </summary>
    Private Const EpgDocument As String = "<epg>" &
        "<item><ref>p1</ref><startTime>2026-12-15T09:00:00Z</startTime><endTime>2026-12-15T10:00:00Z</endTime><programmeTitle>Breakfast</programmeTitle><programmeSubtitle>News</programmeSubtitle><programmeDescription>Wake up</programmeDescription></item>" &
        "<item><ref>p2</ref><startTime>2026-12-15T10:00:00Z</startTime><endTime>2026-12-15T12:00:00Z</endTime><programmeTitle>Mid-morning</programmeTitle></item>" &
        "</epg>"

    <Fact>
    Public Sub EpgDocumentArrivesAsAnEventWithItsProgrammes()
        Dim batches As New BlockingCollection(Of EpgReceiver.EPGReceiverEventArgs)
        Using receiver As New EpgReceiver With {.Port = CUShort(SmtpSink.FreePort())}
            AddHandler receiver.DataReceived, Sub(s, e) batches.Add(e)
            receiver.Start()
            ' Sent in two chunks: the receiver collects them up to the closing tag.
            Using client As New TcpClient("127.0.0.1", receiver.Port)
                Dim bytes = Encoding.UTF8.GetBytes(EpgDocument)
                ' Byte 100 falls inside the first item, so neither write alone is a whole
                ' document.
                client.GetStream().Write(bytes, 0, 100)
                Threading.Thread.Sleep(20)
                client.GetStream().Write(bytes, 100, bytes.Length - 100)
                Dim batch As EpgReceiver.EPGReceiverEventArgs = Nothing
                Assert.True(batches.TryTake(batch, 5000))
                Assert.Equal({"p1", "p2"}, batch.Programmes.Select(Function(p) p.Reference))
                Assert.Equal("Breakfast", batch.Programmes(0).ProgrammeTitle)
                Assert.Equal("News", batch.Programmes(0).ProgrammeSubtitle)
                Assert.Equal("Wake up", batch.Programmes(0).ProgrammeDescription)
                Assert.Equal(New Date(2026, 12, 15, 12, 0, 0), batch.Programmes(1).EndTime)
            End Using
            receiver.Stop()
        End Using
    End Sub

    <Fact>
    Public Sub EpgDocumentSentAfterAPauseArrives()
        Dim batches As New BlockingCollection(Of EpgReceiver.EPGReceiverEventArgs)
        Using receiver As New EpgReceiver With {.Port = CUShort(SmtpSink.FreePort())}
            AddHandler receiver.DataReceived, Sub(s, e) batches.Add(e)
            receiver.Start()
            Using client As New TcpClient("127.0.0.1", receiver.Port)
                Dim bytes = Encoding.UTF8.GetBytes(EpgDocument)
                ' The receiver waits 300 ms before any data and 300 ms between the halves, and the
                ' document must still arrive whole.
                Threading.Thread.Sleep(300)
                client.GetStream().Write(bytes, 0, 100)
                Threading.Thread.Sleep(300)
                client.GetStream().Write(bytes, 100, bytes.Length - 100)
                Dim batch As EpgReceiver.EPGReceiverEventArgs = Nothing
                Assert.True(batches.TryTake(batch, 5000))
                Assert.Equal({"p1", "p2"}, batch.Programmes.Select(Function(p) p.Reference))
            End Using
            receiver.Stop()
        End Using
    End Sub

    <Fact>
    Public Sub EpgReceiverStartsOnceItsPortIsFreeAfterAFailedStart()
        Dim port = SmtpSink.FreePort()
        Dim batches As New BlockingCollection(Of EpgReceiver.EPGReceiverEventArgs)
        ' Another listener holds the port on all addresses, so the receiver's first Start throws a
        ' SocketException.
        Dim other As New TcpListener(IPAddress.Any, port)
        other.Start()
        Using receiver As New EpgReceiver With {.Port = CUShort(port)}
            AddHandler receiver.DataReceived, Sub(s, e) batches.Add(e)
            Assert.ThrowsAny(Of SocketException)(Sub() receiver.Start())
            other.Stop()
            ' Once the port is released, the same receiver instance starts without being
            ' recreated.
            receiver.Start()
            Using client As New TcpClient("127.0.0.1", port)
                Dim bytes = Encoding.UTF8.GetBytes(EpgDocument)
                client.GetStream().Write(bytes, 0, bytes.Length)
                Dim batch As EpgReceiver.EPGReceiverEventArgs = Nothing
                Assert.True(batches.TryTake(batch, 5000))
            End Using
            receiver.Stop()
        End Using
    End Sub

    <Fact>
    Public Sub EpgItemsWithBadTimesOrNoNamesAreLeftOutAndBadXmlThrows()
        ' Of the five items, only good remains. Equal start and end, a blank title, an unparsable
        ' start and missing times each drop an item, while an item with a description but no title
        ' is kept.
        Dim list = EpgReceiver.GetEpgProgrammesFromXml("<epg>" &
            "<item><ref>same</ref><startTime>2026-12-15T10:00:00Z</startTime><endTime>2026-12-15T10:00:00Z</endTime><programmeTitle>A</programmeTitle></item>" &
            "<item><ref>noname</ref><startTime>2026-12-15T10:00:00Z</startTime><endTime>2026-12-15T11:00:00Z</endTime><programmeTitle> </programmeTitle></item>" &
            "<item><ref>badtime</ref><startTime>ten o'clock</startTime><endTime>2026-12-15T11:00:00Z</endTime><programmeTitle>B</programmeTitle></item>" &
            "<item><ref>notimes</ref><programmeTitle>C</programmeTitle></item>" &
            "<item><ref>good</ref><startTime>2026-12-15T10:00:00Z</startTime><endTime>2026-12-15T11:00:00Z</endTime><programmeDescription>Only a description</programmeDescription></item>" &
            "</epg>")
        Assert.Equal({"good"}, list.Select(Function(p) p.Reference))
        ' A root other than epg gives an empty list rather than an error, whereas malformed XML
        ' throws XmlException.
        Assert.Empty(EpgReceiver.GetEpgProgrammesFromXml("<schedule><item/></schedule>"))
        Assert.ThrowsAny(Of Xml.XmlException)(Sub() EpgReceiver.GetEpgProgrammesFromXml("<epg><item>"))
    End Sub

    <Fact>
    Public Sub NoEpgWithinTheTimeoutSendsTheLateUpdateEmail()
        SmtpSink.Start()
        Dim logId = LoggingDb.NewLog("EPG late", "/tmp/")
        ' Here the enabling value is True, where the DAB test used 1.
        LoggingDb.Exec("INSERT INTO [LogSettings] (LogID,Name,Value) VALUES (@Id,'EPG.SendLateEmail','True')", "@Id", logId)
        Using receiver As New EpgReceiver With {.Port = CUShort(SmtpSink.FreePort()), .ConnectionStr = LoggingDb.ConnectionString(), .LogId = logId, .LogName = "EPG late"}
            receiver.Start()
            ' UpdateTimeout is set after Start, and the mail still follows once 300 ms pass with
            ' no document.
            receiver.UpdateTimeout = TimeSpan.FromMilliseconds(300)
            Dim mail = SmtpSink.WaitFor("EPG Update Not Received (EPG late)")
            receiver.Stop()
            Assert.NotNull(mail)
            ' The mail body gives the port the receiver is listening on.
            Assert.Contains("Listening on TCP port:&nbsp;&nbsp;" & receiver.Port, mail)
        End Using
    End Sub
End Class
