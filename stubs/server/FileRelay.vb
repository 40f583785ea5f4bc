' File relay of the chat server stand-in: the bytes of accepted file offers (SI IQs) pass through it on the chat port
' ("FILE PUT sid length" + bytes, answered "OK"; "FILE GET sid", answered "length" + bytes as they arrive). An offer to
' a user with no session is answered for them ("offline") and its file kept; at their next sign-in the kept files go
' to them as one zip (entries "n@D@name", each with Info/n@D@name-without-extension.txt) offered silently. Profile and
' room photos come as offers marked "profile"/"roomprofile" and are kept; asked for (mt=5 cmd=102 with user ids; mt=16
' cmd=1 with room keys), they go back as a zip of "uid_photokey.jpg" or "roomkey@D@photokey" entries. A user's photo key (the
' photo's file name without extension) goes with their roster item ("pk"; pushed to everyone else when a new photo is kept), their
' presence (vcard-temp:x:update) and their vCard (PHOTOKEY). On "Update Now" (mt=5 cmd=41) from a client older than the
' "clientversion" setting, the zip named by "clientpatch" (beside the users file, or a full path) is offered marked "update".
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Partial Public Class Server
    Private Class RelayFile
        Public Length As Long = -1, Data As New MemoryStream, Ended As Boolean
    End Class

    Private Class KeptFile
        Public Offer As XElement, FromJid As String, Data As Byte(), PhotoKey As String
    End Class

    Private Const RELAY_WAIT_MS As Integer = 30000
    Private ReadOnly _relay As New Dictionary(Of String, RelayFile)
    Private ReadOnly _offlineOffers As New Dictionary(Of String, KeptFile)
    Private ReadOnly _keptFiles As New Dictionary(Of Integer, List(Of KeptFile))
    Private ReadOnly _photos As New Dictionary(Of String, KeptFile)

    Private Function Relay(sid As String) As RelayFile
        SyncLock _relay
            If Not _relay.ContainsKey(sid) Then _relay(sid) = New RelayFile
            Return _relay(sid)
        End SyncLock
    End Function

    ' A file offer to a known user with no session (answered with "offline"), or a profile or room photo: the file is kept when uploaded. Returns True when handled.
    Private Function FileOffer(s As Session, el As XElement, target As UserRecord) As Boolean
        Dim si = el.Elements().FirstOrDefault(Function(c) c.Name.LocalName = "si")
        If si Is Nothing OrElse CStr(el.Attribute("type")) <> "set" Then Return False
        Dim photoKey = If(el.Attribute("profile") IsNot Nothing, "u" & s.User.Id, If(el.Attribute("roomprofile") IsNot Nothing, "r" & CStr(el.Attribute("to")).Split("/"c)(0), Nothing))
        If photoKey Is Nothing AndAlso (target Is Nothing OrElse Sessions().Any(Function(x) x.User Is target)) Then Return False
        SyncLock _offlineOffers
            _offlineOffers(CStr(si.Attribute("id"))) = New KeptFile With {.Offer = el, .FromJid = s.Jid, .PhotoKey = photoKey}
        End SyncLock
        Dim answer As New XElement("iq", New XAttribute("type", "result"), New XAttribute("id", If(CStr(el.Attribute("id")), "")), New XAttribute("to", s.Jid), New XAttribute("from", CStr(el.Attribute("to"))))
        If photoKey Is Nothing Then answer.SetAttributeValue("offline", "1")
        s.Send(answer)
        Return True
    End Function

    ' Asked-for photos: user ids (mt=5 cmd=102) or room keys (mt=16 cmd=1), comma-separated in the body. Returns True when handled.
    Private Function PhotoRequest(s As Session, el As XElement) As Boolean
        Dim mt = CStr(el.Attribute("mt")), cmd = CStr(el.Attribute("cmd"))
        Dim isUser = mt = "5" AndAlso cmd = "102"
        If Not isUser AndAlso Not (mt = "16" AndAlso cmd = "1") Then Return False
        Dim body = CStr(el.Elements().FirstOrDefault(Function(c) c.Name.LocalName = "body"))
        Dim dir = NewFolder()
        For Each key In If(body, "").Split(","c).Where(Function(k) k <> "")
            Dim k As KeptFile = Nothing
            SyncLock _photos
                If Not _photos.TryGetValue(If(isUser, "u", "r") & key, k) Then Continue For
            End SyncLock
            File.WriteAllBytes(Path.Combine(dir, If(isUser, String.Format("{0}_{1}.jpg", key, Path.GetFileNameWithoutExtension(PhotoName(k))), key & "@D@" & PhotoName(k))), k.Data)
        Next
        OfferZip(s, dir, If(isUser, "profile", "roomprofile"))
        Return True
    End Function

    Private Shared Function PhotoName(k As KeptFile) As String
        Return Path.GetFileName(CStr(k.Offer.Descendants().First(Function(c) c.Name.LocalName = "file").Attribute("name")).Replace("\", "/"))
    End Function

    ' The user's current photo key, "" when none is kept.
    Private Function UserPhotoKey(u As UserRecord) As String
        Dim k As KeptFile = Nothing
        SyncLock _photos
            If Not _photos.TryGetValue("u" & u.Id, k) Then Return ""
        End SyncLock
        Return Path.GetFileNameWithoutExtension(PhotoName(k))
    End Function

    ' The photo key as a presence carries it; Nothing (no child) when the user has no photo.
    Private Function PhotoUpdate(u As UserRecord) As XElement
        Dim ns As XNamespace = "vcard-temp:x:update", key = UserPhotoKey(u)
        Return If(key = "", Nothing, New XElement(ns + "x", New XElement(ns + "photo", key)))
    End Function

    ' A user's photo kept or cleared: every other user's session gets the user's roster item again (a roster push) with the new key.
    Private Sub PushPhotoKey(u As UserRecord)
        Console.WriteLine("{0}: photo key [{1}]", u.Name, UserPhotoKey(u))
        For Each o In Sessions().Where(Function(x) x.User IsNot u)
            o.Send(New XElement("iq", New XAttribute("type", "set"), New XAttribute("id", "pk" & Guid.NewGuid.ToString("N")), New XAttribute("to", o.Jid),
                New XElement(XName.Get("query", "jabber:iq:roster"), RosterItem(u))))
        Next
    End Sub

    ' "Update Now" (cmd=41) from a client whose version is older than "clientversion": the "clientpatch" zip is offered to it
    ' marked "update". Returns False (the version answer goes back instead) when there is no newer version or no patch file.
    Private Function OfferPatch(s As Session, askerVersion As String) As Boolean
        Dim newest As Version = Nothing, own As Version = Nothing
        Dim patch = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(_usersFile)), Setting("clientpatch", ""))
        If Not Version.TryParse(Setting("clientversion", ""), newest) OrElse Not Version.TryParse(askerVersion, own) OrElse newest <= own OrElse Not File.Exists(patch) Then Return False
        Console.WriteLine("{0}: update {1} offered", s.User.Name, Path.GetFileName(patch))
        Offer(s, Path.GetFileName(patch), File.ReadAllBytes(patch), "update")
        Return True
    End Function

    ' A relay connection (its first line starts with "FILE").
    Private Sub ServeFile(tcp As TcpClient)
        Dim ns = tcp.GetStream()
        Dim f = ReadLine(ns).Split(" "c)
        If f.Length < 3 OrElse f(0) <> "FILE" Then Return
        Dim r = Relay(f(2))
        If f(1) = "PUT" AndAlso f.Length > 3 Then
            SyncLock r
                r.Length = CLng(f(3))
                Monitor.PulseAll(r)
            End SyncLock
            Dim buf(65535) As Byte, n As Integer
            Do While r.Data.Length < r.Length
                n = ns.Read(buf, 0, CInt(Math.Min(buf.Length, r.Length - r.Data.Length)))
                If n <= 0 Then Exit Do
                SyncLock r
                    r.Data.Write(buf, 0, n)
                    Monitor.PulseAll(r)
                End SyncLock
            Loop
            SyncLock r
                r.Ended = True
                Monitor.PulseAll(r)
            End SyncLock
            If r.Data.Length < r.Length Then Return
            KeepIfOffline(f(2), r.Data.ToArray())
            Dim ok = Encoding.ASCII.GetBytes("OK" & vbLf)
            ns.Write(ok, 0, ok.Length)
        ElseIf f(1) = "GET" Then
            Dim sent As Long
            SyncLock r
                If r.Length < 0 Then Monitor.Wait(r, RELAY_WAIT_MS)
                Dim head = Encoding.ASCII.GetBytes(r.Length & vbLf)
                ns.Write(head, 0, head.Length)
                Do While r.Length > 0 AndAlso sent < r.Length
                    If sent = r.Data.Length Then
                        If r.Ended OrElse Not Monitor.Wait(r, RELAY_WAIT_MS) Then Exit Do
                        Continue Do
                    End If
                    ns.Write(r.Data.GetBuffer(), CInt(sent), CInt(r.Data.Length - sent))
                    sent = r.Data.Length
                Loop
            End SyncLock
            SyncLock _relay
                _relay.Remove(f(2))
            End SyncLock
        End If
    End Sub

    Private Shared Function ReadLine(s As Stream) As String
        Dim sb As New StringBuilder
        Dim b = s.ReadByte()
        Do While b >= 0 AndAlso b <> 10
            sb.Append(ChrW(b))
            b = s.ReadByte()
        Loop
        Return sb.ToString()
    End Function

    Private Sub KeepIfOffline(sid As String, data As Byte())
        Dim k As KeptFile = Nothing
        SyncLock _offlineOffers
            If Not _offlineOffers.TryGetValue(sid, k) Then Return
            _offlineOffers.Remove(sid)
        End SyncLock
        SyncLock _relay
            _relay.Remove(sid)
        End SyncLock
        k.Data = data
        If k.PhotoKey IsNot Nothing Then
            SyncLock _photos
                _photos(k.PhotoKey) = k
            End SyncLock
            If k.PhotoKey.StartsWith("r") Then RoomPhotoKept(k) Else PushPhotoKey(FindUser(k.FromJid))
            Return
        End If
        Dim u = FindUser(CStr(k.Offer.Attribute("to")))
        SyncLock _keptFiles
            If Not _keptFiles.ContainsKey(u.Id) Then _keptFiles(u.Id) = New List(Of KeptFile)
            _keptFiles(u.Id).Add(k)
        End SyncLock
    End Sub

    ' At sign-in: the kept files of the user, zipped, offered silently from the user's own address.
    Private Sub DeliverKeptFiles(s As Session)
        Dim kept As List(Of KeptFile) = Nothing
        SyncLock _keptFiles
            If Not _keptFiles.TryGetValue(s.User.Id, kept) Then Return
            _keptFiles.Remove(s.User.Id)
        End SyncLock
        Dim dir = NewFolder()
        Directory.CreateDirectory(Path.Combine(dir, "Info"))
        For i = 0 To kept.Count - 1
            Dim k = kept(i), o = k.Offer
            Dim fileEl = o.Descendants().First(Function(c) c.Name.LocalName = "file")
            Dim name = String.Format("{0}@D@{1}", i, Path.GetFileName(CStr(fileEl.Attribute("name")).Replace("\", "/")))
            File.WriteAllBytes(Path.Combine(dir, name), k.Data)
            Dim jidParts = k.FromJid.Split("/"c)
            Dim sender = FindUser(k.FromJid)
            Dim info = {jidParts(0), If(jidParts.Length > 1, jidParts(1), ""), sender.Display, CStr(o.Attribute("silent") IsNot Nothing), "", If(CStr(o.Attribute("messageid")), ""),
                CStr(o.Attribute("chatroom") IsNot Nothing), "", If(CStr(o.Attribute("orghash")), CStr(o.Attribute("hash"))), "False", If(CStr(o.Attribute("dt")), Date.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'")), If(CStr(o.Attribute("fdescription")), "")}
            File.WriteAllText(Path.Combine(dir, "Info", Path.GetFileNameWithoutExtension(name) & ".txt"), String.Join("@D@", info))
        Next
        OfferZip(s, dir, "offlinefile")
        Console.WriteLine("{0}: {1} kept file(s) offered", s.User.Name, kept.Count)
    End Sub

    Private Shared Function NewFolder() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "relay" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ' Zips the folder (and deletes it) and offers the zip silently to the session, from the user's own address, marked with its kind.
    Private Sub OfferZip(s As Session, dir As String, kind As String)
        Dim zip = dir & ".zip"
        ' The zip is made by the framework's ZipFile (System.IO.Compression.FileSystem, loaded by name).
        Dim zf = Reflection.Assembly.Load("System.IO.Compression.FileSystem, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089").GetType("System.IO.Compression.ZipFile")
        zf.GetMethod("CreateFromDirectory", {GetType(String), GetType(String)}).Invoke(Nothing, {dir, zip})
        Dim data = File.ReadAllBytes(zip)
        Directory.Delete(dir, True) : File.Delete(zip)
        ' Under a name of its own: the client unpacks it into a folder so named in its temp folder, where "profile" is its letter photos' folder.
        Offer(s, Path.GetFileName(zip), data, kind)
    End Sub

    ' Offers the bytes silently to the session under the name, from the user's own address, marked with its kind.
    Private Sub Offer(s As Session, name As String, data As Byte(), kind As String)
        Dim sid = Guid.NewGuid.ToString("N"), own = String.Format("{0}@{1}", s.User.Id, Domain)
        Dim r = Relay(sid)
        r.Length = data.Length : r.Data.Write(data, 0, data.Length) : r.Ended = True
        Dim siNs As XNamespace = "http://jabber.org/protocol/si"
        s.Send(New XElement("iq", New XAttribute("type", "set"), New XAttribute("id", sid), New XAttribute("from", own), New XAttribute("to", s.Jid),
            New XAttribute("silent", "1"), New XAttribute(kind, "1"), New XAttribute("hash", sid),
            New XElement(siNs + "si", New XAttribute("id", sid), New XElement(XName.Get("file", "http://jabber.org/protocol/si/profile/file-transfer"),
                New XAttribute("name", name), New XAttribute("size", data.Length)))))
    End Sub
End Class
