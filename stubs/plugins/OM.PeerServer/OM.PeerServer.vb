' Stand-in for the maker's peer server plugin (OM.PeerServer, not to be had here): only what the program uses of it.
' The program looks for Plugins\OM.PeerServer.dll (PluginServices.FindPlugins, which names this class without loading
' it), and while that file is there the reconnect in serverless mode (frmMain TimerElapsed) announces this client's
' server to the others (IAMONLINE) and then looks for a server (IAMLINKSERVER). No member of the class is called.
Namespace Global.OM.PeerServer
    Public Class PeerListener
    End Class
End Namespace
