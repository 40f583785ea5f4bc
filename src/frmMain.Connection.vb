Imports System.Threading
Imports Microsoft.Win32
Imports NHunspell.ThreadHelper
Imports OM

Imports OM.User.UserInfo
Imports OM.Packet.protocol

Imports OM.Common.Func
Imports OM.Common.Modcommon
Imports OM.Packet.protocol.iq
Imports OM.Packet.protocol.client
Imports OM.User
Imports OM.Client.XMPPClient.ExClient
Imports OM.File
Imports OM.Plugin
Imports OM.Client
Imports OM.Common

Partial Public Class frmMain
    Inherits frmResize
    Implements OM.Plugin.IPluginHost


#Region "Connection Handle"
    ''' <summary>
    ''' Reloads Users
    ''' </summary>
    Private Sub ReloadUsers()
        Try
            ' With no users loaded there is nothing to mark offline, so the method returns without
            ' touching the grid or IsUsersLoaded.
            If GetUsersCount() = 0 Then
                Exit Sub
            End If
            ' When neither the recent tab nor a separate offline group is in use, the grid is
            ' simply cleared and rebuilt. Otherwise each online user is marked offline and removed
            ' from the online view one at a time.
            If Not RECENT_TAB_SELECTED AndAlso Not OFFLINEUSER_SEPARATEGROUP Then
                frmUsers.ClearUsers()
                frmUsers.Reloadusers()
                Exit Sub
            End If
            ' Reload stays True for the whole loop and is reset only after the loop finishes; if
            ' anything throws, the catch logs the error and Reload is left True.
            frmUsers.Reload = True

            Dim groupObj As UserGroup

            For Each userobj As OM.User.User In GetUsers
                ' Users already offline are skipped, so they raise no sign-off or status-change
                ' events.
                If userobj.UserStatus <> OM.User.UserStatus.Offline Then
                    userobj.UserStatus = OM.User.UserStatus.Offline
                    groupObj = OM.User.GroupCollection.GetGroup(userobj.Groupname)
                    ' The group's count is zeroed outright, not decremented, whenever any of its
                    ' users is switched offline.
                    If groupObj IsNot Nothing Then groupObj.UsersCount = 0
                    frmUsers.RemoveUserOnline(userobj)
                    OM.User.UserServices.RaiseEvent_OnSignOff(userobj)
                    OM.User.UserServices.RaiseEvent_OnStatusChange(userobj)
                    ' The all-users count is refreshed after each user that is switched, not once
                    ' after the loop.
                    If SHOW_FAVOURITE_USERS Then frmUsers.ShowAllUsersCount()
                End If
            Next
            ExClient.Client.IsUsersLoaded = True
            frmUsers.Reload = False
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sets so that all Users become offline
    ''' </summary>
    Private Sub ResetUsers()
        Try
            ' Only the peer-online flag is cleared here; UserStatus and the grid are left as they
            ' are, unlike ReloadUsers.
            Dim users As OM.User.UserInfo() = OM.User.UserCollection.GetUsers

            ' A Nothing collection is treated the same as having no users.
            If users Is Nothing Then Exit Sub
            For Each objUser As LUser In users
                objUser.IsPeerOnline = False
            Next
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' When user lost authentication
    ''' </summary>
    Private Sub OnAuthError(sender As Object, ByVal e As OM.Packet.protocol.Node)
        Try
            ' The node is read on the UI thread. Only a "not-authorized" element re-enables the
            ' login controls, in the alert colour, showing the node's own text or a localized
            ' default when that text is empty; other element names are ignored. Nothing is shown
            ' if the login form is not current.
            BeginInvoke(Sub()
                            Select Case e.Name
                                Case "not-authorized"
                                    EnableLoginControls(If(String.IsNullOrEmpty(e.Value), ChangeLanguageForText("Invalid user name or password"), e.Value), True)
                            End Select
                        End Sub)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' When user get login.
    ''' </summary>
    Private Sub OnLogin()
        Try
            ' Peer clients keep their existing user count.
            If Client.IsPeerClient Then Exit Sub
            ' The count is one less than the database's active count, e.g. 12 active rows give
            ' UsersCount 11.
            Client.UsersCount = OMDB.GetActiveUserCount - 1
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Function IsLoginForm() As Boolean
        ' Compares the exact runtime type, so a subclass of frmLogin would not match.
        Return CURRENTMAIN_FORM IsNot Nothing AndAlso CURRENTMAIN_FORM.GetType.Equals(GetType(frmLogin))
    End Function
    Private Function IsUserForm() As Boolean
        Return CURRENTMAIN_FORM IsNot Nothing AndAlso CURRENTMAIN_FORM.GetType.Equals(GetType(frmUsers))
    End Function
    ''' <summary>
    ''' Returns True only when the login form is currently shown and its controls were re-enabled
    ''' with msg; otherwise nothing changes and it returns False.
    ''' </summary>
    Private Function EnableLoginControls(msg As String, Optional isAlertColor As Boolean = False) As Boolean
        If IsLoginForm() Then
            CType(CURRENTMAIN_FORM, frmLogin).EnableControls(True, msg, isAlertColor)
            Return True
        End If
        Return False
    End Function

