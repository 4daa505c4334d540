Imports GaldeLio.Common5
Imports GaldeLio.MLCore5
Imports GaldeLio.Publishing5
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' Builds a listen-again recording from a log for a time range, optionally converts it to another
''' audio format, and publishes it to a folder, an FTP server or Mixcloud. CreateListenAgainAsync
''' drives the whole run, the compiler's events report progress and do the conversion, and Close
''' deletes the temporary files that the run leaves behind.
''' </summary>
Public Class ListenAgainCreator

    ''' <summary>
    ''' Read throughout the run for the log source, time range, audio format, publish destination
    ''' and log-file writes.
    ''' </summary>
    Public Property Configuration As ListenAgainConfiguration
    ''' <summary>
    ''' Optional; every callback helper below checks it for Nothing, so a run with no listener still
    ''' works.
    ''' </summary>
    Public Property ProgressCallback As IProgressCallback

    ''' <summary>
    ''' Path of the WAV that the compiler writes; it is named from the current file time so that
    ''' separate runs do not share a file.
    ''' </summary>
    Private Property TempOutputFile As String = String.Empty
    ''' <summary>
    ''' Every temporary path that a run creates (compiled WAV, cue file, converted output) is added
    ''' here so that Close can delete them later.
    ''' </summary>
    Private Property TempFiles As New List(Of String)
    ''' <summary>
    ''' Total audio length in ticks, filled in while the segments are gathered;
    ''' mCompiler_ProgressUpdate divides by it to get a percentage.
    ''' </summary>
    Private Property TotalLength As Long

    ''' <summary>
    ''' WithEvents, so reassigning this field in CreateListenAgainAsync moves the Handles-bound
    ''' event handlers to the new compiler.
    ''' </summary>
    Private WithEvents mCompiler As New LoggingCompiler
    ''' <summary>
    ''' Set by Cancel and cleared at the start of each run; checked after Run and in ExportCompleted
    ''' so a stopped compile is not converted or published.
    ''' </summary>
    Private mbCancelled As Boolean

    ''' <summary>
    ''' Call after a run has finished with its files. A file that fails to delete is only written to
    ''' the debug log and the loop moves on, so one locked file does not leave the others behind.
    ''' State is then reset for the next run.
    ''' </summary>
    Public Sub Close()
        ___BRDebug.EnterMethod()
        For Each file As String In Me.TempFiles
            Try
                My.Computer.FileSystem.DeleteFile(file)
            Catch ex As Exception
                Dim msg As String = String.Format("Failed to delete file {0}: {1}", file, ex.Message)
                ___BRDebug.Append(msg, DebugMode.Normal, DebugIndent.None)
            End Try
        Next
        Me.TempFiles.Clear()
        Me.TempOutputFile = ""
        Me.TotalLength = 0
        ___BRDebug.ExitMethod()
    End Sub

#Region " Callback Helper Methods "

    Private Sub InvokeStartedCallback(ByVal message As String)
        If Me.ProgressCallback IsNot Nothing Then
            Me.ProgressCallback.Started(message)
        End If
    End Sub

    Private Sub InvokeCompletedCallback(ByVal message As String)
        If Me.ProgressCallback IsNot Nothing Then
            Me.ProgressCallback.Completed(message)
        End If
    End Sub

    Private Sub InvokeProgressCallback(ByVal progressPercent As Single, ByVal message As String)
        If Me.ProgressCallback IsNot Nothing Then
            Me.ProgressCallback.InvokeProgress(progressPercent, message)
        End If
    End Sub

    Private Sub InvokeNotifyCallback(ByVal message As String)
        If Me.ProgressCallback IsNot Nothing Then
            Me.ProgressCallback.Notify(message)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Expands &lt;OCP_CURRENTDATE[:fmt]&gt; (current local time) and &lt;OCP_AIRDATE[:fmt]&gt;
    ''' (airDateUtc converted to local time) inside str. The tag names are matched without regard to
    ''' case. Any other &lt;OCP_...&gt; tag is copied through unchanged. Without a format, the
    ''' culture's short date pattern is used. Example "Show_&lt;OCP_AIRDATE:yyyyMMdd&gt;.mp3": the
    ''' match is at index 5 with length 22, Mid(str,1,5) gives "Show_", the tag becomes the air date
    ''' as yyyyMMdd, li becomes 28, and Mid(str,28) appends ".mp3".
    ''' </summary>
    Public Function QuickAndDirtyFormatDateTag(str As String, airDateUtc As Date) As String
        Dim sResult As String = ""
        Dim rxdates As Regex
        ' Matches "<OCP_" followed by any characters up to the first ">", so each tag ends at its
        ' own closing bracket.
        rxdates = New Regex("(?i)[<][O][C][P][_]([^>]*)[>]")
        Dim defaultFormat As String = Globalization.CultureInfo.CurrentUICulture.DateTimeFormat.ShortDatePattern
        Dim sections As MatchCollection = rxdates.Matches(str)
        Dim len As Integer = sections.Count
        ' With no tags the input is returned as it is.
        If len = 0 Then
            sResult = str
        Else
            Dim li As Integer = 1
            For ti As Integer = 0 To len - 1
                Dim tt As String = sections(ti).Value
                ' Mid is 1-based while Match.Index is 0-based, hence the +1. This copies the
                ' literal text between the previous tag and this one.
                sResult = sResult & Mid(str, li, sections(ti).Index - li + 1)
                If tt.ToUpper.StartsWith("<OCP_CURRENTDATE") Then
                    If Not tt.IndexOf(":") < 0 Then
                        Dim tf() As String
                        ' The closing ">" is dropped before splitting. A format that itself
                        ' contains ":" (such as "HH:mm") gives more than two parts and falls back
                        ' to the default pattern.
                        tf = Split(tt.Substring(0, tt.Length - 1), ":")
                        If tf.GetUpperBound(0) = 1 Then
                            ' An invalid custom format leaves the original tag text in the output
                            ' instead of failing the publish.
                            Try
                                sResult = sResult & Now.ToString(tf(1))
                            Catch ex As Exception
                                ' Unknown / invalid format so just ignore the custom tag and add it as is
                                sResult = sResult & tt
                            End Try
                        Else
                            sResult = sResult & Now.ToString(defaultFormat)
                        End If
                    Else
                        sResult = sResult & Now.ToString(defaultFormat)
                    End If
                ElseIf tt.ToUpper.StartsWith("<OCP_AIRDATE") Then
                    If Not tt.IndexOf(":") < 0 Then
                        Dim tf() As String
                        tf = Split(tt.Substring(0, tt.Length - 1), ":")
                        If tf.GetUpperBound(0) = 1 Then
                            Try
                                sResult = sResult & airDateUtc.ToLocalTime().ToString(tf(1))
                            Catch ex As Exception
                                ' Unknown / invalid format so just ignore the custom tag and add it as is
                                sResult = sResult & tt
                            End Try
                        Else
                            sResult = sResult & airDateUtc.ToLocalTime().ToString(defaultFormat)
                        End If
                    Else
                        sResult = sResult & airDateUtc.ToLocalTime().ToString(defaultFormat)
                    End If
                Else
                    sResult = sResult & tt
                End If
                ' Next 1-based position just past this tag, used as the start of the following
                ' literal run.
                li = sections(ti).Index + sections(ti).Length + 1
            Next
            ' Appends the text that follows the last tag.
            sResult = sResult & Mid(str, sections(len - 1).Index + sections(len - 1).Length + 1)
        End If
        Return sResult
    End Function

#Region " Progress Event Handlers "

    ''' <summary>
    ''' Caption changes from the Mixcloud publisher keep the current percentage and show the new
    ''' caption.
    ''' </summary>
    Private Sub progcaption(sender As ProgressClass, e As String)
        If Me.ProgressCallback IsNot Nothing Then
            Me.ProgressCallback.InvokeProgress(sender.CurrentActionProgress, e)
        End If
    End Sub

    ''' <summary>
    ''' Percentage changes from the Mixcloud publisher keep the current caption.
    ''' </summary>
    Private Sub progaction(sender As ProgressClass, e As ProgressClass.ProgressChangedEventArgs)
        If Me.ProgressCallback IsNot Nothing Then
            Me.ProgressCallback.InvokeProgress(e.NewValue, sender.CurrentActionCaption)
        End If
    End Sub

