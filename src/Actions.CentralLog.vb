' Builds, sends and stores the client's chat history. RequestCentralLogOnly sends a request for
' saved history (mt=15), marking where local history ends. Incoming messages go SaveLog(xClient,
' msg) → ThreadSaveLog → thread pool → SaveLog(msg) → ParseMessageLog, then either the edit/delete
' path or SaveLogDetail → ParseLogToDTOLog → OMLOGDB.InsertUserLogTable. The shared flag
' CHATLOG_SAVE gates most of this, and ExClient.Client supplies the own jid, user id and display
' name throughout. An edit whose target row is not stored yet is parked as an "EDITEDMESSAGE" task
' and replayed later through ReSaveEditLog.
Imports OM.Common.Modcommon
Imports OM.Common
Imports OM.OMDB.DAL
Imports OM.OMDB.DTO
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.advanced
Imports OM.Common.DTO
Imports OM.Client
Imports OM.User
Imports OM.OMDB.BLL
Imports OM.RD.BLL
Imports OM.ChatCommands
Imports OM.OMDB
Imports System.Text
Imports OM.Common.OM_Constant
Imports OM.Common.DTO.MSNEmoticon
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports System.IO
Imports OM.File
Imports OM.RD
Imports System.Net.NetworkInformation
Imports System.Threading
Imports TortaTro.View
Imports TortaTro.Integration.REST
Imports System.Net.Http
Imports Newtonsoft.Json

