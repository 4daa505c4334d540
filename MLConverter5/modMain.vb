' Runs one audio conversion described by a job file and returns a ConverterReturnCodeEnum value as
' the process exit code. Main checks the OS, the /JOB= argument, the job file and the converter
' DLL, then reads KEY=VALUE job lines into mParams. It converts through the Opus helpers,
' Multimedia5's CopyAudioFile, or the native Convert export, always writing to a GUID-named temp
' file first. A non-empty temp file is copied over the destination and the source may then be
' deleted. Every outcome jumps to ExitConverter for tidying, and the crash and console-close
' handlers reach the same mParams through CleanupAndExit.
Imports System.IO
Imports GaldeLio.MLCore5
Imports GaldeLio.Multimedia5
Imports Microsoft.Win32

Module modMain
    ''' <summary>
    ''' Main looks for this file beside the executable before reading the job file, so a missing
    ''' library ends with MissingConverterDll instead of failing at the first native call; the
    ''' DllImport attributes name the same file.
    ''' </summary>
    Private Const CONVERTER_DLL As String = "MLConverterCore5.dll"

    ''' <summary>
    ''' Filled by Main and read by CleanupAndExit from the exception and console handlers, so those
    ''' handlers tidy whichever paths Main had set so far.
    ''' </summary>
    Private mParams As ConverterParams

    ' Converter pass time in ms
    Private mConverterPassDelayMs As Integer = 100

    ' Unmanaged code calls
    Friend Class NativeMethods

        ' Convert a file
        <Runtime.InteropServices.DllImport("MLConverterCore5.dll", CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="Convert", ExactSpelling:=True, SetLastError:=True)>
        Public Shared Function BR_ConvertFile(<Runtime.InteropServices.[In](), Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> OutFilePath As Text.StringBuilder, <Runtime.InteropServices.[In](), Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> InFilePath As Text.StringBuilder, InFormat As Integer, OutFormat As Integer,
                                              InFrequency As Integer, InChannels As Integer, OutFrequency As Integer, OutBitRate As Integer, OutChannels As Integer, OutKbps As Integer,
                                              ByRef SourceMediaStart As Int64, ByRef SourceMediaStop As Int64, DelayMs As UInt32, Timeout As UInt32) As Integer
        End Function

        ' Get count of formats
        <Runtime.InteropServices.DllImport("MLConverterCore5.dll", CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="GetFormatCount", ExactSpelling:=True, SetLastError:=True)>
        Public Shared Function BR_GetFormatCount(Format As Integer, <Runtime.InteropServices.Out()> ByRef Count As Integer) As Integer
        End Function

        ' Get a format
        <Runtime.InteropServices.DllImport("MLConverterCore5.dll", CharSet:=Runtime.InteropServices.CharSet.Ansi, EntryPoint:="GetFormat", ExactSpelling:=True, SetLastError:=True)>
        Public Shared Function BR_GetFormat(Format As Integer, Index As Integer, <Runtime.InteropServices.Out()> ByRef Frequency As Integer, <Runtime.InteropServices.Out()> ByRef BitsPerSample As Integer, <Runtime.InteropServices.Out()> ByRef Channels As Integer, <Runtime.InteropServices.Out()> ByRef Kbps As Integer) As Integer
        End Function
    End Class

    ' App entry point
    <STAThread>
    Public Function Main() As Integer
        Dim converterRet As ConverterReturnCodeEnum
        Dim msg As String = ""

        ' Gather the command line
        Dim args As ObjectModel.ReadOnlyCollection(Of String) = My.Application.CommandLineArgs

        ' Debug output starts before the first check, so the failure messages appended at
        ' ExitConverter cover the early exits too.
        InitDebug("", args.ToList)

        If Not ModCommon.IsValidOs() Then
            converterRet = ConverterReturnCodeEnum.OsUnsupported
            GoTo ExitConverter
        End If

        If args.Count < 1 Then
            converterRet = ConverterReturnCodeEnum.NoJobFileSpecified
            GoTo ExitConverter
        End If

        ' Installed only once arguments are known to exist; from here a native fault, an uncaught
        ' managed exception or a console close ends through CleanupAndExit.
        InitialiseErrorHandling()

        ' Get job file info from cmd line
        mParams = New ConverterParams
        Try
            ' No array cos fek VB and joking about / allowing *nix paths instead / !
            For Each arg As String In args
                ' Only the first /JOB= argument counts, matched case-insensitively; everything
                ' after the first '=' is kept and double quotes are stripped, so /JOB="a b.txt"
                ' gives a b.txt.
                If arg.StartsWith("/JOB=", StringComparison.OrdinalIgnoreCase) Then
                    mParams.JobFile = arg.Substring(arg.IndexOf("=") + 1).Replace("""", "")
                    Exit For
                End If
            Next
        Catch ex As Exception
            msg = "Job file argument error : " & ex.Message
            Append(msg)
            converterRet = ConverterReturnCodeEnum.NoJobFileSpecified
            GoTo ExitConverter
        End Try

        ' Source file exists ?
        If Not CheckFileExists(mParams.JobFile) Then
            converterRet = ConverterReturnCodeEnum.JobFileNotFound
            GoTo ExitConverter
        End If

        msg = $"Job file is {mParams.JobFile}"
        Append(msg)

        ' Check converter is present.
        If Not CheckFileExists(Path.Combine(My.Application.Info.DirectoryPath, CONVERTER_DLL)) Then
            converterRet = ConverterReturnCodeEnum.MissingConverterDll
            GoTo ExitConverter
        End If

        ' Open and parse the file
        Dim jobLines() As String
        Try
            ' The whole job is read at once; any read exception becomes IoError.
            jobLines = File.ReadAllLines(mParams.JobFile)
        Catch ex As Exception
            msg = "Error reading job file : " & ex.Message
            Append(msg)
            converterRet = ConverterReturnCodeEnum.IoError
            GoTo ExitConverter
        End Try

        ' Each line is matched by a case-insensitive prefix and its value is everything after the
        ' first '=', so SOURCE=x=y.wav yields x=y.wav. Unknown keys are ignored and a repeated key
        ' keeps its last value.
        For Each line In jobLines
            If line.StartsWith("SOURCE=", StringComparison.OrdinalIgnoreCase) Then
                mParams.SourceFile = line.Substring(line.IndexOf("=") + 1)
            ElseIf line.StartsWith("DEST=", StringComparison.OrdinalIgnoreCase) Then
                mParams.DestinationFile = line.Substring(line.IndexOf("=") + 1)
            ElseIf line.StartsWith("OUTFORMAT=", StringComparison.OrdinalIgnoreCase) Then
                ' Numeric keys go through VB's Val, which reads the leading number and yields 0
                ' for text that doesn't start with one, so OUTFORMAT=3abc gives 3 and
                ' OUTFORMAT=abc gives 0.
                mParams.OutFormat = Val(line.Substring(line.IndexOf("=") + 1))
            ElseIf line.StartsWith("INFREQUENCY=", StringComparison.OrdinalIgnoreCase) Then
                mParams.InFrequency = Val(line.Substring(line.IndexOf("=") + 1))
            ElseIf line.StartsWith("INCHANNELS=", StringComparison.OrdinalIgnoreCase) Then
                mParams.InChannels = Val(line.Substring(line.IndexOf("=") + 1))
            ElseIf line.StartsWith("INFORMAT=", StringComparison.OrdinalIgnoreCase) Then
                mParams.InFormat = Val(line.Substring(line.IndexOf("=") + 1))
            ElseIf line.StartsWith("OUTFREQUENCY=", StringComparison.OrdinalIgnoreCase) Then
                ' OUTFREQUENCY, OUTBITS and OUTCHANNELS feed Frequency, BitRate and Channels;
                ' OUTKBPS feeds Kbps, which the output format string below uses as its BitRate.
                mParams.Frequency = Val(line.Substring(line.IndexOf("=") + 1))
            ElseIf line.StartsWith("OUTBITS=", StringComparison.OrdinalIgnoreCase) Then
                mParams.BitRate = Val(line.Substring(line.IndexOf("=") + 1))
            ElseIf line.StartsWith("OUTCHANNELS=", StringComparison.OrdinalIgnoreCase) Then
                mParams.Channels = Val(line.Substring(line.IndexOf("=") + 1))
            ElseIf line.StartsWith("OUTKBPS=", StringComparison.OrdinalIgnoreCase) Then
                mParams.Kbps = Val(line.Substring(line.IndexOf("=") + 1))
            ElseIf line.StartsWith("DELETESRC=", StringComparison.OrdinalIgnoreCase) Then
                ' Any nonzero number turns the flag on: DELETESRC=1 or DELETESRC=-1 is True, while
                ' DELETESRC=0 or a non-numeric value is False.
                mParams.DeleteSource = Not (Val(line.Substring(line.IndexOf("=") + 1)) = 0)
            ElseIf line.StartsWith("DELETEJOB=", StringComparison.OrdinalIgnoreCase) Then
                mParams.DeleteJob = Not (Val(line.Substring(line.IndexOf("=") + 1)) = 0)

            ElseIf line.StartsWith("PIPELINEDELAY=", StringComparison.OrdinalIgnoreCase) Then
                ' PIPELINEDELAY goes through ToRange with bounds 0 and 5000, TIMEOUT with 30000
                ' and 300000; in this module both reach only the native Convert call.
                mParams.PipelineDelay = ToRange(Val(line.Substring(line.IndexOf("=") + 1)), 0, 5000)
            ElseIf line.StartsWith("TIMEOUT=", StringComparison.OrdinalIgnoreCase) Then
                mParams.PipelineTimeout = ToRange(Val(line.Substring(line.IndexOf("=") + 1)), 30000, 300000)

            ElseIf line.StartsWith("LOGNAME=", StringComparison.OrdinalIgnoreCase) Then
                mParams.LogName = line.Substring(line.IndexOf("=") + 1)
            End If
        Next

        ''' Set the log file part 
        ___BRDebug.CustomFilePart = ModCommon.SanitizeFilename(mParams.LogName)

        msg = $"Job File: {Join(jobLines, Environment.NewLine)}"
        Append(msg)

        ' Check we have a source file
        If Not CheckFileExists(mParams.SourceFile) Then
            ' When the source is missing but the destination exists, the result is Ok. As with
            ' every exit, ExitConverter still removes the temp file and, if DELETEJOB is set, the
            ' job file.
            If CheckFileExists(mParams.DestinationFile) Then
                ' If a destination file exists, then carry on as normal
                ' to cleanup option inputs and files.
                converterRet = ConverterReturnCodeEnum.Ok
            Else
                converterRet = ConverterReturnCodeEnum.SourceFileNotFound
            End If
            GoTo ExitConverter
        End If
        ' Is the name of the output file the same as the source file ?
        If (mParams.SourceFile.Trim.ToUpper = mParams.DestinationFile.Trim.ToUpper) Then
            ' The paths are compared trimmed and upper-cased, so C:\A.WAV and c:\a.wav match. The
            ' flag later stops the source from being deleted after the converted file has been
            ' copied onto that same path.
            mParams.OutputFilenameIsSame = True
        End If

        ' Parse the source directory
        Try
            ' GetParentPath failures are swallowed, leaving SourceDir unchanged. The separator is
            ' appended only when it is missing, so it is never doubled.
            mParams.SourceDir = My.Computer.FileSystem.GetParentPath(mParams.SourceFile)
            If Not mParams.SourceDir.EndsWith(Path.DirectorySeparatorChar) Then
                mParams.SourceDir &= Path.DirectorySeparatorChar
            End If
        Catch ex As Exception
        End Try

        ' Parse the destination directory
        Try
            ' Same handling as SourceDir: errors are ignored and a single trailing separator is
            ' ensured.
            mParams.DestDir = My.Computer.FileSystem.GetParentPath(mParams.DestinationFile)
            If Not mParams.DestDir.EndsWith(Path.DirectorySeparatorChar) Then
                mParams.DestDir &= Path.DirectorySeparatorChar
            End If
        Catch ex As Exception
        End Try

        '' Map the output format to its name
        Dim localFormat As String
        ' Only these six output codes are accepted; any other OUTFORMAT value ends with
        ' InvalidFormat before any file is written.
        Select Case mParams.OutFormat
            Case LoggingAudioFormat.FileFormat.IMAADPCM
                localFormat = "IMAADPCM"
            Case LoggingAudioFormat.FileFormat.Aac
                localFormat = "AAC"
            Case LoggingAudioFormat.FileFormat.Mp3
                localFormat = "MP3"
            Case LoggingAudioFormat.FileFormat.WAV
                localFormat = "WAV"
            Case LoggingAudioFormat.FileFormat.Wma
                localFormat = "WMA"
            Case LoggingAudioFormat.FileFormat.Opus
                localFormat = "OPUS"
            Case Else
                converterRet = ConverterReturnCodeEnum.InvalidFormat
                GoTo ExitConverter
        End Select

        ' The output settings are written as the attribute string that
        ' LoggingAudioFormat.FromString parses. BitsPerSample is fixed at 16 and BitRate takes
        ' OUTKBPS, not OUTBITS; a Nothing result means FromString rejected the combination.
        Dim fullFmtString As String = $"Format=""{localFormat}"" Channels=""{mParams.Channels}"" Frequency=""{mParams.Frequency}"" BitRate=""{mParams.Kbps}"" BitsPerSample=""16"""
        Dim destFormat As LoggingAudioFormat = LoggingAudioFormat.FromString(fullFmtString)
        If destFormat Is Nothing Then
            converterRet = ConverterReturnCodeEnum.InvalidFormat
            GoTo ExitConverter
        End If

        ' The input side is described the same way, but with the numeric INFORMAT code, BitRate 0
        ' and 16 bits. If LoggingAudioFormat's equality treats it as the destination format, the
        ' job ends Ok with no conversion or copy.
        fullFmtString = $"Format=""{mParams.InFormat}"" Channels=""{mParams.InChannels}"" Frequency=""{mParams.InFrequency}"" BitRate=""{0}"" BitsPerSample=""16"""
        If Object.Equals(LoggingAudioFormat.FromString(fullFmtString), destFormat) Then
            msg = "Souce & Dest formats are the same, nothing to do"
            Append(msg)
            converterRet = ConverterReturnCodeEnum.Ok
            GoTo ExitConverter
        End If

        ' Create the output temp file name
        mParams.TempFile = Path.GetTempPath()
        If Not mParams.TempFile.EndsWith(Path.DirectorySeparatorChar) Then
            mParams.TempFile &= Path.DirectorySeparatorChar
        End If
        ' The temp name is the system temp folder plus a fresh GUID, with a separator inserted
        ' only if the folder path lacks one; each branch below adds its own extension.
        mParams.TempFile &= Guid.NewGuid.ToString

        msg = $"Beginning conversion, temp path: {mParams.TempFile}"
        Append(msg)

        ' Any job with Opus on either side is handled by the three Opus helpers; only non-Opus
        ' pairs reach CopyAudioFile or the native DLL.
        Dim destIsOpus = (mParams.OutFormat = LoggingAudioFormat.FileFormat.Opus)
        Dim sourceIsOpus = (mParams.InFormat = LoggingAudioFormat.FileFormat.Opus)

        ' If needed make concrete extensions required
        If sourceIsOpus AndAlso destIsOpus = True Then
            ' Opus to Opus first decodes to this .wav path. OpusToOpus then points TempFile at a
            ' separate .opus file, so the copy and cleanup below act on the encoded result.
            mParams.TempFile &= ".wav"
            converterRet = OpusToOpus()
        ElseIf destIsOpus = True Then
            mParams.TempFile &= ".opus"
            converterRet = EncodeToOpus()
        ElseIf sourceIsOpus Then
            mParams.TempFile &= ".wav"
            ' DecodeFromOpus returns Integer, so its value is cast back to the return-code enum.
            converterRet = CType(DecodeFromOpus(), ConverterReturnCodeEnum)
        Else

            Dim wantsMediaCopy As Boolean
            ' Use new code if supported on new format
            Select Case mParams.InFormat
                Case LoggingAudioFormat.FileFormat.Mp3,
                LoggingAudioFormat.FileFormat.IMAADPCM,
                LoggingAudioFormat.FileFormat.WAV
                    wantsMediaCopy = True
            End Select
            ' This second Select assigns in every case and settles the choice: MP3, IMA ADPCM or
            ' WAV output uses CopyAudioFile, while AAC and WMA output go to the native converter.
            Select Case mParams.OutFormat
                Case LoggingAudioFormat.FileFormat.Mp3,
                LoggingAudioFormat.FileFormat.IMAADPCM,
                LoggingAudioFormat.FileFormat.WAV
                    wantsMediaCopy = True
                Case Else
                    wantsMediaCopy = False
            End Select

            If wantsMediaCopy Then

                Append("Using Multimedia5.CopyAudioFile")

                ' Override the AddAudioProgress timing from the registry
                Try
                    ' The pause can come from ProcessDelayMs in a 64-bit HKLM key. A missing value
                    ' keeps the current figure through GetValue's default, and a missing key
                    ' leaves subKey as Nothing, whose exception is caught so the 100 ms default
                    ' stays.
                    Using RegKey = RegistryKey.OpenBaseKey(
                  RegistryHive.LocalMachine, RegistryView.Registry64)
                        Using subKey = RegKey.OpenSubKey("SOFTWARE\GaldeLio\Converters\General", False)
                            mConverterPassDelayMs = CInt(subKey.GetValue("ProcessDelayMs", mConverterPassDelayMs))
                        End Using
                    End Using
                Catch ex As Exception
                    ' Do nothing + use default value
                End Try
                ' ToRange applies the 10 and 2000 ms bounds whether the value came from the
                ' registry or the default.
                mConverterPassDelayMs = ToRange(mConverterPassDelayMs, 10, 2000)

                Dim caf As New CopyAudioFile
                Dim cafParams As New CopyAudioFile.CopyAudioFileParams

                '' Set the output format
                Dim format As New AudioFormat
                ' WAV and IMA ADPCM both use Wfx, with ADPCM adding its format tag; MP3 uses Mpeg
                ' with OUTKBPS as the bit rate. Sample size, channels and rate are set the same
                ' way for all three.
                With format
                    Select Case mParams.OutFormat
                        Case LoggingAudioFormat.FileFormat.WAV
                            .FormatType = AudioFormat.FormatTypeEnum.Wfx

                        Case LoggingAudioFormat.FileFormat.Mp3
                            .FormatType = AudioFormat.FormatTypeEnum.Mpeg
                            .BitRate = mParams.Kbps

                        Case LoggingAudioFormat.FileFormat.IMAADPCM
                            .FormatType = AudioFormat.FormatTypeEnum.Wfx
                            .WavFormatTag = AudioFormat.WavFormatTagsEnum.WAVE_FORMAT_IMA_ADPCM

                    End Select
                    .BitsPerSample = 16
                    .Channels = mParams.Channels
                    .SampleRate = mParams.Frequency
                End With

                cafParams.DestinationFormat = format

                ' The throttling handler is attached only for this one copy and is removed as soon
                ' as it returns.
                AddHandler caf.AddAudioProgressEvent, AddressOf CopyAudioFileAddProgressEvent
                Dim cafRet As CopyAudioFile.CopyResultEnum = caf.CopyAudioFile(mParams.SourceFile, mParams.TempFile, cafParams, True)
                RemoveHandler caf.AddAudioProgressEvent, AddressOf CopyAudioFileAddProgressEvent

                Append($"cafRet is {cafRet.ToString}")
                caf = Nothing

                ' The CopyResultEnum value is taken unchanged as a ConverterReturnCodeEnum value
                ' and checked against Ok below.
                converterRet = cafRet

            Else

                Append("Using native converter")

                ' Delegate actual encode / decode to the converter DLL.
                Try
                    ' The paths are wrapped in StringBuilders to match BR_ConvertFile, which
                    ' marshals them as wide strings. The format numbers and job settings are
                    ' copied into locals and passed by value.
                    Dim outFileName As New Text.StringBuilder(mParams.TempFile)
                    Dim inFilePath As New Text.StringBuilder(mParams.SourceFile)

                    Dim iFmt As Integer = mParams.InFormat
                    Dim oFmt As Integer = mParams.OutFormat

                    Dim iFreq As Integer = mParams.InFrequency
                    Dim iChans As Integer = mParams.InChannels
                    Dim oFreq As Integer = mParams.Frequency
                    Dim oBitRate As Integer = mParams.BitRate
                    Dim oChans As Integer = mParams.Channels
                    Dim oKbps As Integer = mParams.Kbps
                    ' These two are passed by reference as SourceMediaStart and SourceMediaStop;
                    ' whatever the DLL writes back is not used afterwards.
                    Dim srcMediaPos As Long = 0
                    Dim dstMediaPos As Long = 0
                    ' The DLL's integer result becomes the return code directly; PipelineDelay and
                    ' PipelineTimeout fill its DelayMs and Timeout parameters.
                    converterRet = NativeMethods.BR_ConvertFile(outFileName,
                    inFilePath, iFmt, oFmt, iFreq, iChans, oFreq, oBitRate, oChans, oKbps, srcMediaPos, dstMediaPos, mParams.PipelineDelay, mParams.PipelineTimeout)

                Catch ex As Exception
                    msg = "Native conversion error : " & ex.Message
                    Append(msg)
                    ' A managed exception around the call, such as a missing DLL or entry point,
                    ' supplies its HResult as the return code.
                    converterRet = CType(ex.HResult, ConverterReturnCodeEnum)
                End Try
            End If
        End If

        ' Did the conversion work, if not then just return c
        If converterRet <> ConverterReturnCodeEnum.Ok Then
            ' Clearing DeleteSource on any conversion failure means ExitConverter removes only the
            ' temp and job files, and the source is kept.
            mParams.DeleteSource = False
            GoTo ExitConverter
        End If

        ' Check the converted file size as a quick test for correct output
        Dim dstInfo As FileInfo
        Try
            ' FileInfo.Length throws FileNotFoundException when the file is absent, so a temp file
            ' that was never created ends in the catch as NoTempFile.
            dstInfo = My.Computer.FileSystem.GetFileInfo(mParams.TempFile)
            ' A zero-length output leaves the destination untouched, keeps the source and fails.
            If dstInfo.Length = 0 Then
                mParams.DeleteSource = False
                converterRet = ConverterReturnCodeEnum.ConverterError
                GoTo ExitConverter
            End If
        Catch ex As Exception
            mParams.DeleteSource = False
            converterRet = ConverterReturnCodeEnum.NoTempFile
            GoTo ExitConverter
        End Try

        ' Delete the destination file
        If (dstInfo IsNot Nothing) AndAlso (dstInfo.Length > 0) Then
            ' CopyFile without the overwrite flag fails if the target exists, so an old
            ' destination is deleted first. If that delete fails, the result is FileInUse and the
            ' temp file is left for ExitConverter to remove.
            If CheckFileExists(mParams.DestinationFile) Then

                msg = "Deleting " & mParams.DestinationFile
                Append(msg)

                ' Delete the destination file
                Try
                    My.Computer.FileSystem.DeleteFile(mParams.DestinationFile)
                Catch ex As Exception
                    msg = "Error deleting destination file: " & ex.Message
                    Append(msg)
                    converterRet = ConverterReturnCodeEnum.FileInUse
                    GoTo ExitConverter
                End Try
            End If
        End If

        ' Move the temp file to the destination file
        Try
            ' The temp file is copied rather than moved, and ExitConverter deletes it afterwards.
            ' A failure here returns RenameFailed and keeps the source.
            My.Computer.FileSystem.CopyFile(mParams.TempFile, mParams.DestinationFile)
        Catch ex As Exception
            msg = "Failed to move temp file: " & ex.Message
            Append(msg)
            converterRet = ConverterReturnCodeEnum.RenameFailed
            mParams.DeleteSource = False
            GoTo ExitConverter
        End Try

        ' From here the result stays Ok, because a failed source delete below is swallowed.
        converterRet = ConverterReturnCodeEnum.Ok
        ' Delete the source file if needs be
        If mParams.DeleteSource AndAlso (mParams.OutputFilenameIsSame = False) Then
            Try
                My.Computer.FileSystem.DeleteFile(mParams.SourceFile)
            Catch ex As Exception
            End Try
        End If

