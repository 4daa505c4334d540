<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmServer
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmServer))
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.optOpenCatalogue = New System.Windows.Forms.RadioButton()
        Me.optDirectConnect = New System.Windows.Forms.RadioButton()
        Me.fraCatalogue = New System.Windows.Forms.GroupBox()
        Me.cmdCatalogueFile = New System.Windows.Forms.Button()
        Me.txtCatalogueFile = New System.Windows.Forms.TextBox()
        Me.fraDirect = New System.Windows.Forms.GroupBox()
        Me.lblTestingSQL = New System.Windows.Forms.Label()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.optWindowsAuth = New System.Windows.Forms.RadioButton()
        Me.optSQLAuth = New System.Windows.Forms.RadioButton()
        Me.txtSQLInstanceName = New System.Windows.Forms.TextBox()
        Me.lblSQLServerInstance = New System.Windows.Forms.Label()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.lblUsername = New System.Windows.Forms.Label()
        Me.txtUsername = New System.Windows.Forms.TextBox()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.cmdRefresh = New System.Windows.Forms.Button()
        Me.lvwAvailableLogs = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.imgLogIcon = New System.Windows.Forms.ImageList(Me.components)
        Me.cmdNext = New System.Windows.Forms.Button()
        Me.lblBannerText = New System.Windows.Forms.Label()
        Me.fraLogs = New System.Windows.Forms.GroupBox()
        Me.cmdBack = New System.Windows.Forms.Button()
        Me.fraCatalogue.SuspendLayout()
        Me.fraDirect.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.fraLogs.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.AutoSize = True
        Me.cmdCancel.Location = New System.Drawing.Point(460, 340)
        Me.cmdCancel.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 4
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'optOpenCatalogue
        '
        Me.optOpenCatalogue.AutoSize = True
        Me.optOpenCatalogue.BackColor = System.Drawing.SystemColors.Control
        Me.optOpenCatalogue.Checked = True
        Me.optOpenCatalogue.Location = New System.Drawing.Point(18, 35)
        Me.optOpenCatalogue.Margin = New System.Windows.Forms.Padding(2)
        Me.optOpenCatalogue.Name = "optOpenCatalogue"
        Me.optOpenCatalogue.Size = New System.Drawing.Size(167, 17)
        Me.optOpenCatalogue.TabIndex = 0
        Me.optOpenCatalogue.TabStop = True
        Me.optOpenCatalogue.Text = "Open a #APP# Catalogue file"
        Me.optOpenCatalogue.UseVisualStyleBackColor = False
        '
        'optDirectConnect
        '
        Me.optDirectConnect.AutoSize = True
        Me.optDirectConnect.BackColor = System.Drawing.SystemColors.Control
        Me.optDirectConnect.Location = New System.Drawing.Point(18, 110)
        Me.optDirectConnect.Margin = New System.Windows.Forms.Padding(2)
        Me.optDirectConnect.Name = "optDirectConnect"
        Me.optDirectConnect.Size = New System.Drawing.Size(211, 17)
        Me.optDirectConnect.TabIndex = 1
        Me.optDirectConnect.Text = "Connect to a #APP# database directly"
        Me.optDirectConnect.UseVisualStyleBackColor = False
        '
        'fraCatalogue
        '
        Me.fraCatalogue.BackColor = System.Drawing.SystemColors.Control
        Me.fraCatalogue.Controls.Add(Me.cmdCatalogueFile)
        Me.fraCatalogue.Controls.Add(Me.txtCatalogueFile)
        Me.fraCatalogue.Location = New System.Drawing.Point(10, 36)
        Me.fraCatalogue.Margin = New System.Windows.Forms.Padding(2)
        Me.fraCatalogue.Name = "fraCatalogue"
        Me.fraCatalogue.Padding = New System.Windows.Forms.Padding(2)
        Me.fraCatalogue.Size = New System.Drawing.Size(508, 71)
        Me.fraCatalogue.TabIndex = 0
        Me.fraCatalogue.TabStop = False
        '
        'cmdCatalogueFile
        '
        Me.cmdCatalogueFile.AutoSize = True
        Me.cmdCatalogueFile.Location = New System.Drawing.Point(22, 44)
        Me.cmdCatalogueFile.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdCatalogueFile.Name = "cmdCatalogueFile"
        Me.cmdCatalogueFile.Size = New System.Drawing.Size(75, 23)
        Me.cmdCatalogueFile.TabIndex = 1
        Me.cmdCatalogueFile.Text = "Browse..."
        Me.cmdCatalogueFile.UseVisualStyleBackColor = True
        '
        'txtCatalogueFile
        '
        Me.txtCatalogueFile.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtCatalogueFile.Location = New System.Drawing.Point(22, 22)
        Me.txtCatalogueFile.Margin = New System.Windows.Forms.Padding(2)
        Me.txtCatalogueFile.Name = "txtCatalogueFile"
        Me.txtCatalogueFile.Size = New System.Drawing.Size(469, 21)
        Me.txtCatalogueFile.TabIndex = 0
        '
        'fraDirect
        '
        Me.fraDirect.BackColor = System.Drawing.SystemColors.Control
        Me.fraDirect.Controls.Add(Me.lblTestingSQL)
        Me.fraDirect.Controls.Add(Me.Panel2)
        Me.fraDirect.Controls.Add(Me.txtSQLInstanceName)
        Me.fraDirect.Controls.Add(Me.lblSQLServerInstance)
        Me.fraDirect.Controls.Add(Me.lblPassword)
        Me.fraDirect.Controls.Add(Me.lblUsername)
        Me.fraDirect.Controls.Add(Me.txtUsername)
        Me.fraDirect.Controls.Add(Me.txtPassword)
        Me.fraDirect.Location = New System.Drawing.Point(10, 111)
        Me.fraDirect.Margin = New System.Windows.Forms.Padding(2)
        Me.fraDirect.Name = "fraDirect"
        Me.fraDirect.Padding = New System.Windows.Forms.Padding(2)
        Me.fraDirect.Size = New System.Drawing.Size(508, 214)
        Me.fraDirect.TabIndex = 2
        Me.fraDirect.TabStop = False
        '
        'lblTestingSQL
        '
        Me.lblTestingSQL.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblTestingSQL.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblTestingSQL.Location = New System.Drawing.Point(296, 42)
        Me.lblTestingSQL.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblTestingSQL.Name = "lblTestingSQL"
        Me.lblTestingSQL.Padding = New System.Windows.Forms.Padding(4, 0, 0, 0)
        Me.lblTestingSQL.Size = New System.Drawing.Size(96, 17)
        Me.lblTestingSQL.TabIndex = 2
        Me.lblTestingSQL.Text = "Testing connection..."
        Me.lblTestingSQL.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblTestingSQL.Visible = False
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.optWindowsAuth)
        Me.Panel2.Controls.Add(Me.optSQLAuth)
        Me.Panel2.Location = New System.Drawing.Point(84, 64)
        Me.Panel2.Margin = New System.Windows.Forms.Padding(2)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(167, 53)
        Me.Panel2.TabIndex = 3
        '
        'optWindowsAuth
        '
        Me.optWindowsAuth.AutoSize = True
        Me.optWindowsAuth.Location = New System.Drawing.Point(12, 9)
        Me.optWindowsAuth.Margin = New System.Windows.Forms.Padding(2)
        Me.optWindowsAuth.Name = "optWindowsAuth"
        Me.optWindowsAuth.Size = New System.Drawing.Size(141, 17)
        Me.optWindowsAuth.TabIndex = 0
        Me.optWindowsAuth.Text = "Windows Authentication"
        Me.optWindowsAuth.UseVisualStyleBackColor = True
        '
        'optSQLAuth
        '
        Me.optSQLAuth.AutoSize = True
        Me.optSQLAuth.Checked = True
        Me.optSQLAuth.Location = New System.Drawing.Point(12, 31)
        Me.optSQLAuth.Margin = New System.Windows.Forms.Padding(2)
        Me.optSQLAuth.Name = "optSQLAuth"
        Me.optSQLAuth.Size = New System.Drawing.Size(152, 17)
        Me.optSQLAuth.TabIndex = 1
        Me.optSQLAuth.TabStop = True
        Me.optSQLAuth.Text = "SQL Server Authentication"
        Me.optSQLAuth.UseVisualStyleBackColor = True
        '
        'txtSQLInstanceName
        '
        Me.txtSQLInstanceName.Location = New System.Drawing.Point(98, 42)
        Me.txtSQLInstanceName.Margin = New System.Windows.Forms.Padding(2)
        Me.txtSQLInstanceName.Name = "txtSQLInstanceName"
        Me.txtSQLInstanceName.Size = New System.Drawing.Size(194, 21)
        Me.txtSQLInstanceName.TabIndex = 1
        '
        'lblSQLServerInstance
        '
        Me.lblSQLServerInstance.AutoSize = True
        Me.lblSQLServerInstance.Location = New System.Drawing.Point(95, 29)
        Me.lblSQLServerInstance.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblSQLServerInstance.Name = "lblSQLServerInstance"
        Me.lblSQLServerInstance.Size = New System.Drawing.Size(110, 13)
        Me.lblSQLServerInstance.TabIndex = 0
        Me.lblSQLServerInstance.Text = "SQL Server Instance:"
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(117, 161)
        Me.lblPassword.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(57, 13)
        Me.lblPassword.TabIndex = 4
        Me.lblPassword.Text = "Password:"
        '
        'lblUsername
        '
        Me.lblUsername.AutoSize = True
        Me.lblUsername.Location = New System.Drawing.Point(117, 121)
        Me.lblUsername.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblUsername.Name = "lblUsername"
        Me.lblUsername.Size = New System.Drawing.Size(59, 13)
        Me.lblUsername.TabIndex = 2
        Me.lblUsername.Text = "Username:"
        '
        'txtUsername
        '
        Me.txtUsername.Location = New System.Drawing.Point(119, 134)
        Me.txtUsername.Margin = New System.Windows.Forms.Padding(2)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(173, 21)
        Me.txtUsername.TabIndex = 3
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(119, 174)
        Me.txtPassword.Margin = New System.Windows.Forms.Padding(2)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(173, 21)
        Me.txtPassword.TabIndex = 5
        '
        'cmdRefresh
        '
        Me.cmdRefresh.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdRefresh.AutoSize = True
        Me.cmdRefresh.Location = New System.Drawing.Point(15, 258)
        Me.cmdRefresh.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdRefresh.Name = "cmdRefresh"
        Me.cmdRefresh.Size = New System.Drawing.Size(75, 23)
        Me.cmdRefresh.TabIndex = 1
        Me.cmdRefresh.Text = "Refresh"
        Me.cmdRefresh.UseVisualStyleBackColor = True
        '
        'lvwAvailableLogs
        '
        Me.lvwAvailableLogs.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvwAvailableLogs.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2})
        Me.lvwAvailableLogs.FullRowSelect = True
        Me.lvwAvailableLogs.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lvwAvailableLogs.HideSelection = False
        Me.lvwAvailableLogs.Location = New System.Drawing.Point(15, 22)
        Me.lvwAvailableLogs.Margin = New System.Windows.Forms.Padding(2)
        Me.lvwAvailableLogs.MultiSelect = False
        Me.lvwAvailableLogs.Name = "lvwAvailableLogs"
        Me.lvwAvailableLogs.Size = New System.Drawing.Size(476, 232)
        Me.lvwAvailableLogs.SmallImageList = Me.imgLogIcon
        Me.lvwAvailableLogs.TabIndex = 0
        Me.lvwAvailableLogs.UseCompatibleStateImageBehavior = False
        Me.lvwAvailableLogs.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Log Name"
        Me.ColumnHeader1.Width = 568
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Description"
        '
        'imgLogIcon
        '
        Me.imgLogIcon.ImageStream = CType(resources.GetObject("imgLogIcon.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgLogIcon.TransparentColor = System.Drawing.Color.Transparent
        Me.imgLogIcon.Images.SetKeyName(0, "LoggingRecorder.ico")
        '
        'cmdNext
        '
        Me.cmdNext.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdNext.AutoSize = True
        Me.cmdNext.Enabled = False
        Me.cmdNext.Location = New System.Drawing.Point(381, 340)
        Me.cmdNext.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdNext.Name = "cmdNext"
        Me.cmdNext.Size = New System.Drawing.Size(75, 23)
        Me.cmdNext.TabIndex = 2
        Me.cmdNext.Text = "Next"
        Me.cmdNext.UseVisualStyleBackColor = True
        '
        'lblBannerText
        '
        Me.lblBannerText.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblBannerText.BackColor = System.Drawing.Color.Black
        Me.lblBannerText.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBannerText.ForeColor = System.Drawing.Color.White
        Me.lblBannerText.Location = New System.Drawing.Point(1, 0)
        Me.lblBannerText.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblBannerText.Name = "lblBannerText"
        Me.lblBannerText.Padding = New System.Windows.Forms.Padding(2, 0, 0, 0)
        Me.lblBannerText.Size = New System.Drawing.Size(546, 32)
        Me.lblBannerText.TabIndex = 7
        Me.lblBannerText.Text = "Select Database or Catalogue"
        Me.lblBannerText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fraLogs
        '
        Me.fraLogs.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.fraLogs.Controls.Add(Me.lvwAvailableLogs)
        Me.fraLogs.Controls.Add(Me.cmdRefresh)
        Me.fraLogs.Location = New System.Drawing.Point(428, 36)
        Me.fraLogs.Margin = New System.Windows.Forms.Padding(2)
        Me.fraLogs.Name = "fraLogs"
        Me.fraLogs.Padding = New System.Windows.Forms.Padding(2)
        Me.fraLogs.Size = New System.Drawing.Size(508, 289)
        Me.fraLogs.TabIndex = 7
        Me.fraLogs.TabStop = False
        Me.fraLogs.Text = "Available Logs"
        Me.fraLogs.Visible = False
        '
        'cmdBack
        '
        Me.cmdBack.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdBack.AutoSize = True
        Me.cmdBack.Enabled = False
        Me.cmdBack.Location = New System.Drawing.Point(302, 340)
        Me.cmdBack.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdBack.Name = "cmdBack"
        Me.cmdBack.Size = New System.Drawing.Size(75, 23)
        Me.cmdBack.TabIndex = 3
        Me.cmdBack.Text = "Back"
        Me.cmdBack.UseVisualStyleBackColor = True
        '
        'frmServer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.ClientSize = New System.Drawing.Size(546, 373)
        Me.Controls.Add(Me.cmdBack)
        Me.Controls.Add(Me.fraLogs)
        Me.Controls.Add(Me.optDirectConnect)
        Me.Controls.Add(Me.optOpenCatalogue)
        Me.Controls.Add(Me.lblBannerText)
        Me.Controls.Add(Me.cmdNext)
        Me.Controls.Add(Me.fraCatalogue)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.fraDirect)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmServer"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Select Log location"
        Me.fraCatalogue.ResumeLayout(False)
        Me.fraCatalogue.PerformLayout()
        Me.fraDirect.ResumeLayout(False)
        Me.fraDirect.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.fraLogs.ResumeLayout(False)
        Me.fraLogs.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents txtSQLInstanceName As System.Windows.Forms.TextBox
    Friend WithEvents lblSQLServerInstance As System.Windows.Forms.Label
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents lblUsername As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtUsername As System.Windows.Forms.TextBox
    Friend WithEvents optSQLAuth As System.Windows.Forms.RadioButton
    Friend WithEvents optWindowsAuth As System.Windows.Forms.RadioButton
    Friend WithEvents fraCatalogue As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCatalogueFile As System.Windows.Forms.Button
    Friend WithEvents txtCatalogueFile As System.Windows.Forms.TextBox
    Friend WithEvents optOpenCatalogue As System.Windows.Forms.RadioButton
    Friend WithEvents fraDirect As System.Windows.Forms.GroupBox
    Friend WithEvents optDirectConnect As System.Windows.Forms.RadioButton
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents cmdRefresh As System.Windows.Forms.Button
    Friend WithEvents lvwAvailableLogs As System.Windows.Forms.ListView
    Friend WithEvents lblTestingSQL As System.Windows.Forms.Label
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents imgLogIcon As System.Windows.Forms.ImageList
    Friend WithEvents cmdNext As System.Windows.Forms.Button
    Friend WithEvents lblBannerText As System.Windows.Forms.Label
    Friend WithEvents fraLogs As System.Windows.Forms.GroupBox
    Friend WithEvents cmdBack As System.Windows.Forms.Button
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader

End Class
