''' <summary>
''' Draws a notification entirely in its Paint handler: title, description, a 32-pixel icon, the
''' local short date and time of TimeUtc at the bottom right, and light-blue lines along the top and
''' left edges. FadeIn starts at zero opacity, shows the form and lets the timer add 0.025 per tick,
''' so it is opaque after about 40 ticks. Title and Description repaint only on a changed value,
''' TimeUtc on every set, and the time stays UTC until drawn. A left click asks MonitorForm, if set,
''' to restore its window; a right click disposes the form.
''' </summary>
Public Class frmNotificationWindow
    Private mTitleFont As Font
    Private mDescriptionFont As Font
    Private mTimeUtc As Date

    Public Property MonitorForm As frmMain = Nothing

    Private mTitle As String = "Myriad Logging"
    Private mDescription As String = "There is a problem with some Logs."

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        mTitleFont = New Font("Segoe UI", 12, FontStyle.Bold)
        mDescriptionFont = New Font("Segoe UI", 8)
    End Sub

    Public Sub FadeIn()
        Me.Opacity = 0
        Me.Show()
        tmrFadeIn.Start()
    End Sub

    Private Sub tmrFadeIn_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrFadeIn.Tick
        Opacity += 0.025
        If Opacity >= 1 Then
            tmrFadeIn.Stop()
        End If
    End Sub

    Private Sub NotificationWindow_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
  Handles Me.MouseUp
        If e.Button = Windows.Forms.MouseButtons.Left Then
            If Me.MonitorForm IsNot Nothing Then
                Me.MonitorForm.RestoreWindow()
            End If
        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            Me.Dispose()
        End If
    End Sub

    Private Sub NotificationWindow_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) _
        Handles Me.Paint
        With e.Graphics
            .Clear(Color.CornflowerBlue)
            .DrawString(mTitle, mTitleFont, Brushes.Black, 50, 9)
            .DrawString(mDescription, mDescriptionFont, Brushes.Black, 51, 49)

            'Time
            Dim lTimeString As String = mTimeUtc.ToLocalTime.ToShortDateString & " " & mTimeUtc.ToLocalTime.ToShortTimeString
            Dim lSizef As SizeF = .MeasureString(lTimeString, mDescriptionFont)
            .DrawString(lTimeString, mDescriptionFont, Brushes.Black, ClientRectangle.Width - lSizef.Width - 3,
                        ClientRectangle.Height - lSizef.Height - 3)

            .DrawImage(My.Resources.MonitorResources.LoggingMonitor, 5, 5, 32, 32)

            ' BORDER
            .DrawLine(Pens.LightBlue, 0, 0, ClientRectangle.Width, 0)
            .DrawLine(Pens.LightBlue, 0, 0, 0, ClientRectangle.Height)
        End With

    End Sub

#Region " Methods "


    Public Property Title As String
        Get
            Return mTitle
        End Get
        Set(ByVal Value As String)
            If Value <> mTitle Then
                mTitle = Value
                Me.Refresh()
            End If
        End Set
    End Property

    Public Property Description As String
        Get
            Return mDescription
        End Get
        Set(ByVal Value As String)
            If Value <> mDescription Then
                mDescription = Value
                Me.Refresh()
            End If
        End Set
    End Property

#End Region 'Methods

    Public Property TimeUtc As Date
        Get
            Return mTimeUtc
        End Get
        Set(ByVal Value As Date)
            mTimeUtc = Value
            Me.Refresh()
        End Set
    End Property
End Class
