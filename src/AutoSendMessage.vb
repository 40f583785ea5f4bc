Imports OM.Common
Imports OM.User
Imports OM.Packet
Imports OM.Packet.protocol.client

''' <summary>
''' Timer-driven feeder that every 10 seconds takes the next user in name order. It pushes a
''' synthetic incoming chat message from that user through frmMain.OnMessage.
''' </summary>
Public Class AutoSendMessage
    Private Shared _autoSendTimer As Timer
    Private Shared _iCnt As Int16
    Public Shared Sub StartTimer()
        ' Each call creates a new timer and attaches the handler. EndTimer disables the current
        ' timer and drops the reference.
        _autoSendTimer = New Timer
        _autoSendTimer.Enabled = True
        _autoSendTimer.Interval = 10000
        AddHandler _autoSendTimer.Tick, AddressOf TimerElapsed
    End Sub

    Public Shared Sub EndTimer()
        If _autoSendTimer IsNot Nothing Then
            _autoSendTimer.Enabled = False
            _autoSendTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' _iCnt persists across ticks as a round-robin index into the name-sorted list. With 3 users
    ''' the ticks use index 0, 1, 2, and after index 2 the count reaches 3, which equals
    ''' GetUsersCount, so it returns to 0.
    ''' </summary>
    Public Shared Sub TimerElapsed()
        For i As Integer = 1 To 1
            Console.WriteLine(Now & ": " & Idlecount)
            Dim users = UserCollection.GetUsers()
            Dim sortedUsers As LUser() = users.OrderBy(Function(r) r.Name).ToArray()
            If sortedUsers.Length = 0 Then Exit Sub
            ' Guards against the list having shrunk since the last tick, restarting at the first
            ' user.
            If _iCnt >= sortedUsers.Length Then _iCnt = 0
            Dim user As LUser = sortedUsers(_iCnt)
            _iCnt += 1
            If _iCnt >= UserCollection.GetUsersCount() Then
                _iCnt = Nothing
            End If
            ' The signed-in user's own turn is consumed without sending anything.
            If user.UserId <> Client.UserId Then
                SendMessage(user.Key)
            End If

        Next
    End Sub

    Private Shared Sub SendOnlinePresence(ByVal userKey As String)
        SendPresence(PresenceType.none, userKey)
    End Sub

    Private Shared Sub SendOfflinePresence(ByVal userKey As String)
        SendPresence(PresenceType.unavailable, userKey)
    End Sub

    Private Shared Sub SendPresence(ByVal presType As PresenceType)
        SendPresence(presType, "66@a/om")
    End Sub

    ''' <summary>
    ''' Builds a presence that appears to come from toKey and hands it to Actions.ProcessPresence
    ''' locally instead of sending it. DoEvents lets the UI repaint between calls.
    ''' </summary>
    Private Shared Sub SendPresence(ByVal presType As PresenceType, ByVal toKey As String)
        Dim pres As New Presence
        pres.From = New Jid(toKey)
        pres.SetAttribute("received", "0")
        pres.Type = presType
        Actions.ProcessPresence(Client, pres)
        Application.DoEvents()
    End Sub

    Private Shared Sub SendMobilePresence()
        Dim pres As New Presence
        pres.From = New Jid("66@a/om")
        pres.SetAttribute("received", "0")
        pres.Type = PresenceType.none
        pres.Show = ShowType.om_dnd
        Actions.ProcessPresence(Client, pres)
    End Sub

    ''' <summary>
    ''' From is the other user and To is the own jid, so the message is handled as incoming. The
    ''' default body carries the current time.
    ''' </summary>
    Private Shared Sub SendMessage(ByVal toKey As String, Optional ByVal msg As String = "")
        Dim foo As New Message
        foo.Type = MessageType.chat
        foo.From = New Jid(toKey)
        foo.To = Client.MyJid
        If String.IsNullOrEmpty(msg) Then
            foo.Body = "Good " & vbCrLf & " Morning " & vbCrLf & "AutoMessage: " & Now
        Else
            foo.Body = msg
        End If
        frmMain.OnMessage(Nothing, foo)
    End Sub

    ''' <summary>
    ''' If a chat form is open for the room's bare jid, the message goes straight to its ChatMaster.
    ''' Otherwise it goes through Actions.ProcessMessage.
    ''' </summary>
    Private Shared Sub SendGroupchatMessage()
        Dim foo As New Message
        foo.Type = MessageType.groupchat
        foo.From = New Jid("a_133839@conference.203.0.113.10/Tester")
        foo.Body = "AutoGroupchatMessage: " & Now
        foo.SetAttribute("chatroom", "1")
        foo.SetAttribute("received", "0")
        If (Util.GroupChatForms(foo.From.Bare) IsNot Nothing) Then
            CType(Util.GroupChatForms(foo.From.Bare), ChatMaster).ProcessMessage(foo, "", Nothing)
        Else
            Actions.ProcessMessage(Client, foo)
        End If
    End Sub

End Class
