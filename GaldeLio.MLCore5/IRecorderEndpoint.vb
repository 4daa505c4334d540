Imports System.ServiceModel


''' <summary>
''' Interface used to control the recorder process, message channel from service to
''' recorder process.
''' </summary>
<ServiceContract(SessionMode:=SessionMode.Required)>
Public Interface IRecorderEndpoint

    ''' <summary>
    ''' All calls are one-way, so the service gets no reply or fault back from the recorder.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub Shutdown()

    <OperationContract(IsOneWay:=True)>
    Sub Restart()

    <OperationContract(IsOneWay:=True)>
    Sub GetHardwareStates()

End Interface
