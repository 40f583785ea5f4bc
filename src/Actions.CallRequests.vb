Imports System.Web
Imports System.Text.RegularExpressions
Imports TortaTro.Modcommon

Imports OM
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Common
Imports OM.User
Imports OM.Client
Imports OM.Plugin

Imports System.Configuration

Imports XMPPMessage = OM.Packet.protocol.XElement

Partial Friend NotInheritable Class Actions
    ''' <summary>
    ''' Handles incoming XMPP voice-call control messages by finding the chat window they belong to
    ''' and driving its call UI and voice connection. Groupchat messages are keyed by the room's
    ''' bare JID. Chat messages either carry a gkey attribute, which makes them group-call traffic
    ''' sent one-to-one, or belong to a one-to-one call keyed by the sender's bare JID. Each section
    ''' gets the form and its ExtendsChatArgs from ICHAT_TABS, opening the form first where needed,
    ''' then updates the request panel, ringing, icons and the RDVC RemoteDesktop connection while
    ''' reading and writing the shared CALLREQUEST, VOICECALL and VOICECALL_KEY flags. Attributes
    ''' are tested one after another, so one message can trigger several sections unless an Exit Sub
    ''' stops it, and a failure inside a section is logged before the next section runs.
    ''' </summary>
    Private Shared Sub Voicechat(msg As client.Message) 'MSG RESPONDER //'Control of voicecall
        ' The outer handler catches anything the inner Try blocks do not cover, such as the
        ' request-opening steps, and logs it under the same "Voicechat" tag.
        Try
            '/* Step 1:     Dim Message Variables
            Dim gmsg As New client.Message
            ' nextmsg and gmsg are declared but never read in this method.
            Dim nextmsg As XMPPMessage
            Dim gKey As String
            Dim uKEY As Integer
            ' chatGroupForm serves group and chat-room windows, while cf serves one-to-one chat
            ' windows; each section sets only the one it needs.
            Dim chatGroupForm As ChatMaster
            Dim cf As frmChat
            ' recexargs is the per-conversation state from ICHAT_TABS.GetExtendsArg: the call tag,
            ' the requester list, the RDV/RDVC connections and the panel flags.
            Dim recexargs As ExtendsChatArgs

            '/* Step 2:     Message General/Recieved Handler
            Select Case msg.Type
                ' In a group message the sender's nickname is the resource of From, and the room
                ' is its bare part.
                Case OM.Packet.protocol.client.MessageType.groupchat
                    '/* Step 3:     Dim Group Message Variables
                    gKey = CType(msg, XMPPMessage).From.Bare
                    '/* Step 4:     If Message is from Own So Skip
                    If CType(msg, XMPPMessage).From.Resource IsNot Nothing Then
                        ' A groupchat message whose resource equals this client's display name was
                        ' sent by this client, so it must not raise a request or close this
                        ' client's own call.
                        If CType(msg, XMPPMessage).From.Resource.Equals(ExClient.Client.Displayname) Then
                            ' Exit Sub leaves the whole method, so none of the R, C or G sections
                            ' run for this client's own messages.
                            Exit Sub
                        End If
                    End If
                    '/* Step 5:     Message Voicechat Open Key Request
                    If msg.HasAttribute("R") Then
                        ' Only R equal to "1" opens a request. Any other R value skips this step
                        ' and falls through to the C and G checks.
                        If msg.GetAttribute("R").Equals("1") Then
                            ' When no group form exists yet, one is built first. The chatroom
                            ' attribute chooses the chat-room factory, and otherwise a group chat
                            ' is opened with the sender as its peer.
                            If ICHAT_TABS.IsGroupChatFormExsits(gKey) = False Then
                                If msg.HasAttribute("chatroom") Then
                                    ' CreateChatRoomForm does not return the form, so it is
                                    ' fetched from ICHAT_TABS by the same room key right after.
                                    ChatRoom.CreateChatRoomForm(ExClient.Client, msg, False)
                                    chatGroupForm = ICHAT_TABS.GetGroupChatForm(gKey)
                                    recexargs = ICHAT_TABS.GetExtendsArg(gKey)
                                Else
                                    ' The sender's nickname is looked up as a user name to get
                                    ' their JID for OpenGroupChat.
                                    Dim userjid As Jid = UserCollection.GetUserByName(CType(msg, XMPPMessage).From.Resource).JKey
                                    chatGroupForm = ICHAT_TABS.OpenGroupChat(CType(msg, XMPPMessage).From.BareJid, userjid)
                                    recexargs = ICHAT_TABS.GetExtendsArg(gKey)
                                End If
                                ' The K attribute and the sender's nickname are passed on so the
                                ' request panel can show who is calling and which key to join.
                                chatGroupForm.ShowVideoVoiceRequest(recexargs, "voice", msg.GetAttribute("K"), msg, CType(msg, XMPPMessage).From.Resource)
                            Else
                                ' An existing form only needs its state fetched before the same
                                ' request panel is shown.
                                chatGroupForm = ICHAT_TABS.GetGroupChatForm(gKey)
                                recexargs = ICHAT_TABS.GetExtendsArg(gKey)
                                chatGroupForm.ShowVideoVoiceRequest(recexargs, "voice", msg.GetAttribute("K"), msg, CType(msg, XMPPMessage).From.Resource)
                            End If
                        End If
                    End If
                    '/* Step 6:     Message Close Existing Voicechat Key Request (Handles Multiple sessions)
                    Try
                        ' The C section ends with Exit Sub, so a message that has both C and G
                        ' never reaches the G section below.
                        If msg.HasAttribute("C") Then
                            ' The form and args are fetched again here because the R step may not
                            ' have run or may have taken another branch.
                            chatGroupForm = ICHAT_TABS.GetGroupChatForm(gKey)
                            recexargs = ICHAT_TABS.GetExtendsArg(gKey)
                            ' N closes the voice session of this conversation through CloseRD with
                            ' the "V" kind.
                            If msg.HasAttribute("N") Then
                                chatGroupForm.CloseRD(recexargs, "V", , , False)
                            End If
                            ' F carries a text that is shown to the user together with the
                            ' sender's nickname.
                            If msg.HasAttribute("F") Then
                                MessageBox.Show(msg.GetAttribute("F") + " for " + CType(msg, XMPPMessage).From.Resource)
                            End If
                            ' The call UI is reset only when no voice connection is live and no
                            ' requester is still waiting. While either holds, the panel and
                            ' ringing must stay for the others.
                            If recexargs.RDVC Is Nothing AndAlso recexargs.CallRequsers.Count = 0 Then
                                ' Clearing the shared flag matters for the chat-path checks below,
                                ' which refuse new requests or accepts while CALLREQUEST is True.
                                CALLREQUEST = False
                                chatGroupForm.StopRinging()
                                chatGroupForm.ClearCallingMessage(recexargs)
                                recexargs.reqPanel = False
                                recexargs.VoiceChatTag = ""
                                chatGroupForm.ToggleVoipNotification(recexargs, False)
                                chatGroupForm.reqPanel.Visible = False
                                chatGroupForm.ChangeVoicechatImage(recexargs, "", False)

                            End If
                            ' Leaves after a close so that later sections cannot reopen or
                            ' re-toggle UI for the same message.
                            Exit Sub
                        End If
                    Catch ex As Exception
                        ' Errors here are logged and handling goes on to the G section. Exit Sub
                        ' is not reached if the failure came before it.
                        OM.Common.Func.LogData("Voicechat", ex)
                    End Try
                    '/* Step 7:     Message Close Existing Voicechat
                    Try
                        ' G asks to close an existing voice chat in this group.
                        If msg.HasAttribute("G") Then
                            chatGroupForm = ICHAT_TABS.GetGroupChatForm(gKey)
                            recexargs = ICHAT_TABS.GetExtendsArg(gKey)
                            '/* Step 8:     If No Remote Desktop
                            If recexargs IsNot Nothing Then
                                ' If a voice connection object RDV exists, it is closed through
                                ' CloseRD. Otherwise only the UI is adjusted: N closes the group
                                ' voice chat view, and without N the video buttons are toggled
                                ' using the current VoiceChatTag.
                                If recexargs.RDV IsNot Nothing Then
                                    chatGroupForm.CloseRD(recexargs, "V", , , False)
                                Else
                                    If msg.HasAttribute("N") Then
                                        chatGroupForm.CloseVoicechatinGC(recexargs)
                                    Else
                                        chatGroupForm.Togglevideobuttons(recexargs, recexargs.VoiceChatTag, "V")
                                    End If
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        OM.Common.Func.LogData("Voicechat", ex)
                    End Try
                    '/* Step 13:     //End Of Message GC

                Case OM.Packet.protocol.client.MessageType.chat
                    '/* Step 8:     Message An Group Invite Acception
                    If msg.HasAttribute("gkey") Then
                        ' One-to-one messages with gkey are group calls relayed to this user
                        ' directly, so every step below keys on gkey rather than on the sender.
                        Try
                            If msg.HasAttribute("R") Then
                                If msg.GetAttribute("R").Equals("1") Then
                                    gKey = msg.GetAttribute("gkey")
                                    ' The inviting user's id must be read before the next line
                                    ' replaces From with the group JID, because it is needed later
                                    ' for the caller's name.
                                    uKEY = UserID(CType(CType(msg, XMPPMessage).From, Jid))
                                    ' After this, msg names the group as its sender when it is
                                    ' handed to CreateChatRoomForm and ShowVideoVoiceRequest.
                                    CType(msg, XMPPMessage).From = New Jid(msg.GetAttribute("gkey"))
                                    ' Taking Bare of the rebuilt Jid normalises the key, so a gkey
                                    ' that carries a resource still matches the form registered
                                    ' under the bare group JID.
                                    gKey = CType(msg, XMPPMessage).From.Bare
                                    If ICHAT_TABS.IsGroupChatFormExsits(gKey) = False Then
                                        '/* Step 14:    Open Group If Not Existing
                                        If msg.HasAttribute("chatroom") Then
                                            ChatRoom.CreateChatRoomForm(ExClient.Client, msg, False)
                                            chatGroupForm = ICHAT_TABS.GetGroupChatForm(gKey)
                                            recexargs = ICHAT_TABS.GetExtendsArg(gKey)
                                        Else
                                            ToDoTask.DoTask(gKey)
                                            chatGroupForm = ICHAT_TABS.GetGroupChatForm(gKey)
                                            recexargs = ICHAT_TABS.GetExtendsArg(gKey)
                                        End If
                                        ' The caller is named from the user id saved before From
                                        ' was rewritten.
                                        chatGroupForm.ShowVideoVoiceRequest(recexargs, "voice", msg.GetAttribute("K"), msg, UserCollection.GetUser(uKEY).Name)
                                    Else
                                        '/* Step 15:    Get Group User If Exists And Show Remote Desktop Requests
                                        chatGroupForm = ICHAT_TABS.GetGroupChatForm(gKey)
                                        recexargs = ICHAT_TABS.GetExtendsArg(gKey)
                                        ' An existing group ignores the request if any call
                                        ' request is already pending or this group already has a
                                        ' voice chat tag. A busy call is not interrupted by a
                                        ' second ring.
                                        If CALLREQUEST OrElse recexargs.VoiceChatTag.Equals("") = False Then
                                            Exit Sub
                                        End If
                                        chatGroupForm.ShowVideoVoiceRequest(recexargs, "voice", msg.GetAttribute("K"), msg, UserCollection.GetUser(uKEY).Name)
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            ' A failure while opening is logged, and the G, C and A checks below
                            ' still run.
                            OM.Common.Func.LogData("Voicechat", ex)
                        End Try

                        '/* Step 16:     Close Existing Voicechat
                        Try
                            ' G closes the group voice chat. It follows the groupchat G section
                            ' but clears the voice icon instead of toggling video buttons.
                            If msg.HasAttribute("G") Then
                                ' gKey is read from the attribute again because the R branch above
                                ' may not have run.
                                gKey = msg.GetAttribute("gkey")
                                chatGroupForm = ICHAT_TABS.GetGroupChatForm(gKey)
                                recexargs = ICHAT_TABS.GetExtendsArg(gKey)
                                If recexargs IsNot Nothing Then
                                    If recexargs.RDV IsNot Nothing Then
                                        chatGroupForm.CloseRD(recexargs, "V", , , False)
                                    Else
                                        If msg.HasAttribute("N") Then
                                            chatGroupForm.CloseVoicechatinGC(recexargs)
                                        Else
                                            chatGroupForm.ChangeVoicechatImage(recexargs, "", False)
                                        End If
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            OM.Common.Func.LogData("Voicechat", ex)
                        End Try

                        ' C ends a pending or live group call from this side. CloseRD and the
                        ' request timer are handled without the requester-count check used in the
                        ' groupchat path.
                        Try
                            If msg.HasAttribute("C") Then
                                gKey = msg.GetAttribute("gkey")
                                chatGroupForm = ICHAT_TABS.GetGroupChatForm(gKey)
                                recexargs = ICHAT_TABS.GetExtendsArg(gKey)
                                chatGroupForm.CloseRD(recexargs, "V", , , False)
                                chatGroupForm.StopVoiceRequestTimer()
                                If msg.HasAttribute("F") Then
                                    ' The F text is shown with the name of the user resolved from
                                    ' the message's From.
                                    MessageBox.Show(msg.GetAttribute("F") + " For " + UserCollection.GetUser(UserID(CType(CType(msg, XMPPMessage).From, Jid))).Name)
                                End If
                            End If
                        Catch ex As Exception
                            OM.Common.Func.LogData("Voicechat", ex)
                        End Try
                        '/* Step 18:     Message Invited Decline
                        If msg.HasAttribute("A") Then
                            ' A equal to "0" is the decline branch, and "1" is the accept branch.
                            ' Any other value does nothing.
                            If msg.GetAttribute("A").Equals("0") Then
                                gKey = msg.GetAttribute("gkey")
                                chatGroupForm = ICHAT_TABS.GetGroupChatForm(gKey)
                                recexargs = ICHAT_TABS.GetExtendsArg(gKey)
                                ' A call message with False is sent back on the group's behalf,
                                ' using the recipient's name and the group's bare JID.
                                chatGroupForm.SendVoiceVideocallMessage(False, UserCollection.GetUser(UserID(CType(CType(msg, XMPPMessage).To, Jid))).Name, , CType(msg, XMPPMessage).From.Bare)
                                ' The decliner is removed from the outstanding requester list by
                                ' their user name.
                                recexargs.CallRequsers.Remove(UserCollection.GetUser(Modcommon.UserID(CType(CType(msg, XMPPMessage).From, Jid))).Name)
                                ' The UI resets only after the last requester answers. With two
                                ' invitees, the first decline leaves Count at 1 and keeps ringing,
                                ' and the second drops it to 0 and greys the icon.
                                If recexargs.RDVC Is Nothing AndAlso recexargs.CallRequsers.Count = 0 Then
                                    Modcommon.CALLREQUEST = False
                                    chatGroupForm.StopRinging()
                                    chatGroupForm.StopVoiceRequestTimer()
                                    chatGroupForm.ChangeVoicechatImage(recexargs, "", False)
                                    ' GreyIconCmd marks the decliner's voice icon using their user
                                    ' id.
                                    chatGroupForm.GreyIconCmd(recexargs, UserID(CType(CType(msg, XMPPMessage).From, Jid)), "voice")
                                End If
                            ElseIf msg.GetAttribute("A").Equals("1") Then
                                '/* Step 19:     Message Invited Accepted
                                CALLREQUEST = False
                                ' Acceptance clears the pending request globally before the group
                                ' state is looked up.
                                gKey = msg.GetAttribute("gkey")
                                chatGroupForm = ICHAT_TABS.GetGroupChatForm(gKey)
                                recexargs = ICHAT_TABS.GetExtendsArg(gKey)
                                ' VOICECALL and VOICECALL_KEY record which conversation holds the
                                ' active call for the rest of the application.
                                VOICECALL = True
                                VOICECALL_KEY = gKey
                                ' CallStartTime is set on each accept, so the recorded time is
                                ' that of the latest accept.
                                recexargs.CallStartTime = Now.ToLocalTime
                                chatGroupForm.StopVoiceRequestTimer()
                                chatGroupForm.ChangeVoicechatImage(recexargs, "G")
                                chatGroupForm.AddMuteMicIcon(recexargs, True)
                                ' Only the first accept in a group creates and connects RDVC.
                                ' Later accepts from other members reuse the live connection and
                                ' only refresh icons and the start time.
                                If recexargs.RDVC Is Nothing Then
                                    chatGroupForm.StopRinging()
                                    recexargs.RDVC = New OM.RD.RemoteDesktop
                                    Dim chatroom As Boolean = False
                                    ' The chatroom flag is True for both group chats and chat
                                    ' rooms. ConnectToServer receives it as a plain Boolean.
                                    If recexargs.IsGroupChat OrElse recexargs.IsChatRoom Then
                                        chatroom = True
                                    End If
                                    ' The connection uses the shared SSL setting, the server IP of
                                    ' the current XMPP connection, this client's display name, the
                                    ' accepting user's name and the K attribute, plus a check of
                                    ' the server's version.
                                    recexargs.RDVC.ConnectToServer(IS_SSL_VOIP_SERVER, CType(ExClient.Client, XMPPConnection).ServerIP, True, ExClient.Client.Displayname, UserCollection.GetUser(UserID(CType(CType(msg, XMPPMessage).From, Jid).Bare)).Name, msg.GetAttribute("K"), False, , True, , chatroom, 0, , Is_Above_1_9_22_Server())
                                    ' After connecting, the form is registered with the new
                                    ' connection held in recexargs and the call view is shown in
                                    ' its popup.
                                    chatGroupForm.ADDRDVChandler(recexargs)
                                    chatGroupForm.RDPopupInPopupView(recexargs)
                                End If
                            End If
                        End If
                    Else
                        '/* Step 21:     Message Request Existing Voicechat Open
                        Try
                            ' G without gkey closes the voice session of the one-to-one window for
                            ' the sender.
                            If msg.HasAttribute("G") Then
                                Dim key As String = CType(msg, XMPPMessage).From.Bare
                                If ICHAT_TABS.IsChatFormExsits(key) Then
                                    cf = ICHAT_TABS.GetChatForm(key)
                                End If
                                ' The args are fetched by the sender's key even when no chat
                                ' window exists for that key.
                                recexargs = ICHAT_TABS.GetExtendsArg(key)
                                cf.CloseRD(recexargs, "V")
                            End If
                        Catch ex As Exception
                            OM.Common.Func.LogData("Voicechat", ex)
                        End Try
                        '/* Step 22:     Message Request Open Voicechat
                        If msg.HasAttribute("R") Then
                            ' A request from a contact opens their chat window if needed, so an
                            ' incoming call always has a window to show its panel in.
                            If msg.GetAttribute("R").Equals("1") Then
                                '/* Step 23:     //Message Open Voicechat Window If User Not Existing
                                Dim key As String = CType(msg, XMPPMessage).From.Bare
                                If ICHAT_TABS.IsChatFormExsits(key) = False Then
                                    ' OpenChatWindow receives the user found by the sender's bare
                                    ' JID and the message itself.
                                    cf = ICHAT_TABS.OpenChatWindow(UserCollection.GetUser(UserID(CType(CType(msg, XMPPMessage).From, Jid).Bare)), msg, , , , , , , False)
                                    recexargs = ICHAT_TABS.GetExtendsArg(key)
                                    cf.ShowVideoVoiceRequest(recexargs, "voice", msg.GetAttribute("K"), msg)
                                Else
                                    '/* Step 24:     Message Show Voicechat Requests
                                    cf = ICHAT_TABS.GetChatForm(key)
                                    recexargs = ICHAT_TABS.GetExtendsArg(key)
                                    cf.ShowVideoVoiceRequest(recexargs, "voice", msg.GetAttribute("K"), msg)
                                    ' In an already open window, ChangeChatWindowState is also
                                    ' called after the request is shown.
                                    cf.ChangeChatWindowState(recexargs)
                                End If
                            End If
                        End If

                        '/* Step 25:     Message Accepted/Declined Request
                        If msg.HasAttribute("A") Then
                            ' The decline branch has two cases: the sender's window exists, or it
                            ' does not while a request is pending.
                            If msg.GetAttribute("A").Equals("0") Then
                                Dim key As String = CType(msg, XMPPMessage).From.Bare
                                If ICHAT_TABS.IsChatFormExsits(key) Then
                                    cf = ICHAT_TABS.GetChatForm(key)
                                End If
                                ' With no window for the sender but a pending request, the window
                                ' recorded in CALLREQUEST_KEY is cleaned up instead. A decline can
                                ' therefore still clear the request panel when it arrives from a
                                ' JID whose window was never opened.
                                If cf Is Nothing AndAlso CALLREQUEST = True Then
                                    cf = ICHAT_TABS.GetChatForm(CALLREQUEST_KEY)
                                    recexargs = ICHAT_TABS.GetExtendsArg(CALLREQUEST_KEY)
                                    cf.ChangeVoicechatImage(recexargs, "")
                                    cf.HideVoiceVideoRequestPanel(recexargs)
                                Else
                                    '/* Message Declined Voicecall
                                    recexargs = ICHAT_TABS.GetExtendsArg(key)
                                    ' With no args or no window, there is nothing to close, and
                                    ' leaving here also skips StopVoiceRequestTimer.
                                    If recexargs Is Nothing OrElse cf Is Nothing Then Exit Sub
                                    cf.CloseRD(recexargs, "V")
                                    cf.ChangeVoicechatImage(recexargs, "")
                                    cf.HideVoiceVideoRequestPanel(recexargs)
                                    ' A call message with False is sent back to the decliner,
                                    ' using the recipient's name from To and the contact key.
                                    cf.SendVoiceVideocallMessage(False, UserCollection.GetUser(UserID(CType(CType(msg, XMPPMessage).To, Jid).Bare)).Name, , key)
                                End If
                                ' The request timer stops in both decline cases. It runs after
                                ' either one, on whichever window cf now holds.
                                cf.StopVoiceRequestTimer()
                            ElseIf msg.GetAttribute("A").Equals("1") Then
                                '/* Message Accepted Voicecall
                                Dim key As String = CType(msg, XMPPMessage).From.Bare
                                If ICHAT_TABS.IsChatFormExsits(key) Then
                                    cf = ICHAT_TABS.GetChatForm(key)
                                End If
                                recexargs = ICHAT_TABS.GetExtendsArg(key)
                                If recexargs Is Nothing OrElse cf Is Nothing Then Exit Sub
                                ' An accept is acted on only if a request is pending or this
                                ' conversation has a non-empty VoiceChatTag. An accept with
                                ' neither is dropped.
                                If CALLREQUEST = False Then
                                    If recexargs.VoiceChatTag Is Nothing OrElse recexargs.VoiceChatTag = "" Then
                                        Exit Sub
                                    End If
                                End If
                                CALLREQUEST = False
                                recexargs.CallStartTime = Now.ToLocalTime
                                VOICECALL = True
                                VOICECALL_KEY = key
                                ' If the window is currently aimed at this contact, the voice icon
                                ' is switched. Otherwise only the tag is set to "G" so the state
                                ' is kept for that contact.
                                If cf._sendKey.Bare.Equals(key) Then
                                    cf.ChangeVoicechatImage(recexargs, "G")
                                Else
                                    recexargs.VoiceChatTag = "G"
                                End If
                                cf.StopRinging()
                                cf.StopVoiceRequestTimer()
                                ' Unlike the group path, a new RDVC is created on every one-to-one
                                ' accept, and the handler is added before the connection starts.
                                recexargs.RDVC = New OM.RD.RemoteDesktop
                                cf.ADDRDVChandler(recexargs)
                                Dim chatroom As Boolean = False
                                If recexargs.IsGroupChat OrElse recexargs.IsChatRoom Then
                                    chatroom = True
                                End If
                                ' This uses the same arguments as the group connect. The chatroom
                                ' flag is False unless these args belong to a group or chat room.
                                recexargs.RDVC.ConnectToServer(IS_SSL_VOIP_SERVER, CType(ExClient.Client, XMPPConnection).ServerIP, True, ExClient.Client.Displayname, UserCollection.GetUser(UserID(CType(CType(msg, XMPPMessage).From, Jid).Bare)).Name, msg.GetAttribute("K"), False, , True, , chatroom, 0, , Is_Above_1_9_22_Server())
                                cf.RDPopupInPopupView(recexargs)

                            End If
                        End If

                        '/* Step 26:     Message An Close Request
                        If msg.HasAttribute("C") Then
                            ' C closes a one-to-one call, whether it was still ringing or already
                            ' live.
                            Dim key As String = CType(msg, XMPPMessage).From.Bare
                            If ICHAT_TABS.IsChatFormExsits(key) Then
                                cf = ICHAT_TABS.GetChatForm(key)
                            End If
                            recexargs = ICHAT_TABS.GetExtendsArg(key)
                            ' Leaves when the conversation has no state. cf is used below whenever
                            ' state exists.
                            If recexargs Is Nothing Then Exit Sub
                            Dim voicerequestgroup As Boolean = False
                            ' The tag is read into a local before the closing calls, so the choice
                            ' to notify the peer depends on the tag as it was when the close
                            ' arrived.
                            If recexargs.VoiceChatTag.Equals("G") Then
                                voicerequestgroup = True
                            End If
                            cf.CloseRD(recexargs, "V")
                            cf.StopVoiceRequestTimer()
                            cf.ChangeVoicechatImage(recexargs, "")
                            If voicerequestgroup = True Then
                                ' Only a call that was tagged "G" sends a call message with True
                                ' back to the contact.
                                cf.SendVoiceVideocallMessage(True, UserCollection.GetUser(UserID(CType(CType(msg, XMPPMessage).To, Jid).Bare)).Name, , key)
                            End If
                            cf.HideRequestcall(recexargs)
                            cf.CloseSystemTrayCallalert()
                            ' VOICECALL is cleared after every one-to-one close, but VOICECALL_KEY
                            ' keeps its last value.
                            VOICECALL = False
                            If msg.HasAttribute("F") Then
                                ' The F text is shown with the sender's user name.
                                MessageBox.Show(msg.GetAttribute("F") + " For " + UserCollection.GetUser(UserID(CType(CType(msg, XMPPMessage).From, Jid).Bare)).Name)
                            End If
                        End If

                    End If
                    '/* Step 27:     //End Of Message Chat

            End Select
            '/* Step 28:     //End Of Message General
        Catch ex As Exception
            ' Anything not caught by an inner block ends the handling for this message and is
            ' logged.
            OM.Common.Func.LogData("Voicechat", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Handles remote desktop control messages in the same way as the voice handler: groupchat
    ''' messages are keyed by the room, chat messages with D are group invites relayed one-to-one,
    ''' and other chat messages control one-to-one sessions. Opening creates an OM.RD.RemoteDesktop
    ''' in the conversation's RD slot, or in RDB when RD is already taken, registers it with the
    ''' form, and connects it. Closing goes through CloseRD with the "RD" kind.
    ''' </summary>
    Private Shared Sub RemoteDesktop(msg As client.Message) 'MSG RESPONDER //'Control of remote desktop 
        Try
            '/* Step 1:     Dim Msg Variables
            Dim gKey As String
            ' gUserID holds the inviting user's id, captured before the invite's From is
            ' rewritten.
            Dim gUserID As Integer
            Dim chatGroupForm As ChatMaster
            Dim remotexargs As ExtendsChatArgs
            Dim nextmsg As XMPPMessage
            Dim cf As frmChat

            '/* Step 2:     If CodecSetting Attribute Exists Set Codec Setting
            If msg.HasAttribute("codecsettings") Then
                ' The codec setting is stored globally before the type check, so every message
                ' carrying the attribute updates it, even if its type matches neither case below.
                OM.Common.Modcommon.VOICE_CODEC_SETTINGS = msg.GetAttribute("codecsettings")
            End If

            '/* Step 3:     Message General/Recieved Handler
            Select Case msg.Type
                ' Groupchat messages are keyed by the room's bare JID, and the sender's nickname
                ' is the resource.
                Case OM.Packet.protocol.client.MessageType.groupchat 'group chat messages

                    '/* Step 4:     Message If Message Is From Own Skip
                    If CType(msg, XMPPMessage).From.Resource IsNot Nothing AndAlso CType(msg, XMPPMessage).From.Resource.Equals(ExClient.Client.Displayname) Then
                        ' Messages echoed back from this client's own nickname are ignored, as in
                        ' the voice handler.
                        Exit Sub
                    End If
                    '/* Step 5:     Message Open RD Response
                    If msg.HasAttribute("R") Then
                        '/* Step 6:      Message Open RD 
                        If msg.GetAttribute("R").Equals("1") Then
                            '/* Step 7:      //Message Open RD Window  If Group not existing
                            gKey = CType(msg, XMPPMessage).From.Bare
                            ' A missing group form is created first. chatroom chooses the
                            ' chat-room factory, and otherwise the group chat is opened with True
                            ' as the third argument.
                            If ICHAT_TABS.IsGroupChatFormExsits(gKey) = False Then
                                If msg.HasAttribute("chatroom") Then
                                    ChatRoom.CreateChatRoomForm(ExClient.Client, msg, False)
                                    chatGroupForm = ICHAT_TABS.GetGroupChatForm(gKey)
                                    remotexargs = ICHAT_TABS.GetExtendsArg(CType(msg, XMPPMessage).From.Bare)
                                Else
                                    ' The sender's nickname is looked up as a user name to get
                                    ' their JID.
                                    Dim userjid As Jid = UserCollection.GetUserByName(CType(msg, XMPPMessage).From.Resource).JKey
                                    chatGroupForm = ICHAT_TABS.OpenGroupChat(CType(msg, XMPPMessage).From.BareJid, userjid, True)
                                    remotexargs = ICHAT_TABS.GetExtendsArg(CType(msg, XMPPMessage).From.Bare)
                                End If
                            Else
                                '/* Step 8:      //Message Get Group If Group Exists
                                chatGroupForm = ICHAT_TABS.GetGroupChatForm(gKey)
                                remotexargs = ICHAT_TABS.GetExtendsArg(CType(msg, XMPPMessage).From.Bare)
                            End If
                            ' Dsender and Dchannel are stored before connecting so that later
                            ' handlers can tell who is sharing and on which channel.
                            remotexargs.Dsender = CType(msg, XMPPMessage).From.Resource
                            remotexargs.Dchannel = msg.GetAttribute("K")
                            ' A new RD replaces any previous one without checking for an existing
                            ' session.
                            remotexargs.RD = New OM.RD.RemoteDesktop
                            chatGroupForm.ADDRDhandler(remotexargs)
                            ' The third argument is False here, where the voice paths pass True.
                            ' The chatroom argument is always True for groupchat messages.
                            remotexargs.RD.ConnectToServer(IS_SSL_VOIP_SERVER, CType(ExClient.Client, XMPPConnection).ServerIP, False, ExClient.Client.Displayname, UserCollection.GetUserByName(CType(msg, XMPPMessage).From.Resource).Name, msg.GetAttribute("K"), True, , , , True, 0, , Is_Above_1_9_22_Server())
                        End If
                    End If
                    '/* Step 9:      Message Close Existing RD
                    If msg.HasAttribute("C") Then
                        ' C closes the group's remote desktop session.
                        gKey = CType(msg, XMPPMessage).From.Bare
                        chatGroupForm = ICHAT_TABS.GetGroupChatForm(gKey)
                        remotexargs = ICHAT_TABS.GetExtendsArg(CType(msg, XMPPMessage).From.Bare)
                        '/* Step 10:     If No RD
                        If chatGroupForm IsNot Nothing Then
                            chatGroupForm.CloseRD(remotexargs, "RD")
                            ' The video buttons are reset only for the "RE" tag and only once RD
                            ' is gone after CloseRD.
                            If remotexargs.remotedesktopTag.Equals("RE") Then
                                If remotexargs.RD Is Nothing Then
                                    chatGroupForm.Togglevideobuttons(remotexargs, "", "RD")
                                End If
                            End If
                        End If
                    End If


                ' Chat messages either carry D, which makes them a group invite, or control a
                ' one-to-one session.
                Case OM.Packet.protocol.client.MessageType.chat
                    '/* Step 11:     Message Group Invite
                    If msg.HasAttribute("D") Then
                        ' As with voice invites, the inviter's id is read before From is replaced
                        ' with the group JID, and the key is then normalised to the bare JID.
                        gKey = msg.GetAttribute("gkey")
                        gUserID = UserID(CType(CType(msg, XMPPMessage).From, Jid))
                        CType(msg, XMPPMessage).From = New Jid(msg.GetAttribute("gkey"))
                        gKey = CType(msg, XMPPMessage).From.Bare
                        If ICHAT_TABS.IsGroupChatFormExsits(gKey) = False Then
                            '/* Step 12:    Open Group If Not Existing
                            If msg.HasAttribute("chatroom") Then
                                TortaTro.ChatRoom.CreateChatRoomForm(ExClient.Client, msg, False)
                                chatGroupForm = ICHAT_TABS.GetGroupChatForm(gKey)
                                remotexargs = ICHAT_TABS.GetExtendsArg(gKey)

                            Else
                                ' The group chat is opened with the inviter's JID from the saved
                                ' id.
                                Dim userjid As Jid = UserCollection.GetUser(gUserID).JKey
                                chatGroupForm = ICHAT_TABS.OpenGroupChat(CType(msg, XMPPMessage).From.BareJid, userjid, True)
                                remotexargs = ICHAT_TABS.GetExtendsArg(CType(CType(msg, XMPPMessage).From, Jid).Bare)
                            End If

                        Else
                            '/* Step 13:    //Message Get Group User If Group Exists
                            chatGroupForm = ICHAT_TABS.GetGroupChatForm(gKey)
                            remotexargs = ICHAT_TABS.GetExtendsArg(gKey)
                        End If
                        ' The buttons are toggled with "G" using the current tag before the new
                        ' session is created.
                        chatGroupForm.Togglevideobuttons(remotexargs, remotexargs.remotedesktopTag, "G")
                        ' Dsender is the inviter's user name and Dchannel is K. The connect call
                        ' below reads both back from the args.
                        remotexargs.Dsender = UserCollection.GetUser(gUserID).Name
                        remotexargs.Dchannel = msg.GetAttribute("K")
                        remotexargs.RD = New OM.RD.RemoteDesktop
                        chatGroupForm.ADDRDhandler(remotexargs)
                        Dim chatroom As Boolean = False
                        ' The chatroom flag is True only for group chats or chat rooms.
                        If remotexargs.IsGroupChat OrElse remotexargs.IsChatRoom Then
                            chatroom = True
                        End If
                        remotexargs.RD.ConnectToServer(IS_SSL_VOIP_SERVER, CType(ExClient.Client, XMPPConnection).ServerIP, False, ExClient.Client.Displayname, remotexargs.Dsender, remotexargs.Dchannel, True, , , , chatroom, 0, , Is_Above_1_9_22_Server())

                    Else
                        '/* Step 14:      Message RD Open/Close Response
                        If msg.HasAttribute("R") Then
                            '/* Step 15:      Message Open RD 
                            If msg.GetAttribute("R").Equals("1") Then
                                '/* Step 16:      //Message Open RD Window  If Not Existing
                                Dim key As String = CType(msg, XMPPMessage).From.Bare
                                ' An incoming one-to-one share opens the sender's chat window if
                                ' it is not open yet.
                                If ICHAT_TABS.IsChatFormExsits(key) = False Then
                                    cf = ICHAT_TABS.OpenChatWindow(UserCollection.GetUser(UserID(CType(CType(msg, XMPPMessage).From, Jid).Bare)), msg, , , , , , , False)
                                    remotexargs = ICHAT_TABS.GetExtendsArg(key)
                                Else
                                    '/* Step 17:      //Message If RD Window Existing
                                    cf = ICHAT_TABS.GetChatForm(key)
                                    remotexargs = ICHAT_TABS.GetExtendsArg(CType(msg, XMPPMessage).From.Bare)
                                End If
                                ' The first session from a contact goes into RD. If RD is already
                                ' set, this is the second direction of a two-way share, which goes
                                ' into RDB with an extra True argument.
                                If remotexargs.RD Is Nothing Then
                                    remotexargs.RD = New OM.RD.RemoteDesktop
                                    cf.ADDRDhandler(remotexargs)
                                    ' REMOTEDESKRECEIVE_KEY records the key of the user whose
                                    ' desktop is being received.
                                    REMOTEDESKRECEIVE_KEY = UserCollection.GetUser(UserID(CType(CType(msg, XMPPMessage).From, Jid).Bare)).Key
                                    remotexargs.RD.ConnectToServer(IS_SSL_VOIP_SERVER, CType(ExClient.Client, XMPPConnection).ServerIP, False, ExClient.Client.Displayname, UserCollection.GetUser(UserID(CType(CType(msg, XMPPMessage).From, Jid).Bare)).Name, msg.GetAttribute("K"), True, , , , , 0, , Is_Above_1_9_22_Server())
                                Else
                                    '/* Step 18:      Message two way RD
                                    remotexargs.RDB = New OM.RD.RemoteDesktop
                                    cf.ADDRDBhandler(remotexargs)
                                    remotexargs.RDB.ConnectToServer(IS_SSL_VOIP_SERVER, CType(ExClient.Client, XMPPConnection).ServerIP, False, ExClient.Client.Displayname, UserCollection.GetUser(UserID(CType(CType(msg, XMPPMessage).From, Jid).Bare)).Name, msg.GetAttribute("K"), True, , , , , 0, True, Is_Above_1_9_22_Server())
                                End If
                            End If
                        ElseIf msg.HasAttribute("C") Then
                            '/* Step 19:      Message Close RD Request
                            If msg.HasAttribute("gkey") Then
                                '   Message Close Existing RD Window If Group Exists
                                Dim key As String = msg.GetAttribute("gkey")
                                ' A close with gkey targets the group's session. The form is used
                                ' only if it exists.
                                If ICHAT_TABS.IsGroupChatFormExsits(key) Then
                                    chatGroupForm = ICHAT_TABS.GetGroupChatForm(key)
                                End If
                                remotexargs = ICHAT_TABS.GetExtendsArg(key)
                                '/* Step 20:      If No RD
                                If chatGroupForm IsNot Nothing AndAlso ExClient.Client.Displayname.Equals(UserCollection.GetUser(UserID(CType(CType(msg, XMPPMessage).From, Jid).Bare)).Name) Then
                                    chatGroupForm.CloseRD(remotexargs, "RD")
                                    If remotexargs.remotedesktopTag.Equals("G") Then
                                        If remotexargs.RD Is Nothing Then
                                            ' After the close, the buttons are reset only for the
                                            ' "G" tag once RD is gone.
                                            chatGroupForm.Togglevideobuttons(remotexargs, remotexargs.remotedesktopTag, "RD")

                                        End If
                                    End If
                                End If
                            Else
                                '   Message Close Existing RD Window If Chatform Exists
                                Dim key As String = CType(msg, XMPPMessage).From.Bare
                                ' Without gkey, the sender's own chat window is the target.
                                If ICHAT_TABS.IsChatFormExsits(key) Then
                                    cf = ICHAT_TABS.GetChatForm(key)
                                End If
                                remotexargs = ICHAT_TABS.GetExtendsArg(key)
                                '/* Step 21:      If No RD
                                If msg.HasAttribute("B") AndAlso msg.GetAttribute("B").Equals("1") Then
                                    If cf IsNot Nothing Then
                                        '/* Step 22:      Two Way RD
                                        cf.CloseRD(remotexargs, "RD", , , True)
                                    End If
                                Else
                                    If cf IsNot Nothing Then
                                        ' All other closes use the plain "RD" close, and nothing
                                        ' is done when the contact has no open window.
                                        cf.CloseRD(remotexargs, "RD")
                                    End If
                                End If
                            End If
                        End If

                    End If
                    '/* Step 23:     //End Of Message Chat
            End Select
            '/* Step 24:     //End Of Msg Get Type
        Catch ex As Exception
            ' Errors are logged with the exception alone, without the "Voicechat" tag used by the
            ' voice handler.
            OM.Common.Func.LogData(ex)
        End Try
    End Sub


End Class
