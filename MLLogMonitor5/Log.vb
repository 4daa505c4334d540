' Shows the health of one recording log in a Windows Forms control by polling its SQL database.
' CheckLog runs on a thread-pool task. It first calls ReadLogConfiguration to decide which
' metadata rows (DAB, now playing, stream, Twitter) are visible, then judges the state from the
' newest Segment end time, then fills the metadata labels and lets the Log table's RequestedState
' override that state. UI work is marshalled with Invoke, or with the synchronization context
' captured in the constructor, so the control must be built on the UI thread. LogInfo must be set
' before CheckLog or Redraw, because both read mLog.
Imports System.Data.SqlClient
Imports System.Threading

Public Class Log
#Region "Enums"
    Public Enum StateEnum
        Ok
        LateFile
        [Exception]
        Stopped
        Deleted
    End Enum
#End Region

#Region "Members"

#Region "Public Properties"
    ''' <summary>
    ''' The setter stores the value, then runs the repaint through Invoke so CheckLog's background
    ''' task can assign it; Invoke blocks until the repaint is done. Only Ok hides lblError. The
    ''' tooltips set here for Stopped and Deleted are replaced by CheckLog's message a moment later.
    ''' </summary>
    Public Property State As StateEnum
        Get
            Return mState
        End Get
        Set(value As StateEnum)
            mState = value
            Me.Invoke(
                Sub()
                    ' c colours the state panel and c2 colours the text of every label below.
                    Dim c As Color
                    Dim c2 As Color
                    Select Case mState
                        Case Log.StateEnum.Ok
                            c = Color.LimeGreen
                            c2 = Color.Black
                            lblError.Visible = False
                        Case StateEnum.LateFile
                            c = Color.Red
                            c2 = Color.Black
                            lblError.Visible = True
                            lblError.BackColor = Color.Silver
                        Case StateEnum.Exception
                            c = Color.Black
                            c2 = Color.Black
                            lblError.Visible = True
                            lblError.BackColor = Color.Yellow
                        Case StateEnum.Stopped
                            tipMain.SetToolTip(pnlState, "Log is stopped")
                            c = Color.DarkGray
                            c2 = Color.DarkGray
                            lblError.Visible = True
                            lblError.BackColor = Color.Silver
                        Case StateEnum.Deleted
                            tipMain.SetToolTip(pnlState, "Log does not exist")
                            c2 = Color.LightGray
                            c = Color.LightGray
                            lblError.Visible = True
                            lblError.BackColor = Color.Silver
                    End Select
                    pnlState.BackColor = c
                    lblLogName.ForeColor = c2
                    lblLastFileDesc.ForeColor = c2
                    lblLastFile.ForeColor = c2
                    lblNowPlayingDesc.ForeColor = c2
                    lblNowPlaying.ForeColor = c2
                    lblDABDesc.ForeColor = c2
                    lblDAB.ForeColor = c2
                    lblStreamDesc.ForeColor = c2
                    lblStream.ForeColor = c2
                    lblTwitterDesc.ForeColor = c2
                    lblTwitter.ForeColor = c2
                End Sub
                )
        End Set
    End Property

    ''' <summary>
    ''' Writes lblLogName directly rather than through Invoke, so assign it from the UI thread.
    ''' </summary>
    Public Property LogInfo As LogStateInfo
        Get
            Return mLog
        End Get
        Set(value As LogStateInfo)
            mLog = value
            lblLogName.Text = mLog.Log.LogName
        End Set
    End Property
#End Region

