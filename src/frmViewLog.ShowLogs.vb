#Region " Imports "

Imports OM.Plugin
Imports OM.File.Modfile
Imports OM.Common.Modcommon
Imports OM.Common.Func
Imports mshtml
Imports OM.OMDB.DTO
Imports OM.OMDB.ViewModel
Imports System.Text

#End Region
Partial Public Class frmViewLog
    Inherits frmBorder

#Region "Form Class"

#End Region

    '------------------------------------------------------------------------------
    '<summary>Use the function to show all all message with dynamically scroll bar down</summary>
    '<param name="monthCnt">the no. of tables start from latest (sorting by desc)</param>
    '<param name="firstMessageID">To get the last message </param>
    '------------------------------------------------------------------------------
    Public Sub ShowLogforAllDays(Optional ByVal userid As Integer = 0, Optional chatroomkey As String = "", Optional ByVal monthCnt As Int16 = 0, Optional ByVal firstMessageID As String = "")
        ' Every step below sits inside this Try, so an exception skips the cursor and
        ' loading-label reset at the end and goes straight to LogData.
        Try
            ' While the central log tab is active, the request goes to ShowAllCentralLog with the
            ' same paging arguments, and the month-table logic below is not used.
            If _isCentralLogTabSelected = True Then
                ShowAllCentralLog(userid, monthCnt, firstMessageID, chatroomkey)
                Return
            End If

            Dim result As String = String.Empty
            Dim dTFromDate As Date

            dTFromDate = Now

            ' The caller's message ID is kept here because firstMessageID is overwritten below
            ' with the new oldest ID, and the final scroll must target the message the user was
            ' viewing when the link was clicked.
            Dim lastMsgID As String
            lastMsgID = firstMessageID

            ' With no search text the request goes to the plain month browser, which always
            ' restarts at month 0 with an empty message ID, whatever monthCnt was passed in.
            If IsSearchByText() = False Then
                ShowLogforAllDaysWithoutSearchValue(userid, 0, "", chatroomkey)
                Return
            End If

            '========================================================================
            ' Start: Show Loading Label
            '========================================================================
            ToggleLoadingLabel(True)
            '========================================================================
            ' End: Show Loading Label
            '========================================================================

            Dim logResultList As List(Of TableLog)
            ' The list is newest first, so monthCnt 0 selects the latest month table, 1 the month
            ' before it, and so on.
            logResultList = OMLOGDB.GetAllMonthTablesDescendingOrder()
            Dim dTToDate As DateTime
            Dim dTFromDateMonthStart As DateTime
            Dim dTToDateLastDayOfMonth As DateTime
            Dim currentViewLog As ViewLog = Nothing
            Dim isClearSearchCount As Boolean

            If (logResultList IsNot Nothing) Then
                ' ------------------------------------------------------------------
                ' Start: Reset if reached tail
                ' ------------------------------------------------------------------
                If monthCnt > logResultList.Count Then
                    Return
                End If
                ' ------------------------------------------------------------------
                ' End: Reset if reached tail
                ' ------------------------------------------------------------------

                ' ------------------------------------------------------------------
                ' Start :Search Related
                ' ------------------------------------------------------------------
                If monthCnt = 0 Then
                    ' The first page of a search starts the running hit count at zero. Later pages
                    ' keep adding to it, so the threshold check further down counts hits across
                    ' every month shown so far.
                    _searchMessageCount = 0
                    isClearSearchCount = True
                End If
                ' ------------------------------------------------------------------
                ' End :Search Related
                ' ------------------------------------------------------------------
                VisibleLoadMoreLoader(firstMessageID)
                If (logResultList.Count > 0) Then
                    ' monthCnt is an Int16, so it is widened explicitly before it is used as the
                    ' list index.
                    Dim logMonthTableName = logResultList(CInt(monthCnt)).MonthTableName
                    ' Table names carry a letter M followed by four year digits and two month
                    ' digits. Replace removes every "M", and the substrings then build a
                    ' "yyyy-MM-1" string for the first day of that month.
                    Dim strDateLog As String = logMonthTableName.Replace("M", "")

                    dTFromDate = OM.Common.Modcommon.ToDateTime(String.Format("{0}-{1}-1", strDateLog.Substring(0, 4), strDateLog.Substring(4, 2)))

                    dTFromDateMonthStart = dTFromDate
                    ' The last day is the first of the next month minus one day, so month length
                    ' and leap years come from the calendar. For a February start, one month on is
                    ' 1 March, and one day back is the 28th or 29th.
                    dTToDateLastDayOfMonth = dTFromDate.AddMonths(1).AddDays(-1)
                    ShowPrevMessageLoader(firstMessageID)
                    ' The returned ViewLog gives this month's hit count and its oldest message ID,
                    ' both used below for paging. The last flag here is True, while the plain
                    ' browser passes False.
                    currentViewLog = ShowLogforDays(dTFromDateMonthStart, dTToDateLastDayOfMonth, userid, False, chatroomkey, True, True)
                    HideLoadMoreLoader(firstMessageID)
                End If

                ' Paging continues only while an older month table exists. On the oldest table the
                ' search "no message history" footer is shown instead of a link.
                If monthCnt < logResultList.Count - 1 Then 'try get next month if remain from all month table 
                    monthCnt = monthCnt + 1
                    _searchMessageCount += currentViewLog.SearchMessageCount
                    ' A Load More link is placed only once more than 10 hits have built up and the
                    ' month just shown had hits of its own. Otherwise the next month loads at
                    ' once. For example, months with 4, 0 and 8 hits give totals of 4, then 4,
                    ' then 12, so the link appears after the third month, carrying monthCnt 3.
                    If _searchMessageCount > 10 AndAlso currentViewLog.SearchMessageCount > 0 Then
                        firstMessageID = currentViewLog.FirstMessageID
                        InsertLoadMoreLink(userid, monthCnt, firstMessageID, chatroomkey)
                    Else
                        ' The nested call runs with monthCnt above 0, so it keeps the running
                        ' count and scrolls to the message ID passed down rather than to the top.
                        ' The Return leaves the final scroll to that call.
                        ShowLogforAllDays(userid, chatroomkey, monthCnt, firstMessageID)
                        Return
                    End If
                Else
                    SearchDisplayNoMessageHistory()
                End If

                ' A fresh search (monthCnt 0) shows the top of the results. A continued search
                ' scrolls back to the message that was oldest before this load, keeping the user's
                ' place at the old link.
                If (isClearSearchCount) Then
                    ScrollToTop()
                Else
                    ScrollMessage(lastMsgID)
                End If


                ' The ViewLog is only needed for the counts and the ID read above, so it is
                ' disposed once paging decisions are made.
                If currentViewLog IsNot Nothing Then
                    currentViewLog.Dispose()
                    currentViewLog = Nothing
                End If
            End If

            Cursor.Current = Cursors.Default

            '========================================================================
            ' Start: Show Loading Label
            '========================================================================
            ToggleLoadingLabel(False)
            '========================================================================
            ' End: Show Loading Label
            '========================================================================

        Catch ex As Exception

            ' Errors are logged and not rethrown, so callers such as script click handlers get no
            ' failure signal.
            LogData(ex)

        End Try
    End Sub

    '------------------------------------------------------------------------------
    '<summary>
    'Show the records of one month table and a link to the previous messages
    '</summary>
    '
    '<remarks></remarks>
    '------------------------------------------------------------------------------
    Public Sub ShowLogforAllDaysWithoutSearchValue(ByVal userID As Int64,
                                                   ByVal monthCnt As Int16,
                                                   ByVal firstMessageID As String, Optional ByVal chatRoomKey As String = "")
        Try
            ' As in the search path, the central log tab turns this request over to
            ' ShowAllCentralLog entirely.
            If _isCentralLogTabSelected = True Then
                ShowAllCentralLog(userID, monthCnt, firstMessageID, chatRoomKey)
                Return
            End If

            Dim dTFromDate As Date
            dTFromDate = Now

            Dim lastMsgID As String
            ' The incoming ID is saved before paging overwrites firstMessageID, so the final
            ' scroll lands on the message that sat above the clicked link.
            lastMsgID = firstMessageID


            '========================================================================
            ' Start: Show Loading Label
            '========================================================================
            ToggleLoadingLabel(True)
            '========================================================================
            ' End: Show Loading Label
            '========================================================================

            Dim isClearSearchCount As Boolean

            ' ------------------------------------------------------------------
            ' Start :Search Related
            ' ------------------------------------------------------------------
            If monthCnt = 0 Then
                ' This flag only chooses scroll-to-top for the first page. No search count is
                ' reset on this path.
                isClearSearchCount = True
            End If
            ' ------------------------------------------------------------------
            ' End :Search Related
            ' ------------------------------------------------------------------

            Dim logResultList As List(Of TableLog)
            ' Same newest-first month table list as the search path, indexed by monthCnt.
            logResultList = OMLOGDB.GetAllMonthTablesDescendingOrder()
            Dim dTToDate As DateTime
            Dim dTFromDateMonthStart As DateTime
            Dim dTToDateLastDayOfMonth As DateTime
            Dim currentViewLog As ViewLog

            If logResultList IsNot Nothing Then
                ' ------------------------------------------------------------------
                ' Start: Reset if reached tail
                ' ------------------------------------------------------------------
                If monthCnt > logResultList.Count Then
                    Return
                End If
                ' ------------------------------------------------------------------
                ' End: Reset if reached tail
                ' ------------------------------------------------------------------

                ShowPrevMessageLoader(firstMessageID)
                Dim logMonthTableName = logResultList(monthCnt).MonthTableName
                Dim strDateLog As String = logMonthTableName.Replace("M", "")

                ' Same derivation of the month's first day as the search path: the digits after
                ' the M give year and month, and the day is fixed at 1.
                dTFromDate = OM.Common.Modcommon.ToDateTime(String.Format("{0}-{1}-1", strDateLog.Substring(0, 4), strDateLog.Substring(4, 2)))

                dTFromDateMonthStart = dTFromDate
                dTToDateLastDayOfMonth = dTFromDate.AddMonths(1).AddDays(-1)
                ShowPrevMessageLoader(firstMessageID)
                ' Unlike the search path, the last flag is False, and the loader hidden afterwards
                ' is the "prevmsg_" one that matches the link built by
                ' DisplayShowPreviousMessageLink.
                currentViewLog = ShowLogforDays(dTFromDateMonthStart, dTToDateLastDayOfMonth, userID, False, chatRoomKey, True, False)
                HidePrevMessageLoader(firstMessageID)
                ' On the oldest table neither inner branch runs, so no link is added and paging
                ' ends there.
                If monthCnt < logResultList.Count - 1 Then 'try get next month if remain from all month table 
                    monthCnt = monthCnt + 1
                    ' A month that rendered any HTML gets a "show previous" link for the next
                    ' index. An empty month is skipped by recursing at once, so a run of empty
                    ' months is crossed in one click, with the recursion depth bounded by the
                    ' number of month tables.
                    If currentViewLog.GetLogList.Length > 0 Then
                        firstMessageID = currentViewLog.FirstMessageID
                        DisplayShowPreviousMessageLink(userID, monthCnt, firstMessageID, chatRoomKey)
                    Else
                        ShowLogforAllDaysWithoutSearchValue(userID, monthCnt, firstMessageID, chatRoomKey)
                        Return
                    End If
                End If

                ' The first page scrolls to the top. Later pages return to the message the user
                ' clicked from, using the ID saved at the start.
                If (isClearSearchCount) Then
                    ScrollToTop()
                Else
                    ScrollMessage(lastMsgID)
                End If


                If currentViewLog IsNot Nothing Then
                    currentViewLog.Dispose()
                    currentViewLog = Nothing
                End If
            End If

            ' The cursor and loading label are reset only on this normal path. The early returns
            ' and the recursive branch leave that to the nested call or to nothing.
            Cursor.Current = Cursors.Default

            '========================================================================
            ' Start: Show Loading Label
            '========================================================================
            ToggleLoadingLabel(False)
            '========================================================================
            ' End: Show Loading Label
            '========================================================================

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    '------------------------------------------------------------------------------
    '<summary>Show the all the central message</summary>
    '<param name="monthCnt">the no. of tables start from latest (sorting by desc)</param>
    '<param name="firstMessageID">To get the last message </param>
    '------------------------------------------------------------------------------
    Public Sub ThreadShowCentralLogforAllDaysWithoutSearchValue(ByVal logs As List(Of UserViewLog), ByVal userID As Int64,
                                 ByVal monthCnt As Int16,
                                 ByVal firstMessageID As String, Optional ByVal chatRoomKey As String = "",
                                 Optional ByVal reminaingFilesCount As Int16 = 0)
        Try
            ' BeginInvoke queues the rendering onto the form's UI thread and returns without
            ' waiting, so this can be called from a worker thread. This Try only catches failures
            ' to post the call. Errors raised while rendering are caught by the target method's
            ' own handler.
            BeginInvoke(New MethodInvoker(Sub() ShowCentralLogforAllDaysWithoutSearchValue(logs, userID, monthCnt, firstMessageID, chatRoomKey, reminaingFilesCount)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Renders one month of central log entries from an already fetched list. The month is counted
    ''' back from the current date, not taken from the month tables, and this method ends by
    ''' appending a "show previous" link or the no-history footer.
    ''' </summary>
    Public Sub ShowCentralLogforAllDaysWithoutSearchValue(ByVal logs As List(Of UserViewLog), ByVal userID As Int64,
                                     ByVal monthCnt As Int16,
                                     ByVal firstMessageID As String, Optional ByVal chatRoomKey As String = "",
                                     Optional ByVal reminaingFilesCount As Int16 = 0)
        Try

            ' When search text is present, the same arguments go to the search variant, which
            ' builds an open-ended date range instead of a single month.
            If IsSearchByText() = True Then
                ShowCentralLogforAllDays(logs, userID, monthCnt, firstMessageID, chatRoomKey, reminaingFilesCount)
                Return
            End If
            Dim firstMsgID As String
            firstMsgID = firstMessageID

            Dim userNameToShow As String
            userNameToShow = _currentUser.Name

            ' A userID of 0 means the signed-in user. For any positive ID, the collection lookup
            ' supplies the display name, and the current user's name is kept when the lookup finds
            ' nobody.
            If userID = 0 Then
                userID = _currentUser.UserId
            End If

            If userID > 0 Then
                Dim currentUserInfo = UserCollection.GetUser(userID)
                If currentUserInfo IsNot Nothing Then
                    userNameToShow = currentUserInfo.Name
                End If
            End If


            Dim dt As New Date
            ' The date is day 1 of the month monthCnt steps before the current month. DateAdd
            ' handles year rollover, so monthCnt 2 in January gives 1 November of the previous
            ' year.
            dt = DateAdd(DateInterval.Month, -1 * monthCnt, New Date(Now.Year, Now.Month, 1))

            Dim currentViewLog As ViewLog
            Dim isClearSearchCounts As Boolean

            Dim fromDate As Date = dt
            ' The filter window is exactly that one month, from its first day to its last.
            Dim toDate As Date = dt.AddMonths(1).AddDays(-1)

            ' The supplied list is replaced by the filtered result, so only entries passing
            ' ApplyFilterInServerLog for this month and user reach the renderer.
            logs = ApplyFilterInServerLog(logs, fromDate, toDate, userID, userNameToShow)

            currentViewLog = New ViewLog(userID, userNameToShow, Me, True)

            '========================================================================
            ' Start: Show Loading Label
            '========================================================================
            ToggleLoadingLabel(True)
            '========================================================================
            ' End: Show Loading Label
            '========================================================================
            If monthCnt = 0 Then
                isClearSearchCounts = True
                ' Only the first page clears the plain document body. Later pages append below
                ' what is already shown.
                _htmlDocument.body.innerHTML = String.Empty
            End If
            ShowPrevMessageLoader(firstMessageID)

            ShowPrevMessageLoader(firstMessageID)
            Dim isLinkOnlyVisible As Boolean = False
            ' Links-only display applies only when file search is also on. IsLinkOnly alone has no
            ' effect here.
            If IsLinkOnly = True AndAlso IsFileSearch = True Then
                isLinkOnlyVisible = True
            End If
            ' The second argument is False here and True in the search variant, which reads
            ' GetSearchLogList instead of GetLogList.
            currentViewLog.ChatLogList(logs, False, True, IsFileSearch, IsAnnouncementSearch, IsGroupChatSearch, MsgType, isLinkOnlyVisible)

            AppendHtmlToHtmlDocument(currentViewLog.GetLogList)

            HidePrevMessageLoader(firstMessageID)
            ' The ViewLog's oldest message ID becomes the anchor for the next page's link and
            ' loader element.
            firstMessageID = currentViewLog.FirstMessageID
            monthCnt = monthCnt + 1
            ' reminaingFilesCount comes from the caller and is not changed here. With none left,
            ' the no-history footer is shown. An empty month falls through to
            ' ShowLogforAllDaysWithoutSearchValue, which sends the request back to
            ' ShowAllCentralLog while the central tab is selected.
            If reminaingFilesCount > 0 Then
                If currentViewLog.GetLogList.Length > 0 Then
                    DisplayShowPreviousMessageLink(userID, monthCnt, firstMessageID, chatRoomKey)
                Else
                    ShowLogforAllDaysWithoutSearchValue(userID, monthCnt, firstMessageID, chatRoomKey)
                    Return
                End If
            Else
                DisplayNoMessageHistory()
            End If

            ' Same scroll rule as the month-table paths: top on the first page, otherwise the
            ' message the user came from.
            If isClearSearchCounts = True Then
                ScrollToTop()
            Else
                ScrollMessage(firstMsgID)
            End If


            If currentViewLog IsNot Nothing Then
                currentViewLog.Dispose()
                currentViewLog = Nothing
            End If


            Cursor.Current = Cursors.Default


            ToggleLoadingLabel(False)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' use this to show each month 
    ''' since central log keys are more complex,
    ''' it is more accurate to get the df and month from message itself
    ''' </summary>
    ''' <param name="monthCnt">mont interval (from latest month *), eg: 0 (from currentonth), 1(last month), ...</param>
    ''' <param name="firstMessageID">first message id(from latest)</param>
    ''' <param name="chatRoomKey"></param>
    Public Sub ShowCentralLogforAllDays(ByVal logs As List(Of UserViewLog), ByVal userID As Int64,
                                  ByVal monthCnt As Int16,
                                  ByVal firstMessageID As String, Optional ByVal chatRoomKey As String = "",
                                  Optional ByVal reminaingFilesCount As Int16 = 0)
        Try
            Dim firstMsgID As String
            firstMsgID = firstMessageID

            Dim userNameToShow As String
            userNameToShow = _currentUser.Name

            If userID = 0 Then
                userID = _currentUser.UserId
            End If

            If userID > 0 Then
                Dim currentUserInfo = UserCollection.GetUser(userID)
                If currentUserInfo IsNot Nothing Then
                    userNameToShow = currentUserInfo.Name
                End If
            End If


            Dim dt As New Date
            ' Same month arithmetic as the plain central path: day 1 of the month monthCnt steps
            ' back from the current month.
            dt = DateAdd(DateInterval.Month, -1 * monthCnt, New Date(Now.Year, Now.Month, 1))

            Dim currentViewLog As ViewLog
            Dim isClearSearchCounts As Boolean

            ' The range starts at that month but ends today, so each page widens it. monthCnt 2
            ' covers the current month and the two before it, from day 1 of the oldest through
            ' today.
            Dim fromDate As Date = dt
            ' get from latest
            Dim toDate As Date = DateAndTime.Now.Date
            ' DO THE SORTING!!!!!, for non-pagging mode
            ' For central log, it is better to sort from the server side, but client side for the mean time
            logs = logs.OrderBy(Function(log As UserViewLog) log.CreatedDateOnly).ToList()
            ' do the filter
            logs = ApplyFilterInServerLog(logs, fromDate, toDate, userID, userNameToShow)

            currentViewLog = New ViewLog(userID, userNameToShow, Me, True)

            '========================================================================
            ' Start: Show Loading Label
            '========================================================================
            ToggleLoadingLabel(True)
            '========================================================================
            ' End: Show Loading Label
            '========================================================================
            If monthCnt = 0 Then
                ' The running hit count restarts only on the first page, so the threshold below
                ' adds up hits over all pages of one search.
                _searchMessageCount = 0
                isClearSearchCounts = True
            End If
            VisibleLoadMoreLoader(firstMessageID)
            ShowPrevMessageLoader(firstMessageID)
            Dim isLinkOnlyVisible As Boolean = False
            If IsLinkOnly = True AndAlso IsFileSearch = True Then
                isLinkOnlyVisible = True
            End If
            ' True selects search rendering, and the output is read from GetSearchLogList and
            ' appended to the search browser, not to the plain document.
            currentViewLog.ChatLogList(logs, True, True, IsFileSearch, IsAnnouncementSearch, IsGroupChatSearch, MsgType, isLinkOnlyVisible)

            AppendHtml(currentViewLog.GetSearchLogList)

            HideLoadMoreLoader(firstMessageID)

            ' After the ascending sort and the filter, the first remaining entry supplies the
            ' anchor ID for the Load More element. With an empty list, the incoming ID is kept.
            If logs IsNot Nothing AndAlso logs.Count > 0 Then
                firstMessageID = logs(0).MessageID
            End If
            monthCnt = monthCnt + 1
            _searchMessageCount += currentViewLog.SearchMessageCount
            If reminaingFilesCount > 0 Then
                ' Same rule as the month-table search: a link appears only after more than 10 hits
                ' in total and at least one in this page. Otherwise paging continues through
                ' ShowLogforAllDays, which goes back to ShowAllCentralLog while the central tab is
                ' selected.
                If _searchMessageCount > 10 AndAlso currentViewLog.SearchMessageCount > 0 Then
                    InsertLoadMoreLink(userID, monthCnt, firstMessageID, chatRoomKey)
                    ' When the plain document is empty or shows only the no-history markup,
                    ' OpenFirstMessage is called so that pane is not left blank beside the search
                    ' results.
                    If _htmlDocument.body.innerHTML Is Nothing OrElse _htmlDocument.body.innerHTML = GetNoMessageHistory() Then
                        OpenFirstMessage()
                    End If
                Else
                    ShowLogforAllDays(userID, chatRoomKey, monthCnt, firstMessageID)
                    Return
                End If
            Else
                ' Both footers are written, one for the plain view and one for the search results.
                DisplayNoMessageHistory()
                SearchDisplayNoMessageHistory()
            End If

            ' Scrolling is skipped while SearchMsg holds text, leaving the search browser where it
            ' is.
            If String.IsNullOrEmpty(SearchMsg) Then
                If isClearSearchCounts = True Then
                    ScrollToTop()
                Else
                    ScrollMessage(firstMsgID)
                End If
            End If

            If currentViewLog IsNot Nothing Then
                currentViewLog.Dispose()
                currentViewLog = Nothing
            End If


            Cursor.Current = Cursors.Default

            '========================================================================
            ' Start: Show Loading Label
            '========================================================================
            ToggleLoadingLabel(False)
            '========================================================================
            ' End: Show Loading Label
            '========================================================================

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

#Region "Method: AppendHtml"

    '------------------------------------------------------------------------------
    '<summary>Use the function to append string to WebBrowser for each loop.</summary>
    '<param name="msg">msg type is string.</param>
    '------------------------------------------------------------------------------
    Public Sub AppendHtml(ByVal msg As String)
        ' Reassigning InnerHtml makes the browser re-parse the whole body, so earlier element
        ' objects are replaced and the cost grows with the content. This is why later steps look
        ' elements up again by ID.
        Try
            'Add Strings at the end of WebBrowser
            WebFilterText.Document.Body.InnerHtml = WebFilterText.Document.Body.InnerHtml & msg
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    '------------------------------------------------------------------------------
    '<summary>
    'Use the function to add string at the beginning of WebBrowser for each loop.
    '</summary>
    '<param name="msg">Need to enter the detail of string in bracket</param>
    '------------------------------------------------------------------------------
    Public Sub InsertHtml(ByVal msg As String)
        ' Prepends to the plain document rather than the search browser. It re-parses the whole
        ' body the same way as the append helpers.
        Try
            'Add Strings at the beginning of WebBrowser
            _htmlDocument.body.innerHTML = msg & _htmlDocument.body.innerHTML
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Use the function to append string to WebBrowser for each loop.
    ''' </summary>
    ''' <param name="msg"></param>
    ''' <remarks></remarks>
    Public Sub AppendHtmlToHtmlDocument(ByVal msg As String)
        ' Writes to the plain document (_htmlDocument), while AppendHtml writes to the search
        ' browser. Picking the wrong one puts content in the other pane.
        Try
            'Add Strings at the end of WebBrowser
            _htmlDocument.body.innerHTML = _htmlDocument.body.innerHTML & msg
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Method: Webbrowser"

    '------------------------------------------------------------------------------
    '<summary>
    'Use the function to scroll to top of webbrowser.
    '</summary>
    '------------------------------------------------------------------------------
    Public Sub ScrollToTop()
        Try
            ' The guard makes the call do nothing before a page has loaded or while the body has
            ' no elements, so it is harmless on an empty log.
            If webViewLog.Document IsNot Nothing AndAlso
               webViewLog.Document.Body IsNot Nothing AndAlso
               webViewLog.Document.Body.All.Count > 0 Then

                ' Scroll to top
                webViewLog.Document.Window.ScrollTo(0, 0)
                webViewLog.Document.Focus()
            End If
        Catch ex As Exception
            LogData("ScrollToTop", ex)
        End Try
    End Sub

    '''<summary>Scroll to element</summary>
    '''<param name="elem">any htmlelement to scroll to</param>
    '''<remarks></remarks>
    Public Sub ScrollToElement(ByVal elem As HtmlElement)
        Try
            ' ScrollIntoView(False) lines the element up with the bottom of the visible area, so
            ' the content above it stays in view.
            If webViewLog.Document IsNot Nothing AndAlso
               webViewLog.Document.Body IsNot Nothing AndAlso
               webViewLog.Document.Body.All.Count > 0 Then

                ' Scroll to element
                elem.ScrollIntoView(False)
            End If
        Catch ex As Exception
            LogData("ScrollToElement", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Scrolls so the element sits 100 pixels below the top of the view, adjusted by
    ''' increaseHeight. An element at offset 500 with increaseHeight 20 scrolls to 420.
    ''' </summary>
    Public Sub ScrollToElement(ByVal elem As HtmlElement, ByVal increaseHeight As Int16)
        Try
            If webViewLog.Document IsNot Nothing AndAlso
               webViewLog.Document.Body IsNot Nothing AndAlso
               webViewLog.Document.Body.All.Count > 0 Then

                ' Scroll to element
                webViewLog.Document.Window.ScrollTo(0, elem.OffsetRectangle.Y - 100 + increaseHeight)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ScrollMessage(ByVal lastID As String)
        Try
            Dim lastMsgID As String = lastID
            ' Rendered messages carry IDs of the form "c_" plus the message ID. An unknown or
            ' empty ID finds nothing, and the view falls back to the top.
            Dim scrollToEl As HtmlElement = Me.webViewLog.Document.GetElementById(String.Format("c_{0}", lastMsgID))
            If scrollToEl IsNot Nothing Then
                ScrollToElement(scrollToEl)
            Else
                ScrollToTop()
            End If
        Catch ex As Exception
            LogData("ScrollMessage", ex)
        End Try
    End Sub

    Private Sub DisplayShowPreviousMessageLink(ByVal userID As Int64,
                                               ByVal monthCnt As Int16,
                                               ByVal lastMessageID As String,
                                               ByVal chatroomkey As String)
        Try
            ' The loader GIF is embedded as a source path from resources, so the page needs no
            ' external file.
            Dim loadImgSrc As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.load_20, "load_20.gif")
            Dim onClickFunctionName As String
            ' CanAutoLoad picks which host method the click calls. Both receive the same four
            ' values, and window.external refers to the host object the page uses to call back
            ' into the application.
            If CanAutoLoad() Then
                onClickFunctionName = "window.external.ShowMoreViewDayLog(""" & userID & """, " & monthCnt & ",""" & lastMessageID & """,""" & chatroomkey & """)"
            Else
                onClickFunctionName = "window.external.ShowMoreViewLog(""" & userID & """, " & monthCnt & ",""" & lastMessageID & """,""" & chatroomkey & """)"
            End If
            ' The div ID "prevmsg_" plus the oldest message ID is what Show/HidePrevMessageLoader
            ' target on the next page, since that page receives this ID as its firstMessageID.
            Dim strHTML As String = "<div id='prevmsg_" & lastMessageID & "' class='previous_message'><img class='load' src=" & loadImgSrc & "></img><span class='info' id='prevmsgclick' onclick='" & onClickFunctionName & "' title='Show Previous Messages'>. . .</span></div><div class='sep'></div>"
            AppendHtmlToHtmlDocument(strHTML)
        Catch ex As Exception
            LogData("DisplayShowPreviousMessageLink", ex)
        End Try
    End Sub


    Private Sub ShowPrevMessageLoader(ByVal lastMessageId As String)
        Dim prevMsgElementID As String = String.Format("prevmsg_{0}", lastMessageId)
        ' Calls the page's showprevmsgloader script with an empty first argument and the element
        ' ID. DoEvents lets the spinner paint before the synchronous load runs, and any other
        ' queued UI input also runs at this point.
        webViewLog.Document.InvokeScript("showprevmsgloader", New String() {String.Empty, prevMsgElementID})
        Application.DoEvents()
    End Sub

    Private Sub HidePrevMessageLoader(ByVal lastMessageId As String)
        Dim prevMsgElementID As String = String.Format("prevmsg_{0}", lastMessageId)
        ' Mirrors the show call with the same element ID, so it must receive the same message ID
        ' to hide the matching spinner.
        webViewLog.Document.InvokeScript("hideprevmsgloader", New String() {String.Empty, prevMsgElementID})
        Application.DoEvents()
    End Sub

#End Region


    '------------------------------------------------------------------------------
    ' Start: Insert and Append Search Browser
    '------------------------------------------------------------------------------


    Private Sub InsertLoadMoreLink(ByVal userID As Int64,
                                   ByVal monthCnt As Int16,
                                   ByVal lastMessageID As String,
                                   ByVal chatroomkey As String)
        Try
            Dim loadImgSrc As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.load_20, "load_20.gif")
            Dim onClickFunctionName As String
            ' The click handler passes the next month index and the anchor ID back to the host,
            ' which continues the search from there.
            onClickFunctionName = "window.external.LoadMoreSearchLog(""" & userID & """, " & monthCnt & ",""" & lastMessageID & """,""" & chatroomkey & """)"
            ' The ID "loadmore_" plus the anchor message ID is what Visible/HideLoadMoreLoader
            ' look up when that link's page loads.
            Dim strHTML As String = "<div id='loadmore_" & lastMessageID & "' class='load-more' >" &
                                    "<img class='load' src=""" & loadImgSrc & """></img>" &
                                    "<span class='info' onclick='" & onClickFunctionName & "'>Load More</span>" &
                                    "</div>"
            ' Goes to the search browser through AppendHtml, unlike the "show previous" link,
            ' which goes to the plain document.
            AppendHtml(strHTML)
        Catch ex As Exception
            LogData("DisplayShowPreviousMessageLink", ex)
        End Try
    End Sub

    Private Sub VisibleLoadMoreLoader(ByVal lastMessageId As String)
        Dim prevMsgElementID As String = String.Format("loadmore_{0}", lastMessageId)
        ' The load-more scripts take only the element ID, unlike the previous-message scripts,
        ' which take an empty first argument as well.
        WebFilterText.Document.InvokeScript("showloadmoreloader", New String() {prevMsgElementID})
        Application.DoEvents()
    End Sub

    Private Sub HideLoadMoreLoader(ByVal lastMessageId As String)
        Dim prevMsgElementID As String = String.Format("loadmore_{0}", lastMessageId)
        WebFilterText.Document.InvokeScript("hideloadmoreloader", New String() {prevMsgElementID})
        Application.DoEvents()
    End Sub


    ' End: Insert and Append Search Browser
    '------------------------------------------------------------------------------


    Public Sub ShowLogforUserChat(ByVal key As String, ByVal searchText As String, ByVal isGroupChat As Boolean, Optional ByVal isStarredMessage As Boolean = False)
        ' Turns a chat key into search query text and hands it to AssignSearchKeyword. For
        ' searchText "report" and a contact whose name has two words, the query becomes "report
        ' @(first second)". A one-word name gets no parentheses.
        Try
            Dim userSearchText As New StringBuilder
            Dim searchChatKeyText As String
            userSearchText.Append(searchText)

            If isGroupChat = True Then
                Dim info = OMDB.GetChatRoom(key)
                If info IsNot Nothing Then
                    searchChatKeyText = info.GetRoomName
                End If
            Else
                ' For direct chats, Modcommon.UserID extracts a user ID from the key. If the
                ' lookup fails, no @ term is added.
                Dim info = UserCollection.GetUser(Modcommon.UserID(key))
                If info IsNot Nothing Then
                    searchChatKeyText = info.Name
                End If
            End If
            If String.IsNullOrEmpty(searchChatKeyText) = False Then
                ' Names containing a space are wrapped in parentheses so the whole name stays one
                ' @ term.
                If searchChatKeyText.Split(" "c).Count > 1 Then
                    searchChatKeyText = String.Format("({0})", searchChatKeyText)
                End If
                userSearchText.AppendFormat(" @{0}", searchChatKeyText)
            End If
            If isStarredMessage = True Then
                ' A starred search with no text is limited with days:30 before is:Starred is
                ' added. With an empty searchText and a one-word name this yields "@Name days:30
                ' is:Starred" after Trim.
                If String.IsNullOrEmpty(searchText) Then
                    userSearchText.AppendFormat(" days:30")
                End If
                userSearchText.AppendFormat(" is:{0}", "Starred")
            End If
            AssignSearchKeyword(userSearchText.ToString.Trim, False)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub ShowLogLast3Month()
        Try
            ' Each quick range ends today. This one starts on the same day three months back.
            ShowLogforDays(System.DateTime.Today.AddMonths(-3), System.DateTime.Today, 0, False)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Private Sub ShowLogForspecificDays()
        Try
            Dim _LogDays As Integer
            ' A non-numeric or below-1 LogDays becomes 1, so the shortest range is yesterday
            ' through today.
            Integer.TryParse(LogDays, _LogDays)
            If _LogDays < 1 Then _LogDays = 1
            ShowLogforDays(System.DateTime.Today.AddDays(-_LogDays), System.DateTime.Today, 0, False)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Private Sub ShowLogLast1Month()
        Try
            ShowLogforDays(System.DateTime.Today.AddMonths(-1), System.DateTime.Today, 0, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ShowLogForLast7Days()
        Try
            ' Six days back through today covers seven calendar days, counting today.
            ShowLogforDays(System.DateTime.Today.AddDays(-6), System.DateTime.Today, 0, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ShowLogForLast3Day()
        Try
            ' Two days back through today covers three days.
            ShowLogforDays(System.DateTime.Today.AddDays(-2), System.DateTime.Today, 0, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ShowLogForYesterday()
        Try
            ' The range runs from yesterday to today, so today's messages are included too.
            ShowLogforDays(System.DateTime.Today.AddDays(-1), System.DateTime.Today, 0, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ShowLogForToday()
        Try
            ShowLogforDays(System.DateTime.Today, System.DateTime.Today, 0, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


#Region " Methods: PrintLog Scrollup/down lblTextBar_Click() lblTextBar_Click() Minimise Size"


    Private Sub lblPrintLog_Click(sender As Object, e As EventArgs) Handles lblPrintLog.Click
        PrintLog()
    End Sub

    '------------------------------------------------------------------------------
    '	Print log
    '------------------------------------------------------------------------------
    Private Sub PrintLog()
        ' Sets the document title to PRODUCT_NAME and hides the footer on the log page.
        Try
            webViewLog.Document.Title = PRODUCT_NAME
            HideFooter()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub lblTitle_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblTitle.MouseDown
        _drag = True
        ' Stores the cursor's offset from the form's top-left corner so the move handler can keep
        ' that offset fixed while dragging.
        _mousex = Windows.Forms.Cursor.Position.X - Left
        _mousey = Windows.Forms.Cursor.Position.Y - Top
    End Sub

    Private Sub lblTitle_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblTitle.MouseLeave
        ' Leaving the label ends the drag, so a cursor that moves off the label faster than the
        ' form follows stops moving the form.
        _drag = False
    End Sub

    Private Sub lblTitle_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblTitle.MouseMove
        If _drag Then
            ' The form follows the cursor minus the stored offset. If the grab was 30 pixels right
            ' of the left edge, Left stays the cursor's X minus 30.
            Top = Windows.Forms.Cursor.Position.Y - _mousey
            Left = Windows.Forms.Cursor.Position.X - _mousex
        End If
    End Sub

    Private Sub lblTitle_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblTitle.MouseUp
        _drag = False
    End Sub

#End Region

    Private Sub ToggleLoadingLabel(ByVal val As Boolean)
        ' The label's visibility changes at once, but because the loads run on the UI thread it
        ' only repaints when messages are pumped, such as by the DoEvents calls in the loader
        ' helpers.
        Me.lblLoading.Visible = val
    End Sub

End Class
