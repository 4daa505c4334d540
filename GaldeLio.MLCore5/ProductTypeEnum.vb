''' <summary>
''' Product edition, where Standard is zero and Pro is one.
''' </summary>
Public Enum ProductTypeEnum
    Standard
    Pro
End Enum
