' Buffers chat log messages from the server, turns them into user log entries and then opens chat
' windows for conversations with unseen messages. InitQueue resets the shared state, loads the
' last-read or last-activity markers and creates the queue. ProcessSyncMessage routes incoming
' messages into the queue. When the announced count is reached or the scheduled task fires,
' ProcessQueue drains the queue through SaveQueue, asks the server for read state using the
' markers, and clears them. Saved logs kept in _userLogs feed OpenChatWindows, while
' earlier-message pages that are not saved locally wait in _serverUserLogs until they are taken
' per user or room.
Imports System.Threading
Imports OM
Imports System.Web
Imports OM.Common
Imports OM.Common.TaskComponent
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.User
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports TortaTro.Actions
Imports System.Net.Security
Imports OM.Packet
Imports System.Text
Imports OM.File

Public Class ChatLogHelper

    ''' <summary>
    ''' Nothing until InitQueue runs; while it is Nothing, AddQueue and AddQueueAndCheck write each
    ''' message straight to the database instead of batching.
    ''' </summary>
    Private Shared _elementQueue As Queue(Of Message)
    ''' <summary>
    ''' Holds the batch last stored by SaveQueue plus entries from AddUserLog. OpenChatWindows and
    ''' GetServerGroupChatLogs read it, and both replace or shrink it.
    ''' </summary>
    Private Shared _userLogs As List(Of UserLog)
    ''' <summary>
    ''' Earlier-message logs kept only in memory when CHATLOG_SAVE is off; GetServerUserLogs and
    ''' GetServerRoomLogs remove what they return.
    ''' </summary>
    Private Shared _serverUserLogs As List(Of UserLog)
    Private Shared _sendLastReadMessageIDs() As String
    Private Shared _receiveLastReadMessageIDs() As String
    Private Shared _ackLastMessageIDs() As String
    ''' <summary>
    ''' Keys of chats opened by OpenChatWindows, filled only while its loop runs and cleared at its
    ''' start and end.
    ''' </summary>
    Private Shared _newChats As New List(Of String)
    Private Shared _activityLog As ActivityLog
    Private Shared _groupChatAckLastMessage As LastChatRoomLog
    Private Shared _ackUserID As Long
    ''' <summary>
    ''' Number of log entries the server announced through "lcnt"; 0 means no count is known, so the
    ''' batch is only ever flushed by the scheduled task.
    ''' </summary>
    Private Shared _totLogs As Short
    ''' <summary>
    ''' Set by AddUserLog so that the next InitQueue keeps _userLogs instead of discarding it.
    ''' </summary>
    Private Shared _newLogAdded As Boolean
    ''' <summary>
    ''' Lazy cache filled by KeepLastMessageID; ClearLastMessageID forces a reload on the next
    ''' GetLastMessageID call.
    ''' </summary>
    Private Shared _aLastMessageID() As RequestLogDetails
    ''' <summary>
    ''' Becomes True after the first full OpenChatWindows pass; afterwards ProcessQueue only reopens
    ''' windows and skips the read-state requests.
    ''' </summary>
    Private Shared _isDoneOpenChats As Boolean

    Public Shared Sub InitQueue()
        Try

            ' Entries added through AddUserLog since the last init survive this reset; otherwise
            ' the previous batch is dropped.
            If Not _newLogAdded Then
                _userLogs = Nothing
            End If

            _newLogAdded = False
            _isDoneOpenChats = False
            _serverUserLogs = Nothing
            ' Markers are cleared before loading so that a branch which loads nothing leaves them
            ' Nothing rather than stale.
            ClearValues()

            If Is_Above_1_5_0_Server() Then
                Dim lastID As String = Modcommon.OMDB.GetSettingsValue("LastSyncActivityMessageID ",, True)
                _activityLog = OMLOGDB.GetLastActivityMessageID(lastID)
                ' A stored id that matches no activity record is treated as invalid: the stored
                ' setting is cleared and the latest record is fetched without an id.
                If _activityLog Is Nothing AndAlso Not String.IsNullOrEmpty(lastID) Then
                    ClearLastActivitySyncMessageID()
                    _activityLog = OMLOGDB.GetLastActivityMessageID()
                End If
                ' The activity record carries a display name; the user id is resolved from it so
                ' that later requests can use it, and it is left unset when no user matches.
                If _activityLog IsNot Nothing AndAlso Not String.IsNullOrEmpty(_activityLog.DisplayName) Then
                    Dim u As LUser = UserCollection.GetUserByName(_activityLog.DisplayName)
                    If u IsNot Nothing Then
                        _activityLog.UserID = u.UserId
                    End If
                End If
            Else
                _sendLastReadMessageIDs = OMLOGDB.GetLastReadMessageID("S")
                _receiveLastReadMessageIDs = OMLOGDB.GetLastReadMessageID("R")
                _ackLastMessageIDs = OMLOGDB.GetAcknowledgementLastReadMessageID(_ackUserID)
                _groupChatAckLastMessage = OMLOGDB.GetAcknowledgementGroupChatLastReadMessageID()
            End If

            ' The queue is created last, so messages arriving before this point are still saved
            ' one by one by AddQueue.
            _elementQueue = New Queue(Of Message)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Function GetLastMessageID() As RequestLogDetails()
        ' Queries the database only on the first call after start or after ClearLastMessageID;
        ' later calls return the same array.
        If _aLastMessageID Is Nothing Then KeepLastMessageID()
        Return _aLastMessageID
    End Function

    Public Shared Sub KeepLastMessageID()
        Try
            _aLastMessageID = OMLOGDB.GetLastMessageID(OFFLINE_FILE_LIST.ToArray)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub ClearLastMessageID()
        Try
            _aLastMessageID = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub AddQueue(m As Message)
        Try
            If _elementQueue IsNot Nothing Then
                ' Enqueued without checking the announced count; the queue is drained later by
                ' SaveQueue.
                _elementQueue.Enqueue(m)
            Else
                SaveMessage(m)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub AddQueueAndCheck(m As Message)
        Try
            If _elementQueue IsNot Nothing Then
                _elementQueue.Enqueue(m)

                ' With _totLogs = 5, the fifth enqueued message finds Count = 5, cancels the
                ' pending task and processes at once. With fewer messages, or with _totLogs = 0,
                ' the task is re-registered with the value 3, which delays processing until
                ' messages stop arriving.
                If _totLogs > 0 AndAlso _elementQueue.Count >= _totLogs Then
                    ToDoIntervalTask.RemoveTask("CHATLOGPROCESSQUEUE")
                    TreadProcessQueue()
                Else
                    ToDoIntervalTask.Add("CHATLOGPROCESSQUEUE", AddressOf TreadProcessQueue, 3)
                End If
            Else
                SaveMessage(m)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub SetTotalLogCount(cnt As Short)
        _totLogs = cnt
    End Sub

    Public Shared Function QueueCount() As Short
        Try
            ' Returns 0 when no queue exists yet.
            Dim r As Short
            If _elementQueue IsNot Nothing Then r = _elementQueue.Count
            Return r
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Sub ClearQueue()
        Try
            If _elementQueue IsNot Nothing Then
                _elementQueue.Clear()
            End If
            ' Resetting the count keeps a later batch from being flushed early against an old
            ' total.
            _totLogs = 0
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub ClearValues()
        _sendLastReadMessageIDs = Nothing
        _receiveLastReadMessageIDs = Nothing
        _ackLastMessageIDs = Nothing
        _activityLog = Nothing
        _ackUserID = 0
    End Sub

    Public Shared Sub ClearNewChats()
        _newChats.Clear()
    End Sub

    Private Shared Sub AddNewChat(key As String)
        _newChats.Add(key)
    End Sub

    Public Shared Function CheckNewChatsExists(key As String) As Boolean
        Return _newChats.Contains(key)
    End Function

    Public Shared Sub TreadProcessQueue()
        Try
            ProcessQueue()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub TreadSaveSyncMessage(lastMessageId As String)
        Try
            ' Runs ProcessQueue on a thread-pool thread so that the caller does not wait for
            ' saving and window opening.
            ThreadPool.QueueUserWorkItem(Sub() ProcessQueue())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub OpenChatWindows(messageIDs() As String, Optional sendMessageIDs As List(Of String) = Nothing)
        Try
            ClearNewChats()

            ' Nothing is opened during sync time, but the new-chat list has already been cleared.
            If IsSyncTime() Then Exit Sub

            If _userLogs Is Nothing OrElse _userLogs.Count = 0 Then
                Exit Sub
            End If

            ' Group chat entries are handed to the group chat helper. They stay in _userLogs but
            ' are excluded below by the IsGroupChat filters.
            NewGroupChatHelper.OpenGroupChat(
                _userLogs.Where(
                    Function(m) m.IsGroupChat.Value
                                        ).
                                        ToList
                )

            ' Peer entries are dropped for good from _userLogs; IsPeer.Value throws for an entry
            ' whose IsPeer is Nothing, and the Catch then ends the whole pass.
            _userLogs = _userLogs.Where(Function(m) Not m.IsPeer.Value).ToList
            ' Entries whose id is in messageIDs count as seen; ProcessQueue passes an empty array,
            ' which makes every entry unseen.
            Dim unSeenLogs = _userLogs.Where(Function(m) Not messageIDs.Contains(m.MessageID)).ToList
            Dim userIDs = (From m In _userLogs Select m.UserID).Distinct.ToArray

            For Each userID As Long? In userIDs

                If userID.HasValue Then
                    Dim chatForm As ChatMaster = Nothing
                    Dim extargs As ExtendsChatArgs = Nothing
                    Dim u As LUser = UserCollection.GetUser(userID)

                    If u IsNot Nothing Then

                        ' The oldest and newest one-to-one entries for this user; last decides
                        ' below whether a new window is opened.
                        Dim [from] = (From m In _userLogs Where m.UserID = userID AndAlso Not m.IsGroupChat Order By m.CreatedTime).FirstOrDefault
                        Dim last = (From m In _userLogs Where m.UserID = userID AndAlso Not m.IsGroupChat Order By m.CreatedTime Descending).FirstOrDefault

                        If ICHAT_TABS.IsChatFormExsits(u.Key) Then
                            chatForm = ICHAT_TABS.GetChatForm(u.Key)
                        End If

                        If chatForm IsNot Nothing Then
                            extargs = ICHAT_TABS.GetExtendsArg(chatForm, u.Key)
                            Dim logs = (From m In _userLogs Where m.UserID = userID AndAlso Not m.IsGroupChat Order By m.CreatedTime).ToList

                            If logs IsNot Nothing Then
                                Dim lastUnreadCount As Integer

                                ' Entries whose ids appear in either list are marked read, and
                                ' their count is compared with the total below; without
                                ' sendMessageIDs the count stays 0.
                                If sendMessageIDs IsNot Nothing AndAlso sendMessageIDs.Count > 0 Then
                                    Dim totUnreadMsg = (From m In logs Where sendMessageIDs.Contains(m.MessageID) OrElse messageIDs.Contains(m.MessageID)
                                                       Select m).ToList

                                    If totUnreadMsg IsNot Nothing Then
                                        lastUnreadCount = totUnreadMsg.Count

                                        For Each msg In totUnreadMsg
                                            msg.IsUnread = False
                                        Next

                                    End If
                                End If

                                chatForm.AppendLogsToHtml(extargs, logs)

                                ' Emoji conversion of the newest message is skipped only when
                                ' every appended entry was counted as read. For example, 4 logs
                                ' with 4 matches skip it, and 4 logs with 3 matches convert it.
                                If last IsNot Nothing AndAlso logs IsNot Nothing AndAlso logs.Count > 0 AndAlso lastUnreadCount <> logs.Count Then
                                    Dim lastMsg = ParseLogToMessage(last)
                                    If lastMsg IsNot Nothing Then
                                        chatForm.ChangeEmojiMsgToCodeIntab(extargs, lastMsg, False)
                                    End If
                                End If

                            End If
                        Else

                            Dim unReadLog As List(Of UserLog)

                            If unSeenLogs IsNot Nothing Then
                                ' Only received entries that are not yet seen lead to a new
                                ' window.
                                unReadLog = (From m In unSeenLogs Where m.UserID = userID AndAlso m.Type = "R" Order By m.CreatedTime Select m).ToList
                            End If

                            If unReadLog Is Nothing OrElse unReadLog.Count = 0 Then Continue For

                            ' Delivery reports go out for these entries even when the check below
                            ' decides not to open a window.
                            SendDisplayReport(unReadLog, u)

                            ' When the user's newest entry has type "S", no window is opened for
                            ' the older received entries.
                            If last Is Nothing OrElse last.Type <> "S" Then

                                ' Removes deleted messages in place, so a user whose unseen
                                ' entries were all deleted gets no window.
                                RemoveDeletedMessages(unReadLog)
                                If unReadLog.Count = 0 Then Continue For

                                chatForm = OpenChatWindow(u, False, True)
                                extargs = ICHAT_TABS.GetExtendsArg(chatForm, u.Key)
                                ' Recorded so that CheckNewChatsExists can report this chat while
                                ' the loop is still running.
                                AddNewChat(u.Key)

                                ' SaveQueue writes logs to the database only when CHATLOG_SAVE is
                                ' on. When it is off, the entries exist only in memory and are
                                ' appended to the new window here.
                                If [from] IsNot Nothing AndAlso CHATLOG_SAVE = False Then
                                    Dim logs = (From m In _userLogs Where m.UserID = userID AndAlso Not m.IsGroupChat Order By m.CreatedTime).ToList
                                    If logs IsNot Nothing AndAlso logs.Count > 0 Then
                                        chatForm.AppendLogsToHtml(extargs, logs)
                                    End If
                                End If

                            End If
                        End If

                    End If
                End If
            Next
            _isDoneOpenChats = True

            ClearNewChats()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A received entry that is an edit with an empty message counts as deleted. Every entry
    ''' sharing its MessageID is removed from the list in place, including the original message.
    ''' </summary>
    Public Shared Function RemoveDeletedMessages(unSeenLogs As List(Of UserLog))
        Try
            Dim uLogs = (From m In unSeenLogs Where m.Type = "R" AndAlso m.IsEdit AndAlso
                         String.IsNullOrEmpty(m.Message)
                        ).ToList

            If uLogs IsNot Nothing Then
                For Each u In uLogs

                    unSeenLogs.RemoveAll(Function(m) m.MessageID = u.MessageID)

                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Groups the message ids into one delivery report per log table, in list order. For example,
    ''' ids a and b in table T1 followed by c in T2 send "a,b" for T1 and then "c" for T2.
    ''' </summary>
    Private Shared Sub SendDisplayReport(unSeenLogs As List(Of UserLog), u As LUser)
        Try
            Dim tableName As String = String.Empty
            Dim lastTable As String = String.Empty
            Dim ids As New StringBuilder

            For Each m In unSeenLogs
                tableName = OMLOGDB.CTableName(CDate(m.CreatedTime))
                ' When the table changes, the trailing comma is removed and the ids gathered so
                ' far are sent for the previous table before a new batch starts.
                If Not String.IsNullOrEmpty(lastTable) AndAlso tableName <> lastTable Then
                    ids.Remove(ids.Length - 1, 1)
                    MessageAcknowledgement.SendDeliveryReport(u.JKey, ids.ToString, lastTable)
                    lastTable = tableName
                    ids.Clear()
                End If
                lastTable = tableName

                ids.AppendFormat("{0},", m.MessageID)
            Next

            ' Sends the last batch, which the loop leaves unsent.
            If ids.Length > 0 Then
                ids.Remove(ids.Length - 1, 1)
                MessageAcknowledgement.SendDeliveryReport(u.JKey, ids.ToString, lastTable)
                ids.Clear()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub ProcessQueue()
        Try
            ' The queue is always drained first, so _userLogs holds the new batch before any
            ' windows are opened.
            SaveQueue()

            If _isDoneOpenChats Then
                ' After the first pass, later batches only reopen windows, with no ids counted as
                ' seen. Exit Sub also skips ClearValues.
                OpenChatWindows(New String() {})
                Exit Sub
            Else

                ' The markers loaded by InitQueue are sent here, so InitQueue must have run before
                ' this call or the requests carry Nothing or 0.
                If Is_Above_1_5_0_Server() Then
                    ActivityLogHelper.RequestActivityLog(_activityLog)
                Else
                    RequestReadMessages("A", _ackLastMessageIDs, _ackUserID)
                    RequestReadMessages("S", _sendLastReadMessageIDs, 0)
                    RequestReadMessages("R", _receiveLastReadMessageIDs, 0)
                    ChatRoom.RequestAcknowledgedGroupChatMessageIDLog(_groupChatAckLastMessage)
                End If

            End If
            ' Markers are used once per sync and then dropped.
            ClearValues()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub ProcessPreviousMessageQueue(msg As Message)
        Try
            Dim j As String = String.Empty
            If msg.From IsNot Nothing Then
                j = msg.From.Bare
            End If

            ' Drains the queue in earlier-message mode: without CHATLOG_SAVE the page goes to
            ' _serverUserLogs; with it, the page is inserted into the database.
            SaveQueue(True)

            If CHATLOG_SAVE Then
                ' With saving on, the page is already in the database, so the in-memory batch is
                ' discarded.
                _userLogs = Nothing
            End If

            If ICHAT_TABS.IsGroupChatFormExsits(j) OrElse ICHAT_TABS.IsChatFormExsits(j) OrElse ToDoTask.IsNewMessageTask(msg.Id) Then
                Dim t = ToDoTask.GetTask(msg.Id)

                If t IsNot Nothing Then
                    ' The "tcnt" attribute is handed to the waiting task before it runs.
                    t.Arg1 = msg.GetAttribute("tcnt")
                    ToDoTask.DoTask(msg.Id)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub SaveQueue(Optional isPreviousMessage As Boolean = False)
        Try
            Dim lst As New List(Of UserLog)
            If _elementQueue IsNot Nothing AndAlso _elementQueue.Count > 0 Then

                ' Drains every queued message; entries that fail to parse or are skipped below are
                ' simply discarded.
                While True
                    If _elementQueue.Count <= 0 Then Exit While
                    Dim m = _elementQueue.Dequeue
                    Dim log = ParseMessageLog(m)

                    If log IsNot Nothing Then
                        Dim mid = log.messageId

                        ' A resent message ("retry") that already exists in its table is not
                        ' stored again.
                        If m.HasAttribute("retry") AndAlso OMLOGDB.CheckLogExists(OMLOGDB.CTableName(log.CreatedTime),
                                                                                  log.UserID,
                                                                                  log.messageId,
                                                                                  log.CreatedTime) Then
                            Continue While
                        End If

                        ' An edit is skipped when the same id already exists in its table with
                        ' identical message text.
                        If log.IsEdit AndAlso OMLOGDB.CheckLogExists(OMLOGDB.CTableName(log.CreatedTime),
                                                                     log.UserID,
                                                                     log.messageId,
                                                                     log.CreatedTime,
                                                                     log.Message
                                                                     ) Then
                            Continue While
                        End If

                        Dim eUserLog = ParseLogToDTOLog(log)

                        If eUserLog.IsGroupChat = False Then
                            ' For one-to-one entries, unread is set to the inverse of the peer
                            ' flag; group chat entries keep the value from parsing.
                            eUserLog.IsUnread = eUserLog.IsPeer = False
                        End If

                        ' Edits are always kept. Other entries are kept only if their id is not
                        ' already in this batch, and either the id is not in OFFLINE_FILE_LIST or
                        ' the entry is a file.
                        If eUserLog.IsEdit OrElse ((From ul In lst Where ul.MessageID = eUserLog.MessageID).Count = 0 AndAlso
                            (Not OFFLINE_FILE_LIST.Contains(eUserLog.MessageID) OrElse eUserLog.IsFile)) Then

                            ' During a normal sync, a received unread file entry with an offline
                            ' file on disk gets that file's first path as its attachment;
                            ' earlier-message pages skip this.
                            If If(Not isPreviousMessage, eUserLog.IsFile, False) AndAlso eUserLog.IsUnread AndAlso eUserLog.Type = "R" AndAlso
                                OfflineFileActions.CheckOfflineFileExists(eUserLog.MessageID) Then
                                Dim offlineFile As String = OfflineFileActions.GetOfflineFirstFilePath(eUserLog.MessageID)
                                If Not String.IsNullOrEmpty(offlineFile) Then
                                    eUserLog.FilesAttached = offlineFile
                                End If
                            End If

                            lst.Add(eUserLog)
                        End If
                    End If
                End While

                If Not isPreviousMessage Then
                    ' Only sync batches are trimmed against the sync message log; earlier-message
                    ' pages are kept whole.
                    TrimSyncLogs(lst)
                End If

                If Not CHATLOG_SAVE AndAlso isPreviousMessage Then
                    If _serverUserLogs Is Nothing Then
                        _serverUserLogs = lst
                    Else
                        _serverUserLogs.AddRange(lst)
                    End If
                    ' Returns before ClearQueue; the queue is already empty at this point.
                    Exit Sub
                End If

                If lst.Count > 0 Then
                    If CHATLOG_SAVE = True Then OMLOGDB.InsertUserLogTable(lst)
                    ' Replaces the previous _userLogs only when the batch is not empty, so an
                    ' all-skipped batch keeps the old entries.
                    _userLogs = lst
                End If

            End If

            ClearQueue()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes non-edit entries whose id is listed, one per line, in the sync message log. The log
    ''' file is deleted afterwards even when it was empty.
    ''' </summary>
    Private Shared Sub TrimSyncLogs(dtoUserLogs As List(Of UserLog))
        Try
            Dim log As String = SyncMessageLog.Read()

            If Not String.IsNullOrEmpty(log) Then
                Dim latestSyncLogs() As String = Split(log, vbCrLf)

                If latestSyncLogs.Count > 0 Then
                    dtoUserLogs.RemoveAll(Function(m) m.IsEdit = False AndAlso latestSyncLogs.Contains(m.MessageID))
                End If
            End If

            SyncMessageLog.DeleteFile()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub SaveMessage(m As Message)
        Try
            Dim log = ParseMessageLog(m)
            ' A message that does not parse into a log is dropped without any record.
            If log Is Nothing Then Exit Sub

            OMLOGDB.InsertUserLogTable(
                OMLOGDB.CTableName(log.CreatedTime),
                ParseLogToDTOLog(log)
                )
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the room's entries from _serverUserLogs and returns them oldest first, marked read;
    ''' returns Nothing when no server logs are held.
    ''' </summary>
    Public Shared Function GetServerRoomLogs(roomKey As String) As List(Of UserLog)
        Dim t As List(Of UserLog)
        Try
            If _serverUserLogs IsNot Nothing Then
                Dim roomLogs = (From u In _serverUserLogs Where u.GroupChatKey = roomKey Order By u.CreatedTime).ToList
                _serverUserLogs.RemoveAll(Function(u) u.GroupChatKey = roomKey)
                For Each u In roomLogs
                    u.IsUnread = False
                Next
                t = roomLogs
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return t
    End Function

    Public Shared Sub AddUserLog(uLog As UserLog)
        Try
            If _userLogs Is Nothing Then
                _userLogs = New List(Of UserLog)
            End If

            _userLogs.Add(uLog)
            _newLogAdded = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the group chat's entries out of _userLogs, oldest first, without changing their unread
    ''' flags; returns Nothing when _userLogs is Nothing.
    ''' </summary>
    Public Shared Function GetServerGroupChatLogs(key As String) As List(Of UserLog)
        Dim t As List(Of UserLog)
        Try
            If _userLogs IsNot Nothing Then
                Dim roomLogs = (From u In _userLogs Where u.GroupChatKey = key Order By u.CreatedTime).ToList
                _userLogs.RemoveAll(Function(u) u.GroupChatKey = key)
                t = roomLogs
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return t
    End Function

    Public Shared Function GetServerUserLogs(userID As Long) As List(Of UserLog)
        Try
            If _serverUserLogs IsNot Nothing Then
                ' The user's entries are taken out of the server list, so a second call for the
                ' same user returns an empty list.
                Dim logs = (From u In _serverUserLogs Where u.UserID = userID Order By u.CreatedTime).ToList
                _serverUserLogs.RemoveAll(Function(u) u.UserID = userID)

                Dim readLogs As List(Of UserLog)
                If _userLogs IsNot Nothing Then
                    ' A left anti-join: it selects the server entries whose MessageID has no match
                    ' in _userLogs. Only those are marked read below, and they are the same
                    ' objects that are returned in logs.
                    readLogs = (From s In logs Group Join ul In _userLogs On s.MessageID Equals ul.MessageID
                           Into loggroup = Group From lg In loggroup.DefaultIfEmpty Where lg Is Nothing Select s).ToList
                Else
                    readLogs = logs
                End If

                For Each u In readLogs
                    u.IsUnread = False
                Next

                ' Returns Nothing when no server logs are held.
                Return logs
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Routes the server's answers to a mt=15 log request: a month of central log ("clog") to ViewCentralLog, a history
    ''' download answer without file ("dlog") to the Download History window. A message with a body is a log entry: chat
    ''' room entries go to the chat room queue, entries of a pending earlier-messages request ("rqid") to the plain queue,
    ''' sign-in sync entries to the checked queue. Without a body, "lcnt" gives the number of entries that follow (0 ends
    ''' the sync at once) and the message whose id is a pending request closes that request: the request itself comes
    ''' back (todotask) and its chat window shows the page just saved (ChatMaster.LoadEarlierMessageLogs).
    ''' </summary>
    Public Shared Sub ProcessSyncMessage(msg As Message)
        Try
            Dim isRoom As Boolean = msg.HasAttribute("chatroom")
            If msg.HasAttribute("clog") Then
                ViewCentralLog.ProcessCentralLog(msg)
            ElseIf msg.HasAttribute("dlog") Then
                DownloadLogsHelper.ProcessNoLogs()
            ElseIf msg.HasAttribute("todotask") Then
                Dim key As String = msg.To.Bare
                ' A group chat window takes precedence over a one-to-one window with the same key.
                Dim cf As ChatMaster = If(ICHAT_TABS.IsGroupChatFormExsits(key), ICHAT_TABS.GetGroupChatForm(key), If(ICHAT_TABS.IsChatFormExsits(key), ICHAT_TABS.GetChatForm(key), Nothing))
                If cf IsNot Nothing Then cf.LoadEarlierMessageLogs(key, msg)
            ElseIf msg.Body IsNot Nothing Then
                ' The pending-request check comes before the chatroom check, so a room entry
                ' belonging to a pending earlier-messages request also goes to this plain queue.
                If ToDoTask.IsNewMessageTask(msg.GetAttribute("rqid")) Then
                    AddQueue(msg)
                ElseIf isRoom Then
                    NewMessageChatroomHelper.AddQueueAndCheck(msg)
                Else
                    AddQueueAndCheck(msg)
                End If
            ElseIf msg.HasAttribute("lcnt") Then
                ' The count is narrowed to Short to match SetTotalLogCount; a value outside the
                ' Short range raises an exception, which the Catch logs.
                Dim cnt As Short = CShort(msg.GetAttributeInt("lcnt"))
                If isRoom Then
                    NewMessageChatroomHelper.SetTotalLogCount(cnt)
                    If cnt = 0 Then NewMessageChatroomHelper.TreadProcessQueue()
                Else
                    SetTotalLogCount(cnt)
                    If cnt = 0 Then TreadProcessQueue()
                End If
            ElseIf ToDoTask.IsNewMessageTask(msg.Id) Then
                ProcessPreviousMessageQueue(msg)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
