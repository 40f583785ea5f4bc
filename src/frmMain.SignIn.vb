' Handles the main form's sign-in lifecycle, from the server's authentication reply to sign-out
' and shutdown. OnServerStatusChange runs on the thread that raises the client's status event. On
' Connected it first parses the caret-delimited success details into _xClient and the global
' feature flags through UserAuthenticated. It then queues ServerStatusChange onto the UI thread
' with BeginInvoke. That method branches on the connection state: it reloads plugins, fills
' labels, runs OnSuccess and adds the current user, or clears session state through ClearAll and
' may rebuild the user list from the local database. Signoff and AutoUpdateDispose both end in
' AllDispose, and lblServer.Tag plus registry values under "Security" and "Settings" carry state
' between these paths.
Imports System.Threading
Imports System.Reflection
Imports System.ComponentModel
Imports ICSharpCode.SharpZipLib.Zip
Imports OM.Plugin
Imports OM.User
Imports OM.Packet.protocol.user
Imports OM.Packet.protocol.client
Imports OM.Client
Imports OM
Imports OM.ChatCommands
Imports OM.File
Imports OM.Common.Common
Imports OM.Packet
Imports OM.Common
Imports NAudio.Wave
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Net.Sockets
Imports System.Net.NetworkInformation
Imports Microsoft.Win32
Imports NHunspellExtender
Imports System.Web
Imports OM.Snip

Partial Public Class frmMain
    Inherits frmResize
    Implements OM.Plugin.IPluginHost

#Region " Variable declaration "
#End Region

