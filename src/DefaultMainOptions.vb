''' <summary>
''' Default values for every user preference, each set by its property initializer. Each value is
''' stored under the Type key of its Settings attribute, not under the property name. So
''' ShowPopupMessage, stored as chkGenpopup, can be renamed without touching saved values. Changing
''' a key string means values saved under the old key no longer match. Numbers such as
''' ChatCloseMinute, FontSize and the chat window position and size are kept as text, so readers
''' must parse them. For example, ChatWidth is "450". The sound file defaults are computed from the
''' folder of the running executable when an instance is created, for example login.wav beside the
''' executable.
''' </summary>
Friend Class DefaultMainOptions
    ''' <summary>
    ''' VoiceServerIP
    ''' </summary>
    <Settings(Type:="voiceserverip")>
    Public Property voiceserverip As String = String.Empty


    ''' <summary>
    ''' Get or Set the Groups Which is Hide in LiveHelp
    ''' </summary>
    <Settings(Type:="HideGroups", IsBigValue:=True)>
    Public Property HideGroups As String = String.Empty


    ''' <summary>
    ''' this value represent that, popup on every new message received
    ''' </summary>
    <Settings(Type:="chkGenpopup")>
    Public Property ShowPopupMessage As Boolean = False

    ''' <summary>
    ''' Status popups are on by default, while popups for every new message are off.
    ''' </summary>
    <Settings(Type:="chkStatuspopup")>
    Public Property StatusPopup As Boolean = True

    ''' <summary>
    ''' Play login sound chime when user online
    ''' </summary>
    <Settings(Type:="chklogin")>
    Public Property IsLoginSound As Boolean = True

    ''' <summary>
    ''' Play Logout sound chime when user go offline
    ''' </summary>
    <Settings(Type:="chklogout")>
    Public Property IsLogoutSound As Boolean = True

    ''' <summary>
    ''' Play Message Chime when new message arrives
    ''' </summary>
    <Settings(Type:="chkmessage")>
    Public Property IsMessageSound As Boolean = True


    ''' <summary>
    ''' Play ring sound chime when new chat is arrive
    ''' </summary>
    <Settings(Type:="chkring")>
    Public Property IsRingSound As Boolean = True

    ''' <summary>
    ''' Play Buzz Sound
    ''' </summary>
    <Settings(Type:="chkBuzz")>
    Public Property IsBuzzSound As Boolean = True

    ''' <summary>
    ''' Off by default, as are ShowToolBar and PinMsgWindow below.
    ''' </summary>
    <Settings(Type:="HideWhenMinimized")>
    Public Property HideWhenMinimized As Boolean = False
    <Settings(Type:="ShowToolBar")>
    Public Property ShowToolBar As Boolean = False
    <Settings(Type:="PinMsgWindow")>
    Public Property PinMsgWindow As Boolean = False

    ''' <summary>
    ''' Show Only Open Chats.
    ''' </summary>
    <Settings(Type:="ShowOnlyOpenedChats")>
    Public Property ShowOnlyOpenedChats As Boolean = False

    ''' <summary>
    ''' The layout is kept as text, and the default is the tabbed view.
    ''' </summary>
    <Settings(Type:="WindowView")>
    Public Property WindowView As String = "Tabbed"

    ''' <summary>
    ''' Load Program on startup
    ''' </summary>
    <Settings(Type:="chkStartup")>
    Public Property LoadStartup As Boolean = True


    ''' <summary>
    ''' Program Language
    ''' </summary>
    <Settings(Type:="cboLanguage")>
    Public Property Language As String = "English"

    ''' <summary>
    ''' is Network Path Enabled
    ''' </summary>
    <Settings(Type:="chkPath")>
    Public Property NetworkPath As Boolean = False

    ''' <summary>
    ''' Represent the unread mail count
    ''' </summary>
    <Settings(Type:="unreadmailcount")>
    Public Property UnreadMailcount As Integer = 0

    ''' <summary>
    ''' Represent whether to copy all chat after ended
    ''' </summary>
    <Settings(Type:="chkAutocopy")>
    Public Property AutoCopy As Boolean = True

    <Settings(Type:="chkChatidle")>
    Public Property ChatIdle As Boolean = False


    ''' <summary>
    ''' Represent whether to enable SpellCheck
    ''' </summary>
    <Settings(Type:="chkSpellCheck")>
    Public Property SpellCheck As Boolean = True


    ''' <summary>
    ''' Represent whether to paste clipboard content after right click
    ''' </summary>
    <Settings(Type:="chkClickChat")>
    Public Property ClickChat As Boolean = False

    ''' <summary>
    ''' to check whether to bring chat to bottom on message send
    ''' </summary>
    <Settings(Type:="chkBottom")>
    Public Property Bottom As Boolean = False


    ''' <summary>
    ''' to check whether leave GC
    ''' </summary>
    <Settings(Type:="chkLeaveGC")>
    Public Property LeaveGC As Boolean = False

    <Settings(Type:="chkAddOffline")>
    Public Property AddOffline As Boolean = True


    ''' <summary>
    ''' to check whether to save log from server
    ''' </summary>
    <Settings(Type:="chkSaveLog")>
    Public Property SaveLog As Boolean = True


    ''' <summary>
    ''' to check wheter to close chat if unused
    ''' </summary>
    <Settings(Type:="chkChatclose")>
    Public Property Chatclose As Boolean = False

    ''' <summary>
    ''' setting for how much minutes remaining unused chat close
    ''' </summary>
    <Settings(Type:="cboChatclose")>
    Public Property ChatCloseMinute As String = "10"


    ''' <summary>
    ''' To Save received message to particular folder configured
    ''' </summary>
    <Settings(Type:="ReceivedFolderPath")>
    Public Property ReceivedFolderPath As String = ""

    ''' <summary>
    ''' setting for when to popup chat
    ''' </summary>
    <Settings(Type:="cboPopup")>
    Public Property Popup As String = "In Minimized State"

    ''' <summary>
    ''' setting for how much days chat to be downloaded when reopen
    ''' </summary>
    <Settings(Type:="cboChatHistory")>
    Public Property ChatHistory As String = "Today"


    ''' <summary>
    ''' fint color of chat rich text box
    ''' </summary>
    <Settings(Type:="ChatFontColor")>
    Public Property FontColor As String = "black"

    ''' <summary>
    ''' font Underline property of chat rich text box
    ''' </summary>
    <Settings(Type:="ChatFontUnderline")>
    Public Property FontUnderline As String = "none"


    ''' <summary>
    ''' font italic of chat rich text box
    ''' </summary>
    <Settings(Type:="ChatFontItalic")>
    Public Property FontItalic As String = "Normal"


    ''' <summary>
    ''' font Bold of chat rich text box
    ''' </summary>
    <Settings(Type:="ChatFontBold")>
    Public Property FontBold As String = "Normal"

    ''' <summary>
    ''' font Name of chat rich text box
    ''' </summary>
    <Settings(Type:="ChatFontName")>
    Public Property FontName As String = "Segoe UI"

    ''' <summary>
    ''' font Size of chat rich text box
    ''' </summary>
    <Settings(Type:="ChatFontSize")>
    Public Property FontSize As String = "10"

    ''' <summary>
    ''' to check whether chat is Maximized
    ''' </summary>
    <Settings(Type:="ChatMax")>
    Public Property ChatMax As String = "N"


    ''' <summary>
    ''' Chattop for chat form
    ''' </summary>
    <Settings(Type:="ChatTop")>
    Public Property ChatTop As String = "200"


    ''' <summary>
    ''' ChatLeft for chat form
    ''' </summary>
    <Settings(Type:="ChatLeft")>
    Public Property ChatLeft As String = "200"

    ''' <summary>
    ''' ChatWidth for chat form
    ''' </summary>
    <Settings(Type:="ChatWidth")>
    Public Property ChatWidth As String = "450"


    ''' <summary>
    ''' ChatHeight for chat form
    ''' </summary>
    <Settings(Type:="ChatHeight")>
    Public Property ChatHeight As String = "500"


    ''' <summary>
    ''' to store login sound file location
    ''' </summary>
    <Settings(Type:="loginsoundfile")>
    Public Property LoginSound As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Application.ExecutablePath), "login.wav")

    ''' <summary>
    ''' to store logout sound file location
    ''' </summary>
    <Settings(Type:="logoutsoundfile")>
    Public Property LogoutSound As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Application.ExecutablePath), "logout.wav")

    ''' <summary>
    ''' to store message sound file location
    ''' </summary>
    <Settings(Type:="messagesoundfile")>
    Public Property MessageSound As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Application.ExecutablePath), "message.wav")


    ''' <summary>
    ''' to store ring sound file location
    ''' </summary>
    <Settings(Type:="ringsoundfile")>
    Public Property RingSound As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Application.ExecutablePath), "RING.wav")

    ''' <summary>
    ''' to store Buzz sound file Location
    ''' </summary>
    <Settings(Type:="buzzsoundfile")>
    Public Property BuzzSound As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Application.ExecutablePath), "Buzz.wav")

    ''' <summary>
    ''' to store message Sound Device
    ''' </summary>
    <Settings(Type:="MessageSoundDevice")>
    Public Property MessageSoundDevice As String = String.Empty

    ''' <summary>
    ''' to store whther signout is true or false
    ''' </summary>
    <Settings(Type:="chkSignOut")>
    Public Property SignOut As Boolean = False

    ''' <summary>
    ''' Disable activate chat every time the new chat is arrive
    ''' </summary>
    <Settings(Type:="DisableNewChatActive")>
    Public Property DisableNewChatActive As Boolean = False

    ''' <summary>
    ''' to store either offline user is displayed
    ''' </summary>
    <Settings(Type:="chkOfflineUser")>
    Public Property OfflineUser As Boolean = True


    ''' <summary>
    ''' to auto switch new Tab if new chat arrrived
    ''' </summary>
    <Settings(Type:="AutoSwitchNewTab")>
    Public Property AutoSwitchNewTab As Boolean = True

    ''' <summary>
    ''' Server Less Communication
    ''' </summary>
    <Settings(Type:="ServerLessCommunication")>
    Public Property ServerLessCommunication As Boolean = False

    ''' <summary>
    ''' show previous Group chat messages
    ''' </summary>
    <Settings(Type:="PreviousGroupChatMessage")>
    Public Property PreviousGroupChatMessage As Boolean = False

    ''' <summary>
    ''' No initializer, so it starts at 0 like any Short.
    ''' </summary>
    <Settings(Type:="ChatTheme")>
    Public Property ChatTheme As Short

    ''' <summary>
    ''' No initializer, so it starts as Nothing rather than String.Empty like the other text
    ''' settings. Code reading it must allow for Nothing.
    ''' </summary>
    <Settings(Type:="ChatThemeFile")>
    Public Property ChatThemeFile As String

    <Settings(Type:="AllowEnter")>
    Public Property AllowEnter As Boolean = False

    ''' <summary>
    ''' Starts as String.Empty, unlike ChatThemeFile, which starts as Nothing.
    ''' </summary>
    <Settings(Type:="ServerVersion")>
    Public Property ServerVersion As String = String.Empty

End Class
