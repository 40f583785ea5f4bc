' Buffers incoming chatroom messages in a shared queue, writes them in batches to the log
' database, and then shows the new rows in group chat windows. Callers run InitQueue and feed
' messages through AddQueue or AddQueueAndCheck. ProcessQueue drains the queue either from a timed
' task or once the count set by SetTotalLogCount is reached. Draining parses each message, drops
' repeated IDs and rows the database already holds, inserts the rest, and keeps them in _userLogs.
' OpenChatroom then pairs those rows with the room keys registered through AddChatroom, and
' afterwards clears both lists.
Imports OM
Imports OM.Common
Imports OM.ChatCommands
Imports OM.Packet.protocol.client
Imports OM.OMDB.DTO

Public Class NewMessageChatroomHelper
    ''' <summary>
    ''' Nothing until InitQueue runs; while it is Nothing, incoming messages go straight to SaveLog
    ''' one by one instead of being batched.
    ''' </summary>
    Private Shared _elementQueue As Queue(Of Message)
    Private Shared _chatrooms As New List(Of String)
    ''' <summary>
    ''' Rows inserted by the last ProcessQueue run. OpenChatroom reads them, and ClearChatroom or a
    ''' sync-time exit resets them to Nothing.
    ''' </summary>
    Private Shared _userLogs As List(Of UserLog)
    ''' <summary>
    ''' Batch size that triggers immediate processing; zero turns the size check off, so each
    ''' message only re-registers the timed task.
    ''' </summary>
    Private Shared _totLogs As Int16

    Public Shared Sub InitQueue()
        If _elementQueue Is Nothing Then
            _elementQueue = New Queue(Of Message)
        End If
    End Sub

    Public Shared Sub AddQueue(m As Message)
        Try
            If _elementQueue IsNot Nothing Then
                _elementQueue.Enqueue(m)
            Else
                SaveLog(Client, m)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub AddQueueAndCheck(m As Message)
        Try
            If _elementQueue IsNot Nothing Then
                _elementQueue.Enqueue(m)
                ' Example with _totLogs = 3: the first two messages register the timed task, and
                ' the third cancels that task by name and drains the queue at once.
                If _totLogs > 0 AndAlso _elementQueue.Count >= _totLogs Then
                    ToDoIntervalTask.RemoveTask("CHATROOMLOGPROCESSQUEUE")
                    TreadProcessQueue()
                Else
                    ToDoIntervalTask.Add("CHATROOMLOGPROCESSQUEUE", AddressOf TreadProcessQueue, 2)
                End If
            Else
                SaveLog(Client, m)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub SetTotalLogCount(cnt As Int16)
        _totLogs = cnt
    End Sub

    Public Shared Sub ClearQueue()
        Try
            ' Assigning Nothing to an Int16 gives 0, which disables the batch-size trigger until
            ' SetTotalLogCount is called again.
            _totLogs = Nothing
            If _elementQueue Is Nothing Then Exit Sub

            _elementQueue.Clear()
            ' The queue itself is dropped, not just emptied, so later messages go to SaveLog until
            ' InitQueue runs again.
            _elementQueue = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Function QueueCount() As Int16
        Try
            ' The function returns 0 when no queue exists, and also 0 after logging any exception.
            Dim iCount As Int16 = Nothing
            If _elementQueue IsNot Nothing Then
                iCount = _elementQueue.Count
            End If

            Return iCount
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Sub TreadProcessQueue()
        Try
            ProcessQueue()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub ProcessQueue()
        Try
            If _elementQueue Is Nothing Then Exit Sub
            Dim dtoUserLogs As New List(Of UserLog)
            Dim savedTexts As New List(Of Tuple(Of UserLog, String))

            If _elementQueue.Count > 0 Then
                Do While (_elementQueue.Count > 0)
                    Dim l = ParseMessageLog(_elementQueue.Dequeue())
                    ' Messages that ParseMessageLog cannot turn into a log are skipped.
                    If l Is Nothing Then Continue Do

                    Dim dto As UserLog = ParseLogToDTOLog(l)
                    ' AndAlso binds tighter than OrElse. Edits are always kept. Other rows are
                    ' kept only if their MessageID is not already in this batch and they are
                    ' either not in OFFLINE_FILE_LIST or are file rows. Example: two plain rows
                    ' with ID 7 keep only the first.
                    If dto.IsEdit = True OrElse dtoUserLogs.Where(Function(log) log.MessageID = dto.MessageID).Count = 0 AndAlso _
                            (Modcommon.OFFLINE_FILE_LIST.Contains(dto.MessageID) = False OrElse dto.IsFile = True) Then
                        ' With chat-log saving off, the row is still stored, but without its text.
                        ' The text is put back after the insert so the windows can show it.
                        If CHATLOG_SAVE = False Then savedTexts.Add(Tuple.Create(dto, dto.Message)) : dto.Message = String.Empty
                        dtoUserLogs.Add(dto)
                    End If
                Loop

                If dtoUserLogs.Count > 0 Then
                    ' Rows whose IDs the database already has are removed. _userLogs gets only
                    ' what remains, or Nothing if trimming failed.
                    dtoUserLogs = TrimUserLogs(dtoUserLogs)
                    If dtoUserLogs IsNot Nothing AndAlso dtoUserLogs.Count > 0 Then OMLOGDB.InsertUserLogTable(dtoUserLogs)
                    For Each saved In savedTexts
                        saved.Item1.Message = saved.Item2
                    Next

                    _userLogs = dtoUserLogs
                End If
            End If

            ' This runs even when nothing was dequeued, so every pass ends with the queue set to
            ' Nothing and the size trigger at 0.
            ClearQueue()

            ' During sync the fresh rows are dropped rather than shown.
            If IsSyncTime() Then
                _userLogs = Nothing
                Exit Sub
            End If

            ' When Is_Above_1_4_3_Server holds, the acknowledged message-ID request is sent
            ' instead of calling OpenChatroom here.
            If Is_Above_1_4_3_Server() Then
                ChatRoom.RequestAcknowledgedChatRoomMessageIDLog()
            Else
                OpenChatroom()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Walks the rows in their given order and groups consecutive rows that share GroupChatKey and
    ''' the table name OMLOGDB.CTableName derives from CreatedTime. Each group is flushed as two
    ''' lookups: plain rows by MessageID, and edit or file rows as whole objects. Example: keys A,
    ''' A, B in one table query A's two IDs when B is reached, and B is queried after the loop.
    ''' Returns Nothing after logging an exception.
    ''' </summary>
    Private Shared Function TrimUserLogs(dtoUserLogs As List(Of UserLog)) As List(Of UserLog)
        Try
            Dim dtoTrim As List(Of UserLog)

            Dim prevChatKey As String
            Dim prevTableName As String
            Dim dtoList As New List(Of String)
            Dim dtoList2 As New List(Of UserLog)
            Dim trimMsgList As New List(Of String)
            For Each dto As UserLog In dtoUserLogs
                ' On the first row both previous values are Nothing and the lists are empty, so no
                ' lookup runs.
                If prevChatKey <> dto.GroupChatKey OrElse prevTableName <> OMLOGDB.CTableName(dto.CreatedTime) Then
                    If dtoList.Count > 0 Then
                        Dim msgids = OMLOGDB.GetGroupChatMessageIDs(prevTableName, prevChatKey, dtoList.ToArray)
                        If msgids IsNot Nothing AndAlso msgids.Count > 0 Then trimMsgList.AddRange(msgids)
                        dtoList.Clear()
                    End If
                    If dtoList2.Count > 0 Then
                        Dim msgids = OMLOGDB.GetGroupChatEditOrFileMessageIDs(prevTableName, prevChatKey, dtoList2.ToArray)
                        If msgids IsNot Nothing AndAlso msgids.Count > 0 Then trimMsgList.AddRange(msgids)
                        dtoList2.Clear()
                    End If
                End If
                If dto.IsEdit = True OrElse dto.IsFile = True Then
                    dtoList2.Add(dto)
                Else
                    dtoList.Add(dto.MessageID)
                End If
                prevChatKey = dto.GroupChatKey
                prevTableName = OMLOGDB.CTableName(dto.CreatedTime)
            Next
            ' Flushes the last group, which no key change inside the loop reaches.
            If dtoList.Count > 0 Then
                Dim msgids = OMLOGDB.GetGroupChatMessageIDs(prevTableName, prevChatKey, dtoList.ToArray)
                If msgids IsNot Nothing AndAlso msgids.Count > 0 Then trimMsgList.AddRange(msgids)
                dtoList.Clear()
            End If
            If dtoList2.Count > 0 Then
                Dim msgids = OMLOGDB.GetGroupChatEditOrFileMessageIDs(prevTableName, prevChatKey, dtoList2.ToArray)
                If msgids IsNot Nothing AndAlso msgids.Count > 0 Then trimMsgList.AddRange(msgids)
                dtoList2.Clear()
            End If

            ' Filtering by MessageID drops every row carrying a returned ID, whichever list that
            ' ID came from.
            dtoTrim = dtoUserLogs.Where(Function(log) trimMsgList.Contains(log.MessageID) = False).ToList

            Return dtoTrim
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function CheckChatroomExists(room As String) As Boolean
        Try
            ' Returns False after logging an exception.
            Return _chatrooms.Contains(room)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Sub RemoveChatroom(room As String)
        Try
            _chatrooms.Remove(room)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub ClearChatroom()
        _chatrooms.Clear()
        _userLogs = Nothing
    End Sub

    Public Shared Sub AddChatroom(room As String)
        Try
            If Not CheckChatroomExists(room) Then _chatrooms.Add(room)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub OpenChatroom()
        Try
            ' Nothing is shown during sync, with no registered rooms or with no inserted rows. The
            ' room list is then kept for a later call.
            If IsSyncTime() OrElse _chatrooms.Count = 0 OrElse _userLogs Is Nothing OrElse _userLogs.Count = 0 Then Exit Sub

            ' Iterates over a copy, so the room list can change while windows are created.
            For Each chatKey In _chatrooms.ToArray
                If Not String.IsNullOrEmpty(chatKey) Then
                    Dim rows = _userLogs.Where(Function(m) m.GroupChatKey = chatKey).OrderBy(Function(ts) ts.CreatedTime).ToList

                    If rows Is Nothing OrElse rows.Count = 0 Then Continue For

                    Dim frmchat As ChatMaster = Nothing
                    Dim cArg As ExtendsChatArgs = Nothing
                    If Modcommon.ICHAT_TABS.IsGroupChatFormExsits(chatKey) Then
                        frmchat = Modcommon.ICHAT_TABS.GetGroupChatForm(chatKey)
                    End If

                    ' With no open window, deleted messages are dropped first. A window is then
                    ' created only if room notifications are on or a remaining row mentions the
                    ' user's display name.
                    If frmchat Is Nothing Then
                        ChatLogHelper.RemoveDeletedMessages(rows)
                        If rows.Count = 0 Then Continue For
                        If Modcommon.OMDB.GetChatRoomNotificationByRoomKey(chatKey) = False AndAlso _
                                    rows.Where(Function(m) m.Message IsNot Nothing AndAlso m.Message.Contains(Client.Displayname)).Count = 0 Then Continue For

                        ChatRoom.CreateChatRoomForm(chatKey, Nothing, True)
                        frmchat = Modcommon.ICHAT_TABS.GetGroupChatForm(chatKey)
                        If frmchat IsNot Nothing Then
                            cArg = Modcommon.ICHAT_TABS.GetExtendsArg(frmchat, chatKey)
                            ' A newly created window gets the rows appended only when chat-log
                            ' saving is off.
                            If cArg IsNot Nothing AndAlso CHATLOG_SAVE = False Then frmchat.AppendLogsToHtml(cArg, rows)
                        End If
                    Else
                        cArg = Modcommon.ICHAT_TABS.GetExtendsArg(frmchat, chatKey)
                        frmchat.AppendLogsToHtml(cArg, rows)
                    End If
                End If
            Next

            ' Both the room list and _userLogs are cleared after one pass, so rooms must be
            ' registered again for the next batch.
            ClearChatroom()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
