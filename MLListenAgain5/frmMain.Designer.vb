Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.mnuMain = New System.Windows.Forms.MenuStrip()
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileNew = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFileSave = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileSaveAs = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFileCreateBATFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFileExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCommandLineHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.optStartToday = New System.Windows.Forms.RadioButton()
        Me.optStartCustom = New System.Windows.Forms.RadioButton()
        Me.cmdAudioFormat = New System.Windows.Forms.Button()
        Me.lblPublishToCaption = New System.Windows.Forms.Label()
        Me.cboPublishType = New System.Windows.Forms.ComboBox()
        Me.lblFtpPortCaption = New System.Windows.Forms.Label()
        Me.cmdBrowseFileDest = New System.Windows.Forms.Button()
        Me.chkFtpPassiveMode = New System.Windows.Forms.CheckBox()
        Me.lblFtpUsernameCaption = New System.Windows.Forms.Label()
        Me.lblFtpPasswordCaption = New System.Windows.Forms.Label()
        Me.mskStart = New System.Windows.Forms.MaskedTextBox()
        Me.dtpStart = New System.Windows.Forms.DateTimePicker()
        Me.lblLogCaption = New System.Windows.Forms.Label()
        Me.lblTraceFileCaption = New System.Windows.Forms.Label()
        Me.cmdBrowseTraceFile = New System.Windows.Forms.Button()
        Me.cmdOpenTraceFile = New System.Windows.Forms.Button()
        Me.chkClearTrace = New System.Windows.Forms.CheckBox()
        Me.chkTraceOnSuccess = New System.Windows.Forms.CheckBox()
        Me.chkTraceOnError = New System.Windows.Forms.CheckBox()
        Me.cmdCreate = New System.Windows.Forms.Button()
        Me.lblLogSourceCaption = New System.Windows.Forms.Label()
        Me.lblLogSourceTypeCaption = New System.Windows.Forms.Label()
        Me.lblLogSourceType = New System.Windows.Forms.Label()
        Me.lblLogSource = New System.Windows.Forms.Label()
        Me.optStartOffset = New System.Windows.Forms.RadioButton()
        Me.lblStartTime = New System.Windows.Forms.Label()
        Me.nudStart = New System.Windows.Forms.NumericUpDown()
        Me.lblStartMinus = New System.Windows.Forms.Label()
        Me.lblStartOffsetDays = New System.Windows.Forms.Label()
        Me.lblAudioFormat = New System.Windows.Forms.Label()
        Me.pnlStartTime = New System.Windows.Forms.Panel()
        Me.cmdSelectLog = New System.Windows.Forms.Button()
        Me.cmdImportSettings = New System.Windows.Forms.Button()
        Me.fraInfo = New System.Windows.Forms.GroupBox()
        Me.pbProgress = New System.Windows.Forms.ProgressBar()
        Me.lblInfo = New System.Windows.Forms.Label()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.fraLog = New System.Windows.Forms.GroupBox()
        Me.cmdOpenCatalogueFile = New System.Windows.Forms.Button()
        Me.lblLogName = New System.Windows.Forms.Label()
        Me.fraStartTime = New System.Windows.Forms.GroupBox()
        Me.fraEndTime = New System.Windows.Forms.GroupBox()
        Me.pnlEndTime = New System.Windows.Forms.Panel()
        Me.optEndToday = New System.Windows.Forms.RadioButton()
        Me.optEndCustom = New System.Windows.Forms.RadioButton()
        Me.mskEnd = New System.Windows.Forms.MaskedTextBox()
        Me.lblEndMinus = New System.Windows.Forms.Label()
        Me.dtpEnd = New System.Windows.Forms.DateTimePicker()
        Me.optEndOffset = New System.Windows.Forms.RadioButton()
        Me.lblEndTime = New System.Windows.Forms.Label()
        Me.lblEndOffsetDays = New System.Windows.Forms.Label()
        Me.nudEnd = New System.Windows.Forms.NumericUpDown()
        Me.fraAudioFormat = New System.Windows.Forms.GroupBox()
        Me.fraDestination = New System.Windows.Forms.GroupBox()
        Me.tabDests = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.pnlFTP = New System.Windows.Forms.Panel()
        Me.cmdFtpAddNameTag = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtFTPDest = New GaldeLio.USelectTextBox()
        Me.txtFtpPassword = New GaldeLio.USelectTextBox()
        Me.txtFtpUsername = New GaldeLio.USelectTextBox()
        Me.txtFtpPort = New GaldeLio.USelectTextBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.pnlFile = New System.Windows.Forms.Panel()
        Me.cmdFileAddNameTag = New System.Windows.Forms.Button()
        Me.lblFileDest = New System.Windows.Forms.Label()
        Me.txtFileDest = New GaldeLio.USelectTextBox()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.pnlMixcloud = New System.Windows.Forms.Panel()
        Me.cmdMixcloudAddNameTag = New System.Windows.Forms.Button()
        Me.lblMixcloudAccount = New System.Windows.Forms.Label()
        Me.cmdMixcloudMore = New System.Windows.Forms.Button()
        Me.cmdLoginMixcloud = New System.Windows.Forms.Button()
        Me.lblMixcloudAuthRequired = New System.Windows.Forms.Label()
        Me.lblMixcloudTitle = New System.Windows.Forms.Label()
        Me.txtMixcloudTitle = New GaldeLio.USelectTextBox()
        Me.fraTrace = New System.Windows.Forms.GroupBox()
        Me.txtTraceFile = New GaldeLio.USelectTextBox()
        Me.lblBannerText = New System.Windows.Forms.Label()
        Me.tipMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmsNameTags = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.fraCueFile = New System.Windows.Forms.GroupBox()
        Me.chkCreateCueFile = New System.Windows.Forms.CheckBox()
        Me.mnuMain.SuspendLayout()
        CType(Me.nudStart, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlStartTime.SuspendLayout()
        Me.fraInfo.SuspendLayout()
        Me.fraLog.SuspendLayout()
        Me.fraStartTime.SuspendLayout()
        Me.fraEndTime.SuspendLayout()
        Me.pnlEndTime.SuspendLayout()
        CType(Me.nudEnd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.fraAudioFormat.SuspendLayout()
        Me.fraDestination.SuspendLayout()
        Me.tabDests.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.pnlFTP.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.pnlFile.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.pnlMixcloud.SuspendLayout()
        Me.fraTrace.SuspendLayout()
        Me.fraCueFile.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuMain
        '
        Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuHelp})
        Me.mnuMain.Location = New System.Drawing.Point(0, 0)
        Me.mnuMain.Name = "mnuMain"
        Me.mnuMain.Size = New System.Drawing.Size(633, 24)
        Me.mnuMain.TabIndex = 0
        Me.mnuMain.Text = "MenuStrip1"
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFileNew, Me.mnuFileOpen, Me.ToolStripSeparator1, Me.mnuFileSave, Me.mnuFileSaveAs, Me.ToolStripSeparator2, Me.mnuFileCreateBATFile, Me.ToolStripSeparator5, Me.mnuFileExit})
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Size = New System.Drawing.Size(37, 20)
        Me.mnuFile.Text = "&File"
        '
        'mnuFileNew
        '
        Me.mnuFileNew.Name = "mnuFileNew"
        Me.mnuFileNew.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.N), System.Windows.Forms.Keys)
        Me.mnuFileNew.Size = New System.Drawing.Size(232, 22)
        Me.mnuFileNew.Text = "&New"
        '
        'mnuFileOpen
        '
        Me.mnuFileOpen.Name = "mnuFileOpen"
        Me.mnuFileOpen.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.O), System.Windows.Forms.Keys)
        Me.mnuFileOpen.Size = New System.Drawing.Size(232, 22)
        Me.mnuFileOpen.Text = "&Open Configuration..."
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(229, 6)
        '
        'mnuFileSave
        '
        Me.mnuFileSave.Name = "mnuFileSave"
        Me.mnuFileSave.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.S), System.Windows.Forms.Keys)
        Me.mnuFileSave.Size = New System.Drawing.Size(232, 22)
        Me.mnuFileSave.Text = "&Save Configuration"
        '
        'mnuFileSaveAs
        '
        Me.mnuFileSaveAs.Name = "mnuFileSaveAs"
        Me.mnuFileSaveAs.Size = New System.Drawing.Size(232, 22)
        Me.mnuFileSaveAs.Text = "Save Configuration &As..."
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(229, 6)
        '
        'mnuFileCreateBATFile
        '
        Me.mnuFileCreateBATFile.Name = "mnuFileCreateBATFile"
        Me.mnuFileCreateBATFile.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.B), System.Windows.Forms.Keys)
        Me.mnuFileCreateBATFile.Size = New System.Drawing.Size(232, 22)
        Me.mnuFileCreateBATFile.Text = "Create BAT File..."
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(229, 6)
        '
        'mnuFileExit
        '
        Me.mnuFileExit.Name = "mnuFileExit"
        Me.mnuFileExit.Size = New System.Drawing.Size(232, 22)
        Me.mnuFileExit.Text = "E&xit"
        '
        'mnuHelp
        '
        Me.mnuHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCommandLineHelp, Me.ToolStripSeparator4, Me.mnuAbout})
        Me.mnuHelp.Name = "mnuHelp"
        Me.mnuHelp.Size = New System.Drawing.Size(44, 20)
        Me.mnuHelp.Text = "&Help"
        '
        'mnuCommandLineHelp
        '
        Me.mnuCommandLineHelp.Name = "mnuCommandLineHelp"
        Me.mnuCommandLineHelp.Size = New System.Drawing.Size(188, 22)
        Me.mnuCommandLineHelp.Text = "&Command line help..."
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(185, 6)
        '
        'mnuAbout
        '
        Me.mnuAbout.Name = "mnuAbout"
        Me.mnuAbout.Size = New System.Drawing.Size(188, 22)
        Me.mnuAbout.Text = "&About..."
        '
        'optStartToday
        '
        Me.optStartToday.AutoSize = True
        Me.optStartToday.Checked = True
        Me.optStartToday.Location = New System.Drawing.Point(43, 27)
        Me.optStartToday.Name = "optStartToday"
        Me.optStartToday.Size = New System.Drawing.Size(83, 17)
        Me.optStartToday.TabIndex = 2
        Me.optStartToday.TabStop = True
        Me.optStartToday.Text = "Current day"
        Me.optStartToday.UseVisualStyleBackColor = True
        '
        'optStartCustom
        '
        Me.optStartCustom.AutoSize = True
        Me.optStartCustom.Location = New System.Drawing.Point(44, 81)
        Me.optStartCustom.Name = "optStartCustom"
        Me.optStartCustom.Size = New System.Drawing.Size(76, 17)
        Me.optStartCustom.TabIndex = 7
        Me.optStartCustom.Text = "Fixed day:"
        Me.optStartCustom.UseVisualStyleBackColor = True
        '
        'cmdAudioFormat
        '
        Me.cmdAudioFormat.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAudioFormat.Location = New System.Drawing.Point(528, 17)
        Me.cmdAudioFormat.Name = "cmdAudioFormat"
        Me.cmdAudioFormat.Size = New System.Drawing.Size(75, 23)
        Me.cmdAudioFormat.TabIndex = 2
        Me.cmdAudioFormat.Text = "Change..."
        Me.cmdAudioFormat.UseVisualStyleBackColor = True
        '
        'lblPublishToCaption
        '
        Me.lblPublishToCaption.AutoSize = True
        Me.lblPublishToCaption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPublishToCaption.Location = New System.Drawing.Point(11, 18)
        Me.lblPublishToCaption.Name = "lblPublishToCaption"
        Me.lblPublishToCaption.Size = New System.Drawing.Size(57, 13)
        Me.lblPublishToCaption.TabIndex = 0
        Me.lblPublishToCaption.Text = "Publish to:"
        '
        'cboPublishType
        '
        Me.cboPublishType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPublishType.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboPublishType.FormattingEnabled = True
        Me.cboPublishType.Items.AddRange(New Object() {"File", "FTP", "Mixcloud"})
        Me.cboPublishType.Location = New System.Drawing.Point(14, 34)
        Me.cboPublishType.Name = "cboPublishType"
        Me.cboPublishType.Size = New System.Drawing.Size(112, 21)
        Me.cboPublishType.TabIndex = 1
        '
        'lblFtpPortCaption
        '
        Me.lblFtpPortCaption.AutoSize = True
        Me.lblFtpPortCaption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFtpPortCaption.Location = New System.Drawing.Point(478, 3)
        Me.lblFtpPortCaption.Name = "lblFtpPortCaption"
        Me.lblFtpPortCaption.Size = New System.Drawing.Size(31, 13)
        Me.lblFtpPortCaption.TabIndex = 3
        Me.lblFtpPortCaption.Text = "Port:"
        '
        'cmdBrowseFileDest
        '
        Me.cmdBrowseFileDest.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdBrowseFileDest.Location = New System.Drawing.Point(514, 0)
        Me.cmdBrowseFileDest.Name = "cmdBrowseFileDest"
        Me.cmdBrowseFileDest.Size = New System.Drawing.Size(75, 23)
        Me.cmdBrowseFileDest.TabIndex = 5
        Me.cmdBrowseFileDest.Text = "Browse..."
        Me.cmdBrowseFileDest.UseVisualStyleBackColor = True
        '
        'chkFtpPassiveMode
        '
        Me.chkFtpPassiveMode.AutoSize = True
        Me.chkFtpPassiveMode.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkFtpPassiveMode.Location = New System.Drawing.Point(53, 27)
        Me.chkFtpPassiveMode.Name = "chkFtpPassiveMode"
        Me.chkFtpPassiveMode.Size = New System.Drawing.Size(137, 17)
        Me.chkFtpPassiveMode.TabIndex = 6
        Me.chkFtpPassiveMode.Text = "Use FTP 'Passive Mode'"
        Me.chkFtpPassiveMode.UseVisualStyleBackColor = True
        '
        'lblFtpUsernameCaption
        '
        Me.lblFtpUsernameCaption.AutoSize = True
        Me.lblFtpUsernameCaption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFtpUsernameCaption.Location = New System.Drawing.Point(50, 50)
        Me.lblFtpUsernameCaption.Name = "lblFtpUsernameCaption"
        Me.lblFtpUsernameCaption.Size = New System.Drawing.Size(59, 13)
        Me.lblFtpUsernameCaption.TabIndex = 7
        Me.lblFtpUsernameCaption.Text = "Username:"
        '
        'lblFtpPasswordCaption
        '
        Me.lblFtpPasswordCaption.AutoSize = True
        Me.lblFtpPasswordCaption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFtpPasswordCaption.Location = New System.Drawing.Point(272, 50)
        Me.lblFtpPasswordCaption.Name = "lblFtpPasswordCaption"
        Me.lblFtpPasswordCaption.Size = New System.Drawing.Size(57, 13)
        Me.lblFtpPasswordCaption.TabIndex = 9
        Me.lblFtpPasswordCaption.Text = "Password:"
        '
        'mskStart
        '
        Me.mskStart.AllowPromptAsInput = False
        Me.mskStart.Location = New System.Drawing.Point(43, 0)
        Me.mskStart.Mask = "##:##:##"
        Me.mskStart.Name = "mskStart"
        Me.mskStart.Size = New System.Drawing.Size(57, 21)
        Me.mskStart.TabIndex = 1
        '
        'dtpStart
        '
        Me.dtpStart.Enabled = False
        Me.dtpStart.Location = New System.Drawing.Point(126, 79)
        Me.dtpStart.Name = "dtpStart"
        Me.dtpStart.Size = New System.Drawing.Size(150, 21)
        Me.dtpStart.TabIndex = 8
        '
        'lblLogCaption
        '
        Me.lblLogCaption.AutoSize = True
        Me.lblLogCaption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLogCaption.Location = New System.Drawing.Point(63, 63)
        Me.lblLogCaption.Name = "lblLogCaption"
        Me.lblLogCaption.Size = New System.Drawing.Size(28, 13)
        Me.lblLogCaption.TabIndex = 4
        Me.lblLogCaption.Text = "Log:"
        '
        'lblTraceFileCaption
        '
        Me.lblTraceFileCaption.AutoSize = True
        Me.lblTraceFileCaption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTraceFileCaption.Location = New System.Drawing.Point(20, 25)
        Me.lblTraceFileCaption.Name = "lblTraceFileCaption"
        Me.lblTraceFileCaption.Size = New System.Drawing.Size(45, 13)
        Me.lblTraceFileCaption.TabIndex = 0
        Me.lblTraceFileCaption.Text = "Log file:"
        '
        'cmdBrowseTraceFile
        '
        Me.cmdBrowseTraceFile.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdBrowseTraceFile.Location = New System.Drawing.Point(447, 20)
        Me.cmdBrowseTraceFile.Name = "cmdBrowseTraceFile"
        Me.cmdBrowseTraceFile.Size = New System.Drawing.Size(75, 23)
        Me.cmdBrowseTraceFile.TabIndex = 2
        Me.cmdBrowseTraceFile.Text = "Browse..."
        Me.cmdBrowseTraceFile.UseVisualStyleBackColor = True
        '
        'cmdOpenTraceFile
        '
        Me.cmdOpenTraceFile.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOpenTraceFile.Location = New System.Drawing.Point(528, 20)
        Me.cmdOpenTraceFile.Name = "cmdOpenTraceFile"
        Me.cmdOpenTraceFile.Size = New System.Drawing.Size(75, 23)
        Me.cmdOpenTraceFile.TabIndex = 3
        Me.cmdOpenTraceFile.Text = "Open..."
        Me.cmdOpenTraceFile.UseVisualStyleBackColor = True
        '
        'chkClearTrace
        '
        Me.chkClearTrace.AutoSize = True
        Me.chkClearTrace.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkClearTrace.Location = New System.Drawing.Point(66, 48)
        Me.chkClearTrace.Name = "chkClearTrace"
        Me.chkClearTrace.Size = New System.Drawing.Size(110, 17)
        Me.chkClearTrace.TabIndex = 4
        Me.chkClearTrace.Text = "Clear Log file first"
        Me.chkClearTrace.UseVisualStyleBackColor = True
        '
        'chkTraceOnSuccess
        '
        Me.chkTraceOnSuccess.AutoSize = True
        Me.chkTraceOnSuccess.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkTraceOnSuccess.Location = New System.Drawing.Point(199, 48)
        Me.chkTraceOnSuccess.Name = "chkTraceOnSuccess"
        Me.chkTraceOnSuccess.Size = New System.Drawing.Size(98, 17)
        Me.chkTraceOnSuccess.TabIndex = 5
        Me.chkTraceOnSuccess.Text = "Log on success"
        Me.chkTraceOnSuccess.UseVisualStyleBackColor = True
        '
        'chkTraceOnError
        '
        Me.chkTraceOnError.AutoSize = True
        Me.chkTraceOnError.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkTraceOnError.Location = New System.Drawing.Point(313, 48)
        Me.chkTraceOnError.Name = "chkTraceOnError"
        Me.chkTraceOnError.Size = New System.Drawing.Size(214, 17)
        Me.chkTraceOnError.TabIndex = 6
        Me.chkTraceOnError.Text = "Log on failure or file length discrepancy"
        Me.chkTraceOnError.UseVisualStyleBackColor = True
        '
        'cmdCreate
        '
        Me.cmdCreate.Image = CType(resources.GetObject("cmdCreate.Image"), System.Drawing.Image)
        Me.cmdCreate.Location = New System.Drawing.Point(546, 668)
        Me.cmdCreate.Name = "cmdCreate"
        Me.cmdCreate.Padding = New System.Windows.Forms.Padding(0, 4, 0, 0)
        Me.cmdCreate.Size = New System.Drawing.Size(75, 62)
        Me.cmdCreate.TabIndex = 9
        Me.cmdCreate.Text = "Create"
        Me.cmdCreate.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.cmdCreate.UseVisualStyleBackColor = True
        '
        'lblLogSourceCaption
        '
        Me.lblLogSourceCaption.AutoSize = True
        Me.lblLogSourceCaption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLogSourceCaption.Location = New System.Drawing.Point(27, 43)
        Me.lblLogSourceCaption.Name = "lblLogSourceCaption"
        Me.lblLogSourceCaption.Size = New System.Drawing.Size(64, 13)
        Me.lblLogSourceCaption.TabIndex = 2
        Me.lblLogSourceCaption.Text = "Log Source:"
        '
        'lblLogSourceTypeCaption
        '
        Me.lblLogSourceTypeCaption.AutoSize = True
        Me.lblLogSourceTypeCaption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLogSourceTypeCaption.Location = New System.Drawing.Point(20, 23)
        Me.lblLogSourceTypeCaption.Name = "lblLogSourceTypeCaption"
        Me.lblLogSourceTypeCaption.Size = New System.Drawing.Size(71, 13)
        Me.lblLogSourceTypeCaption.TabIndex = 0
        Me.lblLogSourceTypeCaption.Text = "Source Type:"
        '
        'lblLogSourceType
        '
        Me.lblLogSourceType.AutoSize = True
        Me.lblLogSourceType.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLogSourceType.Location = New System.Drawing.Point(94, 23)
        Me.lblLogSourceType.Name = "lblLogSourceType"
        Me.lblLogSourceType.Size = New System.Drawing.Size(15, 13)
        Me.lblLogSourceType.TabIndex = 1
        Me.lblLogSourceType.Text = "#"
        '
        'lblLogSource
        '
        Me.lblLogSource.AutoSize = True
        Me.lblLogSource.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLogSource.Location = New System.Drawing.Point(94, 43)
        Me.lblLogSource.Name = "lblLogSource"
        Me.lblLogSource.Size = New System.Drawing.Size(147, 13)
        Me.lblLogSource.TabIndex = 3
        Me.lblLogSource.Text = "<no Catalogue file selected>"
        '
        'optStartOffset
        '
        Me.optStartOffset.AutoSize = True
        Me.optStartOffset.Location = New System.Drawing.Point(43, 52)
        Me.optStartOffset.Name = "optStartOffset"
        Me.optStartOffset.Size = New System.Drawing.Size(144, 17)
        Me.optStartOffset.TabIndex = 3
        Me.optStartOffset.TabStop = True
        Me.optStartOffset.Text = "Offset from current day:"
        Me.optStartOffset.UseVisualStyleBackColor = True
        '
        'lblStartTime
        '
        Me.lblStartTime.AutoSize = True
        Me.lblStartTime.Location = New System.Drawing.Point(1, 3)
        Me.lblStartTime.Name = "lblStartTime"
        Me.lblStartTime.Size = New System.Drawing.Size(33, 13)
        Me.lblStartTime.TabIndex = 0
        Me.lblStartTime.Text = "Time:"
        '
        'nudStart
        '
        Me.nudStart.Enabled = False
        Me.nudStart.Location = New System.Drawing.Point(198, 52)
        Me.nudStart.Maximum = New Decimal(New Integer() {9999, 0, 0, 0})
        Me.nudStart.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudStart.Name = "nudStart"
        Me.nudStart.Size = New System.Drawing.Size(42, 21)
        Me.nudStart.TabIndex = 5
        Me.nudStart.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lblStartMinus
        '
        Me.lblStartMinus.AutoSize = True
        Me.lblStartMinus.Enabled = False
        Me.lblStartMinus.Location = New System.Drawing.Point(185, 54)
        Me.lblStartMinus.Name = "lblStartMinus"
        Me.lblStartMinus.Size = New System.Drawing.Size(11, 13)
        Me.lblStartMinus.TabIndex = 4
        Me.lblStartMinus.Text = "-"
        '
        'lblStartOffsetDays
        '
        Me.lblStartOffsetDays.AutoSize = True
        Me.lblStartOffsetDays.Enabled = False
        Me.lblStartOffsetDays.Location = New System.Drawing.Point(246, 54)
        Me.lblStartOffsetDays.Name = "lblStartOffsetDays"
        Me.lblStartOffsetDays.Size = New System.Drawing.Size(30, 13)
        Me.lblStartOffsetDays.TabIndex = 6
        Me.lblStartOffsetDays.Text = "days"
        '
        'lblAudioFormat
        '
        Me.lblAudioFormat.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblAudioFormat.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAudioFormat.Location = New System.Drawing.Point(14, 18)
        Me.lblAudioFormat.Name = "lblAudioFormat"
        Me.lblAudioFormat.Padding = New System.Windows.Forms.Padding(2, 0, 0, 0)
        Me.lblAudioFormat.Size = New System.Drawing.Size(499, 22)
        Me.lblAudioFormat.TabIndex = 1
        Me.lblAudioFormat.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlStartTime
        '
        Me.pnlStartTime.Controls.Add(Me.optStartToday)
        Me.pnlStartTime.Controls.Add(Me.optStartCustom)
        Me.pnlStartTime.Controls.Add(Me.mskStart)
        Me.pnlStartTime.Controls.Add(Me.lblStartMinus)
        Me.pnlStartTime.Controls.Add(Me.dtpStart)
        Me.pnlStartTime.Controls.Add(Me.optStartOffset)
        Me.pnlStartTime.Controls.Add(Me.lblStartTime)
        Me.pnlStartTime.Controls.Add(Me.lblStartOffsetDays)
        Me.pnlStartTime.Controls.Add(Me.nudStart)
        Me.pnlStartTime.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlStartTime.Location = New System.Drawing.Point(10, 20)
        Me.pnlStartTime.Name = "pnlStartTime"
        Me.pnlStartTime.Size = New System.Drawing.Size(284, 110)
        Me.pnlStartTime.TabIndex = 0
        '
        'cmdSelectLog
        '
        Me.cmdSelectLog.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdSelectLog.Location = New System.Drawing.Point(497, 18)
        Me.cmdSelectLog.Name = "cmdSelectLog"
        Me.cmdSelectLog.Size = New System.Drawing.Size(90, 23)
        Me.cmdSelectLog.TabIndex = 6
        Me.cmdSelectLog.Text = "Select Log..."
        Me.cmdSelectLog.UseVisualStyleBackColor = True
        '
        'cmdImportSettings
        '
        Me.cmdImportSettings.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdImportSettings.Location = New System.Drawing.Point(513, 29)
        Me.cmdImportSettings.Name = "cmdImportSettings"
        Me.cmdImportSettings.Size = New System.Drawing.Size(116, 23)
        Me.cmdImportSettings.TabIndex = 2
        Me.cmdImportSettings.Text = "Import Settings..."
        Me.tipMain.SetToolTip(Me.cmdImportSettings, "Import some or all settings from another Listen Again configuration file")
        Me.cmdImportSettings.UseVisualStyleBackColor = True
        '
        'fraInfo
        '
        Me.fraInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraInfo.Controls.Add(Me.pbProgress)
        Me.fraInfo.Controls.Add(Me.lblInfo)
        Me.fraInfo.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraInfo.Location = New System.Drawing.Point(8, 662)
        Me.fraInfo.Name = "fraInfo"
        Me.fraInfo.Size = New System.Drawing.Size(527, 68)
        Me.fraInfo.TabIndex = 8
        Me.fraInfo.TabStop = False
        Me.fraInfo.Text = "Info"
        '
        'pbProgress
        '
        Me.pbProgress.Location = New System.Drawing.Point(23, 38)
        Me.pbProgress.Name = "pbProgress"
        Me.pbProgress.Size = New System.Drawing.Size(476, 13)
        Me.pbProgress.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.pbProgress.TabIndex = 1
        '
        'lblInfo
        '
        Me.lblInfo.AutoSize = True
        Me.lblInfo.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInfo.Location = New System.Drawing.Point(20, 22)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(15, 13)
        Me.lblInfo.TabIndex = 0
        Me.lblInfo.Text = "#"
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.Location = New System.Drawing.Point(466, 668)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Padding = New System.Windows.Forms.Padding(0, 4, 0, 0)
        Me.cmdCancel.Size = New System.Drawing.Size(75, 62)
        Me.cmdCancel.TabIndex = 10
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.cmdCancel.UseVisualStyleBackColor = True
        Me.cmdCancel.Visible = False
        '
        'fraLog
        '
        Me.fraLog.Controls.Add(Me.cmdOpenCatalogueFile)
        Me.fraLog.Controls.Add(Me.lblLogName)
        Me.fraLog.Controls.Add(Me.lblLogCaption)
        Me.fraLog.Controls.Add(Me.lblLogSourceCaption)
        Me.fraLog.Controls.Add(Me.cmdSelectLog)
        Me.fraLog.Controls.Add(Me.lblLogSourceTypeCaption)
        Me.fraLog.Controls.Add(Me.lblLogSourceType)
        Me.fraLog.Controls.Add(Me.lblLogSource)
        Me.fraLog.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraLog.Location = New System.Drawing.Point(8, 60)
        Me.fraLog.Name = "fraLog"
        Me.fraLog.Size = New System.Drawing.Size(613, 86)
        Me.fraLog.TabIndex = 2
        Me.fraLog.TabStop = False
        Me.fraLog.Text = "Log"
        '
        'cmdOpenCatalogueFile
        '
        Me.cmdOpenCatalogueFile.Enabled = False
        Me.cmdOpenCatalogueFile.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOpenCatalogueFile.Location = New System.Drawing.Point(497, 43)
        Me.cmdOpenCatalogueFile.Name = "cmdOpenCatalogueFile"
        Me.cmdOpenCatalogueFile.Size = New System.Drawing.Size(90, 23)
        Me.cmdOpenCatalogueFile.TabIndex = 7
        Me.cmdOpenCatalogueFile.Text = "Open..."
        Me.tipMain.SetToolTip(Me.cmdOpenCatalogueFile, "Open the Catalogue file")
        Me.cmdOpenCatalogueFile.UseVisualStyleBackColor = True
        '
        'lblLogName
        '
        Me.lblLogName.AutoSize = True
        Me.lblLogName.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLogName.Location = New System.Drawing.Point(94, 63)
        Me.lblLogName.Name = "lblLogName"
        Me.lblLogName.Size = New System.Drawing.Size(15, 13)
        Me.lblLogName.TabIndex = 5
        Me.lblLogName.Text = "#"
        '
        'fraStartTime
        '
        Me.fraStartTime.Controls.Add(Me.pnlStartTime)
        Me.fraStartTime.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraStartTime.Location = New System.Drawing.Point(8, 152)
        Me.fraStartTime.Name = "fraStartTime"
        Me.fraStartTime.Size = New System.Drawing.Size(300, 136)
        Me.fraStartTime.TabIndex = 3
        Me.fraStartTime.TabStop = False
        Me.fraStartTime.Text = "Start Time"
        '
        'fraEndTime
        '
        Me.fraEndTime.Controls.Add(Me.pnlEndTime)
        Me.fraEndTime.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraEndTime.Location = New System.Drawing.Point(321, 152)
        Me.fraEndTime.Name = "fraEndTime"
        Me.fraEndTime.Size = New System.Drawing.Size(300, 136)
        Me.fraEndTime.TabIndex = 4
        Me.fraEndTime.TabStop = False
        Me.fraEndTime.Text = "End Time"
        '
        'pnlEndTime
        '
        Me.pnlEndTime.Controls.Add(Me.optEndToday)
        Me.pnlEndTime.Controls.Add(Me.optEndCustom)
        Me.pnlEndTime.Controls.Add(Me.mskEnd)
        Me.pnlEndTime.Controls.Add(Me.lblEndMinus)
        Me.pnlEndTime.Controls.Add(Me.dtpEnd)
        Me.pnlEndTime.Controls.Add(Me.optEndOffset)
        Me.pnlEndTime.Controls.Add(Me.lblEndTime)
        Me.pnlEndTime.Controls.Add(Me.lblEndOffsetDays)
        Me.pnlEndTime.Controls.Add(Me.nudEnd)
        Me.pnlEndTime.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlEndTime.Location = New System.Drawing.Point(10, 20)
        Me.pnlEndTime.Name = "pnlEndTime"
        Me.pnlEndTime.Size = New System.Drawing.Size(284, 110)
        Me.pnlEndTime.TabIndex = 0
        '
        'optEndToday
        '
        Me.optEndToday.AutoSize = True
        Me.optEndToday.Checked = True
        Me.optEndToday.Location = New System.Drawing.Point(43, 27)
        Me.optEndToday.Name = "optEndToday"
        Me.optEndToday.Size = New System.Drawing.Size(83, 17)
        Me.optEndToday.TabIndex = 2
        Me.optEndToday.TabStop = True
        Me.optEndToday.Text = "Current day"
        Me.optEndToday.UseVisualStyleBackColor = True
        '
        'optEndCustom
        '
        Me.optEndCustom.AutoSize = True
        Me.optEndCustom.Location = New System.Drawing.Point(44, 81)
        Me.optEndCustom.Name = "optEndCustom"
        Me.optEndCustom.Size = New System.Drawing.Size(76, 17)
        Me.optEndCustom.TabIndex = 7
        Me.optEndCustom.Text = "Fixed day:"
        Me.optEndCustom.UseVisualStyleBackColor = True
        '
        'mskEnd
        '
        Me.mskEnd.AllowPromptAsInput = False
        Me.mskEnd.Location = New System.Drawing.Point(43, 0)
        Me.mskEnd.Mask = "##:##:##"
        Me.mskEnd.Name = "mskEnd"
        Me.mskEnd.Size = New System.Drawing.Size(57, 21)
        Me.mskEnd.TabIndex = 1
        '
        'lblEndMinus
        '
        Me.lblEndMinus.AutoSize = True
        Me.lblEndMinus.Enabled = False
        Me.lblEndMinus.Location = New System.Drawing.Point(185, 54)
        Me.lblEndMinus.Name = "lblEndMinus"
        Me.lblEndMinus.Size = New System.Drawing.Size(11, 13)
        Me.lblEndMinus.TabIndex = 4
        Me.lblEndMinus.Text = "-"
        '
        'dtpEnd
        '
        Me.dtpEnd.Enabled = False
        Me.dtpEnd.Location = New System.Drawing.Point(126, 79)
        Me.dtpEnd.Name = "dtpEnd"
        Me.dtpEnd.Size = New System.Drawing.Size(143, 21)
        Me.dtpEnd.TabIndex = 8
        '
        'optEndOffset
        '
        Me.optEndOffset.AutoSize = True
        Me.optEndOffset.Location = New System.Drawing.Point(43, 52)
        Me.optEndOffset.Name = "optEndOffset"
        Me.optEndOffset.Size = New System.Drawing.Size(144, 17)
        Me.optEndOffset.TabIndex = 3
        Me.optEndOffset.TabStop = True
        Me.optEndOffset.Text = "Offset from current day:"
        Me.optEndOffset.UseVisualStyleBackColor = True
        '
        'lblEndTime
        '
        Me.lblEndTime.AutoSize = True
        Me.lblEndTime.Location = New System.Drawing.Point(1, 3)
        Me.lblEndTime.Name = "lblEndTime"
        Me.lblEndTime.Size = New System.Drawing.Size(33, 13)
        Me.lblEndTime.TabIndex = 0
        Me.lblEndTime.Text = "Time:"
        '
        'lblEndOffsetDays
        '
        Me.lblEndOffsetDays.AutoSize = True
        Me.lblEndOffsetDays.Enabled = False
        Me.lblEndOffsetDays.Location = New System.Drawing.Point(246, 54)
        Me.lblEndOffsetDays.Name = "lblEndOffsetDays"
        Me.lblEndOffsetDays.Size = New System.Drawing.Size(30, 13)
        Me.lblEndOffsetDays.TabIndex = 6
        Me.lblEndOffsetDays.Text = "days"
        '
        'nudEnd
        '
        Me.nudEnd.Enabled = False
        Me.nudEnd.Location = New System.Drawing.Point(198, 52)
        Me.nudEnd.Maximum = New Decimal(New Integer() {9999, 0, 0, 0})
        Me.nudEnd.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudEnd.Name = "nudEnd"
        Me.nudEnd.Size = New System.Drawing.Size(42, 21)
        Me.nudEnd.TabIndex = 5
        Me.nudEnd.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'fraAudioFormat
        '
        Me.fraAudioFormat.Controls.Add(Me.lblAudioFormat)
        Me.fraAudioFormat.Controls.Add(Me.cmdAudioFormat)
        Me.fraAudioFormat.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraAudioFormat.Location = New System.Drawing.Point(8, 316)
        Me.fraAudioFormat.Name = "fraAudioFormat"
        Me.fraAudioFormat.Size = New System.Drawing.Size(613, 52)
        Me.fraAudioFormat.TabIndex = 5
        Me.fraAudioFormat.TabStop = False
        Me.fraAudioFormat.Text = "Output Audio Format"
        '
        'fraDestination
        '
        Me.fraDestination.Controls.Add(Me.tabDests)
        Me.fraDestination.Controls.Add(Me.lblPublishToCaption)
        Me.fraDestination.Controls.Add(Me.cboPublishType)
        Me.fraDestination.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraDestination.Location = New System.Drawing.Point(8, 374)
        Me.fraDestination.Name = "fraDestination"
        Me.fraDestination.Size = New System.Drawing.Size(613, 147)
        Me.fraDestination.TabIndex = 6
        Me.fraDestination.TabStop = False
        Me.fraDestination.Text = "Destination"
        '
        'tabDests
        '
        Me.tabDests.Controls.Add(Me.TabPage1)
        Me.tabDests.Controls.Add(Me.TabPage2)
        Me.tabDests.Controls.Add(Me.TabPage3)
        Me.tabDests.Location = New System.Drawing.Point(14, 57)
        Me.tabDests.Name = "tabDests"
        Me.tabDests.SelectedIndex = 0
        Me.tabDests.Size = New System.Drawing.Size(589, 84)
        Me.tabDests.TabIndex = 11
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.pnlFTP)
        Me.TabPage1.Location = New System.Drawing.Point(4, 23)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(593, 42)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "FTP"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'pnlFTP
        '
        Me.pnlFTP.Controls.Add(Me.cmdFtpAddNameTag)
        Me.pnlFTP.Controls.Add(Me.Label1)
        Me.pnlFTP.Controls.Add(Me.txtFTPDest)
        Me.pnlFTP.Controls.Add(Me.txtFtpPassword)
        Me.pnlFTP.Controls.Add(Me.txtFtpUsername)
        Me.pnlFTP.Controls.Add(Me.lblFtpPortCaption)
        Me.pnlFTP.Controls.Add(Me.txtFtpPort)
        Me.pnlFTP.Controls.Add(Me.lblFtpPasswordCaption)
        Me.pnlFTP.Controls.Add(Me.chkFtpPassiveMode)
        Me.pnlFTP.Controls.Add(Me.lblFtpUsernameCaption)
        Me.pnlFTP.Location = New System.Drawing.Point(3, 3)
        Me.pnlFTP.Name = "pnlFTP"
        Me.pnlFTP.Size = New System.Drawing.Size(590, 77)
        Me.pnlFTP.TabIndex = 0
        '
        'cmdFtpAddNameTag
        '
        Me.cmdFtpAddNameTag.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdFtpAddNameTag.Image = CType(resources.GetObject("cmdFtpAddNameTag.Image"), System.Drawing.Image)
        Me.cmdFtpAddNameTag.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdFtpAddNameTag.Location = New System.Drawing.Point(412, 0)
        Me.cmdFtpAddNameTag.Name = "cmdFtpAddNameTag"
        Me.cmdFtpAddNameTag.Padding = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.cmdFtpAddNameTag.Size = New System.Drawing.Size(60, 23)
        Me.cmdFtpAddNameTag.TabIndex = 14
        Me.cmdFtpAddNameTag.Text = "Add"
        Me.tipMain.SetToolTip(Me.cmdFtpAddNameTag, "Insert a dynamic tag at the current cursor position")
        Me.cmdFtpAddNameTag.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(7, 3)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(33, 13)
        Me.Label1.TabIndex = 11
        Me.Label1.Text = "ftp://"
        '
        'txtFTPDest
        '
        Me.txtFTPDest.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFTPDest.Location = New System.Drawing.Point(41, 0)
        Me.txtFTPDest.Name = "txtFTPDest"
        Me.txtFTPDest.Size = New System.Drawing.Size(365, 21)
        Me.txtFTPDest.TabIndex = 2
        Me.txtFTPDest.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Normal
        '
        'txtFtpPassword
        '
        Me.txtFtpPassword.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFtpPassword.Location = New System.Drawing.Point(339, 47)
        Me.txtFtpPassword.Name = "txtFtpPassword"
        Me.txtFtpPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtFtpPassword.Size = New System.Drawing.Size(133, 21)
        Me.txtFtpPassword.TabIndex = 10
        Me.txtFtpPassword.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Normal
        '
        'txtFtpUsername
        '
        Me.txtFtpUsername.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFtpUsername.Location = New System.Drawing.Point(113, 47)
        Me.txtFtpUsername.Name = "txtFtpUsername"
        Me.txtFtpUsername.Size = New System.Drawing.Size(153, 21)
        Me.txtFtpUsername.TabIndex = 8
        Me.txtFtpUsername.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Normal
        '
        'txtFtpPort
        '
        Me.txtFtpPort.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFtpPort.Location = New System.Drawing.Point(515, 0)
        Me.txtFtpPort.MaxLength = 5
        Me.txtFtpPort.Name = "txtFtpPort"
        Me.txtFtpPort.Size = New System.Drawing.Size(75, 21)
        Me.txtFtpPort.TabIndex = 4
        Me.txtFtpPort.Text = "21"
        Me.txtFtpPort.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Normal
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.pnlFile)
        Me.TabPage2.Location = New System.Drawing.Point(4, 23)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(593, 42)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "File"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'pnlFile
        '
        Me.pnlFile.Controls.Add(Me.cmdFileAddNameTag)
        Me.pnlFile.Controls.Add(Me.lblFileDest)
        Me.pnlFile.Controls.Add(Me.txtFileDest)
        Me.pnlFile.Controls.Add(Me.cmdBrowseFileDest)
        Me.pnlFile.Location = New System.Drawing.Point(4, 3)
        Me.pnlFile.Name = "pnlFile"
        Me.pnlFile.Size = New System.Drawing.Size(589, 77)
        Me.pnlFile.TabIndex = 0
        '
        'cmdFileAddNameTag
        '
        Me.cmdFileAddNameTag.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdFileAddNameTag.Image = CType(resources.GetObject("cmdFileAddNameTag.Image"), System.Drawing.Image)
        Me.cmdFileAddNameTag.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdFileAddNameTag.Location = New System.Drawing.Point(448, 0)
        Me.cmdFileAddNameTag.Name = "cmdFileAddNameTag"
        Me.cmdFileAddNameTag.Padding = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.cmdFileAddNameTag.Size = New System.Drawing.Size(60, 23)
        Me.cmdFileAddNameTag.TabIndex = 14
        Me.cmdFileAddNameTag.Text = "Add"
        Me.tipMain.SetToolTip(Me.cmdFileAddNameTag, "Insert a dynamic tag at the current cursor position")
        Me.cmdFileAddNameTag.UseVisualStyleBackColor = True
        '
        'lblFileDest
        '
        Me.lblFileDest.AutoSize = True
        Me.lblFileDest.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFileDest.Location = New System.Drawing.Point(6, 3)
        Me.lblFileDest.Name = "lblFileDest"
        Me.lblFileDest.Size = New System.Drawing.Size(27, 13)
        Me.lblFileDest.TabIndex = 7
        Me.lblFileDest.Text = "File:"
        '
        'txtFileDest
        '
        Me.txtFileDest.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFileDest.Location = New System.Drawing.Point(40, 0)
        Me.txtFileDest.Name = "txtFileDest"
        Me.txtFileDest.Size = New System.Drawing.Size(402, 21)
        Me.txtFileDest.TabIndex = 6
        Me.txtFileDest.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Normal
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.pnlMixcloud)
        Me.TabPage3.Location = New System.Drawing.Point(4, 23)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(581, 57)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Mixcloud"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'pnlMixcloud
        '
        Me.pnlMixcloud.Controls.Add(Me.cmdMixcloudAddNameTag)
        Me.pnlMixcloud.Controls.Add(Me.lblMixcloudAccount)
        Me.pnlMixcloud.Controls.Add(Me.cmdMixcloudMore)
        Me.pnlMixcloud.Controls.Add(Me.cmdLoginMixcloud)
        Me.pnlMixcloud.Controls.Add(Me.lblMixcloudAuthRequired)
        Me.pnlMixcloud.Controls.Add(Me.lblMixcloudTitle)
        Me.pnlMixcloud.Controls.Add(Me.txtMixcloudTitle)
        Me.pnlMixcloud.Location = New System.Drawing.Point(4, 3)
        Me.pnlMixcloud.Name = "pnlMixcloud"
        Me.pnlMixcloud.Size = New System.Drawing.Size(589, 77)
        Me.pnlMixcloud.TabIndex = 0
        '
        'cmdMixcloudAddNameTag
        '
        Me.cmdMixcloudAddNameTag.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdMixcloudAddNameTag.Image = CType(resources.GetObject("cmdMixcloudAddNameTag.Image"), System.Drawing.Image)
        Me.cmdMixcloudAddNameTag.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdMixcloudAddNameTag.Location = New System.Drawing.Point(448, 0)
        Me.cmdMixcloudAddNameTag.Name = "cmdMixcloudAddNameTag"
        Me.cmdMixcloudAddNameTag.Padding = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.cmdMixcloudAddNameTag.Size = New System.Drawing.Size(60, 23)
        Me.cmdMixcloudAddNameTag.TabIndex = 13
        Me.cmdMixcloudAddNameTag.Text = "Add"
        Me.tipMain.SetToolTip(Me.cmdMixcloudAddNameTag, "Insert a dynamic tag at the current cursor position")
        Me.cmdMixcloudAddNameTag.UseVisualStyleBackColor = True
        '
        'lblMixcloudAccount
        '
        Me.lblMixcloudAccount.AutoEllipsis = True
        Me.lblMixcloudAccount.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMixcloudAccount.Location = New System.Drawing.Point(37, 57)
        Me.lblMixcloudAccount.Name = "lblMixcloudAccount"
        Me.lblMixcloudAccount.Size = New System.Drawing.Size(544, 13)
        Me.lblMixcloudAccount.TabIndex = 12
        Me.lblMixcloudAccount.Text = "This item will be published to the Mixcloud account '#MIXACCOUNT#'."
        Me.lblMixcloudAccount.Visible = False
        '
        'cmdMixcloudMore
        '
        Me.cmdMixcloudMore.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdMixcloudMore.Location = New System.Drawing.Point(514, 0)
        Me.cmdMixcloudMore.Name = "cmdMixcloudMore"
        Me.cmdMixcloudMore.Size = New System.Drawing.Size(75, 23)
        Me.cmdMixcloudMore.TabIndex = 11
        Me.cmdMixcloudMore.Text = "More..."
        Me.tipMain.SetToolTip(Me.cmdMixcloudMore, "Edit more details")
        Me.cmdMixcloudMore.UseVisualStyleBackColor = True
        '
        'cmdLoginMixcloud
        '
        Me.cmdLoginMixcloud.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdLoginMixcloud.Location = New System.Drawing.Point(40, 28)
        Me.cmdLoginMixcloud.Name = "cmdLoginMixcloud"
        Me.cmdLoginMixcloud.Size = New System.Drawing.Size(149, 23)
        Me.cmdLoginMixcloud.TabIndex = 10
        Me.cmdLoginMixcloud.Text = "Login to Mixcloud..."
        Me.cmdLoginMixcloud.UseVisualStyleBackColor = True
        '
        'lblMixcloudAuthRequired
        '
        Me.lblMixcloudAuthRequired.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblMixcloudAuthRequired.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblMixcloudAuthRequired.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMixcloudAuthRequired.Location = New System.Drawing.Point(201, 28)
        Me.lblMixcloudAuthRequired.Name = "lblMixcloudAuthRequired"
        Me.lblMixcloudAuthRequired.Size = New System.Drawing.Size(251, 23)
        Me.lblMixcloudAuthRequired.TabIndex = 9
        Me.lblMixcloudAuthRequired.Text = "You will need to login to Mixcloud to continue"
        Me.lblMixcloudAuthRequired.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblMixcloudAuthRequired.Visible = False
        '
        'lblMixcloudTitle
        '
        Me.lblMixcloudTitle.AutoSize = True
        Me.lblMixcloudTitle.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMixcloudTitle.Location = New System.Drawing.Point(6, 3)
        Me.lblMixcloudTitle.Name = "lblMixcloudTitle"
        Me.lblMixcloudTitle.Size = New System.Drawing.Size(31, 13)
        Me.lblMixcloudTitle.TabIndex = 8
        Me.lblMixcloudTitle.Text = "Title:"
        '
        'txtMixcloudTitle
        '
        Me.txtMixcloudTitle.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMixcloudTitle.Location = New System.Drawing.Point(40, 0)
        Me.txtMixcloudTitle.Name = "txtMixcloudTitle"
        Me.txtMixcloudTitle.Size = New System.Drawing.Size(402, 21)
        Me.txtMixcloudTitle.TabIndex = 7
        Me.txtMixcloudTitle.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Normal
        '
        'fraTrace
        '
        Me.fraTrace.Controls.Add(Me.lblTraceFileCaption)
        Me.fraTrace.Controls.Add(Me.cmdBrowseTraceFile)
        Me.fraTrace.Controls.Add(Me.cmdOpenTraceFile)
        Me.fraTrace.Controls.Add(Me.chkClearTrace)
        Me.fraTrace.Controls.Add(Me.chkTraceOnSuccess)
        Me.fraTrace.Controls.Add(Me.chkTraceOnError)
        Me.fraTrace.Controls.Add(Me.txtTraceFile)
        Me.fraTrace.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraTrace.Location = New System.Drawing.Point(8, 579)
        Me.fraTrace.Name = "fraTrace"
        Me.fraTrace.Size = New System.Drawing.Size(613, 77)
        Me.fraTrace.TabIndex = 7
        Me.fraTrace.TabStop = False
        Me.fraTrace.Text = "Log File"
        '
        'txtTraceFile
        '
        Me.txtTraceFile.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTraceFile.Location = New System.Drawing.Point(66, 20)
        Me.txtTraceFile.Name = "txtTraceFile"
        Me.txtTraceFile.Size = New System.Drawing.Size(375, 21)
        Me.txtTraceFile.TabIndex = 1
        Me.txtTraceFile.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Normal
        '
        'lblBannerText
        '
        Me.lblBannerText.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblBannerText.BackColor = System.Drawing.Color.Black
        Me.lblBannerText.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBannerText.ForeColor = System.Drawing.Color.White
        Me.lblBannerText.Location = New System.Drawing.Point(-1, 24)
        Me.lblBannerText.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblBannerText.Name = "lblBannerText"
        Me.lblBannerText.Padding = New System.Windows.Forms.Padding(2, 0, 0, 0)
        Me.lblBannerText.Size = New System.Drawing.Size(634, 33)
        Me.lblBannerText.TabIndex = 1
        Me.lblBannerText.Text = "Listen Again Creator"
        Me.lblBannerText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cmsNameTags
        '
        Me.cmsNameTags.Name = "cmsNameTags"
        Me.cmsNameTags.Size = New System.Drawing.Size(61, 4)
        '
        'fraCueFile
        '
        Me.fraCueFile.Controls.Add(Me.chkCreateCueFile)
        Me.fraCueFile.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraCueFile.Location = New System.Drawing.Point(8, 527)
        Me.fraCueFile.Name = "fraCueFile"
        Me.fraCueFile.Size = New System.Drawing.Size(613, 45)
        Me.fraCueFile.TabIndex = 11
        Me.fraCueFile.TabStop = False
        Me.fraCueFile.Text = "CUE File"
        '
        'chkCreateCueFile
        '
        Me.chkCreateCueFile.AutoSize = True
        Me.chkCreateCueFile.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkCreateCueFile.Location = New System.Drawing.Point(14, 21)
        Me.chkCreateCueFile.Name = "chkCreateCueFile"
        Me.chkCreateCueFile.Size = New System.Drawing.Size(190, 17)
        Me.chkCreateCueFile.TabIndex = 0
        Me.chkCreateCueFile.Text = "Create a CUE file for the audio file"
        Me.chkCreateCueFile.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(633, 736)
        Me.Controls.Add(Me.fraCueFile)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdImportSettings)
        Me.Controls.Add(Me.lblBannerText)
        Me.Controls.Add(Me.fraTrace)
        Me.Controls.Add(Me.fraDestination)
        Me.Controls.Add(Me.fraAudioFormat)
        Me.Controls.Add(Me.fraEndTime)
        Me.Controls.Add(Me.fraStartTime)
        Me.Controls.Add(Me.fraLog)
        Me.Controls.Add(Me.fraInfo)
        Me.Controls.Add(Me.cmdCreate)
        Me.Controls.Add(Me.mnuMain)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuMain
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.mnuMain.ResumeLayout(False)
        Me.mnuMain.PerformLayout()
        CType(Me.nudStart, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlStartTime.ResumeLayout(False)
        Me.pnlStartTime.PerformLayout()
        Me.fraInfo.ResumeLayout(False)
        Me.fraInfo.PerformLayout()
        Me.fraLog.ResumeLayout(False)
        Me.fraLog.PerformLayout()
        Me.fraStartTime.ResumeLayout(False)
        Me.fraEndTime.ResumeLayout(False)
        Me.pnlEndTime.ResumeLayout(False)
        Me.pnlEndTime.PerformLayout()
        CType(Me.nudEnd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.fraAudioFormat.ResumeLayout(False)
        Me.fraDestination.ResumeLayout(False)
        Me.fraDestination.PerformLayout()
        Me.tabDests.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.pnlFTP.ResumeLayout(False)
        Me.pnlFTP.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.pnlFile.ResumeLayout(False)
        Me.pnlFile.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.pnlMixcloud.ResumeLayout(False)
        Me.pnlMixcloud.PerformLayout()
        Me.fraTrace.ResumeLayout(False)
        Me.fraTrace.PerformLayout()
        Me.fraCueFile.ResumeLayout(False)
        Me.fraCueFile.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
