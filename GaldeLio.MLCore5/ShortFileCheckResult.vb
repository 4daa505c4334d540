''' <summary>
''' Carries whether a file is short, its expected and actual byte counts, and its rate.
''' </summary>
Public Structure ShortFileCheckResult
    Public IsShort As Boolean
    Public ExpectedBytes As Long
    Public ActualBytes As Long
    Public FileBytesPerSecond As Integer
End Structure
