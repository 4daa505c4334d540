' Run-time-only stand-in for WPF's PresentationCore under Mono, which has no WPF: only the type names
' that the fields and signatures of 001's frmMain, 002's MixcloudPublisher and MixcloudUpload, and
' 006's UIViewModel and TimeView (and of the classes they hold) need, so that Mono can load those
' classes. No behaviour: WPF doesn't run here.

Public Enum Visibility
    Visible
    Hidden
    Collapsed
End Enum

Public Class UIElement
    Inherits DependencyObject
End Class
