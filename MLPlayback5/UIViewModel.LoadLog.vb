' Opens a log stored in a SQL Server database and makes it the active log of the playback view
' model. LoadLog first asks before discarding Compilation items and stops playback if it is
' running. On one connection it then reads the log's name, share path, stream type, description
' and a series of per-log feature flags into the LogConnectionInfo and the view model's fields.
' The filled info becomes mCurrentLog, the player is pointed at the connection, log ID and root
' directory, and the last-open settings are saved. On success playback resumes if it was playing
' and the log moves to the head of the recent-logs list; on any exception the log is marked closed
' and the message is kept in _LastError.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Windows.Threading
Imports Prism.Commands
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Databases
Imports GaldeLio.MLCore5

Partial Public Class UIViewModel
    Inherits ViewModel.ViewModelBase


    ''' <summary>
    ''' Returns True only when the log was opened, and False when the user declines to discard
    ''' Compilation items or when any step in the Try block throws. The passed info is changed in
    ''' place: its name, root directory, type and description are filled in.
    ''' </summary>
    Public Async Function LoadLog(info As LogConnectionInfo) As Task(Of Boolean)
        Dim oldPlayState As PlayStateEnum
        Dim result As Boolean

        BRDebug.EnterMethod2(DebugMode.Normal, "")

        ' Answering No leaves the open log and the Compilation items untouched and returns
        ' False, so the caller can tell the load was declined.
        If CompilationHasItems Then
            Dim userResponse As MsgBoxResult
            userResponse = MsgBox($"The current Compilation list is not empty.{Environment.NewLine}{Environment.NewLine}Do you want to discard the current Compilation items ?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, My.Application.Info.Title)
            Select Case userResponse
                Case MsgBoxResult.Yes
                    ' Continue
                Case MsgBoxResult.No
                    Return False
            End Select
        End If

        ' The play state is captured before stopping, so playback can be restarted after loading
        ' even though Stop changes PlayState.
        oldPlayState = PlayState
        If PlayState = PlayStateEnum.Playing Then
            [Stop]()
        End If

        ' Lets pending UI messages from the stop run before the segments are cleared.
        My.Application.DoEvents()
        _Segments.Clear()

        ' Captured before this load sets IsLogOpen; the view jumps to the latest available time
        ' only when no log was open beforehand.
        Dim openLogWasOpen As Boolean = IsLogOpen

        Try
            Using connection As New SqlConnection(info.SQLConnection)
                Dim sql As String

                Await connection.OpenAsync()

                ' A supplied LogName skips the name lookup, and a blank or whitespace name is
                ' fetched from the Log table by DatabaseID. If no row matches, LogName keeps its
                ' earlier value.
                If Not String.IsNullOrWhiteSpace(info.LogName) Then GoTo skipGetLogName

                Using command As New SqlCommand("SELECT [Name] FROM [Log] WHERE ID = " & info.DatabaseID, connection)
                    Using reader As SqlDataReader = Await command.ExecuteReaderAsync
                        If Await reader.ReadAsync Then
                            ' Appending "" turns a DBNull value into an empty string rather than
                            ' failing the conversion.
                            info.LogName = reader("Name") & ""
                        End If
                    End Using
                End Using
skipGetLogName:

                sql = "SELECT [StreamType],[SharePath] FROM [Log] WHERE ID = " & info.DatabaseID
                Dim networkPathRoot As SqlParameter = Nothing

                Using command As New SqlCommand(sql, connection)

                    Dim pathRoot As String

                    ' Read on the same connection before the reader below is opened.
                    pathRoot = DatabaseFn.ReadSettingFromDatabase(connection, "Playback.NetworkPathRoot", "", False)

                    Using reader As SqlDataReader = Await command.ExecuteReaderAsync
                        If Await reader.ReadAsync Then

                            ' For example, root "server\share" becomes "server\share\", so
                            ' SharePath "Logs\A" yields "\\server\share\Logs\A".
                            If Not pathRoot.EndsWith(Path.DirectorySeparatorChar) Then
                                pathRoot = pathRoot & Path.DirectorySeparatorChar
                            End If
                            info.LogRootDirectory = "\\" & pathRoot & reader("SharePath") & ""

                            ' Val parses leading numeric text, so a non-numeric StreamType gives
                            ' 0.
                            info.Type = Val(reader("StreamType"))
                        End If
                    End Using

                    ' A client override path replaces the database-derived directory entirely, and
                    ' either way the result is made to end with a separator. If no Log row was
                    ' found and no override is set, LogRootDirectory keeps its earlier value.
                    If Not String.IsNullOrWhiteSpace(info.ClientOverridePath) Then
                        info.LogRootDirectory = info.ClientOverridePath
                    End If
                    If Not info.LogRootDirectory.EndsWith(Path.DirectorySeparatorChar) Then
                        info.LogRootDirectory = info.LogRootDirectory & Path.DirectorySeparatorChar
                    End If

                    ' The same command object is reused for a parameterised LogSettings lookup.
                    ' The @SettingName parameter held in networkPathRoot is changed before each
                    ' ExecuteScalarAsync below to read another setting of the same log.
                    sql = "SELECT [Value] FROM [LogSettings] WHERE Name=@SettingName AND LogID=@LogId"
                    Try
                        command.CommandText = sql
                        networkPathRoot = command.Parameters.AddWithValue("@SettingName", "General.Description")
                        command.Parameters.AddWithValue("@LogId", info.DatabaseID)
                        info.Description = Await command.ExecuteScalarAsync & ""

                    Catch ex As Exception
                    End Try
                    Try
                        networkPathRoot.Value = "SilenceDetector.Enabled"
                        ' A flag is True only when the stored value parses to a non-zero number. A
                        ' missing row gives "", Val returns 0 and the flag is False, and any
                        ' exception also sets False.
                        mSilenceEnabled = Val(Await command.ExecuteScalarAsync & "") <> 0

                    Catch ex As Exception
                        mSilenceEnabled = False
                    End Try
                    Try
                        networkPathRoot.Value = "DAB.Enabled"
                        mDABEnabled = Val(Await command.ExecuteScalarAsync & "") <> 0

                    Catch ex As Exception
                        mDABEnabled = False
                    End Try
                    Try
                        networkPathRoot.Value = "MetadataCapture.CaptureTweets"
                        mTwitterEnabled = Val(Await command.ExecuteScalarAsync & "") <> 0

                    Catch ex As Exception
                        mTwitterEnabled = False
                    End Try
                    Try
                        networkPathRoot.Value = "NowPlayingMetadata.Enabled"
                        mNowPlayingEnabled = Val(Await command.ExecuteScalarAsync & "") <> 0

                    Catch ex As Exception
                        mNowPlayingEnabled = False
                    End Try
                    Try
                        networkPathRoot.Value = "EPG.Enabled"
                        ' Unlike the other flags, this one uses Convert.ToBoolean, so only "True"
                        ' or "False" text parses. A missing row gives "", and "" or "1" throws
                        ' FormatException, which lands in the Catch and sets False.
                        EpgEnabled = Convert.ToBoolean(Await command.ExecuteScalarAsync & "")

                    Catch ex As Exception
                        EpgEnabled = False
                    End Try
                    Try
                        networkPathRoot.Value = "MetadataCapture.Enabled"
                        mStreamMetadataEnabled = Val(Await command.ExecuteScalarAsync & "") <> 0

                    Catch ex As Exception
                        mStreamMetadataEnabled = False
                    End Try

                End Using

                ' From here the view model and player switch to the new log. A failure in the
                ' later steps still reaches the Catch, which clears mCurrentLog again.
                mCurrentLog = info
                ConnectionString = info.SQLConnection

                GetFirstAndLastAvailableTimes(connection)
                mPlayer.ConnectionStr = ConnectionString
                mPlayer.LogId = info.DatabaseID
                mPlayer.RootDirectory = mCurrentLog.LogRootDirectory

                My.Application.LoadPreviewAudioRegistryOverrides()
                ' Preview audio is used if the user setting enables it or if the permission has
                ' the PreviewQuality bit set; the And-then-compare tests that bit alone. Registry
                ' overrides are loaded first so that the permissions include them.
                UsePreviewAudioPlayback = My.MySettings.Default.PreviewEnabledPlayback Or (My.Application.PreviewAudioPlaybackPermission And PlaybackPreviewAudioPermission.PreviewQuality) = PlaybackPreviewAudioPermission.PreviewQuality
                UsePreviewAudioExport = My.MySettings.Default.PreviewEnabledExport Or (My.Application.PreviewAudioExportPermission And PlaybackPreviewAudioPermission.PreviewQuality) = PlaybackPreviewAudioPermission.PreviewQuality

                IsLogOpen = True
                ' These commands are told to requery CanExecute because their availability follows
                ' IsLogOpen.
                LogPropertiesCommand.RaiseCanExecuteChanged()
                PlayPauseCommand.RaiseCanExecuteChanged()
                RefreshCommand.RaiseCanExecuteChanged()

                ' Persisted so the same log can be reopened on the next start.
                With My.MySettings.Default
                    .LastOpenLogId = info.DatabaseID
                    .LastOpenLogGuid = info.GUID
                    .LastOpenLogName = info.LogName
                    .LastOpenLogConnection = ConnectionString
                    .Save()
                End With

                GetLogSource(connection)
                GetHardwareSubs(connection)
            End Using

            ' Raised only after the connection has been disposed.
            RaiseEvent StatusChange(Me, New EngineEventArgs(PlaybackEngineStatusEnum.LogOpened))

            If Not openLogWasOpen Then
                CurrentDay = LastAvailableTime
                CentreViewOnCursorPosition()
            End If

            ' Playback restarts only if it was playing when LoadLog was called.
            If oldPlayState = PlayStateEnum.Playing Then
                Play()
            End If

            _LastError = ""

            '// Add this file to the MRU list
            '///////////////////////////////////////
            Dim currentMru As New MruLog
            currentMru.ID = info.DatabaseID
            currentMru.Name = info.LogName
            currentMru.SqlConnection = info.SQLConnection
            currentMru.Description = info.Description
            currentMru.ClientOverridePath = info.ClientOverridePath

            ' The loop runs backwards so that RemoveAt does not shift entries still to be visited.
            ' Every entry equal to the new one is removed, and the new one is then inserted at
            ' index 0, so this log appears once, at the front.
            For count = mruLogs.Count - 1 To 0 Step -1
                If mruLogs(count).Equals(currentMru) Then
                    mruLogs.RemoveAt(count)
                End If
            Next

            mruLogs.Insert(0, currentMru)
            OnPropertyChanged("MostRecentLogs")
            OnPropertyChanged("HasMostRecentLogs")
            '///////////////////////////////////////

            result = True

        Catch ex As Exception
            ' On failure the log is treated as closed even if another log was open before the
            ' call, and the segments cleared earlier stay cleared.
            _LastError = ex.Message
            BRDebug.AppendException(DebugMode.Normal, ex)
            mCurrentLog = Nothing
            IsLogOpen = False
            LogPropertiesCommand.RaiseCanExecuteChanged()
            PlayPauseCommand.RaiseCanExecuteChanged()
            RefreshCommand.RaiseCanExecuteChanged()
            result = False
        End Try

        BRDebug.ExitMethod2(DebugMode.Normal, "")
        ' Raised on both success and failure so that bindings show whichever state resulted.
        OnPropertyChanged("CurrentLog")
        OnPropertyChanged("ApplicationDescription")
        OnPropertyChanged("LogName")
        OnPropertyChanged("LogType")
        OnPropertyChanged("LogRootDirectory")
        OnPropertyChanged("CanSeeAllLogs")

        Return result

    End Function

End Class
