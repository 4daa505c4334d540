' Runs a two-step wizard dialog that picks a Myriad Logging log, either from a catalogue file or
' by connecting straight to a SQL Server instance. Step one chooses the source and its details;
' cmdNext_Click tests a direct connection and then moves to the next stage through SetStage. Step
' two fills lvwAvailableLogs through ListLogs, which calls GetCatalogueLogs or GetDatabaseLogs.
' Those methods collect problems in the shared Messages list and ListLogs shows them afterwards.
' The final stage saves the direct-connection settings to My.Settings and closes the dialog with
' OK. Every radio-button change re-runs EnableControls and clears the listed logs, because those
' logs belong to the previous source.
Imports System.ComponentModel
Imports GaldeLio.MLCore5

Public Class frmServer

    ' Close if escape pressed
    Private Sub frmServer_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        ' Setting DialogResult on a form shown with ShowDialog closes it and hands Cancel back to
        ' the caller.
        If e.KeyCode = Keys.Escape Then Me.DialogResult = DialogResult.Cancel
    End Sub


#Region "Data"
    Public Enum SourceTypeEnum
        Catalogue
        Database
    End Enum


    Public Enum SqlServerAuthModeEnum
        Windows
        SqlServer
    End Enum
#End Region

#Region "Properties"

    ''' <summary>
    ''' The synchronization context is captured here, on the thread that builds the form, so
    ''' cmdRefresh_Click can later run ListLogs through it.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mSyncContext = Threading.SynchronizationContext.Current
        Me.Text = "Select Myriad Logging Playback Server"

    End Sub


    Public Property CatalogueFile() As String
        Get
            Return txtCatalogueFile.Text
        End Get
        Set(ByVal Value As String)
            txtCatalogueFile.Text = Value
        End Set
    End Property


    Public Property SqlInstanceName() As String
        Get
            Return txtSQLInstanceName.Text
        End Get
        Set(ByVal Value As String)
            txtSQLInstanceName.Text = Value
        End Set
    End Property


    Public Property SqlUsername() As String
        Get
            Return txtUsername.Text
        End Get
        Set(ByVal Value As String)
            txtUsername.Text = Value
        End Set
    End Property


    Public Property SqlPassword() As String
        Get
            Return txtPassword.Text
        End Get
        Set(ByVal Value As String)
            txtPassword.Text = Value
        End Set
    End Property


    ''' <summary>
    ''' The getter returns Windows whenever optSQLAuth is unchecked, including when neither option
    ''' is checked. The setter maps every value other than Windows to SQL authentication.
    ''' </summary>
    Public Property SQlAuthMode() As frmServer.SqlServerAuthModeEnum
        Get
            ' SQL Auth
            If optSQLAuth.Checked Then
                Return SqlServerAuthModeEnum.SqlServer
            Else
                Return SqlServerAuthModeEnum.Windows
            End If

        End Get
        Set(value As frmServer.SqlServerAuthModeEnum)
            If value = SqlServerAuthModeEnum.Windows Then
                optWindowsAuth.Checked = True

            Else
                optSQLAuth.Checked = True
            End If
        End Set
    End Property


    ''' <summary>
    ''' The getter returns Database whenever optOpenCatalogue is unchecked. It reads only that one
    ''' button, so the two options are assumed to be mutually exclusive.
    ''' </summary>
    Public Property SourceType() As SourceTypeEnum
        Get
            If optOpenCatalogue.Checked Then
                Return SourceTypeEnum.Catalogue

            Else
                Return SourceTypeEnum.Database

            End If
        End Get
        Set(value As SourceTypeEnum)
            If value = SourceTypeEnum.Catalogue Then
                optOpenCatalogue.Checked = True

            Else
                optDirectConnect.Checked = True

            End If
        End Set
    End Property


    Public ReadOnly Property LogConnections As List(Of GaldeLio.MLCore5.LogConnectionInfo)
        Get
            Return mLogConnections
        End Get
    End Property

    ''' <summary> List of error messages reported during the stages of listing the available sources</summary>
    Public Property Messages As New List(Of String)

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' This runs before Load. With a form width of 550, both frames become 514 wide, and fraLogs is
    ''' stacked exactly over fraCatalogue. SetStage then shows either the source frames or the log
    ''' frame in that same space.
    ''' </summary>
    Private Sub frmServer_HandleCreated(sender As Object, e As EventArgs) Handles Me.HandleCreated
        ' Adjust width
        Me.Width = 550
        fraCatalogue.Width = Me.Width - 36
        fraDirect.Width = Me.Width - 36

        fraLogs.Left = fraCatalogue.Left
        fraLogs.Top = fraCatalogue.Top
        fraLogs.Width = fraCatalogue.Width

    End Sub

    ''' <summary>
    ''' Init is called from Load, after the handle and the layout adjustments above.
    ''' </summary>
    Private Sub Init()

        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        Me.optDirectConnect.Text = optDirectConnect.Text.Replace("#APP#", "Myriad Logging")
        Me.optOpenCatalogue.Text = optOpenCatalogue.Text.Replace("#APP#", "Myriad Logging")

        ' The radio buttons are moved off their frames onto the form and placed 10 pixels in and
        ' one pixel above each frame's top edge, so they sit on the frame border like a caption.
        ' Because they no longer belong to the frames, hiding a frame does not hide its button,
        ' which is why SetStage toggles the buttons' Visible separately.
        optOpenCatalogue.Parent = Me
        optOpenCatalogue.Location = New Point(fraCatalogue.Left + 10, fraCatalogue.Top - 1)
        optOpenCatalogue.BringToFront()

        optDirectConnect.Parent = Me
        optDirectConnect.Location = New Point(fraDirect.Left + 10, fraDirect.Top - 1)
        optDirectConnect.BringToFront()

        ' get the selected log
        optWindowsAuth_CheckedChanged(Me, EventArgs.Empty)
        optOpenCatalogue_CheckedChanged(Me, EventArgs.Empty)
        EnableControls()

        ___BRDebug.ExitMethod2(DebugMode.Normal, "")
    End Sub

    ''' <summary>
    ''' EnableControls keeps the enabled state of controls in step with the radio buttons. Each
    ''' CheckedChanged handler calls it.
    ''' </summary>
    Private Sub EnableControls()

        ' Control visibility
        ' Open Catalogue
        Dim LoadCatalogueFile As Boolean
        LoadCatalogueFile = optOpenCatalogue.Checked
        txtCatalogueFile.Enabled = LoadCatalogueFile
        cmdCatalogueFile.Enabled = LoadCatalogueFile

        ' Open data source
        Dim UseDatabase As Boolean
        UseDatabase = Not LoadCatalogueFile
        lblSQLServerInstance.Enabled = UseDatabase
        txtSQLInstanceName.Enabled = UseDatabase

        optWindowsAuth.Enabled = UseDatabase
        optSQLAuth.Enabled = UseDatabase
        ' The username and password controls are enabled only when the database source and SQL
        ' authentication are both selected. The other three follow lblUsername, so they always
        ' match it.
        lblUsername.Enabled = UseDatabase AndAlso optSQLAuth.Checked
        txtUsername.Enabled = lblUsername.Enabled
        lblPassword.Enabled = lblUsername.Enabled
        txtPassword.Enabled = lblUsername.Enabled

        ' Ensure an SQL Auth mode selection when connecting directly to Database
        If optDirectConnect.Checked Then
            If optSQLAuth.Checked = False AndAlso optWindowsAuth.Checked = False Then
                optWindowsAuth.Checked = True
            End If
        End If

        ' Direct connect always enables Next at this point. Later edits to the instance name
        ' re-evaluate it through txtSQLInstanceName_TextChanged.
        If optDirectConnect.Checked Then
            cmdNext.Enabled = True
        ElseIf optOpenCatalogue.Checked Then
            cmdNext.Enabled = CheckFileExists(txtCatalogueFile.Text)
        End If

    End Sub


    Private Sub optOpenCatalogue_CheckedChanged(sender As Object, e As EventArgs) Handles optOpenCatalogue.CheckedChanged
        EnableControls()
        lvwAvailableLogs.Items.Clear()
    End Sub

    ''' <summary>
    ''' Switching to direct connect forces SQL authentication. That raises
    ''' optSQLAuth_CheckedChanged, which also fills in the defaults. The call to ShowDefaultSQLInfo
    ''' here still runs when SQL authentication was already checked and no event fires.
    ''' </summary>
    Private Sub optDirectConnect_CheckedChanged(sender As Object, e As EventArgs) Handles optDirectConnect.CheckedChanged
        EnableControls()

        ' Set the SQL instance radio buttons and assign defaults to the text when
        ' the Direct connect mode is selected
        If optDirectConnect.Checked Then
            optSQLAuth.Checked = True
            ShowDefaultSQLInfo()
            txtSQLInstanceName.Focus()
        End If
        lvwAvailableLogs.Items.Clear()
    End Sub


    Private Sub optWindowsAuth_CheckedChanged(sender As Object, e As EventArgs) Handles optWindowsAuth.CheckedChanged
        EnableControls()
        lvwAvailableLogs.Items.Clear()

    End Sub

    Private Sub optSQLAuth_CheckedChanged(sender As Object, e As EventArgs) Handles optSQLAuth.CheckedChanged
        EnableControls()

        If optSQLAuth.Checked Then
            ShowDefaultSQLInfo()
        End If
        lvwAvailableLogs.Items.Clear()
    End Sub


    ''' <summary>
    ''' Only blank or whitespace-only fields are filled, so values the user typed survive switching
    ''' modes back and forth.
    ''' </summary>
    Private Sub ShowDefaultSQLInfo()

        ' Show defaults into blank text
        If String.IsNullOrWhiteSpace(txtSQLInstanceName.Text) Then txtSQLInstanceName.Text = "MyriadLoggingPC\SQLExpress"
        If String.IsNullOrWhiteSpace(txtUsername.Text) Then txtUsername.Text = "MyriadLoggingUser"
        If String.IsNullOrWhiteSpace(txtPassword.Text) Then txtPassword.Text = "<default-password>"

    End Sub

    ''' <summary>
    ''' The chosen path goes into txtCatalogueFile. Its TextChanged handler then re-checks whether
    ''' the file exists and enables or disables Next. Cancelling the dialog leaves the text
    ''' unchanged.
    ''' </summary>
    Private Sub cmdCatalogueFile_Click(sender As Object, e As EventArgs) Handles cmdCatalogueFile.Click

        ' Open file dialog
        Using newCatalogueFile As New OpenFileDialog

            With newCatalogueFile
                .FileName = "*.cat"
                .Title = "Select Myriad Logging Catalogue file"
                .Filter = "Myriad Logging Catalogue files (*.cat)|*.cat|All files (*.*)|*.*"
                .FilterIndex = 0

                If .ShowDialog(Me) = DialogResult.OK Then
                    txtCatalogueFile.Text = .FileName
                End If
            End With
        End Using


    End Sub


    ''' <summary>
    ''' UserID and Password are added only under SQL authentication. In that case the returned
    ''' string carries both; it is saved to My.Settings without the password and copied into every
    ''' LogConnectionInfo from GetDatabaseLogs.
    ''' </summary>
    Public Function BuildConnectionString() As String

        ' Connection string
        Dim newConnStr As New SqlClient.SqlConnectionStringBuilder
        ' The instance name is used as given. The database name is always MyriadLogging, whatever
        ' the source settings.
        newConnStr.DataSource = txtSQLInstanceName.Text
        If optSQLAuth.Checked Then
            newConnStr.IntegratedSecurity = False
            newConnStr.UserID = txtUsername.Text
            newConnStr.Password = txtPassword.Text
        Else
            newConnStr.IntegratedSecurity = True
        End If
        ' With PersistSecurityInfo off, ADO.NET drops the password from the ConnectionString it
        ' reports once the connection is open.
        newConnStr.PersistSecurityInfo = False
        newConnStr.InitialCatalog = "MyriadLogging"

        Return newConnStr.ConnectionString
    End Function


    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub


    Private Sub txtUsername_GotFocus(sender As Object, e As EventArgs) Handles txtUsername.GotFocus
        ' The selection is queued with BeginInvoke so it runs after the focus change, and any
        ' mouse click that caused it, has finished. Without this, a click would place the caret
        ' and clear the selection.
        Me.BeginInvoke(
            Sub()
                txtUsername.SelectAll()
            End Sub
        )
    End Sub


    Private Sub txtPassword_GotFocus(sender As Object, e As EventArgs) Handles txtPassword.GotFocus
        Me.BeginInvoke(
            Sub()
                txtPassword.SelectAll()
            End Sub
        )
    End Sub

    Private Sub txtCatalogueFile_GotFocus(sender As Object, e As EventArgs) Handles txtCatalogueFile.GotFocus
        Me.BeginInvoke(
            Sub()
                txtCatalogueFile.SelectAll()
            End Sub
        )
    End Sub

    Private Sub cmdRefresh_Click(sender As Object, e As EventArgs) Handles cmdRefresh.Click
        ' Send runs ListLogs synchronously on the captured UI context, so the click blocks until
        ' listing ends. The parameterless ListLogs fits SendOrPostCallback through VB's relaxed
        ' delegate conversion.
        mSyncContext.Send(New System.Threading.SendOrPostCallback(AddressOf ListLogs), Nothing)
    End Sub


    ''' <summary>
    ''' GetCatalogueLogs depends on ListLogs clearing Messages first, because the counts checked at
    ''' the end include everything added since that clear.
    ''' </summary>
    Private Function GetCatalogueLogs() As List(Of GaldeLio.MLCore5.LogConnectionInfo)

        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        Dim availableLogs As New List(Of LogConnectionInfo)

        ' Load catalogue
        Try
            ' When the file is missing, the method skips the loop, records one message and returns
            ' an empty list.
            If Not CheckFileExists(txtCatalogueFile.Text) Then
                Messages.Add("Cannot find the Catalogue file " & Me.txtCatalogueFile.Text)
            Else

                Dim newLogConnection As LogConnectionInfo
                Dim trialConnectionStr As String = ""
                Dim theCatalogue As New Catalogue()
                theCatalogue.Read(txtCatalogueFile.Text)
                For Each CatalogueEntry In theCatalogue.Items

                    'Check for the existance of this server by fiddling with the connection string
                    trialConnectionStr = ""

                    ' Each entry's connection string is copied with a 4-second connect timeout,
                    ' used only for this probe. The stored SQLConnection keeps the entry's
                    ' original string.
                    Dim sb As New SqlClient.SqlConnectionStringBuilder(CatalogueEntry.ConnectionStr)
                    sb.ConnectTimeout = 4

                    ' Create a connection and check we can connect to this server
                    Using testConnection As New SqlClient.SqlConnection(sb.ConnectionString)

                        ' An entry that fails to open is reported and skipped, and the loop moves
                        ' on to the next entry. SqlExceptions with the HResult in the filter get
                        ' the two-line message. Any other exception gets the one-line form.
                        Try
                            testConnection.Open()

                        Catch SqlEx As SqlClient.SqlException When SqlEx.HResult = -2146232060
                            ' Cannot log on
                            Dim s As String
                            s = String.Format("Could not connect to Log '{0}':{1}{2}", CatalogueEntry.Name, Environment.NewLine, Environment.NewLine)
                            s = s & SqlEx.Message & Environment.NewLine & Environment.NewLine
                            Messages.Add(s)
                            Continue For
                        Catch ex As Exception
                            Messages.Add(String.Format("Could not connect to Log '{0}': {1}{2}{3}", CatalogueEntry.Name, ex.Message, Environment.NewLine, Environment.NewLine))
                            Continue For
                        End Try

                        ' Check server has the Log table and is sufficiently updated to contain the optional Description field
                        Using cmdSummary As New SqlClient.SqlCommand(
                            "SELECT ISNULL([Value],'') AS Description FROM [LogSettings] WHERE [Name] = 'General.Description' AND [LogID] = @LogID", testConnection)
                            ' The log ID is passed as a parameter, not concatenated into the SQL.
                            cmdSummary.Parameters.AddWithValue("@LogID", CatalogueEntry.ID)

                            ' An entry is listed only if a General.Description row exists for its
                            ' log ID, and ISNULL turns a NULL value into an empty string. An
                            ' exception here, such as a missing LogSettings table, is not caught
                            ' per entry. It reaches the outer Catch and abandons the remaining
                            ' entries.
                            Using rsSummary As SqlClient.SqlDataReader = cmdSummary.ExecuteReader()
                                If rsSummary.Read Then

                                    ' Make a new entry
                                    newLogConnection = New LogConnectionInfo()
                                    newLogConnection.DatabaseID = CatalogueEntry.ID
                                    newLogConnection.LogName = CatalogueEntry.Name
                                    newLogConnection.SQLConnection = CatalogueEntry.ConnectionStr
                                    newLogConnection.Description = rsSummary("Description") & ""
                                    newLogConnection.ClientOverridePath = CatalogueEntry.ClientOverridePath

                                    ' Add to the list
                                    availableLogs.Add(newLogConnection)
                                End If
                            End Using
                        End Using
                    End Using

                Next

            End If

        Catch ex As Exception
            Messages.Add(" An error occurred reading the Catalogue file : " & ex.Message)
        End Try

        ' The troubleshooting hints are appended whenever any message exists, including a missing
        ' catalogue file. For example, one failed entry out of three leaves two messages: the
        ' failure and the hints.
        If Messages.Count <> 0 Then
            Dim s As String
            s = ""
            s &= "• Check the SQL Server Instance name is correct." & Environment.NewLine
            s &= "• Check the username and password are correct." & Environment.NewLine
            s &= "• Check that the SQL Server Instance is set to use Mixed Mode Authentication, or connect using Windows Authentication." & Environment.NewLine
            Messages.Add(s)
        End If

        ' "No Logs were found" is added only when there are no logs and no other message. When an
        ' error already explains the empty result, this line is skipped.
        If Messages.Count = 0 And availableLogs.Count = 0 Then
            Messages.Add("No Logs were found in the specified Catalogue file.")
        End If

        ___BRDebug.ExitMethod2(DebugMode.Normal, "")

        Return availableLogs
    End Function


    ''' <summary>
    ''' Unlike the catalogue path, GetDatabaseLogs builds its connection from the form's fields
    ''' through BuildConnectionString and lists every log in that one database.
    ''' </summary>
    Private Function GetDatabaseLogs() As List(Of GaldeLio.MLCore5.LogConnectionInfo)

        ' Looks for a Log table on the specified server.

        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        Dim availableLogs As New List(Of LogConnectionInfo)
        Dim newLogConnection As LogConnectionInfo

        ' Try to connect to the database
        Dim connStr As New SqlClient.SqlConnectionStringBuilder(BuildConnectionString)

        ' Timeout after 5 seconds
        Dim tmpBuf As String = ""
        Try
            Using visdataConn As New SqlClient.SqlConnection(connStr.ConnectionString)
                ' QuickOpen is given a 5000 limit and a text buffer. A false result with text in
                ' the buffer is reported as that error. A false result with an empty buffer is
                ' reported as a timeout.
                If (QuickOpen(visdataConn, 5000, tmpBuf) = False) Then
                    If (tmpBuf.Length <> 0) Then
                        Messages.Add("An error occurred while attempting to connect to " & connStr.DataSource & ":" & StrDup(2, Environment.NewLine) & tmpBuf)
                    Else
                        Messages.Add("A timeout occurred while attempting to connect to " & connStr.DataSource)
                    End If
                Else

                    ' Make base command
                    Using cmdDiscover As New SqlClient.SqlCommand("SELECT [Log].[ID],[Log].[Name],[LogSettings].[Value] AS [Description] FROM [Log] LEFT JOIN [LogSettings] ON [Log].[ID]  = [logSettings].[LogID] AND [LogSettings].[Name] = 'General.Description' WHERE [RequestedState] <> " & LogDbState.TrimArchiveAndSelfDestruct & " ORDER BY [Name]", visdataConn)

                        ' List Logs
                        Using rsOptions As SqlClient.SqlDataReader = cmdDiscover.ExecuteReader()
                            ' Logs without a General.Description row are listed with an
                            ' empty description.
                            Do While rsOptions.Read
                                ' Make a new entry
                                newLogConnection = New LogConnectionInfo()
                                ' Val turns the ID column into a number. Appending "" turns a
                                ' DBNull name or description into an empty string instead of
                                ' throwing.
                                newLogConnection.DatabaseID = Val(rsOptions("ID"))
                                newLogConnection.LogName = rsOptions("Name") & ""
                                ' Every listed log shares the same connection string, because all
                                ' of them live in this one database.
                                newLogConnection.SQLConnection = connStr.ConnectionString
                                newLogConnection.Description = rsOptions("Description") & ""
                                ' Add to the list
                                availableLogs.Add(newLogConnection)
                            Loop
                        End Using
                    End Using
                    ' The rows come back already ordered by Name from the server, but they are
                    ' sorted again with String.Compare, a culture-aware, case-sensitive
                    ' comparison. The final order therefore follows the client's culture.
                    availableLogs.Sort(
                        Function(a As LogConnectionInfo, b As LogConnectionInfo)
                            Return String.Compare(a.LogName, b.LogName)
                        End Function)
                End If
            End Using

        Catch ex As Exception
            ___BRDebug.AppendException(DebugMode.Normal, ex)
            Messages.Add("An error occurred reading Logs from " & connStr.DataSource & " : " & ex.Message)
        End Try

        If Messages.Count = 0 And availableLogs.Count = 0 Then
            Messages.Add("No Logs were found in the specified database.")
        End If

        ___BRDebug.ExitMethod2(DebugMode.Normal, "")

        Return availableLogs

    End Function


    ''' <summary>
    ''' ListLogs is the one place Messages is cleared, so each listing reports only its own
    ''' problems. It runs from cmdRefresh_Click, which SetStage calls when entering SelectLog.
    ''' </summary>
    Public Sub ListLogs()

        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        Dim availableLogs As New List(Of LogConnectionInfo)

        ' Reset
        Me.Cursor = Cursors.WaitCursor
        Messages.Clear()
        cmdRefresh.Enabled = False
        lvwAvailableLogs.Items.Clear()

        ' Get logs based on the source type...
        If optOpenCatalogue.Checked Then
            availableLogs = GetCatalogueLogs()

        Else
            ' Reading from a database
            availableLogs = GetDatabaseLogs()

        End If

        ' List the logs that were found
        Dim listItems As New List(Of ListViewItem)
        Try
            Dim newItem As ListViewItem

            ' List items
            For Each logInfo As LogConnectionInfo In availableLogs
                newItem = New ListViewItem
                ' The two leading spaces offset the name from the row's image. Tag keeps the whole
                ' LogConnectionInfo so the chosen row can be mapped back to its connection
                ' details.
                newItem.Text = "  " & logInfo.LogName
                newItem.Tag = logInfo
                newItem.ImageIndex = 0
                newItem.SubItems.Add(logInfo.Description)
                listItems.Add(newItem)
            Next

            If availableLogs.Count <> 0 Then
                ' BeginUpdate and EndUpdate add all rows in one redraw. The first row is then
                ' selected so Open has a target right away.
                lvwAvailableLogs.BeginUpdate()
                lvwAvailableLogs.Items.AddRange(listItems.ToArray)
                lvwAvailableLogs.EndUpdate()
                lvwAvailableLogs.Items(0).Selected = True
                lvwAvailableLogs.Focus()

            End If

        Catch ex As Exception
            ___BRDebug.AppendException(DebugMode.Normal, ex)
        End Try

        ' Show any problems encountered
        If Messages.Count <> 0 Then
            ' A temporary TopMost form is used as the owner so the warning appears above other
            ' windows. It is disposed once the box closes.
            Using owner As New Form With {.TopMost = True}
                MessageBox.Show(owner, Join(Messages.ToArray, Environment.NewLine), My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Using
        End If

        cmdRefresh.Enabled = True
        Me.Cursor = Cursors.Default

        ___BRDebug.ExitMethod2(DebugMode.Normal, Join(Messages.ToArray, " / "))
    End Sub


    ''' <summary>
    ''' cmdNext_Click does not test catalogue files, so Next is enabled only while the typed path
    ''' exists.
    ''' </summary>
    Private Sub txtCatalogueFile_TextChanged(sender As Object, e As EventArgs) Handles txtCatalogueFile.TextChanged
        cmdNext.Enabled = CheckFileExists(txtCatalogueFile.Text)
    End Sub


    ''' <summary>
    ''' This follows the instance text on every edit, in either mode. Whichever of these handlers or
    ''' EnableControls ran last decides the state of Next.
    ''' </summary>
    Private Sub txtSQLInstanceName_TextChanged(sender As Object, e As EventArgs) Handles txtSQLInstanceName.TextChanged
        cmdNext.Enabled = Not String.IsNullOrWhiteSpace(txtSQLInstanceName.Text)
    End Sub


    ''' <summary>
    ''' cmdNext_Click moves one stage forward, from SelectDatabaseOrCat to SelectLog and from
    ''' SelectLog to OpenIt. Only direct connections are tested first, and they are tested again on
    ''' each press, including the final Open.
    ''' </summary>
    Private Sub cmdNext_Click(sender As Object, e As EventArgs) Handles cmdNext.Click

        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        ' Test connection details
        Dim hasError As Boolean = False
        If optDirectConnect.Checked Then

            ' Set cursor to waiting and show progress label
            Me.Cursor = Cursors.WaitCursor
            lblTestingSQL.Visible = True
            ' Next and Cancel are disabled during the test, and the test blocks the UI thread for
            ' up to the 4-second connect timeout.
            cmdNext.Enabled = False
            cmdCancel.Enabled = False

            ' Connection string
            Dim trialConnectionStr As String = ""
            Dim sb As SqlClient.SqlConnectionStringBuilder = Nothing
            Try
                sb = New SqlClient.SqlConnectionStringBuilder(BuildConnectionString)
                sb.ConnectTimeout = 4
                Using testConnection As New SqlClient.SqlConnection(sb.ConnectionString)
                    ' The connection is only opened to prove the details work and is disposed
                    ' straight away. The log list opens its own connection later.
                    testConnection.Open()
                End Using

            Catch SqlEx As SqlClient.SqlException When SqlEx.HResult = -2146232060
                ' Cannot log on
                Dim msg As String
                msg = String.Format("There was a problem connecting to the database and the error's description was reported as:{0}{1}", Environment.NewLine, Environment.NewLine)
                msg = msg & SqlEx.Message & Environment.NewLine & Environment.NewLine
                msg = msg & "• Check the SQL Server Instance name is correct." & Environment.NewLine
                msg = msg & "• Check the username and password are correct." & Environment.NewLine
                msg = msg & "• Check that the SQL Server Instance is set to use Mixed Mode Authentication, or connect using Windows Authentication." & Environment.NewLine
                Using owner As New Form With {.TopMost = True}
                    MessageBox.Show(owner, msg, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Using

                ' Any failure sets hasError, which keeps the dialog on its current stage so the
                ' user can correct the details.
                hasError = True

                ___BRDebug.AppendException(DebugMode.Normal, SqlEx)

            Catch ex As Exception
                ___BRDebug.ReportError("connecting to the database", ex, False)
                ___BRDebug.AppendException(DebugMode.Normal, ex)

                hasError = True

            End Try

            ' Set cursor to arrow and hide progress label
            lblTestingSQL.Visible = False
            cmdNext.Enabled = True
            cmdCancel.Enabled = True
            Me.Cursor = Cursors.Default
        End If

        ' List Log options
        If hasError = False Then
            Call SetStage(CType(mCurrentStage + 1, StageEnum))
        End If

        ___BRDebug.ExitMethod2(DebugMode.Normal, "")

    End Sub

#Region "State handling"
    ''' <summary>
    ''' SetStage sets mCurrentStage for the two visible stages. OpenIt ends the dialog and leaves
    ''' mCurrentStage at SelectLog.
    ''' </summary>
    Public Sub SetStage(ByVal newStage As StageEnum)

        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        Try

            ' Enable/disable based on state
            Select Case newStage

                Case StageEnum.SelectDatabaseOrCat

                    fraCatalogue.Visible = True
                    optOpenCatalogue.Visible = True
                    fraDirect.Visible = True
                    optDirectConnect.Visible = True

                    fraLogs.Visible = False

                    mCurrentStage = StageEnum.SelectDatabaseOrCat

                    Me.lblBannerText.Text = "Select Database or Catalogue"
                    cmdNext.Text = "Next"
                    cmdBack.Enabled = False
                    ' Next is enabled for direct connect, or for a catalogue path that exists.
                    cmdNext.Enabled = Not optOpenCatalogue.Checked OrElse CheckFileExists(txtCatalogueFile.Text)

                Case StageEnum.SelectLog

                    fraCatalogue.Visible = False
                    optOpenCatalogue.Visible = False
                    fraDirect.Visible = False
                    optDirectConnect.Visible = False

                    fraLogs.Visible = True

                    mCurrentStage = StageEnum.SelectLog

                    Me.lblBannerText.Text = "Select Log"
                    cmdNext.Text = "Open"
                    ' The list is refreshed before Next is evaluated, so the Open button reflects
                    ' the items just loaded. With zero logs found, Open stays disabled.
                    cmdRefresh_Click(cmdRefresh, EventArgs.Empty)
                    cmdBack.Enabled = True
                    cmdNext.Enabled = (lvwAvailableLogs.Items.Count <> 0)

                Case StageEnum.OpenIt
                    ' List Logs options
                    If optOpenCatalogue.Checked Then

                        ' Open Catalogue File
                        If Not CheckFileExists(Me.txtCatalogueFile.Text) Then
                            Using owner As New Form With {.TopMost = True}
                                MessageBox.Show(owner, "The Catalogue File could not be found.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            End Using
                            ' A catalogue file deleted after listing stops here with a warning.
                            ' The settings are not saved and the dialog stays open.
                            Exit Sub
                        End If

                    Else

                        ' Direct Database connection
                        Dim connStr As String = BuildConnectionString()
                        With My.Settings
                            .LastSourceType = SourceTypeEnum.Database
                            'Save these for Next time, the password only encrypted
                            .SqlConnection = New SqlClient.SqlConnectionStringBuilder(connStr) With {.Password = ""}.ConnectionString
                            .SqlAuthMode = IIf(optWindowsAuth.Checked, SqlServerAuthModeEnum.Windows, SqlServerAuthModeEnum.SqlServer)
                            .SqlInstance = txtSQLInstanceName.Text
                            .SqlUsername = txtUsername.Text
                            .SqlPassword = CryptoAES.Encrypt(txtPassword.Text, "YOUR_PASSPHRASE", "YOUR_SALT", "YOUR_INIT_VECTOR")
                        End With

                    End If
                    My.Settings.Save()
                    ' Setting DialogResult to OK closes the modal dialog and tells the caller that
                    ' a source was chosen.
                    Me.DialogResult = Windows.Forms.DialogResult.OK

            End Select

        Catch ex As Exception
            ___BRDebug.AppendException(DebugMode.Normal, ex)
        End Try
        ___BRDebug.ExitMethod2(DebugMode.Normal, "")

    End Sub

#End Region


#End Region


#Region "Events"


    Private Sub cmdBack_Click(sender As Object, e As EventArgs) Handles cmdBack.Click
        ' Back is enabled only on SelectLog, so this steps from SelectLog back to
        ' SelectDatabaseOrCat.
        Call SetStage(CType(mCurrentStage - 1, StageEnum))
    End Sub


    Private Sub lvwAvailableLogs_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles lvwAvailableLogs.MouseDoubleClick
        Dim hit As ListViewHitTestInfo = lvwAvailableLogs.HitTest(e.Location)
        ' Only a double-click on a row acts like pressing Open. A double-click on empty space is
        ' ignored.
        If hit.Item IsNot Nothing Then
            cmdNext_Click(sender, EventArgs.Empty)
        End If
    End Sub

    Private Sub txtSQLInstanceName_GotFocus(sender As Object, e As EventArgs) Handles txtSQLInstanceName.GotFocus
        Me.BeginInvoke(
            Sub()
                txtSQLInstanceName.SelectAll()
            End Sub
        )
    End Sub

    Private Sub frmServer_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            ' Start with 50/50
            lvwAvailableLogs.Columns(0).Width = lvwAvailableLogs.ClientSize.Width / 2
            lvwAvailableLogs.Columns(1).Width = lvwAvailableLogs.ClientSize.Width / 2

        Catch ex As Exception

        End Try

        ' Shown applies whichever stage the caller set through Stage, which is SelectDatabaseOrCat
        ' by default.
        SetStage(mCurrentStage)


    End Sub

    ' Actually, shown will miss if opening the form missed bringing the dialogue to the front...
    Private Sub frmServer_Load(sender As Object, e As EventArgs) Handles Me.Load
        Init()
    End Sub

#End Region


    ''' <summary> Current stage of the dialogue setup (source type, db selection a catalogue file )</summary>
    Public Property Stage() As StageEnum
        Get
            Return mCurrentStage
        End Get
        Set(ByVal value As StageEnum)
            mCurrentStage = value
        End Set
    End Property
    Private mCurrentStage As StageEnum = StageEnum.SelectDatabaseOrCat
    Public Enum StageEnum
        SelectDatabaseOrCat
        SelectLog
        OpenIt
    End Enum

    ''' <summary>
    ''' The context is captured in the constructor and used only by cmdRefresh_Click.
    ''' </summary>
    Private mSyncContext As Threading.SynchronizationContext
    Private mLogConnections As List(Of LogConnectionInfo)

End Class
