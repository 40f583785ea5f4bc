''' <summary>
''' Holds an unread message's identifier and whether it is a file.
''' </summary>
Public Class UnreadMessageArg
    Public MessageID As String
    Public IsFile As Boolean
End Class
