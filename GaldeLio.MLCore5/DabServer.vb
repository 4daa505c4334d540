' Runs a TCP server for a carriage-return-delimited text protocol: each client must send a hello,
' the version, the service name and the password, in that order, before it may set or clear a
' text. StartServer opens a listener and hands the accept loop to the thread pool, and
' ListenThread queues one ClientConnection work item per accepted socket. All connections share
' the IsRunning flag, the timeout timer and the pass-through settings. A changed text raises
' TextUpdated and may be replayed to another server by PassThrough. The timer, restarted on each
' SET_DLS, may send a late-update email when it elapses, and StopServer clears IsRunning and waits
' for the accept loop to signal mFinishedEvent.
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Threading

Imports GaldeLio.Common5

''' <summary>
''' The base TcpListener receives the constructor's address and port, but the accept loop in this
''' class uses mTCPServer, a second listener that StartServer creates on IPAddress.Any.
''' </summary>
Public Class DabServer
    Inherits TcpListener
    Implements IDisposable

    ''' <summary>
    ''' Started is raised on the thread that calls StartServer and carries the service name.
    ''' </summary>
    Public Event Started(sender As Object, e As DabTextEventArgs)
    ''' <summary>
    ''' TextUpdated is raised on a thread-pool thread from ClientConnection and carries the text
    ''' that was set, without the "SET_DLS " prefix.
    ''' </summary>
    Public Event TextUpdated(sender As Object, e As DabTextEventArgs)
    ''' <summary>
    ''' NetworkError is raised only from PassThrough, with the exception message of a failed write
    ''' or read to the pass-through server.
    ''' </summary>
    Public Event NetworkError(sender As Object, e As DabTextEventArgs)
    ''' <summary>
    ''' ClientConnected is raised on the connection's pool thread before the stream is opened; its
    ''' text includes the remote endpoint.
    ''' </summary>
    Public Event ClientConnected(sender As Object, e As DabTextEventArgs)
    ''' <summary>
    ''' The carriage return ends every message in both directions, and incoming data is split on it
    ''' into separate commands.
    ''' </summary>
    Public Const DABEndline As String = vbCr


    ''' <summary>
    ''' Per-connection handshake state. A new connection starts at Void, the default value, so
    ''' VERSION, SERVICE, PASSWORD, SET_DLS and CLEAR_DLS all get FAIL until RS_DLS_CLIENT moves it
    ''' to Initiated.
    ''' </summary>
    Public Enum ClientStateEnum
        Void
        Initiated
        Connected
        Authenticated

    End Enum


    ''' <summary>
    ''' A VERSION command is accepted only if it matches "RS_DLS_VERSION 1" exactly. PassThrough
    ''' sends this same value.
    ''' </summary>
    Public Const DABVersion As String = "1"
    ''' <summary>
    ''' Commands that take an argument are the keyword, one space and the argument. CLIENT,
    ''' CLEAR_DLS and CLOSE_DLS must match the whole command exactly, case included.
    ''' </summary>
    Public Const RS_DLS_CLIENT As String = "RS_DLS_CLIENT"
    Public Const RS_DLS_SERVER As String = "RS_DLS_SERVER"
    Public Const RS_DLS_VERSION As String = "RS_DLS_VERSION"
    Public Const RS_DLS_OK As String = "OK"
    Public Const RS_DLS_FAIL As String = "FAIL"
    Public Const RS_DLS_SERVICENAME As String = "SERVICE"
    Public Const RS_DLS_SERVICEPASSWORD As String = "PASSWORD"
    Public Const RS_DLS_SET_DLS As String = "SET_DLS"
    Public Const RS_DLS_CLEAR_DLS As String = "CLEAR_DLS"
    Public Const RS_DLS_CLOSE_DLS As String = "CLOSE_DLS"


    ''' <summary>
    ''' Sets the size of the receive buffers, so one Read returns at most 150 bytes.
    ''' </summary>
    Private Const MaxDataLength = 150


    Private mListenPort As Integer = 0
    Private mServiceName As String = ""
    Private mServicePassword As String = ""
    ''' <summary>
    ''' The default is 20 minutes. StartServer hands this value to ToRange with bounds of one and
    ''' thirty minutes before setting the timer interval.
    ''' </summary>
    Private mUpdateTimeout As TimeSpan = TimeSpan.FromMinutes(20)

    Public Property ConnectionStr As String = ""
    Public Property LogId As Integer = 0
    Public Property LogName As String = ""
    Public Property PassThroughEnabled As Boolean = False
    Public Property PassThroughIP As String = ""
    Public Property PassThroughPort As Integer = 0
    Public Property PassThroughServiceName As String = ""
    Public Property PassThroughServicePassword As String = ""
    Public Property LastError As String = ""


    ''' <summary>
    ''' Shared between the caller, the accept loop and every connection loop. It is set by
    ''' StartServer and cleared by StopServer or by an accept error, and each loop checks it before
    ''' its next pass.
    ''' </summary>
    Private Property IsRunning As Boolean

    ''' <summary>
    ''' ListenThread sets this event as it exits. StopServer and Dispose each wait on it for up to
    ''' five seconds.
    ''' </summary>
    Private mFinishedEvent As ManualResetEvent
    Private mTCPServer As TcpListener
    ''' <summary>
    ''' Created in the constructor so that UpdateTimeout can be set before the server starts. The
    ''' Elapsed handler stops the timer, so it fires once per restart.
    ''' </summary>
    Private mUpdateTimeoutTimer As System.Timers.Timer
    ''' <summary>
    ''' A positive value only changes the interval, without the clamping that StartServer applies,
    ''' and does not start the timer. A zero or negative value stops it, and ListenThread and
    ''' SET_DLS then leave it stopped.
    ''' </summary>
    Public Property UpdateTimeout As TimeSpan

        Get
            Return mUpdateTimeout

        End Get
        Set(ByVal value As TimeSpan)
            mUpdateTimeout = value

            ' For example, setting TimeSpan.FromMinutes(5) gives an interval of 300000 ms.
            If mUpdateTimeout > System.TimeSpan.Zero Then
                Me.mUpdateTimeoutTimer.Interval = value.TotalMilliseconds ' the Elapsed event is raised each time this interval elapses
            Else
                Me.mUpdateTimeoutTimer.Stop()

            End If

        End Set

    End Property



    'Set the service name.
    'We need this for DAB to offer the radio service for selection
    'on a compatible receiver.
    '
    'Args:
    '   Value (String): A unique identifier for the radio station.
    'Raises:
    '   ArgumentException: If Value contains 0x0D.
    'Remarks:
    '   This must be set before starting the server.
    '   Minimal error catching is done here.  Parameters should be validated
    'by the caller.
    'Serial: 43.2
    Public Property ServiceName As String

        Get
            Return Me.mServiceName

        End Get
        Set(ByVal value As String)
            ' Unlike the password setter, this passes the new value to EnterMethod in plain text.
            EnterMethod(" = " & value)

            ' Setting the same value again returns early, before the carriage-return check runs.
            If value = Me.mServiceName Then Return
            ' A name with a carriage return could never match: ClientConnection splits incoming
            ' data on that character, so the SERVICE command would arrive in pieces. The name is
            ' read when each SERVICE command is compared, so a change also applies to connections
            ' that are already open.
            If value.Contains(vbCr) = True Then
                Throw New ArgumentException($"ServiceName cannot contain 0x0D.")
            End If

            Me.mServiceName = value

        End Set

    End Property


    'Set the service password.
    'We need this for DAB to authenticate that we are allowed to offer it for
    'selection on a compatible receiver.
    'Serial: 43.4
    Public Property ServicePassword As String
        Get
            Return Me.mServicePassword

        End Get
        Set(ByVal value As String)
            ' Only asterisks go to EnterMethod, so the password itself is not passed on.
            EnterMethod(" = ****")

            If value = Me.mServicePassword Then Return

            ' The reason is the same as for ServiceName: a password containing the delimiter could
            ' never match a PASSWORD command.
            If value.Contains(vbCr) Then
                Throw New ArgumentException($"ServicePassword cannot contain 0x0D.")

            End If

            Me.mServicePassword = value

        End Set

    End Property


    ''' <summary>
    ''' The values are stored directly, without the carriage-return check in the property setters.
    ''' The port is kept for the listener that StartServer creates.
    ''' </summary>
    Public Sub New(IPAddress As IPAddress, Port As Integer, sServiceName As String, sPassword As String)
        MyBase.New(IPAddress, Port)

        EnterMethod("ServiceName=" & sServiceName & ", Password=****")
        Me.mListenPort = Port
        Me.mServiceName = sServiceName
        Me.mServicePassword = sPassword
        ' Created here so the UpdateTimeout setter and StopServer can use the timer before the
        ' server has started.
        Me.mUpdateTimeoutTimer = New System.Timers.Timer

        ExitMethod()

    End Sub


    ''' <summary>
    ''' Returns False before StartServer has created a listener or when the listener has no socket,
    ''' and otherwise reports IsRunning.
    ''' </summary>
    Public ReadOnly Property Connected() As Boolean
        Get
            If Me.mTCPServer Is Nothing Then
                Return False

            ElseIf Me.mTCPServer.Server Is Nothing Then
                Return False

            Else
                Return Me.IsRunning
            End If

        End Get
    End Property


    'Start the DAB server.
    'Args:
    '   None
    'Returns:
    '   Boolean: False if the server could not be started.
    'Serial: 43.1
    Public Function StartServer() As Boolean
        EnterMethod()

        Try
            ' A new listener on all local addresses is created on each start, using the port given
            ' to the constructor.
            Me.mTCPServer = New TcpListener(System.Net.IPAddress.Any, Me.mListenPort)
            Me.mTCPServer.Start()

            'Create the thread start event.  It indicates that the thread has finished.
            Me.mFinishedEvent = New ManualResetEvent(False)

            'Start the refresh text timeout.
            mUpdateTimeoutTimer.Interval = ToRange(mUpdateTimeout.TotalMilliseconds, 60000.0, 1800000.0)
            ' StopServer removes this handler, so each start and stop pair attaches it once and
            ' detaches it once.
            AddHandler Me.mUpdateTimeoutTimer.Elapsed, AddressOf Me.mUpdateTimeoutTimer_Elapsed
            ' IsRunning is set before the work item is queued, so the accept loop's first check
            ' finds it True.
            Me.IsRunning = True
            ' StartServer returns at once, and accepting connections continues on a thread-pool
            ' thread.
            ThreadPool.QueueUserWorkItem(Sub() Me.ListenThread())

            RaiseEvent Started(Me, New DabTextEventArgs(ServiceName))
            ' True is returned only when everything above succeeded. If Start throws, for example
            ' because the port is in use, LastError holds the message and False is returned
            ' without raising Started.
            StartServer = True

            Me.LastError = ""

        Catch ex As Exception
            Append("Error starting DAB Server: " & ex.Message)
            Me.LastError = ex.Message
            StartServer = False

        End Try

        ExitMethod()

    End Function

    'Stop the DAB server and close all active connections.
    'NOTE: The calling thread will be blocked until the server thread is quit.
    'Args:
    '   None
    'Returns:
    '   True
    'Serial: 43.1
    Public Function StopServer()
        EnterMethod()

        'Stop the refresh text timeout.
        RemoveHandler mUpdateTimeoutTimer.Elapsed, AddressOf Me.mUpdateTimeoutTimer_Elapsed
        Me.mUpdateTimeoutTimer.Stop()

        If Me.mTCPServer IsNot Nothing Then
            Try
                ' Stopping the listener makes the AcceptTcpClient call that is blocked in
                ' ListenThread throw. That exception ends the accept loop, which then sets
                ' mFinishedEvent.
                Me.mTCPServer.Stop()
                Me.LastError = ""

            Catch ex As Exception
                Append("Error stopping DAB Server: " & ex.Message)
                Me.LastError = ex.Message

            End Try

        End If

        ' Clearing the flag also ends each connection loop, at its next check after a blocking
        ' Read returns.
        Me.IsRunning = False
        ' Waits for at most five seconds. True is returned whether or not the accept loop
        ' signalled in that time.
        Me.mFinishedEvent.WaitOne(5000)
        ExitMethod()

        Return True

    End Function


    'Thread to listen for clients trying to connect.
    'Serial: 43.1
    Private Sub ListenThread()
        ' Runs on a thread-pool thread until IsRunning is cleared, and signals mFinishedEvent as
        ' it exits so that StopServer can stop waiting.
        EnterMethod()

        Dim newClient As TcpClient = Nothing

        'Start the refresh text timeout.
        If Me.mUpdateTimeout > System.TimeSpan.Zero Then
            Me.mUpdateTimeoutTimer.Start()
        End If

        Do While Me.IsRunning
            Dim sText As String

            Try
                ' This call blocks until a client connects or the listener is stopped.
                newClient = mTCPServer.AcceptTcpClient()
                sText = "Accepted TCPClient "
                Append(sText)

            Catch ex As Exception
                sText = "Error accepting TCPClient: " & ex.Message
                Append(sText)
                newClient = Nothing
                ' Any accept error, including the one caused by StopServer, clears IsRunning. That
                ' ends this loop and the loops of all connections.
                Me.IsRunning = False

            End Try

            If newClient IsNot Nothing Then
                ' Each connection is handled on its own pool work item, so a slow client does not
                ' delay accepting the next one.
                ThreadPool.QueueUserWorkItem(AddressOf ClientConnection, newClient)

            End If

            Thread.Sleep(50)

        Loop

        mFinishedEvent.Set()
        ExitMethod()

    End Sub


    'Start a thread to handle client communications.
    'Args:
    '   StateParameter (TcpClient): Contains the connection to handle.
    'Serial: 43.1
    Private Sub ClientConnection(ByVal stateParam As Object)
        ' Handles one client until it sends CLOSE_DLS, a FAIL reply cannot be sent, a read fails
        ' or returns nothing, or IsRunning is cleared. The handshake state, the accepted service
        ' name and the last reported text are all locals, so each connection keeps its own.
        Dim sText As String
        Dim client As TcpClient = TryCast(stateParam, TcpClient)
        Dim NetworkStream As NetworkStream = Nothing
        Dim iNumDataBytes As Integer
        Dim sResponseData As String
        Dim bNack As Boolean
        Dim bAck As Boolean
        Dim bConnected As Boolean
        Dim ClientState As ClientStateEnum
        Dim sNewText As String = ""
        Dim bServiceOk As Boolean
        Dim abReceiveData() As Byte = New Byte(MaxDataLength - 1) {}
        Dim bAuthenticated As Boolean = False
        Dim sLastText As String = ""
        Dim cmdQueue As New Queue(Of String)
        ' Starting at Date.MinValue guarantees that the first read error is logged.
        Dim lastNetworkErrorTime = Date.MinValue

        EnterMethod(DebugMode.Normal)

        ' TryCast gives Nothing when the work item state is not a TcpClient, and the method then
        ' returns without doing anything.
        If client Is Nothing Then
            ExitMethod(DebugMode.Normal)
            Return
        End If

        'Notify listeners.
        RaiseEvent ClientConnected(Me, New DabTextEventArgs($"DAB client connected: {client.Client.RemoteEndPoint.ToString()}"))

        bConnected = False

        Try
            NetworkStream = client.GetStream()

        Catch ex As Exception
            sText = $"Error retrieving client stream: {ex.Message}"
            Append(sText)
            client.Close()

            Return

        End Try

        bConnected = True
        abReceiveData = New Byte(MaxDataLength - 1) {}


        Do While bConnected = True AndAlso IsRunning

            ' Each pass waits 100 ms before reading, so the data a client sends in quick
            ' succession tends to arrive together in one read.
            System.Threading.Thread.Sleep(100)

            ' The buffer is cleared so no bytes from an earlier, longer read remain. Only the
            ' first iNumDataBytes bytes are decoded.
            Array.Clear(abReceiveData, 0, abReceiveData.Length)

            Try
                ' Read blocks until data arrives. It returns 0 when the client has closed its side
                ' of the connection.
                iNumDataBytes = NetworkStream.Read(abReceiveData, 0, abReceiveData.Length)

            Catch ex As Exception
                ' The first error is always logged, because the time since Date.MinValue is well
                ' over 30 seconds. A read error ends the connection.
                If DateDiff(DateInterval.Second, lastNetworkErrorTime, Now) >= 30 Then
                    sText = $"DAB Server: Error reading from stream: {ex.Message}"
                    Append(sText)
                    lastNetworkErrorTime = Now
                End If

                Exit Do

            End Try


            ' Zero bytes means the client has gone. FAIL is still attempted before the loop ends.
            If iNumDataBytes = 0 Then
                sText = "No data."
                Append(sText)

                sText = $"{RS_DLS_FAIL}{DABEndline}"
                SendResponse(NetworkStream, sText)
                Exit Do

            End If


            If iNumDataBytes > MaxDataLength Then
                sText = "Too much data."
                Append(sText)

                sText = $"{RS_DLS_FAIL}{DABEndline}"
                SendResponse(NetworkStream, sText)
                Continue Do

            End If


            sResponseData = ""
            ' Incoming bytes are decoded with the system default encoding, while replies are
            ' encoded as ASCII.
            sResponseData = System.Text.Encoding.Default.GetString(abReceiveData, 0, iNumDataBytes)

            ' Reads that hold only whitespace get no reply.
            If sResponseData.Trim().Length = 0 Then Continue Do

            ' Any read that contains "PASSWORD " is logged as asterisks, so the other commands in
            ' that read are not logged either.
            If sResponseData.Contains(RS_DLS_SERVICEPASSWORD & " ") Then
                sText = "Received: ****"
            Else
                sText = "Received: " & sResponseData
            End If
            Append(sText)

            ' These flags are reset once per read; bNack and bAck are reset again for each
            ' command below.
            bNack = False
            bAck = False
            bConnected = True

            ' This flag is reset per read, not per command. Once a SET_DLS is handled, the block
            ' at the end of the command loop runs after every later command in the same read,
            ' restarting the timer each time. The sLastText comparison keeps TextUpdated from
            ' firing twice.
            Dim bProcessedNewText As Boolean = False

            ' For example, "RS_DLS_CLIENT\rRS_DLS_VERSION 1\r" splits into "RS_DLS_CLIENT",
            ' "RS_DLS_VERSION 1" and a trailing empty string. The client is answered RS_DLS_SERVER
            ' and then OK, and its state ends at Connected.
            Dim Commands As String() = sResponseData.Split(DABEndline)
            Dim command As String = ""
            For Each item In Commands
                cmdQueue.Enqueue(item)
            Next

            ' Every command from the read is handled, even after a CLOSE_DLS in the same read.
            Do While cmdQueue.Count <> 0
                Try
                    command = cmdQueue.Dequeue

                Catch ex As Exception
                    Exit Do

                End Try

                If command.Length = 0 Then
                    'empty command is ignored, usually occurs due to a terminating vbCr
                    Continue Do
                End If

                bNack = False
                bAck = False

                ' The hello is answered with RS_DLS_SERVER rather than OK and works in any state.
                ' After authentication the state stays Authenticated; before it, the state returns
                ' to Initiated and the version must be sent again.
                If StrComp(command, RS_DLS_CLIENT, CompareMethod.Binary) = 0 Then
                    'initiate, client has connected, waiting for us to start negotiations
                    sText = $"{RS_DLS_SERVER}{DABEndline}"
                    bConnected = SendResponse(NetworkStream, sText)

                    If bAuthenticated = False Then
                        ClientState = ClientStateEnum.Initiated
                        sText = "State is now Initialised"
                        Append(sText)
                    End If

                ElseIf command.StartsWith(RS_DLS_VERSION & " ", StringComparison.Ordinal) Then
                    'server indicates preferred version, correct version must be selected
                    'for dynamic service data.

                    If ClientState = ClientStateEnum.Initiated Then
                        ' Only the exact "RS_DLS_VERSION 1" moves the state to Connected.
                        ' "RS_DLS_VERSION 2" gets FAIL and leaves the state at Initiated, so the
                        ' client may retry.
                        If StrComp(command, RS_DLS_VERSION & " " & DABVersion, CompareMethod.Binary) = 0 Then
                            bAck = True
                            ClientState = ClientStateEnum.Connected
                            sText = "State is now Connected"
                            Append(sText)
                        Else
                            bNack = True
                        End If
                    Else
                        bNack = True
                    End If

                ElseIf command.StartsWith(RS_DLS_SERVICENAME & " ", StringComparison.Ordinal) Then
                    'set service name
                    If ClientState = ClientStateEnum.Connected Then
                        ' The name must equal the current ServiceName exactly, case included.
                        ' bServiceOk stays True for the rest of the connection.
                        If StrComp(command, RS_DLS_SERVICENAME & " " & ServiceName, CompareMethod.Binary) = 0 Then
                            bAck = True
                            bServiceOk = True
                            sText = "Service Name is Ok"
                            Append(sText)
                        Else
                            bNack = True
                        End If
                    Else
                        bNack = True
                    End If

                ElseIf command.StartsWith(RS_DLS_SERVICEPASSWORD & " ", StringComparison.Ordinal) Then
                    'set password
                    If ClientState = ClientStateEnum.Connected Then
                        ' The password is checked only after a SERVICE command has been accepted.
                        ' A PASSWORD sent first gets FAIL and leaves the state at Connected, so
                        ' the client can send SERVICE and then PASSWORD again.
                        If StrComp(command, RS_DLS_SERVICEPASSWORD & " " & ServicePassword, CompareMethod.Binary) = 0 AndAlso bServiceOk <> False Then
                            bAck = True
                            ClientState = ClientStateEnum.Authenticated
                            sText = "Password is Ok, state is now Authenticated"
                            Append(sText)
                            bAuthenticated = True
                        Else
                            bNack = True
                        End If
                    Else
                        bNack = True
                    End If

                ElseIf command.StartsWith(RS_DLS_SET_DLS & " ", StringComparison.Ordinal) Then
                    If ClientState = ClientStateEnum.Authenticated Then
                        ' Everything after "SET_DLS " is kept as it is, spaces included. "SET_DLS
                        ' Hello world" gives "Hello world", and "SET_DLS " gives an empty text.
                        sNewText = command.Substring((RS_DLS_SET_DLS & " ").Length)
                        sText = "newText is: " & sNewText
                        Append(sText)

                        bProcessedNewText = True
                        bAck = True

                    Else
                        bNack = True
                    End If

                ElseIf StrComp(command, RS_DLS_CLEAR_DLS, CompareMethod.Binary) = 0 Then

                    If ClientState = ClientStateEnum.Authenticated Then
                        ' Clearing does not set bProcessedNewText, so it raises no event and does
                        ' not restart the timer. sLastText is also left unchanged, so a later
                        ' SET_DLS with the previous text raises no event.
                        sNewText = ""
                        sText = "Text is now empty"
                        Append(sText)
                        bAck = True

                    Else
                        bNack = True

                    End If

                ElseIf StrComp(command, RS_DLS_CLOSE_DLS, CompareMethod.Binary) = 0 Then

                    ' CLOSE_DLS is accepted in any state. OK is sent, and the loop ends once the
                    ' commands left from this read have been handled.
                    bConnected = False
                    bAck = True

                Else
                    bNack = True

                End If

                If bNack Then
                    sText = "FAIL" & DABEndline
                    ' Only the result of a FAIL send, like the hello reply above, decides whether
                    ' the connection stays open. The result of an OK send is ignored.
                    bConnected = SendResponse(NetworkStream, sText)

                ElseIf bAck Then
                    If bConnected Then
                        sText = "OK" & DABEndline
                        SendResponse(NetworkStream, sText)

                    Else
                        'Close
                        sText = "OK" & DABEndline
                        SendResponse(NetworkStream, sText)

                    End If
                End If

                ' The timer restart and the event both run only in Authenticated state, because
                ' bProcessedNewText is set only there.
                If bProcessedNewText Then

                    ' Restart the timer and set the timer to happen only once.
                    mUpdateTimeoutTimer.Stop()

                    If mUpdateTimeout > System.TimeSpan.Zero Then
                        mUpdateTimeoutTimer.Start()
                    End If

                    ' Repeating the same text restarts the timeout but raises no event and sends
                    ' nothing to the pass-through server.
                    If sNewText.Equals(sLastText) = False Then
                        RaiseEvent TextUpdated(Me, New DabTextEventArgs(sNewText))

                        If PassThroughEnabled Then
                            ' The pass-through runs on another pool thread, so replies to this
                            ' client do not wait on the other server.
                            ThreadPool.QueueUserWorkItem(Sub() Me.PassThrough(sNewText))

                        End If

                        sLastText = sNewText
                    End If

                End If

            Loop   ' commandQueue <> 0

        Loop

        'Cleanup
        NetworkStream.Dispose()
        client.Close()

        ExitMethod()

    End Sub


    'Send a response to the client.
    'Args:
    '   clientStream (NetworkStream): The network stream to use.
    '   data (String): The data to send.
    'Returns:
    '   Boolean: True unless there was an error.
    'Serial: 43.1
    Private Function SendResponse(ByRef clientStream As NetworkStream, ByRef data As String) As Boolean
        ' Data is encoded as ASCII, so characters outside ASCII are sent as '?'. Returns False on
        ' a write error so that callers can end the connection.
        Dim iMethodDebugMode% = 5
        Dim sDebugExtra$ = "Data:" & data
        EnterMethod(iMethodDebugMode, sDebugExtra)

        Try
            Dim bytesReceived As Byte() = ByteArrayFromStringAscii(data)
            clientStream.Write(bytesReceived, 0, bytesReceived.Length)
            SendResponse = True

        Catch ex As Exception
            sDebugExtra = "Error sending response: " & ex.Message
            Append(sDebugExtra)
            SendResponse = False

        End Try

        ExitMethod(DebugMode.Normal)

    End Function


    'Send a new text over the pass-through connection.
    'Args:
    '   sText (String): The text to send.
    'Serial: 43.3
    Private Sub PassThrough(ByRef sText As String)
        ' Replays the full client handshake to the pass-through server on a new connection for
        ' each changed text. Each step writes one command and reads one reply. An unexpected reply
        ' is only logged and the steps continue, while a write or read error raises NetworkError
        ' and ends the exchange.
        EnterMethod(DebugMode.Normal)

        Dim pptIP As IPAddress = Nothing
        Dim sDebugExtra$

        ' An address that does not parse ends the method before any connection is attempted.
        If IPAddress.TryParse(Me.PassThroughIP, pptIP) = False Then
            ExitMethod(DebugMode.Normal, "Pass-through IP address is invalid")
            Return
        End If

        ' Port 0 passes this check. Any value from 0 to 65535 is let through.
        If Me.PassThroughPort < 0 Or Me.PassThroughPort > 65535 Then
            ExitMethod(DebugMode.Normal, $"Pass-through port of {Me.PassThroughPort} is invalid")
            Return
        End If

        Using passClient As New TcpClient
            Try
                passClient.Connect(Me.PassThroughIP, Me.PassThroughPort)

            Catch ex As Exception
                ExitMethod(DebugMode.Normal, "Failed to connect to Pass-through DAB server: " & ex.Message)
                Return

            End Try

            ' Each pair holds a command to send and the reply expected for it. The steps run in
            ' the order the handshake in ClientConnection requires.
            Dim sendList = New List(Of Tuple(Of String, String))
            Dim bytesSend As Byte()
            Dim bytesReceived As Byte() = New Byte(MaxDataLength - 1) {}
            Dim sResponse As String
            Dim iBytesRead As Integer = 0
            With sendList
                .Add(New Tuple(Of String, String)($"{RS_DLS_CLIENT}{vbCr}", $"{RS_DLS_SERVER}{vbCr}"))
                .Add(New Tuple(Of String, String)($"{RS_DLS_VERSION} {DABVersion}{vbCr}", $"{RS_DLS_OK}{vbCr}"))
                .Add(New Tuple(Of String, String)(
                    $"{RS_DLS_SERVICENAME} {PassThroughServiceName}{vbCr}", $"{RS_DLS_OK}{vbCr}"))
                .Add(New Tuple(Of String, String)(
                    $"{RS_DLS_SERVICEPASSWORD} {PassThroughServicePassword}{vbCr}", $"{RS_DLS_OK}{vbCr}"))
                .Add(New Tuple(Of String, String)($"{RS_DLS_SET_DLS} {sText}{vbCr}", $"{RS_DLS_OK}{vbCr}"))
                .Add(New Tuple(Of String, String)($"{RS_DLS_CLOSE_DLS}{vbCr}", $"{RS_DLS_OK}{vbCr}"))
            End With


            Using nsStream As NetworkStream = passClient.GetStream
                ' Each read waits at most 500 ms. If it times out, the exception leads to
                ' NetworkError and the exchange ends.
                nsStream.ReadTimeout = 500

                For Each item In sendList
                    bytesSend = ByteArrayFromStringAscii(item.Item1)

                    Try
                        sDebugExtra = "Sending: " & item.Item1
                        Append(sDebugExtra)

                        nsStream.Write(bytesSend, 0, bytesSend.Length)

                    Catch ex As Exception
                        RaiseEvent NetworkError(Me, New DabTextEventArgs(ex.Message))

                        sDebugExtra = "Error sending response: " & ex.Message
                        Append(sDebugExtra)
                        GoTo method_exit

                    End Try

                    ' The buffer is pre-filled with spaces so that TrimEnd can remove the unused
                    ' tail. For example, a 3-byte reply "OK\r" decodes to "OK\r" plus 147 spaces,
                    ' which trims to "OK\r" and matches the expected reply.
                    sDebugExtra = StrDup(MaxDataLength, " ")
                    bytesReceived = ByteArrayFromStringAscii(sDebugExtra)

                    Try
                        nsStream.Read(bytesReceived, 0, MaxDataLength)

                    Catch ex As Exception
                        RaiseEvent NetworkError(Me, New DabTextEventArgs(ex.Message))

                        sDebugExtra = "Error reading server response: " & ex.Message
                        Append(sDebugExtra)
                        GoTo method_exit

                    End Try

                    sResponse = System.Text.Encoding.ASCII.GetString(bytesReceived).TrimEnd(" "c)

                    If sResponse.StartsWith(item.Item2) = False Then
                        sDebugExtra = "Pass through response is not as expected: " & sResponse
                        Append(sDebugExtra)
                    End If

                    iBytesRead += sResponse.Length

                    'API Spec section 3.1.1 states that max baud rate is 19200.
                    Thread.Sleep(40)
                Next

            End Using
        End Using

' Normal completion and both error paths reach this label. Leaving the Using blocks by GoTo still
' disposes the stream and the client.
method_exit:
        ExitMethod(DebugMode.Normal)

    End Sub


    Private Function ByteArrayFromStringAscii(ByRef str As String) As Byte()
        Return System.Text.Encoding.ASCII.GetBytes(str)
    End Function


    'Email a notification when we haven't received a DAB update in X minutes.
    'Args:
    '   None
    'Serial: 43.1
    Private Sub mUpdateTimeoutTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs)

        ' Stopping first makes the timer fire once per restart. Only the next SET_DLS, or a new
        ' start, arms it again. The handler runs on a thread-pool thread.
        mUpdateTimeoutTimer.Stop()

        If IsRunning = True Then
            EnterMethod(DebugMode.Normal)

            Try
                ' Whether to send mail is read from the "DAB.SendLateEmail" setting for LogId,
                ' with False as the default.
                Dim dbLogger As New SQLDatabase(ConnectionStr)
                Dim LogSettings = dbLogger.GetLogSettings(LogId)
                Dim bSendMail = CBool(dbLogger.GetDictionarySetting(LogSettings, "DAB.SendLateEmail", False))

                If bSendMail = True Then
                    Dim sBody As String = ""

                    ' The body is HTML, with non-breaking spaces and line breaks as markup.
                    sBody &= $"Listening on TCP port:&nbsp;&nbsp;{CStr(Me.mListenPort)}<br/>"
                    sBody &= $"Service name:&nbsp;&nbsp;{Me.mServiceName}<br/>"

                    'Print a time string in the format "[DD]d [HH]h [MM]m [SS]s".
                    'Only output up to days in the format "Days Hours Minutes Seconds".
                    Dim sTime As String = ""
                    ' The time is taken from UpdateTimeout, not from the timer's interval. For
                    ' example, 20 minutes prints "0h 20m 0s", and 26 hours prints "1d 2h 0m 0s".
                    If UpdateTimeout.Days > 0 Then
                        sTime = $"{UpdateTimeout.Days}d "
                    End If

                    sTime &= $"{UpdateTimeout.Hours}h {UpdateTimeout.Minutes}m {UpdateTimeout.Seconds}s"

                    sBody &= $"Elapsed time since last update:&nbsp;&nbsp;{sTime}<br/><br/>"

                    Dim emailSender As New Email(ConnectionStr)
                    With emailSender
                        .Subject = $"DAB Update Not Received ({LogName})"
                        .EnabledSettingName = "Application.EnableEmail.LateDAB"
                        .EmailBody = sBody
                        .EmailType = Email.EmailTypeEnum.LateDABUpdate
                        .SendToAdminList = True
                        .LogId = LogId
                        .LogName = LogName
                        .SendEmail()
                    End With

                End If

            Catch ex As Exception
                ' Errors from the database or email are logged and not rethrown, because an
                ' exception on the timer's thread would have no caller to catch it.
                Append("Error in DAB update timeout: " & ex.Message)

            End Try

            ExitMethod(DebugMode.Normal)

        End If

    End Sub


#Region "IDisposable Support"

    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' If StopServer has already let the accept loop finish, the wait returns at once; otherwise it
    ''' blocks for up to five seconds before the event is disposed. Dispose does not stop the
    ''' listener or clear IsRunning.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If mFinishedEvent IsNot Nothing Then
                    mFinishedEvent.WaitOne(5000)
                    mFinishedEvent.Dispose()
                End If

                If mUpdateTimeoutTimer IsNot Nothing Then
                    mUpdateTimeoutTimer.Dispose()
                End If

            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    ''' <summary>
    ''' One argument type serves all four events, each carrying a single text.
    ''' </summary>
    Public Class DabTextEventArgs
        Inherits EventArgs
        Public Property Text As String = ""


        Public Sub New(sText As String)
            Me.Text = sText
        End Sub

    End Class

End Class
