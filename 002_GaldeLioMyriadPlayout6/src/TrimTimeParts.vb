''' <summary>
''' Bit flags that choose which time parts a trim value shows. LeadingZeroes sits at 4096, well
''' clear of the part bits. Presets are built with Or, so LMinsSecsHundredths is 4096+4+2+1 = 4103.
''' Milliseconds (16) and Hundredths (1) are separate bits, so each preset pairs the seconds parts
''' with only one of them.
''' </summary>
<Flags()>
Public Enum TrimTimeParts
    Milliseconds = 16
    Hundredths = 1
    Secs = 2
    Mins = 4
    Hours = 8

    MinsSecs = Mins Or Secs
    MinsSecsHundredths = MinsSecs Or Hundredths

    HoursMins = Hours Or Mins
    HoursMinsSecs = HoursMins Or Secs
    HoursMinsSecsHundredths = HoursMinsSecs Or Hundredths
    HoursMinsSecsMilliseconds = HoursMinsSecs Or Milliseconds

    LeadingZeroes = 4096 'short values have leading 0's

    LHundredths = LeadingZeroes Or Hundredths
    LSecs = LeadingZeroes Or Secs
    LMinsSecs = LeadingZeroes Or Mins Or Secs
    LMinsSecsHundredths = LMinsSecs Or Hundredths

    LHoursMins = LeadingZeroes Or Hours Or Mins
    LHoursMinsSecs = LeadingZeroes Or Hours Or Mins Or Secs
    LHoursMinsSecsHundredths = LHoursMinsSecs Or Hundredths
    LHoursMinsSecsMilliseconds = LHoursMinsSecs Or Milliseconds
End Enum
