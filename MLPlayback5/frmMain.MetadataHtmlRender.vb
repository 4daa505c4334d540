' Builds the HTML for the metadata panel. For the current cursor position it works out each
' metadata row's displayed value from the view's event table, then renders one block per row with
' embedded icons. Resolved values are written back onto the mMetadataRows objects before
' rendering. Twitter rows are resolved through a temporary list of per-account tweet slots that is
' built at the start of each call. The markup accumulates in the mMetadataHtml field and is
' complete only when FinaliseHtml is called at the end. While playback runs, renders are throttled
' to about one per second through a static timestamp.
Imports System.Timers
Imports GaldeLio.Common5
Imports GaldeLio.MLCore5
Imports DevComponents.WpfRibbon
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports Xceed.Wpf.Toolkit.Core

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

    ''' <summary>
    ''' Refreshes every row's Value and ToolTip for mView.CursorPosition and rebuilds mMetadataHtml
    ''' from them. The phases run in a fixed order (seed tweet slots, resolve values, render)
    ''' because rendering reads what resolution wrote.
    ''' </summary>
    Private Sub RenderCurrentMetadataHtml(browser As WebBrowser)
        ' Being Static, tsLast survives between calls on this form instance. It starts at the
        ' default Date, so the first call is never throttled.
        Static tsLast As New Date
        ' Throttling applies only while playing. If the last completed render was less than one
        ' whole second ago, e.g. 0.8 s, DateDiff returns 0 and the call returns with the previous
        ' markup left in place. When paused or stopped, every call renders.
        If mView.PlayState = UIViewModel.PlayStateEnum.Playing AndAlso DateDiff(DateInterval.Second, tsLast, Now) < 1 Then Return
        ' Ensures the Twitter header is emitted once, before the first Twitter row, however many
        ' Twitter rows exist.
        Dim lHardwareHeaderWritten As Boolean = False
        ' Holds one slot per Twitter account. Resolution fills the slots and rendering reads them
        ' back by account key.
        Dim lTweets As New List(Of MetadataTweet)
        ' Assigning rather than appending discards the previous render's markup.
        mMetadataHtml = "<div style='width:100%;height:100%;margin:0px;padding:0px'>"
        mMetadataHtml &= "<table cellpadding='0' cellspacing='0' style='width:100%'><tr><td style='text-align:center;background-color:#000000;color:white;font-size:9pt'>METADATA</td></tr></table>"
        mMetadataHtml &= "<span style='height:12px'></span>"
        ' Draws a grey strip 200 px wide behind the first column, positioned absolutely. Its
        ' z-index of -1 keeps it underneath the table that follows.
        mMetadataHtml &= "<div style='position:absolute;width:200px;top:16px;left:0px;height:94%;background-color:#EEEEEE;z-index:-1'></div>"

        ' Build the metadata table/data.
        mMetadataHtml &= "<table style='width:100%'>"
        For Each lRow In mMetadataRows
            If lRow.IsTwitter = True Then
                For Each lCaption In lRow.TwitterAccounts
                    ' The key "@caption:" is compared with the start of event descriptions and
                    ' again when rendering, so every place must build it identically. Each slot
                    ' starts with no timestamp and empty text.
                    lTweets.Add(New MetadataTweet("@" & lCaption.Caption & ":", Nothing, ""))
                Next
            End If
        Next
        ' In the empty region no event lookup is done, and rows get fixed placeholder values
        ' instead.
        Dim lEmptyRegion As Boolean = ctlTimeView.IsInEmptyRegion(mView.CursorPosition)
        If lEmptyRegion = True Then
            ' We're in the Empty region.
            For Each lRow In mMetadataRows
                ' Silence rows show "-" here, while every other type reads "No Log.", with
                ' hardware lines forced OFF and Twitter accounts cleared.
                If lRow.Type = [Event].EventTypeEnum.Silence Then
                    lRow.Value = "-"
                Else
                    lRow.Value = "No Log."
                    If lRow.IsHardware Then
                        For Each row In lRow.HardwareLines
                            row.Value = "OFF"
                        Next
                    ElseIf lRow.IsTwitter Then
                        For Each row In lRow.TwitterAccounts
                            row.Value = ""
                        Next
                    End If
                End If
            Next
        Else
            ' We're out of the region so we have to show "-" for all channels that don't have further
            ' metadata information after the cursor.
            Dim lCopy = mMetadataRows.ToArray.ToList
            ' Rows are walked from last to first over a copied list. Each row is reset first and
            ' then overwritten only if a matching event is found.
            For index = lCopy.Count - 1 To 0 Step -1
                Dim lRow = lCopy(index)
                ' Set all metadata to "-" and let the logic below change this if it finds a value to display 
                ' for the given row.
                lRow.Value = "-"
                ' Hardware lines start OFF and are switched ON one by one below, so a line with no
                ' covering event stays OFF.
                If lRow.IsHardware Then
                    For Each row In lRow.HardwareLines
                        row.Value = "OFF"
                    Next
                Else
                    If lRow.IsTwitter Then
                        For Each row In lRow.TwitterAccounts
                            row.Value = ""
                        Next
                    End If
                End If

                ' Look for the metadata that is current at the cursor.
                ' Make sure we also check for identical timestamps - this will effectively select the LAST metadata
                ' recorded in Event table for that same timestamp.
                If mView.Events IsNot Nothing Then
                    ' Reversing before a stable descending sort on StartTime makes rows that share
                    ' a StartTime come out in reverse table order. Example: rows A and B both
                    ' start at 10:00 and B comes after A in the table, so B is checked first.
                    For Each lRow2 As DataRow In
                        From dr In mView.Events.Rows.Cast(Of Object).Select(Function(dr) CType(dr, DataRow)).Reverse()
                            Order By dr.Item("StartTime") Descending
                        ' Only events whose Type and SubType both equal this metadata row's are
                        ' considered.
                        If lRow2.Item("Type") = lRow.Type AndAlso
                            lRow2.Item("SubType") = lRow.SubType Then
                            Dim lDescription As String
                            ' "Title by Artist" is shown only when both fields are non-empty;
                            ' otherwise the plain Description is used.
                            If lRow2.Item("Title") & "" > "" AndAlso lRow2.Item("Artist") & "" > "" Then
                                lDescription = String.Format("{0} by {1}", lRow2.Item("Title"), lRow2.Item("Artist"))
                            Else
                                lDescription = lRow2.Item("Description").ToString
                            End If
                            ' Line breaks are stripped so the value stays on a single line in the
                            ' panel and its tooltip.
                            lDescription = lDescription.Replace(Environment.NewLine, "")
                            Dim lStartTime As String = lRow2.Item("StartTime")
                            Dim lEndTime As Date
                            ' A null EndTime marks an event that is still open, so MaxValue makes
                            ' it cover every cursor position after its start.
                            If IsDBNull(lRow2.Item("EndTime")) = True Then
                                lEndTime = DateTime.MaxValue
                            Else
                                lEndTime = lRow2.Item("EndTime")
                                ' The end time is converted to local time so it can be compared
                                ' with CursorPosition; the start time gets the same conversion in
                                ' the comparison below.
                                lEndTime = lEndTime.ToLocalTime
                            End If
                            ' Now we have start/end time of the metadata event. For each subtype, there may be a separate
                            ' actual value shown.
                            If CType(lStartTime, Date).ToLocalTime <= mView.CursorPosition AndAlso
                                lEndTime >= mView.CursorPosition Then
                                ' The cursor lies inside the event's inclusive span here. Hardware
                                ' events switch on a matching line, and other subtypes set the row
                                ' text.
                                If lRow2.Item("Type") = [Event].EventTypeEnum.Hardware Then
                                    ' Set the corresponding line of the hardware row.
                                    For Each subrow In lRow.HardwareLines
                                        ' Each hardware event lights only the first line with a
                                        ' matching Source. The event loop continues afterwards, so
                                        ' overlapping hardware events can each turn on their own
                                        ' line.
                                        If subrow.Source = lRow2.Item("Source") Then
                                            subrow.Value = "ON"
                                            Exit For
                                        End If
                                    Next
                                Else
                                    Select Case lRow2.Item("SubType")
                                        ' We group tweets in a different manner as they contain metadata
                                        ' from different senders and different times and we need to filter
                                        ' only the messages for the current account, but only the last one.
                                        ' This may return no value at all.
                                        Case [Event].EventSubTypeEnum.Twitter
                                            If lEndTime <= mView.CursorPosition Then
                                                For Each lTweet In lTweets
                                                    If lDescription.ToLower.StartsWith(lTweet.Account.ToLower) AndAlso
                                                        CType(lTweet.Timestamp, Date) <= lEndTime Then
                                                        lTweet.Timestamp = lEndTime
                                                        lTweet.TweetText = lDescription
                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                        ' Exit For leaves the event loop, so the first covering
                                        ' event in descending StartTime order wins, which is the
                                        ' most recently started one. Example: X starts at 10:00
                                        ' with no end, and Y runs 10:05 to 10:10. At cursor 10:07,
                                        ' Y is met first and shown. At 10:12, Y no longer covers
                                        ' the cursor, so X's text is shown.
                                        Case Else
                                            ' Set the text.
                                            lRow.Value = lDescription
                                            Exit For
                                    End Select
                                End If
                            Else
                                ' Events that do not cover the cursor matter only for Twitter,
                                ' where the latest finished tweet per account is kept.
                                Select Case CType(lRow2.Item("SubType"), [Event].EventSubTypeEnum)
                                    ' We group tweets in a different manner as they contain metadata
                                    ' from different senders and different times and we need to filter
                                    ' only the messages for the current account, but only the last one.
                                    ' This may return no value at all.
                                    Case [Event].EventSubTypeEnum.Twitter
                                        If lEndTime <= mView.CursorPosition Then
                                            ' We are interested in the events that end before the cursor.
                                            For Each lTweet In lTweets
                                                ' An account matches by a case-insensitive prefix
                                                ' test on the description. A slot is overwritten
                                                ' only by an event ending no earlier than the one it
                                                ' holds, which is needed because events arrive
                                                ' sorted by start time, not end time. Exit For stops
                                                ' at the first matching slot.
                                                If lDescription.ToLower.StartsWith(lTweet.Account.ToLower) AndAlso
                                                    CType(lTweet.Timestamp, Date) <= lEndTime Then
                                                    lTweet.Timestamp = lEndTime
                                                    lTweet.TweetText = lDescription
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                End Select
                            End If
                        End If
                    Next
                End If
            Next
        End If
        ' Rendering follows the original mMetadataRows order, regardless of the reverse walk used
        ' above.
        For Each lRow In mMetadataRows
            ' ToolTip mirrors the resolved value, so it is set before any row helper receives the
            ' row.
            lRow.ToolTip = lRow.Value
            If lRow.IsHardware = True Then
                ' Hardware rows get a full section built from three icons plus the row itself,
                ' including its per-line ON/OFF values.
                mMetadataHtml &= AddHardwareSectionHtml(
                    "data:image/gif;base64,R0lGODlhEAAQAPcAAAAAAP///8TBwt7a3KelptLQ0bm3uOHc3/Pw8tnW2Pfz9vDs79PP0tPO0tLN0erl6ebg5dHK0Pf199jW2NbU1m5tbvPy8+rp6piXmGpna2ZmZ0hKTCkvL0RJSVtfX2VmZu7v75ucnDM8ORgkHxklICQvKiEvKEFJRXFzchsrIhYpHRYqHSA3KFteXAgfDyA2JzFGNxoyIBQ0Gx0+Ixs5ISA+JiZJLCM/KDhXPV5qYBhKHxxKIx5KJE5dUJeemAY6DA1FFBlTIBpQIBxVI4yVjX+HgBpfIBREGRlUHxpTICVlKyBQJSdfLDJnN0xuT1BmUlFlU4yfjlBbUV5pXxBXFhZvHRdwHRZsHBVhGhlpHxlfHh5dIiZuKzx1QFJ+VVJ9VVNyVVx4XoqnjImhi46djxN+GRaBGxd+HBd9HRVuGhdwHB6NIxtzHxtvICF3JiyDMC+IM02EUE6FUUh6Sk2AT1WCV01wT3GJclprW3iOeZOnlBSaGCChJCCVJC6pMi+qMyqWLiuSLziPO0d7SWWCZnmGeZilmH1/fc7Qzs3Pzdna2be4t4KDgrm6t6enpWNjYsTEw5CPjXV0c5+endTT0svKycPCwZ+cnNXS0ru5ubCuruzr6+no6N3c3MjHx8fGxsC/v7e2tvPz897e3sXFxaCgoHNzc////w" & New String("A"c, 347) & "CH5BAEAAKcALAAAAAAQABAAAAjaAE8JHEiwoMGDBS1cenQo0iRNoCpR6sRpkyiBEoq4UEFixAkNHzJUMFVqlEAFeYAMMROkSR0vcb44ITNBIIJCMmrs4QEjx5Q/cuzoSSBwwZ0lWs5ksQEFjB86TwxREPiA0JYrRqwI6TJI0BwpPgoIhBAmDZsdasqsCQQHUB8xEQQewIMFzQsWJtq8wcFHSZQGAgf0+EFFB5IkVdww4XKDCAOBmCS12CCiRIoVMWjMODLGgcALjhp9ykQAAyMUHjpwCCFAoChRIBQhSuTJEiRSnhaFMoCwt2+DAQEAOw==",
                    "data:image/gif;base64,R0lGODlhEAAQAPcAAAAAAP///8TBwt7a3KelptLQ0bm3uOHc3/Pw8tnW2Pfz9vDs79PP0tPO0tLN0erl6ebg5dHK0Pf199jW2NbU1m5tbvPy8+rp6piXmGpna2ZmZ0hKTCkvL0RJSVtfX2VmZu7v75ucnDM8ORgkHxklICQvKiEvKEFJRXFzchsrIhYpHRYqHSA3KFteXAgfDyA2JzFGNxoyIBQ0Gx0+Ixs5ISA+JiZJLCM/KDhXPV5qYBhKHxxKIx5KJE5dUJeemAY6DA1FFBlTIBpQIBxVI4yVjX+HgBpfIBREGRlUHxpTICVlKyBQJSdfLDJnN0xuT1BmUlFlU4yfjlBbUV5pXxBXFhZvHRdwHRZsHBVhGhlpHxlfHh5dIiZuKzx1QFJ+VVJ9VVNyVVx4XoqnjImhi46djxN+GRaBGxd+HBd9HRVuGhdwHB6NIxtzHxtvICF3JiyDMC+IM02EUE6FUUh6Sk2AT1WCV01wT3GJclprW3iOeZOnlBSaGCChJCCVJC6pMi+qMyqWLiuSLziPO0d7SWWCZnmGeZilmH1/fc7Qzs3Pzdna2be4t4KDgrm6t6enpWNjYsTEw5CPjXV0c5+endTT0svKycPCwZ+cnNXS0ru5ubCuruzr6+no6N3c3MjHx8fGxsC/v7e2tvPz897e3sXFxaCgoHNzc////w" & New String("A"c, 347) & "CH5BAEAAKcALAAAAAAQABAAAAjaAE8JHEiwoMGDBS1cenQo0iRNoCpR6sRpkyiBEoq4UEFixAkNHzJUMFVqlEAFeYAMMROkSR0vcb44ITNBIIJCMmrs4QEjx5Q/cuzoSSBwwZ0lWs5ksQEFjB86TwxREPiA0JYrRqwI6TJI0BwpPgoIhBAmDZsdasqsCQQHUB8xEQQewIMFzQsWJtq8wcFHSZQGAgf0+EFFB5IkVdww4XKDCAOBmCS12CCiRIoVMWjMODLGgcALjhp9ykQAAyMUHjpwCCFAoChRIBQhSuTJEiRSnhaFMoCwt2+DAQEAOw==",
                    "data:image/gif;base64,R0lGODlhEAAQAPcAAAAAACAgICcnJygoKCoqKiwsLC8vLzAwMDExMTQ0NDU1NTY2Njo6Ojw8PD09PT4+PkJCQkNDQ0REREdHR0hISElJSUpKSktLS0xMTFFRUVNTU1RUVFVVVVlZWVxcXF1dXV9fX2BgYGFhYWNjY2VlZWZmZmdnZ2hoaGlpaWpqamtra2xsbG1tbW5ubm9vb3BwcHJycnNzc3R0dHZ2dnd3d3h4eHl5eXp6en19fX9/f4CAgIGBgYKCgoSEhIeHh4qKio2NjZGRkZKSkpaWlpeXl5iYmJmZmZqampubm52dnZ6enp+fn6CgoKSkpKampq2trbW1tba2tri4uL6+vsDAwMHBwcLCwsPDw8XFxcbGxsnJycvLy83Nzc7Ozs/Pz9DQ0NHR0dLS0tTU1NXV1dbW1tnZ2dra2tvb293d3eDg4Obm5ufn5+jo6Ovr6+zs7O7u7vHx8fLy8vPz8/T09PX19Q" & New String("A"c, 551) & "CH5BAEAAP8ALAAAAAAQABAAAAjYAP8JHEiwoEGCBeMgGYEDSJInU7SEObOmjRyBdHoEIDBAQIUSJE6wgLEEjcA5Ph5caFHhw4wYNGKQIEJGIBweCBj0iCDBRAkhNU4wGSPQDQ8KGlZ4iBAihRAZIZiIEajmRoYPG0RMQOECR4sOSL4ITPMCxAimLGzkmMFDh5ItAtGU4KAiwQIDIWBk+NGhSBeBZjoowADhgoUQJjaEaBDEi0AwMj5ccICgAIEDChg8MMJFIBsnUrBIaTJkBwwQFhAcoSJQTpw3ZbpwyVLFypUsUaBEQci7t8GAADs=",
                    lRow)
            ElseIf lRow.IsTwitter = True Then
                ' The header is added on the first Twitter row only.
                If lHardwareHeaderWritten = False Then
                    mMetadataHtml &= AddTwitterHeaderHtml()
                    lHardwareHeaderWritten = True
                End If
                ' Every account of this row is rendered, including accounts with no tweet found, which
                ' still carry empty text.
                For Each lCaption In lRow.TwitterAccounts
                For Each lTweet In lTweets
                    ' Finds the slot seeded for this account; the key must match the one built
                    ' when the slots were seeded.
                    If lTweet.Account <> "@" & lCaption.Caption & ":" Then Continue For
                    mMetadataHtml &= AddTwitterSectionHtml(
                        "data:image/gif;base64,R0lGODlhEAAQAPcAAAAAAACs7QWt7Qqu7Q+w7hWy7hq07h217zC78DS88Dy/8UHB8UXC8UrE8k3F8lXH81nI817K82vO9G/Q9HLR9XnT9YbX9ozZ9pbc953f96Dg+Kfi+Kzk+bbm+bXm+rro+r3p+sXs+sfs+8nt+83u+9Dv+9Xx/Njy/OT2/en3/Q" & New String("A"c, 851) & "CH5BAEAAP8ALAAAAAAQABAAAAh1AP8JHEiwoEGCKTRkQEHwgkEQBAIEGFChgYkRASgUNCCxowINJyQi6CCwRMeOEAQu6HgggoSTEj/8I9EAps0AJAQWuHlywMAPEXkGeEAQggChIQhaEBrhIQObCQyOmDAAZoOCIxwcPYlgw0GBHjBg4PC17NeAADs=",
                        "data:image/gif;base64,R0lGODlhEAAQAPcAAAAAAACs7QWt7Qqu7Q+w7hWy7hq07h217zC78DS88Dy/8UHB8UXC8UrE8k3F8lXH81nI817K82vO9G/Q9HLR9XnT9YbX9ozZ9pbc953f96Dg+Kfi+Kzk+bbm+bXm+rro+r3p+sXs+sfs+8nt+83u+9Dv+9Xx/Njy/OT2/en3/Q" & New String("A"c, 851) & "CH5BAEAAP8ALAAAAAAQABAAAAh1AP8JHEiwoEGCKTRkQEHwgkEQBAIEGFChgYkRASgUNCCxowINJyQi6CCwRMeOEAQu6HgggoSTEj/8I9EAps0AJAQWuHlywMAPEXkGeEAQggChIQhaEBrhIQObCQyOmDAAZoOCIxwcPYlgw0GBHjBg4PC17NeAADs=",
                        "data:image/gif;base64,R0lGODlhEAAQAPcAAAAAAJ2dnZ6enp+fn6CgoKGhoaOjo6SkpKWlpaurq6ysrK+vr7GxsbKysrS0tLW1tbe3t7i4uLm5ubq6ur+/v8HBwcLCwsTExMnJyczMzM/Pz9DQ0NPT09TU1NXV1dfX19ra2t3d3d/f3+Dg4OTk5Obm5ufn5+jo6Ovr6+zs7PPz8/T09P///w" & New String("A"c, 839) & "CH5BAEAAP8ALAAAAAAQABAAAAiHAP8JHEiwoEGCKzpwUEEwg8ERBQQIGHDBAYoSAiwUPBBAQMcACzyk6JgghMATHSVKjPCPBYOPCCZQ+KhyxD8TDgLoVMmzowmBBlTuTOmRwEAREYnqXAqBoAShS1OSIIhhqcerAiY8bMBTogKDJSoQ+NjRQcESDwZc1Zngw0GBITRsAPG27tuAADs=",
                        lTweet)
                    ' Stops after the first slot with this key, so each caption renders at most
                    ' one section.
                    Exit For
                Next
                Next
            Else
                ' Rows that are neither hardware nor Twitter are rendered by type, and types not
                ' listed here add nothing to the page.
                Select Case lRow.Type
                    Case [Event].EventTypeEnum.Hardware
                        mMetadataHtml &= AddRowHtml(
                            "data:image/gif;base64,R0lGODlhEAAQAPcAAAAAAP///8TBwt7a3KelptLQ0bm3uOHc3/Pw8tnW2Pfz9vDs79PP0tPO0tLN0erl6ebg5dHK0Pf199jW2NbU1m5tbvPy8+rp6piXmGpna2ZmZ0hKTCkvL0RJSVtfX2VmZu7v75ucnDM8ORgkHxklICQvKiEvKEFJRXFzchsrIhYpHRYqHSA3KFteXAgfDyA2JzFGNxoyIBQ0Gx0+Ixs5ISA+JiZJLCM/KDhXPV5qYBhKHxxKIx5KJE5dUJeemAY6DA1FFBlTIBpQIBxVI4yVjX+HgBpfIBREGRlUHxpTICVlKyBQJSdfLDJnN0xuT1BmUlFlU4yfjlBbUV5pXxBXFhZvHRdwHRZsHBVhGhlpHxlfHh5dIiZuKzx1QFJ+VVJ9VVNyVVx4XoqnjImhi46djxN+GRaBGxd+HBd9HRVuGhdwHB6NIxtzHxtvICF3JiyDMC+IM02EUE6FUUh6Sk2AT1WCV01wT3GJclprW3iOeZOnlBSaGCChJCCVJC6pMi+qMyqWLiuSLziPO0d7SWWCZnmGeZilmH1/fc7Qzs3Pzdna2be4t4KDgrm6t6enpWNjYsTEw5CPjXV0c5+endTT0svKycPCwZ+cnNXS0ru5ubCuruzr6+no6N3c3MjHx8fGxsC/v7e2tvPz897e3sXFxaCgoHNzc////w" & New String("A"c, 347) & "CH5BAEAAKcALAAAAAAQABAAAAjaAE8JHEiwoMGDBS1cenQo0iRNoCpR6sRpkyiBEoq4UEFixAkNHzJUMFVqlEAFeYAMMROkSR0vcb44ITNBIIJCMmrs4QEjx5Q/cuzoSSBwwZ0lWs5ksQEFjB86TwxREPiA0JYrRqwI6TJI0BwpPgoIhBAmDZsdasqsCQQHUB8xEQQewIMFzQsWJtq8wcFHSZQGAgf0+EFFB5IkVdww4XKDCAOBmCS12CCiRIoVMWjMODLGgcALjhp9ykQAAyMUHjpwCCFAoChRIBQhSuTJEiRSnhaFMoCwt2+DAQEAOw==",
                            lRow.Caption, lRow.Value, lRow.ToolTip)
                    Case [Event].EventTypeEnum.ReadText
                        ' Within ReadText, only the Weather and ShowSting subtypes produce a row;
                        ' other subtypes are left out.
                        Select Case lRow.SubType
                            Case [Event].EventSubTypeEnum.Weather
                                mMetadataHtml &= AddRowHtml(
                                    "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAABAAAAAQCAYAAAAf8/9hAAAABGdBTUEAALGPC/xhBQAAAAlwSFlzAAAOwgAADsIBFShKgAAAABZ0RVh0U29mdHdhcmUAcGFpbnQubmV0IDQuMDvo9WkAAAEdSURBVDhP7VCxioNAFFxBsLdPoZU2goQURkRQsLdIIzap0uYX7G39B2slhYEQrJTkB8SQtIrJB6TKHLt3J+RCymuOGxje7O684e0j//hl3O93fMn3uN1uqOt6ZN/3Y9N6vcbxeGTn0+mEqqpGXq/XT1+aplSM5HkeURThfD5DEAR4nseMYRg++URRxDAMeAn4puu6o97v9/gZwHEcmqZ5H7BarbBcLpmez+cvAYvFAo/HAyTPcziOg9lsBtM0Yds203Ec43A4wPd9qKqKIAhgGAZ0XYdlWZhOp9jtdiCbzQayLLNLapxMJkiShI3Xti2yLIMkSdA0jQVTj6IorNLFkq7rUBQF43a7xeVyoSM+oSxL9ka3Tysl+/9fACEfLDHgjLW4mBoAAAAASUVORK5CYII=",
                                    lRow.Caption, lRow.Value, lRow.ToolTip)
                            Case [Event].EventSubTypeEnum.ShowSting
                                mMetadataHtml &= AddRowHtml(
                                    "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAABAAAAAQCAYAAAAf8/9hAAAAd0lEQVQ4T2NkoBAwUqifAW6AwtQvCYyM/+cTY+D//4yJD7J5FoDUwg1QnPb5PzGaYWruZ/GC9eI1QBqihuEpFrOJMmC5PyfYgMiN3zEcR5QBFLug1podbHPz0Z/kuYBiLwy8AfjSBVGxQJIBFCdlUpIxslqKcyMAqZFNEdBD65UAAAAASUVORK5CYII=",
                                    lRow.Caption, lRow.Value, lRow.ToolTip)
                        End Select
                    ' Silence rows use their own row helper.
                    Case [Event].EventTypeEnum.Silence
                        mMetadataHtml &= AddSilenceRowHtml(
                            "data:image/gif;base64,R0lGODlhEAAQAKIAAAA9jQBXtsLa9ABn0ECN3P8AAP///wAAACH5BAEAAAYALAAAAAAQABAAAANFaLrc/tCQEVeZlInSShmZoHgLEQxeNmyXaAwASBrs68IgynniquA5z6d3iwU9BKLCdDSQBEnGZMbydT6MWfaSsXAq4HACADs=",
                            lRow.Caption, lRow.Value, lRow.ToolTip)
                End Select
            End If
        Next lRow
        ' The timestamp is recorded only after a full render, so skipped calls do not push back
        ' the next allowed refresh.
        tsLast = Now
        ' Closes the outer div opened when the markup was reset.
        mMetadataHtml &= "</div>"
        ' Called only once the markup is complete.
        FinaliseHtml()
    End Sub
End Class
