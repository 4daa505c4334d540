' Runs a tray-based monitor for a set of logs read from a catalogue file. Each catalogue entry's
' connection string is grouped by SQL Server data source into servers inside the shared mInfo,
' which both view controls display. A timer, a file watcher on the catalogue's directory and the
' menus all lead into CheckLogs; that method updates each server's state and raises a notification
' window when the form is hidden and any log is failing. mInfo must exist before any catalogue is
' loaded, and mbChecking keeps checks from overlapping.
Imports GaldeLio.MLCore5
Imports Microsoft.Win32

Public Class frmMain

  ''' <summary>
  ''' Value name under the per-user Windows Run key. Load reads it and the Run At Startup toggle
  ''' writes or deletes it, so both must use the same name.
  ''' </summary>
  Private Const WindowsStartupRegistryName As String = "Myriad Logging Server Monitor"
  ''' <summary>
  ''' Per-user key that holds the ShowBalloonTip flag used by ShowBalloon.
  ''' </summary>
  Private Const LogMonitorRegistryKey As String = "SOFTWARE\GaldeLio\Myriad Logging v5\Log Monitor"

  ''' <summary>
  ''' True while CheckLogs is running. Refresh, Open Catalogue and the timer tick skip starting
  ''' another check while it is set.
  ''' </summary>
  Private mbChecking As Boolean

  ''' <summary>
  ''' The same instance is cleared and refilled on each load or delete, then reassigned to both view
  ''' controls so they pick up the new contents.
  ''' </summary>
  Private mInfo As MonitorInfo

  ''' <summary>
  ''' Its Filename is what the watcher handlers compare event paths against.
  ''' </summary>
  Private mCatalogue As Catalogue
  Private mSyncContext As WindowsFormsSynchronizationContext
  ''' <summary>
  ''' Watches every *.cat file in the catalogue's directory. It is replaced after each successful
  ''' load.
  ''' </summary>
  Private mFileWatcher As IO.FileSystemWatcher

  ''' <summary>
  ''' A user close only minimizes, which makes Resize hide the form into the tray. Other close
  ''' reasons, such as Application.Exit, are not cancelled, so the application can still end.
  ''' </summary>
  Private Sub frmMain_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

    If e.CloseReason = CloseReason.UserClosing Then
      WindowState = FormWindowState.Minimized
      e.Cancel = True
    End If

  End Sub

  Private Sub frmMain_Load(sender As Object, e As System.EventArgs) Handles Me.Load

    Dim m As String = "Reading Run at Startup registry value"
    Append(m, DebugMode.Normal, DebugIndent.None)
    Try
      'The user can choose to run this application at Windows start up.
      'This is stored per user in HKEY_CURRENT_USER\SOFTWARE\Microsoft\Windows\CurrentVersion\Run.
      'When this application is started, the state of the run-at-startup registry value must be reflected in mnuSettingsRunAtStartup.
      Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
      Using key
        Try
          Dim sCurrentValue As String = CStr(key.GetValue(WindowsStartupRegistryName, ""))
          ' Compared case-insensitively. An entry that points at another executable path counts as
          ' not set.
          mnuSettingsRunAtStartup.Checked = sCurrentValue.ToUpper = Application.ExecutablePath.ToUpper
        Catch ex As Exception
          'Do not error if this key does not exist
          mnuSettingsRunAtStartup.Checked = False
        End Try
      End Using
    Catch ex As Exception
      mnuSettingsRunAtStartup.Checked = False
    End Try
    mnuSettingsLoadLastCatalogue.Checked = My.Settings.LoadLastCatalogueFile

    Text = My.Application.Info.Title
    mnuHelpAbout.Text = "About " & My.Application.Info.Title & " ..."

    notifyMain.Text = My.Application.Info.Title
    ' Tray menu. Exit hides and disposes the icon before exiting so the icon is removed from the
    ' tray when the process ends.
    Dim cm As New ContextMenu
    cm.MenuItems.Add(New MenuItem("Open " & My.Application.Info.Title, Sub() RestoreWindow()))
    cm.MenuItems.Add(New MenuItem("Exit", Sub()
                                            notifyMain.Visible = False
                                            notifyMain.Dispose()
                                            Application.Exit()
                                          End Sub))
    notifyMain.ContextMenu = cm

    mSyncContext = DirectCast(System.Threading.SynchronizationContext.Current, WindowsFormsSynchronizationContext)

    ' Must be created before LoadCatalogue, which clears it.
    mInfo = New MonitorInfo

    m = "Checking whether to load last catalogue file"
    Append(m, DebugMode.Normal, DebugIndent.None)

    ' An empty Catalogue keeps mCatalogue non-Nothing when no file is loaded, because the Open
    ' dialog and the watcher handlers read its Filename.
    mCatalogue = New Catalogue
    ' Short-circuits so nothing loads when the setting is off. On a failed load the overload shows
    ' a message first, and then the Open dialog is offered.
    If My.Settings.LoadLastCatalogueFile AndAlso Not LoadCatalogue(My.Settings.LastCatalogueFile, True) Then
      'We failed to load the last saved catalogue from the configuration file.
      'Invoke the File | Open Catalogue dialog:
      mnuOpenCatalogue_Click(mnuOpenCatalogue, EventArgs.Empty)
    End If

    ctlServerView.Update()

    ' Runs the first check at once instead of waiting a full timer interval.
    tmrCheckLogs_Tick(tmrCheckLogs, EventArgs.Empty)

  End Sub

  ''' <summary>
  ''' Watcher events arrive off the UI thread, so each handler queues its work with BeginInvoke.
  ''' Only events for the currently loaded file act, compared case-insensitively. A rename reloads
  ''' from the new path, and the watcher follows it.
  ''' </summary>
  Private Sub CatRenamed(sender As Object, e As System.IO.RenamedEventArgs)

    If String.Compare(mCatalogue.Filename, e.OldFullPath, True) = 0 Then
      BeginInvoke(Sub()
                    LoadCatalogue(e.FullPath, True)
                    tmrCheckLogs_Tick(tmrCheckLogs, EventArgs.Empty)
                  End Sub)
    End If

  End Sub

  ''' <summary>
  ''' Clears the displayed data but keeps mCatalogue, so a later Created event for the same path
  ''' still matches and reloads it.
  ''' </summary>
  Private Sub CatDeleted(sender As Object, e As System.IO.FileSystemEventArgs)

    If String.Compare(mCatalogue.Filename, e.FullPath, True) = 0 Then
      BeginInvoke(Sub()
                    mInfo.Clear()
                    ctlDetailView.Info = mInfo
                    ctlServerView.Info = mInfo
                  End Sub)
    End If

  End Sub

  ''' <summary>
  ''' The file has reappeared at the loaded path, so it is reloaded and the logs are checked again.
  ''' </summary>
  Private Sub CatCreated(sender As Object, e As System.IO.FileSystemEventArgs)

    If String.Compare(mCatalogue.Filename, e.FullPath, True) = 0 Then
      BeginInvoke(Sub()
                    'Probably the simplest approach right here is to just re-load the Catalogue data.
                    LoadCatalogue(mCatalogue.Filename, True)
                    tmrCheckLogs_Tick(tmrCheckLogs, EventArgs.Empty)
                  End Sub)
    End If

  End Sub

  ''' <summary>
  ''' A single save can raise more than one Changed event, and each one queues a full reload and
  ''' check.
  ''' </summary>
  Private Sub CatChanged(sender As Object, e As System.IO.FileSystemEventArgs)

    If String.Compare(mCatalogue.Filename, e.FullPath, True) = 0 Then
      'The Catalogue content has changed.
      BeginInvoke(Sub()
                    'Re-load the data from the Catalogue.
                    LoadCatalogue(mCatalogue.Filename, True)
                    'Re-check the logs:
                    tmrCheckLogs_Tick(tmrCheckLogs, EventArgs.Empty)
                  End Sub)
    End If

  End Sub

  ''' <summary>
  ''' Wait for the next change to the Catalogue File
  ''' </summary>
  Private Sub WaitForCatFile()

    BeginInvoke(Sub()
                  mFileWatcher.WaitForChanged(IO.WatcherChangeTypes.All)
                End Sub)

  End Sub

  ''' <summary>
  ''' If the file is missing, the fallback searches each ready fixed drive for the default
  ''' catalogue. A found file that loads but has no items is passed over and the search continues.
  ''' The result reflects the last file that existed, so an empty default can still be returned as
  ''' True when no later drive has one.
  ''' </summary>
  Private Function LoadCatalogue(catFile As String, showDialogOnFailure As Boolean) As Boolean

    Dim bRet As Boolean
    If CheckFileExists(catFile) Then
      bRet = LoadCatalogue(catFile)
    Else
      'The catalogue was not found at the given location.
      'Look for the default catalogue on each fixed drive:
      Dim lstDrives As New List(Of IO.DriveInfo)
      ' Drives are collected first, keeping only fixed drives that are ready so no unready drive
      ' is probed.
      For Each cDrive As IO.DriveInfo In My.Computer.FileSystem.Drives
        If cDrive.DriveType = IO.DriveType.Fixed AndAlso cDrive.IsReady Then
          lstDrives.Add(cDrive)
        End If
      Next
      For Each cDrive In lstDrives
        ' The same fixed folder and file name are tried under each drive root, in drive
        ' enumeration order.
        Dim sDriveCatFile As String = IO.Path.Combine(cDrive.RootDirectory.FullName, "MyriadLoggingCatalogue", "MyriadLogging5DefaultCatalogue.cat")
        If CheckFileExists(sDriveCatFile) Then
          catFile = sDriveCatFile
          bRet = LoadCatalogue(catFile)
          If bRet Then
            If mCatalogue.Items.Count = 0 Then
              'This is not what we want - the catalogue is present but contains no information.
              Continue For
            Else
              Exit For
            End If
          End If
        End If
      Next
    End If

    ' The watcher is set on catFile, which may be a fallback path rather than the one requested.
    ' The failure message also shows catFile as it ended up.
    If bRet Then
      ctlServerView.Update()
      InitialiseCatalogueFileWatcher(catFile)
    ElseIf showDialogOnFailure Then
      MsgBox(String.Format("The last used Catalogue '{0}' could not be loaded.", catFile), MsgBoxStyle.Exclamation, My.Application.Info.Title)
    End If
    Return bRet

  End Function

  ''' <summary>
  ''' If the parent path cannot be found, the existing watcher is left as it is. The old watcher's
  ''' handlers are detached and the watcher is disposed before it is replaced, so one watcher's
  ''' events reach the handlers.
  ''' </summary>
  Private Sub InitialiseCatalogueFileWatcher(catFile As String)

    Dim catalogueDirectory As String = ""
    Try
      catalogueDirectory = My.Computer.FileSystem.GetParentPath(catFile)
    Catch ex As Exception
      'Be bold and try again next time:
    End Try
    If Not String.IsNullOrWhiteSpace(catalogueDirectory) Then
      'The catalogue file is contained in a directory.
      If mFileWatcher IsNot Nothing Then
        RemoveHandler mFileWatcher.Changed, AddressOf CatChanged
        RemoveHandler mFileWatcher.Created, AddressOf CatCreated
        RemoveHandler mFileWatcher.Deleted, AddressOf CatDeleted
        RemoveHandler mFileWatcher.Renamed, AddressOf CatRenamed
        mFileWatcher.Dispose()
      End If
      mFileWatcher = New IO.FileSystemWatcher(catalogueDirectory, "*.cat")
      mFileWatcher.EnableRaisingEvents = True
      AddHandler mFileWatcher.Changed, AddressOf CatChanged
      AddHandler mFileWatcher.Created, AddressOf CatCreated
      AddHandler mFileWatcher.Deleted, AddressOf CatDeleted
      AddHandler mFileWatcher.Renamed, AddressOf CatRenamed
    End If

  End Sub

  ''' <summary>
  ''' Restore the main (monitor) form window from notification mode.
  ''' Remove any open notification windows.
  ''' </summary>
  Public Sub RestoreWindow()

    ' Queued through BeginInvoke, so it can be called from the tray menu, a balloon click, a left
    ' click or a notification window on any thread.
    EnterMethod()

    BeginInvoke(Sub()

                  ' ToList takes a copy, because disposing a form removes it from OpenForms while
                  ' the loop is running.
                  Dim lstForms As List(Of frmNotificationWindow) = My.Application.OpenForms.OfType(Of frmNotificationWindow).ToList
                  For iForm As Integer = lstForms.Count - 1 To 0 Step -1
                    lstForms(iForm).Hide()
                    lstForms(iForm).Dispose()
                  Next

                  Visible = True
                  WindowState = FormWindowState.Normal
                  ' Forces the tray-icon visibility to match the now-visible form.
                  frmMain_Resize(Me, EventArgs.Empty)

                End Sub)

    ExitMethod()

  End Sub

  ''' <summary>
  ''' Tell the user once that the application keeps running in the System Tray
  ''' </summary>
  Private Sub ShowBalloon()

    ' CreateSubKey opens the key or creates it. A missing value defaults to 1. Val turns any
    ' stored text into a number, so non-numeric text reads as 0 and suppresses the tip.
    EnterMethod()

    Dim regKey As RegistryKey = My.Computer.Registry.CurrentUser.CreateSubKey(LogMonitorRegistryKey, RegistryKeyPermissionCheck.ReadWriteSubTree)
    Dim showTip As Integer = 1
    If regKey IsNot Nothing Then
      showTip = CInt(Val(regKey.GetValue("ShowBalloonTip", 1)))
    End If
    If showTip <> 0 Then
      notifyMain.BalloonTipTitle = My.Application.Info.Title
      notifyMain.BalloonTipText = "The application will continue to run while in the System Tray.  Click the application icon to restore it."
      notifyMain.BalloonTipIcon = ToolTipIcon.Info
      notifyMain.ShowBalloonTip(10000)
    End If
    ' After the tip has been shown once, the flag is set to 0 so later minimizes stay silent.
    If regKey IsNot Nothing Then
      If showTip <> 0 Then
        regKey.SetValue("ShowBalloonTip", 0)
      End If
      regKey.Close()
    Else
      If showTip <> 0 Then
        My.Computer.Registry.CurrentUser.SetValue(LogMonitorRegistryKey & "\ShowBalloonTip", 0)
      End If
    End If

    ExitMethod()

  End Sub

  ''' <summary>
  ''' If Read fails, the method returns before mInfo and the views are touched. Otherwise each log
  ''' is grouped under the server whose instance name matches its DataSource, trimmed and
  ''' upper-cased. For example, "db1\x" and " DB1\X" share one server, which keeps the first
  ''' spelling as its InstanceName.
  ''' </summary>
  Private Function LoadCatalogue(ByRef catalogueFile As String) As Boolean

    EnterMethod()
    mCatalogue = New Catalogue
    If Not mCatalogue.Read(catalogueFile) Then
      ExitMethod("Failed to read catalogue")
      Return False
    End If

    'Dismiss any existing data.

    mInfo.Clear()

    Dim cServer As LoggingServer = Nothing  'The server to which a log is added.  Nothing solely during the first operation
    For Each cLog In mCatalogue.Items
      'Scan catalogue data and add each log to the appropriate server:

      Dim cBuilder As New SqlClient.SqlConnectionStringBuilder(cLog.ConnectionStr)

      Dim bServerFnd As Boolean = False
      For Each cS In mInfo.Servers

        If cS.InstanceName.ToUpper.Trim = cBuilder.DataSource.ToUpper.Trim Then
          cServer = cS
          bServerFnd = True
          Exit For
        End If

      Next

      If Not bServerFnd Then
        'A new server.
        cServer = New LoggingServer
        cServer.InstanceName = cBuilder.DataSource
        mInfo.Servers.Add(cServer)
      End If

      'Make the SQL connection entry for this Log:

      Dim cLogInfo As New LogStateInfo With {.Log = New LogConnectionInfo(cLog.ID, cLog.Name, cLog.ConnectionStr)}

      cServer.Logs.Add(cLogInfo)

    Next

    ' Reassigning Info makes both views rebuild from the refilled data.
    ctlServerView.Info = mInfo
    ctlDetailView.Info = mInfo

    'Remember the Catalogue file for next time:
    My.Settings.LastCatalogueFile = catalogueFile
    ' Saved at once so the next start, when Load Last Catalogue is enabled, opens this file.
    My.Settings.Save()

    Me.Text = String.Concat(My.Application.Info.Title, " - [", catalogueFile, "]")

    ExitMethod()

    Return True

  End Function

  ''' <summary>
  ''' Minimizing hides the form into the tray. The last line then keeps the tray icon shown exactly
  ''' when the form is hidden.
  ''' </summary>
  Private Sub frmMain_Resize(sender As Object, e As EventArgs) Handles Me.Resize

    If WindowState = FormWindowState.Minimized Then

      ' The form is minimized. Do not display it. 
      Me.Visible = False
      notifyMain.Visible = True
      ShowBalloon()

    End If

    notifyMain.Visible = Not Me.Visible

  End Sub

  Private Sub notifyMain_BalloonTipClicked(sender As Object, e As EventArgs) Handles notifyMain.BalloonTipClicked

    RestoreWindow()

  End Sub

  Private Sub notifyMain_MouseUp(sender As Object, e As MouseEventArgs) Handles notifyMain.MouseUp

    ' A left click restores the window. A right click keeps the icon visible while its ContextMenu
    ' opens.
    If e.Button = MouseButtons.Left Then

      RestoreWindow()

    ElseIf e.Button = MouseButtons.Right Then

      notifyMain.Visible = True

    End If

  End Sub

  Private Sub mnuFileExit_Click(sender As Object, e As EventArgs) Handles mnuFileExit.Click

    ' The resulting close reason is not UserClosing, so FormClosing lets the form close.
    Application.Exit()

  End Sub

  ''' <summary>
  ''' Toggle whether this application should run at startup
  ''' </summary>
  Private Sub mnuSettingsRunAtStartup_Click(sender As Object, e As EventArgs) Handles mnuSettingsRunAtStartup.Click

    EnterMethod()
    ' The check state is toggled first and then the Run key is made to match it.
    mnuSettingsRunAtStartup.Checked = Not mnuSettingsRunAtStartup.Checked
    Try
      Using key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
        If mnuSettingsRunAtStartup.Checked Then
          key.SetValue(WindowsStartupRegistryName, Application.ExecutablePath)
        Else
          Try
            ' DeleteValue throws when the value is absent. Swallowing that lets unchecking succeed
            ' when no entry exists.
            key.DeleteValue(WindowsStartupRegistryName)
          Catch ex As Exception
          End Try
        End If
      End Using
    Catch ex As Exception
      ReportError("saving the Run At Startup setting to the Registry", ex, False)
    End Try

    ExitMethod()

  End Sub

  ''' <summary>
  ''' Toggle whether to load the most recent catalogue on application load
  ''' </summary>
  Private Sub mnuSettingsLoadLastCatalogue_Click(sender As Object, e As EventArgs) Handles mnuSettingsLoadLastCatalogue.Click

    Me.mnuSettingsLoadLastCatalogue.Checked = Not Me.mnuSettingsLoadLastCatalogue.Checked
    ' Saved at once so the choice holds even if the application ends abnormally.
    My.Settings.LoadLastCatalogueFile = Me.mnuSettingsLoadLastCatalogue.Checked
    My.Settings.Save()

  End Sub

  Private Sub mnuHelpAbout_Click(sender As Object, e As EventArgs) Handles mnuHelpAbout.Click

    Using aboutForm As New frmAbout
      aboutForm.Icon = Me.Icon
      aboutForm.ShowDialog(Me)
    End Using

  End Sub

  Public Sub New()

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.

    Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)

  End Sub

  Private Sub mnuFileRefresh_Click(sender As Object, e As EventArgs) Handles mnuFileRefresh.Click

    ' Skipped while a check is running. The timer restarts its own cycle afterwards.
    If Not mbChecking Then
      tmrCheckLogs_Tick(tmrCheckLogs, EventArgs.Empty)
    End If

  End Sub

  Private Async Sub mnuOpenCatalogue_Click(sender As Object, e As EventArgs) Handles mnuOpenCatalogue.Click

    EnterMethod()
    Using catalogueDialog As New OpenFileDialog

      With catalogueDialog
        .AddExtension = True
        .CheckFileExists = True
        .CheckPathExists = True
        .DefaultExt = ".cat"
        ' The dialog starts at the current catalogue's folder and name when that file exists.
        ' Otherwise it starts with a *.cat pattern.
        If Not CheckFileExists(mCatalogue?.Filename) Then
          .FileName = "*.cat"
        Else
          .InitialDirectory = System.IO.Path.GetDirectoryName(mCatalogue.Filename)
          .FileName = System.IO.Path.GetFileName(mCatalogue.Filename)
        End If
        .Filter = "Myriad Logging 5 Catalogue Files (*.cat)|*.cat|All Files (*.*)|*.*"
        .FilterIndex = 0
        .Multiselect = False
        .ReadOnlyChecked = False
      End With

      If catalogueDialog.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
        ' The one-argument overload has no drive fallback and shows no message, so the message is
        ' shown here.
        If Not LoadCatalogue(catalogueDialog.FileName) Then
          MsgBox("The Catalogue file could not be read.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
          Return
        Else
          InitialiseCatalogueFileWatcher(catalogueDialog.FileName)
          Refresh()
          ' Checks immediately without waiting for the timer. mbChecking makes any tick that fires
          ' meanwhile return at once.
          If Not mbChecking Then Await CheckLogs()
        End If
      End If

    End Using
    ExitMethod()

  End Sub

  ''' <summary>
  ''' The Server controls are listed on the UI thread before the background task starts, and all UI
  ''' work inside it goes through synchronous Invoke. A log is failing when its state is anything
  ''' other than Ok, Stopped or Deleted. A failure on one server is logged and the loop moves on to
  ''' the next.
  ''' </summary>
  Private Async Function CheckLogs() As Task
    Dim lstServers As List(Of Server) = ctlDetailView.Controls.OfType(Of Server).ToList
    mbChecking = True
    ' An async lambda passed to Task.Run is unwrapped, so this await lasts until every server has
    ' been checked.
    Await Task.Run(Async Function()
                     EnterMethod()
                     Invoke(Sub()
                              Me.Cursor = Cursors.WaitCursor
                              lblStatus.Text = "Checking logs..."
                            End Sub)
                     Dim tLastError As String = ""
                     Try

                       Dim iLogsInError As Integer
                       Dim iTotalLogsInError As Integer = 0
                       For Each cServer As Server In lstServers
                         'Periodically update the status of each Log:
                         iLogsInError = 0
                         Try
                         Await cServer.CheckLogs()
                         ' Invoke is synchronous, so iLogsInError is complete before the next
                         ' Invoke reads it.
                         Invoke(Sub()
                         For Each cItem As Log In cServer.pnlLogs.Controls.OfType(Of Log)
                           If Not cItem.State = Log.StateEnum.Ok AndAlso
                            Not cItem.State = Log.StateEnum.Stopped AndAlso
                            Not cItem.State = Log.StateEnum.Deleted Then
                             iLogsInError += 1
                             iTotalLogsInError += 1
                             tLastError = cItem.LogInfo.Log.LogName
                           End If
                         Next
                                End Sub)
                         Invoke(Sub()
                                  ' Zero failures gives AllOkay, which also covers a server with
                                  ' no logs. Failures equal to the log count give AllFailed. For
                                  ' example, 1 failing out of 3 gives SomeOkay.
                                  If iLogsInError = 0 Then
                                    'Set the server state to okay!
                                    cServer.State = Server.StateEnum.AllOkay
                                  ElseIf iLogsInError = cServer.pnlLogs.Controls.OfType(Of Log).Count Then
                                    cServer.State = Server.StateEnum.AllFailed
                                  Else
                                    cServer.State = Server.StateEnum.SomeOkay
                                  End If
                                  For Each cServerState In Me.ctlServerView.Controls.OfType(Of Server)
                                    ' The matching control in the server view is found by
                                    ' reference to the same ServerInfo, and the state is copied to
                                    ' it.
                                    If cServerState.ServerInfo Is cServer.ServerInfo Then
                                      cServerState.State = cServer.State
                                      'Found and updated UI.
                                      Exit For
                                    End If
                                  Next
                                End Sub)
                         Catch ex As Exception
                           Append(String.Format("Failed to check server: {0}", ex.Message), DebugMode.Normal, DebugIndent.None)
                         End Try
                       Next
                       Invoke(Sub()
                       ' Notifications appear only while the form is hidden. An open notification
                       ' window is reused and updated, and only a new one fades in.
                       If iTotalLogsInError > 0 AndAlso Not Visible Then
                         'Form is hidden.  Show the notification window to notify the user.
                         Dim bFormOpen As Boolean = My.Application.OpenForms.OfType(Of frmNotificationWindow).Count <> 0
                         Dim cForm As frmNotificationWindow
                         If bFormOpen Then
                           cForm = My.Application.OpenForms.OfType(Of frmNotificationWindow).ElementAt(0)
                         Else
                           cForm = New frmNotificationWindow
                         End If
                         cForm.MonitorForm = Me
                         cForm.Title = "Myriad Logging Monitor"
                         cForm.TimeUtc = Now.ToUniversalTime
                         If iTotalLogsInError = 1 Then
                           ' With one failing log its name is shown. tLastError holds the last
                           ' failing log name found.
                           cForm.Description = String.Format("The Log {0} has a problem.", tLastError)
                         Else
                           cForm.Description = String.Format("{0} monitored Logs have a problem.", iTotalLogsInError)
                         End If
                         ' The window is placed in the bottom-right corner of the primary screen
                         ' with a 10-pixel margin, plus 32 more pixels above the bottom edge.
                         cForm.Top = Screen.PrimaryScreen.Bounds.Height - cForm.Height - 32 - 10
                         cForm.Left = Screen.PrimaryScreen.Bounds.Width - cForm.Width - 10
                         cForm.TopMost = True
                         If Not bFormOpen Then
                           Invoke(Sub() cForm.FadeIn())
                         End If
                       End If
                              End Sub)
                     Catch ex As Exception
                     End Try
                     Invoke(Sub()
                              lblStatus.Text = "Ready"
                              Me.Cursor = Cursors.Default
                            End Sub)
                     ExitMethod()
                   End Function)
    ' Cleared only after the whole background check, including its UI updates, has finished.
    mbChecking = False
  End Function

  Private Async Sub tmrCheckLogs_Tick(sender As Object, e As EventArgs) Handles tmrCheckLogs.Tick

    If mbChecking Then Return
    ' The timer is stopped during the check so ticks cannot pile up and the next interval counts
    ' from when this check ends.
    tmrCheckLogs.Stop()
    Await CheckLogs()
    tmrCheckLogs.Start()

  End Sub

End Class
