' Shows one logging server as a collapsible row with a colored state panel and, in ServerAndLogs
' mode, a stack of Log controls built from the server's Logs list. Setting ServerInfo rebuilds
' that stack only if DisplayMode is already ServerAndLogs, so DisplayMode has to be set first.
' SetHeight sizes the control from the mode, the expanded flag and the log count, and CheckLogs
' runs each child's check in turn.
Imports System.Threading.Tasks

Public Class Server
    Inherits System.Windows.Forms.UserControl


#Region " Members "
    ''' <summary>
    ''' Height of each Log control; SetHeight and CreateLogControls both add a 2-pixel gap per log
    ''' to it.
    ''' </summary>
    Const LOGHEIGHT As Integer = 77
    Private mServerInfo As LoggingServer
    Private mDisplayMode As DisplayModeEnum = DisplayModeEnum.ServerOnly
    Private mState As StateEnum = StateEnum.AllOkay
    Private mIsExpanded As Boolean = True

    Public Event ExpandedChanged As ExpandedChangedEventHandler
#End Region 'Members


#Region " Properties "
    Public Property IsExpanded As Boolean
        Get
            Return mIsExpanded
        End Get
        Set(ByVal Value As Boolean)
            ' A new value is stored only in ServerAndLogs mode; the icon and tooltip then follow
            ' the stored flag, so in ServerOnly mode nothing visibly changes.
            If Value <> mIsExpanded Then
                If Me.DisplayMode = DisplayModeEnum.ServerAndLogs Then
                    mIsExpanded = Value
                End If
                If Me.IsExpanded = True Then
                    btnCollapseExpand.BackgroundImage = imgIcons.Images(1)
                    tipMain.SetToolTip(btnCollapseExpand, "Collapse")
                Else
                    btnCollapseExpand.BackgroundImage = imgIcons.Images(0)
                    tipMain.SetToolTip(btnCollapseExpand, "Expand")
                End If
                SetHeight()
            End If
        End Set
    End Property

    Public Property State As StateEnum
        Get
            Return mState
        End Get
        Set(ByVal Value As StateEnum)
            mState = Value
            Dim lColor As Color = Color.Silver
            Dim lTooltip As String = ""
            Select Case mState
                Case StateEnum.AllOkay
                    lColor = Color.LimeGreen
                    lTooltip = "All Logs OK"
                Case StateEnum.SomeOkay
                    lColor = Color.Orange
                    lTooltip = "Some Logs have problems"
                Case StateEnum.AllFailed
                    lColor = Color.Red
                    lTooltip = "All Logs have problems"
            End Select
            ' Invoke runs the update on the control's own thread, so State can be set from a
            ' background task once the handle exists.
            Me.Invoke(Sub()
                          tipMain.SetToolTip(pnlState, lTooltip)
                          pnlState.BackColor = lColor
                      End Sub)
        End Set
    End Property

    Public Property DisplayMode As DisplayModeEnum
        Get
            Return mDisplayMode
        End Get
        Set(ByVal Value As DisplayModeEnum)
            mDisplayMode = Value
            ' Only visibility changes here; Log controls are built by CreateLogControls from
            ' ServerInfo, not rebuilt when the mode changes.
            If mDisplayMode = DisplayModeEnum.ServerOnly Then
                pnlLogs.Visible = False
                btnCollapseExpand.Visible = False
            Else
                pnlLogs.Visible = True
                btnCollapseExpand.Visible = True
            End If
            SetHeight()
            Me.Refresh()
        End Set
    End Property

    Private Sub SetHeight()
        If Me.DisplayMode = DisplayModeEnum.ServerOnly OrElse mIsExpanded = False Then
            Me.Height = 3 + 24 + 3 + 2
        Else
            Dim lLogCount As Integer
            If mServerInfo IsNot Nothing Then
                lLogCount = mServerInfo.Logs.Count
            End If
            ' Collapsed height is 32 pixels; expanded adds LOGHEIGHT plus a 2-pixel gap per log,
            ' so two logs give 3+28+3+2*79+2 = 194, and no ServerInfo leaves the 36-pixel header.
            Me.Height = 3 + 28 + 3 + lLogCount * (LOGHEIGHT + 2) + 2
            ' The panel fills the new client area less 4 pixels, and anchoring on all sides keeps
            ' it filled.
            pnlLogs.Height = Me.ClientRectangle.Height - pnlLogs.Top - 4
            pnlLogs.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        End If
    End Sub

    Public Property ServerInfo As LoggingServer
        Get
            Return mServerInfo
        End Get
        Set(ByVal Value As LoggingServer)
            mServerInfo = Value
            ' Value and its InstanceName must not be Nothing, or ToUpper throws before the
            ' rebuild.
            lblServer.Text = mServerInfo.InstanceName.ToUpper()
            CreateLogControls()
        End Set
    End Property
#End Region 'Properties


#Region " Methods "
    Private Sub CreateLogControls()
        EnterMethod()
        ' References are copied first because Clear only detaches the children; the copy lets them
        ' be disposed afterwards.
        Dim lControls As New List(Of Control)

        'Add all the existing controls to list
        For Each lCtl In pnlLogs.Controls
            lControls.Add(lCtl)
        Next
        pnlLogs.Controls.Clear()
        For Each lCtl In lControls
            lCtl.Dispose()
        Next

        'Add new controls
        If Me.DisplayMode = DisplayModeEnum.ServerAndLogs Then
            ' Logs stack from a 2-pixel top margin: tops run 2, 81, 160, and so on.
            Dim lTop As Integer = 2
            If mServerInfo IsNot Nothing Then
                For Each lLogInfo In mServerInfo.Logs
                    Dim lLog As New GaldeLio.Log
                    With lLog
                        .LogInfo = lLogInfo
                        .Left = 2
                        .Top = lTop
                        .Height = LOGHEIGHT
                        .Width = pnlLogs.ClientRectangle.Width - 4
                        .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
                        lTop += .Height + 2
                    End With

                    pnlLogs.Controls.Add(lLog)
                Next
            End If

        End If
        ExitMethod()
    End Sub
#End Region 'Methods

#Region "Enumerations"
    Public Enum DisplayModeEnum
        ServerOnly = 1
        ServerAndLogs = 2
    End Enum

    Public Enum StateEnum
        AllOkay = 0
        SomeOkay = 2
        AllFailed = 3
    End Enum
#End Region 'Enumerations

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        lblServer.Text = ""
    End Sub

    Private Sub btnCollapseExpand_Click(sender As Object, e As EventArgs) Handles btnCollapseExpand.Click
        ' ExpandedChanged is raised on every click, even when IsExpanded kept its value.
        IsExpanded = Not (IsExpanded)
        RaiseEvent ExpandedChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub Server_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        On Error Resume Next
        pnlLogs.Width = Me.ClientRectangle.Width - 6
    End Sub

    Public Delegate Sub ExpandedChangedEventHandler(ByVal sender As Object, ByVal e As EventArgs)

    Public Async Function CheckLogs() As Task
        ' Each check finishes before the next starts, in panel order; controls that are not Log
        ' are skipped.
        For Each lCtl In pnlLogs.Controls.OfType(Of Log)()
            Await lCtl.CheckLog()
        Next
    End Function
End Class
