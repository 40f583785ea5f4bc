''' <summary>
''' Pairs a search-criteria class, whose string fields start empty rather than Nothing, with classes
''' of string constants for day-range labels and values, server plugin names and reply message
''' kinds.
''' </summary>
Public Class AdvancedSearchAttributes
    Public Property Message As String = String.Empty
    Public Property Type As String = String.Empty
    Public Property DisplayName As String = String.Empty
    Public Property Days As String = String.Empty
    Public Property IsFile As Boolean
    Public Property IsAnnoucement As Boolean
    Public Property IsGroupChat As Boolean
    Public Property IsStarredMsg As Boolean
    Public Property UserKey As String = String.Empty
End Class
Public Class ADDaysTextType
    Public Const TODAY As String = "Today"
    Public Const THREE_DAYS As String = "3 Days"
    Public Const SEVEN_DAYS As String = "7 Days"
    Public Const ONE_MONTH As String = "1 Month"
    Public Const THREE_MONTHS As String = "3 Months"
    Public Const SIX_MONTHS As String = "6 Months"
    Public Const ONE_YEAR As String = "One Year"
    Public Const All As String = "All"
    Public Const CUSTOM As String = "Custom"
End Class
''' <summary>
''' Day counts kept as strings. DEFAULT is empty, and ALL and CUSTOM are words, so not every value
''' parses as an integer.
''' </summary>
Public Class ADDaysValueType
    Public Const [DEFAULT] As String = ""
    Public Const TODAY As String = "1"
    Public Const THREE_DAYS As String = "3"
    Public Const SEVEN_DAYS As String = "7"
    Public Const ONE_MONTH As String = "30"
    Public Const THREE_MONTHS As String = "90"
    Public Const ALL As String = "all"
    Public Const CUSTOM As String = "custom"
End Class
Public Class OUMServerPlugins
    Public Const OUPUT_TIME As String = "Output Time"
    Public Const OUPUT_WALL As String = "Output Wall"
    Public Const OUPUT_DESK As String = "Output Desk"
    Public Const OUPUT_TASK As String = "Output Task"
    Public Const VIDEO_CONFERENCE As String = "Video Conference Integration"
End Class
''' <summary>
''' Codes for the kind of reply. A plain reply is the empty string, so an empty code reads as REPLY.
''' </summary>
Public Class ReplyMessageType
    Public Const REPLY As String = ""
    Public Const FORWARD As String = "1"
    Public Const VIDEO_CONFERENCE As String = "2"
    Public Const FILE_DESCRIPTION As String = "3"
End Class
