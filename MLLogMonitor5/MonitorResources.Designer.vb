Option Strict On
Option Explicit On

Namespace My.Resources

  'The monitor's own images (MonitorResources.resx): LoggingMonitor is drawn by the notification window.
  <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
   Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
  Friend Module MonitorResources

    Private resourceMan As Global.System.Resources.ResourceManager

    Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
      Get
        If Object.ReferenceEquals(resourceMan, Nothing) Then
          resourceMan = New Global.System.Resources.ResourceManager("GaldeLio.MonitorResources", GetType(MonitorResources).Assembly)
        End If
        Return resourceMan
      End Get
    End Property

    Friend ReadOnly Property LoggingMonitor() As System.Drawing.Bitmap
      Get
        Return CType(ResourceManager.GetObject("LoggingMonitor"), System.Drawing.Bitmap)
      End Get
    End Property
  End Module
End Namespace
