''' <summary>
''' Names eleven fields, MessageID through IsFile, which take the implicit values zero to ten.
''' </summary>
Friend Enum CsvStarLogEnum
    MessageID
    UserID
    GroupChatKey
    Type
    CreatedTime
    MessageCreatedTime
    DisplayName
    Message
    IsGroupChat
    IsChatRoom
    IsFile
End Enum
