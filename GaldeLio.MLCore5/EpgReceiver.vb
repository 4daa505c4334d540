' Runs a TCP server that receives EPG data as XML, turns each complete document into a list of
' programmes and raises DataReceived with them. Start binds the listener and starts a background
' thread that accepts one client at a time and reads it in OnClientConnection. That method gathers
' decoded text until a closing epg tag arrives, then hands it to ParseIncoming and the shared
' parser GetEpgProgrammesFromXml. A timer, restarted by each parse that yields programmes, fires
' when no such data has come within UpdateTimeout, and its handler may email administrators. Stop
' clears the active flag, stops the listener so the blocking accept fails, and waits briefly on a
' reset event that the listen thread sets on exit.
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports GaldeLio.Common5

Public Class EpgReceiver
    Implements IDisposable

    ''' <summary>
    ''' Created signaled; Start resets it and the listen thread sets it when its loop ends, so Stop
    ''' can wait for that thread to finish.
    ''' </summary>
    Private mStopEvent As ManualResetEvent
    ''' <summary>
    ''' Restarted by each parse that yields programmes and stopped in its own Elapsed handler, so it
    ''' fires once per silent period rather than repeatedly.
    ''' </summary>
    Private mUpdateTimeoutTimer As Timers.Timer

    Public Const DefaultPort As UShort = 10001
    ''' <summary>
    ''' Bytes taken per socket read; the char buffer in OnClientConnection is sized from it with
    ''' GetMaxCharCount, so one decoded read always fits.
    ''' </summary>
    Public Const BufferSize As Integer = 2048
    ''' <summary>
    ''' Compared with the accumulated string's length in characters, not bytes.
    ''' </summary>
    Private Const MaxBufferSize As Integer = 50000
    ' Clients are served one at a time, so a silent connection is ended after this long.
    Private Const ClientIdleTimeout As Integer = 30000

    Private Const XmlRootNode As String = "<epg>"

    Public Event DataReceived(sender As Object, e As EPGReceiverEventArgs)
    Public Event LateUpdate(sender As Object, e As EventArgs)
    Public Event Started(sender As Object, e As EventArgs)
    Public Event Stopped(sender As Object, e As EventArgs)

    Public Enum DataFormatEnum
        None
        Xml
        Text
    End Enum
    Public Property ConnectionStr As String = ""
    Public Property LogId As Integer
    Public Property LogName As String = ""

    Private mPort As UShort = 44099
    Private mUpdateTimeout As TimeSpan = TimeSpan.FromMinutes(20)
    
    ''' <summary>
    ''' A zero or negative value stops the timer and keeps ListenThread and ParseIncoming from
    ''' starting it again; a positive value becomes the interval at once, without the bounds Start
    ''' passes to ToRange.
    ''' </summary>
    Public Property UpdateTimeout As TimeSpan
        Get
            Return mUpdateTimeout
        End Get
        Set(value As TimeSpan)
            mUpdateTimeout = value
            If mUpdateTimeout > TimeSpan.Zero Then
                mUpdateTimeoutTimer.Interval = value.TotalMilliseconds
            Else
                mUpdateTimeoutTimer.Stop()
            End If
        End Set
    End Property

    Public Property Port As UShort
        Get
            Return mPort
        End Get
        Set(value As UShort)
            EnterMethod()

            mPort = value

            ' Restarts only when a listener exists, so the new port is bound immediately; failures
            ' in either step are logged and not thrown to the caller.
            If IsConnected Then
                Try
                    [Stop]()
                Catch ex As Exception
                    AppendException(DebugMode.Normal, ex)
                End Try

                Try
                    Start()
                Catch ex As Exception
                    AppendException(DebugMode.Normal, ex)
                End Try
            End If

            ExitMethod()
        End Set
    End Property

