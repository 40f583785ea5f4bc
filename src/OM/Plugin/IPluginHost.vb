' Host interface that frmMain implements and plugin forms/modules call back into.
Namespace Global.OM.Plugin
    ''' <summary>
    ''' Details.Init and List.Init store the instance they are given in _host, and the windows reach
    ''' the main window through these members.
    ''' </summary>
    Public Interface IPluginHost
        ''' <summary>
        ''' Like the other count members, this passes and returns counts as Short, so they stay
        ''' within the Short range of up to 32767.
        ''' </summary>
        Function IncreaseWallPostNotifyCount(ByVal count As Short) As Short
        Sub AddSeverPluginBottomNotify(ByVal pluginName As String, ByVal count As Short)
        Function IncreaseServerPluginTopNotifyCount(ByVal pluginName As String, ByVal count As Short) As Short
        Sub AddServerPluginTopNotify(ByVal pluginName As String, ByVal count As Short)
        ''' <summary>
        ''' These return the program's own window types rather than interfaces, so plugins compile
        ''' against the main program.
        ''' </summary>
        Function GetAddChatroomScreen() As Global.TortaTro.CustomGroupMaster
        Function GetSettingsScreen() As Global.TortaTro.frmSettings
        Function GetPluginRightSide(st As String) As Boolean
        Sub ChangeLanguage()
        ''' <summary>
        ''' These take a Details, so any plugin detail window or chat window built on that class can
        ''' be passed.
        ''' </summary>
        Sub ChangeWindowState(fchat As Details)
        ''' <summary>
        ''' cckey is optional and defaults to the empty string.
        ''' </summary>
        Function CheckWindowExists(Optional cckey As String = "") As Boolean
        Function CheckWindowActive(Optional cckey As String = "") As Boolean
        Sub ChangeWindowStateAfterShow(fchat As Details, prevActiveWin As Long)
        ''' <summary>
        ''' Both flags are optional and default to False.
        ''' </summary>
        Sub ShowDetailForm(frm As Details, Optional isTryToChat As Boolean = False, Optional isBlink As Boolean = False)
        Sub ShowNoteAlert(noteID As String, noteTitle As String, userID As Long)
        Sub ShowMailAlert(maildate As String)
        Sub ShowTaskAlert(taskcount As String)
        Sub ChangeUnreadMailCount()
        Sub SetAlertIcon(controlName As String, img As Image)
        ''' <summary>
        ''' An overload of SetAlertIcon: the first takes a control name and an image, and this one
        ''' takes a plugin name, with saveNotificationCount defaulting to True and
        ''' isWithoutAttention to False.
        ''' </summary>
        Sub SetAlertIcon(pluginName As String, Optional saveNotificationCount As Boolean = True, Optional isWithoutAttention As Boolean = False)
        Sub RemoveAlertIcon(pluginName As String, Optional saveNotificationCount As Boolean = True)
        Function GetCurrentUserRole() As String
        Function GetServerIpPort() As String
        Function GetServerDisconnect() As Boolean
        Function GetFilterUsersList() As String
        Function CheckFreeVersion() As Boolean
        Function GetSortType() As Integer
        Sub FlashWindowHandle()
        Sub SetActiveWindowKey(kkey As String)
        Function GetActiveWindowKey() As String
        Sub ActivateMain()
        Sub SetSystemTrayIcon(img As Icon)
        Sub ShowMainformstate()
        Sub ShowPluginInformation()
        Sub ShowUserList()
        Sub ShowSettings()
        Sub RemoveSystemTrayIcon(Optional img As Icon = Nothing)
        ''' <summary>
        ''' Returns the same List type that Details.Init receives as its list argument.
        ''' </summary>
        Function GetListForm() As OM.Plugin.List
        Function GetUsersPhoto(userid As Integer) As Image
        Function IsDisallowPaste() As Boolean
        Function DisallowPasteAlertMessage() As String
        Function IsFileBlock() As Boolean
        Function SearchText() As String
        ''' <summary>
        ''' These collections are untyped Hashtables, so callers have to cast both keys and values.
        ''' </summary>
        Function AnnouncementCollection() As Hashtable
        Function MailCollection() As Hashtable
        Function ReminderCollection() As Hashtable
        Function NotesCollection() As Hashtable
        Function DeskCollection() As Hashtable
        Function TaskCollection() As Hashtable
        Sub ShowReminderNotification(keyy As String, msgg As String)
        Function GetMobileStatusImagePlugin() As Image
        Sub CloseTab(key As String)
        ''' <summary>
        ''' Takes the current key and the new key together with the form.
        ''' </summary>
        Sub ChangeTabTitle(key As String, title As String, newkey As String, frm As OM.Plugin.Details)
        Sub OpenListForm(listformFullClassName As String, focusList As Boolean)
        Function GetNotesListForm(listformFullClassName As String) As OM.Plugin.List
        ''' <summary>
        ''' send and filename travel with the chat key in a single call.
        ''' </summary>
        Sub OpenChatForm(chatKey As String, filename As String, send As Boolean)
        Sub ShowChatForm(toUserKey As String, message As String)
        Function IsGroupChatFormExsits(gKey As String) As Boolean
        Function GetGroupChatForm(gKey As String) As OM.Plugin.Details
        Sub OpenGroupchatForm(pluginName As String, groupKey As String, groupTabName As String, groupTitle As String, inviteUsers As String)
        Sub ShowGroupChatForm(toUserKeys() As String, message As String)
        Function IsConvertToNetworkPath() As Boolean
        Sub OpenChatWindow(username As String)
        Sub ShowSearchBox(searchText As String)
        Sub HideSearchBox()
        Function GetLanguageList() As Hashtable
        Function IsDisplayMobileStatusOnline() As Boolean
        Function GetLanguage() As String
        Function IsAuthenticated() As Boolean
        Function IsPeerClient() As Boolean
        ''' <summary>
        ''' Takes the old key alongside the form.
        ''' </summary>
        Sub EditDetailScreen(oldKey As String, frm As OM.Plugin.Details)
        Sub SetDetailActiveWindow(key As String)
        Function GetLeftPanelBgColor() As Color
        Function ShowDepartments() As Boolean
        Function IsMaxUsers() As Boolean
        ''' <summary>
        ''' Window handles travel as IntPtr, the same type Details.JumpTaskBar passes as Me.Handle.
        ''' </summary>
        Sub FlashWindow(hwnd As IntPtr)
        Sub StopFlashWindow(hwnd As System.IntPtr)
        Function GetExtensionImgUrl(fileUrl As String) As String
        Function IsCloseInactiveChat() As Boolean
        Function IsCloseInactiveChatMin() As Integer
        Function IsActivePluginInDetail(key As String) As Boolean
        Sub AlertNewPluginMessage(key As String, message As String)
        Sub PluginBeignInvoke(invokeKey As String)
        Function IsActivePluginWindow(hwnd As System.IntPtr) As Boolean
        Function IsActiveDirectPluginWindow(hwnd As System.IntPtr) As Boolean
        Sub SetValueToRegistry(regSection As String, name As String, value As Object)
        ''' <summary>
        ''' value and defaultValue are Object, so callers cast the result to the type they stored.
        ''' </summary>
        Function GetValueFromRegistry(regSection As String, name As String, defaultValue As Object) As Object
        Function GetMainWindowwidth() As Integer
        Function GetMainWindowLocation() As System.Drawing.Point
        Function GetDefaultView() As Boolean
        Function GetCompactChatView() As Boolean
        Function IsAbove1_9_17Server() As Boolean
        Function IsAbove1_9_33Server() As Boolean
        Function ConvertTextLanguage(text As String) As String
        Function ConvertEnglishTextLanguage(text As String) As String
        Function LanguageCount() As Integer
        Function IsRightSidePluginEnabled() As Boolean
        ''' <summary>
        ''' A registration is made with a key, a regex string and a delegate;
        ''' RemovePluginReplaceMessage takes only that same key.
        ''' </summary>
        Sub AddPluginReplaceMessage(key As String, regex As String, delegatePluginMessage As OpenPluginMessage)
        Sub RemovePluginReplaceMessage(key As String)
        ''' <summary>
        ''' Takes a single client.Message built with the Stanza types.
        ''' </summary>
        Sub SendMessage(m As OM.Packet.protocol.client.Message)
        ''' <summary>
        ''' This overload takes a Queue of messages, whose first-in, first-out order is the order
        ''' they are dequeued in.
        ''' </summary>
        Sub SendMessage(elements As System.Collections.Generic.Queue(Of OM.Packet.protocol.client.Message))
        Sub ShowReplyMessage(userID As Long, replyMessageID As String, message As String, messageDate As String)
        Sub RemoveUserFromGroupChat(key As String, name As String)
        Sub AddUsersToGroupChat(groupKey As String, inviteUsers As String)
        Sub RequestDeniedUser(userID As Long, pluginDelegate As PluginArgDelegate)
        Function GetNewRecentUserKeys() As String()
        ''' <summary>
        ''' arg1 is optional and defaults to the empty string.
        ''' </summary>
        Sub UpdateInPluginGroupChat(key As String, type As String, value As String, Optional arg1 As String = "")
        ''' <summary>
        ''' Read-only: plugins can read this name but not set it.
        ''' </summary>
        ReadOnly Property ActivePluginName() As String
    End Interface
End Namespace
