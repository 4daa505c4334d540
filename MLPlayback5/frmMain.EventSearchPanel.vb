' Runs the event search panel of the main form, on the UI thread except for the nudge timer tick,
' which runs on a timer thread. Mouse presses on the events list set a drag flag or open a context
' menu fitted to the selection, and focus changes move a highlight frame around the active search
' control. Combo choices enable dependent controls, and selected events become compilation rows
' padded by pre/post-roll, capped at a maximum length and rounded up to whole seconds. Data rows
' are turned into list items, tested against checked filter nodes and clipped to the viewport.
' Cursor, day, log and nudge actions act on the shared mView model.
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.MLCore5
Imports Microsoft.Win32
Imports Xceed.Wpf.Toolkit.DoubleUpDown

Partial Public Class frmMain
    Inherits Form
    Implements IMessageFilter


#Region "Events"


    Private Sub lvwEvents_MouseDown(sender As Object, e As MouseEventArgs) Handles lvwEvents.MouseDown
        ' The location is recorded for every button, even when the press misses all items.
        mLastListviewMouseEvent = e.Location

        If e.Button = Windows.Forms.MouseButtons.Left Then
            Dim lvHit As ListViewHitTestInfo = lvwEvents.HitTest(e.Location)
            If lvHit.Item IsNot Nothing Then
                Dim plEvent As PlaybackEvent = TryCast(lvHit.Item.Tag, PlaybackEvent)

                ' The drag flag is set only when a left press lands on an item; a press on empty
                ' space leaves it as it was.
                mbSearchStartDrag = True
            End If
        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            Dim lvHit As ListViewHitTestInfo = lvwEvents.HitTest(e.Location)

            ' The context menu opens only when the right-click hits an item.
            If lvHit.Item IsNot Nothing Then
                ' Select is offered only when exactly one item is selected.
                mnuMetadataSelect.Enabled = (lvwEvents.SelectedItems IsNot Nothing AndAlso lvwEvents.SelectedItems.Count = 1)

                ' The open-link entry, its separator and its tag are reset each time the menu
                ' opens, so nothing carries over from an earlier opening.
                mnuMetadataOpenLink.Visible = False
                mnuMetadataSeparatorOpenLink.Visible = False
                mnuMetadataOpenLink.Tag = ""

                mnuMetadataCopyDescription.Text = If(lvwEvents.SelectedItems.Count = 1, _
                                                                "Copy Description",
                                                                "Copy Descriptions")

                If lvwEvents.SelectedItems.Count = 1 Then

                    ' With one item selected, the caption names the event under the cursor
                    ' (lvHit.Item); an item whose Tag is not a PlaybackEvent disables Export.
                    Dim lvItem As ListViewItem = lvHit.Item
                    Dim plEvent As PlaybackEvent = TryCast(lvItem.Tag, PlaybackEvent)
                    If plEvent IsNot Nothing Then
                        ' The event text in the export caption is cut to EXPORT_CAPTION_MAX_LENGTH
                        ' characters.
                        mnuMetadataExport.Text = "Export " & Strings.Left(plEvent.DisplayText, EXPORT_CAPTION_MAX_LENGTH) & "..."
                        mnuMetadataExport.Enabled = True
                    Else
                        mnuMetadataExport.Enabled = False
                    End If
                Else
                    mnuMetadataExport.Text = "Export selected items"
                    mnuMetadataExport.Enabled = True
                End If

                ' The menu's Tag records which list view it was opened from.
                cmsMetadataItem.Tag = lvwEvents
                ' The hit location is client-relative, so it is converted to screen coordinates
                ' for Show.
                cmsMetadataItem.Show(lvwEvents.PointToScreen(e.Location))
            End If
        End If
    End Sub

    Private Sub LogSelected(sender As Object, e As EventArgs)
        ' The sender is expected to be a Button whose Tag holds a LogConnectionInfo.
        Dim newLog As LogConnectionInfo = CType(TryCast(sender, Button).Tag, LogConnectionInfo)
        ' A log is loaded when none is current or its GUID differs, so choosing the log already
        ' open does nothing.
        If (newLog IsNot Nothing) AndAlso (mView.CurrentLog Is Nothing OrElse Not Object.Equals(mView.CurrentLog.GUID, newLog.GUID)) Then
            ' Invoke runs the async lambda on the UI thread and returns once it reaches its first
            ' Await, so LoadLog may still be running after this handler ends.
            Me.Invoke(Async Sub() Await mView.LoadLog(newLog))
        End If
    End Sub

    Private Sub cboDateRange_GotFocus(sender As Object, e As EventArgs) _
        Handles cboDateRange.GotFocus
        ' GotFocus and LostFocus both call the same helper, which decides from ContainsFocus
        ' whether to show or hide the frame.
        ShowSearchControlBorderPanel(CType(sender, Control))
    End Sub

    Private Sub cboDateRange_LostFocus(sender As Object, e As EventArgs) _
        Handles cboDateRange.LostFocus
        ShowSearchControlBorderPanel(CType(sender, Control))
    End Sub

    ''' <summary>
    ''' Frames the control by placing pnlSearchControlActive 2 pixels outside each edge: a control
    ''' at (100, 50) sized 120 x 21 gives a panel at (98, 48) sized 124 x 25. Left and Top are
    ''' copied as they are, so the frame lines up only when the panel and the control share a
    ''' parent. The panel is hidden while its four bounds change and shown again once they are all
    ''' set.
    ''' </summary>
    Private Sub ShowSearchControlBorderPanel(ByRef ctl As Control)
        If ctl.ContainsFocus Then
            With Me.pnlSearchControlActive
                .Visible = False
                .Left = ctl.Left - 2
                .Top = ctl.Top - 2
                .Width = ctl.Width + 4
                .Height = ctl.Height + 4
                .Visible = True
            End With
        Else
            ' On LostFocus the control no longer contains focus, so this branch hides the frame.
            Me.pnlSearchControlActive.Visible = False
        End If
    End Sub
    Private Sub cboDateRange_SelectionChangeCommitted(sender As Object, e As EventArgs) _
        Handles cboDateRange.SelectionChangeCommitted

        ' Items are tuples of a DateSearchTypeEnum and its text; any other item leaves every
        ' enabled state as it was.
        Dim item As Tuple(Of DateSearchTypeEnum, String) = TryCast(cboDateRange.SelectedItem,
                                                                    Tuple(Of DateSearchTypeEnum, String))
        If item IsNot Nothing Then
            ' Only Custom enables the from/to dates; each time picker also needs its checkbox
            ' ticked. For example, Custom with chkBetween unticked enables dtSearchStart but
            ' leaves dtEventStartTime disabled.
            Dim custom As Boolean = item.Item1 = DateSearchTypeEnum.Custom
            dtSearchStart.Enabled = custom
            lblDateRangeFrom.Enabled = custom
            chkBetween.Enabled = custom
            dtEventStartTime.Enabled = custom AndAlso chkBetween.Checked

            dtSearchEnd.Enabled = custom
            lblDateRangeTo.Enabled = custom
            chkAnd.Enabled = custom
            dtEventEndTime.Enabled = custom AndAlso chkAnd.Checked
        End If

    End Sub
    Private Sub txtEventSearch_GotFocus(sender As Object, e As EventArgs) _
        Handles txtEventSearch.GotFocus

        ShowSearchControlBorderPanel(CType(sender, Control))

        ' SelectAll is posted so it runs after the current focus and mouse handling finishes; if
        ' it ran directly here, the caret placed by the click that gave focus would replace the
        ' selection.
        Me.BeginInvoke(New Action(Sub()
                                      Me.txtEventSearch.SelectAll()
                                  End Sub))
    End Sub

    Private Sub txtEventSearch_KeyUp(sender As Object, e As KeyEventArgs) _
        Handles txtEventSearch.KeyUp

        ' Enter in the search box runs the same code as the Search button, on key release.
        If e.KeyCode = Keys.Enter Then
            cmdSearch_Click(sender, EventArgs.Empty)
        End If
    End Sub

    Private Sub cboEventType_GotFocus(sender As Object, e As EventArgs) _
        Handles cboEventType.GotFocus
        ShowSearchControlBorderPanel(CType(sender, Control))
    End Sub

    Private Sub cboEventType_LostFocus(sender As Object, e As EventArgs) _
        Handles cboEventType.LostFocus
        ShowSearchControlBorderPanel(CType(sender, Control))
    End Sub

    Private Sub cboEventType_SelectionChangeCommitted(sender As Object, e As EventArgs) _
        Handles cboEventType.SelectionChangeCommitted

        Dim item As Tuple(Of Integer, String) = TryCast(cboEventType.SelectedItem,
                                                        Tuple(Of Integer, String))
        If item IsNot Nothing Then
            ' Only the event type whose Item1 is 1 has subtypes; it rebinds the subtype list every
            ' time it is chosen.
            If item.Item1 = 1 Then
                Me.cboEventSubType.DataSource = mView.SubEventTypes
                cboEventSubType.ValueMember = "Item1"
                cboEventSubType.DisplayMember = "Item2"
                ' Selecting index 0 needs mView.SubEventTypes to hold at least one entry.
                cboEventSubType.SelectedIndex = 0
                cboEventSubType.Enabled = True
                lblEventSubType.Enabled = True
            Else
                ' Index -1 clears the subtype choice whenever subtypes do not apply.
                Me.cboEventSubType.SelectedIndex = -1
                cboEventSubType.Enabled = False
                lblEventSubType.Enabled = False
            End If
        Else
            Me.cboEventSubType.SelectedIndex = -1
            cboEventSubType.Enabled = False
            lblEventSubType.Enabled = False
        End If

        'Seems like an odd place for this code, but it's the best.
        mLastSearchEventType = CType(cboEventType.SelectedItem, Tuple(Of Integer, String)).Item1
    End Sub

    Private Sub cmdPlay_Click(sender As Object, e As EventArgs) _
        Handles cmdPlay.Click

        ' One button toggles playback: it stops while playing and plays in any other state.
        If mView.PlayState = UIViewModel.PlayStateEnum.Playing Then
            mView.[Stop]()
        Else
            mView.Play()
        End If

    End Sub

    Private Sub cmdClearSearch_Click(sender As Object, e As EventArgs) _
        Handles cmdClearSearch.Click

        With Me.lvwEvents
            .Cursor = Cursors.WaitCursor
            ' BeginUpdate/EndUpdate stop repainting while the list is cleared.
            .BeginUpdate()
            .Items.Clear()
            .EndUpdate()
            .Cursor = Cursors.Default
        End With

        ' The count label is reset here, before the view model's search state is cleared.
        Me.lblSearching.Text = "0 events"
        mView.ClearSearch()
    End Sub

    Private Sub cmdAddtoCompilation_Click(sender As Object, e As EventArgs) _
        Handles cmdAddtoCompilation.Click
        DebugEnter()
        Me.Cursor = Cursors.WaitCursor
        ' Each selected event is handled on its own, so one refused event does not stop the rest
        ' from being added.
        For Each item As ListViewItem In lvwEvents.SelectedItems
            Dim evt As PlaybackEvent = TryCast(item.Tag, PlaybackEvent)
            If evt IsNot Nothing AndAlso Not evt.EndTime.HasValue Then
                ' As for the other ways of adding, an event with no end time is refused with a
                ' message and the rest of the selection is still added.
                MsgBox($"You cannot add '{evt.DisplayText}' to the compilation as it does not have an end time.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
            ElseIf evt IsNot Nothing Then
                ' The same pre/post-roll is taken off the start and added to the end. An event
                ' from 10:00:00 to 10:05:00 with a 30 s offset gives 09:59:30 to 10:05:30, a
                ' length of 6 minutes.
                Dim offset As TimeSpan = GetPrePostRollTime(CType(evt.Type, [Event].EventTypeEnum), CType(evt.SubType, [Event].EventSubTypeEnum))

                Dim culture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
                Dim startTime As DateTime = evt.StartTime - offset
                Dim endTime As DateTime = evt.EndTime.Value + offset

                Dim length As TimeSpan = endTime - startTime
                ' Duration makes the length positive before it is compared with
                ' MaximumExportTimeMinutes.
                If length.Duration.TotalMinutes > MaximumExportTimeMinutes Then
                    ' In the format, {0} is the line break, {1} the maximum length and {2} the
                    ' event's padded length.
                    MsgBox(String.Format("This event's length of {2} exceeds the maximum supported length of {1}.{0}{0}Only the first {1} has been added to the compilation.",
                                         Environment.NewLine,
                                         TimeSpan.FromMinutes(MaximumExportTimeMinutes).ToString,
                                         length.ToString),
                           MsgBoxStyle.Exclamation,
                           My.Application.Info.Title)

                    ' The end is cut to the start plus the maximum, so with a 60-minute limit a
                    ' 09:59:30 start ends at 10:59:30. The cut end is also written to the event's
                    ' EndTime.
                    endTime = startTime.Add(TimeSpan.FromMinutes(MaximumExportTimeMinutes))
                    evt.EndTime = endTime
                    item.Tag = evt
                End If
                length = endTime - startTime

                ' Rounds the displayed length up to a whole second. A length of 5:00.4 leaves a
                ' remainder of 4,000,000 ticks, so 6,000,000 ticks are added, giving 5:01. An
                ' exact length is unchanged, and startTime and endTime keep their unrounded
                ' values.
                Dim ticks As Int64 = length.Ticks Mod TimeSpan.TicksPerSecond
                If ticks > 0 Then
                    ticks = TimeSpan.TicksPerSecond - ticks
                    length = TimeSpan.FromTicks(length.Ticks + ticks)
                End If

                ' Start and end are shown as the event holds them, with a short date and 24-hour
                ' time.
                Dim li As ListViewItem = lvwCompilation.Items.Add(String.Concat(startTime.ToShortDateString,
                                                                                " ",
                                                                                startTime.ToString("HH\:mm\:ss")))
                li.SubItems.Add(String.Concat(endTime.ToShortDateString,
                                              " ",
                                              endTime.ToString("HH\:mm\:ss")))
                ' The hh format shows only the hours part of the TimeSpan, so the column reads
                ' fully only for lengths under one day.
                li.SubItems.Add(length.ToString("hh\:mm\:ss"))
                li.SubItems.Add(evt.DisplayText)
                ' The Tag carries the current log and the unrounded start and end, not the rounded
                ' length shown.
                li.Tag = New CompilationTimeRange(mView.CurrentLog, startTime, endTime, evt.DisplayText)
            End If
        Next
        ' These updates run after the loop even when nothing was added, so the compilation panel
        ' is shown anyway.
        mView.CompilationHasItems = lvwCompilation.Items.Count <> 0
        mView.ShowCompilationPanel = True
        MetadataCompilationPanelsDisplay()
        EnableCompilationButtons()
        Me.Cursor = Cursors.Default
        DebugExit()
    End Sub

    Private Sub dtEventStartTime_GotFocus(sender As Object, e As EventArgs) _
        Handles dtEventStartTime.GotFocus

        ShowSearchControlBorderPanel(CType(sender, Control))
    End Sub

    Private Sub dtEventStartTime_LostFocus(sender As Object, e As EventArgs) _
        Handles dtEventStartTime.LostFocus

        ShowSearchControlBorderPanel(CType(sender, Control))
    End Sub

    Private Sub dtEventEndTime_GotFocus(sender As Object, e As EventArgs) _
        Handles dtEventEndTime.GotFocus

        ShowSearchControlBorderPanel(CType(sender, Control))
    End Sub

    Private Sub dtEventEndTime_LostFocus(sender As Object, e As EventArgs) _
        Handles dtEventEndTime.LostFocus

        ShowSearchControlBorderPanel(CType(sender, Control))
    End Sub

    Private Sub cboEventSubType_GotFocus(sender As Object, e As EventArgs) _
        Handles cboEventSubType.GotFocus

        ShowSearchControlBorderPanel(CType(sender, Control))
    End Sub

    Private Sub cboEventSubType_LostFocus(sender As Object, e As EventArgs) _
        Handles cboEventSubType.LostFocus

        ShowSearchControlBorderPanel(CType(sender, Control))
    End Sub

    Private Sub txtEventSearch_LostFocus(sender As Object, e As EventArgs) _
        Handles txtEventSearch.LostFocus

        ShowSearchControlBorderPanel(CType(sender, Control))
    End Sub

    Private Sub lvwEvents_SelectedIndexChanged(sender As Object, e As EventArgs) _
        Handles lvwEvents.SelectedIndexChanged

        ' Adding to the compilation is enabled whenever one or more events are selected.
        Me.cmdAddtoCompilation.Enabled = (Me.lvwEvents.SelectedItems IsNot Nothing AndAlso Me.lvwEvents.SelectedItems.Count > 0)
    End Sub
#End Region

#Region "Support Methods"

    Private Sub cmdZoomIn_Click(sender As Object, e As EventArgs)
        mView.ZoomIn()
    End Sub

    Private Sub cmdZoomOut_Click(sender As Object, e As EventArgs)
        mView.ZoomOut()
    End Sub

    Private Sub mView_LevelChanged(sender As Object, e As IPlaybackEngine.LevelsChangedEventArgs) _
        Handles mView.LevelChanged
        ' Each meter is set straight from the level in the event arguments.
        ctlPeakLeft.Value = e.LeftLevel
        ctlPeakRight.Value = e.RightLevel
    End Sub


    ''' <summary>
    ''' Walks the tree depth first. A checked node is added and its children are skipped; an
    ''' unchecked node is searched through. A checked parent with checked children yields only the
    ''' parent.
    ''' </summary>
    Private Sub GetSelectedMetadataIds(node As TreeNode, ByRef nodesList As List(Of TreeNode))
        If node.Checked Then
            nodesList.Add(node)
        Else
            For Each subnode As TreeNode In node.Nodes
                GetSelectedMetadataIds(subnode, nodesList)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns True at the first filter node that matches the row; nodes whose Tag is not a
    ''' LoggingEvent are ignored, and an empty list gives False.
    ''' </summary>
    Private Function EventIsInMetadataFilters(filters As List(Of TreeNode), dr As DataRow) As Boolean
        Dim result As Boolean = False
        Dim typeId As [Event].EventTypeEnum = CType(Val(dr("Type")),
                                                  [Event].EventTypeEnum)
        Dim subTypeId As [Event].EventSubTypeEnum = CType(Val(dr("SubType")),
                                                        [Event].EventSubTypeEnum)
        For Each treeItem As TreeNode In filters
            Dim evt As LoggingEvent = TryCast(treeItem.Tag, LoggingEvent)
            If evt IsNot Nothing Then
                Select Case evt.Type
                    ' The <All> node matches every row.
                    Case -1 '<All>
                        result = True
                        Exit For
                    Case MLCore5.Event.EventTypeEnum.DeviceStatus
                        ' A DeviceStatus node for All matches only device-status rows whose
                        ' subtype is 0. A node for a specific subtype is compared with the row's
                        ' Source column, not its SubType.
                        If evt.SubType = MLCore5.Event.EventSubTypeEnum.All Then
                            If typeId = evt.Type AndAlso subTypeId = 0 Then
                                result = True
                                Exit For
                            End If
                        ElseIf dr("Source") = evt.SubType Then
                            result = True
                            Exit For
                        End If
                    Case MLCore5.Event.EventTypeEnum.Metadata
                        ' Among Metadata nodes, All matches any metadata row, the tag subtype
                        ' matches by description prefix, and any other subtype needs both type and
                        ' subtype to be equal.
                        If evt.SubType = MLCore5.Event.EventSubTypeEnum.All AndAlso typeId = evt.Type Then
                            result = True
                            Exit For
                        ElseIf evt.SubType = TWITTER_TAG_ID Then
                            ' The node text loses its first character and is matched without
                            ' regard to case: a node titled "#news" matches descriptions starting
                            ' with "@news: ".
                            result = dr("Description").ToString.ToLower.StartsWith("@" & treeItem.Text.ToLower.Substring(1) & ": ")
                            If result Then
                                Exit For
                            End If
                        ElseIf typeId = evt.Type AndAlso subTypeId = evt.SubType Then
                            result = True
                            Exit For
                        End If
                    Case MLCore5.Event.EventTypeEnum.Silence
                        ' Silence nodes match on type alone, whatever the subtype.
                        If typeId = evt.Type Then
                            result = True
                            Exit For
                        End If
                End Select
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Builds a four-column item (type, start, end, description) for a row. When IsCurrentView is
    ''' True it returns Nothing for rows outside the current viewport.
    ''' </summary>
    Private Function MetadataListViewItemFromDataRow(ByRef dr As DataRow,
                                                     IsCurrentView As Boolean) _
                                                     As ListViewItem
        Dim type As String = ""
        Dim imageIndex As Integer = -1
        Dim newItem As New ListViewItem

        Dim typeID As [Event].EventTypeEnum = CType(Val(dr("Type")),
                                                  [Event].EventTypeEnum)
        Dim subTypeId As [Event].EventSubTypeEnum = CType(Val(dr("SubType")),
                                                        [Event].EventSubTypeEnum)

        Dim start_time As DateTime = CType(dr("StartTime"), DateTime)
        imageIndex = -1
        ' The type text and icon come from the row's type. Unknown types get empty text and no
        ' icon; metadata subtypes other than the four listed get their description but no icon.
        Select Case typeID
            Case [Event].EventTypeEnum.DeviceStatus
                type = "Hardware"
                imageIndex = 1

            Case [Event].EventTypeEnum.Metadata
                type = [Event].DescriptionFromSubType(subTypeId)

                Select Case subTypeId
                    Case [Event].EventSubTypeEnum.DLLDependencies
                        imageIndex = 4
                    Case [Event].EventSubTypeEnum.ApplicationStartup
                        imageIndex = 0
                    Case [Event].EventSubTypeEnum.SourceSwitch
                        imageIndex = 2
                    Case [Event].EventSubTypeEnum.MyriadLaunch
                        imageIndex = 5
                End Select

            Case [Event].EventTypeEnum.Silence
                type = "Silence"
                imageIndex = 3
        End Select

        ' An index of -1 means no icon, so the text-only constructor is used.
        If imageIndex > -1 Then
            newItem = New ListViewItem(type, imageIndex)
        Else
            newItem = New ListViewItem(type)
        End If

        newItem.Font = lvwMetadataViewport.Font
        ' Times are converted to local time and shown with the culture's short date and 24-hour
        ' time.
        newItem.SubItems.Add(start_time.ToLocalTime.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern &
                                                                    " HH\:mm\:ss"))

        ' A row with no end time gets an empty end column, which keeps the description in the
        ' fourth column.
        If IsDBNull(dr("EndTime")) Then
            newItem.SubItems.Add("")
        Else
            newItem.SubItems.Add(CType(dr("EndTime"),
                                       DateTime).ToLocalTime.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern &
                                                                    " HH\:mm\:ss"))
        End If

        ' Title and Artist are shown together only when both are present; otherwise the
        ' Description is shown.
        If Not IsDBNull(dr("Title")) AndAlso Not IsDBNull(dr("Artist")) Then
            newItem.SubItems.Add(String.Format("{0} by {1}",
                                               dr("Title"),
                                               dr("Artist")))
        Else
            newItem.SubItems.Add(dr("Description").ToString)
        End If

        newItem.Tag = dr

        ' Open events are kept when they start before the viewport end. Closed events are kept
        ' only when they overlap it (start before the end, end after the start). With a 08:00 to
        ' 09:00 viewport, 07:50 to 08:10 is kept, 09:00 to 09:05 and 07:00 to 08:00 are dropped,
        ' and an open event from 07:00 is kept.
        If IsCurrentView Then
            If IsDBNull(dr("EndTime")) Then
                If start_time.ToLocalTime >= mView.CurrentDay.Add(mView.ViewportEnd) Then
                    newItem = Nothing
                End If
            Else
                If start_time.ToLocalTime < mView.CurrentDay.Add(mView.ViewportEnd) Then
                    If CType(dr("EndTime"), DateTime).ToLocalTime > mView.CurrentDay.Add(mView.ViewportStart) Then
                        'Continue.
                    Else
                        newItem = Nothing
                    End If
                Else
                    newItem = Nothing
                End If
            End If
        End If

        Return newItem
    End Function

    ''' <summary>
    ''' Finds the row with the matching ID by a linear search and rewrites columns 1 to 3 in place;
    ''' with no match the item stays unchanged. The item needs the four-column layout built by
    ''' MetadataListViewItemFromDataRow.
    ''' </summary>
    Private Sub UpdateMetadataListViewItem(ByRef eventId As Integer,
                                           ByRef listItem As ListViewItem,
                                           ByRef rows As List(Of DataRow),
                                           ByRef lvw As ListView)
        Dim row As DataRow = Nothing
        For Each d As DataRow In rows
            If d("ID") = eventId Then
                row = d
                Exit For
            End If
        Next

        If row IsNot Nothing Then
            listItem.SubItems(1).Text = CType(row("StartTime"), Date).ToLocalTime.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern & " HH\:mm\:ss")

            If IsDBNull(row("EndTime")) Then
                listItem.SubItems(2).Text = ""
            Else
                listItem.SubItems(2).Text = CType(row("EndTime"), Date).ToLocalTime.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern & " HH\:mm\:ss")
            End If

            ' Unlike the builder above, this test treats an empty Title or Artist as missing, not
            ' only a null one.
            If (row("Title") & "") > "" AndAlso
            (row("Artist") & "") > "" Then
                listItem.SubItems(3).Text = String.Format("{0} by {1}",
                                                            row("Title"),
                                                            row("Artist"))
            Else
                listItem.SubItems(3).Text = row("Description").ToString
            End If
        End If
    End Sub


#End Region

#Region "Events Methods"
    ''' <summary>
    ''' Returns without work while mbRefreshingMetadataFilters is set or while either filter tree is still empty. The refresh
    ''' is posted to the sync context, so this returns before the list is rebuilt.
    ''' </summary>
    Private Sub ListEvents()
        If mbRefreshingMetadataFilters Then
            Exit Sub
        End If

        If tvwMetadataFilterViewport.Nodes.Count = 0 Or tvwMetadataFilter2Days.Nodes.Count = 0 Then
            Exit Sub
        End If
        DebugEnter()

        mSyncContext.Post(AddressOf RefreshMetadataFilters, Nothing)

        DebugExit()
    End Sub

#End Region

#Region "View Testing Code"
    Private Sub cmdSeekBack2_Click(sender As Object, e As EventArgs) _
        Handles cmdSeekBack2.Click

        ' Seeking does nothing until a view model exists.
        If mView Is Nothing Then
            Exit Sub
        End If
        ' CursorPosition and CurrentDay are date-times, so subtracting gives the offset into the
        ' viewed days: a cursor at 10:00 on CurrentDay becomes 09:59, and one at 00:00:30 becomes
        ' negative.
        Dim newPosition As TimeSpan = mView.CursorPosition.Subtract(TimeSpan.FromMinutes(1)) - mView.CurrentDay

        If newPosition < TimeSpan.Zero Then
            ' A temporary TopMost owner keeps the message box above other windows and is disposed
            ' when the box closes.
            Using owner As New Form With {.TopMost = True}
                MessageBox.Show(owner,
                                "Cannot skip backwards by 1 minute within the currently viewed days.  Use the Previous Day button at the top left to move backwards.",
                                My.Application.Info.Title,
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Exclamation)
            End Using
            Exit Sub
        End If

        mView.SetCursorPosition(newPosition)
    End Sub

    Private Sub cmdSeekForward2_Click(sender As Object, e As EventArgs) _
        Handles cmdSeekForward2.Click

        If mView Is Nothing Then
            Exit Sub
        End If
        Dim newPosition As TimeSpan = mView.CursorPosition.Add(TimeSpan.FromMinutes(1)) - mView.CurrentDay

        ' The view covers two days from CurrentDay, so any target at or beyond 48 hours is
        ' refused; a cursor at 47:59:30 would move to 48:00:30 and is turned back.
        If newPosition >= TimeSpan.FromDays(2) Then
            Using owner As New Form With {.TopMost = True}
                MessageBox.Show(owner,
                                "Cannot skip forwards by 1 minute within the currently viewed days.  Use the Next Day button at the top right.",
                                My.Application.Info.Title,
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Exclamation)
            End Using
            Exit Sub
        End If

        ' When no audio follows the target inside the view, playback stops and the cursor is
        ' parked at the last available time, taken relative to CurrentDay.
        If mView.FirstAudioAfterTimespanIsInCurrentView(newPosition) = False Then
            mView.Stop()
            mView.SetCursorPosition(mView.LastAvailableTime - mView.CurrentDay)
            Exit Sub
        End If
        mView.SetCursorPosition(newPosition)

    End Sub

    Private Sub cmdMovePrevDay_Click(sender As Object, e As EventArgs) _
        Handles cmdMovePrevDay.Click

        Me.Cursor = Cursors.WaitCursor
        ' The whole day change happens in the CurrentDay setter, so the wait cursor covers it.
        mView.CurrentDay -= TimeSpan.FromDays(1)
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub cmdMoveNextDay_Click(sender As Object, e As EventArgs) _
        Handles cmdMoveNextDay.Click

        Me.Cursor = Cursors.WaitCursor
        mView.CurrentDay += TimeSpan.FromDays(1)
        Me.Cursor = Cursors.Default
    End Sub

#End Region

#Region "Add to compilation"
    ''' <summary>
    ''' Adds the current user selection as a compilation row. The stored end is the start plus the
    ''' selection length, and unlike event rows the length is not rounded. The ribbon's compilation
    ''' toggle is ticked to match the panel being shown.
    ''' </summary>
    Private Sub AddSelectionToCompilation()

        Dim culture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture

        Dim length As TimeSpan = mView.Selection.Length
        Dim li As ListViewItem = lvwCompilation.Items.Add(String.Concat(mView.Selection.StartDate.ToShortDateString,
                                                                        " ",
                                                                        mView.Selection.StartTimeSpan.ToString("hh\:mm\:ss")))
        li.SubItems.Add(String.Concat(mView.Selection.EndDate.ToShortDateString,
                                        " ",
                                        mView.Selection.EndTimeSpan.ToString("hh\:mm\:ss")))
        li.SubItems.Add(length.ToString("hh\:mm\:ss"))
        li.SubItems.Add("User Selection")
        li.Tag = New CompilationTimeRange(mView.CurrentLog, mView.Selection.StartDate, mView.Selection.StartDate.Add(length), "User Selection")

        mView.ShowCompilationPanel = True
        MetadataCompilationPanelsDisplay()
        mRibbon.DisplayCompilationPanel.IsChecked = True
        EnableCompilationButtons()
        mView.CompilationHasItems = lvwCompilation.Items.Count <> 0
    End Sub

