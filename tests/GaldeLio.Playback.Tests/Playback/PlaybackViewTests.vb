Imports System.Drawing
Imports System.IO

''' <summary>
''' 006's jobs through UIViewModel, as the main window drives it, on the demo log over the SQL Server stand-in.
''' </summary>
<Collection("Playback")>
Public Class PlaybackViewTests
    Implements IClassFixture(Of PlaybackLog)

    ''' <summary>
    ''' The one PlaybackLog that xUnit builds for this class and hands to every test in it, so all
    ''' the tests share its database, folder and catalogue. Tests that need more rows, like the
    ''' undescribed log, add new logs and leave the demo log's segments, events and EPG rows as the
    ''' other tests expect them.
    ''' </summary>
    Private ReadOnly mLog As PlaybackLog

    Public Sub New(log As PlaybackLog)
        mLog = log
    End Sub

    ''' <summary>
    ''' Runs on the test thread and not through OnUi, as it builds no view.
    ''' </summary>
    <Fact>
    Public Sub AMetadataFilterIsFoundByTheSubtypeItWasSavedWith()
        Dim filters As New MetadataFilterSettings
        ' The name goes in as "studio" and is asked for as "STUDIO", so the lookup after the XML
        ' round trip must match it regardless of case.
        filters.Set("studio", "3", 2, 5, "Twitter", True)
        Assert.True(MetadataFilterSettings.FromXml(filters.ToXml()).Get("STUDIO", "3", 2, 5, "Twitter", False).Value)
    End Sub

    <Fact>
    Public Async Function LoadsTheCataloguesLogsThatTheDatabaseHolds() As Task
        ' OnUi posts the work to the views' thread and completes with the work's own exception, so
        ' an assertion failing inside fails the test.
        Await mLog.OnUi(Async Function()
            ' A fresh view in each test, so no open log, search or selection carries over from
            ' another test.
            Dim view = mLog.NewView()
            ' The catalogue holds two entries: the demo log and an ID one hundred above it, which
            ' has no Log row.
            Assert.Equal(UIViewModel.LoadLastUsedLogsResultEnum.OK, Await view.LoadLogsFromCatalogue(mLog.CatalogueFile))
            ' The entry whose ID the database lacks is filtered out.
            Dim log = Assert.Single(view.AvailableLogs)
            Assert.Equal(mLog.Name, log.LogName)
            Assert.Equal("The demo log", log.Description)
            Assert.Equal(mLog.Folder, log.ClientOverridePath)
            ' A catalogue path that does not exist comes back as a result value, not an exception.
            Assert.Equal(UIViewModel.LoadLastUsedLogsResultEnum.CatalogueFileNotFound, Await view.LoadLogsFromCatalogue(Path.Combine(mLog.Folder, "none.cat")))
        End Function)
    End Function

    <Fact>
    Public Async Function LoadsTheDatabasesLogsButNotTheDeletedOne() As Task
        Await mLog.OnUi(Async Function()
            Dim view = mLog.NewView()
            Assert.True(Await view.LoadLogsFromDatabase(mLog.ConnectionString))
            Dim names = view.AvailableLogs.Select(Function(l) l.LogName).ToList
            Assert.Contains(mLog.Name, names)
            ' The second log was added with RequestedState lpsDeleted, and the view leaves it out.
            Assert.DoesNotContain("Deleted " & mLog.Name, names)
            ' First and not Single, since other tests add logs to the same database.
            Assert.Equal("The demo log", view.AvailableLogs.First(Function(l) l.LogName = mLog.Name).Description)
        End Function)
    End Function

    <Fact>
    Public Async Function OpensTheLogOnItsLocalFolderAtItsLastDay() As Task
        Await mLog.OnUi(Async Function()
            Dim view = mLog.NewView()
            Await mLog.OpenAsync(view)
            Assert.True(view.IsLogOpen)
            ' The root is the catalogue's ClientOverridePath with a directory separator added at
            ' its end.
            Assert.Equal(mLog.Folder & Path.DirectorySeparatorChar, view.LogRootDirectory)
            Assert.True(view.CanAccessCurrentLogDirectory())
            ' The segments are stored as UTC through At, but the view reports local times: At(9,
            ' 0) in the database comes back as the local 09:00 of Day.
            Assert.Equal(mLog.Day.AddHours(9), view.FirstAvailableTime)
            ' The last segment, seg11.opus, ends at 12:00, so the available time runs to there.
            Assert.Equal(mLog.Day.AddHours(12), view.LastAvailableTime)
            Assert.Equal(mLog.Day, view.CurrentDay)
            ' The log's EPG.Enabled setting holds "True".
            Assert.True(view.EpgEnabled)
        End Function)
    End Function

    <Fact>
    Public Async Function WithoutALocalFolderTheLogIsOnItsShareWhichCannotBeReached() As Task
        Await mLog.OnUi(Async Function()
            Dim view = mLog.NewView()
            Assert.True(Await view.LoadLogsFromDatabase(mLog.ConnectionString))
            ' Loaded from the database and not the catalogue, this log has no ClientOverridePath,
            ' so its root comes from the Log row's SharePath.
            Assert.True(Await view.LoadLog(view.AvailableLogs.First(Function(l) l.LogName = mLog.Name)))
            ' A root starting with two backslashes is a network share, which this test machine
            ' cannot reach.
            Assert.StartsWith("\\", view.LogRootDirectory)
            Assert.False(view.CanAccessCurrentLogDirectory())
        End Function)
    End Function

    <Fact>
    Public Async Function LoadsTheDaysSegmentsAndTheGapBetweenThemIsEmpty() As Task
        Await mLog.OnUi(Async Function()
            Dim view = mLog.NewView()
            Await mLog.OpenAsync(view)
            ' OpenAsync has already loaded the day once; a second load of the same day must still
            ' succeed.
            Assert.True(Await view.LoadDay())
            ' The segments come back newest first: 11:00 before 09:00. ToUniversalTime brings each
            ' start to UTC before it is compared with At.
            Assert.Equal({mLog.At(11, 0), mLog.At(9, 0)}, view.Segments.Select(Function(s) s.StartTimeUTC.ToUniversalTime))
            ' The stored name seg11.opus is joined to the log's local folder.
            Assert.Equal(Path.Combine(mLog.Folder, "seg11.opus"), view.Segments(0).Filename)
            view.ViewportStart = TimeSpan.FromHours(8)
            view.ViewportEnd = TimeSpan.FromHours(13)
            Dim gaps = view.GetEmptyRegions().Select(Function(r) (r.Start, r.End)).ToList
            ' With the viewport from 08:00 to 13:00 and audio from 09:00 to 10:00 and 11:00 to
            ' 12:00, the empty regions are the hour before, the hour between and the hour after.
            Assert.Equal({(TimeSpan.FromHours(8), TimeSpan.FromHours(9)), (TimeSpan.FromHours(10), TimeSpan.FromHours(11)), (TimeSpan.FromHours(12), TimeSpan.FromHours(13))}, gaps)
        End Function)
    End Function

    <Fact>
    Public Async Function ReadsTheEventsAndProgrammesOfTheTwoDays() As Task
        Await mLog.OnUi(Async Function()
            Dim view = mLog.NewView()
            Await mLog.OpenAsync(view)
            Await view.GetEvents()
            ' The rows come in start order: 09:05, 11:30, then the silence at 11:40.
            Assert.Equal({"First Song", "Second Song", "Silence"}, view.Events.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Title"))))
            Await view.GetEpg()
            ' Exactly one EPG row, the 09:00 to 10:00 programme.
            Assert.Equal("Breakfast Show", Assert.Single(view.EpgProgrammes.Rows.Cast(Of DataRow))("ProgrammeTitle"))
        End Function)
    End Function

    ''' <summary>
    ''' A search over the whole of the log's local day, from its midnight to the next; each search
    ''' below starts from it and sets one more criterion.
    ''' </summary>
    Private Function DaySearch() As UIViewModel.SearchParams
        Return New UIViewModel.SearchParams With {.StartDate = mLog.Day, .EndDate = mLog.Day.AddDays(1)}
    End Function

    <Fact>
    Public Async Function SearchesByTextTypeAndTime() As Task
        Await mLog.OnUi(Async Function()
            Dim view = mLog.NewView()
            Await mLog.OpenAsync(view)
            Dim byArtist = DaySearch()
            ' "evening" in lower case matches the artist "Evening Band", so the text search
            ' ignores case.
            byArtist.Text = "evening"
            Dim found = Assert.Single(Await view.Search(byArtist))
            ' DisplayText joins the title and artist with " by ".
            Assert.Equal("Second Song by Evening Band", found.DisplayText)
            Dim row = found.GetListViewItem()
            ' The list row has six columns, and its Tag holds the event itself, so a selected row
            ' leads back to its event.
            Assert.Equal(6, row.SubItems.Count)
            Assert.Same(found, row.Tag)

            Dim byType = DaySearch()
            ' Only the silence row has the Silence type.
            byType.EventType = [Event].EventTypeEnum.Silence
            Assert.Equal("Silence", Assert.Single(Await view.Search(byType)).Title)

            Dim byTime = DaySearch()
            byTime.UseStartTime = True
            ' Both times are taken from UTC values: 11:00 to 11:35 holds Second Song (11:30 to
            ' 11:34) but not the silence at 11:40 or First Song at 09:05.
            byTime.StartTime = mLog.At(11, 0).TimeOfDay
            byTime.UseEndTime = True
            byTime.EndTime = mLog.At(11, 35).TimeOfDay
            Assert.Equal({"Second Song"}, (Await view.Search(byTime)).Select(Function(e) e.Title))
            ' A search that found something can be cleared.
            Assert.True(view.CanClearSearch)

            Dim nothingThatDay = DaySearch()
            nothingThatDay.StartDate = mLog.Day.AddDays(-3)
            nothingThatDay.EndDate = mLog.Day.AddDays(-2)
            ' Three to two days before the log's day there are no rows at all.
            Assert.Empty(Await view.Search(nothingThatDay))
            ' A search that found nothing leaves nothing to clear.
            Assert.False(view.CanClearSearch)
        End Function)
    End Function

    <Fact>
    Public Async Function FindsTheRecurrentRangesOfTheChosenDays() As Task
        Await mLog.OnUi(Async Function()
            Dim view = mLog.NewView()
            Await mLog.OpenAsync(view)
            Dim start = mLog.At(9, 30)
            Dim today = New List(Of DayOfWeek) From {start.DayOfWeek}
            ' A 10-minute window from 09:30 on today's weekday falls inside the 09:00 to 10:00
            ' segment, and the range comes back as that whole segment.
            Dim ranges = view.GetRecurrentRanges(DateSearchTypeEnum.Custom, mLog.At(0, 0), mLog.At(23, 59), start.TimeOfDay, TimeSpan.FromMinutes(10), today, Nothing)
            Dim range = Assert.Single(ranges)
            Assert.Equal(mLog.At(9, 0), range.StartUTC)
            Assert.Equal(mLog.At(10, 0), range.EndUTC)
            ' The next day's weekday alone matches no day of the log, so no range is found.
            Dim otherDay = New List(Of DayOfWeek) From {start.AddDays(1).DayOfWeek}
            Assert.Empty(view.GetRecurrentRanges(DateSearchTypeEnum.Custom, mLog.At(0, 0), mLog.At(23, 59), start.TimeOfDay, TimeSpan.FromMinutes(10), otherDay, Nothing))
        End Function)
    End Function

    ''' <summary>The Recurrent dialog with no sources chosen, for a time window that ends at or runs past midnight.</summary>
    <Fact>
    Public Async Function FindsTheRecurrentRangesOfAWindowToOrPastMidnight() As Task
        Await mLog.OnUi(Async Function()
            Dim view = mLog.NewView()
            Await mLog.OpenAsync(view)
            Dim start = mLog.At(11, 30)
            Dim today = New List(Of DayOfWeek) From {start.DayOfWeek}
            ' From 11:30 to midnight: the hour from 11:00.
            Dim toMidnight = Assert.Single(view.GetRecurrentRanges(DateSearchTypeEnum.Custom, mLog.At(0, 0), mLog.At(23, 59), start.TimeOfDay, TimeSpan.FromDays(1) - start.TimeOfDay, today, Nothing))
            Assert.Equal(mLog.At(11, 0), toMidnight.StartUTC)
            Assert.Equal(mLog.At(12, 0), toMidnight.EndUTC)
            ' From 11:30 for 22 hours, to 09:30 the next morning: both of the day's hours.
            Dim pastMidnight = Assert.Single(view.GetRecurrentRanges(DateSearchTypeEnum.Custom, mLog.At(0, 0), mLog.At(23, 59), start.TimeOfDay, TimeSpan.FromHours(22), today, Nothing))
            ' One range from 09:00 to 12:00, so the two hours come back as a single span and not
            ' as two ranges.
            Assert.Equal(mLog.At(9, 0), pastMidnight.StartUTC)
            Assert.Equal(mLog.At(12, 0), pastMidnight.EndUTC)
        End Function)
    End Function

    <Fact>
    Public Async Function ALogWithNoDescriptionIsListedFromTheDatabase() As Task
        Dim name = "Undescribed " & Guid.NewGuid.ToString("N").Substring(0, 6)
        Using conn As New SqlClient.SqlConnection(mLog.ConnectionString)
            conn.Open()
            ' RequestedState 1 and no LogSettings row, so this log has no General.Description
            ' setting.
            PlaybackLog.Exec(conn, "INSERT INTO [Log] (Name, GUID, StreamType, SharePath, RequestedState) VALUES (@Name, @Guid, 1, 'Logs\Other', 1)",
                             "@Name", name, "@Guid", Guid.NewGuid.ToString)
        End Using
        Await mLog.OnUi(Async Function()
            Dim view = mLog.NewView()
            Assert.True(Await view.LoadLogsFromDatabase(mLog.ConnectionString))
            ' Description is an empty string and not Nothing when the setting is absent.
            Assert.Equal("", Assert.Single(view.AvailableLogs, Function(l) l.LogName = name).Description)
        End Function)
    End Function

    ''' <summary>The selection's start set well after its end (Ctrl+- after Ctrl+=): the selection stays within the longest length.</summary>
    <Fact>
    Public Sub AStartSetFarAfterTheEndKeepsTheSelectionWithinTheLongestLength()
        Dim selection As New PlaybackSelection
        ' A one-hour selection from 04:00 to 05:00; moving its start to 20:00 puts the start well
        ' past the end.
        selection.SetSelection(TimeSpan.FromHours(4), TimeSpan.FromHours(5))
        selection.StartTimeSpan = TimeSpan.FromHours(20)
        ' However the selection settles after that, its length is capped at MaxLength.
        Assert.Equal(PlaybackSelection.MaxLength, selection.Length)
    End Sub

    <Fact>
    Public Async Function TheRecentLogsAreSavedAndReadBackByTheNextView() As Task
        Await mLog.OnUi(Async Function()
            Dim view = mLog.NewView()
            Await mLog.OpenAsync(view)
            ' The open log is written to the recent-logs list that the next view reads in Init.
            view.SaveMruList()
            Dim nextView = mLog.NewView()
            nextView.Init()
            ' Entry 0 is the log saved last.
            Dim recent = CType(nextView.MostRecentLogs(0), MruLog)
            Assert.Equal(mLog.LogId, recent.ID)
            Assert.Equal(mLog.Name, recent.Name)
            ' The local folder is saved with the entry, so a log opened from the list again finds
            ' its audio in the same place.
            Assert.Equal(mLog.Folder, recent.ClientOverridePath)
        End Function)
    End Function

    ''' <summary>Play / Pause (the ribbon's button, as the Space key) with no licence row: playback is refused and says so.</summary>
    <Fact>
    Public Async Function WithNoLicenceRowThereIsNoLicenceAndPlayIsRefused() As Task
        Await mLog.OnUi(Async Function()
            Dim view = mLog.NewView()
            Await mLog.OpenAsync(view)
            ' The fixture writes no licence row, so the view finds no licence.
            Assert.Equal(UIViewModel.PsLicenseEnum.NoLicense, view.GetLicenseState())
            view.Init()
            ' 09:30 local lies inside the first segment, so the refusal comes from the licence and
            ' not from missing audio.
            view.CursorPosition = mLog.Day.AddHours(9.5)
            Dim messages As New List(Of String)
            ' The refusal is shown in a message box, and Execute does not return while it is open.
            ' The box runs its own loop on this thread, which still dispatches this timer's ticks,
            ' so each tick closes any open box and keeps its text.
            Using timer As New Windows.Forms.Timer With {.Interval = 50}
                AddHandler timer.Tick, Sub() messages.AddRange(ExportLog.CloseMessageBoxes())
                timer.Start()
                view.PlayPauseCommand.Execute()
            End Using
            ' Exactly one message was shown.
            Assert.Contains("no valid License", Assert.Single(messages))
            Assert.Equal(UIViewModel.PlayStateEnum.Stopped, view.PlayState)
        End Function)
    End Function

    <Fact>
    Public Async Function TheTimelineAndHourBarDrawTheView() As Task
        Await mLog.OnUi(Async Function()
            Dim view = mLog.NewView()
            Await mLog.OpenAsync(view)
            ' The timeline redraws when a load of the day ends, on the thread that ends it: a load run here to its end
            ' means that the one the log started is over, and none draws beside this test.
            While Not Await view.LoadDay()
                ' A load that returned False was not run to its end, so it is tried again every 50
                ' ms.
                Await Task.Delay(50)
            End While
            view.ViewportStart = TimeSpan.FromHours(8)
            view.ViewportEnd = TimeSpan.FromHours(13)
            Using timeline As New TimeView With {.Size = New Size(500, 200), .View = view}, bmp As New Bitmap(500, 200)
                ' The timeline is 500 pixels for 5 hours, 100 pixels an hour: column 150 is 08:00
                ' + 1.5 h and column 250 is 08:00 + 2.5 h.
                timeline.Redraw()
                timeline.DrawToBitmap(bmp, New Rectangle(0, 0, 500, 200))
                ' 08:00 to 13:00 over 500 pixels: 09:30 has audio, 10:30 is the empty region.
                Assert.NotEqual(Column(bmp, 150), Column(bmp, 250))
                ' The view's later loads (events and EPG, on the pool) must not reach the control once it is gone.
                timeline.View = Nothing
            End Using
            ' The hour bar shades the viewport: it is moved off the segments.
            view.ViewportStart = TimeSpan.FromHours(20)
            ' From 20:00 to 22:00 the shading lies clear of the columns from 09:00 to 12:00 that
            ' are checked below.
            view.ViewportEnd = TimeSpan.FromHours(22)
            ' 480 pixels for 48 hours is 10 pixels an hour: columns 95, 105 and 115 are 9.5, 10.5
            ' and 11.5 hours from the bar's left edge.
            Using hourBar As New UViewTrackBar With {.Size = New Size(480, 90), .View = view}, bmp As New Bitmap(480, 90)
                hourBar.DrawToBitmap(bmp, New Rectangle(0, 0, 480, 90))
                ' 48 hours over 480 pixels: the segments are blue at 09:30 and 11:30, not at 10:30.
                Assert.True(HasBlue(bmp, 95))
                Assert.False(HasBlue(bmp, 105))
                Assert.True(HasBlue(bmp, 115))
            End Using
            ' The controls leave Graphics to the finalizer; libgdiplus wants them released while nothing else draws.
            GC.Collect()
            ' Waiting for the finalizers runs them now, on this test's turn, rather than later
            ' while another control draws.
            GC.WaitForPendingFinalizers()
        End Function)
    End Function

    ''' <summary>
    ''' Whether a command's button would be enabled, checked as the ribbon does, with no parameter.
    ''' </summary>
    Private Shared Function Can(command As Windows.Input.ICommand) As Boolean
        Return command.CanExecute(Nothing)
    End Function

    ''' <summary>The ribbon's Maximum and Minimum Zoom run the view's commands; its Zoom In and Out reach the view through the main window.</summary>
    <Fact>
    Public Async Function ZoomGoesByStepsFromTwelveMinutesToSixHours() As Task
        Await mLog.OnUi(Function()
                            Dim view = mLog.NewView()
                            ' Read again at each call, so each assertion sees the viewport after
                            ' the latest zoom.
                            Dim width = Function() view.ViewportEnd - view.ViewportStart
                            view.ZoomMaximumCommand.Execute()
                            Assert.Equal(TimeSpan.FromMinutes(12), width())
                            Assert.False(Can(view.ZoomMaximumCommand))
                            ' Zooming out from the 12-minute maximum goes to 1 hour, so the steps
                            ' are not even.
                            view.ZoomOut()
                            Assert.Equal(TimeSpan.FromHours(1), width())
                            view.ZoomMinimumCommand.Execute()
                            Assert.Equal(TimeSpan.FromHours(6), width())
                            Assert.False(Can(view.ZoomMinimumCommand))
                            view.ZoomIn()
                            ' Zooming in from the 6-hour minimum goes one step, to 5 hours.
                            Assert.Equal(TimeSpan.FromHours(5), width())
                            Return Task.CompletedTask
                        End Function)
    End Function

    <Fact>
    Public Async Function SnapAndThePanelsToggleAndSnapIsSaved() As Task
        Await mLog.OnUi(Function()
                            Dim view = mLog.NewView()
                            ' The view starts from the saved setting, so after one toggle both
                            ' must equal its opposite.
                            view.SnapEnabled = GaldeLio.My.MySettings.Default.SnapToTimeline
                            Dim snap = Not view.SnapEnabled
                            view.SnapCommand.Execute()
                            Assert.Equal(snap, view.SnapEnabled)
                            ' SnapCommand writes the new value to the saved setting as well as to
                            ' the view.
                            Assert.Equal(snap, GaldeLio.My.MySettings.Default.SnapToTimeline)
                            view.ShowMetadataCommand.Execute()
                            view.ShowCompilationCommand.Execute()
                            view.ShowCompilationCommand.Execute()
                            Assert.True(view.ShowMetadataPanel)
                            ' Each Show command toggles its panel: metadata, toggled once, ends
                            ' shown; compilation, toggled twice, ends hidden.
                            Assert.False(view.ShowCompilationPanel)
                            Return Task.CompletedTask
                        End Function)
    End Function

    <Fact>
    Public Async Function ASelectionOfASecondOrMoreIsExportedAndAnyIsCleared() As Task
        Await mLog.OnUi(Async Function()
                            Dim view = mLog.NewView()
                            Await mLog.OpenAsync(view)
                            Dim exported = 0
                            ' Export runs no export of its own here; it raises OnExportSelection,
                            ' and this counts how often.
                            AddHandler view.OnExportSelection, Sub() exported += 1
                            view.Selection.SetSelection(TimeSpan.FromHours(9), TimeSpan.FromHours(9) + TimeSpan.FromMilliseconds(500))
                            ' A 500 ms selection is under a second, so it cannot be exported, but
                            ' it can still be cleared.
                            Assert.False(Can(view.ExportSelectionCommand))
                            Assert.True(Can(view.ClearSelectionCommand))
                            ' Moving the end to 09:30 makes the selection half an hour long,
                            ' enough to export.
                            view.Selection.EndTimeSpan = TimeSpan.FromHours(9.5)
                            Assert.True(Can(view.ExportSelectionCommand))
                            view.ExportSelectionCommand.Execute()
                            Assert.Equal(1, exported)
                            view.ClearSelectionCommand.Execute()
                            Assert.False(view.Selection.HasSelection)
                            Assert.False(Can(view.ClearSelectionCommand))
                        End Function)
    End Function

    <Fact>
    Public Async Function RefreshRedrawsTheLogAndHomeShowsTodayAMinuteAgo() As Task
        Await mLog.OnUi(Async Function()
                            Dim view = mLog.NewView()
                            ' With no log open there is nothing to refresh.
                            Assert.False(Can(view.RefreshCommand))
                            Await mLog.OpenAsync(view)
                            Dim redrawn = 0
                            AddHandler view.ViewportChanged, Sub() redrawn += 1
                            view.RefreshCommand.Execute()
                            ' Refresh raises ViewportChanged exactly once.
                            Assert.Equal(1, redrawn)
                            view.CurrentDay = mLog.Day.AddDays(-1)
                            view.HomeCommand.Execute()
                            Assert.Equal(Date.Today, view.CurrentDay)
                            ' Home moves the cursor to about a minute before Now; the range allows
                            ' a few seconds for the time the test itself takes.
                            Assert.InRange(Now - view.CursorPosition, TimeSpan.FromSeconds(59), TimeSpan.FromSeconds(65))
                        End Function)
    End Function

    Private Shared Function Column(bmp As Bitmap, x As Integer) As String
        ' The column's ARGB values joined into one string, so two columns compare as a whole.
        Return String.Join(",", Enumerable.Range(0, bmp.Height).Select(Function(y) bmp.GetPixel(x, y).ToArgb))
    End Function

    Private Shared Function HasBlue(bmp As Bitmap, x As Integer) As Boolean
        ' Any pixel in the column that is exactly CornflowerBlue, the colour the hour bar gives
        ' the segments.
        Return Enumerable.Range(0, bmp.Height).Any(Function(y) bmp.GetPixel(x, y).ToArgb = Color.CornflowerBlue.ToArgb)
    End Function

    ''' <summary>The Listen Again button: a scratch configuration of the open log and the selection, for 001 started with it.</summary>
    <Fact>
    Public Async Function ListenAgainReadsPlaybacksScratchFile() As Task
        ' The .la5 files already in the temp folder, so the new one is found as the difference.
        Dim before = Directory.GetFiles(Path.GetTempPath, "*.la5")
        Await mLog.OnUi(Async Function()
            Dim view = mLog.NewView()
            Await mLog.OpenAsync(view)
            view.Selection.SetSelection(TimeSpan.FromHours(9), TimeSpan.FromHours(10))
            ' The command writes a scratch file for the 09:00 to 10:00 selection and starts the
            ' other program with it.
            view.ListenAgainCommand.Execute()
        End Function)
        ' Exactly one new scratch file.
        Dim scratch = Assert.Single(Directory.GetFiles(Path.GetTempPath, "*.la5").Except(before))
        ' 001 deletes Playback's scratch file once it has read it without error.
        Dim waited = Stopwatch.StartNew
        ' Polled every 200 ms, for up to a minute.
        While File.Exists(scratch) AndAlso waited.ElapsedMilliseconds < 60000
            Await Task.Delay(200)
        End While
        ' pkill -f ends any process whose command line names the scratch file, so the started
        ' program does not outlive the test; WaitForExit waits for pkill itself.
        Process.Start("pkill", "-f " & scratch).WaitForExit()
        ' The file is gone only if the started program read it and deleted it.
        Assert.False(File.Exists(scratch))
    End Function
End Class

''' <summary>The views' message loop is a Windows Forms one: these tests run alone, not beside other Windows Forms tests.</summary>
<CollectionDefinition("Playback", DisableParallelization:=True)>
Public Class PlaybackCollection
End Class

