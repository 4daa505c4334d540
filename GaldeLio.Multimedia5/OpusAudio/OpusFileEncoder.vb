Imports System.IO
Imports Concentus.Enums
Imports Concentus.Structs

Namespace Multimedia5.OpusAudio

  ''' <summary>Encodes an audio file (any WAV, or anything AudioSource reads) to an Ogg Opus file at 48 kHz.</summary>
  Public Class OpusFileEncoder

    Private Const FrameSize As Integer = 960 ' 20 ms at 48 kHz

    ''' <summary>Returns True when the Opus file was written; a failed one is deleted.</summary>
    Public Function EncodeFile(source As String, destination As String, channels As Integer, complexity As Integer, kbps As Integer) As Boolean
      Try
        Using input As New AudioSource(source)
          Dim converter = CopyAudioFile.Convert(input.Rate, input.Channels, 48000, channels)
          Dim encoder As New OpusEncoder(48000, channels, OpusApplication.OPUS_APPLICATION_AUDIO)
          encoder.Bitrate = kbps * 1000
          encoder.Complexity = Math.Max(0, Math.Min(10, complexity))
          ' Constant bit rate, so that the file's average bit rate is the one asked for.
          encoder.UseVBR = False
          Dim preSkip = encoder.Lookahead
          Using writer As New Global.GaldeLio.OpusAudio.OggOpusWriter(destination, channels, preSkip, input.Rate)
            Dim frame(FrameSize * channels - 1) As Short
            Dim packet(3999) As Byte
            Dim filled = 0
            Dim total As Long = 0
            Dim granule As Long = 0
            Dim finished = False
            Do
              Dim block = input.Read(input.Rate)
              Dim samples As Short()
              If block.Length > 0 Then
                samples = CopyAudioFile.ConvertBlock(converter, block)
                total += samples.Length \ channels
              Else
                ' Silence after the end, until the encoder's delay has come out as well.
                finished = True
                samples = New Short((total + preSkip - granule) * channels - filled - 1) {}
              End If
              Dim pos = 0
              Do While pos < samples.Length
                Dim take = Math.Min(frame.Length - filled, samples.Length - pos)
                Array.Copy(samples, pos, frame, filled, take)
                filled += take
                pos += take
                If filled = frame.Length OrElse (finished AndAlso pos = samples.Length) Then
                  If filled < frame.Length Then Array.Clear(frame, filled, frame.Length - filled)
                  Dim n = encoder.Encode(frame, 0, FrameSize, packet, 0, packet.Length)
                  Dim data(n - 1) As Byte
                  Array.Copy(packet, data, n)
                  granule += FrameSize
                  writer.WritePacket(data, granule)
                  filled = 0
                End If
              Loop
            Loop Until finished
            writer.Finish(total + preSkip)
          End Using
        End Using
        Return True
      Catch ex As Exception
        Try
          If File.Exists(destination) Then File.Delete(destination)
        Catch
        End Try
        Return False
      End Try
    End Function
  End Class
End Namespace
