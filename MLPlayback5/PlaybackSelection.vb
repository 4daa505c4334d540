' Holds a playback selection as two offsets from ViewCurrentDay and notifies bound views whenever
' it changes. Each bound's setter records which bound moved, then calls RaiseModifiedEvents, which
' clamps before raising SelectionChanged and property-change notices for every derived property.
' Clear and SetSelection switch events off while assigning both bounds, so clamping and
' notification happen once, with both values in place. TimeSpan.Zero marks an unset bound, so a
' bound at exactly the start of the viewed day counts as unset.
Imports GaldeLio.ViewModel

Public Class PlaybackSelection
    Inherits ViewModelBase

    ''' <summary>
    ''' Tells Clamp which bound to move when the selection is too long.
    ''' </summary>
    Private Enum LastTimeChangedEnum
        Undefined
        StartTime
        EndTime
    End Enum
    Private _StartTime As TimeSpan = NullSelectionTime
    Private _EndTime As TimeSpan = NullSelectionTime
    Private _ViewCurrentDay As DateTime = Date.MinValue

    ''' <summary>
    ''' Equals MinStartTime, so a start at zero is read as no start.
    ''' </summary>
    Public Shared ReadOnly Property NullSelectionTime As TimeSpan = TimeSpan.Zero
    Public Shared ReadOnly Property MinStartTime As TimeSpan = TimeSpan.Zero
    Public Shared ReadOnly Property MaxEndTime As TimeSpan = TimeSpan.FromDays(2)
    ''' <summary>
    ''' Upper limit on the distance between the bounds, applied by Clamp.
    ''' </summary>
    Public Shared ReadOnly Property MaxLength As TimeSpan = TimeSpan.FromMinutes(MaximumExportTimeMinutes)

    ''' <summary>
    ''' While False, the setters still store values but skip clamping and notification.
    ''' </summary>
    Public Property EnableRaisingEvents As Boolean = True
    Public Event SelectionChanged(sender As Object, e As EventArgs)
    ''' <summary>
    ''' Starts as Undefined, a value that makes Clamp skip the length limit.
    ''' </summary>
    Private _LastTimeChanged As LastTimeChangedEnum
    Public Sub Clear()
        EnableRaisingEvents = False
        StartTimeSpan = NullSelectionTime
        EndTimeSpan = NullSelectionTime
        EnableRaisingEvents = True
        RaiseModifiedEvents()
    End Sub
    ''' <summary>
    ''' When both bounds change, _LastTimeChanged ends as EndTime, so an over-long selection is
    ''' trimmed at the end.
    ''' </summary>
    Public Sub SetSelection(startTime As TimeSpan, endTime As TimeSpan)
        EnableRaisingEvents = False
        StartTimeSpan = startTime
        EndTimeSpan = endTime
        EnableRaisingEvents = True
        RaiseModifiedEvents()
    End Sub
    Private Sub Clamp()
        If Not _StartTime.Equals(NullSelectionTime) AndAlso _StartTime < MinStartTime Then _StartTime = MinStartTime
        If Not _EndTime.Equals(NullSelectionTime) AndAlso _EndTime > MaxEndTime Then _EndTime = MaxEndTime
        ' Duration() takes the absolute difference, so reversed bounds are limited too. For
        ' example, with a one-hour limit, last change Start, start 5:00 and end 1:00: start
        ' becomes 2:00, and the swap below gives 1:00 to 2:00.
        If Not _EndTime.Equals(NullSelectionTime) AndAlso (_EndTime - _StartTime).Duration() > MaxLength Then
            Select Case _LastTimeChanged
                Case LastTimeChangedEnum.StartTime
                    If _StartTime > _EndTime Then _StartTime = _EndTime + MaxLength Else _StartTime = _EndTime - MaxLength
                Case LastTimeChangedEnum.EndTime
                    If _EndTime < _StartTime Then _EndTime = _StartTime - MaxLength Else _EndTime = _StartTime + MaxLength
            End Select

        End If
        ' The swap keeps start at or before end once both bounds are set.
        If Not _EndTime.Equals(NullSelectionTime) AndAlso Not _StartTime.Equals(NullSelectionTime) AndAlso _EndTime < _StartTime Then
            Dim temp As TimeSpan = _StartTime
            _StartTime = _EndTime
            _EndTime = temp
        End If
    End Sub
    ''' <summary>
    ''' Clamp writes the fields directly, so it does not re-enter the setters, and listeners see
    ''' only clamped values.
    ''' </summary>
    Private Sub RaiseModifiedEvents()
        If EnableRaisingEvents Then
            Clamp()
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            MyBase.OnPropertyChanged("StartTimeSpan")
            MyBase.OnPropertyChanged("EndTimeSpan")
            MyBase.OnPropertyChanged("HasStartTime")
            MyBase.OnPropertyChanged("HasEndTime")
            MyBase.OnPropertyChanged("StartDate")
            MyBase.OnPropertyChanged("EndDate")
            MyBase.OnPropertyChanged("HasSelection")
            MyBase.OnPropertyChanged("Length")
            MyBase.OnPropertyChanged("LengthText")

        End If
    End Sub

    Public Property ViewCurrentDay As DateTime
        Get
            Return _ViewCurrentDay
        End Get
        Set(value As DateTime)
            ' Moving the day changes StartDate and EndDate, so notices are raised even though the
            ' offsets are unchanged.
            If value <> _ViewCurrentDay Then
                _ViewCurrentDay = value
                RaiseModifiedEvents()
            End If
        End Set
    End Property

    Public ReadOnly Property HasStartTime As Boolean
        Get
            Return Not StartTimeSpan.Equals(NullSelectionTime)
        End Get
    End Property
    Public ReadOnly Property HasEndTime As Boolean
        Get
            Return Not EndTimeSpan.Equals(NullSelectionTime)
        End Get
    End Property
    Public Property StartTimeSpan As TimeSpan
        Get
            Return _StartTime
        End Get
        Set(value As TimeSpan)
            ' The bound is recorded even while events are off, so the Clamp run by SetSelection
            ' knows which bound moved last.
            If Not value = _StartTime Then
                _StartTime = value
                _LastTimeChanged = LastTimeChangedEnum.StartTime
                RaiseModifiedEvents()
            End If
        End Set
    End Property
    Public Property EndTimeSpan As TimeSpan
        Get
            Return _EndTime
        End Get
        Set(value As TimeSpan)
            If Not value = _EndTime Then
                _EndTime = value
                _LastTimeChanged = LastTimeChangedEnum.EndTime
                RaiseModifiedEvents()
            End If
        End Set
    End Property

    Public ReadOnly Property HasSelection As Boolean
        Get
            ' Requires a strictly positive length, so equal bounds are not a selection.
            If StartTimeSpan = NullSelectionTime Or EndTimeSpan = NullSelectionTime Then
                Return False
            Else
                Return _EndTime - _StartTime > TimeSpan.Zero
            End If
        End Get
    End Property

    Public ReadOnly Property Length As TimeSpan
        Get
            If StartTimeSpan = NullSelectionTime Or EndTimeSpan = NullSelectionTime Then
                Return TimeSpan.Zero
            Else
                Return _EndTime - _StartTime
            End If
        End Get
    End Property
    Public ReadOnly Property LengthText As String
        Get
            ' "hh" shows only the hours part, so a 25-hour length reads "01:00:00".
            Return Length.ToString("hh\:mm\:ss")
        End Get
    End Property

    Public ReadOnly Property StartDate As DateTime
        Get
            ' Offsets can reach MaxEndTime, so this date may fall on a later day.
            Return _ViewCurrentDay + _StartTime
        End Get
    End Property
    Public ReadOnly Property EndDate As DateTime
        Get
            Return _ViewCurrentDay + _EndTime
        End Get
    End Property

End Class
