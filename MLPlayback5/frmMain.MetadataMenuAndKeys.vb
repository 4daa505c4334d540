Imports System.Text
Imports GaldeLio.Common5
Imports GaldeLio.MLCore5

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements System.Windows.Forms.IMessageFilter

#Region " Properties "

#End Region

#Region " Metadata Stuff "
    Private Sub lvwMetadata_SelectedIndexChanged(sender As Object, e As EventArgs) _
        Handles lvwMetadataViewport.SelectedIndexChanged

        ' This also fires when the selection is cleared, so an empty selection is expected here.
        If lvwMetadataViewport.SelectedItems Is Nothing OrElse lvwMetadataViewport.SelectedItems.Count = 0 Then Exit Sub

        ' get the row from the currently selected PlayoutEvent
        Dim dr As DataRow = TryCast(lvwMetadataViewport.SelectedItems(0).Tag, DataRow)
        If dr Is Nothing Then Exit Sub

        Dim t As Date
        ' An unparsable start time leaves the cursor where it is. ToLocalTime treats a time of
        ' unspecified kind as UTC.
        If Date.TryParse(CStr(dr.Item("StartTime")), t) Then
            If mView Is Nothing Then Exit Sub
            If mView.PlayState = UIViewModel.PlayStateEnum.Playing Then Exit Sub

            ' this event occurs when we ourselves scroll the metadata window (while playing) because as
            ' the record that was set selected by SetCursorPositionFromAudio(), scrolls out of view,
            ' another record is selected automatically
            mView.CursorPosition = t.ToLocalTime
        End If
    End Sub

#Region " Context Menu Stuff "
    Private Sub mnuMetadataOpenLink_Click(sender As Object, e As EventArgs) Handles mnuMetadataOpenLink.Click

    End Sub

    Private Sub mnuMetadataCopyDescription_Click(sender As Object, e As EventArgs) _
        Handles mnuMetadataCopyDescription.Click

        ' The menu's Tag identifies which of the three lists it was opened from. Any other value
        ' leaves only the log-name header to copy.
        Dim lvw As ListView = TryCast(cmsMetadataItem.Tag, ListView)
        If lvw Is Nothing OrElse lvw.SelectedItems Is Nothing OrElse lvw.SelectedItems.Count = 0 Then Exit Sub

        ' The wait cursor is reset once the clipboard step has finished.
        Cursor = Cursors.WaitCursor

        Dim ranges As New List(Of CompilationTimeRange)
        Dim titles As New List(Of String)

        Dim pe As PlaybackEvent = Nothing
        Dim dr As DataRow
        Dim theEvents As New List(Of PlaybackEvent)
        ' A failure part-way through keeps the events gathered so far, and the copy goes ahead
        ' with them.
        Try
            If lvw Is lvwMetadataViewport Then
                ' collect the data rows from the selected items ...
                For Each item As ListViewItem In lvw.SelectedItems
                    dr = TryCast(item.Tag, DataRow)
                    pe = New PlaybackEvent
                    pe.Description = CStr(dr.Item("Description"))
                    pe.Title = CStr(dr.Item("Title"))
                    pe.Artist = CStr(dr.Item("Artist"))
                    pe.StartTime = CDate(dr.Item("StartTime"))
                    pe.EndTime = dr.Item("EndTime")
                    pe.Type = dr.Item("Type")
                    pe.SubType = dr.Item("SubType")
                    theEvents.Add(pe)
                Next
            ElseIf lvw Is lvwMetadata2Days Then
                For Each item As ListViewItem In lvw.SelectedItems
                    dr = TryCast(item.Tag, DataRow)
                    pe = New PlaybackEvent
                    pe.Description = CStr(dr.Item("Description"))
                    pe.Title = CStr(dr.Item("Title"))
                    pe.Artist = CStr(dr.Item("Artist"))
                    pe.StartTime = CDate(dr.Item("StartTime"))
                    pe.EndTime = dr.Item("EndTime")
                    pe.Type = dr.Item("Type")
                    pe.SubType = dr.Item("SubType")
                    theEvents.Add(pe)
                Next
            ElseIf lvw Is lvwEvents Then
                For Each item As ListViewItem In lvw.SelectedItems
                    ' This list already holds PlaybackEvent objects, so no DataRow conversion is
                    ' needed.
                    pe = TryCast(item.Tag, PlaybackEvent)
                    theEvents.Add(pe)
                Next
            End If
        Catch ex As Exception

        End Try

        ' One header line with the log name, then one line per event: "Type[ SubType] : localStart
        ' localEnd DisplayText". SubType is omitted when it is 0 or less, and the end is blank
        ' when there is none.
        Dim s As New StringBuilder(mView.CurrentLog.LogName & ":" & Environment.NewLine)
        For Each ev As PlaybackEvent In theEvents
            s.AppendLine(String.Format("{0}{1} : {2} {3} {4}",
                                       ev.Type.ToString,
                                       If(CInt(ev.SubType) > 0, " " & ev.SubType.ToString, ""),
                                       ev.StartTime.ToLocalTime,
                                       If(ev.EndTime.HasValue, CObj(ev.EndTime.Value.ToLocalTime()), ""),
                                       ev.DisplayText))
        Next

        ' put everything in context onto the Clipboard
        Try
            ' False means the text is not kept on the clipboard after the application exits.
            Clipboard.SetDataObject(s.ToString, False)
        Catch ex As Exception
            ' The clipboard can be held by another process. The error is reported instead of
            ' thrown, so the cursor below is still restored.
            ___BRDebug.ReportError("copying the Description to the Clipboard", ex, False)
        End Try

        Cursor = Cursors.Default

    End Sub

    Private Sub chkBetween_CheckStateChanged(sender As Object, e As EventArgs) _
        Handles chkBetween.CheckStateChanged

        ' The start picker is usable only while its check box is both checked and enabled.
        dtEventStartTime.Enabled = chkBetween.Checked AndAlso chkBetween.Enabled
    End Sub

    Private Sub chkAnd_CheckStateChanged(sender As Object, e As EventArgs) _
        Handles chkAnd.CheckStateChanged
        ' The end picker follows its check box in the same way.
        dtEventEndTime.Enabled = chkAnd.Checked AndAlso chkAnd.Enabled
    End Sub

