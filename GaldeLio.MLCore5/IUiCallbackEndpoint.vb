Imports System.Collections.Generic
Imports System.ServiceModel



''' <summary>
''' Interface via which the service provides callbacks to the UI
''' </summary>
<ServiceContract(SessionMode:=SessionMode.Required)>
Public Interface IUiCallbackEndpoint

#Region "Operation Contracts"

    ' State transitions, to be replicated in UI DB
    <OperationContract(IsOneWay:=True)> Sub LogStateChanged(state As LogState)
    ''' <summary>
    ''' Callbacks are one-way, so the service does not wait for the UI to handle them.
    ''' </summary>
    <OperationContract(IsOneWay:=True)> Sub ServiceStopping()
    ' New message
    <OperationContract(IsOneWay:=True)> Sub NewMessage(strMessage As String)
    ' Metadata changed
    <OperationContract(IsOneWay:=True)> Sub MetadataChanged(strMetadata As String)
    ' Manual split event callback
    <OperationContract(IsOneWay:=True)> Sub NewSegment(Path As String)
    ' Hardware event
    <OperationContract(IsOneWay:=True)> Sub HardwareEvents(e As GenericEventArgs(Of Tuple(Of DateTime, HardwareServiceCore5.HardwareEventArgs)))
    ' Hardware states
    <OperationContract(IsOneWay:=True)> Sub HardwareStates(e As List(Of CurrentHardwareState))
#End Region

End Interface