#Region "Private Members"
    ''' <summary>
    ''' Rebuilt by ReadLogConfiguration on every check; each flag decides whether one
    ''' description/value label pair is shown.
    ''' </summary>
    Private mDABEnabled As Boolean
    Private mNowPlayingEnabled As Boolean
    Private mTwitterEnabled As Boolean
    Private mStreamEnabled As Boolean
    Private mState As StateEnum
    Private mLog As LogStateInfo
    ''' <summary>
    ''' Filled in the constructor: two rows at x=28 and two at half the width measured at
    ''' construction time.
    ''' </summary>
    Private mMetadataPositions(3) As System.Drawing.Point
    ''' <summary>
    ''' Captured from SynchronizationContext.Current in the constructor; ReadLogConfiguration posts
    ''' its label changes through it.
    ''' </summary>
    Private mSyncContect As WindowsFormsSynchronizationContext
#End Region
#End Region

#Region "Log Handling"
    ''' <summary>
    ''' Reads four per-log flags with one query each. A missing row leaves a flag False. Otherwise
    ''' Val decides it: "1" enables, while "0" or text that is not numeric gives 0 and disables.
    ''' </summary>
    Private Sub ReadLogConfiguration()
        ___BRDebug.EnterMethod()
        ' Reset first, so a failed check leaves the remaining rows hidden while flags already read
        ' keep their values.
        mDABEnabled = False
        mTwitterEnabled = False
        mNowPlayingEnabled = False
        mStreamEnabled = False

        Try
            Dim cBuilder As New SqlConnectionStringBuilder(mLog.Log.SQLConnection)
            ' A 5 second connect timeout limits how long a check can stall when the server is
            ' unreachable.
            cBuilder.ConnectTimeout = 5
            'Get the Necessary Data
            Using cn As New SqlConnection(cBuilder.ToString)
                cn.Open()

                Using c As New SqlCommand("SELECT [Value] FROM [LogSettings] WHERE LogId = @LogId AND [Name] = 'MetadataCapture.Enabled'", cn)
                    c.Parameters.AddWithValue("@LogId", mLog.Log.DatabaseID)
                    Using r As SqlDataReader = c.ExecuteReader
                        If r.Read Then
                            ' MetadataCapture.Enabled drives the Stream row.
                            mStreamEnabled = (Val(r.Item("Value")) <> 0)
                        End If
                    End Using
                End Using

                Using c As New SqlCommand("SELECT [Value] FROM [LogSettings] WHERE LogId = @LogId AND [Name] = 'DAB.Enabled'", cn)
                    c.Parameters.AddWithValue("@LogId", mLog.Log.DatabaseID)
                    Using r As SqlDataReader = c.ExecuteReader
                        If r.Read Then
                            mDABEnabled = (Val(r.Item("Value")) <> 0)
                        End If
                    End Using
                End Using

                Using c As New SqlCommand("SELECT [Value] FROM [LogSettings] WHERE LogId = @LogId AND [Name] = 'NowPlayingMetadata.Enabled'", cn)
                    c.Parameters.AddWithValue("@LogId", mLog.Log.DatabaseID)
                    Using r As SqlDataReader = c.ExecuteReader
                        If r.Read Then
                            mNowPlayingEnabled = (Val(r.Item("Value")) <> 0)
                        End If
                    End Using
                End Using

                Using c As New SqlCommand("SELECT [Value] FROM [LogSettings] WHERE LogId = @LogId AND [Name] = 'MetadataCapture.CaptureTweets'", cn)
                    c.Parameters.AddWithValue("@LogId", mLog.Log.DatabaseID)
                    Using r As SqlDataReader = c.ExecuteReader
                        If r.Read Then
                            ' MetadataCapture.CaptureTweets drives the Twitter row.
                            mTwitterEnabled = (Val(r.Item("Value")) <> 0)
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            'We'll just count this as disabled!
        End Try

        ' Send runs synchronously on the captured context, so visibility is updated before
        ' CheckLog continues.
        mSyncContect.Send(
            Sub()
                lblDABDesc.Visible = mDABEnabled
                lblDAB.Visible = mDABEnabled
                lblNowPlayingDesc.Visible = mNowPlayingEnabled
                lblNowPlaying.Visible = mNowPlayingEnabled
                lblStream.Visible = mStreamEnabled
                lblStreamDesc.Visible = mStreamEnabled
                lblTwitter.Visible = mTwitterEnabled
                lblTwitterDesc.Visible = mTwitterEnabled
            End Sub, Nothing)
        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Returns the running task so callers can await one check. The final state is applied only
    ''' after every query, including the RequestedState override, has finished.
    ''' </summary>
    Public Function CheckLog() As Task
        ___BRDebug.EnterMethod()
        Return Task.Run(
            Sub()
                ReadLogConfiguration()
                Dim sw As New Stopwatch
                Dim newState As StateEnum
                Dim message As String
                ' Stays "--:--" when there is no segment or the read fails.
                Dim displaydatetime As String = "--:--"

                sw.Start()
                ' Shows a "?" busy marker for the length of the check; it is cleared in the final
                ' Invoke.
                Me.Invoke(Sub()
                              lblChecking.BackColor = Color.CornflowerBlue
                              lblChecking.Text = "?"
                          End Sub)
                message = "OK"

                Try
                    Dim cBuilder As New SqlConnectionStringBuilder(mLog.Log.SQLConnection)
                    cBuilder.ConnectTimeout = 5

                    'Get the Necessary Data
                    Using cn As New SqlConnection(cBuilder.ToString)
                        cn.Open()
                        ' Only the first row is read, which is the segment with the newest
                        ' EndTime.
                        Using c As New SqlCommand("SELECT * FROM [Segment] WHERE LogId=@LogId ORDER BY [EndTime] DESC", cn)
                            c.Parameters.AddWithValue("@LogId", mLog.Log.DatabaseID)
                            Using r As SqlDataReader = c.ExecuteReader
                                If r.Read Then
                                    ' ToLocalTime treats a value of unspecified kind as UTC before
                                    ' converting it.
                                    Dim lt As Date = CDate(r.Item("EndTime")).ToLocalTime
                                    ' There is a two-minute grace period. If the last end is
                                    ' 10:00, then at 10:01:30 the state is Ok and at 10:02:01 it
                                    ' is LateFile. The message stays "OK" in the Ok case.
                                    If (lt + TimeSpan.FromMinutes(2)) < Now Then
                                        newState = StateEnum.LateFile
                                        message = String.Format("The last recorded file was at {0} {1}", lt.ToShortDateString, lt.ToShortTimeString)
                                        displaydatetime = lt.ToString("HH:mm")
                                    Else
                                        newState = StateEnum.Ok
                                        displaydatetime = lt.ToString("HH:mm")
                                    End If
                                Else
                                    ' A log with no segments counts as Deleted, and the time shows
                                    ' "--:--".
                                    newState = StateEnum.Deleted
                                    message = "Log does not exist in the database."
                                End If
                            End Using
                        End Using
                        ' These queries run on the UI thread because they write label text
                        ' directly. They reuse the open connection, which is safe because the
                        ' Segment reader is already closed. An exception thrown inside Invoke is
                        ' rethrown here and caught below.
                        Me.Invoke(
                                Sub()

                                    ' The newest event of SubType 4 feeds the Stream label.
                                    ' Concatenating "" turns a NULL Description into an empty
                                    ' string.
                                    Dim sQ As String = "SELECT TOP 1 [Description] FROM [Events] WHERE LogId=@LogId AND [SubType]=4 ORDER BY [StartTime] DESC"
                                    Using c As New SqlCommand(sQ, cn)
                                        c.Parameters.AddWithValue("@LogId", mLog.Log.DatabaseID)
                                        Using r As SqlDataReader = c.ExecuteReader
                                            If r.Read Then
                                                lblStream.Text = r.Item("Description") & ""
                                            Else
                                                lblStream.Text = "--"
                                            End If
                                            tipMain.SetToolTip(lblStream, lblStream.Text)
                                        End Using
                                    End Using

                                    ' The newest event of SubType 1 feeds the DAB label.
                                    sQ = " SELECT TOP 1 [Description] FROM [Events] WHERE LogId=@LogId AND [SubType]=1 ORDER BY [StartTime] DESC"
                                    Using c As New SqlCommand(sQ, cn)
                                        c.Parameters.AddWithValue("@LogId", mLog.Log.DatabaseID)
                                        Using r As SqlDataReader = c.ExecuteReader
                                            If r.Read Then
                                                lblDAB.Text = r.Item("Description") & ""
                                            Else
                                                lblDAB.Text = "--"
                                            End If
                                            tipMain.SetToolTip(lblDAB, lblDAB.Text)
                                        End Using
                                    End Using

                                    ' The newest event of SubType 5 feeds the Now Playing label,
                                    ' with Title and Artist preferred over Description.
                                    sQ = " SELECT TOP 1 [Description],[Title],[Artist] FROM [Events] WHERE LogId=@LogId AND [SubType]=5 ORDER BY [StartTime] DESC"
                                    Using c As New SqlCommand(sQ, cn)
                                        c.Parameters.AddWithValue("@LogId", mLog.Log.DatabaseID)
                                        Using r As SqlDataReader = c.ExecuteReader
                                            If r.Read Then
                                                ' "Title by Artist" is used only when both are
                                                ' non-empty (NULL counts as empty). Otherwise the
                                                ' Description is shown.
                                                If (r.Item("Title") & "" > "") AndAlso (r.Item("Artist") & "" > "") Then
                                                    lblNowPlaying.Text = String.Format("{0} by {1}", r.Item("Title"), r.Item("Artist"))
                                                Else
                                                    lblNowPlaying.Text = r.Item("Description") & ""
                                                End If
                                            Else
                                                lblNowPlaying.Text = "--"
                                            End If
                                            tipMain.SetToolTip(lblNowPlaying, lblNowPlaying.Text)
                                        End Using
                                    End Using

                                    ' The newest event of SubType 2 feeds the Twitter label.
                                    sQ = " SELECT TOP 1 [Description] FROM [Events] WHERE LogId=@LogId AND [SubType]=2 ORDER BY [StartTime] DESC"
                                    Using c As New SqlCommand(sQ, cn)
                                        c.Parameters.AddWithValue("@LogId", mLog.Log.DatabaseID)
                                        Using r As SqlDataReader = c.ExecuteReader
                                            If r.Read Then
                                                lblTwitter.Text = r.Item("Description") & ""
                                            Else
                                                lblTwitter.Text = "--"
                                            End If
                                            tipMain.SetToolTip(lblTwitter, lblTwitter.Text)
                                        End Using
                                    End Using

                                    'This overrides the displayed state for things like 'stopped'....
                                    sQ = "SELECT [RequestedState] FROM [Log] WHERE ID = @LogId"
                                    Using c As New SqlCommand(sQ, cn)
                                        c.Parameters.AddWithValue("@LogId", mLog.Log.DatabaseID)
                                        Using r As SqlDataReader = c.ExecuteReader
                                            If r.Read Then
                                                ' A value of 1 keeps the segment-based state. A
                                                ' value of 0 forces Stopped and 2 forces Deleted,
                                                ' while any other value keeps the state unchanged.
                                                ' lblLastFile still shows the segment time in every
                                                ' case.
                                                Select Case Val(r.Item("requestedstate"))
                                                    Case 1
                                                        'Nothing more to do...this is the normal state
                                                    Case 0
                                                        newState = StateEnum.Stopped
                                                        message = "Log is stopped"
                                                    Case 2
                                                        newState = StateEnum.Deleted
                                                        message = "Log does not exist in the database."
                                                End Select
                                            Else
                                                ' No Log row means the log is treated as deleted,
                                                ' even if segments were found.
                                                newState = StateEnum.Deleted
                                                message = "Log does not exist in the database."
                                            End If
                                        End Using
                                    End Using
                                End Sub
                                )
                    End Using
                Catch ex As Exception
                    ' Any connection or query failure ends as Exception. Labels already filled
                    ' before the failure keep their new text.
                    newState = StateEnum.Exception
                    message = " An exception occurred while attempting to read the Log: " & ex.Message
                End Try

                ' The state is applied before the short wait, so the colours change while the "?"
                ' marker is still visible.
                Me.State = newState
                ' Keeps the busy marker up for at least about 100 ms, checking every 50 ms, so
                ' even a fast check is noticeable.
                While (sw.ElapsedMilliseconds < 100)
                    Thread.Sleep(50)
                End While
                ' Final update on the UI thread. It publishes the time, the tooltip and the error
                ' text, and clears the busy marker.
                Me.Invoke(
                    Sub()
                        lblLastFile.Text = displaydatetime
                        tipMain.SetToolTip(pnlState, message)
                        lblError.Text = message
                        lblChecking.Text = ""
                        lblChecking.BackColor = Color.Silver
                    End Sub
                )
            End Sub)
    End Function

    ''' <summary>
    ''' Refreshes only the name. It is safe to call from any thread because the write goes through
    ''' Invoke.
    ''' </summary>
    Public Sub Redraw()
        Me.Invoke(
            Sub()
                lblLogName.Text = mLog.Log.LogName
            End Sub
            )
    End Sub
