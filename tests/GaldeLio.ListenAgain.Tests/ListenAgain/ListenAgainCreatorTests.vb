Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports GaldeLio.Publishing5.Mixcloud

''' <summary>
''' A log on the SQL Server stand-in: two 4-second WAV segments from 10:00:00 local time on
''' 5 March 2024, with now-playing items at 10:00:00 and 10:00:03.
''' </summary>
Public Class ListenAgainLog
    ''' <summary>
    ''' Each fixture instance gets its own temp folder. The sox WAV files are written here, and its
    ''' path, with a trailing separator, becomes the log's SharePath.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath, "la-log-" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' This is local time, so the configuration's local dates and times line up with it. The rows
    ''' hold its UTC equivalent, so the creator has to convert between the two.
    ''' </summary>
    Public ReadOnly Start As New Date(2024, 3, 5, 10, 0, 0, DateTimeKind.Local)
    Public ReadOnly ConnectionString As String

    ''' <summary>The SQL Server stand-in, in this process on a free port.</summary>
    Private Shared ReadOnly sServer As New Lazy(Of SqlServer.TdsServer)(
        Function()
            ' Built on the first Connection call, so every ListenAgainLog in the process shares
            ' this one server and only their databases differ.
            Dim server As New SqlServer.TdsServer(Path.Combine(Path.GetTempPath, "la-sql-" & Guid.NewGuid.ToString("N")), 0)
            server.Start(False)
            Return server
        End Function)

    Private Shared Function Connection(database As String) As String
        ' Retries are off and the timeout is short, so a server that isn't listening fails the
        ' fixture within seconds.
        Return $"Data Source=127.0.0.1,{sServer.Value.Port};Initial Catalog={database};User ID=la;Password=la;Connect Timeout=5;ConnectRetryCount=0"
    End Function

    ''' <summary>
    ''' Makes a fresh database on the shared server and the two sine segments with sox, then creates
    ''' just the tables the creator reads and fills them for log ID 1.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Folder)
        ' Eight hex characters of a GUID keep this fixture's database apart from the others made
        ' on the same server.
        Dim database = "LaLog" & Guid.NewGuid.ToString("N").Substring(0, 8)
        Using conn As New SqlConnection(Connection("master"))
            conn.Open()
            Exec(conn, "CREATE DATABASE " & database)
        End Using
        ConnectionString = Connection(database)
        ' 4 s at 440 Hz and then 4 s at 660 Hz, so the two segments differ and together cover
        ' 10:00:00 to 10:00:08.
        AudioTestFiles.Run(Folder, "sox -n -r 44100 -c 2 -b 16 seg1.wav synth 4 sine 440 vol 0.5")
        AudioTestFiles.Run(Folder, "sox -n -r 44100 -c 2 -b 16 seg2.wav synth 4 sine 660 vol 0.5")
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Exec(conn, "CREATE TABLE [SettingsV5] ([Item] nvarchar(100), [Value] nvarchar(400))")
            Exec(conn, "CREATE TABLE [Log] ([ID] int, [Name] nvarchar(100), [SharePath] nvarchar(400), [RequestedState] int)")
            Exec(conn, "CREATE TABLE [Segment] ([LogId] int, [StartTime] datetime2, [EndTime] datetime2, [Filename] nvarchar(400), [PreviewFilename] nvarchar(400))")
            Exec(conn, "CREATE TABLE [Events] ([LogId] int, [Type] int, [SubType] int, [Description] nvarchar(400), [Title] nvarchar(400), [Artist] nvarchar(400), [Source] int, [StartTime] datetime2, [EndTime] datetime2)")
            ' The trailing separator lets the bare file names in Segment be joined straight onto
            ' the share path.
            Exec(conn, "INSERT INTO [Log] VALUES (1, 'Studio A', @Share, 1)", "@Share", Folder & Path.DirectorySeparatorChar)
            Dim utc = Start.ToUniversalTime
            ' The segments run back to back, 10:00:00–10:00:04 and 10:00:04–10:00:08 local, so the
            ' 10:00:01–10:00:07 range spans the join.
            Exec(conn, "INSERT INTO [Segment] VALUES (1, @S, @E, 'seg1.wav', '')", "@S", utc, "@E", utc.AddSeconds(4))
            Exec(conn, "INSERT INTO [Segment] VALUES (1, @S, @E, 'seg2.wav', '')", "@S", utc.AddSeconds(4), "@E", utc.AddSeconds(8))
            ' First Song (10:00:00–10:00:03) begins before the range does; Second Song starts at
            ' 10:00:03, two seconds into the range.
            Exec(conn, "INSERT INTO [Events] VALUES (1, 1, 5, '', 'First Song', 'First Band', 0, @S, @E)", "@S", utc, "@E", utc.AddSeconds(3))
            Exec(conn, "INSERT INTO [Events] VALUES (1, 1, 5, '', 'Second Song', 'Second Band', 0, @S, @E)", "@S", utc.AddSeconds(3), "@E", utc.AddSeconds(8))
        End Using
    End Sub

    Private Shared Sub Exec(conn As SqlConnection, sql As String, ParamArray values() As Object)
        Using cmd As New SqlCommand(sql, conn)
            For i = 0 To values.Length - 1 Step 2
                cmd.Parameters.AddWithValue(CStr(values(i)), values(i + 1))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>A configuration of 10:00:01 to 10:00:07 of the log, as WAV, with a cue file and a trace.</summary>
    Public Function Configuration(destination As String) As ListenAgainConfiguration
        ' The trace is written on success and on failure alike, so tests can read it for either
        ' outcome. FileDestination and PublishType are left for each test to set.
        Return New ListenAgainConfiguration With {
            .LogSourceType = ListenAgainConfiguration.LogSourceTypeEnum.Database, .LogSource = ConnectionString, .LogId = 1,
            .StartTimeType = ListenAgainConfiguration.TimeEnum.Custom, .StartDate = Start.Date, .StartTime = New TimeSpan(10, 0, 1),
            .EndTimeType = ListenAgainConfiguration.TimeEnum.Custom, .EndDate = Start.Date, .EndTime = New TimeSpan(10, 0, 7),
            .AudioFormat = LoggingAudioFormat.Default, .CreateCueFile = True,
            .LogFile = Path.Combine(destination, "trace.txt"), .LogFileOnSuccess = True, .LogFileOnFailure = True}
    End Function

    ''' <summary>
    ''' Gives the length in milliseconds, which is what the tests' 6000 ms ranges compare against.
    ''' Finally closes the file even when reading the duration throws.
    ''' </summary>
    Public Shared Function DurationMs(file As String) As Double
        Dim audio As New PSqAUDIOFILE2Lib.AudioFile2
        audio.OpenFile(file)
        Try
            Return audio.Duration
        Finally
            audio.CloseFile()
        End Try
    End Function
End Class

''' <summary>
''' Shares its xUnit collection with MixcloudPublisherTests, so the two classes never run at the
''' same time; both start a Mixcloud server on port 18765.
''' </summary>
<Collection("Mixcloud stand-in")>
Public Class ListenAgainCreatorTests
    Implements IClassFixture(Of ListenAgainLog), IDisposable

    ''' <summary>
    ''' One ListenAgainLog is built for the whole class and handed to each test. xUnit builds this
    ''' class once per test, so every test gets a new mOut.
    ''' </summary>
    Private ReadOnly mLog As ListenAgainLog
    Private ReadOnly mOut As String = Path.Combine(Path.GetTempPath, "la-out-" & Guid.NewGuid.ToString("N"))

    Public Sub New(log As ListenAgainLog)
        mLog = log
        Directory.CreateDirectory(mOut)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mOut, True)
    End Sub

    <Fact>
    Public Async Function CreatesTheRangeInAFolderWithItsCueFile() As Task
        Dim config = mLog.Configuration(mOut)
        ' The <OCP_AIRDATE:yyyy-MM-dd> tag expands to the range's air date, so this becomes "Show
        ' 2024-03-05.wav".
        config.FileDestination = Path.Combine(mOut, "Show <OCP_AIRDATE:yyyy-MM-dd>.wav")
        Dim creator As New ListenAgainCreator With {.Configuration = config}

        Await creator.CreateListenAgainAsync()
        creator.Close()

        Dim made = Path.Combine(mOut, "Show 2024-03-05.wav")
        ' The 6 s range is 6000 ms, allowed ±50 ms.
        Assert.InRange(ListenAgainLog.DurationMs(made), 5950, 6050)
        Dim cue = File.ReadAllText(Path.Combine(mOut, "Show 2024-03-05.cue"))
        Assert.Contains("TITLE ""First Song""", cue)
        ' Second Song starts at 10:00:03, 2 s after the range's start, which the cue writes as
        ' minutes:seconds:frames 00:02:00.
        Assert.Contains("INDEX 01 00:02:00", cue)
        ' The trace must report the expanded file name, not the template.
        Assert.Contains("written to " & made, File.ReadAllText(config.LogFile))
    End Function

    <Fact>
    Public Async Function CreatesFromACatalogueEntryThroughTheLogsSharePath() As Task
        ' The creator gets only the catalogue's path, so it has to reach log 1's database, and the
        ' share path stored in it, through this entry.
        Dim catalogue As New Catalogue()
        catalogue.Items.Add(New Catalogue.CatalogueEntry(1, "Studio A", mLog.ConnectionString))
        Dim config = mLog.Configuration(mOut)
        config.LogSourceType = ListenAgainConfiguration.LogSourceTypeEnum.Catalogue
        config.LogSource = Path.Combine(mOut, "logs.cat")
        ' Write returns False on failure, so the catalogue file is known to exist before the
        ' creator runs.
        Assert.True(catalogue.Write(config.LogSource))
        config.FileDestination = Path.Combine(mOut, "catalogue.wav")
        Dim creator As New ListenAgainCreator With {.Configuration = config}

        Await creator.CreateListenAgainAsync()
        creator.Close()

        Assert.InRange(ListenAgainLog.DurationMs(config.FileDestination), 5950, 6050)
    End Function

    ''' <summary>Runs the program where the README starts it (bin/Debug/ListenAgain); True when it exits by itself.</summary>
    Private Shared Function RunProgram(arguments As String) As Boolean
        Dim testFolder = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)
        ' Goes five levels up from the test output folder, then into bin, then into the folder
        ' named after the output folder's parent, then into ListenAgain. The program runs under
        ' mono.
        Dim exe = Path.GetFullPath(Path.Combine(testFolder, "..", "..", "..", "..", "..", "bin", Path.GetFileName(Path.GetDirectoryName(testFolder)), "ListenAgain", "MLListenAgain5.exe"))
        Using program = Process.Start(New ProcessStartInfo("mono", $"""{exe}"" {arguments}") With {.UseShellExecute = False})
            ' Waits up to 120000 ms (2 minutes). A program still running then is killed, and False
            ' is returned.
            Dim exited = program.WaitForExit(120000)
            If Not exited Then program.Kill()
            Return exited
        End Using
    End Function

    <Fact>
    Public Sub AScratchFileFromPlaybackIsDeletedOnceRead()
        Dim config = mLog.Configuration(mOut)
        config.Path = Path.Combine(mOut, "scratch.la5")
        ' Saves the configuration to config.Path, for the program to load through /FILENAME.
        config.Write()

        ' The test expects /PB to make the program delete the file it read; /EXIT has it quit so
        ' that RunProgram returns True.
        Assert.True(RunProgram($"/PB /FILENAME=""{config.Path}"" /EXIT"))

        Assert.False(File.Exists(config.Path))
    End Sub

    <Fact>
    Public Sub CreatesAnMp3FromTheCommandLineAndExits()
        Dim config = mLog.Configuration(mOut)
        config.FileDestination = Path.Combine(mOut, "cli.mp3")
        config.AudioFormat = New LoggingAudioFormat(LoggingAudioFormat.FileFormat.MP3, LoggingAudioFormat.AudioChannels.Stereo, LoggingAudioFormat.AudioFrequency.Hz44100, LoggingAudioFormat.AudioBitsPerSample.br16Bit, LoggingAudioFormat.AudioBitRate.Kbps_128)
        config.Path = Path.Combine(mOut, "cli.la5")
        config.Write()
        ' /CREATE starts the creation on launch, and /EXIT ends the program afterwards.
        Assert.True(RunProgram($"/FILENAME=""{config.Path}"" /CREATE /EXIT"))

        ' Converted by the converter program beside it: MP3 at 128 kbit/s.
        Assert.InRange(ListenAgainLog.DurationMs(config.FileDestination), 5950, 6150)
        ' 128 kbit/s is 16000 bytes/s, so 6 s is about 96000 bytes; the range accepts 91200 to
        ' 105600.
        Assert.InRange(New FileInfo(config.FileDestination).Length, 6 * 16000 * 0.95, 6 * 16000 * 1.1)
    End Sub

    ''' <summary>Records what a creation reports, and cancels it at its first progress if asked.</summary>
    Private Class Recorder
        Implements IProgressCallback
        Public Creator As ListenAgainCreator
        ''' <summary>
        ''' Held under a lock because the test polls it while completions may still be added.
        ''' </summary>
        Public ReadOnly Completions As New List(Of String)
        Public Sub Started(message As String) Implements IProgressCallback.Started
        End Sub
        ''' <summary>
        ''' Cancels on the first progress report only; clearing Creator makes later reports do
        ''' nothing.
        ''' </summary>
        Public Sub InvokeProgress(progressNormal As Single, message As String) Implements IProgressCallback.InvokeProgress
            If Creator IsNot Nothing Then
                Dim cancelling = Creator.Cancel()
                Creator = Nothing
            End If
        End Sub
        Public Sub Notify(message As String) Implements IProgressCallback.Notify
        End Sub
        Public Sub Completed(message As String) Implements IProgressCallback.Completed
            SyncLock Completions
                Completions.Add(message)
            End SyncLock
        End Sub
    End Class

    <Fact>
    Public Async Function CancelStopsTheCreation() As Task
        Dim config = mLog.Configuration(mOut)
        config.FileDestination = Path.Combine(mOut, "cancelled.wav")
        Dim creator As New ListenAgainCreator With {.Configuration = config}
        Dim recorder As New Recorder With {.Creator = creator}
        creator.ProgressCallback = recorder

        Await creator.CreateListenAgainAsync()
        creator.Close()

        ' A cancelled creation must leave no output file.
        Assert.False(File.Exists(config.FileDestination))
        ' The cancellation message can arrive after CreateListenAgainAsync returns, so this waits
        ' up to 50 × 100 ms = 5 s for it.
        For i = 1 To 50
            If recorder.Completions.Contains("Listen Again creation cancelled.") Then Exit For
            Await Task.Delay(100)
        Next
        Assert.Contains("Listen Again creation cancelled.", recorder.Completions)
    End Function

    <Fact>
    Public Async Function ARangeWithNoAudioFailsAndIsTraced() As Task
        Dim config = mLog.Configuration(mOut)
        ' Moves the range to 4 March, 10:00:01–10:00:07, a day with no segments. EndDate is copied
        ' from the already shifted StartDate.
        config.StartDate = config.StartDate.AddDays(-1)
        config.EndDate = config.StartDate
        config.FileDestination = Path.Combine(mOut, "none.wav")
        Dim creator As New ListenAgainCreator With {.Configuration = config}

        ' Any exception type passes; only the message is checked.
        Dim ex = Await Assert.ThrowsAnyAsync(Of Exception)(Function() creator.CreateListenAgainAsync())

        Assert.Contains("No audio", ex.Message)
        Assert.False(File.Exists(config.FileDestination))
        ' LogFileOnFailure is set, so the failure still reaches the trace.
        Assert.Contains("Failed to create Listen Again file", File.ReadAllText(config.LogFile))
    End Function

    <Fact>
    Public Async Function UploadsToAnFtpServerOnItsPort() As Task
        Dim port As Integer
        ' Binding to port 0 gets a free port from the system. The listener is stopped at once so
        ' the FTP server can take that port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim ftpRoot = Path.Combine(mOut, "ftp")
        Directory.CreateDirectory(ftpRoot)
        ' Runs pyftpdlib on loopback with write access (-w), rooted at ftpRoot, with the user and
        ' password the configuration uses.
        Using server = Process.Start(New ProcessStartInfo("/usr/bin/python3", $"-m pyftpdlib -i 127.0.0.1 -p {port} -w -d ""{ftpRoot}"" -u la -P secret") With {.UseShellExecute = False, .RedirectStandardError = True})
            Try
                ' Tries up to 50 times, 100 ms apart, until the server accepts a connection. If
                ' none succeeds, the loop just ends and the test goes on.
                For i = 1 To 50
                    Try
                        Using c As New TcpClient("127.0.0.1", port)
                        End Using
                        Exit For
                    Catch ex As SocketException
                        Threading.Thread.Sleep(100)
                    End Try
                Next
                Dim config = mLog.Configuration(mOut)
                config.PublishType = ListenAgainConfiguration.PublishDestinationEnum.Ftp
                ' Host and path only; the port comes from FtpPort. The date tag in the path is
                ' expanded as it is for file destinations.
                config.FtpDestination = "127.0.0.1/shows/<OCP_AIRDATE:yyyy-MM-dd>.wav"
                config.FtpPort = port
                config.FtpUsername = "la"
                config.FtpPassword = "secret"
                Dim creator As New ListenAgainCreator With {.Configuration = config}

                Await creator.CreateListenAgainAsync()
                creator.Close()

                ' The upload lands under ftpRoot/shows with the expanded name, and the cue file
                ' goes beside it.
                Assert.InRange(ListenAgainLog.DurationMs(Path.Combine(ftpRoot, "shows", "2024-03-05.wav")), 5950, 6050)
                Assert.True(File.Exists(Path.Combine(ftpRoot, "shows", "2024-03-05.cue")))
            Finally
                ' In Finally, so the Python server is stopped even when an assertion fails.
                server.Kill()
            End Try
        End Using
    End Function

    <Fact>
    Public Async Function PublishesToMixcloudWithSectionsFromTheStartOfTheMix() As Task
        MixcloudPublisherTests.PointAtStandIn()
        Using server As New MixcloudApi.MixcloudServer(18765, "Test Radio", False, Path.Combine(mOut, "mixcloud"))
            server.Start()
            Dim config = mLog.Configuration(mOut)
            config.PublishType = ListenAgainConfiguration.PublishDestinationEnum.Mixcloud
            ' The name template is expanded only when publishing.
            config.PublishableItem = New MixcloudUpload With {.Name = "Show <OCP_AIRDATE:yyyy-MM-dd>", .DoAudioFileVerification = False}
            ' A token from the server's own OAuth pages, so the upload is authorised.
            config.MixcloudAuthToken = Await MixcloudPublisherTests.SignInAsync()
            Dim creator As New ListenAgainCreator With {.Configuration = config}

            Await creator.CreateListenAgainAsync()
            creator.Close()

            Dim received = Assert.Single(server.Uploads)
            Assert.Equal("Show 2024-03-05", received.Fields("name"))
            Assert.Equal("First Song", received.Fields("sections-0-song"))
            ' First Song began at 10:00:00, before the 10:00:01 start, so its section is placed at
            ' 0 instead of a negative time.
            Assert.Equal("0", received.Fields("sections-0-start_time"))
            Assert.Equal("Second Band", received.Fields("sections-1-artist"))
            ' Second Band's song starts at 10:00:03, which is 2 s into the range.
            Assert.Equal("2", received.Fields("sections-1-start_time"))
            ' The configuration's item keeps its template; only the name that is sent gets
            ' expanded.
            Assert.Equal("Show <OCP_AIRDATE:yyyy-MM-dd>", config.PublishableItem.Name)
        End Using
    End Function

End Class
