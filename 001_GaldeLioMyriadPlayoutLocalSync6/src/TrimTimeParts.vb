''' <summary>
''' Bit flags selecting which time units appear, with preset combinations and a LeadingZeroes bit
''' that can be added to any selection.
''' </summary>
<Flags()>
Public Enum TrimTimeParts
    ''' <summary>
    ''' Milliseconds has its own bit, so it is separate from Hundredths.
    ''' </summary>
    Milliseconds = 16
    Hundredths = 1
    Secs = 2
    Mins = 4
    Hours = 8
    MinsSecs = mins Or secs
    MinsSecsHundredths = mins Or secs Or hundredths
    HoursMins = hours Or mins
    HoursMinsSecs = hours Or mins Or secs
    HoursMinsSecsHundredths = hours Or mins Or secs Or Hundredths
    HoursMinsSecsMilliseconds = Hours Or Mins Or Secs Or Milliseconds
    ''' <summary>
    ''' LeadingZeroes sits far above the unit bits: LMinsSecs is 4096 + 4 + 2 = 4102.
    ''' </summary>
    LeadingZeroes = 4096
    LHundredths = LeadingZeroes Or hundredths
    LSecs = LeadingZeroes Or secs
    LMinsSecs = LeadingZeroes Or mins Or secs
    LMinsSecsHundredths = LeadingZeroes Or mins Or secs Or Hundredths
    LHoursMins = LeadingZeroes Or hours Or mins
    LHoursMinsSecs = LeadingZeroes Or hours Or mins Or secs
    LHoursMinsSecsHundredths = LeadingZeroes Or Hours Or mins Or secs Or Hundredths
    LHoursMinsSecsMilliseconds = LeadingZeroes Or Hours Or Mins Or Secs Or Milliseconds
End Enum
