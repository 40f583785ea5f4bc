' Chat room photos of the chat server stand-in: a room's photo key is the file name of the last photo uploaded to it (an
' offer marked "roomprofile", kept by FileRelay.vb). Once kept, every member hears the new key (a message from the room,
' mt=16 cmd=1, the key as body; kept for those signed out); a room's settings handed to members carry the key as "pkey",
' and settings sent with an empty "pkey" clear it.
Imports System.IO

Partial Public Class Server
    Private ReadOnly _roomPhotoKeys As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ' A room photo kept: its file name becomes the room's photo key, and the members are told.
    Private Sub RoomPhotoKept(k As KeptFile)
        Dim room = k.PhotoKey.Substring(1)
        Dim key = Path.GetFileName(CStr(k.Offer.Descendants().First(Function(c) c.Name.LocalName = "file").Attribute("name")).Replace("\", "/"))
        SyncLock _roomPhotoKeys
            _roomPhotoKeys(room) = key
        End SyncLock
        Console.WriteLine("chat room {0}: photo {1}", room, key)
        For Each u In RoomMembers(room)
            SendToUser(u, New XElement("message", New XAttribute("type", "headline"), New XAttribute("from", room), New XAttribute("mt", "16"), New XAttribute("cmd", "1"), New XElement("body", key)), True)
        Next
    End Sub

    ' The room's photo key; settings handed on with an empty "pkey" (photo taken away) clear it first.
    Private Function RoomPhotoKey(room As String, Optional settings As XElement = Nothing) As String
        Dim key As String = ""
        SyncLock _roomPhotoKeys
            If settings?.Attribute("pkey") IsNot Nothing AndAlso CStr(settings.Attribute("pkey")) = "" Then _roomPhotoKeys.Remove(room)
            _roomPhotoKeys.TryGetValue(room, key)
        End SyncLock
        Return If(key, "")
    End Function
End Class
