' Stores a single shared XMPPClient for use across the program. Init must run before IsIdle,
' because IsIdle reads the stored client without a null check.
Imports OM
Imports OM.Client
Imports OM.Packet.protocol.client
Imports OM.Common.Func
Public Class ExClient

    Shared _xClient As XMPPClient
    Public Shared Signout As Boolean = False
    Public Shared Sub Init(ByVal xClient As XMPPClient)
        Try
            _xClient = xClient
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Function Client() As XMPPClient
        Return _xClient
    End Function

    Public Shared Function IsIdle() As Boolean
        ' Idle is true only when the client's status is away.
        Return _xClient.UserStatus = ShowType.away
    End Function


End Class
