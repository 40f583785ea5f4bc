Imports OM.Plugin
Imports OM.User
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Common
Imports Newtonsoft.Json
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Partial Public Class BrowserChatTabs
    Implements IChatTabs

#Region "Add GroupChat"


    ''' <summary>
    ''' Returns the ChatMaster hosting the room, or Nothing if any step throws, because the
    ''' exception is only logged. The room is keyed by the bare form of roomK, so every resource of
    ''' one room shares a single BrowserChat entry. Empty optional arguments (tab name, header,
    ''' invitees) are filled from plugin tab info when the room is a plugin group chat.
    ''' </summary>
    Private Function ExecuteOpenGroupChat(ByVal roomK As Jid, ByVal toUserKey As Jid, Optional ByVal isActiveTab As Boolean = True, _
                                          Optional ByVal isRecentTab As Boolean = False, Optional ByVal needAddPresence As Boolean = True, _
                                          Optional ByVal isBlink As Boolean = False, Optional ByVal isOpen As Boolean = False, _
                                          Optional ByVal isNChat As Boolean = False, Optional ByVal tabName As String = "", Optional ByVal isPluginGroupChat As Boolean = False, _
                                          Optional ByVal chatHeader As String = "", Optional ByVal pluginName As String = "", _
                                          Optional ByVal taskstatus As String = "", Optional ByVal inviteUsers As String = "")
        Try
            Dim rm As String = roomK.Bare
            If (Not isPluginGroupChat) Then
                ' A caller may force plugin mode with isPluginGroupChat; otherwise the room key
                ' alone decides whether the room is a plugin group chat.
                isPluginGroupChat = PluginServices.IsPluginGroupChat(rm)
            End If
            Dim isNewChat As Boolean = False
            Dim browserChat As BrowserChat = BrowserChatCollection.GetChat(rm)
            Dim pluginTabInfo As OM.Plugin.PluginTabInfo
            Dim chatSubject As String
            If isPluginGroupChat Then
                If String.IsNullOrEmpty(pluginName) Then
                    pluginName = PluginServices.GetPluginNameFromKey(rm)
                End If
                ' The third argument is True only when the caller passed no invitees. Invitees
                ' supplied by the caller are kept over pluginTabInfo.Users. chatSubject stays
                ' unassigned when the room is not a plugin chat or when no tab info is returned.
                pluginTabInfo = PluginServices.GetPluginTabInfo(pluginName, rm, IIf(String.IsNullOrEmpty(inviteUsers), True, False))
                If (pluginTabInfo IsNot Nothing) Then
                    If String.IsNullOrEmpty(tabName) Then
                        tabName = pluginTabInfo.ChatTabName
                    End If
                    If String.IsNullOrEmpty(chatHeader) Then
                        chatHeader = pluginTabInfo.ChatHeader
                    End If
                    If String.IsNullOrEmpty(inviteUsers) Then
                        inviteUsers = pluginTabInfo.Users
                    End If
                    chatSubject = pluginTabInfo.ChatSubject
                End If
            End If
            ' chatIsLoaded is True only when this call built a brand-new form. In that case the
            ' AddTab, scroll-restore and initial-message steps further down are skipped, because
            ' the new form is set up through AddControlsHandler instead.
            Dim chatIsLoaded As Boolean = False
            ' A fresh BrowserChat is built only when the collection has none for this room.
            ' isNewChat then triggers GroupChatInit, the invite to toUserKey, and processing of
            ' the message queue.
            If browserChat Is Nothing Then
                browserChat = New BrowserChat()
                browserChat.Key = rm
                browserChat.ExtendsArgs.Key = rm
                ' An empty tab name falls back to the fixed label "Group Chat".
                browserChat.ExtendsArgs.Name = IIf(Not String.IsNullOrEmpty(tabName), tabName, "Group Chat")
                ' The send key is the room key with the user's display name as resource. For
                ' example, room "r@conf" and display name "Ann" give "r@conf/Ann".
                browserChat.ExtendsArgs.SendKey = New Jid(String.Format("{0}/{1}", rm, ExClient.Client().Displayname))
                browserChat.ExtendsArgs.IsGroupChat = True
                browserChat.ExtendsArgs.IsPluginGroupChat = isPluginGroupChat
                browserChat.ExtendsArgs.GroupChatSubject = chatSubject
                browserChat.ExtendsArgs.PluginName = pluginName
                browserChat.ExtendsArgs.IsRecentTab = isRecentTab
                browserChat.ExtendsArgs.NeedAddPresence = needAddPresence
                browserChat.ExtendsArgs.MessageType = MessageType.groupchat
                browserChat.ExtendsArgs.NewChat = isNChat
                browserChat.ExtendsArgs.Open = isOpen
                ' The exit flag is read from the local log database, so a room the user had left
                ' is still marked as exited when it is reopened. It is cleared again at the
                ' invitation step.
                browserChat.ExtendsArgs.IsExitGroupChat = OMLOGDB.IsExitGroupChat(rm)
                BrowserChatCollection.Add(rm, browserChat)
                isNewChat = True
            End If
            Dim cMaster As ChatMaster
            ' When no web group-chat form exists for the room, a new frmChat is built. With a
            ' target user it is shown as a detail form and forced open; without one it is shown as
            ' a detail screen using the caller's isOpen and isBlink.
            If (Not IBROWSER_WINDOW_VIEW.IsWebGroupChatFormExsits(rm)) Then
                cMaster = New frmChat(roomK, toUserKey, True, False, needAddPresence, isBlink, browserChat.ExtendsArgs.IsPluginGroupChat, browserChat.ExtendsArgs.Name)
                If toUserKey IsNot Nothing Then
                    cMaster.ExtendsArgs.Open = True
                    browserChat.ExtendsArgs.Open = True
                    frmMain.ShowDetailForm(cMaster, True, False)
                Else
                    cMaster.ExtendsArgs.Open = isOpen
                    browserChat.ExtendsArgs.Open = isOpen
                    frmMain.ShowDetailScreen(cMaster, "", "", False, isBlink)
                End If
                frmUsers.ChangeUserSelection(rm, False)
                cMaster.AddControlsHandler(browserChat.ExtendsArgs)
                chatIsLoaded = True
            Else
                ' Reuses the form that already hosts this room and scrolls its active tab to the
                ' bottom.
                cMaster = GetChatForm(rm)
                BrowserHelper.SetActiveTabScrollBottom(cMaster, cMaster.GetExtendsArg())
            End If
            ' The form reference is stored on the entry in both branches, so later calls through
            ' the collection reach the same form.
            browserChat.ChatForm = cMaster
            ' The scroll offset is read before a tab is added and settings are loaded. For a new
            ' chat on an existing form it is written back just before the initial messages load.
            Dim scrollTop As Long = GetActiveTabScrollTop(cMaster)
            ' This case is a new BrowserChat entry whose form already existed, so the room needs
            ' its own tab on that form.
            If (isNewChat AndAlso Not chatIsLoaded) Then
                browserChat.AddTab(isActiveTab)
            End If
            browserChat.LoadSettings()
            If isPluginGroupChat Then
                ' Header fallback order: first a title built from the database, then a title built
                ' from the user's own display name.
                If String.IsNullOrEmpty(chatHeader) Then
                    chatHeader = BrowserHelper.CreateGroupChatTitleFromDB(rm, Nothing)
                    If String.IsNullOrEmpty(chatHeader) Then
                        chatHeader = BrowserHelper.CreateTitle(New String() {ExClient.Client().Displayname}, 4)
                    End If
                End If
                ' Passes the room key and the header to the page's setchatheader script function.
                cMaster.webChat.Document.InvokeScript("setchatheader", New String() {rm, chatHeader})
            End If
            ' Invitations go out on every open that has invitees, not only for new chats. Inviting
            ' also clears the exit flag in the database and in the args, so the room no longer
            ' counts as exited.
            If Not String.IsNullOrEmpty(inviteUsers) Then
                ExtendsGroupChat.InviteUsers(cMaster, browserChat.ExtendsArgs, inviteUsers)
                If (browserChat.ExtendsArgs.IsExitGroupChat) Then
                    OMLOGDB.UpdateGroupChatExit(rm, False)
                    browserChat.ExtendsArgs.IsExitGroupChat = False
                End If
            End If
            ' First-time setup for a room that had no BrowserChat entry before this call.
            If (isNewChat) Then
                ExtendsGroupChat.GroupChatInit(cMaster, browserChat.ExtendsArgs)
                Try
                    If toUserKey IsNot Nothing Then
                        ' The user never invites themself; the comparison uses numeric user ids.
                        ' An invite failure is only logged, so the rest of the setup still runs.
                        If ExClient.Client().UserId <> UserID(toUserKey) Then
                            ExtendsGroupChat.InviteUser(cMaster, browserChat.ExtendsArgs, toUserKey, False)
                        End If
                    End If
                Catch ex As Exception
                    LogData(ex)
                End Try
                ' Only a new tab on an existing form restores the scroll offset and loads initial
                ' messages here; a freshly built form skips both.
                If (Not chatIsLoaded) Then
                    SetActiveTabScrollTop(cMaster, scrollTop)
                    browserChat.LoadInitMessages(isActiveTab)
                End If
                ' Both the tab's args and the form's args are marked loaded before the queued
                ' messages are handed to the form.
                browserChat.ExtendsArgs.IsLoaded = True
                cMaster.ExtendsArgs.IsLoaded = True
                cMaster.ProcessMessageFromQueue(browserChat.ExtendsArgs)
            Else
                ' For an existing chat, the chat panel is expanded in the default view. When an
                ' active tab is requested, the window is activated and focus moves to the send
                ' box.
                If DEFAULTVIEW Then
                    frmMain.ExpandChatPanel()
                End If
                If isActiveTab Then
                    SetActiveChatWindow(rm, False)
                    cMaster.SetSendFocus(True)
                End If
            End If
            Return cMaster
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Reads the scroll offset of the tab named by the form's bare send key. On an exception the
    ''' function returns Long's default, 0.
    ''' </summary>
    Private Function GetActiveTabScrollTop(ByVal cMaster As ChatMaster) As Long
        Try
            Return BrowserHelper.GetActiveTabScrollTop(cMaster, cMaster._sendKey.Bare)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Writes the scroll offset back to the tab named by the form's bare send key. Errors are only
    ''' logged.
    ''' </summary>
    Private Function SetActiveTabScrollTop(ByVal cMaster As ChatMaster, ByVal top As Long)
        Try
            BrowserHelper.SetTabScrollTop(cMaster, cMaster._sendKey.Bare, top)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    'Display Chat Log in ChatBox
    Public Sub DisplayNewChatLog(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.DisplayNewChatLog
        ' Both CHAT_HISTORY and the labels are lower-cased, so the setting matches regardless of
        ' case. An unknown value loads no log but still sets the scroll position and the
        ' context-menu selection.
        Try
            Dim chatHistory = CHAT_HISTORY.ToLower()
            If chatHistory = "Today".ToLower() Then
                ' TodayLogClick is True only for the duration of the TodayLog call.
                xArg.TodayLogClick = True
                cMaster.TodayLog(xArg)
                xArg.TodayLogClick = False
            ElseIf chatHistory = "From Yesterday".ToLower() Then
                ' Only one-to-one chats (neither chat room nor group chat) ask for more messages
                ' when none exist in the range. The 3-day option does the same; the 7-day option
                ' never sets this flag.
                If Not xArg.IsChatRoom AndAlso Not xArg.IsGroupChat Then
                    xArg.IsLoadMoreMessagesIfNotExists = True
                End If
                cMaster.YesterdayLog(xArg)
            ElseIf chatHistory = "Last 3 Days".ToLower() Then
                If Not xArg.IsChatRoom AndAlso Not xArg.IsGroupChat Then
                    xArg.IsLoadMoreMessagesIfNotExists = True
                End If
                cMaster.Last3DaysLog(xArg)
            ElseIf chatHistory = "Last 7 Days".ToLower() Then
                cMaster.Last7DaysLog(xArg)
            End If
            cMaster.SetScrollPosition(xArg)
            cMaster.SelectChatHistoryContextMenu(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


#End Region

    Public Sub ClearWebChat() Implements IChatTabs.ClearWebChat
        IBROWSER_WINDOW_VIEW.ClearWebChat()
    End Sub

    ''' <summary>
    ''' This function is used to get the First Chat Message from DOM
    ''' </summary>
    ''' <param name="cMaster"></param>
    ''' <param name="xArg"></param>
    ''' <returns></returns>
    ''' <remarks>If all older messages are loaded</remarks>
    Public Function GetGalleryFirstMessageDiv(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs) As HtmlElement Implements IChatTabs.GetGalleryFirstMessageDiv
        ' Walks every DIV of the gallery body in document order and returns the first with a
        ' non-empty "un" attribute. It returns Nothing when the body is missing, when no DIV
        ' matches, or after an error.
        Try
            Dim divs As HtmlElementCollection = Nothing
            Dim elementDocument As HtmlElement = ICHAT_TABS.GetGalleryDocumentBody(cMaster, xArg)
            If elementDocument IsNot Nothing Then
                divs = elementDocument.GetElementsByTagName("DIV") 'get the chatboxListMessage
            End If
            If divs IsNot Nothing AndAlso divs.Count > 0 Then
                For i As Integer = 0 To divs.Count - 1
                    If Not divs(i).GetAttribute("un") Is Nothing AndAlso Not String.IsNullOrEmpty(divs(i).GetAttribute("un")) Then
                        Return divs(i)
                    End If
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' This function is used to get the First Chat Message from DOM
    ''' </summary>
    ''' <param name="cMaster"></param>
    ''' <param name="xArg"></param>
    ''' <returns></returns>
    ''' <remarks>If all older messages are loaded</remarks>
    Public Function GetFirstMessageDiv(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs) As HtmlElement Implements IChatTabs.GetFirstMessageDiv
        ' Same scan as the gallery version, but over the main chat document body.
        Try
            Dim divs As HtmlElementCollection = Nothing
            Dim elementDocument As HtmlElement = ICHAT_TABS.GetDocumentBody(cMaster, xArg)
            If elementDocument IsNot Nothing Then
                divs = elementDocument.GetElementsByTagName("DIV") 'get the chatboxListMessage
            End If
            If divs IsNot Nothing AndAlso divs.Count > 0 Then
                For i As Integer = 0 To divs.Count - 1
                    If Not divs(i).GetAttribute("un") Is Nothing AndAlso Not String.IsNullOrEmpty(divs(i).GetAttribute("un")) Then
                        Return divs(i)
                    End If
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Display Date Header, this will create a Date header for the Lastcustom chat message
    ''' If Lastcustom Chat Message days is different from its previous message day then
    '''  a DateTime Header will show like "Mon 20 June yyyy"
    ''' </summary>
    ''' <param name="cKey"></param>
    ''' <param name="sentDate"></param>
    ''' <param name="isEearlierMessage"></param>
    ''' <remarks></remarks>
    Public Sub DisplayDateHeader(ByVal cMaster As ChatMaster, ByVal cKey As String, ByVal sentDate As DateTime, Optional ByVal isEearlierMessage As Boolean = False) Implements IChatTabs.DisplayDateHeader
        ' Does nothing when the browser is disposed or the element cb_{cKey} is missing. A header
        ' is considered when the message predates today, is an earlier (prepended) message, or the
        ' box already has a date header; it is built only if no header for that date exists yet.
        Try
            If cMaster.IsWebBrowserDisposed(True) Then
                Exit Sub
            End If

            Dim firstMessageBox As HtmlElement = cMaster.webChat.Document.GetElementById(String.Format("cb_{0}", cKey))
            Dim header As String
            If firstMessageBox Is Nothing Then
                Exit Sub
            End If
            Dim innerhtml As String = firstMessageBox.InnerHtml
            If (sentDate.Date < Now.Date OrElse isEearlierMessage OrElse cMaster.IsExistsDateHeader(innerhtml)) Then
                If (Not cMaster.IsExistsDateHeader(innerhtml, sentDate)) Then
                    ' Today and yesterday are also checked against their word labels, so a header
                    ' is not built twice under a different label. When the label is present, no
                    ' new header box is built.
                    If (sentDate.Date).Equals(Now.Date) Then
                        'Today
                        If Not cMaster.IsExistsDateHeaderTodayYesterday(innerhtml, "Today") Then
                            header = ICHAT_DESIGN.GetDateHeaderBox(sentDate)
                        End If
                    ElseIf (sentDate.Date).Equals(Date.Today.AddDays(-1).Date) Then
                        'Yesterday
                        If Not cMaster.IsExistsDateHeaderTodayYesterday(innerhtml, "Yesterday") Then
                            header = ICHAT_DESIGN.GetDateHeaderBox(sentDate)
                        End If
                    Else
                        'Anyother date
                        header = ICHAT_DESIGN.GetDateHeaderBox(sentDate)
                    End If

                    ' Earlier messages go above the existing content through InsertHtml; newer
                    ' ones are appended. For example, a message from yesterday with no header for
                    ' that date appends a yesterday header box.
                    If (isEearlierMessage) Then
                        cMaster.InsertHtml(cKey, header)
                    Else
                        cMaster.AppendHtml(cKey, header, "")
                    End If
                End If
            Else
                ' Reached by a message sent today into a box with no date header that is not an
                ' earlier message; the decision is left to CheckForTodayBox.
                cMaster.CheckForTodayBox(cKey, innerhtml)
            End If
        Catch ex As Exception
            LogData("DisplayDateHeader", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Display Date Header, this will create a Date header for the Lastcustom chat message
    ''' If Lastcustom Chat Message days is different from its previous message day then
    '''  a DateTime Header will show like "Mon 20 June yyyy"
    ''' </summary>
    ''' <param name="cKey"></param>
    ''' <param name="sentDate"></param>
    ''' <param name="isEearlierMessage"></param>
    ''' <remarks></remarks>
    Public Sub DisplayGalleryDateHeader(ByVal cMaster As ChatMaster, ByVal cKey As String, ByVal sentDate As DateTime, Optional ByVal isEearlierMessage As Boolean = False) Implements IChatTabs.DisplayGalleryDateHeader
        ' Same rules as DisplayDateHeader, but applied to the element gallery_{cKey} and written
        ' with the gallery insert and append calls.
        Try
            If cMaster.IsWebBrowserDisposed(True) Then
                Exit Sub
            End If

            Dim firstMessageBox As HtmlElement = cMaster.webChat.Document.GetElementById(String.Format("gallery_{0}", cKey))
            Dim header As String
            If firstMessageBox Is Nothing Then
                Exit Sub
            End If
            Dim innerhtml As String = firstMessageBox.InnerHtml
            If (sentDate.Date < Now.Date OrElse isEearlierMessage OrElse cMaster.IsExistsDateHeader(innerhtml)) Then
                If (Not cMaster.IsExistsDateHeader(innerhtml, sentDate)) Then
                    If (sentDate.Date).Equals(Now.Date) Then
                        'Today
                        If Not cMaster.IsExistsDateHeaderTodayYesterday(innerhtml, "Today") Then
                            header = ICHAT_DESIGN.GetDateHeaderBox(sentDate)
                        End If
                    ElseIf (sentDate.Date).Equals(Date.Today.AddDays(-1).Date) Then
                        'Yesterday
                        If Not cMaster.IsExistsDateHeaderTodayYesterday(innerhtml, "Yesterday") Then
                            header = ICHAT_DESIGN.GetDateHeaderBox(sentDate)
                        End If
                    Else
                        'Anyother date
                        header = ICHAT_DESIGN.GetDateHeaderBox(sentDate)
                    End If

                    If (isEearlierMessage) Then
                        cMaster.InsertGalleryHtml(cKey, header)
                    Else
                        cMaster.AppendGalleryHtml(cKey, header, "")
                    End If
                End If
            Else
                cMaster.CheckForTodayBox(cKey, innerhtml)
            End If
        Catch ex As Exception
            LogData("DisplayGalleryDateHeader", ex)
        End Try
    End Sub

    Public Function IsChatFormExsits(ByVal cKey As String) As Boolean Implements IChatTabs.IsChatFormExsits
        Return IBROWSER_WINDOW_VIEW.IsChatFormExsits(cKey)
    End Function

    Public Function IsWebChatFormExsits(ByVal cKey As String) As Boolean Implements IChatTabs.IsWebChatFormExsits
        Return IBROWSER_WINDOW_VIEW.IsWebChatFormExsits(cKey)
    End Function

    Public Function IsGroupChatFormExsits(ByVal cKey As String) As Boolean Implements IChatTabs.IsGroupChatFormExsits
        Return IBROWSER_WINDOW_VIEW.IsGroupChatFormExsits(cKey)
    End Function

    Public Function IsWebGroupChatFormExsits(ByVal cKey As String) As Boolean Implements IChatTabs.IsWebGroupChatFormExsits
        Return IBROWSER_WINDOW_VIEW.IsWebGroupChatFormExsits(cKey)
    End Function

    Public Function GetChatForm(ByVal cKey As String) As ChatMaster Implements IChatTabs.GetChatForm
        Return IBROWSER_WINDOW_VIEW.GetChatForm(cKey)
    End Function

    Public Function GetGroupChatForm(ByVal cKey As String) As ChatMaster Implements IChatTabs.GetGroupChatForm
        Return IBROWSER_WINDOW_VIEW.GetGroupChatForm(cKey)
    End Function

    ''' <summary>
    ''' Returns the form stored under the first key of Util.ChatForms, or Nothing when the
    ''' collection is empty or the lookup throws.
    ''' </summary>
    Private Function GetChatForm() As ChatMaster
        Try
            If Util.ChatForms.Count > 0 Then
                Return Util.ChatForms(Util.ChatForms.Keys(0))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' The result comes only from BrowserChatCollection, looked up by key. It is Nothing when no
    ''' entry exists.
    ''' </summary>
    Public Function GetExtendsArg(ByVal cMaster As ChatMaster, ByVal cKey As String) As ExtendsChatArgs Implements IChatTabs.GetExtendsArg
        Try
            Dim browserChat As BrowserChat = BrowserChatCollection.GetChat(cKey)
            If browserChat IsNot Nothing Then
                Return browserChat.ExtendsArgs
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks up the form through Modcommon, then delegates to the two-argument overload.
    ''' </summary>
    Public Function GetExtendsArg(ByVal cKey As String) As ExtendsChatArgs Implements IChatTabs.GetExtendsArg
        Dim cMaster As ChatMaster = Modcommon.GetChatForm(cKey)
        Return GetExtendsArg(cMaster, cKey)
    End Function

    Public Sub RemoveFormFromCollection(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.RemoveFormFromCollection
        IBROWSER_WINDOW_VIEW.RemoveFormFromCollection(cMaster, xArg)
    End Sub

#Region "Chatmaster functions"

    ''' <summary>
    ''' Queries the page script checkfirstgroupchatuser with the room key and the user's display
    ''' name, then updates the member's status on the page. Group chats stop after that update. For
    ''' other chats, the three branches together start the request timer only when the status is 6,
    ''' the script returned true, and at least one of VOICECALL, VIDEOCALL or xArg.RD is set.
    ''' </summary>
    Public Sub ChatRoomUserStatusChange(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal u As OM.User.UserInfo) Implements IChatTabs.ChatRoomUserStatusChange
        Try
            Dim CheckFirstGroupChatUser As Boolean = False
            CheckFirstGroupChatUser = cMaster.webChat.Document.InvokeScript("checkfirstgroupchatuser", New String() {xArg.Key, ExClient.Client().Displayname})
            'ChangeStatus for UserKey and Resource
            BrowserHelper.ChangeUserStatus(cMaster, u)

            If xArg.IsGroupChat Then
                Return
            End If
            If (u.UserStatus = 6 AndAlso VOICECALL AndAlso CheckFirstGroupChatUser <> False) Then
                'If frmChatRoom is already open than open a VoiceChat window
                cMaster.StartreqCmdTimer(u)
            ElseIf (u.UserStatus = 6 AndAlso VIDEOCALL AndAlso CheckFirstGroupChatUser <> False) Then
                cMaster.StartreqCmdTimer(u)
            ElseIf (u.UserStatus = 6 AndAlso Not xArg.RD Is Nothing) Then
                'If we get the Available status from the User and it is online
                If (CheckFirstGroupChatUser <> False) Then
                    cMaster.StartreqCmdTimer(u)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Invite Clients for a Video call
    ''' </summary>
    ''' <param name="cForm"></param>
    ''' <remarks></remarks>
    Public Sub InviteVideoforGC(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal toUserKey As Jid) Implements IChatTabs.InviteVideoforGC
        ' VideoChatTag tell us who inviting for the VideoChat GC?G or Single S
        Try

            ' One Message instance is reused for up to two sends. Later SetAttribute calls replace
            ' cmd, gkey and K, but an R attribute set by an earlier branch stays on the message
            ' when it is sent again for the RD invite.
            Dim message As New OM.Packet.protocol.client.Message

            ' A voice tag of "G" takes precedence, so only one of the voice invite (cmd 56, RDVC
            ' channel) or the video invite (cmd 55, RDV channel) is sent. Chat rooms additionally
            ' carry chatroom=1.
            If xArg.VoiceChatTag.Equals("G") Then
                message.Type = MessageType.GroupMessage
                message.[To] = toUserKey
                message.SetAttribute("cmd", 56)
                message.SetAttribute("R", "1")
                message.SetAttribute("gkey", xArg.Key)
                message.SetAttribute("K", xArg.RDVC.Jchannel)
                If (xArg.IsChatRoom) Then
                    message.SetAttribute("chatroom", "1")
                End If
                ExClient.Client().Send(message)
            ElseIf xArg.VideoChatTag.Equals("G") Then
                message.Type = MessageType.GroupMessage
                message.[To] = toUserKey
                message.SetAttribute("cmd", 55)
                message.SetAttribute("R", "1")
                message.SetAttribute("gkey", xArg.Key)
                message.SetAttribute("K", xArg.RDV.Jchannel)
                If (xArg.IsChatRoom) Then
                    message.SetAttribute("chatroom", "1")
                End If
                ExClient.Client().Send(message)
            End If
            ' Independently of the voice and video branches, an invite with cmd 54 and D=1 on the
            ' RD channel is sent whenever RD is set.
            If xArg.RD IsNot Nothing Then
                message.Type = MessageType.GroupMessage
                message.[To] = toUserKey
                message.SetAttribute("cmd", 54)
                message.SetAttribute("D", "1")
                message.SetAttribute("gkey", xArg.Key)
                message.SetAttribute("K", xArg.RD.Jchannel)
                If (xArg.IsChatRoom) Then
                    message.SetAttribute("chatroom", "1")
                End If
                ExClient.Client().Send(message)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Process GC Presence"


    ''' <summary>
    ''' Process Presences for GroupChat
    ''' </summary>
    ''' <param name="cForm"></param>
    ''' <param name="xArg"></param>
    ''' <param name="pres"></param>
    ''' <remarks></remarks>
    Public Sub ProcessPresence(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal pres As Presence) Implements IChatTabs.ProcessPresence
        Try
            Dim userName As String
            ' The room comes from the bare sender address and the member name from its resource. A
            ' missing resource becomes an empty string, so the later Equals calls cannot fail on
            ' Nothing.
            Dim roomKey As String = pres.From.Bare
            userName = pres.From.Resource
            If userName Is Nothing Then
                userName = String.Empty
            End If
            ' When the user's own unavailable presence arrives for a plugin group chat, matched by
            ' display name or user key, the room is recorded as exited in the local database.
            If pres.Type = PresenceType.unavailable AndAlso PluginServices.IsPluginGroupChat(roomKey) AndAlso (userName.Equals(ExClient.Client().Displayname) OrElse userName.Equals(ExClient.Client.UserKey)) Then
                OMLOGDB.UpdateGroupChatExit(xArg.Key, True)
            End If
            If xArg Is Nothing Then
                Exit Sub
            End If
            Dim user As OM.User.User
            ' In chat rooms the resource is treated as a numeric user id, and a zero id ends
            ' processing. In other chats it is looked up as a name. When a user is found, the
            ' user's Name replaces the resource, so the page lookups below use that name.
            If (xArg.IsChatRoom) Then
                If UserID(userName) = 0 Then
                    Exit Sub
                End If
                user = UserCollection.GetUser(CInt(userName))
            Else
                user = UserCollection.GetUserByName(userName)
            End If
            If user IsNot Nothing Then
                userName = user.Name
            End If
            ' An index above -1 means the member is already listed on the page. For a known member
            ' whose presence is not unavailable, only the count refresh and the disable-send task
            ' at the end run.
            Dim index As Integer = FindGroupUserIndex(cForm, xArg, userName)

            If index > -1 Then
                If (pres.Type = PresenceType.unavailable) Then
                    'If UnavailabePresence is fired then remove the user from the Groupchat
                    cForm.webChat.Document.InvokeScript("removegroupuser", New String() {xArg.Key, userName})
                    ChangeGroupChatTitle(cForm, xArg)
                    Dim isTypeLeave As Boolean = pres.HasAttribute("leave")
                    ' If the departing member is this user, the chat is flagged as removed by
                    ' others and the web chat is closed, and the method returns without updating
                    ' the count.
                    If userName.Equals(ExClient.Client().Displayname) Then
                        xArg.RemovedByOthers = True
                        If Not isTypeLeave AndAlso Not xArg.IsChatRoom Then
                            ' The actor lookup has its own Try block, so a failure there is logged
                            ' and the chat is still closed.
                            Try
                                If pres.SelectSingleElement("x") IsNot Nothing Then
                                    Dim actorUsername As String = String.Empty 'We are not showing Operator name
                                    If pres.SelectSingleElement("x").SelectSingleElement("item") IsNot Nothing AndAlso pres.SelectSingleElement("x").SelectSingleElement("item").SelectSingleElement("actor") IsNot Nothing Then
                                        Dim actor As OM.Packet.protocol.iq.RoomActor = pres.SelectSingleElement("x").SelectSingleElement("item").SelectSingleElement("actor")
                                        actorUsername = UserCollection.GetUser(UserID(actor.Jid)).Name
                                        If Not String.IsNullOrEmpty(actorUsername) Then
                                            actorUsername = String.Format(" [{0}]", actorUsername)
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                LogData("ProcessPresence1", ex)
                            End Try
                        End If
                        cForm.CloseWebChat(xArg.Key, False, "")
                        Exit Sub
                    End If
                    ' For another member who left, a "left the Chat" line is shown only for
                    ' non-plugin chats and only when the presence has no "leave" attribute. An
                    ' "operator" attribute puts the user's own display name in that line.
                    ExtendsGroupChat.RemoveShortCutCommandUser(cForm, xArg, userName)
                    If Not isTypeLeave Then
                        If pres.HasAttribute("operator") Then
                            userName = ExClient.Client().Displayname
                        End If
                        If Not xArg.IsPluginGroupChat Then
                            cForm.ShowMessageToRightSide(xArg, userName.ToString() & " " & ChangeLanguageForText("left the Chat"), False, #1/1/1900#, "")
                        End If
                    End If
                End If
            Else
                If userName Is Nothing Then
                    userName = String.Empty
                End If
                Dim taskKey As String
                If (pres.Type <> PresenceType.available) Then
                    If pres.Type = PresenceType.unavailable AndAlso Not pres.HasAttribute("todotask2") Then
                        taskKey = String.Format("GCRemoveUsers_{0}", xArg.Key)
                        pres.RemoveAttribute("todotask")
                        pres.SetAttribute("todotask2", "1")
                        ToDoTask.Add(ExClient.Client(), taskKey, pres, False, False, 2)
                    End If
                    Exit Sub
                End If
                ' An available presence from an unlisted member only buffers the name under _lock.
                ' A single interval task per room key is scheduled, so a burst of joins is flushed
                ' in one batch.
                taskKey = String.Format("GCAddUsers_{0}", xArg.Key)
                SyncLock _lock
                    'Add usernames in Collection
                    _groupChatUsers.Add(userName)
                    If Not ToDoIntervalTask.CheckTaskExists(taskKey) Then
                        ToDoIntervalTask.Add(taskKey, AddressOf ToDoProcessGroupChatUsers, 1, New String() {xArg.Key})
                    End If
                End SyncLock
                Exit Sub
            End If

            ' Reached only for a member already listed on the page. It refreshes the member count
            ' and schedules the disable-send check.
            SetTotalUserCountInGroup(cForm, xArg)
            ToDoIntervalTask.Add(String.Format("GCDisableSend_{0}", xArg.Key), AddressOf ToDoGroupChatDisableSend, 1, New String() {xArg.Key})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Merges users to the Group One by One
    ''' </summary>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    Public Sub ToDoProcessGroupChatUsers(ByVal args As String())
        ' Holds the same lock as the buffering code, so no name is added while the buffer is
        ' copied and cleared. If the form or the args for args(0) no longer exist, the names stay
        ' buffered for a later flush.
        Try
            SyncLock _lock
                Dim gKey As String = args(0)
                Dim cMaster As ChatMaster = GetGroupChatForm(gKey)
                Dim xArg As ExtendsChatArgs = GetExtendsArg(gKey)
                If Not cMaster Is Nothing AndAlso Not xArg Is Nothing Then
                    ProcessGroupChatUsers(cMaster, xArg, _groupChatUsers.ToArray)
                    _groupChatUsers.Clear()
                End If
            End SyncLock
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Merges users to the Group One by One
    ''' </summary>
    ''' <param name="aUsers"></param>
    ''' <remarks></remarks>
    Public Sub ProcessGroupChatUsers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal aUsers As String())
        ' Adds only names not already on the page, collects one database row per added name
        ' stamped with the current time, and saves them in one call. The count refresh and the
        ' disable-send task run even when no name was added.
        Try
            Dim dbGroupChatUsers As New List(Of OM.OMDB.DTO.GroupChatUser)
            For Each uName As String In aUsers
                Dim index As Short = FindGroupUserIndex(cForm, xArg, uName)
                'Check if username is already in groupchat collection
                If index <= -1 Then
                    'If UserNot exists in the GChat then
                    AddUserInGroup(cForm, xArg, uName)
                    dbGroupChatUsers.Add(New OM.OMDB.DTO.GroupChatUser With {.GroupChatKey = xArg.Key, .DisplayName = uName, .CreatedDate = Now()})
                End If
            Next
            OMLOGDB.AddGroupChatUser(dbGroupChatUsers)
            SetTotalUserCountInGroup(cForm, xArg)
            ToDoIntervalTask.Add(String.Format("GCDisableSend_{0}", xArg.Key), AddressOf ToDoGroupChatDisableSend, 1, New String() {xArg.Key})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The message body is a semicolon-separated list of names; for example "ann;bob" becomes
    ''' {"ann", "bob"}. A trailing semicolon produces an empty final entry.
    ''' </summary>
    Public Sub ProcessGroupChatUsers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal m As OM.Packet.protocol.client.Message) Implements IChatTabs.ProcessGroupChatUsers
        Try
            ProcessGroupChatUsers(cForm, xArg, m.Body.Split(";"c))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

End Class
