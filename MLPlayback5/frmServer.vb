' A wizard dialog for choosing where logs come from, either a catalogue file or a direct SQL
' Server connection, then listing the logs available there and returning the ones the user
' selects. SetStage drives the wizard through StageEnum, and cmdNext_Click and cmdBack_Click move
' it one step by adding or subtracting one from Stage. On reaching SelectLog, ListLogs fills the
' list view from GetCatalogueLogs or GetDatabaseLogs. Both of those add problems to the shared
' Messages list, which ListLogs clears before the fetch and shows afterwards. On reaching OpenIt,
' the tags of the selected items become LogConnections, settings are saved and DialogResult is set
' to OK.
Imports System.Data.SqlClient
Imports System.Threading

Imports GaldeLio.MLCore5

Public Class frmServer
    ''' <summary>
    ''' The values are consecutive because navigation steps by plus or minus one. SetStage handles
    ''' only these three values, so a step outside 0 to 2 matches no case and changes nothing.
    ''' </summary>
    Public Enum StageEnum
        SelectDatabaseOrCat = 0
        SelectLog = 1
        OpenIt = 2
    End Enum
    ''' <summary>
    ''' The SourceType setter compares the value with 0, so Catalogue must stay at 0 and every other
    ''' value means Database.
    ''' </summary>
    Public Enum SourceTypeEnum
        Catalogue = 0
        Database = 1
    End Enum
    ''' <summary>
    ''' The SQlAuthMode setter tests for 0, so Windows must stay at 0 and every other value selects
    ''' SQL Server authentication.
    ''' </summary>
    Public Enum SqlServerAuthModeEnum
        Windows = 0
        SqlServer = 1
    End Enum

    ''' <summary>
    ''' Holds the user-facing error lines for one listing. The "no logs found" checks in
    ''' GetCatalogueLogs and GetDatabaseLogs test its count, so they depend on ListLogs clearing it
    ''' before calling them.
    ''' </summary>
    Public Property Messages() As New List(Of String)
    ''' <summary>
    ''' Captured after InitializeComponent on the thread that creates the form. cmdRefresh_Click
    ''' later uses it to run ListLogs.
    ''' </summary>
    Dim mSyncContext As System.Threading.SynchronizationContext

    ''' <summary>
    ''' Stays Nothing until SetStage reaches OpenIt, so LogConnections returns Nothing if the dialog
    ''' is cancelled or closed earlier.
    ''' </summary>
    Private mLogConnections As List(Of LogConnectionInfo)
    Private mCurrentStage As StageEnum = StageEnum.SelectDatabaseOrCat

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        mSyncContext = SynchronizationContext.Current

        ' Add any initialization after the InitializeComponent() call.
        Me.Text = "Select Myriad Logging Playback Server"
    End Sub

    Public Property Stage() As StageEnum
        Get
            Return mCurrentStage
        End Get
        Set(ByVal value As StageEnum)
            mCurrentStage = value
        End Set
    End Property
    Public Property CatalogueFile() As String
        Get
            Return txtCatalogueFile.Text
        End Get
        Set(ByVal value As String)
            txtCatalogueFile.Text = value
        End Set
    End Property

    Public Property SqlInstanceName() As String
        Get
            Return txtSQLInstanceName.Text
        End Get
        Set(ByVal value As String)
            txtSQLInstanceName.Text = value
        End Set
    End Property

    Public Property SqlUsername() As String
        Get
            Return txtUsername.Text
        End Get
        Set(ByVal value As String)
            txtUsername.Text = value
        End Set
    End Property

    Public Property SqlPassword() As String
        Get
            Return txtPassword.Text
        End Get
        Set(ByVal value As String)
            txtPassword.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Derived entirely from the radio buttons. SQL authentication is reported only when optSQLAuth
    ''' is checked, and every other state, including neither button checked, reports Windows.
    ''' </summary>
    Public Property SQlAuthMode() As SqlServerAuthModeEnum
        Get
            If optSQLAuth.Checked Then
                Return SqlServerAuthModeEnum.SqlServer
            Else
                Return SqlServerAuthModeEnum.Windows
            End If
        End Get
        Set(ByVal value As SqlServerAuthModeEnum)
            If value = 0 Then
                optWindowsAuth.Checked = True
            Else
                optSQLAuth.Checked = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' Reports Catalogue only when optOpenCatalogue is checked; otherwise it reports Database.
    ''' </summary>
    Public Property SourceType() As SourceTypeEnum
        Get
            If optOpenCatalogue.Checked Then
                Return SourceTypeEnum.Catalogue
            Else
                Return SourceTypeEnum.Database
            End If
        End Get
        Set(ByVal value As SourceTypeEnum)
            If value = 0 Then
                optOpenCatalogue.Checked = True
            Else
                optDirectConnect.Checked = True
            End If
        End Set
    End Property


    Public ReadOnly Property LogConnections() As List(Of LogConnectionInfo)
        Get
            Return mLogConnections
        End Get
    End Property

    ''' <summary>
    ''' Setting DialogResult on a modally shown form closes it, so Escape cancels the wizard.
    ''' </summary>
    Private Sub frmServer_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.Escape Then
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If
    End Sub

    ''' <summary>
    ''' Fixes the width at 550, so both source frames become 514 wide. fraLogs is laid exactly over
    ''' fraCatalogue, which lets the log list occupy the same area once the source frames are
    ''' hidden.
    ''' </summary>
    Private Sub frmServer_HandleCreated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.HandleCreated
        Me.Width = 550
        fraCatalogue.Width = Me.Width - 36
        fraDirect.Width = Me.Width - 36
        fraLogs.Left = fraCatalogue.Left
        fraLogs.Top = fraCatalogue.Top
        fraLogs.Width = fraCatalogue.Width
    End Sub

    ''' <summary>
    ''' Runs from Load, before Shown calls SetStage. The radio buttons are moved onto the form and
    ''' placed 10 pixels in and 1 pixel above each frame's top edge, so they sit over the frame
    ''' border like captions. BringToFront keeps them above the frames they overlap. The two
    ''' handlers are then called directly so the enabled state matches the initial check state even
    ''' if no CheckedChanged event has fired.
    ''' </summary>
    Private Sub Init()
        With Me
            optDirectConnect.Text = optDirectConnect.Text.Replace("#APP#", "Myriad Logging")
            optOpenCatalogue.Text = optOpenCatalogue.Text.Replace("#APP#", "Myriad Logging")

            optOpenCatalogue.Parent = Me
            optOpenCatalogue.Location = New Point(fraCatalogue.Left + 10, fraCatalogue.Top - 1)
            optOpenCatalogue.BringToFront()

            optDirectConnect.Parent = Me
            optDirectConnect.Location = New Point(fraDirect.Left + 10, fraDirect.Top - 1)
            optDirectConnect.BringToFront()

            optWindowsAuth_CheckedChanged(Me, EventArgs.Empty)
            optOpenCatalogue_CheckedChanged(Me, EventArgs.Empty)

            EnableControls()
        End With
    End Sub

    ''' <summary>
    ''' Makes enabled state follow the source choice. Catalogue controls are usable only in
    ''' catalogue mode, and the SQL controls only otherwise. Username and password are additionally
    ''' limited to SQL authentication.
    ''' </summary>
    Private Sub EnableControls()
        With Me
            Dim CatalogueOptions As Boolean = optOpenCatalogue.Checked

            txtCatalogueFile.Enabled = CatalogueOptions
            cmdCatalogueFile.Enabled = CatalogueOptions

            lblSQLServerInstance.Enabled = Not CatalogueOptions
            txtSQLInstanceName.Enabled = Not CatalogueOptions
            optWindowsAuth.Enabled = Not CatalogueOptions
            optSQLAuth.Enabled = Not CatalogueOptions

            lblUsername.Enabled = Not CatalogueOptions AndAlso optSQLAuth.Checked
            txtUsername.Enabled = lblUsername.Enabled
            lblPassword.Enabled = lblUsername.Enabled
            txtPassword.Enabled = lblUsername.Enabled

            ' Guarantees an authentication choice in direct mode. Checking optWindowsAuth raises
            ' its CheckedChanged, which calls EnableControls again.
            If optDirectConnect.Checked AndAlso Not optSQLAuth.Checked AndAlso Not optWindowsAuth.Checked Then
                optWindowsAuth.Checked = True
            End If

            ' In direct mode Next is enabled whatever the instance text holds. In catalogue mode
            ' it is enabled only when the file exists. If neither source is checked, cmdNext is
            ' left as it was.
            If optDirectConnect.Checked Then
                cmdNext.Enabled = True
            ElseIf optOpenCatalogue.Checked Then
                cmdNext.Enabled = CheckFileExists(txtCatalogueFile.Text)
            End If
        End With
    End Sub
    ''' <summary>
    ''' Any change of source or authentication makes the listed logs stale, so each of these
    ''' handlers clears the list.
    ''' </summary>
    Private Sub optOpenCatalogue_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optOpenCatalogue.CheckedChanged
        EnableControls()
        lvwAvailableLogs.Items.Clear()
    End Sub

    Private Sub optDirectConnect_CheckedChanged(sender As Object, e As EventArgs) Handles optDirectConnect.CheckedChanged
        EnableControls()

        ' Switching to direct mode forces SQL authentication. ShowDefaultSQLInfo is also called
        ' here because no CheckedChanged event fires when optSQLAuth was already checked.
        If optDirectConnect.Checked Then
            optSQLAuth.Checked = True
            ShowDefaultSQLInfo()
            txtSQLInstanceName.Focus()
        End If

        lvwAvailableLogs.Items.Clear()
    End Sub

    Private Sub optWindowsAuth_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optWindowsAuth.CheckedChanged
        EnableControls()
        lvwAvailableLogs.Items.Clear()
    End Sub

    Private Sub optSQLAuth_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optSQLAuth.CheckedChanged
        EnableControls()

        If optSQLAuth.Checked Then
            ShowDefaultSQLInfo()
        End If

        lvwAvailableLogs.Items.Clear()
    End Sub

    ''' <summary>
    ''' Fills only fields that are blank or whitespace, so values the user typed or restored are
    ''' kept.
    ''' </summary>
    Private Sub ShowDefaultSQLInfo()
        If String.IsNullOrWhiteSpace(txtSQLInstanceName.Text) Then
            txtSQLInstanceName.Text = "MyriadLoggingPC\SQLExpress"
        End If

        If String.IsNullOrWhiteSpace(txtUsername.Text) Then
            txtUsername.Text = "MyriadLoggingUser"
        End If

        If String.IsNullOrWhiteSpace(txtPassword.Text) Then
            txtPassword.Text = "YOUR_PASSWORD"
        End If
    End Sub

    Private Sub cmdCatalogueFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCatalogueFile.Click
        Using O As New OpenFileDialog
            With O
                .FileName = "*.cat"
                .Title = "Select Myriad Logging Catalogue file"
                .Filter = "Myriad Logging Catalogue files (*.cat)|*.cat|All files (*.*)|*.*"
                .FilterIndex = 0
                If .ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                    txtCatalogueFile.Text = .FileName
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Shared by the connection test in cmdNext_Click, GetDatabaseLogs and the settings saved at
    ''' OpenIt. The initial catalog is fixed. SQL authentication supplies the user ID and password,
    ''' and Windows authentication uses integrated security instead. PersistSecurityInfo False keeps
    ''' the password out of the ConnectionString that an opened connection exposes.
    ''' </summary>
    Function BuildConnectionString() As String
        With New SqlConnectionStringBuilder
            .DataSource = txtSQLInstanceName.Text
            If optSQLAuth.Checked Then
                .IntegratedSecurity = False
                .UserID = txtUsername.Text
                .Password = txtPassword.Text
            Else
                .IntegratedSecurity = True
            End If
            .PersistSecurityInfo = False
            .InitialCatalog = "MyriadLogging"
            Return .ConnectionString
        End With
    End Function

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub txtUsername_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUsername.GotFocus
        ' BeginInvoke defers SelectAll until the focus change, and any mouse click that caused it,
        ' has been processed; otherwise that processing could reset the selection.
        BeginInvoke(New Action(Sub()
                                   txtUsername.SelectAll()
                               End Sub))
    End Sub

    Private Sub txtPassword_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPassword.GotFocus
        BeginInvoke(New Action(Sub()
                                   txtPassword.SelectAll()
                               End Sub))
    End Sub

    Private Sub txtCatalogueFile_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCatalogueFile.GotFocus
        BeginInvoke(New Action(Sub()
                                   txtCatalogueFile.SelectAll()
                               End Sub))
    End Sub

    Private Sub cmdRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRefresh.Click
        ' Send runs ListLogs synchronously on the captured context. Because the click arrives on
        ' the UI thread, the form blocks until the listing finishes.
        mSyncContext.Send(Sub()
                              ListLogs()
                          End Sub, Nothing)
    End Sub

    ''' <summary>
    ''' Opens each catalogue entry's database in turn. Entries that cannot be reached add a message
    ''' and are skipped. Reachable ones are queried for their description, and only entries that
    ''' return a description row are added. The stored connection string is the entry's own, not the
    ''' copy with the short timeout.
    ''' </summary>
    Private Function GetCatalogueLogs() As List(Of LogConnectionInfo)
        Dim returnVal As New List(Of LogConnectionInfo)
        Try
            If Not CheckFileExists(txtCatalogueFile.Text) Then
                Messages.Add("Cannot find the Catalogue file " & txtCatalogueFile.Text)
            Else
                Dim LogConnection As LogConnectionInfo
                With New Catalogue
                    .Read(txtCatalogueFile.Text)
                    For Each entry In .Items
                        With New SqlConnectionStringBuilder(entry.ConnectionStr)
                            ' Keeps an unreachable entry to about four seconds of connection
                            ' attempt rather than the connection string's own timeout.
                            .ConnectTimeout = 4
                            Using cn As New SqlConnection(.ConnectionString)
                                Try
                                    cn.Open()
                                Catch ex As SqlException When ex.HResult = -2146232060
                                    Dim message As String = String.Format("Could not connect to Log '{0}':{1}{2}", entry.Name, Environment.NewLine, Environment.NewLine)
                                    message &= ex.Message & Environment.NewLine & Environment.NewLine

                                    Messages.Add(message)
                                    Continue For
                                Catch ex As Exception
                                    Messages.Add(String.Format("Could not connect to Log '{0}': {1}{2}{3}", entry.Name, ex.Message, Environment.NewLine, Environment.NewLine))
                                    Continue For
                                End Try
                                ' ISNULL turns a row whose value is null into an empty string. If
                                ' the entry has no General.Description row at all, Read returns
                                ' False and the entry is left out of the result.
                                Using cmd As New SqlCommand("SELECT ISNULL([Value],'') AS Description FROM [LogSettings] WHERE [Name] = 'General.Description' AND [LogID] = " & entry.ID, cn)
                                    Using reader As SqlDataReader = cmd.ExecuteReader
                                        If reader.Read Then
                                            LogConnection = New LogConnectionInfo
                                            LogConnection.DatabaseID = entry.ID
                                            LogConnection.LogName = entry.Name
                                            LogConnection.SQLConnection = entry.ConnectionStr
                                            LogConnection.Description = reader("Description") & ""
                                            LogConnection.ClientOverridePath = entry.ClientOverridePath
                                            returnVal.Add(LogConnection)
                                        End If
                                    End Using
                                End Using
                            End Using
                        End With
                    Next
                End With
            End If
        Catch ex As Exception
            Messages.Add(" An error occurred reading the Catalogue file : " & ex.Message)
        End Try

        ' Messages.Count is used as a Boolean, so any message at all, including the missing-file
        ' one, causes the troubleshooting hints to be appended.
        If Messages.Count Then
            Dim msg As String = ""
            msg &= "• Check the SQL Server Instance name is correct." & Environment.NewLine
            msg &= "• Check the username and password are correct." & Environment.NewLine
            msg &= "• Check that the SQL Server Instance is set to use Mixed Mode Authentication, or connect using Windows Authentication." & Environment.NewLine
            Messages.Add(msg)
        End If

        ' Reports "no logs" only when nothing went wrong and nothing was found. Otherwise the
        ' earlier messages already explain the empty result.
        If Messages.Count = 0 And returnVal.Count = 0 Then
            Messages.Add("No Logs were found in the specified Catalogue file.")
        End If

        Return returnVal
    End Function

    ''' <summary>
    ''' Connects once with the dialog's own settings and returns every log whose RequestedState is
    ''' not 2. Each result shares the same connection string. When QuickOpen fails, a non-empty msg
    ''' is reported as an error, and an empty msg is reported as a timeout.
    ''' </summary>
    Private Function GetDatabaseLogs() As List(Of LogConnectionInfo)
        Dim returnVal As New List(Of LogConnectionInfo)
        Dim logConnection As LogConnectionInfo

        Dim cnBuilder As New SqlConnectionStringBuilder(BuildConnectionString)
        Dim msg As String = ""

        Try
            Using cn As New SqlConnection(cnBuilder.ConnectionString)
                If Not QuickOpen(cn, 5000, msg) Then
                    If msg.Length Then
                        Messages.Add("An error occurred while attempting to connect to " & cnBuilder.DataSource & ":" & StrDup(2, Environment.NewLine) & msg)
                    Else
                        Messages.Add("A timeout occurred while attempting to connect to " & cnBuilder.DataSource)
                    End If
                    ' Exit Try leaves the Using block, so the connection is disposed before the
                    ' "no logs" check runs.
                    Exit Try
                End If
                ' Logs without a General.Description row are listed with an empty description,
                ' as on the catalogue path.
                Using cmd As New SqlCommand("SELECT [Log].[ID],[Log].[Name],[LogSettings].[Value] AS [Description] FROM [Log] LEFT JOIN [LogSettings] ON [Log].[ID]  = [logSettings].[LogID] AND [LogSettings].[Name] = 'General.Description' WHERE [RequestedState] <> " & 2 & " ORDER BY [Name]", cn)
                    Using reader As SqlDataReader = cmd.ExecuteReader
                        While reader.Read
                            logConnection = New LogConnectionInfo
                            logConnection.DatabaseID = Val(reader("ID"))
                            logConnection.LogName = reader("Name") & ""
                            logConnection.SQLConnection = cnBuilder.ConnectionString
                            logConnection.Description = reader("Description") & ""
                            returnVal.Add(logConnection)
                        End While
                    End Using
                End Using
                ' Re-sorts by LogName with String.Compare on the client, after the ORDER BY on the
                ' server.
                returnVal.Sort(Function(a, b) String.Compare(a.LogName, b.LogName))
            End Using
        Catch ex As Exception
            AppendException(DebugMode.Normal, ex)
            Messages.Add("An error occurred reading Logs from " & cnBuilder.DataSource & " : " & ex.Message)
        End Try

        If Messages.Count = 0 And returnVal.Count = 0 Then
            Messages.Add("No Logs were found in the specified database.")
        End If

        Return returnVal

    End Function

    ''' <summary>
    ''' Clears the previous messages and list items, and disables Refresh while fetching. It then
    ''' fills the list in a single batch, shows every collected message in one box, and finally
    ''' restores Refresh and the cursor.
    ''' </summary>
    Sub ListLogs()
        Dim logs As New List(Of LogConnectionInfo)

        Cursor = Cursors.WaitCursor
        Messages.Clear()
        cmdRefresh.Enabled = False
        lvwAvailableLogs.Items.Clear()
        If optOpenCatalogue.Checked Then
            logs = GetCatalogueLogs()
        Else
            'Database
            logs = GetDatabaseLogs()
        End If

        Dim itemList As New List(Of ListViewItem)

        Try
            For Each LogConnnection In logs
                ' The Tag carries the LogConnectionInfo that SetStage reads back at OpenIt. The
                ' second column holds the description.
                Dim lstItem = New ListViewItem With {.Text = "  " & LogConnnection.LogName,
                                                     .Tag = LogConnnection,
                                                     .ImageIndex = 0}
                lstItem.SubItems.Add(LogConnnection.Description)
                itemList.Add(lstItem)
            Next

            If logs.Count Then
                ' BeginUpdate and EndUpdate stop the list view from redrawing while the whole
                ' batch is added.
                lvwAvailableLogs.BeginUpdate()
                lvwAvailableLogs.Items.AddRange(itemList.ToArray)
                lvwAvailableLogs.EndUpdate()
                ' Pre-selecting the first item means Open has a selection to return without the
                ' user clicking one.
                lvwAvailableLogs.Items(0).Selected = True
                lvwAvailableLogs.Focus()
            End If
        Catch ex As Exception
            AppendException(DebugMode.Normal, ex)
        End Try

        If Messages.Count Then
            ' A temporary topmost form serves as the owner so the message box appears above other
            ' windows. The form is disposed as soon as the box closes.
            Using owner As New System.Windows.Forms.Form With {.TopMost = True}
                MessageBox.Show(owner, Join(Messages.ToArray, Environment.NewLine), My.Application.Info.Title,
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End Using
        End If

        cmdRefresh.Enabled = True
        Cursor = Cursors.Default
    End Sub

    Private Sub txtCatalogueFile_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtCatalogueFile.TextChanged
        ' Overrides whatever EnableControls decided: in catalogue mode Next is enabled only while
        ' the typed path exists.
        cmdNext.Enabled = CheckFileExists(txtCatalogueFile.Text)
    End Sub

    Private Sub txtSQLInstanceName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSQLInstanceName.TextChanged
        ' In direct mode Next is enabled only while the instance name has non-whitespace text.
        cmdNext.Enabled = Not String.IsNullOrWhiteSpace(txtSQLInstanceName.Text)
    End Sub

    ''' <summary>
    ''' Only direct mode tests the connection, with a four-second timeout, before advancing.
    ''' Catalogue mode advances without a test. This test runs again when Open is pressed at the
    ''' SelectLog stage. Buttons are disabled during the attempt and restored whatever its outcome,
    ''' and a failure leaves the stage unchanged.
    ''' </summary>
    Private Sub cmdNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNext.Click
        Dim Fail As Boolean = False
        If optDirectConnect.Checked Then
            Cursor = Cursors.WaitCursor
            lblTestingSQL.Visible = True
            cmdNext.Enabled = False
            cmdCancel.Enabled = False
            Dim CnBldr As SqlConnectionStringBuilder = Nothing
            Try
                CnBldr = New SqlConnectionStringBuilder(BuildConnectionString)
                CnBldr.ConnectTimeout = 4
                Using cn As New SqlConnection(CnBldr.ConnectionString)
                    cn.Open()
                End Using
            Catch ex As SqlException When ex.HResult = -2146232060
                Dim message As String = String.Format("There was a problem connecting to the database and the error's description was reported as:{0}{1}", Environment.NewLine, Environment.NewLine)
                message &= ex.Message & Environment.NewLine & Environment.NewLine
                message &= "• Check the SQL Server Instance name is correct." & Environment.NewLine
                message &= "• Check the username and password are correct." & Environment.NewLine
                message &= "• Check that the SQL Server Instance is set to use Mixed Mode Authentication, or connect using Windows Authentication." & Environment.NewLine
                Using owner As New System.Windows.Forms.Form With {.TopMost = True}
                    MessageBox.Show(owner, message, My.Application.Info.Title,
                                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End Using

                Fail = True
                AppendException(DebugMode.Normal, ex)
            Catch ex As Exception
                ReportError("connecting to the database", ex, False)
                AppendException(DebugMode.Normal, ex)
                Fail = True
            End Try
            lblTestingSQL.Visible = False
            cmdNext.Enabled = True
            cmdCancel.Enabled = True
            Cursor = Cursors.Default
        End If

        If Not Fail Then
            ' From SelectDatabaseOrCat this goes to SelectLog, which lists the logs. From
            ' SelectLog it goes to OpenIt, which returns the selection.
            SetStage(Stage + 1)
        End If
    End Sub

    Sub SetStage(ByVal newStage As StageEnum)
        Try
            Select Case newStage
                Case StageEnum.SelectDatabaseOrCat
                    ' Select Which Source to Open
                    fraCatalogue.Visible = True
                    optOpenCatalogue.Visible = True
                    fraDirect.Visible = True
                    optDirectConnect.Visible = True

                    fraLogs.Visible = False

                    mCurrentStage = StageEnum.SelectDatabaseOrCat

                    lblBannerText.Text = "Select Database or Catalogue"
                    cmdNext.Text = "Next"
                    cmdBack.Enabled = False
                    ' Enabled in direct mode, or in catalogue mode when the file exists. OrElse
                    ' skips the file check in direct mode.
                    cmdNext.Enabled = Not optOpenCatalogue.Checked OrElse CheckFileExists(txtCatalogueFile.Text)

                Case StageEnum.SelectLog
                    ' Select Log to Play from
                    fraCatalogue.Visible = False
                    optOpenCatalogue.Visible = False
                    fraDirect.Visible = False
                    optDirectConnect.Visible = False

                    fraLogs.Visible = True

                    mCurrentStage = StageEnum.SelectLog

                    lblBannerText.Text = "Select Log"
                    cmdNext.Text = "Open"
                    ' Logs are re-listed every time this stage is entered, including after going
                    ' Back and then Next again.
                    Call cmdRefresh_Click(cmdRefresh, EventArgs.Empty)
                    cmdBack.Enabled = True
                    ' The item count converts to Boolean, so any nonzero count enables Open.
                    cmdNext.Enabled = lvwAvailableLogs.Items.Count

                Case StageEnum.OpenIt
                    ' In catalogue mode a missing file exits before mCurrentStage changes, so the
                    ' wizard stays on SelectLog.
                    If optOpenCatalogue.Checked Then
                        ' Check the File exists
                        If Not CheckFileExists(txtCatalogueFile.Text) Then
                            Using owner As New System.Windows.Forms.Form With {.TopMost = True}
                                MessageBox.Show(owner, "The Catalogue File could not be found.", My.Application.Info.Title,
                                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            End Using
                            Exit Sub
                        End If
                    Else
                        ' In direct mode the connection details are stored in the application
                        ' settings. They are written by the Save call below.
                        Dim tempConnect As String = BuildConnectionString()
                        With My.Settings
                            .LastSourceType = SourceType.Database
                            .SQLConnection = tempConnect
                            .SQLAuthMode = IIf(optWindowsAuth.Checked, SqlServerAuthModeEnum.Windows, SqlServerAuthModeEnum.SqlServer)
                            .SQLInstance = txtSQLInstanceName.Text
                            .SQLUsername = txtUsername.Text
                            .SQLPassword = txtPassword.Text
                        End With
                    End If
                    ' Rebuilt from the current selection on each call. If nothing is selected, the
                    ' list returned is empty.
                    mLogConnections = New List(Of LogConnectionInfo)
                    For Each item As ListViewItem In lvwAvailableLogs.SelectedItems
                        mLogConnections.Add(CType(item.Tag, LogConnectionInfo))
                    Next
                    My.Settings.Save()
                    Me.DialogResult = Windows.Forms.DialogResult.OK
            End Select
        Catch ex As Exception
            AppendException(DebugMode.Normal, ex)
        End Try
    End Sub

    Private Sub cmdBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBack.Click
        ' Back is disabled on the first stage, so in normal use this moves from SelectLog to
        ' SelectDatabaseOrCat.
        SetStage(Stage - 1)
    End Sub

    Private Sub lvwAvailableLogs_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lvwAvailableLogs.MouseDoubleClick
        ' Only a double-click on an actual item acts like Open. A double-click on empty space,
        ' where HitTest finds no item, is ignored.
        If lvwAvailableLogs.HitTest(e.Location).Item IsNot Nothing Then cmdNext_Click(sender, EventArgs.Empty)
    End Sub

    Private Sub txtSQLInstanceName_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSQLInstanceName.GotFocus
        BeginInvoke(New Action(Sub()
                                   txtSQLInstanceName.SelectAll()
                               End Sub))
    End Sub

    ''' <summary>
    ''' Each column is set to half the list's client width. Any exception, for example when fewer
    ''' than two columns exist, is ignored.
    ''' </summary>
    Private Sub frmServer_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Try
            ' Set the first Column Width to 50% of CLientSize
            lvwAvailableLogs.Columns(0).Width = lvwAvailableLogs.ClientSize.Width / 2
            lvwAvailableLogs.Columns(1).Width = lvwAvailableLogs.ClientSize.Width / 2
        Catch ex As Exception

        End Try

        ' Applies whatever stage a caller set through Stage before showing the form. Starting at
        ' SelectLog lists logs immediately.
        SetStage(mCurrentStage)
    End Sub

    Private Sub frmServer_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Init runs here, so all enabled states are settled before Shown calls SetStage.
        Init()
    End Sub

End Class
