''' <summary>
''' The start-up splash: the program's name and what it is doing, until the main window is shown.
''' </summary>
Public Class frmSplash
    Inherits Form

    Private ReadOnly lblTitle As New Label With {.Dock = DockStyle.Top, .Height = 60, .TextAlign = ContentAlignment.MiddleCenter,
                                                  .Font = New Font("Segoe UI", 16.0F, FontStyle.Bold)}
    Private ReadOnly lblAction As New Label With {.Dock = DockStyle.Bottom, .Height = 30, .TextAlign = ContentAlignment.MiddleCenter}

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedSingle
        ControlBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(400, 120)
        lblTitle.Text = My.Application.Info.Title
        Controls.Add(lblTitle)
        Controls.Add(lblAction)
    End Sub

    Public Sub SetCurrentAction(action As String)
        lblAction.Text = action
        lblAction.Refresh()
    End Sub

    ''' <summary>
    ''' Loading is over: the splash no longer keeps itself above the main window.
    ''' </summary>
    Public Sub LoadComplete()
        TopMost = False
    End Sub

End Class
