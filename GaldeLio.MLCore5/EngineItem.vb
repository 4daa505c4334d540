Option Explicit On

Imports GaldeLio.Common5
Imports GaldeLio.HardwareServiceCore5


''' <summary>
''' Holds one item's state: engine times and offsets as Int64, file offset and length as TimeSpan,
''' and start and end times in both UTC and local form, with no check that the pairs agree.
''' </summary>
Public Class EngineItem

  Public Property EngineStartTime As Int64
  Public Property EngineEndTime As Int64
  Public Property DidPlay As Boolean
  Public Property AddOffset As Int64
  Public Property ProjectOffset As Int64
  Public Property Filename As String
  Public Property PreviewFilename As String
  Public Property FileOffset As TimeSpan
  Public Property ItemReference As Int64
  Public Property SequencerElementId As Int64
  Public Property AudioLength As TimeSpan
  Public Property IsReady As Boolean
  Public Property StartTimeUTC As Date
  Public Property EndTimeUTC As Date
  Public Property StartTimeLocal As Date
  Public Property EndTimeLocal As Date
  Public Property IsTruncated As Boolean

  ''' <summary>
  ''' The four time stamps and IsTruncated keep their values. The file names become empty strings,
  ''' not Nothing.
  ''' </summary>
  Public Sub Clear()
    ' Offsets, references and length return to zero and both flags to False, so a reused item
    ' reports neither ready nor played until set again.
    ProjectOffset = 0
    Filename = ""
    PreviewFilename = ""
    FileOffset = TimeSpan.Zero
    ItemReference = 0
    SequencerElementId = 0
    AddOffset = 0
    AudioLength = TimeSpan.Zero
    IsReady = False
    DidPlay = False
    EngineStartTime = 0
    EngineEndTime = 0
  End Sub

  ''' <summary>
  ''' Sets nothing, so the file names start as Nothing, unlike after Clear.
  ''' </summary>
  Public Sub New()

  End Sub

End Class
