' Sets up and tears down named-pipe WCF links between runtime, recorder and UI roles, and
' republishes incoming service calls as events of this one object. Each Open method hosts a single
' service instance held in a WithEvents field, so that instance's events reach the private
' handlers below, which re-raise them under RuntimeRecorder_, RuntimeUI_, RuntimeGlobal_,
' Recorder_ or UI_ names. The client getters build per-log or global pipe addresses and hand out
' proxies through the shared GetServiceClient, keeping one ChannelFactory field per client kind.
' The Close methods abort one host each, while Dispose closes all five hosts and four factories,
' falling back to Abort.
Imports System.ServiceModel

Public Class CommsManager
	Implements IDisposable

	''' <summary>
	''' Because these are WithEvents, assigning a new instance in an Open method moves the Handles
	''' bindings below to that instance automatically; the service object itself, not WCF-created
	''' copies, must raise the events for the handlers to see them.
	''' </summary>
	Private WithEvents mclsServiceRecorderEndpoint As ServiceRecorderEndpoint
	Private WithEvents mclsRecorderEndpoint As RecorderEndpoint
	Private WithEvents mclsServiceEndpoint As ServiceEndpoint
	Private WithEvents mclsServiceUiEndpoint As ServiceUiEndpoint
	Private WithEvents mclsUiCallbackEndpoint As UiCallbackEndpoint

	''' <summary>
	''' Hosts stay Nothing until the matching Open method runs; an assigned host is kept even if its
	''' Open call failed, and the Close methods and Dispose act on whatever is stored here.
	''' </summary>
	Private mclsHostRuntimeUIServer As ServiceHost
	Private mclsHostRuntimeRecorderServer As ServiceHost
	Private mclsHostRuntimeGlobalServer As ServiceHost
	Private mclsHostRecorderServer As ServiceHost
	Private mclsHostUIServer As ServiceHost

	''' <summary>
	''' One factory per client kind; each getter call aborts and replaces the factory it owns, so
	''' only the most recent factory of each kind is kept for Dispose.
	''' </summary>
	Private mRecorderToRuntimeChannelFactory As ChannelFactory(Of IServiceRecorderEndpoint)
	Private mUIToRuntimeChannelFactory As ChannelFactory(Of IServiceUiEndpoint)
	Private mRuntimeToRecorderChannelFactory As ChannelFactory(Of IRecorderEndpoint)
	Private mUIToRuntimeGlobalChannelFactory As ChannelFactory(Of IServiceEndpoint)

	''' <summary>
	''' Set to the address passed to the matching Open method only after the host opened
	''' successfully; otherwise they stay empty.
	''' </summary>
	Private mRuntimeUIEndpointName As String = ""
	Private mRuntimeRecorderEndpointName As String = ""
	Private mRuntimeGlobalEndpointName As String = ""

	Private mUIEndpointName As String = ""
	Private mRecorderEndpointName As String = ""

	''' <summary>
	''' Shared builder for every outgoing proxy: it makes a fresh binding and address, discards the
	''' caller's previous factory, then creates a new factory and channel into the ByRef arguments.
	''' Returns True only when both creations succeed, and then client holds the proxy; on failure
	''' client is set to Nothing.
	''' </summary>
	Private Function GetServiceClient(Of T)(ByRef endpointName As String, ByRef channelfactory As ChannelFactory(Of T), ByRef client As T) As Boolean
		___BRDebug.EnterMethod(DebugMode.Verbose, "endpoint=" & endpointName)
		Dim binding As NetNamedPipeBinding
		Dim serviceAddress As EndpointAddress

		' Transport security on a named pipe uses Windows credentials over the local pipe; the
		' peer host, opened with AddDefaultEndpoints on a net.pipe address, gets a default
		' NetNamedPipeBinding, which is expected to match these settings.
		binding = New NetNamedPipeBinding(NetNamedPipeSecurityMode.Transport)
		' Maximum send and receive timeouts keep long calls and idle sessions from being cut off,
		' while the 5-second open and close limits make an absent or stuck peer fail quickly.
		binding.SendTimeout = TimeSpan.MaxValue
		binding.ReceiveTimeout = TimeSpan.MaxValue
		binding.CloseTimeout = TimeSpan.FromSeconds(5)
		binding.OpenTimeout = TimeSpan.FromSeconds(5)
		' WCF requires MaxBufferSize to equal MaxReceivedMessageSize in buffered transfer mode;
		' CInt is needed because the first is an Integer and the second a Long, and both are set
		' to 2 megabytes as ByteValues.Megabytes computes it.
		binding.MaxBufferSize = CInt(ByteValues.Megabytes(2))
		binding.MaxReceivedMessageSize = ByteValues.Megabytes(2)

		' New Uri sits outside the Try, so a malformed endpoint name throws to the caller instead
		' of returning False, and ExitMethod is not logged.
		serviceAddress = New EndpointAddress(New Uri(endpointName))

		' The previous factory is aborted and disposed before the field is overwritten. On the
		' first call the field is Nothing, so Abort throws inside CloseCommunicationObject, which
		' returns False, a result ignored here.
		CloseCommunicationObject(channelfactory)

		Try
			channelfactory = New ChannelFactory(Of T)(binding, serviceAddress)
			' CreateChannel only builds the proxy; the pipe opens on the first call through it, so
			' True does not prove the server is listening, and an absent server shows up then,
			' within the 5-second open timeout.
			client = channelfactory.CreateChannel()
			GetServiceClient = True
		Catch ex As Exception
			client = Nothing
			___BRDebug.Append("Exception in GetServiceClient: " & ex.Message, DebugMode.Normal, DebugIndent.None)
			GetServiceClient = False
		End Try

		___BRDebug.ExitMethod(DebugMode.Normal)
	End Function

	Public Function GetUIToRuntimeClient(ByRef LogId As Integer, ByRef client As IServiceUiEndpoint) As Boolean
		' The address is per log: LogId 7 gives a path ending RuntimeUI_7, which must equal the
		' address the runtime passed to OpenRuntimeUIServer for that log. LogId is ByRef but left
		' unchanged.
		Dim endpointName As String = "net.pipe://127.0.0.1/MyriadLogging5Comms/RuntimeUI_" & LogId
		Return GetServiceClient(Of IServiceUiEndpoint)(endpointName, mUIToRuntimeChannelFactory, client)
	End Function

	Public Function GetRecorderToRuntimeClient(ByRef LogId As Integer, ByRef client As IServiceRecorderEndpoint) As Boolean
		' Same pattern with the RuntimeRecorder_ prefix, e.g. LogId 3 ends in RuntimeRecorder_3,
		' matching the host opened by OpenRuntimeRecorderServer.
		Dim endpointName As String = "net.pipe://127.0.0.1/MyriadLogging5Comms/RuntimeRecorder_" & LogId
		Return GetServiceClient(Of IServiceRecorderEndpoint)(endpointName, mRecorderToRuntimeChannelFactory, client)
	End Function

	Public Function GetRuntimeToRecorderClient(ByRef LogId As Integer, ByRef client As IRecorderEndpoint) As Boolean
		' The Recorder_ prefix with the log id addresses the host opened by OpenRecorderServer in
		' the recorder for that log.
		Dim endpointName As String = "net.pipe://127.0.0.1/MyriadLogging5Comms/Recorder_" & LogId
		Return GetServiceClient(Of IRecorderEndpoint)(endpointName, mRuntimeToRecorderChannelFactory, client)
	End Function

	Public Function GetGlobalClient(ByRef client As IServiceEndpoint) As Boolean
		' The only address without a log id, so every caller reaches the one RuntimeGlobal host.
		Dim endpointName As String = "net.pipe://127.0.0.1/MyriadLogging5Comms/RuntimeGlobal"
		Return GetServiceClient(Of IServiceEndpoint)(endpointName, mUIToRuntimeGlobalChannelFactory, client)
	End Function

	''' <summary>
	''' Uses Abort rather than Close, so the object is torn down at once without a graceful
	''' handshake. Returns False when Abort throws, including when obj is Nothing; the Finally still
	''' runs, and the null-conditional skips Dispose for Nothing.
	''' </summary>
	Private Function CloseCommunicationObject(ByRef obj As ICommunicationObject) As Boolean
		Try
			obj.Abort()
			Return True
		Catch ex As Exception
			Return False
		Finally
			' ServiceHost and ChannelFactory implement IDisposable explicitly, so a cast is needed
			' before Dispose can be called.
			TryCast(obj, IDisposable)?.Dispose()
		End Try
	End Function


	''' <summary>
	''' Each Close method aborts the stored host but leaves the field assigned, so Dispose later
	''' still visits it.
	''' </summary>
	Public Function CloseRuntimeUIServer() As Boolean
		Return CloseCommunicationObject(mclsHostRuntimeUIServer)
	End Function

	Public Function CloseUIServer() As Boolean
		Return CloseCommunicationObject(mclsHostUIServer)
	End Function

	Public Function CloseRecorderServer() As Boolean
		Return CloseCommunicationObject(mclsHostRecorderServer)
	End Function

	Public Function CloseRuntimeGlobalServer() As Boolean
		Return CloseCommunicationObject(mclsHostRuntimeGlobalServer)
	End Function

	Public Function CloseRuntimeRecorderServer() As Boolean
		Return CloseCommunicationObject(mclsHostRuntimeRecorderServer)
	End Function

	''' <summary>
	''' Each Open method follows the same order: create the service instance, host that exact
	''' instance at the given address, add default endpoints for its contracts, open, then record
	''' the name. Hosting an instance requires the service class to use single-instance context
	''' mode, or Open throws. Any exception, including a malformed address, returns False and leaves
	''' the name field unchanged.
	''' </summary>
	Public Function OpenRuntimeRecorderServer(ByRef EndpointName As String) As Boolean
		Try
			mclsServiceRecorderEndpoint = New ServiceRecorderEndpoint()
			Dim uriAddress As Uri() = {New Uri(EndpointName)}
			mclsHostRuntimeRecorderServer = New ServiceHost(mclsServiceRecorderEndpoint, uriAddress)
			' AddDefaultEndpoints adds an endpoint for each implemented contract using the default
			' binding for the address scheme, so a net.pipe address gets a NetNamedPipeBinding
			' endpoint.
			mclsHostRuntimeRecorderServer.AddDefaultEndpoints()
			mclsHostRuntimeRecorderServer.Open()
			mRuntimeRecorderEndpointName = EndpointName
			Return True
		Catch ex As Exception
			Return False
		End Try

	End Function

	Public Function OpenRecorderServer(ByRef EndpointName As String) As Boolean
		Try
			mclsRecorderEndpoint = New RecorderEndpoint()
			Dim uriAddress As Uri() = {New Uri(EndpointName)}
			mclsHostRecorderServer = New ServiceHost(mclsRecorderEndpoint, uriAddress)
			mclsHostRecorderServer.AddDefaultEndpoints()
			mclsHostRecorderServer.Open()
			mRecorderEndpointName = EndpointName
			Return True
		Catch ex As Exception
			Return False
		End Try

	End Function

	Public Function OpenRuntimeGlobalServer(ByRef EndpointName As String) As Boolean
		Try
			mclsServiceEndpoint = New ServiceEndpoint()
			Dim uriAddress As Uri() = {New Uri(EndpointName)}
			mclsHostRuntimeGlobalServer = New ServiceHost(mclsServiceEndpoint, uriAddress)
			mclsHostRuntimeGlobalServer.AddDefaultEndpoints()
			mclsHostRuntimeGlobalServer.Open()
			mRuntimeGlobalEndpointName = EndpointName
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	Public Function OpenRuntimeUIServer(ByRef EndpointName As String) As Boolean
		Try
			mclsServiceUiEndpoint = New ServiceUiEndpoint()
			Dim uriAddress As Uri() = {New Uri(EndpointName)}
			mclsHostRuntimeUIServer = New ServiceHost(mclsServiceUiEndpoint, uriAddress)
			mclsHostRuntimeUIServer.AddDefaultEndpoints()
			mclsHostRuntimeUIServer.Open()
			mRuntimeUIEndpointName = EndpointName
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	Public Function OpenUIServer(ByRef EndpointName As String) As Boolean
		Try
			mclsUiCallbackEndpoint = New UiCallbackEndpoint()
			Dim uriAddress As Uri() = {New Uri(EndpointName)}
			mclsHostUIServer = New ServiceHost(mclsUiCallbackEndpoint, uriAddress)
			mclsHostUIServer.AddDefaultEndpoints()
			mclsHostUIServer.Open()
			mUIEndpointName = EndpointName
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	Public Shadows Event RuntimeRecorder_OnConnect(Sender As Object, e As EventArgs)
	Private Sub mclsRuntimeRecorderServer_OnConnect() Handles mclsServiceRecorderEndpoint.OnConnect
		RaiseEvent RuntimeRecorder_OnConnect(Me, EventArgs.Empty)
	End Sub

	Public Shadows Event RuntimeRecorder_OnDisconnect(Sender As Object, e As EventArgs)
	Private Sub mclsRuntimeRecorderServer_OnDisconnect() Handles mclsServiceRecorderEndpoint.OnDisconnect
		RaiseEvent RuntimeRecorder_OnDisconnect(Me, EventArgs.Empty)
	End Sub

	Public Shadows Event RuntimeRecorder_OnNewSegmentRecorded(Sender As Object, e As GenericEventArgs(Of String))
	Private Sub mclsRuntimeRecorderServer_OnNewSegmentRecorded(Path As String) Handles mclsServiceRecorderEndpoint.OnNewSegmentRecorded
		RaiseEvent RuntimeRecorder_OnNewSegmentRecorded(Me, New GenericEventArgs(Of String)(Path))
	End Sub

	Public Shadows Event RuntimeRecorder_OnRecorderEvent(Sender As Object, e As GenericEventArgs(Of Tuple(Of Date, String)))
	Private Sub mclsRuntimeRecorderServer_OnRecorderEvent(dtDate As Date, ByVal Message As String) Handles mclsServiceRecorderEndpoint.OnRecorderEvent
		RaiseEvent RuntimeRecorder_OnRecorderEvent(Me, New GenericEventArgs(Of Tuple(Of Date, String))(New Tuple(Of Date, String)(dtDate, Message)))
	End Sub

	Public Shadows Event RuntimeRecorder_OnMetadataChanged(Sender As Object, e As GenericEventArgs(Of String))
	Private Sub mclsRuntimeRecorderServer_OnMetadataChanged(Metadata As String) Handles mclsServiceRecorderEndpoint.OnMetadataChanged
		RaiseEvent RuntimeRecorder_OnMetadataChanged(Me, New GenericEventArgs(Of String)(Metadata))
	End Sub

	Public Shadows Event RuntimeRecorder_OnHardwareEvents(Sender As Object, e As GenericEventArgs(Of Tuple(Of Date, GaldeLio.HardwareServiceCore5.HardwareEventArgs)))
	Private Sub mclsRuntimeRecorderServer_OnHardwareEvents(dtDate As Date, e As GaldeLio.HardwareServiceCore5.HardwareEventArgs) Handles mclsServiceRecorderEndpoint.OnHardwareEvents
		RaiseEvent RuntimeRecorder_OnHardwareEvents(Me, New GenericEventArgs(Of Tuple(Of Date, GaldeLio.HardwareServiceCore5.HardwareEventArgs))(New Tuple(Of Date, GaldeLio.HardwareServiceCore5.HardwareEventArgs)(dtDate, e)))
	End Sub

	Public Shadows Event RuntimeRecorder_OnHardwareStates(Sender As Object, e As List(Of CurrentHardwareState))
	Private Sub mclsServiceRecorderEndpoint_OnHardwareStates(states As List(Of CurrentHardwareState)) Handles mclsServiceRecorderEndpoint.OnHardwareStates
		RaiseEvent RuntimeRecorder_OnHardwareStates(Me, states)
	End Sub


	''' <summary>
	''' Events declared with ByRef e are queries: the endpoint's argument object is passed straight
	''' through, so whatever a subscriber sets on it is what the endpoint sees after RaiseEvent
	''' returns.
	''' </summary>
	Public Shadows Event RuntimeUI_OnGetExtendedInfo(Sender As Object, ByRef e As GenericEventArgs(Of List(Of Tuple(Of String, String))))
	Public Shadows Event RuntimeUI_OnGetExtendedInfoNames(Sender As Object, ByRef e As GenericEventArgs(Of List(Of String)))
	Public Shadows Event RuntimeUI_OnGetLogState(Sender As Object, ByRef e As GenericEventArgs(Of Integer))
	Public Shadows Event RuntimeUI_OnGetMessages(Sender As Object, ByRef e As GenericEventArgs(Of List(Of String)))
	Public Shadows Event RuntimeUI_OnGetMetadata(Sender As Object, ByRef e As GenericEventArgs(Of String))
	Public Shadows Event RuntimeUI_OnLogSettingsChanged(Sender As Object, e As EventArgs)

	Public Shadows Event RuntimeUI_OnStartLog(Sender As Object, e As EventArgs)
	Public Shadows Event RuntimeUI_OnStopLog(Sender As Object, e As EventArgs)

	''' <summary>
	''' Set log state to DISABLED
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Public Shadows Event RuntimeUI_OnDisableLog(Sender As Object, e As EventArgs)

	''' <summary>
	''' runtime checks that the log is running in our service
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e">true if the log is running</param>
	''' <remarks></remarks>
	Public Shadows Event RuntimeUI_OnPing(Sender As Object, ByRef e As GenericEventArgs(Of Boolean))

	Public Shadows Event Recorder_OnRestart(Sender As Object, e As EventArgs)
	Public Shadows Event Recorder_OnShutdown(Sender As Object, e As EventArgs)
	Public Shadows Event Recorder_OnGetHardwareStates(Sender As Object, e As EventArgs)

	Public Shadows Event RuntimeGlobal_OnDeleteLog(Sender As Object, e As GenericEventArgs(Of Integer))
	Public Shadows Event RuntimeGlobal_OnLogSettingsChanged(Sender As Object, e As GenericEventArgs(Of Integer))

	Public Shadows Event RuntimeGlobal_OnNewLogCreated(Sender As Object, e As GenericEventArgs(Of Integer))
	''' <summary>
	''' Unlike RuntimeUI_OnPing, this ping is raised from a parameterless endpoint event with a new
	''' argument starting at False, and nothing from it is handed back to the endpoint.
	''' </summary>
	Public Shadows Event RuntimeGlobal_OnPing(Sender As Object, ByRef e As GenericEventArgs(Of Boolean))

	''' <summary>
	''' Runtime raises this event after spawning the recorder.
	'''	The UI verifies the license and if everything is fine, we proceed
	'''	If not, we kill the recorder.
	''' </summary>
	''' <param name="LogId"></param>
	''' <param name="lf">The result of the license check</param>
	''' <remarks></remarks>
	Public Shadows Event RuntimeGlobal_OnCheckLicense(Sender As Object, e As GenericEventArgs(Of Tuple(Of Integer, LicenseFeatures)))

	''' <summary>
	''' Packs the log id and license features into one tuple so subscribers receive the standard
	''' sender plus single argument shape.
	''' </summary>
	Private Sub mmclsServiceEndpoint_OnCheckLicense(LogId As Integer, lf As LicenseFeatures) Handles mclsServiceEndpoint.OnCheckLicense
		RaiseEvent RuntimeGlobal_OnCheckLicense(Me, New GenericEventArgs(Of Tuple(Of Integer, LicenseFeatures))(New Tuple(Of Integer, LicenseFeatures)(LogId, lf)))
	End Sub


	''' <summary>
	''' Takes no sender, unlike the other UI_ events, and passes the hardware arguments through
	''' unchanged.
	''' </summary>
	Public Shadows Event UI_OnHardwareEvents(e As GaldeLio.HardwareServiceCore5.HardwareEventArgs)
	Public Shadows Event UI_OnLogStarted(Sender As Object, e As EventArgs)
	Public Shadows Event UI_OnLogStopped(Sender As Object, e As EventArgs)

	''' <summary>
	''' The Logstate was changed (due to a Start/Stop event)
	''' </summary>
	''' <param name="state"></param>
	Public Shadows Event UI_LogStateChanged(state As LogState)

	''' <summary>
	''' The recorder informed us about new Metadata
	''' (This value did not necessarily change!)
	''' Therefore MyriadRadioRuntime.Metadata does not necessarily contain
	''' the latest value
	''' </summary>
	''' <remarks></remarks>
	Public Shadows Event UI_OnMetadataChanged(Sender As Object, e As GenericEventArgs(Of String))
	Public Shadows Event UI_OnNewMessage(Sender As Object, e As GenericEventArgs(Of String))
	Public Shadows Event UI_OnNewSegment(Sender As Object, e As GenericEventArgs(Of String))

	Private Sub mclsServiceEndpoint_OnDeleteLog(LogId As Integer) Handles mclsServiceEndpoint.OnDeleteLog
		RaiseEvent RuntimeGlobal_OnDeleteLog(Me, New GenericEventArgs(Of Integer)(LogId))
	End Sub

	Private Sub mclsServiceEndpoint_OnLogSettingsChanged(LogId As Integer) Handles mclsServiceEndpoint.OnLogSettingsChanged
		RaiseEvent RuntimeGlobal_OnLogSettingsChanged(Me, New GenericEventArgs(Of Integer)(LogId))
	End Sub

	Private Sub mclsServiceEndpoint_OnNewLogCreated(LogId As Integer) Handles mclsServiceEndpoint.OnNewLogCreated
		RaiseEvent RuntimeGlobal_OnNewLogCreated(Me, New GenericEventArgs(Of Integer)(LogId))
	End Sub

	Private Sub mclsServiceEndpoint_OnPing() Handles mclsServiceEndpoint.OnPing
		' A new argument object is created for each ping and dropped after RaiseEvent returns.
		RaiseEvent RuntimeGlobal_OnPing(Me, New GenericEventArgs(Of Boolean)(False))
	End Sub

	Private Sub mclsRecorderServer_OnRestart() Handles mclsRecorderEndpoint.OnRestart
		RaiseEvent Recorder_OnRestart(Me, EventArgs.Empty)
	End Sub

	Private Sub mclsRecorderServer_OnShutdown() Handles mclsRecorderEndpoint.OnShutdown
		RaiseEvent Recorder_OnShutdown(Me, EventArgs.Empty)
	End Sub


	Public Shadows Event UI_OnServiceStopping(Sender As Object, e As EventArgs)

	Private Sub mclsServiceUiEndpoint_OnStartLog() Handles mclsServiceUiEndpoint.OnStartLog
		RaiseEvent RuntimeUI_OnStartLog(Me, EventArgs.Empty)
	End Sub

	''' <summary>
	''' The Username from the endpoint is not forwarded; subscribers receive only EventArgs.Empty.
	''' </summary>
	Private Sub mclsServiceUiEndpoint_OnStopLog(Username As String) Handles mclsServiceUiEndpoint.OnStopLog
		RaiseEvent RuntimeUI_OnStopLog(Me, EventArgs.Empty)
	End Sub

	Private Sub mclsServiceUiEndpoint_OnDisableLog() Handles mclsServiceUiEndpoint.OnDisableLog
		RaiseEvent RuntimeUI_OnDisableLog(Me, EventArgs.Empty)
	End Sub

	Private Sub mclsServiceUiEndpoint_OnLogSettingsChanged() Handles mclsServiceUiEndpoint.OnLogSettingsChanged
		RaiseEvent RuntimeUI_OnLogSettingsChanged(Me, EventArgs.Empty)
	End Sub

	''' <summary>
	''' The same ByRef argument flows through, so a subscriber answering RuntimeUI_OnGetLogState
	''' fills the value the endpoint returns; if no one subscribes, it keeps whatever the endpoint
	''' put in it.
	''' </summary>
	Private Sub mclsServiceUiEndpoint_OnGetLogState(ByRef e As GenericEventArgs(Of Integer)) Handles mclsServiceUiEndpoint.OnGetLogState
		RaiseEvent RuntimeUI_OnGetLogState(Me, e)
	End Sub

	Private Sub mclsServiceUiEndpoint_OnGetMetadata(ByRef e As GenericEventArgs(Of String)) Handles mclsServiceUiEndpoint.OnGetMetadata
		RaiseEvent RuntimeUI_OnGetMetadata(Me, e)
	End Sub

	Private Sub mclsServiceUiEndpoint_OnGetMessages(ByRef e As GenericEventArgs(Of List(Of String))) Handles mclsServiceUiEndpoint.OnGetMessages
		RaiseEvent RuntimeUI_OnGetMessages(Me, e)
	End Sub

	Private Sub mclsServiceUiEndpoint_OnGetExtendedInfoNames(ByRef e As GenericEventArgs(Of List(Of String))) Handles mclsServiceUiEndpoint.OnGetExtendedInfoNames
		RaiseEvent RuntimeUI_OnGetExtendedInfoNames(Me, e)
	End Sub

	Private Sub mclsServiceUiEndpoint_OnGetExtendedInfo(ByRef e As GenericEventArgs(Of List(Of Tuple(Of String, String)))) Handles mclsServiceUiEndpoint.OnGetExtendedInfo
		RaiseEvent RuntimeUI_OnGetExtendedInfo(Me, e)
	End Sub

	Private Sub mclsServiceUiEndpoint_OnPing(ByRef e As GenericEventArgs(Of Boolean)) Handles mclsServiceUiEndpoint.OnPing
		RaiseEvent RuntimeUI_OnPing(Me, e)
	End Sub

	''' <summary>
	''' UI_LogStateChanged fires first for every state; after it, Running also raises
	''' UI_OnLogStarted and Stopped raises UI_OnLogStopped, while any other state raises only the
	''' first event.
	''' </summary>
	Private Sub mclsUiCallbackEndpoint_OnLogStateChanged(state As LogState) Handles mclsUiCallbackEndpoint.OnLogStateChanged
		RaiseEvent UI_LogStateChanged(state)
		If state = LogState.Running Then RaiseEvent UI_OnLogStarted(Me, EventArgs.Empty)
		If state = LogState.Stopped Then RaiseEvent UI_OnLogStopped(Me, EventArgs.Empty)
	End Sub

	Private Sub mclsUiCallbackEndpoint_OnServiceStopping() Handles mclsUiCallbackEndpoint.OnServiceStopping
		RaiseEvent UI_OnServiceStopping(Me, EventArgs.Empty)
	End Sub

	Private Sub mclsUiCallbackEndpoint_OnNewMessage(strMessage As String) Handles mclsUiCallbackEndpoint.OnNewMessage
		RaiseEvent UI_OnNewMessage(Me, New GenericEventArgs(Of String)(strMessage))
	End Sub

	Private Sub mclsUiCallbackEndpoint_OnMetadataChanged(strMetadata As String) Handles mclsUiCallbackEndpoint.OnMetadataChanged
		RaiseEvent UI_OnMetadataChanged(Me, New GenericEventArgs(Of String)(strMetadata))
	End Sub

	Private Sub mclsUiCallbackEndpoint_OnNewSegment(Path As String) Handles mclsUiCallbackEndpoint.OnNewSegment
		RaiseEvent UI_OnNewSegment(Me, New GenericEventArgs(Of String)(Path))
	End Sub

	Private Sub mclsUiCallbackEndpoint_OnHardwareEvents(e As GaldeLio.HardwareServiceCore5.HardwareEventArgs) Handles mclsUiCallbackEndpoint.OnHardwareEvents
		RaiseEvent UI_OnHardwareEvents(e)
	End Sub

#Region "IDisposable Support"
	Private disposedValue As Boolean ' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		' Each of the nine objects gets its own Try, so one failure does not stop the rest from
		' being released; the null-conditional skips objects never created.
		If Not Me.disposedValue Then
			If disposing Then
				Try
					' Close shuts down gracefully; if it throws, for example on a faulted host,
					' Abort forces the teardown, and Dispose then runs in the Finally either way.
					mclsHostRuntimeUIServer?.Close()
				Catch
					mclsHostRuntimeUIServer?.Abort()
				Finally
					CType(mclsHostRuntimeUIServer, IDisposable)?.Dispose()
				End Try

				Try
					mclsHostRuntimeRecorderServer?.Close()
				Catch ex As Exception
					mclsHostRuntimeRecorderServer?.Abort()
				Finally
					CType(mclsHostRuntimeRecorderServer, IDisposable)?.Dispose()
				End Try

				Try
					mclsHostRuntimeGlobalServer?.Close()
				Catch ex As Exception
					mclsHostRuntimeGlobalServer?.Abort()
				Finally
					CType(mclsHostRuntimeGlobalServer, IDisposable)?.Dispose()
				End Try

				Try
					mclsHostRecorderServer?.Close()
				Catch ex As Exception
					mclsHostRecorderServer?.Abort()
				Finally
					CType(mclsHostRecorderServer, IDisposable)?.Dispose()
				End Try

				Try
					mclsHostUIServer?.Close()
				Catch ex As Exception
					mclsHostUIServer?.Abort()
				Finally
					CType(mclsHostUIServer, IDisposable)?.Dispose()
				End Try

				' The channel factories are released after all hosts, using the same Close, Abort,
				' then Dispose sequence.
				Try
					mRecorderToRuntimeChannelFactory?.Close()
				Catch ex As Exception
					mRecorderToRuntimeChannelFactory?.Abort()
				Finally
					CType(mRecorderToRuntimeChannelFactory, IDisposable)?.Dispose()
				End Try

				Try
					mUIToRuntimeChannelFactory?.Close()
				Catch ex As Exception
					mUIToRuntimeChannelFactory?.Abort()
				Finally
					CType(mUIToRuntimeChannelFactory, IDisposable)?.Dispose()
				End Try

				Try
					mRuntimeToRecorderChannelFactory?.Close()
				Catch ex As Exception
					mRuntimeToRecorderChannelFactory?.Abort()
				Finally
					CType(mRuntimeToRecorderChannelFactory, IDisposable)?.Dispose()
				End Try

				Try
					mUIToRuntimeGlobalChannelFactory?.Close()
				Catch ex As Exception
					mUIToRuntimeGlobalChannelFactory?.Abort()
				Finally
					CType(mUIToRuntimeGlobalChannelFactory, IDisposable)?.Dispose()
				End Try
			End If
		End If
		' Set even when disposing is False, so a later Dispose(True) skips releasing the hosts and
		' factories.
		Me.disposedValue = True
	End Sub


	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		' Dispose(True) has already released the WCF objects, so finalization is suppressed for
		' this instance.
		GC.SuppressFinalize(Me)
	End Sub

#End Region

	''' <summary>
	''' Forwards the recorder's request for hardware states with no payload; the states themselves
	''' travel back through the RuntimeRecorder_OnHardwareStates event.
	''' </summary>
	Private Sub mclsRecorderEndpoint_OnGetHardwareStates() Handles mclsRecorderEndpoint.OnGetHardwareStates
		RaiseEvent Recorder_OnGetHardwareStates(Me, EventArgs.Empty)
	End Sub

End Class
