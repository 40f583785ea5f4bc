' Holds the client's process-wide settings, feature flags, folder paths and shared service objects
' as public module fields, along with helpers that read and derive values from them. Start-up
' fills the paths in two stages. SetDefaultValues sets the profile folders under Documents, or
' under local app data when Documents cannot be written. SetOMFolderPath, once a user id is known,
' sets the per-user log, temp, audio, theme and received-file folders. SetChatView picks the
' ICHAT_DESIGN renderer and builds ICHAT_TABS, which the chat-window, call and notification
' helpers then query by chat key. The other functions parse and build "id@server/resource" keys,
' format dates and versions, translate text through Util.LanguageText, and raise bottom-corner
' notifications followed by the message sound.
Imports System.Text
Imports OM.OMDB
Imports System.IO
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports System.ComponentModel
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports System.Globalization
Imports System.Xml.Serialization
Imports OM.OMDB.DTO

Public Module Modcommon
    ''' <summary>
    ''' Set by SetOMFolderPath to the Log folder inside the per-user FILE_PATH. It stays Nothing
    ''' until a user id is known.
    ''' </summary>
    Public LOG_PATH As String

    ''' <summary>
    ''' Set by SetDefaultValues to the Profile folder under the Documents root, or under local app
    ''' data when Documents is not writable. Full-size photos are stored here named by their photo
    ''' key.
    ''' </summary>
    Public PROFILE_PATH As String

    ''' <summary>
    ''' Holds the 38x38 thumbnails that GetUserPhotofromkey creates from PROFILE_PATH the first time
    ''' each photo is shown small.
    ''' </summary>
    Public PROFILE_SMALL_PATH As String

    ''' <summary>
    ''' Chat room photos sit under the user profile folder. GetGroupPhotoPath reads their Small
    ''' subfolder.
    ''' </summary>
    Public CHATROOM_PHOTO_PATH As String

    Public CHATROOM_PHOTO_SMALL_PATH As String

    ''' <summary>
    ''' Per-user temp folder for generated letter avatars. The big-photo fallbacks in GetUserPhoto
    ''' combine it with a user's PhotoLetterKey.
    ''' </summary>
    Public TEMP_LETTER_PROFILE_PATH As String

    Public PLUGIN_PATH As String

    ''' <summary>
    ''' Per-user temp folder. SetOMFolderPath deletes its DownloadProfile and DownloadFiles
    ''' subfolders on every call. GetGroupPhotoPath looks here for plugin group icons named
    ''' "&lt;plugin&gt;.png", and the recent-emoji list is kept here.
    ''' </summary>
    Public TEMP_PATH As String

    Public SCREENSHOT_PATH As String

    Public AUDIO_PATH As String

    Public THEME_PATH As String

    Public COMPANY_NAME As String

    Public CURRENTMAIN_FORM As Windows.Forms.Form

    Public CURRENTRIGHT_FORM As Windows.Forms.Form

    Public LOCAL_IP_ADDRESS As String

    ''' <summary>
    ''' SetDefaultValues sets this to True. While it is True, ActivateChatWindow and
    ''' FlashBeginChatAlways act on the main window's tabs instead of standalone chat forms, and
    ''' GetUserPhoto fades the photos of inactive tabs.
    ''' </summary>
    Public DEFAULTVIEW As Boolean

    Public EMOJISVGPATH As String

    Public EMOJIIMGPATH As String

    Public RECENTEMOJIPATH As String

    Public SHOW_POPUP_MESSAGE As Boolean

    Public SHOW_STATUS_POPUP As Boolean

    Public CONVERT_TO_NETWORK_PATH As Boolean

    Public CHAT_DESIGN As ChatDesignEnum

    Public PLUGIN_MODULES As List(Of OM.Plugin.IModule)

    Public APPLICATION_FIRST_LOAD As Boolean

    Public FILE_BLOCK As Boolean

    Public ENABLE_REMOTE_DESKTOP As Boolean

    Public ENABLE_VOICE_CHAT As Boolean

    Public ENABLE_VIDEO_CHAT As Boolean

    Public ENABLE_CONFIDENTICAL_MESSAGE As Boolean

    ''' <summary>
    ''' When True, a Mobile status is shown as Online by ToFullString, GetUserListStatus,
    ''' GetUserPhoto and GetMobileStatusImage. When False, it is shown as Offline or faded.
    ''' </summary>
    Public DISPLAY_MOBILE_STATUS_ONLINE As Boolean

    Public PREVIOUS_GROUP_CHAT_MESSAGE As Boolean

    Public DISABLE_SIGNOUT As Boolean

    Public DISABLE_EXIT As Boolean

    Public REMOTEDESKUSER As String

    Public AM_PEER_SERVER As Boolean

    Public OMDB As OMRepository

    Public OMLOGDB As OMLogRepository

    ''' <summary>
    ''' Passed as text to every MessageNotification built in this module.
    ''' </summary>
    Public ALERTCOUNT As Int64

    ''' <summary>
    ''' Only Popup changes SetActiveChatWindow's path, which then works on standalone forms. Every
    ''' other view switches tabs in the main window instead.
    ''' </summary>
    Public WINDOW_VIEW As WindowViewType

    Public USER_GRIDVIEW_DRAG_OVER As String

    ''' <summary>
    ''' Stays Nothing until the server reports its version. While it is Nothing, IsLatestServer and
    ''' every Is_Above_* check return False.
    ''' </summary>
    Public SERVER_VERSION As Version

    Public IE_VERSION As Short

    Public SAVE_FILE_ON_SERVER As Boolean

    Public END_SEARCH_LOG As Boolean

    Public END_CHAT_LOG As Boolean

    Public END_CHATROOM_LOG As Boolean

    Public LOADED_PREV_MESSAGE As Boolean

    Public SAVE_LOG_ON_SERVER As Boolean

    Public ENABLED_ACKNOWLEDGEMENT_MESSAGE As Boolean

    Public IS_WINDOWS_10 As Boolean

    Public IS_SYNC_LOG As Boolean

    Public CHAT_AUTOCOPY As Boolean

    Public EMOTION_CLICK As Boolean

    Public CHAT_IDLE As Boolean

    Public SPELL_CHECK As Boolean

    Public CHAT_KEY As String

    Public ACTIVECHAT_KEY As String

    Public CLOSECHAT_KEY As String

    Public CHAT_POPUP As String

    Public CHAT_BOTTOM As Boolean

    Public LEAVE_GROUP_CHAT As Boolean

    Public ADD_OFFLINEUSER_GROUP_CHAT As Boolean

    Public CLOSE_INACTIVE_CHAT As Boolean

    Public CHAT_HISTORY As String

    Public FOLDER_PATH As String

    Public CHAT_ESCAPE_MESSAGES As List(Of EscapeMessage)

    Public CHAT_PRESET_MESSAGES As List(Of PresetMessage)

    Public HIDE_USER_GROUPS As List(Of HideUserGroup)

    Public IS_LOGIN_SOUND As Boolean

    Public IS_LOGOUT_SOUND As Boolean

    Public IS_RING_SOUND As Boolean

    Public IS_BUZZ_SOUND As Boolean

    Public IS_MESSAGE_SOUND As Boolean

    Public MESSAGE_SOUND As String

    Public BUZZ_SOUND As String

    Public LOGIN_SOUND As String

    Public LOGOUT_SOUND As String

    Public RING_SOUND As String

    ''' <summary>
    ''' Replaced by InitPlaySoundDevice. PlayMessageSound plays MESSAGE_SOUND through it.
    ''' </summary>
    Public IPLAY_SOUND As IPlaySound

    Public CHAT_MAX As String

    Public CHAT_TOP As String

    Public CHAT_LEFT As String

    Public CHAT_WIDTH As String

    Public CHAT_HEIGHT As String

    Public DEFAULT_VIEW_WIDTH As String

    ''' <summary>
    ''' Minimum pixel widths for the main pane and the right-hand pane.
    ''' </summary>
    Public Const MAIN_MIN_WIDTH As Short = 350

    Public Const RIGHTMAIN_MIN_WIDTH As Short = 350

    Public MAIN_WIDTH As String

    Public RESTORE_WIDTH As String

    Public MAIN_RIGHT_WIDTH As String

    Public MAIN_HEIGHT As String

    Public MAIN_LOCATIONX As String

    Public MAIN_LOCATIONY As String

    Public IPLUGIN_SERVER As PluginInfo

    Public CURRENT_DPI As DPIType

    ''' <summary>
    ''' Style index passed to GetWindowLong. IsVScrollVisible and IsHScrollVisible test the returned
    ''' style bits against the scroll-bar masks below.
    ''' </summary>
    Private Const GWL_STYLE As Integer = -16

    Private Const WS_VSCROLL As Integer = &H200000 'Vertical scroll bar

    Private Const WS_HSCROLL As Integer = &H100000 'Horizontal scroll bar

    Public Const NO_MESSAGE_OFFSET_MIN As Integer = 5

    Private Const bytesPerPixel = 4

    ''' <summary>
    ''' Chat renderer chosen by SetChatView from COMPACT_CHAT_VIEW. IsDefaultFontStyle also asks it
    ''' for the default font color.
    ''' </summary>
    Public ICHAT_DESIGN As IChatView

    ''' <summary>
    ''' Chat tab manager built by SetChatView. The call, notification and window helpers use it
    ''' without a Nothing check, so SetChatView must run before any of them.
    ''' </summary>
    Public ICHAT_TABS As IChatTabs

    Public SERVER_PLUGINS As List(Of ServerPluginDetails)

    ''' <summary>
    ''' Per-user data root chosen by SetOMFolderPath. OpenReceivedFolder treats an empty value as
    ''' "paths not yet set" and builds them first.
    ''' </summary>
    Public FILE_PATH As String = ""

    ''' <summary>
    ''' Uses the ANSI entry points, which take 32-bit handles. IsVScrollVisible and IsHScrollVisible
    ''' narrow their Int64 handle with CInt before calling.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32", CharSet:=Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, EntryPoint:="SetWindowLongA")>
    Public Function SetWindowLong(ByVal hWnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    End Function

    <Runtime.InteropServices.DllImport("user32", CharSet:=Runtime.InteropServices.CharSet.Ansi, SetLastError:=True, ExactSpelling:=True, EntryPoint:="GetWindowLongA")>
    Private Function GetWindowLong(ByVal Hwnd As Integer, ByVal nIndex As Integer) As Integer
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="ShowScrollBar")>
    Public Function ShowScrollBar(ByVal hWnd As IntPtr, ByVal wBar As Integer, ByVal bShow As Integer) As Integer
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SetProcessDPIAware")>
    Public Function SetProcessDPIAware() As Boolean
    End Function

    Public MSGDRAG As String = ""

    Public FILEDRAG_PATH As String = ""

    Public CHATDRAG As String = ""

    ''' <summary>
    ''' One-shot flag. ShowUnreadMailnotify sets it just before opening a new mail, and
    ''' IsNewMailWindow clears it the first time the mail form appears.
    ''' </summary>
    Public NEWMAIL_POPUP As Boolean = False

    Public UNREAD_MAIL As Integer = 0

    Public ALERTUSER_STATUS As String = String.Empty

    Public SERVER_LESS_COMMUNICATION As Boolean = False

    Public CLICKMIN As Boolean = False

    Public HIDE_WHENMINIMIZED As Boolean = False

    ''' <summary>
    ''' Name of the language file that LoadLanguagefile loads. It is also passed to the spell-check
    ''' text setup after the table is rebuilt.
    ''' </summary>
    Public OM_LANGUAGE As String = "English"

    Public HIDE_PHOTO As Boolean = False

    Public COMPACT_CHAT_VIEW As Boolean = False

    Public FAVORITE_USERS_TAB_COLLLAPSE As Boolean = False

    Public ALL_USERS_TAB_COLLLAPSE As Boolean = False

    Public ALL_USERS_TAB_SELECTED As Boolean = True

    Public RECENT_TAB_SELECTED As Boolean = False

    Public RECENT_MOUSEHOVER As Boolean = False

    Public SHOW_FAVOURITE_USERS As Boolean = False

    Public SHOW_RECENT_USERS As Boolean = False

    Public RECENT_USERS_LOADED As Boolean = False

    Public OFFLINEUSER_SEPARATEGROUP As Boolean = False

    Public SIGN_OUT As Boolean = False

    Public DISALLOW_PASTE As Boolean = False

    Public IDLE_MIN As String = String.Empty

    Public VOICE_SERVERIP As String = String.Empty

    Public ENABLE_AUDIO_RECORD As Boolean = True

    Public ENABLE_BUZZ As Boolean = True

    Public CHANGE_EMAIL_AND_PHONE As Boolean = False

    Public CHANGE_PASSWORD As Boolean = False

    Public CHANGE_PROFILE_PICTURE As Boolean = True

    Public VIDEO_CONFERENCE_CALL As Boolean = False

    Public VIDEOCALL As Boolean = False

    Public VOICECALL As Boolean = False

    Public REMOTEDESK As Boolean = False

    ''' <summary>
    ''' Chat key whose extended arguments IsRemoteSharingRunning inspects.
    ''' </summary>
    Public REMOTEDESK_KEY As String = String.Empty

    Public REMOTEDESKRECEIVE_KEY As String = String.Empty

    Public CALLREQUEST As Boolean = False

    Public VIDEO_CONFERENCE_URL As String = "https://meet.jit.si/"

    Public IS_SSL_VOIP_SERVER As Boolean = False

    Public IS_SSL_WEB_API As Boolean = False

    Public IS_ALL_USERS_CENTRAL_LOG As Boolean = False

    ''' <summary>
    ''' Port used by both GetWebApiUrl overloads.
    ''' </summary>
    Public WEB_API_PORT As Integer = 14125

    ''' <summary>
    ''' Short string codes for call states. ClosePreviousRD passes VoiceChat or VideoChat to CloseRD
    ''' when it ends a group or room call.
    ''' </summary>
    Public Class CALLTYPE

        Public Const CallConnected As String = "G"

        Public Const RejoinChannel As String = "RE"

        Public Const CallRequest As String = "R"

        Public Const CallDefault As String = ""

        Public Const VoiceChat As String = "V"

        Public Const VideoChat As String = "E"

        Public Const RemoteDesktop As String = "RD"

        Public Const MicOff As String = "S"

    End Class

    ''' <summary>
    ''' Chat key of the current voice or video call. ClosePreviousRD finds the form and its
    ''' arguments with this key.
    ''' </summary>
    Public VOICECALL_KEY As String = String.Empty

    ''' <summary>
    ''' Chat key of a pending call request. StartRingingForVoiceCall rings on the form found with
    ''' this key.
    ''' </summary>
    Public CALLREQUEST_KEY As String = String.Empty

    ''' <summary>
    ''' SetDefaultValues writes this same value again, so start-up resets any change made to it
    ''' earlier.
    ''' </summary>
    Public TEXT_SEPARATOR As String = ">D>"

    Public SHOWLOGIN As Boolean = False

    Public SHOWCUSTOMSTATUS As Boolean = False

    Public SHOWVIDEO As Boolean = False

    Public SHOWPRESET As Boolean = False

    ''' <summary>
    ''' Nick, OnlineStatus and Size share the value 0 with Name. A SORT_VIEW set to any of them
    ''' therefore compares equal to SortType.Name, and only Name, Gender and Groups are distinct
    ''' values.
    ''' </summary>
    Enum SortType

        Name

        Gender

        Groups

        ' The views below order users by name without departments, like Name.
        Nick = Name

        OnlineStatus = Name

        Size = Name

    End Enum

    Public FILE_SERVER_PORT As Integer = 15220

    Public UDP_LOCAL_SERVER_PORT As Integer = 15221

    Public PEER_SERVER_PORT As Integer = 15222

    Public UDP_255 As String = "255.255.255.255"

    Public HAVE_NEW_MESSAGE_COUNT_RECENT As Boolean = False

    Public SORT_VIEW As SortType = SortType.Groups

    ''' <summary>
    ''' Copied from OM.Common.Modcommon when this module initializes. LoadLanguagefile looks for it
    ''' inside language keys.
    ''' </summary>
    Public PRODUCT_NAME As String = OM.Common.Modcommon.PRODUCT_NAME

    Public PRODUCT_FOLDER_NAME As String = OM.Common.Modcommon.PRODUCT_FOLDER_NAME

    ''' <summary>
    ''' Evaluated once, during module initialization, by calling GetExeName.
    ''' </summary>
    Public PRODUCT_EXE_NAME As String = GetExeName()

    Public IS_CUSTOM_CLIENT As Boolean = False

    Public IS_AUTO_SWITCH_NEW_TAB As Boolean = True

    Public OFFLINE_FILE_LIST As New List(Of String)

    Public ENABLED_CREATE_CHATROOM As Boolean = True

    Public ENABLED_EDIT_DELETE_MESSAGES As Boolean = True

    ''' <summary>
    ''' Pixel threshold and target size for CheckProfileImageAndResize. A photo both wider and
    ''' taller than this is resized down to it.
    ''' </summary>
    Public PROFILE_SIZE As Short = 200

    Public CLICK_CHAT As Boolean = False

    Public HIDE_MIN As Boolean = False

    Public SHOW_TOOLBAR As Boolean = False

    Public PIN_MSGWINDOW As Boolean = False

    Public SHOWONLY_OPENEDCHATS As Boolean = False

    Public FILECHAT_KEY As String = ""

    ''' <summary>
    ''' Cleared by ClearAutoSwitchNewTabKey.
    ''' </summary>
    Public FCHAT_KEY As String = String.Empty

    Public MAIN_CLOSE As Boolean = False

    Public CHATLOG_SAVE As Boolean = True

    Public CLOSE_INACTIVE_CHAT_MIN As Integer = 10

    Public CHAT_TOOL_RECENT As String = Nothing

    Public ALLOW_ENTER As Boolean = False

    Public MESSAGE_SOUND_DEVICE As String = String.Empty

    Public CHAT_FONT_COLOR As String = "#000000"

    Public CHAT_FONT_UNDERLINE As String = "none"

    Public CHAT_FONT_ITALIC As String = "Normal"

    Public CHAT_FONT_BOLD As String = "Normal"

    Public CHAT_FONT_NAME As String = "Segoe UI"

    Public CHAT_FONT_SIZE As String = "10"

    Public CLOSE_CANCEL As Boolean = False

    Public CLOSETAB_CANCEL As Boolean = False

    Public RESTORE_CHANGE As Boolean = False

    Public IS_EXPAND_RIGHT_SIDE_PLUGIN As Boolean = True

    Public MINTABWIDTH As Integer = 150

    Public MROW As Integer = -1

    Public IDLECOUNT As Integer = 0

    Public NON_DISTURB_MINIMUM_TIME As Short = 30

    Public NON_DISTURB_MAXIMUM_TIME As Short = 200

    Public IS_BROWSER_CHAT_TABS As Boolean = True

    Public IS_ENABLED_IP_RANGE As Boolean = True

    Public HIDE_USER_PROFILE As Boolean = False

    Public DISPLAY_ALL_USERS_TAB As Boolean = True

    Public CAN_CHANGE_CHAT_BACKGROUND As Boolean = True

    ''' <summary>
    ''' Used to initialize PRODUCT_EXE_NAME. Both branches and the fall-through after the Catch
    ''' return the same fixed name.
    ''' </summary>
    Public Function GetExeName() As String

        Try

            If HaveProductName() Then

                Return "TortaTro"

            Else

                Return "TortaTro"

            End If

        Catch ex As Exception
        End Try
        Return "TortaTro"

    End Function


    ''' <summary>
    ''' Builds the status text shown in the user list. Online users get just the translated status.
    ''' For any other status, Mobile is first mapped to Online or Offline according to
    ''' DISPLAY_MOBILE_STATUS_ONLINE. Then, if StatusTime holds a real date, a suffix is added: the
    ''' time for today, "Yesterday", or otherwise the date, giving text such as "Away  | Yesterday".
    ''' It returns Nothing after logging if anything throws.
    ''' </summary>
    Public Function GetUserListStatus(ByVal u As OM.User.User) As String

        Try

            Dim ts As String = ""
            Dim statust As String = ""

            If u.UserStatus <> OM.User.UserStatus.Online Then

                statust = ChangeLanguageForText(Modcommon.ToFullString(u.UserStatus))
                If u.UserStatus = OM.User.UserStatus.Mobile Then

                    If DISPLAY_MOBILE_STATUS_ONLINE Then

                        statust = ChangeLanguageForText(Modcommon.ToFullString(OM.User.UserStatus.Online))

                    Else

                        statust = ChangeLanguageForText(Modcommon.ToFullString(OM.User.UserStatus.Offline))

                    End If

                End If

                ' A year of 1900 or earlier means no status time was recorded. The code then falls
                ' through to the plain translated status below, where Mobile goes through
                ' ToFullString's own mapping instead of the Offline branch above.
                If u.StatusTime.Year > 1900 Then

                    Dim dt As String
                    ' DateDiff counts calendar-day boundaries, so 0 is today and 1 is yesterday. A
                    ' StatusTime in the future gives a negative count and lands in Case Else.
                    Select Case DateDiff(DateInterval.Day, u.StatusTime.Date, Now.Date)

                        Case 0 : dt = u.StatusTime.ToShortTimeString
                        Case 1 : dt = "Yesterday"
                        ' Assigning the Date to a String uses VB's current-culture conversion. A
                        ' midnight time part is left out of the text.
                        Case Else : dt = u.StatusTime.Date

                    End Select


                    ts = String.Format("  | {0}", dt)

                    Return statust + ts

                End If

            End If

            Return ChangeLanguageForText(Modcommon.ToFullString(u.UserStatus))


        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' Sets the profile folder paths and runs the start-up helpers before any user is known.
    ''' SetOMFolderPath fills the per-user folders later. Any failure is logged, and the steps after
    ''' it are skipped.
    ''' </summary>
    Public Sub SetDefaultValues()
        Try
            Dim folderPath As String = OM.Plugin.KnownFolders.GetPath(OM.Plugin.KnownFolder.Documents)

            ' Documents is the preferred root for profile photos. If it cannot be written, the
            ' local application data folder is used instead.
            If Not OM.Common.Func.IsDirectoryWritable(folderPath, False) Then

                folderPath = OM.Plugin.KnownFolders.GetPath(OM.Plugin.KnownFolder.LocalApplicationDataDirectory)

            End If

            Dim di As String = Path.Combine(folderPath, PRODUCT_FOLDER_NAME)

            'Create TortaTro folder in Local Folder
            OM.Common.Func.CreateDir(Path.Combine(OM.Plugin.KnownFolders.GetPath(OM.Plugin.KnownFolder.LocalApplicationDataDirectory), PRODUCT_FOLDER_NAME))

            TEXT_SEPARATOR = ">D>"

            DEFAULTVIEW = True

            ' The profile folders form a tree: Profile, Profile\Small, Profile\Chatroom and
            ' Profile\Chatroom\Small. Each folder is created right after its path is assigned.
            PROFILE_PATH = Path.Combine(di, "Profile")
            OM.Common.Func.CreateDir(PROFILE_PATH)

            PROFILE_SMALL_PATH = Path.Combine(PROFILE_PATH, "Small")
            OM.Common.Func.CreateDir(PROFILE_SMALL_PATH)

            CHATROOM_PHOTO_PATH = Path.Combine(PROFILE_PATH, "Chatroom")
            OM.Common.Func.CreateDir(CHATROOM_PHOTO_PATH)

            CHATROOM_PHOTO_SMALL_PATH = Path.Combine(CHATROOM_PHOTO_PATH, "Small")
            OM.Common.Func.CreateDir(CHATROOM_PHOTO_SMALL_PATH)

            Actions.SetLocalIP()

            Actions.SetWindowSize()

            'Init Webbrowser controls

            RegistryHelper.WebBrowserVersionEmulation()

            LetterImage.Init()

        Catch ex As Exception
            OM.Common.Func.LogData("SetDefaultValues", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds Util.LanguageText from Languages\&lt;lang&gt;.txt beside the executable, falling
    ''' back to English.txt. It then applies the table to the spell-check text and the main form. If
    ''' neither file exists it returns before clearing anything, so the previous table stays in use.
    ''' </summary>
    Public Sub LoadLanguagefile(ByVal lang As String)

        Try


            Dim filePath As String = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "Languages", String.Format("{0}.txt", lang))
            If Not File.Exists(filePath) Then

                filePath = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "Languages", "English.txt")

            End If

            ' This return comes before Clear, so a missing English.txt keeps the old translations
            ' rather than emptying them.
            If Not File.Exists(filePath) Then Return
            Util.LanguageText.Clear()
            Dim fileEncoding As Text.Encoding = Text.Encoding.UTF8
            ' converting Spanish, French, German,Turkish text ANSI File to UTF+8 File
            Select Case lang.ToLower
                ' The encoding depends on lang, not on the file actually opened. If Spanish.txt is
                ' missing and English.txt is used instead, English.txt is still decoded as code
                ' page 1252.
                Case "spanish", "french", "german", "turkish"
                    fileEncoding = Text.Encoding.GetEncoding(1252)
            End Select

            For Each line As String In File.ReadLines(filePath, fileEncoding)

                ' Only lines containing "=>" are used; blank lines and other text are skipped.
                ' Split keeps every piece, but only the first two are read, so anything after a
                ' second "=>" on the same line is ignored.
                If line.Contains("=>") Then

                    Dim languages As String() = Split(line, "=>")

                    ' Keys are stored trimmed and lower-cased, which makes lookups
                    ' case-insensitive. The first line for a key wins and later duplicates are
                    ' skipped.
                    If Not Util.LanguageText.ContainsKey(languages(0).ToString.Trim.ToLower) Then

                        ' When the key contains the product name and the value contains a dash,
                        ' the value keeps the text before the first dash and ends with " - " plus
                        ' PRODUCT_NAME.
                        If languages(0).ToString.Trim.Contains(PRODUCT_NAME) AndAlso languages(1).ToString.Trim.Contains("-") Then

                            languages(1) = Mid(languages(1), 1, InStr(languages(1), "-") - 1) & " - " & PRODUCT_NAME

                        End If

                        ' A trailing colon on the value is dropped unless the key also ends with
                        ' one. For example, "name => nombre:" stores "nombre", while "name: =>
                        ' nombre:" keeps "nombre:".
                        If (Microsoft.VisualBasic.Right(languages(1).ToString.Trim, 1).Equals(":") AndAlso Not Microsoft.VisualBasic.Right(languages(0).ToString.Trim, 1).Equals(":")) Then
                            Util.LanguageText.Add(languages(0).ToString.Trim.ToLower, Mid(languages(1).ToString.Trim, 1, Microsoft.VisualBasic.Len(languages(1).ToString.Trim) - 1))
                        Else
                            Util.LanguageText.Add(languages(0).ToString.Trim.ToLower, languages(1).ToString.Trim)
                        End If

                    End If


                End If


            Next

            ' Runs only after the whole table is rebuilt, so the spell-check text and the main
            ' form's labels read the new translations.
            NHunspellExtender.ModuleCommon.AssingLanugageText(OM_LANGUAGE)

            frmMain.ChangeLanguage()

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Derives the per-user data root from the user id and creates its subfolders. Call it once the
    ''' id is known and before anything uses LOG_PATH, TEMP_PATH, AUDIO_PATH, THEME_PATH or
    ''' SCREENSHOT_PATH. A failure, including an overflowing id, is logged with the id and leaves
    ''' the remaining paths unset.
    ''' </summary>
    Public Sub SetOMFolderPath(ByVal userId As Integer)

        Try

            Dim folderPath As String = OM.Plugin.KnownFolders.GetPath(OM.Plugin.KnownFolder.LocalApplicationDataDirectory)
            ' The folder name encodes userId*1000 as letters, one per digit, with A for 0 up to J
            ' for 9. For example, id 7 gives 7000 and then "HAAA". The multiplication overflows
            ' Integer for ids above 2147483, which throws into the Catch below.
            Dim _userid As String = Number2String(userId * 1000)
            ' FOLDER_PATH holds a registry value name such as "FOLDERPATHHAAA", not a folder. A
            ' custom folder the user chose is stored under that name in the Settings key.
            FOLDER_PATH = "FOLDERPATH" & _userid

            Dim UserPath As String = RegistryHelper.GetValue("Settings", FOLDER_PATH)

            ' An empty registry value means no custom folder was chosen. The root then becomes
            ' <local app data>\<product folder>\<encoded id>.
            If UserPath.Equals("") Then

                FILE_PATH = Path.Combine(Path.Combine(folderPath, PRODUCT_FOLDER_NAME), _userid)

            Else

                FILE_PATH = UserPath

            End If

            ' Every later folder is nested inside FILE_PATH, so the root is created first.
            OM.Common.Func.CreateDir(FILE_PATH)

            LOG_PATH = Path.Combine(FILE_PATH, "Log")
            OM.Common.Func.CreateDir(LOG_PATH)

            TEMP_PATH = Path.Combine(FILE_PATH, "Temp")
            OM.Common.Func.CreateDir(TEMP_PATH)

            SCREENSHOT_PATH = Path.Combine(FILE_PATH, "Screenshots")
            OM.Common.Func.CreateDir(SCREENSHOT_PATH)

            AUDIO_PATH = Path.Combine(FILE_PATH, "Audios")
            OM.Common.Func.CreateDir(AUDIO_PATH)

            THEME_PATH = Path.Combine(FILE_PATH, "Theme")
            OM.Common.Func.CreateDir(THEME_PATH)

            Dim recFilesPath As String = Path.Combine(FILE_PATH, "Received Files")
            OM.Common.Func.CreateDir(recFilesPath)

            TEMP_LETTER_PROFILE_PATH = Path.Combine(TEMP_PATH, "Profile")
            OM.Common.Func.CreateDir(TEMP_LETTER_PROFILE_PATH)

            ' Emoji images ship beside the executable rather than in the user folder. The
            ' recent-emoji list, by contrast, lives in the user's temp folder.
            EMOJIIMGPATH = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "EmojiImg")
            RECENTEMOJIPATH = TEMP_PATH & "\emoji-recent3.txt"

            ' These two download staging folders are deleted on every call, so files left in them
            ' by an earlier session are discarded.
            OM.Common.Func.DeleteDir(Path.Combine(TEMP_PATH, "DownloadProfile"))
            OM.Common.Func.DeleteDir(Path.Combine(TEMP_PATH, "DownloadFiles"))

        Catch ex As Exception
            OM.Common.Func.LogData(String.Format("SetOMFolderPath: {0}-{1}", userId, ex.Message))
        End Try

    End Sub

    Public Function CreateRoomKey() As Jid

        Return New Jid(String.Format("{0}_{1}@conference.{2}", ModCommon.ServerKey(ExClient.Client.UserKey), Now.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture), DirectCast(ExClient.Client, OM.Client.XMPPConnection).ServerIP)) With {.Resource = ExClient.Client.Displayname}

    End Function

    ''' <summary>
    ''' Returns the top-left point that centres frm in the working area of the screen containing its
    ''' current Location. As a side effect it sets StartPosition to Manual, so a Location assigned
    ''' from the result is honoured. For example, a working area 1920 wide starting at 0 and a form
    ''' 800 wide give x = (1920-800)/2 + 0 = 560. The "/" operator divides in floating point, and
    ''' storing an odd half into Integer rounds to even.
    ''' </summary>
    Public Function GetCenterLocation(ByVal frm As Form) As Point
        frm.StartPosition = FormStartPosition.Manual
        Dim sc As Screen = Screen.FromPoint(frm.Location)
        Dim x As Integer = (sc.WorkingArea.Width - frm.Width) / 2 + sc.WorkingArea.Left
        Dim y As Integer = (sc.WorkingArea.Height - frm.Height) / 2 + sc.WorkingArea.Top
        Return New Point(x, y)
    End Function

    ''' <summary>
    ''' Plays the ring on the chat form of a pending call request while CALLREQUEST is set. The
    ''' one-to-one form for CALLREQUEST_KEY is tried first, then the group form. If neither exists,
    ''' Playring is called on Nothing and the empty Catch ends the method without ringing.
    ''' </summary>
    Public Sub StartRingingForVoiceCall()
        Try
            'check the user has opened the form or not If opened in that form ringing sound will start
            If CALLREQUEST Then

                Dim cForm As ChatMaster = Nothing

                If ICHAT_TABS.IsChatFormExsits(CALLREQUEST_KEY) Then
                    cForm = ICHAT_TABS.GetChatForm(CALLREQUEST_KEY)
                End If

                If cForm Is Nothing AndAlso ICHAT_TABS.IsGroupChatFormExsits(CALLREQUEST_KEY) Then

                    cForm = ICHAT_TABS.GetGroupChatForm(CALLREQUEST_KEY)
                End If

                cForm.Playring()
            End If
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Ends the voice or video call tracked by VOICECALL_KEY. Group chats and chat rooms close
    ''' through CloseRD with the matching CALLTYPE code, while one-to-one chats call
    ''' VoiceVideoTerminate. VOICECALL is tested before VIDEOCALL, so the voice path wins when both
    ''' are set. Every exception, including one from a missing form or argument object, is
    ''' swallowed.
    ''' </summary>
    Public Sub ClosePreviousRD()
        Try
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)

            If VOICECALL OrElse VIDEOCALL Then

                Dim cForm As ChatMaster = Nothing

                If ICHAT_TABS.IsChatFormExsits(VOICECALL_KEY) Then

                    cForm = ICHAT_TABS.GetChatForm(VOICECALL_KEY)

                End If

                If cForm Is Nothing AndAlso ICHAT_TABS.IsGroupChatFormExsits(VOICECALL_KEY) Then

                    cForm = ICHAT_TABS.GetGroupChatForm(VOICECALL_KEY)

                End If

                If VOICECALL Then

                    If xArg.IsGroupChat OrElse xArg.IsChatRoom Then

                        cForm.CloseRD(xArg, CALLTYPE.VoiceChat, "", False, False)

                    Else

                        cForm.VoiceVideoTerminate()

                    End If

                Else

                    If xArg.IsGroupChat OrElse xArg.IsChatRoom Then

                        cForm.CloseRD(xArg, CALLTYPE.VideoChat, "", False, False)

                    Else

                        cForm.VoiceVideoTerminate()

                    End If

                End If

            End If

        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Opens the per-user "Received Files" folder in Explorer. If FILE_PATH is not yet set, it
    ''' first rebuilds the folder paths from the user id stored in the registry. A missing or
    ''' unparseable id leaves userId at 0, and the method returns without opening anything.
    ''' </summary>
    Public Sub OpenReceivedFolder()

        Try

            If String.IsNullOrEmpty(FILE_PATH) Then

                Dim userId As Integer

                Integer.TryParse(RegistryHelper.GetValue("Settings", RegistryKeyword.UserID), userId)

                If userId = 0 Then
                    Return
                End If
                SetOMFolderPath(userId)

            End If

            Dim recFilesPath As String = Path.Combine(FILE_PATH, "Received Files")
            Process.Start("explorer.exe", recFilesPath)

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns a user's avatar image. It starts from the generated letter image. With loadPhoto and
    ''' a photo key, it loads either the full photo (for isBigPhoto, after shrinking the stored
    ''' file) or the 38x38 thumbnail. Without a key it uses a letter image instead: the big one, or
    ''' a fresh copy of the small one. A Nothing result falls back to the letter images. Offline
    ''' users, Mobile users not shown as online, and inactive tabs in the default view get 70%
    ''' opacity. Any exception, such as an unknown user with isBigPhoto, is logged and Nothing is
    ''' returned.
    ''' </summary>
    Public Function GetUserPhoto(ByVal userID As Integer, ByVal stat As OM.User.UserStatus, Optional ByVal loadPhoto As Boolean = True, Optional ByVal isBigPhoto As Boolean = False, Optional ByVal isActiveTab As Boolean = True) As Image

        Try

            Dim userImage As Image
            Dim img As Image
            Dim user As LUser = UserCollection.GetUser(userID)

            ' The small letter image is the starting value, so with loadPhoto False the method
            ' returns it unchanged apart from the fading below.
            userImage = LetterImage.GetUserImage(userID, False)

            If loadPhoto Then

                Dim photoKey As String = String.Empty
                If user IsNot Nothing Then photoKey = user.PhotoKey

                If Not String.IsNullOrEmpty(photoKey) Then

                    If isBigPhoto Then

                        Dim photoPath As String = Path.Combine(PROFILE_PATH, photoKey)

                        ' Shrinks an oversized stored photo in place before loading it, so the big
                        ' view never loads more than PROFILE_SIZE pixels on both sides.
                        Modcommon.CheckProfileImageAndResize(photoPath)

                        If File.Exists(photoPath) Then

                            userImage = OM.Common.Modcommon.ImageFromFile(photoPath)

                        Else

                            userImage = LetterImage.CreateBigLetterImage(Path.Combine(TEMP_LETTER_PROFILE_PATH, user.PhotoLetterKey), False)

                        End If

                    Else

                        userImage = GetUserPhotofromkey(photoKey, userID)

                    End If

                Else

                    If isBigPhoto Then

                        userImage = LetterImage.CreateBigLetterImage(Path.Combine(TEMP_LETTER_PROFILE_PATH, user.PhotoLetterKey), False)

                    Else

                        ' Wraps the letter image in a new Bitmap, so the caller gets its own
                        ' instance rather than the one GetUserImage returned.
                        userImage = New Bitmap(userImage, userImage.Size)

                    End If

                End If

            End If

            If userImage Is Nothing Then

                If isBigPhoto Then

                    userImage = LetterImage.CreateBigLetterImage(Path.Combine(TEMP_LETTER_PROFILE_PATH, user.PhotoLetterKey), False)

                Else

                    userImage = LetterImage.GetUserImage(userID, False)

                End If

            End If

            img = userImage

            If stat = OM.User.UserStatus.Offline OrElse (stat = OM.User.UserStatus.Mobile AndAlso DISPLAY_MOBILE_STATUS_ONLINE = False) Then

                img = OM.Common.Modcommon.ChangeOpacity(userImage, 0.7F)

            End If

            ' Both fades start from userImage, not from img. An offline user in an inactive tab is
            ' therefore faded once at 0.7, not twice.
            If Not isActiveTab AndAlso DEFAULTVIEW Then

                img = OM.Common.Modcommon.ChangeOpacity(userImage, 0.7F)

            End If


            Return img

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the small avatar for a photo key. If PROFILE_PATH\&lt;key&gt; exists, a 38x38 copy
    ''' is created in PROFILE_SMALL_PATH the first time and loaded from there; otherwise the letter
    ''' image is returned. With an empty key, both combined paths name the folders themselves,
    ''' File.Exists reports them absent, and the letter image is returned.
    ''' </summary>
    Public Function GetUserPhotofromkey(ByVal photoKey As String, ByVal userid As Integer) As Image

        Try

            If photoKey Is Nothing Then photoKey = String.Empty

            Dim userImage As Image = LetterImage.GetUserImage(userid, False)

            Dim photoPath As String = Path.Combine(PROFILE_PATH, photoKey)
            Dim photoSmallPath As String = Path.Combine(PROFILE_SMALL_PATH, photoKey)

            If File.Exists(photoPath) Then
                If Not File.Exists(photoSmallPath) Then
                    OM.Common.ImageHelper.Resize(photoPath, 38, 38, photoSmallPath)
                End If

                userImage = OM.Common.Modcommon.ImageFromFile(photoSmallPath)

            End If

            Return userImage

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' True when the full-size photo for the key is in PROFILE_PATH. A Nothing or empty key names
    ''' the folder itself and gives False. After logging an exception it returns False, VB's default
    ''' for a function that ends without Return.
    ''' </summary>
    Public Function CheckPhotoExists(ByVal photoKey As String) As Boolean

        Try

            If photoKey Is Nothing Then photoKey = String.Empty

            Return File.Exists(Path.Combine(PROFILE_PATH, photoKey))

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' White color if chat color white image
    ''' </summary>
    Public Function GetGroupPhotoPath(ByVal xArg As ExtendsChatArgs, Optional ByVal whiteColorImg As Boolean = False) As String

        ' Chooses the icon path for a group conversation. A chat room uses its small photo when
        ' the database has a key whose profile exists, and a plugin group chat uses
        ' TEMP_PATH\<plugin>.png. Otherwise an embedded resource is written out by HtmlHelper: the
        ' hash icon for rooms or the group icon for other chats, each in a white variant when
        ' whiteColorImg is set.
        Try

            Dim photoPath As String = String.Empty

            Dim pKey As String
            Dim groupPhoto As String = String.Empty

            If xArg.IsChatRoom Then

                pKey = OMDB.GetChatRoomPhoto(xArg.Key)

                If RoomProfileHelper.ProfileExists(pKey) Then

                    photoPath = Path.Combine(ModCommon.CHATROOM_PHOTO_SMALL_PATH, pKey)

                End If

            ElseIf xArg.IsPluginGroupChat Then

                If Not String.IsNullOrEmpty(xArg.PluginName) Then

                    groupPhoto = Path.Combine(TEMP_PATH, String.Format("{0}.png", xArg.PluginName))

                End If

                If File.Exists(groupPhoto) Then

                    photoPath = groupPhoto

                End If

            End If

            ' The fallback also runs when a candidate path was found but the file has since
            ' disappeared.
            If String.IsNullOrEmpty(photoPath) OrElse Not File.Exists(photoPath) Then
                If xArg.IsChatRoom Then
                    If whiteColorImg Then
                        photoPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.c_hash_w, "c_hash_w.png")
                    Else
                        photoPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.c_hash, "c_hash.png")
                    End If
                Else
                    If whiteColorImg Then
                        photoPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.c_gc_w, "c_gc_w.png")
                    Else
                        photoPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.c_gc, "c_gc.png")
                    End If
                End If
            End If

            Return photoPath

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Plugin group chats are titled from their key, rooms from their stored title, and any other
    ''' group with the fixed, untranslated text "Group Chat". The plugin test comes first, so a chat
    ''' flagged as both plugin and room uses the plugin name. It returns Nothing after logging an
    ''' exception.
    ''' </summary>
    Public Function GetGroupTitle(ByVal xArg As ExtendsChatArgs) As String

        Try

            Dim d As String

            If xArg.IsPluginGroupChat Then

                d = PluginServices.GetPluginNameFromKey(xArg.Key)

            ElseIf xArg.IsChatRoom Then

                d = xArg.ChatRoomTitle

            Else

                d = "Group Chat"

            End If

            Return d

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Replaces the file's contents with txt, because a StreamWriter opened without an append flag
    ''' overwrites. Errors are shown to the user in a message box rather than logged.
    ''' </summary>
    Public Sub WriteFile(ByVal txt As String, ByVal fname As String)

        Try

            If Not File.Exists(fname) Then

                File.Create(fname).Close()

            End If


            Using wr As StreamWriter = New StreamWriter(fname)

                wr.Write(txt)

                wr.Close()

            End Using

        Catch ex As Exception

            MsgBox(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Appends one line, prefixed with the current date and time, to debug.txt next to the
    ''' executable, creating the file on first use. Errors appear in a message box.
    ''' </summary>
    Public Sub WriteDebugFile(ByVal txt As String)

        Try

            If Not File.Exists(Path.GetDirectoryName(Application.ExecutablePath) & "\debug.txt") Then

                File.Create(Path.GetDirectoryName(Application.ExecutablePath) & "\debug.txt").Close()

            End If


            Using w As StreamWriter = File.AppendText(Path.GetDirectoryName(Application.ExecutablePath) & "\debug.txt")

                w.WriteLine(DateAndTime.Now.ToString & " " & txt)

                w.Close()

            End Using

        Catch ex As Exception

            MsgBox(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Reads the window's style bits and tests the vertical scroll-bar flag; any nonzero result
    ''' converts to True. The handle is narrowed to Integer for the 32-bit ANSI import.
    ''' </summary>
    Public Function IsVScrollVisible(ByVal Hwnd As Int64) As Boolean

        Return (GetWindowLong(CInt(Hwnd), GWL_STYLE) And WS_VSCROLL)

    End Function

    ''' <summary>
    ''' Same test against the horizontal scroll-bar flag.
    ''' </summary>
    Public Function IsHScrollVisible(ByVal Hwnd As Int64) As Boolean

        Return (GetWindowLong(CInt(Hwnd), GWL_STYLE) And WS_HSCROLL)

    End Function

    Public Function ServerIP(ByVal ip As String) As String

        Dim al As String() = ip.Split(":")
        Dim srvIP As String = al(0)
        If al.Length > 2 Then

            If ip.Contains("]") Then

                srvIP = String.Join(":", al, 0, al.Length - 1)

            Else

                srvIP = ip

            End If

        End If
        Return srvIP

    End Function

    ''' <summary>
    ''' Takes the text before the first "@" as the numeric id, so "42@host/pc" gives 42. Nothing,
    ''' non-numeric or out-of-range text gives 0.
    ''' </summary>
    Public Function UserID(ByVal data As String) As Long

        If data Is Nothing Then Return 0

        Try

            Dim id As Long

            Long.TryParse(data.Split("@"c)(0), id)

            Return id

        Catch ex As Exception
            OM.Common.Func.LogData("UserID", ex)
        End Try

    End Function

    ''' <summary>
    ''' Jid overload: converts the jid to text and reuses the string version; Nothing gives 0.
    ''' </summary>
    Public Function UserID(ByVal data As OM.Packet.Jid) As Long

        If data Is Nothing Then Return 0

        Return UserID(data.ToString)

    End Function

    ''' <summary>
    ''' Returns the part between "@" and the first "/", so "42@host/pc" gives "host". Text without
    ''' "@" gives an empty string. data must not be Nothing.
    ''' </summary>
    Public Function ServerKey(ByVal data As String) As String

        Dim ret As String = String.Empty

        Dim al As String() = data.Split("@"c)
        If al.Length > 1 Then

            Dim sl As String() = al(1).Split("/"c)

            ret = sl(0)

        End If

        Return ret

    End Function

    ''' <summary>
    ''' Returns the text before the first "@", or the whole text when there is none. Nothing gives
    ''' an empty string.
    ''' </summary>
    Public Function PluginKey(ByVal data As String) As String
        If data Is Nothing Then Return String.Empty
        Return data.Split("@"c)(0)
    End Function

    ''' <summary>
    ''' Shortens text longer than limit to its first limit-3 characters plus "...", so the result is
    ''' exactly limit long. For example, 20 characters with limit 15 become 12 characters plus
    ''' "...". Text at or under the limit is returned unchanged. data must not be Nothing.
    ''' </summary>
    Public Function ThreeDots(ByVal data As String, Optional ByVal limit As Short = 15) As String

        If CShort(data.Length) > limit Then

            data = Left(data, limit - 3) + "..."

        End If

        Return data

    End Function

    ''' <summary>
    ''' Returns the Description attribute of an enum value, or the value's name when it has none.
    ''' UserStatus.Mobile becomes "Online" while DISPLAY_MOBILE_STATUS_ONLINE is set, but only if
    ''' Mobile carries a Description. The text is English; callers pass it through
    ''' ChangeLanguageForText.
    ''' </summary>
    Public Function ToFullString(ByVal EnumConstant As [Enum]) As String

        Dim fi As Reflection.FieldInfo = EnumConstant.GetType().GetField(EnumConstant.ToString())
        Dim aattr() As DescriptionAttribute = DirectCast(fi.GetCustomAttributes(GetType(DescriptionAttribute), False), DescriptionAttribute())
        If aAttr.Length > 0 Then
            If EnumConstant.GetType().IsEquivalentTo(GetType(OM.User.UserStatus)) AndAlso Convert.ToInt32(EnumConstant) = OM.User.UserStatus.Mobile AndAlso DISPLAY_MOBILE_STATUS_ONLINE Then
                Return "Online"
            Else
                Return aAttr(0).Description
            End If
        Else
            Return EnumConstant.ToString()
        End If

    End Function

    ''' <summary>
    ''' Substring test with a caller-chosen comparison such as OrdinalIgnoreCase. An empty toCheck
    ''' always matches, because IndexOf returns 0 for it.
    ''' </summary>
    Public Function Contains(ByVal source As String, ByVal toCheck As String, ByVal comp As StringComparison) As Boolean

        Return source.IndexOf(toCheck, comp) >= 0

    End Function


    ''' <summary>
    ''' Bit flags selecting which corners DrawAndFillRoundedRectangle rounds. Combine them with Or:
    ''' TopLeft Or TopRight is 3, and All is 15.
    ''' </summary>
    Public Enum RectAngles
        None = 0
        TopLeft = 1
        TopRight = 2
        BottomLeft = 4
        BottomRight = 8
        All = TopLeft Or TopRight Or BottomRight Or BottomLeft
    End Enum

    ''' <summary>
    ''' Builds one closed path along the rectangle's edges, inserting a quarter-ellipse arc at each
    ''' corner selected in rectAngles__1. It fills the path with b and outlines it with p; passing
    ''' Nothing for either skips that step. Diameters larger than the rectangle are clamped to its
    ''' width or height first.
    ''' </summary>
    Public Sub DrawAndFillRoundedRectangle(ByVal g As System.Drawing.Graphics, ByVal p As System.Drawing.Pen, ByVal b As System.Drawing.Brush, ByVal r As System.Drawing.Rectangle, ByVal horizontalDiameter As Integer, ByVal verticalDiameter As Integer, ByVal rectAngles__1 As RectAngles)
        Dim x As Integer = r.X, y As Integer = r.Y, w As Integer = r.Width, h As Integer = r.Height
        If w < horizontalDiameter Then horizontalDiameter = w
        If h < verticalDiameter Then verticalDiameter = h
        Dim isRoundedTopLeft As Boolean = ((rectAngles__1 And RectAngles.TopLeft) <> RectAngles.None)
        Dim isRoundedTopRight As Boolean = ((rectAngles__1 And RectAngles.TopRight) <> RectAngles.None)
        Dim isRoundedBottomRight As Boolean = ((rectAngles__1 And RectAngles.BottomRight) <> RectAngles.None)
        Dim isRoundedBottomLeft As Boolean = ((rectAngles__1 And RectAngles.BottomLeft) <> RectAngles.None)
        ' p1 to p8 are the straight-edge endpoints, clockwise from the top-left. At a rounded
        ' corner the endpoint moves inward by half the diameter. The right and bottom edges use
        ' x+w-1 and y+h-1, keeping the outline on the last pixel column and row. Example: r =
        ' (0,0,100,40) with diameters 10 and all corners rounded gives a top edge from (5,0) to
        ' (94,0).
        Dim p1 As New Point(If(isRoundedTopLeft, x + horizontalDiameter \ 2, x), y)
        Dim p2 As New Point(If(isRoundedTopRight, x + w - horizontalDiameter \ 2 - 1, x + w - 1), y)
        Dim p3 As New Point(x + w - 1, If(isRoundedTopRight, y + verticalDiameter \ 2, p2.Y))
        Dim p4 As New Point(x + w - 1, If(isRoundedBottomRight, y + h - verticalDiameter \ 2 - 1, y + h - 1))
        Dim p5 As Point = If(isRoundedBottomRight, New Point(x + w - horizontalDiameter \ 2 - 1, y + h - 1), p4)
        Dim p6 As New Point(If(isRoundedBottomLeft, x + horizontalDiameter \ 2, x), y + h - 1)
        Dim p7 As New Point(x, If(isRoundedBottomLeft, y + h - verticalDiameter \ 2 - 1, p6.Y))
        Dim p8 As New Point(x, If(isRoundedTopLeft, y + verticalDiameter \ 2, p1.Y))
        Using gp As New System.Drawing.Drawing2D.GraphicsPath()
            gp.AddLine(p1, p2)
            ' Arc start angles are in degrees, measured clockwise from the positive x axis. 270
            ' starts the top-right corner, 0 the bottom-right, 90 the bottom-left and 180 the
            ' top-left; each sweeps 90 degrees, keeping the path continuous between edges.
            If isRoundedTopRight Then gp.AddArc(x + w - horizontalDiameter - 1, y, horizontalDiameter, verticalDiameter, 270, 90)
            gp.AddLine(p3, p4)
            If isRoundedBottomRight Then gp.AddArc(x + w - horizontalDiameter - 1, y + h - verticalDiameter - 1, horizontalDiameter, verticalDiameter, 0, 90)
            gp.AddLine(p5, p6)
            If isRoundedBottomLeft Then gp.AddArc(x, y + h - verticalDiameter - 1, horizontalDiameter, verticalDiameter, 90, 90)
            gp.AddLine(p7, p8)
            If isRoundedTopLeft Then gp.AddArc(x, y, horizontalDiameter, verticalDiameter, 180, 90)
            gp.CloseFigure()
            If b IsNot Nothing Then g.FillPath(b, gp)
            If p IsNot Nothing Then g.DrawPath(p, gp)
        End Using
    End Sub

    ''' <summary>
    ''' A path starting with "\\" gets two more backslashes in front; VB strings have no escapes, so
    ''' "\\{0}" inserts two literal backslashes. For example, "\\srv\share" becomes "\\\\srv\share".
    ''' Other paths are returned unchanged, and Nothing throws.
    ''' </summary>
    Public Function ToDbPath(ByVal path As String) As String

        If path.StartsWith("\\") Then
            path = String.Format("\\{0}", path)
        End If
        Return path

    End Function

    ''' <summary>
    ''' Uses the sortable "s" pattern in invariant culture: year-month-day, a T, then
    ''' hours:minutes:seconds, with no time zone.
    ''' </summary>
    Public Function ToStandardDateString(ByVal dt As Date) As String

        Return dt.ToString("s", CultureInfo.InvariantCulture)

    End Function

    ''' <summary>
    ''' JavaScriptSerializer pair. Text written by ObjectToJson should be read back with
    ''' JsonToObject, because the Json.NET-based ToClassObject and ToJsonByte use a different
    ''' default date format.
    ''' </summary>
    Public Function ObjectToJson(Of T)(ByVal lstObj As T) As String

        Dim json As New JavaScriptSerializer
        Return json.Serialize(lstObj)

    End Function

    Public Function JsonToObject(Of T)(ByVal json As String) As T

        Dim json1 As New JavaScriptSerializer()
        Return json1.Deserialize(Of T)(json)

    End Function

    Public Function ToClassObject(Of T)(ByVal s As String) As T

        Return JsonConvert.DeserializeObject(Of T)(s)

    End Function

    ''' <summary>
    ''' Serializes with Json.NET, then turns the string into bytes through
    ''' OM.Client.Func.StringToBytes.
    ''' </summary>
    Public Function ToJsonByte(Of T)(ByVal obj As T) As Byte()

        Return OM.Client.Func.StringToBytes(JsonConvert.SerializeObject(obj))

    End Function

    ''' <summary>
    ''' Deserializes an XML string into T with XmlSerializer. Malformed XML throws to the caller.
    ''' </summary>
    Public Function XMLStringToClass(Of T)(ByVal plugins As String) As T

        Dim x As New XmlSerializer(GetType(T))
        Dim sr As New StringReader(plugins)
        Return DirectCast(x.Deserialize(sr), T)

    End Function


    ''' <summary>
    ''' Formats a timestamp for lists, in invariant culture. Today gives a 12-hour time such as
    ''' "03:05 PM", the previous calendar day gives "Yesterday", and anything else gives
    ''' day/month/year. Future dates have a negative day difference and also get day/month/year.
    ''' </summary>
    Public Function ToShortDateTimeFormat(ByVal dt As Date) As String

        Select Case DateDiff(DateInterval.Day, dt.Date, Now.Date)

            Case 0 : Return dt.ToString("hh:mm tt", CultureInfo.InvariantCulture)
            Case 1 : Return "Yesterday"
            Case Else : Return dt.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)

        End Select

    End Function

    ''' <summary>
    ''' Today shows the short time, and yesterday shows "Yesterday " plus the time. Older dates show
    ''' the English month abbreviation and day with a comma, prefixed by the year when it differs
    ''' from the current one, then the time. The time follows the current culture while the month
    ''' name is invariant.
    ''' </summary>
    Public Function ToFullDateTimeFormat(ByVal dt As Date) As String

        Select Case DateDiff(DateInterval.Day, dt.Date, Now.Date)

            Case 0 : Return dt.ToShortTimeString
            Case 1 : Return String.Format("Yesterday {0}", dt.ToShortTimeString)
            Case Else : Return String.Format("{0} {1}", IIf(dt.Year <> Now.Year, dt.Year & " ", "") & dt.ToString("MMM dd,", CultureInfo.InvariantCulture), dt.ToShortTimeString)

        End Select

    End Function

    ''' <summary>
    ''' Removes blank lines and normalises line breaks to CRLF: "a\r\n\r\nb" and "a\nb" both become
    ''' "a" CRLF "b". Spaces inside lines are kept, and Nothing gives an empty string.
    ''' </summary>
    Public Function TrimSpaces(ByVal val As String) As String

        If val Is Nothing Then Return String.Empty
        Return String.Join(vbCrLf, val.Split({vbCr, vbLf, ControlChars.CrLf}, StringSplitOptions.RemoveEmptyEntries))

    End Function

    ''' <summary>
    ''' Replaces each run of the given characters with newString and drops runs at either end. For
    ''' example, "a,,b," with {","} and "; " gives "a; b".
    ''' </summary>
    Public Function ExReplace(ByVal val As String, ByVal oldChars() As Char, ByVal newString As String) As String

        If val Is Nothing Then Return String.Empty
        Return String.Join(newString, val.Split(oldChars, StringSplitOptions.RemoveEmptyEntries))

    End Function

    ''' <summary>
    ''' Gives Major.Minor.Build only; the revision is dropped. A Version without a build part shows
    ''' -1 in the third place.
    ''' </summary>
    Public Function ToVersionString(ByVal V As Version) As String

        Return String.Format("{0}.{1}.{2}", V.Major, V.Minor, V.Build)

    End Function

    Public Function ToVersion(ByVal v As String) As Version

        Try
            Dim iVersion As String() = v.Split("."c)
            Select Case CShort(iVersion.Length)

                Case Is > 2 : Return New Version(CInt(iVersion(0)), CInt(iVersion(1)), CInt(iVersion(2)))

                Case Is > 1 : Return New Version(CInt(iVersion(0)), CInt(iVersion(1)))

                Case Else : Return New Version(v)

            End Select

        Catch ex As Exception
            OM.Client.Func.AppendFile(ex)
        End Try
        Return New Version(0, 0, 0)


    End Function

    Public Function ToAbsPath(ByVal path As String) As String

        Try

            Return (New Uri(path)).AbsoluteUri

        Catch ex As Exception
        End Try
        Return path

    End Function

    ''' <summary>
    ''' True when the message contains the arrow character or the word "task" in any letter case. An
    ''' ordinary message that mentions a task therefore also counts.
    ''' </summary>
    Public Function IsTaskMsg(ByVal msg As String) As Boolean

        If msg Is Nothing Then Return False
        Return msg.Contains("➔") OrElse msg.ToLower().Contains("task")

    End Function

    ''' <summary>
    ''' Returns a non-negative Int32 as text, from a new Random instance on every call.
    ''' </summary>
    Public Function GetUniqueID() As String

        Return (New Random()).Next().ToString()

    End Function

    ''' <summary>
    ''' Maps each decimal digit d to the character with code 65+d, so 0 becomes A and 9 becomes J;
    ''' 12000 gives "BCAAA".
    ''' </summary>
    Public Function Number2String(ByVal number As Integer) As String

        Dim result As New StringBuilder(number.ToString())
        For i As Integer = 0 To result.Length - 1
            result(i) = Convert.ToChar(65 + Val(result(i)))
        Next
        Return result.ToString()

    End Function

    Public Function GetActiveChatWindow(Optional ByVal chatkey As String = "") As ChatMaster

        Return ICHAT_TABS.GetActiveChatWindow(chatkey)

    End Function

    ''' <summary>
    ''' Brings a conversation to the front. In Popup view it finds the standalone form, one-to-one
    ''' first and then group, and an unknown key returns quietly. A minimised form is restored
    ''' (maximised when ChatPanel.Tag is "Max"), then activated, with its detail pane shown. In any
    ''' other view it switches the main window's tab and shows the main window if that is not
    ''' active.
    ''' </summary>
    Public Sub SetActiveChatWindow(ByVal chatkey As String, Optional ByVal arrange As Boolean = False)

        Try

            If WINDOW_VIEW = WindowViewType.Popup Then

                Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatkey)

                Dim cForm As ChatMaster = Nothing

                If ICHAT_TABS.IsChatFormExsits(chatkey) Then

                    cForm = ICHAT_TABS.GetChatForm(chatkey)

                End If

                If cForm Is Nothing AndAlso ICHAT_TABS.IsGroupChatFormExsits(chatkey) Then

                    cForm = ICHAT_TABS.GetGroupChatForm(chatkey)

                End If

                If cForm Is Nothing Then Return

                If cForm.WindowState = FormWindowState.Minimized Then

                    If cForm.ChatPanel.Tag = "Max" Then

                        cForm.WindowState = FormWindowState.Maximized

                    Else

                        cForm.WindowState = FormWindowState.Normal

                    End If

                End If

                cForm.Activate()

                cForm.BringToFront()

                ICHAT_TABS.ShowDetailForm(cForm, xArg)

            Else

                ICHAT_TABS.ChangeActiveTab(chatkey, True, False)
                If Not WinMod.IsActiveMainWindow() Then frmMain.ShowMainWindow()

            End If

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Measures text in 9-point Segoe UI, disposing the font once the size is computed.
    ''' </summary>
    Public Function GetTextSize(ByVal text As String) As SizeF

        Using textFont As New Font("Segoe UI", 9, System.Drawing.FontStyle.Regular)
            Return OM.Common.Modcommon.GetTextSize(text, textFont)
        End Using

    End Function

    ''' <summary>
    ''' Shrinks a stored profile photo in place when it is larger than PROFILE_SIZE on both sides.
    ''' It copies the file to "&lt;name&gt;_copy", reads the dimensions from the copy, resizes from
    ''' the copy into the original path, then deletes the copy. The original is therefore never both
    ''' source and destination. A 640x480 photo is resized toward 200x200, while 300x150 is left
    ''' alone. Errors are swallowed.
    ''' </summary>
    Public Sub CheckProfileImageAndResize(ByVal filePath As String)

        Try

            If Not File.Exists(filePath) Then Exit Sub
            Dim pfile As New FileInfo(filePath)

            Dim f As String = Path.Combine(pfile.Directory.FullName, pfile.Name & "_copy")
            File.Copy(filePath, f, True)

            Dim pWidth As Integer
            Dim pHeight As Integer

            Using img = OM.Common.Modcommon.ImageFromFile(f)
                pWidth = img.Width
                pHeight = img.Height
            End Using

            If pWidth > PROFILE_SIZE And pHeight > PROFILE_SIZE Then

                'Profile Picture Compression
                OM.Common.ImageHelper.Resize(f, PROFILE_SIZE, PROFILE_SIZE, filePath)

            End If

            OM.Common.Func.DeleteFile(f)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Picks the mobile status icon: the online one when mobile users are shown as online,
    ''' otherwise the offline one.
    ''' </summary>
    Public Function GetMobileStatusImage() As Image
        Return IIf(DISPLAY_MOBILE_STATUS_ONLINE, My.Resources.mobile2, My.Resources.mobile_offline2)
    End Function

    ''' <summary>
    ''' Builds a " tm='...' " attribute fragment holding the sortable timestamp. Year 1900 means no
    ''' time and gives an empty string. It returns Nothing if formatting throws.
    ''' </summary>
    Public Function GetTmArg(ByVal dt As Date) As String

        Try

            If dt.Year = 1900 Then Return ""
            Return String.Format(" tm='{0}' ", OM.Common.Func.ToStandardDateString(dt))

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Builds a " un="..." " attribute fragment. Single quotes are escaped by StringHelper and
    ''' double quotes become &amp;quot;, so a quote in the name stays inside the double-quoted
    ''' value. Empty or Nothing gives an empty string.
    ''' </summary>
    Public Function GetUnArg(ByVal name As String) As String

        Try
            If String.IsNullOrEmpty(name) Then Return ""
            Return String.Format(" un=""{0}"" ", StringHelper.EscapeSingleQuotes(name).Replace("""", "&quot;"))
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Forwards to StatusNotificationHelper; any error it raises is ignored.
    ''' </summary>
    Public Sub ShowStatusNotification(ByVal userID As Long, ByVal message As String)

        Try

            StatusNotificationHelper.ShowStatusNotification(userID, message)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Shows a popup of the room message when SHOW_POPUP_MESSAGE is on, with HTML tags removed and
    ''' the text cut to 50 characters. The message sound is attempted either way, subject to
    ''' PlayMessageSound's own checks.
    ''' </summary>
    Public Sub ShowChatRoomNotification(ByVal message As String)

        Try

            If Modcommon.SHOW_POPUP_MESSAGE Then

                message = RegexHelper.RemoveHTMLTag(message)
                Dim notify As New MessageNotification(ModCommon.ThreeDots(message, 50), "", CStr(ALERTCOUNT), Nothing, Nothing, True, False, False, False, "", "", False, "", "", False)
                notify.Notify(False)
            End If
            'Play Sound On New Message
            PlayMessageSound()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reuses the first visible notes notification among Util.ChatBottomForms by swapping in the
    ''' new text and note id; that path returns without sound. Otherwise it creates a new
    ''' notification. A click opens the specific note when notesid is set, or the notes list when it
    ''' is blank.
    ''' </summary>
    Public Sub ShowUnreadNotesnotify(ByVal message As String, Optional ByVal notesid As String = "")

        Try
            Dim c As Notification

            If Util.ChatBottomForms.Count > 0 Then
                For Each cKey In Util.ChatBottomForms.Keys
                    ' DirectCast expects every ChatBottomForms entry to be a Notification. Any
                    ' other type throws, and the Catch logs it.
                    c = DirectCast(Util.ChatBottomForms(cKey), Notification)
                    If c.Notes AndAlso c.Visible AndAlso c.GetType().Equals(GetType(MessageNotification)) Then
                        c.Tag = notesid
                        c.Notes = True
                        DirectCast(c, MessageNotification).ChangeMessage(message, notesid, False)
                        Return
                    End If
                Next
            End If
            Dim notify As New MessageNotification(ModCommon.ThreeDots(message, 50), notesid, CStr(ALERTCOUNT), Nothing, Nothing, False, False, True, False, "", "", False, "", "", False)

            notify.Tag = notesid
            If Not notesid.Trim.Equals("") Then
                AddHandler notify.MessageClicked, AddressOf notify.opennewnote
            Else
                AddHandler notify.MessageClicked, AddressOf OpenNote
            End If
            notify.Notify(True)
            'Play Sound On New Message
            PlayMessageSound()

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Reuses a visible notification flagged Mmail (the same flag the mail notifier checks), retags
    ''' it "Task" and prefixes the count to the message. Otherwise it creates a task notification
    ''' that opens the task list when clicked. The sound plays in both cases.
    ''' </summary>
    Public Sub ShowTaskListAlert(ByVal Message As String, ByVal taskcount As String)

        Try
            Dim c As Notification = Nothing

            If Util.ChatBottomForms.Count > 0 Then

                For Each cKey In Util.ChatBottomForms.Keys
                    c = DirectCast(Util.ChatBottomForms(cKey), Notification)
                    If c.Mmail AndAlso c.Visible AndAlso c.GetType().Equals(GetType(MessageNotification)) Then
                        DirectCast(c, MessageNotification).ChangeMessage(taskcount + " " + Message, taskcount, False)
                        c.Tag = "Task"
                        c.Notes = False
                        Exit For
                    End If
                    ' Reset on every non-matching pass, so after the loop c is Nothing unless a
                    ' notification was reused.
                    c = Nothing
                Next

            End If

            If c Is Nothing Then

                c = New MessageNotification(ModCommon.ThreeDots(Message, 50), "", CStr(ALERTCOUNT), Nothing, My.Resources.task_n2, False, False, False, False, "", "", False, "", "", True)

                AddHandler DirectCast(c, MessageNotification).MessageClicked, AddressOf OpenTaskList

                c.Notify(True)

            End If

            'Play Sound On New Message
            PlayMessageSound()

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Reuses or creates the mail notification the same way as the task alert. Then, for a specific
    ''' mail (maildate set) with the "ismailpopup" setting equal to "True", it sets NEWMAIL_POPUP
    ''' and opens that mail at once. IsNewMailWindow later consumes the flag when the mail form
    ''' appears.
    ''' </summary>
    Public Sub ShowUnreadMailnotify(ByVal message As String, Optional ByVal maildate As String = "", Optional ByVal unreadmail As Boolean = False)

        Try
            Dim c As Notification = Nothing

            If Util.ChatBottomForms.Count > 0 Then

                For Each cKey In Util.ChatBottomForms.Keys
                    c = DirectCast(Util.ChatBottomForms(cKey), Notification)
                    If c.Mmail AndAlso c.Visible AndAlso c.GetType().Equals(GetType(MessageNotification)) Then
                        DirectCast(c, MessageNotification).ChangeMessage(message, maildate, unreadmail)
                        c.Tag = maildate
                        c.Notes = False
                        Exit For
                    End If
                    c = Nothing
                Next

            End If

            If c Is Nothing Then

                c = New MessageNotification(ModCommon.ThreeDots(message, 50), maildate, CStr(ALERTCOUNT), Nothing, My.Resources.mail_alert, True, unreadmail, False, False, "", "", False, "", "", False)

                c.Tag = maildate
                If Not maildate.Trim.Equals("") Then
                    AddHandler DirectCast(c, MessageNotification).MessageClicked, AddressOf DirectCast(c, MessageNotification).Opennewmail
                Else
                    AddHandler DirectCast(c, MessageNotification).MessageClicked, AddressOf Openmail
                End If
                c.Notify(True)

            End If

            'Play Sound On New Message
            PlayMessageSound()

            ' A general unread-mail alert with no date stops here, so only notices about a
            ' specific mail can auto-open it.
            If String.IsNullOrEmpty(maildate) Then Return

            If Not c Is Nothing AndAlso c.GetType().Equals(GetType(MessageNotification)) AndAlso OMDB.GetSettingsValue("ismailpopup", "False", False) = "True" Then

                MODCOMMON.NEWMAIL_POPUP = True
                DirectCast(c, MessageNotification).Opennewmail(maildate, True)

            End If

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Ignores chatKey; it always shows the main window and opens the notes list.
    ''' </summary>
    Public Sub OpenNote(ByVal chatKey As String)

        frmmain.ShowMainWindow()

        frmmain.OpenListForm("OM.Notes.frmNotes")

    End Sub

    Public Sub OpenTaskList()
        frmmain.ShowMainWindow()

        frmmain.OpenListForm("OM.Task.TaskList")
    End Sub

    Public Sub Openmail(ByVal chatKey As String)

        FrmMain.ShowMainWindow()

        frmMain.OpenListForm("OM.Mail.frmMail")

    End Sub


    ''' <summary>
    ''' Reverse lookup in the translation table: returns the key, which is the lower-cased English
    ''' text, whose translation equals str trimmed. Values are paired with keys by their position in
    ''' the Keys and Values collections. When only the lower-cased form of str matched the first
    ''' test, the exact comparison finds nothing and the result is Nothing. Text with no translation
    ''' is returned unchanged.
    ''' </summary>
    Public Function ChangeEnglishText(ByVal str As String) As String

        Try
            If Util.LanguageText.ContainsValue(str.Trim.ToLower) OrElse Util.LanguageText.ContainsValue(str) Then
                Dim keys As New List(Of String)(Util.LanguageText.Keys.OfType(Of String)())
                Return Util.LanguageText.Values.OfType(Of String)().Select(Function(htI, i) New With {.Key = keys(i), .Value = htI}).Where(Function(htKVP) htKVP.Value = str.Trim).Select(Function(htKVP) htKVP.Key).FirstOrDefault()
            Else
                Return str
            End If
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Looks up the trimmed, lower-cased text as a key and returns its translation; otherwise it
    ''' returns the trimmed text itself. Nothing gives an empty string, so the result can be shown
    ''' directly.
    ''' </summary>
    Public Function ChangeLanguageForText(ByVal text As String) As String

        Try

            If text Is Nothing Then Return ""

            If Util.LanguageText.ContainsKey(text.Trim.ToLower) Then

                Return Util.LanguageText.Item(text.Trim.ToLower)

            End If

            Return text.Trim

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try

    End Function

    Public Function GetMyComputerName() As String

        Return Environment.MachineName

    End Function

    ''' <summary>
    ''' Shows a chat message notification. When no form is open and the Recent tab is selected, it
    ''' first updates that tab's row. Then, if CHAT_BOTTOM is on, it builds a popup: rooms get no
    ''' photo and the form's title, one-to-one chats get the sender's small photo. A click activates
    ''' the open form or opens a chat window. Accept and cancel handlers are added only for call
    ''' requests. Errors are logged.
    ''' </summary>
    Public Sub ShowMessageNotification(ByVal message As String, ByVal key As String, ByVal frm As ChatMaster, Optional ByVal defaultMessage As OM.Packet.protocol.client.Message = Nothing, Optional ByVal callrequest As Boolean = False, Optional ByVal sname As String = "", Optional ByVal chan As String = "", Optional ByVal video As Boolean = False, Optional ByVal orgMessage As String = "")

        Try
            If (frm Is Nothing) Then
                If RECENT_TAB_SELECTED Then
                    Dim m As String = message
                    ' For one-to-one chats the Recent tab row shows orgMessage when one is
                    ' provided. Room keys are recognised by "conference" in the key.
                    If Not key.Contains("conference") AndAlso Not String.IsNullOrEmpty(orgMessage) Then m = orgMessage
                    frmUsers.ChangeRecentTabUserGrid(key, False, m, key.Contains("conference"), key.Contains("conference"), False, video, sname, False, "", False, orgMessage, False, False, Nothing)
                End If
            End If
            If CHAT_BOTTOM = True Then

                Dim notify As MessageNotification

                message = message.Replace("<br>", "")

                If (frm Is Nothing) Then

                    If key.Contains("conference") Then

                        notify = New MessageNotification(message, key, CStr(ALERTCOUNT), defaultMessage, Nothing, False, False, False, callrequest, sname, chan, video, "", "", False)

                    Else
                        ' The photo lookup needs a known user for the key. An unknown id throws
                        ' and the Catch logs it, so neither the popup nor the sound follows.
                        notify = New MessageNotification(message, key, CStr(ALERTCOUNT), defaultMessage, Modcommon.GetUserPhotofromkey(UserCollection.GetUser(ModCommon.UserID(key)).PhotoKey, ModCommon.UserID(key)), False, False, False, callrequest, sname, chan, video, "", "", False)
                    End If

                Else

                    message = RegexHelper.RemoveHTMLTag(message)

                    Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(key)

                    If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                        notify = New MessageNotification(message, key, CStr(ALERTCOUNT), defaultMessage, Nothing, False, False, False, callrequest, sname, chan, video, frm.Text, "", False)
                    ElseIf Not xArg.IsSeal Then
                        notify = New MessageNotification(message, key, CStr(ALERTCOUNT), defaultMessage, Modcommon.GetUserPhotofromkey(UserCollection.GetUser(ModCommon.UserID(key)).PhotoKey, ModCommon.UserID(key)), False, False, False, callrequest, sname, chan, video, "", "", False)
                    End If

                End If

                If Not notify Is Nothing Then


                    If Not frm Is Nothing Then
                        AddHandler notify.MessageClicked, AddressOf frm.MakeActiveWindow
                    Else
                        AddHandler notify.MessageClicked, AddressOf notify.OpenChatWindow
                    End If

                    ' Accept and cancel are bound to frm's methods, so a call request must be
                    ' passed together with its chat form.
                    If callrequest Then

                        AddHandler notify.accept, AddressOf frm.AcceptVideoVoiceRequest

                        AddHandler notify.cancel, AddressOf frm.CancelVideoVoiceRequest

                    End If

                    notify.Notify(True)

                End If

                PlayMessageSound()

            End If

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Shows a plugin or output notification keyed by pluginName. If a bottom notification with
    ''' that key already exists, only its text is replaced and the method ends without sound.
    ''' Otherwise it picks the wall icon for the output plugins or the user's photo, and wires
    ''' clicks on the wall and time notices to the main form's wall. It then shows the notice and
    ''' plays the sound.
    ''' </summary>
    Public Sub ShowMessageNotification(ByVal message As String, ByVal key As String, Optional ByVal pluginName As String = "")

        Try

            message = message.Replace("<br>", "")

            If Util.ChatBottomForms.Count > 0 Then

                For Each cKey In Util.ChatBottomForms.Keys

                    Dim fn As Notification = DirectCast(Util.ChatBottomForms(cKey), Notification)
                    ' Matching uses NotificationKey alone, without a visibility check. With an
                    ' empty pluginName, an existing notification with an empty key is updated
                    ' instead of a new one being shown.
                    If fn.NotificationKey = pluginName Then
                        DirectCast(fn, MessageNotification).ChangeMessage(message)
                        Exit Sub
                    End If

                Next

            End If
            Dim photo As Image

            Select Case pluginName

                Case "Output Wall", "Output Time" : photo = My.Resources.office_wall_18
                Case "Output Desk" : photo = My.Resources.office_wall_18
                Case Else : photo = Modcommon.GetUserPhotofromkey(UserCollection.GetUser(ModCommon.UserID(key)).PhotoKey, ModCommon.UserID(key))
            End Select

            Dim notify As New MessageNotification(message, key, CStr(ALERTCOUNT), Nothing, photo, False, False, False, False, "", "", False, "", pluginName, False)

            If Not String.IsNullOrEmpty(pluginName) Then

                Select Case pluginName

                    Case "Output Time", "Output Wall" : AddHandler notify.MessageClicked, AddressOf frmMain.ShowWall

                End Select

            End If

            notify.Notify(True)

            PlayMessageSound()

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Exact type comparison: a subclass of frmChat does not count.
    ''' </summary>
    Public Function IsChatWindow(ByVal f As OM.Plugin.Details) As Boolean

        Try

            If f.GetType() Is GetType(frmChat) Then

                Return True

            End If


        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' One-shot test: returns True for the first mail form seen after NEWMAIL_POPUP was set and
    ''' clears the flag, so later mail forms return False.
    ''' </summary>
    Public Function IsNewMailWindow(ByVal f As OM.Plugin.Details) As Boolean

        Try

            If f.GetType().ToString = "OM.Mail.frmAddMail" AndAlso MODCOMMON.NEWMAIL_POPUP = True Then
                MODCOMMON.NEWMAIL_POPUP = False
                Return True

            End If


        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Compares the full type name as text, as do the mail and desk checks. A type renamed or moved
    ''' to another namespace no longer matches.
    ''' </summary>
    Public Function IsTaskWindow(ByVal f As OM.Plugin.Details) As Boolean

        Try
            Return f.GetType().ToString = "OM.Task.TaskDetail"


        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try

        Return False

    End Function

    Public Function IsMailWindow(ByVal f As OM.Plugin.Details) As Boolean

        Try
            Return f.GetType().ToString = "OM.Mail.frmAddMail"


        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try

        Return False

    End Function

    Public Function IsDeskWindow(ByVal f As OM.Plugin.Details) As Boolean

        Try
            Return f.GetType().ToString = "OM.Desk.TicketDetail"


        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Does nothing in do-not-disturb. With message sounds on, it plays MESSAGE_SOUND if that file
    ''' exists, then re-triggers the pending call ring. With message sounds off, neither happens.
    ''' </summary>
    Public Sub PlayMessageSound()

        Try

            If ExClient.Client().UserStatus = ShowType.dnd Then Exit Sub

            If ModCommon.IS_MESSAGE_SOUND Then

                If IO.File.Exists(MESSAGE_SOUND) Then

                    IPLAY_SOUND.PlaySound(MODCOMMON.MESSAGE_SOUND)

                End If

                ModCommon.StartRingingForVoiceCall()
            End If

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try

    End Sub

    Public Function HaveProductName() As Boolean

        Return Not String.IsNullOrEmpty(My.Application.Info.Title)

    End Function

    ''' <summary>
    ''' Idle here means the connection's presence is away.
    ''' </summary>
    Public Function IsUserIdle() As Boolean
        Return ExClient.Client().UserStatus = ShowType.away
    End Function


    ''' <summary>
    ''' True only for a server strictly newer than the given version. A server reporting exactly
    ''' 1.2.2 returns False, and each sibling check below follows the same rule.
    ''' </summary>
    Public Function Is_Above_1_2_2_Server() As Boolean

        Return IsLatestServer(New Version(1, 2, 2))

    End Function

    Public Function Is_Above_1_4_2_Server() As Boolean

        Return IsLatestServer(New Version(1, 4, 2))

    End Function

    Public Function Is_Above_1_4_3_Server() As Boolean

        Return IsLatestServer(New Version(1, 4, 3))

    End Function

    Public Function Is_Above_1_5_0_Server() As Boolean

        Return IsLatestServer(New Version(1, 5, 0))

    End Function

    Public Function Is_Above_1_8_1_Server() As Boolean

        Return IsLatestServer(New Version(1, 8, 1))

    End Function

    Public Function Is_Above_1_9_17_Server() As Boolean

        Return IsLatestServer(New Version(1, 9, 17))

    End Function

    Public Function Is_Above_1_9_22_Server() As Boolean

        Return IsLatestServer(New Version(1, 9, 22))

    End Function

    Public Function Is_Above_1_9_25_Server() As Boolean

        Return IsLatestServer(New Version(1, 9, 25))

    End Function

    Public Function Is_Above_1_9_33_Server() As Boolean

        Return IsLatestServer(New Version(1, 9, 33))

    End Function

    Public Function Is_Above_1_9_40_Server() As Boolean

        Return IsLatestServer(New Version(1, 9, 40))

    End Function

    Public Function Is_Above_1_9_47_Server() As Boolean

        Return IsLatestServer(New Version(1, 9, 47))

    End Function

    Public Function Is_Above_1_9_48_Server() As Boolean

        Return IsLatestServer(New Version(1, 9, 48))

    End Function

    ''' <summary>
    ''' Strict comparison, CompareTo &gt; 0. ToVersion builds at most three parts, so a server
    ''' reported as 1.9.22 equals New Version(1,9,22) and returns False. Nothing or a failed
    ''' comparison gives False.
    ''' </summary>
    Public Function IsLatestServer(ByVal oldVersion As Version) As Boolean

        Try
            If SERVER_VERSION Is Nothing Then
                Return False
            Else
                Return SERVER_VERSION.CompareTo(oldVersion) > 0
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' True when the current keyboard input language writes right to left.
    ''' </summary>
    Private Function IsRTL() As Boolean
        Return InputLanguage.CurrentInputLanguage.Culture.TextInfo.IsRightToLeft
    End Function


    ''' <summary>
    ''' Auto detect text directions of text
    ''' </summary>
    Public Function IsRTL(ByVal content As String, Optional ByVal isReceivedMessage As Boolean = False) As Boolean

        ' Outgoing text counts as right-to-left when the keyboard layout is. Received text skips
        ' that check. Otherwise the content is scanned for any character in the listed
        ' right-to-left script ranges, and a single such character anywhere is enough.
        Dim r As Boolean
        If isReceivedMessage = False Then
            r = IsRTL()
        End If
        If r = False AndAlso Not String.IsNullOrEmpty(content) Then
            Dim rtlRegEx As New System.Text.RegularExpressions.Regex("[\u0600-\u06ff]|[\u0750-\u077f]|[\ufb50-\ufc3f]|[\ufe70-\ufefc]|[א-ת]")
            r = rtlRegEx.IsMatch(content)
        End If
        Return r
    End Function


    ''' <summary>
    ''' In the default view it only switches the main window's tab. Otherwise it restores a
    ''' minimised form, maximised when Tag is "M", then activates it, raises it above other windows
    ''' and puts focus in the send box without selecting text.
    ''' </summary>
    Public Sub ActivateChatWindow(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)

        Try

            If DEFAULTVIEW Then

                ICHAT_TABS.ChangeActiveTab(xArg.Key, True, False)

            Else

                If cForm.WindowState = FormWindowState.Minimized Then

                    If cForm.Tag = "M" Then

                        cForm.WindowState = FormWindowState.Maximized

                    Else

                        cForm.WindowState = FormWindowState.Normal

                    End If

                End If


                cForm.Activate()

                cForm.BringToFront()
                WinMod.MakeWindowTop(cForm.Handle)
                cForm.SetSendFocus(False)

            End If

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try


    End Sub

    Public Function CreateGroupFileKey() As Jid
        Return New Jid(String.Format("{0}_{1}@groupfile.com", ModCommon.ServerKey(ExClient.Client.UserKey), Now.ToString("HHmmss", CultureInfo.InvariantCulture)))
    End Function

    ''' <summary>
    ''' Produces "&lt;id&gt;@ " with a single space as the server part, the same placeholder
    ''' CreateJID inserts for keys without "@". For example, 42 gives "42@ ".
    ''' </summary>
    Public Function ToUserKey(ByVal userID As Int64) As String
        Return String.Format("{0}@ ", userID)
    End Function

    ''' <summary>
    ''' True when the font style string equals a default style. That means 10-point Segoe UI in the
    ''' design's default color, written either pipe-separated or in the CSS-like form, or the pipe
    ''' form with black. Designs that do not allow font editing always report default, as does an
    ''' empty style. A missing trailing "|" is added before comparing, so "Segoe UI|10|black"
    ''' matches. fontStyle itself is not changed.
    ''' </summary>
    Public Function IsDefaultFontStyle(ByRef fontStyle As String) As Boolean

        Try

            Dim currentFont As String = fontStyle
            If Not ICHAT_DESIGN.IsEditableFontStyle Then Return True
            Dim fcolor As String = ICHAT_DESIGN.GetDefaultFontColor()

            If String.IsNullOrEmpty(currentFont) Then Return True
            If Not currentFont.EndsWith("|") Then currentFont += "|"
            Return (currentFont.Equals("Segoe UI|10|" & fcolor & "|") OrElse currentFont.Equals("COLOR: " & fcolor & "; FONT-FAMILY: Segoe UI; FONT-SIZE: 10pt;|") OrElse currentFont.Equals("Segoe UI|10|black|"))
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Picks the renderer: DefaultChatView for the compact view, BubbleChatView otherwise. It
    ''' returns early when the current renderer already has that type. Otherwise it installs the new
    ''' renderer and replaces ICHAT_TABS with a new instance, so the tab manager is rebuilt only on
    ''' first use or on a design change.
    ''' </summary>
    Public Sub SetChatView()

        Try

            If COMPACT_CHAT_VIEW Then

                If ICHAT_DESIGN IsNot Nothing AndAlso ICHAT_DESIGN.GetType().Equals(GetType(DefaultChatView)) Then
                    Return
                Else
                    ICHAT_DESIGN = New DefaultChatView()
                End If
            Else
                If ICHAT_DESIGN IsNot Nothing AndAlso ICHAT_DESIGN.GetType().Equals(GetType(BubbleChatView)) Then
                    Return
                Else
                    ICHAT_DESIGN = New BubbleChatView()
                End If

            End If

            ICHAT_TABS = New BrowserChatTabs()

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Appends "/resource" when a resource is given. A key containing "@" is used as is; otherwise
    ''' a single space is inserted as the server part. So ("42", "pc") gives "42@ /pc", and
    ''' ("42@host", "") gives "42@host".
    ''' </summary>
    Public Function CreateJID(ByVal uKey As String, ByVal resource As String) As OM.Packet.Jid

        If Not String.IsNullOrEmpty(resource) Then resource = "/" & resource

        If (uKey.Contains("@")) Then
            Return New OM.Packet.Jid(uKey & resource)
        End If

        Return New OM.Packet.Jid(String.Format("{0}@{1}{2}", uKey, " ", resource))

    End Function

    Public Function CreateJID(ByVal uKey As OM.Packet.Jid, ByVal resource As String) As OM.Packet.Jid

        Return CreateJID(uKey.ToString(), resource)

    End Function

    ''' <summary>
    ''' Joins id and server with "@", then applies the rules of the string overload.
    ''' </summary>
    Public Function CreateJID(ByVal uID As String, ByVal serverId As String, ByVal resource As String) As OM.Packet.Jid

        Return CreateJID(String.Format("{0}@{1}", uID, serverId), resource)

    End Function

    Public Function CreateJID(ByVal uKey As String) As OM.Packet.Jid

        Return ModCommon.CreateJID(uKey, "")

    End Function

    Public Function GetDisallowPasteAlertMessage() As String

    End Function

    Public Function GetBrowserDocumentText() As String

        Return ICHAT_TABS.GetBrowserDocumentText()

    End Function


    ''' <summary>
    ''' Maps the OM.Common.Func direction tests to a RightToLeft value. Empty content uses the
    ''' keyboard-based test, isFullRTL the whole-text test, and anything else the content test.
    ''' Errors are logged and give No.
    ''' </summary>
    Public Function CheckRTL(ByVal content As String, Optional ByVal isFullRTL As Boolean = False) As RightToLeft

        Dim auto As Boolean
        Dim result As RightToLeft = RightToLeft.No

        Try

            If String.IsNullOrEmpty(content) Then
                auto = OM.Common.Func.IsRTL()
            ElseIf isFullRTL Then
                auto = OM.Common.Func.IsFullRTL(content)
            Else
                auto = OM.Common.Func.IsRTL(content)
            End If

            If auto Then
                result = RightToLeft.Yes
            Else : result = RightToLeft.No
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex.Message)
        End Try
        Return result

    End Function

    ''' <summary>
    ''' In the default view it always flashes the main window, whatever handle was passed. The flash
    ''' is skipped only when that main window is already in the foreground and not minimised.
    ''' </summary>
    Public Sub FlashBeginChatAlways(ByVal hwnd As Int64)

        Try

            If DEFAULTVIEW Then

                hwnd = frmMain.Handle

            End If

            If WinMod.GetForegroundwindowHandle = hwnd AndAlso DEFAULTVIEW AndAlso frmMain.WindowState <> FormWindowState.Minimized Then
                Return
            End If


            FlashWin.Flash(hwnd, FlashWin.FLASH_COUNT)

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Keys containing "conference" are looked up as group or room forms, and all others as
    ''' one-to-one forms. Nothing, an unknown key or an error gives Nothing.
    ''' </summary>
    Public Function GetChatForm(ByVal chatkey As String) As ChatMaster

        Try

            If chatkey Is Nothing Then
                Return Nothing
            End If

            If chatkey.Contains("conference") Then

                If ICHAT_TABS.IsGroupChatFormExsits(chatkey) Then

                    Return ICHAT_TABS.GetGroupChatForm(chatkey)

                End If

            Else

                If ICHAT_TABS.IsChatFormExsits(chatkey) Then
                    Return ICHAT_TABS.GetChatForm(chatkey)
                End If

            End If

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Passes the HTML to the main browser's "emoconvertt2" script. An empty result falls back to
    ''' the original text, and without a loaded document the text is returned unchanged.
    ''' </summary>
    Public Function ReplaceEmojiSymbolToImage(ByVal htm As String) As String
        Dim grmsg As String = htm
        Try

            If frmMain.WBrowser.Document IsNot Nothing Then
                htm = frmMain.WBrowser.Document.InvokeScript("emoconvertt2", {htm})
                If String.IsNullOrEmpty(htm) Then
                    htm = grmsg
                End If
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return htm

    End Function

    ''' <summary>
    ''' Departments are hidden only when the all-users tab is turned off and the signed-in user is
    ''' not a manager.
    ''' </summary>
    Public Function CanShowDepartments() As Boolean

        If Not DISPLAY_ALL_USERS_TAB AndAlso Not ExClient.Client().IsManager Then

            Return False

        End If

        Return True

    End Function

    ''' <summary>
    ''' True only while REMOTEDESK is set and the arguments for REMOTEDESK_KEY hold a remote-desktop
    ''' session whose Senderr flag is set. It returns Nothing after logging an exception.
    ''' </summary>
    Public Function IsRemoteSharingRunning() As Boolean

        Try

            Dim RCExist As Boolean = False

            If REMOTEDESK Then

                Dim xargs As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)

                If Not xargs Is Nothing AndAlso Not xargs.RD Is Nothing AndAlso xargs.RD.Senderr Then

                    RCExist = True

                End If
            End If
            Return RCExist

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' Clears FCHAT_KEY. Declared as a Function, it returns Nothing.
    ''' </summary>
    Public Function ClearAutoSwitchNewTabKey()

        FCHAT_KEY = String.Empty

    End Function

    ''' <summary>
    ''' Under the dark theme it loads darkImgName instead of imgName. An unknown name gives Nothing.
    ''' </summary>
    Public Function GetResourceImage(ByVal imgName As String, ByVal darkImgName As String) As Image
        If OM.Common.Template.IS_DARK_THEME Then
            imgName = darkImgName
        End If
        Return DirectCast(My.Resources.ResourceManager.GetObject(imgName), Image)
    End Function

    ''' <summary>
    ''' Returns val2 under the dark theme and val1 otherwise.
    ''' </summary>
    Public Function GetTemplateValue(ByVal val1 As String, ByVal val2 As String) As String
        If OM.Common.Template.IS_DARK_THEME Then
            Return val2
        Else
            Return val1
        End If
    End Function

    ''' <summary>
    ''' Hands the text to the shell, which opens it with the associated program. Empty or Nothing is
    ''' ignored.
    ''' </summary>
    Public Sub OpenURL(ByVal url As String)
        If Not String.IsNullOrEmpty(url) Then
            Process.Start(url)
        End If
    End Sub

    ''' <summary>
    ''' Base address "&lt;scheme&gt;://&lt;server IP&gt;:&lt;WEB_API_PORT&gt;", using https when
    ''' IS_SSL_WEB_API is set and http otherwise.
    ''' </summary>
    Public Function GetWebApiUrl()
        CertificateCallback()
        Return String.Format("{2}://{0}:{1}", DirectCast(ExClient.Client, OM.Client.XMPPConnection).ServerIP, WEB_API_PORT, IIf(IS_SSL_WEB_API, "https", "http"))
    End Function

    ''' <summary>
    ''' Same scheme and port for an explicitly given host, with the "/oapi/email" path appended.
    ''' </summary>
    Public Function GetWebApiUrl(ByVal server As String)
        CertificateCallback()
        Return String.Format("{2}://{0}:{1}/oapi/email", server, WEB_API_PORT, IIf(IS_SSL_WEB_API, "https", "http"))
    End Function

    ''' <summary>
    ''' Under SSL it clears the process-wide ServicePointManager validation callback. Every later
    ''' HTTPS request in the process then uses the default certificate validation.
    ''' </summary>
    Private Sub CertificateCallback()
        If IS_SSL_WEB_API Then
            System.Net.ServicePointManager.ServerCertificateValidationCallback = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Calls ClearSound on the current player before replacing it with one chosen from
    ''' MESSAGE_SOUND_DEVICE. Run it again after changing that setting.
    ''' </summary>
    Public Sub InitPlaySoundDevice()
        Try
            If IPLAY_SOUND IsNot Nothing Then
                IPLAY_SOUND.ClearSound()
            End If
            IPLAY_SOUND = GetSoundDeviceInterface()
        Catch ex As Exception
            OM.Client.Func.AppendFile(ex)
        End Try
    End Sub

    Public Function GetSoundDeviceInterface() As IPlaySound
        Return GetSoundDeviceInterface(MESSAGE_SOUND_DEVICE)
    End Function

    ''' <summary>
    ''' An empty device name or "Default Output Device" selects the default-device player. Any other
    ''' name selects the custom-device player.
    ''' </summary>
    Public Function GetSoundDeviceInterface(ByVal soundDevice As String) As IPlaySound
        If Not String.IsNullOrEmpty(soundDevice) AndAlso soundDevice <> "Default Output Device" Then
            Return New CustomDeviceSound()
        End If
        Return New DefaultDeviceSound()
    End Function

    Public Enum ChatDesignEnum
        [Default] = 0
        Bubble = 1
    End Enum

    ''' <summary>
    ''' Values grow with the span of history, from None = 0 to All = 7.
    ''' </summary>
    Public Enum ChatHistoryType
        None = 0
        Today = 1
        FromYesterday = 2
        Last3Days = 3
        Last7Days = 4
        Last1Month = 5
        Last3Months = 6
        All = 7
    End Enum

    ''' <summary>
    ''' Bit flags, so several can be set at once. CLIENT_CONNECTION is CONNECTING Or CONNECTED
    ''' (65536 + 131072 = 196608), and CLIENT_P2P is P2P_AUDIO Or P2P_VIDEO (1048576 + 2097152 =
    ''' 3145728). An And test against either composite matches when either part is set.
    ''' </summary>
    Public Enum ClientFlag
        CLIENT_CLOSED = 0
        CLIENT_SNDINPUT_READY = 1
        CLIENT_SNDOUTPUT_READY = 2
        CLIENT_VIDEO_READY = 4
        CLIENT_DESKTOP_ACTIVE = 8
        CLIENT_SNDINPUT_VOICEACTIVATED = 16
        CLIENT_SNDINPUT_DENOISING = 32
        CLIENT_SNDINPUT_AGC = 64
        CLIENT_SNDOUTPUT_MUTE = 128
        CLIENT_SNDOUTPUT_AUTO3DPOSITION = 256
        CLIENT_SNDINPUT_AEC = 512
        CLIENT_SNDINOUTPUT_DUPLEX = 1024
        CLIENT_TX_AUDIO = 4096
        CLIENT_TX_VIDEO = 8192
        CLIENT_MUX_AUDIOFILE = 16384
        CLIENT_TX_DESKTOP = 32768
        CLIENT_CONNECTING = 65536
        CLIENT_CONNECTED = 131072
        CLIENT_CONNECTION = 196608
        CLIENT_AUTHORIZED = 262144
        CLIENT_P2P_AUDIO = 1048576
        CLIENT_P2P_VIDEO = 2097152
        CLIENT_P2P = 3145728
    End Enum

    ''' <summary>
    ''' Values are a zero-based index, not the DPI number: DPI_144 is 2.
    ''' </summary>
    Public Enum DPIType
        DPI_96 = 0
        DPI_120 = 1
        DPI_144 = 2
        DPI_192 = 3
    End Enum

    ''' <summary>
    ''' Numeric values are set explicitly and differ from the declaration order, e.g. Login is 0 and
    ''' Chat is 4.
    ''' </summary>
    Public Enum FrmType
        Chat = 4
        Users = 3
        Login = 0
        GroupChat = 2
        Notes = 1
        Reminder = 5
        Mail = 6
        Information = 7
        LoadingScreen = 8
        OfficeWall = 9
        Desk = 10
        OutputTask = 11
        ServerPlugin = 12
        Game = 13
        Games = 14
        CannedMessage = 15
    End Enum

    Public Enum GalleryType
        None = 0
        AllFiles = 1
        Images = 2
        Documents = 3
        Links = 4
        AudioVideos = 5
        Starred = 6
    End Enum

    Public Enum NetworkType
        Network1 = 1
        Network2 = 2
        Network3 = 3
        Network4 = 4
        Network5 = 5
        Network6 = 6
        Network7 = 7
        Network8 = 8
        Network9 = 9
        Network10 = 10
        Network11 = 11
        Network12 = 12
        Network13 = 13
        Network14 = 14
        Network15 = 15
        Network16 = 16
        Network17 = 17
    End Enum

    ''' <summary>
    ''' Popup is the only value that SetActiveChatWindow treats specially. Tabbed and Tiles both
    ''' switch tabs in the main window.
    ''' </summary>
    Public Enum WindowViewType
        Tabbed = 0
        Popup = 1
        Tiles = 2
    End Enum

End Module
