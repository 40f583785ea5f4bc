' Handles the reply, forward and acknowledgement actions for a message selected in the embedded
' chat browser, and keeps a per-conversation queue of incoming messages. Each menu action starts
' from GetSelectMessageDetails, which reads the active HTML element and its ancestors into a
' SelectMessageArg. The reply and forward actions then strip that content of markup before handing
' it to another window or dialog. Message ids on the page follow one scheme: the message row is
' "c_" plus the id, its acknowledgement bullet "a_" plus the id, and its status button "b_" plus
' the id. The acknowledgement handlers use those ids to update the page through InvokeScript and
' then report the change through Actions and MessageAcknowledgement.
Imports System.Drawing.Imaging
Imports System.Threading
Imports Microsoft.VisualBasic.PowerPacks
Imports NAudio.Wave
Imports OM.Client
Imports OM.Common
Imports OM.DragDrop
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports OM.Plugin
Imports OM.RD
Imports OM.Snip
Imports OM.User
Imports System.Web
Imports Newtonsoft.Json
Imports System.Windows.Forms.HtmlElement
Imports OM.ChatCommands
Imports TortaTro.BrowserHelper
Imports TortaTro.MicrosoftTranslatorAuthentication

Partial Public Class ChatMaster : Inherits Details



#Region "Queue Data processing"

#End Region

