' Partial main form logic for playback volume, selection export and playback, and building a
' compilation list from log events, together with sizing the hosted WPF ribbon, showing or hiding
' its quality tab from a per-log database setting, and the metadata list view's mouse and keyboard
' behaviour. Most handlers act on the shared view model mView: they read its selection,
' available-audio bounds and current log, or drive its cursor and playback. The right-click
' handler stores the source list view in cmsMetadataItem.Tag, and the add-to-compilation menu
' handlers read it back from there. The left-button handler arms mbMetadataStartDrag, and the next
' mouse move that changes position consumes it to start a drag.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Security
Imports System.Text.RegularExpressions
Imports System.Windows.Interop
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics
Imports GaldeLio.MLCore5
Imports DevComponents.WpfRibbon
Imports NAudio.Wave
Imports Prism.Regions
Partial Public Class frmMain
    Inherits Form
    Implements IMessageFilter
#Region "Member Objects"

#End Region


    ''' <summary>
    ''' Divides the percent by 100 and passes the result to ToRange with bounds 0 and 1, so a slider
    ''' value of 75 becomes 0.75 before bounding.
    ''' </summary>
    Private Sub SetViewVolume(volumePercent As Integer)
        Me.Volume = ToRange(volumePercent / 100, 0.0, 1.0)
    End Sub

    ''' <summary>
    ''' Any change to the slider also clears the view's mute flag, so adjusting volume while muted
    ''' makes the audio audible again; the tooltip is rebuilt each time to show the new percentage.
    ''' </summary>
    Private Sub tbVolume_ValueChanged(sender As Object, e As EventArgs) Handles tbVolume.ValueChanged
        SetViewVolume(tbVolume.Value)
        If mView IsNot Nothing Then
            mView.IsMuted = False
        End If
        tipMain.SetToolTip(tbVolume, "Volume " & tbVolume.Value & "%")
    End Sub

    ''' <summary>
    ''' Wraps the view's current selection in a one-item range list and opens the compilation dialog
    ''' in export mode, modal to this form; the wait cursor stays until the dialog closes.
    ''' mView_OnExportSelection also routes here.
    ''' </summary>
    Private Sub cmdExportSelection_Click(sender As Object, e As EventArgs) Handles cmdExportSelection.Click
        Me.Cursor = Cursors.WaitCursor
        Dim Listing As New List(Of CompilationTimeRange)
        Dim item As New CompilationTimeRange
        ' Selection dates are converted to UTC here, unlike the add-to-compilation paths, which
        ' pass local times to the CompilationTimeRange constructor.
        item.StartTime = mView.Selection.StartDate.ToUniversalTime
        item.EndTime = mView.Selection.EndDate.ToUniversalTime
        Listing.Add(item)
        Using frmDialog As New frmCompilation
            frmDialog.IsExporting = True
            frmDialog.View = mView
            frmDialog.CompilationTimeRanges = Listing
            frmDialog.LogInfo = mView.CurrentLog
            frmDialog.ShowDialog(Me)
        End Using
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub cmdZoomToSelection_Click(sender As Object, e As EventArgs)
        mView.ZoomToSelection()
    End Sub

#Region "Member vars"

    ''' <summary>
    ''' Constructed with this form as its argument when the form instance is created.
    ''' </summary>
    Private _FormWatcher As New FormWatcher(Me)
    ''' <summary>
    ''' Normal and bold variants of the same 8 pt face for the EPG tree.
    ''' </summary>
    Private mEpgTreeFontNormal As New Font("Tahoma", 8)
    Private mEpgTreeFontBold As New Font("Tahoma", 8, FontStyle.Bold)
    ''' <summary>
    ''' Created in the constructor and registered with the application's disposables list rather
    ''' than disposed by this form.
    ''' </summary>
    Private WithEvents mCurrentFont As Font
    Private mScrollingTextTimer As Timer
    Private hScroll As Integer
    Private mMetadataFilterSettings As New MetadataFilterSettings
    Private mruLogs As New List(Of MruLog)
    Private mMetadataDisplay As New List(Of LoggingEvent)
    Private mMetadataHtml As String = String.Empty
    Private mMetadataRows As New List(Of CurrentMetadataRow)
    Private WithEvents mSegmentQueryTimer As Timer
    Private WithEvents mEventTimer As Timer
    ''' <summary>
    ''' EPG sorting starts on column index 1, ascending.
    ''' </summary>
    Private mEpgSortIndex As Integer = 1
    Private mEpgSortAscending As Boolean = True
    Private WithEvents tmrNudge As System.Timers.Timer
    ''' <summary>
    ''' Starts at (-1, -1) rather than the origin, so the first real mouse position recorded is
    ''' distinguishable from the initial value.
    ''' </summary>
    Private mLastListviewMouseEvent As Point = New Point(-1, -1)

