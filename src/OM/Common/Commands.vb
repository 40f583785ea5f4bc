' Command codes (attribute cmd / cmd2) of call requests between clients: the same numbers as the
' requests' closes (cmd 56 voice, 55 video, 54 desktop).
Namespace Global.OM.Common.Commands

    Public Enum CAD
        StartVoiceCall = 56
        StartVideoChatcmd = 55
        ' A codec reply for a video request carries the video request's code.
        videocall = 55
        desktopshare = 54
    End Enum

End Namespace
