' Keeps the client's chat rooms in step with the server over XMPP-style IQ, presence and message
' packets, all through Shared members. CreateChatRoom turns a room configuration form into a local
' database row, role rows and a grid entry. DeleteChatRoom and RequestDeleteChatRoom remove rooms
' or members, and RequestChatRoomLog reconciles the local rooms with the server's room list. The
' RequestChatroomMessage and acknowledgement methods build pipe- and semicolon-separated "mid"
' strings for the server, and UpdateReadMessages and UpdateGroupChatReadMessages store the
' replies. Three Shared fields carry state between calls: _newRooms is filled by CreateChatRoom
' and drained by RequestNewChatRoomMessage. ChatRoomAckLastMessageIDs is filled by
' AddAckLastMessageIDs and consumed by RequestAcknowledgedChatRoomMessageIDLog, and _chatroomInfos
' is a lookup cache reset by ClearChatRoomsInMemory whenever room data changes.
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.server
Imports OM.Packet.protocol.component
Imports OM.Common
Imports OM.Packet
Imports OM.User
Imports OM.Client
Imports OM.OMDB.DTO
Imports OM.ChatCommands
Imports TortaTro.Modcommon
''' <summary>
''' Every member is Shared, so the three private fields are one process-wide state. Most public
''' methods catch every exception and pass it to LogData instead of rethrowing, so callers never see
''' a failure.
''' </summary>
Public Class ChatRoom


#Region "Create/Update ChatRoom"
    ''' <summary>
    ''' Holds the last acknowledged message per room. It stays Nothing until AddAckLastMessageIDs
    ''' runs, and RequestAcknowledgedChatRoomMessageIDLog sets it back to Nothing after reading it.
    ''' </summary>
    Private Shared ChatRoomAckLastMessageIDs As List(Of LastChatRoomLog)
    ''' <summary>
    ''' Handles a room configuration IQ. The room key is the sender's bare JID, the name comes from
    ''' the roomname field, and each owners, admins and members field adds "userId|role;" entries
    ''' with role O, A or M. The stored room is read before saving so the method can tell a new room
    ''' from an update; that choice decides whether the grid row is added or edited and whether the
    ''' cached room list is dropped.
    ''' </summary>
    Public Shared Sub CreateChatRoom(iq As IQ)
        Try
            Dim roomKey As String = iq.From.Bare
            ' If the query has no "x" child, reading xElement.ChildNodes below throws, and the
            ' whole IQ is only logged.
            Dim xElement As Node = iq.Query.SelectSingleElement("x")
            ' GetValueChildNodes receives this ByRef and sets it to the current user's role letter
            ' whenever the user appears in a field. It therefore ends as the role from the last
            ' field listing the user, or Nothing if the user is absent, and it is passed to the
            ' grid as the owner value.
            Dim owner As String
            Dim isRemoteServer As Boolean
            Dim roomName As String = String.Empty
            Dim xText As Protocol.x.Field
            Dim sbRoles As New Text.StringBuilder
            Dim curUserRole As String
            Dim dt As Date
            ' Stays True when the room row is first saved; the "notify" attribute is applied only
            ' afterwards through UpdateChatRoomNotification.
            Dim notify As Boolean = True
            Dim leaveRoom As Boolean = True
            Dim photoKey As String = iq.GetAttribute("pkey")
            ' A missing pkey becomes an empty string so the later comparisons with the stored
            ' PhotoKey and the IsNullOrEmpty checks treat "no photo" one way.
            If photoKey Is Nothing Then photoKey = String.Empty

            dt = StringHelper.UTCFormatDate(iq.GetAttribute("dt"))
            ' A present attribute is true only when it is exactly "1", so leaveroom="0" or any
            ' other text gives False, while an absent attribute keeps the default True.
            If iq.HasAttribute("leaveroom") Then leaveRoom = iq.GetAttribute("leaveroom").Equals("1")
            If iq.HasAttribute("remoteserver") Then isRemoteServer = iq.GetAttribute("remoteserver").Equals("1")
            For Each xNode As Node In xElement.ChildNodes
                ' Only data-form Field children are read; any other node type under "x" is
                ' skipped.
                If xNode.GetType.Equals(GetType(Protocol.x.Field)) Then
                    xText = xNode
                    Select Case xText.Var
                        Case "muc#roomconfig_roomname"
                            roomName = xText.FieldValue
                        Case "muc#roomconfig_roomowners"
                            sbRoles.Append(GetValueChildNodes(xNode.ChildNodes, "O", owner, isRemoteServer))
                        Case "muc#roomconfig_roomadmins"
                            sbRoles.Append(GetValueChildNodes(xNode.ChildNodes, "A", owner, isRemoteServer))
                        Case "muc#roomconfig_roommembers"
                            sbRoles.Append(GetValueChildNodes(xNode.ChildNodes, "M", owner, isRemoteServer))

                    End Select
                End If
            Next
            ' Drops the trailing separator, for example "12|O;15|M;" becomes "12|O;15|M", which is
            ' the form AddChatRoomUsers receives and the ";" split below counts as 2 users.
            If sbRoles.Length > 1 Then sbRoles.Remove(sbRoles.Length - 1, 1)

            ' Must run before AddChatRoom so croom still holds the previous name, photo and flags
            ' for the comparisons below.
            Dim croom As OM.OMDB.DTO.ChatRoom = OMDB.GetChatRoom(roomKey)
            If croom IsNot Nothing Then
                ' The cache in _chatroomInfos holds only ID, name, key and photo path, so it is
                ' cleared only when one of those can change: a rename, a new photo or a new room.
                If Not croom.ChatRoomName = roomName OrElse Not croom.PhotoKey = photoKey Then
                    'Clear InMemory chat rooms when a chat room updated name or photo
                    ClearChatRoomsInMemory()
                End If
            Else
                ClearChatRoomsInMemory()
            End If

            ' Returns the room's database ID, which the notification update and the role rows
            ' below are keyed on.
            Dim roomID As Long = OMDB.AddChatRoom(New OM.OMDB.DTO.ChatRoom With {
                                                  .ChatRoomKey = roomKey, .ChatRoomName = roomName, .NewChatRoomKey = roomKey,
                                                  .NewChatRoomName = roomName, .PhotoKey = photoKey, .ChatRoomNotification = notify, .UpdatedDate = dt,
                                                  .LeaveRoom = leaveRoom, .IsRemoteServer = isRemoteServer})
            ' Without the attribute the stored notification value stays as AddChatRoom saved it.
            If iq.HasAttribute("notify") Then
                notify = iq.GetAttribute("notify").Equals("1")
                OMDB.UpdateChatRoomNotification(roomID, notify)
            End If
            ' isRemoteServer is passed along because, for remote-server rooms, the entries hold
            ' the raw user value instead of the numeric ID.
            OMDB.AddChatRoomUsers(roomID, sbRoles.ToString, isRemoteServer)
            'Add New Group in frmUser
            If (croom Is Nothing OrElse croom.IsRemoteServer AndAlso (Not croom.IsActive AndAlso croom.IsRemoteServer)) Then
                ' The "Chat Rooms" group in the user list is created only when it currently has no
                ' entries.
                If GroupCollection.GetGroup("Chat Rooms").UsersListCount = 0 Then
                    frmUsers.AddChatRoomGroup()
                End If
                '--Check if Group is collected, If not create one
                frmUsers.AddChatRoomsToGrid(roomKey, roomName, roomID, owner, _
                                              sbRoles.ToString.Split(";").Count, _
                                              True, True, _
                                              leaveRoom, photoKey)
                '--Add New Chat Room
                If _newRooms Is Nothing Then _newRooms = New List(Of String)
                ' The key waits in _newRooms; the deferred RequestNewChatRoomMessage sends one
                ' message request for every key gathered by then.
                _newRooms.Add(roomKey)
                ToDoIntervalTask.Add("REQUESTNEWCHATROOMMESSAGE", AddressOf RequestNewChatRoomMessage, 5)
            Else
                ' Edits the existing grid row, matched by its old key and name. The notification
                ' flag comes from the new attribute when present, otherwise from the stored row;
                ' the open chat window then reloads its user list.
                frmUsers.EditChatRoomsInGrid(croom.GetRoomKey, croom.GetRoomName, roomName, owner, sbRoles.ToString.Split(";").Count, If(iq.HasAttribute("notify"), notify, croom.ChatRoomNotification.Value), leaveRoom, photoKey)
                UpdateChatRoomWindow(roomKey)
            End If
            ' True when an existing room's photo key changed, including a change to empty, or when
            ' a new room arrives with a photo.
            If (croom IsNot Nothing AndAlso Not croom.PhotoKey = photoKey) OrElse (croom Is Nothing AndAlso Not String.IsNullOrEmpty(photoKey)) Then
                If croom IsNot Nothing Then
                    ' The old photo is removed before the new one is registered, so a room never
                    ' keeps two photo files.
                    Actions.DeleteRoomPhoto(croom.PhotoKey)
                End If
                If Not String.IsNullOrEmpty(photoKey) Then
                    ' A non-empty key hands the room to RoomProfileHelper; an empty key shows the
                    ' built-in hash image instead.
                    RoomProfileHelper.AddRoom(roomKey)
                Else
                    'Delete
                    EventHandlers.RaiseSetRoomPhoto(roomKey, Nothing, HtmlHelper.EmbedImageToSourcePath(My.Resources.c_hash, "c_hash.png"))
                End If
            End If
            ToDoTask.DoTask(roomKey)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keys of rooms added since the last RequestNewChatRoomMessage run; Nothing means none are
    ''' pending.
    ''' </summary>
    Private Shared _newRooms As List(Of String)

    ''' <summary>
    ''' Order matters here. Acknowledgement IDs for the new rooms are loaded first so the later
    ''' acknowledgement request includes them; then the new-message queue is reset, the log flag is
    ''' cleared and the message request is sent.
    ''' </summary>
    Private Shared Sub RequestNewChatRoomMessage()
        Try
            ' Returns early when the interval task fires with nothing queued.
            If _newRooms Is Nothing OrElse _newRooms.Count = 0 Then Exit Sub
            'load last message Id
            AddAckLastMessageIDs(_newRooms.ToArray)
            NewMessageChatroomHelper.InitQueue()
            END_CHATROOM_LOG = False
            '--Send chat room message
            RequestChatroomMessage(_newRooms.ToArray, False, False)
            ' Reset after sending so the next CreateChatRoom starts a fresh list and rooms are not
            ' requested twice.
            _newRooms = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Get and save last message ID for New chat room
    ''' </summary>
    ''' <param name="roomIDs"></param>
    ''' <remarks></remarks>
    Private Shared Sub AddAckLastMessageIDs(ByVal roomIDs As String())
        Try
            ' Appends to any list already gathered instead of replacing it. Repeated calls before
            ' RequestAcknowledgedChatRoomMessageIDLog accumulate, and that method takes only the
            ' first entry per room.
            If ChatRoomAckLastMessageIDs Is Nothing Then
                ChatRoomAckLastMessageIDs = New List(Of LastChatRoomLog)
            End If
            ChatRoomAckLastMessageIDs.AddRange(OMLOGDB.GetAcknowledgementChatRoomLastMessageIDs(roomIDs))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds "id|role;" for every Value child of a form field. For example, two values resolving
    ''' to IDs 12 and 15 with role "M" give "12|M;15|M;". The inner handler keeps the entries
    ''' already appended when one value fails, while the outer handler makes the function return
    ''' Nothing.
    ''' </summary>
    Private Shared Function GetValueChildNodes(ndList As Protocol.NodeList, role As String, ByRef curUserRole As String,
                                               Optional isRemoteServer As Boolean = False) As String
        Try
            Dim sb As New Text.StringBuilder
            Try
                ' Read once so each value's ID can be compared with the current user's to set
                ' curUserRole.
                Dim myId As Long = ExClient.Client().UserId
                For Each child As Node In ndList
                    If child.GetType.Equals(GetType(Protocol.x.Value)) Then
                        Dim uid As Long = UserID(child.Value)
                        Dim serverId As String = uid
                        ' Remote-server rooms store the raw value as given, since the entry must
                        ' identify a user on another server.
                        If isRemoteServer Then serverId = child.Value
                        If myId = uid Then
                            curUserRole = role
                        End If
                        sb.AppendFormat("{0}|{1};", serverId, role)
                    End If
                Next
            Catch ex As Exception
                LogData("GetValueChildNodes1", ex)
            End Try
            Return sb.ToString
        Catch ex As Exception
            LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' Closes the room's chat tab if one is open; when no tab exists for the key, parent stays
    ''' Nothing and nothing happens.
    ''' </summary>
    Public Shared Sub CloseChatRoomForm(st As String)
        Try
            Dim parent As ChatMaster
            'Check Exsits Group chat in tabs
            If ICHAT_TABS.IsGroupChatFormExsits(st) Then parent = ICHAT_TABS.GetGroupChatForm(st)

            If parent IsNot Nothing Then
                With ICHAT_TABS
                    Dim xArg As ExtendsChatArgs = .GetExtendsArg(parent, st)
                    .CloseChatRoomForm(parent, xArg)
                End With

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a room presence that removes someone. The presence resource names the removed user,
    ''' and a presence without a resource means the current user. Removing the current user deletes
    ''' the whole local room. Removing anyone else updates the member list, and owners or admins
    ''' also see a removal notice.
    ''' </summary>
    Public Shared Sub DeleteChatRoom(pres As Presence)
        Try
            Dim roomKey As String = pres.From.Bare
            Dim uid As Integer
            If pres.From.Resource IsNot Nothing Then
                uid = UserID(pres.From.Resource)
            Else
                uid = ExClient.Client.UserId
            End If


            Dim croom As OM.OMDB.DTO.ChatRoom = OMDB.GetChatRoom(roomKey)
            ' Presences for rooms not stored locally are ignored.
            If croom Is Nothing Then Exit Sub
            If uid.Equals(ExClient.Client.UserId) Then
                '--Check if user is removed from chat room in user'side
                OMDB.DeleteChatRoom(croom.ChatRoomID)
                ClearChatRoomsInMemory()
                Actions.DeleteRoomPhoto(croom.PhotoKey)
                frmUsers.InvodeDeleteChatRoomInGrid(croom.GetRoomName, roomKey)
                ShowChatRoomNotification(String.Format("{0} {1}", "You are removed from", croom.GetRoomName))
                CloseChatRoomForm(croom.GetRoomKey)
            Else
                OMDB.DeleteChatRoomUser(croom.ChatRoomID, uid)
                '--Check if user is removed from chat room in user'side
                Dim uList As List(Of ChatRoomUser) = OMDB.GetChatRoomUsers(croom.ChatRoomID)
                '-Get Role
                Dim croomUser As ChatRoomUser = uList.Where(Function(u) u.ServerUserID = ExClient.Client.UserId).FirstOrDefault
                If uList IsNot Nothing AndAlso croomUser IsNot Nothing Then
                    frmUsers.EditChatRoomsInGrid(croom.GetRoomKey, croom.GetRoomName, croom.GetRoomName, croomUser.Role, uList.Count, True, croom.LeaveRoom.Value, croom.PhotoKey)
                    UpdateChatRoomWindow(roomKey)
                    ' Plain members only get the refreshed grid and window; the removal notice
                    ' below is reserved for owners and admins.
                    If croomUser.Role = "M" Then
                        Exit Sub
                    End If
                    '--User will be disconnected from room (chat window or message
                    Dim parent As ChatMaster
                    ' When the window is not open it is opened here, but parent stays Nothing in
                    ' that branch, so the removal notice appears only in a window that was already
                    ' open.
                    If Not ICHAT_TABS.IsGroupChatFormExsits(roomKey) Then
                        ICHAT_TABS.OpenChatRoom(croom, Nothing, False, True)
                    ElseIf ICHAT_TABS.IsGroupChatFormExsits(roomKey) Then
                        parent = ICHAT_TABS.GetGroupChatForm(roomKey)
                    End If
                    If parent IsNot Nothing Then

                        ExtendsGroupChat.DisplayUserRemovedMessage(parent,
                                                                   ICHAT_TABS.GetExtendsArg(parent, roomKey),
                                                                   UserCollection.GetUser(uid).Name)
                    End If
                End If
            End If

        Catch ex As Exception
            LogData("DeleteChatRoom", ex)
        End Try
    End Sub

    ''' <summary>
    ''' If not coneected to server, delete room and remove in the grid.
    ''' </summary>
    ''' <param name="chatRoomID"></param>
    ''' <remarks></remarks>
    Public Shared Sub RequestDeleteChatRoom(chatRoomID As Integer)
        Try
            Dim room As OM.OMDB.DTO.ChatRoom = OMDB.GetChatRoom(chatRoomID)
            Dim pres As New Presence
            If room IsNot Nothing Then
                '--Send delete request chat room if server is connected
                pres.To = New Jid(room.GetRoomKey)
                pres.Type = PresenceType.unavailable
                pres.SetAttribute("chatroom", "1")
                ExClient.Client.Send(pres)
                '--Remove room data
                OMDB.DeleteChatRoom(room.ChatRoomID)
                Actions.DeleteRoomPhoto(room.PhotoKey)
                'Close frmUser and chat rooms
                'Invode delete from grid
                frmUsers.InvodeDeleteChatRoomInGrid(room.GetRoomName, room.GetRoomKey)
                CloseChatRoomForm(room.GetRoomKey)
                ' The cache is cleared last so no other lookups during the cleanup rebuild it with
                ' the deleted room.
                ClearChatRoomsInMemory()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sends a muc#owner IQ get for the room. RequestChatRoomLog uses it for every room whose
    ''' stored date or photo does not match the server's list.
    ''' </summary>
    Private Shared Sub RequestChatRoomConfigurationForm(roomKey As String)
        Try
            Dim configIq As New IQ
            configIq.Id = OM.Packet.Id.GetNextId
            configIq.From = ExClient.Client().MyJid
            configIq.To = New Jid(roomKey)
            configIq.Type = IqType.get
            configIq.Query = New Element("query") With {.Namespace = "http://jabber.org/protocol/muc#owner"}
            ExClient.Client.Send(configIq)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


#End Region

#Region "Open Chat Room"
    ''' <summary>
    ''' Looks the room up by numeric ID. An unknown ID yields Nothing, which the last overload
    ''' ignores.
    ''' </summary>
    Public Shared Sub CreateChatRoomForm(xCon As XMPPClient, chatRoomID As Long)
        CreateChatRoomForm(OMDB.GetChatRoom(chatRoomID), Nothing, False)
    End Sub
    Public Shared Sub CreateChatRoomForm(xCon As XMPPClient, ByVal msg As Protocol.client.Message, Optional isBlinkWindow As Boolean = False)
        Dim roomKey As String = msg.From.Bare
        Try
            Dim cRoom As OM.OMDB.DTO.ChatRoom = OMDB.GetChatRoom(roomKey)
            If cRoom IsNot Nothing Then
                CreateChatRoomForm(cRoom, msg, isBlinkWindow)
            Else
                ToDoTask.Add(xCon,
                            roomKey,
                            msg,
                            False, False, 0)
            End If

        Catch ex As Exception
            LogData("CreateChatRoomForm", ex)
        End Try
    End Sub

    Public Shared Sub CreateChatRoomForm(roomKey As String, ByVal msg As Protocol.client.Message, Optional isBlinkWindow As Boolean = False)
        Try
            Dim cRoom As OM.OMDB.DTO.ChatRoom = OMDB.GetChatRoom(roomKey)
            ' Any non-null message forces blinking; for example msg set with isBlinkWindow False
            ' is opened with True.
            If msg IsNot Nothing AndAlso Not isBlinkWindow Then
                isBlinkWindow = True
            End If
            CreateChatRoomForm(cRoom, msg, isBlinkWindow)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' All open paths end here. A missing room does nothing, and the last argument False separates
    ''' this from DeleteChatRoom's own OpenChatRoom call, which passes True.
    ''' </summary>
    Public Shared Sub CreateChatRoomForm(cRoom As OM.OMDB.DTO.ChatRoom, Optional ByVal msg As Protocol.client.Message = Nothing, Optional isBlinkWindow As Boolean = False)
        If cRoom Is Nothing Then Exit Sub
        ICHAT_TABS.OpenChatRoom(cRoom, msg, isBlinkWindow, False)

    End Sub
#End Region

#Region "Chat Room"
    ''' <summary>
    ''' Reconciles local rooms with the server's list in the message body, comma-separated entries
    ''' of "key|date|photoKey". Rooms returned by ResetRemoteServerChatRooms and local non-remote
    ''' rooms missing from the list are removed. For each listed room, matching date and photo are
    ''' skipped, a matching date with a photo mismatch refreshes only the photo, and anything else
    ''' requests the full configuration form.
    ''' </summary>
    Public Shared Sub RequestChatRoomLog(msg As Message)
        Try
            Dim deletedRooms As List(Of OM.OMDB.DTO.ChatRoom) = OMDB.ResetRemoteServerChatRooms

            ' A missing body becomes one empty entry, since Split always returns at least one
            ' element. sbRoomKeys then holds "," and the early exit below is not taken, and every
            ' local non-remote room falls outside the list and is deleted.
            Dim roomKeys As String() = If(msg.Body, String.Empty).Split(",")
            Dim chatRooms As List(Of OM.OMDB.DTO.ChatRoom) = OMDB.GetChatRooms
            Dim sbRoomKeys As New Text.StringBuilder
            Dim sbItems As String()
            Dim deletedRoom As OM.OMDB.DTO.ChatRoom
            If deletedRooms IsNot Nothing AndAlso deletedRooms.Count > 0 Then
                For Each deletedRoom In deletedRooms
                    frmUsers.InvodeDeleteChatRoomInGrid(deletedRoom.GetRoomName, deletedRoom.GetRoomKey)
                Next
            End If
            For Each sKey In roomKeys
                ' Only the key part is collected; for example "k1|d1|p1,k2|d2" gives "k1,k2" once
                ' the trailing comma is removed.
                sbItems = sKey.Split("|")
                sbRoomKeys.AppendFormat("{0},", sbItems(0))
            Next
            If sbRoomKeys.Length <= 0 Then Exit Sub

            sbRoomKeys.Remove(sbRoomKeys.Length - 1, 1)

            Dim allRoomKeys As String = sbRoomKeys.ToString
            If chatRooms IsNot Nothing AndAlso chatRooms.Count > 0 Then
                '--Delete Rooms
                chatRooms = chatRooms.Where(Function(m) m.IsRemoteServer <> True).ToList
                For i As Int16 = 0 To chatRooms.Count - 1
                    Try
                        Dim oldRoom As OM.OMDB.DTO.ChatRoom = chatRooms(i)
                        ' Deleting from the database does not change chatRooms, so the index stays
                        ' valid. Each room has its own handler, so one failure does not stop the
                        ' rest.
                        If String.IsNullOrEmpty(oldRoom.GetRoomKey) OrElse Not allRoomKeys.Split(","c).Contains(oldRoom.GetRoomKey) Then
                            Actions.DeleteRoomPhoto(oldRoom.PhotoKey)
                            frmUsers.InvodeDeleteChatRoomInGrid(oldRoom.GetRoomName, oldRoom.GetRoomKey)
                            '-Delete room
                            OMDB.DeleteChatRoom(oldRoom.ChatRoomID)
                        End If
                    Catch ex As Exception
                        LogData("RequestChatRoomLog1", ex)
                    End Try

                Next
            End If


            '-Update Rooms
            For Each sRoom In roomKeys
                ' A non-empty entry must carry at least key and date, since sbItem(1) is read
                ' whenever a matching room is found.
                Dim sbItem As String() = sRoom.Split("|")
                Dim room As OM.OMDB.DTO.ChatRoom
                If Not String.IsNullOrEmpty(sRoom) Then
                    If chatRooms IsNot Nothing Then
                        ' A room matches on either its current key or its NewChatRoomKey.
                        room = (From s As OM.OMDB.DTO.ChatRoom In chatRooms
                            Where s.ChatRoomKey = sbItem(0) OrElse s.NewChatRoomKey = sbItem(0)).FirstOrDefault
                        If room IsNot Nothing AndAlso Not String.IsNullOrEmpty(sbItem(1)) Then
                            If room.UpdatedDate = StringHelper.UTCFormatDate(sbItem(1)) Then
                                'Check for Photo's existence 
                                If sbItem.Length <= 2 OrElse
                                    (room.PhotoKey = sbItem(2) AndAlso
                                    (String.IsNullOrEmpty(sbItem(2)) OrElse RoomProfileHelper.ProfileExists(sbItem(2)))) Then
                                    Continue For
                                Else
                                    RoomProfileHelper.AddRoom(room.GetRoomKey)
                                    Continue For
                                End If

                            End If

                        End If

                    End If
                    ' Reached for a room not found locally, an entry with an empty date, or a date
                    ' different from the stored UpdatedDate.
                    RequestChatRoomConfigurationForm(sbItem(0))

                End If

            Next
            ' Cleared after the whole pass because rooms may have been deleted above.
            ClearChatRoomsInMemory()
        Catch ex As Exception
            LogData("RequestChatRoomLog", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Requests messages for every stored room. Acknowledgement IDs are loaded first so
    ''' RequestAcknowledgedChatRoomMessageIDLog later has them. If GetChatRooms returns Nothing, the
    ''' query throws and the call is only logged.
    ''' </summary>
    Public Shared Sub RequestChatroomMessage()

        Try
            NewMessageChatroomHelper.InitQueue()
            Dim chatRooms As List(Of OM.OMDB.DTO.ChatRoom) = OMDB.GetChatRooms
            Dim roomKeys As String() = (From c In chatRooms Select c.GetRoomKey).ToArray
            If roomKeys IsNot Nothing AndAlso roomKeys.Count > 0 Then
                'load last message Id
                AddAckLastMessageIDs(roomKeys)
                '--Send chat room message
                RequestChatroomMessage(roomKeys, False, False)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Request Chat log from server.
    ''' </summary>
    ''' <param name="aRoomKeys">Array (Room Key : LastMessage ID)</param>
    ''' <param name="msgCountOnly">True: Request Messages Count Only, no message body</param>
    ''' <param name="isSyncLog">True: Request is a log synchronization</param>
    ''' <remarks></remarks>
    Public Shared Sub RequestChatroomMessage(aRoomKeys As String(), Optional msgCountOnly As Boolean = False, Optional isSyncLog As Boolean = False)
        Try

            Dim chatRooms As List(Of OM.OMDB.DTO.ChatRoom) = OMDB.GetChatRooms
            ' Last logged message per room, drawn from the log database with the offline file list
            ' and the room rows.
            Dim recRoomLogs As List(Of LastChatRoomLog) = OMLOGDB.GetChatRoomLastMessageIDs(aRoomKeys, OFFLINE_FILE_LIST.ToArray, chatRooms)
            Dim sbRooms As New System.Text.StringBuilder
            Dim sbKeyMessageIDs As New System.Text.StringBuilder
            For Each roomKey In aRoomKeys
                Dim rRoomKey = roomKey
                ' Matches the requested key against both key columns, but the request is written
                ' with GetRoomKey.
                Dim cRoom As OM.OMDB.DTO.ChatRoom = (From c As OM.OMDB.DTO.ChatRoom In chatRooms
                                             Where c.ChatRoomKey = rRoomKey OrElse
                                                 c.NewChatRoomKey = rRoomKey).FirstOrDefault
                Dim rLog As LastChatRoomLog
                If recRoomLogs IsNot Nothing AndAlso recRoomLogs.Count > 0 Then

                    rLog = (From r As LastChatRoomLog In recRoomLogs
                                             Where r.GroupChatKey = rRoomKey).FirstOrDefault
                Else
                    rLog = Nothing
                End If
                ' A LastMessageId stored on the room row wins and sends empty ID-list and date
                ' parts ("key|id||"). Otherwise the log entry sends "key|id|ids|date". Rooms with
                ' neither are left out of the request.
                If cRoom IsNot Nothing AndAlso Not String.IsNullOrEmpty(cRoom.LastMessageId) Then
                    sbRooms.AppendFormat("{0}|{1}||;", cRoom.GetRoomKey, cRoom.LastMessageId)
                ElseIf rLog IsNot Nothing AndAlso Not String.IsNullOrEmpty(rLog.MessageID) Then
                    sbRooms.AppendFormat("{0}|{1}|{2}|{3};", rLog.GroupChatKey, rLog.MessageID, rLog.MessageIDs, StringHelper.UTCFormatDate(rLog.TillDate))
                    ' Only log-derived IDs are recorded here, as "key|id;" entries.
                    sbKeyMessageIDs.AppendFormat("{0}|{1};", rLog.GroupChatKey, rLog.MessageID)
                End If

            Next
            ' Nothing is sent when no room had a last message ID; the trailing ";" is trimmed
            ' before sending.
            If sbRooms.Length > 0 Then
                sbRooms.Remove(sbRooms.Length - 1, 1)
                If sbKeyMessageIDs.Length > 0 Then
                    sbKeyMessageIDs.Remove(sbKeyMessageIDs.Length - 1, 1)
                    ' Saved before the request goes out.
                    Actions.SaveChatRoomLastSyncMessageID(sbKeyMessageIDs.ToString)
                End If
                RequestChatroomMessage(sbRooms.ToString, msgCountOnly, isSyncLog)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Sends the packet with mt=15 and chatroom="1", carrying the prepared "mid" string. No To
    ''' address is set. mcnt asks for counts only, and synclog marks a log synchronisation, which
    ''' also resets END_CHAT_LOG.
    ''' </summary>
    Private Shared Sub RequestChatroomMessage(roomKeysWithMessageID As String, Optional msgCountOnly As Boolean = False, Optional isSyncLog As Boolean = False)
        Try
            If String.IsNullOrEmpty(roomKeysWithMessageID) Then Exit Sub

            Dim msg As New Message()
            msg.Id = GetUniqueAlphaNumericID()

            msg.Type = MessageType.chat

            msg.From = ExClient.Client().MyJid()

            msg.SetAttribute("mt", 15)
            msg.SetAttribute("chatroom", "1")
            msg.SetAttribute("mid", roomKeysWithMessageID)
            If msgCountOnly Then
                msg.SetAttribute("mcnt", 1)
            End If
            If isSyncLog Then
                END_CHAT_LOG = False
                msg.SetAttribute("synclog", 1)
            End If
            ExClient.Client.Send(msg)
        Catch ex As Exception
            LogData("RequestChatroomMessage", ex)
        End Try

    End Sub
#End Region
    ''' <summary>
    ''' Send create chat room request
    ''' </summary>
    ''' <param name="roomKey"></param>
    ''' <remarks></remarks>
    Public Shared Sub SendChatRoomForm(roomKey As String)
        Try
            Dim croom As OM.OMDB.DTO.ChatRoom = OMDB.GetChatRoom(roomKey)
            Dim uList As List(Of ChatRoomUser) = OMDB.GetChatRoomUsers(croom.ChatRoomID)
            Dim chatroomCmd As New Protocol.client.IQ()
            chatroomCmd.Id = OM.Packet.Id.GetNextId()
            chatroomCmd.From = ExClient.Client.MyJid
            chatroomCmd.To = New Jid(roomKey)
            chatroomCmd.Type = Protocol.client.IqType.set
            chatroomCmd.SetAttribute("dt", StringHelper.UTCFormatDate(Now))
            chatroomCmd.Query = New Protocol.Element("query") With {.Namespace = "http://jabber.org/protocol/muc#owner"}
            Dim x As New Protocol.x.Data With {.Type = Protocol.x.XDataFormType.submit}
            Dim xField As Protocol.x.Field = New Protocol.x.Field With {.Var = "FORM_TYPE"}
            'Formtype
            xField.AddValue("http://jabber.org/protocol/muc#roomconfig")
            x.AddField(xField)
            xField = New Protocol.x.Field With {.Var = "muc#roomconfig_roomname"}

            xField.AddValue(croom.GetRoomName)
            x.AddField(xField)
            xField = New Protocol.x.Field With {.Var = "muc#roomconfig_roomowners"}
            For Each u In uList
                If u.Role.Equals("O") Then
                    xField.AddValue(UserCollection.GetUser(u.ServerUserID).Key)
                End If
            Next
            x.AddField(xField)

            xField = New Protocol.x.Field With {.Var = "muc#roomconfig_roomadmins"}
            For Each u In uList
                If u.Role.Equals("A") Then
                    xField.AddValue(UserCollection.GetUser(u.ServerUserID).Key)
                End If
            Next
            x.AddField(xField)

            xField = New Protocol.x.Field With {.Var = "muc#roomconfig_roommembers"}
            For Each u In uList
                If u.Role.Equals("M") Then
                    xField.AddValue(UserCollection.GetUser(u.ServerUserID).Key)
                End If
            Next
            x.AddField(xField)
            chatroomCmd.Query.AddChild(x)
            ExClient.Client.Send(chatroomCmd)

        Catch ex As Exception
            LogData("*** Error in SendChatRoomForm", ex)
        End Try


    End Sub
    ''' <summary>
    ''' Requests an earlier page of history for an open chat. It carries the "key|messageId" string,
    ''' a start date and a message count, and is addressed to the chat key. chatroom="1" is added
    ''' only for rooms, so the same call serves other chats.
    ''' </summary>
    Public Shared Sub RequestChatroomMessage(xArg As ExtendsChatArgs, roomKeyWithMessageID As String, startingDate As Date, noOfMessages As Short)
        Try
            If xArg Is Nothing Then Exit Sub
            Dim msg As New Message()
            msg.Id = GetUniqueAlphaNumericID()

            msg.Type = MessageType.chat

            msg.From = ExClient.Client().MyJid
            msg.To = New Jid(xArg.Key)

            msg.SetAttribute("mt", 15)
            If xArg.IsChatRoom Then msg.SetAttribute("chatroom", "1")
            msg.SetAttribute("mid", roomKeyWithMessageID)
            msg.SetAttribute("dt", StringHelper.UTCFormatDate(startingDate))
            msg.SetAttribute("tmsg", CInt(noOfMessages))
            LOADED_PREV_MESSAGE = False
            ToDoTask.Add(ExClient.Client(), msg.Id, msg, False, False, 0)
            ExClient.Client.Send(msg)
        Catch ex As Exception
            LogData("RequestChatroomMessage1", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the member list of the room's open window, if any. Exceptions here are swallowed
    ''' without logging.
    ''' </summary>
    Public Shared Sub UpdateChatRoomWindow(roomKey As String)
        Try
            Dim parent As ChatMaster
            'Check Exist Group chat in tabs
            If ICHAT_TABS.IsGroupChatFormExsits(roomKey) Then parent = ICHAT_TABS.GetGroupChatForm(roomKey)
            'Check if from Group chat window
            If parent Is Nothing Then Exit Sub
            'Update User in Chat room
            ICHAT_TABS.AddChatRoomUsers(parent, ICHAT_TABS.GetExtendsArg(parent, roomKey))

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' update chat room from Chat Room update notification
    ''' </summary>
    ''' <param name="m"></param>
    ''' <remarks></remarks>
    Public Shared Sub UpdateChatroomNotification(m As Protocol.client.Message)
        Try

            Dim croomKey As String = m.To.Bare
            Dim notification As Boolean = m.Body.Equals("1")
            OMDB.UpdateChatRoomNotificationByRoomKey(croomKey, notification)

            Dim parent As ChatMaster
            'Check Exist Group chat in tabs
            If ICHAT_TABS.IsGroupChatFormExsits(croomKey) Then parent = ICHAT_TABS.GetGroupChatForm(croomKey)
            'Check if from Group chat window
            If parent Is Nothing Then Exit Sub

            ICHAT_TABS.ChangeGroupChatNotification(parent, ICHAT_TABS.GetExtendsArg(parent, croomKey), notification, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Acknowledgement chat room read message"
    ''' <summary>
    ''' Request Acknowledegement Chatroom Messages from Mobile device or other computers
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub RequestAcknowledgedChatRoomMessageIDLog()
        Try
            Dim chatRooms As List(Of OM.OMDB.DTO.ChatRoom) = OMDB.GetChatRooms
            If chatRooms Is Nothing Then Exit Sub
            Dim roomKeys As String() = (From r In chatRooms Select r.GetRoomKey).ToArray
            Dim recRoomLogs As List(Of LastChatRoomLog) = ChatRoomAckLastMessageIDs
            Dim sbRooms As New System.Text.StringBuilder
            Dim isAboveServer1_5_0 As Boolean = Is_Above_1_5_0_Server()
            Dim sUserID As String
            ' Fallback read date: two calendar months before midnight today, used when a log
            ' carries no usable read date.
            Dim fromDate As String = StringHelper.UTCFormatDate(DateAdd(DateInterval.Month, -2, Now.Date))
            Dim readDate As String
            For Each roomKey In roomKeys
                Dim rRoomKey = roomKey
                Dim rLog As LastChatRoomLog
                If recRoomLogs IsNot Nothing AndAlso recRoomLogs.Count > 0 Then

                    rLog = (From r As LastChatRoomLog In recRoomLogs
                                             Where r.GroupChatKey = rRoomKey).FirstOrDefault
                Else
                    rLog = Nothing
                End If
                If rLog IsNot Nothing Then
                    sUserID = String.Empty
                    If Not String.IsNullOrEmpty(rLog.DisplayName) Then
                        ' The log stores a display name, but the server needs an ID, so the name
                        ' is matched back to a user; an unknown name leaves the ID empty.
                        Dim u As LUser = UserCollection.GetUserByName(rLog.DisplayName)
                        If u IsNot Nothing Then
                            sUserID = u.UserId
                        End If
                    End If
                    readDate = String.Empty
                    If isAboveServer1_5_0 Then
                        '-Download ack message and Current date
                        If rLog.ReadDate.GetValueOrDefault().Year > 1900 Then
                            readDate = StringHelper.UTCFormatDate(rLog.ReadDate)
                        Else

                            readDate = fromDate
                        End If
                        sbRooms.AppendFormat("A|{0}|{1}|{2}|{3};", rLog.MessageID, sUserID, rLog.GroupChatKey, readDate)
                    Else
                        sbRooms.AppendFormat("{0}|{1}|{2}|{3};", rLog.GroupChatKey, rLog.MessageID, sUserID, rLog.MessageIDs)
                    End If
                End If
            Next
            ' Cleared before sending, so a new request needs fresh AddAckLastMessageIDs calls.
            ChatRoomAckLastMessageIDs = Nothing
            If sbRooms.Length > 0 Then
                sbRooms.Remove(sbRooms.Length - 1, 1)
                ' Both dates are the 1900 sentinel, so no date attributes are added.
                RequestAcknowledgedChatroomMessage(sbRooms.ToString, #1/1/1900#, #1/1/1900#)

            End If

        Catch ex As Exception
            LogData("RequestAcknowledgedChatRoomMessageIDLog", ex)
        End Try

    End Sub
    ''' <summary>
    ''' Send to Request Acknowledegement Chatroom Messages
    ''' </summary>
    ''' <param name="roomKeysWithMessageID">Room Keys and Message IDs
    ''' 15;SENDER JID;RECEIVER JID;DATETIME(YYYY-MM-DD HH:mm:ss UTC);
    ''' PACKET ID;RoomKey|ACKMESSAGEID1|LATESTMESSAGEID1(Separator);RoomKey|ACKMESSAGEID1|LATESTMESSAGEID1...
    ''' Room Keys: Room Key of Room host.
    ''' </param>
    ''' <param name="startDate"></param>
    ''' <param name="endDate"></param>
    ''' <remarks></remarks>
    Public Shared Sub RequestAcknowledgedChatroomMessage(roomKeysWithMessageID As String, Optional startDate As Date = #1/1/1900#, Optional endDate As Date = #1/1/1900#)
        Try

            Dim msg As New Message()
            msg.Type = MessageType.chat

            msg.From = ExClient.Client().MyJid
            msg.SetAttribute("chatroom", "1")
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("mid", roomKeysWithMessageID)


            If Is_Above_1_5_0_Server() Then
                msg.SetAttribute("cmd", 89)
            Else
                msg.SetAttribute("cmd", 74)
                msg.SetAttribute("rmtype", "A")
            End If
            If startDate.Year > 1900 Then
                msg.SetAttribute("dt", StringHelper.UTCFormatDate(startDate))
                msg.SetAttribute("sdt", StringHelper.UTCFormatDate(startDate))
            End If
            If endDate.Year > 1900 Then
                msg.SetAttribute("edt", StringHelper.UTCFormatDate(endDate))
            End If
            ExClient.Client.Send(msg)
        Catch ex As Exception
            LogData("RequestChatroomMessage", ex)
        End Try

    End Sub

#End Region

#Region "Update ChatRoom Message Date"
    ''' <summary>
    ''' Stores read acknowledgements from a comma-separated body of pipe-separated items. On newer
    ''' servers the room key is in field 4, otherwise field 0. Field 1 is the message ID, field 2
    ''' the read date and field 3 the reader's ID, with an optional table name in field 5. After
    ''' saving, open and loaded room windows get their own subset, and the recent tab reload and
    ''' NewMessageChatroomHelper.OpenChatroom run even when nothing was parsed.
    ''' </summary>
    Public Shared Sub UpdateReadMessages(m As Protocol.client.Message)
        Try
            Dim roomKey As String
            Dim displayname As String
            Dim uLogs As New List(Of LastChatRoomLog)
            Dim sData As String() = m.Body.Split(",")
            Dim logRead As List(Of LastChatRoomLog)
            Dim uid As Long
            Dim isOrRemote As Boolean = Is_Above_1_5_0_Server()
            Dim readDate As Date
            Dim sMessageID As String = String.Empty
            Dim tblName As String = String.Empty
            For Each item In sData
                If Not String.IsNullOrEmpty(item) Then
                    Dim sAcdBodies As String() = item.Split("|")
                    displayname = String.Empty
                    tblName = String.Empty
                    If isOrRemote Then
                        ' On newer servers each item needs at least five fields, since field 4 is
                        ' read unconditionally.
                        roomKey = DownloadLogsHelper.ReadReplaceData(sAcdBodies(4))
                    Else
                        roomKey = DownloadLogsHelper.ReadReplaceData(sAcdBodies(0))
                    End If
                    sMessageID = sAcdBodies(1)
                    readDate = OM.Common.Modcommon.ToDateTime(sAcdBodies(2))
                    If sAcdBodies.Length > 5 Then
                        tblName = DownloadLogsHelper.ReadReplaceData(sAcdBodies(5))
                    End If
                    ' Without a table name from the server, the table is derived from the read
                    ' date.
                    If String.IsNullOrEmpty(tblName) Then
                        tblName = OMLOGDB.CTableName(readDate)
                    End If
                    ' TryParse sets uid to 0 when field 3 is not a number, so no name is looked up
                    ' and a previous item's ID is never reused.
                    Long.TryParse(sAcdBodies(3), uid)
                    If uid > 0 Then
                        Dim u As LUser = UserCollection.GetUser(uid)
                        If u IsNot Nothing Then
                            displayname = u.Name
                        End If
                    End If
                    uLogs.Add(New LastChatRoomLog With {.GroupChatKey = roomKey, .MessageID = sMessageID,
                                                        .ReadDate = readDate, .DisplayName = displayname,
                                                        .TableName = tblName})
                End If

            Next

            '--Update Log
            If uLogs.Count > 0 Then
                ' Sorted by room, then message, then read date before the update.
                uLogs = uLogs.OrderBy(Function(r) r.GroupChatKey).ThenBy(Function(r) r.MessageID).ThenBy(Function(r) r.ReadDate).ToList

                OMLOGDB.UpdateChatRoomAcknowledgedUsers(ExClient.Client.Displayname, uLogs)

                AckActions.LoadAcknowledgementMessages()
                ' Each room's window is updated once, however many items it had.
                Dim roomKeys As String() = (From ack In uLogs Select ack.GroupChatKey).Distinct.ToArray
                If roomKeys IsNot Nothing AndAlso roomKeys.Count > 0 Then
                    Dim parent As ChatMaster
                    For Each room In roomKeys
                        roomKey = room
                        If ICHAT_TABS.IsGroupChatFormExsits(roomKey) Then
                            parent = ICHAT_TABS.GetGroupChatForm(roomKey)
                            If parent.IsLoaded Then
                                logRead = uLogs.Where(Function(r) r.GroupChatKey = roomKey).ToList
                                ' The Count is used as a Boolean here, so any non-zero count
                                ' passes.
                                If logRead IsNot Nothing AndAlso logRead.Count Then
                                    parent.ThreadUpdatAckMessages(logRead)
                                End If
                            End If
                        End If
                    Next
                End If

            End If
            ToDoIntervalTask.Add("RECENTTAB", AddressOf Actions.LoadRecentTab, 5)
            NewMessageChatroomHelper.OpenChatroom()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Request Acknowledegement Chatroom Messages
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub RequestAcknowledgedGroupChatMessageIDLog(uLog As LastChatRoomLog)
        Try
            If uLog Is Nothing Then Exit Sub
            Dim sUserID As String = String.Empty
            If Not String.IsNullOrEmpty(uLog.DisplayName) Then
                Dim u As LUser = UserCollection.GetUserByName(uLog.DisplayName)
                If u IsNot Nothing Then
                    sUserID = u.UserId
                End If
            End If
            RequestAcknowledgedGroupChatMessage(String.Format("{0}|{1}|{2}",
                                                              uLog.MessageID, sUserID, uLog.MessageIDs))


        Catch ex As Exception
            LogData("RequestAcknowledgedChatRoomMessageIDLog", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Request Acknowledegement Chatroom Messages
    ''' </summary>
    ''' <param name="lastMessageIDWithUserID">Room Keys and Message IDs
    ''' 5;SENDER JID;DATETIME(YYYY-MM-DD HH:mm:ss UTC);
    ''' PACKET ID;MessageID|UserID(Separator);MessageID|UserID...
    ''' </param>
    ''' <remarks></remarks>
    Private Shared Sub RequestAcknowledgedGroupChatMessage(lastMessageIDWithUserID As String)
        Try

            Dim msg As New Message()

            msg.Type = MessageType.chat

            msg.From = ExClient.Client().MyJid
            msg.SetAttribute("mt", 5)
            msg.SetAttribute("cmd", 74)
            msg.SetAttribute("mid", lastMessageIDWithUserID)
            msg.SetAttribute("rmtype", "GA")

            ExClient.Client.Send(msg)
        Catch ex As Exception
            LogData("RequestChatroomMessage", ex)
        End Try


    End Sub
    ''' <summary>
    ''' Log New Message Date
    ''' </summary>
    ''' <param name="m"></param>
    ''' <remarks></remarks>
    Public Shared Sub UpdateGroupChatReadMessages(m As Protocol.client.Message)
        Try


            Dim uLogs As New List(Of LastChatRoomLog)
            Dim displayname As String
            Dim roomKey As String
            Dim uid As Long
            Dim readDate As Date
            Dim sMessageID As String
            Dim tblName As String
            For Each item In m.Body.Split(",")
                If Not String.IsNullOrEmpty(item) Then
                    Dim sAcdBodies As String() = item.Split("|")
                    displayname = String.Empty
                    roomKey = String.Empty
                    sMessageID = String.Empty
                    tblName = String.Empty
                    If Not String.IsNullOrEmpty(sAcdBodies(2)) Then
                        Dim u As LUser = UserCollection.GetUser(CInt(sAcdBodies(2)))
                        If u IsNot Nothing Then
                            displayname = u.Name
                        End If
                    End If
                    If sAcdBodies.Length > 3 Then
                        roomKey = DownloadLogsHelper.ReadReplaceData(sAcdBodies(3))
                    End If
                    readDate = OM.Common.Modcommon.ToDateTime(sAcdBodies(1))
                    If sAcdBodies.Length > 5 Then
                        tblName = DownloadLogsHelper.ReadReplaceData(sAcdBodies(5))
                    End If
                    If String.IsNullOrEmpty(tblName) Then
                        tblName = OMLOGDB.CTableName(readDate)
                    End If
                    uLogs.Add(New LastChatRoomLog With {.MessageID = sAcdBodies(0), .ReadDate = readDate,
                                                        .DisplayName = displayname, .GroupChatKey = roomKey,
                                                        .TableName = tblName})
                End If
            Next

            ' Returns before touching the database when every item was empty.
            If uLogs.Count = 0 Then Exit Sub
            uLogs = uLogs.OrderBy(Function(r) r.MessageID).ThenBy(Function(r) r.ReadDate).ToList
            OMLOGDB.UpdateGroupChatAcknowledgedUsers(ExClient.Client.Displayname, uLogs)

            AckActions.LoadAcknowledgementMessages()
            ToDoIntervalTask.Add("RECENTTAB", AddressOf Actions.LoadRecentTab, 5)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    
    ''' <summary>
    ''' Update Chatroom message  date if it is validated
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub UpdateChatroomMessageDate()
        Try
            Dim sValue As String = OMDB.GetSettingsValue("ChatroomMessageUpdatedDate", "", False)
            Dim fromDate As Date
            Dim updateDate As Boolean
            If Not String.IsNullOrEmpty(sValue) Then
                fromDate = OM.Common.Modcommon.ToDateTime(sValue)
                If DateDiff(DateInterval.Day, fromDate, Now.Date) > 6 Then
                    updateDate = True
                End If
            Else
                updateDate = True
            End If
            If updateDate Then
                OMDB.SaveSettingstoDB("ChatroomMessageUpdatedDate", OMLOGDB.ConvertDate(Now))
                Dim chatRooms As List(Of OM.OMDB.DTO.ChatRoom) = OMDB.GetChatRooms
                Dim roomKeys As String() = (From c In chatRooms Select c.GetRoomKey).ToArray

                Dim lastLMes As List(Of LastChatRoomLog) = OMLOGDB.GetChatRoomLastMessageDates(roomKeys)
                ' No dates from the log database leaves the room rows unchanged.
                If lastLMes Is Nothing OrElse lastLMes.Count = 0 Then Exit Sub
                OMDB.UpdateChatRoomLastMessageDate(lastLMes)

            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Get ChatRoom from Local Database"
    ''' <summary>
    ''' Lazily built lookup of room ID, name, key and photo path; Nothing means it must be rebuilt
    ''' from the database on next use.
    ''' </summary>
    Private Shared _chatroomInfos As List(Of ChatRoomInfo)
    ''' <summary>
    ''' Builds the cache once from the database and returns the shared list itself. If the database
    ''' returns Nothing, the cache stays Nothing and the next call tries again.
    ''' </summary>
    Public Shared Function GetAllChatRooms() As List(Of ChatRoomInfo)
        Try
            If _chatroomInfos Is Nothing Then
                Dim chatRooms As List(Of OM.OMDB.DTO.ChatRoom) = OMDB.GetChatRooms

                If chatRooms IsNot Nothing Then
                    _chatroomInfos = (From c In chatRooms Select New ChatRoomInfo With
                                                  {.ChatRoomID = c.ChatRoomID, .ChatRoomName = c.ChatRoomName,
                                                  .ChatRoomKey = c.GetRoomKey,
                                                  .PhotoPath = HtmlHelper.GetChatRoomImagePath(c.PhotoKey)}).ToList
                End If
            End If
            Return _chatroomInfos
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string when no rooms are cached, and Nothing when rooms exist but none has
    ''' this key.
    ''' </summary>
    Public Shared Function GetChatRoomName(key As String) As String
        Try
            Dim sName As String = String.Empty
            Call GetAllChatRooms()
            If _chatroomInfos IsNot Nothing AndAlso _chatroomInfos.Count > 0 Then
                sName = (From c In _chatroomInfos
                        Where c.ChatRoomKey = key
                        Select c.ChatRoomName).FirstOrDefault
            End If
            Return sName
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Looks up by room key only; Nothing when the cache is empty or the key is absent.
    ''' </summary>
    Public Shared Function GetChatRoom(key As String) As ChatRoomInfo
        Try
            Dim room As ChatRoomInfo = Nothing
            Call GetAllChatRooms()
            If _chatroomInfos IsNot Nothing AndAlso _chatroomInfos.Count > 0 Then
                room = (From c In _chatroomInfos
                        Where c.ChatRoomKey = key
                        Select c).FirstOrDefault
            End If
            Return room
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Falls back to the built-in hash image only when no rooms are cached. A key missing from a
    ''' non-empty cache returns Nothing.
    ''' </summary>
    Public Shared Function GetChatRoomPhotoPath(key As String) As String
        Try
            Dim sPhotoPath As String = String.Empty
            Call GetAllChatRooms()
            If _chatroomInfos IsNot Nothing AndAlso _chatroomInfos.Count > 0 Then
                sPhotoPath = (From c In _chatroomInfos
                        Where c.ChatRoomKey = key
                        Select c.PhotoPath).FirstOrDefault
            Else
                sPhotoPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.c_hash, "c_hash.png")
            End If
            Return sPhotoPath
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Called after every add, rename, photo change or delete so the next lookup rebuilds from the
    ''' database.
    ''' </summary>
    Public Shared Sub ClearChatRoomsInMemory()
        _chatroomInfos = Nothing
    End Sub
#End Region

End Class
