Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Xml
Imports TortaTro
Imports OM.User
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.iq
Imports OM.Packet.protocol.client

' Chat rooms in the user list: a room the server hands over is listed under its header and opens on a
' double press; the rooms of the database listed at sign-in; the edit form shows the members; leaving.
Public Class ChatRoomTests
    Implements IDisposable

    Private Const RoomKey As String = "office_1@conference.chat.local"

    ''' <summary>
    ''' Runs after each test on that test's own instance. It closes the room's chat form and drops
    ''' both interval tasks so none of them fires into the next test. It also empties
    ''' RoomProfileHelper's rooms, because later CheckRoomExists assertions depend on that list. It
    ''' then disposes the default frmUsers, so the next SignIn reads a new instance from My.Forms.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Modcommon.ICHAT_TABS IsNot Nothing AndAlso Modcommon.ICHAT_TABS.IsGroupChatFormExsits(RoomKey) Then Modcommon.ICHAT_TABS.GetGroupChatForm(RoomKey).Dispose()
        OM.Common.ToDoIntervalTask.RemoveTask("REQUESTNEWCHATROOMMESSAGE") : OM.Common.ToDoIntervalTask.RemoveTask("DOWNLOADROOMPROFILE") : RoomProfileHelper.ClearRooms()
        Dim f = Global.TortaTro.My.MyProject.Forms.frmUsers
        ' FrmCusgroup is set only once a room edit has been opened, as in the edit test.
        If f.FrmCusgroup IsNot Nothing Then CType(f.FrmCusgroup, Form).Dispose()
        f.Dispose()
    End Sub

    ' Signs "me" (id 1) in with Bob (id 3) online and opens the All tab of the program's own frmUsers.
    Private Shared Function SignIn() As frmUsers
        ' Each sign-in gets a new temporary folder, so both databases and all photo folders start
        ' empty and no room stored by an earlier test is seen.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "rooms" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Modcommon.OMDB = New OM.OMDB.OMRepository(Path.Combine(dir, "OM.db3"))
        Modcommon.OMLOGDB = New OM.OMDB.OMLogRepository(Path.Combine(dir, "OMLog.db3"))
        Modcommon.PROFILE_PATH = dir : Modcommon.TEMP_LETTER_PROFILE_PATH = dir
        Modcommon.CHATROOM_PHOTO_PATH = dir : Modcommon.CHATROOM_PHOTO_SMALL_PATH = dir
        ' The client is never connected. Its flags are set as if presence, roster and users had
        ' already arrived, so the actions below act on it straight away.
        ExClient.Init(New OM.Client.XMPPClient() With {.UserId = 1, .ReceivedPresense = True, .IsRosterEnd = True, .IsUsersLoaded = True})
        ' All of these are global and outlive a test, so they are reset before every sign-in
        ' together with the view settings below.
        UserCollection.Init() : GroupCollection.Init() : HideGroupHelper.SetGroups("") : FavouriteHelper.ClearAll() : HIDE_USER_GROUPS = Nothing
        ALL_USERS_TAB_SELECTED = True : RECENT_TAB_SELECTED = False : SHOW_FAVOURITE_USERS = False : SHOW_RECENT_USERS = False
        SORT_VIEW = SortType.Groups : OFFLINEUSER_SEPARATEGROUP = True : HIDE_PHOTO = False : ENABLED_CREATE_CHATROOM = True
        ' The chat tabs object is made once and kept for all tests; Dispose only closes the room's
        ' form inside it.
        If Modcommon.ICHAT_TABS Is Nothing Then Modcommon.ICHAT_TABS = New BrowserChatTabs()
        Dim f As frmUsers = Global.TortaTro.My.MyProject.Forms.frmUsers
        If Not f.Visible Then f.Show()
        f.ClearUsers()
        For Each p In {"1|Me", "3|Bob"}
            Dim a() As String = p.Split("|"c)
            Dim item As New RosterItem With {.Jid = New Jid(a(0) & "@chat.local/pc"), .Name = a(1)}
            item.AddGroup("Sales")
            Actions.ProcessRoster(ExClient.Client, item, True, False, False)
            Dim pres As New Presence With {.From = New Jid(a(0) & "@chat.local/pc"), .Show = ShowType.normal}
            pres.SetAttribute("bulk", "1")
            Actions.ProcessPresence(ExClient.Client, pres)
        Next
        ' The rows only exist once the All tab is drawn; Rows then reads them.
        f.ShowAllUsers()
        Return f
    End Function

    ' A packet as it comes off the stream.
    Private Shared Function Packet(xml As String) As Element
        ' MoveToContent skips to the root element, and ReadElement builds the library's packet
        ' class for it under jabber:client. This lets callers cast the result to IQ, Presence or
        ' Message.
        Using r = XmlReader.Create(New StringReader(xml))
            r.MoveToContent()
            Return ElementFactory.ReadElement(r, "jabber:client")
        End Using
    End Function

    ' The room's settings as the server hands them to a member (ProcessIQ passes them on): name, owner 1 (me), member 3.
    Private Shared Sub ServerSendsRoom(Optional attributes As String = "")
        ' The attributes text is spliced into the iq start tag, so it must begin with a space, as
        ' in " pkey='…'". Owner 1 is the signed-in user from SignIn and member 3 is Bob.
        Global.TortaTro.ChatRoom.CreateChatRoom(CType(Packet("<iq xmlns='jabber:client' type='set' from='" & RoomKey & "' id='cr1' dt='2026-12-15 05:00:00'" & attributes & "><query xmlns='http://jabber.org/protocol/muc#owner'><x xmlns='jabber:x:data' type='submit'>" &
            "<field var='muc#roomconfig_roomname'><value>Room1</value></field><field var='muc#roomconfig_roomowners'><value>1@chat.local</value></field>" &
            "<field var='muc#roomconfig_roommembers'><value>3@chat.local</value></field></x></query></iq>"), IQ))
    End Sub

    ''' <summary>
    ''' Pumps the message loop for about 1.8 s, so redraws and invoked work queued on the UI thread
    ''' finish before the grid is read.
    ''' </summary>
    Private Shared Sub Settle()
        Dim until As Date = Now.AddSeconds(1.8)
        While Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    Private Shared Function Rows(f As frmUsers) As String()
        Settle()
        ' Each row becomes the first cell's text cut at its first ">", then ":" and the cell's
        ' Tag. For example, the room header reads "Chat Rooms (1):C". Rooms are the last rows, so
        ' tests compare the last two entries.
        Return Enumerable.Range(0, f.dgvUsers.Rows.Count).Select(Function(i) CStr(f.dgvUsers(0, i).FormattedValue).Split(">"c)(0) & ":" & CStr(f.dgvUsers(0, i).Tag)).ToArray()
    End Function

    Private Shared Sub Press(f As frmUsers, row As Integer, button As MouseButtons, Optional clicks As Integer = 1)
        ' Builds the mouse-down event for point (40, 5) of column 0 in the given row; clicks = 2
        ' makes it a double press. OnCellMouseDown is not public, so it is invoked through
        ' reflection.
        Dim args As New DataGridViewCellMouseEventArgs(0, row, 40, 5, New MouseEventArgs(button, clicks, 40, 5, 0))
        GetType(DataGridView).GetMethod("OnCellMouseDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f.dgvUsers, {args})
    End Sub

    <Fact>
    Public Sub ARoomTheServerHandsOverIsListedUnderItsHeaderAndADoublePressOpensIt()
        Dim f = SignIn()
        ServerSendsRoom()
        Dim shown = Rows(f)
        Assert.Equal({"Chat Rooms (1):C", "Room1:CU"}, shown.Skip(shown.Length - 2))
        Press(f, shown.Length - 1, MouseButtons.Left, 2)
        Assert.True(Modcommon.ICHAT_TABS.IsGroupChatFormExsits(RoomKey))
    End Sub

    ' On a client with no rooms yet whose list is not drawn since sign-in (its groups made anew), a room the server
    ' hands over gets its header and row, and its photo is asked for.
    <Fact>
    Public Sub ARoomOnAClientWithNoRoomsYetGetsItsRowAndAsksForItsPhoto()
        Dim f = SignIn()
        ' Making the groups again drops the ones built at sign-in, so the room must create its own
        ' header.
        GroupCollection.Init()
        ServerSendsRoom(" pkey='C11215050000.jpg'")
        Dim shown = Rows(f)
        Assert.Equal({"Chat Rooms (1):C", "Room1:CU"}, shown.Skip(shown.Length - 2))
        ' The photo key in pkey puts the room on RoomProfileHelper's list, which is what
        ' CheckRoomExists reports.
        Assert.True(RoomProfileHelper.CheckRoomExists(RoomKey))
    End Sub

    <Fact>
    Public Sub AtSignInTheStoredRoomsAreListedBelowTheirHeader()
        Dim f = SignIn()
        ' AddChatRoom returns the new row id, which ties the member list below to this room.
        Dim id As Long = Modcommon.OMDB.AddChatRoom(New OM.OMDB.DTO.ChatRoom With {.ChatRoomKey = RoomKey, .ChatRoomName = "Room1", .NewChatRoomKey = RoomKey, .NewChatRoomName = "Room1", .PhotoKey = "", .ChatRoomNotification = True, .LeaveRoom = True})
        Modcommon.OMDB.AddChatRoomUsers(id, "1|O;3|M", False)
        ' The room is only in the database here; AddChatRooms lists it the way sign-in does.
        f.AddChatRooms()
        Dim shown = Rows(f)
        Assert.Equal({"Chat Rooms (1):C", "Room1:CU"}, shown.Skip(shown.Length - 2))
    End Sub

    <Fact>
    Public Sub EditingARoomWithoutAPhotoShowsItsMembers()
        Dim f = SignIn()
        ServerSendsRoom()
        ' A right press selects the room row. The context menu is closed and the edit item clicked
        ' directly, so no menu is left open.
        Press(f, Rows(f).Length - 1, MouseButtons.Right)
        f.mnuUser.Close()
        f.mnuEditChatRoom.PerformClick()
        Dim edit = CType(f.FrmCusgroup, frmCustomGroupsNew)
        Assert.Equal("Room1", edit.txtCusGroup.TBox.Text)
        ' The room holds users 1 and 3, and the member box shows exactly one selected user.
        Assert.Equal(1, edit.SearchUserBox.SelectedUsers.Count)
    End Sub

    <Fact>
    Public Sub AMemberLeavingLowersTheCountAndBeingRemovedTakesTheRoomAway()
        Dim f = SignIn()
        ServerSendsRoom()
        Dim leaves = Function(uid As Integer) CType(Packet("<presence xmlns='jabber:client' type='unavailable' chatroom='1' from='" & RoomKey & "/" & uid & "'/>"), Presence)
        Actions.ProcessPresence(ExClient.Client, leaves(3))
        ' After user 3 leaves, one member remains in the database, and the recent entry shows the
        ' count as the string "1".
        Assert.Equal(1, Modcommon.OMDB.GetChatRoomUsers(Modcommon.OMDB.GetChatRoom(RoomKey).ChatRoomID).Count)
        Assert.Equal("1", RecentCollection.GetRecent(RoomKey).chatroomUserscount)
        ' When user 1, the signed-in owner, leaves, the room is gone from the database and neither
        ' its header nor its row is drawn.
        Actions.ProcessPresence(ExClient.Client, leaves(1))
        Assert.Null(Modcommon.OMDB.GetChatRoom(RoomKey))
        Assert.DoesNotContain(Rows(f), Function(r) r.EndsWith(":CU") OrElse r.EndsWith(":C"))
    End Sub

    ' A photo one member sets for a room goes up through the stand-in, which tells the other members; bob's client (the
    ' program's, its user list open) fetches it and keeps it under the room's new key in its room photo folder.
    <Fact>
    Public Sub ARoomPhotoOneMemberSetsComesToAnotherMembersClient()
        SignIn()
        Dim dir = Modcommon.CHATROOM_PHOTO_PATH, port = LoopbackPort(), room = "team_1@conference.office", ui As New Control
        ' Small copies of room photos go to a "Small" folder inside the temporary folder, which
        ' must exist before any download.
        Modcommon.CHATROOM_PHOTO_SMALL_PATH = Path.Combine(dir, "Small") : Directory.CreateDirectory(Modcommon.CHATROOM_PHOTO_SMALL_PATH)
        Dim server = StandInServer(Path.Combine(dir, "users.txt"), port)
        Dim alice As New OM.Client.XMPPClient With {.Username = "alice", .Password = "alice1", .MyJid = New Jid("1@office")}
        Dim bob As New OM.Client.XMPPClient With {.Username = "bob", .Password = "bob1", .MyJid = New Jid("2@office"), .UserId = 2}
        Try
            ' BeginInvoke needs a window handle, so the control is created first. Packets then run
            ' on this thread whenever a wait loop below calls DoEvents.
            ui.CreateControl()
            ' Bob's packet events arrive off the UI thread, so each one is handed to the program's
            ' actions on the ui control's thread.
            AddHandler bob.OnMessage, Sub(s, m) ui.BeginInvoke(Sub() Actions.ProcessMessage(bob, m))
            AddHandler bob.OnIq, Sub(s, iq) ui.BeginInvoke(Sub()
                                                                Dim use As New OM.File.Settings(bob, "127.0.0.1", 0, dir, dir, "", dir, New System.Version(2, 0))
                                                                Actions.ProcessIQ(bob, iq)
                                                            End Sub)
            SignInTo(alice, port) : SignInTo(bob, port)
            ' The program's global client becomes bob only after both sign-ins, so the room notice
            ' and the photo fetch go through bob's connection.
            ExClient.Init(bob) : bob.ReceivedPresense = True
            alice.Send(Packet("<iq xmlns='jabber:client' type='set' to='" & room & "' id='r1' dt='2026-12-15 06:00:00'><query xmlns='http://jabber.org/protocol/muc#owner'><x xmlns='jabber:x:data' type='submit'>" &
                "<field var='muc#roomconfig_roomname'><value>Team</value></field><field var='muc#roomconfig_roomowners'><value>1@office</value></field>" &
                "<field var='muc#roomconfig_roommembers'><value>2@office</value></field></x></query></iq>"))
            ' Alice's photo sits in her own subfolder. The file found in the top folder at the end
            ' can then only be bob's fetched copy.
            Dim photo = Path.Combine(dir, "alice", "C11215060000.jpg")
            Directory.CreateDirectory(Path.GetDirectoryName(photo))
            Call New Drawing.Bitmap(60, 60).Save(photo, Drawing.Imaging.ImageFormat.Jpeg)
            Dim until = Now.AddSeconds(8)
            ' The room is stored only once bob's ProcessIQ has run through BeginInvoke; the loop
            ' gives up after 8 s.
            While Modcommon.OMDB.GetChatRoom(room) Is Nothing AndAlso Now < until
                Application.DoEvents()
            End While
            Dim aliceFiles As New OM.File.Settings(alice, "127.0.0.1", 0, Path.GetDirectoryName(photo), Path.GetDirectoryName(photo), "", Path.GetDirectoryName(photo), New System.Version(2, 0))
            RoomProfileHelper.SendProfileAsFile(room, photo)
            until = Now.AddSeconds(8)
            While Not RoomProfileHelper.CheckRoomExists(room) AndAlso Now < until
                Application.DoEvents()
            End While
            RoomProfileHelper.RequestDownloadRoomProfile() ' what the program's task does 5 s after the notice
            until = Now.AddSeconds(8)
            ' The loop ends when the photo named in bob's database is on disk, or after 8 s.
            While Not RoomProfileHelper.ProfileExists(Modcommon.OMDB.GetChatRoomPhoto(room)) AndAlso Now < until
                Application.DoEvents()
            End While
            Assert.Equal("C11215060000.jpg", Modcommon.OMDB.GetChatRoomPhoto(room))
            Assert.True(File.Exists(Path.Combine(dir, "C11215060000.jpg")) AndAlso RoomProfileHelper.ProfileExists("C11215060000.jpg"))
        Finally
            ' Cleanup runs in Finally, so the download task and the room list are cleared even
            ' when an assertion fails.
            OM.Common.ToDoIntervalTask.RemoveTask("DOWNLOADROOMPROFILE") : RoomProfileHelper.ClearRooms()
            alice.Close() : bob.Close() : ui.Dispose()
            ' The server process is killed only if it has not already exited.
            If Not server.HasExited Then server.Kill()
        End Try
    End Sub

    ' Alice sets up two rooms with bob, signed in on another machine; bob's client on a new machine (the program's, a fresh
    ' database) gets both from the stand-in's room list at sign-in, and loses the one alice, its owner, deletes.
    <Fact>
    Public Sub AFreshClientGetsItsRoomsAtSignInAndLosesTheOneItsOwnerDeletes()
        SignIn()
        Dim port = LoopbackPort(), ui As New Control, rooms = {"r1@conference.office", "r2@conference.office"}
        Dim server = StandInServer(Path.Combine(Modcommon.CHATROOM_PHOTO_PATH, "users.txt"), port)
        Dim alice As New OM.Client.XMPPClient With {.Username = "alice", .Password = "alice1", .MyJid = New Jid("1@office")}
        Dim bob As New OM.Client.XMPPClient With {.Username = "bob", .Password = "bob1", .MyJid = New Jid("2@office"), .UserId = 2}
        ' This second session of bob has no JID or user id. It only counts the iq packets the
        ' server passes to bob.
        Dim bobElsewhere As New OM.Client.XMPPClient With {.Username = "bob", .Password = "bob1"}
        Dim waitFor = Sub(done As Func(Of Boolean))
                          Dim until = Now.AddSeconds(8)
                          While Not done() AndAlso Now < until
                              Application.DoEvents()
                          End While
                      End Sub
        Try
            ui.CreateControl()
            AddHandler bob.OnMessage, Sub(s, m) ui.BeginInvoke(Sub() Actions.ProcessMessage(bob, m))
            AddHandler bob.OnIq, Sub(s, iq) ui.BeginInvoke(Sub() Actions.ProcessIQ(bob, iq))
            Dim pushed = 0
            ' OnIq is raised off the test thread, so the counter is increased atomically.
            AddHandler bobElsewhere.OnIq, Sub(s, iq) Threading.Interlocked.Increment(pushed)
            SignInTo(alice, port) : SignInTo(bobElsewhere, port)
            For Each r In rooms
                alice.Send(Packet("<iq xmlns='jabber:client' type='set' to='" & r & "' dt='2026-12-15 06:00:00'><query xmlns='http://jabber.org/protocol/muc#owner'><x xmlns='jabber:x:data' type='submit'>" &
                    "<field var='muc#roomconfig_roomname'><value>" & r & "</value></field><field var='muc#roomconfig_roomowners'><value>1@office</value></field>" &
                    "<field var='muc#roomconfig_roommembers'><value>2@office</value></field></x></query></iq>"))
            Next
            ' One pushed iq per room is awaited, so both rooms exist on the server before bob's
            ' fresh client signs in.
            waitFor(Function() pushed = 2)
            ' ExClient.Init comes before SignInTo, so the room list that arrives during sign-in is
            ' handled with bob as the program's client.
            ExClient.Init(bob) : SignInTo(bob, port)
            ' Rooms are stored in order, so the test waits for the second room and then checks
            ' both.
            waitFor(Function() Modcommon.OMDB.GetChatRoom(rooms(1)) IsNot Nothing)
            Assert.NotNull(Modcommon.OMDB.GetChatRoom(rooms(0)))
            Assert.NotNull(Modcommon.OMDB.GetChatRoom(rooms(1)))
            ' Alice, the owner, sends unavailable presence to the first room only. The second room
            ' must survive it.
            alice.Send(Packet("<presence xmlns='jabber:client' type='unavailable' chatroom='1' to='" & rooms(0) & "'/>"))
            waitFor(Function() Modcommon.OMDB.GetChatRoom(rooms(0)) Is Nothing)
            Assert.Null(Modcommon.OMDB.GetChatRoom(rooms(0)))
            Assert.NotNull(Modcommon.OMDB.GetChatRoom(rooms(1)))
        Finally
            alice.Close() : bob.Close() : bobElsewhere.Close() : ui.Dispose()
            If Not server.HasExited Then server.Kill()
        End Try
    End Sub

    ' The photo key a room's notice names is fetched only when it stays inside the room photo folder.
    <Theory>
    <InlineData("C11215060000.jpg", True)>
    <InlineData("../../C11215060000.jpg", False)>
    Public Sub APhotoKeyLeadingOutOfTheRoomPhotoFolderIsNotFetched(key As String, fetched As Boolean)
        ' The photo folder is set to a new path that is never created, and no sign-in takes place.
        Modcommon.CHATROOM_PHOTO_PATH = Path.Combine(Path.GetTempPath(), "rooms" & Guid.NewGuid().ToString("N"))
        Try
            ' The body carries the photo key. A key that stays inside the folder puts the room on
            ' the download list; one whose "../" steps lead out of the folder does not.
            RoomProfileHelper.ProcessRoomProfile(CType(Packet("<message xmlns='jabber:client' type='headline' from='" & RoomKey & "' mt='16' cmd='1'><body>" & key & "</body></message>"), OM.Packet.protocol.client.Message))
            Assert.Equal(fetched, RoomProfileHelper.CheckRoomExists(RoomKey))
        Finally
            OM.Common.ToDoIntervalTask.RemoveTask("DOWNLOADROOMPROFILE") : RoomProfileHelper.ClearRooms()
        End Try
    End Sub
End Class