#Region "Server"
    Private mServer As TcpListener
    Private mbActive As Boolean
    Private mListenThread As Thread

    Public Sub Start()
        ' The flag is set before anything else so a second call returns at once; the Catch clears
        ' it so a failed start can be retried.
        If mbActive Then Exit Sub
        mbActive = True

        EnterMethod()

        Try
            mStopEvent.Reset()

            ' Start TCP server on specified port
            mServer = New TcpListener(Net.IPAddress.Any, mPort)
            ' An earlier listen thread still running is aborted so a new thread does not share the
            ' server field with it.
            If Not mListenThread Is Nothing AndAlso mListenThread.IsAlive Then
                mListenThread.Abort()
            End If

            ' ToRange is given 60000 and 30 * 60000 ms, one and thirty minutes, as bounds; the
            ' default 20 minutes gives 1,200,000 ms.
            mUpdateTimeoutTimer.Interval = ToRange(mUpdateTimeout.TotalMilliseconds, 60000, 30 * 60000)
            ' Added on every Start and removed in Stop and on failure, so a restart does not
            ' attach the handler twice.
            AddHandler mUpdateTimeoutTimer.Elapsed, AddressOf mUpdateTimeoutTimer_Elapsed

            mListenThread = New Thread(AddressOf ListenThread)
            mListenThread.IsBackground = True
            mListenThread.Name = "NowPlaying listen thread"

            mServer.Start()

            mListenThread.Start()

            RaiseEvent Started(Me, EventArgs.Empty)

        Catch ex As Exception
            ' The exception is logged and rethrown after the state is put back, so the caller sees
            ' the failure and IsConnected reads False.
            RemoveHandler mUpdateTimeoutTimer.Elapsed, AddressOf mUpdateTimeoutTimer_Elapsed
            mServer = Nothing
            mbActive = False
            AppendException(DebugMode.Normal, ex)
            Throw
        Finally
            ExitMethod()
        End Try

    End Sub

    Public Sub [Stop]()
        If Not mbActive Then Exit Sub

        ' Cleared first so both loops end and the accept failure caused by stopping the listener
        ' is not logged.
        mbActive = False

        RemoveHandler mUpdateTimeoutTimer.Elapsed, AddressOf mUpdateTimeoutTimer_Elapsed
        mUpdateTimeoutTimer.Stop()

        Try
            ' Stopping the listener makes the blocking AcceptTcpClient throw, which is what lets
            ' the listen thread leave its loop.
            mServer?.Stop()
            mServer = Nothing

            ' Returns after at most 2000 ms even if the listen thread has not set the event;
            ' Stopped is raised either way.
            mStopEvent.WaitOne(2000)

            RaiseEvent Stopped(Me, EventArgs.Empty)

        Catch ex As Exception
            AppendException(DebugMode.Normal, ex)
            Throw
        Finally
            mServer = Nothing
        End Try

    End Sub

    Private Sub ListenThread()

        Try
            ' The timer starts with listening, so the first late warning counts from server start.
            If mUpdateTimeout > TimeSpan.Zero Then
                mUpdateTimeoutTimer.Start()
            End If

            While mbActive
                Try

                    ' Wait for and accept incoming connections...
                    Dim Client As TcpClient = mServer.AcceptTcpClient()

                    ' Handled on this thread, so the next client is accepted only after this one
                    ' disconnects, goes idle or the server stops.
                    OnClientConnection(Client)

                Catch ex As Exception
                    ' After Stop the accept fails by design; only failures while still active are
                    ' logged.
                    If mbActive Then
                        AppendException(DebugMode.Normal, ex)
                    End If
                End Try

                ' ...and continue listening
                If mbActive Then
                    Thread.Sleep(50)
                End If
            End While
        Catch ex As ThreadAbortException
            AppendException(DebugMode.Normal, ex)
        End Try

        ' Lets Stop's wait return.
        mStopEvent.Set()

    End Sub

    Private Sub OnClientConnection(ByVal param As Object)
        EnterMethod(DebugMode.Normal)

        ' The parameter is typed Object; anything that is not a TcpClient ends the call without
        ' reading.
        Dim tcp As TcpClient = TryCast(param, TcpClient)
        If tcp Is Nothing Then
            ExitMethod(DebugMode.Normal, "no client")
            Exit Sub
        End If

        Try

            ' Both Using blocks dispose the stream and client however the loop ends, including
            ' when parsing throws.
            Using tcp
                Using nws As NetworkStream = tcp.GetStream
                    If nws Is Nothing Then
                        Throw New Exception("Could not get network stream")
                    End If

                    Dim Bytes(BufferSize - 1) As Byte
                    ' The decoder keeps state between calls, so a multi-byte character split
                    ' across two reads is still decoded whole with the system default encoding.
                    Dim TextDecoder As Decoder = Encoding.Default.GetDecoder()
                    Dim Chars(Encoding.Default.GetMaxCharCount(BufferSize) - 1) As Char
                    Dim str As String = ""
                    Dim LastDataTime As Date = Now
                    While mbActive
                        ' Poll takes microseconds, so 50000 is a 50 ms wait. The wait repeats while
                        ' the server is active, so a sender may pause between chunks, for up to
                        ' ClientIdleTimeout ms at a time before the connection is ended.
                        If Not tcp.Connected Then
                            Exit While
                        End If
                        ' Poll also returns True when the peer has closed; Read then gives 0 and
                        ' the loop ends. With the 30000 ms limit, about 600 empty polls pass
                        ' before an idle connection is dropped.
                        If Not tcp.Client.Poll(50000, SelectMode.SelectRead) Then
                            If (Now - LastDataTime).TotalMilliseconds > ClientIdleTimeout Then
                                Exit While
                            End If
                            Continue While
                        End If
                        LastDataTime = Now

                        Array.Clear(Bytes, 0, Bytes.Length)
                        Dim Index As Integer = nws.Read(Bytes, 0, Bytes.Length)
                        If Index <= 0 Then
                            Exit While
                        End If

                        Dim CharCount As Integer = TextDecoder.GetChars(Bytes, 0, Index, Chars, 0)
                        ' Null characters are removed before appending so they never reach the XML
                        ' parser.
                        str &= New String(Chars, 0, CharCount).Replace(vbNullChar, "")
                        ' A match at position 0 does not count; once the tag appears, the whole
                        ' accumulated string is parsed and then cleared.
                        If str.LastIndexOf("</epg>") > 0 Then
                            ' Ready for parsing
                            ParseIncoming(str)
                            str = ""
                        Else
                            ' Still waiting for last bit of string
                            If str.Length > MaxBufferSize Then
                                ' For example, 50001 characters without a closing tag are
                                ' discarded and gathering starts over with the next read.
                                str = ""
                            End If
                        End If

                        If mbActive Then
                            Thread.Sleep(50)
                        End If
                    End While
                End Using
            End Using

        Catch ex As Exception
            AppendException2(ex)
        Finally
            ExitMethod(DebugMode.Normal)
        End Try

    End Sub

    Private Sub ParseIncoming(ByVal str As String)

        EnterMethod(str)

        Dim objProgrammes As List(Of EpgReceiver.EPGProgramme) = GetEpgProgrammesFromXml(str)

        ' Only a non-empty result restarts the timer and raises DataReceived, so a document whose
        ' items all fail validation counts as no update.
        If Not objProgrammes Is Nothing AndAlso objProgrammes.Count <> 0 Then
            ' Reset timeout timer
            mUpdateTimeoutTimer.Stop()
            If mUpdateTimeout > TimeSpan.Zero Then
                mUpdateTimeoutTimer.Start()
            End If

            RaiseEvent DataReceived(Me, New EPGReceiverEventArgs(objProgrammes))
        End If

        ExitMethod()

    End Sub

    Public Shared Function GetEpgProgrammesFromXml(ByVal xml As String) As List(Of EpgReceiver.EPGProgramme)
        EnterMethod(DebugMode.Normal)

        ' Lazy creates the list on first use of Value; the Return reads Value, so callers get an
        ' empty list rather than Nothing when no item is accepted.
        Dim objResult As New Lazy(Of List(Of EpgReceiver.EPGProgramme))
        ' A parse failure here is outside the per-item Try and goes to the caller.
        Dim objDoc As XDocument = XDocument.Parse(xml)
        If objDoc IsNot Nothing Then
            ' Element on the document returns the root only when it is named epg; any other root
            ' yields an empty list.
            Dim objRoot As XElement = objDoc.Element("epg")
            If objRoot IsNot Nothing Then
                Dim elements As IEnumerable(Of XElement) = objRoot.Elements("item")

                ' Create EPG objects from parsed data
                For Each xmlItem As XElement In elements
                    Dim objProgramme As New EPGProgramme()

                    Try
                        Dim objElement As XElement = xmlItem.Element("ref")
                        If objElement IsNot Nothing Then
                            objProgramme.Reference = objElement.Value
                        End If

                        objElement = xmlItem.Element("startTime")
                        If objElement IsNot Nothing Then
                            ' Times are read as UTC; a badly formed value throws, is caught below,
                            ' and skips only this item.
                            objProgramme.StartTime = XmlConvert.ToDateTime(objElement.Value, XmlDateTimeSerializationMode.Utc)
                        End If

                        objElement = xmlItem.Element("endTime")
                        If objElement IsNot Nothing Then
                            objProgramme.EndTime = XmlConvert.ToDateTime(objElement.Value, XmlDateTimeSerializationMode.Utc)
                        End If

                        objElement = xmlItem.Element("programmeTitle")
                        If objElement IsNot Nothing Then
                            objProgramme.ProgrammeTitle = objElement.Value
                        End If

                        objElement = xmlItem.Element("programmeSubtitle")
                        If objElement IsNot Nothing Then
                            objProgramme.ProgrammeSubtitle = objElement.Value
                        End If

                        objElement = xmlItem.Element("programmeDescription")
                        If objElement IsNot Nothing Then
                            objProgramme.ProgrammeDescription = objElement.Value
                        End If

                        If Not IsDate(objProgramme.StartTime) Then
                            Append(String.Format("{0} : StartTime is invalid", objProgramme.Reference))
                            Continue For
                        End If

                        If Not IsDate(objProgramme.EndTime) Then
                            Append(String.Format("{0} : EndTime is invalid", objProgramme.Reference))
                            Continue For
                        End If

                        ' A missing time element leaves the Date default, so an item with neither
                        ' time is rejected here, as is one with start and end both 10:00.
                        If objProgramme.EndTime <= objProgramme.StartTime Then
                            Append(String.Format("{0} : EndTime is before or same as StartTime", objProgramme.Reference))
                            Continue For
                        End If

                        ' Veto empty names
                        If String.IsNullOrWhiteSpace(objProgramme.ProgrammeTitle) _
                        AndAlso String.IsNullOrWhiteSpace(objProgramme.ProgrammeSubtitle) _
                        AndAlso String.IsNullOrWhiteSpace(objProgramme.ProgrammeDescription) Then

                            Append(String.Format("{0} : Programme has no long name, short name or description", objProgramme.Reference))
                            Continue For
                        End If

                        ' Reached only when end is after start and at least one of title, subtitle
                        ' or description has non-blank text.
                        objResult.Value.Add(objProgramme)

                    Catch ex As Exception
                        ' Reference may still be empty if the failure came before it was read or
                        ' the item has no ref element.
                        Dim str As String = "Error parsing EPG element " & objProgramme.Reference & " : " & ex.Message
                        Append(str)
                    End Try
                Next ' For Each xmlItem As XElement In elements
            End If
        End If

        ExitMethod(DebugMode.Normal)
        Return objResult.Value
    End Function

