' Run-time-only stand-in for WPF's PresentationFramework under Mono, which has no WPF: only the type
' names that the fields and signatures of 002's MixcloudPublisher and MixcloudUpload (which 001's
' frmMain holds) need: FrameworkElement, and the sign-in window's base and grid. So Mono can load
' those classes. No behaviour: WPF doesn't run here.

Public Class FrameworkElement
    Inherits UIElement
End Class

Public Class Window
    Inherits FrameworkElement

    ' Members that 002's MixcloudPublisher.CheckIsAuthorisedAsync names: Mono compiles a method
    ' whole, so they must exist for its token check to run. Showing a window fails.
    Public Property Owner As Window

    Public Shared Function GetWindow(dependencyObject As DependencyObject) As Window
        Return Nothing
    End Function

    Public Function ShowDialog() As Boolean?
        Throw New PlatformNotSupportedException("WPF windows don't run under Mono.")
    End Function
End Class

Namespace Controls

    Public Class Grid
        Inherits FrameworkElement
    End Class

End Namespace
