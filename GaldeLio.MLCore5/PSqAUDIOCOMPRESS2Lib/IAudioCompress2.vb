' Declares a COM-imported audio encoding interface that is identified by its GUID, binds each
' member by DispId and reuses the format enums from PSqAUDIOFILE2Lib.
Option Explicit On

Imports GaldeLio.MLCore5
Imports System.Runtime.InteropServices
Imports PSqAUDIOFILE2Lib


Namespace Global.PSqAUDIOCOMPRESS2Lib

  <Guid("6D2A4779-33E2-4B81-9A10-E93027CC0276")> _
  <ComImport()> _
  Public Interface IAudioCompress2

    <DispId(1)> _
    Sub SetFormatArray(<[In]()> ByVal Frequency As FrequencyConstants, _
         <[In]()> ByVal Channels As ChannelsConstants)
    <DispId(3)> _
    Function InitEncoder(<[In]()> ByVal type As FormatTypeConstants) As Integer
    <DispId(4)> _
    Function EncodeArray(<[In]()> ByRef PCMArray As Array) As Array
    ''' <summary>
    ''' When arguments are omitted, the defaults give 8 kHz, mono and 16-bit samples.
    ''' </summary>
    <DispId(21)> _
    Sub SetFormatPCM(<[In]()> Optional ByVal Frequency As FrequencyConstants = FrequencyConstants.FQ_8_KHZ, _
         <[In]()> Optional ByVal nChannels As ChannelsConstants = ChannelsConstants.MONO, _
         <[In]()> Optional ByVal BitsPerSample As BitsPerSampleConstants = BitsPerSampleConstants.BPS_16_BIT)
  End Interface
End Namespace
