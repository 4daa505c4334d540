' Draws a vertical level meter from an image. The whole image is painted faded as the background,
' and the bottom slice is drawn at full strength, in proportion to Value. Setting Value stores a
' level between 0 and 1, optionally mapped through a log curve, and triggers a repaint. The Paint
' handler turns that level into matching source and destination rectangles.
Imports System.Drawing.Imaging
Imports System.ComponentModel.Design
Imports System.Windows.Forms.Design

Public Class UPeakBar

    Public Property VUImage() As Image = Nothing

    Public Property Logarithmic() As Boolean = False

    Public Property CutoffLevel() As Integer = 40


    Private mfValue As Double

    Public Property Value() As Double
        Get
            Return mfValue
        End Get
        Set(ByVal value As Double)
            ' Skips the repaint when the value is unchanged.
            If value.CompareTo(mfValue) <> 0 Then
                If Logarithmic Then
                    value *= 100
                    ' On the log scale, 0.5 becomes 50, and ln 50 / ln 96 ≈ 0.857. An input of
                    ' 0.96 maps to 1.0, and 0 gives negative infinity, which the clamp turns into
                    ' 0.
                    value = Math.Log(value) / Math.Log(96)

                    mfValue = value

                    If mfValue < 0.0 Then
                        mfValue = 0.0
                    ElseIf mfValue > 1.0 Then
                        mfValue = 1.0
                    End If
                Else
                    mfValue = value
                End If
                ' Object.Equals treats NaN as equal to NaN, so a NaN level, for example from the
                ' log of a negative input, is reset to 0.
                If Equals(mfValue, Double.NaN) Then
                    mfValue = 0.0
                End If
                Refresh()
            End If
        End Set
    End Property

    Private mSourceRect As Rectangle
    Private mDestRect As Rectangle
    Private _opacityAttr As ImageAttributes

    Public Sub New()

        InitializeComponent()

        ' Double buffering with all painting in WM_PAINT avoids flicker, and ResizeRedraw repaints
        ' the bar when it is resized.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)

        mSourceRect.X = 0
        mDestRect.X = 0

        Dim opacityMatrix As New ColorMatrix
        ' An alpha factor of 0.4 draws the background copy at 40% opacity.
        opacityMatrix.Matrix33 = 0.4F

        _opacityAttr = New ImageAttributes
        _opacityAttr.SetColorMatrix(opacityMatrix, ColorMatrixFlag.Default, ColorAdjustType.Bitmap)

    End Sub

    ''' <summary>
    ''' Frees the ImageAttributes created in the constructor.
    ''' </summary>
    Private Sub UPeakBar_Disposed( _
      ByVal sender As Object, _
      ByVal e As EventArgs _
    ) Handles Me.Disposed

        If Not _opacityAttr Is Nothing Then
            _opacityAttr.Dispose()
            _opacityAttr = Nothing
        End If

    End Sub

    Private Sub UPeakBar_Paint( _
      ByVal sender As Object, _
      ByVal e As PaintEventArgs _
    ) Handles Me.Paint

        Try

            If Not VUImage Is Nothing Then

                With mSourceRect
                    ' With an image height of 200 and a level of 0.25, the source slice starts at
                    ' 150 and is 50 pixels high, the bottom quarter.
                    .Y = VUImage.Height - (VUImage.Height * mfValue)
                    .Width = VUImage.Width
                    .Height = VUImage.Height - mSourceRect.Y
                End With

                With mDestRect
                    ' The destination is scaled the same way in the client area: at a height of
                    ' 100 it starts at 75 and is 25 high.
                    .Y = Me.ClientSize.Height - (Me.ClientSize.Height * mfValue)
                    .Width = mSourceRect.Width
                    .Height = Me.ClientSize.Height * mfValue

                End With

                ' The faded full image is drawn first so the solid slice drawn next lies on top of
                ' it.
                e.Graphics.DrawImage(VUImage, DisplayRectangle, 0, 0, VUImage.Width, VUImage.Height, GraphicsUnit.Pixel, _opacityAttr)


                'Draw meter
                e.Graphics.DrawImage(VUImage, mDestRect, mSourceRect, GraphicsUnit.Pixel)
            End If

        Catch ex As Exception

        End Try

    End Sub


End Class