' Every path in Main arrives here, by GoTo or by falling through.
ExitConverter:
        ' Tidy up the job and temp files
        If mParams IsNot Nothing Then
            ' The enclosing check is needed because the OS and argument exits happen before
            ' mParams is created.
            If mParams.DeleteJob Then
                DeleteFile(mParams.JobFile)
            End If
            ' The temp file is deleted whether or not the conversion worked; DeleteFile returns
            ' quietly if no such file exists.
            DeleteFile(mParams.TempFile)
        End If

        If converterRet <> ConverterReturnCodeEnum.Ok Then
            msg = "Conversion failed : " & converterRet.ToString
            Append(msg)
        Else
            msg = "Conversion succeeded"
            Append(msg)
        End If
        msg = "================== Exiting converter =================="
        Append(msg)

        ' Main's Integer result is the process exit code, so callers see the numeric
        ' ConverterReturnCodeEnum value.
        Return converterRet
    End Function

    ' Control the frequency of the AddAudioProgress callbacks
    Private Sub CopyAudioFileAddProgressEvent(percentComplete As Single, ByRef cancel As Boolean)
        ' procWait is Static, so it keeps its value between callbacks and starts at the first
        ' callback's time. Once mConverterPassDelayMs has passed since the last pause, the thread
        ' sleeps that long; with 100 ms, the copy runs about 100 ms, sleeps 100 ms, and the timer
        ' restarts after the sleep. cancel is never set here.
        Static procWait As Date = Now()
        If procWait + TimeSpan.FromMilliseconds(mConverterPassDelayMs) <= Now() Then
            Threading.Thread.Sleep(mConverterPassDelayMs)
            procWait = Now()
        End If
    End Sub

    ''' <summary>
    ''' Deletes a file only if it exists, logging the attempt and any error instead of throwing, so
    ''' cleanup can call it on paths that may be absent or locked; the ByRef argument is never
    ''' changed.
    ''' </summary>
    Private Sub DeleteFile(ByRef file As String)
        If My.Computer.FileSystem.FileExists(file) = False Then
            Exit Sub
        End If
        ' EnterMethod and ExitMethod bracket only a real deletion, because the early return for a
        ' missing file skips both.
        EnterMethod(file)
        Dim msg As String

        ' Try to delete the file
        Try
            msg = "Deleting " & file
            Append(msg)
            My.Computer.FileSystem.DeleteFile(file)
        Catch ex As Exception
            msg = $"Error deleting file '{file}' : {ex.Message}"
            Append(msg)
        End Try
        ExitMethod()
    End Sub

    ''' <summary>
    ''' Installs the process-wide failure hooks, and each of the three handlers ends in
    ''' CleanupAndExit.
    ''' </summary>
    Private Sub InitialiseErrorHandling()
        ' Disable Windows Error Reporting dialogs
        ' (SEM_FAILCRITICALERRORS Or SEM_NOGPFAULTERRORBOX Or SEM_NOALIGNMENTFAULTEXCEPT Or SEM_NOOPENFILEERRORBOX)
        MLCore5.NativeMethods.SetErrorMode(&H8007UI)

        ' Set the unhandled exception filter
        ModCommon.NativeMethods.SetUnhandledExceptionFilter(AddressOf UnhandledExceptionFilter)

        ' Set the console control handler and the unhandled exception handler
        ModCommon.NativeMethods.SetConsoleCtrlHandler(AddressOf ConsoleHandler, True)
        ' Covers managed exceptions that nothing caught, alongside the Win32 top-level filter set
        ' above.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledException
    End Sub

    ' Last chance to clean up before quitting
    Private Sub CleanupAndExit(ByRef str As String)
        ' Repeats ExitConverter's cleanup from outside Main: the job file if DeleteJob is set, and
        ' the temp file always. The source goes only when a destination file exists and
        ' DeleteSource is still set; Main clears DeleteSource on each failure path it has already
        ' passed.
        Dim msg As String = "Application terminating : " & str
        Append(msg)

        If mParams.DeleteJob Then
            DeleteFile(mParams.JobFile)
        End If
        DeleteFile(mParams.TempFile)

        ' Hmm, garbage result, so clear away the source file ?
        If CheckFileExists(mParams.DestinationFile) AndAlso mParams.DeleteSource Then
            DeleteFile(mParams.SourceFile)
        End If
    End Sub

    ' Unhandled exception handling
    Private Function UnhandledExceptionFilter(ByRef ep As ModCommon.EXCEPTION_POINTERS) As Integer
        ' Log the exception
        Dim str As String = ""
        ' My.Application.Info.StackTrace is the filter thread's current stack and ep.ToString is
        ' only the fallback. A failure while building the text is itself reported in its place.
        Try
            If My.Application.Info.StackTrace IsNot Nothing Then
                str = My.Application.Info.StackTrace
            Else
                str = ep.ToString
            End If
        Catch ex As Exception
            str = "Exception in Unhandled exception filter : " & ex.Message
        End Try

        CleanupAndExit("Unhandled exception filter: " & str)
        ' Returning 0, EXCEPTION_CONTINUE_SEARCH, lets Windows go on with its normal
        ' unhandled-exception handling after the cleanup.
        Return 0
    End Function

    Private Sub UnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
        ' On Error Resume Next keeps a failure while building the message from stopping the
        ' CleanupAndExit call at the end.
        On Error Resume Next

        Dim str As New Text.StringBuilder("")
        Dim ex As Exception = TryCast(e.ExceptionObject, Exception)
        If ex IsNot Nothing Then
            str.Append("======= EXCEPTION =======").Append(Environment.NewLine)
            str.Append(ex.Message).Append(Environment.NewLine)
            str.Append("====== STACK TRACE ======").Append(Environment.NewLine)
            str.Append(ex.StackTrace)
        End If
        ' RuntimeWrappedException derives from Exception, so such an object is written by both
        ' blocks; an object that is not an Exception leaves the text empty.
        Dim rwe As Runtime.CompilerServices.RuntimeWrappedException = TryCast(e.ExceptionObject, Runtime.CompilerServices.RuntimeWrappedException)
        If rwe IsNot Nothing Then
            str.Append("======= RWE EXCEPTION =======").Append(Environment.NewLine)
            str.Append(rwe.Message).Append(Environment.NewLine)
            str.Append("====== RWE STACK TRACE ======").Append(Environment.NewLine)
            str.Append(rwe.StackTrace)
        End If

        CleanupAndExit(str.ToString)
    End Sub

    ' Console event handler method
    Public Function ConsoleHandler(ctrlType As ModCommon.CtrlTypes) As Boolean
        ' Cleanup runs before True is returned to mark the console event as handled.
        CleanupAndExit("Exiting due to console event:" & ctrlType.ToString)
        Return True
    End Function

    ' Encode to OPUS.
    Private Function OpusToOpus() As ConverterReturnCodeEnum
        ' Re-encodes Opus in two stages: it decodes the source to PCM at 48 kHz into TempFile
        ' (.wav), then encodes that WAV into a separate temp .opus file with the job's channels
        ' and OUTKBPS.
        EnterMethod()
        ' ret becomes Ok only if both stages return True; a failed decode sets OpenSourceFileFail
        ' and skips the encode, and a failed encode leaves ConverterError.
        Dim ret As ConverterReturnCodeEnum = ConverterReturnCodeEnum.ConverterError
        Dim encodeBuffer As Boolean
        Dim tempOpusFile As String = GetTempFilename("opus")
        Dim opusEncoder As New Multimedia5.OpusAudio.OpusFileEncoder
        Dim opusDecoder As New Multimedia5.OpusAudio.OpusFileDecoder

        Try
            encodeBuffer = opusDecoder.DecodeFile(mParams.SourceFile, mParams.TempFile, AudioFormat.FormatTypeEnum.Pcm, AudioFormat.SamplerateEnum.Fs48000Hz, mParams.Channels, AudioFormat.BitRateEnum.Kbps128, AudioFormat.WavFormatTagsEnum.WAVE_FORMAT_PCM)
            If Not encodeBuffer Then ret = ConverterReturnCodeEnum.OpenSourceFileFail
            opusDecoder = Nothing  ' Collapse decoder
            If encodeBuffer Then
                encodeBuffer = opusEncoder.EncodeFile(mParams.TempFile, tempOpusFile, mParams.Channels, 10, mParams.Kbps)
            End If

            ' Remove source wav
            Try
                ' The intermediate WAV is removed before TempFile is repointed, so Main's copy and
                ' ExitConverter then act on the .opus file.
                My.Computer.FileSystem.DeleteFile(mParams.TempFile)
            Catch wavex As Exception
                ' No big deal, wav file is in users temp and OS will take care of it.
            End Try

            ' Good so far, rename the output file for destination / export.
            mParams.TempFile = tempOpusFile

        Catch ex As Exception
            AppendException(___BRDebug.DebugMode, ex)
            ret = CType(ex.HResult, ConverterReturnCodeEnum)
        End Try
        ExitMethod()

        If encodeBuffer Then
            ret = ConverterReturnCodeEnum.Ok
        End If
        Return ret
    End Function

    ' Encode to OPUS.
    Private Function EncodeToOpus() As ConverterReturnCodeEnum
        ' Encodes the source straight into TempFile (.opus) with the job's channel count and
        ' OUTKBPS. A False result gives ConverterError and an exception gives its HResult.
        EnterMethod()
        Dim encoder As New Multimedia5.OpusAudio.OpusFileEncoder
        Dim ret As ConverterReturnCodeEnum = ConverterReturnCodeEnum.Ok
        Try
            If Not encoder.EncodeFile(mParams.SourceFile, mParams.TempFile, mParams.Channels, 10, mParams.Kbps) Then ret = ConverterReturnCodeEnum.ConverterError
        Catch ex As Exception
            AppendException(___BRDebug.DebugMode, ex)
            ret = CType(ex.HResult, ConverterReturnCodeEnum)
        End Try
        ExitMethod()

        Return ret
    End Function

    ''' <summary>
    ''' Decodes the Opus source into TempFile, with a container chosen from OUTFORMAT: MP3 gives
    ''' Mpeg, IMA ADPCM gives Wfx with the ADPCM tag, and WAV or any other code keeps Wfx with the
    ''' PCM tag.
    ''' </summary>
    Private Function DecodeFromOpus() As Integer
        EnterMethod()
        Dim decoder As New Multimedia5.OpusAudio.OpusFileDecoder
        Dim ret As ConverterReturnCodeEnum = ConverterReturnCodeEnum.Ok
        Try
            Dim dstFormat As AudioFormat.FormatTypeEnum = AudioFormat.FormatTypeEnum.Wfx
            Dim wavFmtTag As AudioFormat.WavFormatTagsEnum = AudioFormat.WavFormatTagsEnum.WAVE_FORMAT_PCM
            Select Case CType(mParams.OutFormat, MLCore5.LoggingAudioFormat.FileFormat)
                Case LoggingAudioFormat.FileFormat.IMAADPCM
                    dstFormat = AudioFormat.FormatTypeEnum.Wfx
                    wavFmtTag = AudioFormat.WavFormatTagsEnum.WAVE_FORMAT_IMA_ADPCM
                Case LoggingAudioFormat.FileFormat.Mp3
                    dstFormat = AudioFormat.FormatTypeEnum.Mpeg
                Case LoggingAudioFormat.FileFormat.WAV
                    dstFormat = AudioFormat.FormatTypeEnum.Wfx
            End Select
            ' Frequency and Kbps are cast straight to SamplerateEnum and BitRateEnum, so job
            ' numbers are used unchanged as those enums' values. A False result maps to
            ' OpenSourceFileFail.
            If Not decoder.DecodeFile(mParams.SourceFile, mParams.TempFile, dstFormat, CType(mParams.Frequency, AudioFormat.SamplerateEnum), mParams.Channels, CType(mParams.Kbps, AudioFormat.BitRateEnum), wavFmtTag) Then ret = ConverterReturnCodeEnum.OpenSourceFileFail
        Catch ex As Exception
            AppendException(___BRDebug.DebugMode, ex)
            ret = CType(ex.HResult, ConverterReturnCodeEnum)
        End Try
        ExitMethod()
        Return ret
    End Function

End Module
