' Runs the call-request cycle for a chat tab: starting, showing, accepting, cancelling and tearing
' down voice, video and remote-desktop requests. An outgoing video request goes Video_click →
' SendVideoCallRequest, or through GetVoiceCodecSettingsFromServer. The request carries cmd, "R"=1
' and a fresh channel key "K", and starts ringing and a request timer. The callee sees it through
' ShowVideoVoiceRequest, and AcceptVideoVoiceRequest answers with "A"=1 on the same channel,
' connects a RemoteDesktop and sends "A"=0 to the user's own JID. The form-wide flags CALLREQUEST,
' CALLREQUEST_KEY, VOICECALL, VIDEOCALL and VOICECALL_KEY record which tab owns the pending
' request or live call, and the per-tab tags on ExtendsChatArgs drive the toolbar images through
' the Change*Image methods.
Imports OM.RD
Imports OM.Common.Commands
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Net.Mail
Imports OM.Common.File
Imports OM.Packet
Imports System.Media
Imports System.Security.Cryptography
Imports OM.Common
Imports OM.User
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports System.Data.OleDb
Imports OM.OMDB
Imports System.Web.Script.Serialization
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Net.Http
Imports OM.Common.File.OMFileTransfer
Imports System.ComponentModel
Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    ''' <summary>
    ''' Tears down a pending request without checking which tab owns it, unlike HideRequestcall. It
    ''' closes the tray alert, clears the shared and per-tab request flags, resets the voice tag and
    ''' image, and stops the ring.
    ''' </summary>
    Public Sub HideVoiceVideoRequestPanel(ByVal xArg As ExtendsChatArgs)
        Try
            CloseSystemTrayCallalert()
            CALLREQUEST = False
            xArg.reqPanel = False
            ToggleVoipNotification(xArg, False)
            xArg.VoiceChatTag = ""
            reqPanel.Visible = False
            ChangeVoicechatImage(xArg, "")
            StopRinging()
        Catch ex As Exception
            LogData("HideVoiceVideoRequestPanel", ex)
        End Try
    End Sub
    Public Sub Video_click(ByVal xArg As ExtendsChatArgs)
        Try
            Dim message = New Message
            xArg._duration = False
            ' While this tab shows an incoming request panel, the video button does nothing; the
            ' request is answered through AcceptVideoVoiceRequest instead.
            If xArg.reqPanel Then Exit Sub
            ' With no video state on this tab, a new call is refused if any call or request is
            ' active anywhere, since these flags are form-wide. Only an active call shows the busy
            ' message; a pending request exits silently.
            If String.IsNullOrEmpty(xArg.VideoChatTag) And (VOICECALL OrElse CALLREQUEST OrElse VIDEOCALL) Then
                If (VOICECALL Or VIDEOCALL) Then MessageBox.Show(ChangeLanguageForText("Busy on another call"))
                Exit Sub
            End If


            ' A "RE" tag in a group or room means the call can be rejoined, so the click
            ' reconnects to the stored channel as video instead of sending a new request.
            If xArg.VideoChatTag.Equals("RE") AndAlso (xArg.IsGroupChat OrElse xArg.IsChatRoom) Then
                If Not CALLREQUEST Then ' If CALLREQUEST = True that means i cancelled join
                    ReJoinChannel(xArg, "video")
                    Exit Sub
                End If
            End If

            ' A "G" or "R" tag means this tab already has a call or request, so the click ends it.
            ' The call message is sent with False for "R", with True for a one-to-one "G", and not
            ' at all for a group "G".
            If xArg.VideoChatTag.Equals("G") Or xArg.VideoChatTag.Equals("R") Then
                CancelVideoChatcmd()
                If xArg.VideoChatTag.Equals("R") Then
                    SendVoiceVideocallMessage(False, UserServices.GetCurrentUser.Name, False, "")
                ElseIf Not xArg.IsGroupChat Then
                    SendVoiceVideocallMessage(True, UserServices.GetCurrentUser.Name, False, "")
                End If
                Try
                    ' If other users remain in the group channel, the tag becomes "RE", so the
                    ' next click takes the rejoin path above instead of starting a new call.
                    If xArg.IsGroupChat Or xArg.IsChatRoom Then
                        If xArg.RDV IsNot Nothing AndAlso xArg.RDV.CheckUsersInChannel(True) Then
                            xArg.VideoChatTag = "RE"
                            ChangeVideochatImage(xArg, "RE")
                        End If
                    End If
                    CloseRD(xArg, "E", "", False, False)
                Catch ex As Exception
                    LogData("lblVideoChat_Click1", ex)
                End Try
            Else
                ' CALLREQUEST is set before anything is sent, so the check above blocks a second
                ' request from any tab while this one is pending.
                CALLREQUEST = True
                Togglevideobuttons(xArg, "R", "E")
                CALLREQUEST_KEY = xArg.Key
                xArg.Vsender = Client.Displayname
                ' When Is_Above_1_9_47_Server returns true, the request goes through
                ' GetVoiceCodecSettingsFromServer with the StartVideoChatcmd command. Otherwise it
                ' is sent directly with no message argument.
                If Is_Above_1_9_47_Server() Then
                    GetVoiceCodecSettingsFromServer(xArg, CAD.StartVideoChatcmd, "")
                Else
                    SendVideoCallRequest(xArg, Nothing)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub SendVideoCallRequest(ByVal xArg As ExtendsChatArgs, ByVal m As OM.Packet.protocol.client.Message)
        Try
            Dim message = New Message
            ' The new channel name is kept on Vchannel and sent as "K". The callee's accept reply
            ' echoes it, so both sides join the same server channel.
            Dim channel As String = GetUniqueChannelname()
            xArg.Vchannel = channel
            ' For a group or room, the caller does not connect here; the message goes to the group
            ' as groupchat. In a one-to-one call the caller connects RDV right away, using its own
            ' display name, the callee's name and the channel.
            If xArg.IsGroupChat Or xArg.IsChatRoom Then
                AddCallRequsers()
                message.Type = MessageType.groupchat
                If xArg.IsChatRoom Then message.SetAttribute("chatroom", "1")
            Else
                xArg.RDV = New RemoteDesktop
                AddMuteMicIcon(xArg, True)
                ADDRDVhandler(xArg)
                Dim isgroupchat As Boolean = False
                If xArg.IsGroupChat Or xArg.IsChatRoom Then isgroupchat = True
                xArg.RDV.ConnectToServer(IS_SSL_VOIP_SERVER, Client.ServerIP, True, Client().Displayname, xArg.ToUser.Name, channel, False, True,,, isgroupchat, , , Is_Above_1_9_22_Server())
                message.Type = MessageType.chat
                message.SetAttribute("mt", 2)
            End If
            message.To = xArg.SendKey
            message.SetAttribute("cmd", CAD.StartVideoChatcmd)
            message.SetAttribute("R", "1")
            message.SetAttribute("K", channel)
            ' VOICE_CODEC_SETTINGS is shared form state that ShowVideoVoiceRequest also sets from
            ' an incoming "codecsettings" attribute. It is forwarded only when non-empty.
            If Not String.IsNullOrEmpty(VOICE_CODEC_SETTINGS) Then message.SetAttribute("codecsettings", VOICE_CODEC_SETTINGS)
            Client.Send(message)
            ' Ringing repeats through the interval task registered under "PLAYRING" until
            ' StopRinging is called from the hide and accept paths.
            ToDoIntervalTask.Add("PLAYRING", AddressOf Playring, 1)
            ' AcceptVideoVoiceRequest stops this timer.
            StartVoiceRequestTimer(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub ShowVideoVoiceRequest(ByVal xArg As ExtendsChatArgs, ByVal str As String, ByVal chan As String, msg As Message, Optional ByVal sendername As String = "")
        Try
            ' Any value of str other than exactly "voice" is treated as a video request.
            Dim isvoice As Boolean = str.Equals("voice")
            If msg.HasAttribute("codecsettings") Then VOICE_CODEC_SETTINGS = msg.GetAttribute("codecsettings")
            ' selfsent is true when the request's tab is the one currently shown. It is passed on
            ' to ShowVoipNotification.
            Dim selfsent As Boolean = _sendKey.ToString.Equals(xArg.SendKey.ToString)
            reqPanel.Dock = DockStyle.Right
            Playring()
            ' The panel is emptied before reuse so the controls of an earlier request do not
            ' remain.
            reqPanel.Controls.Clear()
            xArg.reqPanel = True
            FlashBeginChat(Me.Handle)
            ' Marking the request with this tab's key lets HideRequestcall act only on the
            ' matching tab, and it makes Video_click refuse new calls.
            CALLREQUEST = True
            CALLREQUEST_KEY = xArg.Key
            ' In a group or room the caller's name comes from the argument. In one-to-one it is
            ' always looked up from the tab key, and the argument is overwritten.
            If xArg.IsGroupChat Or xArg.IsChatRoom Then
                ShowMessageNotification(sendername, xArg.Key, Me, Nothing, True, sendername, chan, Not isvoice, "")
            Else
                sendername = UserCollection.GetUser(UserID(xArg.Key)).Name
                ShowMessageNotification(sendername, xArg.Key, Me, Nothing, True, sendername, chan, Not isvoice, "")
            End If
            If isvoice Then
                If xArg.IsGroupChat Or xArg.IsChatRoom Then
                    ToolTip1.SetToolTip(picVoiceChat, sendername)
                    xArg.Vchannel = chan
                    xArg.Vsender = sendername
                End If
                ' The image is repainted only when this tab is displayed; otherwise only the tag
                ' is stored, because ChangeVoicechatImage would also exit early.
                If _sendKey.Equals(xArg.SendKey) Then ChangeVoicechatImage(xArg, "R") Else xArg.VoiceChatTag = "R"
            Else
                If xArg.IsGroupChat Or xArg.IsChatRoom Then
                    ToolTip1.SetToolTip(picVideoChat, sendername)
                    xArg.Vchannel = chan
                    xArg.Vsender = sendername
                End If
                If _sendKey.Equals(xArg.SendKey) Then
                    xArg.VideoChatTag = "R"
                    Togglevideobuttons(xArg, xArg.VideoChatTag, "E")
                Else
                    xArg.VideoChatTag = "R"
                End If
            End If
            ShowVoipNotification(xArg.Key, sendername, chan, isvoice, selfsent)
            ' The message body is replaced with the localized "Calling..." text, so the emoji
            ' conversion below works on that text rather than the original body.
            msg.Body = ChangeLanguageForText("Calling...")
            xArg.LastMessage = ChangeLanguageForText("Calling...")
            ' The recent-tab grid is updated only when some other chat is active; the active chat
            ' itself is not refreshed here.
            If (Not ACTIVECHAT_KEY Is Nothing) AndAlso (Not ACTIVECHAT_KEY.Equals(xArg.Key)) Then frmUsers.ChangeRecentTabUserGrid(xArg.Key, IsActiveWindowAndChat(), xArg.LastMessage, xArg.IsGroupChat, xArg.IsChatRoom, False, False, sendername, False, "", False, "", False, False, Nothing)
            ' A failure in emoji conversion is swallowed, so it cannot cause the whole request
            ' display to be logged as failed.
            Try
                ChangeEmojiMsgToCodeIntab(xArg, msg, False)
            Catch ex As Exception
            End Try
        Catch ex As Exception
            LogData("ShowVideoVoiceRequest", ex)
        End Try
    End Sub
    ''' <summary>
    ''' When str is True, picMore and pnlMoreIcons are removed and added back after picMicMute. The
    ''' mute icon therefore comes before them in the container's control order, after which the
    ''' extra icons are laid out again.
    ''' </summary>
    Public Sub AddMuteMicIcon(ByVal xarg As ExtendsChatArgs, ByVal str As Boolean)
        Try
            If str = True Then
                pnlChatToolContainer.Controls.Remove(picMore)
                pnlChatToolContainer.Controls.Remove(pnlMoreIcons)
                pnlChatToolContainer.Controls.Add(picMicMute)
                pnlChatToolContainer.Controls.Add(picMore)
                pnlChatToolContainer.Controls.Add(pnlMoreIcons)
                DisplayChatToolMoreIcons(xarg)
            Else
                pnlChatToolContainer.Controls.Remove(picMicMute)
                ' The mute state ends with the call: the next call starts unmuted.
                ChangeMuteImage(xarg, "")
            End If
        Catch ex As Exception
            LogData("AddMuteMIcIcon", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Reconnects to a channel from details stored when the request arrived: Vsender and Vchannel
    ''' for voice and video, Dsender and Dchannel for desktop. Any live call is closed first, so
    ''' only one RemoteDesktop session stays active.
    ''' </summary>
    Public Sub ReJoinChannel(ByVal xArg As ExtendsChatArgs, ByVal str As String)
        Try
            If VOICECALL Or VIDEOCALL Then ClosePreviousRD()
            ' "voice" is matched regardless of case, and "desktop" only exactly. Any other value
            ' takes the video branch.
            If str.ToLower.Equals("voice") Then
                VOICECALL = True
                VOICECALL_KEY = xArg.Key
                ChangeVoicechatImage(xArg, "G")

                xArg.RDVC = New RemoteDesktop
                AddMuteMicIcon(xArg, True)

                Dim isgroupchat As Boolean = False
                If xArg.IsGroupChat Or xArg.IsChatRoom Then isgroupchat = True
                xArg.RDVC.ConnectToServer(IS_SSL_VOIP_SERVER, Client.ServerIP, False, Client().Displayname, xArg.Vsender, xArg.Vchannel, False, False, True,, isgroupchat,,, Is_Above_1_9_22_Server())
                ADDRDVChandler(xArg)

                ' The voice popup is opened with the tab's current mute tag, so a muted state
                ' carries over into the rejoined call.
                xArg.RDVC.ActivatePopup(xArg.MuteChatTag, False, True, REMOTEDESK)
            ElseIf str.Equals("desktop") Then
                xArg.RD = New OM.RD.RemoteDesktop
                ADDRDhandler(xArg)
                Dim isgroupchat As Boolean = False
                If xArg.IsGroupChat Or xArg.IsChatRoom Then isgroupchat = True
                xArg.RD.ConnectToServer(IS_SSL_VOIP_SERVER, Client.ServerIP, False, Client().Displayname, xArg.Dsender, xArg.Dchannel, True, False, False,, isgroupchat,,, Is_Above_1_9_22_Server())
                ChangeRemoteDesktopImage(xArg, "G")
            Else
                VIDEOCALL = True
                VOICECALL_KEY = xArg.Key
                ChangeVideochatImage(xArg, "G")
                xArg.RDV = New RemoteDesktop
                AddMuteMicIcon(xArg, True)
                ' For video, the group's member count from ICHAT_TABS is passed to ConnectToServer
                ' along with the group flag set to True.
                Dim fm As ChatMaster = ICHAT_TABS.GetGroupChatForm(xArg.Key)
                ADDRDVhandler(xArg)
                Dim count As Short = ICHAT_TABS.GetGroupUserCount(fm, xArg)
                xArg.RDV.ConnectToServer(IS_SSL_VOIP_SERVER, Client.ServerIP, False, Client().Displayname, xArg.Vsender, xArg.Vchannel, False, True, ,, True, count, , Is_Above_1_9_22_Server())
            End If
        Catch ex As Exception
            LogData("RejoinChannel", ex)
        End Try
    End Sub
    Public Sub HideRequestcall(ByVal xArg As ExtendsChatArgs)
        Try
            ' Acts only when the pending request belongs to this tab, so a hide from another tab
            ' leaves the ring and panel alone.
            If CALLREQUEST_KEY.Equals(xArg.Key) AndAlso CALLREQUEST Then
                StopRinging()
                CALLREQUEST = False
                xArg.reqPanel = False
                reqPanel.Visible = False
                ToggleVoipNotification(xArg, False)
                ' The recent-tab row is refreshed with the last message and caller, replacing the
                ' "Calling..." text set when the request was shown.
                frmUsers.ChangeRecentTabUserGrid(xArg.Key, True, xArg.LastMessage, xArg.IsGroupChat, xArg.IsChatRoom, False, True, xArg.Vsender, False, "", False, "", False, False, Nothing)
            End If
        Catch ex As Exception
            LogData("RejoinChannel", ex)
        End Try
    End Sub
    Public Sub CloseSystemTrayCallalert()
        Try
            ' Only the first notification flagged as a call request is closed, and the loop stops
            ' there.
            For Each formKey In ChatBottomForms.Keys
                Dim frm As Notification = ChatBottomForms.Item(formKey)
                If frm._callrequest Then
                    frm.Close()
                    Exit For
                End If
            Next
        Catch ex As Exception
            LogData("CloseSystemTrayCallalert", ex)
        End Try
    End Sub
    ''' <summary>
    ''' The tag is always stored, even for a tab that is not displayed. Images change only when this
    ''' tab matches _sendKey.Bare. For example, "R" on a background tab just stores "R".
    ''' </summary>
    Public Sub ChangeVoicechatImage(ByVal xArg As ExtendsChatArgs, ByVal voicechattag As String, Optional ByVal checkusersinchannel As Boolean = False)
        Try
            xArg.VoiceChatTag = voicechattag
            If Not xArg.Key = _sendKey.Bare Then Exit Sub
            ' The RD popup gets the new tag before the displayed-tab check, so it updates even
            ' when the tab is not shown.
            If xArg.RD IsNot Nothing Then xArg.RD.ChangeVoicechatPopup(xArg.MuteChatTag, voicechattag)
            Select Case voicechattag
                ' "G" shows the stop image, adds the mute icon and clears the calling text. "R"
                ' puts the tab's CallingMessage in the status line when there is one.
                Case "G"
                    picVoiceChat.Image = OM.Common.Modcommon.ChangeOpacity(My.Resources.voice_chat_stop, 0.7)
                    AddMuteMicIcon(xArg, True)
                    ClearCallingMessage(xArg)
                Case "RE"
                    picVoiceChat.Image = OM.Common.Modcommon.ChangeOpacity(My.Resources.voicechat_play, 0.7)
                    ClearCallingMessage(xArg)
                Case "R"
                    picVoiceChat.Image = OM.Common.Modcommon.ChangeOpacity(My.Resources.voice_chat_o, 0.7)
                    If Not String.IsNullOrEmpty(xArg.CallingMessage) Then SetChatStatus(xArg.CallingMessage)
                Case "V"
                    picVoiceChat.Image = OM.Common.Modcommon.ChangeOpacity(My.Resources.voice_chat_o, 0.7)
                Case Else
                    picVoiceChat.Image = OM.Common.Modcommon.ChangeOpacity(My.Resources.voice_chat, 0.7)
            End Select
            picVoiceChat.Refresh()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Like the voice version, the tag is always stored, but the image is repainted only on the
    ''' displayed tab.
    ''' </summary>
    Public Sub ChangeRemoteDesktopImage(xArg As ExtendsChatArgs, ByVal remotedesktoptag As String, Optional ByVal checkusersinchannel As Boolean = False)
        Try
            xArg.remotedesktopTag = remotedesktoptag
            If Not xArg.Key = _sendKey.Bare Then Exit Sub
            Select Case remotedesktoptag
                Case "G"
                    picViewDesktop.Image = OM.Common.Modcommon.ChangeOpacity(My.Resources.remote_desktop_stop, 0.7)
                    ' The popup view opens only when this tab owns the active remote-desktop
                    ' session and its RD reports both RemoteDesktop and Senderr as true.
                    If REMOTEDESK AndAlso xArg.Key.Equals(REMOTEDESK_KEY) AndAlso xArg.RD.RemoteDesktop AndAlso xArg.RD.Senderr AndAlso xArg.remotedesktopTag.Equals("G") Then RDPopupInPopupView(xArg)
                Case "RE"
                    picViewDesktop.Image = OM.Common.Modcommon.ChangeOpacity(My.Resources.remote_desktop_play, 0.7)
                Case "R"
                    picViewDesktop.Image = OM.Common.Modcommon.ChangeOpacity(My.Resources.remote_desktop_o, 0.7)
                Case Else
                    picViewDesktop.Image = OM.Common.Modcommon.ChangeOpacity(My.Resources.remote_desktop_grey, 0.7)
            End Select
            picViewDesktop.Refresh()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The tag is always stored, and the image is repainted only when this tab is displayed. "G"
    ''' also moves the video into the popup view and clears the calling text.
    ''' </summary>
    Public Sub ChangeVideochatImage(ByVal xArg As ExtendsChatArgs, ByVal videochattag As String, Optional ByVal checkusersinchannel As Boolean = False)
        Try
            xArg.VideoChatTag = videochattag
            If Not xArg.Key = _sendKey.Bare Then Exit Sub
            Select Case videochattag
                Case "G"
                    picVideoChat.Image = OM.Common.Modcommon.ChangeOpacity(My.Resources.video_stop, 0.7)
                    RDPopupInPopupView(xArg)
                    ClearCallingMessage(xArg)
                Case "RE"
                    picVideoChat.Image = OM.Common.Modcommon.ChangeOpacity(My.Resources.video_play, 0.7)
                    ClearCallingMessage(xArg)
                Case "R"
                    picVideoChat.Image = OM.Common.Modcommon.ChangeOpacity(My.Resources.video_o, 0.7)
                    If Not String.IsNullOrEmpty(xArg.CallingMessage) Then SetChatStatus(xArg.CallingMessage)
                Case "E"
                    picVideoChat.Image = OM.Common.Modcommon.ChangeOpacity(My.Resources.video_o, 0.7)
                Case Else
                    picVideoChat.Image = OM.Common.Modcommon.ChangeOpacity(My.Resources.video, 0.7)
            End Select
            picVideoChat.Refresh()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub AcceptVideoVoiceRequest(ByVal xArg As ExtendsChatArgs, ByVal str As String, ByVal chan As String, Optional ByVal sendername As String = "")
        Try
            Try
                ' The timer, ring, panel, tray alert and request flag are all cleared before any
                ' connection is made, so a failure later in this method still leaves no ringing
                ' request.
                StopVoiceRequestTimer()
                StopRinging()
                reqPanel.Controls.Clear()
                reqPanel.Visible = False
                xArg.reqPanel = False
                ToggleVoipNotification(xArg, False)
                xArg.Vchannel = chan
                xArg.Vsender = sendername
                CloseSystemTrayCallalert()
                ' For one-to-one calls, the caller name is taken from the tab's SendKey rather
                ' than from the argument.
                If Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom Then sendername = xArg.ToUser.Name : xArg.Vsender = UserCollection.GetUser(UserID(xArg.SendKey)).Name
                frmUsers.ChangeRecentTabUserGrid(xArg.Key, True, xArg.LastMessage, xArg.IsGroupChat, xArg.IsChatRoom, False, True, xArg.Vsender, False, "", False, "", False, False, Nothing)
                CALLREQUEST = False
                ' Any call already in progress is closed before connecting, so accepting replaces
                ' it.
                If VOICECALL Or VIDEOCALL Then ClosePreviousRD()
                Dim m = New Message
                ' In a group or room, the reply goes privately to the requester, found by the name
                ' in Vsender, with "gkey" naming the group. In one-to-one it goes to the tab's
                ' SendKey with mt=2.
                If xArg.IsGroupChat Or xArg.IsChatRoom Then
                    m.Type = MessageType.chat
                    m.[To] = UserCollection.GetUserByName(xArg.Vsender).JKey
                    m.SetAttribute("gkey", xArg.SendKey.Bare)
                    If xArg.IsChatRoom Then m.SetAttribute("chatroom", "1")
                Else
                    m.Type = MessageType.chat
                    m.[To] = xArg.SendKey
                    m.SetAttribute("mt", 2)
                End If
                ' "A"=1 marks acceptance. It is sent with the request's channel in "K", so the
                ' requester can match the reply to its call.
                m.SetAttribute("A", "1")
                m.SetAttribute("K", xArg.Vchannel)
                ' The voice branch uses RDVC and the StartVoiceCall command, and the video branch
                ' uses RDV and StartVideoChatcmd. Both connect with the display name, the peer
                ' name and the shared channel.
                If str.ToLower.Equals("voice") Then
                    VOICECALL = True
                    VOICECALL_KEY = xArg.Key
                    ChangeVoicechatImage(xArg, "G")
                    m.SetAttribute("cmd", CAD.StartVoiceCall)
                    xArg.RDVC = New RemoteDesktop
                    If xArg.IsGroupChat Or xArg.IsChatRoom Then
                        AddMuteMicIcon(xArg, True)
                        xArg.RDVC.ConnectToServer(IS_SSL_VOIP_SERVER, Client.ServerIP, False, Client().Displayname, xArg.Vsender, xArg.Vchannel, False, False, True,, True, , , Is_Above_1_9_22_Server())
                    Else
                        AddMuteMicIcon(xArg, True)
                        xArg.RDVC.ConnectToServer(IS_SSL_VOIP_SERVER, Client.ServerIP, False, Client().Displayname, xArg.ToUser.Name, xArg.Vchannel, False, False, True, , , , , Is_Above_1_9_22_Server())
                    End If
                    ADDRDVChandler(xArg)
                    RDPopupInPopupView(xArg)
                    If VIDEOCALL Then ChangeVideochatImage(xArg, "G")
                Else
                    VIDEOCALL = True
                    VOICECALL_KEY = xArg.Key
                    If VIDEOCALL Then ChangeVideochatImage(xArg, "G")
                    RDPopupInPopupView(xArg)
                    m.SetAttribute("cmd", CAD.StartVideoChatcmd)
                    xArg.RDV = New RemoteDesktop
                    If xArg.IsGroupChat Or xArg.IsChatRoom Then
                        AddMuteMicIcon(xArg, True)
                        Dim fm As ChatMaster = ICHAT_TABS.GetGroupChatForm(xArg.Key)
                        ADDRDVhandler(xArg)
                        Dim count As Short = ICHAT_TABS.GetGroupUserCount(fm, xArg)
                        xArg.RDV.ConnectToServer(IS_SSL_VOIP_SERVER, Client.ServerIP, False, Client().Displayname, xArg.Vsender, xArg.Vchannel, False, True,,, True, count, , Is_Above_1_9_22_Server())
                    Else
                        AddMuteMicIcon(xArg, True)
                        ADDRDVhandler(xArg)
                        xArg.RDV.ConnectToServer(IS_SSL_VOIP_SERVER, Client.ServerIP, False, Client().Displayname, xArg.ToUser.Name, xArg.Vchannel, False, True, , , , , , Is_Above_1_9_22_Server())
                    End If
                End If
                ' The accept message is sent only after the local connection has been started.
                Client.Send(m)
                ' The same command with "A"=0 is sent to the user's own JID, which withdraws the
                ' request from the user's other signed-in devices.
                CancelVideoVoiceRequestofOtherDevices(xArg, str)
            Catch ex As Exception
                LogData(ex)
            End Try
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a chat message to the user's own JID with "A"=0 and the voice or video command. For a
    ''' group or room it adds "gkey" and, for rooms, "chatroom". A Nothing xArg sends nothing.
    ''' </summary>
    Public Sub CancelVideoVoiceRequestofOtherDevices(ByVal xArg As ExtendsChatArgs, ByVal str As String, Optional sendername As String = "")
        Try
            If xArg Is Nothing Then Exit Sub
            Dim message = New Message
            If xArg.IsGroupChat Or xArg.IsChatRoom Then
                message.Type = MessageType.chat
                message.[To] = Client.MyJid
                message.SetAttribute("gkey", xArg.SendKey.Bare)
                If xArg.IsChatRoom Then message.SetAttribute("chatroom", "1")
            Else
                message.Type = MessageType.chat
                message.[To] = Client.MyJid
            End If
            message.SetAttribute("A", "0")
            If str.Equals("voice") Then
                message.SetAttribute("cmd", CAD.StartVoiceCall)
            Else
                message.SetAttribute("cmd", CAD.StartVideoChatcmd)
            End If
            Client.Send(message)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
