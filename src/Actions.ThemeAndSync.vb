' Shared helpers that keep client state, local storage and the server or the Task plugin in step.
' Changing the theme saves it to the registry, sets IS_DARK_THEME and then notifies the UI. A
' personal message is sent as a presence and then mirrored on the client, the user list and the
' main form. Sync IDs are kept as database settings, and the clear methods chain to the matching
' save methods. Every method except IsSyncTime catches its exceptions and hands them to LogData,
' so callers never see failures.
#Region "Option/Imports "

Imports OMDB.DTO

#End Region

Partial Friend NotInheritable Class Actions

#Region "Theme"

#Region "Change Theme"

    ''' <summary>
    ''' Change theme and update registry
    ''' </summary>
    Public Shared Sub ChangeTheme(ByVal val As Boolean)
        ' The registry is written first: if it throws, IS_DARK_THEME stays unchanged and no theme
        ' event is raised.
        Try
            RegistryHelper.SetDarkTheme(val)
            IS_DARK_THEME = val
            'raise theme change event
            Template.RaiseEvent_OnThemeChange()
            ' This runs last, so an exception from the event's handlers skips it and is only
            ' logged.
            frmUsers.SetDarkModeToMenu()
        Catch ex As Exception
            ex.LogData()
        End Try
    End Sub

#End Region

#End Region

#Region "Client Status "

#Region "Presence Format"
    Public Shared Sub SetAndSendPersonalMessage(ByVal pMessage As String)
        Try
            ' The current UserStatus goes out as Show, so the status is resent unchanged along
            ' with the new text.
            Dim pacPresence = New Packet.protocol.client.Presence
            pacPresence.Type = Packet.protocol.client.PresenceType.PersonalMessageChanged
            pacPresence.Show = ExClient.Client.UserStatus
            pacPresence.Status = pMessage
            'send packet
            ExClient.Client.Send(pacPresence)
            ' The local copies change only after Send returns; if Send throws, the client, user
            ' list and main form keep the old message.
            ExClient.Client.PersonalMessage = pMessage
            Dim myUserObj = UserCollection.GetUser(ExClient.Client.UserId)
            ' If the own user is missing from UserCollection, only the client value and the main
            ' form status are updated.
            If myUserObj IsNot Nothing Then
                myUserObj.PersonalMessage = pMessage
                frmUsers.ChangePersonalMessageAndStatus(myUserObj, UserStatus.None)
            End If

            frmMain.ChangeStatus()
        Catch ex As Exception
            ex.LogData()
        End Try
    End Sub
#End Region

#End Region

#Region "Sync Message "

    ''' <summary>
    ''' The settings key includes its trailing space, so any code that reads it back must use the
    ''' exact same string.
    ''' </summary>
    Public Shared Sub SaveLastSyncMessageID(ByVal lastMessageID As String)

        Try
            Modcommon.OMDB.SaveSettingstoDB("LastSyncMessageID ", lastMessageID)

        Catch ex As Exception
            ex.LogData()
        End Try
    End Sub

    ''' <summary>
    ''' Clears both the message and activity IDs by saving empty strings; chat-room IDs are left
    ''' alone and are cleared by ClearChatRoomLastSyncMessageID.
    ''' </summary>
    Public Shared Sub ClearLastSyncMessageID()

        Try
            SaveLastSyncMessageID(String.Empty)
            ClearLastActivitySyncMessageID()
        Catch ex As Exception
            ex.LogData()
        End Try
    End Sub

    Public Shared Sub SaveChatRoomLastSyncMessageID(ByVal roomKeyWithLastMessageIDs As String)
        Try
            ' When Modcommon.Is_Above_1_9_33_Server() is False, nothing is stored and no error is
            ' logged.
            If Not Modcommon.Is_Above_1_9_33_Server() Then Return
            Modcommon.OMDB.UpdateChatRoomLastMessageIDs(roomKeyWithLastMessageIDs)
        Catch ex As Exception
            ex.LogData()
        End Try
    End Sub

    Public Shared Sub ClearChatRoomLastSyncMessageID()

        Try
            Modcommon.OMDB.ClearChatRoomLastMessageIDs()
        Catch ex As Exception
            ex.LogData()
        End Try
    End Sub

    ''' <summary>
    ''' The key also carries a trailing space and is separate from the plain message sync ID.
    ''' </summary>
    Public Shared Sub SaveLastSyncActivityMessageID(ByVal lastMessageID As String)
        Try
            Modcommon.OMDB.SaveSettingstoDB("LastSyncActivityMessageID ", lastMessageID)
        Catch ex As Exception
            ex.LogData()
        End Try
    End Sub

    Public Shared Sub ClearLastActivitySyncMessageID()

        Try
            SaveLastSyncActivityMessageID(String.Empty)
        Catch ex As Exception
            ex.LogData()
        End Try
    End Sub

    Public Shared Function IsSyncTime() As Boolean
        'check is first login, if so skip sync and no ack
        Return Modcommon.IS_SYNC_LOG
    End Function

#End Region

