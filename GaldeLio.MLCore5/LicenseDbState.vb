''' <summary>
''' License states, unlicensed, licensed, expiring or expired, each stored as a fixed code.
''' </summary>
Public Enum LicenseDbState
    Unlicensed = 11626
    Licensed = 14737
    LicenseExpiring = 15848
    Expired = 16959

End Enum
