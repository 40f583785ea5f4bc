Imports System.Collections.Concurrent
Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports TortaTro
Imports OM.Client
Imports OM.Packet.protocol.client

' The connection: XMPPClient signs in over its TLS stream to the chat server stand-in (started here on a free
' loopback port), gets the roster and sees other clients' presence; a wrong password ends as UnAuthenticated;
' the message router hands an awaited reply to its callback. The sign-in form finds the stand-in by discovery and
' test-connects a typed address; the stand-in going away and coming back (also to the main window's reconnect in
' serverless mode); change password; the update check.
Public Class ConnectionTests
    Implements IDisposable

    Private _server As Process
    ''' <summary>
    ''' Stays 0 until the first StartServer, and every client that SignIn makes connects to it.
    ''' </summary>
    Private _port As Integer
    Private _users As String
    ''' <summary>
    ''' Written by the OnRoster handler of the client that received its roster last; the sign-in
    ''' test reads it after its only client signs in.
    ''' </summary>
    Private _rosterSize As Integer
    ''' <summary>
    ''' Every client SignIn makes, in call order, so tests address them by index; Dispose closes
    ''' them all.
    ''' </summary>
    Private ReadOnly _clients As New List(Of XMPPClient)

    ' Starts the stand-in with a copy of its users file and these setting lines; started again, it keeps its port and file.
    Private Sub StartServer(Optional udp As Integer = 0, Optional settings As String = "")
        ' The GUID in the file name keeps test instances from sharing a users file; _users is
        ' Nothing only before the first start, so a restart keeps both values.
        If _users Is Nothing Then _users = Path.Combine(Path.GetTempPath(), "users" & Guid.NewGuid().ToString("N") & ".txt") : _port = FreePort()
        _server = StandInServer(_users, _port, udp, settings)
    End Sub

    ' A free loopback port under 32768: the sign-in form keeps a port in a Short.
    Private Shared Function FreePort() As Integer
        Dim rnd As New Random()
        Do
            ' Random.Next excludes its upper bound, so candidates run from 20000 to 32767, all
            ' inside Short's range.
            Dim l As New TcpListener(IPAddress.Loopback, rnd.Next(20000, 32768))
            Try
                l.Start() : l.Stop()
                Return CType(l.LocalEndpoint, IPEndPoint).Port
            Catch ex As SocketException
            End Try
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each c In _clients
            c.Close()
        Next
        If _server Is Nothing Then Return
        ' HasExited guards against killing a process that a test has already stopped.
        If Not _server.HasExited Then _server.Kill()
        If _users IsNot Nothing Then File.Delete(_users)
    End Sub

    ' Connects a client and returns the queue of its state changes (state|details).
    Private Function SignIn(user As String, password As String, Optional presences As BlockingCollection(Of Presence) = Nothing) As BlockingCollection(Of String)
        If _server Is Nothing Then StartServer()
        ' The handlers run on the client's own threads, so state changes go into a thread-safe
        ' queue that NextState takes from with a timeout.
        Dim states As New BlockingCollection(Of String)
        OM.Client.Constants.IS_FULL_SSL = True ' the connection's own tests go over TLS
        Dim c As New XMPPClient With {.ServerIP = "127.0.0.1", .ServerPort = _port, .Username = user, .Password = password}
        ' Each change is queued as the state name, a bar, then the details; the sign-in test
        ' splits the Connected details on ^.
        AddHandler c.ServerStatusChange, Sub(s, st, details) states.Add(st.ToString() & "|" & details)
        ' The handler records how many roster items arrived and sets IsRosterEnd on the client
        ' itself.
        AddHandler c.OnRoster, Sub(s, iq)
                                   _rosterSize = DirectCast(iq.Query, OM.Packet.protocol.iq.Roster).Items.Count
                                   c.IsRosterEnd = True
                               End Sub
        ' Presences are collected only when the caller passes a queue for them.
        If presences IsNot Nothing Then AddHandler c.OnPresence, Sub(s, p) presences.Add(p)
        ' The client is added before Connect, so Dispose closes it even when the test fails while
        ' connecting.
        _clients.Add(c)
        c.Connect()
        Return states
    End Function

    ''' <summary>
    ''' A missing state change fails the test after 15 s instead of blocking the run.
    ''' </summary>
    Private Shared Function NextState(q As BlockingCollection(Of String)) As String
        Dim s As String = Nothing
        Assert.True(q.TryTake(s, 15000), "no state change within 15 s")
        Return s
    End Function

    ' Lets the forms' queued calls run until the condition holds (10 s at most, or the seconds given).
    Private Shared Function WaitFor(cond As Func(Of Boolean), Optional seconds As Integer = 10) As Boolean
        ' DoEvents runs the window messages queued on this thread, such as the forms' invoked
        ' calls and timer ticks, with 20 ms sleeps in between. The condition is checked once more
        ' after the loop, so a result reached at the deadline still counts.
        Dim deadline As Date = Now.AddSeconds(seconds)
        While Not cond() AndAlso Now < deadline
            System.Windows.Forms.Application.DoEvents() : Threading.Thread.Sleep(20)
        End While
        Return cond()
    End Function

    Private Shared Sub Click(c As System.Windows.Forms.Control)
        ' OnClick is protected, so it is called through reflection; this raises Click on labels,
        ' which have no PerformClick.
        GetType(System.Windows.Forms.Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, {EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub SignInGetsDetailsRosterAndOwnPresence()
        Dim presences As New BlockingCollection(Of Presence)
        Dim states = SignIn("bob", "bob1", presences)
        ' The first change is always Connecting, with empty details.
        Assert.Equal("Connecting|", NextState(states))
        Dim connected = NextState(states)
        Assert.StartsWith("Connected|", connected)
        ' Substring(10) drops the ten characters of "Connected|"; the ^-separated fields at
        ' indexes 1, 2, 4 and 5 are then compared.
        Dim details = connected.Substring(10).Split("^"c)
        Assert.Equal({"2", "2@office", "Bob Brown", "Sales"}, {details(1), details(2), details(4), details(5)})
        Dim p As Presence = Nothing
        ' The first presence the client sees is its own, so it comes from its own bare jid.
        Assert.True(presences.TryTake(p, 15000))
        Assert.Equal("2@office", p.From.Bare)
        Assert.Equal(4, _rosterSize)
        Assert.True(_clients(0).Authenticated)
    End Sub

    <Fact>
    Public Sub WrongPasswordEndsUnauthenticatedWithServerText()
        Dim states = SignIn("bob", "nope")
        ' The first state is Connecting; the second carries the server's refusal text as its
        ' details.
        NextState(states)
        Assert.Equal("UnAuthenticated|Invalid user name or password.", NextState(states))
        Assert.False(_clients(0).Authenticated)
    End Sub

    <Fact>
    Public Sub OtherClientSeesSignInStatusAndSignOut()
        Dim seen As New BlockingCollection(Of Presence)
        Dim a = SignIn("alice", "alice1", seen)
        ' Each SignIn gives Connecting and then Connected before the client can be used.
        NextState(a) : NextState(a)
        Dim p As Presence = Nothing
        Assert.True(seen.TryTake(p, 15000)) ' own presence
        Dim b = SignIn("carol", "carol1")
        NextState(b) : NextState(b)
        ' The second client's sign-in reaches the first client as a presence from the second
        ' user's bare jid.
        Assert.True(seen.TryTake(p, 15000))
        Assert.Equal("3@office", p.From.Bare)
        Dim away As New Presence With {.Show = ShowType.away, .Status = "back soon"}
        ' _clients(1) is the second client; its away presence reaches the first client with the
        ' show tag and the status text.
        _clients(1).Send(away)
        Assert.True(seen.TryTake(p, 15000))
        Assert.Equal({"away", "back soon"}, {p.GetTag("show"), p.Status})
        ' Closing the second connection makes the first client receive an unavailable presence.
        _clients(1).Close()
        Assert.True(seen.TryTake(p, 15000))
        Assert.Equal(PresenceType.unavailable, p.Type)
    End Sub

    <Fact>
    Public Sub RouterGivesAnAwaitedReplyToItsCallbackOnly()
        Dim got As Message = Nothing
        ' The GUID in the Id keeps this registry entry apart from those of other tests.
        Dim m As New Message With {.Id = "awaited" & Guid.NewGuid().ToString("N")}
        m.SetAttribute("mt", 5) : m.SetAttribute("cmd", 69)
        ' A callback is registered under the message's Id. ProcessMessage, given no client, hands
        ' the message to that callback and removes the entry, so the id is no longer listed.
        OM.Common.ToDoDelegateArgTask.Add(m.Id, Sub(x) got = x)
        TortaTro.Actions.ProcessMessage(Nothing, m)
        Assert.Same(m, got)
        Assert.False(OM.Common.ToDoDelegateArgTask.CheckTaskExists(m.Id))
    End Sub

    <Fact>
    Public Sub SignInFormWithNoAddressFindsTheStandInAndContinueTestConnectsAndSavesOrSaysItFailed()
        StartServer(TortaTro.Constants.UDP_SERVER_PORT)
        Dim config As String = ConfigHelper.GetPath(), hadConfig As Boolean = File.Exists(config)
        Dim saved As String = CStr(RegistryHelper.GetValue("Security", RegistryKeyword.LinkserverIP))
        ' The config file and the stored address are moved aside, so the form starts with no
        ' address and has to discover one; Finally restores both.
        If hadConfig Then File.Move(config, config & ".bak")
        RegistryHelper.DeleteValue("Security", RegistryKeyword.LinkserverIP)
        Dim f As New frmLogin
        Try
            f.Show()
            Assert.True(WaitFor(Function() f.pnlUserDetail.Visible), "discovery found no server")
            Assert.Equal("127.0.0.1", f.stxtServerIP.TBox.Text)
            Assert.Equal("127.0.0.1", RegistryHelper.GetValue("Security", RegistryKeyword.LinkserverIP))
            ' FreePort gives a port that nothing listens on, so the form's test connection fails
            ' and reports it.
            f.stxtServerIP.TBox.Text = "127.0.0.1:" & FreePort()
            Click(f.lblContinue)
            Assert.True(WaitFor(Function() f.lblTestStatus.Text <> ""), "no answer for a wrong address")
            Assert.Equal("Connection to Server has failed", f.lblTestStatus.Text)
            f.stxtServerIP.TBox.Text = "127.0.0.1:" & _port
            Click(f.lblContinue)
            Assert.True(WaitFor(Function() CStr(RegistryHelper.GetValue("Security", RegistryKeyword.LinkserverIP)) = f.stxtServerIP.TBox.Text), "address not saved: " & f.lblTestStatus.Text)
        Finally
            f.Close() : f.Dispose()
            RegistryHelper.SetValue("Security", RegistryKeyword.LinkserverIP, saved)
            If hadConfig Then File.Move(config & ".bak", config)
        End Try
    End Sub

    <Fact>
    Public Sub StandInStoppingGivesDisconnectedAndTheReconnectSignsInWhenItIsBack()
        Dim states = SignIn("dave", "dave1")
        NextState(states) : NextState(states)
        ' Killing the process drops the TLS connection, and the client reports this as
        ' Disconnected.
        _server.Kill()
        Assert.StartsWith("Disconnected|", NextState(states))
        Assert.Equal(ConnectionState.Disconnected, _clients(0).XmppConnectionState)
        ' StartServer reuses _port and _users, so the same client object can connect again; its
        ' queue then shows Connecting and Connected.
        StartServer()
        _clients(0).Connect()
        NextState(states)
        Assert.StartsWith("Connected|", NextState(states))
    End Sub

    <Fact>
    Public Sub InServerlessModeTheMainWindowsReconnectSignsInWhenTheStandInIsBack()
        Dim states = SignIn("dave", "dave1")
        NextState(states) : NextState(states)
        ' _xClient is set directly, so the main window's reconnect works on the signed-in client.
        Dim main As New frmMain With {._xClient = _clients(0)}
        ' The shared client, the local UDP port and the serverless flag are globals; their current
        ' values are saved here and put back in Finally.
        Dim listener As New UDPListener, before As XMPPClient = ExClient.Client(), udpPort As Integer = UDP_LOCAL_SERVER_PORT
        ' The private field is set through reflection, so the window holds this test's listener,
        ' which Finally stops.
        GetType(frmMain).GetField("_udpListener", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(main, listener)
        Using free As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0)) ' the listener's port, one of this test's own
            ' Binding to port 0 lets the system choose a free port, which is read before the
            ' socket is closed.
            UDP_LOCAL_SERVER_PORT = CType(free.Client.LocalEndPoint, IPEndPoint).Port
        End Using
        Try
            ExClient.Init(_clients(0)) : SERVER_LESS_COMMUNICATION = True
            _server.Kill()
            Assert.StartsWith("Disconnected|", NextState(states))
            StartServer()
            main.lblServer.Tag = "D" ' as the lost connection leaves it, then starts the timer
            ' The reconnect timer is shared by all main windows: one left running by another test's window would tick for that window.
            main.EndTimer() : main.StartTimer()
            ' The reconnect's rounds come about 3 s after StartTimer and every 10 s after: a round that fails is followed by the next.
            Assert.True(WaitFor(Function() _clients(0).XmppConnectionState = ConnectionState.Connected AndAlso _clients(0).Authenticated, 25), "not signed in again")
        Finally
            ' The tray icon is hidden before Dispose, so no icon of this window stays in the
            ' notification area.
            main.EndTimer() : listener.StopUDPListen() : main.NotifyIcon1.Visible = False : main.Dispose()
            ExClient.Init(before) : SERVER_LESS_COMMUNICATION = False : UDP_LOCAL_SERVER_PORT = udpPort
        End Try
    End Sub

    <Fact>
    Public Sub ChangePasswordFormStoresTheNewPasswordThatTheNextSignInNeeds()
        Dim states = SignIn("carol", "carol1")
        NextState(states) : Assert.StartsWith("Connected|", NextState(states))
        ' The form works through ExClient's shared client, so that client is saved here and
        ' replaced by the signed-in one.
        Dim before As XMPPClient = ExClient.Client()
        Dim f As New ChangePassword
        ' SavePassword is switched on so that the form stores the new password where
        ' ConfigHelper.Read finds it. Finally restores the old setting and removes the stored
        ' password.
        Dim savePassword = RegistryHelper.GetValue("Security", RegistryKeyword.SavePassword, False)
        Try
            ExClient.Init(_clients(0))
            RegistryHelper.SetValue("Security", RegistryKeyword.SavePassword, True)
            f.txtOldPassword.TBox.Text = "carol1" : f.txtNewPassword.TBox.Text = "carol2" : f.txtConfirmPassword.TBox.Text = "carol2"
            Click(f.lblOkPassword)
            ' The client holds the new password once the server has accepted it, and the saved copy is the one the next
            ' start reads.
            Assert.True(Threading.SpinWait.SpinUntil(Function() _clients(0).Password = "carol2", 15000))
            Assert.Equal("carol2", ConfigHelper.Read().Password)
        Finally
            ExClient.Init(before) : f.Dispose()
            RegistryHelper.SetValue("Security", RegistryKeyword.SavePassword, savePassword)
            RegistryHelper.DeleteValue("Security", RegistryKeyword.LinkserverPassword)
        End Try
        Dim old = SignIn("carol", "carol1")
        NextState(old)
        Assert.StartsWith("UnAuthenticated|", NextState(old))
        Dim renewed = SignIn("carol", "carol2")
        NextState(renewed)
        Assert.StartsWith("Connected|", NextState(renewed))
    End Sub

    <Fact>
    Public Sub UpdateCheckShowsTheStandInsNewerVersionAndTheOwnVersionIsNoUpdate()
        StartServer(settings:="clientversion=9.9.9" & vbLf)
        Dim messages As New BlockingCollection(Of Message)
        Dim states = SignIn("dave", "dave1")
        ' Messages are only collected, not routed, so the test can pick out the version answer and
        ' route that one itself.
        AddHandler _clients(0).OnMessage, Sub(s, m) messages.Add(m)
        NextState(states) : NextState(states)
        Dim before As XMPPClient = ExClient.Client()
        Dim updates As UpdateVersion = TortaTro.My.MyProject.Forms.UpdateVersion
        Try
            ExClient.Init(_clients(0))
            ' The request goes out through ExClient's shared client, which is why that client was
            ' replaced just above.
            AutoUpdateClient.RequestLatestVersionNumber()
            Dim m As Message = Nothing
            Do
                Assert.True(messages.TryTake(m, 15000), "no update answer")
            Loop Until m.GetAttribute("cmd") = "53"
            ' Routing the answer shows the UpdateVersion form, and its first control carries the
            ' offered version.
            Actions.ProcessMessage(_clients(0), m)
            Assert.True(updates.Visible)
            Assert.Contains("9.9.9", updates.Controls(0).Text)
            ' The body is rebuilt from the prefix and the running assembly's version, so the check
            ' compares the program's version with itself.
            m.Body = "om_wpatch_" & TortaTro.My.MyProject.Application.Info.Version.ToString()
            Assert.False(AutoUpdateClient.IsLatestVersion(m, Nothing))
        Finally
            ExClient.Init(before) : updates.Close()
        End Try
    End Sub
End Class
