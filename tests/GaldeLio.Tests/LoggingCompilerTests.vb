Imports System.IO

''' <summary>LoggingCompiler joins logged segments of each format into one PCM WAV, as Listen Again runs it.</summary>
Public Class LoggingCompilerTests

  ''' <summary>
  ''' The engine item plays length seconds of the file starting at offset. Its time range covers the
  ''' same span from start, so a test can widen the range separately.
  ''' </summary>
  Private Shared Function Item(file As String, start As Date, offset As Double, length As Double) As LoggingCompiler.CompilationItem
    Dim engineItem As New EngineItem With {.Filename = AudioFile(file), .FileOffset = TimeSpan.FromSeconds(offset), .AudioLength = TimeSpan.FromSeconds(length),
      .StartTimeUTC = start, .EndTimeUTC = start.AddSeconds(length)}
    Return New LoggingCompiler.CompilationItem With {.CompileEngineItem = engineItem,
      .TimeRange = New CompilationTimeRange With {.StartTime = start, .EndTime = start.AddSeconds(length)}}
  End Function

  ''' <summary>
  ''' The compile window runs from start for the given number of seconds. The output goes to a
  ''' GUID-named WAV in the temp folder, initialised at the given rate with 2 channels.
  ''' </summary>
  Private Shared Function NewCompiler(start As Date, seconds As Double, outputFrequency As Integer) As LoggingCompiler
    Dim compiler As New LoggingCompiler With {.LogInfo = New LogConnectionInfo With {.LogName = "studio"}, .StartTimeUtc = start, .EndTimeUtc = start.AddSeconds(seconds),
      .TempFilename = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & ".wav")}
    Assert.True(compiler.Initialise(outputFrequency, 2))
    Return compiler
  End Function

  <Fact>
  Public Sub ACancelledRunStillReportsAndReleasesStopAsync()
    Dim start = New Date(2026, 1, 1, 10, 0, 0, DateTimeKind.Utc)
    Using compiler = NewCompiler(start, 4, 44100)
      Try
        compiler.Items.Add(Item("pcm48s.wav", start, 0, 2))
        compiler.Items.Add(Item("mp3_44m.mp3", start.AddSeconds(2), 0, 2))
        Dim stopping As Task(Of Boolean) = Nothing
        ' Only the first progress update calls StopAsync. If no update were raised, stopping would
        ' stay Nothing and the Wait below would throw.
        AddHandler compiler.ProgressUpdate, Sub(sender, e) If stopping Is Nothing Then stopping = compiler.StopAsync()
        Dim ran As Boolean
        ' Record.Exception catches any exception from Run, so the Wait on stopping still happens
        ' before the failure is checked.
        Dim failure = Record.Exception(Sub() ran = compiler.Run())
        ' Released also when the run fails.
        Assert.True(stopping.Wait(5000))
        Assert.Null(failure)
        Assert.True(ran)
        ' The first item compiled before the stop took effect; the second did not, and the report
        ' mentions the missing audio.
        Assert.Equal({True, False}, compiler.Items.Select(Function(i) i.DidCompile))
        Assert.Contains("of audio missing", compiler.CompilationReport)
      Finally
        ' Terminate runs even when an assertion fails, before the Using block disposes the
        ' compiler.
        compiler.Terminate()
      End Try
    End Using
  End Sub

  <Fact>
  Public Sub AnUnreadablePreviewFallsBackToTheFullFileInItsOwnFormat()
    Dim start = New Date(2026, 1, 1, 10, 0, 0, DateTimeKind.Utc)
    Using compiler = NewCompiler(start, 2, 48000)
      Try
        compiler.UsePreviewAudio = True
        compiler.Items.Add(Item("pcm48s.wav", start, 0, 2))
        ' The preview points at an unreadable Opus file while UsePreviewAudio is on. The item
        ' still compiles from its full WAV, which gives the whole 2 seconds.
        compiler.Items(0).CompileEngineItem.PreviewFilename = AudioFile("corrupt.opus")
        Assert.True(compiler.Run())

        Assert.True(compiler.Items(0).DidCompile)
        ' The 2-second check is compared to one decimal place.
        Assert.Equal(2, compiler.Items(0).SecondsCompiled, 1)
      Finally
        compiler.Terminate()
      End Try
    End Using
  End Sub

  <Fact>
  Public Sub CompilesOpusMp3AndSkipsAMissingSegment()
    Dim start = New Date(2026, 1, 1, 10, 0, 0, DateTimeKind.Utc)
    Dim errors As New List(Of String)
    Using compiler As New LoggingCompiler
      AddHandler compiler.OnError, Sub(sender, e) errors.Add(e.Info)
      compiler.LogInfo = New LogConnectionInfo With {.LogName = "studio"}
      compiler.TempFilename = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & ".wav")
      compiler.StartTimeUtc = start
      compiler.EndTimeUtc = start.AddSeconds(3.5)
      Try
        Assert.True(compiler.Initialise(44100, 2))
        ' Plays 1.5 s of the Opus file from 0.5 s in, while its time range is widened to the
        ' 3.5-second window's end.
        compiler.Items.Add(Item("opus48s.opus", start, 0.5, 1.5))
        compiler.Items(0).TimeRange.EndTime = start.AddSeconds(3.5)
        ' The missing file gives exactly one OnError and leaves DidCompile False, without stopping
        ' the run.
        compiler.Items.Add(Item("missing.wav", start.AddSeconds(1.5), 0, 1))
        compiler.Items.Add(Item("mp3_44m.mp3", start.AddSeconds(1.5), 0, 2))
        Assert.True(compiler.Run())

        Assert.Equal({True, False, True}, compiler.Items.Select(Function(i) i.DidCompile))
        Assert.Single(errors)
        ' Run sets the third item's position in its file, which comes out at 1.5 s to one decimal
        ' place.
        Assert.Equal(1.5, compiler.Items(2).TimeRange.PositionInFile.TotalSeconds, 1)
        ' sox reads the WAV that AudioFile2 wrote: its header gives the rate, channels and length.
        Dim info = Path.ChangeExtension(compiler.TempFilename, ".txt")
        ' soxi prints the rate, the channel count and the duration in seconds, one per line, into
        ' the info file.
        AudioTestFiles.Run(Path.GetTempPath(), $"(soxi -r {compiler.TempFilename}; soxi -c {compiler.TempFilename}; soxi -D {compiler.TempFilename}) > {info}")
        Dim values = File.ReadAllLines(info)
        File.Delete(info)
        Assert.Equal("44100", values(0))
        Assert.Equal("2", values(1))
        ' Invariant culture parses the dotted decimal soxi prints; the length must be within 0.1 s
        ' of the 3.5-second window.
        Assert.InRange(Double.Parse(values(2), Globalization.CultureInfo.InvariantCulture), 3.4, 3.6)
      Finally
        compiler.Terminate()
      End Try
      ' Terminate deletes the temporary output WAV.
      Assert.False(File.Exists(compiler.TempFilename))
    End Using
  End Sub
End Class
