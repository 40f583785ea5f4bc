' Handles the call side of a chat window: ending voice and video calls, starting or stopping
' desktop sharing, and reacting to events raised by the session objects (RD, RDB, RDV) held on
' each chat's ExtendsChatArgs. Session events come in through the public On... methods, which
' mostly queue the work onto the form's thread with BeginInvoke and then act on the arg from
' GetExtendsArg. Each ADD...handler method has a matching Remove... method that builds new
' delegates to the same methods, so RemoveHandler detaches exactly what was attached. Call state
' is kept in string tags on the arg ("R", "G", "RE", "S"), and the tags decide each branch. Peers
' are told about changes through protocol Message objects with attributes such as "cmd", "C",
' "gkey" and "chatroom", sent with Client().Send.
Imports OM.RD
Imports OM.Packet.protocol.client
Imports System.Net.Mail
Imports OM.Snip
Imports OM.Common
Imports OM
Imports System.ComponentModel
Imports OM.HistoryViewer
Imports OM.HelpDesk
Imports OM.Client
Imports OM.Django.API

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "-Fields-"
#End Region
#Region "Controls"

    ''' <summary>
    ''' Ends the active voice or video call for this chat. It sends a call message, closes the
    ''' in-chat video, and, when a session tag is set, sends a control message to the peer or
    ''' channel. It then resets the button and tooltip and closes the session with CloseRD before
    ''' clearing the calling text. Exceptions are logged and not rethrown.
    ''' </summary>
    Public Sub VoiceVideoTerminate()
        Try
            Dim xArg As ExtendsChatArgs
            ' When neither call flag is set, xArg keeps its default Nothing and the method returns
            ' at the check below.
            If VOICECALL Then
                xArg = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
            End If
            If VIDEOCALL Then
                xArg = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
            End If
            If xArg Is Nothing Then Return
            ' A voice tag of "R" sends the (False, name, True) form of the call message. Otherwise
            ' only one-to-one chats send the (True, name, False) form, and group chats send
            ' nothing here.
            If xArg.VoiceChatTag.Equals("R") Then
                SendVoiceVideocallMessage(False, UserServices.GetCurrentUser().Name, True, "")
            Else
                If Not xArg.IsGroupChat Then SendVoiceVideocallMessage(True, UserServices.GetCurrentUser().Name, False, "")
            End If
            VideoCloseInChat(xArg)
            ' With both tags empty, no session is recorded on the arg, so there is nothing more to
            ' notify or close once the video is closed.
            If xArg.VoiceChatTag = "" AndAlso xArg.VideoChatTag = "" Then
                Return
            End If

            Dim sender As Boolean = False
            Dim usersession As Boolean = False
            ' sender is true when this client started the call, judged by display name; it is
            ' passed to CheckUsersInChannel.
            If xArg.Vsender.Equals(Client().Displayname) Then
                sender = True
            End If
            ' The voice tag is checked first, so when both tags are active only the voice session
            ' is examined. Example: voice tag "G" with RDVC Nothing gives usersession True, so the
            ' message gets N=1 and is sent even in a conference.
            If xArg.VoiceChatTag.Equals("R") OrElse xArg.VoiceChatTag.Equals("G") Then
                If xArg.RDVC Is Nothing OrElse Not xArg.RDVC.CheckUsersInChannel(sender) Then
                    usersession = True
                End If
            ElseIf xArg.VideoChatTag.Equals("R") OrElse xArg.VideoChatTag.Equals("G") Then
                If xArg.RDV Is Nothing OrElse Not xArg.RDV.CheckUsersInChannel(sender) Then
                    usersession = True
                End If
            End If

            Dim msgs As New OM.Packet.protocol.client.Message()

            ' A channel name containing "conference" marks a group call: the message becomes
            ' groupchat with G=1, plus chatroom=1 for chat rooms.
            If xArg.Vchannel.Contains("conference") Then
                msgs.Type = MessageType.groupchat
                msgs.SetAttribute("G", "1")
                If xArg.IsChatRoom Then msgs.SetAttribute("chatroom", "1")
            Else
                msgs.Type = MessageType.chat
            End If

            msgs.To = xArg.SendKey
            ' The cmd matches the session kind. If both tags are empty or unrecognized, no cmd is
            ' set.
            If xArg.VoiceChatTag.Equals("R") OrElse xArg.VoiceChatTag.Equals("G") Then
                msgs.SetAttribute("cmd", Commands.CAD.StartVoiceCall)
            ElseIf xArg.VideoChatTag.Equals("R") OrElse xArg.VideoChatTag.Equals("G") Then
                msgs.SetAttribute("cmd", Commands.CAD.StartVideoChatcmd)
            End If
            msgs.SetAttribute("sname", Client.Displayname)
            ' N=1 is added only when the channel check above set usersession.
            If usersession Then msgs.SetAttribute("N", "1")
            msgs.SetAttribute("C", "1")
            ' In a conference the message goes out only when usersession is true; one-to-one calls
            ' always send it.
            If usersession OrElse Not xArg.Vchannel.Contains("conference") Then Client.Send(msgs)
            ' Only the "R" tags reset the button image and tooltip; "G" leaves them as they are.
            If xArg.VideoChatTag.Equals("R") Then
                Togglevideobuttons(xArg, xArg.VideoChatTag, "E")
                ToolTip1.SetToolTip(Me.picVideoChat, ChangeLanguageForText("Video Call"))
            End If
            If xArg.VoiceChatTag.Equals("R") Then
                ChangeVoicechatImage(xArg, "", False)
                ToolTip1.SetToolTip(Me.picVoiceChat, ChangeLanguageForText("Voice Call"))
            End If
            ' Voice sessions close with kind "V". Any other case is treated as video, which clears
            ' VIDEOCALL and closes with "E". VOICECALL is not changed here.
            If xArg.VoiceChatTag.Equals("R") OrElse xArg.VoiceChatTag.Equals("G") Then
                CloseRD(xArg, "V", "", False, False)
            Else
                VIDEOCALL = False
                CloseRD(xArg, "E", "", False, False)
            End If
            ' The channel and sender are cleared only for one-to-one calls; conference channel
            ' names stay on the arg.
            If Not xArg.Vchannel.Contains("conference") Then
                xArg.Vchannel = String.Empty
                xArg.Vsender = String.Empty
            End If
            ClearCallingMessage(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' HideChatStatus runs before the null check, so the status is hidden even when xArg is
    ''' Nothing.
    ''' </summary>
    Public Sub ClearCallingMessage(xArg As ExtendsChatArgs)
        Try
            HideChatStatus(False)
            If xArg Is Nothing Then Return
            xArg.CallingMessage = String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The session objects raise these events, and BeginInvoke queues the work on the form's thread
    ''' and returns at once. Any exception thrown while queueing, for example before the form has a
    ''' window handle, is swallowed.
    ''' </summary>
    Public Sub OnUserJoinedVideoChat(ByVal str As String)
        Try
            BeginInvoke(New MethodInvoker(Sub() UserJoinedVideoChat(str)))
        Catch ex As Exception

        End Try
    End Sub

    Public Sub OnUserJoinedVoiceChat(ByVal str As String)
        Try
            BeginInvoke(New MethodInvoker(Sub() UserJoinedVoiceChat(str)))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Only group chats and chat rooms go on; a one-to-one chat returns here. The group form for
    ''' the arg's key and the joiner name go to the tab container.
    ''' </summary>
    Private Sub UserJoinedVideoChat(ByVal str As String)
        Try
            Dim xArg = GetExtendsArg()
            If Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom Then Return
            Dim frm As ChatMaster = ICHAT_TABS.GetGroupChatForm(xArg.Key)
            ICHAT_TABS.UserJoinedVideoChat(frm, xArg, str)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub UserJoinedVoiceChat(ByVal str As String)
        Try
            Dim xArg = GetExtendsArg()
            If Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom Then Return
            Dim frm As ChatMaster = ICHAT_TABS.GetGroupChatForm(xArg.Key)
            ICHAT_TABS.UserJoinedVoiceChat(frm, xArg, str)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub OnUserLeftVideochat(ByVal str As String)
        Try
            BeginInvoke(New MethodInvoker(Sub() UserLeftVideoChat(str)))
        Catch ex As Exception

        End Try
    End Sub

    Public Sub OnUserLeftVoicechat(ByVal str As String)
        Try
            BeginInvoke(New MethodInvoker(Sub() UserLeftVoiceChat(str)))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Opens the share-option picker with the online flag and the REMOTEDESK and FILE_BLOCK
    ''' settings. It wires the picker's three events, places it with GetChatToolLocation, and shows
    ''' it without blocking.
    ''' </summary>
    Public Sub RemoteDesktopBoth(ByVal useronline As Boolean)
        Try
            fdesktop = New frmRDOption(useronline, REMOTEDESK, FILE_BLOCK)
            AddHandler fdesktop.OnSelectedOption, AddressOf OnSelectedOption
            AddHandler fdesktop.OnClose, AddressOf OnClose
            AddHandler fdesktop.OnSelectedScreenClipper, AddressOf OnScreenClipper
            Dim location As Point = GetChatToolLocation(fdesktop.Width, fdesktop.Height)
            fdesktop.Location = location
            fdesktop.Show()
        Catch ex As Exception
            LogData("RemoteDesktopBoth", ex)
        End Try
    End Sub

    ''' <summary>
    ''' When FILE_BLOCK is set, the clipper does nothing. Otherwise the clip is aimed at this chat's
    ''' bare key.
    ''' </summary>
    Public Sub OnScreenClipper()
        Try
            If FILE_BLOCK Then Return
            ScreenClipper(_sendKey.Bare)
        Catch ex As Exception
            LogData("OnScreenClipper", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles desktop sharing in order. An RD present with a tag other than "R" or "G" means a
    ''' share already exists: rooms and groups show who shares, and one-to-one chats open the
    ''' picker. Tag "RE" in a group rejoins the channel. Tags "R" and "G" stop the share and notify.
    ''' Anything else opens the picker.
    ''' </summary>
    Private Sub RemoteDesktop_click(ByVal xArg As ExtendsChatArgs)
        Dim msg As New OM.Packet.protocol.client.Message()
        Dim userstring As String = String.Empty
        Dim rdbsender As Boolean = False
        Dim useronline As Boolean = True
        Try
            Try
                ' A failed user lookup is only logged, so useronline stays True and the click
                ' carries on.
                If xArg.ToUser IsNot Nothing Then
                    Dim user As OM.User.User = UserCollection.GetUser(CInt(xArg.ToUser.UserId))
                    If user.UserStatus = UserStatus.Disabled OrElse user.UserStatus = UserStatus.Offline Then
                        useronline = False
                    End If
                End If
            Catch ex As Exception
                LogData("lblViewDesktop_Click1", ex)
            End Try

            If Not xArg.RD Is Nothing AndAlso Not xArg.remotedesktopTag.Equals("R") AndAlso Not xArg.remotedesktopTag.Equals("G") Then
                If xArg.IsChatRoom Then
                    MessageBox.Show(ChangeLanguageForText("Desktop Is already shared by") + " " + xArg.ChatRoomTitle)
                ElseIf xArg.IsGroupChat Then
                    MessageBox.Show(ChangeLanguageForText("Desktop Is already shared by") + " " + xArg.Dsender)
                Else
                    RemoteDesktopBoth(useronline)
                End If
                Return
            End If
            ' In this single-line If the Return belongs to the inner If. A one-to-one chat with
            ' tag "RE" therefore falls through to the checks below.
            If xArg.remotedesktopTag.Equals("RE") Then If xArg.IsChatRoom OrElse xArg.IsGroupChat Then ReJoinChannel(xArg, "desktop") : Return

            If xArg.remotedesktopTag.Equals("R") OrElse xArg.remotedesktopTag.Equals("G") Then
                Try
                    ' When this client sends the RDB session, it is closed first and rdbsender is
                    ' set, so the one-to-one stop message carries B=1. userstring records the
                    ' sharer's name for the routing below.
                    If Not xArg.RDB Is Nothing AndAlso xArg.RDB.Senderr Then
                        userstring = xArg.RDB.Sendername
                        rdbsender = True
                        Me.CloseRD(xArg, "RD", "", True, True)
                    End If
                    ' When this client is the RD sender, it closes its session. As a viewer, it
                    ' closes locally only for tag "G".
                    If Not xArg.RD Is Nothing Then
                        If xArg.RD.Senderr Then
                            userstring = xArg.RD.Sendername
                            CloseRD(xArg, "RD", "", True, False)
                        Else
                            If xArg.remotedesktopTag.Equals("G") Then
                                CloseRD(xArg, "RD", "", False, False)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    LogData("lblViewDesktop_Click2", ex)
                End Try

                ' If this client was the sharer, the stop goes to the whole group. Otherwise it
                ' goes straight to Dsender's user key, with gkey naming the group. Example: when
                ' neither session was sent by this client, userstring stays empty, does not match
                ' the display name, and the message goes to Dsender.
                If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                    If userstring.Equals(Client().Displayname) Then
                        msg.Type = MessageType.groupchat
                        msg.To = xArg.SendKey
                    Else
                        msg.Type = MessageType.chat
                        msg.SetAttribute("gkey", xArg.SendKey.Bare)
                        msg.To = UserCollection.GetUserByName(xArg.Dsender).JKey
                    End If
                    msg.SetAttribute("cmd", Commands.CAD.desktopshare)
                    msg.SetAttribute("C", "1")
                    If xArg.IsChatRoom Then msg.SetAttribute("chatroom", "1")

                    Client().Send(msg)
                    Return
                End If
                ' One-to-one stop: mt=2, and B reports whether the RDB session was closed above.
                msg.Type = MessageType.chat
                msg.To = xArg.SendKey
                msg.SetAttribute("mt", 2)
                msg.SetAttribute("cmd", Commands.CAD.desktopshare)
                msg.SetAttribute("C", "1")
                If rdbsender Then
                    msg.SetAttribute("B", "1")
                Else
                    msg.SetAttribute("B", "0")
                End If
                Client().Send(msg)
                Return
            End If
            ' No share state matched, so the picker opens the same way as in RemoteDesktopBoth,
            ' using the useronline value worked out above.
            fdesktop = New frmRDOption(useronline, REMOTEDESK, FILE_BLOCK)
            AddHandler fdesktop.OnSelectedOption, AddressOf OnSelectedOption
            AddHandler fdesktop.OnClose, AddressOf OnClose
            AddHandler fdesktop.OnSelectedScreenClipper, AddressOf OnScreenClipper
            Dim location As Point = GetChatToolLocation(fdesktop.Width, fdesktop.Height)
            fdesktop.Location = location
            fdesktop.Show()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Wires nine RDV events to this form. If RDV is Nothing, the first AddHandler throws and the
    ''' empty Catch ends the method with nothing wired. The status popup is enabled only when the
    ''' main form has a popup status form.
    ''' </summary>
    Public Sub ADDRDVhandler(ByVal xArg As ExtendsChatArgs)
        Try
            AddHandler xArg.RDV.OnCloseVideoPopup, New RemoteDesktop.OnCloseVideoPopupEventHandler(AddressOf OnCloseVideoPopup)
            AddHandler xArg.RDV.OnMuteMic, New RemoteDesktop.OnMuteMicEventHandler(AddressOf OnMuteMicIcon)
            AddHandler xArg.RDV.VideoDetach, New RemoteDesktop.VideoDetachEventHandler(AddressOf OnVideoDetach)
            AddHandler xArg.RDV.VideodlgShow, New RemoteDesktop.VideodlgShowEventHandler(AddressOf OnVideodlgShow)
            AddHandler xArg.RDV.VoiceOrVideoTerminate, New RemoteDesktop.VoiceOrVideoTerminateEventHandler(AddressOf OnVoiceVideoTerminate)
            AddHandler xArg.RDV.UserJoinVideochat, New RemoteDesktop.UserJoinVideochatEventHandler(AddressOf OnUserJoinedVideoChat)
            AddHandler xArg.RDV.UserLeftVideochat, New RemoteDesktop.UserLeftVideochatEventHandler(AddressOf OnUserLeftVideochat)
            AddHandler xArg.RDV.CancelVideo, New RemoteDesktop.CancelVideoEventHandler(AddressOf OnCancelVideo)
            AddHandler xArg.RDV.rdclose, New RemoteDesktop.rdcloseEventHandler(AddressOf OnRemoteDesktopClose)
            If My.Forms.frmMain.frmPopupStatus IsNot Nothing AndAlso xArg IsNot Nothing AndAlso xArg.RDV IsNot Nothing Then
                xArg.RDV.SetStatusPopup(True)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Detaches the same nine handlers. RemoveHandler matches on method and instance, so each call
    ''' to ADDRDVhandler needs one call here; otherwise handlers stay attached and fire again.
    ''' </summary>
    Private Sub RemoveRDVhandler(ByVal xArg As ExtendsChatArgs)
        Try
            If xArg.RDV Is Nothing Then Return
            RemoveHandler xArg.RDV.OnCloseVideoPopup, New RemoteDesktop.OnCloseVideoPopupEventHandler(AddressOf OnCloseVideoPopup)
            RemoveHandler xArg.RDV.OnMuteMic, New RemoteDesktop.OnMuteMicEventHandler(AddressOf OnMuteMicIcon)
            RemoveHandler xArg.RDV.VideoDetach, New RemoteDesktop.VideoDetachEventHandler(AddressOf OnVideoDetach)
            RemoveHandler xArg.RDV.VideodlgShow, New RemoteDesktop.VideodlgShowEventHandler(AddressOf OnVideodlgShow)
            RemoveHandler xArg.RDV.VoiceOrVideoTerminate, New RemoteDesktop.VoiceOrVideoTerminateEventHandler(AddressOf OnVoiceVideoTerminate)
            RemoveHandler xArg.RDV.UserJoinVideochat, New RemoteDesktop.UserJoinVideochatEventHandler(AddressOf OnUserJoinedVideoChat)
            RemoveHandler xArg.RDV.UserLeftVideochat, New RemoteDesktop.UserLeftVideochatEventHandler(AddressOf OnUserLeftVideochat)
            RemoveHandler xArg.RDV.CancelVideo, New RemoteDesktop.CancelVideoEventHandler(AddressOf OnCancelVideo)
            RemoveHandler xArg.RDV.rdclose, New RemoteDesktop.rdcloseEventHandler(AddressOf OnRemoteDesktopClose)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub OnCloseVideoPopup(ByVal str As Boolean)
        Try
            BeginInvoke(New MethodInvoker(Sub() CloseVideoPopup(str)))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Deactivates the popup of the current arg's video session, running on the form's thread
    ''' through OnCloseVideoPopup.
    ''' </summary>
    Private Sub CloseVideoPopup(ByVal str As Boolean)
        Try
            Dim xArg = GetExtendsArg()
            If xArg Is Nothing Then Return

            xArg.RDV.DeActivatePopup()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Sub OnVoiceChatcall()
        Try
            BeginInvoke(New MethodInvoker(AddressOf VoiceChatcall))
        Catch ex As Exception

        End Try
    End Sub

    Public Sub OnMuteMicIcon(ByVal str As Boolean)
        Try
            BeginInvoke(New MethodInvoker(Sub() MuteMicIcon(str)))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Stores the mute tag on the arg before drawing. "S" shows the mic-off image and any other
    ''' value the mic-on image, both at 0.7 opacity.
    ''' </summary>
    Public Sub ChangeMuteImage(ByVal xArg As ExtendsChatArgs, ByVal mutechattag As String)
        Try
            xArg.MuteChatTag = mutechattag
            Select Case mutechattag
                Case "S"
                    picMicMute.Image = ChangeOpacity(My.Resources.micoffc, 0.7F)
                Case Else
                    picMicMute.Image = ChangeOpacity(My.Resources.miconc, 0.7F)
            End Select
            picVoiceChat.Refresh()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the event flag to a tag: True becomes "S" (muted) and False becomes the empty tag.
    ''' </summary>
    Private Sub MuteMicIcon(ByVal str As Boolean)
        Try
            Dim xArg = GetExtendsArg()
            If str Then
                ChangeMuteImage(xArg, "S")
            Else
                ChangeMuteImage(xArg, "")
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the voice-chat click path for the current arg when RD raises OnVoiceChatCall.
    ''' </summary>
    Private Sub VoiceChatcall()
        Try
            Dim xArg = GetExtendsArg()
            Voicechat_click(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub OnVideodlgShow()
        Try
            BeginInvoke(New MethodInvoker(AddressOf VideodlgShow))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Public, so it can also be called directly on the form's thread without going through
    ''' OnVideodlgShow.
    ''' </summary>
    Public Sub VideodlgShow()
        Try
            Dim xArg = GetExtendsArg()
            ICHAT_TABS.VideodlgShow(Me, xArg)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub OnCancelVideo(ByVal str As String)
        Try
            BeginInvoke(New MethodInvoker(Sub() CancelVideo(str)))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Sends the video-call command with C=1 and M=1 straight to the user named str. gkey carries
    ''' this chat's bare key, and chatroom=1 is added for chat rooms. Exceptions, such as an unknown
    ''' user name, are swallowed.
    ''' </summary>
    Private Sub CancelVideo(ByVal str As String)
        Try
            Dim arg As ExtendsChatArgs
            arg = ICHAT_TABS.GetExtendsArg(_sendKey.Bare)

            Dim msg As New OM.Packet.protocol.client.Message()

            msg.Type = MessageType.chat
            msg.To = UserCollection.GetUserByName(str).JKey
            msg.SetAttribute("cmd", Commands.CAD.StartVideoChatcmd)
            msg.SetAttribute("gkey", _sendKey.Bare)
            If arg.IsChatRoom Then msg.SetAttribute("chatroom", "1")
            msg.SetAttribute("C", "1")
            msg.SetAttribute("M", "1")
            Client().Send(msg)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Has no Try, so a Nothing RD throws to the caller. It wires five RD events, while
    ''' ADDRDBhandler wires only the close and icon events for RDB.
    ''' </summary>
    Public Sub ADDRDhandler(ByVal xArg As ExtendsChatArgs)
        AddHandler xArg.RD.rdclose, New RemoteDesktop.rdcloseEventHandler(AddressOf OnRemoteDesktopClose)
        AddHandler xArg.RD.OnVoiceChatCall, New RemoteDesktop.OnVoiceChatCallEventHandler(AddressOf OnVoiceChatcall)
        AddHandler xArg.RD.updateRDIcon, New RemoteDesktop.updateRDIconEventHandler(AddressOf OnUpdateRemoteDesktopIcon)
        AddHandler xArg.RD.VoiceOrVideoTerminate, New RemoteDesktop.VoiceOrVideoTerminateEventHandler(AddressOf OnVoiceVideoTerminate)
        AddHandler xArg.RD.OnMuteMic, New RemoteDesktop.OnMuteMicEventHandler(AddressOf OnMuteMicIcon)
    End Sub

    Public Sub ADDRDBhandler(ByVal xArg As ExtendsChatArgs)
        AddHandler xArg.RDB.rdclose, New RemoteDesktop.rdcloseEventHandler(AddressOf OnRemoteDesktopClose)
        AddHandler xArg.RDB.updateRDIcon, New RemoteDesktop.updateRDIconEventHandler(AddressOf OnUpdateRemoteDesktopIcon)
    End Sub

    ''' <summary>
    ''' Unlike the Add methods, both Remove methods skip a Nothing session instead of throwing.
    ''' </summary>
    Private Sub RemoveRDhandler(ByVal xArg As ExtendsChatArgs)
        If Not xArg.RD Is Nothing Then
            RemoveHandler xArg.RD.rdclose, New RemoteDesktop.rdcloseEventHandler(AddressOf OnRemoteDesktopClose)
            RemoveHandler xArg.RD.OnVoiceChatCall, New RemoteDesktop.OnVoiceChatCallEventHandler(AddressOf OnVoiceChatcall)
            RemoveHandler xArg.RD.updateRDIcon, New RemoteDesktop.updateRDIconEventHandler(AddressOf OnUpdateRemoteDesktopIcon)
            RemoveHandler xArg.RD.VoiceOrVideoTerminate, New RemoteDesktop.VoiceOrVideoTerminateEventHandler(AddressOf OnVoiceVideoTerminate)
            RemoveHandler xArg.RD.OnMuteMic, New RemoteDesktop.OnMuteMicEventHandler(AddressOf OnMuteMicIcon)
        End If
    End Sub

    Private Sub RemoveRDBhandler(ByVal xArg As ExtendsChatArgs)
        If Not xArg.RDB Is Nothing Then
            RemoveHandler xArg.RDB.rdclose, New RemoteDesktop.rdcloseEventHandler(AddressOf OnRemoteDesktopClose)
            RemoveHandler xArg.RDB.updateRDIcon, New RemoteDesktop.updateRDIconEventHandler(AddressOf OnUpdateRemoteDesktopIcon)
        End If
    End Sub

    Public Sub OnVideoDetach()
        Try
            BeginInvoke(New MethodInvoker(AddressOf VideoDetach))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub VideoDetach()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            VideoCloseInChat(xArg)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other On... handlers, this one calls Togglevideobuttons directly without
    ''' BeginInvoke, passing tag "G" and kind "RD".
    ''' </summary>
    Public Sub OnUpdateRemoteDesktopIcon()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            Togglevideobuttons(xArg, "G", "RD")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Passes the close details from the session object unchanged to RemoteDesktopClose on the
    ''' form's thread.
    ''' </summary>
    Public Sub OnRemoteDesktopClose(ByVal str As String, ByVal sender As Boolean, ByVal rdboth As Boolean)
        Try
            BeginInvoke(New MethodInvoker(Sub() RemoteDesktopClose(str, sender, rdboth)))
        Catch ex As Exception

        End Try
    End Sub

#End Region

End Class
