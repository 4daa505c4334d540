Imports GaldeLio.OpusAudio

''' <summary>
''' Reader capable of reading NCT compatible versions of Opus audio. In order to read
''' an Opus audio file which is not a standard 48k kHz/stereo format, we have to use
''' a non-standard psAudioFile32.
''' </summary>
''' <remarks></remarks>
Public Class OpusAudioReader

    Implements ILoggingAudioReader

#Region " Initialise "

    Private mApi As Integer
    Private mCompress As New PSqAUDIOCOMPRESS2Lib.AudioCompress2
    Private mFilepath As String

    Public Sub New()
        EnterMethod()
        ' The handle from CreateApi is used by every other call here until Close destroys it.
        mApi = OpusApi.CreateApi
        ExitMethod()
    End Sub

    Public ReadOnly Property Duration As TimeSpan Implements ILoggingAudioReader.Duration
        Get
            Dim sampleCount As Long
            If OpusApi.GetSampleCount(mApi, sampleCount) = 0 Then
                ' Frequency is fixed at 48000, so 96000 samples give 2 seconds. The division is a
                ' Double division, so part seconds are kept.
                Return TimeSpan.FromSeconds(sampleCount / Frequency)
            Else
                Return TimeSpan.Zero
            End If
        End Get
    End Property

    Public ReadOnly Property Frequency As Integer Implements ILoggingAudioReader.Frequency
        Get
            ' Always 48 kHz; the file's own rate is not consulted.
            Return 48000
        End Get
    End Property

    ''' <summary>
    ''' Remove the audio API
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Close() Implements ILoggingAudioReader.Close
        OpusApi.DestroyApi(mApi)
    End Sub

#End Region

