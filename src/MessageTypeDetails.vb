''' <summary>
''' Plain holder for a chat target: user ID, key, name, room and group flags, and extends args.
''' </summary>
Public Class MessageTypeDetails
    Public UserId As Long
    Public Key As String

    Public DisplayName As String

    Public IsChatRoom As Boolean
    Public IsGroupChat As Boolean
    Public ExtendsArg As ExtendsChatArgs
End Class
