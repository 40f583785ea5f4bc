''' <summary>
''' Fixed values shared across the client: the web API and UDP server ports, placeholder and status
''' texts, the default font, and name fragments and keys for conference, group file and chat room
''' identifiers.
''' </summary>
NotInheritable Friend Class Constants

    Public Const WEB_API_PORT As Short = 14125
    Public Const UDP_SERVER_PORT As Short = 14129
    Public Const NOT_DELIVERED_YET As String = "Not delivered yet!"
    Public Const PERSONAL_MESSAGE As String = "Enter Personal Message"
    Public Const DEFAULT_FONT As String = "Segoe UI"
    Public Const CONFERENCE As String = "conference."
    Public Const GROUP_FILE As String = "@groupfile."
    Public Const LANVELIN_LIVE_HELP As String = "LANVELIN Live Help"
    ''' <summary>
    ''' TORTATRO and MESSENGER differ only in case.
    ''' </summary>
    Public Const TORTATRO As String = "TORTATRO"
    Public Const MESSENGER As String = "TortaTro"
    Public Const CHAT_ROOM As String = "chatroom"
    Public Const CHAT_ROOM_NAME As String = "chatroomname"
End Class
