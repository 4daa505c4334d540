Imports GaldeLio.OpusAudio

''' <summary>GaldeLio.OpusAudio.OpusApi on files made by opusenc.</summary>
Public Class OpusApiTests

  Private Shared Function ReadFrames(api As Integer, ByRef channels As Integer) As List(Of Short)
    Dim all As New List(Of Short)
    Dim buffer(4999) As Short
    Do
      Dim n = OpusApi.ReadFile(api, buffer, buffer.Length, channels)
      Assert.True(n >= 0, "ReadFile failed: " & n)
      If n = 0 Then Exit Do
      all.AddRange(buffer.Take(n * channels))
    Loop
    Return all
  End Function

  <Fact>
  Public Sub ReadsHeaderLengthBitRateAndAudio()
    Dim api = OpusApi.CreateApi()
    Try
      Assert.Equal(OpusApi.OpusErrorCodeEnum.NoError, CType(OpusApi.OpenFile(api, AudioFile("opus48s.opus")), OpusApi.OpusErrorCodeEnum))
      Dim header As New OpusApiHeader
      Assert.Equal(0, OpusApi.GetHeader(api, header))
      Assert.Equal(2, header.ChannelCount)
      Dim kbps As Integer
      Assert.Equal(0, OpusApi.GetBitRate(api, kbps))
      Assert.InRange(kbps, 40, 90)
      Dim count As Long
      Assert.Equal(0, OpusApi.GetSampleCount(api, count))
      Assert.Equal(SineSeconds * 48000L, count)

      Dim channels As Integer
      Dim all = ReadFrames(api, channels)
      Assert.Equal(2, channels)
      ' The pre-skip is dropped and the end trimmed to the granule position: exactly the encoded length.
      Assert.Equal(count * 2, all.Count)
      Assert.InRange(Rms(all.Skip(48000).Take(96000)), SineRms * 0.93, SineRms * 1.07)

      ' After a seek the audio matches the same place of a full read.
      Assert.Equal(0, OpusApi.SeekFile(api, 60000))
      Dim rest = ReadFrames(api, channels)
      Assert.Equal((count - 60000) * 2, rest.Count)
      Dim diff = Enumerable.Range(0, 2000).Max(Function(i) Math.Abs(CInt(rest(i)) - all(120000 + i)))
      Assert.InRange(diff, 0, 1500)
    Finally
      OpusApi.CloseFile(api)
      OpusApi.DestroyApi(api)
    End Try
  End Sub

  <Theory>
  <InlineData("missing.opus")>
  <InlineData("corrupt.opus")>
  <InlineData("pcm48s.wav")>
  Public Sub OpenFileFailsOnAMissingOrNonOpusFile(name As String)
    Dim api = OpusApi.CreateApi()
    Assert.NotEqual(0, OpusApi.OpenFile(api, AudioFile(name)))
    Dim channels As Integer
    Assert.True(OpusApi.ReadFile(api, New Short(99) {}, 100, channels) < 0)
    OpusApi.DestroyApi(api)
  End Sub
End Class
