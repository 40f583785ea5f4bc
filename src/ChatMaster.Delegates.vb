' Declares nested delegate types for ChatMaster: a notification with chat arguments and text, a
' message packet, a parameterless user load, and browser styling.
Imports OM.Packet.protocol.client
Imports OM.Plugin

Partial Public Class ChatMaster
    Inherits Details

#Region "Global Variables"
    Public Delegate Sub NotificationMessageEventHandler(ByVal xArg As ExtendsChatArgs, ByVal message As String)
    Public Delegate Sub PMessageEventHandler(ByVal m As Message)
    Public Delegate Sub LoadUsersEventHandler()
    Public Delegate Sub SetStyleSheetEventHandler(ByVal wBrowser As WebBrowser)
#End Region

End Class
