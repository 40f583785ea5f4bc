' Loads chat history into the embedded HTML chat view, either from local monthly log tables or by
' sending a request to the server. Menu handlers check a pair of menu items and call a period
' loader (today, yesterday, 3 or 7 days, 1 or 3 months). Each loader stamps the history type on
' the per-chat ExtendsChatArgs and passes a date range to GetChatLogforDate. AllLog walks the
' month tables newest first, prepending one month at a time with a "show previous" link that
' carries the next month index, and falls back to the server when local saving is off or the
' tables run out. LoadEarlierMessageLogs takes a message with the same mid and dt attributes that
' LoadUserLogsFromServer sends, inserts the batch and scrolls. Paging state is kept between calls
' in xArg's HistoryFromDate, HistoryFirstMessageID, HistoryFirstMessageDate and ChatHistoryType.
Imports System.Text
Imports mshtml
Imports OM
Imports OM.Common
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "Vars"

#End Region

#Region "WebClient Gallery"

    ''' <summary>
    ''' Shows one month of gallery history; monthCnt is an index into the month tables, which come
    ''' newest first, so 0 means the latest table.
    ''' </summary>
    Public Sub GalleryLog(ByVal chatKey As String, ByVal cHistryType As Short, ByVal monthCnt As Integer, Optional ByVal isActivatedShowPreviousMessages As Boolean = True)
        Try
            Dim currDate As DateTime = Now
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(Me, chatKey)
            xArg.GalleryActivatedShowPreviousMessages = isActivatedShowPreviousMessages
            Dim allLogMonthTable As List(Of OMDB.DTO.TableLog) = OMLOGDB.GetAllMonthTablesDescendingOrder()
            Dim fromDate As DateTime = Nothing
            Dim toDate As DateTime = Nothing
            If allLogMonthTable IsNot Nothing Then
                ' An index past the end stops here. An index equal to the count falls through with
                ' no month chosen, so fromDate and toDate keep the default DateTime value.
                If monthCnt > allLogMonthTable.Count Then
                    Return
                End If
                If allLogMonthTable.Count > 0 AndAlso monthCnt < allLogMonthTable.Count Then
                    ' Table names are "M" followed by a four-digit year and a two-digit month, so
                    ' after removing "M" the first four characters give the year and the next two
                    ' give the month.
                    Dim monthYear As String = allLogMonthTable(monthCnt).MonthTableName.Replace("M", "")
                    currDate = ToDateTime(String.Format("{0}-{1}-1", monthYear.Substring(0, 4), monthYear.Substring(4, 2)))
                    fromDate = currDate
                    ' One month later minus one day is the last day of the same month, whether
                    ' that is the 28th or the 31st, so the range covers the whole month.
                    toDate = currDate.AddMonths(1).AddDays(-1)
                End If
            End If
            GetGalleryLogforDate(xArg, xArg.Key, fromDate, toDate, monthCnt)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "All History"

    ''' <summary>
    ''' monthCnt is an index into the newest-first month table list. firstMessageID is the ID of the
    ''' message that was at the top of the view and is used to keep the scroll position; the method
    ''' calls itself with the next index to pass over empty months.
    ''' </summary>
    Public Sub AllLog(ByVal chatKey As String, Optional ByVal monthCnt As Short = 0, Optional ByVal firstMessageID As String = "")
        Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(Me, chatKey)
        Dim nextMonthTable As String = String.Empty
        Dim userLogLst As List(Of OMDB.DTO.UserLog)
        Dim lst As List(Of OMDB.DTO.TableLog)
        Dim content As New StringBuilder
        Dim firstTime As Boolean
        ' Keeps the anchor as it was when this call began, so the loader can be hidden and the
        ' view scrolled back to that message after older content is prepended above it.
        Dim tmpFirstMessageID As String = firstMessageID 'only first 
        Dim isUser As Boolean
        Dim fromDate As DateTime
        Dim toDate As DateTime
        Dim previousHistoryType As ChatHistoryType = xArg.ChatHistoryType
        Try
            Try
                xArg.ChatHistoryType = ChatHistoryType.All

                ' When logs are not saved locally there are no month tables to read, so the
                ' request goes straight to the server.
                If Not CHATLOG_SAVE Then
                    LoadUserLogsFromServer(xArg.HistoryFirstMessageDate, xArg.HistoryFirstMessageID)
                    Return
                End If
                If monthCnt = 0 Then 'first time, so we need to add in the date
                    ' Continuing case: already in All mode, a real HistoryFromDate is recorded
                    ' (year after the 1900 sentinel), and the document body exists.
                    If previousHistoryType = ChatHistoryType.All AndAlso xArg.HistoryFromDate.Year > 1900 AndAlso _htmlDocument.body.innerHTML IsNot Nothing Then
                        isUser = True
                        Dim userFromDate As DateTime = xArg.HistoryFromDate
                        If xArg.HistoryFromDate.Day = 1 Then userFromDate = userFromDate.AddMonths(-1)
                        fromDate = New DateTime(userFromDate.Year, userFromDate.Month, 1)
                        toDate = xArg.HistoryFromDate.AddDays(-1)

                        ' Builds the month table name in the same "M" + yyyy + MM format as the
                        ' stored names; the invariant culture keeps the month as two plain digits.
                        nextMonthTable = String.Format("M{0}{1}", userFromDate.Year, userFromDate.ToString("MM", Globalization.CultureInfo.InvariantCulture))
                        tmpFirstMessageID = xArg.HistoryFirstMessageID
                        firstMessageID = xArg.HistoryFirstMessageID
                    Else
                        ' Fresh start: the chat body is cleared, a loading image is added at the
                        ' top, and the first-message markers are reset to the 1900 sentinel so no
                        ' date header or server anchor is carried over.
                        firstTime = True
                        _htmlDocument = TryCast(webChat.Document.DomDocument, IHTMLDocument2)
                        ICHAT_TABS.ClearBody(Me, xArg)
                        InsertTopLoadingImage(xArg)
                        ClearPrevData(xArg)
                        xArg.HistoryFirstMessageDate = #1/1/1900#
                        xArg.HistoryFirstMessageID = String.Empty
                    End If
                End If
            Catch ex As Exception
                LogData("AllLog1", ex)
            End Try

            ' Newest-first order, so index 0 is the current month and the last item is the oldest
            ' table.
            lst = OMLOGDB.GetAllMonthTablesDescendingOrder
            If lst.Count = 0 Then
                LoadUserLogsFromServer(xArg.HistoryFirstMessageDate, xArg.HistoryFirstMessageID)
                Return
            Else
                ShowPrevMessageLoader(xArg, tmpFirstMessageID)
            End If


            If isUser Then
                ' Finds the index of the table for the month being continued. If that table is
                ' missing, its month is compared with the oldest table, and a month older than any
                ' local table is requested from the server instead.
                Dim lastMonthItem As OMDB.DTO.TableLog = lst.Where(Function(t) t.MonthTableName = nextMonthTable).FirstOrDefault()
                If lastMonthItem IsNot Nothing Then
                    monthCnt = lst.IndexOf(lastMonthItem)
                Else
                    Dim userLastDate As DateTime = New DateTime(nextMonthTable.Substring(1, 4), nextMonthTable.Substring(5, 2), 1)
                    Dim logLastDate As String = lst(lst.Count - 1).MonthTableName
                    Dim logFirstDate As DateTime = New DateTime(logLastDate.Substring(1, 4), logLastDate.Substring(5, 2), 1)
                    ' DateDiff counts whole months from the oldest table to the wanted month, so a
                    ' negative result means the wanted month comes before every local table.
                    Dim nextMonthDiff As Long = DateDiff(DateInterval.Month, logFirstDate.Date, userLastDate.Date)
                    If nextMonthDiff < 0 Then
                        LoadUserLogsFromServer(xArg.HistoryFirstMessageDate, xArg.HistoryFirstMessageID)
                        Return
                    End If
                End If
            End If

            If monthCnt > lst.Count Then
                HidePrevMessageLoader(xArg, tmpFirstMessageID)
                Return
            End If
            'get the log come after first message
            nextMonthTable = lst(monthCnt).MonthTableName
            ' Continuing: only the slice between fromDate and toDate for the _sendKey user. Fresh:
            ' the whole month's log for the tab's key.
            If isUser Then
                userLogLst = OMLOGDB.GetLogofUserBetweenDates(nextMonthTable, fromDate, toDate, UserID(_sendKey))
            Else 'all log of user with key
                userLogLst = OMLOGDB.GetLogofUser(nextMonthTable, UserID(xArg.Key))
            End If
            If userLogLst IsNot Nothing AndAlso userLogLst.Count > 0 Then
                ' A header for the previously recorded first-message date is emitted only when a
                ' real date (year after 1900) has been stored.
                If xArg.HistoryFirstMessageDate.Year > 1900 Then
                    DisplayDateHeader(chatKey, xArg.HistoryFirstMessageDate, True)
                End If
            End If
            content.Append(AppendChatLogs(xArg, userLogLst, False, False))
            xArg.HistoryFromDate = New DateTime(nextMonthTable.Substring(1, 4), nextMonthTable.Substring(5, 2), 1)
            If userLogLst IsNot Nothing AndAlso userLogLst.Count > 0 Then
                ' The first entry of the batch becomes the new paging anchor for both its ID and
                ' its time, and these are what the server fallback sends on.
                firstMessageID = userLogLst(0).MessageID
                xArg.HistoryFirstMessageID = firstMessageID

                xArg.HistoryFirstMessageDate = ToDateTime(userLogLst(0).CreatedTime)
                userLogLst.Clear()
                userLogLst = Nothing
            End If
            If content.Length > 0 Then
                ' Hidden before the insert so its animation plays while the new HTML appears.
                HidePrevMessageLoader(xArg, tmpFirstMessageID) 'hide it here to show animation

                ' The link is added only when an older table exists; it carries monthCnt + 1 and
                ' the new anchor ID so the next click resumes one table further back.
                If monthCnt < lst.Count - 1 Then
                    content.Insert(0, GetShowPreviousMessageLink(xArg, monthCnt + 1, firstMessageID))
                End If
                InsertHtml(xArg.Key, content.ToString())
            End If

            ' An empty month recurses at once to the next index, so empty tables are skipped
            ' without user action. Reaching the oldest table hands off to the server with the
            ' recorded anchor and returns without scrolling.
            If monthCnt < lst.Count - 1 Then 'do recursion
                monthCnt = monthCnt + 1
                If content.Length > 0 Then
                    content.Clear()
                Else
                    AllLog(chatKey, monthCnt, firstMessageID)
                    Return
                End If
            Else
                monthCnt = 0
                LoadUserLogsFromServer(xArg.HistoryFirstMessageDate, xArg.HistoryFirstMessageID)
                Return
            End If
            ' A fresh load shows the newest messages at the bottom. A continued load scrolls back
            ' to the message that was on top before the insert, so the view does not jump.
            If firstTime Then
                ScrollToBottom(xArg, False)
            Else
                ScrollMessage(xArg, tmpFirstMessageID)
                ScrollForSmoothLoad(xArg)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Builds and sends a chat message asking the server for older history. mt marks it as an
    ''' all-log request, mid and dt give the anchor message and its time in UTC, and tmsg gives the
    ''' page size.
    ''' </summary>
    Public Sub LoadUserLogsFromServer(ByVal fromDate As Date, ByVal lastMessageID As String)
        Try
            ' The 1900 year is the "no anchor yet" value set elsewhere in this class, so the
            ' request then starts from the current time.
            If fromDate.Year = 1900 Then fromDate = Now
            Dim pk As New Message
            pk.Id = Func.GetUniqueAlphaNumericID()
            pk.Type = MessageType.chat
            pk.From = ExClient.Client().MyJid
            pk.To = _sendKey
            pk.SetAttribute("mt", UserLogType.AllLog)
            pk.SetAttribute("mid", lastMessageID)
            pk.SetAttribute("dt", StringHelper.UTCFormatDate(fromDate))
            pk.SetAttribute("tmsg", _noOfMessage)
            LOADED_PREV_MESSAGE = False
            ' The packet is registered under its unique ID before it is sent, and
            ' LOADED_PREV_MESSAGE is cleared just before this.
            ToDoTask.Add(ExClient.Client(), pk.Id, pk, False, False, 0)
            ExClient.Client().Send(pk)
        Catch ex As Exception
            LogData("LoadUserLogsFromServer", ex)
        End Try

    End Sub

