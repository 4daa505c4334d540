Imports System.IO

''' <summary>
''' Audio that the tests make with Debian's sox, lame and opusenc: a 2-second 440 Hz sine at half of
''' full scale, whose RMS level is 0.5 / √2 of full scale.
''' </summary>
Public Module AudioTestFiles

  Public Const SineSeconds As Integer = 2
  Public Const SineRms As Double = 0.5 / 1.4142135623730951 * 32768

  Private ReadOnly mFolder As New Lazy(Of String)(AddressOf MakeFiles)

  Public Function AudioFile(name As String) As String
    Return Path.Combine(mFolder.Value, name)
  End Function

  Private Function MakeFiles() As String
    Dim folder = Path.Combine(Path.GetTempPath(), "galdelio-audio-" & Guid.NewGuid.ToString("N"))
    Directory.CreateDirectory(folder)
    Dim sine = $"synth {SineSeconds} sine 440 vol 0.5"
    Run(folder, $"sox -n -r 44100 -c 1 -b 16 pcm44m.wav {sine}")
    Run(folder, $"sox -n -r 48000 -c 2 -b 16 pcm48s.wav {sine}")
    Run(folder, $"sox -n -r 44100 -c 1 -e ima-adpcm adpcm44m.wav {sine}")
    Run(folder, "lame --quiet -b 128 pcm44m.wav mp3_44m.mp3")
    Run(folder, "opusenc --quiet --bitrate 64 pcm48s.wav opus48s.opus")
    Run(folder, "opusenc --quiet --bitrate 32 pcm44m.wav opus44m.opus")
    File.WriteAllBytes(Path.Combine(folder, "corrupt.wav"), Enumerable.Range(0, 4000).Select(Function(i) CByte((i * 7919) Mod 251)).ToArray())
    File.WriteAllBytes(Path.Combine(folder, "corrupt.opus"), File.ReadAllBytes(Path.Combine(folder, "corrupt.wav")))
    Return folder
  End Function

  Public Sub Run(folder As String, command As String)
    Dim psi As New ProcessStartInfo("/bin/sh", "-c """ & command & """") With {.WorkingDirectory = folder, .UseShellExecute = False, .RedirectStandardError = True}
    Using p = Process.Start(psi)
      Dim err = p.StandardError.ReadToEnd()
      p.WaitForExit()
      If p.ExitCode <> 0 Then Throw New InvalidOperationException(command & ": " & err)
    End Using
  End Sub

  ''' <summary>Reads a reader to its end, as LoggingCompiler does.</summary>
  Public Function ReadAll(reader As ILoggingAudioReader) As Short()
    Dim all As New List(Of Short)
    Dim buffer(48000 * 2 - 1) As Short
    Dim channels As Integer
    Do
      Dim n = reader.ReadFile(buffer, channels)
      If n <= 0 Then Exit Do
      all.AddRange(buffer.Take(n))
    Loop
    Return all.ToArray()
  End Function

  Public Function Rms(samples As IEnumerable(Of Short)) As Double
    Return Math.Sqrt(samples.Average(Function(s) CDbl(s) * s))
  End Function
End Module
