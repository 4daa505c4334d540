' Turns incoming restart, shutdown and hardware-state service calls into parameterless events
' raised on one shared instance, which serves every caller under the Single instance mode.
Imports System.ServiceModel

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Reentrant, AutomaticSessionShutdown:=True, MaxItemsInObjectGraph:=2147483647)>
Friend Class RecorderEndpoint
    Implements IRecorderEndpoint

#Region "Events"
    Public Event OnRestart()
    Public Event OnShutdown()
    Public Event OnGetHardwareStates()
#End Region

    Friend Sub New()
    End Sub

    Public Sub Restart() Implements IRecorderEndpoint.Restart
        RaiseEvent OnRestart()
    End Sub

    Public Sub Shutdown() Implements IRecorderEndpoint.Shutdown
        RaiseEvent OnShutdown()
    End Sub

    Public Sub GetHardwareStates() Implements IRecorderEndpoint.GetHardwareStates
        ' Handlers run synchronously inside the service call, and the call returns no data to the
        ' caller.
        RaiseEvent OnGetHardwareStates()
        Return
    End Sub

End Class
