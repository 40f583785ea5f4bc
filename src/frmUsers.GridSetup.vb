' Builds the user list window's grids and context menus. The custom status and preset message
' menus are filled from stored entries, and each menu ends with a fixed item that opens settings.
' InitializeUserGrid registers the default group counters, prepares the keyed userstable and binds
' the main grid to it in virtual mode with a single text-and-image column. LoadCurrentUser then
' applies saved favourites and sort order and adds the signed-in user's header and user rows. The
' Filter methods append chat room, custom group and department rows to the search grid and bump
' the "F" counters that CreateDefaultGroups registered. GroupCollection counts, SORT_VIEW and
' HIDE_PHOTO are shared state that several of these methods read and write.
Imports System.IO
Imports OM.Common
Imports OM.Common.Func
Imports OM.Common.Modcommon
Imports OM.User

Partial Public Class frmUsers
    Inherits Form

    ''' <summary>
    ''' Rebuilds the custom status menu from scratch. It adds one item per stored custom status,
    ''' then a separator when at least one exists, then the "Custom..." entry. A failure while
    ''' loading is logged by the inner Catch. That also skips the "Custom..." entry, but layout is
    ''' still resumed.
    ''' </summary>
    Public Sub LoadCustomStatus()
        Try
            mnuCustomStatus.SuspendLayout()
            mnuCustomStatus.Items.Clear()
            Try
                Dim QuickNotes = OMDB.GetCustomStatus()
                If QuickNotes IsNot Nothing Then
                    For Each RowView As OM.OMDB.DTO.CustomStatus In QuickNotes
                        ' Every stored status item sends its clicks to CustomStatus_click, the
                        ' same handler as the "Custom..." entry.
                        mnuCustomStatus.Items.Add(New GroupToolStripMenuItem(RowView.ReplyMessage, RowView.Status, False, AddressOf CustomStatus_click, RowView.ChatWindow))
                    Next

                    ' With no stored statuses there is no separator, so the menu holds only the
                    ' "Custom..." entry.
                    If QuickNotes.Count > 0 Then
                        mnuCustomStatus.Items.Add(New ToolStripSeparator())
                    End If
                End If

                ' CustomStatus_click tells this entry apart from stored statuses only by comparing
                ' its text with the translated "Custom..." label.
                mnuCustomStatus.Items.Add(New GroupToolStripMenuItem("", ChangeLanguageForText("Custom..."), False, AddressOf CustomStatus_click))
            Catch ex As Exception
                LogData("LoadCustomStatus", ex)
            End Try
            mnuCustomStatus.ResumeLayout()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Handles clicks on both kinds of custom status items. A stored status whose text equals the
    ''' translated "Custom..." label would also open settings instead of being applied.
    ''' </summary>
    Private Sub CustomStatus_click(sender As Object, e As EventArgs)
        Try
            Dim clickedMenuItem = CType(sender, GroupToolStripMenuItem)
            If clickedMenuItem.Text.Equals(ChangeLanguageForText("Custom...")) Then
                ' SHOWCUSTOMSTATUS is raised only around the ShowSettingsForm call and cleared
                ' immediately after it returns.
                SHOWCUSTOMSTATUS = True
                frmMain.ShowSettingsForm()
                SHOWCUSTOMSTATUS = False

            Else
                ' The chosen text is written to both Text and Tag of the personal message box
                ' before ChangePersonalMessage sends it on.
                frmMain.txtPersonalmsg.Text = clickedMenuItem.Text
                frmMain.txtPersonalmsg.Tag = clickedMenuItem.Text
                frmMain.ChangePersonalMessage(clickedMenuItem.Text)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Labels are left unchanged when OM_LANGUAGE is exactly "English", since String.Equals is
    ''' case-sensitive. In every other case, each menu and label gets the translation of its English
    ''' text.
    ''' </summary>
    Private Sub ChangeLanguage()
        Try
            If OM_LANGUAGE.Equals("English") Then
                Return
            End If
            mnuNewGroup.Text = ChangeLanguageForText("New Group")
            mnuExpandall.Text = ChangeLanguageForText("Expand All")
            mnuCollapseall.Text = ChangeLanguageForText("Collapse All")
            mnuSendClipboardText.Text = ChangeLanguageForText("Send Clipboard Text")
            mnuChat.Text = ChangeLanguageForText("Chat")
            mnuSend.Text = ChangeLanguageForText("Send")
            mnuAnnouncementS.Text = ChangeLanguageForText("Announcement")
            mnuMailS.Text = ChangeLanguageForText("Mail")
            mnuFileS.Text = ChangeLanguageForText("File")
            lblFavouriteUser.Text = ChangeLanguageForText("My")
            SetNoUserText()
            lblAllUser.Text = ChangeLanguageForText("All")
            mnuGroupChat.Text = ChangeLanguageForText("Group Chat")
            mnuGroupAnnouncement.Text = ChangeLanguageForText("Group Announcement")
            mnuGroupMail.Text = ChangeLanguageForText("Group Mail")
            mnuChatGroups.Text = ChangeLanguageForText("Groups")
            mnuEditGroup.Text = ChangeLanguageForText("Edit Group")
            mnuDeleteGroup.Text = ChangeLanguageForText("Delete Group")
            mnuAlertOnStatusChange.Text = ChangeLanguageForText("Alert On Status Change")
            mnuFavoriteGroup.Text = ChangeLanguageForText("Favorite Department")
            ' Two different menus share the same "Add to..." caption.
            mnuMyGroup.Text = ChangeLanguageForText("Add to...")
            mnuMyFavoriteRoom.Text = ChangeLanguageForText("Add to...")
            mnuSortBy.Text = ChangeLanguageForText("Sort By")
            mnuShowOnlyOpenedChats.Text = ChangeLanguageForText("Show Only Opened Chats")
            mnuSortGroups.Text = ChangeLanguageForText("Departments")
            mnuSortName.Text = ChangeLanguageForText("Name")
            mnuSortGender.Text = ChangeLanguageForText("Gender")
            mnuView.Text = ChangeLanguageForText("View")
            mnuPopup.Text = ChangeLanguageForText("Popup")
            mnuTabbed.Text = ChangeLanguageForText("Tabbed")
            mnuTiles.Text = ChangeLanguageForText("Tiles")
            mnuDarkMode.Text = ChangeLanguageForText("Dark Mode")
            mnuShowProfilePicture.Text = ChangeLanguageForText("Show Profile Picture")
            mnuOpenReceivedFolder.Text = ChangeLanguageForText("Open Received Folder")
            mnuSsettings.Text = ChangeLanguageForText("Settings")
            mnuViewLog.Text = ChangeLanguageForText("View Log")
            mnuSendClipboardImage.Text = ChangeLanguageForText("Send Clipboard Image")
            mnuUserProperties.Text = ChangeLanguageForText("View Profile")
            mnuSignout.Text = ChangeLanguageForText("Signout")
            mnuAddChatRooms.Text = ChangeLanguageForText("Create a Chat Room")
            mnuEditChatRoom.Text = ChangeLanguageForText("Edit Chat Room")
            mnuDeleteChatRoom.Text = ChangeLanguageForText("Remove From Chat Room")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Sends the clicked preset to the active chat. It looks for a one-to-one chat form for
    ''' ActiveChat first. A group chat form is consulted only when no one-to-one form was found.
    ''' </summary>
    Private Sub PresetMsg_click(sender As Object, e As EventArgs)
        Try
            Dim clickedMenuItem = CType(sender, DynamicToolStripMenuItem)
            Dim chtObj As ChatMaster

            If ICHAT_TABS.IsChatFormExsits(ActiveChat) Then
                chtObj = ICHAT_TABS.GetChatForm(ActiveChat)
            End If
            If chtObj Is Nothing Then
                If ICHAT_TABS.IsGroupChatFormExsits(ActiveChat) Then
                    chtObj = ICHAT_TABS.GetGroupChatForm(ActiveChat)
                End If
            End If

            ' The preset sent is whatever object the clicked item carries in its Tag.
            chtObj.SendPresetMessage(clickedMenuItem.Tag)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the settings form with "Display" as the section argument. It is the target of the
    ''' trailing "Preset Settings" menu entry.
    ''' </summary>
    Private Sub Settings_click(sender As Object, e As EventArgs)
        Try
            frmMain.ShowSettingsForm("Display", True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Drops any grid column named "cellgrid" so only the inserted image column is shown. A
    ''' positive rindex scrolls that row to the top. The default 0 leaves scrolling untouched, and
    ''' an index past the last row raises an error that is logged.
    ''' </summary>
    Public Sub RemoveColumninGrid(Optional rindex As Integer = 0)
        Try
            If dgvUsers.Columns.Contains("cellgrid") Then
                dgvUsers.Columns.Remove("cellgrid")
            End If
            If rindex > 0 Then
                dgvUsers.FirstDisplayedScrollingRowIndex = rindex
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Rebuilds the preset message menu the same way as the custom status menu. SuspendLayout and
    ''' ResumeLayout sit outside the Try, so layout resumes even if loading presets fails.
    ''' </summary>
    Public Sub ShowPresetMsgInMenu()
        mnuPresetMsg.SuspendLayout()
        Dim QuickNotes As List(Of OM.OMDB.DTO.PresetMessage)
        Try
            mnuPresetMsg.Items.Clear()
            QuickNotes = Actions.GetPresetMessages()
            For Each RowView As OM.OMDB.DTO.PresetMessage In QuickNotes
                mnuPresetMsg.Items.Add(New DynamicToolStripMenuItem(RowView.ShortcutKey, RowView.PresetMsg, RowView.InstantSend, AddressOf PresetMsg_click))
            Next

            ' The menu was cleared just above, so this count equals the number of presets. With no
            ' presets there is no separator before the settings entry.
            If mnuPresetMsg.Items.Count > 0 Then
                mnuPresetMsg.Items.Add(New ToolStripSeparator())
            End If
            ' The trailing "Preset Settings" entry routes to Settings_click, not PresetMsg_click.
            mnuPresetMsg.Items.Add(New DynamicToolStripMenuItem("", ChangeLanguageForText("Preset Settings"), "", AddressOf Settings_click))
        Catch ex As Exception
            LogData("ShowPresetMsgInMenu", ex)
        End Try
        mnuPresetMsg.ResumeLayout()
    End Sub
    ''' <summary>
    ''' Prepares the signed-in user's own entry in the main list. It restores favourites and sort
    ''' order from saved settings, adds a group header row when needed, then adds the user row and
    ''' bumps the group count. Errors in the settings part are logged separately, so the rows are
    ''' still added.
    ''' </summary>
    Public Sub LoadCurrentUser()
        Dim groupname As String = String.Empty
        Dim grpRow As Integer
        Dim groupid As Short
        Try


            Dim usersStatus = ExClient.Client()
            Try
                ' When no presence data has arrived, photos are forced hidden; the saved choice
                ' stays, and ChangeHidePhoto reads it back once presence arrives.
                If Not usersStatus.ReceivedPresense Then
                    If (HIDE_PHOTO = False) Then
                        HIDE_PHOTO = True
                    End If

                End If
                ' Favourites are handed to FavouriteHelper before any row is added.
                Dim FavouriteGroup As FavouriteGroups = UserSettings.GetFavouriteGroups()
                If FavouriteGroup IsNot Nothing Then
                    FavouriteHelper.SetFavouriteGroups(FavouriteGroup.bge)
                End If

                Dim sts As SortOptions = UserSettings.GetSortOptions()
                If sts IsNot Nothing Then
                    ' Only Groups and Name sort types are applied. Any other value leaves
                    ' SORT_VIEW and the menu check marks as they were.
                    Select Case sts.sorttype

                        Case SortType.Groups
                            SORT_VIEW = SortType.Groups
                            mnuSortGroups.Checked = True
                        Case SortType.Name
                            SORT_VIEW = SortType.Name
                            mnuSortName.Checked = True
                    End Select
                End If
            Catch exp As Exception
                LogData("LoadCurrentUser1", exp)
            End Try

            ToggleUserToolTip()

            frmMain.lblUsername.Text = usersStatus.Displayname

            ' The user's own status is set to Online before the row is built, so the row is added
            ' as Online.
            usersStatus.UserStatus = OM.Packet.protocol.client.ShowType.Online
            grpRow = dgvUsers.RowCount

            ' In Groups view, a header row ("G", status -1) is added for the user's own
            ' department, and that group's online and offline counters are reset to zero. In Name
            ' view, the online users header is added only if it is not already present.
            If SORT_VIEW = SortType.Groups Then

                AddUserToDataTable(usersStatus.Groupname, "G", -1)
                Dim uGroup As UserGroup = GroupCollection.GetGroup(usersStatus.Groupname)
                If uGroup IsNot Nothing Then
                    uGroup.UsersListCount = 0
                    uGroup.OfflineUsersListCount = 0
                End If
                grpRow += 1
            ElseIf SORT_VIEW = SortType.Name AndAlso Not IsGroupExists(ConstGroupOnlineUsers, groupid) Then
                groupname = ConstGroupOnlineUsers
                AddUserToDataTable(groupname, "G", -1)
                Dim uGroup As UserGroup = GroupCollection.GetGroup(ConstGroupOnlineUsers)
                If uGroup IsNot Nothing Then
                    uGroup.UsersListCount = 0
                End If
                ' The online users counter ends at 1, which counts the signed-in user about to be
                ' added below it.
                GroupCollection.GetGroup(ConstGroupOnlineUsers).UsersListCount = 1
            End If

            Dim personalmsg As String = String.Empty
            Dim orgPersonalmsg As String = ""

            If usersStatus.PersonalMessage = Nothing Then
            Else
                personalmsg = usersStatus.PersonalMessage
            End If
            ' The last value stored with the user row is the group the row sits under. That is the
            ' online users group in Name view, otherwise the user's department.
            If SORT_VIEW = SortType.Name Then
                orgPersonalmsg = ConstGroupOnlineUsers
            Else
                orgPersonalmsg = usersStatus.Groupname
            End If

            AddUserToDataTable(usersStatus.Displayname, "U", usersStatus.UserStatus, usersStatus.UserKey, orgPersonalmsg)
            ' The department count is increased in both views, even in Name view where the row
            ' sits under the online users header.
            IncreaseGroupCount(usersStatus.Groupname)
            grpRow += 1

            ' Forces a repaint so the rows just added to the bound table are drawn.
            dgvUsers.Invalidate()

            ' When an idle time is set and a database is present, idle detection is saved as
            ' enabled with that number of minutes.
            If IDLE_MIN.Equals("") = False AndAlso OMDB IsNot Nothing Then
                OMDB.SaveSettingstoDB("chkIdle", True)
                OMDB.SaveSettingstoDB("cboIdle", IDLE_MIN)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Gives the search grid one text-and-image column at position 0 and sorts it ascending by that
    ''' column.
    ''' </summary>
    Private Sub InitializeFilterUserGrid()
        Try
            Dim txtCol As New TextAndImageColumn()
            txtCol.Image = My.Resources.arrow_new_down2
            txtCol.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            txtCol.ReadOnly = True
            txtCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            dgvFilterUsers.Columns.Insert(0, txtCol)
            dgvFilterUsers.Sort(dgvFilterUsers.Columns(0), System.ComponentModel.ListSortDirection.Ascending)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gives each table a single "cellgrid" column that is also its primary key. A second row with
    ''' the same cellgrid value is rejected by the table. The column count check makes repeated
    ''' calls add nothing.
    ''' </summary>
    Public Sub InitializeUserTable()
        Try
            If userstable.Columns.Count = 0 Then
                userstable.Columns.Add("cellgrid")
                Dim keyColumn As DataColumn() = {userstable.Columns("cellgrid")}
                userstable.PrimaryKey = keyColumn
            End If

            If Hideuserstable.Columns.Count = 0 Then
                Hideuserstable.Columns.Add("cellgrid")
                Dim keyColumns As DataColumn() = {Hideuserstable.Columns("cellgrid")}
                Hideuserstable.PrimaryKey = keyColumns
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the saved hide-photo choice, replacing the forced hide that LoadCurrentUser applies
    ''' while no presence data has arrived.
    ''' </summary>
    Public Sub ChangeHidePhoto()
        Try

            HIDE_PHOTO = UserSettings.GetDisplayOptions().HidePhoto


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets up the main grid in a fixed order: default groups, then the table, then binding, then
    ''' the display column. AutoGenerateColumns is turned off before DataSource is set, so binding
    ''' does not create a column per table field.
    ''' </summary>
    Public Sub InitializeUserGrid(Optional ByVal addgroups As Boolean = True)
        Try
            If addgroups Then
                CreateDefaultGroups()
            End If
            dgvUsers.AllowUserToAddRows = False
            dgvUsers.VirtualMode = True
            InitializeUserTable()
            dgvUsers.AutoGenerateColumns = False
            dgvUsers.DataSource = userstable
            Dim txtCol As New TextAndImageColumn()
            txtCol.Image = My.Resources.arrow_new_down2
            txtCol.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            txtCol.ReadOnly = True
            ' New rows in the main grid start 20 pixels high.
            dgvUsers.RowTemplate.Height = 20
            txtCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            dgvUsers.Columns.Insert(0, txtCol)

            ' Passing 0 removes any leftover "cellgrid" column without scrolling.
            RemoveColumninGrid(0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Does nothing for a name that is already registered, so repeat calls keep the existing
    ''' counter.
    ''' </summary>
    Public Sub AddUserGroup(ByVal groupName As String)
        Try
            If GroupCollection.CheckGroupExists(groupName) Then
                Return
            End If
            Dim group As New UserGroup
            group.Groupname = groupName
            group.UsersListCount = 0
            GroupCollection.Add(groupName, group)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Registers the offline, online and chat room groups, each with an "F" twin. The twins hold
    ''' the search grid counts. Custom groups get only the "F" counter, which
    ''' AddFilterCustomGroupsToGrid increments.
    ''' </summary>
    Private Sub CreateDefaultGroups()
        Try
            AddUserGroup(ConstGroupOfflineUsers)
            AddUserGroup(ConstGroupOfflineUsers & "F")
            AddUserGroup(ConstGroupOnlineUsers)
            AddUserGroup(ConstGroupOnlineUsers & "F")
            AddUserGroup(ConstGroupChatRooms)
            AddUserGroup(ConstGroupChatRooms & "F")
            AddUserGroup(ConstGroupGroups & "F")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the search view if it is open, then removes the chat room's "CU" row. The chat rooms
    ''' count is lowered only while it is above zero, so it never goes negative.
    ''' </summary>
    Public Sub DeleteChatRoomInGrid(oldchatroomkey As String)
        Try
            Dim groupname As String = String.Empty
            If dgvFilterUsers.Visible Then
                frmMain.HideSearch(False)
            End If
            RemoveUserFromDataTable(oldchatroomkey, "CU")
            If GroupCollection.GetGroup(ConstGroupChatRooms) IsNot Nothing Then
                If GroupCollection.GetGroup(ConstGroupChatRooms).UsersListCount > 0 Then
                    GroupCollection.GetGroup(ConstGroupChatRooms).UsersListCount -= 1
                    ChangeChatRoomsCount(dgvUsers, -1)
                End If
            End If

        Catch ex As Exception
            LogData("DeleteChatRoomInGrid", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Refreshes the changed user's photo in the chat tab and recent list, then repaints that
    ''' user's cell by key.
    ''' </summary>
    Public Sub ChangeUserDetailfromServer(ruser As LUser)
        Try
            ChangePhotoInChatTab(ruser)
            ChangePhotoInRecentGrid(ruser)
            UpdateCellValue(ruser.Key)
        Catch ex As Exception
            LogData("ChangeUserDetailfromServer", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Applies a chat room's new name, role, member count, leave flag and photo to its recent
    ''' entry, if one exists. It then rewrites the room's table row, repaints it and re-sorts the
    ''' grid. Without a stored profile for photokey the default hash image is used.
    ''' </summary>
    Public Sub EditChatRoomsInGrid(chatroomkey As String, oldchatroomname As String, newchatroomname As String, Optional role As String = "", Optional userscount As String = "", Optional isnotify As Boolean = True, Optional leavechatroom As Boolean = True, Optional photokey As String = "")
        Try
            Dim groupname As String = String.Empty
            Dim rows As Integer = dgvUsers.Rows.Count
            Dim rch As RecentInfo = RecentCollection.GetRecent(chatroomkey)

            If rch IsNot Nothing Then
                rch.ChatRoomName = newchatroomname
                rch.role = role
                rch.chatroomUserscount = userscount
                rch.LeaveChatroom = leavechatroom
                If RoomProfileHelper.ProfileExists(photokey) = False Then
                    rch.cellImg = My.Resources.c_hash
                Else
                    ' Stored room photos are loaded from the small photo folder and cropped to a
                    ' 21-pixel circle.
                    rch.cellImg = OM.Common.Modcommon.CropToCircle(OM.Common.Modcommon.ImageFromFile(Path.Combine(Modcommon.CHATROOM_PHOTO_SMALL_PATH, photokey)), 21)

                End If
            End If
            Dim groupchatroomchange As String = "Chat Rooms"
            ' The row keyed by chatroomkey is replaced with a value built from the new name, the
            ' "CU" tag, status "-1", the key and the "Chat Rooms" group.
            ChangeUserTable(chatroomkey, JoinValuesOfDataTable(newchatroomname, "CU", "-1", chatroomkey, groupchatroomchange))
            UpdateCellValue(chatroomkey)
            SortGrid()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Appends one chat room row to the search grid. The row text is the room name and key, each
    ''' followed by TEXT_SEPARATOR. The cell carries the room's id, role, member count and leave
    ''' flag, and the "F" chat room counter is bumped.
    ''' </summary>
    Public Sub AddFilterChatRoomsToGrid(chatroomkey As String, chatroomname As String, cid As Long, role As String, userscount As String, isnotify As Boolean, leavechatroom As Boolean, photokey As String)
        Try
            Dim groupname As String = String.Empty

            Dim rows As Integer = dgvFilterUsers.Rows.Count
            Dim photoImg As Image

            dgvFilterUsers.Rows.Add(New String() {$"{chatroomname}{TEXT_SEPARATOR}{chatroomkey}{TEXT_SEPARATOR}"})

            If RoomProfileHelper.ProfileExists(photokey) = False Then
                photoImg = My.Resources.c_hash
            Else
                photoImg = OM.Common.Modcommon.CropToCircle(OM.Common.Modcommon.ImageFromFile(Path.Combine(Modcommon.CHATROOM_PHOTO_SMALL_PATH, photokey)), 21)

            End If

            ' rows was read before Add, so it is the new row's index. With 3 existing rows the new
            ' row is index 3.
            dgvFilterUsers.Rows(rows).Height = 54
            ' Changing the template makes later search rows 54 high as well, unless a method sets
            ' its own height.
            dgvFilterUsers.RowTemplate.Height = 54
            dgvFilterUsers(0, rows).ReadOnly = True
            Dim dgvCell = CType(dgvFilterUsers(0, rows), TextAndImageCell)

            dgvCell.Image = photoImg
            dgvCell.Tag = "CU"
            dgvCell.User = True
            dgvCell.GroupName = "Chat Rooms"
            ' cid is narrowed to Integer. A value outside Integer range raises OverflowException,
            ' which is logged after the row has already been added.
            dgvCell.chatroomid = CInt(cid)
            dgvCell.chatroomUserscount = userscount
            dgvCell.role = role
            dgvCell.ckey = chatroomkey
            dgvCell.LeaveChatroom = leavechatroom
            dgvCell.status = OM.User.UserStatus.Online
            dgvCell.ToolTipText = String.Empty
            ' This counter is registered by CreateDefaultGroups, which has to run before rows are
            ' added here.
            GroupCollection.GetGroup(ConstGroupChatRooms & "F").UsersListCount += 1

            ChangeFilterChatRoomsCount(rows)
            SortFilterGrid()

        Catch ex As Exception
            LogData("AddChatRoomsToGrid", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends a custom group row to the search grid with the group icon, grey group font and "CG"
    ''' tag. The "F" groups counter is increased only when that group is registered.
    ''' </summary>
    Public Sub AddFilterCustomGroupsToGrid(customgroupid As String, customgroupname As String, userscount As String)
        Try
            Dim rows As Integer = dgvFilterUsers.Rows.Count
            dgvFilterUsers.Rows.Add(New String() {customgroupname})
            Dim grouptypefont As Font = OM.Common.Template.USER_GROUP_FONT

            dgvFilterUsers.Rows(rows).Height = 54
            dgvFilterUsers(0, rows).ReadOnly = True
            dgvFilterUsers(0, rows).Style.ForeColor = Color.FromArgb(124, 119, 119)
            dgvFilterUsers(0, rows).Style.Font = grouptypefont
            ' The TextAndImageCell cast relies on the grid's only column being the
            ' TextAndImageColumn inserted by InitializeFilterUserGrid.
            Dim dgvCell = CType(dgvFilterUsers(0, rows), TextAndImageCell)
            dgvCell.ToolTipText = String.Empty
            dgvCell.Image = My.Resources.c_gc
            dgvCell.chatroomUserscount = userscount
            dgvCell.CustomGroupId = customgroupid
            dgvCell.CustomChatGroupName = customgroupname
            dgvCell.Tag = "CG"
            dgvCell.User = True
            dgvCell.GroupName = ConstGroupGroups
            Dim group As GroupInfo = GroupCollection.GetGroup(ConstGroupGroups & "F")
            If group IsNot Nothing Then

                group.UsersListCount += 1
            End If
            ChangeFilterCustomGroupsCount(rows)

            SortFilterGrid()

        Catch ex As Exception
            LogData("AddChatRoomsToGrid", ex)
        End Try

    End Sub
    ''' <summary>
    ''' Adds a department header to the search grid followed by its visible members. The header
    ''' count includes users hidden by CheckHideUser. For example, 5 members with 2 hidden show
    ''' "(5)" on the header but add only 3 user rows.
    ''' </summary>
    Public Sub AddFilterDepartmentsToGrid(groupname As String)

        Try
            Dim rows As Integer = dgvFilterUsers.Rows.Count
            Dim userlist As List(Of UserInfo) = UserCollection.GetUsers().ToList()
            If userlist IsNot Nothing Then
                userlist = userlist.Where(Function(usr) usr.Groupname = groupname).ToList()
            End If
            Dim group As UserGroup = GroupCollection.GetGroup(groupname)
            dgvFilterUsers.Rows.Add(New String() {groupname & " (" & userlist.Count & ")"})
            Dim grouptypefont As Font = OM.Common.Template.USER_GROUP_FONT

            ' Department headers are 20 pixels high, unlike the 54-pixel room and custom group
            ' rows.
            dgvFilterUsers.Rows(rows).Height = 20
            dgvFilterUsers(0, rows).ReadOnly = True
            dgvFilterUsers(0, rows).Style.ForeColor = Color.FromArgb(124, 119, 119)
            dgvFilterUsers(0, rows).Style.Font = grouptypefont
            Dim dgvCell = CType(dgvFilterUsers(0, rows), TextAndImageCell)
            dgvCell.ToolTipText = String.Empty
            dgvCell.Image = My.Resources.arrow_new_down2
            dgvCell.GroupName = groupname
            ' A header is marked by status -1, the "G" tag and User set to False, the same markers
            ' LoadCurrentUser passes for its header rows.
            dgvCell.status = -1
            dgvCell.Tag = "G"
            dgvCell.User = False
            dgvCell.GroupName = groupname
            For Each userItem As User In userlist
                Dim ch = Actions.CheckHideUser(userItem.UserId, userItem.Groupname)
                If ch = False Then
                    AddFilterGroupUsersToGrid(userItem)
                End If
            Next
            ' The search grid is sorted once after the header and its users are added.
            SortFilterGrid()

        Catch ex As Exception
            LogData("AddFilterDepartmentsToGrid", ex)

        End Try
    End Sub

End Class
