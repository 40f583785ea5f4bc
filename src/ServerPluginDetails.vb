' A plugin that the chat server offers (from the server's plugin list), with its web address and credentials.
Public Class ServerPluginDetails
    Public Property Name As String
    Public Property LocalName As String
    Public Property URL As String
    Public Property ClientID As String
    Public Property ClientSecret As String
    Public Property MoreDetails As String
    Public Property IsAppearOffline As Boolean
    Public Property Token As String
End Class
