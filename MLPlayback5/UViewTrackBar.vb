' Draws a two-day, 48-hour timeline for a UIViewModel and lets the user drag, double-click and
' wheel-zoom the view's viewport on it. CreateBitmap renders the static layers into an off-screen
' bitmap: day labels, hour ticks, recorded segments and coloured event bars in fixed rows. The
' Paint handler copies that bitmap and overlays the selection, the viewport rectangle and the
' cursor marker. Resizing, assigning a View and the view's load status changes rebuild the bitmap,
' while cursor, selection and viewport changes only repaint. Mouse down, move and up track a new
' viewport in mTrackStart and mTrackEnd and commit it with SetViewPort, and a message filter turns
' wheel messages over the control into ZoomAroundPoint calls.
Imports System.Threading
Imports GaldeLio.MLCore5

Partial Public Class UViewTrackBar
    Inherits UserControl
    Implements IMessageFilter

#Region "Class Level Declarations"

    ''' <summary>
    ''' Height in pixels of the hour band, which sits just under the day labels and holds both the
    ''' segment blocks and the hour ticks.
    ''' </summary>
    Private Const SegmentsHeight As Integer = 24

    ''' <summary>
    ''' Set on mouse down when the press lands inside the painted viewport rectangle, which means
    ''' the drag moves the existing viewport rather than centring a new one.
    ''' </summary>
    Private mbTrackMoving As Boolean
    ''' <summary>
    ''' Distance from the viewport start to the grab point, or half the viewport length when the
    ''' press is outside it; it is passed to GetTrackingView on every move.
    ''' </summary>
    Private mTrackOffset As TimeSpan


#End Region

#Region "Events"

    Public Event BeginTracking(sender As Object, e As System.EventArgs)
    Public Event EndTracking(sender As Object, e As System.EventArgs)
    Public Event Tracking(sender As Object, e As TrackingEventArgs)
    Public Event HourDrawn(sender As Object, e As TrackBarDrawingEventArgs)

#End Region

#Region "Private Variables"

#Region "View Related"

    Private WithEvents mView As UIViewModel

    Private _Bitmap As Bitmap

    Private _selectionBrush As SolidBrush
    Private _SelectionPen As Pen
    Private mHourFont As Font, mCursorPen As Pen, mStringFormat As StringFormat

    ''' <summary>
    ''' True between a left mouse down and the matching mouse up; while it is set, Paint draws the
    ''' viewport from mTrackStart and mTrackEnd instead of from the view.
    ''' </summary>
    Private mbTracking As Boolean
    Private mTrackStart As TimeSpan, mTrackEnd As TimeSpan

    'Image generation 
    Private mCreateBitmapEvent As ManualResetEvent
    ''' <summary>
    ''' The viewport rectangle from the last paint, kept for the hit tests in the mouse handlers.
    ''' </summary>
    Private mViewPortRect As Rectangle
    ''' <summary>
    ''' Height of the day label row, measured while drawing the labels; it starts at 0.
    ''' </summary>
    Private mDayTextHeight As Integer

    ''' <summary>
    ''' One cached SolidBrush per event colour, so rebuilding the bitmap does not create a new brush
    ''' for every row; entries are never removed.
    ''' </summary>
    Private ReadOnly mHardwareBrushes As Dictionary(Of Color, SolidBrush)

#End Region

#End Region

