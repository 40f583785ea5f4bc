' A chat room as the chat room lists show it: id, name, room key and photo path.
Namespace Global.OM
    Partial Public Module ChatCommands
        Public Class ChatRoomInfo
            Public Property ChatRoomID As Long
            Public Property ChatRoomName As String
            Public Property ChatRoomKey As String
            Public Property PhotoPath As String
        End Class
    End Module
End Namespace
