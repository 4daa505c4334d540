' Loads one log's data for the day being viewed and searches its events. GetEpg and LoadDay each
' query a window from CurrentDay to two days later for the current log. LoadDay stores the
' segments, refreshes the day-navigation commands and can go on to await GetEvents and GetEpg.
' Search builds its SQL from a SearchParams, reads rows on a worker thread and posts result flags
' back through SynchronisationContext. LoadDay and Search both read mCurrentLog, so a log must be
' selected before they are called.
#Region " Imports "

Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Prism.Commands

#End Region

Partial Public Class UIViewModel
    Inherits ViewModel.ViewModelBase

    Public Delegate Sub LevelChangedEventHandler(sender As Object, e As IPlaybackEngine.LevelsChangedEventArgs)

#Region " filter enum "

    Public Enum LoadDayFilterEnum

        Normal

        ItemInserted

        ItemDeleted

    End Enum

#End Region

    ''' <summary>
    ''' Fills EpgProgrammes with the current log's programmes that overlap the window from
    ''' CurrentDay to two days later. A programme with a null EndTime counts as still running, so it
    ''' is kept if it started before the window ends.
    ''' </summary>
    Public Async Function GetEpg() As Task

        Dim epgTable As New DataTable

        Try

            If EpgEnabled Then

                Using conn As New SqlClient.SqlConnection(ConnectionString)
                    Await conn.OpenAsync
                    Dim selectCommand = "SELECT * FROM [Epg] " +
                        vbNewLine + "WHERE [LogId] = @LogId " +
                        vbNewLine + "And [StartTime] <= CONVERT(datetime2, @RangeEnd) " + vbNewLine +
                        "And ([EndTime] >= CONVERT(datetime2, @RangeStart) " + vbNewLine +
                        "OR [EndTime] IS NULL) " & vbNewLine +
                        "ORDER BY [StartTime]"

                    Using selectRowsCommand = New SqlCommand(selectCommand, conn)

                        selectRowsCommand.Parameters.AddWithValue("@LogId", mCurrentLog.DatabaseID)
                        selectRowsCommand.Parameters.AddWithValue("@RangeEnd", ToFixedFormat(CurrentDay.AddDays(2).ToUniversalTime, DateFormatEnum.dfYYYYMMDDHHMMSS))
                        selectRowsCommand.Parameters.AddWithValue("@RangeStart", ToFixedFormat(CurrentDay.ToUniversalTime, DateFormatEnum.dfYYYYMMDDHHMMSS))

                        epgTable.Load(Await selectRowsCommand.ExecuteReaderAsync)

                        ' DataTable.Load can mark columns read-only from the reader's schema;
                        ' clearing the flag lets the rows be edited later.
                        For Each column As DataColumn In epgTable.Columns
                            column.ReadOnly = False
                        Next

                    End Using ' SqlCommand

                End Using 'Sql Connection

            End If

        Catch ex As Exception

            EpgProgrammes = epgTable
            Throw

        End Try

        ' A disabled EPG leaves an empty table; a failure also leaves one, then the error is rethrown.
        EpgProgrammes = epgTable

    End Function

#Region " Load Day "

    ''' <summary>
    ''' Returns True only when the segment query and the steps after it all succeed. A call made
    ''' while a load is running, or with no log selected, returns False and raises no events.
    ''' </summary>
    Friend Async Function LoadDay(Optional ByVal RaiseStartEvent As Boolean = True, Optional ByVal RaiseEndEvent As Boolean = True, Optional ByVal ClearSelection As Boolean = True, Optional ByVal GetAllEvents As Boolean = False) As Task(Of Boolean)

        ' Re-entrancy guard; Nothing converts to False for a Boolean result.
        If mbLoadingDay Then Return Nothing

        If CurrentLog Is Nothing Then Return Nothing

        ' Set before the start event and cleared only after the end event, so a load started from
        ' a StatusChange handler is refused.
        mbLoadingDay = True

        If RaiseStartEvent Then
            RaiseEvent StatusChange(Me, New EngineEventArgs(PlaybackEngineStatusEnum.LoadDayStarted))
        End If

        Dim bResult = False

        Using New DebugMethod(Me)

            Dim _Segments As New List(Of PlaybackSegment)

            Try

                Using conn As New SqlClient.SqlConnection(ConnectionString)

                    Await conn.OpenAsync

                    Dim selectCommand As String
                    ' Keeps segments that overlap [DayStart, DayEnd), newest first. The start test
                    ' is inclusive, so a segment ending exactly at DayStart is kept. The end test
                    ' is strict, so one starting exactly at DayEnd is dropped.
                    selectCommand = "SELECT [ID],[Filename],[StartTime],[EndTime] FROM [Segment]" +
                        " WHERE [EndTime] >= CONVERT(datetime2,@DayStart)" +
                        " AND [StartTime] < CONVERT(datetime2,@DayEnd)" +
                    " AND [LogId]=@LogId" &
                    " ORDER BY [StartTime] DESC"

                    Using command As New SqlClient.SqlCommand(selectCommand, conn)

                        ' Times are sent as UTC text with milliseconds and converted by
                        ' CONVERT(datetime2) on the server, matching the UTC times the tables
                        ' hold.
                        command.Parameters.AddWithValue("@DayStart", CurrentDay.ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss.fff"))
                        command.Parameters.AddWithValue("@DayEnd", CurrentDay.ToUniversalTime.AddDays(2).ToString("yyyy-MM-dd HH:mm:ss.fff"))
                        command.Parameters.AddWithValue("@LogId", mCurrentLog.DatabaseID)

                        Using resultsTable As New DataTable

                            resultsTable.Load(Await command.ExecuteReaderAsync)

                            For Each column As DataColumn In resultsTable.Columns
                                column.ReadOnly = False
                            Next

                            ' Row order is kept, so the list stays newest first.
                            _Segments.AddRange(From row As DataRow In resultsTable.Rows Select GetDataRowToSegment(row))

                        End Using ' results table

                    End Using ' sql command

                    ' Uses the still-open connection, so it must run before the Using block closes
                    ' it.
                    GetFirstAndLastAvailableTimes(conn)

                End Using ' sql connection

                ' The field is replaced only after the query has fully succeeded; a failure leaves
                ' the previous day's segments in place.
                Me._Segments = _Segments

                ' Clearing always moves the view to the new day. Otherwise an existing selection
                ' keeps its day and only an empty selection follows CurrentDay.
                If ClearSelection Then
                    Me._Selection.ViewCurrentDay = CurrentDay
                Else
                    If Not Me._Selection.HasSelection Then Me._Selection.ViewCurrentDay = CurrentDay
                End If

                ' the day has been changed in the current log so refresh commands
                GoToNextDayCommand.RaiseCanExecuteChanged()
                GoToPreviousDayCommand.RaiseCanExecuteChanged()

                ' Events load before the EPG. A rethrown EPG error lands in the Catch below and
                ' fails the load, even though _Segments has already been replaced.
                If GetAllEvents Then
                    Await GetEvents()
                    Await GetEpg()
                End If

                ' Reached only on the success path, so it names the last day that loaded without
                ' error.
                _MLastDayLoaded = CurrentDay

                ' ensure that the cursor is set to a valid time
                If FixCursorTime Then
                    ' Rebuilds the cursor from its time of day alone. Date and fractions of a
                    ' second are dropped, e.g. 14:05:30.750 becomes 14:05:30.
                    SetCursorPosition(New TimeSpan(mCursorPos.Hour, mCursorPos.Minute, mCursorPos.Second))
                End If

                If Not IsDayLoaded Then
                    ' Post queues DayLoaded to run later on the captured context instead of inside
                    ' this call.
                    SynchronisationContext.Post(AddressOf DayLoaded, Nothing)
                End If

                bResult = True

            Catch ex As Exception

                ' Marking the day unloaded means the next successful load posts DayLoaded again.
                IsDayLoaded = False

                bResult = False

                AppendException(ex)

            End Try

        End Using 'debug method

        ' raise load day complete event
        If RaiseEndEvent Then
            ' Raised after both success and failure, so listeners can always pair it with the
            ' start event.
            RaiseEvent StatusChange(Me, New EngineEventArgs(PlaybackEngineStatusEnum.LoadDayCompleted))
        End If

        mbLoadingDay = False

        Return bResult

    End Function

#End Region

#Region " Search "

    ''' <summary>
    ''' Called at each search. The program has no idle timer, so there is nothing to restart.
    ''' </summary>
    Private Sub RestartApplicationIdleTimer(state As Object)
    End Sub

    ''' <summary>
    ''' Runs a synchronous query on a thread-pool thread and returns the matching events in
    ''' start-time order. Filters that are unset add neither a clause nor a parameter. Errors are
    ''' reported rather than thrown, so the caller always gets a list.
    ''' </summary>
    Public Async Function Search(params As SearchParams) As Task(Of List(Of PlaybackEvent))

        Dim eventList = Await Task.Run(
            Function()

                ' Send blocks this worker until the callback has run on the context.
                SynchronisationContext.Send(AddressOf RestartApplicationIdleTimer, Nothing)

                ' The list is created on first access of Value, which the final Return always
                ' makes, so an empty result is an empty list and not Nothing.
                Dim oResult As New Lazy(Of List(Of PlaybackEvent))

                ' the first part of the query string
                Dim qsPart1 As String = ""
                ' the second part of the query string
                Dim qsPart2 As String = ""

                'the third part of the query string
                Dim qsPart3 As String = ""

                Dim qs4 = ""

                ' The EPG join is used only when EPG is enabled and a programme name was given.
                Dim bSearchEpg = EpgEnabled AndAlso (Not String.IsNullOrWhiteSpace(params.EpgProgrammeName))

                ' create the query string
                If bSearchEpg Then

                    ' The inner join keeps only events that strictly overlap a programme whose
                    ' title matches. An event overlapping several matching programmes yields one
                    ' row per programme, which the GROUP BY below collapses.
                    qsPart1 = "SELECT Events.ID,Events.LogID, Events.Description, Events.Title, Events.Artist,Events.Type, Events.SubType, " +
                        "EventType.Description As TypeDesc, " +
                        "EventSubType.Description As SubTypeDesc, " +
                        "Events.Source, Events.StartTime, Events.EndTime FROM Events " +
                        "INNER JOIN EPG " +
                          "ON Events.StartTime < EPG.EndTime " +
                        "AND Events.EndTime > EPG.StartTime " +
                        "AND Epg.ProgrammeTitle LIKE @EpgProgrammeName " +
                         "Left OUTER JOIN EventSubType" +
                            " ON Events.SubType = EventSubType.SubTypeID" +
                         " LEFT OUTER JOIN EventType" +
                            " ON Events.Type = EventType.TypeID "

                Else

                    qsPart1 = "Select Events.ID, Events.Description, Events.Title, Events.Artist,Events.Type, Events.SubType, " +
                        "EventType.Description As TypeDesc, " +
                        "EventSubType.Description As SubTypeDesc, " +
                        "Events.Source, Events.StartTime, Events.EndTime FROM Events" +
                " LEFT OUTER JOIN EventSubType On Events.SubType = EventSubType.SubTypeID " +
                    "LEFT OUTER JOIN EventType On Events.Type = EventType.TypeID "

                End If

                qsPart2 = " WHERE Events.LogId=@LogId "

                'convert the parameters to UTC
                params.StartDate = params.StartDate.ToUniversalTime
                ' ToUniversalTime leaves a value whose Kind is already Utc unchanged. The
                ' converted values are written back into params.
                params.EndDate = params.EndDate.ToUniversalTime

                'add event type
                If params.EventType > 0 Then
                    ' A type of zero or less means any type; the same test adds the parameter
                    ' below.
                    qsPart2 &= " AND [Events].[Type] = @EventType "
                End If

                'add sub type
                If params.EventSubType > 0 Then
                    qsPart2 &= " AND [Events].[SubType] = @EventSubType "
                End If

                'add search text
                If Not String.IsNullOrWhiteSpace(params.Text) Then
                    ' One parameter serves all three columns. It is wrapped in % further down, so
                    ' the text can match anywhere in any of them.
                    qsPart2 &= " AND ([Events].[Description] LIKE @SearchText OR [Events].[Title] LIKE @SearchText OR [Events].[Artist] LIKE @SearchText) "
                End If

                'add date range
                qsPart2 &= " AND (Events.StartTime <= CONVERT(datetime2,@EndDate) AND Events.EndTime >= CONVERT(datetime2, @StartDate)) "

                ' Groups by every selected column, so each event appears once however many
                ' programmes it matched.
                If bSearchEpg Then

                    qsPart3 = " GROUP BY Events.ID, Events.LogID, Events.Description, Events.Title,Events.Artist,Events.Type, Events.SubType, " +
                        "Events.Source, EventType.Description, EventSubType.Description, Events.StartTime, Events.EndTime "

                End If

                qs4 = " ORDER BY Events.StartTime"

                Try

                    Using conn As New SqlClient.SqlConnection(ConnectionString)

                        conn.Open()

                        Using commandSelect As New SqlClient.SqlCommand

                            commandSelect.Connection = conn

                            ' add the search start time
                            If params.UseStartTime Then
                                ' Compares only the clock part of the stored times, with strict
                                ' bounds. These clauses are appended before CommandText is
                                ' assembled below.
                                qsPart2 &= " AND CAST(Events.EndTime As TIME) > CAST(@StartTime As TIME) "
                                ' The TimeSpan format "hh\:mm\:ss" keeps only hours, minutes and
                                ' seconds, e.g. 1.02:03:04 gives 02:03:04.
                                commandSelect.Parameters.AddWithValue("@StartTime", params.StartTime.ToString("hh\:mm\:ss"))
                            End If

                            ' add the search end time
                            If params.UseEndTime Then
                                qsPart2 &= " AND CAST(Events.StartTime AS TIME) < CAST(@EndTime AS TIME) "
                                commandSelect.Parameters.AddWithValue("@EndTime", params.EndTime.ToString("hh\:mm\:ss"))
                            End If

                            commandSelect.CommandText = String.Format("{0} {1} {2} {3}", qsPart1, qsPart2, qsPart3, qs4)

                            With commandSelect.Parameters

                                If bSearchEpg Then
                                    ' The trailing % makes this a prefix match: "News" matches
                                    ' "News at Ten".
                                    .AddWithValue("@EpgProgrammeName", params.EpgProgrammeName & "%")
                                End If
                                ' The date range is sent with milliseconds, while GetEpg sends
                                ' whole seconds.
                                .AddWithValue("@StartDate", ToFixedFormat(params.StartDate, DateFormatEnum.dfYYYYMMDDHHMMSSFFF))
                                .AddWithValue("@EndDate", ToFixedFormat(params.EndDate, DateFormatEnum.dfYYYYMMDDHHMMSSFFF))
                                .AddWithValue("@LogId", mCurrentLog.DatabaseID)
                                If params.EventType > 0 Then
                                    .AddWithValue("@EventType", params.EventType)
                                End If
                                If params.EventSubType > 0 Then
                                    .AddWithValue("@EventSubType", params.EventSubType)
                                End If
                                If Not String.IsNullOrWhiteSpace(params.Text) Then
                                    .AddWithValue("@SearchText", "%" & params.Text & "%")
                                End If

                            End With

                            Using reader As SqlDataReader = commandSelect.ExecuteReader

                                While reader.Read

                                    Dim item As New PlaybackEvent

                                    item.DatabaseID = Val(reader.Item("ID"))
                                    ' Concatenating with "" turns a DBNull column into an empty
                                    ' string.
                                    item.Description = reader.Item("Description") & ""
                                    item.Title = reader.Item("Title") & ""
                                    item.Artist = reader.Item("Artist") & ""
                                    item.Type = Val(reader.Item("Type"))
                                    item.SubType = Val(reader.Item("SubType"))
                                    item.Source = Val(reader.Item("Source"))
                                    With item
                                        ' CDate of a SQL datetime gives an Unspecified Kind, which
                                        ' ToLocalTime treats as UTC before converting to local
                                        ' time.
                                        .StartTime = CDate(reader.Item("StartTime")).ToLocalTime
                                        .EndTime = CDate(reader.Item("EndTime")).ToLocalTime
                                        ' A missing description leaves its half blank, e.g. "Music
                                        ' - ".
                                        .TypeText = reader.Item("TypeDesc") & " - " & reader.Item("SubTypeDesc")
                                    End With

                                    oResult.Value.Add(item)

                                End While
                            End Using
                        End Using
                    End Using
                Catch ex As Exception

                    ' The error is reported and the search still returns whatever rows were read
                    ' before it.
                    ReportError("reading events from the Myriad Logging database",
                                        ex, False)

                End Try

                SynchronisationContext.Send(
                    Sub()

                        ' Runs on the synchronisation context. Clearing is offered only when at
                        ' least one event was found.
                        CanClearSearch = (oResult.Value.Count <> 0)

                        ' searching is always allowed
                        CanAddEventToCompilation = False
                        CanSearch = True

                    End Sub, Nothing)

                Return oResult.Value

            End Function)

        Return eventList

    End Function

#End Region

End Class
