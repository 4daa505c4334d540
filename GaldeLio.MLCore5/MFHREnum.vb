''' <summary>
''' Named HRESULT code whose high bit makes the stored Integer negative.
''' </summary>
Public Enum MFHREnum
    MF_E_SHUTDOWN = &HC00D3E85
End Enum
