Imports System.Collections.Concurrent
Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports OM.Client
Imports OM.Common
Imports OM.Packet
Imports OM.Packet.protocol.client

' Log sync at sign-in: what alice sent while bob was signed out reaches bob's log database through the program's sync
' request (Actions.RequestCentralLogOnly) and ChatLogHelper, answered by the chat server stand-in (started here).
Public Class LogSyncTests
    Implements IDisposable

    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "tt-ls-" & Guid.NewGuid().ToString("N"))
    Private _server As Process
    Private ReadOnly _clients As New List(Of XMPPClient)

    Public Sub New()
        Directory.CreateDirectory(_dir)
        Modcommon.OMDB = New OM.OMDB.OMRepository(Path.Combine(_dir, "OM.db3"))
        Modcommon.OMLOGDB = New OM.OMDB.OMLogRepository(Path.Combine(_dir, "OMLog.db3"))
        Modcommon.PROFILE_PATH = _dir : Modcommon.TEMP_PATH = _dir
        Modcommon.CHATLOG_SAVE = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each c In _clients
            c.Close()
        Next
        If _server IsNot Nothing AndAlso Not _server.HasExited Then _server.Kill()
        OM.Common.ToDoIntervalTask.RemoveTask("CHATLOGPROCESSQUEUE")
        OM.Common.ToDoIntervalTask.RemoveTask("RECENTTAB")
        ExClient.Init(Nothing)
        Modcommon.SERVER_VERSION = Nothing
        Modcommon.OMLOGDB.Dispose() : Modcommon.OMDB.Dispose()
        Try
            Directory.Delete(_dir, True)
        Catch ex As IOException
        End Try
    End Sub

    Private Function SignIn(port As Integer, user As String, onMessage As Action(Of XMPPClient, Message)) As XMPPClient
        OM.Client.Constants.IS_FULL_SSL = False ' plain stream: the TLS path is the connection tests'
        Dim c As New XMPPClient With {.ServerIP = "127.0.0.1", .ServerPort = port, .Username = user, .Password = user & "1"}
        AddHandler c.OnRoster, Sub(s, iq) c.IsRosterEnd = True
        AddHandler c.OnMessage, Sub(s, m) onMessage(c, m)
        _clients.Add(c)
        c.Connect()
        Dim until = Date.Now.AddSeconds(10)
        While Not c.Authenticated AndAlso Date.Now < until
            Threading.Thread.Sleep(50)
        End While
        Assert.True(c.Authenticated, user & " not signed in within 10 s")
        Return c
    End Function

    <Fact>
    Public Sub MessagesSentWhileSignedOutComeIntoTheLogDatabaseThroughTheSignInSync()
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(root, "stubs", "server"))
            root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Dim users As String = Path.Combine(_dir, "users.txt")
        File.Copy(Path.Combine(root, "stubs", "server", "users.txt"), users)
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start() : Dim port = CType(l.LocalEndpoint, IPEndPoint).Port : l.Stop()
        _server = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" --port {1} --udp 0 --users ""{2}""", Path.Combine(root, "stubs", "server", "bin", "Debug", "net48", "ChatServer.exe"), port, users)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        Assert.StartsWith("listening", _server.StandardOutput.ReadLine())

        ' alice (1) writes to bob (2), who is signed out: the server says it keeps each message.
        Dim kept As New BlockingCollection(Of Message)
        Dim alice = SignIn(port, "alice", Sub(c, m) If m.ToString().Contains("serverdelivered") Then kept.Add(m))
        For Each body In {"first while away", "second while away"}
            alice.Send(New Message With {.Type = MessageType.chat, .To = New Jid("2@office"), .Id = Func.GetUniqueAlphaNumericID(), .Body = body})
            Assert.True(kept.TryTake(Nothing, 5000), "the server did not keep the message within 5 s")
        Next

        Dim bob = SignIn(port, "bob", Sub(c, m) Actions.ProcessMessage(c, m))
        ExClient.Init(bob)
        Modcommon.SERVER_VERSION = New System.Version(2, 0, 0)
        Actions.RequestCentralLogOnly()
        Dim logs As List(Of OM.OMDB.DTO.UserLog) = Nothing
        Dim until = Date.Now.AddSeconds(5)
        Do
            Threading.Thread.Sleep(50)
            logs = Modcommon.OMLOGDB.GetLogofUser(Modcommon.OMLOGDB.CTableName(Now), 1)
        Loop While logs.Count < 2 AndAlso Date.Now < until
        Assert.Equal({"R first while away True", "R second while away True"}, logs.OrderBy(Function(x) x.Message).Select(Function(x) String.Join(" ", x.Type, x.Message, x.IsUnread)))
    End Sub
End Class
