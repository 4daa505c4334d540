Imports System.Collections.Concurrent
Imports System.Drawing

''' <summary>
''' These tests are in the Timed collection because detection depends on wall-clock time between
''' peak samples, and the sleeps below must not be stretched by parallel tests.
''' </summary>
<Collection("Timed")>
Public Class SilenceDetectorTests
    ''' <summary>
    ''' Builds and starts a detector that needs 300 ms of silence to raise start and 300 ms of sound
    ''' to raise end. Each event adds "start" or "end" to the queue, which the tests read with a
    ''' timeout.
    ''' </summary>
    Private Shared Function NewDetector(events As BlockingCollection(Of String)) As SilenceDetector
        Dim detector As New SilenceDetector(Nothing, "", 1) With {.SilenceStartTrigger = TimeSpan.FromMilliseconds(300), .SilenceEndTrigger = TimeSpan.FromMilliseconds(300)}
        AddHandler detector.SilenceStarted, Sub(s, e) events.Add("start")
        AddHandler detector.SilenceStopped, Sub(s, e) events.Add("end")
        detector.Start()
        Return detector
    End Function

    ''' <summary>
    ''' Feeds one left and right peak pair every 20 ms, timestamped now. For example, 400 ms gives
    ''' 400 \ 20 = 20 samples; the integer division drops any remainder, so 30 ms gives one sample.
    ''' </summary>
    Private Shared Sub Feed(detector As SilenceDetector, left As Single, right As Single, ms As Integer)
        For i = 1 To ms \ 20
            detector.SetPeakValues(left, right, Date.UtcNow)
            Threading.Thread.Sleep(20)
        Next
    End Sub

    ''' <summary>
    ''' Counts pixels whose ARGB value matches the colour exactly. The image must be a Bitmap, or
    ''' CType throws.
    ''' </summary>
    Private Shared Function CountPixels(image As Image, colour As Color) As Integer
        Dim bmp = CType(image, Bitmap), n = 0
        For x = 0 To bmp.Width - 1
            For y = 0 To bmp.Height - 1
                If bmp.GetPixel(x, y).ToArgb() = colour.ToArgb() Then n += 1
            Next
        Next
        Return n
    End Function

    <Fact>
    Public Sub SilencePastTheTriggerRaisesStartThenEndAndTheImageHasTheGraph()
        Dim events As New BlockingCollection(Of String)
        Using detector = NewDetector(events)
            ' The detector gets 400 ms of sound, then 1.5 s of low levels (well past the 300 ms
            ' start trigger), then 1.5 s of sound (past the end trigger).
            Feed(detector, 0.6F, 0.5F, 400)
            Feed(detector, 0.02F, 0.01F, 1500)
            Feed(detector, 0.7F, 0.6F, 1500)
            Dim first As String = Nothing, second As String = Nothing
            ' Each TryTake waits up to 5 s, and the events are taken in the order they were
            ' raised.
            Assert.True(events.TryTake(first, 5000))
            Assert.True(events.TryTake(second, 5000))
            Assert.Equal({"start", "end"}, {first, second})
            ' The graph image has a fixed size of 520 by 150 pixels.
            Assert.Equal(New Size(520, 150), detector.StartImage.Size)
            ' The area under the level line is filled light steel blue, and the threshold is a red line.
            Assert.True(CountPixels(detector.StartImage, Color.LightSteelBlue) > 1000)
            Assert.True(CountPixels(detector.StartImage, Color.Red) > 100)
            Assert.True(CountPixels(detector.EndImage, Color.LightSteelBlue) > 1000)
        End Using
    End Sub

    <Fact>
    Public Sub SilenceIsDetectedAgainAfterStopAndStart()
        Dim events As New BlockingCollection(Of String)
        Using detector = NewDetector(events)
            ' Stopping and starting before any input checks that detection still works afterwards.
            detector.Stop()
            detector.Start()
            Feed(detector, 0.6F, 0.5F, 400)
            ' The 800 ms of low levels passes the 300 ms trigger. Only the start is awaited, since
            ' no sound follows.
            Feed(detector, 0.02F, 0.01F, 800)
            Dim item As String = Nothing
            Assert.True(events.TryTake(item, 5000))
            Assert.Equal("start", item)
        End Using
    End Sub

    <Fact>
    Public Sub ShortDipsAndTheIgnoredChannelRaiseNothing()
        Dim events As New BlockingCollection(Of String)
        Using detector = NewDetector(events)
            ' With LeftOnly, the right channel's constant low level is ignored.
            detector.Channels = SilenceDetector.SilenceChannelsEnum.LeftOnly
            ' Four rounds of 200 ms low on both channels stay under the 300 ms trigger, and each
            ' round is broken by 40 ms (two samples) of sound on the left.
            For i = 1 To 4
                Feed(detector, 0.01F, 0.01F, 200)
                Feed(detector, 0.5F, 0.01F, 40)
            Next
            Feed(detector, 0.5F, 0.0F, 600)
            Dim item As String = Nothing
            ' A 500 ms wait with nothing taken shows that no event was raised.
            Assert.False(events.TryTake(item, 500))
            ' Even with Both, a silent right channel does not raise silence while the left has
            ' sound.
            detector.Channels = SilenceDetector.SilenceChannelsEnum.Both
            Feed(detector, 0.5F, 0.0F, 600)
            Assert.False(events.TryTake(item, 500))
        End Using
    End Sub
End Class

Public Class EmailTests
    <Fact>
    Public Sub AnEmailOfEachKindReachesTheServerWithItsTemplateFilled()
        SmtpSink.Start()
        ' Loops over every value of EmailTypeEnum. Each body carries a unique marker so that
        ' WaitFor picks out that one mail.
        For Each kind As Email.EmailTypeEnum In [Enum].GetValues(GetType(Email.EmailTypeEnum))
            Dim marker = "Body of " & kind.ToString()
            Dim mail As New Email(LoggingDb.ConnectionString()) With {.EmailType = kind, .Subject = "Kind " & CInt(kind), .EmailBody = marker, .LogName = "Studio A", .LogId = 1}
            Assert.True(mail.SendEmail(), kind.ToString() & ": " & mail.LastError)
            Dim text = SmtpSink.WaitFor(marker)
            Assert.NotNull(text)
            ' The admin address is not set on the Email here, yet it must appear. The log name and
            ' the upper-cased machine name must be filled in, and no #ML5_ or #COMPANY#
            ' placeholder may remain.
            Assert.Contains("admin@example.org", text)
            Assert.Contains("Studio A", text)
            Assert.Contains(Environment.MachineName.ToUpper(), text)
            Assert.DoesNotContain("#ML5_", text)
            Assert.DoesNotContain("#COMPANY#", text)
        Next
    End Sub

    <Fact>
    Public Sub TheSilenceEmailCarriesTheLevelImage()
        SmtpSink.Start()
        ' The Using block disposes the bitmap after SendEmail, and the mail is awaited only
        ' afterwards.
        Using image As New Bitmap(40, 20)
            Dim mail As New Email(LoggingDb.ConnectionString()) With {.EmailType = Email.EmailTypeEnum.SilenceDetected, .Subject = "Silence", .EmailBody = "Silence image check", .EmbeddedImage = image}
            Assert.True(mail.SendEmail(), mail.LastError)
        End Using
        Dim text = SmtpSink.WaitFor("Silence image check")
        ' The HTML refers to the image by content ID embeddedImage, and the image part is PNG;
        ' lower-casing makes the header check ignore case.
        Assert.Contains("cid:embeddedImage", text)
        Assert.Contains("content-type: image/png", text.ToLowerInvariant())
    End Sub

    <Fact>
    Public Sub ThrottlingDisabledKindsAndMissingSettingsStopTheEmail()
        SmtpSink.Start()
        Dim logId = LoggingDb.NewLog("Throttled", "/tmp/")
        ' These settings turn throttling on, allow one mail per 60 minutes, and switch off the
        ' Test.Enabled setting used by the second mail below.
        LoggingDb.SetAppSetting("Test.Throttle", "1")
        LoggingDb.SetAppSetting("Test.Frequency", "60")
        LoggingDb.SetAppSetting("Test.Enabled", "0")
        ' The last send time for this log is kept in LogInfo under LastSentSettingName.
        Dim throttled As New Email(LoggingDb.ConnectionString()) With {.EmailType = Email.EmailTypeEnum.DiskSpaceWarning, .EmailBody = "Throttled one", .LogId = logId,
            .UseThrottling = True, .ThrottleSettingName = "Test.Throttle", .FrequencySettingName = "Test.Frequency", .LastSentSettingName = "Test.LastSent"}
        ' The first is sent and its time kept in LogInfo; the next within the hour is held back.
        Assert.True(throttled.SendEmail(), throttled.LastError)
        Assert.NotNull(LoggingDb.Exec("SELECT [Value] FROM [LogInfo] WHERE LogID=@Id AND Name='Test.LastSent'", "@Id", logId))
        ' A second send within the hour is held back, so SendEmail returns False.
        Assert.False(throttled.SendEmail())
        ' Moving the stored time 61 minutes back, past the 60-minute frequency, lets the next mail
        ' through.
        LoggingDb.Exec("UPDATE [LogInfo] SET [Value]=@V WHERE LogID=@Id AND Name='Test.LastSent'", "@V", Date.Now.AddMinutes(-61).ToString(), "@Id", logId)
        Assert.True(throttled.SendEmail(), throttled.LastError)

        Dim disabled As New Email(LoggingDb.ConnectionString()) With {.EmailType = Email.EmailTypeEnum.Generic, .EnabledSettingName = "Test.Enabled"}
        ' EnabledSettingName points at a setting holding 0, so the mail is not sent.
        Assert.False(disabled.SendEmail())
        ' With SendToAdminList False and no other recipients, the recipient list is empty and
        ' SendEmail fails.
        Dim nobody As New Email(LoggingDb.ConnectionString()) With {.EmailType = Email.EmailTypeEnum.Generic, .SendToAdminList = False}
        Assert.False(nobody.SendEmail())
        Assert.Equal("No Email alert recipient addresses specified.", nobody.LastError)
    End Sub
End Class

Public Class EventWriteTests
    ''' <summary>
    ''' Reads one Events row by ID as seven values in SELECT order, from Description at index 0 to
    ''' Artist at index 6. It returns Nothing when no row has that ID, and NULL columns come back as
    ''' DBNull.Value.
    ''' </summary>
    Private Shared Function Row(id As Long) As Object()
        Using conn As New SqlClient.SqlConnection(LoggingDb.ConnectionString()), cmd As New SqlClient.SqlCommand("SELECT Description, Type, SubType, StartTime, EndTime, Title, Artist FROM [Events] WHERE ID=@Id", conn)
            conn.Open()
            cmd.Parameters.AddWithValue("@Id", id)
            Using rdr = cmd.ExecuteReader()
                If Not rdr.Read() Then Return Nothing
                Dim values(6) As Object
                rdr.GetValues(values)
                Return values
            End Using
        End Using
    End Function

    <Fact>
    Public Sub AnEventIsWrittenWithItsTitleAndArtistAndItsEndTimeSet()
        Dim start = New Date(2026, 12, 15, 9, 0, 0)
        Dim ev As New [Event](LoggingDb.ConnectionString()) With {.LogId = 7, .Description = "Now Playing: Song", .Title = "Feeling Good", .Artist = "Nina Simone", .Type = [Event].EventTypeEnum.Metadata, .SubType = [Event].EventSubTypeEnum.NowPlaying, .StartTimeUTC = start}
        ' WriteStart inserts the row and sets EventId, and the end time stays NULL until WriteEnd.
        ev.WriteStart()
        Assert.True(ev.EventId > 0)
        Assert.Equal(DBNull.Value, Row(ev.EventId)(4))
        ev.WriteEnd(start.AddMinutes(3))
        ' Type and SubType are stored as their integer values, here 1 and 5.
        Assert.Equal({"Now Playing: Song", CObj(1), CObj(5), CObj(start), CObj(start.AddMinutes(3)), "Feeling Good", "Nina Simone"}, Row(ev.EventId))
    End Sub

    <Fact>
    Public Sub InsertNeedsADescriptionAndKeeps255CharactersAndAllEndTimesCloseOnlyOpenEventsOfTheLog()
        Dim cs = LoggingDb.ConnectionString()
        Dim start = New Date(2026, 12, 15, 8, 0, 0)
        ' A description made only of spaces counts as missing, so Insert returns False.
        Assert.False(New [Event](cs) With {.LogId = 8, .Description = "  ", .StartTimeUTC = start, .EndTimeUTC = start}.Insert())
        Dim longOne As New [Event](cs) With {.LogId = 8, .Description = New String("x"c, 300), .Title = "Song", .Artist = "Band", .StartTimeUTC = start, .EndTimeUTC = start.AddSeconds(5)}
        Assert.True(longOne.Insert())
        ' The 300-character description is cut to 255 characters on insert.
        Assert.Equal(255, CStr(Row(longOne.EventId)(0)).Length)
        ' Skip(5) takes the last two columns, Title and Artist.
        Assert.Equal({"Song", "Band"}, Row(longOne.EventId).Skip(5))

        Dim open8 As New [Event](cs) With {.LogId = 8, .Description = "open", .StartTimeUTC = start}
        Dim open9 As New [Event](cs) With {.LogId = 9, .Description = "other log", .StartTimeUTC = start}
        open8.WriteStart()
        open9.WriteStart()
        ' Only log 8's open events are closed: open8 gets the new end time, longOne keeps its own,
        ' and open9 of log 9 stays open.
        [Event].WriteAllEndTimes(8, start.AddHours(1), cs)
        Assert.Equal(CObj(start.AddHours(1)), Row(open8.EventId)(4))
        Assert.Equal(CObj(start.AddSeconds(5)), Row(longOne.EventId)(4))
        Assert.Equal(DBNull.Value, Row(open9.EventId)(4))
    End Sub

    <Fact>
    Public Sub InsertOfAnOngoingEventWritesItsRowWithNoEndTime()
        Dim start = New Date(2026, 12, 15, 10, 0, 0)
        Dim ev As New [Event](LoggingDb.ConnectionString()) With {.LogId = 7, .Description = "ongoing", .StartTimeUTC = start}
        ' With no EndTimeUTC set, Insert writes NULL for the end, as WriteStart does.
        Assert.True(ev.Insert())
        Assert.Equal({"ongoing", CObj(start), DBNull.Value}, {Row(ev.EventId)(0), Row(ev.EventId)(3), Row(ev.EventId)(4)})
    End Sub
End Class
