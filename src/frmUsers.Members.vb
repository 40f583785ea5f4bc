' frmUsers members that the rest of the program calls: tab switching (All/My/Recent), recent list rows,
' row lookup and refresh in the bound "cellgrid" table, selection highlight, photos and cell painting helpers.
Imports System.IO
Imports OM.Common
Imports OM.Common.Func
Imports OM.User
Imports OM.OMDB.DTO

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Colour of the label of the tab on screen. SetTabLabelColors gives the other labels
    ''' _tabColor, except that Recent turns orange while chats with new messages are waiting.
    ''' </summary>
    Private ReadOnly _selectedTabColor As Color = Color.FromArgb(3, 50, 204)
    Private ReadOnly _tabColor As Color = Color.Gray

#Region "Grid rows"

    ''' <summary>
    ''' While a search is showing, the results grid is the one on screen, so callers that act on the
    ''' visible list get dgvFilterUsers instead of dgvUsers.
    ''' </summary>
    Public Function GetDataGridVisible() As DataGridView
        If dgvFilterUsers.Visible Then Return dgvFilterUsers
        Return dgvUsers
    End Function

    ''' <summary>
    ''' A null table, an empty key or a table without columns gives Nothing, the same as a key that
    ''' is not found. Rows in the Deleted state are skipped, and the first match in table order
    ''' wins, so a key carried by several rows always resolves to the earliest one.
    ''' </summary>
    Private Function FindTableRow(ByVal table As DataTable, ByVal key As String) As DataRow
        If table Is Nothing OrElse String.IsNullOrEmpty(key) OrElse table.Columns.Count = 0 Then Return Nothing
        ' The key and the form travel into the Where lambda through this object; RowContainsKey
        ' decides what counts as a match for every caller of FindTableRow.
        Dim c As New CellKeyClosure With {.Key = key, .Form = Me}
        Return table.AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso c.RowContainsKey(r)).FirstOrDefault()
    End Function

    ' Grid row i shows userstable's row i (dgvusers_CellValueNeeded), even before the grid is rebound to it.
    Public Function GetDataGridViewRow(ByVal key As String) As DataGridViewRow
        ' The result is found by position: the key's index in userstable is taken as the grid row
        ' index. For example, with 10 table rows and 8 grid rows, a key at table index 9 gives
        ' Nothing until ChangeGridRowCount has grown the grid.
        Try
            Dim table As DataTable = userstable
            Dim row As DataRow = FindTableRow(table, key)
            If row Is Nothing Then Return Nothing
            Dim index As Integer = table.Rows.IndexOf(row)
            ' An index past the grid's current row count means the grid has not caught up with the
            ' table yet; Nothing is returned rather than a wrong row.
            If index < 0 OrElse index >= dgvUsers.Rows.Count Then Return Nothing
            Return dgvUsers.Rows(index)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' From a background thread the call is queued with BeginInvoke and returns at once, so the
    ''' repaint happens later on the UI thread and the caller cannot rely on it having run.
    ''' </summary>
    Public Sub UpdateCellValue(ByVal key As String)
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New MethodInvoker(Sub() UpdateCellValue(key)))
                Return
            End If
            ' An add that skipped its refresh (changegrid) leaves the grid's row count behind userstable's.
            If dgvUsers.RowCount <> userstable.Rows.Count Then ChangeGridRowCount()
            ' The row count is synced before the lookup, because GetDataGridViewRow rejects any
            ' index the grid does not have yet.
            Dim row As DataGridViewRow = GetDataGridViewRow(key)
            If row Is Nothing Then Return
            ' Asking the grid to update column 0 makes it fetch the value again through
            ' dgvusers_CellValueNeeded, which refills the cell's image, tag and message fields
            ' from userstable and RecentCollection; InvalidateRow then forces the repaint.
            dgvUsers.UpdateCellValue(0, row.Index)
            dgvUsers.InvalidateRow(row.Index)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ' Replaces the packed row of the entry with that key, in the shown or the hidden table.
    Private Function ReplaceTableRow(ByVal oldKey As String, ByVal newValue As String, ByVal userRowsOnly As Boolean) As Boolean
        ' userstable is searched before Hideuserstable, and the loop ends at the first table
        ' holding a match, so at most one row in one table is rewritten. True means a row was
        ' found, even when its value was left unchanged.
        For Each table As DataTable In {userstable, Hideuserstable}
            Dim row As DataRow
            ' With userRowsOnly, UserCellKeyClosure.IsUserRowFirst picks the row; otherwise the
            ' general key match of FindTableRow is used.
            If userRowsOnly Then
                Dim c As New UserCellKeyClosure With {.Key = oldKey, .Form = Me}
                row = table.AsEnumerable().Where(Function(r) c.IsUserRowFirst(r)).FirstOrDefault()
            Else
                row = FindTableRow(table, oldKey)
            End If
            If row Is Nothing Then Continue For
            ' The packed string is the primary key (a sorted copy of the table may have lost it), so an
            ' identical row elsewhere means nothing to change.
            If table.PrimaryKey.Length = 0 Then table.PrimaryKey = New DataColumn() {table.Columns("cellgrid")}
            ' Rows.Contains looks the packed string up by primary key. If newValue equals the
            ' row's current value, or another row already holds it, nothing is written.
            If Not table.Rows.Contains(newValue) Then row("cellgrid") = newValue
            ' AcceptChanges commits the edit so the row does not stay Modified; ChangeGridRowCount
            ' then brings the grid back in line with the table.
            table.AcceptChanges()
            ChangeGridRowCount()
            Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Matches the key in any kind of row. Errors are logged and the True/False result of
    ''' ReplaceTableRow is dropped.
    ''' </summary>
    Private Sub ChangeUserTable(ByVal key As String, ByVal newValue As String)
        Try
            ReplaceTableRow(key, newValue, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same as ChangeUserTable, but only a row chosen by the user-row match can be rewritten, so a
    ''' header or room row with the same key is left alone.
    ''' </summary>
    Private Sub ChangeUserKeyTable(ByVal oldKey As String, ByVal newValue As String)
        Try
            ReplaceTableRow(oldKey, newValue, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ' Removes every row that carries the key from both tables.
    Private Function RemoveRowsByKey(ByVal key As String) As Boolean
        ' Unlike ReplaceTableRow, both tables are always scanned and every matching row goes, not
        ' only the first.
        Dim removed As Boolean = False
        For Each table As DataTable In {userstable, Hideuserstable}
            Dim c As New CellKeyClosure With {.Key = key, .Form = Me}
            ' The matches are copied to an array first, so removing rows does not change the
            ' collection that is being enumerated.
            Dim rows As DataRow() = table.AsEnumerable().Where(Function(r) c.RowContainsKey(r)).ToArray()
            For Each r As DataRow In rows
                table.Rows.Remove(r)
                removed = True
            Next
            ' AcceptChanges runs on each table even when nothing was removed from it.
            table.AcceptChanges()
        Next
        ' The grid row count is only resynced when at least one row actually went.
        If removed Then ChangeGridRowCount()
        Return removed
    End Function

    ''' <summary>
    ''' A field of a row of userstable, read from its packed "cellgrid" (see JoinValuesOfDataTable):
    ''' type, cellKey, groupName, customgroupname; UserStatus is the group a member row is listed under;
    ''' OnlineStatus is 0 online / 100 offline, plus 500 in the Favorites group; UserType is 5 for a
    ''' chat room, 1 for other member rows. Header rows (G, O, C, CG) have an empty group, status -1, type 0.
    ''' </summary>
    Public Function CellField(ByVal row As DataRow, ByVal name As String) As String
        ' The field lambda returns an empty string for an index past the end, so a short packed
        ' string gives empty fields instead of throwing. For OnlineStatus, an "OU" row whose field
        ' 6 is "Favorites" gives 100 + 500 = "600", while a "U" row elsewhere gives "0". Any other
        ' field name throws ArgumentException.
        Dim f() As String = Split(CStr(row("cellgrid")), TXTSEPARATOR)
        Dim field As Func(Of Integer, String) = Function(i) If(i < f.Length, f(i), String.Empty)
        Dim header As Boolean = {"G", "O", "C", "CG"}.Contains(field(1))
        Select Case name
            Case "type" : Return field(1)
            Case "cellKey" : Return field(3)
            Case "groupName" : Return field(4)
            Case "customgroupname" : Return If(header, String.Empty, field(6))
            Case "UserStatus" : Return If(header, String.Empty, field(4))
            Case "OnlineStatus"
                If header Then Return "-1"
                Return CStr(If(field(1) = "OU", 100, 0) + If(field(6).Trim() = "Favorites", 500, 0))
            Case "UserType" : Return If(header, "0", If(field(1) = "CU", "5", "1"))
        End Select
        Throw New ArgumentException("No such field of the user table: " & name)
    End Function

    ' The rows in the comparer's order of their packed strings, as a new table of the same columns.
    Private Shared Function SortedTable(ByVal table As DataTable, ByVal comparer As IComparer(Of String)) As DataTable
        ' Clone copies the columns but no rows. ImportRow then adds the rows in comparer order of
        ' their "cellgrid" strings; OrderBy is stable, so equal strings keep their original order.
        ' The source table is not changed.
        Dim sorted As DataTable = table.Clone()
        For Each r As DataRow In table.AsEnumerable().OrderBy(Function(row) row.Field(Of String)("cellgrid"), comparer).ToArray()
            sorted.ImportRow(r)
        Next
        Return sorted
    End Function

    ' Same as the two-argument form for an online user, such as the signed-in user's own row.
    Private Function IncreaseGroupCount(ByVal group As String) As Boolean
        ' Counts the user as online, so only UsersListCount of a known group goes up.
        Return IncreaseGroupCount(group, True)
    End Function

#End Region

#Region "Selection"

    ''' <summary>
    ''' Marks the row of the chat with that key as the active one (drawn highlighted), or selects the
    ''' header row of a group when isGroup is set.
    ''' </summary>
    Public Sub ChangeUserSelection(ByVal key As String, ByVal isGroup As Boolean)
        ' Both forms are marshalled to the UI thread. An empty key or an empty grid changes
        ' nothing, not even the old highlight.
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New MethodInvoker(Sub() ChangeUserSelection(key, isGroup)))
                Return
            End If
            If String.IsNullOrEmpty(key) OrElse dgvUsers.Rows.Count = 0 Then Return
            Dim row As DataGridViewRow = GetDataGridViewRow(key)
            ' The group form only moves the grid's own selection; Selrowkey and ActiveChat are
            ' left unchanged.
            If isGroup Then
                If row Is Nothing Then Return
                dgvUsers.ClearSelection()
                dgvUsers(0, row.Index).Selected = True
                Return
            End If
            ' The old highlight is cleared before the new row is looked up. A key with no row
            ' therefore leaves no row marked, while ActiveChat keeps its previous value.
            ClearActiveRowHighlight()
            If row Is Nothing Then Return
            Dim cell As TextAndImageCell = TryCast(dgvUsers(0, row.Index), TextAndImageCell)
            If cell Is Nothing Then Return
            ' dblclickrow is the per-cell flag for the active row. Selrowkey records which row
            ' ClearActiveRowHighlight must reset next time, and ActiveChat records the chat
            ' itself.
            cell.dblclickrow = True
            Selrowkey = key
            ActiveChat = key
            dgvUsers.InvalidateRow(row.Index)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ClearActiveRowHighlight()
        ' Selrowkey is emptied before the cell is touched, so a key whose row has since
        ' disappeared is still forgotten.
        If String.IsNullOrEmpty(Selrowkey) Then Return
        Dim oldRow As DataGridViewRow = GetDataGridViewRow(Selrowkey)
        Selrowkey = ""
        If oldRow Is Nothing Then Return
        Dim oldCell As TextAndImageCell = TryCast(dgvUsers(0, oldRow.Index), TextAndImageCell)
        If oldCell IsNot Nothing Then oldCell.dblclickrow = False
        dgvUsers.InvalidateRow(oldRow.Index)
    End Sub

    ''' <summary>
    ''' Clears all three marks: the drawn highlight, ActiveChat and the grid's own selection.
    ''' </summary>
    Public Sub ClearSelectedUser()
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New MethodInvoker(AddressOf ClearSelectedUser))
                Return
            End If
            ClearActiveRowHighlight()
            ActiveChat = String.Empty
            dgvUsers.ClearSelection()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ' In the popup view each chat is its own window, so closing one leaves no chat marked in the list.
    Public Sub ClearSelectedUserPopupview()
        Try
            ' In the default view the chat stays marked in the list; only outside it is the
            ' selection cleared.
            If Not DEFAULTVIEW Then ClearSelectedUser()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Tabs"

    Private Sub SetTabLabelColors()
        ' The labels follow the two tab flags: All when ALL_USERS_TAB_SELECTED is set without
        ' RECENT_TAB_SELECTED, My when neither is set, Recent when RECENT_TAB_SELECTED is set.
        lblAllUser.ForeColor = If(ALL_USERS_TAB_SELECTED AndAlso Not RECENT_TAB_SELECTED, _selectedTabColor, _tabColor)
        lblFavouriteUser.ForeColor = If(Not ALL_USERS_TAB_SELECTED AndAlso Not RECENT_TAB_SELECTED, _selectedTabColor, _tabColor)
        If RECENT_TAB_SELECTED Then
            lblRecent.ForeColor = _selectedTabColor
        ElseIf NewRecentUsersHelper.GetRecentUsersCount() > 0 Then
            lblRecent.ForeColor = Color.Orange
        Else
            lblRecent.ForeColor = _tabColor
        End If
    End Sub

    ' Keeps the chosen tab for the next start.
    Private Sub SaveTabOptions()
        ' When no display options are stored, nothing is saved.
        Try
            Dim opt As DisplayOptions = UserSettings.GetDisplayOptions()
            If opt Is Nothing Then Return
            opt.AllUsersTab = ALL_USERS_TAB_SELECTED
            opt.RecentTab = RECENT_TAB_SELECTED
            UserSettings.SetDisplayOptions(opt)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Callers set the tab flags first, since SetTabLabelColors colours the labels from them. The
    ''' refresh timer is stopped here and only ShowRecentUsers starts it again, so switching to
    ''' another tab ends the automatic rebuilds.
    ''' </summary>
    Private Sub PrepareTabSwitch()
        If dgvFilterUsers.Visible Then HideFilterGrid()
        HideNoUserControl()
        StopRecentRefreshTimer()
        SetTabLabelColors()
        ClearUsers()
    End Sub

    ' Adds every listed user (not the signed-in one, who LoadCurrentUser adds) and then the chat rooms.
    Private Sub LoadAllUsersToGrid()
        ' The Online Users group's UsersCount starts again at zero before every user is added once
        ' more.
        Dim online = GroupCollection.GetGroup(ConstGroupOnlineUsers)
        If online IsNot Nothing Then online.UsersCount = 0
        Dim users() As OM.User.UserInfo = UserCollection.GetUsers()
        If users IsNot Nothing Then
            For Each u As OM.User.UserInfo In users
                ' The signed-in user is skipped here; that row comes from LoadCurrentUser.
                If u.UserId <> ExClient.Client.UserId Then AddUsersToGrid(u, False, True)
            Next
        End If
        ' Columns are only created when the grid has none.
        If dgvUsers.ColumnCount = 0 Then InitializeUserGrid(True)
        ' A peer client gets no chat rooms in the list.
        If Not ExClient.Client.IsPeerClient Then AddChatRooms()
        ' Sorting comes before the row count is adjusted, so the grid matches the final order of
        ' userstable.
        SortGrid()
        ModifyGridRowCount()
    End Sub

    Public Sub ShowAllUsers()
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New MethodInvoker(AddressOf ShowAllUsers))
                Return
            End If
            ' The flags are set before PrepareTabSwitch, because it colours the labels from them.
            ALL_USERS_TAB_SELECTED = True
            RECENT_TAB_SELECTED = False
            PrepareTabSwitch()
            LoadAllUsersToGrid()
            SaveTabOptions()
            ' Rebuilding the rows loses the highlight, so the open chat is marked again
            ' afterwards.
            If Not String.IsNullOrEmpty(CHAT_KEY) Then ChangeUserSelection(CHAT_KEY, False)
        Catch ex As Exception
            LogData("ShowAllUsers", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the "My" tab: the default Favorites group (favourite users and rooms) and the custom
    ''' groups. Without reload, a favourites view already on screen is left as it is.
    ''' </summary>
    Public Sub ShowFavouriteUsers(ByVal reload As Boolean)
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New MethodInvoker(Sub() ShowFavouriteUsers(reload)))
                Return
            End If
            ' With favourites switched off nothing happens, and the tab flags keep their values.
            If Not SHOW_FAVOURITE_USERS Then Return
            ' isShown is taken before the flags are overwritten, so it describes the tab that was
            ' on screen. For example, on the My tab with rows and reload False, only the label
            ' colours are refreshed.
            Dim isShown As Boolean = Not ALL_USERS_TAB_SELECTED AndAlso Not RECENT_TAB_SELECTED AndAlso dgvUsers.Rows.Count > 0
            ALL_USERS_TAB_SELECTED = False
            RECENT_TAB_SELECTED = False
            If isShown AndAlso Not reload Then
                SetTabLabelColors()
                Return
            End If
            PrepareTabSwitch()
            InitializeUserGrid(True)
            AddDefaultFavorites()
            ShowCustomGroupsInfavorites()
            ShowAllUsersCount()
            SortGrid()
            ModifyGridRowCount()
            ' The no-user label is shown only when both the shown and the hidden tables are empty.
            If userstable.Rows.Count = 0 AndAlso Hideuserstable.Rows.Count = 0 Then
                lblNouser.Visible = True
                SetNoUserText()
            End If
            SaveTabOptions()
            If Not String.IsNullOrEmpty(CHAT_KEY) Then ChangeUserSelection(CHAT_KEY, False)
        Catch ex As Exception
            LogData("ShowFavouriteUsers", ex)
        End Try
    End Sub

    ' Answer of the server to a custom group change: the favourites view is rebuilt when it is on screen.
    Public Sub ShowFavouriteUsers(ByVal m As OM.Packet.protocol.client.Message)
        ' The message itself is not read; only the current tab decides whether the view is
        ' rebuilt.
        If SHOW_FAVOURITE_USERS AndAlso Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED Then ShowFavouriteUsers(True)
    End Sub

    ' The Favorites group: the favourite users and rooms (the members of the default custom group that the server keeps).
    Private Sub AddDefaultFavorites()
        ' Ids that do not parse as Long, and users not in UserCollection, are skipped without
        ' notice.
        Dim favUsers As New List(Of LUser)
        For Each id As String In FavouriteHelper.Users.ToList()
            Dim uid As Long
            If Not Long.TryParse(id, uid) Then Continue For
            Dim u As LUser = UserCollection.GetUser(uid)
            If u IsNot Nothing Then favUsers.Add(u)
        Next
        Dim favRooms As New List(Of OM.OMDB.DTO.ChatRoom)
        For Each roomKey As String In FavouriteHelper.ChatRooms.ToList()
            Dim room As OM.OMDB.DTO.ChatRoom = Nothing
            Try
                ' A room that fails to load is logged and skipped, so one bad key does not stop
                ' the rest.
                room = OMDB.GetChatRoom(roomKey)
            Catch ex As Exception
                LogData(ex)
            End Try
            If room IsNot Nothing Then favRooms.Add(room)
        Next
        ' No header at all when there is nothing to list.
        If favUsers.Count = 0 AndAlso favRooms.Count = 0 Then Return
        Const favGroup As String = "Favorites"
        ' The header goes in before its members, with their sum as its count; 3 users and 2 rooms
        ' give "5".
        AddUserToDataTable(favGroup, "G", -1, "", favGroup, "", CStr(favUsers.Count + favRooms.Count), True)
        For Each u As LUser In favUsers
            AddUsersToFavoriteGrid(u, "", favGroup)
        Next
        For Each room As OM.OMDB.DTO.ChatRoom In favRooms
            Dim users As List(Of ChatRoomUser) = GetRoomUsers(room.ChatRoomID)
            ' Room membership is read once per room and gives both the own role and the member
            ' count. Notifications count as on when the room stores no setting.
            AddFavoriteChatRoomsToGrid(room.GetRoomName, room.GetRoomKey, room.ChatRoomID, GetOwnRole(users), CStr(users.Count), room.ChatRoomNotification.GetValueOrDefault(True), False, "", favGroup, room.PhotoKey)
        Next
    End Sub

    ' Header row of one custom group in the favourites view; field 6 of a header holds its member count.
    Private Sub AddCustomChatGrouptoFavorites(ByVal customGroupId As Long, ByVal customGroupName As String, ByVal usersCount As Integer, ByVal createdRow As Boolean)
        Try
            ' A custom group named like the local Favorites group does not get a second header.
            If Not createdRow AndAlso customGroupName.Trim().Equals("Favorites") Then Return
            ' Field 5 of the header carries the custom group id, which CellValueNeeded copies into
            ' CustomGroupId for "CG" rows.
            AddUserToDataTable(customGroupName, "CG", -1, "", customGroupName, CStr(customGroupId), CStr(usersCount), False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the Recent tab: users, chat rooms, group chats and announcements of the recent list,
    ''' most recent first, each with its last message. selectKey, when given, is marked as active.
    ''' </summary>
    Public Sub ShowRecentUsers(ByVal selectKey As String)
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New MethodInvoker(Sub() ShowRecentUsers(selectKey)))
                Return
            End If
            If Not SHOW_RECENT_USERS Then Return
            ' The Recent flag is set before PrepareTabSwitch so that its label is coloured as
            ' selected.
            RECENT_TAB_SELECTED = True
            ALL_USERS_TAB_SELECTED = False
            PrepareTabSwitch()
            InitializeUserGrid(True)
            RecentCollection.Init()
            ' With only opened chats shown (always so without a saved log), the list is the open chats; otherwise at
            ' sign-in, and again once the option is off, it starts from the chats of the saved log.
            If SHOWONLY_OPENEDCHATS Then RecentUsersHelper.RemoveAll()
            ' This is called on every rebuild, whatever the opened-chats option is.
            ICHAT_TABS.SetRecentOpenedChatUsers()
            If Not RECENT_USERS_LOADED AndAlso CHATLOG_SAVE AndAlso Not SHOWONLY_OPENEDCHATS Then OMLOGDB.GetRecentChatKeys().ForEach(AddressOf RecentUsersHelper.AddRecentUser)
            ' The keys are copied to a list first; each goes through AddRecentKey with insert
            ' False, so the rows arrive in list order and the sort below sets the final order.
            For Each key As String In RecentUsersHelper.GetRecentUsers().ToList()
                AddRecentKey(key, False)
            Next
            ' While only opened chats are shown, the flag stays False, so the saved log is read on
            ' the first rebuild after the option is turned off.
            RECENT_USERS_LOADED = Not SHOWONLY_OPENEDCHATS
            If SHOWONLY_OPENEDCHATS Then SortRecentOpenedChatGrid() Else SortRecentGrid()
            ModifyGridRowCount()
            ' The empty-list label depends on the entries in RecentCollection, not on the grid
            ' rows.
            If RecentCollection.GetRecentCount() = 0 Then
                lblNouser.Visible = True
                SetNoUserText()
            End If
            ' The tab count is recomputed from the rebuilt rows, and the refresh timer that
            ' PrepareTabSwitch stopped is started again.
            SetMessageCountforRecentTab()
            SaveTabOptions()
            StartRecentRefreshTimer()
            ' With no key given, the chat that is currently open is marked.
            If String.IsNullOrEmpty(selectKey) Then selectKey = CHAT_KEY
            If Not String.IsNullOrEmpty(selectKey) Then ChangeUserSelection(selectKey, False)
        Catch ex As Exception
            LogData("ShowRecentUsers", ex)
        End Try
    End Sub

    ' Rebuilds the recent list on the refresh timer, unless a search or the user menu is open.
    Private Sub AutoRefreshRecentTab()
        ' The timer stops itself once the Recent tab is gone or the option is off, so later ticks
        ' do not come back here.
        If Not RECENT_TAB_SELECTED OrElse Not SHOW_RECENT_USERS Then
            StopRecentRefreshTimer()
            Return
        End If
        ' A search or an open user menu only skips this tick; the timer keeps running and a later
        ' tick rebuilds the list.
        If dgvFilterUsers.Visible OrElse mnuUser.Visible Then Return
        ShowRecentUsers("")
    End Sub

    ' Rebuilds the current view after a reconnect.
    Public Sub Reloadusers()
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New MethodInvoker(AddressOf Reloadusers))
                Return
            End If
            ' Recent wins when its flag is set, then the My tab; the All view is the fallback.
            If RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS Then
                ShowRecentUsers("")
            ElseIf SHOW_FAVOURITE_USERS AndAlso Not ALL_USERS_TAB_SELECTED Then
                ShowFavouriteUsers(True)
            Else
                ' Unlike ShowAllUsers, this branch only clears and reloads the rows. Tab flags,
                ' label colours, saved options and the selection are left as they are.
                ClearUsers()
                LoadAllUsersToGrid()
            End If
        Catch ex As Exception
            LogData("Reloadusers", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Visual Basic lets only the declaring class raise an event, so other classes raise TabChanged
    ''' through this method.
    ''' </summary>
    Public Sub RaiseTabChangedEvent()
        RaiseEvent TabChanged()
    End Sub

    Public Sub ShowFavoriteLabel()
        PnlFavouriteTab.Visible = True
        lblFavouriteUser.Visible = True
    End Sub

    Public Sub HideFavoriteLabel()
        lblFavouriteUser.Visible = False
    End Sub

    Public Sub ShowRecentLabel()
        PnlFavouriteTab.Visible = True
        lblRecent.Visible = True
        ' The count is refreshed right away, so the label can show "Recent (n)" and its orange
        ' colour as soon as it appears.
        SetMessageCountforRecentTab()
    End Sub

    Public Sub HideRecentLabel()
        lblRecent.Visible = False
        ' With the label hidden, the Recent list can no longer be shown, so its refresh timer is
        ' stopped as well.
        StopRecentRefreshTimer()
    End Sub

    Public Sub ShowProfilePicture()
        Try
            mnuShowProfilePicture.Checked = Not HIDE_PHOTO
            ' The template height only applies to rows created later; dgvusers_CellValueNeeded
            ' sets the same 54/20 px on existing rows when their values are fetched again.
            dgvUsers.RowTemplate.Height = If(HIDE_PHOTO, 20, 54)
            dgvUsers.Invalidate()
            dgvFilterUsers.Invalidate()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub CheckedWindowview(ByVal windowView As String)
        ' The comparisons ignore case; an unknown value leaves all three menu items unchecked.
        mnuPopup.Checked = String.Equals(windowView, WindowViewType.Popup.ToString(), StringComparison.OrdinalIgnoreCase)
        mnuTabbed.Checked = String.Equals(windowView, WindowViewType.Tabbed.ToString(), StringComparison.OrdinalIgnoreCase)
        mnuTiles.Checked = String.Equals(windowView, WindowViewType.Tiles.ToString(), StringComparison.OrdinalIgnoreCase)
    End Sub

    ''' <summary>
    ''' Saves the display options with the given window view ("Popup"/"Tabbed"/"Tiles") and compact view
    ''' ("True"/"False"); an empty value leaves that option as it is. The chosen tab is saved too.
    ''' </summary>
    Public Sub SaveDisplayOptions(ByVal windowView As String, ByVal compactView As String)
        Try
            Dim opt As DisplayOptions = UserSettings.GetDisplayOptions()
            If Not String.IsNullOrEmpty(windowView) Then
                opt.WindowView = windowView
                ' "Popup" leaves the default view when it is active. Any other non-empty value
                ' counts as Tabbed unless it is "Tiles", so "abc" gives Tabbed, although the raw
                ' text is stored in opt.WindowView.
                If windowView.Equals(WindowViewType.Popup.ToString(), StringComparison.OrdinalIgnoreCase) Then
                    WINDOW_VIEW = WindowViewType.Popup
                    If DEFAULTVIEW Then frmMain.ChangeDefaultView()
                Else
                    WINDOW_VIEW = If(windowView.Equals(WindowViewType.Tiles.ToString(), StringComparison.OrdinalIgnoreCase), WindowViewType.Tiles, WindowViewType.Tabbed)
                    If Not DEFAULTVIEW Then frmMain.ChangeDefaultView()
                End If
                ' The menu checks follow the resolved WINDOW_VIEW, not the text that was passed
                ' in.
                CheckedWindowview(WINDOW_VIEW.ToString())
            End If
            If Not String.IsNullOrEmpty(compactView) Then
                ' CBool accepts "True"/"False" in any case. Text that is not a boolean throws, and
                ' the exception is logged without the options being saved.
                opt.CompactView = CBool(compactView)
                COMPACT_CHAT_VIEW = opt.CompactView
            End If
            opt.AllUsersTab = ALL_USERS_TAB_SELECTED
            opt.RecentTab = RECENT_TAB_SELECTED
            UserSettings.SetDisplayOptions(opt)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Recent tab"

    Public Function IsRecentUser(ByVal key As String) As Boolean
        ' Only the stored recent-user list is checked, not the grid or RecentCollection.
        Return RecentUsersHelper.CheckRecentUserExists(key)
    End Function

    Public Function IsExistsInRecent(ByVal key As String) As Boolean
        ' Both an entry and a row are needed; an entry whose row has been cleared counts as
        ' absent.
        Return RecentCollection.GetRecent(key) IsNot Nothing AndAlso FindTableRow(userstable, key) IsNot Nothing
    End Function

    ' Adds the row of one recent-list key: "id/Announce", a room or group chat key, or a user id.
    Private Sub AddRecentKey(ByVal key As String, ByVal insert As Boolean)
        If String.IsNullOrEmpty(key) Then Return
        ' The order of the checks matters. "/Announce" is tested first, so "42/Announce" becomes
        ' announcement "42". A "conference" key that OMDB does not know as a room is treated as a
        ' group chat, and every other key is parsed as a user id.
        If key.Contains("/Announce") Then
            AddAnnoucementToRecentGrid(key.Split("/"c)(0), insert, Nothing)
        ElseIf key.Contains("conference") Then
            Dim room As OM.OMDB.DTO.ChatRoom = Nothing
            Try
                room = OMDB.GetChatRoom(key)
            Catch ex As Exception
                LogData(ex)
            End Try
            If room IsNot Nothing Then
                ' The row is marked new when NewRecentUsersHelper still lists the room.
                AddChatRoomToRecentGrid(key, NewRecentUsersHelper.CheckRecentUserExists(key), "", False, insert, Nothing, room, Nothing)
            Else
                AddGroupChatToRecentGrid(key, insert)
            End If
        Else
            Dim uid As Long = Modcommon.UserID(key)
            AddUserToRecentGrid(UserCollection.GetUser(uid), insert)
        End If
    End Sub

    Private Sub FillRecentInfo(ByVal info As RecentInfo, ByVal message As String, ByVal fromName As String, ByVal type As String, ByVal isEdit As Boolean?, ByVal isUnread As Boolean?, ByVal isDelivered As Boolean?, ByVal isServerDelivered As Boolean?, ByVal createdTime As String)
        ' Type "R" marks a received message. Null flags count as False, and a time that does not
        ' parse leaves MessageUpdatedDate as it was.
        info.lastmsg = ToRecentText(message, "")
        info.FromName = fromName
        info.incoming = String.Equals(type, "R")
        info.IsEdit = isEdit.GetValueOrDefault(False)
        info.IsUnread = isUnread.GetValueOrDefault(False)
        info.IsDelivered = isDelivered.GetValueOrDefault(False)
        info.IsServerDelivered = isServerDelivered.GetValueOrDefault(False)
        Dim dt As Date
        If Date.TryParse(createdTime, dt) Then info.MessageUpdatedDate = dt
    End Sub

    ' The text shown under a recent row: the last line of the message, emoji as codes where needed.
    Private Function ToRecentText(ByVal message As String, ByVal replyMessageID As String) As String
        ' Only the last line is kept: "Hi" CRLF "there" gives "there". The split needs a CRLF
        ' pair, so a message broken only by LF characters is kept whole.
        If String.IsNullOrEmpty(message) Then Return String.Empty
        Dim msg As String = message
        If Not String.IsNullOrEmpty(replyMessageID) Then msg = HtmlHelper.GetChildReplyMessage(msg, replyMessageID)
        msg = msg.Trim()
        If msg.Contains(vbNewLine) Then msg = msg.Split(Chr(13)).Last().Replace(vbLf, "")
        ' Emoji are replaced with their codes only on systems other than Windows 10.
        If Not IS_WINDOWS_10 Then msg = Emojicss.ReplaceEmojiToCode(msg)
        Return msg
    End Function

    Private Sub AddUserToRecentGrid(ByVal user As LUser, ByVal insert As Boolean)
        ' A user missing from UserCollection gets no row.
        If user Is Nothing Then Return
        Dim info As New RecentInfo
        ' The photo is built before the log is read, so a log error still leaves a row with a
        ' photo and no last message.
        info.cellImg = CropToCircle(GetUserPhoto(CInt(user.UserId), user.UserStatus, True, False, True), 21)
        Try
            Dim log As RecentLog = OMLOGDB.GetRecentSingleChat(user.UserId)
            If log IsNot Nothing Then
                ' A file message without text shows the file name as its last message.
                If log.IsFile.GetValueOrDefault(False) AndAlso String.IsNullOrEmpty(log.Message) Then log.Message = log.FileName
                FillRecentInfo(info, log.Message, log.FromName, log.Type, log.IsEdit, log.IsUnread, log.IsDelivered, log.IsServerDelivered, log.CreatedTime)
                ' For a reply, the text is derived again with the reply id from the raw log
                ' message, replacing what FillRecentInfo set.
                If Not String.IsNullOrEmpty(log.ReplyMessageID) Then info.lastmsg = ToRecentText(log.Message, log.ReplyMessageID)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        info.NewMessage = NewRecentUsersHelper.CheckRecentUserExists(user.Key)
        ' Recentcount mirrors NewMessage; SetMessageCountforRecentTab compares it with the cell to
        ' notice marks cleared by a click.
        info.Recentcount = info.NewMessage
        info.IsAcknowledgement = AckUnreadMessageCollection.CheckUserExists(user.Key)
        RecentCollection.Add(user.Key, info)
        ' The row kind comes from IsOnlineUser: "U" for online, "OU" otherwise.
        AddUserToDataTable(user.Name, If(UserHelper.IsOnlineUser(user.UserStatus), "U", "OU"), user.UserStatus, user.Key, user.Groupname, "", "", False, True, insert)
    End Sub

    Private Function GetRoomUsers(ByVal roomID As Long) As List(Of ChatRoomUser)
        ' Never returns Nothing; a failed read gives an empty list, so the member count becomes 0
        ' and the own role empty.
        Dim users As List(Of ChatRoomUser) = Nothing
        Try
            users = OMDB.GetChatRoomUsers(roomID)
        Catch ex As Exception
            LogData(ex)
        End Try
        If users Is Nothing Then users = New List(Of ChatRoomUser)
        Return users
    End Function

    Private Function GetOwnRole(ByVal users As List(Of ChatRoomUser)) As String
        ' Empty when the signed-in user is not a member or has no role stored.
        Dim own As ChatRoomUser = users.Where(Function(u) u.ServerUserID = ExClient.Client.UserId).FirstOrDefault()
        If own Is Nothing OrElse own.Role Is Nothing Then Return String.Empty
        Return own.Role
    End Function

    Private Function GetRoomImage(ByVal photoKey As String) As Image
        ' Without a stored profile the room shows the hash icon; otherwise its small photo is
        ' loaded and cropped like user photos.
        If RoomProfileHelper.ProfileExists(photoKey) = False Then Return My.Resources.c_hash
        Return OM.Common.Modcommon.CropToCircle(OM.Common.Modcommon.ImageFromFile(Path.Combine(Modcommon.CHATROOM_PHOTO_SMALL_PATH, photoKey)), 21)
    End Function

    Private Sub AddChatRoomToRecentGrid(ByVal roomKey As String, ByVal newMessage As Boolean, ByVal lastmsg As String, ByVal incoming As Boolean, ByVal insert As Boolean, ByVal log As RecentLog, ByVal room As OM.OMDB.DTO.ChatRoom, ByVal users As List(Of ChatRoomUser))
        Try
            ' The room and its members are loaded only when the caller did not pass them; an
            ' unknown room key adds nothing.
            If room Is Nothing Then room = OMDB.GetChatRoom(roomKey)
            If room Is Nothing Then Return
            If users Is Nothing Then users = GetRoomUsers(room.ChatRoomID)
            Dim info As New RecentInfo
            info.ChatRoomID = room.ChatRoomID
            info.ChatRoomName = room.GetRoomName
            info.chatroomUserscount = CStr(users.Count)
            info.role = GetOwnRole(users)
            info.LeaveChatroom = room.LeaveRoom.GetValueOrDefault(False)
            info.notification = room.ChatRoomNotification.GetValueOrDefault(True)
            info.cellImg = GetRoomImage(room.PhotoKey)
            info.lastmsg = ToRecentText(lastmsg, "")
            info.incoming = incoming
            ' A log entry runs after lastmsg and incoming are set, so its message and direction
            ' replace the passed ones.
            If log IsNot Nothing Then FillRecentInfo(info, log.Message, log.FromName, log.Type, log.IsEdit, log.IsUnread, log.IsDelivered, log.IsServerDelivered, log.CreatedTime)
            info.NewMessage = newMessage
            info.Recentcount = newMessage
            ' Pending acknowledgements are looked up by the room key.
            info.IsAcknowledgement = AckUnreadMessageCollection.CheckUserExists(roomKey)
            RecentCollection.Add(roomKey, info)
            AddUserToDataTable(room.GetRoomName, "CU", UserStatus.Chatroom, roomKey, ConstGroupChatRooms, "", "", False, True, insert)
        Catch ex As Exception
            LogData("AddChatRoomToRecentGrid", ex)
        End Try
    End Sub

    Private Sub AddGroupChatToRecentGrid(ByVal key As String, ByVal insert As Boolean)
        Try
            Dim info As New RecentInfo
            ' The cached image is the group chat icon until ChangeImageInRecentTab replaces it.
            info.cellImg = My.Resources.c_gc
            Dim name As String = String.Empty
            Try
                Dim subject As UserLog = OMLOGDB.GetGroupChatSubject(key)
                ' The name is the subject, then the subject entry's message, then the localized
                ' "Group Chat".
                If subject IsNot Nothing Then name = If(String.IsNullOrEmpty(subject.Subject), subject.Message, subject.Subject)
                Dim logs As List(Of UserLog) = OMLOGDB.GetGroupChatLogforRecentTab(key)
                ' Only the last entry of the recent log gives the shown message; a file without
                ' text shows its file name.
                Dim last As UserLog = If(logs Is Nothing, Nothing, logs.LastOrDefault())
                If last IsNot Nothing Then
                    FillRecentInfo(info, If(last.IsFile.GetValueOrDefault(False) AndAlso String.IsNullOrEmpty(last.Message), last.FileName, last.Message), last.FromName, last.Type, last.IsEdit, last.IsUnread, last.IsDelivered, last.IsServerDelivered, last.CreatedTime)
                End If
            Catch ex As Exception
                LogData(ex)
            End Try
            If String.IsNullOrEmpty(name) Then name = ChangeLanguageForText("Group Chat")
            info.ChatRoomName = name
            info.NewMessage = NewRecentUsersHelper.CheckRecentUserExists(key)
            info.Recentcount = info.NewMessage
            info.IsAcknowledgement = AckUnreadMessageCollection.CheckUserExists(key)
            RecentCollection.Add(key, info)
            ' Kind "GC" with group "Group chat" matches what CellValueNeeded fills for these rows.
            AddUserToDataTable(name, "GC", -1, key, "Group chat", "", "", False, True, insert)
        Catch ex As Exception
            LogData("AddGroupChatToRecentGrid", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds (or refreshes) the row of announcement msgid in the recent list; a new announcement goes
    ''' to the top and is marked as new.
    ''' </summary>
    Public Sub AddAnnoucementToRecentGrid(ByVal msgid As String, ByVal isNew As Boolean, ByVal log As RecentLog)
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New MethodInvoker(Sub() AddAnnoucementToRecentGrid(msgid, isNew, log)))
                Return
            End If
            ' Announcements only reach the grid while the Recent tab is on screen.
            If Not RECENT_TAB_SELECTED Then Return
            Dim key As String = msgid & "/Announce"
            Dim info As RecentInfo = RecentCollection.GetRecent(key)
            ' An existing entry is reused, so its marks and image stay; a new one starts with the
            ' announcement icon.
            If info Is Nothing Then info = New RecentInfo With {.cellImg = My.Resources.announ}
            If log IsNot Nothing Then FillRecentInfo(info, log.Message, log.FromName, log.Type, log.IsEdit, log.IsUnread, log.IsDelivered, log.IsServerDelivered, log.CreatedTime)
            ' Only a new announcement is marked and stamped with the current time.
            If isNew Then
                info.NewMessage = True
                info.MessageUpdatedDate = Now
            End If
            RecentCollection.Add(key, info)
            ' isNew doubles as the insert flag, so a new row goes to the top, while a known row is
            ' moved there only when the announcement is new.
            If FindTableRow(userstable, key) Is Nothing Then
                AddUserToDataTable(ChangeLanguageForText("Announcement"), "A", -1, key, "Announcement", "", "", False, True, isNew)
            ElseIf isNew Then
                MoveRecentRowToTop(key)
            End If
            HideNoUserControl()
            RefreshRecentRow(key)
        Catch ex As Exception
            LogData("AddAnnoucementToRecentGrid", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the row of a chat that was just opened to the recent list when it has none yet.
    ''' </summary>
    Public Sub AddOpenChatwindowToRecentGrid(ByVal key As String, ByVal newMessage As Boolean, ByVal isChatRoom As Boolean, ByVal isGroupChat As Boolean, ByVal insert As Boolean)
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New MethodInvoker(Sub() AddOpenChatwindowToRecentGrid(key, newMessage, isChatRoom, isGroupChat, insert)))
                Return
            End If
            If Not RECENT_TAB_SELECTED OrElse String.IsNullOrEmpty(key) Then Return
            ' The key goes into the recent-user list even when its row already exists.
            If Not RecentUsersHelper.CheckRecentUserExists(key) Then RecentUsersHelper.InsertRecentUser(key)
            If IsExistsInRecent(key) Then Return
            HideNoUserControl()
            ' The room flag is checked first; a group chat flag or a "conference" key comes next,
            ' and anything else is opened as a user.
            If isChatRoom Then
                AddChatRoomToRecentGrid(key, newMessage, "", False, insert, Nothing, Nothing, Nothing)
            ElseIf isGroupChat OrElse key.Contains("conference") Then
                AddGroupChatToRecentGrid(key, insert)
            Else
                AddUserToRecentGrid(UserCollection.GetUser(Modcommon.UserID(key)), insert)
            End If
        Catch ex As Exception
            LogData("AddOpenChatwindowToRecentGrid", ex)
        End Try
    End Sub

    ' Copies the new-message marks of the entry to the row's cell (the tab count reads them back) and
    ' repaints the row.
    Private Sub RefreshRecentRow(ByVal key As String)
        Dim info As RecentInfo = RecentCollection.GetRecent(key)
        Dim row As DataGridViewRow = GetDataGridViewRow(key)
        If info Is Nothing OrElse row Is Nothing Then Return
        Dim cell As TextAndImageCell = TryCast(dgvUsers(0, row.Index), TextAndImageCell)
        If cell IsNot Nothing Then
            ' The marks are copied before the refresh; for recent user rows, CellValueNeeded
            ' copies them again from the same entry.
            cell.Recentcount = info.Recentcount
            cell.NewMessage = info.NewMessage
        End If
        UpdateCellValue(key)
    End Sub

    Private Sub MoveRecentRowToTop(ByVal key As String)
        Dim row As DataRow = FindTableRow(userstable, key)
        ' A missing row, or one already at index 0, is left where it is.
        If row Is Nothing OrElse userstable.Rows.IndexOf(row) = 0 Then Return
        Dim value As String = CStr(row("cellgrid"))
        ' DataRowCollection has no move, so the row is removed and a new row with the same packed
        ' string goes in at index 0; the old DataRow is detached after this.
        userstable.Rows.Remove(row)
        Dim newRow As DataRow = userstable.NewRow()
        newRow("cellgrid") = value
        userstable.Rows.InsertAt(newRow, 0)
        userstable.AcceptChanges()
        ' Grid row i shows table row i, so after the resync every row above the old position shows
        ' one line lower.
        ChangeGridRowCount()
    End Sub

    ''' <summary>
    ''' Records a new or sent message of a chat in the recent list: the chat moves to the top with
    ''' its last message, and an unread incoming message marks it (and the Recent tab) as new.
    ''' </summary>
    Public Sub ChangeRecentTabUserGrid(ByVal key As String, ByVal isRead As Boolean, ByVal lastmsg As String, ByVal isGroupChat As Boolean, ByVal isChatRoom As Boolean, ByVal isOwn As Boolean, ByVal isCall As Boolean, ByVal fromName As String, Optional ByVal isEdit As Boolean = False, Optional ByVal replyMessageID As String = "", Optional ByVal isDelivered As Boolean = False, Optional ByVal orgMessage As String = "", Optional ByVal isAcknowledgement As Boolean = False, Optional ByVal isServerDelivered As Boolean = False, Optional ByVal messageDate As Date? = Nothing)
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New MethodInvoker(Sub() ChangeRecentTabUserGrid(key, isRead, lastmsg, isGroupChat, isChatRoom, isOwn, isCall, fromName, isEdit, replyMessageID, isDelivered, orgMessage, isAcknowledgement, isServerDelivered, messageDate)))
                Return
            End If
            If Not SHOW_RECENT_USERS OrElse String.IsNullOrEmpty(key) Then Return
            ' orgMessage stands in when lastmsg is empty, so a chat with only the original text
            ' still counts as having a message.
            If String.IsNullOrEmpty(lastmsg) AndAlso Not String.IsNullOrEmpty(orgMessage) Then lastmsg = orgMessage
            Dim hasMessage As Boolean = Not String.IsNullOrEmpty(lastmsg)
            ' Only an unread incoming message is new. An own message or a read notice never sets
            ' the new mark.
            Dim isNew As Boolean = hasMessage AndAlso Not isRead AndAlso Not isOwn
            If hasMessage Then RecentUsersHelper.InsertRecentUser(key)
            If isNew Then NewRecentUsersHelper.AddRecentUser(key, False, isGroupChat)
            ' A read chat drops out of the new list unless acknowledgements are still pending.
            If isRead AndAlso Not AckUnreadMessageCollection.CheckUserExists(key) Then NewRecentUsersHelper.RemoveRecentUser(key)

            ' Off the Recent tab, only the tab count is updated; the entries are built when the
            ' tab is shown again.
            If Not RECENT_TAB_SELECTED Then
                SetMessageCountforRecentTab()
                Return
            End If

            Dim info As RecentInfo = RecentCollection.GetRecent(key)
            ' A chat without an entry or a row is added at the top, but only when there is a
            ' message; a read notice alone adds no row.
            If info Is Nothing OrElse FindTableRow(userstable, key) Is Nothing Then
                If Not hasMessage Then Return
                HideNoUserControl()
                If isChatRoom Then
                    ' For a room, the message counts as incoming unless it is the user's own.
                    AddChatRoomToRecentGrid(key, isNew, "", Not isOwn, True, Nothing, Nothing, Nothing)
                ElseIf isGroupChat OrElse key.Contains("conference") Then
                    AddGroupChatToRecentGrid(key, True)
                Else
                    AddUserToRecentGrid(UserCollection.GetUser(Modcommon.UserID(key)), True)
                End If
                ' The Add methods create a new entry, so it is read again; when nothing was added,
                ' the method stops here.
                info = RecentCollection.GetRecent(key)
                If info Is Nothing Then Return
            ElseIf hasMessage Then
                ' A chat already listed moves to the top only when there is a message.
                MoveRecentRowToTop(key)
            End If

            If hasMessage Then
                info.lastmsg = ToRecentText(lastmsg, replyMessageID)
                info.FromName = fromName
                info.incoming = Not isOwn
                info.IsEdit = isEdit
                ' For an own message, IsUnread True means not yet read by the other side, so
                ' GetChatBullet draws a delivery mark instead of the read mark.
                info.IsUnread = If(isOwn, True, Not isRead)
                info.IsDelivered = isDelivered
                info.IsServerDelivered = isServerDelivered
                info.IsAcknowledgement = isAcknowledgement
                ' Without a message date the current time is used.
                info.MessageUpdatedDate = If(messageDate.HasValue, messageDate.Value, Now)
            End If
            ' An unread call marks the chat even without any text. A read chat clears the mark
            ' unless acknowledgements are pending, and in every other case the mark stays as it
            ' was.
            If isNew OrElse (isCall AndAlso Not isRead) Then
                info.NewMessage = True
                info.Recentcount = True
            ElseIf isRead AndAlso Not AckUnreadMessageCollection.CheckUserExists(key) Then
                info.NewMessage = False
                info.Recentcount = False
            End If
            RefreshRecentRow(key)
            SetMessageCountforRecentTab()
        Catch ex As Exception
            LogData("ChangeRecentTabUserGrid", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Takes a closed chat off the recent list when the list shows only opened chats; otherwise only
    ''' its active mark is cleared.
    ''' </summary>
    Public Sub RemoveRecentUser(ByVal key As String, ByVal isGroupChat As Boolean)
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New MethodInvoker(Sub() RemoveRecentUser(key, isGroupChat)))
                Return
            End If
            If Not RECENT_TAB_SELECTED OrElse String.IsNullOrEmpty(key) Then Return
            ' The active highlight is cleared whenever the closed chat is marked, whatever the
            ' list mode.
            If Selrowkey = key Then ClearActiveRowHighlight()
            If Not SHOWONLY_OPENEDCHATS Then Return
            ' The row goes from both tables, and the entry and the stored key go with it.
            RemoveRowsByKey(key)
            RecentCollection.Remove(key)
            RecentUsersHelper.RemoveRecentUser(key)
            If RecentCollection.GetRecentCount() = 0 Then
                lblNouser.Visible = True
                SetNoUserText()
            End If
        Catch ex As Exception
            LogData("RemoveRecentUser", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the count of chats with new messages after the tab text, e.g. "Recent (2)".
    ''' </summary>
    Private Sub SetMessageCountforRecentTab()
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New MethodInvoker(AddressOf SetMessageCountforRecentTab))
                Return
            End If
            ' The copying loop only runs on the Recent tab, where the grid holds recent rows.
            If RECENT_TAB_SELECTED Then
                ' A clicked row clears the mark of its cell; that is copied back to its entry first.
                For i As Integer = 0 To dgvUsers.Rows.Count - 1
                    Dim cell As TextAndImageCell = TryCast(dgvUsers(0, i), TextAndImageCell)
                    If cell Is Nothing OrElse String.IsNullOrEmpty(cell.ckey) Then Continue For
                    Dim r As RecentInfo = RecentCollection.GetRecent(cell.ckey)
                    ' An entry whose mark is still set while its cell's mark is clear was clicked
                    ' since the last count; the entry and the new list are cleared to match.
                    If r IsNot Nothing AndAlso r.Recentcount AndAlso Not cell.Recentcount Then
                        r.Recentcount = False
                        NewRecentUsersHelper.RemoveRecentUser(cell.ckey)
                    End If
                Next
            End If
            Dim count As Integer = NewRecentUsersHelper.GetRecentUsersCount()
            Dim text As String = ChangeLanguageForText("Recent")
            ' The localized word alone is shown when the count is 0, with "(n)" added otherwise.
            lblRecent.Text = If(count > 0, String.Format("{0} ({1})", text, count), text)
            ' The colours are recomputed after the count, so the Recent label turns orange or grey
            ' to match it.
            SetTabLabelColors()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SetRecentTabCount()
        ' With the Recent tab switched off, the count is not touched.
        If Not SHOW_RECENT_USERS Then Return
        SetMessageCountforRecentTab()
    End Sub

    Private Sub ThreadShowRecentUsersCount()
        Try
            ' Always queued with BeginInvoke, even from the UI thread. BeginInvoke throws if the
            ' form has no window handle yet; that is caught and logged.
            Me.BeginInvoke(New MethodInvoker(AddressOf SetRecentTabCount))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SetRecentTabToOrangecolor(ByVal key As String)
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New MethodInvoker(Sub() SetRecentTabToOrangecolor(key)))
                Return
            End If
            ' The key is listed as new before the row is marked, so the recount includes it and
            ' the label turns orange when the Recent tab is not on screen.
            NewRecentUsersHelper.AddRecentUser(key)
            MarkRecentRow(key, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ' Sets or clears the new-message mark of the key's recent row and recounts the Recent tab.
    Private Sub MarkRecentRow(ByVal key As String, ByVal isNew As Boolean)
        ' Without an entry, as on the other tabs, only the tab count is refreshed.
        Dim info As RecentInfo = RecentCollection.GetRecent(key)
        If info IsNot Nothing Then
            info.NewMessage = isNew
            info.Recentcount = isNew
            RefreshRecentRow(key)
        End If
        SetMessageCountforRecentTab()
    End Sub

    Public Sub ClearRecentTabOrangecolor(ByVal key As String, ByVal isGroupChat As Boolean, ByVal isChatRoom As Boolean)
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New MethodInvoker(Sub() ClearRecentTabOrangecolor(key, isGroupChat, isChatRoom)))
                Return
            End If
            ' A chat with acknowledgements still pending keeps its mark.
            If AckUnreadMessageCollection.CheckUserExists(key) Then Return
            ' The key leaves the new list first, so the recount inside MarkRecentRow no longer
            ' includes it.
            NewRecentUsersHelper.RemoveRecentUser(key)
            MarkRecentRow(key, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ' The image of a group chat changed; tempPath holds the new picture.
    Public Sub ChangeImageInRecentTab(ByVal key As String, ByVal tempPath As String)
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New MethodInvoker(Sub() ChangeImageInRecentTab(key, tempPath)))
                Return
            End If
            Dim info As RecentInfo = RecentCollection.GetRecent(key)
            ' A missing entry or a missing file changes nothing.
            If info Is Nothing OrElse Not File.Exists(tempPath) Then Return
            ' The cached image is replaced; rows that read cellImg, such as rooms, group chats and
            ' recent user rows, show it on the refresh.
            info.cellImg = CropToCircle(OM.Common.Modcommon.ImageFromFile(tempPath), 21)
            UpdateCellValue(key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Chat rooms"

    Public Sub AddChatRoomGroup()
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New MethodInvoker(AddressOf AddChatRoomGroup))
                Return
            End If
            ' The Recent tab has no group headers, so nothing is added there.
            If RECENT_TAB_SELECTED Then Return
            ' The group is registered in GroupCollection before its header row is added.
            AddUserGroup(ConstGroupChatRooms)
            AddUserToDataTable(ConstGroupChatRooms, "C", -1, "", ConstGroupChatRooms)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the chat rooms of the local database under the "Chat Rooms" header (rooms of a remote
    ''' server only while active). Rows of an earlier listing are replaced.
    ''' </summary>
    Public Sub AddChatRooms()
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New MethodInvoker(AddressOf AddChatRooms))
                Return
            End If
            ' On the Recent tab, room rows come from the recent list instead, so nothing is added
            ' here.
            If RECENT_TAB_SELECTED Then Return
            Dim rooms As List(Of OM.OMDB.DTO.ChatRoom) = OMDB.GetChatRooms()
            ' A null list from OMDB leaves the existing rows untouched.
            If rooms Is Nothing Then Return
            ' Rooms listed under a favourites group (field 6 set) stay; the plain room rows are replaced.
            For Each table As DataTable In {userstable, Hideuserstable}
                Dim old As DataRow() = table.AsEnumerable().Where(Function(r) IsPlainRoomRow(r.Field(Of String)("cellgrid"))).ToArray()
                For Each r As DataRow In old
                    table.Rows.Remove(r)
                Next
                table.AcceptChanges()
            Next
            AddUserGroup(ConstGroupChatRooms)
            Dim grp = GroupCollection.GetGroup(ConstGroupChatRooms)
            ' The counter starts again at zero. If it is still zero once the rooms are added, the
            ' header row is removed below.
            grp.UsersListCount = 0
            ' Rooms of a remote server are listed only while they are active; local rooms are
            ' always listed.
            Dim shown = rooms.Where(Function(r) Not (r.IsRemoteServer AndAlso Not r.IsActive)).ToList()
            ' The header goes first: a room row holds the group name, which AddUserToDataTable then takes for the header's key.
            Dim headerRow As Short
            ' headerRow is only needed by the signature; the header is added only when there is at
            ' least one room and no header row exists yet.
            If shown.Count > 0 AndAlso Not IsGroupExists(ConstGroupChatRooms, headerRow) Then AddChatRoomGroup()
            For Each room As OM.OMDB.DTO.ChatRoom In shown
                Dim users As List(Of ChatRoomUser) = GetRoomUsers(room.ChatRoomID)
                AddChatRoomsToGrid(room.GetRoomKey, room.GetRoomName, room.ChatRoomID, GetOwnRole(users), CStr(users.Count), room.ChatRoomNotification.GetValueOrDefault(True), False, room.LeaveRoom.GetValueOrDefault(False), room.PhotoKey)
            Next
            If grp.UsersListCount = 0 AndAlso FindTableRow(userstable, ConstGroupChatRooms) IsNot Nothing Then
                RemoveRowsByKey(ConstGroupChatRooms)
            End If
            SortGrid()
            ChangeGridRowCount()
        Catch ex As Exception
            LogData("AddChatRooms", ex)
        End Try
    End Sub

    Private Function IsPlainRoomRow(ByVal cellgrid As String) As Boolean
        Dim fields() As String = Split(cellgrid, TXTSEPARATOR)
        ' A "CU" row with fewer than 7 fields, or with an empty field 6, counts as plain; one with
        ' "Favorites" in field 6 is a favourite and is kept.
        Return fields.Length > 1 AndAlso fields(1) = "CU" AndAlso (fields.Length < 7 OrElse fields(6) = "")
    End Function

    ' Repaints the "Chat Rooms" header after its count changed; with no room left the header goes.
    Private Sub ChangeChatRoomsCount(ByVal dgv As DataGridView, ByVal change As Integer)
        Dim grp = GroupCollection.GetGroup(ConstGroupChatRooms)
        ' On a decrease, a missing group or a count of zero or less removes the header row from
        ' both tables.
        If change < 0 AndAlso (grp Is Nothing OrElse grp.UsersListCount <= 0) Then
            RemoveRowsByKey(ConstGroupChatRooms)
            Return
        End If
        Dim index As Integer = GetChatRoomsIndex(dgv)
        ' Otherwise only the header is repainted; CellValueNeeded builds its text from the group's
        ' count.
        If index >= 0 Then dgv.InvalidateRow(index)
    End Sub

    Public Sub InvodeDeleteChatRoomInGrid(ByVal roomName As String, ByVal roomKey As String)
        Try
            If Me.InvokeRequired Then
                ' Marshalled with a typed delegate and the two arguments.
                Me.BeginInvoke(New DelegateDeleteChatRoom(AddressOf InvodeDeleteChatRoomInGrid), roomName, roomKey)
                Return
            End If
            ' The rows leave both tables first, whatever tab is shown.
            RemoveRowsByKey(roomKey)
            ' On the Recent tab, the key also leaves the recent and new-message lists and the
            ' count is redone; on the other tabs DeleteChatRoomInGrid handles it. The
            ' RecentCollection entry goes in both cases.
            If RECENT_TAB_SELECTED Then
                RecentUsersHelper.RemoveRecentUser(roomKey)
                NewRecentUsersHelper.RemoveRecentUser(roomKey)
                SetMessageCountforRecentTab()
            Else
                DeleteChatRoomInGrid(roomKey)
            End If
            RecentCollection.Remove(roomKey)
            If dgvFilterUsers.Visible Then
                ' The filter grid is walked backwards, so RemoveAt does not shift rows that have
                ' not been visited yet.
                For i As Integer = dgvFilterUsers.Rows.Count - 1 To 0 Step -1
                    Dim cell As TextAndImageCell = TryCast(dgvFilterUsers(0, i), TextAndImageCell)
                    If cell IsNot Nothing AndAlso String.Equals(cell.ckey, roomKey) Then dgvFilterUsers.Rows.RemoveAt(i)
                Next
            End If
        Catch ex As Exception
            LogData("InvodeDeleteChatRoomInGrid", ex)
        End Try
    End Sub

    ' Header row of a section of the search results, added once and then kept at "name (count)".
    Private Sub SetFilterHeader(ByVal headerIndex As Integer, ByVal addedRow As Integer, ByVal groupName As String, ByVal tag As String)
        ' The count comes from the "F"-suffixed group that the search keeps apart. "Chat Rooms"
        ' with a count of 3 gives "Chat Rooms (3)"; an unknown group shows 0.
        Dim grp = GroupCollection.GetGroup(groupName & "F")
        Dim count As Integer = If(grp Is Nothing, 0, grp.UsersListCount)
        Dim text As String = String.Format("{0} ({1})", groupName, count)
        ' An existing header is only relabelled. When none was found (-1), or the row found is the
        ' one just added, a new header is appended at the end of the results.
        If headerIndex >= 0 AndAlso headerIndex <> addedRow Then
            dgvFilterUsers(0, headerIndex).Value = text
            Return
        End If
        Dim index As Integer = dgvFilterUsers.Rows.Add(New String() {text})
        dgvFilterUsers.Rows(index).Height = 20
        dgvFilterUsers(0, index).ReadOnly = True
        dgvFilterUsers(0, index).Style.ForeColor = Color.FromArgb(124, 119, 119)
        dgvFilterUsers(0, index).Style.Font = OM.Common.Template.USER_GROUP_FONT
        Dim cell As TextAndImageCell = CType(dgvFilterUsers(0, index), TextAndImageCell)
        cell.Image = My.Resources.arrow_new_down2
        cell.Tag = tag
        cell.User = False
        cell.IsDefaultGroup = "True"
        cell.GroupName = groupName
        cell.status = -1
        cell.ToolTipText = String.Empty
    End Sub

    Private Sub ChangeFilterChatRoomsCount(ByVal addedRow As Integer)
        Try
            ' The header is found by the first row whose text contains "Chat Rooms".
            SetFilterHeader(GetFilterChatRoomsIndex(), addedRow, ConstGroupChatRooms, "C")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ChangeFilterCustomGroupsCount(ByVal addedRow As Integer)
        Try
            ' The header is found by the first row whose text contains "Groups".
            SetFilterHeader(GetFilterCustomGroupIndex(), addedRow, ConstGroupGroups, "G")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Photos"

    Public Sub SetUserPhoto(ByVal userId As Long, ByVal photo As Image)
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New MethodInvoker(Sub() SetUserPhoto(userId, photo)))
                Return
            End If
            ' Updates for a user not in UserCollection are dropped.
            Dim user As LUser = UserCollection.GetUser(userId)
            If user Is Nothing Then Return
            ' A null photo skips the chat tabs, but the list rows are still refreshed from
            ' GetUserPhoto.
            If photo IsNot Nothing Then ICHAT_TABS.SetUserPhotoOnChat(CInt(userId), photo)
            ChangePhotoInRecentGrid(user)
            UpdateCellValue(user.Key)
            For i As Integer = 0 To dgvFilterUsers.Rows.Count - 1
                Dim cell As TextAndImageCell = TryCast(dgvFilterUsers(0, i), TextAndImageCell)
                ' Filter rows are matched by user id, and each gets a freshly built photo rather
                ' than the passed image.
                If cell IsNot Nothing AndAlso cell.User AndAlso cell.UserId = userId Then
                    cell.Image = CropToCircle(GetUserPhoto(CInt(userId), user.UserStatus, True, False, True), 21)
                    dgvFilterUsers.InvalidateRow(i)
                End If
            Next
        Catch ex As Exception
            LogData("SetUserPhoto", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the stored photo of that key; False when the photo file is not on disk yet.
    ''' </summary>
    Public Function SetUserPhoto(ByVal userId As Long, ByVal photoKey As String) As Boolean
        Try
            ' False means nothing was shown: an empty key, a file missing from PROFILE_PATH, or an
            ' error.
            If String.IsNullOrEmpty(photoKey) OrElse Not File.Exists(Path.Combine(PROFILE_PATH, photoKey)) Then Return False
            SetUserPhoto(userId, GetUserPhotofromkey(photoKey, CInt(userId)))
            Return True
        Catch ex As Exception
            LogData(ex)
        End Try
        Return False
    End Function

    Private Sub ThreadSetUserPhoto(ByVal userId As Long, ByVal photo As Image)
        ' Only forwards; SetUserPhoto does the marshalling itself.
        SetUserPhoto(userId, photo)
    End Sub

    Private Sub ThreadSetChatRoomPhoto(ByVal roomKey As String, ByVal photo As Image, ByVal photoPath As String)
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New MethodInvoker(Sub() ThreadSetChatRoomPhoto(roomKey, photo, photoPath)))
                Return
            End If
            ' A null photo gives the hash icon in the list, while null is still passed to the chat
            ' windows.
            Dim img As Image = If(photo Is Nothing, My.Resources.c_hash, CropToCircle(photo, 21))
            Dim info As RecentInfo = RecentCollection.GetRecent(roomKey)
            ' The main grid reads the room image from the cached entry on refresh, and the filter
            ' grid rows are matched by ckey below.
            If info IsNot Nothing Then info.cellImg = img
            ICHAT_TABS.SetChatRoomPhotoOnChat(roomKey, photo, photoPath)
            UpdateCellValue(roomKey)
            For i As Integer = 0 To dgvFilterUsers.Rows.Count - 1
                Dim cell As TextAndImageCell = TryCast(dgvFilterUsers(0, i), TextAndImageCell)
                If cell IsNot Nothing AndAlso String.Equals(cell.ckey, roomKey) Then
                    cell.Image = img
                    dgvFilterUsers.InvalidateRow(i)
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ChangePhotoInChatTab(ByVal ruser As LUser)
        If ruser Is Nothing Then Return
        ' The chat windows get the photo as GetUserPhoto returns it, without the circle crop used
        ' in the list.
        ICHAT_TABS.SetUserPhotoOnChat(CInt(ruser.UserId), GetUserPhoto(CInt(ruser.UserId), ruser.UserStatus, True, False, True))
    End Sub

    Public Sub ChangePhotoInRecentGrid(ByVal ruser As OM.User.User)
        Try
            If ruser Is Nothing Then Return
            Dim info As RecentInfo = RecentCollection.GetRecent(ruser.Key)
            ' Only users with a recent entry are updated here; other rows draw their photo in
            ' CellValueNeeded.
            If info Is Nothing Then Return
            info.cellImg = CropToCircle(GetUserPhoto(CInt(ruser.UserId), ruser.UserStatus, True, False, True), 21)
            UpdateCellValue(ruser.Key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Context menu"

    ' The list opens rooms and invites through the chat room and group chat helpers.
    Private Sub CreateChatRoomForm(ByVal xCon As OM.Client.XMPPClient, ByVal chatRoomID As Long)
        Global.TortaTro.ChatRoom.CreateChatRoomForm(xCon, chatRoomID)
    End Sub

    Private Sub CreateChatRoomForm(ByVal room As OM.OMDB.DTO.ChatRoom, ByVal msg As OM.Packet.protocol.client.Message, ByVal isBlinkWindow As Boolean)
        Global.TortaTro.ChatRoom.CreateChatRoomForm(room, msg, isBlinkWindow)
    End Sub

    Private Sub InviteUser(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal userKey As OM.Packet.Jid, Optional ByVal isBulk As Boolean = False)
        OM.ChatCommands.ExtendsGroupChat.InviteUser(cForm, xArg, userKey, isBulk)
    End Sub

    Private Sub InviteGroup(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal groupName As String)
        OM.ChatCommands.ExtendsGroupChat.InviteGroup(cForm, xArg, groupName)
    End Sub

    ' Sends the text on the clipboard to the user of the selected row, opening the chat if needed.
    Private Sub SendClipBoardText(ByVal dgv As DataGridView)
        Try
            If Not Clipboard.ContainsText() Then Return
            Dim text As String = Clipboard.GetText()
            ' Text that is empty after trimming is not sent.
            If String.IsNullOrEmpty(text.Trim()) Then Return
            ' SelIndex -1 means no row is remembered; otherwise that row is selected before the
            ' current cell is read.
            If SelIndex <> -1 Then dgv(0, SelIndex).Selected = True
            If dgv.CurrentCell Is Nothing Then Return
            Dim cell As TextAndImageCell = TryCast(dgv(0, dgv.CurrentCell.RowIndex), TextAndImageCell)
            If cell Is Nothing Then Return
            Dim u As LUser = UserCollection.GetUser(cell.UserId)
            ' Rows that are not known users, and the user's own row, are ignored.
            If u Is Nothing OrElse u.UserId = ExClient.Client.UserId Then Return
            Dim chat As ChatMaster = Nothing
            If ICHAT_TABS.IsChatFormExsits(u.Key) Then chat = ICHAT_TABS.GetChatForm(u.Key)
            If chat Is Nothing Then
                ' An existing chat is brought to the front; otherwise a new chat window is opened
                ' before the text is sent.
                chat = ICHAT_TABS.OpenChatWindow(u, Nothing, True, True, False, True, False, False, False)
            Else
                SetActiveChatWindow(u.Key, False)
            End If
            If chat IsNot Nothing Then chat.Send(text)
        Catch ex As Exception
            LogData(ex)
        Finally
            ' Finally also runs after the early returns above, so the search closes on every path.
            If dgvFilterUsers.Visible Then frmMain.HideSearch(False, True, False, False)
        End Try
    End Sub

#End Region

#Region "Cell painting helpers"

    ' Mark of the last message in the Recent tab: sent and not yet delivered, delivered, or read.
    Private Function GetChatBullet(ByVal ckey As String, ByVal textcell As TextAndImageCell) As Bitmap
        If RecentCollection.GetRecent(ckey) Is Nothing OrElse String.IsNullOrEmpty(textcell.LastMessage) Then Return Nothing
        ' Received messages and chats without a last message get no mark.
        If textcell.incoming Then Return Nothing
        If Not textcell.IsUnread Then Return My.Resources.dot_v_b
        ' The checks run in order, and the first match wins. An outgoing unread message with
        ' IsDelivered False and IsServerDelivered True gets dot_v; with none of the flags set, it
        ' gets bullets9 and _bubbledash is set.
        If textcell.IsDelivered Then Return My.Resources.tick_grey
        If textcell.IsServerDelivered Then Return My.Resources.dot_v
        _bubbledash = True
        Return My.Resources.bullets9
    End Function

    Private Function GetStatusIcon(ByVal status As Integer) As Image
        Select Case status
            ' Both offline states share one icon; the mobile icon follows
            ' DISPLAY_MOBILE_STATUS_ONLINE. Any status not listed, including -1 on header cells,
            ' gets useridle4.
            Case UserStatus.Offline, UserStatus.OfflineMobile
                Return My.Resources.useroffline1
            Case UserStatus.Mobile, UserStatus.OnlyMobile
                Return If(DISPLAY_MOBILE_STATUS_ONLINE, My.Resources.mobile_online_7, My.Resources.mobile_offline_7)
            Case UserStatus.MobileActive
                Return Modcommon.GetMobileStatusImage()
            Case UserStatus.Online
                Return My.Resources.user_online_new
            Case Else
                Return My.Resources.useridle4
        End Select
    End Function

    ' Status icon in front of the name when photos are hidden and no device icon is shown.
    Private Sub HideNetworkIcon(ByVal e As DataGridViewCellPaintingEventArgs, ByVal textImageCell As TextAndImageCell, ByVal topLeft As Point)
        Dim icon As Image = GetStatusIcon(textImageCell.status)
        ' Guards against a null icon, which GetMobileStatusImage could return.
        If icon Is Nothing Then Return
        ' A 10x10 icon 25 px in from the left and 5 px below the top of the cell.
        e.Graphics.DrawImage(icon, e.CellBounds.X + 25, e.CellBounds.Y + 5, 10, 10)
    End Sub

    ' Status dot at the lower right of the photo.
    Private Sub DrawPhotoStatus(ByVal e As DataGridViewCellPaintingEventArgs, ByVal textImageCell As TextAndImageCell)
        Dim icon As Image = GetStatusIcon(textImageCell.status)
        ' Drawn at 35 px right and 35 px down from the cell corner.
        If icon IsNot Nothing Then e.Graphics.DrawImage(icon, e.CellBounds.X + 35, e.CellBounds.Y + 35, 10, 10)
    End Sub

    ' Photo layout with a device icon: the status dot on the photo and the device icon in front of the
    ' status line (one line lower when the status text wraps).
    Private Sub ShowNetworkIconWithPhoto(ByVal e As DataGridViewCellPaintingEventArgs, ByVal textImageCell As TextAndImageCell, ByVal dgv As DataGridView, ByVal search As Boolean, ByVal newlinestatus As Boolean, ByVal verificationlength As SizeF, ByVal ctrlheight As Integer)
        DrawPhotoStatus(e, textImageCell)
        If textImageCell.DeviceImage Is Nothing Then Return
        ' For a 54 px row, 54 / 4 = 13.5, which CInt rounds to 14, so y = top + 30, or top + 34
        ' when the status wraps or the verification text is 28 px or taller.
        Dim y As Integer = e.CellBounds.Y + CInt(e.CellBounds.Height / 4) + 16
        If newlinestatus OrElse verificationlength.Height >= 28 Then y += 4
        e.Graphics.DrawImage(textImageCell.DeviceImage, e.CellBounds.X + 67, y, 10, 10)
    End Sub

    Private Sub HideNetworkIconWithPhoto(ByVal e As DataGridViewCellPaintingEventArgs, ByVal textImageCell As TextAndImageCell, ByVal dgv As DataGridView, ByVal search As Boolean, ByVal newlinestatus As Boolean, ByVal verificationlength As SizeF, ByVal ctrlheight As Integer)
        ' Only the photo status dot is drawn; the device icon is left out.
        DrawPhotoStatus(e, textImageCell)
    End Sub

    ' Recent tab: the acknowledgement icon at the top right of a chat that asks for one.
    Private Sub ShowAcknowledgementIcon(ByVal e As DataGridViewCellPaintingEventArgs, ByVal textImageCell As TextAndImageCell, ByVal dgv As DataGridView)
        If String.IsNullOrEmpty(textImageCell.ckey) Then Return
        If AckUnreadMessageCollection.CheckUserExists(textImageCell.ckey) Then
            ' A 16x16 icon 25 px from the right edge and 1 px below the top; in a 250 px cell that
            ' is Left + 225.
            e.Graphics.DrawImage(My.Resources.ack_icon_orange, e.CellBounds.Left + e.CellBounds.Width - 25, e.CellBounds.Top + 1, 16, 16)
        End If
    End Sub

    ' Shortens the name with "..." so that it leaves room for the acknowledgement icon.
    Private Function AcknowledgeNameTrim(ByVal name As String, ByVal size As Size, ByVal font As Font, ByVal cellWidth As Integer) As String
        ' 100 px are kept free; in a 250 px cell the name may take up to 150 px, measured with the
        ' "..." included.
        Dim maxWidth As Integer = cellWidth - 100
        If size.Width <= maxWidth OrElse String.IsNullOrEmpty(name) Then Return name
        Dim s As String = name
        ' One character is dropped at a time until the text plus "..." fits or one character is
        ' left, so a trimmed name always ends with "...".
        While s.Length > 1 AndAlso TextRenderer.MeasureText(s & "...", font).Width > maxWidth
            s = s.Substring(0, s.Length - 1)
        End While
        Return s & "..."
    End Function

#End Region

End Class
