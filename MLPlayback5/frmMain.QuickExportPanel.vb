' Drives the main form's EPG panel, event search list, compilation tab drag targets and Quick
' Export panel. Items dropped on the Quick Export panel (search result DataRows, compilation
' ranges, or single or listed playback events) become local-time CompilationTimeRange objects.
' Each is widened by a pre/post-roll from GetPrePostRollTime and handed to a new QuickExportItem
' control stacked in the panel. Removal, resizing and bulk clearing all end in
' ResizeQuickExportItems, which restacks the items by their Top with 2-pixel gaps. A new export
' starts at once only while fewer than MaxQuickExports items are converting or exporting, and
' completion callbacks are posted back to the form's thread.
Option Explicit On

Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports GaldeLio.Common5
Imports GaldeLio.MLCore5
Imports DevComponents.WpfRibbon
Imports Prism.Mvvm

Partial Public Class frmMain
    Inherits Form

#Region "Member Variables"

#End Region

#Region "EPG Programme Controls"

    Private Sub lvwEPGEvents_ItemActivate(sender As Object, e As EventArgs) Handles lvwEPGEvents.ItemActivate
        ' Activating an EPG event enables both buttons that act on it.
        cmdAddEpgEventToCompilation.Enabled = True
        cmdGoToEpgEvent.Enabled = True
    End Sub

    Private Sub cmdGoToEpgProgramme_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGoToEpgProgramme.Click
        Me.Cursor = Cursors.WaitCursor
        ' The play state is read before Stop so that playback can resume afterwards, but only if
        ' it was playing when the button was clicked.
        Dim eCurrentPlayState As UIViewModel.PlayStateEnum = mView.PlayState
        With mView
            .Stop()

            Dim oEpgProgramme As EPGProgramme = TryCast(tvwEpgItems.SelectedNode.Tag, EPGProgramme)

            If Not oEpgProgramme Is Nothing Then
                ' Both the displayed day and the cursor are moved to the programme start,
                ' converted to local time, before the view is centred on the cursor.
                .CurrentDay = oEpgProgramme.StartTime.ToLocalTime
                .CursorPosition = oEpgProgramme.StartTime.ToLocalTime
                .CentreViewOnCursorCommand.Execute()

                If eCurrentPlayState = UIViewModel.PlayStateEnum.Playing Then .Play()

                ' The ribbon's own click handler is called with the toggle-EPG-panel event, so the
                ' panel changes state through the same path as the ribbon button.
                Call mRibbon_ButtonClicked(mRibbon, New WpfRibbon.WpfRibbonButtonClickEventArgs(WpfRibbon.RibbonEventEnum.ToggleEpgPanel))
            End If
        End With
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub tvwEpgItems_BeforeSelect(sender As Object, e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvwEpgItems.BeforeSelect
        If tvwEpgItems.SelectedNode IsNot Nothing Then
            ' Before the selection moves, the node that is losing it has its font set back to the
            ' normal EPG tree font.
            tvwEpgItems.SelectedNode.NodeFont = mEpgTreeFontNormal
        End If
    End Sub

    Private Sub lvwEvents_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lvwEvents.MouseUp
        ' Releasing the mouse over the events list clears the pending search drag flag.
        mbSearchStartDrag = False
    End Sub

    Private Sub dtEPGSearchStartDate_DropDown(sender As Object, e As System.EventArgs) Handles dtEPGSearchStartDate.DropDown
        ' Now is read each time the calendar opens, so the latest date that can be picked is the
        ' current moment rather than the time the form was loaded.
        dtEPGSearchStartDate.MaxDate = Now
    End Sub

    Private Sub ListEpgProgrammeNames(ByRef cbo As ComboBox)
    End Sub

    Private Sub cboSearchEpgProgramme_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles cboSearchEpgProgramme.KeyPress
    End Sub

    Private Sub cboSearchEpgProgramme_TextChanged(sender As Object, e As System.EventArgs) Handles cboSearchEpgProgramme.TextChanged
    End Sub

    Private Sub cboSearchEpgProgramme_DropDown(sender As Object, e As System.EventArgs) Handles cboSearchEpgProgramme.DropDown
        ' The list is rebuilt from the view each time it drops down, but only while a log is open;
        ' otherwise the previous items stay as they were.
        If mView IsNot Nothing AndAlso mView.IsLogOpen Then

            Dim oEpgProgrammes As List(Of String) = mView.GetEpgProgrammeNames

            Me.cboSearchEpgProgramme.Items.Clear()
            Me.cboSearchEpgProgramme.Items.AddRange(oEpgProgrammes.ToArray)
        End If
    End Sub

#End Region

#Region "Search Event For Programme Controls"

    Private Sub txtEventSearch_Move(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtEventSearch.Move
        If txtEventSearch.ContainsFocus Then
            ' While the search box has focus, the active indicator panel follows it and sits 2
            ' pixels above its top edge.
            pnlSearchControlActive.Top = txtEventSearch.Top - 2
        End If
    End Sub

    Private Sub lvwEPGEvents_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
        Handles lvwEPGEvents.MouseDoubleClick

        ' A double-click is ignored silently when it is not a left click, when it lands on no row,
        ' or when the row's tag is not a PlaybackEvent.
        If Not e.Button = Windows.Forms.MouseButtons.Left Then Exit Sub

        'Use the mouse location to determine what row has been selected.
        Dim oHit As ListViewHitTestInfo = lvwEPGEvents.HitTest(e.Location)
        If oHit.Item Is Nothing Then Exit Sub

        'Get the event reference from the item's tag.
        Dim oEvent As PlaybackEvent = TryCast(oHit.Item.Tag, PlaybackEvent)
        If oEvent Is Nothing Then Exit Sub

        Me.Cursor = Cursors.WaitCursor

        'Go to the selected event.
        Call mView.GotoEvent(oEvent)

        ' The view waits on the hour bar before centring on the cursor and starting playback.
        ctlHourBar.WaitForBitmapCreation()
        mView.CentreViewOnCursorPosition()
        mView.Play()

        'Close the EPG pane.
        mbEPGPaneVisible = False
        ' The flag and the panel's visibility are changed together, so the pane's state and the
        ' flag that mirrors it stay in step.
        Me.pnlEpgOuter.Visible = Me.mbEPGPaneVisible
        Me.ctlTimeView.Focus()
        Me.Refresh()
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub tabCompilation_DragOver(sender As Object, e As DragEventArgs) Handles tabCompilation.DragOver
        'Find the target tab and select it.
        For i As Integer = 0 To tabCompilation.TabPages.Count - 1
            ' DragEventArgs gives X and Y in screen coordinates, so each tab header rectangle is
            ' converted to screen space before the hit test.
            If tabCompilation.RectangleToScreen(tabCompilation.GetTabRect(i)).Contains(e.X, e.Y) Then
                e.Effect = DragDropEffects.Copy
                ' Hovering a drag over a tab header switches to that tab, so the drop lands on the
                ' page under the pointer.
                tabCompilation.SelectedTab = tabCompilation.TabPages(i)
                Exit For
            End If
        Next
    End Sub

    Private Sub tabCompilation_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles tabCompilation.DragEnter
        'Find the target tab.
        For i As Integer = 0 To tabCompilation.TabPages.Count - 1
            If tabCompilation.RectangleToScreen(tabCompilation.GetTabRect(i)).Contains(e.X, e.Y) Then
                ' Only a pointer over a tab header gets the Copy effect; the selected tab is left
                ' unchanged until the drag moves over a header.
                e.Effect = DragDropEffects.Copy
                Exit For
            End If
        Next
    End Sub

#End Region

#Region "Quick Export Controls"

    Private Sub pnlQuickExport_DragEnter(sender As Object, e As DragEventArgs) Handles pnlQuickExport.DragEnter
        ' Five payload formats are accepted for copying, and any other payload gets no drop
        ' effect.
        If e.Data.GetDataPresent(DataFormats.Text) Then
            e.Effect = DragDropEffects.Copy
        ElseIf e.Data.GetDataPresent(GetType(List(Of DataRow))) Then
            e.Effect = DragDropEffects.Copy
        ElseIf e.Data.GetDataPresent(GetType(CompilationTimeRange)) Then
            e.Effect = DragDropEffects.Copy
        ElseIf e.Data.GetDataPresent(GetType(PlaybackEvent)) Then
            e.Effect = DragDropEffects.Copy
        ElseIf e.Data.GetDataPresent(GetType(List(Of PlaybackEvent))) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Private Sub pnlQuickExport_DragDrop(sender As Object, e As DragEventArgs) Handles pnlQuickExport.DragDrop
        'Determine the Event format dragged and convert it appropriately.
        If e.Data.GetDataPresent(GetType(List(Of DataRow))) Then

            'Dragged event is a DataRow from an Event Search query.
            Try
                ' An exception on any row ends the loop and is reported. Rows handled before it stay
                ' queued.
                Dim oEventRows As List(Of DataRow) = CType(e.Data.GetData(GetType(List(Of DataRow))), List(Of DataRow))
                ' A row must have StartTime, Description, Type and SubType columns, and EndTime
                ' may be DBNull.
                For Each oEventRow In oEventRows
                    'Convert the event into a playback event and convert its time to Local time.
                    Dim dStartTime As Date = CDate(oEventRow.Item("StartTime")).ToLocalTime
                    Dim dEndTime As Date
                    If Not IsDBNull(oEventRow.Item("EndTime")) Then
                        dEndTime = CDate(oEventRow.Item("EndTime")).ToLocalTime
                    Else
                        ' A search row without an end time is treated as still running and is
                        ' clipped at the moment of the drop.
                        dEndTime = Now()
                    End If
                    Dim oEvent As New CompilationTimeRange(mView.CurrentLog, dStartTime, dEndTime, oEventRow.Item("Description"))
                    ' The roll time is chosen from the row's Type and SubType, and
                    ' AddQuickExportItem later subtracts it from the start and adds it to the end.
                    Dim tPrePostRoll As TimeSpan = GetPrePostRollTime(CInt(oEventRow.Item("Type")), CInt(oEventRow.Item("SubType")))
                    AddQuickExportItem(oEvent, tPrePostRoll)
                Next
            Catch ex As Exception
                ReportError("adding the dropped search events to the Quick Export list", ex, False)
            End Try

        ElseIf e.Data.GetDataPresent(GetType(CompilationTimeRange)) Then

            'Dragged event is a Compilation time range.
            Dim oSourceEvent As CompilationTimeRange = TryCast(e.Data.GetData(GetType(CompilationTimeRange)), CompilationTimeRange)
            With oSourceEvent
                'Convert and set the times to Local time.
                .StartTime = New Date(.StartTime.Ticks, DateTimeKind.Local)
                .EndTime = New Date(.EndTime.Ticks, DateTimeKind.Local)
            End With
            If oSourceEvent IsNot Nothing Then
                Dim oEvent As New CompilationTimeRange(mView.CurrentLog, oSourceEvent.StartTime.ToLocalTime,
                                                       oSourceEvent.EndTime.ToLocalTime, oSourceEvent.Source)
                ' A dragged compilation range is exported exactly as it is, with no pre- or
                ' post-roll.
                AddQuickExportItem(oEvent, TimeSpan.Zero)
            End If

        ElseIf e.Data.GetDataPresent(GetType(PlaybackEvent)) Then

            'Dragged event is a playback event.
            Dim oEvent As PlaybackEvent = TryCast(e.Data.GetData(GetType(PlaybackEvent)), PlaybackEvent)
            If oEvent IsNot Nothing Then
                If Not oEvent.EndTime.HasValue Then
                    MsgBox("You cannot add this event to the Compilation as it does not have an end time.", MsgBoxStyle.Exclamation)
                    ' This early exit skips the call at the end of the method, so the time view's
                    ' drag selection is ended here as well.
                    ctlTimeView.EndSelectionDragDrop()
                    Exit Sub
                End If
                Dim tPrePostRoll As TimeSpan = GetPrePostRollTime(CInt(oEvent.Type), CInt(oEvent.SubType))

                AddQuickExportItem(New CompilationTimeRange(mView.CurrentLog, oEvent.StartTime.ToLocalTime, oEvent.EndTime.Value.ToLocalTime, oEvent.DisplayText),
                                   tPrePostRoll)
            End If

        ElseIf e.Data.GetDataPresent(GetType(List(Of PlaybackEvent))) Then
            'Dragged events are playback events.
            Dim oDragItems As List(Of PlaybackEvent) = CType(e.Data.GetData(GetType(List(Of PlaybackEvent))), List(Of PlaybackEvent))
            ' Events without an end time are collected rather than stopping the drop, so every
            ' valid event in the list is still added.
            Dim oErrors As New List(Of String)
            For Each oEvent In oDragItems
                If oEvent IsNot Nothing Then
                    If Not oEvent.EndTime.HasValue Then
                        oErrors.Add(String.Format("'{0}' does not have an end time.", oEvent.DisplayText))
                        Continue For
                    End If
                    Dim tPrePostRoll As TimeSpan = GetPrePostRollTime(CInt(oEvent.Type), CInt(oEvent.SubType))

                    AddQuickExportItem(New CompilationTimeRange(mView.CurrentLog, oEvent.StartTime.ToLocalTime, oEvent.EndTime.Value.ToLocalTime, oEvent.DisplayText),
                                       tPrePostRoll)
                End If
            Next
            If oErrors.Count <> 0 Then
                ' Up to five failures are listed by name. With seven failures, for example, only
                ' the message "7 of the dropped items could not be added to the Compilation." is
                ' shown.
                If oErrors.Count <= 5 Then
                    MsgBox(String.Format("Some of the dropped items could not be added to the Compilation:{0}{1}{2}", Environment.NewLine, Environment.NewLine, Join(oErrors.ToArray, Environment.NewLine & Environment.NewLine)),
                           MsgBoxStyle.Exclamation)
                Else
                    MsgBox(String.Format("{0} of the dropped items could not be added to the Compilation.", oErrors.Count),
                           MsgBoxStyle.Exclamation)
                End If
            End If
        ElseIf e.Data.GetDataPresent(DataFormats.Text) Then
        End If

        'Reset the EPG pane selection.
        ctlTimeView.EndSelectionDragDrop()

    End Sub

    Private Sub AddQuickExportItem(item As CompilationTimeRange, preRoll As TimeSpan)

        ' Directory.Exists returns False for an empty setting too, so the inner test tells an
        ' unset directory apart from one that no longer exists. In both cases nothing is created,
        ' and each item in a multi-item drop repeats the check and the message.
        If Not Directory.Exists(My.Settings.DefaultExportDirectory) Then
            If String.IsNullOrWhiteSpace(My.Settings.DefaultExportDirectory) Then
                MsgBox("You must set a Default Export directory in the application settings.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
            Else
                MsgBox(String.Format("The Default Export directory '{0}' was not found.  You must set a Default Export directory in the application settings.", My.Settings.DefaultExportDirectory),
                       MsgBoxStyle.Exclamation, My.Application.Info.Title)
            End If
            Exit Sub
        End If

        Dim oNewExport As New QuickExportItem
        ' Items are stacked below the lowest existing Top. For example, with items at Top 2 and 52
        ' and a height of 48, the new item goes to 52 + 48 + 2 = 102; an empty panel starts it at
        ' 2.
        Dim nextTop As Long = 2
        Dim oQuickExportItems As IEnumerable(Of QuickExportItem) = Me.pnlQuickExport.Controls.OfType(Of QuickExportItem)()
        If Not oQuickExportItems Is Nothing AndAlso oQuickExportItems.Count <> 0 Then
            nextTop = oQuickExportItems.Max(Function(c As QuickExportItem) c.Top)
            nextTop = nextTop + (oNewExport.Height + 2)
        End If
        oNewExport.Top = CInt(nextTop)
        oNewExport.Left = 2
        ' The width is worked out the same way as in ResizeQuickExportItems. For a 300-pixel panel
        ' it is 300 - 21 - 2 - 2 = 275.
        oNewExport.Width = pnlQuickExport.Width - 21 - oNewExport.Left - 2
        oNewExport.DestinationDirectory = My.Settings.DefaultExportDirectory
        oNewExport.DestinationFormat = LoggingAudioFormat.FromString(My.Settings.DefaultCompilationFormat)
        ' When the saved compilation format string gives no format, the library's default format
        ' is used.
        If oNewExport.DestinationFormat Is Nothing Then
            oNewExport.DestinationFormat = LoggingAudioFormat.Default
        End If
        ' The synchronisation context is captured here, on the form's thread, before the item can
        ' run its export.
        oNewExport.SynchronisationContext = WindowsFormsSynchronizationContext.Current
        oNewExport.Log = mView.CurrentLog
        ' Both handlers are attached before the control joins the panel and before any export can
        ' start, so an early completion or removal request is not missed.
        AddHandler oNewExport.Completed, AddressOf QuickExportCompleted
        AddHandler oNewExport.RemoveFromList, AddressOf QuickExportRemoveFromList

        Me.pnlQuickExport.Controls.Add(oNewExport)

        With item
            ' The passed range itself is changed. For example, 10:00:00 to 10:05:00 with a
            ' 30-second roll becomes 09:59:30 to 10:05:30.
            .StartTime -= preRoll
            .EndTime += preRoll
        End With

        oNewExport.AddItem(item)

        'Count the exports currently running.
        Dim oInactiveExports As IEnumerable(Of QuickExportItem) = Me.pnlQuickExport.Controls.OfType(Of QuickExportItem)().Where(Function(q As QuickExportItem) (q.Status = QuickExportItem.StatusEnum.Converting) Or
                                                                                                                                                                (q.Status = QuickExportItem.StatusEnum.Exporting))
        ' The count covers items that are converting or exporting. If MaxQuickExports is 2 and two
        ' are running, the new item is added to the panel but not started here.
        If oInactiveExports.Count < My.Settings.MaxQuickExports Then
            'Start the export.
            oNewExport.RunQuickExport()
        End If

    End Sub

    Private Sub QuickExportRemoveFromList(ByVal sender As Object, ByVal e As EventArgs)
        ' The sender must be a QuickExportItem, because CType throws for any other sender.
        Dim oQuickExportItem As QuickExportItem = CType(sender, QuickExportItem)
        Dim nextTop As Integer = CInt(oQuickExportItem.Top + oQuickExportItem.Height)
        Me.pnlQuickExport.Controls.Remove(oQuickExportItem)
        ' The filename entry is removed using only the lower-cased file name, without its
        ' directory, before the control is disposed.
        QuickExportManager.Filenames.Remove(New FileInfo(oQuickExportItem.OutputFilename).Name.ToLower)
        oQuickExportItem.Dispose()
        ' After a removal, the remaining items are restacked to close the gap.
        ResizeQuickExportItems()
    End Sub

    Private Sub QuickExportCompleted(sender As Object, e As QuickExportItem.CompletionEventArgs)
        ' BeginInvoke queues the handler on the form's thread and returns without waiting,
        ' whichever thread raised Completed.
        Me.BeginInvoke(Sub()
                           HandleQuickExportCompleted(sender)
                       End Sub)

    End Sub

    Private Sub pnlQuickExport_SizeChanged(sender As Object, e As EventArgs) Handles pnlQuickExport.SizeChanged
        'Resize the items so they are now the correct width.
        ResizeQuickExportItems()
    End Sub

    Private Sub ResizeQuickExportItems()
        Dim nextTop As Integer = 2
        Dim nScrollY As Integer = pnlQuickExport.AutoScrollPosition.Y
        ' Scrolling to the origin first means that the Top values assigned below are measured from
        ' the top of the panel's content and not from the scrolled view.
        pnlQuickExport.AutoScrollPosition = New Point(0, 0)
        ' Ordering by the current Top keeps the items in their on-screen order while they are
        ' packed from Top 2 with 2-pixel gaps.
        Dim Controls As IEnumerable(Of QuickExportItem) = Me.pnlQuickExport.Controls.OfType(Of QuickExportItem).OrderBy(Function(q As QuickExportItem) q.Top)
        For Each oThisControl In Controls
            'Resize the controls.
            oThisControl.Top = nextTop
            oThisControl.Width = pnlQuickExport.Width - 21 - oThisControl.Left - 2
            'Set the top of the next control.
            Dim newNextTop As Integer = CInt(nextTop + (oThisControl.Height + 2))
            nextTop = newNextTop
        Next
        pnlQuickExport.AutoScrollPosition = New Point(0, nScrollY)
    End Sub

    Private Sub cmdOpenExportDirectory_Click(sender As Object, e As EventArgs) Handles cmdOpenExportDirectory.Click
        ' The directory is checked before Explorer is launched, so a missing folder gets a message
        ' and no process is started.
        If Not My.Computer.FileSystem.DirectoryExists(My.Settings.DefaultExportDirectory) Then
            MsgBox(String.Format("The Default Export directory '{0}' was not found.", My.Settings.DefaultExportDirectory),
                   MsgBoxStyle.Exclamation, My.Application.Info.Title)
            Exit Sub
        End If
        Try
            Cursor = Cursors.WaitCursor

            Using p As New Process()
                p.StartInfo.FileName = "explorer.exe"
                ' The path is quoted so that a directory with spaces reaches Explorer as a single
                ' argument, and /root opens Explorer on that folder.
                p.StartInfo.Arguments = String.Format("/e, /root, ""{0}""", My.Settings.DefaultExportDirectory)
                p.StartInfo.UseShellExecute = False
                ' Disposing the Process object at the end of the Using block releases only this
                ' handle, and the Explorer window stays open.
                p.Start()
            End Using

            Cursor = Cursors.Default
        Catch ex As Exception
            ReportError("opening the Default Export directory", ex, False)
        End Try
    End Sub

    Private Sub cmdCancelAllQuickExports_Click(sender As Object, e As EventArgs) Handles cmdCancelAllQuickExports.Click
        'Cancel all queued and exporting Quick Exports.
        Dim oInactiveExports As IEnumerable(Of QuickExportItem) = Me.pnlQuickExport.Controls.OfType(Of QuickExportItem)()
        For Each oInactiveExport In oInactiveExports
            ' Only queued and exporting items are cancelled; items in any other state are left as
            ' they are.
            Select Case oInactiveExport.Status
                Case QuickExportItem.StatusEnum.Queued
                    oInactiveExport.Cancel()
                Case QuickExportItem.StatusEnum.Exporting
                    oInactiveExport.Cancel()
                Case QuickExportItem.StatusEnum.Converting
                    'Nothing can be done, so just leave it.
                Case QuickExportItem.StatusEnum.Completed
                    'Nothing can be done, so just leave it.
                Case QuickExportItem.StatusEnum.Cancelled
                    'Nothing can be done, so just leave it.
                Case QuickExportItem.StatusEnum.Failed
                    'Nothing can be done, so just leave it.
            End Select
        Next
    End Sub

    Private Sub cmdRemoveAllCompletedQuickExports_Click(sender As Object, e As EventArgs) Handles cmdRemoveAllCompletedQuickExports.Click
        'Remove all completed Quick Exports.
        Dim Controls As IEnumerable(Of QuickExportItem)
        Do
            ' The query is lazy, so each use of Controls below reads the panel again and sees the
            ' removals made so far.
            Controls = Me.pnlQuickExport.Controls _
                .OfType(Of QuickExportItem)() _
                .Where(Function(q As QuickExportItem) (q.Status <> QuickExportItem.StatusEnum.Exporting) _
                           AndAlso Not (q.Status = QuickExportItem.StatusEnum.Converting) _
                           AndAlso (q.Status <> 0))
            ' The index runs downward because every removal shortens the re-read sequence;
            ' ElementAtOrDefault re-evaluates the filter for each index.
            For i As Integer = Controls.Count - 1 To 0 Step -1
                Try
                    Dim oQuickExportItem As QuickExportItem = Controls.ElementAtOrDefault(i)
                    Me.pnlQuickExport.Controls.Remove(oQuickExportItem)
                    QuickExportManager.Filenames.Remove(New FileInfo(oQuickExportItem.OutputFilename).Name.ToLower)
                    oQuickExportItem?.Dispose()
                Catch ex As Exception

                End Try
            Next
        Loop Until Controls.Count <= 0
        ' The surviving items are restacked once, after all removals are done.
        ResizeQuickExportItems()
    End Sub

#End Region

    Private Sub lvwEvents_Resize(sender As Object, e As EventArgs) Handles lvwEvents.Resize

        'Resizes the sixth column (index 5) to fit the available width.
        Dim oColumns As ListView.ColumnHeaderCollection = lvwEvents.Columns

        ' The width is set only when there are at least six columns. For example, with columns of
        ' 100, 80, 80, 60 and 120 and a 600-pixel client area, the sixth column gets 600 - 440 -
        ' 16 = 144.
        If oColumns.Count >= 6 Then
            Dim listWidth As Integer = oColumns(0).Width
            listWidth += oColumns(1).Width
            listWidth += oColumns(2).Width
            listWidth += oColumns(3).Width
            listWidth += oColumns(4).Width
            oColumns(5).Width = lvwEvents.ClientRectangle.Width - listWidth - 16
        End If

    End Sub

    Private Sub ShowLoadingLogs()
        Me.Cursor = Cursors.WaitCursor
        ' CInt rounds halves to the nearest even number, so for an 801-pixel client and a
        ' 200-pixel panel the left edge is CInt(300.5) = 300.
        pnlLoadingLogs.Left = CInt((ClientSize.Width - pnlLoadingLogs.Width) / 2)
        pnlLoadingLogs.Top = CInt((ClientSize.Height - pnlLoadingLogs.Height) / 2)
        ' The panel is brought to the front before it is shown, so it appears above the other
        ' controls.
        pnlLoadingLogs.BringToFront()
        pnlLoadingLogs.Visible = True
    End Sub

    Private Sub HideLoadingLogs()
        pnlLoadingLogs.Visible = False
        ' Only the cursor is reset here; the wait cursor set by ShowLoadingLogs stays until this
        ' is called.
        Me.Cursor = Cursors.Default
    End Sub

End Class
