Imports System.Collections.Concurrent

''' <summary>
''' The playback engine the view drives: NAudioPlayer is the one the program creates.
''' </summary>
Public Interface IPlaybackEngine

    ''' <summary>
    ''' Results of the engine's calls. Success is another name for OK, and both are zero, so
    ''' NoLicense is numbered 1 and the rest follow in order up to InvalidInCurrentState at 5.
    ''' </summary>
    Enum EngineReturnCodeEnum
        ''' <summary>The same value as ILoggingAudioReader.OpenFile's success.</summary>
        OK = 0
        Success = OK
        NoLicense
        EndOfLog
        FileNotFound
        InternalException
        InvalidInCurrentState
    End Enum

    Enum EngineStateEnum
        Closed
        Stopped
        Playing
        Terminated
    End Enum

    ''' <summary>
    ''' Carries one left and one right level for each change. The view raises it with 0 and 0 when
    ''' playback stops, so its level display falls back to silence.
    ''' </summary>
    Class LevelsChangedEventArgs
        Inherits EventArgs
        Public ReadOnly Property LeftLevel As Single
        Public ReadOnly Property RightLevel As Single
        Public Sub New(left As Single, right As Single)
            LeftLevel = left
            RightLevel = right
        End Sub
    End Class

    Class PositionChangedEventArgs
        Inherits EventArgs
        ''' <summary>The UTC time reached, in ticks.</summary>
        Public ReadOnly Property Ticks As Long
        Public Sub New(ticks As Long)
            Me.Ticks = ticks
        End Sub
    End Class

    ''' <summary>
    ''' The three handlers take a sender and event arguments. TimeUpdate's arguments hold the
    ''' position as UTC ticks, but the view's handler reads CurrentLocalTime from the engine
    ''' instead.
    ''' </summary>
    Delegate Sub TimeUpdateEventHandler(sender As Object, e As PositionChangedEventArgs)
    Delegate Sub PlaybackStartedEventHandler(sender As Object, e As EventArgs)
    Delegate Sub PlaybackStoppedEventHandler(sender As Object, e As EventArgs)

    Event TimeUpdate As TimeUpdateEventHandler
    Event PlaybackStarted As PlaybackStartedEventHandler
    Event PlaybackStopped As PlaybackStoppedEventHandler

    Property PlaybackFrequency As Integer
    Property Items As ConcurrentQueue(Of EngineItem)
    Property RootDirectory As String
    Property StartTimeUtc As Date
    Property SynchronisationContext As Threading.SynchronizationContext
    Property UsePreviewAudioPlayback As Boolean
    Property View As UIViewModel
    Property ConnectionStr As String
    ReadOnly Property PeakLeft As Single
    ReadOnly Property PeakRight As Single
    ReadOnly Property Rate As Single
    Property Volume As Single
    Property Mute As Boolean
    Property State As EngineStateEnum
    ReadOnly Property CurrentLocalTimeString As String
    Property CurrentLocalTime As Date
    Property LogId As Integer

    ''' <summary>
    ''' Both peak levels come back through the ByRef arguments in a single call.
    ''' </summary>
    Sub GetPeaks(ByRef fLeft As Single, ByRef fRight As Single)
    Sub ResetRate()
    Function IsRateSupported(rate As Single) As Boolean
    Function IncreaseRate() As Boolean
    Function DecreaseRate() As Boolean
    Function Open() As EngineReturnCodeEnum
    Function Terminate() As EngineReturnCodeEnum
    ''' <summary>
    ''' Starts from a UTC time. Leaving PlaybackRate out plays at normal speed, 1.0.
    ''' </summary>
    Function Start(dtStartTimeUtc As Date, Optional PlaybackRate As Single = 1.0) As EngineReturnCodeEnum
    Function [Stop]() As EngineReturnCodeEnum
    Sub Close()

End Interface
