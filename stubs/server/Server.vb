' Stand-in for the chat ("link") server, to run and test the client on this machine: signs users in from a plain
' data file, sends the roster, relays presence, messages and IQs between connected clients, keeps offline messages,
' answers the UDP server discovery and the commands of the sign-in path from its own state. One XML stream per
' client, over TLS (a self-signed certificate made at start) when the client opens with a TLS handshake.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports System.Xml

Public Class UserRecord
    Public Id As Integer, Name As String, Password As String, Display As String, Dept As String, Role As String
    Public Gender As String, Email As String, Phone As String
    Public Show As String = "Online", Status As String = String.Empty
End Class

Public Class Session
    Public Stream As Stream, User As UserRecord, Resource As String, Available As Boolean
    Public ReadOnly Property Jid As String
        Get
            Return String.Format("{0}@{1}/{2}", User.Id, Server.Domain, Resource)
        End Get
    End Property
    Public Sub Send(x As Object)
        Dim b = Encoding.UTF8.GetBytes(If(TypeOf x Is XElement, DirectCast(x, XElement).ToString(SaveOptions.DisableFormatting), x.ToString()))
        Try
            SyncLock Me
                Stream.Write(b, 0, b.Length) : Stream.Flush()
            End SyncLock
        Catch ex As Exception
            Console.WriteLine("send to {0} failed: {1}", User?.Name, ex.Message)
        End Try
    End Sub
End Class

