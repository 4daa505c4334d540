''' <summary>
''' Callbacks for a task's start, progress value with message, notes and completion.
''' </summary>
Public Interface IProgressCallback

    Sub Started(message As String)
    Sub InvokeProgress(progressNormal As Single, message As String)
    Sub Notify(message As String)
    Sub Completed(message As String)

End Interface