#End Region

#Region "Stream handling"

    ''' <summary>
    ''' This is not used.
    ''' </summary>
    Private Sub OnStreamElement(ByVal sender As Object, ByVal e As OM.Packet.protocol.Node)

    End Sub

    ''' <summary>
    ''' This is not used.
    ''' </summary>
    Private Sub OnStreamStart(ByVal sender As Object, ByVal e As OM.Packet.protocol.Node)

    End Sub
    ''' <summary>
    ''' This is not used.
    ''' </summary>
    Private Sub OnStreamEnd(ByVal sender As Object, ByVal e As OM.Packet.protocol.Node)

    End Sub

    ''' <summary>
    ''' Runs the post-sign-in setup in order: own status and profile, local user records, scheduled
    ''' jobs, timers, initial user view, helper initialization, then server requests. Everything is
    ''' in one Try, so an exception in any step is logged and all later steps are skipped.
    ''' </summary>
    Friend Sub UserProcess()
        Try
            Cursor = Cursors.Default
            ChangeStatus()
            SendUserProfile()
            ' User records are written to the local database here only when the server version
            ' check returns False.
            If Not Is_Above_1_9_25_Server() Then
                AddUsersToDB()
            End If

            ' Photo requests join the named interval schedule instead of running inline; the other
            ' entries below use the same mechanism with arguments 5, 30, 60 and 600.
            ToDoIntervalTask.Add("REQUESTUSERPHOTOSANDUPDATETODB", AddressOf RequestUserPhotosAndUpdateToDB, 5)
            ToDoTask.DoAllTask()

            SystemIdleTimer.StartTimer(_xClient)
            SyncLog.StartTimer()
            LoadAcknowledgementMessages()
            ' View choice: favourites when enabled and neither the all-users nor the recent tab is
            ' selected; recent users when that tab is selected and the feature is on; otherwise
            ' chat rooms are added, and only for non-peer clients.
            If Not ALL_USERS_TAB_SELECTED AndAlso SHOW_FAVOURITE_USERS AndAlso Not RECENT_TAB_SELECTED Then
                frmUsers.ShowFavouriteUsers(True)
            ElseIf SHOW_RECENT_USERS AndAlso RECENT_TAB_SELECTED Then
                frmUsers.ShowRecentUsers("")
                frmUsers.ShowAllUsersCount()
            Else
                If Not _xClient.IsPeerClient Then
                    'Load Chatrooms
                    frmUsers.AddChatRooms()
                End If
            End If
            Dim perobj As New OM.File.Settings(SAVE_FILE_ON_SERVER, CHATLOG_SAVE)
            SystemCommands.Init()
            ResetUserObject()
            StarredMessagesHelper.Init()
            If SHOW_FAVOURITE_USERS Then
                frmUsers.dgvUsers.ClearSelection()
            End If
            ' Runs after the favourites selection is cleared; on later calls it returns at once,
            ' because it clears APPLICATION_FIRST_LOAD.
            OnApplicationFirstLoadingFunctions()
            IPRangeHelper.Init()
            ToDoIntervalTask.Add("DELAYEXECUTE", AddressOf DelayExecute, 5)
            ToDoIntervalTask.Add("MOREDELAYEXECUTE", AddressOf PluginsMoreDelayExecute, 30)

            If SIGN_OUT Then RequestAllDeviceSignout()

            ' The group chat exit is recorded in the log database before the leave request is
            ' sent.
            If LEAVE_GROUP_CHAT Then
                OMLOGDB.UpdateGroupChatExit(True)
                RequestLeaveGroupChat()
            End If

            ' Peer clients neither sync peer messages nor upload server settings. The upload is
            ' queued on a thread-pool thread, so this method does not wait for it.
            If Not _xClient.IsPeerClient Then
                ThreadSyncPeerMessage()
                Threading.ThreadPool.QueueUserWorkItem(Sub() UpdateServerSettings())
            End If
            ToDoIntervalTask.Add("STATUSNOTIFICATION", AddressOf StatusNotificationHelper.Init, 60)
            RequestActiveVoiceChat()
            ToDoIntervalTask.Add("UPDATEUSERSRANK", AddressOf UpdateUsersRank, 600)
            ChatRoom.RequestChatroomMessage()
            RequestCentralLog(Client)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub UpdateServerSettings()
        Try
            ' Copies the communication flags and the client's user, group and refresh dates into
            ' one ServerAttributes for UserSettings. As this runs on a pool thread, the values are
            ' those current when the thread reaches these lines.
            Dim serverAttribute As New ServerAttributes
            serverAttribute.ServerLessCommunication = SERVER_LESS_COMMUNICATION
            serverAttribute.PreviousGroupChatMessage = PREVIOUS_GROUP_CHAT_MESSAGE
            serverAttribute.UserUpdatedDate = _xClient.UserUpdatedDate
            serverAttribute.GroupUpdatedDate = _xClient.GroupUpdatedDate
            serverAttribute.RefreshDate = _xClient.RefreshDate
            ' ServerVersion is left unset when SERVER_VERSION is Nothing.
            If SERVER_VERSION IsNot Nothing Then
                serverAttribute.ServerVersion = SERVER_VERSION.ToString
            End If
            UserSettings.SetServerOptions(serverAttribute)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub DelayExecute()
        ' Scheduled under DELAYEXECUTE by UserProcess: requests temporary group chats, OTR users
        ' and custom groups, then runs plugin delayed work.
        Try
            RequestTempGroupChat()
            RequestOTRUsers()
            CustomGroupHelper.RequestCustomGroups("", False)
            ' The flag is cleared before sending, so the machine name is published as the personal
            ' message at most once even if this job runs again.
            If _isDeviceAsPersonalMessage Then
                _isDeviceAsPersonalMessage = False
                SetAndSendPersonalMessage(Environment.MachineName)
            End If
            PluginsDelayExecute()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' This method should execute whenever application launched
    ''' </summary>
    Private Sub OnApplicationFirstLoadingFunctions()
        Try
            ' The flag is cleared only after the two database cleanups; if either throws, it stays
            ' set and the whole routine runs again on the next call.
            If Not APPLICATION_FIRST_LOAD Then Exit Sub
            OMLOGDB.DeleteGroupChatBeforeTwoMonths()
            OMDB.DeleteUnwantedNotes()
            APPLICATION_FIRST_LOAD = False
            SetWindows10()
            BrowserChatCollection.Init()
            ' When chat logs are not to be kept, the log database tables are deleted on each first
            ' load.
            If Not CHATLOG_SAVE Then
                OMLOGDB.DeleteTables()
            End If
            FormBorderStyle = FormBorderStyle.Sizable
            OM.Common.Func.DeleteDir(ViewCentralLog.CentralRootPath)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Function SetWindows10() As Boolean
        Try
            ' Reads ProductName from the local machine registry. A missing key or value throws,
            ' and the empty Catch leaves IS_WINDOWS_10 unchanged.
            IS_WINDOWS_10 = CStr(Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion").GetValue("ProductName")).StartsWith("Windows 10")

        Catch
        End Try
    End Function

    Public Sub ChangeStatus()
        Try
            SelectMenuStatus()
            ' The label shows the localized full name of the current user's status as held in the
            ' user collection.
            lblStatus.Text = ChangeLanguageForText(ToFullString(GetUser(_xClient.UserId).UserStatus))
            lblPersonalmsg.Text = _xClient.PersonalMessage
            ' Ampersands are doubled because a Label treats a single & as a mnemonic prefix; "R&D"
            ' would otherwise show as "RD" with D underlined. The text box keeps the raw message.
            lblPersonalmsg.Text = lblPersonalmsg.Text.Replace("&", "&&")
            ' An empty message shows the localized placeholder in the label only.
            If String.IsNullOrEmpty(lblPersonalmsg.Text) Then lblPersonalmsg.Text = ChangeLanguageForText(Constants.PERSONAL_MESSAGE)
            txtPersonalmsg.Text = _xClient.PersonalMessage
            txtPersonalmsg.Tag = _xClient.PersonalMessage
            ' Called last so the popup reads the freshly set lblStatus.Text.
            ShowPopupStatus()
        Catch ex As Exception
            OM.Common.Func.LogData("ChangeStatus", ex)

        End Try
    End Sub
    Public Sub ShowPopupStatus()
        Try
            ICHAT_TABS.ChangeCurrentUserStatusInGroupChat()
            ' The popup is shown only when the status is neither Offline nor None, the server
            ' label's Tag is "C" and the popup option is on; otherwise any open popup is closed
            ' and cleared.
            If _xClient.UserStatus <> Packet.protocol.client.ShowType.Offline AndAlso
                _xClient.UserStatus <> Packet.protocol.client.ShowType.None AndAlso
            lblServer.Tag = "C" AndAlso SHOW_STATUS_POPUP Then
                If frmPopupStatus Is Nothing Then

                    'Is Video call
                    If VIDEOCALL Then
                        Dim chatform As ChatMaster = Nothing
                        If ICHAT_TABS.IsChatFormExsits(VOICECALL_KEY) Then
                            chatform = ICHAT_TABS.GetChatForm(VOICECALL_KEY)
                        End If
                        If chatform Is Nothing AndAlso ICHAT_TABS.IsGroupChatFormExsits(VOICECALL_KEY) Then
                            chatform = ICHAT_TABS.GetGroupChatForm(VOICECALL_KEY)
                        End If
                        Dim Arg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
                        If Arg.RDV.CheckVideoIconPopup Then
                            frmPopupStatus = New PopupStatus(lblStatus.Text, 55)
                            Arg.RDV.SetStatusPopup(True)
                        End If
                    End If
                    ' Falls back to the 0 variant when there is no video call or the RDV check was
                    ' False.
                    If frmPopupStatus Is Nothing Then
                        frmPopupStatus = New PopupStatus(lblStatus.Text, 0)
                    End If
                Else
                    ' An existing popup is updated in place rather than recreated.
                    frmPopupStatus.Changestatus(lblStatus.Text)
                End If
            Else
                If VIDEOCALL Then
                    Dim chatform As ChatMaster = Nothing
                    If ICHAT_TABS.IsChatFormExsits(VOICECALL_KEY) Then
                        chatform = ICHAT_TABS.GetChatForm(VOICECALL_KEY)
                    End If
                    If chatform Is Nothing AndAlso ICHAT_TABS.IsGroupChatFormExsits(VOICECALL_KEY) Then
                        chatform = ICHAT_TABS.GetGroupChatForm(VOICECALL_KEY)
                    End If
                    Dim Arg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
                    ' When the popup is hidden, the video call's RDV is told it is no longer
                    ' shown.
                    Arg.RDV.SetStatusPopup(False)
                End If
                If frmPopupStatus IsNot Nothing Then
                    frmPopupStatus.Close()
                    frmPopupStatus = Nothing
                End If
            End If
        Catch ex As Exception
            OM.Common.Func.LogData("ShowPopupStatus", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Updates Users
    ''' </summary>
    Private Sub OnRosterStart(sender As Object)
        Try
            ' Grid loading runs on the UI thread. Exceptions from BeginInvoke itself, such as when
            ' the window handle does not exist yet, are swallowed.
            BeginInvoke(
                    Sub()
                        frmUsers.AddUsersToGrid(Nothing, True, True)
                    End Sub)
        Catch
        End Try
    End Sub

    Private Sub OnRosterEnd(sender As Object)
        Try
            BeginInvoke(
                        Sub()
                        End Sub)
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' A full roster IQ and a single roster item both go to Actions.ProcessRoster on the UI thread,
    ''' so grid changes happen there.
    ''' </summary>
    Private Sub OnRoster(ByVal sender As Object, ByVal rosters As client.IQ)
        Try
            BeginInvoke(Sub()
                            Actions.ProcessRoster(_xClient, rosters)
                        End Sub)
        Catch
        End Try
    End Sub

    Private Sub OnRosterItem(ByVal sender As Object, ByVal item As OM.Packet.protocol.iq.RosterItem)
        Try
            BeginInvoke(Sub()
                            Actions.ProcessRoster(_xClient, item)
                        End Sub)
        Catch
        End Try
    End Sub

