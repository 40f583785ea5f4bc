Imports System.Collections.Concurrent
Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports OM.Client
Imports OM.Packet.protocol.client

' The connection: XMPPClient signs in over its TLS stream to the chat server stand-in (started here on a free
' loopback port), gets the roster and sees other clients' presence; a wrong password ends as UnAuthenticated;
' the message router hands an awaited reply to its callback.
Public Class ConnectionTests
    Implements IDisposable

    Private _server As Process
    Private _port As Integer
    Private _users As String
    Private _rosterSize As Integer
    Private ReadOnly _clients As New List(Of XMPPClient)

    ' Starts the stand-in (built by .ci/run) on a free loopback port with a copy of its users file.
    Private Sub StartServer()
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(root, "stubs", "server"))
            root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Dim dir As String = Path.Combine(root, "stubs", "server", "bin", "Debug", "net48")
        _users = Path.Combine(Path.GetTempPath(), "users" & Guid.NewGuid().ToString("N") & ".txt")
        File.Copy(Path.Combine(root, "stubs", "server", "users.txt"), _users)
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start() : _port = CType(l.LocalEndpoint, IPEndPoint).Port : l.Stop()
        _server = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" --port {1} --udp 0 --users ""{2}""", Path.Combine(dir, "ChatServer.exe"), _port, _users)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        Assert.StartsWith("listening", _server.StandardOutput.ReadLine())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each c In _clients
            c.Close()
        Next
        If _server Is Nothing Then Return
        If Not _server.HasExited Then _server.Kill()
        File.Delete(_users)
    End Sub

    ' Connects a client and returns the queue of its state changes (state|details).
    Private Function SignIn(user As String, password As String, Optional presences As BlockingCollection(Of Presence) = Nothing) As BlockingCollection(Of String)
        If _server Is Nothing Then StartServer()
        Dim states As New BlockingCollection(Of String)
        OM.Client.Constants.IS_FULL_SSL = True ' the connection's own tests go over TLS
        Dim c As New XMPPClient With {.ServerIP = "127.0.0.1", .ServerPort = _port, .Username = user, .Password = password}
        AddHandler c.ServerStatusChange, Sub(s, st, details) states.Add(st.ToString() & "|" & details)
        AddHandler c.OnRoster, Sub(s, iq)
                                   _rosterSize = DirectCast(iq.Query, OM.Packet.protocol.iq.Roster).Items.Count
                                   c.IsRosterEnd = True
                               End Sub
        If presences IsNot Nothing Then AddHandler c.OnPresence, Sub(s, p) presences.Add(p)
        _clients.Add(c)
        c.Connect()
        Return states
    End Function

    Private Shared Function NextState(q As BlockingCollection(Of String)) As String
        Dim s As String = Nothing
        Assert.True(q.TryTake(s, 15000), "no state change within 15 s")
        Return s
    End Function

    <Fact>
    Public Sub SignInGetsDetailsRosterAndOwnPresence()
        Dim presences As New BlockingCollection(Of Presence)
        Dim states = SignIn("bob", "bob1", presences)
        Assert.Equal("Connecting|", NextState(states))
        Dim connected = NextState(states)
        Assert.StartsWith("Connected|", connected)
        Dim details = connected.Substring(10).Split("^"c)
        Assert.Equal({"2", "2@office", "Bob Brown", "Sales"}, {details(1), details(2), details(4), details(5)})
        Dim p As Presence = Nothing
        Assert.True(presences.TryTake(p, 15000))
        Assert.Equal("2@office", p.From.Bare)
        Assert.Equal(4, _rosterSize)
        Assert.True(_clients(0).Authenticated)
    End Sub

    <Fact>
    Public Sub WrongPasswordEndsUnauthenticatedWithServerText()
        Dim states = SignIn("bob", "nope")
        NextState(states)
        Assert.Equal("UnAuthenticated|Invalid user name or password.", NextState(states))
        Assert.False(_clients(0).Authenticated)
    End Sub

    <Fact>
    Public Sub OtherClientSeesSignInStatusAndSignOut()
        Dim seen As New BlockingCollection(Of Presence)
        Dim a = SignIn("alice", "alice1", seen)
        NextState(a) : NextState(a)
        Dim p As Presence = Nothing
        Assert.True(seen.TryTake(p, 15000)) ' own presence
        Dim b = SignIn("carol", "carol1")
        NextState(b) : NextState(b)
        Assert.True(seen.TryTake(p, 15000))
        Assert.Equal("3@office", p.From.Bare)
        Dim away As New Presence With {.Show = ShowType.away, .Status = "back soon"}
        _clients(1).Send(away)
        Assert.True(seen.TryTake(p, 15000))
        Assert.Equal({"away", "back soon"}, {p.GetTag("show"), p.Status})
        _clients(1).Close()
        Assert.True(seen.TryTake(p, 15000))
        Assert.Equal(PresenceType.unavailable, p.Type)
    End Sub

    <Fact>
    Public Sub RouterGivesAnAwaitedReplyToItsCallbackOnly()
        Dim got As Message = Nothing
        Dim m As New Message With {.Id = "awaited" & Guid.NewGuid().ToString("N")}
        m.SetAttribute("mt", 5) : m.SetAttribute("cmd", 69)
        OM.Common.ToDoDelegateArgTask.Add(m.Id, Sub(x) got = x)
        TortaTro.Actions.ProcessMessage(Nothing, m)
        Assert.Same(m, got)
        Assert.False(OM.Common.ToDoDelegateArgTask.CheckTaskExists(m.Id))
    End Sub
End Class
