Imports System.IO
Imports PSqAUDIOCOMPRESS2Lib

Namespace Multimedia5

  ''' <summary>
  ''' Copies an audio file into another format: it decodes the source, converts it to the destination's
  ''' sample rate and channels, and writes a PCM WAV, an IMA ADPCM WAV or an MP3 file.
  ''' </summary>
  Public Class CopyAudioFile

    ''' <summary>Success is 0; the failures are the converter's negative return codes.</summary>
    Public Enum CopyResultEnum
      Success = 0
      InvalidSourceFile = -1
      InvalidDestFile = -2
      InvalidSamplerate = -3
      InvalidChannels = -4
      OpenSourceFileFail = -5
      InvalidStartTime = -6
      InvalidEndTime = -7
      StartLaterThanEnd = -8
      InitCompressionFail = -9
      OpenDestFileFail = -10
      NoDestFileFormat = -11
      InvalidDestinationFormat = -12
      InvalidRetainTime = -13
      Cancelled = -14
      DelExistingDestFileFail = -15
    End Enum

    Public Class CopyAudioFileParams
      ''' <summary>The format to write. A SampleRate or Channels of 0 keeps the source's.</summary>
      Public Property DestinationFormat As AudioFormat
    End Class

    ''' <summary>Raised after each second of audio written; setting cancel stops the copy and deletes the destination.</summary>
    Public Event AddAudioProgressEvent(percentComplete As Single, ByRef cancel As Boolean)

    Public Function CopyAudioFile(source As String, destination As String, params As CopyAudioFileParams, silent As Boolean) As CopyResultEnum
      Dim format = params?.DestinationFormat
      If format Is Nothing Then Return CopyResultEnum.NoDestFileFormat
      If String.IsNullOrEmpty(source) OrElse Not File.Exists(source) Then Return CopyResultEnum.InvalidSourceFile
      If String.IsNullOrEmpty(destination) Then Return CopyResultEnum.InvalidDestFile
      If Not AudioFileWriter.CanWrite(format) Then Return CopyResultEnum.InvalidDestinationFormat

      Dim input As AudioSource
      Try
        input = New AudioSource(source)
      Catch ex As Exception
        Return CopyResultEnum.OpenSourceFileFail
      End Try
      Using input
        Dim rate = If(format.SampleRate > 0, CInt(format.SampleRate), input.Rate)
        Dim channels = If(format.Channels > 0, CInt(format.Channels), input.Channels)
        If channels < 1 OrElse channels > 2 Then Return CopyResultEnum.InvalidChannels
        If rate < 8000 OrElse rate > 96000 Then Return CopyResultEnum.InvalidSamplerate
        Try
          If File.Exists(destination) Then File.Delete(destination)
        Catch ex As Exception
          Return CopyResultEnum.DelExistingDestFileFail
        End Try

        Dim converter = Convert(input.Rate, input.Channels, rate, channels)
        Dim writer As AudioFileWriter
        Try
          writer = New AudioFileWriter(destination, format, rate, channels)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
          Return CopyResultEnum.OpenDestFileFail
        Catch ex As Exception
          Return CopyResultEnum.InitCompressionFail
        End Try

        Dim done As Long
        Do
          Dim block = input.Read(input.Rate)
          If block.Length = 0 Then Exit Do
          Dim samples = ConvertBlock(converter, block)
          writer.Write(samples, samples.Length)
          done += block.Length \ input.Channels
          Dim cancel As Boolean
          RaiseEvent AddAudioProgressEvent(CSng(Math.Min(100, done * 100.0 / Math.Max(1, input.Frames))), cancel)
          If cancel Then
            writer.Dispose()
            File.Delete(destination)
            Return CopyResultEnum.Cancelled
          End If
        Loop
        writer.Finish()
      End Using
      Return CopyResultEnum.Success
    End Function

    ''' <summary>A converter from one rate and channel count to another.</summary>
    Friend Shared Function Convert(inRate As Integer, inChannels As Integer, outRate As Integer, outChannels As Integer) As AudioCompress2
      Dim c As New AudioCompress2
      c.SetFormatArray(inRate, inChannels)
      c.SetFormatPCM(outRate, outChannels, BitsPerSampleConstants.BPS_16_BIT)
      c.InitEncoder(FormatTypeConstants.WAV)
      Return c
    End Function

    Friend Shared Function ConvertBlock(converter As AudioCompress2, block As Short()) As Short()
      Dim bytes = DirectCast(converter.EncodeArray(block), Byte())
      Dim samples(bytes.Length \ 2 - 1) As Short
      Buffer.BlockCopy(bytes, 0, samples, 0, bytes.Length)
      Return samples
    End Function
  End Class
End Namespace
