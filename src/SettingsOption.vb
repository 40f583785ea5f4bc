''' <summary>
''' Setting data
''' </summary>
Public Class SettingsOption

    ''' <summary>
    ''' Each property carries a SettingsAttribute whose Type string is a separate key from the
    ''' property name. Renaming a property leaves its key unchanged, while editing a Type string
    ''' changes the key. The initializers set the values a new instance starts with, and nothing in
    ''' this class validates any value.
    ''' </summary>
    <SettingsAttribute(Type:="chkHidePhoto")>
    Public Property HidePhoto As Boolean = False

    ''' <summary>
    ''' WindowView, Popup, ChatHistory and Language hold free text, so a misspelt value is stored as
    ''' given.
    ''' </summary>
    <SettingsAttribute(Type:="WindowView")>
    Public Property WindowView As String = "Tabbed"

    <SettingsAttribute(Type:="chkFavouriteUsers")>
    Public Property FavouriteUsers As Boolean = False

    <SettingsAttribute(Type:="chkAutocopy")>
    Public Property AutoCopy As Boolean = True

    <SettingsAttribute(Type:="chkChatidle")>
    Public Property ChatIdle As Boolean = False

    <SettingsAttribute(Type:="chkBottom")>
    Public Property Bottom As Boolean = False

    <SettingsAttribute(Type:="cboPopup")>
    Public Property Popup As String = "In Minimized State"

    <SettingsAttribute(Type:="cboChatHistory")>
    Public Property ChatHistory As String = "Today"

    <SettingsAttribute(Type:="chkPath")>
    Public Property NetworkPath As Boolean = False

    ''' <summary>
    ''' The keys from "colormode" to "echocancel" are lower case without the chk or cbo prefix, so
    ''' keys follow no single pattern.
    ''' </summary>
    <SettingsAttribute(Type:="colormode")>
    Public Property ColorMode As String = "2"

    <SettingsAttribute(Type:="sharecursor")>
    Public Property ShareCursor As Boolean = False

    <SettingsAttribute(Type:="controldesktop")>
    Public Property ControlDesktop As Boolean = False

    ''' <summary>
    ''' UpdateInterval, like ColorMode and ChatCloseMinute, keeps a number as a string, so readers
    ''' must convert the text, for example "700" to 700.
    ''' </summary>
    <SettingsAttribute(Type:="updateinterval")>
    Public Property UpdateInterval As String = "700"

    <SettingsAttribute(Type:="duplex")>
    Public Property Duplex As Boolean = False

    <SettingsAttribute(Type:="echocancel")>
    Public Property EchoCancel As Boolean = False

    ''' <summary>
    ''' The key "chkGenexit" does not resemble ConfirmationExit, so find this setting by its Type
    ''' string.
    ''' </summary>
    <SettingsAttribute(Type:="chkGenexit")>
    Public Property ConfirmationExit As Boolean = False

    <SettingsAttribute(Type:="chkSpellCheck")>
    Public Property SpellCheck As Boolean = True

    <SettingsAttribute(Type:="chkClickChat")>
    Public Property ClickChat As Boolean = False

    ''' <summary>
    ''' ShowPopupMessage uses the key "chkGenpopup", which is distinct from Popup's "cboPopup".
    ''' </summary>
    <SettingsAttribute(Type:="chkGenpopup")>
    Public Property ShowPopupMessage As Boolean = True

    <SettingsAttribute(Type:="chkStatuspopup")>
    Public Property StatusPopup As Boolean = True

    <SettingsAttribute(Type:="chkStartup")>
    Public Property LoadStartup As Boolean = True

    <SettingsAttribute(Type:="chkIdle")>
    Public Property ShowIdle As Boolean = False

    <SettingsAttribute(Type:="cboIdle")>
    Public Property IdleMinute As String = String.Empty

    <SettingsAttribute(Type:="cboChatclose")>
    Public Property ChatCloseMinute As String = "10"

    <SettingsAttribute(Type:="cboLanguage")>
    Public Property Language As String = "English"

    <SettingsAttribute(Type:="chkOfflineUser")>
    Public Property OfflineUser As Boolean = True

    <SettingsAttribute(Type:="serverip")>
    Public Property ServerIP As String = String.Empty

End Class
