Imports OM.Common

' The IChatTabs members that BrowserChatTabs lacked: each runs the page's own script function
' (BrowserChatTabs.Script.vb) or hands on to the window view, like the members beside it.
Partial Public Class BrowserChatTabs

    ''' <summary>
    ''' Reads the active tab's key from the page's getactivechattabkey script. A missing form or a
    ''' disposed browser returns an empty string before the Document is touched. A script or
    ''' conversion error is logged and also ends in the empty string, so callers see only a key or
    ''' an empty string and never an exception.
    ''' </summary>
    Public Function GetActiveChatKey() As String Implements IChatTabs.GetActiveChatKey
        Try
            Dim cForm As ChatMaster = GetChatForm()
            If cForm Is Nothing OrElse cForm.IsWebBrowserDisposed(True) Then Return String.Empty
            ' A page without an engine (no Document) can't say: the tab the form sends to is the active one.
            If cForm.webChat.Document Is Nothing Then Return If(cForm._sendKey Is Nothing, String.Empty, cForm._sendKey.Bare)
            ' InvokeScript returns an Object, and CStr turns the script's return value into the
            ' key string.
            Return CStr(cForm.webChat.Document.InvokeScript("getactivechattabkey"))
        Catch ex As Exception
            LogData(ex)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Only tests that GetChatForm finds a chat form. The browser's state and whether any tab is
    ''' open in the page are not checked.
    ''' </summary>
    Public Function IsTabExists() As Boolean Implements IChatTabs.IsTabExists
        Return GetChatForm() IsNot Nothing
    End Function

    ''' <summary>
    ''' A null argument gives False without asking the window view. Otherwise the form found by the
    ''' argument's key is passed to the window view together with the argument.
    ''' </summary>
    Public Function IsActiveChatKey(ByVal xArg As ExtendsChatArgs) As Boolean Implements IChatTabs.IsActiveChatKey
        If xArg Is Nothing Then Return False
        Return IBROWSER_WINDOW_VIEW.IsActiveChatKey(GetChatForm(xArg.Key), xArg)
    End Function

    ''' <summary>
    ''' Switching goes through the page's activetab script, so the page selects the tab itself.
    ''' </summary>
    Public Sub ChangeActiveTab(ByVal key As String, Optional ByVal arrange As Boolean = True, Optional ByVal arrowclick As Boolean = False) Implements IChatTabs.ChangeActiveTab
        Try
            Dim cForm As ChatMaster = GetChatForm()
            If cForm Is Nothing OrElse cForm.IsWebBrowserDisposed(True) Then Exit Sub
            ' Without an engine the page's script can't call back (ActiveChatTab) for the tab it selects: called here.
            If cForm.webChat.Document Is Nothing Then cForm.ActiveChatTab(key) : Exit Sub
            cForm.webChat.Document.InvokeScript("activetab", New String() {key})
            ' The tabs are resized only after the switch and only when arrange is True, which is
            ' the default. Passing False leaves the tab strip's layout as it was.
            If arrange Then cForm.webChat.Document.InvokeScript("resizechattabs")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same page function as SetTabColor with 1 as the second value where SetTabColor
    ''' passes 0. The page tells the two calls apart by this flag. Errors are logged and not raised.
    ''' </summary>
    Public Sub ChangeToInActiveTabColor(ByVal key As String) Implements IChatTabs.ChangeToInActiveTabColor
        Try
            Dim cForm As ChatMaster = GetChatForm()
            If cForm Is Nothing OrElse cForm.IsWebBrowserDisposed(True) Then Exit Sub
            cForm.webChat.Document.InvokeScript("shownewmsgalert", New Object() {key, 1})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Works on the form passed in rather than the one GetChatForm finds, and uses the argument's
    ''' key to pick the tab.
    ''' </summary>
    Public Sub SetTabColor(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.SetTabColor
        Try
            If cForm.IsWebBrowserDisposed(True) Then Exit Sub
            cForm.webChat.Document.InvokeScript("shownewmsgalert", New Object() {xArg.Key, 0})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ChangeChatTabStatus(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal u As OM.User.UserInfo) Implements IChatTabs.ChangeChatTabStatus
        Try
            If cForm.IsWebBrowserDisposed(True) Then Exit Sub
            ' The status text comes from Modcommon.GetUserListStatus for the user. It is sent with
            ' the tab key to the page's changestatus, so the page shows whatever text that helper
            ' returns.
            cForm.webChat.Document.InvokeScript("changestatus", New String() {xArg.Key, Modcommon.GetUserListStatus(u)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The handler wiring stays in the form; this member only forwards to it.
    ''' </summary>
    Public Sub AddControlsHandler(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.AddControlsHandler
        cForm.AddControlsHandler(xArg)
    End Sub

    Public Sub AddUserToGrid(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal displayName As String) Implements IChatTabs.AddUserToGrid
        Throw New NotImplementedException()
    End Sub

    Public Sub AlertNewMessage(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal msg As OM.Packet.protocol.client.Message, ByVal key As String, Optional ByVal isFile As Boolean = False) Implements IChatTabs.AlertNewMessage
        IBROWSER_WINDOW_VIEW.AlertNewMessage(cForm, xArg, msg, key, isFile)
    End Sub

    Public Sub ChangeCurrentUserStatusInGroupChat() Implements IChatTabs.ChangeCurrentUserStatusInGroupChat
        IBROWSER_WINDOW_VIEW.ChangeCurrentUserStatusInGroupChat()
    End Sub

    ''' <summary>
    ''' Closing is done entirely by the window view, with isEscape passed through unchanged.
    ''' </summary>
    Public Sub CloseChat(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, Optional ByVal isEscape As Boolean = False) Implements IChatTabs.CloseChat
        IBROWSER_WINDOW_VIEW.CloseChat(cForm, xArg, isEscape)
    End Sub

    Public Sub CloseChatRoomForm(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.CloseChatRoomForm
        ' Goes through the same window-view CloseChat as CloseChat, with isEscape left at its
        ' default.
        IBROWSER_WINDOW_VIEW.CloseChat(cForm, xArg)
    End Sub

    Public Sub SetChatRoomPhotoOnChat(ByVal roomkey As String, ByVal img As System.Drawing.Image, ByVal path As String) Implements IChatTabs.SetChatRoomPhotoOnChat
        IBROWSER_WINDOW_VIEW.SetChatRoomPhotoOnChat(roomkey, img, path)
    End Sub

    Public Sub SetUserPhotoOnChat(ByVal userID As Integer, ByVal img As System.Drawing.Image) Implements IChatTabs.SetUserPhotoOnChat
        IBROWSER_WINDOW_VIEW.SetUserPhotoOnChat(userID, img)
    End Sub

    Public Sub UpdateUnreadMessageToAllChats(ByVal messageIDs As List(Of String)) Implements IChatTabs.UpdateUnreadMessageToAllChats
        IBROWSER_WINDOW_VIEW.UpdateUnreadMessageToAllChats(messageIDs)
    End Sub

    ''' <summary>
    ''' The page returns its member names joined by commas. For example, "Ann,Bob" becomes {"Ann",
    ''' "Bob"}. A null or empty result, a disposed browser, or any error gives an empty array. Split
    ''' does not trim, so "Ann, Bob" yields " Bob" with its leading space.
    ''' </summary>
    Public Function GetGroupChatUsers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As String() Implements IChatTabs.GetGroupChatUsers
        Try
            If cForm.IsWebBrowserDisposed(True) Then Return New String() {}
            Dim users As String = CStr(cForm.webChat.Document.InvokeScript("getgroupchatusers", New String() {xArg.Key}))
            If String.IsNullOrEmpty(users) Then Return New String() {}
            Return users.Split(","c)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return New String() {}
    End Function

    ''' <summary>The server asked for the members of an open group chat: "name||user key" entries, comma-joined, of the
    ''' given users, else the page's member list, else the members kept in the log database.</summary>
    Public Sub SendGroupChatUsers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, Optional ByVal groupChatUsers As List(Of OM.OMDB.DTO.GroupChatUser) = Nothing) Implements IChatTabs.SendGroupChatUsers
        Try
            If xArg Is Nothing Then Exit Sub
            ' The page's list is read here only to test whether it is empty. When no list was
            ' passed and the page has no members, the log database's list for the key is used. A
            ' list passed in by the caller is never replaced.
            If groupChatUsers Is Nothing AndAlso GetGroupChatUsers(cForm, xArg).Length = 0 Then groupChatUsers = OMLOGDB.GetGroupChatUsers(xArg.Key)
            ' Given or stored users contribute their display names. Otherwise the page is read
            ' again, so with no list from anywhere this yields an empty array.
            Dim names As IEnumerable(Of String) = If(groupChatUsers IsNot Nothing, groupChatUsers.Select(Function(g) g.DisplayName), GetGroupChatUsers(cForm, xArg))
            Dim entries As New List(Of String)
            For Each name As String In names
                ' Each name is resolved through the user collection by name. Names that no known
                ' user has are dropped silently.
                Dim u As OM.User.LUser = OM.User.UserCollection.GetUserByName(name)
                ' Each entry pairs the name with the user's bare key. For example, page names
                ' "Ann,Zed" with only Ann known give one entry, Ann followed by "||" and Ann's
                ' bare key.
                If u IsNot Nothing Then entries.Add(String.Format("{0}||{1}", name, u.JKey.Bare))
            Next
            ' Nothing is sent when no name resolved. With several entries they are joined by
            ' commas, and the chat key becomes the Jid the list is sent for.
            If entries.Count > 0 Then Actions.SendGroupChatUsersToServer(New OM.Packet.Jid(xArg.Key), String.Join(",", entries))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function GetBodyScrollTop(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Long Implements IChatTabs.GetBodyScrollTop
        ' The scroll top comes from BrowserHelper for the argument's tab key rather than from the
        ' document body.
        Return BrowserHelper.GetActiveTabScrollTop(cForm, xArg.Key)
    End Function

    Public Function GetBodyScrollBottom(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Long Implements IChatTabs.GetBodyScrollBottom
        Dim body As HtmlElement = GetDocumentBody(cForm, xArg)
        If body Is Nothing Then Return 0
        ' Distance from the view's lower edge to the end of the content. For example, a scroll
        ' height of 1000, a scroll top of 600 and a client height of 300 give 100. It reaches 0 at
        ' the bottom. A missing body also gives 0, which reads the same as being at the bottom.
        Return body.ScrollRectangle.Height - body.ScrollTop - body.ClientRectangle.Height
    End Function

    Public Function GetBodyScrollRectangle(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Rectangle Implements IChatTabs.GetBodyScrollRectangle
        Dim body As HtmlElement = GetDocumentBody(cForm, xArg)
        ' A missing body gives Rectangle.Empty rather than Nothing, so callers can read the size
        ' without a null check.
        If body Is Nothing Then Return Rectangle.Empty
        Return body.ScrollRectangle
    End Function

    Public Function GetBodyClientRectangle(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Rectangle Implements IChatTabs.GetBodyClientRectangle
        Dim body As HtmlElement = GetDocumentBody(cForm, xArg)
        If body Is Nothing Then Return Rectangle.Empty
        Return body.ClientRectangle
    End Function

    Public Sub ScrollToBottom(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.ScrollToBottom
        Try
            If cForm.IsWebBrowserDisposed(True) Then Exit Sub
            ' The page identifies a tab's chat body by the id "cb_" followed by the key, the same
            ' prefix the scroll script strips off.
            cForm.webChat.Document.InvokeScript("scrolltobottombody", New String() {String.Format("cb_{0}", xArg.Key)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ScrollToTop(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.ScrollToTop
        Try
            If cForm.IsWebBrowserDisposed(True) Then Exit Sub
            ' Uses the same cb_ id form as ScrollToBottom but calls the page's scrolltotop.
            cForm.webChat.Document.InvokeScript("scrolltotop", New String() {String.Format("cb_{0}", xArg.Key)})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ScrollToElement(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal elem As HtmlElement, Optional ByVal increaseHeight As Short = 0) Implements IChatTabs.ScrollToElement
        Try
            ' The page finds the element again by its Id. A null element does nothing, and the tab
            ' key tells the script which body to scroll.
            If cForm.IsWebBrowserDisposed(True) OrElse elem Is Nothing Then Exit Sub
            cForm.webChat.Document.InvokeScript("smoothscrolltoelement", New String() {elem.Id, xArg.Key})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>setScrollListener() makes each chat body (cb_key) report its scrolls: the program keeps the scroll top
    ''' and, at the top, loads earlier messages; the top loading image goes once the view leaves the top. While a found
    ''' message is shown (disable_scroll until instantenablescroll) scrolls are not reported. onscrollwindow() reports
    ''' the active tab's body; checkscrollwindowatbottom(key) gives "y" at the bottom, else "n".</summary>
    Public Function GetScrollJs() As String Implements IChatTabs.GetScrollJs
        ' setScrollListener hooks only the cb_ bodies that exist when it runs, so bodies added
        ' later report nothing until it is called again. Its handler strips the three-character
        ' "cb_" prefix to get the key. resetscroll clears the disabled flag and refits the body's
        ' overflow. checkscrollwindowatbottom allows 10 px: 1000 − 685 − 300 = 15 gives 'n', while
        ' 1000 − 692 − 300 = 8 gives 'y'. A missing body counts as at the bottom.
        Dim r = <js><![CDATA[
var SCROLLDISABLED = false;
function disable_scroll() {
  SCROLLDISABLED = true;
}
function instantenablescroll() {
  SCROLLDISABLED = false;
}
function resetscroll(key) {
  SCROLLDISABLED = false;
  setoverflowchatpanel(document.getElementById('cb_' + key));
}
function onchatbodyscroll(key) {
  var chatbody = document.getElementById('cb_' + key);
  if (!chatbody || SCROLLDISABLED) return;
  if (chatbody.scrollTop > 0) hidetoploadimage(key);
  window.external.OnSetScrollTop(key);
  window.external.OnWebTabScroll(key);
}
function setScrollListener() {
  var bodies = getElementsByClassName(document, 'panel-body');
  for (var i = 0; i < bodies.length; i++) {
    if (bodies[i].id.indexOf('cb_') == 0) {
      bodies[i].onscroll = function () { onchatbodyscroll(this.id.substring(3)); };
    }
  }
}
function onscrollwindow() {
  var key = getactivechattabkey();
  if (key) onchatbodyscroll(key);
}
function checkscrollwindowatbottom(key) {
  var chatbody = document.getElementById('cb_' + key);
  if (!chatbody) return 'y';
  return chatbody.scrollHeight - chatbody.scrollTop - chatbody.clientHeight > 10 ? 'n' : 'y';
}
]]></js>
        ' The Value of the js literal is the CDATA text alone, so the page receives the script
        ' without the enclosing tags.
        Return r.Value
    End Function

    ''' <summary>splitterinit(splitter, first, second, min1, min2, onmove, orientation, mode): dragging the splitter
    ''' moves the border between the two panes ('vertical': heights); mode 'fixed' sizes them in pixels, else in
    ''' percent of their parent. The gallery's splitter (ginfo-splitter_key) is set up on its first press
    ''' (veetsplitterMouseDown) if its tab did not set it up yet.</summary>
    Public Function GetSplitPanelJS() As String Implements IChatTabs.GetSplitPanelJS
        ' splitterinit treats a zero or missing minimum as 40 px. Sizes and the parent's size are
        ' taken at the press. A move that would push either pane below its minimum is ignored. In
        ' percent mode, a parent of 500 with panes of 200 and 300 dragged by 50 gives 50% and 50%.
        ' Mouseup clears both document handlers, replacing any the page had set.
        ' veetsplitterMouseDown compares onmousedown before and after setsplitterinitialize. If
        ' the handler changed, it runs the new one with the same event, so the first press already
        ' drags.
        Dim r = <js><![CDATA[
function splitterinit(splitter, first, second, min1, min2, onmove, orientation, mode) {
  if (!splitter || !first || !second) return;
  var vertical = orientation == 'vertical';
  min1 = min1 || 40; min2 = min2 || 40;
  splitter.onmousedown = function (e) {
    e = e || window.event;
    var start = vertical ? e.clientY : e.clientX;
    var s1 = vertical ? first.offsetHeight : first.offsetWidth;
    var s2 = vertical ? second.offsetHeight : second.offsetWidth;
    var whole = vertical ? first.parentNode.offsetHeight : first.parentNode.offsetWidth;
    document.onmousemove = function (ev) {
      ev = ev || window.event;
      var d = (vertical ? ev.clientY : ev.clientX) - start;
      if (s1 + d < min1 || s2 - d < min2) return false;
      var a = mode == 'fixed' ? (s1 + d) + 'px' : (100 * (s1 + d) / whole) + '%';
      var b = mode == 'fixed' ? (s2 - d) + 'px' : (100 * (s2 - d) / whole) + '%';
      if (vertical) { first.style.height = a; second.style.height = b; } else { first.style.width = a; second.style.width = b; }
      if (onmove) onmove(s1 + d, s2 - d);
      return false;
    };
    document.onmouseup = function () { document.onmousemove = null; document.onmouseup = null; };
    return false;
  };
}
function veetsplitterMouseDown(e) {
  e = e || window.event;
  var splitter = e.target || e.srcElement;
  var handler = splitter.onmousedown;
  setsplitterinitialize(splitter.id.replace('ginfo-splitter_', ''));
  if (splitter.onmousedown != handler) return splitter.onmousedown(e);
}
]]></js>
        ' As with the scroll script, only the script text inside the literal is returned.
        Return r.Value
    End Function

    ''' <summary>The loaders of earlier messages: a "previous messages" link (prevmsg_ id in the tab's messages, gprevmsg_
    ''' in its gallery, or in the View Log page when there is no key) shows its loading image instead of its dots while
    ''' they load and hides when done; without a link the tab's top loading image (topload) shows at the top.</summary>
    Public Function GetTopLoadImageJS() As String Implements IChatTabs.GetTopLoadImageJS
        ' showtoploadimage moves the image to be its parent's first child before showing it, so it
        ' always appears above the messages. clickprevmsg loads earlier messages by clicking the
        ' link's dots span, and does nothing when there is no link or no span. hideprevmsgloader
        ' hides both the link and, for a keyed tab, the top image, whichever one showprevmsgloader
        ' showed. The gallery functions do the same work on the gallery's elements, without a
        ' top-image fallback.
        Dim r = <js><![CDATA[
function showtoploadimage(key) {
  var img = getelementbyquery(key, 'topload');
  if (!img) return;
  img.parentNode.insertBefore(img, img.parentNode.firstChild);
  img.style.display = '';
}
function hidetoploadimage(key) {
  var img = getelementbyquery(key, 'topload');
  if (img) img.style.display = 'none';
}
function getprevmsglink(key, id, isgallery) {
  if (!key) return document.getElementById(id);
  return isgallery ? getgalleryelementbyquery(key, id) : getelementbyquery(key, id);
}
function showprevmsglink(link, isloading) {
  if (!link) return;
  link.style.display = 'block';
  var img = link.getElementsByTagName('img')[0];
  var dots = link.getElementsByTagName('span')[0];
  if (img) img.style.display = isloading ? 'inline' : 'none';
  if (dots) dots.style.display = isloading ? 'none' : 'inline';
}
function hideprevmsglink(link) {
  if (link) link.style.display = 'none';
}
function showprevmsg(key, id) {
  showprevmsglink(getprevmsglink(key, id, false), false);
}
function clickprevmsg(key, id) {
  var link = getprevmsglink(key, id, false);
  var dots = link ? link.getElementsByTagName('span')[0] : null;
  if (dots) dots.click();
}
function showprevmsgloader(key, id) {
  var link = getprevmsglink(key, id, false);
  if (link) showprevmsglink(link, true);
  else if (key) showtoploadimage(key);
}
function hideprevmsgloader(key, id) {
  hideprevmsglink(getprevmsglink(key, id, false));
  if (key) hidetoploadimage(key);
}
function showgalleryprevmsg(key, id) {
  showprevmsglink(getprevmsglink(key, id, true), false);
}
function showgalleryprevmsgloader(key, id) {
  showprevmsglink(getprevmsglink(key, id, true), true);
}
function hidegalleryprevmsgloader(key, id) {
  hideprevmsglink(getprevmsglink(key, id, true));
}
]]></js>
        Return r.Value
    End Function

End Class
