' Watches a stream of left and right peak levels for silence, raises events when silence begins
' and ends, and can render a waveform snapshot of each change. SetPeakValues tests each sample
' against VolumeThreshold and arms a one-shot timer at the start of each quiet or loud run. A
' sample of the other kind disarms that timer, so a timer fires only after SilenceStartTrigger or
' SilenceEndTrigger of unbroken run. The timer handlers flip IsSilent, whose setter stamps a
' cached time and calls OnSilenceDetected or OnSilenceEnded. Those copy the rolling peak lists,
' draw through CreateBaseImage and raise SilenceStarted or SilenceStopped.
Option Strict On

Imports System.Drawing.Drawing2D
Imports System.Timers

Public Class SilenceDetector
    Implements IDisposable

    ''' <summary>
    ''' Margins of the plot area inside the bitmap; at the default 520 × 150 size they leave a 500 ×
    ''' 120 plot running from x 10 to 510 and y 10 to 130.
    ''' </summary>
    Private Const GRAPH_LEFT_MARGIN As Integer = 10
    Private Const GRAPH_BOTTOM_MARGIN As Integer = 20
    Private Const GRAPH_RIGHT_MARGIN As Integer = 10
    Private Const GRAPH_TOP_MARGIN As Integer = 10

    ''' <summary>
    ''' Fills the whole bitmap and later repaints the bottom margin strip over the area fills.
    ''' </summary>
    Private BackgroundBrush As New SolidBrush(Color.FromArgb(244, 233, 244))

#Region "Properties"

    ''' <summary>
    ''' Gates both the buffering of samples in SetPeakValues and the drawing in CreateBaseImage.
    ''' </summary>
    Public Property GenerateImage As Boolean = True
    Public Property ImageWidth As Integer = 520
    Public Property ImageHeight As Integer = 150
    Public Property ConnectionString As String = ""
    Public Property Enabled As Boolean = True
    Public Property TheLog As IO.Stream
    ''' <summary>
    ''' Chooses which channels decide silence and which value is plotted; Both requires both
    ''' channels quiet and plots their average.
    ''' </summary>
    Public Property Channels As SilenceChannelsEnum = SilenceChannelsEnum.Both
    ''' <summary>
    ''' Percentage compared with each peak times 100, so peaks are read on a 0 to 1 scale; with 10,
    ''' a peak below 0.1 counts as quiet.
    ''' </summary>
    Public Property VolumeThreshold As Integer = 10
    Public Property SilenceStartTimeUtc As Date = Date.MinValue
    Public Property SilenceEndTimeUtc As Date = Date.MinValue

#End Region

#Region "Event Declarations"

    ''' <summary>
    ''' Raised from the timer's thread-pool thread while mStateLock is held, so a slow handler holds
    ''' back the other timer's state change until it returns.
    ''' </summary>
    Public Event SilenceStarted(sender As Object, e As SilenceEventArgs)
    Public Event SilenceStopped(sender As Object, e As SilenceEventArgs)

#End Region

    ''' <summary>
    ''' Seconds of history kept before the start trigger for the silence-start image.
    ''' </summary>
    Private Const IMG_PRE_SILENCE_BUFFER As Integer = 10
    Private Const IMG_ELLIPSE_WIDTH As Integer = 8

    ''' <summary>
    ''' Both default to 2 s; they feed the two image buffer windows below and are copied into the
    ''' timer intervals by Start.
    ''' </summary>
    Private _StartTrigger As TimeSpan = TimeSpan.FromSeconds(2)
    Private _EndTrigger As TimeSpan = TimeSpan.FromSeconds(2)
    Private _IsSilent As Boolean

    ''' <summary>
    ''' Sample timestamp of the first sample in the current loud or quiet run; MinValue means no run
    ''' is open, and a set value also marks that the matching timer is already armed so later
    ''' samples of the run do not restart it.
    ''' </summary>
    Private mLastSilenceEndUtc As Date = Date.MinValue
    Private mLastSilenceStartUtc As Date = Date.MinValue
    ''' <summary>
    ''' Clock-based UTC estimates of when silence began and ended, set on each state change, read by
    ''' the drawing and event code, and reset to MinValue after SilenceStopped.
    ''' </summary>
    Private mCacheLastSilenceEndUtc As Date = Date.MinValue
    Private mCacheLastSilenceStartUtc As Date = Date.MinValue

    ''' <summary>
    ''' One-shot timers: the below timer confirms silence after the start trigger, the above timer
    ''' confirms its end after the end trigger.
    ''' </summary>
    Private mTimerAbove As System.Timers.Timer
    Private mTimerBelow As System.Timers.Timer

    ''' <summary>
    ''' History windows for the images: 10 + 2 = 12 s before the newest sample for the start image
    ''' and 1 + 2 + 2 = 5 s for the end image.
    ''' </summary>
    Private mSilenceStartedImageBufferTime As TimeSpan = TimeSpan.FromSeconds(IMG_PRE_SILENCE_BUFFER) + _StartTrigger
    Private mSilenceEndedImageBufferTime As TimeSpan = TimeSpan.FromSeconds(1) + _StartTrigger + _EndTrigger

    ''' <summary>
    ''' mPeakLock guards the two peak lists between the sample caller and the timer threads;
    ''' mStateLock serialises the two timer handlers.
    ''' </summary>
    Private ReadOnly mPeakLock As New Object
    Private ReadOnly mStateLock As New Object

    Private ReadOnly _LogId As Integer

