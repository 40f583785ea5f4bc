''' <summary>
''' FileType marks a file as sent or received, and FILE_DETAIL names twelve fields numbered zero to
''' eleven.
''' </summary>
Friend Enum FileType
    Send
    Receive
End Enum
Friend Enum FILE_DETAIL
    FromKey
    FromResource
    FromDisplayname
    SilentMode
    CustomFoler
    MessageID
    ChatRoom
    EncKey
    OrgHash
    RetryFile
    CreatedTime
    FileDescription
End Enum
