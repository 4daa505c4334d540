' Builds a recurring set of audio time ranges from a date range (preset or custom dates), a daily
' start time, a length (preset or custom), chosen weekdays and chosen hardware lines, and lists
' the ranges View.GetRecurrentRanges returns. Load fills the combos, restores the saved custom
' length and awaits the hardware line query; Shown then sets mbLoaded, and from then on control
' changes call ListSegments, which re-queries and refills lvwSegments with one item per range,
' each holding its TimeRange in Tag. OK checks the listed total length and re-queries for
' emptiness, may ask for a description, writes it into each item's TimeRange and closes with
' DialogResult.OK. Closing always saves the custom length setting.
Option Explicit On

Imports System.Data.SqlClient

Public Class frmAddRecurrent

    ''' <summary>
    ''' Supplies the range query, the current Log and the available audio bounds; when it is
    ''' Nothing, ListSegments and ListHardwareLinesAsync do nothing, so it must be set before the
    ''' form loads.
    ''' </summary>
    Public Property View As UIViewModel

    ''' <summary>
    ''' False until Shown, so the value changes made while Load sets up the controls do not start a
    ''' query.
    ''' </summary>
    Private mbLoaded As Boolean
    ''' <summary>
    ''' Created in New, before any handler can run, because SyncLock on Nothing throws.
    ''' </summary>
    Private mLockObj As Object

#Region "Form Events"

    ''' <summary>
    ''' Runs on every close, OK or Cancel, and whether or not Custom length is selected; only the
    ''' time of day of dtLength is stored, which Load turns back into the picker value.
    ''' </summary>
    Private Sub frmAddRecurrent_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Dim sDebug As DebugMode = DebugMode.Normal
        EnterMethod2(sDebug, "", "frmAddRecurrent_FormClosing", "D:\Developer\Repos\MyriadLogging5\MLPlayback5\frmAddRecurrent.vb", 26)
        Dim sLength As New TimeSpan(dtLength.Value.Hour, dtLength.Value.Minute, dtLength.Value.Second)
        My.Settings.RecurrentLength = sLength
        My.Settings.Save()
        ExitMethod2(DebugMode.Normal, "", "frmAddRecurrent_FormClosing", "D:\Developer\Repos\MyriadLogging5\MLPlayback5\frmAddRecurrent.vb", 34)
    End Sub

#End Region 'Form Events

