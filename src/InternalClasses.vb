''' <summary>
''' Holds display settings. Each property carries a Settings attribute whose Type string is its key,
''' and the constructor assigns every property, so a new instance has no Nothing strings and its
''' flags hold the listed defaults rather than False.
''' </summary>
Class DisplayOptions
    Sub New()
        Email = String.Empty
        Phone = String.Empty
        HidePhoto = False
        WindowView = "Tabbed"
        FavouriteUsers = True
        RecentUsers = True
        AllUsersTab = True
        RecentTab = False
        CompactView = False
    End Sub


    ''' <summary>
    ''' The key need not match the property name. HidePhoto is tagged "chkHidePhoto" while
    ''' WindowView uses "WindowView", so renaming a property leaves its key as written, and editing
    ''' a Type string changes the key.
    ''' </summary>
    <Settings(Type:="email")> _
    Public Property Email As String

    <Settings(Type:="phone")> _
    Public Property Phone As String

    <Settings(Type:="chkHidePhoto")> _
    Public Property HidePhoto As Boolean

    ''' <summary>
    ''' WindowView is plain text defaulting to "Tabbed"; nothing in this class limits it to a fixed
    ''' set of values.
    ''' </summary>
    <Settings(Type:="WindowView")> _
    Public Property WindowView As String

    <Settings(Type:="chkFavouriteUsers")> _
    Public Property FavouriteUsers As Boolean

    <Settings(Type:="chkRecentUsers")> _
    Public Property RecentUsers As Boolean

    <Settings(Type:="AllUsersTab")> _
    Public Property AllUsersTab As Boolean

    <Settings(Type:="RecentTab")> _
    Public Property RecentTab As Boolean

    <Settings(Type:="CompactView")> _
    Public Property CompactView As Boolean
End Class

''' <summary>
''' Tool settings hold a single string keyed "voiceserverip", empty until assigned.
''' </summary>
Class ToolOptions
    Sub New()
        voiceserverip = String.Empty
    End Sub

    <Settings(Type:="voiceserverip")> _
    Public Property voiceserverip As String
End Class

''' <summary>
''' Chat tool settings hold one string, keyed "ChatToolRecent", that starts empty.
''' </summary>
Class ChatToolOptions
    Sub New()
        ChatToolRecent = String.Empty
    End Sub

    <Settings(Type:="ChatToolRecent")> _
    Public Property ChatToolRecent As String
End Class

''' <summary>
''' Chat settings mix on/off flags, tagged with "chk" keys, and text choices, tagged with "cbo"
''' keys. Every property gets a value in the constructor.
''' </summary>
Class ChatOptions
    Sub New()
        AutoCopy = True
        ChatIdle = False
        Bottom = False
        LeaveGC = False
        Popup = "In Minimized State"
        ChatHistory = "Today"
        NetworkPath = False
        AddOffline = True
        SaveLog = True
        ChatClose = False
        ' ChatCloseMinute defaults to "10" even though ChatClose defaults to False, so the minute
        ' count keeps its value independently of the flag.
        ChatCloseMinute = "10"
        AutoSwitchNewTab = True
    End Sub
    <Settings(Type:="chkAutocopy")> _
    Public Property AutoCopy As Boolean

    <Settings(Type:="chkChatidle")> _
    Public Property ChatIdle As Boolean

    <Settings(Type:="chkBottom")> _
    Public Property Bottom As Boolean

    <Settings(Type:="chkLeaveGC")> _
    Public Property LeaveGC As Boolean

    <Settings(Type:="cboPopup")> _
    Public Property Popup As String

    <Settings(Type:="cboChatHistory")> _
    Public Property ChatHistory As String

    <Settings(Type:="chkPath")> _
    Public Property NetworkPath As Boolean

    <Settings(Type:="chkAddOffline")> _
    Public Property AddOffline As Boolean

    <Settings(Type:="chkSaveLog")> _
    Public Property SaveLog As Boolean

    <Settings(Type:="chkChatclose")> _
    Public Property ChatClose As Boolean

    ''' <summary>
    ''' This key shares its stem with "chkChatclose" and differs only in prefix, so the flag and its
    ''' minute count are stored as two separate entries.
    ''' </summary>
    <Settings(Type:="cboChatclose")> _
    Public Property ChatCloseMinute As String

    <Settings(Type:="AutoSwitchNewTab")> _
    Public Property AutoSwitchNewTab As Boolean
