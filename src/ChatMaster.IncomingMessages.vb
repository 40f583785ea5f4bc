Imports System.Web.UI
Imports OM
Imports OM.Common
Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel
Imports OM.Definition
Imports OM.Packet
Imports OM.User
Imports OM.Plugin
Partial Public Class ChatMaster
    Inherits Details


    ''' <summary>
    ''' Maps the user's status to a bitmap for WinForms use: Online, Mobile and Offline each get
    ''' their own image, and every other status value falls to the idle image. If reading the status
    ''' throws, for example on a null user, the exception is swallowed and the function returns
    ''' Nothing.
    ''' </summary>
    Public Function GetStatusImage(ByVal guser As LUser) As Image
        Try
            If guser.UserStatus = User.UserStatus.Online Then
                Return My.Resources.user_online_new
            ElseIf guser.UserStatus = User.UserStatus.Mobile Then
                ' The mobile image comes from Modcommon rather than from a fixed resource, so the
                ' choice between mobile variants is made there.
                Return Modcommon.GetMobileStatusImage()
            ElseIf guser.UserStatus = User.UserStatus.Offline Then
                Return My.Resources.useroffline1
            Else
                Return My.Resources.useridle3
            End If
        Catch ex As Exception : End Try
    End Function

    ''' <summary>
    ''' This is the HTML counterpart of GetStatusImage. It returns a source path that the chat web
    ''' view can use in markup, built by embedding the same resources under a fixed file name. On an
    ''' exception it returns Nothing.
    ''' </summary>
    Public Function GetStatusImagePath(ByVal guser As LUser) As String
        Try
            If guser.UserStatus = User.UserStatus.Online Then
                Return HtmlHelper.EmbedImageToSourcePath(My.Resources.user_online_new, "useronline1.png")
            ElseIf guser.UserStatus = User.UserStatus.Mobile Then
                ' The DISPLAY_MOBILE_STATUS_ONLINE setting picks between the online-looking and
                ' offline-looking mobile icon. GetStatusImage delegates this same choice to
                ' GetMobileStatusImage.
                If Modcommon.DISPLAY_MOBILE_STATUS_ONLINE Then
                    Return HtmlHelper.EmbedImageToSourcePath(My.Resources.mobile2, "mobile2.png")
                Else
                    Return HtmlHelper.EmbedImageToSourcePath(My.Resources.mobile_offline2, "mobile_offline2.png")
                End If
            ElseIf guser.UserStatus = User.UserStatus.Offline Then
                Return HtmlHelper.EmbedImageToSourcePath(My.Resources.useroffline1, "useroffline1.png")
            Else
                Return HtmlHelper.EmbedImageToSourcePath(My.Resources.useridle3, "useridle3.png")
            End If
        Catch ex As Exception : End Try
    End Function

    ''' <summary>
    ''' Forwards to the tab manager so the member list of a room or group tab can be updated. Note
    ''' that ICHAT_TABS takes the chat arguments before the user.
    ''' </summary>
    Public Sub ChatRoomUserStatusChange(ByVal u As UserInfo, xArg As ExtendsChatArgs)
        ICHAT_TABS.ChatRoomUserStatusChange(Me, xArg, u)
    End Sub

    ''' <summary>
    ''' Routes a presence change to the chat it affects. Rooms and groups update their member list,
    ''' while single chats update the tab and resynchronise the send key with the partner. A
    ''' disposed form only detaches its control handlers, and any exception is logged rather than
    ''' raised.
    ''' </summary>
    Public Sub OnUserStatusChange(ByVal u As UserInfo)
        Try
            If Not Me.IsDisposed Then
                ' Without chat arguments there is nothing to update, so the method returns early.
                Dim xArg As ExtendsChatArgs = GetExtendsArg()
                If xArg Is Nothing Then Exit Sub
                If xArg.IsChatRoom OrElse xArg.IsGroupChat Then 'change the status in chatroom
                    ChatRoomUserStatusChange(u, xArg)
                    ' When a member goes offline, any tray call alert is closed. The pending
                    ' request panel is hidden only when the person who went offline is the one who
                    ' sent the request (Vsender).
                    If u.UserStatus = User.UserStatus.Offline Then
                        CloseSystemTrayCallalert()
                        If xArg.reqPanel Then
                            If u.Name.Equals(xArg.Vsender) Then
                                HideRequestcall(xArg)
                            End If
                        End If
                    End If
                Else
                    ICHAT_TABS.ChangeChatTabStatus(Me, xArg, u)
                    If xArg.ToUser IsNot Nothing Then
                        ' Only a change for this chat's partner affects the title-bar state and
                        ' the send keys. A change for any other user only touched the tab status
                        ' above.
                        If u.Key.Equals(xArg.ToUser.Key) Then 'change user status in title bar
                            ' Keys are compared as strings. SendKey is overwritten with the
                            ' partner's current JKey whenever they differ, so later sends go to
                            ' the address the partner now uses.
                            If Not xArg.SendKey.ToString.Equals(xArg.ToUser.JKey.ToString) Then
                                xArg.SendKey = xArg.ToUser.JKey
                            End If
                            ' The form-level _sendKey is refreshed the same way, but only when it
                            ' still points to the same user id as the partner. A key for a
                            ' different user is left alone.
                            If UserID(_sendKey) = xArg.ToUser.UserId Then 'code added to redeem _sendkey error
                                If Not _sendKey.ToString.Equals(xArg.ToUser.JKey.ToString) Then
                                    _sendKey = xArg.ToUser.JKey
                                End If
                            End If
                            If u.UserStatus = User.UserStatus.Offline Then
                                CloseSystemTrayCallalert()
                                If xArg.reqPanel Then
                                    If u.Name.Equals(xArg.Vsender) Then
                                        HideRequestcall(xArg)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Else
                ' A disposed form cannot be updated, so only its control handlers are removed.
                RemoveControlsHandler(Nothing)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a contact signing off. If the contact is this chat's partner, pending call requests
    ''' are cancelled and any active session is closed; then the room member list or the single-chat
    ''' tab is updated.
    ''' </summary>
    Public Sub OnUserSignOff(ByVal u As UserInfo)
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Exit Sub
            ' This inner Try runs the call cleanup on its own. Exit Try skips it for a null user
            ' or a chat with no partner, and any exception in it is swallowed so that the status
            ' update below still runs.
            Try
                If u Is Nothing OrElse xArg.ToUser Is Nothing Then Exit Try
                If u.UserId.Equals(xArg.ToUser.UserId) Then 'cancel the call req when user signed out
                    ' A voice request is cancelled only while one is in progress (CALLREQUEST) and
                    ' while it is still in the "R" (request) state. That is the case when the
                    ' request panel is shown or when the local user sent it.
                    If CALLREQUEST AndAlso (xArg.reqPanel OrElse xArg.Vsender.Equals(ExClient.Client().Displayname)) Then
                        If xArg.VoiceChatTag.Equals("R") Then 'Cancel Voice requests if in request state
                            CancelVideoVoiceRequest(xArg, "voice", xArg.Vsender)
                        End If
                    End If
                    ' Video requests are cancelled only when the request panel is showing and the
                    ' video tag is "R".
                    If CALLREQUEST AndAlso xArg.reqPanel AndAlso xArg.VideoChatTag.Equals("R") Then 'Cancel video requests if in request state. no other control is possible
                        CancelVideoVoiceRequest(xArg, "video", xArg.Vsender)
                    End If
                    ' Tag "G" marks an active voice chat. The voice chat is cancelled, closed with
                    ' type "V", and the global VOICECALL flag is cleared. Exit Sub then skips the
                    ' tab-status update below for this sign-off.
                    If xArg.VoiceChatTag.Equals("G") Then 'close voice if it active and user signed out
                        CancelVoiceChatcmd(xArg)
                        CloseRD(xArg, "V", "", False, False)
                        VOICECALL = False
                        Exit Sub
                    Else
                        ' When no voice call is active, CloseRD is called with an empty type.
                        CloseRD(xArg, "", "", False, False)
                    End If
                End If
            Catch : End Try
            If xArg.IsChatRoom Then 'change the status in chatroom
                ChatRoomUserStatusChange(u, xArg)
            Else 'change the status in singlechat
                ' A single chat with no partner has no tab to update, so the method returns.
                If xArg.ToUser Is Nothing Then Exit Sub
                If u.Key.Equals(xArg.ToUser.Key) Then
                    ' A sealed conversation is toggled when its partner signs off, before the tab
                    ' shows the new status.
                    If xArg.IsSeal Then
                        ToggleSeal(xArg, True)
                    End If
                    ICHAT_TABS.ChangeChatTabStatus(Me, xArg, u)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Swaps the tab's network icon for this user. Failures are only logged.
    ''' </summary>
    Public Sub OnNetworkIDChange(ByVal u As UserInfo)
        Try
            ICHAT_TABS.ChangeNetworkIcon(Me, u)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Tears down the form using its own chat arguments. The state is cleared, the form is removed
    ''' from the tab collection when it has a key, and CloseChat runs. Dispose(True) runs even when
    ''' no chat arguments exist.
    ''' </summary>
    Private Sub ClearForm()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg IsNot Nothing Then
                ClearAll(xArg)
                If xArg.Key IsNot Nothing Then
                    ICHAT_TABS.RemoveFormFromCollection(Me, xArg)
                End If
                CloseChat(xArg)
            End If
            Dispose(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This overload takes the chat arguments directly and closes the form with Close() instead of
    ''' CloseChat. Dispose(True) is still called afterwards.
    ''' </summary>
    Private Sub ClearForm(xArg As ExtendsChatArgs)
        Try
            ClearAll(xArg)
            If xArg.Key IsNot Nothing Then
                ICHAT_TABS.RemoveFormFromCollection(Me, xArg)
            End If
            Close()
            Dispose(True)
        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub


    ''' <summary>
    ''' Entry point for a chat message aimed at this form. Messages that arrive before the chat view
    ''' has loaded are queued with AddMessage; otherwise they are rendered and processed at once. A
    ''' disposed form is cleared instead.
    ''' </summary>
    Public Sub ProcessMessage(ByVal msg As protocol.client.Message, Optional ByVal chatKey As String = "", Optional xArg As ExtendsChatArgs = Nothing)
        Try
            If Me.IsDisposed Then
                ClearForm()
                Exit Sub
            End If
            Dim formLoaded As Boolean = Me._loaded
            ' Callers may pass only a chat key. The arguments are then looked up in ICHAT_TABS,
            ' and their IsLoaded flag takes precedence over the form's _loaded field.
            If xArg Is Nothing AndAlso Not String.IsNullOrEmpty(chatKey) Then
                xArg = ICHAT_TABS.GetExtendsArg(chatKey)
            End If
            If xArg IsNot Nothing Then
                formLoaded = xArg.IsLoaded
            End If
            If Not formLoaded Then
                ' Queuing happens under _lock, so messages added while the view is not ready are
                ' kept separate from other users of that lock.
                SyncLock _lock
                    If Not formLoaded Then
                        AddMessage(xArg, msg)
                        Exit Sub
                    End If
                End SyncLock
            End If
            AddAndProcessMessage(xArg, msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Converts the emoji in msg.Body to codes, writing the result back into the message object
    ''' itself. The tab is then alerted with the changed message, so the caller's msg is altered
    ''' too.
    ''' </summary>
    Public Sub ChangeEmojiMsgToCodeIntab(xArg As ExtendsChatArgs, msg As protocol.client.Message, Optional isFile As Boolean = False)
        Try
            msg.Body = ReplaceEmojiToCode(msg.Body)
            ICHAT_TABS.AlertNewMessage(Me, xArg, msg, xArg.Key, isFile)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    'This function process the delivery acknowledgement and seen time
    Public Sub ProcessNewMessage(ByVal msg As protocol.client.Message)
        Try
            ' The message is resolved to its chat key, and that key is used to find the chat
            ' arguments. Everything below works on this xArg.
            Dim msgTypeDetails As MessageTypeDetails = Actions.GetMessageTypeDetails(msg)
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(msgTypeDetails.Key)
            Dim isTask As Boolean = msg.HasAttribute("task")
            ' Messages with a body are chat text. Messages without one carry seal flags, delivery
            ' or read events, subject changes, or chat states.
            If msg.Body IsNot Nothing Then
                If msg.Type = protocol.client.MessageType.chat OrElse msg.Type = protocol.client.MessageType.normal Then
                    ' A chat message whose bare sender is the local user's own key, and which is
                    ' not a task, is shown as outgoing. Such messages come from the user's other
                    ' sessions.
                    If msg.From.Bare.ToString = ExClient.Client().UserKey AndAlso Not isTask Then
                        OutgoingMessage(xArg, msg, True)
                        Exit Sub
                    End If
                End If
                IncomingMessage(xArg, msg, True, False)
                ' The message has already been rendered at this point. The checks below only
                ' decide whether the chat window should be brought to attention.
                If Actions.CheckEscapeMessage(msg.Body) Then Exit Sub
                Dim fromNotify As Boolean = Actions.IsAPINotify(msg)
                Dim isalert As Boolean = Actions.IsAPIAlert(msg)
                If msg.HasAttribute("call") AndAlso msg.HasAttribute("canceller") Then
                    If msg.GetAttribute("canceller") = ExClient.Client().UserKey Then
                        Exit Sub
                    End If
                End If
                ' API notifications raise the window only when they are alerts and the chat is a
                ' notification chat. Other messages raise it when the chat is a notification chat
                ' or when the body mentions the user's display name, compared case-insensitively.
                If fromNotify Then
                    'Do not change chat window for the api notifications
                    If Not isalert OrElse Not xArg.IsNotification Then
                        Exit Sub
                    End If
                Else
                    If Not xArg.IsNotification AndAlso Not Modcommon.Contains(msg.Body, ExClient.Client().Displayname, StringComparison.OrdinalIgnoreCase) Then
                        Exit Sub
                    End If
                End If
                Dim changeChatwindow As Boolean = True

                ' In group chats, the window is left alone for messages the user sent themselves.
                ' That is detected by bare key or by nickname (the resource). Delayed messages
                ' carrying a "delay" element are treated the same way.
                Select Case xArg.MessageType
                    Case protocol.client.MessageType.groupchat
                        Dim vFrom As String = String.Empty
                        If msg.From IsNot Nothing Then
                            vFrom = msg.From.Resource
                            If msg.From.Bare = ExClient.Client().UserKey Then
                                changeChatwindow = False
                            End If
                        End If
                        If vFrom Is Nothing Then vFrom = String.Empty
                        If vFrom.Equals(ExClient.Client().Displayname) Then
                            changeChatwindow = False
                        End If
                        If changeChatwindow AndAlso msg.SelectSingleElement("delay") IsNot Nothing Then
                            changeChatwindow = False
                        End If
                End Select
                ' The window state changes only while the client is active.
                If ExClient.Client().IsActive Then
                    If changeChatwindow Then
                        ChangeChatWindowState(xArg, msg)
                    End If
                End If
            Else
                If msg.HasAttribute("se") Then
                    ' A "se" attribute of "1" seals the chat, and any other value unseals it. The
                    ' last argument tells SetSeal whether the sender is the local user.
                    SetSeal(xArg, msg.GetAttribute("se").Equals("1"), UserID(msg.From).Equals(ExClient.Client().UserId))
                ElseIf msg.SelectSingleElement(GetType(protocol.x.[Event])) IsNot Nothing Then
                    Dim ev As protocol.x.[Event] = CType(msg.SelectSingleElement(GetType(protocol.x.[Event])), protocol.x.[Event])
                    Dim mtable As String = msg.GetAttribute("mtable")
                    ' The event kinds are checked in a fixed order, and only the first flag that
                    ' is set is handled.
                    If ev.Offline Then
                        SetNondeliveredMessage(xArg, ev.Id)
                    ElseIf ev.ServerDelivered Then
                        SetServerDeliveredMessage(xArg, ev.Id, mtable)
                    ElseIf ev.Delivered Then
                        Dim requingDeliveredUpdate As Boolean
                        ' A delivery event sent from the user's own id marks the update as
                        ' requeued. It is dropped unless it is also addressed to the user's own
                        ' id.
                        If msg.From IsNot Nothing AndAlso msg.From.User = ExClient.Client().UserId Then
                            requingDeliveredUpdate = True
                            If msg.[To].User <> ExClient.Client().UserId Then
                                Exit Sub
                            End If
                        End If
                        ' Event ids can come in batches separated by commas, for example "m1,m2"
                        ' gives two ids that are marked delivered together.
                        Dim ids() As String = ev.Id.Split(","c)
                        SetDeliveredMessage(xArg, ids, mtable, requingDeliveredUpdate)
                    ElseIf ev.Acknowledge Then
                        Dim fromUser As String = String.Empty
                        ' The acknowledging person is taken from the room nickname in rooms and
                        ' groups. In single chats it is the stored name of the sender's user id,
                        ' and it stays empty when that user is unknown.
                        If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                            fromUser = msg.From.Resource
                        ElseIf msg.From IsNot Nothing Then
                            Dim senderUser As LUser = UserCollection.GetUser(UserID(msg.From))
                            If senderUser IsNot Nothing Then
                                fromUser = senderUser.Name
                            End If
                        End If
                        SetAcknowledgementMessage(xArg, ev.Id, mtable, msg.HasAttribute("otr"), fromUser, False)
                        If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                            ' A user's own acknowledgement requests stop here. Only requests from
                            ' others bring the window to attention and, in tab view, alert the
                            ' tab.
                            If fromUser = ExClient.Client().Displayname Then Exit Sub
                        Else
                            If msg.From.User = ExClient.Client().UserId Then Exit Sub
                        End If
                        ChangeChatWindowState(xArg, msg)
                        If DEFAULTVIEW Then
                            ChangeEmojiMsgToCodeIntab(xArg, msg, False)
                        End If
                    ElseIf ev.Acknowledged Then
                        Dim ids() As String = ev.Id.Split(","c)
                        If ev.Acknowledged Then
                            ' The defaults "s-active" and "ack-s-status" describe a message the
                            ' local user sent. The branches below change them to the receiver-side
                            ' styles when someone else sent the message.
                            Dim AckdUser As String = String.Empty
                            Dim changeCursor As Boolean = True
                            Dim ackstatus As String = "s-active"
                            Dim ack_s_status As String = "ack-s-status"
                            Dim ackBtn As String = String.Empty
                            Dim sender As String = String.Empty
                            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                                AckdUser = msg.From.Resource
                                sender = AckdUser
                                ' The acknowledging member is stored for this message before
                                ' IsSenderMessage is consulted with the id and sender.
                                Actions.UpdateGroupAcknowledgedUsers(xArg.Key, ev.Id, msg.From.Resource, mtable)
                                IsSenderMessage(ev.Id, sender)
                                ' When the local user is the one acknowledging, the group's unread
                                ' count for these ids is updated, the acknowledge button is
                                ' hidden, and the acknowledgement record is updated.
                                If AckdUser = ExClient.Client().Displayname Then
                                    Actions.UpdateGroupUnreadMessage(xArg.Key, ids, mtable)
                                    webChat.Document.InvokeScript("hideacknowledgementbutton", New String() {ev.Id})
                                    MessageAcknowledgement.UpdateAcknowledgement(Me, xArg, ev.Id, mtable, True)
                                    If sender <> ExClient.Client().Displayname Then
                                        If String.IsNullOrEmpty(sender) Then
                                            sender = AckdUser
                                        End If
                                        changeCursor = False
                                        ack_s_status = String.Empty
                                        ackstatus = "r-inactive"
                                    End If
                                Else
                                    ' When another member acknowledges a message the local user
                                    ' did not send, the status becomes "r-inactive" and the
                                    ' acknowledge button markup is rebuilt for the row.
                                    If sender <> ExClient.Client().Displayname Then
                                        changeCursor = False
                                        ack_s_status = String.Empty
                                        ackstatus = "r-inactive"
                                        ackBtn = ICHAT_DESIGN.GetAckButton(xArg, ev.Id, mtable)
                                    End If
                                End If
                            Else
                                ' In single chats, the acknowledger is always recorded as the
                                ' partner's name. The sender is the partner when the event came
                                ' from the local user's id, and the local user otherwise.
                                If xArg.ToUser IsNot Nothing Then
                                    AckdUser = xArg.ToUser.Name
                                    If UserID(msg.From) = ExClient.Client().UserId Then
                                        sender = AckdUser
                                    Else
                                        sender = ExClient.Client().Displayname
                                    End If
                                End If
                                ' "r-active" marks a message received from the partner, as opposed
                                ' to one the local user sent.
                                If sender <> ExClient.Client().Displayname Then
                                    ackstatus = "r-active"
                                    ack_s_status = String.Empty
                                End If
                                Actions.UpdateUnreadMessage(UserID(xArg.Key), ids, mtable, True, True)
                                Actions.UpdateSingleChatAcknowledgedUser(UserID(xArg.Key), ev.Id, AckdUser, mtable)
                                ' When the event came from the local user's own id, the
                                ' acknowledge button is hidden and the record is updated in this
                                ' window.
                                If msg.From.User = ExClient.Client().UserId Then
                                    webChat.Document.InvokeScript("hideacknowledgementbutton", New String() {ev.Id})
                                    MessageAcknowledgement.UpdateAcknowledgement(Me, xArg, ev.Id, mtable, True)
                                End If
                            End If
                            ' The status row is inserted first, and the page scripts then switch
                            ' the state from "s-inactive" to "s-active" and add the acknowledger
                            ' with the current local time.
                            InsertAckStatus(xArg, ackstatus, ev.Id, mtable, ack_s_status, ackBtn, sender)
                            webChat.Document.InvokeScript("updateacknowledgement", New String() {ev.Id, "s-inactive", "s-active"})
                            webChat.Document.InvokeScript("addackuser", New String() {ev.Id, AckdUser, ToShortDateTimeFormat(Now)})
                            If Not changeCursor Then Exit Sub
                        End If
                    ElseIf ev.Displayed Then
                        Dim sessionid As String = msg.GetAttribute("sessionid")
                        ' Read receipts that carry this client's own session id are ignored,
                        ' because this session already shows them as read.
                        If Not String.IsNullOrEmpty(sessionid) AndAlso sessionid = ExClient.Client().SessionID Then Exit Sub
                        Dim ids() As String = ev.Id.Split(","c)
                        ' Unread counts and seen markers are updated, and the orange highlight in
                        ' the recent list is cleared for this chat.
                        UpdateUnreadMessage(xArg, mtable)
                        SetSeenMessage(xArg, ids, mtable, False, "")
                        frmUsers.ClearRecentTabOrangecolor(xArg.Key, xArg.IsGroupChat, xArg.IsChatRoom)
                        ' In tab view, a background tab is set back to its inactive colour. This
                        ' happens for group chats, and for single chats only when the receipt came
                        ' from the local user's own id.
                        If DEFAULTVIEW AndAlso ICHAT_TABS.IsTabExists() AndAlso ICHAT_TABS.GetActiveChatKey() <> xArg.Key Then
                            If (xArg.MessageType = protocol.client.MessageType.chat AndAlso UserID(msg.From) = ExClient.Client().UserId) OrElse xArg.MessageType = protocol.client.MessageType.groupchat Then
                                ICHAT_TABS.ChangeToInActiveTabColor(xArg.Key)
                            End If
                        End If

                        ' Clearing the chat from the unread collection also refreshes the taskbar
                        ' title count, when it tracked this chat in tab view.
                        If UnreadMessageCollection.CheckUserExists(xArg.Key) Then
                            UnreadMessageCollection.Remove(xArg.Key)
                            If DEFAULTVIEW AndAlso TitlebarChatCount.CheckUserExists(xArg.Key) Then
                                TitlebarChatCount.ReplaceUser(xArg.Key)
                                frmMain.ChangeTitleInTaskBar(False)
                            End If
                        End If
                    End If
                ElseIf msg.Subject IsNot Nothing Then
                    SetGroupChatTitle(xArg, msg)
                Else
                    ' Chat-state messages show a typing status. Single chats use the partner's
                    ' name and skip states that come from the local user's own id; group chats use
                    ' the nickname and skip the local user's own nickname.
                    Dim vFrom As String = String.Empty
                    Select Case msg.Type
                        Case protocol.client.MessageType.chat, protocol.client.MessageType.normal
                            If UserID(msg.From) = ExClient.Client().UserId Then
                                Exit Sub
                            Else
                                vFrom = xArg.ToUser.Name
                                BeginInvokeUpdateUnreadMessage()
                            End If
                        Case protocol.client.MessageType.groupchat
                            vFrom = msg.From.Resource
                            If vFrom = ExClient.Client().Displayname Then
                                Exit Sub
                            End If
                    End Select
                    If Not String.IsNullOrEmpty(vFrom) Then
                        If vFrom.Equals(ExClient.Client().Displayname) Then
                            Exit Sub
                        Else
                            ' In tab view, the status is shown only when this chat's tab is the
                            ' active one.
                            If Not DEFAULTVIEW OrElse ICHAT_TABS.GetActiveChatKey() = xArg.Key Then
                                ShowChatStatus(xArg, vFrom, msg.Type)
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies a title sent by a plugin or API to a group chat. The title is written to the form,
    ''' its label and the tab. The subject is added to the page once and logged, and the attached
    ''' photo becomes the chat image. A message without a "Title" tag changes nothing.
    ''' </summary>
    Public Sub SetGroupChatTitle(xArg As ExtendsChatArgs, msg As protocol.client.Message)
        Try
            If msg.GetTag("Title") Is Nothing Then
                Exit Sub
            End If
            Dim pluginid As String = msg.GetAttribute("pluginid")
            ' The image file name comes from the pluginid attribute. For example, pluginid "abc"
            ' gives "abc.png" in TEMP_PATH.
            Dim imagename As String = String.Format("{0}.png", pluginid)
            Dim temppath As String = String.Empty
            Text = msg.GetTag("Title")
            lblTitle.Text = Text
            xArg.IsAPIGroupChat = True
            If Not msg.Subject Is Nothing AndAlso Not String.IsNullOrEmpty(msg.Subject) Then
                ' The subject block has the element id "subject_{key}", so a subject already on
                ' the page is not inserted again. In that case the method also returns before the
                ' photo and tab updates below.
                If webChat.Document.Body.Document.GetElementById(String.Format("subject_{0}", xArg.Key)) IsNot Nothing Then
                    Exit Sub
                End If
                ' The subject is HTML-encoded before it goes into the markup. Newlines then become
                ' line breaks and URLs are converted.
                Dim vhtml As String = String.Format("<div id='subject_{1}' class='subject'>{0}</div>", System.Net.WebUtility.HtmlEncode(msg.Subject), xArg.Key)
                vhtml = StringHelper.ReplaceNewlineToBR(vhtml)
                vhtml = Pathing.ConvertUrl(vhtml)
                InsertHtml(xArg.Key, vhtml)
                Dim vDate As Date = Now
                ' When a "dt" attribute is present, it is read as a UTC time and converted to
                ' local time for the log entry. Otherwise the current time is used.
                If msg.HasAttribute("dt") Then
                    vDate = StringHelper.UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime
                End If
                Actions.SaveLog(vDate, "", xArg.Key, msg.Subject, msg.Id, xArg.IsChatRoom, "", False, False, "", "", imagename, "", True, False, True, False, False, "", False, False, False, "")
            End If

            If msg.SelectSingleElement(GetType(protocol.iq.Photo)) IsNot Nothing Then
                Application.DoEvents()
                Dim photo As protocol.iq.Photo = CType(msg.SelectSingleElement(GetType(protocol.iq.Photo)), protocol.iq.Photo)
                temppath = IO.Path.Combine(TEMP_PATH, IO.Path.GetFileName(imagename))
                ' Any earlier file with the same name is deleted before the photo is saved as PNG,
                ' and the saved file then replaces the image in the recent list.
                DeleteFile(temppath)
                photo.Image.Save(temppath, Imaging.ImageFormat.Png)
                frmUsers.ChangeImageInRecentTab(xArg.Key, temppath)
            End If

            If DEFAULTVIEW Then
                ICHAT_TABS.ChangeTabTitleAndImage(xArg.Key, Text, temppath)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function GetTextFormat(Optional content As String = "", Optional wantDefaultFontCheck As Boolean = True) As String
        Dim Result As String = String.Empty
        Dim txtformat As String = String.Empty
        Dim vcolor As String = "Segoe UI|"
        Dim vfontsize As String = "14|"
        Dim vBold As String = String.Empty
        Dim vUnderline As String = String.Empty
        Dim vItalic As String = String.Empty
        Dim vForecolor As String = "black|"

        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Exit Try
            ' Styling is read only when there is text to send or formatting is enabled for this
            ' chat. Otherwise the Else returns the empty string.
            If (txtSend.Text.Equals("") = False) OrElse xArg.ChatFormat Then
                vcolor = txtSend.Font.Name
                vfontsize = txtSend.Font.Size
                If txtSend.Font.Bold Then
                    vBold = "B"
                End If
                If txtSend.Font.Italic Then
                    vItalic = txtformat & "I"
                End If
                If txtSend.Font.Underline Then
                    vUnderline = "U"
                End If
                If COMPACT_CHAT_VIEW = True Then
                    ' Only the compact view carries the textbox colour, as lowercase hex; for
                    ' example RGB(255,0,0) gives "#ff0000". Other views always send "#000000".
                    vForecolor = String.Format("#{0:x2}{1:x2}{2:x2}", txtSend.ForeColor.R, txtSend.ForeColor.G, txtSend.ForeColor.B)
                Else
                    vForecolor = "#000000"
                End If
                ' Example: bold 14pt Segoe UI in a non-compact view gives "Segoe UI|14|#000000|B".
                ' Without any flags it would end in "|", and that trailing pipe is removed below.
                txtformat = vcolor & "|" & vfontsize & "|" & vForecolor & "|" & vBold & vItalic & vUnderline
                If wantDefaultFontCheck AndAlso IsDefaultFontStyle(txtformat) Then
                    txtformat = String.Empty
                End If

                If Not String.IsNullOrEmpty(txtformat) AndAlso txtformat.EndsWith("|") Then
                    txtformat = Mid(txtformat, 1, txtformat.Length - 1)
                End If
                ' Right-to-left content rebuilds the string with an "R" flag added. This also
                ' happens when the default-style check had emptied the string, so RTL text always
                ' carries full styling.
                If IsRTL(content, False) Then
                    txtformat = vcolor & "|" & vfontsize & "|" & vForecolor & "|" & vBold & vItalic & vUnderline & "R"
                End If
                Return txtformat
            Else
                Return txtformat
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Runs the main window's "emounicode" page script on the text. The original text is kept when
    ''' the script returns nothing or the page has no document, and also when the call throws.
    ''' </summary>
    Public Function ReplaceEmojiSymbolTounicode(ByVal htm As String) As String
        Dim tempMsg As String = htm
        Try
            If frmMain.WBrowser.Document IsNot Nothing Then
                htm = frmMain.WBrowser.Document.InvokeScript("emounicode", New String() {htm})
                If String.IsNullOrEmpty(htm) Then
                    htm = tempMsg
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return htm
    End Function
    ''' <summary>
    ''' Reverse of the conversion above, using the "getemojicode" script. Empty input returns an
    ''' empty string at once, and an empty script result falls back to the original text.
    ''' </summary>
    Public Function ReplaceEmojiToCode(ByVal htm As String) As String
        Dim tempMsg As String = htm
        Try
            If String.IsNullOrEmpty(tempMsg) Then Return String.Empty
            If frmMain.WBrowser.Document IsNot Nothing Then
                htm = frmMain.WBrowser.Document.InvokeScript("getemojicode", New String() {htm})
                If String.IsNullOrEmpty(htm) Then
                    htm = tempMsg
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return htm
    End Function
    ''' <summary>
    ''' Sends chat text from the textbox or from content. Replies either go through the drop-file
    ''' path or are wrapped as JSON with an "rid" attribute. When the server is unreachable or the
    ''' client is a peer, chat room messages are also echoed locally.
    ''' </summary>
    Public Sub Send(Optional content As String = "", Optional replyID As String = "", Optional isTableMessage As Boolean = False)
        Try
            txtSend.ClearUndo()
            CheckNewMessageExists()
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            Dim msg As New protocol.client.Message
            msg.Type = xArg.MessageType
            ' With no explicit content, the textbox text is used. Before Windows 10, emoji codes
            ' are turned into Unicode characters before sending.
            If content.Equals("") Then
                content = txtSend.Text
                If IS_WINDOWS_10 = False Then
                    content = StringHelper.ReplaceEmojiCodeToUniCode(content)
                End If
            End If
            msg.Body = content

            If Not String.IsNullOrEmpty(replyID) Then
                ' Reply id "3", together with a selected reply control, sends that control's file
                ' with the text as its caption. The textbox is cleared and no chat message is
                ' sent.
                If _replyControl IsNot Nothing AndAlso replyID = "3" Then 'Reply of images send by emotion/drop files only
                    txtSend.Text = String.Empty
                    SendDropFile(_replyControl.FileFullPath, content)
                    Exit Sub
                End If
                msg.SetAttribute("rid", replyID) 'current version reply
                msg.Body = GetReplyJsonMessage(content)
            End If

            ' Empty content is checked after the reply handling, so an empty drop-file reply still
            ' goes out. In all other cases nothing is sent.
            If String.IsNullOrEmpty(content) Then Exit Sub

            Send(msg, isTableMessage)

            If frmMain.GetServerDisconnect OrElse ExClient.Client().IsPeerClient Then
                If xArg.IsChatRoom Then
                    ' Swap exchanges the To and From addresses, so the sent copy renders in the
                    ' room as an incoming message. Without this echo, the room would not show the
                    ' user's own message while there is no server to return it.
                    msg.Swap()
                    IncomingMessage(xArg, msg, False, False)
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Sends a "BUZZ!" message with the attribute buzz="1". It is gated by the global ENABLE_BUZZ
    ''' setting and by this chat's _SendBuzz flag, and StartSendBuzzTimer runs after each buzz is
    ''' sent.
    ''' </summary>
    Public Sub SendBuzzMessage()


        Try
            If Not ENABLE_BUZZ Then Exit Sub
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg._SendBuzz Then
                CheckNewMessageExists()
                Dim msg As New protocol.client.Message
                msg.Type = xArg.MessageType
                msg.Body = "BUZZ!"
                msg.SetAttribute("buzz", "1")
                Send(msg, False)
                StartSendBuzzTimer()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
