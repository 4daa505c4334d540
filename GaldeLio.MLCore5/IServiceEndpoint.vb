Imports System.ServiceModel

''' <summary>
''' Interface via which the service is notified of log changes
''' </summary>
<ServiceContract(SessionMode:=SessionMode.Required)>
Public Interface IServiceEndpoint

    <OperationContract(IsOneWay:=True)> Sub NewLogCreated(LogId As Integer)
    <OperationContract(IsOneWay:=True)> Sub DeleteLog(LogId As Integer)
    <OperationContract(IsOneWay:=True)> Sub LogSettingsChanged(LogId As Integer)
    <OperationContract(IsOneWay:=True)> Sub Ping()
    ''' <summary>
    ''' The only request-reply call here, so the caller blocks until the service answers. The other
    ''' calls return immediately.
    ''' </summary>
    <OperationContract()> Function CheckLicenseIsValid(LogId As Integer) As LicenseFeatures

End Interface
