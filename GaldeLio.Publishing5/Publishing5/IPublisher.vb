Namespace Publishing5
  ''' <summary>
  ''' A publishing service: edits an IPublishable in its own dialog, checks its sign-in and
  ''' publishes the item, reporting through Progress.
  ''' </summary>
  Public Interface IPublisher
    Property CanEditSettings As Boolean
    Property SilentMode As Boolean
    ReadOnly Property Settings As PublishSettingsBase
    Property ParentElement As FrameworkElement
    Property ParentRect As Rect
    Property Progress As ProgressClass
    Function EditItem(ByRef item As IPublishable) As Boolean
    Function PublishItemAsync(item As IPublishable) As Task(Of Boolean)
    Function CheckIsAuthorisedAsync(silent As Boolean) As Task(Of Boolean)
  End Interface
End Namespace
