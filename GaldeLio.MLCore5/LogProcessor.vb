' Runs one maintenance pass over a single audio log. It loads the log's settings from the
' MyriadLogging database, deletes segment rows and hour folders older than the delete period, and
' converts aging segments to the archive format and then to the standard format through an
' external converter process. It then removes stale .tmp and .job files. Start drives the pass
' synchronously through Run, which shares one SqlConnection across the stages and checks a cancel
' flag between them; Stop sets that flag and blocks on a ManualResetEvent until the pass ends.
' Problems gathered in a lazily created list may be emailed to administrators at the end, and
' progress is reported through the Message event.
Imports System.Data.SqlClient
Imports System.Text
Imports GaldeLio.Common5
Imports GaldeLio.MLCore5.ModCommon
Imports GaldeLio.OpusAudio

''' <summary>
''' An instance serves one log ID. LogInfo is refreshed from the database at the start of each pass,
''' so the same object can be started again after a pass completes.
''' </summary>
Public Class LogProcessor
    Implements IDisposable

    ''' <summary>
    ''' Raised on the thread running the pass, for start and completion, stage summaries and
    ''' failures; handlers run synchronously inside Start and the stage that raised them.
    ''' </summary>
    Public Event Message(sender As Object, e As LogProcessorEventArgs)
    Public Class LogProcessorEventArgs
        Inherits EventArgs
        Public Property LogID As Integer
        Public Property Message As String

        ''' <summary>
        ''' The ByRef arguments are only read; their values are copied into the two properties.
        ''' </summary>
        Public Sub New(ByRef iLogId As Integer, ByRef sMessage As String)
            LogID = iLogId
            Message = sMessage
        End Sub
    End Class
    ''' <summary>
    ''' Per-log settings filled by ReadLog. The hour thresholds start at Int32.MaxValue, and a value
    ''' of zero or less makes the matching stage or deletion skip entirely.
    ''' </summary>
    Public Class LogProcessorStreamInfo
        Public Property ID As Integer
        Public Property StandardiseAfterHours As Integer = Int32.MaxValue
        Public Property ArchiveAfterHours As Integer = Int32.MaxValue
        Public Property DeleteAfterHours As Integer = Int32.MaxValue
        ''' <summary>
        ''' ReadLog makes this end with a directory separator, so paths are built by plain
        ''' concatenation with relative segment file names and job file names.
        ''' </summary>
        Public Property RootDirectory As String = ""
        ''' <summary>
        ''' Nothing when the matching LogSettings row is missing; ConvertFile then refuses every
        ''' segment for that stage.
        ''' </summary>
        Public Property ArchiveFormat As LoggingAudioFormat
        Public Property StandardFormat As LoggingAudioFormat
        Public Property Name As String = ""
    End Class

    Public Property ConnectionStr As String = ""
    Public Property ConverterPath As String = ""
    Public Property LastError As String = ""

    Private _IsRunning As Boolean
    ''' <summary>
    ''' Reset at Start and set when Run finishes; Stop waits on it, so Stop only returns once the
    ''' pass running on the other thread has ended.
    ''' </summary>
    Private _Event As New System.Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Converter wait limit in milliseconds (600000 ms is 10 minutes), also written into each job
    ''' file as Timeout.
    ''' </summary>
    Private _converterTimeout As Integer = 600000
    ''' <summary>
    ''' Polled between stages and after each converted file; Stop sets it from another thread.
    ''' </summary>
    Private _Cancelled As Boolean
    ''' <summary>
    ''' The list is created on first use of Value, so IsValueCreated tells Run whether any problem
    ''' was recorded during the pass; Start replaces it with a fresh Lazy each time.
    ''' </summary>
    Private _Problems As Lazy(Of List(Of String))
    Private _LogInfo As LogProcessorStreamInfo

    Public Sub New(logId As Integer)
        _LogInfo = New LogProcessorStreamInfo() With {.ID = logId}
        _Problems = New Lazy(Of List(Of String))
    End Sub

    Public ReadOnly Property LogInfo As LogProcessorStreamInfo
        Get
            Return _LogInfo
        End Get
    End Property

    ''' <summary>
    ''' Runs the whole pass on the calling thread and returns True when it ends, or False at once if
    ''' a pass is already running. Because it blocks, cancelling needs Stop called from a different
    ''' thread.
    ''' </summary>
    Public Function Start() As Boolean
        If _IsRunning Then Return False
        EnterMethod2(DebugMode.Normal, "")
        RaiseEvent Message(Me, New LogProcessorEventArgs(_LogInfo.ID, "Processor started"))
        ' Reset before the pass so that a concurrent Stop blocks until Run sets the event again.
        _Event.Reset()
        _Cancelled = False
        _Problems = New Lazy(Of List(Of String))
        _IsRunning = True
        LastError = ""
        Run()
        _Event.Set()
        _IsRunning = False
        RaiseEvent Message(Me, New LogProcessorEventArgs(_LogInfo.ID, "Processor completed"))
        ExitMethod2(DebugMode.Normal, "")
        Return True
    End Function

    ''' <summary>
    ''' Returns True immediately when idle. Otherwise it requests cancellation and blocks until the
    ''' running pass sets _Event; the current query or conversion completes first, since
    ''' cancellation is only polled between steps.
    ''' </summary>
    Public Function [Stop]() As Boolean
        If Not _IsRunning Then Return True
        EnterMethod2(DebugMode.Normal, "")
        _Cancelled = True
        _Event.WaitOne()
        _IsRunning = False
        ExitMethod2(DebugMode.Normal, "")
        Return True
    End Function

    ''' <summary>
    ''' Fills _LogInfo from the Log row and two LogSettings rows on the given open connection. A row
    ''' whose RequestedState is Deleted ends the method early, leaving earlier settings in place and
    ''' LastError unchanged. A missing Log row sets all three thresholds to Integer.MaxValue. Any
    ''' exception is kept in LastError and the method still returns True, so Run carries on with
    ''' whatever was loaded.
    ''' </summary>
    Private Function ReadLog(conn As SqlConnection) As Boolean
        EnterMethod2(DebugMode.Normal, "")
        Try
            ' The USE prefix switches the session database of this connection to MyriadLogging, so
            ' later commands on the same connection without the prefix, such as the RequestedState
            ' checks in the stages, run against it too.
            Using cmd As New SqlCommand("USE MyriadLogging;SELECT ID,Name,RequestedState,StandardiseAfterHours,ArchiveAfterHours,DeleteAfterHours,RootDirectory,AudioFrequency FROM Log WHERE ID = @ID", conn)
                cmd.Parameters.AddWithValue("@ID", _LogInfo.ID)
                Using rdr = cmd.ExecuteReader
                    With _LogInfo
                        If rdr.Read Then
                            ' Exit Try skips the format queries and the LastError reset below, so
                            ' a deleted log keeps whatever values _LogInfo already held.
                            If rdr("RequestedState") = LogDbState.Deleted Then Exit Try
                            .ID = Val(rdr("ID"))
                            .Name = rdr("Name") & ""
                            ' Each threshold passes through ToRange with bounds 0 and
                            ' Integer.MaxValue; a stored 0 later makes the matching stage or
                            ' deletion skip.
                            .StandardiseAfterHours = ToRange(Val(rdr("StandardiseAfterHours")), 0, Integer.MaxValue)
                            .ArchiveAfterHours = ToRange(Val(rdr("ArchiveAfterHours")), 0, Integer.MaxValue)
                            .DeleteAfterHours = ToRange(Val(rdr("DeleteAfterHours")), 0, Integer.MaxValue)
                            .RootDirectory = rdr("RootDirectory") & ""
                            ' Example: a stored root of "X" becomes "X\" on Windows, so
                            ' RootDirectory & FilePath and RootDirectory & "LPS-..." both form
                            ' valid paths.
                            If Not .RootDirectory.EndsWith(System.IO.Path.DirectorySeparatorChar) Then .RootDirectory &= System.IO.Path.DirectorySeparatorChar
                        Else
                            .StandardiseAfterHours = Integer.MaxValue
                            .ArchiveAfterHours = Integer.MaxValue
                            .DeleteAfterHours = Integer.MaxValue
                        End If
                    End With
                End Using
            End Using
            Using cmd As New SqlCommand("USE MyriadLogging;SELECT [Value] FROM LogSettings WHERE [Name] = 'Audio.StandardFormat' AND LogId = @LogId", conn)
                cmd.Parameters.AddWithValue("@LogId", _LogInfo.ID)
                Using rdr = cmd.ExecuteReader
                    If rdr.Read Then
                        ' FromString parses the stored setting text; with no row the format is set
                        ' to Nothing.
                        _LogInfo.StandardFormat = LoggingAudioFormat.FromString(rdr("Value"))
                    Else
                        _LogInfo.StandardFormat = Nothing
                    End If
                End Using
            End Using
            Using cmd As New SqlCommand("USE MyriadLogging;SELECT [Value] FROM LogSettings WHERE [Name] = 'Audio.ArchiveFormat' AND LogId = @LogId", conn)
                cmd.Parameters.AddWithValue("@LogId", _LogInfo.ID)
                Using rdr = cmd.ExecuteReader
                    If rdr.Read Then
                        _LogInfo.ArchiveFormat = LoggingAudioFormat.FromString(rdr("Value"))
                    Else
                        _LogInfo.ArchiveFormat = Nothing
                    End If
                End Using
            End Using
            LastError = ""
        Catch ex As Exception
            Append2(DebugMode.Info, "Exception in ReadLogParameters: " & ex.Message)
            LastError = ex.Message
            ' Only a positive ID is reported through the Message event; the failure is always
            ' logged and kept in LastError.
            If _LogInfo.ID > 0 Then RaiseEvent Message(Me, New LogProcessorEventArgs(_LogInfo.ID, "Failed to Initialise Log Processor for Log: " & ex.Message))
        End Try
        ExitMethod2(DebugMode.Normal, "")
        Return True
    End Function

    ''' <summary>
    ''' Executes the stages in a fixed order on one open connection: expired rows, expired files,
    ''' archive, standardise, then temp and job file cleanup. Archive comes before standardise, so a
    ''' segment already past the archive threshold is converted once into the archive format and,
    ''' being marked Archived, is no longer picked by the standardise query. An exception reaching
    ''' this level stops the remaining stages and is added to the problems list.
    ''' </summary>
    Private Function Run() As Boolean
        EnterMethod2(DebugMode.Normal, "")
        Dim emailOnFail As Boolean
        Try
            Using conn As New SqlConnection(ConnectionStr)
                conn.Open()
                ' Read before the stages so the value is known even if a later stage throws; any
                ' nonzero setting enables the failure email.
                emailOnFail = DatabaseFn.ReadSettingFromDatabase(conn, "LogProcessor.EmailOnFail", 0, False) <> 0
                If _Cancelled Then Exit Try
                ' The return value is ignored; a failed read leaves earlier or default settings in
                ' place and the stages run with them.
                ReadLog(conn)
                DeleteExpiredRows(conn)
                If _Cancelled Then Exit Try
                DeleteExpiredFiles()
                If _Cancelled Then Exit Try
                DoArchiveStage(conn)
                If _Cancelled Then Exit Try
                DoStandardiseStage(conn)
                If _Cancelled Then Exit Try
                ' No cancel check separates these two cleanups; both run only when every earlier
                ' stage returned and no cancellation was seen.
                CleanupTempFiles()
                ClearJobFiles()
            End Using
        Catch ex As Exception
            LastError = ex.Message
            _Problems.Value.Add("An exception occurred in the Run method : " & ex.Message)
            Append2(DebugMode.Info, $"Error processing Log in {ex.Message}")
        End Try
        ' A cancelled pass sends no email, even when problems were recorded.
        If Not _Cancelled Then
            ' We will send off the email here
            If emailOnFail And _Problems.IsValueCreated Then
                ' Only the first 20 problems go into the HTML body, each followed by a line break
                ' tag. Example: with 23 problems the body lists 20 and then adds "There were an
                ' additional 3 problems.".
                Dim emailBody = String.Concat(_Problems.Value.Select(Function(s) s & "</br>").Take(20))
                If Not String.IsNullOrWhiteSpace(emailBody) Then
                    If _Problems.Value.Count > 20 Then
                        emailBody &= "There were an additional " & (_Problems.Value.Count - 20).ToString & " problems.</br>"
                    End If
                    Dim email As New Email(ConnectionStr)
                    email.Subject = "Log Processor Errors"
                    email.EnabledSettingName = "Application.EnableEmail.LogProcessorErrors"
                    email.EmailBody = emailBody
                    email.EmailType = Email.EmailTypeEnum.LogProcessorErrors
                    email.SendToAdminList = True
                    email.SendEmail()
                End If
            End If
        End If
        ' Set here as well as in Start, so a Stop waiting on the event is released as soon as the
        ' pass ends, before Start raises its completion message.
        _Event.Set()
        ExitMethod2(DebugMode.Normal, "")
        Return True
    End Function

    ''' <summary>
    ''' A period longer than the whole calendar range leaves nothing expired, neither files nor
    ''' segments.
    ''' </summary>
    Private ReadOnly Property ExpiryBeforeCalendarStart As Boolean
        Get
            ' When the period exceeds the hours elapsed since DateTime.MinValue, subtracting it
            ' from UtcNow would fall before MinValue and throw; this check lets both deletion
            ' methods skip instead. The default of Integer.MaxValue hours always exceeds that
            ' span.
            Return _LogInfo.DeleteAfterHours >= (DateTime.UtcNow - DateTime.MinValue).TotalHours
        End Get
    End Property

    ''' <summary>
    ''' Walks RootDirectory two levels deep, expecting day folders whose names start with yyyyMMdd
    ''' digits and hour folders whose names start with HH digits, and deletes each hour folder older
    ''' than the cutoff with all its contents. A day folder left with no subfolders or files is
    ''' removed too. A failed hour-folder delete is reported through Message and the walk continues;
    ''' any other exception, such as a folder name that does not parse as a date, ends the walk for
    ''' every remaining folder.
    ''' </summary>
    Private Sub DeleteExpiredFiles()
        If _LogInfo.DeleteAfterHours <= 0 Then Exit Sub
        If ExpiryBeforeCalendarStart Then Exit Sub
        EnterMethod2(DebugMode.Normal, "")
        Dim expiredDate As DateTime = DateTime.UtcNow - TimeSpan.FromHours(_LogInfo.DeleteAfterHours)
        Dim rootDir As String = _LogInfo.RootDirectory
        ' Truncating to the hour matches the hour-folder granularity. Example: DeleteAfterHours 48
        ' at 10:37 gives a cutoff of 10:00 two days earlier; that day's 09 folder is deleted and
        ' its 10 folder is kept, because the comparison is strictly less than.
        expiredDate = New Date(expiredDate.Year, expiredDate.Month, expiredDate.Day, expiredDate.Hour, 0, 0) ' Remove minutes, seconds, milliseconds
        Try
            For Each di In My.Computer.FileSystem.GetDirectories(rootDir, FileIO.SearchOption.SearchTopLevelOnly, "*")
                ' rows holds this day's hour folders; ddai supplies the year, month and day part
                ' of each hour folder's timestamp.
                Dim rows = My.Computer.FileSystem.GetDirectories(di, FileIO.SearchOption.SearchTopLevelOnly, "*")
                Dim ddai = New IO.DirectoryInfo(di)
                For Each dai In rows
                    Dim dirDatetime As Date = New Date(Val(ddai.Name.Substring(0, 4)),
                                                        Val(ddai.Name.Substring(4, 2)),
                                                        Val(ddai.Name.Substring(6, 2)),
                                                        Val(New IO.DirectoryInfo(dai).Name.Substring(0, 2)), 0, 0)
                    If dirDatetime < expiredDate Then
                        Try
                            My.Computer.FileSystem.DeleteDirectory(dai, FileIO.DeleteDirectoryOption.DeleteAllContents)
                        Catch ex As Exception
                            RaiseEvent Message(Me, New LogProcessorEventArgs(_LogInfo.ID, $"Failed to delete expired audio directory {dai} : {ex.Message}"))
                        End Try
                    End If
                Next
                ' Nested folders and files at any depth are counted after the deletions above;
                ' only a day folder with none of either is deleted, and a failure there is
                ' ignored.
                Dim fileEntries = My.Computer.FileSystem.GetDirectories(di, FileIO.SearchOption.SearchAllSubDirectories, "*").ToList
                fileEntries.AddRange(My.Computer.FileSystem.GetFiles(di, FileIO.SearchOption.SearchAllSubDirectories, "*").ToList)
                If fileEntries.Count = 0 Then
                    Try
                        My.Computer.FileSystem.DeleteDirectory(di, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Catch ex As Exception
                        ' Ignore errors
                    End Try
                End If
            Next
        Catch ex As Exception
            AppendException2(ex)
        Finally
            ExitMethod2(DebugMode.Normal, "")
        End Try
    End Sub

    ''' <summary>
    ''' Deletes Segment rows whose EndTime is older than DeleteAfterHours inside a transaction, then
    ''' removes Events and EPG rows that end before the earliest remaining segment. Returns the
    ''' number of Segment rows deleted; rows removed from Events and EPG are not counted. A log
    ''' marked Deleted returns 0 without deleting anything.
    ''' </summary>
    Private Function DeleteExpiredRows(conn As SqlConnection) As Integer
        If _LogInfo.DeleteAfterHours <= 0 Then Return 0
        EnterMethod2(DebugMode.Normal, "")
        Dim rowsDeleted As Integer
        Dim largeTimer As Stopwatch = Stopwatch.StartNew
        Try
            Using cmd As New SqlCommand("SELECT [RequestedState] FROM [Log] WHERE ID = @ID", conn)
                cmd.Parameters.AddWithValue("@ID", _LogInfo.ID)
                ' ExecuteScalar's value is compared with the Deleted state; a deleted log skips
                ' all three deletions.
                If cmd.ExecuteScalar = LogDbState.Deleted Then Exit Try
            End Using
            Dim transaction As SqlTransaction = Nothing
            Try
                ' Exit Try leaves only this inner block, so the Events and EPG cleanup below still
                ' runs when the period is too long to compute.
                If ExpiryBeforeCalendarStart Then Exit Try
                Using cmd As SqlCommand = conn.CreateCommand()
                    ' The command was created before the transaction began, so its Transaction
                    ' property must be set explicitly; SqlClient refuses to execute a command on a
                    ' connection with a pending local transaction unless the command carries that
                    ' transaction.
                    transaction = conn.BeginTransaction()
                    cmd.Connection = conn
                    cmd.Transaction = transaction
                    cmd.CommandText = "USE MyriadLogging;DELETE FROM [Segment] WHERE LogID = @LogID AND [EndTime] < DATEADD(hour, @DeleteHours,SYSUTCDATETIME())"
                    ' The hours are negated for DATEADD. Example: with 72, rows ending more than
                    ' 72 hours before the database server's current UTC time are removed.
                    cmd.Parameters.AddWithValue("@DeleteHours", 0 - _LogInfo.DeleteAfterHours)
                    cmd.Parameters.AddWithValue("@LogID", _LogInfo.ID)
                    rowsDeleted = cmd.ExecuteNonQuery()
                    transaction.Commit()
                End Using
            Catch ex As Exception
                AppendException2(ex)
                _Problems.Value.Add("Could not delete expired segments : " & ex.Message)
                RaiseEvent Message(Me, New LogProcessorEventArgs(_LogInfo.ID, "Failed to delete expired segments : " & ex.Message))
                ' Rollback happens only when BeginTransaction succeeded; the Finally disposes the
                ' transaction in both outcomes.
                If transaction IsNot Nothing Then
                    transaction.Rollback()
                End If
            Finally
                transaction?.Dispose()
            End Try
            ' Events ending before the earliest surviving segment start are removed; when no
            ' segments remain for the log, ISNULL falls back to the current UTC time and every
            ' event that has already ended is deleted. The EPG statement below follows the same
            ' rule.
            Using cmd As New SqlCommand("USE MyriadLogging;DELETE FROM [Events] WHERE LogID = @LogId AND [EndTime] < ISNULL((SELECT MIN(startTime) FROM [Segment] WHERE LogId = @LogId), SYSUTCDATETIME())", conn)
                cmd.Parameters.AddWithValue("@LogId", _LogInfo.ID)
                cmd.ExecuteNonQuery()
            End Using
            Using cmd As New SqlCommand("USE MyriadLogging;DELETE FROM [EPG] WHERE LogID = @LogId AND [EndTime] < ISNULL((SELECT MIN(startTime) FROM [Segment] WHERE LogId = @LogId), SYSUTCDATETIME())", conn)
                cmd.Parameters.AddWithValue("@LogId", _LogInfo.ID)
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            AppendException2(ex)
        End Try
        If rowsDeleted > 0 Then
            Dim msg As New StringBuilder("")
            ' Example: one row gives "Deleted 1 expired row", five give "Deleted 5 expired rows",
            ' followed by the elapsed time passed through RoundUpToSecond.
            msg.Append($"Deleted {rowsDeleted} expired row{If(rowsDeleted = 1, "", "s")} (time taken {RoundUpToSecond(largeTimer.Elapsed).ToString})")
            RaiseEvent Message(Me, New LogProcessorEventArgs(_LogInfo.ID, msg.ToString))
        End If
        ExitMethod2(DebugMode.Normal, "")
        Return rowsDeleted
    End Function

    ''' <summary>
    ''' Converts up to 10 segments per pass that ended more than StandardiseAfterHours ago and are
    ''' neither standardised nor archived, using StandardFormat. ConvertFile updates each Segment
    ''' row itself; a thrown conversion error is logged and the next row is tried. Segments beyond
    ''' the first 10 are left for later passes.
    ''' </summary>
    Private Sub DoStandardiseStage(conn As SqlConnection)
        If _LogInfo.StandardiseAfterHours <= 0 Then Exit Sub
        EnterMethod2(DebugMode.Normal, "")
        Dim largeTimer As Stopwatch = Stopwatch.StartNew
        Dim converted = 0
        Try
            Using cmd As New SqlCommand("SELECT [RequestedState] FROM [Log] WHERE ID = @ID", conn)
                cmd.Parameters.AddWithValue("@ID", _LogInfo.ID)
                If cmd.ExecuteScalar = LogDbState.Deleted Then Exit Try
            End Using
            ' TOP 10 caps the work per pass. The reader stays open on conn for the whole loop,
            ' which is why ConvertFile does its row update on a separate connection.
            Using cmd As New SqlCommand("USE MyriadLogging;SELECT TOP 10 [ID],[Filename] FROM [Segment] WHERE LogID = @LogId AND [EndTime] < DATEADD(hour,-@Hours, SYSUTCDATETIME()) AND [Standardised]=0 AND [Archived]=0", conn)
                cmd.Parameters.AddWithValue("@LogId", _LogInfo.ID)
                cmd.Parameters.AddWithValue("@Hours", _LogInfo.StandardiseAfterHours)
                Using rdr = cmd.ExecuteReader()
                    ' The empty case logs once and skips the summary message, since converted
                    ' stays 0.
                    If Not rdr.HasRows() Then
                        Append2(DebugMode.Info, "No files to Standardise")
                        Exit Try
                    End If
                    While rdr.Read()
                        Append2(DebugMode.Info, $"Standardising {rdr("Filename")}")
                        Try
                            If ConvertFile(_LogInfo, Val(rdr("ID")), rdr("Filename") & "", _LogInfo.StandardFormat, False) Then converted += 1
                        Catch ex As Exception
                            Append2(DebugMode.Info, $"Failed to convert file {rdr("Filename") & ""} : {ex.Message}")
                        End Try
                        ' Polling after each file means Stop waits only for the current
                        ' conversion, which is bounded by _converterTimeout, rather than for the
                        ' whole batch.
                        If _Cancelled Then Exit While
                    End While
                End Using
            End Using
        Catch ex As Exception
            AppendException2(ex)
        End Try
        If converted <> 0 Then
            Dim msg As New StringBuilder("")
            msg.Append($"Standardised {converted} file{If(converted = 1, "", "s")} (time taken {RoundUpToSecond(largeTimer.Elapsed).ToString})")
            RaiseEvent Message(Me, New LogProcessorEventArgs(_LogInfo.ID, msg.ToString))
        End If
        ExitMethod2(DebugMode.Normal, "")
    End Sub

    ''' <summary>
    ''' Same flow as the standardise stage, but selects up to 10 segments past ArchiveAfterHours
    ''' that are not yet archived and converts them to ArchiveFormat with the archive flag set, so
    ''' ConvertFile marks both Standardised and Archived.
    ''' </summary>
    Private Sub DoArchiveStage(conn As SqlConnection)
        If _LogInfo.ArchiveAfterHours <= 0 Then Exit Sub
        EnterMethod2(DebugMode.Normal, "")
        Dim largeTimer As Stopwatch = Stopwatch.StartNew
        Dim archived = 0
        Try
            Using cmd As New SqlCommand("SELECT [RequestedState] FROM [Log] WHERE ID = @ID", conn)
                cmd.Parameters.AddWithValue("@ID", _LogInfo.ID)
                If cmd.ExecuteScalar = LogDbState.Deleted Then Exit Try
            End Using
            ' Unlike the standardise query there is no Standardised filter, so a segment that was
            ' already standardised is converted again, from its current file into the archive
            ' format.
            Using cmd As New SqlCommand("USE MyriadLogging;SELECT TOP 10 [ID],[Filename] FROM [Segment] WHERE LogID = @LogId AND [EndTime] < DATEADD(hour,-@Hours, SYSUTCDATETIME()) AND [Archived]=0", conn)
                cmd.Parameters.AddWithValue("@LogId", _LogInfo.ID)
                cmd.Parameters.AddWithValue("@Hours", _LogInfo.ArchiveAfterHours)
                Using rdr = cmd.ExecuteReader()
                    If Not rdr.HasRows() Then
                        Append2(DebugMode.Info, "No more files to Archive")
                        Exit Try
                    End If
                    While rdr.Read()
                        Append2(DebugMode.Info, $"Archiving {rdr("Filename")}")
                        Try
                            If ConvertFile(_LogInfo, Val(rdr("ID")), rdr("Filename") & "", _LogInfo.ArchiveFormat, True) Then archived += 1
                        Catch ex As Exception
                            Append2(DebugMode.Info, $"Failed to convert file {rdr("Filename") & ""} : {ex.Message}")
                        End Try
                        If _Cancelled Then Exit While
                    End While
                End Using
            End Using
        Catch ex As Exception
            AppendException2(ex)
        End Try
        If archived > 0 Then
            Dim msg As New StringBuilder("")
            msg.Append($"Archived {archived} file{If(archived = 1, "", "s")} (time taken {RoundUpToSecond(largeTimer.Elapsed).ToString})")
            RaiseEvent Message(Me, New LogProcessorEventArgs(_LogInfo.ID, msg.ToString))
        End If
        ExitMethod2(DebugMode.Normal, "")
    End Sub

    ''' <summary>
    ''' Deletes .job files lying directly in RootDirectory whose creation time is at least one hour
    ''' boundary behind the local clock. A failed delete is added to the problems list, a file whose
    ''' info cannot be read is skipped silently, and a failure to enumerate the folder is only
    ''' logged.
    ''' </summary>
    Private Sub ClearJobFiles()
        EnterMethod2(DebugMode.Normal, "")
        Dim files As IEnumerable(Of String)
        Try
            files = IO.Directory.EnumerateFiles(_LogInfo.RootDirectory, "*.job", IO.SearchOption.TopDirectoryOnly)
            For Each fileToDelete In files
                Try
                    Dim fileInfo As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(fileToDelete)
                    ' DateDiff counts hour boundaries crossed, so a file created at 10:59 already
                    ' qualifies at 11:00.
                    If DateDiff(DateInterval.Hour, fileInfo.CreationTime, Now) >= 1 Then
                        Append2(DebugMode.Info, "Need to delete " & fileToDelete)
                        Try
                            My.Computer.FileSystem.DeleteFile(fileToDelete)
                        Catch ex As Exception
                            _Problems.Value.Add("Could not delete job file " & fileToDelete & " : " & ex.Message)
                            Append2(DebugMode.Info, "Error deleting " & fileToDelete & ":" & ex.Message)
                        End Try
                    End If
                Catch ex As Exception
                    ' Ignore this file
                End Try
            Next
        Catch ex As Exception
            Append2(DebugMode.Info, "Error deleting job files: " & ex.Message)
        End Try
        ExitMethod2(DebugMode.Normal, "")
    End Sub

    ''' <summary>
    ''' Converts one segment file by writing a job file into RootDirectory and running the external
    ''' converter on it, then records the result: on success the Segment row gets the new relative
    ''' file name and the Standardised flag, plus Archived when ToArchiveFormat is True; on failure
    ''' a message is raised. Returns False without side effects when SegmentID is not positive or
    ''' Format is Nothing, and False with a recorded problem when the job file cannot be written or
    ''' the converter cannot start. The ByRef parameters are never assigned.
    ''' </summary>
    Private Function ConvertFile(ByRef LogInfo As LogProcessorStreamInfo, ByRef SegmentID As Integer, ByRef FilePath As String, ByRef Format As LoggingAudioFormat, ByRef ToArchiveFormat As Boolean) As Boolean
        EnterMethod(DebugMode.Info, "(" & FilePath & ")")
        If SegmentID <= 0 Then
            ExitMethod(DebugMode.Info, "Segment Id is 0")
            Return False
        End If
        If Format Is Nothing Then
            ExitMethod(DebugMode.Info, "Format is not set")
            Return False
        End If

        Dim returnCode As Integer = 0
        Dim sourcePath As String = LogInfo.RootDirectory & FilePath
        ' When the recorded file is missing, a .wav name is retried as .mp3 and an .mp3 name as
        ' .wav. If neither exists the original path is kept, GetAudioFileFormat returns Nothing
        ' for it and the 44100 Hz stereo fallback below is used.
        If Not CheckFileExists(sourcePath) Then
            Dim sImagePath As String = Left(sourcePath, sourcePath.Length - 4)
            If sourcePath.ToUpper.EndsWith(".WAV") Then
                sImagePath &= ".mp3"
            ElseIf sourcePath.ToUpper.EndsWith(".MP3") Then
                sImagePath &= ".wav"
            ElseIf sourcePath.ToUpper.EndsWith(".OPUS") Then
                sImagePath &= ".opus"
            End If
            If CheckFileExists(sImagePath) Then sourcePath = sImagePath
        End If

        ' The source extension is cut off and Format.Extension appended, so the converted file
        ' lands in the same folder as the source under the same base name.
        Dim destPath As String = sourcePath.Substring(0, sourcePath.Length - IO.Path.GetExtension(sourcePath).Length) & Format.Extension
        Dim fi As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(sourcePath)
        Dim di As System.IO.DirectoryInfo = My.Computer.FileSystem.GetDirectoryInfo(My.Computer.FileSystem.GetParentPath(sourcePath))
        ' di is the folder holding the file and diRoot its parent; both names go into the job file
        ' name so segments with the same file name in different folders get distinct job files.
        Dim diRoot As IO.DirectoryInfo = My.Computer.FileSystem.GetDirectoryInfo(My.Computer.FileSystem.GetParentPath(di.FullName))
        Dim frequency, channels As Integer
        Dim sourceFormat = GetAudioFileFormat(sourcePath)
        If sourceFormat IsNot Nothing Then
            frequency = sourceFormat.Frequency
            channels = sourceFormat.Channels
        Else
            frequency = 44100
            channels = 2
        End If
        ' Example: RootDirectory\D\H\seg.wav produces RootDirectory\LPS-D-H-seg.job; ClearJobFiles
        ' later removes any such file that has been left behind for an hour or more.
        Dim fileName As String = LogInfo.RootDirectory & "LPS-" & diRoot.Name & "-" & di.Name & "-" & fi.Name.Replace(fi.Extension, "") & ".job"
        Dim buf As New System.Text.StringBuilder
        Dim sourceFileFormat As LoggingAudioFormat.FileFormat
        ' Extensions other than .wav, .mp3 and .opus leave sourceFileFormat at its default enum
        ' value.
        Select Case fi.Extension.ToUpper
            Case ".WAV" : sourceFileFormat = LoggingAudioFormat.FileFormat.WAV
            Case ".MP3" : sourceFileFormat = LoggingAudioFormat.FileFormat.MP3
            Case ".OPUS" : sourceFileFormat = LoggingAudioFormat.FileFormat.OPUS
        End Select
        ' The job is plain Key=Value lines read by the converter. VB's & turns an enum into its
        ' underlying number, so InFormat and Priority are written as numbers.
        With buf
            .AppendLine("Source=" & sourcePath)
            .AppendLine("Dest=" & destPath)
            .AppendLine("InFrequency=" & frequency)
            .AppendLine("InChannels=" & channels)
            .AppendLine("InFormat=" & sourceFileFormat)
            .AppendLine("OutFormat=" & Format.Format)
            .AppendLine("OutFrequency=" & Format.Frequency)
            .AppendLine("OutBits=" & Format.BitsPerSample)
            .AppendLine("OutChannels=" & Format.Channels)
            .AppendLine("OutKbps=" & Format.BitRate)
            .AppendLine("Priority=" & Threading.Thread.CurrentThread.Priority)
            .AppendLine("DeleteJob=1")
            .AppendLine("DeleteSrc=1")
            .AppendLine("PipelineDelay=0")
            ' The converter receives the same limit that this method waits for.
            .AppendLine("Timeout=" & _converterTimeout)
            .AppendLine("LogName=" & SanitizeFilename(LogInfo.Name))
        End With
        Try
            Dim jobFile As New IO.FileInfo(fileName)
            ' Create overwrites any job file left from an earlier attempt for the same segment.
            ' The Temporary attribute is set on the new file, and Flush(True) forces the bytes to
            ' disk before the converter process reads them.
            Using jobStream As IO.FileStream = jobFile.Create()
                jobFile.Attributes = IO.FileAttributes.Temporary
                Dim jobData As Byte() = System.Text.Encoding.Default.GetBytes(buf.ToString)
                jobStream.Write(jobData, 0, jobData.Length)
                jobStream.Flush(True)
            End Using
        Catch ex As Exception
            _Problems.Value.Add("Could not write job file " & fileName & " : " & ex.Message)
            Append2(DebugMode.Info, "Error writing job file " & fileName & ":" & ex.Message)
            Return False
        End Try
        Dim errorMessage = ""
        Using converterProcess As New Process
            With converterProcess.StartInfo
                .FileName = ConverterPath
                .Arguments = "/JOB=""" & fileName & """"
                .UseShellExecute = False
            End With
            Try
                converterProcess.Start()
            Catch ex As Exception
                _Problems.Value.Add("Could not start converter " & ConverterPath & " : " & ex.Message)
                Append2(DebugMode.Info, "Error starting converter " & ConverterPath & ":" & ex.Message)
                Return False
            End Try
            ' Exit code 0 is the only success. Assigning to ConvertFile sets the function's return
            ' value, which the database step below and the final Return both read.
            If converterProcess.WaitForExit(_converterTimeout) Then
                returnCode = converterProcess.ExitCode
                ConvertFile = returnCode = 0
                errorMessage = "Comverter exit code: " & returnCode
            Else
                Try
                    converterProcess.Kill()
                Catch ex As Exception
                    Append("Failed to terminate converter process after " & _converterTimeout & " milliseconds.", DebugMode.Normal, DebugIndent.None)
                End Try
                ' On timeout the process is killed and the result is recorded as code 14 and
                ' failure. Because 14 lies inside the range mapped below, the timestamped timeout
                ' text written here is replaced by the exit-code message before it is raised.
                returnCode = 14
                errorMessage = ToFixedFormat(Now, DateFormatEnum.dfYYYYMMDDHHMMSS) & " Failed to " & IIf(ToArchiveFormat, "archive", "standardise") & " file " & destPath & ".  The converter timed out after " & TimeSpan.FromMilliseconds(_converterTimeout).ToString
                ConvertFile = False
            End If
        End Using

        ' The stage that calls this still holds an open reader on its own connection, so the
        ' update runs on a fresh connection built from ConnectionStr.
        Using conn As New SqlConnection(ConnectionStr)
            conn.Open()
            ' Stripping RootDirectory stores the path relative to it, matching how sourcePath was
            ' built from RootDirectory and the stored Filename.
            destPath = destPath.Replace(LogInfo.RootDirectory, "")
            If ConvertFile Then
                Dim sql As String
                If ToArchiveFormat Then
                    ' Archiving sets both flags, which takes the row out of the standardise query
                    ' as well as the archive query.
                    sql = "USE MyriadLogging;UPDATE [Segment] SET [Standardised]=1,[Archived]=1,[Filename]=@Filename WHERE ID = @ID"
                Else
                    sql = "USE MyriadLogging;UPDATE [Segment] SET [Standardised]=1,[Filename]=@Filename WHERE ID = @ID"
                End If
                Using cmd As New SqlCommand(sql, conn)
                    cmd.Parameters.Add(New SqlParameter("@Filename", destPath))
                    cmd.Parameters.AddWithValue("@ID", SegmentID)
                    cmd.ExecuteNonQuery()
                End Using
                errorMessage = ToFixedFormat(Now, DateFormatEnum.dfYYYYMMDDHHMMSS) & IIf(ToArchiveFormat, " Archived     ", " Standardised ") & destPath
                AppendLogMessageToFileLog(Now, LogInfo.RootDirectory, errorMessage)
            Else
                ' Exit code 3 is neither added to the problems list nor raised as a message; it is
                ' only written to the debug log below.
                If returnCode <> 3 Then
                    If Not String.IsNullOrWhiteSpace(errorMessage.Trim) Then
                        ' Codes from -14 to 14 are named through the ConverterReturnCode enum; any
                        ' other code is described by ClientRecorder.GetErrorDescription.
                        If -14 <= returnCode AndAlso returnCode <= 14 Then
                            Dim rc As ConverterReturnCode = returnCode
                            errorMessage = "Failed to " & IIf(ToArchiveFormat, "archive", "standardise") & " file " & destPath & ", converter exit code : " & rc.ToString
                        Else
                            errorMessage = "Failed to " & IIf(ToArchiveFormat, "archive", "standardise") & " file " & destPath & ", converter exit code : " & ClientRecorder.GetErrorDescription(returnCode)
                        End If
                    End If
                    ' The problem entry carries only the destination path; the detailed text goes
                    ' out through the Message event.
                    _Problems.Value.Add("Failed to convert file " & destPath & " : ")
                    RaiseEvent Message(Me, New LogProcessorEventArgs(LogInfo.ID, errorMessage))
                End If
            End If
        End Using
        ' Logs the outcome text: the success line, the failure description, or for code 3 the raw
        ' exit code line.
        Append(errorMessage, DebugMode.Normal, DebugIndent.None)
        ExitMethod(DebugMode.Normal)
        Return ConvertFile
    End Function

    ''' <summary>
    ''' Reads the channel count, sample rate and bit rate of an existing audio file and wraps them
    ''' in a LoggingAudioFormat; .opus files go through OpusApi and all others through the
    ''' AudioFile2 library. Returns Nothing when the file is missing, cannot be opened or read,
    ''' throws, or has an extension other than .opus, .wav or .mp3. Bits per sample is always
    ''' reported as 16.
    ''' </summary>
    Private Function GetAudioFileFormat(path As String) As LoggingAudioFormat
        If Not My.Computer.FileSystem.FileExists(path) Then Return Nothing
        Dim l As LoggingAudioFormat
        Dim bitrate As LoggingAudioFormat.AudioBitRate
        Dim channels As LoggingAudioFormat.AudioChannels
        Dim frequency As LoggingAudioFormat.AudioFrequency
        EnterMethod2(DebugMode.Normal, "")
        l = Nothing
        Dim af As PSqAUDIOFILE2Lib.AudioFile2 = Nothing
        Dim noError As Boolean
        Try
            If path.ToLower.EndsWith(".opus") Then
                Dim api = OpusApi.CreateApi
                If OpusApi.OpenFile(api, path) = OpusApi.OpusErrorCodeEnum.NoError Then
                    Dim fh = New OpusApiHeader
                    If OpusApi.GetHeader(api, fh) = OpusApi.OpusErrorCodeEnum.NoError Then
                        If OpusApi.GetBitRate(api, bitrate) = OpusApi.OpusErrorCodeEnum.NoError Then
                            channels = fh.ChannelCount
                            bitrate = bitrate
                            ' The Opus path does not read the rate from the file; it always
                            ' reports 48000 Hz.
                            frequency = LoggingAudioFormat.AudioFrequency.Hz48000
                            l = New LoggingAudioFormat(LoggingAudioFormat.FileFormat.OPUS, channels, frequency, LoggingAudioFormat.AudioBitsPerSample.br16Bit, bitrate)
                        End If
                    End If
                    ' The file is closed only when it opened; the API handle is destroyed whether
                    ' or not the open succeeded.
                    OpusApi.CloseFile(api)
                End If
                OpusApi.DestroyApi(api)
            Else
                af = New PSqAUDIOFILE2Lib.AudioFile2()
                af.OpenFile(path, PSqAUDIOFILE2Lib.FormatTypeConstants.DEFAULT, PSqAUDIOFILE2Lib.FlagOpen.READ)
                noError = (af.LastErrorNum = PSqAUDIOFILE2Lib.ErrorConstants.NOERRORS)
                If noError Then
                    channels = af.nChannels
                    frequency = af.Frequency
                    ' Example: a library bit rate of 128000 is stored as 128.
                    bitrate = af.Bitrate / 1000
                    If path.ToLower.EndsWith(".wav") Then
                        ' Within .wav files the format tag &H11 is mapped to IMAADPCM and every
                        ' other tag to WAV.
                        If af.FormatTag = &H11 Then
                            l = New LoggingAudioFormat(LoggingAudioFormat.FileFormat.IMAADPCM, channels, frequency, LoggingAudioFormat.AudioBitsPerSample.br16Bit, bitrate)
                        Else
                            l = New LoggingAudioFormat(LoggingAudioFormat.FileFormat.WAV, channels, frequency, LoggingAudioFormat.AudioBitsPerSample.br16Bit, bitrate)
                        End If
                    ElseIf path.ToLower.EndsWith(".mp3") Then
                        l = New LoggingAudioFormat(LoggingAudioFormat.FileFormat.MP3, channels, frequency, LoggingAudioFormat.AudioBitsPerSample.br16Bit, bitrate)
                    End If
                End If
            End If
        Catch ex As Exception
            AppendException2(ex)
            l = Nothing
        Finally
            ' CloseFile runs only when the open reported no error; noError stays False on the Opus
            ' path, so af is never touched there.
            If noError Then
                If af IsNot Nothing Then
                    af.CloseFile()
                    af = Nothing
                End If
            End If
            ExitMethod2(DebugMode.Normal, "")
        End Try
        Return l
    End Function

    ''' <summary>
    ''' Deletes .tmp files whose last write is at least ten minute boundaries old, looking only in
    ''' folders exactly two levels below RootDirectory. Each failed delete, and any error in the
    ''' walk itself, is added to the problems list, so it can end up in the failure email.
    ''' </summary>
    Private Sub CleanupTempFiles()
        If Not My.Computer.FileSystem.DirectoryExists(_LogInfo.RootDirectory) Then Exit Sub
        EnterMethod(DebugMode.Normal)
        Try
            Dim tmpFiles As IEnumerable(Of String)
            Dim tmpDirs1 As IEnumerable(Of String) = IO.Directory.EnumerateDirectories(_LogInfo.RootDirectory)
            For Each tmp1 In tmpDirs1
                ' Each subfolder visit and each deleted file adds a 10 ms pause, so the cleanup
                ' takes longer in proportion to the number of folders and deletions.
                Threading.Thread.Sleep(10)
                Dim tmpDirs2 As IEnumerable(Of String) = IO.Directory.EnumerateDirectories(tmp1)
                For Each tmp2 In tmpDirs2
                    Threading.Thread.Sleep(10)
                    tmpFiles = IO.Directory.EnumerateFiles(tmp2, "*.tmp", IO.SearchOption.TopDirectoryOnly) ' This is much faster than enumerating all files
                    For Each tmpFile In tmpFiles
                        Dim fi = My.Computer.FileSystem.GetFileInfo(tmpFile)
                        ' DateDiff counts minute boundaries crossed, so a file last written at
                        ' 10:00:59 qualifies at 10:10:00, just over nine minutes later.
                        If DateDiff(DateInterval.Minute, fi.LastWriteTime, Now) >= 10 Then
                            ' A failed delete is recorded and the cleanup moves on.
                            Try
                                IO.File.Delete(tmpFile)
                            Catch ex As Exception
                                _Problems.Value.Add("Could not delete temporary file " & tmpFile & " : " & ex.Message)
                                Append("Error deleting temp file " & tmpFile & ": " & ex.Message, DebugMode.Normal, DebugIndent.None)
                            End Try
                            Threading.Thread.Sleep(10)
                        End If
                    Next
                Next
            Next
        Catch ex As Exception
            _Problems.Value.Add("An exception occurred deleting temporary files in " & _LogInfo.RootDirectory & " : " & ex.Message)
            Append("Error deleting temp files: " & ex.Message, DebugMode.Normal, DebugIndent.None)
        End Try
        ExitMethod(DebugMode.Normal)
    End Sub

    ''' <summary>
    ''' True from just before Run starts until Start finishes it; Stop also clears it after its
    ''' wait.
    ''' </summary>
    Public ReadOnly Property IsRunning As Boolean
        Get
            Return _IsRunning
        End Get
    End Property


#Region "IDisposable Support"
    Private disposedValue As Boolean

    ''' <summary>
    ''' Releases the ManualResetEvent on the first explicit Dispose; later calls do nothing because
    ''' disposedValue is already set.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                _Event?.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
