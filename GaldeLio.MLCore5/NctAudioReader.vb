''' <summary>
''' Reader capable of reading NCT psAudioFile32 compatible files: WAV and MP3
''' </summary>
''' <remarks></remarks>
Public Class NctAudioReader
    Implements ILoggingAudioReader

#Region " Initialise "

    Private mFile As PSqAUDIOFILE2Lib.AudioFile2
    Private mCompress As PSqAUDIOCOMPRESS2Lib.AudioCompress2
    Private _sourceFilename As String
    Private _sourceFrequency As Integer
    Private _sourceChannels As Integer
    Private mUseAudioCompress As Boolean

    Public Sub New()
        mCompress = New PSqAUDIOCOMPRESS2Lib.AudioCompress2
        mFile = New PSqAUDIOFILE2Lib.AudioFile2
        ' The target format is always 48 kHz stereo; OpenFile decides whether a conversion is
        ' needed to reach it.
        mFile.SetFormatArray(PSqAUDIOFILE2Lib.FrequencyConstants.FQ_48_KHZ, PSqAUDIOFILE2Lib.ChannelsConstants.STEREO)

    End Sub

    Public ReadOnly Property Duration As TimeSpan Implements ILoggingAudioReader.Duration
        Get
            ' mFile.Duration is taken to be in milliseconds.
            Duration = TimeSpan.FromMilliseconds(mFile.Duration)
        End Get
    End Property

    Public ReadOnly Property Frequency As Integer Implements ILoggingAudioReader.Frequency
        Get
            If mFile IsNot Nothing Then
                Return mFile.Frequency
            Else
                ' After Close sets mFile to Nothing, this returns 0 rather than throwing.
                Return 0
            End If
        End Get
    End Property

#End Region

#Region " Resource Management "

    ''' <summary>
    ''' Close the area object
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Close() Implements ILoggingAudioReader.Close
        mFile = Nothing
    End Sub

    ''' <summary>
    ''' Closes the open file
    ''' </summary>
    ''' <returns>0 if successful</returns>
    ''' <remarks></remarks>
    Public Function CloseFile() As Integer Implements ILoggingAudioReader.CloseFile
        ' Every method here returns -1 on any exception and never rethrows, so callers must check
        ' the status.
        Dim iStatus As Integer = -1

        Try
            mFile.CloseFile()
            iStatus = 0
        Catch ex As Exception
            'Trap but take no action
        End Try

        Return iStatus

    End Function

    ''' <summary>
    ''' Opens the file with the specified pathname
    ''' </summary>
    ''' <param name="filepath">Full path to the file</param>
    ''' <returns>0 if successful</returns>
    ''' <remarks></remarks>
    Public Function OpenFile(ByVal filepath As String) As Integer Implements ILoggingAudioReader.OpenFile
        Dim iStatus As Integer = -1

        Try
            mFile.OpenFile(filepath, PSqAUDIOFILE2Lib.FormatTypeConstants.DEFAULT, PSqAUDIOFILE2Lib.FlagOpen.READ)
            Me._sourceFilename = filepath
            Me._sourceFrequency = mFile.Frequency
            Me._sourceChannels = mFile.nChannels

            'Are we a 48K format
            If mFile.Frequency <> PSqAUDIOFILE2Lib.FrequencyConstants.FQ_48_KHZ Or mFile.nChannels <> PSqAUDIOFILE2Lib.ChannelsConstants.STEREO Then
                mUseAudioCompress = True
                mCompress.SetFormatArray(mFile.Frequency, mFile.nChannels)
                mCompress.SetFormatPCM(PSqAUDIOCOMPRESS2Lib.FrequencyConstants.FQ_48_KHZ, PSqAUDIOCOMPRESS2Lib.ChannelsConstants.STEREO, PSqAUDIOCOMPRESS2Lib.BitsPerSampleConstants.BPS_16_BIT)
                mCompress.SetFormatArray(mFile.Frequency, mFile.nChannels)
                mCompress.InitEncoder(PSqAUDIOCOMPRESS2Lib.FormatTypeConstants.WAV)
            Else
                mUseAudioCompress = False
            End If

            iStatus = 0
        Catch ex As Exception
            'Trap but take no action
        End Try

        Return iStatus

    End Function

#End Region

#Region " I/O "

    ''' <summary>
    ''' Reads data from the file into the return array
    ''' </summary>
    ''' <param name="arrSamples">Array of samples to contain the data</param>
    ''' <param name="channelsOut">Number of channels read</param>
    ''' <returns>Length of the array regardless. If positive, then implies samples returned. 0=EOF</returns>
    Public Function ReadFile(ByRef arrSamples() As Short, ByRef channelsOut As Integer) As Integer Implements ILoggingAudioReader.ReadFile

        Dim iStatus As Integer = -1

        Try
            'Due to weird implementations... we have to do this instead of passing in the array
            Dim arrTmp() As Short = mFile.ReadFile(mFile.Frequency)

            'As we read, we must convert to 48 kHz stereo
            If mUseAudioCompress Then
                Dim arrCmp As Byte() = mCompress.EncodeArray(arrTmp)
                'Cast Back
                'source:array length is in units of bytes, target length units of shorts (2x bytes)
                Dim arrOut(arrCmp.Length / 2 - 1) As Short
                Buffer.BlockCopy(arrCmp, 0, arrOut, 0, arrCmp.Length)
                arrSamples = arrOut
            Else
                arrSamples = arrTmp
            End If

            ' On success the return value is the number of shorts in arrSamples. On an exception
            ' it is -1 and arrSamples is left unchanged.
            iStatus = arrSamples.Length
            If mUseAudioCompress Then
                channelsOut = CInt(PSqAUDIOFILE2Lib.ChannelsConstants.STEREO)
            Else
                channelsOut = mFile.nChannels
            End If
        Catch ex As Exception
            'Trap but take no action
        End Try

        Return iStatus

    End Function

    ''' <summary>
    ''' Seeks to the next section of the file to be read (i.e. sets the internal file pointer)
    ''' </summary>
    ''' <param name="pcmSamples">Long value the seek pointer moves on the file (in of pcm samples)</param>
    ''' <returns>0 if successful</returns>
    ''' <remarks></remarks>
    Public Function SeekFile(ByVal pcmSamples As Long) As Integer Implements ILoggingAudioReader.SeekFile

        Dim iStatus As Integer = -1

        Try
            mFile.SeekFile(pcmSamples, PSqAUDIOFILE2Lib.FileSeekConstants.BEGIN_POS)
            iStatus = 0
        Catch ex As Exception
            'Trap but take no action
        End Try

        Return iStatus

    End Function

#End Region


End Class
