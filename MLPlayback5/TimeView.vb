' Draws one day of a recording as a zoomable timeline and turns mouse input on it into cursor
' moves, range selections, drag-and-drop payloads, context-menu commands and wheel zooms, all
' through the UIViewModel held in mView. Loading is driven by notices: a viewport change asks the
' model for events and EPG, and its StatusChange notice copies them into mEvents and mEpg.
' CreateEventsBitmap then draws them into the lanes laid out by CreateEventsDescriptionsBitmap and
' writes each row's screen rectangle back into its UILeft, UITop, UIWidth and UIHeight columns,
' and Redraw invalidates. Paint layers those cached bitmaps with live grid lines, selection and
' playback cursor. Tooltips, menus and drags hit-test the stored rectangles, and snapping reads
' the grid lines rebuilt on each paint, so both follow the last drawing.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Timers
Imports System.Windows.Forms
Imports GaldeLio.Common
Imports GaldeLio.Common5.Common.Controls
Imports GaldeLio.MLCore5
Imports GaldeLio.MLCore5.Common
Imports NAudio.Wave

''' <summary>
''' Implements IMessageFilter so wheel messages anywhere in the application are seen before any
''' control receives them; the filter is registered only while the window handle exists.
''' </summary>
Public Class TimeView
    Implements IMessageFilter
    ''' <summary>
    ''' Distance in pixels either side of a grid line within which a dragged selection edge is
    ''' pulled onto it; with 2, a line at x = 300 catches a pointer at any x from 298 to 302.
    ''' </summary>
    Private Const GRIDLINE_SNAP_PIXELS As Single = 2
    ''' <summary>
    ''' Gap in pixels between the bottom of the banner and the top of the selection lane drawn by
    ''' RenderSelection.
    ''' </summary>
    Private Const SELECTION_PADDING As Integer = 20
    ''' <summary>
    ''' Horizontal travel in pixels, with the left button held and no other action in progress,
    ''' before a press turns into drawing a new selection; a press at x = 100 starts drawing once
    ''' the pointer reaches 96 or 104.
    ''' </summary>
    Private Const SELECT_TOLERANCE_PX As Integer = 4
    ''' <summary>
    ''' Half-width in pixels of the grab zone around each selection edge, and the inset used when
    ''' deciding that the pointer is inside the selection rather than on an edge.
    ''' </summary>
    Private Const GRAB_TOLERANCE As Integer = 2
    ''' <summary>
    ''' Space kept above the first lane and below the last when CreateEventsDescriptionsBitmap
    ''' divides the height; EPG rows also record TOPMARGIN as the top of their hit rectangle.
    ''' </summary>
    Private Const TOPMARGIN As Integer = 42
    Private Const BOTTOMMARGIN As Integer = 22
    ''' <summary>
    ''' Height in pixels of the programme-guide strip under the banner; when EPG is enabled the
    ''' lanes and the selection lane move down and shrink by this amount to leave room for it.
    ''' </summary>
    Private Const EPG_HEIGHT As Integer = 28
    Private Const EVENTS_TIMER_INTERVAL As Integer = 500

    Private Enum EventIconIndexEnum
        StreamMetadata = 0
        Twitter = 1
    End Enum

#Region "Events"
    Public Event SelectionChanged(sender As Object, e As EventArgs)
    ''' <summary>
    ''' Carries the PlaybackEvent a context-menu command applies to; the menu handlers pass the
    ''' object that the right click in TimeView_MouseDown stored in cmsEvent.Tag.
    ''' </summary>
    Public Class PlaybackEventEventArgs
        Inherits EventArgs
        Public Item As PlaybackEvent
        Public Sub New(ByRef theEvent As PlaybackEvent)
            Item = theEvent
        End Sub
    End Class
    Public Event AddToCompilation(sender As Object, e As PlaybackEventEventArgs)
    Public Event FindInList(sender As Object, e As PlaybackEventEventArgs)
    Public Event SelectThisItem(sender As Object, e As PlaybackEventEventArgs)
    Public Event SelectUpToNextItem(sender As Object, e As PlaybackEventEventArgs)
    Public Event AddSelectionToCompilation(sender As Object, e As EventArgs)
    Public Event ExportSelection(sender As Object, e As EventArgs)
#End Region

    ''' <summary>
    ''' Source of all day, viewport, selection and cursor state; WithEvents wires its
    ''' SelectionChanged, StatusChange and ViewportChanged notices to the handlers below, and most
    ''' entry points return early while it is Nothing.
    ''' </summary>
    Private WithEvents mView As UIViewModel

    Friend Enum CursorTypeEnum
        [Default] = 0
        SizeWe = 1
        SizeAll = 2
        Prohibited = 3
    End Enum
    ''' <summary>
    ''' Tracks what the left button is doing, or would do on the next press; the Preview values are
    ''' set while hovering, their counterparts while a button is held, and MouseUp returns it to
    ''' None.
    ''' </summary>
    Friend Enum MouseActionEnum
        None = 0
        PreviewDrawSelection ' a mouse button isn't depressed yet
        PreviewMoveSelectionStart
        PreviewMoveSelectionEnd
        DrawSelection        ' a mouse button is depressed
        MoveSelectionStart
        MoveSelectionEnd
        Prohibited
        DragDropSelection
        DragDropEvent
    End Enum
#Region "Private classes"
    Private Enum GridLineUnit
        None = 0
        Minute = 1
        FiveMinutes = 2
        FifteenMinutes = 3
        ThirtyMinutes = 4
        Hour = 5
    End Enum
    ''' <summary>
    ''' A drawn grid line's screen x and time, kept so a dragged edge can snap to it; dtTime is a
    ''' Date whose ticks equal the viewport-relative TimeSpan ticks of the line.
    ''' </summary>
    Private Class GridLine
        Public Unit As GridLineUnit ' The unit's size
        Public XCoord As Integer     ' The X coordinate on the screen
        Public dtTime As DateTime       ' The time on the day at this pixel
        Sub New(gridUnit As GridLineUnit, ByRef X As Integer, ByRef time As DateTime)
            Unit = gridUnit
            XCoord = X
            dtTime = time
        End Sub
        ''' <summary>
        ''' Returns True and writes the line's time into outTime when screenX lies within
        ''' GRIDLINE_SNAP_PIXELS of XCoord; otherwise outTime is left as it was.
        ''' </summary>
        Public Function Snap(ByRef screenX As Integer, ByRef outTime As DateTime) As Boolean
            Snap = False
            If Math.Abs(screenX - XCoord) <= GRIDLINE_SNAP_PIXELS Then
                Snap = True
                outTime = dtTime
            End If
        End Function

    End Class

    ''' <summary>
    ''' One horizontal lane of the timeline: its label, the event type and sub-type (and, for
    ''' network lanes, the source ID) that events must match, its outer Y bounds and the middle band
    ''' where event blocks are drawn.
    ''' </summary>
    Private Class MetadataLine
        Implements IDisposable
        Public Description As String

        Public TopLineY As Integer
        Public BottomLineY As Integer
        Public BlockStartY As Integer
        Public BlockEndY As Integer
        Public Type As [Event].EventTypeEnum
        Public SubType As [Event].EventSubTypeEnum
        Public Reference As Integer
        Private mBrush As SolidBrush
        Private mPen As Pen

        ''' <summary>
        ''' Setting the brush also builds a 3-pixel pen coloured halfway between the brush colour
        ''' and white, each channel becoming c + (255 - c) / 2; for (0, 0, 255) red and green give
        ''' 127.5, stored as 128, and blue stays 255.
        ''' </summary>
        Public Property Brush As SolidBrush
            Get
                Return mBrush
            End Get
            Set(value As SolidBrush)
                mBrush = value
                Dim r As Byte, g As Byte, b As Byte
                r = mBrush.Color.R + (255 - mBrush.Color.R) / 2
                g = mBrush.Color.G + (255 - mBrush.Color.G) / 2
                b = mBrush.Color.B + (255 - mBrush.Color.B) / 2
                Me.Pen = New Pen(Color.FromArgb(r, g, b), 3)
            End Set
        End Property
        Public Property Pen As Pen
            Get
                Return mPen
            End Get
            Set(value As Pen)
                ' The previous pen is disposed before being replaced, so each MetadataLine holds
                ' at most one pen it created.
                If mPen IsNot Nothing Then mPen.Dispose()
                mPen = value
            End Set
        End Property

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    If mPen IsNot Nothing Then mPen.Dispose()
                    If mBrush IsNot Nothing Then mBrush.Dispose()
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
        End Sub
#End Region
    End Class
#End Region
#Region "Privates"
    ''' <summary>
    ''' Rebuilt by RenderTimeLines on every paint and searched by SnapToGridLine, so snapping
    ''' follows the grid as last drawn.
    ''' </summary>
    Private mGridLines As List(Of GridLine)
    ''' <summary>
    ''' Lanes in drawing order, rebuilt by CreateEventsDescriptionsBitmap; CreateEventsBitmap looks
    ''' up each event's lane here, so the lanes must be built before the events are drawn.
    ''' </summary>
    Private mMetadataLines As New List(Of MetadataLine)
    ''' <summary>
    ''' Recomputed at the start of every paint from the measured description text; it is 0 until the
    ''' first paint, so bitmaps built before then are laid out with no banner.
    ''' </summary>
    Private mBannerHeight As Integer ' The height of the top banner (ie. time position etc.)
    ' Selection coordinates after translating to screen
    Private mViewSelectionStartX As Integer = -1
    ''' <summary>
    ''' Selection edges in client pixels, cached by RenderSelection, mView_SelectionChanged and
    ''' MouseUp for MouseIsInsideSelection; with both at -1 no point counts as inside.
    ''' </summary>
    Private mViewSelectionEndX As Integer = -1
    ''' <summary>
    ''' Top and bottom of the selection lane from the last RenderSelection; the handle test only
    ''' accepts points between them.
    ''' </summary>
    Private mViewSelectionTop As Integer
    Private mViewSelectionBottom As Integer

    Public Enum SelectionHandleEnum
        None = 0
        SelectionStart = 1
        SelectionEnd = 2
        Interior = 3
    End Enum

    ''' <summary>
    ''' Gaps in the log for the current day, fetched from the model by Redraw and drawn hatched by
    ''' CreateEmptyRegionsBitmap.
    ''' </summary>
    Private mEmptyRegions As List(Of UIViewModel.EmptyLogRegion)
    Private mMousePosition As Point
    Friend mSelectionHandle As SelectionHandleEnum = SelectionHandleEnum.None
    Private mOldCursor As Cursor = Nothing
    ''' <summary>
    ''' Where the left button last went down; MouseMove measures the drag thresholds from here.
    ''' </summary>
    Private mMouseDownStart As Point = Point.Empty
    ''' <summary>
    ''' Viewport-relative time under the pointer at the last left press, used as the fixed anchor
    ''' while a new selection is drawn.
    ''' </summary>
    Private mSelectStartTime As TimeSpan
    Private mSelectionStart As Date
    Private mSelectionLengthAtStart As TimeSpan
    ''' <summary>
    ''' Started by MouseMove when no button is held; its tick runs ShowEventToolTip.
    ''' </summary>
    Private mEventToolTipTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' One-shot 30-second timer whose tick reloads events and EPG; Redraw stops it.
    ''' </summary>
    Private mLoadEventsTimer As System.Timers.Timer
    ''' <summary>
    ''' Fades the pointer-time label in on MouseEnter and out on MouseLeave; it is created in
    ''' TimeView_Load.
    ''' </summary>
    Private WithEvents mFadeMouseTimeTimer As System.Windows.Forms.Timer

