' frmUsers handlers of the user grids, the tab labels and the list menus: painting, clicks (group headers,
' Ctrl-selection, double click), keys, the right-click menu for each kind of row, and the view options.
Imports OM.Common
Imports OM.Common.Func
Imports OM.User
Imports OM.Plugin

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

#Region "Grids"

    ''' <summary>
    ''' Rows tagged G, O, C or CG are header rows. A left click or Enter on one of them goes to
    ''' ToggleGroup instead of opening a chat. ShowUserMenu treats "C" apart from the other three,
    ''' and only G, O and CG count there as groups.
    ''' </summary>
    Private Shared Function IsHeaderTag(ByVal tag As String) As Boolean
        Return tag = "G" OrElse tag = "O" OrElse tag = "C" OrElse tag = "CG"
    End Function

    ''' <summary>
    ''' Only TextAndImageCell cells that have a formatted value are drawn here. Any other cell falls
    ''' through to the grid's default painting.
    ''' </summary>
    Private Sub dgvUsers_CellPainting(ByVal sender As Object, ByVal e As DataGridViewCellPaintingEventArgs) Handles dgvUsers.CellPainting, dgvFilterUsers.CellPainting
        ' Negative indices belong to the header row or header column, which keep their default
        ' look.
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        Dim dgv As DataGridView = CType(sender, DataGridView)
        If TryCast(dgv(e.ColumnIndex, e.RowIndex), TextAndImageCell) Is Nothing OrElse e.FormattedValue Is Nothing Then Return
        ' False paints the background without the grid's own selection highlight. RenderCellText
        ' is then given the selection colour, plus a flag that says whether the sender is the
        ' filter grid.
        e.PaintBackground(e.CellBounds, False)
        RenderCellText(Template.ROW_SEL_BG_COLOR, Template.ROW_SEL_BG_COLOR, e, dgv, dgv Is dgvFilterUsers)
        ' Handled stops the grid from painting the cell's default content over the custom
        ' rendering.
        e.Handled = True
    End Sub

    ' A group is collapsed when it is in the hidden groups (Offline Users: while its rows are hidden).
    Private Function IsGroupCollapsed(ByVal group As String) As Boolean
        If group = ConstGroupOfflineUsers Then Return _hideofflineusers OrElse HideGroupHelper.CheckGroupExists(group)
        ' The trimmed name is tried as well, so a header name with spaces around it still matches
        ' a stored entry. For example, " Sales " matches a stored "Sales".
        Return HideGroupHelper.CheckGroupExists(group) OrElse HideGroupHelper.CheckGroupExists(group.Trim())
    End Function

    ' Click on a header: the Chat Rooms "+" creates a room, elsewhere the group collapses or expands.
    Private Sub ToggleGroup(ByVal dgv As DataGridView, ByVal cell As TextAndImageCell, ByVal x As Integer)
        ' The "+" is the rightmost 28 pixels of column 0, and only on the main grid. With a
        ' 200-pixel column, x from 173 up creates a room. Enter passes x = 0, so the keyboard
        ' always toggles the group instead.
        If CStr(cell.Tag) = "C" AndAlso ENABLED_CREATE_CHATROOM AndAlso dgv Is dgvUsers AndAlso x > dgv.Columns(0).Width - 28 Then
            mnuAddChatRooms_Click(Nothing, EventArgs.Empty)
            Return
        End If
        Dim group As String = cell.GroupName
        ' Header rows without a group name ignore the click.
        If String.IsNullOrEmpty(group) Then Return
        If IsGroupCollapsed(group) Then ShowUserRow(dgv, group) Else HideUserRow(dgv, group)
        ' Invalidate repaints the headers so they show the new expanded or collapsed state.
        dgv.Invalidate()
    End Sub

    ' Ctrl-click adds or removes a user row of the selection that Group Chat invites.
    Private Sub ToggleCtrlSelection(ByVal dgv As DataGridView, ByVal rowIndex As Integer)
        _ctrlkeyheld = True
        ' The row clicked before Ctrl was held (SelIndex) starts the selection.
        If _ctrlSelectedUsers.Count = 0 AndAlso SelIndex >= 0 AndAlso SelIndex < dgv.Rows.Count AndAlso SelIndex <> rowIndex Then
            Dim first As TextAndImageCell = TryCast(dgv(0, SelIndex), TextAndImageCell)
            If first IsNot Nothing AndAlso first.User AndAlso first.UserId > 0 Then
                first.mrow = True
                _ctrlSelectedUsers(SelIndex) = True
                dgv.InvalidateRow(SelIndex)
            End If
        End If
        Dim cell As TextAndImageCell = CType(dgv(0, rowIndex), TextAndImageCell)
        ' The selection is keyed by row index. A second Ctrl-click on the same row removes it and
        ' clears its mrow mark.
        If _ctrlSelectedUsers.ContainsKey(rowIndex) Then
            _ctrlSelectedUsers.Remove(rowIndex)
            cell.mrow = False
        Else
            _ctrlSelectedUsers(rowIndex) = True
            cell.mrow = True
        End If
        dgv.InvalidateRow(rowIndex)
    End Sub

    Private Sub dgvUsers_CellMouseDown(ByVal sender As Object, ByVal e As DataGridViewCellMouseEventArgs) Handles dgvUsers.CellMouseDown, dgvFilterUsers.CellMouseDown
        Try
            Dim dgv As DataGridView = CType(sender, DataGridView)
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse e.RowIndex >= dgv.Rows.Count Then Return
            ' Row data is always read from column 0, whatever column was clicked.
            Dim cell As TextAndImageCell = TryCast(dgv(0, e.RowIndex), TextAndImageCell)
            If cell Is Nothing Then Return
            Dim tag As String = CStr(cell.Tag)
            ' A press counts as double when the grid reports two clicks, or when the same row is
            ' pressed again within the system double-click time. With 500 ms, pressing row 4 again
            ' 300 ms later counts as double.
            Dim isDouble As Boolean = e.Clicks > 1 OrElse (e.RowIndex = _fromIndex AndAlso (Now - _doubleClickTime).TotalMilliseconds <= SystemInformation.DoubleClickTime)
            _fromIndex = e.RowIndex
            ' After a double press the timestamp is reset to MinValue, so a third quick press
            ' starts over instead of counting as another double.
            _doubleClickTime = If(isDouble, Date.MinValue, Now)
            If e.Button = MouseButtons.Right Then
                _rightbutton = True
                ' The highlight moves to the right-clicked row. The earlier row keeps its mark
                ' only if it belongs to the Ctrl selection.
                If SelIndex <> -1 AndAlso SelIndex < dgv.Rows.Count AndAlso Not _ctrlSelectedUsers.ContainsKey(SelIndex) Then CType(dgv(0, SelIndex), TextAndImageCell).mrow = False
                ' SelIndex must be set before the menu opens, because every menu handler finds its
                ' row through GetMenuCell and SelIndex.
                SelIndex = e.RowIndex
                cell.mrow = True
                dgv.InvalidateRow(e.RowIndex)
                ShowUserMenu(dgv, cell)
                Return
            End If
            If e.Button <> MouseButtons.Left Then Return
            ' Headers are checked before the Ctrl key, so a Ctrl-click on a header still toggles
            ' the group.
            If tag IsNot Nothing AndAlso IsHeaderTag(tag) Then
                ToggleGroup(dgv, cell, e.X)
                Return
            End If
            If (Control.ModifierKeys And Keys.Control) = Keys.Control Then
                ' A Ctrl-click on a row that is not a user row does nothing and keeps the current
                ' selection.
                If cell.User AndAlso cell.UserId > 0 Then ToggleCtrlSelection(dgv, e.RowIndex)
                Return
            End If
            ' A plain left click drops any Ctrl selection.
            ClearSelectedUsers()
            SelIndex = e.RowIndex
            ' With CLICK_CHAT set, a single click opens the chat. Otherwise only a double press
            ' does.
            If isDouble OrElse CLICK_CHAT Then
                ShowChat(dgv, e.RowIndex)
                If dgv Is dgvFilterUsers Then HideFilterUsers()
            End If
        Catch ex As Exception
            ' Exceptions are logged and not rethrown, so a failing click does not end the
            ' handler's caller.
            LogData(ex)
        End Try
    End Sub

    ' Right click on the empty part of a grid opens the list menu (view, sort, settings, sign out).
    Private Sub dgvUsers_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles dgvUsers.MouseDown, dgvFilterUsers.MouseDown
        Try
            Dim dgv As DataGridView = CType(sender, DataGridView)
            ' Clicks on a row are left to CellMouseDown; only the empty area below the rows is
            ' handled here.
            If dgv.HitTest(e.X, e.Y).RowIndex >= 0 Then Return
            If e.Button = MouseButtons.Right Then
                ' SelIndex -1 makes GetMenuCell return Nothing, so the list menu items act on no
                ' row.
                SelIndex = -1
                ShowUserMenu(dgv, Nothing)
            Else
                ClearSelectedUsers()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub dgvUsers_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles dgvUsers.KeyDown, dgvFilterUsers.KeyDown
        Try
            Dim dgv As DataGridView = CType(sender, DataGridView)
            Select Case e.KeyCode
                Case Keys.Enter
                    e.Handled = True
                    ' SuppressKeyPress stops the grid's default Enter handling, which would move
                    ' to the next row.
                    e.SuppressKeyPress = True
                    If dgv.CurrentCell Is Nothing Then Return
                    Dim cell As TextAndImageCell = TryCast(dgv(0, dgv.CurrentCell.RowIndex), TextAndImageCell)
                    If cell IsNot Nothing AndAlso IsHeaderTag(CStr(cell.Tag)) Then
                        ToggleGroup(dgv, cell, 0)
                    ElseIf _ctrlSelectedUsers.Count > 0 Then
                        ' An existing Ctrl selection takes priority over the current row and
                        ' starts a group chat.
                        GroupChat()
                    Else
                        ShowChat(dgv, dgv.CurrentCell.RowIndex)
                        If dgv Is dgvFilterUsers Then HideFilterUsers()
                    End If
                Case Keys.Escape
                    ClearSelectedUsers()
                    If dgv Is dgvFilterUsers Then HideFilterUsers()
                Case Keys.ControlKey
                    _ctrlkeyheld = True
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Menu"

    ' Shows the items that fit the row (Nothing: the empty part of the list) and opens the menu there.
    Private Sub ShowUserMenu(ByVal dgv As DataGridView, ByVal cell As TextAndImageCell)
        ' Tags U and OU are user rows and CU is a chat room. G, O and CG are groups. "C" can only
        ' show the add-room item, and "GC" and "A" can only show the chat item.
        Dim tag As String = If(cell Is Nothing, "", CStr(cell.Tag))
        Dim isUser As Boolean = cell IsNot Nothing AndAlso cell.User AndAlso cell.UserId > 0 AndAlso (tag = "U" OrElse tag = "OU")
        ' The user's own row gets no chat, send or status alert items.
        Dim isOwn As Boolean = isUser AndAlso cell.UserId = ExClient.Client.UserId
        Dim isRoom As Boolean = tag = "CU"
        Dim isGroup As Boolean = tag = "G" OrElse tag = "O" OrElse tag = "CG"
        Dim isCustomGroup As Boolean = isGroup AndAlso Not String.IsNullOrEmpty(cell.CustomGroupId)
        Dim isList As Boolean = cell Is Nothing
        ' The favourite view is the tab shown when neither All Users nor Recent is selected.
        Dim isFavouriteView As Boolean = SHOW_FAVOURITE_USERS AndAlso Not ALL_USERS_TAB_SELECTED AndAlso Not RECENT_TAB_SELECTED
        ' Every item is hidden first, then shown again only by one of the rules below. An item
        ' with no rule stays hidden.
        For Each item As ToolStripItem In mnuUser.Items
            item.Visible = False
        Next
        mnuChat.Visible = (isUser AndAlso Not isOwn) OrElse isRoom OrElse tag = "GC" OrElse tag = "A"
        mnuSendClipboardText.Visible = isUser AndAlso Not isOwn
        mnuSendClipboardImage.Visible = isUser AndAlso Not isOwn
        mnuSend.Visible = isUser AndAlso Not isOwn
        ToolStripSeparatorU.Visible = mnuSend.Visible
        mnuGroupChat.Visible = (isUser AndAlso Not isOwn) OrElse (isGroup AndAlso tag <> "O")
        mnuGroupAnnouncement.Visible = isGroup AndAlso tag <> "O"
        mnuGroupMail.Visible = isGroup AndAlso tag <> "O"
        mnuChatGroups.Visible = isList AndAlso isFavouriteView
        ' Available is tested instead of Visible because the menu is not open yet. Visible would
        ' read False for every item until its owner is shown.
        If mnuChatGroups.Available Then LoadCustomGroupsMenu()
        ToolStripSeparator2.Visible = isUser OrElse isGroup
        mnuAlertOnStatusChange.Visible = isUser AndAlso Not isOwn
        ' cell is not Nothing here, because Available can only be true when isUser is true.
        If mnuAlertOnStatusChange.Available Then mnuAlertOnStatusChange.Checked = AlertUserStatusChange.CheckUserExists(cell.UserId)
        ' The favourite-group toggle appears only on G headers that are not custom groups, on the
        ' All Users tab, when it is sorted by groups.
        mnuFavoriteGroup.Visible = tag = "G" AndAlso Not isCustomGroup AndAlso ALL_USERS_TAB_SELECTED AndAlso SORT_VIEW = SortType.Groups
        If mnuFavoriteGroup.Available Then mnuFavoriteGroup.Checked = FavouriteHelper.CheckFavouriteGroupsExists(cell.GroupName)
        mnuMyGroup.Visible = isUser AndAlso SHOW_FAVOURITE_USERS
        If mnuMyGroup.Available Then LoadMyGroupMenus(mnuMyGroup, cell.UserId)
        mnuNewGroup.Visible = SHOW_FAVOURITE_USERS AndAlso (isList OrElse isCustomGroup)
        mnuEditGroup.Visible = isCustomGroup
        mnuDeleteGroup.Visible = isCustomGroup
        ToolStripSeparator4.Visible = mnuNewGroup.Visible OrElse mnuEditGroup.Visible
        mnuShowOnlyOpenedChats.Visible = isList AndAlso RECENT_TAB_SELECTED
        mnuShowOnlyOpenedChats.Checked = SHOWONLY_OPENEDCHATS
        mnuSortBy.Visible = isList AndAlso ALL_USERS_TAB_SELECTED
        mnuSortGroups.Checked = SORT_VIEW = SortType.Groups
        mnuSortName.Checked = SORT_VIEW = SortType.OnlineStatus
        mnuView.Visible = isList
        CheckedWindowview(WINDOW_VIEW.ToString())
        mnuShowProfilePicture.Checked = Not HIDE_PHOTO
        mnuviewsep.Visible = isList
        ' Only the O and A roles can edit a room; mnuEditChatRoom_Click also refuses role M.
        mnuEditChatRoom.Visible = isRoom AndAlso (cell.role = "O" OrElse cell.role = "A")
        mnuDeleteChatRoom.Visible = isRoom
        mnuMyFavoriteRoom.Visible = isRoom AndAlso SHOW_FAVOURITE_USERS
        If mnuMyFavoriteRoom.Available Then LoadMyGroupMenus(mnuMyFavoriteRoom, 0, cell.ckey)
        mnuRoomSep.Visible = isRoom
        mnuOpenReceivedFolder.Visible = isList
        mnuSsettings.Visible = isList
        mnuViewLog.Visible = isList OrElse isUser
        mnuUserProperties.Visible = isUser
        ToolStripSeparator1.Visible = isList
        mnuSignout.Visible = isList
        ' Room creation is also offered on the "C" header, but never to a peer client.
        mnuAddChatRooms.Visible = ENABLED_CREATE_CHATROOM AndAlso Not ExClient.Client.IsPeerClient AndAlso (isList OrElse isRoom OrElse tag = "C")
        ' If nothing but separators would show, the menu does not open. Example: on an "O" header
        ' only ToolStripSeparator2 is visible, so a right click there opens nothing.
        If Not mnuUser.Items.Cast(Of ToolStripItem)().Any(Function(i) i.Available AndAlso Not TypeOf i Is ToolStripSeparator) Then Return
        ' Cursor.Position is in screen coordinates and is converted to the grid's client
        ' coordinates.
        mnuUser.Show(dgv, dgv.PointToClient(Cursor.Position))
    End Sub

    ' Cell of the row the menu was opened on.
    Private Function GetMenuCell() As TextAndImageCell
        ' The menu row is read from whichever grid is visible. The bounds check returns Nothing if
        ' the row count no longer covers SelIndex.
        Dim dgv As DataGridView = GetDataGridVisible()
        If SelIndex < 0 OrElse SelIndex >= dgv.Rows.Count Then Return Nothing
        Return TryCast(dgv(0, SelIndex), TextAndImageCell)
    End Function

    Private Sub mnuAddChatRooms_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAddChatRooms.Click
        Try
            If Not ENABLED_CREATE_CHATROOM Then
                MessageBox.Show(ChangeLanguageForText("No permission to add chatroom!"), PRODUCT_NAME)
                Return
            End If
            ' One window is reused while it is alive. A new one is created only when none exists
            ' or the last one was disposed.
            If FrmCusgroup Is Nothing OrElse CType(FrmCusgroup, Form).IsDisposed Then
                FrmCusgroup = New frmCustomGroupsNew(False, True, "", "", 0, False, True, False)
                CType(FrmCusgroup, Form).StartPosition = FormStartPosition.CenterScreen
            End If
            CType(FrmCusgroup, Form).Show()
            CType(FrmCusgroup, Form).BringToFront()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuEditChatRoom_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuEditChatRoom.Click
        Try
            Dim cell As TextAndImageCell = GetMenuCell()
            If cell Is Nothing OrElse CStr(cell.Tag) <> "CU" Then Return
            If cell.role = "M" Then
                MessageBox.Show(ChangeLanguageForText("No permission to edit"), PRODUCT_NAME)
                Return
            End If
            ' An open room window is closed, so the edit window always opens with this room's name
            ' and id.
            If FrmCusgroup IsNot Nothing AndAlso Not CType(FrmCusgroup, Form).IsDisposed Then CType(FrmCusgroup, Form).Close()
            Dim room As OM.OMDB.DTO.ChatRoom = OMDB.GetChatRoom(cell.ckey)
            ' When the database has no room for ckey, ckey itself is shown as the name.
            Dim name As String = If(room Is Nothing, cell.ckey, room.GetRoomName)
            ' Val reads the leading number of chatroomid. "12" gives 12, and text with no leading
            ' digits gives 0.
            FrmCusgroup = New frmCustomGroupsNew(False, True, "", name, CInt(Val(cell.chatroomid)), False, True, False)
            CType(FrmCusgroup, Form).StartPosition = FormStartPosition.CenterScreen
            CType(FrmCusgroup, Form).Show()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuDeleteChatRoom_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDeleteChatRoom.Click
        Try
            Dim cell As TextAndImageCell = GetMenuCell()
            If cell Is Nothing OrElse CStr(cell.Tag) <> "CU" Then Return
            Dim roomId As Long
            ' When chatroomid does not parse, roomId stays 0.
            Long.TryParse(cell.chatroomid, roomId)
            If Not OMDB.CanLeaveChatRoom(roomId) Then
                MessageBox.Show(ChangeLanguageForText("No permission to delete chatroom!"), PRODUCT_NAME)
                Return
            End If
            ' The confirmation shows only the part of the row's display text before
            ' TEXT_SEPARATOR.
            Dim name As String = CStr(GetDataGridVisible()(0, SelIndex).FormattedValue)
            If MessageBox.Show(ChangeLanguageForText("Are you sure to remove") & " ' " & Split(name, TEXT_SEPARATOR)(0).Trim() & " ' " & ChangeLanguageForText("ChatRoom") & "?", PRODUCT_NAME, MessageBoxButtons.YesNo) = DialogResult.Yes Then
                Global.TortaTro.ChatRoom.RequestDeleteChatRoom(CInt(roomId))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ' Announcement, mail or file to the user of the menu row.
    Private Sub SendToMenuUser(ByVal pluginTag As String)
        ' pluginTag is passed unchanged to the mail plugin's detail screen: "A" from the
        ' announcement item, "M" from the mail item. The user's Key.Bare is the recipient.
        Dim cell As TextAndImageCell = GetMenuCell()
        If cell Is Nothing OrElse cell.Key Is Nothing Then Return
        If dgvFilterUsers.Visible Then HideFilterUsers()
        ' Nothing happens when the mail plugin is not available.
        Dim objplugin As PluginInfo = frmMain.GetPluginInfo("OM.Mail.frmAddMail")
        If objplugin IsNot Nothing Then frmMain.ShowDetailScreen(objplugin, cell.Key.Bare, pluginTag)
    End Sub

    Private Sub mnuAnnouncementS_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAnnouncementS.Click
        Try
            SendToMenuUser("A")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuMailS_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuMailS.Click
        Try
            SendToMenuUser("M")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuFileS_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFileS.Click
        Try
            Dim cell As TextAndImageCell = GetMenuCell()
            If cell Is Nothing Then Return
            ' The user is looked up by the row's UserId. A row with no user behind it is ignored.
            Dim u As LUser = UserCollection.GetUser(cell.UserId)
            If u Is Nothing Then Return
            Using ofd As New OpenFileDialog With {.Multiselect = True}
                ' Cancelling the dialog returns before any chat window is opened.
                If ofd.ShowDialog(Me) <> DialogResult.OK Then Return
                ' The user's existing chat form is reused if there is one; otherwise a new chat
                ' window is opened.
                Dim chat As ChatMaster = If(ICHAT_TABS.IsChatFormExsits(u.Key), ICHAT_TABS.GetChatForm(u.Key), ICHAT_TABS.OpenChatWindow(u, Nothing, True, True, False, True, False, False, False))
                If chat Is Nothing Then Return
                ' Each chosen file is sent on its own through the chat's drop-file path.
                For Each f As String In ofd.FileNames
                    chat.SendDropFile(f)
                Next
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both menus that carry this option, the list menu and the Recent tab's menu, are kept in
    ''' step. The value is saved to the database, and the list is reloaded only when the Recent tab
    ''' is showing.
    ''' </summary>
    Private Sub ToggleShowOnlyOpenedChats()
        SHOWONLY_OPENEDCHATS = Not SHOWONLY_OPENEDCHATS
        mnuShowOnlyOpenedChats.Checked = SHOWONLY_OPENEDCHATS
        mnuShowOpenedChat.Checked = SHOWONLY_OPENEDCHATS
        OMDB.SaveSettingstoDB("ShowOnlyOpenedChats", SHOWONLY_OPENEDCHATS.ToString())
        If RECENT_TAB_SELECTED Then ShowRecentUsers("")
    End Sub

    Private Sub mnuShowOnlyOpenedChats_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuShowOnlyOpenedChats.Click, mnuShowOpenedChat.Click
        Try
            ToggleShowOnlyOpenedChats()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuShowProfilePicture_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuShowProfilePicture.Click
        Try
            ' The flag is flipped and saved first, so ShowProfilePicture and Reloadusers read the
            ' new value.
            HIDE_PHOTO = Not HIDE_PHOTO
            UserSettings.ToggleHidePhoto(HIDE_PHOTO)
            ShowProfilePicture()
            Reloadusers()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuWindowView_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPopup.Click, mnuTabbed.Click, mnuTiles.Click
        Try
            ' The sender decides the view: mnuPopup gives Popup, mnuTiles gives Tiles, and
            ' anything else gives Tabbed.
            Dim view As WindowViewType = If(sender Is mnuPopup, WindowViewType.Popup, If(sender Is mnuTiles, WindowViewType.Tiles, WindowViewType.Tabbed))
            SaveDisplayOptions(view.ToString(), "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblNouser_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles lblNouser.MouseClick
        Try
            ' The label shown for an empty list opens the same list menu as the empty part of the
            ' main grid.
            If e.Button = MouseButtons.Right Then
                SelIndex = -1
                ShowUserMenu(dgvUsers, Nothing)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Tabs"

    Private Sub lblAllUser_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblAllUser.Click
        ' ALL_USERS_TAB_SELECTED can still be set while Recent is open. So the click is ignored
        ' only when All Users is really the open tab.
        If ALL_USERS_TAB_SELECTED AndAlso Not RECENT_TAB_SELECTED Then Return
        ShowAllUsers()
        RaiseTabChangedEvent()
    End Sub

    Private Sub lblFavouriteUser_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblFavouriteUser.Click
        ' The favourites are reloaded on every click, even when that tab is already open.
        ShowFavouriteUsers(False)
        RaiseTabChangedEvent()
    End Sub

    ' A click on the Recent tab when it is already open offers "Show only opened chats".
    Private Sub lblRecent_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblRecent.Click
        ' A second click on the open Recent tab opens a small menu under the label instead of
        ' reloading.
        If RECENT_TAB_SELECTED Then
            mnuShowOpenedChat.Checked = SHOWONLY_OPENEDCHATS
            mnuShowOpenedChats.Show(lblRecent, New Point(0, lblRecent.Height))
            Return
        End If
        ShowRecentUsers("")
        RaiseTabChangedEvent()
    End Sub

    Private Sub TabLabel_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles lblAllUser.MouseHover, lblFavouriteUser.MouseHover, lblRecent.MouseHover
        CType(sender, Label).Cursor = Cursors.Hand
    End Sub

    Private Sub TabLabel_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles lblAllUser.MouseLeave, lblFavouriteUser.MouseLeave, lblRecent.MouseLeave
        CType(sender, Label).Cursor = Cursors.Default
    End Sub

    ' The open tab is underlined in its colour.
    Private Sub TabLabel_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles lblAllUser.Paint, lblFavouriteUser.Paint, lblRecent.Paint
        Dim lbl As Label = CType(sender, Label)
        ' Recent wins first, then All Users, and the favourites tab counts as open when neither
        ' flag is set. Example: ALL = True and RECENT = True underline only Recent.
        Dim selected As Boolean = If(lbl Is lblRecent, RECENT_TAB_SELECTED, If(lbl Is lblAllUser, ALL_USERS_TAB_SELECTED AndAlso Not RECENT_TAB_SELECTED, Not ALL_USERS_TAB_SELECTED AndAlso Not RECENT_TAB_SELECTED))
        If Not selected Then Return
        Using b As New SolidBrush(lbl.ForeColor)
            ' The underline is a 3-pixel bar along the bottom edge of the label.
            e.Graphics.FillRectangle(b, 0, lbl.Height - 3, lbl.Width, 3)
        End Using
    End Sub

#End Region

End Class
