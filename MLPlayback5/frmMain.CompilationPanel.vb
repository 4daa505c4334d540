' Builds and manages the compilation list on the main form, a list view of time ranges that is
' later handed to the compilation dialog. Drops from grids, time views and metadata views are
' turned into CompilationTimeRange values, widened by a per-event-type pre/post-roll, kept within
' a one-second minimum and a configured maximum, and stored as list items whose Tag holds the
' final range. The form's view is told whether the list has items, and the buttons and
' total-length label are refreshed from the Tags after each change. The same partial class also
' handles time-view selection requests, a timer that queues a refresh on the UI thread once per
' minute, and cascading check boxes in the metadata filter tree.
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Utilities
Imports GaldeLio.MLCore5
Imports Microsoft.Win32

Imports Prism.Logging

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

#Region "Member Variables"

#End Region

#Region "Compilation panel"

    ''' <summary>
    ''' Picks one branch by the first matching data format, in this order: DataRow list,
    ''' CompilationTimeRange, single PlaybackEvent, PlaybackEvent list, then plain text. DragEnter
    ''' accepts the same five formats, so any drop that reaches here matches one branch.
    ''' </summary>
    Private Sub lvwCompilation_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles lvwCompilation.DragDrop
        ' 1. Events from MainLogGrid or AOSList
        ' 2. MetadataDisplayControl
        Const METHOD_NAME As String = "lvwCompilation_DragDrop"
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", METHOD_NAME)

        If e.Data.GetDataPresent(GetType(List(Of DataRow))) Then
            Try
                Dim items = CType(e.Data.GetData(GetType(List(Of DataRow))), List(Of DataRow))

                Dim newList As New List(Of Tuple(Of CompilationTimeRange, TimeSpan))

                For Each row In items
                    Dim startTime = CDate(row("StartTime")).ToLocalTime
                    ' A DBNull end time is read as an event that is still open, so it ends at the
                    ' current local time.
                    Dim endTime = If(IsDBNull(row("EndTime")), Date.Now, CDate(row("EndTime")).ToLocalTime)
                    Dim description As String
                    ' Appending "" turns DBNull into an empty string, so the Title/Artist text is
                    ' used only when both fields are non-empty; otherwise Description is used.
                    If row("Title") & "" > "" AndAlso row("Artist") & "" > "" Then
                        description = $"{row("Title")} by {row("Artist")}"
                    Else
                        description = row("Description") & ""
                    End If
                    Dim newCompilationRange As New CompilationTimeRange(mView.CurrentLog, startTime, endTime, description)
                    ' Each row keeps its own pre/post-roll, looked up by Type and SubType, and the
                    ' whole batch is added in one call.
                    Dim prePostRoll = GetPrePostRollTime(CInt(row("Type")), CInt(row("SubType")))
                    newList.Add(New Tuple(Of CompilationTimeRange, TimeSpan)(newCompilationRange, prePostRoll))
                Next

                AddEventListToCompilation(newList)
            Catch ex As Exception
                ___BRDebug.AppendException(DebugMode.Normal, ex)
                MsgBox("The dropped items could not be added to the Compilation.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
            End Try

        ElseIf e.Data.GetDataPresent(GetType(CompilationTimeRange)) Then
            ' Dropped data comes from the MetadataGridView, it is a row from Compilation table

            Dim items As CompilationTimeRange

            items = TryCast(e.Data.GetData(GetType(CompilationTimeRange)), CompilationTimeRange)
            ' Rebuilding from the same ticks with DateTimeKind.Local marks the times as local
            ' without shifting them, unlike the ToLocalTime conversions in the other branches.
            items.StartTime = New DateTime(items.StartTime.Ticks, DateTimeKind.Local)
            items.EndTime = New DateTime(items.EndTime.Ticks, DateTimeKind.Local)
            If items IsNot Nothing Then
                Dim newCompilationRange As New CompilationTimeRange(Me.mView.CurrentLog, items.StartTime, items.EndTime, items.Source)
                ' Ranges from this source get no pre/post-roll, so they enter the list at their
                ' stored length, subject only to the minimum and maximum limits.
                AddEventToCompilation(newCompilationRange, items.Source, TimeSpan.Zero)

            End If

        ElseIf e.Data.GetDataPresent(GetType(PlaybackEvent)) Then
            ' Dropped data comes from one of the ctlTimeViews, it is an event with its TimeRange (i.e. an event that has already been played)
            ' It does not come from the ctlMetadataDisplay
            Dim items As PlaybackEvent

            items = TryCast(e.Data.GetData(GetType(PlaybackEvent)), PlaybackEvent)
            If items IsNot Nothing Then
                If Not items.EndTime.HasValue Then
                    MsgBox("You cannot add this event to the Compilation as it does not have an end time.", MsgBoxStyle.Exclamation)
                    Me.ctlTimeView.EndSelectionDragDrop()
                    Exit Sub
                End If

                Dim prePostRoll = GetPrePostRollTime(items.Type, items.SubType)

                Dim newCompilationRange As New CompilationTimeRange(Me.mView.CurrentLog,
                                                                    items.StartTime.ToLocalTime,
                                                                    items.EndTime.Value.ToLocalTime,
                                                                    items.DisplayText)

                AddEventToCompilation(newCompilationRange, newCompilationRange.Source, prePostRoll)
            End If
            EnableCompilationButtons()

        ElseIf e.Data.GetDataPresent(GetType(List(Of PlaybackEvent))) Then
            ' Events without an end time are skipped and collected instead of stopping the drop,
            ' so the valid events in the same list are still added.
            Dim items = CType(e.Data.GetData(GetType(List(Of PlaybackEvent))), List(Of PlaybackEvent))
            Dim errors As New List(Of String)
            For Each evnt In items
                If evnt IsNot Nothing Then
                    If evnt.EndTime Is Nothing Then
                        errors.Add($"'{evnt.DisplayText}' does not have an end time.")
                        Continue For
                    End If

                    Dim prePostRoll = GetPrePostRollTime(evnt.Type, evnt.SubType)

                    Dim newCompilationRange As New CompilationTimeRange(Me.mView.CurrentLog,
                                                                        evnt.StartTime.ToLocalTime,
                                                                        evnt.EndTime.Value.ToLocalTime,
                                                                        evnt.DisplayText)

                    AddEventToCompilation(newCompilationRange, newCompilationRange.Source, prePostRoll)
                End If
                EnableCompilationButtons()
            Next
            If errors.Count <> 0 Then
                ' Up to five failures are listed by name. Above that, only the count is shown; for
                ' example, seven failures give "7 of the dropped items could not be added".
                If errors.Count <= 5 Then
                    MsgBox($"Some of the dropped items could not be added to the Compilation:{Environment.NewLine}{Environment.NewLine}{Join(errors.ToArray, Environment.NewLine & Environment.NewLine)}", MsgBoxStyle.Exclamation)
                Else
                    MsgBox($"{errors.Count} of the dropped items could not be added to the Compilation.", MsgBoxStyle.Exclamation)
                End If
            End If
        ElseIf e.Data.GetDataPresent(DataFormats.Text) Then
            ' Text items get no Tag, so cmdCompile_Click and the total length in
            ' EnableCompilationButtons both pass over them.
            Me.lvwCompilation.Items.Add(e.Data.GetData(DataFormats.Text))
        End If

        Me.ctlTimeView.EndSelectionDragDrop()

        ___BRDebug.ExitMethod2(DebugMode.Normal, "", METHOD_NAME)
    End Sub

    Private Sub lvwCompilation_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles lvwCompilation.DragEnter
        If e.Data.GetDataPresent(DataFormats.Text) Then
            e.Effect = System.Windows.Forms.DragDropEffects.Copy
        ElseIf e.Data.GetDataPresent(GetType(List(Of DataRow))) Then
            e.Effect = System.Windows.Forms.DragDropEffects.Copy
        ElseIf e.Data.GetDataPresent(GetType(CompilationTimeRange)) Then
            e.Effect = System.Windows.Forms.DragDropEffects.Copy
        ElseIf e.Data.GetDataPresent(GetType(PlaybackEvent)) Then
            e.Effect = System.Windows.Forms.DragDropEffects.Copy
        ElseIf e.Data.GetDataPresent(GetType(List(Of PlaybackEvent))) Then
            e.Effect = System.Windows.Forms.DragDropEffects.Copy
        Else
            e.Effect = System.Windows.Forms.DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Passes ranges in the list's current top-to-bottom order, so the up/down buttons decide the
    ''' compilation order. Untagged text items are left out.
    ''' </summary>
    Private Sub cmdCompile_Click(sender As Object, e As EventArgs) Handles cmdCompile.Click
        Dim lstCompilationTimeRanges As New List(Of CompilationTimeRange)
        For Each lvi As ListViewItem In Me.lvwCompilation.Items
            If lvi.Tag IsNot Nothing Then lstCompilationTimeRanges.Add(CType(lvi.Tag, CompilationTimeRange))
        Next

        ' The dialog is shown modally and disposed by Using once it closes.
        Using dlgCompilation As New frmCompilation()
            dlgCompilation.View = Me.mView
            dlgCompilation.CompilationTimeRanges = lstCompilationTimeRanges
            dlgCompilation.LogInfo = Me.mView.CurrentLog
            dlgCompilation.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' The first three columns are fixed at 150, 150 and 60 pixels, and the last takes the rest;
    ''' for example, an 800-pixel client width gives 800 - 360 = 440. On Error Resume Next stops a
    ''' list with fewer than four columns from raising an error during layout.
    ''' </summary>
    Private Sub lvwCompilation_Layout(sender As Object, e As LayoutEventArgs) Handles lvwCompilation.Layout
        On Error Resume Next
        With Me.lvwCompilation
            If .Columns.Count <> 0 Then
                .Columns(0).Width = 150
                .Columns(1).Width = 150
                .Columns(2).Width = 60
                .Columns(3).Width = .ClientSize.Width - 150 - 150 - 60
            End If
        End With
    End Sub

    ''' <summary>
    ''' The batch form of AddEventToCompilation. It builds every item first and adds them with one
    ''' AddRange between BeginUpdate and EndUpdate, so the list repaints once. Item2 of each tuple
    ''' is the pre/post-roll. The ByRef list is never reassigned.
    ''' </summary>
    Private Sub AddEventListToCompilation(ByRef items As List(Of Tuple(Of CompilationTimeRange, Timespan)))

        Const METHOD_NAME As String = "AddEventListToCompilation"
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", METHOD_NAME)

        Try
            Me.Cursor = Cursors.WaitCursor

            Dim newList As New List(Of ListViewItem)

            For Each itm In items

                Dim culture = CultureInfo.CurrentCulture
                Dim dateStart = itm.Item1.StartTime
                Dim dateEnd = itm.Item1.EndTime

                ' The pre/post-roll is applied on both sides. For example, 10:00:00 to 10:00:30
                ' with the 2-second default becomes 09:59:58 to 10:00:32, 34 seconds long.
                dateStart = dateStart - itm.Item2
                dateEnd = dateEnd + itm.Item2

                Dim length = dateEnd - dateStart

                ' A range shorter than one second is widened evenly about its centre to one
                ' second. For example, 0.4 s gives (1 s - 0.4 s) / 2 = 0.3 s added on each side.
                If length < TimeSpan.FromSeconds(1) Then
                    dateStart -= TimeSpan.FromTicks(CLng((TimeSpan.FromSeconds(1).Ticks - length.Ticks) / 2))
                    dateEnd += TimeSpan.FromTicks(CLng((TimeSpan.FromSeconds(1).Ticks - length.Ticks) / 2))
                ElseIf length > TimeSpan.FromMinutes(MaximumExportTimeMinutes) Then
                    MsgBox(String.Format("The length of this event including pre- and post-roll exceeds the maximum supported length of {1}.{0}{0}Only the first {1} has been added to the compilation.", Environment.NewLine, TimeSpan.FromMinutes(MaximumExportTimeMinutes).ToString), MsgBoxStyle.Exclamation, My.Application.Info.Title)
                    dateEnd = dateStart + TimeSpan.FromMinutes(MaximumExportTimeMinutes)
                End If

                ' The displayed length goes through ModGeneral.RoundUpToSecond, the helper that
                ' EnableCompilationButtons also applies when it sums the total.
                length = ModGeneral.RoundUpToSecond(dateEnd - dateStart)

                ' The escaped colons make the time separator a literal colon whatever the current
                ' culture, while the date part still follows ToShortDateString.
                Dim lvItem As New ListViewItem(dateStart.ToShortDateString & " " & dateStart.ToString("HH\:mm\:ss"))

                lvItem.SubItems.Add(dateEnd.ToShortDateString & " " & dateEnd.ToString("HH\:mm\:ss"))
                lvItem.SubItems.Add(length.ToString("hh\:mm\:ss"))
                lvItem.SubItems.Add(itm.Item1.Source)

                ' The Tag stores the padded and limited range, not the dropped one, so compilation
                ' and the total length both use what the row displays.
                lvItem.Tag = New CompilationTimeRange(itm.Item1.Log, dateStart, dateEnd, itm.Item1.Source)

                newList.Add(lvItem)
            Next
            Me.lvwCompilation.BeginUpdate()
            Me.lvwCompilation.Items.AddRange(newList.ToArray)
            Me.lvwCompilation.EndUpdate()

        Catch ex As Exception
            ___BRDebug.AppendException(DebugMode.Normal, ex)
        End Try

        ' These steps run even when the Try block failed, so the panel and buttons always reflect
        ' whatever items exist.
        Me.mView.CompilationHasItems = (Me.lvwCompilation.Items.Count <> 0)
        Me.mView.ShowCompilationPanel = True

        Me.MetadataCompilationPanelsDisplay()
        Me.EnableCompilationButtons()

        ' The cursor is reset outside the Try block, so it returns to normal after an error as
        ' well.
        Me.Cursor = Cursors.Default

        ___BRDebug.ExitMethod2(DebugMode.Normal, "", METHOD_NAME)
    End Sub

    ''' <summary>
    ''' The single-item form used by the drag branches. The ByRef parameters are only read and never
    ''' assigned. Description replaces theEvent.Source in both the row and the stored range.
    ''' </summary>
    Private Sub AddEventToCompilation(ByRef theEvent As CompilationTimeRange, ByRef Description As String, ByRef PreRoll As TimeSpan)

        Const METHOD_NAME As String = "AddEventToCompilation"
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", METHOD_NAME)

        Try
            Dim dateStart = theEvent.StartTime
            Dim dateEnd = theEvent.EndTime

            ' Pre-roll and post-roll are the same value, subtracted from the start and added to
            ' the end.
            dateStart = dateStart - PreRoll
            dateEnd = dateEnd + PreRoll
            Dim length = dateEnd - dateStart

            ' Same one-second minimum and maximum rule as in AddEventListToCompilation.
            If length < TimeSpan.FromSeconds(1) Then
                dateStart -= TimeSpan.FromTicks(CLng((TimeSpan.FromSeconds(1).Ticks - length.Ticks) / 2))
                dateEnd += TimeSpan.FromTicks(CLng((TimeSpan.FromSeconds(1).Ticks - length.Ticks) / 2))
            ElseIf length > TimeSpan.FromMinutes(MaximumExportTimeMinutes) Then
                MsgBox(String.Format("The length of this event including pre- and post-roll exceeds the maximum supported length of {1}.{0}{0}Only the first {1} has been added to the compilation.", Environment.NewLine, TimeSpan.FromMinutes(MaximumExportTimeMinutes).ToString), MsgBoxStyle.Exclamation, My.Application.Info.Title)
                dateEnd = dateStart + TimeSpan.FromMinutes(MaximumExportTimeMinutes)
            End If
            ' Added straight to Items rather than batched. Unlike the list version, the length
            ' column shows the raw difference without RoundUpToSecond.
            Dim lvItem As ListViewItem = Me.lvwCompilation.Items.Add(dateStart.ToShortDateString & " " & dateStart.ToString("HH\:mm\:ss"))

            lvItem.SubItems.Add(dateEnd.ToShortDateString & " " & dateEnd.ToString("HH\:mm\:ss"))
            lvItem.SubItems.Add((dateEnd - dateStart).ToString("hh\:mm\:ss"))
            lvItem.SubItems.Add(Description)
            Dim newItem As New CompilationTimeRange(theEvent.Log, dateStart, dateEnd, Description)
            lvItem.Tag = newItem
        Catch ex As Exception
            ___BRDebug.AppendException(DebugMode.Normal, ex)
        End Try

        Me.mView.CompilationHasItems = (Me.lvwCompilation.Items.Count <> 0)
        Me.mView.ShowCompilationPanel = True

        Me.MetadataCompilationPanelsDisplay()
        Me.EnableCompilationButtons()

        ___BRDebug.ExitMethod2(DebugMode.Normal, "", METHOD_NAME)
    End Sub

    ''' <summary>
    ''' Remove and Clear need at least one item. Compile also needs a current log, because the
    ''' dialog is given mView.CurrentLog.
    ''' </summary>
    Private Sub EnableCompilationButtons()
        Dim count = Me.lvwCompilation.Items.Count
        Me.cmdRemoveFromCompilation.Enabled = (count <> 0)
        Me.cmdClearCompilation.Enabled = (count <> 0)
        Me.cmdCompile.Enabled = (count <> 0) AndAlso (Me.mView.CurrentLog IsNot Nothing)

        ' A Nothing TimeSpan is TimeSpan.Zero, so the total starts at zero. Untagged text items
        ' are skipped, and each tagged range adds its rounded length.
        Dim length As TimeSpan = Nothing
        For Each lvi As ListViewItem In Me.lvwCompilation.Items
            Dim dbRecord As CompilationTimeRange = CType(lvi.Tag, CompilationTimeRange)
            If dbRecord Is Nothing Then Continue For
            length += ModGeneral.RoundUpToSecond(dbRecord.EndTime - dbRecord.StartTime)
        Next
        Me.lblTotalLength.Text = "Total Length: " & length.ToString

        EnableCompilationUpDownButtons()
    End Sub

    ''' <summary>
    ''' The up/down buttons work only when exactly one item is selected and the list holds at least
    ''' two items. Up is disabled at the first index and Down at the last.
    ''' </summary>
    Private Sub EnableCompilationUpDownButtons()
        If Me.lvwCompilation.SelectedItems Is Nothing Then
            Me.cmdCompilationItemUp.Enabled = False
            Me.cmdCompilationItemDown.Enabled = False
        ElseIf Me.lvwCompilation.SelectedItems.Count <> 1 Then
            Me.cmdCompilationItemUp.Enabled = False
            Me.cmdCompilationItemDown.Enabled = False
        ElseIf Me.lvwCompilation.Items.Count <= 1 Then
            Me.cmdCompilationItemUp.Enabled = False
            Me.cmdCompilationItemDown.Enabled = False
        Else
            Me.cmdCompilationItemUp.Enabled = (Me.lvwCompilation.SelectedItems(0).Index > 0)
            Me.cmdCompilationItemDown.Enabled = (Me.lvwCompilation.SelectedItems(0).Index < Me.lvwCompilation.Items.Count - 1)
        End If
    End Sub

    Private Sub cmdClearCompilation_Click(sender As Object, e As EventArgs) Handles cmdClearCompilation.Click
        Me.ClearCompilation(True)
    End Sub
    ''' <summary>
    ''' Passing False clears without asking. When asked, the prompt defaults to No. An empty list is
    ''' left untouched and the buttons are not refreshed.
    ''' </summary>
    Private Sub ClearCompilation(ByVal requestConfirmation As Boolean)
        If Me.lvwCompilation.Items.Count <> 0 Then
            If Not requestConfirmation OrElse MsgBox("Remove all items from the Compilation list ?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, My.Application.Info.Title) = MsgBoxResult.Yes Then
                Me.lvwCompilation.Items.Clear()
                EnableCompilationButtons()
                Me.mView.CompilationHasItems = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' The prompt says "item" for one selection and "N items" for more, and it defaults to No.
    ''' </summary>
    Private Sub cmdRemoveFromCompilation_Click(sender As Object, e As EventArgs) Handles cmdRemoveFromCompilation.Click
        Dim count = Me.lvwCompilation.SelectedItems.Count

        If count <> 0 AndAlso MsgBox("Remove the selected " & IIf(count > 1, count.ToString & " items", "item") & " from the Compilation list ?",
                      MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, My.Application.Info.Title) = MsgBoxResult.Yes Then
            ' The index of the first selected item is remembered, so the selection can move to a
            ' nearby row after the removal.
            Dim index = Me.lvwCompilation.SelectedItems(0).Index
            ' Removing from the last selected entry backwards keeps the remaining positions in
            ' SelectedItems valid while the collection shrinks.
            For i = Me.lvwCompilation.SelectedItems.Count - 1 To 0 Step -1
                Me.lvwCompilation.Items.Remove(Me.lvwCompilation.SelectedItems(i))
            Next
            EnableCompilationButtons()

            If Me.lvwCompilation.Items.Count Then
                ' The remembered index is clamped to the new last row. For example, with five rows
                ' and rows 3 and 4 selected, three rows remain and row 2 is selected.
                If index > Me.lvwCompilation.Items.Count - 1 Then index = Me.lvwCompilation.Items.Count - 1
                Me.lvwCompilation.Items(index).Selected = True
            End If

            Me.lvwCompilation.Focus()
            Me.mView.CompilationHasItems = (Me.lvwCompilation.Items.Count <> 0)

        End If
    End Sub

