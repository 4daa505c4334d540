Imports System.Windows.Threading
Imports GaldeLio.Common5
Imports Microsoft.Win32.SafeHandles
Imports GaldeLio.Common5.Logging
Imports System.Threading
Imports System.Threading.Tasks
Imports GaldeLio.ViewModel
Imports GaldeLio.MLCore5
Imports Prism.Commands
Imports GaldeLio.Common5.UI
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Collections.ObjectModel

Partial Public Class UIViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Obtains details of the beginning and end of empty parts of the current day displayed in the current viewport.
    ''' </summary>
    ''' <returns></returns>
    Function GetEmptyRegions() As List(Of EmptyLogRegion)
        Const Proc As String = "GetEmptyRegions"
        '------------------------------------------------------------------------------------------------------------------------------------------
        EnterMethod2(DebugMode.Normal, "", Proc)

        ' Stays empty when no log is open.
        Dim al As New List(Of EmptyLogRegion)

        If IsLogOpen = True Then

            Dim sSQL As String
            Dim dLogStartTime As Date
            Dim i As Integer
            Dim dr As DataRow
            Dim dtTime As Date
            Dim rgn As EmptyLogRegion

            Try

                Using conn As New SqlClient.SqlConnection(ConnectionString)
                    conn.Open()

                    ' The overlap test keeps segments that start before the viewport or end
                    ' after it, so a segment straddling an edge still closes the leading or
                    ' trailing gap.
                    sSQL = "SELECT [StartTime],[EndTime] FROM [Segment] WHERE LogId = @LogId AND " &
                        "[EndTime] >= CONVERT(datetime2, @ViewStart) AND " &
                        "[StartTime] <= CONVERT(datetime2, @ViewEnd) " &
                        "ORDER BY [StartTime]"

                    Using dt = New DataTable
                        Using COMM = New SqlClient.SqlCommand(sSQL, conn)
                            COMM.Parameters.AddWithValue("@LogId", CurrentLog.DatabaseID)
                            ' Viewport bounds are sent as UTC text, and results are turned
                            ' back into local time below.
                            COMM.Parameters.AddWithValue("@ViewStart", (CurrentDay + ViewportStart).ToUniversalTime.ToFixedFormat(DateFormatEnum.dfYYYYMMDDHHMMSSFFF))
                            COMM.Parameters.AddWithValue("@ViewEnd", (CurrentDay + ViewportEnd).ToUniversalTime.ToFixedFormat(DateFormatEnum.dfYYYYMMDDHHMMSSFFF))
                            dt.Load(COMM.ExecuteReader())
                        End Using

                        dLogStartTime = CurrentDay + ViewportStart
                        rgn = Nothing
                        ' Segments arrive sorted by start; each start more than one second
                        ' after the previous end opens a gap, and each end becomes the next
                        ' gap's start. Example: viewport 00:00-02:00 with segments 00:10-00:50
                        ' and 01:00-01:30 gives gaps 00:00-00:10, 00:50-01:00 and 01:30-02:00.
                        For i = 0 To dt.Rows.Count - 1
                            dr = dt(i)
                            dtTime = dr("StartTime")
                            dtTime = dtTime.ToLocalTime
                            ' Values come back from SqlClient with unspecified kind, so
                            ' ToLocalTime treats them as UTC, matching the UTC parameters sent
                            ' above.
                            If dtTime.Subtract(dLogStartTime) > TimeSpan.FromSeconds(1) Then
                                rgn = New EmptyLogRegion
                                ' Regions are offsets from CurrentDay, on the same scale as
                                ' ViewportStart and ViewportEnd.
                                rgn.Start = dLogStartTime.Subtract(CurrentDay)
                                rgn.End = dtTime.Subtract(CurrentDay)
                                al.Add(rgn)
                            End If
                            dtTime = dr("EndTime")
                            dtTime = dtTime.ToLocalTime
                            dLogStartTime = dtTime
                        Next
                        ' Covers the tail after the last segment; with no segments at all, the
                        ' whole viewport is one empty region.
                        If dLogStartTime < CurrentDay + ViewportEnd Then
                            rgn = New EmptyLogRegion
                            rgn.Start = dLogStartTime.Subtract(CurrentDay)
                            rgn.End = ViewportEnd
                            al.Add(rgn)
                        End If

                    End Using

                End Using

            Catch ex As Exception
                ' On failure the caller gets no exception, only the regions added before the
                ' error.
                AppendException(DebugMode.Normal, ex)
            End Try

        End If

        ExitMethod2(DebugMode.Normal, "", Proc)
        Return al
        '------------------------------------------------------------------------------------------------------------------------------------------
    End Function

    Private Sub GetLogSource(ByRef conn As SqlClient.SqlConnection)
        Const Proc As String = "GetLogSource"
        '------------------------------------------------------------------------------------------------------------------------------------------
        EnterMethod2(DebugMode.Normal, "", Proc)

        Dim source As String = "(Unknown source)"

        Try

            Dim sqlGetValue = "SELECT ISNULL([DeviceIdOrUrl],'') FROM [Log] WHERE [ID]=@ID"
            Using comm As New SqlClient.SqlCommand(sqlGetValue, conn)
                comm.Parameters.AddWithValue("@ID", mCurrentLog.DatabaseID)
                Dim val As String = comm.ExecuteScalar
                ' Only streamed logs show the device or URL; other types show an empty source,
                ' and any error leaves "(Unknown source)".
                If mCurrentLog.Type = LoggingAudioFormat.StreamType.Stream Then
                    source = val
                Else
                    source = ""
                End If
            End Using

        Catch ex As Exception
            source = "(Unknown source)"
            AppendException(DebugMode.Normal, ex)
        End Try

        ExitMethod2(DebugMode.Normal, "", Proc)
        ' LogSource is assigned on every path, including after an exception.
        LogSource = source

        '------------------------------------------------------------------------------------------------------------------------------------------
    End Sub

