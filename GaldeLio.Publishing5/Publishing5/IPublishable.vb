Namespace Publishing5
  ''' <summary>
  ''' An item that an IPublisher edits and publishes.
  ''' </summary>
  Public Interface IPublishable
    Property PublishTimeType As PublishTimeEnum
    Property AudioFile As String
    Property ShowAudioFilenameEditor As Boolean
    Property Name As String
    Property Description As String
    Property PublishDate As DateTime?
    Property IsProAccount As Boolean
    Property ParentElement As FrameworkElement
    ''' <summary>Throws ArgumentException at the first problem found.</summary>
    Sub Validate()
    Sub ValidateAudioFile(silentMode As Boolean)
  End Interface
End Namespace
