' Part of the chat window form that renders and updates message HTML in the embedded browser
' `webChat`. Date headers are drawn by the tab manager, and regex checks find header markup
' already present in a page. Message edits are rewritten in place in the DOM, written to the chat
' log, and answered with delivery or displayed receipts. The sender-name header is drawn only once
' per minute by keeping `PrevName` and `PrevDate` on the chat args between calls.
' `CheckForAutoReply` stores the custom status window action in `Chatwindow`, which
' `ChangeChatwindowstateforAutoreply` then reads to send the auto reply and set the window state.
Imports OM.Avatar.Common
Imports OM.Common.CommonHelper
Imports OM.ImageTransfer.Common
Imports OM.ImageTransfer.OMImage
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Common.IO
Imports OM.Common.Settings
Imports OM.Common.UI
Imports OM.OMDB.DTO
Imports OM.Plugin
Imports mshtml
Imports System.Globalization
Imports OM.BizLogic.IdlePkg
Imports OM.Common
Imports OM.NotificationPopup
Imports OM.Packet
Imports OM.ServerEngine
Imports OM.UIComponent.Common
Imports OM.User
Imports System.Web
Imports System.Text.RegularExpressions

Partial Public Class ChatMaster
    Inherits Details

    ''' <summary>
    ''' Passes this form to `ICHAT_TABS`, which does the drawing; the earlier-message flag is
    ''' forwarded unchanged.
    ''' </summary>
    Public Sub DisplayDateHeader(ByVal cKey As String, ByVal sentDate As DateTime, Optional ByVal isEearlierMessage As Boolean = False)
        ICHAT_TABS.DisplayDateHeader(Me, cKey, sentDate, isEearlierMessage)
    End Sub

    ''' <summary>
    ''' Gallery variant of the date header, drawn by `ICHAT_TABS` for this form in the same way.
    ''' </summary>
    Public Sub DisplayGalleryDateHeader(ByVal cKey As String, ByVal sentDate As DateTime, Optional ByVal isEearlierMessage As Boolean = False)
        ICHAT_TABS.DisplayGalleryDateHeader(Me, cKey, sentDate, isEearlierMessage)
    End Sub


    ''' <summary>
    ''' True when the HTML holds a header span with class `datefont` or `todaydatefont`; quotes
    ''' round the class name are optional and whitespace is tolerated, so both `&lt;span
    ''' class='datefont'&gt;` and `&lt;span class="todaydatefont" &gt;` match. When an exception is
    ''' caught the function falls through and returns False.
    ''' </summary>
    Public Function IsExistsDateHeader(ByVal content As String) As Boolean
        Try
            Dim regex As String = "<span\s*class\s*=\s*[""']?datefont[""']?\s*>"
            If Not RegexHelper.RegexMatch(regex, content) Then
                Return RegexHelper.RegexMatch("<span\s*class\s*=\s*[""']?todaydatefont[""']?\s*>", content)
            Else
                ' The `datefont` pattern is already known to match here, so this returns True.
                Return RegexHelper.RegexMatch(regex, content)
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Matches the header for one calendar day: the two-digit day, a `&lt;br&gt;`, the closing
    ''' span, then a `monthfont` span with the invariant month abbreviation. For 5 March the text
    ''' must read "05" and "Mar". The year is not part of the pattern, so the same day in another
    ''' year also matches.
    ''' </summary>
    Public Function IsExistsDateHeader(ByVal content As String, ByVal dt As DateTime) As Boolean
        Try
            Return RegexHelper.RegexMatch("<span\s*class\s*=\s*[""']?datefont[""']?\s*>" & _
                              "\s*" & dt.ToString("dd", CultureInfo.InvariantCulture) & "\s*<br>" & "\s*</span>" & _
                              "\s*<span\s*class\s*=\s*[""']?monthfont[""']?\s*>\s*" & dt.ToString("MMM", CultureInfo.InvariantCulture) & "\s*</span>", content)
        Catch ex As Exception
            ' Logs the error and falls through, returning False.
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    Public Function IsExistsDateHeaderTodayYesterday(ByVal content As String, ByVal dateinput As String) As Boolean
        Try
            ' `dateinput` is joined into the pattern unescaped, so its characters are read as
            ' regex syntax, and no whitespace is allowed between it and the closing span.
            Return RegexHelper.RegexMatch("<span\s*class\s*=\s*[""']?todaydatefont[""']?\s*>\s*" & dateinput & "</span>", content)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Applies an edit to a message already shown in the chat. If the message's element is missing,
    ''' fresh edit HTML is appended instead. The method then updates the bullet and the recent-tab
    ''' preview, writes the new body to the log, and sends receipts. Returns True on success, or
    ''' False after logging any exception.
    ''' </summary>
    Private Function EditMessage(ByVal xArg As ExtendsChatArgs, ByVal msg As Message, ByVal content As String, ByVal dt As String, ByVal bulletStyle As String, ByVal txtformat As String, ByVal isFromNotification As Boolean, Optional ByVal replyMessage As String = "", Optional ByVal forwardMessage As String = "", Optional ByVal isOtherDevice As Boolean = False, Optional ByVal isAcknowledgement As Boolean = False) As Boolean
        Dim HTMLContent As String
        Dim bulletDiv As String
        Dim _displayname As String
        Dim _isown As Boolean
        Dim bulletimage As String
        Dim _msgtime As Date
        Dim _msgId As String
        Dim _currdid As String
        Dim _message As String
        Dim _isWindowActive As Boolean
        Dim newMessageExists As Boolean

        Try
            _isWindowActive = IsActiveWindow(Me.Handle)

            '-----Getting message id 
            _msgId = msg.SelectSingleElement("replace").GetAttribute("id")
            ' The edited message's id comes from the `replace` child. Its DOM element is "c_" plus
            ' that id, so id "abc" gives "c_abc".
            _currdid = String.Format("c_{0}", _msgId)
            _message = StringHelper.HtmlToPlainText(content)
            If msg.HasAttribute("dt") Then
                ' The `dt` value is parsed as UTC and converted to local time, then clamped so a
                ' timestamp later than the local clock is shown as now.
                _msgtime = StringHelper.UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime
                If _msgtime > Now Then
                    _msgtime = Now
                End If
            Else
                _msgtime = Now
            End If

            ' In group chats and rooms the sender name is taken from the JID resource, and the
            ' plain text gets a "name: " prefix that is later shown as the recent-tab preview.
            If (xArg.IsChatRoom) OrElse (xArg.IsGroupChat) Then
                ' While disconnected from the server or running as a peer client, a chat room edit
                ' is attributed to the local user.
                If (frmMain.GetServerDisconnect() OrElse (ExClient.Client.IsPeerClient)) AndAlso xArg.IsChatRoom Then
                    _displayname = ExClient.Client.Displayname
                Else
                    _displayname = CStr(msg.From.Resource)
                End If
                _message = String.Format("{0}: {1}", _displayname, _message)
            Else
                If msg.From.Bare = ExClient.Client.UserKey Then
                    _displayname = ExClient.Client.Displayname
                Else
                    _displayname = xArg.ToUser.Name
                End If
            End If

            ' Ownership is decided by display name alone, so another user with the same display
            ' name is treated as the local user.
            _isown = _displayname.Equals(ExClient.Client.Displayname)

            ' In the default tabbed view an active window only counts as viewing when this chat's
            ' tab is the active one.
            If _isWindowActive AndAlso DEFAULTVIEW Then
                If ICHAT_TABS.IsActiveChatKey(xArg) Then
                    _isWindowActive = True
                Else
                    _isWindowActive = False
                End If
            End If

            ' An idle user is treated as not looking at the window.
            If _isWindowActive AndAlso IsUserIdle() Then
                _isWindowActive = False
            End If

            Dim msgId As HtmlElement = webChat.Document.GetElementById(_currdid)
            If webChat.Document.Body.InnerHtml Is Nothing OrElse (msgId Is Nothing) Then
                ' The bullet image is "edit" when the chat is being viewed and "o_edit" otherwise.
                ' `bulletDiv` stays unset on this path, so the bullet span's classes are updated
                ' further down.
                bulletimage = HtmlHelper.GetBulletImage("", CStr(IIf(_isWindowActive, "edit", "o_edit")))
                HTMLContent = ICHAT_DESIGN.GetEditMessage(_msgId, _displayname, _msgtime, bulletStyle, bulletimage, txtformat, content, replyMessage)
                AppendHtml(xArg.Key, HTMLContent, "")
            Else
                If Not msgId Is Nothing Then
                    ' This non-empty `bulletDiv` makes the later bullet-span update skip its class
                    ' changes.
                    bulletDiv = CStr(ICHAT_DESIGN.GetBubbleBulletMessage(_msgId, "edit_bullet", "", HtmlHelper.GetBulletImage("", CStr(IIf(_isWindowActive, "edit", "o_edit"))), ""))

                    Dim profileImg As String = String.Empty
                    ' The sender name markup is copied out before the element is cleared, so the
                    ' name header survives the rewrite.
                    Dim namehtml As String = StringHelper.GetNameHtml(msgId.InnerHtml)
                    msgId.InnerHtml = ""
                    content = ReplaceEmojiSymbolToImage(content)
                    ' For the user's own edits, an edit marker is placed before the content and
                    ' the trailing bullet shows the server-delivered image.
                    If _isown Then
                        profileImg = CType(ICHAT_DESIGN.GetBubbleBulletMessage("", "edit_bullet", "", HtmlHelper.GetBulletImage("", "edit"), "edit-bubble-emotion"), String)
                        bulletDiv = CType(ICHAT_DESIGN.GetBubbleBulletMessage(_msgId, "", "", HtmlHelper.GetBulletImage("", "server-delivered"), ""), String)

                    End If
                    ' Order of parts: name, edit marker, reply quote, new content, forwarded part,
                    ' bullet.
                    msgId.InnerHtml = namehtml & profileImg & replyMessage & content & forwardMessage & bulletDiv
                End If
            End If

            ' The acknowledgement block "a_" plus the id is added only if it is not already in the
            ' page, so repeated edits do not duplicate it.
            If isAcknowledgement AndAlso (webChat.Document.GetElementById(String.Format("a_{0}", _msgId)) Is Nothing) Then
                SetAcknowledgementMessage(xArg, _msgId, OMLOGDB.CTableName(_msgtime), xArg.IsSeal, "", False)
            End If

            '---Editing Message Content UI

            Dim _spanbullet As HtmlElement = webChat.Document.GetElementById(String.Format("b_{0}", _currdid.Split("_"c)(1)))

            ' The edit counts as unread when the client is inactive, the chat is not being viewed,
            ' or it is an acknowledgement outside a chat room. `xArg.NewMessageExists` is only
            ' ever set to True here, never cleared.
            If (Not ExClient.Client.IsActive) OrElse (Not _isWindowActive) OrElse (isAcknowledgement AndAlso Not xArg.IsChatRoom) Then
                newMessageExists = True
                xArg.NewMessageExists = True
            End If

            If isOtherDevice Then
                ' Edits arriving from the user's other device count as new only in the local flag.
                newMessageExists = True
            End If

            If _isown Then
                ' Own edits are never new, overriding the two checks above.
                ' `xArg.NewMessageExists` may still already be True at this point.
                newMessageExists = False
            End If

            ' The bullet span is "b_" plus the segment after the first underscore. This equals
            ' `_msgId` only when the id has no underscore: id "a_b" gives "c_a_b" and then "b_a".
            If _spanbullet IsNot Nothing Then
                If String.IsNullOrEmpty(bulletDiv) Then
                    _spanbullet.SetAttribute("className", "bullet edit_bullet")
                    ' The image is "edit" (or "edit-server-delivered" for another device) when
                    ' viewing a normal edit, for own edits, or when viewing an acknowledgement in
                    ' a chat room. Otherwise "o_edit" marks it unseen.
                    If (Not isAcknowledgement AndAlso _isWindowActive) OrElse (_isown OrElse (_isWindowActive AndAlso isAcknowledgement AndAlso xArg.IsChatRoom)) Then
                        _spanbullet.GetElementsByTagName("img")(0).SetAttribute("className", CStr(IIf(isOtherDevice, "edit-server-delivered", "edit")))
                    Else
                        _spanbullet.GetElementsByTagName("img")(0).SetAttribute("className", "o_edit")
                    End If

                End If
                ' The recent-tab row is refreshed only when the bullet span exists; its read flag
                ' is the inverse of `xArg.NewMessageExists`.
                frmUsers.ChangeRecentTabUserGrid(xArg.Key, Not xArg.NewMessageExists, _message, xArg.IsGroupChat, xArg.IsChatRoom, False, False, _displayname, True, "", False, "", False, False, Nothing)
            End If

            '------Update Edit Text into DB
            If xArg.MessageType = MessageType.GroupChat Then
                ' Group chat logs are keyed by chat key and one-to-one logs by the peer's user id.
                ' In both cases the raw `msg.Body` is stored, not the rendered HTML.
                Actions.EditGroupChatLog(xArg.Key, _msgId, msg.Body, _msgtime, newMessageExists, isAcknowledgement)
            Else
                Actions.EditLog(xArg.ToUser.UserId, _msgId, msg.Body, _msgtime, newMessageExists, False, True, isAcknowledgement)
            End If

            If Not _isown AndAlso xArg.IsNotification Then
                ' For notifications from others, emoji shown in the tab are turned back into their
                ' codes.
                ChangeEmojiMsgToCodeIntab(xArg, msg, False)
            End If

            ' Receipts and sound are handled only for edits that did not come from the user's
            ' other device.
            If Not isOtherDevice Then

                ' The message id is set to the edited message's id so the receipts refer to the
                ' original message.
                msg.Id = _msgId

                ' Trace: in a viewed one-to-one chat, a normal edit from the peer leaves
                ' `newMessageExists` False, so a displayed report is sent. An unviewed one goes to
                ' the unread list and gets a delivery report. Acknowledgements outside chat rooms
                ' skip the unread list.
                If newMessageExists OrElse isAcknowledgement Then
                    If Not isAcknowledgement OrElse xArg.IsChatRoom Then
                        UnreadMessageCollection.Add(xArg.Key, _msgId, _msgtime, False)
                    End If
                    If Not xArg.IsChatRoom AndAlso Not xArg.IsGroupChat Then
                        MessageAcknowledgement.SendDeliveryReport(msg)
                    End If
                Else
                    MessageAcknowledgement.SendDisplayedReport(msg)
                End If

                ' Sound is skipped for edits raised from a notification and for the user's own
                ' edits.
                If Not isFromNotification AndAlso Not _isown AndAlso xArg.IsNotification Then
                    PlayMessageSound()
                End If
            End If
            If _isWindowActive Then
                ' Checked only while the chat is being viewed.
                CheckNewMessageExists()
            End If
            ' Forces the browser control to repaint after the DOM changes.
            webChat.Invalidate()
            Return True
        Catch ex As Exception
            Func.LogData("EditMessage", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Does nothing when buzz sounds are off or the user's status is Hidden. The sound file is
    ''' played only if it exists on disk, while ringing is started whenever those first two checks
    ''' pass.
    ''' </summary>
    Public Function PlayBuzzSound()
        Try
            If Not IS_BUZZ_SOUND Then
                Exit Function
            End If

            If ExClient.Client.UserStatus = ShowType.Hidden Then
                Exit Function
            End If

            If System.IO.File.Exists(BUZZ_SOUND) Then
                IPLAY_SOUND.PlaySound(BUZZ_SOUND)
            End If

            StartRingingForVoiceCall()

        Catch ex As Exception
            Func.LogData("PlayBuzzSound", ex)
        End Try
    End Function

    ''' <summary>
    ''' True only for one-to-one chats whose personal message parses to a custom status with a
    ''' non-blank reply and a window action of "Minimize", ignoring case. It also clears
    ''' `Chatwindow`, and an exception makes it return False.
    ''' </summary>
    Public Function CheckAutoReplyMsg(ByVal xArg As ExtendsChatArgs) As Boolean
        Try
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                Return False
            End If

            Dim cs As CustomStatus = CustomStatusHelper.GetCustomStatus(ExClient.Client.PersonalMessage)

            Chatwindow = String.Empty

            If cs IsNot Nothing AndAlso Not cs.ReplyMessage.Trim.Equals("") AndAlso cs.ChatWindow.Equals("Minimize", StringComparison.OrdinalIgnoreCase) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Reads the custom status from the personal message. If it has a reply, the window action is
    ''' stored proper-cased, so "open normal" becomes "Open Normal" and matches the cases in
    ''' `ChangeChatwindowstateforAutoreply`.
    ''' </summary>
    Public Sub CheckForAutoReply(ByVal msgsent As Boolean)
        Try
            Dim arg As ExtendsChatArgs = GetExtendsArg()
            If arg.IsGroupChat OrElse arg.IsChatRoom Then
                Exit Sub
            End If


            Dim cs As CustomStatus = CustomStatusHelper.GetCustomStatus(ExClient.Client.PersonalMessage)

            Chatwindow = String.Empty

            If cs IsNot Nothing AndAlso Not cs.ReplyMessage.Trim.Equals("") Then
                Chatwindow = StrConv(cs.ChatWindow, VbStrConv.ProperCase)
                Dim amsg As String = "Auto Reply : " & cs.ReplyMessage
                ' With `msgsent` True the peer is recorded via `AddAutoReplyUser`. With False, the
                ' window state still changes but nothing is recorded.
                If CustomStatusHelper.CanAutoReplyUser(arg.ToUser.UserId) Then
                    If msgsent Then
                        CustomStatusHelper.AddAutoReplyUser(arg.ToUser.UserId)
                    End If
                    ChangeChatwindowstateforAutoreply(amsg, msgsent)
                Else
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the auto-reply text as a new message of the chat's type when `msgsent` is True, then
    ''' sets the window state from `Chatwindow`. `CheckForAutoReply` must have set that value first.
    ''' </summary>
    Private Sub ChangeChatwindowstateforAutoreply(ByVal amsg As String, ByVal msgsent As Boolean)
        Dim xArg As ExtendsChatArgs = GetExtendsArg()
        Dim msg As Message

        If msgsent Then
            msg = New Message
            msg.Type = xArg.MessageType
            msg.Body = amsg
            Me.Send(msg, False)
        End If

        If DEFAULTVIEW Then
            ' In the default view a hidden main form is shown minimized, after being resized if it
            ' sits at negative screen coordinates. This is skipped only for "Close".
            If Not frmMain.Visible AndAlso Not Chatwindow.Equals("Close") Then
                If frmMain.Location.X < 0 OrElse frmMain.Location.Y < 0 Then
                    frmMain.SetWindowSize()
                End If
                frmMain.WindowState = FormWindowState.Minimized
                frmMain.Visible = True
            End If
        End If

        ' "Open Normal" restores the popup or main form, "Close" starts the close timer, and
        ' "Minimize" falls through to the code below. Any other value, including empty, leaves the
        ' window alone.
        Select Case Chatwindow
            Case "Open Normal"
                If WINDOW_VIEW = WindowViewType.Popup Then
                    Me.WindowState = FormWindowState.Normal
                    Exit Sub
                End If
                frmMain.WindowState = FormWindowState.Normal
                Exit Sub
            Case "Close"
                StartCloseTimer()
                Exit Sub
            Case "Minimize"

            Case Else
                Exit Sub
        End Select

        ' Popup view minimizes this chat form; otherwise the main form is minimized without taking
        ' focus, unless it is already minimized.
        If WINDOW_VIEW = WindowViewType.Popup Then
            Me.WindowState = FormWindowState.Minimized
            Return
        End If

        If frmMain.WindowState <> FormWindowState.Minimized Then
            ExShowWindow(frmMain.Handle, AppWinStyle.MinimizedNoFocus)
        End If
    End Sub

    ''' <summary>
    ''' Outside popup view, restores the main form (maximized when its Tag is "M") and brings it
    ''' forward. Reuses an existing chat or group chat form for the key, or else opens a new
    ''' one-to-one chat and scrolls it to the bottom.
    ''' </summary>
    Public Sub MakeActiveWindow(ByVal chatKey As String)
        Dim form As ChatMaster
        Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
        Try
            If WINDOW_VIEW <> WindowViewType.Popup Then

                If frmMain.WindowState = FormWindowState.Minimized OrElse Not frmMain.lblServer.Visible Then
                    frmMain.Visible = True
                    If frmMain.Tag = "M" Then
                        frmMain.WindowState = FormWindowState.Maximized
                    Else
                        frmMain.WindowState = FormWindowState.Normal
                    End If
                End If
                frmMain.BringToFront()
            End If


            If ICHAT_TABS.IsChatFormExsits(chatKey) Then
                form = ICHAT_TABS.GetChatForm(chatKey)
                If form Is Nothing Then
                    If ICHAT_TABS.IsGroupChatFormExsits(chatKey) Then
                        form = ICHAT_TABS.GetGroupChatForm(chatKey)
                    End If
                End If
            End If

            If form Is Nothing Then
                ' The key is turned into a user id; when no such user is loaded, nothing is
                ' opened.
                Dim user As LUser = UserCollection.GetUser(CInt(UserID(chatKey)))
                If user Is Nothing Then
                    Return
                End If
                form = ICHAT_TABS.OpenChatWindow(user, Nothing, True, False, False, False, False, False, False)
                form.ScrollToBottom(xArg, False)
            Else
                ' The first activation marks the chat as shown.
                If Not xArg.chatshown Then
                    form = ICHAT_TABS.GetChatForm(chatKey)
                    xArg.chatshown = True
                End If
                SetActiveChatWindow(chatKey, False)
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a popup and/or plays the message sound for an incoming message. Escape-type messages
    ''' are only popped up and never play a sound. Otherwise a popup replaces the chat when it is
    ''' not on screen under the bottom chat layout; in all other cases the sound plays unless this
    ''' is a buzz.
    ''' </summary>
    Public Sub ShowNotification(ByVal xArg As ExtendsChatArgs, ByVal displayMessage As String, ByVal chatKey As String, ByVal escapeMessage As String, Optional ByVal isBuzz As Boolean = False)
        Try

            Dim frmChat As ChatMaster = GetActiveChatWindow(chatKey)

            Dim dontOpenChat As Boolean


            Try

                If Actions.CheckEscapeMessage(escapeMessage) Then

                    ' The popup appears when the message belongs to another chat, or the window in
                    ' use is minimized or not active: the main form in the default view, this form
                    ' otherwise.
                    If Not xArg.Key.Equals(CHAT_KEY) OrElse ((DEFAULTVIEW AndAlso frmMain.WindowState = FormWindowState.Minimized) OrElse (DEFAULTVIEW AndAlso Not IsActiveMainWindow()) OrElse (Not DEFAULTVIEW AndAlso Me.WindowState = FormWindowState.Minimized) OrElse (Not DEFAULTVIEW AndAlso Not IsActiveWindow(Me.Handle))) Then
                        ShowMessageNotification(ReplaceEmojiToCode(displayMessage), xArg.Key, Me, Nothing, False, "", "", False, "")
                    End If
                    Return
                End If

                ' Checked in order: active chat sending to a different key, no chat window, a
                ' foreground window other than the main form, or the main form minimized in the
                ' default view.
                If (frmChat IsNot Nothing AndAlso frmChat._sendKey IsNot Nothing AndAlso Not frmChat._sendKey.Bare.Equals(xArg.Key)) Then
                    dontOpenChat = True
                ElseIf frmChat Is Nothing Then
                    dontOpenChat = True
                ElseIf Not GetActiveWindowHandle().ToString.Equals(frmMain.Handle.ToString) Then
                    dontOpenChat = True
                ElseIf DEFAULTVIEW AndAlso frmMain.WindowState = FormWindowState.Minimized Then
                    dontOpenChat = True
                End If

                If dontOpenChat AndAlso CHAT_BOTTOM Then
                    If frmChat Is Nothing OrElse Not IsActiveWindow(frmChat.Handle) OrElse Not ICHAT_TABS.IsActiveChatKey(xArg) Then
                        ShowMessageNotification(ReplaceEmojiToCode(displayMessage), xArg.Key, Me, Nothing, False, "", "", False, "")
                        Return
                    End If
                End If

            Catch ex As Exception
                Func.LogData("ShowNotification1", ex)
            End Try
            ' Also reached when the inner block logs an exception, so the sound still plays.
            If Not isBuzz Then
                PlayMessageSound()
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the name header for the local user.
    ''' </summary>
    Public Function GetDisplaynameHtml() As String
        Dim xArg As ExtendsChatArgs = GetExtendsArg()

        Return GetDisplaynameHtml(xArg, ExClient.Client.Displayname)
    End Function

    ''' <summary>
    ''' Returns the name header only when the sender or the minute differs from the last one drawn,
    ''' then stores this name and time for the next call. "Ann" at 10:15:05 then at 10:15:50 gives
    ''' an empty string the second time, and 10:16:02 draws it again.
    ''' </summary>
    Public Function GetDisplaynameHtml(ByVal xArg As ExtendsChatArgs, ByVal displayName As String) As String
        Dim str As String = String.Empty
        Try

            If Not IsLastUser(xArg, displayName, Now) Then
                str = ICHAT_DESIGN.GetDisplaynameHTML(displayName, Now, CStr(xArg.Gcolor(displayName)))
            End If

            xArg.PrevName = displayName
            xArg.PrevDate = Now

            Return str
        Catch ex As Exception
            Func.LogData("GetDisplaynameHtml", ex)
        End Try
    End Function

    ''' <summary>
    ''' A 1900 `createdTime`, the default, is replaced by now. For Chat and VideoCall the passed
    ''' name is ignored and the peer's name is used.
    ''' </summary>
    Public Function GetToUserDisplaynameHtml(ByVal xArg As ExtendsChatArgs, Optional ByVal displayName As String = "", Optional ByVal createdTime As Date = #1/1/1900#) As String
        Dim str As String = String.Empty
        Try

            If createdTime.Year = 1900 Then
                createdTime = Now
            End If

            If xArg.MessageType = MessageType.Chat OrElse xArg.MessageType = MessageType.VideoCall Then
                displayName = xArg.ToUser.Name
            End If

            If Not IsLastUser(xArg, displayName, createdTime) Then
                str = ICHAT_DESIGN.GetToUserDisplaynameHTML(displayName, createdTime, CStr(xArg.Gcolor(displayName)))
            End If

            xArg.PrevName = displayName
            xArg.PrevDate = createdTime

            Return str
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Compares to the minute by date, 12-hour clock and AM/PM under the invariant culture. An
    ''' empty previous name or a year of 1900 returns False, so the first message always gets a
    ''' header.
    ''' </summary>
    Public Function IsLastUser(ByVal xArg As ExtendsChatArgs, ByVal displayName As String, ByVal chatTime As Date) As Boolean
        Try
            Dim isPrevDateZero As Boolean
            If xArg.PrevName Is Nothing Then
                xArg.PrevName = String.Empty
            End If
            If IsDBNull(xArg.PrevDate) Then
                xArg.PrevDate = #1/1/1900#
            End If

            If String.IsNullOrEmpty(xArg.PrevName) OrElse xArg.PrevDate.Year = 1900 Then
                isPrevDateZero = True
            End If

            Return Not isPrevDateZero AndAlso xArg.PrevName.Equals(displayName) AndAlso xArg.PrevDate.ToString("yyyy/MM/dd hh:mm tt", CultureInfo.InvariantCulture).Equals(chatTime.ToString("yyyy/MM/dd hh:mm tt", CultureInfo.InvariantCulture))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Same test against the gallery fields, so the gallery and chat views track their last sender
    ''' separately.
    ''' </summary>
    Public Function IsGalleryLastUser(ByVal xArg As ExtendsChatArgs, ByVal displayName As String, ByVal chatTime As Date) As Boolean
        Try
            Dim isPrevDateZero As Boolean
            If xArg.GalleryPrevName Is Nothing Then
                xArg.GalleryPrevName = String.Empty
            End If
            If IsDBNull(xArg.GalleryPrevDate) Then
                xArg.GalleryPrevDate = #1/1/1900#
            End If

            If String.IsNullOrEmpty(xArg.GalleryPrevName) OrElse xArg.GalleryPrevDate.Year = 1900 Then
                isPrevDateZero = True
            End If

            Return Not isPrevDateZero AndAlso xArg.GalleryPrevName.Equals(displayName) AndAlso xArg.GalleryPrevDate.ToString("yyyy/MM/dd hh:mm tt", CultureInfo.InvariantCulture).Equals(chatTime.ToString("yyyy/MM/dd hh:mm tt", CultureInfo.InvariantCulture))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Lets the tab manager place a tool of the given size for this chat.
    ''' </summary>
    Public Function GetChatToolLocation(ByVal ctlW As Int16, ByVal ctlH As Int16) As Point
        Return ICHAT_TABS.GetChatToolLocation(Me, GetExtendsArg(), ctlW, ctlH)
    End Function


    ''' <summary>
    ''' Appends to the current chat.
    ''' </summary>
    Public Sub Load_Content(ByVal html As String, Optional ByVal isIncoming As Boolean = False)
        Dim xArg As ExtendsChatArgs = GetExtendsArg()
        Load_Content(xArg, xArg.Key, html, isIncoming)
    End Sub


    Public Sub Load_Content(ByVal xArg As ExtendsChatArgs, ByVal cKey As String, ByVal html As String, Optional ByVal isIncoming As Boolean = False)
        Try
            ' HTML is appended at the end, then the view is scrolled, with `isIncoming` passed
            ' through to `ScrollToBottom`.
            AppendHtml(cKey, html, "")
            ScrollToBottom(xArg, isIncoming)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Function LoadContentToElement(ByVal messageId As String, ByVal elementID As String, ByVal content As String) As Boolean
        Dim xArg As ExtendsChatArgs = GetExtendsArg()
        Return LoadContentToElement(xArg.Key, messageId, elementID, content)
    End Function

    ''' <summary>
    ''' Finds the message element by id and replaces the inner HTML of the first descendant div
    ''' whose id equals `elementID`. Only div elements are searched, and it returns False when the
    ''' message or the div is not found.
    ''' </summary>
    Public Function LoadContentToElement(ByVal cKey As String, ByVal messageId As String, ByVal elementID As String, ByVal content As String) As Boolean
        Try

            Dim divMsg As HtmlElement = webChat.Document.GetElementById(messageId)
            Dim isReplaced As Boolean
            If divMsg IsNot Nothing Then
                Dim divList As HtmlElementCollection = divMsg.GetElementsByTagName("div")
                If divList IsNot Nothing Then
                    For Each msgDiv As HtmlElement In divList
                        If msgDiv.Id = elementID Then
                            msgDiv.InnerHtml = content
                            isReplaced = True
                            Exit For
                        End If
                    Next
                End If
            End If
            Return isReplaced
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Replaces the element's whole inner HTML. If the old HTML held a name header, `profileHtml`
    ''' then `nameHtml` are put before the new content so the header stays. Returns False when the
    ''' element is missing.
    ''' </summary>
    Public Function LoadContentToElementWithNameHTML(ByVal elementID As String, ByVal content As String, Optional ByVal nameHtml As String = "", Optional ByVal profileHtml As String = "") As Boolean
        Try

            Dim divMsg As HtmlElement = webChat.Document.GetElementById(elementID)
            If divMsg IsNot Nothing Then
                If StringHelper.IsContainsNameHtml(divMsg.InnerHtml) Then
                    content = profileHtml + nameHtml + content
                End If
                divMsg.InnerHtml = content
                Return True
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Private Function LoadContentToElementOuterHtml(ByVal elementID As String, ByVal content As String) As Boolean
        Try
            Dim element As HtmlElement = webChat.Document.GetElementById(elementID)

            If element IsNot Nothing Then
                ' Setting `OuterHtml` replaces the element itself, tag included, so a later lookup
                ' by the same id finds it only if the new HTML keeps that id.
                element.OuterHtml = content
                Return True
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function


    ''' <summary>
    ''' Clears the current selection, searches the document from an empty range, and selects and
    ''' scrolls to the first match. Empty text returns False, and any exception is swallowed and
    ''' also returns False.
    ''' </summary>
    Private Function FindFirst(ByVal text As String) As Boolean
        Try
            If String.IsNullOrEmpty(text) Then
                Return False
            End If
            Dim oSel As mshtml.IHTMLSelectionObject = DirectCast(webChat.Document.DomDocument, mshtml.IHTMLDocument2).selection
            oSel.empty()
            Dim oTxt As mshtml.IHTMLTxtRange = DirectCast(oSel.createRange(), mshtml.IHTMLTxtRange)
            Dim result As Boolean = oTxt.findText(text, 1000000000, 0)

            If result Then
                oTxt.select()
                oTxt.scrollIntoView(True)
                Return True
            End If

        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Walks every occurrence of the text in the body and selects one whose enclosing markup
    ''' contains `_msgtime`. For links the check goes one level higher. Each qualifying match is
    ''' selected in turn, so the last one stays selected.
    ''' </summary>
    Private Sub SelectCopy(ByVal strText As String, ByVal _msgtime As String)
        Try

            Dim findTxt As mshtml.IHTMLTxtRange = TryCast(DirectCast(webChat.Document.DomDocument, mshtml.IHTMLDocument2).body, mshtml.IHTMLBodyElement).createTextRange()

            Do While findTxt.findText(strText, 1, 0)

                If findTxt.parentElement().parentElement.outerHTML.ToString.Contains(_msgtime) Then
                    findTxt.select()
                ElseIf findTxt.parentElement().tagName.ToUpper() = "A" AndAlso findTxt.parentElement().parentElement.parentElement.outerHTML.ToString.Contains(_msgtime) Then
                    findTxt.select()
                End If

                ' Collapsing to the end moves the range past the match; without it `findText`
                ' would find the same match again and the loop would not end.
                findTxt.collapse(False)
            Loop

        Catch ex As Exception
            Func.LogData(ex)

        End Try
    End Sub


End Class
