''' <summary>
''' Names six fields, Type through Arg1, which take the implicit values zero to five.
''' </summary>
Friend Enum CsvActivityLogEnum
    Type
    MessageID
    UserID
    GroupChatKey
    CreatedTime
    Arg1
End Enum
