' OM.Client: the connection to the chat server (TCP XML stream), its state, events and the signed-in session values.
Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client

Namespace Global.OM.Client

    Public Enum ConnectionState
        OFFLINE
        Connecting
        Connected
        Authenticated
        UnAuthenticated
        TwoStepAuth
        ConnectionRefused
        Timeout
        TryAgain
        Disconnected
        Closed
        Idle
        ServerLess
    End Enum

    Public Delegate Sub PresenceCB(sender As Object, pres As Presence, data As Object)
    Public Delegate Sub IqCB(sender As Object, iq As IQ, data As Object)

    ''' <summary>The socket and XML stream to the server; raises the state changes and the elements read.</summary>
    Public Class XMPPConnection
        Private Const STREAM_NS As String = "http://etherx.jabber.org/streams"
        Private Const CONNECT_TIMEOUT_MS As Integer = 15000

        Private ReadOnly _lock As New Object
        Private _tcp As TcpClient
        Private _stream As Stream
        Private _generation As Integer
        Private _state As ConnectionState = ConnectionState.OFFLINE

        Public Property ServerIP As String = String.Empty
        Public Property ServerIPs As String = String.Empty
        Public Property ServerPort As Integer = 14121
        ' A test connection only checks that the server answers the stream, then closes.
        Public Property IsTestConnection As Boolean

        Public Event ServerStatusChange(sender As Object, s As ConnectionState, details As String)
        Public Event StreamStart(sender As Object, e As Node)
        Public Event StreamElement(sender As Object, e As Node)
        Public Event StreamEnd(sender As Object, e As Node)

        Public ReadOnly Property XmppConnectionState As ConnectionState
            Get
                Return _state
            End Get
        End Property

        Public ReadOnly Property HasConnection As Boolean
            Get
                Dim tcp = _tcp
                Return tcp IsNot Nothing AndAlso tcp.Connected
            End Get
        End Property

        Protected Sub SetState(s As ConnectionState, Optional details As String = "")
            _state = s
            RaiseEvent ServerStatusChange(Me, s, details)
        End Sub

        ''' <summary>Starts connecting on a background thread; the progress comes through ServerStatusChange.</summary>
        Public Sub Connect()
            Dim gen As Integer
            SyncLock _lock
                CloseSocket()
                _generation += 1
                gen = _generation
            End SyncLock
            OnConnecting()
            SetState(ConnectionState.Connecting)
            Dim t As New Thread(Sub() ConnectThread(gen)) With {.IsBackground = True, .Name = "XMPPConnection"}
            t.Start()
        End Sub

        ' Hook: runs before a new connection starts; nothing to do in the plain connection.
        Protected Overridable Sub OnConnecting()
        End Sub

        Private Sub ConnectThread(gen As Integer)
            Dim reader As XmlReader = Nothing
            Try
                Dim tcp As New TcpClient()
                Dim ar = tcp.BeginConnect(ServerIP, ServerPort, Nothing, Nothing)
                If Not ar.AsyncWaitHandle.WaitOne(CONNECT_TIMEOUT_MS) Then
                    tcp.Close()
                    If gen = _generation Then SetState(ConnectionState.Timeout, "Connection timed out.")
                    Return
                End If
                tcp.EndConnect(ar)
                Dim s As Stream = tcp.GetStream()
                If Constants.IS_FULL_SSL Then
                    ' The link server signs its own certificate (no authority in an office network): the stream is encrypted, any server certificate is taken.
                    Dim ssl As New SslStream(s, False, Function(snd, cert, chain, errs) cert IsNot Nothing)
                    ssl.AuthenticateAsClient(ServerIP)
                    s = ssl
                End If
                SyncLock _lock
                    If gen <> _generation Then
                        s.Close() : tcp.Close()
                        Return
                    End If
                    _tcp = tcp
                    _stream = s
                End SyncLock
                If IsTestConnection Then
                    SetState(ConnectionState.Connected)
                    If gen <> _generation Then Return
                End If
                WriteRaw(String.Format("<stream:stream to='{0}' xmlns='jabber:client' xmlns:stream='{1}' version='1.0'>", System.Security.SecurityElement.Escape(ServerIP), STREAM_NS))
                reader = XmlReader.Create(s, New XmlReaderSettings With {.CloseInput = False, .DtdProcessing = DtdProcessing.Prohibit})
                reader.MoveToContent()
                If reader.NodeType <> XmlNodeType.Element OrElse reader.LocalName <> "stream" Then Throw New XmlException("The server did not open a stream.")
                Dim header As New Element(reader.LocalName)
                If reader.MoveToFirstAttribute() Then
                    Do
                        If reader.Prefix <> "xmlns" AndAlso reader.Name <> "xmlns" Then header.SetAttribute(reader.Name, reader.Value)
                    Loop While reader.MoveToNextAttribute()
                    reader.MoveToElement()
                End If
                RaiseEvent StreamStart(Me, header)
                If IsTestConnection Then
                    SetState(ConnectionState.Authenticated)
                    Disconnect(gen, ConnectionState.Closed, "", True)
                    Return
                End If
                OnStreamOpened(header)
                ReadLoop(reader, gen)
            Catch ex As Exception
                Func.AppendFile(ex)
                If gen = _generation Then
                    ' A socket error goes by its name (e.g. ConnectionRefused), which the sign-in form turns into its own text.
                    Disconnect(gen, If(IsTestConnection, ConnectionState.ConnectionRefused, ConnectionState.Disconnected), If(TypeOf ex Is SocketException, DirectCast(ex, SocketException).SocketErrorCode.ToString(), ex.Message), False)
                End If
            Finally
                If reader IsNot Nothing Then reader.Close()
            End Try
        End Sub

        ' Hook: runs on the connect thread once the server opened its stream (the client signs in here); the plain connection goes straight on to reading.
        Protected Overridable Sub OnStreamOpened(header As Element)
        End Sub

        Private Sub ReadLoop(reader As XmlReader, gen As Integer)
            reader.Read()
            While gen = _generation AndAlso Not reader.EOF
                If reader.NodeType = XmlNodeType.Element AndAlso reader.Depth = 1 Then
                    Dim el As Element
                    Using subReader = reader.ReadSubtree()
                        subReader.MoveToContent()
                        el = ElementFactory.ReadElement(subReader, "jabber:client")
                    End Using
                    RaiseEvent StreamElement(Me, el)
                    OnElement(el)
                ElseIf reader.NodeType = XmlNodeType.EndElement AndAlso reader.Depth = 0 Then
                    RaiseEvent StreamEnd(Me, New Element(reader.LocalName))
                    Exit While
                End If
                reader.Read()
            End While
            If gen = _generation Then Disconnect(gen, ConnectionState.Disconnected, "", False)
        End Sub

        ' Hook: one top-level element read from the stream; the plain connection only raises StreamElement.
        Protected Overridable Sub OnElement(el As Element)
        End Sub

        Public Sub Send(el As Element)
            WriteRaw(el.ToString())
        End Sub

        Protected Sub WriteRaw(xml As String)
            Dim s = _stream
            ' Without an open stream there is nobody to deliver to; the packet is dropped like on a closed socket.
            If s Is Nothing Then Return
            Dim bytes = Encoding.UTF8.GetBytes(xml)
            SyncLock s
                s.Write(bytes, 0, bytes.Length)
                s.Flush()
            End SyncLock
        End Sub

        ''' <summary>Ends the stream politely and closes the socket (sign-out).</summary>
        Public Sub Close()
            Try
                WriteRaw("</stream:stream>")
            Catch ex As Exception
                Func.AppendFile(ex)
            End Try
            Disconnect(_generation, ConnectionState.Disconnected, "", True)
        End Sub

        ''' <summary>Closes the socket and ends the read thread with this state (e.g. sign-in refused).</summary>
        Protected Sub EndSession(s As ConnectionState, details As String)
            Disconnect(_generation, s, details, True)
        End Sub

        ''' <summary>Drops the socket without ending the stream (network lost, test connection done).</summary>
        Public Sub CloseConnection()
            Disconnect(_generation, ConnectionState.Disconnected, "", True)
        End Sub

        Private Sub Disconnect(gen As Integer, s As ConnectionState, details As String, stopThread As Boolean)
            SyncLock _lock
                If gen <> _generation Then Return
                CloseSocket()
                If stopThread Then _generation += 1
            End SyncLock
            OnDisconnected()
            SetState(s, details)
        End Sub

        ' Hook: runs after the socket closed; nothing to reset in the plain connection.
        Protected Overridable Sub OnDisconnected()
        End Sub

        Private Sub CloseSocket()
            Try
                If _stream IsNot Nothing Then _stream.Close()
                If _tcp IsNot Nothing Then _tcp.Close()
            Catch ex As Exception
                Func.AppendFile(ex)
            End Try
            _stream = Nothing
            _tcp = Nothing
        End Sub
    End Class

    ''' <summary>The signed-in client: user and session values, packet events and the grabbers.</summary>
    Public Class XMPPClient
        Inherits XMPPConnection

        Private _authenticated As Boolean
        Private _sessionId As String = String.Empty
        Private _authId As String
        Private _rosterEnd As Boolean
        Private ReadOnly _heldPresences As New List(Of Presence)

        Public Sub New()
            PresenceGrabber = New PresenceGrabber(Me)
            IqGrabber = New IqGrabber(Me)
        End Sub

        Public Event OnRoster(sender As Object, rosters As IQ)
        Public Event OnRosterStart(sender As Object)
        Public Event OnRosterItem(sender As Object, item As protocol.iq.RosterItem)
        Public Event OnRosterEnd(sender As Object)
        Public Event OnPresence(sender As Object, pres As Presence)
        Public Event OnMessage(sender As Object, msg As Message)
        Public Event OnIq(sender As Object, iq As IQ)
        Public Event OnAuthError(sender As Object, e As Node)
        Public Event OnLogin(sender As Object)

        Public ReadOnly Property PresenceGrabber As PresenceGrabber
        Public ReadOnly Property IqGrabber As IqGrabber

        Public Property Username As String = String.Empty
        Public Property Password As String = String.Empty
        Public Property IsWinAuth As Boolean
        Public Property ManualConnect As Boolean

        Public Property UserId As Integer
        Public Property UserKey As String = String.Empty
        Public Property MyJid As Jid
        Public Property Displayname As String = String.Empty
        Public Property Groupname As String = String.Empty
        ' A - Admin, M - Manager, S - Staff, U - User
        Public Property Role As String = String.Empty
        Public Property IsManager As Boolean
        Public Property NetworkID As Short
        Public Property LoggedInTime As Date
        Public Property UserStatus As ShowType = ShowType.Offline
        Public Property Status As String = String.Empty
        Public Property PersonalMessage As String = String.Empty
        Public Property IsActive As Boolean
        Public Property IsSystemLocked As Boolean
        Public Property IsPeerClient As Boolean
        Public Property IsDebug As Boolean
        Public Property IsCurrentAccountSettingGhost As Boolean
        Public Property UsersCount As Integer

        Public Property ReceivedPresense As Boolean
        ' Presences that come before the program has taken in the roster are held and raised once it has (IsRosterEnd set).
        Public Property IsRosterEnd As Boolean
            Get
                Return _rosterEnd
            End Get
            Set(value As Boolean)
                Dim held As Presence()
                SyncLock _heldPresences
                    _rosterEnd = value
                    held = If(value, _heldPresences.ToArray(), {})
                    If value Then _heldPresences.Clear()
                End SyncLock
                For Each p In held
                    RaiseEvent OnPresence(Me, p)
                Next
            End Set
        End Property
        Public Property IsRefreshRoster As Boolean
        Public Property IsFullRefresh As Boolean
        Public Property IsUsersLoaded As Boolean
        Public Property UserUpdatedDate As String = String.Empty
        Public Property GroupUpdatedDate As String = String.Empty
        Public Property RefreshDate As String = String.Empty

        Public ReadOnly Property Authenticated As Boolean
            Get
                Return _authenticated
            End Get
        End Property

        ''' <summary>Id of this connection's session (a new one for every Connect).</summary>
        Public ReadOnly Property SessionID As String
            Get
                Return _sessionId
            End Get
        End Property

        Protected Overrides Sub OnConnecting()
            _authenticated = False
            _sessionId = Guid.NewGuid().ToString("N")
        End Sub

        Protected Overrides Sub OnDisconnected()
            _authenticated = False
        End Sub

        ' Sign-in: the credentials go in a jabber:iq:auth set; the result carries the '^'-separated sign-in details.
        Protected Overrides Sub OnStreamOpened(header As Element)
            Dim iq As New IQ With {.Type = IqType.set}
            _authId = iq.Id
            Dim q As New Element("query") With {.Namespace = "jabber:iq:auth"}
            q.SetTag("username", Username)
            q.SetTag("password", Password)
            q.SetTag("resource", _sessionId)
            iq.AddChild(q)
            Send(iq)
        End Sub

        Private Sub OnAuthenticated(details As String)
            Dim f = details.Split("^"c)
            ' Field 9 is the personal message, field 10 the status the user had; an offline or unknown status signs in Online.
            If f.Length > 10 Then
                PersonalMessage = f(9)
                Dim st As ShowType
                UserStatus = If([Enum].TryParse(f(10), True, st) AndAlso st <> ShowType.Offline AndAlso st <> ShowType.nothing, st, ShowType.Online)
            End If
            _authenticated = True
            SyncLock _heldPresences
                _heldPresences.Clear()
                _rosterEnd = False
            End SyncLock
            ReceivedPresense = False
            SetState(ConnectionState.Connected, details)
            RaiseEvent OnLogin(Me)
            Send(New IQ With {.Type = IqType.get, .Query = New Element("query") With {.Namespace = "jabber:iq:roster"}})
        End Sub

        ' After the roster, the first presence tells the server (and the others) that this user is here.
        Private Sub SendInitialPresence()
            Dim p As New Presence With {.Show = UserStatus}
            If Not String.IsNullOrEmpty(PersonalMessage) Then p.Status = PersonalMessage
            p.SetAttribute("nsid", _sessionId)
            Send(p)
        End Sub

        ''' <summary>Handles a packet that was kept back (ToDoTask) as if it had just been read from the stream.</summary>
        Public Sub HandleReceived(el As Element)
            OnElement(el)
        End Sub

        Protected Overrides Sub OnElement(el As Element)
            If TypeOf el Is Presence Then
                Dim pres = DirectCast(el, Presence)
                PresenceGrabber.Handle(pres)
                SyncLock _heldPresences
                    If Not _rosterEnd Then _heldPresences.Add(pres) : Return
                End SyncLock
                RaiseEvent OnPresence(Me, pres)
            ElseIf TypeOf el Is Message Then
                RaiseEvent OnMessage(Me, DirectCast(el, Message))
            ElseIf TypeOf el Is IQ Then
                Dim iq = DirectCast(el, IQ)
                If Not _authenticated AndAlso iq.Id = _authId Then
                    Dim details = If(iq.Query Is Nothing, Nothing, iq.Query.GetTag("details"))
                    If iq.Type = IqType.result AndAlso Not String.IsNullOrEmpty(details) Then
                        OnAuthenticated(details)
                    Else
                        EndSession(ConnectionState.UnAuthenticated, "not-authorized")
                    End If
                    Return
                End If
                If IqGrabber.Handle(iq) Then Return
                Dim roster = TryCast(iq.Query, protocol.iq.Roster)
                If roster Is Nothing Then
                    RaiseEvent OnIq(Me, iq)
                ElseIf iq.Type = IqType.set Then
                    ' A roster push: single changes of the list.
                    For Each item As protocol.iq.RosterItem In roster.Items
                        RaiseEvent OnRosterItem(Me, item)
                    Next
                Else
                    RaiseEvent OnRosterStart(Me)
                    RaiseEvent OnRoster(Me, iq)
                    RaiseEvent OnRosterEnd(Me)
                    If Not ReceivedPresense Then SendInitialPresence()
                End If
            ElseIf el.TagName = "failure" Then
                ' The server refused the credentials: the session ends as UnAuthenticated (no reconnect) with the server's text.
                Dim reason = el.FirstChild
                Dim text = el.GetTag("text")
                If reason IsNot Nothing AndAlso Not String.IsNullOrEmpty(text) AndAlso String.IsNullOrEmpty(reason.Value) Then reason.Value = text
                RaiseEvent OnAuthError(Me, If(CType(reason, Node), el))
                EndSession(ConnectionState.UnAuthenticated, If(text, If(reason Is Nothing, el.TagName, reason.TagName)))
            End If
        End Sub
    End Class

    ''' <summary>Calls back for presences whose id was registered (e.g. the answer to a room join).</summary>
    Public Class PresenceGrabber
        Private ReadOnly _client As XMPPClient
        Private ReadOnly _items As New Dictionary(Of String, KeyValuePair(Of PresenceCB, Object))

        Public Sub New(client As XMPPClient)
            _client = client
        End Sub

        Public Sub Add(id As String, cb As PresenceCB, data As Object)
            SyncLock _items
                _items(id) = New KeyValuePair(Of PresenceCB, Object)(cb, data)
            End SyncLock
        End Sub

        Public Sub Remove(id As String)
            SyncLock _items
                _items.Remove(id)
            End SyncLock
        End Sub

        Friend Sub Handle(pres As Presence)
            If String.IsNullOrEmpty(pres.Id) Then Return
            Dim item As KeyValuePair(Of PresenceCB, Object)
            SyncLock _items
                If Not _items.TryGetValue(pres.Id, item) Then Return
            End SyncLock
            item.Key.Invoke(_client, pres, item.Value)
        End Sub
    End Class

    ''' <summary>Sends IQs and calls back once with the answer carrying the same id.</summary>
    Public Class IqGrabber
        Private ReadOnly _client As XMPPClient
        Private ReadOnly _items As New Dictionary(Of String, KeyValuePair(Of IqCB, Object))

        Public Sub New(client As XMPPClient)
            _client = client
        End Sub

        Public Sub Add(id As String, cb As IqCB, data As Object)
            SyncLock _items
                _items(id) = New KeyValuePair(Of IqCB, Object)(cb, data)
            End SyncLock
        End Sub

        Public Sub SendIq(iq As IQ, cb As IqCB, data As Object)
            If String.IsNullOrEmpty(iq.Id) Then iq.Id = Id.GetNextId()
            Add(iq.Id, cb, data)
            _client.Send(iq)
        End Sub

        Friend Function Handle(iq As IQ) As Boolean
            If String.IsNullOrEmpty(iq.Id) OrElse (iq.Type <> IqType.result AndAlso iq.Type <> IqType.error) Then Return False
            Dim item As KeyValuePair(Of IqCB, Object)
            SyncLock _items
                If Not _items.TryGetValue(iq.Id, item) Then Return False
                _items.Remove(iq.Id)
            End SyncLock
            item.Key.Invoke(_client, iq, item.Value)
            Return True
        End Function
    End Class

End Namespace
