' Draws a control whose background can be a vertical white-to-dim-gray gradient, with the Title in
' black at (5, 2). Both setters repaint only when the value changes. The gradient brush is cached:
' Paint creates it when first needed, a resize rebuilds it at the new height, and a resize while
' the gradient is off releases it.
Imports System.Drawing.Drawing2D

<System.ComponentModel.Designer("System.Windows.Forms.Design.ParentControlDesigner, System.Design", GetType(System.ComponentModel.Design.IDesigner))>
Public Class UPanel
    Inherits System.Windows.Forms.UserControl
    Private mTitle As String = ""
    Private mbDrawGradient As Boolean = False
    Private mGradientBrush As LinearGradientBrush
    Public Property DrawGradient As Boolean
        Get
            Return mbDrawGradient
        End Get
        Set(ByVal value As Boolean)
            If value <> mbDrawGradient Then
                mbDrawGradient = value
                Invalidate()
            End If
        End Set
    End Property
    Public Property Title As String
        Get
            Return mTitle
        End Get
        Set(ByVal value As String)
            If value <> mTitle Then
                mTitle = value
                Invalidate()
            End If
        End Set
    End Property

    Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer, True)

    End Sub
    Private Sub CreateGradientBrush(ByRef rc As Rectangle)
        If mGradientBrush IsNot Nothing Then
            mGradientBrush.Dispose()
        End If
        ' Only the height is used: on a control 100 pixels tall, white sits at y=0 and dim gray at
        ' y=100.
        Dim Endpt As New Point(0, rc.Height)
        mGradientBrush = New LinearGradientBrush(New Point(0, 0), Endpt, Color.White, Color.DimGray)

    End Sub


    Private Sub UPanel_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        If mbDrawGradient Then
            If mGradientBrush Is Nothing Then
                CreateGradientBrush(ClientRectangle)
            End If
            ' Only the clip area is filled, but the brush is anchored at the client origin, so
            ' partial repaints still line up with the full gradient.
            e.Graphics.FillRectangle(mGradientBrush, e.ClipRectangle)
        End If
        e.Graphics.DrawString(Title, Font, Brushes.Black, 5, 2)
        e.Graphics.Flush()
    End Sub

    Private Sub UPanel_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        ' A zero height is skipped because both gradient points would then be (0, 0).
        If mbDrawGradient AndAlso ClientRectangle.Height > 0 Then
            CreateGradientBrush(ClientRectangle)
        ElseIf mGradientBrush IsNot Nothing Then
            mGradientBrush.Dispose()
            mGradientBrush = Nothing
        End If
    End Sub
End Class