#End Region

#Region "Events"
#End Region

    ''' <summary>
    ''' Sizing the ribbon host runs here rather than in the constructor because the ribbon must
    ''' already be connected to a presentation source. The splash screen is then marked ready,
    ''' closed and its reference cleared, so a later Shown event does not touch it again.
    ''' </summary>
    Private Sub frmMain_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        Me.SizeRibbonHost()
        If My.Application.mfrmSplash IsNot Nothing Then
            With My.Application.mfrmSplash
                .SetCurrentAction("Ready.")
                .LoadComplete()
                .Close()
            End With
            My.Application.mfrmSplash = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Measures the WPF ribbon with unlimited space to get its desired size in device-independent
    ''' units, then converts that to device pixels with the composition target's TransformToDevice
    ''' matrix. At 144 DPI the matrix scales by 1.5, so a desired height of 120 becomes a host
    ''' height of 180 pixels. PresentationSource.FromVisual returns Nothing for a visual not yet
    ''' shown, which is why this runs from Shown.
    ''' </summary>
    Private Sub SizeRibbonHost()

        Dim desired As New System.Windows.Size(Double.PositiveInfinity, Double.PositiveInfinity)
        mRibbon.Measure(desired)
        Dim matrix As System.Windows.Media.Matrix = System.Windows.PresentationSource.FromVisual(mRibbon).CompositionTarget.TransformToDevice

        Dim logicalSize As New Size(CInt(mRibbon.ActualWidth), CInt(mRibbon.ActualHeight))
        Dim vect As New System.Windows.Vector(mRibbon.DesiredSize.Width, mRibbon.DesiredSize.Height)
        Dim deviceSize As System.Windows.Vector = matrix.Transform(vect)

        ctlRibbonHost.Height = CInt(deviceSize.Y)
        ' The split container sits 4 pixels below the ribbon host and fills the rest of the client
        ' area, leaving a 2-pixel bottom margin.
        splitMain.Top = ctlRibbonHost.Top + ctlRibbonHost.Height + 4
        splitMain.Height = Me.ClientRectangle.Height - splitMain.Top - 2

    End Sub

    ''' <summary>
    ''' Shows the ribbon's quality tab only when the open log has an Audio.CreatePreviews row in
    ''' LogSettings whose value Val reads as non-zero; "1" shows it, while "0" or text starting with
    ''' a non-digit hides it. No open log, no matching row, or any exception opening the connection
    ''' or reading leaves the flag False, so the tab is collapsed.
    ''' </summary>
    Private Sub ShowHideRibbonQualityTab()

        Dim translationEnabled As Boolean
        Try
            If mView Is Nothing OrElse mView.IsLogOpen = False Then
                translationEnabled = False
            Else
                Using conn As New SqlConnection(mView.CurrentLog.SQLConnection)
                    conn.Open()
                    Dim sql As String = "SELECT [Value] FROM [LogSettings] WHERE [Name] = @SettingName AND [LogID] = @LogID"
                    Using cmd As New SqlCommand(sql, conn)
                        cmd.Parameters.AddWithValue("@SettingName", "Audio.CreatePreviews")
                        cmd.Parameters.AddWithValue("@LogID", mView.CurrentLog.DatabaseID)
                        Using reader As SqlDataReader = cmd.ExecuteReader
                            If reader.Read Then
                                ' Only the first returned row is read; any further rows with the
                                ' same name and log ID are ignored.
                                translationEnabled = Val(reader("Value")) <> 0
                            End If
                        End Using
                    End Using
                End Using
            End If
        Catch ex As Exception
            translationEnabled = False
        End Try

        mRibbon.QualityTab.Visibility = If(translationEnabled, Windows.Visibility.Visible, Windows.Visibility.Collapsed)

        ' When the tab is collapsed, the ribbon is switched to its first tab so the hidden tab
        ' cannot stay selected.
        If mRibbon.QualityTab.Visibility = Windows.Visibility.Collapsed Then
            mRibbon.SelectTab(0)
        End If

    End Sub

    ''' <summary>
    ''' InitializeComponent must run first so the designer controls exist before the fields below
    ''' are set. Because the timers are declared WithEvents, assigning them here attaches any
    ''' Handles-clause handlers for them.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        mPrePostRollTimes = New List(Of PrePostRollTime)
        mCurrentFont = New Font("Tahoma", 10, FontStyle.Bold)
        My.Application.Disposables.Add(mCurrentFont)
        mSegmentQueryTimer = New Timer
        mEventTimer = New Timer
        tmrNudge = New System.Timers.Timer
    End Sub


