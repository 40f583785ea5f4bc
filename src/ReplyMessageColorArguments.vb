' Colours of a reply/forward quote bar (CSS colour strings and the close image).
Public Class ReplyMessageColorArguments
    Public Property LeftColor As String
    Public Property DisplayNameColor As String
    Public Property MessageColor As String
    Public Property BgColor As String
    Public Property CloseImage As Image
End Class
