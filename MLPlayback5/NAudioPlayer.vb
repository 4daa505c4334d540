' Plays back a logged recording through a shared-mode WASAPI device. It joins the log's segment
' files, as listed in the Segment table, into one continuous stream. Start opens the device if
' needed, then PreCue and CueNext find the segment covering the requested UTC time and open its
' file through OpusAudioReader or NctAudioReader. A background thread (ReadBufferThread and
' ReadBuffer) reads fixed-size blocks of 16-bit samples into mBuffers and cues the next segment
' when a file runs out. A 50 ms Windows Forms timer moves at most one block per tick into the
' device, publishes peak levels and turns the device position into wall-clock time by matching it
' against each cued item's engine tick range; Stop clears every queue so the next Start begins a
' fresh timeline at zero.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Runtime.InteropServices
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Logging
Imports GaldeLio.MLCore5
Imports GaldeLio.ViewModel
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports Prism.Mvvm
Imports System.Threading


Public Class NAudioPlayer
    Inherits ViewModelBase
    Implements IPlaybackEngine

    ''' <summary>
    ''' Used two ways: as the seconds of audio the BufferedWaveProvider may hold, and as the most
    ''' blocks ReadBufferThread lets wait in mBuffers before it sleeps. Each block is
    ''' PlaybackFrequency Int16 values, which OnAudioTimer hands to the device as Length / 2 stereo
    ''' frames. At 48000 a block is 24000 frames, or half a second, so eight blocks hold about four
    ''' seconds.
    ''' </summary>
    Public Const BUFFERING_DURATION = 8


    ' Events fired by the class
    Public Event TimeUpdate As IPlaybackEngine.TimeUpdateEventHandler Implements IPlaybackEngine.TimeUpdate

    Delegate Sub LevelsChangedEventHandler(ByVal sender As Object, ByVal e As IPlaybackEngine.LevelsChangedEventArgs)

    ''' <summary>
    ''' Raised from OnAudioTimer only when either peak read from the device meter differs from the
    ''' value last stored in PeakLeft or PeakRight.
    ''' </summary>
    Public Event LevelsChanged As LevelsChangedEventHandler

    Public Event PlaybackStarted As IPlaybackEngine.PlaybackStartedEventHandler Implements IPlaybackEngine.PlaybackStarted
    Public Event PlaybackStopped As IPlaybackEngine.PlaybackStoppedEventHandler Implements IPlaybackEngine.PlaybackStopped

    ''' <summary>
    ''' Read once from application settings in the constructor. It sets the sample rate of both wave
    ''' formats and the size of each read block, and it is used when converting the device position
    ''' to ticks.
    ''' </summary>
    Public Property PlaybackFrequency As Integer Implements IPlaybackEngine.PlaybackFrequency

    ''' <summary>
    ''' Cued segments in play order. CueNext adds to it on the calling thread, which during playback
    ''' is the reading thread, while OnAudioTimer searches it on the timer's thread. Stop replaces
    ''' it with an empty queue, and an empty queue makes the next CueNext look up its segment by ID
    ''' instead of by start time.
    ''' </summary>
    Public Property Items As ConcurrentQueue(Of EngineItem) Implements IPlaybackEngine.Items
    Public Property RootDirectory As String Implements IPlaybackEngine.RootDirectory
    Public Property StartTimeUtc As Date Implements IPlaybackEngine.StartTimeUtc
    Public Property SynchronisationContext As Threading.SynchronizationContext Implements IPlaybackEngine.SynchronisationContext
    Public Property UsePreviewAudioPlayback As Boolean Implements IPlaybackEngine.UsePreviewAudioPlayback
    Public Property View As UIViewModel Implements IPlaybackEngine.View


    ''' <summary>
    ''' End of the last cued item on the engine timeline, in ticks. Each new item starts here and
    ''' advances it by its audio length, so items sit back to back from zero whatever the gaps
    ''' between their UTC times; Stop resets it to zero.
    ''' </summary>
    Private mRollingEngineTime As Long
    ''' <summary>
    ''' Milliseconds trimmed from the start of .mp3 files; stays 0 when the registry key is absent,
    ''' which turns the trimming off.
    ''' </summary>
    Private mCropMp3LeadingMs As Integer
    ''' <summary>
    ''' Cursor for CueNext: the ID and UTC start of the last segment found, so the next lookup asks
    ''' for the first segment starting after it.
    ''' </summary>
    Private mLastCuedId As Integer
    Private mLastCuedStartTime As Date

    'From IPlaybackEngine
    Private mStartTimeUtc As DateTime

    Private mCurrentLocalTime As DateTime
    ''' <summary>
    ''' UTC start of the item that the last timer tick matched.
    ''' </summary>
    Private mCurrentSegmentTimeUtc As DateTime


    Private mConnStr As String


    Private mIsMuted As Boolean


    'Controls Audio Streaming and required Audio piece
    Private mReader As ILoggingAudioReader

    Private mLogId As Integer

    ''' <summary>
    ''' Set by GetLogType from the Log table's StreamType column; Studio is the starting value and
    ''' the value used when the lookup throws.
    ''' </summary>
    Private mLogType As LoggingAudioFormat.StreamType = LoggingAudioFormat.StreamType.Studio
    Private mItemReference As Long

    ''' <summary>
    ''' Starts signalled, so Stop's wait returns at once if no reading thread has run.
    ''' ReadBufferThread resets it on entry and sets it on exit, which lets Stop wait for the thread
    ''' to finish before it clears the buffers.
    ''' </summary>
    Private mPlayEvent As ManualResetEvent = New ManualResetEvent(True)
    ''' <summary>
    ''' Loop flag for ReadBufferThread: Start sets it before launching the thread, and Stop clears
    ''' it to end the loop.
    ''' </summary>
    Private mbActive As Boolean


    ''' <summary>
    ''' Its Tick runs on the message-loop thread every 50 ms to feed the device and update time and
    ''' levels.
    ''' </summary>
    Private WithEvents _timer As System.Windows.Forms.Timer

    'NAudio vars
    Dim _audioClient As AudioClient
    Dim _audioRenderClient As AudioRenderClient
    Dim _audioStreamVolume As AudioStreamVolume
    Dim _meter As AudioMeterInformation
    ''' <summary>
    ''' Units per second of the device position read in OnAudioTimer; Close sets it back to 0.
    ''' </summary>
    Private _audioClockFrequency As UInt64

    ''' <summary>
    ''' Both readers are created once and reused; OpenNextFile points mReader at one of them
    ''' according to the file extension.
    ''' </summary>
    Private mOpusReader As OpusAudioReader
    Private mNctReader As NctAudioReader

    Dim _naudioProvider As BufferedWaveProvider


    ''' <summary>
    ''' Builds the readers, the buffered provider and the timer, and reads the mp3 trim from the
    ''' registry; no device is touched until Open.
    ''' </summary>
    Sub New()
        Items = New ConcurrentQueue(Of EngineItem)

        mOpusReader = New OpusAudioReader
        mNctReader = New NctAudioReader

        'Create NAudio objects to control our devices
        'Only do this one as we will use the one shared in a settings class
        PlaybackFrequency = My.Application.PlaybackFrequency


        _naudioProvider = New BufferedWaveProvider(New WaveFormat(PlaybackFrequency, 2)) With {.BufferDuration = TimeSpan.FromSeconds(BUFFERING_DURATION)}

        mAppVolume = 1.0
        _timer = New System.Windows.Forms.Timer
        _timer.Interval = 50

        'Read in CropMp3LeadingMs from settings

        Using settings = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\GaldeLio\Myriad Logging v5\Server", False)
            If settings IsNot Nothing Then
                ' Val turns the stored value, or the default 25 when the name is missing, into a
                ' number, and ToRange is given the bounds 0 and 5000.
                mCropMp3LeadingMs = ToRange(Val(settings.GetValue("CropMp3LeadingMs", 25)), 0, 5000)
                Append("File is mp3 and Registry CropMp3LeadingMs is " & mCropMp3LeadingMs)
            End If
        End Using

    End Sub


    ''' <summary>
    ''' Looks up the stream type of the current LogId. It connects through mConnStr, so
    ''' ConnectionStr must be set before LogId; otherwise the open fails and the type falls back to
    ''' Studio. When no row matches, the previous type is kept.
    ''' </summary>
    Private Sub GetLogType()
        Try
            Using cnn = New SqlClient.SqlConnection(mConnStr)
                cnn.Open()

                Using cmd = New SqlClient.SqlCommand("SELECT [StreamType] FROM [Log] WHERE ID = @id", cnn)
                    cmd.Parameters.AddWithValue("@id", LogId)
                    Using reader = cmd.ExecuteReader()
                        'Get 1 row or none if not found
                        If reader.Read Then
                            mLogType = Val(reader("StreamType"))

                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            mLogType = LoggingAudioFormat.StreamType.Studio
        End Try
    End Sub

    Public Property ConnectionStr As String Implements IPlaybackEngine.ConnectionStr
        Get
            Return mConnStr
        End Get
        Set(value As String)
            mConnStr = value
        End Set
    End Property

    ''' <summary>
    ''' Backed by _PeakLeft, which OnAudioTimer updates from the device meter and Stop resets to 0;
    ''' PeakRight works the same way.
    ''' </summary>
    Public ReadOnly Property PeakLeft As Single Implements IPlaybackEngine.PeakLeft

    Public ReadOnly Property PeakRight As Single Implements IPlaybackEngine.PeakRight

    Public ReadOnly Property Rate As Single Implements IPlaybackEngine.Rate
        Get
            Return 1 'always running at normal speed
        End Get

    End Property

    ''' <summary>
    ''' The getter reads channel 0 of the device stream, so it reports 0 while muted. Before Open
    ''' there is no stream, the call fails and the catch returns 1.
    ''' </summary>
    Public Property Volume As Single Implements IPlaybackEngine.Volume
        Get
            Try
                Return _audioStreamVolume.GetChannelVolume(0)
            Catch ex As Exception
                'On MasterDisplay we are demons and don't want a volume
                Append("Failed to get Volume: " & ex.Message)
                Return 1
            End Try

        End Get
        Set(value As Single)
            Try
                ' The requested level is stored in mAppVolume before the device is touched. If the
                ' stream is not open yet and the device call fails, Open still applies the stored
                ' level later. While muted, only the stored value changes, and unmuting writes it
                ' to both channels.
                If Not value = mAppVolume Then
                    mAppVolume = value
                    If Not mIsMuted Then
                        _audioStreamVolume.SetChannelVolume(0, value)
                        _audioStreamVolume.SetChannelVolume(1, value)
                    End If
                End If
            Catch ex As Exception
                'On MasterDisplay we are demons and don't want a volume
                Append("Failed to set Volume: " & ex.Message)
            End Try

        End Set
    End Property

    Public Property IsMuted As Boolean Implements IPlaybackEngine.Mute
        Get
            Return mIsMuted
        End Get
        Set(value As Boolean)
            If Not Equals(value, mIsMuted) Then
                mIsMuted = value
            End If
            ' The device volume is rewritten on every assignment, even when the value is
            ' unchanged: muting forces both channels to 0, and unmuting restores mAppVolume.
            If mIsMuted Then
                'The more correct way to do mute is to use audioClient.AudioStreamVolume from naudio including the getter and setter however this is not supported in Windows 7.

                _audioStreamVolume.SetChannelVolume(0, 0.0)
                _audioStreamVolume.SetChannelVolume(1, 0.0)
            Else
                _audioStreamVolume.SetChannelVolume(0, mAppVolume)
                _audioStreamVolume.SetChannelVolume(1, mAppVolume)
            End If
        End Set
    End Property

    Private mAppVolume As Single = 1.0

    Private mState As IPlaybackEngine.EngineStateEnum = IPlaybackEngine.EngineStateEnum.Closed

    ''' <summary>
    ''' Events fire only on a real change: entering Playing raises PlaybackStarted, entering Stopped
    ''' raises PlaybackStopped, and entering Closed or any other state raises nothing.
    ''' </summary>
    Public Property State As IPlaybackEngine.EngineStateEnum Implements IPlaybackEngine.State
        Get
            Return mState
        End Get
        Set(value As IPlaybackEngine.EngineStateEnum)
            If mState <> value Then
                mState = value
                Select Case mState
                    Case IPlaybackEngine.EngineStateEnum.Playing
                        RaiseEvent PlaybackStarted(Me, EventArgs.Empty)

                    Case IPlaybackEngine.EngineStateEnum.Stopped
                        RaiseEvent PlaybackStopped(Me, EventArgs.Empty)

                End Select
            End If
        End Set
    End Property

    Public ReadOnly Property CurrentLocalTimeString As String Implements IPlaybackEngine.CurrentLocalTimeString
        Get
            Return mCurrentLocalTime.ToString("HH:mm:ss")
        End Get
    End Property

    Public Property CurrentLocalTime As Date Implements IPlaybackEngine.CurrentLocalTime
        Get
            Return mCurrentLocalTime
        End Get
        Set(value As Date)
            ' Both notifications are raised because CurrentLocalTimeString is derived from this
            ' value.
            If value <> mCurrentLocalTime Then
                mCurrentLocalTime = value
                OnPropertyChanged("CurrentLocalTime")
                OnPropertyChanged("CurrentLocalTimeString")
            End If
        End Set
    End Property

    'What log are we currently playing
    'We need to find initial file
    Public Property LogId As Integer Implements IPlaybackEngine.LogId

        Get
            Return mLogId
        End Get
        Set(ByVal value As Integer)
            ' The stream type is reloaded only when the ID actually changes.
            If value <> mLogId Then
                mLogId = value
                GetLogType()
            End If
        End Set
    End Property


    ''' <summary>
    ''' Finds the segment playing at the requested start, or the next one after a gap, and stores
    ''' its ID and start as the cue cursor. CueNext then opens that segment; because Items is empty,
    ''' it fetches that exact ID. Example: with segments 10:00–10:05 and 10:06–10:10 and a start of
    ''' 10:05:30, the first ends too early, so the second is chosen. No row gives EndOfLog and
    ''' CueNext is not called.
    ''' </summary>
    Private Function PreCue() As IPlaybackEngine.EngineReturnCodeEnum
        Const PROCEDURE_NAME As String = "PreCue"
        EnterMethod2(DebugMode.Normal, "", PROCEDURE_NAME)

        Dim lngReturnCode As IPlaybackEngine.EngineReturnCodeEnum = IPlaybackEngine.EngineReturnCodeEnum.OK
        Try
            Using cnn = New SqlClient.SqlConnection(ConnectionStr)
                cnn.Open()

                Using cmd = New SqlClient.SqlCommand("SELECT TOP 1 [ID],[StartTime] FROM [Segment] WHERE [LogId] = @logId AND [EndTime] >= CONVERT(datetime2, @startTime) ORDER BY [StartTime]", cnn)
                    cmd.Parameters.AddWithValue("@logId", LogId)
                    ' The start time is sent as fixed-format text and converted to datetime2 on
                    ' the server.
                    cmd.Parameters.AddWithValue("@startTime", ToFixedFormat(mStartTimeUtc, DateFormatEnum.dfYYYYMMDDHHMMSSFFF))
                    Using reader = cmd.ExecuteReader()
                        If reader.Read Then
                            mLastCuedId = reader("ID")
                            mLastCuedStartTime = reader("StartTime")
                            lngReturnCode = IPlaybackEngine.EngineReturnCodeEnum.OK
                        Else
                            lngReturnCode = IPlaybackEngine.EngineReturnCodeEnum.EndOfLog
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            AppendException(DebugMode.Normal, ex)
            lngReturnCode = IPlaybackEngine.EngineReturnCodeEnum.InternalException
        End Try

        If lngReturnCode = IPlaybackEngine.EngineReturnCodeEnum.OK Then
            lngReturnCode = CueNext()
        End If
        ExitMethod2(DebugMode.Normal, lngReturnCode.ToString(), PROCEDURE_NAME)

        Return lngReturnCode
    End Function

    'Look forward until we find the next cueable item
    Private Function CueNext() As IPlaybackEngine.EngineReturnCodeEnum
        Const PROCEDURE_NAME As String = "CueNext"
        EnterMethod2(DebugMode.Normal, "", PROCEDURE_NAME)
        Dim lngReturnCode As IPlaybackEngine.EngineReturnCodeEnum
        Dim cueItem = New EngineItem
        Dim filePath As String
        Dim fIsFirst As Boolean
        Dim fEndOfBuffer As Boolean

        ' An empty queue means this is the first item since Start, so the lookup is by ID and the
        ' start offset applies.
        fIsFirst = Items.Count = 0
        Dim cuedId As Integer = mLastCuedId

        lngReturnCode = IPlaybackEngine.EngineReturnCodeEnum.OK


        'take item in queue, find next one and return it. 
        Try

            Using cnn = New SqlClient.SqlConnection(ConnectionStr)
                cnn.Open()
                While Not fEndOfBuffer

                    ' The WHERE clause is chosen by fIsFirst; filePath briefly holds the query
                    ' text.
                    filePath = String.Format(
                        "SELECT TOP 1 [ID],[Filename],[PreviewFilename],[StartTime],[EndTime] FROM [Segment] WHERE {0} AND [LogId]=@logId ORDER BY [StartTime]",
                        If(fIsFirst, "[ID] = @id", "[StartTime] > CONVERT(datetime2, @startTime)"))

                    Using cmd = New SqlClient.SqlCommand(filePath, cnn)
                        cmd.Parameters.AddWithValue("@logId", LogId)
                        If fIsFirst Then
                            cmd.Parameters.AddWithValue("@id", cuedId)
                        Else
                            cmd.Parameters.AddWithValue("@startTime", ToFixedFormat(mLastCuedStartTime, DateFormatEnum.dfYYYYMMDDHHMMSSFFF))
                        End If

                        Using reader = cmd.ExecuteReader()
                            ' With no further segment, the loop ends with EndOfLog and nothing is
                            ' queued.
                            If Not reader.Read Then
                                Append("End of Log")
                                lngReturnCode = IPlaybackEngine.EngineReturnCodeEnum.EndOfLog
                                reader.Close()
                                Exit While   'Break from while
                            End If

                            With cueItem

                                .Filename = RootDirectory & reader("Filename") & ""
                                .PreviewFilename = RootDirectory & reader("PreviewFilename") & ""

                                'Times
                                .StartTimeUTC = reader("StartTime")      'These times are UTC
                                .StartTimeLocal = .StartTimeUTC.ToLocalTime
                                .EndTimeUTC = reader("EndTime")
                                .EndTimeLocal = .EndTimeUTC.ToLocalTime

                                'States
                                .ItemReference = reader("ID")


                                filePath =
                                    $"ItemReference:{.ItemReference}, Start Time Local: {.StartTimeLocal}, End Time Local: {.EndTimeLocal} "

                                Append(filePath)

                                reader.Close()

                                If fIsFirst Then
                                    'If the start time of our file is before our startTime (now) this is the first file 
                                    'then move forward 
                                    'file offset is how far into the file we already are when we start to play this file
                                    If .StartTimeUTC.Ticks < mStartTimeUtc.Ticks Then
                                        ' Example: a segment from 10:00:00 to 10:05:00 with a
                                        ' requested start of 10:00:30 gives a FileOffset of 30 s.
                                        ' StartTimeUTC moves to 10:00:30, so AudioLength below is
                                        ' 4 min 30 s. On a timeline at zero, the item covers
                                        ' engine ticks 0 to 2,700,000,000.
                                        .FileOffset = mStartTimeUtc - .StartTimeUTC

                                        .StartTimeUTC += .FileOffset
                                    End If
                                Else

                                    'If this is the first frame of our file in a log then seek past the leading mp3 milliseconds
                                    If .Filename.ToLower.EndsWith(".mp3") = True Then
                                        ' For later .mp3 segments the trim is stored as
                                        ' FileOffset, which OpenNextFile then seeks past; the
                                        ' item's start time and length are not changed by it.
                                        .FileOffset = TimeSpan.FromMilliseconds(mCropMp3LeadingMs)
                                    End If
                                End If

                                ' AudioLength is measured from the possibly moved start, so a
                                ' trimmed first item is shorter on the engine timeline.
                                .AudioLength = .EndTimeUTC - .StartTimeUTC

                                .EngineStartTime = mRollingEngineTime
                                .EngineEndTime = .EngineStartTime + .AudioLength.Ticks

                                ' OpenNextFile closes the current file and leaves mReader on the
                                ' new one, so the next ReadFile in ReadBuffer reads this item.
                                If OpenNextFile(cueItem) = IPlaybackEngine.EngineReturnCodeEnum.OK Then
                                    .IsReady = True
                                    Items.Enqueue(cueItem) 'item now ready to play

                                    mLastCuedId = .ItemReference
                                    ' For a trimmed first item this is the requested start, not
                                    ' the segment's own start.
                                    mLastCuedStartTime = .StartTimeUTC

                                    mRollingEngineTime = .EngineEndTime

                                    fEndOfBuffer = True
                                    lngReturnCode = IPlaybackEngine.EngineReturnCodeEnum.OK
                                Else
                                    'this file fails to load so try next file
                                    'We want anything that is marked as cued greater than this file
                                    fEndOfBuffer = False
                                    ' A failed file is skipped. The next pass asks for a segment
                                    ' starting after this one. The loop ends
                                    ' only when a file opens, no row remains or an exception
                                    ' occurs.
                                    cuedId += 1
                                    ' The first item's start was moved on by its offset: the
                                    ' segment's own start is looked after, and no offset is
                                    ' carried over to the next segment.
                                    mLastCuedStartTime = If(fIsFirst, .StartTimeUTC - .FileOffset, .StartTimeUTC)
                                    .FileOffset = TimeSpan.Zero
                                    fIsFirst = False
                                End If
                            End With
                        End Using
                    End Using
                End While
            End Using
        Catch ex As Exception
            ' Any exception, including a failed connection, ends the loop with InternalException.
            filePath = "Exception: " & ex.Message & ", Last Cued Id=" & mLastCuedId
            Append(filePath)
            lngReturnCode = IPlaybackEngine.EngineReturnCodeEnum.InternalException
        End Try

        ExitMethod2(DebugMode.Normal, "", PROCEDURE_NAME)

        Return lngReturnCode
    End Function


    ''' <summary>
    ''' Closes the current file, then opens the item's audio. It prefers the preview file when
    ''' UsePreviewAudioPlayback is set and that file exists, and otherwise uses the main file. A
    ''' file ending in .opus goes to OpusAudioReader and any other file to NctAudioReader. Returns
    ''' FileNotFound, the reader's own code or InternalException; on OK the reader is positioned and
    ''' ready.
    ''' </summary>
    Private Function OpenNextFile(ByRef item As EngineItem) _
        As IPlaybackEngine.EngineReturnCodeEnum
        Const PROCEDURE_NAME As String = "OpenNextFile"
        EnterMethod2(DebugMode.Normal, "", PROCEDURE_NAME)

        Dim strFilePath As String
        Dim lngReturnCode As IPlaybackEngine.EngineReturnCodeEnum

        Dim strDebug As String
        Dim fPreview As Boolean

        'If we have a reader, close it first
        If mReader IsNot Nothing Then
            mReader.CloseFile()
        End If

        'Local copy of file path
        strFilePath = ""

        Try
            strDebug = "Cueing file " & strFilePath & ", checking it exists"
            Append(strDebug)

            If UsePreviewAudioPlayback AndAlso CheckFileExists(item.PreviewFilename) Then
                strFilePath = item.PreviewFilename
                fPreview = True
            Else
                strFilePath = item.Filename
                ' In either branch, fPreview ends up meaning that the chosen file exists.
                fPreview = CheckFileExists(strFilePath)
            End If


            strDebug = $"File exists? {fPreview}"
            Append(strDebug)
            If Not fPreview Then
                'if this has been called when trying to move to next file.
                strDebug = $"Failed to Cue {strFilePath} : file not found"
                Append(strDebug)
                lngReturnCode = IPlaybackEngine.EngineReturnCodeEnum.FileNotFound
            Else

                If strFilePath.EndsWith(".opus", StringComparison.InvariantCultureIgnoreCase) Then
                    mReader = mOpusReader
                Else
                    mReader = mNctReader
                End If

                lngReturnCode = mReader.OpenFile(strFilePath)
                If lngReturnCode <> IPlaybackEngine.EngineReturnCodeEnum.OK Then
                    ExitMethod2(DebugMode.Normal, "", PROCEDURE_NAME)
                    Return lngReturnCode
                End If

                'Seek to offset if required

                If item.FileOffset > TimeSpan.Zero Then
                    ' The offset becomes a sample position: ticks divided by TicksPerSecond gives
                    ' seconds, and times the reader's frequency gives samples, so 30 s at 48000 is
                    ' 1,440,000. When SeekFile returns a negative value, StartTimeUTC is moved
                    ' back by the offset to the segment's own start.
                    If mReader.SeekFile(item.FileOffset.Ticks / TimeSpan.TicksPerSecond * mReader.Frequency) < 0 Then
                        item.StartTimeUTC -= item.FileOffset
                    End If
                ElseIf strFilePath.ToUpper.EndsWith(".MP3") = True AndAlso mCropMp3LeadingMs > 0 Then
                    ' Reached only when FileOffset is zero, such as for a first item that starts
                    ' exactly at the requested time. Milliseconds times 10000 gives ticks, so 25
                    ' ms is 250,000 ticks, which is 0.025 s or 1200 samples at 48000.
                    mReader.SeekFile(mCropMp3LeadingMs * 10000 / TimeSpan.TicksPerSecond * mReader.Frequency)
                End If

                lngReturnCode = IPlaybackEngine.EngineReturnCodeEnum.OK
                strDebug = "Successfully cued " & strFilePath & ", engine start time: " & item.EngineStartTime
                Append(strDebug)
            End If

        Catch ex As Exception
            strDebug = $"Exception cueing {strFilePath} : {ex.Message}"
            Append(strDebug)
            lngReturnCode = IPlaybackEngine.EngineReturnCodeEnum.InternalException
        End Try
        ExitMethod2(DebugMode.Normal, "", PROCEDURE_NAME)

        Return lngReturnCode
    End Function

    Public Sub GetPeaks(ByRef fLeft As Single, ByRef fRight As Single) _
        Implements IPlaybackEngine.GetPeaks
    End Sub

    Public Sub ResetRate() Implements IPlaybackEngine.ResetRate
    End Sub

    Public Function IsRateSupported(ByVal rate As Single) As Boolean _
        Implements IPlaybackEngine.IsRateSupported
        Return False
    End Function

    Public Function IncreaseRate() As Boolean Implements IPlaybackEngine.IncreaseRate
        Return True
    End Function

    Public Function DecreaseRate() As Boolean Implements IPlaybackEngine.DecreaseRate
        Return True
    End Function

    ''' <summary>
    ''' Initialises a shared-mode stream on the application's device in 16-bit stereo at
    ''' PlaybackFrequency, with PCM auto-conversion, a 2 s buffer and a 50 ms period. It then takes
    ''' the render client, the stream volume (applying mAppVolume to both channels), the clock
    ''' frequency and the peak meter. A failure is reported and gives InternalException.
    ''' </summary>
    Public Function Open() As IPlaybackEngine.EngineReturnCodeEnum Implements IPlaybackEngine.Open
        Const PROCEDURE_NAME As String = "Open"
        EnterMethod2(DebugMode.Normal, "", PROCEDURE_NAME)

        Dim lngReturnCode As IPlaybackEngine.EngineReturnCodeEnum

        lngReturnCode = IPlaybackEngine.EngineReturnCodeEnum.OK

        Try
            _audioClient = My.Application.MMDevice.AudioClient
            _audioClient.Initialize(AudioClientShareMode.Shared, AudioClientStreamFlags.AutoConvertPcm, TimeSpan.FromSeconds(2).Ticks,
                                  TimeSpan.FromMilliseconds(50).Ticks, New WaveFormat(PlaybackFrequency, 2), Guid.Empty)

            _audioRenderClient = _audioClient.AudioRenderClient
            _audioStreamVolume = _audioClient.AudioStreamVolume

            _audioStreamVolume.SetChannelVolume(0, mAppVolume)
            _audioStreamVolume.SetChannelVolume(1, mAppVolume)

            _audioClockFrequency = _audioClient.AudioClockClient.Frequency


            _meter = My.Application.MMDevice.AudioMeterInformation
        Catch ex As Exception
            lngReturnCode = IPlaybackEngine.EngineReturnCodeEnum.InternalException
            ReportError("starting audio playback", ex, False)
        End Try

        ExitMethod2(DebugMode.Normal, "", PROCEDURE_NAME)

        Return lngReturnCode

    End Function


    ''' <summary>
    ''' Close runs first because it can call Stop, which still uses the timer and the play event
    ''' that are disposed below; the reader is closed afterwards.
    ''' </summary>
    Public Function Terminate() As IPlaybackEngine.EngineReturnCodeEnum _
        Implements IPlaybackEngine.Terminate

        If State <> IPlaybackEngine.EngineStateEnum.Closed Then
            Close()
        End If

        'Stop further audio processing
        If mReader IsNot Nothing Then
            mReader.Close()
        End If

        'Stop further Audio Events from firing.'
        If _timer IsNot Nothing Then
            _timer.Dispose()

        End If

        'Release playevent to release background spooling thread
        If mPlayEvent IsNot Nothing Then
            mPlayEvent.Dispose()
        End If

        Return IPlaybackEngine.EngineReturnCodeEnum.OK

    End Function

    ''' <summary>
    ''' Refuses while Playing, and when the license state is neither Ok nor Expiring. It records the
    ''' requested UTC start, opens the device if Closed, starts the device and then cues the first
    ''' segment. Only when cueing succeeds does it launch the reading thread, move to Playing and
    ''' start the timer; otherwise the engine goes to Stopped and the device is stopped again.
    ''' </summary>
    Public Function Start(dtStartTimeUtc As Date, Optional PlaybackRate As Single = 1.0) _
        As IPlaybackEngine.EngineReturnCodeEnum _
        Implements IPlaybackEngine.Start
        If State = IPlaybackEngine.EngineStateEnum.Playing Then
            Return IPlaybackEngine.EngineReturnCodeEnum.InvalidInCurrentState
        End If

        EnterMethod2(DebugMode.Normal, "")

        Const PROCEDURE_NAME = "Start"
        Dim lngReturnCode As IPlaybackEngine.EngineReturnCodeEnum


        Select Case View.GetLicenseState(True)
            Case UIViewModel.PsLicenseEnum.Ok, UIViewModel.PsLicenseEnum.Expiring
            Case Else
                Return IPlaybackEngine.EngineReturnCodeEnum.NoLicense
        End Select

        'Capture start time in the class for future processing
        Try
            mStartTimeUtc = dtStartTimeUtc

            Append("Setting local time")
            CurrentLocalTime = dtStartTimeUtc.ToLocalTime
            Append("Local time set")

            If State = IPlaybackEngine.EngineStateEnum.Closed Then
                'Open starts the playback hardware and audio thread.
                'The audio thread will just output silence until we call Cue 
                'to add something to play.
                Open()
            End If

            Append("Starting audio device")
            ' The device starts before cueing, so its clock position, which OnAudioTimer turns
            ' into engine ticks, starts counting here.
            _audioClient.Start()
            Append("Audio device started")

            'Cue the first item
            lngReturnCode = PreCue()

            If lngReturnCode = IPlaybackEngine.EngineReturnCodeEnum.OK Then
                ' Set before the thread starts so its loop does not exit at once.
                mbActive = True

                'Starts playing background thread
                Dim playThread As New System.Threading.Thread(AddressOf ReadBufferThread)
                playThread.IsBackground = True
                playThread.Priority = ThreadPriority.Normal
                playThread.Start()

                State = IPlaybackEngine.EngineStateEnum.Playing
                _timer.Start()
            Else
                State = IPlaybackEngine.EngineStateEnum.Stopped

                _audioClient.Stop()
            End If
        Catch ex As Exception
            lngReturnCode = IPlaybackEngine.EngineReturnCodeEnum.InternalException
            ReportError("starting playback", ex, False)
        End Try

        ExitMethod2(DebugMode.Normal, "", PROCEDURE_NAME)


        Return lngReturnCode
    End Function


    ''' <summary>
    ''' The order matters. The timer stops first so no tick writes to the device. The device is
    ''' stopped and reset so its position restarts at zero, matching the mRollingEngineTime reset
    ''' below. The reading thread is then told to end and given up to 2 s before mBuffers is
    ''' cleared.
    ''' </summary>
    Public Function [Stop]() As IPlaybackEngine.EngineReturnCodeEnum _
        Implements IPlaybackEngine.Stop
        If State = IPlaybackEngine.EngineStateEnum.Stopped Then
            Return IPlaybackEngine.EngineReturnCodeEnum.InvalidInCurrentState
        End If

        EnterMethod2(DebugMode.Normal, "")

        Const PROCEDURE_NAME = "Stop"

        _timer.Stop()

        _audioClient.Stop()
        _audioClient.Reset()

        'We need to stop this here as on problems sound card disappears
        mbActive = False

        ' Returns when ReadBufferThread sets the event on exit, or after 2 s if the thread is
        ' still inside a read.
        mPlayEvent.WaitOne(2000)

        SyncLock mBuffers
            mBuffers.Clear()
        End SyncLock
        _naudioProvider.ClearBuffer()

        mReader?.CloseFile()

        ' A fresh empty queue makes the next PreCue fetch its segment by ID.
        Items = New ConcurrentQueue(Of EngineItem)  'Remove cued items

        _PeakLeft = 0.0
        _PeakRight = 0.0

        mRollingEngineTime = 0

        State = IPlaybackEngine.EngineStateEnum.Stopped

        ExitMethod2(DebugMode.Normal, "", PROCEDURE_NAME)
        Return IPlaybackEngine.EngineReturnCodeEnum.OK

    End Function


    ''' <summary>
    ''' On each tick, copies at most one queued block to the device, publishes peak levels when they
    ''' change and derives the current wall-clock time from the device position.
    ''' </summary>
    Private Sub OnAudioTimer()
        Dim framesProcessed As UInt64
        Dim timestamp As UInt64

        _audioClient.AudioClockClient.GetPosition(framesProcessed, timestamp)
        ' Position over clock frequency gives the seconds played since the last Reset; for
        ' example, a position of 96000 with a frequency of 48000 is 2 s.
        Dim secondProcessed = framesProcessed / CDbl(_audioClockFrequency)
        Dim samplesProcessed As Double = secondProcessed * PlaybackFrequency

        Try
            Dim shBufferData As Int16()
            SyncLock mBuffers
                ' Peek throws on an empty queue, and the surrounding Try catches it, so a tick
                ' with nothing buffered writes nothing. A block is removed only after it has been
                ' handed to the device, so a failed GetBuffer leaves it for the next tick.
                shBufferData = mBuffers.Peek	'Get buffer of data To copy into device
            End SyncLock

            If shBufferData IsNot Nothing Then
                ' GetBuffer and ReleaseBuffer count stereo frames, hence Length / 2, while
                ' Marshal.Copy counts Int16 values.
                Dim buffer As IntPtr = _audioRenderClient.GetBuffer(CInt(shBufferData.Length / 2))	'Get buffer size
                If buffer <> IntPtr.Zero Then
                    Marshal.Copy(shBufferData, 0, buffer, shBufferData.Length)	'Copy into device
                    _audioRenderClient.ReleaseBuffer(CInt(shBufferData.Length / 2), AudioClientBufferFlags.None)	'Release our buffer so it can play
                    SyncLock mBuffers
                        mBuffers.Dequeue()	'Remove from buffer queue
                    End SyncLock
                End If
            End If
        Catch ex As Exception

        End Try

        Dim lvlLeft = _meter.PeakValues(0)
        Dim lvlRight = _meter.PeakValues(1)

        If Not lvlLeft = _PeakLeft Or Not lvlRight = _PeakRight Then
            _PeakLeft = lvlLeft
            _PeakRight = lvlRight
            RaiseEvent LevelsChanged(Me, New IPlaybackEngine.LevelsChangedEventArgs(lvlLeft, lvlRight))
        End If

        ' Dividing by PlaybackFrequency undoes the multiplication above, so this holds the played
        ' time in ticks, not milliseconds. Two seconds gives 20,000,000, the same unit as each
        ' item's EngineStartTime and EngineEndTime.
        Dim msProcessed As Long = CLng(samplesProcessed / PlaybackFrequency * TimeSpan.TicksPerSecond)
        Dim utcTimeNow As Date = Nothing

        'Is there at least one item that should be playing
        'this is the one we want to play
        Dim firstItem = (From it In Items Where it.EngineStartTime <= msProcessed AndAlso it.EngineEndTime >= msProcessed).FirstOrDefault

        'At Start of log my time could be in gap, so just use first item
        If Items.Count > 0 AndAlso firstItem Is Nothing Then
            ' When the position falls outside every item's range, the earliest queued item is
            ' used, and the time is extrapolated from its start.
            firstItem = Items(0)
        End If

        If firstItem IsNot Nothing Then
            mCurrentSegmentTimeUtc = firstItem.StartTimeUTC
            ' Example: an item with engine range 0 to 2,700,000,000 and StartTimeUTC 10:00:30, at
            ' a position of 20,000,000 ticks, gives 10:00:32.
            Dim timeSinceLogStart = msProcessed - firstItem.EngineStartTime
            utcTimeNow = mCurrentSegmentTimeUtc.AddTicks(timeSinceLogStart)

            RaiseEvent TimeUpdate(Me, New IPlaybackEngine.PositionChangedEventArgs(utcTimeNow.Ticks))
            CurrentLocalTime = utcTimeNow.ToLocalTime
        End If
    End Sub

    ''' <summary>
    ''' Keeps mBuffers topped up. While mbActive is set, it reads a block whenever fewer than
    ''' BUFFERING_DURATION blocks are waiting, and otherwise sleeps 100 ms. PlaybackFrequency is
    ''' passed as the block size in Int16 values.
    ''' </summary>
    Private Sub ReadBufferThread()
        EnterMethod2(DebugMode.Normal, "", "ReadBufferThread")
        mPlayEvent.Reset()
        While mbActive
            'fill buffer with tracks until full, then just go to sleep as plenty of audio to play coming out of buffer

            If mBuffers.Count < BUFFERING_DURATION Then
                ReadBuffer(PlaybackFrequency)

            Else
                Thread.Sleep(100)
            End If
        End While
        mPlayEvent.[Set]()
        ExitMethod2(DebugMode.Normal, "", "ReadBufferThread")
    End Sub

    ''' <summary>
    ''' Blocks of 16-bit samples waiting for the device. ReadBuffer fills it on the reading thread
    ''' and OnAudioTimer drains it, with every Enqueue, Peek, Dequeue and Clear done under SyncLock
    ''' on the queue itself.
    ''' </summary>
    Private mBuffers As New Queue(Of Int16())

    ''' <summary>
    ''' Reads one block from the current file. A count of zero or less, or an exception, means the
    ''' file is finished, so CueNext opens the next segment and the read is retried once from it. If
    ''' CueNext does not return OK, no retry happens. Only an exception on the retry keeps the block
    ''' out of mBuffers.
    ''' </summary>
    Private Sub ReadBuffer(numSamples As Integer)
        Dim readData As Int16() = New Int16(numSamples - 1) {}
        Dim fCueNext As Boolean, intReadCount As Integer, fSuccess As Boolean = True

        'reads rest of this file and its subfiles into a single buffer ready for playing.
        Dim intVolume As Integer
        Try
            intReadCount = mReader.ReadFile(readData, intVolume)


            If intReadCount <= 0 Then
                'End of source, move to next
                fCueNext = True

            End If
        Catch ex As Exception
            Dim strDebug = $"Failed to read from file: {ex.Message}"
            Append(strDebug)
            fCueNext = True
        End Try


        If fCueNext AndAlso CueNext() = IPlaybackEngine.EngineReturnCodeEnum.OK Then
            Try
                intReadCount = mReader.ReadFile(readData, intVolume)
            Catch ex As Exception
                Dim strDebug = $"Failed to read from next file: {ex.Message}"
                Append(strDebug)
                fSuccess = False
            End Try
        End If


        If fSuccess Then
            If TypeOf mReader Is OpusAudioReader Then
                ' Opus blocks are cut to the count actually read. BlockCopy works in bytes, hence
                ' intReadCount * 2 for Int16 values; blocks from other readers are queued at full
                ' length.
                Dim newArray As Int16() = New Int16(intReadCount - 1) {}
                Buffer.BlockCopy(readData, 0, newArray, 0, intReadCount * 2)
                SyncLock mBuffers
                    mBuffers.Enqueue(newArray)
                End SyncLock
            Else
                SyncLock mBuffers
                    mBuffers.Enqueue(readData)
                End SyncLock
            End If

        End If
    End Sub

    ''' <summary>
    ''' Stops a playing engine first and does nothing when already Closed or Terminated. Otherwise
    ''' it disposes the render client, stream volume and audio client, so the next Start reopens the
    ''' device through Open.
    ''' </summary>
    Public Sub Close() Implements IPlaybackEngine.Close
        Select Case State
            Case IPlaybackEngine.EngineStateEnum.Playing
                [Stop]()

            Case IPlaybackEngine.EngineStateEnum.Terminated
                Exit Sub
            Case IPlaybackEngine.EngineStateEnum.Closed
                Exit Sub
        End Select

        _audioRenderClient?.Dispose()
        _audioStreamVolume?.Dispose()
        _audioClient?.Dispose()
        _audioClockFrequency = 0
        State = IPlaybackEngine.EngineStateEnum.Closed
    End Sub

    Private Sub _timer_Tick(sender As Object, e As EventArgs) Handles _timer.Tick
        ' The timer is stopped during the work and restarted after it, so the next 50 ms interval
        ' counts from the end of OnAudioTimer and ticks cannot pile up behind a slow one.
        _timer.[Stop]()
        OnAudioTimer()
        _timer.Start()
    End Sub

End Class
