' ChatMaster members that the chat window's files call and no file defined: page output, history, unread tracking,
' voice/video/desktop call control and small window helpers.
Imports System.Globalization
Imports OM.Common
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports OM.RD
Imports OM.User
Imports OM.OMDB.DTO

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    Private Const RING_REPEAT_SECONDS As Integer = 3
    Private Const VOICE_REQUEST_SECONDS As Integer = 60

#Region "Page output"

    ''' <summary>A message id already shown in the page is not appended twice.</summary>
    Public Sub AppendHtml(ByVal key As String, ByVal html As String, Optional ByVal messageID As String = "")
        Try
            If String.IsNullOrEmpty(html) Then Return
            If Not String.IsNullOrEmpty(messageID) AndAlso CheckMessageExistsInWebbrowser(messageID) Then Return
            ICHAT_TABS.AppendHtml(Me, key, html)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub InsertHtml(ByVal key As String, ByVal html As String)
        Try
            If String.IsNullOrEmpty(html) Then Return
            ICHAT_TABS.InsertHtml(Me, key, html)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub AppendGalleryHtml(ByVal key As String, ByVal html As String, Optional ByVal messageID As String = "")
        Try
            If String.IsNullOrEmpty(html) OrElse IsGalleryMessageShown(key, messageID) Then Return
            ICHAT_TABS.AppendGalleryHtml(Me, key, html)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub AppendGalleryHtmlEnd(ByVal key As String, ByVal html As String, Optional ByVal messageID As String = "")
        Try
            If String.IsNullOrEmpty(html) OrElse IsGalleryMessageShown(key, messageID) Then Return
            ICHAT_TABS.AppendGalleryHtmlEnd(Me, key, html)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub InsertGalleryHtml(ByVal key As String, ByVal html As String)
        Try
            If String.IsNullOrEmpty(html) Then Return
            ICHAT_TABS.InsertGalleryHtml(Me, key, html)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Function IsGalleryMessageShown(ByVal key As String, ByVal messageID As String) As Boolean
        If String.IsNullOrEmpty(messageID) OrElse webChat.Document Is Nothing Then Return False
        Try
            Return CBool(ICHAT_TABS.HasGalleryElement(Me, ICHAT_TABS.GetExtendsArg(Me, key), String.Format("c_{0}", messageID)))
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function GetFileLogHtml(ByVal xArg As ExtendsChatArgs, ByVal createdTime As Date, ByVal fileName As String, ByVal filePath As String, ByVal fileMode As String, ByVal fromName As String, ByVal fileHash As String, Optional ByVal imageWidth As Long = 0, Optional ByVal imageHeight As Long = 0, Optional ByVal userID As Long = 0, Optional ByVal fileType As String = "", Optional ByVal messageID As String = "", Optional ByVal fileID As String = "", Optional ByVal parentKey As String = "") As String
        Try
            Return ICHAT_DESIGN.GetFileLogHtml(Me, xArg, createdTime, fileName, filePath, fileMode, fromName, fileHash, imageWidth, imageHeight, userID, fileType, messageID, fileID, parentKey)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return String.Empty
    End Function

    ''' <summary>A notice on the right side of the chat (e.g. "X left the Chat"); group chats keep it in their log.</summary>
    Public Sub ShowMessageToRightSide(ByVal xArg As ExtendsChatArgs, ByVal content As String, ByVal isTask As Boolean, ByVal dt As Date, ByVal fromName As String)
        Try
            If xArg Is Nothing OrElse String.IsNullOrEmpty(content) Then Return
            If dt.Year <= 1900 Then dt = Now
            DisplayDateHeader(xArg.Key, dt, False)
            AppendHtml(xArg.Key, BrowserHelper.GetRightSideHtml(content, isTask, dt, fromName, ""), "")
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                Actions.SaveLog(dt, fromName, xArg.Key, content, Func.GetUniqueAlphaNumericID(), xArg.IsChatRoom, "", False, False, "", "", "", "", False, True)
            End If
            ScrollToBottom(xArg, True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub DisplayReminderNotification(ByVal message As String)
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing OrElse String.IsNullOrEmpty(message) Then Return
            DisplayNotificationMessage(xArg, System.Net.WebUtility.HtmlEncode(message))
            ScrollToBottom(xArg, True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>Text of the last message shown in the chat; the remembered last message when the page has none.</summary>
    Private Function GetLastMessage(ByVal xArg As ExtendsChatArgs) As String
        Try
            If webChat.Document IsNot Nothing Then
                Dim element As HtmlElement = ICHAT_DESIGN.GetLastMessageElement(Me, xArg)
                If element IsNot Nothing AndAlso element.InnerText IsNot Nothing Then Return element.InnerText.Trim()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        If xArg.LastMessage Is Nothing Then Return String.Empty
        Return xArg.LastMessage
    End Function

    ''' <summary>The first element of the given markup, made in the chat page (Nothing when the page has no engine).</summary>
    Public Function GetIHtmlDocument(ByVal html As String) As mshtml.IHTMLElement
        Try
            If webChat.Document Is Nothing OrElse String.IsNullOrEmpty(html) Then Return Nothing
            Dim holder As HtmlElement = webChat.Document.CreateElement("div")
            holder.InnerHtml = html
            If holder.Children.Count = 0 Then Return Nothing
            Return TryCast(holder.Children(0).DomElement, mshtml.IHTMLElement)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return Nothing
    End Function

    Public Sub EditLastMessage(ByVal element As HtmlElement)
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing OrElse element Is Nothing Then Return
            ICHAT_DESIGN.EditLastMessage(xArg, Me, element)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>A replace with an empty body: the shown message becomes "removed" and its log text is cleared.</summary>
    Private Sub DeleteMessage(ByVal xArg As ExtendsChatArgs, ByVal msg As OM.Packet.protocol.client.Message, ByVal isUnread As Boolean)
        Try
            Dim messageID As String = msg.SelectSingleElement("replace").GetAttribute("id")
            If String.IsNullOrEmpty(messageID) Then Return
            Dim sentDate As Date = Now
            If msg.HasAttribute("dt") Then
                sentDate = StringHelper.UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime()
                If sentDate > Now Then sentDate = Now
            End If
            Dim displayName As String
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                displayName = CStr(msg.From.Resource)
            ElseIf msg.From IsNot Nothing AndAlso msg.From.Bare = ExClient.Client().UserKey Then
                displayName = ExClient.Client().Displayname
            Else
                displayName = xArg.ToUser.Name
            End If
            If xArg.EditMsgID = String.Format("c_{0}", messageID) Then CancelEditMessage()

            Dim element As HtmlElement = Nothing
            If webChat.Document IsNot Nothing Then element = webChat.Document.GetElementById(String.Format("c_{0}", messageID))
            If element Is Nothing Then
                AppendHtml(xArg.Key, ICHAT_DESIGN.GetDeleteMessage(messageID, displayName, sentDate), "")
            Else
                Dim bullet As HtmlElement = webChat.Document.GetElementById(String.Format("b_{0}", messageID))
                If bullet IsNot Nothing Then
                    bullet.SetAttribute("className", "bullet edit_bullet")
                    If bullet.GetElementsByTagName("img").Count > 0 Then bullet.GetElementsByTagName("img")(0).SetAttribute("className", "delete")
                End If
                element.InnerText = "This message has been removed"
                element.Style = ICHAT_DESIGN.GetDeleteMessageInlineStyle()
            End If

            RemoveUnReadMessageID(xArg, messageID)
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                Actions.DeleteGroupChatLog(xArg.Key, messageID, isUnread)
            ElseIf xArg.ToUser IsNot Nothing Then
                Actions.DeleteLog(xArg.ToUser.UserId, messageID, isUnread)
            End If
        Catch ex As Exception
            Func.LogData("DeleteMessage", ex)
        End Try
    End Sub

#End Region

#Region "Incoming message"

    ''' <summary>
    ''' Shows a received message (or one of the own account's task messages) in the chat, keeps it in the log and
    ''' reports it as displayed or delivered. isNewMessage is False for the message that opened the window (it still
    ''' gets its popup or sound and buzz) and for a local copy (none of them, nor a tab alert); isFromNotification: no sound.
    ''' </summary>
    Public Sub IncomingMessage(ByVal xArg As ExtendsChatArgs, ByVal msg As OM.Packet.protocol.client.Message, ByVal isNewMessage As Boolean, ByVal isFromNotification As Boolean)
        If xArg Is Nothing OrElse msg Is Nothing Then Return
        Dim isGroup As Boolean = xArg.IsGroupChat OrElse xArg.IsChatRoom
        Dim fromName As String = String.Empty
        Dim body As String = msg.Body
        Dim style As String = String.Empty
        Dim fontSize As String = String.Empty
        Dim isRTLLanguage As Boolean
        Dim replyHtml As String = String.Empty, rhtml As String = String.Empty, rid As String = String.Empty
        Dim jsonObj As OM.Common.JsonMessage
        Dim files As String = String.Empty
        Dim fileDesc As String = String.Empty
        Dim isAck As Boolean
        Dim ackImage As String = String.Empty
        Dim sealMsg As String = String.Empty
        Dim isCall As Boolean
        Dim isBuzz As Boolean
        Dim isMessageHtml As Boolean
        Try
            If msg.From IsNot Nothing Then
                If isGroup Then
                    fromName = CStr(msg.From.Resource)
                ElseIf msg.From.Bare = ExClient.Client().UserKey Then
                    fromName = ExClient.Client().Displayname
                ElseIf xArg.ToUser IsNot Nothing Then
                    fromName = xArg.ToUser.Name
                End If
            End If
            If fromName Is Nothing Then fromName = String.Empty
            Dim isOwn As Boolean = fromName.Equals(ExClient.Client().Displayname)

            Dim msgDate As Date = Now
            If msg.HasAttribute("dt") Then
                msgDate = StringHelper.UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime()
                If msgDate > Now Then msgDate = Now
            End If

            Dim isWindowActive As Boolean = IsActiveWindow(Me.Handle) AndAlso Not IsUserIdle()
            If isWindowActive AndAlso DEFAULTVIEW Then isWindowActive = ICHAT_TABS.IsActiveChatKey(xArg)
            Dim isUnread As Boolean = Not isWindowActive AndAlso Not isOwn

            ' An empty replace is a deletion; a replace with text edits the shown message.
            If msg.SelectSingleElement("replace") IsNot Nothing AndAlso String.IsNullOrEmpty(body) Then
                DeleteMessage(xArg, msg, isUnread)
                Return
            End If
            If body Is Nothing Then Return

            If msg.HasAttribute("files") Then files = msg.GetAttribute("files")
            If msg.HasAttribute("fdescription") Then fileDesc = msg.GetAttribute("fdescription")
            If msg.HasAttribute("ack") Then
                isAck = msg.GetAttribute("ack").Equals("1")
                If isAck Then ackImage = ICHAT_DESIGN.GetAcknowledgementBulletImage(IIf(isUnread, "r-inactive", "r-active"))
            End If
            If msg.HasAttribute("rid") Then
                rid = msg.GetAttribute("rid")
                replyHtml = HtmlHelper.GetReplyMessage(xArg, jsonObj, msg.Body, Modcommon.UserID(xArg.Key), xArg.Key, rid, xArg.Gcolor, "", Me, Nothing, "R", files, msg.Id)
                If rid = "1" Then
                    rhtml = replyHtml
                    replyHtml = String.Empty
                End If
                If jsonObj IsNot Nothing Then body = jsonObj.Message
            End If
            isCall = msg.HasAttribute("call") AndAlso Not isGroup

            Dim txtformat As String = msg.GetAttribute("ft")
            If txtformat IsNot Nothing Then
                style = ApplyTextStyle(txtformat, fontSize, isRTLLanguage)
                xArg._intxtformat = style
                xArg._inFontSize = fontSize
            Else
                style = xArg._intxtformat
                fontSize = xArg._inFontSize
            End If
            If IsRTL(body, False) Then style = style & ";text-align:right"

            If msg.HasAttribute("buzz") Then
                isBuzz = True
                If (isNewMessage OrElse msg Is xArg.DefaultMessage) AndAlso Not isOwn Then
                    PlayBuzzSound()
                    StartBuzzTimer(True)
                End If
                style = String.Format("COLOR: {0}; TEXT-DECORATION:{1}; FONT-STYLE:{2}; FONT-WEIGHT:{3}; FONT-FAMILY:{4}; FONT-SIZE:{5}pt", "Red", "None", "Normal", "Bold", "Segoe UI", "10")
            End If
            If msg.HasAttribute("seal") Then
                sealMsg = ICHAT_DESIGN.GetSealMessage(msg.Id)
                style = ICHAT_DESIGN.GetSealedStyle(style)
            End If
            isMessageHtml = msg.HasAttribute("ishtml") AndAlso msg.GetAttribute("ishtml").Equals("1")

            body = ReplaceEmojiSymbolToImage(body)
            If Not isCall Then body = StringHelper.ReplaceToPRE(body, style, isRTLLanguage)
            body = Pathing.ConvertUrlsToLinks(body)
            body = Pathing.ConvertLocalPath(body)
            body = PluginReplaceMessage.ReplaceMessage(body)
            body = StringHelper.ReplaceAMP(body)
            body = StringHelper.ReplaceRegisteredSign(body)
            If isGroup Then body = Pathing.ConvertNameToLink(body)

            xArg.LastMessage = msg.Body.Replace("&amp;", "&").Replace("&nbsp;", " ")
            If String.IsNullOrEmpty(fontSize) Then fontSize = "10"
            Dim lineHeight As String = String.Format("height:{0}pt", IIf(CInt(Val(fontSize)) > 9, CInt(Val(fontSize)) + 2, 12))
            Dim sdate As String = msgDate.ToString("hh:mm tt", CultureInfo.InvariantCulture)

            ' An edit the page could not take (no page here) still edits or deletes the logged message; it is never a new one.
            If msg.SelectSingleElement("replace") IsNot Nothing Then
                If Not EditMessage(xArg, msg, body, sdate, lineHeight, style, isFromNotification, replyHtml, rhtml, False, isAck) Then Actions.SaveLog(msg)
                Return
            End If

            DisplayDateHeader(xArg.Key, msgDate, False)
            Dim sameUser As Boolean = IsLastUser(xArg, fromName, msgDate)
            Dim html As String
            If isGroup Then
                Dim bulletstr As String = HtmlHelper.GetBulletImage("", ICHAT_DESIGN.GetGroupChatDefaultMessageStatus())
                html = ICHAT_DESIGN.GetGroupchatIncomingMessage(Me, xArg, msg.Id, sameUser, fromName, msgDate, lineHeight, bulletstr, style, body, replyHtml, ackImage, isRTLLanguage, fileDesc, "shown animated zoomIn fadeInUp")
            Else
                Dim bulletClass As String = IIf(xArg.IsSeal, "bullet lock_bullet", "bullet")
                Dim bulletstr As String = HtmlHelper.GetBulletImage("", IIf(xArg.IsSeal, "lock", IIf(isUnread, "unread", "read")))
                html = ICHAT_DESIGN.GetIncomingMessage(xArg, msg.Id, sameUser, fromName, msgDate, bulletClass, lineHeight, bulletstr, style, body, replyHtml, rhtml, sealMsg, ackImage, isRTLLanguage, fileDesc, "shown animated zoomIn fadeInUp")
            End If
            If isCall Then html = ICHAT_DESIGN.GetVoiceMessage(body, msgDate)
            AppendHtml(xArg.Key, html, msg.Id)

            ' Buzzes and sealed one-to-one messages are not logged; chat room messages are logged where they arrive.
            If Not isBuzz Then
                If isGroup Then
                    If Not xArg.IsChatRoom Then Actions.SaveLog(msgDate, fromName, xArg.Key, msg.Body, msg.Id, False, ConvertTextFormat(style), False, False, "", "", "", "", False, False, True, isCall, False, rid, isUnread, False, isAck, fileDesc)
                ElseIf Not xArg.IsSeal AndAlso xArg.ToUser IsNot Nothing Then
                    Actions.SaveLog(msgDate, xArg.ToUser.UserId, "R", ExClient.Client().Displayname, fromName, msg.Id, msg.Body, False, False, isUnread, False, "", "", "", "", False, True, isCall, False, ConvertTextFormat(style), rid, False, files, isAck, False, "", False, False, False, False, fileDesc, isMessageHtml)
                End If
            End If
            If isAck AndAlso Not isOwn Then SetAcknowledgementMessage(xArg, msg.Id, OMLOGDB.CTableName(msgDate), xArg.IsSeal, "", False)

            xArg.PrevName = IIf(isCall, String.Empty, fromName)
            xArg.PrevDate = msgDate
            ScrollToBottom(xArg, True)

            If Not isOwn AndAlso Not String.IsNullOrEmpty(msg.Id) Then
                If isUnread Then
                    UnreadMessageCollection.Add(xArg.Key, msg.Id, msgDate, xArg.IsSeal)
                    xArg.NewMessageExists = True
                    If Not isGroup Then MessageAcknowledgement.SendDeliveryReport(msg)
                Else
                    MessageAcknowledgement.SendDisplayedReport(msg)
                End If
                ' The message that opens the chat (its default message) is as new as one to an open chat: both get the popup or sound.
                If (isNewMessage OrElse msg Is xArg.DefaultMessage) AndAlso Not isFromNotification AndAlso xArg.IsNotification Then ShowNotification(xArg, body, xArg.Key, msg.Body, isBuzz)
                ' A custom status's auto reply (one-to-one, once per user) is sent from the chat this window sends to (the active tab).
                If (isNewMessage OrElse msg Is xArg.DefaultMessage) AndAlso xArg Is GetExtendsArg() Then CheckForAutoReply(True)
            End If

            If SHOW_RECENT_USERS Then
                Dim recentText As String = RegexHelper.RemoveHTMLTag(body)
                If String.IsNullOrEmpty(recentText) Then recentText = xArg.LastMessage.Trim()
                frmUsers.ChangeRecentTabUserGrid(xArg.Key, Not isUnread, recentText, xArg.IsGroupChat, xArg.IsChatRoom, False, False, fromName, False, rid, False, "", isAck, False, Nothing)
            End If
            If isNewMessage AndAlso Not isOwn AndAlso xArg.IsNotification Then ChangeEmojiMsgToCodeIntab(xArg, msg, Not String.IsNullOrEmpty(files))
        Catch ex As Exception
            Func.LogData("IncomingMessage", ex)
        End Try
    End Sub

#End Region

#Region "History"

    ''' <summary>
    ''' HTML of log rows, oldest first: a date header where the day changes, each row through the chat design (the
    ''' gallery design when isGallery). Received rows still unread wait for a displayed report; sent rows still unread
    ''' are remembered for the read marks.
    ''' </summary>
    Public Function AppendChatLogs(ByVal xArg As ExtendsChatArgs, ByVal logs As List(Of UserLog), ByVal isSearch As Boolean, ByVal isGallery As Boolean) As String
        Dim sb As New Text.StringBuilder
        If xArg Is Nothing OrElse logs Is Nothing Then Return String.Empty
        For Each log As UserLog In logs
            Try
                Dim chatTime As DateTime = ToDateTime(log.CreatedTime)
                Dim fromName As String = If(log.FromName, String.Empty)
                Dim logType As String = If(log.Type, String.Empty)
                Dim prevDate As DateTime = IIf(isGallery, xArg.GalleryPrevDate, xArg.PrevDate)
                If prevDate.Year <= 1900 OrElse prevDate.Date <> chatTime.Date Then sb.Append(ICHAT_DESIGN.GetDateHeaderBox(chatTime))
                Dim sameUser As Boolean = IIf(isGallery, IsGalleryLastUser(xArg, fromName, chatTime), IsLastUser(xArg, fromName, chatTime))

                Dim fileHtml As String = String.Empty
                If log.IsFile.GetValueOrDefault() Then
                    If log.IsEdit.GetValueOrDefault() Then Continue For
                    If String.IsNullOrEmpty(log.FileName) AndAlso Not String.IsNullOrEmpty(log.Message) Then log.FileName = RegexHelper.FileName(log.Message)
                    If String.IsNullOrEmpty(log.FileMode) Then log.FileMode = IIf(logType = "R", "file received", "file sent")
                    fileHtml = GetFileLogHtml(xArg, chatTime, log.FileName, If(log.FilePath, String.Empty), log.FileMode, fromName, log.MessageID, log.ImageWidth.GetValueOrDefault(), log.ImageHeight.GetValueOrDefault(), log.UserID.GetValueOrDefault(), logType, log.MessageID)
                End If

                Dim html As String
                If isGallery Then
                    html = ICHAT_DESIGN.GetGalleryHistoryChat(Me, xArg, sameUser, chatTime, log.UserID.GetValueOrDefault(), logType, log.ToName, fromName, log.Message, log.MessageID, fileHtml, log.IsUnread.GetValueOrDefault(), log.IsEdit, log.IsApiNotify, log.ApiColor, log.ApiTitle, log.IsDelivered, log.IsServerDelivered, log.IsVoiceCall, log.IsGroupchatSubject.GetValueOrDefault(), log.FileName, log.IsRightsideNotify.GetValueOrDefault(), log.MsgFormat, log.ReplyMessageID, log.Files_Attached_Path, log.IsAcknowledgement, log.AckUsers, log.IsAcknowledged.GetValueOrDefault(), Nothing, log.IsPluginFile.GetValueOrDefault(), log.FileDescription, log.IsHtml.GetValueOrDefault())
                    xArg.GalleryPrevName = IIf(log.IsVoiceCall.GetValueOrDefault(), String.Empty, fromName)
                    xArg.GalleryPrevDate = chatTime
                Else
                    html = ICHAT_DESIGN.GetHistoryChat(Me, xArg, sameUser, chatTime, log.UserID.GetValueOrDefault(), logType, log.ToName, fromName, log.Message, log.MessageID, fileHtml, log.IsUnread.GetValueOrDefault(), log.IsEdit, log.IsApiNotify, log.ApiColor, log.ApiTitle, log.IsDelivered, log.IsServerDelivered, log.IsVoiceCall, log.IsGroupchatSubject.GetValueOrDefault(), log.FileName, log.IsRightsideNotify.GetValueOrDefault(), log.MsgFormat, log.ReplyMessageID, log.Files_Attached_Path, log.IsAcknowledgement, log.AckUsers, log.IsAcknowledged.GetValueOrDefault(), Nothing, log.IsPluginFile.GetValueOrDefault(), log.FileDescription, log.IsHtml.GetValueOrDefault())
                    xArg.PrevName = IIf(log.IsVoiceCall.GetValueOrDefault(), String.Empty, fromName)
                    xArg.PrevDate = chatTime
                    ' Search results are only shown; they do not change what counts as read.
                    If Not isSearch AndAlso log.IsUnread.GetValueOrDefault() AndAlso Not String.IsNullOrEmpty(log.MessageID) Then
                        If logType = "R" Then
                            UnreadMessageCollection.Add(xArg.Key, log.MessageID, chatTime, xArg.IsSeal)
                            xArg.NewMessageExists = True
                        ElseIf logType = "S" AndAlso Not xArg.AllUnreadMessages.Contains(log.MessageID) Then
                            xArg.AllUnreadMessages.Add(log.MessageID)
                        End If
                    End If
                End If
                If Not String.IsNullOrEmpty(html) Then sb.Append(html)
            Catch ex As Exception
                Func.LogData("AppendChatLogs", ex)
            End Try
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Log rows that came from the server or memory (no local log) are added below the chat.</summary>
    Public Sub AppendLogsToHtml(ByVal xArg As ExtendsChatArgs, ByVal logs As List(Of UserLog))
        Try
            If xArg Is Nothing OrElse logs Is Nothing OrElse logs.Count = 0 Then Return
            If IsWebBrowserDisposed(True) Then Return
            If webChat.Document Is Nothing Then
                BrowserControlDocumentWrite()
                LoadStyleSheet()
            End If
            Dim html As String = AppendChatLogs(xArg, logs, False, False)
            If String.IsNullOrEmpty(html) Then Return
            AppendHtml(xArg.Key, html, "")
            ScrollToBottom(xArg, True)
            If IsActiveChatTab(xArg.Key) AndAlso IsActiveWindow(Me.Handle) Then CheckNewMessageExists()
        Catch ex As Exception
            Func.LogData("AppendLogsToHtml", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the next wider history range after historyType (Today, From Yesterday, Last 3 Days, Last 7 Days, Last
    ''' Month, Last 3 Months, then all history), so a range that held nothing moves on instead of asking again.
    ''' </summary>
    Public Sub ChatLog(ByVal chatKey As String, ByVal historyType As ChatHistoryType, ByVal isActivatedShowPreviousMessages As Boolean)
        Try
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(Me, chatKey)
            If xArg Is Nothing Then Return
            xArg.ActivatedShowPreviousMessages = isActivatedShowPreviousMessages
            Select Case historyType
                Case ChatHistoryType.None, ChatHistoryType.Today
                    YesterdayLog(xArg)
                Case ChatHistoryType.FromYesterday
                    Last3DaysLog(xArg)
                Case ChatHistoryType.Last3Days
                    Last7DaysLog(xArg)
                Case ChatHistoryType.Last7Days
                    Last1MonthLog(xArg)
                Case ChatHistoryType.Last1Month
                    Last3MonthLog(xArg)
                Case Else
                    AllLog(chatKey)
            End Select
        Catch ex As Exception
            Func.LogData("ChatLog", ex)
        End Try
    End Sub

    ''' <summary>Scrolling restarts a short wait; when it ends the chat loads earlier messages if the view is at the top.</summary>
    Public Sub StartPreviousMessageTimer(ByVal xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Return
            _loadPrevMessageKey = xArg.Key
            If _tmrPrevMessage Is Nothing Then
                _tmrPrevMessage = New System.Timers.Timer(500)
                _tmrPrevMessage.AutoReset = False
                AddHandler _tmrPrevMessage.Elapsed, AddressOf ThreadPrevMessageTimerElapsed
            End If
            _tmrPrevMessage.Stop()
            _tmrPrevMessage.Start()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ThreadPrevMessageTimerElapsed(sender As Object, e As System.Timers.ElapsedEventArgs)
        Try
            If Not Me.Created OrElse Me.IsDisposed Then Return
            Me.BeginInvoke(New MethodInvoker(AddressOf PrevMessageTimerElapsed))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub PrevMessageTimerElapsed()
        Try
            If IsWebBrowserDisposed(True) OrElse webChat.Document Is Nothing OrElse webChat.Document.Body Is Nothing Then Return
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(Me, _loadPrevMessageKey)
            If xArg IsNot Nothing Then WebChat_OnScroll(xArg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Unread messages"

    ''' <summary>The chat is being looked at: its received messages are reported as displayed and its alerts end.</summary>
    Public Sub CheckNewMessageExists()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing OrElse Me.IsDisposed Then Return
            If UnreadMessageCollection.CheckUserExists(xArg.Key) Then MessageAcknowledgement.SendDisplayedReport(xArg.Key)
            xArg.NewMessageExists = False
            ChangeMsgtimeColor(xArg)
            frmUsers.ClearRecentTabOrangecolor(xArg.Key, xArg.IsGroupChat, xArg.IsChatRoom)
            TurnOffChatWindowNotification(xArg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Function ChatNewMessageExists(ByVal xArg As ExtendsChatArgs) As Boolean
        If xArg Is Nothing Then Return False
        Return xArg.NewMessageExists OrElse UnreadMessageCollection.CheckUserExists(xArg.Key) OrElse AckUnreadMessageCollection.CheckUserExists(xArg.Key)
    End Function

    ''' <summary>A sent message the other side has not read yet.</summary>
    Public Sub AddUnReadMessageID(ByVal xArg As ExtendsChatArgs, ByVal messageID As String, ByVal isFile As Boolean)
        If xArg Is Nothing OrElse String.IsNullOrEmpty(messageID) Then Return
        SyncLock xArg.UnreadMessages
            If Not xArg.UnreadMessages.Any(Function(m) m.MessageID = messageID) Then
                xArg.UnreadMessages.Add(New UnreadMessageArg With {.MessageID = messageID, .IsFile = isFile})
            End If
        End SyncLock
    End Sub

    Private Sub RemoveUnReadMessageID(ByVal xArg As ExtendsChatArgs, ByVal messageID As String)
        If xArg Is Nothing OrElse String.IsNullOrEmpty(messageID) Then Return
        SyncLock xArg.UnreadMessages
            xArg.UnreadMessages.RemoveAll(Function(m) m.MessageID = messageID)
        End SyncLock
        xArg.AllUnreadMessages.Remove(messageID)
    End Sub

    ''' <summary>Unread sent messages found in the history become tracked like those sent in this session.</summary>
    Private Sub MoveAllUnReadMessageID(ByVal xArg As ExtendsChatArgs)
        If xArg Is Nothing Then Return
        For Each messageID As String In xArg.AllUnreadMessages.ToArray()
            AddUnReadMessageID(xArg, messageID, False)
        Next
        xArg.AllUnreadMessages.Clear()
    End Sub

    ''' <summary>The other side displayed a later message, so every sent message still unread counts as read.</summary>
    Public Sub UpdateUnreadMessage(ByVal xArg As ExtendsChatArgs, ByVal tableName As String)
        Try
            If xArg Is Nothing OrElse xArg.UnreadMessages.Count = 0 Then Return
            Dim ids As String()
            SyncLock xArg.UnreadMessages
                ids = xArg.UnreadMessages.Select(Function(m) m.MessageID).ToArray()
            End SyncLock
            SetSeenMessage(xArg, ids, tableName, False, "")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>Message ids reported read by the server: those of this chat get their read mark.</summary>
    Public Sub UpdateUnreadMessage(ByVal xArg As ExtendsChatArgs, ByVal messageIDs As List(Of String))
        Try
            If xArg Is Nothing OrElse messageIDs Is Nothing OrElse xArg.UnreadMessages.Count = 0 Then Return
            Dim ids As String()
            SyncLock xArg.UnreadMessages
                ids = xArg.UnreadMessages.Select(Function(m) m.MessageID).Where(Function(id) messageIDs.Contains(id)).ToArray()
            End SyncLock
            For Each id As String In ids
                SetSeenMessage(xArg, id)
                RemoveUnReadMessageID(xArg, id)
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>On the window's thread, the read marks of sent messages are brought up to date from the log.</summary>
    Public Sub BeginInvokeUpdateUnreadMessage()
        Try
            If Not Me.Created OrElse Me.IsDisposed Then Return
            Me.BeginInvoke(New MethodInvoker(AddressOf RefreshUnreadMessages))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub RefreshUnreadMessages()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing OrElse xArg.ToUser Is Nothing OrElse xArg.UnreadMessages.Count = 0 Then Return
            Dim pending As UnreadMessageArg()
            SyncLock xArg.UnreadMessages
                pending = xArg.UnreadMessages.ToArray()
            End SyncLock
            Dim tableName As String = OMLOGDB.CTableName(Now)
            For Each item As UnreadMessageArg In pending
                Dim row As UserLog = OMLOGDB.GetLogMessage(tableName, xArg.ToUser.UserId, item.MessageID, "", False, False, item.IsFile, ExClient.Client().UserId)
                If row IsNot Nothing AndAlso Not row.IsUnread.GetValueOrDefault() Then
                    SetSeenMessage(xArg, item.MessageID)
                    RemoveUnReadMessageID(xArg, item.MessageID)
                End If
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>Private (sealed) chats keep their files out of the server's log.</summary>
    Public Function IsSecureChat(ByVal xArg As ExtendsChatArgs) As Boolean
        Return xArg IsNot Nothing AndAlso xArg.IsSeal
    End Function

#End Region

#Region "Timers"

    ''' <summary>A call request nobody answers ends after VOICE_REQUEST_SECONDS as a missed call (EndVoiceRequestTimer).</summary>
    Private Sub StartVoiceRequestTimer(ByVal xArg As ExtendsChatArgs)
        StopVoiceRequestTimer()
        _tmrvoicerequest = New System.Timers.Timer(VOICE_REQUEST_SECONDS * 1000) With {.AutoReset = False, .SynchronizingObject = Me}
        AddHandler _tmrvoicerequest.Elapsed, Sub() ICHAT_TABS.EndVoiceRequestTimer(Me, xArg)
        _tmrvoicerequest.Start()
    End Sub

    Public Sub StopVoiceRequestTimer()
        Try
            If _tmrvoicerequest Is Nothing Then Return
            _tmrvoicerequest.Stop()
            _tmrvoicerequest.Enabled = False
            _tmrvoicerequest.Dispose()
            _tmrvoicerequest = Nothing
        Catch ex As Exception
        End Try
    End Sub

    Public Sub StopOrangeTimer()
        Try
            If _tmrOrange Is Nothing Then Return
            _tmrOrange.Stop()
            _tmrOrange.Enabled = False
            _tmrOrange.Dispose()
            _tmrOrange = Nothing
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Ends the orange timer from any thread.</summary>
    Private Sub ThreadEndOrangeTimer()
        Try
            If Me.InvokeRequired Then
                If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
                Me.BeginInvoke(New MethodInvoker(AddressOf StopOrangeTimer))
            Else
                StopOrangeTimer()
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Voice, video and desktop calls"

    ''' <summary>Rings (the ring sound option, not while hidden) and rings again while a call request is pending.</summary>
    Public Sub Playring()
        Try
            If Not IS_RING_SOUND Then Return
            If ExClient.Client().UserStatus = ShowType.Hidden Then Return
            If Not IO.File.Exists(RING_SOUND) Then Return
            If _loopingSound Is Nothing Then _loopingSound = GetSoundDeviceInterface()
            _loopingSound.PlaySound(RING_SOUND)
            ToDoIntervalTask.Add("PLAYRING", AddressOf RingAgain, RING_REPEAT_SECONDS)
        Catch ex As Exception
            Func.LogData("Playring", ex)
        End Try
    End Sub

    Private Sub RingAgain()
        If CALLREQUEST AndAlso Not Me.IsDisposed Then Playring() Else StopRinging()
    End Sub

    Public Sub StopRinging()
        Try
            ToDoIntervalTask.RemoveTask("PLAYRING")
            If _loopingSound IsNot Nothing Then _loopingSound.ClearSound()
        Catch ex As Exception
            Func.LogData("StopRinging", ex)
        End Try
    End Sub

    Private Sub AddCallRequsers()
        ICHAT_TABS.AddCallRequsers(Me, GetExtendsArg())
    End Sub

    ''' <summary>Voice counterpart of Video_click: rejoin, end or cancel the current call, or request a new one.</summary>
    Public Sub Voicechat_click(ByVal xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Return
            xArg._duration = False
            If xArg.reqPanel Then Exit Sub
            If String.IsNullOrEmpty(xArg.VoiceChatTag) AndAlso (VOICECALL OrElse CALLREQUEST OrElse VIDEOCALL) Then
                If VOICECALL OrElse VIDEOCALL Then MessageBox.Show(ChangeLanguageForText("Busy on another call"))
                Exit Sub
            End If
            Dim isGroup As Boolean = xArg.IsGroupChat OrElse xArg.IsChatRoom
            If xArg.VoiceChatTag.Equals("RE") AndAlso isGroup AndAlso Not CALLREQUEST Then
                ReJoinChannel(xArg, "voice")
                Exit Sub
            End If
            If xArg.VoiceChatTag.Equals("G") OrElse xArg.VoiceChatTag.Equals("R") Then
                Dim wasRequest As Boolean = xArg.VoiceChatTag.Equals("R")
                CancelVoiceChatcmd(xArg)
                If wasRequest Then
                    SendVoiceVideocallMessage(False, UserServices.GetCurrentUser.Name, False, "")
                ElseIf Not xArg.IsGroupChat Then
                    SendVoiceVideocallMessage(True, UserServices.GetCurrentUser.Name, False, "")
                End If
                Dim othersInChannel As Boolean = isGroup AndAlso xArg.RDVC IsNot Nothing AndAlso xArg.RDVC.CheckUsersInChannel(True)
                CloseRD(xArg, CALLTYPE.VoiceChat, "", False, False)
                If othersInChannel Then ChangeVoicechatImage(xArg, "RE")
            Else
                CALLREQUEST = True
                CALLREQUEST_KEY = xArg.Key
                ChangeVoicechatImage(xArg, "R")
                xArg.Vsender = ExClient.Client().Displayname
                If Is_Above_1_9_47_Server() Then
                    GetVoiceCodecSettingsFromServer(xArg, OM.Common.Commands.CAD.StartVoiceCall, "")
                Else
                    SendVoiceCallRequest(xArg, Nothing)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>Voice counterpart of SendVideoCallRequest; m is the codec answer that led here.</summary>
    Public Sub SendVoiceCallRequest(ByVal xArg As ExtendsChatArgs, ByVal m As OM.Packet.protocol.client.Message)
        Try
            If xArg Is Nothing Then Return
            Dim message As New OM.Packet.protocol.client.Message
            Dim channel As String = GetUniqueChannelname()
            xArg.Vchannel = channel
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                AddCallRequsers()
                message.Type = MessageType.groupchat
                If xArg.IsChatRoom Then message.SetAttribute("chatroom", "1")
            Else
                xArg.RDVC = New RemoteDesktop
                AddMuteMicIcon(xArg, True)
                xArg.RDVC.ConnectToServer(IS_SSL_VOIP_SERVER, ExClient.Client().ServerIP, True, ExClient.Client().Displayname, xArg.ToUser.Name, channel, False, False, True, , False, , , Is_Above_1_9_22_Server())
                ADDRDVChandler(xArg)
                message.Type = MessageType.chat
                message.SetAttribute("mt", 2)
            End If
            message.To = xArg.SendKey
            message.SetAttribute("cmd", OM.Common.Commands.CAD.StartVoiceCall)
            message.SetAttribute("R", "1")
            message.SetAttribute("K", channel)
            If Not String.IsNullOrEmpty(VOICE_CODEC_SETTINGS) Then message.SetAttribute("codecsettings", VOICE_CODEC_SETTINGS)
            ExClient.Client().Send(message)
            ToDoIntervalTask.Add("PLAYRING", AddressOf Playring, 1)
            StartVoiceRequestTimer(xArg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>Offers this desktop to the chat: the sharing side connects at once and the others are asked with R=1.</summary>
    Public Sub SendDesktopShareRequest(ByVal xArg As ExtendsChatArgs, ByVal m As OM.Packet.protocol.client.Message, ByVal arg1 As String)
        Try
            If xArg Is Nothing Then Return
            Dim isGroup As Boolean = xArg.IsGroupChat OrElse xArg.IsChatRoom
            Dim message As New OM.Packet.protocol.client.Message
            Dim channel As String = GetUniqueChannelname()
            xArg.Dchannel = channel
            xArg.Dsender = ExClient.Client().Displayname
            xArg.RD = New RemoteDesktop
            ADDRDhandler(xArg)
            xArg.RD.ConnectToServer(IS_SSL_VOIP_SERVER, ExClient.Client().ServerIP, True, ExClient.Client().Displayname, IIf(isGroup, xArg.Key, If(xArg.ToUser IsNot Nothing, xArg.ToUser.Name, "")), channel, True, False, False, , isGroup, , , Is_Above_1_9_22_Server())
            If isGroup Then
                message.Type = MessageType.groupchat
                If xArg.IsChatRoom Then message.SetAttribute("chatroom", "1")
            Else
                message.Type = MessageType.chat
                message.SetAttribute("mt", 2)
            End If
            message.To = xArg.SendKey
            message.SetAttribute("cmd", OM.Common.Commands.CAD.desktopshare)
            message.SetAttribute("R", "1")
            message.SetAttribute("K", channel)
            If Not String.IsNullOrEmpty(arg1) Then message.SetAttribute("arg1", arg1)
            If Not String.IsNullOrEmpty(VOICE_CODEC_SETTINGS) Then message.SetAttribute("codecsettings", VOICE_CODEC_SETTINGS)
            REMOTEDESK = True
            REMOTEDESK_KEY = xArg.Key
            ChangeRemoteDesktopImage(xArg, "R")
            ExClient.Client().Send(message)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>Refuses (or, as caller, withdraws) a pending voice or video request: A=0 (C=1 when withdrawn) to the other side, A=0 to the own other sessions.</summary>
    Public Sub CancelVideoVoiceRequest(ByVal xArg As ExtendsChatArgs, ByVal str As String, ByVal sendername As String)
        Try
            If xArg Is Nothing Then Return
            Dim isVoice As Boolean = String.Equals(str, "voice", StringComparison.OrdinalIgnoreCase)
            StopVoiceRequestTimer()
            HideVoiceVideoRequestPanel(xArg)
            If Not isVoice Then ChangeVideochatImage(xArg, "")
            If String.IsNullOrEmpty(sendername) Then sendername = xArg.Vsender

            Dim m As New OM.Packet.protocol.client.Message
            m.Type = MessageType.chat
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                Dim caller As LUser = UserCollection.GetUserByName(sendername)
                If caller Is Nothing Then Return
                m.To = caller.JKey
                m.SetAttribute("gkey", xArg.SendKey.Bare)
                If xArg.IsChatRoom Then m.SetAttribute("chatroom", "1")
            Else
                m.To = xArg.SendKey
                m.SetAttribute("mt", 2)
            End If
            m.SetAttribute("cmd", IIf(isVoice, 56, 55))
            m.SetAttribute("sname", ExClient.Client().Displayname)
            m.SetAttribute("K", xArg.Vchannel)
            If sendername = ExClient.Client().Displayname Then m.SetAttribute("C", "1") Else m.SetAttribute("A", "0")
            ExClient.Client().Send(m)
            CancelVideoVoiceRequestofOtherDevices(xArg, IIf(isVoice, "voice", "video"))
            VoiceRequestChatHelper.RemoveChat(xArg.Key)
            If Not (xArg.IsGroupChat OrElse xArg.IsChatRoom) Then
                xArg.Vchannel = String.Empty
                xArg.Vsender = String.Empty
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub CancelVoiceChatcmd(ByVal xArg As ExtendsChatArgs)
        SendCallClose(xArg, 56, xArg IsNot Nothing AndAlso (xArg.RDVC Is Nothing OrElse Not xArg.RDVC.CheckUsersInChannel(True)))
    End Sub

    Public Sub CancelVideoChatcmd()
        Dim xArg As ExtendsChatArgs = GetExtendsArg()
        SendCallClose(xArg, 55, xArg IsNot Nothing AndAlso (xArg.RDV Is Nothing OrElse Not xArg.RDV.CheckUsersInChannel(True)))
    End Sub

    ''' <summary>Tells the other side (the group for a conference) that this user ends or withdraws the call (C=1; N=1 when nobody stays).</summary>
    Private Sub SendCallClose(ByVal xArg As ExtendsChatArgs, ByVal cmd As Integer, ByVal isLastUser As Boolean)
        Try
            If xArg Is Nothing Then Return
            StopRinging()
            StopVoiceRequestTimer()
            If CALLREQUEST AndAlso CALLREQUEST_KEY = xArg.Key Then CALLREQUEST = False
            Dim m As New OM.Packet.protocol.client.Message
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                m.Type = MessageType.groupchat
                m.SetAttribute("G", "1")
                If xArg.IsChatRoom Then m.SetAttribute("chatroom", "1")
            Else
                m.Type = MessageType.chat
                m.SetAttribute("mt", 2)
            End If
            m.To = xArg.SendKey
            m.SetAttribute("cmd", cmd)
            m.SetAttribute("sname", ExClient.Client().Displayname)
            m.SetAttribute("K", xArg.Vchannel)
            If isLastUser Then m.SetAttribute("N", "1")
            m.SetAttribute("C", "1")
            ExClient.Client().Send(m)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ends the local session of a kind ("V" voice, "E" video, "RD" desktop, with isBoth the two-way desktop; empty:
    ''' all) and puts its icon back. A chat whose icon was set to rejoin ("RE") keeps that icon.
    ''' </summary>
    Public Sub CloseRD(ByVal xArg As ExtendsChatArgs, ByVal rdType As String, Optional ByVal userName As String = "", Optional ByVal isSender As Boolean = False, Optional ByVal isBoth As Boolean = False)
        Try
            If xArg Is Nothing Then Return
            Dim closeAll As Boolean = String.IsNullOrEmpty(rdType)
            If closeAll OrElse rdType = CALLTYPE.VoiceChat Then
                If xArg.RDVC IsNot Nothing Then
                    RemoveRDVChandler(xArg)
                    xArg.RDVC.DeActivatePopup()
                    xArg.RDVC.CloseClient(CALLTYPE.VoiceChat)
                    xArg.RDVC = Nothing
                End If
                If VOICECALL_KEY = xArg.Key Then VOICECALL = False
                If xArg.VoiceChatTag <> CALLTYPE.RejoinChannel Then ChangeVoicechatImage(xArg, "", False)
                AddMuteMicIcon(xArg, False)
                ToolTip1.SetToolTip(picVoiceChat, ChangeLanguageForText("Voice Call"))
            End If
            If closeAll OrElse rdType = CALLTYPE.VideoChat Then
                If xArg.RDV IsNot Nothing Then
                    RemoveRDVhandler(xArg)
                    xArg.RDV.DeActivatePopup()
                    xArg.RDV.CloseClient(CALLTYPE.VideoChat)
                    xArg.RDV = Nothing
                End If
                VideoCloseInChat(xArg)
                If VOICECALL_KEY = xArg.Key Then VIDEOCALL = False
                If xArg.VideoChatTag <> CALLTYPE.RejoinChannel Then ChangeVideochatImage(xArg, "", False)
                If xArg.RDVC Is Nothing Then AddMuteMicIcon(xArg, False)
                ToolTip1.SetToolTip(picVideoChat, ChangeLanguageForText("Video Call"))
            End If
            If closeAll OrElse rdType = CALLTYPE.RemoteDesktop Then
                If isBoth OrElse closeAll Then
                    If xArg.RDB IsNot Nothing Then
                        RemoveRDBhandler(xArg)
                        xArg.RDB.DeActivatePopup()
                        xArg.RDB.CloseClient(CALLTYPE.RemoteDesktop)
                        xArg.RDB = Nothing
                    End If
                End If
                If Not isBoth OrElse closeAll Then
                    If xArg.RD IsNot Nothing Then
                        RemoveRDhandler(xArg)
                        xArg.RD.DeActivatePopup()
                        xArg.RD.CloseClient(CALLTYPE.RemoteDesktop)
                        xArg.RD = Nothing
                    End If
                End If
                If xArg.RD Is Nothing AndAlso xArg.RDB Is Nothing Then
                    If isSender OrElse REMOTEDESK_KEY = xArg.Key Then REMOTEDESK = False
                    If xArg.remotedesktopTag <> CALLTYPE.RejoinChannel Then ChangeRemoteDesktopImage(xArg, "", False)
                End If
            End If
            If xArg.Key = _sendKey.Bare Then DisplayChatToolIcons(xArg, False) : DisplayChatToolMoreIcons(xArg)
        Catch ex As Exception
            Func.LogData("CloseRD", ex)
        End Try
    End Sub

    ''' <summary>A session ended on its own (rdclose): the chat that owns that kind of session closes it.</summary>
    Private Sub RemoteDesktopClose(ByVal str As String, ByVal sender As Boolean, ByVal rdboth As Boolean)
        Try
            Dim key As String = IIf(str = CALLTYPE.RemoteDesktop, REMOTEDESK_KEY, VOICECALL_KEY)
            Dim xArg As ExtendsChatArgs = Nothing
            If Not String.IsNullOrEmpty(key) Then xArg = ICHAT_TABS.GetExtendsArg(Me, key)
            If xArg Is Nothing Then xArg = GetExtendsArg()
            CloseRD(xArg, str, "", sender, rdboth)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>The call's video panel inside the chat is taken away.</summary>
    Private Sub VideoCloseInChat(ByVal xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing OrElse xArg.vpnl Is Nothing Then Return
            If xArg.vpnl.Parent IsNot Nothing Then xArg.vpnl.Parent.Controls.Remove(xArg.vpnl)
            xArg.vpnl.Dispose()
            xArg.vpnl = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub UserLeftVideoChat(ByVal str As String)
        Try
            Dim xArg = GetExtendsArg()
            If xArg Is Nothing OrElse (Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom) Then Return
            ICHAT_TABS.UserLeftVideochat(ICHAT_TABS.GetGroupChatForm(xArg.Key), xArg, str)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub UserLeftVoiceChat(ByVal str As String)
        Try
            Dim xArg = GetExtendsArg()
            If xArg Is Nothing OrElse (Not xArg.IsGroupChat AndAlso Not xArg.IsChatRoom) Then Return
            ICHAT_TABS.UserLeftVoicechat(ICHAT_TABS.GetGroupChatForm(xArg.Key), xArg, str)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Choice in the desktop options menu: "RD" shares this desktop (after the codec settings on newer servers).</summary>
    Private Sub OnSelectedOption(ByVal optionName As String)
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing OrElse optionName <> CALLTYPE.RemoteDesktop Then Return
            If REMOTEDESK Then
                Dim running As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                MessageBox.Show(ChangeLanguageForText("Desktop Is already shared by") + " " + If(running IsNot Nothing, running.Dsender, String.Empty))
                Return
            End If
            If Is_Above_1_9_47_Server() Then
                GetVoiceCodecSettingsFromServer(xArg, OM.Common.Commands.CAD.desktopshare, "")
            Else
                SendDesktopShareRequest(xArg, Nothing, "")
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnClose()
        Try
            If fdesktop Is Nothing Then Return
            RemoveHandler fdesktop.OnSelectedOption, AddressOf OnSelectedOption
            RemoveHandler fdesktop.OnClose, AddressOf OnClose
            RemoveHandler fdesktop.OnSelectedScreenClipper, AddressOf OnScreenClipper
            fdesktop = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Window and send box"

    Private Function IsValidWinLocation(ByVal mLocation As Point, Optional ByVal setLocation As Boolean = False) As Boolean
        Try
            Dim screenWidth As Integer = SystemInformation.VirtualScreen.Width
            Dim screenHeight As Integer = SystemInformation.VirtualScreen.Height
            Dim isDefault As Boolean = False
            If mLocation.X + Me.Width > screenWidth Then
                mLocation.X = screenWidth - Me.Width
                isDefault = True
            End If
            If mLocation.Y + Me.Height > screenHeight Then
                mLocation.Y = screenHeight - Me.Height
                isDefault = True
            End If
            If OM.Common.Modcommon.IsValidWindowPosition(mLocation.X, mLocation.Y, Me.Width, Me.Height) = False Then
                If mLocation.X < 0 Then
                    mLocation.X = 0
                    isDefault = True
                End If
                If mLocation.Y < 0 Then
                    mLocation.Y = 0
                    isDefault = True
                End If
            End If
            If isDefault AndAlso setLocation Then Me.Location = mLocation
            Return Not isDefault
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return False
    End Function

    Private Function IsActiveWindowAndChat() As Boolean
        Try
            If Not IsActiveWindow(Me.Handle) Then Return False
            Return Not DEFAULTVIEW OrElse (_sendKey IsNot Nothing AndAlso ICHAT_TABS.GetActiveChatKey() = _sendKey.Bare)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return False
    End Function

    Private Sub CheckSendBoxRTL(Optional ByVal isFullRTL As Boolean = False)
        Try
            Dim align As System.Windows.Forms.RightToLeft = CheckRTL(txtSend.Text, isFullRTL)
            If txtSend.RightToLeft <> align Then
                Dim selLen As Integer = txtSend.SelectionLength
                txtSend.RightToLeft = align
                If selLen = 0 AndAlso txtSend.SelectionLength > 0 Then txtSend.SelectionLength = 0
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>The page's old element and document references are let go before the page is built again or closed.</summary>
    Private Sub RemoveWebbrowserControlHandler()
        _activeElement = Nothing
        _htmlDocument = Nothing
    End Sub

    Public Sub ChangeChatToolIcons()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Return
            ChangeSealImage(xArg)
            DisplayChatToolIcons(xArg, False)
            DisplayChatToolMoreIcons(xArg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>The clipboard image is saved as a screenshot file and offered with a caption before sending.</summary>
    Public Sub SendPrintScreen()
        Try
            If FILE_BLOCK OrElse Not Clipboard.ContainsImage() Then Return
            Dim img As Image = Clipboard.GetImage()
            If img Is Nothing Then Return
            Dim folder As String = SCREENSHOT_PATH
            If String.IsNullOrEmpty(folder) Then folder = TEMP_PATH
            IO.Directory.CreateDirectory(folder)
            Dim fileName As String = IO.Path.Combine(folder, String.Format("Screenshot_{0}.png", Now.ToString("yyyyMMdd_HHmmss_fff", CultureInfo.InvariantCulture)))
            img.Save(fileName, Drawing.Imaging.ImageFormat.Png)
            img.Dispose()
            WaitFileWithCaptionAndSend(fileName)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>A user (or department) dropped on a one-to-one chat: a new group chat with the partner and them.</summary>
    Private Sub CreateGroupChatByDragDrop(ByVal xArg As ExtendsChatArgs, ByVal text As String)
        Try
            If xArg Is Nothing OrElse String.IsNullOrEmpty(text) OrElse xArg.ToUser Is Nothing Then Return
            Dim name As String = text.Split(TEXT_SEPARATOR)(0)
            Dim dropped As LUser = UserCollection.GetUserByName(name)
            If dropped IsNot Nothing AndAlso (dropped.UserId = xArg.ToUser.UserId OrElse dropped.Name = ExClient.Client().Displayname) Then Return
            Dim roomKey As Jid = CreateRoomKey()
            Dim groupChat As ChatMaster = ICHAT_TABS.OpenGroupChat(roomKey, xArg.ToUser.JKey, True)
            If groupChat Is Nothing Then Return
            Dim groupArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(groupChat, roomKey.Bare)
            If dropped IsNot Nothing Then
                OM.ChatCommands.ExtendsGroupChat.InviteUser(groupChat, groupArg, dropped.JKey, False)
            ElseIf name.Contains(" (") Then
                OM.ChatCommands.ExtendsGroupChat.InviteGroup(groupChat, groupArg, Func.ConvertToGroupName(name))
            End If
            For Each o In frmUsers.GetcontrolSelectionUsers()
                OM.ChatCommands.ExtendsGroupChat.InviteUser(groupChat, groupArg, CType(o, Jid), False)
            Next
            frmUsers.ClearSelectedUsers()
            USER_GRIDVIEW_DRAG_OVER = String.Empty
            DisableDragControls(xArg, True)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>A message of this chat dragged onto it: the reply bar quotes it.</summary>
    Private Sub ReplyMessage()
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            MSGDRAG = String.Empty
            If xArg Is Nothing Then Return
            DisableDragControls(xArg, True)
            If _activeElement Is Nothing Then Return
            If Not String.IsNullOrEmpty(xArg._editmsgid) Then CancelEditMessage()
            Dim element As SelectMessageArg = GetSelectMessageDetails()
            If element Is Nothing OrElse Not element.IsValid Then Return

            Dim replyMessageID As String = element.OrgMessageID
            If element.IsForward AndAlso Not String.IsNullOrEmpty(element.ParentID) Then replyMessageID = element.ParentID
            Dim msg As String = If(element.Content, String.Empty)
            If msg.ToLower.Contains("id=""highlight_span") Then msg = StringHelper.RemoveHighlightSpanTag(msg)
            msg = StringHelper.ReplaceVblfToVbcrlf(msg)
            msg = StringHelper.ReplaceEmojiImgToSymbol(StringHelper.GetHtmlDocument(msg))
            msg = StringHelper.ReplacePREToEmpty(msg)
            msg = StringHelper.ReplaceReplyMessageToEmpty(msg)
            msg = StringHelper.ReplaceBRamp(msg)
            msg = StringHelper.ReplaceGTamp(msg)
            msg = StringHelper.ReplaceLTamp(msg)
            msg = Pathing.RemoveAnchorTag(msg)
            If element.IsFile Then
                Try
                    msg = New Uri(msg).LocalPath
                Catch ex As Exception
                End Try
            End If
            With xArg
                .replymessageID = replyMessageID
                .replydisplayName = element.DisplayName
                .replymessageDate = element.MessageDate
                .replyisFile = element.IsFile
                .isreply = True
                .replycontent = msg
            End With
            ShowReplyMessage(replyMessageID, element.DisplayName, msg, element.MessageDate, element.IsFile, False, "", "")
            SetSendFocus(False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Plugin host requests"

    ''' <summary>A plugin asks to answer a message of a user: that user's chat opens with the reply bar.</summary>
    Public Shared Sub InvokeAppendReplyMessage(ByVal userID As Long, ByVal replyMessageID As String, ByVal message As String, ByVal messageDate As String)
        Try
            Dim u As LUser = UserCollection.GetUser(userID)
            If u Is Nothing Then Return
            Dim cm As ChatMaster = Actions.OpenChatWindow(u, True, False)
            If cm Is Nothing Then Return
            Dim xArg As ExtendsChatArgs = cm.GetExtendsArg()
            If xArg Is Nothing Then Return
            With xArg
                .replymessageID = replyMessageID
                .replydisplayName = u.Name
                .replymessageDate = messageDate
                .replyisFile = False
                .isreply = True
                .replycontent = message
            End With
            cm.ShowReplyMessage(replyMessageID, u.Name, message, messageDate, False, False, "", "")
            cm.SetSendFocus(False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub InvokeRemoveGroupChatClient(ByVal key As String, ByVal name As String)
        Try
            If String.IsNullOrEmpty(key) OrElse String.IsNullOrEmpty(name) Then Return
            Actions.RemoveUserChat(key, name)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>A plugin adds users (comma list) to an open group chat.</summary>
    Public Shared Sub AppendInviteMessage(ByVal groupKey As String, ByVal inviteUsers As String)
        Try
            If Not ICHAT_TABS.IsGroupChatFormExsits(groupKey) Then Return
            Dim groupChat As ChatMaster = ICHAT_TABS.GetGroupChatForm(groupKey)
            If groupChat Is Nothing Then Return
            OM.ChatCommands.ExtendsGroupChat.InviteUsers(groupChat, ICHAT_TABS.GetExtendsArg(groupChat, groupKey), inviteUsers)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>The cmd numbers of a voice, video or desktop request (R=1 / D=1) in a chat.</summary>
    Private NotInheritable Class IQType
        Public Enum chatview
            desktopencodestart = 54
            videoencodestart = 55
            voiceencodestart = 56
        End Enum
    End Class

End Class
