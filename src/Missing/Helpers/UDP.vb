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
''' Listener of the serverless mode on UDP_LOCAL_SERVER_PORT. Starting, announcing and the find-server round are the
''' peer-to-peer protocol (later work); stopping and resetting close what is open.
''' </summary>
Public Class UDPListener
    Private _udp As UdpClient
    Private _peerListener As TcpListener
    Private _findServerTimer As Timer

    Public Sub StartUDPListener()
        Throw New NotImplementedException("Serverless (peer) mode is not available yet.")
    End Sub

    Public Sub SendAmOnlineMessage(serverIP As String, serverPort As Integer)
        Throw New NotImplementedException("Serverless (peer) mode is not available yet.")
    End Sub

    Public Sub StartFindServerTimer()
        Throw New NotImplementedException("Serverless (peer) mode is not available yet.")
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
        If _findServerTimer IsNot Nothing Then
            _findServerTimer.Stop()
            _findServerTimer.Dispose()
            _findServerTimer = Nothing
        End If
    End Sub
End Class