#Region "WebChat channel message reply"
    ''' <summary>
    ''' Reply privately
    ''' </summary>
    Private Sub ReplyPrivatelyMessage()
        Try
            ' Nothing is done unless a message element was first made active, since every later
            ' step reads from _activeElement.
            If _activeElement Is Nothing Then
                Return
            End If
            ' If the current window is editing a message, that edit is cancelled before the reply
            ' moves focus to another window.
            Dim xArg1 As ExtendsChatArgs = GetExtendsArg()
            If Not String.IsNullOrEmpty(xArg1._editmsgid) Then
                CancelEditMessage()
            End If

            Dim element = GetSelectMessageDetails()
            ' The reply goes to the message author's one-to-one window, found by matching the
            ' author's display name against UserCollection.
            Dim cm = Actions.OpenChatWindow(UserCollection.GetUserByName(element.DisplayName), True, False)
            Dim xArg As ExtendsChatArgs

            ' The reply state on the target window's xArg is only set when a window came back;
            ' otherwise the reply is dropped after the text is cleaned.
            If (cm IsNot Nothing) Then
                xArg = cm.GetXArg()
            End If

            Dim replyMessageID As String = String.Empty
            Dim displayName As String = String.Empty
            Dim replyTitle As String = String.Empty
            Dim messageDate As String = String.Empty

            Dim msg As String = _activeElement.InnerHtml
            Dim classType = _activeElement.GetAttribute("classname").ToLower()

            If msg Is Nothing Then
                msg = String.Empty
            End If

            If Not element.IsValid Then Exit Sub

            msg = element.Content
            displayName = element.DisplayName

            ' The private key defaults to the user id of the current conversation. For a chat room
            ' or group chat it becomes the conversation key instead, and a title is added so the
            ' reply label can show where the quoted message came from.
            Dim replyprivatekey As String = UserID(xArg1.Key)
            If (xArg1.IsChatRoom) Then
                replyTitle = xArg1.ChatRoomTitle
                replyprivatekey = xArg1.Key
            ElseIf (xArg1.IsGroupChat) Then
                replyTitle = BrowserHelper.CreateGroupChatTitleFromDB(xArg1.Key, Nothing)
                replyprivatekey = xArg1.Key
            End If

            replyMessageID = element.OrgMessageID
            ' A forwarded message is replied to by the id of the original it wraps (ParentID)
            ' rather than by the id of the forward itself.
            If element.IsForward AndAlso (Not String.IsNullOrEmpty(element.ParentID)) Then
                replyMessageID = element.ParentID
            End If
            messageDate = element.MessageDate
            Dim isFile = element.IsFile

            ' The cleanup below runs in a fixed order and is repeated in mnuForwardMessage_Click.
            ' Highlight spans are removed first, and line breaks are normalised to CRLF before the
            ' CRLF-plus-emotion-DIV pattern is matched.
            If msg.ToLower.Contains("id=""highlight_span") Then
                msg = StringHelper.RemoveHighlightSpanTag(msg)
            End If
            msg = StringHelper.ReplaceVblfToVbcrlf(msg)
            msg = msg.Replace(ControlChars.CrLf & "<DIV class=emotion>", "<DsIV class=emotion>")

            ' Emoji images become symbols, and PRE wrappers, nested reply blocks, BR/GT/LT
            ' entities and anchors are removed, so only plain text reaches the reply label.
            msg = StringHelper.ReplaceEmojiImgToSymbol(StringHelper.GetHtmlDocument(msg))
            msg = StringHelper.ReplacePREToEmpty(msg)
            msg = StringHelper.ReplaceReplyMessageToEmpty(msg)
            msg = StringHelper.ReplaceBRamp(msg)
            msg = StringHelper.ReplaceGTamp(msg)
            msg = StringHelper.ReplaceLTamp(msg)
            msg = Pathing.RemoveAnchorTag(msg)
            If isFile Then
                Dim url = msg
                Try
                    url = New Uri(msg).LocalPath
                Catch ex As Exception
                End Try
                msg = url
            End If
            If (cm IsNot Nothing) Then
                ' These fields are stored on the target window's xArg so its send path knows a
                ' reply is pending. HideReplyMessage clears isreply again.
                xArg.replymessageID = replyMessageID
                xArg.replydisplayName = displayName
                xArg.replymessageDate = messageDate
                xArg.replyisFile = isFile
                xArg.isreply = True
                xArg.replycontent = msg

                cm.ShowReplyMessage(replyMessageID, displayName, msg, messageDate, isFile, True, replyTitle, replyprivatekey)
                ' Focus moves to the target window's send box so the user can type the reply at
                ' once.
                cm.SetSendFocus(False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Display Reply Message for sending message
    ''' </summary>
    ''' <param name="replyMessageID"></param>
    ''' <param name="displayName"></param>
    ''' <param name="message"></param>
    ''' <param name="messageDate"></param>
    ''' <param name="isreplyprivately"></param>
    ''' <param name="isFile"></param>
    ''' <remarks></remarks>
    Public Sub ShowReplyMessage(replyMessageID As String, displayName As String, message As String, messageDate As String, Optional isFile As Boolean = False, Optional isreplyprivately As Boolean = False, Optional replyprivatelytitle As String = "", Optional replyprivatekey As String = "")
        Try
            ' The reply control is created lazily, docked at the top of the send panel, and its
            ' close button is wired to HideReplyMessage. On reuse, HideFile clears any file
            ' preview left from an earlier reply.
            If _replyControl Is Nothing Then
                _replyControl = New ReplyMessage
                _replyControl.Dock = DockStyle.Top
                AddHandler _replyControl.CloseReply, AddressOf HideReplyMessage
                pnlSendContainer.Controls.Add(_replyControl)
            Else
                _replyControl.HideFile()
            End If

            _replyControl.Tag = replyMessageID
            If isreplyprivately Then
                ' A private reply shows the author and source together, for example "Alice .
                ' Project Room".
                _replyControl.lblName.Text = displayName + " . " + replyprivatelytitle
            Else
                _replyControl.lblName.Text = displayName
            End If
            _replyControl.lblMessage.Text = message
            _replyControl.ReplyPrivateKey = replyprivatekey
            _replyControl.MessageDate = messageDate
            'messageColor
            Dim messageColor As String = String.Empty

            Dim replyArg = GetExtendsArg()
            ' Only group chats and chat rooms colour the author name, using the colour looked up
            ' for the unescaped display name; one-to-one chats pass an empty colour.
            If replyArg.IsGroupChat OrElse replyArg.IsChatRoom Then
                messageColor = replyArg.Gcolor(StringHelper.DecodeEscapeSingleQuotes(displayName))
            End If
            _replyControl.SetColor(replyArg.IsGroupChat OrElse replyArg.IsChatRoom, messageColor)

            ' For a file, the message text is the local path or src worked out by the caller, and
            ' it is handed to the control to show the file.
            If isFile Then
                _replyControl.AssignFile(message)
            End If
            _replyControl.SetColor(ICHAT_DESIGN.GetReplyMessageColor(True))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Remove Reply Message control
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub HideReplyMessage()
        Try
            ' Does nothing when no reply is shown, so calling it twice is harmless.
            If _replyControl Is Nothing Then
                Return
            End If
            ' The handler is detached and the control removed and disposed before the field is
            ' cleared, so the closed control keeps no link back to this form. A later
            ' ShowReplyMessage then builds a fresh one.
            RemoveHandler _replyControl.CloseReply, AddressOf HideReplyMessage
            pnlSendContainer.Controls.Remove(_replyControl)
            _replyControl.Dispose()
            _replyControl = Nothing
            ' Clearing isreply and _replyControl makes GetReplyJsonMessage return outgoing text
            ' unchanged until another reply is started.
            GetExtendsArg.isreply = False
            ClearWaterText()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Get new message that is appended reply message json data
    ''' </summary>
    ''' <param name="newMessage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetReplyJsonMessage(newMessage As String) As String
        Try
            ' With no pending reply, the outgoing text passes through unchanged.
            If _replyControl Is Nothing Then
                Return newMessage
            End If
            ' The quoted text, author label, date, file flag and private key are all read back
            ' from the reply control, so the control is the single place the pending reply is
            ' kept.
            Dim replyMessage = StringHelper.ReplaceEmojiCodeToUniCode(_replyControl.lblMessage.Text)
            newMessage = StringHelper.GetReplyJsonMessage(newMessage, _replyControl.lblName.Text, _replyControl.MessageDate, replyMessage, _replyControl.IsFile, "", "", "", False, _replyControl.ReplyPrivateKey)
        Catch ex As Exception

        End Try
        ' Any exception leaves newMessage as it was passed in, so the message is still sent, just
        ' without the reply data.
        Return newMessage
    End Function

#End Region

#Region "WebChat Channel message forward"
    ''' <summary>
    ''' Get SelectMessageArg by htmlElementID
    ''' </summary>
    ''' <param name="ele"></param>
    ''' <returns></returns>
    Private Function GetSelectMessageDetails(ByVal ele As HtmlElement) As SelectMessageArg
        ' ret.IsValid stays False unless the element matches one of the recognised message shapes
        ' below. Because IsValid is set last, an exception in the middle also leaves the result
        ' invalid.
        Dim ret As New SelectMessageArg
        Try

            Dim msg As String = ele.InnerHtml
            Dim classType = ele.GetAttribute("classname").ToLower()

            Dim messageID As String = String.Empty
            Dim displayName As String = String.Empty
            Dim messageDate As String = String.Empty

            Dim isFile As Boolean = False

            If classType IsNot Nothing Then
                classType = classType.Trim()
            End If
            ' The default content is the inner HTML of the first PRE tag of the element.
            msg = StringHelper.GetFirstPreTagInnerHtml(ele)
            If msg Is Nothing Then
                msg = String.Empty
            End If

            ' For a forwarded message, the div descendants are searched. A "forward_message" div
            ' becomes the working element, and its great-grandparent's id, without "c_", is taken
            ' as ParentID. A "small_file" div makes its parent the working element, takes the
            ' image src as content and ends the search.
            If ele.InnerHtml.Contains("class=""forward_message""") Then
                'Get the untitle message box
                Dim untitleElems = ele.GetElementsByTagName("div")
                If untitleElems.Count > 0 Then
                    ret.IsForward = True

                    For Each subEle As HtmlElement In untitleElems
                        Select Case subEle.GetAttribute("classname")
                            Case "forward_message"
                                ele = subEle
                                msg = subEle.InnerText
                                If subEle.Parent.Parent.Parent IsNot Nothing Then
                                    ret.ParentID = subEle.Parent.Parent.Parent.GetAttribute("id")
                                End If

                                If Not String.IsNullOrEmpty(ret.ParentID) Then
                                    ret.ParentID = ret.ParentID.Replace("c_", "")
                                End If

                            Case "small_file"
                                ele = subEle.Parent()
                                isFile = True
                                msg = StringHelper.GetSrcInImgTag(subEle.InnerHtml)
                                Exit For
                        End Select
                    Next
                End If
                'Don't get all delete messsage or empty date time
            ElseIf msg Is Nothing OrElse msg.Contains("This message has been removed") Then
                Return ret
            End If

            If msg Is Nothing Then
                msg = String.Empty
            End If

            ' Any class list that contains notify_container is collapsed to that single name so
            ' the equality tests below match.
            If classType.Contains("notify_container") Then
                classType = "notify_container"
            End If

            ' Only message bodies, file names, forwards, notifications, emotion blocks, or anchors
            ' whose grandparent carries a message-body class are accepted.
            If ICHAT_DESIGN.IsMatchCss(classType) OrElse classType = "filename" OrElse classType = "forward_message" OrElse classType = "notify_container" OrElse classType.StartsWith("emotion") OrElse (ele.TagName.Equals("A") AndAlso ICHAT_DESIGN.IsMatchCss(ele.Parent.Parent.GetAttribute("classname").ToLower)) Then
                ' The un, id and tm attributes live on different levels depending on what was
                ' clicked. For an emotion DIV they are on its parent, for an anchor on its
                ' grandparent, and otherwise on the element itself.
                If classType.StartsWith("emotion") AndAlso ele.TagName = "DIV" Then
                    msg = ele.Parent.InnerHtml
                    displayName = ele.Parent.GetAttribute("un")
                    messageID = ele.Parent.GetAttribute("id")
                    messageDate = ele.Parent.GetAttribute("tm")
                ElseIf ele.TagName.Equals("A") Then
                    msg = ele.Parent.Parent.InnerText
                    displayName = ele.Parent.Parent.GetAttribute("un")
                    messageID = ele.Parent.Parent.GetAttribute("id")
                    messageDate = ele.Parent.Parent.GetAttribute("tm")
                Else
                    Dim str As String = ""
                    If ele.OuterHtml IsNot Nothing Then
                        str = ele.OuterHtml
                    End If
                    ' Content that holds an anchor but is not a reply container, and any
                    ' notification, is read as plain text from the first PRE tag instead of as
                    ' HTML.
                    If (msg.ToLower.Contains("</a") AndAlso Not str.Contains("class=""reply_container""")) OrElse classType = "notify_container" Then
                        msg = StringHelper.GetFirstPreTagInnerText(ele)
                    End If

                    displayName = ele.GetAttribute("un")
                    messageID = ele.GetAttribute("id")
                    ' An orghash attribute, when present, takes the place of the element id as the
                    ' message id.
                    If Not String.IsNullOrEmpty(ele.GetAttribute("orghash")) Then
                        messageID = ele.GetAttribute("orghash")
                    End If
                    messageDate = ele.GetAttribute("tm")
                    If ele.FirstChild IsNot Nothing Then
                        Dim uPhoto As HtmlElement = ele.FirstChild
                        ' The child that shows the file kind is found by position. If the first
                        ' child is the photo, the third child is checked, and if that (or the
                        ' first) is "message-data", the second child is used instead.
                        If uPhoto.GetAttribute("classname").ToLower.Contains("uphoto") AndAlso ele.Children.Count > 2 Then
                            uPhoto = ele.Children(2)
                        End If
                        If uPhoto.GetAttribute("classname").ToLower.Contains("message-data") AndAlso ele.Children.Count > 1 Then
                            uPhoto = ele.Children(1)
                        End If

                        Select Case uPhoto.GetAttribute("classname").ToLower.Trim
                            Case "file_container"
                                isFile = True
                                displayName = uPhoto.GetAttribute("un")
                                msg = StringHelper.GetSrcInImgTag(uPhoto.InnerHtml)
                                messageDate = uPhoto.GetAttribute("tm")
                            ' For inline files the author and time come from the row, and from the
                            ' file child when the row has none.
                            Case "file", "single_inline"
                                isFile = True
                                displayName = ele.GetAttribute("un")
                                If String.IsNullOrEmpty(displayName) Then
                                    displayName = uPhoto.GetAttribute("un")
                                End If
                                messageDate = ele.GetAttribute("tm")
                                If String.IsNullOrEmpty(messageDate) Then
                                    messageDate = uPhoto.GetAttribute("tm")
                                End If
                                msg = StringHelper.GetSrcInImgTag(ele.InnerHtml)
                        End Select
                    End If
                End If

                ret.DisplayName = displayName
                ret.Content = msg
                ret.MessageID = messageID
                ' Every "c_" in the id is removed, so "c_4711" gives OrgMessageID "4711".
                ' MessageID keeps the prefix so the row can still be found on the page.
                ret.OrgMessageID = messageID.Replace("c_", "")
                ret.MessageDate = messageDate
                ret.IsFile = isFile
                ret.IsValid = True
            End If
        Catch
        End Try
        Return ret
    End Function


    ''' <summary>
    ''' Get SelectMessageArg 
    ''' </summary>
    ''' <returns></returns>
    Private Function GetSelectMessageDetails() As SelectMessageArg
        Return GetSelectMessageDetails(_activeElement)
    End Function


    Private Sub mnuForwardMessage_Click(sender As Object, e As EventArgs) Handles mnuForwardMessage.Click
        Try
            If _activeElement Is Nothing Then
                Return
            End If
            Dim msg As String = String.Empty
            Dim messageid As String = String.Empty
            Dim displayname As String = String.Empty
            Dim messagedate As String = String.Empty
            Dim isfile As Boolean
            Dim element = GetSelectMessageDetails()

            If Not element.IsValid Then
                Return
            End If
            msg = element.Content
            displayname = element.DisplayName
            messageid = element.MessageID
            messagedate = element.MessageDate
            isfile = element.IsFile

            If msg.ToLower.Contains("id=""highlight_span") Then
                msg = StringHelper.RemoveHighlightSpanTag(msg)
            End If
            msg = StringHelper.ReplaceVblfToVbcrlf(msg)
            msg = msg.Replace(ControlChars.CrLf & "<DIV class=emotion>", "<DsIV class=emotion>")

            msg = StringHelper.ReplaceEmojiImgToSymbol(StringHelper.GetHtmlDocument(msg))
            msg = StringHelper.ReplacePREToEmpty(msg)
            msg = StringHelper.ReplaceReplyMessageToEmpty(msg)
            msg = StringHelper.ReplaceBRamp(msg)
            msg = StringHelper.ReplaceGTamp(msg)
            msg = StringHelper.ReplaceLTamp(msg)
            msg = Pathing.RemoveAnchorTag(msg)
            If isfile Then
                Dim url As String
                Try
                    url = New Uri(msg).LocalPath
                Catch ex As Exception
                End Try
                ' A file whose path does not exist on this machine cannot be forwarded, and the
                ' action ends without opening the dialog.
                If Not IO.File.Exists(url) Then Return
                msg = url
            End If
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            Dim filteredusers = frmMain.GetFilterUsersList()

            If String.IsNullOrEmpty(filteredusers) Then
                filteredusers = UserID(xArg.Key)
            Else
                filteredusers = String.Format("{0};{1}", filteredusers, UserID(xArg.Key))
            End If

            If Me.IsDisposed Then Return

            ' The row is highlighted in the page for as long as the modal forward dialog is open,
            ' and unhighlighted after the dialog closes.
            If Not String.IsNullOrEmpty(element.OrgMessageID) Then
                webChat.Document.InvokeScript("selectelement", New String() {messageid})
            End If
            ' toUserId stays 0 for chat rooms and group chats; only a one-to-one chat passes the
            ' partner's user id.
            Dim toUserId As Int64 = 0
            If Not xArg.IsChatRoom AndAlso Not xArg.IsGroupChat Then
                toUserId = xArg.ToUser.UserId
            End If
            Dim frm As New ForwardMessage
            displayname = StringHelper.DecodeEscapeSingleQuotes(displayname)
            Dim parentKey As String
            ' The parent key is the conversation key for rooms and groups. Otherwise it is the
            ' user id of the author, found by display name, and it stays unset when no user
            ' matches.
            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                parentKey = xArg.Key
            Else
                If Not String.IsNullOrEmpty(displayname) Then
                    Dim usx = UserCollection.GetUserByName(displayname)
                    If usx IsNot Nothing Then
                        parentKey = usx.UserId
                    End If
                End If
            End If


            frm.ParentKey = parentKey


            ' The dialog receives the id without "c_", while the select and unselect script calls
            ' use the prefixed row id.
            Dim newMsgID = messageid.Replace("c_", "")
            frm.Init(displayname, msg, messagedate, isfile, toUserId, newMsgID, element.IsHtml, "")

            frm.ShowDialog()

            frm.Dispose()

            webChat.Document.InvokeScript("unselectelement", New String() {messageid})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Function GetElementByID(ByVal id) As HtmlElement
        Dim ret As HtmlElement = Nothing
        Try
            ' Any exception from the document lookup yields Nothing rather than propagating.
            ret = webChat.Document.GetElementById(id)
        Catch ex As Exception
        End Try
        Return ret
    End Function

    Private Function IsSenderMessage(ByVal messageId As String, ByRef displayName As String) As Boolean
        Try
            Dim ret As Boolean = False
            ' The row is found as "c_" plus the id, so a bare message id is expected here.
            Dim element = GetElementByID(String.Format("c_{0}", messageId))
            If element IsNot Nothing Then
                Dim elementInfo = GetSelectMessageDetails(element)
                If elementInfo IsNot Nothing Then
                    ' displayName is filled with the author whenever the row is found, even when
                    ' the result is False. The result is True only when that author equals the
                    ' signed-in user's display name.
                    displayName = elementInfo.DisplayName
                    If elementInfo.DisplayName = Client.Displayname Then
                        ret = True
                    End If
                End If
            End If
            Return ret
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#End Region