#End Region

#Region " Compiler Event Handlers "

    ''' <summary>
    ''' Runs when the compiler finishes exporting. It converts the compiled WAV to the configured
    ''' format when that format is not Default. Failures here are reported through Notify and the
    ''' log file but are never rethrown, so the caller still publishes whatever TempFilename points
    ''' at.
    ''' </summary>
    Private Sub mCompiler_ExportCompleted(sender As Object, e As EventArgs) Handles mCompiler.ExportCompleted
        ___BRDebug.EnterMethod()

        If Me.mbCancelled Then
            ___BRDebug.ExitMethod("Compilation was cancelled by user")
            Exit Sub
        End If

        Try
            Dim bConverterFound As Boolean
            Dim bConvertOk As Boolean
            Dim retVal As ConverterReturnCodeEnum

            ' Calc secs
            Dim dblSeconds As Double
            ' Total of SecondsCompiled over all compiled items.
            dblSeconds = Me.mCompiler.Items.Sum(Function(it) it.SecondsCompiled)

            ' Convert output file
            Dim bDoConvert As Boolean = Not Me.Configuration.AudioFormat.Equals(LoggingAudioFormat.Default)
            If bDoConvert Then

                Dim sConverterPath As String = Me.GetConverterPath
                ' A missing converter is not an error at this point; it is reported in the error
                ' checks further down.
                bConverterFound = CheckFileExists(sConverterPath)
                If bConverterFound Then
                    Me.InvokeProgressCallback(100, "Converting to output format...")
                    ' Convert the file to our desired format
                    Dim converter As New FileConverter
                    converter.ConverterPath = sConverterPath
                    ' The converted file gets a new temp name with the target format's extension,
                    ' and it is tracked so that Close deletes it.
                    Me.mCompiler.OutputFilename = IO.Path.ChangeExtension(My.Computer.FileSystem.GetTempFileName(), Me.Configuration.AudioFormat.Extension)
                    Me.TempFiles.Add(Me.mCompiler.OutputFilename)
                    Dim cnvParam As New FileConverter.FileConverterParams
                    ' The source is the compiler's WAV output, described to the converter as 44100
                    ' Hz stereo by the two settings that follow.
                    cnvParam.SourceFile = Me.mCompiler.TempFilename
                    cnvParam.RootDir = IO.Path.GetTempPath
                    cnvParam.InFrequency = 44100
                    cnvParam.InChannels = 2
                    cnvParam.OutFormat = Me.Configuration.AudioFormat
                    cnvParam.DestFile = mCompiler.OutputFilename
                    cnvParam.TimeOut = 600000
                    cnvParam.Priority = Threading.ThreadPriority.Normal
                    cnvParam.IsLogProcessorConversion = False
                    cnvParam.LogName = Me.mCompiler.LogInfo.LogName

                    retVal = converter.Convert(cnvParam)

                    ' Only on Ok is TempFilename switched to the converted file. Otherwise
                    ' publishing uses the unconverted WAV.
                    bConvertOk = (retVal = ConverterReturnCodeEnum.Ok)
                    If bConvertOk Then
                        ' Conversion OK
                        Me.mCompiler.TempFilename = cnvParam.DestFile
                    End If
                End If

            End If

            ' Check for user cancel
            If Me.mbCancelled Then
                Me.Configuration.AddToLogFile("Compilation cancelled.", True)
                Me.InvokeProgressCallback(100, "Compilation cancelled.")
                ' Exit Try skips the error reporting; the debug exit at the end still runs.
                Exit Try
            End If

            ' Check for errors
            If bDoConvert Then
                If Not bConverterFound Then
                    ' Converter not found: the file is still published, but in the compiled
                    ' format, and the user is told.
                    Dim sMsg As String = "The Compilation finished but the output file was not converted to the desired format because the Converter application was not found."
                    Me.InvokeNotifyCallback(sMsg)
                    Me.Configuration.AddToLogFile(sMsg, True)
                ElseIf bConvertOk = False Then
                    ' retVal is formatted into the message, so the return code appears in the
                    ' user's notice.
                    Dim sMsg As String = String.Format("The Compilation finished but the output file was not converted to the desired format.{0}{1}The error description was '{2}'.", Environment.NewLine, Environment.NewLine, retVal)
                    Me.InvokeNotifyCallback(sMsg)
                    Me.Configuration.AddToLogFile(sMsg, True)
                End If
            End If


        Catch ex As Exception
            ' Unexpected exceptions are logged only; the event handler does not throw back into
            ' the compiler.
            Dim sMsg As String = String.Format("The Conversion failed with the following error:{0}{1}{2}", Environment.NewLine, Environment.NewLine, ex.Message)
            Me.Configuration.AddToLogFile(sMsg, True)
        End Try

        ___BRDebug.ExitMethod(DebugMode.Normal, "mCompiler_ExportCompleted")
    End Sub

    ''' <summary>
    ''' Tries the converter path from two registry locations and then falls back to this
    ''' application's folder. The last candidate is returned even if it does not exist, so the
    ''' caller must check it.
    ''' </summary>
    Private Function GetConverterPath() As String
        ' Check the 64-bit location
        Dim sPath As String = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\GaldeLio\Myriad Logging v5\Server", "ConverterPath", "") & "")
        If Not sPath.EndsWith(Path.DirectorySeparatorChar) Then sPath &= Path.DirectorySeparatorChar
        sPath &= "MLConverter5.exe"
        Dim b As Boolean = CheckFileExists(sPath)
        If Not b Then
            ' Check the 32-bit location
            sPath = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\GaldeLio\Myriad Logging v5\Server", "ConverterPath", "") & "")
            If Not sPath.EndsWith(Path.DirectorySeparatorChar) Then sPath &= Path.DirectorySeparatorChar
            sPath &= "MLConverter5.exe"
            b = CheckFileExists(sPath)
        End If
        If Not b Then
            ' Try the path of this assembly
            sPath = My.Application.Info.DirectoryPath
            If Not sPath.EndsWith(Path.DirectorySeparatorChar) Then sPath &= Path.DirectorySeparatorChar
            sPath &= "MLConverter5.exe"
        End If
        Return sPath
    End Function

    ''' <summary>
    ''' Forwards the compiler's start to the listener's Started callback.
    ''' </summary>
    Private Sub mCompiler_ExportStarted(sender As Object, e As EventArgs) Handles mCompiler.ExportStarted
        Me.InvokeStartedCallback("Compiling audio...")
    End Sub

    Private Sub mCompiler_ItemCompleted(sender As Object, e As EventArgs) Handles mCompiler.ItemCompleted
    End Sub

    ''' <summary>
    ''' Percent = 100 × seconds processed / total seconds from TotalLength; for example, 900 s
    ''' processed of 3600 s reports 25.
    ''' </summary>
    Private Sub mCompiler_ProgressUpdate(sender As Object, e As LoggingCompiler.ProgressEventArgs) Handles mCompiler.ProgressUpdate
        Me.InvokeProgressCallback(CSng(100 * (e.SecondsProcessed / TimeSpan.FromTicks(TotalLength).TotalSeconds)), "Compiling audio...")
    End Sub