#Region "Notify Message "

    ''' <summary>
    ''' True only when msg has a "notify" attribute exactly equal to "1"; a null message, a missing
    ''' attribute or a value such as "0" or "true" gives False.
    ''' </summary>
    Public Shared Function IsAPINotify(ByVal msg As Packet.protocol.client.Message)
        Dim notifyResult As Boolean = False

        Try
            If msg IsNot Nothing Then
                If msg.HasAttribute("notify") Then
                    Dim isapi = msg.GetAttribute("notify")
                    If isapi IsNot Nothing Then
                        notifyResult = isapi.Equals("1")
                    End If
                End If
            End If

        Catch ex As Exception
            ex.LogData()
        End Try
        Return notifyResult
    End Function

    ''' <summary>
    ''' Unlike IsAPINotify this defaults to True: only an alert attribute that is present with a
    ''' value other than "1" gives False, e.g. "0" gives False, while an absent attribute or null
    ''' msg gives True.
    ''' </summary>
    Public Shared Function IsAPIAlert(ByVal msg As Packet.protocol.client.Message)
        Dim alertResult As Boolean = True

        Try
            If msg IsNot Nothing Then
                If msg.HasAttribute(ApiConstants.ALERT) Then
                    Dim alert = msg.GetAttribute(ApiConstants.ALERT)
                    If alert IsNot Nothing Then
                        alertResult = alert.Equals("1")
                    End If
                End If
            End If

        Catch ex As Exception
            ex.LogData()
        End Try
        Return alertResult
    End Function
#End Region

#Region "Remove chat form's user item from database and userconrol"

    ''' <summary>
    ''' The name is trimmed only for the admin item; the untrimmed name is what
    ''' RemoveShortCutCommandUser receives.
    ''' </summary>
    Public Shared Sub RemoveUserChat(ByVal chatKey As String, name As String)
        Try
            Dim iq = New Packet.protocol.client.IQ
            ' From is the room key plus our display name as the resource, addressing the request
            ' as our room identity.
            iq.From = New Packet.Jid(String.Format("{0}/{1}", chatKey, ExClient.Client.Displayname))
            iq.To = New Packet.Jid(chatKey)
            iq.Type = Packet.protocol.client.IqType.set
            Dim qy = New Packet.protocol.iq.Admin()
            qy.AddItem(New Packet.protocol.iq.AdminItem() With {
                       .Nickname = name.Trim,
                       .Role = Packet.protocol.iq.RoomRole.None,
                       .Reason = "Removed"})
            iq.AddChild(qy)
            ExClient.Client.Send(iq)

            ' The IQ has already been sent, so the local updates below stop here when the tab has
            ' no extends arg or no chat form for chatKey.
            Dim exArg = Modcommon.ICHAT_TABS.GetExtendsArg(chatKey)
            If exArg Is Nothing Then Return
            Dim iForm = Modcommon.ICHAT_TABS.GetChatForm(chatKey)

            If iForm Is Nothing Then Return

            Modcommon.ICHAT_TABS.ChangeGroupChatTitle(iForm, exArg)
            Modcommon.ICHAT_TABS.GroupChatDisableSend(iForm, exArg)
            ExtendsGroupChat.RemoveShortCutCommandUser(iForm, exArg, name)
        Catch ex As Exception
            ex.LogData()
        End Try
    End Sub

#End Region

#Region "Send Packet to Task Plugin"
    ''' <summary>
    ''' The check is a case-sensitive substring test, so "Task" does not match; the body itself is
    ''' not forwarded, only a packet with fixed cmd and source attributes.
    ''' </summary>
    Public Shared Sub SyncTaskPlugin(ByVal body As String)
        Try
            'Send to Task plugin OM Header
            If Not body.Contains("task") Then Return
            Dim messagePacket As Packet.protocol.client.Message = New Packet.protocol.client.Message
            messagePacket.SetAttribute("cmd", 116)
            messagePacket.SetAttribute("source", "ot")
            PluginServices.SendMessageToPlugin("Task", messagePacket)
        Catch ex As Exception
            ex.LogData()
        End Try
    End Sub

    ''' <summary>
    ''' The packet goes only to the Task plugin, flagged createtask; chatroom=1 is added just for
    ''' rooms, and the task name travels as the body.
    ''' </summary>
    Public Shared Sub CreateMessageAsTask(ByVal fromJid As Packet.Jid, ByVal toJid As Packet.Jid, ByVal taskName As String, ByVal projectName As String, ByVal parentKey As String, isChatRoom As Boolean)
        Try
            Dim messagePacket = New Packet.protocol.client.Message
            messagePacket.From = fromJid
            messagePacket.To = toJid
            messagePacket.SetAttribute("createtask", "1")
            messagePacket.SetAttribute("source", "")
            messagePacket.SetAttribute("projectname", projectName)
            messagePacket.SetAttribute("parentkey", parentKey)
            If isChatRoom Then
                messagePacket.SetAttribute("chatroom", 1)
            End If
            messagePacket.Body = taskName
            'Send to Task plugin OM Header
            PluginServices.SendMessageToPlugin("Task", messagePacket)
        Catch ex As Exception
            ex.LogData()
        End Try
    End Sub

    ''' <summary>
    ''' Same shape as CreateMessageAsTask but flagged autocreatetask instead, and isChatroom
    ''' defaults to False.
    ''' </summary>
    Public Shared Sub AutoCreateTask(ByVal fromJid As Packet.Jid, ByVal toJid As Packet.Jid, ByVal taskName As String, ByVal projectName As String, ByVal parentKey As String, Optional ByVal isChatroom As Boolean = False)
        Try
            Dim messagePacket = New Packet.protocol.client.Message
            messagePacket.From = fromJid
            messagePacket.To = toJid
            messagePacket.SetAttribute("autocreatetask", "1")
            messagePacket.SetAttribute("source", "")
            messagePacket.SetAttribute("projectname", projectName)
            messagePacket.SetAttribute("parentkey", parentKey)
            If isChatroom Then
                messagePacket.SetAttribute("chatroom", 1)
            End If
            messagePacket.Body = taskName
            PluginServices.SendMessageToPlugin("Task", messagePacket)
        Catch ex As Exception
            ex.LogData()
        End Try
    End Sub

#End Region

#Region "Reset Web API Port and SSL"

    ''' <summary>
    ''' Expects "ssl^port", e.g. "1^8443" sets IS_SSL_WEB_API True and WEB_API_PORT 8443; a
    ''' non-numeric port makes TryParse set WEB_API_PORT to 0, and with no caret the index throws
    ''' after the SSL flag is already set.
    ''' </summary>
    Private Shared Sub ResetWebApi(ByVal data As String)
        Try
            Dim splitString = data.Split(Chr(94))
            IS_SSL_WEB_API = splitString(0).Equals("1")
            Int32.TryParse(splitString(1), WEB_API_PORT)
        Catch ex As Exception
            ex.LogData()
        End Try
    End Sub

