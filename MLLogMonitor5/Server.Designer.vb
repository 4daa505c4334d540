<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Server
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Server))
        Me.lblServer = New System.Windows.Forms.Label()
        Me.pnlState = New System.Windows.Forms.Panel()
        Me.pnlLogs = New System.Windows.Forms.Panel()
        Me.btnCollapseExpand = New System.Windows.Forms.Button()
        Me.imgIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.tipMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'lblServer
        '
        Me.lblServer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblServer.AutoEllipsis = True
        Me.lblServer.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblServer.Location = New System.Drawing.Point(33, 3)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Size = New System.Drawing.Size(112, 21)
        Me.lblServer.TabIndex = 0
        Me.lblServer.Text = "#"
        '
        'pnlState
        '
        Me.pnlState.BackColor = System.Drawing.Color.Gray
        Me.pnlState.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlState.Location = New System.Drawing.Point(3, 3)
        Me.pnlState.Name = "pnlState"
        Me.pnlState.Size = New System.Drawing.Size(24, 24)
        Me.pnlState.TabIndex = 1
        '
        'pnlLogs
        '
        Me.pnlLogs.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlLogs.AutoScroll = True
        Me.pnlLogs.AutoScrollMargin = New System.Drawing.Size(0, 2)
        Me.pnlLogs.AutoSize = True
        Me.pnlLogs.BackColor = System.Drawing.Color.White
        Me.pnlLogs.Location = New System.Drawing.Point(3, 33)
        Me.pnlLogs.Name = "pnlLogs"
        Me.pnlLogs.Size = New System.Drawing.Size(142, 112)
        Me.pnlLogs.TabIndex = 2
        Me.pnlLogs.Visible = False
        '
        'btnCollapseExpand
        '
        Me.btnCollapseExpand.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCollapseExpand.BackgroundImage = CType(resources.GetObject("btnCollapseExpand.BackgroundImage"), System.Drawing.Image)
        Me.btnCollapseExpand.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.btnCollapseExpand.Location = New System.Drawing.Point(121, 4)
        Me.btnCollapseExpand.Name = "btnCollapseExpand"
        Me.btnCollapseExpand.Size = New System.Drawing.Size(24, 23)
        Me.btnCollapseExpand.TabIndex = 0
        Me.btnCollapseExpand.UseVisualStyleBackColor = True
        Me.btnCollapseExpand.Visible = False
        '
        'imgIcons
        '
        Me.imgIcons.ImageStream = CType(resources.GetObject("imgIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgIcons.TransparentColor = System.Drawing.Color.Transparent
        Me.imgIcons.Images.SetKeyName(0, "DropDownSmall.gif")
        Me.imgIcons.Images.SetKeyName(1, "DropUpSmall.gif")
        '
        'tipMain
        '
        Me.tipMain.AutoPopDelay = 5000
        Me.tipMain.InitialDelay = 50
        Me.tipMain.ReshowDelay = 10
        Me.tipMain.ShowAlways = True
        '
        'Server
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Gainsboro
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.btnCollapseExpand)
        Me.Controls.Add(Me.pnlLogs)
        Me.Controls.Add(Me.pnlState)
        Me.Controls.Add(Me.lblServer)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "Server"
        Me.Size = New System.Drawing.Size(148, 148)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblServer As System.Windows.Forms.Label
    Friend WithEvents pnlState As System.Windows.Forms.Panel
    Friend WithEvents pnlLogs As System.Windows.Forms.Panel
    Friend WithEvents btnCollapseExpand As Button
    Friend WithEvents imgIcons As ImageList
    Friend WithEvents tipMain As ToolTip
End Class
