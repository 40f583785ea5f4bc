Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.User

Imports XMPPMessage = OM.Packet.protocol.XElement

Partial Friend NotInheritable Class Actions
    ''' <summary>
    ''' Handles one incoming video call control message. Group chat messages are handled in the
    ''' first block and end there. One-to-one messages fall through to the request, decline, accept
    ''' or end branches, chosen by which attribute the message carries.
    ''' </summary>
    Private Shared Sub Videochat(msg As OM.Packet.protocol.client.Message) 'MSG RESPONDER //'Control of videocall (cmd 55), as Voicechat does for cmd 56
        Try
            Dim from As Jid = CType(msg, XMPPMessage).From
            Dim cf As ChatMaster
            Dim xArg As ExtendsChatArgs
            If msg.Type = OM.Packet.protocol.client.MessageType.groupchat Then
                ' A group message whose resource equals the local display name is this client's
                ' own echo, so it is ignored.
                If from.Resource IsNot Nothing AndAlso from.Resource.Equals(ExClient.Client.Displayname) Then Exit Sub
                Dim gKey As String = from.Bare
                ' Only the exact string "1" in R marks an incoming request. Any other value falls
                ' through to the C or G check.
                If msg.HasAttribute("R") AndAlso msg.GetAttribute("R").Equals("1") Then
                    ' A missing group form is created first, through the chat room path when the
                    ' message has a chatroom attribute, so the lookup below can find it.
                    If Not ICHAT_TABS.IsGroupChatFormExsits(gKey) Then
                        If msg.HasAttribute("chatroom") Then
                            ChatRoom.CreateChatRoomForm(ExClient.Client, msg, False)
                        Else
                            ICHAT_TABS.OpenGroupChat(from.BareJid, UserCollection.GetUserByName(from.Resource).JKey)
                        End If
                    End If
                    cf = ICHAT_TABS.GetGroupChatForm(gKey)
                    cf.ShowVideoVoiceRequest(ICHAT_TABS.GetExtendsArg(gKey), "video", msg.GetAttribute("K"), msg, from.Resource)
                ElseIf msg.HasAttribute("C") OrElse msg.HasAttribute("G") Then
                    cf = ICHAT_TABS.GetGroupChatForm(gKey)
                    xArg = ICHAT_TABS.GetExtendsArg(gKey)
                    If cf Is Nothing OrElse xArg Is Nothing Then Exit Sub
                    ' With an RDV session present, only a message carrying N closes it. Without
                    ' one, a ringing request (tag "R") is silenced and its panel hidden, then N
                    ' closes the group video, or else the buttons are toggled to "E".
                    If xArg.RDV IsNot Nothing Then
                        If msg.HasAttribute("N") Then cf.CloseRD(xArg, CALLTYPE.VideoChat, , , False)
                    Else
                        If xArg.VideoChatTag.Equals("R") Then CALLREQUEST = False : cf.StopRinging() : cf.HideVoiceVideoRequestPanel(xArg)
                        If msg.HasAttribute("N") Then cf.CloseVideochatinGC(xArg) Else cf.Togglevideobuttons(xArg, xArg.VideoChatTag, "E")
                    End If
                End If
                Exit Sub
            End If
            If msg.HasAttribute("gkey") Then Exit Sub ' answers to a group call: the group's channel carries the call
            Dim key As String = from.Bare
            ' For a one-to-one request, the chat window is opened if needed, the request is shown
            ' and the window state is updated. Exit Sub keeps the A and C checks from running on
            ' the same message.
            If msg.HasAttribute("R") AndAlso msg.GetAttribute("R").Equals("1") Then
                If ICHAT_TABS.IsChatFormExsits(key) Then
                    cf = ICHAT_TABS.GetChatForm(key)
                Else
                    cf = ICHAT_TABS.OpenChatWindow(UserCollection.GetUser(UserID(key)), msg, , , , , , , False)
                End If
                xArg = ICHAT_TABS.GetExtendsArg(key)
                cf.ShowVideoVoiceRequest(xArg, "video", msg.GetAttribute("K"), msg)
                cf.ChangeChatWindowState(xArg)
                Exit Sub
            End If
            ' Replies and hang-ups need an existing chat form and its args, and the message is
            ' dropped without them.
            If Not ICHAT_TABS.IsChatFormExsits(key) Then Exit Sub
            cf = ICHAT_TABS.GetChatForm(key)
            xArg = ICHAT_TABS.GetExtendsArg(key)
            If xArg Is Nothing Then Exit Sub
            If msg.HasAttribute("A") AndAlso msg.GetAttribute("A").Equals("0") Then
                ' the called side declined: the caller's session ends and both chats get the missed call line
                CALLREQUEST = False
                cf.StopRinging()
                cf.StopVoiceRequestTimer()
                cf.CloseRD(xArg, CALLTYPE.VideoChat)
                cf.HideVoiceVideoRequestPanel(xArg)
                ' The name comes from the user looked up by the bare recipient address of the
                ' message.
                cf.SendVoiceVideocallMessage(False, UserCollection.GetUser(UserID(CType(CType(msg, XMPPMessage).To, Jid).Bare)).Name, , key)
            ElseIf msg.HasAttribute("A") AndAlso msg.GetAttribute("A").Equals("1") Then
                ' the called side accepted: the caller's session (made with the request) is now the call
                If Not CALLREQUEST AndAlso String.IsNullOrEmpty(xArg.VideoChatTag) Then Exit Sub
                CALLREQUEST = False
                ' The start time, the VIDEOCALL flag and VOICECALL_KEY (this chat's key) are
                ' recorded only once the other side accepts.
                xArg.CallStartTime = Now.ToLocalTime
                VIDEOCALL = True
                VOICECALL_KEY = key
                cf.StopRinging()
                cf.StopVoiceRequestTimer()
                cf.ChangeVideochatImage(xArg, "G")
                cf.RDPopupInPopupView(xArg)
            ElseIf msg.HasAttribute("C") Then
                ' the other side ended the call or withdrew the request
                Dim inCall As Boolean = xArg.VideoChatTag.Equals("G")
                cf.CloseRD(xArg, CALLTYPE.VideoChat)
                cf.StopVoiceRequestTimer()
                cf.ChangeVideochatImage(xArg, "")
                ' inCall was read before CloseRD and ChangeVideochatImage ran, so it reflects the
                ' tag as it was when the message arrived.
                If inCall Then cf.SendVoiceVideocallMessage(True, UserCollection.GetUser(UserID(CType(CType(msg, XMPPMessage).To, Jid).Bare)).Name, , key)
                cf.HideRequestcall(xArg)
                cf.CloseSystemTrayCallalert()
                VIDEOCALL = False
            End If
        Catch ex As Exception
            ' Exceptions are logged under "Videochat" and not rethrown, so a malformed message
            ' ends handling silently.
            OM.Common.Func.LogData("Videochat", ex)
        End Try
    End Sub
End Class
