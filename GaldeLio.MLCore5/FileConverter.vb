Imports System.IO
Imports GaldeLio.Common5
Imports System.Text
Imports System.Threading

Public Class FileConverter

    Public Property ConverterPath As String = ""
    Private mStartTime As Date
    Private mEndTime As Date
    Public Property DeleteSourceFile As Boolean
    Public ReadOnly Property TimeTakenSs As Integer
        Get
            Return CInt(DateDiff(DateInterval.Second, mStartTime, mEndTime))
        End Get
    End Property

    Public Enum ConverterReturnCodeEnum
        OK = 0
        ''' <summary>
        ''' Later members count up from here, so SourceFileNotFound is 102 through InvalidInFormat
        ''' at 107; the converter's exit codes are read against these values.
        ''' </summary>
        Timeout = 101
        SourceFileNotFound
        ConverterNotFound
        InvalidOutFormat
        ConverterError
        Exception
        InvalidInFormat
    End Enum

    Public Class FileConverterParams
        Public Property SourceFile As String = ""
        Public Property RootDir As String = ""
        Public Property InFrequency As Integer
        Public Property InChannels As Integer
        Public Property OutFormat As LoggingAudioFormat
        Public Property DestFile As String = ""
        ''' <summary>
        ''' The value is in milliseconds, since it is compared with the stopwatch's
        ''' ElapsedMilliseconds; 120000 is two minutes. It is also written to the job file.
        ''' </summary>
        Public Property TimeOut As Integer = 120000
        Public Property Priority As ThreadPriority = ThreadPriority.Normal
        Public Property IsLogProcessorConversion As Boolean = True
        Public Property LogName As String = ""
    End Class

    Public Function Convert(ByVal [params] As FileConverterParams) As ConverterReturnCodeEnum

        EnterMethod()
        mStartTime = Now
        mEndTime = mStartTime

        Dim ret As ConverterReturnCodeEnum = ConverterReturnCodeEnum.ConverterError
        Dim converterProc As Process = Nothing
        Dim jobFileName As String
        Dim sBuilder As New StringBuilder
        Dim exitCode As Integer
        Dim fi As FileInfo
        Dim di As DirectoryInfo
        Dim dgDir As DirectoryInfo
        Dim inFormat As LoggingAudioFormat.FileFormat
        If _
            Not CheckFileExists([params].SourceFile) Then ExitMethod(DebugMode.Normal, ConverterReturnCodeEnum.SourceFileNotFound.ToString()) : Return _
                ConverterReturnCodeEnum.SourceFileNotFound
        If [params].OutFormat Is Nothing Then ExitMethod(DebugMode.Normal, ConverterReturnCodeEnum.InvalidOutFormat.ToString()) : Return _
            ConverterReturnCodeEnum.InvalidOutFormat

        Try

            'figure out the input file's extension so we know its format
            Select Case System.IO.Path.GetExtension([params].SourceFile).ToUpper()
                Case (".WAV")
                    inFormat = LoggingAudioFormat.FileFormat.WAV
                Case (".MP3")
                    inFormat = LoggingAudioFormat.FileFormat.MP3
                Case (".WMA")
                    inFormat = LoggingAudioFormat.FileFormat.WMA
                Case (".AAC")
                    inFormat = LoggingAudioFormat.FileFormat.AAC
                Case (".OPUS")
                    inFormat = LoggingAudioFormat.FileFormat.OPUS
                Case Else
                    ExitMethod(DebugMode.Normal, ConverterReturnCodeEnum.InvalidInFormat.ToString())
                    Return ConverterReturnCodeEnum.InvalidInFormat
            End Select


            'create a job file, formatting attributes and values into .INI file format
            'IsLogProcessorConversion determines whether the job file name has a standard
            'convert file template name - If the call is made with the IsLogProcessorConversion
            'flag then the job file name must conform to the standard convert file template name:
            '              Convert-[ParentDir]-[DgDir]-[LogFileName].job

            If [params].IsLogProcessorConversion Then
                fi = My.Computer.FileSystem.GetFileInfo([params].SourceFile)
                di = My.Computer.FileSystem.GetDirectoryInfo(My.Computer.FileSystem.GetParentPath(params.SourceFile))
                dgDir = My.Computer.FileSystem.GetDirectoryInfo((My.Computer.FileSystem.GetParentPath(di.FullName)))
                ' RootDir is joined without a separator, so it must end with one. For example, a
                ' source of ...\DG1\Studio\0800.wav gives RootDir & "Convert-DG1-Studio-0800.job".
                jobFileName = [params].RootDir & "Convert-" & dgDir.Name & "-" & di.Name & "-" & _
                    fi.Name.Replace(fi.Extension, "") & ".job"
            Else
                ' A new GUID keeps job names from separate calls from colliding.
                jobFileName = [params].RootDir & "Convert-" & Guid.NewGuid().ToString() & ".job"
            End If

            With sBuilder
                .AppendLine("Source=" & [params].SourceFile)
                .AppendLine("Dest=" & params.DestFile)
                .AppendLine("InFrequency=" & params.InFrequency)
                .AppendLine("InChannels=" & params.InChannels)
                ' The enum is joined as its numeric value, not its name. Priority below is written
                ' the same way.
                .AppendLine("InFormat=" & inFormat)

                .AppendLine("OutFormat=" & [params].OutFormat.Format)
                .AppendLine("OutFrequency=" & [params].OutFormat.Frequency)
                .AppendLine("OutBits=" & [params].OutFormat.BitsPerSample)
                .AppendLine("OutChannels=" & [params].OutFormat.Channels)
                .AppendLine("OutKbps=" & [params].OutFormat.BitRate)
                .AppendLine("DeleteJob=1")
                ' Val of True gives -1, so Math.Abs writes 1 for True and 0 for False.
                .AppendLine("DeleteSrc=" & Math.Abs(Val(DeleteSourceFile)))
                .AppendLine("Priority=" & [params].Priority)
                .AppendLine("PipelineDelay=0")
                .AppendLine("Timeout=" & [params].TimeOut)
                .AppendLine("LogName=" & ModCommon.SanitizeFilename(params.LogName))
            End With

            Append("Job Text: " & sBuilder.ToString(), DebugMode.Normal, DebugIndent.None)

            Try

                'write the new job file to disk
                Dim encodedText() As Byte = System.Text.Encoding.Default.GetBytes(sBuilder.ToString())
                Dim fiJobFile As New FileInfo(jobFileName)

                With fiJobFile
                    Using fs As FileStream = .Create
                        .Attributes = FileAttributes.Temporary
                        fs.Write(encodedText, 0, encodedText.Length())
                        ' This flushes through to disk before the converter is started and reads
                        ' the job file.
                        fs.Flush(True)
                    End Using
                End With

                'start the converter process
                converterProc = New Process
                With converterProc.StartInfo
                    .FileName = Me.ConverterPath
                    ' The path is wrapped in quotes so that a job path with spaces stays one
                    ' argument.
                    .Arguments = String.Format("/JOB={0}{1}{0}", Chr(34), jobFileName)
                    ' UseShellExecute must be False for CreateNoWindow to take effect.
                    .UseShellExecute = False
                    .CreateNoWindow = True
                End With
                Append("Starting converter process", DebugMode.Normal, DebugIndent.None)
                converterProc.Start()

                'poll until the converter exits or the time-out elapses
                Dim watchTime As New Stopwatch
                watchTime.Start()

                ' Each pass sleeps 50 ms and then waits up to 50 ms more, so the time-out is
                ' checked about every 100 ms and can be passed by that much.
                While watchTime.ElapsedMilliseconds <= [params].TimeOut

                    'yield the threads time-slice to the OS
                    Thread.Sleep(50)

                    'wait 50 ms for the exit to occur, if no exit then sleep for more time until calling WaitForExit again
                    If converterProc.WaitForExit(50) Then
                        'converter has exited so get out of the while loop
                        Exit While
                    End If
                End While

                'set our return code to the converter's exit code
                If converterProc.HasExited Then
                    exitCode = converterProc.ExitCode
                    ' A zero exit code maps to OK; any other exit code is cast straight to the
                    ' enum, even when no member has that value.
                    ret = CType(If(exitCode = 0, ConverterReturnCodeEnum.OK, exitCode), ConverterReturnCodeEnum)
                    Append("Converter process exit code: " & exitCode, DebugMode.Normal, DebugIndent.None)
                Else
                    'process has not exited in time-out so kill it
                    converterProc.Kill()
                    ret = ConverterReturnCodeEnum.Timeout
                End If

            Catch ex As Exception
                AppendException(___BRDebug.DebugMode, ex)
                ret = ConverterReturnCodeEnum.Exception
            End Try

            'try to delete the job file, it will usually have been deleted in the 
            'converter on a normal exit
            Try
                ' DeleteJob=1 asks the converter to delete the job itself, so a failure here is
                ' expected and ignored.
                My.Computer.FileSystem.DeleteFile(jobFileName)
            Catch ex As Exception
            End Try

            'kill the process in case it is still running
            Try
                ' This throws if the process never started; the empty handler absorbs that.
                If Not converterProc.HasExited Then
                    converterProc.Kill()
                End If
            Catch ex As Exception
            End Try


        Catch ex As Exception
            Append("Error in conversion: " & ex.Message, DebugMode.Normal, DebugIndent.None)
            ret = ConverterReturnCodeEnum.Exception
        Finally
            Try
                ' converterProc is still Nothing if an error came before it was created; the empty
                ' handler absorbs the resulting error.
                converterProc.Dispose()
            Catch ex As Exception
            End Try
        End Try

        Append("Conversion result is " & CInt(ret), DebugMode.Normal, DebugIndent.None)

        mEndTime = Now
        ExitMethod(DebugMode.Normal)
        Return ret

    End Function
End Class
