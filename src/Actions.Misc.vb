' Members of Actions that its files call: file transfer key, long file name trimming and the incoming message dispatcher.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports OM.Client
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports OM.Common
Imports OM.User

Partial Friend NotInheritable Class Actions

    Private Const TRIM_FILE_NAME_LENGTH As Integer = 50

    ''' <summary>Key of a file transfer made from the IQ id and both addresses (MD5, hex), for transfers whose IQ carries no "filekey".</summary>
    Friend Shared Function BuildHash(id As String, fromJid As Jid, toJid As Jid) As String
        Dim text As String = String.Format("{0}|{1}|{2}", id, Convert.ToString(fromJid), Convert.ToString(toJid)).ToLowerInvariant()
        Using md5 As MD5 = MD5.Create()
            Dim sb As New StringBuilder()
            For Each b As Byte In md5.ComputeHash(Encoding.UTF8.GetBytes(text))
                sb.Append(b.ToString("x2"))
            Next
            Return sb.ToString()
        End Using
    End Function

    ''' <summary>A base name over 50 characters is cut to 50, followed by count (may be empty) and the extension; shorter names are returned unchanged.</summary>
    Friend Shared Function GetTrimFileName(fname As String, count As String) As String
        Dim baseName As String = Path.GetFileNameWithoutExtension(fname)
        If baseName.Length <= TRIM_FILE_NAME_LENGTH Then Return fname
        Return String.Concat(Left(baseName, TRIM_FILE_NAME_LENGTH), count, Path.GetExtension(fname))
    End Function

    ''' <summary>What follows the first 50 characters of the base name of a trimmed file name (empty when there is nothing).</summary>
    Friend Shared Function GetPostAppendOfTrimFileName(fname As String) As String
        Dim baseName As String = Path.GetFileNameWithoutExtension(fname)
        If baseName.Length <= TRIM_FILE_NAME_LENGTH Then Return String.Empty
        Return baseName.Substring(TRIM_FILE_NAME_LENGTH)
    End Function

    ''' <summary>Dispatches an incoming message to its handler: replies awaited by id, plugin messages, then by mt/cmd, then by type.</summary>
    Public Shared Sub ProcessMessage(xClient As XMPPClient, msg As Message)
        Try
            If msg Is Nothing Then Return
            Dim id = msg.Id
            If Not String.IsNullOrEmpty(id) AndAlso ToDoDelegateArgTask.CheckTaskExists(id) Then
                ToDoDelegateArgTask.DoTask(id, msg)
                Return
            End If
            If msg.HasAttribute("pluginid") Then
                MessageGrabber.OnElement(msg)
                Return
            End If
            If ServerPluginServices.ProcessMessage(msg) Then Return
            ' Call control, also in group chats and from my other devices: remote desktop, video, voice.
            Select Case msg.GetAttributeInt("cmd")
                Case Commands.CAD.desktopshare : RemoteDesktop(msg) : Return
                Case Commands.CAD.videocall : Videochat(msg) : Return
                Case Commands.CAD.StartVoiceCall : Voicechat(msg) : Return
            End Select
            Select Case msg.GetAttribute("mt")
                Case "2"
                    Voicechat(msg)
                    Return
                Case "16"
                    If msg.GetAttributeInt("cmd") = ContentModifiedOwnerCommand.UpdatePhotoKey Then RoomProfileHelper.ProcessRoomProfile(msg)
                    Return
                Case "14", "15"
                    ChatLogHelper.ProcessSyncMessage(msg)
                    Return
                Case "5"
                    Select Case msg.GetAttributeInt("cmd")
                        Case 41, 52, 53 : AutoUpdateClient.CheckLatestVersion(msg)
                        Case 66 : ProcessDownloadFileRequest(msg)
                        Case 67 : ProcessDownloadFileResponse(msg)
                        Case 69 : ProcessTempGroupChat(msg)
                        Case 70 : ResponseOTRUsers(msg)
                        Case 71 : ProcessOTRUsers(msg)
                        Case 74 : UpdateReadMessages(msg)
                        Case 80 : AddGroupChatUsers(msg)
                        Case 82 : If String.IsNullOrEmpty(msg.Body) Then SendGroupChatHistory(msg) Else ChatLogHelper.AddQueueAndCheck(msg)
                        Case 101 : If msg.HasAttribute("esid") Then RequestDeviceInfo(msg) Else ResponseDeviceInfo(msg)
                        Case 108 : ProcessActiveVoiceChat(msg)
                        Case 122 : ProcessVoiceCodecSettings(msg)
                        Case CommandType.ViewFilesLog : RequestViewLog()
                        Case CommandType.ChatRoomList : ChatRoom.RequestChatRoomLog(msg)
                        Case Else : LogData(String.Format("ProcessMessage: no handler for cmd {0}", msg.GetAttribute("cmd")))
                    End Select
                    Return
            End Select
            If msg.HasAttribute("bulk") Then
                ProcessUserPresence(msg)
                Return
            End If
            If msg.From Is Nothing Then Return
            ' Messages that come before the user list is there (offline ones at sign-in) wait for it: SetReceivedPresense runs them.
            If Not xClient.ReceivedPresense Then
                ToDoTask.Add(xClient, "Message", msg)
                Return
            End If
            Dim invite = msg.SelectSingleElement("x")
            If invite IsNot Nothing AndAlso invite.Namespace = "http://jabber.org/protocol/muc#user" AndAlso invite.SelectSingleElement("invite") IsNot Nothing Then
                ICHAT_TABS.OpenGroupChat(msg.From.BareJid, True)
                Return
            End If
            Dim key As String = msg.From.Bare
            Select Case msg.Type
                Case MessageType.chat, MessageType.normal
                    ' Typing notices, receipts and subject changes carry no body: they go to an open chat only.
                    If msg.Body Is Nothing Then
                        Dim cf As ChatMaster = GetChatForm(key)
                        If cf IsNot Nothing Then cf.ProcessMessage(msg, key)
                        Return
                    End If
                    Dim u = UserCollection.GetUser(UserID(msg.From))
                    If u IsNot Nothing Then ICHAT_TABS.OpenChatWindow(u, msg, , , , , , , True)
                Case MessageType.groupchat
                    If msg.HasAttribute("chatroom") Then
                        ' The helper saves room messages; an open room window shows them too.
                        If msg.Body IsNot Nothing Then NewMessageChatroomHelper.AddQueueAndCheck(msg)
                        Dim rf As ChatMaster = If(ICHAT_TABS.IsGroupChatFormExsits(key), ICHAT_TABS.GetGroupChatForm(key), Nothing)
                        If rf IsNot Nothing Then rf.ProcessMessage(msg, key)
                    Else
                        Dim cf As ChatMaster = If(ICHAT_TABS.IsGroupChatFormExsits(key), ICHAT_TABS.GetGroupChatForm(key), Nothing)
                        If cf Is Nothing AndAlso msg.Body IsNot Nothing Then cf = ICHAT_TABS.OpenGroupChat(msg.From.BareJid, True)
                        If cf IsNot Nothing Then cf.ProcessMessage(msg, key)
                    End If
            End Select
        Catch ex As Exception
            LogData("ProcessMessage", ex)
        End Try
    End Sub

End Class
