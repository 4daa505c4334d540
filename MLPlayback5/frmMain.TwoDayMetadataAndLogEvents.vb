' Handles the metadata filter trees, the two-day metadata list, the seek buttons, the compilation
' list and the playback engine's status events for the main form. Checked tree nodes are written
' into mMetadataFilterSettings under the current server and database, saved as XML in My.Settings,
' and read back to re-check nodes when a log opens. On LogOpened the form clears its lists and
' checks the licence, then loads hardware subs and Twitter accounts, fills the filter trees and
' applies saved filters, in that order. The two-day list supports find, select-all, double-click
' to seek and play, a context menu and dragging of its DataRows.
Imports System.Data.SqlClient
Imports GaldeLio.Common5
Imports GaldeLio.MLCore5
Imports System.ComponentModel
Imports System.Threading

Partial Public Class frmMain
    Inherits Form

#Region "Properties"
    ''' <summary>
    ''' Type-1 events with this subtype get a composite filter key of this number, a colon and the
    ''' description, so each account is stored separately; a description "news" is stored as
    ''' "20000:news".
    ''' </summary>
    Private Const TWITTER_TAG_ID As Integer = 20000
    ''' <summary>
    ''' Maximum length of the title or description text shown in the Export menu caption.
    ''' </summary>
    Private Const EXPORT_CAPTION_MAX_LENGTH As Integer = 50
