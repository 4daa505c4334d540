''' <summary>
''' Bit flags selecting time parts: hundredths 1, secs 2, mins 4, hours 8, milliseconds 16, leading
''' zeroes 4096. Combinations add these values, for example LMinsSecs = 4096 + 4 + 2 = 4102.
''' </summary>
<Flags()> Public Enum TrimTimeParts As Integer
    Milliseconds = 16
    Hundredths = 1
    Secs = 2
    Mins = 4
    Hours = 8
    MinsSecs = 6
    MinsSecsHundredths = 7
    HoursMins = 12
    HoursMinsSecs = 14
    HoursMinsSecsHundredths = 15
    HoursMinsSecsMilliseconds = 30
    LeadingZeroes = 4096
    LHundredths = 4097
    LSecs = 4098
    LMinsSecs = 4102
    LMinsSecsHundredths = 4103
    LHoursMinsSecs = 4110
    LHoursMinsSecsHundredths = 4111
    LHoursMinsSecsMilliseconds = 4126
End Enum
