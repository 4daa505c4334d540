Public Enum DateSearchTypeEnum
    ''' <summary>
    ''' Values follow declaration order: Today is 0 and Custom is 6.
    ''' </summary>
    Today
    Yesterday
    ThisWeek
    LastWeek
    ThisMonth
    LastMonth
    Custom

End Enum
