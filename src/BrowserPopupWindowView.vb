Imports System.Text
Imports System.IO
Imports OM
Imports OM.Common
Imports OM.Time
Imports OM.RD
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Web
Imports OM.Packet.protocol
Imports OM.[Friend]
Imports OM.Packet.protocol.client
Imports OM.Plugin
Imports OM.ChatCommands
Imports System.Drawing

''' <summary>
''' Implements the chat-window view for the popup layout, where each chat lives in its own
''' ChatMaster form kept in Util.ChatForms under its chat key. The Add…Tab methods build the HTML
''' for a chat pane with the Get…Body builders and hand it to the page script "addbodycontainer" in
''' the form's webChat document. Other members forward events to the form or its page script, such
''' as status changes, resizing, history menus and timer ticks. Some interface members do nothing in
''' this view. The CSS and JS getters return fixed text for the popup page.
''' </summary>
Public Class BrowserPopupWindowView
    Implements IBrowserWindowView

    ''' <summary>
    ''' The popup view always reports the same extra height of 15, whatever the chat.
    ''' </summary>
    Public ReadOnly Property GroupChatAddUserMenuExtraHeight As Short Implements IBrowserWindowView.GroupChatAddUserMenuExtraHeight
        Get
            Return 15
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when no form is registered under cKey, because the lookup runs only after
    ''' the key check.
    ''' </summary>
    Public Function GetChatForm(ByVal cKey As String) As ChatMaster Implements IBrowserWindowView.GetChatForm
        If IsChatFormExsits(cKey) Then Return Util.ChatForms(cKey)
    End Function

    ''' <summary>
    ''' Group chats share the single ChatForms collection with one-on-one chats, so the same lookup
    ''' serves both.
    ''' </summary>
    Public Function GetGroupChatForm(ByVal cKey As String) As ChatMaster Implements IBrowserWindowView.GetGroupChatForm
        Return GetChatForm(cKey)
    End Function

    Public Function IsChatFormExsits(ByVal cKey As String) As Boolean Implements IBrowserWindowView.IsChatFormExsits
        Return Util.ChatForms.ContainsKey(cKey)
    End Function

    ''' <summary>
    ''' All four existence checks reduce to the same key test, because the popup view does not keep
    ''' separate collections per chat kind.
    ''' </summary>
    Public Function IsGroupChatFormExsits(ByVal cKey As String) As Boolean Implements IBrowserWindowView.IsGroupChatFormExsits
        Return IsChatFormExsits(cKey)
    End Function

    Public Function IsWebChatFormExsits(ByVal cKey As String) As Boolean Implements IBrowserWindowView.IsWebChatFormExsits
        Return IsChatFormExsits(cKey)
    End Function

    Public Function IsWebGroupChatFormExsits(ByVal cKey As String) As Boolean Implements IBrowserWindowView.IsWebGroupChatFormExsits
        Return IsChatFormExsits(cKey)
    End Function

    ''' <summary>
    ''' Builds the one-on-one pane and passes the key and HTML to the page script, which creates the
    ''' container. tabhtml is not used in this view.
    ''' </summary>
    Public Sub AddWebUserChatTab(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal isActive As Boolean, ByVal tabhtml As String, ByVal chattopicons As String, ByVal UserStatusHtmlClass As String) Implements IBrowserWindowView.AddWebUserChatTab
        Try
            ' A form whose browser document is not loaded yet has no script to call, so the tab is
            ' skipped rather than raising an error.
            If cMaster.webChat.Document Is Nothing Then Exit Sub
            Dim s As String = GetChatBody(xArg, xArg.ToUser, isActive, chattopicons, UserStatusHtmlClass)
            cMaster.webChat.Document.InvokeScript("addbodycontainer", {xArg.Key, s})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the chat-room or plain group-chat builder from xArg.IsChatRoom and injects the
    ''' result under xArg.Key. Errors are logged and not rethrown.
    ''' </summary>
    Public Sub AddWebGroupChatTab(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal tabhtml As String, ByVal vUsersHtml As String, ByVal hUsersHtml As String, ByVal usersCount As Integer, ByVal chattopiconshtml As String, ByVal isActive As Boolean) Implements IBrowserWindowView.AddWebGroupChatTab
        Try
            If cMaster.webChat.Document Is Nothing Then Exit Sub
            Dim s As String
            If xArg.IsChatRoom = True Then
                s = GetChatRoomBody(cMaster, xArg, isActive, vUsersHtml, hUsersHtml, usersCount, chattopiconshtml)
            Else
                ' The plain group-chat body is always built with isActive True, whatever value
                ' this method received.
                s = GetGroupChatBody(xArg, True, chattopiconshtml)
            End If
            cMaster.webChat.Document.InvokeScript("addbodycontainer", {xArg.Key, s})
            ' Only chat rooms get the add-user control toggled, from their ShowManage flag. Plain
            ' group chats never reach this script call.
            If xArg.IsChatRoom Then
                cMaster.webChat.Document.InvokeScript("showadduser", {xArg.Key, Func.CBit(xArg.ShowManage)})
            End If
            ' Runs after the pane exists, so the form's shortcut-command user list for this chat
            ' starts empty.
            cMaster.ClearShortCutCommandUsers(xArg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the HTML for a plain or plugin group-chat pane. The member lists gc_v_ (hidden) and
    ''' gc_h_ (shown) are emitted empty, and the header shows only the translated word "Members"
    ''' with no count. On any exception it logs and returns Nothing.
    ''' </summary>
    Public Function GetGroupChatBody(ByVal xArg As ExtendsChatArgs, ByVal isActive As Boolean, ByVal chattopiconshtml As String)
        Try
            Dim MemberWord As String = ChangeLanguageForText("Members")
            Dim campaignCssClass As String = ""
            Dim campaignTextMsg As New StringBuilder
            Dim downArrowImage As String = EmbedImageToHtmlImage(My.Resources.down_arrow_trans, "down_arrow_trans.png", "", "group-arrow")
            Dim sb As New StringBuilder
            With sb
                ' The outer div id chat_{key} and the drag handlers all embed the same key, and
                ' "active" is added only when isActive is true.
                .AppendFormat("<div class='chat-pane {1} chat-pane-popup group-pane' id='chat_{0}' ondragenter='javascript:dragenterchattab(""{0}"",event)' ondragleave='javascript:dragleavechattab(""{0}"",event)' ondragover='javascript:dragchattab(""{0}"",event)' ondrop='javascript:dropchattab(""{0}"",event)'>", xArg.Key, IIf(isActive, "active", ""))
                .AppendFormat("<div class='name-panel name-panel-popup top' ondragover='javascript:draggcuser(""{0}"",event)'   ondrop='javascript:dropgcuser(""{0}"",event)'>", xArg.Key)
                .AppendFormat("<div class='pane-gc-photo' >")
                .Append("<div class='pull-left'>")
                .Append("<span class='croom-header'>")
                If xArg.IsPluginGroupChat Then
                    Dim imagePath As String
                    ' For plugin chats the icon comes from TEMP_PATH named after the plugin. For
                    ' example, PluginName "Tasks" gives TEMP_PATH\Tasks.png. If that file is
                    ' absent, the generic c_gc icon is used.
                    If Not String.IsNullOrEmpty(xArg.PluginName) Then imagePath = Path.Combine(TEMP_PATH, String.Format("{0}.png", xArg.PluginName))
                    If File.Exists(imagePath) Then
                        .Append(EmbedImageToHtmlImage(imagePath, , "tab-hash"))
                    Else
                        .Append(EmbedImageToHtmlImage(My.Resources.c_gc, "c_gc.png", , "tab-hash"))
                    End If
                Else
                    .Append(EmbedImageToHtmlImage(My.Resources.c_gc, "c_gc.png", , "tab-hash"))
                End If
                .Append("</span>")
                .Append("</div>")
                .Append("</div>")
                Dim planetword As String = String.Empty
                ' Only plugin group chats get the task_n2 icon in front of the name. Other group
                ' chats get an empty prefix.
                If xArg.IsPluginGroupChat Then
                    planetword = EmbedImageToHtmlImage(My.Resources.task_n2, "task_n2.png")
                End If
                ' The name is HTML-encoded both as visible text and in the title attribute, so
                ' markup in a chat name shows as text.
                .AppendFormat("<div id='gc_n_{0}' class='name'>{2}<span title='{1}'>{1}</span></div>", xArg.Key, HttpUtility.HtmlEncode(xArg.Name), planetword)
                .AppendFormat("<div class='clearfix tab-content-header top'> ")
                ' The assignee and task-status blocks come before the member list, and they appear
                ' only for plugin chats.
                If xArg.IsPluginGroupChat Then .Append(GetGroupChatPluginAssignee(xArg))
                If xArg.IsPluginGroupChat Then .Append(GetGroupChatPluginTaskStatus(xArg))
                .AppendFormat("<div class='group'>")
                .AppendFormat("<a onclick='javascript:showgcusers(""{0}"");' class='group-title'>", xArg.Key)
                .Append("<div class='pull-left margin-right-5'>")
                .Append(EmbedImageToHtmlImage(My.Resources.right_arrow_trans, "right_arrow_trans.png", , "group-arrow"))
                .Append("<span class='group-name group-user-count'>" & MemberWord & "</span>")
                .Append("</div>")
                .Append("</a>")
                .AppendFormat("<ul id='gc_v_{0}' class='clearfix user-list hide' >", xArg.Key)
                .Append("</ul>")
                .Append("</div>")
                .AppendFormat("<div id='gc_h_{0}' class='pull-left right-side show' >", xArg.Key)
                .Append("<ul class='user-list' >")
                .Append("</ul>")
                .Append("<span class='h-more-user-count'></span>")
                .Append("</div>")
                .Append("<div class='clearfix'></div>")
                .Append("</div>")
                .Append(chattopiconshtml)
                .Append("</div>")
                ' The panel body id cb_{key} holds the overlay HTML for the same key.
                .AppendFormat("<div class='panel-body' id='cb_{0}'>", xArg.Key)
                .Append(GetOverlayHtml(xArg.Key))
                .Append("</div>")
                .Append("</div>")
            End With
            Return sb.ToString
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the chat-room pane HTML. Unlike GetGroupChatBody, it fills the vertical and
    ''' horizontal member lists from vUsersHtml and hUsersHtml, and it shows the count before the
    ''' translated word, for example "12 Members". On an exception it logs and returns Nothing.
    ''' </summary>
    Public Function GetChatRoomBody(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal isActive As Boolean, ByVal vUsersHtml As String, ByVal hUsersHtml As String, ByVal usersCount As Integer, ByVal chattopiconshtml As String)
        Try
            Dim sb As New StringBuilder
            Dim campaignCssClass As String = ""
            Dim campaignTextMsg As New StringBuilder
            Dim downArrowImage As String = EmbedImageToHtmlImage(My.Resources.down_arrow_trans, "down_arrow_trans.png", "", "group-arrow")
            Dim MemberWord As String = ChangeLanguageForText("Members")
            With sb
                .AppendFormat("<div class='chat-pane {1} chat-pane-popup group-pane' id='chat_{0}' ondragenter='javascript:dragenterchattab(""{0}"",event)' ondragleave='javascript:dragleavechattab(""{0}"",event)' ondragover='javascript:dragchattab(""{0}"",event)' ondrop='javascript:dropchattab(""{0}"",event)'>", xArg.Key, IIf(isActive, "active", ""))
                .Append("<div class='name-panel name-panel-popup top'>")
                .AppendFormat("<div class='pane-gc-photo' >")
                .Append("<div class='pull-left'>")
                .Append("<span class='croom-header'>")
                ' The room photo name is read from OMDB by key. When ProfileExists accepts it, the
                ' small-photo folder supplies the image. Otherwise the generic c_hash icon stands
                ' in.
                Dim chatRoompic As String = OMDB.GetChatRoomPhoto(xArg.Key)
                If ProfileExists(chatRoompic) Then
                    .Append(GetChatRoomImage(Path.Combine(CHATROOM_PHOTO_SMALL_PATH, chatRoompic), "croom-headerphoto", "draggable='false'"))
                Else
                    .Append(EmbedImageToHtmlImage(My.Resources.c_hash, "c_hash.png", , "tab-hash"))
                End If
                .Append("</span>")
                .Append("</div>")
                .Append("</div>")
                ' This name div has no id, unlike the gc_n_ div of plain group chats.
                .AppendFormat("<div class='name'>{0}</div>", HttpUtility.HtmlEncode(xArg.Name))
                .AppendFormat("<div class='clearfix tab-content-header top'> ")
                .AppendFormat("<div class='group'>")
                .AppendFormat("<a onclick='javascript:showgcusers(""{0}"");' class='group-title'>", xArg.Key)
                .Append("<div class='pull-left margin-right-5'>")
                .Append(EmbedImageToHtmlImage(My.Resources.right_arrow_trans, "right_arrow_trans.png", , "group-arrow"))
                .AppendFormat("<span class='group-name group-user-count'>{0} " & MemberWord & "</span>", usersCount)
                .Append("</div>")
                .Append("</a>")
                .AppendFormat("<ul id='gc_v_{0}' class='clearfix user-list hide'>", xArg.Key)
                .Append(vUsersHtml)
                .Append("</ul>")
                .Append("</div>")
                .AppendFormat("<div id='gc_h_{0}' class='pull-left right-side show'>", xArg.Key)
                .Append("<ul class=' user-list'>")
                .Append(hUsersHtml)
                .Append("</ul>")
                .Append("<span class='h-more-user-count'></span>")
                .Append("</div>")
                .Append("<div class='clearfix'></div>")
                .Append("</div>")
                .Append(chattopiconshtml)
                .Append("</div>")
                .AppendFormat("<div class='panel-body' id='cb_{0}'>", xArg.Key)
                .Append(GetOverlayHtml(xArg.Key))
                .Append("</div>")
                .Append("</div>")
            End With
            Return sb.ToString
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the one-on-one pane HTML for user u. The pane and panel-body ids use u.Key, while
    ''' the overlay uses xArg.Key. On an exception it logs and returns Nothing.
    ''' </summary>
    Public Function GetChatBody(ByVal xArg As ExtendsChatArgs, ByVal u As LUser, ByVal isActive As Boolean, ByVal chattopiconshtml As String, ByVal UserStatusHtmlClass As String)
        Try
            Dim sb As New StringBuilder
            With sb
                .AppendFormat("<div class='chat-pane {1} chat-pane-popup' id='chat_{0}' ondragenter='javascript:dragenterchattab(""{0}"",event)' ondragleave='javascript:dragleavechattab(""{0}"",event)' ondragover='javascript:dragchattab(""{0}"",event)' ondrop='javascript:dropchattab(""{0}"",event)'>", u.Key, IIf(isActive, "active", ""))
                .Append("<div class='name-panel top'>")
                .Append("<div class='pane-user-photo'>")
                .Append("<div class='pull-left'>")
                .Append("<span class='imgShade'>")
                .Append(GetUserImage(u, "pull-left my-user-photo"))
                .Append("</span>")
                .Append("</div>")
                .Append("</div>")
                .Append("<div class='name-holder'>")
                .AppendFormat("<div class='name name-margin'>{0}</div>", HttpUtility.HtmlEncode(u.Name))
                .Append("<div class='status name-margin'>")
                ' The network icon appears only for a positive NetworkID, and its title is the
                ' name looked up from that ID. Zero or a negative value shows no icon.
                If u.NetworkID > 0 Then
                    .AppendFormat("<span class='network-icon pull-left network-{0}' title='{1}'></span>", u.NetworkID, IPRangeHelper.GetNerworkName(u.NetworkID))
                End If
                ' The status icon class comes from the caller, while the label text is computed
                ' here from the user.
                .AppendFormat("<span class='user-status pull-left header-status-icon {0}'></span>", UserStatusHtmlClass)
                .AppendFormat("<span class='user-status-label pull-left margin-left-5'>{0}</span>", Modcommon.GetUserListStatus(u))
                .Append("</div>")

                .Append("</div>")
                .Append(chattopiconshtml)
                .Append("</div>")
                ' The drag-and-drop file notification is added only when the chat key equals the
                ' signed-in client's own user key.
                If xArg.Key = ExClient.Client().UserKey Then .Append(GetDragDropFileNotificationHtml())
                .AppendFormat("<div class='panel-body' id='cb_{0}'>", u.Key)
                .Append(GetOverlayHtml(xArg.Key))
                .Append("</div>")
                .Append("</div>")
            End With
            Return sb.ToString
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Public Sub RemoveFormFromCollection(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IBrowserWindowView.RemoveFormFromCollection
        Try
            ' Removing only after the key check means an unknown key leaves the collection
            ' unchanged.
            If Util.ChatForms.Contains(xArg.Key) Then Util.ChatForms.Remove(xArg.Key)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The popup view does nothing here.
    ''' </summary>
    Public Sub ClearWebChat() Implements IBrowserWindowView.ClearWebChat

    End Sub

    ''' <summary>
    ''' Looks up the signed-in user, resolves that user's group status image path and alert text
    ''' once, and then pushes them to every open group chat and chat room through the page script.
    ''' One-on-one forms are skipped.
    ''' </summary>
    Public Sub ChangeCurrentUserStatusInGroupChat() Implements IBrowserWindowView.ChangeCurrentUserStatusInGroupChat
        Try
            Dim f As ChatMaster
            Dim Alert As String
            Dim u As LUser = UserCollection.GetUser(ExClient.Client().UserId)
            Dim imgPath As String
            BrowserHelper.GetGroupUserStatusImagePath(u, imgPath, Alert)
            ' An exception in any form, such as one whose document is Nothing, ends the loop, so
            ' the forms after it are not updated. The error is logged under "ChangeStatus".
            For Each key In Util.ChatForms.Keys
                f = Util.ChatForms(key)
                If f.ExtendsArgs.IsGroupChat OrElse f.ExtendsArgs.IsChatRoom Then
                    f.webChat.Document.InvokeScript("changeuserstatusingroup", {f.Key, u.Name, Alert, imgPath, "D"})
                End If
            Next

        Catch ex As Exception
            Func.LogData("ChangeStatus", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks every open chat form to refresh its unread state for the given message IDs. Each form
    ''' is fetched through ICHAT_TABS instead of the dictionary, and an exception stops the
    ''' remaining forms.
    ''' </summary>
    Public Sub UpdateUnreadMessageToAllChats(ByVal messageIDs As List(Of String)) Implements IBrowserWindowView.UpdateUnreadMessageToAllChats
        Try
            For Each key As String In Util.ChatForms.Keys
                Dim f As ChatMaster = ICHAT_TABS.GetChatForm(key)
                f.UpdateUnreadMessage(f.GetExtendsArg(), messageIDs)
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The popup view does nothing with either photo change, so both photo setters have no effect
    ''' here.
    ''' </summary>
    Public Sub SetChatRoomPhotoOnChat(ByVal roomkey As String, ByVal img As Image, ByVal path As String) Implements IBrowserWindowView.SetChatRoomPhotoOnChat

    End Sub

    Public Sub SetUserPhotoOnChat(ByVal userID As Integer, ByVal img As Drawing.Image) Implements IBrowserWindowView.SetUserPhotoOnChat

    End Sub

    ''' <summary>
    ''' Closing the form is the whole action in this view. xArg and isEscape are not used.
    ''' </summary>
    Public Sub CloseChat(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, Optional ByVal isEscape As Boolean = False) Implements IBrowserWindowView.CloseChat
        cForm.Close()
    End Sub

    ''' <summary>
    ''' Re-lays out the group member list for the key after a resize. A missing form or an unloaded
    ''' document is ignored.
    ''' </summary>
    Public Sub WebBrowserSizeChanged(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IBrowserWindowView.WebBrowserSizeChanged
        Try
            If cForm Is Nothing OrElse cForm.webChat.Document Is Nothing Then Exit Sub
            cForm.webChat.Document.InvokeScript("resizegchatuserlist", {xArg.Key})
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The popup view does nothing here.
    ''' </summary>
    Public Sub AlertNewMessage(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal msg As OM.Packet.protocol.client.Message, ByVal key As String, Optional ByVal isFile As Boolean = False) Implements IBrowserWindowView.AlertNewMessage

    End Sub

    ''' <summary>
    ''' Returns True only when the form's window handle is the active window. A Nothing form, or an
    ''' exception, gives the Boolean default of False.
    ''' </summary>
    Public Function IsActiveChatKey(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Boolean Implements IBrowserWindowView.IsActiveChatKey
        Try
            If Not cForm Is Nothing Then
                Return WinMod.IsActiveWindow(cForm.Handle)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the text inside the XML literal. The rules hide the tab strip and shift the popup
    ''' panel body, shadow container and fixed elements down to sit under the header.
    ''' </summary>
    Public Function GetCompactViewWebTabCSS() As String Implements IBrowserWindowView.GetCompactViewWebTabCSS
        Dim r = <css>
.nav-tabs {
display: none !important;
}
.chat-pane-popup .panel-body{
top: 58px;
}
.chat-pane .fixed{
top: 60px;
right:20px;
z-index:1000;
}
.chat-pane-popup .shadowContainer {
top: 58px;
}
.chat-pane-popup .panel-body-move{
top: 0px;
}
.chat-pane-popup .panel-body-move .shadowContainer {
top: 0px;
}  
.radialShadowBottom{
display:none;
}
</css>
        Return r.Value
    End Function

    ''' <summary>
    ''' Bubble-view variant: it also hides the tabs, but it applies the 58px shadow offset to every
    ''' shadow container, not only in popups, and it leaves the radial shadow visible.
    ''' </summary>
    Public Function GetBubbleViewWebTabCSS() As String Implements IBrowserWindowView.GetBubbleViewWebTabCSS
        Dim r = <css>
.nav-tabs {
display: none !important;
}
.chat-pane .fixed{
top: 60px;
z-index:1000;
}
.shadowContainer {
top: 58px;
}
.chat-pane-popup .panel-body-move{
top: 0px;
}
.chat-pane-popup .panel-body-move .shadowContainer {
top: 0px;
}  
</css>
        Return r.Value
    End Function

    ''' <summary>
    ''' Opens the history menu under the chat's cti_ element. The point is the element's offset plus
    ''' (8,17) in webChat coordinates. For example, an element at (100,20) opens the menu at
    ''' (108,37).
    ''' </summary>
    Public Sub ShowHistoryMenu(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IBrowserWindowView.ShowHistoryMenu
        Try
            Dim el As HtmlElement = cForm.webChat.Document.GetElementById("cti_" & xArg.Key)
            ' If the page has no cti_ element for this key, no menu is shown.
            If el Is Nothing Then Exit Sub
            Dim xPoint As New Point(el.OffsetRectangle.X + 8, el.OffsetRectangle.Y + 17)
            ' Chat rooms and plugin group chats get the larger mnuMoreHistory menu. All other
            ' chats get mnuHistory.
            If xArg.IsChatRoom OrElse xArg.IsPluginGroupChat Then
                cForm.mnuMoreHistory.Show(cForm.webChat, xPoint)
            Else
                cForm.mnuHistory.Show(cForm.webChat, xPoint)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called on each auto-close tick. Each tick adds one to ChatCloseInterval, and the chat closes
    ''' once the count reaches CLOSE_INACTIVE_CHAT_MIN. With a limit of 5, the fifth tick stops the
    ''' timer and then checks whether to keep the chat.
    ''' </summary>
    Public Sub AutoCloseTimerElapsed(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IBrowserWindowView.AutoCloseTimerElapsed
        Try
            ' When auto-close is switched off, the timer is stopped before anything else, so the
            ' interval is not counted.
            If Not CLOSE_INACTIVE_CHAT Then
                cForm.StopAutoCloseTimer(xArg)
                Exit Sub
            End If
            If xArg Is Nothing Then Exit Sub
            xArg.ChatCloseInterval = xArg.ChatCloseInterval + 1
            If xArg.ChatCloseInterval >= CLOSE_INACTIVE_CHAT_MIN Then
                ' The timer stops before the keep-open test, so a chat kept open here gets no
                ' further ticks from this method unless the timer is started again.
                cForm.StopAutoCloseTimer(xArg)
                ' The chat stays open if it is the active tab in the default view, or has new
                ' messages, or has unsent text in its send box. It also stays open if its window
                ' is active outside the default view, if it has an RD session, or if it is the
                ' pending call-request chat.
                If (DEFAULTVIEW AndAlso ICHAT_TABS.IsActiveChatKey(xArg)) OrElse cForm.ChatNewMessageExists(xArg) OrElse xArg.SendBox.Trim.Equals("") = False OrElse ((Not DEFAULTVIEW) AndAlso WinMod.IsActiveWindow(cForm.Handle)) OrElse Not xArg.RD Is Nothing OrElse CALLREQUEST_KEY.Equals(xArg.Key) = True Then Exit Sub
                cForm.CloseChat(xArg, True)
            End If
        Catch ex As Exception
            ' On failure the form is told its browser may be disposed before the error is logged.
            cForm.IsWebBrowserDisposed(True)
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the given detail form through the main window. oldKey is not used here.
    ''' </summary>
    Public Sub EditDetailScreen(ByVal oldKey As String, ByVal frm As OM.Plugin.Details) Implements IBrowserWindowView.EditDetailScreen
        Try
            frmMain.ShowDetailForm(frm, False, False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Defines initscrolltab and setexternalscrolltop as empty functions, so calls to them in the
    ''' popup page do nothing.
    ''' </summary>
    Public Function GetHorizontalScrollTabsJS() As String Implements IBrowserWindowView.GetHorizontalScrollTabsJS
        Dim r = <js>
function initscrolltab(){
}
function setexternalscrolltop(id){
}
</js>
        Return r.Value
    End Function

    ''' <summary>
    ''' The popup view adds no CSS for scrolling tabs.
    ''' </summary>
    Public Function GetHorizontalScrollTabsCSS() As String Implements IBrowserWindowView.GetHorizontalScrollTabsCSS
        Return String.Empty
    End Function

    ''' <summary>
    ''' Ends a pending voice or video request in a fixed order: stop the timer, hide the request UI
    ''' and send the call message. It then closes the matching RD session, resets the call icon and
    ''' cancels the command, and finally drops the chat from VoiceRequestChatHelper.
    ''' </summary>
    Public Sub EndVoiceRequestTimer(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IBrowserWindowView.EndVoiceRequestTimer
        Try
            ' Returns at once when the form has no voice request timer, so nothing is cancelled or
            ' removed.
            If cForm._tmrvoicerequest Is Nothing Then Exit Sub
            cForm.StopVoiceRequestTimer()
            cForm.HideRequestcall(xArg)
            cForm.SendVoiceVideocallMessage(False, xArg.Vsender, True, "")
            ' A VoiceChatTag of "R" takes the voice path. Any other tag is treated as a video
            ' request.
            If xArg.VoiceChatTag.Equals("R") Then
                cForm.CloseRD(xArg, CALLTYPE.VoiceChat)
                cForm.ChangeVoicechatImage(xArg, "", False)
                cForm.CancelVoiceChatcmd(xArg)
            Else
                cForm.CloseRD(xArg, CALLTYPE.VideoChat)
                cForm.ChangeVideochatImage(xArg, "", False)
                cForm.CancelVideoChatcmd()
            End If
            VoiceRequestChatHelper.RemoveChat(xArg.Key)
        Catch ex As Exception
            Func.LogData("EndVoiceRequestTimer", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Counts orange-timer ticks on the chat args and acts on the second tick. Tick one sets
    ''' OrangeInterval to 1 and does nothing else. Tick two resets the count to 0 and stops the
    ''' timer.
    ''' </summary>
    Public Sub EndOrangeTimer(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IBrowserWindowView.EndOrangeTimer
        Try
            If cForm._tmrOrange Is Nothing Then Exit Sub
            xArg.OrangeInterval += 1
            If xArg.OrangeInterval >= 2 Then
                xArg.OrangeInterval = 0
                cForm.StopOrangeTimer()
                ' If the form is not created or not the active window, the chat is only flagged as
                ' having new messages. The color is not changed, and the chat stays registered
                ' with OrangeChatHelper.
                If Not cForm.Created OrElse Not WinMod.IsActiveWindow(cForm.Handle) Then
                    xArg.NewMessageExists = True
                    Exit Sub
                End If
                ' Only an active form gets its message-time color changed, and only then is the
                ' chat removed from OrangeChatHelper.
                cForm.ChangeMsgtimeColor(xArg)
                OrangeChatHelper.RemoveChat(xArg.Key)
            End If
        Catch ex As Exception
            Func.LogData("EndOrangeTimer", ex)
        End Try
    End Sub

End Class