#Region "Login to Server"

    ''' <summary>
    ''' Splits details on '^' and reads fields by SuccessMessageDetail index into _xClient and
    ''' global flags. Required fields are read unconditionally, while each later field is read only
    ''' when the array is long enough. For example, a 30-element reply passes the "&gt; 29" check
    ''' and sets PREVIOUS_GROUP_CHAT_MESSAGE, but fails "&gt; 30", so ENABLED_CREATE_CHATROOM keeps
    ''' the True default set above. Any exception, such as a non-numeric UserID, jumps to the Catch
    ''' and skips InitiateClasses and the registry writes at the end.
    ''' </summary>
    Private Sub UserAuthenticated(ByVal details As String)
        Try
            'For faster chat load using local database
            RECENT_USERS_LOADED = False
            'For faster chat load using local database
            IS_SYNC_LOG = False

            Dim aMsg() As String
            Dim updatedDatesAttributes As UpdatedDatesAttributes
            ' With empty details nothing is parsed, so _xClient identity and the flags keep their
            ' previous values, but initialization and the registry writes below still run.
            If Not String.IsNullOrEmpty(details) Then
                aMsg = details.Split("^"c)
                ' CInt throws on a non-numeric value, which aborts the rest of the method through
                ' the outer Catch.
                _xClient.UserId = CInt(aMsg(SuccessMessageDetail.UserID))

                _xClient.UserKey = aMsg(SuccessMessageDetail.UserKey)
                _xClient.MyJid = New Jid(_xClient.UserKey)

                _xClient.Displayname = aMsg(SuccessMessageDetail.DisplayName)
                _xClient.Groupname = aMsg(SuccessMessageDetail.GroupName).Trim
                _xClient.Role = aMsg(SuccessMessageDetail.Role)  'A - Admin, M - Manager, S - Staff, U - User 
                Dim cRole As String = aMsg(SuccessMessageDetail.Role)
                ' Both "A" and "M" make the client a manager; any other value, including an empty
                ' string, does not. Manager status later exempts the user from the CreateChatRoom
                ' and HideUserProfile restrictions.
                Select Case cRole
                    Case "A", "M" 'Admin
                        _xClient.IsManager = True
                    Case Else
                        _xClient.IsManager = False
                End Select
                _xClient.LoggedInTime = Now
                ' Boolean flags are true only for the exact string "1"; "0", an empty string or
                ' any other text gives False.
                FILE_BLOCK = aMsg(SuccessMessageDetail.BlockFile).Equals("1")
                VOICE_SERVERIP = aMsg(SuccessMessageDetail.VoiceServerIP)
                IDLE_MIN = aMsg(SuccessMessageDetail.IdleMinutes)
                ENABLE_REMOTE_DESKTOP = aMsg(SuccessMessageDetail.RemoteDesktop).Equals("1")
                ENABLE_VOICE_CHAT = aMsg(SuccessMessageDetail.VoiceChat).Equals("1")
                ENABLE_VIDEO_CHAT = aMsg(SuccessMessageDetail.VideoChat).Equals("1")
                ENABLE_CONFIDENTICAL_MESSAGE = aMsg(SuccessMessageDetail.ConfidenticalMessage).Equals("1")
                CHANGE_PASSWORD = aMsg(SuccessMessageDetail.ChangePassword).Equals("1")
                ' The change-password permission is written to the registry straight away, not
                ' only kept in memory.
                RegistryHelper.SaveShowForgotPassword(CHANGE_PASSWORD)
                CHANGE_EMAIL_AND_PHONE = aMsg(SuccessMessageDetail.ChangePhone).Equals("1")
                ' These flags are reset to defaults on every authentication so a shorter reply
                ' doesn't inherit values from the previous session; each is overwritten only if
                ' its optional field is present below.
                ENABLED_CREATE_CHATROOM = True
                ENABLED_EDIT_DELETE_MESSAGES = True
                HIDE_USER_PROFILE = False
                DISPLAY_ALL_USERS_TAB = True
                IS_SSL_VOIP_SERVER = False
                ENABLE_AUDIO_RECORD = True
                IS_SSL_WEB_API = False
                WEB_API_PORT = Constants.WEB_API_PORT
                IS_ALL_USERS_CENTRAL_LOG = False

                ' Each nested check below unlocks one more optional field, so a reply of any
                ' length up to the full set is accepted without an index error on the guarded
                ' reads.
                Dim length As Int16 = aMsg.Length
                If length > 22 Then
                    DISPLAY_MOBILE_STATUS_ONLINE = aMsg(SuccessMessageDetail.DisplayMobileStatusOnline).Equals("1")
                    If length > 23 Then
                        CHANGE_PROFILE_PICTURE = aMsg(SuccessMessageDetail.ChangeProfilePicture).Equals("1")
                        If length > 24 Then
                            DISABLE_SIGNOUT = aMsg(SuccessMessageDetail.DisableSignout).Equals("1")
                            ' DISABLE_EXIT mirrors DISABLE_SIGNOUT unless the reply is long enough
                            ' to carry its own DisableExit field, read further down.
                            DISABLE_EXIT = DISABLE_SIGNOUT
                            If length > 26 Then
                                ' An empty ServerVersion field leaves SERVER_VERSION at its prior
                                ' value instead of converting an empty string.
                                If Not String.IsNullOrEmpty(aMsg(SuccessMessageDetail.ServerVersion)) Then
                                    SERVER_VERSION = ToVersion(aMsg(SuccessMessageDetail.ServerVersion))
                                End If
                                If length > 27 Then
                                    SAVE_FILE_ON_SERVER = aMsg(SuccessMessageDetail.SaveFile).Equals("1")
                                    If length > 28 Then
                                        ENABLE_BUZZ = aMsg(SuccessMessageDetail.Buzz).Equals("1")
                                        If length > 29 Then
                                            PREVIOUS_GROUP_CHAT_MESSAGE = aMsg(SuccessMessageDetail.PreviousGroupChatMessage).Equals("1")
                                            If length > 30 Then
                                                SERVER_LESS_COMMUNICATION = aMsg(SuccessMessageDetail.ServerLessCommunication).Equals("1")
                                                If length > 31 Then
                                                    SAVE_LOG_ON_SERVER = aMsg(SuccessMessageDetail.SaveLog).Equals("1")
                                                    If length > 32 Then
                                                        ENABLED_ACKNOWLEDGEMENT_MESSAGE = aMsg(SuccessMessageDetail.AcknowledgementMessage).Equals("1")
                                                        If length > 33 Then
                                                            DISALLOW_PASTE = aMsg(SuccessMessageDetail.CopyPasteMessage).Equals("1")
                                                            If length > 34 Then
                                                                ' Managers keep chat-room creation enabled whatever
                                                                ' the server sends.
                                                                If _xClient.IsManager = False Then
                                                                    ENABLED_CREATE_CHATROOM = aMsg(SuccessMessageDetail.CreateChatRoom).Equals("1")
                                                                End If
                                                                If length > 35 Then
                                                                    ENABLED_EDIT_DELETE_MESSAGES = aMsg(SuccessMessageDetail.EditDeleteMessage).Equals("1")
                                                                    If length > 36 Then
                                                                        IS_ENABLED_IP_RANGE = aMsg(SuccessMessageDetail.IPRange).Equals("1")
                                                                        If length > 37 Then
                                                                            ' CShort throws on non-numeric or out-of-Int16-range
                                                                            ' text, ending the parse through the Catch.
                                                                            _xClient.NetworkID = CShort(aMsg(SuccessMessageDetail.NetworkID))
                                                                            If length > 38 Then
                                                                                ' Managers always see user profiles; only
                                                                                ' non-managers take the server's hide setting.
                                                                                If _xClient.IsManager = False Then
                                                                                    HIDE_USER_PROFILE = aMsg(SuccessMessageDetail.HideUserProfile).Equals("1")
                                                                                End If
                                                                                If length > 39 Then
                                                                                    DISPLAY_ALL_USERS_TAB = aMsg(SuccessMessageDetail.DisplayAllUsersTab).Equals("1")
                                                                                    If length > 40 Then
                                                                                        CAN_CHANGE_CHAT_BACKGROUND = aMsg(SuccessMessageDetail.ChatWindowBackground).Equals("1")
                                                                                        If length > 41 Then
                                                                                            IS_SSL_VOIP_SERVER = aMsg(SuccessMessageDetail.SSLVoipServer).Equals("1")
                                                                                            If length > 42 Then
                                                                                                ENABLE_AUDIO_RECORD = aMsg(SuccessMessageDetail.AudioRecord).Equals("1")
                                                                                                If length > 43 Then
                                                                                                    DISABLE_EXIT = aMsg(SuccessMessageDetail.DisableExit).Equals("1")
                                                                                                    If length > 44 Then
                                                                                                        IS_SSL_WEB_API = aMsg(SuccessMessageDetail.IsSSLWebApi).Equals("1")
                                                                                                        If length > 45 Then
                                                                                                            ' If TryParse fails it sets WEB_API_PORT to 0, which
                                                                                                            ' the check after this block turns back into the
                                                                                                            ' default. For example, "abc" becomes 0 and then
                                                                                                            ' Constants.WEB_API_PORT.
                                                                                                            Integer.TryParse(aMsg(SuccessMessageDetail.WebApiPort), WEB_API_PORT)
                                                                                                            If length > 46 Then
                                                                                                                IS_ALL_USERS_CENTRAL_LOG = aMsg(SuccessMessageDetail.CentralLogAllUsers).Equals("1")
                                                                                                            End If
                                                                                                        End If
                                                                                                    End If
                                                                                                End If
                                                                                            End If
                                                                                        End If
                                                                                    End If
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' This covers both a failed parse and an explicit "0" from the server.
            If WEB_API_PORT = 0 Then
                WEB_API_PORT = Constants.WEB_API_PORT
            End If

            If _xClient.IsPeerClient = False Then
                InitiateClasses()
            End If

            ' The three dates are cleared first, so a Nothing result leaves them empty rather than
            ' holding the previous session's values.
            updatedDatesAttributes = GetUpdatedDatesAttributes()
            _xClient.UserUpdatedDate = String.Empty
            _xClient.GroupUpdatedDate = String.Empty
            _xClient.RefreshDate = String.Empty
            If updatedDatesAttributes IsNot Nothing Then
                _xClient.UserUpdatedDate = updatedDatesAttributes.UserUpdatedDate
                _xClient.GroupUpdatedDate = updatedDatesAttributes.GroupUpdatedDate
                _xClient.RefreshDate = updatedDatesAttributes.RefreshDate
            End If
            ' The SSL flag and port are persisted so the Web API settings can be read back from
            ' the registry.
            RegistryHelper.SetValue("Security", RegistryKeyword.IsSSLWebApi, CBit(IS_SSL_WEB_API))
            RegistryHelper.SetValue("Security", RegistryKeyword.WebApiPort, WEB_API_PORT)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Called from the Connected branch after SetUserAsSelected. For a non-peer client it
    ''' initializes ExClient, saves the username, and saves the password only when the SavePassword
    ''' option is on. It then loads options, settings, language and the plugin database path, and
    ''' empties the user grid ready for the new roster.
    ''' </summary>
    Private Sub OnSuccess()
        Try
            If _xClient.IsPeerClient Then
                ToDoTask.Init()
            Else
                ExClient.Init(_xClient)

                RegistryHelper.SetValue("Security", RegistryKeyword.LinkserverUsername, _xClient.Username)
                If RegistryHelper.GetValue("Security", RegistryKeyword.SavePassword, False) Then
                    ' The password is stored through ProtectForUser; LoadUsersFromDB reverses this
                    ' with UnprotectForUser to compare it with the in-memory password.
                    RegistryHelper.SetValue("Security", RegistryKeyword.LinkserverPassword, ProtectForUser(_xClient.Password))
                End If
                LoadDefaultMainOptions()
                '**** First time loading
                ReadSettings(False)
                LoadLanguagefile(OM_LANGUAGE)
                SetDBPathToPlugins()
                ' ClearUsers runs only once the grid exists and has columns built.
                If frmUsers.dgvUsers IsNot Nothing Then
                    If frmUsers.dgvUsers.Columns.Count > 0 Then
                        frmUsers.ClearUsers()
                    End If
                End If
            End If
        Catch ex As Exception
            ' Only the exception message is logged here, not the exception object.
            LogData(String.Format("OnSuccess: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Clears both the in-memory password and the saved registry copy.
    ''' </summary>
    Public Sub ClearPassw()
        Try
            _xClient.Password = String.Empty
            RegistryHelper.DeleteValue("Security", RegistryKeyword.LinkserverPassword)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


#End Region

#Region "Initialize Classes"
    ''' <summary>
    ''' SetOMFolderPath and OpenDBConnection depend on _xClient.UserId, so both callers
    ''' (UserAuthenticated and LoadUsersFromDB) set UserId before calling this.
    ''' OMDB.SetServerVersion uses the SERVER_VERSION that UserAuthenticated assigned just before.
    ''' </summary>
    Private Sub InitiateClasses()
        Try
            FileServer.Init()
            UserCollection.Init()
            GroupCollection.Init()
            RecentCollection.Init()
            AckUnreadMessageCollection.Init()
            ToDoTask.Init()
            SetOMFolderPath(_xClient.UserId)
            OpenDBConnection()

            Dim fileSettings = New OM.File.Settings(_xClient, LOCAL_IP_ADDRESS, FILE_SERVER_PORT, FILE_PATH, GetOMPath(), GetOMLogPath(), TEMP_PATH, SERVER_VERSION)
            OM.RD.RemoteDesktopSettings.Init(Me, GetOMPath(), TEMP_PATH)
            NHunspellExtender.ModuleCommon.Init(Me)
            ChatLogHelper.KeepLastMessageID()

            ' Screen-clipper settings and custom statuses load on thread-pool threads, so sign-in
            ' continues without waiting for them and they may finish after this method returns.
            ThreadPool.QueueUserWorkItem(Sub() ThreadInitiateClasses())
            ThreadPool.QueueUserWorkItem(Sub() CustomStatusHelper.Init())

            OMDB.SetServerVersion(SERVER_VERSION)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread; it reads the screen-clipper options and passes each one to
    ''' SnipLanguageSettings.Init, logging any failure itself because no caller observes it.
    ''' </summary>
    Private Sub ThreadInitiateClasses()
        Try
            Dim ss = GetScreenClipperOptions()
            SnipLanguageSettings.Init(ss.Linewidth, ss.Forecolor, ss.Fillcolor, ss.Textcolor, ss.FontName, ss.FontSize, ss.FontBold, ss.FontItalic, ss.FontUnderline, ss.snipcontrol)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Server Status change"
    ''' <summary>
    ''' Handler for _xClient.ServerStatusChange, which AutoUpdateDispose unhooks. The Connected
    ''' parse runs synchronously on the raising thread, so _xClient fields are filled before the UI
    ''' work is queued. BeginInvoke returns at once, so the UI update runs later on the form's
    ''' thread.
    ''' </summary>
    Private Sub OnServerStatusChange(ByVal sender As Object, ByVal s As ConnectionState, ByVal details As String)
        Try

            If s = ConnectionState.Connected Then
                UserAuthenticated(details)
            End If
            Me.BeginInvoke(New MethodInvoker(Sub() ServerStatusChange(sender, s, details)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ShowStatusMenu()
        Try
            lblStatus.Visible = True
            lblImgstatus.Visible = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Besides hiding the labels, this marks the client offline and closes and releases any open
    ''' status popup.
    ''' </summary>
    Private Sub HideStatusMenu()
        Try
            _xClient.UserStatus = ShowType.Offline
            If frmPopupStatus IsNot Nothing Then
                frmPopupStatus.Close()
                frmPopupStatus = Nothing
            End If
            lblStatus.Visible = False
            lblImgstatus.Visible = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread and applies one connection state to the form. lblServer.Tag tracks the
    ''' server state: "S" is set by AutoUpdateDispose, "D" marks a disconnect, "C" marks two-step
    ''' authentication, and empty marks an unauthenticated state.
    ''' </summary>
    Private Sub ServerStatusChange(ByVal sender As Object, ByVal s As ConnectionState, ByVal details As String)
        Try

            Dim aContact As String()
            Select Case s
                Case ConnectionState.Connected
                    EndFullStatusTimer()
                    If Not String.IsNullOrEmpty(details) Then
                        ' Server plugins and peer state are torn down on every connection so each
                        ' session starts from a fresh plugin list.
                        RemoveServerPlugins() 'Clear plugin and add for every connection
                        ClearPeer()
                        ResetPeer()
                        aContact = details.Split("^"c)
                        ' In the label, "&" is doubled because a WinForms label treats a single
                        ' "&" as a mnemonic prefix. For example, "A&B" becomes "A&&B" and displays
                        ' as "A&B".
                        If HaveProductName() Then
                            If Not String.IsNullOrEmpty(aContact(SuccessMessageDetail.CompanyName)) Then
                                COMPANY_NAME = aContact(SuccessMessageDetail.CompanyName)
                                lblCmpname.Text = String.Format("{0} - {1}", COMPANY_NAME.Replace("&", "&&"), PRODUCT_NAME)
                            Else
                                COMPANY_NAME = String.Empty
                                lblCmpname.Text = PRODUCT_NAME
                            End If
                        Else
                            ' Without a product name the label is left unchanged and COMPANY_NAME
                            ' simply takes PRODUCT_NAME.
                            COMPANY_NAME = PRODUCT_NAME
                        End If
                        lblUsername.Text = _xClient.Displayname
                        UserServices.RaiseEvent_OnSignIn()
                        ServerPluginServices.SignInPlugins(_plugins)
                    End If

                    Me.Tag = String.Empty
                    SetUserAsSelected()
                    OnSuccess()
                    ' aContact is assigned only inside the earlier non-empty-details block, and
                    ' this same condition guarantees it is set before it is used.
                    If Not String.IsNullOrEmpty(details) Then
                        AddCurrentUser(aContact)
                        RegistryHelper.SetValue("Settings", RegistryKeyword.UserID, _xClient.UserId)
                    Else
                        AddCurrentUser()
                    End If
                Case ConnectionState.Disconnected
                    EndFullStatusTimer()
                    ClearAll()
                    EnableLoginControls(details, True)
                    ShowRetryIcon(False)
                    ChangeServerImage(s)
                    ' When AutoUpdateDispose has set the tag to "S", the reconnect timer and tray
                    ' icon change are skipped.
                    If Not (lblServer.Tag IsNot Nothing AndAlso lblServer.Tag.Equals("S")) Then
                        lblServer.Tag = "D"
                        SetSystemTrayIcon(My.Resources.OM_icon_grey)
                        StartTimer()
                        If CURRENTMAIN_FORM IsNot Nothing Then
                            ' With a saved password, and while the login or loading screen is
                            ' showing, the user list is rebuilt from the local database. A
                            ' successful load returns early.
                            If RegistryHelper.GetValue("Security", RegistryKeyword.SavePassword, False) Then
                                Dim frmtype As Type = CURRENTMAIN_FORM.GetType()
                                If frmtype = GetType(frmLogin) OrElse frmtype = GetType(LoadingScreen) Then
                                    If LoadUsersFromDB() Then Return
                                End If
                            End If
                        End If

                    End If


                Case ConnectionState.Idle
                    EndFullStatusTimer()
                    ClearAll()
                    HideStatusMenu()
                    ShowRetryIcon(False)
                    SystemIdleTimer.StopTimer()
                    SetSystemTrayIcon(My.Resources.OM_icon_grey)
                    ChangeServerImage(s)
                    ' On the loading screen the form is switched with LoadForms(0, ...); otherwise
                    ' the existing list is reloaded and re-sorted unless the Recent tab is active.
                    If Not (lblServer.Tag = "S") Then
                        lblServer.Tag = "D"
                        StartTimer()
                        If CURRENTMAIN_FORM IsNot Nothing AndAlso CURRENTMAIN_FORM.GetType().Equals(GetType(LoadingScreen)) Then
                            LoadForms(0, True, False)
                        Else
                            ReloadUsers()
                            If RECENT_TAB_SELECTED = False Then
                                frmUsers.SortGrid()
                            End If
                        End If
                    End If
                    ClosePreviousRD()
                    SealHelper.ClearUsers()

                Case ConnectionState.UnAuthenticated
                    EndFullStatusTimer()
                    ' The UDP listener is stopped only when this client isn't acting as the peer
                    ' server.
                    If AM_PEER_SERVER = False Then
                        _udpListener.StopUDPListen()
                    End If
                    ShowStatusMenu()
                    lblServer.Tag = String.Empty
                    EndTimer()
                    SetSystemTrayIcon(My.Resources.om_icon1)
                    ShowRetryIcon(False)
                Case ConnectionState.TwoStepAuth
                    EndFullStatusTimer()
                    ' Two-step authentication shows form 8 and takes the Jid from details, because
                    ' UserAuthenticated has not run for this state.
                    LoadForms(8, True, False)
                    SHOWLOGIN = False
                    If lblServer.Tag = "S" Then
                        lblServer.Tag = String.Empty
                    End If
                    lblServer.Tag = "C"

                    ChangeServerImage(s)
                    _xClient.MyJid = New Jid(details)
                Case ConnectionState.Connecting
                    If lblServer.Tag = "S" Then
                        lblServer.Tag = String.Empty
                    End If
                    ' ManualConnect is a one-shot flag: it is cleared here and triggers a reset of
                    ' the reconnect counters.
                    If _xClient.ManualConnect Then
                        _xClient.ManualConnect = False
                        ResetReconnectingValues()
                    End If
                    ' Progress text in details is forwarded to the login form only while that form
                    ' is current.
                    If Not String.IsNullOrEmpty(details) AndAlso IsLoginForm() Then
                        DirectCast(CURRENTMAIN_FORM, frmLogin).ChangeStatus(details)
                    End If
                    FullStatusStartTimer()
            End Select

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Sign Out"
    ''' <summary>
    ''' Resets per-session flags, caches, timers and offline or failed-file lists. The Disconnected
    ''' and Idle branches and Signoff all call it.
    ''' </summary>
    Private Sub ClearAll()
        Try
            END_SEARCH_LOG = False
            END_CHAT_LOG = False
            'For faster chat load using local database
            END_CHATROOM_LOG = False
            'For faster chat load using local database
            IS_SYNC_LOG = False
            ClearOfflineMessageID()
            ClearPeer()

            DownloadProfileHelper.ClearUsers()
            RoomProfileHelper.ClearRooms()
            frmUsers.StopRecentRefreshTimer()
            PluginReplaceMessage.ClearRegex()
            SyncLog.StopTimer()
            ChatRoom.ClearChatRoomsInMemory()
            FailedFileActions.ClearAllFiledFiles()
            OfflineFileActions.ClearAllOfflineFile()
            OM.OMDB.OMRepository.ClearSettingsFromMemory()
            VCardUsersHelper.ClearUsers()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ClearPeer()
        Try
            ' While a server reconnect is in progress, peer state is kept so the attempt isn't
            ' disrupted.
            If ServerReconnecting > 0 Then Exit Sub
            AM_PEER_SERVER = False
            If _xClient Is Nothing = False Then
                _xClient.IsPeerClient = False
            End If
            ResetUsers()
            If _udpListener IsNot Nothing Then
                _udpListener.Reset()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ResetPeer()
        Try
            If _udpListener IsNot Nothing Then
                _udpListener.StopPeerListener()
                _udpListener.StopUDPListen()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Offline start that rebuilds the session from the local database. It returns True only after
    ''' every step completes. It returns False on a credential mismatch, on a missing or
    ''' non-positive saved UserID, or on any exception. If username comes back Nothing, Equals
    ''' throws and the Catch also yields False.
    ''' </summary>
    Private Function LoadUsersFromDB() As Boolean
        Try
            Dim username As String = RegistryHelper.GetValue("Security", RegistryKeyword.LinkserverUsername)
            Dim password As String = RegistryHelper.GetValue("Security", RegistryKeyword.LinkserverPassword)
            If password Is Nothing Then password = String.Empty
            If Not String.IsNullOrEmpty(password) Then
                password = UnprotectForUser(password, "ENCRYPTION_KEY_PLACEHOLDER")
            End If
            ' Stored credentials must match the ones in memory exactly; otherwise the login form
            ' is shown, unless it is already current, and the function returns False.
            If (Not username.Equals(_xClient.Username)) OrElse (Not password.Equals(_xClient.Password)) Then
                If Not IsLoginForm() Then
                    LoadForms(0, True, False)
                End If
                Exit Function
            End If
            Dim userid As Integer
            ' A missing or unparsable UserID leaves userid at 0, which ends the function.
            Integer.TryParse(RegistryHelper.GetValue("Settings", RegistryKeyword.UserID), userid)
            If userid <= 0 Then Exit Function
            _xClient.UserId = userid
            ' These steps follow the online path in the same order: InitiateClasses needs UserId
            ' set, then options and language, then the main form and the roster from the database.
            InitiateClasses()
            LoadDefaultMainOptions()
            LoadLanguagefile(OM_LANGUAGE)
            SetDBPathToPlugins()
            LoadForms(3, True, False)
            frmUsers.ClearUsers()
            RosterFromDB(False, False)
            If ALL_USERS_TAB_SELECTED Then
                frmUsers.AddChatRooms()
            End If
            If RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS Then
                frmUsers.ShowRecentUsers("")
            End If
            OnApplicationFirstLoadingFunctions()
            Return True
        Catch ex As Exception
            LogData("LoadUsersFromDB", ex)
        End Try
    End Function



    Public Sub SetCurrentUserName(ByVal name As String)
        Try
            _xClient.Displayname = name
            lblUsername.Text = name
        Catch ex As Exception
            LogData("SetCurrentUserName", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the signed-in user as offline from _xClient, with gender, email and phone taken from
    ''' the same caret-split reply. The parameterless overload below is used when no details were
    ''' received.
    ''' </summary>
    Private Sub AddCurrentUser(ByVal aMsg As String())
        Try
            Dim cUser As New LUser
            cUser.JKey = _xClient.MyJid
            cUser.Name = _xClient.Displayname
            cUser.Groupname = _xClient.Groupname.Trim
            cUser.UserStatus = UserStatus.Offline
            cUser.Gender = aMsg(SuccessMessageDetail.Gender)
            cUser.Email = aMsg(SuccessMessageDetail.Email)
            cUser.Phone = aMsg(SuccessMessageDetail.MobilePhone)
            AddCurrentUserToCollection(cUser)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AddCurrentUser()
        Try
            Dim cUser As New LUser
            cUser.JKey = _xClient.MyJid
            cUser.Name = _xClient.Displayname
            cUser.Groupname = _xClient.Groupname.Trim
            cUser.UserStatus = UserStatus.Offline
            AddCurrentUserToCollection(cUser)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A new group starts with UsersCount 1, while an existing group's count is incremented;
    ''' UsersListCount is always forced to 1. Adding the same user twice therefore counts them twice
    ''' in the group.
    ''' </summary>
    Private Sub AddCurrentUserToCollection(ByVal cUser As LUser)
        Try
            Dim group As UserGroup = GroupCollection.GetGroup(cUser.Groupname)
            If group Is Nothing Then
                group = New UserGroup
                group.Groupname = cUser.Groupname
                group.UsersCount = 1
                GroupCollection.Add(cUser.Groupname, group)
            Else
                group.UsersCount = group.UsersCount + 1
            End If
            GroupCollection.GetGroup(cUser.Groupname).UsersListCount = 1
            UserCollection.Add(CInt(cUser.UserId), cUser)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub AutoUpdateDispose()
        Try
            ' "S" is set before closing so the Disconnected branch skips the reconnect timer and
            ' the grey tray icon.
            lblServer.Tag = "S"
            ' Its Disconnected change must not reach this window once the exit has closed it (Mono still runs queued calls).
            RemoveHandler _xClient.ServerStatusChange, AddressOf OnServerStatusChange
            CloseConnection()
            NotifyIcon1.Icon = Nothing
            AllDispose()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Shared by Signoff and AutoUpdateDispose. The file server and timers stop before the
    ''' collections and database they read are disposed.
    ''' </summary>
    Public Sub AllDispose()
        Try
            FileServer.StopListen()
            SystemIdleTimer.StopTimer()
            SyncLog.StopTimer()
            UserCollection.Dispose()
            GroupCollection.Dispose()
            ToDoTask.Dispose()
            frmUsers.ClearUsers()
            BrowserChatCollection.ClearAll()
            CommandFactory.Clear()
            ViewLogDownloadFileHelper.ClearAll()
            UnreadMessageCollection.Clear()
            CloseForms()
            DisposeChatDetailPanel()
            If frmUsers.FrmCusgroup IsNot Nothing Then
                DirectCast(frmUsers.FrmCusgroup, Form).Close()
            End If
            If OMDB IsNot Nothing Then
                OMDB.Dispose()
            End If
            CloseRightPlugin()

        Catch ex As Exception
            LogData("AllDispose", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets tab and feature flags to their signed-out defaults, clears session state, notifies
    ''' listeners and returns to the login form. Any exception ends the remaining steps without
    ''' being logged.
    ''' </summary>
    Public Sub Signoff()
        Try
            If stcCenter.Panel2Collapsed = False Then
                stcCenter.Panel2Collapsed = True
                Me.MinimumSize = GetMinSizeForCollapsed()
                pnlRightcenter.Controls.Clear()
            End If
            ALL_USERS_TAB_SELECTED = True
            RECENT_TAB_SELECTED = False
            SHOW_RECENT_USERS = False
            SHOW_FAVOURITE_USERS = False
            CLOSETAB_CANCEL = True
            SAVE_FILE_ON_SERVER = False
            SAVE_LOG_ON_SERVER = False
            IS_ENABLED_IP_RANGE = False
            ' Full SSL is switched back on so the next sign-in starts from that default.
            OM.Client.Constants.IS_FULL_SSL = True
            ClearAll()

            ResetPeer()

            TitlebarChatCount.ClearUsers()
            RemoveServerPlugins()
            ChangeTitleInTaskBar(True)
            NewRecentUsersHelper.RemoveAll()
            RecentUsersHelper.RemoveAll()
            frmUsers.lblRecent.ForeColor = Color.White
            RECENT_MOUSEHOVER = False
            frmUsers.lblNouser.Visible = False
            frmUsers.lblRecent.Refresh()
            If frmPopupStatus IsNot Nothing Then
                frmPopupStatus.Close()
                frmPopupStatus = Nothing
            End If
            If frmPhoto.Visible Then
                frmPhoto.Close()
            End If
            RemoveSystemTrayIcon(My.Resources.OM_icon_grey)
            HideSearch(False, True, False, False)
            HidePersonalMsg()
            If VOICECALL OrElse VIDEOCALL Then
                ClosePreviousRD()
            End If

            ALERTUSER_STATUS = String.Empty 'Clear the value in AlertPopup to False/Online
            ' The sign-off event is raised before AllDispose so the current user can still be
            ' looked up in UserCollection.
            UserServices.RaiseEvent_OnSignOff(UserCollection.GetUser(_xClient.UserId))
            AllDispose()
            ExClient.Signout = True
            ExClient.Client().NetworkID = 0
            frmUsers.Visible = False
            SetDeselectedIcon()
            ' The chat panel is collapsed only when no chat tabs remain open.
            If ICHAT_TABS.GetTabPagesCount() = 0 Then
                HideChatPanelWithMinSize(True)
            End If
            ' If the login form is already showing, only its controls are re-enabled instead of
            ' reloading it.
            If IsLoginForm() = False Then
                LoadForms(0, True, False)
            Else
                EnableLoginControls(String.Empty, False)
            End If
            FavouriteHelper.ClearAll()
            StatusNotificationHelper.Dispose()
            ' The WinAuth flag is cleared in both the registry and the client, so the next sign-in
            ' does not reuse it.
            RegistryHelper.SetValue("Security", RegistryKeyword.WinAuth, False)
            ExClient.Client().IsWinAuth = False
        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
