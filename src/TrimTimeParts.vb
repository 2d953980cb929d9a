' Bit flags choose which time components to keep, with named unions of component bits and a
' separate leading-zeroes bit OR-ed onto several of them.
Imports GaldeLio.Common6

<Flags()>
Public Enum TrimTimeParts As Integer
    ''' <summary>
    ''' Milliseconds has its own bit, 16, apart from Hundredths.
    ''' </summary>
    Milliseconds = 16
    Hundredths = 1
    Secs = 2
    Mins = 4
    Hours = 8

    MinsSecs = Mins + Secs
    MinsSecsHundredths = Mins + Secs + Hundredths

    HoursMins = Hours + Mins
    HoursMinsSecs = Hours + Mins + Secs
    HoursMinsSecsHundredths = Hours + Mins + Secs + Hundredths
    HoursMinsSecsMilliseconds = Hours + Mins + Secs + Milliseconds

    ''' <summary>
    ''' 2 ^ 12 evaluates to 4096, well above 31, the sum of all component bits, so this flag never
    ''' overlaps them.
    ''' </summary>
    LeadingZeroes = 2 ^ (4 + 8)
    LHundredths = LeadingZeroes Or Hundredths
    LSecs = LeadingZeroes Or Secs
    LMinsSecs = LeadingZeroes Or MinsSecs
    LMinsSecsHundredths = LeadingZeroes Or MinsSecsHundredths
    LHoursMins = LeadingZeroes Or HoursMins
    LHoursMinsSecs = LeadingZeroes Or HoursMinsSecs
    LHoursMinsSecsHundredths = LeadingZeroes Or HoursMinsSecsHundredths
    LHoursMinsSecsMilliseconds = LeadingZeroes Or HoursMinsSecsMilliseconds
End Enum
