' User details (vCard, namespace vcard-temp) of the chat server stand-in: a client's vCard set with no addressee publishes its own
' fields (mail and phone from Settings, its computer's details when asked), kept in memory over the users file's gender, mail
' and phone; a vCard get addressed to a user is answered from what that user published, only the fields its filter names, and
' passed on to the user's open sessions so they publish their computer's details again. PHOTOKEY is the user's current photo
' key (FileRelay.vb); a set with an empty PHOTO clears it.
Partial Public Class Server
    Private Shared ReadOnly VcardNs As XNamespace = "vcard-temp"
    Private ReadOnly _vcards As New Dictionary(Of Integer, Dictionary(Of String, String))

    Private Function VcardIq(s As Session, el As XElement, target As UserRecord) As Boolean
        Dim card = el.Element(VcardNs + "vCard")
        If card Is Nothing Then Return False
        Dim type = CStr(el.Attribute("type"))
        If type = "set" AndAlso target Is Nothing Then
            SyncLock _vcards
                If Not _vcards.ContainsKey(s.User.Id) Then _vcards(s.User.Id) = New Dictionary(Of String, String)
                For Each f In card.Elements().Where(Function(c) Not c.HasElements AndAlso c.Name.LocalName <> "PHOTO")
                    _vcards(s.User.Id)(f.Name.LocalName) = f.Value
                    Select Case f.Name.LocalName
                        Case "EMAIL" : s.User.Email = f.Value
                        Case "MOBILE_PHONE" : s.User.Phone = f.Value
                        Case "GENDER" : s.User.Gender = f.Value
                    End Select
                Next
            End SyncLock
            ' An empty PHOTO (the photo cleared) ends the user's photo key.
            If card.Elements().Any(Function(c) c.Name.LocalName = "PHOTO" AndAlso Not c.HasElements) Then
                SyncLock _photos
                    _photos.Remove("u" & s.User.Id)
                End SyncLock
                PushPhotoKey(s.User)
            End If
            Console.WriteLine("{0}: vCard set [{1}]", s.User.Name, String.Join(" ", card.Elements().Select(Function(c) c.Name.LocalName)))
            Reply(s, el, "result")
            Return True
        End If
        If type <> "get" OrElse target Is Nothing Then Return False
        Dim known As New Dictionary(Of String, String) From {{"NICKNAME", target.Display}, {"GROUPNAME", target.Dept}, {"GENDER", target.Gender}, {"EMAIL", target.Email}, {"MOBILE_PHONE", target.Phone}, {"PHOTOKEY", UserPhotoKey(target)}}
        SyncLock _vcards
            If _vcards.ContainsKey(target.Id) Then
                For Each kv In _vcards(target.Id) : known(kv.Key) = kv.Value : Next
            End If
        End SyncLock
        Dim filter = card.Elements().FirstOrDefault(Function(c) c.Name.LocalName = "filter")
        Dim wanted = If(filter Is Nothing, known.Keys.ToArray(), filter.Elements().Select(Function(c) c.Name.LocalName).ToArray())
        Dim answer As New XElement(VcardNs + "vCard", wanted.Where(Function(n) known.ContainsKey(n)).Select(Function(n) New XElement(VcardNs + n, known(n))))
        s.Send(New XElement("iq", New XAttribute("type", "result"), New XAttribute("id", If(CStr(el.Attribute("id")), "")), New XAttribute("from", String.Format("{0}@{1}", target.Id, Domain)), New XAttribute("to", s.Jid), answer))
        Console.WriteLine("{0}: vCard of {1} [{2}]", s.User.Name, target.Name, String.Join(" ", answer.Elements().Select(Function(c) c.Name.LocalName)))
        SendToUser(target, el, False)
        Return True
    End Function
End Class
