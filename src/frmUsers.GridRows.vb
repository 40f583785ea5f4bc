' Keeps the contacts grid's backing tables up to date: users, groups and chat rooms are each
' encoded as one cellgrid string and stored in userstable, which dgvUsers displays, or in
' Hideuserstable when their group is hidden. The Add methods filter on the current tab and view
' flags and prepare group header rows and counters. They all funnel into AddUserToDataTable, which
' picks the target table and then asks for a grid refresh through ChangeGridRowCount. The removal
' methods find rows by looking for the key between TXTSEPARATOR characters. The sort methods
' replace userstable with a newly built sorted table, and ModifyGridRowCount rebinds dgvUsers to
' whatever userstable currently holds while trying to keep the scroll position.
Imports OM.Common
Imports OM.User

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Registers a chat room in RecentCollection under chatroomkey with its display data, then adds
    ''' a "CU" row in the "Chat Rooms" group. RecentCollection.Add runs first, so an exception there
    ''' skips both the row and the group count update, and that exception is only logged.
    ''' </summary>
    Public Sub AddChatRoomsToGrid(ByVal chatroomkey As String, ByVal chatroomname As String, ByVal cid As Long, ByVal role As String, ByVal userscount As String, ByVal isnotify As Boolean, Optional ByVal doSort As Boolean = False, Optional leavechatroom As Boolean = True, Optional photokey As String = "")

        Try
            Dim groupName As String = String.Empty
            Dim cellimg As Image


            ' In the favourites view only favourite rooms are listed, and every other room is
            ' dropped here.
            If ALL_USERS_TAB_SELECTED = False AndAlso SHOW_FAVOURITE_USERS AndAlso Not IsFavouriteChatRoom(chatroomkey) AndAlso Not RECENT_TAB_SELECTED Then
                Exit Sub
            End If

            ' The recent tab never lists rooms through this method, whatever the other flags are.
            If (RECENT_TAB_SELECTED) Then
                Exit Sub
            End If

            ' The filter results grid is closed whenever a room is added here, so the main list is
            ' the one shown.
            If dgvFilterUsers.Visible Then
                HideFilterUsers()
            End If
            Dim i As Integer
            Dim scrollindex As Integer

            Dim grddgvx As DataGridView = dgvUsers

            Dim inforecent As New RecentInfo
            inforecent.LeaveChatroom = leavechatroom
            inforecent.chatroomUserscount = userscount

            ' A room without a stored profile photo gets the built-in hash icon; otherwise its
            ' small photo file is loaded and cropped to a circle with size argument 21.
            If RoomProfileHelper.ProfileExists(photokey) = False Then
                inforecent.cellImg = My.Resources.c_hash
            Else
                inforecent.cellImg = OM.Common.Modcommon.CropToCircle(OM.Common.Modcommon.ImageFromFile(IO.Path.Combine(CHATROOM_PHOTO_SMALL_PATH, photokey)), 21)
            End If

            inforecent.ChatRoomID = cid
            inforecent.role = role
            inforecent.notification = isnotify
            inforecent.ChatRoomName = chatroomname
            RecentCollection.Add(chatroomkey, inforecent)
            ' The room is stored with cell type "CU" and status -1, keyed by chatroomkey, and cid
            ' is passed in the customgroupid slot as a string.
            AddUserToDataTable(chatroomname, "CU", -1, chatroomkey, "Chat Rooms", cid)

            Dim grp As GroupInfo = GroupCollection.GetGroup("Chat Rooms")
            ' The list count is raised only when GroupCollection already has a "Chat Rooms" group;
            ' a missing group is skipped without error.
            If (Not grp Is Nothing) Then
                grp.UsersListCount = grp.UsersListCount + 1
            End If
            ' With doSort False the new row stays where it was added until a later SortGrid call.
            If (doSort) Then
                SortGrid()
            End If

        Catch ex As Exception

            LogData("AddChatRoomsToGrid", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Favourites-view variant: it creates the grid columns on first use, registers the room in
    ''' RecentCollection, then adds a "CU" row with status value 6 under "Chat Rooms", tagged with
    ''' cid, customgroupname and isdefaultgroup True. Unlike AddChatRoomsToGrid it applies no tab
    ''' filtering, leaves the filter grid alone and does not change the group's list count.
    ''' </summary>
    Public Sub AddFavoriteChatRoomsToGrid(ByVal chatroomname As String, ByVal chatroomKey As String, ByVal cid As Long, ByVal role As String, ByVal userscount As String, ByVal isnotify As Boolean, Optional ByVal doSort As Boolean = False, Optional customgroupid As String = "", Optional customgroupname As String = "", Optional photokey As String = "")

        Try
            Dim groupName As String = String.Empty

            Dim cellimg As Image

            Dim rowscount As Integer = dgvUsers.Rows.Count

            ' A grid with no columns has not been initialized yet, so InitializeUserGrid(True)
            ' runs before any row is added.
            If (dgvUsers.ColumnCount = 0) Then
                InitializeUserGrid(True)
            End If

            Dim inforecent As New RecentInfo
            inforecent.ChatRoomID = cid

            If RoomProfileHelper.ProfileExists(photokey) = False Then
                inforecent.cellImg = My.Resources.c_hash
            Else
                inforecent.cellImg = OM.Common.Modcommon.CropToCircle(OM.Common.Modcommon.ImageFromFile(IO.Path.Combine(CHATROOM_PHOTO_SMALL_PATH, photokey)), 21)
            End If


            inforecent.role = role
            inforecent.notification = isnotify
            inforecent.ChatRoomName = chatroomname
            inforecent.chatroomUserscount = userscount
            RecentCollection.Add(chatroomKey, inforecent)
            ' In the favourites view AddUserToDataTable sends this row to Hideuserstable when
            ' customgroupname names a hidden group.
            AddUserToDataTable(chatroomname, "CU", 6, chatroomKey, "Chat Rooms", cid, customgroupname, True)

        Catch ex As Exception
            LogData("AddFavoriteChatRoomsToGrid", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one roster user to the favourites view under a custom group. It returns early for a
    ''' null user, for hidden users other than the signed-in user, and in the recent view.
    ''' </summary>
    Public Sub AddUsersToFavoriteGrid(ByVal guser As LUser, ByVal customgroupid As String, ByVal customgroupname As String)
        Dim statustext As String
        Dim cellimg As Image

        Dim groupName As String = String.Empty

        Try
            If guser Is Nothing Then Exit Sub

            ' CheckHideUser is ignored for the signed-in user, whose own row is never dropped
            ' here.
            If Actions.CheckHideUser(guser.UserId, guser.Groupname) = True AndAlso guser.UserId <> ExClient.Client.UserId Then
                Exit Sub
            End If

            If RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS Then
                Exit Sub
            End If

            If (dgvUsers.ColumnCount = 0) Then
                InitializeUserGrid(True)

            End If

            cellimg = GetUserPhoto(guser.UserId, guser.UserStatus, True, False, True)
            statustext = String.Empty

            Dim txt1 = If(String.IsNullOrEmpty(guser.PersonalMessage), String.Empty, guser.PersonalMessage)

            ' Statuses 7 and 8 become "OU" rows in "Offline Users". The exception is status 8 with
            ' DISPLAY_MOBILE_STATUS_ONLINE set, which is listed as a "U" row in the user's own
            ' group. Example: status 8 with the flag False gives an "OU" row under "Offline
            ' Users".
            If guser.UserStatus = 7 OrElse guser.UserStatus = 8 Then
                If guser.UserStatus = 8 AndAlso DISPLAY_MOBILE_STATUS_ONLINE = True Then
                    AddUserToDataTable(guser.Name, "U", guser.UserStatus, guser.Key, guser.Groupname, customgroupid, customgroupname, True)
                    Exit Sub
                End If
                AddUserToDataTable(guser.Name, "OU", guser.UserStatus, guser.Key, "Offline Users", customgroupid, customgroupname, True)
            Else
                AddUserToDataTable(guser.Name, "U", guser.UserStatus, guser.Key, guser.Groupname, customgroupid, customgroupname, True)
            End If

        Catch ex As Exception
            LogData("AddUsersToFavoriteGrid", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Uses the same filtering and status rules as AddUsersToFavoriteGrid, with three differences:
    ''' offline rows keep the user's own group name instead of "Offline Users", isdefaultgroup stays
    ''' False, and the grid columns are not initialized here.
    ''' </summary>
    Public Sub AddCustomGroupUsersToGrid(ByVal guser As LUser, ByVal customgroupid As String, ByVal customgroupname As String, ByVal expand As Boolean)
        Dim statustext As String
        Dim cellimg As Image

        Dim groupName As String = String.Empty
        Dim grddgvx As DataGridView

        Try
            If guser Is Nothing Then Exit Sub

            If Actions.CheckHideUser(guser.UserId, guser.Groupname) = True AndAlso guser.UserId <> ExClient.Client.UserId Then
                Exit Sub
            End If

            If RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS Then
                Exit Sub
            End If

            cellimg = GetUserPhoto(guser.UserId, guser.UserStatus, True, False, True)

            statustext = String.Empty

            Dim txt1 = If(String.IsNullOrEmpty(guser.PersonalMessage), String.Empty, guser.PersonalMessage)

            If guser.UserStatus = 7 OrElse guser.UserStatus = 8 Then
                If guser.UserStatus = 8 AndAlso DISPLAY_MOBILE_STATUS_ONLINE = True Then
                    AddUserToDataTable(guser.Name, "U", guser.UserStatus, guser.Key, guser.Groupname, customgroupid, customgroupname)
                    Exit Sub
                End If
                AddUserToDataTable(guser.Name, "OU", guser.UserStatus, guser.Key, guser.Groupname, customgroupid, customgroupname)
            Else
                AddUserToDataTable(guser.Name, "U", guser.UserStatus, guser.Key, guser.Groupname, customgroupid, customgroupname)
            End If

        Catch ex As Exception
            LogData("AddCustomGroupUsersToGrid", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a "G" header row for a group. AddUserToDataTable uses the group name as its lookup key,
    ''' so outside the favourites view a group that already has a row is not added again.
    ''' </summary>
    Public Sub AddGroupToFavoriteGrid(ByVal groupp As GroupInfo, ByVal customgroupid As String, ByVal customgroupname As String, ByVal expand As Boolean)
        Try
            AddUserToDataTable(groupp.Groupname, "G", -1, "", groupp.Groupname, customgroupid, customgroupname)
        Catch ex As Exception
            LogData("AddCustomGroupUsersToGrid", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the first hidden row whose cellgrid contains userkey with TXTSEPARATOR on both
    ''' sides, so a key that is only part of a longer key does not match. The key sits inside a Like
    ''' pattern, so the characters *, ?, # or [ in it act as pattern characters.
    ''' </summary>
    Public Sub RemoveUserFromHideDataTable(ByVal userkey As String, ByVal celltype As String)
        Try

            Dim rows = From u In Hideuserstable Where CBool(u("cellgrid") Like String.Format("*{1}{0}{1}*", userkey, TXTSEPARATOR))

            If rows.Count() > 0 Then
                Hideuserstable.Rows.Remove(rows.FirstOrDefault())
                Hideuserstable.AcceptChanges()

                ' A refresh is requested only when the bound grid and userstable disagree in row
                ' count.
                If dgvUsers.RowCount <> userstable.Rows.Count Then
                    ChangeGridRowCount()
                End If
            End If

        Catch f As Exception
            LogData("RemoveOfflineUserFromHideDataTable", f)
        End Try
    End Sub

    ''' <summary>
    ''' Removes a user's row from userstable, or from Hideuserstable when no visible row matches, so
    ''' callers need not know which table holds it. Only the first match is removed, and
    ''' SuspendLayout and ResumeLayout bracket the change.
    ''' </summary>
    Public Sub RemoveUserFromDataTable(ByVal userkey As String, ByVal celltype As String)

        Try
            dgvUsers.SuspendLayout()

            Dim rows = From u In userstable Where CBool(u("cellgrid") Like String.Format("*{1}{0}{1}*", userkey, TXTSEPARATOR))

            If rows.Count() > 0 Then
                userstable.Rows.Remove(rows.FirstOrDefault())
                userstable.AcceptChanges()

                If dgvUsers.RowCount <> userstable.Rows.Count Then
                    ChangeGridRowCount()
                End If

            Else
                RemoveUserFromHideDataTable(userkey, celltype)
            End If

            dgvUsers.ResumeLayout()
        Catch ex As Exception
            LogData("RemoveOfflineUserFromDataTable", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes a row from the recent list along with its RecentCollection entry. The pattern here
    ''' needs a separator only after the key, so it matches any row in which userkey is directly
    ''' followed by TXTSEPARATOR.
    ''' </summary>
    Public Sub RemoveRecentUserFromDataTable(ByVal userkey As String)
        Try

            Dim rows = From u In userstable Where CBool(u("cellgrid") Like String.Format("*{0}{1}*", userkey, TXTSEPARATOR))

            If rows.Count() > 0 Then
                userstable.Rows.Remove(rows.FirstOrDefault())
                userstable.AcceptChanges()
                ChangeGridRowCount()
            End If

            If (Not RecentCollection.GetRecent(userkey) Is Nothing) Then
                RecentCollection.Remove(userkey)
            End If
            ' A refresh is requested after the collection update whether or not a row was found.
            ChangeGridRowCount()
        Catch ex As Exception
            LogData("RemoveRecentUserFromDataTable", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Central insert: it builds a cellgrid string with JoinValuesOfDataTable, places it in
    ''' userstable or Hideuserstable according to the view flags and hidden groups, and then
    ''' requests a grid refresh. The whole cellgrid string is the primary key, but the existence
    ''' check looks only for the key between separators.
    ''' </summary>
    Public Sub AddUserToDataTable(ByVal name As String, ByVal celltype As String, Optional ByVal userstatus1 As UserStatus = -1, Optional ByVal userkey As String = "", Optional ByVal groupname As String = "", Optional ByVal customgroupid As String = "", Optional ByVal customgroupname As String = "", Optional ByVal isdefaultgroup As Boolean = False, Optional ByVal isfromrecenttab As Boolean = False, Optional ByVal insert As Boolean = False)
        Try
            ' userscounttotal counts every call, including the ones that return early on the next
            ' check.
            userscounttotal += 1

            ' In the recent view only calls flagged isfromrecenttab may add rows.
            If RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS AndAlso Not isfromrecenttab Then
                Exit Sub
            End If

            ' The primary key is set on the cellgrid column of both tables whenever userstable has
            ' none. This also covers a userstable instance replaced by the sort methods, and
            ' Rows.Contains below depends on this key.
            If userstable.PrimaryKey.Length = 0 Then
                userstable.PrimaryKey = New DataColumn() {userstable.Columns("cellgrid")}
                Hideuserstable.PrimaryKey = New DataColumn() {Hideuserstable.Columns("cellgrid")}
            End If

            Dim key As String = userkey
            ' The group-like cell types "G", "O", "C" and "CG" carry no user key, so their display
            ' name is used as the key instead. For example, a "G" row named Sales is found by
            ' Sales between separators.
            If celltype.Equals("G") OrElse celltype.Equals("O") OrElse celltype.Equals("C") OrElse celltype.Equals("CG") Then
                key = name
            End If
            Dim rows = From u In userstable Where CBool(u("cellgrid") Like String.Format("*{1}{0}{1}*", key, TXTSEPARATOR))
            Dim result As String
            If rows.Count() = 0 Then
                ' Header rows are added without a duplicate check and get the raw status value
                ' rather than ToFullString.
                If celltype.Equals("G") OrElse celltype.Equals("O") OrElse celltype.Equals("C") OrElse celltype.Equals("CG") Then
                    userstable.Rows.Add(JoinValuesOfDataTable(name, celltype, userstatus1, key, groupname, customgroupid, customgroupname, isdefaultgroup, isfromrecenttab))
                Else
                    result = JoinValuesOfDataTable(name, celltype, userstatus1.ToFullString(), userkey, groupname, customgroupid, customgroupname, isdefaultgroup, isfromrecenttab)
                    ' Recent view: with insert True the row goes to position 0, otherwise to the
                    ' end; NewRow fills only the cellgrid column.
                    If RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS Then
                        ' Rows.Contains checks the primary key, and adding a duplicate key would
                        ' throw a ConstraintException, which is why each add below is guarded the
                        ' same way.
                        If Not userstable.Rows.Contains(result) Then
                            If insert Then
                                Dim mynewrow As DataRow = userstable.NewRow()
                                mynewrow("cellgrid") = result
                                userstable.Rows.InsertAt(mynewrow, 0)
                            Else
                                userstable.Rows.Add(result)
                            End If
                        End If

                    ElseIf (SHOW_FAVOURITE_USERS AndAlso Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED) Then
                        ' Favourites view: the custom group name is checked both as given and with
                        ' a leading space, and rows of a hidden custom group go to Hideuserstable.
                        If (HideGroupHelper.CheckGroupExists(customgroupname) OrElse HideGroupHelper.CheckGroupExists(" " & customgroupname)) Then
                            If Not Hideuserstable.Rows.Contains(result) Then
                                Hideuserstable.Rows.Add(result)
                            End If
                        Else
                            If Not userstable.Rows.Contains(result) Then
                                userstable.Rows.Add(result)
                            End If
                        End If
                    Else
                        ' All-users view: rows in a hidden group go to Hideuserstable, and so do
                        ' "Offline Users" rows while _hideofflineusers is set; every other row is
                        ' visible.
                        If Not HideGroupHelper.CheckGroupExists(groupname) Then
                            If groupname.Equals("Offline Users") AndAlso _hideofflineusers = True Then
                                If Not Hideuserstable.Rows.Contains(result) Then
                                    Hideuserstable.Rows.Add(result)
                                End If
                            Else
                                If Not userstable.Rows.Contains(result) Then
                                    userstable.Rows.Add(result)
                                End If
                            End If
                        Else
                            If Not Hideuserstable.Rows.Contains(result) Then
                                Hideuserstable.Rows.Add(result)
                            End If
                        End If

                    End If
                End If

            Else
                ' A key that already has a row is added again only in the favourites view, where
                ' the same key may appear in several rows as long as the full cellgrid strings
                ' differ. In every other view the existing row is left unchanged.
                If (SHOW_FAVOURITE_USERS AndAlso Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED) Then
                    result = JoinValuesOfDataTable(name, celltype, userstatus1.ToFullString(), userkey, groupname, customgroupid, customgroupname, isdefaultgroup, isfromrecenttab)
                    If (HideGroupHelper.CheckGroupExists(customgroupname) OrElse HideGroupHelper.CheckGroupExists(" " & customgroupname)) Then
                        If Not Hideuserstable.Rows.Contains(result) Then
                            Hideuserstable.Rows.Add(result)
                        End If
                    Else
                        If Not userstable.Rows.Contains(result) Then
                            userstable.Rows.Add(result)
                        End If
                    End If
                End If

            End If
            ' Both tables commit their added rows so those rows no longer count as pending
            ' additions.
            userstable.AcceptChanges()
            Hideuserstable.AcceptChanges()

            ' changegrid lets a caller suppress one refresh. When it is False, this call only
            ' repaints a visible grid and sets the flag back to True, so the next call schedules
            ' the refresh again.
            If changegrid Then
                ChangeGridRowCount()
            Else
                changegrid = True
                If dgvUsers.Visible Then
                    dgvUsers.Invalidate()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sets the grid's non-public DoubleBuffered property through reflection, because it is not
    ''' settable from outside the control. If the property lookup returns Nothing, the resulting
    ''' exception is logged.
    ''' </summary>
    Public Sub DoubleBufferedDatagrid(ByVal dgv As DataGridView, ByVal setting As Boolean)
        Try
            dgv.[GetType]().GetProperty(
            "DoubleBuffered", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic
            ).SetValue(dgv, setting, Nothing)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' No rows are touched here; StartGridRowTimer defers the refresh, so callers only request it.
    ''' </summary>
    Public Sub ChangeGridRowCount()
        Try

            StartGridRowTimer()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Rebinds dgvUsers to the current userstable, which the sort methods replace with a new
    ''' instance, and tries to keep the first visible row. firstdisplay stays 0 when the grid is
    ''' already at the top.
    ''' </summary>
    Public Sub ModifyGridRowCount()
        Dim firstdisplay As Integer
        Try
            If dgvUsers.FirstDisplayedScrollingRowIndex <> 0 Then
                firstdisplay = dgvUsers.FirstDisplayedScrollingRowIndex
            End If

            ' Once users are loaded the grid is always rebound, and firstdisplay is handed to
            ' RemoveColumninGrid without any scroll restore here.
            If ExClient.Client.IsUsersLoaded Then
                dgvUsers.DataSource = userstable
                RemoveColumninGrid(firstdisplay)
                Exit Sub
            End If

            ' Before users are loaded, rebinding happens only when the row counts differ and
            ' either presence has arrived or the server label's Tag is "D".
            If (dgvUsers.RowCount <> userstable.Rows.Count) Then
                If (ExClient.Client.ReceivedPresense OrElse frmMain.lblServer.Tag.Equals("D")) Then
                    dgvUsers.DataSource = userstable
                    RemoveColumninGrid(firstdisplay)

                    ' Resetting DataSource can move the grid back to the top, so the saved row is
                    ' put back in place. For example, if row 40 was first before rebinding, it is
                    ' scrolled back into first position.
                    If (firstdisplay > 0) Then
                        dgvUsers.FirstDisplayedScrollingRowIndex = firstdisplay
                    End If

                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Adds one roster user to the all-users view, first creating the matching group header row
    ''' when needed, then updating group and total counters and sorting unless needSortGrid is
    ''' False. In the favourites or recent view it returns without changes.
    ''' </summary>
    Public Sub AddUsersToGrid(ByVal guser As LUser, Optional ByVal needSortGrid As Boolean = True, Optional ByVal IsfavoriteuserLoad As Boolean = True)
        Dim statustext As String
        Dim cellimg As Image
        Dim groupName As String = String.Empty
        Dim rowindex As Short
        Dim rowscount As Integer
        Try

            If guser Is Nothing Then Exit Sub

            If Actions.CheckHideUser(guser.UserId, guser.Groupname) = True AndAlso guser.UserId <> ExClient.Client.UserId Then
                Exit Sub
            End If

            ' The favourites view, outside the all-users and recent tabs, is not filled by this
            ' method.
            If ALL_USERS_TAB_SELECTED = False AndAlso SHOW_FAVOURITE_USERS AndAlso RECENT_TAB_SELECTED = False Then
                Exit Sub
            End If

            If RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS Then
                Exit Sub
            End If

            ' On the first call with an empty grid, the columns are created. For an authenticated
            ' all-users load, the signed-in user's row is also added and the "Online Users" count
            ' starts at 1.
            If (dgvUsers.ColumnCount = 0) Then
                InitializeUserGrid(True)
                If ExClient.Client.Authenticated Then
                    If IsfavoriteuserLoad = True Then

                        If ALL_USERS_TAB_SELECTED = True OrElse SHOW_FAVOURITE_USERS = False Then
                            LoadCurrentUser()
                            GroupCollection.GetGroup("Online Users").UsersCount = 1 ' add current users
                        End If
                    End If
                End If

                rowscount = dgvUsers.RowCount
            End If
            If guser.UserId = ExClient.Client.UserId Then Exit Sub ' LoadCurrentUser adds the signed-in user's own row

            Dim isuseronline As Boolean = UserHelper.IsOnlineUser(guser.UserStatus)
            ' Online users take this path, as do offline users who stay inside their own groups in
            ' the Groups view; every other offline user goes to the "Offline Users" block below.
            ' Example: an offline user with OFFLINEUSER_SEPARATEGROUP False and SORT_VIEW Groups
            ' gets an "OU" row in their own group.
            If (isuseronline OrElse (OFFLINEUSER_SEPARATEGROUP = False AndAlso SORT_VIEW = SortType.Groups)) Then
                If SORT_VIEW = SortType.OnlineStatus AndAlso Not RECENT_TAB_SELECTED Then
                    If ALL_USERS_TAB_SELECTED = True OrElse SHOW_FAVOURITE_USERS = False Then
                        ' A missing "Online Users" header is created and its list count reset to 0
                        ' before IncreaseGroupCount counts this user.
                        If Not IsGroupExists("Online Users", rowindex) Then
                            AddUserToDataTable("Online Users", "G")
                            GroupCollection.GetGroup("Online Users").UsersListCount = 0
                        End If
                    End If
                ElseIf (SORT_VIEW = SortType.Groups AndAlso Not RECENT_TAB_SELECTED) Then
                    ' In the Groups view both the online and offline counters of a newly created
                    ' group header start at 0.
                    If (ALL_USERS_TAB_SELECTED = True OrElse SHOW_FAVOURITE_USERS = False) AndAlso Not IsGroupExists(guser.Groupname, rowindex) Then
                        AddUserToDataTable(guser.Groupname, "G")
                        GroupCollection.GetGroup(guser.Groupname).UsersListCount = 0
                        GroupCollection.GetGroup(guser.Groupname).OfflineUsersListCount = 0
                        rowscount += 1 'Add Group
                    End If
                End If

                statustext = String.Empty
                Dim txt1 = If(String.IsNullOrEmpty(guser.PersonalMessage), String.Empty, guser.PersonalMessage)

                Dim grpname As String
                If SORT_VIEW = SortType.OnlineStatus Then
                    grpname = "Online Users"
                Else
                    grpname = guser.Groupname
                End If

                ' The row's group is "Online Users" in the OnlineStatus view and the user's own
                ' group otherwise.
                AddUserToDataTable(guser.Name, IIf(isuseronline, "U", "OU"), guser.UserStatus, guser.Key, grpname)

                ' When nothing is selected after the add, ClearSelection runs once the counters
                ' are updated, so no row is left highlighted.
                Dim selectedrowscount As Integer = dgvUsers.SelectedRows.Count()
                ' The all-users count changes only when IsfavoriteuserLoad is True and the user is
                ' online.
                If IsfavoriteuserLoad AndAlso UserHelper.IsOnlineUser(guser.UserStatus) Then
                    ChangeAllUsersCount(True, guser)
                End If

                If rowindex >= 0 Then
                    If SORT_VIEW = SortType.OnlineStatus Then
                        grpname = "Online Users"
                        rowscount = rowindex + GroupCollection.GetGroup("Online Users").UsersListCount + 1
                    Else
                        grpname = guser.Groupname
                        If OFFLINEUSER_SEPARATEGROUP = False Then
                            rowscount = rowindex + GroupCollection.GetGroup(guser.Groupname).UsersListCount + GroupCollection.GetGroup(guser.Groupname).OfflineUsersListCount + 1
                        Else
                            rowscount = rowindex + GroupCollection.GetGroup(guser.Groupname).UsersListCount + 1
                        End If
                    End If
                End If

                IncreaseGroupCount(grpname, UserHelper.IsOnlineUser(guser.UserStatus))
                If selectedrowscount = 0 Then
                    dgvUsers.ClearSelection()
                End If
            Else
                ' The "Offline Users" header, with cell type "O", is created only in the all-users
                ' view and outside the recent tab.
                If ALL_USERS_TAB_SELECTED = True OrElse SHOW_FAVOURITE_USERS = False Then
                    If RECENT_TAB_SELECTED = False Then

                        If Not IsGroupExists("Offline Users", rowindex) Then
                            AddUserToDataTable("Offline Users", "O")
                            GroupCollection.GetGroup("Offline Users").UsersListCount = 0 ' reset

                            ' When this header is created with needSortGrid False,
                            ' _hideofflineusers is set, so AddUserToDataTable then sends "Offline
                            ' Users" rows to Hideuserstable.
                            If needSortGrid = False Then
                                _hideofflineusers = True
                            End If
                            rowscount += 1 'Add Group
                        End If
                    End If
                End If

                ' Here the counter is raised before the row is added, and always with True as the
                ' second argument.
                IncreaseGroupCount("Offline Users", True)
                AddUserToDataTable(guser.Name, "OU", guser.UserStatus, guser.Key, "Offline Users")
            End If

            Dim selectedrowscount_final = dgvUsers.SelectedRows.Count()

            ' Each added user triggers a full SortGrid unless needSortGrid is False.
            If needSortGrid Then
                SortGrid()
            End If
        Catch ex As Exception
            LogData("AddUsersToGrid", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sorts userstable with the recent comparer into a new table and assigns that table to
    ''' userstable. The grid keeps showing the previous table until it is rebound, as
    ''' ModifyGridRowCount does. Nothing is sorted until presence is received, the roster is
    ''' refreshing, or the server label's Tag is "D".
    ''' </summary>
    Public Sub SortRecentGrid()
        Try


            If ExClient.Client.ReceivedPresense = False AndAlso ExClient.Client.IsRefreshRoster = False AndAlso frmMain.lblServer.Tag.Equals("D") = False Then
                Exit Sub
            End If

            Dim dataTable = userstable.DefaultView

            Dim c As New CDataGridViewRecentComparer(userstable)
            dataTable = SortedTable(userstable, c).DefaultView

            userstable = dataTable.ToTable
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Works like SortRecentGrid, with the same start conditions, but orders rows with
    ''' CDataGridViewRecentOpenedChatComparer.
    ''' </summary>
    Public Sub SortRecentOpenedChatGrid()
        Try


            If ExClient.Client.ReceivedPresense = False AndAlso ExClient.Client.IsRefreshRoster = False AndAlso frmMain.lblServer.Tag.Equals("D") = False Then
                Exit Sub
            End If

            Dim dataTable = userstable.DefaultView

            Dim c As New CDataGridViewRecentOpenedChatComparer(userstable)
            dataTable = SortedTable(userstable, c).DefaultView

            userstable = dataTable.ToTable
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Sorts the filter grid's rows in place through the DataGridView comparer overload, without
    ''' touching userstable.
    ''' </summary>
    Public Sub SortFilterGrid()

        Try
            dgvFilterUsers.Sort(New CDataGridViewFilterComparer(0, False))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Sorts userstable with CDataGridViewComparer into a new table and replaces userstable with
    ''' it. Unlike the recent sorts, it waits only for presence or a server Tag of "D", not for a
    ''' roster refresh.
    ''' </summary>
    Public Sub SortGrid()

        Try
            If ExClient.Client.ReceivedPresense = False AndAlso frmMain.lblServer.Tag.Equals("D") = False Then Exit Sub

            Dim grddgv As DataGridView

            Dim dataTable = userstable.DefaultView

            Dim c As New CDataGridViewComparer(False)
            dataTable = SortedTable(userstable, c).DefaultView

            userstable = dataTable.ToTable
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


End Class
