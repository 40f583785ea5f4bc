' Implements the browser-hosted side of the chat tabs: each chat's content lives in a WebBrowser
' document and is changed by calling that page's JavaScript functions by name, passing the chat
' key and an HTML fragment. Opening a user chat or a chat room follows one path: look up or create
' the BrowserChat in BrowserChatCollection under the user or room key, find or create the
' ChatMaster form, link the two, and load settings. When the BrowserChat is new, a tab and the
' initial history are added, the IsLoaded flags are set, and messages queued on the form are
' drained. The drag helpers switch the receive panel and related controls of the active form on or
' off. Most methods catch and log their exceptions, and the Functions among them then return
' Nothing.
Imports OM.Packet.protocol.client
Imports System.Web
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.Common
Imports System.Xml.Linq
Imports TortaTro.OLH_API
Imports OM.Snip.Func

Partial Public Class BrowserChatTabs
    Implements IChatTabs


    ''' <summary>
    ''' Acts only in DEFAULTVIEW when a tab exists, and skips plugin tabs. isEnable is handed on to
    ''' the form's own DisableDragControls. When isEnable is False the receive panel is also
    ''' disabled, which EnableDragDrop later reverses.
    ''' </summary>
    Public Sub DisableActiveTabBrowserControls(ByVal isEnable As Boolean) Implements IChatTabs.DisableActiveTabBrowserControls
        Dim chatForm As ChatMaster
        Try
            If DEFAULTVIEW Then
                If Not ICHAT_TABS.IsTabExists Then
                    Exit Sub
                End If
                Dim activeChatKey As String = Modcommon.ICHAT_TABS.GetActiveChatKey()

                Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(activeChatKey)
                If xArg IsNot Nothing AndAlso Not xArg.IsPlugin Then
                    ' Keys containing "conference." are looked up as group chat forms; all other
                    ' keys are looked up as one-to-one chat forms. When no matching form exists,
                    ' nothing is changed.
                    If activeChatKey.Contains("conference.") Then
                        If ICHAT_TABS.IsGroupChatFormExsits(activeChatKey) Then
                            chatForm = ICHAT_TABS.GetGroupChatForm(activeChatKey)
                        End If
                        If chatForm IsNot Nothing Then
                            chatForm.DisableDragControls(xArg, isEnable)
                            If Not isEnable Then
                                chatForm.pnlReceive.Enabled = False
                            End If
                        End If
                    Else
                        If ICHAT_TABS.IsChatFormExsits(activeChatKey) Then
                            chatForm = ICHAT_TABS.GetChatForm(activeChatKey)
                        End If
                        If chatForm IsNot Nothing Then
                            chatForm.DisableDragControls(xArg, isEnable)
                            If Not isEnable Then
                                chatForm.pnlReceive.Enabled = False
                            End If
                        End If
                    End If

                End If

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does something only when the receive panel is currently disabled. It re-enables the panel
    ''' and clears the shared FILEDRAG_PATH, so a stale drag path cannot carry over once the
    ''' controls return.
    ''' </summary>
    Public Sub EnableDragDrop(ByVal chatkey As String) Implements IChatTabs.EnableDragDrop
        Try
            Dim chatForm As ChatMaster = GetActiveChatWindow(chatkey)
            If chatForm IsNot Nothing AndAlso Not chatForm.pnlReceive.Enabled Then
                chatForm.pnlReceive.Enabled = True
                FILEDRAG_PATH = String.Empty
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only runs when both xArg and its RDV exist. It calls detachwindow on the RDV's dialog.
    ''' </summary>
    Public Sub VideodlgShow(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.VideodlgShow
        Try
            If xArg IsNot Nothing AndAlso xArg.RDV IsNot Nothing Then
                xArg.RDV.dlgv.detachwindow()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The receive panel, the splitter and the send container all take the same isEnable value.
    ''' Outside DEFAULTVIEW, with CLOSE_INACTIVE_CHAT set, the auto-close timer is started on every
    ''' call, whatever isEnable is.
    ''' </summary>
    Public Sub DisableDragControls(ByVal chatForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal isEnable As Boolean) Implements IChatTabs.DisableDragControls
        Try
            chatForm.pnlReceive.Enabled = isEnable
            chatForm.SplitterEX1.Enabled = isEnable
            chatForm.pnlSendContainer.Enabled = isEnable
            If (Not DEFAULTVIEW) Then
                If (CLOSE_INACTIVE_CHAT) Then
                    chatForm.StartAutoCloseTimer(xArg)
                End If
            End If
        Catch ex As Exception
            LogData("DisableDragControls", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the host page: the tab strip with drag enter and leave handlers, the panel container
    ''' and the notification div. The markup sits in a CDATA section, so x.Value returns it as raw
    ''' text.
    ''' </summary>
    Public Function GetBrowserDocumentText() As String Implements IChatTabs.GetBrowserDocumentText
        Dim x As XElement = <html><![CDATA[ 
<ul id='chattabs' class='nav nav-tabs' ondragenter='javascript:dragenternavtab(event)'  ondragleave='javascript:dragleavenavtab(event)' >
</ul> 
<div class='nav-tabs-bg'></div>
<div id='chat-panels'>
</div>
<div id='user-notify' class='user-notify'></div>
]]></html>
        Dim b As String = x.Value
        Dim _html As String
        ' For IE_VERSION 10 or higher, the X-UA-Compatible "IE=edge" meta tag asks the WebBrowser
        ' control for its newest engine; for example, 9 gets plain html and body wrappers.
        If IE_VERSION >= 10 Then
            _html = String.Format("<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body>{0}</body></html>", b)
        Else
            _html = String.Format("<html><body>{0}</body></html>", b)
        End If
        Return _html
    End Function

    ''' <summary>
    ''' Builds the incoming call bar: three embedded images plus localized Accept and Decline
    ''' titles, each wired to voicevideoaccept or voicevideodecline in the page.
    ''' </summary>
    Private Function GetVoipNotificationHtml() As String
        Try
            Dim voice_call_accept_green_25 = HtmlHelper.EmbedImageToSourcePath(My.Resources.voice_call_accept_green_25, "voice_call_accept_green_25.png")
            Dim video_call_accept_green_25 = HtmlHelper.EmbedImageToSourcePath(My.Resources.video_call_accept_25_green, "video_call_accept_25_green.png")
            Dim voice_call_close_25 = HtmlHelper.EmbedImageToSourcePath(My.Resources.voice_call_close_25, "voice_call_close_25.png")
            Dim AcceptText As String = ChangeLanguageForText("Accept")
            Dim DeclineText As String = ChangeLanguageForText("Decline")
            ' The literal alternates CDATA sections with embedded expressions; .Value joins all
            ' the text in order, so the image sources and titles are spliced into one HTML string.
            Dim x As XElement = <html><![CDATA[
<div id="voip-notification">
	<div class="uphoto pull-left"><img class="photo middle" src=""></div>
	<div class="uname pull-left"><span class="name pull-left"></span><br/>
		<span class="call-status pull-left"></span></div>
	<div class="call-buttons pull-right">
		<img id='voice-accept' src="]]><%= voice_call_accept_green_25 %><![CDATA[" onclick="voicevideoaccept('voice');" title="]]><%= AcceptText %><![CDATA[" />
		<img id='video-accept' src="]]><%= video_call_accept_green_25 %><![CDATA[" onclick="voicevideoaccept('video');" title="]]><%= AcceptText %><![CDATA[" />
		<img src="]]><%= voice_call_close_25 %><![CDATA[" onclick='voicevideodecline();' title="]]><%= DeclineText %><![CDATA[" />
	</div>
</div>
]]></html>
            Return x.Value
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Sub AddChatTabButton(ByVal cMaster As ChatMaster, ByVal toU As OM.User.User, ByVal msg As OM.Packet.protocol.client.Message, Optional ByVal autoSend As Boolean = False, Optional ByVal Open As Boolean = False, Optional ByVal Notes As Boolean = False, Optional ByVal AlertOnStatus As Boolean = False, Optional ByVal isBlink As Boolean = False) Implements IChatTabs.AddChatTabButton
    End Sub

    ''' <summary>
    ''' Chat rooms and group chats get a group tab, and other chats get a user tab only when the
    ''' chat is not a plugin and has a ToUser. Group chats that are not rooms pass empty list
    ''' strings and a UserCount of 0.
    ''' </summary>
    Public Sub AddWebChatTab(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal isActive As Boolean) Implements IChatTabs.AddWebChatTab
        Try
            If xArg Is Nothing Then Exit Sub
            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                Dim ul As String = String.Empty
                Dim cUsers As String = String.Empty
                Dim UserCount As Short
                ' Read once and used twice, so the immediate build and the deferred build cannot
                ' both run, or both be skipped, for the same call.
                Dim IsMaxIsers As Boolean = frmMain.IsMaxUsers()
                If xArg.IsChatRoom AndAlso Not IsMaxIsers Then
                    GetGroupUsersHtml(cMaster, xArg, ul, cUsers, UserCount, False)
                End If
                ' The tab markup comes from GetChatTab and GetChatTopIcons. After the tab is
                ' added, the page is asked to resize the active group user list and the ack icon
                ' is shown.
                IBROWSER_WINDOW_VIEW.AddWebGroupChatTab(cMaster, xArg, CStr(GetChatTab(xArg)), ul, cUsers, UserCount, GetChatTopIcons(xArg), isActive)
                cMaster.webChat.Document.InvokeScript("resizeactivegchatuserlist")
                Modcommon.ICHAT_TABS.ShowAckIcon(cMaster, xArg)

                If xArg.IsChatRoom Then
                    If IsMaxIsers Then
                        ' When at the user limit, the list is built later: the task carries only
                        ' the room key, and DelayAddGroupUsers resolves it back to the chat.
                        ToDoIntervalTask.Add("DelayAddGroupUsersHtml", AddressOf DelayAddGroupUsers, 1, New String() {xArg.Key})
                    End If

                End If
            Else
                If Not xArg.IsPlugin Then
                    If xArg.ToUser IsNot Nothing Then
                        ' The user's status class is computed here and sent with the tab, so the
                        ' new tab shows presence straight away.
                        IBROWSER_WINDOW_VIEW.AddWebUserChatTab(cMaster, xArg, isActive, CStr(GetChatTab(xArg.ToUser)), GetChatTopIcons(xArg), CStr(BrowserHelper.GetUserStatusHtmlClass(xArg.ToUser, True)))
                        ICHAT_TABS.ShowAckIcon(cMaster, xArg)
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs from the interval task with the room key in args(0). It stops quietly if the chat args,
    ''' the form or the form's handle are gone.
    ''' </summary>
    Private Sub DelayAddGroupUsers(ByVal args() As String)
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg(args(0))
            If xArg Is Nothing Then Exit Sub
            Dim cForm As ChatMaster = Modcommon.ICHAT_TABS.GetChatForm(xArg.Key)
            If cForm Is Nothing OrElse cForm.IsDisposed Then Exit Sub
            ' BeginInvoke queues the work on the thread that owns the form, so the browser
            ' document is touched there and not on the task's thread.
            cForm.BeginInvoke(New MethodInvoker(Sub() DelayAddChatRoomUsers(cForm, xArg)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the room's user list HTML, then passes the key, the list and the users string to the
    ''' page's clearaddgroupuser function.
    ''' </summary>
    Private Sub DelayAddChatRoomUsers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
        Dim ul As String
        Dim cUsers As String
        Dim UserCount As Short
        Try
            GetGroupUsersHtml(cForm, xArg, ul, cUsers, UserCount, False)
            cForm.webChat.Document.InvokeScript("clearaddgroupuser", New String() {xArg.Key, ul, cUsers})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Like the other Append methods: if the browser is disposed it returns at once, and otherwise
    ''' it calls the named script with the chat key and the fragment to add.
    ''' </summary>
    Public Sub AppendHtml(ByVal cMaster As ChatMaster, ByVal key As String, ByVal msg As String) Implements IChatTabs.AppendHtml
        Try
            If cMaster.IsWebBrowserDisposed(True) = True Then Exit Sub
            cMaster.webChat.Document.InvokeScript("appendhtml", New String() {key, msg})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same guard as AppendHtml, but it targets the gallery view of the tab through
    ''' appendgalleryhtml.
    ''' </summary>
    Public Sub AppendGalleryHtml(ByVal cMaster As ChatMaster, ByVal key As String, ByVal msg As String) Implements IChatTabs.AppendGalleryHtml
        Try
            If cMaster.IsWebBrowserDisposed(True) = True Then Exit Sub
            cMaster.webChat.Document.InvokeScript("appendgalleryhtml", New String() {key, msg})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Same as AppendGalleryHtml, but it calls appendgalleryhtmlend with the same key and fragment.
    ''' </summary>
    Public Sub AppendGalleryHtmlEnd(ByVal cMaster As ChatMaster, ByVal key As String, ByVal msg As String) Implements IChatTabs.AppendGalleryHtmlEnd
        Try
            If cMaster.IsWebBrowserDisposed(True) = True Then Exit Sub
            cMaster.webChat.Document.InvokeScript("appendgalleryhtmlend", New String() {key, msg})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Public Sub ShowHidePhoto(ByVal cMaster As ChatMaster) Implements IChatTabs.ShowHidePhoto

    End Sub

    ''' <summary>
    ''' Uses xArg.Key, so a Nothing xArg ends in the catch and is logged.
    ''' </summary>
    Public Sub ClearBody(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.ClearBody
        Try
            If cMaster.IsWebBrowserDisposed(True) = True Then Exit Sub
            cMaster.webChat.Document.InvokeScript("clearbody", New String() {xArg.Key})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same as ClearBody, but it empties the gallery view through galleryclearbody.
    ''' </summary>
    Public Sub GalleryClearBody(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.GalleryClearBody
        Try
            If cMaster.IsWebBrowserDisposed(True) = True Then Exit Sub
            cMaster.webChat.Document.InvokeScript("galleryclearbody", New String() {xArg.Key})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the Append methods, this has no disposed check; any failure from the script call is
    ''' caught and logged.
    ''' </summary>
    Public Sub InsertTopLoadingImage(ByVal cMaster As ChatMaster, ByVal key As String, ByVal img As String) Implements IChatTabs.InsertTopLoadingImage
        Try
            cMaster.webChat.Document.InvokeScript("addloadimageinwebtab", New String() {key, img})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same as InsertTopLoadingImage in form: calls inserthtml with key and fragment, and any
    ''' failure is caught and logged.
    ''' </summary>
    Public Sub InsertHtml(ByVal cMaster As ChatMaster, ByVal key As String, ByVal msg As String) Implements IChatTabs.InsertHtml
        Try
            cMaster.webChat.Document.InvokeScript("inserthtml", New String() {key, msg})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same as InsertHtml, but it calls insertgalleryhtml.
    ''' </summary>
    Public Sub InsertGalleryHtml(ByVal cMaster As ChatMaster, ByVal key As String, ByVal msg As String) Implements IChatTabs.InsertGalleryHtml
        Try
            cMaster.webChat.Document.InvokeScript("insertgalleryhtml", New String() {key, msg})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' bValue is True only when the BrowserChat had to be created. IsAdded is True only when a new
    ''' frmChat was built. Together they decide whether a tab and its history must be added to a
    ''' form that already existed.
    ''' </summary>
    Public Function OpenChatWindow(ByVal U As LUser, Optional ByVal isOpen As Boolean = True, Optional ByVal isBlink As Boolean = False) As ChatMaster Implements IChatTabs.OpenChatWindow
        Try

            Dim bChat As BrowserChat = BrowserChatCollection.GetChat(U.Key)
            Dim bValue As Boolean
            If bChat Is Nothing Then
                bChat = New BrowserChat()
                bChat.Key = U.Key
                bChat.ExtendsArgs.ToUser = U
                bChat.ExtendsArgs.Key = U.Key
                bChat.ExtendsArgs.SendKey = U.JKey
                bChat.ExtendsArgs.MessageType = MessageType.chat
                BrowserChatCollection.Add(U.Key, bChat)
                bValue = True
            End If
            Dim cMaster As ChatMaster
            Dim IsAdded As Boolean
            ' If no form exists for the key, a frmChat is created and shown, and its handlers are
            ' wired to bChat.ExtendsArgs. Otherwise the existing form is reused and its active tab
            ' is scrolled to the bottom.
            If Not IBROWSER_WINDOW_VIEW.IsWebChatFormExsits(U.Key) Then
                cMaster = New frmChat(U, Nothing, False, isOpen, False, False, isBlink)
                frmMain.ShowDetailScreen(cMaster, "", "", True, isBlink)

                cMaster.AddControlsHandler(bChat.ExtendsArgs)
                frmUsers.ChangeUserSelection(U.Key, False)
                IsAdded = True
            Else
                cMaster = GetChatForm(U.Key)
                BrowserHelper.SetActiveTabScrollBottom(cMaster, cMaster.GetExtendsArg())
            End If
            bChat.ChatForm = cMaster
            bChat.LoadSettings()
            ' Example: no BrowserChat but a form already present gives bValue True and IsAdded
            ' False, so AddTab and LoadInitMessages run. With isBlink True they receive False, so
            ' the tab is not brought forward.
            If bValue Then
                If Not IsAdded Then
                    bChat.AddTab(Not isBlink)
                    bChat.LoadInitMessages(Not isBlink)
                End If
                If RECENT_TAB_SELECTED Then
                    If frmUsers.dgvFilterUsers.Visible = True Then
                        frmUsers.AddOpenChatwindowToRecentGrid(U.Key, False, False, False, True)
                        frmUsers.ChangeUserSelection(U.Key, False)
                    End If
                End If
                ' A chat opened without isOpen gets a taskbar title, and its window state is
                ' changed instead of being shown outright.
                If Not isOpen Then
                    BrowserHelper.AddTitleInTaskBar(U.Key)
                    cMaster.ChangeChatWindowState(bChat.ExtendsArgs, Nothing)
                End If

                ' Both IsLoaded flags are set before ProcessMessageFromQueue, so queued messages
                ' are drained only once the chat counts as loaded.
                bChat.ExtendsArgs.IsLoaded = True
                cMaster.ExtendsArgs.IsLoaded = True
                cMaster.ProcessMessageFromQueue(bChat.ExtendsArgs)
            Else
                ' For a BrowserChat that already existed, the chat panel is expanded in
                ' DEFAULTVIEW. The tab is activated unless blinking, and the send box gets focus.
                If DEFAULTVIEW Then
                    frmMain.ExpandChatPanel()
                End If
                If Not isBlink Then
                    SetActiveChatWindow(U.Key, False)
                End If
                If cMaster IsNot Nothing Then
                    cMaster.SetSendFocus(True)
                End If
            End If
            Return cMaster
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


#Region "OpenChatWindow"

    ''' <summary>
    ''' A variant of the overload above that carries a message. U of Nothing returns Nothing, and
    ''' any message forces blink mode. NewChat and DefaultMessage are set on every call, and the
    ''' form is shown through ShowDetailForm.
    ''' </summary>
    Public Function OpenChatWindow(ByVal U As LUser, ByVal msg As OM.Packet.protocol.client.Message, Optional ByVal isNewChat As Boolean = True, Optional ByVal isTryToChat As Boolean = False, Optional ByVal autoSend As Boolean = False, Optional ByVal Open As Boolean = False, Optional ByVal Notes As Boolean = False, Optional ByVal AlertOnStatus As Boolean = False, Optional ByVal isBlink As Boolean = False) As ChatMaster Implements IChatTabs.OpenChatWindow
        Try
            If U Is Nothing Then
                Return Nothing
            End If
            Dim bChat As BrowserChat = BrowserChatCollection.GetChat(U.Key)
            If bChat Is Nothing Then
                bChat = New BrowserChat()
                bChat.Key = U.Key
                bChat.ExtendsArgs.ToUser = U
                bChat.ExtendsArgs.Key = U.Key
                bChat.ExtendsArgs.SendKey = U.JKey
                bChat.ExtendsArgs.MessageType = MessageType.chat
                BrowserChatCollection.Add(U.Key, bChat)
                ' isNewChat is forced True for a new BrowserChat. Because the caller's default is
                ' also True, the tab-adding block runs unless the caller passes False.
                isNewChat = True
            End If
            If msg IsNot Nothing Then
                isBlink = True
            End If
            Dim cMaster As ChatMaster
            bChat.ExtendsArgs.NewChat = True
            bChat.ExtendsArgs.DefaultMessage = msg
            Dim IsAdded As Boolean
            If Not IBROWSER_WINDOW_VIEW.IsWebChatFormExsits(U.Key) Then
                cMaster = New frmChat(U, msg, autoSend, Open, Notes, AlertOnStatus, False)
                frmMain.ShowDetailForm(cMaster, isTryToChat, False)
                If RECENT_TAB_SELECTED Then
                    frmUsers.AddOpenChatwindowToRecentGrid(U.Key, False, False, False, True)
                End If
                frmUsers.ChangeUserSelection(U.Key, False)
                cMaster.AddControlsHandler(bChat.ExtendsArgs)
                IsAdded = True
                ' CHAT_POPUP is compared case-insensitively by upper-casing both sides; "always on
                ' top" in any case matches.
                If CHAT_POPUP.ToUpper = "Always on Top".ToUpper Then
                    cMaster.ChangeChatWindowState(bChat.ExtendsArgs, msg)
                End If
            Else
                cMaster = GetChatForm(U.Key)
                BrowserHelper.SetActiveTabScrollBottom(cMaster, cMaster.GetExtendsArg())
                If msg IsNot Nothing Then
                    If Not isBlink Then isBlink = True
                End If
            End If
            bChat.ChatForm = cMaster
            bChat.LoadSettings()
            If isNewChat Then
                If Not IsAdded Then
                    ' The active tab's scroll position is saved before AddTab and restored after
                    ' it, so adding a background tab does not move what the user is reading.
                    Dim scroll As Long = GetActiveTabScrollTop(cMaster)
                    bChat.AddTab(Not isBlink)
                    SetActiveTabScrollTop(cMaster, scroll)
                    bChat.LoadInitMessages(Not isBlink)

                    If AlertOnStatus Then
                        cMaster.AlertOnStatusMessage(bChat.ExtendsArgs)
                    End If

                    If isBlink Then
                        Dim IsCurrentUserSend As Boolean = False
                        ' A message whose From user id equals the logged-in client's UserId counts
                        ' as sent by this user. Such a message calls shownewmsgalert with the key
                        ' and "0" instead of changing the window state.
                        If (msg IsNot Nothing AndAlso (Not msg.From Is Nothing) AndAlso Modcommon.UserID(msg.From) = ExClient.Client().UserId) Then
                            IsCurrentUserSend = True
                        End If
                        BrowserHelper.AddTitleInTaskBar(U.Key)
                        If Not IsCurrentUserSend Then
                            cMaster.ChangeChatWindowState(bChat.ExtendsArgs, msg)
                        Else
                            cMaster.webChat.Document.InvokeScript("shownewmsgalert", New String() {U.Key, 0})
                        End If
                    End If
                End If
                bChat.ExtendsArgs.IsLoaded = True
                cMaster.ExtendsArgs.IsLoaded = True
                cMaster.ProcessMessageFromQueue(bChat.ExtendsArgs)
            End If
            Return cMaster
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


#End Region


    ''' <summary>
    ''' Same path for a room, keyed by GetRoomKey. LoadSettings runs after the tab setup here, and
    ''' every path that succeeds ends by applying GroupChatDisableSend.
    ''' </summary>
    Public Function OpenChatRoom(ByVal cRoom As OM.OMDB.DTO.ChatRoom, Optional ByVal msg As OM.Packet.protocol.client.Message = Nothing, Optional ByVal isBlinkWindow As Boolean = False, Optional ByVal isOpen As Boolean = False) As ChatMaster Implements IChatTabs.OpenChatRoom
        Try
            Dim bChat As BrowserChat = BrowserChatCollection.GetChat(cRoom.GetRoomKey)
            Dim chatForm As ChatMaster
            Dim bValue As Boolean
            Dim IsAdded As Boolean
            If bChat Is Nothing Then
                bChat = New BrowserChat()
                bChat.Key = cRoom.GetRoomKey
                bChat.ExtendsArgs.Key = cRoom.GetRoomKey
                bChat.ExtendsArgs.Name = cRoom.GetRoomName
                ' The send JID is the room key with the display name as resource, as in
                ' "roomkey/DisplayName".
                bChat.ExtendsArgs.SendKey = New OM.Packet.Jid(String.Format("{0}/{1}", cRoom.GetRoomKey, ExClient.Client().Displayname))
                bChat.ExtendsArgs.IsChatRoom = True
                bChat.ExtendsArgs.ChatRoomID = cRoom.ChatRoomID
                bChat.ExtendsArgs.ChatRoomTitle = cRoom.GetRoomName
                bChat.ExtendsArgs.IsRemoteServer = cRoom.IsRemoteServer
                bChat.ExtendsArgs.MessageType = MessageType.groupchat
                bChat.ExtendsArgs.Open = isOpen
                ' Example: the defaults (isOpen False, msg Nothing, isBlinkWindow False) still
                ' mark the room Open. A message or a blink request leaves Open as isOpen.
                If (Not isOpen AndAlso msg Is Nothing AndAlso Not isBlinkWindow) Then
                    bChat.ExtendsArgs.Open = True
                End If
                BrowserChatCollection.Add(cRoom.GetRoomKey, bChat)
                bValue = True
            End If
            bChat.ExtendsArgs.DefaultMessage = msg
            If Not IBROWSER_WINDOW_VIEW.IsWebGroupChatFormExsits(cRoom.GetRoomKey) Then
                chatForm = New frmChat(New OM.Packet.Jid(cRoom.GetRoomKey), cRoom.ChatRoomID, cRoom.GetRoomName, msg, isBlinkWindow, isOpen)
                If (msg Is Nothing AndAlso Not isBlinkWindow) Then
                    chatForm.ExtendsArgs.Open = True
                End If
                frmMain.ShowDetailScreen(chatForm, "", "", True, isBlinkWindow)
                frmUsers.ChangeUserSelection(cRoom.GetRoomKey, False)
                chatForm.AddControlsHandler(bChat.ExtendsArgs)
                If Modcommon.CHAT_POPUP.ToUpper = "Always on Top".ToUpper Then
                    chatForm.ChangeChatWindowState(bChat.ExtendsArgs, msg)
                End If
                IsAdded = True
            Else
                chatForm = GetChatForm(cRoom.GetRoomKey)
                BrowserHelper.SetActiveTabScrollBottom(chatForm, chatForm.GetExtendsArg())
                ' A message for an already open room forces blink mode. The following AddTab then
                ' stays in the background, and the recent grid update is skipped.
                If msg IsNot Nothing Then
                    If Not isBlinkWindow Then isBlinkWindow = True
                End If
            End If
            bChat.ChatForm = chatForm
            If bValue Then
                If Not IsAdded Then
                    Dim scroll As Long = GetActiveTabScrollTop(chatForm)
                    bChat.AddTab(Not isBlinkWindow)
                    SetActiveTabScrollTop(chatForm, scroll)
                    bChat.LoadInitMessages(Not isBlinkWindow)
                End If
                bChat.ExtendsArgs.IsLoaded = True
                chatForm.ExtendsArgs.IsLoaded = True
                chatForm.ProcessMessageFromQueue(bChat.ExtendsArgs)
            Else
                If DEFAULTVIEW Then
                    frmMain.ExpandChatPanel()
                End If
                SetActiveChatWindow(cRoom.GetRoomKey, False)
                chatForm.SetSendFocus(True)
            End If
            bChat.LoadSettings()
            ' Rooms enter the recent grid only when not blinking, with the Recent tab selected,
            ' and when not already listed there.
            If Not isBlinkWindow Then
                If RECENT_TAB_SELECTED AndAlso Not frmUsers.IsExistsInRecent(bChat.Key) Then
                    frmUsers.AddOpenChatwindowToRecentGrid(bChat.Key, False, True, False, True)
                End If
            End If
            Modcommon.ICHAT_TABS.GroupChatDisableSend(chatForm, bChat.ExtendsArgs)
            Return chatForm
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Forwards to ExecuteOpenGroupChat with needAddPresence True and isBlink False, in the same
    ''' fifth and sixth positions the next overload fills.
    ''' </summary>
    Public Function OpenGroupChat(ByVal roomK As OM.Packet.Jid, ByVal toUserKey As OM.Packet.Jid, Optional ByVal isActiveTab As Boolean = True, Optional ByVal isRecentTab As Boolean = False, Optional ByVal isOpen As Boolean = False, Optional ByVal isNewChat As Boolean = False, Optional ByVal tabName As String = "", Optional ByVal isPluginGroupChat As Boolean = False, Optional ByVal chatHeader As String = "", Optional ByVal pluginName As String = "", Optional ByVal inviteUsers As String = "") As ChatMaster Implements IChatTabs.OpenGroupChat
        Return ExecuteOpenGroupChat(roomK, toUserKey, isActiveTab, isRecentTab, True, False, isOpen, isNewChat, tabName, isPluginGroupChat, chatHeader, pluginName, "", inviteUsers)
    End Function

    ''' <summary>
    ''' Forwards with no target user, not a recent tab, not new, not a plugin, and empty strings for
    ''' the name fields.
    ''' </summary>
    Public Function OpenGroupChat(ByVal roomK As OM.Packet.Jid, Optional ByVal needAddPresence As Boolean = True, Optional ByVal isActiveTab As Boolean = True, Optional ByVal isBlink As Boolean = False, Optional isOpen As Boolean = False, Optional chatHeader As String = "") As ChatMaster Implements IChatTabs.OpenGroupChat
        Return ExecuteOpenGroupChat(roomK, Nothing, isActiveTab, False, needAddPresence, isBlink, isOpen, False, "", False, chatHeader, "", "", "")
    End Function

    ''' <summary>
    ''' Opens the room as the active tab with presence, then invites each listed user. The message
    ''' is sent only after every invitation. An empty array just sends the message, and a Nothing
    ''' array ends in the catch, which returns Nothing.
    ''' </summary>
    Public Function OpenGroupChat(ByVal roomK As OM.Packet.Jid, ByVal toUserKeys() As OM.Packet.Jid, ByVal msg As OM.Packet.protocol.client.Message) As ChatMaster Implements IChatTabs.OpenGroupChat
        Try
            Dim masterWin As ChatMaster = ExecuteOpenGroupChat(roomK, Nothing, True, False, True, False, False, False, "", False, "", "", "", "")
            Dim xArg As ExtendsChatArgs = GetExtendsArg(masterWin, roomK.Bare)
            For Each toU As OM.Packet.Jid In toUserKeys
                ExtendsGroupChat.InviteUser(masterWin, xArg, toU, False)
            Next
            ExClient.Client().Send(msg)
            Return masterWin
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
End Class
