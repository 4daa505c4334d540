' Run-time-only stand-in for WPF's PresentationFramework under Mono, which has no WPF: only the type
' names that the fields and signatures of 002's MixcloudPublisher and MixcloudUpload (which 001's
' frmMain holds) need: FrameworkElement, and the sign-in window's base and grid. So Mono can load
' those classes. No behaviour: WPF doesn't run here.

Public Class FrameworkElement
    Inherits UIElement
End Class

Public Class Window
    Inherits FrameworkElement
End Class

Namespace Controls

    Public Class Grid
        Inherits FrameworkElement
    End Class

End Namespace