#Region "Helper Functions"

    ''' <summary>
    ''' Sums the ranges currently listed in lvwSegments, not a fresh query, and shows a warning for
    ''' the first bound that fails. Example: two listed ranges of 0.5 s total exactly 1 s, which is
    ''' still rejected because the test is less than or equal.
    ''' </summary>
    Private Function CheckOptionsAreValid() As Boolean

        CheckOptionsAreValid = False
        Dim sTotalLength As TimeSpan = TimeSpan.Zero

        For Each lvwItem As ListViewItem In lvwSegments.Items
            ' DirectCast throws if a Tag is not a TimeRange; ListSegments always stores a
            ' TimeRange there.
            Dim sRange As TimeRange = DirectCast(lvwItem.Tag, TimeRange)
            sTotalLength += (sRange.EndUTC - sRange.StartUTC)
        Next

        Dim MAXLENGTH As TimeSpan = TimeSpan.FromMinutes(MaximumExportTimeMinutes)

        If sTotalLength <= TimeSpan.FromSeconds(1) Then 'Cannot be less than 1 second (or 0)
            ' The owner is a throwaway TopMost form, disposed when the box closes, so the warning
            ' is raised above other windows.
            Using owner As New Form With {.TopMost = True}
                MessageBox.Show(owner,
                                "You must select a Length that is more than 1 second.",
                                My.Application.Info.Title,
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Using
        ElseIf sTotalLength > MAXLENGTH Then
            Using owner As New Form With {.TopMost = True}
                MessageBox.Show(owner,
                                $"The Export Length cannot be more than {MAXLENGTH.ToString()}.",
                                My.Application.Info.Title,
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Using
        Else
            CheckOptionsAreValid = True
        End If

    End Function

    ''' <summary>
    ''' The order Monday to Sunday matches the day names Load writes into chkDay1 to chkDay7; with
    ''' nothing checked the list is empty.
    ''' </summary>
    Private Function GetCheckedDays() As List(Of DayOfWeek)

        Dim sList As New List(Of DayOfWeek)

        With sList
            If chkDay1.Checked Then .Add(DayOfWeek.Monday)
            If chkDay2.Checked Then .Add(DayOfWeek.Tuesday)
            If chkDay3.Checked Then .Add(DayOfWeek.Wednesday)
            If chkDay4.Checked Then .Add(DayOfWeek.Thursday)
            If chkDay5.Checked Then .Add(DayOfWeek.Friday)
            If chkDay6.Checked Then .Add(DayOfWeek.Saturday)
            If chkDay7.Checked Then .Add(DayOfWeek.Sunday)
        End With

        Return sList

    End Function

    Private Function GetSelectedHardwareSubs() As List(Of Integer)

        Dim sList As New List(Of Integer)

        For Each Itm As ListViewItem In lvwHardware.Items
            If Itm.Checked Then
                ' ListHardwareLinesAsync stores the line ID as the Double returned by Val, so CInt
                ' turns it back into the integer ID.
                sList.Add(CInt(Itm.Tag))
            End If
        Next

        Return sList

    End Function

    ''' <summary>
    ''' Rebuilds the same query inputs as ListSegments and reports whether it returns at least one
    ''' range.
    ''' </summary>
    Private Function ChosenOptionsHasSegments() As Boolean

        Dim sDebug As DebugMode = DebugMode.Normal
        EnterMethod2(sDebug, "", "ChosenOptionsHasSegments", "D:\Developer\Repos\MyriadLogging5\MLPlayback5\frmAddRecurrent.vb", 241)

        'First, check that the Start and End Dates are not going to return an empty result
        Dim sDateRange As DateSearchTypeEnum = DateSearchTypeEnum.Custom
        ' Joins the date picker's date with the time picker's time, moves it back 2 seconds,
        ' treats it as local and converts to UTC. The UTC time of day becomes the daily start time
        ' and the UTC calendar date starts the range. Example: 12:00:00 local in a UTC+1 zone
        ' becomes 11:59:58 local, so the start time is 10:59:58 UTC.
        Dim sStartDate As New DateTime(dtStartDate.Value.Year, dtStartDate.Value.Month, dtStartDate.Value.Day, dtStartTime.Value.Hour, dtStartTime.Value.Minute, dtStartTime.Value.Second)
        sStartDate = DateTime.SpecifyKind(sStartDate.AddSeconds(-2), DateTimeKind.Local)
        Dim sStartDateUTC As DateTime = sStartDate.ToUniversalTime()
        Dim sStartTime As New TimeSpan(sStartDateUTC.Hour, sStartDateUTC.Minute, sStartDateUTC.Second)
        sStartDate = New DateTime(sStartDateUTC.Year, sStartDateUTC.Month, sStartDateUTC.Day, 0, 0, 0)
        sStartDate = DateTime.SpecifyKind(sStartDate, DateTimeKind.Local).ToUniversalTime()
        Dim sEndDate As New DateTime(dtEndDate.Value.Year, dtEndDate.Value.Month, dtEndDate.Value.Day, 0, 0, 0)
        ' The end date is moved to the following midnight so that the chosen end date is included.
        ' This check converts the dates and start time as ListSegments does, with the 2-second shift.
        sEndDate = DateTime.SpecifyKind(sEndDate, DateTimeKind.Local).ToUniversalTime()
        sEndDate = sEndDate.AddDays(1) 'Add 1 day to the end date
        Dim sLength As TimeSpan
        ' Length items are Tuple(Of TimeSpan, String); TimeSpan.MaxValue marks the Custom entry,
        ' which takes the length from dtLength's time of day. With no selection the length is
        ' zero.
        Dim sSelectedItem As Tuple(Of TimeSpan, String) = TryCast(cboLength.SelectedItem, Tuple(Of TimeSpan, String))
        If sSelectedItem IsNot Nothing AndAlso sSelectedItem.Item1 = TimeSpan.MaxValue Then
            'Custom length selected
            sLength = New TimeSpan(dtLength.Value.Hour, dtLength.Value.Minute, dtLength.Value.Second)
        ElseIf sSelectedItem IsNot Nothing Then
            sLength = sSelectedItem.Item1
        Else
            sLength = TimeSpan.Zero
        End If

        ' With no date range selection the search type stays Custom.
        Dim sDateSearchTuple As Tuple(Of Integer, String) = TryCast(cboDateRange.SelectedItem, Tuple(Of Integer, String))
        If sDateSearchTuple IsNot Nothing Then
            sDateRange = CType(sDateSearchTuple.Item1, DateSearchTypeEnum)
        End If

        Dim sEventRanges As New List(Of TimeRange)

        ChosenOptionsHasSegments = (View.GetRecurrentRanges(sDateRange, sStartDate, sEndDate, sStartTime, sLength, GetCheckedDays, GetSelectedHardwareSubs).Count > 0)

        ExitMethod2(DebugMode.Normal, "", "ChosenOptionsHasSegments", "D:\Developer\Repos\MyriadLogging5\MLPlayback5\frmAddRecurrent.vb", 271)

    End Function

    ''' <summary>
    ''' The order matters: the length bounds are checked on the listed segments, then a fresh query
    ''' must still find audio, then the description is chosen and stamped onto every listed range
    ''' before DialogResult closes the modal dialog.
    ''' </summary>
    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        If CheckOptionsAreValid() Then

            If Not ChosenOptionsHasSegments() Then
                Dim sMessage As String = $"The selected date and time range does not contain any audio.{Environment.NewLine}{Environment.NewLine}" &
                    $"The current Log's audio starts at {View.FirstAvailableTime} and ends at {View.LastAvailableTime}"
                Using owner As New Form With {.TopMost = True}
                    MessageBox.Show(owner,
                        sMessage,
                        My.Application.Info.Title,
                        MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Using
                Exit Sub
            End If

            'Try to find an appropriate description
            Dim sDescription As String = "Recurrent"

            ' The description prompt appears only when no hardware line is checked; otherwise, or
            ' if the prompt is cancelled, every range gets "Recurrent".
            Dim bHardwareSelected As Boolean
            For Each Itm As ListViewItem In lvwHardware.Items
                If Itm.Checked Then
                    bHardwareSelected = True
                    Exit For
                End If
            Next

            If Not bHardwareSelected Then
                Using sForm As New frmDescription
                    sForm.txtDescription.Text = sDescription
                    If sForm.ShowDialog(Me) = DialogResult.OK Then
                        sDescription = sForm.txtDescription.Text
                    End If
                End Using
            End If

            Dim sTimeRangeInfo As TimeRange
            ' The range is written back to Tag so the change holds whether TimeRange is a class or
            ' a structure; an item whose Tag is not a TimeRange is passed over by the empty Catch.
            ' The description column text is left as listed.
            For Each Itm As ListViewItem In lvwSegments.Items
                Try
                    sTimeRangeInfo = DirectCast(Itm.Tag, TimeRange)
                    sTimeRangeInfo.Description = sDescription
                    Itm.Tag = sTimeRangeInfo
                Catch ex As Exception
                    'Do nothing
                End Try
            Next

            DialogResult = DialogResult.OK

        End If
    End Sub

    Private Enum TimeChangedEnum
        StartTime
        Length
        EndTime
    End Enum

    Private Enum RecurrentSegmentsStatusEnum
        AllOkay
        SomePreMissing
        SomePostMissing
        NoSegments
    End Enum

    ''' <summary>
    ''' The date pickers follow both the enable flag and the Custom date range choice, and dtLength
    ''' follows the Custom length choice; with no date range selection the date pickers stay
    ''' disabled. The hardware list and start time picker are not touched.
    ''' </summary>
    Private Sub EnableControls(enable As Boolean)

        Dim bDateRange As Boolean
        Dim sDateRangeSelection As Tuple(Of Integer, String) = TryCast(cboDateRange.SelectedItem, Tuple(Of Integer, String))
        If sDateRangeSelection IsNot Nothing Then
            Dim sRangeSelection As DateSearchTypeEnum = CType(sDateRangeSelection.Item1, DateSearchTypeEnum)
            If sRangeSelection = DateSearchTypeEnum.Custom Then
                bDateRange = True
            Else
                bDateRange = False
            End If
        End If

        lblStartDate.Enabled = enable And bDateRange
        dtStartDate.Enabled = enable And bDateRange
        lblEndDate.Enabled = enable And bDateRange
        dtEndDate.Enabled = enable And bDateRange

        lblLength.Enabled = enable
        cboLength.Enabled = enable

        Dim sSelectedItemTuple As Tuple(Of TimeSpan, String) = TryCast(cboLength.SelectedItem, Tuple(Of TimeSpan, String))
        If sSelectedItemTuple IsNot Nothing AndAlso sSelectedItemTuple.Item1 = TimeSpan.MaxValue Then
            lblCustomLength.Enabled = enable
            dtLength.Enabled = enable
        Else
            lblCustomLength.Enabled = False
            dtLength.Enabled = False
        End If

        chkDay1.Enabled = enable
        chkDay2.Enabled = enable
        chkDay3.Enabled = enable
        chkDay4.Enabled = enable
        chkDay5.Enabled = enable
        chkDay6.Enabled = enable
        chkDay7.Enabled = enable

    End Sub

    ''' <summary>
    ''' Does nothing until Shown has set mbLoaded and View is set. Controls stay disabled and the
    ''' wait cursor shows while the query runs; the Finally resets the cursor on every path,
    ''' including the early exit after a query failure.
    ''' </summary>
    Private Sub ListSegments(sender As Object, e As EventArgs)
        If mbLoaded AndAlso View IsNot Nothing Then
            Try
                Dim sDebug As DebugMode = DebugMode.Normal
                EnterMethod2(sDebug, "", "ListSegments", "D:\Developer\Repos\MyriadLogging5\MLPlayback5\frmAddRecurrent.vb", 379)

                Me.Cursor = Cursors.WaitCursor

                'Disable the controls
                EnableControls(False)

                Dim sDateRange As DateSearchTypeEnum = DateSearchTypeEnum.Custom
                Dim sStartDate As New DateTime(dtStartDate.Value.Year, dtStartDate.Value.Month, dtStartDate.Value.Day, dtStartTime.Value.Hour, dtStartTime.Value.Minute, dtStartTime.Value.Second)
                sStartDate = DateTime.SpecifyKind(sStartDate.AddSeconds(-2), DateTimeKind.Local)
                Dim sStartDateUTC As DateTime = sStartDate.ToUniversalTime()
                ' The same 2-second shift and UTC split as ChosenOptionsHasSegments, so both send
                ' GetRecurrentRanges the same inputs for the same control values.
                Dim sStartTimeUTC As New TimeSpan(sStartDateUTC.Hour, sStartDateUTC.Minute, sStartDateUTC.Second)
                sStartDateUTC = New DateTime(sStartDateUTC.Year, sStartDateUTC.Month, sStartDateUTC.Day, 0, 0, 0)
                sStartDateUTC = DateTime.SpecifyKind(sStartDateUTC, DateTimeKind.Local).ToUniversalTime()

                Dim sEndDate As New DateTime(dtEndDate.Value.Year, dtEndDate.Value.Month, dtEndDate.Value.Day, 0, 0, 0)
                sEndDate = DateTime.SpecifyKind(sEndDate, DateTimeKind.Local).ToUniversalTime()
                sEndDate = sEndDate.AddDays(1).ToUniversalTime() 'Add 1 day to the end date

                Dim sLength As TimeSpan
                Dim sSelectedItem As Tuple(Of TimeSpan, String) = TryCast(cboLength.SelectedItem, Tuple(Of TimeSpan, String))
                If sSelectedItem IsNot Nothing AndAlso sSelectedItem.Item1 = TimeSpan.MaxValue Then
                    'Custom length selected
                    sLength = New TimeSpan(dtLength.Value.Hour, dtLength.Value.Minute, dtLength.Value.Second)
                ElseIf sSelectedItem IsNot Nothing Then
                    sLength = sSelectedItem.Item1
                Else
                    sLength = TimeSpan.Zero
                End If

                Dim sDateSearchTuple As Tuple(Of Integer, String) = TryCast(cboDateRange.SelectedItem, Tuple(Of Integer, String))
                If sDateSearchTuple IsNot Nothing Then
                    sDateRange = CType(sDateSearchTuple.Item1, DateSearchTypeEnum)
                End If

                Dim sEventRanges As New List(Of TimeRange)
                Try
                    ' On failure the error is logged and reported, the controls come back and the
                    ' old list stays on screen.
                    sEventRanges = View.GetRecurrentRanges(sDateRange, sStartDateUTC, sEndDate, sStartTimeUTC, sLength, GetCheckedDays, GetSelectedHardwareSubs)
                Catch ex As Exception
                    AppendException(DebugMode.Normal, ex)
                    ReportError("querying the database", ex, False)
                    EnableControls(True)
                    Me.Cursor = Cursors.Default
                    Exit Sub
                End Try

                'Add Listitems to the Segments Listview
                Dim sTotalLength As New TimeSpan
                ' Items are built first and added in one AddRange inside BeginUpdate and
                ' EndUpdate, so the list repaints once.
                Dim sItems As New List(Of ListViewItem)

                With lvwSegments
                    .BeginUpdate()
                    'Remove all items from the List
                    .Items.Clear()
                    sEventRanges.ForEach(Sub(it As TimeRange)
                                             ' Columns are start, end and description; the UTC
                                             ' times are shown in local time with the current
                                             ' culture's day and month names.
                                             Dim CurrItem As New ListViewItem(it.StartUTC.ToLocalTime().ToString("ddd dd MMMM yyyy HH:mm:ss"))
                                             With CurrItem
                                                 .SubItems.Add(it.EndUTC.ToLocalTime().ToString("ddd dd MMMM yyyy HH:mm:ss"))
                                                 .SubItems.Add(it.Description)
                                                 .ImageIndex = 0
                                                 .Tag = it
                                             End With
                                             sTotalLength += (it.EndUTC - it.StartUTC)
                                             ' The running total is rounded up to a whole second
                                             ' after each range. Example: a total of 10.3 s has
                                             ' 3,000,000 ticks past the second, so 7,000,000 ticks
                                             ' are added, giving 11 s.
                                             If (sTotalLength.Ticks Mod TimeSpan.TicksPerSecond) > 0 Then
                                                 'Change it so it ends on a whole number of seconds
                                                 Dim sOffset As Long = (TimeSpan.TicksPerSecond - (sTotalLength.Ticks Mod TimeSpan.TicksPerSecond))
                                                 sTotalLength = TimeSpan.FromTicks(sTotalLength.Ticks + sOffset)
                                             End If
                                             sItems.Add(CurrItem)
                                         End Sub)
                    'Add all the Logevents to the Listview
                    .Items.AddRange(sItems.ToArray)
                    ' Example: 1 gives "1 item" and 1234 gives "1,234 items", with the group
                    ' separator taken from the current culture.
                    lblCount.Text = FormatNumber(sItems.Count, 0, , , TriState.True) & IIf(sItems.Count = 1, " item", " items")
                    .EndUpdate()

                    'Enable the Controls
                    EnableControls(True)

                    ' The empty-result label is driven by the list itself, so it also shows when
                    ' no weekday or hardware line yields a range.
                    lblNoResults.Visible = (lvwSegments.Items.Count = 0)

                    'Focus the control that raised the event
                    Dim sControl As Control = TryCast(sender, Control)

                    If sControl IsNot Nothing Then
                        sControl.Focus()
                    End If

                    lblTotalLength.Text = sTotalLength.ToString("hh\:mm\:ss")
                End With

            Catch ex As Exception
                ' Any other failure while listing is only logged; the cursor is still reset by the
                ' Finally.
                AppendException2(ex)
            Finally
                Me.Cursor = Cursors.Default
                ExitMethod2(DebugMode.Normal, "", "ListSegments", "D:\Developer\Repos\MyriadLogging5\MLPlayback5\frmAddRecurrent.vb", 503)
            End Try
        End If
    End Sub

    Private Sub dtStartTime_ValueChanged(sender As Object, e As EventArgs) Handles dtStartTime.ValueChanged
        ListSegments(sender, e)
    End Sub

    Private Sub dtEndTime_ValueChanged(sender As Object, e As EventArgs)
        ListSegments(sender, e)
    End Sub

    Private Sub dtStartDate_ValueChanged(sender As Object, e As EventArgs) Handles dtStartDate.ValueChanged
        ListSegments(sender, e)
    End Sub

    Private Sub dtEndDate_ValueChanged(sender As Object, e As EventArgs) Handles dtEndDate.ValueChanged
        ListSegments(sender, e)
    End Sub

    ''' <summary>
    ''' SelectionChangeCommitted fires only on user changes, so setting SelectedIndex in Load does
    ''' not run this; the date pickers are enabled only for Custom, matching EnableControls.
    ''' </summary>
    Private Sub cboDateRange_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles cboDateRange.SelectionChangeCommitted

        Dim sDateSearchTuple As Tuple(Of Integer, String) = TryCast(cboDateRange.SelectedItem, Tuple(Of Integer, String))

        If sDateSearchTuple IsNot Nothing Then
            Dim bShowDates As Boolean
            Dim sRangeSelection As DateSearchTypeEnum = CType(sDateSearchTuple.Item1, DateSearchTypeEnum)
            If sRangeSelection = DateSearchTypeEnum.Custom Then
                bShowDates = True
            Else
                bShowDates = False
            End If

            lblStartDate.Enabled = bShowDates
            dtStartDate.Enabled = bShowDates
            lblEndDate.Enabled = bShowDates
            dtEndDate.Enabled = bShowDates

            ListSegments(sender, e)
        End If

    End Sub

    ''' <summary>
    ''' Checked lines are tinted so the selection stands out; each change re-queries because the
    ''' checked line IDs are part of the query.
    ''' </summary>
    Private Sub lvwHardware_ItemChecked(sender As Object, e As ItemCheckedEventArgs) Handles lvwHardware.ItemChecked
        If e.Item.Checked Then
            e.Item.BackColor = Color.LightGreen
        Else
            e.Item.BackColor = [Color].FromKnownColor(KnownColor.Window)
        End If
        ListSegments(sender, e)
    End Sub

    ''' <summary>
    ''' Shown follows Load, so mbLoaded is set only now; it must be set before ListSegments or the
    ''' first list is skipped. The columns are sized first so the first list draws at full width.
    ''' </summary>
    Private Sub frmAddRecurrent_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        mbLoaded = True
        'Trigger the initial list
        lvwSegments_Resize(sender, e)
        ListSegments(sender, e)
    End Sub

#End Region 'Helper Functions

#Region "Lock Events"

    ''' <summary>
    ''' mLockObj exists from New; Monitor locks are re-entrant, so a nested call on the same UI
    ''' thread does not block.
    ''' </summary>
    Private Sub dtLength_ValueChanged(sender As Object, e As EventArgs) Handles dtLength.ValueChanged
        SyncLock mLockObj
            'Trigger the next list
            ListSegments(sender, e)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Click is raised after the check box has toggled, so GetCheckedDays already sees the new
    ''' state.
    ''' </summary>
    Private Sub chkDay6_Click(sender As Object, e As EventArgs) Handles chkDay6.Click
        SyncLock mLockObj
            ListSegments(sender, e)
        End SyncLock
    End Sub

    Private Sub chkDay1_Click(sender As Object, e As EventArgs) Handles chkDay1.Click
        SyncLock mLockObj
            ListSegments(sender, e)
        End SyncLock
    End Sub

    Private Sub chkDay2_Click(sender As Object, e As EventArgs) Handles chkDay2.Click
        SyncLock mLockObj
            ListSegments(sender, e)
        End SyncLock
    End Sub

    Private Sub chkDay3_Click(sender As Object, e As EventArgs) Handles chkDay3.Click
        SyncLock mLockObj
            ListSegments(sender, e)
        End SyncLock
    End Sub

    Private Sub chkDay4_Click(sender As Object, e As EventArgs) Handles chkDay4.Click
        SyncLock mLockObj
            ListSegments(sender, e)
        End SyncLock
    End Sub

    Private Sub chkDay5_Click(sender As Object, e As EventArgs) Handles chkDay5.Click
        SyncLock mLockObj
            ListSegments(sender, e)
        End SyncLock
    End Sub

    Private Sub chkDay7_Click(sender As Object, e As EventArgs) Handles chkDay7.Click
        SyncLock mLockObj
            ListSegments(sender, e)
        End SyncLock
    End Sub
#End Region 'Lock Events

    ''' <summary>
    ''' mLockObj is created here, after the designer controls, and before any SyncLock handler can
    ''' fire.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mLockObj = New Object

    End Sub

    ''' <summary>
    ''' Each column gets a third of the client width, rounded by CInt. Example: 500 px gives 166.67,
    ''' so each column is 167 px. On Error Resume Next passes over an index error if fewer than
    ''' three columns exist.
    ''' </summary>
    Private Sub lvwSegments_Resize(sender As Object, e As EventArgs) Handles lvwSegments.Resize
        On Error Resume Next
        lvwSegments.Columns.Item(0).Width = CInt(lvwSegments.ClientSize.Width / 3)
        lvwSegments.Columns.Item(1).Width = CInt(lvwSegments.ClientSize.Width / 3)
        lvwSegments.Columns.Item(2).Width = CInt(lvwSegments.ClientSize.Width / 3)
    End Sub

    ''' <summary>
    ''' Enables the custom length picker only for the MaxValue entry, as EnableControls does, then
    ''' relists with the new length.
    ''' </summary>
    Private Sub cboLength_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles cboLength.SelectionChangeCommitted

        'Determine if we should enable the dtLength control or not
        Dim bCustomLength As Boolean
        Dim sSelectedItem As Tuple(Of TimeSpan, String) = TryCast(cboLength.SelectedItem, Tuple(Of TimeSpan, String))
        If sSelectedItem IsNot Nothing AndAlso sSelectedItem.Item1 = TimeSpan.MaxValue Then
            'Custom length selected
            bCustomLength = True
        Else
            bCustomLength = False
        End If

        If bCustomLength Then
            lblCustomLength.Enabled = True
            dtLength.Enabled = True
        Else
            lblCustomLength.Enabled = False
            dtLength.Enabled = False
        End If

        ListSegments(sender, e)

    End Sub

    Private Sub cboLength_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboLength.SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Async Sub so the hardware query can run without blocking the UI. The combos are bound to
    ''' lists of tuples with Item1 as value and Item2 as text, which is why the handlers read
    ''' SelectedItem as a tuple; index 0 makes Today and 1 Minute the defaults.
    ''' </summary>
    Private Async Sub frmAddRecurrent_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim sDebug As DebugMode = DebugMode.Normal
        EnterMethod2(sDebug, "", "frmAddRecurrent_Load", "D:\Developer\Repos\MyriadLogging5\MLPlayback5\frmAddRecurrent.vb", 40)

        'Enable Double Buffering on the ListViews
        EnableDoubleBuffering(lvwHardware, True)
        EnableDoubleBuffering(lvwSegments, True)

        'Get the user's preferred length
        Dim sLength As TimeSpan = My.Settings.RecurrentLength
        ' Only the hours, minutes and seconds of the saved length are used, so a saved day part is
        ' dropped. Example: 1.02:03:04 loads as 02:03:04 on today's date.
        dtLength.Value = New DateTime(Now.Year, Now.Month, Now.Day, sLength.Hours, sLength.Minutes, sLength.Seconds)

        'Populate checkboxes with the correct Day names from the Global settings
        With Globalization.CultureInfo.CurrentCulture.DateTimeFormat
            chkDay1.Text = .GetDayName(DayOfWeek.Monday)
            chkDay2.Text = .GetDayName(DayOfWeek.Tuesday)
            chkDay3.Text = .GetDayName(DayOfWeek.Wednesday)
            chkDay4.Text = .GetDayName(DayOfWeek.Thursday)
            chkDay5.Text = .GetDayName(DayOfWeek.Friday)
            chkDay6.Text = .GetDayName(DayOfWeek.Saturday)
            chkDay7.Text = .GetDayName(DayOfWeek.Sunday)
        End With

        'Populate the DateRange combobox
        Dim DateRangeSelections As New List(Of Tuple(Of Integer, String))
        With DateRangeSelections
            ' The enum is stored as the tuple's Integer and turned back into DateSearchTypeEnum
            ' with CType wherever the selection is read.
            .Add(New Tuple(Of Integer, String)(DateSearchTypeEnum.Today, "Today"))
            .Add(New Tuple(Of Integer, String)(DateSearchTypeEnum.Yesterday, "Yesterday"))
            .Add(New Tuple(Of Integer, String)(DateSearchTypeEnum.CurrentWeek, "This Week"))
            .Add(New Tuple(Of Integer, String)(DateSearchTypeEnum.PreviousWeek, "Last Week"))
            .Add(New Tuple(Of Integer, String)(DateSearchTypeEnum.CurrentMonth, "This Month"))
            .Add(New Tuple(Of Integer, String)(DateSearchTypeEnum.PreviousMonth, "Last Month"))
            .Add(New Tuple(Of Integer, String)(DateSearchTypeEnum.Custom, "Custom..."))
        End With
        cboDateRange.DataSource = DateRangeSelections
        cboDateRange.ValueMember = "Item1"
        cboDateRange.DisplayMember = "Item2"
        cboDateRange.SelectedIndex = 0

        'Populate the Length dropdown
        Dim LengthSelections As New List(Of Tuple(Of TimeSpan, String))
        With LengthSelections
            .Add(New Tuple(Of TimeSpan, String)(TimeSpan.FromMinutes(1), "  1 Minute"))
            .Add(New Tuple(Of TimeSpan, String)(TimeSpan.FromMinutes(5), "  5 Minutes"))
            .Add(New Tuple(Of TimeSpan, String)(TimeSpan.FromMinutes(10), "10 Minutes"))
            .Add(New Tuple(Of TimeSpan, String)(TimeSpan.FromMinutes(15), "15 Minutes"))
            .Add(New Tuple(Of TimeSpan, String)(TimeSpan.FromMinutes(30), "30 Minutes"))
            .Add(New Tuple(Of TimeSpan, String)(TimeSpan.FromMinutes(45), "45 Minutes"))
            .Add(New Tuple(Of TimeSpan, String)(TimeSpan.FromMinutes(60), "60 Minutes"))
            ' TimeSpan.MaxValue is the marker every reader checks to detect Custom and use
            ' dtLength instead.
            .Add(New Tuple(Of TimeSpan, String)(TimeSpan.MaxValue, "Custom..."))
        End With
        cboLength.DataSource = LengthSelections
        cboLength.ValueMember = "Item1"
        cboLength.DisplayMember = "Item2"
        cboLength.SelectedIndex = 0

        'Default the dtStartTime to Midday (12 hrs)
        dtStartTime.Value = New DateTime(Now.Year, Now.Month, Now.Day, 12, 0, 0)

        ' Fills the hardware list before Load finishes; the segment query itself waits for Shown.
        Await ListHardwareLinesAsync()

        ExitMethod2(DebugMode.Normal, "", "frmAddRecurrent_Load", "D:\Developer\Repos\MyriadLogging5\MLPlayback5\frmAddRecurrent.vb", 95)

    End Sub

    ''' <summary>
    ''' Clears the hardware list, then reads the current Log's hardware lines with a parameterised
    ''' query on its database ID. Each line is named by the first non-null of the local name, the
    ''' remote name and a fixed placeholder, and gets an icon for its colour and its ID in Tag. On
    ''' failure the list is cleared again and the error is logged and reported.
    ''' </summary>
    Private Async Function ListHardwareLinesAsync() As Task
        'Display the Hardware Lines of the Log.
        If View Is Nothing Then
            Exit Function
        End If
        Dim sDebug As DebugMode = DebugMode.Normal
        EnterMethod2(sDebug, "", "ListHardwareLinesAsync", "D:\Developer\Repos\MyriadLogging5\MLPlayback5\frmAddRecurrent.vb", 105)
        lvwHardware.BeginUpdate()
        lvwHardware.Items.Clear()
        lvwHardware.EndUpdate()
        Try
            Using connection As New SqlConnection(View.CurrentLog.SQLConnection)

                Await connection.OpenAsync()

                Using cmd As New SqlClient.SqlCommand("SELECT [ID], COALESCE([LocalLineName], [RemoteLineName], '<Unnamed Line>') AS LINENAME, [LocalColour] FROM [HardwareSubs] WHERE [LogId] = @LogId", connection)
                    cmd.Parameters.AddWithValue("@LogId", View.CurrentLog.DatabaseID)

                    Dim lvwObjs As New List(Of ListViewItem)

                    Using reader As SqlDataReader = Await cmd.ExecuteReaderAsync()

                        Do While Await reader.ReadAsync

                            ' The query aliases the column LINENAME; the reader's name lookup
                            ' falls back to a case-insensitive match, so "LineName" finds it.
                            ' Appending an empty string turns a DBNull into "".
                            Dim sLvw As New ListViewItem(CStr(reader.Item("LineName") & ""))
                            ' Val reads the colour column as a number and CInt makes it the
                            ' integer key for the icon image list.
                            sLvw.ImageIndex = modWinFormsGraphics.GetColorImageIndex(imgHardwareIcons, CInt(Val(reader("LocalColour"))))
                            sLvw.Tag = Val(reader.Item("ID"))
                            lvwObjs.Add(sLvw)

                        Loop
                    End Using

                    ' The rows are added in one AddRange once the reader is done, so the list
                    ' repaints once.
                    lvwHardware.BeginUpdate()
                    lvwHardware.Items.AddRange(lvwObjs.ToArray)
                    lvwHardware.EndUpdate()
                End Using
            End Using
        Catch ex As Exception
            AppendException(DebugMode.Normal, ex)
            lvwHardware.Items.Clear()
            ReportError("displaying the Log's Hardware Lines", ex, False)
        End Try
        ExitMethod2(DebugMode.Normal, "", "ListHardwareLinesAsync", "D:\Developer\Repos\MyriadLogging5\MLPlayback5\frmAddRecurrent.vb", 160)
    End Function

End Class
