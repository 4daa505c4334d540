Imports GaldeLio.OpusAudio

''' <summary>GaldeLio.OpusAudio.OpusApi as LogProcessor asks it for a file's format.</summary>
Public Class OpusApiTests

  <Fact>
  Public Sub GivesHeaderBitRateAndLengthAsLogProcessorReadsThem()
    ' The handle from CreateApi is passed to each later call, and the Finally block closes the
    ' file and destroys the handle even when an assertion fails.
    Dim api = OpusApi.CreateApi()
    Try
      Assert.Equal(OpusApi.OpusErrorCodeEnum.NoError, CType(OpusApi.OpenFile(api, AudioFile("opus48s.opus")), OpusApi.OpusErrorCodeEnum))
      Dim header As New OpusApiHeader
      Assert.Equal(0, OpusApi.GetHeader(api, header))
      Assert.Equal(2, header.ChannelCount)
      Dim kbps As Integer
      Assert.Equal(0, OpusApi.GetBitRate(api, kbps))
      ' The bit rate is checked only within 40 to 90 kbps, whereas the sample count below must
      ' match exactly.
      Assert.InRange(kbps, 40, 90)
      Dim count As Long
      Assert.Equal(0, OpusApi.GetSampleCount(api, count))
      ' At 48000 samples per second the count equals SineSeconds times 48000; the L suffix makes
      ' the multiplication Long.
      Assert.Equal(SineSeconds * 48000L, count)
    Finally
      OpusApi.CloseFile(api)
      OpusApi.DestroyApi(api)
    End Try
  End Sub
End Class
