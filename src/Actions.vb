Imports System.Data.SqlClient
Imports System.IO
Imports OM.Packet.protocol.iq
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.x
Imports OM.Common
Imports OM.Client
Imports OM.Packet
Imports OM.User
Imports OM.OMDB.DTO
Imports OM.Snip.DTO
Imports System.Threading
Imports OM.RD.DTO
Imports OM.ChatCommands.Modcommon
Imports System.Web
Imports OM.Packet.Tools
Imports TortaTro.Modcommon
Imports OM.Plugin
Imports OM.Plugin.Interface

Partial Friend NotInheritable Class Actions

    Public Shared UNREAD_MESSAGE_IDS As List(Of String)
    Public Shared ACKNOWLEDGEMENT_MESSAGE_IDS As List(Of String)

    ''' <summary>
    ''' Writes the in-memory users to the database. On a full refresh every user is sent and the
    ''' flag is passed on to OMDB.AddUser. Otherwise only users that are new or changed are sent.
    ''' ProcessRoster queues this on a thread pool thread after a manual refresh.
    ''' </summary>
    Public Shared Sub AddUsersToDB()
        Try
            Dim users As UserInfo() = UserCollection.GetUsers
            If Not Client.IsFullRefresh Then
                Dim dbUsers As User() = OMDB.GetActiveUserList
                ' The join keeps the users whose active database row matches on server id, key,
                ' display name, group and personal message, so this list holds the unchanged
                ' users. For example, with 10 users of which 7 match, only 3 go on to AddUser.
                Dim usersToAdd As List(Of UserInfo) = (From u In users Join dbU In dbUsers On u.UserId Equals dbU.ServerUserID _
                                            Where dbU.UserKey = u.Key AndAlso dbU.DisplayName = u.Name _
                                            AndAlso dbU.NewGroupName = u.Groupname AndAlso dbU.PersonalMessage = u.PersonalMessage Select a = u).ToList

                ' If no user matched, the whole array is kept. Otherwise the matched users are
                ' taken out with Contains, which compares the same UserInfo instances returned by
                ' the join.
                If (usersToAdd Is Nothing OrElse usersToAdd.Count <= 0) Then
                    'All users should be added since the data does not match with
                    '    users in database.
                Else
                    'Remove those users from the list which are already in database
                    users = (From u In users Where Not usersToAdd.Contains(u)).ToArray
                End If
            End If

            ' GroupName and NewGroupName both get the current group, so the stored row reflects
            ' the latest roster grouping.
            Dim dtoUsers As List(Of User) = (From u In users Select New User With {.ServerUserID = u.UserId, _
                                                                                    .DisplayName = u.Name, .GroupName = u.Groupname, _
                                                                                    .NewGroupName = u.Groupname, .UserKey = u.Key, _
                                                                                    .Status = u.Status, _
                                                                                    .PersonalMessage = u.PersonalMessage}).ToList

            OMDB.AddUser(dtoUsers, Client.IsFullRefresh)
            ' The flag is reset only after AddUser returns. If AddUser throws, the next call does
            ' another full refresh.
            Client.IsFullRefresh = False
        Catch ex As Exception
            ' Exceptions are logged and swallowed. This matters because the method runs on a
            ' thread pool thread, where an unhandled exception would end the process.
            LogData("AddUsersToDB", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Process roster.
    ''' </summary>
    ''' <param name="xClient">XMPP client.</param>
    ''' <param name="rosters">Roster element to process.</param>
    ''' <remarks></remarks>
    Public Shared Sub ProcessRoster(ByVal xClient As XMPPClient, _
                                      ByVal rosters As IQ)
        ' Handles a whole roster IQ by feeding each item to the per-item overload, then finishes
        ' the grid and releases queued presence work.
        Try
            Dim st As Date = Now
            Dim rosterQuery As Roster = TryCast(rosters.Query, Roster)
            Dim iSfullRosterpacket As Boolean = False
            Application.DoEvents()
            ' The flag is passed as needSortGrid. A pushed "set" roster therefore sorts the grid
            ' and updates photo and details per item, while a "result" roster skips that per item
            ' and relies on the single SortGrid call further down.
            If rosters.Type = IqType.set Then iSfullRosterpacket = True
            ' Layout is suspended while many rows are removed and re-added, so the grid does not
            ' redraw once per item.
            frmUsers.dgvUsers.SuspendLayout()
            If rosterQuery IsNot Nothing Then
                For Each item As OM.Packet.protocol.iq.RosterItem In rosterQuery.Items
                    ProcessRoster(xClient, item, True, False, iSfullRosterpacket)
                    ' DoEvents between items keeps the UI responsive on long rosters.
                    Application.DoEvents()
                Next

                ' An empty result roster with a grid that has no columns means the grid was never
                ' built. It is initialised here so the current user can still be shown.
                If rosterQuery.Items.Count = 0 AndAlso
                    rosters.Type = IqType.result AndAlso
                    frmUsers.dgvUsers.ColumnCount = 0 Then

                    frmUsers.InitializeUserGrid(True)
                    If ALL_USERS_TAB_SELECTED AndAlso xClient.Authenticated Then
                        frmUsers.LoadCurrentUser()
                    End If
                End If
            End If

            ' The empty branch leaves the order alone while the recent tab shows recent users; in
            ' every other case the grid is sorted.
            If RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS Then

            Else
                frmUsers.SortGrid()
            End If
            frmUsers.dgvUsers.ResumeLayout()

            frmMain.OpenChatForsmileyLoading()
            ' IsRosterEnd must be set before the "Presence" task is replayed. ProcessPresence
            ' re-queues any presence while the flag is False, so the replayed packets would
            ' otherwise go straight back into the queue.
            If xClient.Authenticated AndAlso Not rosters.HasAttribute("skippresence") Then
                xClient.IsRosterEnd = True
                ToDoTask.DoTask("Presence")
                ToDoTask.DoTask("UserPresence")
                frmMain.DockToRight()
            End If
            ' On a roster refresh the presence and loaded flags are set here, because the
            ' first-presence path in ProcessPresence will not run again.
            If xClient.IsRefreshRoster Then
                Client.ReceivedPresense = True
                frmUsers.ChangeHidePhoto()
                Client.IsUsersLoaded = True
                frmUsers.userstable.AcceptChanges()
            End If

            'This check is done here because of new system events fired.
            '   Issue is to load all users from database earlier.
            If rosters.HasAttribute("manualrefresh") Then
                ' Chat rooms are added on a manual refresh. The database sync is queued only when
                ' Is_Above_1_9_25_Server returns False. AssignUsersRank runs on this thread, so it
                ' can run before AddUsersToDB finishes.
                frmUsers.AddChatRooms()
                If Not Is_Above_1_9_25_Server() Then
                    ThreadPool.QueueUserWorkItem(AddressOf AddUsersToDB)
                End If
                AssignUsersRank()
            End If
        Catch ex As Exception
            ' Errors end the roster pass after logging. Any item not yet processed is skipped.
            LogData("ProcessRoster1", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Process roster.
    ''' </summary>
    ''' <param name="xClient">XMPP client.</param>
    ''' <param name="item">RosterItem element to process. Which will be processed further.</param>
    ''' <remarks></remarks>
    Public Shared Sub ProcessRoster(ByVal xClient As XMPPClient, _
                                   ByVal item As RosterItem, _
                                   Optional ByVal displayInGrid As Boolean = True, _
                                   Optional ByVal saveToDb As Boolean = False, _
                                   Optional ByVal needSortGrid As Boolean = True)
        ' Updates one roster item. It finds or creates the LUser, takes its current row out of the
        ' grid and refreshes its fields from the item. Then it updates group counts, optionally
        ' saves to the database and re-adds the row.
        Try
            ' Items without a Jid cannot be mapped to a user id and are ignored.
            If item.Jid Is Nothing Then Exit Sub

            Dim itemUserId As Integer = UserID(item.Jid)
            Dim isCurrentLoginUser As Boolean = (itemUserId = Client.UserId)
            Dim isNewGrp As Boolean
            Dim userKey As String = Nothing
            Dim grpName As String = Nothing
            Dim u As LUser = UserCollection.GetUser(itemUserId)
            ' An unknown user starts as Offline, and isNewGrp marks that it must be added to
            ' UserCollection and counted in its group below.
            If u Is Nothing Then
                u = New LUser
                isNewGrp = True
                u.UserStatus = UserStatus.Offline
            Else
                ' The old resource and group are kept so the resource can be restored when the
                ' item carries a bare Jid, and so a group move can be detected.
                userKey = u.JKey.Resource
                grpName = u.Groupname

                ' The existing row is removed from the list that matches the user's status; it is
                ' re-added further down. OfflineMobile counts as online only when
                ' DISPLAY_MOBILE_STATUS_ONLINE is set.
                If displayInGrid Then
                    Select Case u.UserStatus
                        Case UserStatus.Offline
                            frmUsers.RemoveOfflineUserFromGrid(u)
                        Case UserStatus.OfflineMobile
                            If DISPLAY_MOBILE_STATUS_ONLINE Then
                                frmUsers.RemoveOnlineUserFromGrid(u)
                            Else
                                frmUsers.RemoveOfflineUserFromGrid(u)
                            End If
                        Case Else
                            frmUsers.RemoveOnlineUserFromGrid(u)
                    End Select
                End If
            End If

            ' A removed subscription only marks the user as filtered and stops. The user stays in
            ' UserCollection, and its grid row has already been removed above.
            If item.Subscription = SubscriptionType.remove Then
                If u IsNot Nothing Then u.IsFilterUser = True
                Exit Sub
            End If

            ' Items that are not displayed are hidden and filtered, which ProcessPresence later
            ' uses to skip grid and notification work.
            If Not displayInGrid Then
                u.UserStatus = UserStatus.Hidden
                u.IsFilterUser = True
            End If

            ' A missing "pk" attribute clears the photo key, so a removed photo is picked up.
            If item.HasAttribute("pk") Then
                u.PhotoKey = item.GetAttribute("pk")
            Else
                u.PhotoKey = String.Empty
            End If
            If item.HasAttribute("pmsg") Then
                u.PersonalMessage = (item.GetAttribute("pmsg"))
            End If
            ' The property is passed ByRef, so VB writes the TryParse result back. A non-numeric
            ' rank therefore sets Rank to 0.
            If item.HasAttribute("rank") Then Long.TryParse(item.GetAttribute("rank"), u.Rank)
            ' A bare Jid gets the stored resource back. For example, bare "a@host" with stored key
            ' "k1" becomes "a@host/k1", so the user's resource survives roster updates.
            If Not item.Jid.HasResource AndAlso Not String.IsNullOrEmpty(userKey) Then
                u.JKey = New OM.Packet.Jid(String.Format("{0}/{1}", item.Jid.Bare, userKey))
            Else
                u.JKey = item.Jid
            End If
            u.Name = item.Name
            ' When the letter image name changes, for example after a rename, the old image is
            ' deleted before the new key is stored.
            Dim newLetterImageName As String = LetterImage.GetLetterImageName(u.UserId, u.Name, False)
            If Not String.IsNullOrEmpty(u.PhotoLetterKey) AndAlso newLetterImageName <> u.PhotoLetterKey Then
                LetterImage.DeleteLetterImage(u.PhotoLetterKey)
            End If
            u.PhotoLetterKey = newLetterImageName

            If u.UserId = xClient.UserId Then
                frmMain.SetCurrentUserName(item.Name)
            End If

            ' Only the first group of the item is used, with spaces trimmed. For the logged-in
            ' user, the group and display name are also copied into Client.
            If CType(item, RosterItem).GetGroups().Count > 0 Then
                Dim grp As OM.Packet.protocol.Group = DirectCast(CType(item, RosterItem).GetGroups.Item(0), OM.Packet.protocol.Group)
                u.Groupname = grp.Name.Trim
                If isCurrentLoginUser Then
                    Client.Groupname = u.Groupname
                    Client.Displayname = u.Name
                End If
            End If
            ' Group counts: a new user increments its group. An existing user moving from group A
            ' to group B decrements A and increments B. If either name is empty, the counts are
            ' left unchanged.
            If isNewGrp Then
                'New user add in collection.
                AddGroupInCollection(u.Groupname)
                UserCollection.Add(u.UserId, u)
            Else
                If Not String.IsNullOrEmpty(grpName) AndAlso Not String.IsNullOrEmpty(u.Groupname) AndAlso Not grpName.Equals(u.Groupname) Then
                    RemoveUserInGroupCollection(grpName)
                    AddGroupInCollection(u.Groupname)
                End If
            End If

            ' Hidden users are still saved but marked inactive in the database.
            If saveToDb Then
                Dim dbU As New User
                dbU.DisplayName = u.Name
                dbU.ServerUserID = u.UserId
                dbU.UserKey = u.Key
                dbU.GroupName = u.Groupname
                dbU.NewGroupName = u.Groupname

                OMDB.AddUser(dbU)
                If Not displayInGrid Then OMDB.UpdateUserActive(u.UserId, False)
            End If

            ' The row is re-added only when displayed, which restores the row removed at the start
            ' with the refreshed data.
            If displayInGrid Then
                frmUsers.AddUsersToGrid(u, needSortGrid, True)
            End If

            ' needSortGrid also gates the photo database update and the detail refresh, so both
            ' are skipped for items of a "result" roster.
            If needSortGrid Then
                UpdatePhotoToDB(u.UserId, u.PhotoKey)
                frmUsers.ChangeUserDetailfromServer(u)
            End If
        Catch ex As Exception
            LogData("ProcessRoster", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Counts users per group. A null or blank name is ignored. A first use creates the group with
    ''' a count of 1, and any later use increments it.
    ''' </summary>
    Private Shared Sub AddGroupInCollection(ByVal groupName As String)
        Try
            If groupName Is Nothing Then groupName = String.Empty
            groupName = groupName.Trim
            If String.IsNullOrEmpty(groupName) Then Exit Sub

            Dim grp As UserGroup = GroupCollection.GetGroup(groupName)
            If grp Is Nothing Then
                grp = New UserGroup
                grp.Groupname = groupName
                grp.UsersCount = 1
                GroupCollection.Add(groupName, grp)
            Else
                grp.UsersCount = grp.UsersCount + 1
            End If
        Catch ex As Exception
            LogData("AddGroupInCollection", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Decrements the count of an existing group. The group stays in GroupCollection even when its
    ''' count reaches zero, and unknown names are ignored.
    ''' </summary>
    Private Shared Sub RemoveUserInGroupCollection(ByVal groupName As String)
        Try
            Dim ug As UserGroup = GroupCollection.GetGroup(groupName)
            If ug IsNot Nothing Then
                ug.UsersCount = ug.UsersCount - 1
            End If
        Catch ex As Exception
            LogData("RemoveUserInGroupCollection", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Process presence.
    ''' </summary>
    ''' <param name="xClient">XMPP client.</param>
    ''' <param name="pres">Presence element to process.</param>
    ''' <remarks></remarks>
    Public Shared Sub ProcessPresence(ByVal xClient As XMPPClient, _
                                         ByVal pres As Presence)
        ' Handles one presence packet for a contact, the current user or a group chat. It drives
        ' grid changes, notifications, sounds, database updates and photo refreshes.
        Try
            If pres.From Is Nothing Then Exit Sub
            ' Group chat presence is recognised by "conference." anywhere in the sender string.
            ' Chat rooms are recognised by a "chatroom" attribute.
            Dim isGroupChat As Boolean = pres.From.ToString.Contains("conference.")
            Dim isChatRoom As Boolean = pres.HasAttribute("chatroom")
            Dim bulkPresence As Boolean = pres.HasAttribute("bulk")
            Dim isSyncPersonalMessage As Boolean = pres.HasAttribute("syncpersonalmessage")

            ' Until the roster has ended, presence is parked under the "Presence" task key.
            ' ProcessRoster replays it after setting IsRosterEnd.
            If Not xClient.IsRosterEnd Then
                'Delay process presence
                ToDoTask.Add(xClient, "Presence", pres, False, False, 5)
                Exit Sub
            End If
            ' With mobile shown as online, a mobile presence is handled by the available branch
            ' instead of the unavailable one.
            If pres.Show = ShowType.mobile AndAlso Modcommon.DISPLAY_MOBILE_STATUS_ONLINE Then
                pres.Type = PresenceType.available
            End If

            Dim u As LUser
            ' Only direct presence is looked up as a user. A presence from an unknown user that is
            ' not a group chat is dropped, and so is a chat room presence that is not a group
            ' chat.
            If Not isGroupChat AndAlso Not isChatRoom Then
                u = UserCollection.GetUser(UserID(pres.From))
            End If
            If u Is Nothing AndAlso Not isGroupChat Then
                Exit Sub
            End If
            If u IsNot Nothing Then
                ' Bulk presence leaves StatusTime unchanged.
                If Not bulkPresence Then
                    u.StatusTime = Date.Now
                End If
            End If

            ' The previous status is captured before any change, so transitions such as Offline to
            ' online can be detected below.
            Dim oldUserStatus As UserStatus = Nothing
            If u IsNot Nothing Then oldUserStatus = u.UserStatus
            If u IsNot Nothing AndAlso pres.HasAttribute("nid") Then
                ' CShort throws on a non-numeric "nid"; the outer catch then logs it and the whole
                ' presence is dropped.
                u.NetworkID = CShort(pres.GetAttribute("nid"))
            End If

            Select Case pres.Type
                Case PresenceType.unavailable
                    ' For group chat, an unavailable presence deletes the chat room or goes to an
                    ' open group chat form. If no form is open, the current user's own leave drops
                    ' its pending task, and other leaves are appended only when a task for that
                    ' room already exists.
                    If isGroupChat Then
                        If isChatRoom Then
                            ChatRoom.DeleteChatRoom(pres)
                        Else
                            Dim userGroup As String = pres.From.Bare
                            If ICHAT_TABS.IsGroupChatFormExsits(userGroup) Then
                                ICHAT_TABS.ProcessPresence(ICHAT_TABS.GetGroupChatForm(userGroup), ICHAT_TABS.GetExtendsArg(userGroup), pres)
                            Else
                                If pres.From.Resource IsNot Nothing AndAlso pres.From.Resource.Equals(xClient.Displayname) Then
                                    'Current user.
                                    ToDoTask.Remove(userGroup)
                                ElseIf ToDoTask.CheckTaskExists(userGroup) Then
                                    ToDoTask.Add(xClient, userGroup, pres, False, False, 0)
                                End If
                            End If
                        End If
                        Exit Sub
                    End If

                    ' The current user's own unavailable presence comes from the server. It resets
                    ' idle, marks the client active, completes first-presence setup if needed and
                    ' schedules DoTasks, without changing the grid.
                    If u.JKey.Bare.Equals(xClient.UserKey) Then
                        SystemIdleTimer.ResetIdleValue()
                        xClient.IsActive = True  'FROM server SO ACTIVE
                        If Not xClient.ReceivedPresense Then
                            SetReceivedPresense(u)
                        End If
                        ToDoIntervalTask.Add("DoTasks", AddressOf DoTasks, 5)
                        Exit Sub
                    Else
                        ' An unavailable presence with mobile show becomes OfflineMobile. Because
                        ' of the earlier remap, this case only arises when
                        ' DISPLAY_MOBILE_STATUS_ONLINE is off.
                        If pres.Show = ShowType.mobile Then
                            u.UserStatus = UserStatus.OfflineMobile
                        Else
                            u.UserStatus = UserStatus.Offline
                        End If

                        ' No status change means nothing further is done, which avoids duplicate
                        ' events, notifications and sounds.
                        If u.UserStatus = oldUserStatus Then
                            Exit Sub
                        End If
                        Dim ug As UserGroup = GroupCollection.GetGroup(u.Groupname)

                        ' Filtered users have no visible row, so only unfiltered users are removed
                        ' from the online list.
                        If Not u.IsFilterUser Then
                            If xClient.ReceivedPresense AndAlso (Not u.IsFilterUser AndAlso (CheckHideUser(u.UserId, u.Groupname) = False)) Then
                                frmUsers.changegrid = False
                            End If
                            frmUsers.RemoveUserOnline(u)
                        End If
                        OM.User.UserServices.RaiseEvent_OnStatusChange(u)

                        ' The logoff toast and sound appear only after the initial presence has
                        ' been received, so the login burst stays quiet. Users hidden by
                        ' CheckHideUser never trigger them.
                        If xClient.ReceivedPresense Then
                            If Not u.IsFilterUser Then
                                If (CheckHideUser(u.UserId, u.Groupname) = False) Then
                                    ShowStatusNotification(u.UserId, String.Format("{0}{1} " & ChangeLanguageForText("Logged Off") & ".", u.Name, vbNewLine))
                                    If IS_LOGOUT_SOUND Then IPLAY_SOUND.PlaySound(LOGOUT_SOUND)
                                End If
                            End If
                        End If

                        ' The sign-off event is raised before the user's seal is removed.
                        OM.User.UserServices.RaiseEvent_OnSignOff(u)
                        'Remove user's seal on sign off
                        SealHelper.RemoveUser(u.UserId)
                    End If
                Case PresenceType.available
                    ' A group chat available presence goes to an open form or is queued under the
                    ' room's key. The "received" attribute leaves the Select without queuing.
                    If isGroupChat Then
                        Dim userGroup As String = pres.From.Bare
                        If ICHAT_TABS.IsGroupChatFormExsits(userGroup) Then
                            ICHAT_TABS.ProcessPresence(ICHAT_TABS.GetGroupChatForm(userGroup), ICHAT_TABS.GetExtendsArg(userGroup), pres)
                        Else
                            If pres.HasAttribute("received") Then Exit Select
                            ToDoTask.Add(xClient, userGroup, pres, False, False, 0)
                        End If
                        Exit Sub
                    End If

                    Try
                        ' An API presence without status text is dropped if the stored API message
                        ' differs from the user's current one. In that case SendPresence is
                        ' scheduled under the "UP" key instead.
                        Dim isApiPresence As Boolean = pres.HasAttribute("api")
                        If isApiPresence AndAlso String.IsNullOrEmpty(pres.Status) Then
                            Dim personalMessage As String = OMDB.GetApiPersonalMessage(u.UserId)
                            If personalMessage IsNot Nothing AndAlso Not String.IsNullOrEmpty(personalMessage) AndAlso Not String.IsNullOrEmpty(u.PersonalMessage) AndAlso Not u.PersonalMessage.Equals(personalMessage) Then
                                ToDoIntervalTask.Add("UP", AddressOf SendPresence, 2)
                                Exit Sub
                            End If
                        End If

                        ' When the server part of the stored key is empty or differs from the
                        ' sender's server, the grid and open chats are rekeyed to the new Jid. For
                        ' example, a stored server "s1" and an incoming "s2" trigger ChangeUserKey
                        ' and ChangeChatKey.
                        Dim currKey As String = ServerKey(u.Key).Trim
                        Dim newKey As String = pres.From.Server.Trim

                        If String.IsNullOrEmpty(currKey) OrElse Not currKey = newKey Then
                            If Not String.IsNullOrEmpty(newKey) Then
                                frmUsers.ChangeUserKey(u, pres.From.Bare)
                                ChangeChatKey(u, pres.From)
                            End If
                        End If

                        u.JKey = pres.From
                        ' Status holds the show value's name, or an empty string for normal show.
                        u.Status = CStr(IIf(pres.Show <> ShowType.normal, pres.Show.ToString, String.Empty))
                        If u.PersonalMessage Is Nothing Then u.PersonalMessage = String.Empty
                        Dim isChangePM As Boolean = False
                        Dim newPersonalMessage As String = pres.Status
                        ' The comparison runs before the null check, so a presence without status
                        ' counts as a change whenever the stored message is non-null.
                        isChangePM = Not u.PersonalMessage.Equals(newPersonalMessage)
                        If newPersonalMessage Is Nothing Then newPersonalMessage = String.Empty
                        ' An OfflineMobile user keeps the old message unless a non-empty one
                        ' arrives. Sync presences also only overwrite with non-empty text. Any
                        ' other presence overwrites the message, even with an empty one.
                        If u.UserStatus = UserStatus.OfflineMobile Then
                            If Not String.IsNullOrEmpty(newPersonalMessage) Then
                                u.PersonalMessage = newPersonalMessage.Trim
                            End If
                        ElseIf Not isSyncPersonalMessage OrElse (isSyncPersonalMessage AndAlso Not String.IsNullOrEmpty(newPersonalMessage)) Then
                            u.PersonalMessage = newPersonalMessage.Trim
                        End If

                        ' Users coming from Offline are not updated in place; they are added
                        ' through AddUserOnline further down.
                        If oldUserStatus <> UserStatus.Offline Then
                            frmUsers.ChangePersonalMessageAndStatus(u, oldUserStatus)
                        End If
                        OM.User.UserServices.RaiseEvent_OnStatusChange(u)
                        ' The personal message is written to the database only when it changed and
                        ' the presence is not bulk.
                        If Not bulkPresence AndAlso isChangePM Then
                            OMDB.UpdatePersonalMessage(u.UserId, u.PersonalMessage, isApiPresence)
                        End If
                        ' The login toast and sound fire only for a change from Offline or
                        ' OfflineMobile, after the initial presence, and not during a roster
                        ' refresh or for filtered or hidden users.
                        If Not bulkPresence AndAlso xClient.ReceivedPresense AndAlso Not u.IsFilterUser AndAlso Not xClient.IsRefreshRoster Then
                            If oldUserStatus.Equals(UserStatus.Offline) OrElse oldUserStatus.Equals(UserStatus.OfflineMobile) Then
                                If CheckHideUser(u.UserId, u.Groupname) = False Then
                                    ShowStatusNotification(u.UserId, String.Format("{0}{1} " & ChangeLanguageForText("Logged In") & ".", u.Name, vbNewLine))
                                    If IS_LOGIN_SOUND Then IPLAY_SOUND.PlaySound(LOGIN_SOUND)
                                    frmUsers.changegrid = False
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        LogData("ProcessPresence-Available", ex)
                    End Try

                    ' For the current user, a missing "nsid" or one that differs from this
                    ' client's SessionID triggers SystemIdleTimer.ResetIdle. Status and message
                    ' are then copied to the client.
                    If u.UserId.Equals(xClient.UserId) Then
                        Dim msgSessionId As String = pres.GetAttribute("nsid")
                        If String.IsNullOrEmpty(msgSessionId) OrElse Not String.Compare(msgSessionId, xClient.SessionID) = 0 Then
                            SystemIdleTimer.ResetIdle()
                        End If

                        xClient.Status = u.Status
                        xClient.PersonalMessage = u.PersonalMessage

                        ' The first own presence runs the one-time setup in SetReceivedPresense.
                        ' Later ones flush queued IQSI and Message tasks and refresh the main
                        ' form's status.
                        If Not xClient.ReceivedPresense Then
                            SetReceivedPresense(u)
                            If xClient.IsPeerClient Then
                                frmUsers.AddUserOnline(u)
                            End If
                            xClient.IsUsersLoaded = True
                        Else
                            ToDoTask.DoTask("IQSI")
                            ToDoTask.DoTask("Message")
                            frmMain.ChangeStatus()
                        End If
                        ToDoIntervalTask.Add("DoTasks", AddressOf DoTasks, 5)
                    Else
                        ' Another user whose status equals the old status, or who is filtered, is
                        ' not added to the grid, and the photo check below is skipped as well.
                        If u.UserStatus = oldUserStatus OrElse u.IsFilterUser Then
                            Exit Sub
                        End If
                        frmUsers.AddUserOnline(u)
                    End If
                    ' The vCard photo value is compared with the key stored in the database. If
                    ' they differ or the file is missing, the photo is stored again and requested
                    ' when it is not cached. If only the in-memory key differs, the image is
                    ' loaded and shown.
                    If pres.SelectSingleElement(Of VcardUpdate) IsNot Nothing Then
                        Dim vUpdate As VcardUpdate = pres.SelectSingleElement(Of VcardUpdate)
                        If Not String.IsNullOrEmpty(vUpdate.Photo) Then
                            Dim dtoPhoto As OM.OMDB.DTO.Photo = OMDB.GetPhoto(u.UserId)
                            Dim currentPhotoKey As String = String.Empty
                            Dim oldPhoto As String = u.PhotoKey
                            If dtoPhoto IsNot Nothing Then
                                currentPhotoKey = dtoPhoto.PhotoKey
                                u.PhotoKey = currentPhotoKey
                            End If
                            If currentPhotoKey Is Nothing Then currentPhotoKey = String.Empty
                            Dim photoPath As String = System.IO.Path.Combine(PROFILE_PATH, currentPhotoKey)

                            If Not vUpdate.Photo.Equals(currentPhotoKey) OrElse Not File.Exists(photoPath) Then
                                'Download photo again
                                If AddPhotoToDB(u.UserId, vUpdate.Photo, "") > 0 Then
                                    If Not CheckPhotoExists(vUpdate.Photo) Then
                                        RequestVCardPhotoOnly(u.Key, 5)
                                    End If
                                End If
                            ElseIf oldPhoto <> currentPhotoKey Then
                                'Display new photo
                                Dim userImage As Image = GetUserPhotofromkey(currentPhotoKey, u.UserId)
                                frmUsers.SetUserPhoto(u.UserId, userImage)
                            End If
                        End If
                    End If
            End Select

        Catch ex As Exception
            ' Errors here abandon the rest of this presence after logging.
            LogData("ProcessPresence", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Open chat tabs for the user follow the new Jid after its server changes.
    ''' </summary>
    Private Shared Sub ChangeChatKey(ByVal u As LUser, ByVal newKey As OM.Packet.Jid)
        ICHAT_TABS.ChangeChatKey(u, newKey)
    End Sub

    ''' <summary>
    ''' One-time setup on the first own presence. It sets the flag, refreshes photo visibility and
    ''' flushes the queued IQSI and Message tasks. Outside a roster refresh it also runs UserProcess
    ''' and restores the grid's virtual mode and layout.
    ''' </summary>
    Private Shared Sub SetReceivedPresense(ByVal u As LUser)
        Try
            Client.ReceivedPresense = True
            frmUsers.dgvUsers.SuspendLayout()
            ' Virtual mode is switched off while rows change and is switched back on only after
            ' the refresh.
            frmUsers.dgvUsers.VirtualMode = False
            frmUsers.ChangeHidePhoto()
            ToDoTask.DoTask("IQSI")
            ToDoTask.DoTask("Message")
            If Not Client.IsRefreshRoster Then
                frmMain.UserProcess()
                ' A "D" tag on lblServer makes the current user's row appear online, and the tag
                ' is then cleared so this happens once.
                If frmMain.lblServer.Tag = "D" Then
                    frmUsers.AddUserOnline(u)
                    frmMain.lblServer.Tag = String.Empty
                End If

                frmUsers.dgvUsers.Refresh()
                frmUsers.dgvUsers.VirtualMode = True
                frmUsers.dgvUsers.ResumeLayout()
                ' Signout is cleared only outside a roster refresh.
                ExClient.Signout = False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub DoTasks()
        Try
            If ToDoTask.GetTasksCount > 0 Then
                ToDoTask.DoTask("IQSI")
                ToDoTask.DoTask("Message")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
