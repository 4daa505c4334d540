Imports System.IO

''' <summary>
''' The converter program is replaced by a shell script that keeps a copy of the job file it is
''' given and exits with the code the test chooses.
''' </summary>
Public Class FileConverterTests
    Implements IDisposable

    Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), "GaldeLioTests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_Folder, True)
    End Sub

    Private Function MakeConverter(exitCode As Integer) As String
        Dim script = Path.Combine(_Folder, "converter.sh")
        File.WriteAllText(script, "#!/bin/sh" & vbLf &
                          "job=""${1#/JOB=}""" & vbLf &
                          "echo ""$job"" > """ & Path.Combine(_Folder, "jobname.txt") & """" & vbLf &
                          "cp ""$job"" """ & Path.Combine(_Folder, "captured.job") & """" & vbLf &
                          "exit " & exitCode & vbLf)
        Using chmod = Process.Start("chmod", "+x """ & script & """")
            chmod.WaitForExit()
        End Using
        Return script
    End Function

    ''' <summary>
    ''' The source sits in a day folder and an hour folder under the root, because FileConverter
    ''' names the job after that relative path. Its 16 zero bytes are never read by the script.
    ''' </summary>
    Private Function MakeSource() As String
        Dim hourDir = Path.Combine(_Folder, "20260101", "08")
        Directory.CreateDirectory(hourDir)
        Dim source = Path.Combine(hourDir, "0800.wav")
        File.WriteAllBytes(source, New Byte(15) {})
        Return source
    End Function

    <Fact>
    Public Sub JobFileDescribesTheConversion()
        Dim converter As New FileConverter With {.ConverterPath = MakeConverter(0)}
        Dim params As New FileConverter.FileConverterParams With {
            .SourceFile = MakeSource(),
            .RootDir = _Folder & Path.DirectorySeparatorChar,
            .DestFile = Path.Combine(_Folder, "out.mp3"),
            .InFrequency = 48000,
            .InChannels = 2,
            .OutFormat = LoggingAudioFormat.FromString("Format=""MP3"" Channels=""2"" BitsPerSample=""16"" Frequency=""44100"" BitRate=""128"""),
            .LogName = "Studio: A/B*"}

        Assert.Equal(FileConverter.ConverterReturnCodeEnum.OK, converter.Convert(params))

        ' The source's path relative to RootDir, <day>/08/0800.wav, becomes
        ' Convert-<day>-08-0800.job in RootDir.
        Assert.Equal(Path.Combine(_Folder, "Convert-20260101-08-0800.job"), File.ReadAllText(Path.Combine(_Folder, "jobname.txt")).Trim())
        Dim job = File.ReadAllLines(Path.Combine(_Folder, "captured.job"))
        Assert.Contains("Source=" & params.SourceFile, job)
        Assert.Contains("Dest=" & params.DestFile, job)
        ' Formats appear in the job as the integer values of the FileFormat enum.
        Assert.Contains("InFormat=" & CInt(LoggingAudioFormat.FileFormat.WAV), job)
        Assert.Contains("OutFormat=" & CInt(LoggingAudioFormat.FileFormat.MP3), job)
        Assert.Contains("OutFrequency=44100", job)
        Assert.Contains("OutKbps=128", job)
        Assert.Contains("Timeout=120000", job)
        ' "Studio: A/B*" loses its ":", "/" and "*" and becomes "Studio AB".
        Assert.Contains("LogName=Studio AB", job)
        Assert.False(File.Exists(Path.Combine(_Folder, "Convert-20260101-08-0800.job")))
    End Sub

    <Fact>
    Public Sub ConverterExitCodeAndBadInputAreReported()
        Dim converter As New FileConverter With {.ConverterPath = MakeConverter(103)}
        Dim params As New FileConverter.FileConverterParams With {
            .SourceFile = MakeSource(),
            .RootDir = _Folder & Path.DirectorySeparatorChar,
            .OutFormat = LoggingAudioFormat.GetAvailableFormats(LoggingAudioFormat.FileFormat.WAV)(0),
            .IsLogProcessorConversion = False}
        ' The script's exit code 103 is reported as ConverterNotFound.
        Assert.Equal(FileConverter.ConverterReturnCodeEnum.ConverterNotFound, converter.Convert(params))
        ' When IsLogProcessorConversion is False, the job is named after a GUID in its
        ' 36-character hyphenated form.
        Assert.Matches("Convert-[0-9a-f-]{36}\.job$", File.ReadAllText(Path.Combine(_Folder, "jobname.txt")).Trim())

        params.SourceFile = Path.Combine(_Folder, "missing.wav")
        Assert.Equal(FileConverter.ConverterReturnCodeEnum.SourceFileNotFound, converter.Convert(params))
        params.SourceFile = MakeSource()
        ' Nothing as OutFormat is reported as InvalidOutFormat.
        params.OutFormat = Nothing
        Assert.Equal(FileConverter.ConverterReturnCodeEnum.InvalidOutFormat, converter.Convert(params))
    End Sub

End Class
