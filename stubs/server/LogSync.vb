' Log sync of the chat server stand-in: keeps the chat and chat room messages it relays, and answers the client's log
' requests from them: at sign-in (mt=15, "mid"/"amid"/"tdt", "mday" or "offline"; chatroom="1" with "key|id|ids|date;...")
' first the count (lcnt), then the messages the client lacks; for earlier messages (mt=14 chat, mt=15 with "tmsg" and
' id=R) up to tmsg entries older than "mid"/"dt", each with rqid=R, closed by a message with id=R and "tcnt". The
' one-to-one messages kept for a user who was offline come to the client through the sync, not at its presence. Central
' log and history download requests (clog, dlog) are answered in CentralLog.vb.
Imports System.Globalization

Partial Public Class Server
    Private Class Logged
        Public Id As String, FromId As Integer, ToId As Integer, Room As String, Nick As String, Time As Date, Msg As XElement
    End Class

    Private ReadOnly _logged As New List(Of Logged)
    Private Shared ReadOnly LogAttributes As String() = {"fi", "ft", "rid", "ishtml", "fdescription", "call", "pfi", "ack", "notify", "color"}

    ' Notes a message that is relayed (returns False); answers a log request (returns True).
    Private Function LogSync(s As Session, el As XElement, toJid As String) As Boolean
        If el.Name.LocalName <> "message" Then Return False
        If el.Attribute("clog") IsNot Nothing OrElse el.Attribute("dlog") IsNot Nothing Then Return HistoryRequest(s, el)
        Dim mt = CStr(el.Attribute("mt")), type = CStr(el.Attribute("type")), id = CStr(el.Attribute("id"))
        Dim hasBody = el.Elements().Any(Function(c) c.Name.LocalName = "body")
        If hasBody AndAlso mt <> "5" AndAlso mt <> "14" AndAlso mt <> "15" AndAlso Not el.Attributes().Any(Function(a) {"cmd", "pluginid", "splugin"}.Contains(a.Name.LocalName)) Then
            Dim l As New Logged With {.Id = id, .FromId = s.User.Id, .Time = Date.UtcNow, .Msg = New XElement(el)}
            If IsRoom(toJid) Then
                l.Room = toJid.Split("/"c)(0) : l.Nick = s.User.Display
                If type <> "groupchat" OrElse el.Attribute("chatroom") Is Nothing OrElse Not RoomMembers(l.Room).Contains(s.User) Then Return False
            Else
                Dim target = FindUser(toJid)
                If target Is Nothing OrElse type = "system" OrElse type = "groupchat" Then Return False
                l.ToId = target.Id
            End If
            If String.IsNullOrEmpty(id) Then Return False
            SyncLock _logged
                _logged.Add(l)
            End SyncLock
            Return False
        End If
        If hasBody OrElse (mt <> "15" AndAlso mt <> "14") Then Return False
        Dim isRoomLog = el.Attribute("chatroom") IsNot Nothing
        If el.Attribute("tmsg") IsNot Nothing Then
            EarlierLogs(s, el, mt, toJid)
        ElseIf mt = "15" AndAlso isRoomLog Then
            SendLogs(s, el, RoomSyncLogs(s, If(CStr(el.Attribute("mid")), "")), "chatroom")
        ElseIf mt = "15" AndAlso String.IsNullOrEmpty(toJid) Then
            SendLogs(s, el, UserSyncLogs(s, el), Nothing)
        Else
            Return False
        End If
        Return True
    End Function

    ' Kept one-to-one messages of a user who was offline: the log sync at sign-in hands them over, not the presence.
    Private ReadOnly _held As New Dictionary(Of Integer, List(Of Logged))

    Private Function HeldForSync(s As Session, m As XElement) As Boolean
        Dim l As Logged
        SyncLock _logged
            l = _logged.FirstOrDefault(Function(x) x.Room Is Nothing AndAlso x.ToId = s.User.Id AndAlso x.Id = CStr(m.Attribute("id")))
            If l Is Nothing OrElse m.Name.LocalName <> "message" Then Return False
            If Not _held.ContainsKey(s.User.Id) Then _held(s.User.Id) = New List(Of Logged)
            _held(s.User.Id).Add(l)
        End SyncLock
        Return True
    End Function

    Private Function UserLogs(s As Session) As List(Of Logged)
        SyncLock _logged
            Return _logged.Where(Function(l) l.Room Is Nothing AndAlso (l.FromId = s.User.Id OrElse l.ToId = s.User.Id)).ToList()
        End SyncLock
    End Function

    Private Shared Function ParseDate(v As String) As Date?
        Dim d As Date
        If Date.TryParse(v, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, d) Then Return d
        Return Nothing
    End Function

    ' The one-to-one messages of the user that follow the newest one the client names (all when it names none it has).
    Private Function UserSyncLogs(s As Session, el As XElement) As List(Of Logged)
        Dim logs = UserLogs(s), found As List(Of Logged), held As New List(Of Logged)
        If el.Attribute("offline") IsNot Nothing Then
            found = logs.Where(Function(l) l.ToId = s.User.Id AndAlso IsUnread(l, s)).ToList()
        ElseIf el.Attribute("mday") IsNot Nothing Then
            found = logs.Where(Function(l) l.Time >= Date.UtcNow.AddDays(-CInt(el.Attribute("mday")))).ToList()
        Else
            found = After(logs, CStr(el.Attribute("mid")), CStr(el.Attribute("amid")), CStr(el.Attribute("tdt")))
        End If
        SyncLock _logged
            If _held.TryGetValue(s.User.Id, held) AndAlso el.Attribute("mcnt") Is Nothing Then _held.Remove(s.User.Id)
        End SyncLock
        Return logs.Where(Function(l) found.Contains(l) OrElse (held IsNot Nothing AndAlso held.Contains(l))).ToList()
    End Function

    Private Shared Function After(logs As List(Of Logged), mid As String, amid As String, tdt As String) As List(Of Logged)
        Dim known = If(amid, "").Split(","c).Concat({mid}).Where(Function(x) x <> "").ToList()
        Dim at = logs.FindIndex(Function(l) l.Id = mid)
        If at >= 0 Then Return logs.Skip(at + 1).Where(Function(l) Not known.Contains(l.Id)).ToList()
        Dim since = ParseDate(tdt)
        Return logs.Where(Function(l) Not known.Contains(l.Id) AndAlso (since Is Nothing OrElse l.Time >= since.Value.AddSeconds(-1))).ToList()
    End Function

    ' Chat rooms named as "key|id|ids|date" (or "key|id||"), ";"-separated, of which the asker is a member.
    Private Function RoomSyncLogs(s As Session, mid As String) As List(Of Logged)
        Dim found As New List(Of Logged)
        For Each part In mid.Split(";"c).Where(Function(x) x.Contains("|"))
            Dim f = part.Split("|"c), room = f(0)
            If Not RoomMembers(room).Contains(s.User) Then Continue For
            Dim logs As List(Of Logged)
            SyncLock _logged
                logs = _logged.Where(Function(l) String.Equals(l.Room, room, StringComparison.OrdinalIgnoreCase)).ToList()
            End SyncLock
            found.AddRange(After(logs, f(1), If(f.Length > 2, f(2), ""), If(f.Length > 3, f(3), "")))
        Next
        Return found
    End Function

    Private Function IsUnread(l As Logged, s As Session) As Boolean
        SyncLock _relayed
            Return l.ToId = s.User.Id AndAlso _relayed.Any(Function(r) r.Id = l.Id AndAlso r.ToId = l.ToId AndAlso r.ReadTime Is Nothing)
        End SyncLock
    End Function

    Private Function Entry(s As Session, l As Logged, mt As String) As XElement
        Dim e As New XElement("message", New XAttribute("mt", mt), New XAttribute("messageid", l.Id), New XAttribute("dt", l.Time.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", CultureInfo.InvariantCulture)))
        If l.Room Is Nothing Then
            e.Add(New XAttribute("type", "chat"), New XAttribute("from", String.Format("{0}@{1}", l.FromId, Domain)), New XAttribute("to", String.Format("{0}@{1}", l.ToId, Domain)))
            If IsUnread(l, s) Then e.SetAttributeValue("unread", "1")
        Else
            e.Add(New XAttribute("type", "groupchat"), New XAttribute("chatroom", "1"), New XAttribute("id", l.Id), New XAttribute("from", l.Room & "/" & l.Nick))
        End If
        e.Add(l.Msg.Attributes().Where(Function(a) LogAttributes.Contains(a.Name.LocalName)).Select(Function(a) New XAttribute(a.Name.LocalName, a.Value)))
        e.Add(l.Msg.Elements().Where(Function(c) c.Name.LocalName = "body" OrElse c.Name.LocalName = "replace" OrElse c.Name.LocalName = "subject").Select(Function(c) New XElement(If(c.Name.NamespaceName = "jabber:client", XName.Get(c.Name.LocalName), c.Name), c.Attributes(), c.Nodes())))
        Return e
    End Function

    Private Sub SendLogs(s As Session, req As XElement, logs As List(Of Logged), flag As String)
        Dim head As New XElement("message", New XAttribute("type", "normal"), New XAttribute("to", s.Jid), New XAttribute("mt", "15"), New XAttribute("lcnt", If(req.Attribute("mcnt") Is Nothing, logs.Count, 0)))
        If flag IsNot Nothing Then head.SetAttributeValue(flag, "1")
        Console.WriteLine("{0}: log sync {1}, {2} entries", s.User.Name, If(flag, "chat"), logs.Count)
        s.Send(head)
        If req.Attribute("mcnt") IsNot Nothing Then Return
        For Each l In logs
            s.Send(Entry(s, l, "15"))
        Next
    End Sub

    ' A page of earlier messages with the peer (mt=14) or in the chat room (chatroom="1"): the newest tmsg before the anchor.
    Private Sub EarlierLogs(s As Session, req As XElement, mt As String, toJid As String)
        Dim rq = If(CStr(req.Attribute("id")), ""), mid = If(CStr(req.Attribute("mid")), "")
        Dim key = If(toJid, "").Split("/"c)(0), peer = FindUser(key)
        Dim logs As List(Of Logged)
        SyncLock _logged
            If req.Attribute("chatroom") IsNot Nothing Then
                logs = If(RoomMembers(key).Contains(s.User), _logged.Where(Function(l) String.Equals(l.Room, key, StringComparison.OrdinalIgnoreCase)).ToList(), New List(Of Logged))
            Else
                logs = _logged.Where(Function(l) l.Room Is Nothing AndAlso peer IsNot Nothing AndAlso ((l.FromId = s.User.Id AndAlso l.ToId = peer.Id) OrElse (l.FromId = peer.Id AndAlso l.ToId = s.User.Id))).ToList()
            End If
        End SyncLock
        Dim anchorId = If(mid.Contains("|"), mid.Split("|"c)(1), mid)
        Dim at = logs.FindIndex(Function(l) l.Id = anchorId)
        Dim before = ParseDate(CStr(req.Attribute("dt")))
        Dim older = If(at >= 0, logs.Take(at).ToList(), logs.Where(Function(l) before Is Nothing OrElse l.Time < before.Value).ToList())
        Dim n As Integer
        Integer.TryParse(CStr(req.Attribute("tmsg")), n)
        For Each l In older.Skip(Math.Max(0, older.Count - n))
            Dim e = Entry(s, l, mt)
            e.SetAttributeValue("rqid", rq)
            s.Send(e)
        Next
        s.Send(New XElement("message", New XAttribute("id", rq), New XAttribute("to", s.Jid), New XAttribute("from", key), New XAttribute("mt", mt),
            New XAttribute("dt", If(CStr(req.Attribute("dt")), "")), New XAttribute("mid", mid), New XAttribute("tcnt", older.Count)))
    End Sub
End Class
