''' <summary>
''' Each part owns its own bit, so adding parts gives the same value as Or-ing them, and each
''' part can be tested separately.
''' </summary>
<Flags>
Public Enum TrimTimeParts

    ' Only one of these can be used at a time

    ''' <summary>
    ''' Show the 4th decimal fraction
    ''' </summary>
    Milliseconds = 16
    ''' <summary>
    ''' Show the 2nd decimal fraction
    ''' </summary>
    Hundredths = 1
    ''' <summary>
    ''' Show the Seconds part
    ''' </summary>
    Secs = 2
    ''' <summary>
    ''' Show the Minutes part
    ''' </summary>
    Mins = 4
    ''' <summary>
    ''' Show the Hours part
    ''' </summary>
    Hours = 8

    MinsSecs = Mins + Secs
    MinsSecsHundredths = Mins + Secs + Hundredths
    HoursMins = Hours + Mins
    HoursMinsSecs = Hours + Mins + Secs
    HoursMinsSecsHundredths = Hours + Mins + Secs + Hundredths
    ''' <summary>
    ''' Uses the Milliseconds bit instead of Hundredths: 8 + 4 + 2 + 16 = 30.
    ''' </summary>
    HoursMinsSecsMilliseconds = Hours + Mins + Secs + Milliseconds

    ' Can be used with any of the above

    ''' <summary>
    ''' Show the right combination leading zeroes in required fields.
    ''' E.g. 01:02 instead of 1:02. Normally the lefmost part will be 
    ''' unpadded, but if you use TimeBase.Max to right-align then the 
    ''' first visible part is displayed as leading zeroes, regardless  
    ''' of where it sits in the right-alignment
    ''' </summary>
    LeadingZeroes = 4096

    ''' <summary>
    ''' LeadingZeroes (4096) sits far above the part bits, so adding it never changes a part,
    ''' e.g. LMinsSecs = 4096 + 6 = 4102.
    ''' </summary>
    LHundredths = LeadingZeroes + Hundredths
    LSecs = LeadingZeroes + Secs
    LMinsSecs = LeadingZeroes + MinsSecs
    LMinsSecsHundredths = LeadingZeroes + MinsSecsHundredths
    LHoursMins = LeadingZeroes + HoursMins
    LHoursMinsSecs = LeadingZeroes + HoursMinsSecs
    LHoursMinsSecsHundredths = LeadingZeroes + HoursMinsSecsHundredths
    LHoursMinsSecsMilliseconds = LeadingZeroes + HoursMinsSecsMilliseconds
End Enum