#End Region

    Private Sub cmdMetadataFind_Click(sender As Object, e As EventArgs) Handles cmdMetadataFind.Click
        Me.MetadataFind(lvwMetadataViewport, txtMetadataFind.Text, lblMetadataNotFound)
    End Sub

    ''' <summary>
    ''' Searches the fourth column (SubItems(3)) case-insensitively, starting just after the first
    ''' selected item and wrapping to the top once. With 10 rows and row 7 selected it scans rows 8
    ''' to 9, then 0 to 9. With no selection it scans 0 to 9 once and shows the not-found label.
    ''' Every row must have at least four sub-items.
    ''' </summary>
    Private Sub MetadataFind(ByRef lvw As ListView, ByRef str As String, ByRef NotFoundLabel As Label)

        ___BRDebug.EnterMethod2(DebugMode.Normal, "", "MetadataFind")

        Dim i As Integer
        Dim found As Boolean

        If lvw.SelectedItems Is Nothing OrElse lvw.SelectedItems.Count = 0 Then
            i = 0
        Else
            i = lvw.SelectedItems(0).Index + 1
        End If
        ' Clearing the selection first means a failed search leaves no row selected.
        If lvw.SelectedItems IsNot Nothing Then
            For Each item As ListViewItem In lvw.SelectedItems
                item.Selected = False
            Next
        End If

        Do
            For j As Integer = i To lvw.Items.Count - 1
                If InStr(lvw.Items(j).SubItems(3).Text, str, CompareMethod.Text) > 0 Then
                    If lvw.SelectedItems IsNot Nothing Then
                        For Each item As ListViewItem In lvw.SelectedItems
                            item.Selected = False
                        Next
                    End If
                    lvw.Items(j).Selected = True
                    lvw.Items(j).EnsureVisible()
                    lvw.Focus()
                    found = True
                    Exit For
                End If
            Next
            If found Then
                NotFoundLabel.Visible = False
                Exit Do
            Else
                If i = 0 Then
                    NotFoundLabel.Visible = True
                    Exit Do
                Else
                    ' On the wrapped pass the original row is scanned again, so a single match is
                    ' found again rather than reported missing.
                    i = 0
                End If
            End If
        Loop
        ' Focus goes back to the find box of the current tab, so pressing Find again continues
        ' from the new match.
        If Me.tabMetadata.SelectedIndex = 1 Then
            Me.txtMetadataFind.Focus()
        ElseIf Me.tabMetadata.SelectedIndex = 2 Then
            Me.txtMetadataFind2Days.Focus()
        End If

        ___BRDebug.ExitMethod2(DebugMode.Normal, "", "MetadataFind")
    End Sub

    Private Sub txtMetadataFind_GotFocus(sender As Object, e As EventArgs) Handles txtMetadataFind.GotFocus
        ' Deferred so it runs after focus handling finishes. A mouse click that gives focus would
        ' otherwise place the caret and drop the selection.
        BeginInvoke(New Action(Sub() txtMetadataFind.SelectAll()))
    End Sub

    Private Sub txtMetadataFind_TextChanged(sender As Object, e As EventArgs) Handles txtMetadataFind.TextChanged
        ' Find is enabled only with rows and non-empty text. An empty string would match the first
        ' row at once.
        cmdMetadataFind.Enabled = (lvwMetadataViewport.Items.Count <> 0 AndAlso txtMetadataFind.Text.Length <> 0)
        lblMetadataNotFound.Visible = False
    End Sub

    ''' <summary>
    ''' Selects the first selected event's span widened by the pre/post roll at both ends. For
    ''' example, take a stored start of 10:00:00 UTC, an end of 10:03:30 UTC, a 5 s roll and local
    ''' time UTC+1. The selection becomes 10:59:55 to 11:03:35, stored as spans from CurrentDay.
    ''' </summary>
    Private Sub mnuMetadataSelect_Click(sender As Object, e As EventArgs) Handles mnuMetadataSelect.Click
        If mView Is Nothing Then Exit Sub

        ' recover the UTC times of the selected event itself
        Dim dr As DataRow

        If Not mView.IsLogOpen Then Exit Sub

        Dim lvw As ListView = TryCast(cmsMetadataItem.Tag, ListView)

        Dim pe As PlaybackEvent = Nothing

        Try
            If lvw Is lvwMetadataViewport Then
                dr = TryCast(lvwMetadataViewport.SelectedItems(0).Tag, DataRow)
                pe = New PlaybackEvent
                pe.Description = dr.Item("Description") & ""
                pe.Title = dr.Item("Title") & ""
                pe.Artist = dr.Item("Artist") & ""
                pe.StartTime = CDate(dr.Item("StartTime"))
                pe.EndTime = If(IsDBNull(dr.Item("EndTime")), Nothing, CType(dr.Item("EndTime"), Date?))
                pe.Type = dr.Item("Type")
                pe.SubType = dr.Item("SubType")
            ElseIf lvw Is lvwMetadata2Days Then
                dr = TryCast(lvwMetadata2Days.SelectedItems(0).Tag, DataRow)
                pe = New PlaybackEvent
                pe.Description = dr.Item("Description") & ""
                pe.Title = dr.Item("Title") & ""
                pe.Artist = dr.Item("Artist") & ""
                pe.StartTime = CDate(dr.Item("StartTime"))
                pe.EndTime = If(IsDBNull(dr.Item("EndTime")), Nothing, CType(dr.Item("EndTime"), Date?))
                pe.Type = dr.Item("Type")
                pe.SubType = dr.Item("SubType")
            ElseIf lvw Is lvwEvents Then
                pe = TryCast(lvwEvents.SelectedItems(0).Tag, PlaybackEvent)
            End If
        Catch ex As Exception
            ___BRDebug.ReportError("reading the selected metadata item", ex, False)
            pe = Nothing
        End Try

        If pe Is Nothing Then Exit Sub

        ' An event without an end time cannot define a span, so nothing is selected.
        If IsDBNull(pe.EndTime) OrElse Not pe.EndTime.HasValue Then
            MsgBox("You cannot select this item as it does not have an end time.",
                   MsgBoxStyle.Exclamation,
                   My.Application.Info.Title)
            Exit Sub
        End If

        Dim tsPrerollTime As TimeSpan = GetPrePostRollTime(pe.Type, pe.SubType)
        Dim startTime As Date
        Dim endTime As Date

        If Date.TryParse(CStr(pe.StartTime), startTime) Then
            If Date.TryParse(CStr(pe.EndTime.Value), endTime) Then
                ' stop raising the SelectionChanged event as the SelectionStartTimeSpan & the SelectionEndTimeSpan are being set in turn
                mView.Selection.EnableRaisingEvents = False
                ' Clearing with events off means only the start and end assignments below raise
                ' SelectionChanged. Start is set before end.
                mView.Selection.Clear()
                mView.Selection.EnableRaisingEvents = True

                ' Times are stored as UTC and converted before being made relative to CurrentDay.
                mView.Selection.StartTimeSpan = (startTime.ToLocalTime - tsPrerollTime).Subtract(mView.CurrentDay)
                mView.Selection.EndTimeSpan = (endTime.ToLocalTime + tsPrerollTime).Subtract(mView.CurrentDay)

            End If
        End If


    End Sub

#End Region

    ' deal with key strokes - on the Form, bypass otherwise inapropriate focused controls and just
    ' feed the keys into the application generally
#Region " Key Handling "

    ''' <summary>
    ''' Returning True consumes the message before the focused control sees it. Only keys that set
    ''' cancelMessage are swallowed.
    ''' </summary>
    Public Function PreFilterMessage(ByRef m As System.Windows.Forms.Message) As Boolean Implements System.Windows.Forms.IMessageFilter.PreFilterMessage
        Static frmLoad As Date = Now
        Dim cancelMessage As Boolean = False

        ' see: http://support.microsoft.com/kb/318804

        Select Case m.Msg
            Case 256 ' WM_KEYDOWN - this is enough to handle all keys (plus SHIFT, CTRL, etc) as keydown = keyrepeat
                ' Actions that must repeat while a key is held are handled on key-down, because
                ' auto-repeat sends further key-downs.
                If InterceptKey() Then
                    Select Case m.WParam
                        Case Keys.Left '37
                            ' The selection nudge does not consume the key, so the focused control
                            ' still receives it.
                            If My.Computer.Keyboard.CtrlKeyDown AndAlso My.Computer.Keyboard.ShiftKeyDown Then
                                ' move back the start or the end of the selection by a fixed amount,
                                ' shortening the selected period in the process, or increasing the
                                ' selection at the beginning
                                mView.NudgeLeft()
                            Else
                                ' move the cursor (play position)
                                If mView.PlayState = UIViewModel.PlayStateEnum.Playing Then
                                    ' While playing, the position goes through SetCursorPosition
                                    ' as an offset from CurrentDay. Ctrl is not honoured here, so
                                    ' the step is always TimelineJumpTime seconds, e.g. 5 s back
                                    ' when the setting is 5.
                                    mView.SetCursorPosition(mView.CursorPosition.Subtract(TimeSpan.FromSeconds(My.Settings.TimelineJumpTime)) _
                                                            .Subtract(mView.CurrentDay))
                                Else
                                    ' When not playing, Ctrl steps a whole minute instead of
                                    ' TimelineJumpTime.
                                    If My.Computer.Keyboard.CtrlKeyDown Then
                                        mView.CursorPosition = mView.CursorPosition.Subtract(TimeSpan.FromMinutes(1))
                                    Else
                                        mView.CursorPosition = mView.CursorPosition.Subtract(TimeSpan.FromSeconds(My.Settings.TimelineJumpTime))
                                    End If
                                End If
                                m.Result = CType(-1, IntPtr)
                                cancelMessage = True
                            End If

                        Case Keys.Right '39
                            ' move the cursor (play position)
                            If My.Computer.Keyboard.CtrlKeyDown AndAlso My.Computer.Keyboard.ShiftKeyDown Then
                                ' move forward the start or the end of the selection by a fixed amount,
                                ' shortening the selected period in the process, or increasing the
                                ' selection at the end
                                mView.NudgeRight()
                            Else
                                If mView.PlayState = UIViewModel.PlayStateEnum.Playing Then
                                    mView.SetCursorPosition(mView.CursorPosition.Add(TimeSpan.FromSeconds(My.Settings.TimelineJumpTime)) _
                                                            .Subtract(mView.CurrentDay))
                                Else
                                    If My.Computer.Keyboard.CtrlKeyDown Then
                                        mView.CursorPosition = mView.CursorPosition.Add(TimeSpan.FromMinutes(1))
                                    Else
                                        mView.CursorPosition = mView.CursorPosition.Add(TimeSpan.FromSeconds(My.Settings.TimelineJumpTime))
                                    End If
                                End If
                                m.Result = CType(-1, IntPtr)
                                cancelMessage = True
                            End If

                        Case Keys.Space '32
                            ' Space is consumed only with a log open. Otherwise it reaches the
                            ' focused control as usual.
                            If Me.mView.IsLogOpen Then
                                ' NOTE: the mouse button will bypass playing (and pausing) if a time range is selected
                                If mView.PlayState = UIViewModel.PlayStateEnum.Playing Then
                                    mView.Stop()
                                Else
                                    mView.Play()
                                End If
                                cancelMessage = True
                            End If
                        ' Not consumed. The key-up for Escape below also runs and restores the
                        ' cursor.
                        Case Keys.Escape '27
                            ' this doesn't bother the KeyPress event ...
                            mView.Selection.Clear()
                            ctlTimeView.mSelectionHandle = TimeView.SelectionHandleEnum.None
                            ctlTimeView.MouseAction = TimeView.MouseActionEnum.None
                            ctlTimeView.UpdateCursor()
                    End Select
                End If

            ' These act once per press on key-up, so holding the key does not repeat zooming or
            ' centring.
            Case 257 ' WM_KEYUP
                If InterceptKey() Then
                    Select Case m.WParam
                        Case Keys.F9 '120
                            ' F9 = scroll to time marker
                            If Me.mView.IsLogOpen Then
                                mView.CentreViewOnCursorPosition()
                            End If

                        Case Keys.PageUp '33          'Zoom in
                            mView.ZoomMaximum()

                        Case Keys.PageDown '34          'Zoom out
                            mView.ZoomMinimum()

                        Case Keys.Escape '27
                            ' A wait cursor shown by a running operation is left in place.
                            If Me.Cursor.Handle <> Cursors.WaitCursor.Handle Then
                                Me.Cursor = Cursors.Default
                            End If

                        Case Keys.OemMinus '189  on the UK keyboard
                            ' Ctrl+minus moves the selection start to the cursor, only when that
                            ' stays before the selection end.
                            If My.Computer.Keyboard.CtrlKeyDown AndAlso
                                        mView.CursorPosition < mView.Selection.EndDate Then _
                                            mView.Selection.StartTimeSpan =
                                            mView.CursorPosition.Subtract(mView.CurrentDay)
                        Case Keys.Oemplus '187  on the UK keyboard
                            ' Ctrl+plus moves the selection end to the cursor, only when that
                            ' stays after the selection start.
                            If My.Computer.Keyboard.CtrlKeyDown AndAlso
                                        mView.CursorPosition > mView.Selection.StartDate Then _
                                            mView.Selection.EndTimeSpan =
                                            mView.CursorPosition.Subtract(mView.CurrentDay)
                    End Select
                End If

        End Select

        Return cancelMessage

    End Function


    ''' <summary>
    ''' Test to see if a control other than appropriate forms currently has focus
    ''' </summary>
    ''' <remarks>
    ''' Added frmDescription along with a check for the loading time of frmMain.
    ''' When the frmDescription was initally loaded by pressing alt+enter on a metadata line, followed 
    ''' by Esc to leave the dialog, the Key event enabled by the Timeview.KeyPreview triggered the playing
    ''' of the audio, which is not intended - the dialogue does not block this. 
    ''' </remarks>
    Private Function InterceptKey() As Boolean

        For Each frm In My.Application.OpenForms
            If TypeOf frm Is frmAbout OrElse
                        TypeOf frm Is frmAddRecurrent OrElse
                        TypeOf frm Is frmAudioFormat OrElse
                        TypeOf frm Is frmCompilation OrElse
                        TypeOf frm Is frmDescription OrElse
                        TypeOf frm Is frmOptions OrElse
                        TypeOf frm Is frmServer Then
                Return False
            End If
            For Each ctrl In GetAllControls(Me)
                If ctrl.Focused Or ctrl.ContainsFocus Then
                    If TypeOf ctrl Is TextBox Then Return False
                    If TypeOf ctrl Is CheckBox Then Return False
                    If TypeOf ctrl Is DateTimePicker Then Return False
                    If TypeOf ctrl Is ComboBox Then Return False
                End If
            Next
        Next

        Return True

    End Function

    ''' <summary>
    ''' Returns all controls in any container down an entire, arbitrary nested tree
    ''' </summary>
    ''' <param name="control"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' The is not part of the MainForm but is here for convenience while debugging
    ''' </remarks>
    Public Function GetAllControls(ByVal control As Control) _
             As IEnumerable(Of Control)

        Dim controls = control.Controls.Cast(Of Control)()

        Return controls.SelectMany(Of Control)(Function(ctrl) GetAllControls(ctrl)).Concat(controls)

    End Function


#End Region

#Region " Search Events "
    ' this boolean is used to decide whether or not to display the find dialogue next time - you may have 
    ' decided to not continue with the search having found one result

    Private Sub cmdStopSearch_Click(sender As Object, e As EventArgs) Handles cmdStopSearch.Click
        mbSearchStopped = True
    End Sub

#End Region


    Private Sub dtSearchStart_GotFocus(sender As Object, e As EventArgs) Handles dtSearchStart.GotFocus

        Me.ShowSearchControlBorderPanel(CType(sender, Control))

    End Sub

    Private Sub dtSearchStart_LostFocus(sender As Object, e As EventArgs) Handles dtSearchStart.LostFocus

        Me.ShowSearchControlBorderPanel(CType(sender, Control))

    End Sub

    Private Sub dtSearchEnd_GotFocus(sender As Object, e As EventArgs) Handles dtSearchEnd.GotFocus

        Me.ShowSearchControlBorderPanel(CType(sender, Control))

    End Sub

    Private Sub dtSearchEnd_LostFocus(sender As Object, e As EventArgs) Handles dtSearchEnd.LostFocus

        Me.ShowSearchControlBorderPanel(CType(sender, Control))

    End Sub


    ''' <summary>
    ''' Changes the text of the ribbon's search pane command to alert the user as to whether the dock pane is visible or not
    ''' </summary>
    Private Sub pnlSearchEvents_VisibleChanged(sender As Object, e As EventArgs) _
        Handles pnlSearchEvents.VisibleChanged

        ' The ribbon may not exist yet when visibility first changes. The header is then left
        ' unchanged.
        If mRibbon Is Nothing Then Exit Sub
        ' Visible also turns False when a parent is hidden, so the header follows the panel's
        ' effective visibility.
        If pnlSearchEvents.Visible Then
            DirectCast(mRibbon.CmdShowSearchPane, System.Windows.Controls.HeaderedItemsControl).Header = "Hide Search"
            mRibbon.CmdShowSearchPane.IsChecked = True
        Else
            DirectCast(mRibbon.CmdShowSearchPane, System.Windows.Controls.HeaderedItemsControl).Header = "Show Search"
            mRibbon.CmdShowSearchPane.IsChecked = False
        End If

    End Sub

    ''' <summary>
    ''' Changes the text of the ribbon's EPG pane command to alert the user as to whether the dock pane is visible or not
    ''' </summary>
    Private Sub pnlEpgOuter_VisibleChanged(sender As Object, e As EventArgs) Handles pnlEpgOuter.VisibleChanged

        If mRibbon Is Nothing Then Exit Sub

        ' Keeps the EPG command's header and check state in step with the panel, as for the search
        ' pane.
        If pnlEpgOuter.Visible Then
            DirectCast(mRibbon.CmdShowEPGPane, System.Windows.Controls.HeaderedItemsControl).Header = "Hide EPG"
            mRibbon.CmdShowEPGPane.IsChecked = True
        Else
            DirectCast(mRibbon.CmdShowEPGPane, System.Windows.Controls.HeaderedItemsControl).Header = "Show EPG"
            mRibbon.CmdShowEPGPane.IsChecked = False
        End If

    End Sub
End Class
