' Prepares the main form at load, switches the destination controls when the publish type changes,
' imports chosen sections of another configuration file, and shows the Mixcloud account state. The
' load handler moves the three destination panels into one frame, puts the configuration on
' screen, and can read a command-line file, auto-create from it and exit. The publish-type handler
' writes the choice into the shared Configuration field. For Mixcloud it forces AAC audio and
' awaits UpdateMixcloudPanelAsync, which needs the publisher's access token set first.
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Configuration
Imports GaldeLio.MLCore5
Imports GaldeLio.Multimedia5
Imports GaldeLio.Publishing5
Imports GaldeLio.Publishing5.Archive
Imports GaldeLio.Publishing5.Mixcloud
Imports Xceed.Wpf.Toolkit

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements IProgressCallback

    ''' <summary>
    ''' As an Async Sub, the form keeps loading while awaits run. Any exception from
    ''' CreateListenAgainAsync lands in the same Catch as a failed read.
    ''' </summary>
    Private Async Sub frmMain_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        Me.Text = String.Format("{0} {1} {2} {3}", _
                                "GaldeLio", _
                                "Myriad Logging", _
                                "v5", _
                                My.Application.Info.Description)

        ' Cancel sits exactly over Create, so the two buttons share one spot.
        cmdCancel.Location = cmdCreate.Location

        lblInfo.Text = ""
        pbProgress.Visible = False

        lblLogSourceType.Text = ""
        lblLogSource.Text = ""
        lblLogName.Text = ""

        'Re-position the panels
        tabDests.Controls.Remove(pnlFTP)
        ' The panels leave the tab control and are stacked at the same point in fraDestination,
        ' and the tabs are hidden. The publish-type handler then shows only one panel at a time by
        ' visibility.
        tabDests.Controls.Remove(pnlFile)
        tabDests.Controls.Remove(pnlMixcloud)
        fraDestination.Controls.Add(pnlFTP)
        fraDestination.Controls.Add(pnlFile)
        fraDestination.Controls.Add(pnlMixcloud)
        pnlFTP.Top = tabDests.Top + 10
        pnlFile.Top = pnlFTP.Top
        pnlMixcloud.Top = pnlFTP.Top
        pnlFTP.Left = 14
        pnlFile.Left = pnlFTP.Left
        pnlMixcloud.Left = pnlFTP.Left
        tabDests.Visible = False

        'Create the Mixcloud object...
        _mixCloudPublisher = New MixcloudPublisher(New MixcloudSettings)

        cmdBrowseFileDest.Top = txtFTPDest.Top

        mnuAbout.Text = String.Format("About {0} {1} Listen Again Creator...", "Myriad Logging", "v5")

        ' Configuration now refers to the global object, so edits made through it change
        ' Global.GaldeLio.Configuration until the Catch below replaces it.
        Configuration = Global.GaldeLio.Configuration

        ' Per the argument order in ImportSettingsAsync, this applies every section except the log
        ' source settings.
        ApplyConfigToUi(Configuration, False, True, True, True, True)

        If ConfigFileSpecified Then
            ' A missing file is reported, and the form keeps the defaults with every section
            ' applied.
            If Not CheckFileExists(Configuration.Path) Then
                ApplyConfigToUi(Configuration, True, True, True, True, True)
                AppMetrics.ApplicationStartupFinished()
                MsgBox(String.Format("The Configuration file '{0}' was not found.", Configuration.Path), vbExclamation, My.Application.Info.Title)
            Else

                ' The Catch doesn't rethrow, so the cursor reset after the Try block is always
                ' reached.
                Cursor = Cursors.WaitCursor

                Try
                    Await Configuration.ReadAsync()
                    ApplyConfigToUi(Configuration, True, True, True, True, True)
                    ' As after File > Open: the boxes' TextChanged handlers mark the configuration
                    ' edited, so /EXIT would stop at the save prompt.
                    Configuration.BeenEdited = False
                    AppMetrics.ApplicationStartupFinished()
                    If AutoCreate Then
                        If Configuration.IsVersion4File Then
                            MsgBox("The /CREATE switch was specified on the command line, but the Configuration file specified is a Listen Again 4 file.  This version of Listen Again can only Auto-create Listen Again 5 files (*.la5).",
                                   vbExclamation, My.Application.Info.Title)
                        Else
                            ' If AutoExit is also set, the form closes once this await completes.
                            Await CreateListenAgainAsync(Me, Configuration)
                        End If
                    End If
                    If LaunchedFromPlayback Then
                        'If we were launched from Playback, then this Configuration file is a "scratch" file, so get rid of it...
                        Try
                            ' A failed delete is ignored. The path is still cleared and the
                            ' configuration marked edited, so its content counts as unsaved with
                            ' no file behind it.
                            My.Computer.FileSystem.DeleteFile(Configuration.Path)
                        Catch ex As Exception
                        End Try
                        Configuration.Path = ""
                        Configuration.BeenEdited = True
                    End If
                Catch ex As Exception
                    ' The error text reads the global object's path because Configuration now
                    ' holds a fresh empty object.
                    Configuration = New ListenAgainConfiguration
                    ApplyConfigToUi(Configuration, True, True, True, True, True)
                    ReportError(String.Format("reading the Configuration file '{0}'", Global.GaldeLio.Configuration.Path), ex, False)
                End Try

                Cursor = Cursors.Default

            End If
        End If

        ' This runs whether the file was missing, failed to read or was created. Returning skips
        ' the name-tag menu.
        If AutoExit Then
            Close()
            Return
        End If

        'Set up the name tags...
        With cmsNameTags
            ' SuspendLayout and ResumeLayout bracket the eight additions so the menu lays out
            ' once. Each item's Tag carries a placeholder token, and the first date items show the
            ' culture's short date pattern, such as dd/MM/yyyy for en-GB.
            .SuspendLayout()
            .Items.Add(New System.Windows.Forms.ToolStripMenuItem(String.Format("Current Date {0}", System.Globalization.CultureInfo.CurrentUICulture.DateTimeFormat.ShortDatePattern)) With {.Tag = "<OCP_CURRENTDATE>"})
            .Items.Add(New System.Windows.Forms.ToolStripMenuItem("Current Date dd-MM-yyyy") With {.Tag = "<OCP_CURRENTDATE:dd-MM-yyyy>"})
            .Items.Add(New System.Windows.Forms.ToolStripMenuItem("Current Date ddd dd MMM yyyy") With {.Tag = "<OCP_CURRENTDATE:ddd dd MMM yyyy>"})
            .Items.Add(New System.Windows.Forms.ToolStripMenuItem("Current Date yyyy-MM-dd") With {.Tag = "<OCP_CURRENTDATE:yyyy-MM-dd>"})
            .Items.Add(New System.Windows.Forms.ToolStripMenuItem(String.Format("Air Date {0}", System.Globalization.CultureInfo.CurrentUICulture.DateTimeFormat.ShortDatePattern)) With {.Tag = "<OCP_AIRDATE>"})
            .Items.Add(New System.Windows.Forms.ToolStripMenuItem("Air Date dd-MM-yyyy") With {.Tag = "<OCP_AIRDATE:dd-MM-yyyy>"})
            .Items.Add(New System.Windows.Forms.ToolStripMenuItem("Air Date ddd dd MMM yyyy") With {.Tag = "<OCP_AIRDATE:ddd dd MMM yyyy>"})
            .Items.Add(New System.Windows.Forms.ToolStripMenuItem("Air Date yyyy-MM-dd") With {.Tag = "<OCP_AIRDATE:yyyy-MM-dd>"})
            .ResumeLayout()
        End With

    End Sub

    ''' <summary>
    ''' SelectedIndex is cast straight to PublishDestinationEnum, so the combo's item order must
    ''' match the enum's values.
    ''' </summary>
    Private Async Sub cboPublishType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboPublishType.SelectedIndexChanged

        'Enable / disable the approriate controls for the destination type...
        Configuration.PublishType = CType(Me.cboPublishType.SelectedIndex, ListenAgainConfiguration.PublishDestinationEnum)

        ' For the three named types exactly one panel is visible. Any other value hides all three.
        pnlFTP.Visible = (Configuration.PublishType = ListenAgainConfiguration.PublishDestinationEnum.Ftp)
        pnlFile.Visible = (Configuration.PublishType = ListenAgainConfiguration.PublishDestinationEnum.File)
        pnlMixcloud.Visible = (Configuration.PublishType = ListenAgainConfiguration.PublishDestinationEnum.Mixcloud)

        ' Both path boxes are copied on every change, whichever type is chosen.
        Configuration.FileDestination = txtFileDest.Text
        Configuration.FtpDestination = txtFTPDest.Text
        If Configuration.PublishType = ListenAgainConfiguration.PublishDestinationEnum.Mixcloud Then
            'Make sure that the publishable item is a Mixcloud upload...
            Dim _upload = TryCast(Configuration.PublishableItem, MixcloudUpload)
            ' An existing MixcloudUpload is kept with its name. Any other item is replaced by a
            ' new upload.
            If _upload Is Nothing Then
                _upload = New MixcloudUpload
                Configuration.PublishableItem = _upload
            End If
            '...the authorisation token is correct...
            DirectCast(_mixCloudPublisher.Settings, MixcloudSettings).AccessToken = Configuration.MixcloudAuthToken
            '...we don't auto-create an Audio.Filename editor, 
            _upload.ShowAudioFilenameEditor = False
            '...and we don't validate the audio file.
            _upload.DoAudioFileVerification = False

            'Update the title...
            txtMixcloudTitle.Text = _upload.Name

            'Make sure that the panel reflects the current Mixcloud log-on state...
            Await UpdateMixcloudPanelAsync()

            'Audio format and Cue file creation is not supported for Mixcloud upload at present...
            If Configuration.AudioFormat.Format <> LoggingAudioFormat.FileFormat.AAC Then
                ' Only a non-AAC format is replaced. For example, MP3 becomes AAC stereo 44.1 kHz
                ' 16-bit 128, while an existing AAC format keeps its own settings.
                Configuration.AudioFormat = New LoggingAudioFormat(LoggingAudioFormat.FileFormat.AAC, LoggingAudioFormat.AudioChannels.Stereo, LoggingAudioFormat.AudioFrequency.Audio44_1, LoggingAudioFormat.AudioBitsPerSample.Audio16, LoggingAudioFormat.AudioBitRate.Audio128)
                lblAudioFormat.Text = Configuration.AudioFormat.ToNiceString
            End If
            ' The format controls are locked while Mixcloud is chosen. Leaving Mixcloud re-enables
            ' them, but the AAC format stays.
            lblAudioFormat.Enabled = False
            cmdAudioFormat.Enabled = False
            chkCreateCueFile.Text = "Upload NowPlaying information as Mixcloud track sections."

        Else
            ' The Mixcloud upload, its title included, is dropped, and switching back starts a new
            ' empty upload.
            Configuration.PublishableItem = Nothing

            lblAudioFormat.Enabled = True
            cmdAudioFormat.Enabled = True

            ' Each panel is stretched to 5 pixels above the frame's bottom. For example, a frame
            ' of height 300 and a panel top of 40 give 255. This is recalculated only in this
            ' branch.
            pnlFile.Height = fraDestination.Height - pnlFile.Top - 5
            pnlFTP.Height = fraDestination.Height - pnlFTP.Top - 5
            pnlMixcloud.Height = fraDestination.Height - pnlMixcloud.Top - 5
            chkCreateCueFile.Text = "Create a CUE file for the audio file"

        End If

    End Sub

    ''' <summary>
    ''' The file is read into a separate object, so a failed read leaves the current configuration
    ''' untouched and returns before any section is applied.
    ''' </summary>
    Private Async Sub ImportSettingsAsync()

        Using _dialog As New frmImportSettings
            With _dialog
                .txtFile.Text = Configuration.Path
                If .ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
                    Dim _configFromFile As New ListenAgainConfiguration
                    Try
                        _configFromFile.Path = .txtFile.Text
                        Cursor = Cursors.WaitCursor
                        Await _configFromFile.ReadAsync()
                        Cursor = Cursors.Default
                    Catch ex As Exception
                        Cursor = Cursors.Default
                        ReportError("reading the Listen Again configuration", ex, False)
                        Return
                    End Try
                    ' The dialog's default indexer reports, for each section, whether it was
                    ' selected for import.
                    Dim _logSource As Boolean = _dialog(frmImportSettings.SettingIndexEnum.LogSourceSettings)
                    Dim _startEnd As Boolean = _dialog(frmImportSettings.SettingIndexEnum.StartEndTimeSettings)
                    Dim _audio As Boolean = _dialog(frmImportSettings.SettingIndexEnum.AudioFormatSettings)
                    Dim _destination As Boolean = _dialog(frmImportSettings.SettingIndexEnum.DestinationSettings)
                    Dim _trace As Boolean = _dialog(frmImportSettings.SettingIndexEnum.TraceSettings)
                    ' The selected sections go to the screen first. The assignments below cover
                    ' only the values that screen handlers don't copy back.
                    ApplyConfigToUi(_configFromFile, _logSource, _startEnd, _audio, _destination, _trace)
                    ' The screen's handlers take most values into Configuration; these have no
                    ' handler that does.
                    If _logSource Then
                        Configuration.LogSourceType = _configFromFile.LogSourceType
                        Configuration.LogSource = _configFromFile.LogSource
                        Configuration.LogId = _configFromFile.LogId
                        Configuration.LogName = _configFromFile.LogName
                        Configuration.ClientOverridePath = _configFromFile.ClientOverridePath
                    End If
                    If _startEnd Then
                        Configuration.StartTime = _configFromFile.StartTime
                        Configuration.EndTime = _configFromFile.EndTime
                    End If
                    ' Destination and trace values reach Configuration only through the screen
                    ' handlers triggered by ApplyConfigToUi.
                    If _audio Then Configuration.AudioFormat = _configFromFile.AudioFormat
                    ' This runs after the copies, so the window title reflects the updated
                    ' Configuration.
                    UpdateWindowText(Configuration)
                End If
            End With
        End Using

    End Sub

    ''' <summary>
    ''' The account name comes from the token held in the publisher's settings, which the
    ''' publish-type handler sets just before calling this. Both outcomes update the panel through
    ''' Invoke on the form's thread.
    ''' </summary>
    Private Async Function UpdateMixcloudPanelAsync() As Task

        Using _w As New WaitCursor
            Try
                Dim _accountName As String = Await _mixCloudPublisher.GetAccountNameFromTokenAsync
                Me.Invoke(Sub()
                              ' The constant prefix is followed by the name in single quotes.
                              Me.lblMixcloudAccount.Text = MIXCLOUD_ACCOUNTNAME_TEXT + $"'{_accountName}'."
                              Me.lblMixcloudAccount.Visible = True
                              Me.lblMixcloudAuthRequired.Visible = False
                              Me.cmdMixcloudMore.Enabled = True
                              Me.cmdLoginMixcloud.Text = "Change Account..."
                          End Sub)
            Catch ex As Exception
                ' Any exception clears the stored token, whether it comes from an invalid token or
                ' a failed request, so the panel then asks for a new login.
                Configuration.MixcloudAuthToken = ""
                Me.Invoke(Sub()
                              Me.lblMixcloudAuthRequired.Visible = True
                              Me.lblMixcloudAccount.Visible = False
                              Me.cmdMixcloudMore.Enabled = False
                              Me.cmdLoginMixcloud.Text = "Login to Mixcloud..."
                              Me.cmdLoginMixcloud.Enabled = True
                          End Sub)
            End Try
        End Using
    End Function

End Class
