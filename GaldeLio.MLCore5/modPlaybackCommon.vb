Imports GaldeLio.Common5.Audio
Imports GaldeLio.Common5.Managers
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Threading.Thread
Imports GaldeLio.Common5.Settings
Imports System.ServiceModel
Imports System.Reflection

''' <summary>
''' Shared definitions and helpers for log playback and export: a time-range value, constants for
''' registry names, export limits, zoom, inline icons and window messages, a few user32 imports, a
''' permission enum and several functions. The main path is GetAudioSegments. The connection-string
''' overload opens a connection and passes it to the connection overload. That overload queries the
''' Segment table once per requested range and turns each row into a CompilationItem, trimmed to the
''' range, with a running sequence reference and a total length in ticks. The other functions are
''' independent: a date window for a search type, a log's description read from the database, and
''' two text formatters.
''' </summary>
Public Module modPlaybackCommon
    ''' <summary>
    ''' A plain value holder. The constructor stores the dates as given and does not convert them to
    ''' UTC, so callers must pass UTC values to match the field names.
    ''' </summary>
    Public Structure TimeRange
        Public StartUTC As Date
        Public EndUTC As Date
        Public Description As String

        Public Sub New(start As Date, [end] As Date, desc As String)
            StartUTC = start
            EndUTC = [end]
            Description = desc
        End Sub
    End Structure

