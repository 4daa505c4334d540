' Handles timer-driven and startup work for the main form, plus a few UI helpers: resetting the
' day view, building option tree nodes, finishing quick exports, and opening logs. Most paths go
' through the shared view model mView, which loads days, logs, events and EPG data. Startup picks
' a log from the last-used settings, the catalogue, or the chooser window, in that order. A
' recurring timer refreshes the available time range and events about once a minute. Log details
' and the last source type are kept in My.Settings.
Imports System.Data.SqlClient

Partial Public Class frmMain
    Inherits Form
    Implements IMessageFilter

    ''' <summary>
    ''' Compared against My.Settings.LastSourceType to choose the wording of the "no valid Logs"
    ''' message.
    ''' </summary>
    Public Enum LastSourceTypeEnum As Integer
        Catalogue = 0
        SQLServerDirect = 1
    End Enum

    ''' <summary>
    ''' FixCursorTime is cleared only while LoadDay runs, then set to True again whatever it was
    ''' before. After that the hour bar bitmap is rebuilt and repainted so it matches the reloaded
    ''' day.
    ''' </summary>
    Private Async Sub ResetButtonClickAsync()
        mView.FixCursorTime = False

        Await mView.LoadDay(False, True, False, False)

        mView.FixCursorTime = True

        ctlHourBar.CreateBitmap()
        ctlHourBar.Refresh()
    End Sub

    ''' <summary>
    ''' Holds only the LoggingEvent objects whose nodes were created with addToList set to True.
    ''' </summary>
    Private ReadOnly LogEvents As New List(Of LoggingEvent)

    ''' <summary>
    ''' Wraps a new LoggingEvent in a tree node, with the event as the Tag and the description shown
    ''' after a leading space. The node is added to the tree root when parentNode is Nothing,
    ''' otherwise under the parent. It is returned so callers can nest children beneath it.
    ''' </summary>
    Private Function AddOptionsQuickAccess(tree As TreeView, parentNode As TreeNode, iType As Integer, iSubType As Integer, Description As String, addToList As Boolean) As TreeNode
        Dim obj As New LoggingEvent With {.Type = iType, .SubType = iSubType, .Description = Description}
        Dim ret As New TreeNode With {.Text = " " & obj.Description, .Tag = obj}
        If addToList Then
            LogEvents.Add(obj)
        End If
        If parentNode Is Nothing Then
            tree.Nodes.Add(ret)
        Else
            parentNode.Nodes.Add(ret)
        End If
        ret.Checked = True
        ret.Expand()

        Return ret
    End Function

    ''' <summary>
    ''' Runs when a quick export finishes. It records a metrics event, detaches the completion
    ''' handler, releases the output name, and may start the next queued export.
    ''' </summary>
    Private Sub HandleQuickExportCompleted(sender As Object)
        Dim m As QuickExportItem = CType(sender, QuickExportItem)

        Dim param As New Dictionary(Of String, Double)
        param.Add("audioFormat", CType(m.DestinationFormat.Format, Integer))
        param.Add("audioChannels", CType(m.DestinationFormat.Channels, Integer))
        param.Add("audioFrequency", CType(m.DestinationFormat.Frequency, Integer))
        ' The bit rate is only reported for MP3 output. Enum values are cast to Integer and then
        ' widened to Double.
        If m.DestinationFormat.Format = MLCore5.LoggingAudioFormat.FileFormat.MP3 Then
            param.Add("audioBitRate", CType(m.DestinationFormat.BitRate, Integer))
        End If
        param.Add("compiledDuration", m.TimeCompiled.TotalMilliseconds)
        CType(_FormWatcher, Common5.Metrics.ObjectWatcher).TrackEvent("QuickExport", Nothing, param)

        RemoveHandler m.Completed, AddressOf QuickExportCompleted
        ' Names are tracked as lowercase file names without a folder, so "C:\Out\Clip.MP3" is
        ' removed as "clip.mp3".
        QuickExportManager.Filenames.Remove(New IO.FileInfo(m.OutputFilename).Name.ToLower)
        ' Example: MaxQuickExports is 2 and one item is still exporting, so 1 < 2 and the first
        ' Queued item in control order starts. At most one item is started per completion.
        If (From q In pnlQuickExport.Controls.OfType(Of QuickExportItem) Where q.Status = QuickExportItem.StatusEnum.Converting Or q.Status = QuickExportItem.StatusEnum.Exporting).Count < My.Settings.MaxQuickExports Then
            Dim qp As QuickExportItem = (From q In pnlQuickExport.Controls.OfType(Of QuickExportItem) Where q.Status = QuickExportItem.StatusEnum.Queued).FirstOrDefault
            If qp IsNot Nothing Then
                qp.RunQuickExport()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stopping the timer keeps ticks from overlapping while the awaits run. Finally restarts it
    ''' even after an exception, which is only logged.
    ''' </summary>
    Private Async Sub EventTimerTick(sender As Object, e As EventArgs)
        DebugMode.Normal.EnterMethod2("")
        mEventTimer.Stop()
        Try
            Dim d As Double = Val(mEventTimer.Tag)
            Dim time As DateTime = Now
            ' The Tag holds the minute of the last refresh. Example: Tag is 14 and the time is
            ' 10:15:31, so the refresh runs and Tag becomes 15. At 10:15:50 the tick is skipped.
            ' So the refresh happens at most once per minute, in that minute's second half.
            If d <> time.Minute AndAlso Now.Second >= 30 Then
                If mView IsNot Nothing Then
                    If mView.CurrentLog IsNot Nothing Then
                        ' This connection exists only for GetFirstAndLastAvailableTimes, and Using
                        ' closes it afterwards.
                        Using con As New SqlConnection(mView.CurrentLog.SQLConnection)
                            con.Open()
                            mView.GetFirstAndLastAvailableTimes(con)
                        End Using
                    End If
                    Await mView.GetEvents()
                    Await mView.GetEpg()
                    ctlTimeView.Redraw(True)
                End If
                mEventTimer.Tag = Now.Minute
            End If
        Catch ex As Exception
            DebugMode.Normal.AppendException(ex)
        Finally
            mEventTimer.Start()
        End Try
        DebugMode.Normal.ExitMethod2("")
    End Sub

    ''' <summary>
    ''' A one-shot startup tick: it stops its own timer and never restarts it.
    ''' </summary>
    Private Async Sub tmrOpenServerWindow_Tick(sender As Object, e As EventArgs) Handles tmrOpenLogChooserWindow.Tick
        tmrOpenLogChooserWindow.Stop()

        Dim errorMessage As String = String.Empty

        Dim result As UIViewModel.LoadLastUsedLogsResultEnum
        ' The last-used source is only consulted when the server can be changed. Otherwise the
        ' catalogue is loaded, using ForceCatalogueFile.
        If mView.CanChangeLoggingServer Then
            ' We can change the logging server, so make sure the last used logs exist.
            result = Await LoadLogsFromLastUsedSource()
        Else
            result = Await mView.LoadLogsFromCatalogue(mView.ForceCatalogueFile)
        End If

        ' OK and NoCatalogueFile leave errorMessage empty, so no message box appears for them.
        Select Case result
            Case UIViewModel.LoadLastUsedLogsResultEnum.CatalogueFileNotFound
                errorMessage = String.Format("The Catalogue file '{0}' was not found.", My.Settings.CatalogueFile)
            Case UIViewModel.LoadLastUsedLogsResultEnum.LoadCatalogueError
                errorMessage = String.Format("The Catalogue file '{0}' was found, but could not be read.", My.Settings.CatalogueFile)
            Case UIViewModel.LoadLastUsedLogsResultEnum.LoadDatabaseError
                errorMessage = String.Format("The database connection of '{0}' could not be read.", My.Settings.SQLConnection)
            Case UIViewModel.LoadLastUsedLogsResultEnum.NoLogsFound
                If My.Settings.LastSourceType = LastSourceTypeEnum.Catalogue Then
                    errorMessage = String.Format("The Catalogue file '{0}' was found, but does not contain any valid Logs.", My.Settings.CatalogueFile)
                Else
                    errorMessage = String.Format("The database connection of '{0}' is valid, but does not contain any valid Logs.", My.Settings.SQLConnection)
                End If
            Case UIViewModel.LoadLastUsedLogsResultEnum.OK
            Case UIViewModel.LoadLastUsedLogsResultEnum.NoCatalogueFile
        End Select

        ' See if we want to show Log Chooser, or load a Log.
        Dim showServerWindow As Boolean = False
        Dim onlyOneLog As MLCore5.LogConnectionInfo = Nothing

        ' Any result with a nonzero numeric value takes this branch.
        If CInt(result) <> 0 Then
            If Not String.IsNullOrWhiteSpace(errorMessage) Then
                ' A error message was raised, show the user what's gone wrong.
                Using owner As New Form With {.TopMost = True}
                    MessageBox.Show(owner, errorMessage, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End Using
            End If

            ' When the server is fixed there is no chooser, so nothing is loaded after a failure.
            If Not mView.CanChangeLoggingServer Then
                Exit Sub
            End If

            ' Yes, so show the treeview.
            onlyOneLog = OpenLogChooserWindow()
            showServerWindow = True

        ElseIf mView.CanChangeLoggingServer Then
            ' Val turns a missing or non-numeric LastOpenLogId into 0. That fails the DatabaseID >
            ' 0 test below, so the first AvailableLogs entry is loaded instead.
            onlyOneLog = New MLCore5.LogConnectionInfo
            With onlyOneLog
                .DatabaseID = CInt(Val(My.Settings.LastOpenLogId))
                .GUID = My.Settings.LastOpenLogGuid
                .LogName = My.Settings.LastOpenLogName
                .SQLConnection = My.Settings.LastOpenLogConnection
            End With
        End If

        ' Do we have a Catalogue file to read?
        If onlyOneLog IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(My.Settings.CatalogueFile) Then
            ' Yes, is this a Log we already have open from the Catalogue list?
            Dim cat = New MLCore5.Catalogue
            ' A catalogue entry matches on the same server DataSource and the same log ID. If
            ' several entries match, the last one's ClientOverridePath wins.
            cat.Read(My.Settings.CatalogueFile)
            Dim logDb As New SqlClient.SqlConnectionStringBuilder(onlyOneLog.SQLConnection)
            For Each c In cat.Items
                Dim db As New SqlClient.SqlConnectionStringBuilder(c.ConnectionStr)
                If db.DataSource = logDb.DataSource AndAlso c.ID = onlyOneLog.DatabaseID Then
                    ' Yes, so copy any local Path in.
                    onlyOneLog.ClientOverridePath = c.ClientOverridePath
                End If
            Next
        End If

        ' The loading panel is shown only while LoadLog runs. The failure text depends on whether
        ' the log came from the chooser or from the last-used settings.
        If onlyOneLog IsNot Nothing AndAlso onlyOneLog.DatabaseID > 0 Then
            ShowLoadingLogsPanel(True)
            Dim loaded As Boolean = Await mView.LoadLog(onlyOneLog)
            ShowLoadingLogsPanel(False)
            If Not loaded Then
                If showServerWindow Then
                    ReportError(String.Format("opening the selected Log '{0}'", onlyOneLog.LogName),
                                mView.LastError, False)
                Else
                    ReportError(String.Format("opening the last used Log '{0}'", onlyOneLog.LogName),
                                mView.LastError, False)
                End If
            End If

        ElseIf mView.AvailableLogs.Count > 0 Then
            ' There is no single Log to open, so load the first in AvailableLogs as a best guess.
            ShowLoadingLogsPanel(True)
            ' The Boolean returned by LoadLog is not checked here, so a failure produces no
            ' message.
            Await mView.LoadLog(mView.AvailableLogs(0))
            ShowLoadingLogsPanel(False)
        End If
    End Sub

    ''' <summary>
    ''' Clicks from senders that are not a ButtonDropDown carrying an MruLog are ignored. The log is
    ''' rebuilt from the MruLog fields without a GUID, and no loading panel is shown.
    ''' </summary>
    Private Async Sub mRibbon_MruButtonClicked(sender As Object, e As EventArgs) Handles mRibbon.MruButtonClicked
        Dim b As DevComponents.WpfRibbon.ButtonDropDown = TryCast(sender, DevComponents.WpfRibbon.ButtonDropDown)
        If b Is Nothing Then
            Exit Sub
        End If
        Dim log As MruLog = TryCast(b.DataContext, MruLog)
        If log Is Nothing Then
            Exit Sub
        End If

        Dim l As New MLCore5.LogConnectionInfo
        l.DatabaseID = log.ID
        l.Description = log.Description
        l.LogName = log.Name
        l.SQLConnection = log.SqlConnection
        l.ClientOverridePath = log.ClientOverridePath

        Await mView.LoadLog(l)

    End Sub

End Class
