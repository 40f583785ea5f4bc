' Activity log of the chat server stand-in: it notes the chat messages it relays and the read receipts (jabber:x:event
' "displayed") that come back for them, and answers a client's activity request (mt=5 cmd=74 rmtype=X, "mid" the newest
' message the client holds) with the reads since that message: one row a line, "Type,MessageID,UserID,GroupChatKey,
' CreatedTime,Arg1"; S: a message the asker sent was read by UserID; R: the asker read a message of UserID.
Partial Public Class Server
    Private Class Relayed
        Public Id As String, FromId As Integer, ToId As Integer, Time As Date, ReadTime As Date?
    End Class

    Private ReadOnly _relayed As New List(Of Relayed)

    ' Notes a relayed message or receipt (returns False); answers an activity request (returns True).
    Private Function Activity(s As Session, el As XElement, target As UserRecord) As Boolean
        If target IsNot Nothing Then
            Dim ev = el.Elements().FirstOrDefault(Function(c) c.Name.LocalName = "x" AndAlso c.Name.NamespaceName = "jabber:x:event")
            SyncLock _relayed
                If ev IsNot Nothing AndAlso ev.Elements().Any(Function(c) c.Name.LocalName = "displayed") Then
                    Dim ids = CStr(ev.Elements().FirstOrDefault(Function(c) c.Name.LocalName = "id"))
                    For Each r In _relayed.Where(Function(m) m.FromId = target.Id AndAlso m.ToId = s.User.Id AndAlso m.ReadTime Is Nothing AndAlso If(ids, "").Split(","c).Contains(m.Id))
                        r.ReadTime = Date.UtcNow
                    Next
                ElseIf CStr(el.Attribute("id")) <> "" AndAlso el.Elements().Any(Function(c) c.Name.LocalName = "body") Then
                    _relayed.Add(New Relayed With {.Id = CStr(el.Attribute("id")), .FromId = s.User.Id, .ToId = target.Id, .Time = Date.UtcNow})
                End If
            End SyncLock
            Return False
        End If
        If CStr(el.Attribute("mt")) <> "5" OrElse CStr(el.Attribute("cmd")) <> "74" OrElse CStr(el.Attribute("rmtype")) <> "X" Then Return False
        Dim mid = If(CStr(el.Attribute("mid")), "").Split("|"c)(0)
        Dim rows As String()
        SyncLock _relayed
            Dim since = _relayed.Where(Function(m) m.Id = mid AndAlso (m.FromId = s.User.Id OrElse m.ToId = s.User.Id)).Select(Function(m) m.Time).DefaultIfEmpty(Date.MinValue).Max()
            rows = _relayed.Where(Function(m) m.ReadTime.HasValue AndAlso m.ReadTime.Value >= since AndAlso (m.FromId = s.User.Id OrElse m.ToId = s.User.Id)).OrderBy(Function(m) m.ReadTime.Value).
                Select(Function(m) String.Join(",", If(m.FromId = s.User.Id, "S", "R"), m.Id, If(m.FromId = s.User.Id, m.ToId, m.FromId), "", m.ReadTime.Value.ToString("yyyy-MM-dd HH:mm:ss"), "")).ToArray()
        End SyncLock
        s.Send(New XElement("message", New XAttribute("to", s.Jid), New XAttribute("id", If(CStr(el.Attribute("id")), "")), New XAttribute("mt", "5"), New XAttribute("cmd", "74"),
                            New XAttribute("rmtype", "X"), New XElement("body", String.Join(vbLf, rows))))
        Return True
    End Function
End Class