#Region "Internal Collections & Image Collections."

    Private mImagePen As New Pen(Brushes.SteelBlue, 1)
    Private mImageFont As New Font("Tahoma", 8)

    ''' <summary>
    ''' Owned by the detector: each new transition disposes the previous image before replacing it.
    ''' </summary>
    Private mStartImage As Image
    Private mEndImage As Image

    ''' <summary>
    ''' Rolling sample lists, oldest first, trimmed by age in SetPeakValues; the same PeakEvent
    ''' instance is added to both.
    ''' </summary>
    Private mStartPeakValues As New List(Of PeakEvent)
    Private mEndPeakValues As New List(Of PeakEvent)

#End Region

#Region "Enumerations."

    Public Enum SilenceChannelsEnum
        LeftOnly = 1
        RightOnly = 2
        Both = 3
    End Enum

#End Region

    ''' <summary>
    ''' Only stores the arguments and creates the one-shot timers; no handler is attached, so no
    ''' state change happens until Start runs.
    ''' </summary>
    Public Sub New(ByRef Log As IO.Stream, ByRef connStr As String, ByRef LogId As Integer)

        _LogId = LogId
        _ConnectionString = connStr
        TheLog = Log

        mTimerAbove = New Timers.Timer
        mTimerAbove.AutoReset = False

        mTimerBelow = New Timers.Timer
        mTimerBelow.AutoReset = False
    End Sub

    Public Property SilenceStartTrigger As TimeSpan
        Get
            Return _StartTrigger
        End Get
        Set(value As TimeSpan)
            _StartTrigger = value
            ' The image buffer windows start from the default triggers and are recomputed in the
            ' trigger setters.
            ' Example: a 2 s start trigger gives 10 + 2 = 12 s of history.
            mSilenceStartedImageBufferTime = TimeSpan.FromSeconds(IMG_PRE_SILENCE_BUFFER) + value
        End Set
    End Property

    Public Property SilenceEndTrigger As TimeSpan
        Get
            Return _EndTrigger
        End Get
        Set(value As TimeSpan)
            _EndTrigger = value
            ' Reads the current start trigger, so set SilenceStartTrigger first; a 3 s end trigger
            ' with a 2 s start trigger keeps 1 + 2 + 3 = 6 s for the end image.
            mSilenceEndedImageBufferTime = TimeSpan.FromSeconds(1) + SilenceStartTrigger + value '(+ 1 offset)
        End Set
    End Property

    ''' <summary>
    ''' Intervals are copied from the triggers here, so trigger changes made afterwards take effect
    ''' only at the next Start.
    ''' </summary>
    Public Sub Start()
        Enabled = True
        mTimerAbove.Interval = SilenceEndTrigger.TotalMilliseconds
        AddHandler mTimerAbove.Elapsed, AddressOf AboveThreshold
        mTimerBelow.Interval = SilenceStartTrigger.TotalMilliseconds
        AddHandler mTimerBelow.Elapsed, AddressOf BelowThreshold
    End Sub

    ''' <summary>
    ''' Fires once an unbroken quiet run has lasted the start trigger; runs on a thread-pool thread.
    ''' </summary>
    Private Sub BelowThreshold(sender As Object, e As System.Timers.ElapsedEventArgs)
        SyncLock mStateLock
            IsSilent = True
        End SyncLock
    End Sub

    Private Sub AboveThreshold(sender As Object, e As System.Timers.ElapsedEventArgs)
        SyncLock mStateLock
            IsSilent = False
        End SyncLock
    End Sub

    ''' <summary>
    ''' Only clears Enabled, which makes SetPeakValues ignore further samples.
    ''' </summary>
    Public Sub [Stop]()
        Enabled = False
    End Sub

    ''' <summary>
    ''' Called for every incoming sample. With threshold 10 and Both, left 0.05 and right 0.2 give 5
    ''' and 20, so the sample is loud because both channels must be below the threshold.
    ''' </summary>
    Public Sub SetPeakValues(ByRef fLeft As Single, ByRef fRight As Single, ByRef timestampUtc As Date)
        If Enabled Then
            Dim silentSample As Boolean = False

            Select Case Channels
                Case SilenceChannelsEnum.LeftOnly
                    If (fLeft * 100) < VolumeThreshold Then silentSample = True
                Case SilenceChannelsEnum.RightOnly
                    If (fRight * 100) < VolumeThreshold Then silentSample = True
                Case SilenceChannelsEnum.Both
                    If (fLeft * 100) < VolumeThreshold AndAlso (fRight * 100) < VolumeThreshold Then silentSample = True
            End Select

            ' A quiet sample cancels any pending end timer and closes the loud run; only the first
            ' quiet sample of a run arms the below timer, so the trigger counts wall-clock time
            ' from the start of the run, not sample timestamps.
            If silentSample Then
                mTimerAbove.Enabled = False
                mLastSilenceEndUtc = Date.MinValue

                If mLastSilenceStartUtc = Date.MinValue Then
                    mLastSilenceStartUtc = timestampUtc
                    mTimerBelow.Enabled = True
                End If
            Else
                mTimerBelow.Enabled = False
                mLastSilenceStartUtc = Date.MinValue

                If mLastSilenceEndUtc = Date.MinValue Then
                    mLastSilenceEndUtc = timestampUtc
                    mTimerAbove.Enabled = True
                End If
            End If

            If GenerateImage Then
                Dim pvItem As New PeakEvent(fLeft, fRight, timestampUtc)

                SyncLock mPeakLock
                mStartPeakValues.Add(pvItem)
                mEndPeakValues.Add(pvItem)

                ' Samples arrive in time order, so trimming stops at the first entry inside the
                ' window; with the 12 s window and a sample at 12:00:20, entries before 12:00:08
                ' are removed.
                While mStartPeakValues.Count <> 0
                    If mStartPeakValues(0).TimeUtc >= (timestampUtc - mSilenceStartedImageBufferTime) Then Exit While
                    mStartPeakValues.RemoveAt(0)
                End While

                While mEndPeakValues.Count <> 0
                    If mEndPeakValues(0).TimeUtc >= (timestampUtc - mSilenceEndedImageBufferTime) Then Exit While
                    mEndPeakValues.RemoveAt(0)
                End While
                End SyncLock
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only a real change acts, so a repeated fire with the same state raises nothing.
    ''' </summary>
    Private Property IsSilent As Boolean
        Get
            Return _IsSilent
        End Get
        Set(value As Boolean)
            If value <> _IsSilent Then
                _IsSilent = value

                If _IsSilent Then
                    ' Backdates the start by the trigger because the timer fired that long after
                    ' the first quiet sample; a fire at 12:00:05 with a 2 s trigger gives
                    ' 12:00:03.
                    mCacheLastSilenceStartUtc = Date.Now.ToUniversalTime - SilenceStartTrigger
                    OnSilenceDetected()
                Else
                    mCacheLastSilenceEndUtc = Date.Now.ToUniversalTime - SilenceEndTrigger
                    OnSilenceEnded()
                End If
            End If
        End Set
    End Property

    Private Sub OnSilenceDetected()
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        ' Disposes the previous start image before building the new one.
        If mStartImage IsNot Nothing Then mStartImage.Dispose()

        Try
            Dim pvClone As List(Of PeakEvent)
            SyncLock mPeakLock
                ' Copies under the lock so the drawing below does not block SetPeakValues.
                pvClone = mStartPeakValues.ToArray.ToList 'Get a cloned copy of events incase incoming stream is active.
            End SyncLock
            ' CreateBaseImage returns Nothing when images are off, a size is not positive, the
            ' list is empty or drawing fails; the overlays are then skipped but the event is still
            ' raised.
            mStartImage = CreateBaseImage(pvClone) 'The bitmap only contains the base image for our silence event.

            If mStartImage IsNot Nothing Then
                Dim ptsNdxStart As Date = pvClone(0).TimeUtc
                Dim ptsNdxEnd As Date = pvClone(pvClone.Count - 1).TimeUtc

                Using newGraphic As Graphics = Graphics.FromImage(mStartImage)
                    ' Places the silence start on the window's time axis; over a 12 s window, a
                    ' start 10 s in gives 10 + 500 × 10/12 ≈ 427 at the default width.
                    Dim starXPos As Integer = CInt(GRAPH_LEFT_MARGIN + ((ImageWidth - GRAPH_LEFT_MARGIN - GRAPH_RIGHT_MARGIN) * ((mCacheLastSilenceStartUtc - ptsNdxStart).Ticks / (ptsNdxEnd - ptsNdxStart).Ticks)))

                    newGraphic.DrawLine(Pens.LightGray, starXPos, GRAPH_TOP_MARGIN, starXPos, 129)

                    ' Same vertical mapping as the red threshold line; threshold 10 gives 130 − 12
                    ' = 118, and the text is drawn with its bottom on that line.
                    Dim algThresholdPos As Integer = CInt(130 - (120 * (VolumeThreshold / 100)))
                    Dim algThresholdText As String = "THRESHOLD: " & VolumeThreshold & "%"
                    Dim algThresholdSize As SizeF = newGraphic.MeasureString(algThresholdText, mImageFont)
                    newGraphic.DrawString(algThresholdText, mImageFont, Brushes.Red, 12, algThresholdPos - algThresholdSize.Height)

                    ' Dots on the baseline mark the silence start and the right edge, where the
                    ' trigger fired.
                    Dim algEllipseY As Integer = ImageHeight - GRAPH_BOTTOM_MARGIN
                    newGraphic.FillEllipse(Brushes.Black, starXPos - CInt(IMG_ELLIPSE_WIDTH / 2), algEllipseY - CInt(IMG_ELLIPSE_WIDTH / 2), IMG_ELLIPSE_WIDTH, IMG_ELLIPSE_WIDTH)
                    newGraphic.FillEllipse(Brushes.Black, ImageWidth - GRAPH_RIGHT_MARGIN - CInt(IMG_ELLIPSE_WIDTH / 2), algEllipseY - CInt(IMG_ELLIPSE_WIDTH / 2), IMG_ELLIPSE_WIDTH, IMG_ELLIPSE_WIDTH)

                    Dim algLabelY As Integer = ImageHeight
                    Dim algLabelText As String = "Below Threshold"
                    Dim algLabelSize As SizeF = newGraphic.MeasureString(algLabelText, mImageFont)
                    ' Centres the label over the marker, or pins it to the left margin when
                    ' centring would cross it.
                    If starXPos - algLabelSize.Width / 2 >= GRAPH_LEFT_MARGIN Then
                        newGraphic.DrawString(algLabelText, mImageFont, Brushes.Black, starXPos - algLabelSize.Width / 2, GRAPH_TOP_MARGIN + 20) 'Below Threshold
                    Else
                        newGraphic.DrawString(algLabelText, mImageFont, Brushes.Black, GRAPH_LEFT_MARGIN, GRAPH_TOP_MARGIN + 20) 'Below Threshold
                    End If

                    algLabelText = "Silence Trigger"
                    algLabelSize = newGraphic.MeasureString(algLabelText, mImageFont)
                    If (starXPos + algLabelSize.Width / 2) < (ImageWidth - GRAPH_RIGHT_MARGIN) Then
                        newGraphic.DrawString(algLabelText, mImageFont, Brushes.Black, ImageWidth - GRAPH_RIGHT_MARGIN - algLabelSize.Width - 2, algLabelY - algLabelSize.Height - 2) 'Silence Trigger
                    Else
                        newGraphic.DrawString(algLabelText, mImageFont, Brushes.Black, ImageWidth - GRAPH_RIGHT_MARGIN, algLabelY - algLabelSize.Height - 2) 'Silence Trigger
                    End If

                    ' Window times are shown in local HH:mm:ss at the top corners, with the
                    ' silence start centred over the marker at y 20 under the same left clamp.
                    Dim algLabeltextUtc As Date = ptsNdxStart.ToLocalTime
                    algLabelText = algLabeltextUtc.ToString("HH:mm:ss")
                    algLabelSize = newGraphic.MeasureString(algLabelText, mImageFont)
                    newGraphic.DrawString(algLabelText, mImageFont, Brushes.Black, GRAPH_LEFT_MARGIN, GRAPH_TOP_MARGIN - 2) 'Start of Graph

                    algLabeltextUtc = mCacheLastSilenceStartUtc.ToLocalTime
                    algLabelText = algLabeltextUtc.ToString("HH:mm:ss")
                    algLabelSize = newGraphic.MeasureString(algLabelText, mImageFont)
                    If starXPos - algLabelSize.Width / 2 >= GRAPH_LEFT_MARGIN Then
                        newGraphic.DrawString(algLabelText, mImageFont, Brushes.Black, starXPos - CInt(algLabelSize.Width / 2), 20) 'Start of Silence Time
                    Else
                        newGraphic.DrawString(algLabelText, mImageFont, Brushes.Black, GRAPH_LEFT_MARGIN, 20) 'Start of Silence Time
                    End If

                    algLabeltextUtc = ptsNdxEnd.ToLocalTime
                    algLabelText = algLabeltextUtc.ToString("HH:mm:ss")
                    algLabelSize = newGraphic.MeasureString(algLabelText, mImageFont)
                    newGraphic.DrawString(algLabelText, mImageFont, Brushes.Black, ImageWidth - GRAPH_RIGHT_MARGIN - algLabelSize.Width, GRAPH_TOP_MARGIN - 2) 'End of Graph
                End Using

                Console.WriteLine("Silence Started")
            End If
        Catch ex As Exception
            ___BRDebug.AppendException(___BRDebug.DebugMode, ex)
        End Try

        ' The end time MinValue marks silence still running; times are converted to local.
        RaiseEvent SilenceStarted(Me, New SilenceEventArgs(mCacheLastSilenceStartUtc.ToLocalTime, Date.MinValue))
        ___BRDebug.ExitMethod2(DebugMode.Normal, "")
    End Sub

    Private Sub OnSilenceEnded()
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        ' Disposes the previous end image before building the new one.
        If mEndImage IsNot Nothing Then mEndImage.Dispose()

        Try
            Dim pvClone As List(Of PeakEvent)
            SyncLock mPeakLock
                pvClone = mEndPeakValues.ToArray.ToList
            End SyncLock
            mEndImage = CreateBaseImage(pvClone)

            ' The end image carries only the waveform and the two window times.
            If mEndImage IsNot Nothing Then
                Dim ptsNdxStart As Date = pvClone(0).TimeUtc
                Dim ptsNdxEnd As Date = pvClone(pvClone.Count - 1).TimeUtc

                Using newGraphic As Graphics = Graphics.FromImage(mEndImage)
                    Dim algLabelText As String
                    Dim algLabelSize As SizeF

                    Dim algLabeltextUtc As Date = ptsNdxStart.ToLocalTime
                    algLabelText = algLabeltextUtc.ToString("HH:mm:ss")
                    algLabelSize = newGraphic.MeasureString(algLabelText, mImageFont)
                    newGraphic.DrawString(algLabelText, mImageFont, Brushes.Black, GRAPH_LEFT_MARGIN, GRAPH_TOP_MARGIN - 2) 'Start of Graph

                    algLabeltextUtc = ptsNdxEnd.ToLocalTime
                    algLabelText = algLabeltextUtc.ToString("HH:mm:ss")
                    algLabelSize = newGraphic.MeasureString(algLabelText, mImageFont)
                    newGraphic.DrawString(algLabelText, mImageFont, Brushes.Black, ImageWidth - GRAPH_RIGHT_MARGIN - algLabelSize.Width, GRAPH_TOP_MARGIN - 2) 'End of Graph
                End Using

                Console.WriteLine("Silence Ended")
            End If
        Catch ex As Exception
            ___BRDebug.AppendException(___BRDebug.DebugMode, ex)
        End Try

        ' The start passed here is the cached value from the last SilenceStarted; both caches are
        ' cleared afterwards.
        RaiseEvent SilenceStopped(Me, New SilenceEventArgs(mCacheLastSilenceStartUtc.ToLocalTime, mCacheLastSilenceEndUtc.ToLocalTime))

        mCacheLastSilenceStartUtc = Date.MinValue 'Reset Cache!
        mCacheLastSilenceEndUtc = Date.MinValue 'Reset Cache!

        ___BRDebug.ExitMethod2(DebugMode.Normal, "")
    End Sub

    ''' <summary>
    ''' May be Nothing; the image belongs to the detector and is replaced on the next silence start.
    ''' </summary>
    ReadOnly Property StartImage As Image
        Get
            Return mStartImage
        End Get
    End Property

    ReadOnly Property EndImage As Image
        Get
            Return mEndImage
        End Get
    End Property

    ''' <summary>
    ''' One sample as passed to SetPeakValues.
    ''' </summary>
    Class PeakEvent
        Public LeftValue As Single
        Public RightValue As Single
        Public TimeUtc As Date

        Sub New(ByRef iLeft As Single, ByRef iRight As Single, ByRef dtTimeUtc As Date)
            LeftValue = iLeft
            RightValue = iRight
            TimeUtc = dtTimeUtc
        End Sub
    End Class

