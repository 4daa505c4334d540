' Holds the playback view model's UI-facing state: flags that enable buttons, the viewport window
' inside the loaded day, the zoom level, the play state and the title strings. Most settable
' properties store a backing field and raise PropertyChanged only when the value really changes,
' so bindings are not refreshed for nothing. Several getters (CanPlay, CanStop, IsPlaying,
' IsLogOpen, HasSelection, CanZoomToSelection) compute their result from other state rather than
' from the field their setter writes, so they only refresh when something else announces them.
' Zoom and the two viewport properties rewrite _ViewportStart and _ViewportEnd and then call
' ViewportHasChanged.
Option Explicit On
Imports System.Data
Imports GaldeLio.Common5
Imports GaldeLio.MLCore5
Imports System.Collections.ObjectModel

Partial Public Class UIViewModel
     Inherits ViewModel.ViewModelBase


    ''' <summary>
    ''' A plain pair of offsets; nothing here checks that Start comes before End.
    ''' </summary>
    Public Class EmptyLogRegion
        Public Start, [End] As TimeSpan
    End Class


#Region " Fields "

    Private _CanZoomToSelection As Boolean

#End Region

#Region " Properties "

    Public ReadOnly Property CurrentDayDescription() As String
        Get
            If IsLogOpen Then
                ' The viewport offsets are added to the current day to turn them into calendar
                ' date-times, and the end can fall on the next day because Zoom lets the viewport
                ' reach as far as two days.
                Dim viewpostdate1 As DateTime = mCurrentDay.Add(_ViewportStart)
                Dim viewpostdate2 As DateTime = mCurrentDay.Add(_ViewportEnd)

                ' Only the day of year is compared, so a viewport from 23:00 to 25:00 ends on the
                ' next day and takes the second form, which appends the end date.
                If viewpostdate1.DayOfYear = viewpostdate2.DayOfYear Then
                    Return $"{mCurrentLog.LogName} - {viewpostdate1.ToString("dd/MM/yyyy")} - {viewpostdate1.ToString("HH:mm:ss")} to {viewpostdate2.ToString("HH:mm:ss")}"
                Else
                    'dates are different...
                    Return $"{mCurrentLog.LogName} - {viewpostdate1.ToString("dd/MM/yyyy")} - {viewpostdate1.ToString("HH:mm:ss")} to {viewpostdate2.ToString("HH:mm:ss")} - {viewpostdate2.ToString("dd/MM/yyyy")}"
                End If
              Else
                Return NO_LOG_TEXT
            End If
        End Get
    End Property

    Public ReadOnly Property HasLogs() As Boolean
        Get
            Try
                ' Indexing an empty or missing list throws, and the catch turns that into False,
                ' so no list, an empty list and a Nothing first entry all read as having no logs.
                Return Not mAvailableLogs(0) Is Nothing
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public Property CanPlay As Boolean
        Get
            ' The setter discards its value, so a binding can write to this property harmlessly;
            ' changes reach the UI only through the PlayState setter.
            Return PlayState = PlayStateEnum.Stopped Or PlayState = PlayStateEnum.Paused
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public Property CanStop As Boolean
        Get
            Return PlayState = PlayStateEnum.Playing Or PlayState = PlayStateEnum.Paused
        End Get
        Set(value As Boolean)
        End Set
    End Property

#Region " UI Related Properties "

    Public Property CanSearch As Boolean
        Get
            Return _CanSearch
        End Get
        Set(value As Boolean)
            If value <> _CanSearch Then
                _CanSearch = value
                OnPropertyChanged("CanSearch")
            End If
        End Set
    End Property

    Public Property CanClearSearch As Boolean
        Get
            Return _CanClearSearch
        End Get
        Set(value As Boolean)
            If value <> _CanClearSearch Then
                _CanClearSearch = value
                OnPropertyChanged("CanClearSearch")
            End If
        End Set
    End Property

    Public Property CanAddEventToCompilation As Boolean
        Get
            Return _CanAddEventToCompilation
        End Get
        Set(value As Boolean)
            If value <> _CanAddEventToCompilation Then
                _CanAddEventToCompilation = value
                OnPropertyChanged("CanAddEventToCompilation")
            End If
        End Set
    End Property

    Public Property IsLogOpen As Boolean
        Get
            ' A log counts as open only when it exists and has a positive DatabaseID. The getter
            ' never reads _IsLogOpen, which only gates the notification.
            Return Not mCurrentLog Is Nothing AndAlso mCurrentLog.DatabaseID > 0
        End Get
        Set(value As Boolean)
            If value <> _IsLogOpen Then
                _IsLogOpen = value
                OnPropertyChanged("IsLogOpen")
            End If
        End Set
    End Property

    Public Property IsPlaying As Boolean
        Get
            Return PlayState = PlayStateEnum.Playing
        End Get
        Set(value As Boolean)
            ' IIf returns Object, hence the CType. Setting False always gives Stopped, even from
            ' Paused, and PlayState raises the related notifications.
            PlayState = CType(IIf(value, PlayStateEnum.Playing, PlayStateEnum.Stopped), PlayStateEnum)
        End Set
    End Property


    Public Property IsExportingSelection As Boolean
        Get
            Return _IsExportingSelection
        End Get
        Set(value As Boolean)
            If value <> _IsExportingSelection Then
                _IsExportingSelection = value
                OnPropertyChanged("IsExportingSelection")
                ' ExportButtonEnabled is announced here too, so bindings re-read it whenever this
                ' flag flips.
                OnPropertyChanged("ExportButtonEnabled")
            End If
        End Set
    End Property

    Public Property ExportStatusText As String
        Get
            Return _ExportSelectionText
        End Get
        Set(value As String)
            If value <> _ExportSelectionText Then
                _ExportSelectionText = value
                OnPropertyChanged("ExportStatusText")
            End If
        End Set
    End Property

#End Region

    Public Property CanMoveToPrevDay As Boolean
        Get
            Return _CanMoveToPrevDay
        End Get
        Set(value As Boolean)
            If value <> _CanMoveToPrevDay Then
                _CanMoveToPrevDay = value
                OnPropertyChanged("CanMoveToPrevDay")
            End If
        End Set
    End Property

    Public Property CanMoveToNextDay As Boolean
        Get
            Return _CanMoveToNextDay
        End Get
        Set(value As Boolean)
            If value <> _CanMoveToNextDay Then
                _CanMoveToNextDay = value
                OnPropertyChanged("CanMoveToNextDay")
            End If
        End Set
    End Property


    Public Property Zoom As Single
        Get
            Return _Zoom
        End Get
        Set(value As Single)
            ' Object.Equals boxes both Singles and compares their values, so an equal zoom does
            ' nothing.
            If Not Object.Equals(value, _Zoom) Then

                _Zoom = value

                Dim span As TimeSpan

                Dim newCentre As TimeSpan
                Dim newSpan As TimeSpan
                Dim start As TimeSpan

                Dim maxSpan As TimeSpan = TimeSpan.FromHours(2)
                maxSpan = maxSpan.Duration
                ' The new width is Zoom percent of two hours: Zoom 50 gives 3600 seconds and Zoom
                ' 100 gives two hours.
                span = TimeSpan.FromSeconds(maxSpan.TotalSeconds * (_Zoom / 100))

                ' maxSpan is reused here for the current viewport width, and the new span is
                ' centred on the midpoint of the old viewport. For example, a viewport from 10:00
                ' to 12:00 has its centre at 11:00, and at Zoom 50 it becomes 10:30 to 11:30.
                maxSpan = _ViewportEnd.Subtract(_ViewportStart)
                Dim halfSpan As Long = CLng(maxSpan.Ticks / 2)

                newCentre = _ViewportStart.Add(TimeSpan.FromTicks(halfSpan))

                start = newCentre.Subtract(TimeSpan.FromTicks(CLng(span.Ticks / 2)))
                If start < TimeSpan.Zero Then
                    ' Adding a negative start to its own absolute value clamps it to zero; for
                    ' example, -00:10 becomes 00:00 and the span then runs forward from there.
                    start = start.Add(start.Duration)
                End If
                Dim [end] As TimeSpan = start.Add(span)
                ' The end is capped at 48 hours, and the start is moved back so the full span
                ' still fits before that limit.
                If [end] > TimeSpan.FromDays(2) Then
                    start = TimeSpan.FromDays(2) - span
                    [end] = start.Add(span)
                End If
                _ViewportStart = start
                _ViewportEnd = [end]

                ' Both fields are written directly, so the change is announced once, with start
                ' and end already consistent.
                ViewportHasChanged()
            End If
        End Set
    End Property

    Public Property CanZoomToSelection As Boolean
        Get
            ' The getter ignores _CanZoomToSelection, and the setter only decides whether a
            ' notification is raised.
            Return True 'Always allow this
        End Get
        Set(ByVal value As Boolean)
            If value <> _CanZoomToSelection Then
                _CanZoomToSelection = value
                OnPropertyChanged("CanZoomToSelection")
            End If
        End Set
    End Property

    Public Property HasSelection As Boolean
        Get
            ' The value comes from Selection, and _HasSelection only tracks what was last
            ' announced.
            Return Selection.HasSelection
        End Get
        Set(value As Boolean)
            If value <> _HasSelection Then
                _HasSelection = value
                OnPropertyChanged("HasSelection")
            End If
        End Set
    End Property


    Public Property ViewportStart As TimeSpan
        Get
            Return _ViewportStart
        End Get
        Set(value As TimeSpan)
            ' Each viewport setter calls ViewportHasChanged on its own, so setting start and then
            ' end announces twice, the first time with only one edge moved.
            If value <> _ViewportStart Then
                _ViewportStart = value
                Me.ViewportHasChanged()
            End If
        End Set
    End Property

    Public Property ViewportEnd As TimeSpan
        Get
            Return _ViewportEnd
        End Get
        Set(value As TimeSpan)
            If value <> _ViewportEnd Then
                _ViewportEnd = value
                Me.ViewportHasChanged()
            End If
        End Set
    End Property


#Region " Observables... "


    Public Property CompilationHasItems As Boolean
        Get
            Return mCompilationHasItems
        End Get
        Set(value As Boolean)
            ' No notification is raised, so bound controls see the new value only when something
            ' else refreshes them.
            mCompilationHasItems = value
        End Set
    End Property

#End Region

    Public Property PlayState As PlayStateEnum
        Get
            Return _PlayState
        End Get
        Set(value As PlayStateEnum)
            If Not value = _PlayState Then
                _PlayState = value
                ' IsPlaying, CanPlay and CanStop are announced here. CanPlay and CanStop are recomputed from
                ' PlayState whenever they are read.
                OnPropertyChanged("IsPlaying")
                OnPropertyChanged("CanPlay")
                OnPropertyChanged("CanStop")
            End If
        End Set
    End Property


    ''' <summary>
    ''' The window title follows the open log and falls back to NO_LOG_TEXT when no log qualifies as
    ''' open under IsLogOpen.
    ''' </summary>
    Public ReadOnly Property ApplicationDescription() As String
        Get
            If IsLogOpen Then
                Return "GaldeLio Myriad Logging Playback - " & mCurrentLog.LogName
            Else
                Return "GaldeLio Myriad Logging Playback - " & NO_LOG_TEXT
            End If
        End Get
    End Property

#End Region

#Region " Methods "

    Private Sub PreloadDirectoryInvalid()


        ' A TopMost owner form keeps the message box above other windows, and Using disposes that
        ' form once the box is closed.
        Using form As New System.Windows.Forms.Form() With {
            .TopMost = True
        }
            System.Windows.Forms.MessageBox.Show(form, $"The directory {mCurrentLog.LogRootDirectory} could not be found.", My.Application.Info.Title, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
        End Using

    End Sub


    Private Function GetDataRowToSegment(ByVal dr As DataRow) As PlaybackSegment
        ' Row values are passed as Object and converted at the call. Filename is joined to
        ' LogRootDirectory with no separator, so one of the two must supply it.
        Return New PlaybackSegment(dr("ID"), LogRootDirectory & dr("Filename"), dr("StartTime"), dr("EndTime"))
    End Function

    Private Sub DayLoaded()
        IsDayLoaded = True
    End Sub

    ''' <summary>
    ''' Each setter raises its own notification only if that flag was true, so disabling search
    ''' again changes nothing.
    ''' </summary>
    Private Sub DisableSearch()
        CanClearSearch = False
        CanAddEventToCompilation = False
        CanSearch = False
    End Sub

#End Region

#Region " EventArgs and Dataclasses used as side containers "
    ''' <summary>
    ''' Carries a single engine status value from the playback engine to its handlers.
    ''' </summary>
    Public Class EngineEventArgs
        Inherits EventArgs

        Public EventType As PlaybackEngineStatusEnum

        Public Sub New(ByVal type As PlaybackEngineStatusEnum)
            EventType = type
        End Sub

    End Class

#End Region

End Class
