''' <summary>
''' Gathers the lowercase attribute names used in packets, each a compile-time string constant.
''' Member names are longer than their values, for example NETWORK_ID is nid and CHAT_ROOM_NAME is
''' croomname, so search for the short text when tracing an attribute.
''' </summary>
NotInheritable Friend Class PacketAttributes
    Public Const STAR As String = "star"
    Public Const ACTIVE_DEVICE As String = "device"
    Public Const AUTO_DOWNLOAD As String = "autodownload"
    Public Const AT_NOTIFICATION As String = "atnotification"
    Public Const CHAT_ROOM_NAME As String = "croomname"
    Public Const MINIFY As String = "minify"
    Public Const NETWORK_ID As String = "nid"
    Public Const NETWORK_SESSION_ID As String = "nsid"
    Public Const UPDATED_DATE As String = "udate"
    Public Const REFRESH As String = "refresh"
    Public Const IS_HTML As String = "ishtml"
    Public Const REMOTE_SERVER As String = "remoteserver"
    Public Const SYNC_PERSONAL_MESSAGE As String = "syncpersonalmessage"
    Public Const CODEC_SETTINGS As String = "codecsettings"
End Class
