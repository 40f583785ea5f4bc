' Custom groups of the chat server stand-in: each user's own groups (members: users, departments, chat rooms; one of them may
' be the default Favorites group), kept in memory and changed or listed by the client's requests (system messages mt 5, cmd 90,
' "op" list/save/delete/member). Each answer has the request's id and either a body with the error or the version and the user's
' whole list: <groups><group id name [default="1"]><member user|group|room="..."/>...</group></groups>; a list request that
' names the current version gets unchanged="1" instead.
Partial Public Class Server
    Private Class CustomGroup
        Public Id As Long, Name As String, IsDefault As Boolean
        Public ReadOnly Members As New List(Of Tuple(Of String, String))
    End Class

    Private ReadOnly _customGroups As New Dictionary(Of Integer, List(Of CustomGroup))
    Private ReadOnly _customGroupChanges As New Dictionary(Of Integer, Integer)
    Private ReadOnly _customGroupRun As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    Private _lastCustomGroupId As Long

    Private Sub HandleCustomGroups(s As Session, el As XElement)
        Dim a = Function(n As String) If(CStr(el.Attribute(n)), "")
        Dim op = a("op"), err As String = Nothing
        Dim reply As New XElement("message", New XAttribute("to", s.Jid), New XAttribute("type", "system"), New XAttribute("mt", "5"), New XAttribute("cmd", "90"), New XAttribute("id", a("id")))
        SyncLock _customGroups
            Dim mine As List(Of CustomGroup) = Nothing
            If Not _customGroups.TryGetValue(s.User.Id, mine) Then
                mine = New List(Of CustomGroup)
                _customGroups(s.User.Id) = mine
            End If
            Dim gid As Long
            Long.TryParse(a("gid"), gid)
            Dim g = mine.FirstOrDefault(Function(x) x.Id = gid)
            Dim isDefault = a("default") = "1"
            Select Case op
                Case "list"
                Case "save"
                    Dim name = a("name").Trim()
                    If g Is Nothing AndAlso gid = 0 AndAlso isDefault Then g = mine.FirstOrDefault(Function(x) x.IsDefault)
                    If name = "" Then
                        err = "The group needs a name."
                    ElseIf gid > 0 AndAlso g Is Nothing Then
                        err = "The group does not exist any more."
                    ElseIf mine.Any(Function(x) x IsNot g AndAlso String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase)) Then
                        err = String.Format("A group named '{0}' exists already.", name)
                    Else
                        If g Is Nothing Then
                            _lastCustomGroupId += 1
                            g = New CustomGroup With {.Id = _lastCustomGroupId, .IsDefault = isDefault}
                            mine.Add(g)
                        End If
                        g.Name = name
                        g.Members.Clear()
                        ChangeMembers(g, el, True)
                    End If
                Case "delete", "member"
                    If g Is Nothing Then
                        err = "The group does not exist any more."
                    ElseIf op = "delete" Then
                        mine.Remove(g)
                    Else
                        ChangeMembers(g, el, a("add") = "1")
                    End If
                Case Else
                    err = "Unknown custom group request."
            End Select
            Dim changes As Integer
            _customGroupChanges.TryGetValue(s.User.Id, changes)
            If err Is Nothing AndAlso op <> "list" Then changes += 1 : _customGroupChanges(s.User.Id) = changes
            Dim ver = String.Format("{0}-{1}", _customGroupRun, changes)
            Console.WriteLine("{0}: custom groups {1} {2} -> {3}", s.User.Name, op, gid, If(err, ver))
            If err IsNot Nothing Then
                reply.Add(New XElement("body", err))
            ElseIf op = "list" AndAlso a("ver") = ver Then
                reply.Add(New XAttribute("ver", ver), New XAttribute("unchanged", "1"))
            Else
                reply.Add(New XAttribute("ver", ver), New XElement("groups", mine.Select(Function(x) New XElement("group", New XAttribute("id", x.Id), New XAttribute("name", x.Name),
                    If(x.IsDefault, New XAttribute("default", "1"), Nothing), x.Members.Select(Function(m) New XElement("member", New XAttribute(m.Item1, m.Item2)))))))
            End If
        End SyncLock
        s.Send(reply)
    End Sub

    ' Adds (skipping ones already there) or removes the request's users (known user IDs only), departments and rooms.
    Private Sub ChangeMembers(g As CustomGroup, el As XElement, add As Boolean)
        For Each kind In {"users", "groups", "rooms"}
            For Each v In If(CStr(el.Attribute(kind)), "").Split(","c).Select(Function(x) x.Trim()).Where(Function(x) x <> "")
                If kind = "users" AndAlso Not _users.Any(Function(u) u.Id.ToString() = v) Then Continue For
                Dim m = Tuple.Create(kind.Substring(0, kind.Length - 1), v)
                If add AndAlso Not g.Members.Contains(m) Then g.Members.Add(m)
                If Not add Then g.Members.Remove(m)
            Next
        Next
    End Sub
End Class
