''' <summary>
''' Application error codes sharing the hex prefix F0D01, numbered by their last digits.
''' </summary>
Public Enum ApplicationErrorsEnum
    InvalidLogId = &HF0D01001
    FailedToLoadLog = &HF0D01002
    LicenseExpired = &HF0D01003
    UnsupportedDeviceFormat = &HF0D01004
    AlreadyRecording = &HF0D01005
    OsUnsupported = &HF0D01007
End Enum
