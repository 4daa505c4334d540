''' <summary>
''' Shows one stacked row control per server in the assigned monitor info, over a silver-to-black
''' vertical gradient. Setting Info rebuilds every row, Resize remakes the gradient brush to span
''' the current height, and Paint fills the invalidated area with that brush.
''' </summary>
Public Class ServerView
    Private mInfo As MonitorInfo
    Private mBrush As System.Drawing.Drawing2D.LinearGradientBrush

    Public Property Info As MonitorInfo
        Get
            Return mInfo
        End Get
        Set(value As MonitorInfo)
            mInfo = value
            ' Any assignment, even of the same object, discards and rebuilds all rows.
            CreateServerControls()
        End Set
    End Property

    Private Sub CreateServerControls()
        ___BRDebug.EnterMethod()
        ' Children are copied out first because Clear only detaches them; each is then disposed
        ' separately.
        Dim TempList As New List(Of Control)
        For Each c As Control In Me.Controls
            TempList.Add(c)
        Next
        Me.Controls.Clear()
        For Each c As Control In TempList
            c.Dispose()
        Next

        Dim top = 2
        If mInfo IsNot Nothing Then
            For Each s As LoggingServer In mInfo.Servers
                Dim ctl As New Server()
                ctl.ServerInfo = s
                ctl.Left = 2
                ctl.Top = top
                ctl.Height = 32
                With ctl
                    ' Together with the right anchor, this keeps a 2-pixel margin on each side as
                    ' the view resizes.
                    .Width = ClientRectangle.Width - 4
                    .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
                End With
                Me.Controls.Add(ctl)
                ' Rows are 32 high with a 2-pixel gap, so their tops run 2, 36, 70.
                top += 34
            Next
        End If
        ___BRDebug.ExitMethod()
    End Sub

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mBrush = New System.Drawing.Drawing2D.LinearGradientBrush(New Point(0, 0), New Point(0, Me.Height), Color.Silver, Color.Black)
        ' ResizeRedraw repaints the whole control on resize, so the gradient follows the new
        ' height.
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
    End Sub

    Private Sub ServerView_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        e.Graphics.FillRectangle(mBrush, e.ClipRectangle)
    End Sub

    Private Sub ServerView_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        If mBrush IsNot Nothing Then mBrush.Dispose()
        Try
            ' A zero height gives two equal gradient points, which the constructor can reject; any
            ' exception is ignored.
            mBrush = New System.Drawing.Drawing2D.LinearGradientBrush(New Point(0, 0), New Point(0, Me.Height), Color.Silver, Color.Black)
        Catch ex As Exception

        End Try
    End Sub
End Class
