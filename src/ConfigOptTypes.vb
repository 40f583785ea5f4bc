''' <summary>
''' Collects the setting key strings in one place, and every value is the same text as its
''' constant's name. Because these are Const, each value is compiled into the code that uses it. The
''' set does not line up one to one with the properties of ConfigOpt. Linkserver is one key, while
''' ConfigOpt has three Linkserver properties. Passw and Debug differ from the property names
''' Password and IsDebug, and RecentRefreshInterval has no matching property. The order of keys also
''' differs from ConfigOpt, so match them by name rather than by position when adding or renaming a
''' setting.
''' </summary>
NotInheritable Friend Class ConfigOptTypes

    Public Const Linkserver As String = "Linkserver"
    Public Const Username As String = "Username"
    Public Const Passw As String = "Passw"
    Public Const ProfilePicture As String = "ProfilePicture"
    Public Const FavoritesTab As String = "FavoritesTab"
    Public Const RecentTab As String = "RecentTab"
    Public Const WindowView As String = "WindowView"
    Public Const ChatView As String = "ChatView"
    Public Const ConfirmExit As String = "ConfirmExit"
    Public Const ShowToolbar As String = "ShowToolbar"
    Public Const ShowUserPopupMessage As String = "ShowUserPopupMessage"
    Public Const StatusNotification As String = "StatusNotification"
    Public Const WindowsStartup As String = "WindowsStartup"
    Public Const SpellChecker As String = "SpellChecker"
    Public Const SingleClickChat As String = "SingleClickChat"
    Public Const ShowIdle As String = "ShowIdle"
    Public Const IdleInterval As String = "IdleInterval"
    Public Const OfflineUsersGroup As String = "OfflineUsersGroup"
    Public Const SignOutAll As String = "SignOutAll"
    Public Const SoundLogin As String = "SoundLogin"
    Public Const SoundLogout As String = "SoundLogout"
    Public Const SoundMessage As String = "SoundMessage"
    Public Const SoundRing As String = "SoundRing"
    Public Const SoundBuzz As String = "SoundBuzz"
    Public Const DefaultLanguage As String = "DefaultLanguage"
    Public Const MinimizeIdle As String = "MinimizeIdle"
    Public Const HistoryDefault As String = "HistoryDefault"
    Public Const NewChatPopup As String = "NewChatPopup"
    Public Const NewMessagePopup As String = "NewMessagePopup"
    Public Const AutoCopyText As String = "AutoCopyText"
    Public Const ConvertNetworkPath As String = "ConvertNetworkPath"
    Public Const LeaveGroupChat As String = "LeaveGroupChat"
    Public Const IncludeOfflineUsersGroup As String = "IncludeOfflineUsersGroup"
    Public Const AutoSwitchNewTab As String = "AutoSwitchNewTab"
    Public Const RDColor As String = "RDColor"
    Public Const RDInterval As String = "RDInterval"
    Public Const RDShareCursor As String = "RDShareCursor"
    Public Const RDAllowControl As String = "RDAllowControl"
    Public Const DuplexMode As String = "DuplexMode"
    Public Const EchoCancellation As String = "EchoCancellation"
    Public Const Debug As String = "Debug"
    Public Const MultipleClient As String = "MultipleClient"
    Public Const VoiceRecord As String = "VoiceRecord"
    Public Const RecentRefreshInterval As String = "RecentRefreshInterval"

End Class