#End Region

#Region "Time view selection"

    ''' <summary>
    ''' Clearing with events turned off stops the clear from being reported on its own. The new
    ''' start and end, stored as offsets from CurrentDay, are then reported as usual. The item must
    ''' have an end time for .Value to succeed.
    ''' </summary>
    Private Sub ctlTimeView_SelectThisItem(sender As Object, e As TimeView.PlaybackEventEventArgs) Handles ctlTimeView.SelectThisItem
        If e.Item IsNot Nothing Then
            Me.mView.Selection.EnableRaisingEvents = False
            Me.mView.Selection.Clear()
            Me.mView.Selection.EnableRaisingEvents = True
            Me.mView.Selection.StartTimeSpan = e.Item.StartTime.ToLocalTime.Subtract(Me.mView.CurrentDay)
            Me.mView.Selection.EndTimeSpan = e.Item.EndTime.Value.ToLocalTime.Subtract(Me.mView.CurrentDay)
        End If
    End Sub

    ''' <summary>
    ''' Selects from this event's start up to the start of the next event with the same Type and
    ''' SubType, using the database ID to tell this event apart.
    ''' </summary>
    Private Sub ctlTimeView_SelectUpToNextItem(sender As Object, e As TimeView.PlaybackEventEventArgs) Handles ctlTimeView.SelectUpToNextItem
        If e.Item IsNot Nothing Then
            Dim eventId As Integer = e.Item.DatabaseID
            Dim nextStart As DateTime
            nextStart = Me.mView.GetStartTimeOfNextEventOfType(e.Item.StartTime, eventId, e.Item.Type, e.Item.SubType)

            ' DateTime.MinValue is treated as the "no later event" result.
            If nextStart = DateTime.MinValue Then
                MsgBox("There are no subsequent events of this type.", MsgBoxStyle.Information, My.Application.Info.Title)
                Exit Sub
            End If

            ' Gaps longer than the export maximum are rejected, so the selection could always be
            ' added to the compilation without being cut.
            If nextStart - e.Item.StartTime > TimeSpan.FromMinutes(MaximumExportTimeMinutes) Then
                MsgBox($"The next event of this type occurs {TimeSpan.FromMinutes(MaximumExportTimeMinutes)} or more hours after this event.", MsgBoxStyle.Information, My.Application.Info.Title)
                Exit Sub
            End If

            Me.mView.Selection.EnableRaisingEvents = False
            Me.mView.Selection.Clear()
            Me.mView.Selection.EnableRaisingEvents = True
            Me.mView.Selection.StartTimeSpan = e.Item.StartTime.ToLocalTime.Subtract(Me.mView.CurrentDay)
            Me.mView.Selection.EndTimeSpan = nextStart.ToLocalTime.Subtract(Me.mView.CurrentDay)
        End If
    End Sub

#End Region

#Region "Segment Query Timer"

    ''' <summary>
    ''' The timer is stopped on entry and restarted in Finally, so ticks cannot overlap and the
    ''' timer keeps running after an exception.
    ''' </summary>
    Private Sub SegmentQueryTimerTick(sender As Object, e As EventArgs)
        Const METHOD_NAME As String = "SegmentQueryTimerTick"
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", METHOD_NAME)

        Me.mSegmentQueryTimer.Stop()
        Try
            ' The Tag holds the minute of the last queued refresh, so at most one refresh is
            ' queued per clock minute. Before second 15, the Tag is left unchanged and a later
            ' tick in that minute tries again; for example, with Tag 7, 10:08:05 does nothing,
            ' while 10:08:20 queues the refresh and sets Tag to 8.
            If Val(Me.mSegmentQueryTimer.Tag) <> Now.Minute Then
                If Now.Second < 15 Then
                Else
                    'Move the remaining code onto the UI thread. This is primarily because of the Playback Schedule
                    If Me.mView IsNot Nothing Then
                        ' Post only queues the call, so the tick returns before
                        ' the day's segments are read again.
                        mSyncContext.Post(Sub()
                                              Me.ResetButtonClickAsync()
                                          End Sub, Nothing)
                    End If
                    Me.mSegmentQueryTimer.Tag = Now.Minute
                End If
            End If

        Catch ex As Exception
            ___BRDebug.AppendException(DebugMode.Normal, ex)
        Finally
            Me.mSegmentQueryTimer.Start()
        End Try

        ___BRDebug.ExitMethod2(DebugMode.Normal, "", METHOD_NAME)
    End Sub

#End Region

#Region "PrePostRollTimes"


    ''' <summary>
    ''' Returns the padding applied to each side of an event. It defaults to 2 seconds, and the
    ''' first mPrePostRollTimes entry with the same type and subtype overrides it. TimeTicks is in
    ''' 100-ns ticks, so 50,000,000 gives 5 seconds.
    ''' </summary>
    Friend Function GetPrePostRollTime(ByVal EventType As Integer, ByVal EventSubType As Integer) As TimeSpan
        Dim prePostRoll = TimeSpan.FromSeconds(2)
        For Each item In Me.mPrePostRollTimes
            If item.EventType = EventType AndAlso
               item.EventSubType = EventSubType Then
                prePostRoll = TimeSpan.FromTicks(item.TimeTicks)
                Exit For
            End If
        Next
        Return prePostRoll
    End Function