#End Region

#Region "Last 3 Month History"

    Public Sub Last3MonthLog(ByVal xArg As ExtendsChatArgs)
        Try
            ' Passes 3 as the final argument, while the shorter periods below all pass 1.
            xArg.ChatHistoryType = ChatHistoryType.Last3Months
            GetChatLogforDate(xArg, xArg.Key, DateTime.Today.AddMonths(-3), DateTime.Today, 3)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Last 1 Month History"

    Public Sub Last1MonthLog(ByVal xArg As ExtendsChatArgs)
        Try
            xArg.ChatHistoryType = ChatHistoryType.Last1Month
            GetChatLogforDate(xArg, xArg.Key, DateTime.Today.AddMonths(-1), DateTime.Today, 1)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

#End Region

#Region "Last 7 Days History"

    Public Sub Last7DaysLog(ByVal xArg As ExtendsChatArgs)
        Try
            xArg.ChatHistoryType = ChatHistoryType.Last7Days
            ' The range is counted in days back from today's date at midnight, so it covers the
            ' seven previous days plus today.
            GetChatLogforDate(xArg, xArg.Key, DateTime.Today.AddDays(-7), DateTime.Today, 1)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

#End Region

#Region "Last 3 Days History"

    Public Sub Last3DaysLog(ByVal xArg As ExtendsChatArgs)
        Try
            xArg.ChatHistoryType = ChatHistoryType.Last3Days
            GetChatLogforDate(xArg, xArg.Key, DateTime.Today.AddDays(-3), DateTime.Today, 1)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Yesterday Message"

    Public Sub YesterdayLog(ByVal xArg As ExtendsChatArgs)
        Try
            xArg.ChatHistoryType = ChatHistoryType.FromYesterday
            GetChatLogforDate(xArg, xArg.Key, DateTime.Today.AddDays(-1), DateTime.Today, 1)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Today's Log"

    Public Sub TodayLog(ByVal xArg As ExtendsChatArgs)
        Try
            ' The flag is on only for the duration of the load call and is switched back off once
            ' it returns.
            xArg.TodayLogClick = True
            xArg.ChatHistoryType = ChatHistoryType.Today
            GetChatLogforDate(xArg, xArg.Key, DateTime.Today, DateTime.Today, 1)
            xArg.TodayLogClick = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region