End Class

''' <summary>
''' Remote desktop settings keep numeric-looking values such as updateinterval ("700") as String.
''' Code reading them as numbers has to convert the text.
''' </summary>
Class RemoteDesktopOptions
    Sub New()
        colormode = "2"
        sharecursor = True
        controldesktop = True
        updateinterval = "700"
    End Sub
    <Settings(Type:="colormode")> _
   Public Property colormode As String
    <Settings(Type:="sharecursor")> _
   Public Property sharecursor As Boolean
    <Settings(Type:="controldesktop")> _
   Public Property controldesktop As Boolean
    <Settings(Type:="updateinterval")> _
   Public Property updateinterval As String
End Class

''' <summary>
''' Voice chat settings give each device id and device name its own key and start them empty, so an
''' id and its name can be assigned separately.
''' </summary>
Class VoiceChatOptions
    Sub New()
        soundsystem = "5"
        inputdeviceid = String.Empty
        inputdevicename = String.Empty
        outputdevicename = String.Empty
        outputdeviceid = String.Empty
        duplex = False
        echocancel = True
        ' mastervolume and voiceactivationlevel are stored as text ("6000" and "1"), not as
        ' numbers.
        mastervolume = "6000"
        voiceactivationlevel = "1"
    End Sub
    <Settings(Type:="soundsystem")> _
 Public Property soundsystem As String
    <Settings(Type:="inputdeviceid")> _
Public Property inputdeviceid As String
    <Settings(Type:="inputdevicename")> _
    Public Property inputdevicename As String
    <Settings(Type:="outputdevicename")> _
   Public Property outputdevicename As String
    <Settings(Type:="outputdeviceid")> _
   Public Property outputdeviceid As String
    <Settings(Type:="duplex")> _
    Public Property duplex As Boolean
    <Settings(Type:="echocancel")> _
    Public Property echocancel As Boolean
    <Settings(Type:="mastervolume")> _
    Public Property mastervolume As String
    <Settings(Type:="voiceactivationlevel")> _
    Public Property voiceactivationlevel As String
End Class

''' <summary>
''' This class holds a second set of device fields parallel to VoiceChatOptions, under keys prefixed
''' "success". The keys are all lowercase, while the property names use mixed case.
''' </summary>
Class VoiceChatSuccessDeviceOptions
    Sub New()
        successInputDeviceID = String.Empty
        successInputDeviceName = String.Empty
        successOutputDeviceName = String.Empty
        successOutputDeviceID = String.Empty
        successduplex = False
    End Sub
    <Settings(Type:="successinputdeviceid")> _
Public Property successInputDeviceID As String
    <Settings(Type:="successinputdevicename")> _
    Public Property successInputDeviceName As String
    <Settings(Type:="successoutputdevicename")> _
   Public Property successOutputDeviceName As String
    <Settings(Type:="successoutputdeviceid")> _
   Public Property successOutputDeviceID As String
    <Settings(Type:="successduplex")> _
 Public Property successduplex As Boolean
End Class

''' <summary>
''' Video settings are all strings. Camera, device and capture format start empty, while quality and
''' bitrate start as the text "20" and "0".
''' </summary>
Class VideochatOptions
    Sub New()
        camera = String.Empty
        deviceid = String.Empty
        captureformat = String.Empty
        captureformatkey = String.Empty
        codec = "codec"
        quality = "20"
        bitrate = "0"
    End Sub
    <Settings(Type:="camera")> _
    Public Property camera As String
    <Settings(Type:="deviceid")> _
    Public Property deviceid As String
    <Settings(Type:="captureformat")> _
   Public Property captureformat As String
    <Settings(Type:="captureformatkey")> _
    Public Property captureformatkey As String
    <Settings(Type:="codec")> _
    Public Property codec As String
    <Settings(Type:="quality")> _
   Public Property quality As String
    <Settings(Type:="bitrate")> _
    Public Property bitrate As String
End Class


