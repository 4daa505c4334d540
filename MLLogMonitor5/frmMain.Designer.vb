<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
    Me.notifyMain = New System.Windows.Forms.NotifyIcon(Me.components)
    Me.mnuMain = New System.Windows.Forms.MenuStrip()
    Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuOpenCatalogue = New System.Windows.Forms.ToolStripMenuItem()
    Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
    Me.mnuFileRefresh = New System.Windows.Forms.ToolStripMenuItem()
    Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
    Me.mnuFileExit = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuSettings = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuSettingsRunAtStartup = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuSettingsLoadLastCatalogue = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuHelp = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuHelpAbout = New System.Windows.Forms.ToolStripMenuItem()
    Me.ssStatus = New System.Windows.Forms.StatusStrip()
    Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
    Me.imgServerPanel = New System.Windows.Forms.ImageList(Me.components)
    Me.tmrCheckLogs = New System.Windows.Forms.Timer(Me.components)
    Me.SplitContainerMain = New System.Windows.Forms.SplitContainer()
    Me.ctlServerView = New GaldeLio.ServerView()
    Me.ctlDetailView = New GaldeLio.DetailView()
    Me.mnuMain.SuspendLayout()
    Me.ssStatus.SuspendLayout()
    CType(Me.SplitContainerMain, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SplitContainerMain.Panel1.SuspendLayout()
    Me.SplitContainerMain.Panel2.SuspendLayout()
    Me.SplitContainerMain.SuspendLayout()
    Me.SuspendLayout()
    '
    'notifyMain
    '
    Me.notifyMain.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Info
    Me.notifyMain.Icon = CType(resources.GetObject("notifyMain.Icon"), System.Drawing.Icon)
    Me.notifyMain.Visible = True
    '
    'mnuMain
    '
    Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuSettings, Me.mnuHelp})
    Me.mnuMain.Location = New System.Drawing.Point(0, 0)
    Me.mnuMain.Name = "mnuMain"
    Me.mnuMain.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
    Me.mnuMain.Size = New System.Drawing.Size(873, 24)
    Me.mnuMain.TabIndex = 1
    Me.mnuMain.Text = "MenuStrip1"
    '
    'mnuFile
    '
    Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOpenCatalogue, Me.ToolStripSeparator1, Me.mnuFileRefresh, Me.ToolStripSeparator2, Me.mnuFileExit})
    Me.mnuFile.Name = "mnuFile"
    Me.mnuFile.Size = New System.Drawing.Size(37, 20)
    Me.mnuFile.Text = "&File"
    '
    'mnuOpenCatalogue
    '
    Me.mnuOpenCatalogue.Name = "mnuOpenCatalogue"
    Me.mnuOpenCatalogue.Size = New System.Drawing.Size(169, 22)
    Me.mnuOpenCatalogue.Text = "Open Catalogue..."
    '
    'ToolStripSeparator1
    '
    Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
    Me.ToolStripSeparator1.Size = New System.Drawing.Size(166, 6)
    '
    'mnuFileRefresh
    '
    Me.mnuFileRefresh.Name = "mnuFileRefresh"
    Me.mnuFileRefresh.ShortcutKeys = System.Windows.Forms.Keys.F5
    Me.mnuFileRefresh.Size = New System.Drawing.Size(169, 22)
    Me.mnuFileRefresh.Text = "&Refresh"
    '
    'ToolStripSeparator2
    '
    Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
    Me.ToolStripSeparator2.Size = New System.Drawing.Size(166, 6)
    '
    'mnuFileExit
    '
    Me.mnuFileExit.Name = "mnuFileExit"
    Me.mnuFileExit.Size = New System.Drawing.Size(169, 22)
    Me.mnuFileExit.Text = "E&xit"
    '
    'mnuSettings
    '
    Me.mnuSettings.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSettingsRunAtStartup, Me.mnuSettingsLoadLastCatalogue})
    Me.mnuSettings.Name = "mnuSettings"
    Me.mnuSettings.Size = New System.Drawing.Size(61, 20)
    Me.mnuSettings.Text = "&Settings"
    '
    'mnuSettingsRunAtStartup
    '
    Me.mnuSettingsRunAtStartup.Name = "mnuSettingsRunAtStartup"
    Me.mnuSettingsRunAtStartup.Size = New System.Drawing.Size(234, 22)
    Me.mnuSettingsRunAtStartup.Text = "&Run at Startup"
    '
    'mnuSettingsLoadLastCatalogue
    '
    Me.mnuSettingsLoadLastCatalogue.Name = "mnuSettingsLoadLastCatalogue"
    Me.mnuSettingsLoadLastCatalogue.Size = New System.Drawing.Size(234, 22)
    Me.mnuSettingsLoadLastCatalogue.Text = "Load last Catalogue on launch"
    '
    'mnuHelp
    '
    Me.mnuHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuHelpAbout})
    Me.mnuHelp.Name = "mnuHelp"
    Me.mnuHelp.Size = New System.Drawing.Size(44, 20)
    Me.mnuHelp.Text = "&Help"
    '
    'mnuHelpAbout
    '
    Me.mnuHelpAbout.Name = "mnuHelpAbout"
    Me.mnuHelpAbout.Size = New System.Drawing.Size(116, 22)
    Me.mnuHelpAbout.Text = "&About..."
    '
    'ssStatus
    '
    Me.ssStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus})
    Me.ssStatus.Location = New System.Drawing.Point(0, 532)
    Me.ssStatus.Name = "ssStatus"
    Me.ssStatus.Size = New System.Drawing.Size(873, 22)
    Me.ssStatus.TabIndex = 3
    Me.ssStatus.Text = "StatusStrip1"
    '
    'lblStatus
    '
    Me.lblStatus.Name = "lblStatus"
    Me.lblStatus.Size = New System.Drawing.Size(121, 17)
    Me.lblStatus.Text = "No connections open"
    '
    'imgServerPanel
    '
    Me.imgServerPanel.ImageStream = CType(resources.GetObject("imgServerPanel.ImageStream"), System.Windows.Forms.ImageListStreamer)
    Me.imgServerPanel.TransparentColor = System.Drawing.Color.Transparent
    Me.imgServerPanel.Images.SetKeyName(0, "collapse.bmp")
    Me.imgServerPanel.Images.SetKeyName(1, "expand.bmp")
    '
    'tmrCheckLogs
    '
    Me.tmrCheckLogs.Interval = 30000
    '
    'SplitContainerMain
    '
    Me.SplitContainerMain.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
    Me.SplitContainerMain.Location = New System.Drawing.Point(4, 27)
    Me.SplitContainerMain.Name = "SplitContainerMain"
    '
    'SplitContainerMain.Panel1
    '
    Me.SplitContainerMain.Panel1.Controls.Add(Me.ctlServerView)
    Me.SplitContainerMain.Panel1MinSize = 200
    '
    'SplitContainerMain.Panel2
    '
    Me.SplitContainerMain.Panel2.Controls.Add(Me.ctlDetailView)
    Me.SplitContainerMain.Panel2MinSize = 200
    Me.SplitContainerMain.Size = New System.Drawing.Size(865, 502)
    Me.SplitContainerMain.SplitterDistance = 288
    Me.SplitContainerMain.TabIndex = 6
    '
    'ctlServerView
    '
    Me.ctlServerView.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
    Me.ctlServerView.AutoScroll = True
    Me.ctlServerView.AutoScrollMargin = New System.Drawing.Size(0, 2)
    Me.ctlServerView.BackColor = System.Drawing.Color.White
    Me.ctlServerView.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.ctlServerView.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.ctlServerView.Info = Nothing
    Me.ctlServerView.Location = New System.Drawing.Point(0, 0)
    Me.ctlServerView.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
    Me.ctlServerView.Name = "ctlServerView"
    Me.ctlServerView.Size = New System.Drawing.Size(284, 502)
    Me.ctlServerView.TabIndex = 4
    '
    'ctlDetailView
    '
    Me.ctlDetailView.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
    Me.ctlDetailView.AutoScroll = True
    Me.ctlDetailView.AutoScrollMargin = New System.Drawing.Size(2, 2)
    Me.ctlDetailView.BackColor = System.Drawing.Color.Black
    Me.ctlDetailView.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.ctlDetailView.Info = Nothing
    Me.ctlDetailView.Location = New System.Drawing.Point(3, 0)
    Me.ctlDetailView.Name = "ctlDetailView"
    Me.ctlDetailView.Size = New System.Drawing.Size(570, 502)
    Me.ctlDetailView.TabIndex = 5
    '
    'frmMain
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(873, 554)
    Me.Controls.Add(Me.SplitContainerMain)
    Me.Controls.Add(Me.ssStatus)
    Me.Controls.Add(Me.mnuMain)
    Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.KeyPreview = True
    Me.MainMenuStrip = Me.mnuMain
    Me.MinimumSize = New System.Drawing.Size(480, 129)
    Me.Name = "frmMain"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.mnuMain.ResumeLayout(False)
    Me.mnuMain.PerformLayout()
    Me.ssStatus.ResumeLayout(False)
    Me.ssStatus.PerformLayout()
    Me.SplitContainerMain.Panel1.ResumeLayout(False)
    Me.SplitContainerMain.Panel2.ResumeLayout(False)
    CType(Me.SplitContainerMain, System.ComponentModel.ISupportInitialize).EndInit()
    Me.SplitContainerMain.ResumeLayout(False)
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents notifyMain As System.Windows.Forms.NotifyIcon
  Friend WithEvents mnuMain As System.Windows.Forms.MenuStrip
  Friend WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuOpenCatalogue As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
  Friend WithEvents mnuFileExit As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuHelp As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuHelpAbout As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuSettings As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuSettingsRunAtStartup As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuSettingsLoadLastCatalogue As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents ssStatus As System.Windows.Forms.StatusStrip
  Friend WithEvents lblStatus As System.Windows.Forms.ToolStripStatusLabel
  Friend WithEvents imgServerPanel As System.Windows.Forms.ImageList
  Friend WithEvents tmrCheckLogs As System.Windows.Forms.Timer
  Friend WithEvents ctlServerView As GaldeLio.ServerView
  Friend WithEvents ctlDetailView As GaldeLio.DetailView
  Friend WithEvents SplitContainerMain As System.Windows.Forms.SplitContainer
  Friend WithEvents mnuFileRefresh As ToolStripMenuItem
  Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
End Class
