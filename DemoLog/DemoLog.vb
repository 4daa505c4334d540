' The README's example for GaldeLio.MLCore5: makes the logging database with SQLDatabase.Create
' and Validate, then records a demo log through the library's own calls: a Log row with its
' LogSettings, ten one-minute segments with the WAV files written here, now-playing events and
' two EPG programmes. No licence row is made.
'   mono DemoLog.exe ["<server connection string>"] [<audio folder>]
Public Module DemoLog
    Private Const LogName As String = "Demo log"

    Public Sub Main(args As String())
        Dim server = If(args.Length > 0, args(0), "Data Source=localhost\SQLEXPRESS;User ID=demo;Password=demo")
        Dim root = Path.GetFullPath(If(args.Length > 1, args(1), "DemoLogAudio"))
        ' The stored RootDirectory and SharePath below always end with a directory separator: a
        ' folder given as "audio" becomes the full path of audio followed by the separator.
        If Not root.EndsWith(Path.DirectorySeparatorChar) Then root &= Path.DirectorySeparatorChar

        Dim database As New SQLDatabase(server)
        ' OrElse runs Validate only after Create succeeds, so a failure in either step reports
        ' LastError and ends the process with exit code 1 before anything is written.
        If Not database.Create() OrElse Not database.Validate() Then
            Console.Error.WriteLine("The logging database could not be made: " & database.LastError)
            Environment.Exit(1)
        End If
        ' The library's only database type names the database.
        Dim logConnection = New SqlConnectionStringBuilder(server) With {
            .InitialCatalog = [Enum].GetValues(GetType(DatabaseDescription.DatabaseTypeEnum))(0).ToString()}.ToString()
        ' Running the program again finds the name and returns before any WAV file or row is
        ' written, so a second run adds nothing.
        If SQLDatabase.LogNameExists(logConnection, LogName) Then
            Console.WriteLine($"'{LogName}' is already there.")
            Return
        End If

        Dim logId As Integer
        Using conn As New SqlConnection(logConnection)
            conn.Open()
            ' SCOPE_IDENTITY() hands back the ID of the row just inserted, and ExecuteScalar
            ' returns it as the one value read. Channels is 1 to match the mono files that
            ' WriteTone makes.
            Using cmd As New SqlCommand("INSERT INTO [Log] ([Name],[GUID],[StreamType],[DeviceIDOrURL],[Channels],[StandardiseAfterHours],[ArchiveAfterHours],[DeleteAfterHours],[RootDirectory],[RequestedState],[AudioFrequency],[SharePath])
                    VALUES (@Name,@Guid,@StreamType,@Device,1,0,0,0,@Root,@State,@Frequency,@Share); SELECT SCOPE_IDENTITY()", conn)
                cmd.Parameters.AddWithValue("@Name", LogName)
                cmd.Parameters.AddWithValue("@Guid", Guid.NewGuid().ToString())
                cmd.Parameters.AddWithValue("@StreamType", CInt(LoggingAudioFormat.StreamType.Soundcard))
                cmd.Parameters.AddWithValue("@Device", "default")
                cmd.Parameters.AddWithValue("@Root", root)
                ' The row is inserted as Disabled and only switched on through EnableLog once its
                ' ID is known.
                cmd.Parameters.AddWithValue("@State", CInt(LogDbState.Disabled))
                cmd.Parameters.AddWithValue("@Frequency", SampleRate)
                cmd.Parameters.AddWithValue("@Share", root)
                logId = CInt(cmd.ExecuteScalar())
            End Using
        End Using
        SQLDatabase.EnableLog(logConnection, logId)
        ' Each pair is stored as the exact string given, so EPG.Enabled holds "True" while the
        ' other switches hold "0" or "1".
        For Each setting In {("General.Description", "Demo studio"), ("SilenceDetector.Enabled", "0"), ("DAB.Enabled", "0"),
                             ("MetadataCapture.Enabled", "1"), ("MetadataCapture.CaptureTweets", "0"),
                             ("NowPlayingMetadata.Enabled", "1"), ("EPG.Enabled", "True")}
            database.SetLogSetting(logId, setting.Item1, setting.Item2)
        Next

        ' Ten one-minute segments ending at the last full minute, each with its own tone, in the
        ' recorder's layout Root/yyyyMMdd/HH/ (UTC) that LogProcessor expires by.
        Dim now = Date.UtcNow
        ' Seconds are dropped and ten minutes taken off. At 14:37:25 UTC the start is 14:27:00,
        ' and the ten segments run from 14:27 to 14:37.
        Dim start = New Date(now.Year, now.Month, now.Day, now.Hour, now.Minute, 0, DateTimeKind.Utc).AddMinutes(-10)
        Dim stream As New GaldeLio.MLCore5.Stream With {.ID = logId, .RootDirectory = root}
        For i = 0 To 9
            Dim segmentStart = start.AddMinutes(i)
            ' For the 14:27 segment the file is Root, then a folder named by the day as yyyyMMdd,
            ' then 14, then that day's yyyyMMdd followed by _142700.wav.
            Dim file = Path.Combine(root, segmentStart.ToString("yyyyMMdd"), segmentStart.ToString("HH"), segmentStart.ToString("yyyyMMdd_HHmmss") & ".wav")
            ' Tones cycle through 220, 440, 660 and 880 Hz: i = 5 gives 220 × (1 + 1) = 440.
            WriteTone(file, 220 * (1 + i Mod 4), 60)
            SQLDatabase.InsertNewSegment(logConnection, stream, file, file, segmentStart, segmentStart.AddMinutes(1))
        Next
        ' Five back-to-back two-minute tracks, from start+0 to start+2 up to start+8 to start+10,
        ' cover the same ten minutes as the segments.
        For i = 0 To 4
            Dim ev As New [Event](logConnection) With {.LogId = logId, .Type = [Event].EventTypeEnum.Metadata, .SubType = [Event].EventSubTypeEnum.NowPlaying,
                .Description = $"Demo artist {i + 1} - Demo song {i + 1}", .Artist = $"Demo artist {i + 1}", .Title = $"Demo song {i + 1}",
                .StartTimeUTC = start.AddMinutes(i * 2), .EndTimeUTC = start.AddMinutes(i * 2 + 2)}
            ev.Insert()
        Next
        Using conn As New SqlConnection(logConnection)
            conn.Open()
            ' Two five-minute programmes: "demo-1" Breakfast from start to start+5, then "demo-2"
            ' News from start+5 to start+10.
            For i = 0 To 1
                Using cmd As New SqlCommand("INSERT INTO [EPG] ([LogId],[Reference],[StartTime],[EndTime],[ProgrammeTitle],[ProgrammeSubtitle],[ProgrammeDescription],[LastModified])
                        VALUES (@LogId,@Reference,@StartTime,@EndTime,@Title,@Subtitle,@Description,@Modified)", conn)
                    cmd.Parameters.AddWithValue("@LogId", logId)
                    cmd.Parameters.AddWithValue("@Reference", "demo-" & (i + 1))
                    cmd.Parameters.AddWithValue("@StartTime", start.AddMinutes(i * 5))
                    cmd.Parameters.AddWithValue("@EndTime", start.AddMinutes(i * 5 + 5))
                    cmd.Parameters.AddWithValue("@Title", If(i = 0, "Breakfast", "News"))
                    cmd.Parameters.AddWithValue("@Subtitle", "Demo")
                    cmd.Parameters.AddWithValue("@Description", "A demo programme")
                    cmd.Parameters.AddWithValue("@Modified", now)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        Console.WriteLine($"'{LogName}' (log {logId}) recorded in {root}")
    End Sub

    ''' <summary>
    ''' The same rate goes into the Log row's AudioFrequency and into every WAV header, so the two
    ''' always agree.
    ''' </summary>
    Private Const SampleRate As Integer = 8000

    ''' <summary>Writes a plain PCM WAV file (16-bit mono) holding a sine tone.</summary>
    Private Sub WriteTone(file As String, frequency As Integer, seconds As Integer)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Dim samples = SampleRate * seconds
        ' File.Create overwrites any file already at that path.
        Using w As New BinaryWriter(System.IO.File.Create(file))
            ' These fields follow the standard RIFF/WAVE layout. The RIFF size is 36 header bytes
            ' plus the data: for 60 s at 8000 Hz that is 480000 samples × 2 bytes = 960000, so the
            ' field holds 960036.
            w.Write("RIFF".ToCharArray()) : w.Write(36 + samples * 2) : w.Write("WAVE".ToCharArray())
            ' The fmt chunk is 16 bytes long, format 1 is PCM, and there is 1 channel. Byte rate
            ' is 8000 × 2 = 16000, block align is 2 bytes and samples are 16 bits.
            w.Write("fmt ".ToCharArray()) : w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1))
            w.Write(SampleRate) : w.Write(SampleRate * 2) : w.Write(CShort(2)) : w.Write(CShort(16))
            w.Write("data".ToCharArray()) : w.Write(samples * 2)
            For n = 0 To samples - 1
                ' An amplitude of 8000 stays well inside the 16-bit range of ±32767, so CShort
                ' never overflows.
                w.Write(CShort(Math.Sin(2 * Math.PI * frequency * n / SampleRate) * 8000))
            Next
        End Using
    End Sub
End Module
