Imports System.Runtime.Serialization

Namespace Global.GaldeLio.HardwareServiceCore5

    ''' <summary>
    ''' A hardware server: its database reference, address, port and description.
    ''' </summary>
    <DataContract>
    Public Class ServerInfo
        <DataMember> Public Property Reference As Integer
        <DataMember> Public Property Address As String = ""
        <DataMember> Public Property Description As String = ""
        <DataMember> Public Property Port As Integer
        ''' <summary>
        ''' The HardwareSubs row an event was matched to.
        ''' </summary>
        <DataMember> Public Property DatabaseID As Integer

        Public Sub New()
        End Sub

        Public Sub New(reference As Integer, address As String, description As String, port As Integer)
            Me.Reference = reference
            Me.Address = address
            Me.Description = description
            Me.Port = port
        End Sub
    End Class

    ''' <summary>
    ''' One line of a hardware server that a log subscribes to.
    ''' </summary>
    Public Class ClientLineSubscription
        Public Property Reference As Integer
        Public Property DeviceLineIndex As Integer
        Public Property ServerDeviceIndex As Integer
        Public Property LocalName As String = ""
        Public Property RemoteName As String = ""
        Public Property DeviceName As String = ""
        Public Property Colour As Color = Color.White
        Public Property Parent As Connection
        Public Property Tag As Object
    End Class

    ''' <summary>
    ''' A log's connection to one hardware server, with its line subscriptions.
    ''' </summary>
    Public Class Connection
        Public Property ConnectionReference As String
        Public Property Server As ServerInfo
        Public Property ClientKey As Integer
        Public Property AutoSubscribeToLines As Boolean = True
        Public ReadOnly Property LineSubscriptions As New List(Of ClientLineSubscription)

        Public Sub New(reference As String)
            ConnectionReference = reference
        End Sub

        Public Sub AddLineSubscription(subscription As ClientLineSubscription)
            subscription.Parent = Me
            LineSubscriptions.Add(subscription)
        End Sub
    End Class

    ''' <summary>
    ''' The hardware connections of a log.
    ''' </summary>
    Public Class Connections
        Public ReadOnly Property Connections As New List(Of Connection)

        Public Sub AddConnection(connection As Connection)
            Connections.Add(connection)
        End Sub
    End Class

    ''' <summary>
    ''' One event reported by a hardware server line.
    ''' </summary>
    <DataContract>
    Public Class HardwareEvent
        <DataMember> Public Property Timestamp As Date
        <DataMember> Public Property Server As ServerInfo
        <DataMember> Public Property DeviceLineIndex As Integer
        <DataMember> Public Property ServiceDeviceIndex As Integer
    End Class

    ''' <summary>
    ''' Events from one hardware server (ClientKey is its HardwareServers ID).
    ''' </summary>
    <DataContract>
    Public Class HardwareEventArgs
        Inherits EventArgs
        <DataMember> Public Property ClientKey As Integer
        <DataMember> Public Property Events As List(Of HardwareEvent) = New List(Of HardwareEvent)
    End Class

End Namespace
