' Handles the user-list context menu and the helpers that work out which user, group or chat room
' a menu action applies to. Two grids share the work, dgvUsers and dgvFilterUsers, and most
' methods read from whichever one is visible. Before reading, they re-mark the row saved in
' SelIndex, because the grids can change between the right-click and the click on a menu item.
' GroupChat decides between a custom group chat, reopening a recent-tab room, and a new room from
' CreateRoomKey. After opening the room it invites either the ctrl-selected rows in
' _ctrlSelectedUsers or the members of the selected group. The sort and favourite items save their
' options and then re-sort the grid, and DragFiletoUserlist sends a dropped file through a chat
' window.
Imports System.Data
Imports OM.User
Imports OM.Common
Imports System.Web
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.server
Imports OM.File
Imports System.IO
Imports System.Web.Script.Serialization
Imports OM

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads column 0 of the current row of the visible grid after re-marking the SelIndex row as
    ''' selected. Any exception is logged, and the function then returns whatever key held, which is
    ''' Nothing if the failure came before the assignment.
    ''' </summary>
    Private Function GetSelectedGroupKey() As String
        Dim key As String
        Try
            If dgvFilterUsers.Visible Then
                'Selindex is used because selcetion can change in the time opening a tab
                If SelIndex <> -1 Then
                    dgvFilterUsers(0, SelIndex).Selected = True
                End If
                ' The cell value is an Object, and VB converts it to String implicitly on
                ' assignment.
                key = dgvFilterUsers(0, dgvFilterUsers.CurrentRow.Index).Value
            Else
                If SelIndex <> -1 Then
                    dgvUsers(0, SelIndex).Selected = True
                End If
                key = dgvUsers(0, dgvUsers.CurrentRow.Index).Value
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return key
    End Function

    ''' <summary>
    ''' Invites people into an already opened group chat according to the selected group row. The
    ''' filter grid takes the group from its current row, and the main grid takes it from
    ''' _fromIndex. "Online Users" is a special group that means everyone not offline; any other
    ''' name is handed whole to InviteGroup.
    ''' </summary>
    Private Sub InviteSelectedGroups(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs)
        Try
            Dim grpname As String
            If dgvFilterUsers.Visible Then
                grpname = DirectCast(dgvFilterUsers(0, dgvFilterUsers.CurrentRow.Index), TextAndImageCell).GroupName
            Else
                grpname = DirectCast(dgvUsers(0, _fromIndex), TextAndImageCell).GroupName
            End If
            Dim listuser As List(Of UserInfo) = UserServices.GetUserList
            Dim above_1_9_25 As Boolean = Is_Above_1_9_25_Server()
            Dim str_builder As New Text.StringBuilder
            ' Users are skipped if they are the signed-in user, online by mobile while
            ' DISPLAY_MOBILE_STATUS_ONLINE is False, or hidden according to CheckHideUser.
            If grpname.Equals("Online Users") Then
                listuser = listuser.Where(Function(u) u.UserStatus <> UserStatus.Offline).ToList
                For Each item As UserInfo In listuser
                    If (Not item.UserId.Equals(ExClient.Client.UserId)) AndAlso item.UserStatus <> UserStatus.Offline Then
                        If DISPLAY_MOBILE_STATUS_ONLINE = False AndAlso item.UserStatus = UserStatus.OnlineMobile Then Continue For
                        If CheckHideUser(item.UserId, item.Groupname) = False Then
                            ' When Is_Above_1_9_25_Server is True, invites are batched into one
                            ' request as "Name||Key;" entries. For example, users A (key k1) and B
                            ' (key k2) give "A||k1;B||k2;". Otherwise each user is invited one
                            ' call at a time.
                            If above_1_9_25 Then
                                str_builder.AppendFormat("{0}||{1};", item.Name, item.Key)
                            Else
                                Call InviteUser(cMaster, xArg, item.JKey, True)
                            End If
                        End If
                    End If
                Next
            Else
                InviteGroup(cMaster, xArg, grpname)
                ' Returns here so the batch send below only ever runs for the "Online Users" case.
                Exit Sub
            End If
            ' The length check keeps an empty batch from being sent. It also guards the Remove
            ' call, which would throw on an empty builder because it would start at index -1.
            If above_1_9_25 AndAlso str_builder.Length > 0 Then
                ' Drops the trailing separator, so "A||k1;B||k2;" becomes "A||k1;B||k2".
                str_builder.Remove(str_builder.Length - 1, 1)
                ' The room JID is built from the chat's key plus the signed-in user's key.
                Actions.SendInviteGroupChatUsersToServer(CreateJID(xArg.Key, ExClient.Client.UserKey), str_builder.ToString)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Invites every ctrl-selected row into the given chat. The keys of _ctrlSelectedUsers are grid
    ''' row indexes, read as text and converted to Integer, and they are looked up in the visible
    ''' grid.
    ''' </summary>
    Private Function InviteSelectedUsers(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs) As String
        Try
            Dim grid As DataGridView
            If dgvUsers.Visible Then
                grid = dgvUsers
            Else
                grid = dgvFilterUsers
            End If
            For Each key As Object In _ctrlSelectedUsers.Keys
                Dim userid As Integer = DirectCast(grid(0, CInt(key.ToString())), TextAndImageCell).UserId
                ' A UserId of 0 means the row has no user behind it, as with a group header, so it
                ' is skipped.
                If userid <> 0 Then
                    Dim cUser As LUser = UserCollection.GetUser(userid)
                    If cUser IsNot Nothing Then
                        ' The signed-in user never invites themself, and hidden users are passed
                        ' over as in the other invite paths.
                        If cUser.UserId.Equals(ExClient.Client.UserId) Then Continue For
                        'CODE FOR HIDE USERS
                        If Actions.CheckHideUser(cUser.UserId, cUser.Groupname) Then Continue For
                        InviteUser(cMaster, xArg, cUser.JKey)
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Works like GetSelectedGroupKey but returns the cell's Jid Key. Exceptions are dropped
    ''' without logging, so a failure returns Nothing. GroupChat treats a Nothing result as a cue to
    ''' invite the selected group instead of a single user.
    ''' </summary>
    Public Function GetSelectedUserKey() As Jid
        Dim key As Jid
        Try
            If dgvFilterUsers.Visible Then
                'Selindex is used because selcetion can change in the time opening a tab
                If SelIndex <> -1 Then
                    dgvFilterUsers(0, SelIndex).Selected = True
                End If
                key = DirectCast(dgvFilterUsers(0, dgvFilterUsers.CurrentRow.Index), TextAndImageCell).Key
            Else
                If SelIndex <> -1 Then
                    dgvUsers(0, SelIndex).Selected = True
                End If
                key = DirectCast(dgvUsers(0, dgvUsers.CurrentRow.Index), TextAndImageCell).Key
            End If
        Catch ex As Exception
        End Try
        Return key
    End Function

    ''' <summary>
    ''' Removes only the columns of dgvUsers. The backing tables are left as they are.
    ''' </summary>
    Sub Cleargridcolumn()
        Try
            Me.dgvUsers.Columns.Clear()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the user count and empties both the visible and the hidden user tables before
    ''' dropping the grid columns. Invalidate then forces a repaint of the emptied grid.
    ''' </summary>
    Sub ClearUsers()
        Try
            userscounttotal = 0
            userstable.Clear()
            Hideuserstable.Clear()
            Me.dgvUsers.Columns.Clear()
            Me.dgvUsers.Invalidate()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the default instance of the log form, restores it if it is minimized, and brings it to
    ''' the front.
    ''' </summary>
    Private Sub mnuViewLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewLog.Click
        frmViewLog.Show()
        If frmViewLog.WindowState = FormWindowState.Minimized Then
            frmViewLog.WindowState = FormWindowState.Normal
        End If
        frmViewLog.BringToFront()
    End Sub

    ''' <summary>
    ''' EndTimer runs outside the Try, so an exception there is not caught here. CLOSETAB_CANCEL is
    ''' set to True for the duration of Signoff and set back afterwards. The user id is saved in
    ''' loginuserid before the client connection is closed, which is the last step.
    ''' </summary>
    Private Sub mnuSignout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSignout.Click
        frmMain.EndTimer()
        Try
            CALLREQUEST = False
            CALLREQUEST_KEY = ""
            frmMain.lblUsername.Text = ""
            CLOSETAB_CANCEL = True

            mnuSortName.Checked = False
            mnuSortGroups.Checked = False

            frmMain.mnuStatusT.Visible = False
            frmMain.mnuViewLog.Visible = False

            frmMain.DeSelectMenuStatus()
            frmMain.loginuserid = ExClient.Client.UserId
            frmMain.lblServer.Tag = "S"
            frmMain.ClearPassw()
            frmMain.Signoff()
            CLOSETAB_CANCEL = False
            ExClient.Client.Close()
        Catch ex As Exception
            LogData("mnuSignout_Click", ex)
        End Try
    End Sub

    ''' <summary>
    ''' When the context menu closes, the highlight goes back to the row it was opened on: the mrow
    ''' flag is cleared and the cell is selected again.
    ''' </summary>
    Private Sub mnuUser_Closed(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripDropDownClosedEventArgs) Handles mnuUser.Closed
        If SelIndex <> -1 Then
            Try

                ' Sets _selrow before any grid work, so it is set even if one of the exits below
                ' is taken.
                _selrow = True
                If dgvUsers.Visible Then
                    ' These bounds checks cover rows removed while the menu was open; without them
                    ' the indexer would throw.
                    If dgvUsers.Rows.Count = 0 Then Exit Sub
                    If SelIndex >= dgvUsers.Rows.Count Then Exit Sub
                    CType(dgvUsers(0, SelIndex), TextAndImageCell).mrow = False
                    dgvUsers(0, SelIndex).Selected = True
                    ' The main grid repaints just this one cell, while the filter grid below
                    ' refreshes as a whole.
                    dgvUsers.UpdateCellValue(0, SelIndex)
                Else
                    If dgvFilterUsers.Rows.Count = 0 Then Exit Sub
                    If SelIndex >= dgvFilterUsers.Rows.Count Then Exit Sub
                    CType(dgvFilterUsers(0, SelIndex), TextAndImageCell).mrow = False
                    dgvFilterUsers(0, SelIndex).Selected = True
                    dgvFilterUsers.Refresh()
                End If

            Catch ex As Exception
                LogData(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Announcement windows are stored under "A" plus the key. For key "42", the lookup is "A42",
    ''' and a newly opened screen selects the row "42/Announce". An existing window is brought
    ''' forward instead of being opened a second time.
    ''' </summary>
    Private Sub OpenAnnouncementInRecentTab(ByVal keyy As String)
        Try
            If Util.AnnouncementForms.ContainsKey(String.Format("A{0}", keyy)) = False Then
                Dim objplugin As PluginInfo = frmMain.GetPluginInfo("OM.Mail.frmAddMail")
                frmMain.ShowDetailScreen(objplugin, "", keyy, keyy)
                ChangeUserSelection(keyy & "/Announce", False)
            Else
                SetActiveChatWindow(String.Format("A{0}", keyy), False)
            End If


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the mail plugin in mode "M" for the selected group. When no key is found, nothing
    ''' happens. Any search filter is closed first, and exceptions are ignored without logging.
    ''' </summary>
    Private Sub mnuGroupMail_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuGroupMail.Click
        Try
            Dim objplugin As PluginInfo = frmMain.GetPluginInfo("OM.Mail.frmAddMail")

            Dim key As String = GetSelectedGroupMailKey()
            If key Is Nothing Then Exit Sub
            If dgvFilterUsers.Visible Then
                frmMain.HideSearch(False, True, False, False)
                HideFilterUsers()
            End If
            If objplugin IsNot Nothing Then
                frmMain.ShowDetailScreen(objplugin, key.ToString, "M")
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same flow as group mail but in mode "A". The key is kept in the field _selU, not in a local
    ''' variable.
    ''' </summary>
    Private Sub mnuGroupAnnouncement_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuGroupAnnouncement.Click
        Try
            Dim objplugin As PluginInfo = frmMain.GetPluginInfo("OM.Mail.frmAddMail")

            _selU = GetSelectedGroupMailKey()
            If _selU Is Nothing Then Exit Sub
            If dgvFilterUsers.Visible Then
                frmMain.HideSearch(False, True, False, False)
                HideFilterUsers()
            End If

            If objplugin IsNot Nothing Then
                frmMain.ShowDetailScreen(objplugin, _selU.ToString, "A")
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub mnuOpenReceivedFolder_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuOpenReceivedFolder.Click
        OpenReceivedFolder()
    End Sub

    ''' <summary>
    ''' Sends the clipboard text using whichever grid is visible.
    ''' </summary>
    Private Sub mnuSendClipboardText_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSendClipboardText.Click
        Try
            If dgvUsers.Visible Then
                SendClipBoardText(dgvUsers)
            Else
                SendClipBoardText(dgvFilterUsers)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuUserProperties_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuUserProperties.Click
        ShowProperties()
    End Sub

    ''' <summary>
    ''' Adds or removes the row's user from the status-change alert list, depending on the item's
    ''' Checked state at click time.
    ''' </summary>
    Private Sub mnuAlertOnStatusChange_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuAlertOnStatusChange.Click
        Try
            Dim grid As DataGridView
            If dgvUsers.Visible Then
                grid = dgvUsers
            Else
                grid = dgvFilterUsers
            End If

            If SelIndex <> -1 Then
                'Selindex is used because selcetion can change due to recentusers update in treads
                grid(0, SelIndex).Selected = True
            End If

            ' The user id comes from the current cell's row after SelIndex has been re-marked.
            Dim userid As Long = CType(grid(0, grid.CurrentCell.RowIndex), TextAndImageCell).UserId
            If mnuAlertOnStatusChange.Checked Then
                AlertUserStatusChange.AddUser(userid)
            Else
                AlertUserStatusChange.RemoveUser(userid)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub mnuSortGender_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSortGender.Click
        'GENDER SORT OPTION

    End Sub

    ''' <summary>
    ''' Stores the sort type both in SORT_VIEW and in the saved sort options. It keeps the two menu
    ''' checks mutually exclusive and then re-sorts the list.
    ''' </summary>
    Private Sub mnuSortName_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSortName.Click
        Try
            SORT_VIEW = SortType.Name
            Dim sortopt As New SortOptions
            sortopt.sorttype = SortType.Name
            SetSortOptions(sortopt)
            mnuSortName.Checked = True
            mnuSortGroups.Checked = False
            SortUsersList()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The mirror of mnuSortName_Click, for group ordering.
    ''' </summary>
    Private Sub mnuSortGroups_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSortGroups.Click
        Try
            SORT_VIEW = SortType.Groups
            Dim sortopt As New SortOptions
            sortopt.sorttype = SortType.Groups
            SetSortOptions(sortopt)
            mnuSortName.Checked = False
            mnuSortGroups.Checked = True
            SortUsersList()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the group of the SelIndex row in the favourites list and re-sorts the grid. It then
    ''' scrolls to that group's row and saves the whole favourites list. Only dgvUsers is used here,
    ''' and the bounds check guards against a stale SelIndex.
    ''' </summary>
    Private Sub mnuFavouriteGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFavoriteGroup.Click
        Try
            If SelIndex <> -1 AndAlso SelIndex < dgvUsers.Rows.Count Then
                Dim gname As String = CType(dgvUsers(0, SelIndex), TextAndImageCell).GroupName
                If FavouriteHelper.CheckFavouriteGroupsExists(gname) = True Then
                    FavouriteHelper.RemoveFavouriteGroups(gname)
                Else
                    FavouriteHelper.AddFavouriteGroups(gname)
                End If
                SortGrid()
                dgvUsers.Refresh()
                ' The grid has been re-sorted, so the group's row is found again by name instead
                ' of by the old index.
                Dim row As DataGridViewRow = GetDataGridViewRow(gname)
                If row IsNot Nothing Then
                    ' The scroll only happens for a row index above 0 and within the userstable
                    ' count. For example, row 5 with 10 table rows scrolls to row 5, while row 0
                    ' leaves the scroll position unchanged.
                    If row.Index > 0 AndAlso userstable.Rows.Count >= row.Index Then dgvUsers.FirstDisplayedScrollingRowIndex = row.Index
                End If
                Dim fv As New FavouriteGroups
                fv.bge = FavouriteHelper.GetFavouriteGroups
                ' The full current list is saved each time, not just the one change.
                SetFavouriteGroups(fv)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuSetttings_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSetttings.Click
        Try
            frmMain.ShowSettingsForm("", False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a new room with no first participant, then invites each member of the named group one
    ''' by one, skipping the signed-in user and hidden users.
    ''' </summary>
    Private Sub SearchGroupChat(ByVal groupname As String)
        Try
            Dim recid As Jid = CreateRoomKey()
            'MODIFIED: For Plugin compartiblity
            Dim cMaster As ChatMaster = ICHAT_TABS.OpenGroupChat(recid, Nothing, True, False, True, False, "", False, "", "", "")
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(cMaster, recid.Bare)
            Dim listuser As List(Of UserInfo) = UserServices.GetUserList
            For Each item As UserInfo In listuser
                If OFFLINEUSER_SEPARATEGROUP = False OrElse OFFLINEUSER_SEPARATEGROUP = True Then
                    If item.Groupname = groupname Then
                        If item.UserId.Equals(ExClient.Client.UserId) Then Continue For
                        If CheckHideUser(item.UserId, item.Groupname) = False Then
                            InviteUser(cMaster, xArg, item.JKey, True)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Starts a group chat from the context menu. The checks run in this order: custom group rows,
    ''' then recent-tab group chat rows, then a new room. In the new-room case the invites come from
    ''' the ctrl multi-selection, the single selected user, or the selected group.
    ''' </summary>
    Private Sub GroupChat()
        Try
            Dim cus_grd As DataGridView = GetDataGridVisible()
            _ctrlkeyheld = False
            ' SelIndex is only re-marked when there is no ctrl multi-selection, so that selection
            ' stays as it is.
            If SelIndex <> -1 AndAlso _ctrlSelectedUsers.Count = 0 Then
                cus_grd(0, SelIndex).Selected = True
            End If
            ' In the favourites view, a row with a CustomGroupId tagged "G" or "CG" opens that
            ' custom group. Outside the favourites view, only "CG" rows do. These checks use
            ' _fromIndex, not SelIndex.
            If SHOW_FAVOURITE_USERS AndAlso Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED Then
                If Not CType(cus_grd(0, _fromIndex), TextAndImageCell).CustomGroupId.Equals("") AndAlso (CType(cus_grd(0, _fromIndex), TextAndImageCell).Tag = "G" OrElse CType(cus_grd(0, _fromIndex), TextAndImageCell).Tag = "CG") Then
                    CustomGroupChat(CInt(CType(cus_grd(0, _fromIndex), TextAndImageCell).CustomGroupId))
                    If dgvFilterUsers.Visible Then
                        HideFilterUsers()
                    End If
                    Exit Sub
                End If

            ElseIf Not CType(cus_grd(0, _fromIndex), TextAndImageCell).CustomGroupId.Equals("") AndAlso CType(cus_grd(0, _fromIndex), TextAndImageCell).Tag = "CG" Then
                'IF ALL USER TAB IS SELECTED, OPEN CUSTOM ONLY IF THE ITEM IS CUSTOM
                CustomGroupChat(CInt(CType(cus_grd(0, _fromIndex), TextAndImageCell).CustomGroupId))
                If dgvFilterUsers.Visible Then
                    HideFilterUsers()
                End If
                Exit Sub
            End If
            ' The room key is created here, but it goes unused if the recent-tab branch below
            ' exits.
            Dim recid As Jid = CreateRoomKey()

            ' A "GC" row in the recent tab stands for an existing group chat, so that chat is
            ' reopened instead of a new room being made.
            If RECENT_TAB_SELECTED AndAlso dgvFilterUsers.Visible = False AndAlso CType(dgvUsers(0, dgvUsers.CurrentCell.RowIndex), TextAndImageCell).Tag = "GC" Then
                OpenGroupChatforRecentTab()
                Exit Sub
            End If

            Dim selU As Jid = Nothing
            ' A single user key is read only when nothing is ctrl-selected. It becomes the room's
            ' first participant in OpenGroupChat.
            If _ctrlSelectedUsers.Count = 0 Then
                selU = GetSelectedUserKey()
            End If


            ' The search and filter view is closed before the chat opens.
            If dgvFilterUsers.Visible Then
                frmMain.HideSearch(False, True, False, False)
                HideFilterUsers()
            End If
            'MODIFIED: For Plugin compartiblity
            Dim cMaster As ChatMaster = ICHAT_TABS.OpenGroupChat(recid, selU, True, False, True, False, "", False, "", "", "")
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(cMaster, recid.Bare)

            ' In the recent tab, the new room is added to the grid and selected there.
            If RECENT_TAB_SELECTED Then
                AddOpenChatwindowToRecentGrid(recid.Bare, False, False, False, False)
                ChangeUserSelection(recid.Bare, False)
            End If
            If _ctrlSelectedUsers.Count > 0 Then
                'FOR MULTIPLE GROUP CHAT
                InviteSelectedUsers(cMaster, xArg)
                ' The multi-selection is cleared only after the invites, because
                ' InviteSelectedUsers reads its row indexes.
                ClearSelectedUsers()
            Else
                If selU Is Nothing Then
                    InviteSelectedGroups(cMaster, xArg)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuGroupChat_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuGroupChat.Click
        GroupChat()
    End Sub

    ''' <summary>
    ''' Clears the mrow highlight from each ctrl-selected row index and repaints those cells. It
    ''' then resets the ctrl state so the next action starts with no multi-selection.
    ''' </summary>
    Sub ClearSelectedUsers()
        Try
            If _ctrlSelectedUsers.Count > 0 Then
                Dim cus_grd As DataGridView = GetDataGridVisible()
                For Each key As Object In _ctrlSelectedUsers.Keys
                    CType(cus_grd(0, CInt(key.ToString())), TextAndImageCell).mrow = False
                    cus_grd.UpdateCellValue(0, CInt(key.ToString))
                Next

                _ctrlkeyheld = False
                _ctrlSelectedUsers.Clear()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reopens the group chat stored in the current recent-tab row's chatroomid. PluginServices
    ''' decides whether it is a plugin chat, and sending is turned off on the reopened chat.
    ''' DoEvents lets pending UI messages run before returning.
    ''' </summary>
    Private Sub OpenGroupChatforRecentTab(Optional ByVal isExistingGroupChat As Boolean = False)
        Try
            If SelIndex <> -1 Then
                dgvUsers(0, SelIndex).Selected = True
            End If
            ' With no current cell there is no row to read, so the method stops here.
            If dgvUsers.CurrentCell Is Nothing Then Exit Sub
            Dim tt As TextAndImageCell = CType(dgvUsers(0, dgvUsers.CurrentCell.RowIndex), TextAndImageCell)

            If tt Is Nothing Then Exit Sub
            Dim key As New Jid(tt.chatroomid)
            'MODIFIED: For Plugin compartiblity
            Dim isPluginGroupChat As Boolean = PluginServices.IsPluginGroupChat(tt.chatroomid)
            Dim cMaster As ChatMaster = ICHAT_TABS.OpenGroupChat(key, Nothing, True, True, True, False, "", isPluginGroupChat, "", "", "")
            ICHAT_TABS.GroupChatDisableSend(cMaster, ICHAT_TABS.GetExtendsArg(cMaster, key.Bare))
            Application.DoEvents()

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The single-click variant takes the row index directly and always passes False for the plugin
    ''' flag. It also differs from the double-click path in the third OpenGroupChat argument, and it
    ''' clears the grid selection afterwards.
    ''' </summary>
    Private Sub OpenGroupChatforRecentTabonSingleClick(ByVal rowindexx As Integer)
        Try
            Dim tt As TextAndImageCell = CType(dgvUsers(0, rowindexx), TextAndImageCell)

            If tt Is Nothing Then Exit Sub
            Dim key As New Jid(tt.chatroomid)
            'MODIFIED: For Plugin compartiblity
            Dim cMaster As ChatMaster = ICHAT_TABS.OpenGroupChat(key, Nothing, False, True, True, False, "", False, "", "", "")
            ICHAT_TABS.GroupChatDisableSend(cMaster, ICHAT_TABS.GetExtendsArg(cMaster, key.Bare))

            dgvUsers.ClearSelection()

            Application.DoEvents()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Opens a one-to-one chat with the row on the visible grid. The filter view is closed only
    ''' after the chat is shown, and exceptions are ignored.
    ''' </summary>
    Private Sub mnuChat_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuChat.Click
        Try
            If dgvFilterUsers.Visible Then
                ShowChat(dgvFilterUsers, -1)
                HideFilterUsers()
            Else
                ShowChat(dgvUsers, -1)
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub mnuSsettings_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSsettings.Click
        Try
            frmMain.ShowSettingsForm("", False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#Region "file send methods"

    ''' <summary>
    ''' Sends a file dropped on a user row unless FILE_BLOCK is set. Both branches first put the
    ''' file name and the signed-in display name into the recent-tab row. Then either a new chat
    ''' window is opened or the existing one is used, and a FileTransfer aimed at the user's JKey is
    ''' built and handed to a FileWorker.
    ''' </summary>
    Private Sub DragFiletoUserlist(ByVal toUser As LUser, ByVal fpath As String)
        Try
            If FILE_BLOCK Then Exit Sub
            Dim cMaster As frmChat
            Dim xArg As ExtendsChatArgs
            If Not ICHAT_TABS.IsChatFormExsits(toUser.Key) Then
                ChangeRecentTabUserGrid(toUser.Key, False, Path.GetFileName(fpath), False, False, True, False, ExClient.Client.Displayname, False, "", False, "", False, False, Nothing)
                cMaster = CType(ICHAT_TABS.OpenChatWindow(toUser, Nothing, True, False, False, True, False, False, False), Global.TortaTro.frmChat)
                xArg = ICHAT_TABS.GetExtendsArg(cMaster, toUser.Key)
                Dim ft As New FileTransfer
                ' In a newly opened window the secure-chat argument is passed as False.
                ft.Init(toUser.JKey, fpath, "", False, "", False, "", "", 1, "", False, "", False, "", "", "", "", False, False, False, False, False, False, False, False, #1/1/1900#, "", "", "", False, "", False, False)
                Dim objfworker As New FileWorker(cMaster, xArg, ft, "", False, #1/1/1900#)
            Else
                ChangeRecentTabUserGrid(toUser.Key, False, Path.GetFileName(fpath), False, False, True, False, ExClient.Client.Displayname, False, "", False, "", False, False, Nothing)
                cMaster = CType(ICHAT_TABS.GetChatForm(toUser.Key), Global.TortaTro.frmChat)
                xArg = ICHAT_TABS.GetExtendsArg(cMaster, toUser.Key)
                Dim ft As New FileTransfer
                ' An existing window passes its own secure-chat state, taken from IsSecureChat, to
                ' the transfer.
                ft.Init(toUser.JKey, fpath, "", False, "", False, "", "", 1, "", False, "", False, "", "", "", "", False, cMaster.IsSecureChat(xArg), False, False, False, False, False, False, #1/1/1900#, "", "", "", False, "", False, False)
                Dim objfworker As New FileWorker(cMaster, xArg, ft, "", False, #1/1/1900#)
                ' Only the existing-window branch activates the window explicitly, bringing that
                ' chat forward.
                SetActiveChatWindow(toUser.Key, False)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
