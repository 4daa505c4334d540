''' <summary>
''' Pairs a server instance name with the status records of its logs.
''' </summary>
Public Class LoggingServer
    Public Property InstanceName As String
    Public Property Logs As New List(Of LogStateInfo)
End Class
