''' <summary>
''' Flag bits choosing which time components to keep; the combined members are sums of single bits,
''' and each L member also sets the LeadingZeroes bit.
''' </summary>
<Flags>
Public Enum TrimTimeParts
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
    ''' <summary>
    ''' 30 is 16 + 8 + 4 + 2, so milliseconds take the place of the Hundredths bit.
    ''' </summary>
    HoursMinsSecsMilliseconds = 30

    LeadingZeroes = &H1000 '4096

    LHundredths = LeadingZeroes Or Hundredths
    LSecs = LeadingZeroes Or Secs
    LMinsSecs = LeadingZeroes Or MinsSecs
    LMinsSecsHundredths = LeadingZeroes Or MinsSecsHundredths
    LHoursMins = LeadingZeroes Or HoursMins
    LHoursMinsSecs = LeadingZeroes Or HoursMinsSecs
    LHoursMinsSecsHundredths = LeadingZeroes Or HoursMinsSecsHundredths
    LHoursMinsSecsMilliseconds = LeadingZeroes Or HoursMinsSecsMilliseconds
End Enum