#End Region

#Region "Metadata filter"
    ''' <summary>
    ''' Keeps the filter tree's width equal to the filter check box's width.
    ''' </summary>
    Private Sub cboMetadataListFilter_SizeChanged(sender As Object, e As EventArgs)
        Me.tvwMetadataFilterViewport.Width = Me.chkMetadataFilter.Width
    End Sub
    ''' <summary>
    ''' Recursively sets the node and all its descendants. Each change raises AfterCheck again,
    ''' which the Tag guard in the handler ignores.
    ''' </summary>
    Private Sub CheckAllChildNodes(ByVal node As TreeNode, ByVal IsChecked As Boolean)
        node.Checked = IsChecked
        For Each itm As TreeNode In node.Nodes
            CheckAllChildNodes(itm, IsChecked)
        Next
    End Sub

    ''' <summary>
    ''' Tag = 1 marks a cascade in progress, so the AfterCheck events raised by the handler's own
    ''' Checked changes fall into the empty branch instead of cascading again.
    ''' </summary>
    Private Sub tvwMetadataFilterViewport_AfterCheck(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwMetadataFilterViewport.AfterCheck
        'This code will always check the child nodes when Parent Node is Checked. It will also unCheck the Parent Node if only of the child node gets unchecked
        If IsNumeric(tvwMetadataFilterViewport.Tag) AndAlso tvwMetadataFilterViewport.Tag = 1 Then
        Else
            Try
                Me.tvwMetadataFilterViewport.Tag = 1
                CheckAllChildNodes(e.Node, e.Node.Checked)

                ' This code will unCheck Parent Node when atleast one child node unChecked
                Dim parentNode As TreeNode = e.Node.Parent
                ' Walks up to the root. Each parent is checked only when all its direct children
                ' are checked, so checking the last unchecked child also checks the parent; for
                ' example, two of three checked leaves the parent unchecked.
                Do Until parentNode Is Nothing
                    Dim Counter = 0
                    For Each node As TreeNode In parentNode.Nodes
                        If node.Checked Then Counter += 1
                    Next
                    parentNode.Checked = (Counter = parentNode.Nodes.Count)
                    parentNode = parentNode.Parent
                Loop
                ' Clears the guard, so the next change made by the user starts a new cascade.
                Me.tvwMetadataFilterViewport.Tag = 0
            Catch ex As Exception

            End Try
        End If

    End Sub

#End Region

End Class
