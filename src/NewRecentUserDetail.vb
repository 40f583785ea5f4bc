''' <summary>
''' Holds one recent-conversation entry's key and its OTR and group-chat flags.
''' </summary>
Public Class NewRecentUserDetail
    Public Key As String
    Public IsOTR As Boolean
    Public IsGroupchat As Boolean
End Class