#Region "Properties"

    Public Property View() As UIViewModel
        Get
            Return mView
        End Get
        Set(ByVal value As UIViewModel)
            ' The old bindings are removed first so that a second assignment does not add a
            ' duplicate binding for the same property.
            If DataBindings("CursorPosition") IsNot Nothing Then DataBindings.Remove(DataBindings("CursorPosition"))
            If DataBindings("SelectionLengthChanged") IsNot Nothing Then DataBindings.Remove(DataBindings("SelectionLengthChanged"))
            mView = value
            ' The bitmap is rebuilt for the new view, or reduced to the empty grid and hour labels
            ' when the value is Nothing.
            Call CreateBitmap()
            If mView IsNot Nothing Then
                ' These bindings act as change notifications: the setters of CursorPosition and
                ' SelectionLengthChanged ignore the pushed value and only repaint.
                DataBindings.Add(New Binding("CursorPosition", mView, "CursorPosition"))
                ' The binding targets the Selection object the view has right now; a later
                ' replacement of that object is not followed.
                DataBindings.Add(New Binding("SelectionLengthChanged", mView.Selection, "Length"))
            End If

        End Set
    End Property

    Public Property SelectionLengthChanged() As TimeSpan
        Get
            If mView Is Nothing Then Return TimeSpan.Zero
            Return mView.Selection.Length
        End Get
        Set(ByVal value As TimeSpan)
            ' Refresh must run on the UI thread, so a value pushed from another thread is
            ' marshalled with Invoke.
            Dim d As Action = (Sub()
                                   Refresh()
                               End Sub)
            If Me.InvokeRequired Then
                Me.Invoke(d)
            Else
                d.Invoke()
            End If
        End Set
    End Property

    Public Property CursorPosition() As Date
        Get
            If mView Is Nothing Then Return Date.MinValue
            Return mView.CursorPosition
        End Get
        Set(ByVal value As Date)
            If Me.InvokeRequired Then
                Me.Invoke(Sub() Me.Refresh())
            Else
                Me.Refresh()
            End If
        End Set
    End Property

