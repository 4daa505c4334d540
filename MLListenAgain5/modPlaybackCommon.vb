' Shared helpers for the playback application: constants for export limits, view sizes and
' registry and toolbar-image values, a calculation of calendar date ranges, small formatting
' helpers, and SQL Server lookups. GetAudioSegments is the main data path. Each requested time
' range is converted to UTC and matched against the Segment table of one log, and every
' overlapping segment becomes a CompilationItem clipped to that range, with a running total of the
' clipped lengths. The overload without a connection builds one from the log's connection string
' and passes it to the overload that takes a connection, which opens it when needed.
' GetLogDescription reads one setting row per log and returns an empty string on any failure.
Imports GaldeLio.MLCore5
Imports GaldeLio.MLCore5.LoggingCompiler
Imports System.Data.SqlClient

Public Module modPlaybackCommon

    ''' <summary>
    ''' A hex literal with only bit 31 set; with no type suffix Visual Basic types it as Integer, so
    ''' its value is -2147483648 and it should be combined bitwise, not compared as a positive
    ''' number.
    ''' </summary>
    Public Const AUDCLNT_STREAMFLAGS_AUTOCONVERTPCM = &H80000000

    Public Const MYRIADLOGGINGPLAYBACK5_PREVIEW_HOCKEYAPP_APPID As String = "YOUR_HOCKEYAPP_APP_ID" 'From the Azure HockeyApp portal, register the Playback Preview application and obtain an app_id
    Public Const MYRIADLOGGINGPLAYBACK5_PREVIEW_INSIGHT_ID As String = "YOUR_INSIGHT_APP_ID" 'Insight Application id - Registered via a portal API.
    Public Const AUDIO_PREVIEW_REGISTRY_KEY As String = "SOFTWARE\GaldeLio\Myriad Logging v5"
    Public Const AUDIO_PREVIEW_PLAYBACK_REGISTRY_VALUE As String = "PreviewAudioPlaybackPermission"
    Public Const AUDIO_PREVIEW_EXPORT_REGISTRY_VALUE As String = "PreviewAudioExportPermission"
    Public Const ListenAgainAppName As String = "MLListenAgain5.exe"
    Public Const MaximumExportTimeMinutes As Integer = 195 ' 3 hours and 15 minutes
    Public Const MinimumExportTimeSeconds As Integer = 1
    ''' <summary>
    ''' 86,400,000 ms is one day, so this is two days, 172,800,000 ms, which still fits in Integer.
    ''' </summary>
    Public Const MillisecondsInView As Integer = 86400000 * 2
    Public Const HoursInViewportAt100PercentZoom As Integer = 2


    ''' <summary>
    ''' Fields declared with Dim in a Structure are public; the constructor stores the values as
    ''' given and does not check that the start precedes the end.
    ''' </summary>
    Structure TimeRange
        Dim StartUTC As DateTime
        Dim EndUTC As DateTime
        Dim Description As String
        ''' <summary>
        ''' [end] is bracketed because End is a Visual Basic keyword.
        ''' </summary>
        Public Sub New(start As DateTime, [end] As DateTime, desc As String)
            StartUTC = start
            EndUTC = [end]
            Description = desc
        End Sub
    End Structure

    ' Data urls for toolbar buttons
    Public Const DataUrl_Twitter As String = "data:image/gif;base64,R0lGODlhEAAQAPcAAAAAAACs7QWt7Qqu7Q+w7hWy7hq07h217zC78DS88Dy/8UHB8UXC8UrE8k3F8lXH81nI817K82vO9G/Q9HLR9XnT9YbX9ozZ9pbc953f96Dg+Kfi+Kzk+bbm+bXm+rro+r3p+sXs+sfs+8nt+83u+9Dv+9Xx/Njy/OT2/en3/QAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAACH5BAEAAP8ALAAAAAAQABAAAAh1AP8JHEiwoEGCKTRkQEHwgkEQBAIEGFChgYkRASgUNCCxowINJyQi6CCwRMeOEAQu6HgggoSTEj/8I9EAps0AJAQWuHlywMAPEXkGeEAQggChIQhaEBrhIQObCQyOmDAAZoOCIxwcPYlgw0GBHjBg4PC17NeAADs="
    Public Const DataUrl_TwitterOff As String = "data:image/gif;base64,R0lGODlhEAAQAPcAAAAAAJ2dnZ6enp+fn6CgoKGhoaOjo6SkpKWlpaurq6ysrK+vr7GxsbKysrS0tLW1tbe3t7i4uLm5ubq6ur+/v8HBwcLCwsTExMnJyczMzM/Pz9DQ0NPT09TU1NXV1dfX19ra2t3d3d/f3+Dg4OTk5Obm5ufn5+jo6Ovr6+zs7PPz8/T09P///wAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAACH5BAEAAP8ALAAAAAAQABAAAAiHAP8JHEiwoEGCKzpwUEEwg8ERBQQIGHDBAYoSAiwUPBBAQMcACzyk6JgghMATHSVKjPCPBYOPCCZQ+KhyxD8TDgLoVMmzowmBBlTuTOmRwEAREYnqXAqBoAShS1OSIIhhqcerAiY8bMBTogKDJSoQ+NjRQcESDwZc1Zngw0GBITRsAPG27tuAADs="
    Public Const DataUrl_DAB As String = "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAABAAAAAQCAYAAAAf8/9hAAAABGdBTUEAALGPC/xhBQAAAAlwSFlzAAAOwgAADsIBFShKgAAAABZ0RVh0U29mdHdhcmUAcGFpbnQubmV0IDQuMDvo9WkAAAEdSURBVDhP7VCxioNAFFxBsLdPoZU2goQURkRQsLdIIzap0uYX7G39B2slhYEQrJTkB8SQtIrJB6TKHLt3J+RCymuOGxje7O684e0j//hl3O93fMn3uN1uqOt6ZN/3Y9N6vcbxeGTn0+mEqqpGXq/XT1+aplSM5HkeURThfD5DEAR4nseMYRg++URRxDAMeAn4puu6o97v9/gZwHEcmqZ5H7BarbBcLpmez+cvAYvFAo/HAyTPcziOg9lsBtM0Yds203Ec43A4wPd9qKqKIAhgGAZ0XYdlWZhOp9jtdiCbzQayLLNLapxMJkiShI3Xti2yLIMkSdA0jQVTj6IorNLFkq7rUBQF43a7xeVyoSM+oSxL9ka3Tysl+/9fACEfLDHgjLW4mBoAAAAASUVORK5CYII="
    Public Const DataUrl_NowPlaying As String = "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAABAAAAAQCAYAAAAf8/9hAAAAd0lEQVQ4T2NkoBAwUqifAW6AwtQvCYyM/+cTY+D//4yJD7J5FoDUwg1QnPb5PzGaYWruZ/GC9eI1QBqihuEpFrOJMmC5PyfYgMiN3zEcR5QBFLug1podbHPz0Z/kuYBiLwy8AfjSBVGxQJIBFCdlUpIxslqKcyMAqZFNEdBD65UAAAAASUVORK5CYII="
    Public Const DataUrl_Silence As String = "data:image/gif;base64,R0lGODlhEAAQAKIAAAA9jQBXtsLa9ABn0ECN3P8AAP///wAAACH5BAEAAAYALAAAAAAQABAAAANFaLrc/tCQEVeZlInSShmZoHgLEQxeNmyXaAwASBrs68IgynniquA5z6d3iwU9BKLCdDSQBEnGZMbydT6MWfaSsXAq4HACADs="
    Public Const DataUrl_Hardware As String = "data:image/gif;base64,R0lGODlhEAAQAPcAAAAAAP///8TBwt7a3KelptLQ0bm3uOHc3/Pw8tnW2Pfz9vDs79PP0tPO0tLN0erl6ebg5dHK0Pf199jW2NbU1m5tbvPy8+rp6piXmGpna2ZmZ0hKTCkvL0RJSVtfX2VmZu7v75ucnDM8ORgkHxklICQvKiEvKEFJRXFzchsrIhYpHRYqHSA3KFteXAgfDyA2JzFGNxoyIBQ0Gx0+Ixs5ISA+JiZJLCM/KDhXPV5qYBhKHxxKIx5KJE5dUJeemAY6DA1FFBlTIBpQIBxVI4yVjX+HgBpfIBREGRlUHxpTICVlKyBQJSdfLDJnN0xuT1BmUlFlU4yfjlBbUV5pXxBXFhZvHRdwHRZsHBVhGhlpHxlfHh5dIiZuKzx1QFJ+VVJ9VVNyVVx4XoqnjImhi46djxN+GRaBGxd+HBd9HRVuGhdwHB6NIxtzHxtvICF3JiyDMC+IM02EUE6FUUh6Sk2AT1WCV01wT3GJclprW3iOeZOnlBSaGCChJCCVJC6pMi+qMyqWLiuSLziPO0d7SWWCZnmGeZilmH1/fc7Qzs3Pzdna2be4t4KDgrm6t6enpWNjYsTEw5CPjXV0c5+endTT0svKycPCwZ+cnNXS0ru5ubCuruzr6+no6N3c3MjHx8fGxsC/v7e2tvPz897e3sXFxaCgoHNzc////wAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAACH5BAEAAKcALAAAAAAQABAAAAjaAE8JHEiwoMGDBS1cenQo0iRNoCpR6sRpkyiBEoq4UEFixAkNHzJUMFVqlEAFeYAMMROkSR0vcb44ITNBIIJCMmrs4QEjx5Q/cuzoSSBwwZ0lWs5ksQEFjB86TwxREPiA0JYrRqwI6TJI0BwpPgoIhBAmDZsdasqsCQQHUB8xEQQewIMFzQsWJtq8wcFHSZQGAgf0+EFFB5IkVdww4XKDCAOBmCS12CCiRIoVMWjMODLGgcALjhp9ykQAAyMUHjpwCCFAoChRIBQhSuTJEiRSnhaFMoCwt2+DAQEAOw=="
    Public Const DataUrl_HardwareOff As String = "data:image/gif;base64,R0lGODlhEAAQAPcAAAAAACAgICcnJygoKCoqKiwsLC8vLzAwMDExMTQ0NDU1NTY2Njo6Ojw8PD09PT4+PkJCQkNDQ0REREdHR0hISElJSUpKSktLS0xMTFFRUVNTU1RUVFVVVVlZWVxcXF1dXV9fX2BgYGFhYWNjY2VlZWZmZmdnZ2hoaGlpaWpqamtra2xsbG1tbW5ubm9vb3BwcHJycnNzc3R0dHZ2dnd3d3h4eHl5eXp6en19fX9/f4CAgIGBgYKCgoSEhIeHh4qKio2NjZGRkZKSkpaWlpeXl5iYmJmZmZqampubm52dnZ6enp+fn6CgoKSkpKampq2trbW1tba2tri4uL6+vsDAwMHBwcLCwsPDw8XFxcbGxsnJycvLy83Nzc7Ozs/Pz9DQ0NHR0dLS0tTU1NXV1dbW1tnZ2dra2tvb293d3eDg4Obm5ufn5+jo6Ovr6+zs7O7u7vHx8fLy8vPz8/T09PX19QAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAACH5BAEAAP8ALAAAAAAQABAAAAjYAP8JHEiwoMGDBeMgGYEDSJInU7SEObOmjRyBdHoEIDBAQIUSJE6wgLEEjcA5Ph5caFHhw4wYNGKQIEJGIBweCBj0iCDBRAkhNU4wGSPQDQ8KGlZ4iBAihRAZIZiIEajmRoYPG0RMQOECR4sOSL4ITPMCxAimLGzkmMFDh5ItAtGU4KAiwQIDIWBk+NGhSBeBZjoowADhgoUQJjaEaBDEi0AwMj5ccICgAIEDChg8MMJFIBsnUrBIaTJkBwwQFhAcoSJQTpw3ZbpwyVLFypUsUaBEQci7t8GAADs="

    ''' <summary>
    ''' Sets startDate and endDate to a range that begins at local midnight and ends at the first
    ''' moment after the chosen period, so the end is exclusive. A value not matched by any case
    ''' leaves both ByRef arguments unchanged.
    ''' </summary>
    Public Sub GetDatesFromSearchType(searchType As DateSearchTypeEnum, ByRef startDate As DateTime?, ByRef endDate As DateTime?)
        Select Case searchType
            ' For example, called at 15:20 on the 10th, the start is the 10th at 00:00 and the end
            ' is the 11th at 00:00.
            Case DateSearchTypeEnum.Today
                startDate = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)
                endDate = startDate.Value.AddDays(1)
            Case DateSearchTypeEnum.Yesterday
                startDate = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)
                startDate = startDate.Value.AddDays(-1)
                endDate = startDate.Value.AddDays(1)
            Case DateSearchTypeEnum.ThisWeek
                startDate = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)
                ' Steps back to Monday. Monday needs no shift, so its case is empty, and Sunday
                ' goes back six days, which makes weeks run from Monday to Monday.
                Select Case Now.DayOfWeek
                    Case DayOfWeek.Monday
                    Case DayOfWeek.Tuesday
                        startDate = startDate.Value.AddDays(-1)
                    Case DayOfWeek.Wednesday
                        startDate = startDate.Value.AddDays(-2)
                    Case DayOfWeek.Thursday
                        startDate = startDate.Value.AddDays(-3)
                    Case DayOfWeek.Friday
                        startDate = startDate.Value.AddDays(-4)
                    Case DayOfWeek.Saturday
                        startDate = startDate.Value.AddDays(-5)
                    Case DayOfWeek.Sunday
                        startDate = startDate.Value.AddDays(-6)
                End Select
                ' The end is the next Monday at midnight, seven days after the start.
                endDate = startDate.Value.AddDays(7)

            Case DateSearchTypeEnum.LastWeek
                startDate = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)
                Select Case Now.DayOfWeek
                    Case DayOfWeek.Monday
                    Case DayOfWeek.Tuesday
                        startDate = startDate.Value.AddDays(-1)
                    Case DayOfWeek.Wednesday
                        startDate = startDate.Value.AddDays(-2)
                    Case DayOfWeek.Thursday
                        startDate = startDate.Value.AddDays(-3)
                    Case DayOfWeek.Friday
                        startDate = startDate.Value.AddDays(-4)
                    Case DayOfWeek.Saturday
                        startDate = startDate.Value.AddDays(-5)
                    Case DayOfWeek.Sunday
                        startDate = startDate.Value.AddDays(-6)
                End Select
                ' Uses the same Monday as ThisWeek, then one week earlier. On Thursday the 12th,
                ' the start becomes Monday the 2nd and the end Monday the 9th.
                startDate = startDate.Value.AddDays(-7)
                endDate = startDate.Value.AddDays(7)
            Case DateSearchTypeEnum.ThisMonth
                startDate = New Date(Now.Year, Now.Month, 1, 0, 0, 0)
                ' Adding the month's day count to the 1st lands on the 1st of the next month; in a
                ' leap year, 1 February plus 29 days gives 1 March.
                endDate = startDate.Value.AddDays(Date.DaysInMonth(Now.Year, Now.Month))
            Case DateSearchTypeEnum.LastMonth
                startDate = New Date(Now.Year, Now.Month, 1, 0, 0, 0)
                ' AddMonths(-1) on the 1st gives the 1st of the previous month, crossing from
                ' January into December of the prior year when needed. The end then falls on the
                ' 1st of the current month.
                startDate = startDate.Value.AddMonths(-1)
                endDate = startDate.Value.AddDays(Date.DaysInMonth(startDate.Value.Year, startDate.Value.Month))
            ' Custom has no dates of its own here and starts with the same default as Today.
            Case DateSearchTypeEnum.Custom
                startDate = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)
                endDate = startDate.Value.AddDays(1)
        End Select

    End Sub

    ''' <summary>
    ''' Reads the General.Description setting from LogSettings for the given log id and uses only
    ''' the first row. With no row, or with any error such as a failed connection or query, the
    ''' result is an empty string.
    ''' </summary>
    Public Function GetLogDescription(ByVal Id As Integer, ByVal SqlConnectionStr As String) As String
        Dim desc As String = ""
        Try
            Dim sConnB As SqlClient.SqlConnectionStringBuilder = New SqlClient.SqlConnectionStringBuilder(SqlConnectionStr)
            ' A two-second connect timeout keeps an unreachable server from blocking the caller
            ' for long; it limits opening the connection, not running the query.
            sConnB.ConnectTimeout = 2
            Using sqlConn As New SqlClient.SqlConnection(sConnB.ConnectionString)
                sqlConn.Open()
                Dim sSQL As String = "SELECT [Value] AS LOGDESC FROM [LogSettings] WHERE [Name] = 'General.Description' AND [LogId] = @LogId"
                Using sqlComm As New SqlClient.SqlCommand(sSQL, sqlConn)
                    ' The id is passed as a parameter, not written into the SQL text.
                    sqlComm.Parameters.AddWithValue("@LogId", Id)
                    Using reader As SqlClient.SqlDataReader = sqlComm.ExecuteReader()
                        If reader.Read Then
                            ' Concatenating with an empty string turns a null Value into an empty
                            ' string.
                            desc = reader.Item("LOGDESC") & ""
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception

        End Try

        Return desc

    End Function

    ''' <summary>
    ''' Generates an ordinal suffix for a given date (st, nd, rd or th)
    ''' </summary>
    ''' <param name="day">Day of the month</param>
    ''' <returns>st, nd, rd or th appropriate for the date given</returns>
    Public Function DateOrdinalSuffix(ByVal day As Integer) As String
        ' Days 11, 12 and 13 fall through to Case Else and get th (11th, 12th, 13th); zero,
        ' negative values and values above 31 also get th.
        Select Case day
            Case 1, 21, 31 : Return "st"
            Case 2, 22 : Return "nd"
            Case 3, 23 : Return "rd"
            Case Else : Return "th"
        End Select
    End Function

    ''' <summary>
    ''' UserChoice is 0, so a variable of this type that is never assigned holds UserChoice.
    ''' </summary>
    Friend Enum PlaybackPreviewAudioPermission As Integer
        UserChoice = 0
        FullQuality = 1
        PreviewQuality = 2
        Locked = 4

    End Enum

#Region "Miscellaneous Shared Functions for Formatting data and displaying it in Log Descriptions"
    ''' <summary>
    ''' Builds a custom TimeSpan format so days and milliseconds appear only when nonzero. For
    ''' example, 1 day 2 h 3 m 4.005 s gives 1.02:03:04.005, and 90 minutes gives 01:30:00. Hours
    ''' stay two digits because whole days are shown separately.
    ''' </summary>
    Public Function ToDisplay(ts As TimeSpan) As String
        Dim format As String = ""
        If ts.Days <> 0 Then
            ' Backslashes escape the separators, because custom TimeSpan formats accept literal
            ' characters only when they are escaped.
            format &= "d\."
        End If
        format &= "hh\:mm\:ss"
        If ts.Milliseconds <> 0 Then
            format &= "\.fff"
        End If
        Return ts.ToString(format)
    End Function

    ''' <summary>
    ''' For each time range in list order, reads every Segment row of the log that overlaps it and
    ''' returns one CompilationItem per overlap, clipped to that range. Items are numbered by a
    ''' reference that starts at zero and keeps counting across ranges. A segment that overlaps two
    ''' ranges appears once for each. totalLengthOut is reset to zero, then grows by the ticks of
    ''' each clipped segment. The connection is opened if it is not already open, and it is not
    ''' closed here.
    ''' </summary>
    Public Function GetAudioSegments(conn As SqlConnection, log As LogConnectionInfo, items As List(Of CompilationTimeRange), ByRef totalLengthOut As Long) As List(Of CompilationItem)
        Dim audioSegments As New List(Of CompilationItem)
        Dim sql As String = ""
        totalLengthOut = 0
        Dim itemRef As Integer
        Try
            If (Not conn.State = ConnectionState.Open) Then
                conn.Open()
            End If
            For Each item In items
                ' The strict comparisons select only segments that overlap the range. A segment
                ' that merely touches it, ending exactly at the range start or starting exactly at
                ' its end, is left out.
                sql = "SELECT * FROM [Segment] WHERE LogId = @LogId AND [StartTime] < CONVERT(datetime2,@EndTime) AND [EndTime] > CONVERT(datetime2, @StartTime) ORDER BY [StartTime]"
                Using sqlComm As New SqlCommand(sql, conn)
                    sqlComm.Parameters.AddWithValue("@LogId", log.DatabaseID)
                    ' Range bounds go to the server as fixed-format UTC text converted by
                    ' CONVERT(datetime2). ToUniversalTime treats a DateTime of Unspecified kind as
                    ' local time.
                    sqlComm.Parameters.AddWithValue("@StartTime", ToFixedFormat(item.StartTime.ToUniversalTime, DateFormatEnum.dfYYYYMMDDHHMMSSFFF))
                    sqlComm.Parameters.AddWithValue("@EndTime", ToFixedFormat(item.EndTime.ToUniversalTime, DateFormatEnum.dfYYYYMMDDHHMMSSFFF))
                    Using audioData As DataTable = New DataTable
                        audioData.Load(sqlComm.ExecuteReader)
                        For Each col As DataColumn In audioData.Columns
                            col.ReadOnly = False
                        Next
                        Dim thisStartTime As Date = item.StartTime.ToUniversalTime
                        For rowIndex As Integer = 0 To audioData.Rows.Count - 1
                            Dim row As DataRow = audioData.Rows(rowIndex)
                            Dim engineItem As New EngineItem() ' The logger item's audio information (media file name) matches an item on the source list of the audio database
                            With engineItem
                                ' Paths in the table are relative to the log's root directory; a
                                ' null column adds nothing to the root path.
                                .Filename = log.LogRootDirectory & row("Filename") & ""
                                .PreviewFilename = log.LogRootDirectory & row("PreviewFilename") & ""
                                .ItemReference = itemRef
                                .StartTimeUTC = row("StartTime")
                                .EndTimeUTC = row("EndTime")
                                .AudioLength = .EndTimeUTC - .StartTimeUTC
                                ' Preroll trim: for a segment from 09:58 to 10:04 in a range
                                ' starting at 10:00, FileOffset becomes 2:00, the start moves to
                                ' 10:00, and the length drops from 6:00 to 4:00.
                                If CDate(row("StartTime")) < thisStartTime Then ' Truncate the preroll
                                    .FileOffset = thisStartTime - CDate(row("StartTime"))
                                    .StartTimeUTC += .FileOffset
                                    .AudioLength -= .FileOffset
                                End If
                                ' The new length is measured from the start time after any preroll trim.
                                ' For a segment from 10:01 to 10:05 in a range ending 10:03, the
                                ' length becomes 2:00 and the end becomes 10:03.
                                If row("EndTime") > item.EndTime.ToUniversalTime Then
                                    .AudioLength = item.EndTime.ToUniversalTime - .StartTimeUTC
                                    .EndTimeUTC = .StartTimeUTC + .AudioLength
                                    .IsTruncated = True
                                End If
                                ' The final length is recomputed from the trimmed start and end so
                                ' AudioLength and EndTimeUTC agree whichever trims ran.
                                ' EndTimeLocal is then set to StartTimeLocal plus that length.
                                Dim ts As TimeSpan = .EndTimeUTC - .StartTimeUTC
                                .EndTimeLocal = .StartTimeLocal + ts
                                .EndTimeUTC = .StartTimeUTC + ts
                                .AudioLength = ts
                            End With
                            itemRef += 1
                            Dim item2 As New CompilationItem
                            item2.CompileEngineItem = engineItem
                            item2.Information = ""
                            ' Each item keeps the range that produced it.
                            item2.TimeRange = item
                            audioSegments.Add(item2)
                            ' A tick is 100 ns, so a clipped length of 4 minutes adds
                            ' 2,400,000,000.
                            totalLengthOut += (engineItem.EndTimeUTC - engineItem.StartTimeUTC).Ticks
                        Next
                    End Using
                End Using
            Next
        Catch ex As Exception
            ' Rethrows with the original stack trace. totalLengthOut then holds the partial sum
            ' reached so far, and the partly built list is not returned.
            Throw
        End Try
        Return audioSegments

    End Function

    ''' <summary>
    ''' Convenience overload that opens a new connection from log.SQLConnection and passes it to the
    ''' overload above. The connection is disposed on return and also when an exception occurs,
    ''' which is then rethrown to the caller.
    ''' </summary>
    Public Function GetAudioSegments(log As LogConnectionInfo, items As List(Of CompilationTimeRange), ByRef totalLengthOut As Long) As List(Of CompilationItem)
        ' This collection of items will hold the sources for the log items on the automation grid.
        Dim audioSegments As List(Of CompilationItem)

        Try
            Using conn As New SqlClient.SqlConnection(log.SQLConnection)
                audioSegments = GetAudioSegments(conn, log, items, totalLengthOut)
            End Using

        Catch ex As Exception
            Throw
        End Try

        Return audioSegments
    End Function

#End Region
End Module
