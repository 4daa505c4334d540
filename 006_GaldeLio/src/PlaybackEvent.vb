Option Strict On
Option Explicit On

Imports GaldeLio.MLCore5

<Serializable()> Public Class PlaybackEvent
    Public Property DatabaseID As Integer
    Public Property Type As [Event].EventTypeEnum
    Public Property SubType As [Event].EventSubTypeEnum
    Public Property Source As Integer
    Public Property TypeText As String
    Public Property Description As String
    Public Property Title As String
    Public Property Artist As String
    Public Property StartTime As DateTime
    ''' <summary>
    ''' Stays Nothing until an end time is assigned.
    ''' </summary>
    Public Property EndTime As DateTime? = Nothing

    Public ReadOnly Property DisplayText As String
        Get
            ' VB string comparison treats Nothing like "", so a missing or empty title or artist
            ' falls back to Description.
            If Title > "" AndAlso Artist > "" Then
                Return String.Format("{0} by {1}", Title, Artist)
            Else
                Return Me.Description
            End If
        End Get
    End Property

End Class
