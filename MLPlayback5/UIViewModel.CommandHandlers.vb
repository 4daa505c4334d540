' Provides the playback view model's command handlers, their enabling predicates and several
' bindable properties, and runs the database queries behind the timeline. Most Can* predicates
' gate their commands on whether a log is open and whether a selection exists. The executors
' change CurrentDay, the selection, toggles and playback state, and raise events such as
' ViewportChanged, SelectionChanged and OnExportSelection for the view to act on. The Segment and
' Events tables are read to find a log's available time span, the ranges matching a recurring
' time-of-day window, and whether audio follows a point in the two-day view. External processes
' are started for the listen-again tool and for Explorer.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Threading
Imports GaldeLio.MLCore5
Imports System.Data.SqlClient
Imports System.Data
Imports GaldeLio.Common5
Imports System.IO
Imports System.Xml
Imports System.Xml.Linq
Imports System.Windows.Forms

Partial Public Class UIViewModel
    Inherits GaldeLio.ViewModel.ViewModelBase

#Region "Public Events"
#End Region

    ''' <summary>
    ''' Writes the open log's connection, id, name and selection bounds into a temporary XML file,
    ''' then starts the executable in the "ListenAgain" folder beside the running assembly with that
    ''' file's path. Nothing happens when no log is open. Failures are passed to BRDebug.ReportError
    ''' and are not rethrown.
    ''' </summary>
    Private Sub LaunchListenAgain()

        Const cFn As String = "LaunchListenAgain"

        BRDebug.EnterMethod2(DebugMode.Normal, "", cFn, "D:\Developer\Repos\MyriadLogging5\MLPlayback5\Classes\UIViewModel.vb", 314)

        Try
            If Me.IsLogOpen Then
                Dim strExe As String = System.IO.Path.Combine(My.Computer.FileSystem.GetParentPath(System.Reflection.Assembly.GetExecutingAssembly.Location), "ListenAgain", "MLListenAgain5.exe")
                ' The file name is the current UTC file time, counted in 100-nanosecond ticks, so
                ' separate launches get distinct names.
                Dim strFile As String = System.IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, CStr(Now.ToFileTimeUtc) & ".la5")
                ' The connection string and log name go in CDATA so characters such as & or < in
                ' them need no escaping. Dates use the "o" round-trip format, and the times of day
                ' are written by ToXElement.
                Dim x As XElement = <listenAgain5>
                                        <logSourceType>Database</logSourceType>
                                        <logSource><%= New XCData(Me.CurrentLog.SQLConnection) %></logSource>
                                        <logId><%= Me.CurrentLog.DatabaseID %></logId>
                                        <logName><%= New XCData(Me.CurrentLog.LogName) %></logName>
                                        <startTimeType>Custom</startTimeType>
                                        <startDate><%= New XCData(Me.Selection.StartDate.ToString("o")) %></startDate>
                                        <%= ToXElement(Me.Selection.StartTimeSpan, "startTime") %>
                                        <endTimeType>Custom</endTimeType>
                                        <endDate><%= New XCData(Me.Selection.EndDate.ToString("o")) %></endDate>
                                        <%= ToXElement(Me.Selection.EndTimeSpan, "endTime") %>
                                    </listenAgain5>

                ' XElement.ToString omits the XML declaration, so it is written by hand.
                ' Encoding.UTF8 also puts a byte-order mark at the start of the file.
                File.WriteAllText(strFile, "<?xml version=""1.0"" encoding=""UTF-8"" ?>" + Environment.NewLine + x.ToString, System.Text.Encoding.UTF8)

                ' Disposing the Process object only releases its handle, so the launched tool
                ' keeps running after this block.
                Using p As New Process()
                    p.StartInfo.FileName = strExe
                    ' The path is quoted so that spaces in the temp folder path survive argument
                    ' parsing.
                    p.StartInfo.Arguments = "/PB /FILENAME=""" & strFile & """"
                    p.StartInfo.UseShellExecute = False
                    p.Start()
                End Using
            End If

        Catch ex As Exception
            BRDebug.ReportError("launching the Myriad Logging Listen Again application", ex, False)

        Finally
            BRDebug.ExitMethod2(DebugMode.Normal, "", cFn, "D:\Developer\Repos\MyriadLogging5\MLPlayback5\Classes\UIViewModel.vb", 380)

        End Try

    End Sub

    ''' <summary>
    ''' Copies entries in list order, stopping at MaxMruItems. For example, 12 entries with a limit
    ''' of 10 store only the first 10. Save is not called here.
    ''' </summary>
    Public Sub SaveMruList()
        Dim sc As New Specialized.StringCollection
        For i As Integer = 0 To Min(Me.mruLogs.Count, MaxMruItems) - 1
            sc.Add(Me.mruLogs(i).ToString)
        Next
        My.Settings.MruLogs = sc
    End Sub

    ''' <summary>
    ''' The setter pushes the value to the player when one exists and records it in settings. It
    ''' raises change notifications for this property and for CanChangePreviewAudioPlayback even
    ''' when the value is unchanged.
    ''' </summary>
    Public Property UsePreviewAudioPlayback() As Boolean
        Get
            Return Me._UsePreviewAudioPlayback
        End Get
        Set(ByVal value As Boolean)
            Me._UsePreviewAudioPlayback = value
            If Me.mPlayer IsNot Nothing Then
                Me.mPlayer.UsePreviewAudioPlayback = Me._UsePreviewAudioPlayback
            End If
            My.Settings.PreviewEnabledPlayback = Me._UsePreviewAudioPlayback
            Me.OnPropertyChanged("UsePreviewAudioPlayback")
            Me.OnPropertyChanged("CanChangePreviewAudioPlayback")
        End Set
    End Property

    ''' <summary>
    ''' Works like UsePreviewAudioPlayback but involves no player, because the flag applies to
    ''' export.
    ''' </summary>
    Public Property UsePreviewAudioExport() As Boolean
        Get
            Return Me._UsePreviewAudioExport
        End Get
        Set(ByVal value As Boolean)
            Me._UsePreviewAudioExport = value
            My.Settings.PreviewEnabledExport = Me._UsePreviewAudioExport
            Me.OnPropertyChanged("UsePreviewAudioExport")
            Me.OnPropertyChanged("CanChangePreviewAudioExport")
        End Set
    End Property

    ''' <summary>
    ''' Returns mruLogs itself rather than a copy, so callers see later changes to it.
    ''' </summary>
    Public ReadOnly Property MostRecentLogs As System.Collections.IList
        Get
            Return Me.mruLogs
        End Get
    End Property

    Public ReadOnly Property HasMostRecentLogs As Boolean
        Get
            Return (Me.mruLogs.Count <> 0)
        End Get
    End Property

    Public ReadOnly Property DABEnabled As Boolean
        Get
            Return Me.mDABEnabled
        End Get
    End Property

    Public ReadOnly Property TwitterEnabled As Boolean
        Get
            Return Me.mTwitterEnabled
        End Get
    End Property

    Public ReadOnly Property NowPlayingEnabled As Boolean
        Get
            Return Me.mNowPlayingEnabled
        End Get
    End Property

    Public ReadOnly Property SilenceEnabled As Boolean
        Get
            Return Me.mSilenceEnabled
        End Get
    End Property

    ''' <summary>
    ''' Unlike the preview properties, a notification is raised only when the value actually
    ''' changes.
    ''' </summary>
    Public Property EpgEnabled As Boolean
        Get
            Return Me.mEpgEnabled
        End Get
        Set(value As Boolean)
            If value <> Me.mEpgEnabled Then
                Me.mEpgEnabled = value
                Me.OnPropertyChanged("EpgEnabled")
            End If
        End Set
    End Property

    Public ReadOnly Property StreamMetadataEnabled As Boolean
        Get
            Return Me.mStreamMetadataEnabled
        End Get
    End Property

    Private Sub ToggleMetadata()
        ' Assigning through the property rather than a field lets that property's setter run.
        Me.ShowMetadataPanel = Not Me.ShowMetadataPanel
    End Sub

    Private Sub ToggleCompilation()
        Me.ShowCompilationPanel = Not Me.ShowCompilationPanel
    End Sub


    Private Sub RefreshView()
        ' The view redraws on this event. CanRefreshView allows it only while a log is open.
        RaiseEvent ViewportChanged(Me, EventArgs.Empty)
    End Sub

    Private Function CanRefreshView() As Boolean
        Return Me.IsLogOpen
    End Function

    ''' <summary>
    ''' Flips snapping, stores the choice and saves settings immediately. If the save fails, the
    ''' in-memory toggle still applies.
    ''' </summary>
    Private Sub SnapToTimeline()
        Me.SnapEnabled = Not Me.SnapEnabled
        My.Settings.SnapToTimeline = Me.SnapEnabled
        Try
            My.Settings.Save()

        Catch ex As Exception

        End Try

    End Sub

    Private Function CanSnapToTimeline()
        Return True
    End Function

    ''' <summary>
    ''' Any state other than Playing, paused or stopped, starts playback.
    ''' </summary>
    Private Sub PlayPause()
        If PlayState = PlayStateEnum.Playing Then
            Me.Stop()
        Else
            Play()
        End If
    End Sub

    Private Function CanPlayPause() As Boolean
        Return Me.IsLogOpen
    End Function
    ''' <summary>
    ''' Runs on a low-priority background thread, so the directory check and database read do not
    ''' block the caller. It opens Explorer rooted at the network path read from the database
    ''' setting pName and selects the log's root directory. Errors are reported through
    ''' BRDebug.ReportError.
    ''' </summary>
    Private Sub OpenLogPropertiesLocation()
        Dim t As New System.Threading.Thread(Sub()
                                                 Const pName As String = "Playback.NetworkPathRoot"
                                                 ' When the log folder cannot be reached, the first
                                                 ' and last available times are refreshed first. Send
                                                 ' waits until the call has run on the captured
                                                 ' synchronisation context before this thread
                                                 ' continues.
                                                 If Not My.Computer.FileSystem.DirectoryExists(mCurrentLog.LogRootDirectory) Then
                                                     Me.SynchronisationContext.Send(Sub() GetFirstAndLastAvailableTimes(), Nothing)
                                                 End If

                                                 Try
                                                     Dim BasePart, Sourcepart As String
                                                     Using cn As New SqlClient.SqlConnection(Me.ConnectionString)
                                                         cn.Open()
                                                         ' The stored setting is read with an empty default
                                                         ' and gets a leading double backslash to form a UNC
                                                         ' root. The connection closes before Explorer
                                                         ' starts.
                                                         BasePart = Trim("\\" & ReadSettingFromDatabase(cn, pName, "", False))
                                                     End Using
                                                     ' A trailing separator is added only when it is
                                                     ' missing, so a value that already ends in one is
                                                     ' not doubled.
                                                     If Not BasePart.EndsWith(IO.Path.DirectorySeparatorChar) Then
                                                         BasePart = BasePart & IO.Path.DirectorySeparatorChar
                                                     End If
                                                     Sourcepart = mCurrentLog.LogRootDirectory
                                                     Using p As New Process()
                                                         With p.StartInfo
                                                             .FileName = "explorer.exe"
                                                             ' /root limits Explorer's tree to the base path, and
                                                             ' /select highlights the log directory inside it.
                                                             .Arguments = String.Format("/e /root,""{0}"" /select, ""{1}""", BasePart, Sourcepart.Trim)
                                                             .UseShellExecute = False
                                                         End With
                                                         p.Start()
                                                     End Using

                                                 Catch ex As Exception
                                                     BRDebug.ReportError("opening the Log location in Windows Explorer", ex, False)
                                                 End Try

                                             End Sub)
        t.Priority = ThreadPriority.Lowest
        ' A background thread does not keep the process alive at exit.
        t.IsBackground = True
        t.Start()

    End Sub


    Private Function CanPlaySelection() As Boolean
        Return Me.IsLogOpen AndAlso Me.Selection.HasSelection
    End Function

    Private Function CanPlaySelectionEnd() As Boolean
        Return Me.IsLogOpen AndAlso Me.Selection.HasSelection
    End Function

    ''' <summary>
    ''' Moves to today at midnight and puts the cursor one minute before now. For example, 14:30:20
    ''' gives 14:29:20. Just after midnight the offset goes negative: 00:00:30 gives -00:00:30,
    ''' which SetCursorPosition receives unchanged.
    ''' </summary>
    Private Sub GoHome()
        Me.CurrentDay = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)
        Dim ts As New TimeSpan(Now.Hour, Now.Minute, Now.Second)

        ts = ts.Subtract(TimeSpan.FromMinutes(1.0#))
        Me.SetCursorPosition(ts)

        ' The database lookup is queued to the thread pool so this command returns at once. The
        ' lambda captures ts after the subtraction.
        System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                          Me.FirstAudioAfterTimespanIsInCurrentView(ts)
                                                      End Sub)

    End Sub

    Private Function CanGoHome() As Boolean
        Return True
    End Function

    Private Sub GoToPreviousDay()
        Me.CurrentDay -= System.TimeSpan.FromDays(1.0#)
    End Sub

    Private Function CanGoToPreviousDay() As Boolean
        ' Going back is allowed only when data starts before the current day's midnight. If data
        ' starts at 09:00 on day D, going back from D is refused, but going back from D+1 is
        ' allowed.
        Return Me.IsLogOpen AndAlso Date.Compare(Me.FirstAvailableTime, Me.CurrentDay) < 0
    End Function

    Private Sub GoToNextDay()
        Me.CurrentDay += TimeSpan.FromDays(1.0#)
    End Sub

    Private Function CanGoToNextDay() As Boolean
        ' The view spans two days, so moving forward needs data ending after CurrentDay plus two
        ' days. For example, with CurrentDay D and a last time of D+2 10:00, the move is allowed.
        Return Me.IsLogOpen _
            AndAlso Date.Compare(Me.LastAvailableTime, Me.CurrentDay.Add(TimeSpan.FromDays(2.0#))) > 0
    End Function

    Private Function CanOpenLogPropertiesLocation() As Boolean
        Return Me.IsLogOpen
    End Function

    ''' <summary>
    ''' The viewport runs from zero to two days past CurrentDay. Each nudge is enabled only while
    ''' the viewport is not at that edge.
    ''' </summary>
    Private Function CanNudgeLeft() As Boolean
        Return Me._ViewportStart > TimeSpan.Zero
    End Function
    Private Sub ExecuteNudgeLeft()
        Me.NudgeLeft()
    End Sub

    Private Function CanNudgeRight() As Boolean
        Return Me._ViewportEnd < TimeSpan.FromDays(2)
    End Function
    Private Sub ExecuteNudgeRight()
        Me.NudgeRight()
    End Sub

    ''' <summary>
    ''' Zooming is bounded by MIN_ZOOM_INDEX and MAX_ZOOM_INDEX. Each direction is disabled once its
    ''' bound is reached.
    ''' </summary>
    Private Function CanZoomIn() As Boolean
        Return Me._ZoomIndex > MIN_ZOOM_INDEX
    End Function

    Private Function CanZoomOut() As Boolean
        Return Me._ZoomIndex < MAX_ZOOM_INDEX
    End Function

    Private Function CanLoadLog() As Boolean
        Return True
    End Function

    Private Function CanClearSelection()
        Return Me._Selection.HasSelection
    End Function

    Private Sub ClearSelection()
        ' The event is raised after clearing so listeners read the already-emptied selection.
        Me._Selection.Clear()
        RaiseEvent SelectionChanged(Me, EventArgs.Empty)
    End Sub

    Private Function CanExportSelection()
        ' The selection must last at least one second, so a 0.8-second selection disables export.
        ' Adding to the compilation uses the same rule.
        Return Me.IsLogOpen AndAlso Me._Selection.HasSelection AndAlso Me._Selection.Length >= System.TimeSpan.FromSeconds(1.0#)
    End Function

    Private Sub ExportSelection()
        ' The export itself happens in whatever handles this event.
        RaiseEvent OnExportSelection(Me, EventArgs.Empty)
    End Sub

    Private Function CanCentreViewOnSelection()
        Return Me._Selection.HasSelection
    End Function

    Private Function CanAddSelectionToCompilation()
        Return Me.IsLogOpen AndAlso Me._Selection.HasSelection AndAlso Me._Selection.Length >= System.TimeSpan.FromSeconds(1.0#)
    End Function

    Private Sub AddSelectionToCompilation()

    End Sub

    Private Sub ShowLogProperties()

    End Sub

    Private Function CanShowLogProperties()
        Return Me.IsLogOpen
    End Function


    ''' <summary>
    ''' These rate members forward to mPlayer. The rate is passed ByRef, so the player can write
    ''' back to the caller's variable.
    ''' </summary>
    Public Function IsRateSupported(ByRef rate As Single) As Boolean
        Return Me.mPlayer.IsRateSupported(rate)
    End Function

    Public Function IncreaseRate() As Boolean
        Return Me.mPlayer.IncreaseRate
    End Function

    Public Function DecreaseRate() As Boolean
        Return Me.mPlayer.DecreaseRate
    End Function

    Public ReadOnly Property Rate As Single
        Get
            Return Me.mPlayer.Rate
        End Get
    End Property

    Public Sub ResetRate()
        Me.mPlayer.ResetRate()
    End Sub

#Region "Public functions"

    ''' <summary>
    ''' Returns the time ranges that overlap a recurring time-of-day window across a date span,
    ''' optionally limited to weekdays and hardware sources. With sources, it returns individual
    ''' now-playing events from Events, described by the line name. Without them, it returns one
    ''' MIN-to-MAX Segment range per start day, labelled Recurrent. It returns an empty list when no
    ''' log is open. Errors are logged and rethrown.
    ''' </summary>
    Friend Overloads Function GetRecurrentRanges(ByVal dateSearchType As DateSearchTypeEnum, ByVal startDateUtc As Date, ByVal endDateUtc As Date, ByVal startTime As TimeSpan, ByVal length As TimeSpan, ByRef selectedDays As List(Of DayOfWeek), ByRef HardwareSubIds As List(Of Integer)) As List(Of TimeRange)
        Dim ranges As New List(Of TimeRange)
        If Me.CurrentLog Is Nothing Then Return ranges
        Const cFn As String = "GetRecurrentRanges"
        BRDebug.EnterMethod2(DebugMode.Normal, "", cFn, "D:\Developer\Repos\MyriadLogging5\MLPlayback5\Classes\UIViewModel.vb", 809)
        Try
            Dim sql As String, hasHardwareSubs As Boolean
            ' Custom keeps the dates as passed. Other search types hand them to
            ' GetDatesFromSearchType.
            If dateSearchType <> DateSearchTypeEnum.Custom Then
                GetDatesFromSearchType(dateSearchType, startDateUtc, endDateUtc)
            End If

            ' The window wraps past midnight when it ends at or after 24:00. For example,
            ' 23:00 plus 2h gives 25:00, so it wraps; 22:00 plus 2h ends exactly at 24:00 and
            ' wraps too.
            Dim spansMidnight As Boolean = (startTime + length) >= TimeSpan.FromHours(24.0#)
            ' Such a window keeps what overlaps its part before midnight or its part after it.
            Dim wrappedWindowFilter As String =
                " AND (CAST([StartTime] AS TIME) <= CAST('23:59:59.9999999' AS TIME) AND CAST([EndTime] AS TIME) >= CAST('" & startTime.ToString("hh\:mm\:ss") & "' AS TIME)" &
                " OR CAST([StartTime] AS TIME) <= CAST('" & startTime.Add(length).ToString("hh\:mm\:ss") & "' AS TIME) AND CAST([EndTime] AS TIME) >= CAST('00:00:00' AS TIME))"

            ' SET datefirst 1 in each batch makes DATEPART(dw) count Monday as 1 through Sunday as
            ' 7. The weekday filter depends on that numbering, and the batch restores the previous
            ' setting at the end.
            Using cn As New SqlClient.SqlConnection(Me.CurrentLog.SQLConnection)
                cn.Open()
                ' A nonzero Count converts to True, so an empty list takes the segment query.
                If HardwareSubIds IsNot Nothing AndAlso HardwareSubIds.Count Then
                    ' XElement serves here only as a multi-line text builder. Value joins the
                    ' literal SQL with the formatted dates, the log id and the now-playing type
                    ' number.
                    sql = New XElement("Command",
                                        "
                                    DECLARE @DefaultDateFirst int;
                                    SET @DefaultDateFirst = @@datefirst;
                                    SET datefirst 1;                                     
                                    SELECT [StartTime] AS ST,[EndTime] AS ET, ISNULL([HardwareSubs].[LocalLineName], [HardwareSubs].[RemoteLineName]) AS DESCR
                                    FROM [Events]
                                    LEFT JOIN [HardwareSubs] ON [Events].[Source] = [HardwareSubs].[ID] 
                                    WHERE [StartTime] <= CONVERT(datetime2, '",
                                        ToFixedFormat(endDateUtc, DateFormatEnum.dfYYYYMMDDHHMMSSFFF),
                                        "')
                                    AND [EndTime] >= CONVERT(datetime2, '",
                                        ToFixedFormat(startDateUtc, DateFormatEnum.dfYYYYMMDDHHMMSSFFF),
                                        "') 
                                    AND [Events].[LogId] = ",
                                        CurrentLog.DatabaseID,
                                        "
                                    AND [Type] = ",
                                        CInt(EventItemType.eitNowPlaying),
                                        "
                                    AND [Source] IN (
                                 ").Value
                    'This will contain the selected hardware subs
                    For Each i In HardwareSubIds
                        sql &= i.ToString & ","
                    Next
                    ' Drops the trailing comma and closes the list. For example, ids 3 and 5 give
                    ' "IN (3,5)".
                    sql = Left(sql, sql.Length - 1) & ")"
                    'And we need to limit to the Now Playing events within the time-of-day window
                    If spansMidnight Then
                        ' Both alternatives share one parenthesis, so the OR cannot bypass the
                        ' date, log, type and source filters.
                        sql &= wrappedWindowFilter
                    Else
                        ' A row is kept when it starts by the window's end and ends by its start,
                        ' both compared as time of day. For 09:00 plus 2h, that means start at or
                        ' before 11:00 and end at or after 09:00. For a wrapped window, "hh" drops
                        ' the day, so 23:00 plus 2h ends at "01:00:00".
                        sql &= " AND CAST([StartTime] AS TIME) <= CAST('" & startTime.Add(length).ToString("hh\:mm\:ss") & "' AS TIME) AND CAST([EndTime] AS TIME) >= CAST('" & startTime.ToString("hh\:mm\:ss") & "' AS TIME) "

                    End If
                    hasHardwareSubs = True
                Else
                    sql = New XElement("Command",
                                          "
                                  DECLARE @DefaultDateFirst int;
                                  SET @DefaultDateFirst = @@datefirst;
                                  SET datefirst 1;                                        
                                  SELECT MIN([StartTime]) AS ST,MAX([EndTime]) AS ET, 'Recurrent' AS DESCR
                                  FROM [Segment]
                                  WHERE [StartTime] <= CONVERT(datetime2, '",
                                          ToFixedFormat(endDateUtc, DateFormatEnum.dfYYYYMMDDHHMMSSFFF),
                                          "')
                                  AND [EndTime] >= CONVERT(datetime2, '",
                                          ToFixedFormat(startDateUtc, DateFormatEnum.dfYYYYMMDDHHMMSSFFF),
                                          "') 
                                  AND LogId = ", CurrentLog.DatabaseID).Value
                    If spansMidnight Then
                        sql &= wrappedWindowFilter
                    Else
                        sql &= " AND (CAST([StartTime] AS TIME) <= CAST('" & startTime.Add(length).ToString("hh\:mm\:ss") & "' AS TIME) AND CAST([EndTime] AS TIME) >= CAST('" & startTime.ToString("hh\:mm\:ss") & "' AS TIME))"
                    End If
                End If

                ' A full week needs no filter. DayOfWeek gives Sunday as 0, which becomes 7 to
                ' match datefirst 1, while Monday through Saturday keep 1 to 6. For example,
                ' Saturday and Sunday give "(6,7)". A row counts when either its start or its end
                ' falls on a chosen day.
                If selectedDays.Count < 7 Then
                    Dim s As String = "("
                    For Each day As DayOfWeek In selectedDays
                        If day = 0 Then
                            s = s & "7,"
                        Else
                            s = s & CStr(day) & ","
                        End If
                    Next
                    s = Left(s, s.Length - 1) & ")"
                    sql &= " AND (DATEPART(dw, [StartTime]) IN " & s & " OR DATEPART(dw, [EndTime]) IN " & s & ")"
                End If

                ' DATEADD(DAY, 0, DATEDIFF(DAY, 0, x)) truncates StartTime to midnight, so the
                ' segment query groups into one row per calendar day.
                If Not hasHardwareSubs Then sql &= " GROUP BY DATEADD(DAY, 0, DATEDIFF(DAY, 0, [StartTime]))"

                sql &= " ORDER BY ST; SET datefirst @DefaultDateFirst;"

                Using cm As New SqlClient.SqlCommand(sql, cn)
                    Using dt As New DataTable
                        dt.Load(cm.ExecuteReader)

                        For Each c As DataColumn In dt.Columns
                            c.ReadOnly = False
                        Next
                        For Each dr As DataRow In dt.Rows
                            Dim s As Date = CDate(dr("ST"))
                            ' Stored values are relabelled as UTC without shifting their ticks.
                            s = New Date(s.Ticks, DateTimeKind.Utc)
                            Dim e As Date = CDate(dr("ET"))
                            e = New Date(e.Ticks, DateTimeKind.Utc)
                            Dim tr As New TimeRange(s, e, CStr(dr("DESCR")))
                            ranges.Add(tr)
                        Next
                    End Using
                End Using

            End Using

        Catch ex As Exception
            BRDebug.AppendException(DebugMode.Normal, ex)
            ' Rethrowing lets callers see the failure. The exit trace below is then not written.
            Throw

        End Try
        BRDebug.ExitMethod2(DebugMode.Normal, "", cFn, "D:\Developer\Repos\MyriadLogging5\MLPlayback5\Classes\UIViewModel.vb", 951)
        Return ranges

    End Function

    ''' <summary>
    ''' Finds the earliest segment that contains or starts after CurrentDay plus ts, converted to
    ''' UTC. It returns True only when that segment starts within the two days from CurrentDay's
    ''' midnight, both ends inclusive. It returns False when no log is open, no segment matches or
    ''' the query fails; the error is logged and not rethrown.
    ''' </summary>
    Public Function FirstAudioAfterTimespanIsInCurrentView(ByRef ts As TimeSpan) As Boolean
        Dim retVal As Boolean = False
        If Me.mCurrentLog Is Nothing Then Return False
        Const cFn As String = "FirstAudioAfterTimespanIsInCurrentView"
        BRDebug.EnterMethod2(DebugMode.Normal, "", cFn, "D:\Developer\Repos\MyriadLogging5\MLPlayback5\Classes\UIViewModel.vb", 963)
        Try
            Using cn As New SqlConnection(Me.mCurrentLog.SQLConnection)
                cn.Open()
                ' The BETWEEN arm catches a segment already playing at that instant. TOP 1 with
                ' ORDER BY picks the earliest candidate.
                Dim s As String = "SELECT TOP 1 [StartTime] FROM [Segment] WHERE [LogId] = " & Me.mCurrentLog.DatabaseID &
                    " AND (CONVERT(datetime2,'" & ToFixedFormat(mCurrentDay.Add(ts).ToUniversalTime, DateFormatEnum.dfYYYYMMDDHHMMSSFFF) & "') BETWEEN [StartTime] AND [EndTime]" &
                    " OR [StartTime] > CONVERT(datetime2,'" & ToFixedFormat(mCurrentDay.Add(ts).ToUniversalTime, DateFormatEnum.dfYYYYMMDDHHMMSSFFF) & "')) ORDER BY [StartTime]"
                Using cmd As New SqlClient.SqlCommand(s, cn)
                    Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                    If dr.Read Then
                        If Date.Compare(CDate(dr("StartTime")), mCurrentDay.ToUniversalTime) >= 0 AndAlso Date.Compare(CDate(dr("StartTime")), mCurrentDay.AddDays(2).ToUniversalTime) <= 0 Then
                            retVal = True
                        End If
                    End If
                    ' The reader is not in a Using block, so it is closed explicitly.
                    dr.Close()
                End Using
            End Using

        Catch ex As Exception
            BRDebug.AppendException(DebugMode.Normal, ex)

        End Try
        BRDebug.ExitMethod2(DebugMode.Normal, "", cFn, "D:\Developer\Repos\MyriadLogging5\MLPlayback5\Classes\UIViewModel.vb", 995)

        Return retVal

    End Function

    ''' <summary>
    ''' The same, on a connection of its own.
    ''' </summary>
    Public Sub GetFirstAndLastAvailableTimes()
        ' This overload uses ConnectionString rather than the log's own SQLConnection, and
        ' disposes its connection after the read.
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            GetFirstAndLastAvailableTimes(conn)
        End Using
    End Sub

    ''' <summary>
    ''' Gets the first And last available times in the Segments table for the currently open log.
    ''' </summary>
    Public Sub GetFirstAndLastAvailableTimes(ByRef conn As SqlConnection)
        ' Reads the log's earliest segment start and latest segment end and stores them in local
        ' time.
        Dim firstTime As Date, lastTime As Date
        Const cFn As String = "GetFirstAndLastAvailableTimes"
        BRDebug.EnterMethod2(DebugMode.Normal, "", cFn, "D:\Developer\Repos\MyriadLogging5\MLPlayback5\Classes\UIViewModel.vb", 1001)
        Try
            Using cm As New SqlCommand("SELECT MIN(startTime) AS FIRSTSEG, MAX(EndTime) AS LASTSEG FROM [Segment] WHERE [LogId]=" & Me.mCurrentLog.DatabaseID, conn)
                Using dr As SqlDataReader = cm.ExecuteReader
                    If dr.Read Then
                        ' ToLocalTime treats an unspecified-kind value as UTC, so stored UTC times
                        ' become local and match CurrentDay. If the log has no segments, the
                        ' aggregates are NULL, CDate throws, and the catch below sets both values
                        ' to Date.MinValue.
                        firstTime = CDate(dr("FIRSTSEG")).ToLocalTime
                        lastTime = CDate(dr("LASTSEG")).ToLocalTime
                    Else
                        firstTime = Date.MinValue
                        lastTime = Date.MinValue
                    End If
                End Using
            End Using

        Catch ex As Exception
            firstTime = Date.MinValue
            lastTime = Date.MinValue
            BRDebug.AppendException(DebugMode.Normal, ex)

        End Try

        ' Assigned after the Try block, so both properties are set on success and on failure
        ' alike.
        Me.FirstAvailableTime = firstTime
        Me.LastAvailableTime = lastTime
        BRDebug.ExitMethod2(DebugMode.Normal, "", cFn, "D:\Developer\Repos\MyriadLogging5\MLPlayback5\Classes\UIViewModel.vb", 1033)

    End Sub

#End Region

End Class