#End Region

#Region "Voice/Video/DeskSTop Share Codec verify"

    Public Shared Sub GetVoiceCodecSettingsFromServer(ByVal xArg As ExtendsChatArgs, ByVal voicevideoCmd As Common.Commands.CAD, Optional ByVal arg1 As String = "")
        Try
            'send ping alert to server (mt=5)
            Dim pacMsg As New Packet.protocol.client.Message
            pacMsg.Type = Packet.protocol.client.MessageType.chat
            ' With no xArg the To field stays unset.
            If xArg IsNot Nothing Then
                pacMsg.To = xArg.SendKey
            End If

            pacMsg.From = ExClient.Client.MyJid

            pacMsg.SetAttribute("mt", 5)
            pacMsg.SetAttribute("cmd", 122)
            ' cmd2 carries the CAD value as an integer; ProcessVoiceCodecSettings switches on a
            ' cmd2 attribute to choose the request type.
            pacMsg.SetAttribute("cmd2", CInt(voicevideoCmd))
            If Not String.IsNullOrEmpty(arg1) Then
                pacMsg.SetAttribute("arg1", arg1)
            End If

            ExClient.Client.Send(pacMsg)

        Catch ex As Exception
            ex.LogData()
        End Try
    End Sub

    Public Shared Sub ProcessVoiceCodecSettings(ByVal msg As Packet.protocol.client.Message)
        Try
            If msg IsNot Nothing Then
                ' The body replaces VOICE_CODEC_SETTINGS before any routing, so later requests use
                ' the new settings.
                VOICE_CODEC_SETTINGS = msg.Body
            End If

            ' A message without From reloads the settings screen; otherwise it goes to the chat
            ' form of the sender's bare JID, and it is dropped if no such form is open.
            If msg.From Is Nothing Then
                Dim sForm = frmMain.GetSettingsScreen
                If sForm IsNot Nothing Then
                    sForm.LoadRDInit(True)
                End If
            Else
                Dim fromBareJid As String = msg.From.Bare

                'to check chatform is exists
                If Not ICHAT_TABS.IsChatFormExsits(fromBareJid) Then Return

                Dim chatForm = ICHAT_TABS.GetChatForm(fromBareJid)

                'voice cmd
                Dim cmd2 As Int16 = Val(msg.GetAttribute("cmd2"))
                Select Case cmd2
                    Case Common.Commands.CAD.desktopshare
                        chatForm.SendDesktopShareRequest(ICHAT_TABS.GetExtendsArg(chatForm, fromBareJid), msg, "")
                    Case Common.Commands.CAD.videocall
                        chatForm.SendVideoCallRequest(ICHAT_TABS.GetExtendsArg(chatForm, fromBareJid), msg)
                    ' Any cmd2 other than desktopshare or videocall starts a voice call request.
                    Case Else
                        chatForm.SendVoiceCallRequest(ICHAT_TABS.GetExtendsArg(chatForm, fromBareJid), msg)
                End Select

            End If
        Catch ex As Exception
            ex.LogData()
        End Try
    End Sub
#End Region

End Class
