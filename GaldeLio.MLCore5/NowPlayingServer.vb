' Listens on a TCP port, reads one chunk of up to BufferSize bytes from each incoming connection,
' and turns it into a now-playing notification. Start creates the listener and a background thread
' whose loop accepts clients and hands each one to the thread pool. OnClientConnection parses
' either an XML payload that begins with the nowPlaying root tag or a plain-text payload that ends
' in two newlines, and raises DataReceived. Stop stops the listener, which breaks the blocked
' accept, and then waits briefly for the listen thread to signal mStopEvent. The mbActive flag is
' shared between the caller's thread and the listen thread and guards Start, Stop and the accept
' loop.
Imports System.Net
Imports System.Net.Sockets
Imports System.Xml
Imports System.Text
Imports System.Threading

Public Class NowPlayingServer
    Implements IDisposable

    ''' <summary>
    ''' The listener is built from mPort only inside Start, so a new Port value takes effect at the
    ''' next Start.
    ''' </summary>
    Public Const DefaultPort As UInt16 = 44099
    ''' <summary>
    ''' Each connection gets a single Read into a buffer of this size, so only the bytes from that
    ''' first read are parsed.
    ''' </summary>
    Public Const BufferSize As Integer = 2048

    ''' <summary>
    ''' Matched with a literal StartsWith, so data that begins with anything else, such as an XML
    ''' declaration or whitespace, falls through to the text check.
    ''' </summary>
    Private Const XmlRootNode As String = "<nowPlaying>"

    Public Event DataReceived(sender As Object, e As DataReceivedEventArgs)
    Public Event Started(sender As Object, e As EventArgs)
    Public Event Stopped(sender As Object, e As EventArgs)

    Private mPort As UInt16 = DefaultPort
    Private mServer As TcpListener
    Private mListenThread As Thread
    ''' <summary>
    ''' Created signaled so a wait before any run returns at once. Start resets it, the listen
    ''' thread sets it on exit, and Stop waits on it.
    ''' </summary>
    Private mStopEvent As New ManualResetEvent(True)
    Private mbActive As Boolean

    Public Enum DataFormatEnum
        None
        Xml
        Text
    End Enum

    Public Class DataReceivedEventArgs
        Inherits EventArgs
        Public Description As String
        Public StartTimeUTC As DateTime
        Public EndTimeUTC As DateTime
        Public Sender As IPAddress
        Public Format As DataFormatEnum
        Public Sub New(ByRef sDescription As String, ByRef senderIp As IPAddress, ByRef dtStart As DateTime, ByRef dtEnd As DateTime, format As DataFormatEnum)
            Description = sDescription
            Sender = senderIp
            StartTimeUTC = dtStart
            EndTimeUTC = dtEnd
            Me.Format = format
        End Sub
    End Class

    Public Property Port As UInt16
        Get
            Return mPort
        End Get
        Set(ByVal Value As UInt16)
            ___BRDebug.EnterMethod()
            mPort = Value
            ___BRDebug.ExitMethod()
        End Set
    End Property


    Public Sub Start()
        ' mbActive is set before the Try so a second Start returns early. The Catch clears it
        ' again so a failed Start can be retried.
        If mbActive Then
            Exit Sub
        End If
        mbActive = True

        ___BRDebug.EnterMethod()
        Try
            ' Reset before the new thread starts, so Stop waits for this run's exit signal and not
            ' one left over from an earlier run.
            mStopEvent.Reset()
            mServer = New TcpListener(IPAddress.Any, mPort)

            If mListenThread IsNot Nothing AndAlso mListenThread.IsAlive() Then
                mListenThread.Abort()
            End If

            mListenThread = New Thread(AddressOf ListenThread)
            mListenThread.IsBackground = True
            mListenThread.Name = "NowPlaying listen thread"
            ' The listener is started before the thread so that the first AcceptTcpClient does not
            ' hit a listener that is not yet listening.
            mServer.Start()
            mListenThread.Start()
            ' Started is raised on the caller's thread. DataReceived is raised on a thread pool
            ' thread, so Windows Forms handlers must marshal to the UI thread.
            RaiseEvent Started(Me, EventArgs.Empty)
        Catch ex As Exception
            ___BRDebug.AppendException(DebugMode.Normal, ex)
            mbActive = False
            If mServer IsNot Nothing Then mServer.Stop()
            mServer = Nothing
            Throw
        Finally
            ___BRDebug.ExitMethod()
        End Try
    End Sub

    Public Sub [Stop]()
        If Not mbActive Then
            Exit Sub
        End If
        ' Cleared before the listener stops, so the loop sees it as false once the blocked accept
        ' throws.
        mbActive = False


        Try
            ' Stopping the listener makes a pending AcceptTcpClient throw, and the listen loop
            ' swallows that error.
            If mServer IsNot Nothing Then mServer.Stop()
            ' Waits at most 2000 ms, then carries on and raises Stopped even if the thread has not
            ' signaled.
            mStopEvent.WaitOne(2000)
            mServer = Nothing
            RaiseEvent Stopped(Me, EventArgs.Empty)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Sub ListenThread()
        Try
            While mbActive
                Try
                    ' Each connection is handled on a thread pool thread. Accept errors,
                    ' including those caused by Stop, are swallowed.
                    Dim client = mServer.AcceptTcpClient()
                    ThreadPool.QueueUserWorkItem(Sub(state) OnClientConnection(DirectCast(state, TcpClient)), client)
                Catch ex As InvalidOperationException
                Catch ex As SocketException
                End Try
                If mbActive Then
                    Thread.Sleep(50)
                End If
            End While
        Catch ex As ThreadAbortException

        End Try

        ' Reached after a normal loop exit or after the abort is caught, so Stop's wait is
        ' released either way.
        mStopEvent.Set()
    End Sub

    Private Sub OnClientConnection(ByRef client As TcpClient)
        ___BRDebug.EnterMethod()
        If client Is Nothing Then
            ___BRDebug.ExitMethod("Client is nothing")
            Exit Sub
        End If
        Dim buffer(BufferSize - 1) As Byte
        Dim len As Integer
        Dim senderIp As IPAddress = Nothing
        Try
            Using client
                ' RemoteEndPoint may not be an IPEndPoint, and then the event carries a Nothing
                ' sender address.
                Dim remote As IPEndPoint = TryCast(client.Client.RemoteEndPoint, IPEndPoint)
                If remote IsNot Nothing Then
                    senderIp = remote.Address
                End If
                Using netStream As NetworkStream = client.GetStream()
                    ' Returns 0 when the peer closes without sending anything.
                    len = netStream.Read(buffer, 0, buffer.Length)
                    ' Decodes only the len bytes received, so the zero padding is dropped. An
                    ' empty read gives "", which matches neither format and is ignored.
                    Dim data As String = Encoding.Default.GetString(buffer, 0, len)
                    ___BRDebug.Append("Nowplaying server: received data: " & data)

                    If data.StartsWith(XmlRootNode) Then
                        Dim startTime As String = ""
                        Dim endTime As String = ""
                        Dim description As String = ""
                        Try
                            Dim nowPlaying = XElement.Parse(data)
                            If nowPlaying IsNot Nothing AndAlso nowPlaying.Name = "nowPlaying" Then
                                For Each item As XElement In nowPlaying.Elements()
                                    ' Child elements other than these three are ignored. If a name
                                    ' repeats, the last one wins.
                                    Select Case item.Name
                                        Case "description"
                                            description = WebUtility.HtmlDecode(item.Value.Trim())
                                        Case "startTime"
                                            startTime = item.Value
                                        Case "endTime"
                                            endTime = item.Value
                                    End Select
                                Next
                                ' Exit Try leaves only the inner Try, so no event is raised and
                                ' the streams are still disposed.
                                If description.Trim().Length = 0 Then
                                    ___BRDebug.Append("Error in OnClientConnection : item has no Description")
                                    Exit Try
                                End If
                                Dim dtStart As DateTime
                                ' TryParse only checks the text. The values actually used come
                                ' from XmlConvert below, and if XmlConvert rejects a string that
                                ' TryParse accepted, the exception is logged by the inner Catch.
                                If Not DateTime.TryParse(startTime, dtStart) Then
                                    ___BRDebug.Append(String.Format("Failed to parse start time of {0}", startTime))
                                    Exit Try
                                End If
                                Dim dtEnd As DateTime
                                If Not DateTime.TryParse(endTime, dtEnd) Then
                                    ___BRDebug.Append(String.Format("Failed to parse end time of {0}", endTime))
                                    Exit Try
                                End If
                                ' Local mode converts the XML time to local time, and
                                ' ToUniversalTime then shifts it to UTC. For example, a value with
                                ' a +02:00 offset ends up two hours earlier in UTC.
                                dtStart = XmlConvert.ToDateTime(startTime, XmlDateTimeSerializationMode.Local)
                                dtStart = dtStart.ToUniversalTime()
                                dtEnd = XmlConvert.ToDateTime(endTime, XmlDateTimeSerializationMode.Local)
                                dtEnd = dtEnd.ToUniversalTime()

                                ___BRDebug.Append(String.Format("Now Playing: {0}, Start time UTC {1}, End Time UTC {2}", description, dtStart, dtEnd))
                                RaiseEvent DataReceived(Me, New DataReceivedEventArgs(description, senderIp, dtStart, dtEnd, DataFormatEnum.Xml))
                            End If
                        Catch ex As Exception
                            ___BRDebug.Append(String.Format("Exception in OnClientConnection : {0}", ex.Message))
                        End Try
                    ElseIf data.EndsWith(Environment.NewLine & Environment.NewLine) Then
                        ' Decoding happens before the trailing newlines are cut. For example,
                        ' "Song" followed by two CRLF pairs is 8 characters, and removing 2 × 2 of
                        ' them leaves "Song".
                        Dim description As String = WebUtility.HtmlDecode(data)
                        description = description.Substring(0, description.Length - Environment.NewLine.Length * 2)
                        ' Text messages carry no times, so the start and end times are each read
                        ' from the clock at this point.
                        RaiseEvent DataReceived(Me, New DataReceivedEventArgs(description, senderIp, Now.ToUniversalTime(), Now.ToUniversalTime(), DataFormatEnum.Text))
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' Socket or stream failures for this client are logged here and no event is raised.
            ___BRDebug.AppendException2(ex)
        End Try
        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Returns False only when the server is inactive and has no listener. That is the state after
    ''' construction, after Stop, or after a failed Start.
    ''' </summary>
    Public ReadOnly Property IsConnected As Boolean
        Get
            If Not mbActive AndAlso mServer Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The cleanup runs only once. Later calls just set the flag again.
        If Not disposedValue Then
            If disposing Then
                ' Stop runs before the wait handle is disposed because Stop still waits on
                ' mStopEvent.
                [Stop]()
                mStopEvent.Dispose()
            End If
        End If
        disposedValue = True
    End Sub

    Public Sub New()
    End Sub

    ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