Partial Friend NotInheritable Class Actions
#Region "Center Log"
    ''' <summary>
    ''' Returns True only when the stored update flag is "1". It clears and persists the flag before
    ''' asking for the latest version, so the next call does not request it again. Otherwise it runs
    ''' the queued "AUTOUPDATE" task and returns False. On an exception it logs and returns Nothing,
    ''' which reads as False when used as a Boolean.
    ''' </summary>
    Private Shared Function CheckAutoUpdateExists()
        Try
            Dim updateClientOptions As OM.Common.DTO.UpdateClientOptions = UserSettings.GetUpdateClientOptions
            If updateClientOptions.UpdateClient.Equals("1") Then
                updateClientOptions.UpdateClient = String.Empty
                UserSettings.SetUpdateClientOptions(updateClientOptions)

                'handle client update
                AutoUpdateClient.RequestLatestVersion()

                Return True
            End If

            ToDoTask.DoTask("AUTOUPDATE")
            Return False
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Clears the unread message IDs first, then sends a history request with both optional flags
    ''' left False, so a full log request is sent rather than a count-only or sync request.
    ''' </summary>
    Public Shared Sub RequestCentralLog(ByVal xClient As XMPPClient)
        Try
            Call ClearUnreadMessageIDs()

            Call RequestCentralLogOnly()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the history starting point in priority order. First comes the stored last-sync
    ''' message id. Next come the IDs of the last locally logged messages from ChatLogHelper. If
    ''' neither exists, it asks for a one-day window. When chat logging is off, it asks only for
    ''' offline messages.
    ''' </summary>
    Public Shared Sub RequestCentralLogOnly(Optional ByVal msgCountOnly As Boolean = False, Optional ByVal isSyncLog As Boolean = False)
        Try
            ' Prepares ChatLogHelper's queue before its last-message IDs are read here and cleared
            ' at the end of this method.
            Call ChatLogHelper.InitQueue()

            Dim xMessage As New Message
            Dim LasyMsgID As String = String.Empty
            LasyMsgID = OMDB.GetSettingsValue("LastSyncMessageID ", "", True)
            Dim logDetails() As RequestLogDetails = ChatLogHelper.GetLastMessageID()

            xMessage.Type = MessageType.Normal
            xMessage.From = ExClient.Client.MyJid
            xMessage.SetAttribute("mt", 15)  'request save log

            If msgCountOnly Then
                xMessage.SetAttribute("mcnt", 1)
            End If

            If isSyncLog Then
                ' Resets the shared END_CHAT_LOG flag so a sync request starts as not finished.
                END_CHAT_LOG = False
                xMessage.SetAttribute("synclog", 1)
            End If

            If CHATLOG_SAVE Then
                ' With no local log rows, a stored last-sync id is discarded and cleared. The
                ' request then falls to the one-day window instead of resuming from an id whose
                ' rows are gone.
                If logDetails Is Nothing OrElse logDetails.Count = 0 Then
                    LasyMsgID = String.Empty
                    ClearLastSyncMessageID()
                End If

                If Not String.IsNullOrEmpty(LasyMsgID) Then
                    xMessage.SetAttribute("mid", LasyMsgID) 'request last message id
                ElseIf logDetails IsNot Nothing AndAlso logDetails.Count > 0 Then
                    ' Example: last logged IDs "a" and "b" give mid="a", amid="a,b", and tdt set
                    ' to the UTC-formatted creation date of "a". Only element 0 supplies mid and
                    ' tdt.
                    xMessage.SetAttribute("mid", logDetails(0).MessageID) 'request last message id
                    xMessage.SetAttribute("amid", String.Join(",", logDetails.Select(Function(log) log.MessageID).ToArray()))
                    xMessage.SetAttribute("tdt", StringHelper.UTCFormatDate(logDetails(0).CreatedDate))
                Else
                    ' Fallback when nothing local marks a position: a one-day window, tagged with
                    ' the "win" os value.
                    xMessage.SetAttribute("mday", 1) '1 day
                    xMessage.SetAttribute("os", "win")
                End If
            Else
                ' Without chat logging, no position attributes are sent; only the offline flag is
                ' set.
                xMessage.SetAttribute("offline", 1) 'request bring user offline msg
            End If

            ' If Send throws, the catch skips both the "Message2" task and ClearLastMessageID, so
            ' the last IDs stay for a later attempt.
            Call ExClient.Client.Send(xMessage)

            Call ToDoTask.DoTask("Message2")

            ' Runs after the IDs were copied into "mid"/"amid", so clearing them cannot affect
            ' this request.
            Call ChatLogHelper.ClearLastMessageID()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub ClearOfflineMessageID()
        Try
            ' The shared list may not exist yet, so a Nothing list is left alone.
            If Not OFFLINE_FILE_LIST Is Nothing Then
                Call OFFLINE_FILE_LIST.Clear()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queues SaveLog on the thread pool and returns at once. Two messages queued in order can be
    ''' saved concurrently or out of order. Errors inside SaveLog are logged by SaveLog itself, not
    ''' here.
    ''' </summary>
    Private Shared Sub ThreadSaveLog(ByVal xClient As XMPPClient, ByVal msg As Message)
        Try
            ThreadPool.QueueUserWorkItem(Sub(m As Message) SaveLog(m), msg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' parse message log to xml message same as live tracker to get burge readed or marking it
    ''' </summary>
    Public Shared Function ParseLogToMessage(ByVal uLog As UserLog) As Message
        ' Type "S" marks a row sent by this user: From is the own jid and To the contact's JKey.
        ' Any other type is treated as received, with the direction reversed. If GetUser returns
        ' Nothing, reading JKey throws, and the catch logs and returns Nothing.
        Try
            If uLog Is Nothing Then
                Return Nothing
            End If
            Dim msg As New Message
            Dim user As LUser = UserCollection.GetUser(uLog.UserID)
            msg.Id = uLog.MessageID

            If uLog.Type = "S" Then
                msg.From = ExClient.Client.MyJid
                msg.To = user.JKey
            Else
                msg.From = user.JKey
                msg.To = ExClient.Client.MyJid
            End If

            msg.Body = uLog.Message
            ' The reply target travels as the "rid" attribute, the same attribute ParseMessageLog
            ' reads back into replaceId.
            If Not String.IsNullOrEmpty(uLog.ReplyMessageID) Then
                msg.SetAttribute("rid", uLog.ReplyMessageID)
            End If
            Return msg
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Collects flags from message attributes, then builds a SaveLogDetail through GetLogDetail in
    ''' one of two branches. The first covers one-to-one chat, normal and announcement messages. The
    ''' second covers group chat. Shared post-processing then fixes group direction, file defaults,
    ''' the default format and the peer flag. A message without From yields Nothing.
    ''' </summary>
    Public Shared Function ParseMessageLog(ByVal msg As Message) As SaveLogDetail
        Try
            If msg.From Is Nothing Then
                Return Nothing
            End If
            Dim logDetail As SaveLogDetail = Nothing
            Dim fromUserId As Integer
            Dim toUserId As Integer = 0
            Dim type, fromUser, toUser, color, title, msgId, msgBody, fileType, attName As String
            Dim isNotify, isFile, isPrivate, isHtml As Boolean
            Dim fileDescription As String = String.Empty

            Dim isUnread As Boolean = False
            Dim isSendAsUnread As Boolean = False
            Dim isVoiceCall As Boolean = False
            Dim isPluginFile As Boolean = False
            Dim isAck As Boolean = False
            Dim isServerDelivered As Boolean = False
            Dim replaceId As String = String.Empty
            Dim msgTime As DateTime
            Dim isEdit As Boolean = False

            ' "sunread" sets both unread and sent-as-unread. For received one-to-one and group
            ' messages, isUnread is later recomputed from the "unread" attribute.
            If msg.HasAttribute("sunread") Then
                isUnread = True
                isSendAsUnread = True
            End If

            If msg.HasAttribute("ack") Then
                isAck = True
            End If

            If msg.HasAttribute("ishtml") Then
                isHtml = msg.GetAttribute("ishtml").Equals("1")
            End If

            If msg.HasAttribute("rid") Then
                replaceId = msg.GetAttribute("rid")
            End If

            If msg.HasAttribute("fdescription") Then
                fileDescription = msg.GetAttribute("fdescription")
            End If

            ' The server's UTC timestamp becomes local time and is clamped to now, so a server
            ' clock ahead of the client cannot store future times. Example: dt five minutes ahead
            ' of local time → msgTime = Now. Without dt, the arrival time is used.
            If msg.HasAttribute("dt") Then
                msgTime = StringHelper.UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime 'For maintain server time
                If msgTime > Now() Then
                    msgTime = Now
                End If
            Else
                msgTime = Now
            End If

            msgId = msg.Id
            msgBody = msg.Body
            If msg.HasAttribute("ft") Then
                fileType = msg.GetAttribute("ft")
            End If

            ' Only fi="1" marks a file. The attachment name is then extracted from the body with
            ' RegexHelper.FileName.
            If msg.HasAttribute("fi") Then
                isFile = msg.GetAttribute("fi").Equals("1")

                If isFile AndAlso Not String.IsNullOrEmpty(msgBody) Then
                    attName = RegexHelper.FileName(msgBody)
                End If
            End If

            isVoiceCall = msg.HasAttribute("call")
            isPluginFile = msg.HasAttribute("pfi")

            Select Case msg.Type
                Case MessageType.Chat, MessageType.Normal, MessageType.Announcement
                    'Private Message/Announcement  have from and to attribute
                    fromUserId = UserID(msg.From.ToString)
                    toUserId = UserID(msg.To.ToString)
                    ' A "messageid" attribute overrides the stanza id as the stored message id.
                    If msg.HasAttribute("messageid") Then
                        msgId = msg.GetAttribute("messageid")
                    End If

                    ' In both branches toUserId ends up as the other party's id, which keys the
                    ' log row. For sent rows, ToName is the own display name and FromName is set
                    ' below to the contact's name. For received rows, FromName is the own display
                    ' name and ToName is the sender's name.
                    If fromUserId.Equals(ExClient.Client.UserId) Then
                        type = "S"
                        toUserId = toUserId
                        toUser = ExClient.Client.Displayname
                        Dim toXUser As LUser = UserCollection.GetUser(toUserId)

                        If toXUser IsNot Nothing Then
                            ' A sent message counts as server-delivered only when the recipient is
                            ' known and not Offline or Xa. An unknown recipient leaves it False.
                            Select Case toXUser.UserStatus
                                Case UserStatus.Offline, UserStatus.Xa
                                    'recipient is not available
                                Case Else
                                    isServerDelivered = True
                            End Select
                        End If

                    Else
                        type = "R"
                        toUserId = fromUserId
                        fromUser = ExClient.Client.Displayname
                        isUnread = msg.HasAttribute("unread")
                    End If
                    ' For an edit, the replace element's id becomes msgId. SaveLog can then find
                    ' and update the already stored row instead of inserting a new one.
                    Dim re As Element = msg.SelectSingleElement("replace")
                    If re IsNot Nothing Then
                        msgId = re.GetAttribute("id")
                        isEdit = True
                        'For edited log.
                    End If

                    If toUserId > 0 Then
                        Dim dtoUser As LUser = UserCollection.GetUser(toUserId)

                        If dtoUser IsNot Nothing Then
                            If fromUserId.Equals(ExClient.Client.UserId) Then
                                fromUser = dtoUser.Name
                            Else
                                toUser = dtoUser.Name
                            End If
                        End If
                    ElseIf type.Equals("S") AndAlso msg.HasAttribute("dest") Then
                        Dim values() As String = msg.GetAttribute("dest").Split(";")
                        Dim sbd As New StringBuilder()
                        For Each v As String In values
                            Dim ownerUser As LUser = UserCollection.GetUser(v)

                            If ownerUser IsNot Nothing Then
                                sbd.AppendFormat("{0};", ownerUser.Name)
                            End If
                        Next

                        If sbd.Length > 0 Then
                            sbd.Remove(sbd.Length - 1, 1)
                        End If
                        fromUser = sbd.ToString()
                    End If
                    Dim cTbl As String = OMLOGDB.CTableName(msgTime)

                    isNotify = msg.HasAttribute("notify")
                    color = String.Empty


                    ' API color and title are read only for notify messages; otherwise color stays
                    ' empty and title stays unset.
                    If isNotify Then
                        color = msg.GetAttribute("color")
                        title = msg.GetAttribute(ApiConstants.APITITLE)
                    End If


                    ' GetLogDetail takes its arguments by position, so any change to its signature
                    ' must keep this order. A Normal message type is passed as a flag in the
                    ' eighth position.
                    logDetail = GetLogDetail(msgTime, toUserId, type, fromUser, toUser, msgId, msgBody, msg.Type.Equals(MessageType.Normal), isFile, isUnread, isNotify, color, title, attName, String.Empty, isSendAsUnread, False, isVoiceCall, isPluginFile, fileType, replaceId, isServerDelivered, String.Empty, isAck, isEdit, String.Empty, False, False, False, False, String.Empty, isHtml)

                Case MessageType.GroupChat
                    'Private group message
                    Dim groupchatkey As String = msg.From.Bare
                    Dim isChatRoom As Boolean = msg.HasAttribute("chatroom")
                    'XMPP Client and Opensource
                    If isChatRoom Then
                        groupchatkey = msg.From.Bare
                        toUser = msg.From.Resource
                    Else
                        'OpenFire way to get temp chatroom name
                        If msg.From IsNot Nothing AndAlso msg.From.Resource IsNot Nothing AndAlso UserID(msg.From) = 0 Then
                            groupchatkey = msg.From.Bare
                            toUser = msg.From.Resource
                            'Live tracker way to get temp chatroom name
                        ElseIf msg.HasAttribute("gckey") Then
                            groupchatkey = msg.GetAttribute("gckey")
                            toUserId = UserID(msg.From)
                        Else
                            toUserId = msg.From.Resource
                        End If

                        If toUserId > 0 Then
                            ' The sender's own id resolves to the own display name; other IDs
                            ' resolve to the contact's name when known.
                            If toUserId.Equals(ExClient.Client.UserId) Then
                                toUser = ExClient.Client.Displayname
                            Else
                                Dim gChat As LUser = UserCollection.GetUser(toUserId)

                                If gChat IsNot Nothing Then
                                    toUser = gChat.Name
                                End If
                            End If
                        End If
                    End If
                    Dim re As Element = msg.SelectSingleElement("replace")

                    If re IsNot Nothing Then
                        ' Edited group messages take their id from GetMessageID(msg), so the edit
                        ' targets the stored group row.
                        msgId = GetMessageID(msg) 'This is to store the actal messageId
                        isEdit = True
                        'For edited log.
                    End If

                    Dim isHighlight As Boolean = msg.HasAttribute("notify")
                    color = String.Empty

                    ' "rightnotify" marks the entry and suppresses highlighting even when "notify"
                    ' is also present.
                    Dim is_marked As Boolean = msg.HasAttribute("rightnotify")
                    If is_marked Then isHighlight = False
                    isUnread = msg.HasAttribute("unread")
                    ' A subject turns the entry into a subject row whose text is the subject. A
                    ' "pluginid" gives an icon file name, e.g. pluginid "7" → "7.png".
                    If msg.Subject IsNot Nothing Then
                        isPrivate = True
                        msgBody = msg.Subject

                        Dim pIcons As String = msg.GetAttribute("pluginid")
                        If Not String.IsNullOrEmpty(pIcons) Then
                            attName = String.Format("{0}.png", pIcons)
                        End If
                    End If
                    If isHighlight Then
                        color = msg.GetAttribute("color")
                        title = msg.GetAttribute(ApiConstants.APITITLE)
                    End If

                    ' For group rows, direction is still unset here; the block below decides Type
                    ' by comparing FromName with the own display name.
                    logDetail = GetLogDetail(msgTime, toUserId, type, String.Empty, toUser, msgId, msgBody, False, isFile, False, isHighlight, color, title, attName, String.Empty, isSendAsUnread, False, isVoiceCall, isPluginFile, fileType, replaceId, False, String.Empty, isAck, isEdit, groupchatkey, True, isChatRoom, isPrivate, is_marked, String.Empty, isHtml)
            End Select
            If logDetail.IsGroupChat Then
                ' Group entries start unread only while the client is not authenticated. Received
                ' ones carrying "unread" are then forced unread.
                logDetail.IsUnread = Not ExClient.Client.Authenticated

                ' A Nothing FromName is normalized to empty so the Equals comparison below cannot
                ' fail.
                If logDetail.FromName Is Nothing Then
                    logDetail.FromName = String.Empty
                End If

                If logDetail.FromName.Equals(ExClient.Client.Displayname) Then
                    logDetail.Type = "S"
                Else
                    logDetail.Type = "R"

                    If msg.HasAttribute("unread") Then
                        logDetail.IsUnread = True
                    End If
                End If
            End If

            ' File defaults: a missing file name is parsed from the message text, and a missing
            ' mode becomes "file received" for "R" rows and "file sent" otherwise.
            If logDetail.IsFile Then    'chang file bit check to atached name
                If String.IsNullOrEmpty(logDetail.FileName) Then 'In case of offline file message
                    logDetail.FileName = RegexHelper.FileName(logDetail.Message)
                End If

                If String.IsNullOrEmpty(logDetail.FileMode) Then
                    If logDetail.Type = "R" Then
                        logDetail.FileMode = "file received"
                    Else
                        logDetail.FileMode = "file sent"
                    End If
                End If

                If Not String.IsNullOrEmpty(fileDescription) Then
                    logDetail.FileDescription = fileDescription
                End If
            End If

            ' The default format "Segoe UI|10|#000000" is stored as empty, so only non-default
            ' formats are saved.
            If logDetail.MsgFormat Is Nothing OrElse logDetail.MsgFormat.Equals("Segoe UI|10|#000000") Then
                logDetail.MsgFormat = String.Empty
            End If

            logDetail.IsPeer = False

            ' SaveLogDetail later overwrites IsPeer with the client's own peer flag, so this value
            ' lasts only until that call.
            If msg.HasAttribute("peer") Then
                logDetail.IsPeer = True
            End If

            Return logDetail
        Catch ex As Exception
            ' Logs under the "SaveLog2" tag and returns Nothing, which SaveLog treats as nothing
            ' to store.
            OM.Common.Func.LogData("SaveLog2", ex)
        End Try
    End Function

    ''' <summary>
    ''' Does nothing when chat logging is off or parsing yields Nothing. Edits never reach
    ''' SaveLogDetail: each edit either updates or deletes the stored row, or is parked for a retry.
    ''' All other messages are inserted through SaveLogDetail.
    ''' </summary>
    Public Shared Sub SaveLog(msg As Message)
        Try
            If Not Modcommon.CHATLOG_SAVE Then Exit Sub
            Dim logDetail As SaveLogDetail = ParseMessageLog(msg)
            If logDetail Is Nothing Then Exit Sub
            Dim cTbl As String
            If Not logDetail.IsGroupChat Then
                If logDetail.IsEdit Then
                    cTbl = OMLOGDB.CTableName(logDetail.CreatedTime)
                    If OMLOGDB.CheckLogExists(cTbl, logDetail.UserID, logDetail.messageId, logDetail.CreatedTime) = False AndAlso Not msg.HasAttribute("todotask") Then
                        Call ToDoTask.Add(ExClient.Client, "EDITEDMESSAGE", msg, False, False, 0)
                        Call ToDoIntervalTask.Add("EDITEDMESSAGE", AddressOf ReSaveEditLog, 3)
                    Else
                        ' An edit with an empty body deletes the stored row; a non-empty body
                        ' rewrites it.
                        If String.IsNullOrEmpty(msg.Body) Then
                            DeleteLog(logDetail.UserID, logDetail.messageId, logDetail.IsUnread)
                        Else
                            EditLog(logDetail.UserID, logDetail.messageId, logDetail.Message, logDetail.CreatedTime, logDetail.IsUnread, logDetail.IsClientDelivered, True, logDetail.IsAcknowledgement)
                        End If
                    End If
                    Exit Sub
                End If
            Else
                If Not logDetail.IsChatRoom Then
                    ' For non-chat-room groups, the sender's name is recorded against the group
                    ' key before any edit or insert.
                    Call OMLOGDB.AddGroupChatUser(New GroupChatUser() With {.GroupChatKey = logDetail.GroupChatKey, .DisplayName = logDetail.FromName, .CreatedDate = Now()})
                End If

                If logDetail.IsEdit Then
                    cTbl = OMLOGDB.CTableName(logDetail.CreatedTime)
                    If OMLOGDB.CheckGroupChatFileLogTable(cTbl, logDetail.GroupChatKey, logDetail.messageId, logDetail.CreatedTime) = False AndAlso Not msg.HasAttribute("todotask") Then
                        Call ToDoTask.Add(ExClient.Client, "EDITEDMESSAGE", msg, False, False, 0)
                        Call ToDoIntervalTask.Add("EDITEDMESSAGE", AddressOf ReSaveEditLog, 3)
                    Else
                        If String.IsNullOrEmpty(msg.Body) Then
                            DeleteGroupChatLog(logDetail.GroupChatKey, logDetail.messageId, False)
                        Else
                            EditGroupChatLog(logDetail.GroupChatKey, logDetail.messageId, logDetail.Message, logDetail.CreatedTime, False, False)
                        End If
                    End If
                    Exit Sub
                End If

            End If

            Call SaveLogDetail(logDetail)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the parked "EDITEDMESSAGE" tasks that SaveLog queued for edits whose target row was
    ''' missing.
    ''' </summary>
    Private Shared Sub ReSaveEditLog()
        Try
            Call ToDoTask.DoTask("EDITEDMESSAGE")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Public entry point for incoming messages; parsing and storing happen on a thread-pool
    ''' thread.
    ''' </summary>
    Public Shared Sub SaveLog(ByVal xClient As XMPPClient, ByVal msg As Message)
        Try
            ThreadSaveLog(xClient, msg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same asynchronous pattern as the message overload, but for a detail that is already built,
    ''' which skips ParseMessageLog.
    ''' </summary>
    Public Shared Sub ThreadSaveLog(logDetail As SaveLogDetail)
        Try
            ThreadPool.QueueUserWorkItem(Sub(l As SaveLogDetail) SaveLogDetail(l), logDetail)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when logging is off for a non-chat-room entry, and when an existing group file
    ''' row is updated instead. Exit Function leaves the default Boolean in both cases. It returns
    ''' True after an insert, and also after a logged exception. With logging off, chat-room entries
    ''' are still stored, but with an empty message.
    ''' </summary>
    Public Shared Function SaveLogDetail(ByVal logDetail As SaveLogDetail) As Boolean
        Try
            If Not Modcommon.CHATLOG_SAVE Then
                If Not logDetail.IsChatRoom Then
                    Exit Function
                End If
                logDetail.Message = String.Empty
            End If
            Dim cTbl As String = OMLOGDB.CTableName(logDetail.CreatedTime)

            If logDetail.IsGroupChat Then
                ' Group direction is recomputed here because details can arrive through
                ' ThreadSaveLog(logDetail) without passing through ParseMessageLog.
                If logDetail.FromName.Equals(ExClient.Client.Displayname) Then
                    logDetail.Type = "S"
                Else
                    logDetail.Type = "R"
                End If

                ' A non-edit group message whose id already has a group file row updates that row
                ' rather than inserting a duplicate.
                If Not logDetail.IsEdit AndAlso OMLOGDB.CheckGroupChatFileLogTable(cTbl, logDetail.GroupChatKey, logDetail.messageId, logDetail.CreatedTime) Then
                    OMLOGDB.UpdateGroupFileLogMessage(cTbl, logDetail.CreatedTime, logDetail.GroupChatKey, logDetail.messageId, False)
                    Exit Function

                End If
            End If

            ' Repeats ParseMessageLog's file and format defaults for details built elsewhere.
            If logDetail.IsFile Then    'chang file bit check to atached name
                If String.IsNullOrEmpty(logDetail.FileName) Then 'In case of offline file message
                    logDetail.FileName = RegexHelper.FileName(logDetail.Message)
                End If

                If String.IsNullOrEmpty(logDetail.FileMode) Then
                    If logDetail.Type = "R" Then
                        logDetail.FileMode = "file received"
                    Else
                        logDetail.FileMode = "file sent"
                    End If
                End If
            End If

            If logDetail.MsgFormat Is Nothing OrElse logDetail.MsgFormat.Equals("Segoe UI|10|#000000") Then
                logDetail.MsgFormat = String.Empty
            End If
            ' The stored peer flag always reflects this client, replacing any "peer" attribute
            ' value.
            logDetail.IsPeer = ExClient.Client.IsPeerClient
            OMLOGDB.InsertUserLogTable(cTbl, ParseLogToDTOLog(logDetail))
            ' The id is added to SyncMessageLog only after the insert call returns; an exception
            ' in the insert skips it.
            SyncMessageLog.Add(logDetail.messageId)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' A field-for-field copy into the database DTO. CreatedTime becomes a standard date string;
    ''' IsClientDelivered maps to IsDelivered and AttachedFiles to Files_Attached_Path.
    ''' </summary>
    Public Shared Function ParseLogToDTOLog(logDetail As SaveLogDetail) As UserLog
        Return New UserLog With { _
                .CreatedTime = ToStandardDateString(logDetail.CreatedTime), _
                .UserID = logDetail.UserID, _
                .Type = logDetail.Type, _
                .FromName = logDetail.FromName, _
                .ToName = logDetail.ToName, _
                .MsgFormat = logDetail.MsgFormat, _
                .MessageID = logDetail.messageId, _
                .Message = logDetail.Message, _
                .IsUnread = logDetail.IsUnread, _
                .IsEdit = logDetail.IsEdit, _
                .IsAnnouncement = logDetail.IsAnnouncement, _
                .IsFile = logDetail.IsFile, _
                .IsVoiceCall = logDetail.IsVoiceCall, _
                .IsApiNotify = logDetail.IsApiNotify, _
                .ApiColor = logDetail.ApiColor, _
                .ApiTitle = logDetail.ApiTitle, _
                .FileName = logDetail.FileName, _
                .FileMode = logDetail.FileMode, _
                .IsServerDelivered = logDetail.IsServerDelivered, _
                .IsPluginFile = logDetail.IsPluginFile, _
                .ReplyMessageID = logDetail.ReplyMessageID, _
                .IsDelivered = logDetail.IsClientDelivered, _
                .Files_Attached_Path = logDetail.AttachedFiles, _
                .IsPeer = logDetail.IsPeer, _
                .IsAcknowledgement = logDetail.IsAcknowledgement, _
                 .GroupChatKey = logDetail.GroupChatKey, _
                 .IsGroupChat = logDetail.IsGroupChat, _
                 .IsChatRoom = logDetail.IsChatRoom, _
                 .IsGroupchatSubject = logDetail.IsGroupChatSubject, _
                 .IsRightsideNotify = logDetail.IsRightSideNotify, _
                 .FileDescription = logDetail.FileDescription, _
                 .IsHtml = logDetail.IsHtml _
            }
    End Function

    ''' <summary>
    ''' Builds a received group file row from a file-transfer IQ. "orghash" is preferred over "hash"
    ''' as the message id, the sender nickname comes from the resource, and the message text is the
    ''' SI element's file name. Without an SI child, the access fails, and the method logs and
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function ParseFileMessageIQ(iq As IQ) As UserLog
        Try
            Dim logDetail As New UserLog With {.Type = "R", .CreatedTime = Now}

            If iq.HasAttribute("dt") Then  'For maintain server time
                logDetail.CreatedTime = StringHelper.UTCFormatDate(iq.GetAttribute("dt")).ToLocalTime
            End If
            logDetail.GroupChatKey = iq.From.Bare

            If iq.HasAttribute("orghash") Then
                logDetail.MessageID = iq.GetAttribute("orghash")
            ElseIf iq.HasAttribute("hash") Then
                logDetail.MessageID = iq.GetAttribute("hash")
            End If

            logDetail.FromName = iq.From.Resource
            Dim xSI As OM.Packet.protocol.advanced.SI = TryCast(iq.SelectSingleElement(GetType(SI)), SI)
            logDetail.Message = xSI.File.Name

            logDetail.IsGroupChat = True
            logDetail.IsChatRoom = False
            logDetail.IsFile = True
            logDetail.IsPeer = False

            Return logDetail
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Offline messages are always stored as sent ("S") and as neither server- nor
    ''' client-delivered, with the peer flag taken from this client. The group key is ToName for
    ''' chat rooms and "" otherwise, and CreatedTime is converted to a DateTime before standard
    ''' formatting.
    ''' </summary>
    Public Shared Function ParseOfflineLogToDTOLog(logDetail As OfflineMessage) As UserLog
        Return New UserLog With { _
                .CreatedTime = ToStandardDateString(CToDateTime(logDetail.CreatedTime)), _
                .UserID = logDetail.UserID, _
                .Type = "S", _
                .FromName = logDetail.FromName, _
                .ToName = logDetail.ToName, _
                .MsgFormat = logDetail.Format, _
                .MessageID = logDetail.MessageID, _
                .Message = logDetail.Message, _
                .IsUnread = logDetail.IsUnread, _
                .IsEdit = logDetail.IsEdit, _
                .IsAnnouncement = logDetail.IsAnnouncement, _
                .IsFile = logDetail.IsFile, _
                .FileName = logDetail.FileName, _
                .FileMode = logDetail.FileMode, _
                .IsServerDelivered = False, _
                .ReplyMessageID = logDetail.ReplyMessageID, _
                .IsDelivered = False, _
                .Files_Attached_Path = logDetail.FilesAttached, _
                .IsPeer = ExClient.Client.IsPeerClient, _
                .IsAcknowledgement = logDetail.IsAcknowledgement, _
                 .GroupChatKey = IIf(logDetail.IsChatRoom, logDetail.ToName, ""), _
                .IsChatRoom = logDetail.IsChatRoom, _
                .FileDescription = logDetail.FileDescription _
            }
    End Function
#End Region
End Class
