Imports System.Collections.Generic
Imports System.ServiceModel

''' <summary>
''' Interface via which the UI instructs the service
''' </summary>
<ServiceContract(SessionMode:=SessionMode.Required, CallbackContract:=GetType(IUiCallbackEndpoint))>
Public Interface IServiceUiEndpoint

#Region "Operation Contracts"

    ' UI opens the connection
    <OperationContract(IsInitiating:=True)> Function Open() As Integer
    ' UI closes the connection
    <OperationContract(IsTerminating:=True, IsOneWay:=True)> Sub Close()


    ' UI connects to recorders, requests hardware status
    <OperationContract(IsOneWay:=True)> Sub Connect()
    ''' <summary>
    ''' Not terminating, so the session stays open after this call. Only Close ends it, so Connect
    ''' and Disconnect can follow each other within one session.
    ''' </summary>
    <OperationContract(IsOneWay:=True)> Sub Disconnect()


    ' UI requests that the Engine start recording
    <OperationContract(IsOneWay:=True)> Sub StartLog()

    ' UI requests that the Engine stop recording
    <OperationContract(IsOneWay:=True)> Sub StopLog(Username As String)

    ' UI instructs that logging should be disabled
    <OperationContract(IsOneWay:=True)> Sub DisableLog()

    ' UI requests current log state
    <OperationContract()> Function GetLogState() As Integer

    ' UI requests metadata - needed on reconnectng
    <OperationContract()> Function GetMetadata() As String

    ' UI notifies service that settings have changed
    <OperationContract(IsOneWay:=True)> Sub LogSettingsChanged()

    ' Gets messages
    <OperationContract()> Function GetMessages() As List(Of String)

    ' Gets extended information
    <OperationContract()> Function GetExtendedInfoNames() As List(Of String)
    ''' <summary>
    ''' Request-reply calls like this block the UI until the service answers or the channel times
    ''' out. The one-way calls in this contract return at once.
    ''' </summary>
    <OperationContract()> Function GetExtendedInfo() As List(Of Tuple(Of String, String))
    ' Test service accessibility
    <OperationContract()> Function Ping() As Boolean

    ' Hardware status
    <OperationContract(IsOneWay:=True)> Sub GetHardwareStates() ' Request hardware status messages

#End Region

End Interface
