''' <summary>
''' BrowserVersionEnum values equal their version numbers, while BrowserEmulationVersion gives each
''' version and its Standards or Edge variant its own code, with Default as zero.
''' </summary>
Friend Enum BrowserVersionEnum
    Seven = 7
    Eight = 8
    Nine = 9
    Ten = 10
    Eleven = 11
End Enum
#Region "External"
Public Enum BrowserEmulationVersion
    [Default] = 0
    Version7 = 7000
    Version8 = 8000
    Version8Standards = 8888
    Version9 = 9000
    Version9Standards = 9999
    Version10 = 10000
    Version10Standards = 10001
    Version11 = 11000
    Version11Edge = 11001
End Enum
#End Region
