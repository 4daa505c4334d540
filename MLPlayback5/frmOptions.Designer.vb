<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOptions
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmOptions))
        Me.fraAudioSettings = New System.Windows.Forms.GroupBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtTimelineJumpTime = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lblPlaySelectionEndDesc = New System.Windows.Forms.Label()
        Me.txtPlaySelectionEnd = New System.Windows.Forms.TextBox()
        Me.lblPlaySelectionEnd = New System.Windows.Forms.Label()
        Me.cboDevice = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.fraExportFormat = New System.Windows.Forms.GroupBox()
        Me.cmdChangeDefExportDirectory = New System.Windows.Forms.Button()
        Me.txtDefExportDirectory = New System.Windows.Forms.TextBox()
        Me.lblDefExportDirectory = New System.Windows.Forms.Label()
        Me.cmdDefaultNameFormatHelp = New System.Windows.Forms.Button()
        Me.txtExportFilenameFormat = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmdChangeCompilationFormat = New System.Windows.Forms.Button()
        Me.lblDefaultFormatCap = New System.Windows.Forms.Label()
        Me.lblDefaultFormat = New System.Windows.Forms.Label()
        Me.fraEventExport = New System.Windows.Forms.GroupBox()
        Me.dtPrePostRollTime = New System.Windows.Forms.DateTimePicker()
        Me.cmdSetPrePostRollTime = New System.Windows.Forms.Button()
        Me.lvwPrePostRollTime = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblBannerText = New System.Windows.Forms.Label()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.grpQuickExport = New System.Windows.Forms.GroupBox()
        Me.updMaxQuickExports = New System.Windows.Forms.NumericUpDown()
        Me.lblMaxQuickExports = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cmdClearMru = New System.Windows.Forms.Button()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.imgLogIcon = New System.Windows.Forms.ImageList(Me.components)
        Me.tipMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.fraAudioSettings.SuspendLayout()
        Me.fraExportFormat.SuspendLayout()
        Me.fraEventExport.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.grpQuickExport.SuspendLayout()
        CType(Me.updMaxQuickExports, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'fraAudioSettings
        '
        Me.fraAudioSettings.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraAudioSettings.BackColor = System.Drawing.SystemColors.Control
        Me.fraAudioSettings.Controls.Add(Me.Label5)
        Me.fraAudioSettings.Controls.Add(Me.txtTimelineJumpTime)
        Me.fraAudioSettings.Controls.Add(Me.Label4)
        Me.fraAudioSettings.Controls.Add(Me.lblPlaySelectionEndDesc)
        Me.fraAudioSettings.Controls.Add(Me.txtPlaySelectionEnd)
        Me.fraAudioSettings.Controls.Add(Me.lblPlaySelectionEnd)
        Me.fraAudioSettings.Controls.Add(Me.cboDevice)
        Me.fraAudioSettings.Controls.Add(Me.Label1)
        Me.fraAudioSettings.Location = New System.Drawing.Point(5, 5)
        Me.fraAudioSettings.Margin = New System.Windows.Forms.Padding(2)
        Me.fraAudioSettings.Name = "fraAudioSettings"
        Me.fraAudioSettings.Padding = New System.Windows.Forms.Padding(2)
        Me.fraAudioSettings.Size = New System.Drawing.Size(478, 90)
        Me.fraAudioSettings.TabIndex = 0
        Me.fraAudioSettings.TabStop = False
        Me.fraAudioSettings.Text = "Playback Settings"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(61, 69)
        Me.Label5.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(46, 13)
        Me.Label5.TabIndex = 7
        Me.Label5.Text = "seconds"
        '
        'txtTimelineJumpTime
        '
        Me.txtTimelineJumpTime.Location = New System.Drawing.Point(15, 66)
        Me.txtTimelineJumpTime.Margin = New System.Windows.Forms.Padding(2)
        Me.txtTimelineJumpTime.MaxLength = 2
        Me.txtTimelineJumpTime.Name = "txtTimelineJumpTime"
        Me.txtTimelineJumpTime.Size = New System.Drawing.Size(42, 21)
        Me.txtTimelineJumpTime.TabIndex = 6
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(13, 54)
        Me.Label4.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(154, 13)
        Me.Label4.TabIndex = 5
        Me.Label4.Text = "Timeline arrow keys jump time:"
        '
        'lblPlaySelectionEndDesc
        '
        Me.lblPlaySelectionEndDesc.Location = New System.Drawing.Point(341, 35)
        Me.lblPlaySelectionEndDesc.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblPlaySelectionEndDesc.Name = "lblPlaySelectionEndDesc"
        Me.lblPlaySelectionEndDesc.Size = New System.Drawing.Size(118, 36)
        Me.lblPlaySelectionEndDesc.TabIndex = 4
        Me.lblPlaySelectionEndDesc.Text = "seconds from the end of the selection"
        '
        'txtPlaySelectionEnd
        '
        Me.txtPlaySelectionEnd.Location = New System.Drawing.Point(296, 29)
        Me.txtPlaySelectionEnd.Margin = New System.Windows.Forms.Padding(2)
        Me.txtPlaySelectionEnd.MaxLength = 2
        Me.txtPlaySelectionEnd.Name = "txtPlaySelectionEnd"
        Me.txtPlaySelectionEnd.Size = New System.Drawing.Size(42, 21)
        Me.txtPlaySelectionEnd.TabIndex = 3
        '
        'lblPlaySelectionEnd
        '
        Me.lblPlaySelectionEnd.AutoSize = True
        Me.lblPlaySelectionEnd.Location = New System.Drawing.Point(293, 16)
        Me.lblPlaySelectionEnd.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblPlaySelectionEnd.Name = "lblPlaySelectionEnd"
        Me.lblPlaySelectionEnd.Size = New System.Drawing.Size(164, 13)
        Me.lblPlaySelectionEnd.TabIndex = 2
        Me.lblPlaySelectionEnd.Text = "Play Selection End start position:"
        '
        'cboDevice
        '
        Me.cboDevice.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDevice.FormattingEnabled = True
        Me.cboDevice.Location = New System.Drawing.Point(15, 29)
        Me.cboDevice.Margin = New System.Windows.Forms.Padding(2)
        Me.cboDevice.Name = "cboDevice"
        Me.cboDevice.Size = New System.Drawing.Size(248, 21)
        Me.cboDevice.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(13, 16)
        Me.Label1.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(88, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Playback Device:"
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.AutoSize = True
        Me.cmdCancel.Location = New System.Drawing.Point(415, 330)
        Me.cmdCancel.Margin = New System.Windows.Forms.Padding(7, 2, 12, 2)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Padding = New System.Windows.Forms.Padding(7, 2, 7, 2)
        Me.cmdCancel.Size = New System.Drawing.Size(71, 27)
        Me.cmdCancel.TabIndex = 1
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.AutoSize = True
        Me.cmdOK.Location = New System.Drawing.Point(335, 330)
        Me.cmdOK.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Padding = New System.Windows.Forms.Padding(12, 2, 12, 2)
        Me.cmdOK.Size = New System.Drawing.Size(71, 27)
        Me.cmdOK.TabIndex = 0
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'fraExportFormat
        '
        Me.fraExportFormat.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraExportFormat.BackColor = System.Drawing.SystemColors.Control
        Me.fraExportFormat.Controls.Add(Me.cmdChangeDefExportDirectory)
        Me.fraExportFormat.Controls.Add(Me.txtDefExportDirectory)
        Me.fraExportFormat.Controls.Add(Me.lblDefExportDirectory)
        Me.fraExportFormat.Controls.Add(Me.cmdDefaultNameFormatHelp)
        Me.fraExportFormat.Controls.Add(Me.txtExportFilenameFormat)
        Me.fraExportFormat.Controls.Add(Me.Label2)
        Me.fraExportFormat.Controls.Add(Me.cmdChangeCompilationFormat)
        Me.fraExportFormat.Controls.Add(Me.lblDefaultFormatCap)
        Me.fraExportFormat.Controls.Add(Me.lblDefaultFormat)
        Me.fraExportFormat.Location = New System.Drawing.Point(5, 100)
        Me.fraExportFormat.Margin = New System.Windows.Forms.Padding(2)
        Me.fraExportFormat.Name = "fraExportFormat"
        Me.fraExportFormat.Padding = New System.Windows.Forms.Padding(2)
        Me.fraExportFormat.Size = New System.Drawing.Size(478, 151)
        Me.fraExportFormat.TabIndex = 1
        Me.fraExportFormat.TabStop = False
        Me.fraExportFormat.Text = "Selection Export"
        '
        'cmdChangeDefExportDirectory
        '
        Me.cmdChangeDefExportDirectory.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdChangeDefExportDirectory.AutoSize = True
        Me.cmdChangeDefExportDirectory.Location = New System.Drawing.Point(403, 28)
        Me.cmdChangeDefExportDirectory.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdChangeDefExportDirectory.Name = "cmdChangeDefExportDirectory"
        Me.cmdChangeDefExportDirectory.Size = New System.Drawing.Size(66, 23)
        Me.cmdChangeDefExportDirectory.TabIndex = 12
        Me.cmdChangeDefExportDirectory.Text = "Change..."
        Me.cmdChangeDefExportDirectory.UseVisualStyleBackColor = True
        '
        'txtDefExportDirectory
        '
        Me.txtDefExportDirectory.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDefExportDirectory.Location = New System.Drawing.Point(15, 30)
        Me.txtDefExportDirectory.Margin = New System.Windows.Forms.Padding(2)
        Me.txtDefExportDirectory.Name = "txtDefExportDirectory"
        Me.txtDefExportDirectory.ReadOnly = True
        Me.txtDefExportDirectory.Size = New System.Drawing.Size(382, 21)
        Me.txtDefExportDirectory.TabIndex = 11
        '
        'lblDefExportDirectory
        '
        Me.lblDefExportDirectory.AutoSize = True
        Me.lblDefExportDirectory.Location = New System.Drawing.Point(13, 18)
        Me.lblDefExportDirectory.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblDefExportDirectory.Name = "lblDefExportDirectory"
        Me.lblDefExportDirectory.Size = New System.Drawing.Size(130, 13)
        Me.lblDefExportDirectory.TabIndex = 10
        Me.lblDefExportDirectory.Text = "Default Output Directory:"
        '
        'cmdDefaultNameFormatHelp
        '
        Me.cmdDefaultNameFormatHelp.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDefaultNameFormatHelp.Location = New System.Drawing.Point(450, 114)
        Me.cmdDefaultNameFormatHelp.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdDefaultNameFormatHelp.Name = "cmdDefaultNameFormatHelp"
        Me.cmdDefaultNameFormatHelp.Size = New System.Drawing.Size(19, 21)
        Me.cmdDefaultNameFormatHelp.TabIndex = 9
        Me.cmdDefaultNameFormatHelp.Text = "?"
        Me.cmdDefaultNameFormatHelp.UseVisualStyleBackColor = True
        '
        'txtExportFilenameFormat
        '
        Me.txtExportFilenameFormat.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtExportFilenameFormat.Location = New System.Drawing.Point(15, 114)
        Me.txtExportFilenameFormat.Margin = New System.Windows.Forms.Padding(2)
        Me.txtExportFilenameFormat.MaxLength = 240
        Me.txtExportFilenameFormat.Name = "txtExportFilenameFormat"
        Me.txtExportFilenameFormat.Size = New System.Drawing.Size(424, 21)
        Me.txtExportFilenameFormat.TabIndex = 8
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(13, 102)
        Me.Label2.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(223, 13)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Default Export/Compilation item name format"
        '
        'cmdChangeCompilationFormat
        '
        Me.cmdChangeCompilationFormat.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdChangeCompilationFormat.AutoSize = True
        Me.cmdChangeCompilationFormat.Location = New System.Drawing.Point(403, 70)
        Me.cmdChangeCompilationFormat.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdChangeCompilationFormat.Name = "cmdChangeCompilationFormat"
        Me.cmdChangeCompilationFormat.Size = New System.Drawing.Size(66, 23)
        Me.cmdChangeCompilationFormat.TabIndex = 2
        Me.cmdChangeCompilationFormat.Text = "Change..."
        Me.cmdChangeCompilationFormat.UseVisualStyleBackColor = True
        '
        'lblDefaultFormatCap
        '
        Me.lblDefaultFormatCap.AutoSize = True
        Me.lblDefaultFormatCap.Location = New System.Drawing.Point(13, 57)
        Me.lblDefaultFormatCap.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblDefaultFormatCap.Name = "lblDefaultFormatCap"
        Me.lblDefaultFormatCap.Size = New System.Drawing.Size(113, 13)
        Me.lblDefaultFormatCap.TabIndex = 0
        Me.lblDefaultFormatCap.Text = "Default Audio Format:"
        '
        'lblDefaultFormat
        '
        Me.lblDefaultFormat.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblDefaultFormat.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblDefaultFormat.Location = New System.Drawing.Point(15, 70)
        Me.lblDefaultFormat.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblDefaultFormat.Name = "lblDefaultFormat"
        Me.lblDefaultFormat.Size = New System.Drawing.Size(381, 22)
        Me.lblDefaultFormat.TabIndex = 1
        Me.lblDefaultFormat.Text = "#"
        Me.lblDefaultFormat.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'fraEventExport
        '
        Me.fraEventExport.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraEventExport.Controls.Add(Me.dtPrePostRollTime)
        Me.fraEventExport.Controls.Add(Me.cmdSetPrePostRollTime)
        Me.fraEventExport.Controls.Add(Me.lvwPrePostRollTime)
        Me.fraEventExport.Controls.Add(Me.Label3)
        Me.fraEventExport.Location = New System.Drawing.Point(5, 5)
        Me.fraEventExport.Margin = New System.Windows.Forms.Padding(2)
        Me.fraEventExport.Name = "fraEventExport"
        Me.fraEventExport.Padding = New System.Windows.Forms.Padding(2)
        Me.fraEventExport.Size = New System.Drawing.Size(478, 244)
        Me.fraEventExport.TabIndex = 2
        Me.fraEventExport.TabStop = False
        Me.fraEventExport.Text = "Event / Selection Export && Add to Compilation"
        '
        'dtPrePostRollTime
        '
        Me.dtPrePostRollTime.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dtPrePostRollTime.Enabled = False
        Me.dtPrePostRollTime.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.dtPrePostRollTime.Location = New System.Drawing.Point(401, 56)
        Me.dtPrePostRollTime.Margin = New System.Windows.Forms.Padding(2)
        Me.dtPrePostRollTime.Name = "dtPrePostRollTime"
        Me.dtPrePostRollTime.ShowUpDown = True
        Me.dtPrePostRollTime.Size = New System.Drawing.Size(73, 21)
        Me.dtPrePostRollTime.TabIndex = 8
        '
        'cmdSetPrePostRollTime
        '
        Me.cmdSetPrePostRollTime.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSetPrePostRollTime.AutoSize = True
        Me.cmdSetPrePostRollTime.Enabled = False
        Me.cmdSetPrePostRollTime.Location = New System.Drawing.Point(400, 82)
        Me.cmdSetPrePostRollTime.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdSetPrePostRollTime.Name = "cmdSetPrePostRollTime"
        Me.cmdSetPrePostRollTime.Size = New System.Drawing.Size(74, 23)
        Me.cmdSetPrePostRollTime.TabIndex = 7
        Me.cmdSetPrePostRollTime.Text = "Set"
        Me.cmdSetPrePostRollTime.UseVisualStyleBackColor = True
        '
        'lvwPrePostRollTime
        '
        Me.lvwPrePostRollTime.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvwPrePostRollTime.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader3, Me.ColumnHeader2})
        Me.lvwPrePostRollTime.FullRowSelect = True
        Me.lvwPrePostRollTime.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lvwPrePostRollTime.HideSelection = False
        Me.lvwPrePostRollTime.Location = New System.Drawing.Point(15, 36)
        Me.lvwPrePostRollTime.Margin = New System.Windows.Forms.Padding(2)
        Me.lvwPrePostRollTime.MultiSelect = False
        Me.lvwPrePostRollTime.Name = "lvwPrePostRollTime"
        Me.lvwPrePostRollTime.Size = New System.Drawing.Size(381, 190)
        Me.lvwPrePostRollTime.TabIndex = 6
        Me.lvwPrePostRollTime.UseCompatibleStateImageBehavior = False
        Me.lvwPrePostRollTime.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Event Type"
        Me.ColumnHeader1.Width = 139
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Event sub-type"
        Me.ColumnHeader3.Width = 142
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Pre/post roll time"
        Me.ColumnHeader2.Width = 128
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(13, 23)
        Me.Label3.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(77, 13)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Pre-/post- roll:"
        '
        'lblBannerText
        '
        Me.lblBannerText.BackColor = System.Drawing.Color.Black
        Me.TableLayoutPanel1.SetColumnSpan(Me.lblBannerText, 3)
        Me.lblBannerText.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblBannerText.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBannerText.ForeColor = System.Drawing.Color.White
        Me.lblBannerText.Location = New System.Drawing.Point(2, 0)
        Me.lblBannerText.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblBannerText.Name = "lblBannerText"
        Me.lblBannerText.Padding = New System.Windows.Forms.Padding(2, 0, 0, 0)
        Me.lblBannerText.Size = New System.Drawing.Size(494, 32)
        Me.lblBannerText.TabIndex = 3
        Me.lblBannerText.Text = "Options"
        Me.lblBannerText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.SetColumnSpan(Me.TabControl1, 3)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Location = New System.Drawing.Point(2, 42)
        Me.TabControl1.Margin = New System.Windows.Forms.Padding(2, 10, 2, 10)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(494, 276)
        Me.TabControl1.TabIndex = 4
        '
        'TabPage3
        '
        Me.TabPage3.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage3.Controls.Add(Me.grpQuickExport)
        Me.TabPage3.Controls.Add(Me.GroupBox1)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(486, 250)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "General"
        '
        'grpQuickExport
        '
        Me.grpQuickExport.Controls.Add(Me.updMaxQuickExports)
        Me.grpQuickExport.Controls.Add(Me.lblMaxQuickExports)
        Me.grpQuickExport.Location = New System.Drawing.Point(3, 88)
        Me.grpQuickExport.Name = "grpQuickExport"
        Me.grpQuickExport.Size = New System.Drawing.Size(474, 79)
        Me.grpQuickExport.TabIndex = 1
        Me.grpQuickExport.TabStop = False
        Me.grpQuickExport.Text = "Quick Export"
        '
        'updMaxQuickExports
        '
        Me.updMaxQuickExports.Location = New System.Drawing.Point(21, 46)
        Me.updMaxQuickExports.Maximum = New Decimal(New Integer() {25, 0, 0, 0})
        Me.updMaxQuickExports.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.updMaxQuickExports.Name = "updMaxQuickExports"
        Me.updMaxQuickExports.Size = New System.Drawing.Size(75, 21)
        Me.updMaxQuickExports.TabIndex = 1
        Me.updMaxQuickExports.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lblMaxQuickExports
        '
        Me.lblMaxQuickExports.AutoSize = True
        Me.lblMaxQuickExports.Location = New System.Drawing.Point(18, 29)
        Me.lblMaxQuickExports.Name = "lblMaxQuickExports"
        Me.lblMaxQuickExports.Size = New System.Drawing.Size(150, 13)
        Me.lblMaxQuickExports.TabIndex = 0
        Me.lblMaxQuickExports.Text = "Maximum concurrent exports:"
        '
        'GroupBox1
        '
        Me.GroupBox1.BackColor = System.Drawing.SystemColors.Control
        Me.GroupBox1.Controls.Add(Me.cmdClearMru)
        Me.GroupBox1.Location = New System.Drawing.Point(3, 3)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(474, 79)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Most Recently Used Logs"
        '
        'cmdClearMru
        '
        Me.cmdClearMru.Location = New System.Drawing.Point(21, 30)
        Me.cmdClearMru.Name = "cmdClearMru"
        Me.cmdClearMru.Size = New System.Drawing.Size(75, 23)
        Me.cmdClearMru.TabIndex = 0
        Me.cmdClearMru.Text = "Clear"
        Me.tipMain.SetToolTip(Me.cmdClearMru, "Clear Most Recently Used Logs list")
        Me.cmdClearMru.UseVisualStyleBackColor = True
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage1.Controls.Add(Me.fraAudioSettings)
        Me.TabPage1.Controls.Add(Me.fraExportFormat)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Margin = New System.Windows.Forms.Padding(2)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(2)
        Me.TabPage1.Size = New System.Drawing.Size(486, 250)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Playback / Export"
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage2.Controls.Add(Me.fraEventExport)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Margin = New System.Windows.Forms.Padding(2)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(2)
        Me.TabPage2.Size = New System.Drawing.Size(486, 250)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Pre/post roll"
        '
        'imgLogIcon
        '
        Me.imgLogIcon.ImageStream = CType(resources.GetObject("imgLogIcon.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgLogIcon.TransparentColor = System.Drawing.Color.Transparent
        Me.imgLogIcon.Images.SetKeyName(0, "waveIcon.gif")
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.Controls.Add(Me.cmdOK, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.lblBannerText, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.TabControl1, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.cmdCancel, 2, 2)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(-1, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 3
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(498, 359)
        Me.TableLayoutPanel1.TabIndex = 5
        '
        'frmOptions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.ClientSize = New System.Drawing.Size(495, 365)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(511, 404)
        Me.Name = "frmOptions"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Options"
        Me.fraAudioSettings.ResumeLayout(False)
        Me.fraAudioSettings.PerformLayout()
        Me.fraExportFormat.ResumeLayout(False)
        Me.fraExportFormat.PerformLayout()
        Me.fraEventExport.ResumeLayout(False)
        Me.fraEventExport.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage3.ResumeLayout(False)
        Me.grpQuickExport.ResumeLayout(False)
        Me.grpQuickExport.PerformLayout()
        CType(Me.updMaxQuickExports, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents fraAudioSettings As GroupBox
    Friend WithEvents cboDevice As ComboBox
    Friend WithEvents Label1 As Label
    Friend WithEvents cmdCancel As Button
    Friend WithEvents cmdOK As Button
    Friend WithEvents fraExportFormat As GroupBox
    Friend WithEvents cmdChangeCompilationFormat As Button
    Friend WithEvents lblDefaultFormatCap As Label
    Friend WithEvents lblDefaultFormat As Label
    Friend WithEvents txtExportFilenameFormat As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents cmdDefaultNameFormatHelp As Button
    Friend WithEvents cmdChangeDefExportDirectory As Button
    Friend WithEvents txtDefExportDirectory As TextBox
    Friend WithEvents lblDefExportDirectory As Label
    Friend WithEvents fraEventExport As GroupBox
    Friend WithEvents Label3 As Label
    Friend WithEvents lblPlaySelectionEndDesc As Label
    Friend WithEvents txtPlaySelectionEnd As TextBox
    Friend WithEvents lblPlaySelectionEnd As Label
    Friend WithEvents lblBannerText As Label
    Friend WithEvents dtPrePostRollTime As DateTimePicker
    Friend WithEvents cmdSetPrePostRollTime As Button
    Friend WithEvents lvwPrePostRollTime As ListView
    Friend WithEvents ColumnHeader1 As ColumnHeader
    Friend WithEvents ColumnHeader2 As ColumnHeader
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents TabPage1 As TabPage
    Friend WithEvents TabPage2 As TabPage
    Friend WithEvents ColumnHeader3 As ColumnHeader
    Friend WithEvents Label5 As Label
    Friend WithEvents txtTimelineJumpTime As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents imgLogIcon As ImageList
    Friend WithEvents TabPage3 As TabPage
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents cmdClearMru As Button
    Friend WithEvents tipMain As ToolTip
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents grpQuickExport As GroupBox
    Friend WithEvents updMaxQuickExports As NumericUpDown
    Friend WithEvents lblMaxQuickExports As Label
End Class
