''' <summary>
''' Outcome of a hardware line test, where Ok is zero and the failures follow it.
''' </summary>
Public Enum HardwareLineTestEnum
    Ok
    Unavailable
    ConnectionError
    Timeout
    DeviceUnavailable
    LineUnavailable
End Enum
