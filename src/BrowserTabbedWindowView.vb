' The tabbed chat window view (all chats as tabs of one window), the view that DEFAULTVIEW picks;
' IBrowserWindowView's other view is BrowserPopupWindowView.
Public Class BrowserTabbedWindowView
    Implements IBrowserWindowView

    Public Function IsChatFormExsits(ByVal cKey As String) As Boolean Implements IBrowserWindowView.IsChatFormExsits
        Return BrowserChatCollection.CheckChatExists(cKey)
    End Function

    Public Function IsWebChatFormExsits(ByVal cKey As String) As Boolean Implements IBrowserWindowView.IsWebChatFormExsits
        Return BrowserChatCollection.CheckChatExists(cKey)
    End Function

    Public Function IsGroupChatFormExsits(ByVal cKey As String) As Boolean Implements IBrowserWindowView.IsGroupChatFormExsits
        Return BrowserChatCollection.CheckChatExists(cKey)
    End Function

    Public Function IsWebGroupChatFormExsits(ByVal cKey As String) As Boolean Implements IBrowserWindowView.IsWebGroupChatFormExsits
        Return BrowserChatCollection.CheckChatExists(cKey)
    End Function

    Public Function GetChatForm(ByVal cKey As String) As ChatMaster Implements IBrowserWindowView.GetChatForm
        Dim chat As BrowserChat = BrowserChatCollection.GetChat(cKey)
        If chat Is Nothing Then Return Nothing
        Return chat.ChatForm
    End Function

    Public Function GetGroupChatForm(ByVal cKey As String) As ChatMaster Implements IBrowserWindowView.GetGroupChatForm
        Return GetChatForm(cKey)
    End Function

    Public Sub RemoveFormFromCollection(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IBrowserWindowView.RemoveFormFromCollection
        Throw New NotImplementedException()
    End Sub

    Public Sub ClearWebChat() Implements IBrowserWindowView.ClearWebChat
        Throw New NotImplementedException()
    End Sub

    Public Sub AddWebUserChatTab(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal isActive As Boolean, ByVal tabhtml As String, ByVal chattopicons As String, ByVal UserStatusHtmlClass As String) Implements IBrowserWindowView.AddWebUserChatTab
        Throw New NotImplementedException()
    End Sub

    Public Sub AddWebGroupChatTab(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal tabhtml As String, ByVal vUsersHtml As String, ByVal hUsersHtml As String, ByVal usersCount As Integer, ByVal chattopiconshtml As String, ByVal isActive As Boolean) Implements IBrowserWindowView.AddWebGroupChatTab
        Throw New NotImplementedException()
    End Sub

    Public Sub ChangeCurrentUserStatusInGroupChat() Implements IBrowserWindowView.ChangeCurrentUserStatusInGroupChat
        Throw New NotImplementedException()
    End Sub

    Public Sub UpdateUnreadMessageToAllChats(ByVal messageIDs As List(Of String)) Implements IBrowserWindowView.UpdateUnreadMessageToAllChats
        Throw New NotImplementedException()
    End Sub

    Public Sub SetChatRoomPhotoOnChat(ByVal roomkey As String, ByVal img As System.Drawing.Image, ByVal path As String) Implements IBrowserWindowView.SetChatRoomPhotoOnChat
        Throw New NotImplementedException()
    End Sub

    Public Sub SetUserPhotoOnChat(ByVal userID As Integer, ByVal img As System.Drawing.Image) Implements IBrowserWindowView.SetUserPhotoOnChat
        Throw New NotImplementedException()
    End Sub

    Public Sub CloseChat(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, Optional ByVal isEscape As Boolean = False) Implements IBrowserWindowView.CloseChat
        Throw New NotImplementedException()
    End Sub

    Public Sub WebBrowserSizeChanged(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IBrowserWindowView.WebBrowserSizeChanged
        Throw New NotImplementedException()
    End Sub

    Public Sub AlertNewMessage(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal msg As OM.Packet.protocol.client.Message, ByVal key As String, Optional ByVal isFile As Boolean = False) Implements IBrowserWindowView.AlertNewMessage
        Throw New NotImplementedException()
    End Sub

    Public Function IsActiveChatKey(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Boolean Implements IBrowserWindowView.IsActiveChatKey
        Throw New NotImplementedException()
    End Function

    Public Function GetCompactViewWebTabCSS() As String Implements IBrowserWindowView.GetCompactViewWebTabCSS
        Throw New NotImplementedException()
    End Function

    Public Function GetBubbleViewWebTabCSS() As String Implements IBrowserWindowView.GetBubbleViewWebTabCSS
        Throw New NotImplementedException()
    End Function

    Public Sub ShowHistoryMenu(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IBrowserWindowView.ShowHistoryMenu
        Throw New NotImplementedException()
    End Sub

    Public Sub AutoCloseTimerElapsed(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IBrowserWindowView.AutoCloseTimerElapsed
        Throw New NotImplementedException()
    End Sub

    Public Sub EditDetailScreen(ByVal oldKey As String, ByVal frm As OM.Plugin.Details) Implements IBrowserWindowView.EditDetailScreen
        Throw New NotImplementedException()
    End Sub

    Public Function GetHorizontalScrollTabsJS() As String Implements IBrowserWindowView.GetHorizontalScrollTabsJS
        Throw New NotImplementedException()
    End Function

    Public Function GetHorizontalScrollTabsCSS() As String Implements IBrowserWindowView.GetHorizontalScrollTabsCSS
        Throw New NotImplementedException()
    End Function

    Public Sub EndOrangeTimer(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IBrowserWindowView.EndOrangeTimer
        Throw New NotImplementedException()
    End Sub

    Public Sub EndVoiceRequestTimer(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IBrowserWindowView.EndVoiceRequestTimer
        Throw New NotImplementedException()
    End Sub

    Public ReadOnly Property GroupChatAddUserMenuExtraHeight As Int16 Implements IBrowserWindowView.GroupChatAddUserMenuExtraHeight
        Get
            Throw New NotImplementedException()
        End Get
    End Property

End Class
