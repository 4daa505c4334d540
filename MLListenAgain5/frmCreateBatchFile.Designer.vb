<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCreateBatchFile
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCreateBatchFile))
        Me.cmdBrowseBatchFile = New System.Windows.Forms.Button()
        Me.txtFile = New System.Windows.Forms.TextBox()
        Me.lblFileCaption = New System.Windows.Forms.Label()
        Me.cmdCreate = New System.Windows.Forms.Button()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.chkAutoCreate = New System.Windows.Forms.CheckBox()
        Me.chkSilent = New System.Windows.Forms.CheckBox()
        Me.chkAutoExit = New System.Windows.Forms.CheckBox()
        Me.cmdBrowseListenAgainFile = New System.Windows.Forms.Button()
        Me.txtInputFile = New System.Windows.Forms.TextBox()
        Me.lblInputFile = New System.Windows.Forms.Label()
        Me.chkDebug = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'cmdBrowseBatchFile
        '
        Me.cmdBrowseBatchFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdBrowseBatchFile.Location = New System.Drawing.Point(345, 25)
        Me.cmdBrowseBatchFile.Name = "cmdBrowseBatchFile"
        Me.cmdBrowseBatchFile.Size = New System.Drawing.Size(27, 23)
        Me.cmdBrowseBatchFile.TabIndex = 2
        Me.cmdBrowseBatchFile.Text = "..."
        Me.cmdBrowseBatchFile.UseVisualStyleBackColor = True
        '
        'txtFile
        '
        Me.txtFile.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFile.Location = New System.Drawing.Point(12, 27)
        Me.txtFile.Name = "txtFile"
        Me.txtFile.Size = New System.Drawing.Size(327, 21)
        Me.txtFile.TabIndex = 1
        '
        'lblFileCaption
        '
        Me.lblFileCaption.AutoSize = True
        Me.lblFileCaption.Location = New System.Drawing.Point(9, 11)
        Me.lblFileCaption.Name = "lblFileCaption"
        Me.lblFileCaption.Size = New System.Drawing.Size(92, 13)
        Me.lblFileCaption.TabIndex = 0
        Me.lblFileCaption.Text = "Output batch file:"
        '
        'cmdCreate
        '
        Me.cmdCreate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCreate.Location = New System.Drawing.Point(216, 225)
        Me.cmdCreate.Name = "cmdCreate"
        Me.cmdCreate.Size = New System.Drawing.Size(75, 23)
        Me.cmdCreate.TabIndex = 10
        Me.cmdCreate.Text = "Create"
        Me.cmdCreate.UseVisualStyleBackColor = True
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdClose.Location = New System.Drawing.Point(297, 225)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(75, 23)
        Me.cmdClose.TabIndex = 11
        Me.cmdClose.Text = "Close"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'chkAutoCreate
        '
        Me.chkAutoCreate.AutoSize = True
        Me.chkAutoCreate.Checked = True
        Me.chkAutoCreate.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAutoCreate.Location = New System.Drawing.Point(12, 128)
        Me.chkAutoCreate.Name = "chkAutoCreate"
        Me.chkAutoCreate.Size = New System.Drawing.Size(218, 17)
        Me.chkAutoCreate.TabIndex = 6
        Me.chkAutoCreate.Text = "Auto-create Listen Again File (/CREATE)"
        Me.chkAutoCreate.UseVisualStyleBackColor = True
        '
        'chkSilent
        '
        Me.chkSilent.AutoSize = True
        Me.chkSilent.Checked = True
        Me.chkSilent.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSilent.Location = New System.Drawing.Point(12, 151)
        Me.chkSilent.Name = "chkSilent"
        Me.chkSilent.Size = New System.Drawing.Size(101, 17)
        Me.chkSilent.TabIndex = 7
        Me.chkSilent.Text = "Silent (/SILENT)"
        Me.chkSilent.UseVisualStyleBackColor = True
        '
        'chkAutoExit
        '
        Me.chkAutoExit.AutoSize = True
        Me.chkAutoExit.Checked = True
        Me.chkAutoExit.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAutoExit.Location = New System.Drawing.Point(12, 174)
        Me.chkAutoExit.Name = "chkAutoExit"
        Me.chkAutoExit.Size = New System.Drawing.Size(153, 17)
        Me.chkAutoExit.TabIndex = 8
        Me.chkAutoExit.Text = "Auto-exit (/EXIT or /QUIT)"
        Me.chkAutoExit.UseVisualStyleBackColor = True
        '
        'cmdBrowseListenAgainFile
        '
        Me.cmdBrowseListenAgainFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdBrowseListenAgainFile.Location = New System.Drawing.Point(345, 86)
        Me.cmdBrowseListenAgainFile.Name = "cmdBrowseListenAgainFile"
        Me.cmdBrowseListenAgainFile.Size = New System.Drawing.Size(27, 23)
        Me.cmdBrowseListenAgainFile.TabIndex = 5
        Me.cmdBrowseListenAgainFile.Text = "..."
        Me.cmdBrowseListenAgainFile.UseVisualStyleBackColor = True
        '
        'txtInputFile
        '
        Me.txtInputFile.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtInputFile.Location = New System.Drawing.Point(12, 88)
        Me.txtInputFile.Name = "txtInputFile"
        Me.txtInputFile.Size = New System.Drawing.Size(327, 21)
        Me.txtInputFile.TabIndex = 4
        '
        'lblInputFile
        '
        Me.lblInputFile.AutoSize = True
        Me.lblInputFile.Location = New System.Drawing.Point(9, 72)
        Me.lblInputFile.Name = "lblInputFile"
        Me.lblInputFile.Size = New System.Drawing.Size(183, 13)
        Me.lblInputFile.TabIndex = 3
        Me.lblInputFile.Text = "Input Listen Again Configuration file:"
        '
        'chkDebug
        '
        Me.chkDebug.AutoSize = True
        Me.chkDebug.Location = New System.Drawing.Point(12, 197)
        Me.chkDebug.Name = "chkDebug"
        Me.chkDebug.Size = New System.Drawing.Size(105, 17)
        Me.chkDebug.TabIndex = 9
        Me.chkDebug.Text = "Debug (/DEBUG)"
        Me.chkDebug.UseVisualStyleBackColor = True
        '
        'frmCreateBatchFile
        '
        Me.AcceptButton = Me.cmdCreate
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdClose
        Me.ClientSize = New System.Drawing.Size(384, 260)
        Me.Controls.Add(Me.chkDebug)
        Me.Controls.Add(Me.cmdBrowseListenAgainFile)
        Me.Controls.Add(Me.txtInputFile)
        Me.Controls.Add(Me.lblInputFile)
        Me.Controls.Add(Me.chkAutoExit)
        Me.Controls.Add(Me.chkSilent)
        Me.Controls.Add(Me.chkAutoCreate)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.cmdCreate)
        Me.Controls.Add(Me.cmdBrowseBatchFile)
        Me.Controls.Add(Me.txtFile)
        Me.Controls.Add(Me.lblFileCaption)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(1280, 299)
        Me.MinimumSize = New System.Drawing.Size(400, 299)
        Me.Name = "frmCreateBatchFile"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Create Batch Script File"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdBrowseBatchFile As System.Windows.Forms.Button
    Friend WithEvents txtFile As System.Windows.Forms.TextBox
    Friend WithEvents lblFileCaption As System.Windows.Forms.Label
    Friend WithEvents cmdCreate As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents chkAutoCreate As System.Windows.Forms.CheckBox
    Friend WithEvents chkSilent As System.Windows.Forms.CheckBox
    Friend WithEvents chkAutoExit As System.Windows.Forms.CheckBox
    Friend WithEvents cmdBrowseListenAgainFile As System.Windows.Forms.Button
    Friend WithEvents txtInputFile As System.Windows.Forms.TextBox
    Friend WithEvents lblInputFile As System.Windows.Forms.Label
    Friend WithEvents chkDebug As System.Windows.Forms.CheckBox
End Class
