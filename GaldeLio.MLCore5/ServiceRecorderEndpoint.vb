Imports System.ServiceModel
Imports GaldeLio.HardwareServiceCore5

''' <summary>
''' InstanceContextMode Single means one object serves every client, so handlers attached to it see
''' all calls; Reentrant allows one call at a time; the object-graph limit is Int32.MaxValue so
''' large state lists are accepted.
''' </summary>
<ServiceBehavior(ConcurrencyMode:=ConcurrencyMode.Reentrant, InstanceContextMode:=InstanceContextMode.Single, MaxItemsInObjectGraph:=2147483647, AutomaticSessionShutdown:=True)>
Friend Class ServiceRecorderEndpoint
    Implements IServiceRecorderEndpoint

    Event OnConnect()
    Event OnDisconnect()
    Event OnMetadataChanged(Metadata As String)
    Event OnNewSegmentRecorded(Path As String)
    Event OnRecorderEvent(dtDate As System.DateTime, Message As String)
    Event OnHardwareEvents(dtDate As Date, e As GaldeLio.HardwareServiceCore5.HardwareEventArgs)
    Event OnHardwareStates(states As List(Of CurrentHardwareState))

    Friend Sub New()

    End Sub

    Public Sub Connect() Implements IServiceRecorderEndpoint.Connect
        RaiseEvent OnConnect()
    End Sub

    Public Sub Disconnect() Implements IServiceRecorderEndpoint.Disconnect
        RaiseEvent OnDisconnect()
    End Sub
    Public Sub MetadataChanged(Metadata As String) Implements IServiceRecorderEndpoint.MetadataChanged
        RaiseEvent OnMetadataChanged(Metadata)
    End Sub

    Public Sub NewSegmentRecorded(Path As String) Implements IServiceRecorderEndpoint.NewSegmentRecorded
        RaiseEvent OnNewSegmentRecorded(Path)
    End Sub
    Public Sub RecorderEvent(dtDate As Date, Message As String) Implements IServiceRecorderEndpoint.RecorderEvent
        RaiseEvent OnrecorderEvent(dtDate, message)
    End Sub

    Public Sub HardwareEvents(dtDate As Date, e As HardwareEventArgs) Implements IServiceRecorderEndpoint.HardwareEvents
        RaiseEvent OnHardwareEvents(dtDate, e)
    End Sub

    Public Sub HardwareStates(states As List(Of CurrentHardwareState)) Implements IServiceRecorderEndpoint.HardwareStates
        RaiseEvent OnHardwareStates(states)
    End Sub

End Class
