' The tabbed chat window view (all chats as tabs of one window), the view that DEFAULTVIEW picks;
' IBrowserWindowView's other view is BrowserPopupWindowView. The one window is the first of Util.ChatForms;
' each chat is a BrowserChat of BrowserChatCollection with a tab (addtab) and a body (addbodycontainer).
Imports OM.Common
Imports OM.User

Public Class BrowserTabbedWindowView
    Implements IBrowserWindowView

    ' The members that are the same in both views are the popup view's.
    Private ReadOnly _popupView As New BrowserPopupWindowView()

    ''' <summary>The one window that holds the tabs, or Nothing when none is open.</summary>
    Private Function TabbedForm() As ChatMaster
        Try
            ' Walks Util.ChatForms in key order and returns the first entry that is set and not
            ' disposed, so a disposed window left in the collection is skipped. Any exception
            ' while enumerating is logged and counts as no window.
            For Each key As String In Util.ChatForms.Keys
                Dim f As ChatMaster = Util.ChatForms(key)
                If f IsNot Nothing AndAlso Not f.IsDisposed Then Return f
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>The popup body without its popup classes, so the header sits under the tab bar.</summary>
    Private Shared Function TabBody(ByVal popupBody As Object) As String
        ' Each class name is removed together with its leading space, so class="chat-pane
        ' chat-pane-popup" becomes class="chat-pane". The matches are case sensitive, and other
        ' class names are left as they are.
        Return CStr(popupBody).Replace(" chat-pane-popup", "").Replace(" name-panel-popup", "")
    End Function

    Public Function IsChatFormExsits(ByVal cKey As String) As Boolean Implements IBrowserWindowView.IsChatFormExsits
        ' Both conditions must hold. A key with no live window gives False, and so does a live
        ' window without that key.
        Return BrowserChatCollection.CheckChatExists(cKey) AndAlso TabbedForm() IsNot Nothing
    End Function

    Public Function IsWebChatFormExsits(ByVal cKey As String) As Boolean Implements IBrowserWindowView.IsWebChatFormExsits
        ' The key is never read. Any live tabbed window answers True, because every chat would be
        ' a tab of that one window.
        Return TabbedForm() IsNot Nothing
    End Function

    Public Function IsGroupChatFormExsits(ByVal cKey As String) As Boolean Implements IBrowserWindowView.IsGroupChatFormExsits
        ' The group variants defer to the one-to-one checks, since every kind of chat is a tab of
        ' the same window.
        Return IsChatFormExsits(cKey)
    End Function

    Public Function IsWebGroupChatFormExsits(ByVal cKey As String) As Boolean Implements IBrowserWindowView.IsWebGroupChatFormExsits
        Return IsWebChatFormExsits(cKey)
    End Function

    Public Function GetChatForm(ByVal cKey As String) As ChatMaster Implements IBrowserWindowView.GetChatForm
        ' Every key in the collection maps to the same window, so the result is either that window
        ' or Nothing. The photo setters below find their window through this method.
        If Not BrowserChatCollection.CheckChatExists(cKey) Then Return Nothing
        Return TabbedForm()
    End Function

    Public Function GetGroupChatForm(ByVal cKey As String) As ChatMaster Implements IBrowserWindowView.GetGroupChatForm
        Return GetChatForm(cKey)
    End Function

    ''' <summary>The chat leaves the collection; the window leaves Util.ChatForms with the last tab.</summary>
    Public Sub RemoveFormFromCollection(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IBrowserWindowView.RemoveFormFromCollection
        Try
            BrowserChatCollection.Remove(xArg.Key)
            ' The count is read after the removal, so the window is dropped only once closing the
            ' last tab has brought it to 0.
            If BrowserChatCollection.GetChatsCount = 0 Then
                ' The keys are copied to a list first, so entries can be removed from
                ' Util.ChatForms while looping. Every key that maps to this window is removed, not
                ' just the first.
                For Each key As String In Util.ChatForms.Keys.Cast(Of String).ToList()
                    If Util.ChatForms(key) Is cMaster Then Util.ChatForms.Remove(key)
                Next
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub ClearWebChat() Implements IBrowserWindowView.ClearWebChat
        Try
            ' The chat records are cleared before the windows close. An exception in the first
            ' step skips the second, and either failure is only logged.
            BrowserChatCollection.ClearAll()
            BrowserHelper.CloseAllChatForms()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub AddWebUserChatTab(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal isActive As Boolean, ByVal tabhtml As String, ByVal chattopicons As String, ByVal UserStatusHtmlClass As String) Implements IBrowserWindowView.AddWebUserChatTab
        Try
            ' Without a loaded document there is nowhere to inject the tab. In that case an active
            ' chat is only brought forward through ActiveChatTab, and no tab or body is built.
            If cMaster.webChat.Document Is Nothing Then
                If isActive Then cMaster.ActiveChatTab(xArg)
                Exit Sub
            End If
            ' addtab receives the key, the tab markup and the active flag as a bit from Func.CBit.
            ' The body is then added under the same key, so the script pairs tab and body by key.
            cMaster.webChat.Document.InvokeScript("addtab", {xArg.Key, tabhtml, Func.CBit(isActive)})
            ' The popup view's one-to-one body is reused. TabBody strips its popup classes so the
            ' body lays out under the tab bar.
            Dim body As String = TabBody(New BrowserPopupWindowView().GetChatBody(xArg, xArg.ToUser, isActive, chattopicons, UserStatusHtmlClass))
            cMaster.webChat.Document.InvokeScript("addbodycontainer", {xArg.Key, body})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub AddWebGroupChatTab(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal tabhtml As String, ByVal vUsersHtml As String, ByVal hUsersHtml As String, ByVal usersCount As Integer, ByVal chattopiconshtml As String, ByVal isActive As Boolean) Implements IBrowserWindowView.AddWebGroupChatTab
        Try
            If cMaster.webChat.Document Is Nothing Then
                If isActive Then cMaster.ActiveChatTab(xArg)
                Exit Sub
            End If
            Dim popup As New BrowserPopupWindowView()
            Dim body As String
            ' Chat rooms get the room body, with the vertical and horizontal user lists and the
            ' user count. Other group chats get the plain group body. Both kinds pass through
            ' TabBody.
            If xArg.IsChatRoom Then
                body = TabBody(popup.GetChatRoomBody(cMaster, xArg, isActive, vUsersHtml, hUsersHtml, usersCount, chattopiconshtml))
            Else
                body = TabBody(popup.GetGroupChatBody(xArg, isActive, chattopiconshtml))
            End If
            ' Unlike the user tab, the body is built before addtab is called. If building the body
            ' throws, no tab is added to the page.
            cMaster.webChat.Document.InvokeScript("addtab", {xArg.Key, tabhtml, Func.CBit(isActive)})
            cMaster.webChat.Document.InvokeScript("addbodycontainer", {xArg.Key, body})
            ' Only chat rooms get showadduser, which passes xArg.ShowManage as a bit.
            If xArg.IsChatRoom Then cMaster.webChat.Document.InvokeScript("showadduser", {xArg.Key, Func.CBit(xArg.ShowManage)})
            ' This runs only after the tab and body are in the document.
            cMaster.ClearShortCutCommandUsers(xArg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub ChangeCurrentUserStatusInGroupChat() Implements IBrowserWindowView.ChangeCurrentUserStatusInGroupChat
        Try
            Dim f As ChatMaster = TabbedForm()
            ' With no window or no loaded document there is nothing to update.
            If f Is Nothing OrElse f.webChat.Document Is Nothing Then Exit Sub
            Dim u As LUser = UserCollection.GetUser(ExClient.Client().UserId)
            Dim imgPath As String = String.Empty
            Dim alert As String = String.Empty
            ' The image path and alert text are filled through the two strings passed in. They are
            ' computed once for the current user and sent to every matching tab. They stay empty
            ' if the helper sets nothing.
            BrowserHelper.GetGroupUserStatusImagePath(u, imgPath, alert)
            For Each key As String In BrowserChatCollection.GetChatKesys()
                Dim xArg As ExtendsChatArgs = BrowserChatCollection.GetExtendsChatArg(key)
                ' One-to-one chats are skipped, and so are keys whose chat args are no longer
                ' found.
                If xArg IsNot Nothing AndAlso (xArg.IsGroupChat OrElse xArg.IsChatRoom) Then
                    f.webChat.Document.InvokeScript("changeuserstatusingroup", {key, u.Name, alert, imgPath, "D"})
                End If
            Next
        Catch ex As Exception
            Func.LogData("ChangeStatus", ex)
        End Try
    End Sub

    Public Sub UpdateUnreadMessageToAllChats(ByVal messageIDs As List(Of String)) Implements IBrowserWindowView.UpdateUnreadMessageToAllChats
        Try
            Dim f As ChatMaster = TabbedForm()
            If f Is Nothing Then Exit Sub
            For Each key As String In BrowserChatCollection.GetChatKesys()
                Dim xArg As ExtendsChatArgs = BrowserChatCollection.GetExtendsChatArg(key)
                ' Every chat in the collection gets the same list of message IDs, whatever its
                ' kind.
                If xArg IsNot Nothing Then f.UpdateUnreadMessage(xArg, messageIDs)
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub SetChatRoomPhotoOnChat(ByVal roomkey As String, ByVal img As System.Drawing.Image, ByVal path As String) Implements IBrowserWindowView.SetChatRoomPhotoOnChat
        Try
            Dim f As ChatMaster = GetChatForm(roomkey)
            If f Is Nothing OrElse f.webChat.Document Is Nothing Then Exit Sub
            Dim src As String
            If img Is Nothing OrElse String.IsNullOrEmpty(path) OrElse Not IO.File.Exists(path) Then
                src = HtmlHelper.EmbedImageToSourcePath(My.Resources.c_hash, "c_hash.png")
            Else
                src = New Uri(path).AbsoluteUri
            End If
            f.webChat.Document.InvokeScript("changephoto", {roomkey, src})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub SetUserPhotoOnChat(ByVal userID As Integer, ByVal img As System.Drawing.Image) Implements IBrowserWindowView.SetUserPhotoOnChat
        Try
            Dim u As LUser = UserCollection.GetUser(userID)
            If u Is Nothing OrElse img Is Nothing Then Exit Sub
            ' The user's key is their chat key. A user without an open tab gets Nothing here and
            ' no update.
            Dim f As ChatMaster = GetChatForm(u.Key)
            If f Is Nothing OrElse f.webChat.Document Is Nothing Then Exit Sub
            ' A new file name per change, since EmbedImageToSourcePath writes a name only once.
            Dim src As String = HtmlHelper.EmbedImageToSourcePath(img, String.Format("tabphoto_{0}_{1}.png", userID, Now.Ticks))
            f.webChat.Document.InvokeScript("changephoto", {u.Key, src})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>Only the tab closes (ChatMaster.CloseWebChat); the window goes with the last tab.</summary>
    Public Sub CloseChat(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, Optional ByVal isEscape As Boolean = False) Implements IBrowserWindowView.CloseChat
        Try
            ' Without a window or chat args this does nothing. Otherwise isEscape is passed
            ' through to the window unchanged.
            If cForm Is Nothing OrElse xArg Is Nothing Then Exit Sub
            cForm.CloseWebChat(xArg.Key, isEscape)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub WebBrowserSizeChanged(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IBrowserWindowView.WebBrowserSizeChanged
        Try
            If cForm Is Nothing OrElse cForm.webChat.Document Is Nothing Then Exit Sub
            ' All tabs are resized on every size change. The group user list is resized only when
            ' a chat is given, and only for that chat's key.
            cForm.webChat.Document.InvokeScript("resizechattabs")
            If xArg IsNot Nothing Then cForm.webChat.Document.InvokeScript("resizegchatuserlist", {xArg.Key})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>A message for a tab that is not in front marks that tab (and its hidden-tab entry).</summary>
    Public Sub AlertNewMessage(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal msg As OM.Packet.protocol.client.Message, ByVal key As String, Optional ByVal isFile As Boolean = False) Implements IBrowserWindowView.AlertNewMessage
        Try
            ' The tab in front is left unmarked. For any other tab the flag is set before the
            ' document check, so the unread state is kept even when the page is not loaded.
            If cForm Is Nothing OrElse xArg Is Nothing OrElse IsActiveChatKey(cForm, xArg) Then Exit Sub
            xArg.NewMessageExists = True
            If cForm.webChat.Document Is Nothing Then Exit Sub
            ' Both the tab and its entry in the hidden-tab list get the alert with a count of 1.
            cForm.webChat.Document.InvokeScript("shownewmsgalert", New Object() {key, 1})
            cForm.webChat.Document.InvokeScript("shownewmsgalerttohiddentab", New Object() {key, 1})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Function IsActiveChatKey(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Boolean Implements IBrowserWindowView.IsActiveChatKey
        Try
            If cForm Is Nothing OrElse xArg Is Nothing OrElse cForm.webChat.Document Is Nothing Then Return False
            ' The script returns the key of the tab in front, and String.Equals compares it to the
            ' chat's key case-sensitively. An exception from the script is logged and counts as
            ' not active.
            Return String.Equals(CStr(cForm.webChat.Document.InvokeScript("getactivechattabkey")), xArg.Key)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return False
    End Function

    Public Function GetCompactViewWebTabCSS() As String Implements IBrowserWindowView.GetCompactViewWebTabCSS
        ' The compact view pins the fixed element 20px from the right and raises it. The bubble
        ' view below keeps the same z-index without the right offset.
        Return ".chat-pane .fixed{" & vbLf & "right:20px;" & vbLf & "z-index:1000;" & vbLf & "}"
    End Function

    Public Function GetBubbleViewWebTabCSS() As String Implements IBrowserWindowView.GetBubbleViewWebTabCSS
        Return ".chat-pane .fixed{" & vbLf & "z-index:1000;" & vbLf & "}"
    End Function

    Public Sub ShowHistoryMenu(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IBrowserWindowView.ShowHistoryMenu
        ' History menus work the same as in the popup view, so the call goes to the held popup
        ' view.
        _popupView.ShowHistoryMenu(cForm, xArg)
    End Sub

    Public Sub AutoCloseTimerElapsed(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IBrowserWindowView.AutoCloseTimerElapsed
        Try
            If xArg Is Nothing Then Exit Sub
            ' With auto-close turned off, the timer is stopped so it does not keep ticking for
            ' this chat.
            If Not CLOSE_INACTIVE_CHAT Then
                cForm.StopAutoCloseTimer(xArg)
                Exit Sub
            End If
            ' Each tick adds one. For example, with a limit of 3, the third tick reaches 3 and
            ' ends the timer.
            xArg.ChatCloseInterval = xArg.ChatCloseInterval + 1
            If xArg.ChatCloseInterval >= CLOSE_INACTIVE_CHAT_MIN Then
                ' The timer is stopped before the keep-open checks, so a chat kept open here is
                ' not checked again by this timer.
                cForm.StopAutoCloseTimer(xArg)
                ' The tab in front, one with unread or unsent text, a desktop share or a call request stays open.
                If IsActiveChatKey(cForm, xArg) OrElse cForm.ChatNewMessageExists(xArg) OrElse xArg.SendBox.Trim.Equals("") = False OrElse Not xArg.RD Is Nothing OrElse CALLREQUEST_KEY.Equals(xArg.Key) Then Exit Sub
                cForm.CloseChat(xArg, True)
            End If
        Catch ex As Exception
            cForm.IsWebBrowserDisposed(True)
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>A plugin detail that changed its key: its tab and chat move to the new key.</summary>
    Public Sub EditDetailScreen(ByVal oldKey As String, ByVal frm As OM.Plugin.Details) Implements IBrowserWindowView.EditDetailScreen
        Try
            Dim bChat As BrowserChat = BrowserChatCollection.GetChat(oldKey)
            Dim cForm As ChatMaster = TabbedForm()
            ' With no chat under the old key, or no window, the detail is shown as its own form
            ' and nothing is rekeyed.
            If bChat Is Nothing OrElse cForm Is Nothing Then
                frmMain.ShowDetailForm(frm, False, False)
                Exit Sub
            End If
            ' Both the chat and its args take the new key, and the collection entry moves to it.
            ' Remove runs before Add, so equal old and new keys still leave exactly one entry.
            bChat.Key = frm.Key
            bChat.ExtendsArgs.Key = frm.Key
            BrowserChatCollection.Remove(oldKey)
            BrowserChatCollection.Add(frm.Key, bChat)
            ' The collection has already moved to the new key by this point. Only the tab markup
            ' update is skipped when no document is loaded.
            If cForm.webChat.Document Is Nothing Then Exit Sub
            ' updateplugintab receives the old key, the new key, the detail's title and freshly
            ' built tab markup.
            cForm.webChat.Document.InvokeScript("updateplugintab", {oldKey, frm.Key, frm.Text, CStr(BrowserHelper.GetPluginTab(bChat.ExtendsArgs, frm))})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>The tab bar scrolls sideways: left/right buttons show when the tabs overflow, and light up
    ''' (alert) when a tab out of sight has a new message.</summary>
    Public Function GetHorizontalScrollTabsJS() As String Implements IBrowserWindowView.GetHorizontalScrollTabsJS
        ' initscrolltab builds the bar only once, guarded by tabSet. It replaces the contents of
        ' chattabs with a left button, an inner strip and a right button, and addTab appends tabs
        ' into that strip. Each scroll moves half the strip's width but at least 60px: a width of
        ' 300 moves 150px, and a width of 100 moves 60px. refreshState shows the left button only
        ' when the strip is scrolled away from its start, and the right button only when tabs lie
        ' past its right edge.
        Dim r = <js><![CDATA[
var tabSet = null;
function initscrolltab(){
  if (tabSet) return;
  var par = document.getElementById('chattabs');
  if (!par) return;
  par.innerHTML = "<li class='scroll_tab_left_button' onclick='javascript:tabSet.scroll(-1)'>&lsaquo;</li><div class='scroll_tab_inner'></div><li class='scroll_tab_right_button' onclick='javascript:tabSet.scroll(1)'>&rsaquo;</li>";
  var inner = getElementsByClassName(par, 'scroll_tab_inner')[0];
  tabSet = {
    addTab: function(html) { inner.insertAdjacentHTML('beforeend', html); this.refreshState(); },
    scroll: function(dir) { inner.scrollLeft += dir * Math.max(inner.offsetWidth / 2, 60); this.refreshState(); },
    refreshState: function() {
      var over = inner.scrollWidth > inner.offsetWidth;
      var l = getElementsByClassName(par, 'scroll_tab_left_button')[0];
      var r = getElementsByClassName(par, 'scroll_tab_right_button')[0];
      l.style.display = (over && inner.scrollLeft > 0) ? 'block' : 'none';
      r.style.display = (over && inner.scrollLeft + inner.offsetWidth < inner.scrollWidth) ? 'block' : 'none';
      togglescrolltabsalert();
    }
  };
}
function setexternalscrolltop(id){
  var li = document.getElementById(id);
  if (!li || !tabSet) return;
  var inner = li.parentNode;
  if (li.offsetLeft < inner.scrollLeft) inner.scrollLeft = li.offsetLeft;
  else if (li.offsetLeft + li.offsetWidth > inner.scrollLeft + inner.offsetWidth) inner.scrollLeft = li.offsetLeft + li.offsetWidth - inner.offsetWidth;
  tabSet.refreshState();
}
]]></js>
        ' setexternalscrolltop scrolls just far enough to bring the given tab fully into view. For
        ' example, with a tab at offset 400 and width 100 in a 300-wide strip scrolled to 0, 500
        ' is past 300, so scrollLeft becomes 400+100-300=200.
        Return r.Value
    End Function

    Public Function GetHorizontalScrollTabsCSS() As String Implements IBrowserWindowView.GetHorizontalScrollTabsCSS
        ' The inner strip is a non-wrapping flex row with hidden overflow, so extra tabs go out of
        ' sight instead of onto a new line. Both buttons start hidden until refreshState shows
        ' them, and the alert class recolours them.
        Dim r = <css><![CDATA[
#chattabs { flex-wrap: nowrap; }
#chattabs .scroll_tab_inner { display: flex; flex: 1 1 auto; overflow: hidden; white-space: nowrap; }
#chattabs .scroll_tab_left_button, #chattabs .scroll_tab_right_button { display: none; width: 18px; line-height: 36px; text-align: center; cursor: pointer; font-size: 18px; }
#chattabs .scroll_tab_left_button.alert, #chattabs .scroll_tab_right_button.alert { color: #FF8E00; }
]]></css>
        Return r.Value
    End Function

    Public Sub EndOrangeTimer(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IBrowserWindowView.EndOrangeTimer
        Try
            ' Ticks are counted only while the window has an orange timer.
            If cForm._tmrOrange Is Nothing Then Exit Sub
            ' The timer ends on its second tick. The first tick moves 0 to 1 and does nothing
            ' more; the second moves 1 to 2, resets the count to 0 and stops the timer.
            xArg.OrangeInterval += 1
            If xArg.OrangeInterval >= 2 Then
                xArg.OrangeInterval = 0
                cForm.StopOrangeTimer()
                ' A tab behind others keeps its orange times until it is shown.
                If Not cForm.Created OrElse Not IsActiveChatKey(cForm, xArg) Then
                    xArg.NewMessageExists = True
                    Exit Sub
                End If
                ' Only for the tab in front of a created window are the times recoloured and the
                ' chat dropped from OrangeChatHelper.
                cForm.ChangeMsgtimeColor(xArg)
                OrangeChatHelper.RemoveChat(xArg.Key)
            End If
        Catch ex As Exception
            Func.LogData("EndOrangeTimer", ex)
        End Try
    End Sub

    Public Sub EndVoiceRequestTimer(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IBrowserWindowView.EndVoiceRequestTimer
        ' Voice request timing is the same as in the popup view, so the call goes to the held
        ' popup view.
        _popupView.EndVoiceRequestTimer(cForm, xArg)
    End Sub

    ''' <summary>The tab bar sits above the header, so the add-user menu drops lower than in a popup.</summary>
    Public ReadOnly Property GroupChatAddUserMenuExtraHeight As Int16 Implements IBrowserWindowView.GroupChatAddUserMenuExtraHeight
        Get
            Return 75
        End Get
    End Property

End Class
