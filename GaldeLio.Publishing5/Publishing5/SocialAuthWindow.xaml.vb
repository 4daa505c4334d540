' Hosts a CefSharp WinForms browser inside a WPF window through a WindowsFormsHost placed in row 1
' of MainGrid, creating both on first load or first navigation. Frame load starts are re-raised as
' the window's own Navigating event, so callers can follow where the browser goes. Closing tears
' the host and browser down only if they were ever created.
Imports CefSharp
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms.Integration
Imports CefSharp.WinForms

Namespace Publishing5
Partial Public Class SocialAuthWindow
	Implements INotifyPropertyChanged

#Region "Notify Changed stuff"

	Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
	Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
	End Sub

#End Region


	Public Event Navigating(sender As Object, e As FrameLoadStartEventArgs)
	Private WithEvents _browser As ChromiumWebBrowser
	Private _ViewModel As SocialAuthWindowViewModel
	Private _winFormsHost As WindowsFormsHost

	Public Sub New()

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.

	End Sub

	Public Property ViewModel As SocialAuthWindowViewModel
		Get
			Return _ViewModel
		End Get
		Set(value As SocialAuthWindowViewModel)
			' When no view model is held yet, any value, even Nothing, is stored and the change is
			' raised.
			If _ViewModel Is Nothing OrElse _ViewModel.Equals(value) = False Then
				_ViewModel = value
				NotifyPropertyChanged(NameOf(ViewModel))
			End If
		End Set
	End Property

	Public ReadOnly Property Browser As ChromiumWebBrowser
		Get
			Return _browser
		End Get

	End Property

	''' <summary>
	''' Loads the specified Url in the browser control.
	''' </summary>
	''' <param name="url">Url.</param>
	Public Sub Navigate(url As Uri)
		' Builds the browser on demand, so Navigate works even when called before the window has
		' loaded.
		InitialiseBrowser()
		_browser.Load(url.ToString())
	End Sub

	Private Sub MainWebBrowser_FrameLoadStart(sender As Object, e As FrameLoadStartEventArgs) Handles _browser.FrameLoadStart
		RaiseEvent Navigating(Me, e)
	End Sub

	Private Sub SocialAuthWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing

		If _winFormsHost IsNot Nothing Then

			' The child is detached before the host is disposed, and after that the browser is
			' force-closed and disposed.
			If _winFormsHost IsNot Nothing Then
				_winFormsHost.Child = Nothing
				_winFormsHost.Dispose()
				_winFormsHost = Nothing
			End If

			If _browser IsNot Nothing Then
				_browser?.GetBrowser().CloseBrowser(True)
			End If

			_browser?.Dispose()
		End If

	End Sub

	Private Sub ThisSocialAuthWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles ThisSocialAuthWindow.Loaded
		' Sets the WPF language from the thread culture, because XAML otherwise formats bound
		' values as en-US.
		Me.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)

		If Me.Owner IsNot Nothing Then
			Me.Icon = Me.Owner.Icon
		End If

		InitialiseBrowser()
	End Sub

	Public Sub InitialiseBrowser()
		' The null check keeps Loaded and Navigate from building a second browser and host when
		' both call this.
		If _browser Is Nothing Then
			_browser = New ChromiumWebBrowser("about:blank")
			_winFormsHost = New WindowsFormsHost()
			Grid.SetRow(_winFormsHost, 1)
			_winFormsHost.HorizontalAlignment = HorizontalAlignment.Stretch
			_winFormsHost.VerticalAlignment = VerticalAlignment.Stretch
			_winFormsHost.Margin = New Thickness(3)
			_browser.Dock = Forms.DockStyle.Fill

			MainGrid.Children.Add(_winFormsHost)

			_winFormsHost.Child = _browser
		End If
	End Sub

End Class
End Namespace
