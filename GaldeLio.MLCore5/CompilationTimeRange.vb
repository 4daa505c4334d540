' Holds one recorded time span for a log, with its source, file offset and connection info; Length
' is recomputed from the two dates on each read.
Imports GaldeLio.Common5
Public Class CompilationTimeRange

  Public Property StartTime As Date
  Public Property EndTime As Date
  Public Property Source As String
  Public Property PositionInFile As TimeSpan
  Public Property Log As LogConnectionInfo

  Public ReadOnly Property Length As TimeSpan
    Get
      Return (EndTime - StartTime)
    End Get
  End Property

  Public Sub New()

  End Sub

  Public Sub New(theLog As LogConnectionInfo, startDate As Date, endDate As Date, ByRef strSource As String)
    Me.Log = theLog
    Me.StartTime = startDate
    Me.EndTime = endDate
    Me.Source = strSource
  End Sub

End Class