#Region " Resource Management "

    ''' <summary>
    ''' Closes the open file
    ''' </summary>
    ''' <returns>0 if successful</returns>
    ''' <remarks></remarks>
    Public Function CloseFile() As Integer Implements ILoggingAudioReader.CloseFile
        ' Always reports success; the OpusApi status is not returned.
        OpusApi.CloseFile(mApi)
        mFilepath = ""
        Return 0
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
            iStatus = OpusApi.OpenFile(mApi, filepath)
            mFilepath = filepath
        Catch ex As Exception
            'Trap but take no action
        End Try

        Return iStatus

    End Function

#End Region

#Region " I/O "

    ''' <summary>
    ''' Reads data from the file into the return array (stereo 48k kHz format)
    ''' </summary>
    ''' <param name="arrSamples">Array of samples to contain the data</param>
    ''' <param name="channelsOut">Number of channels read</param>
    ''' <returns>Length of the array regardless. If positive, then implies samples returned. 0=EOF</returns>
    Public Function ReadFile(ByRef arrSamples() As Short, ByRef channelsOut As Integer) As Integer Implements ILoggingAudioReader.ReadFile

        Dim iStatus As Integer = -1
        Dim ShortArray(4999) As Short                   'This will hold the 16bit data read from the file. It is not used directly
        Dim actualOutputLength = 0                      'the number of samples returned by ReadFile (as opposed to bytes)
        ' The upper bound 96000 holds 96001 shorts. Reads stop once 48000 have gathered, and one
        ' read adds at most ShortArray's 5000. The total therefore stays under 53000, well within
        ' the buffer.
        Dim pcmData(48000 * 2) As Short                 'This is used to hold the accumulated data in case >1 aggregation is required
        Dim byteCount = 0                               'This is the number of bytes in the pcmData array

        Try
            'Now read the file
            Do
                'First clear the arrays so we dont get any confusion between iterations
                Array.Clear(ShortArray, 0, ShortArray.Length)
                'Second read the file
                iStatus = OpusApi.ReadFile(mApi, ShortArray, ShortArray.Length, channelsOut)
                ' Zero or a negative status ends the loop and keeps whatever has gathered. If this
                ' happens on the first read the method returns 0, so an error looks the same as
                ' end of file.
                If iStatus <= 0 Then Exit Do

                'Copy the local data to the source array
                'convert the short array to pcm
                Buffer.BlockCopy(ShortArray, 0, pcmData, byteCount, iStatus * 2 * channelsOut)
                byteCount += iStatus * 2 * channelsOut

                ' The count is in shorts across all channels, not in frames. For stereo, the 48000
                ' limit is therefore about half a second.
                actualOutputLength += iStatus * channelsOut
            Loop While actualOutputLength < 48000

            'copy the final data into the source array

            'First turn short array into correct length for output array
            ReDim arrSamples(actualOutputLength - 1)
            ' At end of file this gives a zero-length array, since the upper bound is -1.
            Array.Copy(pcmData, arrSamples, actualOutputLength)

            'If we are a 1 channel object, then we convert to a standard 2 channel version
            'Remember - read RAW file data to recorder.bin file in .mSyncronised, and then
            'finally convert each frame via .ConvertToPSB during FlushMLREC()
            If actualOutputLength > 0 AndAlso channelsOut = 1 Then

                'When reading into the StereoMix, don't forget that .nChannels = 2
                mCompress.SetFormatArray(PSqAUDIOCOMPRESS2Lib.FrequencyConstants.FQ_48_KHZ, channelsOut)
                ' Mono blocks are widened to stereo, so the caller always receives two channels of
                ' samples.
                mCompress.SetFormatPCM(PSqAUDIOCOMPRESS2Lib.FrequencyConstants.FQ_48_KHZ, PSqAUDIOCOMPRESS2Lib.ChannelsConstants.STEREO, PSqAUDIOCOMPRESS2Lib.BitsPerSampleConstants.BPS_16_BIT)
                mCompress.SetFormatArray(PSqAUDIOCOMPRESS2Lib.FrequencyConstants.FQ_48_KHZ, channelsOut)
                mCompress.InitEncoder(PSqAUDIOCOMPRESS2Lib.FormatTypeConstants.WAV)

                Dim arrCmp As Byte() = mCompress.EncodeArray(arrSamples)
                'Cast Back
                'source:array length is in units of bytes, target length units of shorts (2x bytes)
                Dim arrOut(arrCmp.Length / 2 - 1) As Short
                Buffer.BlockCopy(arrCmp, 0, arrOut, 0, arrCmp.Length)
                arrSamples = arrOut

                'The file stays as 2 channels wide
                actualOutputLength *= 2
                channelsOut = CInt(PSqAUDIOCOMPRESS2Lib.ChannelsConstants.STEREO)

            End If

        Catch ex As Exception
            'Trap, log and return no samples
            Append("Error reading Opus file " & mFilepath & " : " & ex.Message, DebugMode.Normal, DebugIndent.None)
            ReDim arrSamples(-1)
            actualOutputLength = 0
        End Try

        ' For mono input this is the doubled length of the widened array. For example, 48000 mono
        ' samples give 96000.
        Return actualOutputLength

    End Function

    ''' <summary>
    ''' Seeks to the next section of the file to be read (i.e. sets the internal file pointer)
    ''' </summary>
    ''' <param name="pcmSamples">Long value the seek pointer moves on the file (in of pcm samples)</param>
    ''' <returns>0 if successful</returns>
    ''' <remarks></remarks>
    Public Function SeekFile(ByVal pcmSamples As Long) As Integer Implements ILoggingAudioReader.SeekFile

        EnterMethod()

        Dim iStatus As Integer = -1

        Try
            iStatus = OpusApi.SeekFile(mApi, pcmSamples)
        Catch ex As Exception
            'Trap but take no action
        End Try

        ' Logs the status from OpusApi, or -1 if the call threw.
        ExitMethod("OpusApi.SeekFile returned: " & iStatus.ToString)

        Return iStatus

    End Function

#End Region


End Class
