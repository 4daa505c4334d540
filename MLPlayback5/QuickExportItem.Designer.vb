<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class QuickExportItem
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
                If _compiler IsNot Nothing Then _compiler.Dispose()
            End If
            If disposing Then DeleteTempFiles()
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(QuickExportItem))
        Me.lblStatus = New System.Windows.Forms.Label
        Me.pbProgress = New System.Windows.Forms.ProgressBar
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmsMain = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuRemoveFromList = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuOpenFileLocation = New System.Windows.Forms.ToolStripMenuItem
        Me.lnkStatus = New System.Windows.Forms.LinkLabel
        Me.lblFilename = New System.Windows.Forms.Label
        Me.cmsMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblStatus.Location = New System.Drawing.Point(3, 2)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(470, 13)
        Me.lblStatus.TabIndex = 1
        Me.lblStatus.Text = "#"
        '
        'pbProgress
        '
        Me.pbProgress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbProgress.Location = New System.Drawing.Point(5, 17)
        Me.pbProgress.Name = "pbProgress"
        Me.pbProgress.Size = New System.Drawing.Size(468, 6)
        Me.pbProgress.TabIndex = 2
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.Image = CType(resources.GetObject("cmdCancel.Image"), System.Drawing.Image)
        Me.cmdCancel.Location = New System.Drawing.Point(476, 1)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(23, 23)
        Me.cmdCancel.TabIndex = 3
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmsMain
        '
        Me.cmsMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuRemoveFromList, Me.mnuOpenFileLocation})
        Me.cmsMain.Name = "cmsMain"
        Me.cmsMain.Size = New System.Drawing.Size(169, 48)
        '
        'mnuRemoveFromList
        '
        Me.mnuRemoveFromList.Name = "mnuRemoveFromList"
        Me.mnuRemoveFromList.Size = New System.Drawing.Size(168, 22)
        Me.mnuRemoveFromList.Text = "Remove from list"
        '
        'mnuOpenFileLocation
        '
        Me.mnuOpenFileLocation.Name = "mnuOpenFileLocation"
        Me.mnuOpenFileLocation.Size = New System.Drawing.Size(168, 22)
        Me.mnuOpenFileLocation.Text = "Open file location"
        '
        'lnkStatus
        '
        Me.lnkStatus.AutoSize = True
        Me.lnkStatus.Location = New System.Drawing.Point(78, 2)
        Me.lnkStatus.Name = "lnkStatus"
        Me.lnkStatus.Size = New System.Drawing.Size(35, 13)
        Me.lnkStatus.TabIndex = 4
        Me.lnkStatus.TabStop = True
        Me.lnkStatus.Text = "Failed"
        Me.lnkStatus.Visible = False
        '
        'lblFilename
        '
        Me.lblFilename.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblFilename.AutoEllipsis = True
        Me.lblFilename.Location = New System.Drawing.Point(119, 2)
        Me.lblFilename.Name = "lblFilename"
        Me.lblFilename.Size = New System.Drawing.Size(354, 13)
        Me.lblFilename.TabIndex = 5
        Me.lblFilename.Text = "#"
        '
        'QuickExportItem
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.lblFilename)
        Me.Controls.Add(Me.lnkStatus)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.pbProgress)
        Me.Controls.Add(Me.lblStatus)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "QuickExportItem"
        Me.Size = New System.Drawing.Size(502, 27)
        Me.cmsMain.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents pbProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmsMain As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuRemoveFromList As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenFileLocation As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lnkStatus As System.Windows.Forms.LinkLabel
    Friend WithEvents lblFilename As System.Windows.Forms.Label
End Class