#Region "private drawing objects"
    ''' <summary>
    ''' Full-client bitmaps drawn outside the paint path and composited by TimeView_Paint: event
    ''' blocks with EPG, lane lines with labels, and empty log regions. Each is disposed when
    ''' replaced.
    ''' </summary>
    Private mEventsBitmap As Bitmap
    Private mEventLinesBitmap As Bitmap
    Private mEmptyRegionsBitmap As Bitmap
    ''' <summary>
    ''' Copies of the model's viewport events and EPG with four extra string columns holding each
    ''' row's last drawn rectangle; the property setters dispose the previous table.
    ''' </summary>
    Private mEvents As DataTable
    Private mEpg As DataTable
    Private ReadOnly mLinePen As Pen
    Private ReadOnly mEventFont As Font
    Private ReadOnly mHardwareBrushes As Dictionary(Of Color, SolidBrush)
    Private ReadOnly mBackgroundBrush As SolidBrush
    Private ReadOnly mSelectionBrush As SolidBrush
    Private ReadOnly mSelectionHandleBrush As SolidBrush
    Private ReadOnly mSelectionSidePen As Pen
    Private ReadOnly mCursorDarkPen As Pen
    Private ReadOnly mHourLinePen As Pen
    Private ReadOnly mHalfHourPen As Pen
    Private ReadOnly m15MinsPen As Pen
    Private ReadOnly m5MinsPen As Pen
    Private ReadOnly m1MinsPen As Pen
    Private ReadOnly mMetadataLinePen As Pen
    Private ReadOnly mTimeLineLabelFont As Font
    Private ReadOnly mDescriptionFont As Font
    Private ReadOnly mEmptyLogBrush As TextureBrush
    Private ReadOnly mEdgePen As Pen
    Private ReadOnly mSelectionTimesFont As Font
    Private ReadOnly mEventLinePen As Pen
    Private ReadOnly mEventLineBrush As SolidBrush
    Private mLastMouseX As Integer
    Private mLastMouseY As Integer
#End Region
#Region "Synchronisation objects"
    Private mSetCursorSyncLock As Object
    Private mRedrawSyncLock As Object
#End Region
    ''' <summary>
    ''' While False, SnapToGridLine reports no snap; MouseUp sets it to Not mbIsSnapped so an edge
    ''' released on a grid line can be pulled off again, and it turns True once the pointer is clear
    ''' of every grid line.
    ''' </summary>
    Private mbCheckSnap As Boolean = True
    ''' <summary>
    ''' Whether the last SnapToGridLine call found a grid line within reach, whether or not it
    ''' reported the snap.
    ''' </summary>
    Private mbIsSnapped As Boolean
    Private mSelectionDragDropStarted As Boolean
    Private mbCodeMovingCursor As Boolean 'Flag to prevent click codes from recursing
    Private mbMadeSelection As Boolean
    Private mCursorType As CursorTypeEnum = CursorTypeEnum.Default
    Private mMouseAction As MouseActionEnum = MouseActionEnum.None
    ''' <summary>
    ''' Action the cursor shape was last set for; SetCursor only assigns a cursor when MouseAction
    ''' differs from it, and MouseUp treats None here as a plain click with no drag.
    ''' </summary>
    Private mLastMouseAction As MouseActionEnum = MouseActionEnum.None
    Private mbDragging As Boolean
    ''' <summary>
    ''' Event under the pointer at the left press, offered as drag data once the pointer moves;
    ''' cleared on MouseUp.
    ''' </summary>
    Private mDragEvent As PlaybackEvent
    ''' <summary>
    ''' Day and viewport start as of the last Redraw.
    ''' </summary>
    Private mLastDay As Date
    Private mLastViewportStart As TimeSpan
    ''' <summary>
    ''' Button of the latest press, so a double click only starts playback after a left press.
    ''' </summary>
    Private mLastMouseDown As MouseButtons
    Private mEpgStringFormat As StringFormat
#End Region

