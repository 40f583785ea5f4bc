' Chat room lists of the chat server stand-in: each user hears the list of the rooms they belong to (a command message
' mt=5 cmd=141, body "roomKey|updatedDate|photoKey" entries joined by ",", the date being the "dt" of the room's last
' settings) when they sign in, and the members again when a room of theirs is set up, changed or deleted. The settings last
' set are kept and answer a member's request for them (muc#owner get); the room's owner leaving it (unavailable presence
' with chatroom="1") deletes it.
Partial Public Class Server
    Private ReadOnly _roomSettings As New Dictionary(Of String, XElement)(StringComparer.OrdinalIgnoreCase)

    ' A room's settings as set: kept, and the members (those taken off too) hear their lists.
    Private Sub RoomSet(room As String, settings As XElement, told As IEnumerable(Of UserRecord))
        SyncLock _roomSettings
            _roomSettings(room) = New XElement(settings)
        End SyncLock
        For Each u In told
            SendRoomList(u)
        Next
    End Sub

    ' The user's rooms, to each of the user's sessions.
    Private Sub SendRoomList(u As UserRecord)
        Dim rooms As String()
        SyncLock _roomMembers
            rooms = _roomMembers.Where(Function(r) r.Value.Contains(u)).Select(Function(r) r.Key).ToArray()
        End SyncLock
        Dim entries = rooms.Select(Function(r) String.Join("|", r, If(CStr(RoomSettings(r)?.Attribute("dt")), ""), RoomPhotoKey(r)))
        SendToUser(u, New XElement("message", New XAttribute("mt", "5"), New XAttribute("cmd", "141"), New XElement("body", String.Join(",", entries))), False)
    End Sub

    Private Function RoomSettings(room As String) As XElement
        SyncLock _roomSettings
            Dim x As XElement = Nothing
            Return If(_roomSettings.TryGetValue(room, x), x, Nothing)
        End SyncLock
    End Function

    ' A member asks for a room's settings: the last ones set, with the room's photo key; True when the IQ was such a request.
    Private Function RoomSettingsAsked(s As Session, el As XElement, room As String) As Boolean
        If CStr(el.Attribute("type")) <> "get" OrElse Q(el, "http://jabber.org/protocol/muc#owner") Is Nothing Then Return False
        Dim x = RoomSettings(room)
        If x Is Nothing Then
            Reply(s, el, "error", New XElement("error", New XAttribute("code", "404"), New XAttribute("type", "cancel")))
            Return True
        End If
        Reply(s, el, "result", New XAttribute("from", room), New XAttribute("pkey", RoomPhotoKey(room)), x.Attributes().Where(Function(a) a.Name = "dt" OrElse a.Name = "notify"), x.Elements())
        Return True
    End Function

    ' The owner leaving a room deletes it: its members and settings go, and the members hear their lists; True when deleted.
    Private Function RoomDeleted(s As Session, room As String) As Boolean
        Dim x = RoomSettings(room)
        If x Is Nothing OrElse Not x.Descendants().Any(Function(f) f.Name.LocalName = "field" AndAlso CStr(f.Attribute("var")) = "muc#roomconfig_roomowners" AndAlso
            f.Elements().Any(Function(v) v.Name.LocalName = "value" AndAlso FindUser(v.Value) Is s.User)) Then Return False
        Dim members = RoomMembers(room)
        SyncLock _roomMembers
            _roomMembers.Remove(room)
        End SyncLock
        SyncLock _roomSettings
            _roomSettings.Remove(room)
        End SyncLock
        Console.WriteLine("{0} deleted chat room {1}", s.User.Name, room)
        For Each u In members
            SendRoomList(u)
        Next
        Return True
    End Function
End Class
