' frmSettings: whether this client is signed in to the server now.
Partial Public Class frmSettings

    Private Function IsConnected() As Boolean
        Dim xClient As OM.Client.XMPPClient = ExClient.Client()
        Return xClient IsNot Nothing AndAlso xClient.Authenticated
    End Function

End Class
