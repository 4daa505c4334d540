''' <summary>
''' [Log].[RequestedState]. Also known as LogDatabaseState (project import alias).
''' </summary>
Public Enum LogDbState
    Disabled = 0
    Enabled = 1
    Deleted = 2
    ''' <summary>
    ''' The name the Listen Again program uses for Deleted.
    ''' </summary>
    TrimArchiveAndSelfDestruct = 2
End Enum
