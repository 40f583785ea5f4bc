' Drives the log viewer's display and search. ShowSearchLog stores filter settings such as
' UserKey, LogDays, SearchMsg and the media and file flags on the form. ShowLog then turns those
' settings into a date range and a user ID or room key, and asks ShowLogforDays or
' ShowLogforAllDays to fill webViewLog. With a keyword present, results go to WebFilterText, and
' OpenMessage loads a chosen hit's day into webViewLog inside the split layout that
' ToggltOpenMessagePanel builds by moving controls between Panel1 and Panelw. Other handlers run
' in-page find over the loaded log, keyboard shortcuts and the advanced search panel, while
' ServerNoLogResponse shows the empty-history text when no log comes back.
Imports System.ComponentModel
Imports System.Web.HttpUtility
Imports mshtml
Imports OM.Common
Imports OM.File
Imports OM.Log
Imports OM.Plugin
Imports OM.Resource
Imports OM.User

Partial Public Class frmViewLog
    Inherits OM.Plugin.frmBorder

#Region "Private Method"

#Region "Show Log Data"
    ''' <summary>
    ''' Builds the log view from the stored filter fields, so it must run after those fields are
    ''' set, as ShowSearchLog does.
    ''' </summary>
    Private Sub ShowLog()
        Try
            ' When chat log saving is off, only a notice is shown; the Return skips the loading
            ' label, so it is neither shown nor hidden on this path.
            If CHATLOG_SAVE = False Then
                _htmlDocument.body.innerHTML = GetStoredChatLogDisabledHtml()
                Return
            End If

            ToggleLoadingLabel(True)
            ' Both targets are reset first so a previous user or room cannot carry into this
            ' query; an empty UserKey leaves _suid at 0 and _roomkey empty, and the loaders
            ' receive them that way.
            _roomkey = String.Empty
            _suid = 0
            If String.IsNullOrEmpty(UserKey) = False Then
                ' Keys containing "conference" are treated as room keys and passed by key; any
                ' other key is mapped to a numeric user ID through Modcommon.UserID.
                If UserKey.ToString().Contains("conference") Then
                    _roomkey = UserKey
                Else
                    _suid = Modcommon.UserID(UserKey)
                End If
            End If

            Cursor = Cursors.AppStarting
            ClearLogWindow()

            Try
                ' The DOM document is re-read from webViewLog and emptied before loading; a
                ' failure here is only logged, so the load still goes ahead.
                _htmlDocument = TryCast(webViewLog.Document.DomDocument, IHTMLDocument2)
                _htmlDocument.body.innerHTML = String.Empty
            Catch ex As Exception
                LogData("ShowLog", ex)
            End Try

            ' Lowercasing lets "All" match the "all" case. Fixed presets include today, e.g. "7"
            ' gives today minus 6 days through today, seven calendar days.
            Select Case LogDays.ToLower
                Case "1"
                    ShowLogforDays(Date.Today, Date.Today, _suid, False, _roomkey, False, False, 0, "")
                Case "3"
                    ShowLogforDays(Date.Today.AddDays(-2), Date.Today, _suid, False, _roomkey, False, False, 0, "")
                Case "7"
                    ShowLogforDays(Date.Today.AddDays(-6), Date.Today, _suid, False, _roomkey, False, False, 0, "")
                Case "30"
                    ' AddMonths clamps to the last day of the month, so on March 31 this range
                    ' starts on the last day of February.
                    ShowLogforDays(Date.Today.AddMonths(-1), Date.Today, _suid, False, _roomkey, False, False, 0, "")
                Case "90"
                    ShowLogforDays(Date.Today.AddMonths(-3), Date.Today, _suid, False, _roomkey, False, False, 0, "")
                ' An empty LogDays, as passed by the public ShowLog overload, loads the whole
                ' history.
                Case "all", ""
                    ShowLogforAllDays(_suid, _roomkey, 0, "")
                Case Else
                    ' Any value containing both parentheses is treated as a custom range and
                    ' parsed into fromDate and toDate.
                    If LogDays.Contains("(") AndAlso LogDays.Contains(")") Then
                        Dim fromDate As Date
                        Dim toDate As Date
                        StringHelper.GetCustomDateRange(LogDays, fromDate, toDate)
                        ShowLogforDays(fromDate, toDate, _suid, False, _roomkey, False, False, 0, "")
                    Else
                        Dim days As Integer
                        ' Other values are read as a day count: "14" gives days 13, so the range
                        ' is today-13 through today. A value that fails to parse leaves 0, becomes
                        ' -1 and is clamped to 1, giving yesterday through today, the same as "2".
                        Integer.TryParse(LogDays, days)
                        days -= 1

                        If days < 1 Then days = 1
                        ShowLogforDays(Date.Today.AddDays(-days), Date.Today, _suid, False, _roomkey, False, False, 0, "")
                    End If
            End Select

            Cursor = Cursors.Default

            ' Row below "no message history" should not show if User is in Central Log Tab
            If _isCentralLogTabSelected = False Then _
                DisplayNoMessageHistory()
        Catch ex As Exception
            LogData(ex)
        End Try

        ' Runs after the outer Try even if loading threw, so the label is hidden on every path
        ' except the early return for disabled logs.
        ToggleLoadingLabel(False)
    End Sub

    ''' <summary>
    ''' Writes the placeholder only when the log body's innerHTML is Nothing; when content is
    ''' present it instead runs the page script ellipsizetext with the argument "reply_message".
    ''' </summary>
    Private Sub DisplayNoMessageHistory()
        Try
            If _htmlDocument.body.innerHTML Is Nothing Then
                _htmlDocument.body.innerHTML = GetNoMessageHistory()
            Else

                webViewLog.Document.InvokeScript("ellipsizetext", {"reply_message"})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Does the same check on the search results browser; on an empty result it also collapses the
    ''' split panel, so webViewLog goes back to Panel1.
    ''' </summary>
    Private Sub SearchDisplayNoMessageHistory()
        Try
            If WebFilterText.Document.Body.InnerHtml Is Nothing Then
                WebFilterText.Document.Body.InnerHtml = GetNoMessageHistory()
                ToggltOpenMessagePanel(False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Server Response for no log2"
    ''' <summary>
    ''' Entry point for a no-log response: the main view always gets the placeholder check, and the
    ''' results view gets it only while a keyword is typed in txtFilterSearch.
    ''' </summary>
    Public Sub ServerNoLogResponse()
        Try
            DisplayNoMessageHistory()
            If (IsSearchTextAvailable) Then
                SearchDisplayNoMessageHistory()
            End If
            ToggleLoadingLabel(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region
#Region "show serach log"

    ''' <summary>
    ''' Copies every argument into the form's filter fields before loading, because ShowLog and the
    ''' search helpers read the fields rather than parameters. The optional Only flags default to
    ''' False, so callers that omit them clear any earlier media, file, link, video or star-only
    ''' filter.
    ''' </summary>
    Private Sub ShowSearchLog(ByVal from As String, ByVal days As String, ByVal isFile As Boolean, ByVal isAnnouncement As Boolean,
                              ByVal searchText As String, ByVal isGroupChat As Boolean, ByVal messageType As String,
                              ByVal isStar As Boolean,
                              Optional ByVal isOnlyFile As Boolean = False,
                              Optional ByVal isOnlyMedia As Boolean = False, Optional ByVal isOnlyLink As Boolean = False,
                              Optional ByVal isOnlyVideo As Boolean = False, Optional ByVal isOnlyStar As Boolean = False)

        Try
            IsMediaOnly = isOnlyMedia
            IsFileOnly = isOnlyFile
            IsLinkOnly = isOnlyLink
            IsStarOnly = isOnlyStar
            IsVideoOnly = isOnlyVideo
            UserKey = from
            LogDays = days
            SearchMsg = searchText
            IsFileSearch = isFile
            IsAnnouncementSearch = isAnnouncement
            IsGroupChatSearch = isGroupChat
            MsgType = messageType
            IsStarSearch = isStar

            ' A non-empty search text switches to the results layout in Panel2. Adding lblLoading
            ' to another container removes it from the old one, so the label follows the visible
            ' panel.
            If SearchMsg.Equals("") = False Then
                Panel2.Controls.Add(lblLoading) 'Move the lblloading from Panel1 to Panel2
                Panel1.Visible = False
                Panel2.Visible = True
                ToggltOpenMessagePanel(True)
                Panel2.Dock = DockStyle.Fill
                ClearwebFilterText()
            Else
                Panel1.Controls.Add(lblLoading) 'Move the lblloading from Panel2 to Panel1
                Panel1.Visible = True
                Panel2.Visible = False
                Panel1.Dock = DockStyle.Fill
                ToggltOpenMessagePanel(False)

            End If
            ' Keeps the loading label above the browser in whichever panel now holds it.
            lblLoading.BringToFront()
            ShowLog()
            ' Runs after ShowLog has been asked for results; it does nothing without a search
            ' text.
            OpenFirstMessage()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Private Sub OpenFirstMessage()
        Try
            If String.IsNullOrEmpty(SearchMsg) = False Then
                WebFilterText.Document.InvokeScript("openfirstmessage")
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

    Private Sub lblDeleteLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
            Handles lblDeleteLog.Click
        DeleteLog()
    End Sub

    Private Sub DeleteLog()
        Try
            Dim frm As New frmClearHistory
            ' Centres the dialog over this form: with the form at X 100, the form 800 wide and the
            ' dialog 300 wide, Left is 100 + 400 - 150 = 350. The divisions give Double values
            ' that are converted to Integer on assignment.
            frm.Left = Location.X + (Width / 2) - (frm.Width / 2)
            frm.Top = Location.Y + (Height / 2) - (frm.Height / 2)
            frm.Show()
            frm.BringToFront()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtSearchLog_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSearchLog.GotFocus

        ' "Search" acts as placeholder text and is cleared on focus; the close label appears at
        ' the same time.
        If txtSearchLog.Text = "Search" Then
            txtSearchLog.Text = String.Empty
            lblCloseSearch.Visible = True
        End If
    End Sub

    Private Sub txtSearchLog_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
        Handles txtSearchLog.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            ' _nextfind remembers the direction of Enter presses. When the current direction
            ' reports False, the other direction is tried; if it reports True it is called again
            ' and the direction flips, so repeated Enter presses walk back and forth between the
            ' ends of the matches.
            If _nextfind Then
                If FindNext(txtSearchLog.Text) = False Then
                    If FindPrevious(txtSearchLog.Text) Then
                        FindPrevious(txtSearchLog.Text)
                        _nextfind = False
                    End If

                End If
            Else
                If FindPrevious(txtSearchLog.Text) = False Then
                    If FindNext(txtSearchLog.Text) Then
                        FindNext(txtSearchLog.Text)
                        _nextfind = True
                    End If
                End If
            End If
        ElseIf e.KeyCode = Keys.Down Then
            ' Arrow keys move through matches in a fixed direction and leave _nextfind unchanged.
            FindNext(txtSearchLog.Text)
        ElseIf e.KeyCode = Keys.Up Then
            FindPrevious(txtSearchLog.Text)

        ElseIf e.KeyCode = Keys.Escape Then
            CloseSearchPanel()
            ' Suppressing the key keeps the Escape keystroke from being passed on to the text box
            ' after the panel closes.
            e.SuppressKeyPress = True

        End If
    End Sub

    Private Sub lblSearchUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSearchUp.Click
        FindPrevious(txtSearchLog.Text)
    End Sub

    Private Sub lblSearchDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles lblSearchDown.Click
        FindNext(txtSearchLog.Text)
    End Sub

    Private Sub pnlSearch_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) _
        Handles pnlSearch.Paint
        Using pen As New Pen(ColorTranslator.FromHtml("#e0e0e0"))
            ' Width and height are reduced by one because DrawRectangle draws one pixel wider and
            ' taller than the rectangle, which would put the right and bottom edges outside the
            ' client area.
            Dim rect As New Rectangle(pnlSearch.ClientRectangle.X, pnlSearch.ClientRectangle.Y,
                                      pnlSearch.ClientRectangle.Width - 1, pnlSearch.ClientRectangle.Height - 1)
            e.Graphics.DrawRectangle(pen, rect)
        End Using
    End Sub

    Private Sub pnlEdge_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) _
        Handles pnlEdge.Paint
        Using pen As New Pen(ColorTranslator.FromHtml("#aacbe8"))
            ' Draws a single one-pixel line across the top edge of pnlEdge.
            e.Graphics.DrawLine(pen, 0, 0, pnlEdge.Width, 0)
        End Using
    End Sub

    Private Sub webViewLog_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) _
        Handles webViewLog.PreviewKeyDown
        Try
            ' Alt+A opens advanced search only while lblarrow shows an image. Clearing the image
            ' blocks a repeat until txtFilterSearch gets focus again and restores it.
            If e.Alt Then
                Select Case e.KeyCode
                    Case Keys.A
                        If lblarrow.Image Is Nothing Then Exit Sub
                        lblarrow.Image = Nothing
                        ShowAdvancedSearch()
                End Select
            End If

            If e.Control Then
                Select Case e.KeyCode
                    Case Keys.A
                        'Select all text
                        webViewLog.Document.ExecCommand("SelectAll", False, Nothing)
                    Case Keys.K
                        txtFilterSearch.Focus()
                    Case Keys.P
                        PrintLog()
                    Case Keys.H
                        DeleteLog()
                    Case Keys.L
                        ' The gallery menu opens 30 pixels below lblGallery's top-left corner.
                        mnuGallery.Show(lblGallery, New Point(0, 30))
                    Case Keys.C
                        CopyReceive(webViewLog)
                    Case Keys.V
                        webViewLog.Document.ExecCommand("paste", False, Nothing)
                    Case Keys.F
                        pnlBottom.Visible = True
                        lblCloseSearch.Visible = True
                        txtSearchLog.Text = String.Empty
                        txtSearchLog.Focus()
                End Select
            ElseIf e.KeyCode = Keys.Escape Then
                ' Escape here closes the whole form, not just the find bar.
                e.IsInputKey = False
                CloseForm()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtSearchLog_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles txtSearchLog.TextChanged
        ' The match count is cleared as soon as the text differs from stext, so no count stays on
        ' screen for text it was not computed for.
        If String.Equals(stext, txtSearchLog.Text) = False Then
            lblSearchCount.Text = String.Empty
        End If
    End Sub

    Private Sub lblCloseSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles lblCloseSearch.Click
        CloseSearchPanel()
    End Sub

    ''' <summary>
    ''' Clears the find text, hides the bar and calls the page script unhighlight so earlier matches
    ''' lose their highlight.
    ''' </summary>
    Private Sub CloseSearchPanel()
        Try

            txtSearchLog.Text = String.Empty
            pnlBottom.Visible = False
            lblCloseSearch.Visible = False
            webViewLog.Document.InvokeScript("unhighlight")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function GetNoMessageHistory() As String
        Return ChangeLanguageForText("There is no message history to display")
    End Function

    ''' <summary>
    ''' Returns the notice HTML only when chat log saving is off and an empty string otherwise, so
    ''' callers can always assign the result.
    ''' </summary>
    Private Function GetStoredChatLogDisabledHtml() As String
        Dim html As String
        If (CHATLOG_SAVE = False) Then
            html = String.Format("<div class='user-notification'><div class='radius_box'>{0}</div></div>",
                                 ChangeLanguageForText("Store chat logs is disabled. Please enable it !!!"))
        Else
            html = String.Empty
        End If

        Return html
    End Function

    ''' <summary>
    ''' True only when the box holds a real keyword (not blank and not the localized "Keyword..."
    ''' placeholder) and SearchMsg is also non-empty; IsSearchTextAvailable below skips the
    ''' SearchMsg check.
    ''' </summary>
    Private Function IsSearchByText() As Boolean
        Return (String.IsNullOrEmpty(txtFilterSearch.TBox.Text.Trim()) = False AndAlso _
                Not txtFilterSearch.TBox.Text.Equals(ChangeLanguageForText("Keyword...")) _
                AndAlso Not SearchMsg.Equals(""))
    End Function
    
    Private Function IsSearchTextAvailable() As Boolean
        Return (String.IsNullOrEmpty(txtFilterSearch.TBox.Text.Trim()) = False AndAlso _
                Not txtFilterSearch.TBox.Text.Equals(ChangeLanguageForText("Keyword...")))

    End Function
#End Region

#Region "Form Resize"
    Private Sub LoadFilterType()
        ' Fills a local array with "Item 0", "Item 1" and so on, one entry per image in
        ' FilterImageList.
        Dim temp(FilterImageList.Images.Count - 1) As String
        For i As Integer = 0 To FilterImageList.Images.Count - 1
            temp(i) = "Item " & i.ToString
        Next
    End Sub

    Private Sub cboFilterType_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs)
        ' Index is -1 when there is no item to draw, so the image lookup is skipped.
        If e.Index <> -1 Then
            e.Graphics.DrawImage(FilterImageList.Images(e.Index), e.Bounds.Left, e.Bounds.Top)
        End If
    End Sub

    Private Sub cboFilterType_MeasureItem(ByVal sender As Object, ByVal e As System.Windows.Forms.MeasureItemEventArgs)
        ' Each owner-drawn entry takes exactly the image list's image size.
        e.ItemHeight = FilterImageList.ImageSize.Height
        e.ItemWidth = FilterImageList.ImageSize.Width
    End Sub

    Private Sub frmViewLog_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Try
            ' Invalidate repaints the whole form at its new size, so custom painting is redrawn.
            Invalidate()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Public entry point that searches by display name and text. Names match ignoring spaces, so
    ''' "A B" finds a user shown as "AB". If no user matches, or the user list is Nothing, UserKey
    ''' keeps its earlier value; an empty displayName clears it.
    ''' </summary>
    Public Sub ShowLog(ByVal displayName As String, ByVal searchText As String)
        SearchMsg = searchText

        txtFilterSearch.TBox.Text = searchText

        If String.IsNullOrEmpty(displayName) Then
            UserKey = String.Empty
        Else
            Dim userList As List(Of UserInfo) = UserServices.GetUserList()
            If (userList Is Nothing) = False Then
                Dim user As UserInfo = userList.Where(Function(u) u.DisplayName.Replace(" ", "").Equals(displayName.Replace(" ", ""))) _
                    .Select(Function(u) u).FirstOrDefault()
                If user IsNot Nothing Then
                    UserKey = user.Key
                End If
            End If
        End If

        ' The empty days argument makes ShowLog load the full history rather than a date range.
        ShowSearchLog(UserKey, "", False, False, searchText, False, "", False)

    End Sub
    ''' <summary>
    ''' True builds the split view: Panelw is cleared, lblnotifyRemind and webViewLog are moved into
    ''' it, and WebFilterText is set to 300 wide. False moves both controls back into Panel1, and
    ''' adding a control to one panel takes it out of the other.
    ''' </summary>
    Private Sub ToggltOpenMessagePanel(ByVal val As Boolean)
        spl.Visible = val
        Panelw.Visible = val

        If val Then
            Panel1.Controls.Remove(lblnotifyRemind)
            Panelw.Controls.Clear()

            Panelw.Controls.Add(lblnotifyRemind)
            Panelw.Controls.Add(webViewLog)
            WebFilterText.Width = 300
        Else
            Panelw.Controls.Clear()

            Panelw.Controls.Remove(lblnotifyRemind)
            Panel1.Controls.Add(lblnotifyRemind)
            Panel1.Controls.Add(webViewLog)
        End If
    End Sub
    Public Sub OpenMessage(ByVal msgid As String)
        Try
            ' Finds the result element by msgid and reads dt, uid and rowid from its first
            ' descendant div whose class name is "userphoto".
            Dim ele As HtmlElement = WebFilterText.Document.GetElementById(msgid)
            Dim dt As String
            Dim uid As String
            For Each son As HtmlElement In ele.GetElementsByTagName("div")
                If son.GetAttribute("classname") = "userphoto" Then
                    dt = son.GetAttribute("dt")
                    uid = son.GetAttribute("uid")
                    _rowindex = CInt(son.GetAttribute("rowid"))
                    Exit For
                End If
            Next

            ' If no userphoto div is found, uid stays Nothing and nothing is opened.
            If uid Is Nothing Then Exit Sub

            ' _svalue records the opened message id before the panel switches to the split view.
            _svalue = msgid
            ToggltOpenMessagePanel(True)
            If String.IsNullOrEmpty(uid) = False Then
                ' As in ShowLog, a uid containing "conference" is a room key and any other uid is
                ' parsed as a numeric user ID. Both branches load only the single day dt, using it
                ' as start and end.
                If uid.ToString().Contains("conference") Then
                    _roomkey = uid
                    ShowLogforSearchDays(ToDateTime(dt), ToDateTime(dt), 0, _roomkey)
                Else
                    _suid = CInt(uid)
                    ShowLogforSearchDays(ToDateTime(dt), ToDateTime(dt), _suid, "")
                End If
            End If

            ' Runs after loading so ellipsizetext applies to the newly shown day.
            webViewLog.Document.InvokeScript("ellipsizetext", {"reply_message"})
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Private Sub SearchFilter()
        Try
            ' With no real keyword, every filter resets to the default view: today only, no user,
            ' no type or star filters, and the gallery menu unchecked. Otherwise the keyword goes
            ' to AssignSearchKeyword and the caret returns to the end of the box.
            If IsSearchTextAvailable() = False Then
                UnCheckGalleryMenu(False)
                SearchMsg = String.Empty
                LogDays = "1"
                IsFileSearch = False
                IsGroupChatSearch = False
                IsStarSearch = False
                UserKey = String.Empty
                IsAnnouncementSearch = False
                MsgType = String.Empty
                ShowSearchLog(UserKey, LogDays, IsFileSearch, IsAnnouncementSearch, SearchMsg, _
                              IsGroupChatSearch, MsgType,
                          IsStarSearch)
            Else
                AssignSearchKeyword(txtFilterSearch.TBox.Text, False)
                FocusSearchBox()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtFilterSearch_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            ' Enter starts a search only while cboSearchUser is hidden.
            If e.KeyCode = Keys.Enter AndAlso cboSearchUser.Visible = False Then
                SearchFilter()
            End If

            If e.KeyCode = Keys.Escape Then
                e.Handled = True
                ' e.Handled marks the key as consumed before ProcessEscKey runs.
                ProcessEscKey()
            End If

            If e.Alt Then
                Select Case e.KeyCode
                    Case Keys.A
                        If lblarrow.Image Is Nothing Then Exit Sub
                        lblarrow.Image = Nothing
                        ShowAdvancedSearch()
                End Select
            End If

            If e.Control Then
                Select Case e.KeyCode
                    Case Keys.L
                        mnuGallery.Show(lblGallery, New Point(0, 30))
                    Case Keys.P
                        PrintLog()
                    Case Keys.H
                        DeleteLog()
                End Select
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub FocusSearchBox()
        Try
            ' Puts the caret after the last character with nothing selected, so typing adds to the
            ' keyword.
            Me.txtFilterSearch.TBox.SelectionStart = Me.txtFilterSearch.TBox.Text.Length
            Me.txtFilterSearch.TBox.SelectionLength = 0
            txtFilterSearch.TBox.Focus()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowAdvancedSearch()
        Try
            ' A new Advanced_Search is created whenever none exists, the current one is hidden, or
            ' the keyword is blank or the placeholder. Only a visible panel with a real keyword is
            ' closed instead. The new panel's width matches pnlTop3.
            If _ads Is Nothing OrElse _ads.Visible = False OrElse
                txtFilterSearch.TBox.Text.Trim.Equals("") OrElse txtFilterSearch.TBox.Text.Trim.Equals(ChangeLanguageForText("Keyword...")) Then
                _ads = New Advanced_Search(Me)
                _ads.Size = New Point(pnlTop3.Width, _ads.Height)

                _ads.Show()
                _ads.BringToFront()
            Else
                _ads.CloseAdvancedSearch()
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub lblarrow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblarrow.Click
        ' A null image means advanced search was already opened from the arrow. Clearing it here
        ' makes further clicks do nothing until txtFilterSearch_GotFocus restores arrow1s.
        If lblarrow.Image Is Nothing Then Exit Sub
        lblarrow.Image = Nothing
        ShowAdvancedSearch()
    End Sub

    Private Sub lblarrow_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblarrow.MouseHover
        ' Hover and leave swap images only while the arrow is active, so they cannot bring back an
        ' arrow that a click cleared.
        If lblarrow.Image Is Nothing Then Exit Sub
        lblarrow.Image = My.Resources.arrow2s_blue
    End Sub

    Private Sub lblarrow_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblarrow.MouseLeave
        If lblarrow.Image Is Nothing Then Exit Sub
        lblarrow.Image = My.Resources.arrow2s
    End Sub

    Private Sub txtFilterSearch_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Focusing the keyword box closes any advanced search panel and re-enables the arrow.
        If _ads IsNot Nothing Then _ads.CloseAdvancedSearch()
        lblarrow.Image = My.Resources.arrow1s
    End Sub

    Private Sub frmViewLog_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Each activation puts focus back in the keyword box with the caret at its end.
        FocusSearchBox()
    End Sub
End Class
