''' <summary>
''' Names five chat history ranges, from None through the last seven days, as text values.
''' </summary>
NotInheritable Friend Class ChatHistorys
    Public Const NONE As String = "None"
    Public Const TODAY As String = "Today"
    Public Const FROM_YESTERDAY As String = "From Yesterday"
    Public Const LAST_3_DAYS As String = "Last 3 Days"
    Public Const LAST_7_DAYS As String = "Last 7 Days"
End Class
