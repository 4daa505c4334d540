''' <summary>
''' 005's audio readers deliver 48 kHz stereo from each recorded format, seek, and fail on a missing
''' or corrupt file with the status their callers check.
''' </summary>
Public Class AudioReaderTests

  <Theory>
  <InlineData("pcm44m.wav", 0.005)>
  <InlineData("pcm48s.wav", 0)>
  <InlineData("adpcm44m.wav", 0.005)>
  <InlineData("mp3_44m.mp3", 0.05)>
  Public Sub NctAudioReaderGives48kStereoOfTheRightLengthAndLevel(name As String, tolerance As Double)
    Dim reader As New NctAudioReader
    Assert.Equal(0, reader.OpenFile(AudioFile(name)))
    Dim samples = ReadAll(reader)
    reader.CloseFile()

    Dim expected = SineSeconds * 48000 * 2
    Assert.InRange(samples.Length, expected * (1 - tolerance) - 1, expected * (1 + tolerance) + 1)
    Dim middle = samples.Skip(expected \ 4).Take(expected \ 2).ToArray()
    Assert.InRange(Rms(middle), SineRms * 0.93, SineRms * 1.07)
    ' Both channels carry the sine.
    Assert.InRange(Rms(middle.Where(Function(s, i) i Mod 2 = 1)), SineRms * 0.93, SineRms * 1.07)
  End Sub

  <Theory>
  <InlineData("pcm44m.wav")>
  <InlineData("adpcm44m.wav")>
  <InlineData("mp3_44m.mp3")>
  Public Sub NctAudioReaderSeeksInTheFilesOwnFrames(name As String)
    Dim reader As New NctAudioReader
    Assert.Equal(0, reader.OpenFile(AudioFile(name)))
    Assert.Equal(TimeSpan.FromSeconds(SineSeconds).TotalSeconds, reader.Duration.TotalSeconds, 1)
    ' LoggingCompiler seeks by seconds × Frequency.
    Assert.Equal(0, reader.SeekFile(CLng(1.5 * reader.Frequency)))
    Dim rest = ReadAll(reader)
    Assert.InRange(rest.Length, 0.5 * 48000 * 2 * 0.9, 0.5 * 48000 * 2 * 1.1)
  End Sub

  <Theory>
  <InlineData("opus48s.opus")>
  <InlineData("opus44m.opus")>
  Public Sub OpusAudioReaderGives48kStereoOfTheExactLengthAndLevel(name As String)
    Dim reader As New OpusAudioReader
    Assert.Equal(0, reader.OpenFile(AudioFile(name)))
    Assert.Equal(SineSeconds, reader.Duration.TotalSeconds)
    Dim samples = ReadAll(reader)
    Assert.Equal(SineSeconds * 48000 * 2, samples.Length)
    Dim middle = samples.Skip(48000).Take(96000).ToArray()
    Assert.InRange(Rms(middle), SineRms * 0.93, SineRms * 1.07)
    Assert.InRange(Rms(middle.Where(Function(s, i) i Mod 2 = 1)), SineRms * 0.93, SineRms * 1.07)

    ' After a seek the audio matches the same place of the full read.
    Assert.Equal(0, reader.SeekFile(60000))
    Dim rest = ReadAll(reader)
    Assert.Equal((SineSeconds * 48000 - 60000) * 2, rest.Length)
    Assert.InRange(Enumerable.Range(0, 2000).Max(Function(i) Math.Abs(CInt(rest(i)) - samples(120000 + i))), 0, 1500)
    reader.CloseFile()
    reader.Close()
  End Sub

  <Theory>
  <InlineData("missing.wav")>
  <InlineData("corrupt.wav")>
  <InlineData("missing.opus")>
  <InlineData("corrupt.opus")>
  Public Sub ReadersFailOnAMissingOrCorruptFile(name As String)
    Dim reader As ILoggingAudioReader = If(name.EndsWith(".opus"), New OpusAudioReader, DirectCast(New NctAudioReader, ILoggingAudioReader))
    ' LoggingCompiler skips any item whose OpenFile is not 0.
    Assert.NotEqual(0, reader.OpenFile(AudioFile(name)))
    Dim samples(99) As Short
    Assert.True(reader.ReadFile(samples, 0) <= 0)
  End Sub
End Class
