''' <summary>
''' Lists the kinds of chat tool, ending with DEFAULT, whose implicit value is eleven.
''' </summary>
Friend Enum ChatToolsType
    VOICE_CHAT
    SCREEN_CLIPPER
    PRESET_MESSAGE
    BUZZ
    OTR
    ACKNOWLEDGE_MESSAGE
    FILE_SEND
    SHARE_SCREEN
    VIDEO_CHAT
    AUDIO_RECORD
    VIDEO_CONFERENCE
    [DEFAULT]
End Enum
