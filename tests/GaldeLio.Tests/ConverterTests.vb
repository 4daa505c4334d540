Imports System.Globalization
Imports System.IO

''' <summary>
''' 003's converter, MLConverter5.exe, started as its callers start it: /JOB="file" with a job file of
''' the keys FileConverter writes, run from the suite's output folder beside MLConverterCore5.dll.
''' </summary>
Public Class ConverterTests
  Implements IDisposable

  ''' <summary>
  ''' The path climbs five levels from the test output folder, then takes bin and the name of the
  ''' output folder's parent: for repo/tests/GaldeLio.Tests/bin/X/Y/ it gives repo/bin/X.
  ''' </summary>
  Private Shared ReadOnly SuiteFolder As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "bin", New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent.Name))
  Private Shared ReadOnly ConverterExe As String = Path.Combine(SuiteFolder, "MLConverter5.exe")
  Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), "GaldeLioConverter-" & Guid.NewGuid().ToString("N"))
  ''' <summary>
  ''' The job path is fixed per instance, so the tests can check afterwards that the converter
  ''' removed it.
  ''' </summary>
  Private ReadOnly _Job As String = Path.Combine(_Folder, "test.job")

  ''' <summary>
  ''' Both copies must survive every job in EndsJobWithExitCode, whatever its exit code.
  ''' </summary>
  Public Sub New()
    Directory.CreateDirectory(_Folder)
    File.Copy(AudioFile("pcm44m.wav"), Path.Combine(_Folder, "in.wav"))
    File.Copy(AudioFile("corrupt.wav"), Path.Combine(_Folder, "corrupt.wav"))
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Directory.Delete(_Folder, True)
  End Sub

  ''' <summary>
  ''' The process is started directly, not through the shell; a run longer than two minutes fails
  ''' the assertion instead of hanging the suite.
  ''' </summary>
  Private Shared Function Run(arguments As String, Optional exe As String = Nothing) As Integer
    Using p = Process.Start(New ProcessStartInfo(If(exe, ConverterExe), arguments) With {.UseShellExecute = False})
      Assert.True(p.WaitForExit(120000))
      Return p.ExitCode
    End Using
  End Function

  ''' <summary>Writes the job: lines parted by "|", with {0} standing for the test's folder.</summary>
  Private Function RunJob(job As String, Optional exe As String = Nothing) As Integer
    ' Each "|" becomes a line break, and String.Format then puts the folder in place of {0}, so
    ' "Source={0}/in.wav" points into this test's folder; any literal brace in a job would need
    ' doubling.
    File.WriteAllText(_Job, String.Format(job.Replace("|", vbLf), _Folder))
    Return Run($"/JOB=""{_Job}""", exe)
  End Function

  <Theory>
  <InlineData("pcm44m.wav", "1|44100|1", "1|48000|2|0", "pcm_s16le,48000,2", True, True)>
  <InlineData("pcm48s.wav", "1|48000|2", "3|44100|1|0", "adpcm_ima_wav,44100,1", False, False)>
  <InlineData("pcm48s.wav", "1|48000|2", "2|44100|2|128", "mp3,44100,2", True, False)>
  <InlineData("mp3_44m.mp3", "2|44100|1", "1|48000|2|0", "pcm_s16le,48000,2", False, True)>
  <InlineData("pcm44m.wav", "1|44100|1", "64|48000|2|64", "opus,48000,2", True, True)>
  <InlineData("opus48s.opus", "64|48000|2", "1|44100|1|0", "pcm_s16le,44100,1", False, False)>
  <InlineData("opus44m.opus", "64|48000|1", "64|48000|2|96", "opus,48000,2", True, False)>
  <InlineData("pcm48s.wav", "1|48000|2", "90|44100|2|128", "aac,44100,2", False, True)>
  <InlineData("pcm44m.wav", "1|44100|1", "11|48000|2|128", "wmav2,48000,2", True, True)>
  Public Sub ConvertsJob(sourceName As String, input As String, output As String, expected As String, deleteSource As Boolean, deleteJob As Boolean)
    Dim source = Path.Combine(_Folder, sourceName)
    File.Copy(AudioFile(sourceName), source)
    Dim dest = Path.Combine(_Folder, "out")
    ' Input fields are format, frequency and channels; output fields add the bit rate, which the
    ' PCM rows set to 0.
    Dim i = input.Split("|"c), o = output.Split("|"c)
    ' Timeout=120000 equals the two-minute wait in Run, and PipelineDelay=0 keeps the run short.
    Dim job = $"Source={source}|Dest={dest}|InFormat={i(0)}|InFrequency={i(1)}|InChannels={i(2)}|OutFormat={o(0)}|OutFrequency={o(1)}|OutBits=16|OutChannels={o(2)}|OutKbps={o(3)}|DeleteSrc={If(deleteSource, 1, 0)}|DeleteJob={If(deleteJob, 1, 0)}|PipelineDelay=0|Timeout=120000"

    Assert.Equal(0, RunJob(job))

    ' Each row pairs the numeric InFormat and OutFormat codes with the codec, sample rate and
    ' channel count that probing the output must report.
    Assert.Equal(expected, Multimedia5Tests.Probe(dest, "stream=codec_name,sample_rate,channels"))
    ' The 2-second sine must come out between 1.9 and 2.2 seconds; the invariant culture parses
    ' the probe's "." decimal point.
    Assert.InRange(Double.Parse(Multimedia5Tests.Probe(dest, "format=duration"), CultureInfo.InvariantCulture), SineSeconds * 0.95, SineSeconds * 1.1)
    ' DeleteSrc and DeleteJob are each checked against whether the file is still there.
    Assert.Equal(deleteSource, Not File.Exists(source))
    Assert.Equal(deleteJob, Not File.Exists(_Job))
  End Sub

  ''' <summary>Negative codes reach the caller as 256 + code: the platform keeps the low 8 bits.</summary>
  <Theory>
  <InlineData("", CInt(ConverterReturnCode.NoJobFileSpecified))>
  <InlineData("Source={0}/gone.wav|Dest={0}/out.wav|OutFormat=1", CInt(ConverterReturnCode.SourceFileNotFound))>
  <InlineData("Source={0}/in.wav|Dest={0}/out.wav|OutFormat=5|OutFrequency=44100|OutChannels=1", CInt(ConverterReturnCode.InvalidFormat))>
  <InlineData("Source={0}/in.wav|Dest={0}/out.wav|OutFormat=1|OutFrequency=22050|OutChannels=1", CInt(ConverterReturnCode.InvalidFormat))>
  <InlineData("Source={0}/gone.wav|Dest={0}/in.wav|OutFormat=1", CInt(ConverterReturnCode.Ok))>
  <InlineData("Source={0}/in.wav|Dest={0}/out.wav|InFormat=1|InFrequency=44100|InChannels=1|OutFormat=1|OutFrequency=44100|OutChannels=1", CInt(ConverterReturnCode.Ok))>
  <InlineData("Source={0}/corrupt.wav|Dest={0}/out.wav|InFormat=1|OutFormat=1|OutFrequency=44100|OutChannels=1", CInt(256 + ConverterReturnCode.OpenSourceFileFail))>
  Public Sub EndsJobWithExitCode(job As String, expected As Integer)
    ' An empty row passes no /JOB argument at all; the platform keeps only the low 8 bits of the
    ' exit code, so a code of -1 arrives as 255.
    Assert.Equal(expected, If(job = "", Run(""), RunJob(job)))
    ' The data fixes two outcomes: a job whose source is gone but whose destination exists ends
    ' Ok, and a job with identical input and output formats ends Ok without writing out.wav.
    Assert.False(File.Exists(_Job))
    Assert.False(File.Exists(Path.Combine(_Folder, "out.wav")))
    Assert.True(File.Exists(Path.Combine(_Folder, "in.wav")))
    Assert.True(File.Exists(Path.Combine(_Folder, "corrupt.wav")))
  End Sub

  <Fact>
  Public Sub MissingJobFileOrNativeLibraryEndsTheJob()
    ' The job file has not been written yet, so the converter is started with a path that does not
    ' exist.
    Assert.Equal(CInt(ConverterReturnCode.JobFileNotFound), Run($"/JOB=""{_Job}"""))

    Dim alone = Path.Combine(_Folder, "bin")
    Directory.CreateDirectory(alone)
    ' Every DLL and every file whose name starts with MLConverter5.exe is copied, except
    ' MLConverterCore5.dll, so the copied program runs without its core library.
    For Each f In Directory.GetFiles(SuiteFolder, "*.dll").Concat(Directory.GetFiles(SuiteFolder, "MLConverter5.exe*")).Where(Function(n) Path.GetFileName(n) <> "MLConverterCore5.dll")
      File.Copy(f, Path.Combine(alone, Path.GetFileName(f)))
    Next
    Assert.Equal(CInt(ConverterReturnCode.MissingConverterDll), RunJob("Source={0}/in.wav|Dest={0}/out.mp3|OutFormat=2|OutFrequency=44100|OutChannels=2|OutKbps=128", Path.Combine(alone, "MLConverter5.exe")))
    Assert.False(File.Exists(_Job))
    Assert.False(File.Exists(Path.Combine(_Folder, "out.mp3")))
  End Sub

  <Fact>
  Public Sub FileConverterRunsTheConverterAndPassesItsExitCode()
    ' The real converter runs here, so FileConverter's job file and exit-code handling are tested
    ' end to end.
    Dim converter As New FileConverter With {.ConverterPath = ConverterExe}
    Dim params As New FileConverter.FileConverterParams With {
      .SourceFile = Path.Combine(_Folder, "in.wav"),
      .RootDir = _Folder & Path.DirectorySeparatorChar,
      .DestFile = Path.Combine(_Folder, "out.mp3"),
      .InFrequency = 44100,
      .InChannels = 1,
      .OutFormat = LoggingAudioFormat.FromString("Format=""MP3"" Channels=""2"" BitsPerSample=""16"" Frequency=""44100"" BitRate=""128"""),
      .IsLogProcessorConversion = False}

    Assert.Equal(FileConverter.ConverterReturnCodeEnum.OK, converter.Convert(params))
    Assert.Equal("mp3,44100,2", Multimedia5Tests.Probe(params.DestFile, "stream=codec_name,sample_rate,channels"))
    Assert.True(File.Exists(params.SourceFile))

    params.SourceFile = Path.Combine(_Folder, "corrupt.wav")
    ' FileConverter passes the converter's exit code through unchanged, so the enum's value equals
    ' 256 plus the negative code.
    Assert.Equal(CInt(256 + ConverterReturnCode.OpenSourceFileFail), CInt(converter.Convert(params)))
    ' No job file is left behind, even after a failed run.
    Assert.Empty(Directory.GetFiles(_Folder, "*.job"))
  End Sub

  <Fact>
  Public Sub FileConverterFailsJunkOnTheOpusRoutes()
    File.Copy(AudioFile("corrupt.opus"), Path.Combine(_Folder, "corrupt.opus"))
    Dim converter As New FileConverter With {.ConverterPath = ConverterExe}
    Dim params As New FileConverter.FileConverterParams With {
      .SourceFile = Path.Combine(_Folder, "corrupt.wav"),
      .RootDir = _Folder & Path.DirectorySeparatorChar,
      .DestFile = Path.Combine(_Folder, "out"),
      .OutFormat = LoggingAudioFormat.GetAvailableFormats(LoggingAudioFormat.FileFormat.OPUS)(0),
      .IsLogProcessorConversion = False}

    Assert.Equal(CInt(ConverterReturnCode.ConverterError), CInt(converter.Convert(params)))
    params.SourceFile = Path.Combine(_Folder, "corrupt.opus")
    Assert.Equal(CInt(256 + ConverterReturnCode.OpenSourceFileFail), CInt(converter.Convert(params)))
    params.OutFormat = LoggingAudioFormat.GetAvailableFormats(LoggingAudioFormat.FileFormat.WAV)(0)
    Assert.Equal(CInt(256 + ConverterReturnCode.OpenSourceFileFail), CInt(converter.Convert(params)))
    Assert.False(File.Exists(params.DestFile))
  End Sub

End Class
