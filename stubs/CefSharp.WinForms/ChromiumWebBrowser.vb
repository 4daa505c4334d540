' Stand-in for CefSharp.WinForms (the embedded Chromium browser; not served here). A plain browser
' stand-in: it renders no page, shows the address it was asked to load and raises FrameLoadStart
' for each address, which is all that 002's sign-in window listens to.
Imports System.Windows.Forms

''' <summary>
''' The address of a frame that starts loading.
''' </summary>
Public Class FrameLoadStartEventArgs
    Inherits EventArgs

    Public Sub New(url As String)
        Me.Url = url
    End Sub

    Public ReadOnly Property Url As String

End Class

''' <summary>
''' The browser behind a browser control.
''' </summary>
Public Interface IBrowser
    Sub CloseBrowser(forceClose As Boolean)
End Interface

Namespace WinForms

    ''' <summary>
    ''' The browser control. Addresses are loaded once the control's window exists: the last one
    ''' asked for before then, and each one after.
    ''' </summary>
    Public Class ChromiumWebBrowser
        Inherits Control
        Implements IBrowser

        Public Event FrameLoadStart As EventHandler(Of FrameLoadStartEventArgs)

        Private ReadOnly _addressLabel As New Label With {.Dock = DockStyle.Top, .AutoSize = False}
        Private _closed As Boolean

        Public Sub New(address As String)
            Me.Address = address
            Controls.Add(_addressLabel)
        End Sub

        Public Property Address As String

        Public Sub Load(url As String)
            Address = url
            If IsHandleCreated Then LoadAddress()
        End Sub

        Private Sub LoadAddress()
            If _closed OrElse String.IsNullOrEmpty(Address) Then Return
            _addressLabel.Text = Address
            RaiseEvent FrameLoadStart(Me, New FrameLoadStartEventArgs(Address))
        End Sub

        Public Function GetBrowser() As IBrowser
            Return Me
        End Function

        ''' <summary>
        ''' After this the control loads nothing more.
        ''' </summary>
        Private Sub CloseBrowser(forceClose As Boolean) Implements IBrowser.CloseBrowser
            _closed = True
        End Sub

        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            LoadAddress()
        End Sub

    End Class

End Namespace
