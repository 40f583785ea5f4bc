''' <summary>
''' Plain holder for a message's ID, time, display name and read class.
''' </summary>
Public Class MessageDetails
    Public MessageId As String
    Public MessageTime As String
    Public DisplayName As String
    Public ReadClassName As String
End Class
