' OM.Client module helpers: closing the signed-in connection and the server ping.
Imports System.IO
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client

Namespace Global.OM.Client

    Public Module ModuleClient
        ''' <summary>Ends the signed-in client's connection (the one ExClient holds); its Disconnected state change follows.</summary>
        Public Sub CloseConnection()
            Dim c = Global.TortaTro.ExClient.Client()
            If c IsNot Nothing Then c.Close()
        End Sub
    End Module

    Public NotInheritable Class PingMessage
        ''' <summary>Pings the server; with dropIfDead a socket found dead (e.g. after sleep) is closed so the reconnect starts.</summary>
        Public Shared Sub Send(client As XMPPClient, dropIfDead As Boolean)
            If client Is Nothing OrElse Not client.HasConnection Then Return
            Dim iq As New IQ With {.Type = IqType.get, .Id = Id.GetNextId()}
            iq.AddChild(New Element("ping") With {.Namespace = "urn:xmpp:ping"})
            Try
                client.Send(iq)
            Catch ex As IOException
                Func.AppendFile(ex)
                If dropIfDead Then client.CloseConnection()
            End Try
        End Sub
    End Class

End Namespace
