''' <summary>
''' Interface for reading from log file - actually used to wrap OpusAudio stream reader, to avoid having lower-level code (EncoderDecoder) reference OpusAudio
''' </summary>
Public Interface ILoggingAudioReader
    Function OpenFile(filepath As String) As Integer
    ''' <summary>
    ''' Both arguments are ByRef, so the implementation may replace the sample buffer and set the
    ''' channel count.
    ''' </summary>
    Function ReadFile(ByRef arrSamples() As Short, ByRef channelsOut As Integer) As Integer
    ''' <summary>
    ''' The position is given as a count of PCM samples, not as a time.
    ''' </summary>
    Function SeekFile(pcmSamples As Long) As Integer
    Function CloseFile() As Integer

#Region "Properties"
    ReadOnly Property Frequency As Integer

    ReadOnly Property Duration As TimeSpan
#End Region

#Region "Methods"
    Sub Close()
#End Region

End Interface
