<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UViewTrackBar
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
            If disposing Then
                If _Bitmap IsNot Nothing Then
                    _Bitmap.Dispose()
                End If
                For Each colour In mHardwareBrushes.Keys
                    mHardwareBrushes(colour).Dispose()
                Next
                _SelectionPen?.Dispose()
                _selectionBrush?.Dispose()
                mCreateBitmapEvent?.Dispose()
                mCursorPen?.Dispose()
                mHourFont?.Dispose()
                mStringFormat?.Dispose()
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UViewTrackBar))
        Me.imgSegmentBrush = New System.Windows.Forms.ImageList(Me.components)
        Me.tipMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'imgSegmentBrush
        '
        Me.imgSegmentBrush.ImageStream = CType(resources.GetObject("imgSegmentBrush.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgSegmentBrush.TransparentColor = System.Drawing.Color.Transparent
        Me.imgSegmentBrush.Images.SetKeyName(0, "HourBarSegmentBrush.bmp")
        '
        'UViewTrackBar
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "UViewTrackBar"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents imgSegmentBrush As System.Windows.Forms.ImageList
    Friend WithEvents tipMain As System.Windows.Forms.ToolTip
End Class
