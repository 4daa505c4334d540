' Compiles a list of logged audio segments into one 16-bit PCM WAV file, then optionally writes a
' cue sheet of now-playing metadata and builds an HTML compilation report. Callers set
' TempFilename and the other properties, call Initialise to create the destination file and
' encoder, fill Items, call Run, and finally call Terminate, which closes and deletes the
' temporary files. Run takes the items in list order. For each one it opens the preview or full
' audio with an Opus or other reader, seeks to the file offset, and pushes buffers through the
' encoder into the destination. Progress, item completion and failures are raised as events.
' StopAsync sets a cancel flag that Run polls, then waits on a ManualResetEvent that Run signals
' in its Finally block.
Imports System.Data.OleDb
Imports PSqAUDIOFILE2Lib
Imports PSqAUDIOCOMPRESS2Lib
Imports GaldeLio.Common5.Classes
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Text

Public Class LoggingCompiler
    Implements IDisposable

    ''' <summary>
    ''' Raised after every buffer written, carrying the source file name and the total seconds
    ''' written to the destination so far, across all items.
    ''' </summary>
    Public Event ProgressUpdate(sender As Object, e As ProgressEventArgs)
    Public Event ItemCompleted(sender As Object, e As EventArgs)
    Public Event ExportStarted(sender As Object, e As EventArgs)
    Public Event ExportCompleted(sender As Object, e As EventArgs)

    ''' <summary>
    ''' One segment to compile. The engine item supplies file names, times, file offset and audio
    ''' length. Items sharing a TimeRange are grouped into one report row. Run fills in DidCompile,
    ''' SecondsCompiled and Information.
    ''' </summary>
    Public Class CompilationItem
        Public TimeRange As New CompilationTimeRange
        Public Information As String
        Public CompileEngineItem As EngineItem
        Public DidCompile As Boolean
        Public SecondsCompiled As Double
    End Class

    Public Sub New()
    End Sub

    Public Class ProgressEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' The seconds value passed by this class is always the running total in the destination
        ''' file, not the seconds of the current item.
        ''' </summary>
        Public Sub New(ByRef information As String, seconds As ULong)
            Info = information
            SecondsProcessed = seconds
        End Sub

        Public Info As String
        Public SecondsProcessed As ULong
    End Class

    Property CompilationReport As String
    Property Items As List(Of CompilationItem)
    Property OutputFilename As String
    ''' <summary>
    ''' Initialise creates this WAV file and Run writes into it; Terminate deletes it, so the result
    ''' must be copied elsewhere before Terminate is called.
    ''' </summary>
    Property TempFilename As String
    Property TempWavFilename As String
    Property OutputFormat As LoggingAudioFormat
    Property Cancelled As Boolean
    Property CompletedItems As Integer
    Property LogInfo As LogConnectionInfo
    ''' <summary>
    ''' When set and the preview file exists, Run reads the preview; if the preview fails to open it
    ''' falls back to Filename.
    ''' </summary>
    Property UsePreviewAudio As Boolean

    ''' <summary>
    ''' Raised for each item that can't be compiled; Info tells why.
    ''' </summary>
    Public Event OnError(sender As Object, e As ProgressEventArgs)

    ''' <summary>
    ''' The time range being compiled (UTC). GetNowPlayingItems and the cue file use it.
    ''' </summary>
    Property StartTimeUtc As Date
    Property EndTimeUtc As Date
    ''' <summary>
    ''' When set, Run also writes a cue sheet of the range's now-playing items beside TempFilename,
    ''' and CueFile holds its path.
    ''' </summary>
    Property CreateCueFile As Boolean
    Property CueFile As String

    ''' <summary>
    ''' The now-playing events of the log that overlap StartTimeUtc to EndTimeUtc, in time order.
    ''' </summary>
    Public Function GetNowPlayingItems() As List(Of [Event])
        ___BRDebug.EnterMethod()
        Dim result As New List(Of [Event])
        Try
            Using conn As New SqlClient.SqlConnection(LogInfo.SQLConnection)
                conn.Open()
                ' The overlap test keeps events that start before EndTimeUtc and either end after
                ' StartTimeUtc or have no end yet, e.g. an event from 09:58 to 10:03 is returned
                ' for a 10:00 to 11:00 range.
                Using cmd As New SqlClient.SqlCommand("SELECT [Description],[Title],[Artist],[Source],[StartTime],[EndTime] FROM [Events] WHERE [LogId] = @LogId AND [Type] = @Type AND [SubType] = @SubType" &
                                                      " AND [StartTime] < CONVERT(datetime2, @EndTime) AND ([EndTime] > CONVERT(datetime2, @StartTime) OR [EndTime] IS NULL) ORDER BY [StartTime]", conn)
                    With cmd.Parameters
                        .AddWithValue("@LogId", LogInfo.DatabaseID)
                        .AddWithValue("@Type", CInt([Event].EventTypeEnum.Metadata))
                        .AddWithValue("@SubType", CInt([Event].EventSubTypeEnum.NowPlaying))
                        ' Both bounds are sent as fixed-format text and converted with
                        ' CONVERT(datetime2, ...) on the server, so the format must be one
                        ' datetime2 accepts.
                        .AddWithValue("@StartTime", ToFixedFormat(StartTimeUtc, DateFormatEnum.dfYYYYMMDDHHMMSSFFF))
                        .AddWithValue("@EndTime", ToFixedFormat(EndTimeUtc, DateFormatEnum.dfYYYYMMDDHHMMSSFFF))
                    End With
                    Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader
                        While reader.Read
                            Dim item As New [Event](LogInfo.SQLConnection) With {
                                .LogId = LogInfo.DatabaseID,
                                .Type = [Event].EventTypeEnum.Metadata,
                                .SubType = [Event].EventSubTypeEnum.NowPlaying,
                                .Description = SafeItem(reader, "Description", ""),
                                .Title = SafeItem(reader, "Title", ""),
                                .Artist = SafeItem(reader, "Artist", ""),
                                .Source = CInt(Val(SafeItem(reader, "Source", "0"))),
                                .StartTimeUTC = CDate(reader("StartTime"))}
                            ' Events still running have a null EndTime and keep the default
                            ' EndTimeUTC.
                            If Not IsDBNull(reader("EndTime")) Then item.EndTimeUTC = CDate(reader("EndTime"))
                            result.Add(item)
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' On failure the error goes out through OnError and the rows read so far are returned,
            ' possibly none, so WriteCueFile still writes a header-only sheet.
            ___BRDebug.AppendException2(ex)
            RaiseEvent OnError(Me, New ProgressEventArgs("Could not read the now-playing items: " & ex.Message, CULng(mSecondsWritten)))
        End Try
        ___BRDebug.ExitMethod(result.Count & " items")
        Return result
    End Function

    ''' <summary>
    ''' Writes the cue sheet: one track per now-playing item, indexed by its offset from
    ''' StartTimeUtc (minutes:seconds:frames, 75 frames a second).
    ''' </summary>
    Private Sub WriteCueFile()
        ' The cue sheet sits beside TempFilename with the same base name, e.g. show.wav gives
        ' show.cue, and overwrites any existing file of that name.
        CueFile = IO.Path.Combine(IO.Path.GetDirectoryName(TempFilename), IO.Path.GetFileNameWithoutExtension(TempFilename) & ".cue")
        ' Cue fields are wrapped in double quotes, so embedded double quotes become single quotes;
        ' Nothing becomes an empty field.
        Dim cueText = Function(text As String) If(text, "").Replace("""", "'")
        Dim sb As New StringBuilder
        sb.AppendLine("TITLE """ & cueText(LogInfo?.LogName) & """")
        sb.AppendLine("FILE """ & IO.Path.GetFileName(TempFilename) & """ WAVE")
        Dim track As Integer = 0
        For Each item In GetNowPlayingItems()
            Dim offset As TimeSpan = item.StartTimeUTC - StartTimeUtc
            ' An event that began before the range (it overlaps the start) is clamped to offset
            ' zero.
            If offset < TimeSpan.Zero Then offset = TimeSpan.Zero
            track += 1
            sb.AppendLine(String.Format("  TRACK {0:00} AUDIO", track))
            sb.AppendLine("    TITLE """ & cueText(item.Title) & """")
            sb.AppendLine("    PERFORMER """ & cueText(item.Artist) & """")
            ' Example: an offset of 1 h 2 min 3.5 s gives floor(62.058) = 62 minutes, 3 seconds
            ' and 500 * 75 \ 1000 = 37 frames, so INDEX 01 62:03:37; minutes are not wrapped at
            ' 60.
            sb.AppendLine(String.Format("    INDEX 01 {0:00}:{1:00}:{2:00}", Math.Floor(offset.TotalMinutes), offset.Seconds, offset.Milliseconds * 75 \ 1000))
        Next
        IO.File.WriteAllText(CueFile, sb.ToString)
    End Sub

    Private mTempFiles As New List(Of String)
    Private mOutputFilename As String = ""
    ''' <summary>
    ''' Total duration of the destination file in seconds, refreshed after every write and reset to
    ''' zero by Terminate.
    ''' </summary>
    Private mSecondsWritten As Double
    Private mbCancelled As Boolean
    ''' <summary>
    ''' Starts signalled so StopAsync returns at once when no run is active; Run resets it on entry
    ''' and sets it again in Finally.
    ''' </summary>
    Private mEvent As New ManualResetEvent(True)
    Private mOutputFrequency As Integer
    Private mOutputChannels As Integer

    Private mNCTDest As AudioFile2
    Private mNCTCompress As AudioCompress2

    ''' <summary>
    ''' Must be called before Run, with TempFilename set. It replaces Items with an empty list, so
    ''' items have to be added afterwards. Any exception is rethrown unchanged.
    ''' </summary>
    Public Function Initialise(outputFrequency As Integer, outputChannels As Integer) As Boolean
        mOutputFrequency = outputFrequency
        mOutputChannels = outputChannels

        Items = New List(Of CompilationItem)

        Try

            mNCTDest = New AudioFile2()

            'Set the correct settings for writing
            mNCTDest.SetFormatArray(mOutputFrequency, mOutputChannels)
            mNCTDest.SetFormatPCM(outputFrequency, outputChannels, PSqAUDIOFILE2Lib.BitsPerSampleConstants.BPS_16_BIT)
            mNCTDest.CreateFile(TempFilename, PSqAUDIOFILE2Lib.FormatTypeConstants.WAV)
            mNCTDest.SetFormatArray(mOutputFrequency, mOutputChannels)

            mNCTCompress = New AudioCompress2()

            ' A Status of zero after CreateFile is treated as a failed create and reported as an
            ' IOException.
            If mNCTDest.Status = 0 Then
                Throw New IO.IOException("Could not create the destination file.")
            End If

        Catch ex As Exception
            Throw
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Closes the destination and deletes both temporary files, ignoring delete failures such as a
    ''' missing file; only a CloseFile error reaches the caller.
    ''' </summary>
    Public Function Terminate() As Boolean
        Try
            mNCTDest?.CloseFile()

            mNCTDest = Nothing

            Try
                My.Computer.FileSystem.DeleteFile(TempFilename)
            Catch ex As Exception
            End Try
            Try
                My.Computer.FileSystem.DeleteFile(TempWavFilename)
            Catch ex As Exception
            End Try

            mSecondsWritten = 0
        Catch ex As Exception
            Throw
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Returns the seconds written, converted from Double to ULong by rounding.
    ''' </summary>
    Function GetProgress() As ULong
        Return mSecondsWritten
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

    Private disposedValue As Boolean
    ''' <summary>
    ''' Only the wait handle is released here; the audio objects are released through Terminate.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                mEvent?.Dispose()
            End If
        End If
        disposedValue = True
    End Sub

    Function Run() As Boolean
        ' 48000 shorts of interleaved 48 kHz stereo input, which is half a second of audio per
        ' read.
        Dim audioBuffer(48000 - 1) As Short
        Dim BytesRead As Integer
        Dim bytesWritten As Integer

        mbCancelled = False
        ' Marks a run as in progress so a StopAsync call blocks until Finally signals completion.
        mEvent.Reset()
        Dim lar As ILoggingAudioReader = Nothing
        Try

        CompletedItems = 0
        RaiseEvent ExportStarted(Me, EventArgs.Empty)
        Dim totalTimeCompiled As TimeSpan
        For Each item In Items
            Dim itemDuration = item.CompileEngineItem.EndTimeUTC - item.CompileEngineItem.StartTimeUTC

            Dim pauseFile = item.CompileEngineItem.FileOffset > TimeSpan.Zero
            Dim durationTicks = itemDuration.Ticks
            ' Rounds the duration up to whole seconds by moving the engine item's EndTimeUTC, e.g.
            ' 10.3 s leaves a remainder of 3,000,000 ticks, so 7,000,000 ticks are added, giving
            ' 11 s.
            If itemDuration.Ticks Mod TimeSpan.TicksPerSecond > 0 Then 'Ignore if exactly whole number of seconds.
                'Find difference to the next whole second, then add this to the EndTime so we have whole seconds
                Dim remainingTicksToAdd = TimeSpan.TicksPerSecond - (itemDuration.Ticks Mod TimeSpan.TicksPerSecond)
                Dim roundedUpDuration = TimeSpan.FromTicks(itemDuration.Ticks + remainingTicksToAdd)
                durationTicks = roundedUpDuration.Ticks
                item.CompileEngineItem.EndTimeUTC = item.CompileEngineItem.StartTimeUTC + TimeSpan.FromTicks(durationTicks)
            End If
            If durationTicks > 0 Then
                totalTimeCompiled += TimeSpan.FromTicks(durationTicks) 'This uses the rounded value
            End If

        Next

        Dim currentShowDuration As TimeSpan
        ' Output stops once the whole file reaches the summed length of the items' time ranges.
        For Each range In Items.Select(Function(it) it.TimeRange).Distinct()
            ' Each distinct range counts once even when several items share it, e.g. ranges
            ' 10:00–11:00 and 14:00–14:30 give a show length of 1:30:00.
            currentShowDuration += range.EndTime - range.StartTime
        Next
        For i = 0 To Items.Count - 1
            Dim item As CompilationItem = Items(i)
            Dim itemDurationSoFar As Double = 0

            Dim audioFileName As String = ""
            Dim format As Integer = -1
            ' The reader is chosen by extension: ".opus" in any letter case uses OpusAudioReader,
            ' any other extension uses NctAudioReader; OpenFile returns 0 on success.
            If UsePreviewAudio AndAlso CheckFileExists(item.CompileEngineItem.PreviewFilename) Then
                If item.CompileEngineItem.PreviewFilename.ToLower.EndsWith(".opus") Then
                    lar = New OpusAudioReader
                Else
                    lar = New NctAudioReader
                End If
                audioFileName = item.CompileEngineItem.PreviewFilename
                format = lar.OpenFile(audioFileName)
                If format <> 0 Then
                    'For some reason we couldn't open the Preview file.  We'll just continue with the fullres file for now.
                    audioFileName = item.CompileEngineItem.Filename
                    If audioFileName.ToLower.EndsWith(".opus") Then lar = New OpusAudioReader Else lar = New NctAudioReader
                    format = lar.OpenFile(audioFileName)
                End If
            Else
                If item.CompileEngineItem.Filename.ToLower.EndsWith(".opus") Then
                    lar = New OpusAudioReader
                Else
                    lar = New NctAudioReader
                End If
                audioFileName = item.CompileEngineItem.Filename
                format = lar.OpenFile(audioFileName)
            End If

            ' An item that can't be opened is marked not compiled, reported through OnError and
            ' skipped; nothing is written to the destination for it.
            If format <> 0 Then
                'Nothing else to do on this item.
                item.DidCompile = False
                item.Information = "Could not open file " & audioFileName
                RaiseEvent OnError(Me, New ProgressEventArgs(item.Information, CULng(mSecondsWritten)))

                Continue For
            End If

            ' The encoder is reinitialised for every item, taking 48 kHz stereo input and
            ' producing the PCM format chosen in Initialise.
            mNCTCompress.SetFormatArray(PSqAUDIOCOMPRESS2Lib.FrequencyConstants.FQ_48_KHZ, PSqAUDIOCOMPRESS2Lib.ChannelsConstants.STEREO)
            mNCTCompress.SetFormatPCM(mOutputFrequency, mOutputChannels, PSqAUDIOCOMPRESS2Lib.BitsPerSampleConstants.BPS_16_BIT)
            mNCTCompress.InitEncoder(PSqAUDIOCOMPRESS2Lib.FormatTypeConstants.WAV)

            'See if we need to set the start of the file...

            If item.CompileEngineItem.FileOffset > TimeSpan.Zero Then
                'We are seeking from the start of the file, so we can use the offset here for the amount to seek.
                Dim seconds = item.CompileEngineItem.FileOffset.Ticks / TimeSpan.TicksPerSecond
                ' An offset at or past the end of the file leaves nothing to read, so the item is
                ' reported and skipped.
                If seconds >= lar.Duration.TotalSeconds Then
                    lar.CloseFile()
                    item.DidCompile = False
                    item.Information = "File " & audioFileName & " starts before the required time."
                    RaiseEvent OnError(Me, New ProgressEventArgs(item.Information, CULng(mSecondsWritten)))
                    Continue For
                End If
                ' The seek position is counted in samples, e.g. an offset of 90.5 s at 48000 Hz
                ' seeks to 4,344,000.
                lar.SeekFile(seconds * lar.Frequency)
            End If

            ' Records where this item begins in the output, measured as the seconds already
            ' written.
            item.TimeRange.PositionInFile = TimeSpan.FromSeconds(mSecondsWritten)
            BytesRead = lar.ReadFile(audioBuffer, bytesWritten)

            ' ReadFile's return is a count of shorts, so only that many are copied and encoded;
            ' BlockCopy needs bytes, hence the factor of 2.
            While BytesRead > 0
                Dim goodBuffer() As Short
                ReDim goodBuffer(BytesRead - 1)

                Buffer.BlockCopy(audioBuffer, 0, goodBuffer, 0, BytesRead * 2)

                ' The encoder returns bytes, which are reinterpreted as 16-bit samples for
                ' WriteFile.
                Dim encodeArray As Byte() = CType(mNCTCompress.EncodeArray(goodBuffer), Byte())
                Dim writeArray(encodeArray.Length / 2 - 1) As Short
                Buffer.BlockCopy(encodeArray, 0, writeArray, 0, encodeArray.Length)
                mNCTDest.WriteFile(writeArray)

                Dim t As TimeSpan = TimeSpan.FromMilliseconds(mNCTDest.Duration)
                mSecondsWritten = t.TotalSeconds
                ' Shorts are divided by 2 for the two interleaved channels, then by the sample
                ' rate, e.g. 96000 shorts at 48000 Hz add 1 s.
                item.SecondsCompiled += writeArray.Count / 2 / mNCTDest.Frequency
                RaiseEvent ProgressUpdate(Me, New ProgressEventArgs(audioFileName, mSecondsWritten))

                ' A cancelled item keeps its partial audio and is marked compiled with a warning.
                ' The For loop then exits, leaving later items not compiled, but the file is still
                ' closed and the report built.
                If mbCancelled Then
                    item.DidCompile = True
                    item.Information = "This item may have been truncated as the Compilation was cancelled."
                    Exit While
                End If

                ' Counts input seconds read from the source, as opposed to SecondsCompiled, which
                ' counts output.
                itemDurationSoFar = itemDurationSoFar + GetAudioBufferDuration(BytesRead * 2, 48000, 2).TotalSeconds
                'Work out if we should stop compiling at this point...
                If TimeSpan.FromSeconds(mSecondsWritten) >= currentShowDuration Then
                    Exit While
                End If
                ' Truncated items stop as soon as the input read reaches their AudioLength.
                If item.CompileEngineItem.IsTruncated Then
                    If itemDurationSoFar >= item.CompileEngineItem.AudioLength.TotalSeconds Then
                        Exit While
                    End If
                End If

                ' Clearing removes samples of the previous read before the next ReadFile fills the
                ' buffer.
                Array.Clear(audioBuffer, 0, audioBuffer.Length)

                Dim remainingCompilationTime As TimeSpan = item.CompileEngineItem.AudioLength - TimeSpan.FromSeconds(item.SecondsCompiled)
                If remainingCompilationTime <= TimeSpan.Zero Then
                    Exit While
                End If
                ' Under a second left, the buffer shrinks so the next read returns only the
                ' remainder, e.g. 0.25 s gives 0.25 * 48000 * 2 = 24000 shorts.
                If remainingCompilationTime < TimeSpan.FromSeconds(1) Then
                    'We need to resize the array if we read too many seconds from the file
                    'This is so that we only read the exact amount of time that we haven't needed as part of the file
                    Array.Resize(audioBuffer, CInt(remainingCompilationTime.TotalSeconds * 48000 * 2))
                End If

                BytesRead = lar.ReadFile(audioBuffer, bytesWritten)
            End While
            ' Each item's reader is closed before moving on, including after a cancel.
            lar.CloseFile()
            lar.Close()

            If mbCancelled Then
                Exit For
            End If

            item.Information = ""
            item.DidCompile = True
            CompletedItems = CompletedItems + 1

            RaiseEvent ItemCompleted(Me, EventArgs.Empty)
        Next

        ' The cue sheet is written only after the destination is closed, and the report is built
        ' last from the per-item results.
        mNCTDest.CloseFile()
        If CreateCueFile Then WriteCueFile()

        RaiseEvent ExportCompleted(Me, EventArgs.Empty)
        CompilationReport = GenerateCompilationReport()
        Return True
        Catch
            ' On any exception the current reader is closed and the exception rethrown; Finally
            ' still releases StopAsync.
            lar?.CloseFile()
            Throw
        Finally
            ' Releases any StopAsync waiting for this run, also when the run fails.
            mEvent.Set()
        End Try
    End Function

    Private Function GetDateForReport(tr As CompilationTimeRange) As String
        Dim dateString As String
        Dim nfi As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        Dim tutc As Date = New Date(tr.StartTime.Ticks, DateTimeKind.Utc)
        Dim today = tutc.ToLocalTime

        ' Only the day of the year is compared, so a range from 23:00 to 01:00 the next day shows
        ' both long dates joined by " - ".
        If tr.EndTime.DayOfYear = tr.StartTime.DayOfYear Then
            dateString = tr.StartTime.ToString(nfi.DateTimeFormat.LongDatePattern)
        Else
            'Time range spanned midnight.
            dateString = tr.StartTime.ToString(nfi.DateTimeFormat.LongDatePattern) & " - " & tr.EndTime.ToString(nfi.DateTimeFormat.LongDatePattern)
        End If
        Return dateString
    End Function
    Private Function GetTimeForReport(dt As DateTime) As String
        dt = dt.ToLocalTime
        Dim nfi As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        ' Converts to local time and keeps whole hours, minutes and seconds only, so milliseconds
        ' are dropped before formatting as hh:mm:ss.
        Return RoundUpToSecond(New TimeSpan(dt.Hour, dt.Minute, dt.Second)).ToString("hh\:mm\:ss")
    End Function
    Private Function GetShortRangeText(ByRef items As IEnumerable(Of CompilationItem), ByRef tr As CompilationTimeRange, ByRef totalTimeCompiled As TimeSpan) As String
        Dim extra As String = ""
        ' A negative value means less audio was compiled than the range covers, e.g. a 1:00:00
        ' range with 0:58:30 compiled gives -0:01:30.
        Dim timeMissing = totalTimeCompiled - (tr.EndTime - tr.StartTime)
        If timeMissing < TimeSpan.Zero Then
            ' The shortfall is shown as a positive time in a red row, followed by one red row per
            ' item of this range that has an Information message.
            extra = "<tr style="" margin-top:4px""><td colspan="" 7"" style="" color:red;text-align:center;border:none"">There is " & RoundUpToSecond(timeMissing.Duration).ToString("hh\:mm\:ss") & " of audio missing from this period.</td></tr>"
            For Each c In items
                If If(c.Information, "").Trim.Length > 0 Then
                    extra = extra & "<tr style="" margin:1px;""><td colspan="" 7"" style="" color:red;text-align:center;border:red 1px solid"">" & c.Information & "</td></tr>"
                End If
            Next
        End If

        Return extra
    End Function
    Private Function GenerateCompilationReport() As String

        'Each day includes the Source, Start time, End Time, Duration and Cumulative duration of each compilation.

        ___BRDebug.EnterMethod()
        Dim Result As String

        ' The HTML template comes from the resources, and its placeholders are replaced in turn.
        Dim sb As New StringBuilder(My.Resources.CoreResources.CompilationReport)

        sb = sb.Replace("#PRODUCTTITLE", "GaldeLio Myriad Logging")
        sb = sb.Replace("#PRODUCTNAME#", "GaldeLio Myriad Logging v5")
        sb = sb.Replace("#LOGNAME#", StrConv(LogInfo.LogName, vbProperCase))
        Try
            ' If the output file's details can't be read, the file name placeholder is left empty.
            Dim fi As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(OutputFilename)
            sb = sb.Replace("#FILENAME#", fi.Name.ToLower)
        Catch ex As Exception
            sb = sb.Replace("#FILENAME#", "")
        End Try

        'This is the time that all loggers (plus delay loggers) must have been recording for.
        Dim distinctTimeRanges As IEnumerable(Of CompilationTimeRange) = Items.Select(Function(it) it.TimeRange).Distinct()

        Dim row As String = ""
        Dim totalTimeCompiled As TimeSpan = TimeSpan.Zero
        For Each tr In distinctTimeRanges

            'Calculate total audio required - this should be the same for each DayPart - 

            Dim itemsForTimeRange = Items.Where(Function(it) it.TimeRange Is tr)
            ' Only items marked compiled are summed, which includes items cut short by a cancel.
            Dim compiled = (From cp In itemsForTimeRange Where cp.DidCompile = True Select TimeSpan.FromSeconds(cp.SecondsCompiled).Ticks).Sum
            'Use compiled for Total Play Time and add along the way.
            Dim timeCompiled = TimeSpan.FromTicks(compiled)

            row &= "<tr>" &
                "<td style="" padding-left:4px"">" & GetDateForReport(tr) & "</td>" &
                "<td style="" padding-left:4px"">" & tr.Source & "</td>" &
                "<td style="" text-align:center"">" & GetTimeForReport(tr.StartTime) & "</td>" &
                "<td style="" text-align:center"">" & GetTimeForReport(tr.EndTime) & "</td>" &
                "<td style="" text-align:center"">" & (tr.EndTime - tr.StartTime).ToString("hh\:mm\:ss") & "</td>" &
                "<td style="" text-align:right;padding-right: 4px"">" & timeCompiled.ToString("hh\:mm\:ss") & "</td>" &
                "<td style="" text-align:right;padding-right: 4px"">" & totalTimeCompiled.ToString("hh\:mm\:ss") & "</td></tr>" &
                GetShortRangeText(itemsForTimeRange, tr, timeCompiled) &
                "<tr style="" height:50px""></tr>"

            row &= Environment.NewLine
            totalTimeCompiled += timeCompiled

        Next
        sb = sb.Replace("#ROWS#", row)

        ' The closing html tag is appended after the template rather than taken from it.
        sb.Append("</html>")
        Result = sb.ToString

        ___BRDebug.ExitMethod()
        Return Result

    End Function

    ''' <summary>
    ''' Sets the flag Run checks after each buffer, then waits on a pool thread until Run signals
    ''' the event; it returns at once if no run is in progress, and always returns True.
    ''' </summary>
    Public Async Function StopAsync() As Task(Of Boolean)
        mbCancelled = True
        Await System.Threading.Tasks.Task.Run(Sub()
                                                  mEvent.WaitOne()
                                              End Sub)
        Return True
    End Function

End Class