#Region "WebChat Channel message acknowledgement"
    Private Sub picViewDesktop_ChangeUICues(sender As Object, e As UICuesEventArgs) Handles picViewDesktop.ChangeUICues

    End Sub

    Private Function GetMessageCount(ByVal xArg As ExtendsChatArgs) As Int16
        Try
            ' Any exception, for example a queue that is Nothing, is logged.
            Return xArg.MessageQueue.Count
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Sub AddMessage(ByVal xArg As ExtendsChatArgs, ByVal msg As Message)
        Try

            ' Enqueueing is done under _lock, which also guards dequeueing in WriteQueuePull.
            SyncLock _lock
                xArg.MessageQueue.Enqueue(msg)
            End SyncLock
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AddAndProcessMessage(ByVal xArg As ExtendsChatArgs, ByVal msg As Message)
        Try
            ' The count is taken before the enqueue, so only the call that finds an empty queue
            ' starts draining it. Later calls just enqueue while that drain runs. SyncLock is
            ' re-entrant on the same thread, so the nested locks in GetMessageCount, AddMessage
            ' and WriteQueuePull do not block here, and the whole drain, including PMessage
            ' handlers, runs while _lock is held.
            SyncLock _lock
                Dim qcount = GetMessageCount(xArg)
                AddMessage(xArg, msg)
                '' Minimize looping
                If qcount = 0 Then
                    ProcessMessageFromQueue(xArg)
                End If
            End SyncLock
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Protected Function WriteQueuePull(ByVal xArg As ExtendsChatArgs) As Message
        SyncLock _lock
            Try
                ' A missing or empty queue yields Nothing, which ends the drain loop in
                ' ProcessMessageFromQueue.
                If xArg.MessageQueue IsNot Nothing AndAlso xArg.MessageQueue.Count > 0 Then
                    Return xArg.MessageQueue.Dequeue()
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                LogData(ex)
            End Try
        End SyncLock
        Return Nothing
    End Function

    Public Sub ProcessMessageFromQueue(ByVal xArg As ExtendsChatArgs)

        Try
            ' Takes one message, raises PMessage for it, then calls itself again until the queue
            ' is empty, so the recursion depth equals the number of queued messages.
            Dim qCmd As Message = WriteQueuePull(xArg)
            If qCmd IsNot Nothing Then
                Try
                    RaiseEvent PMessage(qCmd)
                Catch ex As Exception
                    LogData(ex)
                End Try
                ProcessMessageFromQueue(xArg)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "WebChat Channel send printscreen"

    ''' <summary>
    ''' Both clipboard menu items send the same screen capture.
    ''' </summary>
    Private Sub mnuSendClipboardImage_Click(sender As Object, e As EventArgs) Handles mnuSendClipboardImage.Click, mnuSendClipboard.Click
        SendPrintScreen()
    End Sub

#End Region

    Public Sub SetTabColor(ByVal xArg As ExtendsChatArgs)
        ICHAT_TABS.SetTabColor(Me, xArg)
    End Sub

    Public Sub SetActiveColor(ByVal xArg As ExtendsChatArgs)
        Try
            ' In the default view nothing is changed; otherwise the acknowledgement icon is shown.
            If DEFAULTVIEW Then
            Else
                ShowAckIcon(xArg)
            End If
        Catch
        End Try
    End Sub

    Private Sub UpdateAckIcon(ByVal xArg As ExtendsChatArgs)
        Try
            ' The default view updates the tab's icon; the other view shows the icon in the same
            ' way as SetActiveColor.
            If DEFAULTVIEW Then
                ICHAT_TABS.UpdateAckIcon(Me, xArg)
            Else
                ShowAckIcon(xArg)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ShowAckIcon(ByVal xArg As ExtendsChatArgs)
        ICHAT_TABS.ShowAckIcon(Me, xArg)
    End Sub

    Public Sub FocusToAcknowledgementMessage(ByVal xArg As ExtendsChatArgs)
        Try
            ' The conversation key must have unread acknowledgement entries, or nothing is
            ' scrolled.
            If Not AckUnreadMessageCollection.CheckUserExists(xArg.Key) Then Return
            Dim user As AckUnreadUser = AckUnreadMessageCollection.GetUser(xArg.Key)
            If user Is Nothing Then Return
            Dim tables As AckUnreadUserTable() = user.GetTables()
            If Not tables Is Nothing Then
                Dim messageID As String
                ' The last message of the first table that has a message list is used, and the
                ' page scrolls to its row "c_" plus the id for this conversation.
                For Each table In tables
                    If Not table.MessageList Is Nothing Then
                        messageID = table.MessageList(table.MessageList.Count - 1).MessageID
                        Exit For
                    End If
                Next
                If String.IsNullOrEmpty(messageID) Then Return
                webChat.Document.InvokeScript("scrolltoelement", New String() {String.Format("c_{0}", messageID), xArg.Key, 1})
            End If
        Catch
        End Try
    End Sub

    Private Sub mnuAcknowledgeMessage_Click(sender As Object, e As EventArgs) Handles mnuAcknowledgeMessage.Click
        Try
            Dim element = GetSelectMessageDetails()
            If Not element.IsValid Then Return
            ' As with replies, a forwarded message is acknowledged under the id of the original it
            ' wraps.
            If element.IsForward AndAlso (Not String.IsNullOrEmpty(element.ParentID)) Then
                element.OrgMessageID = element.ParentID
            End If
            Dim imageClass As String = String.Empty
            ' The log table name is derived from the message date, so the acknowledgement is
            ' stored with the message's own table.
            Dim tableName As String = OMLOGDB.CTableName(OM.Common.ToDateTime(element.MessageDate))
            Dim xArg As ExtendsChatArgs = GetExtendsArg()

            Dim acknowledgeimage = webChat.Document.GetElementById(String.Format("a_{0}", element.OrgMessageID))
            ' When an "a_" bullet already exists, the page script switches its class from s-active
            ' to s-inactive; otherwise a new s-inactive bullet is inserted after the row.
            If acknowledgeimage IsNot Nothing Then
                webChat.Document.InvokeScript("updateacknowledgement", New String() {element.OrgMessageID, "s-active", "s-inactive"})
            Else
                InsertAckStatus(xArg, "s-inactive", element.OrgMessageID, tableName, "ack-s-status", "", Client.Displayname)
            End If

            If (xArg.IsChatRoom OrElse xArg.IsGroupChat) Then
                Actions.UpdateGroupChatAcknowledgementMessage(xArg.Key, element.OrgMessageID, tableName, True, False, True, False, xArg.IsChatRoom)
            Else
                ' The lock flag comes from the status class, which is only read for one-to-one
                ' chats. Rooms and groups keep an empty class, so they always report lock as
                ' False.
                imageClass = GetMessageStatusClass(element.OrgMessageID, "")
                Actions.UpdateAcknowledgementMessage(xArg.ToUser.UserId, element.OrgMessageID, tableName, True, False, True, True)
            End If
            MessageAcknowledgement.SendAcknowledgeReport(_sendKey, element.OrgMessageID, tableName, imageClass.StartsWith("lock"), xArg.IsGroupChat, xArg.IsChatRoom)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuSendAcknowledgedMessage_Click(sender As Object, e As EventArgs) Handles mnuSendAcknowledgedMessage.Click
        Try
            Dim element = GetSelectMessageDetails()
            If Not element.IsValid Then Return

            Dim acknowledgedMessage = webChat.Document.GetElementById(String.Format("b_" + element.OrgMessageID))
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            Dim classname As String = String.Empty
            If acknowledgedMessage IsNot Nothing Then
                ' The lock flag is taken from the class of the first img inside the "b_" status
                ' button; without that button it is False.
                classname = acknowledgedMessage.GetElementsByTagName("img")(0).GetAttribute("className").ToLower
            End If

            Dim tableName As String = OMLOGDB.CTableName(OM.Common.ToDateTime(element.MessageDate))
            ' InsertAckStatus adds the r-active bullet only when no "a_" bullet exists yet for
            ' this message.
            InsertAckStatus(xArg, "r-active", element.OrgMessageID, tableName)
            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                Actions.UpdateGroupChatAcknowledgementMessage(xArg.Key, element.OrgMessageID, tableName, False, True, True, False, False)
            Else
                Actions.UpdateAcknowledgementMessage(xArg.ToUser.UserId, element.OrgMessageID, tableName, False, True, True, False)
            End If
            MessageAcknowledgement.SendAcknowledgedReport(_sendKey, element.OrgMessageID, tableName, classname.StartsWith("lock"), True, xArg.IsChatRoom)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub InsertAckStatus(ByVal xArg As ExtendsChatArgs, ByVal imgClass As String, ByVal messageID As String, ByVal tableName As String, Optional ByVal additionalClass As String = "", Optional ByVal ackButton As String = "", Optional ByVal displayName As String = "")
        Try
            ' At most one acknowledgement bullet is kept per message: if "a_" plus the id already
            ' exists, nothing is inserted.
            Dim acknowledgeimage = webChat.Document.GetElementById(String.Format("a_{0}", messageID))
            If acknowledgeimage IsNot Nothing Then
                Exit Sub
            End If

            Dim bullet As String
            Dim bulletimg As String
            Dim bulletclass As String = ICHAT_DESIGN.GetAcknowledgementBulletImage(imgClass)
            ''Get the Ackbullet
            bulletimg = ICHAT_DESIGN.GetAckBubbleBulletMessage(xArg, messageID, bulletclass, tableName, additionalClass, (xArg.IsChatRoom OrElse xArg.IsGroupChat), displayName, "")
            bullet = String.Format("c_{0}", messageID)
            Dim OldAcknowledgeBubbleMessage As String = String.Empty
            ' When no bubble-style bullet is produced, the plain bullet is used, and the
            ' acknowledgement button moves from after the bullet to before it. For example, with
            ' button X the page gets X+bullet, while a bubble bullet gives bullet+X.
            If String.IsNullOrEmpty(bulletimg) Then
                bulletimg = ICHAT_DESIGN.GetAckBulletMessage(xArg, messageID, bulletclass, tableName, "", (xArg.IsChatRoom OrElse xArg.IsGroupChat), displayName, "")
                OldAcknowledgeBubbleMessage = ackButton
                ackButton = String.Empty

            End If
            ' The markup is inserted immediately after the row "c_" plus the id by the page
            ' script.
            webChat.Document.InvokeScript("inerthtmlafterelement", New String() {bullet, OldAcknowledgeBubbleMessage + bulletimg + ackButton})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function SetUnreadStatus(ByVal messageID As String) As String
        Dim ret As String = String.Empty
        Try
            Dim statusbutton = webChat.Document.GetElementById(String.Format("b_" + messageID))
            If statusbutton IsNot Nothing Then
                ' The status image class is mapped to its delivered form: "read" becomes
                ' "delivered", "lock" becomes "lock-delivered", "edit" becomes "edit-delivered",
                ' and any other class is kept as it is. A class that contains "delete" returns an
                ' empty string and leaves the button untouched.
                Dim classname = statusbutton.GetElementsByTagName("img")(0).GetAttribute("className").ToLower
                If classname.Contains("delete") Then Return ""
                Select Case classname
                    Case "read"
                        ret = "delivered"
                    Case "lock"
                        ret = "lock-delivered"
                    Case "edit"
                        ret = "edit-delivered"
                    Case Else
                        ret = classname
                End Select
                ' The button is redrawn with the mapped class, and that class is returned; an
                ' empty string is returned when the button is missing.
                statusbutton.InnerHtml = HtmlHelper.GetBulletImage("", ret)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return ret
    End Function


End Class
