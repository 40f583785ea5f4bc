' Loads the user's saved main and display options into shared globals, then applies them to the
' main and users windows, the sound files, the chat view and the video device settings.
' LoadDefaultMainOptions is the entry point. It reads the option objects, normalizes values and
' calls helpers such as SetChatLogSaveRelatedSettings, CheckShowAllUserTab and
' CheckSoundFilesExists, each of which depends on globals assigned just before it. It also
' schedules a video device probe that later runs on the thread pool and saves the first detected
' camera. The message and chat helpers cache escape and preset messages, send availability
' requests and pass chat window work to ICHAT_TABS. Many methods log exceptions with Func.LogData
' instead of rethrowing them.
Imports OM.RD
Imports OM.Common
Imports OM.OMDB.DTO
Imports OM.Client
Imports OM.Packet
Imports OM.User
Imports TortaTro.ChatExtension
Imports OM.File
Imports System.IO
Imports System.Threading
Imports TortaTro.Utilities
Imports System.Text.RegularExpressions
Imports OM.Plugin
Imports OM.Packet.protocol
Imports OM.Snip
Imports TortaTro.My.Resources
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.action
Imports OM.OMDB

Partial Friend NotInheritable Class Actions

#Region "Initialize Settings"

    ''' <summary>
    ''' Rewrites the startup registry value so it launches this executable with the /m switch,
    ''' keeping a "[Device]" argument if the stored value had one. For example, a stored value
    ''' containing "[device]" becomes the quoted executable path followed by " /m [Device]", and an
    ''' empty or missing value gets just " /m".
    ''' </summary>
    Public Shared Sub SetStartUpValue()
        Try
            Dim strPath As String = RegistryHelper.GetValue(RegistryEnum.CurrentVersion, RegistryKeyword.TORTATRO)
            ' A missing value becomes empty, so the ToUpper call below never runs on Nothing.
            If String.IsNullOrEmpty(strPath) Then strPath = String.Empty

            ' The value is upper-cased before the search, so the marker matches in any letter
            ' case.
            If strPath.ToUpper.Contains("[DEVICE]") Then
                strPath = """" + Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), PRODUCT_EXE_NAME & ".EXE") & """ /m [Device]"
            Else
                strPath = """" + Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), PRODUCT_EXE_NAME & ".EXE") & """ /m"
            End If

            RegistryHelper.SetValue(RegistryEnum.CurrentVersion, RegistryKeyword.TORTATRO, strPath)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub LoadDefaultMainOptions()
        Try
            LoadDefaultAttributes()

            Dim mOptions = UserSettings.GetDefaultMainOptions

            SHOW_POPUP_MESSAGE = mOptions.ShowPopupMessage
            SHOW_STATUS_POPUP = mOptions.StatusPopup
            OFFLINEUSER_SEPARATEGROUP = mOptions.OfflineUser
            HIDE_WHENMINIMIZED = mOptions.HideWhenMinimized
            SHOW_TOOLBAR = mOptions.ShowToolBar
            PIN_MSGWINDOW = mOptions.PinMsgWindow
            SHOWONLY_OPENEDCHATS = mOptions.ShowOnlyOpenedChats
            OM_LANGUAGE = mOptions.Language
            CONVERT_TO_NETWORK_PATH = mOptions.NetworkPath
            ' The unread count comes from the local log database, not from the options object, and
            ' CheckNewMailAvailable reads it.
            UNREAD_MAIL = OMLOGDB.GetUnreadMailCount
            HideGroupHelper.SetGroups(mOptions.HideGroups)
            VOICE_SERVERIP = mOptions.voiceserverip

            SIGN_OUT = mOptions.SignOut
            LEAVE_GROUP_CHAT = mOptions.LeaveGC
            CLOSE_INACTIVE_CHAT = mOptions.Chatclose
            ' TryParse leaves CLOSE_INACTIVE_CHAT_MIN at 0 when the stored minutes are empty or
            ' not a number.
            Integer.TryParse(mOptions.ChatCloseMinute, CLOSE_INACTIVE_CHAT_MIN)

            ' For example, Chatclose true with ChatCloseMinute "abc" or "0" gives 0 minutes, so
            ' auto-close is turned off rather than kept with a zero interval.
            If CLOSE_INACTIVE_CHAT_MIN = 0 AndAlso CLOSE_INACTIVE_CHAT Then
                CLOSE_INACTIVE_CHAT = False
            End If

            ADD_OFFLINEUSER_GROUP_CHAT = mOptions.AddOffline

            ' These two options, like the server version at the end, are taken from saved settings
            ' only while the client is not authenticated. Otherwise the current globals are left
            ' as they are.
            If Not ExClient.Client.Authenticated Then
                SERVER_LESS_COMMUNICATION = mOptions.ServerLessCommunication
                PREVIOUS_GROUP_CHAT_MESSAGE = mOptions.PreviousGroupChatMessage
            End If

            IS_CUSTOM_CLIENT = Not HaveProductName()

            If HIDE_WHENMINIMIZED Then frmMain.mnuHideWhenMinimized.Checked = True Else frmMain.mnuHideWhenMinimized.Checked = False
            If mOptions.LoadStartup Then SetStartUpValue()

            ' The stored name goes through ChangeEnglishText and is compared to "Popup" without
            ' regard to case. Any other value, including an empty one, selects the tabbed view.
            If ChangeEnglishText(mOptions.WindowView).ToLower = "Popup".ToLower Then
                WINDOW_VIEW = WindowViewType.Popup
            Else
                WINDOW_VIEW = WindowViewType.Tabbed
            End If

            ' ChangeDefaultView is called only when DEFAULTVIEW disagrees with the chosen view:
            ' popup expects DEFAULTVIEW false, and tabbed expects it true.
            If WINDOW_VIEW = WindowViewType.Popup Then
                If DEFAULTVIEW Then frmMain.ChangeDefaultView()
            Else
                If Not DEFAULTVIEW Then frmMain.ChangeDefaultView()
            End If

            frmUsers.CheckedWindowview(WINDOW_VIEW.ToString)

            ' CHATLOG_SAVE must be set before SetChatLogSaveRelatedSettings, which reads it and
            ' may force SHOWONLY_OPENEDCHATS on, overriding the value assigned above.
            CHATLOG_SAVE = mOptions.SaveLog
            SetChatLogSaveRelatedSettings()
            CHAT_AUTOCOPY = mOptions.AutoCopy
            CHAT_IDLE = mOptions.ChatIdle
            SPELL_CHECK = mOptions.SpellCheck
            CLICK_CHAT = mOptions.ClickChat
            CHAT_POPUP = mOptions.Popup
            ' Popup and history settings are turned into empty strings because later code calls
            ' string methods on them; ShowNotification, for example, calls CHAT_HISTORY.ToLower.
            If CHAT_POPUP Is Nothing Then CHAT_POPUP = String.Empty
            CHAT_BOTTOM = mOptions.Bottom
            CHAT_HISTORY = mOptions.ChatHistory
            If CHAT_HISTORY Is Nothing Then CHAT_HISTORY = String.Empty
            IS_AUTO_SWITCH_NEW_TAB = mOptions.AutoSwitchNewTab
            CHAT_FONT_COLOR = mOptions.FontColor
            CHAT_FONT_UNDERLINE = mOptions.FontUnderline
            CHAT_FONT_ITALIC = mOptions.FontItalic
            CHAT_FONT_BOLD = mOptions.FontBold
            CHAT_FONT_NAME = mOptions.FontName
            CHAT_FONT_SIZE = mOptions.FontSize
            CHAT_MAX = mOptions.ChatMax
            CHAT_TOP = mOptions.ChatTop
            CHAT_LEFT = mOptions.ChatLeft
            CHAT_WIDTH = mOptions.ChatWidth
            CHAT_HEIGHT = mOptions.ChatHeight

            IS_LOGIN_SOUND = mOptions.IsLoginSound
            IS_LOGOUT_SOUND = mOptions.IsLogoutSound
            IS_RING_SOUND = mOptions.IsRingSound
            IS_MESSAGE_SOUND = mOptions.IsMessageSound
            IS_BUZZ_SOUND = mOptions.IsBuzzSound

            MESSAGE_SOUND = mOptions.MessageSound
            LOGIN_SOUND = mOptions.LoginSound
            LOGOUT_SOUND = mOptions.LogoutSound
            RING_SOUND = mOptions.RingSound
            BUZZ_SOUND = mOptions.BuzzSound
            MESSAGE_SOUND_DEVICE = mOptions.MessageSoundDevice

            ' Missing sound files are replaced with defaults right after the paths are assigned,
            ' before InitPlaySoundDevice runs.
            CheckSoundFilesExists()
            InitPlaySoundDevice()

            ALLOW_ENTER = mOptions.AllowEnter
            Template.TEMPLATE_FILE_NAME = mOptions.ChatThemeFile

            ' Clearing the cache makes GetEscapeMessages reload the list from OMDB. Preset
            ' messages are not cleared, so GetPresetMessages loads them only while its cache is
            ' still empty.
            CHAT_ESCAPE_MESSAGES = Nothing
            GetEscapeMessages()
            GetPresetMessages()
            GetHideUserGroups()
            CustomGroupHelper.SetFavoriteUsers()

            Dim displayOption = UserSettings.GetDisplayOptions()

            HIDE_PHOTO = displayOption.HidePhoto
            ALL_USERS_TAB_SELECTED = displayOption.AllUsersTab
            RECENT_TAB_SELECTED = displayOption.RecentTab
            SHOW_FAVOURITE_USERS = displayOption.FavouriteUsers
            SHOW_RECENT_USERS = displayOption.RecentUsers
            COMPACT_CHAT_VIEW = displayOption.CompactView

            'reset theme image file name if it is empty, compact view is on or chat background is not allowed to change
            If Not CAN_CHANGE_CHAT_BACKGROUND OrElse COMPACT_CHAT_VIEW OrElse Template.TEMPLATE_FILE_NAME Is Nothing Then Template.TEMPLATE_FILE_NAME = String.Empty

            Template.SetChatToolbarColor()
            SetChatView()

            ' Runs after the display options are read and before the tab labels are styled, so a
            ' hidden all-users tab cannot stay selected.
            CheckShowAllUserTab()

            ' The selected tab label gets the blue color. When neither the all-users tab nor the
            ' recent tab is selected, favourites is styled as selected. When recent is selected,
            ' this block changes no colors and the recent block below sets them.
            If SHOW_FAVOURITE_USERS Then
                frmUsers.PnlFavouriteTab.Visible = True
                frmUsers.lblFavouriteUser.Visible = True
                If ALL_USERS_TAB_SELECTED Then
                    frmUsers.lblAllUser.ForeColor = Color.FromArgb(3, 50, 204)
                    frmUsers.lblFavouriteUser.ForeColor = Color.Gray
                    frmUsers.lblRecent.ForeColor = Color.White
                ElseIf Not RECENT_TAB_SELECTED Then
                    frmUsers.lblAllUser.ForeColor = Color.Gray
                    frmUsers.lblRecent.ForeColor = Color.White
                    frmUsers.lblFavouriteUser.ForeColor = Color.FromArgb(3, 50, 204)
                End If
            Else
                frmUsers.PnlFavouriteTab.Visible = False
            End If

            ' The recent tab lives on PnlFavouriteTab, so showing recent users makes the panel
            ' visible even when favourites are off. Turning recent off also clears
            ' RECENT_TAB_SELECTED so it cannot remain the selected tab.
            If SHOW_RECENT_USERS Then
                frmUsers.PnlFavouriteTab.Visible = True
                frmUsers.lblRecent.Visible = True
                If Not SHOW_FAVOURITE_USERS Then
                    frmUsers.HideFavoriteLabel()
                Else
                    frmUsers.ShowFavoriteLabel()
                End If
                If RECENT_TAB_SELECTED Then
                    frmUsers.lblRecent.ForeColor = Color.FromArgb(3, 50, 204)
                    frmUsers.lblFavouriteUser.ForeColor = Color.Black
                    frmUsers.lblAllUser.ForeColor = Color.Black
                End If
            Else
                RECENT_TAB_SELECTED = False
                frmUsers.HideRecentLabel()
            End If

            frmUsers.ShowProfilePicture()
            frmUsers.SetDarkModeToMenu()
            frmUsers.Refresh()

            If DISPLAY_ALL_USERS_TAB Then
                frmUsers.ShowAllUserTab()
            Else
                frmUsers.lblAllUser.Visible = DISPLAY_ALL_USERS_TAB
            End If

            ToDoIntervalTask.Add("RDInit", AddressOf ThreadRDInit, 3)

            ' The converted version is stored globally and also handed to OMDB.
            If Not ExClient.Client.Authenticated AndAlso Not String.IsNullOrEmpty(mOptions.ServerVersion) Then
                SERVER_VERSION = ToVersion(mOptions.ServerVersion)
                OMDB.SetServerVersion(SERVER_VERSION)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces each sound path that does not point to an existing file with the default file
    ''' beside the executable. File.Exists returns false for Nothing or empty paths, so unset sounds
    ''' also get defaults. needToUpdate starts true and is cleared on any replacement, so the paths
    ''' are saved back only when at least one changed. For example, if only the ring file is
    ''' missing, RING_SOUND becomes the exe folder plus "RING.wav" and all five paths are written.
    ''' </summary>
    Private Shared Sub CheckSoundFilesExists()
        Try
            Dim sPath = Path.GetDirectoryName(Application.ExecutablePath)
            Dim needToUpdate = True

            If Not IO.File.Exists(MESSAGE_SOUND) Then
                MESSAGE_SOUND = Path.Combine(sPath, "message.wav")
                needToUpdate = False
            End If
            If Not IO.File.Exists(LOGIN_SOUND) Then
                LOGIN_SOUND = Path.Combine(sPath, "login.wav")
                needToUpdate = False
            End If
            If Not IO.File.Exists(LOGOUT_SOUND) Then
                LOGOUT_SOUND = Path.Combine(sPath, "logout.wav")
                needToUpdate = False
            End If
            If Not IO.File.Exists(RING_SOUND) Then
                RING_SOUND = Path.Combine(sPath, "RING.wav")
                needToUpdate = False
            End If
            If Not IO.File.Exists(BUZZ_SOUND) Then
                BUZZ_SOUND = Path.Combine(sPath, "Buzz.wav")
                needToUpdate = False
            End If

            ' The saved SoundOptions carries only the five paths; the on/off flags and
            ' MessageSoundDevice are not set in it.
            If Not needToUpdate Then UserSettings.SetSoundOptions(New SoundOptions With {.LoginSound = LOGIN_SOUND, .LogoutSound = LOGOUT_SOUND, .MessageSound = MESSAGE_SOUND, .RingSound = RING_SOUND, .BuzzSound = BUZZ_SOUND})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    Public Shared Sub SetChatLogSaveRelatedSettings()
        Try
            ' When chat logs are not saved, the list is forced to show only opened chats.
            If Not CHATLOG_SAVE Then SHOWONLY_OPENEDCHATS = True
            Dim m = New OM.File.Settings(SAVE_FILE_ON_SERVER, CHATLOG_SAVE)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' For example, with the all-users tab disabled and favourites and recent both off,
    ''' ALL_USERS_TAB_SELECTED becomes false and SHOW_RECENT_USERS is forced true, which leaves the
    ''' recent list as the one shown.
    ''' </summary>
    Public Shared Sub CheckShowAllUserTab()
        Try
            If Not DISPLAY_ALL_USERS_TAB Then ALL_USERS_TAB_SELECTED = False
            If Not DISPLAY_ALL_USERS_TAB AndAlso Not SHOW_FAVOURITE_USERS AndAlso Not SHOW_RECENT_USERS Then SHOW_RECENT_USERS = True
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unread mail shows a notification, adds the "Mail" alert icon and switches the tray icon to
    ''' the mail image. Otherwise only the alert icon is removed, and the tray icon is left
    ''' unchanged.
    ''' </summary>
    Public Shared Sub CheckNewMailAvailable()
        Try
            If UNREAD_MAIL > 0 Then
                ShowUnreadMailnotify(ChangeLanguageForText("New Mail Message"), "", True)
                frmMain.SetAlertIcon("Mail", False, False)
                frmMain.SetSystemTrayIcon(My.Resources.om_mail)
            Else
                frmMain.RemoveAlertIcon("Mail", False)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Shared Sub ThreadRDInit()
        Try
            Call ThreadPool.QueueUserWorkItem(AddressOf RDInit)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Probes for video devices only when no camera is saved yet. The new VideochatOptions replaces
    ''' the loaded one, so no other fields carry over, and RDHelper then applies all video settings.
    ''' </summary>
    Private Shared Sub RDInit()
        Try
            Dim vOptions = UserSettings.GetVideoChatOptions
            If String.IsNullOrEmpty(vOptions.camera) Then
                Dim oResult = ""
                oResult = New RemoteDesktop().InitializeVideodevicesfirst()
                If Not String.IsNullOrEmpty(oResult) Then
                    ' The probe result is split into camera, capture format key and capture
                    ' format. For example, a result with two parts sets the camera and key and
                    ' leaves the capture format unset.
                    Dim arr() As String = Split(oResult, TEXT_SEPARATOR)

                    vOptions = New VideochatOptions()
                    vOptions.camera = arr(0)
                    If arr.Length > 1 Then
                        vOptions.captureformatkey = arr(1)
                        If arr.Length > 2 Then
                            vOptions.captureformat = arr(2)
                        End If
                    End If
                    UserSettings.SetvideochatOptions(vOptions)
                    RDHelper.UpdateVideoSettings(UpdateRDType.All, "")
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Message Actions"

    Private Shared Function CheckUserExits(ByVal msg As OM.Packet.protocol.client.Message)
        Try
            If msg.Type = MessageType.groupchat Then Return True
            Dim bareJid As String = msg.From.Bare
            Dim jid = msg.From
            ' Falls back to the full jid text when the bare part is empty.
            If String.IsNullOrEmpty(bareJid) Then bareJid = msg.From.ToString
            Dim uId As Long = UserID(bareJid)
            Dim user = UserCollection.GetUser(CInt(uId))
            If uId = ExClient.Client.UserId Then
                jid = msg.To
                user = UserCollection.GetUser(CInt(UserID(msg.To)))
            End If

            If user Is Nothing Then
                If jid IsNot Nothing Then
                    ToDoTask.Add(ExClient.Client, jid, msg, True)
                End If
                Return False
            End If

            Return True
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The status message is split at '^', and only the first part is parsed as a UTC date and
    ''' stored as local time. If parsing throws, the error is logged and StatusTime keeps its
    ''' previous value.
    ''' </summary>
    Public Shared Sub UpdateUserStatusTime(user As LUser, statusMessage As String)
        Try
            If String.IsNullOrEmpty(statusMessage) Then Return
            Dim strArray = statusMessage.Split(New Char() {"^"c})
            Dim newTime As DateTime = Now
            newTime = StringHelper.UTCFormatDate(strArray(0)).ToLocalTime()
            user.StatusTime = newTime
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the indexer for the user's status history from two days before now up to now, in the fd
    ''' and td attributes. Send errors are swallowed without logging.
    ''' </summary>
    Public Shared Sub RequestStatusHistory(xClient As XMPPClient, uJid As Jid)
        Try
            Dim mmsg As New client.Message()
            mmsg.Type = MessageType.availability
            mmsg.SetAttribute("mt", ModuleActionType.Indexer)
            mmsg.From = xClient.MyJid
            mmsg.To = uJid
            mmsg.SetAttribute("fd", (StringHelper.FormatDate(DateAdd(Microsoft.VisualBasic.DateInterval.Day, -2, Now))))
            mmsg.SetAttribute("td", (StringHelper.FormatDate(Now())))
            xClient.Send(mmsg)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' IsStatusRequested is set before sending, so this method queries each user only once; the
    ''' flag is not cleared here, even when Send fails.
    ''' </summary>
    Public Shared Sub RequestLastStatus(xClient As XMPPClient, user As LUser, uJid As Jid)
        Try
            If user.IsStatusRequested Then Return
            user.IsStatusRequested = True

            Dim mmsg As New client.Message()
            mmsg.Type = MessageType.availability
            mmsg.SetAttribute("mt", ModuleActionType.StatusQuery)
            mmsg.SetAttribute("cmd", ModuleActionCommand.LoadLocal)
            mmsg.From = xClient.MyJid
            mmsg.To = uJid
            xClient.Send(mmsg)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function OpenChatWindow(ByVal U As LUser, Optional ByVal isOpen As Boolean = True, Optional ByVal isBlink As Boolean = False) As ChatMaster
        Return ICHAT_TABS.OpenChatWindow(U, isOpen, isBlink)
    End Function

    Public Shared Sub OpenUserProperties(ByVal U As LUser)
        If U Is Nothing = False Then
            Dim frmProperty As UserProperties
            Try
                ' An existing property form for U.Key is reused and restored if minimized;
                ' otherwise a new form is created.
                If Util.PropertyForms.ContainsKey(U.Key) = False Then
                    frmProperty = New UserProperties(ExClient.Client, U)
                    frmProperty.Show()
                Else
                    frmProperty = Util.PropertyForms(U.Key)
                    frmProperty.Show()
                    If frmProperty.WindowState = FormWindowState.Minimized Then frmProperty.WindowState = FormWindowState.Normal
                End If

                frmProperty.BringToFront()
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Loads the list from OMDB only while the cache is Nothing, and returns Nothing if loading
    ''' throws.
    ''' </summary>
    Public Shared Function GetEscapeMessages() As List(Of EscapeMessage)
        Try
            If CHAT_ESCAPE_MESSAGES Is Nothing Then CHAT_ESCAPE_MESSAGES = OMDB.GetEscapeMessages
            Return CHAT_ESCAPE_MESSAGES
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Each stored message is used as a regular expression, without regard to case, and True means
    ''' at least one matched. For example, the pattern "^brb" matches "BRB soon". A pattern that
    ''' throws ends in False.
    ''' </summary>
    Public Shared Function CheckEscapeMessage(ByVal eMsg As String) As Boolean
        Try
            If CHAT_ESCAPE_MESSAGES IsNot Nothing AndAlso CHAT_ESCAPE_MESSAGES.Count > 0 AndAlso Not String.IsNullOrEmpty(eMsg) Then
                Return CHAT_ESCAPE_MESSAGES.Where(Function(em) Regex.IsMatch(eMsg, em.Message, RegexOptions.IgnoreCase)).Count > 0
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    Public Shared Function GetPresetMessages() As List(Of PresetMessage)
        Try
            If CHAT_PRESET_MESSAGES Is Nothing Then CHAT_PRESET_MESSAGES = OMDB.GetPresetMessages
            Return CHAT_PRESET_MESSAGES
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Compares ShortKey without regard to case. Returns Nothing when the cache is empty, when
    ''' nothing matches, or when sKey is Nothing, which makes ToLower throw.
    ''' </summary>
    Public Shared Function GetPresetMessage(ByVal sKey As String) As PresetMessage
        Try
            If CHAT_PRESET_MESSAGES IsNot Nothing Then
                Dim pm = CHAT_PRESET_MESSAGES.Where(Function(p) p.ShortKey.ToLower = sKey.ToLower).FirstOrDefault
                Return pm
            End If
            Return Nothing
        Catch ex As Exception
        End Try
        Return Nothing
    End Function


    Public Shared Sub ShowNotification(ByVal displayMessage As String, ByVal chatKey As String, ByVal msg As OM.Packet.protocol.client.Message, Optional ByVal orgMessage As String = "")
        Try
            Dim newMsg As OM.Packet.protocol.client.Message = Nothing
            ' The original message is passed on only when the history setting is "None", compared
            ' without regard to case; otherwise Nothing is passed.
            If CHAT_HISTORY.ToLower.Equals("None".ToLower) Then newMsg = msg
            ShowMessageNotification(displayMessage, chatKey, Nothing, newMsg, False, "", "", False, orgMessage)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Chat Actions"

    ''' <summary>
    ''' These three reset methods only pass the call to ICHAT_TABS and log any exception.
    ''' </summary>
    Public Shared Sub ResetChatToolIcons()
        Try
            ICHAT_TABS.ResetChatToolIcons()
        Catch ex As Exception
            Func.LogData("ResetChatToolIcons", ex)
        End Try
    End Sub
    Public Shared Sub ResetFont()
        Try
            ICHAT_TABS.ResetFont()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub ResetUserObject()
        Try
            ICHAT_TABS.ResetUserObject()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Proceeds only when a group chat form exists for the sender's bare jid. It then marks that
    ''' chat's extend arguments as expired and re-enters the room through ExtendsGroupChat.
    ''' </summary>
    Private Shared Sub AddGroupChat(ByVal msg As OM.Packet.protocol.client.Message)
        Try
            Dim gChat As ChatMaster
            If ICHAT_TABS.IsGroupChatFormExsits(msg.From.Bare) Then
                gChat = ICHAT_TABS.GetGroupChatForm(msg.From.Bare)
            End If
            If gChat Is Nothing Then Return
            Dim args = ICHAT_TABS.GetExtendsArg(msg.From.Bare)
            args.IsExpiredGroupChat = True
            ExtendsGroupChat.EnterRoom(gChat, args)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

End Class
