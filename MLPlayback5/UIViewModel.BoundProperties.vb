Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Data
Imports System.Data.SqlClient

Imports GaldeLio.MLCore5

Imports Prism
Imports Prism.Mvvm
Imports Prism.Commands

Imports Xceed.Wpf.Toolkit

Partial Public Class UIViewModel

    Inherits ViewModel.ViewModelBase

#Region "Properties"

    ''' <summary>
    ''' Each read runs a fresh query, so the list follows the database. The entry -1 with empty text
    ''' comes first as the blank choice, then the subtypes with IDs above zero, sorted by
    ''' description. Any failure, such as an unreachable server, leaves only the blank entry.
    ''' </summary>
    <Bindable(True)>
    Public ReadOnly Property SubEventTypes() As List(Of Tuple(Of Integer, String))
        Get
            Dim ReturnValue As New List(Of Tuple(Of Integer, String))
            ReturnValue.Add(New Tuple(Of Integer, String)(-1, ""))
            Try
                Using Conx As New SqlConnection(ConnectionString)
                    Conx.Open()
                    Using Comm As New SqlCommand("SELECT [SubTypeID], [Description] FROM [EventSubType] WHERE [SubTypeID] > 0 ORDER BY [Description]", Conx)
                        Using DT As New DataTable
                            DT.Load(Comm.ExecuteReader)
                            ReturnValue.AddRange(From d As DataRow In DT.Rows Select New Tuple(Of Integer, String)(CType(d("SubTypeID"), Integer), CType(d("Description"), String)))
                        End Using
                    End Using
                End Using
            Catch ex As Exception

            End Try
            Return ReturnValue
        End Get
    End Property

    ''' <summary>
    ''' Reads the comma-separated account list stored for the current log and trims each name, so
    ''' "a, b" gives "a" and "b". With no matching row the list is empty. A null or empty value
    ''' gives one empty string, because splitting "" yields a single element.
    ''' </summary>
    Public Function GetTwitterAccounts() As List(Of String)
        Dim ReturnValue As New List(Of String)
        Try
            Using ConX As New SqlConnection(ConnectionString)
                ConX.Open()
                Using Comm As New SqlCommand("SELECT [Value] AS TWITS FROM [LogSettings] WHERE [Name] = 'MetadataCapture.CaptureTwitterAccounts' AND [LogID] = @LogID", ConX)
                    Comm.Parameters.AddWithValue("@LogID", mCurrentLog.DatabaseID)
                    Using DR As SqlDataReader = Comm.ExecuteReader
                        If DR.Read Then
                            ReturnValue = CStr(DR("TWITS") & "").Split(","c).ToList ' in case nothing
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
        End Try
        For i As Integer = 0 To ReturnValue.Count - 1
            ReturnValue(i) = ReturnValue(i).Trim()
        Next
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Gives the distinct programme titles in the EPG table for the current log, in title order. A
    ''' null title becomes an empty string, and an error part-way through returns the titles read up
    ''' to that point.
    ''' </summary>
    Public Function GetEpgProgrammeNames() As List(Of String)
        Dim ReturnValue As New List(Of String)
        Try
            Using ConX As New SqlConnection(ConnectionString)
                ConX.Open()
                Using Comm As New SqlCommand("SELECT DISTINCT [ProgrammeTitle] AS PROGTITLE FROM [EPG] WHERE LogId = @LogId ORDER BY [ProgrammeTitle]", ConX)
                    Comm.Parameters.AddWithValue("@LogId", CurrentLog.DatabaseID)
                    Using DR As SqlDataReader = Comm.ExecuteReader
                        While DR.Read
                            ReturnValue.Add(DR("PROGTITLE") & "") ' in case nothing
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
        End Try
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Follows the same pattern as SubEventTypes: a blank -1 entry first, then the event types with
    ''' IDs above zero by description, queried again on each read.
    ''' </summary>
    <Bindable(True)>
    Public ReadOnly Property EventTypes() As List(Of Tuple(Of Integer, String))
        Get
            Dim ReturnValue As New List(Of Tuple(Of Integer, String))
            ReturnValue.Add(New Tuple(Of Integer, String)(-1, ""))
            Try
                Using Conx As New SqlConnection(ConnectionString)
                    Conx.Open()
                    Using Comm As New SqlCommand("SELECT [TypeID], [Description] FROM [EventType] WHERE [TypeID] > 0 ORDER BY [Description]", Conx)
                        Using DT As New DataTable
                            DT.Load(Comm.ExecuteReader)
                            ReturnValue.AddRange(From d As DataRow In DT.Rows Select New Tuple(Of Integer, String)(CType(d("TypeID"), Integer), CType(d("Description"), String)))
                        End Using
                    End Using
                End Using
            Catch ex As Exception

            End Try
            Return ReturnValue
        End Get
    End Property
    ''' <summary>
    ''' Startime is a UTC date
    ''' </summary>
    Public Function GetStartTimeOfNextEventOfType(ByRef startTimeUtc As Date, ByRef eventId As Integer, ByRef eventType As [Event].EventTypeEnum, ByRef subType As [Event].EventSubTypeEnum) As Date
        ' The result starts as Nothing, so when no event matches or the database fails, the
        ' default Date is returned instead of an exception.
        GetStartTimeOfNextEventOfType = Nothing
        Try
            Using Conx As New SqlConnection(ConnectionString)
                Conx.Open()
                ' Finds the earliest event of the type that starts after the given UTC time and
                ' also has an ID greater than eventId. Both conditions must hold, so an event that
                ' starts later but has a lower ID is passed over.
                Dim Sql As String = "SELECT TOP 1 [StartTime] FROM [Events] WHERE [Type] = @EventType"
                ' SubType None means any subtype, so the subtype filter is added only for a
                ' specific one.
                If subType <> [Event].EventSubTypeEnum.None Then
                    Sql &= " AND [SubType] = @EventSubType"
                End If
                Sql &= " AND [StartTime] > @StartTime"
                Sql &= " AND [LogId]=@LogId"
                Sql &= " AND ID > @EventId ORDER BY [StartTime]"
                Using Comm As New SqlCommand(Sql, Conx)
                    With Comm.Parameters
                        .AddWithValue("@LogId", mCurrentLog.DatabaseID)
                        .AddWithValue("@StartTime", startTimeUtc)
                        .AddWithValue("@EventType", eventType)
                        .AddWithValue("@EventSubType", subType)
                        .AddWithValue("@EventId", eventId)
                    End With
                    Dim DR As SqlDataReader = Comm.ExecuteReader
                    If DR.Read Then
                        Return CType(DR("StartTime"), Date)
                    End If
                End Using
            End Using
        Catch ex As Exception
            Debug.Print(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Playing disables Play and enables Stop. The stopped handler below reverses this.
    ''' </summary>
    Private Sub _Player_PlaybackStarted(sender As Object, e As EventArgs) Handles mPlayer.PlaybackStarted
        CanPlay = False
        CanStop = True
        IsPlaying = True
    End Sub

    Private Sub _Player_PlaybackStopped(sender As Object, e As EventArgs) Handles mPlayer.PlaybackStopped
        CanPlay = True
        CanStop = False
        IsPlaying = False
        ' Zero levels are raised so any level display drops to silence instead of holding the last
        ' peak.
        RaiseEvent LevelChanged(Me, New IPlaybackEngine.LevelsChangedEventArgs(0.0F, 0.0F))
    End Sub

    Private Sub _Player_TimeUpdate(sender As Object, e As IPlaybackEngine.PositionChangedEventArgs) Handles mPlayer.TimeUpdate

        ' The cursor is set from the engine's local time on every tick, before any day change
        ' below.
        CursorPosition = mPlayer.CurrentLocalTime

        ' Playback has run two days past the last day loaded, beyond the two days DayText shows,
        ' so the day around the current time is loaded. The viewport keeps its span and moves to
        ' start at midnight of the new day. FixCursorTime is cleared only while CurrentDay's
        ' setter reloads. For example, with day D loaded, a tick at D+2 00:00:05 loads D+2 and
        ' shows the same span from 00:00.
        If mPlayer.CurrentLocalTime >= _MLastDayLoaded.AddDays(2) Then
            ' mPlayer IS LOOPING!
            Dim TS = ViewportEnd - ViewportStart
            FixCursorTime = False
            CurrentDay = New Date(mPlayer.CurrentLocalTime.Year, mPlayer.CurrentLocalTime.Month, mPlayer.CurrentLocalTime.Day, 0, 0, 0)
            FixCursorTime = True
            SetViewPort(TimeSpan.Zero, TS)
        End If
        ' Are we stopping playing?
        If mbPlayingSelection Then
            ' In selection play, reaching or passing Selection.EndDate stops playback, so a tick
            ' that overshoots the end still stops it.
            If mPlayer.CurrentLocalTime >= Selection.EndDate Then
                Me.Stop()
            End If
        End If
        ' Recorded after any reload, so the two-day test above always measures from the day now
        ' shown.
        _MLastDayLoaded = CurrentDay
    End Sub

    ''' <summary>
    ''' The six selection-dependent commands query CanExecute again before the change is passed on
    ''' to this view model's own listeners.
    ''' </summary>
    Private Sub _Selection_SelectionChanged(sender As Object, e As EventArgs) Handles _Selection.SelectionChanged
        ClearSelectionCommand.RaiseCanExecuteChanged()
        ExportSelectionCommand.RaiseCanExecuteChanged()
        CentreViewOnSelectionCommand.RaiseCanExecuteChanged()
        AddSelectionToCompilationCommand.RaiseCanExecuteChanged()
        PlaySelectionCommand.RaiseCanExecuteChanged()
        PlaySelectionEndCommand.RaiseCanExecuteChanged()
        RaiseEvent SelectionChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Changing the output device while playing restarts playback: it stops, closes the engine,
    ''' then plays again. When not playing, nothing is done here.
    ''' </summary>
    Private Sub ApplicationSettingChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "PlaybackDeviceId"
                If PlayState = PlayStateEnum.Playing Then
                    Me.Stop()
                    mPlayer.Close()
                    Me.Play()
                End If
        End Select
    End Sub
    ''' <summary>
    ''' What the licence check at mLastLicenseCheck found: kept for five minutes.
    ''' </summary>
    Private mLastLicenseState As PsLicenseEnum = PsLicenseEnum.NoLicense

    ''' <summary>
    ''' Returns the cached state when the last successful check is under five minutes old.
    ''' mLastLicenseCheck being above Nothing means a check has already happened, and passing False
    ''' forces a fresh read. A fresh read decrypts the stored setting and parses it as a
    ''' PsLicenseEnum, and text that fails to parse gives NoLicense. Any exception, such as no
    ''' connection, returns NoLicense without touching the cache or the banner, so the next call
    ''' tries again.
    ''' </summary>
    Public Function GetLicenseState(Optional checkLastDate As Boolean = True) As PsLicenseEnum
        If checkLastDate _
            AndAlso mLastLicenseCheck > Nothing _
            AndAlso Now - mLastLicenseCheck <= TimeSpan.FromMinutes(5) Then
            Return mLastLicenseState
        End If

        GetLicenseState = PsLicenseEnum.NoLicense
        Try
            Using ConX As New SqlConnection(CurrentLog.SQLConnection)
                ConX.Open()
                Dim LicenseString = DatabaseFn.ReadSettingFromDatabase(ConX, "Application.LicenseState", "-1", False)
                If Not [Enum].TryParse(CryptoAES.Decrypt(LicenseString, "YOUR_PASSPHRASE", "YOUR_SALT", "YOUR_INIT_VECTOR"), GetLicenseState) Then GetLicenseState = PsLicenseEnum.NoLicense
                ' The banner text and its visibility follow the state: hidden for Ok, a warning
                ' for Expiring, and an invalid notice for every other value.
                Select Case GetLicenseState
                    Case PsLicenseEnum.Ok
                        LicenseStateText = String.Empty
                        LicenseStateTextVisibility = Windows.Visibility.Collapsed
                    Case PsLicenseEnum.Expiring
                        LicenseStateText = "License expiring"
                        LicenseStateTextVisibility = Windows.Visibility.Visible
                    Case Else
                        LicenseStateText = "License invalid"
                        LicenseStateTextVisibility = Windows.Visibility.Visible
                End Select
                ' The state is cached only after a complete read, and that cached value is what
                ' the five-minute shortcut returns.
                mLastLicenseCheck = Now
                mLastLicenseState = GetLicenseState
            End Using
        Catch ex As Exception
        End Try

        Return GetLicenseState
    End Function

    ''' <summary>
    ''' Moves a log into the MRU list. Earlier equal entries are removed first, walking backwards so
    ''' RemoveAt does not skip items. Then its description and name are refreshed from its own
    ''' database, each in its own Try so that one failing keeps the other. The item is appended only
    ''' while the list holds fewer than MaxMruItems.
    ''' </summary>
    Private Sub AddToMruList(item As MruLog)
        ' Only add an item for this Source/Name if it doesn't exist in the sequence
        For i As Integer = mruLogs.Count - 1 To 0 Step -1
            If mruLogs.Item(i).Equals(item) Then
                mruLogs.RemoveAt(i)
            End If
        Next
        Try
            item.Description = GetLogDescription(item.ID, item.SqlConnection)
        Catch ex As Exception
        End Try
        Try
            Using Conx As New SqlConnection(item.SqlConnection)
                Conx.Open()
                Using Comm As New SqlCommand("SELECT [Name] FROM [Log] WHERE ID = @ID", Conx)
                    Comm.Parameters.AddWithValue("@ID", item.ID)
                    Using Dr As SqlDataReader = Comm.ExecuteReader
                        If Dr.Read Then
                            item.Name = CType(Dr("Name") & "", String)
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
        End Try

        If mruLogs.Count < MaxMruItems Then mruLogs.Add(item)

        Me.OnPropertyChanged("MostRecentLogs")
        Me.OnPropertyChanged("HasMostRecentLogs")
    End Sub


    ''' <summary>
    ''' Keeps bindings to MostRecentLogs in step with any add or remove on the collection.
    ''' </summary>
    Private Sub mruLogs_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles mruLogs.CollectionChanged
        OnPropertyChanged("MostRecentLogs")
    End Sub
    ''' <summary>
    ''' Passes the engine's levels on unchanged, with the view model as the sender.
    ''' </summary>
    Private Sub mPlayer_LevelsChanged(sender As Object, e As IPlaybackEngine.LevelsChangedEventArgs) Handles mPlayer.LevelsChanged
        RaiseEvent LevelChanged(Me, e)
    End Sub

#Region "Property Changed Events"
    ''' <summary>
    ''' Choosing between logs is offered only when two or more are available.
    ''' </summary>
    Public ReadOnly Property CanSeeAllLogs As Boolean
        Get
            Return AvailableLogs.Count > 1
        End Get
    End Property
    ''' <summary>
    ''' The permission is a flag value. The option can be changed unless the Locked bit is set,
    ''' whatever other bits come with it.
    ''' </summary>
    Public ReadOnly Property CanChangePreviewAudioPlayback As Boolean
        Get
            Return (My.Application.PreviewAudioPlaybackPermission And PlaybackPreviewAudioPermission.Locked) <> PlaybackPreviewAudioPermission.Locked
        End Get
    End Property
    Public ReadOnly Property CanChangePreviewAudioExport As Boolean
        Get
            Return (My.Application.PreviewAudioExportPermission And PlaybackPreviewAudioPermission.Locked) <> PlaybackPreviewAudioPermission.Locked
        End Get
    End Property

    ''' <summary>
    ''' Like the other settable properties here, this one notifies only on a real change, so
    ''' assigning the same value again raises nothing.
    ''' </summary>
    Public Property CanChangeLoggingServer As Boolean
        Get
            Return _CanChangeLoggingServer
        End Get
        Set(value As Boolean)
            If value = _CanChangeLoggingServer Then Exit Property
            _CanChangeLoggingServer = value
            OnPropertyChanged("CanChangeLoggingServer")
        End Set
    End Property

    Public Property ForceCatalogueFile As String
        Get
            Return _ForceCatalogueFile
        End Get
        Set(value As String)
            If value = _ForceCatalogueFile Then Exit Property
            _ForceCatalogueFile = value
            OnPropertyChanged("ForceCatalogueFile")
        End Set
    End Property
    Public Property LicenseStateText As String
        Get
            Return _LicenseStateText
        End Get
        Set(value As String)
            If value = _LicenseStateText Then Exit Property
            _LicenseStateText = value
            OnPropertyChanged("LicenseStateText")
        End Set
    End Property

    Public Property LicenseStateTextVisibility As Windows.Visibility
        Get
            Return _LicenseStateTextVisibility
        End Get
        Set(value As Windows.Visibility)
            If value = _LicenseStateTextVisibility Then Exit Property
            _LicenseStateTextVisibility = value
            OnPropertyChanged("LicenseStateTextVisibility")
        End Set
    End Property

    Public Property ShowMetadataPanel As Boolean
        Get
            Return _ShowMetadataPanel
        End Get
        Set(value As Boolean)
            If value = _ShowMetadataPanel Then Exit Property
            _ShowMetadataPanel = value
            OnPropertyChanged("ShowMetadataPanel")
        End Set
    End Property
    ''' <summary>
    ''' Used to show or hide all the dock panes associated with compilations
    ''' </summary>
    Public Property ShowCompilationPanel As Boolean
        Get
            Return _ShowCompilationPanel
        End Get
        Set(value As Boolean)
            If value = _ShowCompilationPanel Then Exit Property
            _ShowCompilationPanel = value
            OnPropertyChanged("ShowCompilationPanel")
        End Set
    End Property
#Region "Snap Timeline"
    Public Property SnapEnabled() As Boolean
        Get
            Return _SnapEnabled
        End Get
        Set(ByVal value As Boolean)
            If _SnapEnabled <> value Then
                _SnapEnabled = value
                OnPropertyChanged("SnapEnabled")
            End If
        End Set
    End Property

#End Region


    Public ReadOnly Property PeakLeft As Single
        Get
            Return mPlayer.PeakLeft
        End Get
    End Property

    Public ReadOnly Property PeakRight As Single
        Get
            Return mPlayer.PeakRight
        End Get
    End Property

    Public Property CursorPosition As DateTime
        Get
            Return mCursorPos
        End Get
        Set(value As DateTime)
            If mCursorPos = value Then Exit Property
            mCursorPos = value
            OnPropertyChanged("CursorPosition")
        End Set
    End Property
    ''' <summary>
    ''' The setter compares the incoming value with the stored midnight, then stores only the date
    ''' part and reloads. So assigning a time within the same day, such as 10:30, still reloads,
    ''' because 10:30 differs from the stored 00:00.
    ''' </summary>
    Public Property CurrentDay As DateTime
        Get
            Return mCurrentDay
        End Get
        Set(value As DateTime)
            If value.Equals(mCurrentDay) = True Then Exit Property
            mCurrentDay = New Date(value.Year, value.Month, value.Day, 0, 0, 0)
            ' The day is loaded before CurrentDay and CurrentDayDescription are announced.
            LoadDay(True, True, True, True)
            OnPropertyChanged("CurrentDay")
            OnPropertyChanged("CurrentDayDescription")
        End Set
    End Property

    Public Property AvailableLogs As ObservableCollection(Of LogConnectionInfo)
        Get
            Return mAvailableLogs
        End Get
        Set(value As ObservableCollection(Of LogConnectionInfo))
            mAvailableLogs = value
            OnPropertyChanged("AvailableLogs")
        End Set
    End Property

    ''' <summary>
    ''' Replacing the table disposes the old one, so the previous reference must not be used after
    ''' the swap. StatusChange then reports that events were loaded.
    ''' </summary>
    Public Property Events As DataTable
        Get
            Return mEventsDT
        End Get
        Set(value As DataTable)
            If mEventsDT IsNot Nothing Then mEventsDT.Dispose()
            mEventsDT = value
            OnPropertyChanged("Events")
            RaiseEvent StatusChange(Me, New EngineEventArgs(PlaybackEngineStatusEnum.EventsLoaded))
        End Set
    End Property
    ''' <summary>
    ''' Uses the same swap as Events, reporting EpgLoaded instead.
    ''' </summary>
    Public Property EpgProgrammes As DataTable
        Get
            Return mEpgDT
        End Get
        Set(value As DataTable)
            If mEpgDT IsNot Nothing Then mEpgDT.Dispose()
            mEpgDT = value
            OnPropertyChanged("EpgProgrammes")
            RaiseEvent StatusChange(Me, New EngineEventArgs(PlaybackEngineStatusEnum.EpgLoaded))
        End Set
    End Property
    ''' <summary>
    ''' Returns the events that overlap the viewport on CurrentDay, with stored times converted to
    ''' local. A row is kept when it starts before the viewport end and either has no end or ends
    ''' after the viewport start. With a 06:00 to 08:00 viewport, an event from 05:30 to 06:10 is
    ''' kept, while one from 05:00 to 06:00 is not. No rows, no table or any error gives an empty
    ''' view, because CopyToDataTable cannot be called on no rows. The view is built on a copied
    ''' table.
    ''' </summary>
    Public ReadOnly Property ViewportEvents As DataView
        Get
            Try
                Dim ResultRows = From dr As DataRow In mEventsDT _
                    Where CType(dr("StartTime"), Date).ToLocalTime < CurrentDay.Add(ViewportEnd) _
                    AndAlso (IsDBNull(dr("EndTime")) OrElse CType(dr("EndTime"), Date).ToLocalTime > CurrentDay.Add(ViewportStart))
                If ResultRows IsNot Nothing AndAlso ResultRows.Count > 0 Then
                    Return ResultRows.CopyToDataTable.DefaultView
                Else
                    Dim DT As New DataTable
                    Return DT.DefaultView
                End If
            Catch ex As Exception
                Dim DT As New DataTable
                Return DT.DefaultView
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Applies the same overlap rule as ViewportEvents to the EPG table.
    ''' </summary>
    Public ReadOnly Property ViewportEpg As DataView
        Get
            Try
                Dim ResultRows = From dr As DataRow In mEpgDT _
                    Where CType(dr("StartTime"), Date).ToLocalTime < CurrentDay.Add(ViewportEnd) _
                    AndAlso (IsDBNull(dr("EndTime")) OrElse CType(dr("EndTime"), Date).ToLocalTime > CurrentDay.Add(ViewportStart))
                If ResultRows IsNot Nothing AndAlso ResultRows.Count > 0 Then
                    Return ResultRows.CopyToDataTable.DefaultView
                Else
                    Dim DT As New DataTable
                    Return DT.DefaultView
                End If
            Catch ex As Exception
                Dim DT As New DataTable
                Return DT.DefaultView
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The value comes from the selection. Assigning anything only raises a change notice, so
    ''' bindings read it again.
    ''' </summary>
    Public Property CanCentreOnSelection As Boolean
        Get
            Return Selection.HasSelection
        End Get
        Set(value As Boolean)
            OnPropertyChanged("CanCentreOnSelection")
        End Set
    End Property

    ''' <summary>
    ''' Returns a new list on each read, so callers cannot change _Segments through it.
    ''' </summary>
    Public ReadOnly Property Segments As List(Of PlaybackSegment)
        Get
            Return _Segments.ToList
        End Get
    End Property
    Public ReadOnly Property LogRootDirectory As String
        Get
            If IsLogOpen Then
                Return mCurrentLog.LogRootDirectory
            Else
                Return NO_LOG_TEXT
            End If
        End Get
    End Property

    ''' <summary>
    ''' Shows the loaded day and the next one, the two-day span past which the time-update handler
    ''' reloads.
    ''' </summary>
    Public ReadOnly Property DayText As String
        Get
            Return mCurrentDay.ToLongDateString & " / " & mCurrentDay.AddDays(1).ToLongDateString
        End Get
    End Property


    ''' <summary>
    ''' Setting the log loads it, then clears mCurrentDay. Reassigning the same day therefore passes
    ''' the setter's equality test and reloads that day from the new log.
    ''' </summary>
    Public Property CurrentLog As LogConnectionInfo
        Get
            Return mCurrentLog
        End Get
        Set(value As LogConnectionInfo)
            mCurrentLog = value
            LoadLog(mCurrentLog)
            Dim CD = mCurrentDay
            mCurrentDay = Nothing
            CurrentDay = CD
            OnPropertyChanged("CurrentLog")
        End Set
    End Property

    Public Property FirstAvailableTime As Date
        Get
            Return _FirstLogTime
        End Get
        Set(value As Date)
            If value = _FirstLogTime Then Exit Property
            _FirstLogTime = value
            OnPropertyChanged("FirstAvailableTime")
        End Set
    End Property

    Public Property LastAvailableTime As Date
        Get
            Return _LastLogTime
        End Get
        Set(value As Date)
            If value = _LastLogTime Then Exit Property
            _LastLogTime = value
            OnPropertyChanged("LastAvailableTime")
        End Set
    End Property

    ''' <summary>
    ''' Reading without a log gives NO_LOG_TEXT. Setting needs an open log, because the setter
    ''' writes straight to mCurrentLog.
    ''' </summary>
    Public Property LogName As String
        Get
            If mCurrentLog Is Nothing Then Return NO_LOG_TEXT
            Return mCurrentLog.LogName
        End Get
        Set(value As String)
            If value = mCurrentLog.LogName Then Exit Property
            mCurrentLog.LogName = value
            OnPropertyChanged("LogName")
        End Set
    End Property
    Public Property LogSource As String
        Get
            If mCurrentLog Is Nothing Then Return NO_LOG_TEXT
            Return mCurrentLog.Source
        End Get
        Set(value As String)
            If value = mCurrentLog.Source Then Exit Property
            mCurrentLog.Source = value
            OnPropertyChanged("LogSource")
        End Set
    End Property
    Public Property LogDescription As String
        Get
            If mCurrentLog Is Nothing Then Return NO_LOG_TEXT
            Return mCurrentLog.Description
        End Get
        Set(value As String)
            If value = mCurrentLog.Description Then Exit Property
            mCurrentLog.Description = value
            OnPropertyChanged("LogDescription")
        End Set
    End Property

    ''' <summary>
    ''' The text must name a member of the log's type enum, or Enum.Parse throws.
    ''' </summary>
    Public Property LogType As String
        Get
            If mCurrentLog Is Nothing Then Return NO_LOG_TEXT
            Return mCurrentLog.Type.ToString
        End Get
        Set(value As String)
            If value = mCurrentLog.Type.ToString Then Exit Property
            mCurrentLog.Type = [Enum].Parse(mCurrentLog.Type.GetType(), value)
            OnPropertyChanged("LogType")
        End Set
    End Property

    Public ReadOnly Property LastError As String
        Get
            Return _LastError
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes go straight to the engine, and a value equal to the current one is not
    ''' written again.
    ''' </summary>
    Public Property Volume As Single
        Get
            Return mPlayer.Volume
        End Get
        Set(value As Single)
            If value = mPlayer.Volume Then Exit Property
            mPlayer.Volume = value
        End Set
    End Property

    Public Property IsMuted As Boolean
        Get
            Return _IsMuted
        End Get
        Set(value As Boolean)
            If value = _IsMuted Then Exit Property
            _IsMuted = value

            mPlayer.IsMuted = _IsMuted
            OnPropertyChanged("IsMuted")
        End Set
    End Property

    Public Property IsDayLoaded As Boolean
        Get
            Return _IsDayLoaded
        End Get
        Set(value As Boolean)
            If value = _IsDayLoaded Then Exit Property
            _IsDayLoaded = value
            OnPropertyChanged("IsDayLoaded")
        End Set
    End Property

    Public ReadOnly Property Selection As PlaybackSelection
        Get
            Return _Selection
        End Get
    End Property

#End Region

#End Region

End Class