#End Region

    ''' <summary>
    ''' Sends one usage event carrying source type, audio format, channels, bit rate, destination
    ''' and length in milliseconds. Any failure goes only to the debug log, so statistics can never
    ''' break creation.
    ''' </summary>
    Private Sub SendTrackingStatistics(audioLength As TimeSpan)
        Try
            Dim eventProperties As New Dictionary(Of String, String)()
            Dim eventMetrics As New Dictionary(Of String, Double)()

            eventProperties.Add("sourceType", Me.Configuration.LogSourceType.ToString())

            eventProperties.Add("audioFormat", Me.Configuration.AudioFormat.Format.ToString())
            eventProperties.Add("audioChannels", Me.Configuration.AudioFormat.Channels.ToString())
            ' Val keeps only the leading number of the bit-rate value.
            eventProperties.Add("audioBitRate", Val(Me.Configuration.AudioFormat.BitRate).ToString())

            eventProperties.Add("destinationType", Me.Configuration.PublishType.ToString())

            eventMetrics.Add("audioLength", audioLength.TotalMilliseconds)

            AppMetrics.TrackEvent("ListenAgain.Created", eventProperties, eventMetrics)

        Catch ex As Exception
            ___BRDebug.AppendException(DebugMode.Normal, ex)
        End Try
    End Sub

    ''' <summary>
    ''' The flag is set before awaiting the stop, so that when Run returns, CreateListenAgainAsync
    ''' and ExportCompleted already see the cancellation and skip conversion and publishing.
    ''' </summary>
    Public Async Function Cancel() As Task
        ___BRDebug.EnterMethod()

        Me.mbCancelled = True
        Await Me.mCompiler.StopAsync

        Me.InvokeCompletedCallback("Listen Again creation cancelled.")
        ___BRDebug.ExitMethod()
    End Function

#Region " File Creation: Public method "

    ''' <summary>
    ''' Runs one full creation. It locates the log's connection string and audio root folder, checks
    ''' the requested range, compiles the audio (the conversion happens in ExportCompleted), then
    ''' publishes and records statistics. Errors are logged and rethrown. The Completed callback and
    ''' compiler disposal always happen in Finally.
    ''' </summary>
    Public Async Function CreateListenAgainAsync() As Task
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        Dim sMsg As String = ""

        Try

            ' Reset cancelled flag
            Me.mbCancelled = False

            ' Set progress START callback
            Me.InvokeStartedCallback(String.Format("Reading Log {0}...", Me.Configuration.LogName))

            ' Clear the log?
            If Configuration.ClearLogFile Then
                ' The log file is only deleted when it exists; a delete failure is written to the
                ' debug log and the run continues.
                If CheckFileExists(Configuration.LogFile) Then
                    Try
                        My.Computer.FileSystem.DeleteFile(Configuration.LogFile)
                    Catch ex As Exception
                        Dim msg As String = String.Format("Failed to delete '{0}': {1}", Configuration.LogFile, ex.Message)
                        ___BRDebug.Append(msg, DebugMode.Normal, DebugIndent.None)
                    End Try
                End If
            End If

            ' Create the temp file name
            Me.TempOutputFile = Path.Combine(Path.GetTempPath(), Now.ToFileTime & ".wav")

            ' Validate path contains log & get con str
            Dim sLogConnStr As String = ""
            Dim conInfo As New LogConnectionInfo
            Dim logCatalogue As New Catalogue
            Dim bLogFound As Boolean
            ' A Catalogue source supplies the connection string of the entry whose ID matches
            ' LogId and marks the log as found. A Database source uses LogSource directly as the
            ' connection string.
            Select Case Me.Configuration.LogSourceType
                Case ListenAgainConfiguration.LogSourceTypeEnum.Catalogue
                    If Not logCatalogue.Read(Me.Configuration.LogSource) Then
                        ' A catalogue that cannot be read stops the run before any database
                        ' access.
                        Throw New System.InvalidOperationException(String.Format("Failed to read Catalogue '{0}'", Me.Configuration.LogSource))
                    End If
                    For Each catEntry As Catalogue.CatalogueEntry In logCatalogue.Items
                        If catEntry.ID = Me.Configuration.LogId Then
                            ' Found it, good, continue...
                            sLogConnStr = catEntry.ConnectionStr
                            bLogFound = True
                            Exit For
                        End If
                    Next
                Case ListenAgainConfiguration.LogSourceTypeEnum.Database
                    sLogConnStr = Me.Configuration.LogSource
            End Select

            ' Check input / Build log conn info
            Dim bResult As Boolean

            ' Try and get the network path from the DB itself
            ' first, get the DB server and store it temporarily in conInfo
            Using sqlcon As New SqlConnection(sLogConnStr) ' Get the SQL server where our Log is
                '  We'll Do 2 separate checks...
                '  First, if there is an Originating location in the settings tbl, use it. (Replace servers - just use the Log-containing server)
                '  Next, if there is a Sharepath in the Log tbl, use it. (Original servers)

                ' Open the connection
                Await sqlcon.OpenAsync()

                '  First, if there is an Originating location in the settings tbl, use it. (Replace servers - just use the Log-containing server)
                Using sqlCmd As New SqlCommand("SELECT [Value] AS NP FROM [SettingsV5] WHERE [Item]='Playback.NetworkPathRoot'", sqlcon)
                    ' Execute
                    Using sqlRdr As SqlDataReader = Await sqlCmd.ExecuteReaderAsync()
                        ' Check for empty set
                        bResult = Await sqlRdr.ReadAsync()
                        ' A Playback.NetworkPathRoot setting takes priority: its value becomes a
                        ' UNC root "\\value\".
                        If bResult Then
                            ' Get \\Server
                            conInfo.LogRootDirectory = "\\" & CStr(sqlRdr("NP")) & ""
                            ' Check for trailing slash
                            If Not conInfo.LogRootDirectory.EndsWith(Path.DirectorySeparatorChar) Then conInfo.LogRootDirectory &= Path.DirectorySeparatorChar
                            ' Set flag that we got info
                            bLogFound = True
                        End If
                    End Using
                End Using
                ' Only without that setting is the Log row's SharePath used. It is appended to
                ' whatever LogRootDirectory already holds, and the log name is taken from the same
                ' row.
                If Not bResult Then
                    ' Next, if there is a Sharepath in the Log tbl, use it. (Original servers)
                    ' Set up our SQL command & execute...
                    Using sqlCmd As New SqlCommand("SELECT [SharePath] AS SP,[Name] FROM [Log] WHERE [ID] = @ID", sqlcon)
                        ' Parameterised lookup by LogId.
                        sqlCmd.Parameters.AddWithValue("@ID", Me.Configuration.LogId)
                        ' Execute
                        Using sqlRdr As SqlDataReader = Await sqlCmd.ExecuteReaderAsync()
                            ' Check for empty set
                            bResult = Await sqlRdr.ReadAsync()
                            If bResult Then
                                ' Get \\Server \ Share
                                conInfo.LogRootDirectory &= CStr(sqlRdr("SP"))
                                conInfo.LogName = CStr(sqlRdr("Name")) & ""
                                ' Check for trailing slash
                                If Not conInfo.LogRootDirectory.EndsWith(Path.DirectorySeparatorChar) Then conInfo.LogRootDirectory &= Path.DirectorySeparatorChar
                                ' Set flag that we got info
                                bLogFound = True
                            End If
                        End Using
                    End Using
                End If
            End Using

            ' Dig up the other info
            Select Case Me.Configuration.LogSourceType
                ' A non-blank client override path on the matching catalogue entry replaces any
                ' root found in the database.
                Case ListenAgainConfiguration.LogSourceTypeEnum.Catalogue
                    For Each catEntry As Catalogue.CatalogueEntry In logCatalogue.Items
                        If (catEntry.ID = Me.Configuration.LogId) AndAlso (Not String.IsNullOrWhiteSpace(catEntry.ClientOverridePath)) Then
                            conInfo.LogRootDirectory = catEntry.ClientOverridePath
                            ' We found our log & an override directory, no need to check any further
                            Exit For
                        End If
                    Next
            End Select

            ' Check for trailing slash
            If Not conInfo.LogRootDirectory.EndsWith(Path.DirectorySeparatorChar) Then conInfo.LogRootDirectory &= Path.DirectorySeparatorChar
            ' Check directory exists
            If Not My.Computer.FileSystem.DirectoryExists(conInfo.LogRootDirectory) Then
                ' The audio root must be reachable from this machine before compiling starts.
                Throw New System.InvalidOperationException(String.Format("Directory {0} not found or inaccessible.", conInfo.LogRootDirectory))
            End If

            ' Check path contains log
            If Not bLogFound Then
                ' bLogFound is true only when a catalogue entry matched or one of the two database
                ' lookups returned a row.
                Throw New System.InvalidOperationException(String.Format("Could not find Log: {0}", conInfo.LogRootDirectory))
            End If


            ' Check selection length is OK
            Dim startTime As Date = Me.Configuration.ActualStartTimeUtc
            Dim endTime As Date = Me.Configuration.ActualEndTimeUtc
            ' 117,000,000,000 ticks ÷ 10,000,000 = 11,700 s = 3 h 15 min. The >= test below
            ' rejects a range of exactly that length.
            Const MAX_LENGTH As Long = 117000000000 ' 3 hrs 15 mins
            Dim maxTimespan As TimeSpan = TimeSpan.FromTicks(MAX_LENGTH)
            If (endTime - startTime) >= maxTimespan Then
                Throw New System.InvalidOperationException(String.Format("The time period entered is longer than the maximum allowed export time of {0}.", maxTimespan.ToString))
            End If

            Me.InvokeStartedCallback("Creating file...")

            Dim dayRange As New CompilationTimeRange
            dayRange.StartTime = startTime
            dayRange.EndTime = endTime

            conInfo.DatabaseID = Me.Configuration.LogId
            conInfo.SQLConnection = sLogConnStr

            ' Export this file...
            Me.mCompiler = New LoggingCompiler

            ' Compiler errors are copied into the listen-again log file as they occur.
            Dim eh = Sub(sender As Object, e As LoggingCompiler.ProgressEventArgs)
                         Me.Configuration.AddToLogFile(e.Info, True)
                     End Sub

            AddHandler Me.mCompiler.OnError, eh

            With Me.mCompiler

                .StartTimeUtc = startTime
                .EndTimeUtc = endTime
                .TempFilename = Me.TempOutputFile
                ' The compiled WAV is tracked for Close.
                Me.TempFiles.Add(.TempFilename)
                .OutputFormat = Me.Configuration.AudioFormat
                .LogInfo = conInfo
                ' Sets the compiler's sample rate and channel count from the configured audio
                ' format.
                .Initialise(CInt(Me.Configuration.AudioFormat.Frequency), CInt(Me.Configuration.AudioFormat.Channels))

                ' Gathers the audio segments for the single requested range; TotalLength is passed
                ' in here for the progress calculation.
                .Items = modPlaybackCommon.GetAudioSegments(conInfo, New List(Of CompilationTimeRange) From {dayRange}, Me.TotalLength)

                ' Create cue file?
                .CreateCueFile = Me.Configuration.CreateCueFile
                If .CreateCueFile Then
                    ' The cue file sits beside the WAV with the same base name, and it is tracked
                    ' for deletion.
                    Me.TempFiles.Add(Path.Combine(My.Computer.FileSystem.GetParentPath(.TempFilename), Path.GetFileNameWithoutExtension(.TempFilename) & ".cue"))
                End If

                ' No items, then don't bother
                If .Items.Count = 0 Then
                    ' An empty range fails with a message before the compiler runs.
                    Throw New System.Exception("No audio was found in the Log for the specified time period.")
                End If

                ' Run the compiler
                If Not .Run() OrElse Me.mbCancelled Then
                    ' This will happen if the compile is quit early (Run finishes the file when
                    ' it is stopped, so Cancel's own flag tells)
                    Exit Try
                End If

                ' Publish it
                Await Me.PublishToDestinationAsync(Me.mCompiler.TempFilename, If(.CreateCueFile, Me.mCompiler.CueFile, Nothing))
                ' Reached only after publishing succeeds; this text becomes the Completed callback
                ' message.
                sMsg = "The Listen Again file was created & published."

                Me.Configuration.AddToLogFile(sMsg, False)

                ' Send usage statistics
                Me.SendTrackingStatistics(endTime - startTime)

            End With

            ' Detaches the error-logging handler added before the compile.
            RemoveHandler Me.mCompiler.OnError, eh

        Catch ex As Exception
            ' On failure, the Completed callback receives the exception text. The exception is
            ' still rethrown to the caller.
            sMsg = ex.Message
            Me.Configuration.AddToLogFile("Failed to create Listen Again file : " & ex.Message, True)
            Throw
        Finally
            ' Always signals completion: with the success text, the error text, or an empty string
            ' when the compile was stopped early.
            Me.InvokeCompletedCallback(sMsg)

            ' The compiler is disposed at the end of every run; the next run creates a new one.
            If Me.mCompiler IsNot Nothing Then Me.mCompiler.Dispose()
            ___BRDebug.ExitMethod2(DebugMode.Normal, "")
        End Try

    End Function

#End Region

#Region " Publish media: Public methods "

    ''' <summary>
    ''' Sends the compiled audio, and the cue file when one is given, to the configured destination.
    ''' Destination names can use the date tags from QuickAndDirtyFormatDateTag, filled from the
    ''' range start.
    ''' </summary>
    Private Async Function PublishToDestinationAsync(ByVal audioFile As String, cueFile As String) As Task
        ___BRDebug.EnterMethod()
        Dim prog As ProgressClass = Nothing

        Try

            Me.InvokeProgressCallback(100, "Publishing file...")

            Select Case Me.Configuration.PublishType

                Case ListenAgainConfiguration.PublishDestinationEnum.File
                    ' Publish to file

                    ' Copy the audio file to its destination folder
                    Dim destPath As String = Me.QuickAndDirtyFormatDateTag(Me.Configuration.FileDestination, Me.Configuration.ActualStartTimeUtc)
                    ' Overwrites any existing file at the destination.
                    My.Computer.FileSystem.CopyFile(audioFile, destPath, True)
                    Me.Configuration.AddToLogFile(String.Format("Listen Again audio file written to {0}.", destPath), False)

                    ' Copy the CUE file
                    Dim destCue As String = Path.Combine(My.Computer.FileSystem.GetParentPath(destPath), Path.GetFileNameWithoutExtension(destPath) & ".cue")
                    If Not String.IsNullOrWhiteSpace(cueFile) Then
                        My.Computer.FileSystem.CopyFile(cueFile, destCue, True)
                        Me.Configuration.AddToLogFile(String.Format("Listen Again CUE file written to {0}.", destCue), False)
                    End If

                Case ListenAgainConfiguration.PublishDestinationEnum.Ftp
                    ' Publish to FTP server
                    Dim destPath As String = Me.QuickAndDirtyFormatDateTag(Me.Configuration.FtpDestination, Me.Configuration.ActualStartTimeUtc)
                    ' Example: destination "host/shows/la/file.mp3" gives segments "/", "shows/",
                    ' "la/", "file.mp3". sDir joins them and then removes the file name, leaving
                    ' "/shows/la/", and sFile is "file.mp3".
                    Dim u As New Uri("ftp://" & destPath)
                    ' The configured port is appended to the host, so any port written in the
                    ' destination text is not used here.
                    Dim sServer As String = u.Host & ":" & Me.Configuration.FtpPort
                    Dim sDir As String = Join(u.Segments.ToArray(), "")
                    Dim sFile As String = u.Segments(u.Segments.Count - 1)
                    sDir = sDir.Replace(sFile, "")
                    ' Publish the audio files
                    Await Me.FtpUploadFileAsync(sServer, Me.Configuration.FtpUsername, Me.Configuration.FtpPassword, audioFile, sDir, sFile)
                    Me.Configuration.AddToLogFile(String.Format("Listen Again audio file uploaded to {0}/{1}.", sServer, sDir), False)
                    ' Publish the cue file
                    If Not String.IsNullOrWhiteSpace(cueFile) Then
                        ' The cue file is uploaded to the same directory, under the audio's base
                        ' name with a .cue extension.
                        Await Me.FtpUploadFileAsync(sServer, Me.Configuration.FtpUsername, Me.Configuration.FtpPassword, cueFile, sDir, Path.GetFileNameWithoutExtension(sFile) & ".cue")
                        Me.Configuration.AddToLogFile(String.Format("Listen Again CUE file uploaded to {0}/{1}.", sServer, sDir), False)
                    End If

                Case ListenAgainConfiguration.PublishDestinationEnum.Mixcloud
                    ' Publish to Mixcloud
                    Dim p As New Mixcloud.MixcloudUpload
                    ' The publishable item must already be a Mixcloud upload; anything else stops
                    ' the publish with an error.
                    p = TryCast(Me.Configuration.PublishableItem, Mixcloud.MixcloudUpload)
                    If p Is Nothing Then
                        Throw New InvalidOperationException("There is no Mixcloud item to publish.")
                    End If

                    ' Apply tags to the show name (for this upload: the item keeps its template)
                    Dim nameTemplate As String = p.Name
                    ' The tagged name is used for this upload only; the Finally block below
                    ' restores the template so later runs expand it again.
                    p.Name = Me.QuickAndDirtyFormatDateTag(p.Name, Me.Configuration.ActualStartTimeUtc)

                    ' Set the settings for our publisher & publish
                    Dim mixSettings As New Mixcloud.MixcloudSettings
                    mixSettings.AccessToken = Me.Configuration.MixcloudAuthToken
                    Dim mixPublisher As New Mixcloud.MixcloudPublisher(mixSettings)
                    mixPublisher.SilentMode = SilentMode

                    ' Add progress callbacks
                    prog = New ProgressClass
                    AddHandler prog.CurrentProgressChangedEvent, AddressOf Me.progaction
                    AddHandler prog.CurrentActionCaptionChangedEvent, AddressOf Me.progcaption
                    mixPublisher.Progress = prog

                    ' Set the complete calculated audio file path to the MixcloudUpload object
                    Await mixPublisher.CheckIsAuthorisedAsync(mixPublisher.SilentMode)
                    ' Uses the compiler's current TempFilename, which is the converted file if
                    ' conversion succeeded.
                    p.AudioFile = Me.mCompiler.TempFilename

                    ' Add sections if wanted
                    If Me.Configuration.CreateCueFile Then
                        p.Sections.Clear()
                        Dim l As List(Of [Event]) = Me.mCompiler.GetNowPlayingItems()
                        For Each e As [Event] In l
                            Dim sec As New Mixcloud.MixcloudUploadSection
                            sec.TrackTitle = e.Title
                            sec.ArtistName = e.Artist
                            ' Mixcloud wants the time from the start of the mix: the section's
                            ' time of day carries that offset. An item that began before the
                            ' mix starts it.
                            Dim offset As TimeSpan = e.StartTimeUTC - Me.mCompiler.StartTimeUtc
                            ' Example: an item starting 90 s after the compile start gets
                            ' Date.MinValue plus 90 s; an item that began before the start is
                            ' clamped to zero.
                            sec.StartDate = Date.MinValue.Add(If(offset > TimeSpan.Zero, offset, TimeSpan.Zero))
                            ' Blank titles and artists are replaced with placeholders before the
                            ' section is added.
                            If String.IsNullOrWhiteSpace(sec.TrackTitle) Then sec.TrackTitle = "Unknown Title"
                            If String.IsNullOrWhiteSpace(sec.ArtistName) Then sec.ArtistName = "Unknown Artist"
                            p.Sections.Add(sec)
                        Next
                    End If

                    ' Publish it
                    Try
                        ' Publishes Configuration.PublishableItem, the same object as p, so the
                        ' name and section changes above apply to it.
                        Await mixPublisher.PublishItemAsync(Me.Configuration.PublishableItem)
                    Finally
                        p.Name = nameTemplate
                    End Try
                    Me.Configuration.AddToLogFile(String.Format("Listen Again audio file '{0}' published to Mixcloud.", Me.Configuration.PublisherTitle), False)

            End Select

        Catch ex As Exception
            ___BRDebug.AppendException2(ex)
            Throw
        Finally
            If prog IsNot Nothing Then
                RemoveHandler prog.CurrentProgressChangedEvent, AddressOf Me.progaction
                RemoveHandler prog.CurrentActionCaptionChangedEvent, AddressOf Me.progcaption
            End If
            ___BRDebug.ExitMethod()
        End Try
    End Function


