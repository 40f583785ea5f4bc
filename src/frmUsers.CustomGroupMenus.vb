' Shows and hides rows in the user grids by group, builds the custom-group menus, adds the
' selected user or chat room to a group, fills the favourites view with custom groups, starts a
' group chat with a custom group's members, and builds tooltip text and status icons for user
' cells. Menu items carry a group id, which the click handlers read back to decide which group to
' act on. The methods share the form's grids (dgvUsers, dgvFilterUsers), the selected row SelIndex
' and the tab flags SHOW_FAVOURITE_USERS, RECENT_TAB_SELECTED and ALL_USERS_TAB_SELECTED. Showing
' a group also takes it out of HideGroupHelper's hidden list and saves that list as the
' "HideGroups" setting.
Imports OMChatCmd
Imports OM.Common
Imports OM.Client
Imports OM.User
Imports OM.Plugin
Imports OM.Packet
Imports OM.OMDB
Imports OM.OMDB.DTO

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Makes the rows of one group visible. With the filter grid hidden, the work goes to
    ''' ExpandUserInDataTable. Otherwise the rows of dgv are walked and matching rows are shown and
    ''' expanded. index follows the For Each by hand, so every path through the loop body, including
    ''' each Continue For, must increment it or later rows get the wrong cell.
    ''' </summary>
    Private Function ShowUserRow(ByVal dgv As DataGridView, ByVal group As String)
        Try

            Dim index As Integer = 0
            Dim settingsList As List(Of Settings) = New List(Of Settings)
            If dgvFilterUsers.Visible = False Then
                If group.Equals("Offline Users") Then
                    ' "Offline Users" is shown through the _hideofflineusers flag and not through
                    ' the hidden-group list, which is why every HideGroupHelper removal below
                    ' excludes it.
                    _hideofflineusers = False
                End If
                ' Removing the group from the hidden list and saving it keeps the expanded state
                ' after the settings are reloaded.
                If (HideGroupHelper.CheckGroupExists(group) AndAlso Not group.Equals("Offline Users")) Then
                    HideGroupHelper.RemoveGroup(group)
                    settingsList.Add(New Settings() With {.Type = "HideGroups", .BigValue = HideGroupHelper.GetGroups()})
                    Modcommon.OMDB.SaveSettings(settingsList)
                End If

                ExpandUserInDataTable(group)
            Else

                Dim textImageCell As TextAndImageCell
                Dim gname As String
                ' The online groups match rows tagged "U" for a user. The row is shown for the
                ' signed-in user and for any user that Actions.CheckHideUser does not report as
                ' hidden (False means visible).
                If group = "Online Users" OrElse group = "Online UsersF" Then

                    For Each drow As DataGridViewRow In dgv.Rows
                        textImageCell = dgv(0, index)
                        If textImageCell.Tag = "U" AndAlso textImageCell.User Then
                            Dim user As LUser = UserCollection.GetUser(textImageCell.UserId)
                            ' Cells whose user id is no longer in UserCollection are skipped, not
                            ' shown.
                            If user Is Nothing Then
                                index += 1
                                Continue For
                            End If
                            If ExClient.Client().UserId = user.UserId OrElse Actions.CheckHideUser(user.UserId, user.Groupname) = False Then
                                dgv.Rows(index).Visible = True
                                textImageCell.Expand = True
                                If (HideGroupHelper.CheckGroupExists(group) AndAlso Not group.Equals("Offline Users")) Then
                                    HideGroupHelper.RemoveGroup(group)
                                    settingsList.Add(New Settings() With {.Type = "HideGroups", .BigValue = HideGroupHelper.GetGroups()})
                                    Modcommon.OMDB.SaveSettings(settingsList)
                                End If
                            End If
                        End If
                        index += 1
                    Next
                Else
                    Dim showFavUsers As Boolean = False
                    ' In favourites mode, rows are grouped by their custom chat group and not by
                    ' their server group.
                    If (SHOW_FAVOURITE_USERS AndAlso Not dgvFilterUsers.Visible AndAlso Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED) Then
                        showFavUsers = True
                    End If
                    For Each drow As DataGridViewRow In dgv.Rows
                        textImageCell = dgv(0, index)
                        gname = textImageCell.GroupName
                        ' A cell with an empty CustomGroupId keeps its normal GroupName even in
                        ' favourites mode.
                        If (showFavUsers AndAlso Not textImageCell.CustomGroupId.Equals("")) Then
                            gname = textImageCell.CustomChatGroupName
                        End If

                        ' The user branch runs only outside favourites mode, for user cells whose
                        ' trimmed group name equals the requested group.
                        If gname.Trim.Equals(group) AndAlso textImageCell.User AndAlso Not showFavUsers Then
                            Dim user As LUser = UserCollection.GetUser(textImageCell.UserId)
                            If user Is Nothing Then
                                ' Chat room, group and department entries have no UserCollection
                                ' record. They are still shown and expanded, provided their
                                ' GroupName is one of these three fixed names.
                                If (textImageCell.GroupName.Equals("Chat Rooms") OrElse textImageCell.GroupName.Equals("Groups") OrElse textImageCell.GroupName.Equals("Departments")) Then
                                    dgv.Rows(index).Visible = True
                                    textImageCell.Expand = True
                                    index += 1
                                    If (HideGroupHelper.CheckGroupExists(group) AndAlso Not group.Equals("Offline Users")) Then
                                        HideGroupHelper.RemoveGroup(group)
                                        settingsList.Add(New Settings() With {.Type = "HideGroups", .BigValue = HideGroupHelper.GetGroups()})
                                        Modcommon.OMDB.SaveSettings(settingsList)
                                    End If
                                    Continue For
                                End If
                            End If
                            If user Is Nothing Then
                                index += 1
                                Continue For
                            End If
                            If ExClient.Client().UserId = user.UserId OrElse Actions.CheckHideUser(user.UserId, user.Groupname) = False Then
                                dgv.Rows(index).Visible = True
                                ' In favourites mode the cell text is rebuilt from the live user
                                ' record. It holds name, status, personal message and key, each
                                ' followed by TEXT_SEPARATOR, so the string ends with a separator.
                                If SHOW_FAVOURITE_USERS AndAlso Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED Then
                                    textImageCell.status = user.UserStatus
                                    textImageCell.Value = user.Name & TEXT_SEPARATOR & user.UserStatus.ToString & TEXT_SEPARATOR & user.PersonalMessage & TEXT_SEPARATOR & user.Key & TEXT_SEPARATOR
                                End If
                                textImageCell.Expand = True
                                If (HideGroupHelper.CheckGroupExists(group) AndAlso Not group.Equals("Offline Users")) Then
                                    HideGroupHelper.RemoveGroup(group)
                                    settingsList.Add(New Settings() With {.Type = "HideGroups", .BigValue = HideGroupHelper.GetGroups()})
                                    Modcommon.OMDB.SaveSettings(settingsList)
                                End If
                            End If
                        Else
                            If (HideGroupHelper.CheckGroupExists(group) AndAlso Not group.Equals("Offline Users")) Then
                                HideGroupHelper.RemoveGroup(group)
                                settingsList.Add(New Settings() With {.Type = "HideGroups", .BigValue = HideGroupHelper.GetGroups()})
                                Modcommon.OMDB.SaveSettings(settingsList)
                            End If
                            ' Shows rows tagged "OU" or "U" in the group, "CU" rows whose custom
                            ' chat group matches, and any other row whose custom chat group
                            ' matches. Only the last kind is also marked expanded.
                            If gname.Trim.Equals(group) AndAlso textImageCell.User AndAlso (textImageCell.Tag = "OU" OrElse textImageCell.Tag = "U") Then
                                dgv.Rows(index).Visible = True
                            ElseIf textImageCell.User AndAlso textImageCell.Tag = "CU" AndAlso textImageCell.CustomChatGroupName.Equals(group) Then
                                dgv.Rows(index).Visible = True
                            Else
                                If textImageCell.CustomChatGroupName.Equals(group) Then
                                    dgv.Rows(index).Visible = True
                                    textImageCell.Expand = True
                                End If
                            End If
                        End If

                        index += 1


                    Next
                End If
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the chat-groups menu from the local database. Each item is tagged with
    ''' CustomGroupID and labelled with its member count, e.g. a group "Team" with three
    ''' CustomGroupUser rows shows as "Team (3)".
    ''' </summary>
    Private Sub LoadCustomGroupsMenu()
        Try
            mnuChatGroups.DropDownItems.Clear()

            Dim CustomGroups As List(Of CustomGroup) = Modcommon.OMDB.GetCustomGroups()
            If CustomGroups.Count = 0 Then
                ' The placeholder's text is "None", which CustomGroupName_click checks so that
                ' clicking it does nothing.
                mnuChatGroups.DropDownItems.Add(New GroupToolStripMenuItem("None", "None", False, New EventHandler(AddressOf CustomGroupName_click), "", ""))
            End If
            Dim cuserList As List(Of CustomGroupUser) = Modcommon.OMDB.GetCustomGroupUsers()

            Dim filteredCouseResult As List(Of CustomGroupUser)
            For Each cust As CustomGroup In CustomGroups
                ' Members are counted by matching CustomGroupID against the group's local
                ' CustomGroupID. LoadMyGroupMenus instead matches against ServerCustomGroupID.
                filteredCouseResult = cuserList.Where(Function(i) i.CustomGroupID = cust.CustomGroupID).ToList()
                mnuChatGroups.DropDownItems.Add(New GroupToolStripMenuItem(cust.CustomGroupID, CStr(cust.CustomGroupName & " (" & filteredCouseResult.Count & ")"), False, New EventHandler(AddressOf CustomGroupName_click), "", ""))

            Next
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills a context menu with the groups the selected user or chat room can be added to. A
    ''' non-empty chatroomKey restricts the list to GetDefaultCustomGroup. An item is checked when
    ''' the entry already belongs to that group.
    ''' </summary>
    Private Sub LoadMyGroupMenus(ByVal menu As ToolStripMenuItem, Optional ByVal userID As Long = 0, Optional ByVal chatroomKey As String = "")
        Try

            menu.DropDownItems.Clear()
            Dim cusgroups As List(Of CustomGroup)
            If String.IsNullOrEmpty(chatroomKey) Then
                cusgroups = Modcommon.OMDB.GetAllCustomGroups()
            Else
                cusgroups = Modcommon.OMDB.GetDefaultCustomGroup()
            End If


            ' With no group flagged IsDefault, a "Favorites" item tagged 0 is added. AddToMyGroup
            ' treats id 0 as the favourites path.
            If cusgroups.Where(Function(g) g.IsDefault = True).Count = 0 Then
                menu.DropDownItems.Add(New GroupToolStripMenuItem(0, Modcommon.ChangeLanguageForText("Favorites"), False, New EventHandler(AddressOf AddToMyGroup), "", ""))
            End If

            ' An empty group list leaves just the fallback Favorites item.
            If cusgroups.Count = 0 Then
                Return
            End If

            Dim cusgroupUsers As List(Of CustomGroupUser) = Modcommon.OMDB.GetCustomGroupUsers()


            Dim filteredResult As List(Of CustomGroupUser)
            Dim add As Boolean
            For Each cust As CustomGroup In cusgroups
                add = False
                filteredResult = cusgroupUsers.Where(Function(i) i.CustomGroupID = cust.ServerCustomGroupID).ToList()
                ' A positive userID checks membership of that server user. With userID 0, the item
                ' is checked when the group has any member with a non-empty ckey.
                If userID > 0 Then
                    add = filteredResult.Where(Function(i) i.ServerUserID = userID).Count > 0
                Else
                    add = filteredResult.Where(Function(i) Not i.ckey = "").Count > 0
                End If
                menu.DropDownItems.Add(New GroupToolStripMenuItem(cust.ServerCustomGroupID, CStr(cust.CustomGroupName & " (" & filteredResult.Count & ")"), add, New EventHandler(AddressOf AddToMyGroup), "", ""))

            Next
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handler for the items built by LoadMyGroupMenus. It takes the selected cell from whichever
    ''' grid is visible and reads the group id from the item's Tag. It then either adds the entry to
    ''' favourites (id 0) or sends it to the chosen custom group on the server.
    ''' </summary>
    Private Sub AddToMyGroup(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim item As ToolStripMenuItem = sender
            Dim textImageCell As TextAndImageCell

            If dgvFilterUsers.Visible Then
                If SelIndex <> -1 Then
                    textImageCell = dgvFilterUsers(0, SelIndex)
                End If
            Else
                If SelIndex <> -1 Then
                    textImageCell = dgvUsers(0, SelIndex)
                End If
            End If
            Dim groupid As Long
            ' A Tag that does not parse leaves groupid at 0, which routes to the favourites path.
            Long.TryParse(item.Tag, groupid)

            Dim taskid As String = Func.GetUniqueAlphaNumericID()
            ' ShowFavouriteUsers is registered under a new unique task id, and that id is passed
            ' to each CustomGroupHelper call below.
            ToDoDelegateArgTask.Add(taskid, AddressOf ShowFavouriteUsers)
            ' usrExists is True when the entry is not yet in the group, because the call's result
            ' is negated.
            Dim usrExists As Boolean = Not Modcommon.OMDB.CheckUserExistsInCustomGroup(groupid, textImageCell.UserId, textImageCell.ckey)
            ' A positive UserId identifies a user. Otherwise a non-empty ckey identifies a chat
            ' room. A cell with neither adds nothing.
            If textImageCell.UserId > 0 Then
                If groupid = 0 Then
                    FavouriteHelper.AddFavouriteUsers(CStr(textImageCell.UserId))
                    CustomGroupHelper.AddFavoriteGroup(taskid, groupid)
                Else
                    CustomGroupHelper.AddCustomGroupUsersToServer(taskid, groupid, usrExists, CStr(textImageCell.UserId), "", "")
                End If
            ElseIf Not String.IsNullOrEmpty(textImageCell.ckey) Then
                If groupid = 0 Then
                    FavouriteHelper.AddFavouriteChatRooms(textImageCell.ckey)
                    CustomGroupHelper.AddFavoriteGroup(taskid, groupid)
                Else
                    CustomGroupHelper.AddCustomGroupUsersToServer(taskid, groupid, usrExists, "", "", textImageCell.ckey)
                End If
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' True when GetDataGridViewRow finds a "Favorites" row in the grid. An exception is logged and
    ''' no value is set.
    ''' </summary>
    Public Function CheckDefaultFavoritesGroupExists() As Boolean
        Try
            Dim groupRoot = GetDataGridViewRow("Favorites")
            If Not groupRoot Is Nothing Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Adds every custom group and its visible members to the user grid and returns a token per
    ''' group, "S" &amp; id &amp; ";", e.g. groups 4 and 7 give "S4;S7;". An empty grid is first
    ''' given its columns. When authenticated in the all-users tab, or with favourites off, the
    ''' current user is also loaded and the online count set to 1.
    ''' </summary>
    Private Function ShowCustomGroupsInfavorites() As String
        Try
            Dim groupstring As String = ""
            If (dgvUsers.ColumnCount = 0) Then
                Call InitializeUserGrid(True)
                If (ExClient.Client.Authenticated) Then
                    If ALL_USERS_TAB_SELECTED OrElse Not SHOW_FAVOURITE_USERS Then
                        LoadCurrentUser()
                        GroupCollection.GetGroup("Online Users").UsersCount = 1
                    End If
                End If
            End If

            Dim createdRow As Boolean = True
            ' createdRow is False when a Favorites row already exists, and that value is passed to
            ' every add call below.
            If (CheckDefaultFavoritesGroupExists()) Then createdRow = False

            Dim customGroupUsers As List(Of CustomGroupUser)
            Dim filteredGroupUsers As List(Of CustomGroupUser)
            Dim groups As List(Of CustomGroup) = Modcommon.OMDB.GetCustomGroups()
            customGroupUsers = Modcommon.OMDB.GetCustomGroupUsers()
            For Each group As CustomGroup In groups
                ' A member belongs to the group only when both the Func.HexCode of its group name
                ' and its CustomGroupID match.
                filteredGroupUsers = customGroupUsers.Where(Function(i) Func.HexCode(i.CustomGroupName) = Func.HexCode(group.CustomGroupName) AndAlso i.CustomGroupID = group.CustomGroupID).ToList()

                groupstring = groupstring + "S" & group.CustomGroupID & ";"
                AddCustomChatGrouptoFavorites(group.CustomGroupID, group.CustomGroupName, filteredGroupUsers.Count, createdRow)

                Dim showUser As Boolean = False
                Dim showGroup As Boolean = False
                Dim cuser As LUser = Nothing
                Dim usr As GroupInfo = Nothing
                For Each cusgroupuser As CustomGroupUser In filteredGroupUsers
                    showUser = False
                    showGroup = False
                    ' A ServerUserID of 0 marks a member that is a whole group, looked up by
                    ' GroupName. Any other value is a user, and users missing from UserCollection
                    ' are skipped.
                    If cusgroupuser.ServerUserID = 0 Then
                        usr = GroupCollection.GetGroup(cusgroupuser.GroupName)
                        showGroup = Actions.CheckHideUser(0, usr.Groupname)
                    Else
                        cuser = UserCollection.GetUser(cusgroupuser.ServerUserID)
                        If cuser Is Nothing Then Continue For
                        showUser = Actions.CheckHideUser(cuser.UserId, cuser.Groupname)
                    End If

                    ' Actions.CheckHideUser returns True for hidden entries, so a member is added
                    ' only when neither check hides it.
                    If showUser = False AndAlso showGroup = False Then
                        If cusgroupuser.ServerUserID <> 0 Then
                            Call AddCustomGroupUsersToGrid(cuser, group.CustomGroupID, group.CustomGroupName, createdRow)
                        Else
                            Call AddGroupToFavoriteGrid(usr, group.CustomGroupID, group.CustomGroupName, createdRow)
                        End If
                    End If
                Next

            Next


            Return groupstring
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Opens a new group chat tab on a freshly created room key and invites the online users that
    ''' belong to the custom group. DoEvents lets the form process pending messages after the tab is
    ''' opened and before the invites are sent.
    ''' </summary>
    Private Sub CustomGroupChat(ByVal cusgroupid As Integer)

        Try
            Dim userList As List(Of OM.User.UserInfo) = UserServices.GetUserList
            Dim room As Jid = Modcommon.CreateRoomKey
            Dim currentTab As ChatMaster = Modcommon.ICHAT_TABS.OpenGroupChat(room, True, True, False, True, "")
            System.Windows.Forms.Application.DoEvents()

            Dim customGroupUsers As List(Of CustomGroupUser) = Modcommon.OMDB.GetCustomGroupUsers(cusgroupid)

            Dim userids As String
            ' Builds a "|"-joined list in which each member is a server user id or, for group
            ' members, a group name, e.g. "12|Sales|". Split then yields "12", "Sales" and a
            ' trailing empty entry.
            For Each cuser As CustomGroupUser In customGroupUsers
                If String.IsNullOrEmpty(cuser.GroupName) Then
                    userids = userids & cuser.ServerUserID & "|"
                Else
                    userids = userids & cuser.GroupName & "|"
                End If
            Next

            Dim arrjids() As String = userids.Split("|")
            Dim extraArg As ExtendsChatArgs = Modcommon.ICHAT_TABS.GetExtendsArg(currentTab, room.Bare)
            For Each user As OM.User.UserInfo In userList
                ' A user is invited when either their id or their group name is in the list, so a
                ' group member brings in every listed user of that group.
                If Array.IndexOf(arrjids, user.UserId.ToString) > -1 OrElse Array.IndexOf(arrjids, user.Groupname) > -1 Then
                    ' A user already found in the room by name is not invited again.
                    If Modcommon.ICHAT_TABS.FindGroupUserIndex(currentTab, extraArg, user.Name) < 0 Then
                        ExtendsGroupChat.InviteUser(currentTab, extraArg, user.JKey, True)
                    End If
                End If
            Next

            If dgvFilterUsers.Visible Then
                HideFilterUsers()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handler for the chat-groups menu. The item's Tag holds the CustomGroupID set in
    ''' LoadCustomGroupsMenu.
    ''' </summary>
    Private Sub CustomGroupName_click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim currentItem As ToolStripMenuItem = sender
            If currentItem.Text = "None" Then
                'Chat with no groups
                Return
            End If
            CustomGroupChat(currentItem.Tag)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub


    Private Function GetStatusPadding(ByVal status As String, ByVal p As Point, ByVal dgv As DataGridView, ByVal sz As SizeF, ByVal fp As Font) As String
        Dim rText As New Rectangle(p.X, p.Y, (dgv.Width - 40), 40)
        ' Starts from one space per character of status, then widens until the spaces are wider
        ' than sz.Width. For example, if a space measured 4 px and sz.Width were 30, the loop
        ' would stop at 8 spaces (32 > 30).
        Dim s As String = StrDup(status.Length, " ")
        ' Widen one space at a time until the measured width passes sz.Width (measured before a bar: trailing spaces may not count).
        While TextRenderer.MeasureText(s & "|", fp).Width - TextRenderer.MeasureText("|", fp).Width <= sz.Width
            s = s & StrDup(1, " ")
        End While
        Return s
    End Function


    ''' <summary>
    ''' Builds a multi-line tooltip: name, group, personal message if any, then the translated
    ''' status and optionally when it was set. A null user gives an empty string.
    ''' </summary>
    Private Function GetToolTipText(ByVal cuser As LUser) As String
        Try
            Dim tooltiptext As String = String.Empty

            If cuser Is Nothing Then
                Return String.Empty
            End If
            tooltiptext = cuser.Name & Chr(13) & Chr(10) & cuser.Groupname
            Dim pmsgarray() As String
            If Not cuser.PersonalMessage Is Nothing AndAlso Not cuser.PersonalMessage.Equals("") Then
                ' When the personal message contains "|", only the text before the first "|" is
                ' shown.
                If cuser.PersonalMessage.Contains("|") Then

                    pmsgarray = cuser.PersonalMessage.Split("|")
                    Dim txtcolor As String = pmsgarray(1)

                    tooltiptext = tooltiptext & Chr(13) & Chr(10) & pmsgarray(0)
                Else
                    tooltiptext = tooltiptext & Chr(13) & Chr(10) & cuser.PersonalMessage
                End If
            End If

            Dim statustime As String = String.Empty

            ' The status is read from the UserCollection record for this id, not from cuser
            ' itself.
            Dim currentStatus As UserStatus = UserCollection.GetUser(cuser.UserId).UserStatus
            If cuser.StatusTime.Year > 1900 Then
                ' The count is of calendar days, so a status set at 23:50 and viewed at 00:10 the
                ' next day gives 1 and shows "Yesterday". 0 shows the time and 2 or more shows the
                ' date.
                Dim day As Long = DateDiff(DateInterval.Day, cuser.StatusTime.Date, Now.Date)
                Dim stime As String
                Select Case day
                    Case 0
                        stime = cuser.StatusTime.ToShortTimeString
                    Case 1
                        stime = "Yesterday"
                    Case Else
                        stime = CStr(cuser.StatusTime.Date)
                End Select
                statustime = String.Format(" | {0}", stime)
            Else
                ' A year of 1900 or earlier is treated as unknown. A last-status request is sent
                ' and UpdateUserStatusTime is attached to receive the answer, and this tooltip has
                ' no time part.
                AddHandler cuser.OnLastStatus, AddressOf UpdateUserStatusTime
                Call Actions.RequestLastStatus(ExClient.Client(), cuser, cuser.JKey)
            End If

            tooltiptext = tooltiptext & Chr(13) & Chr(10) & Modcommon.ChangeLanguageForText(Modcommon.ToFullString(currentStatus)) & statustime
            Return tooltiptext
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Detaches itself before updating, so each request made by GetToolTipText is handled once.
    ''' </summary>
    Private Sub UpdateUserStatusTime(ByVal user As LUser, ByVal statusMessage As String)
        Try
            RemoveHandler user.OnLastStatus, AddressOf UpdateUserStatusTime
            Actions.UpdateUserStatusTime(user, statusMessage)
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Draws the device and status icons at fixed offsets inside the cell and returns the text
    ''' origin. Point is a value type passed ByVal, so the caller sees the 12 px shift only through
    ''' the return value.
    ''' </summary>
    Private Function ShowNetworkIcon(ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs, ByVal textImageCell As TextAndImageCell, ByVal topLeft As Point) As Point
        Try

            ' Mobile, MobileActive with DISPLAY_MOBILE_STATUS_ONLINE, and the final Else case
            ' reserve the device-icon slot and shift text right by 12. Offline and MobileActive
            ' without the flag leave topLeft unchanged.
            If textImageCell.status = UserStatus.Mobile Then
                topLeft.X = topLeft.X + 12
                If (Not textImageCell.DeviceImage Is Nothing) Then
                    e.Graphics.DrawImage(textImageCell.DeviceImage, e.CellBounds.X + 25, e.CellBounds.Y + 3, 10, 10)
                End If
                e.Graphics.DrawImageUnscaled(My.Resources.user_online_new, e.CellBounds.X + 40, e.CellBounds.Y + 6)
            ElseIf textImageCell.status = UserStatus.MobileActive Then
                If DISPLAY_MOBILE_STATUS_ONLINE Then
                    topLeft.X = topLeft.X + 12
                    If (Not textImageCell.DeviceImage Is Nothing) Then
                        e.Graphics.DrawImage(textImageCell.DeviceImage, e.CellBounds.X + 25, e.CellBounds.Y + 3, 10, 10)
                    End If
                    e.Graphics.DrawImage(Modcommon.GetMobileStatusImage(), e.CellBounds.X + 39, e.CellBounds.Y + 4, 10, 10)
                Else
                    e.Graphics.DrawImage(Modcommon.GetMobileStatusImage(), e.CellBounds.X + 25, e.CellBounds.Y + 4, 10, 10)
                End If

            ElseIf textImageCell.status = UserStatus.Offline Then
                e.Graphics.DrawImageUnscaled(My.Resources.useroffline1, e.CellBounds.X + 27, e.CellBounds.Y + 6)
            Else
                ' Every status other than Mobile, MobileActive and Offline gets the idle icon
                ' after the device icon.
                topLeft.X = topLeft.X + 12
                If (Not textImageCell.DeviceImage Is Nothing) Then
                    e.Graphics.DrawImage(textImageCell.DeviceImage, e.CellBounds.X + 25, e.CellBounds.Y + 3, 10, 10)
                End If
                e.Graphics.DrawImageUnscaled(My.Resources.useridle4, e.CellBounds.X + 40, e.CellBounds.Y + 6)
            End If
            Return topLeft
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

End Class
