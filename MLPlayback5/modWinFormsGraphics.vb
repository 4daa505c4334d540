' Windows Forms drawing helpers. One helper switches on flicker-reducing double buffering for a
' control. The other builds 16×16 color swatch icons, caches them in an ImageList keyed by the
' color's integer text, and returns the swatch's index.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Module modWinFormsGraphics

	Private Class NativeMethods
		<DllImport("user32.dll", EntryPoint:="SendMessageW")> _
		Friend Shared Function SendMessageW(<[In]()> ByVal hWnd As IntPtr, ByVal Msg As Integer, <MarshalAs(UnmanagedType.SysInt)> ByVal wParam As Integer, <MarshalAs(UnmanagedType.SysInt)> ByVal lParam As Integer) As <MarshalAs(UnmanagedType.SysInt)> Integer
		End Function
	End Class

	''' <summary>
	''' Sets double buffer for most win controls
	''' </summary>
	Friend Sub EnableDoubleBuffering(ctl As Control, enable As Boolean)
		Try
			' Tree views are buffered through their native extended style message instead of the
			' property, and that path only enables buffering, so a request to disable it does
			' nothing.
			If TypeOf ctl Is TreeView Then
				If enable Then
					Const TVM_SETEXTENDEDSTYLE As Integer = 4396
					Const TVS_EX_DOUBLEBUFFER As Integer = &H4
					NativeMethods.SendMessageW(ctl.Handle, TVM_SETEXTENDEDSTYLE, TVS_EX_DOUBLEBUFFER, TVS_EX_DOUBLEBUFFER)
				End If
				Return
			End If

			' DoubleBuffered is protected, so it is reached by reflection over non-public instance
			' members; any failure is swallowed and leaves the control unchanged.
			Const flags As System.Reflection.BindingFlags = System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic
			Dim mi As System.Reflection.PropertyInfo = ctl.GetType.GetProperty("DoubleBuffered", flags)
			If mi IsNot Nothing Then
				mi.SetValue(ctl, enable, Nothing)
			End If
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Load color image in image list
	''' </summary>
	Friend Function GetColorImageIndex(ByRef imageList As ImageList, ByRef iColor As Integer) As Integer
		' The integer key is converted to its decimal text for lookup; because iColor is ByRef,
		' the caller's variable comes back with full alpha when a new icon is made.
		GetColorImageIndex = imageList.Images.IndexOfKey(iColor)
		If GetColorImageIndex <> -1 Then
			Exit Function
		End If

		' Create icon
		iColor = iColor Or CInt(&HFF000000)	 ' Two's complement, we are setting the alpha channel to full
		Dim col = Color.FromArgb(iColor)
		Dim icon As Image = New Bitmap(16, 16, PixelFormat.Format32bppArgb)
		Using fillBrush = New SolidBrush(col)
			Using drawBrush = New Pen(Brushes.Gray)
				Using g As Graphics = Graphics.FromImage(icon)
					g.SmoothingMode = SmoothingMode.None
					g.FillRectangle(Brushes.Transparent, 0, 0, 16, 16)
					' The color fills the inner 11×11 square starting at (3,3), and four gray
					' lines one pixel outside it frame it with the corner pixels left open.
					g.FillRectangle(fillBrush, 3, 3, 11, 11)
					g.DrawLine(drawBrush, 3, 2, 13, 2)
					g.DrawLine(drawBrush, 14, 3, 14, 13)
					g.DrawLine(drawBrush, 3, 14, 13, 14)
					g.DrawLine(drawBrush, 2, 3, 2, 13)
					imageList.Images.Add(iColor, icon)
				End Using
			End Using
		End Using
		' Looked up again after adding, so the returned value is the new image's position.
		GetColorImageIndex = imageList.Images.IndexOfKey(iColor)
	End Function


End Module
