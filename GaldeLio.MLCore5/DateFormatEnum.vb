''' <summary>
''' Chooses a date or time text layout, from date only to milliseconds.
''' </summary>
Public Enum DateFormatEnum
    dfYYYYMMDD
    dfYYYYMMDDHHMMSS
    dfYYYYMMDDHHMMSSFFF
    dfHHMMSS
End Enum
