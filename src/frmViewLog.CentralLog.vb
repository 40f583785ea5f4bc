' Loads chat logs into the form's embedded browser views, taking the central log data either from
' a list the caller supplies or from a monthly CSV file per user. ApplyFilterInServerLog narrows
' the entries by date range, search text and the form's filter flags. ShowCentralLogforDays then
' has a ViewLog render the result into the main view (_htmlDocument) or the filter view
' (WebFilterText). ThreadShowCentralLogforDays lets other threads queue that render on the UI
' thread. ShowLogforSearchDays and ShowCentralLogforSearchDays reload a date range and jump to the
' current search hit, while LoadStyleSheet and LoadUserListStyleSheet inject the CSS, script and
' scripting object those pages rely on.
Imports mshtml
Imports OM
Imports OM.Common.Func
Imports OM.User
Imports OM.OMDB.DTO

Partial Public Class frmViewLog
    Inherits OM.Plugin.frmBorder

#Region "Variable"

#End Region

#Region "Function"
    ''' <summary>
    ''' Each filter is a chained Where that can only shrink the set, and nothing runs until ToList,
    ''' so any exception raised inside a lambda is caught below and the unfiltered input list is
    ''' returned. The filters are independent: when several flags are set, an entry must pass all of
    ''' them.
    ''' </summary>
    Private Function ApplyFilterInServerLog(ByVal logs As List(Of UserViewLog), ByVal startDate As DateTime, ByVal endDate As DateTime, ByVal filterUserID As Integer, ByVal userName As String)
        Try
            Dim currentlogs As IEnumerable(Of UserViewLog) = Nothing
            ' A blank or whitespace-only SearchMsg turns off the text filter.
            Dim strSearch As String = SearchMsg.Trim
            ' The time part of endDate is dropped and the bound becomes the last instant of that day. For
            ' example, an end date of 5 March 14:00 becomes the end of 5 March.
            endDate = DateAdd(DateInterval.Day, 1, endDate.Date).AddTicks(-1)
            ' startDate is used with its time part, and both bounds are inclusive.
            currentlogs = logs.Where(Function(log) log.CreatedDate >= startDate AndAlso log.CreatedDate <= endDate)
            If Not String.IsNullOrEmpty(strSearch) Then
                ' The match is a case-insensitive substring test on either the message or the file
                ' name. For example, the search "report" keeps an entry whose FileName is
                ' "Q1_Report.pdf" even when its message does not contain the word.
                currentlogs = currentlogs.Where(Function(log) log.Message.IndexOf(strSearch, StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(strSearch, StringComparison.OrdinalIgnoreCase) >= 0)
            End If

            ' With only the file flag set, just IsFile entries remain. The combined file-and-link
            ' case is handled separately below.
            If IsFileSearch AndAlso Not IsLinkOnly Then
                currentlogs = currentlogs.Where(Function(log) log.IsFile = True)
            End If

            ' If search media and search link both checked, show both media and link logs
            If IsFileSearch AndAlso IsLinkOnly Then
                currentlogs = currentlogs.Where(Function(log) log.IsFile = True OrElse log.Message.IndexOf("http://", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf("https://", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf("www.", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf("file:/", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf("//", StringComparison.OrdinalIgnoreCase) >= 0)
            End If

            ' Show link only
            If IsLinkOnly AndAlso Not IsFileSearch Then
                currentlogs = currentlogs.Where(Function(log) log.Message.IndexOf("http://", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf("https://", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf("www.", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf("file:/", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf("//", StringComparison.OrdinalIgnoreCase) >= 0)
            End If

            If IsMediaOnly Then
                ' Keeps entries with an empty FileName whose message text contains an image
                ' extension anywhere. Because the test is a substring match, "a.psd" matches both
                ' ".ps" and ".psd", and ".ai" also matches inside ".aiff".
                currentlogs = currentlogs.Where(Function(log) String.IsNullOrEmpty(log.FileName) AndAlso (log.Message.IndexOf(".ai", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".png", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".gif", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".jpeg", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".ico", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".bmp", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".jpg", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".psd", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".ps", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".svg", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".tif", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".tiff", StringComparison.OrdinalIgnoreCase) >= 0))
            End If


            If IsFileOnly Then
                ' This is the reverse of the media test, applied to FileName: any entry whose file
                ' name contains one of the image extensions is dropped, and every other entry is
                ' kept.
                currentlogs = currentlogs.Where(Function(log) log.FileName.IndexOf(".ai", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".png", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".gif", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".jpeg", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".ico", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".bmp", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".jpg", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".psd", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".ps", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".svg", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".tif", StringComparison.OrdinalIgnoreCase) < 0 AndAlso log.FileName.IndexOf(".tiff", StringComparison.OrdinalIgnoreCase) < 0)
            End If

            If IsAnnouncementSearch Then
                ' Keeps only entries flagged as announcements.
                currentlogs = currentlogs.Where(Function(log) log.IsAnnouncement = True)
            End If


            ' Only "R" and "S" narrow the list by Type. Any other MsgType value leaves every type
            ' in place.
            If MsgType.Equals("R") Then
                currentlogs = currentlogs.Where(Function(log) log.Type.Equals("R"))
            End If

            If MsgType.Equals("S") Then
                currentlogs = currentlogs.Where(Function(log) log.Type.Equals("S"))
            End If

            If IsVideoOnly Then
                ' An entry must have IsFile set and then match in one of two ways: an empty
                ' FileName with an extension in the message, or an extension in FileName itself.
                ' The extension list includes audio formats such as .mp3 and .wma as well as
                ' video.
                currentlogs = currentlogs.Where(Function(log) log.IsFile = True AndAlso (String.IsNullOrEmpty(log.FileName) AndAlso (log.Message.IndexOf(".avi", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".mp4", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".3gp", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".ogg", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".wmv", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".mov", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".flv", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".aiff", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".m4a", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".mp3", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".wma", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.Message.IndexOf(".wv", StringComparison.OrdinalIgnoreCase) >= 0) OrElse (log.FileName.IndexOf(".avi", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".mp4", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".3gp", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".ogg", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".wmv", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".mov", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".flv", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".aiff", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".m4a", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".mp3", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".wma", StringComparison.OrdinalIgnoreCase) >= 0 OrElse log.FileName.IndexOf(".wv", StringComparison.OrdinalIgnoreCase) >= 0)))
            End If

            If currentlogs IsNot Nothing Then
                ' ToList is where the whole deferred filter chain actually runs.
                logs = currentlogs.ToList
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return logs
    End Function

#End Region

#Region "ShowCentralLogforDays"

    ''' <summary>
    ''' Forwards its arguments unchanged to ShowCentralLogforDays, so it can be called from a
    ''' background thread; the form's handle must already exist for BeginInvoke to succeed.
    ''' </summary>
    Public Sub ThreadShowCentralLogforDays(ByVal logs As List(Of UserViewLog), ByVal startDate As DateTime, ByVal endDate As DateTime, Optional userID As Integer = 0, Optional isInsertMessage As Boolean = False, Optional ByVal chatRoomKey As String = "", Optional ByVal isAppendMessage As Boolean = False, Optional ByVal isUnlimitSearch As Boolean = False)
        Try
            ' Returns at once. The load is queued on the UI message loop and runs there, so this
            ' Try only catches failures to queue it. Exceptions inside
            ' ShowCentralLogforDays are handled by its own Try.
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 ShowCentralLogforDays(logs, startDate, endDate, userID, isInsertMessage, chatRoomKey, isAppendMessage, isUnlimitSearch)
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Renders a supplied log list in one of three modes. By default it replaces the main view.
    ''' With isInsertMessage it inserts into the existing page, and with isAppendMessage it appends
    ''' to the filter view only when searching by text.
    ''' </summary>
    Public Sub ShowCentralLogforDays(ByVal logs As List(Of UserViewLog), ByVal startDate As DateTime, ByVal endDate As DateTime, Optional userID As Integer = 0, Optional isInsertMessage As Boolean = False, Optional ByVal chatRoomKey As String = "", Optional ByVal isAppendMessage As Boolean = False, Optional ByVal isUnlimitSearch As Boolean = False)
        Dim currentUserID As Long = _currentUser.UserId
        Dim currentUserName As String = _currentUser.Name

        ' A positive userID switches the shown identity only if UserCollection knows that user. An
        ' unknown id falls back to the signed-in user.
        If userID > 0 Then
            Dim viewUser = UserCollection.GetUser(userID)
            If viewUser IsNot Nothing Then
                currentUserID = userID
                currentUserName = viewUser.Name
            End If
        End If

        logs = ApplyFilterInServerLog(logs, startDate, endDate, userID, currentUserName)

        Dim showLog = New ViewLog(currentUserID, currentUserName, Me, True)
        Dim searchByText = IsSearchByText()
        ' The wait cursor stays until the Finally block resets it.
        Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Try
            If Not isInsertMessage Then
                ' The main view is cleared only outside insert mode, so inserted entries join
                ' whatever is already shown.
                _htmlDocument.body.innerHTML = String.Empty
            End If
            showLog.IsUnlimited = isUnlimitSearch
            ' The second ChatLogList argument is True when there is search text. The link-and-file
            ' combination is passed only when there is no search text; with text, it is always
            ' False.
            If String.IsNullOrEmpty((SearchMsg.Trim)) Then
                Dim isOnlyLinkFile = False
                If IsLinkOnly AndAlso IsFileSearch Then
                    isOnlyLinkFile = True
                End If
                showLog.ChatLogList(logs, False, True, IsFileSearch, IsAnnouncementSearch, IsGroupChatSearch, MsgType, isOnlyLinkFile)
            Else
                showLog.ChatLogList(logs, True, True, IsFileSearch, IsAnnouncementSearch, IsGroupChatSearch, MsgType, False)
            End If

            ' When searching by text, the search result list goes to the filter browser, provided
            ' that control still exists.
            If searchByText AndAlso Not WebFilterText.IsDisposed Then
                ' Append mode stops here. It does not touch the main view; the Finally block
                ' still disposes showLog and resets the cursor and loading label.
                If isAppendMessage Then
                    AppendHtml(showLog.GetSearchLogList)
                    Exit Sub
                End If
                ' Replaces the filter view's content and scrolls it back to the top.
                WebFilterText.Document.Body.InnerHtml = showLog.GetSearchLogList
                WebFilterText.Document.Window.ScrollTo(0, 0)
                SearchDisplayNoMessageHistory()
            End If

            If isInsertMessage Then
                ' Insert mode returns here; the Finally block still runs the closing steps.
                InsertHtml(showLog.GetLogList)
                Exit Sub
            End If

            _htmlDocument.title = "OuputMessenger Log"
            ' The full log list replaces the main view.
            _htmlDocument.body.innerHTML = showLog.GetLogList
            webViewLog.Document.Window.ScrollTo(0, 0)
            webViewLog.Document.Focus()
            Invalidate()

            ' Disposing here and setting showLog to Nothing stops the Finally block from disposing
            ' it a second time.
            If showLog IsNot Nothing Then
                showLog.Dispose()
                showLog = Nothing
            End If

            If searchByText AndAlso Not isAppendMessage AndAlso Not WebFilterText.IsDisposed Then
                ' An empty main view, or one showing only the no-history placeholder, causes
                ' OpenFirstMessage to run. This check is made only for a non-append text search.
                If _htmlDocument.body.innerHTML Is Nothing OrElse _htmlDocument.body.innerHTML = GetNoMessageHistory() Then
                    OpenFirstMessage()
                End If
            End If
            DisplayNoMessageHistory()
        Catch ex As Exception
            LogData(ex)
        Finally
            ' This runs after the Catch and on the early Exit Sub paths as well, so the cursor
            ' is always restored.
            If showLog IsNot Nothing Then
                showLog.Dispose()
                showLog = Nothing
            End If
            Windows.Forms.Cursor.Current = Cursors.Default
            ' The loading label is hidden on every exit path, successful or not.
            ToggleLoadingLabel(False)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Returns a div whose background is the embedded load_20 GIF. It serves as a placeholder while
    ''' a range of logs is being read.
    ''' </summary>
    Private Function GetLoadHtml() As String
        Dim imagePath = HtmlHelper.EmbedImageToSourcePath(My.Resources.load_20, "load_20.gif")
        Dim temp = $"<div class=""load"" style=""background-image: url('{imagePath}');"" ></div>"
        Return temp
    End Function

#Region "ShowLogforSearchDays"

    ''' <summary>
    ''' When the central-log tab is selected, the work is handed to the CSV-based loader. Otherwise
    ''' the code builds one ViewLog across every day in the range, then shows it and moves to the
    ''' current search hit.
    ''' </summary>
    Private Sub ShowLogforSearchDays(ByVal startdate As Date, ByVal enddate As Date, Optional userid As Integer = 0, Optional chatroomkey As String = "")
        Try

            If _isCentralLogTabSelected Then
                ShowCentralLogforSearchDays(startdate, enddate, userid, chatroomkey)
                Exit Sub
            End If

            Dim currentdate As Date

            Dim showLog = New ViewLog(_currentUser.UserId, _currentUser.Name, Me, False)
            _htmlDocument.body.innerHTML = GetLoadHtml()
            ' DoEvents lets the browser paint the loading placeholder before the day loop blocks
            ' the UI thread.
            Windows.Forms.Application.DoEvents()

            Dim cTName As String
            currentdate = startdate

            ' The loop includes both ends and compares full date-times. For example, a start at
            ' 10:00 on day 1 and an end at 09:00 on day 3 covers days 1 and 2 only, because the
            ' third step lands at 10:00 on day 3, which is past the end.
            Do While currentdate <= enddate
                ' Each day's entries are read from the table name that CTableName returns for that
                ' date.
                cTName = Modcommon.OMLOGDB.CTableName(currentdate)
                showLog.AppendLogforDate(cTName, currentdate, enddate, userid, True, True, "", chatroomkey, IsFileSearch, IsAnnouncementSearch, False, "", False, False, False, False, False, False)
                currentdate = currentdate.AddDays(1)
            Loop

            _htmlDocument.body.innerHTML = showLog.GetLogList

            ' If there is no search text yet, it is taken from the filter textbox before the
            ' search runs.
            If String.IsNullOrEmpty(SearchMsg) Then
                AssignSearchText(txtFilterSearch.TBox.Text)
            End If

            FindFilterNext(SearchMsg, _rowindex)

            ' The hit element's id is "c_" followed by _svalue. If it is found, it is scrolled
            ' into view and the page script function selectsearchtext highlights it.
            Dim element = webViewLog.Document.GetElementById("c_" & _svalue)

            If element IsNot Nothing Then
                element.ScrollIntoView(True)
                webViewLog.Document.InvokeScript("selectsearchtext", New String() {_svalue})
            End If

            If showLog IsNot Nothing Then
                showLog.Dispose()
                showLog = Nothing
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The logUserId and endDate arguments are both overwritten. The user is the signed-in one, or
    ''' the user Modcommon.UserID gives for UserKey when that is positive, and the window always
    ''' spans exactly one day from startDate.
    ''' </summary>
    Private Sub ShowCentralLogforSearchDays(ByVal startDate As DateTime, ByVal endDate As DateTime, Optional ByVal logUserId As Integer = 0, Optional ByVal chatRoomKey As String = "")
        Dim currentUserName = _currentUser.Name
        Try
            logUserId = CInt(_currentUser.UserId)
            If Modcommon.UserID(UserKey) > 0 Then
                logUserId = CInt(Modcommon.UserID(UserKey))
                Dim viewUser = UserCollection.GetUser(logUserId)
                If viewUser IsNot Nothing Then
                    currentUserName = viewUser.Name
                End If
            End If
            endDate = DateAdd(DateInterval.Day, 1, startDate)
            ' The file is CentralRootPath, then a folder named by the numeric user id, then the
            ' start date's year and month in yyyyMM form with invariant digits plus ".csv". For
            ' example, user 42 reads from folder 42, using the file for startDate's month.
            Dim logPath As String = System.IO.Path.Combine(System.IO.Path.Combine(ViewCentralLog.CentralRootPath, CStr(logUserId)), $"{startDate.ToString("yyyyMM", System.Globalization.CultureInfo.InvariantCulture)}.csv")
            ' hien thi logo loading
            _htmlDocument.body.innerHTML = GetLoadHtml()
            Windows.Forms.Application.DoEvents()
            ' A window that runs past the end of the month still reads only the start month's
            ' file.
            Dim c_logs = ViewCentralLog.ConvertFileToList(logPath, currentUserName, False, startDate, endDate)

            If c_logs IsNot Nothing AndAlso c_logs.Count > 0 Then
                ' The one-day window is reapplied here with both ends inclusive, so an entry
                ' exactly at startDate plus one day is kept. A Nothing or empty result is passed
                ' on as it is.
                c_logs = c_logs.Where(Function(log) log.CreatedDate >= startDate AndAlso log.CreatedDate <= endDate).ToList
            End If

            Dim showLog = New ViewLog(_currentUser.UserId, _currentUser.Name, Me, False)
            ' Every filter flag is off and MsgType is empty, so all entries in the window are
            ' rendered.
            showLog.ChatLogList(c_logs, False, True, False, False, False, "", False)
            _htmlDocument.body.innerHTML = showLog.GetLogList

            ' do tim kiếm vn hay tieng anh nên search ra sẽ pass bằng message
            If String.IsNullOrEmpty(SearchMsg) Then
                AssignSearchText(txtFilterSearch.TBox.Text)
            End If
            FindFilterNext(SearchMsg, _rowindex)

            ' This mirrors the non-central path: it looks up the hit element by "c_" plus _svalue,
            ' then scrolls to it and highlights it.
            Dim element = webViewLog.Document.GetElementById("c_" & _svalue)
            If element IsNot Nothing Then
                element.ScrollIntoView(True)
                webViewLog.Document.InvokeScript("selectsearchtext", New String() {_svalue})
            End If

            If showLog IsNot Nothing Then
                showLog.Dispose()
                showLog = Nothing
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Needs a loaded document that has a head element, because indexing the head list fails
    ''' otherwise and the error is only logged. The stylesheet joins the view-log CSS and the emoji
    ''' menu CSS. The injected script comes from GetViewlogJavascript.
    ''' </summary>
    Public Sub LoadStyleSheet(wBrowser As Windows.Forms.WebBrowser)

        Try
            Dim document2 = CType(wBrowser.Document.DomDocument, IHTMLDocument2)
            Dim styleSheet As Object = CType(document2.createStyleSheet("", 0), IHTMLStyleSheet2)
            styleSheet.cssText = HtmlHelper.GetViewlogStyles & vbCrLf & Emojicss.GetEmojiMenuCSS

            Dim head = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim newScript = wBrowser.Document.CreateElement("script")
            Dim scriptEl = CType(newScript.DomElement, IHTMLScriptElement)
            scriptEl.text = HtmlHelper.GetViewlogJavascript
            head.AppendChild(newScript)

            ' The scripting object is always set on webViewLog, whatever browser is passed in, and
            ' only when none is set yet.
            If webViewLog.ObjectForScripting Is Nothing Then
                webViewLog.ObjectForScripting = ChatScript
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Works like LoadStyleSheet but with the user-list CSS and script. It gives WebFilterText a
    ''' new ChatScriptHelper bound to this form, once.
    ''' </summary>
    Public Sub LoadUserListStyleSheet(wBrowser As Windows.Forms.WebBrowser)
        Try
            Dim document2 = CType(wBrowser.Document.DomDocument, IHTMLDocument2)
            Dim styleSheet As Object = CType(document2.createStyleSheet("", 0), IHTMLStyleSheet2)
            styleSheet.cssText = HtmlHelper.GetViewLogUserListCSS & vbCrLf & Emojicss.GetEmojiMenuCSS

            Dim head = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim newScript = wBrowser.Document.CreateElement("script")
            Dim scriptEl = CType(newScript.DomElement, IHTMLScriptElement)
            scriptEl.text = HtmlHelper.GetViewLogUserListjs
            head.AppendChild(newScript)

            If WebFilterText.ObjectForScripting Is Nothing Then
                WebFilterText.ObjectForScripting = New ChatScriptHelper(Me)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

    Private Sub ShowAllCentralLog(ByVal logUserID As Long, ByVal monthCnt As Short, ByVal firstMessageID As String, Optional ByVal chatRoomKey As String = "")
        Try
            ' startDate is the first day of the month monthCnt months before the current month,
            ' and endDate is that month's last day. For example, in month 7 with monthCnt 2, the
            ' range is the 1st to the 31st of month 5.
            Dim startDate As Date = DateAdd(DateInterval.Month, -monthCnt, New DateTime(DateAndTime.Now.Year, DateAndTime.Now.Month, 1))
            Dim endDate As Date = startDate.AddMonths(1).AddDays(-1)
            Dim dialog As New ViewCentralLog(Me, startDate, endDate, CInt(logUserID), False, chatRoomKey, False, False, monthCnt, firstMessageID, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
