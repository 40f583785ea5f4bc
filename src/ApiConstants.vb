''' <summary>
''' Holds five lowercase keys; the first three are compile-time constants, while ALERT and APITITLE
''' are shared fields that can be reassigned.
''' </summary>
NotInheritable Friend Class ApiConstants
    Public Const NOTIFY As String = "notify"
    Public Const COLOR As String = "color"
    Public Const OTR As String = "otr"
    Public Shared ALERT As String = "alert"
    Public Shared APITITLE As String = "apititle"
End Class