Partial Public Class Server
    Public Shared Domain As String = "office"
    Private ReadOnly _usersFile As String
    Private ReadOnly _users As New List(Of UserRecord)
    Private ReadOnly _settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _sessions As New List(Of Session)
    Private ReadOnly _offline As New Dictionary(Of Integer, List(Of XElement))
    Private ReadOnly _cert As X509Certificate2

    Public Sub New(usersFile As String)
        _usersFile = usersFile
        For Each line In File.ReadAllLines(usersFile)
            If line.Trim = "" OrElse line.StartsWith("#") Then Continue For
            Dim f = line.Split("|"c)
            If f.Length >= 6 Then
                _users.Add(New UserRecord With {.Id = CInt(f(0)), .Name = f(1), .Password = f(2), .Display = f(3), .Dept = f(4), .Role = f(5),
                    .Gender = If(f.Length > 6, f(6), ""), .Email = If(f.Length > 7, f(7), ""), .Phone = If(f.Length > 8, f(8), "")})
            ElseIf line.Contains("=") Then
                _settings(line.Split("="c)(0).Trim) = line.Substring(line.IndexOf("="c) + 1).Trim
            End If
        Next
        If _settings.ContainsKey("domain") Then Domain = _settings("domain")
        ' Mono has no CertificateRequest: the certificate is built and packed (PKCS#12) with Mono.Security.
        ' A key whose numbers all have their full length: TLS under Mono fails now and then with a shorter one. Mono's TLS reads
        ' the key from the PKCS#12 itself and, for about one key in 100, takes none (every handshake then fails): made again then.
        Dim key As RSACryptoServiceProvider
        Dim k As RSAParameters
        Do
            key = New RSACryptoServiceProvider(2048)
            k = key.ExportParameters(True)
            If k.Modulus.Length <> 256 OrElse k.D.Length <> 256 OrElse Not {k.P, k.Q, k.DP, k.DQ, k.InverseQ}.All(Function(b) b.Length = 128) Then Continue Do
            ' A positive serial number whatever the byte order (TLS refuses a negative one).
            Dim serial() As Byte = Guid.NewGuid.ToByteArray()
            serial(0) = CByte((serial(0) And &H7F) Or 1) : serial(15) = CByte((serial(15) And &H7F) Or 1)
            Dim cb As New Mono.Security.X509.X509CertificateBuilder(3) With {.SerialNumber = serial, .IssuerName = "CN=" & Domain,
                .SubjectName = "CN=" & Domain, .NotBefore = Date.UtcNow.AddDays(-1), .NotAfter = Date.UtcNow.AddYears(1), .SubjectPublicKey = key, .Hash = "SHA256"}
            Dim p12 As New Mono.Security.X509.PKCS12() With {.Password = ""}
            p12.AddCertificate(New Mono.Security.X509.X509Certificate(cb.Sign(key)))
            p12.AddPkcs8ShroudedKeyBag(key)
            _cert = New X509Certificate2(p12.GetBytes(), "")
        Loop Until _cert IsNot Nothing AndAlso _cert.HasPrivateKey
    End Sub

    Private Function Setting(name As String, def As String) As String
        Dim v As String = Nothing
        Return If(_settings.TryGetValue(name, v), v, def)
    End Function

    Public Sub Run(port As Integer, udpPort As Integer)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        If udpPort > 0 Then
            Dim t As New Thread(Sub() AnswerDiscovery(udpPort)) With {.IsBackground = True}
            t.Start()
        End If
        Console.WriteLine("listening on 127.0.0.1:{0}, {1} users", CType(listener.LocalEndpoint, IPEndPoint).Port, _users.Count)
        If WebPort > 0 Then ServeWall()
        Do
            Dim tcp = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(tcp)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    ' Discovery: the client's IAMLINKSERVER is answered when it comes over loopback (where the TCP listener is), so the
    ' client learns an address it can reach.
    Private Sub AnswerDiscovery(udpPort As Integer)
        Using udp As New UdpClient(New IPEndPoint(IPAddress.Any, udpPort))
            Do
                Dim remote As New IPEndPoint(IPAddress.Any, 0)
                Dim data = udp.Receive(remote)
                If Encoding.UTF8.GetString(data).Trim = "IAMLINKSERVER" AndAlso IPAddress.IsLoopback(remote.Address) Then
                    Dim reply = Encoding.UTF8.GetBytes("IAMLINKSERVER")
                    udp.Send(reply, reply.Length, remote)
                End If
            Loop
        End Using
    End Sub

    Private Sub Serve(tcp As TcpClient)
        Dim s As New Session
        Try
            ' A client with full SSL opens with a TLS handshake (first byte 22); otherwise the XML stream comes in plain text.
            Dim first(0) As Byte
            tcp.Client.Receive(first, 1, SocketFlags.Peek)
            If first(0) = AscW("F"c) Then ServeFile(tcp) : Return
            s.Stream = tcp.GetStream()
            If first(0) = 22 Then
                Dim ssl As New SslStream(s.Stream, False)
                ' One handshake at a time: Mono's TLS fails (for good) when two use the certificate's key at once.
                SyncLock _cert
                    ssl.AuthenticateAsServer(_cert, False, System.Security.Authentication.SslProtocols.Tls12, False)
                End SyncLock
                s.Stream = ssl
            End If
            Dim reader = XmlReader.Create(s.Stream, New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Prohibit})
            reader.MoveToContent()
            ' The stream header says version 1.0, but no stream features come after it, and the
            ' client's first element is taken as its sign-in. An XMPP server announces its
            ' features at this point.
            s.Send(String.Format("<?xml version='1.0'?><stream:stream xmlns='jabber:client' xmlns:stream='http://etherx.jabber.org/streams' id='{0}' from='{1}' version='1.0'>", Guid.NewGuid.ToString("N"), Domain))
            reader.Read()
            Do While Not reader.EOF
                If reader.NodeType = XmlNodeType.Element AndAlso reader.Depth = 1 Then
                    ' A subtree reader stops at the element's end, so nothing waits for the next element before this one is handled.
                    Dim el As XElement
                    Using subtree = reader.ReadSubtree()
                        el = XElement.Load(subtree)
                    End Using
                    If Not Handle(s, el) Then Exit Do
                ElseIf reader.NodeType = XmlNodeType.EndElement AndAlso reader.Depth = 0 Then
                    Exit Do
                End If
                reader.Read()
            Loop
            s.Send("</stream:stream>")
        Catch ex As Exception
            Console.WriteLine("connection ended: {0} {1}", ex.Message, ex.InnerException?.Message)
        Finally
            SignOff(s)
            tcp.Close()
        End Try
    End Sub

    Private Sub SignOff(s As Session)
        Dim wasAvailable As Boolean
        SyncLock _sessions
            If Not _sessions.Remove(s) Then Return
            wasAvailable = s.Available
        End SyncLock
        Console.WriteLine("{0} signed out", s.User.Name)
        Dim rooms As KeyValuePair(Of String, Dictionary(Of Session, String))()
        SyncLock _rooms
            rooms = _rooms.Where(Function(r) r.Value.ContainsKey(s)).ToArray()
        End SyncLock
        For Each r In rooms
            Leave(r.Key, s, r.Value(s), Nothing)
        Next
        If wasAvailable AndAlso Not Sessions().Any(Function(o) o.User Is s.User AndAlso o.Available) Then
            Broadcast(New XElement("presence", New XAttribute("from", s.Jid), New XAttribute("type", "unavailable")))
        End If
    End Sub

    Private Function Sessions() As Session()
        SyncLock _sessions
            Return _sessions.ToArray()
        End SyncLock
    End Function

    Private Sub Broadcast(el As XElement)
        ' The presence goes to every available session of every user, with no subscription check.
        ' An XMPP server sends a user's presence only to that user's subscribers.
        For Each o In Sessions().Where(Function(x) x.Available)
            o.Send(el)
        Next
    End Sub

    Private Function FindUser(jid As String) As UserRecord
        If String.IsNullOrEmpty(jid) OrElse Not jid.Contains("@") Then Return Nothing
        Dim id As Integer
        If Not Integer.TryParse(jid.Split("@"c)(0), id) Then Return Nothing
        Return _users.FirstOrDefault(Function(u) u.Id = id)
    End Function

    Private Shared Function Q(el As XElement, ns As String) As XElement
        Return el.Elements().FirstOrDefault(Function(c) c.Name.LocalName = "query" AndAlso c.Name.NamespaceName = ns)
    End Function

    ' Returns False when the stream is to end.
    Private Function Handle(s As Session, el As XElement) As Boolean
        Dim name = el.Name.LocalName
        If s.User Is Nothing Then
            Dim auth = Q(el, "jabber:iq:auth")
            If name <> "iq" OrElse auth Is Nothing Then Return False
            Return SignIn(s, el, auth)
        End If
        Dim toJid = CStr(el.Attribute("to"))
        el.SetAttributeValue("from", s.Jid)
        If LogSync(s, el, toJid) Then Return True
        If IsRoom(toJid) Then
            If Not (name = "iq" AndAlso FileOffer(s, el, Nothing)) Then HandleRoom(s, el, name, toJid)
            Return True
        End If
        Select Case name
            Case "presence" : HandlePresence(s, el, toJid)
            Case "message" : HandleMessage(s, el, toJid)
            Case "iq" : HandleIq(s, el, toJid)
        End Select
        Return True
    End Function

    Private Function SignIn(s As Session, iq As XElement, auth As XElement) As Boolean
        Dim ns = auth.Name.Namespace
        Dim uname = CStr(auth.Element(ns + "username")), pw = CStr(auth.Element(ns + "password"))
        Dim u = _users.FirstOrDefault(Function(x) String.Equals(x.Name, uname, StringComparison.OrdinalIgnoreCase))
        If u Is Nothing OrElse u.Password <> pw Then
            Console.WriteLine("sign-in refused for '{0}'", uname)
            Dim sasl As XNamespace = "urn:ietf:params:xml:ns:xmpp-sasl"
            ' A refused sign-in is answered with a SASL failure element, and then the stream ends.
            ' An XMPP server answers a refused jabber:iq:auth request with an iq of type error
            ' that carries the request's id.
            s.Send(New XElement(sasl + "failure", New XElement(sasl + "not-authorized"), New XElement(sasl + "text", "Invalid user name or password.")))
            Return False
        End If
        s.User = u
        s.Resource = If(CStr(auth.Element(ns + "resource")), "om")
        SyncLock _sessions
            _sessions.Add(s)
        End SyncLock
        Console.WriteLine("{0} signed in", u.Name)
        s.Send(New XElement("iq", New XAttribute("type", "result"), New XAttribute("id", CStr(iq.Attribute("id"))),
            New XElement(ns + "query", New XElement(ns + "details", Details(u)))))
        Return True
    End Function

    ' The sign-in reply: '^'-separated fields in the order the client reads them.
    Private Function Details(u As UserRecord) As String
        Dim f As String() = {
            "1", u.Id.ToString(), String.Format("{0}@{1}", u.Id, Domain), u.Name, u.Display, u.Dept, u.Gender, u.Email, u.Phone, u.Status, u.Show,
            Setting("company", ""), u.Role, "0", "127.0.0.1", Setting("idle", ""), "1", "1", Setting("remotedesktop", "1"), Setting("voicechat", "1"), Setting("videochat", "1"), "0",
            "0", "1", "0", Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"), Setting("version", "2.0.0"), "0", "1", "0", Setting("serverless", "0"), "0", "1", "0", "1", "1", "0", "0",
            "0", "1", "1", "0", "1", "0", "0", WebPort.ToString(), "0"}
        Return String.Join("^", f)
    End Function

    Private Sub HandlePresence(s As Session, el As XElement, toJid As String)
        If Not String.IsNullOrEmpty(toJid) Then
            Dim target = FindUser(toJid)
            If target IsNot Nothing Then SendToUser(target, el, False)
            Return
        End If
        Dim type = CStr(el.Attribute("type"))
        If type = "unavailable" Then
            SyncLock _sessions
                s.Available = False
            End SyncLock
            Broadcast(el)
            Return
        End If
        Dim ns = el.Name.Namespace
        Dim show = CStr(el.Element(ns + "show")), status = CStr(el.Element(ns + "status"))
        If type <> "PersonalMessageChanged" Then s.User.Show = If(show, "Online")
        s.User.Status = If(status, String.Empty)
        ' nsid: the sending session's id (its resource), by which that client knows the echo as its own and not another device's
        Dim out As New XElement("presence", New XAttribute("from", s.Jid), New XAttribute("nsid", s.Resource), PhotoUpdate(s.User))
        If Not String.IsNullOrEmpty(s.User.Show) Then out.Add(New XElement("show", s.User.Show))
        If s.User.Status <> "" Then out.Add(New XElement("status", s.User.Status))
        Dim first As Boolean
        SyncLock _sessions
            first = Not s.Available
            s.Available = True
        End SyncLock
        Broadcast(out)
        If Not first Then Return
        For Each o In Sessions().Where(Function(x) x.Available AndAlso x.User IsNot s.User)
            Dim p As New XElement("presence", New XAttribute("from", o.Jid), New XElement("show", o.User.Show), PhotoUpdate(o.User))
            If o.User.Status <> "" Then p.Add(New XElement("status", o.User.Status))
            s.Send(p)
        Next
        Dim kept As List(Of XElement) = Nothing
        SyncLock _offline
            If _offline.TryGetValue(s.User.Id, kept) Then _offline.Remove(s.User.Id)
        End SyncLock
        If kept IsNot Nothing Then kept.Where(Function(m) Not HeldForSync(s, m)).ToList().ForEach(Sub(m) s.Send(m))
        DeliverKeptFiles(s)
        SendRoomList(s.User)
    End Sub

    ' Sends to every signed-in session of the user; returns False when none is there.
    Private Function SendToUser(u As UserRecord, el As XElement, keepOffline As Boolean) As Boolean
        Dim targets = Sessions().Where(Function(x) x.User Is u).ToArray()
        For Each t In targets
            t.Send(el)
        Next
        If targets.Length = 0 AndAlso keepOffline Then
            el.Add(New XElement(XName.Get("delay", "urn:xmpp:delay"), New XAttribute("stamp", Date.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'"))))
            If el.Attribute("dt") Is Nothing Then el.SetAttributeValue("dt", Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"))
            SyncLock _offline
                If Not _offline.ContainsKey(u.Id) Then _offline(u.Id) = New List(Of XElement)
                _offline(u.Id).Add(el)
            End SyncLock
        End If
        Return targets.Length > 0
    End Function

    Private Sub HandleMessage(s As Session, el As XElement, toJid As String)
        Dim target = FindUser(toJid)
        If Activity(s, el, target) Then Return
        If CodecSettings(s, el, target) Then Return
        If target IsNot Nothing Then
            Console.WriteLine("{0} -> {1}: message type={2} mt={3} cmd={4} [{5}]", s.User.Name, target.Name, CStr(el.Attribute("type")), CStr(el.Attribute("mt")), CStr(el.Attribute("cmd")), String.Join(" ", el.Elements().Select(Function(c) c.Name.LocalName)))
            ' Only messages with a body are kept for an offline user; the sender hears that the server has it.
            Dim hasBody = el.Elements().Any(Function(c) c.Name.LocalName = "body")
            If Not SendToUser(target, el, hasBody AndAlso CStr(el.Attribute("type")) <> "system") AndAlso hasBody AndAlso CStr(el.Attribute("id")) <> "" Then
                Dim ev As XNamespace = "jabber:x:event"
                s.Send(New XElement("message", New XAttribute("type", "chat"), New XAttribute("from", String.Format("{0}@{1}", target.Id, Domain)), New XAttribute("to", s.Jid),
                    If(el.Attribute("mtable") Is Nothing, Nothing, New XAttribute("mtable", CStr(el.Attribute("mtable")))), New XElement(ev + "x", New XElement(ev + "serverdelivered"), New XElement(ev + "id", CStr(el.Attribute("id"))))))
            End If
            Return
        End If
        Dim cmd = CStr(el.Attribute("cmd")), body = CStr(el.Elements().FirstOrDefault(Function(c) c.Name.LocalName = "body"))
        Console.WriteLine("{0}: command mt={1} cmd={2}", s.User.Name, CStr(el.Attribute("mt")), cmd)
        If PhotoRequest(s, el) Then Return
        If CStr(el.Attribute("mt")) <> "5" Then Return
        Select Case cmd
            Case "53", "41"
                ' Auto-update: the newest client version is the "clientversion" setting; without one the asker's own version is the newest.
                Dim parts = If(body, "").Split("_"c)
                If parts.Length < 3 OrElse (cmd = "41" AndAlso OfferPatch(s, parts(2))) Then Return
                Dim reply As New XElement("message", New XAttribute("to", s.Jid), New XAttribute("mt", "5"), New XAttribute("cmd", cmd),
                    New XElement("body", String.Format("{0}_wpatch_{1}{2}", parts(0), Setting("clientversion", parts(2)), If(CStr(el.Attribute("bit64")) = "1", "_x64", ""))))
                If cmd = "41" Then reply.SetAttributeValue("manual", "1")
                s.Send(reply)
            Case "76"
                ' Sign out on all devices: the user's other sessions are closed.
                If body <> "1" Then Return
                For Each o In Sessions().Where(Function(x) x.User Is s.User AndAlso x IsNot s)
                    o.Send("</stream:stream>")
                    o.Stream.Close()
                Next
            Case "90" : HandleCustomGroups(s, el)
            Case "69", "70", "108"
                ' Temporary group chats, sealed (OTR) chats and active voice chats of the user: this server keeps none, so there is nothing to list.
            Case Else
                Console.WriteLine("  no handler for cmd {0}", cmd)
        End Select
    End Sub

    ' Group chats (multi-user chat rooms at conference.<domain>): who is in a room under which nickname.
    Private ReadOnly _rooms As New Dictionary(Of String, Dictionary(Of Session, String))(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly MucUser As XNamespace = "http://jabber.org/protocol/muc#user"

    Private ReadOnly _roomMembers As New Dictionary(Of String, List(Of UserRecord))(StringComparer.OrdinalIgnoreCase)

    Private Function RoomMembers(room As String) As UserRecord()
        SyncLock _roomMembers
            Dim l As List(Of UserRecord) = Nothing
            Return If(_roomMembers.TryGetValue(room, l), l.ToArray(), New UserRecord() {})
        End SyncLock
    End Function

    Private Shared Function IsRoom(jid As String) As Boolean
        Return Not String.IsNullOrEmpty(jid) AndAlso jid.Contains("@conference.")
    End Function

    Private Function Occupants(room As String) As KeyValuePair(Of Session, String)()
        SyncLock _rooms
            Dim r As Dictionary(Of Session, String) = Nothing
            Return If(_rooms.TryGetValue(room, r), r.ToArray(), New KeyValuePair(Of Session, String)() {})
        End SyncLock
    End Function

    Private Function OccupantPresence(room As String, nick As String, o As Session, type As String, ParamArray more As Object()) As XElement
        Dim p As New XElement("presence", New XAttribute("from", room & "/" & nick), New XElement(MucUser + "x", New XElement(MucUser + "item", New XAttribute("jid", o.Jid))), more)
        If type IsNot Nothing Then p.SetAttributeValue("type", type)
        Return p
    End Function

    ' Join/leave by presence to room/nickname, invitations, group messages relayed to all occupants (the sender too, who shows it then), removal by a muc#admin IQ.
    Private Sub HandleRoom(s As Session, el As XElement, name As String, toJid As String)
        Dim room = toJid.Split("/"c)(0), nick = If(toJid.Contains("/"), toJid.Substring(toJid.IndexOf("/"c) + 1), s.User.Display)
        Dim inRoom = Occupants(room)
        Dim mine = inRoom.FirstOrDefault(Function(o) o.Key Is s).Value
        If name = "presence" Then
            If CStr(el.Attribute("type")) = "unavailable" Then
                If el.Attribute("chatroom") IsNot Nothing AndAlso Not RoomDeleted(s, room) Then RemoveRoomMembers(room, {s.User})
                If mine Is Nothing Then Return
                Leave(room, s, mine, New XAttribute("leave", "1"))
            ElseIf mine IsNot Nothing Then
                ' An occupant's presence again (a chat room being edited): its own presence comes back as on joining.
                s.Send(OccupantPresence(room, mine, s, Nothing, New XAttribute("id", If(CStr(el.Attribute("id")), ""))))
            Else
                For Each o In inRoom
                    s.Send(OccupantPresence(room, o.Value, o.Key, Nothing))
                Next
                SyncLock _rooms
                    If Not _rooms.ContainsKey(room) Then _rooms(room) = New Dictionary(Of Session, String)
                    _rooms(room)(s) = nick
                End SyncLock
                Console.WriteLine("{0} joined {1} as {2}", s.User.Name, room, nick)
                For Each o In Occupants(room)
                    Dim p = OccupantPresence(room, nick, s, Nothing)
                    If o.Key Is s AndAlso el.Attribute("id") IsNot Nothing Then p.SetAttributeValue("id", CStr(el.Attribute("id")))
                    o.Key.Send(p)
                Next
            End If
        ElseIf name = "message" Then
            Dim invite = el.Elements(MucUser + "x").Elements(MucUser + "invite").FirstOrDefault()
            If invite IsNot Nothing Then
                Dim target = FindUser(CStr(invite.Attribute("to")))
                If target Is Nothing Then Return
                Console.WriteLine("{0} invites {1} to {2}", s.User.Name, target.Name, room)
                Dim m As New XElement("message", New XAttribute("from", room), el.Attributes().Where(Function(a) a.Name.LocalName = "chatroom"),
                    New XElement(MucUser + "x", New XElement(MucUser + "invite", New XAttribute("from", s.Jid))))
                SendToUser(target, m, True)
            ElseIf CStr(el.Attribute("type")) = "groupchat" AndAlso el.Attribute("chatroom") IsNot Nothing AndAlso RoomMembers(room).Length > 0 Then
                ' A chat room reaches all its members, signed in or not (kept for them), under the sender's name.
                el.SetAttributeValue("from", room & "/" & s.User.Display)
                el.SetAttributeValue("to", Nothing)
                Console.WriteLine("{0} -> {1}: chat room message [{2}] [{3}]", s.User.Name, room, String.Join(" ", el.Elements().Select(Function(c) c.Name.LocalName)), String.Join(" ", el.Attributes().Select(Function(a) a.Name.LocalName & "=" & a.Value)))
                For Each u In RoomMembers(room)
                    SendToUser(u, New XElement(el), el.Elements().Any(Function(c) c.Name.LocalName = "body"))
                Next
            ElseIf CStr(el.Attribute("type")) = "groupchat" AndAlso mine IsNot Nothing Then
                el.SetAttributeValue("from", room & "/" & mine)
                el.SetAttributeValue("to", Nothing)
                Console.WriteLine("{0} -> {1}: group message [{2}]", s.User.Name, room, String.Join(" ", el.Elements().Select(Function(c) c.Name.LocalName)))
                For Each o In inRoom
                    o.Key.Send(el)
                Next
            End If
        ElseIf name = "iq" AndAlso (CStr(el.Attribute("type")) = "result" OrElse CStr(el.Attribute("type")) = "error") Then
            Return
        ElseIf name = "iq" AndAlso el.Elements().Any(Function(c) c.Name.NamespaceName = "http://jabber.org/protocol/muc#owner") AndAlso CStr(el.Attribute("type")) = "set" Then
            ' A chat room's settings (name, owners, admins, members): kept, and handed to every member's sessions.
            Dim members = el.Descendants().Where(Function(f) f.Name.LocalName = "field" AndAlso CStr(f.Attribute("var")).StartsWith("muc#roomconfig_room") AndAlso CStr(f.Attribute("var")) <> "muc#roomconfig_roomname").
                SelectMany(Function(f) f.Elements().Where(Function(v) v.Name.LocalName = "value").Select(Function(v) FindUser(v.Value))).Where(Function(u) u IsNot Nothing).Distinct().ToList()
            Dim gone = RoomMembers(room).Except(members).ToArray()
            SyncLock _roomMembers
                _roomMembers(room) = members
            End SyncLock
            RemoveRoomMembers(room, gone)
            Console.WriteLine("{0} sets chat room {1}: {2}", s.User.Name, room, String.Join(", ", members.Select(Function(u) u.Name)))
            Dim push As New XElement(el)
            push.SetAttributeValue("from", room)
            push.SetAttributeValue("pkey", RoomPhotoKey(room, el))
            push.SetAttributeValue("id", "cr" & Guid.NewGuid.ToString("N"))
            For Each t In Sessions().Where(Function(x) x IsNot s AndAlso members.Contains(x.User))
                push.SetAttributeValue("to", t.Jid)
                t.Send(push)
            Next
            For Each u In members.Where(Function(m) Not Sessions().Any(Function(x) x.User Is m))
                Dim kept As New XElement(push)
                kept.SetAttributeValue("to", Nothing)
                SendToUser(u, kept, True)
            Next
            Reply(s, el, "result")
            RoomSet(room, el, members.Concat(gone))
        ElseIf name = "iq" AndAlso RoomSettingsAsked(s, el, room) Then
            Return
        ElseIf name = "iq" Then
            Dim item = el.Elements().Where(Function(c) c.Name.NamespaceName = "http://jabber.org/protocol/muc#admin").Elements().FirstOrDefault(Function(c) c.Name.LocalName = "item")
            Dim gone = inRoom.FirstOrDefault(Function(o) item IsNot Nothing AndAlso o.Value = CStr(item.Attribute("nick")))
            If mine Is Nothing OrElse gone.Key Is Nothing Then
                Reply(s, el, "error", New XElement("error", New XAttribute("code", "404"), New XAttribute("type", "cancel")))
                Return
            End If
            Leave(room, gone.Key, gone.Value, New XElement(MucUser + "status", New XAttribute("code", "307")))
            Reply(s, el, "result")
        End If
    End Sub

    ' Members who left a chat room or were taken off it: they and the other members hear it (presence from room/<user id>; kept for those signed out).
    Private Sub RemoveRoomMembers(room As String, gone As UserRecord())
        SyncLock _roomMembers
            Dim l As List(Of UserRecord) = Nothing
            If _roomMembers.TryGetValue(room, l) Then l.RemoveAll(Function(u) gone.Contains(u))
        End SyncLock
        For Each u In gone
            Console.WriteLine("{0} left chat room {1}", u.Name, room)
            Dim p As New XElement("presence", New XAttribute("from", room & "/" & u.Id), New XAttribute("type", "unavailable"), New XAttribute("chatroom", "1"))
            For Each m In RoomMembers(room).Concat({u})
                SendToUser(m, New XElement(p), True)
            Next
        Next
    End Sub

    Private Sub Leave(room As String, who As Session, nick As String, why As Object)
        Dim p = OccupantPresence(room, nick, who, "unavailable", why)
        For Each o In Occupants(room)
            o.Key.Send(p)
        Next
        SyncLock _rooms
            _rooms(room).Remove(who)
            If _rooms(room).Count = 0 Then _rooms.Remove(room)
        End SyncLock
        Console.WriteLine("{0} left {1}", who.User.Name, room)
    End Sub

    Private Sub HandleIq(s As Session, el As XElement, toJid As String)
        Dim target = FindUser(toJid)
        If FileOffer(s, el, target) OrElse VcardIq(s, el, target) Then Return
        If target IsNot Nothing Then
            If Not SendToUser(target, el, False) Then Reply(s, el, "error", New XElement("error", New XAttribute("code", "503"), New XAttribute("type", "cancel")))
            Return
        End If
        Dim type = CStr(el.Attribute("type"))
        If type = "result" OrElse type = "error" Then Return
        Dim roster = Q(el, "jabber:iq:roster"), register = Q(el, "jabber:iq:register")
        If roster IsNot Nothing Then
            ' Every user in the data file is listed, the asker included, each with subscription
            ' both. No roster is kept per user, unlike an XMPP server, which returns only the
            ' asker's own contacts and their real subscription states.
            Reply(s, el, "result", New XElement(roster.Name, _users.Select(Function(u) RosterItem(u))))
        ElseIf el.Elements().Any(Function(c) c.Name.LocalName = "ping") Then
            Reply(s, el, "result")
        ElseIf register IsNot Nothing AndAlso type = "set" Then
            Dim ns = register.Name.Namespace
            If Not String.Equals(CStr(register.Element(ns + "username")), s.User.Name, StringComparison.OrdinalIgnoreCase) OrElse String.IsNullOrEmpty(CStr(register.Element(ns + "password"))) Then
                Reply(s, el, "error", New XElement("error", New XAttribute("code", "403"), New XAttribute("type", "auth")))
                Return
            End If
            s.User.Password = CStr(register.Element(ns + "password"))
            SaveUsers()
            Reply(s, el, "result")
        Else
            Reply(s, el, "error", New XElement("error", New XAttribute("code", "501"), New XAttribute("type", "cancel")))
        End If
    End Sub

    ' A user's roster item: name, department, personal message and current photo key ("pk").
    Private Function RosterItem(u As UserRecord) As XElement
        Dim ns As XNamespace = "jabber:iq:roster"
        Dim item As New XElement(ns + "item", New XAttribute("jid", String.Format("{0}@{1}", u.Id, Domain)),
            New XAttribute("name", u.Display), New XAttribute("subscription", "both"), New XElement(ns + "group", u.Dept))
        If u.Status <> "" Then item.SetAttributeValue("pmsg", u.Status)
        Dim key = UserPhotoKey(u)
        If key <> "" Then item.SetAttributeValue("pk", key)
        Return item
    End Function

    Private Shared Sub Reply(s As Session, iq As XElement, type As String, ParamArray content As Object())
        s.Send(New XElement("iq", New XAttribute("type", type), New XAttribute("id", If(CStr(iq.Attribute("id")), "")), New XAttribute("to", s.Jid), content))
    End Sub

    ' Writes the new passwords back into the data file, keeping its other lines.
    Private Sub SaveUsers()
        SyncLock _users
            Dim lines = File.ReadAllLines(_usersFile).Select(Function(l)
                                                                 Dim f = l.Split("|"c)
                                                                 If l.StartsWith("#") OrElse f.Length < 6 Then Return l
                                                                 Dim u = _users.FirstOrDefault(Function(x) x.Id.ToString() = f(0))
                                                                 If u IsNot Nothing Then f(2) = u.Password
                                                                 Return String.Join("|", f)
                                                             End Function).ToArray()
            File.WriteAllLines(_usersFile, lines)
        End SyncLock
    End Sub
End Class

Public Module Program
    Public Sub Main(args As String())
        Dim port = 14121, udpPort = 14129, webPort = 14125
        Dim usersFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "users.txt")
        For i = 0 To args.Length - 2
            Select Case args(i)
                Case "--port" : port = CInt(args(i + 1))
                Case "--udp" : udpPort = CInt(args(i + 1))
                Case "--users" : usersFile = args(i + 1)
                Case "--web" : webPort = CInt(args(i + 1))
            End Select
        Next
        Call New Server(usersFile) With {.WebPort = webPort}.Run(port, udpPort)
    End Sub
End Module
