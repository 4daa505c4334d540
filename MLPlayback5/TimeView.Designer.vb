Imports GaldeLio.MLCore5

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TimeView
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
            If disposing Then
                If mHardwareBrushes IsNot Nothing Then
                    For Each clr In mHardwareBrushes.Keys
                        mHardwareBrushes(clr).Dispose()
                    Next
                End If
                If mMetadataLines IsNot Nothing Then
                    For lineIdx As Integer = 0 To mMetadataLines.Count - 1
                        If mMetadataLines(lineIdx).Type = [Event].EventTypeEnum.Network Then
                            If mMetadataLines(lineIdx).Brush IsNot Nothing Then
                                mMetadataLines(lineIdx).Brush.Dispose()
                            End If
                        End If
                    Next
                End If
                If m1MinsPen IsNot Nothing Then
                    m1MinsPen.Dispose()
                End If
                If m5MinsPen IsNot Nothing Then
                    m5MinsPen.Dispose()
                End If
                If m15MinsPen IsNot Nothing Then
                    m15MinsPen.Dispose()
                End If
                If mBackgroundBrush IsNot Nothing Then
                    mBackgroundBrush.Dispose()
                End If
                If mCursorDarkPen IsNot Nothing Then
                    mCursorDarkPen.Dispose()
                End If
                If mDescriptionFont IsNot Nothing Then
                    mDescriptionFont.Dispose()
                End If
                If mEdgePen IsNot Nothing Then
                    mEdgePen.Dispose()
                End If
                If mEmptyLogBrush IsNot Nothing Then
                    mEmptyLogBrush.Dispose()
                End If
                If mEmptyRegionsBitmap IsNot Nothing Then
                    mEmptyRegionsBitmap.Dispose()
                End If
                If mEpgStringFormat IsNot Nothing Then
                    mEpgStringFormat.Dispose()
                End If
                If mEventFont IsNot Nothing Then
                    mEventFont.Dispose()
                End If
                If mEventLineBrush IsNot Nothing Then
                    mEventLineBrush.Dispose()
                End If
                If mEventLinePen IsNot Nothing Then
                    mEventLinePen.Dispose()
                End If
                If mHalfHourPen IsNot Nothing Then
                    mHalfHourPen.Dispose()
                End If
                If mHourLinePen IsNot Nothing Then
                    mHourLinePen.Dispose()
                End If
                If mLinePen IsNot Nothing Then
                    mLinePen.Dispose()
                End If
                If mMetadataLinePen IsNot Nothing Then
                    mMetadataLinePen.Dispose()
                End If
                If mSelectionBrush IsNot Nothing Then
                    mSelectionBrush.Dispose()
                End If
                If mSelectionHandleBrush IsNot Nothing Then
                    mSelectionHandleBrush.Dispose()
                End If
                If mSelectionSidePen IsNot Nothing Then
                    mSelectionSidePen.Dispose()
                End If
                If mSelectionTimesFont IsNot Nothing Then
                    mSelectionTimesFont.Dispose()
                End If
                If mTimeLineLabelFont IsNot Nothing Then
                    mTimeLineLabelFont.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
    Friend WithEvents imgIcons As System.Windows.Forms.ImageList

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TimeView))
        Me.imgIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.lblMousePos = New System.Windows.Forms.Label()
        Me.tipMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmsEvent = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuExportEvent = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSelectEvent = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSelectThisItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSelectUpToNextItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAddEventToCompilation = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuPlayEvent = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFindInList = New System.Windows.Forms.ToolStripMenuItem()
        Me.imgEmptyLogRegions = New System.Windows.Forms.ImageList(Me.components)
        Me.cmsSelection = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuExportSelection = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAddSelectionToCompilation = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLinks = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmsEvent.SuspendLayout()
        Me.cmsSelection.SuspendLayout()
        Me.SuspendLayout()
        '
        'imgIcons
        '
        Me.imgIcons.ImageStream = CType(resources.GetObject("imgIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgIcons.TransparentColor = System.Drawing.Color.Transparent
        Me.imgIcons.Images.SetKeyName(0, "TextMetadata.bmp")
        Me.imgIcons.Images.SetKeyName(1, "Twitter14.bmp")
        '
        'lblMousePos
        '
        Me.lblMousePos.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblMousePos.AutoSize = True
        Me.lblMousePos.BackColor = System.Drawing.Color.Black
        Me.lblMousePos.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMousePos.ForeColor = System.Drawing.Color.Black
        Me.lblMousePos.Location = New System.Drawing.Point(141, 4)
        Me.lblMousePos.Name = "lblMousePos"
        Me.lblMousePos.Size = New System.Drawing.Size(58, 17)
        Me.lblMousePos.TabIndex = 1
        Me.lblMousePos.Text = "00:00:00"
        '
        'tipMain
        '
        Me.tipMain.AutomaticDelay = 0
        Me.tipMain.AutoPopDelay = 5000
        Me.tipMain.InitialDelay = 0
        Me.tipMain.ReshowDelay = 0
        Me.tipMain.ShowAlways = True
        '
        'cmsEvent
        '
        Me.cmsEvent.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuExportEvent, Me.ToolStripSeparator1, Me.mnuSelectEvent, Me.ToolStripSeparator4, Me.mnuAddEventToCompilation, Me.ToolStripSeparator3, Me.mnuPlayEvent, Me.ToolStripSeparator2, Me.mnuFindInList, Me.ToolStripSeparator6, Me.mnuLinks})
        Me.cmsEvent.Name = "cmsEvent"
        Me.cmsEvent.Size = New System.Drawing.Size(180, 188)
        '
        'mnuExportEvent
        '
        Me.mnuExportEvent.Name = "mnuExportEvent"
        Me.mnuExportEvent.Size = New System.Drawing.Size(179, 22)
        Me.mnuExportEvent.Text = "Export..."
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(176, 6)
        '
        'mnuSelectEvent
        '
        Me.mnuSelectEvent.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSelectThisItem, Me.mnuSelectUpToNextItem})
        Me.mnuSelectEvent.Name = "mnuSelectEvent"
        Me.mnuSelectEvent.Size = New System.Drawing.Size(179, 22)
        Me.mnuSelectEvent.Text = "Select"
        '
        'mnuSelectThisItem
        '
        Me.mnuSelectThisItem.Name = "mnuSelectThisItem"
        Me.mnuSelectThisItem.Size = New System.Drawing.Size(206, 22)
        Me.mnuSelectThisItem.Text = "This item"
        '
        'mnuSelectUpToNextItem
        '
        Me.mnuSelectUpToNextItem.Name = "mnuSelectUpToNextItem"
        Me.mnuSelectUpToNextItem.Size = New System.Drawing.Size(206, 22)
        Me.mnuSelectUpToNextItem.Text = "This item up to next item"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(176, 6)
        '
        'mnuAddEventToCompilation
        '
        Me.mnuAddEventToCompilation.Name = "mnuAddEventToCompilation"
        Me.mnuAddEventToCompilation.Size = New System.Drawing.Size(179, 22)
        Me.mnuAddEventToCompilation.Text = "Add to Compilation"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(176, 6)
        '
        'mnuPlayEvent
        '
        Me.mnuPlayEvent.Name = "mnuPlayEvent"
        Me.mnuPlayEvent.Size = New System.Drawing.Size(179, 22)
        Me.mnuPlayEvent.Text = "Play from start"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(176, 6)
        '
        'mnuFindInList
        '
        Me.mnuFindInList.Name = "mnuFindInList"
        Me.mnuFindInList.Size = New System.Drawing.Size(179, 22)
        Me.mnuFindInList.Text = "Find in list"
        '
        'imgEmptyLogRegions
        '
        Me.imgEmptyLogRegions.ImageStream = CType(resources.GetObject("imgEmptyLogRegions.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgEmptyLogRegions.TransparentColor = System.Drawing.Color.Transparent
        Me.imgEmptyLogRegions.Images.SetKeyName(0, "EmptyLogRegion.bmp")
        '
        'cmsSelection
        '
        Me.cmsSelection.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuExportSelection, Me.ToolStripSeparator5, Me.mnuAddSelectionToCompilation})
        Me.cmsSelection.Name = "cmsSelection"
        Me.cmsSelection.Size = New System.Drawing.Size(231, 54)
        '
        'mnuExportSelection
        '
        Me.mnuExportSelection.Name = "mnuExportSelection"
        Me.mnuExportSelection.Size = New System.Drawing.Size(230, 22)
        Me.mnuExportSelection.Text = "Export Selection..."
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(227, 6)
        '
        'mnuAddSelectionToCompilation
        '
        Me.mnuAddSelectionToCompilation.Name = "mnuAddSelectionToCompilation"
        Me.mnuAddSelectionToCompilation.Size = New System.Drawing.Size(230, 22)
        Me.mnuAddSelectionToCompilation.Text = "Add Selection to Compilation"
        '
        'mnuLinks
        '
        Me.mnuLinks.Name = "mnuLinks"
        Me.mnuLinks.Size = New System.Drawing.Size(179, 22)
        Me.mnuLinks.Text = "Links"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(176, 6)
        '
        'TimeView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.lblMousePos)
        Me.DoubleBuffered = True
        Me.Name = "TimeView"
        Me.Size = New System.Drawing.Size(206, 148)
        Me.cmsEvent.ResumeLayout(False)
        Me.cmsSelection.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblMousePos As Label
    Friend WithEvents tipMain As ToolTip
    Friend WithEvents cmsEvent As ContextMenuStrip
    Friend WithEvents mnuAddEventToCompilation As ToolStripMenuItem
    Friend WithEvents mnuExportEvent As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents imgEmptyLogRegions As ImageList
    Friend WithEvents mnuPlayEvent As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents mnuSelectEvent As ToolStripMenuItem
    Friend WithEvents mnuSelectThisItem As ToolStripMenuItem
    Friend WithEvents mnuSelectUpToNextItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents mnuFindInList As ToolStripMenuItem
    Friend WithEvents cmsSelection As ContextMenuStrip
    Friend WithEvents mnuExportSelection As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As ToolStripSeparator
    Friend WithEvents mnuAddSelectionToCompilation As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator6 As ToolStripSeparator
    Friend WithEvents mnuLinks As ToolStripMenuItem
End Class