#End Region

#Region "Ribbon Related"
    Private Sub OnRibbonMinimiseChanged()
    End Sub


#End Region

#Region "New User Control Code"

    ''' <summary>
    ''' Shows the server dialog filled from saved settings. On OK it saves the choice, replaces
    ''' AvailableLogs with every log the dialog lists and returns the first selected one. On cancel,
    ''' or when none is selected, it returns Nothing, and a cancel leaves AvailableLogs as it was.
    ''' </summary>
    Private Function OpenLogChooserWindow() As LogConnectionInfo
        Dim result As LogConnectionInfo = Nothing

        Using f As New frmServer
            f.CatalogueFile = My.Settings.CatalogueFile
            f.SqlInstanceName = My.Settings.SQLInstance
            f.SqlUsername = My.Settings.SQLUsername
            f.SqlPassword = My.Settings.SQLPassword
            f.SQlAuthMode = CType(My.Settings.SQLAuthMode, frmServer.SqlServerAuthModeEnum)
            f.SourceType = CType(My.Settings.LastSourceType, frmServer.SourceTypeEnum)

            If f.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                With My.Settings
                    ' Only the settings of the chosen source type are overwritten; the other
                    ' type's saved values stay as they were.
                    If f.SourceType = frmServer.SourceTypeEnum.Catalogue Then
                        .LastSourceType = f.SourceType
                        .CatalogueFile = f.CatalogueFile
                    Else
                        .LastSourceType = f.SourceType
                        .SQLConnection = f.BuildConnectionString
                        .SQLAuthMode = f.SQlAuthMode
                        .SQLInstance = f.SqlInstanceName
                        .SQLUsername = f.SqlUsername
                        .SQLPassword = f.SqlPassword
                    End If
                    ' Save persists the changed settings so the next dialog opens with them.
                    .Save()
                End With

                ' A new collection is assigned rather than the old one being changed; each listed
                ' item's Tag must hold a LogConnectionInfo.
                Dim coll As New ObjectModel.ObservableCollection(Of LogConnectionInfo)
                For Each item As ListViewItem In f.lvwAvailableLogs.Items
                    coll.Add(CType(item.Tag, LogConnectionInfo))
                Next
                mView.AvailableLogs = coll

                If f.lvwAvailableLogs.SelectedItems IsNot Nothing AndAlso f.lvwAvailableLogs.SelectedItems.Count <> 0 Then
                    result = CType(f.lvwAvailableLogs.SelectedItems(0).Tag, LogConnectionInfo)
                End If
            End If
        End Using

        Return result
    End Function

#End Region

#Region "Nudge Related"


    ''' <summary>
    ''' Runs on a timer thread; Send runs NudgeView on the UI thread and waits for it. The repeat interval,
    ''' in milliseconds, shortens the longer the nudge lasts. Under 2 s it is unchanged. At 2–3 s it
    ''' is 60, at 4 s 40, at 5 s 20, at 6–7 s 10, and beyond 7 s 5.
    ''' </summary>
    Private Sub tmrNudge_Tick(sender As Object, e As Timers.ElapsedEventArgs)
        mSyncContext.Send(AddressOf NudgeView, Nothing)

        ' Elapsed time is measured from mNudgeStartTime on every tick, so the interval shrinks as
        ' the nudge goes on.
        Dim nudgeSeconds As Integer = CInt(DateDiff(DateInterval.Second,
                                                    mNudgeStartTime,
                                                    Now))
        If nudgeSeconds > 7 Then
            tmrNudge.Interval = 5
        ElseIf nudgeSeconds >= 6 Then
            tmrNudge.Interval = 10
        ElseIf nudgeSeconds >= 5 Then
            tmrNudge.Interval = 20
        ElseIf nudgeSeconds >= 4 Then
            tmrNudge.Interval = 40
        ElseIf nudgeSeconds >= 2 Then
            tmrNudge.Interval = 60
        End If
    End Sub

    Private Sub cmdMute_Click(sender As Object, e As EventArgs) _
        Handles cmdMute.Click

        ' Mute does nothing until a view model exists; otherwise each click flips IsMuted.
        If mView Is Nothing Then
            Exit Sub
        End If
        mView.IsMuted = Not mView.IsMuted
    End Sub

#End Region

End Class
