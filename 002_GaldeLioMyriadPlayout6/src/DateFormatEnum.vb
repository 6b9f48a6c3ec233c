''' <summary>
''' Names the supported date and time text layouts, from date-only to millisecond timestamps.
''' </summary>
Public Enum DateFormatEnum
    dfYYYYMMDD
    dfYYYYMMDDHHMMSS
    dfYYYYMMDDHHMMSSFFF
    dfHHMMSS
    dfYYYYMMDDHHMM
    dfHHMM
    dfDDMMYYYYHHMMSS
End Enum
