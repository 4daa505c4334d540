' Stand-in for the COM class PSqAUDIOCOMPRESS2Lib.AudioCompress2 of the PSq audio compression
' component, which is not to be had here, with its type library's own copies of the enums that its
' callers name. It converts 16-bit PCM arrays to another rate (NAudio's managed WDL resampler, which
' keeps its state from one call to the next) and between mono and stereo.
Imports NAudio.Dsp

Namespace PSqAUDIOCOMPRESS2Lib

  Public Enum BitsPerSampleConstants
    BPS_8_BIT = 8
    BPS_16_BIT = 16
  End Enum

  Public Enum ChannelsConstants
    MONO = 1
    STEREO = 2
  End Enum

  Public Enum FormatTypeConstants
    [DEFAULT] = 0
    WAV = 1
  End Enum

  Public Enum FrequencyConstants
    FQ_96_KHZ = 96000
    FQ_88_KHZ = 88200
    FQ_48_KHZ = 48000
    FQ_44_KHZ = 44100
    FQ_32_KHZ = 32000
    FQ_24_KHZ = 24000
    FQ_22_KHZ = 22050
    FQ_16_KHZ = 16000
    FQ_12_KHZ = 12000
    FQ_11_KHZ = 11025
    FQ_8_KHZ = 8000
    FQ_6_KHZ = 6000
  End Enum

  Public Class AudioCompress2
    Implements IAudioCompress2

    Private mInRate As Integer = FrequencyConstants.FQ_44_KHZ
    Private mInChannels As Integer = ChannelsConstants.STEREO
    Private mOutRate As Integer = FrequencyConstants.FQ_8_KHZ
    Private mOutChannels As Integer = ChannelsConstants.MONO
    Private mResampler As WdlResampler

    Public Sub SetFormatArray(Frequency As FrequencyConstants, Channels As ChannelsConstants) Implements IAudioCompress2.SetFormatArray
      mInRate = Frequency
      mInChannels = Channels
    End Sub

    Public Sub SetFormatPCM(Optional Frequency As FrequencyConstants = FrequencyConstants.FQ_8_KHZ, Optional nChannels As ChannelsConstants = ChannelsConstants.MONO, Optional BitsPerSample As BitsPerSampleConstants = BitsPerSampleConstants.BPS_16_BIT) Implements IAudioCompress2.SetFormatPCM
      If BitsPerSample <> BitsPerSampleConstants.BPS_16_BIT Then Throw New Runtime.InteropServices.COMException("Only 16-bit PCM is produced")
      mOutRate = Frequency
      mOutChannels = nChannels
    End Sub

    ''' <summary>Starts a new conversion from the array format to the PCM format; returns 0.</summary>
    Public Function InitEncoder(type As FormatTypeConstants) As Integer Implements IAudioCompress2.InitEncoder
      If type <> FormatTypeConstants.WAV Then Throw New Runtime.InteropServices.COMException("Only WAV output is supported")
      If mInRate <= 0 OrElse mOutRate <= 0 OrElse mInChannels < 1 OrElse mInChannels > 2 OrElse mOutChannels < 1 OrElse mOutChannels > 2 Then
        Throw New Runtime.InteropServices.COMException("Invalid format")
      End If
      mResampler = Nothing
      If mInRate <> mOutRate Then
        mResampler = New WdlResampler()
        mResampler.SetMode(True, 2, False, 64, 32)
        mResampler.SetFilterParms(0.693F, 0.707F)
        mResampler.SetFeedMode(True)
        mResampler.SetRates(mInRate, mOutRate)
      End If
      Return 0
    End Function

    ''' <summary>Converts interleaved 16-bit samples; returns the converted samples as little-endian bytes.</summary>
    Public Function EncodeArray(ByRef PCMArray As Array) As Array Implements IAudioCompress2.EncodeArray
      Dim input = DirectCast(PCMArray, Short())
      Dim frames = input.Length \ mInChannels
      Dim mapped(frames * mOutChannels - 1) As Single
      For f = 0 To frames - 1
        If mInChannels = mOutChannels Then
          For c = 0 To mOutChannels - 1
            mapped(f * mOutChannels + c) = input(f * mInChannels + c)
          Next
        ElseIf mInChannels = 1 Then
          mapped(f * 2) = input(f)
          mapped(f * 2 + 1) = input(f)
        Else
          mapped(f) = (CSng(input(f * 2)) + input(f * 2 + 1)) / 2
        End If
      Next

      Dim output = mapped
      If mResampler IsNot Nothing AndAlso frames > 0 Then
        Dim inBuffer As Single() = Nothing
        Dim inOffset As Integer
        Dim needed = mResampler.ResamplePrepare(frames, mOutChannels, inBuffer, inOffset)
        Array.Copy(mapped, 0, inBuffer, inOffset, needed * mOutChannels)
        Dim capacity = CInt(CLng(frames) * mOutRate \ mInRate) + 16
        Dim resampled(capacity * mOutChannels - 1) As Single
        Dim made = mResampler.ResampleOut(resampled, 0, needed, capacity, mOutChannels)
        ReDim Preserve resampled(made * mOutChannels - 1)
        output = resampled
      End If

      Dim result(output.Length * 2 - 1) As Byte
      For i = 0 To output.Length - 1
        Dim v = CShort(Math.Max(-32768, Math.Min(32767, Math.Round(output(i)))))
        result(i * 2) = CByte(v And &HFF)
        result(i * 2 + 1) = CByte((v >> 8) And &HFF)
      Next
      Return result
    End Function
  End Class
End Namespace
