Imports System.Runtime.InteropServices
Imports System.Windows.Interop

''' <summary>
''' Places WPF windows over their owners and removes their control boxes.
''' </summary>
Friend Module HelperWpf

  Private Const GWL_STYLE As Integer = -16
  Private Const WS_SYSMENU As Integer = &H80000

  <DllImport("user32.dll", SetLastError:=True)>
  Private Function GetWindowLong(hWnd As IntPtr, nIndex As Integer) As Integer
  End Function

  <DllImport("user32.dll", SetLastError:=True)>
  Private Function SetWindowLong(hWnd As IntPtr, nIndex As Integer, dwNewLong As Integer) As Integer
  End Function

  ''' <summary>
  ''' Centres the window over the element's window, or over the element itself when it is a
  ''' window. With no element the window keeps its own start position.
  ''' </summary>
  Public Sub CenterOverElement(window As Window, element As FrameworkElement)
    If element Is Nothing Then Exit Sub
    Dim owner As Window = TryCast(element, Window)
    If owner Is Nothing Then owner = Window.GetWindow(element)
    If owner IsNot Nothing AndAlso owner IsNot window Then
      window.Owner = owner
      window.WindowStartupLocation = WindowStartupLocation.CenterOwner
    Else
      Dim topLeft = element.PointToScreen(New System.Windows.Point(0, 0))
      CenterOverRect(window, topLeft.X, topLeft.Y, element.ActualWidth, element.ActualHeight)
    End If
  End Sub

  ''' <summary>
  ''' Centres the window over a rectangle in screen coordinates, such as a Windows Forms owner's
  ''' bounds.
  ''' </summary>
  Public Sub CenterOverRect(window As Window, x As Double, y As Double, width As Double, height As Double)
    window.WindowStartupLocation = WindowStartupLocation.Manual
    Dim w = If(Double.IsNaN(window.Width), window.ActualWidth, window.Width)
    Dim h = If(Double.IsNaN(window.Height), window.ActualHeight, window.Height)
    window.Left = x + (width - w) / 2
    window.Top = y + (height - h) / 2
  End Sub

  ''' <summary>
  ''' Removes the system menu, and with it the minimise, maximise and close boxes.
  ''' </summary>
  Public Sub RemoveWindowControlBoxes(window As Window)
    Dim hWnd = New WindowInteropHelper(window).Handle
    If hWnd = IntPtr.Zero Then Exit Sub
    SetWindowLong(hWnd, GWL_STYLE, GetWindowLong(hWnd, GWL_STYLE) And Not WS_SYSMENU)
  End Sub

End Module
