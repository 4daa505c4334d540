Imports System.IO
Imports GaldeLio.OpusAudio

Namespace Multimedia5.OpusAudio

  ''' <summary>Decodes an Ogg Opus file to a PCM WAV, an IMA ADPCM WAV or an MP3 file.</summary>
  Public Class OpusFileDecoder

    ''' <summary>Returns True when the destination was written; a failed one is deleted.</summary>
    Public Function DecodeFile(source As String, destination As String, formatType As AudioFormat.FormatTypeEnum, sampleRate As AudioFormat.SamplerateEnum,
                               channels As Integer, bitRate As AudioFormat.BitRateEnum, wavFormatTag As AudioFormat.WavFormatTagsEnum) As Boolean
      Dim format As New AudioFormat(formatType, sampleRate, CType(channels, AudioFormat.ChannelsEnum), bitRate) With {.WavFormatTag = wavFormatTag}
      ' An Mpeg destination always gets the MP3 tag, whatever wavFormatTag was passed.
      If formatType = AudioFormat.FormatTypeEnum.Mpeg Then format.WavFormatTag = AudioFormat.WavFormatTagsEnum.MPEG_Layer3
      ' Rejected formats or channel counts return before any handle is created or file touched.
      If Not AudioFileWriter.CanWrite(format) OrElse channels < 1 OrElse channels > 2 Then Return False
      Dim api = OpusApi.CreateApi()
      Try
        If OpusApi.OpenFile(api, source) <> OpusApi.OpusErrorCodeEnum.NoError Then Return False
        Dim header As New OpusApiHeader
        OpusApi.GetHeader(api, header)
        ' Opus always decodes at 48 kHz in the file's own channel count, so the converter maps
        ' from that to the requested rate and channels.
        Dim converter = CopyAudioFile.Convert(48000, header.ChannelCount, sampleRate, channels)
        Using writer As New AudioFileWriter(destination, format, sampleRate, channels)
          ' One second of 48 kHz audio: for stereo, 96000 samples, so each read gives at most
          ' 48000 frames.
          Dim buffer(48000 * header.ChannelCount - 1) As Short
          Dim fileChannels As Integer
          Do
            Dim frames = OpusApi.ReadFile(api, buffer, buffer.Length, fileChannels)
            ' A negative result is an error code; throwing sends it to the catch, which deletes
            ' the partial destination.
            If frames < 0 Then Throw New InvalidDataException("Opus decoding failed: " & frames)
            If frames = 0 Then Exit Do
            ' ReadFile counts frames, so a last short read of 1000 stereo frames yields a
            ' 2000-sample block; only the filled part is converted.
            Dim block(frames * fileChannels - 1) As Short
            Array.Copy(buffer, block, block.Length)
            Dim samples = CopyAudioFile.ConvertBlock(converter, block)
            writer.Write(samples, samples.Length)
          Loop
          writer.Finish()
        End Using
        Return True
      Catch ex As Exception
        Try
          ' A failed delete is ignored so False is still returned.
          If File.Exists(destination) Then File.Delete(destination)
        Catch
        End Try
        Return False
      Finally
        ' Runs on every exit, including the early False after a failed open.
        OpusApi.CloseFile(api)
        OpusApi.DestroyApi(api)
      End Try
    End Function
  End Class
End Namespace
