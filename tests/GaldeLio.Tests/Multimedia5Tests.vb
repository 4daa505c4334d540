Imports System.IO
Imports GaldeLio.Multimedia5
Imports GaldeLio.OpusAudio

''' <summary>GaldeLio.Multimedia5's copy and Opus conversions, checked with 005's reader and Debian's tools.</summary>
Public Class Multimedia5Tests

  Private Shared Function TempPath() As String
    ' The converter writes to a path with no extension.
    Return Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)
  End Function

  ''' <summary>
  ''' ffprobe prints each requested value on its own line with no keys. The lines are joined with
  ''' commas, giving text such as "mp3,44100,2,320000". Friend lets other test classes use it.
  ''' </summary>
  Friend Shared Function Probe(file As String, entries As String) As String
    Dim psi As New ProcessStartInfo("ffprobe", $"-v error -show_entries {entries} -of default=noprint_wrappers=1:nokey=1 ""{file}""") With {.UseShellExecute = False, .RedirectStandardOutput = True}
    Using p = Process.Start(psi)
      Dim text = p.StandardOutput.ReadToEnd().Trim()
      p.WaitForExit()
      Return text.Replace(vbLf, ",")
    End Using
  End Function

  ''' <summary>
  ''' OpenFile must return 0. The whole file is read into 16-bit samples, and the file is closed
  ''' even when reading throws.
  ''' </summary>
  Private Shared Function ReadThroughNct(file As String) As Short()
    Dim reader As New NctAudioReader
    Assert.Equal(0, reader.OpenFile(file))
    Try
      Return ReadAll(reader)
    Finally
      reader.CloseFile()
    End Try
  End Function

  <Fact>
  Public Sub CopiesWavToMp3AsMixcloudAsks()
    Dim caf As New CopyAudioFile
    Dim parameters As New CopyAudioFile.CopyAudioFileParams
    ' Asks for a 44.1 kHz stereo MP3 at 320 kbps from a 48 kHz stereo WAV.
    parameters.DestinationFormat = New AudioFormat(AudioFormat.FormatTypeEnum.MP3, AudioFormat.SamplerateEnum.Fs_44_1, AudioFormat.ChannelsEnum.Stereo, AudioFormat.BitRateEnum.BR_320)
    Dim progress As New List(Of Single)
    AddHandler caf.AddAudioProgressEvent, Sub(percent As Single, ByRef cancel As Boolean) progress.Add(percent)
    Dim dest = TempPath()
    Try
      Assert.Equal(CopyAudioFile.CopyResultEnum.Success, caf.CopyAudioFile(AudioFile("pcm48s.wav"), dest, parameters, True))
      Assert.Equal("mp3,44100,2,320000", Probe(dest, "stream=codec_name,sample_rate,channels,bit_rate"))
      ' The last progress event reports 100 percent.
      Assert.Equal(100.0F, progress.Last())
      Dim samples = ReadThroughNct(dest)
      ' The length must fall between 99% and 105% of SineSeconds × 96000.
      Assert.InRange(samples.Length, SineSeconds * 96000 * 0.99, SineSeconds * 96000 * 1.05)
      ' Skips the first 48000 samples and measures the next 96000, which must be within 7% of
      ' SineRms.
      Assert.InRange(Rms(samples.Skip(48000).Take(96000)), SineRms * 0.93, SineRms * 1.07)
    Finally
      File.Delete(dest)
    End Try
  End Sub

  <Fact>
  Public Sub CopiesMp3ToImaAdpcmAtAnotherRateAndChannelCount()
    Dim caf As New CopyAudioFile
    Dim format As New AudioFormat With {.FormatType = AudioFormat.FormatTypeEnum.Wfx, .WavFormatTag = AudioFormat.WavFormatTagsEnum.WAVE_FORMAT_IMA_ADPCM,
      .BitsPerSample = 16, .Channels = 2, .SampleRate = 22050}
    Dim dest = TempPath()
    Try
      ' A 22050 Hz stereo IMA ADPCM WAV made from a mono 44.1 kHz MP3.
      Assert.Equal(CopyAudioFile.CopyResultEnum.Success, caf.CopyAudioFile(AudioFile("mp3_44m.mp3"), dest, New CopyAudioFile.CopyAudioFileParams With {.DestinationFormat = format}, True))
      Assert.Equal("adpcm_ima_wav,22050,2", Probe(dest, "stream=codec_name,sample_rate,channels"))
      ' sox decodes it to the samples 005's reader gives (up to rounding), of the right length and level.
      AudioTestFiles.Run(Path.GetTempPath(), $"sox -t wav {dest} -t wav -e signed-integer -b 16 {dest}.pcm.wav")
      Dim samples = ReadThroughNct(dest & ".pcm.wav")
      File.Delete(dest & ".pcm.wav")
      Dim direct = ReadThroughNct(dest)
      ' sox also decodes the silence that fills the last block; the reader stops at the fact chunk's length.
      Assert.InRange(direct.Length, samples.Length - 2 * 1017 * 96000 \ 22050, samples.Length)
      ' No sample may differ by more than 64 from sox's decoding.
      Assert.InRange(Enumerable.Range(0, direct.Length).Max(Function(i) Math.Abs(CInt(samples(i)) - direct(i))), 0, 64)
      Assert.InRange(samples.Length, SineSeconds * 96000 * 0.99, SineSeconds * 96000 * 1.05)
      Assert.InRange(Rms(samples.Skip(48000).Take(96000)), SineRms * 0.9, SineRms * 1.1)
    Finally
      File.Delete(dest)
    End Try
  End Sub

  <Fact>
  Public Sub CopiesWmaToPcmWavThroughFfmpeg()
    Dim caf As New CopyAudioFile
    ' Only the channels and rate are set; the probe confirms the output is 16-bit PCM.
    Dim format As New AudioFormat With {.Channels = 1, .SampleRate = 32000}
    Dim dest = TempPath()
    Try
      Assert.Equal(CopyAudioFile.CopyResultEnum.Success, caf.CopyAudioFile(AudioFile("wma48s.wma"), dest, New CopyAudioFile.CopyAudioFileParams With {.DestinationFormat = format}, True))
      Assert.Equal("pcm_s16le,32000,1", Probe(dest, "stream=codec_name,sample_rate,channels"))
      Dim samples = ReadThroughNct(dest)
      ' WMA's decoder leaves off part of its last 2048-sample frame.
      Assert.InRange(samples.Length, SineSeconds * 96000 * 0.97, SineSeconds * 96000 * 1.05)
      Assert.InRange(Rms(samples.Skip(48000).Take(96000)), SineRms * 0.9, SineRms * 1.1)
    Finally
      File.Delete(dest)
    End Try
  End Sub

  <Fact>
  Public Sub CancellingStopsTheCopyAndRemovesTheDestination()
    Dim caf As New CopyAudioFile
    ' Cancels on the first progress event.
    AddHandler caf.AddAudioProgressEvent, Sub(percent As Single, ByRef cancel As Boolean) cancel = True
    Dim dest = TempPath()
    Dim params As New CopyAudioFile.CopyAudioFileParams With {.DestinationFormat = New AudioFormat()}
    ' The copy returns Cancelled and leaves no destination file.
    Assert.Equal(CopyAudioFile.CopyResultEnum.Cancelled, caf.CopyAudioFile(AudioFile("pcm44m.wav"), dest, params, True))
    Assert.False(File.Exists(dest))
  End Sub

  <Fact>
  Public Sub CopyFailuresGiveTheConvertersCodes()
    Dim caf As New CopyAudioFile
    Dim wav As New CopyAudioFile.CopyAudioFileParams With {.DestinationFormat = New AudioFormat()}
    Dim dest = TempPath()
    ' Params without a DestinationFormat give NoDestFileFormat before the source is opened.
    Assert.Equal(CopyAudioFile.CopyResultEnum.NoDestFileFormat, caf.CopyAudioFile(AudioFile("pcm44m.wav"), dest, New CopyAudioFile.CopyAudioFileParams, True))
    Assert.Equal(CopyAudioFile.CopyResultEnum.InvalidSourceFile, caf.CopyAudioFile(AudioFile("missing.wav"), dest, wav, True))
    Assert.Equal(CopyAudioFile.CopyResultEnum.OpenSourceFileFail, caf.CopyAudioFile(AudioFile("corrupt.wav"), dest, wav, True))
    ' A format type of Encoded with nothing else set is refused as an invalid destination.
    Dim encoded As New CopyAudioFile.CopyAudioFileParams With {.DestinationFormat = New AudioFormat With {.FormatType = AudioFormat.FormatTypeEnum.Encoded}}
    Assert.Equal(CopyAudioFile.CopyResultEnum.InvalidDestinationFormat, caf.CopyAudioFile(AudioFile("pcm44m.wav"), dest, encoded, True))
    ' Cancelled has the same value as the converter's own return code, so the codes pass between
    ' them unchanged.
    Assert.Equal(CInt(GaldeLio.MLCore5.ConverterReturnCode.Cancelled), CInt(CopyAudioFile.CopyResultEnum.Cancelled))
    Assert.False(File.Exists(dest))
  End Sub

  <Fact>
  Public Sub EncodesWavToOpusAndDecodesItBack()
    Dim opus = TempPath() & ".opus"
    Dim wav = TempPath()
    Try
      ' 96 is the bit rate, which GetBitRate reads back as 94–98 kbps.
      Assert.True(New Multimedia5.OpusAudio.OpusFileEncoder().EncodeFile(AudioFile("pcm44m.wav"), opus, 2, 10, 96))
      ' opusinfo reads the new file.
      AudioTestFiles.Run(Path.GetTempPath(), $"opusinfo {opus}")
      Dim api = OpusApi.CreateApi()
      Assert.Equal(0, OpusApi.OpenFile(api, opus))
      Dim count As Long
      Dim kbps As Integer
      OpusApi.GetSampleCount(api, count)
      OpusApi.GetBitRate(api, kbps)
      OpusApi.DestroyApi(api)
      ' The sample count must be within 100 of SineSeconds × 48000.
      Assert.InRange(count, SineSeconds * 48000 - 100, SineSeconds * 48000 + 100)
      Assert.InRange(kbps, 94, 98)

      ' Decodes to a 48 kHz mono 16-bit PCM WAV.
      Assert.True(New Multimedia5.OpusAudio.OpusFileDecoder().DecodeFile(opus, wav, AudioFormat.FormatTypeEnum.Pcm, AudioFormat.SamplerateEnum.Fs48000Hz, 1, AudioFormat.BitRateEnum.Kbps128, AudioFormat.WavFormatTagsEnum.WAVE_FORMAT_PCM))
      Assert.Equal("pcm_s16le,48000,1", Probe(wav, "stream=codec_name,sample_rate,channels"))
      Dim samples = ReadThroughNct(wav)
      ' The decoded length must be within 10 of twice the encoder's sample count.
      Assert.InRange(samples.Length, count * 2 - 10, count * 2 + 10)
      Assert.InRange(Rms(samples.Skip(48000).Take(96000)), SineRms * 0.93, SineRms * 1.07)
    Finally
      File.Delete(opus)
      File.Delete(wav)
    End Try
  End Sub

  <Fact>
  Public Sub OpusEncoderAndDecoderReportFailure()
    Dim dest = TempPath()
    ' The encoder fails on a missing source and the decoder on corrupt Opus, and neither leaves a
    ' destination file behind.
    Assert.False(New Multimedia5.OpusAudio.OpusFileEncoder().EncodeFile(AudioFile("missing.wav"), dest, 2, 10, 64))
    Assert.False(New Multimedia5.OpusAudio.OpusFileDecoder().DecodeFile(AudioFile("corrupt.opus"), dest, AudioFormat.FormatTypeEnum.Wfx, AudioFormat.SamplerateEnum.Fs48000Hz, 2, AudioFormat.BitRateEnum.Kbps128, AudioFormat.WavFormatTagsEnum.WAVE_FORMAT_PCM))
    Assert.False(File.Exists(dest))
  End Sub
End Class
