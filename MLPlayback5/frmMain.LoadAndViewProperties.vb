' Main playback window: restores saved layout and settings, builds the view model, and binds the
' form's properties to it. The Load handler builds the ribbon, then the view model, then the
' bindings and controls that read from it, and finally starts the log-chooser timer. The bound
' properties below are the form side of those bindings: their setters update buttons, date limits
' and panel layout whenever the view model reports a change. The closing handler refuses to close
' while quick exports run, otherwise detaches the timers and writes layout and settings back for
' the next Load. A synchronisation context captured during Load lets logo, loading-panel and
' cursor updates run on the UI thread.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Xml.Serialization
Imports GaldeLio.Common5
Imports GaldeLio.MLCore5
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        ' Closing is cancelled outright while any quick export filename is still registered, so no
        ' settings are saved on that attempt.
        If QuickExportManager.Filenames.Count <> 0 Then
            MsgBox("There are some Quick Exports in progress.  Please wait for these to complete.", vbExclamation, My.Application.Info.Title)
            ___BRDebug.ExitMethod2(DebugMode.Normal, "")
            e.Cancel = True
            Exit Sub
        End If

        ' Timer handlers are detached before the view is closed, so neither timer fires against a
        ' view that is shutting down.
        RemoveHandler mSegmentQueryTimer.Tick, AddressOf SegmentQueryTimerTick
        RemoveHandler mEventTimer.Tick, AddressOf EventTimerTick

        With My.Settings
            ' These values are read back in frmMain_Load, which restores splitters, volume and
            ' panel visibility from them.
            .MetadataFilters = mMetadataFilterSettings.ToXml
            .VSplitterYPos = splitMain.SplitterDistance
            .HSplitterXPos = splitMetadataCompilation.SplitterDistance
            .LastVolume = tbVolume.Value
            .ShowMetadataPanel = mView.ShowMetadataPanel
            .ShowCompilationPanel = mView.ShowCompilationPanel
            .Save()
        End With

        If mView IsNot Nothing Then

            ' The MRU list is saved before Close, while the view is still open.
            mView.SaveMruList()
            mView.Close()
        End If

        ___BRDebug.ExitMethod2(DebugMode.Normal, "")
    End Sub

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        Me.Cursor = Cursors.WaitCursor
        ' The sort fields are seeded first because the column-click handler for column 0 runs next
        ' with this state.
        mEpgSortAscending = True
        mEpgSortIndex = 0
        lvwEPG_ColumnClick(lvwEPGEvents, New ColumnClickEventArgs(0))
        mbRibbonExpanded = True
        Me.Controls.Remove(pnlSearchEvents)
        splitMain.Panel1.Controls.Add(pnlSearchEvents)
        Me.Controls.Remove(pnlEpgOuter)
        splitMain.Panel1.Controls.Add(pnlEpgOuter)
        ' Each timer gets its Tag and interval before its Tick handler is attached.
        mSegmentQueryTimer.Tag = Integer.MaxValue
        mSegmentQueryTimer.Interval = 5000
        AddHandler mSegmentQueryTimer.Tick, AddressOf SegmentQueryTimerTick
        mEventTimer.Tag = Integer.MinValue
        mEventTimer.Interval = 5000
        AddHandler mEventTimer.Tick, AddressOf EventTimerTick
        ___BRDebug.Append("Creating Ribbon", DebugMode.Normal, DebugIndent.None)
        ' Both metadata lists are given a MetadataListSorter constructed with 1 before any items
        ' are added.
        lvwMetadataViewport.ListViewItemSorter = New MetadataListSorter(1)
        lvwMetadata2Days.ListViewItemSorter = New MetadataListSorter(1)
        mRibbon = New WpfRibbon()
        ctlRibbonHost.Child = mRibbon
        ' Captured here because Load runs on the UI thread; LoadCustomLogo, ShowLoadingLogsPanel
        ' and the CursorPosition setter later Send work back through it.
        mSyncContext = CType(SynchronizationContext.Current, WindowsFormsSynchronizationContext)
        EnableDoubleBuffering(lvwMetadataViewport, True)
        EnableDoubleBuffering(lvwMetadata2Days, True)
        EnableDoubleBuffering(lvwCompilation, True)
        EnableDoubleBuffering(lvwEvents, True)
        EnableDoubleBuffering(tabCompilation, True)
        EnableDoubleBuffering(tabPageCompilation, True)
        EnableDoubleBuffering(pnlSearchEventsInner, True)
        EnableDoubleBuffering(tbVolume, True)
        EnableDoubleBuffering(lvwEPGEvents, True)
        EnableDoubleBuffering(tvwEpgItems, True)

        pnlSearchEvents.Left = 3
        pnlSearchEvents.Top = 3
        ' The panel keeps a 3-pixel margin on each side: with a 330-pixel pane, the width is 324.
        ' The anchors then keep that margin as the splitter moves.
        pnlSearchEvents.Width = splitMain.Panel1.Width - 6
        pnlSearchEvents.Height = splitMain.Panel1.Height - 6
        pnlSearchEvents.Anchor = (AnchorStyles.Bottom Or (AnchorStyles.Left Or (AnchorStyles.Top Or AnchorStyles.Right)))

        pnlEpgOuter.Left = 3
        pnlEpgOuter.Top = 3
        pnlEpgOuter.Width = splitMain.Panel1.Width - 6
        pnlEpgOuter.Height = splitMain.Panel1.Height - 6
        pnlEpgOuter.Anchor = (AnchorStyles.Bottom Or (AnchorStyles.Left Or (AnchorStyles.Top Or AnchorStyles.Right)))

        splitMain.Panel1MinSize = 330
        tmrNudge.Interval = 200
        AddHandler tmrNudge.Elapsed, AddressOf tmrNudge_Tick
        ctlPeakLeft.VUImage = imgVUMeter.Images(0)
        ctlPeakRight.VUImage = imgVUMeter.Images(0)
        ___BRDebug.Append("Populating date range", DebugMode.Normal, DebugIndent.None)
        With cboDateRange.Items
            .Add(New Tuple(Of DateSearchTypeEnum, String)(DateSearchTypeEnum.Today, "Today"))
            .Add(New Tuple(Of DateSearchTypeEnum, String)(DateSearchTypeEnum.Yesterday, "Yesterday"))
            .Add(New Tuple(Of DateSearchTypeEnum, String)(DateSearchTypeEnum.ThisWeek, "This Week"))
            .Add(New Tuple(Of DateSearchTypeEnum, String)(DateSearchTypeEnum.LastWeek, "Last Week"))
            .Add(New Tuple(Of DateSearchTypeEnum, String)(DateSearchTypeEnum.ThisMonth, "This Month"))
            .Add(New Tuple(Of DateSearchTypeEnum, String)(DateSearchTypeEnum.LastMonth, "Last Month"))
            .Add(New Tuple(Of DateSearchTypeEnum, String)(DateSearchTypeEnum.Custom, "Custom..."))
        End With
        ' Each item is a Tuple, so the combo shows Item2 as its text and uses Item1, the enum
        ' value, as its value.
        cboDateRange.ValueMember = "Item1"
        cboDateRange.DisplayMember = "Item2"
        cboDateRange.SelectedIndex = 0
        ' The handler is called directly because setting SelectedIndex in code does not raise
        ' SelectionChangeCommitted.
        cboDateRange_SelectionChangeCommitted(sender, e)
        ' DoEvents lets pending paint messages run between the slow steps of Load, so the window
        ' keeps redrawing.
        Application.DoEvents()
        Me.mView = New UIViewModel()
        mView.CanChangeLoggingServer = My.Application.CanChangeLoggingServer
        mView.ForceCatalogueFile = My.Application.ForceCatalogueFile
        mView.Init()
        mView.SynchronisationContext = CType(SynchronizationContext.Current, WindowsFormsSynchronizationContext)
        ' Preview playback is on when the user setting is on, or when the application's permission
        ' flags include PreviewQuality. The export line below applies the same rule to export.
        mView.UsePreviewAudioPlayback = My.Settings.PreviewEnabledPlayback Or (My.Application.PreviewAudioPlaybackPermission And PlaybackPreviewAudioPermission.PreviewQuality) = PlaybackPreviewAudioPermission.PreviewQuality
        mView.UsePreviewAudioExport = My.Settings.PreviewEnabledExport Or (My.Application.PreviewAudioExportPermission And PlaybackPreviewAudioPermission.PreviewQuality) = PlaybackPreviewAudioPermission.PreviewQuality
        ' The ribbon is created earlier in Load but receives the view only now, after Init.
        mRibbon.View = mView

        Application.DoEvents()
        With Me.DataBindings
            ' Each binding ties a form property to a view-model property of the same or a related
            ' name, so view changes reach the property setters further down.
            .Add(New Binding("CursorPosition", mView, "CursorPosition"))
            .Add(New Binding("IsPlaying", mView, "IsPlaying"))
            .Add(New Binding("IsMuted", mView, "IsMuted"))
            .Add(New Binding("ShowMetadataPanel", mView, "ShowMetadataPanel"))
            .Add(New Binding("ShowCompilationPanel", mView, "ShowCompilationPanel"))
            .Add(New Binding("HasSelection", mView.Selection, "HasSelection"))
            .Add(New Binding("FirstLogTime", mView, "FirstAvailableTime"))
            .Add(New Binding("LastLogTime", mView, "LastAvailableTime"))
            Dim b As New Binding("Volume", mView, "Volume")
            ' With ControlUpdateMode.Never the form's Volume is not overwritten when the view
            ' changes; values only flow from the form to the view.
            b.ControlUpdateMode = ControlUpdateMode.Never
            .Add(b)
        End With

        PlaybackViewBindingSource.DataSource = mView
        PlaybackSelectionBindingSource.DataSource = mView.Selection

        ctlHourBar.View = mView
        ctlTimeView.View = mView

        Application.DoEvents()
        ' The splitters and volume restore the values written in frmMain_FormClosing.
        splitMain.SplitterDistance = My.Settings.VSplitterYPos
        splitMetadataCompilation.SplitterDistance = My.Settings.HSplitterXPos
        tbVolume.Value = CInt(My.Settings.LastVolume)
        mRibbon.SnapCheckBox.IsChecked = My.Settings.SnapToTimeline
        mView.SnapEnabled = My.Settings.SnapToTimeline
        mView.ShowMetadataPanel = My.Settings.ShowMetadataPanel
        mView.ShowCompilationPanel = My.Settings.ShowCompilationPanel
        mRibbon.DisplayMetadataPanel.IsChecked = mView.ShowMetadataPanel
        mRibbon.DisplayCompilationPanel.IsChecked = mView.ShowCompilationPanel

        pnlEpgOuter.Visible = False
        lblEpgTitle.Text = ""
        lblEpgSubtitle.Text = ""
        lblEpgDescription.Text = ""
        lblEpgStartTime.Text = ""
        lblEpgEndTime.Text = ""
        Try
            ' The serializer is built from the current list's type, so the field must be non-null
            ' before this runs. If the setting cannot be deserialized, the exception is swallowed
            ' and the list keeps its earlier value.
            Dim serializer As New XmlSerializer(mPrePostRollTimes.GetType())
            Using reader As New MemoryStream(Encoding.Default.GetBytes(My.Settings.PrePostRollTimes))
                mPrePostRollTimes = CType(serializer.Deserialize(reader), List(Of PrePostRollTime))
            End Using
        Catch ex As Exception
        End Try
        If String.IsNullOrWhiteSpace(My.Settings.PlaybackDeviceId) Then
            ' A throwaway TopMost owner makes the warning appear above other windows while the
            ' main form is still loading.
            Using owner As New Form() With {.TopMost = True}
                MessageBox.Show(owner, String.Format("No default audio playback device was detected, so audio playback will be unavailable.{0}{0}A playback device can be selected in Options.", Environment.NewLine), My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End Using
        End If
        ' The form implements IMessageFilter, so registering it here lets it see application
        ' messages from now on.
        Application.AddMessageFilter(Me)

        lvwEvents.Columns(0).Width = 135
        lvwEvents.Columns(1).Width = 120
        colEpgType.Width = 150
        colEpgStartTime.Width = 150
        colEpgEndTime.Width = 150
        ' The description column takes the width left after three fixed 150-pixel columns and a
        ' 5-pixel allowance: a client width of 800 leaves 800 − 450 − 5 = 345.
        colEpgDesc.Width = lvwEPGEvents.ClientRectangle.Width - 150 - 150 - 150 - 5
        lvwEPGEvents.Columns(mEpgSortIndex).ImageIndex = If(mEpgSortAscending, ImgSortAscending, ImgSortDescending)

        My.Application.Disposables.Add(mCustomLogo)
        My.Application.Disposables.Add(mEpgTreeFontNormal)
        My.Application.Disposables.Add(mEpgTreeFontBold)
        Cursor = Cursors.Default
        ' The loaded flag is set only after every control and binding above is ready, just before
        ' the log-chooser timer starts.
        mbLoaded = True

        tmrOpenLogChooserWindow.Start()

        ___BRDebug.ExitMethod2(DebugMode.Normal, "")
    End Sub

    Public Property FirstLogTime As Date
    Get
        Return mView.FirstAvailableTime
    End Get
    Set(ByVal Value As Date)
        ' The limits come from mView.FirstAvailableTime, not from Value. On Error Resume Next lets
        ' each later line run even if one picker rejects its new MinDate.
        mRibbon.DtCurrentDate.DisplayDateStart = mView.FirstAvailableTime
        On Error Resume Next
        dtSearchStart.MinDate = mView.FirstAvailableTime
        dtSearchEnd.MinDate = mView.FirstAvailableTime
        dtEPGSearchStartDate.MinDate = mView.FirstAvailableTime
        ' The EPG end picker's lower bound is one day after the first available time, keeping the
        ' end at least a day past the earliest start.
        dtEPGSearchEndDate.MinDate = mView.FirstAvailableTime.AddDays(1)
        If dtEPGSearchStartDate.Value < mView.FirstAvailableTime Then
            dtEPGSearchStartDate.Value = mView.FirstAvailableTime
        End If
        If dtEPGSearchEndDate.Value < mView.FirstAvailableTime Then
            dtEPGSearchEndDate.Value = mView.FirstAvailableTime.AddDays(1)
        End If
        ' Moving back a day is disabled once the current day is at or before the first log time.
        If mView.CurrentDay.ToLocalTime <= Value.ToLocalTime Then
            cmdMovePrevDay.Enabled = False
        Else
            cmdMovePrevDay.Enabled = True
        End If
    End Set
    End Property

    Public Property LastLogTime As Date
    Get
        Return mView.LastAvailableTime
    End Get
    Set(ByVal Value As Date)
        mRibbon.DtCurrentDate.DisplayDateEnd = mView.LastAvailableTime
        On Error Resume Next
        dtEPGSearchStartDate.MaxDate = mView.LastAvailableTime
        dtEPGSearchEndDate.MaxDate = mView.LastAvailableTime.AddDays(1)
        dtSearchStart.MaxDate = mView.LastAvailableTime
        dtSearchEnd.MaxDate = mView.LastAvailableTime
        ' Moving forward is disabled when the current day is within one day of the last log time.
        ' With a last time of day 10 at 15:00 the threshold is day 9 at 15:00, so a current day of
        ' day 10 at 00:00 disables the button and day 9 at 00:00 enables it.
        If mView.CurrentDay.ToLocalTime >= Value.ToLocalTime.AddDays(-1) Then
            cmdMoveNextDay.Enabled = False
        Else
            cmdMoveNextDay.Enabled = True
        End If
    End Set
    End Property

    Private Sub LoadCustomLogo()
        Dim l_bShowLogo As Boolean
        Try
            Dim l_strPath As String
            ' The logo path is read from the database of the currently loaded log, with an empty
            ' string as the default.
            Using l_cnLocal As New SqlConnection(mView.CurrentLog.SQLConnection)
                l_cnLocal.Open()
                l_strPath = ReadSettingFromDatabase(l_cnLocal, "UI.CustomLogoPath", "", False)
            End Using
            If CheckFileExists(l_strPath) Then
                pnlCustomLogo.BackgroundImage = NonLockedImageFromFile(l_strPath)
                pnlCustomLogo.BackgroundImageLayout = ImageLayout.Stretch
                mCustomLogo = pnlCustomLogo.BackgroundImage
                l_bShowLogo = True
            Else
                l_bShowLogo = False
            End If
        Catch ex As Exception
            ' Any failure, whether the database read or the image load, simply hides the logo.
            l_bShowLogo = False
        End Try
        ' Send marshals the visibility change to the UI thread and waits for it, so this method
        ' can run off the UI thread.
        mSyncContext.Send(Sub()
                              pnlCustomLogo.Visible = l_bShowLogo
                              If l_bShowLogo Then
                                  pnlCustomLogo.BringToFront()
                              End If
                          End Sub, Nothing)
    End Sub

    Public Function NonLockedImageFromFile(path As String) As Image
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        Try
            Using fs As New FileStream(path, FileMode.Open, FileAccess.Read)
                Dim notLocked As Image = Image.FromStream(fs)
                ' The image is redrawn into a new 24bpp bitmap so the original can be disposed and
                ' the stream closed. The returned bitmap no longer depends on the file, which
                ' therefore stays unlocked; any alpha channel is dropped.
                Dim newBitmap As New Bitmap(notLocked.Width, notLocked.Height, Drawing.Imaging.PixelFormat.Format24bppRgb)
                Dim gfx As Graphics = Graphics.FromImage(newBitmap)
                gfx.DrawImage(notLocked, 0, 0, notLocked.Width, notLocked.Height)
                gfx.Dispose()
                notLocked.Dispose()
                NonLockedImageFromFile = newBitmap
            End Using
        Catch ex As Exception
            ' On failure the caller gets Nothing and the exception message goes to the debug log.
            NonLockedImageFromFile = Nothing
            Dim message As String = ex.Message
            ___BRDebug.Append(message, DebugMode.Normal, DebugIndent.None)
        End Try
        ___BRDebug.ExitMethod2(DebugMode.Normal, "")
    End Function

    Public Property Volume() As Single
        Get
            Return mView.Volume
        End Get
        Set
            ' The setter does nothing before the view exists or when the value is unchanged, so a
            ' repeated value is not passed to the view again.
            If mView Is Nothing Then
                Return
            ElseIf Value = mView.Volume Then
                Return
            End If
            mView.Volume = Value
        End Set
    End Property

    Public Property ShowMetadataPanel As Boolean
    Get
        Return mView.ShowMetadataPanel
    End Get
    Set(ByVal value As Boolean)
        ' The value is ignored: MetadataCompilationPanelsDisplay is run again, which is expected
        ' to read both flags from mView.
        MetadataCompilationPanelsDisplay()
    End Set
    End Property
    Public Property ShowCompilationPanel As Boolean
    Get
        Return mView.ShowCompilationPanel
    End Get
    Set(ByVal value As Boolean)
        MetadataCompilationPanelsDisplay()
    End Set
    End Property

    Public Property IsMuted As Boolean
        Get
            If mView Is Nothing Then
                Return False
            Else
                Return mView.IsMuted
            End If
        End Get
        Set(value As Boolean)
            ' Image 1 shows the muted state and image 0 the unmuted state; the setter runs through
            ' the IsMuted binding set up in Load.
            If value Then
                cmdMute.Image = imgMute.Images(1)
            Else
                cmdMute.Image = imgMute.Images(0)
            End If
        End Set
    End Property

    Public Property IsPlaying As Boolean
        Get
            If mView Is Nothing Then
                Return False
            Else
                Return mView.IsPlaying
            End If
        End Get
        Set(value As Boolean)
            ' Through the IsPlaying binding, image 1 shows the playing state and image 0 the
            ' stopped state.
            If value Then
                cmdPlay.Image = imgPlayControls.Images(1)
            Else
                cmdPlay.Image = imgPlayControls.Images(0)
            End If
        End Set
    End Property

    Private Sub ShowLoadingLogsPanel(bShow As Boolean)
        If bShow Then
            ' Send runs each change synchronously on the UI thread, so the panel's state is
            ' updated before this method returns.
            mSyncContext.Send(Sub() pnlLoadingLogs.Visible = True, Nothing)
        Else
            mSyncContext.Send(Sub() pnlLoadingLogs.Visible = False, Nothing)
        End If
    End Sub

    Public Property CursorPosition As Date
        Get
            If mView Is Nothing Then
                ' Returning Nothing from a Date property yields Date's default value, not a null
                ' reference.
                Return Nothing
            Else
                Return mView.CursorPosition
            End If
        End Get
        Set(value As Date)
            ' The new position is applied to the view on the UI thread, and the caller waits until
            ' it has been set.
            mSyncContext.Send(Sub()
                                  mView.CursorPosition = value
                              End Sub, Nothing)
        End Set
    End Property

    Public Property HasSelection As Boolean
        Get
            Return mView IsNot Nothing AndAlso mView.HasSelection
        End Get
        Set(value As Boolean)

            ' Export is enabled only when there is a selection and a log is loaded.
            cmdExportSelection.Enabled = value AndAlso mView.CurrentLog IsNot Nothing
        End Set
    End Property

    Private Sub lvwEvents_Layout(ByVal sender As Object, ByVal e As System.Windows.Forms.LayoutEventArgs) Handles lvwEvents.Layout
        On Error Resume Next
        With lvwEvents
            ' Widths are applied only when the list has exactly seven columns. Column 5 takes the
            ' rest: the fixed widths sum to 450, so a client width of 900 gives column 5 a width
            ' of 450.
            If .Columns.Count = 7 Then
                .Columns(0).Width = 70
                .Columns(1).Width = 110
                .Columns(2).Width = 40
                .Columns(3).Width = 80
                .Columns(4).Width = 80
                .Columns(6).Width = 70
                .Columns(5).Width = lvwEvents.ClientSize.Width - 70 - 110 - 40 - 80 - 80 - 70
            End If
        End With
    End Sub

    Private Sub lvwEvents_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles lvwEvents.MouseDoubleClick
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ' Only a left double-click on an item whose Tag is a PlaybackEvent does anything.
            Dim objHitTestInfo As ListViewHitTestInfo = lvwEvents.HitTest(e.Location)
            If objHitTestInfo.Item IsNot Nothing Then
                Dim objEvent As PlaybackEvent = TryCast(objHitTestInfo.Item.Tag, PlaybackEvent)
                If objEvent IsNot Nothing Then
                    Cursor = Cursors.WaitCursor
                    mView.GotoEvent(objEvent)
                    ' The hour bar's bitmap must finish building before the view is centred on the
                    ' new cursor position. After that, playback starts, the search pane is hidden
                    ' and focus moves to the time view.
                    ctlHourBar.WaitForBitmapCreation()
                    mView.CentreViewOnCursorPosition()
                    mView.Play()
                    mbEventsPaneVisible = False
                    pnlSearchEvents.Visible = mbEventsPaneVisible
                    ctlTimeView.Focus()
                    Refresh()
                    Cursor = Cursors.Default
                End If
            End If
        End If
    End Sub

End Class
