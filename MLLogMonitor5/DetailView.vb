' Shows one Server control per logging server of the assigned MonitorInfo, stacked vertically with
' a 2-pixel gap. Assigning Info discards and rebuilds every child control. Each Server's
' ExpandedChanged event re-stacks the children, because expanding or collapsing changes its
' height.
Imports System.Windows.Forms

Public Class DetailView
    Private mInfo As MonitorInfo
    
    Public Property Info As MonitorInfo
        Get
            Return mInfo
        End Get
        Set(ByVal value As MonitorInfo)
            mInfo = value
            ' Rebuilds on every assignment, even when the same object is assigned again.
            CreateServerControls()
        End Set
    End Property
    
    Private Sub CreateServerControls()
        ___BRDebug.EnterMethod()
        
        ' Keeps references because Controls.Clear empties the collection, and handlers must still
        ' be detached and each control disposed.
        Dim lv = New Generic.List(Of Control)
        For Each item As Object In Me.Controls
            lv.Add(CType(item, Control))
        Next
        
        Me.Controls.Clear()
        
        For Each item As Control In lv
            RemoveHandler CType(item, Server).ExpandedChanged, AddressOf ServerExpandedChanged
            item.Dispose()
        Next
        
        ' create server controls
        Dim y As Integer = 2
        If (mInfo IsNot Nothing) Then
            For Each s As LoggingServer In mInfo.Servers
                Dim item As New Server
                With item
                    AddHandler item.ExpandedChanged, AddressOf ServerExpandedChanged
                    .ServerInfo = s
                    .DisplayMode = Server.DisplayModeEnum.ServerAndLogs
                    .ServerInfo = s
                    .Left = 2
                    .Top = y
                    .Width = ClientRectangle.Width - 4
                    .pnlLogs.Width = .ClientRectangle.Width - 6
                    .pnlLogs.Height = .ClientRectangle.Height - .pnlLogs.Top - 3
                    .pnlLogs.Anchor = AnchorStyles.Bottom Or AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
                    .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

                    ' With heights 50 and 80, tops become 2 and 54, leaving y at 136.
                    y += .Height + 2
                End With
                Me.Controls.Add(item)
            Next
        End If
        
        ___BRDebug.ExitMethod()
        
    End Sub
    
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or _
            ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
    End Sub

    Private Sub ServerExpandedChanged(ByVal sender As Object, ByVal e As EventArgs)
        ___BRDebug.EnterMethod()
        ' AutoScrollPosition.Y is zero or negative, so scrolled 30 pixels down, the first top is
        ' -28, which keeps the layout aligned with scrolled content.
        Dim y As Integer = AutoScrollPosition.Y + 2
        For i As Integer = 0 To Me.Controls.OfType(Of Server).Count - 1
            ' Positions follow the order in which controls were added to the collection.
            Me.Controls(i).Top = y
            y += Me.Controls(i).Height + 2
        Next
        ___BRDebug.ExitMethod()
    End Sub
End Class
