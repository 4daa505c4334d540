Imports System.ServiceModel

''' <summary>
''' The service's endpoint for the UI (IServiceUiEndpoint). One instance serves every call; the
''' request-reply calls return what the handlers of their event left in its argument.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Reentrant, AutomaticSessionShutdown:=True, MaxItemsInObjectGraph:=2147483647)>
Friend Class ServiceUiEndpoint
    Implements IServiceUiEndpoint

#Region "Events"
    Public Event OnStartLog()
    Public Event OnStopLog(ByVal Username As String)
    Public Event OnDisableLog()
    Public Event OnLogSettingsChanged()
    ''' <summary>
    ''' The Get events pass their argument ByRef, so a handler may replace the whole
    ''' GenericEventArgs object, not just set its Data. The calling method returns Data from
    ''' whichever object the local variable holds once all handlers have run. With several handlers,
    ''' each sees what the previous one left, so the last writer decides.
    ''' </summary>
    Public Event OnGetLogState(ByRef e As GenericEventArgs(Of Integer))
    Public Event OnGetMetadata(ByRef e As GenericEventArgs(Of String))
    Public Event OnGetMessages(ByRef e As GenericEventArgs(Of List(Of String)))
    Public Event OnGetExtendedInfoNames(ByRef e As GenericEventArgs(Of List(Of String)))
    Public Event OnGetExtendedInfo(ByRef e As GenericEventArgs(Of List(Of Tuple(Of String, String))))
    Public Event OnPing(ByRef e As GenericEventArgs(Of Boolean))
#End Region

    Friend Sub New()
    End Sub

    Public Function Open() As Integer Implements IServiceUiEndpoint.Open
        Return 0
    End Function

    Public Sub Close() Implements IServiceUiEndpoint.Close
    End Sub

    Public Sub Connect() Implements IServiceUiEndpoint.Connect
    End Sub

    Public Sub Disconnect() Implements IServiceUiEndpoint.Disconnect
    End Sub

    Public Sub GetHardwareStates() Implements IServiceUiEndpoint.GetHardwareStates
    End Sub

    ''' <summary>
    ''' Each notification call raises its event and returns nothing. With no handler attached,
    ''' RaiseEvent does nothing, so the call has no effect.
    ''' </summary>
    Public Sub StartLog() Implements IServiceUiEndpoint.StartLog
        RaiseEvent OnStartLog()
    End Sub

    Public Sub StopLog(Username As String) Implements IServiceUiEndpoint.StopLog
        RaiseEvent OnStopLog(Username)
    End Sub

    Public Sub DisableLog() Implements IServiceUiEndpoint.DisableLog
        RaiseEvent OnDisableLog()
    End Sub

    Public Sub LogSettingsChanged() Implements IServiceUiEndpoint.LogSettingsChanged
        RaiseEvent OnLogSettingsChanged()
    End Sub

    Public Function GetLogState() As Integer Implements IServiceUiEndpoint.GetLogState
        ' Starts at LogState.Undefined, converted to Integer on return. A client gets that value
        ' whenever no handler sets Data.
        Dim e As New GenericEventArgs(Of Integer)(LogState.Undefined)
        RaiseEvent OnGetLogState(e)
        Return e.Data
    End Function

    Public Function GetMetadata() As String Implements IServiceUiEndpoint.GetMetadata
        ' Starts as an empty string rather than Nothing, so with no handler the client receives
        ' "".
        Dim e As New GenericEventArgs(Of String)("")
        RaiseEvent OnGetMetadata(e)
        Return e.Data
    End Function

    Public Function GetMessages() As List(Of String) Implements IServiceUiEndpoint.GetMessages
        ' A new list is built on every call so handlers can add to it directly. Nothing from one
        ' request carries into the next, and with no handler the client gets an empty list.
        Dim e As New GenericEventArgs(Of List(Of String))(New List(Of String))
        RaiseEvent OnGetMessages(e)
        Return e.Data
    End Function

    Public Function GetExtendedInfoNames() As List(Of String) Implements IServiceUiEndpoint.GetExtendedInfoNames
        ' Same pattern as GetMessages: a fresh empty list per call, filled by whichever handlers
        ' are attached.
        Dim e As New GenericEventArgs(Of List(Of String))(New List(Of String))
        RaiseEvent OnGetExtendedInfoNames(e)
        Return e.Data
    End Function

    Public Function GetExtendedInfo() As List(Of Tuple(Of String, String)) Implements IServiceUiEndpoint.GetExtendedInfo
        ' Each pair in the list is a two-string Tuple. The list starts empty, so with no handler
        ' the reply is an empty list, not Nothing.
        Dim e As New GenericEventArgs(Of List(Of Tuple(Of String, String)))(New List(Of Tuple(Of String, String)))
        RaiseEvent OnGetExtendedInfo(e)
        Return e.Data
    End Function

    ''' <summary>
    ''' False unless a handler reports that the log is running in this service.
    ''' </summary>
    Public Function Ping() As Boolean Implements IServiceUiEndpoint.Ping
        ' The default of False covers the case where no handler is attached, so a bare endpoint
        ' answers the ping with False.
        Dim e As New GenericEventArgs(Of Boolean)(False)
        RaiseEvent OnPing(e)
        Return e.Data
    End Function

End Class
