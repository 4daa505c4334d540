Public Class LogsView
    Private mServer As LoggingServer

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)

    End Sub


    Public Property Server As LoggingServer
        Get
            Return mServer
        End Get
        Set(ByVal Value As LoggingServer)
            ' Repaints on every set, even for the same server or Nothing.
            mServer = Value
            Me.Refresh()
        End Set
    End Property

End Class