#Region "Silence Event Class."

    ''' <summary>
    ''' Both times are local; SilenceEndTime is MinValue while silence continues.
    ''' </summary>
    Public Class SilenceEventArgs
        Inherits EventArgs

        Public SilenceStartTime As Date
        Public SilenceEndTime As Date

        Sub New(dtStartTime As Date, dtEndTime As Date)
            SilenceStartTime = dtStartTime
            SilenceEndTime = dtEndTime
        End Sub
    End Class

#End Region

    ''' <summary>
    ''' Renders the peaks as a filled area chart scaled linearly across the first to last sample
    ''' time; an empty list makes peaks(0) throw, which the catch turns into Nothing.
    ''' </summary>
    Private Function CreateBaseImage(ByRef peaks As List(Of SilenceDetector.PeakEvent)) As Image
        ___BRDebug.EnterMethod()

        If ImageWidth <= 0 OrElse ImageHeight <= 0 OrElse GenerateImage = False Then
            ___BRDebug.ExitMethod()
            Return Nothing
        End If

        Dim mainImage As Bitmap = Nothing
        Dim mainPath As New GraphicsPath
        Dim mainGraph As Graphics = Nothing
        Dim mainPoints As New List(Of Point)

        Dim algPercent As Double
        Dim algTime As DateTime
        Dim algXpos As Integer
        Dim algValue As Double

        Dim algThresholdPos As Integer = CInt(130 - (120 * (VolumeThreshold / 100)))

        Try
            mainImage = New Bitmap(ImageWidth, ImageHeight)
            mainGraph = Graphics.FromImage(mainImage)

            mainGraph.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            mainGraph.FillRectangle(BackgroundBrush, mainGraph.ClipBounds)

            Dim startTime As Date = peaks(0).TimeUtc
            Dim endTime As Date = peaks(peaks.Count - 1).TimeUtc

            'Reduce data points and create points array.
            For ndx As Integer = 0 To peaks.Count - 1
                Select Case Channels
                    Case SilenceDetector.SilenceChannelsEnum.LeftOnly
                        algValue = peaks(ndx).LeftValue
                    Case SilenceDetector.SilenceChannelsEnum.RightOnly
                        algValue = peaks(ndx).RightValue
                    Case SilenceDetector.SilenceChannelsEnum.Both
                        ' Both plots the channel average, so 0.2 and 0.4 plot as 0.3.
                        algValue = (peaks(ndx).LeftValue + peaks(ndx).RightValue) / 2
                End Select

                ' Maps a peak to y: at the default size 0 gives the baseline 130, 0.5 gives 150 −
                ' 20 − 60 = 70 and 1 gives the top 10.
                algValue = ImageHeight - GRAPH_BOTTOM_MARGIN - ((ImageHeight - GRAPH_TOP_MARGIN - GRAPH_BOTTOM_MARGIN) * algValue)
                algTime = peaks(ndx).TimeUtc
                ' When the first and last times are equal the ratio is 0/0, which is NaN and fails
                ' the range test, so no points are added and only the frame is drawn.
                algPercent = (algTime - startTime).Ticks / (endTime - startTime).Ticks
                If algPercent >= 0 AndAlso algPercent <= 1 Then
                    ' The 130 and 510 border values match the plot area only at the default
                    ' 520 × 150 size.
                    algXpos = CInt(GRAPH_LEFT_MARGIN + ((ImageWidth - GRAPH_LEFT_MARGIN - GRAPH_RIGHT_MARGIN) * algPercent))
                    mainPoints.Add(New Point(algXpos, CInt(algValue)))
                End If
            Next

            'Create path (filled in area below peak line)
            Dim pttMin1, pttMin2 As Point
            ' Each segment adds a closed quadrilateral from the peak line down to the image
            ' bottom, and the path's region is filled in light steel blue.
            For ndx As Integer = 1 To mainPoints.Count - 1
                pttMin2 = mainPoints(ndx)
                pttMin1 = mainPoints(ndx - 1)

                mainPath.AddLine(pttMin1.X, pttMin1.Y, pttMin2.X, pttMin2.Y) 'Top Line
                mainPath.AddLine(pttMin2.X, pttMin2.Y, pttMin2.X, ImageHeight) 'Right Side
                mainPath.AddLine(pttMin2.X, ImageHeight, pttMin1.X, ImageHeight) 'Bottom Line
                mainPath.AddLine(pttMin1.X, ImageHeight, pttMin1.X, pttMin1.Y) 'Left Side
                mainPath.CloseFigure()

                Using algRegion As New Region(mainPath)
                    mainGraph.FillRegion(Brushes.LightSteelBlue, algRegion)
                End Using
            Next

            'Draw peak line.
            For ndx As Integer = 1 To mainPoints.Count - 1
                pttMin1 = mainPoints(ndx - 1)
                pttMin2 = mainPoints(ndx)
                mainGraph.DrawLine(mImagePen, pttMin1.X, pttMin1.Y, pttMin2.X, pttMin2.Y)
            Next

            mainGraph.FillRectangle(BackgroundBrush, 0, ImageHeight - GRAPH_BOTTOM_MARGIN, ImageWidth, GRAPH_BOTTOM_MARGIN) 'Fill in bottom in case peaklines drew below the origin, which happens as any part of the line is plotted.
            'Draw the outlines for the graph.
            mainGraph.DrawLine(Pens.Black, GRAPH_LEFT_MARGIN, GRAPH_TOP_MARGIN, GRAPH_LEFT_MARGIN, 130) 'Left Border
            mainGraph.DrawLine(Pens.Black, GRAPH_LEFT_MARGIN, 130, 510, 130) 'Bottom Border
            mainGraph.DrawLine(Pens.Black, 510, 130, 510, GRAPH_TOP_MARGIN) 'Right Border
            algThresholdPos = CInt(130 - (120 * (VolumeThreshold / 100)))
            ' Red line across the plot at the threshold height, the same height used for the label
            ' in OnSilenceDetected.
            mainGraph.DrawLine(Pens.Red, GRAPH_LEFT_MARGIN + 1, algThresholdPos, 509, algThresholdPos) 'Mark the Threshold for algorithm.
            mainGraph.DrawRectangle(Pens.Black, 0, 0, ImageWidth - 1, ImageHeight - 1) 'outline

        Catch ex As Exception
            ___BRDebug.AppendException(DebugMode.Normal, ex)
            If mainImage IsNot Nothing Then
                mainImage.Dispose()
                mainImage = Nothing
            End If
        Finally
            ' Runs on success and failure; assigning the function name here returns the bitmap, or
            ' Nothing after the catch disposed it.
            If mainPath IsNot Nothing Then mainPath.Dispose()
            If mainGraph IsNot Nothing Then mainGraph.Dispose()

            CreateBaseImage = mainImage

            ___BRDebug.ExitMethod()
        End Try
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' With disposing true, releases the images, drawing objects and timers; the flag is set either
    ''' way so later calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                mStartImage?.Dispose()
                mEndImage?.Dispose()
                mImageFont.Dispose()
                mImagePen.Dispose()
                BackgroundBrush?.Dispose()
                mTimerAbove?.Dispose()
                mTimerBelow?.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' No finalizer work is left once Dispose has run.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
