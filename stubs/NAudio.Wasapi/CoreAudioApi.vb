' Stand-in for NAudio.Wasapi's CoreAudioApi: Windows' Core Audio (WASAPI) output devices, which NAudio reaches
' through COM, and Mono has no COM. A device is not rebuilt: this is one software output endpoint,
' "Software output", and no sound comes out of it. A client writes 16-bit PCM frames into a buffer of the size
' it asked for; a buffer larger than the free space is refused, as WASAPI refuses it; the frames play out
' against a clock that advances in real time while the client runs; the stream volume is applied to them and
' the endpoint's meter reads its peak levels from what played. Only the members that 006 calls.
Imports System.Runtime.InteropServices
Imports NAudio.Wave

Namespace CoreAudioApi

    Public Enum DataFlow
        Render
        Capture
        All
    End Enum

    <Flags>
    Public Enum DeviceState
        Active = 1
        Disabled = 2
        NotPresent = 4
        Unplugged = 8
        All = 15
    End Enum

    Public Enum Role
        Console
        Multimedia
        Communications
    End Enum

    Public Enum AudioClientShareMode
        [Shared]
        Exclusive
    End Enum

    <Flags>
    Public Enum AudioClientStreamFlags As UInteger
        None = 0
        AutoConvertPcm = &H80000000UI
    End Enum

    <Flags>
    Public Enum AudioClientBufferFlags
        None = 0
    End Enum

    ''' <summary>The failures of the Core Audio calls, thrown as COMException with their HRESULT, as NAudio throws them.</summary>
    Friend Module AudioErrors
        Friend Const AUDCLNT_E_NOT_INITIALIZED As Integer = &H88890001
        Friend Const AUDCLNT_E_ALREADY_INITIALIZED As Integer = &H88890002
        Friend Const AUDCLNT_E_NOT_STOPPED As Integer = &H88890005
        Friend Const AUDCLNT_E_BUFFER_TOO_LARGE As Integer = &H88890006
        Friend Const AUDCLNT_E_OUT_OF_ORDER As Integer = &H88890007
        Friend Const AUDCLNT_E_UNSUPPORTED_FORMAT As Integer = &H88890008
        Friend Const AUDCLNT_E_INVALID_SIZE As Integer = &H88890009
        Friend Const E_NOTFOUND As Integer = &H80070490

        Friend Sub Fail(hr As Integer)
            Throw New COMException($"Core Audio call failed (0x{hr:X8})", hr)
        End Sub
    End Module

    ''' <summary>The one endpoint: its clients, and the peak levels played since its meter last read them.</summary>
    Friend NotInheritable Class SoftwareEndpoint
        Friend Const Id As String = "{0.0.0.00000000}.{software-output}"
        Friend Const Name As String = "Software output"
        Friend Shared ReadOnly Instance As New SoftwareEndpoint
        Friend ReadOnly Clients As New List(Of AudioClient)
        Private ReadOnly mPeaks(1) As Single

        Friend Sub AddPeak(channel As Integer, level As Single)
            mPeaks(channel) = Math.Max(mPeaks(channel), level)
        End Sub

        Friend Function TakePeak(channel As Integer) As Single
            SyncLock Me
                For Each client In Clients
                    client.PlayOut()
                Next
                Dim peak = mPeaks(channel)
                mPeaks(channel) = 0
                Return peak
            End SyncLock
        End Function
    End Class

    Public Class MMDeviceEnumerator
        Implements IDisposable

        Public Function EnumerateAudioEndPoints(flow As DataFlow, stateMask As DeviceState) As MMDeviceCollection
            Dim devices As New List(Of MMDevice)
            If flow <> DataFlow.Capture AndAlso (stateMask And DeviceState.Active) <> 0 Then devices.Add(New MMDevice())
            Return New MMDeviceCollection(devices)
        End Function

        Public Function GetDefaultAudioEndpoint(flow As DataFlow, endpointRole As Role) As MMDevice
            If flow = DataFlow.Capture Then Fail(E_NOTFOUND)
            Return New MMDevice()
        End Function

        Public Function GetDevice(id As String) As MMDevice
            If id <> SoftwareEndpoint.Id Then Fail(E_NOTFOUND)
            Return New MMDevice()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class MMDeviceCollection
        Inherits ObjectModel.ReadOnlyCollection(Of MMDevice)

        Friend Sub New(devices As IList(Of MMDevice))
            MyBase.New(devices)
        End Sub
    End Class

    Public Class MMDevice
        Public ReadOnly Property ID As String = SoftwareEndpoint.Id
        Public ReadOnly Property FriendlyName As String = SoftwareEndpoint.Name
        Public ReadOnly Property State As DeviceState = DeviceState.Active
        Public ReadOnly Property AudioMeterInformation As New AudioMeterInformation()

        Friend Sub New()
        End Sub

        ''' <summary>A new client of the endpoint on each read, as each activation gives one.</summary>
        Public ReadOnly Property AudioClient As AudioClient
            Get
                Return New AudioClient()
            End Get
        End Property
    End Class

    ''' <summary>A shared-mode stream into the endpoint: a ring buffer of frames, played out by the clock.</summary>
    Public Class AudioClient
        Implements IDisposable

        Private ReadOnly mEndpoint As SoftwareEndpoint = SoftwareEndpoint.Instance
        Private ReadOnly mTime As Stopwatch = Stopwatch.StartNew()
        Private mFormat As WaveFormat
        Private mCapacity As Integer
        Private mSamples As Short()
        Private mData As IntPtr
        Private mPending As Integer = -1
        Private mWritten As Long
        Private mPlayed As Long
        Private mRunning As Boolean
        Private mDue As Double
        Private mLastTicks As Long
        Private mRenderClient As AudioRenderClient
        Private mStreamVolume As AudioStreamVolume
        Private mClockClient As AudioClockClient
        Friend Volumes As Single()

        Friend Sub New()
        End Sub

        Public Sub Initialize(shareMode As AudioClientShareMode, streamFlags As AudioClientStreamFlags, bufferDuration As Long, periodicity As Long, format As WaveFormat, audioSessionGuid As Guid)
            SyncLock mEndpoint
                If mFormat IsNot Nothing Then Fail(AUDCLNT_E_ALREADY_INITIALIZED)
                If format.Encoding <> WaveFormatEncoding.Pcm OrElse format.BitsPerSample <> 16 OrElse format.Channels < 1 OrElse format.Channels > 2 Then
                    Fail(AUDCLNT_E_UNSUPPORTED_FORMAT)
                End If
                mFormat = format
                mCapacity = CInt(bufferDuration * format.SampleRate \ TimeSpan.TicksPerSecond)
                mSamples = New Short(mCapacity * format.Channels - 1) {}
                mData = Marshal.AllocHGlobal(mCapacity * format.BlockAlign)
                Volumes = Enumerable.Repeat(1.0F, format.Channels).ToArray()
                mEndpoint.Clients.Add(Me)
            End SyncLock
        End Sub

        Public ReadOnly Property AudioRenderClient As AudioRenderClient
            Get
                CheckInitialised()
                If mRenderClient Is Nothing Then mRenderClient = New AudioRenderClient(Me)
                Return mRenderClient
            End Get
        End Property

        Public ReadOnly Property AudioStreamVolume As AudioStreamVolume
            Get
                CheckInitialised()
                If mStreamVolume Is Nothing Then mStreamVolume = New AudioStreamVolume(Me)
                Return mStreamVolume
            End Get
        End Property

        Public ReadOnly Property AudioClockClient As AudioClockClient
            Get
                CheckInitialised()
                If mClockClient Is Nothing Then mClockClient = New AudioClockClient(Me)
                Return mClockClient
            End Get
        End Property

        Public Sub Start()
            SyncLock mEndpoint
                CheckInitialised()
                If mRunning Then Fail(AUDCLNT_E_NOT_STOPPED)
                mRunning = True
                mDue = 0
                mLastTicks = mTime.Elapsed.Ticks
            End SyncLock
        End Sub

        Public Sub [Stop]()
            SyncLock mEndpoint
                CheckInitialised()
                PlayOut()
                mRunning = False
            End SyncLock
        End Sub

        ''' <summary>Drops what is buffered and sets the clock back to 0; only while stopped.</summary>
        Public Sub Reset()
            SyncLock mEndpoint
                CheckInitialised()
                If mRunning Then Fail(AUDCLNT_E_NOT_STOPPED)
                mWritten = 0
                mPlayed = 0
            End SyncLock
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock mEndpoint
                mEndpoint.Clients.Remove(Me)
                mRunning = False
                If mData <> IntPtr.Zero Then Marshal.FreeHGlobal(mData)
                mData = IntPtr.Zero
            End SyncLock
        End Sub

        Private Sub CheckInitialised()
            If mFormat Is Nothing OrElse mData = IntPtr.Zero Then Fail(AUDCLNT_E_NOT_INITIALIZED)
        End Sub

        Friend ReadOnly Property Frequency As ULong
            Get
                Return CULng(mFormat.SampleRate)
            End Get
        End Property

        ''' <summary>Frames played since the last Reset.</summary>
        Friend ReadOnly Property Position As Long
            Get
                SyncLock mEndpoint
                    PlayOut()
                    Return mPlayed
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Plays the frames that the time since the last call is due, as far as they are written (past that
        ''' the stream is starved and its clock waits), at the stream volume, into the endpoint's peak levels.
        ''' </summary>
        Friend Sub PlayOut()
            SyncLock mEndpoint
                Dim now = mTime.Elapsed.Ticks
                If mRunning Then
                    mDue += (now - mLastTicks) * mFormat.SampleRate / TimeSpan.TicksPerSecond
                    Dim available = mWritten - mPlayed
                    Dim frames = CLng(Math.Min(Math.Floor(mDue), available))
                    mDue = If(frames = available, 0, mDue - frames)
                    Dim channels = mFormat.Channels
                    Dim peaks(channels - 1) As Single
                    For frame = mPlayed To mPlayed + frames - 1
                        Dim index = CInt(frame Mod mCapacity) * channels
                        For c = 0 To channels - 1
                            peaks(c) = Math.Max(peaks(c), Math.Abs(mSamples(index + c) / 32768.0F) * Volumes(c))
                        Next
                    Next
                    mPlayed += frames
                    mEndpoint.AddPeak(0, peaks(0))
                    mEndpoint.AddPeak(1, peaks(channels - 1))
                End If
                mLastTicks = now
            End SyncLock
        End Sub

        Friend Function GetBuffer(frames As Integer) As IntPtr
            SyncLock mEndpoint
                CheckInitialised()
                PlayOut()
                If mPending >= 0 Then Fail(AUDCLNT_E_OUT_OF_ORDER)
                If frames < 0 OrElse frames > mCapacity - (mWritten - mPlayed) Then Fail(AUDCLNT_E_BUFFER_TOO_LARGE)
                mPending = frames
                Return mData
            End SyncLock
        End Function

        Friend Sub ReleaseBuffer(frames As Integer, flags As AudioClientBufferFlags)
            SyncLock mEndpoint
                CheckInitialised()
                If mPending < 0 Then Fail(AUDCLNT_E_OUT_OF_ORDER)
                If frames < 0 OrElse frames > mPending Then Fail(AUDCLNT_E_INVALID_SIZE)
                Dim channels = mFormat.Channels
                Dim block(frames * channels - 1) As Short
                Marshal.Copy(mData, block, 0, block.Length)
                Dim start = mWritten * channels
                For k = 0 To block.Length - 1
                    mSamples(CInt((start + k) Mod mSamples.Length)) = block(k)
                Next
                mWritten += frames
                mPending = -1
            End SyncLock
        End Sub

        Friend ReadOnly Property Channels As Integer
            Get
                Return mFormat.Channels
            End Get
        End Property
    End Class

    Public Class AudioRenderClient
        Implements IDisposable

        Private ReadOnly mClient As AudioClient

        Friend Sub New(client As AudioClient)
            mClient = client
        End Sub

        ''' <summary>Room for that many frames; refused when the buffer hasn't that much free.</summary>
        Public Function GetBuffer(numFramesRequested As Integer) As IntPtr
            Return mClient.GetBuffer(numFramesRequested)
        End Function

        Public Sub ReleaseBuffer(numFramesWritten As Integer, bufferFlags As AudioClientBufferFlags)
            mClient.ReleaseBuffer(numFramesWritten, bufferFlags)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class AudioStreamVolume
        Implements IDisposable

        Private ReadOnly mClient As AudioClient

        Friend Sub New(client As AudioClient)
            mClient = client
        End Sub

        Public Function GetChannelVolume(channelIndex As Integer) As Single
            CheckChannel(channelIndex)
            Return mClient.Volumes(channelIndex)
        End Function

        ''' <summary>From the next frame played on; what played before keeps the level it had.</summary>
        Public Sub SetChannelVolume(channelIndex As Integer, level As Single)
            CheckChannel(channelIndex)
            If level < 0 OrElse level > 1 Then Throw New ArgumentOutOfRangeException(NameOf(level))
            SyncLock SoftwareEndpoint.Instance
                mClient.PlayOut()
                mClient.Volumes(channelIndex) = level
            End SyncLock
        End Sub

        Private Sub CheckChannel(channelIndex As Integer)
            If channelIndex < 0 OrElse channelIndex >= mClient.Channels Then Throw New ArgumentOutOfRangeException(NameOf(channelIndex))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class AudioClockClient
        Private ReadOnly mClient As AudioClient

        Friend Sub New(client As AudioClient)
            mClient = client
        End Sub

        ''' <summary>Clock units per second: the stream's frames.</summary>
        Public ReadOnly Property Frequency As ULong
            Get
                Return mClient.Frequency
            End Get
        End Property

        ''' <summary>The frames played since the last Reset, and when that was read, in 100 ns units.</summary>
        Public Sub GetPosition(ByRef position As ULong, ByRef qpcPosition As ULong)
            position = CULng(mClient.Position)
            qpcPosition = CULng(Stopwatch.GetTimestamp() * (TimeSpan.TicksPerSecond / Stopwatch.Frequency))
        End Sub
    End Class

    Public Class AudioMeterInformation
        Public ReadOnly Property PeakValues As New AudioMeterInformationChannels()

        Friend Sub New()
        End Sub
    End Class

    Public Class AudioMeterInformationChannels
        Friend Sub New()
        End Sub

        ''' <summary>The highest level of that channel played since it was last read, 0 to 1.</summary>
        Default Public ReadOnly Property Item(index As Integer) As Single
            Get
                Return SoftwareEndpoint.Instance.TakePeak(index)
            End Get
        End Property
    End Class

End Namespace
