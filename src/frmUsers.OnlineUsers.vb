' Keeps the form's user lists in step with user presence. It builds rows in the search grid under
' "Online Users" and "Offline Users" headers, moves a user from the online rows to the offline
' rows when they go away, and keeps the per-group counters in GroupCollection matching the rows
' that exist. It also updates any open chats that involve a departing user. The main path is
' RemoveUserOnline, which raises any pending status alert, lets RemoveOnlineUserFromGrid drop the
' online row and adjust counters, and then re-adds the user through AddUsersToGrid. Row kinds are
' told apart by the cell Tag: "G" and "O" are headers, and "U" and "OU" are users. A Mobile status
' counts as online only when DISPLAY_MOBILE_STATUS_ONLINE is set.
#Region "Imports"
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Web
Imports Microsoft.VisualBasic.Devices
Imports Newtonsoft.Json.Linq
Imports OM
Imports OM.Common
Imports OM.Common.Modcommon
Imports OM.md5
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.OMDB.table
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.extend
Imports OM.Packet.protocol.server
Imports OM.Properties
Imports OM.User
Imports OptimumChat.CefSharp
Imports OptimumChat.CefSharp.WinForms
Imports TortaTro.UserCollection

#End Region

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds one user to the search grid beneath an "Online Users" or "Offline Users" header and
    ''' creates that header on first use. The header counters live in the GroupCollection entries
    ''' "Online UsersF" and "Offline UsersF", which are kept apart from the main list's "Online
    ''' Users" group. After each add, SortFilterGrid reorders the grid.
    ''' </summary>
    Public Sub AddFilterUsersToGrid(guser As LUser)
        Try
            Dim rwcushat As Integer
            ' Holds the index of the next appended row: the old row count is exactly where
            ' Rows.Add will place the row.
            rwcushat = dgvFilterUsers.RowCount
            ' Stays -1 unless IsFilterGroupExists sets it or a header is created below. A value of
            ' 0 or more makes the online user row be inserted under its header instead of
            ' appended.
            Dim grpcushat As Integer = -1
            ' Builds the columns lazily, so the grid can be filled before it was ever set up.
            If dgvFilterUsers.ColumnCount = 0 Then
                InitializeFilterUserGrid()
            End If

            If guser Is Nothing Then
                Return
            End If
            Dim originalImg As Image = GetUserPhoto(guser.UserId, guser.UserStatus, True, False, True)
            If UserHelper.IsOnlineUser(guser.UserStatus) Then
                If Not IsFilterGroupExists("Online Users", grpcushat) Then
                    Dim str_1() As String = {"Online Users (1)"}
                    dgvFilterUsers.Rows.Add(str_1)
                    Dim gfont As Font = USER_GROUP_FONT
                    ' The header row was appended at index rwcushat, so it is styled there and
                    ' given the 20-pixel height used for headers.
                    dgvFilterUsers.Rows(rwcushat).Height = 20
                    dgvFilterUsers(0, rwcushat).ReadOnly = True
                    dgvFilterUsers(0, rwcushat).Style.ForeColor = Color.FromArgb(64, 108, 191)
                    dgvFilterUsers(0, rwcushat).Style.Font = gfont
                    grpcushat = rwcushat
                    If GroupCollection.GetGroup("Online UsersF") Is Nothing Then
                        AddUserGroup("Online UsersF")
                    End If
                    ' A new header starts its count at 1 for the user about to be placed under it.
                    GroupCollection.GetGroup("Online UsersF").UsersListCount = 1

                    Dim linkCell As TextAndImageCell = dgvFilterUsers(0, rwcushat)
                    linkCell.Image = My.Resources.Resources.arrow_new_down2
                    linkCell.Tag = "G"
                    linkCell.User = False
                    linkCell.IsDefaultGroup = True
                    linkCell.GroupName = "Online UsersF"
                    linkCell.ToolTipText = String.Empty
                    linkCell.DeviceImage = IPRangeHelper.GetDeviceImage(guser.NetworkID)
                    ' Moves past the header so that, when appending, the user row lands on the
                    ' next index.
                    rwcushat = rwcushat + 1
                End If
                Dim personal_message As String = String.Empty

                ' In Visual Basic, a string compared with = Nothing is also true when it is empty,
                ' so both cases become String.Empty.
                If guser.PersonalMessage = Nothing Then
                    personal_message = String.Empty
                Else
                    personal_message = guser.PersonalMessage
                End If
                ' Packs name, status, personal message and key into one cell value, each followed
                ' by TEXT_SEPARATOR, for the custom cell to split and draw.
                Dim str() As String = {guser.Name & TEXT_SEPARATOR & guser.UserStatus.ToString & TEXT_SEPARATOR & personal_message & TEXT_SEPARATOR & guser.Key & TEXT_SEPARATOR}
                If grpcushat >= 0 Then
                    ' Inserts the user below the header's existing users. For example, on an empty
                    ' grid the header is added at row 0 with count 1, so the user goes to row 0 +
                    ' 1 = 1. If the header sits at row 4 with a count of 2, the user goes to row
                    ' 6.
                    rwcushat = grpcushat + GroupCollection.GetGroup("Online UsersF").UsersListCount
                    dgvFilterUsers.Rows.Insert(rwcushat, str)
                Else
                    dgvFilterUsers.Rows.Add(str)
                End If
                dgvFilterUsers.Rows(rwcushat).Height = 54
                dgvFilterUsers.RowTemplate.Height = 54
                dgvFilterUsers(0, rwcushat).ReadOnly = True
                Dim linkCell_1 As TextAndImageCell = dgvFilterUsers(0, rwcushat)
                ' Avatars are cropped to a circle with a value of 21, the same call used for every
                ' user row in this file.
                linkCell_1.Image = CropToCircle(originalImg, 21)
                ' "U" marks an online user row. RemoveOnlineUserFromGrid and
                ' RemoveOfflineUserFromGrid look rows up by this type string.
                linkCell_1.Tag = "U"
                linkCell_1.User = True
                linkCell_1.GroupName = "Online UsersF"
                linkCell_1.Key = guser.JKey
                linkCell_1.UserId = guser.UserId
                linkCell_1.Rank = guser.Rank
                linkCell_1.IsUsersSearch = True
                linkCell_1.status = guser.UserStatus
                linkCell_1.DeviceImage = IPRangeHelper.GetDeviceImage(guser.NetworkID)
                linkCell_1.ToolTipText = String.Empty
                Me.dgvFilterUsers.Invalidate()
            Else
                If Not IsFilterGroupExists("Offline Users", grpcushat) Then
                    Dim str_1() As String = {"Offline Users (1)"}
                    dgvFilterUsers.Rows.Add(str_1)
                    Dim gfont As Font = USER_GROUP_FONT
                    dgvFilterUsers.Rows(rwcushat).Height = 20
                    dgvFilterUsers(0, rwcushat).ReadOnly = True
                    dgvFilterUsers(0, rwcushat).Style.ForeColor = Color.FromArgb(124, 119, 119)
                    dgvFilterUsers(0, rwcushat).Style.Font = gfont
                    grpcushat = rwcushat
                    If GroupCollection.GetGroup("Offline UsersF") Is Nothing Then
                        AddUserGroup("Offline UsersF")
                    End If
                    GroupCollection.GetGroup("Offline UsersF").UsersListCount = 1
                    Dim linkCell As TextAndImageCell = dgvFilterUsers(0, rwcushat)
                    linkCell.Image = My.Resources.Resources.arrow_g_new_down
                    linkCell.Tag = "O"
                    linkCell.User = False
                    linkCell.IsDefaultGroup = True
                    linkCell.ToolTipText = String.Empty
                    linkCell.GroupName = "Offline UsersF"
                    linkCell.DeviceImage = Nothing

                    rwcushat = rwcushat + 1
                End If
                Dim personal_message As String = String.Empty

                If guser.PersonalMessage = Nothing Then
                    personal_message = String.Empty
                Else
                    personal_message = guser.PersonalMessage
                End If
                Dim str() As String = {guser.Name & TEXT_SEPARATOR & guser.UserStatus.ToString & TEXT_SEPARATOR & personal_message & TEXT_SEPARATOR & guser.Key & TEXT_SEPARATOR}
                ' Offline users are always appended at the end, so they follow any online block
                ' already in the grid.
                dgvFilterUsers.Rows.Add(str)
                dgvFilterUsers.Rows(rwcushat).Height = 54
                dgvFilterUsers.RowTemplate.Height = 54
                dgvFilterUsers(0, rwcushat).ReadOnly = True
                Dim linkCell_1 As TextAndImageCell = dgvFilterUsers(0, rwcushat)
                linkCell_1.Image = CropToCircle(originalImg, 21)
                ' "OU" marks an offline user row, which CheckUserOfflineInTable looks for.
                linkCell_1.Tag = "OU"
                linkCell_1.User = True
                linkCell_1.IsUsersSearch = True
                linkCell_1.GroupName = "Offline UsersF"
                linkCell_1.Key = guser.JKey
                linkCell_1.UserId = guser.UserId
                linkCell_1.Rank = guser.Rank
                linkCell_1.status = guser.UserStatus
                linkCell_1.DeviceImage = Nothing
                linkCell_1.ToolTipText = String.Empty
            End If
            SortFilterGrid()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a user row to the search grid with no header handling. The row is tagged online or
    ''' offline from the user's status and filed under the user's own group name rather than the
    ''' fixed online/offline groups.
    ''' </summary>
    Public Sub AddFilterGroupUsersToGrid(guser As LUser)
        Try
            Dim rwcushat As Integer
            rwcushat = dgvFilterUsers.RowCount

            If dgvFilterUsers.ColumnCount = 0 Then
                InitializeFilterUserGrid()
            End If

            If guser Is Nothing Then
                Return
            End If
            Dim originalImg As Image = GetUserPhoto(guser.UserId, guser.UserStatus, True, False, True)


            Dim personal_message As String = String.Empty

            If guser.PersonalMessage = Nothing Then
                personal_message = String.Empty
            Else
                personal_message = guser.PersonalMessage
            End If

            Dim str() As String = {guser.Name & TEXT_SEPARATOR & guser.UserStatus.ToString & TEXT_SEPARATOR & personal_message & TEXT_SEPARATOR & guser.Key & TEXT_SEPARATOR}
            dgvFilterUsers.Rows.Add(str)
            dgvFilterUsers.Rows(rwcushat).Height = 54
            dgvFilterUsers.RowTemplate.Height = 54
            dgvFilterUsers(0, rwcushat).ReadOnly = True
            Dim linkCell_1 As TextAndImageCell = dgvFilterUsers(0, rwcushat)
            linkCell_1.Image = CropToCircle(originalImg, 21)
            ' Online means any status except Offline. Mobile counts only when
            ' DISPLAY_MOBILE_STATUS_ONLINE is set, which matches the rule used in
            ' GetOnlineUsersCount.
            If guser.UserStatus <> OM.User.UserStatus.Offline AndAlso (guser.UserStatus <> OM.User.UserStatus.Mobile OrElse DISPLAY_MOBILE_STATUS_ONLINE) Then
                linkCell_1.Tag = "U"
            Else
                linkCell_1.Tag = "OU"
            End If
            linkCell_1.User = True
            ' Not a user-search row (a name match, which sorts above the department headers): it stays under its header.
            linkCell_1.GroupName = guser.Groupname
            linkCell_1.Key = guser.JKey
            linkCell_1.UserId = guser.UserId
            linkCell_1.status = guser.UserStatus
            ' Only online rows get a device image, which is looked up from the user's NetworkID.
            If linkCell_1.Tag = "U" Then
                linkCell_1.DeviceImage = IPRangeHelper.GetDeviceImage(guser.NetworkID)
            End If

            linkCell_1.ToolTipText = String.Empty
            Me.dgvFilterUsers.Invalidate()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Offline User"
    ''' <summary>
    ''' Rebuilds the main user list from scratch out of UserCollection. It does nothing while the
    ''' recent tab is active, and it closes the search view first if the filter grid is showing.
    ''' </summary>
    Public Sub Hideuserandgroups()
        Try
            If RECENT_TAB_SELECTED Then Exit Sub
            If dgvFilterUsers.Visible Then
                frmMain.HideSearch(False, True, False, False)
            End If

            ' Takes the user array before ClearUsers, so the loop walks a fixed snapshot while the
            ' grid is emptied and refilled.
            Dim tempusers() As OM.User.UserInfo = UserCollection.GetUsers()

            ClearUsers()
            For Each u As OM.User.UserInfo In tempusers
                ' The signed-in user is never listed.
                If u.UserId <> ExClient.Client.UserId Then
                    AddUsersToGrid(u, False, True)
                End If
            Next

            ' The favourites view needs the total online count and a sort. Otherwise the chat
            ' rooms are appended after the users.
            If SHOW_FAVOURITE_USERS AndAlso Not ALL_USERS_TAB_SELECTED Then
                ShowAllUsersCount()
                SortGrid()
            Else
                AddChatRooms()
            End If
        Catch ex As Exception
            LogData("Hideuserandgroups", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Fires the status alert a user asked for on this contact, at most once. It does nothing after
    ''' sign-out. If no chat window is open for the contact, one is opened. If one is open, the
    ''' alert is shown in it. Removing the user from AlertUserStatusChange afterwards keeps a later
    ''' status change from alerting again.
    ''' </summary>
    Private Sub AlertOnStatusChange(ruser As LUser)
        Try
            If ExClient.Signout Then Exit Sub
            If AlertUserStatusChange.CheckUserExists(ruser.UserId) Then
                If Not ICHAT_TABS.IsChatFormExsits(ruser.Key) Then
                    ICHAT_TABS.OpenChatWindow(ruser, Nothing, True, False, False, True, False, True, False)
                Else
                    Dim ichat As frmChat
                    If ICHAT_TABS.IsChatFormExsits(ruser.Key) Then
                        ichat = ICHAT_TABS.GetChatForm(ruser.Key)
                    End If
                    Dim ichatArg As ExtendsChatArgs
                    ichatArg = ICHAT_TABS.GetExtendsArg(ruser.Key)
                    ichat.AlertOnStatusMessage(ichatArg)
                End If
                AlertUserStatusChange.RemoveUser(ruser.UserId)
            End If
        Catch ex As Exception
            LogData("AlertOnStatusChange", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Counts users who are not Offline, and counts Mobile users only when
    ''' DISPLAY_MOBILE_STATUS_ONLINE is set. For example, 5 users of whom 1 is Offline and 1 is
    ''' Mobile give 3 with the flag off and 4 with it on. If an exception is caught, it is logged
    ''' and the result is 0.
    ''' </summary>
    Public Function GetOnlineUsersCount() As Integer
        Try
            Dim users() As OM.User.UserInfo = UserCollection.GetUsers()
            Dim t_users = users.Where(Function(u) CBool(u.UserStatus <> OM.User.UserStatus.Offline AndAlso Not (CBool(Not DISPLAY_MOBILE_STATUS_ONLINE AndAlso u.UserStatus = OM.User.UserStatus.Mobile)))).ToList
            Return t_users.Count
        Catch ex As Exception
            LogData("AlertOnStatusChange", ex)
        End Try
    End Function

    ''' <summary>
    ''' Removes a user's online presence, and the result tells RemoveUserOnline whether to re-add
    ''' the user. True means the online row was removed here and the user must be added again as
    ''' offline. False means nothing more is needed, including the favourites and recent paths,
    ''' which fall out without an explicit return.
    ''' </summary>
    Public Function RemoveOnlineUserFromGrid(ruser As LUser) As Boolean
        Try
            ' The favourites view just restyles the favourite entry with status None instead of
            ' moving rows.
            If SHOW_FAVOURITE_USERS AndAlso Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED Then
                ChangeStatusForFavoriteUser(ruser, OM.User.UserStatus.None)
            ElseIf RECENT_TAB_SELECTED AndAlso Not Me.dgvFilterUsers.Visible Then
                ' On the recent tab, only the avatar of a user who now counts as offline is
                ' refreshed. The recent entry itself stays in place.
                If ruser.UserStatus = OM.User.UserStatus.Offline OrElse (ruser.UserStatus = OM.User.UserStatus.Mobile AndAlso Not DISPLAY_MOBILE_STATUS_ONLINE) Then
                    Dim recen = RecentCollection.GetRecent(ruser.Key)
                    If recen IsNot Nothing Then
                        recen.cellImg = CropToCircle(GetUserPhoto(ruser.UserId, ruser.UserStatus, True, False, True), 21)
                    End If
                End If
                UpdateCellValue(ruser.Key)
                ChangeAllUsersCount(False, ruser)
            Else
                ' An existing "OU" row means the user is already shown as offline. The stale "U"
                ' row is dropped and the remaining row gets the new status, and False stops the
                ' caller from adding a duplicate.
                If CheckUserOfflineInTable(ruser.Key, "OU") Then
                    RemoveUserFromDataTable(ruser.Key, "U")
                    ChangePersonalMessageAndStatus(ruser, OM.User.UserStatus.None)
                    Return False
                Else
                    RemoveUserFromDataTable(ruser.Key, "U")
                    ' SORT_VIEW 0 keeps a single "Online Users" header, whose count drops unless
                    ' the user was a Mobile user who was never counted as online. Any other view
                    ' counts users per department group instead.
                    If SORT_VIEW = 0 Then
                        If ruser.UserStatus <> OM.User.UserStatus.Mobile OrElse DISPLAY_MOBILE_STATUS_ONLINE Then
                            GroupCollection.GetGroup("Online Users").UsersListCount -= 1
                            UpdateCellValue("Online Users")
                        End If
                    Else
                        If GroupCollection.GetGroup(ruser.Groupname) IsNot Nothing Then
                            GroupCollection.GetGroup(ruser.Groupname).UsersListCount -= 1
                            ' With offline users in their own group, a department header goes once
                            ' it has no online users. Without that separation, it goes only when
                            ' its online and offline counts are both zero.
                            If (GroupCollection.GetGroup(ruser.Groupname).UsersListCount <= 0) AndAlso OFFLINEUSER_SEPARATEGROUP Then
                                RemoveUserFromDataTable(ruser.Groupname, "G")
                            ElseIf (GroupCollection.GetGroup(ruser.Groupname).UsersListCount <= 0) AndAlso (GroupCollection.GetGroup(ruser.Groupname).OfflineUsersListCount <= 0) AndAlso OFFLINEUSER_SEPARATEGROUP = False Then
                                RemoveUserFromDataTable(ruser.Groupname, "G")
                            End If
                        End If
                    End If
                End If
                ChangeAllUsersCount(False, ruser)
                Return True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Recomputes the "Online Users" total from scratch. The total is reset to 0 before counting,
    ''' so repeated calls do not accumulate. A user is counted when not Offline, not hidden by
    ''' Actions.CheckHideUser, and, if Mobile, only when DISPLAY_MOBILE_STATUS_ONLINE is set.
    ''' </summary>
    Public Sub ShowAllUsersCount()
        Try
            Dim allUsers As List(Of OM.User.UserInfo) = UserCollection.GetUsers().ToList
            If GroupCollection.GetGroup("Online Users") Is Nothing Then Exit Sub
            GroupCollection.GetGroup("Online Users").UsersCount = 0
            If allUsers Is Nothing OrElse allUsers.Count = 0 Then Exit Sub
            For Each usr As OM.User.User In allUsers
                If usr.UserStatus <> OM.User.UserStatus.Offline Then
                    If Actions.CheckHideUser(usr.UserId, usr.Groupname) = False Then
                        If usr.UserStatus <> OM.User.UserStatus.Mobile OrElse DISPLAY_MOBILE_STATUS_ONLINE Then
                            GroupCollection.GetGroup("Online Users").UsersCount += 1
                        End If
                    End If
                End If
            Next
            Dim getotal = GroupCollection.GetGroup("Online Users").UsersCount
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Applies a ±1 change to the "Online Users" total, and only when the favourites or recent view
    ''' is enabled, since those views show the total. If the recent users have not been loaded yet
    ''' and their tab is not selected, their count is refreshed on a separate thread.
    ''' </summary>
    Private Sub ChangeAllUsersCount(Increase As Boolean, ruser As OM.User.User)
        Try
            If SHOW_FAVOURITE_USERS OrElse SHOW_RECENT_USERS Then
                If Not GroupCollection.CheckGroupExists("Online Users") Then Exit Sub
                If Increase Then
                    GroupCollection.GetGroup("Online Users").UsersCount += 1
                Else
                    GroupCollection.GetGroup("Online Users").UsersCount -= 1
                End If
                If RECENT_TAB_SELECTED = False AndAlso SHOW_RECENT_USERS AndAlso Not RECENT_USERS_LOADED Then
                    ThreadShowRecentUsersCount()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Entry point for a user going offline. Hidden users are ignored unless they are the signed-in
    ''' user. The online row is removed and the user is re-added through AddUsersToGrid, and the
    ''' scroll position is restored so the list does not jump.
    ''' </summary>
    Public Sub RemoveUserOnline(ruser As LUser)
        Dim scrollBar As Integer = 0
        Try
            If Actions.CheckHideUser(ruser.UserId, ruser.Groupname) AndAlso ruser.UserId <> ExClient.Client.UserId Then Exit Sub

            AlertOnStatusChange(ruser)

            ' The first displayed row is captured before rows are removed and inserted. A value of
            ' -1 means there was nothing to restore.
            scrollBar = dgvUsers.FirstDisplayedScrollingRowIndex
            If Not RemoveOnlineUserFromGrid(ruser) Then Exit Sub

            AddUsersToGrid(ruser, True, True)
            If scrollBar > -1 Then
                If dgvUsers.FirstDisplayedScrollingRowIndex <> scrollBar Then
                    dgvUsers.FirstDisplayedScrollingRowIndex = scrollBar
                End If
            End If
            If dgvFilterUsers.Visible Then
                ' Reruns the search only when the user's name starts with the search text,
                ' ignoring case. For example, the text "jo" matches "John" because Left("john", 2)
                ' is "jo".
                If Strings.Left(ruser.Name.ToLower, Len(frmMain.txtSearch.Text)).Equals(frmMain.txtSearch.Text.ToLower) Then
                    frmMain.FilterUsersByName(frmMain.txtSearch.Text.Trim)
                End If
            Else
                UpdateCellValue(ruser.Key)
                ' Reselects the current chat's row, since rebuilding the rows can lose the
                ' selection.
                If ICHAT_TABS.GetTabPagesCount > 0 Then
                    ChangeUserSelection(CHAT_KEY, False)
                End If
            End If
        Catch ex As Exception
            LogData("RemoveUserOnline", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Counts rows in userstable whose type and group name both match, for example type "U" in a
    ''' given department.
    ''' </summary>
    Public Function GetGroupUsersCountinTable(ByVal group As String, celltype As String) As Integer
        Try
            Return (From r As DataRow In userstable Where CellField(r, "type") = celltype AndAlso CellField(r, "groupName") = group).ToList.Count
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


    ''' <summary>
    ''' Despite its name, this checks for a row of any given type and key, in both the visible
    ''' userstable and Hideuserstable. If neither has it, the search is repeated with every "a" in
    ''' the key replaced by a space. Any match returns True.
    ''' </summary>
    Public Function CheckUserOfflineInTable(ByVal key As String, celltype As String) As Boolean
        Try
            Dim res = (From r As DataRow In userstable Where CellField(r, "type") = celltype AndAlso CellField(r, "cellKey") = key)
            If res.Count > 0 Then Return True

            Dim temp = (From r As DataRow In Hideuserstable Where CellField(r, "type") = celltype AndAlso CellField(r, "cellKey") = key)
            If temp.Count > 0 Then Return True
            key = key.Replace("a", " ")

            res = (From r As DataRow In userstable Where CellField(r, "type") = celltype AndAlso CellField(r, "cellKey") = key)
            If res.Count > 0 Then Return True


            temp = (From r As DataRow In Hideuserstable Where CellField(r, "type") = celltype AndAlso CellField(r, "cellKey") = key)
            If temp.Count > 0 Then Return True
            Return False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Removes a user's offline ("OU") row and updates the offline counters. It returns False when
    ''' there is no such row or when the recent tab is showing recent users, which leaves the grid
    ''' untouched.
    ''' </summary>
    Public Function RemoveOfflineUserFromGrid(ruser As LUser) As Boolean
        Try
            If ruser Is Nothing Then Return False
            If RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS Then Return False
            If CheckUserOfflineInTable(ruser.Key, "OU") Then
                RemoveUserFromDataTable(ruser.Key, "OU")
                ' Hidden users were never counted under "Offline Users", so only visible users
                ' change that header. When its count is already 0, the "O" header row itself is
                ' removed instead.
                If Actions.CheckHideUser(ruser.UserId, ruser.Groupname) = False Then
                    If GroupCollection.GetGroup("Offline Users").UsersListCount > 0 Then
                        GroupCollection.GetGroup("Offline Users").UsersListCount -= 1
                        UpdateCellValue("Offline Users")
                    Else
                        RemoveUserFromDataTable("Offline Users", "O")
                    End If
                End If
            Else
                Return False
            End If
            ' The department bookkeeping has its own Try. If it fails, the failure is logged and
            ' the method still returns True, because the row is already gone.
            Try
                ' Lowers the department's offline count but never below 0.
                If GroupCollection.GetGroup(ruser.Groupname).OfflineUsersListCount > 0 Then GroupCollection.GetGroup(ruser.Groupname).OfflineUsersListCount -= 1

                ' With offline users shown inside their departments, a department header with no
                ' online and no offline users left is removed.
                If OFFLINEUSER_SEPARATEGROUP = False AndAlso (GroupCollection.GetGroup(ruser.Groupname).UsersListCount <= 0) AndAlso (GroupCollection.GetGroup(ruser.Groupname).OfflineUsersListCount <= 0) Then
                    RemoveUserFromDataTable(ruser.Groupname, "G")
                End If
                If SHOW_FAVOURITE_USERS AndAlso Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED Then
                    ChangeStatusForFavoriteUser(ruser, OM.User.UserStatus.None)
                End If
            Catch ex As Exception
                LogData("AddUserOnline2", ex)
            End Try
            Return True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#End Region
    ''' <summary>
    ''' Updates every open browser chat when a user leaves. Chat rooms drop the user's membership,
    ''' group chats remove the user from the chat form, and one-to-one chats are closed. It stops
    ''' early when no chats are open.
    ''' </summary>
    Public Sub RemoveUserInChat(ruser As LUser)
        Try
            If BrowserChatCollection.GetChatsCount = 0 Then Exit Sub

            Dim extendsChatArg As ExtendsChatArgs
            Dim chat As BrowserChat
            Dim chartwindow As ChatMaster
            For Each c As BrowserChat In BrowserChatCollection.GetChats()

                chat = BrowserChatCollection.GetChat(c.Key)
                extendsChatArg = ICHAT_TABS.GetExtendsArg(c.Key)

                If chat IsNot Nothing Then

                    If chat.ExtendsArgs.IsChatRoom Then
                        chartwindow = ICHAT_TABS.GetGroupChatForm(c.Key)
                        Dim chatusers As List(Of ChatRoomUser) = OMDB.GetChatRoomUsers(extendsChatArg.ChatRoomID)
                        ' Chat rooms the user does not belong to are skipped.
                        If chatusers.Where(Function(u) u.ServerUserID = ruser.UserId).FirstOrDefault Is Nothing Then
                            Continue For
                        End If
                        Dim chatuser As ChatRoomUser = chatusers.Where(Function(u) u.ServerUserID = ExClient.Client.UserId).FirstOrDefault
                        Dim chatroom As OM.OMDB.DTO.ChatRoom = OMDB.GetChatRoom(c.Key)
                        ' The membership list was read before this delete, so Count - 1 below is
                        ' the new member count. The room's grid row is refreshed with the
                        ' signed-in user's role.
                        OMDB.DeleteChatRoomUser(extendsChatArg.ChatRoomID, ruser.UserId)
                        If chatusers IsNot Nothing Then EditChatRoomsInGrid(chatroom.GetRoomKey, chatroom.GetRoomName, chatroom.GetRoomName, chatuser.Role, chatusers.Count - 1, True, chatroom.LeaveRoom, chatroom.PhotoKey)
                        ' Tells the page script to remove the user from the room's member view,
                        ' passing the chat key and the user's name.
                        chartwindow.webChat.Document.InvokeScript("removeuserchatroom", {extendsChatArg.Key, ruser.Name})
                    ElseIf chat.ExtendsArgs.IsGroupChat Then
                        chartwindow = ICHAT_TABS.GetGroupChatForm(c.Key)
                        chartwindow.RemoveUserChat(c.Key, ruser.Name)
                    Else
                        chartwindow = ICHAT_TABS.GetChatForm(c.Key)
                        chartwindow.CloseChat(extendsChatArg, False)
                    End If
                End If
            Next
            ' Clears CLOSECHAT_KEY once every chat has been handled.
            CLOSECHAT_KEY = String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


#Region "public"
#End Region

End Class