#Region "Properties"
    Friend Property MouseAction As MouseActionEnum
        Get
            Return mMouseAction
        End Get
        Set(value As MouseActionEnum)
            mMouseAction = value
        End Set
    End Property
    Friend Property LastMouseAction As MouseActionEnum
        Get
            Return mLastMouseAction
        End Get
        Set(value As MouseActionEnum)
            mLastMouseAction = value
        End Set
    End Property

    ''' <summary>
    ''' Replacing the table disposes the old one, so a reference obtained earlier from this property
    ''' must not be used afterwards.
    ''' </summary>
    Public Property ViewsEvents As DataTable
        Get
            Return mEvents
        End Get
        Set(value As DataTable)
            If mEvents IsNot Nothing Then
                mEvents.Dispose()
            End If
            mEvents = value
        End Set
    End Property
    Public Property ViewsEpg As DataTable
        Get
            Return mEpg
        End Get
        Set(value As DataTable)
            If mEpg IsNot Nothing Then
                mEpg.Dispose()
            End If
            mEpg = value
        End Set
    End Property
    ''' <summary>
    ''' Besides storing the model, binds SelectionLengthChanged to Selection.Length so that every
    ''' change of selection length calls that setter and repaints. Each non-Nothing assignment adds
    ''' a binding.
    ''' </summary>
    Public Property View() As UIViewModel
        Get
            View = mView
        End Get
        Set(value As UIViewModel)

            mView = value
            If mView IsNot Nothing Then
                DataBindings.Add(New System.Windows.Forms.Binding("SelectionLengthChanged",
                                                                  mView.Selection, "Length"))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Exists as a binding target: the getter reports the model's selection length, and the setter
    ''' ignores its value and only repaints, marshalling to the UI thread when the change arrives on
    ''' another thread.
    ''' </summary>
    Public Property SelectionLengthChanged As TimeSpan
        Get
            SelectionLengthChanged = If(mView Is Nothing, TimeSpan.Zero, mView.Selection.Length)
        End Get
        Set(value As TimeSpan)
            Dim UIUpdate As New Action _
                (Sub()
                     Me.Refresh()
                 End Sub)
            If Me.InvokeRequired Then
                Me.Invoke(UIUpdate)
            Else
                UIUpdate.Invoke()
            End If
        End Set
    End Property
    ''' <summary>
    ''' The setter ignores its value and just invalidates; the banner text always comes from the
    ''' model.
    ''' </summary>
    Public Property Description As String
        Get
            Return If(mView Is Nothing, "", mView.CurrentDayDescription)
        End Get
        Set(value As String)
            Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Reports the playback cursor as an offset from the start of the current day, or zero without
    ''' a model; setting it only forces a repaint.
    ''' </summary>
    Public Property CursorPosition As TimeSpan
        Get
            CursorPosition = If(mView Is Nothing, TimeSpan.Zero, mView.CursorPosition.Subtract(mView.CurrentDay))
        End Get
        Set(value As TimeSpan)
            Refresh()
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Clears the pointer state after a drag-and-drop ends; the pointer position goes back to the
    ''' origin so UpdateCursor recomputes the action from a neutral point.
    ''' </summary>
    Friend Sub EndSelectionDragDrop()
        mMousePosition = New Point(0, 0)
        mSelectionHandle = SelectionHandleEnum.None
        MouseAction = MouseActionEnum.None
        UpdateCursor()
    End Sub

    ''' <summary>
    ''' Derives MouseAction from where the pointer is and whether the left button is held, then
    ''' updates the cursor shape. Inside the selection body a held button starts a selection drag
    ''' only from None. Elsewhere the handle under the pointer picks a Move action when the button
    ''' is held or a Preview action when hovering, except that an in-progress DrawSelection is kept.
    ''' </summary>
    Friend Sub UpdateCursor()
        Dim leftDown As Boolean = (Control.MouseButtons And MouseButtons.Left) <> 0
        If MouseIsInsideSelection(mMousePosition) Then
            ' True when the left button is up.
            If ((Not Control.MouseButtons) And MouseButtons.Left) <> 0 Then
                MouseAction = MouseActionEnum.None
            ElseIf MouseAction = MouseActionEnum.None Then
                MouseAction = MouseActionEnum.DragDropSelection
            End If
        Else
            mSelectionHandle = MouseIsOverSelectionHandle(mMousePosition)
            Select Case mSelectionHandle
                Case SelectionHandleEnum.None
                    ' With the button held over empty space the current action is kept, so drawing
                    ' continues when the pointer leaves the selection.
                    If Not leftDown Then
                        MouseAction = MouseActionEnum.None
                    End If
                Case SelectionHandleEnum.SelectionStart
                    If mMouseAction <> MouseActionEnum.DrawSelection Then
                        If leftDown Then
                            MouseAction = MouseActionEnum.MoveSelectionStart
                        Else
                            MouseAction = MouseActionEnum.PreviewMoveSelectionStart
                        End If
                    End If
                Case SelectionHandleEnum.SelectionEnd
                    If mMouseAction <> MouseActionEnum.DrawSelection Then
                        If leftDown Then
                            MouseAction = MouseActionEnum.MoveSelectionEnd
                        Else
                            MouseAction = MouseActionEnum.PreviewMoveSelectionEnd
                        End If
                    End If
                Case SelectionHandleEnum.Interior
                    MouseAction = MouseActionEnum.DragDropSelection
                Case Else
                    MouseAction = MouseActionEnum.None
            End Select
        End If
        SetCursor()
    End Sub

    ''' <summary>
    ''' Maps MouseAction to a cursor: the sizing cursor for either edge, No for the prohibited zone,
    ''' a resource cursor while drawing and the default arrow otherwise. The Cursor property is only
    ''' set when the action differs from LastMouseAction, which is updated at the same time.
    ''' </summary>
    Private Sub SetCursor()
        Dim newCursor As Cursor = Cursors.Default
        Select Case MouseAction
            Case MouseActionEnum.None
                newCursor = Cursors.Default
            Case MouseActionEnum.Prohibited
                newCursor = Cursors.No
            Case MouseActionEnum.DrawSelection
                Using ms As New System.IO.MemoryStream(My.Resources.PlaybackResources.EditSelectionCursor)
                    newCursor = New Cursor(ms)
                End Using
            Case MouseActionEnum.PreviewMoveSelectionStart, MouseActionEnum.MoveSelectionEnd
                newCursor = Cursors.SizeWE
            Case MouseActionEnum.PreviewMoveSelectionEnd, MouseActionEnum.MoveSelectionStart
                newCursor = Cursors.SizeWE
            ' A selection drag keeps the default arrow.
            Case MouseActionEnum.DragDropSelection
        End Select
        If MouseAction <> mLastMouseAction Then
            If mOldCursor IsNot Nothing Then
                mOldCursor.Dispose()
            End If
            LastMouseAction = MouseAction
            Cursor = newCursor
        End If
    End Sub

    ''' <summary>
    ''' Starts a left-button gesture or opens a context menu for a right click; the time under the
    ''' pointer is computed first and kept as the anchor for a possible new selection.
    ''' </summary>
    Private Sub TimeView_MouseDown(sender As Object, e As MouseEventArgs) Handles MyClass.MouseDown
        ' Static flag shared across calls; a MouseDown arriving while an earlier one is still
        ' running returns at once.
        Static gr As Boolean
        If mView Is Nothing OrElse gr Then Exit Sub
        gr = True
        Dim DeferredUpdate As Boolean = False
        Dim mouseDown As Boolean = (Control.MouseButtons And MouseButtons.Left) <> 0
        Dim time As TimeSpan
        time = GetTimeSpanFromXCoord(e.X)
        If e.Button = MouseButtons.Left Then
            mouseDown = True
            mLastMouseDown = MouseButtons.Left
            mMouseDownStart = e.Location
            mSelectStartTime = time
            Select Case MouseAction
                ' With nothing in progress, a press on an event block prepares an event drag;
                ' otherwise a press strictly between the selection's start and end prepares a
                ' selection drag. A press exactly on an edge, outside the selection or with no
                ' selection leaves None, so MouseMove can start drawing a new one.
                Case MouseActionEnum.None
                    If Not mouseDown Then Exit Select
                    Dim playbackEvent As PlaybackEvent = GetEventFromCoord(mMousePosition)
                    If playbackEvent IsNot Nothing Then
                        MouseAction = MouseActionEnum.DragDropEvent
                        mDragEvent = playbackEvent
                        Exit Select
                    End If
                    Dim selectStart As Date = mView.CurrentDay.Add(time)
                    If Not mView.Selection.HasSelection Then Exit Select
                    If selectStart <= mView.Selection.StartDate Then Exit Select
                    If selectStart >= mView.Selection.EndDate Then Exit Select
                    MouseAction = MouseActionEnum.DragDropSelection
                    DeferredUpdate = True
                Case MouseActionEnum.PreviewDrawSelection
                    If Not mouseDown Then Exit Select
                    ' Starting a new selection discards any existing one and makes a zero-length
                    ' selection at the pointer, which MouseMove then stretches.
                    If mView.HasSelection Then mView.Selection.Clear()
                    If mView.Selection.Length <= TimeSpan.Zero Then
                        mView.Selection.StartTimeSpan = time
                        mView.Selection.EndTimeSpan = time
                        mLastMouseAction = MouseActionEnum.MoveSelectionEnd
                        DeferredUpdate = True
                    End If
                Case MouseActionEnum.PreviewMoveSelectionStart
                    MouseAction = MouseActionEnum.MoveSelectionStart
                Case MouseActionEnum.PreviewMoveSelectionEnd
                    MouseAction = MouseActionEnum.MoveSelectionEnd
            End Select
        ElseIf e.Button = MouseButtons.Right Then
            mLastMouseDown = MouseButtons.Right
            Dim playbackEvent As PlaybackEvent = GetEventFromCoord(Me.mMousePosition)
            If playbackEvent IsNot Nothing Then
                cmsEvent.Tag = playbackEvent
                ' The menu caption uses at most the first 64 characters of the event's display
                ' text.
                mnuExportEvent.Text = String.Format("Export '{0}...'", Strings.Left(playbackEvent.DisplayText, 64))
                cmsEvent.Show(PointToScreen(mMousePosition))
                ' The link submenu is filled only for Twitter metadata events; for any other event
                ' it is disabled.
                If (playbackEvent.Type = [Event].EventTypeEnum.Metadata) AndAlso (playbackEvent.SubType = [Event].EventSubTypeEnum.Twitter) Then
                    Dim str As String = playbackEvent.DisplayText
                    AddLinksToContextMenu(str, mnuLinks)
                Else
                    mnuLinks.Enabled = False
                End If
            Else
                cmsEvent.Tag = Nothing
                cmsEvent.Hide()
                cmsSelection.Hide()
                If mView.Selection.HasSelection AndAlso time >= mView.Selection.StartTimeSpan AndAlso
                    time <= mView.Selection.EndTimeSpan Then
                    cmsSelection.Show(PointToScreen(mMousePosition))
                    mnuExportSelection.Enabled = (mView.CurrentLog IsNot Nothing)
                End If
            End If
        End If
        ' Repaints only when the press changed what is drawn: a selection drag was prepared or a
        ' fresh zero-length selection was made.
        If DeferredUpdate Then
            Refresh()
        End If
        gr = False
    End Sub

    Private Sub AddLinksToContextMenu(str As String, mnuItem As ToolStripMenuItem)
        Dim m As Match
        Dim lnkTitle As String
        Dim tagCollection As MatchCollection = Regex.Matches(str, "@[a-zA-Z0-9_]{1,15}")
        Dim linkCollection As MatchCollection = Regex.Matches(str, "http[s]?://t.co/[\w]*")
        Dim links As New List(Of Tuple(Of String, String))
        For Each tag As Match In tagCollection
            lnkTitle = tag.Value
            If lnkTitle.StartsWith("@") Then
                lnkTitle = lnkTitle.Substring(1)
            End If
            lnkTitle = String.Format("http://www.twitter.com/{0}", lnkTitle)
            links.Add(New Tuple(Of String, String)(lnkTitle, lnkTitle))
        Next
        For Each m In linkCollection
            links.Add(New Tuple(Of String, String)(m.Value, m.Value))
        Next
        ' Click handlers are removed from the old items before they are cleared, so discarded
        ' items keep no handler pointing at this control.
        For Each itm As ToolStripMenuItem In mnuItem.DropDown.Items
            RemoveHandler itm.Click, AddressOf LinkMenuItemClick
        Next
        mnuItem.DropDown.Items.Clear()
        For Each tp In links
            Dim mnuSubItem As New ToolStripMenuItem()
            mnuSubItem.Text = tp.Item1
            mnuSubItem.Tag = tp.Item2
            mnuSubItem.ImageScaling = ToolStripItemImageScaling.None
            AddHandler mnuSubItem.Click, AddressOf LinkMenuItemClick
            mnuItem.DropDown.Items.Add(mnuSubItem)
        Next
        ' The submenu is enabled only when at least one link was found.
        mnuItem.Enabled = links.Count <> 0
    End Sub

    ''' <summary>
    ''' Opens the clicked item's Tag through the shell with the open verb; a failure to start is
    ''' swallowed without any message.
    ''' </summary>
    Private Sub LinkMenuItemClick(sender As Object, e As EventArgs)
        Dim mnuSubItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
        If mnuSubItem IsNot Nothing Then
            Try
                Using proc As New Process()
                    proc.StartInfo.Verb = "open"
                    proc.StartInfo.FileName = CStr(mnuSubItem.Tag)
                    proc.StartInfo.UseShellExecute = True
                    proc.Start()
                End Using
            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Hit-tests a client point against the rectangles CreateEventsBitmap stored in mEvents and
    ''' returns a new PlaybackEvent built from the first row, in table order, whose rectangle
    ''' contains it. Rows reset to a zero rectangle contain no point, so undrawn or off-screen
    ''' events cannot be hit. Returns Nothing when there is no table, nothing matches or reading a
    ''' row throws.
    ''' </summary>
    Private Function GetEventFromCoord(ByRef screenCoord As Point) As PlaybackEvent
        GetEventFromCoord = Nothing
        Try
            If mEvents Is Nothing Then
                Return Nothing
            End If
            Dim theEvent As DataRow
            Dim ER As Rectangle
            ER = New Rectangle

            For tempidx As Integer = 0 To mEvents.Rows.Count - 1
                theEvent = mEvents.AsEnumerable.ElementAtOrDefault(tempidx) 'array rows out of range because I'm modifying the data table in parallel
                ' The UI columns are string columns added by name in mView_StatusChange, hence Val
                ' to read the numbers back.
                ER.X = Val(theEvent("UILeft"))
                ER.Y = Val(theEvent("UITop"))
                ER.Width = Val(theEvent("UIWidth"))
                ER.Height = Val(theEvent("UIHeight"))
                If ER.Contains(screenCoord) Then
                    GetEventFromCoord = New PlaybackEvent
                    ' Null texts read as "" and a null end time as no end time, as the tooltip
                    ' shows them.
                    GetEventFromCoord.Description = theEvent("Description") & ""
                    GetEventFromCoord.Title = theEvent("Title") & ""
                    GetEventFromCoord.Artist = theEvent("Artist") & ""
                    GetEventFromCoord.StartTime = theEvent("StartTime")
                    GetEventFromCoord.EndTime = If(IsDBNull(theEvent("EndTime")), Nothing, CType(theEvent("EndTime"), Date?))
                    GetEventFromCoord.Type = theEvent("Type")
                    GetEventFromCoord.SubType = theEvent("SubType")
                    GetEventFromCoord.DatabaseID = theEvent("ID")
                    Exit For
                End If
            Next
        Catch ex As Exception
            GetEventFromCoord = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Pulls tsTime onto the first grid line, in mGridLines order, whose x lies within
    ''' GRIDLINE_SNAP_PIXELS of tsTime's x, writing the line's time back through the ByRef
    ''' parameter. The time is changed whenever a line is in reach, but True is returned only when
    ''' mbCheckSnap also allows it; otherwise False is returned and mbCheckSnap is re-armed once no
    ''' line is in reach. Returns False at once when the model has snapping off.
    ''' </summary>
    Private Function SnapToGridLine(ByRef tsTime As TimeSpan) As Boolean
        If Not mView.SnapEnabled Then Return False
        SnapToGridLine = False
        Dim snapTime As Date
        Dim s As Boolean, bFoundTime As Boolean
        If mGridLines.Count > 0 Then
            For Each G As GridLine In mGridLines
                mView.CurrentDay.Add(tsTime)
                If G.Snap(GetXCoordFromTimeSpan(tsTime), snapTime) Then
                    ' Grid line times are Dates whose ticks equal viewport-relative TimeSpan
                    ' ticks, so this recovers the TimeSpan; a line at 10:15 gives exactly
                    ' 10:15:00.
                    tsTime = TimeSpan.FromTicks(snapTime.Ticks)
                    s = True
                    bFoundTime = True
                    Exit For
                End If
            Next
            If s AndAlso mbCheckSnap Then
                SnapToGridLine = s
            Else
                SnapToGridLine = False
                mbCheckSnap = Not bFoundTime
            End If
        End If
        mbIsSnapped = s
    End Function
    ''' <summary>
    ''' Handles pointer motion: updates the time label, drives whichever gesture MouseAction names
    ''' while the left button is held, refreshes the cursor and arms or hides the tooltip. Repeated
    ''' events at an unchanged position are ignored.
    ''' </summary>
    Private Sub TimeView_MouseMove(sender As Object, e As MouseEventArgs) Handles MyClass.MouseMove
        Dim invalidate As Boolean
        If e.X <> mLastMouseX OrElse e.Y <> mLastMouseY Then
            If mbCodeMovingCursor Then Exit Sub
            mLastMouseX = e.X
            mLastMouseY = e.Y
            ShowMousePointerTime(e)
            mMousePosition = e.Location
            ' The outermost pixels on each side are a no-action zone: the cursor shows Prohibited
            ' and nothing else is processed for this move.
            If (mMousePosition.X >= ClientSize.Width - 1) OrElse (mMousePosition.X <= 1) Then
                mMouseAction = MouseActionEnum.Prohibited
                SetCursor()
                Exit Sub
            End If
            Dim mouseDown As Boolean = (Control.MouseButtons And MouseButtons.Left) <> 0
            If mouseDown Then
                Try
                    Dim time As TimeSpan = GetTimeSpanFromXCoord(e.X)
                    Select Case MouseAction
                        ' While an edge is being dragged or drawn, the time is snapped to a nearby
                        ' grid line; when the snap is reported the stored pointer x moves onto the
                        ' line too.
                        Case MouseActionEnum.DrawSelection, MouseActionEnum.MoveSelectionStart, MouseActionEnum.MoveSelectionEnd
                            If SnapToGridLine(time) Then
                                mbCodeMovingCursor = True
                                mMousePosition = New Point(GetXCoordFromTimeSpan(time), e.Y)
                            End If
                        Case MouseActionEnum.None
                            'Nothing
                        Case MouseActionEnum.PreviewDrawSelection
                            'Nothing
                        Case MouseActionEnum.PreviewMoveSelectionStart
                            'Nothing
                        Case MouseActionEnum.PreviewMoveSelectionEnd
                            'Nothing
                        Case MouseActionEnum.Prohibited
                            'Nothing
                        Case MouseActionEnum.DragDropSelection
                            'Nothing
                    End Select

                    Select Case MouseAction
                        Case MouseActionEnum.DragDropEvent
                            ' An event drag begins once the pointer has moved 3 pixels or more in
                            ' either direction from the press; the PlaybackEvent itself is the
                            ' drag data.
                            If Math.Abs(mMouseDownStart.X - e.X) >= 3 OrElse Math.Abs(mMouseDownStart.Y - e.Y) >= 3 Then
                                DoDragDrop(mDragEvent, DragDropEffects.Copy)
                            End If
                        ' A selection drag offers a CompilationTimeRange spanning the selection's
                        ' start and end dates in the current log, labelled as a user selection.
                        Case MouseActionEnum.DragDropSelection
                            If mView.Selection.HasSelection Then
                                Dim lg As LogConnectionInfo = mView.CurrentLog
                                Dim dtStart As Date = mView.Selection.StartDate
                                Dim dtEnd As Date = mView.Selection.EndDate
                                Dim ts As New CompilationTimeRange(lg, dtStart, dtEnd, "User Selection")
                                mbDragging = True
                                DoDragDrop(ts, DragDropEffects.Copy)
                            End If
                        Case MouseActionEnum.None
                            ' Only horizontal travel counts: after SELECT_TOLERANCE_PX pixels the
                            ' press becomes a new selection from the anchor time to the current
                            ' time.
                            If Math.Abs(mMouseDownStart.X - e.X) >= SELECT_TOLERANCE_PX Then
                                MouseAction = MouseActionEnum.DrawSelection
                                mView.Selection.StartTimeSpan = mSelectStartTime
                                mView.Selection.EndTimeSpan = time
                                mView.Selection.SetSelection(mSelectStartTime, time)
                            End If
                        Case MouseActionEnum.DrawSelection
                            'Select
                            If mouseDown Then
                                ' Dragging left of the anchor makes the pointer the start and the
                                ' anchor the end, keeping start before end; anchor 10:20 with the
                                ' pointer at 10:05 gives 10:05 to 10:20.
                                If mView.CurrentDay.Add(time) < mView.CurrentDay.Add(mSelectStartTime) Then
                                    mView.Selection.SetSelection(time, mSelectStartTime)
                                Else
                                    mView.Selection.EndTimeSpan = time
                                End If
                                invalidate = True
                                mbMadeSelection = True
                            End If

                        Case MouseActionEnum.MoveSelectionStart
                            If mouseDown Then
                                mView.Selection.StartTimeSpan = time
                                invalidate = True
                            End If
                        Case MouseActionEnum.MoveSelectionEnd
                            If mouseDown Then
                                mView.Selection.EndTimeSpan = time
                                invalidate = True
                            End If
                    End Select
                Catch ex As Exception
                    'Ignore the error but only the following
                    ' These conditions can cause exceptions:
                    ' -Mouse to left of timing window
                    'DO not display message, it fires many times
                End Try
            End If
            UpdateCursor()
            If invalidate Then
                Refresh()
            End If
            ' The tooltip timer is started only when no button is held and it is not already
            ' pending; otherwise any tooltip is hidden and its registrations cleared.
            If Not mouseDown And Not mEventToolTipTimer.Enabled Then
                mEventToolTipTimer.Stop()
                mEventToolTipTimer.Start()
            Else
                tipMain.Hide(Me)
                tipMain.RemoveAll()
            End If
            ' Cleared at the end of every handled move, so the guard only covers moves raised
            ' while this one is running.
            mbCodeMovingCursor = False
        End If
    End Sub
    ''' <summary>
    ''' Timer tick that builds the hover tooltip for the last pointer position. Events are searched
    ''' before EPG, each list sorted latest start first so that among overlapping blocks the
    ''' latest-starting one wins, and every rectangle is grown by one pixel on each side so thin
    ''' blocks are easier to hit. With no text the tooltip is hidden.
    ''' </summary>
    Private Sub ShowEventToolTip(sender As Object, e As EventArgs)
        mEventToolTipTimer.Stop()
        Dim msg As String = ""
        Dim found As Boolean
        Try
            If mEvents IsNot Nothing Then
                Dim mp As Point = New Point(mLastMouseX, mLastMouseY)
                Dim v As DataRow
                Dim RCEventRect As Rectangle
                RCEventRect = New Rectangle
                Dim sortedEvents = From ev As DataRow In mEvents.Rows Order By ev("StartTime") Descending
                For Idx As Integer = 0 To sortedEvents.Count - 1
                    v = sortedEvents.ElementAtOrDefault(Idx)
                    RCEventRect.X = Val(v("UILeft"))
                    RCEventRect.Y = Val(v("UITop"))
                    RCEventRect.Width = Val(v("UIWidth"))
                    RCEventRect.Height = Val(v("UIHeight"))

                    RCEventRect.Inflate(1, 1)
                    If RCEventRect.Contains(mp) Then
                        'Computed the true start time
                        Dim evtStart As Date = CDate(v("StartTime")).ToLocalTime
                        msg &= String.Format("Start: {0}", evtStart.ToString("HH:mm:ss"))
                        ' Open-ended events show only their start time.
                        If Not IsDBNull(v("EndTime")) Then
                            Dim evtEnd As Date = CDate(v("EndTime")).ToLocalTime
                            Dim evtDur As TimeSpan = evtEnd - evtStart
                            msg &= String.Format("{0}End: {1}",
                                                 Environment.NewLine, evtEnd.ToString("HH:mm:ss"))
                            msg &= String.Format("{0}Duration: {1}",
                                                 Environment.NewLine, ToDisplay(evtDur))

                        End If
                        ' With both Title and Artist non-empty the text reads 'Title by Artist';
                        ' otherwise the Description is shown.
                        If v("Title") & "" > "" AndAlso v("Artist") & "" > "" Then ' eg singing
                            msg &= String.Format("{0}{1}{2} by {3}", Environment.NewLine, Environment.NewLine, v("Title"), v("Artist"))
                        Else
                            msg &= String.Format("{0}{1}{2}", Environment.NewLine, Environment.NewLine, v("Description"))
                        End If
                        found = True
                        Exit For
                    End If
                Next
            End If
            ' A matching event hides any EPG programme underneath it.
            If found Then Exit Try
            ' Now look at EPG
            If mEpg IsNot Nothing Then
                Dim mp As Point = New Point(mLastMouseX, mLastMouseY)
                Dim v As DataRow
                Dim RCEventRect As Rectangle
                RCEventRect = New Rectangle
                Dim sortedEpg = From ev As DataRow In mEpg.Rows Order By ev("StartTime") Descending
                For Idx As Integer = 0 To sortedEpg.Count - 1
                    v = sortedEpg.ElementAtOrDefault(Idx)
                    RCEventRect.X = Val(v("UILeft"))
                    RCEventRect.Y = Val(v("UITop"))
                    RCEventRect.Width = Val(v("UIWidth"))
                    RCEventRect.Height = Val(v("UIHeight"))

                    RCEventRect.Inflate(1, 1)
                    ' A programme shows start, end and duration, then its title and description
                    ' after a blank line.
                    If RCEventRect.Contains(mp) Then
                        'Computed the true start time

                        Dim evtStart As Date = CDate(v("StartTime")).ToLocalTime
                        Dim evtEnd As Date = CDate(v("EndTime")).ToLocalTime
                        Dim evtDur As TimeSpan = evtEnd - evtStart
                        msg &= String.Format("Start: {0}{1}", evtStart.ToString("HH:mm:ss"), Environment.NewLine)

                        msg &= String.Format("End: {0}{1}",
                                             evtEnd.ToString("HH:mm:ss"), Environment.NewLine)


                        msg &= String.Format("Duration: {0}{1}",
                                             ToDisplay(evtDur), Environment.NewLine)

                        msg &= String.Format("{0}{1}{2}{3}{4}", Environment.NewLine, Environment.NewLine,
                                             v("ProgrammeTitle"), Environment.NewLine, v("ProgrammeDescription"))

                        found = True
                        Exit For
                    End If
                Next
            End If
            'Not found
            'Leave existing setting

        Catch ex As Exception

        End Try
        If msg.Length Then
            tipMain.Show(msg, Me, mLastMouseX + 14, mLastMouseY + 18)
        Else
            tipMain.Hide(Me)
        End If
    End Sub
    ''' <summary>
    ''' Finishes a left-button gesture. If no drag or selection happened since the press
    ''' (LastMouseAction is None) the release counts as a click and the playback cursor moves to the
    ''' clicked time cut to whole seconds, unless the event menu is open. Afterwards the gesture
    ''' state is reset and the control repaints.
    ''' </summary>
    Private Sub TimeView_MouseUp(sender As Object, e As MouseEventArgs) Handles MyClass.MouseUp
        Dim invalidate As Boolean
        Dim rc As Rectangle
        If e.Button <> MouseButtons.Left Then Exit Sub
        mSelectionHandle = SelectionHandleEnum.None
        mDragEvent = Nothing
        ' An edge released on a grid line turns off the snap report until the pointer is clear of
        ' every grid line, so the edge can be dragged off it again.
        mbCheckSnap = Not mbIsSnapped
        If (mLastMouseAction = MouseActionEnum.None) Then
            ' if the user didn't drag to set a visible selection then set one here for valid settings
            mViewSelectionStartX = GetXCoordFromTimeSpan(mView.Selection.StartTimeSpan)
            mViewSelectionEndX = GetXCoordFromTimeSpan(mView.Selection.EndTimeSpan)
            If Not cmsEvent.Visible Then
                SyncLock mSetCursorSyncLock
                    Cursor = Cursors.WaitCursor
                    Dim tsPos As TimeSpan = GetTimeSpanFromXCoord(e.X)
                    ' Drops the sub-second part: 10:15:42.7 becomes 10:15:42.
                    tsPos = New TimeSpan(tsPos.Days, tsPos.Hours, tsPos.Minutes, tsPos.Seconds)

                    mView.SetCursorPosition(tsPos)
                    Cursor = Cursors.Default
                    MouseAction = MouseActionEnum.None
                    mLastMouseAction = MouseActionEnum.None
                End SyncLock
                UpdateCursor()
                invalidate = True
            End If
        End If
        mbDragging = False
        LastMouseAction = MouseActionEnum.None
        MouseAction = MouseActionEnum.None
        Me.Invalidate() ' always redraw on mouseup
        If invalidate = False Then
            UpdateCursor()
        End If
    End Sub

    ''' <summary>
    ''' Tests only x, against the cached selection edges inset by GRAB_TOLERANCE: with edges at 100
    ''' and 200 the inside is 102 to 198, leaving the edges to the handle test.
    ''' </summary>
    Private Function MouseIsInsideSelection(ByRef pt As Point) As Boolean
        Return Not (pt.X < mViewSelectionStartX + GRAB_TOLERANCE) AndAlso Not (pt.X > mViewSelectionEndX - GRAB_TOLERANCE)
    End Function
    ''' <summary>
    ''' Returns which part of the selection the point is on: within GRAB_TOLERANCE of the start
    ''' edge, of the end edge, or between them, each only within the cached lane's vertical range.
    ''' The start edge is tested first, so when the edges are within 4 pixels a point near both
    ''' grabs the start. During a selection drag Interior is returned at once, so the drag state
    ''' holds wherever the pointer goes.
    ''' </summary>
    Private Function MouseIsOverSelectionHandle(ByRef pt As Point) As SelectionHandleEnum
        If mView Is Nothing OrElse Not mView.Selection.HasSelection Then Return SelectionHandleEnum.None
        If MouseAction = MouseActionEnum.DragDropSelection Then Return SelectionHandleEnum.Interior
        Dim viewStartX, viewEndX As Integer
        viewStartX = GetXCoordFromTimeSpan(mView.Selection.StartTimeSpan)
        viewEndX = GetXCoordFromTimeSpan(mView.Selection.EndTimeSpan)

        If (pt.X >= viewStartX - GRAB_TOLERANCE) AndAlso (pt.X <= viewStartX + GRAB_TOLERANCE) Then
            If (pt.Y >= mViewSelectionTop And pt.Y <= mViewSelectionBottom) Then Return SelectionHandleEnum.SelectionStart
        ElseIf (pt.X >= viewEndX - GRAB_TOLERANCE) AndAlso (pt.X <= viewEndX + GRAB_TOLERANCE) Then

            If (pt.Y >= mViewSelectionTop And pt.Y <= mViewSelectionBottom) Then Return SelectionHandleEnum.SelectionEnd
        ElseIf ((pt.X >= viewStartX + GRAB_TOLERANCE) AndAlso (pt.X <= viewEndX - GRAB_TOLERANCE)) Then
            'Inside the selection?

            If (pt.Y >= mViewSelectionTop AndAlso pt.Y <= mViewSelectionBottom) Then Return SelectionHandleEnum.Interior

        End If
        Return SelectionHandleEnum.None
    End Function

    ''' <summary>
    ''' Paints in layers from back to front: background, empty regions, cached event bitmap, grid
    ''' lines with labels, selection, playback cursor, banner, lane lines with labels, then white
    ''' edge lines. The banner height is recomputed first, and the selection and grid-line passes
    ''' cache the geometry that the mouse handlers read.
    ''' </summary>
    Private Sub TimeView_Paint(sender As Object, e As PaintEventArgs) Handles MyClass.Paint

        If mView Is Nothing Or mDescriptionFont Is Nothing Then Exit Sub
        'Calculate banner height
        Dim desSize As SizeF = TextRenderer.MeasureText(mView.CurrentDayDescription, mDescriptionFont)
        ' The banner is the measured description height plus 2 pixels; the background starts 5
        ' pixels below it.
        mBannerHeight = desSize.Height + 2
        ' 'Draw the basic time view background
        With e.Graphics
            .InterpolationMode = InterpolationMode.Low
            .SmoothingMode = SmoothingMode.None
            .CompositingQuality = CompositingQuality.AssumeLinear
            .TextRenderingHint = TextRenderingHint.ClearTypeGridFit

            .FillRectangle(mBackgroundBrush, 2, mBannerHeight + 5, ClientRectangle.Width - 4,
                           ClientRectangle.Height - desSize.Height - 9)
        End With

        ' 'Draw Emppity regions
        Try
            ' A failing bitmap draw is swallowed so one bad layer does not stop the rest of the
            ' paint.
            If mEmptyRegionsBitmap IsNot Nothing Then
                e.Graphics.DrawImage(mEmptyRegionsBitmap, 0, 0)
            End If
        Catch ex As Exception

        End Try
        RenderWaveForm(e)
        Try
            If mEventsBitmap IsNot Nothing Then
                e.Graphics.DrawImage(mEventsBitmap, 0, 0)
            End If
        Catch ex As Exception

        End Try
        ' Draw bottom strip with time lines 
        RenderTimeLines(e)
        ' Draw Select highligt
        RenderSelection(e)
        ' Draw trackbar
        RenderCursor(e)
        ' 'Draw trackbar position
        RenderDescriptions(e)
        'Draw placeholder summation for current day's metadata 
        ' with descriptions, event start and end times

        Try
            If mEventLinesBitmap IsNot Nothing Then
                e.Graphics.DrawImage(mEventLinesBitmap, 0, 0)
            End If
        Catch ex As Exception

        End Try

        e.Graphics.DrawLine(mEdgePen, 0, 0, 0, ClientSize.Height)
        e.Graphics.DrawLine(mEdgePen, ClientSize.Width - 2, 0, ClientSize.Width - 2, ClientSize.Height)
    End Sub


    ''' <summary>
    ''' Draws the playback position as a green line with a dark line beside it and triangles at top
    ''' and bottom. Its x is the cursor's share of the viewport times the width: viewport 10:00 to
    ''' 11:00, cursor at 10:30 and width 600 give x = 300. Nothing is drawn when the cursor is
    ''' outside the viewport or within 7 pixels of either side.
    ''' </summary>
    Public Sub RenderCursor(ByRef e As PaintEventArgs)
        Dim pad As Single
        Dim TSLength As TimeSpan
        If mView Is Nothing Then Exit Sub
        Try
            Dim viewportStartX As Long, viewSecs As Double, left As Integer, right As Integer
            Dim topy As Integer, bottomy As Integer
            TSLength = mView.ViewportEnd - mView.ViewportStart
            viewSecs = TSLength.TotalMilliseconds

            left = 7
            right = ClientSize.Width - 7
            If Not mView.CursorPosition >= mView.CurrentDay.Add(mView.ViewportStart) Then Exit Sub
            If Not mView.CursorPosition <= mView.CurrentDay.Add(mView.ViewportEnd) Then Exit Sub
            TSLength = mView.CursorPosition - mView.CurrentDay.Add(mView.ViewportStart)
            ' Duration makes the offset non-negative, which it already is after the two range
            ' checks above.
            TSLength = TSLength.Duration
            'Base the computations on milli second increments.
            viewportStartX = CLng((TSLength.TotalMilliseconds / viewSecs) * ClientSize.Width)
            If (viewportStartX < left) Or (viewportStartX > right) Then Exit Sub
            ' draw the trackbar from top to bottom
            topy = mBannerHeight + 5
            bottomy = ClientSize.Height - 2
            e.Graphics.DrawLine(Pens.LimeGreen, viewportStartX, topy, viewportStartX, bottomy - 1)
            e.Graphics.DrawLine(mCursorDarkPen, viewportStartX + 1, topy, viewportStartX + 1, bottomy - 1)
            ' draw top pointer
            Dim pts(2) As Point
            pts(0) = New Point(viewportStartX - 5, topy)
            pts(1) = New Point(viewportStartX + 6, topy)
            pts(2) = New Point(viewportStartX, topy + 5)
            e.Graphics.FillPolygon(Brushes.LimeGreen, pts)
            ' draw bottom pointer
            pts(0) = New Point(viewportStartX - 6, bottomy)
            pts(1) = New Point(viewportStartX + 6, bottomy)
            pts(2) = New Point(viewportStartX, bottomy - 7)
            e.Graphics.FillPolygon(Brushes.LimeGreen, pts)
        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Maps a viewport-relative time to a client x: the time's distance from ViewportStart over the
    ''' viewport length, times the width, with the sign put back for times before the viewport. With
    ''' viewport 10:00 to 11:00 and width 600, 10:15 gives 150 and 09:45 gives -150. A result beyond
    ''' Int32.MaxValue becomes 0.
    ''' </summary>
    Private Function GetXCoordFromTimeSpan(ByRef ts As TimeSpan) As Integer
        'Converting from Timespan to integer x
        'ts is a delta
        Dim TSPerod As TimeSpan, dist As TimeSpan, x As Double
        TSPerod = mView.ViewportEnd - mView.ViewportStart
        dist = ts - mView.ViewportStart
        x = dist.Duration.Ticks / TSPerod.Ticks
        x *= ClientSize.Width
        If x > Int32.MaxValue Then
            GetXCoordFromTimeSpan = 0
        Else
            GetXCoordFromTimeSpan = CInt(x)
        End If
        If (ts < TimeSpan.Zero) Or (dist < TimeSpan.Zero) Then
            GetXCoordFromTimeSpan = 0 - GetXCoordFromTimeSpan
        End If

    End Function
    ''' <summary>
    ''' Inverse of GetXCoordFromTimeSpan: the fraction of the width times the viewport length, added
    ''' to ViewportStart; viewport 10:00 to 11:00, width 600 and x = 150 give 10:15. A point left of
    ''' 0 or right of the width, or a missing model, gives TimeSpan.Zero rather than the nearest
    ''' edge.
    ''' </summary>
    Private Function GetTimeSpanFromXCoord(ByRef x As Integer) As TimeSpan
        If mView Is Nothing Then Return TimeSpan.Zero
        If (x < 0) OrElse (x > ClientSize.Width) Then Return TimeSpan.Zero
        Dim dx As Double = x / ClientSize.Width
        Dim longSpan As Long = (mView.ViewportEnd - mView.ViewportStart).Ticks

        Return TimeSpan.FromTicks(mView.ViewportStart.Ticks + (longSpan * dx))

    End Function

    ''' <summary>
    ''' Keeps a rectangle's left edge at 2 pixels or more and trims its width so its right edge
    ''' stops at width minus 2.
    ''' </summary>
    Private Sub ClipRect(ByRef rc As Rectangle)
        If rc.X <= 2 Then
            rc.X = 2
        End If
        If rc.X + rc.Width >= ClientSize.Width - 2 Then
            rc.Width = ClientSize.Width - 2 - rc.X
        End If
    End Sub


    ''' <summary>
    ''' Draws the selection as a translucent box over the selection lane, with start and end times
    ''' in orange tags at the top and the length in a bar at the bottom, and caches its edges and
    ''' lane bounds for the mouse hit tests. A start before the viewport leaves x1 at 0 and an end
    ''' after it puts x2 at the full width. Without a positive-length selection only one marker is
    ''' drawn, at the start if set, else at the end.
    ''' </summary>
    Public Sub RenderSelection(ByRef e As PaintEventArgs)
        If DesignMode OrElse mView Is Nothing Then Exit Sub
        Dim hasStartTime As Boolean = mView.Selection.HasStartTime
        Dim hasEndTime As Boolean = mView.Selection.HasEndTime
        Dim hasSelection As Boolean = mView.Selection.HasSelection
        Dim ptStart As Single, ptEnd As Single, laneTop As Integer, laneBottom As Integer
        Dim dx As Double
        Dim x1 As Integer, x2 As Integer, y1 As Integer, y2 As Integer
        Dim rcSel As Rectangle
        Dim g As Graphics = e.Graphics
        If mView.Selection.HasSelection AndAlso mView.Selection.Length > TimeSpan.Zero Then
            'Determine x1
            If Not (mView.Selection.StartTimeSpan < mView.ViewportStart) Then
                dx = mView.Selection.StartTimeSpan.Ticks
                dx = (dx - mView.ViewportStart.Ticks) / (mView.ViewportEnd - mView.ViewportStart).Ticks
                x1 = ClientRectangle.Width * dx
            End If
            'determine x2
            If mView.Selection.EndTimeSpan <= mView.ViewportEnd Then
                dx = mView.Selection.EndTimeSpan.Ticks
                dx = (dx - mView.ViewportStart.Ticks) / (mView.ViewportEnd - mView.ViewportStart).Ticks
                x2 = ClientRectangle.Width * dx
            Else
                x2 = ClientRectangle.Width
            End If
            mViewSelectionStartX = x1
            mViewSelectionEndX = x2
            ' The lane starts SELECTION_PADDING below the banner and is the client height less the
            ' banner and 40 tall; a 300-pixel client with a 22-pixel banner and no EPG gives a
            ' lane 42 down and 238 tall. EPG moves it down and shortens it by EPG_HEIGHT.
            laneTop = mBannerHeight + SELECTION_PADDING
            laneBottom = ClientRectangle.Height - mBannerHeight - 40
            If mView.EpgEnabled Then
                laneTop += EPG_HEIGHT
                laneBottom -= EPG_HEIGHT
            End If
            mViewSelectionTop = laneTop
            ' laneBottom holds the lane's height, so the sum is its bottom y.
            mViewSelectionBottom = mViewSelectionTop + laneBottom
            rcSel = New Rectangle(x1, laneTop, (x2 - x1), laneBottom)
            ClipRect(rcSel)
            g.FillRectangle(mSelectionBrush, rcSel)
            Dim startText As String = mView.Selection.StartTimeSpan.ToString("hh\:mm\:ss")
            Dim endText As String = mView.Selection.EndTimeSpan.ToString("hh\:mm\:ss")
            Dim startSize As SizeF = e.Graphics.MeasureString(startText, mSelectionTimesFont)
            Dim endSize As SizeF = e.Graphics.MeasureString(endText, mSelectionTimesFont)
            Dim lengthText As String = mView.Selection.Length.ToString("hh\:mm\:ss")
            Dim lengthSize As SizeF = e.Graphics.MeasureString(endText, mSelectionTimesFont)
            ' The start and end tags are drawn only if both fit side by side with 2 pixels to
            ' spare; the length text needs only its own width plus 2.
            If x2 - x1 > startSize.Width + endSize.Width + 2 Then

                g.FillRectangle(Brushes.Orange, x1, laneTop, startSize.Width, startSize.Height)
                g.FillRectangle(Brushes.Orange, x2 - endSize.Width, laneTop, endSize.Width, endSize.Height)
                g.DrawString(startText, mSelectionTimesFont, Brushes.Black, x1, laneTop + 2)
                g.DrawString(endText, mSelectionTimesFont, Brushes.Black, x2 - endSize.Width, laneTop + 2)
            End If
            g.FillRectangle(Brushes.Orange, x1, laneTop + laneBottom - lengthSize.Height, x2 - x1, lengthSize.Height)
            If x2 - x1 > lengthSize.Width + 2 Then
                g.DrawString(lengthText, mSelectionTimesFont, Brushes.Black, x1 + ((x2 - x1) - lengthSize.Width) / 2,
                             laneTop + laneBottom - lengthSize.Height + 2)
            End If
            g.DrawLine(Pens.Orange, x1, laneTop, x2, laneTop)
            g.DrawLine(Pens.Orange, x1, laneTop + laneBottom, x2, laneTop + laneBottom)
            g.DrawLine(Pens.Orange, x1, laneTop, x1, laneTop + laneBottom)
            g.DrawLine(Pens.Orange, x2, laneTop, x2, laneTop + laneBottom)
        Else
            ' Render end markers only.  Useful for debugging
            If hasStartTime Then
                dx = mView.Selection.StartTimeSpan.Ticks
                dx = (dx - mView.ViewportStart.Ticks) / (mView.ViewportEnd - mView.ViewportStart).Ticks
                x1 = ClientRectangle.Width * dx
                y1 = 40
                y2 = ClientRectangle.Height - 15 - 40
                mViewSelectionTop = y1
                mViewSelectionBottom = mViewSelectionTop + y2
                g.DrawLine(Pens.Orange, x1, y1, x1, y1 + y2)
            ElseIf hasEndTime Then
                dx = mView.Selection.EndTimeSpan.Ticks
                dx = (dx - mView.ViewportStart.Ticks) / (mView.ViewportEnd - mView.ViewportStart).Ticks
                x1 = ClientRectangle.Width * dx
                y1 = 40
                y2 = ClientRectangle.Height - 15 - 40
                mViewSelectionTop = y1
                mViewSelectionBottom = mViewSelectionTop + y2
                g.DrawLine(Pens.Orange, x1, y1, x1, y1 + y2)
            End If
        End If
        g = Nothing

    End Sub
    ''' <summary>
    ''' Paints the black banner and writes the model's day description in it; Paint calls this after
    ''' the selection and cursor so the banner covers anything reaching into it.
    ''' </summary>
    Public Sub RenderDescriptions(ByRef e As PaintEventArgs)
        ' 'Draw the basic time view background
        If mView Is Nothing OrElse mDescriptionFont Is Nothing Then Exit Sub
        With e.Graphics
            .FillRectangle(Brushes.Black, 3, 2, ClientSize.Width - 6, mBannerHeight + 1)

            .DrawString(mView.CurrentDayDescription, mDescriptionFont,
                        Brushes.White, 8, 3)
        End With
    End Sub

    Public Sub RenderWaveForm(ByRef e As PaintEventArgs)
    End Sub

    ''' <summary>
    ''' Draws the time grid and its labels and rebuilds mGridLines. It tries hours, 30, 15, 5 and 1
    ''' minutes in turn and skips any unit giving more than 12 intervals in the viewport; a 2-hour
    ''' viewport keeps hours (2), half hours (4) and quarter hours (8) and skips 5 minutes (24) and
    ''' 1 minute (120). A tick falling on a multiple of a coarser unit is not drawn or recorded
    ''' again, so each line keeps the pen of its coarsest unit.
    ''' </summary>
    Public Sub RenderTimeLines(ByRef e As PaintEventArgs)
        If DesignMode OrElse mView Is Nothing Then Exit Sub
        Dim TimeGrain As Long, StartTime As Long, VPByStartTS As Long, VPByEndTS As Long
        Dim TimeInterval As Long, VPByDur As Long
        Dim x As Double, xt As Integer
        Dim w As Single
        Dim pn As Pen = Nothing
        Dim buffer As List(Of Long) = New List(Of Long)
        Dim GotMajor As Boolean
        Dim TSTimeStart As TimeSpan
        Dim sb As New StringBuilder()
        Dim y As Integer = mBannerHeight + 5
        If mView.EpgEnabled Then y += 31 ' include EPG space regardless of whether EPG has been loaded yet
        If Not mGridLines Is Nothing Then mGridLines.Clear()
        For TimeUnit As Integer = 1 To 5
            Select Case TimeUnit
                Case 1
                    TimeInterval = TimeSpan.FromHours(1).Ticks
                    VPByStartTS = mView.ViewportStart.Ticks
                    ' Rounds the viewport start down to a whole unit so ticks fall on clock
                    ' boundaries; ticks before the viewport start are stepped over without
                    ' drawing.
                    StartTime = VPByStartTS - VPByStartTS Mod TimeInterval
                    pn = mHourLinePen
                Case 2
                    TimeInterval = TimeSpan.FromMinutes(30).Ticks
                    VPByStartTS = mView.ViewportStart.Ticks
                    StartTime = VPByStartTS - VPByStartTS Mod TimeInterval

                    pn = mHalfHourPen
                    ' Each finer unit adds the previous, coarser interval to the list, so its
                    ' ticks that coincide with coarser lines are left out.
                    buffer.Add(TimeSpan.FromHours(1).Ticks)
                Case 3
                    TimeInterval = TimeSpan.FromMinutes(15).Ticks
                    VPByStartTS = mView.ViewportStart.Ticks
                    StartTime = VPByStartTS - VPByStartTS Mod TimeInterval
                    pn = m15MinsPen
                    buffer.Add(TimeSpan.FromMinutes(30).Ticks)
                Case 4
                    TimeInterval = TimeSpan.FromMinutes(5).Ticks
                    VPByStartTS = mView.ViewportStart.Ticks
                    StartTime = VPByStartTS - VPByStartTS Mod TimeInterval
                    pn = m5MinsPen
                    buffer.Add(TimeSpan.FromMinutes(15).Ticks)
                Case 5
                    TimeInterval = TimeSpan.FromMinutes(1).Ticks
                    VPByStartTS = mView.ViewportStart.Ticks
                    StartTime = VPByStartTS - VPByStartTS Mod TimeInterval
                    pn = m1MinsPen
                    buffer.Add(TimeSpan.FromMinutes(5).Ticks)
            End Select
            VPByEndTS = mView.ViewportEnd.Ticks
            VPByDur = VPByEndTS - VPByStartTS
            ' Skip a unit that would draw too many lines
            If VPByDur / TimeInterval > 12 Then
                Continue For
            End If
            While StartTime < (VPByStartTS + VPByDur)
                If StartTime >= VPByStartTS Then
                    ' Calculate X coord and draw line
                    x = CDbl(StartTime)
                    x = (x - CDbl(mView.ViewportStart.Ticks)) / CDbl(VPByDur)
                    xt = CInt(ClientRectangle.Width * x)
                    GotMajor = False
                    For Each major As Long In buffer

                        If StartTime Mod major = 0 Then
                            GotMajor = True
                            Exit For
                        End If
                    Next
                    If Not GotMajor Then

                        Select Case TimeUnit
                            Case 1
                                ' Is Hour
                                mGridLines.Add(New GridLine(GridLineUnit.Hour, xt, New Date(StartTime)))
                            Case 2
                                mGridLines.Add(New GridLine(GridLineUnit.ThirtyMinutes, xt, New Date(StartTime)))
                            Case 3
                                mGridLines.Add(New GridLine(GridLineUnit.FifteenMinutes, xt, New Date(StartTime)))
                            Case 4
                                mGridLines.Add(New GridLine(GridLineUnit.FiveMinutes, xt, New Date(StartTime)))
                            Case 5
                                mGridLines.Add(New GridLine(GridLineUnit.Minute, xt, New Date(StartTime)))
                        End Select
                        e.Graphics.DrawLine(pn, xt, y, xt, ClientRectangle.Height - 2)
                    End If
                    'Show the time
                    TSTimeStart = TimeSpan.FromTicks(StartTime)
                    If TSTimeStart.Days > 1 Then TSTimeStart = TSTimeStart.Subtract(TimeSpan.FromHours(1))
                    sb.Length = 0
                    sb.Append(TSTimeStart.ToString("hh\:mm"))

                    Dim sf As SizeF = e.Graphics.MeasureString(sb.ToString, mTimeLineLabelFont)
                    e.Graphics.DrawString(sb.ToString, mTimeLineLabelFont, Brushes.LightGray,
                                          xt + 2, ClientRectangle.Height - sf.Height - 2)
                End If
                'Move to next interval
                StartTime += TimeInterval
            End While


        Next


    End Sub

    ''' <summary>
    ''' Turns on user painting with double buffering and repaint on resize, creates the fixed pens,
    ''' brushes, fonts and string format and hands each to My.Application.Disposables, and sets up
    ''' the two timers. The tooltip timer ticks 10 ms after MouseMove starts it; the reload timer is
    ''' one-shot at 30 seconds.
    ''' </summary>
    Public Sub New()
        MyBase.New

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint, True)
        mLinePen = New Pen(Brushes.White, 2)
        My.Application.Disposables.Add(mLinePen)
        mEventFont = New Font("Tahoma", 8)
        My.Application.Disposables.Add(mEventFont)
        mCursorDarkPen = New Pen(Color.FromArgb(60, 60, 60))
        My.Application.Disposables.Add(mCursorDarkPen)

        mBackgroundBrush = New SolidBrush(Color.FromArgb(60, 60, 60))
        My.Application.Disposables.Add(mBackgroundBrush)
        mHardwareBrushes = New Dictionary(Of Color, SolidBrush)()
        ' An alpha of 127 makes the selection fill about half transparent so the events under it
        ' stay visible.
        Dim selectColour As Color = Color.FromArgb(127, 201, 153, 0)
        mSelectionBrush = New SolidBrush(selectColour)
        My.Application.Disposables.Add(mSelectionBrush)
        mSelectionHandleBrush = New SolidBrush(Color.FromArgb(255, 191, 0))
        My.Application.Disposables.Add(mSelectionHandleBrush)
        mSelectionSidePen = New Pen(mSelectionHandleBrush, 1)
        mSelectionSidePen.DashStyle = DashStyle.Dot
        My.Application.Disposables.Add(mSelectionSidePen)

        mHourLinePen = New Pen(Brushes.LightGray, 1)
        mHourLinePen.DashStyle = DashStyle.Solid
        My.Application.Disposables.Add(mHourLinePen)
        mHalfHourPen = New Pen(Brushes.LightGray, 1)
        mHalfHourPen.DashStyle = DashStyle.Dash
        My.Application.Disposables.Add(mHalfHourPen)
        m15MinsPen = New Pen(Brushes.LightGray, 1)
        m15MinsPen.DashStyle = DashStyle.Dot
        My.Application.Disposables.Add(m15MinsPen)
        m5MinsPen = New Pen(Brushes.LightGray, 1)
        m5MinsPen.DashStyle = DashStyle.Dot
        My.Application.Disposables.Add(m5MinsPen)
        m1MinsPen = New Pen(Color.FromArgb(112, 112, 112), 1)
        m1MinsPen.DashStyle = DashStyle.Dot
        My.Application.Disposables.Add(m1MinsPen)
        mMetadataLinePen = New Pen(Brushes.LightGray, 1)
        mMetadataLinePen.DashStyle = DashStyle.Dot
        My.Application.Disposables.Add(mMetadataLinePen)
        mTimeLineLabelFont = New Font("Tahoma", 8)
        My.Application.Disposables.Add(mTimeLineLabelFont)
        mDescriptionFont = New Font("Segoe UI", 10.5!, FontStyle.Bold)
        My.Application.Disposables.Add(mDescriptionFont)
        ' Empty log regions are filled by tiling the first image in imgEmptyLogRegions.
        mEmptyLogBrush = New TextureBrush(imgEmptyLogRegions.Images(0))
        My.Application.Disposables.Add(mEmptyLogBrush)
        mEdgePen = New Pen(Brushes.White, 3)
        My.Application.Disposables.Add(mEdgePen)
        mSelectionTimesFont = New Font("Segoe UI", 8)
        My.Application.Disposables.Add(mSelectionTimesFont)

        mEventLinePen = New Pen(Color.FromArgb(165, 165, 0))
        My.Application.Disposables.Add(mEventLinePen)
        mEventLineBrush = New SolidBrush(mEventLinePen.Color)
        My.Application.Disposables.Add(mEventLineBrush)

        mGridLines = New List(Of GridLine)()

        mEpgStringFormat = New StringFormat()
        mEpgStringFormat.Alignment = StringAlignment.Near
        mEpgStringFormat.FormatFlags = StringFormatFlags.NoWrap
        mEpgStringFormat.LineAlignment = StringAlignment.Center
        mEpgStringFormat.Trimming = StringTrimming.EllipsisCharacter
        My.Application.Disposables.Add(mEpgStringFormat)

        mSetCursorSyncLock = New Object
        mRedrawSyncLock = New Object

        mLoadEventsTimer = New System.Timers.Timer
        mLoadEventsTimer.Interval = 30000
        mLoadEventsTimer.AutoReset = False
        AddHandler mLoadEventsTimer.Elapsed, AddressOf LoadEventsTimerTick
        mEventToolTipTimer = New System.Windows.Forms.Timer
        mEventToolTipTimer.Interval = 10
        AddHandler mEventToolTipTimer.Tick, AddressOf ShowEventToolTip
    End Sub
    ''' <summary>
    ''' Rebuilds the lane bitmap before the events bitmap, because event blocks are placed using the
    ''' lanes' Y bounds, then refetches empty regions and repaints.
    ''' </summary>
    Private Sub TimeView_Resize(sender As Object, e As EventArgs) Handles MyClass.Resize
        CreateEventsDescriptionsBitmap()
        CreateEventsBitmap()
        Redraw()
    End Sub

    ''' <summary>
    ''' Recaches the selection's screen edges so the hit tests match the new selection before the
    ''' repaint happens.
    ''' </summary>
    Private Sub mView_SelectionChanged(sender As Object, e As EventArgs) Handles mView.SelectionChanged
        mViewSelectionStartX = GetXCoordFromTimeSpan(mView.Selection.StartTimeSpan)
        mViewSelectionEndX = GetXCoordFromTimeSpan(mView.Selection.EndTimeSpan)
        Invalidate()
        UpdateCursor()
    End Sub
    ''' <summary>
    ''' Monitors changes in the statue of the viewModel. When the status changes, appropriate
    ''' action occures.  This function makes the connection between what has changed and the
    ''' UI so we don't need to use databinding where data changes correct UI.
    ''' </summary>
    Private Sub mView_StatusChange(sender As Object, e As UIViewModel.EngineEventArgs) Handles mView.StatusChange
        ' The tables and bitmaps replaced below are painted and hit-tested on the UI thread, so a
        ' change raised on another thread is handled there.
        If Me.InvokeRequired Then
            Me.Invoke(Sub() mView_StatusChange(sender, e))
            Return
        End If
        ' LogOpened rebuilds lanes, then events. EventsLoaded and EpgLoaded copy the model's rows
        ' into new tables, add the four string columns that hold each row's drawn rectangle, and
        ' redraw the event bitmap, which fills those columns. Other notices return without
        ' repainting.
        Select Case e.EventType
            Case UIViewModel.PlaybackEngineStatusEnum.LogOpened
                CreateEventsDescriptionsBitmap()
                CreateEventsBitmap()
            Case UIViewModel.PlaybackEngineStatusEnum.EventsLoaded
                ViewsEvents = mView.ViewportEvents.ToTable
                With mEvents.Columns
                    .Add("UILeft")
                    .Add("UITop")
                    .Add("UIWidth")
                    .Add("UIHeight")
                End With
                CreateEventsBitmap()
            Case UIViewModel.PlaybackEngineStatusEnum.EpgLoaded
                ViewsEpg = mView.ViewportEpg.ToTable
                With mEpg.Columns
                    .Add("UILeft")
                    .Add("UITop")
                    .Add("UIWidth")
                    .Add("UIHeight")
                End With
                CreateEventsBitmap()
            Case UIViewModel.PlaybackEngineStatusEnum.LoadDayCompleted
                'Not necessary to do anything. Event is only purpose is to allow further action by the
                'entity that has raised the event. Currently main form only which also does nothing.
            Case UIViewModel.PlaybackEngineStatusEnum.EventPlaybackStarted, UIViewModel.PlaybackEngineStatusEnum.EventPlaybackStopped, UIViewModel.PlaybackEngineStatusEnum.LoadEventsStarted
                'These cases do not carry out additional action in the timeview so return immediately
                Exit Sub
            Case Else
                Exit Sub
        End Select
        ' Handled on the UI thread (see the top), so Redraw runs there.
        Dim UIUpdate As New Action _
                    (Sub()
                         Redraw()
                     End Sub)
        If Me.InvokeRequired Then
            Me.Invoke(UIUpdate)
        Else
            UIUpdate.Invoke()
        End If
    End Sub

    Private Async Sub mView_ViewportChanged(sender As Object, e As EventArgs) Handles mView.ViewportChanged
        ' The EPG request starts only after the events request has completed. GetEpg passes a
        ' failure on, which an Async Sub would leave unhandled, so it is caught here.
        Try
            Await mView.GetEvents()
            Await mView.GetEpg()
        Catch ex As Exception
            ___BRDebug.AppendException(___BRDebug.DebugMode, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reload tick: stops the timer, then fetches events and then EPG when a log is open; errors
    ''' are swallowed.
    ''' </summary>
    Private Async Sub LoadEventsTimerTick(sender As Object, e As EventArgs)
        mLoadEventsTimer.Stop()
        Try
            If mView IsNot Nothing AndAlso mView.IsLogOpen Then
                Await mView.GetEvents()
                Await mView.GetEpg()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Creates the fade timer at 10 ms per step and turns off tooltip animation and fading so hover
    ''' text appears at once.
    ''' </summary>
    Private Sub TimeView_Load(sender As Object, e As EventArgs) Handles MyClass.Load
        mFadeMouseTimeTimer = New System.Windows.Forms.Timer
        mFadeMouseTimeTimer.Interval = 10
        tipMain.UseAnimation = False
        tipMain.UseFading = False
    End Sub

    ''' <summary>
    ''' Shows the time under the pointer as hh:mm:ss; off the client area this reads 00:00:00
    ''' because GetTimeSpanFromXCoord returns zero there.
    ''' </summary>
    Private Sub ShowMousePointerTime(ByRef e As MouseEventArgs)
        lblMousePos.Text = GetTimeSpanFromXCoord(e.X).ToString("hh\:mm\:ss")
    End Sub
    ''' <summary>
    ''' The Tag holds the per-tick change in the label's grey level: +12 brightens it on entering,
    ''' -12 darkens it on leaving.
    ''' </summary>
    Private Sub TimeView_MouseEnter(sender As Object, e As EventArgs) Handles MyClass.MouseEnter
        mFadeMouseTimeTimer.Tag = 12
        mFadeMouseTimeTimer.Start()
    End Sub

    Private Sub TimeView_MouseLeave(sender As Object, e As EventArgs) Handles MyClass.MouseLeave
        mFadeMouseTimeTimer.Tag = -12
        mFadeMouseTimeTimer.Start()
    End Sub

    ''' <summary>
    ''' Steps the label's grey level by Tag each tick, passes it through ToRange with bounds 0 and
    ''' 255, and stops the timer once it equals either bound.
    ''' </summary>
    Private Sub mFadeMouseTimeTimer_Tick(sender As Object, e As EventArgs) Handles mFadeMouseTimeTimer.Tick
        Dim r As Short = CShort(lblMousePos.ForeColor.R + mFadeMouseTimeTimer.Tag)
        r = CShort(ToRange(r, 0, 255))
        lblMousePos.ForeColor = Color.FromArgb(r, r, r)
        If r = 0 Or r = 255 Then
            mFadeMouseTimeTimer.Stop()
        End If
    End Sub

    ''' <summary>
    ''' The event menu handlers pass on the event that the right click stored in cmsEvent.Tag.
    ''' </summary>
    Private Sub mnuAddEventToCompilation_Click(sender As Object, e As EventArgs) Handles mnuAddEventToCompilation.Click
        RaiseEvent AddToCompilation(Me, New PlaybackEventEventArgs(cmsEvent.Tag))
    End Sub

    ''' <summary>
    ''' Opens the compilation dialog to export one event, widened on both sides by the pre/post-roll
    ''' time for its type and sub-type, in local time; an event from 10:00:00 to 10:03:00 with 5
    ''' seconds gives 09:59:55 to 10:03:05.
    ''' </summary>
    Private Sub mnuExportEvent_Click(sender As Object, e As EventArgs) Handles mnuExportEvent.Click
        Dim thisEvent As PlaybackEvent = cmsEvent.Tag
        If thisEvent Is Nothing Then Exit Sub
        Cursor = Cursors.WaitCursor
        Dim list As New List(Of CompilationTimeRange)
        Dim TR As New CompilationTimeRange
        Dim preroll As TimeSpan = frmMain.GetPrePostRollTime(thisEvent.Type, thisEvent.SubType)
        TR.StartTime = thisEvent.StartTime.ToLocalTime - preroll
        TR.EndTime = thisEvent.EndTime.Value.ToLocalTime + preroll
        TR.Source = thisEvent.DisplayText
        list.Add(TR)
        Using frm As New frmCompilation
            frm.lblBannerText.Text = "Export"
            frm.View = mView
            frm.CompilationTimeRanges = list
            frm.LogInfo = mView.CurrentLog
            frm.ShowDialog(Me)
        End Using
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Renders the empty log regions as tiled bands from just below the banner to 2 pixels above
    ''' the bottom into a fresh full-client bitmap; with no regions the bitmap is dropped so Paint
    ''' skips this layer.
    ''' </summary>
    Private Sub CreateEmptyRegionsBitmap()
        If mView Is Nothing Then Exit Sub
        Try
            If mEmptyRegionsBitmap IsNot Nothing Then mEmptyRegionsBitmap.Dispose()
            If mEmptyRegions Is Nothing OrElse mEmptyRegions.Count = 0 Then
                mEmptyRegionsBitmap = Nothing
                Exit Try
            End If
            Dim x1 As Integer
            Dim x2 As Integer
            Dim ry As Integer
            Dim ylwidth As Integer
            Try
                ' If the bitmap cannot be created, for instance at zero size, the layer is left
                ' empty.
                mEmptyRegionsBitmap = New Bitmap(ClientSize.Width, ClientSize.Height)
            Catch ex As Exception
                mEmptyRegionsBitmap = Nothing
                Exit Sub
            End Try
            ry = mBannerHeight + 5
            ylwidth = mEmptyRegionsBitmap.Height - ry - 2
            Dim g As Graphics = Graphics.FromImage(mEmptyRegionsBitmap)
            For Each er As UIViewModel.EmptyLogRegion In mEmptyRegions
                x1 = GetXCoordFromTimeSpan(er.Start)
                x2 = GetXCoordFromTimeSpan(er.End)
                g.FillRectangle(mEmptyLogBrush, x1, ry, x2 - x1, ylwidth)
            Next
            g.Dispose()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Builds the lanes and draws their separator lines and name labels into mEventLinesBitmap.
    ''' Optional lanes come first in a fixed order (Now Playing, Internet Stream, DAB, Twitter,
    ''' Silence) as the model enables them, then one lane per hardware row. Lane heights are
    ''' assigned next, then each lane's event band is set to its middle third. Without a model the
    ''' bitmap is dropped.
    ''' </summary>
    Public Sub CreateEventsDescriptionsBitmap()
        If mView Is Nothing Then
            If mEventLinesBitmap IsNot Nothing Then mEventLinesBitmap.Dispose()
            mEventLinesBitmap = Nothing
            Exit Sub
        End If
        ' Will be drawing three elements - the separator lines, the event descriptions bitmap and the descriptions
        Dim bm As Bitmap = Nothing
        Try
            bm = New Bitmap(ClientSize.Width, ClientSize.Height)
            mMetadataLines.Clear()
            Dim rowCount As Integer
            Dim rowsAdded As Integer
            ' Loop through and create a metadata line for each
            With mView.HardwareSubs
                rowCount = .Rows.Count
                rowsAdded = 0

                Dim ML As MetadataLine
                If mView.NowPlayingEnabled Then
                    ML = New MetadataLine()
                    ML.Description = "Now Playing"
                    ML.Type = [Event].EventTypeEnum.Metadata
                    ML.SubType = [Event].EventSubTypeEnum.NowPlaying
                    ML.Brush = Brushes.DarkCyan
                    mMetadataLines.Add(ML)
                    rowsAdded += 1
                End If

                If mView.StreamMetadataEnabled Then
                    ML = New MetadataLine()
                    ML.Description = "Internet Stream"
                    ML.Type = [Event].EventTypeEnum.Metadata
                    ML.SubType = [Event].EventSubTypeEnum.AudioStream
                    ML.Brush = Brushes.YellowGreen
                    mMetadataLines.Add(ML)
                    rowsAdded += 1
                End If


                If mView.DABEnabled Then
                    ML = New MetadataLine()
                    ML.Description = "DAB"
                    ML.Type = [Event].EventTypeEnum.Metadata
                    ML.SubType = [Event].EventSubTypeEnum.DAB
                    ML.Brush = Brushes.Purple
                    mMetadataLines.Add(ML)
                    rowsAdded += 1
                End If

                If mView.TwitterEnabled Then
                    ML = New MetadataLine()
                    ML.Description = "Twitter"
                    ML.Type = [Event].EventTypeEnum.Metadata
                    ML.SubType = [Event].EventSubTypeEnum.Twitter
                    ML.Brush = Brushes.DodgerBlue
                    mMetadataLines.Add(ML)
                    rowsAdded += 1
                End If
                If mView.SilenceEnabled Then
                    ML = New MetadataLine()
                    ML.Description = "Silence"
                    ML.Type = [Event].EventTypeEnum.Silence
                    ML.Brush = Brushes.Red
                    mMetadataLines.Add(ML)
                    rowsAdded += 1
                End If

                ' A hardware row with an empty name gets a placeholder label, and a null
                ' LocalColour gives Color.FromArgb(0).
                For Each r As DataRow In .Rows

                    Dim newMetadata As New MetadataLine
                    With newMetadata
                        .Description = If(String.IsNullOrEmpty(r("LINENAME")), "Unnamed H/w Line", r("LINENAME"))
                        .Type = [Event].EventTypeEnum.Network
                        .Reference = r("ID")
                        .Brush = New SolidBrush(Color.FromArgb(If(IsDBNull(r("LocalColour")), 0, r("LocalColour"))))
                    End With
                    mMetadataLines.Add(newMetadata)
                Next
            End With
            ' Workout the verrtical space available
            Dim shortHeight As Integer = ClientSize.Height - TOPMARGIN - BOTTOMMARGIN
            If mView.EpgEnabled Then
                shortHeight -= EPG_HEIGHT
            End If
            ' A single lane is 64 pixels tall.
            If mMetadataLines.Count = 0 Then
            ElseIf mMetadataLines.Count = 1 Then
                mMetadataLines(0).TopLineY = (shortHeight - 64) / 2
                mMetadataLines(0).BottomLineY = mMetadataLines(0).TopLineY + 64
            Else


                ' When the optional lanes are at least as many as the hardware rows, all lanes
                ' share the height equally from TOPMARGIN, below the EPG strip if shown; a
                ' 400-pixel client, no EPG and four lanes give 336 / 4 = 84 pixels each, with tops
                ' at 42, 126, 210 and 294.
                If rowsAdded = rowCount OrElse rowsAdded > rowCount Then

                    Dim lineHeight As Integer = shortHeight / mMetadataLines.Count
                    Dim y As Integer = TOPMARGIN
                    If mView.EpgEnabled Then
                        y += EPG_HEIGHT
                    End If
                    For lineIdx As Integer = 0 To mMetadataLines.Count - 1
                        With mMetadataLines(lineIdx)
                            .TopLineY = y
                            .BottomLineY = .TopLineY + lineHeight

                            y += lineHeight
                        End With
                    Next
                ElseIf rowCount > rowsAdded Then
                    Dim totalEventsArea As Integer = ClientSize.Height / 2 - 42
                    Dim eventLineHeight As Integer = (ClientSize.Height / 2 - 22) / rowCount
                    Dim y As Integer = TOPMARGIN
                    If mView.EpgEnabled Then
                        totalEventsArea -= EPG_HEIGHT
                        y += EPG_HEIGHT
                    End If
                    If rowsAdded > 0 Then totalEventsArea = CInt(totalEventsArea / rowsAdded)
                    Dim hwY As Integer = ClientSize.Height / 2
                    For lineIdx As Integer = 0 To mMetadataLines.Count - 1
                        With mMetadataLines(lineIdx)
                            If .Type = [Event].EventTypeEnum.Network Then
                                'HW line
                                .TopLineY = hwY
                                .BottomLineY = .TopLineY + eventLineHeight
                                hwY += eventLineHeight
                            Else
                                'other line
                                .TopLineY = y
                                .BottomLineY = .TopLineY + totalEventsArea
                                y += totalEventsArea
                            End If
                        End With
                    Next
                End If
            End If


            'Draw the metadata lines
            Dim g As Graphics = Graphics.FromImage(bm)

            Dim rowheight As Integer
            Dim et1 As SizeF, maxw As Integer, maxh As Integer

            For idx As Integer = 0 To mMetadataLines.Count - 1
                'calculate the block top and bottom
                rowheight = CInt((mMetadataLines(idx).BottomLineY - mMetadataLines(idx).TopLineY) / 3)
                mMetadataLines(idx).BlockStartY = mMetadataLines(idx).TopLineY + rowheight
                mMetadataLines(idx).BlockEndY = mMetadataLines(idx).BlockStartY + rowheight
                et1 = g.MeasureString(mMetadataLines(idx).Description, mSelectionTimesFont)
                ' All labels get the width of the widest name plus 4 pixels, so their backgrounds
                ' line up.
                If et1.Width > maxw Then
                    maxw = CInt(et1.Width)
                End If
                If et1.Height > maxh Then
                    maxh = CInt(et1.Height)
                End If
            Next
            maxw += 4
            For idx As Integer = 0 To mMetadataLines.Count - 1
                g.DrawLine(mEventLinePen, 0, mMetadataLines(idx).TopLineY, ClientSize.Width, mMetadataLines(idx).TopLineY)
                g.FillRectangle(mEventLineBrush, 0, mMetadataLines(idx).TopLineY, maxw, maxh)
                g.DrawString(mMetadataLines(idx).Description, mSelectionTimesFont, Brushes.Black, 2, mMetadataLines(idx).TopLineY)
                ' Each lane draws its top line, and the last lane its bottom line as well.
                If idx = mMetadataLines.Count - 1 Then
                    g.DrawLine(mEventLinePen, 0, mMetadataLines(idx).BottomLineY, ClientSize.Width, mMetadataLines(idx).BottomLineY)
                End If
            Next
            g.Dispose()

        Catch ex As Exception

        End Try
        ' The new bitmap replaces the old one after drawing, whether or not drawing completed.
        If mEventLinesBitmap IsNot Nothing Then mEventLinesBitmap.Dispose()
        mEventLinesBitmap = bm

    End Sub
    ''' <summary>
    ''' Zeroes every event's stored rectangle so none can be hit until it is drawn again.
    ''' </summary>
    Private Sub ResetEventUiPositions()
        For rIdx As Integer = 0 To mEvents.Rows.Count - 1
            Dim r As DataRow = mEvents.AsEnumerable.ElementAtOrDefault(rIdx)
            r("UILeft") = 0
            r("UITop") = 0
            r("UIWidth") = 0
            r("UIHeight") = 0
        Next
    End Sub
    ''' <summary>
    ''' Zeroes one row's stored rectangle in the given table, mEvents by default, so hit tests pass
    ''' over it; an index out of range is ignored.
    ''' </summary>
    Private Sub ResetSingleEventuiPosition(ByVal index As Integer, Optional ByVal table As DataTable = Nothing)
        If table Is Nothing Then table = mEvents
        If ((index < 0) OrElse (index > table.Rows.Count - 1)) Then Return
        Dim r As DataRow = table.AsEnumerable.ElementAtOrDefault(index)
        r("UILeft") = 0
        r("UITop") = 0
        r("UIWidth") = 0
        r("UIHeight") = 0
    End Sub
    ''' <summary>
    ''' Draws every event and EPG programme into a fresh full-client bitmap and records each drawn
    ''' block's rectangle in its row. Positions come from local start and end times as a share of
    ''' the viewport: viewport 10:00 to 12:00, width 720 and an event from 10:30 to 10:45 span x 180
    ''' to 270. Events without a matching lane, off-screen or with infinite coordinates get a zero
    ''' rectangle. With no model, or with both tables missing or empty, the bitmap is dropped.
    ''' </summary>
    Public Sub CreateEventsBitmap()
        If mView Is Nothing Or ((mEvents Is Nothing OrElse mEvents.Rows.Count = 0) AndAlso (mEpg Is Nothing OrElse mEpg.Rows.Count = 0)) Then
            If mEventsBitmap IsNot Nothing Then mEventsBitmap.Dispose()
            mEventsBitmap = Nothing
            Exit Sub
        End If
        Dim bm As Bitmap = Nothing

        ' Workout the verrtical space available 
        Dim shortHeight As Integer = ClientSize.Height - TOPMARGIN - BOTTOMMARGIN

        Dim eventRect As Rectangle
        Dim ML As MetadataLine
        Dim X1sngl As Single, X2sngl As Single
        Dim EvTS As DateTime
        Dim theEvent As DataRow
        Dim epgEventWidth As Integer
        Dim Xint1 As Integer

        Dim Xint2 As Integer
        Dim EpgEndTime As Date
        Dim dX As TimeSpan
        Dim viewDuration As Long
        dX = (mView.ViewportEnd - mView.ViewportStart)
        dX = dX.Duration
        viewDuration = dX.Ticks
        Dim LogEnd As Date = mView.LastAvailableTime
        Dim maxX As Integer = ClientRectangle.Width
        Dim g As Graphics = Nothing
        Dim boundingTop As Integer, boundingCentre As Integer, boundingBottom As Integer
        Dim CX As Integer, CY As Integer, HY As Integer
        Dim fill As SolidBrush
        Try
            bm = New Bitmap(ClientSize.Width, ClientSize.Height)

            'Get the child elements for the day
            g = Graphics.FromImage(bm)

            For EvntIdx As Integer = 0 To mEvents.Rows.Count - 1
                ML = Nothing
                theEvent = mEvents.AsEnumerable.ElementAtOrDefault(EvntIdx)
                'Make sure there's a line for this event
                For Each temp As MetadataLine In mMetadataLines
                    If (temp.Type = theEvent("Type")) AndAlso (temp.SubType = theEvent("SubType")) AndAlso
                    ((temp.Type <> [Event].EventTypeEnum.Network) OrElse (temp.Reference = theEvent("SOURCE"))) Then
                        ML = temp
                        Exit For
                    End If
                Next
                If ML Is Nothing Then
                    'Cant find the event line

                    ResetSingleEventuiPosition(EvntIdx)
                    Continue For

                End If

                EvTS = theEvent("StartTime")
                EvTS = EvTS.ToLocalTime
                dX = EvTS.Subtract(mView.CurrentDay)
                'Does the start time come before the viewport start?
                dX = dX.Subtract(mView.ViewportStart)
                X1sngl = dX.Ticks / viewDuration
                X1sngl *= maxX
                ' An event with no end time runs to the last available time in the log.
                If IsDBNull(theEvent("EndTime")) Then
                    EpgEndTime = LogEnd
                Else
                    EvTS = theEvent("EndTime")
                    EpgEndTime = EvTS.ToLocalTime
                End If
                dX = EpgEndTime.Subtract(mView.CurrentDay)
                dX = dX.Subtract(mView.ViewportStart)
                X2sngl = dX.Ticks / viewDuration
                X2sngl *= maxX
                'Don't show prior to the view start, there's not point as the event cannot be seen.
                If (X1sngl > maxX) Or (X2sngl < 0) Then
                    ResetSingleEventuiPosition(EvntIdx)
                    Continue For
                End If
                If Single.IsInfinity(X1sngl) Or Single.IsInfinity(X2sngl) Then
                    ResetSingleEventuiPosition(EvntIdx)
                    Continue For
                End If
                ' Blocks are at least 2 pixels wide so very short events stay visible and can be
                ' hit.
                If (X2sngl - X1sngl) < 2 Then
                    epgEventWidth = 2
                Else
                    epgEventWidth = X2sngl - X1sngl
                End If

                ' The left edge line is coloured halfway from the lane colour to white, the same
                ' mix as MetadataLine's pen.
                Dim penR As Byte = ML.Brush.Color.R + (255 - ML.Brush.Color.R) / 2
                Dim penG As Byte = ML.Brush.Color.G + (255 - ML.Brush.Color.G) / 2
                Dim penB As Byte = ML.Brush.Color.B + (255 - ML.Brush.Color.B) / 2
                g.FillRectangle(ML.Brush, CInt(X1sngl), ML.BlockStartY, epgEventWidth, ML.BlockEndY - ML.BlockStartY)
                g.DrawLine(New Pen(Color.FromArgb(penR, penG, penB)), X1sngl, ML.BlockStartY, X1sngl, ML.BlockEndY - 1)
                Try
                    ' Stored as strings in the UI columns; this block rectangle is what
                    ' GetEventFromCoord and the tooltip hit-test against.
                    theEvent("UILeft") = X1sngl
                    theEvent("UITop") = ML.BlockStartY
                    theEvent("UIWidth") = epgEventWidth
                    theEvent("UIHeight") = ML.BlockEndY - ML.BlockStartY
                Catch ex As Exception

                End Try

            Next
        Catch ex As Exception
            ___BRDebug.AppendException(___BRDebug.DebugMode, ex)
        End Try
        Try
            ' EPG programmes are drawn in the strip just below the banner, separated from the
            ' lanes by a silver line.
            If mView.EpgEnabled Then
                'Draw boundary line first only 
                g.DrawLine(Pens.Silver, 2, mBannerHeight + EPG_HEIGHT + 7, ClientSize.Width - 2, mBannerHeight + EPG_HEIGHT + 7)
            End If
            ' With no EPG table the upper bound is -1 and the loop does not run.
            For EpgRowIdx As Integer = 0 To If(mEpg?.Rows Is Nothing, 0, mEpg.Rows.Count) - 1
                theEvent = mEpg.AsEnumerable.ElementAtOrDefault(EpgRowIdx)
                EvTS = theEvent("StartTime")
                EvTS = EvTS.ToLocalTime
                dX = EvTS.Subtract(mView.CurrentDay)
                'Does the start time come before the viewport start?
                dX = dX.Subtract(mView.ViewportStart)
                X1sngl = dX.Ticks / viewDuration
                X1sngl *= maxX
                If IsDBNull(theEvent("EndTime")) Then
                    EpgEndTime = LogEnd
                Else
                    EvTS = theEvent("EndTime")
                    EpgEndTime = EvTS.ToLocalTime
                End If
                dX = EpgEndTime.Subtract(mView.CurrentDay)
                dX = dX.Subtract(mView.ViewportStart)
                X2sngl = dX.Ticks / viewDuration
                X2sngl *= maxX
                'Don't show prior to the view start, there's not point as the event cannot be seen.
                If (X1sngl > maxX) Or (X2sngl < 0) Then
                    ResetSingleEventuiPosition(EpgRowIdx, mEpg)
                    Continue For
                End If
                If Single.IsInfinity(X1sngl) Or Single.IsInfinity(X2sngl) Then
                    ResetSingleEventuiPosition(EpgRowIdx, mEpg)
                    Continue For
                End If
                If (X2sngl - X1sngl) < 2 Then
                    epgEventWidth = 2
                Else
                    epgEventWidth = X2sngl - X1sngl
                End If

                Dim prg As String = theEvent("ProgrammeTitle")
                ' A programme that started before the viewport is clipped to x = 0, shortened by
                ' the hidden part, and its title gets a leading ellipsis.
                If X1sngl < 0 Then
                    'Has started before viewport start.
                    epgEventWidth -= Math.Abs(X1sngl)
                    X1sngl = 0
                    prg = "... " & prg
                End If

                g.FillRectangle(Brushes.Navy, CInt(X1sngl), (mBannerHeight + 6), epgEventWidth, EPG_HEIGHT)
                Dim borderPen As New Pen(Color.CornflowerBlue, 3)
                g.DrawRectangle(borderPen, X1sngl + 2, mBannerHeight + 6, epgEventWidth - 4, EPG_HEIGHT)
                borderPen.Dispose()
                ' The title is written only when its height, measured in the control's font, is at
                ' most 26 pixels, 2 less than the strip.
                If TextRenderer.MeasureText(prg, Me.Font).Height <= 26 Then
                    Dim f As Font = New Font("Tahoma", 10, FontStyle.Bold Or FontStyle.Italic)
                    g.DrawString(prg, f, Brushes.White,
                                 New Rectangle(X1sngl + 5, mBannerHeight + 6, epgEventWidth - 3, EPG_HEIGHT), mEpgStringFormat)
                    f.Dispose()
                End If
                Try
                    theEvent("UILeft") = X1sngl
                    ' The hit rectangle records TOPMARGIN as its top and the strip height as its
                    ' height.
                    theEvent("UITop") = TOPMARGIN
                    theEvent("UIWidth") = epgEventWidth
                    theEvent("UIHeight") = EPG_HEIGHT
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception

            ___BRDebug.AppendException(___BRDebug.DebugMode, ex)

        End Try
        ' g is still Nothing if the bitmap could not be created.
        g?.Dispose()
        If mEventsBitmap IsNot Nothing Then mEventsBitmap.Dispose()
        mEventsBitmap = bm
    End Sub
    ''' <summary>
    ''' Returns one SolidBrush per colour, creating it on the first request and keeping it in
    ''' mHardwareBrushes for later calls.
    ''' </summary>
    Private Function GetHardwareBrush(ByRef colour As Color) As SolidBrush
        If mHardwareBrushes.ContainsKey(colour) Then Return mHardwareBrushes(colour)
        Dim sb As New SolidBrush(colour)
        mHardwareBrushes.Add(colour, sb)
        Return sb
    End Function
    ''' <summary>
    ''' True when the time lies within any empty region fetched at the last Redraw, both ends
    ''' included; False when none have been fetched.
    ''' </summary>
    Public Function IsInEmptyRegion(ByRef position As DateTime) As Boolean
        If mEmptyRegions Is Nothing Then Return False
        For Each ER In mEmptyRegions
            If position >= mView.CurrentDay.Add(ER.Start) Then
                If position <= mView.CurrentDay.Add(ER.End) Then Return True

            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Stops the pending reload timer, optionally refetches the empty regions, redraws their
    ''' bitmap, invalidates on the UI thread and records the day and viewport start. The event and
    ''' lane bitmaps are not rebuilt here.
    ''' </summary>
    Public Sub Redraw(Optional ByVal GetEmptyRegions As Boolean = True)
        If mView Is Nothing Then Exit Sub
        If mLoadEventsTimer IsNot Nothing Then
            mLoadEventsTimer.Stop()
        End If
        If GetEmptyRegions Then
            mEmptyRegions = mView.GetEmptyRegions()
        End If
        CreateEmptyRegionsBitmap()
        Dim UIUpdate As New Action _
                    (Sub()
                         Invalidate()
                     End Sub)
        If Me.InvokeRequired Then
            Me.Invoke(UIUpdate)
        Else
            UIUpdate.Invoke()
        End If
        mLastDay = mView.CurrentDay
        mLastViewportStart = mView.ViewportStart
    End Sub

    ''' <summary>
    ''' Moves playback to the event's local start time, as an offset from the current day, and
    ''' starts playing if not already playing.
    ''' </summary>
    Private Sub mnuPlayEvent_Click(sender As Object, e As EventArgs) Handles mnuPlayEvent.Click
        Dim thisEvent As PlaybackEvent = cmsEvent.Tag
        If thisEvent Is Nothing Then Exit Sub
        Dim oldCursor As Cursor = Cursor
        Cursor = Cursors.WaitCursor
        mView.SetCursorPosition(thisEvent.StartTime.ToLocalTime - mView.CurrentDay)
        If Not mView.PlayState = UIViewModel.PlayStateEnum.Playing Then mView.Play()
        Me.Cursor = oldCursor
    End Sub

    Private Sub mnuFindInList_Click(sender As Object, e As EventArgs) Handles mnuFindInList.Click
        RaiseEvent FindInList(Me, New PlaybackEventEventArgs(cmsEvent.Tag))
    End Sub

    ''' <summary>
    ''' These two menu events pass the menu item as sender, where the other menu events pass this
    ''' control.
    ''' </summary>
    Private Sub mnuSelectThisItem_Click(sender As Object, e As EventArgs) Handles mnuSelectThisItem.Click
        RaiseEvent SelectThisItem(sender, New PlaybackEventEventArgs(cmsEvent.Tag))
    End Sub
    Private Sub mnuSelectUpToNextItem_Click(sender As Object, e As EventArgs) Handles mnuSelectUpToNextItem.Click
        RaiseEvent SelectUpToNextItem(sender, New PlaybackEventEventArgs(cmsEvent.Tag))
    End Sub

    ''' <summary>
    ''' A double click starts playback only when the last press was the left button and the model is
    ''' not already playing.
    ''' </summary>
    Private Sub TimeView_MouseDoubleClick(sender As Object, e As EventArgs) Handles MyClass.MouseDoubleClick
        If mLastMouseDown = MouseButtons.Left Then
            If mView IsNot Nothing AndAlso Not mView.IsPlaying Then
                mView.Play()
            End If
        End If

    End Sub

    Private Sub mnuExportSelection_Click(sender As Object, e As EventArgs) Handles mnuExportSelection.Click
        RaiseEvent ExportSelection(Me, EventArgs.Empty)
    End Sub

    Private Sub mnuAddSelectionToCompilation_Click(sender As Object, e As EventArgs) Handles mnuAddSelectionToCompilation.Click
        RaiseEvent AddSelectionToCompilation(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Keeps the pointer-time label right-aligned 4 pixels from the right edge as its text width
    ''' changes.
    ''' </summary>
    Private Sub lblMousePos_TextChanged(sender As Object, e As EventArgs) Handles lblMousePos.TextChanged
        lblMousePos.Location = New Point(ClientRectangle.Width - lblMousePos.Width - 4, lblMousePos.Location.Y)
    End Sub

    ''' <summary>
    ''' Application-wide filter: a wheel message is consumed and turned into a zoom around the time
    ''' under the pointer, but only when the pointer is over this control's client area and a model
    ''' is set. All other messages pass through.
    ''' </summary>
    Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        Dim del As Integer
        PreFilterMessage = False
        ' mouse wheel message
        If m.Msg = WM_MOUSEWHEEL Then
            If mView Is Nothing Then Return PreFilterMessage
            Dim pt As Point = PointToClient(MousePosition)
            If Not ClientRectangle.Contains(pt) Then Return PreFilterMessage

            ' The wheel delta is the high word of WParam read as unsigned, so only a forward notch
            ' of exactly 120 gives True; a backward notch reads as 65416.
            del = CInt(m.WParam.ToInt64 >> 16 And &HFFFF)
            Dim time As TimeSpan = GetTimeSpanFromXCoord(pt.X)
            mView.ZoomAroundPoint(time, del = 120)
            PreFilterMessage = True

        End If
    End Function

    ''' <summary>
    ''' The filter is added when the window handle is created and removed when it is destroyed, so
    ''' it is active only while the control has a handle.
    ''' </summary>
    Private Sub TimeView_HandleCreated(sender As Object, e As EventArgs) Handles MyClass.HandleCreated
        Application.AddMessageFilter(Me)
    End Sub

    Private Sub TimeView_HandleDestroyed(sender As Object, e As EventArgs) Handles MyClass.HandleDestroyed
        Application.RemoveMessageFilter(Me)
    End Sub
End Class
