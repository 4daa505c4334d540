Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.cmdMovePrevDay = New System.Windows.Forms.Button()
        Me.cmdMoveNextDay = New System.Windows.Forms.Button()
        Me.tipMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.dtEventEndTime = New System.Windows.Forms.DateTimePicker()
        Me.dtEventStartTime = New System.Windows.Forms.DateTimePicker()
        Me.tbVolume = New System.Windows.Forms.TrackBar()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.cmdCompileRecurrence = New System.Windows.Forms.Button()
        Me.PlaybackViewBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.cmdCompile = New System.Windows.Forms.Button()
        Me.cmdRemoveFromCompilation = New System.Windows.Forms.Button()
        Me.cmdClearCompilation = New System.Windows.Forms.Button()
        Me.cmdStopSearch = New System.Windows.Forms.Button()
        Me.cmdClearSearch = New System.Windows.Forms.Button()
        Me.cmdSearch = New System.Windows.Forms.Button()
        Me.cmdAddtoCompilation = New System.Windows.Forms.Button()
        Me.cmdSetEnd = New System.Windows.Forms.Button()
        Me.cmdSetStart = New System.Windows.Forms.Button()
        Me.cmdSeekForward2 = New System.Windows.Forms.Button()
        Me.cmdSeekBack2 = New System.Windows.Forms.Button()
        Me.cmdSeekForward1 = New System.Windows.Forms.Button()
        Me.cmdSeekBack1 = New System.Windows.Forms.Button()
        Me.cmdExportSelection = New System.Windows.Forms.Button()
        Me.cmdCompilationItemUp = New System.Windows.Forms.Button()
        Me.cmdCompilationItemDown = New System.Windows.Forms.Button()
        Me.cmdAddEpgEventToCompilation = New System.Windows.Forms.Button()
        Me.cmdGoToEpgEvent = New System.Windows.Forms.Button()
        Me.cmdGoToEpgProgramme = New System.Windows.Forms.Button()
        Me.cmdOpenExportDirectory = New System.Windows.Forms.Button()
        Me.cmdCancelAllQuickExports = New System.Windows.Forms.Button()
        Me.cmdRemoveAllCompletedQuickExports = New System.Windows.Forms.Button()
        Me.pnlSearchEvents = New System.Windows.Forms.Panel()
        Me.pnlSearchEventsInner = New System.Windows.Forms.Panel()
        Me.cboSearchEpgProgramme = New System.Windows.Forms.ComboBox()
        Me.lblSearchEPGProgramme = New System.Windows.Forms.Label()
        Me.chkBetween = New System.Windows.Forms.CheckBox()
        Me.chkAnd = New System.Windows.Forms.CheckBox()
        Me.dtSearchEnd = New System.Windows.Forms.DateTimePicker()
        Me.dtSearchStart = New System.Windows.Forms.DateTimePicker()
        Me.lblSearching = New System.Windows.Forms.Label()
        Me.cboDateRange = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.lblDateRangeFrom = New System.Windows.Forms.Label()
        Me.lblDateRangeTo = New System.Windows.Forms.Label()
        Me.cboEventSubType = New System.Windows.Forms.ComboBox()
        Me.cboEventType = New System.Windows.Forms.ComboBox()
        Me.lblEventSubType = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lvwEvents = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader6 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader7 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.imgMetadata = New System.Windows.Forms.ImageList(Me.components)
        Me.txtEventSearch = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.pnlSearchControlActive = New System.Windows.Forms.Panel()
        Me.imgSearchResults = New System.Windows.Forms.ImageList(Me.components)
        Me.chkMetadataFilter = New System.Windows.Forms.CheckBox()
        Me.lblMetadataNotFound = New System.Windows.Forms.Label()
        Me.txtMetadataFind = New System.Windows.Forms.TextBox()
        Me.cmdMetadataFind = New System.Windows.Forms.Button()
        Me.lvwMetadataViewport = New System.Windows.Forms.ListView()
        Me.ColumnHeader9 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader10 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader19 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader8 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.imgEventList = New System.Windows.Forms.ImageList(Me.components)
        Me.lblTotalLength = New System.Windows.Forms.Label()
        Me.lvwCompilation = New System.Windows.Forms.ListView()
        Me.colStartTime = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colEndTime = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colLength = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colSource = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.imgVUMeter = New System.Windows.Forms.ImageList(Me.components)
        Me.imgPlayControls = New System.Windows.Forms.ImageList(Me.components)
        Me.ctlRibbonHost = New System.Windows.Forms.Integration.ElementHost()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.ElementHost1 = New System.Windows.Forms.Integration.ElementHost()
        Me.cmdMute = New System.Windows.Forms.Button()
        Me.imgMute = New System.Windows.Forms.ImageList(Me.components)
        Me.pnlLoadingLogs = New System.Windows.Forms.Panel()
        Me.pnlLoadingLogsInner = New System.Windows.Forms.Panel()
        Me.cmdAddSelectionToCompilation = New System.Windows.Forms.Button()
        Me.cmsMetadataItem = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuMetadataPlay = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMetadataSelect = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuMetadataExport = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuMetadataAddToCompilation = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMetadataAddToCompilationRoll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMetadataAddToCompilationRoll5 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMetadataAddToCompilationRoll10 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMetadataAddToCompilationRoll15 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMetadataAddToCompilationRoll30 = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMetadataSeparatorOpenLink = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuMetadataOpenLink = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMetadataCopyDescription = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlCustomLogo = New System.Windows.Forms.Panel()
        Me.tabMetadata = New System.Windows.Forms.TabControl()
        Me.tabPageCurrent = New System.Windows.Forms.TabPage()
        Me.pnlBrowserContainer = New System.Windows.Forms.Panel()
        Me.webMetadata = New System.Windows.Forms.WebBrowser()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.lblEventCountCurrentView = New System.Windows.Forms.Label()
        Me.tvwMetadataFilterViewport = New System.Windows.Forms.TreeView()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.lblEventCount2Days = New System.Windows.Forms.Label()
        Me.tvwMetadataFilter2Days = New System.Windows.Forms.TreeView()
        Me.chkMetadataFilter2Days = New System.Windows.Forms.CheckBox()
        Me.lblMetadataNotFound2Days = New System.Windows.Forms.Label()
        Me.lvwMetadata2Days = New System.Windows.Forms.ListView()
        Me.ColumnHeader15 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader16 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader18 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader17 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.cmdMetadataFind2Days = New System.Windows.Forms.Button()
        Me.txtMetadataFind2Days = New System.Windows.Forms.TextBox()
        Me.tabCompilation = New System.Windows.Forms.TabControl()
        Me.tabPageCompilation = New System.Windows.Forms.TabPage()
        Me.tabPageQuickExport = New System.Windows.Forms.TabPage()
        Me.pnlQuickExport = New System.Windows.Forms.Panel()
        Me.tmrOpenLogChooserWindow = New System.Windows.Forms.Timer(Me.components)
        Me.splitMain = New System.Windows.Forms.SplitContainer()
        Me.tlpPlayControls = New System.Windows.Forms.TableLayoutPanel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.lblCurrentTime = New System.Windows.Forms.Label()
        Me.lblCursorDate = New System.Windows.Forms.Label()
        Me.cmdPlay = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.ctlHourBar = New UViewTrackBar()
        Me.ctlTimeView = New TimeView()
        Me.ctlPeakRight = New UPeakBar()
        Me.ctlPeakLeft = New UPeakBar()
        Me.splitMetadataCompilation = New System.Windows.Forms.SplitContainer()
        Me.pnlEpgOuter = New System.Windows.Forms.Panel()
        Me.pnlEpgInner = New System.Windows.Forms.Panel()
        Me.chkEpgFrom = New System.Windows.Forms.CheckBox()
        Me.chkEpgUntil = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.lblEpgEndTime = New System.Windows.Forms.Label()
        Me.lblEpgStartTime = New System.Windows.Forms.Label()
        Me.lblEpgEndTimeDesc = New System.Windows.Forms.Label()
        Me.lblEpgStartTimeDesc = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.lblEpgSubtitleDesc = New System.Windows.Forms.Label()
        Me.lblEpgTitleDesc = New System.Windows.Forms.Label()
        Me.lblEpgTitle = New System.Windows.Forms.Label()
        Me.lblEpgSubtitle = New System.Windows.Forms.Label()
        Me.lblEpgDescription = New System.Windows.Forms.Label()
        Me.txtEpgSearch = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lblEpgEvents = New System.Windows.Forms.Label()
        Me.lvwEPGEvents = New System.Windows.Forms.ListView()
        Me.colEpgType = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colEpgStartTime = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colEpgEndTime = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colEpgDesc = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.dtEPGSearchStartDate = New System.Windows.Forms.DateTimePicker()
        Me.tvwEpgItems = New System.Windows.Forms.TreeView()
        Me.dtEPGSearchEndDate = New System.Windows.Forms.DateTimePicker()
        Me.cmdEPGSearch = New System.Windows.Forms.Button()
        Me.lblEpgCount = New System.Windows.Forms.Label()
        Me.cmsEpgEvent = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuEpgPlay = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEpgSelect = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuEpgExport = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuEpgAddToCompilation = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEpgAddToCompilationRoll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEpgComp5sec = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEpgComp10sec = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEpgComp15sec = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEpgComp30sec = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuEpgCopyDescription = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuEpgLinks = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsEpgNode = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cmsEpgNodePlay = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsEpgNodeSelect = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmsEpgNodeAddToCompilation = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsEpgNodeAddToCompilationWithRoll = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsEpgNodeAddToCompilationWithRoll5 = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsEpgNodeAddToCompilationWithRoll10 = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsEpgNodeAddToCompilationWithRoll15 = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsEpgNodeAddToCompilationWithRoll30 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmsEpgNodeExpandAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsEpgNodeCollapseAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.PlaybackSelectionBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        CType(Me.tbVolume, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PlaybackViewBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlSearchEvents.SuspendLayout()
        Me.pnlSearchEventsInner.SuspendLayout()
        Me.pnlLoadingLogs.SuspendLayout()
        Me.cmsMetadataItem.SuspendLayout()
        Me.tabMetadata.SuspendLayout()
        Me.tabPageCurrent.SuspendLayout()
        Me.pnlBrowserContainer.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        Me.tabCompilation.SuspendLayout()
        Me.tabPageCompilation.SuspendLayout()
        Me.tabPageQuickExport.SuspendLayout()
        CType(Me.splitMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitMain.Panel1.SuspendLayout()
        Me.splitMain.Panel2.SuspendLayout()
        Me.splitMain.SuspendLayout()
        Me.tlpPlayControls.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.splitMetadataCompilation, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitMetadataCompilation.Panel1.SuspendLayout()
        Me.splitMetadataCompilation.Panel2.SuspendLayout()
        Me.splitMetadataCompilation.SuspendLayout()
        Me.pnlEpgOuter.SuspendLayout()
        Me.pnlEpgInner.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.cmsEpgEvent.SuspendLayout()
        Me.cmsEpgNode.SuspendLayout()
        CType(Me.PlaybackSelectionBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdMovePrevDay
        '
        Me.cmdMovePrevDay.Image = CType(resources.GetObject("cmdMovePrevDay.Image"), System.Drawing.Image)
        Me.cmdMovePrevDay.Location = New System.Drawing.Point(6, 3)
        Me.cmdMovePrevDay.Name = "cmdMovePrevDay"
        Me.cmdMovePrevDay.Size = New System.Drawing.Size(30, 83)
        Me.cmdMovePrevDay.TabIndex = 8
        Me.tipMain.SetToolTip(Me.cmdMovePrevDay, "Previous Day")
        Me.cmdMovePrevDay.UseVisualStyleBackColor = True
        '
        'cmdMoveNextDay
        '
        Me.cmdMoveNextDay.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdMoveNextDay.Image = CType(resources.GetObject("cmdMoveNextDay.Image"), System.Drawing.Image)
        Me.cmdMoveNextDay.Location = New System.Drawing.Point(1191, 3)
        Me.cmdMoveNextDay.Name = "cmdMoveNextDay"
        Me.cmdMoveNextDay.Size = New System.Drawing.Size(30, 83)
        Me.cmdMoveNextDay.TabIndex = 9
        Me.tipMain.SetToolTip(Me.cmdMoveNextDay, "Next Day")
        Me.cmdMoveNextDay.UseVisualStyleBackColor = True
        '
        'dtEventEndTime
        '
        Me.dtEventEndTime.CustomFormat = "hh:mm:ss"
        Me.dtEventEndTime.Enabled = False
        Me.dtEventEndTime.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtEventEndTime.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.dtEventEndTime.Location = New System.Drawing.Point(121, METADATA_FILTER_HEIGHT)
        Me.dtEventEndTime.Name = "dtEventEndTime"
        Me.dtEventEndTime.ShowUpDown = True
        Me.dtEventEndTime.Size = New System.Drawing.Size(80, 25)
        Me.dtEventEndTime.TabIndex = 9
        Me.tipMain.SetToolTip(Me.dtEventEndTime, "End of the time period to search")
        Me.dtEventEndTime.Value = New Date(2015, EPG_IMG_INDEX_FOLDER_OPEN, 1, 23, 59, 59, 0)
        '
        'dtEventStartTime
        '
        Me.dtEventStartTime.CustomFormat = "hh:mm:ss"
        Me.dtEventStartTime.Enabled = False
        Me.dtEventStartTime.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtEventStartTime.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.dtEventStartTime.Location = New System.Drawing.Point(EPG_IMG_INDEX_FOLDER_OPEN, METADATA_FILTER_HEIGHT)
        Me.dtEventStartTime.Name = "dtEventStartTime"
        Me.dtEventStartTime.ShowUpDown = True
        Me.dtEventStartTime.Size = New System.Drawing.Size(80, 25)
        Me.dtEventStartTime.TabIndex = 7
        Me.tipMain.SetToolTip(Me.dtEventStartTime, "Start of the time period to search")
        Me.dtEventStartTime.Value = New Date(2015, EPG_IMG_INDEX_FOLDER_OPEN, 1, 0, 0, 0, 0)
        '
        'tbVolume
        '
        Me.tbVolume.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbVolume.AutoSize = False
        Me.tbVolume.Location = New System.Drawing.Point(990, 92)
        Me.tbVolume.Maximum = 100
        Me.tbVolume.Name = "tbVolume"
        Me.tbVolume.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.tbVolume.Size = New System.Drawing.Size(28, 230)
        Me.tbVolume.TabIndex = 26
        Me.tbVolume.TickFrequency = EPG_IMG_INDEX_FOLDER_OPEN
        Me.tbVolume.TickStyle = System.Windows.Forms.TickStyle.Both
        Me.tipMain.SetToolTip(Me.tbVolume, "Volume")
        Me.tbVolume.Value = 100
        '
        'Button1
        '
        Me.Button1.Image = CType(resources.GetObject("Button1.Image"), System.Drawing.Image)
        Me.Button1.Location = New System.Drawing.Point(2, 125)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(33, 23)
        Me.Button1.TabIndex = 32
        Me.tipMain.SetToolTip(Me.Button1, "Rate: x1")
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.Image = CType(resources.GetObject("Button3.Image"), System.Drawing.Image)
        Me.Button3.Location = New System.Drawing.Point(70, 125)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(33, 23)
        Me.Button3.TabIndex = 34
        Me.tipMain.SetToolTip(Me.Button3, "Rate: x1.5")
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Button4
        '
        Me.Button4.Image = CType(resources.GetObject("Button4.Image"), System.Drawing.Image)
        Me.Button4.Location = New System.Drawing.Point(104, 125)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(33, 23)
        Me.Button4.TabIndex = 35
        Me.tipMain.SetToolTip(Me.Button4, "Rate: x1.75")
        Me.Button4.UseVisualStyleBackColor = True
        '
        'cmdCompileRecurrence
        '
        Me.cmdCompileRecurrence.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdCompileRecurrence.AutoSize = True
        Me.cmdCompileRecurrence.DataBindings.Add(New System.Windows.Forms.Binding("Enabled", Me.PlaybackViewBindingSource, "IsLogOpen", True))
        Me.cmdCompileRecurrence.Location = New System.Drawing.Point(105, 161)
        Me.cmdCompileRecurrence.Name = "cmdCompileRecurrence"
        Me.cmdCompileRecurrence.Size = New System.Drawing.Size(108, 24)
        Me.cmdCompileRecurrence.TabIndex = 6
        Me.cmdCompileRecurrence.Text = "Recurrent..."
        Me.tipMain.SetToolTip(Me.cmdCompileRecurrence, "Select a recurrent time range")
        Me.cmdCompileRecurrence.UseVisualStyleBackColor = True
        '
        'PlaybackViewBindingSource
        '
        Me.PlaybackViewBindingSource.DataSource = GetType(GaldeLio.UIViewModel)
        '
        'cmdCompile
        '
        Me.cmdCompile.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdCompile.AutoSize = True
        Me.cmdCompile.Enabled = False
        Me.cmdCompile.Location = New System.Drawing.Point(3, 161)
        Me.cmdCompile.Name = "cmdCompile"
        Me.cmdCompile.Size = New System.Drawing.Size(94, 24)
        Me.cmdCompile.TabIndex = 4
        Me.cmdCompile.Text = "Compile..."
        Me.tipMain.SetToolTip(Me.cmdCompile, "Compile to a single file")
        Me.cmdCompile.UseVisualStyleBackColor = True
        '
        'cmdRemoveFromCompilation
        '
        Me.cmdRemoveFromCompilation.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdRemoveFromCompilation.Enabled = False
        Me.cmdRemoveFromCompilation.Image = CType(resources.GetObject("cmdRemoveFromCompilation.Image"), System.Drawing.Image)
        Me.cmdRemoveFromCompilation.Location = New System.Drawing.Point(516, 132)
        Me.cmdRemoveFromCompilation.Name = "cmdRemoveFromCompilation"
        Me.cmdRemoveFromCompilation.Size = New System.Drawing.Size(23, 23)
        Me.cmdRemoveFromCompilation.TabIndex = 11
        Me.tipMain.SetToolTip(Me.cmdRemoveFromCompilation, "Remove")
        Me.cmdRemoveFromCompilation.UseVisualStyleBackColor = True
        '
        'cmdClearCompilation
        '
        Me.cmdClearCompilation.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClearCompilation.Enabled = False
        Me.cmdClearCompilation.Image = CType(resources.GetObject("cmdClearCompilation.Image"), System.Drawing.Image)
        Me.cmdClearCompilation.Location = New System.Drawing.Point(516, 103)
        Me.cmdClearCompilation.Name = "cmdClearCompilation"
        Me.cmdClearCompilation.Size = New System.Drawing.Size(23, 23)
        Me.cmdClearCompilation.TabIndex = EPG_IMG_INDEX_FOLDER_OPEN
        Me.tipMain.SetToolTip(Me.cmdClearCompilation, "Clear the current Compilation")
        Me.cmdClearCompilation.UseVisualStyleBackColor = True
        '
        'cmdStopSearch
        '
        Me.cmdStopSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdStopSearch.Enabled = False
        Me.cmdStopSearch.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdStopSearch.Location = New System.Drawing.Point(94, 327)
        Me.cmdStopSearch.Name = "cmdStopSearch"
        Me.cmdStopSearch.Size = New System.Drawing.Size(98, 26)
        Me.cmdStopSearch.TabIndex = 17
        Me.cmdStopSearch.Text = "Stop Search"
        Me.tipMain.SetToolTip(Me.cmdStopSearch, "Stop Search")
        Me.cmdStopSearch.UseVisualStyleBackColor = True
        '
        'cmdClearSearch
        '
        Me.cmdClearSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClearSearch.Enabled = False
        Me.cmdClearSearch.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdClearSearch.Location = New System.Drawing.Point(646, 320)
        Me.cmdClearSearch.Name = "cmdClearSearch"
        Me.cmdClearSearch.Size = New System.Drawing.Size(78, 26)
        Me.cmdClearSearch.TabIndex = 19
        Me.cmdClearSearch.Text = "Clear"
        Me.tipMain.SetToolTip(Me.cmdClearSearch, "Clear search results")
        Me.cmdClearSearch.UseVisualStyleBackColor = True
        '
        'cmdSearch
        '
        Me.cmdSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdSearch.DataBindings.Add(New System.Windows.Forms.Binding("Enabled", Me.PlaybackViewBindingSource, "CanSearch", True))
        Me.cmdSearch.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdSearch.Location = New System.Drawing.Point(EPG_IMG_INDEX_FOLDER_OPEN, 327)
        Me.cmdSearch.Name = "cmdSearch"
        Me.cmdSearch.Size = New System.Drawing.Size(78, 26)
        Me.cmdSearch.TabIndex = 16
        Me.cmdSearch.Text = "Search"
        Me.tipMain.SetToolTip(Me.cmdSearch, "Search")
        Me.cmdSearch.UseVisualStyleBackColor = True
        '
        'cmdAddtoCompilation
        '
        Me.cmdAddtoCompilation.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdAddtoCompilation.DataBindings.Add(New System.Windows.Forms.Binding("Enabled", Me.PlaybackViewBindingSource, "CanAddEventToCompilation", True))
        Me.cmdAddtoCompilation.Enabled = False
        Me.cmdAddtoCompilation.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAddtoCompilation.Location = New System.Drawing.Point(249, 320)
        Me.cmdAddtoCompilation.Name = "cmdAddtoCompilation"
        Me.cmdAddtoCompilation.Size = New System.Drawing.Size(155, 26)
        Me.cmdAddtoCompilation.TabIndex = 18
        Me.cmdAddtoCompilation.Text = "Add To Compilation"
        Me.tipMain.SetToolTip(Me.cmdAddtoCompilation, "Add to Compilation")
        Me.cmdAddtoCompilation.UseVisualStyleBackColor = True
        '
        'cmdSetEnd
        '
        Me.cmdSetEnd.Image = CType(resources.GetObject("cmdSetEnd.Image"), System.Drawing.Image)
        Me.cmdSetEnd.Location = New System.Drawing.Point(128, 0)
        Me.cmdSetEnd.Name = "cmdSetEnd"
        Me.cmdSetEnd.Size = New System.Drawing.Size(63, 31)
        Me.cmdSetEnd.TabIndex = 1
        Me.tipMain.SetToolTip(Me.cmdSetEnd, "Set end of Selection")
        Me.cmdSetEnd.UseVisualStyleBackColor = True
        '
        'cmdSetStart
        '
        Me.cmdSetStart.Image = CType(resources.GetObject("cmdSetStart.Image"), System.Drawing.Image)
        Me.cmdSetStart.Location = New System.Drawing.Point(0, 0)
        Me.cmdSetStart.Name = "cmdSetStart"
        Me.cmdSetStart.Size = New System.Drawing.Size(63, 31)
        Me.cmdSetStart.TabIndex = 0
        Me.tipMain.SetToolTip(Me.cmdSetStart, "Set start of Selection")
        Me.cmdSetStart.UseVisualStyleBackColor = True
        '
        'cmdSeekForward2
        '
        Me.cmdSeekForward2.Image = CType(resources.GetObject("cmdSeekForward2.Image"), System.Drawing.Image)
        Me.cmdSeekForward2.Location = New System.Drawing.Point(151, 0)
        Me.cmdSeekForward2.Name = "cmdSeekForward2"
        Me.cmdSeekForward2.Size = New System.Drawing.Size(40, 31)
        Me.cmdSeekForward2.TabIndex = 3
        Me.tipMain.SetToolTip(Me.cmdSeekForward2, "Seek forwards 1 minute")
        Me.cmdSeekForward2.UseVisualStyleBackColor = True
        '
        'cmdSeekBack2
        '
        Me.cmdSeekBack2.Image = CType(resources.GetObject("cmdSeekBack2.Image"), System.Drawing.Image)
        Me.cmdSeekBack2.Location = New System.Drawing.Point(0, 0)
        Me.cmdSeekBack2.Name = "cmdSeekBack2"
        Me.cmdSeekBack2.Size = New System.Drawing.Size(40, 31)
        Me.cmdSeekBack2.TabIndex = 0
        Me.tipMain.SetToolTip(Me.cmdSeekBack2, "Seek back 1 minute")
        Me.cmdSeekBack2.UseVisualStyleBackColor = True
        '
        'cmdSeekForward1
        '
        Me.cmdSeekForward1.Image = CType(resources.GetObject("cmdSeekForward1.Image"), System.Drawing.Image)
        Me.cmdSeekForward1.Location = New System.Drawing.Point(108, 0)
        Me.cmdSeekForward1.Name = "cmdSeekForward1"
        Me.cmdSeekForward1.Size = New System.Drawing.Size(40, 31)
        Me.cmdSeekForward1.TabIndex = 2
        Me.tipMain.SetToolTip(Me.cmdSeekForward1, "Seek forwards 5 seconds")
        Me.cmdSeekForward1.UseVisualStyleBackColor = True
        '
        'cmdSeekBack1
        '
        Me.cmdSeekBack1.Image = CType(resources.GetObject("cmdSeekBack1.Image"), System.Drawing.Image)
        Me.cmdSeekBack1.Location = New System.Drawing.Point(43, 0)
        Me.cmdSeekBack1.Name = "cmdSeekBack1"
        Me.cmdSeekBack1.Size = New System.Drawing.Size(40, 31)
        Me.cmdSeekBack1.TabIndex = 1
        Me.tipMain.SetToolTip(Me.cmdSeekBack1, "Seek back 5 seconds")
        Me.cmdSeekBack1.UseVisualStyleBackColor = True
        '
        'cmdExportSelection
        '
        Me.cmdExportSelection.Image = CType(resources.GetObject("cmdExportSelection.Image"), System.Drawing.Image)
        Me.cmdExportSelection.Location = New System.Drawing.Point(64, 0)
        Me.cmdExportSelection.Name = "cmdExportSelection"
        Me.cmdExportSelection.Size = New System.Drawing.Size(63, 31)
        Me.cmdExportSelection.TabIndex = 2
        Me.tipMain.SetToolTip(Me.cmdExportSelection, "Export Selection")
        Me.cmdExportSelection.UseVisualStyleBackColor = True
        '
        'cmdCompilationItemUp
        '
        Me.cmdCompilationItemUp.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCompilationItemUp.Enabled = False
        Me.cmdCompilationItemUp.Image = CType(resources.GetObject("cmdCompilationItemUp.Image"), System.Drawing.Image)
        Me.cmdCompilationItemUp.Location = New System.Drawing.Point(516, 3)
        Me.cmdCompilationItemUp.Name = "cmdCompilationItemUp"
        Me.cmdCompilationItemUp.Size = New System.Drawing.Size(23, 23)
        Me.cmdCompilationItemUp.TabIndex = 12
        Me.tipMain.SetToolTip(Me.cmdCompilationItemUp, "Move selected item up")
        Me.cmdCompilationItemUp.UseVisualStyleBackColor = True
        '
        'cmdCompilationItemDown
        '
        Me.cmdCompilationItemDown.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCompilationItemDown.Enabled = False
        Me.cmdCompilationItemDown.Image = CType(resources.GetObject("cmdCompilationItemDown.Image"), System.Drawing.Image)
        Me.cmdCompilationItemDown.Location = New System.Drawing.Point(516, 32)
        Me.cmdCompilationItemDown.Name = "cmdCompilationItemDown"
        Me.cmdCompilationItemDown.Size = New System.Drawing.Size(23, 23)
        Me.cmdCompilationItemDown.TabIndex = 13
        Me.tipMain.SetToolTip(Me.cmdCompilationItemDown, "Move selected item down")
        Me.cmdCompilationItemDown.UseVisualStyleBackColor = True
        '
        'cmdAddEpgEventToCompilation
        '
        Me.cmdAddEpgEventToCompilation.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAddEpgEventToCompilation.DataBindings.Add(New System.Windows.Forms.Binding("Enabled", Me.PlaybackViewBindingSource, "CanAddEventToCompilation", True))
        Me.cmdAddEpgEventToCompilation.Enabled = False
        Me.cmdAddEpgEventToCompilation.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAddEpgEventToCompilation.Location = New System.Drawing.Point(578, 275)
        Me.cmdAddEpgEventToCompilation.Name = "cmdAddEpgEventToCompilation"
        Me.cmdAddEpgEventToCompilation.Size = New System.Drawing.Size(155, 26)
        Me.cmdAddEpgEventToCompilation.TabIndex = 25
        Me.cmdAddEpgEventToCompilation.Text = "Add To Compilation"
        Me.tipMain.SetToolTip(Me.cmdAddEpgEventToCompilation, "Add this event to the Compilation")
        Me.cmdAddEpgEventToCompilation.UseVisualStyleBackColor = True
        '
        'cmdGoToEpgEvent
        '
        Me.cmdGoToEpgEvent.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdGoToEpgEvent.DataBindings.Add(New System.Windows.Forms.Binding("Enabled", Me.PlaybackViewBindingSource, "CanAddEventToCompilation", True))
        Me.cmdGoToEpgEvent.Enabled = False
        Me.cmdGoToEpgEvent.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdGoToEpgEvent.Location = New System.Drawing.Point(739, 275)
        Me.cmdGoToEpgEvent.Name = "cmdGoToEpgEvent"
        Me.cmdGoToEpgEvent.Size = New System.Drawing.Size(102, 26)
        Me.cmdGoToEpgEvent.TabIndex = 26
        Me.cmdGoToEpgEvent.Text = "Go to Event"
        Me.tipMain.SetToolTip(Me.cmdGoToEpgEvent, "Go to the start of the selected event")
        Me.cmdGoToEpgEvent.UseVisualStyleBackColor = True
        '
        'cmdGoToEpgProgramme
        '
        Me.cmdGoToEpgProgramme.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdGoToEpgProgramme.Enabled = False
        Me.cmdGoToEpgProgramme.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdGoToEpgProgramme.Location = New System.Drawing.Point(330, 120)
        Me.cmdGoToEpgProgramme.Name = "cmdGoToEpgProgramme"
        Me.cmdGoToEpgProgramme.Size = New System.Drawing.Size(155, 26)
        Me.cmdGoToEpgProgramme.TabIndex = 27
        Me.cmdGoToEpgProgramme.Text = "Go to Programme"
        Me.tipMain.SetToolTip(Me.cmdGoToEpgProgramme, "Go to the start of this item")
        Me.cmdGoToEpgProgramme.UseVisualStyleBackColor = True
        '
        'cmdOpenExportDirectory
        '
        Me.cmdOpenExportDirectory.Location = New System.Drawing.Point(3, 3)
        Me.cmdOpenExportDirectory.Name = "cmdOpenExportDirectory"
        Me.cmdOpenExportDirectory.Size = New System.Drawing.Size(106, 23)
        Me.cmdOpenExportDirectory.TabIndex = 0
        Me.cmdOpenExportDirectory.Text = "Open Location..."
        Me.tipMain.SetToolTip(Me.cmdOpenExportDirectory, "Open the Default Export directory in Explorer")
        Me.cmdOpenExportDirectory.UseVisualStyleBackColor = True
        '
        'cmdCancelAllQuickExports
        '
        Me.cmdCancelAllQuickExports.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancelAllQuickExports.Image = CType(resources.GetObject("cmdCancelAllQuickExports.Image"), System.Drawing.Image)
        Me.cmdCancelAllQuickExports.Location = New System.Drawing.Point(519, 3)
        Me.cmdCancelAllQuickExports.Name = "cmdCancelAllQuickExports"
        Me.cmdCancelAllQuickExports.Size = New System.Drawing.Size(23, 23)
        Me.cmdCancelAllQuickExports.TabIndex = 12
        Me.tipMain.SetToolTip(Me.cmdCancelAllQuickExports, "Cancel all current exports")
        Me.cmdCancelAllQuickExports.UseVisualStyleBackColor = True
        '
        'cmdRemoveAllCompletedQuickExports
        '
        Me.cmdRemoveAllCompletedQuickExports.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdRemoveAllCompletedQuickExports.Image = CType(resources.GetObject("cmdRemoveAllCompletedQuickExports.Image"), System.Drawing.Image)
        Me.cmdRemoveAllCompletedQuickExports.Location = New System.Drawing.Point(491, 3)
        Me.cmdRemoveAllCompletedQuickExports.Name = "cmdRemoveAllCompletedQuickExports"
        Me.cmdRemoveAllCompletedQuickExports.Size = New System.Drawing.Size(23, 23)
        Me.cmdRemoveAllCompletedQuickExports.TabIndex = 13
        Me.tipMain.SetToolTip(Me.cmdRemoveAllCompletedQuickExports, "Remove all completed or failed items from the list")
        Me.cmdRemoveAllCompletedQuickExports.UseVisualStyleBackColor = True
        '
        'pnlSearchEvents
        '
        Me.pnlSearchEvents.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.pnlSearchEvents.BackColor = System.Drawing.Color.Red
        Me.pnlSearchEvents.Controls.Add(Me.pnlSearchEventsInner)
        Me.pnlSearchEvents.Location = New System.Drawing.Point(143, 5)
        Me.pnlSearchEvents.Name = "pnlSearchEvents"
        Me.pnlSearchEvents.Size = New System.Drawing.Size(733, 364)
        Me.pnlSearchEvents.TabIndex = 15
        Me.pnlSearchEvents.Visible = False
        '
        'pnlSearchEventsInner
        '
        Me.pnlSearchEventsInner.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlSearchEventsInner.BackColor = System.Drawing.Color.Silver
        Me.pnlSearchEventsInner.Controls.Add(Me.cboSearchEpgProgramme)
        Me.pnlSearchEventsInner.Controls.Add(Me.lblSearchEPGProgramme)
        Me.pnlSearchEventsInner.Controls.Add(Me.cmdStopSearch)
        Me.pnlSearchEventsInner.Controls.Add(Me.chkBetween)
        Me.pnlSearchEventsInner.Controls.Add(Me.chkAnd)
        Me.pnlSearchEventsInner.Controls.Add(Me.dtSearchEnd)
        Me.pnlSearchEventsInner.Controls.Add(Me.dtSearchStart)
        Me.pnlSearchEventsInner.Controls.Add(Me.lblSearching)
        Me.pnlSearchEventsInner.Controls.Add(Me.cboDateRange)
        Me.pnlSearchEventsInner.Controls.Add(Me.dtEventEndTime)
        Me.pnlSearchEventsInner.Controls.Add(Me.dtEventStartTime)
        Me.pnlSearchEventsInner.Controls.Add(Me.Label6)
        Me.pnlSearchEventsInner.Controls.Add(Me.lblDateRangeFrom)
        Me.pnlSearchEventsInner.Controls.Add(Me.lblDateRangeTo)
        Me.pnlSearchEventsInner.Controls.Add(Me.cboEventSubType)
        Me.pnlSearchEventsInner.Controls.Add(Me.cboEventType)
        Me.pnlSearchEventsInner.Controls.Add(Me.lblEventSubType)
        Me.pnlSearchEventsInner.Controls.Add(Me.Label2)
        Me.pnlSearchEventsInner.Controls.Add(Me.cmdClearSearch)
        Me.pnlSearchEventsInner.Controls.Add(Me.cmdSearch)
        Me.pnlSearchEventsInner.Controls.Add(Me.cmdAddtoCompilation)
        Me.pnlSearchEventsInner.Controls.Add(Me.lvwEvents)
        Me.pnlSearchEventsInner.Controls.Add(Me.txtEventSearch)
        Me.pnlSearchEventsInner.Controls.Add(Me.Label1)
        Me.pnlSearchEventsInner.Controls.Add(Me.pnlSearchControlActive)
        Me.pnlSearchEventsInner.Location = New System.Drawing.Point(3, 3)
        Me.pnlSearchEventsInner.Name = "pnlSearchEventsInner"
        Me.pnlSearchEventsInner.Size = New System.Drawing.Size(727, 358)
        Me.pnlSearchEventsInner.TabIndex = 0
        '
        'cboSearchEpgProgramme
        '
        Me.cboSearchEpgProgramme.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboSearchEpgProgramme.FormattingEnabled = True
        Me.cboSearchEpgProgramme.Location = New System.Drawing.Point(EPG_IMG_INDEX_FOLDER_OPEN, 239)
        Me.cboSearchEpgProgramme.Name = "cboSearchEpgProgramme"
        Me.cboSearchEpgProgramme.Size = New System.Drawing.Size(213, 25)
        Me.cboSearchEpgProgramme.TabIndex = 30
        '
        'lblSearchEPGProgramme
        '
        Me.lblSearchEPGProgramme.AutoSize = True
        Me.lblSearchEPGProgramme.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSearchEPGProgramme.Location = New System.Drawing.Point(7, 220)
        Me.lblSearchEPGProgramme.Name = "lblSearchEPGProgramme"
        Me.lblSearchEPGProgramme.Size = New System.Drawing.Size(112, 17)
        Me.lblSearchEPGProgramme.TabIndex = 29
        Me.lblSearchEPGProgramme.Text = "EPG Programme:"
        '
        'chkBetween
        '
        Me.chkBetween.AutoSize = True
        Me.chkBetween.Checked = True
        Me.chkBetween.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkBetween.Enabled = False
        Me.chkBetween.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkBetween.Location = New System.Drawing.Point(EPG_IMG_INDEX_FOLDER_OPEN, 106)
        Me.chkBetween.Name = "chkBetween"
        Me.chkBetween.Size = New System.Drawing.Size(83, 21)
        Me.chkBetween.TabIndex = 6
        Me.chkBetween.Text = "Between:"
        Me.chkBetween.UseVisualStyleBackColor = True
        '
        'chkAnd
        '
        Me.chkAnd.AutoSize = True
        Me.chkAnd.Checked = True
        Me.chkAnd.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAnd.Enabled = False
        Me.chkAnd.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkAnd.Location = New System.Drawing.Point(121, 106)
        Me.chkAnd.Name = "chkAnd"
        Me.chkAnd.Size = New System.Drawing.Size(56, 21)
        Me.chkAnd.TabIndex = 8
        Me.chkAnd.Text = "And:"
        Me.chkAnd.UseVisualStyleBackColor = True
        '
        'dtSearchEnd
        '
        Me.dtSearchEnd.Enabled = False
        Me.dtSearchEnd.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtSearchEnd.Location = New System.Drawing.Point(121, 80)
        Me.dtSearchEnd.Name = "dtSearchEnd"
        Me.dtSearchEnd.Size = New System.Drawing.Size(103, 21)
        Me.dtSearchEnd.TabIndex = 5
        '
        'dtSearchStart
        '
        Me.dtSearchStart.Enabled = False
        Me.dtSearchStart.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtSearchStart.Location = New System.Drawing.Point(EPG_IMG_INDEX_FOLDER_OPEN, 80)
        Me.dtSearchStart.Name = "dtSearchStart"
        Me.dtSearchStart.Size = New System.Drawing.Size(101, 21)
        Me.dtSearchStart.TabIndex = 3
        '
        'lblSearching
        '
        Me.lblSearching.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblSearching.BackColor = System.Drawing.Color.Silver
        Me.lblSearching.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSearching.Location = New System.Drawing.Point(410, 321)
        Me.lblSearching.Name = "lblSearching"
        Me.lblSearching.Padding = New System.Windows.Forms.Padding(4, 0, 0, 2)
        Me.lblSearching.Size = New System.Drawing.Size(120, 25)
        Me.lblSearching.TabIndex = 27
        Me.lblSearching.Text = "0 events"
        Me.lblSearching.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cboDateRange
        '
        Me.cboDateRange.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDateRange.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboDateRange.FormattingEnabled = True
        Me.cboDateRange.Location = New System.Drawing.Point(EPG_IMG_INDEX_FOLDER_OPEN, 32)
        Me.cboDateRange.Name = "cboDateRange"
        Me.cboDateRange.Size = New System.Drawing.Size(214, 25)
        Me.cboDateRange.TabIndex = 1
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(7, 13)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(83, 17)
        Me.Label6.TabIndex = 0
        Me.Label6.Text = "Date Range:"
        Me.Label6.UseMnemonic = False
        '
        'lblDateRangeFrom
        '
        Me.lblDateRangeFrom.AutoSize = True
        Me.lblDateRangeFrom.Enabled = False
        Me.lblDateRangeFrom.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDateRangeFrom.Location = New System.Drawing.Point(7, 60)
        Me.lblDateRangeFrom.Name = "lblDateRangeFrom"
        Me.lblDateRangeFrom.Size = New System.Drawing.Size(44, 17)
        Me.lblDateRangeFrom.TabIndex = 2
        Me.lblDateRangeFrom.Text = "From:"
        Me.lblDateRangeFrom.UseMnemonic = False
        '
        'lblDateRangeTo
        '
        Me.lblDateRangeTo.AutoSize = True
        Me.lblDateRangeTo.Enabled = False
        Me.lblDateRangeTo.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDateRangeTo.Location = New System.Drawing.Point(118, 60)
        Me.lblDateRangeTo.Name = "lblDateRangeTo"
        Me.lblDateRangeTo.Size = New System.Drawing.Size(42, 17)
        Me.lblDateRangeTo.TabIndex = 4
        Me.lblDateRangeTo.Text = "Until:"
        Me.lblDateRangeTo.UseMnemonic = False
        '
        'cboEventSubType
        '
        Me.cboEventSubType.DisplayMember = "Item2"
        Me.cboEventSubType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboEventSubType.Enabled = False
        Me.cboEventSubType.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboEventSubType.FormattingEnabled = True
        Me.cboEventSubType.Location = New System.Drawing.Point(121, 184)
        Me.cboEventSubType.Name = "cboEventSubType"
        Me.cboEventSubType.Size = New System.Drawing.Size(103, 25)
        Me.cboEventSubType.TabIndex = 13
        Me.cboEventSubType.ValueMember = "Item1"
        '
        'cboEventType
        '
        Me.cboEventType.DisplayMember = "Item2"
        Me.cboEventType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboEventType.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboEventType.FormattingEnabled = True
        Me.cboEventType.Location = New System.Drawing.Point(EPG_IMG_INDEX_FOLDER_OPEN, 184)
        Me.cboEventType.Name = "cboEventType"
        Me.cboEventType.Size = New System.Drawing.Size(103, 25)
        Me.cboEventType.TabIndex = 11
        Me.cboEventType.ValueMember = "Item1"
        '
        'lblEventSubType
        '
        Me.lblEventSubType.AutoSize = True
        Me.lblEventSubType.Enabled = False
        Me.lblEventSubType.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEventSubType.Location = New System.Drawing.Point(118, 165)
        Me.lblEventSubType.Name = "lblEventSubType"
        Me.lblEventSubType.Size = New System.Drawing.Size(105, 17)
        Me.lblEventSubType.TabIndex = 12
        Me.lblEventSubType.Text = "Event Sub-type:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(7, 165)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(79, 17)
        Me.Label2.TabIndex = EPG_IMG_INDEX_FOLDER_OPEN
        Me.Label2.Text = "Event Type:"
        '
        'lvwEvents
        '
        Me.lvwEvents.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvwEvents.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader6, Me.ColumnHeader7, Me.ColumnHeader4})
        Me.lvwEvents.FullRowSelect = True
        Me.lvwEvents.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lvwEvents.HideSelection = False
        Me.lvwEvents.Location = New System.Drawing.Point(249, EPG_IMG_INDEX_FOLDER_OPEN)
        Me.lvwEvents.Name = "lvwEvents"
        Me.lvwEvents.Size = New System.Drawing.Size(475, 304)
        Me.lvwEvents.SmallImageList = Me.imgMetadata
        Me.lvwEvents.TabIndex = 19
        Me.lvwEvents.UseCompatibleStateImageBehavior = False
        Me.lvwEvents.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Start Time"
        Me.ColumnHeader1.Width = 90
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "End Time"
        Me.ColumnHeader2.Width = 94
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Length"
        '
        'ColumnHeader6
        '
        Me.ColumnHeader6.Text = "Type"
        '
        'ColumnHeader7
        '
        Me.ColumnHeader7.Text = "SubType"
        Me.ColumnHeader7.Width = 88
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "Description"
        Me.ColumnHeader4.Width = 152
        '
        'imgMetadata
        '
        Me.imgMetadata.ImageStream = CType(resources.GetObject("imgMetadata.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgMetadata.TransparentColor = System.Drawing.Color.Transparent
        Me.imgMetadata.Images.SetKeyName(0, "MetadataHardwareON.gif")
        Me.imgMetadata.Images.SetKeyName(1, "MetadataSilenceON.gif")
        Me.imgMetadata.Images.SetKeyName(2, "MetadataTextON.gif")
        Me.imgMetadata.Images.SetKeyName(3, "MetadataTwitterON.gif")
        Me.imgMetadata.Images.SetKeyName(4, "DAB16-New.png")
        Me.imgMetadata.Images.SetKeyName(5, "Info.png")
        Me.imgMetadata.Images.SetKeyName(6, "Epg16.png")
        Me.imgMetadata.Images.SetKeyName(7, "SortAsc16.png")
        Me.imgMetadata.Images.SetKeyName(8, "SortDesc16.png")
        Me.imgMetadata.Images.SetKeyName(9, "Folder Closed Flashy 16.ico")
        Me.imgMetadata.Images.SetKeyName(EPG_IMG_INDEX_FOLDER_OPEN, "Folder Open Flashy 16.ico")
        '
        'txtEventSearch
        '
        Me.txtEventSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtEventSearch.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtEventSearch.Location = New System.Drawing.Point(EPG_IMG_INDEX_FOLDER_OPEN, 296)
        Me.txtEventSearch.Name = "txtEventSearch"
        Me.txtEventSearch.Size = New System.Drawing.Size(214, 25)
        Me.txtEventSearch.TabIndex = 15
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(7, 277)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(77, 17)
        Me.Label1.TabIndex = 14
        Me.Label1.Text = "Search For:"
        '
        'pnlSearchControlActive
        '
        Me.pnlSearchControlActive.BackColor = System.Drawing.Color.Red
        Me.pnlSearchControlActive.Location = New System.Drawing.Point(107, EPG_IMG_INDEX_FOLDER_OPEN)
        Me.pnlSearchControlActive.Name = "pnlSearchControlActive"
        Me.pnlSearchControlActive.Size = New System.Drawing.Size(47, 16)
        Me.pnlSearchControlActive.TabIndex = 28
        Me.pnlSearchControlActive.Visible = False
        '
        'imgSearchResults
        '
        Me.imgSearchResults.ImageStream = CType(resources.GetObject("imgSearchResults.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgSearchResults.TransparentColor = System.Drawing.Color.Transparent
        Me.imgSearchResults.Images.SetKeyName(0, "TextMetadata.gif")
        Me.imgSearchResults.Images.SetKeyName(1, "Twitter16.gif")
        Me.imgSearchResults.Images.SetKeyName(2, "HardwareCard.gif")
        Me.imgSearchResults.Images.SetKeyName(3, "EventsListSilence.gif")
        '
        'chkMetadataFilter
        '
        Me.chkMetadataFilter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkMetadataFilter.Appearance = System.Windows.Forms.Appearance.Button
        Me.chkMetadataFilter.Image = CType(resources.GetObject("chkMetadataFilter.Image"), System.Drawing.Image)
        Me.chkMetadataFilter.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkMetadataFilter.Location = New System.Drawing.Point(4, 3)
        Me.chkMetadataFilter.Name = "chkMetadataFilter"
        Me.chkMetadataFilter.Padding = New System.Windows.Forms.Padding(0, 1, 3, 0)
        Me.chkMetadataFilter.Size = New System.Drawing.Size(634, 23)
        Me.chkMetadataFilter.TabIndex = 33
        Me.chkMetadataFilter.Text = "Select Filter..."
        Me.chkMetadataFilter.UseVisualStyleBackColor = True
        '
        'lblMetadataNotFound
        '
        Me.lblMetadataNotFound.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblMetadataNotFound.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblMetadataNotFound.ForeColor = System.Drawing.Color.Black
        Me.lblMetadataNotFound.Location = New System.Drawing.Point(190, 168)
        Me.lblMetadataNotFound.Name = "lblMetadataNotFound"
        Me.lblMetadataNotFound.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.lblMetadataNotFound.Size = New System.Drawing.Size(70, 20)
        Me.lblMetadataNotFound.TabIndex = 13
        Me.lblMetadataNotFound.Text = "Not Found"
        Me.lblMetadataNotFound.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblMetadataNotFound.Visible = False
        '
        'txtMetadataFind
        '
        Me.txtMetadataFind.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtMetadataFind.Location = New System.Drawing.Point(4, 168)
        Me.txtMetadataFind.Name = "txtMetadataFind"
        Me.txtMetadataFind.Size = New System.Drawing.Size(128, 21)
        Me.txtMetadataFind.TabIndex = 12
        '
        'cmdMetadataFind
        '
        Me.cmdMetadataFind.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdMetadataFind.Location = New System.Drawing.Point(138, 167)
        Me.cmdMetadataFind.Name = "cmdMetadataFind"
        Me.cmdMetadataFind.Size = New System.Drawing.Size(46, 22)
        Me.cmdMetadataFind.TabIndex = 11
        Me.cmdMetadataFind.Text = "Find"
        Me.cmdMetadataFind.UseVisualStyleBackColor = True
        '
        'lvwMetadataViewport
        '
        Me.lvwMetadataViewport.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvwMetadataViewport.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader9, Me.ColumnHeader10, Me.ColumnHeader19, Me.ColumnHeader8})
        Me.lvwMetadataViewport.FullRowSelect = True
        Me.lvwMetadataViewport.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lvwMetadataViewport.HideSelection = False
        Me.lvwMetadataViewport.Location = New System.Drawing.Point(4, 28)
        Me.lvwMetadataViewport.Name = "lvwMetadataViewport"
        Me.lvwMetadataViewport.Size = New System.Drawing.Size(634, 136)
        Me.lvwMetadataViewport.SmallImageList = Me.imgEventList
        Me.lvwMetadataViewport.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lvwMetadataViewport.TabIndex = 0
        Me.lvwMetadataViewport.UseCompatibleStateImageBehavior = False
        Me.lvwMetadataViewport.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader9
        '
        Me.ColumnHeader9.Text = "Type"
        '
        'ColumnHeader10
        '
        Me.ColumnHeader10.Text = "Start Time"
        Me.ColumnHeader10.Width = 81
        '
        'ColumnHeader19
        '
        Me.ColumnHeader19.Text = "End Time"
        '
        'ColumnHeader8
        '
        Me.ColumnHeader8.Text = "Description"
        Me.ColumnHeader8.Width = 127
        '
        'imgEventList
        '
        Me.imgEventList.ImageStream = CType(resources.GetObject("imgEventList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgEventList.TransparentColor = System.Drawing.Color.Transparent
        Me.imgEventList.Images.SetKeyName(0, "DAB16-New.png")
        Me.imgEventList.Images.SetKeyName(1, "Hardware16.png")
        Me.imgEventList.Images.SetKeyName(2, "Twitter16trans.png")
        Me.imgEventList.Images.SetKeyName(3, "Silence15.png")
        Me.imgEventList.Images.SetKeyName(4, "TextMetadata.gif")
        Me.imgEventList.Images.SetKeyName(5, "Info.png")
        '
        'lblTotalLength
        '
        Me.lblTotalLength.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblTotalLength.AutoSize = True
        Me.lblTotalLength.Location = New System.Drawing.Point(244, 166)
        Me.lblTotalLength.Name = "lblTotalLength"
        Me.lblTotalLength.Size = New System.Drawing.Size(118, 13)
        Me.lblTotalLength.TabIndex = 9
        Me.lblTotalLength.Text = "Total Length: 00:00:00"
        '
        'lvwCompilation
        '
        Me.lvwCompilation.AllowDrop = True
        Me.lvwCompilation.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvwCompilation.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colStartTime, Me.colEndTime, Me.colLength, Me.colSource})
        Me.lvwCompilation.FullRowSelect = True
        Me.lvwCompilation.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lvwCompilation.HideSelection = False
        Me.lvwCompilation.Location = New System.Drawing.Point(3, 3)
        Me.lvwCompilation.Name = "lvwCompilation"
        Me.lvwCompilation.Size = New System.Drawing.Size(509, 152)
        Me.lvwCompilation.TabIndex = 3
        Me.lvwCompilation.UseCompatibleStateImageBehavior = False
        Me.lvwCompilation.View = System.Windows.Forms.View.Details
        '
        'colStartTime
        '
        Me.colStartTime.Text = "Start Time"
        Me.colStartTime.Width = 133
        '
        'colEndTime
        '
        Me.colEndTime.Text = "End Time"
        Me.colEndTime.Width = 142
        '
        'colLength
        '
        Me.colLength.Text = "Length"
        '
        'colSource
        '
        Me.colSource.Text = "Source"
        '
        'imgVUMeter
        '
        Me.imgVUMeter.ImageStream = CType(resources.GetObject("imgVUMeter.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgVUMeter.TransparentColor = System.Drawing.Color.Transparent
        Me.imgVUMeter.Images.SetKeyName(0, "PeakBar2.bmp")
        '
        'imgPlayControls
        '
        Me.imgPlayControls.ImageStream = CType(resources.GetObject("imgPlayControls.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgPlayControls.TransparentColor = System.Drawing.Color.Transparent
        Me.imgPlayControls.Images.SetKeyName(0, "MyriadLogging5Play32.png")
        Me.imgPlayControls.Images.SetKeyName(1, "MyriadLogging5Pause32.png")
        '
        'ctlRibbonHost
        '
        Me.ctlRibbonHost.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ctlRibbonHost.Location = New System.Drawing.Point(0, 0)
        Me.ctlRibbonHost.Name = "ctlRibbonHost"
        Me.ctlRibbonHost.Size = New System.Drawing.Size(1227, 121)
        Me.ctlRibbonHost.TabIndex = 23
        Me.ctlRibbonHost.Child = Nothing
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.Color.Silver
        Me.Label4.Location = New System.Drawing.Point(0, 23)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(171, 14)
        Me.Label4.TabIndex = 24
        Me.Label4.Text = "Saturday 12 September 2015"
        '
        'ElementHost1
        '
        Me.ElementHost1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ElementHost1.Location = New System.Drawing.Point(0, 24)
        Me.ElementHost1.Name = "ElementHost1"
        Me.ElementHost1.Size = New System.Drawing.Size(771, 100)
        Me.ElementHost1.TabIndex = 23
        Me.ElementHost1.Text = "ElementHost1"
        Me.ElementHost1.Child = Nothing
        '
        'cmdMute
        '
        Me.cmdMute.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdMute.Image = CType(resources.GetObject("cmdMute.Image"), System.Drawing.Image)
        Me.cmdMute.Location = New System.Drawing.Point(994, 324)
        Me.cmdMute.Name = "cmdMute"
        Me.cmdMute.Size = New System.Drawing.Size(28, 26)
        Me.cmdMute.TabIndex = 25
        Me.cmdMute.UseVisualStyleBackColor = True
        '
        'imgMute
        '
        Me.imgMute.ImageStream = CType(resources.GetObject("imgMute.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgMute.TransparentColor = System.Drawing.Color.Transparent
        Me.imgMute.Images.SetKeyName(0, "Speaker15px.png")
        Me.imgMute.Images.SetKeyName(1, "NoAudio15px.png")
        '
        'pnlLoadingLogs
        '
        Me.pnlLoadingLogs.BackColor = System.Drawing.Color.Red
        Me.pnlLoadingLogs.Controls.Add(Me.pnlLoadingLogsInner)
        Me.pnlLoadingLogs.Location = New System.Drawing.Point(366, 15)
        Me.pnlLoadingLogs.Name = "pnlLoadingLogs"
        Me.pnlLoadingLogs.Size = New System.Drawing.Size(355, 68)
        Me.pnlLoadingLogs.TabIndex = 27
        Me.pnlLoadingLogs.Visible = False
        '
        'pnlLoadingLogsInner
        '
        Me.pnlLoadingLogsInner.BackgroundImage = CType(resources.GetObject("pnlLoadingLogsInner.BackgroundImage"), System.Drawing.Image)
        Me.pnlLoadingLogsInner.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.pnlLoadingLogsInner.Location = New System.Drawing.Point(3, 3)
        Me.pnlLoadingLogsInner.Name = "pnlLoadingLogsInner"
        Me.pnlLoadingLogsInner.Size = New System.Drawing.Size(349, 62)
        Me.pnlLoadingLogsInner.TabIndex = 0
        '
        'cmdAddSelectionToCompilation
        '
        Me.cmdAddSelectionToCompilation.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAddSelectionToCompilation.Enabled = False
        Me.cmdAddSelectionToCompilation.Image = CType(resources.GetObject("cmdAddSelectionToCompilation.Image"), System.Drawing.Image)
        Me.cmdAddSelectionToCompilation.Location = New System.Drawing.Point(144, 178)
        Me.cmdAddSelectionToCompilation.Name = "cmdAddSelectionToCompilation"
        Me.cmdAddSelectionToCompilation.Size = New System.Drawing.Size(27, 27)
        Me.cmdAddSelectionToCompilation.TabIndex = 28
        Me.cmdAddSelectionToCompilation.UseVisualStyleBackColor = True
        '
        'cmsMetadataItem
        '
        Me.cmsMetadataItem.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.cmsMetadataItem.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuMetadataPlay, Me.mnuMetadataSelect, Me.ToolStripSeparator3, Me.mnuMetadataExport, Me.ToolStripSeparator1, Me.mnuMetadataAddToCompilation, Me.mnuMetadataAddToCompilationRoll, Me.mnuMetadataSeparatorOpenLink, Me.mnuMetadataOpenLink, Me.mnuMetadataCopyDescription})
        Me.cmsMetadataItem.Name = "cmsMetadataItem"
        Me.cmsMetadataItem.Size = New System.Drawing.Size(274, 176)
        '
        'mnuMetadataPlay
        '
        Me.mnuMetadataPlay.Name = "mnuMetadataPlay"
        Me.mnuMetadataPlay.Size = New System.Drawing.Size(273, 22)
        Me.mnuMetadataPlay.Text = "Play"
        '
        'mnuMetadataSelect
        '
        Me.mnuMetadataSelect.Name = "mnuMetadataSelect"
        Me.mnuMetadataSelect.Size = New System.Drawing.Size(273, 22)
        Me.mnuMetadataSelect.Text = "Select"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(270, 6)
        '
        'mnuMetadataExport
        '
        Me.mnuMetadataExport.Name = "mnuMetadataExport"
        Me.mnuMetadataExport.Size = New System.Drawing.Size(273, 22)
        Me.mnuMetadataExport.Text = "Export"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(270, 6)
        '
        'mnuMetadataAddToCompilation
        '
        Me.mnuMetadataAddToCompilation.Name = "mnuMetadataAddToCompilation"
        Me.mnuMetadataAddToCompilation.Size = New System.Drawing.Size(273, 22)
        Me.mnuMetadataAddToCompilation.Text = "Add to Compilation"
        '
        'mnuMetadataAddToCompilationRoll
        '
        Me.mnuMetadataAddToCompilationRoll.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuMetadataAddToCompilationRoll5, Me.mnuMetadataAddToCompilationRoll10, Me.mnuMetadataAddToCompilationRoll15, Me.mnuMetadataAddToCompilationRoll30})
        Me.mnuMetadataAddToCompilationRoll.Name = "mnuMetadataAddToCompilationRoll"
        Me.mnuMetadataAddToCompilationRoll.Size = New System.Drawing.Size(273, 22)
        Me.mnuMetadataAddToCompilationRoll.Text = "Add to Compilation with pre/post roll"
        '
        'mnuMetadataAddToCompilationRoll5
        '
        Me.mnuMetadataAddToCompilationRoll5.Name = "mnuMetadataAddToCompilationRoll5"
        Me.mnuMetadataAddToCompilationRoll5.Size = New System.Drawing.Size(132, 22)
        Me.mnuMetadataAddToCompilationRoll5.Text = "5 seconds"
        '
        'mnuMetadataAddToCompilationRoll10
        '
        Me.mnuMetadataAddToCompilationRoll10.Name = "mnuMetadataAddToCompilationRoll10"
        Me.mnuMetadataAddToCompilationRoll10.Size = New System.Drawing.Size(132, 22)
        Me.mnuMetadataAddToCompilationRoll10.Text = "10 seconds"
        '
        'mnuMetadataAddToCompilationRoll15
        '
        Me.mnuMetadataAddToCompilationRoll15.Name = "mnuMetadataAddToCompilationRoll15"
        Me.mnuMetadataAddToCompilationRoll15.Size = New System.Drawing.Size(132, 22)
        Me.mnuMetadataAddToCompilationRoll15.Text = "15 seconds"
        '
        'mnuMetadataAddToCompilationRoll30
        '
        Me.mnuMetadataAddToCompilationRoll30.Name = "mnuMetadataAddToCompilationRoll30"
        Me.mnuMetadataAddToCompilationRoll30.Size = New System.Drawing.Size(132, 22)
        Me.mnuMetadataAddToCompilationRoll30.Text = "30 seconds"
        '
        'mnuMetadataSeparatorOpenLink
        '
        Me.mnuMetadataSeparatorOpenLink.Name = "mnuMetadataSeparatorOpenLink"
        Me.mnuMetadataSeparatorOpenLink.Size = New System.Drawing.Size(270, 6)
        '
        'mnuMetadataOpenLink
        '
        Me.mnuMetadataOpenLink.Name = "mnuMetadataOpenLink"
        Me.mnuMetadataOpenLink.Size = New System.Drawing.Size(273, 22)
        Me.mnuMetadataOpenLink.Text = "Open link"
        '
        'mnuMetadataCopyDescription
        '
        Me.mnuMetadataCopyDescription.Name = "mnuMetadataCopyDescription"
        Me.mnuMetadataCopyDescription.Size = New System.Drawing.Size(273, 22)
        Me.mnuMetadataCopyDescription.Text = "Copy Description"
        '
        'pnlCustomLogo
        '
        Me.pnlCustomLogo.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlCustomLogo.Location = New System.Drawing.Point(1038, 262)
        Me.pnlCustomLogo.Name = "pnlCustomLogo"
        Me.pnlCustomLogo.Size = New System.Drawing.Size(169, 63)
        Me.pnlCustomLogo.TabIndex = 29
        '
        'tabMetadata
        '
        Me.tabMetadata.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabMetadata.Controls.Add(Me.tabPageCurrent)
        Me.tabMetadata.Controls.Add(Me.TabPage3)
        Me.tabMetadata.Controls.Add(Me.TabPage4)
        Me.tabMetadata.Location = New System.Drawing.Point(3, 3)
        Me.tabMetadata.Name = "tabMetadata"
        Me.tabMetadata.SelectedIndex = 0
        Me.tabMetadata.Size = New System.Drawing.Size(652, 218)
        Me.tabMetadata.TabIndex = 31
        '
        'tabPageCurrent
        '
        Me.tabPageCurrent.Controls.Add(Me.pnlBrowserContainer)
        Me.tabPageCurrent.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tabPageCurrent.Location = New System.Drawing.Point(4, 22)
        Me.tabPageCurrent.Name = "tabPageCurrent"
        Me.tabPageCurrent.Padding = New System.Windows.Forms.Padding(3)
        Me.tabPageCurrent.Size = New System.Drawing.Size(644, 192)
        Me.tabPageCurrent.TabIndex = 0
        Me.tabPageCurrent.Text = "Current"
        Me.tabPageCurrent.UseVisualStyleBackColor = True
        '
        'pnlBrowserContainer
        '
        Me.pnlBrowserContainer.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlBrowserContainer.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlBrowserContainer.Controls.Add(Me.webMetadata)
        Me.pnlBrowserContainer.Location = New System.Drawing.Point(6, 6)
        Me.pnlBrowserContainer.Name = "pnlBrowserContainer"
        Me.pnlBrowserContainer.Size = New System.Drawing.Size(632, 185)
        Me.pnlBrowserContainer.TabIndex = 2
        '
        'webMetadata
        '
        Me.webMetadata.AllowNavigation = False
        Me.webMetadata.AllowWebBrowserDrop = False
        Me.webMetadata.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.webMetadata.IsWebBrowserContextMenuEnabled = False
        Me.webMetadata.Location = New System.Drawing.Point(2, 2)
        Me.webMetadata.MinimumSize = New System.Drawing.Size(20, 20)
        Me.webMetadata.Name = "webMetadata"
        Me.webMetadata.ScriptErrorsSuppressed = True
        Me.webMetadata.Size = New System.Drawing.Size(626, 179)
        Me.webMetadata.TabIndex = 1
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.lblEventCountCurrentView)
        Me.TabPage3.Controls.Add(Me.tvwMetadataFilterViewport)
        Me.TabPage3.Controls.Add(Me.chkMetadataFilter)
        Me.TabPage3.Controls.Add(Me.lblMetadataNotFound)
        Me.TabPage3.Controls.Add(Me.lvwMetadataViewport)
        Me.TabPage3.Controls.Add(Me.cmdMetadataFind)
        Me.TabPage3.Controls.Add(Me.txtMetadataFind)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(644, 192)
        Me.TabPage3.TabIndex = 1
        Me.TabPage3.Text = "Current View"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'lblEventCountCurrentView
        '
        Me.lblEventCountCurrentView.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblEventCountCurrentView.AutoSize = True
        Me.lblEventCountCurrentView.Location = New System.Drawing.Point(272, 172)
        Me.lblEventCountCurrentView.Name = "lblEventCountCurrentView"
        Me.lblEventCountCurrentView.Size = New System.Drawing.Size(49, 13)
        Me.lblEventCountCurrentView.TabIndex = 35
        Me.lblEventCountCurrentView.Text = "0 events"
        '
        'tvwMetadataFilterViewport
        '
        Me.tvwMetadataFilterViewport.CheckBoxes = True
        Me.tvwMetadataFilterViewport.FullRowSelect = True
        Me.tvwMetadataFilterViewport.Location = New System.Drawing.Point(448, 233)
        Me.tvwMetadataFilterViewport.Name = "tvwMetadataFilterViewport"
        Me.tvwMetadataFilterViewport.Size = New System.Drawing.Size(121, 21)
        Me.tvwMetadataFilterViewport.TabIndex = 34
        Me.tvwMetadataFilterViewport.Visible = False
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.lblEventCount2Days)
        Me.TabPage4.Controls.Add(Me.tvwMetadataFilter2Days)
        Me.TabPage4.Controls.Add(Me.chkMetadataFilter2Days)
        Me.TabPage4.Controls.Add(Me.lblMetadataNotFound2Days)
        Me.TabPage4.Controls.Add(Me.lvwMetadata2Days)
        Me.TabPage4.Controls.Add(Me.cmdMetadataFind2Days)
        Me.TabPage4.Controls.Add(Me.txtMetadataFind2Days)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Size = New System.Drawing.Size(644, 192)
        Me.TabPage4.TabIndex = 2
        Me.TabPage4.Text = "2 Day View"
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'lblEventCount2Days
        '
        Me.lblEventCount2Days.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblEventCount2Days.AutoSize = True
        Me.lblEventCount2Days.Location = New System.Drawing.Point(272, 172)
        Me.lblEventCount2Days.Name = "lblEventCount2Days"
        Me.lblEventCount2Days.Size = New System.Drawing.Size(49, 13)
        Me.lblEventCount2Days.TabIndex = 41
        Me.lblEventCount2Days.Text = "0 events"
        '
        'tvwMetadataFilter2Days
        '
        Me.tvwMetadataFilter2Days.CheckBoxes = True
        Me.tvwMetadataFilter2Days.FullRowSelect = True
        Me.tvwMetadataFilter2Days.Location = New System.Drawing.Point(439, 231)
        Me.tvwMetadataFilter2Days.Name = "tvwMetadataFilter2Days"
        Me.tvwMetadataFilter2Days.Size = New System.Drawing.Size(121, 21)
        Me.tvwMetadataFilter2Days.TabIndex = 40
        Me.tvwMetadataFilter2Days.Visible = False
        '
        'chkMetadataFilter2Days
        '
        Me.chkMetadataFilter2Days.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkMetadataFilter2Days.Appearance = System.Windows.Forms.Appearance.Button
        Me.chkMetadataFilter2Days.Image = CType(resources.GetObject("chkMetadataFilter2Days.Image"), System.Drawing.Image)
        Me.chkMetadataFilter2Days.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkMetadataFilter2Days.Location = New System.Drawing.Point(4, 3)
        Me.chkMetadataFilter2Days.Name = "chkMetadataFilter2Days"
        Me.chkMetadataFilter2Days.Padding = New System.Windows.Forms.Padding(0, 1, 3, 0)
        Me.chkMetadataFilter2Days.Size = New System.Drawing.Size(634, 23)
        Me.chkMetadataFilter2Days.TabIndex = 39
        Me.chkMetadataFilter2Days.Text = "Select Filter..."
        Me.chkMetadataFilter2Days.UseVisualStyleBackColor = True
        '
        'lblMetadataNotFound2Days
        '
        Me.lblMetadataNotFound2Days.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblMetadataNotFound2Days.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblMetadataNotFound2Days.ForeColor = System.Drawing.Color.Black
        Me.lblMetadataNotFound2Days.Location = New System.Drawing.Point(190, 168)
        Me.lblMetadataNotFound2Days.Name = "lblMetadataNotFound2Days"
        Me.lblMetadataNotFound2Days.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.lblMetadataNotFound2Days.Size = New System.Drawing.Size(70, 20)
        Me.lblMetadataNotFound2Days.TabIndex = 37
        Me.lblMetadataNotFound2Days.Text = "Not Found"
        Me.lblMetadataNotFound2Days.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblMetadataNotFound2Days.Visible = False
        '
        'lvwMetadata2Days
        '
        Me.lvwMetadata2Days.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvwMetadata2Days.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader15, Me.ColumnHeader16, Me.ColumnHeader18, Me.ColumnHeader17})
        Me.lvwMetadata2Days.FullRowSelect = True
        Me.lvwMetadata2Days.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lvwMetadata2Days.HideSelection = False
        Me.lvwMetadata2Days.Location = New System.Drawing.Point(4, 28)
        Me.lvwMetadata2Days.Name = "lvwMetadata2Days"
        Me.lvwMetadata2Days.Size = New System.Drawing.Size(634, 136)
        Me.lvwMetadata2Days.SmallImageList = Me.imgEventList
        Me.lvwMetadata2Days.TabIndex = 34
        Me.lvwMetadata2Days.UseCompatibleStateImageBehavior = False
        Me.lvwMetadata2Days.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader15
        '
        Me.ColumnHeader15.Text = "Type"
        '
        'ColumnHeader16
        '
        Me.ColumnHeader16.Text = "Start Time"
        Me.ColumnHeader16.Width = 73
        '
        'ColumnHeader18
        '
        Me.ColumnHeader18.Text = "End Time"
        Me.ColumnHeader18.Width = 69
        '
        'ColumnHeader17
        '
        Me.ColumnHeader17.Text = "Description"
        Me.ColumnHeader17.Width = 127
        '
        'cmdMetadataFind2Days
        '
        Me.cmdMetadataFind2Days.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdMetadataFind2Days.Location = New System.Drawing.Point(138, 167)
        Me.cmdMetadataFind2Days.Name = "cmdMetadataFind2Days"
        Me.cmdMetadataFind2Days.Size = New System.Drawing.Size(46, 22)
        Me.cmdMetadataFind2Days.TabIndex = 35
        Me.cmdMetadataFind2Days.Text = "Find"
        Me.cmdMetadataFind2Days.UseVisualStyleBackColor = True
        '
        'txtMetadataFind2Days
        '
        Me.txtMetadataFind2Days.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtMetadataFind2Days.Location = New System.Drawing.Point(4, 168)
        Me.txtMetadataFind2Days.Name = "txtMetadataFind2Days"
        Me.txtMetadataFind2Days.Size = New System.Drawing.Size(128, 21)
        Me.txtMetadataFind2Days.TabIndex = 36
        '
        'tabCompilation
        '
        Me.tabCompilation.AllowDrop = True
        Me.tabCompilation.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabCompilation.Controls.Add(Me.tabPageCompilation)
        Me.tabCompilation.Controls.Add(Me.tabPageQuickExport)
        Me.tabCompilation.Location = New System.Drawing.Point(3, 3)
        Me.tabCompilation.Name = "tabCompilation"
        Me.tabCompilation.SelectedIndex = 0
        Me.tabCompilation.Size = New System.Drawing.Size(553, 218)
        Me.tabCompilation.TabIndex = 32
        '
        'tabPageCompilation
        '
        Me.tabPageCompilation.Controls.Add(Me.cmdCompilationItemDown)
        Me.tabPageCompilation.Controls.Add(Me.cmdCompilationItemUp)
        Me.tabPageCompilation.Controls.Add(Me.cmdRemoveFromCompilation)
        Me.tabPageCompilation.Controls.Add(Me.cmdClearCompilation)
        Me.tabPageCompilation.Controls.Add(Me.lblTotalLength)
        Me.tabPageCompilation.Controls.Add(Me.lvwCompilation)
        Me.tabPageCompilation.Controls.Add(Me.cmdCompile)
        Me.tabPageCompilation.Controls.Add(Me.cmdCompileRecurrence)
        Me.tabPageCompilation.Location = New System.Drawing.Point(4, 22)
        Me.tabPageCompilation.Name = "tabPageCompilation"
        Me.tabPageCompilation.Padding = New System.Windows.Forms.Padding(3)
        Me.tabPageCompilation.Size = New System.Drawing.Size(545, 192)
        Me.tabPageCompilation.TabIndex = 0
        Me.tabPageCompilation.Text = "Compilation"
        Me.tabPageCompilation.UseVisualStyleBackColor = True
        '
        'tabPageQuickExport
        '
        Me.tabPageQuickExport.Controls.Add(Me.cmdRemoveAllCompletedQuickExports)
        Me.tabPageQuickExport.Controls.Add(Me.cmdCancelAllQuickExports)
        Me.tabPageQuickExport.Controls.Add(Me.pnlQuickExport)
        Me.tabPageQuickExport.Controls.Add(Me.cmdOpenExportDirectory)
        Me.tabPageQuickExport.Location = New System.Drawing.Point(4, 22)
        Me.tabPageQuickExport.Name = "tabPageQuickExport"
        Me.tabPageQuickExport.Size = New System.Drawing.Size(545, 192)
        Me.tabPageQuickExport.TabIndex = 1
        Me.tabPageQuickExport.Text = "Quick Export"
        Me.tabPageQuickExport.UseVisualStyleBackColor = True
        '
        'pnlQuickExport
        '
        Me.pnlQuickExport.AllowDrop = True
        Me.pnlQuickExport.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlQuickExport.AutoScroll = True
        Me.pnlQuickExport.AutoScrollMargin = New System.Drawing.Size(0, EPG_IMG_INDEX_FOLDER_OPEN)
        Me.pnlQuickExport.BackColor = System.Drawing.Color.White
        Me.pnlQuickExport.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlQuickExport.Location = New System.Drawing.Point(3, 29)
        Me.pnlQuickExport.Name = "pnlQuickExport"
        Me.pnlQuickExport.Size = New System.Drawing.Size(539, 160)
        Me.pnlQuickExport.TabIndex = 1
        '
        'tmrOpenLogChooserWindow
        '
        Me.tmrOpenLogChooserWindow.Interval = 500
        '
        'splitMain
        '
        Me.splitMain.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.splitMain.Location = New System.Drawing.Point(0, 124)
        Me.splitMain.Name = "splitMain"
        Me.splitMain.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splitMain.Panel1
        '
        Me.splitMain.Panel1.Controls.Add(Me.tlpPlayControls)
        Me.splitMain.Panel1.Controls.Add(Me.cmdMovePrevDay)
        Me.splitMain.Panel1.Controls.Add(Me.ctlHourBar)
        Me.splitMain.Panel1.Controls.Add(Me.pnlCustomLogo)
        Me.splitMain.Panel1.Controls.Add(Me.cmdMoveNextDay)
        Me.splitMain.Panel1.Controls.Add(Me.ctlTimeView)
        Me.splitMain.Panel1.Controls.Add(Me.tbVolume)
        Me.splitMain.Panel1.Controls.Add(Me.cmdMute)
        Me.splitMain.Panel1.Controls.Add(Me.ctlPeakRight)
        Me.splitMain.Panel1.Controls.Add(Me.ctlPeakLeft)
        Me.splitMain.Panel1MinSize = 350
        '
        'splitMain.Panel2
        '
        Me.splitMain.Panel2.Controls.Add(Me.splitMetadataCompilation)
        Me.splitMain.Panel2MinSize = 190
        Me.splitMain.Size = New System.Drawing.Size(1227, 587)
        Me.splitMain.SplitterDistance = 352
        Me.splitMain.TabIndex = 12
        '
        'tlpPlayControls
        '
        Me.tlpPlayControls.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tlpPlayControls.AutoSize = True
        Me.tlpPlayControls.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.tlpPlayControls.ColumnCount = 1
        Me.tlpPlayControls.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tlpPlayControls.Controls.Add(Me.Panel2, 0, 4)
        Me.tlpPlayControls.Controls.Add(Me.lblCurrentTime, 0, 0)
        Me.tlpPlayControls.Controls.Add(Me.lblCursorDate, 0, 1)
        Me.tlpPlayControls.Controls.Add(Me.cmdPlay, 0, 2)
        Me.tlpPlayControls.Controls.Add(Me.Panel1, 0, 3)
        Me.tlpPlayControls.Location = New System.Drawing.Point(1025, 95)
        Me.tlpPlayControls.Name = "tlpPlayControls"
        Me.tlpPlayControls.RowCount = 5
        Me.tlpPlayControls.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tlpPlayControls.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tlpPlayControls.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tlpPlayControls.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tlpPlayControls.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tlpPlayControls.Size = New System.Drawing.Size(198, 164)
        Me.tlpPlayControls.TabIndex = 45
        '
        'Panel2
        '
        Me.Panel2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel2.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.Panel2.Controls.Add(Me.cmdExportSelection)
        Me.Panel2.Controls.Add(Me.cmdSetEnd)
        Me.Panel2.Controls.Add(Me.cmdSetStart)
        Me.Panel2.Location = New System.Drawing.Point(3, 133)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(192, 28)
        Me.Panel2.TabIndex = 45
        '
        'lblCurrentTime
        '
        Me.lblCurrentTime.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCurrentTime.BackColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.lblCurrentTime.Font = New System.Drawing.Font("Tahoma", 20.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCurrentTime.ForeColor = System.Drawing.Color.White
        Me.lblCurrentTime.Location = New System.Drawing.Point(3, 0)
        Me.lblCurrentTime.Name = "lblCurrentTime"
        Me.lblCurrentTime.Size = New System.Drawing.Size(192, 33)
        Me.lblCurrentTime.TabIndex = 35
        Me.lblCurrentTime.Text = "00:00:00"
        Me.lblCurrentTime.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblCursorDate
        '
        Me.lblCursorDate.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCursorDate.BackColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.lblCursorDate.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCursorDate.ForeColor = System.Drawing.Color.White
        Me.lblCursorDate.Location = New System.Drawing.Point(3, 33)
        Me.lblCursorDate.Name = "lblCursorDate"
        Me.lblCursorDate.Size = New System.Drawing.Size(192, 13)
        Me.lblCursorDate.TabIndex = 39
        Me.lblCursorDate.Text = "Saturday 12 September 2015"
        Me.lblCursorDate.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblCursorDate.Visible = False
        '
        'cmdPlay
        '
        Me.cmdPlay.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdPlay.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.cmdPlay.Image = CType(resources.GetObject("cmdPlay.Image"), System.Drawing.Image)
        Me.cmdPlay.Location = New System.Drawing.Point(3, 49)
        Me.cmdPlay.Name = "cmdPlay"
        Me.cmdPlay.Padding = New System.Windows.Forms.Padding(4, 0, 0, 0)
        Me.cmdPlay.Size = New System.Drawing.Size(191, 40)
        Me.cmdPlay.TabIndex = 0
        Me.cmdPlay.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.Panel1.Controls.Add(Me.cmdSeekForward2)
        Me.Panel1.Controls.Add(Me.cmdSeekBack2)
        Me.Panel1.Controls.Add(Me.cmdSeekForward1)
        Me.Panel1.Controls.Add(Me.cmdSeekBack1)
        Me.Panel1.Location = New System.Drawing.Point(3, 95)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(192, 32)
        Me.Panel1.TabIndex = 45
        '
        'ctlHourBar
        '
        Me.ctlHourBar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ctlHourBar.CursorPosition = New Date(CType(0, Long))
        Me.ctlHourBar.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ctlHourBar.Location = New System.Drawing.Point(41, 3)
        Me.ctlHourBar.Name = "ctlHourBar"
        Me.ctlHourBar.SelectionLengthChanged = System.TimeSpan.Parse("00:00:00")
        Me.ctlHourBar.Size = New System.Drawing.Size(1145, 83)
        Me.ctlHourBar.TabIndex = EPG_IMG_INDEX_FOLDER_OPEN
        Me.ctlHourBar.View = Nothing
        '
        'ctlTimeView
        '
        Me.ctlTimeView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ctlTimeView.BackColor = System.Drawing.Color.White
        Me.ctlTimeView.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ctlTimeView.CursorPosition = System.TimeSpan.Parse("00:00:00")
        Me.ctlTimeView.DataBindings.Add(New System.Windows.Forms.Binding("Description", Me.PlaybackViewBindingSource, "CurrentDayDescription", True))
        Me.ctlTimeView.Description = ""
        Me.ctlTimeView.Location = New System.Drawing.Point(6, 92)
        Me.ctlTimeView.Margin = New System.Windows.Forms.Padding(4)
        Me.ctlTimeView.Name = "ctlTimeView"
        Me.ctlTimeView.SelectionLengthChanged = System.TimeSpan.Parse("00:00:00")
        Me.ctlTimeView.Size = New System.Drawing.Size(955, 257)
        Me.ctlTimeView.TabIndex = 11
        Me.ctlTimeView.View = Nothing
        Me.ctlTimeView.ViewsEpg = Nothing
        Me.ctlTimeView.ViewsEvents = Nothing
        '
        'ctlPeakRight
        '
        Me.ctlPeakRight.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ctlPeakRight.BackColor = System.Drawing.Color.Gray
        Me.ctlPeakRight.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ctlPeakRight.CutoffLevel = 40
        Me.ctlPeakRight.Location = New System.Drawing.Point(980, 93)
        Me.ctlPeakRight.Logarithmic = False
        Me.ctlPeakRight.Margin = New System.Windows.Forms.Padding(4)
        Me.ctlPeakRight.Name = "ctlPeakRight"
        Me.ctlPeakRight.Size = New System.Drawing.Size(9, 256)
        Me.ctlPeakRight.TabIndex = 21
        Me.ctlPeakRight.Value = 0.0R
        Me.ctlPeakRight.VUImage = Nothing
        '
        'ctlPeakLeft
        '
        Me.ctlPeakLeft.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ctlPeakLeft.BackColor = System.Drawing.Color.Gray
        Me.ctlPeakLeft.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ctlPeakLeft.CutoffLevel = 40
        Me.ctlPeakLeft.Location = New System.Drawing.Point(969, 93)
        Me.ctlPeakLeft.Logarithmic = False
        Me.ctlPeakLeft.Margin = New System.Windows.Forms.Padding(4)
        Me.ctlPeakLeft.Name = "ctlPeakLeft"
        Me.ctlPeakLeft.Size = New System.Drawing.Size(9, 256)
        Me.ctlPeakLeft.TabIndex = 22
        Me.ctlPeakLeft.Value = 0.0R
        Me.ctlPeakLeft.VUImage = Nothing
        '
        'splitMetadataCompilation
        '
        Me.splitMetadataCompilation.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.splitMetadataCompilation.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.splitMetadataCompilation.Location = New System.Drawing.Point(3, 4)
        Me.splitMetadataCompilation.Name = "splitMetadataCompilation"
        '
        'splitMetadataCompilation.Panel1
        '
        Me.splitMetadataCompilation.Panel1.Controls.Add(Me.tabMetadata)
        Me.splitMetadataCompilation.Panel1MinSize = 200
        '
        'splitMetadataCompilation.Panel2
        '
        Me.splitMetadataCompilation.Panel2.Controls.Add(Me.tabCompilation)
        Me.splitMetadataCompilation.Panel2MinSize = 230
        Me.splitMetadataCompilation.Size = New System.Drawing.Size(1221, 224)
        Me.splitMetadataCompilation.SplitterDistance = 658
        Me.splitMetadataCompilation.TabIndex = 0
        '
        'pnlEpgOuter
        '
        Me.pnlEpgOuter.BackColor = System.Drawing.Color.CornflowerBlue
        Me.pnlEpgOuter.Controls.Add(Me.pnlEpgInner)
        Me.pnlEpgOuter.Location = New System.Drawing.Point(143, 124)
        Me.pnlEpgOuter.Name = "pnlEpgOuter"
        Me.pnlEpgOuter.Size = New System.Drawing.Size(861, 320)
        Me.pnlEpgOuter.TabIndex = 28
        '
        'pnlEpgInner
        '
        Me.pnlEpgInner.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlEpgInner.BackColor = System.Drawing.Color.Silver
        Me.pnlEpgInner.Controls.Add(Me.chkEpgFrom)
        Me.pnlEpgInner.Controls.Add(Me.chkEpgUntil)
        Me.pnlEpgInner.Controls.Add(Me.GroupBox1)
        Me.pnlEpgInner.Controls.Add(Me.cmdGoToEpgEvent)
        Me.pnlEpgInner.Controls.Add(Me.cmdAddEpgEventToCompilation)
        Me.pnlEpgInner.Controls.Add(Me.txtEpgSearch)
        Me.pnlEpgInner.Controls.Add(Me.Label5)
        Me.pnlEpgInner.Controls.Add(Me.lblEpgEvents)
        Me.pnlEpgInner.Controls.Add(Me.lvwEPGEvents)
        Me.pnlEpgInner.Controls.Add(Me.dtEPGSearchStartDate)
        Me.pnlEpgInner.Controls.Add(Me.tvwEpgItems)
        Me.pnlEpgInner.Controls.Add(Me.dtEPGSearchEndDate)
        Me.pnlEpgInner.Controls.Add(Me.cmdEPGSearch)
        Me.pnlEpgInner.Controls.Add(Me.lblEpgCount)
        Me.pnlEpgInner.Location = New System.Drawing.Point(3, 3)
        Me.pnlEpgInner.Name = "pnlEpgInner"
        Me.pnlEpgInner.Size = New System.Drawing.Size(855, 314)
        Me.pnlEpgInner.TabIndex = 25
        '
        'chkEpgFrom
        '
        Me.chkEpgFrom.AutoSize = True
        Me.chkEpgFrom.Checked = True
        Me.chkEpgFrom.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEpgFrom.Location = New System.Drawing.Point(EPG_IMG_INDEX_FOLDER_OPEN, 52)
        Me.chkEpgFrom.Name = "chkEpgFrom"
        Me.chkEpgFrom.Size = New System.Drawing.Size(54, 17)
        Me.chkEpgFrom.TabIndex = 30
        Me.chkEpgFrom.Text = "From:"
        Me.chkEpgFrom.UseVisualStyleBackColor = True
        '
        'chkEpgUntil
        '
        Me.chkEpgUntil.AutoSize = True
        Me.chkEpgUntil.Checked = True
        Me.chkEpgUntil.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEpgUntil.Location = New System.Drawing.Point(141, 52)
        Me.chkEpgUntil.Name = "chkEpgUntil"
        Me.chkEpgUntil.Size = New System.Drawing.Size(51, 17)
        Me.chkEpgUntil.TabIndex = 29
        Me.chkEpgUntil.Text = "Until:"
        Me.chkEpgUntil.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.lblEpgEndTime)
        Me.GroupBox1.Controls.Add(Me.cmdGoToEpgProgramme)
        Me.GroupBox1.Controls.Add(Me.lblEpgStartTime)
        Me.GroupBox1.Controls.Add(Me.lblEpgEndTimeDesc)
        Me.GroupBox1.Controls.Add(Me.lblEpgStartTimeDesc)
        Me.GroupBox1.Controls.Add(Me.Label8)
        Me.GroupBox1.Controls.Add(Me.lblEpgSubtitleDesc)
        Me.GroupBox1.Controls.Add(Me.lblEpgTitleDesc)
        Me.GroupBox1.Controls.Add(Me.lblEpgTitle)
        Me.GroupBox1.Controls.Add(Me.lblEpgSubtitle)
        Me.GroupBox1.Controls.Add(Me.lblEpgDescription)
        Me.GroupBox1.Location = New System.Drawing.Point(356, 5)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(490, 152)
        Me.GroupBox1.TabIndex = 28
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "EPG Programme"
        '
        'lblEpgEndTime
        '
        Me.lblEpgEndTime.AutoSize = True
        Me.lblEpgEndTime.Location = New System.Drawing.Point(72, 124)
        Me.lblEpgEndTime.Name = "lblEpgEndTime"
        Me.lblEpgEndTime.Size = New System.Drawing.Size(65, 13)
        Me.lblEpgEndTime.TabIndex = 31
        Me.lblEpgEndTime.Text = "EpgEndTime"
        '
        'lblEpgStartTime
        '
        Me.lblEpgStartTime.AutoSize = True
        Me.lblEpgStartTime.Location = New System.Drawing.Point(72, 102)
        Me.lblEpgStartTime.Name = "lblEpgStartTime"
        Me.lblEpgStartTime.Size = New System.Drawing.Size(71, 13)
        Me.lblEpgStartTime.TabIndex = 30
        Me.lblEpgStartTime.Text = "EpgStartTime"
        '
        'lblEpgEndTimeDesc
        '
        Me.lblEpgEndTimeDesc.AutoSize = True
        Me.lblEpgEndTimeDesc.Location = New System.Drawing.Point(6, 124)
        Me.lblEpgEndTimeDesc.Name = "lblEpgEndTimeDesc"
        Me.lblEpgEndTimeDesc.Size = New System.Drawing.Size(54, 13)
        Me.lblEpgEndTimeDesc.TabIndex = 29
        Me.lblEpgEndTimeDesc.Text = "End Time:"
        '
        'lblEpgStartTimeDesc
        '
        Me.lblEpgStartTimeDesc.AutoSize = True
        Me.lblEpgStartTimeDesc.Location = New System.Drawing.Point(6, 102)
        Me.lblEpgStartTimeDesc.Name = "lblEpgStartTimeDesc"
        Me.lblEpgStartTimeDesc.Size = New System.Drawing.Size(60, 13)
        Me.lblEpgStartTimeDesc.TabIndex = 28
        Me.lblEpgStartTimeDesc.Text = "Start Time:"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(6, 64)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(64, 13)
        Me.Label8.TabIndex = 27
        Me.Label8.Text = "Description:"
        '
        'lblEpgSubtitleDesc
        '
        Me.lblEpgSubtitleDesc.AutoSize = True
        Me.lblEpgSubtitleDesc.Location = New System.Drawing.Point(6, 42)
        Me.lblEpgSubtitleDesc.Name = "lblEpgSubtitleDesc"
        Me.lblEpgSubtitleDesc.Size = New System.Drawing.Size(49, 13)
        Me.lblEpgSubtitleDesc.TabIndex = 26
        Me.lblEpgSubtitleDesc.Text = "SubTitle:"
        '
        'lblEpgTitleDesc
        '
        Me.lblEpgTitleDesc.AutoSize = True
        Me.lblEpgTitleDesc.Location = New System.Drawing.Point(6, 20)
        Me.lblEpgTitleDesc.Name = "lblEpgTitleDesc"
        Me.lblEpgTitleDesc.Size = New System.Drawing.Size(31, 13)
        Me.lblEpgTitleDesc.TabIndex = 25
        Me.lblEpgTitleDesc.Text = "Title:"
        '
        'lblEpgTitle
        '
        Me.lblEpgTitle.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblEpgTitle.AutoEllipsis = True
        Me.lblEpgTitle.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEpgTitle.ForeColor = System.Drawing.Color.Black
        Me.lblEpgTitle.Location = New System.Drawing.Point(72, 20)
        Me.lblEpgTitle.Name = "lblEpgTitle"
        Me.lblEpgTitle.Size = New System.Drawing.Size(410, 13)
        Me.lblEpgTitle.TabIndex = 24
        Me.lblEpgTitle.Text = "Epg Title"
        Me.lblEpgTitle.UseMnemonic = False
        '
        'lblEpgSubtitle
        '
        Me.lblEpgSubtitle.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblEpgSubtitle.AutoEllipsis = True
        Me.lblEpgSubtitle.ForeColor = System.Drawing.Color.Black
        Me.lblEpgSubtitle.Location = New System.Drawing.Point(72, 42)
        Me.lblEpgSubtitle.Name = "lblEpgSubtitle"
        Me.lblEpgSubtitle.Size = New System.Drawing.Size(410, 13)
        Me.lblEpgSubtitle.TabIndex = 24
        Me.lblEpgSubtitle.Text = "Epg Subtitle"
        Me.lblEpgSubtitle.UseMnemonic = False
        '
        'lblEpgDescription
        '
        Me.lblEpgDescription.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblEpgDescription.AutoEllipsis = True
        Me.lblEpgDescription.ForeColor = System.Drawing.Color.Black
        Me.lblEpgDescription.Location = New System.Drawing.Point(72, 64)
        Me.lblEpgDescription.Name = "lblEpgDescription"
        Me.lblEpgDescription.Size = New System.Drawing.Size(410, 28)
        Me.lblEpgDescription.TabIndex = 24
        Me.lblEpgDescription.Text = "Epg Description"
        Me.lblEpgDescription.UseMnemonic = False
        '
        'txtEpgSearch
        '
        Me.txtEpgSearch.Location = New System.Drawing.Point(EPG_IMG_INDEX_FOLDER_OPEN, 26)
        Me.txtEpgSearch.Name = "txtEpgSearch"
        Me.txtEpgSearch.Size = New System.Drawing.Size(228, 21)
        Me.txtEpgSearch.TabIndex = 22
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.ForeColor = System.Drawing.Color.Black
        Me.Label5.Location = New System.Drawing.Point(7, EPG_IMG_INDEX_FOLDER_OPEN)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(61, 13)
        Me.Label5.TabIndex = 0
        Me.Label5.Text = "Search for:"
        '
        'lblEpgEvents
        '
        Me.lblEpgEvents.AutoSize = True
        Me.lblEpgEvents.ForeColor = System.Drawing.Color.Black
        Me.lblEpgEvents.Location = New System.Drawing.Point(356, 160)
        Me.lblEpgEvents.Name = "lblEpgEvents"
        Me.lblEpgEvents.Size = New System.Drawing.Size(44, 13)
        Me.lblEpgEvents.TabIndex = 24
        Me.lblEpgEvents.Text = "Events:"
        '
        'lvwEPGEvents
        '
        Me.lvwEPGEvents.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvwEPGEvents.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colEpgType, Me.colEpgStartTime, Me.colEpgEndTime, Me.colEpgDesc})
        Me.lvwEPGEvents.FullRowSelect = True
        Me.lvwEPGEvents.HideSelection = False
        Me.lvwEPGEvents.Location = New System.Drawing.Point(356, 176)
        Me.lvwEPGEvents.MultiSelect = False
        Me.lvwEPGEvents.Name = "lvwEPGEvents"
        Me.lvwEPGEvents.Size = New System.Drawing.Size(496, 93)
        Me.lvwEPGEvents.SmallImageList = Me.imgMetadata
        Me.lvwEPGEvents.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lvwEPGEvents.TabIndex = 20
        Me.lvwEPGEvents.UseCompatibleStateImageBehavior = False
        Me.lvwEPGEvents.View = System.Windows.Forms.View.Details
        '
        'colEpgType
        '
        Me.colEpgType.Text = "Type"
        '
        'colEpgStartTime
        '
        Me.colEpgStartTime.Text = "Start Time"
        Me.colEpgStartTime.Width = 140
        '
        'colEpgEndTime
        '
        Me.colEpgEndTime.Text = "End Time"
        Me.colEpgEndTime.Width = METADATA_FILTER_HEIGHT
        '
        'colEpgDesc
        '
        Me.colEpgDesc.Text = "Description"
        Me.colEpgDesc.Width = 152
        '
        'dtEPGSearchStartDate
        '
        Me.dtEPGSearchStartDate.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtEPGSearchStartDate.Location = New System.Drawing.Point(EPG_IMG_INDEX_FOLDER_OPEN, 72)
        Me.dtEPGSearchStartDate.Name = "dtEPGSearchStartDate"
        Me.dtEPGSearchStartDate.Size = New System.Drawing.Size(97, 21)
        Me.dtEPGSearchStartDate.TabIndex = 4
        '
        'tvwEpgItems
        '
        Me.tvwEpgItems.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.tvwEpgItems.HideSelection = False
        Me.tvwEpgItems.ImageIndex = 0
        Me.tvwEpgItems.ImageList = Me.imgMetadata
        Me.tvwEpgItems.Location = New System.Drawing.Point(EPG_IMG_INDEX_FOLDER_OPEN, METADATA_FILTER_HEIGHT)
        Me.tvwEpgItems.Name = "tvwEpgItems"
        Me.tvwEpgItems.SelectedImageIndex = 0
        Me.tvwEpgItems.Size = New System.Drawing.Size(SPLITTER_RIGHT_LIMIT, 171)
        Me.tvwEpgItems.TabIndex = 23
        '
        'dtEPGSearchEndDate
        '
        Me.dtEPGSearchEndDate.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtEPGSearchEndDate.Location = New System.Drawing.Point(141, 72)
        Me.dtEPGSearchEndDate.Name = "dtEPGSearchEndDate"
        Me.dtEPGSearchEndDate.Size = New System.Drawing.Size(97, 21)
        Me.dtEPGSearchEndDate.TabIndex = 4
        '
        'cmdEPGSearch
        '
        Me.cmdEPGSearch.Location = New System.Drawing.Point(EPG_IMG_INDEX_FOLDER_OPEN, 101)
        Me.cmdEPGSearch.Name = "cmdEPGSearch"
        Me.cmdEPGSearch.Size = New System.Drawing.Size(97, 23)
        Me.cmdEPGSearch.TabIndex = 5
        Me.cmdEPGSearch.Text = "Search"
        Me.cmdEPGSearch.UseVisualStyleBackColor = True
        '
        'lblEpgCount
        '
        Me.lblEpgCount.AutoSize = True
        Me.lblEpgCount.ForeColor = System.Drawing.Color.Black
        Me.lblEpgCount.Location = New System.Drawing.Point(138, 106)
        Me.lblEpgCount.Name = "lblEpgCount"
        Me.lblEpgCount.Size = New System.Drawing.Size(74, 13)
        Me.lblEpgCount.TabIndex = 21
        Me.lblEpgCount.Text = "Found 0 items"
        Me.lblEpgCount.Visible = False
        '
        'cmsEpgEvent
        '
        Me.cmsEpgEvent.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.cmsEpgEvent.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEpgPlay, Me.mnuEpgSelect, Me.ToolStripSeparator2, Me.mnuEpgExport, Me.ToolStripSeparator4, Me.mnuEpgAddToCompilation, Me.mnuEpgAddToCompilationRoll, Me.ToolStripSeparator7, Me.mnuEpgCopyDescription, Me.ToolStripSeparator8, Me.mnuEpgLinks})
        Me.cmsEpgEvent.Name = "cmsMetadataItem"
        Me.cmsEpgEvent.Size = New System.Drawing.Size(274, 182)
        '
        'mnuEpgPlay
        '
        Me.mnuEpgPlay.Name = "mnuEpgPlay"
        Me.mnuEpgPlay.Size = New System.Drawing.Size(273, 22)
        Me.mnuEpgPlay.Text = "Play"
        '
        'mnuEpgSelect
        '
        Me.mnuEpgSelect.Name = "mnuEpgSelect"
        Me.mnuEpgSelect.Size = New System.Drawing.Size(273, 22)
        Me.mnuEpgSelect.Text = "Select"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(270, 6)
        '
        'mnuEpgExport
        '
        Me.mnuEpgExport.Name = "mnuEpgExport"
        Me.mnuEpgExport.Size = New System.Drawing.Size(273, 22)
        Me.mnuEpgExport.Text = "Export"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(270, 6)
        '
        'mnuEpgAddToCompilation
        '
        Me.mnuEpgAddToCompilation.Name = "mnuEpgAddToCompilation"
        Me.mnuEpgAddToCompilation.Size = New System.Drawing.Size(273, 22)
        Me.mnuEpgAddToCompilation.Text = "Add to Compilation"
        '
        'mnuEpgAddToCompilationRoll
        '
        Me.mnuEpgAddToCompilationRoll.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEpgComp5sec, Me.mnuEpgComp10sec, Me.mnuEpgComp15sec, Me.mnuEpgComp30sec})
        Me.mnuEpgAddToCompilationRoll.Name = "mnuEpgAddToCompilationRoll"
        Me.mnuEpgAddToCompilationRoll.Size = New System.Drawing.Size(273, 22)
        Me.mnuEpgAddToCompilationRoll.Text = "Add to Compilation with pre/post roll"
        '
        'mnuEpgComp5sec
        '
        Me.mnuEpgComp5sec.Name = "mnuEpgComp5sec"
        Me.mnuEpgComp5sec.Size = New System.Drawing.Size(132, 22)
        Me.mnuEpgComp5sec.Text = "5 seconds"
        '
        'mnuEpgComp10sec
        '
        Me.mnuEpgComp10sec.Name = "mnuEpgComp10sec"
        Me.mnuEpgComp10sec.Size = New System.Drawing.Size(132, 22)
        Me.mnuEpgComp10sec.Text = "10 seconds"
        '
        'mnuEpgComp15sec
        '
        Me.mnuEpgComp15sec.Name = "mnuEpgComp15sec"
        Me.mnuEpgComp15sec.Size = New System.Drawing.Size(132, 22)
        Me.mnuEpgComp15sec.Text = "15 seconds"
        '
        'mnuEpgComp30sec
        '
        Me.mnuEpgComp30sec.Name = "mnuEpgComp30sec"
        Me.mnuEpgComp30sec.Size = New System.Drawing.Size(132, 22)
        Me.mnuEpgComp30sec.Text = "30 seconds"
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(270, 6)
        '
        'mnuEpgCopyDescription
        '
        Me.mnuEpgCopyDescription.Name = "mnuEpgCopyDescription"
        Me.mnuEpgCopyDescription.Size = New System.Drawing.Size(273, 22)
        Me.mnuEpgCopyDescription.Text = "Copy"
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(270, 6)
        '
        'mnuEpgLinks
        '
        Me.mnuEpgLinks.Name = "mnuEpgLinks"
        Me.mnuEpgLinks.Size = New System.Drawing.Size(273, 22)
        Me.mnuEpgLinks.Text = "Links"
        '
        'cmsEpgNode
        '
        Me.cmsEpgNode.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmsEpgNodePlay, Me.cmsEpgNodeSelect, Me.ToolStripSeparator5, Me.cmsEpgNodeAddToCompilation, Me.cmsEpgNodeAddToCompilationWithRoll, Me.ToolStripSeparator6, Me.cmsEpgNodeExpandAll, Me.cmsEpgNodeCollapseAll})
        Me.cmsEpgNode.Name = "cmsEpgNode"
        Me.cmsEpgNode.Size = New System.Drawing.Size(274, 148)
        '
        'cmsEpgNodePlay
        '
        Me.cmsEpgNodePlay.Name = "cmsEpgNodePlay"
        Me.cmsEpgNodePlay.Size = New System.Drawing.Size(273, 22)
        Me.cmsEpgNodePlay.Text = "Play"
        '
        'cmsEpgNodeSelect
        '
        Me.cmsEpgNodeSelect.Name = "cmsEpgNodeSelect"
        Me.cmsEpgNodeSelect.Size = New System.Drawing.Size(273, 22)
        Me.cmsEpgNodeSelect.Text = "Select"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(270, 6)
        '
        'cmsEpgNodeAddToCompilation
        '
        Me.cmsEpgNodeAddToCompilation.Name = "cmsEpgNodeAddToCompilation"
        Me.cmsEpgNodeAddToCompilation.Size = New System.Drawing.Size(273, 22)
        Me.cmsEpgNodeAddToCompilation.Text = "Add to Compilation"
        '
        'cmsEpgNodeAddToCompilationWithRoll
        '
        Me.cmsEpgNodeAddToCompilationWithRoll.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmsEpgNodeAddToCompilationWithRoll5, Me.cmsEpgNodeAddToCompilationWithRoll10, Me.cmsEpgNodeAddToCompilationWithRoll15, Me.cmsEpgNodeAddToCompilationWithRoll30})
        Me.cmsEpgNodeAddToCompilationWithRoll.Name = "cmsEpgNodeAddToCompilationWithRoll"
        Me.cmsEpgNodeAddToCompilationWithRoll.Size = New System.Drawing.Size(273, 22)
        Me.cmsEpgNodeAddToCompilationWithRoll.Text = "Add to Compilation with pre/post roll"
        '
        'cmsEpgNodeAddToCompilationWithRoll5
        '
        Me.cmsEpgNodeAddToCompilationWithRoll5.Name = "cmsEpgNodeAddToCompilationWithRoll5"
        Me.cmsEpgNodeAddToCompilationWithRoll5.Size = New System.Drawing.Size(132, 22)
        Me.cmsEpgNodeAddToCompilationWithRoll5.Text = "5 seconds"
        '
        'cmsEpgNodeAddToCompilationWithRoll10
        '
        Me.cmsEpgNodeAddToCompilationWithRoll10.Name = "cmsEpgNodeAddToCompilationWithRoll10"
        Me.cmsEpgNodeAddToCompilationWithRoll10.Size = New System.Drawing.Size(132, 22)
        Me.cmsEpgNodeAddToCompilationWithRoll10.Text = "10 seconds"
        '
        'cmsEpgNodeAddToCompilationWithRoll15
        '
        Me.cmsEpgNodeAddToCompilationWithRoll15.Name = "cmsEpgNodeAddToCompilationWithRoll15"
        Me.cmsEpgNodeAddToCompilationWithRoll15.Size = New System.Drawing.Size(132, 22)
        Me.cmsEpgNodeAddToCompilationWithRoll15.Text = "15 seconds"
        '
        'cmsEpgNodeAddToCompilationWithRoll30
        '
        Me.cmsEpgNodeAddToCompilationWithRoll30.Name = "cmsEpgNodeAddToCompilationWithRoll30"
        Me.cmsEpgNodeAddToCompilationWithRoll30.Size = New System.Drawing.Size(132, 22)
        Me.cmsEpgNodeAddToCompilationWithRoll30.Text = "30 seconds"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(270, 6)
        '
        'cmsEpgNodeExpandAll
        '
        Me.cmsEpgNodeExpandAll.Name = "cmsEpgNodeExpandAll"
        Me.cmsEpgNodeExpandAll.Size = New System.Drawing.Size(273, 22)
        Me.cmsEpgNodeExpandAll.Text = "Expand all"
        '
        'cmsEpgNodeCollapseAll
        '
        Me.cmsEpgNodeCollapseAll.Name = "cmsEpgNodeCollapseAll"
        Me.cmsEpgNodeCollapseAll.Size = New System.Drawing.Size(273, 22)
        Me.cmsEpgNodeCollapseAll.Text = "Collapse all"
        '
        'PlaybackSelectionBindingSource
        '
        Me.PlaybackSelectionBindingSource.DataSource = GetType(GaldeLio.PlaybackSelection)
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(1227, 712)
        Me.Controls.Add(Me.pnlSearchEvents)
        Me.Controls.Add(Me.ctlRibbonHost)
        Me.Controls.Add(Me.pnlEpgOuter)
        Me.Controls.Add(Me.splitMain)
        Me.Controls.Add(Me.pnlLoadingLogs)
        Me.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.PlaybackViewBindingSource, "ApplicationDescription", True))
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MinimumSize = New System.Drawing.Size(740, 686)
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Main2"
        CType(Me.tbVolume, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PlaybackViewBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlSearchEvents.ResumeLayout(False)
        Me.pnlSearchEventsInner.ResumeLayout(False)
        Me.pnlSearchEventsInner.PerformLayout()
        Me.pnlLoadingLogs.ResumeLayout(False)
        Me.cmsMetadataItem.ResumeLayout(False)
        Me.tabMetadata.ResumeLayout(False)
        Me.tabPageCurrent.ResumeLayout(False)
        Me.pnlBrowserContainer.ResumeLayout(False)
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.TabPage4.ResumeLayout(False)
        Me.TabPage4.PerformLayout()
        Me.tabCompilation.ResumeLayout(False)
        Me.tabPageCompilation.ResumeLayout(False)
        Me.tabPageCompilation.PerformLayout()
        Me.tabPageQuickExport.ResumeLayout(False)
        Me.splitMain.Panel1.ResumeLayout(False)
        Me.splitMain.Panel1.PerformLayout()
        Me.splitMain.Panel2.ResumeLayout(False)
        CType(Me.splitMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitMain.ResumeLayout(False)
        Me.tlpPlayControls.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.splitMetadataCompilation.Panel1.ResumeLayout(False)
        Me.splitMetadataCompilation.Panel2.ResumeLayout(False)
        CType(Me.splitMetadataCompilation, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitMetadataCompilation.ResumeLayout(False)
        Me.pnlEpgOuter.ResumeLayout(False)
        Me.pnlEpgInner.ResumeLayout(False)
        Me.pnlEpgInner.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.cmsEpgEvent.ResumeLayout(False)
        Me.cmsEpgNode.ResumeLayout(False)
        CType(Me.PlaybackSelectionBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
