Imports System.Collections.Concurrent
Imports System.Diagnostics
Imports OM.Client
Imports OM.Common
Imports OM.Packet.protocol.client

' Custom groups: CustomGroupHelper's requests as the user list, the group forms and the Settings page make them, answered by the
' chat server stand-in (started here on a free loopback port, signed in as alice) and routed back by Actions.ProcessMessage
' into the local database (a temp file).
Public Class CustomGroupTests
    Implements IDisposable

    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "tt-cg-" & Guid.NewGuid().ToString("N"))
    Private _server As Process
    Private _client As XMPPClient

    Public Sub New()
        Directory.CreateDirectory(_dir)
        ' The program's shared database is pointed at the temp file, and FavouriteHelper's state
        ' is cleared so that no favourites from another test carry over.
        Modcommon.OMDB = New OM.OMDB.OMRepository(Path.Combine(_dir, "OM.db3"))
        FavouriteHelper.ClearAll()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _client IsNot Nothing Then _client.Close()
        If _server IsNot Nothing AndAlso Not _server.HasExited Then _server.Kill()
        ' ExClient is reset so that later tests do not reach this closed client.
        ExClient.Init(Nothing)
        Modcommon.OMDB.Dispose()
        FavouriteHelper.ClearAll()
        Directory.Delete(_dir, True)
    End Sub

    ' Starts the stand-in (built by .ci/run) and signs alice (id 1) in; incoming messages go to the program's dispatcher.
    Private Sub SignIn()
        Dim port = LoopbackPort()
        _server = StandInServer(Path.Combine(_dir, "users.txt"), port)
        _client = New XMPPClient With {.Username = "alice", .Password = "alice1"}
        ' Every incoming message goes through Actions.ProcessMessage, which writes group answers
        ' into the local database and hands them to the registered task.
        AddHandler _client.OnMessage, Sub(s, m) Actions.ProcessMessage(_client, m)
        ExClient.Init(_client)
        SignInTo(_client, port)
    End Sub

    ' Runs a request under a caller's task ID, as the program's callers register one, and returns the answer handed to it.
    Private Shared Function Ask(request As Action(Of String)) As Message
        Dim answers As New BlockingCollection(Of Message)
        ' Each request runs under a new unique id, and the answer registered under that id must
        ' arrive within 5 s.
        Dim taskID As String = Func.GetUniqueAlphaNumericID()
        ToDoDelegateArgTask.Add(taskID, Sub(m) answers.Add(m))
        request(taskID)
        Dim answer As Message = Nothing
        Assert.True(answers.TryTake(answer, 5000), "no answer within 5 s")
        Return answer
    End Function

    Private Shared Function Members(groupID As Long) As String
        ' A member shows as its group name, else its ckey, else its server user id, joined with
        ' commas; "2,3,Sales" means users 2 and 3 and the group Sales.
        Return String.Join(",", Modcommon.OMDB.GetCustomGroupUsers(groupID).Select(Function(u) If(u.GroupName, If(u.ckey, CStr(u.ServerUserID)))))
    End Function

    <Fact>
    Public Sub NewEditAndDeleteGoThroughTheServerIntoTheLocalDatabase()
        SignIn()
        ' Id 0 creates a group, and a Null body means the server accepted it.
        Assert.Null(Ask(Sub(t) CustomGroupHelper.AddCustomGroupToServer(t, 0, "Team", False, "2,3", "Sales", "")).Body)
        Dim g = Modcommon.OMDB.GetCustomGroups().Single()
        Assert.Equal({"Team", CStr(g.CustomGroupID)}, {g.CustomGroupName, CStr(Modcommon.OMDB.GetServerCustomGroupID(g.CustomGroupID))})
        Assert.Equal("2,3,Sales", Members(g.CustomGroupID))
        ' Sending the server id again with a new name and new members replaces both and keeps the
        ' local id.
        Ask(Sub(t) CustomGroupHelper.AddCustomGroupToServer(t, g.ServerCustomGroupID, "Team B", False, "4", "", ""))
        Assert.Equal(g.CustomGroupID, Modcommon.OMDB.GetCustomGroupIDByName("Team B"))
        Assert.Equal("4", Members(g.CustomGroupID))
        ' An empty name and an empty member list delete the group.
        Ask(Sub(t) CustomGroupHelper.AddCustomGroupToServer(t, g.ServerCustomGroupID, "", False, "", "", ""))
        Assert.Empty(Modcommon.OMDB.GetAllCustomGroups())
    End Sub

    <Fact>
    Public Sub FavouritesAreTheDefaultGroupAndItsMembersAreToggled()
        SignIn()
        FavouriteHelper.AddFavouriteUsers("2")
        ' Id 0 makes the default group from the favourite users; GetCustomGroups does not list it.
        Ask(Sub(t) CustomGroupHelper.AddFavoriteGroup(t, 0))
        Dim fav = Modcommon.OMDB.GetDefaultCustomGroup().Single()
        Assert.Equal(CustomGroupHelper.FAVORITES_GROUP, fav.CustomGroupName)
        Assert.Empty(Modcommon.OMDB.GetCustomGroups())
        ' The True call adds the room and the False call removes user 2, so only the room remains,
        ' and the favourite lookups follow that change.
        Ask(Sub(t) CustomGroupHelper.AddCustomGroupUsersToServer(t, fav.ServerCustomGroupID, True, "", "", "r1@conference.office"))
        Ask(Sub(t) CustomGroupHelper.AddCustomGroupUsersToServer(t, fav.ServerCustomGroupID, False, "2", "", ""))
        Assert.Equal("r1@conference.office", Members(fav.CustomGroupID))
        Assert.True(IsFavouriteChatRoom("r1@conference.office"))
        Assert.False(IsFavouriteUser("2"))
    End Sub

    <Fact>
    Public Sub AListIsSentOnlyWhenTheHeldVersionIsOldOrTheRequestForced()
        SignIn()
        Ask(Sub(t) CustomGroupHelper.AddCustomGroupToServer(t, 0, "Team", False, "2", "", ""))
        Dim current = Ask(Sub(t) CustomGroupHelper.RequestCustomGroups(t, False))
        Assert.Equal("1", current.GetAttribute("unchanged"))
        Assert.Null(current.SelectSingleElement("groups"))
        ' A fresh database holds no version, so the next request, though not forced, receives the
        ' full list.
        Modcommon.OMDB.Dispose()
        Modcommon.OMDB = New OM.OMDB.OMRepository(Path.Combine(_dir, "fresh.db3"))
        Ask(Sub(t) CustomGroupHelper.RequestCustomGroups(t, False))
        Assert.Equal("2", Members(Modcommon.OMDB.GetCustomGroupIDByName("Team")))
        ' A forced request returns the list even though the version is now current.
        Assert.NotNull(Ask(Sub(t) CustomGroupHelper.RequestCustomGroups(t, True)).SelectSingleElement("groups"))
    End Sub

    <Fact>
    Public Sub ARefusedChangeReachesTheCallerAndLeavesTheGroupsAsTheyWere()
        SignIn()
        Ask(Sub(t) CustomGroupHelper.AddCustomGroupToServer(t, 0, "Team", False, "2", "", ""))
        ' The names differ only in case and still clash; the refusal text reaches the caller as
        ' the body, and the group's members stay as they were.
        Assert.Equal("A group named 'team' exists already.", Ask(Sub(t) CustomGroupHelper.AddCustomGroupToServer(t, 0, "team", False, "3", "", "")).Body)
        ' 999 names no group, so the server refuses with some text.
        Assert.NotEmpty(Ask(Sub(t) CustomGroupHelper.AddCustomGroupUsersToServer(t, 999, True, "3", "", "")).Body)
        Assert.Equal("2", Members(Modcommon.OMDB.GetCustomGroupIDByName("Team")))
    End Sub

    <Fact>
    Public Sub WithoutAConnectionTheCallerIsAnsweredAtOnce()
        ' A client that never connected makes the helper answer the task at once, without asking
        ' the server.
        ExClient.Init(New XMPPClient())
        Assert.Equal("Not connected to the server.", Ask(Sub(t) CustomGroupHelper.RequestCustomGroups(t, True)).Body)
    End Sub
End Class
