' Turns log-management, ping and licence service calls into events on one shared instance, which
' the host handles, passing the log id through where the call has one. Only CheckLicenseIsValid
' returns data: it builds a new LicenseFeatures, hands it to the OnCheckLicense handlers, then
' returns it to the caller.
Imports System.ServiceModel

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Reentrant, AutomaticSessionShutdown:=True, MaxItemsInObjectGraph:=2147483647)>
Friend Class ServiceEndpoint
    Implements IServiceEndpoint

#Region "Events"
    Public Event OnDeleteLog(ByVal LogId As Integer)
    Public Event OnLogSettingsChanged(ByVal LogId As Integer)
    Public Event OnNewLogCreated(ByVal LogId As Integer)
    Public Event OnPing()
    Public Event OnCheckLicense(ByVal LogId As Integer, ByVal features As LicenseFeatures)
#End Region

    Friend Sub New()
    End Sub

    Public Sub DeleteLog(ByVal LogId As Integer) Implements IServiceEndpoint.DeleteLog
        RaiseEvent OnDeleteLog(LogId)
    End Sub

    Public Sub LogSettingsChanged(ByVal LogId As Integer) Implements IServiceEndpoint.LogSettingsChanged
        RaiseEvent OnLogSettingsChanged(LogId)
    End Sub

    Public Sub NewLogCreated(ByVal LogId As Integer) Implements IServiceEndpoint.NewLogCreated
        RaiseEvent OnNewLogCreated(LogId)
    End Sub

    Public Sub Ping() Implements IServiceEndpoint.Ping
        RaiseEvent OnPing()
    End Sub

    Public Function CheckLicenseIsValid(ByVal LogId As Integer) As LicenseFeatures Implements IServiceEndpoint.CheckLicenseIsValid

        Dim features As New LicenseFeatures

        ' Handlers run synchronously before the return; with none attached, the caller gets
        ' LicenseFeatures exactly as its constructor left it.
        RaiseEvent OnCheckLicense(LogId, features)

        Return features


    End Function


End Class
