' Keeps the virtual-mode user grid (dgvUsers) and the search-result grid (dgvFilterUsers) in step
' with presence changes and recent-chat data. AddUserOnline handles one user's status change. In
' the recent tab it patches that user's existing cell; in the all-users tab it removes the row and
' adds it again through AddUsersToGrid, then refreshes either the search results or the single
' cell. dgvusers_CellValueNeeded fills each row on demand by splitting the key string in
' userstable column 0 and branching on its kind field. The smaller functions find header or user
' rows by their text, adjust group counters in GroupCollection, and return a row index or -1.
Imports OM
Imports TortaTro.ChatForm
Imports OM.User
Imports System.ComponentModel
Imports System.Net.Http
Imports OM.Common
Imports OM.User.LUser
Imports TortaTro.LiveChatForm
Imports OM.Packet
Imports TortaTro.Win32Helper
Partial Public Class frmUsers
    Inherits Form

    ''' <summary>
    ''' Handles a presence change for one user. The first Try swallows every exception, so a failure
    ''' while alerting or patching the recent row never stops the grid update below. That block
    ''' returns early in only two cases: when the recent tab is visible with no search active, or
    ''' when the user is hidden by Actions.CheckHideUser. The signed-in client's own row is never
    ''' hidden.
    ''' </summary>
    Public Sub AddUserOnline(ByVal ruser As LUser)
        Try
            AlertOnStatusChange(ruser)
            ' With the recent tab visible and no search active, only the user's existing row is
            ' changed. A user who has no row in the recent list falls through this If and still
            ' reaches the Return below, so no row is ever added here.
            If RECENT_TAB_SELECTED AndAlso dgvFilterUsers.Visible = False Then
                Dim row As DataGridViewRow = GetDataGridViewRow(ruser.Key)
                If (row IsNot Nothing) Then
                    Dim c As TextAndImageCell = dgvUsers.Item(0, row.Index)
                    c.status = ruser.UserStatus
                    If (RECENT_TAB_SELECTED) Then
                        If (HIDE_PHOTO = False) Then
                            c.Image = CropToCircle(GetUserPhoto(ruser.UserId, ruser.UserStatus, True, False, True), 21)
                        End If
                    End If
                    ' Any status except Offline is tagged "U" here. CellValueNeeded applies a
                    ' stricter test, in which Mobile counts as offline unless
                    ' DISPLAY_MOBILE_STATUS_ONLINE is set, so the tag can change when the row is
                    ' next painted.
                    If (ruser.UserStatus <> UserStatus.Offline) Then
                        c.Tag = "U"
                    Else
                        c.Tag = "OU"
                    End If
                    ShowAllUsersCount()
                    ' Refreshes only column 0 of this row, which is the only column this code
                    ' fills.
                    dgvUsers.UpdateCellValue(0, row.Index)
                End If
                Return
            End If
            If Actions.CheckHideUser(ruser.UserId, ruser.Groupname) AndAlso ruser.UserId <> Client().UserId Then
                Return
            End If
        Catch ex As Exception

        End Try

        ' Layout is suspended while rows are removed and added. The Finally block resumes it even
        ' when the early Return below is taken.
        Me.dgvUsers.SuspendLayout()
        Try
            ' In the all-users tab the user's row is first removed. If RemoveOfflineUserFromGrid
            ' reports False, nothing is added. Otherwise the user is inserted again in the right
            ' place, and the selection is reapplied for CHAT_KEY whenever chat tabs are open,
            ' because inserting rows shifts row indexes.
            If (ALL_USERS_TAB_SELECTED = True AndAlso RECENT_TAB_SELECTED = False) Then
                If (RemoveOfflineUserFromGrid(ruser) = False) Then
                    Return
                End If
                AddUsersToGrid(ruser, True, True)
                If (ICHAT_TABS.GetTabPagesCount > 0) Then
                    ChangeUserSelection(CHAT_KEY, False)
                End If
            ElseIf (SHOW_FAVOURITE_USERS = True AndAlso ALL_USERS_TAB_SELECTED = False) Then
                ShowAllUsersCount()
            End If
            ' While a search is shown, the search runs again only if the user's name starts with
            ' the search text, compared without case. For example, search "jo" and name "John":
            ' Left("john", 2) = "jo", so the filter runs again with the trimmed text.
            If (dgvFilterUsers.Visible = True) Then
                If (Strings.Left(ruser.Name.ToLower, Len(frmMain.txtSearch.Text)).Equals(frmMain.txtSearch.Text.ToLower)) Then
                    frmMain.FilterUsersByName(frmMain.txtSearch.Text.Trim)
                End If
            Else

                ' Without a search, only this user's cell in the main grid is refreshed, located
                ' by the user's key.
                Me.UpdateCellValue(ruser.Key)

            End If

        Catch ex As Exception
            Me.dgvUsers.ResumeLayout()
            LogData("AddUserOnline", ex)
        Finally
            Me.dgvUsers.ResumeLayout()
        End Try
    End Sub

    ''' <summary>
    ''' Supplies the display value for each dgvUsers row in virtual mode. Column 0 of the matching
    ''' userstable row is split by TXTSEPARATOR. Field 0 is the name, field 1 the row kind, field 3
    ''' the key, field 4 the group name and field 5 the custom group id. Fields 6 and 7 hold a count
    ''' and a flag, and field 8 is "True" for rows built from RecentCollection. As a side effect it
    ''' also sets the row height, the cell style and the TextAndImageCell properties. If it returns
    ''' before setting e.Value, the cell is left empty.
    ''' </summary>
    Private Sub dgvusers_CellValueNeeded(ByVal sender As Object, ByVal e As DataGridViewCellValueEventArgs) Handles dgvUsers.CellValueNeeded
        Try
            ' The grid can ask for a row index that userstable does not have yet, so that index is
            ' ignored.
            If e.RowIndex >= userstable.Rows.Count Then
                Return
            End If
            Dim userGroupFont As Font = Template.USER_GROUP_FONT

            Dim list As String()
            Dim c As TextAndImageCell

            Dim rowindex As Integer = e.RowIndex
            Dim ckey As String = String.Empty
            Dim user As LUser = Nothing
            list = Split(CStr(userstable.Rows(e.RowIndex)(0, DataRowVersion.Current)), TXTSEPARATOR)
            ' "G", "O" and "CG" rows are group headers: normal groups, the Online Users and
            ' Offline Users groups, and custom groups.
            If list(1).Equals("G") OrElse list(1).Equals("O") OrElse list(1).Equals("CG") Then
                ' Headers are left blank while Reload is set. They are also left blank while an
                ' authenticated client is still waiting for presence or the end of the roster,
                ' unless lblServer.Tag is "D", the header is Online Users or Offline Users, or the
                ' group is the client's own.
                If Reload = True OrElse (Client().Authenticated AndAlso frmMain.lblServer.Tag.Equals("D") = False AndAlso list(0).ToLower.Equals("offline users") = False AndAlso list(0).ToLower.Equals("online users") = False AndAlso list(0).Equals(Client().Groupname) = False AndAlso (Client().ReceivedPresense = False OrElse Client().IsRosterEnd = False)) Then Return
                Dim gr As GroupInfo = GroupCollection.GetGroup(list(0))
                If (gr IsNot Nothing) Then
                    ' With offline users kept inside their groups, the header shows online plus
                    ' offline: 5 online and 3 offline give "Sales (8)". With a separate offline
                    ' group, ordinary headers show the online count only ("Sales (5)"), and Online
                    ' Users uses GetOnlineUsersCount.
                    If OFFLINEUSER_SEPARATEGROUP = False Then
                        e.Value = list(0) & " (" & (gr.UsersListCount + gr.OfflineUsersListCount) & ")"
                    Else
                        If list(0).Equals("Online Users") Then
                            e.Value = list(0) & " (" & GetOnlineUsersCount() & ")"
                        Else
                            e.Value = list(0) & " (" & gr.UsersListCount & ")"
                        End If
                    End If
                Else
                    ' For a group that GroupCollection does not know, the key string itself
                    ' decides: field 7 "True" shows the bare name, anything else appends field 6
                    ' as the count.
                    If list(7) = "True" Then
                        e.Value = list(0)
                    Else
                        e.Value = list(0) & " (" & list(6) & ")"
                    End If

                End If
                dgvUsers.Rows(rowindex).Height = 20
                dgvUsers.Item(0, rowindex).ReadOnly = True
                dgvUsers.Item(0, rowindex).Style.ForeColor = Color.FromArgb(64, 108, 191)
                dgvUsers.Item(0, rowindex).Style.Font = userGroupFont
                c = dgvUsers.Item(0, rowindex)
                ' A group found by HideGroupHelper gets the right-pointing arrow, except for the
                ' "O" header. Otherwise the header is marked not expanded while Reload is set, and
                ' the "O" header is marked the same way while offline users are hidden. Offline
                ' Users always uses its own arrow resources.
                If (HideGroupHelper.CheckGroupExists(list(0).Trim()) AndAlso list(1).Equals("O") = False) Then
                    c.Image = My.Resources.arrow_new_right2
                ElseIf (Reload = True OrElse (Client().ReceivedPresense = False AndAlso list(0).ToLower.Equals("offline users") AndAlso list(0).ToLower.Equals("online users") AndAlso frmMain.lblServer.Tag.Equals("D") = False) OrElse (_hideofflineusers = True AndAlso list(1).Equals("O"))) Then
                    c.Expand = False
                    If list(0).ToLower.Equals("offline users") Then
                        c.Image = My.Resources.arrow_g_new_right
                    Else
                        c.Image = My.Resources.arrow_new_right2
                    End If
                ElseIf (list(0).ToLower.Equals("offline users")) Then
                    c.Image = My.Resources.arrow_g_new_down
                Else
                    c.Image = My.Resources.arrow_new_down2
                End If
                ' Header cells are not users: UserId is 0, Key is cleared, and both ckey and
                ' GroupName carry the group name. Only "CG" rows also carry the custom group id
                ' from field 5.
                c.Tag = list(1)
                c.User = False

                c.UserId = 0
                c.ckey = list(0)
                c.Key = Nothing
                c.GroupName = list(0)
                If (list(1).Equals("CG")) Then
                    c.CustomGroupId = list(5)
                End If
            ElseIf (list(1).Equals("C")) Then
                ' The "C" row is the chat-room header. It follows the same reload and presence
                ' guard, but without the exceptions for special groups. It shows a count only when
                ' the group has more than zero entries, for example "Chat Rooms (2)", and its ckey
                ' and GroupName are fixed to "Chat Rooms" whatever field 0 holds.
                If Reload = True OrElse (Client().Authenticated AndAlso Client().ReceivedPresense = False AndAlso frmMain.lblServer.Tag.Equals("D") = False) Then Return
                If (GroupCollection.GetGroup(list(0)) IsNot Nothing) AndAlso GroupCollection.GetGroup(list(0)).UsersListCount > 0 Then
                    e.Value = (list(0) & " (" & GroupCollection.GetGroup(list(0)).UsersListCount & ")")
                Else
                    e.Value = list(0)
                End If

                Dim userGroupFont1 As Font = Template.USER_GROUP_FONT
                dgvUsers.Rows(rowindex).Height = 20
                dgvUsers.Item(0, rowindex).ReadOnly = True
                dgvUsers.Item(0, rowindex).Style.ForeColor = Color.FromArgb(124, 119, 119)
                dgvUsers.Item(0, rowindex).Style.Font = userGroupFont1
                c = dgvUsers.Item(0, rowindex)
                If (HideGroupHelper.CheckGroupExists(list(0))) Then
                    c.Image = My.Resources.arrow_new_right2
                Else
                    c.Image = My.Resources.arrow_new_down2
                End If
                c.Tag = "C"
                c.User = False
                c.ckey = "Chat Rooms"
                c.GroupName = "Chat Rooms"
                c.UserId = 0
            Else
                ' Recent user rows need both the user and the recent entry. If either lookup
                ' fails, nothing is set.
                If (list(1).Equals("U") OrElse list(1).Equals("OU")) Then
                    If (list(8) = "True") Then
                        user = UserCollection.GetUser(UserID(list(3)))
                        Dim rcnt As RecentInfo = RecentCollection.GetRecent(list(3))
                        If rcnt Is Nothing OrElse user Is Nothing Then Return
                        ' The value packs name, status, personal message and key, each followed by
                        ' TEXT_SEPARATOR.
                        e.Value = user.Name + TEXT_SEPARATOR + user.UserStatus.ToString + TEXT_SEPARATOR + user.PersonalMessage + TEXT_SEPARATOR + user.key + TEXT_SEPARATOR
                        If HIDE_PHOTO = False Then
                            ' Row height is 54 when photos are shown and 20 when they are hidden.
                            ' Every user, chat-room, announcement and group-chat branch below uses
                            ' the same rule.
                            dgvUsers.Rows(rowindex).Height = 54
                        Else
                            dgvUsers.Rows(rowindex).Height = 20
                        End If
                        dgvUsers.Item(0, rowindex).ReadOnly = True
                        c = dgvUsers.Item(0, rowindex)
                        ' The circular photo is cached on the RecentInfo. If reading it throws, it
                        ' is built again from the user's photo, stored, and then used.
                        Try
                            c.Image = rcnt.cellImg
                        Catch ex As Exception
                            rcnt.cellImg = CropToCircle(GetUserPhoto(user.UserId, user.UserStatus, True, False, True), 21)
                            c.Image = rcnt.cellImg
                        End Try
                        ' Tagged online only when the status is not Offline and is either not
                        ' Mobile or Mobile is shown as online. For example, Mobile with
                        ' DISPLAY_MOBILE_STATUS_ONLINE False gives "OU".
                        If (user.UserStatus <> UserStatus.Offline AndAlso (user.UserStatus <> UserStatus.Mobile OrElse DISPLAY_MOBILE_STATUS_ONLINE = True)) Then
                            c.Tag = "U"
                        Else
                            c.Tag = "OU"
                        End If
                        c.User = True
                        c.GroupName = user.Groupname
                        c.Key = user.jKey
                        c.UserId = user.UserId
                        c.ckey = user.Key
                        c.status = user.UserStatus
                        c.ToolTipText = String.Empty
                        c.DeviceImage = IPRangeHelper.GetDeviceImage(user.NetworkID)
                        ' Copies the recent conversation state onto the cell: sender, unread and
                        ' delivery flags, edit flag, last message, count and direction.
                        If (rcnt IsNot Nothing) Then
                            c.FromName = rcnt.FromName
                            c.IsUnread = rcnt.IsUnread
                            c.IsDelivered = rcnt.IsDelivered
                            c.IsServerDelivered = rcnt.IsServerDelivered
                            c.IsEdit = rcnt.IsEdit
                            c.MessageUpdatedDate = rcnt.MessageUpdatedDate
                            c.NewMessage = rcnt.NewMessage
                            c.Recentcount = rcnt.Recentcount
                            c.LastMessage = rcnt.lastmsg
                            c.incoming = rcnt.incoming
                            c.IsAcknowledgement = rcnt.IsAcknowledgement
                        End If
                        ' The Return stops a recent user row from reaching the non-recent user
                        ' branch at the end, which would overwrite GroupName and the image.
                        Return
                    End If
                End If
                ' A non-recent chat room shown under the Chat Rooms header, with the usual reload
                ' and presence guard. Its value is field 0 and field 3 joined, and a missing
                ' cached image is replaced with the c_hash resource and stored on the RecentInfo.
                If (list(1).Equals("CU") AndAlso list(8) = "False") Then
                    If Reload = True OrElse (Client().Authenticated AndAlso Client().ReceivedPresense = False AndAlso frmMain.lblServer.Tag.Equals("D") = False) Then Return
                    Dim r As RecentInfo = RecentCollection.GetRecent(list(3))
                    If r Is Nothing Then Return
                    Dim s As String
                    s = (list(0) & TEXT_SEPARATOR & list(3) & TEXT_SEPARATOR)
                    e.Value = If(s, "")

                    If (r.cellImg Is Nothing) Then r.cellImg = My.Resources.c_hash
                    Dim myimg As Image = r.cellImg
                    If (HIDE_PHOTO = False) Then
                        dgvUsers.Rows(rowindex).Height = 54
                    Else
                        dgvUsers.Rows(rowindex).Height = 20
                    End If

                    dgvUsers.Item(0, rowindex).ReadOnly = True
                    c = dgvUsers.Item(0, rowindex)
                    c.Image = myimg
                    c.Tag = "CU"
                    c.User = True
                    c.UserId = 0
                    c.GroupName = "Chat Rooms"
                    c.chatroomid = r.ChatRoomID
                    c.chatroomUserscount = r.chatroomUserscount
                    c.role = r.role
                    c.ckey = list(3)
                    c.LeaveChatroom = r.LeaveChatroom
                    c.status = UserStatus.Chatroom
                    c.ToolTipText = String.Empty
                ElseIf (list(1).Equals("CU") AndAlso list(8) = "True") Then
                    Dim r As RecentInfo = RecentCollection.GetRecent(list(3))
                    If r Is Nothing Then Return
                    Dim s As String
                    s = (list(0) & TEXT_SEPARATOR & list(3) & TEXT_SEPARATOR)
                    e.Value = If(s, "")
                    If (HIDE_PHOTO = False) Then
                        dgvUsers.Rows(rowindex).Height = 54
                    Else
                        dgvUsers.Rows(rowindex).Height = 20
                    End If
                    dgvUsers.Item(0, rowindex).ReadOnly = True
                    c = dgvUsers.Item(0, rowindex)
                    If (r.cellImg Is Nothing) Then r.cellImg = My.Resources.c_hash
                    c.Image = r.cellImg
                    c.Tag = "CU"
                    c.User = True
                    c.UserId = 0
                    c.GroupName = "Chat Rooms"
                    c.chatroomid = r.ChatRoomID
                    c.chatroomUserscount = r.chatroomUserscount
                    c.role = r.role
                    c.ckey = list(3)
                    c.LeaveChatroom = r.LeaveChatroom
                    c.MessageUpdatedDate = r.MessageUpdatedDate
                    c.Recentcount = r.Recentcount
                    c.NewMessage = r.NewMessage
                    c.incoming = r.incoming
                    c.LastMessage = r.lastmsg
                    c.IsAcknowledgement = r.IsAcknowledgement
                    c.status = UserStatus.Chatroom
                    c.ToolTipText = String.Empty
                ElseIf (list(1).Equals("A") AndAlso list(8) = "True") Then
                    Dim r As RecentInfo = RecentCollection.GetRecent(list(3))
                    If r Is Nothing Then Return
                    Dim s As String
                    s = (list(0) & TEXT_SEPARATOR & list(3) & TEXT_SEPARATOR)
                    e.Value = If(s, "")
                    If (HIDE_PHOTO = False) Then
                        dgvUsers.Rows(rowindex).Height = 54
                    Else
                        dgvUsers.Rows(rowindex).Height = 20
                    End If
                    dgvUsers.Item(0, rowindex).ReadOnly = True
                    c = dgvUsers.Item(0, rowindex)
                    Try
                        c.Image = r.cellImg
                    Catch ex As Exception
                        LogData("announcement", ex)
                    End Try
                    c.Tag = "A"
                    c.User = True
                    c.DeviceImage = Nothing
                    c.ToolTipText = String.Empty
                    c.ckey = list(3)
                    c.NewMessage = r.NewMessage
                    c.LastMessage = ChangeLanguageForText("Announcement")
                    c.UserId = 0
                    c.status = User.UserStatus.Unknown
                ElseIf (list(1).Equals("GC") AndAlso list(8) = "True") Then
                    Dim r As RecentInfo = RecentCollection.GetRecent(list(3))
                    If r Is Nothing Then Return
                    Dim s As String
                    s = (list(0) & TEXT_SEPARATOR & list(3) & TEXT_SEPARATOR)
                    e.Value = If(s, "")
                    If (HIDE_PHOTO = False) Then
                        dgvUsers.Rows(rowindex).Height = 54
                    Else
                        dgvUsers.Rows(rowindex).Height = 20
                    End If
                    dgvUsers.Item(0, rowindex).ReadOnly = True
                    c = dgvUsers.Item(0, rowindex)
                    Try
                        c.Image = r.cellImg
                    Catch ex As Exception
                        LogData("groupchat", ex)
                    End Try
                    c.User = True
                    c.UserId = 0
                    c.Tag = "GC"
                    c.chatroomid = list(3)
                    c.GroupName = "Group chat"
                    c.ckey = list(3)
                    c.DeviceImage = Nothing
                    c.MessageUpdatedDate = r.MessageUpdatedDate
                    c.Recentcount = r.Recentcount
                    c.NewMessage = r.NewMessage
                    c.LastMessage = r.lastmsg
                    c.incoming = r.incoming
                    c.IsAcknowledgement = r.IsAcknowledgement
                    c.status = UserStatus.Chatroom
                    c.ToolTipText = String.Empty
                Else
                    ' Every remaining kind, including non-recent "U" and "OU" rows, is treated as
                    ' a roster user found through field 3. The reload guard lets through the row
                    ' whose name equals the client's display name.
                    If Reload = True OrElse (Client().Authenticated AndAlso Client().ReceivedPresense = False AndAlso list(0).Equals(Client().Displayname) = False AndAlso frmMain.lblServer.Tag.Equals("D") = False) Then Return
                    user = UserCollection.GetUser(UserID(list(3)))
                    If user Is Nothing Then Return
                    e.Value = user.Name + TEXT_SEPARATOR + user.UserStatus.ToString + TEXT_SEPARATOR + user.PersonalMessage + TEXT_SEPARATOR + user.key + TEXT_SEPARATOR
                    If HIDE_PHOTO = False Then
                        dgvUsers.Rows(rowindex).Height = 54
                    Else
                        dgvUsers.Rows(rowindex).Height = 20
                    End If
                    dgvUsers.Item(0, rowindex).ReadOnly = True
                    c = dgvUsers.Item(0, rowindex)
                    ' With photos hidden, the image is not touched, so the cell keeps any image it
                    ' had before.
                    If HIDE_PHOTO = False Then
                        Dim photo As Image = GetUserPhoto(user.UserId, user.UserStatus, True, False, True)
                        c.Image = CropToCircle(photo, 21)
                    End If
                    If (user.UserStatus <> UserStatus.Offline AndAlso (user.UserStatus <> UserStatus.Mobile OrElse DISPLAY_MOBILE_STATUS_ONLINE = True)) Then
                        c.Tag = "U"
                    Else
                        c.Tag = "OU"
                    End If
                    c.User = True
                    ' GroupName comes from field 4 of the key string, not from the user object as
                    ' in the recent branch.
                    c.GroupName = list(4)
                    c.Key = user.JKey
                    c.ckey = user.Key
                    c.UserId = user.UserId
                    c.status = user.UserStatus
                    c.ToolTipText = String.Empty
                    c.DeviceImage = IPRangeHelper.GetDeviceImage(user.NetworkID)
                End If
            End If

        Catch ex As Exception

            ' On any error the cell keeps whatever properties were already set before the failure.
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when some userstable key starts with the group name plus TXTSEPARATOR and
    ''' contains TXTSEPARATOR followed by "G", "O", "CG" or "C". Because this is a substring test,
    ''' "C" also matches "CU" keys and "G" also matches "GC" keys. If an exception occurs, the
    ''' function returns the default value, False.
    ''' </summary>
    Private Function IsGroupExists(ByVal group As String, ByRef insertRow As Short) As Boolean
        Try

            If userstable.AsEnumerable().Where(Function(r As DataRow) (r.Item(0).ToString.StartsWith(group & TXTSEPARATOR) AndAlso
                 (r.Item(0).ToString.Contains(TXTSEPARATOR & "G") OrElse
                 r.Item(0).ToString.Contains(TXTSEPARATOR & "O") OrElse
                 r.Item(0).ToString.Contains(TXTSEPARATOR & "CG"))) OrElse
                 (r.Item(0).ToString.StartsWith(group & TXTSEPARATOR) AndAlso
                 r.Item(0).ToString.Contains(TXTSEPARATOR & "C"))
                 ).Count = 0 Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            LogData("IsGroupExists", ex)
        End Try
    End Function
    ''' <summary>
    ''' Adds one to the group's online counter, or to its offline counter when online is False. A
    ''' group that GroupCollection does not know is ignored.
    ''' </summary>
    Private Function IncreaseGroupCount(ByVal group As String, ByVal online As Boolean) As Boolean
        Try
            If GroupCollection.GetGroup(group) IsNot Nothing Then
                If online = True Then
                    GroupCollection.GetGroup(group).UsersListCount = GroupCollection.GetGroup(group).UsersListCount + 1
                Else
                    GroupCollection.GetGroup(group).OfflineUsersListCount = GroupCollection.GetGroup(group).OfflineUsersListCount + 1
                End If
            End If
        Catch ex As Exception
            LogData("IncreaseGroupCount", ex)
        End Try
    End Function
    ''' <summary>
    ''' Finds the first search-grid row whose text equals the group name or starts with the name
    ''' plus " (", such as "Sales (4)". Each call that finds the row also adds one to the group's
    ''' UsersListCount and rewrites the header, so "Sales (4)" with a new count of 5 becomes "Sales
    ''' (5)". For Online Users and Offline Users the counter is read from the GroupCollection entry
    ''' named with an "F" suffix. The row index goes out through insertRow. With no match the
    ''' function returns False.
    ''' </summary>
    Private Function IsFilterGroupExists(ByVal group As String, ByRef insertRow As Short) As Boolean

        Try
            Dim index As Integer = 0
            Dim row = (From r As DataGridViewRow In dgvFilterUsers.Rows.Cast(Of DataGridViewRow)()
                        Where r.Cells(0).Value IsNot Nothing AndAlso
                              r.Cells(0).Value.ToString.StartsWith(group & " (") OrElse
                             r.Cells(0).Value.ToString.Equals(group)).FirstOrDefault()

            If row IsNot Nothing Then
                index = row.Index
                Dim gro As String = group
                If group.Equals("Offline Users") OrElse group.Equals("Online Users") Then
                    gro = group & "F"
                End If
                Dim g As UserGroup = GroupCollection.GetGroup(gro)
                If g IsNot Nothing Then
                    g.UsersListCount = g.UsersListCount + 1
                    row.Cells(0).Value = group & " (" & g.UsersListCount & ")"
                End If
                insertRow = index
                Return True
            End If
        Catch ex As Exception
            LogData("IsFilterGroupExists", ex)
        End Try
    End Function
    ''' <summary>
    ''' The search is a substring match, so the first row of any kind whose text contains "Chat
    ''' Rooms" is returned, or -1 if there is none.
    ''' </summary>
    Private Function GetFilterChatRoomsIndex() As Integer

        Try
            Dim row = (From r As DataGridViewRow In dgvFilterUsers.Rows.Cast(Of DataGridViewRow)()
                       Where r.Cells(0).Value IsNot Nothing AndAlso r.Cells(0).Value.ToString.Contains("Chat Rooms")).FirstOrDefault()
            If (row IsNot Nothing) Then
                Return row.Index
            End If
            Return -1
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' This is also a substring match: for "Sales", an earlier row "Sales Team (3)" would be
    ''' returned before "Sales (2)".
    ''' </summary>
    Private Function GetFilterDepartmentsIndex(ByVal gname As String) As Integer

        Try
            Dim row = (From r As DataGridViewRow In dgvFilterUsers.Rows.Cast(Of DataGridViewRow)()
                       Where r.Cells(0).Value IsNot Nothing AndAlso r.Cells(0).Value.ToString.Contains(gname)).FirstOrDefault()
            If (row IsNot Nothing) Then
                Return row.Index
            End If
            Return -1
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Matches a search-grid row by its cell Tag, not its text, and sets the image of the first
    ''' match only.
    ''' </summary>
    Private Function SetPhotoInFilterChatRoom(ByVal str As String, ByVal img As Image) As Integer

        Try
            Dim row As DataGridViewRow = (From r As DataGridViewRow In dgvFilterUsers.Rows.Cast(Of DataGridViewRow)()
                                      Where CStr(r.Cells(0).Tag).Equals(str)).FirstOrDefault()
            If (row IsNot Nothing) Then

                Dim c As TextAndImageCell = dgvFilterUsers.Item(0, row.Index)
                c.Image = img
            End If
            Return -1
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns the first search-grid row whose text contains "Groups", or -1 if none does.
    ''' </summary>
    Private Function GetFilterCustomGroupIndex() As Integer

        Try
            Dim row = (From r As DataGridViewRow In dgvFilterUsers.Rows.Cast(Of DataGridViewRow)()
                       Where r.Cells(0).Value IsNot Nothing AndAlso r.Cells(0).Value.ToString.Contains("Groups")).FirstOrDefault()
            If (row IsNot Nothing) Then
                Return row.Index
            End If
            Return -1
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns the index of the first search-grid row whose text contains str, which may be a
    ''' header as well as a user row, or -1 when no row contains it.
    ''' </summary>
    Private Function GetFilterChatRoomsUserIndex(ByVal str As String) As Integer
        Try
            Dim row = (From r As DataGridViewRow In dgvFilterUsers.Rows.Cast(Of DataGridViewRow)()
                       Where r.Cells(0).Value IsNot Nothing AndAlso r.Cells(0).Value.ToString.Contains(str)).FirstOrDefault()
            If (row IsNot Nothing) Then
                Return row.Index
            End If

            Return -1
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


End Class
