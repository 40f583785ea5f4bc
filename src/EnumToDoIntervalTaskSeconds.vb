''' <summary>
''' Interval choices whose values equal their length in seconds, from 1 up to 600.
''' </summary>
Public Enum EnumToDoIntervalTaskSeconds
    One = 1
    Two = 2
    Three = 3
    Four = 4
    Five = 5
    Six = 6
    Seven = 7
    Eight = 8
    Nine = 9
    Ten = 10
    Thrity = 30
    OneMin = 60
    TwoMins = 120
    TenMins = 600
End Enum