#End Region

#Region "Control Events"
    ''' <summary>
    ''' Starts with every metadata row hidden and empty until the first check reads the
    ''' configuration.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        lblLogName.Text = ""
        mMetadataPositions(0) = New Point(28, 25)
        mMetadataPositions(1) = New Point(28, 38)
        ' Width / 2 is a Double that is converted implicitly to an Integer, and the positions are
        ' not recomputed on resize.
        mMetadataPositions(2) = New Point((Me.ClientRectangle.Width / 2), 25)
        mMetadataPositions(3) = New Point((Me.ClientRectangle.Width / 2), 38)

        lblDAB.Text = ""
        lblStream.Text = ""
        lblTwitter.Text = ""
        lblNowPlaying.Text = ""

        lblDABDesc.Visible = False
        lblNowPlayingDesc.Visible = False
        lblTwitterDesc.Visible = False
        lblStreamDesc.Visible = False

        ' Must run on the UI thread so that ReadLogConfiguration's Send reaches it.
        mSyncContect = SynchronizationContext.Current
    End Sub

    ''' <summary>
    ''' Splits the control into two columns. For example, with a width of 400 and a 50-pixel
    ''' lblStreamDesc, the right column starts at 200, lblStream.Left is 254 and its width is 142.
    ''' Left-column values end 4 pixels before the middle. On Error Resume Next skips any assignment
    ''' that fails, such as a negative width.
    ''' </summary>
    Private Sub Log_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        On Error Resume Next
        lblStreamDesc.Left = (Me.ClientRectangle.Width / 2)
        lblStream.Left = lblStreamDesc.Left + lblStreamDesc.Width + 4
        lblStream.Width = Me.ClientRectangle.Width - lblStream.Left - 4
        lblTwitterDesc.Left = lblStreamDesc.Left
        lblTwitter.Left = lblTwitterDesc.Left + lblTwitterDesc.Width + 4
        lblTwitter.Width = Me.ClientRectangle.Width - lblTwitter.Left - 4
        lblNowPlaying.Width = lblStreamDesc.Left - lblNowPlaying.Left - 4
        lblDAB.Width = lblTwitterDesc.Left - lblDAB.Left - 4
    End Sub

    ''' <summary>
    ''' Mirrors the error text into a tooltip so that long messages can be read in full.
    ''' </summary>
    Private Sub lblError_TextChanged(sender As Object, e As EventArgs) Handles lblError.TextChanged
        tipMain.SetToolTip(lblError, lblError.Text)
    End Sub
#End Region


End Class
