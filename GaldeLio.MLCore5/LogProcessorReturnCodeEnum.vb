''' <summary>
''' Result codes for a log processor request, where OK is 0 and refusals follow.
''' </summary>
Public Enum LogProcessorReturnCodeEnum
    OK
    InvalidLogId
    AlreadyRunning
    ConcurrentLimit
End Enum