#End Region

#Region "SubsystemBehaviour"
    Friend Sub OnPresence(ByVal sender As Object, ByVal pres As client.Presence)
        Try
            ' Presence, message and IQ packets are each handed to Actions on the UI thread; only
            ' OnMessage logs a failure to queue, the others swallow it.
            BeginInvoke(Sub()
                            Actions.ProcessPresence(_xClient, pres)
                        End Sub)
        Catch
        End Try
    End Sub
    Friend Sub OnMessage(ByVal sender As Object, ByVal msg As client.Message)
        Try
            BeginInvoke(Sub()
                            Actions.ProcessMessage(_xClient, msg)
                        End Sub)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Friend Sub OnIq(ByVal sender As Object, ByVal iq As client.IQ)
        Try
            BeginInvoke(Sub()
                            Actions.ProcessIQ(_xClient, iq)
                        End Sub)
        Catch
        End Try
    End Sub
    Friend Sub CreatGroupChat(ByVal roomKey As Packet.Jid, Optional ByVal needAddPresence As Boolean = True, Optional ByVal isBlink As Boolean = False, Optional chatHeader As String = "")
        Try
            ' Passes False for the third and fifth OpenGroupChat arguments; any failure is logged
            ' rather than raised.
            ICHAT_TABS.OpenGroupChat(roomKey, needAddPresence, False, isBlink, False, chatHeader)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub SearchControlsVisibleToggle(val As Boolean)
        Try
            pnlSearchContainer.Visible = val
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub OpenChatForsmileyLoading()
        Try
            ' Setup runs only while the browser has no document; once one exists, later calls
            ' return immediately.
            If WBrowser.Document IsNot Nothing Then
                Exit Sub
            End If
            Dim txt As String = GetBrowserDocumentText()
            ' Navigating to about:blank creates a document that OpenNew(True) then replaces with
            ' the prepared text.
            WBrowser.Navigate("about:blank")
            WBrowser.Document.OpenNew(True).Write(txt)
            WBrowser.ScriptErrorsSuppressed = True
            ' Chat styles and emoji menu CSS are combined into one style sheet through the MSHTML
            ' interface.
            CType(WBrowser.Document.DomDocument, mshtml.IHTMLDocument2).createStyleSheet("", 0).cssText = HtmlHelper.GetStyles() + vbCrLf + Emojicss.GetEmojiMenuCSS()
            Dim head As HtmlElement = WBrowser.Document.GetElementsByTagName("head")(0)
            Dim scriptEl As HtmlElement = WBrowser.Document.CreateElement("script")
            Dim element As mshtml.IHTMLScriptElement = scriptEl.DomElement
            element.text = HtmlHelper.GetJavascript() + vbCrLf + EmojiMenu.GetJavascript() + vbCrLf + EmojiMenu.ShowEmoji()
            head.AppendChild(scriptEl)
            ' An existing ObjectForScripting is kept; a ChatScriptHelper is attached only if none
            ' is set.
            If WBrowser.ObjectForScripting Is Nothing Then WBrowser.ObjectForScripting = New ChatScriptHelper()
            ' The script element is appended to head first, so "emojishow2" must come from the
            ' injected JavaScript.
            WBrowser.Document.InvokeScript("emojishow2")
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub PrintMessage(msg As String)
        Try
            ' The body temporarily holds msg for printing and is emptied afterwards; if the print
            ' dialog throws, the body keeps msg.
            WBrowser.Document.Body.InnerHtml = msg
            WBrowser.ShowPrintDialog()
            WBrowser.Document.Body.InnerHtml = String.Empty
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
#End Region
    Public Sub LoadForms(frm As Integer, Optional ByVal focusGrid As Boolean = True, Optional ByVal rightside As Boolean = False)
        Try

            ' The requested form type is stored in Panel2's Tag before the switch.
            stcMain.Panel2.Tag = frm

            HideServerPluginView()
            Select Case frm
                ' Restores the header controls that ResetToDefault hides when the login form is
                ' shown.
                Case FrmType.Users
                    frmUsers.RemoveColumninGrid(0)
                    frmUsers.ShowPresetMsgInMenu()
                    SearchControlsVisibleToggle(True)
                    lblArrow.Visible = True
                    lblPersonalmsg.Visible = True
                    lblPMArrow.Visible = True
                    lblUsername.Visible = True
                    lblStatus.Visible = True
                    lblImgstatus.Visible = True
                    ChangeMainForm(frmUsers, rightside)
                    If focusGrid Then frmUsers.FocusUserGrid("")
                Case FrmType.Information
                    ' With the centre's second panel collapsed, Information fills the main panel
                    ' with its title shown; otherwise it goes to the right panel with its title
                    ' hidden.
                    If stcCenter.Panel2Collapsed Then
                        Information.HideTitle(False)
                        ChangeMainForm(Information)
                    Else
                        Information.HideTitle(True)
                        ChangeRightForm(Information)
                    End If
                Case FrmType.OfficeWall, FrmType.Desk, FrmType.OutputTask, FrmType.ServerPlugin
                    OpenServerPlugin(frm, True)
                Case FrmType.LoadingScreen
                    ChangeMainForm(New LoadingScreen)
                Case FrmType.Login
                    ResetToDefault()
                    ' The previous login form is disposed only after the new one is in the panel,
                    ' and never when it is the same instance.
                    Dim oldLogin As Form = _frmlogin
                    _frmlogin = New frmLogin
                    ChangeMainForm(_frmlogin)
                    If oldLogin IsNot Nothing AndAlso oldLogin IsNot _frmlogin Then oldLogin.Dispose()
                Case FrmType.Game
                Case FrmType.Games
                Case FrmType.CannedMessage
            End Select
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub ResetToDefault()
        Try
            SearchControlsVisibleToggle(False)
            lblArrow.Visible = False
            lblArrow.Image = My.Resources.leftmenu
            lblArrow.Tag = "LeftArrow"
            lblStatus.Visible = False
            lblImgstatus.Visible = False
            ShowHideToolsIcons(False)
            lblPersonalmsg.Visible = False
            lblPMArrow.Visible = False
            lblUsername.Visible = False
            HideChatPanelWithMinSize(True)
            SetSystemTrayIcon(My.Resources.OM_icon_grey)
        Catch ex As Exception
            OM.Common.Func.LogData("ResetToDefault", ex)
        End Try
    End Sub
    Public Sub ChangeMainForm(ByVal frm As Form, Optional ByVal rightside As Boolean = False)
        Try
            ' If a plugin list is open and no right form is shown, it is closed and disposed
            ' before switching. Otherwise, re-showing the current form returns without changes;
            ' forms are matched by Text, not by reference, so two instances with the same title
            ' count as the same form.
            If _pluginList IsNot Nothing AndAlso CURRENTRIGHT_FORM Is Nothing AndAlso Not rightside Then
                _pluginList.Close()
                _pluginList.Dispose()
                _pluginList = Nothing
            ElseIf CURRENTMAIN_FORM IsNot Nothing AndAlso CURRENTMAIN_FORM.Text.Equals(frm.Text) _
                AndAlso Not frm.TopLevel AndAlso Not rightside AndAlso _activePluginName Is Nothing AndAlso frm.Visible Then
                Exit Sub
            End If
            Dim previousForm As Form = CURRENTMAIN_FORM
            CURRENTMAIN_FORM = frm
            ' A Form must stop being top-level before it can be added as a child control.
            frm.TopLevel = False
            frm.Dock = DockStyle.Fill
            frm.Visible = True
            ' Clear removes the previous form without disposing it, so reused instances such as
            ' frmUsers and Information can be shown again later. A replaced loading screen is
            ' disposed, since it is never shown again.
            pnlRightfrm.Controls.Clear()
            pnlRightfrm.Controls.Add(frm)
            If TypeOf previousForm Is LoadingScreen AndAlso previousForm IsNot frm Then previousForm.Dispose()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub ChangeRightForm(ByVal frm As Form)
        Try
            ' The plugin list is closed here whenever it exists, unlike ChangeMainForm, which
            ' keeps it while a right form is shown.
            If _pluginList IsNot Nothing Then
                _pluginList.Close()
                _pluginList.Dispose()
                _pluginList = Nothing
            End If

            CURRENTRIGHT_FORM = frm
            frm.TopLevel = False
            frm.Dock = DockStyle.Fill
            frm.Visible = True
            ' The title is always the localized "Information", whatever form is passed.
            lblPluginTitle.Text = ChangeLanguageForText("Information")
            pnlRightcenter.Controls.Clear()
            pnlRightcenter.Controls.Add(frm)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub LoadSeparateChildForms()
        Try
            If ICHAT_TABS IsNot Nothing Then ICHAT_TABS.LoadSeparateChildForms()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub ShowFormInTab(ByVal frm As OM.Plugin.Details)
        Try
            ' frm must be both a Form and a frmBorder; a failed DirectCast throws, is logged, and
            ' leaves the form partly reconfigured.
            DirectCast(frm, Form).TopLevel = False
            DirectCast(frm, Control).Parent = pnlChatDetail
            DirectCast(frm, Form).MinimumSize = New Size(100, 100)
            DirectCast(frm, Form).FormBorderStyle = FormBorderStyle.None
            DirectCast(frm, OM.Plugin.frmBorder).showborder(DEFAULTVIEW, DirectCast(frm, Form).Text)
            DirectCast(frm, Control).Dock = DockStyle.Fill
            ShowDetailScreen(frm, "", "", False, False)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    Public Sub ShowSeparateForm(ByVal frm As OM.Plugin.Details, cc As Integer, Optional reminder As Boolean = False)
        Try
            ' Layout is suspended while the form is detached from its parent and resized, then
            ' resumed before it is shown.
            DirectCast(frm, Control).SuspendLayout()
            DirectCast(frm, Control).Parent = Nothing
            DirectCast(frm, Form).TopLevel = True
            DirectCast(frm, OM.Plugin.frmBorder).showborder(DEFAULTVIEW, DirectCast(frm, Form).Text)
            ' Size precedence: reminders get 450x300 with the minimum lowered to match; chat
            ' windows use CHAT_WIDTH by CHAT_HEIGHT; others get 450x500. Width is then raised to
            ' at least 450.
            DirectCast(frm, Form).MinimumSize = New Size(450, 400)
            If reminder Then
                DirectCast(frm, Form).MinimumSize = New Size(450, 300)
                DirectCast(frm, Form).Size = New Size(450, 300)
            ElseIf IsChatWindow(frm) Then
                DirectCast(frm, Form).Size = New Size(CInt(CHAT_WIDTH), CInt(CHAT_HEIGHT))
            Else
                DirectCast(frm, Form).Size = New Size(450, 500)
            End If

            If DirectCast(frm, Control).Width < 450 Then DirectCast(frm, Control).Width = 450

            ' Windows cascade by cc: with this window at Left 100, Width 300, Top 50, cc = 2 gives
            ' l = 100 + 300 + 40 = 440 and t = 50 + 20 = 70.
            Dim l As Integer = Left + Width + (20 * cc)
            Dim t As Integer = Top + (20 * (cc - 1))
            ' A coordinate beyond the virtual screen size less 200, or at or below zero, falls
            ' back to 200 on that axis; e.g. l = 1900 on a 1920-wide screen becomes 200.
            If l > SystemVirtualScreenWidth - 200 OrElse l <= 0 Then l = 200
            If t > SystemVirtualScreenHeight - 200 OrElse t <= 0 Then t = 200

            DirectCast(frm, Control).Left = l
            DirectCast(frm, Control).Top = t
            DirectCast(frm, Control).ResumeLayout()
            ShowDetailForm(frm, False, False)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

End Class