#End Region

    Public Sub CreateBitmap()
        If _Bitmap IsNot Nothing Then _Bitmap.Dispose()

        With ClientRectangle
            If .Width = 0 Or .Height = 0 Then Exit Sub

            ' From here until the Set at the end, WaitForBitmapCreation blocks.
            mCreateBitmapEvent.Reset()
            Try
                _Bitmap = New Bitmap(.Width, .Height)
            Catch ex As Exception
                ' If allocation fails, the event is set again so waiters are released; _Bitmap
                ' keeps the disposed bitmap.
                mCreateBitmapEvent.Set()
                Exit Sub
            End Try

            Dim gr = Graphics.FromImage(_Bitmap)
            ' These fills use mDayTextHeight as left by the previous build, since the label height
            ' is measured only further down.
            gr.FillRectangle(Brushes.White, 0, 0, .Width, mDayTextHeight)
            ' The left half is shaded for the current day and the right half for the following
            ' day.
            gr.FillRectangle(Brushes.LightGray, New Rectangle(.Left, mDayTextHeight, .Width / 2, .Height))
            gr.FillRectangle(Brushes.DarkGray, New Rectangle(.Width / 2, mDayTextHeight, (.Width / 2) + 1, .Height))

            If mView IsNot Nothing Then
                ' Each segment is placed by its start's distance from CurrentDay as a share of two
                ' days. With a width of 960, a start at 06:00 on CurrentDay gives 6/48 = 0.125 and
                ' x = 120, and a 30-minute length gives 10 pixels.
                For Each segment In mView.Segments
                    Dim ts As TimeSpan = segment.StartTimeUTC.ToLocalTime - mView.CurrentDay
                    ' Duration takes the absolute value, so a segment starting before CurrentDay
                    ' is drawn as far to the right as it is early.
                    ts = ts.Duration
                    Dim pct As Double = ts.TotalMilliseconds / TimeSpan.FromDays(2).TotalMilliseconds
                    Dim x As Integer = Math.Ceiling(.Width * pct)
                    ts = TimeSpan.FromMilliseconds(segment.LengthMs)
                    ts = ts.Duration
                    pct = ts.TotalMilliseconds / TimeSpan.FromDays(2).TotalMilliseconds
                    Dim width As Integer = Math.Ceiling(.Width * pct)
                    ' Very short segments are still drawn one pixel wide.
                    If width < 1 Then width = 1
                    gr.FillRectangle(Brushes.CornflowerBlue, x, 1 + mDayTextHeight, width, SegmentsHeight)
                Next
            End If

            ' Each hour gets an equal share of the width: 960 pixels give 20 per hour.
            Dim hourWidth As Double = .Width / 48
            Dim hrStr As String
            If mView IsNot Nothing Then
                hrStr = mView.CurrentDay.ToString("ddd " & Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)
                Dim sz As SizeF = TextRenderer.MeasureText(hrStr.ToUpper, mHourFont)
                ' Comparing a Date with Nothing compares it with Date.MinValue, so the labels are
                ' drawn only once the view has a real day.
                If mView.CurrentDay <> Nothing Then
                    ' Each label is centred over its half, at a quarter and three quarters of the
                    ' width.
                    gr.DrawString(hrStr.ToUpper, mHourFont, Brushes.Black, CSng((.Width / 4) - (sz.Width / 2)), 0.0!)
                    hrStr = mView.CurrentDay.AddDays(1).ToString("ddd " & Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)
                    sz = TextRenderer.MeasureText(hrStr.ToUpper, mHourFont)
                    gr.DrawString(hrStr.ToUpper, mHourFont, Brushes.Black, CSng((.Width * 0.75) - (sz.Width / 2)), 0.0!)
                End If
                ' The stored height comes from the measure of the first day's label.
                mDayTextHeight = sz.Height
            End If

            gr.DrawLine(Pens.Black, 0, mDayTextHeight, .Width, mDayTextHeight)

            Dim idx As Integer
            For hr As Integer = 0 To 47
                If hr > 23 Then
                    ' Hours 24 to 47 belong to the second day and are relabelled 00 to 23.
                    idx = hr - 24
                Else
                    idx = hr
                End If
                ' A tick at the left edge of each hour cell; the label is centred in that cell,
                ' both ways, without wrapping.
                gr.DrawLine(Pens.Black, CSng(hourWidth * hr), mDayTextHeight, CSng(hourWidth * hr), mDayTextHeight + SegmentsHeight)
                Dim sz As SizeF = gr.MeasureString(idx.ToString("D2"), mHourFont)
                Dim rct As New Rectangle(hourWidth * hr, mDayTextHeight, hourWidth, SegmentsHeight)
                gr.DrawString(idx.ToString("D2"), mHourFont, Brushes.Black, rct, mStringFormat)
            Next

            gr.DrawLine(Pens.Black, 0, mDayTextHeight + SegmentsHeight, .Width, mDayTextHeight + SegmentsHeight)

            ' Fixed rows five pixels apart, independent of the label height; each event bar below
            ' is 4 pixels high at a y between 50 and 80, so it falls between two of these lines.
            gr.DrawLine(Pens.Black, 0, 49, ClientSize.Width, 49)
            gr.DrawLine(Pens.Black, 0, 54, ClientSize.Width, 54)
            gr.DrawLine(Pens.Black, 0, 59, ClientSize.Width, 59)
            gr.DrawLine(Pens.Black, 0, 64, ClientSize.Width, 64)
            gr.DrawLine(Pens.Black, 0, 69, ClientSize.Width, 69)
            gr.DrawLine(Pens.Black, 0, 74, ClientSize.Width, 74)

            If mView IsNot Nothing Then
                If mView.Events IsNot Nothing AndAlso mView.Events.Rows.Count > 0 Then ' Only add those that will show in our day
                    Dim dr As SolidBrush = Nothing, start As Single, ed As Single, endTime As Date, BarPaint As Single, t As TimeSpan
                    ' Keeps events that start before the end of the two-day window and end after
                    ' its start, or are still open, comparing in UTC as the table stores times.
                    Dim rows As DataRow() = mView.Events.Select("StartTime <= '" & mView.CurrentDay.AddDays(2).ToUniversalTime & "' AND (EndTime >= '" & mView.CurrentDay.ToUniversalTime & "' OR EndTime IS NULL)")
                    For i As Integer = 0 To rows.GetUpperBound(0)
                        Dim row As DataRow = rows(i)
                        If row IsNot Nothing Then
                            With row
                                ' An event starting before the window is clipped to the left edge.
                                If CDate(.Item("StartTime")).ToLocalTime < mView.CurrentDay Then ' This time is before midnight of the previous day so we just start at this days 0
                                    start = 0
                                Else
                                    t = CDate(.Item("StartTime")).ToLocalTime.Subtract(mView.CurrentDay)
                                    t = t.Duration
                                    ' Start is rounded up and end rounded down to whole pixels, so
                                    ' adjacent events do not overlap.
                                    start = t.TotalMilliseconds / TimeSpan.FromDays(2).TotalMilliseconds
                                    start = Math.Ceiling(ClientRectangle.Width * start)
                                End If

                                If IsDBNull(.Item("EndTime")) Then
                                    ' An event with no end is drawn up to the present moment.
                                    endTime = DateTime.Now
                                Else
                                    endTime = CDate(.Item("EndTime")).ToLocalTime
                                End If
                                t = endTime.Subtract(mView.CurrentDay)
                                t = t.Duration
                                ed = t.TotalMilliseconds / TimeSpan.FromDays(2).TotalMilliseconds
                                ed = Math.Floor(ClientRectangle.Width * ed)

                                ' The type picks both the colour and the fixed row: 50 MIDI
                                ' trigger, 55 function, 60 GSC, 65 external relay, 70 stopped, 75
                                ' local, 80 any other automation subtype.
                                Select Case .Item("Type")
                                    Case [Event].EventTypeEnum.Stopped
                                        dr = Brushes.Red
                                        BarPaint = 70.0
                                    Case [Event].EventTypeEnum.Local
                                        ' A missing colour is read as 0, which Color.FromArgb
                                        ' turns into fully transparent black.
                                        Dim clr = Color.FromArgb(CInt(If(IsDBNull(.Item("LocalColour")), 0, .Item("LocalColour"))))
                                        dr = GetHardwareBrush(clr)
                                        BarPaint = 75.0
                                    Case [Event].EventTypeEnum.Automation
                                        ' A missing or blank SubType is read as 0 before it is
                                        ' matched.
                                        Select Case CInt(If(IsDBNull(.Item("SubType")), 0, Val(.Item("SubType"))))
                                            Case [Event].SubTypeEnum.STFunction
                                                dr = Brushes.YellowGreen
                                                BarPaint = 55.0
                                            Case [Event].SubTypeEnum.STGaldeLioGSC
                                                dr = Brushes.Purple
                                                BarPaint = 60.0
                                            Case [Event].SubTypeEnum.STExtRelay
                                                dr = Brushes.DodgerBlue
                                                BarPaint = 65.0
                                            Case [Event].SubTypeEnum.STMIDITrigger
                                                dr = Brushes.DarkCyan
                                                BarPaint = 50.0
                                            Case Else
                                                dr = Brushes.Black
                                                BarPaint = 80.0
                                        End Select
                                End Select
                                If dr IsNot Nothing Then
                                    ' A bar is never narrower than one pixel, so brief events stay
                                    ' visible.
                                    If ed - start < 1 Then
                                        ed = start + 1
                                    End If
                                    Try
                                        gr.FillRectangle(dr, start, BarPaint, ed - start, 4)
                                    Catch ex As Exception

                                    End Try
                                End If
                            End With
                        End If
                    Next

                End If
            End If

            gr.Dispose()

            ' CreateBitmap can be called from a worker thread; Invoke waits for the repaint, so it
            ' is finished before the event is set below.
            If Me.InvokeRequired Then
                Me.Invoke(Sub() Me.Refresh())
            Else
                Refresh()
            End If


            mCreateBitmapEvent.Set()

        End With
    End Sub

    Public Sub WaitForBitmapCreation()
        ' Returns at once when no build is running, because the event is created signalled.
        mCreateBitmapEvent.WaitOne()
    End Sub

    ''' <summary>
    ''' New constructor.
    ''' </summary>
    Public Sub New()
        ' Painting happens only in the Paint handler, double-buffered, and any resize triggers a
        ' full repaint.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)

        _selectionBrush = New SolidBrush(Color.FromArgb(127, 255, 191, 0))
        My.Application.Disposables.Add(CType(_selectionBrush, IDisposable))
        _SelectionPen = New Pen(Color.FromArgb(165, 121, 0))
        My.Application.Disposables.Add(CType(_SelectionPen, IDisposable))
        mCursorPen = New Pen(Brushes.Green, 1)
        My.Application.Disposables.Add(CType(mCursorPen, IDisposable))
        mHourFont = New Font("Tahoma", 8)
        My.Application.Disposables.Add(CType(mHourFont, IDisposable))
        mStringFormat = New StringFormat
        mStringFormat.Alignment = StringAlignment.Center
        mStringFormat.FormatFlags = Drawing.StringFormatFlags.NoWrap
        mStringFormat.Trimming = StringTrimming.Character
        mStringFormat.LineAlignment = StringAlignment.Center
        My.Application.Disposables.Add(CType(mStringFormat, IDisposable))
        ' Created signalled so that waiting before the first build does not block.
        mCreateBitmapEvent = New ManualResetEvent(True)
        My.Application.Disposables.Add(CType(mCreateBitmapEvent, IDisposable))

        mHardwareBrushes = New Dictionary(Of Color, SolidBrush)
        ' Last: where the layout scales the control, InitializeComponent already raises Resize, whose
        ' CreateBitmap draws with the fonts, pens and event made above.
        InitializeComponent()
    End Sub

    Private Function GetHardwareBrush(ByRef colour As Color) As SolidBrush
        ' The same brush instance is handed out for every request of a colour.
        If mHardwareBrushes.ContainsKey(colour) Then
            Return mHardwareBrushes(colour)
        Else
            Dim toRet As New SolidBrush(colour)
            mHardwareBrushes.Add(colour, toRet)
            Return toRet
        End If

    End Function

#Region "Mouse Events"

    Private Sub UViewTrackBar_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles Me.MouseDoubleClick
        If e.Button = Windows.Forms.MouseButtons.Left AndAlso mView IsNot Nothing Then

            Dim oldCursor = Cursor
            Cursor = Cursors.WaitCursor

            ' The second press of a double click has already run MouseDown, so mTrackStart and
            ' mTrackEnd describe the range under the pointer.
            mbTracking = True
            Dim ts As TimeSpan
            ts = TimeSpan.FromMilliseconds(TimeSpan.FromDays(2).TotalMilliseconds * (e.X / ClientRectangle.Width))
            Dim selLength As TimeSpan
            selLength = mView.ViewportEnd - mView.ViewportStart

            ' The cursor moves to the middle of the tracked range.
            mView.SetCursorPosition(mTrackStart + TimeSpan.FromTicks((mTrackEnd - mTrackStart).Ticks / 2.0))
            UViewTrackBar_MouseMove(sender, e)
            ' With mbTracking cleared, the MouseUp that ends the double click does not call
            ' SetViewPort.
            mbTracking = False

            Cursor = oldCursor
        End If
    End Sub

    Private Sub UViewTrackBar_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left AndAlso mView IsNot Nothing Then
            mbTracking = True
            mbTrackMoving = CoordIsInViewportRect(e.Location)
            ' The press position becomes a time from CurrentDay: x = 480 of 960 gives 24 hours.
            mTrackStart = TimeSpan.FromMilliseconds(TimeSpan.FromDays(2).TotalMilliseconds * (e.X / ClientRectangle.Width))
            If mbTrackMoving Then
                ' Inside the viewport, the offset keeps the grabbed point under the pointer while
                ' dragging.
                mTrackOffset = GetTimeSpanFromXCoord(e.X) - mView.ViewportStart
            Else
                ' Outside it, the offset is half the viewport length, so the viewport is centred
                ' on the pointer.
                mTrackOffset = TimeSpan.FromTicks((Me.mView.ViewportEnd - Me.mView.ViewportStart).Ticks / 2)
            End If

            ' The tracked range starts with the same length as the current selection.
            mTrackEnd = mTrackStart + mView.Selection.Length

        End If
    End Sub

    Private Function CoordIsInViewportRect(ByRef ptClient As Point) As Boolean
        Return mViewPortRect.Contains(ptClient)
    End Function

    Private Sub UViewTrackBar_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        ' The hit test uses the rectangle from the most recent paint.
        If CoordIsInViewportRect(e.Location) Then
            Cursor = Cursors.Hand
        Else
            Cursor = Cursors.Default
        End If

        If mbTracking Then
            Dim pct As Double = e.X / ClientRectangle.Width
            Dim ts = TimeSpan.FromMilliseconds(TimeSpan.FromDays(2).TotalMilliseconds * pct)
            ' The pointer position is converted the same way as in MouseDown and handed to the
            ' view with the current tracking state.
            mView.GetTrackingView(ts, mTrackStart, mTrackEnd, mTrackOffset)
            Invalidate()
        End If
    End Sub

    Private Sub UViewTrackBar_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If mbTracking AndAlso e.Button = Windows.Forms.MouseButtons.Left Then
            ' A final move applies the release position before the range is committed.
            UViewTrackBar_MouseMove(sender, e)
            mbTracking = False
            ' Save Tracking start....
            mView.SetViewPort(mTrackStart, mTrackEnd)

        End If
    End Sub


#End Region

#Region "Paint"

    Private Sub UViewTrackBar_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        If mView Is Nothing Then Exit Sub

        Try
            ' The bitmap is stretched to the current client size.
            If _Bitmap IsNot Nothing Then e.Graphics.DrawImage(_Bitmap, 0, 0, ClientSize.Width, ClientSize.Height)
        Catch ex As Exception

        End Try

        With ClientRectangle
            Dim start As Integer, ed As Integer, pct As Double
            If mView.Selection.HasSelection AndAlso
               mView.Selection.HasStartTime AndAlso
               mView.Selection.HasEndTime AndAlso
               mView.Selection.EndDate >= mView.CurrentDay AndAlso
               mView.Selection.StartDate <= mView.CurrentDay.AddDays(2) Then
                ' A selection that starts before the window is clipped to the left edge. The
                ' selection keeps its own day, so its ends are placed from their dates.
                If mView.Selection.StartDate < mView.CurrentDay Then
                    start = 0
                Else
                    ' Positions are shares of the two-day window: a selection from 12:00 on
                    ' CurrentDay to 06:00 the next day, at width 960, runs from x 240 to 600.
                    pct = (mView.Selection.StartDate - mView.CurrentDay).TotalMilliseconds / TimeSpan.FromDays(2).TotalMilliseconds
                    start = .Width * pct
                End If

                If mView.Selection.EndDate > mView.CurrentDay.AddDays(2) Then
                    ed = .Width
                Else
                    pct = (mView.Selection.EndDate - mView.CurrentDay).TotalMilliseconds / TimeSpan.FromDays(2).TotalMilliseconds
                    ed = .Width * pct
                End If

                ' The selection band leaves a 5-pixel margin at the top and the bottom.
                e.Graphics.FillRectangle(_selectionBrush, start, 5, ed - start, .Height - 10)
                e.Graphics.DrawRectangle(_SelectionPen, start, 5, ed - start, .Height - 10)

            End If

            'Draw Viewport
            Dim tsStart As TimeSpan, tsEnd As TimeSpan
            If mbTracking Then
                tsStart = mTrackStart
                tsEnd = mTrackEnd
            Else
                tsStart = mView.ViewportStart
                tsEnd = mView.ViewportEnd
            End If

            ' Duration makes a negative offset count as positive, and the results are then kept
            ' within the control's width.
            pct = tsStart.Duration.TotalMilliseconds / TimeSpan.FromDays(2).TotalMilliseconds
            start = .Width * pct
            If start < 0 Then start = 0
            pct = tsEnd.Duration.TotalMilliseconds / TimeSpan.FromDays(2).TotalMilliseconds
            ed = .Width * pct
            If ed >= .Width - 1 Then ed = .Width - 1
            ' Stored here so the mouse handlers can hit test against what was last drawn.
            mViewPortRect = New Rectangle(start, 0, ed - start, .Height - 1)
            Dim clr = Color.FromArgb(127, 255, 0, 0)
            Using viewBrush As New SolidBrush(clr)
                e.Graphics.FillRectangle(viewBrush, mViewPortRect.X, mViewPortRect.Top, mViewPortRect.Width, mViewPortRect.Height + 1)
            End Using

            e.Graphics.DrawRectangle(Pens.DarkRed, mViewPortRect)

            If mView Is Nothing Then Exit Sub
            If mView.CursorPosition >= mView.CurrentDay Then
                If mView.CursorPosition <= mView.CurrentDay.AddDays(2) Then
                    Dim ts = mView.CursorPosition.Subtract(mView.CurrentDay)
                    ts = ts.Duration
                    ' The cursor's position as a share of two days, times the width.
                    Dim x1 As Integer = ts.TotalMilliseconds / TimeSpan.FromDays(2).TotalMilliseconds * .Width
                    e.Graphics.DrawLine(mCursorPen, x1 - 1, 0, x1 - 1, .Height)
                    Dim points(3) As Point

                    ' A small green marker at the top edge and another at the bottom edge bracket
                    ' the cursor line.
                    points(0).X = x1 - 4 : points(0).Y = 0
                    points(1).X = x1 + 3 : points(1).Y = 0
                    points(2).X = x1 : points(2).Y = 3
                    points(3).X = x1 - 2 : points(3).Y = 3
                    e.Graphics.FillPolygon(Brushes.Green, points)

                    points(0).X = x1 - 5 : points(0).Y = .Height
                    points(1).X = x1 - 2 : points(1).Y = .Height - 3
                    points(2).X = x1 : points(2).Y = .Height - 4
                    points(3).X = x1 + 3 : points(3).Y = .Height
                    e.Graphics.FillPolygon(Brushes.Green, points)

                End If
            End If

        End With

    End Sub

#End Region

#Region "Resize"

    Private Sub UViewTrackBar_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        ' Rebuilds at the new size; a zero width or height leaves the bitmap unchanged.
        CreateBitmap()

    End Sub

#End Region

    Private Sub mView_ViewportChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mView.ViewportChanged
        ' The event can come from another thread, so the repaint is marshalled with Invoke.
        Me.Invoke(Sub() Me.Refresh())
    End Sub

    Private Function GetTimeSpanFromXCoord(ByRef x As Integer) As TimeSpan
        If mView Is Nothing Then Return TimeSpan.Zero
        ' Positions outside the client width give zero; x = 240 of 960 gives 12 hours.
        If x < 0 Or x > ClientSize.Width Then Return TimeSpan.Zero
        Dim pct As Double = x / ClientSize.Width
        Return TimeSpan.FromTicks(TimeSpan.FromDays(2).Ticks * pct)
    End Function

    ''' <summary>
    ''' Registered application-wide, so it sees wheel messages that Windows routes to the focused
    ''' window, and acts on them only when the pointer is over this control.
    ''' </summary>
    Public Function PreFilterMessage(ByRef m As System.Windows.Forms.Message) As Boolean Implements System.Windows.Forms.IMessageFilter.PreFilterMessage
        Const WM_MOUSEWHEEL As Int64 = &H20A&
        Const WHEEL_DELTA As Integer = 120
        Dim Handled As Boolean = False
        If m.Msg = WM_MOUSEWHEEL AndAlso mView IsNot Nothing Then
            ' Check if the mouse pointer is over this control
            Dim _pt As Point = Me.PointToClient(MousePosition)
            If Me.ClientRectangle.Contains(_pt) Then
                ' The high word of WParam holds the wheel delta; masked to 16 bits, a backward
                ' notch of -120 reads as 65416, so only a forward notch of exactly 120 compares
                ' equal.
                Dim delta_i As Integer = CInt((m.WParam.ToInt64 >> 16) And &HFFFF)
                ' The zoom centres on the middle of the current viewport, not on the pointer.
                Dim ts As TimeSpan = Me.mView.ViewportStart + TimeSpan.FromTicks((Me.mView.ViewportEnd - Me.mView.ViewportStart).Ticks / 2)

                mView.ZoomAroundPoint(ts, delta_i = WHEEL_DELTA)
                ' Returning True stops the wheel message from being dispatched any further.
                Handled = True
            End If
        End If
        Return Handled
    End Function

    Private Sub UViewTrackBar_HandleCreated(sender As Object, e As EventArgs) Handles Me.HandleCreated
        ' Added and removed with the window handle, so the filter runs only while the control has
        ' one.
        Call Application.AddMessageFilter(Me)
    End Sub

    Private Sub UViewTrackBar_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
        Call Application.RemoveMessageFilter(Me)
    End Sub

    Public Class TrackingEventArgs
        Inherits System.EventArgs

        ''' <summary>
        ''' The start time carried by the event.
        ''' </summary>
        Public StartTime As TimeSpan

        Public Sub New(ByRef start As TimeSpan)
            StartTime = start
        End Sub
    End Class

    Public Class TrackBarDrawingEventArgs
        Inherits System.EventArgs

        ''' <summary>
        ''' The hour carried by the event.
        ''' </summary>
        Public Hour As Integer

        Public Sub New(ByRef hoursDrawn As Integer)
            Hour = hoursDrawn
        End Sub
    End Class

    Private Async Sub mView_StatusChange(sender As Object, e As UIViewModel.EngineEventArgs) Handles mView.StatusChange
        Select Case e.EventType
            Case UIViewModel.PlaybackEngineStatusEnum.LoadDayCompleted
                CreateBitmap()
            Case UIViewModel.PlaybackEngineStatusEnum.EventsLoaded
                CreateBitmap()
            Case UIViewModel.PlaybackEngineStatusEnum.LogOpened
                ' FixCursorTime is cleared for the load of a newly opened log and set again once
                ' the load has finished.
                mView.FixCursorTime = False
                Await mView.LoadDay(True, True, False, True)
                mView.FixCursorTime = True
                ' Redraws after the await, once the new day's data is loaded.
                CreateBitmap()
        End Select
    End Sub

End Class
