Public Enum DebugMode
    ''' <summary>
    ''' Off, Normal and Maximum rise in value. AdHocDisable lies far above them.
    ''' </summary>
    Off = 0
    Normal = 5
    Maximum = 10
    AdHocDisable = 1000
End Enum
