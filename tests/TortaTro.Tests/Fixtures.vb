Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports TortaTro
Imports OM.User
Imports OM.Packet
Imports OM.Packet.protocol.iq

' What several test classes set up alike: the chat server stand-in on a loopback port and a client signed in to it, the
' server end of a client's connection that keeps what the client writes, the local databases in a temp folder, a roster.
Friend Module Fixtures

    ' The stand-in's folder (stubs/server), found upward from the tests' own.
    Function ServerFolder() As String
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(root, "stubs", "server"))
            root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return Path.Combine(root, "stubs", "server")
    End Function

    ' Starts the stand-in (built by .ci/run) on port with the users file (made from the stand-in's own, these setting
    ' lines first, when it is not there yet) and waits for its "listening" line; udp 0 turns its discovery answer off.
    Function StandInServer(users As String, port As Integer, Optional udp As Integer = 0, Optional settings As String = "", Optional more As String = "") As Process
        Dim dir As String = ServerFolder()
        If Not File.Exists(users) Then File.WriteAllText(users, settings & File.ReadAllText(Path.Combine(dir, "users.txt")))
        Dim server = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" --port {1} --udp {2} {3} --users ""{4}""", Path.Combine(dir, "bin", "Debug", "net48", "ChatServer.exe"), port, udp, more, users)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        Assert.StartsWith("listening", server.StandardOutput.ReadLine())
        Return server
    End Function

    ' A free loopback port, as the system picks it.
    Function LoopbackPort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start() : Dim port = CType(l.LocalEndpoint, IPEndPoint).Port : l.Stop()
        Return port
    End Function

    ' Connects the client to the stand-in on port and waits (10 s at most) until it is signed in.
    Sub SignInTo(c As OM.Client.XMPPClient, port As Integer)
        OM.Client.Constants.IS_FULL_SSL = False ' plain stream: the TLS path is the connection tests'
        c.ServerIP = "127.0.0.1" : c.ServerPort = port
        AddHandler c.OnRoster, Sub(s, iq) c.IsRosterEnd = True
        c.Connect()
        Dim until = Date.Now.AddSeconds(10)
        While Not c.Authenticated AndAlso Date.Now < until
            Threading.Thread.Sleep(50)
        End While
        Assert.True(c.Authenticated, c.Username & " not signed in within 10 s")
    End Sub

    ' The local databases (OM.db3, OMLog.db3) in a new temp folder, which is the profile and temp folder too; returns it.
    Function TempDatabases(prefix As String) As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), prefix & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Modcommon.OMDB = New OM.OMDB.OMRepository(Path.Combine(dir, "OM.db3"))
        Modcommon.OMLOGDB = New OM.OMDB.OMLogRepository(Path.Combine(dir, "OMLog.db3"))
        Modcommon.PROFILE_PATH = dir : Modcommon.TEMP_PATH = dir
        Return dir
    End Function

    ' Closes them and deletes the folder (one still in use stays).
    Sub DropDatabases(dir As String)
        Modcommon.OMLOGDB.Dispose() : Modcommon.OMDB.Dispose()
        Try
            Directory.Delete(dir, True)
        Catch ex As IOException
        End Try
    End Sub

    ' New user and group lists with these users ("id|name", of the domain, in Sales) taken in as the client's roster.
    Sub Roster(domain As String, ParamArray users As String())
        UserCollection.Init() : GroupCollection.Init()
        For Each p As String In users
            Dim a() As String = p.Split("|"c)
            Dim item As New RosterItem With {.Jid = New Jid(a(0) & "@" & domain), .Name = a(1)}
            item.AddGroup("Sales")
            Actions.ProcessRoster(ExClient.Client, item, True, False, False)
        Next
    End Sub
End Module

' The server end of a client's connection (a socket of the test): it opens the stream and keeps what the client writes.
Friend Class Wire
    Private ReadOnly _sent As New Text.StringBuilder
    Private ReadOnly _tcp As TcpClient

    Public Sub New(client As OM.Client.XMPPClient)
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Try
            OM.Client.Constants.IS_FULL_SSL = False
            client.ServerIP = "127.0.0.1"
            client.ServerPort = CType(listener.LocalEndpoint, IPEndPoint).Port
            client.Connect()
            Dim accept = listener.AcceptTcpClientAsync()
            Assert.True(accept.Wait(5000), "The client did not connect.")
            _tcp = accept.Result
        Finally
            listener.Stop()
        End Try
        Dim s As NetworkStream = _tcp.GetStream()
        Dim header = Text.Encoding.UTF8.GetBytes("<stream:stream xmlns='jabber:client' xmlns:stream='http://etherx.jabber.org/streams' from='chat.local'>")
        s.Write(header, 0, header.Length)
        Dim t As New Threading.Thread(Sub()
                                          Dim buf(8191) As Byte
                                          Dim n As Integer
                                          Try
                                              Do
                                                  n = s.Read(buf, 0, buf.Length)
                                                  SyncLock _sent
                                                      _sent.Append(Text.Encoding.UTF8.GetString(buf, 0, n))
                                                  End SyncLock
                                              Loop While n > 0
                                          Catch
                                          End Try
                                      End Sub) With {.IsBackground = True}
        t.Start()
        ' The plain (not TLS) stream is chosen once the client writes; the setting goes back for the tests after.
        Dim until As Date = Now.AddSeconds(5)
        While Sent(10).Length = 0 AndAlso Now < until
        End While
        OM.Client.Constants.IS_FULL_SSL = True
    End Sub

    ' What the client wrote so far (after a short wait for the socket).
    Public Function Sent(Optional waitMs As Integer = 300) As String
        Threading.Thread.Sleep(waitMs)
        SyncLock _sent
            Return _sent.ToString()
        End SyncLock
    End Function

    Public Sub Close()
        _tcp.Close()
    End Sub
End Class
