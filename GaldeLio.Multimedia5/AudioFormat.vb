Namespace Multimedia5

  ''' <summary>
  ''' An audio file format: its type, WAVE format tag, sample rate, channels, bits per sample and bit rate.
  ''' </summary>
  Public Class AudioFormat

    ''' <summary>Wfx (Wav) is a file described by a WAVE format tag; Mpeg (MP3) is MPEG audio; Encoded is any other compressed file.</summary>
    Public Enum FormatTypeEnum
      Wfx = 1
      Wav = Wfx
      Pcm = Wfx
      Mpeg = 2
      MP3 = Mpeg
      Encoded = 3
    End Enum

    Public Enum WavFormatTagsEnum
      WAVE_FORMAT_PCM = &H1
      WAVE_FORMAT_IMA_ADPCM = &H11
      WAVE_FORMAT_MPEG = &H50
      WAVE_FORMAT_MPEGLAYER3 = &H55
      MPEG_Layer3 = WAVE_FORMAT_MPEGLAYER3
    End Enum

    ''' <summary>Sample rates in Hz.</summary>
    Public Enum SamplerateEnum
      Fs8000Hz = 8000
      Fs11025Hz = 11025
      Fs16000Hz = 16000
      Fs22050Hz = 22050
      Fs32000Hz = 32000
      Fs44100Hz = 44100
      Fs_44_1 = Fs44100Hz
      Fs48000Hz = 48000
      Fs_48 = Fs48000Hz
    End Enum

    ''' <summary>Bit rates in kbit/s.</summary>
    Public Enum BitRateEnum
      Kbps32 = 32
      Kbps48 = 48
      Kbps64 = 64
      Kbps96 = 96
      Kbps128 = 128
      Kbps160 = 160
      Kbps192 = 192
      Kbps256 = 256
      Kbps320 = 320
      BR_320 = Kbps320
    End Enum

    Public Enum ChannelsEnum
      Mono = 1
      Stereo = 2
    End Enum

    Public Property FormatType As FormatTypeEnum = FormatTypeEnum.Wfx
    Public Property WavFormatTag As WavFormatTagsEnum = WavFormatTagsEnum.WAVE_FORMAT_PCM
    Public Property SampleRate As SamplerateEnum = SamplerateEnum.Fs44100Hz
    Public Property Channels As ChannelsEnum = ChannelsEnum.Stereo
    Public Property BitsPerSample As Integer = 16
    ''' <summary>In kbit/s; used by MPEG output.</summary>
    Public Property BitRate As BitRateEnum = BitRateEnum.Kbps128

    Public Sub New()
    End Sub

    Public Sub New(formatType As FormatTypeEnum, sampleRate As SamplerateEnum, channels As ChannelsEnum, bitRate As BitRateEnum)
      Me.FormatType = formatType
      Me.SampleRate = sampleRate
      Me.Channels = channels
      Me.BitRate = bitRate
      If formatType = FormatTypeEnum.Mpeg Then WavFormatTag = WavFormatTagsEnum.MPEG_Layer3
    End Sub

    ''' <summary>
    ''' The format as the version 4 settings files store it: "type,tag,rate,channels,bits,kbps", in numbers.
    ''' Text that does not parse leaves the format unchanged.
    ''' </summary>
    Public Property LegacySerialisation As String
      Get
        Return String.Join(",", CInt(FormatType), CInt(WavFormatTag), CInt(SampleRate), CInt(Channels), BitsPerSample, CInt(BitRate))
      End Get
      Set(value As String)
        Dim parts = If(value, "").Split(","c)
        Dim n(5) As Integer
        If parts.Length <> 6 Then Return
        For i = 0 To 5
          If Not Integer.TryParse(parts(i).Trim, n(i)) Then Return
        Next
        FormatType = CType(n(0), FormatTypeEnum)
        WavFormatTag = CType(n(1), WavFormatTagsEnum)
        SampleRate = CType(n(2), SamplerateEnum)
        Channels = CType(n(3), ChannelsEnum)
        BitsPerSample = n(4)
        BitRate = CType(n(5), BitRateEnum)
      End Set
    End Property
  End Class
End Namespace