#Region "Constants"
    ''' <summary>
    ''' The hex literal sets only the top bit, so as a signed Int32 the constant is negative
    ''' (-2147483648), and it must be combined with other flags using Or.
    ''' </summary>
    Public Const AUDCLNT_STREAMFLAGS_AUTOCONVERTPCM As Int32 = &H80000000
    Public Const MYRIADLOGGINGPLAYBACK5_PREVIEW_HOCKEYAPP_APPID As String = "<HOCKEYAPP_APP_ID>"
    Public Const MYRIADLOGGINGPLAYBACK5_PREVIEW_INSIGHT_ID As String = "<INSIGHTS_INSTRUMENTATION_KEY>"
    ''' <summary>
    ''' A subkey path with no hive in it, so the code that opens it chooses the hive. The two value
    ''' names below are read or written under this key.
    ''' </summary>
    Public Const AUDIO_PREVIEW_REGISTRY_KEY As String = "SOFTWARE\GaldeLio\Myriad Logging v5"
    Public Const AUDIO_PREVIEW_PLAYBACK_REGISTRY_VALUE As String = "PreviewAudioPlaybackPermission"
    Public Const AUDIO_PREVIEW_EXPORT_REGISTRY_VALUE As String = "PreviewAudioExportPermission"

    Public Const ListenAgainAppName As String = "MLListenAgain5.exe"

    'Current max audio export size
    Public Const MaximumExportTimeMinutes As Integer = 195
    ''' <summary>
    ''' Together with the 195-minute maximum above, this bounds an export between 1 second and
    ''' 11,700 seconds.
    ''' </summary>
    Public Const MinimumExportTimeSeconds As Integer = 1

    'TimeRange control
    Public Const MillisecondsInView As Integer = 2 * TimeSpan.TicksPerDay \ TimeSpan.TicksPerMillisecond
    Public Const HoursInViewportAt100PercentZoom As Integer = 2

    'Icons
    Public Const DataUrl_Twitter As String = "data:image/gif;base64,R0lGODlhEAAQAPcAAAAAAACs7QWt7Qqu7Q+w7hWy7hq07h217zC78DS88Dy/8UHB8UXC8UrE8k3F8lXH81nI817K82vO9G/Q9HLR9XnT9YbX9ozZ9pbc953f96Dg+Kfi+Kzk+bbm+bXm+rro+r3p+sXs+sfs+8nt+83u+9Dv+9Xx/Njy/OT2/en3/QAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAACH5BAEAAP8ALAAAAAAQABAAAAh1AP8JHEiwoEGCKTRkQEHwgkEQBAIEGFChgYkRASgUNCCxowINJyQi6CCwRMeOEAQu6HgggoSTEj/8I9EAps0AJAQWuHlywMAPEXkGeEAQggChIQhaEBrhIQObCQyOmDAAZoOCIxwcPYlgw0GBHjBg4PC17NeAADs="
    Public Const DataUrl_TwitterOff As String = "data:image/gif;base64,R0lGODlhEAAQAPcAAAAAAJ2dnZ6enp+fn6CgoKGhoaOjo6SkpKWlpaurq6ysrK+vr7GxsbKysrS0tLW1tbe3t7i4uLm5ubq6ur+/v8HBwcLCwsTExMnJyczMzM/Pz9DQ0NPT09TU1NXV1dfX19ra2t3d3d/f3+Dg4OTk5Obm5ufn5+jo6Ovr6+zs7PPz8/T09P///wAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAACH5BAEAAP8ALAAAAAAQABAAAAiHAP8JHEiwoEGCKzpwUEEwg8ERBQQIGHDBAYoSAiwUPBBAQMcACzyk6JgghMATHSVKjPCPBYOPCCZQ+KhyxD8TDgLoVMmzowmBBlTuTOmRwEAREYnqXAqBoAShS1OSIIhhqcerAiY8bMBTogKDJSoQ+NjRQcESDwZc1Zngw0GBITRsAPG27tuAADs="

    Public Const DataUrl_DAB As String = "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAABAAAAAQCAYAAAAf8/9hAAAABGdBTUEAALGPC/xhBQAAAAlwSFlzAAAOwgAADsIBFShKgAAAABZ0RVh0U29mdHdhcmUAcGFpbnQubmV0IDQuMDvo9WkAAAEdSURBVDhP7VCxioNAFFxBsLdPoZU2goQURkRQsLdIIzap0uYX7G39B2slhYEQrJTkB8SQtIrJB6TKHLt3J+RCymuOGxje7O684e0j//hl3O93fMn3uN1uqOt6ZN/3Y9N6vcbxeGTn0+mEqqpGXq/XT1+aplSM5HkeURThfD5DEAR4nseMYRg++URRxDAMeAn4puu6o97v9/gZwHEcmqZ5H7BarbBcLpmez+cvAYvFAo/HAyTPcziOg9lsBtM0Yds203Ec43A4wPd9qKqKIAhgGAZ0XYdlWZhOp9jtdiCbzQayLLNLapxMJkiShI3Xti2yLIMkSdA0jQVTj6IorNLFkq7rUBQF43a7xeVyoSM+oSxL9ka3Tysl+/9fACEfLDHgjLW4mBoAAAAASUVORK5CYII="

    Public Const DataUrl_NowPlaying As String = "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAABAAAAAQCAYAAAAf8/9hAAAAd0lEQVQ4T2NkoBAwUqifAW6AwtQvCYyM/+cTY+D//4yJD7J5FoDUwg1QnPb5PzGaYWruZ/GC9eI1QBqihuEpFrOJMmC5PyfYgMiN3zEcR5QBFLug1podbHPz0Z/kuYBiLwy8AfjSBVGxQJIBFCdlUpIxslqKcyMAqZFNEdBD65UAAAAASUVORK5CYII="

    Public Const DataUrl_Silence As String = "data:image/gif;base64,R0lGODlhEAAQAKIAAAA9jQBXtsLa9ABn0ECN3P8AAP///wAAACH5BAEAAAYALAAAAAAQABAAAANFaLrc/tCQEVeZlInSShmZoHgLEQxeNmyXaAwASBrs68IgynniquA5z6d3iwU9BKLCdDSQBEnGZMbydT6MWfaSsXAq4HACADs="

    Public Const DataUrl_Hardware As String = "data:image/gif;base64,R0lGODlhEAAQAPcAAAAAAP///8TBwt7a3KelptLQ0bm3uOHc3/Pw8tnW2Pfz9vDs79PP0tPO0tLN0erl6ebg5dHK0Pf199jW2NbU1m5tbvPy8+rp6piXmGpna2ZmZ0hKTCkvL0RJSVtfX2VmZu7v75ucnDM8ORgkHxklICQvKiEvKEFJRXFzchsrIhYpHRYqHSA3KFteXAgfDyA2JzFGNxoyIBQ0Gx0+Ixs5ISA+JiZJLCM/KDhXPV5qYBhKHxxKIx5KJE5dUJeemAY6DA1FFBlTIBpQIBxVI4yVjX+HgBpfIBREGRlUHxpTICVlKyBQJSdfLDJnN0xuT1BmUlFlU4yfjlBbUV5pXxBXFhZvHRdwHRZsHBVhGhlpHxlfHh5dIiZuKzx1QFJ+VVJ9VVNyVVx4XoqnjImhi46djxN+GRaBGxd+HBd9HRVuGhdwHB6NIxtzHxtvICF3JiyDMC+IM02EUE6FUUh6Sk2AT1WCV01wT3GJclprW3iOeZOnlBSaGCChJCCVJC6pMi+qMyqWLiuSLziPO0d7SWWCZnmGeZilmH1/fc7Qzs3Pzdna2be4t4KDgrm6t6enpWNjYsTEw5CPjXV0c5+endTT0svKycPCwZ+cnNXS0ru5ubCuruzr6+no6N3c3MjHx8fGxsC/v7e2tvPz897e3sXFxaCgoHNzc////wAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAACH5BAEAAKcALAAAAAAQABAAAAjaAE8JHEiwoMGDBS1cenQo0iRNoCpR6sRpkyiBEoq4UEFixAkNHzJUMFVqlEAFeYAMMROkSR0vcb44ITNBIIJCMmrs4QEjx5Q/cuzoSSBwwZ0lWs5ksQEFjB86TwxREPiA0JYrRqwI6TJI0BwpPgoIhBAmDZsdasqsCQQHUB8xEQQewIMFzQsWJtq8wcFHSZQGAgf0+EFFB5IkVdww4XKDCAOBmCS12CCiRIoVMWjMODLGgcALjhp9ykQAAyMUHjpwCCFAoChRIBQhSuTJEiRSnhaFMoCwt2+DAQEAOw=="
    Public Const DataUrl_HardwareOff As String = "data:image/gif;base64,R0lGODlhEAAQAPcAAAAAACAgICcnJygoKCoqKiwsLC8vLzAwMDExMTQ0NDU1NTY2Njo6Ojw8PD09PT4+PkJCQkNDQ0REREdHR0hISElJSUpKSktLS0xMTFFRUVNTU1RUVFVVVVlZWVxcXF1dXV9fX2BgYGFhYWNjY2VlZWZmZmdnZ2hoaGlpaWpqamtra2xsbG1tbW5ubm9vb3BwcHJycnNzc3R0dHZ2dnd3d3h4eHl5eXp6en19fX9/f4CAgIGBgYKCgoSEhIeHh4qKio2NjZGRkZKSkpaWlpeXl5iYmJmZmZqampubm52dnZ6enp+fn6CgoKSkpKampq2trbW1tba2tri4uL6+vsDAwMHBwcLCwsPDw8XFxcbGxsnJycvLy83Nzc7Ozs/Pz9DQ0NHR0dLS0tTU1NXV1dbW1tnZ2dra2tvb293d3eDg4Obm5ufn5+jo6Ovr6+zs7O7u7vHx8fLy8vPz8/T09PX19QAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAACH5BAEAAP8ALAAAAAAQABAAAAjYAP8JHEiwoMGDBeMgGYEDSJInU7SEObOmjRyBdHoEIDBAQIUSJE6wgLEEjcA5Ph5caFHhw4wYNGKQIEJGIBweCBj0iCDBRAkhNU4wGSPQDQ8KGlZ4iBAihRAZIZiIEajmRoYPG0RMQOECR4sOSL4ITPMCxAimLGzkmMFDh5ItAtGU4KAiwQIDIWBk+NGhSBeBZjoowADhgoUQJjaEaBDEi0AwMj5ccICgAIEDChg8MMJFIBsnUrBIaTJkBwwQFhAcoSJQTpw3ZbpwyVLFypUsUaBEQci7t8GAADs="

