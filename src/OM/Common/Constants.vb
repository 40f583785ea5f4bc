' Constants of the framework: names of the fixed groups of the user list and message type codes (attribute mt).
Namespace Global.OM.Common

    Public Module Constants

        Public Const ConstGroupOnlineUsers As String = "Online Users"
        Public Const ConstGroupOfflineUsers As String = "Offline Users"
        Public Const ConstGroupChatRooms As String = "Chat Rooms"
        ' Parent group of the custom groups.
        Public Const ConstGroupGroups As String = "Groups"

    End Module

    ''' <summary>mt of a request for a user's chat history from the server.</summary>
    Public Enum UserLogType
        AllLog = 14
    End Enum

    ''' <summary>mt of notices about changed content.</summary>
    Public Enum MessageContentType
        ' A chat room photo (file) was changed.
        MODIFIED_FILE = 16
    End Enum

End Namespace
