Imports System.Reflection
Imports System.Windows.Forms
Imports TortaTro
Imports OM.User
Imports OM.Packet
Imports OM.Packet.protocol.iq
Imports OM.Packet.protocol.client

' The main window (frmMain): window buttons, closing to the tray and back, the status menus, the personal
' message, the search box and the tool panel arrow; and the rules of status tags and search matching.
Public Class MainWindowTests

    ' The program's own main window, shown once for the class without its start-up work (Load starts the
    ' client, the network watch and the plugins, which would outlive the test domain).
    Private Shared ReadOnly Main As frmMain = OpenMain()

    ''' <summary>
    ''' Fetches the My.Forms default instance, so every later My.Forms.frmMain reference in these
    ''' tests reaches this same window. It detaches frmMain_Load before Show, so Show raises Load
    ''' with nothing attached. The database and both profile paths then point into a new empty
    ''' temporary folder for each run.
    ''' </summary>
    Private Shared Function OpenMain() As frmMain
        Dim m As frmMain = TortaTro.My.MyProject.Forms.frmMain
        Dim load As MethodInfo = GetType(frmMain).GetMethod("frmMain_Load", BindingFlags.Instance Or BindingFlags.NonPublic)
        ' RemoveHandler only removes a delegate equal to the one attached, meaning the same target
        ' and method, so the delegate is built over this instance and the reflected frmMain_Load.
        RemoveHandler m.Load, DirectCast([Delegate].CreateDelegate(GetType(EventHandler), m, load), EventHandler)
        ' No icon in the tray: its finalizer could not take it out once the display connection is gone.
        m.NotifyIcon1.Visible = False
        m.Show()
        ' Lets the messages queued by Show be handled before any test reads Bounds or Visible.
        Application.DoEvents()
        ' Format "N" gives 32 hex digits without hyphens, so each run gets its own folder name.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "mainwin" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Modcommon.OMDB = New OM.OMDB.OMRepository(Path.Combine(dir, "OM.db3"))
        Modcommon.PROFILE_PATH = dir : Modcommon.TEMP_LETTER_PROFILE_PATH = dir
        Return m
    End Function

    ' The roster as the connection passes it on: "id|name|department".
    Private Shared Function SignIn(ParamArray people As String()) As frmUsers
        ' The new client has UserId 1, matching the "1|Me|Admin" entry that the roster loop always
        ' adds first. Its flags are set as they would be after a finished sign-in.
        ExClient.Init(New OM.Client.XMPPClient() With {.UserId = 1, .ReceivedPresense = True, .IsRosterEnd = True, .IsUsersLoaded = True})
        Main._xClient = ExClient.Client
        ' The user, group and hidden-group collections are shared static state, so they are
        ' cleared on each call and the roster is built from nothing.
        UserCollection.Init() : GroupCollection.Init() : HideGroupHelper.SetGroups("")
        Modcommon.HIDE_USER_GROUPS = New List(Of OM.OMDB.DTO.HideUserGroup)
        ' Every call starts from the all-users tab sorted by groups, whatever an earlier test left
        ' selected.
        ALL_USERS_TAB_SELECTED = True : RECENT_TAB_SELECTED = False : SORT_VIEW = SortType.Groups
        ' Created only when absent, so later calls reuse the first instance.
        If Modcommon.ICHAT_TABS Is Nothing Then Modcommon.ICHAT_TABS = New BrowserChatTabs()
        Dim users As frmUsers = TortaTro.My.MyProject.Forms.frmUsers
        ' The signed-in user always comes first. For example, SignIn("2|Ann|Sales") processes two
        ' roster items, ids 1 and 2.
        For Each p As String In {"1|Me|Admin"}.Concat(people)
            Dim a() As String = p.Split("|"c)
            ' Field 0 becomes the local part of the Jid, field 1 the display name, and field 2 the
            ' item's single group.
            Dim item As New RosterItem With {.Jid = New Jid(a(0) & "@chat.local/pc"), .Name = a(1)}
            item.AddGroup(a(2))
            Actions.ProcessRoster(ExClient.Client, item, True, False, False)
        Next
        ' The returned frmUsers is the My.Forms default instance fetched above, which is the list
        ' LoadForms puts in the main window.
        Main.LoadForms(FrmType.Users, False)
        Return users
    End Function

    ' Raises a control's event as a user's action does (through its protected On... method).
    Private Shared Sub Raise(target As Object, name As String, e As EventArgs)
        ' DeclaredOnly finds a method only on the exact type that declares it, so the loop climbs
        ' the base types. OnClick, for example, is declared on Control rather than on Label. The
        ' first level that declares the name wins, so an override in a derived type is the one
        ' found.
        Dim t As Type = target.GetType()
        Dim m As MethodInfo = Nothing
        While m Is Nothing
            m = t.GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.DeclaredOnly)
            t = t.BaseType
        End While
        ' The reflected call goes through the protected On... method, so the control's event fires
        ' with its handlers, just as a real click would raise it.
        m.Invoke(target, {e})
    End Sub

    ''' <summary>
    ''' A click on lblMax fills the screen's working area and sets the Tag to "Max". A double-click
    ''' on the title label goes back to the exact earlier bounds and sets the Tag to "Restore", so
    ''' the Tag records the last action.
    ''' </summary>
    <Fact>
    Public Sub MaxButtonAndTitleDoubleClickMaximizeToTheWorkingAreaAndRestore()
        Dim before As System.Drawing.Rectangle = Main.Bounds
        Raise(Main.lblMax, "OnClick", EventArgs.Empty)
        Assert.Equal(FormWindowState.Maximized, Main.WindowState)
        Assert.Equal(Screen.FromControl(Main).WorkingArea, Main.Bounds)
        Assert.Equal("Max", CStr(Main.lblMax.Tag))
        Raise(Main.lblCmpname, "OnDoubleClick", EventArgs.Empty)
        Assert.Equal(FormWindowState.Normal, Main.WindowState)
        Assert.Equal(before, Main.Bounds)
        Assert.Equal("Restore", CStr(Main.lblMax.Tag))
    End Sub

    <Fact>
    Public Sub ABorderedWindowsMaxButtonAndTitleDoubleClickMaximizeAndRestore()
        ' The window from the plugin library carries its own lblMax and lblTitle, and they behave
        ' like the main window's buttons.
        Using w As New OM.Plugin.Details() With {.Size = New System.Drawing.Size(400, 300)}
            w.Show()
            Dim before As System.Drawing.Rectangle = w.Bounds
            Raise(w.lblMax, "OnClick", EventArgs.Empty)
            Assert.Equal(Screen.FromControl(w).WorkingArea, w.Bounds)
            Raise(w.lblTitle, "OnDoubleClick", EventArgs.Empty)
            Assert.Equal(before, w.Bounds)
        End Using
    End Sub

    ' A contact signing in and out plays the sign-in and sign-out sounds where they are on, and the "Logged In."
    ' notice follows "Show popup message when a user enters or exits", not the own-status popup setting.
    <Fact>
    Public Sub AContactSigningInAndOutPlaysItsSoundsAndShowsTheEnterExitNotice()
        SignIn("2|Ann|Sales")
        Dim heard As New ChatTests.HeardSound()
        ' The seven globals are saved in this order, so the Finally block restores each one by its
        ' index, from 0 to 6.
        Dim before() As Object = {IPLAY_SOUND, LOGIN_SOUND, LOGOUT_SOUND, IS_LOGIN_SOUND, IS_LOGOUT_SOUND, SHOW_POPUP_MESSAGE, SHOW_STATUS_POPUP}
        ' HeardSound records the names of the files asked for instead of playing them.
        IPLAY_SOUND = heard : LOGIN_SOUND = "in.wav" : LOGOUT_SOUND = "out.wav"
        ' With the own-status popup off and the enter/exit popup on, any notice seen can only come
        ' from the enter/exit setting.
        IS_LOGIN_SOUND = True : IS_LOGOUT_SOUND = True : SHOW_POPUP_MESSAGE = True : SHOW_STATUS_POPUP = False
        Try
            ' A presence with no Type counts as available, so this is Ann signing in.
            Actions.ProcessPresence(ExClient.Client, New Presence With {.From = New Jid("2@chat.local/pc")})
            Application.DoEvents()
            ' Searches the labels on every open form for text ending in the sign-in notice, since
            ' the notice appears in its own window.
            Assert.Contains(Application.OpenForms.OfType(Of Form)().SelectMany(Function(f) f.Controls.OfType(Of Label)()), Function(l) l.Text.EndsWith("Logged In."))
            Actions.ProcessPresence(ExClient.Client, New Presence With {.From = New Jid("2@chat.local/pc"), .Type = PresenceType.unavailable})
            ' Both sounds are expected in exactly this order: sign-in first, then sign-out.
            Assert.Equal({"in.wav", "out.wav"}, heard.Played)
        Finally
            ' Closes the notice windows before the globals are restored, so no notice outlives the
            ' test.
            StatusNotificationHelper.Dispose()
            Application.DoEvents()
            IPLAY_SOUND = CType(before(0), IPlaySound) : LOGIN_SOUND = CStr(before(1)) : LOGOUT_SOUND = CStr(before(2))
            IS_LOGIN_SOUND = CBool(before(3)) : IS_LOGOUT_SOUND = CBool(before(4)) : SHOW_POPUP_MESSAGE = CBool(before(5)) : SHOW_STATUS_POPUP = CBool(before(6))
        End Try
    End Sub

    <Fact>
    Public Sub OfflineCountLeavesOutTheSignedInUser()
        ' A new list, as at sign-in: the roster (which names me too) makes its groups.
        TortaTro.My.MyProject.Forms.frmUsers.Dispose()
        OFFLINEUSER_SEPARATEGROUP = True
        Try
            SignIn("802|Ann|Sales", "803|Bob|Support")
            ' The roster holds three people, the signed-in user plus 802 and 803, and none of them
            ' sent a presence. Only two are counted, because the signed-in user is left out.
            Assert.Equal(2, GroupCollection.GetGroup("Offline Users").UsersListCount)
        Finally
            OFFLINEUSER_SEPARATEGROUP = False
        End Try
    End Sub

    <Fact>
    Public Sub SignInScreenHidesTheSignedInTrayItemsAndPasswordTakesTheFirstTyping()
        Dim path As String = ConfigHelper.GetPath()
        ' Keeps the existing configuration file, if any, so the Finally block can write it back,
        ' or delete the test's file when none existed before.
        Dim backup As String = If(File.Exists(path), File.ReadAllText(path), Nothing)
        Try
            File.WriteAllText(path, "<ConfigOpt><Linkserver>127.0.0.1:14999</Linkserver></ConfigOpt>")
            SignIn()
            ' ChangeStatus makes the signed-in tray items available. The first assertion checks
            ' this before the sign-in screen hides them again.
            Main.ChangeStatus()
            Assert.True(Main.mnuSignout.Available AndAlso Main.mnuMyProfile.Available)
            Main.LoadForms(FrmType.Login)
            Assert.False(Main.mnuSignout.Available OrElse Main.mnuMyProfile.Available)
            Dim login As frmLogin = Main._frmlogin
            ' Focusing the shadow box shows stxtPassw and hands focus to its inner TBox, so the
            ' first key typed goes into the password.
            Raise(login.stxtShadowPassw.TBox, "OnGotFocus", EventArgs.Empty)
            Assert.True(login.stxtPassw.Visible)
            Assert.Same(login.stxtPassw.TBox, login.stxtPassw.ActiveControl)
        Finally
            ' The null-conditional covers the case where the sign-in screen was never created
            ' because an earlier step failed.
            Main._frmlogin?.Dispose()
            If backup Is Nothing Then File.Delete(path) Else File.WriteAllText(path, backup)
        End Try
    End Sub

    <Fact>
    Public Sub CloseButtonHidesToTheTrayWhoseClickOrOpenBringsTheWindowBack()
        ' The close label hides the window but does not dispose it, so the same form can come
        ' back.
        Raise(Main.lblClose, "OnClick", EventArgs.Empty)
        Assert.False(Main.Visible)
        Assert.False(Main.IsDisposed)
        ' A right-click leaves the window hidden; only a left-click on the tray icon shows it
        ' again.
        Raise(Main.NotifyIcon1, "OnMouseClick", New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0))
        Assert.False(Main.Visible)
        Raise(Main.NotifyIcon1, "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        Assert.True(Main.Visible)
        Raise(Main.lblClose, "OnClick", EventArgs.Empty)
        ' The tray menu's Open item is a second way back after hiding once more.
        Main.mnuOpen.PerformClick()
        Assert.True(Main.Visible)
    End Sub

    <Fact>
    Public Sub StatusMenusSetTheStatusTheLabelAndTheTick()
        SignIn()
        ' The lunch item sends ShowType.xa, stores the roster status NotHere, and shows "Not
        ' Here". It ticks both the main-menu item and its tray twin with the T suffix, and clears
        ' the other status ticks.
        Main.mnuLunch.PerformClick()
        Assert.Equal(ShowType.xa, Main._xClient.UserStatus)
        Assert.Equal(UserStatus.NotHere, UserCollection.GetUser(1).UserStatus)
        Assert.Equal("Not Here", Main.lblStatus.Text)
        Assert.True(Main.mnuLunch.Checked AndAlso Main.mnuLunchT.Checked)
        Assert.False(Main.mnuSteppedOut.Checked)
        ' Clicking the tray twin works the other way: it ticks the main-menu item and unticks both
        ' lunch items, so the two menus stay in step.
        Main.mnuOnlineT.PerformClick()
        Assert.Equal(ShowType.Online, Main._xClient.UserStatus)
        Assert.Equal("Online", Main.lblStatus.Text)
        Assert.True(Main.mnuOnline.Checked)
        Assert.False(Main.mnuLunchT.Checked)
    End Sub

    <Fact>
    Public Sub PersonalMessageEnterSendsItAndEscapeKeepsTheOldOne()
        SignIn()
        Raise(Main.lblPersonalmsg, "OnClick", EventArgs.Empty)
        Assert.True(Main.txtPersonalmsg.Visible)
        Main.txtPersonalmsg.Text = "In the R&D lab"
        ' Enter sends the text as the personal message and hides the box.
        Raise(Main.txtPersonalmsg, "OnKeyDown", New KeyEventArgs(Keys.Enter))
        Assert.False(Main.txtPersonalmsg.Visible)
        Assert.Equal("In the R&D lab", Main._xClient.PersonalMessage)
        ' The ampersand is doubled because a Label with mnemonics on would otherwise treat a
        ' single & as an access-key marker and hide it.
        Assert.Equal("In the R&&D lab", Main.lblPersonalmsg.Text)
        Raise(Main.lblPersonalmsg, "OnClick", EventArgs.Empty)
        Main.txtPersonalmsg.Text = "gone"
        ' Escape throws away the typed text. The client's message stays unchanged, and the box
        ' text goes back to the last value sent.
        Raise(Main.txtPersonalmsg, "OnKeyDown", New KeyEventArgs(Keys.Escape))
        Assert.False(Main.txtPersonalmsg.Visible)
        Assert.Equal("In the R&D lab", Main._xClient.PersonalMessage)
        Assert.Equal("In the R&D lab", Main.txtPersonalmsg.Text)
    End Sub

    <Fact>
    Public Sub SearchFiltersUsersDepartmentsAndRoomsShowsTheEmptyStateAndEscapeEndsIt()
        Dim users = SignIn("2|Ann|Sales", "3|Bob|Support", "4|Sally|Admin")
        Modcommon.OMDB.AddChatRoom(New OM.OMDB.DTO.ChatRoom With {.ChatRoomKey = "r1@conference.chat.local", .ChatRoomName = "Sales talk"})
        Raise(Main.lblSearch, "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        Assert.True(Main.txtSearch.Visible)
        ' Setting Text raises TextChanged at once, so the filter runs before the next line and
        ' needs no message pumping.
        Main.txtSearch.Text = "SAL"
        Assert.True(users.dgvFilterUsers.Visible)
        ' Reads column 0 of each filtered row as a TextAndImageCell. Users, departments and rooms
        ' share this one column and are told apart by UserId, a Tag of "G" with GroupName, or
        ' ckey.
        Dim shown = Enumerable.Range(0, users.dgvFilterUsers.Rows.Count).Select(Function(i) CType(users.dgvFilterUsers(0, i), OM.Common.TextAndImageCell)).ToList()
        ' "SAL" matches Sally (id 4), the Sales department and the room "Sales talk" regardless of
        ' case, and it leaves out Bob (id 3).
        Assert.Contains(shown, Function(c) c.UserId = 4)
        Assert.Contains(shown, Function(c) CStr(c.Tag) = "G" AndAlso c.GroupName = "Sales")
        Assert.Contains(shown, Function(c) c.ckey = "r1@conference.chat.local")
        Assert.DoesNotContain(shown, Function(c) c.UserId = 3)
        Main.txtSearch.Text = "zzz"
        ' A text that matches nothing leaves the grid empty and shows the no-user label instead.
        Assert.Equal(0, users.dgvFilterUsers.Rows.Count)
        Assert.True(users.lblNouser.Visible)
        ' Escape closes the search: it hides the box, the grid and the empty-state label, and
        ' brings the search label back.
        Raise(Main.txtSearch, "OnKeyDown", New KeyEventArgs(Keys.Escape))
        Assert.False(Main.txtSearch.Visible)
        Assert.True(Main.lblSearch.Visible)
        Assert.False(users.dgvFilterUsers.Visible)
        Assert.False(users.lblNouser.Visible)
    End Sub

    <Fact>
    Public Sub ArrowHidesAndShowsTheToolPanel()
        SignIn()
        ' The starting state is read first because the shared window keeps whatever an earlier
        ' test left, so only the flip itself is checked.
        Dim was As Boolean = Main.pnlTools.Visible
        Raise(Main.lblArrow, "OnClick", EventArgs.Empty)
        Assert.Equal(Not was, Main.pnlTools.Visible)
        Raise(Main.lblArrow, "OnClick", EventArgs.Empty)
        Assert.Equal(was, Main.pnlTools.Visible)
    End Sub

    <Fact>
    Public Sub ToolIconsOpenInformationAndTheListWhichASignInDockedLeftShowsToo()
        SignIn()
        ' Gives the window an empty plugin list, so BindPlugins runs with no loaded plugins.
        GetType(frmMain).GetField("_plugins", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(Main, New List(Of PluginInfo))
        GetType(frmMain).GetMethod("BindPlugins", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Main, Nothing)
        Dim info As Information = TortaTro.My.MyProject.Forms.Information
        Dim shown As New List(Of Form)
        Try
            ' The click goes to the icon's first child control, the part a user clicks, rather
            ' than to the icon panel itself.
            Raise(Main.pnlTools.Controls("Information").Controls(0), "OnClick", EventArgs.Empty)
            Assert.True(info.Visible)
            ' The loading screen takes over CURRENTMAIN_FORM. Each such form is collected so the
            ' Finally block can dispose it.
            Main.LoadForms(FrmType.LoadingScreen) : shown.Add(CURRENTMAIN_FORM)
            Raise(Main.pnlTools.Controls("User").Controls(0), "OnClick", EventArgs.Empty)
            Assert.Same(TortaTro.My.MyProject.Forms.frmUsers, CURRENTMAIN_FORM)
            Assert.Equal(1, TortaTro.My.MyProject.Forms.frmUsers.dgvUsers.Columns.Count)
            Main.LoadForms(FrmType.LoadingScreen) : shown.Add(CURRENTMAIN_FORM)
            ' With IsDockRight saved as False, DockToRight shows the users list again. The Finally
            ' block puts the setting back to True.
            Modcommon.OMDB.SaveSettingstoDB("IsDockRight", "False")
            Main.DockToRight()
            Assert.Same(TortaTro.My.MyProject.Forms.frmUsers, CURRENTMAIN_FORM)
        Finally
            Modcommon.OMDB.SaveSettingstoDB("IsDockRight", "True")
            info.Dispose()
            shown.ForEach(Sub(f) f.Dispose())
        End Try
    End Sub

    <Theory>
    <InlineData(Nothing, ShowType.Online)>
    <InlineData("away", ShowType.away)>
    <InlineData("xa", ShowType.xa)>
    <InlineData("lunch", ShowType.xa)>
    <InlineData("meet", ShowType.dnd)>
    <InlineData("DND", ShowType.dnd)>
    Public Sub StatusTagsGiveTheShowTypeThatIsSent(tag As String, show As ShowType)
        ' A tag of Nothing means Online. "lunch" maps to xa like "xa", and "meet" maps to dnd like
        ' "DND".
        Assert.Equal(show, frmMain.StatusFromMenuTag(tag))
    End Sub

    <Fact>
    Public Sub SearchMatchesAnyPartOfTheNameButNotABlankText()
        ' Matching is a case-insensitive part match on the trimmed search text. " SALLY " matches,
        ' text of only spaces matches nothing, and a name of Nothing never matches.
        Assert.True(frmMain.MatchesSearch("Sally Smith", "smi"))
        Assert.True(frmMain.MatchesSearch("Sally Smith", " SALLY "))
        Assert.False(frmMain.MatchesSearch("Sally Smith", "bob"))
        Assert.False(frmMain.MatchesSearch("Sally Smith", "  "))
        Assert.False(frmMain.MatchesSearch(Nothing, "a"))
    End Sub
End Class