#End Region
    ' Window Events
    Public Const WM_SYSKEYDOWN As UInteger = &H104

    Public Class NativeMethods
        ''' <summary>
        ''' ExactSpelling makes the runtime look up the entry point by exactly this name, with no A
        ''' or W suffix added. SetLastError lets Marshal.GetLastWin32Error report this call's error
        ''' afterwards. Both message parameters are marshalled as 32-bit integers.
        ''' </summary>
        <DllImport("user32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
        Public Shared Function SendMessageW(<[In]()> hWnd As IntPtr, Msg As UInteger, <MarshalAs(UnmanagedType.I4)> wParam As Int32, <MarshalAs(UnmanagedType.I4)> lParam As Int32) As <MarshalAs(UnmanagedType.I4)> Int32
        End Function

        ''' <summary>
        ''' GetForegroundWindow can return a zero handle when no window has the foreground, so
        ''' callers must allow for IntPtr.Zero.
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
    ''' These two are wParam values that come with WM_SIZE. 1 means the window was minimised and 0
    ''' means it was restored or resized normally.
    ''' </summary>
    Public Const SIZE_MINMIZED As Integer = 1
    Public Const SIZE_RESTORED As Integer = 0

#Region "Enums"
    'Myriad Preview Modes
    Public Enum PlaybackPreviewAudioPermission
        UserChoice = 0
        FullQuality = 1
        PreviewQuality = 2
        ''' <summary>
        ''' Locked is 4, not 3, so a stored value of 3 matches no named member and a cast from a
        ''' stored number can give an unnamed value.
        ''' </summary>
        Locked = 4
    End Enum
#End Region
#Region "Functions"
    ''' <summary>
    ''' The connection is opened here if it is not already open, but it is never closed here, so the
    ''' caller owns it. totalLengthOut is reset to 0 before anything is added. Any exception is
    ''' passed on to the caller.
    ''' </summary>
    Public Function GetAudioSegments(conn As SqlClient.SqlConnection, log As LogConnectionInfo,
                                     items As List(Of CompilationTimeRange),
                                     ByRef totalLengthOut As Long) As List(Of LoggingCompiler.CompilationItem)
        Dim result As New List(Of LoggingCompiler.CompilationItem)
        Dim sql As String = ""
        totalLengthOut = 0
        Dim ei As EngineItem
        Dim itm As LoggingCompiler.CompilationItem
        Dim dr2 As DataRow
        ' seqRef starts at 0 and is never reset per range, so ItemReference values run on across
        ' all ranges and are unique within the result.
        Dim seqRef As Integer
        Try
            If conn.State <> ConnectionState.Open Then conn.Open()

            For Each i In items
                'We want all segments that start or end inside the time range, and export from the first.
                sql = "SELECT * FROM [Segment] WHERE LogId = @LogId AND [StartTime] < CONVERT(datetime2,@EndTime) AND [EndTime] > CONVERT(datetime2, @StartTime) ORDER BY [StartTime]"
                Using cmd As New SqlClient.SqlCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@LogId", log.DatabaseID)
                    ' Range bounds are converted to UTC and sent as fixed-format text, which the
                    ' query turns back into datetime2 with CONVERT.
                    cmd.Parameters.AddWithValue("@StartTime", ModGeneral.ToFixedFormat(i.StartTime.ToUniversalTime, DateFormatEnum.dfYYYYMMDDHHMMSSFFF))
                    cmd.Parameters.AddWithValue("@EndTime", ModGeneral.ToFixedFormat(i.EndTime.ToUniversalTime, DateFormatEnum.dfYYYYMMDDHHMMSSFFF))
                    Using tempTable As New DataTable
                        tempTable.Load(cmd.ExecuteReader)

                        For Each dc As DataColumn In tempTable.Columns
                            dc.ReadOnly = False
                        Next
                        Dim truncatedStart As Date = i.StartTime.ToUniversalTime
                        'Truncate first item so it's in the time range
                        For j = 0 To tempTable.Rows.Count - 1
                            dr2 = tempTable.Rows(j)

                            ei = New EngineItem
                            With ei
                                ' Appending "" turns a DBNull column into an empty string, so a
                                ' missing filename leaves just the log root directory rather than
                                ' throwing.
                                .Filename = log.LogRootDirectory & dr2.Item("Filename") & ""
                                .PreviewFilename = log.LogRootDirectory & dr2.Item("PreviewFilename") & ""
                                .ItemReference = seqRef
                                .StartTimeUTC = dr2.Item("StartTime")
                                .EndTimeUTC = dr2.Item("EndTime")
                                .AudioLength = .EndTimeUTC - .StartTimeUTC

                                'Check for truncation at first item
                                If CDate(dr2.Item("StartTime")) < truncatedStart Then
                                    ' Example: range start 10:00:00 and segment 09:58:30–10:03:00.
                                    ' FileOffset is 1:30, StartTimeUTC becomes 10:00:00 and
                                    ' AudioLength drops from 4:30 to 3:00.
                                    .FileOffset = truncatedStart - CDate(dr2.Item("StartTime"))
                                    .StartTimeUTC += .FileOffset
                                    .AudioLength -= .FileOffset
                                End If

                                ' Trims the tail so the item ends at the range end. Example: range
                                ' end 10:02:00 with the trimmed start 10:00:00 gives an
                                ' AudioLength of 2:00 and an end of 10:02:00. Only this end cut
                                ' sets IsTruncated; a start cut does not.
                                If dr2.Item("EndTime") > i.EndTime.ToUniversalTime Then
                                    .AudioLength = (i.EndTime.ToUniversalTime - .StartTimeUTC)
                                    .EndTimeUTC = .StartTimeUTC + .AudioLength
                                    .IsTruncated = True
                                End If

                                ' The length is recomputed from the UTC ends. The local end is
                                ' then derived from StartTimeLocal plus the same length, so the
                                ' local and UTC pairs span equal durations.
                                Dim l As TimeSpan = .EndTimeUTC - .StartTimeUTC
                                .EndTimeLocal = .StartTimeLocal + l
                                .EndTimeUTC = .StartTimeUTC + l
                                .AudioLength = l

                            End With


                            seqRef += 1


                            itm = New LoggingCompiler.CompilationItem()
                            itm.CompileEngineItem = ei
                            itm.Information = ""
                            ' Records which requested range produced this item.
                            itm.TimeRange = i

                            result.Add(itm)

                            ' The total is in ticks. A 3:00 item adds 1,800,000,000. When two
                            ' requested ranges overlap, the same audio is counted once for each
                            ' range.
                            totalLengthOut += (ei.EndTimeUTC - ei.StartTimeUTC).Ticks
                        Next
                    End Using
                End Using
            Next
        Catch ex As Exception
            ' Rethrows the original exception with its stack trace unchanged; the Catch adds no
            ' handling of its own.
            Throw
        End Try
        Return result
    End Function
    Public Function GetAudioSegments(log As LogConnectionInfo, items As List(Of CompilationTimeRange),
                                     ByRef totalLengthOut As Long) As List(Of LoggingCompiler.CompilationItem)
        Dim result As List(Of LoggingCompiler.CompilationItem)

        Try

            ' This overload owns its connection, and Using disposes it after the segments are
            ' read, even when an exception propagates.
            Using conn As New SqlClient.SqlConnection(log.SQLConnection)


                result = GetAudioSegments(conn, log, items, totalLengthOut)
            End Using

        Catch ex As Exception
            Throw
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Gives local-time boundaries at midnight, with the end exclusive: each end is the day after
    ''' the last included day. A search type not listed leaves both ByRef values unchanged.
    ''' </summary>
    Public Sub GetDatesFromSearchType(searchType As DateSearchTypeEnum, ByRef startDate As Date?, ByRef endDate As Date?)
        Select Case searchType
            Case DateSearchTypeEnum.Today
                startDate = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)
                endDate = startDate.Value.AddDays(1)
            Case DateSearchTypeEnum.Yesterday
                startDate = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)
                startDate = startDate.Value.AddDays(-1)
                endDate = startDate.Value.AddDays(1)
            Case DateSearchTypeEnum.ThisWeek
                'Aim for midnight on monday.
                startDate = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)

                ' Monday has no Case, so it needs no shift. Every other day steps back to Monday.
                ' Example: on Thursday the date moves back 3 days to Monday at midnight, and the
                ' end is the following Monday.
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

                endDate = startDate.Value.AddDays(7)
            Case DateSearchTypeEnum.LastWeek
                startDate = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)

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

                ' Last week is this week's Monday moved back another 7 days, still spanning 7
                ' days.
                startDate = startDate.Value.AddDays(-7)
                endDate = startDate.Value.AddDays(7)
            Case DateSearchTypeEnum.ThisMonth
                startDate = New Date(Now.Year, Now.Month, 1, 0, 0, 0)
                ' Adding the month's day count to day 1 lands on day 1 of the next month. For
                ' example, in a 30-day month, day 1 plus 30 days is day 1 of the following month.
                endDate = startDate.Value.AddDays(DateTime.DaysInMonth(Now.Year, Now.Month))
            Case DateSearchTypeEnum.LastMonth
                startDate = New Date(Now.Year, Now.Month, 1, 0, 0, 0)
                startDate = startDate.Value.AddMonths(-1)
                ' The day count is taken from the previous month, not the current one, so the end
                ' is always the first of the current month.
                endDate = startDate.Value.AddDays(DateTime.DaysInMonth(startDate.Value.Year, startDate.Value.Month))
            Case DateSearchTypeEnum.Custom
                ' Custom starts with the same window as Today, as initial values for the caller to
                ' change.
                startDate = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)
                endDate = startDate.Value.AddDays(1)
        End Select
    End Sub

    Public Function GetLogDescription(Id As Integer, SqlConnectionStr As String) As String
        Dim ret As String = ""

        Try
            Dim scsb As New SqlConnectionStringBuilder(SqlConnectionStr)
            ' A 2-second connect timeout keeps an unreachable server from stalling the caller for
            ' long.
            scsb.ConnectTimeout = 2

            Using cn As New SqlClient.SqlConnection(scsb.ConnectionString)
                cn.Open()
                Dim sql As String = "SELECT [Value] AS LOGDESC FROM [LogSettings] WHERE [Name] = 'General.Description' AND [LogId] = @LogId"
                Using cmd As New SqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@LogId", Id)
                    Using rdr = cmd.ExecuteReader
                        If rdr.Read Then
                            ' Appending "" turns a DBNull value into an empty string. With no
                            ' matching row, ret stays empty.
                            ret = rdr.Item("LOGDESC") & ""
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            'This is just for display.
        End Try

        ' Any failure, including a failed connection, is swallowed and gives an empty string.
        Return ret
    End Function

    Public Function DateOrdinalSuffix(day As Integer) As String
        ' 11, 12 and 13 fall through to "th", as English ordinals require. Out-of-range values,
        ' including 0 and values above 31, also give "th".
        Select Case day
            Case 1, 21, 31
                Return "st"
            Case 2, 22
                Return "nd"
            Case 3, 23
                Return "rd"
            Case Else
                Return "th"
        End Select
    End Function

    Public Function ToDisplay(ts As TimeSpan) As String
        Dim ret As String = ""
        ' A nonzero Days count is treated as True. Backslashes escape the separators, so they are
        ' printed literally in the custom TimeSpan format.
        If ts.Days Then ret += "d\."
        ret += "hh\:mm\:ss"
        If ts.Milliseconds Then ret += "\.fff"
        ' Examples: 1 day 2:03:04.5 gives "1.02:03:04.500", and 5 seconds gives "00:00:05". Custom
        ' TimeSpan formats print no minus sign, so a negative span shows without one.
        Return ts.ToString(ret)
    End Function

#End Region

End Module