#Region "Compilation"

    ''' <summary>
    ''' Plays the selection only if its start falls inside the log's available audio range. Each
    ''' message box gets a throwaway topmost owner form so it appears above other windows, and the
    ''' Using block disposes that owner once the box closes. A non-success engine code is shown by
    ''' its enum name.
    ''' </summary>
    Private Sub cmdPlaySelection_Click(sender As Object, e As EventArgs)
        If mView.Selection.HasSelection Then
            If mView.Selection.StartDate < mView.FirstAvailableTime Then
                Using owner As New Form With {.TopMost = True}
                    MessageBox.Show(owner, "The current selection cannot be played as it is before the first available audio for this Log.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End Using
                Exit Sub
            End If
            If mView.Selection.StartDate > mView.LastAvailableTime Then
                Using owner As New Form With {.TopMost = True}
                    MessageBox.Show(owner, "The current selection cannot be played as it is after the last available audio for this Log.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End Using
                Exit Sub
            End If
            Dim result As IPlaybackEngine.EngineReturnCodeEnum = mView.PlaySelection()
            If result <> IPlaybackEngine.EngineReturnCodeEnum.Success Then
                Using owner As New Form With {.TopMost = True}
                    MessageBox.Show(owner, $"Could not start playback from the selection Start Time due to the following error:{Environment.NewLine}{Environment.NewLine}{result.ToString}", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End Using
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Opens the recurrence dialog and, on OK, copies every segment from its list into the
    ''' compilation list inside a single BeginUpdate/EndUpdate pair. Each row holds local start and
    ''' end text, a duration, and the range's source, and the CompilationTimeRange is kept in the
    ''' row's Tag. Paired trace calls bracket the method on entry and exit.
    ''' </summary>
    Private Sub cmdCompileRecurrence_Click(sender As Object, e As EventArgs) Handles cmdCompileRecurrence.Click
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", "cmdCompileRecurrence_Click", "D:\Developer\Repos\MyriadLogging5\MLPlayback5\frmMain.vb", 2401)

        Using frmDialog As New frmAddRecurrent
            frmDialog.View = mView
            Dim result As DialogResult = frmDialog.ShowDialog(Me)
            If result = DialogResult.OK Then
                lvwCompilation.BeginUpdate()
                For Each lvi As ListViewItem In frmDialog.lvwSegments.Items
                    ' Each dialog row's Tag is expected to be a TimeRange carrying UTC start and
                    ' end.
                    Dim seg As TimeRange = lvi.Tag
                    Dim tr As New CompilationTimeRange(mView.CurrentLog, seg.StartUTC, seg.EndUTC, seg.Description)
                    Dim newItem As ListViewItem

                    ' The backslashes escape the colons so they are always printed literally,
                    ' regardless of the culture's time separator; HH gives a 24-hour clock.
                    newItem = lvwCompilation.Items.Add($"{tr.StartTime.ToLocalTime.ToShortDateString} {tr.StartTime.ToLocalTime.ToString("HH\:mm\:ss")}")

                    newItem.SubItems.Add($"{tr.EndTime.ToLocalTime.ToShortDateString} {tr.EndTime.ToLocalTime.ToString("HH\:mm\:ss")}")
                    Dim ts = tr.EndTime - tr.StartTime
                    ' Rounds the duration up to the next whole second: a 10.3 s range leaves
                    ' 3,000,000 ticks over a whole second, so the offset is 7,000,000 ticks and
                    ' the row shows 00:00:11. Exact whole seconds are left unchanged.
                    If ts.Ticks Mod TimeSpan.TicksPerSecond > 0 Then
                        Dim offset As Long = TimeSpan.TicksPerSecond - ts.Ticks Mod TimeSpan.TicksPerSecond
                        ts = TimeSpan.FromTicks(ts.Ticks + offset)
                    End If
                    newItem.SubItems.Add(ts.ToString("hh\:mm\:ss"))
                    newItem.SubItems.Add(tr.Source)
                    newItem.Tag = tr
                Next
                lvwCompilation.EndUpdate()
                ' Called after the rows are added so the compilation buttons reflect the new item
                ' count.
                Me.EnableCompilationButtons()
            End If
        End Using

        ___BRDebug.ExitMethod2(DebugMode.Normal, "", "cmdCompileRecurrence_Click", "D:\Developer\Repos\MyriadLogging5\MLPlayback5\frmMain.vb", 2438)
    End Sub

    ''' <summary>
    ''' Keeps an 8-pixel right margin for the events list, right-aligns the clear button with the
    ''' list's right edge, and leaves room below the list for the search button plus 16 pixels.
    ''' </summary>
    Private Sub pnlSearchEventsInner_Resize(sender As Object, e As EventArgs) Handles pnlSearchEventsInner.Resize
        lvwEvents.Width = pnlSearchEventsInner.ClientSize.Width - lvwEvents.Left - 8
        cmdClearSearch.Left = lvwEvents.Left + lvwEvents.Width - cmdClearSearch.Width
        lvwEvents.Height = pnlSearchEventsInner.ClientSize.Height - lvwEvents.Top - cmdSearch.Height - 16
    End Sub

    ''' <summary>
    ''' Uses the pre-roll configured for the event's type and subtype, and the event's start and end
    ''' converted to local time; EndTime.Value is read directly, so this path depends on the event
    ''' having an end time.
    ''' </summary>
    Private Sub ctlTimeView_AddToCompilation(sender As Object, e As TimeView.PlaybackEventEventArgs) Handles ctlTimeView.AddToCompilation
        If e.Item IsNot Nothing Then
            Dim preRoll As TimeSpan = GetPrePostRollTime(e.Item.Type, e.Item.SubType)

            AddEventToCompilation(New CompilationTimeRange(mView.CurrentLog,
                                                           e.Item.StartTime.ToLocalTime, e.Item.EndTime.Value.ToLocalTime, e.Item.DisplayText),
                                  e.Item.DisplayText,
                                  preRoll)
        End If
    End Sub

    ''' <summary>
    ''' Scans the metadata rows in order for one whose ID column, read with Val, equals the event's
    ''' database ID. The first match is selected alone, its tab (index 1) is shown, and it is
    ''' scrolled into view and focused; with no match nothing changes.
    ''' </summary>
    Private Sub ctlTimeView_FindInList(sender As Object, e As TimeView.PlaybackEventEventArgs) Handles ctlTimeView.FindInList
        For Each lvi As ListViewItem In lvwMetadataViewport.Items
            Dim dr As DataRow = lvi.Tag
            If Val(dr("ID")) = e.Item.DatabaseID Then
                lvwMetadataViewport.SelectedItems.Clear()
                tabMetadata.SelectedIndex = 1
                lvi.Selected = True
                lvi.EnsureVisible()
                lvwMetadataViewport.Focus()
                Exit For
            End If
        Next lvi
    End Sub

    Private Sub ctlTimeView_SelectionChanged(sender As Object, e As EventArgs) Handles ctlTimeView.SelectionChanged
        ' Any selection change in the time view switches the ribbon to tab index 2.
        mRibbon.SelectTab(2)
    End Sub

    Private Sub mView_OnExportSelection(sender As Object, e As EventArgs) Handles mView.OnExportSelection
        cmdExportSelection_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Plays from the end of the selection after two range checks. The upper check subtracts
    ''' PlaySelectionEndOffset seconds first, so with an end of 12:00:30 and an offset of 10 it
    ''' compares 12:00:20 against the last available time. An end slightly past the last audio
    ''' therefore still passes when the offset point is inside it.
    ''' </summary>
    Private Sub cmdPlaySelectionEnd_Click(sender As Object, e As EventArgs)
        If mView.Selection.HasSelection Then
            If mView.Selection.EndDate < mView.FirstAvailableTime Then
                Using owner As New Form With {.TopMost = True}
                    MessageBox.Show(owner, "The end of the current selection cannot be played as it is before the first available audio for this Log.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End Using
                Exit Sub
            End If
            If mView.Selection.EndDate.Subtract(TimeSpan.FromSeconds(My.Settings.PlaySelectionEndOffset)) > mView.LastAvailableTime Then
                Using owner As New Form With {.TopMost = True}
                    MessageBox.Show(owner, "The end of the current selection cannot be played as it is after the last available audio for this Log.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End Using
                Exit Sub
            End If
            Dim result As IPlaybackEngine.EngineReturnCodeEnum = mView.PlaySelectionEnd
            If result <> IPlaybackEngine.EngineReturnCodeEnum.Success Then
                Using owner As New Form With {.TopMost = True}
                    MessageBox.Show(owner, $"Could not start playback from the end of the current selection End Time due to the following error:{Environment.NewLine}{Environment.NewLine}{result.ToString}", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds PlaybackEvent objects from the selected rows of one of three list views. The two
    ''' metadata views keep DataRow tags that are copied field by field, and the events view keeps
    ''' PlaybackEvent tags used directly; any other list view yields no events. An exception while
    ''' collecting is swallowed, so the events collected before it are still processed.
    ''' </summary>
    Private Sub AddListviewItemsToCompilationWithPreRoll(lvw As ListView, preRoll As TimeSpan, usePreRollParam As Boolean)

        If lvw IsNot Nothing AndAlso lvw.SelectedItems IsNot Nothing AndAlso lvw.SelectedItems.Count <> 0 Then
            Me.Cursor = Cursors.WaitCursor
            Dim Listing As New List(Of CompilationTimeRange)
            Dim DisplayTexts As New List(Of String)
            Dim lvi As PlaybackEvent = Nothing
            Dim dr As DataRow
            Dim LoggingEvents As New List(Of PlaybackEvent)
            Try
                If lvw Is lvwMetadataViewport Then
                    For Each li As ListViewItem In lvw.SelectedItems
                        dr = TryCast(li.Tag, DataRow)
                        lvi = New PlaybackEvent
                        ' Concatenating with an empty string turns a DBNull column into an empty
                        ' string instead of failing.
                        lvi.Title = dr("Title") & ""
                        lvi.Artist = dr("Artist") & ""
                        lvi.Description = dr("Description") & ""
                        lvi.StartTime = dr("StartTime")
                        ' A DBNull end time becomes an empty Date? so the later HasValue check can
                        ' reject it.
                        lvi.EndTime = If(IsDBNull(dr("EndTime")), Nothing, CType(dr("EndTime"), Date?))
                        LoggingEvents.Add(lvi)
                    Next li
                ElseIf lvw Is lvwMetadata2Days Then
                    For Each li As ListViewItem In lvw.SelectedItems
                        dr = TryCast(li.Tag, DataRow)
                        lvi = New PlaybackEvent
                        lvi.Title = dr("Title") & ""
                        lvi.Artist = dr("Artist") & ""
                        lvi.Description = dr("Description") & ""
                        lvi.StartTime = dr("StartTime")
                        lvi.EndTime = If(IsDBNull(dr("EndTime")), Nothing, CType(dr("EndTime"), Date?))
                        LoggingEvents.Add(lvi)
                    Next li
                ElseIf lvw Is lvwEvents Then
                    For Each li As ListViewItem In lvw.SelectedItems
                        lvi = TryCast(li.Tag, PlaybackEvent)
                        LoggingEvents.Add(lvi)
                    Next li
                End If

            Catch ex As Exception
            End Try


            For Each evt As PlaybackEvent In LoggingEvents
                ' Events without an end time get a warning and are skipped, and the loop continues
                ' with the rest of the selection.
                If IsDBNull(evt.EndTime) OrElse Not evt.EndTime.HasValue Then
                    MsgBox($"You cannot add '{evt.DisplayText}'  to the compilation as it does not have an end time.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
                Else
                    ' With usePreRollParam False, every event takes the pre-roll for its own type
                    ' and subtype. The 5, 10, 15 and 30 second menu items pass True, so their
                    ' fixed value applies to every event in the selection.
                    If usePreRollParam = False Then preRoll = GetPrePostRollTime(evt.Type, evt.SubType)

                    AddEventToCompilation(New CompilationTimeRange(mView.CurrentLog,
                                                                   evt.StartTime.ToLocalTime, evt.EndTime.Value.ToLocalTime, evt.DisplayText),
                                          evt.DisplayText,
                                          preRoll)
                End If
            Next
            Me.Cursor = Cursors.Default
        End If

    End Sub

    ''' <summary>
    ''' The source list view is read from the context menu's Tag, which the right-click handler sets
    ''' before showing the menu.
    ''' </summary>
    Private Sub mnuMetadataAddToCompilation_Click(sender As Object, e As EventArgs) Handles mnuMetadataAddToCompilation.Click
        AddListviewItemsToCompilationWithPreRoll(TryCast(cmsMetadataItem.Tag, ListView), TimeSpan.Zero, False)
    End Sub

    Private Sub mnuMetadataAddToCompilationRoll5_Click(sender As Object, e As EventArgs) Handles mnuMetadataAddToCompilationRoll5.Click
        AddListviewItemsToCompilationWithPreRoll(TryCast(cmsMetadataItem.Tag, ListView), TimeSpan.FromSeconds(5), True)
    End Sub

    Private Sub mnuMetadataAddToCompilationRoll10_Click(sender As Object, e As EventArgs) Handles mnuMetadataAddToCompilationRoll10.Click
        AddListviewItemsToCompilationWithPreRoll(TryCast(cmsMetadataItem.Tag, ListView), TimeSpan.FromSeconds(10), True)
    End Sub

    Private Sub mnuMetadataAddToCompilationRoll15_Click(sender As Object, e As EventArgs) Handles mnuMetadataAddToCompilationRoll15.Click
        AddListviewItemsToCompilationWithPreRoll(TryCast(cmsMetadataItem.Tag, ListView), TimeSpan.FromSeconds(15), True)
    End Sub

    Private Sub mnuMetadataAddToCompilationRoll30_Click(sender As Object, e As EventArgs) Handles mnuMetadataAddToCompilationRoll30.Click
        AddListviewItemsToCompilationWithPreRoll(TryCast(cmsMetadataItem.Tag, ListView), TimeSpan.FromSeconds(30), True)
    End Sub

    Private Sub lvwMetadata_KeyUp(sender As Object, e As KeyEventArgs) Handles lvwMetadataViewport.KeyUp
        ' Ctrl+A selects every row in the metadata view.
        If e.KeyCode = Keys.A AndAlso e.Control = True Then
            For Each item As ListViewItem In lvwMetadataViewport.Items
                item.Selected = True
            Next item
        End If
    End Sub

    ''' <summary>
    ''' Column widths of 100, 120, 120 and 500 are forced only while mbLoaded is False, so widths
    ''' set after loading are left alone.
    ''' </summary>
    Private Sub lvwMetadataViewport_Layout(sender As Object, e As LayoutEventArgs) Handles lvwMetadataViewport.Layout
        If mbLoaded = False Then
            lvwMetadataViewport.Columns(0).Width = 100
            lvwMetadataViewport.Columns(1).Width = 120
            lvwMetadataViewport.Columns(2).Width = 120
            lvwMetadataViewport.Columns(3).Width = 500
        End If
    End Sub

    Private mbInMetadataDoubleClick As Boolean ' re-entrancy variable.
    ''' <summary>
    ''' Double-clicking a row seeks to that row's start. StartTime is parsed from the column's
    ''' value, converted to local time, and made an offset from the view's current day; a local
    ''' 14:30 on that day becomes 14:30:00. Playback starts if it is not already playing, and the
    ''' view is centred on the cursor. The flag makes a second double-click ignored while one is
    ''' still being handled.
    ''' </summary>
    Private Sub lvwMetadata_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles lvwMetadataViewport.MouseDoubleClick
        If mbInMetadataDoubleClick = False Then
            mbInMetadataDoubleClick = True
            Me.Cursor = Cursors.WaitCursor

            Dim hti As ListViewHitTestInfo = lvwMetadataViewport.HitTest(e.Location)
            If hti.Item IsNot Nothing Then
                Dim dtStartTime As DateTime
                Dim dr As DataRow = TryCast(hti.Item.Tag, DataRow)
                If dr IsNot Nothing Then
                    If Date.TryParse(dr("StartTime"), dtStartTime) Then
                        If mView IsNot Nothing Then
                            mView.SetCursorPosition(dtStartTime.ToLocalTime.Subtract(mView.CurrentDay))
                            If mView.PlayState <> UIViewModel.PlayStateEnum.Playing Then
                                mView.Play()
                            End If
                            mView.CentreViewOnCursorPosition()
                        End If
                    End If
                End If
            End If
            Me.Cursor = Cursors.Default
            mbInMetadataDoubleClick = False
        End If
    End Sub

    ''' <summary>
    ''' A left press arms dragging for the next mouse move. A right press on a row rebuilds the
    ''' context menu for that row and remembers this list view as the menu's source before showing
    ''' it at the pointer.
    ''' </summary>
    Private Sub lvwMetadataViewport_MouseDown(sender As Object, e As MouseEventArgs) Handles lvwMetadataViewport.MouseDown
        If e.Button = MouseButtons.Left Then
            mbMetadataStartDrag = True
        ElseIf e.Button = MouseButtons.Right Then
            Dim hti As ListViewHitTestInfo = lvwMetadataViewport.HitTest(e.Location)
            If hti.Item IsNot Nothing Then
                Dim links As List(Of String)
                Dim item As ListViewItem.ListViewSubItem
                ' Links are searched only in the fourth column (index 3).
                item = hti.Item.SubItems(3)
                links = ExtractLinks(item.Text)

                ' Select is enabled only when exactly one row is selected.
                mnuMetadataSelect.Enabled = lvwMetadataViewport.SelectedItems IsNot Nothing AndAlso lvwMetadataViewport.SelectedItems.Count = 1

                If links.Count <> 0 Then
                    mnuMetadataOpenLink.Visible = True
                    mnuMetadataSeparatorOpenLink.Visible = True
                    mnuMetadataOpenLink.Tag = links
                    ' Old handlers are detached before the drop-down items are cleared, so
                    ' discarded items are not left attached to MetadataLinkClicked; one new item
                    ' per link is then added with the handler attached.
                    For Each item2 As ToolStripItem In mnuMetadataOpenLink.DropDownItems
                        RemoveHandler item2.Click, AddressOf MetadataLinkClicked
                    Next
                    mnuMetadataOpenLink.DropDownItems.Clear()
                    For Each str As String In links
                        AddHandler mnuMetadataOpenLink.DropDownItems.Add(str).Click, AddressOf MetadataLinkClicked
                    Next
                Else
                    mnuMetadataOpenLink.Visible = False
                    mnuMetadataSeparatorOpenLink.Visible = False
                    mnuMetadataOpenLink.Tag = ""
                End If
                mnuMetadataCopyDescription.Text = If(lvwMetadataViewport.SelectedItems.Count = 1, "Copy Description", "Copy Descriptions")

                If lvwMetadataViewport.SelectedItems.Count = 1 Then
                    Dim dr As DataRow = TryCast(hti.Item.Tag, DataRow)
                    If dr IsNot Nothing Then
                        ' Comparing against an empty string with > is true only for a non-empty
                        ' value, so the Title by Artist caption is used only when both are
                        ' present, otherwise the Description.
                        If dr("Title") & "" > "" AndAlso dr("Artist") & "" > "" Then
                            ' The label is cut to EXPORT_CAPTION_MAX_LENGTH characters before the
                            ' ellipsis.
                            mnuMetadataExport.Text = "Export " & Strings.Left(dr("Title") & " by " & dr("Artist") & "", EXPORT_CAPTION_MAX_LENGTH) & "..."
                        Else
                            mnuMetadataExport.Text = "Export " & Strings.Left(dr("Description") & "", EXPORT_CAPTION_MAX_LENGTH) & "..."
                        End If
                        mnuMetadataExport.Enabled = True
                    Else
                        mnuMetadataExport.Enabled = False
                    End If
                Else
                    ' With several rows selected, the caption is generic and export stays enabled
                    ' without reading any row.
                    mnuMetadataExport.Text = "Export selected items"
                    mnuMetadataExport.Enabled = True
                End If

                ' Must be set before Show, because the add-to-compilation handlers read this Tag
                ' to know which list to use.
                cmsMetadataItem.Tag = lvwMetadataViewport
                cmsMetadataItem.Show(lvwMetadataViewport.PointToScreen(e.Location))
            End If
        End If
    End Sub


    ''' <summary>
    ''' Hands the link to its default handler (the browser, or mail for mailto).
    ''' </summary>
    Private Sub OpenLink(link As String)
        ' UseShellExecute True lets the shell pick the registered handler for the link, and
        ' disposing the Process object afterwards does not close the program it launched.
        Using openUrl As New Process
            openUrl.StartInfo.Verb = "open"
            openUrl.StartInfo.FileName = link
            openUrl.StartInfo.UseShellExecute = True
            openUrl.Start()
        End Using
    End Sub

    ''' <summary>
    ''' The clicked drop-down item's text is the link itself, as the right-click handler adds each
    ''' item using the link as its text; failures are reported instead of thrown.
    ''' </summary>
    Private Sub MetadataLinkClicked(sender As Object, e As EventArgs)
        Try
            Dim link As ToolStripItem = TryCast(sender, ToolStripItem)
            If link IsNot Nothing Then
                OpenLink(link.Text)
            End If
        Catch ex As Exception
            ReportError("opening the link", ex, False)
        End Try
    End Sub
    Private Function ExtractLinks(ByRef str As String) As List(Of String)
        Dim Result As New List(Of String)
        Dim oRegEx As Regex = New Regex("https?://\S+")
        Dim oMatchCollection As MatchCollection = oRegEx.Matches(str)
        For Each oMatch As Match In oMatchCollection
            If oMatch.Success Then
                Result.Add(oMatch.Value)
            End If
        Next
        Return Result
    End Function

    Private Sub lvwMetadata_MouseMove(sender As Object, e As MouseEventArgs) Handles lvwMetadataViewport.MouseMove
        ' The Static variable keeps the last position between calls and is initialised to the
        ' first event's location the first time this runs.
        Static mpDragstart As Point = e.Location
        If mpDragstart.X <> e.X OrElse mpDragstart.Y <> e.Y Then
            ' Only the first move after a left press starts the drag. DoDragDrop copies the
            ' selected rows' DataRow tags and blocks until the drop ends, then the flag is cleared
            ' so further moves do not start another drag.
            If mbMetadataStartDrag Then
                Dim items As New List(Of DataRow)
                For Each lvi As ListViewItem In lvwMetadataViewport.SelectedItems
                    items.Add(lvi.Tag)
                Next
                lvwMetadataViewport.DoDragDrop(items, DragDropEffects.Copy)
                mbMetadataStartDrag = False
            End If
            mpDragstart = e.Location
        End If
    End Sub

End Class
