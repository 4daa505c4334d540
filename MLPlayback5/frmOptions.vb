' Shows and saves the playback options. On load it fills the controls from My.Settings, lists the
' active audio output devices, and reads event types and subtypes from the database given by
' ConnectionString. It then matches the stored XML list of pre- and post-roll times to those rows.
' The user edits the roll times in the list through the time picker and the set button. OK checks
' that a device is selected, turns the list back into XML, saves the settings and sends a metrics
' event. rollTimesLoaded links load and OK: the stored roll times are overwritten only after the
' database rows have loaded.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml.Serialization
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Common
Imports GaldeLio.Common5.Extensions
Imports GaldeLio.MLCore5

Public Class frmOptions
    Public ConnectionString As String
    Public ViewModel As UIViewModel
    ''' <summary>
    ''' Set only after the event type rows have been added to the list; cmdOK_Click writes
    ''' PrePostRollTimes only when this is True.
    ''' </summary>
    Private rollTimesLoaded As Boolean

    Private Sub frmOptions_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        ' Setting DialogResult on a modal form closes it, the same result as the cancel button.
        If e.KeyCode = Keys.Escape Then
            Me.DialogResult = DialogResult.Cancel
        End If
    End Sub

    ''' <summary>
    ''' Initialiser.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub frmOptions_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Const methodName As String = NameOf(frmOptions_Load)

        DebugMode.Normal.EnterMethod(methodName)

        'Populate controls with values
        ListDevices()
        ListItemTypes()
        'populate the playback device
        cboDevice.SelectedValue = My.Settings.PlaybackDeviceId
        'the play selection end offset
        txtPlaySelectionEnd.Text = My.Settings.PlaySelectionEndOffset
        txtTimelineJumpTime.Text = ToRange(My.Settings.TimelineJumpTime, 1, 99)
        txtDefExportDirectory.Text = My.Settings.DefaultExportDirectory
        ' The bounds come from the control itself, because setting a NumericUpDown Value outside
        ' Minimum..Maximum throws.
        updMaxQuickExports.Value = ToRange(My.Settings.MaxQuickExports, Convert.ToInt32(updMaxQuickExports.Minimum), Convert.ToInt32(updMaxQuickExports.Maximum))

        'populate format
        Dim fmt = LoggingAudioFormat.FromString(My.Settings.DefaultCompilationFormat)
        ' FromString may return Nothing for a missing or unparsable stored string, so the default
        ' format is used instead.
        If fmt Is Nothing Then fmt = LoggingAudioFormat.Default()
        lblDefaultFormat.Text = fmt.ToNiceString()
        ' Tag keeps the string form that cmdChangeFormat_Click reads back and cmdOK_Click saves;
        ' Text is for display only.
        lblDefaultFormat.Tag = fmt.ToString()
        txtExportFilenameFormat.Text = My.Settings.DefaultExportFilenameFormat
        ' Only the time part of this picker is used; later code reads Hour, Minute and Second and
        ' ignores the date.
        dtPrePostRollTime.Value = New DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 0)

        '-- roll time
        Dim prePostRollTimesStr = My.Settings.PrePostRollTimes
        lvwPrePostRollTime.Items.Clear()
        Try
            Using sqlConn As New SqlConnection(ConnectionString)
                sqlConn.Open()
                ' The RIGHT JOIN keeps each event type with TypeID above 0 even if it has no
                ' subtypes; such a type gives one row with a null SubTypeID, otherwise there is
                ' one row per type/subtype pair.
                Dim sql = "SELECT [EventType].[ID], [EventType].[Description] AS TYPEDESC, [EventType].[TypeID]," &
                          "[EventSubType].[Description] AS SUBTYPEDESC, [EventsubType].[SubTypeID]" &
                          "FROM [EventSubType] RIGHT JOIN [EventType] ON [EventType].[TypeID] = EventSubType.TypeID " &
                          "WHERE [EventType].[TypeID] > 0"
                Using sqlCmd As New SqlCommand(sql, sqlConn)
                    Using dataTable As New DataTable
                        dataTable.Load(sqlCmd.ExecuteReader)
                        For Each column As DataColumn In dataTable.Columns
                            column.ReadOnly = False
                        Next
                        Dim items As New List(Of ListViewItem)
                        Dim row As DataRow
                        For rowIndex As Integer = 0 To dataTable.Rows.Count - 1
                            row = dataTable.Rows(rowIndex)
                            ' DBNull.ToString returns an empty string, so a type without subtypes
                            ' shows a blank subtype column.
                            Dim lvwItem = New ListViewItem(If(row("TYPEDESC").ToString(), ""))
                            lvwItem.SubItems.Add(If(row("SUBTYPEDESC").ToString(), ""))
                            ' The third column holds the roll time text, filled below from the
                            ' stored XML and read back by cmdOK_Click.
                            lvwItem.SubItems.Add("")
                            ' The row is kept in Tag so the TYPEID/SUBTYPEID pair can be matched
                            ' here and rebuilt on OK.
                            lvwItem.Tag = row
                            items.Add(lvwItem)
                        Next
                        lvwPrePostRollTime.BeginUpdate()
                        lvwPrePostRollTime.Items.AddRange(items.ToArray())
                        lvwPrePostRollTime.EndUpdate()
                    End Using
                End Using
            End Using
            ' Set before the XML is parsed, so a bad stored string still lets OK save the edited
            ' list.
            rollTimesLoaded = True
            Try
                Dim settings As New List(Of PrePostRollTime)
                Dim serializer As New XmlSerializer(settings.GetType())
                ' Encoding.Default is also used when saving, so the bytes round-trip. An empty or
                ' missing setting makes this throw, and the catch below fills in defaults.
                Using memStream As New MemoryStream(System.Text.Encoding.Default.GetBytes(prePostRollTimesStr))
                    settings = serializer.Deserialize(memStream)
                End Using

                ' Each stored entry goes to the first row with the same TYPEID and SUBTYPEID, with
                ' a null subtype counted as 0. For example, EventType 3, EventSubType 0 and 5
                ' seconds of ticks shows "00:00:05" on the row for type 3 with no subtype. Rows
                ' with no stored entry stay blank.
                For Each prePostRollTime In settings
                    For Each dr As ListViewItem In lvwPrePostRollTime.Items
                        Dim row = TryCast(dr.Tag, DataRow)
                        If row IsNot Nothing Then
                            If Val(row("TYPEID")) = prePostRollTime.EventType Then
                                If (If(IsDBNull(row("SUBTYPEID")), 0, Val(row("SUBTYPEID")))) = prePostRollTime.EventSubType Then
                                    dr.SubItems(2).Text = TimeSpan.FromTicks(prePostRollTime.TimeTicks).ToString("hh\:mm\:ss")
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                Next
            Catch ex As Exception
                'update the view to show the default values.
                Dim dfltVal = TimeSpan.FromSeconds(2)
                ' Every row gets 2 seconds, replacing any values set before the failure.
                For Each dr As ListViewItem In lvwPrePostRollTime.Items
                    dr.SubItems(2).Text = dfltVal.ToString("hh\:mm\:ss")
                Next
            End Try
        Catch ex As Exception
            ' With no log open there is no connection string and nothing to report; the stored
            ' roll times are kept either way, since rollTimesLoaded stays False.
            If Not String.IsNullOrEmpty(ConnectionString) Then
                MessageBox.Show(Me, "Unable to load the pre- and post-roll times: " & ex.Message, My.Application.Info.Title,
                   MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End Try
        DebugMode.Normal.ExitMethod(methodName)
    End Sub

    Private Sub GetNewColor(ByRef ctl As Control)
        ' The dialog opens on the control's current colour, and the colour changes only when the
        ' user confirms.
        If ctl Is Nothing Then Return
        Using colorDialog As New ColorDialog
            With colorDialog
                .AllowFullOpen = True
                .AnyColor = True
                .Color = ctl.BackColor
                .FullOpen = False
                .SolidColorOnly = True
                If .ShowDialog(Me) = DialogResult.OK Then
                    ctl.BackColor = .Color
                End If
            End With
        End Using
    End Sub

    Private Sub ListItemTypes()
    End Sub

    Private Sub ListDevices()
        Using devEnum As New NAudio.CoreAudioApi.MMDeviceEnumerator()
            ' Only active render (output) endpoints are listed, so disabled or unplugged devices
            ' cannot be chosen.
            Dim devices = devEnum.EnumerateAudioEndPoints(NAudio.CoreAudioApi.DataFlow.Render, NAudio.CoreAudioApi.DeviceState.Active)
            Dim ds = New List(Of NAudio.CoreAudioApi.MMDevice)
            For Each dev In devices
                ds.Add(dev)
            Next
            cboDevice.ValueMember = "ID"
            cboDevice.DisplayMember = "FriendlyName"
            ' Binding by ID lets SelectedValue pick the saved device by its ID string while
            ' FriendlyName is shown.
            cboDevice.DataSource = ds
            cboDevice.SelectedValue = My.Settings.PlaybackDeviceId
        End Using
    End Sub

    ''' <summary>
    ''' Enumerates devices when the dropdown is about to show.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cboDevice_DropDown(sender As Object, e As EventArgs) Handles cboDevice.DropDown
        Using New WaitCursor
            ' The selection is read before ListDevices, because replacing the DataSource rebuilds
            ' the items.
            Dim selectedDevice = CType(cboDevice.SelectedItem, NAudio.CoreAudioApi.MMDevice)
            ' The list is rebuilt each time it opens, so devices added since the form loaded
            ' appear.
            ListDevices()
            If selectedDevice IsNot Nothing Then
                Try
                    ' The choice is restored by device ID, since the rebuilt list holds new
                    ' objects. Any error is ignored.
                    cboDevice.SelectedValue = selectedDevice.ID
                Catch ex As Exception

                End Try
            End If
        End Using
    End Sub

    Private Sub cmdChangeFormat_Click(sender As Object, e As EventArgs) Handles cmdChangeCompilationFormat.Click
        Using frm As New frmAudioFormat()
            frm.Icon = Me.Icon
            frm.lblBannerText.ForeColor = Color.CornflowerBlue
            ' The format is rebuilt from the label's Tag, so the dialog starts on the last chosen
            ' format, which is not yet saved.
            frm.Format = LoggingAudioFormat.FromString(lblDefaultFormat.Tag)
            If frm.Format Is Nothing Then frm.Format = LoggingAudioFormat.Default()
            frm.Icon = My.Forms.frmMain.Icon
            ' The label changes only on OK; the new format is written to settings only when this
            ' form's OK is pressed.
            If frm.ShowDialog(Me) = DialogResult.OK Then
                lblDefaultFormat.Text = frm.Format.ToNiceString()
                lblDefaultFormat.Tag = frm.Format.ToString()
            End If
        End Using
    End Sub


    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Const methodName As String = NameOf(cmdOK_Click)

        DebugMode.Normal.EnterMethod(methodName)

        Dim currentDevice = TryCast(cboDevice.SelectedItem, NAudio.CoreAudioApi.MMDevice)
        ' With no device the form stays open, because DialogResult is not set and nothing is
        ' saved.
        If currentDevice Is Nothing Then
            ' The warning uses a temporary TopMost owner so the message box shows above other
            ' windows.
            Using owner As New Form() With {.TopMost = True}
                MessageBox.Show(owner, "No playback device selected.", My.Application.Info.Title,
                   MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Using
            DebugMode.Normal.ExitMethod(methodName)
            Return
        End If

        'roll times. serialize to string UGLY!!!
        Dim prePostRollTimes = New List(Of PrePostRollTime)
        Try
            Dim serializer As New XmlSerializer(prePostRollTimes.GetType())
            ' Each row is rebuilt from its third column text. Rows with blank or unparsable text
            ' are left out, so they load blank next time. For example, "00:00:05" gives TimeTicks
            ' 50,000,000, and a null subtype is stored as 0 to match the lookup in
            ' frmOptions_Load.
            For Each lvi As ListViewItem In lvwPrePostRollTime.Items
                Dim datespan As TimeSpan
                If TimeSpan.TryParse(lvi.SubItems(2).Text, datespan) Then
                    Dim row = TryCast(lvi.Tag, DataRow)
                    If row IsNot Nothing Then
                        Dim newSetting = New PrePostRollTime With {
                                .EventType = Val(row("TYPEID")),
                                .EventSubType = If(IsDBNull(row("SUBTYPEID")), 0, Val(row("SUBTYPEID"))),
                                .TimeTicks = datespan.Ticks
                        }
                        prePostRollTimes.Add(newSetting)
                    End If
                End If
            Next
            Using memStream As New MemoryStream
                serializer.Serialize(memStream, prePostRollTimes)
                ' A VB array bound is its upper index, so Length - 1 gives exactly Length bytes.
                Dim ret(CInt(memStream.Length - 1)) As Byte
                ' Serialize leaves the position at the end, so the stream is rewound before
                ' reading.
                memStream.Seek(0, SeekOrigin.Begin)
                ' The setting is replaced only if the rows came from the database and the whole
                ' stream was read. Any error in this block is swallowed, and the other settings
                ' below are still saved.
                If rollTimesLoaded AndAlso memStream.Read(ret, 0, ret.Length) = memStream.Length Then
                    My.Settings.PrePostRollTimes = System.Text.Encoding.Default.GetString(ret)
                End If
            End Using
        Catch ex As Exception
        End Try

        My.Application.MMDevice = currentDevice
        Dim metrics As New Dictionary(Of String, Double)

        With My.Settings
            .PlaybackDeviceId = currentDevice.ID
            ' Val gives 0 for text that is not numeric; the value is not limited here, but
            ' frmOptions_Load clamps it to 1..99 the next time the form opens.
            .TimelineJumpTime = Val(txtTimelineJumpTime.Text)
            .DefaultExportDirectory = txtDefExportDirectory.Text
            .DefaultExportFilenameFormat = txtExportFilenameFormat.Text
            ' The offset is limited to 1..60 before saving.
            .PlaySelectionEndOffset = ToRange(Val(txtPlaySelectionEnd.Text), 1, 60)
            .DefaultCompilationFormat = lblDefaultFormat.Tag
            .MaxQuickExports = Convert.ToInt32(updMaxQuickExports.Value)
            ' Settings are saved before the metrics are gathered, so they persist even if metrics
            ' reporting fails.
            .Save()
            metrics.Add("timeLineJumpTime", .TimelineJumpTime)
            metrics.Add("playSelEndOffset", .PlaySelectionEndOffset)
            For Each rollTime In prePostRollTimes
                Dim eventType As [Event].EventTypeEnum
                Dim evnetSubType As [Event].EventSubTypeEnum
                Dim eventTypeStr = ""
                Dim eventSubTypeStr = ""
                ' A metric is added only when both numbers convert to the event enums. The key
                ' joins the type and subtype names, and the value is the time in milliseconds.
                If [Enum].TryParse(rollTime.EventType, eventType) Then
                    eventTypeStr = eventType.ToString()
                    If [Enum].TryParse(rollTime.EventSubType, evnetSubType) Then
                        eventSubTypeStr = evnetSubType.ToString()
                        metrics.Add($"prePostRollTime-{eventTypeStr}-{eventSubTypeStr}", TimeSpan.FromTicks(rollTime.TimeTicks).TotalMilliseconds)
                    End If
                End If
            Next
        End With

        My.Application.AppMetrics.TrackEvent("Playback.Options", Nothing, metrics)

        DebugMode.Normal.ExitMethod(methodName)
        ' Setting DialogResult closes the modal dialog with OK.
        DialogResult = DialogResult.OK
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        DialogResult = DialogResult.Cancel
    End Sub

    Private Sub cmdDefaultNameFormatHelp_Click(sender As Object, e As EventArgs) Handles cmdDefaultNameFormatHelp.Click
        'Show a helpful friendly message.
        Dim sb As New System.Text.StringBuilder(vbTab)
        sb.Append("The following placeholders are available:").Append(Environment.NewLine).Append(Environment.NewLine)
        ' Each placeholder takes one line in the form "placeholder description", after a tab and a
        ' heading.
        For Each placeholder In ExportPlaceholders.GetPlaceholders
            sb.AppendLine(placeholder.Placeholder & " " & placeholder.Description)
        Next
        Try
            Dim ln = "This information has been copied to the Clipboard."
            ' The clipboard gets the text before the note is appended. If copying throws, the note
            ' is skipped, so the message claims a copy only after one succeeded.
            Clipboard.SetText(sb.ToString)
            sb.Append(ln)
        Catch ex As Exception

        End Try
        ' A temporary TopMost owner keeps the message box in front.
        Using owner As New Form() With {.TopMost = True}
            MessageBox.Show(owner, sb.ToString, My.Application.Info.Title,
                MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Using
    End Sub

    Private Sub cmdChangeDefExportDirectory_Click(sender As Object, e As EventArgs) Handles cmdChangeDefExportDirectory.Click
        Using folderDlg As New FolderBrowserDialog
            folderDlg.Description = "Select the default export output directory"
            ' The browser opens on the current text, so the last chosen folder is shown first.
            folderDlg.SelectedPath = txtDefExportDirectory.Text
            folderDlg.ShowNewFolderButton = True
            If folderDlg.ShowDialog(Me) = DialogResult.OK Then
                txtDefExportDirectory.Text = folderDlg.SelectedPath
            End If
        End Using
    End Sub

    Private Sub txtDefExportDirectory_GotFocus(sender As Object, e As EventArgs) Handles txtDefExportDirectory.GotFocus
        ' SelectAll is posted with BeginInvoke so it runs after focus handling ends; called
        ' directly, the mouse click that gave focus could clear the selection.
        BeginInvoke(New Action(Sub() txtDefExportDirectory.SelectAll()))
    End Sub

    Private Sub txtExportFilenameFormat_GotFocus(sender As Object, e As EventArgs) Handles txtExportFilenameFormat.GotFocus
        BeginInvoke(New Action(Sub() txtExportFilenameFormat.SelectAll()))
    End Sub

    Private Sub txtPlaySelectionEnd_GotFocus(sender As Object, e As EventArgs) Handles txtPlaySelectionEnd.GotFocus
        BeginInvoke(New Action(Sub() txtPlaySelectionEnd.SelectAll()))
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub lvwPrePostRollTime_MouseClick(sender As Object, e As MouseEventArgs) Handles lvwPrePostRollTime.MouseClick
        ' The hit test decides whether the editor controls are enabled; clicking empty space in
        ' the list disables them.
        Dim lvwItem As ListViewHitTestInfo = Me.lvwPrePostRollTime.HitTest(e.Location)
        If lvwItem.Item IsNot Nothing Then
            Dim dateSpan As TimeSpan
            ' The picker shows the row's time. A blank or unparsable value shows 2 seconds,
            ' matching the default used when the stored times cannot be read.
            If TimeSpan.TryParse(lvwPrePostRollTime.SelectedItems(0).SubItems(2).Text, dateSpan) Then
                dtPrePostRollTime.Value = New DateTime(Now.Year, Now.Month, Now.Day, dateSpan.Hours, dateSpan.Minutes, dateSpan.Seconds)
            Else
                dtPrePostRollTime.Value = New DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 2)
            End If
        End If
        dtPrePostRollTime.Enabled = lvwItem.Item IsNot Nothing
        cmdSetPrePostRollTime.Enabled = lvwItem.Item IsNot Nothing
    End Sub

    Private Sub cmdSetPrePostRollTime_Click(sender As Object, e As EventArgs) Handles cmdSetPrePostRollTime.Click
        ' The time is built from the picker's time of day only. For example, 00:00:45 is over the
        ' limit and rejected, while 00:00:30 is accepted.
        Dim datespan As New TimeSpan(dtPrePostRollTime.Value.Hour, dtPrePostRollTime.Value.Minute, dtPrePostRollTime.Value.Second)
        If datespan.Duration > TimeSpan.FromSeconds(30) Then
            MsgBox("The pre- and post- roll time cannot be more than 30 seconds.")
        ElseIf lvwPrePostRollTime.SelectedItems.Count Then
            If lvwPrePostRollTime.SelectedItems(0) IsNot Nothing Then
                ' Only the list text changes here; the value reaches settings when cmdOK_Click
                ' reads this column.
                lvwPrePostRollTime.SelectedItems(0).SubItems(2).Text = datespan.ToString("hh\:mm\:ss")
            End If
        End If

    End Sub

    Private Sub txtTimelineJumpTime_GotFocus(sender As Object, e As EventArgs) Handles txtTimelineJumpTime.GotFocus
        BeginInvoke(New Action(Sub() txtTimelineJumpTime.SelectAll()))
    End Sub

    Private Sub cmdClearMru_Click(sender As Object, e As EventArgs) Handles cmdClearMru.Click
        ' Without a ViewModel the button does nothing, since there is no list to clear.
        If ViewModel IsNot Nothing Then
            If MsgBox("Clear the Most Recently Used Logs list ?", vbQuestion + vbYesNo, My.Application.Info.Title) = vbYes Then
                ViewModel.ClearMruList()
            End If
        End If
    End Sub
End Class
