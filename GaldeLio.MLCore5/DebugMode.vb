Public Enum DebugMode
    ''' <summary>
    ''' Off (None), Errors, Normal, Info, Detailed, Verbose and Maximum rise in value: a line is traced when its mode is at or below the current mode. AdHocDisable lies far above them.
    ''' </summary>
    Off = 0
    None = 0
    Errors = 3
    Normal = 5
    Info = 6
    Detailed = 8
    Verbose = 9
    Maximum = 10
    AdHocDisable = 1000
End Enum
