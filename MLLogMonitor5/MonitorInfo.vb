''' <summary>
''' Holds the list of servers; the property can replace the whole list, and Clear empties whichever
''' list is current in place.
''' </summary>
Public Class MonitorInfo
    Private mServers As New List(Of LoggingServer)

    Public Property Servers As List(Of LoggingServer)
        Get
            Return mServers
        End Get
        Set(ByVal Value As List(Of LoggingServer))
            mServers = Value
        End Set
    End Property

    Public Sub Clear()
        mServers.Clear()
    End Sub
End Class
