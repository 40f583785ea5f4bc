' The signed-in connection as the files name it unqualified (Client.Send, Client().MyJid): ExClient's.
Public Module ClientModule
    Public Function Client() As OM.Client.XMPPClient
        Return ExClient.Client()
    End Function
End Module
