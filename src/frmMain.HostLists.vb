' Acts as the plugin host for the main window, so plugins can open list screens, chat and
' group-chat tabs, change alert and tray icons, and read host settings. Most list and icon
' operations scan pnlTools for PluginImage controls whose Tag holds a PluginInfo, and match on its
' ListingClassName or the control Name. Chat operations go through ICHAT_TABS: they first look for
' an open one-to-one or group tab and open a new one only when none exists. Alert-icon and
' tab-closing calls are queued onto the UI thread with BeginInvoke and return at once. Settings
' getters return shared form-level values such as DISALLOW_PASTE, FILE_BLOCK and SPELL_CHECK as
' they stand at the moment of the call.
Imports System.Security.AccessControl
Imports System.Web
Imports System.Web.Extensions
Imports ICSharpCode.SharpZipLib.Zip
Imports Microsoft.Win32
Imports NAudio.Midi
Imports NHunspellExtender
Imports OM
Imports OM.Chat.GroupChat
Imports OM.Chat.Temp
Imports OM.Chat.Utility
Imports OM.Common
Imports OM.Common.DragDrop
Imports OM.Common.Notification
Imports OM.Common.SysTray
Imports OM.Common.Utility
Imports OM.Motd
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.OMDB.Where
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.offline
Imports OM.Packet.protocol.server
Imports OM.Plugin
Imports OM.Task
Imports OM.User
Imports OM.Function
Imports System.Text
Imports TortaTro.BusinessLayer
Imports TortaTro.ClickOnce

