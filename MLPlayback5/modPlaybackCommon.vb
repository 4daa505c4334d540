' Shared constants and helpers for playback: preview-audio permission values and registry names,
' export limits, timeline sizing, inline icon images and Win32 message numbers. Alongside them are
' routines that turn a date search choice into a start/end pair, format day ordinals and time
' spans for display, and read log data from SQL Server. Audio segments are fetched in two steps.
' The overload taking only log details opens a connection from the log's connection string and
' hands it to the overload taking a connection, which queries the Segment table once per requested
' range, clips each overlapping segment to that range and wraps it as a compilation item,
' returning the summed length in ticks through a ByRef argument. GetLogDescription opens its own
' short-timeout connection and yields an empty string on any failure.
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Xceed.Wpf.Toolkit
Imports System.Collections.Generic
Imports GaldeLio.Common5
Imports GaldeLio.MLCore5
Imports System.Windows
''' <summary>
''' Members of a VB Module are implicitly Shared, so everything below is reachable across the
''' project without an instance or module qualifier.
''' </summary>
Public Module modPlaybackCommon
    '---------------------------------------
    'Playback specific permisions and flags
    '---------------------------------------

    'For Permission "Preview Audio"
    Friend Enum PlaybackPreviewAudioPermission As Integer
        UserChoice = 0
        FullQuality = 1
        PreviewQuality = 2
        ''' <summary>
        ''' Locked is 4 rather than 3, so its bit does not overlap the bits of the two quality
        ''' values.
        ''' </summary>
        Locked = 4
    End Enum

    ''' <summary>
    ''' Without a type suffix, the hex literal &amp;H80000000 becomes an Integer whose value is
    ''' -2147483648, which is the top bit of the WASAPI stream-flags word.
    ''' </summary>
    Public Const AUDCLNT_STREAMFLAGS_AUTOCONVERTPCM = &H80000000

    Public Const MYRIADLOGGINGPLAYBACK5_PREVIEW_HOCKEYAPP_APPID = "<HOCKEYAPP_APP_ID>"
    Public Const MYRIADLOGGINGPLAYBACK5_PREVIEW_INSIGHT_ID = "<APPINSIGHTS_INSTRUMENTATION_KEY>"
    ''' <summary>
    ''' Registry key path under which the two preview-permission values below are read or written.
    ''' </summary>
    Public Const AUDIO_PREVIEW_REGISTRY_KEY As String = "SOFTWARE\GaldeLio\Myriad Logging v5"

    Public Const AUDIO_PREVIEW_PLAYBACK_REGISTRY_VALUE As String = "PreviewAudioPlaybackPermission"
    Public Const AUDIO_PREVIEW_EXPORT_REGISTRY_VALUE As String = "PreviewAudioExportPermission"

    Public Const ListenAgainAppName As String = "MLListenAgain5.exe"

    ''' <summary>
    ''' 195 minutes is 3 hours 15 minutes, the longest export span allowed.
    ''' </summary>
    Public Const MaximumExportTimeMinutes As Integer = 195
    Public Const MinimumExportTimeSeconds As Integer = 1


    ''' <summary>
    ''' 48 * 60 * 60 * 1000 = 172,800,000 milliseconds, or 48 hours, which still fits within
    ''' Integer's maximum of 2,147,483,647.
    ''' </summary>
    Public Const MillisecondsInView As Integer = 48 * 60 * 60 * 1000
    Public Const HoursInViewportAt100PercentZoom As Integer = 2

    ''' <summary>
    ''' Icons are embedded as base64 data URIs, so they can be used directly as image source strings
    ''' without separate files; each "Off" constant is the alternate image paired with its base
    ''' icon.
    ''' </summary>
    Public Const DataUrl_Twitter As String = "data:image/gif;base64,R0lGODlhEAAQAPcAAAAAAACs7QWt7Qqu7Q+w7hWy7hq07h217zC78DS88Dy/8UHB8UXC8UrE8k3F8lXH81nI817K82vO9G/Q9HLR9XnT9YbX9ozZ9pbc953f96Dg+Kfi+Kzk+bbm+bXm+rro+r3p+sXs+sfs+8nt+83u+9Dv+9Xx/Njy/OT2/en3/QAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAACH5BAEAAP8ALAAAAAAQABAAAAh1AP8JHEiwoEGCKTRkQEHwgkEQBAIEGFChgYkRASgUNCCxowINJyQi6CCwRMeOEAQu6HgggoSTEj/8I9EAps0AJAQWuHlywMAPEXkGeEAQggChIQhaEBrhIQObCQyOmDAAZoOCIxwcPYlgw0GBHjBg4PC17NeAADs="
    Public Const DataUrl_TwitterOff As String = "data:image/gif;base64,R0lGODlhEAAQAPcAAAAAAJ2dnZ6enp+fn6CgoKGhoaOjo6SkpKWlpaurq6ysrK+vr7GxsbKysrS0tLW1tbe3t7i4uLm5ubq6ur+/v8HBwcLCwsTExMnJyczMzM/Pz9DQ0NPT09TU1NXV1dfX19ra2t3d3d/f3+Dg4OTk5Obm5ufn5+jo6Ovr6+zs7PPz8/T09P///wAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAACH5BAEAAP8ALAAAAAAQABAAAAiHAP8JHEiwoEGCKzpwUEEwg8ERBQQIGHDBAYoSAiwUPBBAQMcACzyk6JgghMATHSVKjPCPBYOPCCZQ+KhyxD8TDgLoVMmzowmBBlTuTOmRwEAREYnqXAqBoAShS1OSIIhhqcerAiY8bMBTogKDJSoQ+NjRQcESDwZc1Zngw0GBITRsAPG27tuAADs="
    Public Const DataUrl_DAB As String = "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAABAAAAAQCAYAAAAf8/9hAAAABGdBTUEAALGPC/xhBQAAAAlwSFlzAAAOwgAADsIBFShKgAAAABZ0RVh0U29mdHdhcmUAcGFpbnQubmV0IDQuMDvo9WkAAAEdSURBVDhP7VCxioNAFFxBsLdPoZU2goQURkRQsLdIIzap0uYX7G39B2slhYEQrJTkB8SQtIrJB6TKHLt3J+RCymuOGxje7O684e0j//hl3O93fMn3uN1uqOt6ZN/3Y9N6vcbxeGTn0+mEqqpGXq/XT1+aplSM5HkeURThfD5DEAR4nseMYRg++URRxDAMeAn4puu6o97v9/gZwHEcmqZ5H7BarbBcLpmez+cvAYvFAo/HAyTPcziOg9lsBtM0Yds203Ec43A4wPd9qKqKIAhgGAZ0XYdlWZhOp9jtdiCbzQayLLNLapxMJkiShI3Xti2yLIMkSdA0jQVTj6IorNLFkq7rUBQF43a7xeVyoSM+oSxL9ka3Tysl+/9fACEfLDHgjLW4mBoAAAAASUVORK5CYII="

    Public Const DataUrl_NowPlaying As String = "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAABAAAAAQCAYAAAAf8/9hAAAAd0lEQVQ4T2NkoBAwUqifAW6AwtQvCYyM/+cTY+D//4yJD7J5FoDUwg1QnPb5PzGaYWruZ/GC9eI1QBqihuEpFrOJMmC5PyfYgMiN3zEcR5QBFLug1podbHPz0Z/kuYBiLwy8AfjSBVGxQJIBFCdlUpIxslqKcyMAqZFNEdBD65UAAAAASUVORK5CYII="
    Public Const DataUrl_Silence As String = "data:image/gif;base64,R0lGODlhEAAQAKIAAAA9jQBXtsLa9ABn0ECN3P8AAP///wAAACH5BAEAAAYALAAAAAAQABAAAANFaLrc/tCQEVeZlInSShmZoHgLEQxeNmyXaAwASBrs68IgynniquA5z6d3iwU9BKLCdDSQBEnGZMbydT6MWfaSsXAq4HACADs="
    Public Const DataUrl_Hardware As String = "data:image/gif;base64,R0lGODlhEAAQAPcAAAAAAP///8TBwt7a3KelptLQ0bm3uOHc3/Pw8tnW2Pfz9vDs79PP0tPO0tLN0erl6ebg5dHK0Pf199jW2NbU1m5tbvPy8+rp6piXmGpna2ZmZ0hKTCkvL0RJSVtfX2VmZu7v75ucnDM8ORgkHxklICQvKiEvKEFJRXFzchsrIhYpHRYqHSA3KFteXAgfDyA2JzFGNxoyIBQ0Gx0+Ixs5ISA+JiZJLCM/KDhXPV5qYBhKHxxKIx5KJE5dUJeemAY6DA1FFBlTIBpQIBxVI4yVjX+HgBpfIBREGRlUHxpTICVlKyBQJSdfLDJnN0xuT1BmUlFlU4yfjlBbUV5pXxBXFhZvHRdwHRZsHBVhGhlpHxlfHh5dIiZuKzx1QFJ+VVJ9VVNyVVx4XoqnjImhi46djxN+GRaBGxd+HBd9HRVuGhdwHB6NIxtzHxtvICF3JiyDMC+IM02EUE6FUUh6Sk2AT1WCV01wT3GJclprW3iOeZOnlBSaGCChJCCVJC6pMi+qMyqWLiuSLziPO0d7SWWCZnmGeZilmH1/fc7Qzs3Pzdna2be4t4KDgrm6t6enpWNjYsTEw5CPjXV0c5+endTT0svKycPCwZ+cnNXS0ru5ubCuruzr6+no6N3c3MjHx8fGxsC/v7e2tvPz897e3sXFxaCgoHNzc////wAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAACH5BAEAAKcALAAAAAAQABAAAAjaAE8JHEiwoMGDBS1cenQo0iRNoCpR6sRpkyiBEoq4UEFixAkNHzJUMFVqlEAFeYAMMROkSR0vcb44ITNBIIJCMmrs4QEjx5Q/cuzoSSBwwZ0lWs5ksQEFjB86TwxREPiA0JYrRqwI6TJI0BwpPgoIhBAmDZsdasqsCQQHUB8xEQQewIMFzQsWJtq8wcFHSZQGAgf0+EFFB5IkVdww4XKDCAOBmCS12CCiRIoVMWjMODLGgcALjhp9ykQAAyMUHjpwCCFAoChRIBQhSuTJEiRSnhaFMoCwt2+DAQEAOw=="
    Public Const DataUrl_HardwareOff As String = "data:image/gif;base64,R0lGODlhEAAQAPcAAAAAACAgICcnJygoKCoqKiwsLC8vLzAwMDExMTQ0NDU1NTY2Njo6Ojw8PD09PT4+PkJCQkNDQ0REREdHR0hISElJSUpKSktLS0xMTFFRUVNTU1RUVFVVVVlZWVxcXF1dXV9fX2BgYGFhYWNjY2VlZWZmZmdnZ2hoaGlpaWpqamtra2xsbG1tbW5ubm9vb3BwcHJycnNzc3R0dHZ2dnd3d3h4eHl5eXp6en19fX9/f4CAgIGBgYKCgoSEhIeHh4qKio2NjZGRkZKSkpaWlpeXl5iYmJmZmZqampubm52dnZ6enp+fn6CgoKSkpKampq2trbW1tba2tri4uL6+vsDAwMHBwcLCwsPDw8XFxcbGxsnJycvLy83Nzc7Ozs/Pz9DQ0NHR0dLS0tTU1NXV1dbW1tnZ2dra2tvb293d3eDg4Obm5ufn5+jo6Ovr6+zs7O7u7vHx8fLy8vPz8/T09PX19QAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAACH5BAEAAP8ALAAAAAAQABAAAAjYAP8JHEiwoMGDBeMgGYEDSJInU7SEObOmjRyBdHoEIDBAQIUSJE6wgLEEjcA5Ph5caFHhw4wYNGKQIEJGIBweCBj0iCDBRAkhNU4wGSPQDQ8KGlZ4iBAihRAZIZiIEajmRoYPG0RMQOECR4sOSL4ITPMCxAimLGzkmMFDh5ItAtGU4KAiwQIDIWBk+NGhSBeBZjoowADhgoUQJjaEaBDEi0AwMj5ccICgAIEDChg8MMJFIBsnUrBIaTJkBwwQFhAcoSJQTpw3ZbpwyVLFypUsUaBEQci7t8GAADs="

    ' Window Events
    Public Const WM_SYSKEYDOWN As UInteger = &H104

''' <summary>
''' Structure fields declared with Dim are Public, so callers may read and set StartUTC, EndUTC and
''' Description directly.
''' </summary>
Public Structure TimeRange
         Dim StartUTC As DateTime
        Dim EndUTC As DateTime
        Dim Description As String

        Public Sub New(start As DateTime, [end] As DateTime, desc As String)
            StartUTC = start
            EndUTC = [end]
            Description = desc
        End Sub
    End Structure

    ''' <summary>
    ''' Sets startDate and endDate in local time (from Now) to a half-open range, where endDate is
    ''' the first midnight not included. Any enum value not listed leaves both ByRef arguments
    ''' unchanged.
    ''' </summary>
    Public Sub GetDatesFromSearchType(searchType As DateSearchTypeEnum, ByRef startDate As DateTime?, ByRef endDate As DateTime?)
        Select Case searchType
            Case DateSearchTypeEnum.Today
                startDate = New DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 0)
                endDate = startDate.Value.AddDays(1)
            Case DateSearchTypeEnum.Yesterday
                startDate = New DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 0)
                startDate = startDate.Value.AddDays(-1)
                endDate = startDate.Value.AddDays(1)
            Case DateSearchTypeEnum.ThisWeek
                ' Weeks start on Monday: each weekday is moved back to Monday midnight, and Monday
                ' has no case because its offset is zero. On a Thursday, for example, start moves
                ' back 3 days to Monday and end becomes the following Monday.
                startDate = New DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 0)

                Dim DayOfWeek = Now.DayOfWeek

                Select Case DayOfWeek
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
                endDate = startDate.Value.AddDays(7)
            Case DateSearchTypeEnum.LastWeek
                startDate = New DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 0)

                Select Case Now.DayOfWeek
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

                ' After snapping to this week's Monday, moving back 7 more days gives last week's
                ' Monday, and end lands on this week's Monday.
                startDate = startDate.Value.AddDays(-7)
                endDate = startDate.Value.AddDays(7)
            Case DateSearchTypeEnum.ThisMonth

                startDate = New DateTime(Now.Year, Now.Month, 1, 0, 0, 0)
                ' Adding the month's day count to the 1st gives the 1st of the next month; a
                ' 30-day month adds 30 days.
                endDate = startDate.Value.AddDays(DateTime.DaysInMonth(Now.Year, Now.Month))

            Case DateSearchTypeEnum.LastMonth

                startDate = New DateTime(Now.Year, Now.Month, 1, 0, 0, 0)
                startDate = startDate.Value.AddMonths(-1)
                ' DaysInMonth is taken from the earlier month rather than the current one, so end
                ' always lands on the 1st of the current month. For example, after a 31-day month,
                ' 31 days are added.
                endDate = startDate.Value.AddDays(DateTime.DaysInMonth(startDate.Value.Year, startDate.Value.Month))

            Case DateSearchTypeEnum.Custom
                ' Custom starts with the same today-only range as Today, as a default for the
                ' caller to adjust.
                startDate = New DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 0)
                endDate = startDate.Value.AddDays(1)
        End Select

    End Sub

    Public Class NativeMethods
        ''' <summary>
        ''' ExactSpelling makes the runtime bind the entry point named exactly SendMessageW, without
        ''' probing for A/W-suffixed names.
        ''' </summary>
        <DllImport("user32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
        Public Shared Function SendMessageW(<[In]()> hWnd As IntPtr, Msg As UInteger, <MarshalAs(UnmanagedType.I4)> wParam As Int32, <MarshalAs(UnmanagedType.I4)> lParam As Int32) As <MarshalAs(UnmanagedType.I4)> Int32
        End Function

        ''' <summary>
        ''' Returns the handle of the window that currently has user focus, for comparison against
        ''' this application's window handle.
        ''' </summary>
        <DllImport("user32.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
        Public Shared Function GetForegroundWindow() As IntPtr
        End Function
    End Class

    Public Const WM_MOUSEWHEEL As UInteger = &H20A
    Public Const WM_KEYDOWN As UInteger = &H100
    Public Const WM_KEYUP As UInteger = &H101
    Public Const WM_PAINT As Integer = &HF
    Public Const WM_SIZE As Integer = &H5
    ''' <summary>
    ''' WM_SIZE carries this value in wParam when a window is minimised, and SIZE_RESTORED when it
    ''' is restored.
    ''' </summary>
    Public Const SIZE_MINMIZED As Integer = 1
    Public Const SIZE_RESTORED As Integer = 0




    ''' <summary>
    ''' Reads the log's "General.Description" setting from LogSettings for the given LogId. When
    ''' there is no row, a null value or any failure (connection, query or cast), it returns an
    ''' empty string instead of raising.
    ''' </summary>
    Public Function GetLogDescription(Id As Integer, SqlConnectionStr As String) As String
        Dim LogDescription As String = ""

        Try
            'Reduce the timeout involved in calling this function becuse it will be called when singling a log file with a bad connection string and the user has just cancelled the app starting, the program will stay running for the 15 seconds until the connection times out.
            Dim builder As SqlConnectionStringBuilder = New SqlConnectionStringBuilder(SqlConnectionStr)
            ' The 2-second timeout applies only to opening the connection; the caller's connection
            ' string is otherwise used unchanged.
            builder.ConnectTimeout = 2

            Using conn As SqlConnection = New SqlConnection(builder.ConnectionString)
                conn.Open()
                Dim sql = "SELECT [Value] AS LOGDESC FROM [LogSettings] WHERE [Name] = 'General.Description' AND [LogId] = @LogId"
                Using cmd = New SqlCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@LogId", Id)
                    Using reader = cmd.ExecuteReader
                        If reader.Read Then
                            ' Only the first matching row is used. Concatenating with "" turns a
                            ' DBNull value into an empty string instead of failing.
                            LogDescription = reader("LOGDESC") & ""
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
        End Try
        Return LogDescription
    End Function

    ''' <summary>
    ''' Days 11, 12 and 13 fall through to "th", as required in English, because only 1/21/31, 2/22
    ''' and 3/23 get other suffixes; 22 gives "nd" and 12 gives "th". Any value outside 1 to 31 also
    ''' gets "th".
    ''' </summary>
    Public Function DateOrdinalSuffix(ByVal day As Integer) As String
        Dim strDayOrdinal As String
        Select Case day
            Case 1, 21, 31
                strDayOrdinal = "st"
            Case 2, 22
                strDayOrdinal = "nd"
            Case 3, 23
                strDayOrdinal = "rd"
            Case Else
                strDayOrdinal = "th"
        End Select
        Return strDayOrdinal
    End Function

    ''' <summary>
    ''' Builds a custom TimeSpan format that shows days and milliseconds only when they are nonzero.
    ''' For example, 1 day 2h 3m 4.5s gives "1.02:03:04.500" and 90 minutes gives "01:30:00". Custom
    ''' TimeSpan formats print no sign, so a negative span shows only its magnitude.
    ''' </summary>
    Public Function ToDisplay(ts As TimeSpan) As String
        Dim formatString As String = ""
        If ts.Days <> 0 Then
            formatString = formatString & "d\."
        End If
        formatString = formatString & "hh\:mm\:ss"
        If ts.Milliseconds <> 0 Then
            formatString = formatString & "\.fff"
        End If

        Return ts.ToString(formatString)
    End Function

    'my additions
    Public Function GetAudioSegments(ByVal conn As SqlConnection, ByVal log As LogConnectionInfo, ByVal items As List(Of CompilationTimeRange), ByRef totalLengthOut As Long) As List(Of LoggingCompiler.CompilationItem)

        'Declare return Variables
        Dim ListOfAudioSegments As New List(Of LoggingCompiler.CompilationItem)

        'Column count should be 8, only need output first 3
        'StartTime As DateTime2, EndTime As DateTime2, Filename As String, PreviewFilename As String, RowID & IsExcluded?, IsExcludedFlag?, UpperCutoffValue?

        Dim sql As String = ""

        'The total Length in ticks is returned by reference
        totalLengthOut = 0

        ' These two are reassigned for every row; each pass creates new objects, so list entries
        ' do not share instances.
        Dim compileEngineItem As EngineItem
        Dim compileItem As LoggingCompiler.CompilationItem

        Try

            ' The connection is opened only if needed and is never closed here, so its lifetime
            ' stays with the caller, such as the Using block in the overload below.
            If conn.State <> ConnectionState.Open Then conn.Open()

            ' Starts at 0 and is never reset between ranges, so references are sequential and
            ' unique across the whole returned list.
            Dim itemReference As Integer

            'Loop through all items and get the segment information
            For Each i In items

                ' Overlap test: a segment is returned if it starts before the range ends and ends
                ' after the range starts. For a 10:00 to 10:30 range, a 09:55 to 10:05 segment
                ' qualifies, while one ending exactly at 10:00 does not. A segment overlapping two
                ' requested ranges is returned once for each range.
                sql = "SELECT * FROM [Segment] WHERE LogId = @LogId AND [StartTime] < CONVERT(datetime2,@EndTime) AND [EndTime] > CONVERT(datetime2, @StartTime) ORDER BY [StartTime]"

                Using cmd As New SqlCommand(sql, conn)

                    'Fix the parameters
                    cmd.Parameters.AddWithValue("@LogId", log.DatabaseID)
                    ' Range times are converted to UTC and passed as fixed-format strings, which
                    ' the SQL turns into datetime2 values. This matches the UTC times stored in
                    ' Segment.
                    cmd.Parameters.AddWithValue("@StartTime", ToFixedFormat(i.StartTime.ToUniversalTime, DateFormatEnum.dfYYYYMMDDHHMMSSFFF))
                    cmd.Parameters.AddWithValue("@EndTime", ToFixedFormat(i.EndTime.ToUniversalTime, DateFormatEnum.dfYYYYMMDDHHMMSSFFF))

                    Using dt = New DataTable
                        dt.Load(cmd.ExecuteReader)

                        'Allow editing
                        For Each column As DataColumn In dt.Columns
                            ' Every DataTable column is marked writable before the rows are read.
                            column.ReadOnly = False
                        Next

                        'Create a variable to modify each pass
                        Dim modifiedStartTime As DateTime = i.StartTime.ToUniversalTime

                        'Build the results
                        For rowIndex As Integer = 0 To dt.Rows.Count - 1
                            Dim row As DataRow = dt.Rows(rowIndex)

                            compileEngineItem = New EngineItem

                            With compileEngineItem
                                ' Paths stored in Segment are relative; the log root directory is
                                ' prefixed, and a null column adds nothing to the path.
                                .Filename = log.LogRootDirectory & row("Filename") & ""
                                .PreviewFilename = log.LogRootDirectory & row("PreviewFilename") & ""
                                .ItemReference = itemReference
                                .StartTimeUTC = row("StartTime")
                                .EndTimeUTC = row("EndTime")
                                ' At this point AudioLength is the whole segment's length, before
                                ' any clipping to the requested range.
                                .AudioLength = .EndTimeUTC - .StartTimeUTC 'The full length of the segment

                                'Truncate at the start if necessary
                                If CDate(row("StartTime")) < modifiedStartTime Then
                                    'Set tthe fileOffset
                                    .FileOffset = modifiedStartTime - CDate(row("StartTime"))
                                    'Modifie the start timme and the length of the audio
                                    .StartTimeUTC = .StartTimeUTC + .FileOffset
                                    ' Worked example: range start 10:00, segment 09:55 to 10:05.
                                    ' FileOffset becomes 5 minutes, the start moves to 10:00 and
                                    ' the length drops from 10 to 5 minutes, so playback skips the
                                    ' first 5 minutes of the file.
                                    .AudioLength = .AudioLength - .FileOffset
                                End If

                                'Truncate at the end if necessary
                                If row("EndTime") > i.EndTime.ToUniversalTime Then
                                    'Modfiy the length of the end time
                                    .AudioLength = i.EndTime.ToUniversalTime - .StartTimeUTC
                                    ' Worked example: range end 10:30, segment 10:25 to 10:35.
                                    ' Length becomes 5 minutes and the end becomes 10:30.
                                    ' IsTruncated is set only for end clipping; start clipping is
                                    ' recorded through FileOffset instead.
                                    .EndTimeUTC = .StartTimeUTC + .AudioLength
                                    .IsTruncated = True
                                End If

                                'Sort out the local start/end time and fix the length (truncation can wreck local time)
                                Dim diff = .EndTimeUTC - .StartTimeUTC
                                ' EndTimeLocal is taken as StartTimeLocal plus the clipped UTC
                                ' duration, keeping the local pair the same length as the UTC
                                ' pair.
                                .EndTimeLocal = .StartTimeLocal + diff
                                .EndTimeUTC = .StartTimeUTC + diff
                                .AudioLength = diff

                            End With

                            'Increment the item ID
                            itemReference += 1

                            'Build a compile item
                            compileItem = New LoggingCompiler.CompilationItem()
                            ' TimeRange keeps the requested range the segment came from, so later
                            ' steps can group items by range.
                            compileItem.CompileEngineItem = compileEngineItem
                            compileItem.Information = ""
                            compileItem.TimeRange = i

                            ListOfAudioSegments.Add(compileItem)
                            ' Adds the clipped duration, not the full segment; two 5-minute clips
                            ' add 6,000,000,000 ticks, since one second is 10,000,000 ticks.
                            totalLengthOut += (compileEngineItem.EndTimeUTC - compileEngineItem.StartTimeUTC).Ticks
                        Next
                    End Using
                End Using
            Next

        Catch ex As Exception
            ' Rethrowing keeps the original stack trace. The partly built list is discarded and
            ' the caller sees the error.
            Throw
        End Try

        'Send back to client
        Return ListOfAudioSegments
    End Function

    'my additions
    Public Function GetAudioSegments(ByVal log As LogConnectionInfo, ByVal items As List(Of CompilationTimeRange), ByRef totalLengthOut As Long) As List(Of LoggingCompiler.CompilationItem)
        ' Convenience overload that builds its own connection from the log's connection string.
        Try
            Using con = New SqlConnection(log.SQLConnection)
                ' Returning inside Using still disposes the connection after the call completes,
                ' including when an exception is thrown.
                Return GetAudioSegments(con, log, items, totalLengthOut)
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

End Module
