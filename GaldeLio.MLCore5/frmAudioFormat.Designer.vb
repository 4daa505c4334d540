<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmAudioFormat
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAudioFormat))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cboFormat = New System.Windows.Forms.ComboBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cboBitRate = New System.Windows.Forms.ComboBox()
        Me.lblBitRate = New System.Windows.Forms.Label()
        Me.optMono = New System.Windows.Forms.RadioButton()
        Me.optStereo = New System.Windows.Forms.RadioButton()
        Me.cboFrequency = New System.Windows.Forms.ComboBox()
        Me.lblFrequency = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.lblSampleSize = New System.Windows.Forms.Label()
        Me.lblSampleSizeCap = New System.Windows.Forms.Label()
        Me.lblBannerText = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(13, 55)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(64, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "&File Format:"
        '
        'cboFormat
        '
        Me.cboFormat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFormat.FormattingEnabled = True
        Me.cboFormat.Location = New System.Drawing.Point(83, 52)
        Me.cboFormat.Name = "cboFormat"
        Me.cboFormat.Size = New System.Drawing.Size(286, 21)
        Me.cboFormat.TabIndex = 2
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(297, 219)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 5
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(216, 219)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 4
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cboBitRate
        '
        Me.cboBitRate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboBitRate.FormattingEnabled = True
        Me.cboBitRate.Location = New System.Drawing.Point(98, 85)
        Me.cboBitRate.Name = "cboBitRate"
        Me.cboBitRate.Size = New System.Drawing.Size(95, 21)
        Me.cboBitRate.TabIndex = 5
        '
        'lblBitRate
        '
        Me.lblBitRate.AutoSize = True
        Me.lblBitRate.Location = New System.Drawing.Point(48, 88)
        Me.lblBitRate.Name = "lblBitRate"
        Me.lblBitRate.Size = New System.Drawing.Size(43, 13)
        Me.lblBitRate.TabIndex = 4
        Me.lblBitRate.Text = "&Bitrate:"
        '
        'optMono
        '
        Me.optMono.AutoSize = True
        Me.optMono.Location = New System.Drawing.Point(245, 73)
        Me.optMono.Name = "optMono"
        Me.optMono.Size = New System.Drawing.Size(51, 17)
        Me.optMono.TabIndex = 7
        Me.optMono.Text = "&Mono"
        Me.optMono.UseVisualStyleBackColor = True
        '
        'optStereo
        '
        Me.optStereo.AutoSize = True
        Me.optStereo.Checked = True
        Me.optStereo.Location = New System.Drawing.Point(245, 50)
        Me.optStereo.Name = "optStereo"
        Me.optStereo.Size = New System.Drawing.Size(57, 17)
        Me.optStereo.TabIndex = 6
        Me.optStereo.TabStop = True
        Me.optStereo.Text = "&Stereo"
        Me.optStereo.UseVisualStyleBackColor = True
        '
        'cboFrequency
        '
        Me.cboFrequency.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFrequency.FormattingEnabled = True
        Me.cboFrequency.Location = New System.Drawing.Point(98, 49)
        Me.cboFrequency.Name = "cboFrequency"
        Me.cboFrequency.Size = New System.Drawing.Size(95, 21)
        Me.cboFrequency.TabIndex = 3
        '
        'lblFrequency
        '
        Me.lblFrequency.AutoSize = True
        Me.lblFrequency.Location = New System.Drawing.Point(29, 52)
        Me.lblFrequency.Name = "lblFrequency"
        Me.lblFrequency.Size = New System.Drawing.Size(62, 13)
        Me.lblFrequency.TabIndex = 2
        Me.lblFrequency.Text = "Fre&quency:"
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.lblSampleSize)
        Me.GroupBox1.Controls.Add(Me.cboFrequency)
        Me.GroupBox1.Controls.Add(Me.cboBitRate)
        Me.GroupBox1.Controls.Add(Me.lblSampleSizeCap)
        Me.GroupBox1.Controls.Add(Me.lblFrequency)
        Me.GroupBox1.Controls.Add(Me.lblBitRate)
        Me.GroupBox1.Controls.Add(Me.optStereo)
        Me.GroupBox1.Controls.Add(Me.optMono)
        Me.GroupBox1.Location = New System.Drawing.Point(16, 87)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(353, 126)
        Me.GroupBox1.TabIndex = 3
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Format Details"
        '
        'lblSampleSize
        '
        Me.lblSampleSize.AutoSize = True
        Me.lblSampleSize.Location = New System.Drawing.Point(95, 26)
        Me.lblSampleSize.Name = "lblSampleSize"
        Me.lblSampleSize.Size = New System.Drawing.Size(35, 13)
        Me.lblSampleSize.TabIndex = 1
        Me.lblSampleSize.Text = "16-bit"
        '
        'lblSampleSizeCap
        '
        Me.lblSampleSizeCap.AutoSize = True
        Me.lblSampleSizeCap.Location = New System.Drawing.Point(25, 26)
        Me.lblSampleSizeCap.Name = "lblSampleSizeCap"
        Me.lblSampleSizeCap.Size = New System.Drawing.Size(66, 13)
        Me.lblSampleSizeCap.TabIndex = 0
        Me.lblSampleSizeCap.Text = "Sample size:"
        '
        'lblBannerText
        '
        Me.lblBannerText.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblBannerText.BackColor = System.Drawing.Color.Black
        Me.lblBannerText.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBannerText.ForeColor = System.Drawing.Color.White
        Me.lblBannerText.Location = New System.Drawing.Point(0, 0)
        Me.lblBannerText.Name = "lblBannerText"
        Me.lblBannerText.Padding = New System.Windows.Forms.Padding(2, 0, 0, 0)
        Me.lblBannerText.Size = New System.Drawing.Size(384, 40)
        Me.lblBannerText.TabIndex = 0
        Me.lblBannerText.Text = "Audio Format"
        Me.lblBannerText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'frmAudioFormat
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(384, 254)
        Me.Controls.Add(Me.lblBannerText)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cboFormat)
        Me.Controls.Add(Me.Label1)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(500, 324)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(16, 224)
        Me.Name = "frmAudioFormat"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Audio Format"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cboFormat As System.Windows.Forms.ComboBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cboBitRate As System.Windows.Forms.ComboBox
    Friend WithEvents lblBitRate As System.Windows.Forms.Label
    Friend WithEvents optMono As System.Windows.Forms.RadioButton
    Friend WithEvents optStereo As System.Windows.Forms.RadioButton
    Friend WithEvents cboFrequency As System.Windows.Forms.ComboBox
    Friend WithEvents lblFrequency As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents lblSampleSize As System.Windows.Forms.Label
    Friend WithEvents lblSampleSizeCap As System.Windows.Forms.Label
    Public WithEvents lblBannerText As System.Windows.Forms.Label
End Class