#End Region

    ''' <summary>
    ''' Tag works as a re-entrancy flag, because setting Checked on child and parent nodes below
    ''' raises AfterCheck again.
    ''' </summary>
    Private Sub tvwMetadataFilter2Days_AfterCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwMetadataFilter2Days.AfterCheck
        ' IsNumeric is tested first because Tag is Nothing until the first check event.
        If IsNumeric(tvwMetadataFilter2Days.Tag) AndAlso tvwMetadataFilter2Days.Tag = 1 Then
            Exit Sub
        End If

        Try
            tvwMetadataFilter2Days.Tag = 1
            CheckAllChildNodes(e.Node, e.Node.Checked)

            Dim Node As TreeNode = e.Node
            Dim c As Integer

            ' Walks up every ancestor: a parent is checked only when all its children are. With 3
            ' children and 2 checked, c is 2, not 3, so the parent is unchecked, and so is each
            ' node above it.
            Do While Not Node.Parent Is Nothing

                ' How many children of this parent are checked?
                c = 0
                For Each Child As TreeNode In Node.Parent.Nodes
                    If Child.Checked Then c = c + 1
                Next
                ' If All children of parent are checked, check the parent
                ' too.
                Node.Parent.Checked = (c = Node.Parent.Nodes.Count)

                Node = Node.Parent
            Loop
            tvwMetadataFilter2Days.Tag = 0
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Walks the tree depth-first and copies the Checked state of each node tagged with a
    ''' LoggingEvent into the settings under the given scope. Callers pass 1 for the viewport tree
    ''' and 2 for the two-day tree. Untagged nodes are only walked through.
    ''' </summary>
    Private Sub UpdateMetadataFilter(ByVal node As TreeNode, ByVal scope As Integer)
        If node.Tag IsNot Nothing Then
            Dim log As LoggingEvent = TryCast(node.Tag, LoggingEvent)
            If Not log Is Nothing Then
                If (log.Type = 1) AndAlso (log.SubType = TWITTER_TAG_ID) Then
                    ' Twitter nodes are keyed by description rather than subtype, because they all
                    ' share the same subtype.
                    SetMetadataFilter(scope, log.Type, TWITTER_TAG_ID & ":" & log.Description, node.Checked)
                Else
                    SetMetadataFilter(scope, log.Type, log.SubType, node.Checked)
                End If

            End If
        End If

        For Each child As TreeNode In node.Nodes
            UpdateMetadataFilter(child, scope)
        Next

    End Sub

    ''' <summary>
    ''' Records one filter under the upper-cased SQL server name and the log's database ID, so each
    ''' log keeps its own filters. Nothing is recorded when no view or log is open.
    ''' </summary>
    Private Sub SetMetadataFilter(ByVal Scope As Integer, ByVal EventType As Integer, ByVal EventSubType As String, ByVal [Checked] As Boolean)
        If Not mView Is Nothing Then
            If Not mView.CurrentLog Is Nothing Then
                ' The builder pulls DataSource out of the connection string. Upper-casing makes
                ' server names that differ only in case share one key.
                Dim b As New System.Data.SqlClient.SqlConnectionStringBuilder(mView.CurrentLog.SQLConnection)
                mMetadataFilterSettings.Set(b.DataSource.ToUpper, mView.CurrentLog.DatabaseID, Scope, EventType, EventSubType, [Checked])
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces the in-memory settings with those parsed from My.Settings, then applies each stored
    ''' filter to the tree of its scope. Filters with any other scope are skipped. An exception,
    ''' such as Nodes(0) on an empty tree, ends the pass silently, and filters already applied stay
    ''' applied.
    ''' </summary>
    Private Sub LoadMetadataFilterSettings()
        Dim filter As MetadataFilterSettings.MetadataFilter
        Dim tree As TreeView
        Try

            tree = Nothing
            mMetadataFilterSettings = MetadataFilterSettings.FromXml(My.Settings.MetadataFilters)

            For Each metadataFilterSettingsKey As String In mMetadataFilterSettings.Settings.Keys
                ' Reset on each pass so an unknown scope never reuses the previous filter's tree.
                tree = Nothing
                filter = mMetadataFilterSettings.Settings(metadataFilterSettingsKey)
                If filter.Scope = 1 Then
                    tree = tvwMetadataFilterViewport
                ElseIf filter.Scope = 2 Then
                    tree = tvwMetadataFilter2Days
                End If
                If Not tree Is Nothing Then SetMetadataFilterCheckboxState(tree.Nodes(0), filter)
            Next
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Searches from the given node for the node a stored filter describes and sets its Checked
    ''' state. For type 1 and other types, the first match returns without visiting its children.
    ''' For type 4 the children are still visited. Node texts carry a leading space, hence the " "
    ''' prefix in the comparisons.
    ''' </summary>
    Private Sub SetMetadataFilterCheckboxState(ByVal node As TreeNode, ByVal filter As MetadataFilterSettings.MetadataFilter)
        Dim log As LoggingEvent = TryCast(node.Tag, LoggingEvent)
        If Not log Is Nothing Then
            Select Case filter.EventType
                Case 1
                    ' A composite Twitter key is compared by its text after the prefix;
                    ' "20000:news" matches the node " news".
                    If (filter.EventSubType.StartsWith(TWITTER_TAG_ID & ":")) Then
                        If (node.Text = " " + filter.EventSubType.Replace(TWITTER_TAG_ID & ":", "")) Then
                            node.Checked = filter.Value
                            Return
                        End If
                    Else
                        If log.Type = filter.EventType AndAlso filter.EventSubType = log.SubType.ToString() Then
                            node.Checked = filter.Value
                            Return
                        End If
                    End If
                Case 4
                    ' Hardware sub nodes are matched through the rows of mView.HardwareSubs: the
                    ' stored subtype must equal the row's ID and the node text must equal its
                    ' LINENAME.
                    For Each dr As DataRow In mView.HardwareSubs.Rows
                        If filter.EventSubType = dr("ID") AndAlso node.Text = (" " & dr("LINENAME")) Then node.Checked = filter.Value
                    Next
                Case Else
                    ' The integer SubType and the string EventSubType are compared through Visual
                    ' Basic's implicit conversion.
                    If log.Type = filter.EventType AndAlso log.SubType = filter.EventSubType Then
                        node.Checked = filter.Value
                        Return
                    End If
            End Select

        End If

        For Each child As TreeNode In node.Nodes
            SetMetadataFilterCheckboxState(child, filter)
        Next
    End Sub
    ''' <summary>
    ''' Serialises the whole settings object, not just the changed scope, and persists it
    ''' immediately.
    ''' </summary>
    Private Sub SaveMetadataFilterSettings()
        My.Settings.MetadataFilters = mMetadataFilterSettings.ToXml
        My.Settings.Save()
    End Sub
    ''' <summary>
    ''' Adds one for this node and one for every descendant to the ByRef count, so a caller starting
    ''' at 0 gets the subtree size.
    ''' </summary>
    Private Sub GetNodeCount(ByVal node As TreeNode, ByRef count As Integer)
        count = count + 1
        For Each child As TreeNode In node.Nodes
            GetNodeCount(child, count)
        Next
    End Sub
    ''' <summary>
    ''' Same walk as GetNodeCount, but counts only checked nodes.
    ''' </summary>
    Private Sub GetCheckedNodeCount(ByVal node As TreeNode, ByRef count As Integer)
        If node.Checked Then count = count + 1
        For Each child As TreeNode In node.Nodes
            GetCheckedNodeCount(child, count)
        Next
    End Sub


    ''' <summary>
    ''' Shows or hides the viewport filter tree as a drop-down under the checkbox. Filters only take
    ''' effect on hiding, which commits scope 1, saves the settings and re-lists events.
    ''' </summary>
    Private Sub chkMetadataFilter_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkMetadataFilter.CheckedChanged
        With tvwMetadataFilterViewport
            .Visible = chkMetadataFilter.Checked
            If .Visible = True Then
                .SuspendLayout()
                .Location = New Point(chkMetadataFilter.Left, chkMetadataFilter.Top + chkMetadataFilter.Height)
                .ResumeLayout()
                .Focus()
                .BringToFront()
            ElseIf .Nodes.Count <> 0 Then
                UpdateMetadataFilter(tvwMetadataFilterViewport.Nodes(0), 1)
                SaveMetadataFilterSettings()
                ListEvents()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Drop-down for the two-day filter tree. Hiding it commits scope 2, saves the settings and
    ''' re-lists events.
    ''' </summary>
    Private Sub chkMetadataFilter2Days_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkMetadataFilter2Days.CheckedChanged
        With tvwMetadataFilter2Days
            .Visible = chkMetadataFilter2Days.Checked
            If .Visible = True Then
                .SuspendLayout()
                .Location = New Point(chkMetadataFilter2Days.Left, chkMetadataFilter2Days.Top + chkMetadataFilter2Days.Height)
                .ResumeLayout()
                .Focus()
                .BringToFront()
            ElseIf .Nodes.Count <> 0 Then
                UpdateMetadataFilter(tvwMetadataFilter2Days.Nodes(0), 2)
                SaveMetadataFilterSettings()
                ListEvents()
            End If
        End With
    End Sub

    Private Sub txtMetadataFind2Days_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtMetadataFind2Days.TextChanged
        ' Find needs both items and text. The not-found label is hidden because an earlier result
        ' no longer applies to new text.
        cmdMetadataFind2Days.Enabled = (lvwMetadata2Days.Items.Count <> 0 AndAlso txtMetadataFind2Days.Text.Length <> 0)
        lblMetadataNotFound2Days.Visible = False
    End Sub

    Private Sub cmdMetadataFind2Days_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdMetadataFind2Days.Click
        MetadataFind(lvwMetadata2Days, txtMetadataFind2Days.Text, lblMetadataNotFound2Days)
    End Sub

    Private Sub lvwMetadata2Days_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles lvwMetadata2Days.KeyUp
        ' Ctrl+A selects every item, one item at a time.
        If e.KeyCode = Keys.A AndAlso e.Control Then
            For Each item As ListViewItem In lvwMetadata2Days.Items
                item.Selected = True
            Next
        End If
    End Sub

    ''' <summary>
    ''' Column widths are set only before the form finishes loading, so later layout passes keep the
    ''' widths the user has set.
    ''' </summary>
    Private Sub lvwMetadata2Days_Layout(ByVal sender As Object, ByVal e As LayoutEventArgs) Handles lvwMetadata2Days.Layout
        If mbLoaded = False Then
            lvwMetadata2Days.Columns(0).Width = 100
            lvwMetadata2Days.Columns(1).Width = 120
            lvwMetadata2Days.Columns(2).Width = 120
            lvwMetadata2Days.Columns(3).Width = 500
        End If
    End Sub

    ''' <summary>
    ''' The Static flag ignores a double-click that arrives while the previous one is still being
    ''' handled. The row's StartTime is converted to local time and made an offset from CurrentDay:
    ''' 14:30 on CurrentDay gives 14:30:00. Playback starts only if it is not already playing.
    ''' </summary>
    Private Sub lvwMetadata2Days_MouseDoubleClick(ByVal sender As System.Object, ByVal e As MouseEventArgs) Handles lvwMetadata2Days.MouseDoubleClick
        Static inDoubleClick As Boolean
        If Not inDoubleClick Then
            inDoubleClick = True
            Me.Cursor = Cursors.WaitCursor
            Dim hit As ListViewHitTestInfo = lvwMetadata2Days.HitTest(e.Location)
            If Not hit.Item Is Nothing Then
                Dim dr As DataRow = TryCast(hit.Item.Tag, DataRow)
                Dim d As Date

                If Not dr Is Nothing AndAlso Date.TryParse(dr("StartTime"), d) Then
                    If Not mView Is Nothing Then
                        ' ToLocalTime treats a parsed time with no zone information as UTC.
                        mView.SetCursorPosition(d.ToLocalTime().Subtract(mView.CurrentDay))
                        If mView.PlayState <> UIViewModel.PlayStateEnum.Playing Then mView.Play()
                        mView.CentreViewOnCursorPosition()
                    End If
                End If
            End If
            Me.Cursor = Cursors.Default
            inDoubleClick = False
        End If
    End Sub

    ''' <summary>
    ''' A left press arms dragging for MouseMove. A right press over an item builds and shows the
    ''' context menu. Other buttons do nothing.
    ''' </summary>
    Private Sub lvwMetadata2Days_MouseDown(ByVal sender As System.Object, ByVal e As MouseEventArgs) Handles lvwMetadata2Days.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            mbMetadataStartDrag = True
            Exit Sub
        End If
        If e.Button <> Windows.Forms.MouseButtons.Right Then Exit Sub
        Dim hit As ListViewHitTestInfo = lvwMetadata2Days.HitTest(e.Location)
        If Not hit.Item Is Nothing Then
            Dim subitem As ListViewItem.ListViewSubItem
            Dim description As String
            Dim urls As List(Of String)
            ' Links found in the description column, SubItems(3), fill the Open Link submenu.
            subitem = hit.Item.SubItems(3) : description = subitem.Text : urls = ExtractLinks(description) : subitem.Text = description


            mnuMetadataSelect.Enabled = Not lvwMetadata2Days.SelectedItems Is Nothing AndAlso lvwMetadata2Days.SelectedItems.Count = 1
            ' A non-zero Count converts to True.
            If urls.Count Then
                mnuMetadataOpenLink.Visible = True
                mnuMetadataSeparatorOpenLink.Visible = True
                mnuMetadataOpenLink.Tag = urls
                ' Handlers are detached before the old items are cleared, so the discarded items
                ' no longer reference MetadataLinkClicked.
                For Each d As ToolStripItem In mnuMetadataOpenLink.DropDownItems
                    RemoveHandler d.Click, AddressOf MetadataLinkClicked
                Next
                mnuMetadataOpenLink.DropDownItems.Clear()
                For Each url As String In urls
                    AddHandler mnuMetadataOpenLink.DropDownItems.Add(url).Click, AddressOf MetadataLinkClicked
                Next
            Else
                mnuMetadataOpenLink.Visible = False
                mnuMetadataSeparatorOpenLink.Visible = False
                mnuMetadataOpenLink.Tag = ""
            End If

            mnuMetadataCopyDescription.Text = If(lvwMetadata2Days.SelectedItems.Count = 1, "Copy Description", "Copy Descriptions")
            If lvwMetadata2Days.SelectedItems.Count = 1 Then


                Dim record As DataRow = TryCast(hit.Item.Tag, DataRow)
                If Not record Is Nothing Then
                    ' Appending "" turns DBNull into an empty string, and > "" tests for non-empty
                    ' text. Title "Song" and Artist "Band" give "Export Song by Band...". Without
                    ' both, the description is used.
                    If (record("Title") & "") > "" AndAlso (record("Artist") & "") > "" Then
                        ' The title text is cut to EXPORT_CAPTION_MAX_LENGTH (50) characters before
                        ' "..." is added.
                        mnuMetadataExport.Text = "Export " & Strings.Left(record("Title") & " by " & record("Artist") & "", EXPORT_CAPTION_MAX_LENGTH) & "..."
                    Else
                        mnuMetadataExport.Text = "Export " & Strings.Left(record("Description") & "", EXPORT_CAPTION_MAX_LENGTH) & "..."
                    End If
                    mnuMetadataExport.Enabled = True
                Else
                    mnuMetadataExport.Enabled = False
                End If
            Else
                mnuMetadataExport.Text = "Export selected items"
                mnuMetadataExport.Enabled = True
            End If
            ' The Tag tells the shared context menu which list it was opened from.
            cmsMetadataItem.Tag = lvwMetadata2Days
            cmsMetadataItem.Show(lvwMetadata2Days.PointToScreen(e.Location))
        End If

    End Sub


    ''' <summary>
    ''' The Static point starts at the location of the first move. A drag starts only after the
    ''' pointer has moved since the last event while a left press is armed. It carries the DataRows
    ''' of all selected items. Clearing the flag afterwards limits each press to one drag.
    ''' </summary>
    Private Sub lvwMetadata2Days_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles lvwMetadata2Days.MouseMove
        Static mouseDown As Point = e.Location
        If mouseDown.X <> e.X OrElse mouseDown.Y <> e.Y Then
            If mbMetadataStartDrag Then
                Dim l As New List(Of DataRow)
                For Each item As ListViewItem In lvwMetadata2Days.SelectedItems
                    l.Add(item.Tag)
                Next
                lvwMetadata2Days.DoDragDrop(l, DragDropEffects.Copy)
                mbMetadataStartDrag = False
            End If
            mouseDown = e.Location
        End If
    End Sub

    ''' <summary>
    ''' A non-zero Count converts to True. When not playing, the cursor moves to the first selected
    ''' row's local start time. Unlike the double-click handler, this sets an absolute time rather
    ''' than an offset.
    ''' </summary>
    Private Sub lvwMetadata2Days_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As EventArgs) Handles lvwMetadata2Days.SelectedIndexChanged
        If Not lvwMetadata2Days.SelectedItems Is Nothing AndAlso lvwMetadata2Days.SelectedItems.Count Then
            Dim dr As DataRow = TryCast(lvwMetadata2Days.SelectedItems(0).Tag, DataRow)
            Dim d As Date
            If Not dr Is Nothing AndAlso Date.TryParse(dr("StartTime"), d) Then
                If Not mView Is Nothing Then
                    If mView.PlayState <> UIViewModel.PlayStateEnum.Playing Then
                        mView.CursorPosition = d.ToLocalTime()
                    End If
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' The event list, EPG tree and EPG detail are cleared before the licence check, so earlier
    ''' data is gone even when the licence is refused.
    ''' </summary>
    Private Sub OnLogOpened()
        lvwEvents.BeginUpdate()
        lvwEvents.Items.Clear()
        lvwEvents.EndUpdate()

        tvwEpgItems.BeginUpdate()
        tvwEpgItems.Nodes.Clear()
        tvwEpgItems.EndUpdate()

        DisplayEpgItem(Nothing)
        lblEpgCount.Text = "Found 0 items"

        ' Only Ok and Expiring load the log. Any other state just shows a warning.
        Select Case mView.GetLicenseState(True)
            Case UIViewModel.PsLicenseEnum.Ok, UIViewModel.PsLicenseEnum.Expiring
                If Not mView.CanAccessCurrentLogDirectory() Then
                    ' A temporary TopMost owner keeps the message box above other windows, and
                    ' Using disposes it.
                    Using form As Form = New Form With {.TopMost = True}
                        MessageBox.Show(form, String.Format("Myriad Logging Playback could not connect to the Audio folder of the log '{0}':{1}{1}{2}{1}{1}Audio playback will not be available until this folder can be accessed.  The root path may not have been set in Myriad Logging Recorder Options, or the Log Directory may not have been shared.", mView.CurrentLog.LogName, Environment.NewLine, mView.CurrentLog.LogRootDirectory), My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End Using
                End If
                ClearCompilation(False)
                lblCursorDate.Visible = True
                cboEventType.DataSource = mView.EventTypes
                cboEventType.DisplayMember = "Item2"
                cboEventType.ValueMember = "Item1"
                If Not mView.EpgEnabled Then
                    pnlEpgOuter.Visible = False
                    cboSearchEpgProgramme.Text = ""
                End If
                lblSearchEPGProgramme.Visible = mView.EpgEnabled
                cboSearchEpgProgramme.Visible = mView.EpgEnabled
                ' The logo loads on a thread-pool thread so the UI thread is not blocked.
                ThreadPool.QueueUserWorkItem(Sub() LoadCustomLogo())

                mMetadataDisplay.Clear()
                mMetadataRows.Clear()

                ' Order matters: hardware subs must be loaded and the filter trees filled before
                ' LoadMetadataFilterSettings. It reads each tree's Nodes(0) and matches against
                ' HardwareSubs.
                ShowHideRibbonQualityTab()
                LoadMetadataHardwareSubs()
                LoadMetadataTwitterAccounts()
                FillMetadataFilterList()
                LoadMetadataFilterSettings()
                RenderCurrentMetadataHtml(webMetadata)
                cboEventType.SelectedValue = mLastSearchEventType
            Case Else
                Dim form As System.Windows.Forms.Form = New System.Windows.Forms.Form With {.TopMost = True}
                MessageBox.Show(form, String.Format("Your {0} License for the '{1}' Logging Server is not valid.", "Myriad Logging", mView.CurrentLog.LogName), My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Select
    End Sub

    ''' <summary>
    ''' Runs after a day finishes loading. It restarts both timers, restores the last searched event
    ''' type and refreshes the day buttons.
    ''' </summary>
    Private Sub OnLogDayChanged()
        mEventTimer.Start()
        mSegmentQueryTimer.Start()
        cboEventType.SelectedValue = mLastSearchEventType
        EnablePrevNextButtons()
    End Sub

    ''' <summary>
    ''' Previous is enabled when data exists before CurrentDay. Next is enabled only when data runs
    ''' past the end of CurrentDay. With CurrentDay on Monday at 00:00 and data until Tuesday at
    ''' 10:00, Next is enabled.
    ''' </summary>
    Private Sub EnablePrevNextButtons()
        cmdMovePrevDay.Enabled = mView.FirstAvailableTime < mView.CurrentDay
        cmdMoveNextDay.Enabled = mView.LastAvailableTime > mView.CurrentDay.AddDays(1)
    End Sub

    ''' <summary>
    ''' Sends engine status changes to the form's handlers. Any other status is ignored.
    ''' </summary>
    Private Sub mView_StatusChange(sender As Object, e As UIViewModel.EngineEventArgs) Handles mView.StatusChange
        Select Case e.EventType
            Case UIViewModel.PlaybackEngineStatusEnum.LoadDayCompleted
                OnLogDayChanged()

            Case UIViewModel.PlaybackEngineStatusEnum.LogOpened
                OnLogOpened()

            Case UIViewModel.PlaybackEngineStatusEnum.EventsLoaded
                ListEvents()
                RenderCurrentMetadataHtml(webMetadata)

        End Select
    End Sub

#Region "Metadata"

    ''' <summary>
    ''' Enter in the find box acts like clicking Find.
    ''' </summary>
    Private Sub txtMetadataFind_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtMetadataFind.KeyUp
        If e.KeyCode = Keys.Enter Then
            cmdMetadataFind_Click(sender, EventArgs.Empty)
        End If
    End Sub

    Private Sub txtMetadataFind2Days_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtMetadataFind2Days.KeyUp
        If e.KeyCode = Keys.Enter Then
            cmdMetadataFind2Days_Click(sender, EventArgs.Empty)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' When both panels are hidden, the whole second pane of splitMain collapses. The ribbon
    ''' checkboxes and each sub-panel follow the view flags.
    ''' </summary>
    Private Sub MetadataCompilationPanelsDisplay()
        If Not mView.ShowMetadataPanel AndAlso Not mView.ShowCompilationPanel Then
            splitMetadataCompilation.Visible = False
            splitMain.Panel2Collapsed = True
        Else
            splitMetadataCompilation.Visible = True
            splitMain.Panel2Collapsed = False
        End If
        mRibbon.DisplayCompilationPanel.IsChecked = mView.ShowCompilationPanel
        mRibbon.DisplayMetadataPanel.IsChecked = mView.ShowMetadataPanel
        splitMetadataCompilation.Panel1Collapsed = Not mView.ShowMetadataPanel
        splitMetadataCompilation.Panel2Collapsed = Not mView.ShowCompilationPanel
    End Sub


    ''' <summary>
    ''' The new position is an offset from CurrentDay and must stay within the two days shown. With
    ''' CurrentDay on Monday at 00:00 and the cursor on Tuesday at 23:59:57, the offset is 2 days
    ''' and 2 seconds, so the seek is refused. If no audio exists after the target in view, playback
    ''' stops at the last available time.
    ''' </summary>
    Private Sub cmdSeekForward1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSeekForward1.Click
        Dim v As TimeSpan

        If mView Is Nothing Then Exit Sub

        v = mView.CursorPosition.Add(TimeSpan.FromSeconds(5)) - mView.CurrentDay

        If v >= TimeSpan.FromDays(2) Then
            Using form As Form = New Form With {.TopMost = True}
                MessageBox.Show(form, "Cannot skip forwards by 5 seconds within the currently viewed days.  Use the Next Day button at the top right.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Using
            Exit Sub
        End If

        If Not mView.FirstAudioAfterTimespanIsInCurrentView(v) Then
            mView.Stop()
            mView.SetCursorPosition(mView.LastAvailableTime - mView.CurrentDay)
        Else
            mView.SetCursorPosition(v)
        End If
    End Sub

    ''' <summary>
    ''' A negative offset would fall before CurrentDay, outside the days shown, so the seek is
    ''' refused.
    ''' </summary>
    Private Sub cmdSeekBack1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSeekBack1.Click
        Dim v As TimeSpan

        If mView Is Nothing Then Exit Sub
        v = mView.CursorPosition.Subtract(TimeSpan.FromSeconds(5)) - mView.CurrentDay

        If v < TimeSpan.Zero Then
            Using form As Form = New Form With {.TopMost = True}
                MessageBox.Show(form, "Cannot skip backwards by 5 seconds within the currently viewed days.  Use the Previous Day button at the top left to move backwards.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Using
            Exit Sub
        End If
        mView.SetCursorPosition(v)
    End Sub

    ''' <summary>
    ''' If the range starts on neither CurrentDay nor the day after, CurrentDay moves to its start
    ''' so the range is in view. The cursor is then set to that absolute time, and playback starts
    ''' centred on it.
    ''' </summary>
    Private Sub lvwCompilation_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles lvwCompilation.MouseDoubleClick
        Dim hit As ListViewHitTestInfo
        Dim r As CompilationTimeRange
        Dim d As Date

        If mView Is Nothing Then Exit Sub
        If Not mView.IsLogOpen Then Exit Sub

        hit = lvwCompilation.HitTest(e.Location)
        If hit.Item Is Nothing Then Exit Sub

        r = TryCast(hit.Item.Tag, CompilationTimeRange)
        If mView.IsPlaying Then mView.Stop()
        ' Comparing year, month and day separately ignores the time of day in both values.
        If (r.StartTime.Year <> mView.CurrentDay.Year) Or (r.StartTime.Month <> mView.CurrentDay.Month) Or (r.StartTime.Day <> mView.CurrentDay.Day) Then
            d = mView.CurrentDay.AddDays(1)
            If (r.StartTime.Year <> d.Year) Or (r.StartTime.Month <> d.Month) Or (r.StartTime.Day <> d.Day) Then
                mView.CurrentDay = r.StartTime
            End If
        End If
        mView.CursorPosition = r.StartTime
        mView.Play()
        mView.CentreViewOnCursorPosition()
    End Sub

#Region "Main Menu Events"
#End Region

    ''' <summary>
    ''' Selection bounds are stored as offsets from CurrentDay, not as absolute times.
    ''' </summary>
    Private Sub cmdSetStart_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSetStart.Click
        If mView Is Nothing Then Exit Sub
        mView.Selection.StartTimeSpan = mView.CursorPosition.Subtract(mView.CurrentDay)
    End Sub
    Private Sub cmdSetEnd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSetEnd.Click
        If mView Is Nothing Then Exit Sub
        mView.Selection.EndTimeSpan = mView.CursorPosition.Subtract(mView.CurrentDay)
    End Sub

    ''' <summary>
    ''' Forwards the time view's request to the shared compilation routine.
    ''' </summary>
    Private Sub ctlTimeView_AddSelectionToCompilation(ByVal sender As Object, ByVal e As EventArgs) Handles ctlTimeView.AddSelectionToCompilation
        AddSelectionToCompilation()
    End Sub

    ''' <summary>
    ''' Reuses the Export Selection button's handler, so both routes behave the same.
    ''' </summary>
    Private Sub ctlTimeView_ExportSelection(ByVal sender As Object, ByVal e As EventArgs) Handles ctlTimeView.ExportSelection
        cmdExportSelection_Click(sender, e)
    End Sub

End Class
