<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCompilation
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnlBanner = New System.Windows.Forms.Panel()
        Me.lblBannerText = New System.Windows.Forms.Label()
        Me.lblFolder = New System.Windows.Forms.Label()
        Me.txtFolder = New System.Windows.Forms.TextBox()
        Me.cmdBrowse = New System.Windows.Forms.Button()
        Me.lblFilename = New System.Windows.Forms.Label()
        Me.txtFilename = New System.Windows.Forms.TextBox()
        Me.lblFormatCaption = New System.Windows.Forms.Label()
        Me.lblFormat = New System.Windows.Forms.Label()
        Me.cmdChangeFormat = New System.Windows.Forms.Button()
        Me.pbProgress = New System.Windows.Forms.ProgressBar()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.pnlBanner.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlBanner
        '
        Me.pnlBanner.BackColor = System.Drawing.Color.White
        Me.pnlBanner.Controls.Add(Me.lblBannerText)
        Me.pnlBanner.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlBanner.Location = New System.Drawing.Point(0, 0)
        Me.pnlBanner.Name = "pnlBanner"
        Me.pnlBanner.Size = New System.Drawing.Size(484, 50)
        Me.pnlBanner.TabIndex = 0
        '
        'lblBannerText
        '
        Me.lblBannerText.AutoSize = True
        Me.lblBannerText.Font = New System.Drawing.Font("Segoe UI", 15.75!, System.Drawing.FontStyle.Bold)
        Me.lblBannerText.ForeColor = System.Drawing.Color.CornflowerBlue
        Me.lblBannerText.Location = New System.Drawing.Point(12, 12)
        Me.lblBannerText.Name = "lblBannerText"
        Me.lblBannerText.TabIndex = 0
        Me.lblBannerText.Text = "Compilation"
        '
        'lblFolder
        '
        Me.lblFolder.AutoSize = True
        Me.lblFolder.Location = New System.Drawing.Point(12, 68)
        Me.lblFolder.Name = "lblFolder"
        Me.lblFolder.TabIndex = 1
        Me.lblFolder.Text = "Folder:"
        '
        'txtFolder
        '
        Me.txtFolder.Location = New System.Drawing.Point(90, 65)
        Me.txtFolder.Name = "txtFolder"
        Me.txtFolder.Size = New System.Drawing.Size(340, 20)
        Me.txtFolder.TabIndex = 2
        '
        'cmdBrowse
        '
        Me.cmdBrowse.Location = New System.Drawing.Point(436, 63)
        Me.cmdBrowse.Name = "cmdBrowse"
        Me.cmdBrowse.Size = New System.Drawing.Size(36, 23)
        Me.cmdBrowse.TabIndex = 3
        Me.cmdBrowse.Text = "..."
        '
        'lblFilename
        '
        Me.lblFilename.AutoSize = True
        Me.lblFilename.Location = New System.Drawing.Point(12, 98)
        Me.lblFilename.Name = "lblFilename"
        Me.lblFilename.TabIndex = 4
        Me.lblFilename.Text = "File name:"
        '
        'txtFilename
        '
        Me.txtFilename.Location = New System.Drawing.Point(90, 95)
        Me.txtFilename.Name = "txtFilename"
        Me.txtFilename.Size = New System.Drawing.Size(382, 20)
        Me.txtFilename.TabIndex = 5
        '
        'lblFormatCaption
        '
        Me.lblFormatCaption.AutoSize = True
        Me.lblFormatCaption.Location = New System.Drawing.Point(12, 128)
        Me.lblFormatCaption.Name = "lblFormatCaption"
        Me.lblFormatCaption.TabIndex = 6
        Me.lblFormatCaption.Text = "Format:"
        '
        'lblFormat
        '
        Me.lblFormat.AutoEllipsis = True
        Me.lblFormat.Location = New System.Drawing.Point(90, 128)
        Me.lblFormat.Name = "lblFormat"
        Me.lblFormat.Size = New System.Drawing.Size(300, 18)
        Me.lblFormat.TabIndex = 7
        '
        'cmdChangeFormat
        '
        Me.cmdChangeFormat.Location = New System.Drawing.Point(397, 123)
        Me.cmdChangeFormat.Name = "cmdChangeFormat"
        Me.cmdChangeFormat.Size = New System.Drawing.Size(75, 23)
        Me.cmdChangeFormat.TabIndex = 8
        Me.cmdChangeFormat.Text = "Change..."
        '
        'pbProgress
        '
        Me.pbProgress.Location = New System.Drawing.Point(15, 160)
        Me.pbProgress.Name = "pbProgress"
        Me.pbProgress.Size = New System.Drawing.Size(457, 16)
        Me.pbProgress.TabIndex = 9
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(316, 190)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 10
        Me.cmdOK.Text = "OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(397, 190)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 11
        Me.cmdCancel.Text = "Cancel"
        '
        'frmCompilation
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(484, 225)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.pbProgress)
        Me.Controls.Add(Me.cmdChangeFormat)
        Me.Controls.Add(Me.lblFormat)
        Me.Controls.Add(Me.lblFormatCaption)
        Me.Controls.Add(Me.txtFilename)
        Me.Controls.Add(Me.lblFilename)
        Me.Controls.Add(Me.cmdBrowse)
        Me.Controls.Add(Me.txtFolder)
        Me.Controls.Add(Me.lblFolder)
        Me.Controls.Add(Me.pnlBanner)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmCompilation"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Compilation"
        Me.pnlBanner.ResumeLayout(False)
        Me.pnlBanner.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents pnlBanner As System.Windows.Forms.Panel
    Friend WithEvents lblBannerText As System.Windows.Forms.Label
    Friend WithEvents lblFolder As System.Windows.Forms.Label
    Friend WithEvents txtFolder As System.Windows.Forms.TextBox
    Friend WithEvents cmdBrowse As System.Windows.Forms.Button
    Friend WithEvents lblFilename As System.Windows.Forms.Label
    Friend WithEvents txtFilename As System.Windows.Forms.TextBox
    Friend WithEvents lblFormatCaption As System.Windows.Forms.Label
    Friend WithEvents lblFormat As System.Windows.Forms.Label
    Friend WithEvents cmdChangeFormat As System.Windows.Forms.Button
    Friend WithEvents pbProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
End Class