#End Region

    Private Sub mUpdateTimeoutTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs)
        ' Stopped here so it fires once; only the next non-empty parse in ParseIncoming starts it
        ' again.
        mUpdateTimeoutTimer.Stop()

        ' Elapsed runs on a pool thread and may still arrive after Stop; an inactive receiver
        ' sends nothing.
        If Not mbActive Then
            Exit Sub
        End If

        EnterMethod(DebugMode.Normal)

        Dim str As String
        Try
            Dim sqldb As New SQLDatabase(ConnectionStr)
            Dim dict As Dictionary(Of String, String) = sqldb.GetLogSettings(LogId)

            ' Sends only when the log's settings turn EPG.SendLateEmail on, with False passed as
            ' the default.
            If sqldb.GetDictionarySetting(dict, "EPG.SendLateEmail", False) Then
                Dim sbBody As String = ""
                sbBody &= "Listening on TCP port:&nbsp;&nbsp;" & mPort & "<br/>"

                Dim sTimeSinceLast As String = ""
                ' The reported time is the configured UpdateTimeout, not a measured gap: the
                ' default 20 minutes reads 0h 20m 0s, and days appear only from one day up.
                If UpdateTimeout.Days > 0 Then
                    sTimeSinceLast = String.Format("{0}d ", UpdateTimeout.Days)
                End If
                sTimeSinceLast &= String.Format("{0}h {1}m {2}s", UpdateTimeout.Hours, UpdateTimeout.Minutes, UpdateTimeout.Seconds)
                sbBody &= "Elapsed time since last update:&nbsp;&nbsp;" & sTimeSinceLast & "<br/><br/>"

                Dim Email As New Email(ConnectionStr)
                Email.Subject = "EPG Update Not Received (" & LogName & ")"
                Email.EnabledSettingName = "Application.EnableEmail.LateEPG"
                Email.EmailBody = sbBody
                Email.EmailType = Email.EmailTypeEnum.LateEpgUpdate
                Email.SendToAdminList = True
                Email.LogId = LogId
                Email.LogName = LogName

                Email.SendEmail()
            End If

        Catch ex As Exception
            str = "Error in EPG update timeout: " & ex.Message
            Append(str)
        End Try

        ExitMethod(DebugMode.Normal)
    End Sub

    ''' <summary>
    ''' True from a successful Start until Stop, since only those set and clear mServer; it says
    ''' nothing about whether a client is connected.
    ''' </summary>
    Public ReadOnly Property IsConnected As Boolean
        Get
            If mServer Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public Sub New()
        mStopEvent = New ManualResetEvent(True)
        mUpdateTimeoutTimer = New Timers.Timer
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' The server is stopped before the event and timer it uses are disposed.
                [Stop]()
                mStopEvent?.Dispose()
                mUpdateTimeoutTimer?.Dispose()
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

    Public Class EPGReceiverEventArgs
        Inherits EventArgs

        Public Property Programmes As List(Of EpgReceiver.EPGProgramme)

        ''' <summary>
        ''' ByRef stores the same list reference, so handlers get the list the parser built, not a
        ''' copy.
        ''' </summary>
        Public Sub New(ByRef objProgrammes As List(Of EpgReceiver.EPGProgramme))
            Programmes = objProgrammes
        End Sub
    End Class

    ''' <summary>
    ''' ParentId and LastModified are not filled by the parser in this class.
    ''' </summary>
    Public Class EPGProgramme
        Public Property Reference As String = ""
        Public Property ProgrammeTitle As String = ""
        Public Property ProgrammeSubtitle As String = ""
        Public Property ProgrammeDescription As String = ""
        Public Property StartTime As Date
        Public Property EndTime As Date
        Public Property ParentId As Long = 0
        Public Property LastModified As DateTime
    End Class


End Class
