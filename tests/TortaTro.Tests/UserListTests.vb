Imports System.Reflection
Imports System.Windows.Forms
Imports TortaTro
Imports OM.User
Imports OM.Packet
Imports OM.Packet.protocol.iq
Imports OM.Packet.protocol.client

' The user list (frmUsers): the rows a roster and presences put in the grid, group headers, favourite
' departments, the right-click menu, opening a chat; and the rules of its packed rows and their order.
Public Class UserListTests
    Implements IDisposable

    ' The list's form goes (the program makes a new one when next asked) and the view settings are the defaults again.
    Public Sub Dispose() Implements IDisposable.Dispose
        Users().Dispose()
        ' LoadRoster turns on favourites, recent users and the separate offline group, and tests
        ' change the tab and click settings; these shared flags are reset so a test that skips
        ' LoadRoster does not inherit them.
        ALL_USERS_TAB_SELECTED = True : RECENT_TAB_SELECTED = False : SHOW_FAVOURITE_USERS = False : SHOW_RECENT_USERS = False
        OFFLINEUSER_SEPARATEGROUP = False : HIDE_USER_GROUPS = Nothing : SHOWONLY_OPENEDCHATS = False : CLICK_CHAT = False
    End Sub

    ' The program's own frmUsers (its default instance, which Actions fills).
    Private Shared Function Users() As frmUsers
        Return Global.TortaTro.My.MyProject.Forms.frmUsers
    End Function

    ' Signs "me" (id 1) in, passes the roster and the presences through Actions as the connection does,
    ' and opens the All tab. Each person is "id|name|department|show" (show "offline": no presence).
    Private Shared Function LoadRoster(ParamArray people As String()) As frmUsers
        ' A new folder with a unique name on each call, so both databases start empty and never
        ' hold rows from an earlier test.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "userlist" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        ' Both repositories and the profile paths point into the new folder before the client and
        ' the collections are set up.
        Modcommon.OMDB = New OM.OMDB.OMRepository(Path.Combine(dir, "OM.db3"))
        Modcommon.OMLOGDB = New OM.OMDB.OMLogRepository(Path.Combine(dir, "OMLog.db3"))
        Modcommon.PROFILE_PATH = dir : Modcommon.TEMP_LETTER_PROFILE_PATH = dir
        ExClient.Init(New OM.Client.XMPPClient() With {.UserId = 1, .ReceivedPresense = True, .IsRosterEnd = True, .IsUsersLoaded = True})
        ' Users, groups, hidden groups and favourites are emptied, so people loaded by an earlier
        ' test are not listed again.
        UserCollection.Init() : GroupCollection.Init() : HideGroupHelper.SetGroups("") : FavouriteHelper.ClearAll() : HIDE_USER_GROUPS = Nothing
        ALL_USERS_TAB_SELECTED = True : RECENT_TAB_SELECTED = False : SHOW_FAVOURITE_USERS = True : SHOW_RECENT_USERS = True
        RecentUsersHelper.RemoveAll() : NewRecentUsersHelper.RemoveAll()
        ' Sorting by groups with offline users in a group of their own gives the layout every
        ' expected row list assumes: departments in name order, then "Offline Users".
        SORT_VIEW = SortType.Groups : OFFLINEUSER_SEPARATEGROUP = True : HIDE_PHOTO = False
        ' The chat tabs object is made only once and kept across tests, while the browser chat
        ' collection is reset on each call.
        If Modcommon.ICHAT_TABS Is Nothing Then Modcommon.ICHAT_TABS = New BrowserChatTabs()
        BrowserChatCollection.Init()
        Dim f As frmUsers = Users()
        ' The form is shown before it is cleared and filled, so a form reused from an earlier test
        ' starts with no rows.
        If Not f.Visible Then f.Show()
        f.ClearUsers()
        For Each p As String In people
            Dim a() As String = p.Split("|"c)
            Dim item As New RosterItem With {.Jid = New Jid(a(0) & "@chat.local/pc"), .Name = a(1)}
            item.AddGroup(a(2))
            Actions.ProcessRoster(ExClient.Client, item, True, False, False)
        Next
        ' People marked "offline" get no presence and stay offline; "away" becomes away and any
        ' other value, including empty, becomes normal.
        For Each a() As String In people.Select(Function(p) p.Split("|"c)).Where(Function(x) x(3) <> "offline")
            Dim pres As New Presence With {.From = New Jid(a(0) & "@chat.local/pc"), .Show = If(a(3) = "away", ShowType.away, ShowType.normal)}
            pres.SetAttribute("bulk", "1")
            Actions.ProcessPresence(ExClient.Client, pres)
        Next
        ' The All tab is drawn only after every roster item and presence has gone through Actions.
        f.ShowAllUsers()
        Return f
    End Function

    ' Lets the list's timers run (the grid takes up a changed table on its row timer).
    Private Shared Sub Settle()
        ' Pumps the message loop every 20 ms for 1.8 s, so timer ticks queued on this thread can
        ' run before rows are read.
        Dim until As Date = Now.AddSeconds(1.8)
        While Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    ' "text:kind" of each row as the grid shows it (the text up to the first field separator).
    Private Shared Function Rows(f As frmUsers) As String()
        ' For example, a header cell showing "Sales (2)>…" with tag "G" gives "Sales (2):G"; in
        ' the expected lists G marks a header, U an online user, O the offline header and OU an
        ' offline user.
        Return Enumerable.Range(0, f.dgvUsers.Rows.Count).Select(Function(i) CStr(f.dgvUsers(0, i).FormattedValue).Split(">"c)(0) & ":" & CStr(f.dgvUsers(0, i).Tag)).ToArray()
    End Function

    ' A mouse press on a row (already drawn, as a user sees it), raised by the grid as a user's press would be.
    Private Shared Sub Press(f As frmUsers, row As Integer, button As MouseButtons, Optional clicks As Integer = 1)
        ' The result is discarded; the call only reads every row's formatted value before the
        ' press is raised.
        Rows(f)
        ' Column 0 of the given row, at point 40,5 inside the cell; with clicks set to 2 the press
        ' is a double press.
        Dim args As New DataGridViewCellMouseEventArgs(0, row, 40, 5, New MouseEventArgs(button, clicks, 40, 5, 0))
        ' OnCellMouseDown is protected, so reflection invokes it on the grid, which raises
        ' CellMouseDown to the form's handlers as a real press would.
        GetType(DataGridView).GetMethod("OnCellMouseDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f.dgvUsers, {args})
    End Sub

    ' A click on a control, raised as a user's click would be.
    Private Shared Sub ClickOn(c As Control)
        ' OnClick is protected, so reflection invokes it, which raises the control's Click
        ' handlers, for example on the tab labels.
        GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Users 2 and 3 are in Sales, with 3 away; user 4 is offline in Admin and user 5 is online in
    ''' Admin.
    ''' </summary>
    Private Shared ReadOnly Staff As String() = {"2|Ann|Sales|", "3|Bob|Sales|away", "4|Cid|Admin|offline", "5|Dee|Admin|"}

    <Fact>
    Public Sub AllTabListsDepartmentsWithTheirOnlineUsersThenTheOfflineOnes()
        Dim f = LoadRoster(Staff)
        ' Admin comes before Sales, and each header counts only its online users; offline user 4
        ' is counted under "Offline Users (1)", which starts with no user rows under it.
        Assert.Equal({"Admin (1):G", "Dee:U", "Sales (2):G", "Ann:U", "Bob:U", "Offline Users (1):O"}, Rows(f))
        ' Every one of the six rows, headers included, must carry an image.
        Assert.All(Enumerable.Range(0, 6), Sub(i) Assert.NotNull(CType(f.dgvUsers(0, i), OM.Common.TextAndImageCell).Image))
    End Sub

    <Fact>
    Public Sub SortByNameListsEveryOnlineUserWithMeUnderOneHeader()
        Dim f = LoadRoster(Staff.Concat({"1|Me|Admin|"}).ToArray())
        ExClient.Client.Displayname = "Me" : ExClient.Client.UserKey = "1@chat.local"
        GetType(OM.Client.XMPPClient).GetField("_authenticated", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(ExClient.Client, True)
        f.mnuSortName.PerformClick()
        Settle()
        ' Under the name view, user 1 joins users 2, 3 and 5 under one "Online Users (4)" header,
        ' while user 4 stays under the offline header.
        Assert.Equal({"Online Users (4):G", "Ann:U", "Bob:U", "Dee:U", "Me:U", "Offline Users (1):O"}, Rows(f))
    End Sub

    <Fact>
    Public Sub PressOnAGroupHeaderCollapsesItAndASecondPressExpandsIt()
        Dim f = LoadRoster(Staff)
        ' Row 2 is the Sales header; the press hides its users, but the header keeps its count (2)
        ' and the group name is stored as hidden.
        Press(f, 2, MouseButtons.Left)
        Settle()
        Assert.Equal({"Admin (1):G", "Dee:U", "Sales (2):G", "Offline Users (1):O"}, Rows(f))
        Assert.True(HideGroupHelper.CheckGroupExists("Sales"))
        ' A second press on the same header removes it from the hidden groups and brings back
        ' users 2 and 3.
        Press(f, 2, MouseButtons.Left)
        Settle()
        Assert.Equal({"Admin (1):G", "Dee:U", "Sales (2):G", "Ann:U", "Bob:U", "Offline Users (1):O"}, Rows(f))
    End Sub

    <Fact>
    Public Sub CollapseAllLeavesOnlyTheHeadersAndExpandAllBringsTheUsersBack()
        Dim f = LoadRoster(Staff)
        f.mnuCollapseall.PerformClick()
        Settle()
        ' Collapsing leaves the three headers with their counts unchanged.
        Assert.Equal({"Admin (1):G", "Sales (2):G", "Offline Users (1):O"}, Rows(f))
        f.mnuExpandall.PerformClick()
        Settle()
        ' Expanding all also opens the offline group, so user 4 now shows as an OU row, which the
        ' first load did not show.
        Assert.Equal({"Admin (1):G", "Dee:U", "Sales (2):G", "Ann:U", "Bob:U", "Offline Users (1):O", "Cid:OU"}, Rows(f))
    End Sub

    <Fact>
    Public Sub AFavouriteDepartmentIsListedFirst()
        Dim f = LoadRoster(Staff)
        ' The right press on row 2, the Sales header, makes it the menu's target; the menu is then
        ' closed and the favourite item is clicked directly.
        Press(f, 2, MouseButtons.Right)
        f.mnuUser.Close()
        f.mnuFavoriteGroup.PerformClick()
        ' The favourite department moves above Admin, although the names would otherwise put Admin
        ' first.
        Assert.Equal({"Sales (2):G", "Ann:U", "Bob:U", "Admin (1):G", "Dee:U", "Offline Users (1):O"}, Rows(f))
        Assert.Contains("Sales", UserSettings.GetFavouriteGroups().bge)
    End Sub

    <Fact>
    Public Sub MyTabListsTheFavouriteUsers()
        Dim f = LoadRoster(Staff)
        ' Favourite user 3 is listed on the My tab even though their show is away; going back to
        ' All gives the same six rows as the first load.
        FavouriteHelper.AddFavouriteUsers("3")
        ClickOn(f.lblFavouriteUser)
        Assert.Equal({"Favorites:G", "Bob:U"}, Rows(f))
        ClickOn(f.lblAllUser)
        Assert.Equal(6, Rows(f).Length)
    End Sub

    <Fact>
    Public Sub MyTabListsTheFavouritesThatTheServerKeepsAsTheDefaultGroup()
        Dim f = LoadRoster(Staff)
        ' Server group 7 is the default group, and user 5 belongs to it through CustomGroupID;
        ' SetFavoriteUsers must make that user the My tab's favourite.
        Modcommon.OMDB.SaveCustomGroups(New List(Of OM.OMDB.DTO.CustomGroup) From {New OM.OMDB.DTO.CustomGroup With {.ServerCustomGroupID = 7, .CustomGroupName = "Favorites", .IsDefault = True}},
                                        New List(Of OM.OMDB.DTO.CustomGroupUser) From {New OM.OMDB.DTO.CustomGroupUser With {.CustomGroupID = 7, .ServerUserID = 5}})
        CustomGroupHelper.SetFavoriteUsers()
        ClickOn(f.lblFavouriteUser)
        Assert.Equal({"Favorites:G", "Dee:U"}, Rows(f))
    End Sub

    ' Edit Group on the menu of a right-pressed group opens that group, not the grid's current row.
    <Fact>
    Public Sub EditGroupOpensTheRightPressedGroup()
        Dim f = LoadRoster(Staff)
        ' Group 7 is the default group with user 5, and group 8, "Team", has user 2; on the My
        ' tab, row 2 is expected to be Team's header, while the grid's current row stays
        ' elsewhere.
        Modcommon.OMDB.SaveCustomGroups(New List(Of OM.OMDB.DTO.CustomGroup) From {New OM.OMDB.DTO.CustomGroup With {.ServerCustomGroupID = 7, .CustomGroupName = "Favorites", .IsDefault = True}, New OM.OMDB.DTO.CustomGroup With {.ServerCustomGroupID = 8, .CustomGroupName = "Team"}},
                                        New List(Of OM.OMDB.DTO.CustomGroupUser) From {New OM.OMDB.DTO.CustomGroupUser With {.CustomGroupID = 7, .ServerUserID = 5}, New OM.OMDB.DTO.CustomGroupUser With {.CustomGroupID = 8, .ServerUserID = 2}})
        CustomGroupHelper.SetFavoriteUsers()
        ClickOn(f.lblFavouriteUser)
        Press(f, 2, MouseButtons.Right)
        f.mnuUser.Close()
        f.mnuEditGroup.PerformClick()
        ' Single requires exactly one open group editor, and the Finally closes it even when the
        ' assertion fails.
        Dim edit = Application.OpenForms.OfType(Of frmCustomGroups)().Single()
        Try
            Assert.Equal("Team", edit.txtCusGroup.TBox.Text)
        Finally
            edit.Close()
        End Try
    End Sub

    <Fact>
    Public Sub RecentTabListsTheChatWithItsLastMessageAndCountsItUntilRead()
        Dim f = LoadRoster(Staff)
        ClickOn(f.lblRecent)
        Assert.Empty(Rows(f))
        ' When the second argument is False, the chat with user 5 is counted in the tab label; the
        ' same call with True, further down, clears the count.
        f.ChangeRecentTabUserGrid("5@chat.local", False, "see you at 3", False, False, False, False, "Dee")
        Assert.Equal({"Dee:U"}, Rows(f))
        Assert.Equal("see you at 3", CType(f.dgvUsers(0, 0), OM.Common.TextAndImageCell).LastMessage)
        Assert.Equal("Recent (1)", f.lblRecent.Text)
        f.ChangeRecentTabUserGrid("5@chat.local", True, "", False, False, False, False, "Dee")
        Assert.Equal("Recent", f.lblRecent.Text)
    End Sub

    <Fact>
    Public Sub TheSpacesBeforeAPersonalMessageReachPastTheStatusText()
        Dim f = Users()
        Dim font As New System.Drawing.Font("Segoe UI", 8)
        Dim status As System.Drawing.Size = TextRenderer.MeasureText("Busy | 09:15 ", font)
        ' The padding is computed on a worker thread and must return within 5 s; the status size
        ' passed in is the measured size of the status text.
        Dim pad = Threading.Tasks.Task.Run(Of String)(Function() CStr(GetType(frmUsers).GetMethod("GetStatusPadding", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, {"Busy | 09:15 ", System.Drawing.Point.Empty, f.dgvUsers, New System.Drawing.SizeF(status.Width, status.Height), font})))
        Assert.True(pad.Wait(5000), "no padding within 5 s")
        ' A bar is appended and its own width subtracted, so spaces at the end of the padding
        ' count in the width that must exceed the status text.
        Assert.True(TextRenderer.MeasureText(pad.Result & "|", font).Width - TextRenderer.MeasureText("|", font).Width > status.Width)
    End Sub

    <Fact>
    Public Sub ChosenWindowViewIsSaved()
        Dim f = LoadRoster(Staff)
        f.mnuPopup.PerformClick()
        ' Choosing Popup is saved in the display options and also swaps the check marks between
        ' the two view items.
        Assert.Equal("Popup", UserSettings.GetDisplayOptions().WindowView)
        Assert.True(f.mnuPopup.Checked AndAlso Not f.mnuTabbed.Checked)
    End Sub

    <Fact>
    Public Sub RightPressOnAUserOpensTheUserMenuAndOnAHeaderTheGroupMenu()
        Dim f = LoadRoster(Staff)
        ' Row 1 is user 5 under Admin; Available reads each item's own visibility setting, telling
        ' the user menu's items apart from the group-only ones.
        Press(f, 1, MouseButtons.Right)
        Assert.True(f.mnuUser.Visible)
        Assert.True(f.mnuChat.Available AndAlso f.mnuGroupChat.Available AndAlso f.mnuUserProperties.Available AndAlso f.mnuAlertOnStatusChange.Available)
        Assert.False(f.mnuSignout.Available OrElse f.mnuEditChatRoom.Available OrElse f.mnuFavoriteGroup.Available)
        f.mnuUser.Close()
        ' On the Sales header the same menu shows the group items and hides the user-only ones.
        Press(f, 2, MouseButtons.Right)
        Assert.True(f.mnuFavoriteGroup.Available AndAlso f.mnuGroupChat.Available)
        Assert.False(f.mnuChat.Available OrElse f.mnuUserProperties.Available)
        f.mnuUser.Close()
    End Sub

    <Fact>
    Public Sub DoublePressOnAUserOpensAChatWithThem()
        Dim f = LoadRoster(Staff)
        ' A double press on row 1 opens a chat keyed by user 5's address without a resource.
        Press(f, 1, MouseButtons.Left, 2)
        Assert.True(Modcommon.ICHAT_TABS.IsChatFormExsits("5@chat.local"))
    End Sub

    ' With "Single click opens chat" on, one press on a user opens the chat.
    <Fact>
    Public Sub WithSingleClickChatOnePressOnAUserOpensAChat()
        Dim f = LoadRoster(Staff)
        ' CLICK_CHAT is reset to False in Dispose.
        CLICK_CHAT = True
        Press(f, 1, MouseButtons.Left)
        Assert.True(Modcommon.ICHAT_TABS.IsChatFormExsits("5@chat.local"))
    End Sub

    ' A hidden user's entry carries their department's name (as Settings keeps it); the department stays listed.
    <Fact>
    Public Sub AHiddenUserIsNotListedButTheirDepartmentIs()
        Dim f = LoadRoster(Staff)
        ' User 2 is hidden under Sales; after the redraw, Sales counts 1 and only user 3 is listed
        ' under it.
        Modcommon.OMDB.AddHideUserGroup(New OM.OMDB.DTO.HideUserGroup With {.UserId = 2, .GroupName = "Sales"})
        HIDE_USER_GROUPS = Nothing
        f.ShowAllUsers()
        Assert.Equal({"Admin (1):G", "Dee:U", "Sales (1):G", "Bob:U", "Offline Users (1):O"}, Rows(f))
    End Sub

    <Fact>
    Public Sub CellFieldReadsTheKindKeyAndGroupOfAPackedRow()
        Dim f = Users()
        Dim t As New DataTable
        t.Columns.Add("cellgrid")
        ' The room row is given five values, the offline row eight and the header seven; CellField
        ' still answers for names a row was not given.
        Dim room = t.Rows.Add(f.JoinValuesOfDataTable("Lobby", "CU", "Chat Room", "lobby@rooms", "Chat Rooms"))
        Dim fav = t.Rows.Add(f.JoinValuesOfDataTable("Cid", "OU", "Offline", "4@chat.local", "Offline Users", "", "Favorites", True))
        Dim header = t.Rows.Add(f.JoinValuesOfDataTable("Sales", "G", "-1", "", "", "", "3"))
        ' The room row reports its kind, its key and its group, plus UserType and OnlineStatus
        ' values that were never passed.
        Assert.Equal({"CU", "lobby@rooms", "Chat Rooms", "5", "0"}, {"type", "cellKey", "UserStatus", "UserType", "OnlineStatus"}.Select(Function(n) f.CellField(room, n)))
        Assert.Equal({"600", "Favorites", "1"}, {"OnlineStatus", "customgroupname", "UserType"}.Select(Function(n) f.CellField(fav, n)))
        ' For a header, the missing text fields come back empty and UserType comes back as "0".
        Assert.Equal({"", "", "-1", "0"}, {"UserStatus", "customgroupname", "OnlineStatus", "UserType"}.Select(Function(n) f.CellField(header, n)))
        ' A field name that CellField does not know throws ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() f.CellField(room, "colour"))
    End Sub

    <Fact>
    Public Sub TheComparerOrdersDepartmentsByNameAndUsersByNameWithinThem()
        ' The comparer is used here outside a loaded list, so the tab, the sort view and the
        ' favourites it may read are set first.
        ALL_USERS_TAB_SELECTED = True : RECENT_TAB_SELECTED = False : SORT_VIEW = SortType.Groups : FavouriteHelper.ClearAll()
        Dim f = Users()
        Dim rowsIn = {f.JoinValuesOfDataTable("Sales", "G", "-1"), f.JoinValuesOfDataTable("Zoe", "U", "Online", "7@x", "Admin"),
                      f.JoinValuesOfDataTable("Ann", "U", "Online", "2@x", "Sales"), f.JoinValuesOfDataTable("Admin", "G", "-1"),
                      f.JoinValuesOfDataTable("Al", "U", "Online", "8@x", "Admin")}
        ' Splitting on "|" keeps each packed row's first field, its display name.
        Dim sorted = rowsIn.OrderBy(Function(s) s, New frmUsers.CDataGridViewComparer(False)).Select(Function(s) s.Split("|"c)(0))
        ' Each header is followed by its own users in name order, so Al and Zoe come under Admin
        ' even though they were listed apart in the input.
        Assert.Equal({"Admin", "Al", "Zoe", "Sales", "Ann"}, sorted)
    End Sub

    <Fact>
    Public Sub AfterAReconnectAUserWhoSignsOffAndOnAgainIsListedWithTheOfflineHeaderStillShown()
        Dim f = LoadRoster(Staff)
        ' Acts as a reconnect: every user who is not offline is set offline and taken out of the
        ' list before the roster and the presences come in again.
        For Each u As OM.User.User In UserCollection.GetUsers().Where(Function(x) x.UserStatus <> OM.User.UserStatus.Offline)
            u.UserStatus = OM.User.UserStatus.Offline : f.RemoveUserOnline(u)
        Next
        Settle()
        For Each p As String In Staff
            Dim item As New RosterItem With {.Jid = New Jid(p.Split("|"c)(0) & "@chat.local/pc"), .Name = p.Split("|"c)(1)}
            item.AddGroup(p.Split("|"c)(2))
            Actions.ProcessRoster(ExClient.Client, item, True, False, False)
        Next
        Settle()
        For Each id As String In {"2", "3", "5"}
            Actions.ProcessPresence(ExClient.Client, New Presence With {.From = New Jid(id & "@chat.local/pc")})
        Next
        Settle()
        ' User 3 then signs off and on again; the expected rows equal the first load, with the
        ' offline header still shown and user 3 listed as online.
        Actions.ProcessPresence(ExClient.Client, New Presence With {.From = New Jid("3@chat.local/pc"), .Type = PresenceType.unavailable})
        Settle()
        Actions.ProcessPresence(ExClient.Client, New Presence With {.From = New Jid("3@chat.local/pc")})
        Settle()
        Assert.Equal({"Admin (1):G", "Dee:U", "Sales (2):G", "Ann:U", "Bob:U", "Offline Users (1):O"}, Rows(f))
    End Sub

    <Fact>
    Public Sub TheShownProfilePicturesStayChosenAfterTheListLoadsBeforeAnyPresence()
        Dim f = LoadRoster(Staff)
        ' Photos are saved as shown; with no presence received yet, loading the current user and
        ' applying the photo setting must keep HIDE_PHOTO False.
        UserSettings.ToggleHidePhoto(False)
        ExClient.Client.ReceivedPresense = False
        f.LoadCurrentUser()
        f.ChangeHidePhoto()
        Assert.False(HIDE_PHOTO)
    End Sub

    <Fact>
    Public Sub AChatOpenedOnTheAllTabIsListedOnTheRecentTab()
        Dim f = LoadRoster(Staff)
        ' Double-pressing user 5 on the All tab is enough to list them on the Recent tab.
        Press(f, 1, MouseButtons.Left, 2)
        ClickOn(f.lblRecent)
        Assert.Equal({"Dee:U"}, Rows(f))
    End Sub

    <Fact>
    Public Sub AMatchingDepartmentIsFoundWithItsHeaderAboveItsOnlineAndOfflineUsers()
        Dim f = LoadRoster(Staff)
        ' Sales is added before Admin, yet Admin comes first; its header counts 2, including
        ' offline user 4, whose OU row comes before user 5.
        f.ShowFilterUsers()
        f.AddFilterDepartmentsToGrid("Sales")
        f.AddFilterDepartmentsToGrid("Admin")
        Assert.Equal({"G:Admin (2)", "OU:Cid", "U:Dee", "G:Sales (2)", "U:Ann", "U:Bob"}, FilterRows(f))
    End Sub

    <Fact>
    Public Sub ASearchFindingTwoOnlineUsersShowsOneHeaderCountingBoth()
        Dim f = LoadRoster(Staff)
        f.ShowFilterUsers()
        ' Users 2 and 5 are in different departments, but a search puts both under one online
        ' header.
        f.AddFilterUsersToGrid(UserCollection.GetUser(2))
        f.AddFilterUsersToGrid(UserCollection.GetUser(5))
        Assert.Equal({"G:Online Users (2)", "U:Ann", "U:Dee"}, FilterRows(f))
    End Sub

    ' "kind:text" of each row of the search's grid (the text up to the first field separator).
    Private Shared Function FilterRows(f As frmUsers) As String()
        ' Unlike Rows, the kind comes first, the raw Value is read rather than FormattedValue, and
        ' the text is trimmed.
        Return Enumerable.Range(0, f.dgvFilterUsers.Rows.Count).Select(Function(i) CStr(f.dgvFilterUsers(0, i).Tag) & ":" & CStr(f.dgvFilterUsers(0, i).Value).Split(">"c)(0).Trim()).ToArray()
    End Function

    ' The roster, and a chat with Bob in the saved log that this session has not read yet (as after a restart).
    Private Shared Function LoadRosterWithSavedChat() As frmUsers
        Dim f = LoadRoster(Staff)
        ' The saved row is put straight into the log table with the current time, and
        ' RECENT_USERS_LOADED is set False, so the Recent tab starts from this saved log.
        Modcommon.OMLOGDB.InsertUserLogTable(New List(Of OM.OMDB.DTO.UserLog) From {New OM.OMDB.DTO.UserLog With {.MessageID = "m1", .CreatedTime = Now.ToString("yyyy-MM-dd HH:mm:ss"), .UserID = 3, .Type = "R", .Message = "lunch?", .FromName = "Bob"}})
        RECENT_USERS_LOADED = False
        Return f
    End Function

    <Fact>
    Public Sub AfterARestartTheRecentTabListsTheChatsOfTheSavedLog()
        Dim f = LoadRosterWithSavedChat()
        ClickOn(f.lblRecent)
        Assert.Equal({"Bob:U"}, Rows(f))
        Assert.Equal("lunch?", CType(f.dgvUsers(0, 0), OM.Common.TextAndImageCell).LastMessage)
    End Sub

    <Fact>
    Public Sub WithOnlyOpenedChatsShownTheRecentTabListsTheOpenChatsOnly()
        Dim f = LoadRosterWithSavedChat()
        SHOWONLY_OPENEDCHATS = True
        ' User 2 is added as a recent user but has no open chat, so with only opened chats shown,
        ' just user 5 (opened by the double press) is listed.
        RecentUsersHelper.InsertRecentUser("2")
        Press(f, 1, MouseButtons.Left, 2)
        ClickOn(f.lblRecent)
        Assert.Equal({"Dee:U"}, Rows(f))
    End Sub

    <Fact>
    Public Sub RecentTabListsTheSavedChatsAgainWhenOnlyOpenedChatsIsTurnedOff()
        Dim f = LoadRosterWithSavedChat()
        ClickOn(f.lblRecent)
        ' The first click turns the setting on (Dispose leaves it False), which empties the list
        ' because no chat is open; the second click turns it off, and user 3's saved chat is
        ' listed again.
        f.mnuShowOnlyOpenedChats.PerformClick()
        Assert.Empty(Rows(f))
        f.mnuShowOnlyOpenedChats.PerformClick()
        Assert.Equal({"Bob:U"}, Rows(f))
    End Sub
End Class
