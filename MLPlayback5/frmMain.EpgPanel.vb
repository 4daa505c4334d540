' Drives the programme-guide panel of the main form: a tree of programmes and, for the selected
' programme, its details plus a list of logged events read from the current log's SQL Server
' database. Selecting a tree node flows through tvwEpgItems_AfterSelect to DisplayEpgItem, which
' fills the labels and calls DisplayEpgEvents to query events overlapping the programme's time
' span. Context menus on both controls hand a time range to the shared view in mView to play,
' select, export or add to a compilation. The event menu reads the PlaybackEvent that
' lvwEPG_MouseDown stores in cmsEpgEvent.Tag. The node menu reads tvwEpgItems.SelectedNode, which
' the right-click handler sets first, so those handlers must run before their menus are used.
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Security.Principal
Imports System.Security.AccessControl
Imports Prism.Regions
Imports NAudio.Dsp
Imports System.Runtime.CompilerServices
Imports GaldeLio.Common5
Imports GaldeLio.MLCore5
Imports Xceed.Wpf.Toolkit
Imports System.Windows.Threading
Imports NAudio
Imports GaldeLio.Common5.ModGeneral
Imports GaldeLio.Common5.ModControls
Imports GaldeLio.MLPlayback5.ModPlaybackRoutines
Imports GaldeLio.Mlplayback5.ModFormHandleRoutines

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

    ''' <summary>
    ''' Walks down the first child at each level until it reaches a programme node, then selects and
    ''' shows it; if the first-child path holds no programme, nothing is selected.
    ''' </summary>
    Private Sub SelectFirstProgrammeFromNode(ByVal node As TreeNode)
        If TypeOf node.Tag Is EPGProgramme Then
            tvwEpgItems.SelectedNode = node
            ' Setting SelectedNode raises AfterSelect only when the selection actually changes, so
            ' the handler is called directly to refresh the details even for a node that was
            ' already selected.
            tvwEpgItems_AfterSelect(tvwEpgItems, New TreeViewEventArgs(node))
            Exit Sub
        End If

        ' Count is used as a Boolean here: any non-zero number of children counts as true.
        If node.Nodes.Count Then
            Dim root = node.Nodes(0)
            SelectFirstProgrammeFromNode(root)
        End If
    End Sub

    ''' <summary>
    ''' Passing Nothing blanks every label, tooltip and the event list; otherwise the same controls
    ''' are filled from the programme, so both branches must keep touching the same set of controls.
    ''' </summary>
    Private Sub DisplayEpgItem(ByRef programme As EPGProgramme)
        If programme Is Nothing Then
            lblEpgTitle.Text = ""
            lblEpgSubtitle.Text = ""
            lblEpgDescription.Text = ""
            lblEpgStartTime.Text = ""
            lblEpgEndTime.Text = ""

            ClearEpgEvents()

            tipMain.SetToolTip(lblEpgTitle, "")
            tipMain.SetToolTip(lblEpgSubtitle, "")
            tipMain.SetToolTip(lblEpgDescription, "")
        Else
            lblEpgTitle.Text = programme.Title
            lblEpgSubtitle.Text = programme.Subtitle
            lblEpgDescription.Text = programme.Description
            ' The dates are turned into text using the current culture's default date and time
            ' format.
            lblEpgStartTime.Text = programme.StartTime
            lblEpgEndTime.Text = programme.EndTime

            DisplayEpgEvents(programme)

            ' Tooltips carry the full text so values cut off by the label width can still be read.
            tipMain.SetToolTip(lblEpgTitle, programme.Title)
            tipMain.SetToolTip(lblEpgSubtitle, programme.Subtitle)
            tipMain.SetToolTip(lblEpgDescription, programme.Description)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the event list for one programme. Rows are collected into a local list and added in
    ''' a single AddRange between BeginUpdate and EndUpdate, so the list repaints once rather than
    ''' once per row.
    ''' </summary>
    Private Sub DisplayEpgEvents(ByRef programme As EPGProgramme)
        lvwEPGEvents.BeginUpdate()

        lvwEPGEvents.Items.Clear()

        Dim eventItems As New List(Of ListViewItem)
        ' Any failure is reported to the user. Rows read before it are still added below, and EndUpdate
        ' always runs, so the list is never left frozen.
        Try
            Using connect = New SqlClient.SqlConnection(mView.CurrentLog.SQLConnection)
                connect.Open()
                ' Build the query string
                Dim selectQueryString = "SELECT * FROM [Events] WHERE [LogId] = @LogId AND " &
                    "[StartTime] <= CONVERT(datetime2, @EndTime) AND " &
                    "[EndTime] >= CONVERT(datetime2, @StartTime) ORDER BY [StartTime]"
                ' Create a new command, with the connection and querystring
                Using command = New SqlClient.SqlCommand(selectQueryString, connect)
                    ' The WHERE clause keeps every event that overlaps the programme, touching
                    ' ends included: for a 10:00–11:00 programme, events from 09:55 to 10:02 and
                    ' from 11:00 to 11:05 are both listed, while one starting at 11:01 is not.
                    command.Parameters.AddWithValue("@LogId", mView.CurrentLog.DatabaseID)
                    ' Both bounds are sent as UTC text in a fixed year-first layout and converted
                    ' on the server with CONVERT(datetime2, ...), matching the reading side, which
                    ' treats stored times as UTC by calling ToLocalTime on them.
                    command.Parameters.AddWithValue("@EndTime", programme.EndTime.ToUniversalTime().ToFixedFormat(DateFormatEnum.dfYYYYMMDDHHMMSSFFF))
                    command.Parameters.AddWithValue("@StartTime", programme.StartTime.ToUniversalTime().ToFixedFormat(DateFormatEnum.dfYYYYMMDDHHMMSSFFF))
                    Using reader As SqlClient.SqlDataReader = command.ExecuteReader
                        While reader.Read
                            ' Rows whose type matches no case keep this text and image index 0.
                            Dim eventTypeText = "Unknown Type"
                            Dim eventImage As Integer
                            ' Val turns the column into a Double, which Select Case compares
                            ' against the enum's numeric values.
                            Select Case Val(reader("Type"))
                                Case [Event].EventTypeEnum.Hardware
                                    eventImage = 0
                                    eventTypeText = "Hardware"
                                Case [Event].EventTypeEnum.Silence
                                    eventTypeText = "Silence"
                                    eventImage = 1
                                Case [Event].EventTypeEnum.VoiceTrack
                                    Dim subType As [Event].EventSubTypeEnum
                                    ' Only voice-track rows look at SubType. If it parses, the
                                    ' enum member's name becomes the text; a parsed subtype
                                    ' outside the four cases below keeps image 0, and a value that
                                    ' fails to parse keeps "Unknown Type".
                                    If [Enum].TryParse(Val(reader("SubType")), subType) Then
                                        eventTypeText = subType.ToString
                                        Select Case subType
                                            ' Streams replace the enum name with a friendlier
                                            ' label; the other listed subtypes keep their member
                                            ' name as text.
                                            Case [Event].EventSubTypeEnum.estStreaming
                                                eventImage = 2
                                                eventTypeText = "Internet Stream"
                                            Case [Event].EventSubTypeEnum.estPromo
                                                eventImage = 4
                                            Case [Event].EventSubTypeEnum.estTestTone
                                                eventImage = 5
                                            Case [Event].EventSubTypeEnum.estClip
                                                eventImage = 3
                                        End Select
                                    End If
                            End Select

                            ' In Visual Basic, concatenating a DBNull column with an empty string
                            ' yields an empty string, so null text columns become "".
                            Dim pEvent = New PlaybackEvent() With {
                                    .DatabaseID = Val(reader("ID")),
                                    .Description = reader("Description") & "",
                                    .Title = reader("Title") & "",
                                    .Artist = reader("Artist") & "",
                                    .StartTime = CDate(reader("StartTime")).ToLocalTime,
                                    .EndTime = CDate(reader("EndTime")).ToLocalTime,
                                    .Type = CInt(reader("Type")),
                                    .SubType = CInt(reader("SubType")),
                                    .TypeText = eventTypeText}

                            ' Column layout is fixed: the item text is the type with its image,
                            ' then start, end and display text as sub-items 1, 2 and 3.
                            ' lvwEPG_MouseDown and mnuEpgCopyDescription_Click read those
                            ' positions back, so any reordering here must be mirrored there.
                            Dim lvwItem = New ListViewItem(eventTypeText, eventImage)

                            lvwItem.SubItems.Add(pEvent.StartTime)
                            lvwItem.SubItems.Add(pEvent.EndTime)
                            lvwItem.SubItems.Add(pEvent.DisplayText)
                            lvwItem.Tag = pEvent

                            eventItems.Add(lvwItem)
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            MsgBox($"The event list could not be fully loaded: {ex.Message}", vbOKOnly + vbExclamation, My.Application.Info.Title)
        End Try

        ' Insert the events into the list
        lvwEPGEvents.Items.AddRange(eventItems.ToArray)
        ' Selecting the first row raises SelectedIndexChanged, which enables the go-to-event and
        ' add-to-compilation buttons.
        If eventItems.Count Then
            lvwEPGEvents.Items.Item(0).Selected = True
        End If

        ' Turn updates back on
        lvwEPGEvents.EndUpdate()

        ' This button is enabled whenever a programme is shown, even if the query failed or found
        ' no events.
        cmdGoToEpgProgramme.Enabled = True
    End Sub

    ''' <summary>
    ''' Used when no programme is shown; both go-to buttons are disabled, and cmdGoToEpgEvent comes
    ''' back only through lvwEPGEvents_SelectedIndexChanged.
    ''' </summary>
    Private Sub ClearEpgEvents()
        lvwEPGEvents.BeginUpdate()
        lvwEPGEvents.Items.Clear()
        lvwEPGEvents.EndUpdate()

        cmdGoToEpgEvent.Enabled = False
        cmdGoToEpgProgramme.Enabled = False
    End Sub

    Private Sub tvwEpgItems_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles tvwEpgItems.AfterSelect
        ' Nodes without an EPGProgramme tag give Nothing here, so the panel is cleared.
        Dim programme = TryCast(e.Node.Tag, EPGProgramme)
        DisplayEpgItem(programme)

        If programme IsNot Nothing Then
            ' Reassigning the same text makes the tree re-measure the label for the bold font.
            ' Nothing here sets the font back, so a programme stays bold after the selection moves
            ' on.
            tvwEpgItems.SelectedNode.NodeFont = mEpgTreeFontBold
            tvwEpgItems.SelectedNode.Text = tvwEpgItems.SelectedNode.Text
        End If
    End Sub

    ''' <summary>
    ''' Clicking the sorted column flips the direction; clicking another column clears the old
    ''' header's arrow and keeps the current direction. For example, if the list is sorted ascending
    ''' on Start, clicking End sorts End ascending, and clicking End again sorts it descending.
    ''' </summary>
    Private Sub lvwEPG_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles lvwEPGEvents.ColumnClick
        If e.Column = mEpgSortIndex Then
            mEpgSortAscending = Not mEpgSortAscending
        Else
            lvwEPGEvents.Columns(mEpgSortIndex).ImageIndex = -1
            lvwEPGEvents.Columns(mEpgSortIndex).TextAlign = HorizontalAlignment.Left
        End If

        mEpgSortIndex = e.Column

        lvwEPGEvents.Columns(mEpgSortIndex).ImageIndex = If(mEpgSortAscending, ImgSortAscending, ImgSortDescending)
        ' Assigning a new comparer makes the ListView sort its items straight away.
        lvwEPGEvents.ListViewItemSorter = New ListViewItemComparer(mEpgSortIndex, mEpgSortAscending)
    End Sub

    ''' <summary>
    ''' Acts only on a right-click over a row. The menu's tag is rebuilt from the row's visible
    ''' text, not its Tag, so it has times and text but no ID, type or subtype. Export and
    ''' add-to-compilation use this copy, while play and select use the selected item's own Tag.
    ''' </summary>
    Private Sub lvwEPG_MouseDown(sender As Object, e As MouseEventArgs) Handles lvwEPGEvents.MouseDown
        If e.Button <> Windows.Forms.MouseButtons.Right Then Exit Sub

        Dim htInfo = lvwEPGEvents.HitTest(e.Location)
        If htInfo.Item Is Nothing Then Exit Sub

        Dim pEvent As New PlaybackEvent()
        ' Parsing relies on the sub-items holding dates written in the current culture's format by
        ' DisplayEpgEvents.
        pEvent.StartTime = DateTime.Parse(htInfo.Item.SubItems(1).Text)
        pEvent.EndTime = DateTime.Parse(htInfo.Item.SubItems(2).Text)
        ' This field gets the display text from column 3, which export later uses as the range's
        ' source label.
        pEvent.Description = htInfo.Item.SubItems(3).Text

        cmsEpgEvent.Tag = pEvent
        cmsEpgEvent.Show(lvwEPGEvents.PointToScreen(e.Location))

        ' The links submenu is rebuilt from the same display text each time the menu opens on a
        ' row.
        AddLinksToContextMenu(htInfo.Item.SubItems(3).Text, mnuEpgLinks)
    End Sub

    ''' <summary>
    ''' Unlike cmdGoToEpgEvent_Click, this also starts playback after moving the cursor to the event
    ''' start.
    ''' </summary>
    Private Sub mnuEpgPlay_Click(sender As Object, e As EventArgs) Handles mnuEpgPlay.Click
        Me.Cursor = Cursors.WaitCursor
        ' Get the selected item
        Dim pEvent = TryCast(lvwEPGEvents.SelectedItems(0).Tag, PlaybackEvent)
        mView.Stop()
        ' StartTime was already made local when the row was read, and ToLocalTime leaves a
        ' local-kind value unchanged.
        mView.CurrentDay = pEvent.StartTime.ToLocalTime
        mView.CursorPosition = pEvent.StartTime.ToLocalTime
        mView.CentreViewOnCursorCommand.Execute()
        mView.Play()
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub mnuEpgSelect_Click(sender As Object, e As EventArgs) Handles mnuEpgSelect.Click
        ' Get the selected item
        Dim pEvent = TryCast(lvwEPGEvents.SelectedItems(0).Tag, PlaybackEvent)
        ' Events longer than the export limit are refused before the view is touched; with a limit
        ' of 60 minutes, a 75-minute event shows the message and nothing is selected.
        Dim maxSelectionLength = TimeSpan.FromMinutes(MaximumExportTimeMinutes)
        If pEvent.EndTime - pEvent.StartTime > maxSelectionLength Then
            MsgBox($"You cannot select this item as it longer than the maximum allowed length of {maxSelectionLength.ToString}", vbOKOnly + vbExclamation, My.Application.Info.Title)
            Return
        End If

        ' The padding depends on the event's type and subtype and is applied on both sides; if it
        ' is 5 seconds, an event from 10:00:00 to 10:03:00 becomes a selection from 09:59:55 to
        ' 10:03:05.
        Dim prePostTime = GetPrePostRollTime(pEvent.Type, pEvent.SubType)

        pEvent.StartTime = (pEvent.StartTime - prePostTime).ToLocalTime
        pEvent.EndTime = (pEvent.EndTime + prePostTime).Value.ToLocalTime
        mView.Stop()
        mView.CurrentDay = pEvent.StartTime
        ' The selection is given as offsets from CurrentDay, read back after it is assigned, so
        ' both ends are measured from the origin the view actually stored.
        mView.Selection.SetSelection(pEvent.StartTime - mView.CurrentDay, pEvent.EndTime - mView.CurrentDay)
        mView.CentreViewOnSelectionCommand.Execute()
    End Sub

    ''' <summary>
    ''' Opens the export dialog modally with one range built from the right-clicked row. The range
    ''' has no log set and takes the row's display text as its source; the dialog gets the log
    ''' through LogInfo instead.
    ''' </summary>
    Private Sub mnuEpgExport_Click(sender As Object, e As EventArgs) Handles mnuEpgExport.Click
        Dim pEvent = DirectCast(cmsEpgEvent.Tag, PlaybackEvent)
        If pEvent Is Nothing Then Exit Sub
        Me.Cursor = Cursors.WaitCursor

        Dim compilationTimeRanges As New List(Of CompilationTimeRange)
        Dim timeRange = New CompilationTimeRange
        timeRange.StartTime = pEvent.StartTime
        timeRange.EndTime = pEvent.EndTime
        timeRange.Source = pEvent.Description
        compilationTimeRanges.Add(timeRange)

        Using frm = New frmCompilation
            frm.lblBannerText.Text = "Export"
            frm.View = mView
            frm.CompilationTimeRanges = compilationTimeRanges
            frm.LogInfo = mView.CurrentLog()
            frm.ShowDialog(Me)
        End Using

        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Nothing converts to a zero TimeSpan for the ByVal TimeSpan parameter, so this adds the event
    ''' with no roll.
    ''' </summary>
    Private Sub mnuEpgAddToCompilation_Click(sender As Object, e As EventArgs) Handles mnuEpgAddToCompilation.Click
        AddEpgToCompilation(Nothing)
    End Sub

    Private Sub mnuEpgComp5sec_Click(sender As Object, e As EventArgs) Handles mnuEpgComp5sec.Click
        AddEpgToCompilation(TimeSpan.FromSeconds(5))
    End Sub
    Private Sub mnuEpgComp10sec_Click(sender As Object, e As EventArgs) Handles mnuEpgComp10sec.Click
        AddEpgToCompilation(TimeSpan.FromSeconds(10))
    End Sub
    Private Sub mnuEpgComp15sec_Click(sender As Object, e As EventArgs) Handles mnuEpgComp15sec.Click
        AddEpgToCompilation(TimeSpan.FromSeconds(15))
    End Sub
    Private Sub mnuEpgComp30sec_Click(sender As Object, e As EventArgs) Handles mnuEpgComp30sec.Click
        AddEpgToCompilation(TimeSpan.FromSeconds(30))
    End Sub

    ''' <summary>
    ''' Builds a range from the right-clicked row with the current log and a fixed "EPG" source,
    ''' then passes it on to AddEventToCompilation with the row's text and the given roll.
    ''' </summary>
    Private Sub AddEpgToCompilation(ByVal preroll As TimeSpan)
        Dim pEvent = DirectCast(cmsEpgEvent.Tag, PlaybackEvent)
        If pEvent Is Nothing Then Exit Sub

        Dim timeRange As New CompilationTimeRange
        timeRange.StartTime = pEvent.StartTime
        timeRange.EndTime = pEvent.EndTime
        timeRange.Log = mView.CurrentLog
        timeRange.Source = "EPG"

        AddEventToCompilation(timeRange, pEvent.DisplayText, preroll)
    End Sub

    Private Sub tvwEpgItems_AfterExpand(sender As Object, e As TreeViewEventArgs) Handles tvwEpgItems.AfterExpand
        ' Both indexes are set so the icon does not switch when the node is selected.
        e.Node.ImageIndex = EPG_IMG_INDEX_FOLDER_OPEN
        e.Node.SelectedImageIndex = EPG_IMG_INDEX_FOLDER_OPEN
    End Sub

    Private Sub tvwEpgItems_AfterCollapse(sender As Object, e As TreeViewEventArgs) Handles tvwEpgItems.AfterCollapse
        e.Node.ImageIndex = EPG_IMG_INDEX_FOLDER_CLOSED
        e.Node.SelectedImageIndex = EPG_IMG_INDEX_FOLDER_CLOSED
    End Sub

    ''' <summary>
    ''' Right and Left expand or collapse only the selected node, not its descendants.
    ''' </summary>
    Private Sub tvwEpgItems_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles tvwEpgItems.KeyUp
        If tvwEpgItems.SelectedNode Is Nothing Then Exit Sub

        Select Case e.KeyCode
            Case Keys.Right
                tvwEpgItems.SelectedNode.Expand()
            Case Keys.Left
                tvwEpgItems.SelectedNode.Collapse()
        End Select
    End Sub

    ''' <summary>
    ''' The tree does not move its selection on a right-click, so the node is selected here first.
    ''' That raises AfterSelect, and the node-menu handlers below read SelectedNode rather than the
    ''' menu's Tag.
    ''' </summary>
    Private Sub tvwEpgItems_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles tvwEpgItems.NodeMouseClick
        If e.Button <> Windows.Forms.MouseButtons.Right Then Exit Sub
        tvwEpgItems.SelectedNode = e.Node

        Dim node = TryCast(e.Node.Tag, EPGProgramme)
        Dim notOpen As Boolean = node Is Nothing

        ' Programme nodes get the play, select and add items; nodes without a programme get only
        ' expand all and collapse all.
        cmsEpgNodePlay.Enabled = Not notOpen
        cmsEpgNodeSelect.Enabled = Not notOpen
        cmsEpgNodeAddToCompilation.Enabled = Not notOpen
        cmsEpgNodeAddToCompilationWithRoll.Enabled = Not notOpen

        cmsEpgNodeExpandAll.Enabled = notOpen
        cmsEpgNodeCollapseAll.Enabled = notOpen

        cmsEpgNode.Tag = node
        cmsEpgNode.Show(tvwEpgItems.PointToScreen(e.Location))
    End Sub

    Private Sub cmsEpgNodeExpandAll_Click(sender As Object, e As EventArgs) Handles cmsEpgNodeExpandAll.Click
        With tvwEpgItems
            .BeginUpdate()
            ' BeginUpdate around the whole-branch change stops the tree redrawing once per node.
            .SelectedNode.ExpandAll()
            .SelectedNode.EnsureVisible()
            .EndUpdate()
        End With
    End Sub

    Private Sub cmsEpgNodeCollapseAll_Click(sender As Object, e As EventArgs) Handles cmsEpgNodeCollapseAll.Click
        With tvwEpgItems
            .BeginUpdate()
            ' Passing False collapses every descendant too, so reopening the node shows its
            ' children closed.
            .SelectedNode.Collapse(False)
            .SelectedNode.EnsureVisible()
            .EndUpdate()
        End With
    End Sub

    ''' <summary>
    ''' Uses the node's text as the label and no roll, with times converted through ToLocalTime
    ''' before being handed on.
    ''' </summary>
    Private Sub cmsEpgNodeAddToCompilation_Click(sender As Object, e As EventArgs) Handles cmsEpgNodeAddToCompilation.Click
        Dim programme = TryCast(tvwEpgItems.SelectedNode.Tag, EPGProgramme)
        If programme Is Nothing Then Exit Sub

        Dim timeRange = New CompilationTimeRange With {
            .EndTime = programme.EndTime.ToLocalTime,
            .Log = mView.CurrentLog,
            .StartTime = programme.StartTime.ToLocalTime}
        AddEventToCompilation(timeRange, tvwEpgItems.SelectedNode.Text, TimeSpan.Zero)
    End Sub

    ''' <summary>
    ''' This and the other node-menu items that act on a programme are enabled only for programme
    ''' nodes, by tvwEpgItems_NodeMouseClick.
    ''' </summary>
    Private Sub cmsEpgNodePlay_Click(sender As Object, e As EventArgs) Handles cmsEpgNodePlay.Click
        Me.Cursor = Cursors.WaitCursor
        ' Get the selected item
        Dim programme = TryCast(tvwEpgItems.SelectedNode.Tag, EPGProgramme)
        mView.Stop()
        mView.CurrentDay = programme.StartTime.ToLocalTime
        mView.CursorPosition = programme.StartTime.ToLocalTime
        mView.CentreViewOnCursorCommand.Execute()
        mView.Play()
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub cmsEpgNodeSelect_Click(sender As Object, e As EventArgs) Handles cmsEpgNodeSelect.Click
        ' Get the selected item
        Dim programme = TryCast(tvwEpgItems.SelectedNode.Tag, EPGProgramme)
        If programme Is Nothing Then Exit Sub
        Dim maxSelectionLength = TimeSpan.FromMinutes(MaximumExportTimeMinutes)
        If programme.EndTime - programme.StartTime > maxSelectionLength Then
            MsgBox($"You cannot select this item as it longer than the maximum allowed length of {maxSelectionLength.ToString}", vbOKOnly + vbExclamation, My.Application.Info.Title)
            Return
        End If

        ' Programmes get no padding, so the shift below only converts the times to local.
        Dim prepostTime = TimeSpan.Zero

        ' The copy lets the times be shifted without altering the programme stored in the node's
        ' Tag.
        Dim prog = New EPGProgramme With {
                .Description = programme.Description,
                .EndTime = programme.EndTime,
                .ID = programme.ID,
                .ParentId = programme.ParentId,
                .Reference = programme.Reference,
                .StartTime = programme.StartTime,
                .Subtitle = programme.Subtitle,
                .Title = programme.Title
}
        With prog
            .StartTime = (.StartTime - prepostTime).ToLocalTime
            .EndTime = (.EndTime + prepostTime).ToLocalTime
        End With
        mView.Stop()
        mView.CurrentDay = prog.StartTime
        mView.Selection.SetSelection(prog.StartTime - mView.CurrentDay, prog.EndTime - mView.CurrentDay)
        mView.CentreViewOnSelectionCommand.Execute()
    End Sub

    ''' <summary>
    ''' Same as cmsEpgNodeAddToCompilation_Click but with a 5-second roll; the 10-, 15- and
    ''' 30-second handlers below differ only in that value.
    ''' </summary>
    Private Sub cmsEpgNodeAddToCompilationWithRoll5_Click(sender As Object, e As EventArgs) Handles cmsEpgNodeAddToCompilationWithRoll5.Click
        Dim programme = TryCast(tvwEpgItems.SelectedNode.Tag, EPGProgramme)
        If programme Is Nothing Then Exit Sub

        Dim timeRange = New CompilationTimeRange With {
            .EndTime = programme.EndTime.ToLocalTime,
            .Log = mView.CurrentLog,
            .StartTime = programme.StartTime.ToLocalTime}
        AddEventToCompilation(timeRange, tvwEpgItems.SelectedNode.Text, TimeSpan.FromSeconds(5))
    End Sub

    Private Sub cmsEpgNodeAddToCompilationWithRoll10_Click(sender As Object, e As EventArgs) Handles cmsEpgNodeAddToCompilationWithRoll10.Click
        Dim programme = TryCast(tvwEpgItems.SelectedNode.Tag, EPGProgramme)
        If programme Is Nothing Then Exit Sub

        Dim timeRange = New CompilationTimeRange With {
            .EndTime = programme.EndTime.ToLocalTime,
            .Log = mView.CurrentLog,
            .StartTime = programme.StartTime.ToLocalTime}

        AddEventToCompilation(timeRange, tvwEpgItems.SelectedNode.Text, TimeSpan.FromSeconds(10))
    End Sub

    Private Sub cmsEpgNodeAddToCompilationWithRoll15_Click(sender As Object, e As EventArgs) Handles cmsEpgNodeAddToCompilationWithRoll15.Click
        Dim programme = TryCast(tvwEpgItems.SelectedNode.Tag, EPGProgramme)
        If programme Is Nothing Then Exit Sub

        Dim timeRange = New CompilationTimeRange With {
            .EndTime = programme.EndTime.ToLocalTime,
            .Log = mView.CurrentLog,
            .StartTime = programme.StartTime.ToLocalTime}
        AddEventToCompilation(timeRange, tvwEpgItems.SelectedNode.Text, TimeSpan.FromSeconds(15))
    End Sub

    Private Sub cmsEpgNodeAddToCompilationWithRoll30_Click(sender As Object, e As EventArgs) Handles cmsEpgNodeAddToCompilationWithRoll30.Click
        Dim programme = TryCast(tvwEpgItems.SelectedNode.Tag, EPGProgramme)
        If programme Is Nothing Then Exit Sub

        Dim timeRange = New CompilationTimeRange With {
            .EndTime = programme.EndTime.ToLocalTime,
            .Log = mView.CurrentLog,
            .StartTime = programme.StartTime.ToLocalTime}
        AddEventToCompilation(timeRange, tvwEpgItems.SelectedNode.Text, TimeSpan.FromSeconds(30))
    End Sub

    ''' <summary>
    ''' Enter runs the search, with the wait cursor showing while EpgSearch runs on the UI thread.
    ''' </summary>
    Private Sub txtEpgSearch_KeyDown(sender As Object, e As KeyEventArgs) Handles txtEpgSearch.KeyDown
        If e.KeyCode = Keys.Enter Then
            Cursor = Cursors.WaitCursor
            EpgSearch()
            Cursor = Cursors.Default
        End If
    End Sub

    Private Sub txtEpgSearch_GotFocus(sender As Object, e As EventArgs) Handles txtEpgSearch.GotFocus
        ' We want to select the entire text but stop it doing this until after the focus has been
        ' set as we wouldn't be able to remove the selection
        Me.BeginInvoke(New Action(Sub()
                                      txtEpgSearch.SelectAll()
                                  End Sub))
    End Sub

    ''' <summary>
    ''' The start date can be edited only while its box is ticked; the end-date box below works the
    ''' same way.
    ''' </summary>
    Private Sub chkEpgFrom_CheckedChanged(sender As Object, e As EventArgs) Handles chkEpgFrom.CheckedChanged
        dtEPGSearchStartDate.Enabled = chkEpgFrom.Checked
    End Sub

    Private Sub chkEpgUntil_CheckedChanged(sender As Object, e As EventArgs) Handles chkEpgUntil.CheckedChanged
        dtEPGSearchEndDate.Enabled = chkEpgUntil.Checked
    End Sub

    ''' <summary>
    ''' Needs both a selected event and a selected programme node; the copied text pairs the
    ''' programme's details with the event's visible column texts.
    ''' </summary>
    Private Sub mnuEpgCopyDescription_Click(sender As Object, e As EventArgs) Handles mnuEpgCopyDescription.Click
        If lvwEPGEvents.SelectedItems Is Nothing OrElse lvwEPGEvents.SelectedItems.Count = 0 Then
            Exit Sub
        End If

        Dim programme = TryCast(tvwEpgItems.SelectedNode?.Tag, EPGProgramme)
        If programme Is Nothing Then Exit Sub
        Dim epgEvent = lvwEPGEvents.SelectedItems(0)

        Dim sb As New Text.StringBuilder
        With sb
            .AppendLine($"Show Title: {programme.Title}")
            .AppendLine($"Show SubTitle: {programme.Subtitle}")
            .AppendLine($"Show Description: {programme.Description}")
            .AppendLine($"Show Start Time: {programme.StartTime}")
            .AppendLine($"Show End Time: {programme.EndTime}")
            .AppendLine("")
            .AppendLine($"Event Type: {epgEvent.Text}")
            .AppendLine($"Event Description: {epgEvent.SubItems(3).Text}")
            .AppendLine($"Event Start Time: {epgEvent.SubItems(1).Text}")
            .AppendLine($"Event End Time: {epgEvent.SubItems(2).Text}")
        End With

        ' System.Windows.Clipboard throws when another process holds the clipboard; any exception
        ' here is dropped and nothing is copied.
        Try
            ' Copy the text to the Clipboard.
            System.Windows.Clipboard.SetText(sb.ToString)
        Catch ex As Exception
            Return
        End Try
    End Sub

    Private Sub AddLinksToContextMenu(ByVal str As String, ByVal mnuItem As ToolStripMenuItem)
        'create a match for each twitter handle
        Dim handleMatch As MatchCollection = Regex.Matches(str, "@[a-zA-Z0-9_]{1,15}")
        'create a match for each website
        Dim urlMatch As MatchCollection = Regex.Matches(str, "http[s]?://t.co/[\w]*")

        'save the handles text and link to a list of tuples
        Dim links As New List(Of Tuple(Of String, String))

        'process the handle matches
        For Each m As Match In handleMatch
            Dim handle As String = m.Value

            'ignore @ symbol
            If handle.StartsWith("@") Then handle = handle.Substring(1)

            handle = $"http://www.twitter.com/{handle}"

            'add this link to our list of links
            links.Add(New Tuple(Of String, String)(handle, handle))
        Next

        'process the url matches
        For Each m As Match In urlMatch
            'add this link to our list of links
            links.Add(New Tuple(Of String, String)(m.Value, m.Value))
        Next

        'unhook existing menu items
        For Each item As ToolStripMenuItem In mnuItem.DropDown.Items
            ' Handlers are detached before Clear, so the discarded items no longer reference this
            ' form's handler.
            RemoveHandler item.Click, AddressOf LinkMenuItemClick
        Next

        mnuItem.DropDown.Items.Clear()

        For Each url In links
            'create a new menu item and add it to this items menu
            Dim newItem As New ToolStripMenuItem
            ' Item1 is the menu text and Item2 the address to open; both hold the same string
            ' here.
            newItem.Text = url.Item1
            newItem.Tag = url.Item2
            newItem.ImageScaling = ToolStripItemImageScaling.None

            'hook the new item
            AddHandler newItem.Click, AddressOf LinkMenuItemClick

            mnuItem.DropDown.Items.Add(newItem)
        Next

        ' The parent item is disabled when the text held no links, so an empty submenu is never
        ' offered.
        mnuItem.Enabled = links.Count <> 0
    End Sub

    ''' <summary>
    ''' Opens the item's address through the shell, which hands it to the default browser; any
    ''' failure to launch is ignored. Disposing the Process object releases only its handle, not the
    ''' launched program.
    ''' </summary>
    Private Sub LinkMenuItemClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim mnuItem = TryCast(sender, ToolStripMenuItem)
        If mnuItem IsNot Nothing Then
            Try
                Using objProcess As New Process
                    objProcess.StartInfo.Verb = "open"
                    objProcess.StartInfo.FileName = CType(mnuItem.Tag, String)
                    objProcess.StartInfo.UseShellExecute = True
                    objProcess.Start()
                End Using
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Moves the view and cursor to the event start without starting playback.
    ''' </summary>
    Private Sub cmdGoToEpgEvent_Click(sender As Object, e As EventArgs) Handles cmdGoToEpgEvent.Click
        Me.Cursor = Cursors.WaitCursor
        ' Get the selected item
        Dim pEvent = TryCast(lvwEPGEvents.SelectedItems(0).Tag, PlaybackEvent)
        mView.Stop()
        mView.CurrentDay = pEvent.StartTime
        mView.CursorPosition = pEvent.StartTime
        mView.CentreViewOnCursorCommand.Execute()
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Both buttons follow the selection, which is what re-enables cmdGoToEpgEvent after
    ''' ClearEpgEvents disabled it.
    ''' </summary>
    Private Sub lvwEPGEvents_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvwEPGEvents.SelectedIndexChanged
        cmdAddEpgEventToCompilation.Enabled = lvwEPGEvents.SelectedItems.Count > 0
        cmdGoToEpgEvent.Enabled = lvwEPGEvents.SelectedItems.Count > 0

    End Sub
End Class