#Region "All Log and All History"

    ''' <summary>
    ''' The top and context menu items share one handler; both resolve the current tab's args and
    ''' run the same click logic.
    ''' </summary>
    Private Sub mnuAllLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAllLog.Click, mnuAllHistory.Click
        Dim xArg As ExtendsChatArgs = GetExtendsArg()
        OnAllLogClick(xArg)
    End Sub

    ''' <summary>
    ''' Mnu and Mnutop track the checked item in each of the two menus. The previous Mnutop is
    ''' unchecked before UnCheckHistoryMenu, then both new items are checked. Unlike the other
    ''' period handlers, this one has no already-checked guard, so choosing All again runs AllLog
    ''' again.
    ''' </summary>
    Private Sub OnAllLogClick(ByVal xArg As ExtendsChatArgs)
        Try
            Mnu = mnuAllLog
            If Mnutop IsNot Nothing Then
                Mnutop.Checked = False
            End If
            Mnutop = mnuAllHistory
            UnCheckHistoryMenu()
            mnuAllLog.Checked = True
            mnuAllHistory.Checked = True
            AllLog(xArg.Key)
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Last 1 Month History"

    Private Sub mnuLast1Month_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLast1Month.Click, mnuLast1Month1.Click
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            OnLast1MonthClick(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnLast1MonthClick(ByVal xArg As ExtendsChatArgs)
        Try
            ' Choosing the period that is already checked returns here, so the same range is not
            ' loaded twice.
            If mnuLast1Month.Checked Then Return
            Mnu = mnuLast1Month
            If Mnutop IsNot Nothing Then
                Mnutop.Checked = False
            End If
            Mnutop = mnuLast1Month1
            UnCheckHistoryMenu()
            mnuLast1Month.Checked = True
            mnuLast1Month1.Checked = True
            Last1MonthLog(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Last 3 Days History"

    Private Sub mnuLast3Days_Click(sender As System.Object, e As System.EventArgs) Handles mnuLast3Days.Click, mnuLast3Days1.Click
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            OnLast3DaysClick(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnLast3DaysClick(ByVal xArg As ExtendsChatArgs)
        Try
            If mnuLast3Days.Checked Then Return
            Mnu = mnuLast3Days
            If Mnutop IsNot Nothing Then
                Mnutop.Checked = False
            End If
            Mnutop = mnuLast3Days1
            UnCheckHistoryMenu()
            mnuLast3Days.Checked = True
            mnuLast3Days1.Checked = True
            Last3DaysLog(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Last 3 Month History"

    Private Sub mnuLast3Months_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLast3Months.Click, mnuLast3Months1.Click
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            OnLast3MonthsClick(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnLast3MonthsClick(ByVal xArg As ExtendsChatArgs)
        Try
            If mnuLast3Months.Checked Then Return
            Mnu = mnuLast3Months
            If Mnutop IsNot Nothing Then
                Mnutop.Checked = False
            End If
            Mnutop = mnuLast3Months1
            UnCheckHistoryMenu()
            mnuLast3Months.Checked = True
            mnuLast3Months1.Checked = True
            Last3MonthLog(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Last 7 Days History"

    Private Sub mnuLast7Days_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLast7Days.Click, mnuLast7Days1.Click
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            OnLast7DaysClick(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnLast7DaysClick(ByVal xArg As ExtendsChatArgs)
        Try
            If mnuLast7Days.Checked Then Return
            Mnu = mnuLast7Days
            If Mnutop IsNot Nothing Then
                Mnutop.Checked = False
            End If
            Mnutop = mnuLast7Days1
            UnCheckHistoryMenu()
            mnuLast7Days.Checked = True
            mnuLast7Days1.Checked = True
            Last7DaysLog(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Today's Log"

    Private Sub mnuToday_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuToday.Click, mnuToday1.Click
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            OnTodayClick(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnTodayClick(ByVal xArg As ExtendsChatArgs)
        Try
            If mnuToday.Checked Then Return
            Mnu = mnuToday
            If Mnutop IsNot Nothing Then
                Mnutop.Checked = False
            End If
            Mnutop = mnuToday1
            ' The flag is set around the whole menu update as well as inside TodayLog, so it is on
            ' while the menus change and during the load.
            xArg.TodayLogClick = True
            UnCheckHistoryMenu()
            mnuToday.Checked = True
            mnuToday1.Checked = True
            TodayLog(xArg)
            xArg.TodayLogClick = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Yestarday Message"

    Private Sub mnuYesterday_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuYesterday.Click, mnuYesterday1.Click
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            OnYesterdayClick(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnYesterdayClick(ByVal xArg As ExtendsChatArgs)
        Try
            If mnuYesterday.Checked Then Return
            Mnu = mnuYesterday
            If Mnutop IsNot Nothing Then
                Mnutop.Checked = False
            End If
            Mnutop = mnuYesterday1
            UnCheckHistoryMenu()
            mnuYesterday.Checked = True
            mnuYesterday1.Checked = True
            YesterdayLog(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Only on a first page (no anchor ID yet), the last up to ten logs are checked against
    ''' elements already in the view with id "c_" + MessageID. For example, 25 logs check indices 15
    ''' to 24, and 4 logs check 0 to 3.
    ''' </summary>
    Private Sub RemoveServerLastMessage(ByVal xArg As ExtendsChatArgs, ByVal userLogLst As List(Of OMDB.DTO.UserLog))
        Try
            If String.IsNullOrEmpty(xArg.HistoryFirstMessageID) AndAlso userLogLst IsNot Nothing AndAlso userLogLst.Count > 0 Then
                Dim lastMessageID As String = userLogLst(userLogLst.Count - 1).MessageID
                Dim defaultMessageList As List(Of String) = New List(Of String)()

                Dim startCnt As Integer = userLogLst.Count - 10
                If startCnt < 0 Then
                    startCnt = 0
                End If
                Dim cmsg As OMDB.DTO.UserLog
                For i As Integer = startCnt To userLogLst.Count - 1
                    cmsg = userLogLst(i)
                    If webChat.Document.GetElementById(String.Format("c_{0}", cmsg.MessageID)) IsNot Nothing Then
                        defaultMessageList.Add(cmsg.MessageID)
                    End If
                Next
                If defaultMessageList.Count > 0 Then
                    ' Removes only the first log in the list whose ID was found in the view, so at
                    ' most one entry is dropped per call.
                    userLogLst.Remove(userLogLst.Where(Function(log) defaultMessageList.Contains(log.MessageID)).FirstOrDefault())
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts an earlier page of messages for the tab with key cKey. The dt attribute gives the
    ''' start time and mid gives the anchor message ID. The oldest message of the batch is recorded
    ''' on xArg as the next anchor.
    ''' </summary>
    Public Sub LoadEarlierMessageLogs(ByVal cKey As String, ByVal msg As Message)
        Try
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(Me, cKey)
            Dim userLogLst As List(Of OMDB.DTO.UserLog)
            Dim fromDate As DateTime = StringHelper.UTCFormatDate(msg.GetAttribute("dt"))
            Dim lastMessageID As String = String.Empty
            Dim historyDate As DateTime
            Dim historyMessageID As String
            Dim startSnowDepthDate As Date = New DateTime(599266080000000000)
            Dim endSnowDepthDate As Date = New DateTime(599266080000000000)
            lastMessageID = msg.GetAttribute("mid")
            ' For chat rooms, mid may hold several parts separated by "|"; only the second part is
            ' used as the message ID.
            If xArg.IsChatRoom AndAlso Not String.IsNullOrEmpty(lastMessageID) AndAlso Split(lastMessageID, "|").Length > 1 Then
                lastMessageID = Split(lastMessageID, "|")(1)
            End If
            ClearPrevData(xArg)
            HidePrevMessageLoader(xArg, lastMessageID)

            ' With local saving off, the logs come from ChatLogHelper and are checked against
            ' messages already shown. Otherwise the local store is asked for up to _noOfMessage
            ' logs before the anchor.
            If Not CHATLOG_SAVE Then
                If xArg.IsChatRoom OrElse xArg.IsPluginGroupChat Then
                    userLogLst = ChatLogHelper.GetServerRoomLogs(xArg.Key)
                Else
                    userLogLst = ChatLogHelper.GetServerUserLogs(UserID(xArg.Key))
                End If
                RemoveServerLastMessage(xArg, userLogLst)
            Else
                If xArg.IsChatRoom OrElse xArg.IsPluginGroupChat Then
                    userLogLst = OMLOGDB.GetEarlierChatLog(xArg.Key, fromDate, lastMessageID, _noOfMessage)
                Else
                    userLogLst = OMLOGDB.GetEarlierChatLog(UserID(xArg.Key), fromDate, lastMessageID, _noOfMessage)
                End If
            End If

            If userLogLst IsNot Nothing AndAlso userLogLst.Count > 0 Then
                If xArg.IsChatRoom Then
                    ' For chat rooms, endSnowDepthDate takes the earliest log day and
                    ' startSnowDepthDate the latest log day plus three days. These two bounds are
                    ' passed to the acknowledgement request at the end.
                    endSnowDepthDate = ToDateTime(userLogLst.OrderBy(Function(log) log.CreatedTime).Select(Function(log) log.CreatedTime).FirstOrDefault()).Date
                    startSnowDepthDate = ToDateTime(userLogLst.OrderByDescending(Function(log) log.CreatedTime).Select(Function(log) log.CreatedTime).FirstOrDefault()).Date
                    startSnowDepthDate = DateAdd(DateInterval.Day, 3, startSnowDepthDate)
                End If
                ' Called with the creation time of the last log in the batch before the batch HTML
                ' is inserted.
                RemoveSameHeader(xArg, ToDateTime(userLogLst(userLogLst.Count - 1).CreatedTime))
                InsertHtml(xArg.Key, AppendChatLogs(xArg, userLogLst, False, False))

                Dim tcnt As Short

                ' tcnt comes from the message's tcnt attribute when it has one, otherwise from the
                ' batch size. If the page size is 20, a count of 20 shows the "previous" link and
                ' a count of 12 does not.
                If msg.HasAttribute("tcnt") Then
                    Integer.TryParse(msg.GetAttribute("tcnt"), tcnt)
                Else
                    tcnt = userLogLst.Count
                End If

                historyDate = ToDateTime(userLogLst(0).CreatedTime)
                historyMessageID = userLogLst(0).MessageID
                If tcnt >= _noOfMessage Then
                    DisplayShowPreviousMessageLink(xArg, 0, historyMessageID)
                End If
            Else
                ' An empty batch keeps the requested date and ID, so the next request starts from
                ' the same point.
                historyDate = fromDate
                historyMessageID = lastMessageID
            End If
            xArg.HistoryFromDate = historyDate
            xArg.HistoryFirstMessageID = historyMessageID
            ' With local saving on, HistoryFirstMessageDate is maintained by AllLog, so it is only
            ' updated here for server-backed history.
            If Not CHATLOG_SAVE Then
                xArg.HistoryFirstMessageDate = historyDate
            End If
            ' No anchor means an initial load, so the view goes to the bottom. Otherwise it
            ' scrolls back to the anchor, but only when something was inserted.
            If String.IsNullOrEmpty(lastMessageID) Then
                ScrollToBottom(xArg, False)
            Else
                If userLogLst IsNot Nothing AndAlso userLogLst.Count > 0 Then
                    ScrollMessage(xArg, IIf(Not String.IsNullOrEmpty(lastMessageID), lastMessageID, historyMessageID))
                    ScrollForSmoothLoad(xArg)
                End If
            End If
            ' The acknowledgement request runs only for chat rooms, and only when both bounds
            ' carry a year after 1900.
            If xArg.IsChatRoom AndAlso startSnowDepthDate.Year > 1900 AndAlso endSnowDepthDate.Year > 1900 Then
                ChatRoom.RequestAcknowledgedChatroomMessage(String.Format("A||0|{0}|", xArg.Key), startSnowDepthDate, endSnowDepthDate)
            End If

        Catch ex As Exception
            LogData("LoadChatRoomLogs2", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Overload for the current tab; it looks up that tab's args and calls the variant that takes
    ''' them explicitly.
    ''' </summary>
    Private Sub DisplayShowPreviousMessageLink(ByVal monthCnt As Short, ByVal lastMessageID As String)
        Dim xArg As ExtendsChatArgs = GetExtendsArg()
        DisplayShowPreviousMessageLink(xArg, monthCnt, lastMessageID)
    End Sub
End Class
