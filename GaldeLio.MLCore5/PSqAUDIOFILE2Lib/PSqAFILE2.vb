' Defines constant sets and a COM-imported interface for reading and writing audio files. The
' enums cover sample rates in hertz, channel counts, bit depths, container and codec types, seek
' origins, open modes and error codes. IAudioFile2 takes these as typed parameters and reports
' them back through read-only properties such as Frequency and LastErrorNum.
Option Explicit On

Imports GaldeLio.MLCore5
Imports System.Runtime.InteropServices


Namespace Global.PSqAUDIOFILE2Lib

  ''' <summary>
  ''' Each value equals its bit depth, so a member can be used directly as a number of bits per
  ''' sample.
  ''' </summary>
  Public Enum BitsPerSampleConstants
    BPS_2_BIT = 2
    BPS_3_BIT = 3
    BPS_4_BIT = 4
    BPS_5_BIT = 5
    BPS_8_BIT = 8
    BPS_16_BIT = 16
    BPS_24_BIT = 24
    BPS_32_BIT = 32
  End Enum

  Public Enum ChannelsConstants
    MONO = 1
    STEREO = 2
  End Enum

  ''' <summary>
  ''' Success is zero and every failure code is negative, so a LastErrorNum result can be tested
  ''' against zero.
  ''' </summary>
  Public Enum ErrorConstants
    NOERRORS = 0
    BUSY = -10
    MEMORY = -11
    FORMATFILE = -12
    FORMATNOTSUPPORT = -13
    OUTDRIVER = -14
    INPDRIVER = -15
    MIXERDRIVER = -16
    ACMDRIVER = -17
    FILEACCESS = -18
    INVALIDOPERATION = -19
    INVALIDPARAM = -20
    ASPIDRIVER = -21
    CONTROLNOTINSTALLED = -22
    INDEXOUTOFRANGE = -23
    STREAM = -24
    UNEXPECTED = -40
  End Enum

  ''' <summary>
  ''' The numeric values do not follow declaration order: END_POS is 2 and BEGIN_POS is 3.
  ''' </summary>
  Public Enum FileSeekConstants
    CURRENT_POS = 1
    BEGIN_POS = 3
    END_POS = 2
  End Enum

  Public Enum FlagOpen
    READ = 1
    READWRITE = 2
  End Enum

  ''' <summary>
  ''' Declaration order differs from numeric order here, since WMA is 11 and MP2 is 12.
  ''' </summary>
  Public Enum FormatTypeConstants
    [DEFAULT] = 0
    WAV = 1
    MP3 = 2
    VOX = 3
    RAW = 4
    G726 = 5
    OGG = 6
    G721 = 7
    G723 = 8
    AVI = 9
    MPC = 10
    MP2 = 12
    WMA = 11
    G729 = 13
  End Enum

  ''' <summary>
  ''' Each value is the sample rate in hertz; for example, FQ_44_KHZ is 44100 and FQ_11_KHZ is
  ''' 11025.
  ''' </summary>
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


  <Guid("10C3B443-BD6E-4340-8C16-8A2CECA5D83A")> _
  <ComImport()> _
  Public Interface IAudioFile2

    <DispId(1)> _
    Sub OpenFile(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal fileName As String, _
           <[In]()> Optional ByVal FormatType As FormatTypeConstants = FormatTypeConstants.DEFAULT, _
           <[In]()> Optional ByVal FlagOpen As FlagOpen = PSqAUDIOFILE2Lib.FlagOpen.READ)
    <DispId(2)> _
    Sub CloseFile()
    <DispId(3)> _
    Sub CreateFile(<[In](), MarshalAs(UnmanagedType.BStr)> ByVal fileName As String, <[In]()> Optional ByVal FormatType As FormatTypeConstants = FormatTypeConstants.DEFAULT)
    <DispId(4)> _
    Sub WriteFile(<[In]()> ByRef PCMArray As Array)
    <DispId(5)> _
    Function ReadFile(<[In]()> ByVal nSamples As Integer) As Array
    <DispId(6)> _
    Function SeekFile(<[In]()> ByVal nSamples As Integer, <[In]()> Optional ByVal Origin As FileSeekConstants = FileSeekConstants.BEGIN_POS) As Integer
    ''' <summary>
    ''' The defaults here are 44.1 kHz stereo, unlike the 8 kHz mono defaults of SetFormatPCM below.
    ''' </summary>
    <DispId(9)> _
    Sub SetFormatArray(<[In]()> Optional ByVal Frequency As FrequencyConstants = FrequencyConstants.FQ_44_KHZ, _
         <[In]()> Optional ByVal nChannels As ChannelsConstants = ChannelsConstants.STEREO)
    <DispId(22)> _
    Sub SetFormatPCM(<[In]()> Optional ByVal Frequency As FrequencyConstants = FrequencyConstants.FQ_8_KHZ, _
         <[In]()> Optional ByVal nChannels As ChannelsConstants = ChannelsConstants.MONO, _
         <[In]()> Optional ByVal BitsPerSample As BitsPerSampleConstants = BitsPerSampleConstants.BPS_16_BIT)
    <DispId(51)> ReadOnly Property Frequency() As FrequencyConstants
    <DispId(52)> ReadOnly Property Status() As Short
    <DispId(53)> ReadOnly Property nChannels() As ChannelsConstants
    <DispId(56)> ReadOnly Property Bitrate() As Integer
    <DispId(57)> ReadOnly Property Duration() As Integer
    <DispId(58)> ReadOnly Property LastErrorNum() As ErrorConstants
    <DispId(61)> ReadOnly Property FormatTag() As Integer
  End Interface
End Namespace
