' Runs the main form's event search and handles the ribbon's button clicks. The search handler
' checks that a log is open and a date range is chosen, then builds a SearchParams from the search
' panel's controls. It awaits the view model's Search, records tracking data, builds list items on
' a worker task and adds them to lvwEvents in one batch. The ribbon handler dispatches on the
' button id. It opens logs, toggles the search and EPG panels (only one shows at a time, and the
' custom logo shows when neither does), changes the current day and drives nudging through
' tmrNudge. Some actions are posted through mSyncContext so they run after the handler returns.
' Both handlers are Async Sub, so the form stays responsive while awaited work runs, and the rest
' of each handler resumes on the UI thread.
Imports System.Threading
Imports System.Data.SqlClient
Imports System.Threading.Tasks
Imports GaldeLio.MLCore5

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

#Region " Windows Code "
    ''' <summary>
    ''' Searches the open log with the criteria set in the search panel and fills lvwEvents with one
    ''' row per found event, or with a single message row when nothing matches.
    ''' </summary>
    Private Async Sub cmdSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSearch.Click

        If Not Me.mView.IsLogOpen Then

            ' A temporary TopMost form owns the message box so it shows above other windows; the
            ' Using block disposes that form once the box closes.
            Using ownerForm As New Form With {.TopMost = True}
                MessageBox.Show(ownerForm, "There is no Log currently open.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End Using
            Exit Sub

        End If

        Dim info = TryCast(Me.cboDateRange.SelectedItem, Tuple(Of DateSearchTypeEnum, String))

        ' A selected entry whose enum value is negative is rejected the same way as no selection.
        If info Is Nothing OrElse info.Item1 < 0 Then

            Using ownerForm As New Form With {.TopMost = True}
                MessageBox.Show(ownerForm, "Please select a Date Range within which to search.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End Using
            Exit Sub

        End If

        ' Collect new search criteria from UI
        Dim criteria As New UIViewModel.SearchParams
        Dim owsaveCursor As Cursor
        Dim filterTuple As Tuple(Of Integer, String)


        ' Cleared at the start of every search, before cmdStopSearch is enabled below.
        Me.mbSearchStopped = False

        ' Clear list of events
        owsaveCursor = Me.Cursor
        ' The wait cursor on the form lasts only while the list is cleared; the list's own wait
        ' cursor stays until the results are shown at the end.
        Me.Cursor = Cursors.WaitCursor
        Me.lvwEvents.Cursor = Cursors.WaitCursor

        Me.lblSearching.BackColor = Color.FromArgb(192, 255, 192)
        Me.lblSearching.Text = "Searching..."

        ' These button states hold while the search runs and are set again once results are shown.
        Me.cmdSearch.Enabled = False
        Me.cmdClearSearch.Enabled = True
        Me.cmdStopSearch.Enabled = True
        Me.cmdAddtoCompilation.Enabled = False

        Me.lvwEvents.BeginUpdate()
        Me.lvwEvents.Items.Clear()
        Me.lvwEvents.EndUpdate()
        Me.Cursor = owsaveCursor

        ' Check for custom date range
        info = TryCast(Me.cboDateRange.SelectedItem, Tuple(Of DateSearchTypeEnum, String))

        If info IsNot Nothing Then

            If info.Item1 = DateSearchTypeEnum.Custom Then

                ' Both picker values are cut to midnight, so any time part they carry is ignored.
                criteria.StartDate = New Date(Me.dtSearchStart.Value.Year, Me.dtSearchStart.Value.Month, Me.dtSearchStart.Value.Day, 0, 0, 0)
                criteria.UseStartDate = True
                criteria.EndDate = New Date(Me.dtSearchEnd.Value.Year, Me.dtSearchEnd.Value.Month, Me.dtSearchEnd.Value.Day, 0, 0, 0)

                ' End date is inclusive, so add 1 day
                criteria.EndDate = criteria.EndDate.Add(TimeSpan.FromDays(1))
                criteria.UseEndDate = True

            Else

                Dim startDate As DateTime
                Dim endDate As DateTime

                ' Preset ranges take their bounds from modPlaybackCommon.GetDatesFromSearchType,
                ' and both bounds are always applied.
                modPlaybackCommon.GetDatesFromSearchType(info.Item1, startDate, endDate)

                criteria.StartDate = startDate
                criteria.UseStartDate = True

                criteria.EndDate = endDate
                criteria.UseEndDate = True


            End If

        End If

        filterTuple = TryCast(Me.cboEventType.SelectedItem, Tuple(Of Integer, String))
        ' An item value of -1 or less leaves EventType unset, so the search is not filtered by
        ' type; the sub-type filter below works the same way.
        If filterTuple IsNot Nothing AndAlso filterTuple.Item1 > -1 Then
            criteria.EventType = CType(filterTuple.Item1, [Event].EventTypeEnum)
        End If

        filterTuple = TryCast(Me.cboEventSubType.SelectedItem, Tuple(Of Integer, String))
        If filterTuple IsNot Nothing AndAlso filterTuple.Item1 > -1 Then
            criteria.EventSubType = CType(filterTuple.Item1, [Event].EventSubTypeEnum)
        End If

        '----------------------------------------------------------------------------------
        ' Convert dtEventStartTime to time element
        '----------------------------------------------------------------------------------
        If Me.chkBetween.Checked Then

            Dim anEventTime As TimeSpan
            ' Formatting as HH:mm:ss and parsing back keeps only the time of day to whole seconds,
            ' so 14:05:30.250 on any date becomes 14:05:30.
            If TimeSpan.TryParse(Me.dtEventStartTime.Value.ToString("HH:mm:ss"), anEventTime) Then

                criteria.StartTime = anEventTime
                criteria.UseStartTime = True

            Else

                Using ownerForm As New Form With {.TopMost = True}
                    MessageBox.Show(ownerForm, "The time entered into ""Between"" is not a valid time.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End Using
                Exit Sub

            End If

        End If

        If Me.chkAnd.Checked Then

            Dim anEventTime As TimeSpan
            If TimeSpan.TryParse(Me.dtEventEndTime.Value.ToString("HH:mm:ss"), anEventTime) Then

                criteria.EndTime = anEventTime
                criteria.UseEndTime = True

            Else

                Using ownerForm As New Form With {.TopMost = True}
                    MessageBox.Show(ownerForm, "The time entered into ""And"" is not a valid time.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End Using
                Exit Sub

            End If

        End If

        If Me.mView.EpgEnabled Then

            ' The combo's text is used as typed or selected, and only when the view has EPG
            ' enabled.
            criteria.EpgProgrammeName = Me.cboSearchEpgProgramme.Text

        End If

        ' Blank or whitespace-only text leaves Text unset, so no text filter applies.
        If Not String.IsNullOrWhiteSpace(Me.txtEventSearch.Text) Then

            criteria.Text = Me.txtEventSearch.Text

        End If

        ' Grab properties for use in metric tracking
        Dim eventProperties = Common5.Metrics.GetPropertiesFromPairsArray({
            "eventType", criteria.EventType.ToString(),
            "eventSubType", criteria.EventSubType.ToString(),
            "dateSearchType", criteria.DateSearchType.ToString()
        })

        ' Log user action
        Me._FormWatcher.TrackEvent("SearchClicked", eventProperties, Nothing)

        ' Count events encountered
        Dim filteredEventCount As Integer = -1
        ' Counts the items built by the worker task; it decides the message row, the label text
        ' and the Clear button state below.
        Dim additions As Integer = 0
        ' Filled only by the worker task while the handler awaits it, then read back on the UI
        ' thread, so the two never touch it at the same time.
        Dim eventsTemp As New List(Of ListViewItem)

        ' Prepare stopwatch
        Dim sw = Stopwatch.StartNew()

        ' Undertake search
        Dim foundEvents As List(Of PlaybackEvent) = Await Me.mView.Search(criteria)

        ' The measured duration covers only the awaited Search, not building the list items.
        sw.Stop()

        ' Log search results
        Me._FormWatcher.TrackEvent("SearchResults", eventProperties, New Dictionary(Of String, Double) From {
            {"resultCount", foundEvents.Count}
        })

        ' resultCount is added after the SearchResults event, so only the duration metric carries
        ' it as a property.
        eventProperties.Add("resultCount", CStr(foundEvents.Count))
        Me._FormWatcher.TrackMetric("SearchDuration", sw.ElapsedMilliseconds, eventProperties)

        ' Updating stays suspended across the worker task and until after AddRange, so the list
        ' redraws once rather than once per item.
        Me.lvwEvents.BeginUpdate()

        ' Render results on a separate thread
        Await Task.Run(Sub()

                           ' Create list items
                           Dim lvi As ListViewItem

                           ' The worker only creates ListViewItem objects; they join the control
                           ' through AddRange on the UI thread after the await.
                           For Each anEvent As PlaybackEvent In foundEvents

                               lvi = anEvent.GetListViewItem()

                               eventsTemp.Add(lvi)

                               ' Increment number of visible events
                               additions += 1

                           Next

                       End Sub)

        Me.lvwEvents.Items.AddRange(eventsTemp.ToArray())
        Me.lvwEvents.EndUpdate()

        ' No results?
        If additions = 0 Then

            ' The message goes in the sixth column, with the first five left blank, and a Tag of
            ' -1 marks the row as not being an event.
            Dim anItem As New ListViewItem("")
            anItem.SubItems.Add("")
            anItem.SubItems.Add("")
            anItem.SubItems.Add("")
            anItem.SubItems.Add("")
            anItem.SubItems.Add("Your search did not return any events.")

            Me.lvwEvents.Items.Add(anItem).Tag = -1

            Me.mView.CanAddEventToCompilation = False

        Else

            Me.mView.CanAddEventToCompilation = True

        End If

        Try
            ' Selects the first row, which is the message row when there are no results; any
            ' exception here is ignored.
            Me.lvwEvents.Items(0).Selected = True
            Me.lvwEvents.Focus()

        Catch ex As Exception

        End Try

        ' Zero decimals with digit grouping, so 12345 results show as "12,345 events", using the
        ' current culture's separator.
        Me.lblSearching.Text = FormatNumber(additions, 0, , , TriState.True) & " events"
        Me.lblSearching.BackColor = Me.pnlSearchEventsInner.BackColor

        Me.cmdSearch.Enabled = True
        ' Clear stays enabled only when the search found events.
        Me.cmdClearSearch.Enabled = If(additions = 0, False, True)
        Me.cmdStopSearch.Enabled = False
        Me.cmdAddtoCompilation.Enabled = False

        Me.lvwEvents.Cursor = Cursors.Default

    End Sub

#End Region

    ''' <summary>
    ''' Dispatches each ribbon button to its action; the debug enter and exit calls bracket the
    ''' whole handler, including any awaited log load.
    ''' </summary>
    Private Async Sub mRibbon_ButtonClicked(sender As Object, e As WpfRibbon.WpfRibbonButtonClickEventArgs) Handles mRibbon.ButtonClicked

        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        Select Case e.ButtonId

            Case WpfRibbon.RibbonEventEnum.MoreLogs

                ' Lets pending window messages be processed before the modal dialog opens.
                My.Application.DoEvents()

                Using sf As New frmServer()

                    ' The dialog is seeded from the saved settings; on OK, the chosen source is
                    ' written back and saved before any log is opened.
                    sf.CatalogueFile = My.Settings.CatalogueFile
                    sf.SqlInstanceName = My.Settings.SQLInstance
                    sf.SqlUsername = My.Settings.SQLUsername
                    sf.SqlPassword = My.Settings.SQLPassword
                    sf.SQlAuthMode = My.Settings.SQLAuthMode
                    sf.SourceType = My.Settings.LastSourceType
                    sf.Text = "Open Log"
                    sf.Stage = frmServer.StageEnum.SelectLog

                    sf.cmdBack.Visible = False

                    If sf.ShowDialog() = DialogResult.OK Then

                        With My.Settings

                            ' A catalogue source stores only the catalogue file, while a SQL
                            ' source stores the connection string and its login details.
                            If sf.SourceType = frmServer.SourceTypeEnum.Catalogue Then

                                .LastSourceType = sf.SourceType
                                .CatalogueFile = sf.CatalogueFile

                            Else

                                .LastSourceType = sf.SourceType
                                .SQLConnection = sf.BuildConnectionString()
                                .SQLAuthMode = sf.SQlAuthMode
                                .SQLInstance = sf.SqlInstanceName
                                .SQLUsername = sf.SqlUsername
                                .SQLPassword = sf.SqlPassword

                            End If

                            .Save()

                        End With

                        Dim info As LogConnectionInfo = Nothing

                        '---------------------------------------------------------
                        ' Open Log
                        '---------------------------------------------------------
                        If sf.lvwAvailableLogs.SelectedItems IsNot Nothing AndAlso sf.lvwAvailableLogs.SelectedItems.Count > 0 Then

                            info = DirectCast(sf.lvwAvailableLogs.SelectedItems(0).Tag, LogConnectionInfo)

                            ' Awaited inside the Using block, so the dialog is disposed only after
                            ' the load finishes.
                            Await Me.mView.LoadLog(info)

                        End If

                    End If

                End Using

            ' Opening the search panel first hides the EPG panel; focus goes to the search box
            ' when it opens and back to the time view when it closes.
            Case WpfRibbon.RibbonEventEnum.ToggleSearchPanel

                Me.pnlEpgOuter.Visible = False
                Me.mbEPGPaneVisible = False

                Me.mbEventsPaneVisible = Not Me.mbEventsPaneVisible
                Me.pnlSearchEvents.Visible = Me.mbEventsPaneVisible
                If Me.pnlSearchEvents.Visible Then Me.pnlSearchEvents.BringToFront()
                Me.pnlCustomLogo.Visible = Not Me.mbEventsPaneVisible

                If Me.mbEventsPaneVisible Then
                    Me.txtEventSearch.Focus()
                Else
                    Me.ctlTimeView.Focus()
                End If

            ' Mirrors the search-panel toggle with the roles swapped, but moves focus only when
            ' the panel closes.
            Case WpfRibbon.RibbonEventEnum.ToggleEpgPanel

                Me.pnlSearchEvents.Visible = False
                Me.mbEventsPaneVisible = False

                Me.mbEPGPaneVisible = Not Me.mbEPGPaneVisible

                Me.pnlEpgOuter.Visible = Me.mbEPGPaneVisible
                If Me.pnlEpgOuter.Visible Then Me.pnlEpgOuter.BringToFront()
                Me.pnlCustomLogo.Visible = Not Me.mbEPGPaneVisible

                If Not Me.mbEPGPaneVisible Then
                    Me.ctlTimeView.Focus()
                End If

            Case WpfRibbon.RibbonEventEnum.DateChanged

                ' Acts only when the picker holds a date that differs from the current day; the
                ' new day is stored at midnight.
                If Me.mRibbon.DtCurrentDate.SelectedDate.HasValue AndAlso Date.Compare(Me.mRibbon.DtCurrentDate.SelectedDate.Value, Me.mView.CurrentDay) <> 0 Then

                    Me.mView.CurrentDay = New Date(Me.mRibbon.DtCurrentDate.SelectedDate.Value.Year, Me.mRibbon.DtCurrentDate.SelectedDate.Value.Month, Me.mRibbon.DtCurrentDate.SelectedDate.Value.Day, 0, 0, 0)

                End If

            Case WpfRibbon.RibbonEventEnum.About

                ' Post queues the call on the UI thread, so it runs after this handler returns.
                Me.mSyncContext.Post(AddressOf Me.cmdAbout_Click, Nothing)

            Case WpfRibbon.RibbonEventEnum.ConnectToServer

                Me.mSyncContext.Post(Async Sub()

                                         ' A result of Nothing means no log was chosen, and
                                         ' nothing is loaded.
                                         Dim logInfo As LogConnectionInfo = Me.OpenLogChooserWindow()

                                         If logInfo IsNot Nothing Then

                                             Await Me.mView.LoadLog(logInfo)

                                         End If

                                     End Sub, Nothing)

            Case WpfRibbon.RibbonEventEnum.ExitApplication

                Using ownerForm As New Form With {.TopMost = True, .Owner = Me, .Left = Me.Left}
                    ' No is the default button, so pressing Enter does not exit.
                    If MessageBox.Show(ownerForm, "Exit ?", My.Application.Info.Title, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then

                        Me.Close()

                    End If
                End Using

            Case WpfRibbon.RibbonEventEnum.Options

                ' The ribbon host is repainted before the options action is queued behind it.
                Me.ctlRibbonHost.Invalidate()

                ' This coerces the event to go into the message queue, rather than being executed immediately, somehow it fixes this
                Me.mSyncContext.Post(AddressOf Me.btnConfig_Click, Nothing)


            Case WpfRibbon.RibbonEventEnum.AddSelectionToCompilation

                Me.AddSelectionToCompilation()

            Case WpfRibbon.RibbonEventEnum.ZoomIn

                ' Reuses the zoom buttons' click handlers, passing the ribbon as sender.
                Me.cmdZoomIn_Click(sender, EventArgs.Empty)

            Case WpfRibbon.RibbonEventEnum.ZoomOut

                Me.cmdZoomOut_Click(sender, EventArgs.Empty)

            Case WpfRibbon.RibbonEventEnum.PlayPause

                ' As with the Space key and the command's CanPlayPause: with no log open there is
                ' nothing to play.
                If Me.mView.IsLogOpen Then Me.mView.PlayPauseCommand.Execute()

            Case WpfRibbon.RibbonEventEnum.NudgeLeftStarted, WpfRibbon.RibbonEventEnum.NudgeRightStarted

                ' A press nudges once straight away, then tmrNudge repeats the nudge, faster the longer
                ' the button is held, until it is released.
                mNudgeDirection = If(e.ButtonId = WpfRibbon.RibbonEventEnum.NudgeLeftStarted, -1, 1)
                mNudgeStartTime = Now
                Me.NudgeView()
                ' Every press restarts the repeat at 200 ms.
                tmrNudge.Interval = 200
                tmrNudge.Start()

            Case WpfRibbon.RibbonEventEnum.NudgeLeftStopped, WpfRibbon.RibbonEventEnum.NudgeRightStopped

                ' Either release stops the repeating nudge, whichever direction was held.
                tmrNudge.Stop()

            Case WpfRibbon.RibbonEventEnum.SizeChanged

                ' A hidden ribbon has left its presentation source, through which SizeRibbonHost
                ' measures it.
                If Me.mRibbon.IsVisible Then Me.SizeRibbonHost()

            Case WpfRibbon.RibbonEventEnum.RibbonCollapsed

                ' The flag is updated first, then OnRibbonMinimiseChanged is called; expanding
                ' below does the same with the flag cleared.
                mRibbonMinimised = True

                Me.OnRibbonMinimiseChanged()

            Case WpfRibbon.RibbonEventEnum.RibbonExpanded

                mRibbonMinimised = False

                Me.OnRibbonMinimiseChanged()

        End Select

        ___BRDebug.ExitMethod2(DebugMode.Normal, "")

    End Sub

End Class
