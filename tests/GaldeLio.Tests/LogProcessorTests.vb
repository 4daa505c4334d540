Imports System.IO

''' <summary>005's LogProcessor as the service runs it: one pass over a log's segments, through 003's converter beside the programs.</summary>
<Collection("Timed")>
Public Class LogProcessorTests
    Implements IDisposable

    ''' <summary>
    ''' Climbs five directories up from the test output directory, then enters bin/ under the name
    ''' of the output directory's parent, so the converter and the demo program come from the build
    ''' folder matching this run.
    ''' </summary>
    Private Shared ReadOnly SuiteFolder As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "bin", New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent.Name))
    ''' <summary>
    ''' A fresh temporary root for each test instance. It ends with a separator so that relative
    ''' segment paths can be joined with plain &amp; (see Segment and SegmentRow).
    ''' </summary>
    Private ReadOnly mRoot As String = Path.Combine(Path.GetTempPath(), "logprocessor-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
    ''' <summary>
    ''' Gathers the text of every Message event raised by processors made in Run; the assertions
    ''' match on message prefixes.
    ''' </summary>
    Private ReadOnly mMessages As New List(Of String)

    ''' <summary>
    ''' Deletes the whole temporary tree recursively, including converted files and any emptied
    ''' day/hour folders.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(mRoot) Then Directory.Delete(mRoot, True)
    End Sub

    ''' <summary>
    ''' Creates a log rooted at mRoot with the three hour thresholds. It stores the standard format
    ''' (the first mono 44.1 kHz MP3) and the archive format (the first Opus) as their ToString
    ''' text, which is the form LoggingAudioFormat.FromString reads back. First throws if no such
    ''' format is available.
    ''' </summary>
    Private Function NewLog(standardise As Integer, archive As Integer, delete As Integer) As Integer
        Dim logId = LoggingDb.NewLog("Processed", mRoot)
        LoggingDb.Exec("UPDATE [Log] SET StandardiseAfterHours=@S, ArchiveAfterHours=@A, DeleteAfterHours=@D WHERE ID=@Id", "@S", standardise, "@A", archive, "@D", delete, "@Id", logId)
        Dim mp3 = LoggingAudioFormat.GetAvailableFormats(LoggingAudioFormat.FileFormat.MP3).First(Function(f) f.Channels = LoggingAudioFormat.AudioChannels.Mono AndAlso f.Frequency = LoggingAudioFormat.AudioFrequency.Hz44100)
        Dim opus = LoggingAudioFormat.GetAvailableFormats(LoggingAudioFormat.FileFormat.OPUS).First()
        LoggingDb.Exec("INSERT INTO [LogSettings] (LogID,Name,Value) VALUES (@Id,'Audio.StandardFormat',@S), (@Id,'Audio.ArchiveFormat',@A)", "@Id", logId, "@S", mp3.ToString(), "@A", opus.ToString())
        Return logId
    End Function

    ''' <summary>A recorded segment that ended hoursAgo, in the recorder's Root/yyyyMMdd/HH/ layout (UTC); returns its ID.</summary>
    Private Function Segment(logId As Integer, hoursAgo As Integer, source As String) As Integer
        ' Works in UTC so the folder matches the recorder's layout. For example, a segment 2 hours
        ' before 01:30 UTC ends at 23:30 and goes in the previous day's 23 folder.
        Dim ended = Date.UtcNow.AddHours(-hoursAgo)
        Dim relative = Path.Combine(ended.ToString("yyyyMMdd"), ended.ToString("HH"), $"seg{hoursAgo}.wav")
        Directory.CreateDirectory(Path.GetDirectoryName(mRoot & relative))
        File.Copy(AudioFile(source), mRoot & relative)
        ' Each segment is one minute long and starts with both flags at 0, so the processor sees
        ' it as untouched. SCOPE_IDENTITY in the same batch returns the new row's ID.
        Return CInt(LoggingDb.Exec("INSERT INTO [Segment] (LogID,Filename,StartTime,EndTime,Standardised,Archived) VALUES (@Id,@F,@S,@E,0,0); SELECT CAST(SCOPE_IDENTITY() AS INT)",
                                   "@Id", logId, "@F", relative, "@S", ended.AddMinutes(-1), "@E", ended))
    End Function

    Private Function Run(logId As Integer) As LogProcessor
        Dim processor As New LogProcessor(logId) With {.ConnectionStr = LoggingDb.ConnectionString(), .ConverterPath = Path.Combine(SuiteFolder, "MLConverter5.exe")}
        AddHandler processor.Message, Sub(s, e) mMessages.Add(e.Message)
        Assert.True(processor.Start())
        Return processor
    End Function

    ''' <summary>Filename, Standardised (0/1) and Archived (0/1) of a segment, or Nothing once it is gone.</summary>
    Private Shared Function SegmentRow(id As Integer) As String()
        Dim rows = LoggingDb.Rows("SELECT [Filename],[Standardised],[Archived] FROM [Segment] WHERE ID=@Id", "@Id", id)
        ' Bit columns arrive as Boolean and are mapped to "1"/"0", so a whole row compares as
        ' strings.
        Return If(rows.Count = 0, Nothing, rows(0).Select(Function(v) If(TypeOf v Is Boolean, If(CBool(v), "1", "0"), CStr(v))).ToArray())
    End Function

    <Fact>
    Public Sub StandardisesArchivesAndExpiresByTheLogsHours()
        ' Thresholds are 1, 24 and 48 hours. The 2-hour segment is due only for standardising, the
        ' 30-hour one for archiving, and the 50-hour one for deletion.
        Dim logId = NewLog(1, 24, 48)
        Dim recent = Segment(logId, 2, "pcm44m.wav"), older = Segment(logId, 30, "pcm44m.wav"), expired = Segment(logId, 50, "pcm44m.wav")
        ' Read before the run, because the row is deleted with the segment.
        Dim expiredDir = Path.GetDirectoryName(mRoot & SegmentRow(expired)(0))
        ' Events and EPG rows that ended before the oldest segment left go with the expired rows.
        Dim oldest = Date.UtcNow.AddHours(-30).AddMinutes(-1)
        ' oldest is the start of the 30-hour segment. 'old' ends an hour before it; 'kept' starts
        ' at it and ends an hour after.
        LoggingDb.Exec("INSERT INTO [Events] (LogID,Description,StartTime,EndTime) VALUES (@Id,'old',@A,@B), (@Id,'kept',@C,@D)", "@Id", logId, "@A", oldest.AddHours(-2), "@B", oldest.AddHours(-1), "@C", oldest, "@D", oldest.AddHours(1))
        LoggingDb.Exec("INSERT INTO [EPG] (LogId,Reference,StartTime,EndTime,ProgrammeTitle) VALUES (@Id,'old',@A,@B,'Old show'), (@Id,'kept',@C,@D,'Kept show')", "@Id", logId, "@A", oldest.AddHours(-2), "@B", oldest.AddHours(-1), "@C", oldest, "@D", oldest.AddHours(1))

        Run(logId)

        Dim standardised = SegmentRow(recent)
        ' Replacing ".mp3" with "0" turns the extension into "0" only when it is exactly .mp3, so
        ' the whole row matches {"0","1","0"}.
        Assert.Equal({"0", "1", "0"}, {Path.GetExtension(standardised(0)).Replace(".mp3", "0"), standardised(1), standardised(2)})
        Dim mp3 = File.ReadAllBytes(mRoot & standardised(0))
        ' The file must begin with an MPEG frame sync byte or an ID3 tag.
        Assert.True(mp3(0) = &HFF OrElse Text.Encoding.ASCII.GetString(mp3, 0, 3) = "ID3")
        Dim archived = SegmentRow(older)
        Assert.Equal({".opus", "1", "1"}, {Path.GetExtension(archived(0)), archived(1), archived(2)})
        ' Archived Opus output must begin with the Ogg page marker.
        Assert.Equal("OggS", Text.Encoding.ASCII.GetString(File.ReadAllBytes(mRoot & archived(0)), 0, 4))
        ' Standardising removes the source WAV beside the new MP3.
        Assert.False(File.Exists(Path.ChangeExtension(mRoot & standardised(0), ".wav")))
        Assert.Null(SegmentRow(expired))
        ' Expiry also removes the hour folder emptied by the deletion.
        Assert.False(Directory.Exists(expiredDir))
        Assert.Equal({"kept"}, LoggingDb.Rows("SELECT Description FROM [Events] WHERE LogID=@Id", "@Id", logId).Select(Function(r) r(0)))
        Assert.Equal({"kept"}, LoggingDb.Rows("SELECT Reference FROM [EPG] WHERE LogId=@Id", "@Id", logId).Select(Function(r) r(0)))
        ' Each pass reports exactly one file per stage here, hence the singular "1 file" prefixes.
        Assert.Contains(mMessages, Function(m) m.StartsWith("Standardised 1 file "))
        Assert.Contains(mMessages, Function(m) m.StartsWith("Archived 1 file "))
        Assert.Contains(mMessages, Function(m) m.StartsWith("Deleted 1 expired row "))
    End Sub

    ''' <summary>The README's example (bin/Debug/DemoLog.exe) on a stand-in of its own: the day and hour directories the expiry scan reads, and titled now-playing events.</summary>
    <Fact>
    Public Sub TheDemoLogIsRecordedInTheRecordersLayoutWithTitledEvents()
        ' Port 0 lets the server choose its port, which is then read back through server.Port.
        Dim server As New SqlServer.TdsServer(mRoot & "sql", 0)
        server.Start(False)
        Try
            Dim cs = $"Data Source=127.0.0.1,{server.Port};User ID=demo;Password=demo;Connect Timeout=5;ConnectRetryCount=0"
            ' Runs the demo program under mono with the connection string and an audio root, and
            ' waits up to two minutes for a zero exit code.
            Using demo = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(SuiteFolder, "DemoLog.exe")}"" ""{cs}"" ""{mRoot}audio""") With {.UseShellExecute = False})
                Assert.True(demo.WaitForExit(120000) AndAlso demo.ExitCode = 0)
            End Using
            ' Fills a DataTable from the logging catalog and returns its rows; each call opens its
            ' own connection.
            Dim table = Function(sql As String)
                            Dim t As New DataTable
                            Using adapter As New SqlClient.SqlDataAdapter(sql, cs & ";Initial Catalog=MyriadLogging")
                                adapter.Fill(t)
                            End Using
                            Return t.Rows.Cast(Of DataRow)
                        End Function
            Dim segments = table("SELECT [Filename],[StartTime] FROM [Segment]")
            Assert.Equal(10, segments.Count)
            For Each row In segments
                ' Each segment's folder must be its start time's yyyyMMdd/HH, the layout the
                ' expiry scan reads.
                Assert.Equal(Path.Combine(CDate(row(1)).ToString("yyyyMMdd"), CDate(row(1)).ToString("HH")), Path.GetDirectoryName(CStr(row(0))))
                Assert.True(File.Exists(mRoot & "audio/" & CStr(row(0))))
            Next
            ' Five now-playing events in start order, each with a numbered title and artist.
            Assert.Equal(Enumerable.Range(1, 5).Select(Function(i) $"Demo song {i} by Demo artist {i}"), table("SELECT [Title],[Artist] FROM [Events] ORDER BY [StartTime]").Select(Function(r) $"{r(0)} by {r(1)}"))
        Finally
            server.Stop()
        End Try
    End Sub

    ''' <summary>A log marked deleted, or one whose row is gone, keeps the default hours: the run ends without an error.</summary>
    <Fact>
    Public Sub ADeletedOrMissingLogRunsWithoutAnError()
        Dim deleted = NewLog(1, 24, 48)
        ' RequestedState 2 marks the log deleted.
        LoggingDb.Exec("UPDATE [Log] SET RequestedState=2 WHERE ID=@Id", "@Id", deleted)
        ' An ID 1000 past the highest, so no Log row exists for it.
        Dim missing = CInt(LoggingDb.Exec("SELECT MAX(ID) FROM [Log]")) + 1000
        For Each logId In {deleted, missing}
            ' An empty LastError means the pass finished without recording an error.
            Assert.Equal("", Run(logId).LastError)
        Next
        Assert.DoesNotContain(mMessages, Function(m) m.StartsWith("Failed"))
    End Sub

    <Fact>
    Public Sub AFailedConversionLeavesTheSegmentAndIsDescribedByTheRecorderAndEmailed()
        ' The sink must be listening before the run so the failure email is captured.
        SmtpSink.Start()
        LoggingDb.SetAppSetting("LogProcessor.EmailOnFail", "1")
        Dim logId = NewLog(1, 0, 0)
        ' The corrupt segment ended 3 hours ago, so it is past the 1-hour standardise threshold.
        Dim bad = Segment(logId, 3, "corrupt.wav")
        Run(logId)
        ' Skip(1) drops the filename; both flags stay 0 because the conversion failed.
        Assert.Equal({"0", "0"}, SegmentRow(bad).Skip(1))
        ' The converter's OpenSourceFileFail (-5) arrives as exit code 251, outside its range, so the
        ' native recorder library describes it.
        Assert.Contains(mMessages, Function(m) m.StartsWith("Failed to standardise file ") AndAlso m.EndsWith("converter exit code : Recorder error 251 (HRESULT 0x000000FB)"))
        ' The email names the intended destination, which is the segment's unchanged filename with
        ' .mp3 in place of its extension.
        Assert.NotNull(SmtpSink.WaitFor("Failed to convert file " & Path.ChangeExtension(SegmentRow(bad)(0), ".mp3")))
    End Sub
End Class
