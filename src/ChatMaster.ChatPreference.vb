' Handles how the chat window looks and loads its history. The font settings are turned into an
' inline CSS string for the HTML chat view and into a Font and fore colour for the send box. When
' the language is not English, menu and tooltip captions are translated. Chat and gallery history
' is read from month-based log tables through OMLOGDB, rendered with AppendChatLogs and written
' into the webChat document. The first message ID and date of each loaded batch are stored back on
' the ExtendsChatArgs, so the next "previous messages" request knows where to resume. Gallery
' loading also shares the userloglistcount field across calls to decide when enough items have
' been gathered.
Imports OM.Common
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.server
Imports OM.Common.ChatProtocol
Imports OM.Common.Func
Imports OM.File
Imports OM.User
Imports OM.Common.Modcommon
Imports OM.Client
Imports NHunspellExtender
Imports OM.RD
Imports OM.Plugin
Imports System.IO
Imports OM.Packet.protocol.server.Server
Imports OM.Common.Database
Imports OM.DragDrop
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions
Imports System.Linq
Imports OM.OMDB
Imports OM.OMDB.DTO

Partial Public Class ChatMaster : Inherits Details


#Region "Chat Preference"

    ''' <summary>
    ''' Builds the inline style for the HTML chat view from the CHAT_FONT_* settings. If formatting
    ''' fails, the error is logged and the function falls through, returning Nothing.
    ''' </summary>
    Public Function GetHtmlHeaderStyle() As String
        Try
            ' The trailing "p {line-height: 2pt;}" is passed in as argument {6} rather than
            ' written into the format string. Literal braces in a String.Format pattern would
            ' otherwise have to be doubled.
            Dim FontStyle = String.Format("background-color:#ffffff;margin-top: 0px; line-height: normal; white-space: normal; word-wrap: break-word;overflow: auto;color: {0};text-decoration:{1};font-style:{2};font-weight:{3};FONT-FAMILY:{4};font-size:{5}pt;p {6}", CHAT_FONT_COLOR, CHAT_FONT_UNDERLINE, CHAT_FONT_ITALIC, CHAT_FONT_BOLD, CHAT_FONT_NAME, CHAT_FONT_SIZE, "{line-height: 2pt;}")
            Return FontStyle
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Applies the chat font to the send box, but only in compact view. The other views keep the
    ''' send box font untouched.
    ''' </summary>
    Public Sub GetRTFHtmlHeaderStyle()
        Try
            If Not COMPACT_CHAT_VIEW Then Exit Sub
            Dim FontStyle As System.Drawing.FontStyle
            ' FontStyle starts at Regular (0), and each flag is added at most once, so "+=" gives
            ' the same result as Or. For example, bold, italic and underline give 1 + 2 + 4 = 7.
            If Not CHAT_FONT_BOLD.Equals("Normal") Then
                FontStyle = System.Drawing.FontStyle.Bold
            End If

            If Not CHAT_FONT_ITALIC.Equals("Normal") Then
                FontStyle += System.Drawing.FontStyle.Italic
            End If

            If Not CHAT_FONT_UNDERLINE.Equals("none") Then
                FontStyle += System.Drawing.FontStyle.Underline
            End If
            ' CInt rounds a fractional size to a whole point size. A non-numeric size throws, gets
            ' logged, and leaves the previous font in place.
            txtSend.Font = New System.Drawing.Font(CHAT_FONT_NAME, CInt(CHAT_FONT_SIZE), FontStyle)
            SetSendBoxForeColor()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' In compact view, a black chat colour is replaced by the template's fore colour so the text
    ''' stays readable on the themed send box. The global CHAT_FONT_COLOR is overwritten too, so
    ''' GetHtmlHeaderStyle picks up the replacement afterwards. Other views always use the template
    ''' colour.
    ''' </summary>
    Private Sub SetSendBoxForeColor()
        Try
            If COMPACT_CHAT_VIEW Then
                If CHAT_FONT_COLOR = "#000000" OrElse CHAT_FONT_COLOR.ToLower = "black" Then
                    CHAT_FONT_COLOR = FromColor(Template.FORE_COLOR)
                End If
                ' ColorTranslator.FromHtml accepts both "#rrggbb" values and named colours. An
                ' unparseable value throws and is logged.
                txtSend.ForeColor = ColorTranslator.FromHtml(CHAT_FONT_COLOR)
            Else
                txtSend.ForeColor = Template.FORE_COLOR
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Translates captions and tooltips through ChangeLanguageForText. It returns at once for
    ''' English, because the designer captions are already English.
    ''' </summary>
    Public Sub ChangeChatLanguage()
        Try
            If OM_LANGUAGE.Equals("English") Then Exit Sub

            mnuCloseOtherTab.Text = ChangeLanguageForText("Close Other Tabs")
            mnuCloseTab.Text = ChangeLanguageForText("Close Tab")
            mnuAllowEnter.Text = ChangeLanguageForText("Allow Enter")
            lblSearchStatus.Text = ChangeLanguageForText("No Matches Found!")
            mnuEarlierMessage.Text = ChangeLanguageForText("Load Earlier Messages")

            ToolTip1.SetToolTip(lblViewLog, ChangeLanguageForText("View Log"))
            ToolTip1.SetToolTip(picVideoconference, ChangeLanguageForText("Video Conference"))
            ToolTip1.SetToolTip(picSmiley, ChangeLanguageForText("Smiley"))
            ToolTip1.SetToolTip(picAcknowledgment, ChangeLanguageForText("Acknowledgment Message"))
            ToolTip1.SetToolTip(picVoiceChat, ChangeLanguageForText("Voice Call"))
            ToolTip1.SetToolTip(picSeal, ChangeLanguageForText("Off-the-Record"))
            ToolTip1.SetToolTip(picPresetMessage, ChangeLanguageForText("Preset Messages"))
            ToolTip1.SetToolTip(picBuzz, ChangeLanguageForText("Buzz"))
            ToolTip1.SetToolTip(picScreenClipper, ChangeLanguageForText("Screen Clipper (Ctrl+S)"))
            ToolTip1.SetToolTip(picText, ChangeLanguageForText("Font"))
            ToolTip1.SetToolTip(picFileSend, ChangeLanguageForText("Send File"))
            ToolTip1.SetToolTip(picViewDesktop, ChangeLanguageForText("Share Desktop/Screen"))
            ToolTip1.SetToolTip(picVideoChat, ChangeLanguageForText("Video Call"))
            ToolTip1.SetToolTip(picMicMute, ChangeLanguageForText("Mic Mute"))

            txtSearchLog.Text = ChangeLanguageForText("Search")
            mnuCopyReceive.Text = ChangeLanguageForText("Copy")
            mnuShowToolbar.Text = ChangeLanguageForText("Show Toolbar")
            mnuCopyLastMessage.Text = ChangeLanguageForText("Copy Last Message")
            mnuPrint.Text = ChangeLanguageForText("Print")
            mnuEditMessage.Text = ChangeLanguageForText("Edit Message")
            mnuDeleteMessage.Text = ChangeLanguageForText("Delete Message")
            mnuSendAcknowledgedMessage.Text = ChangeLanguageForText("Send Acknowledgment")
            mnuAcknowledgeMessage.Text = ChangeLanguageForText("Acknowledge Message")
            mnuReplyMessage.Text = ChangeLanguageForText("Reply Message")
            mnuReplyPrivately.Text = ChangeLanguageForText("Reply Privately")
            ' The "..." suffix is added after translation, so it is not part of the lookup text.
            mnuForwardMessage.Text = ChangeLanguageForText("Forward Message") & "..."

            mnuOpenFileFolder.Text = ChangeLanguageForText("Open Folder")
            mnuMoveFile.Text = ChangeLanguageForText("Move File")

            mnuSelectAllChat.Text = ChangeLanguageForText("Select All")
            mnuViewLog.Text = ChangeLanguageForText("View Log")
            mnuSendClipboardImage.Text = ChangeLanguageForText("Send Clipboard Image")

            mnuToday.Text = ChangeLanguageForText("Today")
            mnuYesterday.Text = ChangeLanguageForText("From Yesterday")
            mnuLast3Days.Text = ChangeLanguageForText("Last 3 Days")
            mnuLast7Days.Text = ChangeLanguageForText("Last 7 Days")
            mnuLast1Month.Text = ChangeLanguageForText("Last 1 Month")
            mnuLast3Months.Text = ChangeLanguageForText("Last 3 Months")

            ' The second set of date-range items repeats the first set's captions for the other
            ' history menu.
            mnuToday1.Text = ChangeLanguageForText("Today")
            mnuYesterday1.Text = ChangeLanguageForText("From Yesterday")
            mnuLast3Days1.Text = ChangeLanguageForText("Last 3 Days")
            mnuLast7Days1.Text = ChangeLanguageForText("Last 7 Days")
            mnuLast1Month1.Text = ChangeLanguageForText("Last 1 Month")
            mnuLast3Months1.Text = ChangeLanguageForText("Last 3 Months")

            mnuAllHistory.Text = ChangeLanguageForText("All")
            mnuAllLog.Text = ChangeLanguageForText("All")

            mnuCutSend.Text = ChangeLanguageForText("Cut")
            mnuCopySend.Text = ChangeLanguageForText("Copy")
            mnuPasteSend.Text = ChangeLanguageForText("Paste")
            mnuDeleteSend.Text = ChangeLanguageForText("Delete")
            mnuSelectAllSend.Text = ChangeLanguageForText("SelectAll")
            mnuPresetMessages.Text = ChangeLanguageForText("Preset Messages")

            mnustarredmsg.Text = ChangeLanguageForText("Star this Message")
            mnuCreateAsTask.Text = ChangeLanguageForText("Create As Task") & "..."

            mnuUsers.Text = ChangeLanguageForText("Users") & "..."
            mnuChatGroups.Text = ChangeLanguageForText("Groups")
            mnuGroups.Text = ChangeLanguageForText("Departments")

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Base"

    ''' <summary>
    ''' Convenience overload that packs the dates into a ChatLogArg. With the default of one month,
    ''' the worker loop makes two passes: the start month and the month after it.
    ''' </summary>
    Private Sub GetChatLogforDate(xArg As ExtendsChatArgs, chatKey As String, startdate As Date, enddate As Date, Optional months As Integer = 1)
        Try
            GetChatLogforDate(xArg, New ChatLogArg With {
                              .ChatKey = chatKey,
                              .StartDate = startdate, .EndDate = enddate, .Months = months
                              })
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gallery counterpart of the overload above. Its default of 0 months means the loader starts
    ''' from the first month table in its walk.
    ''' </summary>
    Private Sub GetGalleryLogforDate(xArg As ExtendsChatArgs, chatKey As String, startdate As Date, enddate As Date, Optional months As Integer = 0)
        Try

            GetGalleryLogforDate(xArg, New ChatLogArg With {
                              .ChatKey = chatKey,
                              .StartDate = startdate, .EndDate = enddate, .Months = months
                              })
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Group"

    ''' <summary>
    ''' Loads the recent log of a group chat into its tab. The subject entry is put first so it
    ''' renders above the messages. Nothing is drawn when there are no recent messages.
    ''' </summary>
    Public Sub GetGroupChatLogforRecentTab(ByVal xArgs As ExtendsChatArgs)
        Try
            Dim list As List(Of UserLog)
            Dim subjectLog As UserLog
            OMLOGDB.GetGroupChatRecentLogAndSubject(xArgs.Key, list, subjectLog)
            If list Is Nothing OrElse list.Count = 0 Then Exit Sub
            Dim historyFromDate = xArgs.HistoryFirstMessageDate
            Dim historyFirstMessageId = xArgs.HistoryFirstMessageID
            Dim isNewTab = False
            Dim firstMessageId As String = String.Empty
            Dim firstMessageCreatedTime As DateTime = #1/1/1900#

            Dim isActivatedShowPreviousMessage As Boolean = xArgs.ActivatedShowPreviousMessages
            Dim sbChatContent As New Text.StringBuilder
            ' The "show previous" flag is cleared right away, so it only affects this one load.
            xArgs.ActivatedShowPreviousMessages = False
            ' The browser document is created and styled on first use, before its DOM is cast to
            ' IHTMLDocument2.
            If webChat.Document Is Nothing Then
                BrowserControlDocumentWrite()
                LoadStyleSheet()
            End If
            _htmlDocument = TryCast(webChat.Document.DomDocument, mshtml.IHTMLDocument2)
            If subjectLog IsNot Nothing Then
                list.Insert(0, subjectLog)
            End If
            If list IsNot Nothing AndAlso list.Count > 0 Then
                If String.IsNullOrEmpty(firstMessageId) Then
                    firstMessageId = list.Item(0).MessageID
                    firstMessageCreatedTime = ToDateTime(list.Item(0).CreatedTime)
                End If
                sbChatContent.Append(AppendChatLogs(xArgs, list, False, False))
            End If
            If list IsNot Nothing AndAlso list.Count > 0 Then
                list.Clear()
                list = Nothing
            End If
            If isNewTab AndAlso Not isActivatedShowPreviousMessage Then
                ICHAT_TABS.ClearBody(Me, xArgs)
                InsertTopLoadingImage(xArgs)
            End If
            ' Recent messages are appended at the end of the view, which is then scrolled to the
            ' bottom.
            AppendHtml(xArgs.Key, sbChatContent.ToString(), "")
            ScrollToBottom(xArgs, False)
            sbChatContent.Clear()
        Catch ex As Exception
            LogData("GetChatLogforDate", ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Main history loader. It walks month log tables from StartDate, renders every batch found,
    ''' and then either appends it (fresh load) or inserts it above the existing content (older
    ''' messages). Finally it records the resume point on xArg and handles unread-message
    ''' follow-ups.
    ''' </summary>
    Private Sub GetChatLogforDate(xArg As ExtendsChatArgs, logArg As ChatLogArg)
        Dim records As List(Of UserLog)
        Try
            ' When chat logs are not saved locally, history is fetched from the server instead,
            ' and none of the month-table logic runs.
            If CHATLOG_SAVE = False Then
                LoadUserLogsFromServer(xArg.HistoryFirstMessageDate, xArg.HistoryFirstMessageID)
                Exit Sub
            End If
            Dim startdate = logArg.StartDate
            Dim enddate = logArg.EndDate
            Dim months = logArg.Months
            Dim tableNames As String
            Dim shortdate As Date

            Dim historyFromDate = xArg.HistoryFirstMessageDate
            Dim historyFirstMessageId = xArg.HistoryFirstMessageID
            Dim isNewTab = False
            Dim firstMessageId As String = String.Empty
            Dim firstMessageCreatedTime As DateTime = #1/1/1900#
            ' Both request flags are captured here and then reset, so they steer only this call.
            Dim isActivatedShowPreviousMessage As Boolean = xArg.ActivatedShowPreviousMessages
            Dim isActivatedLoadMoreMessagesIfNotExists As Boolean = xArg.IsLoadMoreMessagesIfNotExists
            If IsWebBrowserDisposed(True) Then Exit Sub
            SetPrevHighlightsLength()
            xArg.ActivatedShowPreviousMessages = False
            xArg.IsLoadMoreMessagesIfNotExists = False
            Dim sbChatContent As Text.StringBuilder

            ' Once the document is ready, the saved resume point is dropped and the load is
            ' treated as a new tab. That means the append path below is taken. If this block
            ' throws, the earlier values survive and the insert-above path is used instead.
            Try
                If webChat.Document Is Nothing Then
                    BrowserControlDocumentWrite()
                    LoadStyleSheet()
                End If
                _htmlDocument = TryCast(webChat.Document.DomDocument, mshtml.IHTMLDocument2)
                historyFromDate = #1/1/1900#
                historyFirstMessageId = String.Empty
                isNewTab = True
                ClearPrevData(xArg)
            Catch ex As Exception
                LogData("GetChatLogforDate1", ex)
            End Try
            sbChatContent = New Text.StringBuilder
            shortdate = startdate
            ShowPrevMessageLoader(xArg, historyFirstMessageId)
            Dim query As String = String.Empty

            ' Makes months + 1 passes, one month table per pass, advancing shortdate by one month
            ' each time. For example, months = 2 reads the start month and the two months after
            ' it.
            For i As Integer = 1 To months + 1
                ' A date that has passed enddate is skipped, unless it falls in enddate's month.
                ' For example, with a start day of 20 and an end day of 10, the last pass lands on
                ' day 20 of the end month. That is later than enddate, but the end month's table
                ' is still read.
                If shortdate > enddate Then
                    If shortdate.Month.Equals(enddate.Month) Then
                    Else
                        shortdate = shortdate.AddMonths(1)
                        Continue For
                    End If
                End If
                tableNames = OMLOGDB.CTableName(shortdate)
                ' Chat rooms filter by date range and group chats read the whole table. Single
                ' chats filter by date range and by the user's ID.
                If xArg.IsChatRoom Then
                    records = OMLOGDB.GetGroupChatLogbetweenDates(tableNames, startdate, enddate, xArg.Key)
                ElseIf xArg.IsGroupChat Then
                    records = OMLOGDB.GetGroupChatLog(tableNames, xArg.Key)
                Else
                    records = OMLOGDB.GetLogofUserBetweenDates(tableNames, startdate, enddate, UserID(xArg.Key))
                End If
                If records IsNot Nothing AndAlso records.Count > 0 Then
                    ' The first non-empty batch supplies the resume point. For chat rooms,
                    ' startdate moves to that message's day, so HistoryFromDate reflects the
                    ' actual earliest message.
                    If String.IsNullOrEmpty(firstMessageId) Then
                        firstMessageId = records.Item(0).MessageID
                        firstMessageCreatedTime = ToDateTime(records.Item(0).CreatedTime)
                        If xArg.IsChatRoom Then
                            startdate = firstMessageCreatedTime.Date
                        End If
                    End If
                    sbChatContent.Append(AppendChatLogs(xArg, records, False, False))
                End If
                shortdate = shortdate.AddMonths(1)
            Next i
            If records IsNot Nothing AndAlso records.Count > 0 Then
                records.Clear()
                records = Nothing
            End If
            ' The body is cleared on fresh loads. It is also always cleared for the Today view.
            ' Otherwise, existing content is kept for "previous messages" loads.
            If isNewTab Then
                If Not isActivatedShowPreviousMessage OrElse xArg.ChatHistoryType = ChatHistoryType.Today Then
                    ICHAT_TABS.ClearBody(Me, xArg)
                    InsertTopLoadingImage(xArg)
                End If
            End If
            ' Non-empty results store where the next older load should resume.
            If sbChatContent.Length > 0 Then
                xArg.HistoryFromDate = startdate
                xArg.HistoryFirstMessageID = firstMessageId
                xArg.HistoryFirstMessageDate = firstMessageCreatedTime
            Else
                ' An empty Today view resets the markers to the 1900 sentinel and an empty ID.
                ' Later checks treat that pair as "nothing loaded".
                If xArg.ChatHistoryType = ChatHistoryType.Today Then
                    xArg.HistoryFirstMessageDate = #1/1/1900#
                    xArg.HistoryFromDate = #1/1/1900#
                    xArg.HistoryFirstMessageID = String.Empty
                Else
                    ' An empty result for an explicit previous-messages or load-more request hands
                    ' off to ChatLog. The last argument is False for load-more and True otherwise.
                    ' Any other empty load just offers the link for the next earlier period.
                    If isActivatedShowPreviousMessage OrElse isActivatedLoadMoreMessagesIfNotExists Then
                        ChatLog(logArg.ChatKey, xArg.ChatHistoryType, IIf(isActivatedLoadMoreMessagesIfNotExists, False, True))
                    Else
                        DisplayShowPreviousMessageLink(xArg, months - 1, historyFirstMessageId)
                    End If
                End If
                Exit Sub
            End If
            HidePrevMessageLoader(xArg, historyFirstMessageId)
            ' With a prior first message, the new batch is older content. It is inserted at the
            ' top, under a date header when a real date (later than 1900) is known, and the view
            ' stays on that message. Without one, the batch is appended and the view jumps to the
            ' bottom.
            If Not String.IsNullOrEmpty(historyFirstMessageId) Then
                If historyFromDate.Year > 1900 Then DisplayDateHeader(xArg.Key, historyFromDate, True)
                InsertHtml(xArg.Key, sbChatContent.ToString())
                ScrollMessage(xArg, historyFirstMessageId)
            Else
                AppendHtml(xArg.Key, sbChatContent.ToString(), "")
                ScrollToBottom(xArg, False)
            End If
            sbChatContent.Clear()
            ' Views other than Today get a link to load further back, keyed by the new earliest
            ' message.
            If Not xArg.ChatHistoryType = ChatHistoryType.Today Then
                DisplayShowPreviousMessageLink(xArg, months - 1, firstMessageId)
            End If

            ' For single chats with unread messages, an unread update is queued under "UNREAD_"
            ' plus the user ID, with an interval of 3, when the contact is Away, Busy or Online.
            ' Other statuses queue nothing. Without a per-message unread list, all unread IDs are
            ' moved instead.
            If xArg.MessageType.Equals(MessageType.SingleChatMessage) AndAlso xArg.ToUser IsNot Nothing Then
                If xArg.UnreadMessages IsNot Nothing AndAlso xArg.UnreadMessages.Count > 0 Then
                    Select Case xArg.ToUser.UserStatus
                        Case OM.User.UserStatus.Away, OM.User.UserStatus.Busy, OM.User.UserStatus.Online
                            ToDoIntervalTask.Add("UNREAD_" & xArg.ToUser.UserId, AddressOf BeginInvokeUpdateUnreadMessage, 3)
                        Case Else
                    End Select
                ElseIf xArg.AllUnreadMessages IsNot Nothing AndAlso xArg.AllUnreadMessages.Count > 0 Then
                    MoveAllUnReadMessageID(xArg)
                End If
            End If
            DownloadForwardAutoFiles()
            ' New messages are checked only when this user has unread entries, the tab is active
            ' and the window is active.
            If UnreadMessageCollection.CheckUserExists(xArg.Key) AndAlso IsActiveChatTab(xArg.Key) AndAlso IsActiveWindow(Handle) Then CheckNewMessageExists()

            SetScrollPosition(xArg)
        Catch ex As Exception
            LogData("GetChatLogforDate", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a "No &lt;gallery type&gt; message" block for the tab. If the page already reports
    ''' such a block for this key, it is hidden and no new one is built.
    ''' </summary>
    Private Sub InsertGalleryNotFoundMessage(xArg As ExtendsChatArgs)
        Try
            If webChat.Document.InvokeScript("checkgallerynotfoundmessage", New String() {xArg.Key}) Then
                webChat.Document.InvokeScript("hidegallerynotfoundmessage", New String() {xArg.Key})
                Exit Sub
            End If
            Dim msg As String = GetGalleryName(xArg.GalleryView)
            Dim html = String.Format("<div id='gallerynot-{0}' class='msg_alertstatus_main' style='padding-top:20px' ><div class='radius_box'><span class='msg_alertstatus'>{1}</span></div></div><br />", xArg.Key, ChangeLanguageForText("No") & " " & msg & " " & ChangeLanguageForText("message"))
            webChat.Document.InvokeScript("showgallerynotfoundmessage", New String() {xArg.Key, html})
        Catch ex As Exception
            LogData("GetChatLogforDate", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a gallery type to its translated label. Any value not listed falls back to "Images".
    ''' </summary>
    Private Function GetGalleryName(galleryview As GalleryType) As String
        Try
            Dim name As String = ChangeLanguageForText("Images")
            Select Case galleryview
                Case GalleryType.AllFiles
                    name = ChangeLanguageForText("All Files")
                Case GalleryType.Images
                    name = ChangeLanguageForText("Images")
                Case GalleryType.Documents
                    name = ChangeLanguageForText("Documents")
                Case GalleryType.Links
                    name = ChangeLanguageForText("Links")
                Case GalleryType.AudioVideos
                    name = ChangeLanguageForText("Audio/Videos")
                Case GalleryType.Starred
                    name = ChangeLanguageForText("Starred")
            End Select
            Return name
        Catch ex As Exception
            LogData("GetGalleryName", ex)
        End Try
    End Function

    ''' <summary>
    ''' Loads one month of gallery items, taken from the table of enddate's month. If fewer than 10
    ''' items have been gathered so far, it asks GalleryLog for the next month and stops. It also
    ''' remembers the oldest item so later loads can continue from there.
    ''' </summary>
    Private Sub GetGalleryLogforDate(xArg As ExtendsChatArgs, logArg As ChatLogArg)
        Try
            Dim startdate = logArg.StartDate
            Dim enddate = logArg.EndDate
            Dim months = logArg.Months
            Dim galleryHistoryFromDate = xArg.GalleryHistoryFirstMessageDate
            Dim tableNames As String
            Dim records As List(Of UserLog)
            Dim galleryHistoryFirstMessageId = xArg.GalleryHistoryFirstMessageID
            Dim firstMessageId As String = String.Empty
            Dim firstMessageCreatedTime As DateTime = #1/1/1900#
            ' The number of month tables caps how far the Months counter may walk.
            Dim chatdates As List(Of TableLog) = OMLOGDB.GetAllMonthTablesDescendingOrder()
            If IsWebBrowserDisposed(True) Then Exit Sub
            Dim sbGalleryChatContent As Text.StringBuilder

            Try
                _htmlDocument = TryCast(webChat.Document.DomDocument, mshtml.IHTMLDocument2)
                ClearGalleryPrevData(xArg)
            Catch ex As Exception
                LogData("GetGalleryLogforDate", ex)
            End Try
            sbGalleryChatContent = New Text.StringBuilder
            ShowGalleryPrevMessageLoader(xArg, galleryHistoryFirstMessageId)

            tableNames = OMLOGDB.CTableName(enddate)
            If xArg.IsChatRoom Then
                records = OMLOGDB.GetGalleryGroupChatLogbetweenDates(tableNames, startdate, enddate, xArg.Key, xArg.GalleryView)
            ElseIf xArg.IsGroupChat Then
                records = OMLOGDB.GetGalleryGroupChatLog(tableNames, xArg.Key, xArg.GalleryView)
            Else
                records = OMLOGDB.GetGalleryLogofUserBetweenDates(tableNames, startdate, enddate, UserID(xArg.Key), xArg.GalleryView)
            End If
            If records IsNot Nothing AndAlso records.Count > 0 Then
                ' Unlike the chat loader, the last record, not the first, is taken as the resume
                ' point for gallery results.
                If Not String.IsNullOrEmpty(records.Item(records.Count - 1).MessageID) Then
                    firstMessageId = records.Item(records.Count - 1).MessageID
                    firstMessageCreatedTime = ToDateTime(records.Item(records.Count - 1).CreatedTime)
                    If xArg.IsChatRoom Then
                        startdate = firstMessageCreatedTime.Date
                    End If
                End If
                sbGalleryChatContent.Append(AppendChatLogs(xArg, records, False, True))
            End If
            If records IsNot Nothing AndAlso records.Count > 0 Then
                ' userloglistcount is a field, so it keeps the running total across the chained
                ' month loads until the threshold of 10 is reached.
                userloglistcount = userloglistcount + records.Count
                records.Clear()
                records = Nothing
            End If
            ' At 10 or more items, the counter resets and the resume point is stored. Rendering
            ' then happens below.
            If (sbGalleryChatContent.Length > 0 AndAlso userloglistcount >= 10) Then
                userloglistcount = 0
                xArg.GalleryHistoryFromDate = startdate
                xArg.GalleryHistoryFirstMessageID = firstMessageId
                xArg.GalleryHistoryFirstMessageDate = firstMessageCreatedTime
            Else
                ' Below the threshold, whatever was found is shown immediately, and the next month
                ' is requested if one exists. For example, 4 items with Months 0 and 6 tables
                ' leads to a GalleryLog call with Months 1.
                If sbGalleryChatContent.Length > 0 Then
                    xArg.GalleryHistoryFromDate = startdate
                    xArg.GalleryHistoryFirstMessageID = firstMessageId
                    xArg.GalleryHistoryFirstMessageDate = firstMessageCreatedTime
                    InsertGalleryHtml(xArg.Key, sbGalleryChatContent.ToString())
                    GalleryScrollMessage(xArg, galleryHistoryFirstMessageId)
                    sbGalleryChatContent.Clear()
                End If
                logArg.Months = logArg.Months + 1
                If logArg.Months < chatdates.Count Then
                    GalleryLog(logArg.ChatKey, xArg.GalleryChatHistoryType, logArg.Months, True)
                    Exit Sub
                End If
            End If
            HideGalleryPrevMessageLoader(xArg, galleryHistoryFirstMessageId)
            ' With a prior resume ID, the batch goes above the existing items and the view scrolls
            ' to that item. Otherwise it is appended and the gallery scrolls to its top. Either
            ' way, any not-found block is hidden first.
            If Not String.IsNullOrEmpty(galleryHistoryFirstMessageId) Then
                webChat.Document.InvokeScript("hidegallerynotfoundmessage", New String() {xArg.Key})
                InsertGalleryHtml(xArg.Key, sbGalleryChatContent.ToString)
                GalleryScrollMessage(xArg, galleryHistoryFirstMessageId)
            Else
                webChat.Document.InvokeScript("hidegallerynotfoundmessage", New String() {xArg.Key})
                AppendGalleryHtml(xArg.Key, sbGalleryChatContent.ToString(), "")
                webChat.Document.InvokeScript("galleryscrolltotop", New String() {"gallery_" & xArg.Key})
            End If
            sbGalleryChatContent.Clear()
            ' This compares the starting months value, not the one updated above. While more month
            ' tables remain, a link for the next month is offered. Once all tables have been
            ' walked without any item found, the not-found block is shown.
            If months < chatdates.Count - 1 Then
                logArg.Months = logArg.Months + 1
                DisplayGalleryShowPreviousMessageLink(xArg, logArg.Months, firstMessageId)
            Else
                If String.IsNullOrEmpty(xArg.GalleryHistoryFirstMessageID) Then
                    InsertGalleryNotFoundMessage(xArg)
                End If
            End If

        Catch ex As Exception
            LogData("GetChatLogforDate", ex)
        End Try
    End Sub

#End Region

End Class
