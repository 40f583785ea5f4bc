' cmd codes of command messages (mt 5) that have no number elsewhere: values chosen here, apart from the codes already in use.
Public Enum CommandType
    ' Load the files of the view log (sent to the own jid when the offline files are downloaded).
    ViewFilesLog = 140
    ' The server's list of the user's chat rooms (ChatRoom.RequestChatRoomLog), at sign-in and when a room of the user changes.
    ChatRoomList = 141
End Enum