''' <summary>
''' General settings tag most booleans with "chk" keys and the two text values with "cbo" keys. Most
''' flags default to True, while ConfirmationExit, ClickChat, ShowIdle and SignOut default to False.
''' </summary>
Class GeneralOptions
    Sub New()
        ConfirmationExit = False
        SpellCheck = True
        ClickChat = False
        ShowPopupMessage = True
        StatusPopup = True
        IsLoginSound = True
        IsLogoutSound = True
        IsMessageSound = True
        IsRingSound = True
        IsBuzzSound = True
        LoadStartup = True
        ShowIdle = False
        ' IdleMinute starts as an empty string rather than a number, alongside ShowIdle defaulting
        ' to False.
        IdleMinute = String.Empty
        Language = "English"
        OfflineUser = True
        SignOut = False
    End Sub

    <Settings(Type:="chkGenexit")> _
    Public Property ConfirmationExit As Boolean

    <Settings(Type:="chkSpellCheck")> _
    Public Property SpellCheck As Boolean

    <Settings(Type:="chkClickChat")> _
    Public Property ClickChat As Boolean

    <Settings(Type:="chkGenpopup")> _
    Public Property ShowPopupMessage As Boolean

    <Settings(Type:="chkStatuspopup")> _
    Public Property StatusPopup As Boolean

    ''' <summary>
    ''' These sound properties are only on/off switches. The file paths for the same five sounds are
    ''' held separately in SoundOptions.
    ''' </summary>
    <Settings(Type:="chklogin")> _
    Public Property IsLoginSound As Boolean

    <Settings(Type:="chklogout")> _
    Public Property IsLogoutSound As Boolean

    <Settings(Type:="chkmessage")> _
    Public Property IsMessageSound As Boolean

    <Settings(Type:="chkring")> _
    Public Property IsRingSound As Boolean

    <Settings(Type:="chkBuzz")> _
    Public Property IsBuzzSound As Boolean

    <Settings(Type:="chkStartup")> _
    Public Property LoadStartup As Boolean

    <Settings(Type:="chkIdle")> _
    Public Property ShowIdle As Boolean

    <Settings(Type:="cboIdle")> _
    Public Property IdleMinute As String

    <Settings(Type:="cboLanguage")> _
    Public Property Language As String

    <Settings(Type:="chkOfflineUser")> _
    Public Property OfflineUser As Boolean

    <Settings(Type:="chkSignOut")> _
    Public Property SignOut As Boolean

End Class

 ''' <summary>
 ''' Sound settings give each event a default .wav path, computed once per instance in the
 ''' constructor from the running executable's folder.
 ''' </summary>
 Class SoundOptions
     Sub New()
         ' For an executable at C:\App\chat.exe, GetDirectoryName returns C:\App, and the
         ' concatenation gives C:\App\login.wav. The separator is written into the literal, and
         ' the path is fixed when the object is created.
         LoginSound = System.IO.Path.GetDirectoryName(Application.ExecutablePath) & "\login.wav"
         LogoutSound = System.IO.Path.GetDirectoryName(Application.ExecutablePath) & "\logout.wav"
         MessageSound = System.IO.Path.GetDirectoryName(Application.ExecutablePath) & "\message.wav"
         ' The file names are used exactly as written, including their mixed case ("RING.wav",
         ' "Buzz.wav").
         RingSound = System.IO.Path.GetDirectoryName(Application.ExecutablePath) & "\RING.wav"
         BuzzSound = System.IO.Path.GetDirectoryName(Application.ExecutablePath) & "\Buzz.wav"
         ' MessageSoundDevice starts as an empty string, not a path; it is the only property here
         ' without a computed default.
         MessageSoundDevice = String.Empty
     End Sub

     <Settings(Type:="loginsoundfile")> _
     Public Property LoginSound As String

     <Settings(Type:="logoutsoundfile")> _
     Public Property LogoutSound As String

     <Settings(Type:="messagesoundfile")> _
     Public Property MessageSound As String

     <Settings(Type:="ringsoundfile")> _
     Public Property RingSound As String

     <Settings(Type:="buzzsoundfile")> _
     Public Property BuzzSound As String

     <Settings(Type:="MessageSoundDevice")> _
     Public Property MessageSoundDevice As String
 End Class
