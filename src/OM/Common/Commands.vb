' Command codes (attribute cmd / cmd2) of call requests between clients.
Namespace Global.OM.Common.Commands

    Public Enum CAD
        StartVoiceCall = 1
        StartVideoChatcmd = 2
        ' A codec reply for a video request carries the video request's code.
        videocall = 2
        desktopshare = 3
    End Enum

End Namespace
