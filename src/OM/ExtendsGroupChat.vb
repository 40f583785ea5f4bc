' Group chat and chat room actions on an open chat window: invites, removal, entering and leaving,
' notification settings, member details.
Imports TortaTro
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client

Namespace Global.OM
    Partial Public Module ChatCommands
        Public NotInheritable Class ExtendsGroupChat

            ' cmd of the chat room notification message (mt 5); a code of this program, next to the ones in use.
            Public Const CMD_ROOM_NOTIFICATION As Integer = 83

            ''' <summary>Invites one user into the group chat of the window; isBulk is True when many users are invited in a row.</summary>
            Public Shared Sub InviteUser(cForm As ChatMaster, xArg As ExtendsChatArgs, userKey As Jid, Optional isBulk As Boolean = False)
                If xArg Is Nothing OrElse userKey Is Nothing OrElse userKey.Bare = ExClient.Client().UserKey Then Return
                ExClient.Client().Send(InviteMessage(xArg, userKey))
            End Sub

            ''' <summary>A mediated multi-user chat invitation: a message to the room with muc#user/invite to the user.</summary>
            Public Shared Function InviteMessage(xArg As ExtendsChatArgs, userKey As Jid) As Message
                Dim m As New Message With {.To = New Jid(xArg.Key)}
                Dim invite As New OM.Packet.protocol.iq.Invite()
                invite.SetAttribute("to", userKey.Bare)
                Dim x As New Element("x") With {.Namespace = "http://jabber.org/protocol/muc#user"}
                x.AddChild(invite)
                m.AddChild(x)
                If xArg.IsChatRoom Then m.SetAttribute("chatroom", "1")
                Return m
            End Function

            ''' <summary>Invites every member of a department into the group chat.</summary>
            Public Shared Sub InviteGroup(cForm As ChatMaster, xArg As ExtendsChatArgs, groupName As String)
                For Each u As OM.User.UserInfo In OM.User.UserServices.GetUserList()
                    If u.Groupname = groupName AndAlso u.UserId <> ExClient.Client().UserId AndAlso Not Actions.CheckHideUser(CInt(u.UserId), u.Groupname) Then InviteUser(cForm, xArg, u.JKey, True)
                Next
            End Sub

            ''' <summary>Invites the users of a list given by a plugin: entries split by comma or semicolon, each a
            ''' user id, a user key (jid) or a display name.</summary>
            Public Shared Sub InviteUsers(cForm As ChatMaster, xArg As ExtendsChatArgs, inviteUsers As String)
                If String.IsNullOrEmpty(inviteUsers) Then Return
                For Each entry As String In inviteUsers.Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim u As OM.User.LUser = FindUser(entry)
                    If u IsNot Nothing Then InviteUser(cForm, xArg, u.JKey, True)
                Next
            End Sub

            Private Shared Function FindUser(entry As String) As OM.User.LUser
                entry = entry.Trim()
                Dim id As Long
                If Long.TryParse(entry, id) Then Return OM.User.UserCollection.GetUser(id)
                If entry.Contains("@") Then Return OM.User.UserCollection.GetUser(Modcommon.UserID(New Jid(entry)))
                Return OM.User.UserCollection.GetUserByName(entry)
            End Function

            ''' <summary>A new group chat that has to be entered joins its room; a chat room's members come from the
            ''' database (AddChatRoomUsers), so it sends nothing here.</summary>
            Public Shared Sub GroupChatInit(cForm As ChatMaster, xArg As ExtendsChatArgs)
                If xArg Is Nothing OrElse xArg.IsChatRoom OrElse Not xArg.NeedAddPresence OrElse xArg.IsExitGroupChat Then Return
                EnterRoom(cForm, xArg)
            End Sub

            ''' <summary>Joins the chat's room again under the own display name.</summary>
            Public Shared Sub EnterRoom(cForm As ChatMaster, xArg As ExtendsChatArgs)
                ExClient.Client().Send(RoomPresence(xArg, False))
            End Sub

            ''' <summary>Leaves the chat's room (unavailable presence to the own nickname in the room).</summary>
            Public Shared Sub ExitGroupChat(cForm As ChatMaster, xArg As ExtendsChatArgs)
                ExClient.Client().Send(RoomPresence(xArg, True))
            End Sub

            ' Multi-user chat presence to room/nickname: a join carries the muc element, a leave is unavailable.
            Public Shared Function RoomPresence(xArg As ExtendsChatArgs, leave As Boolean) As Presence
                Dim roomJid As New Jid(xArg.Key)
                roomJid.Resource = ExClient.Client().Displayname
                Dim p As New Presence
                p.To = roomJid
                If leave Then
                    p.Type = PresenceType.unavailable
                Else
                    p.AddChild(New Element("x") With {.Namespace = "http://jabber.org/protocol/muc"})
                    p.SetAttribute("minify", "1")
                End If
                Return p
            End Function

            ''' <summary>userName is a member's name or user key; the room drops that nickname (Actions.RemoveUserChat).</summary>
            Public Shared Sub RemoveUser(cForm As ChatMaster, xArg As ExtendsChatArgs, userName As String)
                If xArg Is Nothing OrElse String.IsNullOrEmpty(userName) Then Return
                Dim u As OM.User.LUser = If(userName.Contains("@"), FindUser(userName), Nothing)
                Actions.RemoveUserChat(xArg.Key, If(u Is Nothing, userName, u.Name))
            End Sub

            ''' <summary>Takes a member who left out of the window's @ mention list.</summary>
            Public Shared Sub RemoveShortCutCommandUser(cForm As ChatMaster, xArg As ExtendsChatArgs, userName As String)
                If cForm Is Nothing OrElse xArg Is Nothing Then Return
                For Each row As DataGridViewRow In cForm.lstUserArg.Rows
                    If CStr(row.Cells(0).Value) = userName Then
                        cForm.lstUserArg.Rows.Remove(row)
                        Exit For
                    End If
                Next
            End Sub

            ''' <summary>A member taken out of a chat room: a notice in the chat, and the member leaves its lists.</summary>
            Public Shared Sub DisplayUserRemovedMessage(cForm As ChatMaster, xArg As ExtendsChatArgs, userName As String)
                If cForm Is Nothing OrElse xArg Is Nothing OrElse String.IsNullOrEmpty(userName) Then Return
                cForm.DisplayNotificationMessage(xArg, System.Net.WebUtility.HtmlEncode(userName & " " & Modcommon.ChangeLanguageForText("has been removed from the chat room")))
                RemoveShortCutCommandUser(cForm, xArg, userName)
                If cForm.webChat.Document IsNot Nothing Then cForm.webChat.Document.InvokeScript("removegroupuser", New String() {xArg.Key, userName})
            End Sub

            ''' <summary>Turns the chat's notifications on or off, keeps a chat room's choice in the database and, when asked, tells the server.</summary>
            Public Shared Sub ChangeGroupChatNotification(cForm As ChatMaster, xArg As ExtendsChatArgs, val As Boolean, Optional sendToServer As Boolean = True)
                xArg.IsNotification = val
                If xArg.IsChatRoom Then Modcommon.OMDB.UpdateChatRoomNotificationByRoomKey(xArg.Key, val)
                If sendToServer AndAlso xArg.IsChatRoom Then ExClient.Client().Send(NotificationMessage(xArg.Key, val))
            End Sub

            ''' <summary>The room's notification choice for the server, which hands it to the user's other sessions
            ''' (ChatRoom.UpdateChatroomNotification reads To and a body of 1 or 0).</summary>
            Public Shared Function NotificationMessage(roomKey As String, val As Boolean) As Message
                Dim m As New Message With {.Type = MessageType.chat, .To = New Jid(roomKey), .Body = Func.CBit(val)}
                m.SetAttribute("mt", 5)
                m.SetAttribute("cmd", CMD_ROOM_NOTIFICATION)
                Return m
            End Function

            ''' <summary>Takes the chat room's stored notification choice.</summary>
            Public Shared Sub SetChatRoomNotification(xArg As ExtendsChatArgs)
                Dim room As OM.OMDB.DTO.ChatRoom = Modcommon.OMDB.GetChatRoom(xArg.Key)
                If room IsNot Nothing AndAlso room.ChatRoomNotification.HasValue Then xArg.IsNotification = room.ChatRoomNotification.Value
            End Sub

            ''' <summary>A second after a group chat or chat room is shown, its send box state and notification icon
            ''' follow its members and settings; other chats have none.</summary>
            Public Shared Sub SetGroupChatSettingsInInterval(cForm As ChatMaster, xArg As ExtendsChatArgs)
                If xArg Is Nothing OrElse Not (xArg.IsGroupChat OrElse xArg.IsChatRoom) Then Return
                ToDoIntervalTask.Add(String.Format("GCSettings_{0}", xArg.Key), AddressOf ApplyGroupChatSettings, 1, New String() {xArg.Key})
            End Sub

            Private Shared Sub ApplyGroupChatSettings(args As String())
                Try
                    Dim cForm As ChatMaster = Modcommon.ICHAT_TABS.GetGroupChatForm(args(0))
                    Dim xArg As ExtendsChatArgs = Modcommon.ICHAT_TABS.GetExtendsArg(args(0))
                    If cForm Is Nothing OrElse xArg Is Nothing OrElse cForm.IsDisposed Then Return
                    cForm.BeginInvoke(New MethodInvoker(Sub()
                                                            Modcommon.ICHAT_TABS.GroupChatDisableSend(cForm, xArg)
                                                            Modcommon.ICHAT_TABS.ChangeNotificationImage(cForm, xArg)
                                                        End Sub))
                Catch ex As Exception
                    Func.LogData(ex)
                End Try
            End Sub

            ''' <summary>Fills the add-user menu of a group chat: departments, custom groups and all users not in the
            ''' chat; a click invites them.</summary>
            Public Shared Sub ShowAllUsersInMenu(cForm As ChatMaster, xArg As ExtendsChatArgs)
                If cForm Is Nothing OrElse xArg Is Nothing Then Return
                cForm.mnuGroups.DropDownItems.Clear()
                For Each g As OM.User.UserGroup In OM.User.GroupCollection.GetUserGroupsOnly().OrderBy(Function(x) x.Groupname)
                    Dim name As String = g.Groupname
                    cForm.mnuGroups.DropDownItems.Add(name, Nothing, Sub() InviteGroup(cForm, xArg, name))
                Next
                cForm.mnuChatGroups.DropDownItems.Clear()
                For Each cg As OM.OMDB.DTO.CustomGroup In Modcommon.OMDB.GetCustomGroups()
                    Dim id As Long = cg.CustomGroupID
                    cForm.mnuChatGroups.DropDownItems.Add(cg.CustomGroupName, Nothing, Sub() InviteCustomGroup(cForm, xArg, id))
                Next
                cForm.mnuAllgcusers.DropDownItems.Clear()
                For Each u As OM.User.UserInfo In OM.User.UserServices.GetUserList().OrderBy(Function(x) x.Name)
                    If u.UserId = ExClient.Client().UserId OrElse Modcommon.ICHAT_TABS.FindGroupUserIndex(cForm, xArg, u.Name) > -1 Then Continue For
                    If Not Modcommon.ADD_OFFLINEUSER_GROUP_CHAT AndAlso u.UserStatus = OM.User.UserStatus.Offline Then Continue For
                    Dim key As Jid = u.JKey
                    cForm.mnuAllgcusers.DropDownItems.Add(u.Name, Nothing, Sub() InviteUser(cForm, xArg, key, False))
                Next
            End Sub

            Private Shared Sub InviteCustomGroup(cForm As ChatMaster, xArg As ExtendsChatArgs, customGroupId As Long)
                For Each cu As OM.OMDB.DTO.CustomGroupUser In Modcommon.OMDB.GetCustomGroupUsers(customGroupId)
                    Dim u As OM.User.LUser = OM.User.UserCollection.GetUser(cu.ServerUserID)
                    If u IsNot Nothing Then InviteUser(cForm, xArg, u.JKey, True)
                Next
            End Sub

            ''' <summary>Opens the chat room editor (members, photo, name) for an owner or admin of the room.</summary>
            Public Shared Sub EditChatroom(xArg As ExtendsChatArgs)
                If xArg Is Nothing OrElse Not xArg.IsChatRoom Then Return
                Dim room As OM.OMDB.DTO.ChatRoom = Modcommon.OMDB.GetChatRoom(xArg.Key)
                If room Is Nothing Then Return
                Dim own As OM.OMDB.DTO.ChatRoomUser = Modcommon.OMDB.GetChatRoomUser(CInt(room.ChatRoomID), ExClient.Client().UserId)
                If own Is Nothing OrElse own.Role = "M" Then
                    MessageBox.Show(Modcommon.ChangeLanguageForText("No permission to edit"), Modcommon.PRODUCT_NAME)
                    Return
                End If
                OpenCustomGroups(False, True, "", room.GetRoomName, CInt(room.ChatRoomID), False, True)
            End Sub

            ''' <summary>Asks the server for a room member's name and photo; args: chat key, server user id, version text.</summary>
            Public Shared Sub IntervalRequestUserDetails(args As String())
                If args Is Nothing OrElse args.Length < 2 Then Return
                Actions.RequestFilterVCard(ExClient.Client().UserKey, True, False, True, False, False, True, False, False, False, False, "", args(1), False)
            End Sub

            ''' <summary>The custom group / chat room / group chat member chooser, with the arguments of their
            ''' constructors: frmCustomGroupsNew for large user lists and chat rooms, else frmCustomGroups.</summary>
            Public Shared Sub OpenCustomGroups(customGroup As Boolean, chatRoom As Boolean, chatKey As String, groupName As String, chatRoomId As Integer, mnuChatRoom As Boolean, addOfflineUsers As Boolean)
                Dim f As CustomGroupMaster
                If frmMain.IsMaxUsers() OrElse chatRoom Then
                    f = New frmCustomGroupsNew(customGroup, chatRoom, chatKey, groupName, chatRoomId, mnuChatRoom, addOfflineUsers)
                Else
                    f = New frmCustomGroups(customGroup, chatRoom, chatKey, groupName, chatRoomId, mnuChatRoom, addOfflineUsers)
                End If
                CType(f, Form).StartPosition = FormStartPosition.CenterScreen
                CType(f, Form).Show()
            End Sub
        End Class
    End Module
End Namespace
