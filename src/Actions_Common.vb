' Exchanges group chat history between clients, sends the local "PeerServer" folder to the user's
' own account, rebuilds the roster from the local database and reads message details out of the
' chat web views. RequestGroupChatPrevLogs sends a cmd 82 message whose From is the group key with
' the own user key as resource, and SendGroupChatHistory reads that same shape to answer with one
' cmd 82 chat message per missing log entry. ThreadSyncPeerMessage queues SyncPeerMessage, which
' zips the folder and starts a transfer; OnSyncFileCompleted then removes the folder and the zip.
' All of these share the ExClient.Client() connection and the PREVIOUS_GROUP_CHAT_MESSAGE and
' AM_PEER_SERVER switches.
Imports System.Runtime.InteropServices
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports OM.Common
Imports OM.OMDB.DTO
Imports OM.File
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol
Imports OM.Packet
Imports OM.Packet.protocol.iq
Imports TortaTro.modCommon
Imports plugin = TortaTro.Plugin
Imports TortaTro.FScreenCapture
Imports System.Threading
Partial Friend NotInheritable Class Actions


#Region "Previous group chat message"

    ''' <summary>
    ''' Does nothing when group chat history is switched off or the group belongs to a plugin. The
    ''' "mid" attribute is added only when a last message id exists locally; without it the
    ''' answering side sends its whole recent list.
    ''' </summary>
    Public Shared Sub RequestGroupChatPrevLogs(ByVal gchatKey As String, ByVal toJID As OM.Packet.Jid)
        Try

            If Not PREVIOUS_GROUP_CHAT_MESSAGE OrElse PluginServices.IsPluginGroupChat(gchatKey) Then
                Exit Sub
            End If

            Dim mId = OMLOGDB.GetLastMessagIDInGroupChat(gchatKey)

            Dim msg = New OM.Packet.protocol.client.Message
            msg.Type = OM.Packet.protocol.client.MessageType.loadroster
            msg.From = New Jid(String.Format("{0}/{1}", gchatKey, ExClient.Client().UserKey))
            msg.To = toJID
            msg.SetAttribute("cmd", 82)
            If Not String.IsNullOrEmpty(mId) Then
                msg.SetAttribute("mid", mId)
            End If
            ExClient.Client().Send(msg)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Answers a history request. The group key comes from the bare From, and the requester's key
    ''' comes from the From resource, which becomes the bare JID the replies go to.
    ''' </summary>
    Public Shared Sub SendGroupChatHistory(ByVal m As Message)
        Try
            Dim gKey = m.From.Bare
            If Not PREVIOUS_GROUP_CHAT_MESSAGE OrElse PluginServices.IsPluginGroupChat(gKey) Then
                Exit Sub
            End If

            Dim toJID = New Jid(m.From.Resource)
            Dim tsId = m.GetAttribute("tsid")
            Dim mId = m.GetAttribute("mid")
            Dim lst = OMLOGDB.GetGroupChatLogforRecentTab(gKey)
            If lst Is Nothing Then
                Exit Sub
            End If

            Dim currentLst As List(Of UserLog)
            ' Walks the log from the last entry backwards, collecting entries until the one
            ' matching "mid" is reached. The collected entries are then reversed so they keep the
            ' list's original order. Example: ids [a, b, c, d] with mid = b collect d, c, which
            ' reverses to c, d. If mid is not in the list, every entry is collected.
            If Not String.IsNullOrEmpty(mId) Then
                currentLst = New List(Of UserLog)

                For i As Integer = lst.Count - 1 To 0 Step -1
                    Dim u = lst(i)
                    If u.MessageID.Equals(mId) Then
                        Exit For
                    End If
                    currentLst.Add(u)
                Next
                If currentLst.Count > 0 Then
                    currentLst.Reverse()
                End If
            Else
                currentLst = lst
            End If

            ' An empty result, for example when mid matches the last entry, sends nothing.
            If currentLst Is Nothing OrElse currentLst.Count <= 0 Then Exit Sub

            For Each u In currentLst
                Dim msg = New Message()
                msg.Type = MessageType.chat
                msg.To = toJID
                ' The sender's name is put in the resource so the receiver can tell who wrote each
                ' replayed message.
                msg.From = New Jid(String.Format("{0}/{1}", gKey, u.FromName))
                msg.Body = u.Message
                msg.Id = u.MessageID
                msg.SetAttribute("ft", u.MsgFormat)
                ' The request's "tsid" is echoed back on each reply as "sid".
                If Not String.IsNullOrEmpty(tsId) Then
                    msg.SetAttribute("sid", tsId)
                End If
                If u.IsFile Then
                    msg.SetAttribute("fi", 1)
                End If
                If u.IsPluginFile Then
                    msg.SetAttribute("pfi", 1)
                End If
                If u.IsRightsideNotify Then
                    msg.SetAttribute("rightnotify", "1")
                End If
                If u.IsApiNotify Then
                    msg.SetAttribute("notify", "1")
                End If
                If Not String.IsNullOrEmpty(u.ApiTitle) Then
                    msg.SetAttribute("apititle", u.ApiTitle)
                End If
                If Not String.IsNullOrEmpty(u.ApiColor) Then
                    msg.SetAttribute("color", u.ApiColor)
                End If
                If u.IsVoiceCall Then
                    msg.SetAttribute("call", "1")
                End If
                If u.IsAcknowledgement Then
                    msg.SetAttribute("ack", "1")
                End If
                If u.IsHtml Then
                    msg.SetAttribute("ishtml", "1")
                End If
                If Not String.IsNullOrEmpty(u.ReplyMessageID) Then
                    msg.SetAttribute("rid", u.ReplyMessageID)
                End If


                ' The Delay child carries the entry's original creation time. If CDate cannot
                ' convert CreatedTime, the exception leaves the loop, so the remaining entries are
                ' not sent.
                Dim d = New x.Delay()
                d.From = msg.To
                d.Stamp = CDate(u.CreatedTime)
                msg.AddChild(d)

                ' Uses the same cmd value as the request built in RequestGroupChatPrevLogs.
                msg.SetAttribute("cmd", 82)
                ExClient.Client().Send(msg)
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A peer server never syncs. Other clients do the zipping and sending on a thread-pool thread,
    ''' so the caller is not blocked.
    ''' </summary>
    Public Shared Sub ThreadSyncPeerMessage()
        Try
            If AM_PEER_SERVER Then
                Exit Sub
            End If

            ThreadPool.QueueUserWorkItem(Sub() SyncPeerMessage())
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ' Sync peer message
    Private Shared Sub SyncPeerMessage()
        Try
            Dim peerServerPath As String = Path.Combine(FILE_PATH, "PeerServer")
            If Not Directory.Exists(peerServerPath) Then
                Exit Sub
            End If
            Dim zipPath As String = Path.Combine(TEMP_PATH, "PeerServer.zip")

            ' The old zip is deleted first, so the File.Exists check below only succeeds for an
            ' archive made by this run.
            Func.DeleteFile(zipPath)
            Dim fz As FastZip = New FastZip
            ' Recurses into subfolders, and an empty file filter takes every file.
            fz.CreateZip(zipPath, peerServerPath, True, "", "")

            If File.Exists(zipPath) Then
                Dim ft As FileTransfer = New FileTransfer
                ' The handler is attached before Init, so the completion cleanup runs when the
                ' transfer finishes.
                AddHandler ft.FileCompleted, AddressOf OnSyncFileCompleted
                ' The archive is sent to the client's own JID.
                ft.Init(ExClient.Client().MyJid, zipPath, "", True, "", False, "", "", 1, "", True, "", False, "", "", "", "", False, False, False, True, False, False, False, False, #1/1/1900#, "", "", "", False, "", False, False)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Cleanup after the sync transfer: the folder is deleted recursively, together with the
    ''' temporary zip. Nothing is deleted if the folder is already gone.
    ''' </summary>
    Private Shared Sub OnSyncFileCompleted()
        Try
            Dim peerServerPath As String = Path.Combine(FILE_PATH, "PeerServer")
            If Not Directory.Exists(peerServerPath) Then
                Exit Sub
            End If

            Directory.Delete(peerServerPath, True)
            Func.DeleteFile(Path.Combine(TEMP_PATH, "PeerServer.zip"))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a roster result IQ from the active users in the database and hands it to
    ''' ProcessRoster, as if it had come from the server. The group falls back from NewGroupName to
    ''' GroupName to "Others". Landing in "Others" or having no display name triggers a vCard
    ''' request for that user.
    ''' </summary>
    Public Shared Sub RosterFromDB(Optional ByVal skipCurrentUser As Boolean = False, Optional ByVal skipPresence As Boolean = False)
        Try
            Dim ulst = OMDB.GetActiveUserList()
            Dim iq As OM.Packet.protocol.iq.RosterIq = New OM.Packet.protocol.iq.RosterIq
            iq.Type = IqType.result
            iq.Query = New Roster()
            Dim ri As RosterItem
            For Each u In ulst
                Dim needVcardRequest As Boolean = False

                If String.IsNullOrEmpty(u.NewGroupName) Then
                    u.NewGroupName = u.GroupName
                End If

                If String.IsNullOrEmpty(u.NewGroupName) Then
                    u.NewGroupName = "Others"
                    needVcardRequest = True
                End If

                ' For the signed-in user, the client's UserKey, MyJid, shown name and group are
                ' refreshed from the database. When skipCurrentUser is set, that user is left out
                ' of the roster, nothing is refreshed and no vCard is requested.
                If u.ServerUserID = ExClient.Client().UserId Then
                    If skipCurrentUser Then Continue For

                    ExClient.Client().UserKey = u.UserKey
                    ExClient.Client().MyJid = New OM.Packet.Jid(ExClient.Client().UserKey)
                    frmMain.SetCurrentUserName(u.DisplayName)

                    ExClient.Client().Groupname = u.NewGroupName.Trim
                End If
                ri = New RosterItem
                ri.Name = u.DisplayName
                If String.IsNullOrEmpty(ri.Name) Then
                    needVcardRequest = True
                End If
                ri.Subscription = OM.Packet.protocol.iq.SubscriptionType.both
                ' The roster JID uses UserKey, or UserID when the key is empty.
                ri.Jid = New Jid(CStr(IIf(String.IsNullOrEmpty(u.UserKey), u.UserID, u.UserKey)))
                If u.UserPhoto IsNot Nothing Then
                    ri.SetAttribute("pk", u.UserPhoto.PhotoKey)
                End If
                If Not String.IsNullOrEmpty(u.PersonalMessage) Then
                    ri.SetAttribute("pmsg", u.PersonalMessage)
                End If
                ri.AddGroup(u.NewGroupName)

                ' Rank is written only when it is present and positive.
                If u.Rank IsNot Nothing AndAlso u.Rank > 0 Then
                    ri.SetAttribute("rank", u.Rank.ToString())
                End If

                iq.Query.AddChild(ri)

                If needVcardRequest Then
                    RequestVCard(ExClient.Client(), u.UserKey)
                End If
            Next

            ' The skippresence marker travels on the IQ so ProcessRoster receives the caller's
            ' choice.
            If skipPresence Then
                iq.SetAttribute("skippresence", "1")
            End If

            ProcessRoster(ExClient.Client(), iq)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads a chat-window message element. An id like "m_123" is reduced to its second part,
    ''' "123", which is also used to find the "b_123" element. The class name of that element's
    ''' first image is taken as the read state. On any error the partly filled details are still
    ''' returned.
    ''' </summary>
    Public Shared Function GetMessageDetails(ByVal chatForm As ChatMaster, ByVal ele As mshtml.IHTMLElement) As MessageDetails
        Dim mdetails = New MessageDetails()

        Try
            mdetails.MessageId = CStr(ele.getAttribute("id", 0))
            If Not String.IsNullOrEmpty(mdetails.MessageId) AndAlso mdetails.MessageId.Split("_"c).Length > 1 Then
                mdetails.MessageId = mdetails.MessageId.Split("_"c)(1)
            End If
            ' "tm" and "un" are copied only when the attribute is not DBNull.
            If Not IsDBNull(ele.getAttribute("tm", 0)) Then
                mdetails.MessageTime = CStr(ele.getAttribute("tm", 0))
            End If
            If Not IsDBNull(ele.getAttribute("un", 0)) Then
                mdetails.DisplayName = CStr(ele.getAttribute("un", 0))
            End If

            Dim div As HtmlElement = chatForm.webChat.Document.GetElementById(String.Format("b_{0}", mdetails.MessageId))
            If div IsNot Nothing Then
                mdetails.ReadClassName = div.GetElementsByTagName("img")(0).GetAttribute("className")
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        Return mdetails
    End Function

    ''' <summary>
    ''' Same extraction against the view-log window; a missing element yields empty details.
    ''' </summary>
    Public Shared Function GetViewlogMessageDetails(ByVal vlog As frmViewLog, ByVal ele As mshtml.IHTMLElement) As MessageDetails
        Dim mdetails = New MessageDetails()

        Try
            If ele Is Nothing Then Return mdetails

            mdetails.MessageId = CStr(ele.getAttribute("id", 0))
            If Not String.IsNullOrEmpty(mdetails.MessageId) AndAlso mdetails.MessageId.Split("_"c).Length > 1 Then
                mdetails.MessageId = mdetails.MessageId.Split("_"c)(1)
            End If
            If Not IsDBNull(ele.getAttribute("tm", 0)) Then
                mdetails.MessageTime = CStr(ele.getAttribute("tm", 0))
            End If
            If Not IsDBNull(ele.getAttribute("un", 0)) Then
                mdetails.DisplayName = CStr(ele.getAttribute("un", 0))
            End If

            Dim div As HtmlElement = vlog.webViewLog.Document.GetElementById(String.Format("b_{0}", mdetails.MessageId))
            If div IsNot Nothing Then
                mdetails.ReadClassName = div.GetElementsByTagName("img")(0).GetAttribute("className")
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        Return mdetails
    End Function

    ''' <summary>
    ''' Classifies a message. An address containing "conference." on either side means a chat room
    ''' (when the "chatroom" attribute is present) or a group chat. Key and display name are taken
    ''' from From when From is the conference side, otherwise from To.
    ''' </summary>
    Public Shared Function GetMessageTypeDetails(ByVal msg As Message) As MessageTypeDetails
        Dim result = New MessageTypeDetails()

        If (msg.From IsNot Nothing AndAlso msg.From.ToString().Contains("conference.")) OrElse
            (msg.To IsNot Nothing AndAlso msg.To.ToString().Contains("conference.")) Then

            If msg.HasAttribute("chatroom") Then
                result.IsChatRoom = True
            Else
                result.IsGroupChat = True
            End If

            If msg.From IsNot Nothing AndAlso msg.From.ToString().Contains("conference.") Then
                result.Key = msg.From.Bare
                result.DisplayName = msg.From.Resource
            ElseIf msg.To IsNot Nothing Then
                result.DisplayName = msg.To.Resource
                result.Key = msg.To.Bare
            End If

            Return result
        End If

        ' For a direct message, the key is the sender's bare JID. When that is empty, the full
        ' From string is used and later replaced by the known user's Key.
        Dim url As String = msg.From.Bare
        Dim noSrvreq As Boolean = False

        If String.IsNullOrEmpty(url) Then
            url = msg.From.ToString()
            noSrvreq = True
        End If
        Dim uid As Long = Modcommon.UserID(url)
        Dim tempU As LUser = UserCollection.GetUser(CInt(uid))

        If noSrvreq AndAlso tempU IsNot Nothing Then
            url = tempU.Key
        End If

        ' When the sender is the signed-in user, the result is switched to the recipient's id and
        ' key. For a serverless To, the key is again taken from the known user.
        If uid = ExClient.Client().UserId AndAlso msg.To IsNot Nothing Then
            uid = Modcommon.UserID(msg.To)
            url = msg.To.Bare.ToString()

            tempU = UserCollection.GetUser(CInt(uid))
            If msg.To.Server Is Nothing AndAlso tempU IsNot Nothing Then
                url = tempU.Key
            End If
        End If
        result.Key = url
        result.UserId = uid

        Return result
    End Function

    Public Shared Sub RequestActiveDevice(ByVal u As LUser)

    End Sub

    ''' <summary>
    ''' Looks up the sender by the numeric user part of From and stores the body as that user's
    ''' active device. An unknown user or an empty body changes nothing, and a non-numeric user part
    ''' is caught and logged.
    ''' </summary>
    Public Shared Sub ResponseActiveDevice(ByVal m As Message)
        Try
            Dim u As LUser = UserCollection.GetUser(CInt(CLng(m.From.User)))
            If u Is Nothing OrElse String.IsNullOrEmpty(m.Body) Then Exit Sub
            u.ActiveDevice = m.Body
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only offline messages flagged as edited are converted, marked unread and written to the user
    ''' log in one batch insert.
    ''' </summary>
    Private Shared Sub ReUpdateEditedOfflineMessage(ByVal msgLogLst As List(Of OfflineMessage))
        Try
            Dim offlineMsgs = (From m In msgLogLst Where m.IsEdit = True).ToList()

            If offlineMsgs Is Nothing OrElse offlineMsgs.Count = 0 Then Exit Sub

            Dim lst = New List(Of UserLog)
            For Each msg In offlineMsgs
                Dim u = ParseOfflineLogToDTOLog(msg)
                u.IsUnread = True
                lst.Add(u)
            Next

            If lst.Count > 0 Then
                OMLOGDB.InsertUserLogTable(lst)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region


End Class
