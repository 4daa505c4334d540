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
    ''' <summary>
    ''' Other names of ThisWeek, LastWeek, ThisMonth and LastMonth.
    ''' </summary>
    CurrentWeek = ThisWeek
    PreviousWeek = LastWeek
    CurrentMonth = ThisMonth
    PreviousMonth = LastMonth

End Enum
