''' <summary>
''' Contains current status of hardware lines
''' </summary>
<Runtime.Serialization.DataContractAttribute()> Public Class CurrentHardwareState

    ''' <summary>
    ''' Only these three DataMember fields are part of the serialised contract.
    ''' </summary>
    <Runtime.Serialization.DataMember()> Public LineId As Integer
    ''' <summary>
    ''' Starts empty, but the constructor overwrites it with the given name, even Nothing.
    ''' </summary>
    <Runtime.Serialization.DataMember()> Public LineName As String = String.Empty
    <Runtime.Serialization.DataMember()> Public State As Boolean

    Public Sub New(ByVal id As Integer, ByVal name As String, ByVal state As Boolean)
        Me.LineId = id
        Me.LineName = name
        Me.State = state
    End Sub

End Class
