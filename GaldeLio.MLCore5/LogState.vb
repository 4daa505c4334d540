''' <summary>
''' Log lifecycle states, where Undefined is zero and the pending states mark transitions.
''' </summary>
Public Enum LogState
    Undefined
    Running
    Stopped
    StartPending
    StopPending
End Enum
