' History requests of the chat server stand-in, answered from the messages it keeps (LogSync): the central log (mt=15
' clog=1 uid month=yyyyMM) gives a user's one-to-one messages of that month as CSV body, to roles A and M for any user
' and to others for themselves only; the history download (mt=15 dlog=1 month=n, 0 = all, with chat/room flags) offers
' the asker's messages of the last n months as a zip of CSV files (kind "downloadlogs"), or answers dlog=1 lcnt=0 when
' there are none. CSV: a header of log field names, one row per message, fields quoted when they need it.
Imports System.Globalization
Imports System.IO

Partial Public Class Server
    Private Shared ReadOnly CsvHeader As String = "MessageID,CreatedTime,UserID,Type,FromName,ToName,Message,IsFile,GroupChatKey,IsGroupChat,IsChatRoom"

    Private Function HistoryRequest(s As Session, el As XElement) As Boolean
        If el.Attribute("cancel") IsNot Nothing Then Return True
        If el.Attribute("clog") IsNot Nothing Then
            Dim uid As Integer, month = If(CStr(el.Attribute("month")), "")
            Integer.TryParse(CStr(el.Attribute("uid")), uid)
            Dim rows As New List(Of String)
            If s.User.Role = "A" OrElse s.User.Role = "M" OrElse uid = s.User.Id Then
                SyncLock _logged
                    rows = _logged.Where(Function(l) l.Room Is Nothing AndAlso (l.FromId = uid OrElse l.ToId = uid) AndAlso l.Time.ToString("yyyyMM", CultureInfo.InvariantCulture) = month).Select(Function(l) CsvRow(l, uid)).ToList()
                End SyncLock
            End If
            s.Send(New XElement("message", New XAttribute("type", "normal"), New XAttribute("to", s.Jid), New XAttribute("mt", "15"), New XAttribute("clog", "1"),
                New XAttribute("uid", uid), New XAttribute("month", month), New XElement("body", CsvHeader & vbLf & String.Join(vbLf, rows))))
            Console.WriteLine("{0}: central log of {1} for {2}, {3} entries", s.User.Name, uid, month, rows.Count)
            Return True
        End If
        Dim months As Integer
        Integer.TryParse(CStr(el.Attribute("month")), months)
        Dim since = If(months > 0, Date.UtcNow.AddMonths(-months), Date.MinValue)
        Dim chats As List(Of Logged), rooms As List(Of Logged)
        SyncLock _logged
            chats = If(el.Attribute("chat") Is Nothing, New List(Of Logged), _logged.Where(Function(l) l.Room Is Nothing AndAlso l.Time >= since AndAlso (l.FromId = s.User.Id OrElse l.ToId = s.User.Id)).ToList())
            rooms = If(el.Attribute("room") Is Nothing, New List(Of Logged), _logged.Where(Function(l) l.Room IsNot Nothing AndAlso l.Time >= since AndAlso RoomMembers(l.Room).Contains(s.User)).ToList())
        End SyncLock
        Console.WriteLine("{0}: history download, {1} entries", s.User.Name, chats.Count + rooms.Count)
        If chats.Count + rooms.Count = 0 Then
            s.Send(New XElement("message", New XAttribute("type", "normal"), New XAttribute("to", s.Jid), New XAttribute("mt", "15"), New XAttribute("dlog", "1"), New XAttribute("lcnt", "0")))
            Return True
        End If
        Dim dir = NewFolder()
        File.WriteAllText(Path.Combine(dir, "chats.csv"), CsvHeader & vbLf & String.Join(vbLf, chats.Select(Function(l) CsvRow(l, s.User.Id))))
        File.WriteAllText(Path.Combine(dir, "rooms.csv"), CsvHeader & vbLf & String.Join(vbLf, rooms.Select(Function(l) CsvRow(l, s.User.Id))))
        OfferZip(s, dir, "downloadlogs")
        Return True
    End Function

    ' A kept message as a log row of the user: the other party's id, S when the user sent it, R otherwise.
    Private Function CsvRow(l As Logged, userId As Integer) As String
        Dim body = l.Msg.Elements().FirstOrDefault(Function(c) c.Name.LocalName = "body")
        Dim sender = _users.FirstOrDefault(Function(u) u.Id = l.FromId), receiver = _users.FirstOrDefault(Function(u) u.Id = l.ToId)
        Dim f As String() = {l.Id, l.Time.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", CultureInfo.InvariantCulture),
            CStr(If(l.Room IsNot Nothing, l.FromId, If(l.FromId = userId, l.ToId, l.FromId))), If(l.FromId = userId, "S", "R"),
            If(sender Is Nothing, l.Nick, sender.Display), If(receiver Is Nothing, "", receiver.Display), If(body Is Nothing, "", body.Value),
            If(CStr(l.Msg.Attribute("fi")) = "1", "1", "0"), If(l.Room, ""), If(l.Room Is Nothing, "0", "1"), If(l.Room Is Nothing, "0", "1")}
        Return String.Join(",", f.Select(Function(v) If(v.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0, """" & v.Replace("""", """""") & """", v)))
    End Function
End Class
