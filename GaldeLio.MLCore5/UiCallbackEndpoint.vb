Imports System.ServiceModel

''' <summary>
''' The UI's endpoint for the service's notifications (IUiCallbackEndpoint). One instance serves
''' every call, and each call only raises its event.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Reentrant, AutomaticSessionShutdown:=True, MaxItemsInObjectGraph:=2147483647)>
Friend Class UiCallbackEndpoint
    Implements IUiCallbackEndpoint

#Region "Events"
    ''' <summary>
    ''' Every event here takes ByVal parameters and returns nothing, so UI handlers cannot send a
    ''' value back to the service through these callbacks.
    ''' </summary>
    Public Event OnLogStateChanged(ByVal state As LogState)
    Public Event OnServiceStopping()
    Public Event OnNewMessage(ByVal strMessage As String)
    Public Event OnMetadataChanged(ByVal strMetadata As String)
    Public Event OnNewSegment(ByVal Path As String)
    ''' <summary>
    ''' Carries only the HardwareEventArgs. The timestamp that arrives paired with it in
    ''' HardwareEvents never reaches the handlers.
    ''' </summary>
    Public Event OnHardwareEvents(ByVal e As HardwareServiceCore5.HardwareEventArgs)
#End Region

    Friend Sub New()
    End Sub

    Public Sub LogStateChanged(state As LogState) Implements IUiCallbackEndpoint.LogStateChanged
        RaiseEvent OnLogStateChanged(state)
    End Sub

    Public Sub ServiceStopping() Implements IUiCallbackEndpoint.ServiceStopping
        RaiseEvent OnServiceStopping()
    End Sub

    Public Sub NewMessage(strMessage As String) Implements IUiCallbackEndpoint.NewMessage
        RaiseEvent OnNewMessage(strMessage)
    End Sub

    Public Sub MetadataChanged(strMetadata As String) Implements IUiCallbackEndpoint.MetadataChanged
        RaiseEvent OnMetadataChanged(strMetadata)
    End Sub

    Public Sub NewSegment(Path As String) Implements IUiCallbackEndpoint.NewSegment
        RaiseEvent OnNewSegment(Path)
    End Sub

    Public Sub HardwareEvents(e As GenericEventArgs(Of Tuple(Of DateTime, HardwareServiceCore5.HardwareEventArgs))) Implements IUiCallbackEndpoint.HardwareEvents
        ' Only Item2 of the incoming tuple is forwarded; the DateTime in Item1 is dropped. If e or
        ' its Data is Nothing, this line throws a NullReferenceException before any handler runs.
        RaiseEvent OnHardwareEvents(e.Data.Item2)
    End Sub

    Public Sub HardwareStates(e As List(Of CurrentHardwareState)) Implements IUiCallbackEndpoint.HardwareStates
    End Sub

End Class
