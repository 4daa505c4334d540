' Holds the plain data types shared by the playback code: a segment naming a file with its UTC
' start and end times and offsets, a pre/post-roll timing record, and two enums that mirror
' database values.
Option Strict On
Option Explicit On

Public Class PlaybackSegment
    Protected Friend EngineID As Integer
    Protected Friend ID As Integer
    Protected Friend Filename As String
    Protected Friend StartTimeUTC As Date
    Protected Friend EndTimeUTC As Date
    Protected Friend FileOffset As Long
    Protected Friend PlaybackOffset As ULong

    Public Property Cued As Boolean = False

    ''' <summary>
    ''' Arguments are only read, never written back. EngineID starts at -1 until other code assigns
    ''' one, and Cued starts False.
    ''' </summary>
    Public Sub New(ByRef iID As Integer, ByRef sFilename As String, ByRef dtStartTimeUTC As Date, ByRef dtEndTimeUTC As Date)
        ID = iID
        Filename = sFilename
        StartTimeUTC = dtStartTimeUTC
        EndTimeUTC = dtEndTimeUTC
        EngineID = -1
    End Sub

    Public ReadOnly Property LengthMs As Double
        Get
            Dim ts As TimeSpan
            ts = Me.EndTimeUTC - Me.StartTimeUTC
            ' Duration makes the length non-negative even if the end precedes the start; for
            ' example, a start of 10:00:05 and an end of 10:00:00 give 5000 ms.
            ts = ts.Duration
            Return ts.TotalMilliseconds
        End Get
    End Property

End Class

Public Class PrePostRollTime
    Public EventType As Integer
    Public EventSubType As Integer
    Public TimeTicks As Integer
End Class

''' <summary>
''' The [Events].[Type] of a hardware line's on-air span.
''' </summary>
Public Enum EventItemType
    eitNowPlaying = 4 ' [Event].EventTypeEnum.Hardware
End Enum

''' <summary>
''' The [Log].[RequestedState] of a log the recorder has deleted.
''' </summary>
Public Enum LogProgramStateEnum
    lpsDeleted = 2
End Enum
