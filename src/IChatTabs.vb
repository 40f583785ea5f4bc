''' <summary>
''' Declares what a chat tab host must provide: opening one-to-one chats, chat rooms, group chats
''' and plugin tabs, writing HTML into each chat's browser document, keeping group member lists and
''' voice or video state, scrolling, and tab appearance. Most members take a ChatMaster together
''' with its ExtendsChatArgs. Others take only a string chat key, and GetChatForm, GetGroupChatForm
''' and GetExtendsArg turn such a key back into those objects. The Open members return a ChatMaster,
''' so the caller can keep working with the chat that was opened or found.
''' </summary>
Public Interface IChatTabs
    Sub Init()

    ''' <summary>
    ''' Returns the document's text as one String, not an element tree.
    ''' </summary>
    Function GetBrowserDocumentText() As String

    ''' <summary>
    ''' All six trailing flags default to False, so a call that passes only the master, the user and
    ''' the message leaves every one of them off.
    ''' </summary>
    Sub AddChatTabButton(ByVal cMaster As ChatMaster, ByVal toU As OM.User.User, ByVal msg As OM.Packet.protocol.client.Message, Optional ByVal autoSend As Boolean = False, Optional ByVal Open As Boolean = False, Optional ByVal Notes As Boolean = False, Optional ByVal AlertOnStatus As Boolean = False, Optional ByVal isBlink As Boolean = False)
    ''' <summary>
    ''' Here isActive has no default, so every caller must say whether the new web tab becomes the
    ''' active one.
    ''' </summary>
    Sub AddWebChatTab(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal isActive As Boolean)
    ''' <summary>
    ''' The Get...JS and Get...CSS members return text as a String, and the caller chooses which
    ''' document receives it.
    ''' </summary>
    Function GetChatTabsJS() As String
    Function GetSplitPanelJS() As String
    Function GetTopLoadImageJS() As String
    Function GetChatTabsCSS() As String
    Function GetOverlayCSS() As String
    Sub DisableActiveTabBrowserControls(ByVal isEnable As Boolean)

    Sub VideodlgShow(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs)
    ''' <summary>
    ''' Each Append and Insert member takes HTML as a plain string for the chat named by key. Every
    ''' Gallery member mirrors a plain one, and AppendGalleryHtmlEnd adds a third gallery variant
    ''' with the same parameters.
    ''' </summary>
    Sub AppendGalleryHtml(ByVal cMaster As ChatMaster, ByVal key As String, ByVal msg As String)
    Sub AppendGalleryHtmlEnd(ByVal cMaster As ChatMaster, ByVal key As String, ByVal msg As String)
    Sub AppendHtml(ByVal cMaster As ChatMaster, ByVal key As String, ByVal msg As String)

    Sub InsertHtml(ByVal cMaster As ChatMaster, ByVal key As String, ByVal msg As String)
    Sub InsertGalleryHtml(ByVal cMaster As ChatMaster, ByVal key As String, ByVal msg As String)
    Sub ShowHidePhoto(ByVal cMaster As ChatMaster)

    Sub DisableDragControls(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal isEnable As Boolean)
    Sub ClearBody(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub GalleryClearBody(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs)
    ''' <summary>
    ''' These two take only a chat key, not the master and args pair. EnableDragOver also receives
    ''' the WinForms DragEventArgs of the drag in progress.
    ''' </summary>
    Sub EnableDragDrop(ByVal chatkey As String)
    Sub EnableDragOver(ByVal chatkey As String, ByVal e As System.Windows.Forms.DragEventArgs)
    Sub InsertTopLoadingImage(ByVal cMaster As ChatMaster, ByVal key As String, ByVal img As String)

    ''' <summary>
    ''' The overloads are told apart by their first parameter. AddNewTab(details, True, False) binds
    ''' here, because the other overload needs a frmMain first.
    ''' </summary>
    Sub AddNewTab(ByVal fDetail As OM.Plugin.Details, ByVal isTryToChat As Boolean, ByVal isBlink As Boolean)
    ''' <summary>
    ''' isBlink is optional here but required in the other overload.
    ''' </summary>
    Sub AddNewTab(ByVal fMain As frmMain, ByVal nTabPage As TabPage, ByVal fDetail As OM.Plugin.Details, Optional ByVal isBlink As Boolean = False)

    ''' <summary>
    ''' A call with only a user, OpenChatWindow(u), binds here with isOpen True. A call that also
    ''' passes a Message binds to the overload below.
    ''' </summary>
    Function OpenChatWindow(ByVal U As LUser, Optional ByVal isOpen As Boolean = True, Optional ByVal isBlink As Boolean = False) As ChatMaster
    ''' <summary>
    ''' The Message is required here. isNewChat defaults to True and every later flag defaults to
    ''' False.
    ''' </summary>
    Function OpenChatWindow(ByVal U As LUser, ByVal msg As OM.Packet.protocol.client.Message, Optional ByVal isNewChat As Boolean = True, Optional ByVal isTryToChat As Boolean = False, Optional ByVal autoSend As Boolean = False, Optional ByVal Open As Boolean = False, Optional ByVal Notes As Boolean = False, Optional ByVal AlertOnStatus As Boolean = False, Optional ByVal isBlink As Boolean = False) As ChatMaster
    ''' <summary>
    ''' Unlike the single-argument OpenChatWindow, isOpen defaults to False here, and msg may be
    ''' left as Nothing.
    ''' </summary>
    Function OpenChatRoom(ByVal cRoom As OM.OMDB.DTO.ChatRoom, Optional ByVal msg As OM.Packet.protocol.client.Message = Nothing, Optional ByVal isBlinkWindow As Boolean = False, Optional ByVal isOpen As Boolean = False) As ChatMaster
    ''' <summary>
    ''' The three OpenGroupChat overloads differ in their second parameter: a Jid, a Boolean or a
    ''' Jid array. A call with only the room Jid can bind only to the second overload, because the
    ''' first and third require a second argument.
    ''' </summary>
    Function OpenGroupChat(ByVal roomK As OM.Packet.Jid, ByVal toUserKey As OM.Packet.Jid, Optional ByVal isActiveTab As Boolean = True, Optional ByVal isRecentTab As Boolean = False, Optional ByVal isOpen As Boolean = False, Optional ByVal isNewChat As Boolean = False, Optional ByVal tabName As String = "", Optional ByVal isPluginGroupChat As Boolean = False, Optional ByVal chatHeader As String = "", Optional ByVal pluginName As String = "", Optional ByVal inviteUsers As String = "") As ChatMaster
    ''' <summary>
    ''' needAddPresence and isActiveTab default to True, and the remaining flags default to False.
    ''' </summary>
    Function OpenGroupChat(ByVal roomK As OM.Packet.Jid, Optional ByVal needAddPresence As Boolean = True, Optional ByVal isActiveTab As Boolean = True, Optional ByVal isBlink As Boolean = False, Optional ByVal isOpen As Boolean = False, Optional ByVal chatHeader As String = "") As ChatMaster
    ''' <summary>
    ''' Nothing is optional here: the caller gives every invitee key together with the message.
    ''' </summary>
    Function OpenGroupChat(ByVal roomK As OM.Packet.Jid, ByVal toUserKeys As OM.Packet.Jid(), ByVal msg As OM.Packet.protocol.client.Message) As ChatMaster

    Sub DisplayNewChatLog(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub ClearWebChat()
    Function GetGalleryFirstMessageDiv(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs) As HtmlElement
    Function GetFirstMessageDiv(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs) As HtmlElement
    ''' <summary>
    ''' The gallery and plain date header members share one signature, and isEearlierMessage
    ''' defaults to False in both.
    ''' </summary>
    Sub DisplayGalleryDateHeader(ByVal cMaster As ChatMaster, ByVal cKey As String, ByVal sentDate As DateTime, Optional ByVal isEearlierMessage As Boolean = False)
    Sub DisplayDateHeader(ByVal cMaster As ChatMaster, ByVal cKey As String, ByVal sentDate As DateTime, Optional ByVal isEearlierMessage As Boolean = False)
    ''' <summary>
    ''' Four existence checks by key, split between plain and web forms and between single and group
    ''' chats.
    ''' </summary>
    Function IsChatFormExsits(ByVal cKey As String) As Boolean
    Function IsWebChatFormExsits(ByVal cKey As String) As Boolean
    Function IsGroupChatFormExsits(ByVal cKey As String) As Boolean
    Function IsWebGroupChatFormExsits(ByVal cKey As String) As Boolean
    Function GetChatForm(ByVal cKey As String) As ChatMaster
    Function GetGroupChatForm(ByVal cKey As String) As ChatMaster
    ''' <summary>
    ''' GetExtendsArg has two forms, one scoped to a given ChatMaster and one that needs only the
    ''' key. VoipNotification.ShowVoipNotification uses the key-only form.
    ''' </summary>
    Function GetExtendsArg(ByVal cMaster As ChatMaster, ByVal cKey As String) As ExtendsChatArgs
    Function GetExtendsArg(ByVal cKey As String) As ExtendsChatArgs
    Sub RemoveFormFromCollection(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub ChatRoomUserStatusChange(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal u As OM.User.UserInfo)
    Sub InviteVideoforGC(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal toUserKey As OM.Packet.Jid)
    Sub ProcessPresence(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal pres As OM.Packet.protocol.client.Presence)
    Sub ProcessGroupChatUsers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal m As OM.Packet.protocol.client.Message)
    Sub ChangeGroupChatTitle(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    ''' <summary>
    ''' count arrives as an Integer, and the title comes back as a String.
    ''' </summary>
    Function CreateTitle(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal count As Integer) As String
    Sub DragDropfilePanel(ByVal st As Boolean, Optional ByVal activate As Boolean = False)
    Sub AddCallRequsers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)

    Sub GroupChatFormClosed(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub GroupChatDisableSend(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    ''' <summary>
    ''' The matching user is reported as an Integer index found by name.
    ''' </summary>
    Function FindGroupUserIndex(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal name As String) As Integer
    Function GetGroupUserCount(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Integer

    ''' <summary>
    ''' The control's width and height are passed as Int16, and a Point comes back.
    ''' </summary>
    Function GetChatToolLocation(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal ctlW As Int16, ByVal ctlH As Int16) As Point
    Sub ShowHistoryMenu(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub ShowAddUserMenu(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub AddChatRoomUsers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    ''' <summary>
    ''' role defaults to an empty string and rowIndex defaults to -1. RemoveUser uses the same -1
    ''' default for its index.
    ''' </summary>
    Sub AddChatRoomUser(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal U As LUser, Optional ByVal role As String = "", Optional ByVal rowIndex As Int32 = -1)
    Sub SetTotalMembers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub ChangeUserNameList(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    ''' <summary>
    ''' sendToServer defaults to True, so a caller must pass False explicitly for a change that
    ''' stays local.
    ''' </summary>
    Sub ChangeGroupChatNotification(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal val As Boolean, Optional ByVal sendToServer As Boolean = True)
    Sub ChangeNotificationImage(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub GroupChatExit(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub RemoveUser(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, Optional ByVal rindex As Int32 = -1)
    Function CheckChatIsEmpty(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Boolean
    Sub ChangeBGColor(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal clr As System.Drawing.Color)
    Sub UserJoinedVoiceChat(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal name As String)
    Sub UserJoinedVideoChat(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal name As String)
    Sub UserLeftVideochat(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal name As String)

    Sub UserLeftVoicechat(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal name As String)
    Sub RemoveVoiceChatIcon(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    ''' <summary>
    ''' The list of users may be left as Nothing.
    ''' </summary>
    Sub SendGroupChatUsers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, Optional ByVal groupChatUsers As List(Of OM.OMDB.DTO.GroupChatUser) = Nothing)
    Sub AddUserToGrid(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal displayName As String)
    Sub CloseChatRoomForm(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)

    Sub ChangeCurrentUserStatusInGroupChat()
    Sub ChangeChatTabStatus(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal u As OM.User.UserInfo)
    Sub ChangeNetworkIcon(ByVal cForm As ChatMaster, ByVal u As OM.User.UserInfo)

    ''' <summary>
    ''' arrange defaults to True and arrowclick to False.
    ''' </summary>
    Sub ChangeActiveTab(ByVal key As String, Optional ByVal arrange As Boolean = True, Optional ByVal arrowclick As Boolean = False)
    ''' <summary>
    ''' isFile defaults to False, so plain messages need not pass it.
    ''' </summary>
    Sub AlertNewMessage(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal msg As OM.Packet.protocol.client.Message, ByVal key As String, Optional ByVal isFile As Boolean = False)
    Function GetScrollJs() As String
    ''' <summary>
    ''' Scroll positions are Int64, while the two members below return Rectangles.
    ''' </summary>
    Function GetBodyScrollTop(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Int64
    Function GetBodyScrollBottom(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Int64

    Function GetBodyScrollRectangle(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Rectangle
    Function GetBodyClientRectangle(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Rectangle
    ''' <summary>
    ''' Takes a list of message IDs rather than a single chat, for all open chats together.
    ''' </summary>
    Sub UpdateUnreadMessageToAllChats(ByVal messageIDs As List(Of String))

    ''' <summary>
    ''' increaseHeight is an Int16 that defaults to 0.
    ''' </summary>
    Sub ScrollToElement(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal elem As HtmlElement, Optional ByVal increaseHeight As Int16 = 0)
    Sub ScrollToBottom(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub ScrollToTop(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)


    ''' <summary>
    ''' isEscape defaults to False.
    ''' </summary>
    Sub CloseChat(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, Optional ByVal isEscape As Boolean = False)
    Sub AddControlsHandler(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)


    Function IsActiveChatKey(ByVal xArg As ExtendsChatArgs) As Boolean
    Function GetActiveChatKey() As String
    Function IsTabExists() As Boolean


    ''' <summary>
    ''' A room photo is keyed by a string and comes with a path, while a user photo is keyed by an
    ''' Integer ID and has no path.
    ''' </summary>
    Sub SetChatRoomPhotoOnChat(ByVal roomkey As String, ByVal img As System.Drawing.Image, ByVal path As String)
    Sub SetUserPhotoOnChat(ByVal userID As Integer, ByVal img As System.Drawing.Image)

    Sub ChangeToInActiveTabColor(ByVal key As String)
    Sub SetTabColor(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub ChangeChatToolIcons()
    Sub ResetChatToolIcons()


    Sub ResetFont()
    Sub ResetUserObject()
    Sub DoggleSpellCheck()
    ''' <summary>
    ''' These three share UpdateRDType, but sound takes an Int16 value while remote desktop and
    ''' video take a String.
    ''' </summary>
    Sub UpdateSoundSettings(ByVal rdType As UpdateRDType, ByVal value As Int16)
    Sub UpdateRemoteDesktopSettings(ByVal rdType As UpdateRDType, ByVal value As String)
    Sub UpdateVideoSettings(ByVal rdType As UpdateRDType, ByVal value As String)
    Sub DragDropFilePanelTilesView(ByVal val As Boolean)

    Sub LoadSeparateChildForms()
    Sub LoadTabbedChildForms()
    Sub SetRecentOpenedChatUsers()
    ''' <summary>
    ''' Returns a Boolean outcome for the given chat key.
    ''' </summary>
    Function QuitChatWindow(ByVal chatKey As String) As Boolean
    Sub MoveToNextTab(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub ChangeTabTitleAndImage(ByVal chatKey As String, ByVal userName As String, ByVal imgPath As String)
    Sub UpdateAckIcon(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub ShowAckIcon(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    ''' <summary>
    ''' Takes the user together with the new Jid the chat key changes to.
    ''' </summary>
    Sub ChangeChatKey(ByVal u As LUser, ByVal newJKey As OM.Packet.Jid)
    ''' <summary>
    ''' chatkey defaults to an empty string, so it can be called with no argument.
    ''' </summary>
    Function GetActiveChatWindow(Optional ByVal chatkey As String = "") As ChatMaster
    Sub RemoveBrowserChatCollection(ByVal chatKey As String)
    Sub WebBrowserSizeChanged(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    ''' <summary>
    ''' HasElement and HasGalleryElement have no As clause, so each is declared as returning Object
    ''' and callers must convert the result.
    ''' </summary>
    Function HasElement(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal elementID As String)
    Function HasGalleryElement(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal elementID As String)
    ''' <summary>
    ''' The count and the index are both Int16.
    ''' </summary>
    Function GetDivCount(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Int16
    Function GetDivElementByIndex(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal indx As Int16) As HtmlElement


    Function GetDocumentBody(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As HtmlElement
    Function GetGalleryDocumentBody(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As HtmlElement

    Function GetCompactViewWebTabCSS() As String
    Function GetBubbleViewWebTabCSS() As String
    Sub ShowDetailForm(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub AutoCloseTimerElapsed(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)

    Function CheckBodyChat(ByVal cForm As ChatMaster, ByVal chatkey As String) As Boolean
    Sub CloseTab(ByVal key As String)
    Sub EditDetailScreen(ByVal oldKey As String, ByVal frm As OM.Plugin.Details)
    ''' <summary>
    ''' The tab page count comes back as an Int16.
    ''' </summary>
    Function GetTabPagesCount() As Int16

    Sub EndOrangeTimer(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    Sub EndVoiceRequestTimer(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
    ''' <summary>
    ''' Takes both the current key and newKey, along with the title and the plugin form.
    ''' </summary>
    Sub ChangePluginTabTitle(ByVal key As String, ByVal title As String, ByVal newKey As String, ByVal frm As OM.Plugin.Details)
    Function GetGroupChatUsers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As String()
    ''' <summary>
    ''' OpenPlugin returns nothing, while AddPlugin, for the same key and form, hands back a
    ''' BrowserChat.
    ''' </summary>
    Sub OpenPlugin(ByVal key As String, ByVal pluginFrm As OM.Plugin.Details, Optional ByVal isBlink As Boolean = False)
    Function AddPlugin(ByVal key As String, ByVal pluginFrm As OM.Plugin.Details) As BrowserChat
End Interface