#Region "CanAccessCurrentLogDirectory"

    ''' <summary>
    ''' Determines if we can get write permission to the log directory and log file.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CanAccessCurrentLogDirectory() As Boolean

        EnterMethod2(DebugMode.Normal, "")

        If mCurrentLog Is Nothing Then
            Return False
        End If

        Dim bRet As Boolean = False                                         ' Used as return variable

        ' The access check runs on a worker task with a 3-second limit so an unreachable share
        ' cannot hang the caller; if the limit expires, bRet is still False and no access is
        ' reported.
        Task.WaitAll(New Task() {Task.Factory.StartNew(
                                 Sub()
                                     bRet = CanListCurrentLogDirectory()
                                 End Sub)},
                     3000)

        ExitMethod2(DebugMode.Normal, "")
        Return bRet


    End Function

    ''' <summary>
    ''' The log's audio folder exists and its files can be listed.
    ''' </summary>
    Private Function CanListCurrentLogDirectory() As Boolean
        Try
            Dim dir = mCurrentLog.LogRootDirectory
            Return IO.Directory.Exists(dir) AndAlso IO.Directory.GetFiles(dir) IsNot Nothing
        Catch ex As Exception
            AppendException(DebugMode.Normal, ex)
            Return False
        End Try
    End Function

#End Region

    Public Sub New()

        ' Zoom values are percentages of a 2-hour base width, so 10 shows 12 minutes and 300
        ' shows 6 hours; a larger value means a wider view.
        ZoomLevels = New Single() {10, 50, 100, 150, 200, 250, 300}
        _Zoom = 100
        ' Index 2 must point at the 100 set above.
        _ZoomIndex = 2
        _CanZoomIn = True
        _CanZoomOut = True
        _CanSearch = True
        _LastError = ""
        mCursorPos = Now.Subtract(TimeSpan.FromMinutes(2))
        mCurrentDay = Date.MinValue
        _ViewportStart = TimeSpan.Zero
        _ViewportEnd = TimeSpan.Zero
        _PlayState = PlayStateEnum.Stopped
        _IsExportingSelection = False
        _ExportSelectionText = ""
        mPlayer = New NAudioPlayer
        _FirstLogTime = Date.MinValue
        _LastLogTime = Date.MinValue
        mruLogs = New ObservableCollection(Of MruLog)
        _LicenseStateText = "License is not valid."
        _CanChangeLoggingServer = True
        _ForceCatalogueFile = ""
        _LicenseStateTextVisibility = Windows.Visibility.Collapsed
        FixCursorTime = True
        ConnectionString = ""

        NudgeLeftCommand = New DelegateCommand(AddressOf ExecuteNudgeLeft, AddressOf CanNudgeLeft)
        NudgeRightCommand = New DelegateCommand(AddressOf ExecuteNudgeRight, AddressOf CanNudgeRight)
        ZoomInCommand = New DelegateCommand(AddressOf ZoomIn, AddressOf CanZoomIn)
        ZoomOutCommand = New DelegateCommand(AddressOf ZoomOut, AddressOf CanZoomOut)
        ZoomMinimumCommand = New DelegateCommand(AddressOf ZoomMinimum, AddressOf CanZoomOut)
        ZoomMaximumCommand = New DelegateCommand(AddressOf ZoomMaximum, AddressOf CanZoomIn)
        CentreViewOnCursorCommand = New DelegateCommand(AddressOf CentreViewOnCursorPosition)
        CentreViewOnSelectionCommand = New DelegateCommand(AddressOf CentreViewOnSelection, AddressOf CanCentreViewOnSelection)
        LoadLogCommand = New DelegateCommand(Of LogConnectionInfo)(AddressOf LoadLog, AddressOf CanLoadLog)
        ClearSelectionCommand = New DelegateCommand(AddressOf ClearSelection, AddressOf CanClearSelection)
        ExportSelectionCommand = New DelegateCommand(AddressOf ExportSelection, AddressOf CanExportSelection)
        AddSelectionToCompilationCommand = New DelegateCommand(AddressOf AddSelectionToCompilation, AddressOf CanAddSelectionToCompilation)
        LogPropertiesCommand = New DelegateCommand(AddressOf ShowLogProperties, AddressOf CanShowLogProperties)
        OpenLogPropertiesLocationCommand = New DelegateCommand(AddressOf OpenLogPropertiesLocation, AddressOf CanOpenLogPropertiesLocation)
        GoToPreviousDayCommand = New DelegateCommand(AddressOf GoToPreviousDay, AddressOf CanGoToPreviousDay)
        GoToNextDayCommand = New DelegateCommand(AddressOf GoToNextDay, AddressOf CanGoToNextDay)
        PlaySelectionCommand = New DelegateCommand(AddressOf PlaySelection, AddressOf CanPlaySelection)
        PlaySelectionEndCommand = New DelegateCommand(AddressOf PlaySelectionEnd, AddressOf CanPlaySelectionEnd)
        HomeCommand = New DelegateCommand(AddressOf GoHome, AddressOf CanGoHome)
        PlayPauseCommand = New DelegateCommand(AddressOf PlayPause, AddressOf CanPlayPause)
        SnapCommand = New DelegateCommand(AddressOf SnapToTimeline, AddressOf CanSnapToTimeline)
        RefreshCommand = New DelegateCommand(AddressOf RefreshView, AddressOf CanRefreshView)
        ShowMetadataCommand = New DelegateCommand(AddressOf ToggleMetadata)
        ShowCompilationCommand = New DelegateCommand(AddressOf ToggleCompilation)
        ListenAgainCommand = New DelegateCommand(AddressOf LaunchListenAgain)

        _Segments = New List(Of PlaybackSegment)
        _Selection = New PlaybackSelection
        mAvailableLogs = New ObservableCollection(Of LogConnectionInfo)
        ViewportStart = TimeSpan.Zero
        ' Two hours matches the starting zoom of 100 percent.
        ViewportEnd = TimeSpan.FromHours(2)
        _LockObj = New Object

        AddHandler My.Settings.PropertyChanged, AddressOf ApplicationSettingChanged
        GetCanLaunchListenAgain()

    End Sub

    Public Sub Init()

        ' When the server cannot be changed, stored recent logs are wiped and saved so none
        ' are offered.
        If Not CanChangeLoggingServer Then
            My.Settings.MruLogs?.Clear()
            My.Settings.Save()
        Else
            Dim savedLogs As Specialized.StringCollection = My.Settings.MruLogs
            If savedLogs IsNot Nothing Then
                For Each s As String In savedLogs
                    ' Entries that fail to parse are skipped.
                    Dim mru As MruLog = MruLog.FromString(s)
                    If mru IsNot Nothing Then
                        AddToMruList(mru)
                    End If
                Next
            End If
        End If

        mPlayer.View = Me
        ' Captures the calling thread's context so player callbacks can be posted back to it;
        ' Init has to run on the UI thread for this to be set.
        mPlayer.SynchronisationContext = SynchronizationContext.Current
        mPlayer.Volume = Volume

        ' Resumes playback if the state was already Playing before Init.
        If PlayState = PlayStateEnum.Playing Then
            Play()
        End If

    End Sub


#Region "ZOOM"

    Public Sub ZoomMinimum()
        ' Must stay equal to the upper bound of ZoomLevels, the widest view.
        _ZoomIndex = MAX_ZOOM_INDEX                 ' At the time of writing, the minimum zoom is the last item in the array.
        Zoom = ZoomLevels(_ZoomIndex)
    End Sub

    Public Sub ZoomMaximum()
        ' Index 0 is the narrowest view, 10 percent.
        _ZoomIndex = MIN_ZOOM_INDEX                 ' At the time of writing, the maximum zoom is the first item in the array.
        Zoom = ZoomLevels(_ZoomIndex)
    End Sub

    ''' <summary>
    ''' Move the Viewport within the current day
    ''' This is effectively a panning function.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub NudgeLeft()

        Dim TS As TimeSpan = (_ViewportEnd - _ViewportStart).Duration
        Dim lTSTicks As Long = TS.Ticks
        Dim lIncrement As Long
        Dim tsNewStart As TimeSpan


        ' One percent of the viewport width, with the width unchanged. Example: a 2-hour view
        ' moves by 72 seconds.
        lIncrement = lTSTicks * 0.1
        lIncrement = lIncrement * 0.1

        tsNewStart = _ViewportStart.Subtract(TimeSpan.FromTicks(lIncrement))
        ' Clamped at the start of the two-day range; the end is recomputed from the kept
        ' width.
        If tsNewStart < TimeSpan.Zero Then
            tsNewStart = TimeSpan.Zero
        End If
        Dim tsNewEnd As TimeSpan = tsNewStart.Add(TimeSpan.FromTicks(lTSTicks))

        SetViewPort(tsNewStart, tsNewEnd)

    End Sub

    Public Sub NudgeRight()

        Dim TS As TimeSpan = (_ViewportEnd - _ViewportStart).Duration
        Dim lTSTicks As Long = TS.Ticks
        Dim lIncrement As Long
        Dim tsNewStart As TimeSpan
        lIncrement = lTSTicks * 0.1
        lIncrement = lIncrement * 0.1
        tsNewStart = _ViewportStart.Add(TimeSpan.FromTicks(lIncrement))
        ' Keeps the end inside the two-day range by pulling the start back.
        If tsNewStart.Add(TimeSpan.FromTicks(lTSTicks)) > TimeSpan.FromDays(2) Then
            tsNewStart = TimeSpan.FromDays(2) - TimeSpan.FromTicks(lTSTicks)
        End If
        Dim tsNewEnd As TimeSpan = tsNewStart.Add(TimeSpan.FromTicks(lTSTicks))
        SetViewPort(tsNewStart, tsNewEnd)

    End Sub

    Public Sub ZoomIn()

        _ZoomIndex -= 1
        If _ZoomIndex < 0 Then
            _ZoomIndex = 0
        End If
        Zoom = ZoomLevels(_ZoomIndex)

    End Sub

    ''' <summary>
    ''' Zooms out by one level (Increases the value of Zoom), providing it is not already at the minimum level.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ZoomOut()

        _ZoomIndex += 1
        If _ZoomIndex > ZoomLevels.GetUpperBound(0) Then
            _ZoomIndex = ZoomLevels.GetUpperBound(0)
        End If
        Zoom = ZoomLevels(_ZoomIndex)

    End Sub

    ''' <summary>
    ''' Called from the GUI - sends a timespan referring to the mouse position on the displayed timeline.
    ''' At this point we want to determine the time, then determine a zoom factor (out or in) and the new view start and end.
    ''' </summary>
    ''' <param name="timeSpanToZoomAround"></param>
    ''' <param name="ZoomIn"></param>
    ''' <remarks></remarks>
    Public Function ZoomAroundPoint(ByRef timeSpanToZoomAround As TimeSpan, ByRef ZoomIn As Boolean) As Boolean

        ' Zooming in moves to a smaller percentage, a narrower view.
        If ZoomIn Then
            _ZoomIndex -= 1
            If _ZoomIndex < 0 Then
                _ZoomIndex = 0
            End If
        Else
            _ZoomIndex += 1
            If _ZoomIndex > ZoomLevels.GetUpperBound(0) Then
                _ZoomIndex = ZoomLevels.GetUpperBound(0)
            End If
        End If

        ' At either end of ZoomLevels the index does not move, the viewport is left alone and
        ' False is returned.
        If _Zoom <> ZoomLevels(_ZoomIndex) Then
            _Zoom = ZoomLevels(_ZoomIndex)                          ' Make sure we set this BEFORE any call to SetViewport, else the OnPropertyChanged will not reflect the correct values.

            ' Fraction of the old view at which the point sits; the new view puts the point at
            ' the same fraction. Example: view 00:00-02:00 and point 01:00 give 0.5; zooming
            ' out to 150 gives a 3-hour view starting at -00:30, clamped to 00:00-03:00.
            Dim singleScaler As Single = (timeSpanToZoomAround.Ticks - _ViewportStart.Ticks) / (_ViewportEnd - _ViewportStart).Ticks
            Dim timeSpanToDisplay As TimeSpan = TimeSpan.FromSeconds(TimeSpan.FromHours(2).Duration.TotalSeconds * (_Zoom / 100))
            Dim tsStart As TimeSpan = timeSpanToZoomAround - TimeSpan.FromTicks(singleScaler * timeSpanToDisplay.Ticks)

            If tsStart < TimeSpan.Zero Then
                tsStart = TimeSpan.Zero
            End If

            If tsStart + timeSpanToDisplay > TimeSpan.FromDays(2) Then
                tsStart = TimeSpan.FromDays(2) - timeSpanToDisplay
            End If

            Dim tsEnd As TimeSpan = tsStart.Add(timeSpanToDisplay)
            ' Fields are set directly and ViewportHasChanged is called without SetViewPort,
            ' because both edges were already clamped to the two-day range above.
            _ViewportStart = tsStart
            _ViewportEnd = tsEnd
            ViewportHasChanged()

            Return True

        End If

        Return False

    End Function

    Public Sub ZoomToSelection()

        If CanZoomToSelection AndAlso Selection.HasSelection Then

            Dim tsPeriod As TimeSpan = _Selection.Length
            Dim fSingleScaler As Double
            Dim ii As Single
            Dim zoomedTimelineLength As TimeSpan

            ' Picks the narrowest zoom whose width is strictly longer than the selection.
            ' Example: a 30-minute selection skips 10 (12 min) and uses 50 (60 min).
            For ii = 0 To ZoomLevels.GetUpperBound(0)
                zoomedTimelineLength = TimeSpan.FromHours(2).Duration
                fSingleScaler = zoomedTimelineLength.TotalSeconds * (ZoomLevels(ii) / 100)
                If fSingleScaler > tsPeriod.Duration.TotalSeconds Then
                    _ZoomIndex = ii
                    Zoom = ZoomLevels(_ZoomIndex)
                    CentreViewOnSelection()
                    Exit Sub
                End If
            Next

            ' A selection of 6 hours or more gets the widest zoom, which cannot show all of
            ' it.
            _ZoomIndex = ZoomLevels.GetUpperBound(0)
            Zoom = ZoomLevels(_ZoomIndex)
            CentreViewOnSelection()

        End If

    End Sub

#End Region


    ''' <summary>
    ''' Centers the viewport on the current cursor position.
    ''' </summary>
    ''' <remarks>
    ''' Centers the viewport on the cursor position by moving the start and end times of the viewport 
    ''' so the cursor time is exactly half way between its respective properties.  This may mean that
    ''' the same amount of time is represented off of each side of the viewport's center, but this will
    ''' not always be the case.   E.G. If you go near midnight, then you would be unable to see as
    ''' much data when the cursor is near the start of the day, as when it is near the end of the day.</remarks>
    Public Sub CentreViewOnCursorPosition()

        Dim tsCapacity As TimeSpan = (_ViewportEnd - _ViewportStart)
        ' The width is kept and only the start moves. CursorPosition is a full date, so it is
        ' turned into an offset from the current day first.
        Dim tsHalfCapacity As TimeSpan = TimeSpan.FromTicks(tsCapacity.Duration.Ticks / 2)

        Dim tsStart As TimeSpan = CursorPosition.Subtract(mCurrentDay).Subtract(tsHalfCapacity)
        If tsStart < TimeSpan.Zero Then
            tsStart = TimeSpan.Zero
        ElseIf tsStart + tsCapacity > TimeSpan.FromDays(2) Then
            tsStart = TimeSpan.FromDays(2).Subtract(tsCapacity)
        End If
        Dim tsEnd As TimeSpan = tsStart.Add(tsCapacity)

        SetViewPort(tsStart, tsEnd)

    End Sub

    Public Sub CentreViewOnSelection()

        Dim dateHalfway As Date

        Dim tsVPC As TimeSpan = (_ViewportEnd - _ViewportStart)
        Dim lVPC As Long = tsVPC.Ticks

        Dim tsSelectionDur As TimeSpan = _Selection.Length
        ' A zero-length selection leaves the viewport unchanged.
        If tsSelectionDur.Duration.Ticks > 0 Then                                                   ' Something is selected
            dateHalfway = _Selection.StartDate.Add(TimeSpan.FromTicks(_Selection.Length.Ticks / 2))
            Dim newStart As Date = dateHalfway.Subtract(TimeSpan.FromTicks(lVPC / 2))
            ' Only the start is clamped here; an end past two days is pulled back by
            ' SetViewPort.
            If newStart < CurrentDay Then
                newStart = CurrentDay
            End If

            Dim newEnd As Date = newStart.Add(TimeSpan.FromTicks(lVPC))
            SetViewPort(newStart.Subtract(CurrentDay), newEnd.Subtract(CurrentDay))
        End If

    End Sub

    Public Sub GetTrackingView(ByRef tsNew As TimeSpan, ByRef tsNewStart As TimeSpan, ByRef tsNewEnd As TimeSpan, InitialOffset As TimeSpan)

        ' Ensures that the cursor time (as provided in tsNew) remains on screen as the time changes, by adjusting the
        ' start and end time of the viewport to keep the cursor in view.

        ' In the method signature: tsNew refers to the cursor time, whilst tsNewStart and tsNewEnd are the beginning
        ' and end of the viewport.

        Dim tsViewportWidth As TimeSpan = (_ViewportEnd - _ViewportStart)                   ' _ViewportEnd > _ViewportStart for sure.
        If tsNew <= TimeSpan.Zero Then
            '' Playhead is at start of log ''
            tsNewStart = TimeSpan.Zero
            tsNewEnd = tsNewStart.Add(tsViewportWidth)
            Exit Sub
        Else
            ' InitialOffset is how far the cursor should sit from the left edge.
            tsNewStart = tsNew - InitialOffset
            If tsNewStart < TimeSpan.Zero Then
                tsNewStart = TimeSpan.Zero
            End If
        End If

        tsNewEnd = tsNewStart + tsViewportWidth

        '' Track the end of the viewport '' 
        If tsNewEnd > TimeSpan.FromMilliseconds(172800000) Then
            tsNewEnd = TimeSpan.FromMilliseconds(172800000)
            tsNewStart = tsNewEnd - tsViewportWidth
        End If

    End Sub


    ''' <summary>
    ''' Fires when the viewport changes for any reason (in the AddEvent event)
    ''' </summary>
    ''' <remarks>
    ''' When the ViewportStart and/or End properties are changed, those changes are announced
    ''' to this ViewportHasChanged event.
    ''' By implementing this method, the parent UI element 
    ''' (which is the LOGVIEWER in THIS LIBRARY (UIViewModel)) is given the opportunity to handle
    ''' this change directly.
    ''' </remarks>
    Private Sub ViewportHasChanged()

        OnPropertyChanged("CurrentDayDescription")

        ' The new edges may have reached a limit, so nudge and zoom buttons re-query whether
        ' they can run.
        DirectCast(NudgeLeftCommand, DelegateCommandBase).RaiseCanExecuteChanged()
        DirectCast(NudgeRightCommand, DelegateCommandBase).RaiseCanExecuteChanged()
        DirectCast(ZoomInCommand, DelegateCommandBase).RaiseCanExecuteChanged()
        DirectCast(ZoomOutCommand, DelegateCommandBase).RaiseCanExecuteChanged()
        DirectCast(ZoomMinimumCommand, DelegateCommandBase).RaiseCanExecuteChanged()
        DirectCast(ZoomMaximumCommand, DelegateCommandBase).RaiseCanExecuteChanged()

        RaiseEvent ViewportChanged(Me, EventArgs.Empty)

    End Sub

    ''' <summary>
    ''' Defines a region of the current viewport.
    ''' </summary>
    ''' <param name="tsStart"></param>
    ''' <param name="tsEnd"></param>
    ''' <remarks>
    ''' They parameters are passed by reference because ViewportStart and ViewportEnd can be changed BY THIS METHOD (but the caller may need to know what the values are anyway).
    ''' </remarks>
    Public Sub SetViewPort(ByRef tsStart As TimeSpan, ByRef tsEnd As TimeSpan)

        Dim lInterval As TimeSpan

        '' Validate the arguments ''
        If tsStart <= TimeSpan.Zero Then
            lInterval = TimeSpan.Zero - tsStart
            tsStart = TimeSpan.Zero
            tsEnd = tsEnd + lInterval
        End If

        If tsEnd >= TimeSpan.FromDays(2) Then                       ' 1.728e+8 ms
            lInterval = tsEnd - TimeSpan.FromDays(2)
            tsEnd = TimeSpan.FromDays(2)
            tsStart = tsStart - lInterval
        End If

        _ViewportStart = tsStart
        _ViewportEnd = tsEnd

        ViewportHasChanged()

    End Sub

    ''' <summary>
    ''' Sets the current time of the audio player to the start of the provided event and code to handle any active playback state.
    ''' </summary>
    ''' <param name="theEvent"></param>
    ''' <returns>Status/Error information</returns>
    ''' <remarks></remarks>
    Public Function GotoEvent(ByRef theEvent As PlaybackEvent) As Integer

        Dim stats As Integer = 0

        If theEvent IsNot Nothing Then
            ' Events outside the available range, or with no log open, are ignored, and 0 is
            ' still returned.
            If theEvent.StartTime >= FirstAvailableTime AndAlso theEvent.StartTime <= LastAvailableTime AndAlso IsLogOpen Then
                If PlayState = PlayStateEnum.Playing Then
                    ' Playback is stopped before moving and is not restarted.
                    [Stop]()
                End If
                CurrentDay = New Date(theEvent.StartTime.Year, theEvent.StartTime.Month, theEvent.StartTime.Day, 0, 0, 0)
                CursorPosition = theEvent.StartTime.Subtract(TimeSpan.FromSeconds(2))         ' jump start a little bit
            End If
        End If

        Return stats

    End Function

    Public Function Play() As Integer

        Const Proc As String = "Play"
        '------------------------------------------------------------------------------------------------------------------------------------------
        EnterMethod2(DebugMode.Normal, "", Proc)

        Dim iStatus As IPlaybackEngine.EngineReturnCodeEnum                 ' Avoids casting
        Dim sMessage As String = Nothing                                    ' A message to be conveyed to the user

        ' Checked first, so a missing folder returns 1 before the player is started and
        ' PlayState is left as it was.
        If Not CanAccessCurrentLogDirectory() Then
            ' A new topmost form is the owner so the box appears above other windows.
            Using ownerForm As New Windows.Forms.Form With {.TopMost = True}
                Windows.Forms.MessageBox.Show(ownerForm, String.Format("Myriad Logging Playback could not connect to the Audio folder of the log '{0}':{1}{1}{2}{1}{1}Audio playback will not be available until this folder can be accessed.  The root path may not have been set in Myriad Logging Recorder Options, or it may not have been shared.", mCurrentLog.LogName, Environment.NewLine, mCurrentLog.LogRootDirectory), My.Application.Info.Title, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation)
            End Using
            Append("Could not access the Audio folder (" & mCurrentLog.LogRootDirectory & ") of Log " & mCurrentLog.LogName, DebugMode.Normal, DebugIndent.None)
            Return 1                                                        ' 1 could become an enum, but for now at least it is documented here.
        End If

        ' The engine takes UTC; CursorPosition is local.
        iStatus = mPlayer.Start(CursorPosition.ToUniversalTime, 1)
        Select Case iStatus
            Case IPlaybackEngine.EngineReturnCodeEnum.OK
                ' Stop measures the reported playback duration from this time.
                mPlayStartTime = Now
            Case IPlaybackEngine.EngineReturnCodeEnum.NoLicense
                ' Only a missing licence gets a message; other failure codes just leave the
                ' state Stopped.
                sMessage = String.Format("{0} cannot begin playback at the current position as there is no valid License.", "Myriad Logging")
        End Select


        CanPlay = iStatus <> IPlaybackEngine.EngineReturnCodeEnum.OK                            ' iStatus = 0 indicates successful playback.
        CanStop = iStatus = IPlaybackEngine.EngineReturnCodeEnum.OK                             ' Implies playback could be stopped.
        PlayState = If(iStatus = IPlaybackEngine.EngineReturnCodeEnum.OK, PlayStateEnum.Playing, PlayStateEnum.Stopped)

        If Not String.IsNullOrWhiteSpace(sMessage) Then
            Using ownerForm As New Windows.Forms.Form With {.TopMost = True}
                Windows.Forms.MessageBox.Show(ownerForm, sMessage, My.Application.Info.Title, Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning)
            End Using
        End If

        ExitMethod2(DebugMode.Normal, iStatus.ToString, Proc)
        Return iStatus
        '------------------------------------------------------------------------------------------------------------------------------------------            

    End Function

    Public Function PlaySelection() As Integer

        If PlayState = PlayStateEnum.Playing Then
            ' Stop clears mbPlayingSelection, so the flag is set only after stopping.
            [Stop]()
        End If

        CursorPosition = Selection.StartDate
        mbPlayingSelection = True

        Return Play()

    End Function

    Public Function PlaySelectionEnd() As Integer

        If PlayState = PlayStateEnum.Playing Then
            [Stop]()
        End If

        Dim startOffset As Integer = My.Settings.PlaySelectionEndOffset
        ' Starts PlaySelectionEndOffset seconds before the selection end, clamped to the
        ' selection start. Example: an offset of 5 on a 3-second selection plays from its
        ' start.
        Dim playFrom As Date = Selection.EndDate.Subtract(TimeSpan.FromSeconds(startOffset))

        If playFrom < Selection.StartDate Then
            playFrom = Selection.StartDate
        End If

        CursorPosition = playFrom

        Return Play()

    End Function

    Public Sub [Stop]()

        Const Proc As String = "Stop"
        '------------------------------------------------------------------------------------------------------------------------------------------
        EnterMethod2(DebugMode.Normal, "", Proc)

        ' Stop Playback...
        Dim iStatus As IPlaybackEngine.EngineReturnCodeEnum = mPlayer.Stop
        If iStatus <> IPlaybackEngine.EngineReturnCodeEnum.OK Then
            Append("Failed to stop Playback: " & iStatus.ToString, DebugMode.Normal, DebugIndent.None)
        End If

        Dim playbackMetrics As New Dictionary(Of String, Double)
        playbackMetrics.Add("playbackDuration", (Now - mPlayStartTime).TotalMilliseconds)

        My.Application.AppMetrics.TrackEvent("playback", Nothing, playbackMetrics)

        ' Ensure Segments revert back to non-Cued status - so the engine will not load
        For ii As Integer = _Segments.Count - 1 To 0 Step -1
            Dim s As PlaybackSegment = _Segments.Item(ii)
            s.Cued = False
            s.EngineID = 0
            s.FileOffset = 0
            s.PlaybackOffset = 0
        Next

        ' Reset the Play State Variables
        mbPlayingSelection = False                                                              ' Indicates that we can begin playing from the cursor position again (or a single event)
        PlayState = PlayStateEnum.Stopped
        CanPlay = PlayState <> PlayStateEnum.Playing
        CanStop = PlayState = PlayStateEnum.Playing

        ExitMethod2(DebugMode.Normal, "", Proc)

    End Sub

    ''' <summary>
    ''' Returns a DataTable representing all of the hardware subs in the current log.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' WARNING: This can't return null and can return the same object as the reference.
    ''' </remarks>
    Public ReadOnly Property HardwareSubs As DataTable
        Get
            ' Lazily creates an empty table so this never returns Nothing.
            If mHardwareSubsDT Is Nothing Then
                mHardwareSubsDT = New DataTable
            End If
            Return mHardwareSubsDT
        End Get
    End Property

    ''' <summary>
    ''' The log (connection and ID) whose hardware subs mHardwareSubsDT holds.
    ''' </summary>
    Private mHardwareSubsLog As String

    Public Function GetHardwareSubs(ByRef conn As SqlClient.SqlConnection) As DataTable
        '------------------------------------------------------------------------------------------------------------------------------------------


        Dim dt As New DataTable  ' Return value

        Try

            ' COALESCE gives every line a name even when both name columns are null.
            Using comm As New SqlClient.SqlCommand("SELECT ID, LocalColour, COALESCE(LocalLineName, RemoteLineName, 'Unnamed H/w Line') AS LINENAME FROM [HardwareSubs] WHERE LogId=@LogId", conn)
                comm.Parameters.AddWithValue("@LogId", CurrentLog.DatabaseID)

                Using dr As SqlClient.SqlDataReader = comm.ExecuteReader
                    ' Load the hardware subs into their own DT.
                    dt.Load(dr)
                End Using

            End Using

        Catch ex As Exception
            AppendException(DebugMode.Normal, ex)
            dt.Dispose()
            ' The cached table is kept only when it holds this log's lines; another log's are dropped.
            If mHardwareSubsLog = CurrentLog.SQLConnection & "|" & CurrentLog.DatabaseID Then Return HardwareSubs
            dt = New DataTable
        End Try

        ' On an error above the cached table of this log is kept and returned; otherwise the old
        ' table is disposed and the returned table is the cache itself.
        If mHardwareSubsDT IsNot Nothing Then
            mHardwareSubsDT.Dispose()
        End If
        mHardwareSubsDT = dt                                                ' This is our own reference to the defaulted (never null) object.
        mHardwareSubsLog = CurrentLog.SQLConnection & "|" & CurrentLog.DatabaseID

        Return dt
        '------------------------------------------------------------------------------------------------------------------------------------------            
    End Function

    Public Function Close()

        '' Close the current log ''
        If IsPlaying Then
            [Stop]()
        End If

        AvailableLogs = New ObservableCollection(Of LogConnectionInfo)
        IsLogOpen = False
        IsDayLoaded = False
        mCurrentLog = Nothing
        FirstAvailableTime = Nothing
        LastAvailableTime = Nothing

        '' Update the UI ''
        OnPropertyChanged("ApplicationDescription")
        OnPropertyChanged("LogName")
        OnPropertyChanged("LogRootDirectory")
        OnPropertyChanged("LogSource")
        OnPropertyChanged("LogDescription")

        ' Always returns True.
        Return True

    End Function

    Public Function ClearSearch() As Boolean

        CanSearch = True
        CanClearSearch = False
        CanAddEventToCompilation = False


        Return True
    End Function

    Public Sub SetCursorPosition(ByRef ts As TimeSpan)

        ' While playing, playback is stopped and restarted so it continues from the new
        ' position; ts is an offset from CurrentDay.
        If PlayState = PlayStateEnum.Playing Then
            [Stop]()
            CursorPosition = CurrentDay.Add(ts)
            Play()
        Else
            CursorPosition = CurrentDay.Add(ts)
        End If

    End Sub

End Class
