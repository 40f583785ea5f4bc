' UDP on the local network: server discovery (UDPConnection) and the serverless-mode listener (UDPListener).
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports OM.Common

Public Class UDPReceivedDataArgs
    Inherits EventArgs
    Public Property RemoteIpEndPoint As IPEndPoint
    Public Property Data As Byte()

    Public ReadOnly Property Message As String
        Get
            If Data Is Nothing Then Return String.Empty
            Return Encoding.UTF8.GetString(Data)
        End Get
    End Property
End Class

''' <summary>
''' Discovery: sends the name of the message type as a UTF-8 datagram to the broadcast address and to this machine on
''' UDP_SERVER_PORT, and hands every reply received within TimeoutMilliseconds to the callback (on a pool thread).
''' </summary>
Public Class UDPConnection
    Public Property TimeoutMilliseconds As Integer = 5000

    Public Sub Connect(messageType As Object, callback As Action(Of UDPConnection, UDPReceivedDataArgs))
        Dim payload As Byte() = Encoding.UTF8.GetBytes(messageType.ToString())
        Dim client As New UdpClient(0) With {.EnableBroadcast = True}
        client.Send(payload, payload.Length, New IPEndPoint(IPAddress.Parse(UDP_255), Constants.UDP_SERVER_PORT))
        client.Send(payload, payload.Length, New IPEndPoint(IPAddress.Loopback, Constants.UDP_SERVER_PORT))
        Threading.ThreadPool.QueueUserWorkItem(Sub() ReceiveReplies(client, callback))
    End Sub

    Private Sub ReceiveReplies(client As UdpClient, callback As Action(Of UDPConnection, UDPReceivedDataArgs))
        Dim seen As New HashSet(Of String)
        Dim deadline As Date = Now.AddMilliseconds(TimeoutMilliseconds)
        Try
            Do While Now < deadline
                client.Client.ReceiveTimeout = Math.Max(1, CInt((deadline - Now).TotalMilliseconds))
                Dim remote As New IPEndPoint(IPAddress.Any, 0)
                Dim data As Byte() = client.Receive(remote)
                If seen.Add(remote.Address.ToString()) Then
                    callback(Me, New UDPReceivedDataArgs With {.RemoteIpEndPoint = remote, .Data = data})
                End If
            Loop
        Catch ex As SocketException
            ' the wait ended with no (more) replies
        Catch ex As Exception
            Func.LogData(ex)
        Finally
            client.Close()
        End Try
    End Sub
End Class

''' <summary>
''' Listener of the serverless mode. While the connection is lost it listens on UDP_LOCAL_SERVER_PORT for the other
''' clients' "am online" datagrams (IAMONLINE|server|port), each naming a server, and connects to that server as the
''' reconnect does; SendAmOnlineMessage announces this client's server the same way, and the find-server timer runs the
''' sign-in form's discovery until a server answers. The peer server (IPLUGIN_SERVER's plugin) is not part of the program.
''' </summary>
Public Class UDPListener
    Private Enum MessageType
        IAMONLINE
        IAMLINKSERVER
    End Enum

    Private _udp As UdpClient
    Private _peerListener As TcpListener
    Private _findServerTimer As Timer
    Private _serverAnswered As Boolean

    Public Sub StartUDPListener()
        If _udp IsNot Nothing Then Return
        Try
            Dim udp As New UdpClient(New IPEndPoint(IPAddress.Any, UDP_LOCAL_SERVER_PORT))
            _udp = udp
            Threading.ThreadPool.QueueUserWorkItem(Sub() Listen(udp))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub Listen(udp As UdpClient)
        Try
            Do
                Dim remote As New IPEndPoint(IPAddress.Any, 0)
                Dim parts() As String = Encoding.UTF8.GetString(udp.Receive(remote)).Split("|"c)
                If parts.Length = 3 AndAlso parts(0) = MessageType.IAMONLINE.ToString() Then ConnectTo(parts(1), CInt(parts(2)))
            Loop
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
            ' StopUDPListen closed the socket
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub SendAmOnlineMessage(serverIP As String, serverPort As Integer)
        Try
            Dim payload As Byte() = Encoding.UTF8.GetBytes(String.Join("|", MessageType.IAMONLINE.ToString(), serverIP, serverPort))
            Using client As New UdpClient(0) With {.EnableBroadcast = True}
                client.Send(payload, payload.Length, New IPEndPoint(IPAddress.Parse(UDP_255), UDP_LOCAL_SERVER_PORT))
                client.Send(payload, payload.Length, New IPEndPoint(IPAddress.Loopback, UDP_LOCAL_SERVER_PORT))
            End Using
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ' A discovery round now and then one every 10 s (the reconnect's rounds) until a server answers.
    Public Sub StartFindServerTimer()
        Reset()
        _findServerTimer = New Timer With {.Interval = 10000}
        AddHandler _findServerTimer.Tick, Sub() FindServer()
        _findServerTimer.Start()
        FindServer()
    End Sub

    Private Sub FindServer()
        If _serverAnswered Then
            Reset()
            Return
        End If
        Dim udpc As New UDPConnection
        udpc.Connect(MessageType.IAMLINKSERVER, AddressOf ServerAnswered)
    End Sub

    ' The first server that answers gets the connection, on the port the client already has.
    Private Sub ServerAnswered(sender As UDPConnection, dataArgs As UDPReceivedDataArgs)
        If _serverAnswered Then Return
        _serverAnswered = True
        ConnectTo(dataArgs.RemoteIpEndPoint.Address.ToString(), ExClient.Client().ServerPort)
    End Sub

    ' As the reconnect does: only a connection that is down, not one being made, is started again (to that server).
    Private Shared Sub ConnectTo(serverIP As String, serverPort As Integer)
        Dim client As OM.Client.XMPPClient = ExClient.Client()
        Select Case client.XmppConnectionState
            Case OM.Client.ConnectionState.Disconnected, OM.Client.ConnectionState.Timeout, OM.Client.ConnectionState.TryAgain
                client.ServerIP = serverIP
                client.ServerPort = serverPort
                client.Connect()
        End Select
    End Sub

    Public Sub StopUDPListen()
        If _udp IsNot Nothing Then
            _udp.Close()
            _udp = Nothing
        End If
    End Sub

    Public Sub StopPeerListener()
        If _peerListener IsNot Nothing Then
            _peerListener.Stop()
            _peerListener = Nothing
        End If
    End Sub

    Public Sub Reset()
        _serverAnswered = False
        If _findServerTimer IsNot Nothing Then
            _findServerTimer.Stop()
            _findServerTimer.Dispose()
            _findServerTimer = Nothing
        End If
    End Sub
End Class
