' Run-time-only stand-in for WPF's WindowsFormsIntegration under Mono, which has no WPF: only the
' host of 002's sign-in window, whose field 002's MixcloudPublisher holds, so that Mono can load that
' class. No behaviour: WPF doesn't run here.

Public Class WindowsFormsHost
    Inherits System.Windows.FrameworkElement
End Class
