''' <summary>
''' Browser window view sharing several signatures with IChatTabs. Changing a shared member means
''' changing both interfaces.
''' </summary>
Public Interface IBrowserWindowView
    ''' <summary>
    ''' Each existence check takes one string key and returns a Boolean; the interface sets no key
    ''' format, so callers and implementers must build keys the same way.
    ''' </summary>
    Function IsChatFormExsits(ByVal cKey As String) As Boolean
    Function IsWebChatFormExsits(ByVal cKey As String) As Boolean
    Function IsGroupChatFormExsits(ByVal cKey As String) As Boolean
    Function IsWebGroupChatFormExsits(ByVal cKey As String) As Boolean
    ''' <summary>
    ''' The interface does not say what comes back when no form matches the key.
    ''' </summary>
    Function GetChatForm(ByVal cKey As String) As ChatMaster
    Function GetGroupChatForm(ByVal cKey As String) As ChatMaster
    Sub RemoveFormFromCollection(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs)

    'Web
    Sub ClearWebChat()
    ''' <summary>
    ''' Tab markup, icons and the status class arrive as plain strings, so the signature leaves any
    ''' escaping to the caller or the implementer.
    ''' </summary>
    Sub AddWebUserChatTab(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal isActive As Boolean, ByVal tabhtml As String, ByVal chattopicons As String, ByVal UserStatusHtmlClass As String)
    ''' <summary>
    ''' isActive comes last here but third in AddWebUserChatTab. Check the order when passing
    ''' positionally.
    ''' </summary>
    Sub AddWebGroupChatTab(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal tabhtml As String, ByVal vUsersHtml As String, ByVal hUsersHtml As String, ByVal usersCount As Integer, ByVal chattopiconshtml As String, ByVal isActive As Boolean)

    ''' <summary>
    ''' Takes no arguments, so the implementation must find the current user and the group chats
    ''' from its own state.
    ''' </summary>
    Sub ChangeCurrentUserStatusInGroupChat()

    ''' <summary>
    ''' The interface does not define what happens when the list is Nothing or empty.
    ''' </summary>
    Sub UpdateUnreadMessageToAllChats(ByVal messageIDs As List(Of String))
    ''' <summary>
    ''' Room photos are keyed by a string roomkey and carry a path; user photos are keyed by an
    ''' Integer userID and carry no path.
    ''' </summary>
    Sub SetChatRoomPhotoOnChat(ByVal roomkey As String, ByVal img As System.Drawing.Image, ByVal path As String)
    Sub SetUserPhotoOnChat(ByVal userID As Integer, ByVal img As System.Drawing.Image)

    ''' <summary>
    ''' Callers that omit isEscape get False.
    ''' </summary>
    Sub CloseChat(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, Optional ByVal isEscape As Boolean = False)
    Sub WebBrowserSizeChanged(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    ''' <summary>
    ''' Callers that omit isFile get False.
    ''' </summary>
    Sub AlertNewMessage(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal msg As OM.Packet.protocol.client.Message, ByVal key As String, Optional ByVal isFile As Boolean = False)
    ''' <summary>
    ''' Unlike IChatTabs.IsActiveChatKey, this also takes the ChatMaster.
    ''' </summary>
    Function IsActiveChatKey(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Boolean
    ''' <summary>
    ''' Returns a String and takes no arguments, like the three other parameterless String functions
    ''' below.
    ''' </summary>
    Function GetCompactViewWebTabCSS() As String
    Function GetBubbleViewWebTabCSS() As String
    Sub ShowHistoryMenu(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub AutoCloseTimerElapsed(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub EditDetailScreen(ByVal oldKey As String, ByVal frm As OM.Plugin.Details)
    Function GetHorizontalScrollTabsJS() As String
    Function GetHorizontalScrollTabsCSS() As String
    ''' <summary>
    ''' Takes the same ChatMaster and ExtendsChatArgs pair as most other members.
    ''' </summary>
    Sub EndOrangeTimer(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub EndVoiceRequestTimer(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    ''' <summary>
    ''' Read-only Int16 extra height.
    ''' </summary>
    ReadOnly Property GroupChatAddUserMenuExtraHeight As Int16

End Interface
