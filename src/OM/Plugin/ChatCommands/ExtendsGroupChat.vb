' Group chat and chat room actions on an open chat window: invites, removal, entering and leaving,
' notification settings, member details.
Imports TortaTro
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client

Namespace Global.OM
    Partial Public Module ChatCommands
        Public NotInheritable Class ExtendsGroupChat

            ''' <summary>Invites one user into the group chat of the window; isBulk is True when many users are invited in a row.</summary>
            Public Shared Sub InviteUser(cForm As ChatMaster, xArg As ExtendsChatArgs, userKey As Jid, Optional isBulk As Boolean = False)
                Throw New NotImplementedException("Group chat invitation (group chat protocol).")
            End Sub

            ''' <summary>Invites every member of a department into the group chat.</summary>
            Public Shared Sub InviteGroup(cForm As ChatMaster, xArg As ExtendsChatArgs, groupName As String)
                Throw New NotImplementedException("Group chat invitation of a department (group chat protocol).")
            End Sub

            ''' <summary>Invites the users of a list given by a plugin.</summary>
            Public Shared Sub InviteUsers(cForm As ChatMaster, xArg As ExtendsChatArgs, inviteUsers As String)
                Throw New NotImplementedException("Group chat invitation of a user list (group chat protocol).")
            End Sub

            Public Shared Sub GroupChatInit(cForm As ChatMaster, xArg As ExtendsChatArgs)
                Throw New NotImplementedException("Group chat set-up (group chat protocol).")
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
            Private Shared Function RoomPresence(xArg As ExtendsChatArgs, leave As Boolean) As Presence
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

            Public Shared Sub RemoveUser(cForm As ChatMaster, xArg As ExtendsChatArgs, userName As String)
                Throw New NotImplementedException("Removing a user from a group chat (group chat protocol).")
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

            Public Shared Sub DisplayUserRemovedMessage(cForm As ChatMaster, xArg As ExtendsChatArgs, userName As String)
                Throw New NotImplementedException("Chat room removal notice.")
            End Sub

            ''' <summary>Turns the chat's notifications on or off, keeps a chat room's choice in the database and, when asked, tells the server.</summary>
            Public Shared Sub ChangeGroupChatNotification(cForm As ChatMaster, xArg As ExtendsChatArgs, val As Boolean, Optional sendToServer As Boolean = True)
                xArg.IsNotification = val
                If xArg.IsChatRoom Then Modcommon.OMDB.UpdateChatRoomNotificationByRoomKey(xArg.Key, val)
                If sendToServer Then Throw New NotImplementedException("Sending the notification setting to the server (group chat protocol).")
            End Sub

            ''' <summary>Takes the chat room's stored notification choice.</summary>
            Public Shared Sub SetChatRoomNotification(xArg As ExtendsChatArgs)
                Dim room As OM.OMDB.DTO.ChatRoom = Modcommon.OMDB.GetChatRoom(xArg.Key)
                If room IsNot Nothing AndAlso room.ChatRoomNotification.HasValue Then xArg.IsNotification = room.ChatRoomNotification.Value
            End Sub

            ''' <summary>Group chats and chat rooms ask the server for their settings; other chats have none.</summary>
            Public Shared Sub SetGroupChatSettingsInInterval(cForm As ChatMaster, xArg As ExtendsChatArgs)
                If xArg Is Nothing OrElse Not (xArg.IsGroupChat OrElse xArg.IsChatRoom) Then Return
                Throw New NotImplementedException("Group chat settings request (group chat protocol).")
            End Sub

            Public Shared Sub ShowAllUsersInMenu(cForm As ChatMaster, xArg As ExtendsChatArgs)
                Throw New NotImplementedException("Group chat member menu.")
            End Sub

            Public Shared Sub EditChatroom(xArg As ExtendsChatArgs)
                Throw New NotImplementedException("Chat room editor.")
            End Sub

            ''' <summary>Requests the details of a member; args: chat key, server user id, version text.</summary>
            Public Shared Sub IntervalRequestUserDetails(args As String())
                Throw New NotImplementedException("Member detail request (protocol).")
            End Sub

            Public Shared Sub OpenCustomGroups(isNew As Boolean, isEdit As Boolean, chatKey As String, groupName As String, customGroupId As Integer, isChatRoom As Boolean, addOfflineUsers As Boolean)
                Throw New NotImplementedException("Custom group chooser for a group chat.")
            End Sub
        End Class
    End Module
End Namespace