#End Region

#Region " FTP Upload: Private methods "

    ''' <summary>
    ''' Creates each directory level of remoteDir in turn and then uploads localFile in binary to
    ''' server/remoteDir/remoteFileName. Each block written reports upload progress.
    ''' </summary>
    Private Async Function FtpUploadFileAsync(ByVal server As String, ByVal user As String,
                                  ByVal pass As String, ByVal localFile As String, ByVal remoteDir As String,
                                  ByVal remoteFileName As String) As Task
        ' The password is masked in the debug trace.
        ___BRDebug.EnterMethod(String.Format("Server: {0}, User: {1}, Password: {2}, LocalFile: {3}, RemoteDir: {4}, Remotefilename: {5}",
                                    server, user, "********", localFile, remoteDir, remoteFileName))
        Dim reqFtp As FtpWebRequest = Nothing
        Try

            'create ftp directories if they dont exist
            If Not server.EndsWith("/") Then server &= "/"
            If Not String.IsNullOrWhiteSpace(remoteDir) Then
                For Each DirSeg As String In Split(remoteDir, "/").Where(Function(d) Not String.IsNullOrWhiteSpace(d))
                    Try
                        ___BRDebug.Append(String.Format("Creating FTP directory ftp://{0}{1}", server, DirSeg), DebugMode.Normal, DebugIndent.None)
                        reqFtp = WebRequest.Create("ftp://" & server & DirSeg)
                        reqFtp.Method = WebRequestMethods.Ftp.MakeDirectory
                        reqFtp.Credentials = New NetworkCredential(user, pass)
                        Using responce As FtpWebResponse = Await reqFtp.GetResponseAsync()
                        End Using
                    Catch ex As Exception
                        ' swallow exceptions from creating existing directories
                    End Try

                    ' Add this dir to our destination
                    server &= DirSeg & "/"
                Next
            End If

            ' Get our request ready
            reqFtp = WebRequest.Create("ftp://" & server & remoteFileName)
            With reqFtp
                .Credentials = New NetworkCredential(user, pass)
                ' Binary, plain (no SSL) upload; passive mode follows the configuration.
                .KeepAlive = False
                .UseBinary = True
                .EnableSsl = False
                .UsePassive = Me.Configuration.FtpPassiveMode
                .Method = WebRequestMethods.Ftp.UploadFile
            End With

            ' FTP the file here
            Using fs As New FileStream(localFile, FileMode.Open)
                Dim L As Long = fs.Length

                Using reqStrm As IO.Stream = Await reqFtp.GetRequestStreamAsync()

                    Dim buf(2048) As Byte
                    Dim ct As Integer
                    Dim os As Integer = 0

                    ' Each pass writes one buffer and reports os/L as a percentage. The loop ends
                    ' after the read that returns 0 bytes, and that last pass writes nothing.
                    Do
                        ct = fs.Read(buf, 0, buf.Length)
                        Await reqStrm.WriteAsync(buf, 0, ct)
                        os = os + ct
                        Me.InvokeProgressCallback(CSng((os / L)) * 100.0F, "Uploading file...")
                    Loop While ct <> 0
                    reqStrm.Flush()

                End Using
            End Using

            ' Log this action
            Me.Configuration.AddToLogFile(String.Format("Uploaded {0} to {1}/{2}", remoteFileName, server, remoteDir), False)

        Catch ex As Exception
            ___BRDebug.AppendException2(ex)
            Throw
        Finally
            ___BRDebug.ExitMethod()
        End Try
    End Function

#End Region

End Class
