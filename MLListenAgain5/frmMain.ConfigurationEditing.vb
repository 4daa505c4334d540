' Binds the main window's controls to the single ListenAgainConfiguration held in the
' Configuration property. Each control's change or validation handler copies its value into that
' object, and ApplyConfigToUi copies the object back into the controls, section by section, after
' a configuration is created, opened or edited. The File menu handlers create, read and write the
' configuration, and SaveConfiguration asks for a path when none is set or IsVersion4File is true.
' The form also implements IProgressCallback: it marshals Started, InvokeProgress and Completed
' onto the UI thread to lock the editing frames, drive the progress bar and unlock them again.
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5
Imports GaldeLio.MLCore5
Imports System.IO
Imports System.Environment
Imports System.Text
Imports System.ComponentModel

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Implements IProgressCallback

    ''' <summary>
    ''' Every handler here reads or writes whichever instance is current. CreateNew replaces it and
    ''' mnuFileOpen reloads it, so each replacement must be followed by ApplyConfigToUi, or the
    ''' controls will show stale values.
    ''' </summary>
    Public Property Configuration As New ListenAgainConfiguration

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Opens the format dialog on a copy of the current format. On OK it stores the new format and
    ''' refreshes the label. When publishing to a file, it also swaps the extension of the
    ''' destination path.
    ''' </summary>
    Private Sub cmdAudioFormat_Click(sender As Object, e As EventArgs) Handles cmdAudioFormat.Click

        Cursor = Cursors.WaitCursor

        Dim dlg As New frmAudioFormat
        ' Removes two formats, given by raw enum values, from the choices the dialog offers.
        dlg.DisableFormat(CType(90, LoggingAudioFormat.FileFormat))
        dlg.DisableFormat(CType(11, LoggingAudioFormat.FileFormat))
        dlg.Format = Configuration.AudioFormat
        If dlg.ShowDialog(Me) = DialogResult.OK Then
            Configuration.AudioFormat = dlg.Format
            lblAudioFormat.Text = Configuration.AudioFormat.ToNiceString()
            If Configuration.PublishType = ListenAgainConfiguration.PublishDestinationEnum.File Then
                ' Path.ChangeExtension replaces only the last extension. For example,
                ' "C:\out\show.wav" with Extension ".mp3" becomes "C:\out\show.mp3". A blank
                ' destination is skipped so that it is not turned into a bare extension.
                If Not String.IsNullOrWhiteSpace(txtFileDest.Text) Then txtFileDest.Text = Path.ChangeExtension(txtFileDest.Text, dlg.Format.Extension)
            End If
        End If

        Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Enables only the inputs that belong to the checked start radio, then records the choice in
    ''' StartTimeType. Because all three radios are read, the outcome depends only on the final
    ''' checked state.
    ''' </summary>
    Private Sub EnableStartTimeControls()

        With optStartOffset
            lblStartMinus.Enabled = .Checked
            nudStart.Enabled = .Checked
            lblStartOffsetDays.Enabled = .Checked
        End With

        With optStartCustom
            dtpStart.Enabled = .Checked
        End With

        ' Custom is the fallback whenever neither Today nor Offset is checked.
        If optStartToday.Checked Then
            Configuration.StartTimeType = ListenAgainConfiguration.TimeEnum.Today
        ElseIf optStartOffset.Checked Then
            Configuration.StartTimeType = ListenAgainConfiguration.TimeEnum.Offset
        Else
            Configuration.StartTimeType = ListenAgainConfiguration.TimeEnum.Custom
        End If

    End Sub

    ''' <summary>
    ''' Mirrors EnableStartTimeControls for the end radios, and writes the choice to EndTimeType.
    ''' </summary>
    Private Sub EnableEndTimeControls()

        With optEndOffset
            lblEndMinus.Enabled = .Checked
            nudEnd.Enabled = .Checked
            lblEndOffsetDays.Enabled = .Checked
        End With

        With optEndCustom
            dtpEnd.Enabled = .Checked
        End With

        If optEndToday.Checked Then
            Configuration.EndTimeType = ListenAgainConfiguration.TimeEnum.Today
        ElseIf optEndOffset.Checked Then
            Configuration.EndTimeType = ListenAgainConfiguration.TimeEnum.Offset
        Else
            Configuration.EndTimeType = ListenAgainConfiguration.TimeEnum.Custom
        End If

    End Sub

    ''' <summary>
    ''' CheckedChanged fires both for the radio being unchecked and for the one being checked.
    ''' EnableStartTimeControls therefore runs twice per switch, and the later call settles the
    ''' state.
    ''' </summary>
    Private Sub optStartToday_CheckedChanged(sender As Object, e As EventArgs) Handles optStartToday.CheckedChanged
        EnableStartTimeControls()
    End Sub

    Private Sub optStartOffset_CheckedChanged(sender As Object, e As EventArgs) Handles optStartOffset.CheckedChanged
        EnableStartTimeControls()
        ' Puts the cursor straight into the day count that has just been enabled.
        nudStart.Focus()
    End Sub

    Private Sub optStartCustom_CheckedChanged(sender As Object, e As EventArgs) Handles optStartCustom.CheckedChanged
        EnableStartTimeControls()
        dtpStart.Focus()
    End Sub

    Private Sub nudStart_GotFocus(sender As Object, e As EventArgs) Handles nudStart.GotFocus
        ' BeginInvoke defers the selection until the focus change has finished, because a
        ' selection made inside GotFocus can be reset by the control's own focus handling. For
        ' example, a value of 7 gives "7", so one character is selected.
        BeginInvoke(New Action(Sub() nudStart.Select(0, nudStart.Value.ToString.Length)))
    End Sub

    Private Sub nudEnd_GotFocus(sender As Object, e As EventArgs) Handles nudEnd.GotFocus
        BeginInvoke(New Action(Sub() nudEnd.Select(0, nudEnd.Value.ToString.Length)))
    End Sub

    Private Sub optEndOffset_CheckedChanged(sender As Object, e As EventArgs) Handles optEndOffset.CheckedChanged
        EnableEndTimeControls()
        nudEnd.Focus()
    End Sub

    Private Sub optEndCustom_CheckedChanged(sender As Object, e As EventArgs) Handles optEndCustom.CheckedChanged
        EnableEndTimeControls()
        dtpEnd.Focus()
    End Sub

    Private Sub optEndToday_CheckedChanged(sender As Object, e As EventArgs) Handles optEndToday.CheckedChanged
        EnableEndTimeControls()
    End Sub

    ''' <summary>
    ''' Keeps LogFile in step on every keystroke. The open button is enabled only while
    ''' CheckFileExists accepts the typed path.
    ''' </summary>
    Private Sub txtTraceFile_TextChanged(sender As Object, e As EventArgs) Handles txtTraceFile.TextChanged
        Configuration.LogFile = txtTraceFile.Text
        cmdOpenTraceFile.Enabled = CheckFileExists(txtTraceFile.Text)
    End Sub

    Private Sub cmdOpenTraceFile_Click(sender As Object, e As EventArgs) Handles cmdOpenTraceFile.Click

        Try

            ' With UseShellExecute and the "open" verb, the program associated with the file's
            ' extension opens it. Disposing the Process object releases only the handle; the
            ' started program keeps running.
            Using p As Process = New Process()
                p.StartInfo.Verb = "open"
                p.StartInfo.FileName = txtTraceFile.Text
                p.StartInfo.UseShellExecute = True
                p.Start()
            End Using

        Catch ex As Exception
            ReportError("opening the Trace file", ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Seeds the dialog from the current trace path. If the file exists, only its name is used,
    ''' because InitialDirectory already holds the folder. Otherwise the raw text is used. Any
    ''' failure while parsing the path falls back to the raw text.
    ''' </summary>
    Private Sub cmdBrowseTraceFile_Click(sender As Object, e As EventArgs) Handles cmdBrowseTraceFile.Click

        Using dlg As New SaveFileDialog
            With dlg

                Try
                    .InitialDirectory = My.Computer.FileSystem.GetParentPath(txtTraceFile.Text)
                    If CheckFileExists(txtTraceFile.Text) Then
                        Dim fi As FileInfo = My.Computer.FileSystem.GetFileInfo(txtTraceFile.Text)
                        .FileName = fi.Name
                    Else
                        .FileName = txtTraceFile.Text
                    End If
                Catch ex As Exception
                    .FileName = txtTraceFile.Text
                End Try

                .Filter = "All Files (*.*)|*.*|Text Files (*.txt)|*.txt"
                ' FilterIndex is 1-based, so 2 selects the Text Files entry.
                .FilterIndex = 2
                ' Overwrite prompting is off, so picking an existing trace file asks no question.
                .OverwritePrompt = False
                .AddExtension = True
                .DefaultExt = ".txt"
                If .ShowDialog(Me) = DialogResult.OK Then txtTraceFile.Text = .FileName
            End With

        End Using

    End Sub

    ''' <summary>
    ''' Any edit to the FTP destination marks the configuration as changed, which enables Save in
    ''' the File menu.
    ''' </summary>
    Private Sub txtFTPDest_TextChanged(sender As Object, e As EventArgs) Handles txtFTPDest.TextChanged
        Configuration.FtpDestination = txtFTPDest.Text
        Configuration.BeenEdited = True
    End Sub

    Private Sub cmdImportSettings_Click(sender As Object, e As EventArgs) Handles cmdImportSettings.Click
        ImportSettingsAsync()
    End Sub

    ''' <summary>
    ''' Replaces the whole configuration with a fresh one and refreshes every section, so nothing
    ''' from the previous file remains on screen.
    ''' </summary>
    Private Sub CreateNew()

        Configuration = New ListenAgainConfiguration

        ApplyConfigToUi(Configuration, True, True, True, True, True)

    End Sub

    ''' <summary>
    ''' Builds the caption from fixed text plus the assembly description. The file name appears in
    ''' brackets only when the file exists on disk. A null config makes File.Exists receive Nothing,
    ''' which returns False, so "[Untitled]" is shown. For example, an existing
    ''' "D:\shows\breakfast.la5" adds " [breakfast.la5]".
    ''' </summary>
    Public Sub UpdateWindowText(ByVal config As ListenAgainConfiguration)
        Dim caption As String = String.Format("{0} {1} {2} {3}", "GaldeLio", "Myriad Logging", "v5", My.Application.Info.Description)
        If IO.File.Exists(config?.Path) Then
            caption &= String.Format(" [{0}]", IO.Path.GetFileName(config.Path))
        Else
            caption &= " [Untitled]"
        End If
        Me.Text = caption
    End Sub

    ''' <summary>
    ''' Each flag refreshes one section, and the cue-file box is refreshed every time. Setting
    ''' controls raises their change handlers, which write the same values back into Configuration.
    ''' The text-box handlers for the destination and title can also set BeenEdited.
    ''' </summary>
    Private Sub ApplyConfigToUi(ByVal config As ListenAgainConfiguration, ByVal LogSettings As Boolean, ByVal TimeSettings As Boolean, ByVal AudioFormatSettings As Boolean, ByVal DestinationSettings As Boolean, ByVal TraceSettings As Boolean)

        UpdateWindowText(config)

        If LogSettings Then

            lblLogSourceType.Text = config.LogSourceType.ToString

            ' A catalogue source shows its file path. A database source shows only the server part
            ' of its connection string, so credentials are not displayed. For example, "Data
            ' Source=SRV1;User ID=u;Password=p" shows "SRV1". A string that fails to parse is
            ' reported, and the label keeps its previous text.
            Select Case config.LogSourceType
                Case ListenAgainConfiguration.LogSourceTypeEnum.Catalogue
                    lblLogSource.Text = config.LogSource
                    cmdOpenCatalogueFile.Enabled = CheckFileExists(config.LogSource)
                Case ListenAgainConfiguration.LogSourceTypeEnum.Database

                    Try
                        Dim b As New System.Data.SqlClient.SqlConnectionStringBuilder(config.LogSource)
                        lblLogSource.Text = b.DataSource
                    Catch ex As Exception
                        ReportError("setting the Log source", ex, False)
                    End Try

                    cmdOpenCatalogueFile.Enabled = False

            End Select

            lblLogName.Text = config.LogName

        End If

        If TimeSettings Then

            ' Checking a radio raises its CheckedChanged handler, which re-enables the matching
            ' inputs and writes StartTimeType back. NumericUpDown.Value throws if the offset lies
            ' outside the control's Minimum and Maximum.
            Select Case config.StartTimeType
                Case ListenAgainConfiguration.TimeEnum.Today : optStartToday.Checked = True
                Case ListenAgainConfiguration.TimeEnum.Offset : optStartOffset.Checked = True : nudStart.Value = config.StartDayOffset
                Case ListenAgainConfiguration.TimeEnum.Custom : optStartCustom.Checked = True : dtpStart.Value = config.StartDate
            End Select
            ' The colons are escaped because TimeSpan custom formats treat them as literals only
            ' when escaped. "hh" is the hours component alone, so 1 day 2 hours 5 minutes gives
            ' "02:05:00" and the day is not shown.
            mskStart.Text = config.StartTime.ToString("hh\:mm\:ss")

            Select Case config.EndTimeType
                Case ListenAgainConfiguration.TimeEnum.Today : optEndToday.Checked = True
                Case ListenAgainConfiguration.TimeEnum.Offset : optEndOffset.Checked = True : nudEnd.Value = config.EndDayOffset
                Case ListenAgainConfiguration.TimeEnum.Custom : optEndCustom.Checked = True : dtpEnd.Value = config.EndDate
            End Select
            mskEnd.Text = config.EndTime.ToString("hh\:mm\:ss")

        End If

        If AudioFormatSettings Then
            lblAudioFormat.Text = config.AudioFormat.ToNiceString
        End If

        If DestinationSettings Then
            txtFileDest.Text = config.FileDestination
            txtFTPDest.Text = config.FtpDestination
            txtMixcloudTitle.Text = config.PublisherTitle
            txtFtpUsername.Text = config.FtpUsername
            txtFtpPassword.Text = config.FtpPassword
            txtFtpPort.Text = CStr(config.FtpPort)
            chkFtpPassiveMode.Checked = config.FtpPassiveMode
            ' This relies on the combo's item order matching the numeric values of
            ' PublishDestinationEnum.
            cboPublishType.SelectedIndex = config.PublishType
        End If

        If TraceSettings Then
            txtTraceFile.Text = config.LogFile
            cmdOpenTraceFile.Enabled = CheckFileExists(txtTraceFile.Text)
            chkClearTrace.Checked = config.ClearLogFile
            chkTraceOnSuccess.Checked = config.LogFileOnSuccess
            chkTraceOnError.Checked = config.LogFileOnFailure
        End If

        chkCreateCueFile.Checked = config.CreateCueFile

    End Sub

    ''' <summary>
    ''' OKCancel (1) Or AbortRetryIgnore (2) gives 3, the value of YesNoCancel, so the box offers
    ''' Yes, No and Cancel. Yes saves first and stops if the save fails or its dialog is cancelled.
    ''' No discards the changes. Cancel keeps the current configuration.
    ''' </summary>
    Private Sub mnuFileNew_Click(sender As Object, e As EventArgs) Handles mnuFileNew.Click

        If Configuration.BeenEdited Then

            Select Case MsgBox("Save unsaved changes ?", MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question)
                Case MsgBoxResult.Yes

                    Try
                        If Not SaveConfiguration() Then Exit Sub
                    Catch ex As Exception
                        ReportError("saving the current configuraion", ex, False)
                        Exit Sub
                    End Try

                Case MsgBoxResult.No

                Case MsgBoxResult.Cancel
                    Exit Sub
            End Select

        End If

        CreateNew()

    End Sub

    ''' <summary>
    ''' Starts from the current file's folder and name. FilterIndex 3 preselects .la5 files, while
    ''' .lsa files can still be chosen. Read takes no argument, so Path is set before it.
    ''' </summary>
    Private Sub mnuFileOpen_Click(sender As Object, e As EventArgs) Handles mnuFileOpen.Click

        Using dlg As New OpenFileDialog
            With dlg

                Try
                    .InitialDirectory = My.Computer.FileSystem.GetParentPath(Configuration.Path)
                    If CheckFileExists(Configuration.Path) Then
                        Dim fi As FileInfo = My.Computer.FileSystem.GetFileInfo(Configuration.Path)
                        .FileName = fi.Name
                    Else
                        .FileName = Configuration.Path
                    End If
                Catch ex As Exception
                    .FileName = Configuration.Path
                End Try

                .Filter = "All Files (*.*)|*.*|PowerLog Listen Again 4 Files (*.lsa)|*.lsa|Myriad Logging Listen Again 5 Files (*.la5)|*.la5"
                .FilterIndex = 3
                .AddExtension = True
                .DefaultExt = ".la5"

                If .ShowDialog(Me) = DialogResult.OK Then

                    Configuration.Path = .FileName

                    Try
                        Configuration.Read()
                        ApplyConfigToUi(Configuration, True, True, True, True, True)
                    Catch ex As Exception
                        ReportError("opening the configuration file", ex, False)
                    End Try

                    ' Cleared after ApplyConfigToUi, because filling the destination and title
                    ' boxes can raise handlers that set BeenEdited to True.
                    Configuration.BeenEdited = False
                End If
            End With

        End Using

    End Sub

    Private Sub mnuFileSave_Click(sender As Object, e As EventArgs) Handles mnuFileSave.Click
        SaveConfiguration()
    End Sub

    ''' <summary>
    ''' Returns True only when Write succeeds. A save dialog is shown when there is no path, or when
    ''' the loaded file is flagged as version 4. In that case the old file's path is replaced by the
    ''' chosen one rather than reused. Cancelling that dialog returns False without writing
    ''' anything.
    ''' </summary>
    Private Function SaveConfiguration() As Boolean

        If String.IsNullOrWhiteSpace(Configuration.Path) OrElse Configuration.IsVersion4File = True Then

            Using dlg As New SaveFileDialog
                With dlg

                    .AddExtension = True
                    .Filter = "All Files (*.*)|*.*|Myriad Logging Listen Again 5 Files (*.la5)|*.la5"
                    .FilterIndex = 2
                    .AddExtension = True
                    .DefaultExt = ".la5"

                    If .ShowDialog(Me) = DialogResult.OK Then
                        Configuration.Path = .FileName
                    Else
                        Return False
                    End If
                End With
            End Using

        End If

        Dim result As Boolean

        Try
            ' Copies the three text boxes again just before writing, so the saved values match the
            ' screen even if a change handler was skipped.
            Configuration.FileDestination = txtFileDest.Text
            Configuration.FtpDestination = txtFTPDest.Text
            Configuration.PublisherTitle = txtMixcloudTitle.Text
            Configuration.Write()
            result = True
        Catch ex As Exception
            MsgBox(String.Format("Error saving the configuration:{0}{1}{2}", Environment.NewLine, Environment.NewLine, ex.Message), MsgBoxStyle.Exclamation, My.Application.Info.Title)
            result = False
        End Try

        ' Runs whether or not the write succeeded. The new name appears only once the file exists,
        ' because UpdateWindowText checks the disk.
        UpdateWindowText(Configuration)

        Return result

    End Function

    ''' <summary>
    ''' Prefills the server dialog from the current source. A catalogue source starts from the last
    ''' catalogue file saved in user settings, not from LogSource. A database source is parsed from
    ''' the connection string, and a parse failure is ignored, leaving the dialog's defaults. On OK
    ''' the choices are saved to user settings, then copied into the configuration, and only the log
    ''' section is refreshed.
    ''' </summary>
    Private Sub cmdSelectLog_Click(sender As Object, e As EventArgs) Handles cmdSelectLog.Click

        Using dlg As New frmServer

            dlg.Text = "Select Log"

            Select Case Configuration.LogSourceType
                Case ListenAgainConfiguration.LogSourceTypeEnum.Catalogue
                    dlg.CatalogueFile = My.Settings.LastCatalogueFile
                    dlg.SourceType = frmServer.SourceTypeEnum.Catalogue
                Case ListenAgainConfiguration.LogSourceTypeEnum.Database

                    dlg.SourceType = frmServer.SourceTypeEnum.Database

                    Try
                        Dim b As New System.Data.SqlClient.SqlConnectionStringBuilder(Configuration.LogSource)
                        dlg.SqlInstanceName = b.DataSource
                        dlg.SqlUsername = b.UserID
                        dlg.SqlPassword = b.Password
                        ' SqlConnectionStringBuilder returns empty strings for absent keys. A
                        ' string without User ID or Password therefore selects Windows
                        ' authentication, and either one present selects SQL Server
                        ' authentication.
                        If b.UserID.Length > 0 Or b.Password.Length > 0 Then
                            dlg.SQlAuthMode = frmServer.SqlServerAuthModeEnum.SqlServer
                        Else
                            dlg.SQlAuthMode = frmServer.SqlServerAuthModeEnum.Windows
                        End If
                    Catch ex As Exception

                    End Try

            End Select


            If dlg.ShowDialog(Me) = DialogResult.OK Then

                With My.Settings
                    .LastCatalogueFile = dlg.CatalogueFile
                    .LastSqlServerInstance = dlg.SqlInstanceName
                    .LastSqlUsername = dlg.SqlUsername
                    ' The SQL password is stored in user settings only after passing through
                    ' CryptoAES.Encrypt.
                    .LastSqlPassword = CryptoAES.Encrypt(dlg.SqlPassword, "YOUR_PASSPHRASE", "YOUR_SALT", "YOUR_INIT_VECTOR")
                    .LastSqlAuthMode = dlg.SQlAuthMode
                    .LastSourceType = dlg.SourceType
                    .Save()
                End With

                ' This assigns one enum type to another, so it relies on SourceTypeEnum and
                ' LogSourceTypeEnum sharing numeric values.
                Configuration.LogSourceType = dlg.SourceType

                Select Case Configuration.LogSourceType
                    Case ListenAgainConfiguration.LogSourceTypeEnum.Catalogue
                        Configuration.LogSource = dlg.txtCatalogueFile.Text
                    Case ListenAgainConfiguration.LogSourceTypeEnum.Database
                        Configuration.LogSource = dlg.BuildConnectionString
                End Select

                Dim lci As LogConnectionInfo = Nothing

                If dlg.lvwAvailableLogs.SelectedItems IsNot Nothing AndAlso dlg.lvwAvailableLogs.SelectedItems.Count > 0 Then
                    ' Each list item's Tag carries a LogConnectionInfo, and only the first
                    ' selected item is used.
                    lci = dlg.lvwAvailableLogs.SelectedItems(0).Tag
                    Configuration.LogId = lci.DatabaseID
                    Configuration.LogName = lci.LogName
                    Configuration.ClientOverridePath = lci.ClientOverridePath
                Else
                    ' With no log selected, the id becomes 0 and the name empty, while
                    ' ClientOverridePath keeps its previous value.
                    Configuration.LogId = 0
                    Configuration.LogName = ""
                End If

                ApplyConfigToUi(Configuration, True, False, False, False, False)

            End If

        End Using

    End Sub

    ''' <summary>
    ''' Evaluated each time the File menu is clicked, so Save and Save As are enabled only while
    ''' BeenEdited is set.
    ''' </summary>
    Private Sub mnuFile_Click(sender As Object, e As EventArgs) Handles mnuFile.Click
        mnuFileSave.Enabled = Configuration.BeenEdited
        mnuFileSaveAs.Enabled = Configuration.BeenEdited
    End Sub

    ''' <summary>
    ''' In "hh:mm:ss" the seconds occupy positions 6 and 7, so "06:05:30" selects "30". BeginInvoke
    ''' applies the selection after the focus change has completed.
    ''' </summary>
    Private Sub mskStart_GotFocus(sender As Object, e As EventArgs) Handles mskStart.GotFocus
        BeginInvoke(New Action(Sub()
                                   mskStart.SelectionStart = 6
                                   mskStart.SelectionLength = 2
                               End Sub))
    End Sub

    Private Sub mskEnd_GotFocus(sender As Object, e As EventArgs) Handles mskEnd.GotFocus
        BeginInvoke(New Action(Sub()
                                   mskEnd.SelectionStart = 6
                                   mskEnd.SelectionLength = 2
                               End Sub))
    End Sub

    Private Sub mnuAbout_Click(sender As Object, e As EventArgs) Handles mnuAbout.Click

        Using dlg As New frmAbout
            dlg.Icon = Icon
            dlg.ShowDialog(Me)
        End Using

    End Sub

    Private Sub mnuFileCreateBATFile_Click(sender As Object, e As EventArgs) Handles mnuFileCreateBATFile.Click

        Using dlg As New frmCreateBatchFile
            dlg.ShowDialog(Me)
        End Using

    End Sub

    ''' <summary>
    ''' Invoke runs the block on the UI thread and blocks the calling thread until it finishes. The
    ''' controls are therefore locked before creation reports any progress. The label gets fixed
    ''' text rather than the message.
    ''' </summary>
    Public Sub Started(message As String) Implements IProgressCallback.Started

        Invoke(New Action(Sub()
                              Cursor = Cursors.WaitCursor
                              cmdCreate.Visible = False
                              cmdCancel.Visible = True
                              EnableFrames(False)
                              pbProgress.Value = 0
                              pbProgress.Visible = True
                              lblInfo.Text = "Creating Listen Again..."
                              lblInfo.Visible = True
                              fraInfo.Enabled = True
                          End Sub))

    End Sub

    ''' <summary>
    ''' When both AutoCreate and AutoExit are set, messages go to the debug log instead of a dialog,
    ''' so a modal box cannot halt the unattended run.
    ''' </summary>
    Public Sub Notify(message As String) Implements IProgressCallback.Notify

        If AutoCreate AndAlso AutoExit Then
            ___BRDebug.Append(message, DebugMode.Normal, DebugIndent.None)
        Else
            ReportError("creating the Listen Again file", message, False)
        End If

    End Sub

    ''' <summary>
    ''' Invoke waits for each update to be drawn, so progress calls are applied in the order they
    ''' are sent.
    ''' </summary>
    Public Sub InvokeProgress(progressNormal As Single, message As String) Implements IProgressCallback.InvokeProgress

        Invoke(New Action(Sub()
                              ' progressNormal is a percentage from 0 to 100, as ListenAgainCreator
                              ' sends it. For example, 25 with Maximum 100 gives 25. A result
                              ' outside the bar's range makes ProgressBar.Value throw.
                              pbProgress.Value = CInt(progressNormal * pbProgress.Maximum / 100)
                              lblInfo.Text = message
                              lblInfo.Visible = True
                          End Sub))

    End Sub

    ''' <summary>
    ''' Reverses Started: it restores the cursor, swaps the buttons back and re-enables the frames.
    ''' A message box is shown only outside unattended mode, and an empty message is replaced by a
    ''' default text.
    ''' </summary>
    Public Sub Completed(message As String) Implements IProgressCallback.Completed

        Invoke(New Action(Sub()
                              Cursor = Cursors.Default
                              pbProgress.Visible = False
                              cmdCancel.Visible = False
                              cmdCreate.Visible = True
                              fraInfo.Enabled = False
                              EnableFrames(True)
                              If Not AutoCreate OrElse Not AutoExit Then

                                  If message.Length > 0 Then
                                      MsgBox(message, MsgBoxStyle.Information, My.Application.Info.Title)
                                  Else
                                      MsgBox("Audio File Created OK", MsgBoxStyle.Exclamation, My.Application.Info.Title)
                                  End If

                              End If
                          End Sub))

    End Sub

    ''' <summary>
    ''' This is the one place that locks the editing areas while an audio file is being created. A
    ''' new section needs a line here to be locked as well.
    ''' </summary>
    Private Sub EnableFrames(ByVal IsEnabled As Boolean)
        mnuFile.Enabled = IsEnabled
        mnuHelp.Enabled = IsEnabled
        cmdImportSettings.Enabled = IsEnabled
        fraLog.Enabled = IsEnabled
        fraStartTime.Enabled = IsEnabled
        fraEndTime.Enabled = IsEnabled
        fraAudioFormat.Enabled = IsEnabled
        fraDestination.Enabled = IsEnabled
        fraTrace.Enabled = IsEnabled
        fraCueFile.Enabled = IsEnabled
    End Sub

    ''' <summary>
    ''' Runs notepad directly, without the shell, passing the catalogue path as its argument.
    ''' </summary>
    Private Sub cmdOpenCatalogueFile_Click(sender As Object, e As EventArgs) Handles cmdOpenCatalogueFile.Click

        Try

            Using p As Process = New Process()
                p.StartInfo.Verb = "open"
                p.StartInfo.FileName = "notepad"
                p.StartInfo.Arguments = Me.Configuration.LogSource
                p.StartInfo.UseShellExecute = False
                p.Start()
            End Using

        Catch ex As Exception
            ReportError("opening the Catalogue file", ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the filter from "All Files" plus one entry for the current format, and FilterIndex 2
    ''' preselects that entry. When the box is blank, the file name is seeded with the extension
    ''' alone, such as ".mp3". A path that the Path methods reject leaves the dialog's defaults in
    ''' place.
    ''' </summary>
    Private Sub cmdBrowseFileDest_Click(sender As Object, e As EventArgs) Handles cmdBrowseFileDest.Click

        Using dlg As New SaveFileDialog
            With dlg

                .AddExtension = True

                Dim sb As New StringBuilder("All Files (*.*)|*.*")

                Select Case Configuration.AudioFormat.Format
                    Case LoggingAudioFormat.FileFormat.IMAADPCM : sb.Append("|IMA ADPCM Wave (*.wav)|*.wav")
                    Case LoggingAudioFormat.FileFormat.MP3 : sb.Append("|MPEG Layer 3 (*.mp3)|*.mp3")
                    Case LoggingAudioFormat.FileFormat.Opus : sb.Append("|Opus (*.opus)|*.opus")
                    Case LoggingAudioFormat.FileFormat.WAV : sb.Append("|Linear PCM Wave (*.wav)|*.wav")
                End Select

                .Filter = sb.ToString
                If String.IsNullOrWhiteSpace(txtFileDest.Text) Then
                    .FileName = Configuration.AudioFormat.Extension
                Else
                    Try
                        .FileName = Path.GetFileName(txtFileDest.Text)
                        .InitialDirectory = Path.GetDirectoryName(txtFileDest.Text)
                    Catch ex As Exception
                    End Try
                End If
                .FilterIndex = 2
                .AddExtension = True
                .DefaultExt = Configuration.AudioFormat.Extension
                If .ShowDialog(Me) = DialogResult.OK Then txtFileDest.Text = .FileName

            End With

        End Using

    End Sub


    ''' <summary>
    ''' Builds the command-line usage text from the running executable's file name and shows it in a
    ''' message box.
    ''' </summary>
    Private Sub mnuCommandLineHelp_Click(sender As Object, e As EventArgs) Handles mnuCommandLineHelp.Click
        Dim sb As New StringBuilder("Usage:")
        With sb
            .AppendLine()
            .AppendLine()
            .Append(My.Computer.FileSystem.GetFileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).Name)
            .AppendLine(" /FILENAME=""<.lsa or .la5 file>""")
            .AppendLine()
            .AppendLine("/CREATE (auto create the output audio file)")
            .AppendLine()
            .AppendLine("If /CREATE specified:")
            .AppendLine("/SILENT (do not display the UI)")
            .AppendLine()
            .AppendLine("If /SILENT not specified:")
            .AppendLine("/EXIT (exit after creating the output audio file)")
        End With
        MsgBox(sb.ToString, MsgBoxStyle.Information, My.Application.Info.Title)
    End Sub

    Private Sub mnuFileExit_Click(sender As Object, e As EventArgs) Handles mnuFileExit.Click
        Close()
    End Sub

    ''' <summary>
    ''' Always asks for a new path, unlike SaveConfiguration. It writes the configuration as the
    ''' change handlers have left it and reports any write error.
    ''' </summary>
    Private Sub mnuFileSaveAs_Click(sender As Object, e As EventArgs) Handles mnuFileSaveAs.Click

        Using dlg As New SaveFileDialog
            With dlg

                .AddExtension = True
                .Filter = "All Files (*.*)|*.*|Myriad Logging Listen Again 5 Files (*.la5)|*.la5"
                .FilterIndex = 2
                .AddExtension = True
                .DefaultExt = ".la5"

                If .ShowDialog(Me) = DialogResult.OK Then
                    Configuration.Path = .FileName
                Else
                    Exit Sub
                End If
            End With
        End Using

        Try
            Configuration.Write()
        Catch ex As Exception
            ReportError("saving the configuration", ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Parsing happens on Validated rather than on every keystroke, so partly typed masked text is
    ''' never parsed. For example, "06:05:30" becomes 6 h 5 min 30 s. Text that TryParse rejects
    ''' leaves StartTime unchanged.
    ''' </summary>
    Private Sub mskStart_Validated(sender As Object, e As EventArgs) Handles mskStart.Validated
        Dim span As TimeSpan
        If TimeSpan.TryParse(mskStart.Text, span) Then Configuration.StartTime = span
    End Sub

    Private Sub mskEnd_Validated(sender As Object, e As EventArgs) Handles mskEnd.Validated
        Dim span As TimeSpan
        If TimeSpan.TryParse(mskEnd.Text, span) Then Configuration.EndTime = span
    End Sub

    Private Sub dtpStart_ValueChanged(sender As Object, e As EventArgs) Handles dtpStart.ValueChanged
        Configuration.StartDate = dtpStart.Value
    End Sub

    Private Sub dtpEnd_ValueChanged(sender As Object, e As EventArgs) Handles dtpEnd.ValueChanged
        Configuration.EndDate = dtpEnd.Value
    End Sub


    ''' <summary>
    ''' CInt rounds halves to even, so 2.5 becomes 2 and 3.5 becomes 4.
    ''' </summary>
    Private Sub nudStart_ValueChanged(sender As Object, e As EventArgs) Handles nudStart.ValueChanged
        Configuration.StartDayOffset = CInt(Val(nudStart.Value))
    End Sub

    Private Sub nudEnd_ValueChanged(sender As Object, e As EventArgs) Handles nudEnd.ValueChanged
        Configuration.EndDayOffset = CInt(Val(nudEnd.Value))
    End Sub

    ''' <summary>
    ''' Val returns 0 for text with no leading number, so "", "abc", "0" and "-5" all become "21".
    ''' Setting Text here raises TextChanged, which stores 21 in FtpPort.
    ''' </summary>
    Private Sub txtFtpPort_Validating(sender As Object, e As CancelEventArgs) Handles txtFtpPort.Validating

        If Val(txtFtpPort.Text) <= 0 Then txtFtpPort.Text = "21"

    End Sub

    Private Sub txtFtpUsername_TextChanged(sender As Object, e As EventArgs) Handles txtFtpUsername.TextChanged
        Configuration.FtpUsername = txtFtpUsername.Text
    End Sub


    Private Sub txtFtpPassword_TextChanged(sender As Object, e As EventArgs) Handles txtFtpPassword.TextChanged
        Configuration.FtpPassword = txtFtpPassword.Text
    End Sub

    Private Sub txtFtpPort_TextChanged(sender As Object, e As EventArgs) Handles txtFtpPort.TextChanged
        ' Val reads only leading digits, so "8021abc" stores 8021. Empty text stores 0 until
        ' Validating replaces it.
        Configuration.FtpPort = CInt(Val(txtFtpPort.Text))
    End Sub

    Private Sub chkClearTrace_CheckedChanged(sender As Object, e As EventArgs) Handles chkClearTrace.CheckedChanged
        Configuration.ClearLogFile = chkClearTrace.Checked
    End Sub

    Private Sub chkTraceOnSuccess_CheckedChanged(sender As Object, e As EventArgs) Handles chkTraceOnSuccess.CheckedChanged
        Configuration.LogFileOnSuccess = chkTraceOnSuccess.Checked
    End Sub

    Private Sub chkTraceOnError_CheckedChanged(sender As Object, e As EventArgs) Handles chkTraceOnError.CheckedChanged
        Configuration.LogFileOnFailure = chkTraceOnError.Checked
    End Sub

    Private Sub chkFtpPassiveMode_CheckedChanged(sender As Object, e As EventArgs) Handles chkFtpPassiveMode.CheckedChanged
        Configuration.FtpPassiveMode = chkFtpPassiveMode.Checked
    End Sub

    ''' <summary>
    ''' Stores the title and ensures PublishableItem is a MixcloudUpload. A new one is created when
    ''' the item is missing or is of another type, which replaces that other item. The upload's Name
    ''' follows the title on every keystroke.
    ''' </summary>
    Private Sub txtMixcloudTitle_TextChanged(sender As Object, e As EventArgs) Handles txtMixcloudTitle.TextChanged
        Configuration.PublisherTitle = txtMixcloudTitle.Text
        Dim upload As Publishing5.Mixcloud.MixcloudUpload = TryCast(Me.Configuration.PublishableItem, Publishing5.Mixcloud.MixcloudUpload)
        If upload Is Nothing Then
            upload = New Publishing5.Mixcloud.MixcloudUpload
            Configuration.PublishableItem = upload
        End If
        upload.ShowAudioFilenameEditor = False
        upload.DoAudioFileVerification = False
        upload.Name = txtMixcloudTitle.Text
        Configuration.BeenEdited = True
    End Sub

    ''' <summary>
    ''' Every keystroke updates FileDestination and marks the configuration as changed, which also
    ''' happens when ApplyConfigToUi fills the box.
    ''' </summary>
    Private Sub txtFileDest_TextChanged(sender As Object, e As EventArgs) Handles txtFileDest.TextChanged
        Configuration.FileDestination = txtFileDest.Text
        Configuration.BeenEdited = True
    End Sub

End Class
