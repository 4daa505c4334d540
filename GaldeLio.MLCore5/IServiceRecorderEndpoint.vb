Imports System.Collections.Generic

Imports System.ServiceModel
Imports GaldeLio.HardwareServiceCore5


''' <summary>
''' Operational endpoints provided by the service process, for connection
''' by UI and/or recorder processes.
''' </summary>
<ServiceContract(SessionMode:=SessionMode.Required)>
Public Interface IServiceRecorderEndpoint

    ''' <summary>
    ''' Opens the session. All calls from one recorder share the same session until Disconnect.
    ''' </summary>
    <OperationContract(IsInitiating:=True)>
    Sub Connect()

    ''' <summary>
    ''' One-way, so the caller does not wait and receives no fault if the service fails.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub NewSegmentRecorded(Path As String)

    ''' <summary>
    ''' Hardware status message callback
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub RecorderEvent(dtDate As Date, Message As String)

    ''' <summary>
    ''' Callback for new metadata
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub MetadataChanged(Metadata As String)

    ''' <summary>
    ''' General hardware event callback
    ''' </summary>
    ''' <param name="dtDate">Time the event occured</param>
    ''' <param name="e">Event arguments</param>
    <OperationContract(IsOneWay:=True)>
    Sub HardwareEvents(dtDate As Date, e As HardwareEventArgs)

    ''' <summary>
    ''' Terminating: the session ends after this call, and further calls need a new channel.
    ''' </summary>
    <OperationContract(IsTerminating:=True)>
    Sub Disconnect()

    ''' <summary>
    ''' Pushes the whole state list in one message.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub HardwareStates(states As List(Of CurrentHardwareState))

End Interface