Partial Public Class frmMain
    Inherits frmResize
    Implements IPluginHost


    ''' <summary>
    ''' Adds an announcement row to the users grid only while the recent tab is selected; otherwise
    ''' the call does nothing.
    ''' </summary>
    Public Sub AddAnnouncementToRecentGrid(ByVal msgid As String)
        Try

            If RECENT_TAB_SELECTED Then
                ' The recent-list key is the message id plus a suffix, so msgid "42" is stored as
                ' "42/Announce", which keeps it apart from user keys.
                Dim Fkey As String = msgid + "/Announce"
                ' Inserts the key only once. The "no user" label is hidden because the grid is
                ' about to gain a row.
                If Not frmUsers.IsRecentUser(Fkey) Then
                    frmUsers.lblNouser.Visible = False
                    RecentUsersHelper.InsertRecentUser(Fkey)
                End If

                ' The grid row is added and the grid refreshed even when the key was already
                ' recorded, so calling this again for the same announcement still redraws it.
                frmUsers.AddAnnoucementToRecentGrid(msgid, True, Nothing)
                frmUsers.dgvUsers.Refresh()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Public Sub ChangeMailListTab()
        Try

            OpenListForm("OM.Mail.frmMail")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the chat form's embedded page to advance its tab by calling its "movetonexttab" script
    ''' with the key. Does nothing when no chat form exists for the key.
    ''' </summary>
    Public Sub MoveToNextTab(key As String)
        Try
            Dim fm As ChatMaster = Modcommon.GetChatForm(key)

            If fm Is Nothing Then
                Return
            End If

            fm.webChat.Document.InvokeScript("movetonexttab", New String() {key})

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ChangeNotesListTab()
        Try
            OpenListForm("OM.Notes.frmNotes")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ChangeReminderListTab()
        Try
            OpenListForm("OM.Reminders.frmReminder")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ChangeTaskListTab()
        Try
            OpenListForm("OM.Task.TaskList")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ChangeDeskListTab()
        Try
            OpenListForm("OM.Desk.Main")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the wall plugin in one of two ways. If the plugin object is a top-level form, it opens
    ''' as its own window. Otherwise its tool control is placed in the server-plugin area and the
    ''' main window is shown.
    ''' </summary>
    Public Sub ChangeWallListTab()
        Try
            Dim ctrl As Control = GetControlFromPluginTools("OutputWall")
            ' With no "OutputWall" control in the tool panel, nothing is opened at all.
            If ctrl Is Nothing Then Exit Sub
            Dim pwall As OutputPlugin = PluginServices.GetPlugin("OutputWall")

            ' CType to Form throws if the plugin is not a Form; that exception is caught and
            ' logged below.
            If pwall IsNot Nothing AndAlso CType(pwall, Form).TopLevel Then
                pwall.OpenPlugin()
            Else
                ShowServerPlugin(ctrl)
                ShowMainWindow()
            End If


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ChangeUnreadMailCount() Implements IPluginHost.ChangeUnreadMailCount
        ' Decrements the unread mail count and clamps it at zero, so a count of 0 becomes -1 and
        ' then 0 again. The tray notification is refreshed afterwards.
        UNREAD_MAIL -= 1

        If UNREAD_MAIL < 0 Then
            UNREAD_MAIL = 0
        End If
        ChangeUnreadMailcountInNotification()
    End Sub

    Public Sub SetAlertIcon(controlName As String, img As Image) Implements IPluginHost.SetAlertIcon
        Try
            For Each ctrl As Control In pnlTools.Controls
                ' GetType.Equals matches only the exact PluginImage type, so controls of a derived
                ' type are skipped. The first control with a matching Name gets the image, and the
                ' search stops there.
                If ctrl.GetType.Equals(GetType(PluginImage)) Then
                    If ctrl.Name = controlName Then
                        CType(ctrl, PluginImage).SetImage(img)
                        Exit Sub
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SetAlertIcon(pluginName As String, Optional saveNotificationCount As Boolean = True, Optional isWithoutAttention As Boolean = False) Implements OM.Plugin.IPluginHost.SetAlertIcon
        Try

            ' BeginInvoke queues the work on the UI thread and returns immediately. The Try only
            ' covers the queuing; anything thrown inside the delegate happens later, outside it.
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Dim iAlert As Icon = Nothing
                                                 SetPluginAlertIcon(pnlTools, False, pluginName, _xClient, Me.lblMax.Tag.ToString, iAlert, Alerts)
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Sub RemoveAlertIcon(pluginName As String, Optional saveNotificationCount As Boolean = True) Implements OM.Plugin.IPluginHost.RemoveAlertIcon
        Try

            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 ' Picks the ghost variant of the empty icon only
                                                 ' when the account is set to ghost and a screen
                                                 ' share is active; every other case uses the normal
                                                 ' empty icon.
                                                 If _xClient.IsCurrentAccountSettingGhost = True AndAlso IsScreenSharing = True Then
                                                     RemovePluginAlertIcon(pnlTools, pluginName, True, _xClient, lblMax.Tag.ToString, My.Resources.none_ghost)
                                                 Else
                                                     RemovePluginAlertIcon(pnlTools, pluginName, True, _xClient, lblMax.Tag.ToString, My.Resources.none)
                                                 End If
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function GetCurrentUserRole() As String Implements IPluginHost.GetCurrentUserRole
        Return ExClient.Client.Role
    End Function

    Public Function GetServerIpPort() As String Implements IPluginHost.GetServerIpPort
        Return GetWebApiUrl()
    End Function

    Public Function GetSpellCheck() As Boolean
        Return SPELL_CHECK
    End Function

    Public Function GetServerDisconnect() As Boolean Implements IPluginHost.GetServerDisconnect
        ' Tag values "D" and "S" both count as disconnected. Any other tag, including an empty
        ' one, returns False.
        If lblServer.Tag = "D" OrElse lblServer.Tag = "S" Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function GetFilterUsersList() As String Implements IPluginHost.GetFilterUsersList
        Try
            Dim userids As New StringBuilder

            ' Collects the id of each user for whom CheckHideUser returns True, joined with ";".
            For Each user As OM.User.UserInfo In UserCollection.GetUsers
                If CheckHideUser(user.UserId, user.Groupname) = True Then
                    userids.AppendFormat("{0};", user.UserId)
                End If
            Next

            ' Drops the trailing separator, so "3;7;" becomes "3;7". With no hidden users the
            ' result is an empty string. After an exception it is also an empty string.
            If userids.Length > 0 Then userids.Remove(userids.Length - 1, 1)
            Return userids.ToString

        Catch ex As Exception
            LogData(ex)
            Return String.Empty
        End Try
    End Function

    Public Function CheckFreeVersion() As Boolean Implements OM.Plugin.IPluginHost.CheckFreeVersion

    End Function

    Public Function GetSortType() As Integer Implements IPluginHost.GetSortType
        ' Maps the view setting to the number plugins expect: Groups gives 2 and Name gives 0. Any
        ' other value falls through to the Integer default of 0.
        Select Case SORT_VIEW
            Case SortType.Groups
                Return 2
            Case SortType.Name
                Return 0
        End Select
    End Function

    Public Sub FlashWindowHandle() Implements IPluginHost.FlashWindowHandle

        ' Acts only in the default view and only while the form is hidden. It makes the form
        ' visible, brings it forward and then flashes it FLASH_COUNT times; a visible form is left
        ' alone.
        If DEFAULTVIEW = True Then
            If Not Me.Visible Then
                Me.Visible = True
                Me.Activate()
                Me.BringToFront()

                Flash(Me.Handle, FLASH_COUNT)
            End If
        End If
    End Sub

    Public Sub SetActiveWindowKey(kkey As String) Implements IPluginHost.SetActiveWindowKey
        Try
            ' Drops the first character of the key, so "x123" becomes "123". An empty key makes
            ' Right throw. That exception is discarded, so CHAT_KEY and the user selection stay
            ' unchanged.
            CHAT_KEY = Microsoft.VisualBasic.Right(kkey, kkey.Length - 1)
            frmUsers.ChangeUserSelection(CHAT_KEY, False)
        Catch ex As Exception

        End Try
    End Sub

    Public Function GetActiveWindowKey() As String Implements IPluginHost.GetActiveWindowKey
        Try
            ' Returns the active chat key passed through PluginKey. If that throws, the function
            ' returns Nothing.
            Return PluginKey(ICHAT_TABS.GetActiveChatKey)
        Catch ex As Exception

        End Try
    End Function

    Public Sub ActivateMain() Implements IPluginHost.ActivateMain
        Me.Activate()
    End Sub

    Public Sub SetSystemTrayIcon(img As Icon) Implements IPluginHost.SetSystemTrayIcon
        NotifyIcon1.Icon = img
    End Sub

    Public Sub ShowMainformstate() Implements IPluginHost.ShowMainformstate
        Try
            If DEFAULTVIEW = True Then
                If Not Me.Visible Then Me.Visible = True
                ' A minimized form is restored to Maximized when lblMax.Tag is "Max", and to
                ' Normal otherwise.
                If Me.WindowState = FormWindowState.Minimized Then
                    If Me.lblMax.Tag = "Max" Then
                        ' Setting TopMost to True and straight back to False lifts the window
                        ' above others without leaving it pinned on top.
                        Me.TopMost = True
                        Me.WindowState = FormWindowState.Maximized
                        Me.TopMost = False
                    Else
                        Me.TopMost = True
                        Me.WindowState = FormWindowState.Normal
                        Me.TopMost = False
                    End If
                Else
                    Me.TopMost = True
                    Me.TopMost = False
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowPluginInformation() Implements IPluginHost.ShowPluginInformation
        Try
            ' Finds the "Information" tool icon, selects it and loads its screen. An open search
            ' box is hidden, and the right-side plugin area is expanded if it is collapsed. Does
            ' nothing if no such icon exists.
            For Each ctrl As Control In pnlTools.Controls
                If ctrl.Name = "Information" Then
                    SetSelectedIcon(ctrl)
                    LoadForms(7, True, False)
                    If txtSearch.Visible = True Then
                        HideSearch(False, True, False, False)
                    End If

                    If IS_EXPAND_RIGHT_SIDE_PLUGIN = False Then
                        lblExpandRightPlugins_Click(Nothing, Nothing)
                    End If
                    Exit Sub
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowUserList() Implements IPluginHost.ShowUserList
        Try
            ' Same sequence as ShowPluginInformation, but for the "User" icon and with a different
            ' form index passed to LoadForms.
            For Each ctrl As Control In pnlTools.Controls
                If ctrl.Name = "User" Then

                    SetSelectedIcon(ctrl)
                    LoadForms(3, True, False)
                    If txtSearch.Visible Then
                        HideSearch(False, True, False, False)
                    End If

                    If IS_EXPAND_RIGHT_SIDE_PLUGIN = False Then
                        lblExpandRightPlugins_Click(Nothing, Nothing)
                    End If
                    Exit Sub
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowSettings() Implements IPluginHost.ShowSettings
        Try
            ShowSettingsForm("Display", True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub RemoveSystemTrayIcon(Optional img As Icon = Nothing) Implements IPluginHost.RemoveSystemTrayIcon
        ' Passing no icon restores the application's default tray icon.
        If img Is Nothing Then
            NotifyIcon1.Icon = My.Resources.om_icon1
        Else
            NotifyIcon1.Icon = img
        End If
    End Sub

    Public Function GetListForm() As OM.Plugin.List Implements IPluginHost.GetListForm
        Return _pluginList
    End Function

    Public Function GetUsersPhoto(userid As Integer) As Image Implements IPluginHost.GetUsersPhoto
        Try
            ' If the user is not in the collection, userstatus keeps its default value and the
            ' photo is still requested. After an exception the function returns Nothing.
            Dim userstatus As OM.User.UserStatus
            Dim user As LUser = UserCollection.GetUser(userid)
            If Not user Is Nothing Then
                userstatus = user.UserStatus
            End If

            Return GetUserPhoto(userid, userstatus, True, False, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function IsDisallowPaste() As Boolean Implements IPluginHost.IsDisallowPaste
        Return DISALLOW_PASTE
    End Function

    Public Function DisallowPasteAlertMessage() As String Implements IPluginHost.DisallowPasteAlertMessage
        Return GetDisallowPasteAlertMessage()
    End Function

    Public Function IsFileBlock() As Boolean Implements IPluginHost.IsFileBlock
        Return FILE_BLOCK
    End Function

    Public Function SearchText() As String Implements IPluginHost.SearchText
        Return txtSearch.Text
    End Function

    ''' <summary>
    ''' These collection getters return the form's own Hashtables, so a plugin that adds or removes
    ''' entries changes the host's tables directly.
    ''' </summary>
    Public Function AnnouncementCollection() As Hashtable Implements IPluginHost.AnnouncementCollection
        Return AnnouncementForms
    End Function

    Public Function MailCollection() As Hashtable Implements IPluginHost.MailCollection
        Return MailForms
    End Function

    Public Function ReminderCollection() As Hashtable Implements IPluginHost.ReminderCollection
        Return ReminderForms
    End Function

    Public Function NotesCollection() As Hashtable Implements IPluginHost.NotesCollection
        Return NotesForms
    End Function

    Public Function DeskCollection() As Hashtable Implements IPluginHost.DeskCollection
        Return DeskForms
    End Function

    Public Function TaskCollection() As Hashtable Implements IPluginHost.TaskCollection
        Return TaskForms
    End Function

    Public Function GetDetailForm() As OM.Plugin.Details
    End Function

    Public Sub ShowReminderNotification(keyy As String, msgg As String) Implements IPluginHost.ShowReminderNotification
        Try
            Dim frm As ChatMaster
            ' Looks first for a one-to-one chat tab with this key and then for a group chat tab.
            ' The reminder is shown only if one of them exists.
            If ICHAT_TABS.IsChatFormExsits(keyy) Then
                frm = ICHAT_TABS.GetChatForm(keyy)
            End If
            If frm Is Nothing Then
                If ICHAT_TABS.IsGroupChatFormExsits(keyy) Then
                    frm = ICHAT_TABS.GetGroupChatForm(keyy)
                End If
            End If

            If Not frm Is Nothing Then
                frm.DisplayReminderNotification(msgg)
            End If

        Catch ex As Exception
            LogData("CloseTab", ex)
        End Try
    End Sub


    Public Function GetMobileStatusImagePlugin() As Image Implements IPluginHost.GetMobileStatusImagePlugin
        Try
            Return GetMobileStatusImage()
        Catch ex As Exception
            LogData("CloseTab", ex)
        End Try
    End Function
    Public Sub CloseTab(key As String) Implements IPluginHost.CloseTab
        ' The close runs later on the UI thread. Any error raised while closing the tab is
        ' discarded rather than logged.
        Dim eventSearchedCriteria As New MethodInvoker(Sub()
                                                           Try
                                                               ICHAT_TABS.CloseTab(key)
                                                           Catch ex As Exception

                                                           End Try
                                                       End Sub)
        Try
            BeginInvoke(eventSearchedCriteria)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ChangeTabTitle(key As String, title As String, newkey As String, frm As OM.Plugin.Details) Implements IPluginHost.ChangeTabTitle
        Try
            ICHAT_TABS.ChangePluginTabTitle(key, title, newkey, frm)
        Catch ex As Exception
            LogData("CloseTab", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the PluginInfo of the first tool icon whose listing class name matches exactly,
    ''' using a case-sensitive comparison. It returns Nothing when nothing matches or an error
    ''' occurs.
    ''' </summary>
    Public Function GetListForm(listformFullClassName As String) As PluginInfo
        Try
            For Each ctrl As Control In pnlTools.Controls
                If ctrl.GetType.Equals(GetType(PluginImage)) Then
                    Dim p As PluginInfo = ctrl.Tag
                    If p IsNot Nothing AndAlso p.ListingClassName.Equals(listformFullClassName) Then
                        Return p
                    End If
                End If
            Next

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Convenience overload that always moves focus to the list.
    ''' </summary>
    Public Overloads Sub OpenListForm(listformFullClassName As String)
        OpenListForm(listformFullClassName, True)
    End Sub

    Public Overloads Sub OpenListForm(listformFullClassName As String, focusList As Boolean) Implements IPluginHost.OpenListForm

        Try
            For Each ctrl As Control In pnlTools.Controls
                If ctrl.GetType.Equals(GetType(PluginImage)) Then
                    Dim p As PluginInfo = ctrl.Tag
                    If p IsNot Nothing AndAlso p.ListingClassName.Equals(listformFullClassName) Then
                        ' Clears the highlight on every icon first, then highlights only the
                        ' matched one.
                        SetDeselectedIcon()
                        CType(ctrl, PluginImage).SetSelectedImage(Nothing)
                        ' When the right panel is collapsed, the list fills the main list screen.
                        ' The search and active plugin names are copied from _pluginList only
                        ' after ShowListScreen returns, so they reflect the list that is current
                        ' at that point.
                        If stcCenter.Panel2Collapsed Then
                            ShowListScreen(p, focusList)
                            _searchPluginName = _pluginList.PluginName
                            _activePluginName = _pluginList.PluginName
                            FlushMemory()
                        Else
                            ' When the right panel is open, the list opens there instead, under
                            ' the plugin name mapped from the class name.
                            Dim pluginName = ServerPluginServices.GetPluginNameFromPluginListName(listformFullClassName)
                            ShowListRightSideScreen(pluginName, p, True, True)
                        End If

                        Exit Sub
                    End If
                End If

            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function GetNotesListForm(listformFullClassName As String) As OM.Plugin.List Implements IPluginHost.GetNotesListForm
        Try
            For Each ctrl As Control In pnlTools.Controls
                If ctrl.GetType.Equals(GetType(PluginImage)) Then
                    Dim p As PluginInfo = ctrl.Tag
                    If p IsNot Nothing AndAlso p.ListingClassName.Equals(listformFullClassName) Then
                        ' Builds a new list instance from the plugin's assembly on every call.
                        ' TryCast gives Nothing if the created object is not an OM.Plugin.List,
                        ' and the function also returns Nothing when no icon matches.
                        Return TryCast(PluginServices.CreateInstance(p.AssemblyPath, p.ListingClassName), OM.Plugin.List)
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
    End Function

    Public Sub OpenChatForm(chatKey As String, filename As String, send As Boolean) Implements IPluginHost.OpenChatForm
        Try
            ' Any key containing "conference" is treated as a group chat. Every other key goes to
            ' the one-to-one path.
            If chatKey.Contains("conference") Then
                Dim chatmodulee As ChatMaster
                If ICHAT_TABS.IsGroupChatFormExsits(chatKey) Then
                    chatmodulee = ICHAT_TABS.GetGroupChatForm(chatKey)
                End If

                If Not chatmodulee Is Nothing Then
                    chatmodulee.OnSendImageFromSnip(filename, chatKey, send)
                Else

                    ' With no open group tab, the room record decides the route. An unknown room
                    ' gets a new group chat with sending disabled, and the image is then passed to
                    ' it. A known room has its form created by room id and is then looked up again
                    ' by key.
                    Dim room As OM.OMDB.DTO.ChatRoom = Modcommon.OMDB.GetChatRoom(chatKey)
                    If room Is Nothing Then
                        Dim roomJid As New Jid(chatKey)
                        Dim inviter As Jid = Nothing

                        Dim srpforchatmod1 As ChatMaster = ICHAT_TABS.OpenGroupChat(roomJid, inviter, True, True, True, True, "", False, "", "", "")
                        ICHAT_TABS.GroupChatDisableSend(srpforchatmod1, ICHAT_TABS.GetExtendsArg(srpforchatmod1, roomJid.Bare))
                        srpforchatmod1.OnSendImageFromSnip(filename, chatKey, send)
                    Else
                        ChatRoom.CreateChatRoomForm(_xClient, room.ChatRoomID)
                        Dim CM As ChatMaster = ICHAT_TABS.GetGroupChatForm(chatKey)

                        If Not CM Is Nothing Then
                            CM.OnSendImageFromSnip(filename, chatKey, send)
                        End If

                        Exit Sub
                    End If
                End If
            Else
                Dim chatmodulee As ChatMaster
                If ICHAT_TABS.IsChatFormExsits(chatKey) Then
                    chatmodulee = ICHAT_TABS.GetChatForm(chatKey)
                End If

                If Not chatmodulee Is Nothing Then
                    chatmodulee.OnSendImageFromSnip(filename, chatKey, send)
                Else

                    ' The user is resolved from the key. A chat window is opened, and the image
                    ' sent, only if the user exists and still has no open tab under its own key.
                    Dim user As LUser = UserCollection.GetUser(UserID(chatKey))
                    If Not user Is Nothing AndAlso ICHAT_TABS.IsChatFormExsits(user.Key) = False Then
                        Dim currentChat As ChatMaster = ICHAT_TABS.OpenChatWindow(user, Nothing, True, False, False, True, False, False, False)
                        currentChat.OnSendImageFromSnip(filename, chatKey, send)
                    End If
                End If

            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowChatForm(toUserKey As String, message As String) Implements IPluginHost.ShowChatForm
        Try
            ' If no user matches the key, reading user.JKey throws and the error is logged, so
            ' nothing is sent.
            Dim user As LUser = UserCollection.GetUser(UserID(toUserKey))


            Dim ms As New OM.Packet.protocol.client.Message
            ms.Type = protocol.client.MessageType.chat
            ms.To = user.JKey
            ms.From = ExClient.Client.MyJid
            ms.Body = message
            ms.Id = GetUniqueAlphaNumericID()


            Dim chat As frmChat
            ' When no tab is open, the new window receives the prepared message as part of
            ' opening.
            If ICHAT_TABS.IsChatFormExsits(user.Key) = False Then
                chat = CType(ICHAT_TABS.OpenChatWindow(user, ms, True, False, True, False, True, False, False), frmChat)


            Else
                chat = CType(ICHAT_TABS.GetChatForm(user.Key), frmChat)
                If Not chat Is Nothing Then
                    SetActiveChatWindow(user.Key, False)
                    ' Saves whatever draft is in the send box, puts the message in its place,
                    ' sends it and then puts the draft back, so the user's unsent text survives.
                    Dim msg As String = chat.txtSend.Text
                    chat.txtSend.Text = String.Empty
                    chat.txtSend.AppendText(message)
                    chat.Send("", "", False)
                    chat.txtSend.Text = msg
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Function IsGroupChatFormExsits(gKey As String) As Boolean Implements IPluginHost.IsGroupChatFormExsits
        Try
            Return ICHAT_TABS.IsGroupChatFormExsits(gKey)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Function GetGroupChatForm(gKey As String) As OM.Plugin.Details Implements IPluginHost.GetGroupChatForm
        Try
            Return ICHAT_TABS.GetGroupChatForm(gKey)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Sub OpenGroupchatForm(pluginName As String, groupKey As String, groupTabName As String, groupTitle As String, inviteUsers As String) Implements IPluginHost.OpenGroupchatForm
        Try
            ' The members list is shown on open for every plugin except "Reminder".
            Dim isShowGroupMembersOnOpen As Boolean = Not pluginName.Equals("Reminder")
            ICHAT_TABS.OpenGroupChat(CreateJID(groupKey, ExClient.Client.Displayname), ExClient.Client.MyJid, True, False, True, False, groupTabName, isShowGroupMembersOnOpen, groupTitle, pluginName, inviteUsers)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowGroupChatForm(toUserKeys() As String, message As String) Implements IPluginHost.ShowGroupChatForm
        Try
            ' Each call creates a new room key, so repeated calls open separate rooms.
            Dim gkey As Jid = CreateRoomKey()
            Dim userjids(toUserKeys.Length - 1) As Jid
            ' Line feeds become "<BR>" so that line breaks survive in the group message body.
            message = message.Replace(vbLf, "<BR>")
            ' The Int16 counter limits this to 32767 keys. More keys overflow it, and the error is
            ' logged.
            For i As Int16 = 0 To toUserKeys.Length - 1
                userjids(i) = New Jid(toUserKeys(i))
            Next

            Dim strval As String = String.Empty

            ' Style flags are added in the order U, I, B, so underline and bold together give
            ' "UB". With font name F, size S, colour C and only bold set, the format attribute
            ' reads "F|S|C|B".
            If CHAT_FONT_UNDERLINE.Equals("none") = False Then
                strval = strval + "U"
            End If
            If CHAT_FONT_ITALIC.Equals("Normal") = False Then
                strval = strval + "I"
            End If
            If CHAT_FONT_BOLD.Equals("Normal") = False Then
                strval = strval + "B"
            End If

            Dim msgg As New OM.Packet.protocol.client.Message
            msgg.Type = protocol.client.MessageType.groupchat

            msgg.To = gkey
            msgg.Body = message
            msgg.SetAttribute("ft", CHAT_FONT_NAME + "|" + CHAT_FONT_SIZE + "|" + CHAT_FONT_COLOR + "|" + strval) ' speacial para for chat message format

            ICHAT_TABS.OpenGroupChat(gkey, userjids, msgg)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function IsConvertToNetworkPath() As Boolean Implements IPluginHost.IsConvertToNetworkPath
        Return CONVERT_TO_NETWORK_PATH
    End Function

    Public Sub OpenChatWindow(username As String) Implements IPluginHost.OpenChatWindow
        Try
            ' Looks the user up by name and does nothing when no user has that name.
            Dim user As LUser = UserCollection.GetUserByName(username)
            If user Is Nothing Then Exit Sub
            Actions.OpenChatWindow(user, True, False)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowSearchBox(searchText As String) Implements IPluginHost.ShowSearchBox
        Try
            ' Clears the hide flag before the search box is shown with the given text.
            _hidesearch = False
            ShowSearch(searchText)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub HideSearchBox() Implements IPluginHost.HideSearchBox
        HideSearch(False, True, False, False)
    End Sub

    Public Function GetLanguageList() As Hashtable Implements IPluginHost.GetLanguageList
        Return LanguageText
    End Function

    Public Function IsDisplayMobileStatusOnline() As Boolean Implements IPluginHost.IsDisplayMobileStatusOnline
        Return DISPLAY_MOBILE_STATUS_ONLINE
    End Function

    Public Function GetLanguage() As String Implements IPluginHost.GetLanguage
        Return OM_LANGUAGE
    End Function

    Public Function IsAuthenticated() As Boolean Implements IPluginHost.IsAuthenticated
        Return _xClient.Authenticated
    End Function

    Public Function IsPeerClient() As Boolean Implements IPluginHost.IsPeerClient
        Return _xClient.IsPeerClient
    End Function

    ''' <summary>
    ''' Shadows hides any base member with this name, and the call is handed to the tab manager
    ''' together with the old key.
    ''' </summary>
    Public Shadows Sub EditDetailScreen(oldKey As String, frm As OM.Plugin.Details) Implements IPluginHost.EditDetailScreen
        Try
            ICHAT_TABS.EditDetailScreen(oldKey, frm)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
