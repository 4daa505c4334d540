Imports System.Data.SqlClient
Imports System.IO

''' <summary>The logging database made and used through 005's own code, over the SQL Server stand-in.</summary>
Public Class LoggingDatabaseTests
    ' The database the code names, read from the code.
    Private Shared ReadOnly sDatabase As String = [Enum].GetName(GetType(DatabaseDescription.DatabaseTypeEnum), 1)
    ''' <summary>
    ''' Guards the one-time creation of the database and log row. Only the first constructor to find
    ''' sLogId at 0 creates them, and later instances reuse the ID.
    ''' </summary>
    Private Shared ReadOnly sLock As New Object
    Private Shared sLogId As Integer
    ''' <summary>
    ''' A server-level connection with an empty initial catalog, which Create needs because the
    ''' database may not exist yet.
    ''' </summary>
    Private ReadOnly mServer As String
    ''' <summary>
    ''' A connection into the logging database itself.
    ''' </summary>
    Private ReadOnly mLog As String

    Public Sub New()
        StandInServer.Start()
        mServer = New SqlConnectionStringBuilder(StandInServer.ConnectionString()) With {.InitialCatalog = ""}.ToString()
        mLog = StandInServer.ConnectionString(sDatabase)
        SyncLock sLock
            If sLogId = 0 Then
                Dim db As New SQLDatabase(mServer)
                ' LastError is passed as the assertion message, so a failure shows the reason.
                Assert.True(db.Create(), db.LastError)
                Assert.True(db.Validate(), db.LastError)
                Using conn As New SqlConnection(mLog)
                    conn.Open()
                    ' SCOPE_IDENTITY returns a decimal, so CInt converts it.
                    Using cmd As New SqlCommand("INSERT INTO [Log] ([Name],[GUID],[StreamType],[RootDirectory]) VALUES (@Name, @Guid, 0, @Root); SELECT SCOPE_IDENTITY()", conn)
                        cmd.Parameters.AddWithValue("@Name", "Studio A")
                        cmd.Parameters.AddWithValue("@Guid", Guid.NewGuid().ToString())
                        cmd.Parameters.AddWithValue("@Root", "/srv/audio/")
                        sLogId = CInt(cmd.ExecuteScalar())
                    End Using
                End Using
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row as an Integer, which suits the COUNT(*) queries.
    ''' </summary>
    Private Function Count(sql As String) As Integer
        Using conn As New SqlConnection(mLog)
            conn.Open()
            Using cmd As New SqlCommand(sql, conn)
                Return CInt(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    <Fact>
    Public Sub CreateAndValidateFindEverythingInPlaceTheSecondTime()
        ' Counts are taken after the constructor's Create and Validate. Running both again must
        ' add no tables and no event types.
        Dim tables = Count("SELECT COUNT(*) FROM sys.tables")
        Dim types = Count("SELECT COUNT(*) FROM [EventType]")
        Dim db As New SQLDatabase(mServer)
        Assert.True(db.Create())
        Assert.True(db.Validate(), db.LastError)
        Assert.Equal(tables, Count("SELECT COUNT(*) FROM sys.tables"))
        Assert.Equal(types, Count("SELECT COUNT(*) FROM [EventType]"))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM [DescriptionV5] WHERE [Version] > 5.6"))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM sys.indexes WHERE name = 'ML5_New_Segment_Index'"))
        ' The columns and table the programs read beside it (004 Log.vb, 006 UIViewModel.DayAndSearch.vb).
        Assert.Equal(0, Count("SELECT COUNT(*) FROM (SELECT TOP 1 [Description],[Title],[Artist] FROM [Events] WHERE [Title] LIKE '%x%' OR [Artist] = 'x') AS e"))
        ' InsertNotification takes the connection string, type, log ID and data text; the row is
        ' then found by its data.
        Assert.True(SQLDatabase.InsertNotification(mLog, SQLDatabase.NotificationType.LowDiskSpace, sLogId, "disk"))
        Assert.Equal(1, Count("SELECT COUNT(*) FROM [Notification] WHERE [Data] = 'disk'"))
    End Sub

    <Fact>
    Public Sub SettingsRoundTripInsertThenUpdateThenRemove()
        Using conn As New SqlConnection(mLog)
            conn.Open()
            ' A missing setting reads back as the supplied default.
            Assert.Equal("none", DatabaseFn.ReadSettingFromDatabase(conn, "Test.Text", "none"))
            Assert.True(DatabaseFn.WriteSettingToDatabase(conn, "Test.Text", "first", "none"))
            ' The lowercase name updates the same setting, so names are matched without regard to
            ' case.
            Assert.True(DatabaseFn.WriteSettingToDatabase(conn, "test.text", "second", "none"))
            Assert.Equal("second", DatabaseFn.ReadSettingFromDatabase(conn, "Test.Text", "none"))
            Assert.True(DatabaseFn.WriteSettingToDatabase(conn, "Test.Number", 42, 0))
            Assert.Equal(42, DatabaseFn.ReadSettingFromDatabase(conn, "Test.Number", 0))
            Assert.True(DatabaseFn.WriteNumericSettingToDatabase(conn, "Test.Real", 2.5, 0))
            Assert.Equal(2.5, DatabaseFn.ReadNumericSettingFromDatabase(conn, "Test.Real", 0.0))
            ' Writing the default value back leaves the setting reading as the default.
            Assert.True(DatabaseFn.WriteSettingToDatabase(conn, "Test.Text", "none", "none"))
            Assert.Equal("none", DatabaseFn.ReadSettingFromDatabase(conn, "Test.Text", "none"))
        End Using
    End Sub

    <Fact>
    Public Sub EventInsertReturnsTheNewIdAndEndTimesAreQueriedByDate()
        Dim start = New Date(2026, 5, 1, 9, 0, 0, DateTimeKind.Utc)
        Dim first As New [Event](mLog) With {.LogId = sLogId, .Description = "Morning news", .Type = [Event].EventTypeEnum.Metadata,
            .SubType = [Event].EventSubTypeEnum.NowPlaying, .StartTimeUTC = start, .EndTimeUTC = start.AddMinutes(5)}
        Assert.True(first.Insert())
        Dim second As New [Event](mLog) With {.LogId = sLogId, .Description = "Weather", .Type = [Event].EventTypeEnum.Metadata,
            .SubType = [Event].EventSubTypeEnum.NowPlaying, .StartTimeUTC = start.AddMinutes(5), .EndTimeUTC = start.AddMinutes(6)}
        Assert.True(second.Insert())
        Assert.True(first.EventId > 0)
        ' IDs come from the insert and grow in insertion order.
        Assert.True(second.EventId > first.EventId)
        ' The playback program's next-event query (UIViewModel.BoundProperties.vb), with a datetime parameter.
        Using conn As New SqlConnection(mLog)
            conn.Open()
            Using cmd As New SqlCommand("SELECT TOP 1 [StartTime] FROM [Events] WHERE [Type] = @EventType AND [SubType] = @EventSubType AND [StartTime] > @StartTime AND [LogId]=@LogId AND ID > @EventId ORDER BY [StartTime]", conn)
                cmd.Parameters.AddWithValue("@LogId", sLogId)
                ' @StartTime is the first event's start. The strict > skips that event and finds
                ' the second, 5 minutes later.
                cmd.Parameters.AddWithValue("@StartTime", start)
                cmd.Parameters.AddWithValue("@EventType", [Event].EventTypeEnum.Metadata)
                cmd.Parameters.AddWithValue("@EventSubType", [Event].EventSubTypeEnum.NowPlaying)
                cmd.Parameters.AddWithValue("@EventId", 0)
                Assert.Equal(start.AddMinutes(5), CDate(cmd.ExecuteScalar()))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SegmentsKeepTheirFileTimesAndAreFoundByTimeRange()
        Dim root = Path.Combine(Path.GetTempPath(), "segments") & Path.DirectorySeparatorChar
        Dim stream As New GaldeLio.MLCore5.Stream With {.ID = sLogId, .RootDirectory = root}
        ' The extra 1234567 ticks (0.1234567 s) make the start time carry sub-second precision.
        Dim start = New Date(2026, 6, 1, 10, 0, 0, DateTimeKind.Utc).AddTicks(1234567)
        For i = 0 To 2
            ' Three one-minute segments back to back: 0–60 s, 60–120 s and 120–180 s after start.
            SQLDatabase.InsertNewSegment(mLog, stream, root & "seg" & i & ".wav", root & "seg" & i & ".prev.wav", start.AddMinutes(i), start.AddMinutes(i + 1))
        Next
        Dim log As New LogConnectionInfo(sLogId, "Studio A", mLog) With {.LogRootDirectory = root}
        ' A range from 30 s to 90 s overlaps the first two segments but not the third.
        Dim range As New CompilationTimeRange(log, start.AddSeconds(30), start.AddSeconds(90), "")
        Dim total As Long
        Dim items = modPlaybackCommon.GetAudioSegments(log, {range}.ToList(), total)
        Assert.Equal({root & "seg0.wav", root & "seg1.wav"}, items.Select(Function(i) i.CompileEngineItem.Filename).ToArray())
        ' The total is 30 s from the first segment plus 30 s from the second, which gives 60 s in
        ' ticks.
        Assert.Equal(TimeSpan.FromSeconds(60).Ticks, total)
    End Sub

    <Fact>
    Public Sub ScriptsRunAgainOverExistingObjectsAndAMissingTableRaises208()
        ' Statements are split on GO. The last one drops an index that was never made.
        Dim script = "CREATE TABLE [ScriptTable] ([ID] INT NOT NULL, [Name] NVARCHAR(50) NULL)
GO
CREATE UNIQUE INDEX IX_ScriptTable ON [ScriptTable] ([ID])
GO
DROP INDEX [IX_Old] ON [dbo].[ScriptTable]"
        Using conn As New SqlConnection(mLog)
            conn.Open()
            Assert.True(DatabaseFn.ExecuteSQLScript(conn, script, True))
            ' The second run meets tables and indexes that already exist and still succeeds.
            Assert.True(DatabaseFn.ExecuteSQLScript(conn, script, True))
            Assert.False(DatabaseFn.ExecuteSQLScript(conn, "DELETE FROM [NoSuchTable]", True))
            ' With one attempt and no delay, the retry helper rethrows the SqlException; 208 is
            ' SQL Server's invalid object name error.
            Dim ex = Assert.Throws(Of SqlException)(Sub() DatabaseFn.ExecuteNonQueryRetry(New SqlCommand("DELETE FROM [NoSuchTable]", conn), 1, 0))
            Assert.Equal(208, ex.Number)
        End Using
    End Sub

    <Fact>
    Public Sub AFailedDescriptionCopyIsRolledBack()
        ' A v4 database whose old [Description] rows clash on the new key: the copy fails and the
        ' new DescriptionV5 table is rolled back with it.
        Using master As New SqlConnection(mServer)
            master.Open()
            ' Built on the server connection, because the new database must exist before a
            ' connection can name it.
            Using cmd As New SqlCommand("CREATE DATABASE OldLogDb", master)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Using conn As New SqlConnection(StandInServer.ConnectionString("OldLogDb"))
            conn.Open()
            ' Both rows share Type 1 and SubType 0.
            Using cmd As New SqlCommand("CREATE TABLE [Description] ([Type] INT, [SubType] INT, [Description] NVARCHAR(200), [Version] REAL); INSERT INTO [Description] VALUES (1, 0, 'a', 4.0), (1, 0, 'b', 4.1)", conn)
                cmd.ExecuteNonQuery()
            End Using
            ' Database type 1 is the one sDatabase names. The validation fails on the duplicate
            ' rows.
            Assert.False(DatabaseFn.ValidateDatabase(conn, CType(1, DatabaseDescription.DatabaseTypeEnum), True))
            ' After the rollback, DescriptionV5 does not exist.
            Assert.False(DatabaseFn.CheckTableExists(conn, "DescriptionV5", Nothing, True))
        End Using
    End Sub
    <Fact>
    Public Sub ValidateUnderACommaCultureWritesTheVersionThatTheNextValidateAccepts()
        ' A separate server with its own GUID-named data folder, so Create starts from nothing.
        Dim data = Path.Combine(Path.GetTempPath(), "standin-" & Guid.NewGuid().ToString("N"))
        Dim server As New SqlServer.TdsServer(data, 0)
        server.Start(False)
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Try
            ' de-DE writes decimals with a comma, which is the culture this test runs Create and
            ' Validate under.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Dim master = $"Data Source=127.0.0.1,{server.Port};User ID=LogUser;Password=secret;Connect Timeout=5;ConnectRetryCount=0"
            Dim db As New SQLDatabase(master)
            Assert.True(db.Create(), db.LastError)
            Assert.True(db.Validate(), db.LastError)
            Dim accessed = Function()
                               Using conn As New SqlConnection(master & ";Initial Catalog=" & sDatabase), cmd As New SqlCommand("SELECT [LastAccessedDateUtc] FROM [DescriptionV5]", conn)
                                   conn.Open()
                                   Return cmd.ExecuteScalar()
                               End Using
                           End Function
            Dim upgraded = accessed()
            ' Waiting over a second means any new stamp would differ from the first.
            Threading.Thread.Sleep(1100)
            ' Up to date: the upgrade, which stamps the access time, doesn't run again.
            Assert.True(db.Validate(), db.LastError)
            Assert.Equal(upgraded, accessed())
        Finally
            ' The thread's culture is restored and the server stopped even when an assertion
            ' fails.
            Threading.Thread.CurrentThread.CurrentCulture = culture
            server.Stop()
        End Try
    End Sub
End Class
