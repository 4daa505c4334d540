<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAddRecurrent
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAddRecurrent))
        Me.fraDateRange = New System.Windows.Forms.GroupBox()
        Me.cboDateRange = New System.Windows.Forms.ComboBox()
        Me.lblEndDate = New System.Windows.Forms.Label()
        Me.dtEndDate = New System.Windows.Forms.DateTimePicker()
        Me.lblStartDate = New System.Windows.Forms.Label()
        Me.dtStartDate = New System.Windows.Forms.DateTimePicker()
        Me.fraTimeRange = New System.Windows.Forms.GroupBox()
        Me.lblLength = New System.Windows.Forms.Label()
        Me.cboLength = New System.Windows.Forms.ComboBox()
        Me.dtLength = New System.Windows.Forms.DateTimePicker()
        Me.chkDay7 = New System.Windows.Forms.CheckBox()
        Me.chkDay6 = New System.Windows.Forms.CheckBox()
        Me.chkDay5 = New System.Windows.Forms.CheckBox()
        Me.chkDay4 = New System.Windows.Forms.CheckBox()
        Me.chkDay3 = New System.Windows.Forms.CheckBox()
        Me.chkDay2 = New System.Windows.Forms.CheckBox()
        Me.chkDay1 = New System.Windows.Forms.CheckBox()
        Me.lblCustomLength = New System.Windows.Forms.Label()
        Me.lblStartTime = New System.Windows.Forms.Label()
        Me.dtStartTime = New System.Windows.Forms.DateTimePicker()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.lvwSegments = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.imgSegmentIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.lvwHardware = New System.Windows.Forms.ListView()
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.imgHardwareIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.lblNoResults = New System.Windows.Forms.Label()
        Me.lblCount = New System.Windows.Forms.Label()
        Me.lblTotalLengthDesc = New System.Windows.Forms.Label()
        Me.lblTotalLength = New System.Windows.Forms.Label()
        Me.fraDateRange.SuspendLayout()
        Me.fraTimeRange.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'fraDateRange
        '
        Me.fraDateRange.Controls.Add(Me.cboDateRange)
        Me.fraDateRange.Controls.Add(Me.lblEndDate)
        Me.fraDateRange.Controls.Add(Me.dtEndDate)
        Me.fraDateRange.Controls.Add(Me.lblStartDate)
        Me.fraDateRange.Controls.Add(Me.dtStartDate)
        Me.fraDateRange.Location = New System.Drawing.Point(12, 12)
        Me.fraDateRange.Name = "fraDateRange"
        Me.fraDateRange.Size = New System.Drawing.Size(384, 121)
        Me.fraDateRange.TabIndex = 0
        Me.fraDateRange.TabStop = False
        Me.fraDateRange.Text = "Date Range"
        '
        'cboDateRange
        '
        Me.cboDateRange.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDateRange.FormattingEnabled = True
        Me.cboDateRange.Location = New System.Drawing.Point(17, 27)
        Me.cboDateRange.Name = "cboDateRange"
        Me.cboDateRange.Size = New System.Drawing.Size(349, 21)
        Me.cboDateRange.TabIndex = 2
        '
        'lblEndDate
        '
        Me.lblEndDate.AutoSize = True
        Me.lblEndDate.Enabled = False
        Me.lblEndDate.Location = New System.Drawing.Point(198, 64)
        Me.lblEndDate.Name = "lblEndDate"
        Me.lblEndDate.Size = New System.Drawing.Size(55, 13)
        Me.lblEndDate.TabIndex = 1
        Me.lblEndDate.Text = "End Date:"
        '
        'dtEndDate
        '
        Me.dtEndDate.Enabled = False
        Me.dtEndDate.Location = New System.Drawing.Point(201, 80)
        Me.dtEndDate.Name = "dtEndDate"
        Me.dtEndDate.Size = New System.Drawing.Size(165, 21)
        Me.dtEndDate.TabIndex = 0
        '
        'lblStartDate
        '
        Me.lblStartDate.AutoSize = True
        Me.lblStartDate.Enabled = False
        Me.lblStartDate.Location = New System.Drawing.Point(14, 64)
        Me.lblStartDate.Name = "lblStartDate"
        Me.lblStartDate.Size = New System.Drawing.Size(61, 13)
        Me.lblStartDate.TabIndex = 1
        Me.lblStartDate.Text = "Start Date:"
        '
        'dtStartDate
        '
        Me.dtStartDate.Enabled = False
        Me.dtStartDate.Location = New System.Drawing.Point(17, 80)
        Me.dtStartDate.Name = "dtStartDate"
        Me.dtStartDate.Size = New System.Drawing.Size(165, 21)
        Me.dtStartDate.TabIndex = 0
        '
        'fraTimeRange
        '
        Me.fraTimeRange.Controls.Add(Me.lblLength)
        Me.fraTimeRange.Controls.Add(Me.cboLength)
        Me.fraTimeRange.Controls.Add(Me.dtLength)
        Me.fraTimeRange.Controls.Add(Me.chkDay7)
        Me.fraTimeRange.Controls.Add(Me.chkDay6)
        Me.fraTimeRange.Controls.Add(Me.chkDay5)
        Me.fraTimeRange.Controls.Add(Me.chkDay4)
        Me.fraTimeRange.Controls.Add(Me.chkDay3)
        Me.fraTimeRange.Controls.Add(Me.chkDay2)
        Me.fraTimeRange.Controls.Add(Me.chkDay1)
        Me.fraTimeRange.Controls.Add(Me.lblCustomLength)
        Me.fraTimeRange.Controls.Add(Me.lblStartTime)
        Me.fraTimeRange.Controls.Add(Me.dtStartTime)
        Me.fraTimeRange.Location = New System.Drawing.Point(12, 139)
        Me.fraTimeRange.Name = "fraTimeRange"
        Me.fraTimeRange.Size = New System.Drawing.Size(384, 210)
        Me.fraTimeRange.TabIndex = 1
        Me.fraTimeRange.TabStop = False
        Me.fraTimeRange.Text = "Time Range"
        '
        'lblLength
        '
        Me.lblLength.AutoSize = True
        Me.lblLength.Location = New System.Drawing.Point(108, 27)
        Me.lblLength.Name = "lblLength"
        Me.lblLength.Size = New System.Drawing.Size(44, 13)
        Me.lblLength.TabIndex = 7
        Me.lblLength.Text = "Length:"
        '
        'cboLength
        '
        Me.cboLength.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLength.FormattingEnabled = True
        Me.cboLength.Location = New System.Drawing.Point(111, 43)
        Me.cboLength.Name = "cboLength"
        Me.cboLength.Size = New System.Drawing.Size(121, 21)
        Me.cboLength.TabIndex = 6
        '
        'dtLength
        '
        Me.dtLength.Enabled = False
        Me.dtLength.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtLength.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.dtLength.Location = New System.Drawing.Point(247, 43)
        Me.dtLength.Name = "dtLength"
        Me.dtLength.ShowUpDown = True
        Me.dtLength.Size = New System.Drawing.Size(79, 25)
        Me.dtLength.TabIndex = 5
        '
        'chkDay7
        '
        Me.chkDay7.AutoSize = True
        Me.chkDay7.Checked = True
        Me.chkDay7.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDay7.Location = New System.Drawing.Point(202, 113)
        Me.chkDay7.Name = "chkDay7"
        Me.chkDay7.Size = New System.Drawing.Size(79, 17)
        Me.chkDay7.TabIndex = 4
        Me.chkDay7.Text = "CheckBox1"
        Me.chkDay7.UseVisualStyleBackColor = True
        '
        'chkDay6
        '
        Me.chkDay6.AutoSize = True
        Me.chkDay6.Checked = True
        Me.chkDay6.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDay6.Location = New System.Drawing.Point(202, 90)
        Me.chkDay6.Name = "chkDay6"
        Me.chkDay6.Size = New System.Drawing.Size(79, 17)
        Me.chkDay6.TabIndex = 4
        Me.chkDay6.Text = "CheckBox1"
        Me.chkDay6.UseVisualStyleBackColor = True
        '
        'chkDay5
        '
        Me.chkDay5.AutoSize = True
        Me.chkDay5.Checked = True
        Me.chkDay5.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDay5.Location = New System.Drawing.Point(82, 182)
        Me.chkDay5.Name = "chkDay5"
        Me.chkDay5.Size = New System.Drawing.Size(79, 17)
        Me.chkDay5.TabIndex = 4
        Me.chkDay5.Text = "CheckBox1"
        Me.chkDay5.UseVisualStyleBackColor = True
        '
        'chkDay4
        '
        Me.chkDay4.AutoSize = True
        Me.chkDay4.Checked = True
        Me.chkDay4.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDay4.Location = New System.Drawing.Point(82, 159)
        Me.chkDay4.Name = "chkDay4"
        Me.chkDay4.Size = New System.Drawing.Size(79, 17)
        Me.chkDay4.TabIndex = 4
        Me.chkDay4.Text = "CheckBox1"
        Me.chkDay4.UseVisualStyleBackColor = True
        '
        'chkDay3
        '
        Me.chkDay3.AutoSize = True
        Me.chkDay3.Checked = True
        Me.chkDay3.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDay3.Location = New System.Drawing.Point(82, 136)
        Me.chkDay3.Name = "chkDay3"
        Me.chkDay3.Size = New System.Drawing.Size(79, 17)
        Me.chkDay3.TabIndex = 4
        Me.chkDay3.Text = "CheckBox1"
        Me.chkDay3.UseVisualStyleBackColor = True
        '
        'chkDay2
        '
        Me.chkDay2.AutoSize = True
        Me.chkDay2.Checked = True
        Me.chkDay2.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDay2.Location = New System.Drawing.Point(82, 113)
        Me.chkDay2.Name = "chkDay2"
        Me.chkDay2.Size = New System.Drawing.Size(79, 17)
        Me.chkDay2.TabIndex = 4
        Me.chkDay2.Text = "CheckBox1"
        Me.chkDay2.UseVisualStyleBackColor = True
        '
        'chkDay1
        '
        Me.chkDay1.AutoSize = True
        Me.chkDay1.Checked = True
        Me.chkDay1.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDay1.Location = New System.Drawing.Point(82, 90)
        Me.chkDay1.Name = "chkDay1"
        Me.chkDay1.Size = New System.Drawing.Size(79, 17)
        Me.chkDay1.TabIndex = 4
        Me.chkDay1.Text = "CheckBox1"
        Me.chkDay1.UseVisualStyleBackColor = True
        '
        'lblCustomLength
        '
        Me.lblCustomLength.AutoSize = True
        Me.lblCustomLength.Enabled = False
        Me.lblCustomLength.Location = New System.Drawing.Point(244, 27)
        Me.lblCustomLength.Name = "lblCustomLength"
        Me.lblCustomLength.Size = New System.Drawing.Size(83, 13)
        Me.lblCustomLength.TabIndex = 3
        Me.lblCustomLength.Text = "Custom Length:"
        '
        'lblStartTime
        '
        Me.lblStartTime.AutoSize = True
        Me.lblStartTime.Location = New System.Drawing.Point(14, 27)
        Me.lblStartTime.Name = "lblStartTime"
        Me.lblStartTime.Size = New System.Drawing.Size(60, 13)
        Me.lblStartTime.TabIndex = 3
        Me.lblStartTime.Text = "Start Time:"
        '
        'dtStartTime
        '
        Me.dtStartTime.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtStartTime.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.dtStartTime.Location = New System.Drawing.Point(17, 43)
        Me.dtStartTime.Name = "dtStartTime"
        Me.dtStartTime.ShowUpDown = True
        Me.dtStartTime.Size = New System.Drawing.Size(79, 25)
        Me.dtStartTime.TabIndex = 2
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(896, 549)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(815, 549)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 3
        Me.cmdOK.Text = "Add"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'lvwSegments
        '
        Me.lvwSegments.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvwSegments.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader3, Me.ColumnHeader4})
        Me.lvwSegments.FullRowSelect = True
        Me.lvwSegments.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lvwSegments.Location = New System.Drawing.Point(402, 12)
        Me.lvwSegments.Name = "lvwSegments"
        Me.lvwSegments.Size = New System.Drawing.Size(569, 531)
        Me.lvwSegments.SmallImageList = Me.imgSegmentIcons
        Me.lvwSegments.TabIndex = 5
        Me.lvwSegments.UseCompatibleStateImageBehavior = False
        Me.lvwSegments.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Start Time"
        Me.ColumnHeader1.Width = 170
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "End Time"
        Me.ColumnHeader3.Width = 155
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "Description"
        Me.ColumnHeader4.Width = 162
        '
        'imgSegmentIcons
        '
        Me.imgSegmentIcons.ImageStream = CType(resources.GetObject("imgSegmentIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgSegmentIcons.TransparentColor = System.Drawing.Color.Transparent
        Me.imgSegmentIcons.Images.SetKeyName(0, "waveIcon.gif")
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.lvwHardware)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 355)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(384, 188)
        Me.GroupBox1.TabIndex = 7
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Hardware"
        '
        'lvwHardware
        '
        Me.lvwHardware.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lvwHardware.CheckBoxes = True
        Me.lvwHardware.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader2})
        Me.lvwHardware.FullRowSelect = True
        Me.lvwHardware.Location = New System.Drawing.Point(17, 20)
        Me.lvwHardware.Name = "lvwHardware"
        Me.lvwHardware.Size = New System.Drawing.Size(347, 151)
        Me.lvwHardware.SmallImageList = Me.imgHardwareIcons
        Me.lvwHardware.TabIndex = 0
        Me.lvwHardware.UseCompatibleStateImageBehavior = False
        Me.lvwHardware.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Hardware Lines"
        Me.ColumnHeader2.Width = 323
        '
        'imgHardwareIcons
        '
        Me.imgHardwareIcons.ColorDepth = System.Windows.Forms.ColorDepth.Depth24Bit
        Me.imgHardwareIcons.ImageSize = New System.Drawing.Size(16, 16)
        Me.imgHardwareIcons.TransparentColor = System.Drawing.Color.Transparent
        '
        'lblNoResults
        '
        Me.lblNoResults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblNoResults.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblNoResults.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblNoResults.Location = New System.Drawing.Point(29, 549)
        Me.lblNoResults.Name = "lblNoResults"
        Me.lblNoResults.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.lblNoResults.Size = New System.Drawing.Size(236, 23)
        Me.lblNoResults.TabIndex = 8
        Me.lblNoResults.Text = "Your filter criteria did not return any results"
        Me.lblNoResults.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblNoResults.Visible = False
        '
        'lblCount
        '
        Me.lblCount.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblCount.AutoSize = True
        Me.lblCount.Location = New System.Drawing.Point(399, 554)
        Me.lblCount.Name = "lblCount"
        Me.lblCount.Size = New System.Drawing.Size(41, 13)
        Me.lblCount.TabIndex = 9
        Me.lblCount.Text = "0 items"
        '
        'lblTotalLengthDesc
        '
        Me.lblTotalLengthDesc.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblTotalLengthDesc.AutoSize = True
        Me.lblTotalLengthDesc.Location = New System.Drawing.Point(549, 554)
        Me.lblTotalLengthDesc.Name = "lblTotalLengthDesc"
        Me.lblTotalLengthDesc.Size = New System.Drawing.Size(71, 13)
        Me.lblTotalLengthDesc.TabIndex = 10
        Me.lblTotalLengthDesc.Text = "Total Length:"
        '
        'lblTotalLength
        '
        Me.lblTotalLength.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblTotalLength.AutoSize = True
        Me.lblTotalLength.Location = New System.Drawing.Point(626, 554)
        Me.lblTotalLength.Name = "lblTotalLength"
        Me.lblTotalLength.Size = New System.Drawing.Size(51, 13)
        Me.lblTotalLength.TabIndex = 11
        Me.lblTotalLength.Text = "00:00:00"
        '
        'frmAddRecurrent
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(983, 585)
        Me.Controls.Add(Me.lblTotalLength)
        Me.Controls.Add(Me.lblTotalLengthDesc)
        Me.Controls.Add(Me.lblCount)
        Me.Controls.Add(Me.lblNoResults)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.lvwSegments)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.fraTimeRange)
        Me.Controls.Add(Me.fraDateRange)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(947, 623)
        Me.Name = "frmAddRecurrent"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Add Recurrent"
        Me.fraDateRange.ResumeLayout(False)
        Me.fraDateRange.PerformLayout()
        Me.fraTimeRange.ResumeLayout(False)
        Me.fraTimeRange.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents fraDateRange As GroupBox
    Friend WithEvents lblStartDate As Label
    Friend WithEvents dtStartDate As DateTimePicker
    Friend WithEvents lblEndDate As Label
    Friend WithEvents dtEndDate As DateTimePicker
    Friend WithEvents fraTimeRange As GroupBox
    Friend WithEvents lblCustomLength As Label
    Friend WithEvents lblStartTime As Label
    Friend WithEvents dtStartTime As DateTimePicker
    Friend WithEvents chkDay7 As System.Windows.Forms.CheckBox
    Friend WithEvents chkDay6 As System.Windows.Forms.CheckBox
    Friend WithEvents chkDay5 As System.Windows.Forms.CheckBox
    Friend WithEvents chkDay4 As System.Windows.Forms.CheckBox
    Friend WithEvents chkDay3 As System.Windows.Forms.CheckBox
    Friend WithEvents chkDay2 As System.Windows.Forms.CheckBox
    Friend WithEvents chkDay1 As System.Windows.Forms.CheckBox
    Friend WithEvents cmdCancel As Button
    Friend WithEvents cmdOK As Button
    Friend WithEvents lvwSegments As ListView
    Friend WithEvents ColumnHeader1 As ColumnHeader
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents lvwHardware As ListView
    Friend WithEvents ColumnHeader2 As ColumnHeader
    Friend WithEvents imgHardwareIcons As ImageList
    Friend WithEvents cboDateRange As ComboBox
    Friend WithEvents ColumnHeader3 As ColumnHeader
    Friend WithEvents imgSegmentIcons As ImageList
    Friend WithEvents lblNoResults As Label
    Friend WithEvents dtLength As DateTimePicker
    Friend WithEvents ColumnHeader4 As ColumnHeader
    Friend WithEvents lblCount As Label
    Friend WithEvents lblLength As Label
    Friend WithEvents cboLength As ComboBox
    Friend WithEvents lblTotalLengthDesc As Label
    Friend WithEvents lblTotalLength As Label
End Class
