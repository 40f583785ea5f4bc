''' <summary>
''' Carries one set of client settings as a plain data holder. Each member is an auto-implemented
''' read-write property with no checks. All but LinkserverPort are strings that start as
''' String.Empty, so an unset option cannot be told apart from one set to empty text. Names mostly
''' match the keys in ConfigOptTypes, but not one to one: Password differs from the key Passw, and
''' IsDebug from Debug. The single Linkserver key stands beside LinkserverIPs, LinkserverIP and
''' LinkserverPort, and RecentRefreshInterval has no property here.
''' </summary>
NotInheritable Friend Class ConfigOpt

    Public Property LinkserverIPs As String = String.Empty
    Public Property LinkserverIP As String = String.Empty
    ''' <summary>
    ''' This is the only member that is not a string, and it starts at 0 until set.
    ''' </summary>
    Public Property LinkserverPort As Integer
    Public Property UserName As String = String.Empty
    Public Property Password As String = String.Empty
    Public Property ProfilePicture As String = String.Empty
    Public Property FavoritesTab As String = String.Empty
    Public Property RecentTab As String = String.Empty
    Public Property WindowView As String = String.Empty
    Public Property ChatView As String = String.Empty
    Public Property ConfirmExit As String = String.Empty
    Public Property WindowsStartup As String = String.Empty
    Public Property SpellChecker As String = String.Empty
    Public Property SingleClickChat As String = String.Empty
    Public Property ShowIdle As String = String.Empty
    Public Property IdleInterval As String = String.Empty
    Public Property StatusNotification As String = String.Empty
    Public Property OfflineUsersGroup As String = String.Empty
    Public Property SignOutAll As String = String.Empty
    Public Property SoundLogin As String = String.Empty
    Public Property SoundLogout As String = String.Empty
    Public Property SoundMessage As String = String.Empty
    Public Property SoundRing As String = String.Empty
    Public Property SoundBuzz As String = String.Empty
    Public Property MinimizeIdle As String = String.Empty
    Public Property HistoryDefault As String = String.Empty
    Public Property NewChatPopup As String = String.Empty
    Public Property NewMessagePopup As String = String.Empty
    Public Property AutoCopyText As String = String.Empty
    Public Property ConvertNetworkPath As String = String.Empty
    Public Property LeaveGroupChat As String = String.Empty
    Public Property IncludeOfflineUsersGroup As String = String.Empty
    Public Property AutoSwitchNewTab As String = String.Empty
    Public Property RDColor As String = String.Empty
    Public Property RDInterval As String = String.Empty
    Public Property RDShareCursor As String = String.Empty
    Public Property RDAllowControl As String = String.Empty
    Public Property DuplexMode As String = String.Empty
    Public Property EchoCancellation As String = String.Empty
    Public Property ShowToolbar As String = String.Empty
    Public Property ShowUserPopupMessage As String = String.Empty
    Public Property IsDebug As String = String.Empty
    Public Property MultipleClient As String = String.Empty
    Public Property DefaultLanguage As String = String.Empty
    Public Property VoiceRecord As String = String.Empty

End Class
