' Shows a chat log in an embedded browser and handles what the user does in it: copying,
' selecting, printing, starring, searching and loading days of history. Several methods share
' cached DOM objects: `_doc`, `_sel` and `_rng` hold the last selection, and `_activeElement`
' holds the element from the last mouse down, which the copy command falls back to. Search helpers
' call page scripts such as `findit` and `unhighlight` and keep the last hit position in
' `txtSearchLog.Tag`. `ShowLogforDays` walks monthly log tables from the end date back to the
' start date, then replaces, inserts or appends the HTML it builds, and may call itself to load
' earlier days.
#Region " Imports "

Imports System.Web
Imports System.Management
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports OM
Imports OM.RD
Imports System.Web.Script.Serialization
Imports NHunspellExtender
Imports OM.Common
Imports OM.Plugin
Imports System.Data.SqlClient
Imports OM.OMDB
Imports OM.Snip
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json
#End Region

Partial Public Class frmViewLog
    Inherits OM.Plugin.frmBorder

#Region " Member Variables "

#End Region


    Public Function WebViewLog_onselectionchange(ByVal pEvtObj As MSHTML.IHTMLEventObj) As Boolean
        Try
            ' Nothing happens unless auto-copy is on. The document, selection and range are stored
            ' in shared fields that `CopyReceive` also reads and overwrites. A selection that is
            ' only whitespace is not copied.
            If CHAT_AUTOCOPY Then
                _doc = CType(webViewLog.Document.DomDocument, MSHTML.IHTMLDocument2)
                _sel = _doc.selection
                _rng = CType(_sel.createRange, MSHTML.IHTMLTxtRange)
                If _rng.text IsNot Nothing Then
                    Dim txt As String = _rng.text.Trim
                    If Not String.IsNullOrEmpty(txt) Then
                        ' Sets a tooltip on the body to confirm the copy. The timer started next
                        ' clears it on its first tick.
                        webViewLog.Document.Body.SetAttribute("title", "Copied the selected text")
                        TmrAutoCopy.Enabled = True
                        Clipboard.Clear()
                        ' The text is trimmed and then passed through `TrimSpaces`, so the
                        ' clipboard can differ from what is highlighted.
                        Clipboard.SetText(TrimSpaces(txt), TextDataFormat.UnicodeText)
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            ' If an exception is logged here, the function falls through and returns the default
            ' value, False.
            LogData(ex)
        End Try
    End Function

    Private Sub TmrAutoCopy_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TmrAutoCopy.Tick
        Try
            ' The form may close before the tick, so the disposed browser is not touched. The
            ' timer still disables itself, which makes each copy produce a single tick.
            If Not webViewLog.IsDisposed Then
                webViewLog.Document.Body.SetAttribute("title", "")
            End If
            TmrAutoCopy.Enabled = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub frmViewLog_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed

        Try
            'Remove method handlers
            RemoveHandlers()
            MouseWheelRedirector.Detach("VLog", webViewLog)
            MouseWheelRedirector.Detach("VLog3", WebFilterText)
            ' These search flags are read by `ShowLogforDays` when it builds a log. Clearing them
            ' keeps a closed window's filter from carrying into the next log that is built.
            IsFileSearch = False
            IsAnnouncementSearch = False
            IsGroupChatSearch = False
            webViewLog.Dispose(True)
            WebFilterText.Dispose(True)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Public Function GetIHtmlDocument(ByVal html As String) As MSHTML.IHTMLElement
        Try
            ' Uses a throwaway browser. `OpenNew` followed by `Write` puts the markup straight
            ' into a fresh document, so its DOM can be queried right away.
            Dim wbp As New WebBrowser
            wbp.ScriptErrorsSuppressed = True
            wbp.DocumentText = html
            wbp.Document.OpenNew(True)
            wbp.Document.Write(html)
            wbp.Refresh()

            Dim ihdoc As MSHTML.IHTMLDocument2 = TryCast(wbp.Document.DomDocument, MSHTML.IHTMLDocument2)
            ' The first div's id is the preferred target. An empty id, or one of the two
            ' background wrapper ids, means the search moves on to the first div whose id is
            ' neither of them.
            Dim wbpMain As Object = CObj(ihdoc).GetElementsByTagName("div")(0).GetAttribute("id")
            If wbpMain.ToString.Equals("") OrElse wbpMain.Equals("greybk") OrElse wbpMain.Equals("whitebk") Then
                For Each ele As HtmlElement In wbp.Document.GetElementsByTagName("div")
                    If ele.Id IsNot Nothing AndAlso Not ele.Id.Equals("greybk") AndAlso Not ele.Id.Equals("whitebk") Then
                        wbpMain = ele.Id
                        Exit For
                    End If
                Next
            End If
            ' The element is looked up by the chosen id. If any step throws, the empty Catch lets
            ' the function return Nothing.
            Return CObj(ihdoc).GetElementById(wbpMain)
        Catch ex As Exception

        End Try

    End Function

    Private Sub ResetMenus()
        Try
            'Below codes added for select star message
            mnustarredmessage.Visible = False
            mnuSepForward.Visible = False
            mnuForward.Visible = False
            mnuReplyMessage.Visible = False
            mnuReplyPrivateMessage.Visible = False
            mnuOpenFileFolder.Visible = False
            mnuMoveFile.Visible = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub Webviewlog_mousedown(ByVal pEvtObj As MSHTML.IHTMLEventObj)
        Try
            Dim activeElementId As String
            ResetMenus()
            ' The design helper reports whether a message element was hit and gives its id. The
            ' element is then found under the id prefixed with "c_" and kept for `CopyReceive`.
            If ICHAT_DESIGN.ShowViewLogCURDMenu(Me, pEvtObj, activeElementId) AndAlso Not String.IsNullOrEmpty(activeElementId) Then
                _activeElement = webViewLog.Document.GetElementById(String.Format("c_{0}", activeElementId))
            End If
            ' A button value of 2 is the right mouse button. The star item's wording is refreshed
            ' even when no message id was found, and the menu opens at the click's client
            ' coordinates.
            If pEvtObj.button = 2 Then
                CheckFavoriteMessage(activeElementId)
                mnuCopyViewLog.Visible = True
                mnuViewLog1.Show(webViewLog, New Point(pEvtObj.clientX, pEvtObj.clientY))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub CheckFavoriteMessage(ByVal messageID As String)
        Try
            ' If the message is already starred, the item offers to unstar it; otherwise it offers
            ' to star it. The text goes through the language lookup either way.
            If StarredMessagesHelper.CheckMessageExists(messageID) Then
                mnustarredmessage.Text = ChangeLanguageForText("Unstar this Message")
                mnustarredmessage.Image = My.Resources.grey_cross
            Else
                mnustarredmessage.Text = ChangeLanguageForText("Star this Message")
                mnustarredmessage.Image = My.Resources.stary
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Public Sub SelectElemntText(ByVal pEvtObj As MSHTML.IHTMLEventObj)
        Try
            ' Clicks with no source element are ignored. Any failure in either overload is
            ' swallowed without logging, so a failed selection is silent.
            Dim src As MSHTML.IHTMLElement = pEvtObj.srcElement
            If src Is Nothing Then Return
            SelectElemntText(src)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub SelectElemntText(ByVal element As MSHTML.IHTMLElement)
        Try
            ' Takes the document's current selection range, moves it to cover only the element's
            ' text, and makes that range the visible selection.
            Dim rng As MSHTML.IHTMLTxtRange = CType(CType(webViewLog.Document.DomDocument, MSHTML.IHTMLDocument2).selection.createRange(), MSHTML.IHTMLTxtRange)
            rng.moveToElementText(element)
            rng.select()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Added Condiation and logic for double click and mouse click on image. This condition is not working with double click on Image.
    ''' </summary>
    Private Function Webviewlog_mouseclick(ByVal pEvtObj As MSHTML.IHTMLEventObj) As Boolean
        Try

            ' `_isDoubleClicked` and `_doubleClickTime` are set outside this method. A click
            ' counts only if it comes within 600 ms at the same client point. For example, a
            ' double click at (120,40) followed by a click at (120,40) 450 ms later selects the
            ' element; a click 700 ms later does not.
            If _isDoubleClicked Then
                Dim sec = Now - _doubleClickTime
                If sec.TotalMilliseconds < 600 AndAlso _mousePosition.Equals(New Point(pEvtObj.clientX, pEvtObj.clientY)) Then
                    SelectElemntText(pEvtObj)
                End If
            End If
            ' The flag is reset after every click, so only the first click after a double click is
            ' checked.
            _isDoubleClicked = False

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Sub mnuCopyReceive_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCopyViewLog.Click
        CopyReceive(webViewLog)
    End Sub

    Private Sub CopyReceive(ByVal webb As System.Windows.Forms.WebBrowser)
        Try
            Dim isFullText As Boolean = False
            _doc = CType(webb.Document.DomDocument, MSHTML.IHTMLDocument2)
            _sel = _doc.selection
            _rng = CType(_sel.createRange, MSHTML.IHTMLTxtRange)
            ' An empty selection means there is nothing highlighted to copy. The fallback is the
            ' element remembered from the last mouse down; with no such element, nothing is
            ' copied.
            If _rng.text Is Nothing Then
                If _activeElement Is Nothing Then
                    Return
                End If
                Dim classtxt As String = _activeElement.GetAttribute("classname").ToLower()
                If classtxt Is Nothing Then
                    classtxt = String.Empty
                End If
                classtxt = classtxt.Trim()
                ' Accepts an element whose class contains "message" or "notify_container", equals
                ' "msg_body" or "filename", or a link whose grandparent has the class "msg_body".
                ' Any other element copies nothing.
                If classtxt.Contains("message") OrElse (classtxt = "msg_body") OrElse (classtxt = "filename") OrElse classtxt.Contains("notify_container") OrElse (_activeElement.TagName.Equals("A") AndAlso _activeElement.Parent.Parent.GetAttribute("classname").ToLower() = "msg_body") Then

                    ' The first pre tag found from the element holds the message text. Its trimmed
                    ' inner text is copied, and the same element is then selected so the user sees
                    ' what was taken.
                    Dim msgElement As HtmlElement = StringHelper.GetFirstPreTag(_activeElement)
                    Dim msgText As String = msgElement.InnerText.Trim
                    If Not String.IsNullOrEmpty(msgText) Then
                        Clipboard.Clear()
                        If Not isFullText Then
                            Clipboard.SetText(msgText, TextDataFormat.UnicodeText)
                            SelectElemntText(CType(msgElement.DomElement, MSHTML.IHTMLElement))
                        Else
                            SelectElemntText(CType(msgElement.DomElement, MSHTML.IHTMLElement))
                            Clipboard.SetText(msgText, TextDataFormat.UnicodeText)
                        End If

                    End If
                End If
            Else
                ' With a selection present, both its HTML and its trimmed plain text go to the
                ' design helper, which builds the string placed on the clipboard. An empty result
                ' leaves the clipboard untouched.
                Dim message As String = ICHAT_DESIGN.FormatCopyMessage(_rng.htmlText, _rng.text.Trim)
                If Not String.IsNullOrEmpty(message) Then
                    Clipboard.Clear()
                    Clipboard.SetText(message, TextDataFormat.UnicodeText)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuSelectAllChat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelectAllViewLog.Click
        webViewLog.Document.ExecCommand("SelectAll", False, Nothing)
    End Sub

    Private Sub mnuPrintSelected_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPrint.Click
        Try
            Dim wb As WebBrowser = webViewLog
            Dim _docPrint As MSHTML.IHTMLDocument2 = CType(wb.Document.DomDocument, MSHTML.IHTMLDocument2)
            Dim _selPrint As MSHTML.IHTMLSelectionObject = _docPrint.selection
            Dim _rngPrint As MSHTML.IHTMLTxtRange = CType(_selPrint.createRange, MSHTML.IHTMLTxtRange)
            ' With nothing selected, the whole log goes to the browser's print dialog. Otherwise
            ' only the selected HTML is passed to the main form's print routine.
            If _rngPrint.text Is Nothing Then
                wb.ShowPrintDialog()
            Else
                frmMain.PrintMessage(_rngPrint.htmlText)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ClearLogWindow()
        Try
            'Clear Log window
            If webViewLog.Document Is Nothing Then
                webViewLog.DocumentText = "<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body></body></html>"
                webViewLog.Document.Write("<html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'></head><body></body></html>")
                LoadStyleSheet(webViewLog)
                Try
                    _htmlDocument = TryCast(webViewLog.Document.DomDocument, MSHTML.IHTMLDocument2)
                    _htmlDocument.body.innerHTML = String.Empty
                Catch ex As Exception
                    LogData("ClearLogWindow", ex)
                End Try
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub FindAndCount(ByVal strText As String)
        Try
            Dim _searchCount As Integer = 0
            Dim objTR As MSHTML.IHTMLTxtRange
            Dim objDoc As MSHTML.IHTMLDocument2
            objDoc = CType(webViewLog.Document.DomDocument, MSHTML.IHTMLDocument2)

            ' The range starts as the whole body text.
            objTR = TryCast(objDoc.body, MSHTML.IHTMLBodyElement).createTextRange()
            objTR = CType(CObj(objDoc.body).createTextRange(), MSHTML.IHTMLTxtRange)
            If Not String.IsNullOrEmpty(strText) Then
                ' Each `findText` call searches forward from the range, and `pasteHTML` replaces
                ' the match with a span around it, which moves the range past the match. Three
                ' matches give a label of "(3)".
                While objTR.findText(strText, 1, 0)
                    objTR.pasteHTML("<span style=""background-color: Transparent; "">" & objTR.htmlText & "</span>")
                    _searchCount = _searchCount + 1
                End While
            End If

            If _searchCount > 0 Then
                lblSearchCount.Text = "(" & _searchCount & ")"
                ' The term is remembered only when at least one match was found. With no matches,
                ' the label is cleared.
                stext = strText
            Else
                lblSearchCount.Text = String.Empty
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function FindNext(ByVal text As String) As Boolean
        Try
            Dim place As Short = -1
            ' The page script `findit` is called with direction 1 for forward. Empty text leaves
            ' the position at -1. A non-numeric script result parses to 0, not -1.
            If Not String.IsNullOrEmpty(text) Then
                Short.TryParse(webViewLog.Document.InvokeScript("findit", New String() {text, 1}).ToString, place)
            End If
            ' A miss colours the search box orange-red and returns False.
            If place = -1 Then
                txtSearchLog.ForeColor = Color.OrangeRed
                Return False
            Else
                txtSearchLog.ForeColor = Color.FromArgb(148, 148, 147)
                ' The tag holds the previous hit position. When it is empty it is seeded with
                ' place-1, so the first hit returns True. For example, a hit at 3 seeds 2 and
                ' returns True; a hit at 4 next returns True; a jump back to 0 clears the tag and
                ' returns False, and the call after that starts over.
                If txtSearchLog.Tag Is Nothing Then
                    txtSearchLog.Tag = place - 1
                End If
                Dim tmp As Short
                Short.TryParse(txtSearchLog.Tag, tmp)
                txtSearchLog.Tag = place
                If (tmp + 1) = place Then
                    Return True
                Else
                    txtSearchLog.Tag = Nothing
                End If
                Return False
            End If
        Catch ex As Exception
            LogData(ex)
            Return False
        End Try
    End Function

    Private Function FindPrevious(ByVal text As String) As Boolean
        Try
            Dim place As Short = -1
            ' Mirrors `FindNext` with direction 0. The tag is seeded with place+1, and consecutive
            ' hits must count down by one: a hit at 5 seeds 6 and returns True; 4 next returns
            ' True; any other position clears the tag and returns False.
            If Not String.IsNullOrEmpty(text) Then
                Short.TryParse(webViewLog.Document.InvokeScript("findit", New String() {text, 0}).ToString, place)
            End If

            If place = -1 Then
                txtSearchLog.ForeColor = Color.OrangeRed
                Return False
            Else
                txtSearchLog.ForeColor = Color.FromArgb(148, 148, 147)
                If txtSearchLog.Tag Is Nothing Then
                    txtSearchLog.Tag = place + 1
                End If
                Dim tmp As Short
                Short.TryParse(txtSearchLog.Tag, tmp)
                txtSearchLog.Tag = place
                If (tmp - 1) = place Then
                    Return True
                Else
                    txtSearchLog.Tag = Nothing
                End If
                Return False
            End If

        Catch ex As Exception
            LogData(ex)
            Return False
        End Try
    End Function

    Private Function FindFilterNext(ByVal text As String, ByVal rowindex As Integer) As Boolean
        Try
            ' Highlights from the previous lookup are removed before the next search.
            webViewLog.Document.InvokeScript("unhighlight")
            Dim place As Short = -1
            Dim line As Object
            Dim value As String

            If Not String.IsNullOrEmpty(text) Then
                ' The direction comes from the row order. For example, with `_currentrow` at 2 and
                ' `rowindex` at 5 the search runs forward; a row at or above the last one searches
                ' backward. The new row is then stored for the next call.
                If _currentrow < rowindex Then
                    line = webViewLog.Document.InvokeScript("findit", New String() {text, 1})
                Else
                    line = webViewLog.Document.InvokeScript("findit", New String() {text, 0})
                End If

                ' A script that returns Nothing leaves the position at -1, so the call returns
                ' False. Unlike `FindNext`, this method does not recolour the search box.
                If line IsNot Nothing Then
                    value = line.ToString()
                    Short.TryParse(value, place)
                End If
                _currentrow = rowindex
            Else
                webViewLog.Document.InvokeScript("unhighlight")
                Return False
            End If

            If place = -1 Then
                Return False
            Else

                ' Uses the same shared tag and consecutive-position rule as `FindNext`: True only
                ' when the hit is one past the previous one, or when it is the first hit after the
                ' tag was cleared.
                If txtSearchLog.Tag Is Nothing Then
                    txtSearchLog.Tag = place - 1
                End If
                Dim tmp As Short
                Short.TryParse(txtSearchLog.Tag, tmp)
                txtSearchLog.Tag = place
                If (tmp + 1) = place Then
                    Return True
                Else
                    txtSearchLog.Tag = Nothing
                End If
                Return False
            End If
        Catch ex As Exception
            LogData(ex)
            Return False
        End Try
    End Function

    Public Sub RemoveStarredMessage(ByVal messageID As String)
        Try
            ' The stored record supplies the user id and group chat key the delete needs. After
            ' deleting, the page script `hidestarredmessage` hides the message in the view.
            If StarredMessagesHelper.CheckMessageExists(messageID) Then
                Dim msg As OM.OMDB.DTO.LimitedStarredMessages = StarredMessagesHelper.GetStarredMessage(messageID)
                StarredMessagesHelper.DeleteMessage(msg.UserID, msg.GroupchatKey, messageID, False, Nothing)
                webViewLog.Document.InvokeScript("hidestarredmessage", New String() {messageID})
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Function ShowLogforDays(ByVal startDate As DateTime, ByVal endDate As DateTime, Optional ByVal userID As Integer = 0, Optional ByVal isInsertMessage As Boolean = False, Optional ByVal chatRoomKey As String = "", Optional ByVal isAppendMessage As Boolean = False, Optional ByVal isUnlimitSearch As Boolean = False, Optional ByVal dayCnt As Short = 0, Optional ByVal firstMessageID As String = "") As ViewLog
        ' With the central log tab selected, all work is left to the `ViewCentralLog` constructor.
        ' This branch reaches the end without a Return, so the caller gets Nothing.
        If _isCentralLogTabSelected Then
            Dim centralLog As New ViewCentralLog(Me, startDate, endDate, userID, isInsertMessage, chatRoomKey, isAppendMessage, isUnlimitSearch, 0, "", False)
        Else
            Dim searchDate As DateTime
            Dim includeHeader As Boolean = True
            Dim includeDetails As Boolean = True
            Dim viewLogObj As New ViewLog(_currentUser.UserId, _currentUser.Name, Me, False)
            Dim tableName As String
            Dim isSearch As Boolean = IsSearchByText()
            Cursor.Current = Cursors.WaitCursor
            Try
                ' The body is cleared only for a full reload. Insert and append calls keep the
                ' existing log.
                If Not isInsertMessage AndAlso Not isAppendMessage Then
                    _htmlDocument.body.innerHTML = String.Empty
                End If
                viewLogObj.IsUnlimited = isUnlimitSearch
                searchDate = endDate
                If CanAutoLoad() Then
                    ShowPrevMessageLoader(firstMessageID)
                End If
                ' Walks months from the end date back to the start date, reading one log table per
                ' month. `DateDiff` counts month boundaries, so the day of the month does not
                ' matter. For example, a start of 10 Jan and an end of 5 Mar read the March,
                ' February and January tables, then stop at December.
                Do While DateDiff(DateInterval.Month, searchDate.Date, startDate.Date) <= 0
                    tableName = OMLOGDB.CTableName(searchDate)
                    If Not isSearch Then
                        viewLogObj.AppendLogforDate(tableName, startDate, endDate, userID, includeHeader, includeDetails, "", chatRoomKey, IsFileSearch, IsAnnouncementSearch, IsGroupChatSearch, MsgType, IsStarSearch, IsMediaOnly, IsLinkOnly, IsFileOnly, IsStarOnly, IsVideoOnly)
                    Else
                        ' A text search passes the trimmed search message and turns off the media,
                        ' link, file, star and video-only filters. It also stops reading tables
                        ' once the builder reports that its result limit is reached.
                        viewLogObj.AppendLogforDate(tableName, startDate, endDate, userID, includeHeader, includeDetails, SearchMsg.Trim(), chatRoomKey, IsFileSearch, IsAnnouncementSearch, IsGroupChatSearch, MsgType, IsStarSearch, False, False, False, False, False)
                        If viewLogObj.IsReachSearchMessageLimit() Then
                            Exit Do
                        End If
                    End If
                    searchDate = searchDate.AddMonths(-1)
                Loop

                If isSearch Then
                    If Not WebFilterText.IsDisposed Then
                        If isAppendMessage Then
                            ' Search results go to the filter browser, not the log view. An append
                            ' adds to the existing results, while a fresh search replaces them,
                            ' scrolls to the top and runs `SearchDisplayNoMessageHistory`.
                            AppendHtml(viewLogObj.GetSearchLogList())
                        Else
                            WebFilterText.Document.Body.InnerHtml = viewLogObj.GetSearchLogList()
                            WebFilterText.Document.Window.ScrollTo(0, 0)
                            SearchDisplayNoMessageHistory()
                        End If
                    End If
                Else
                    If CanAutoLoad() Then
                        HidePrevMessageLoader(firstMessageID)
                    End If
                    ' The log list is inserted for an insert, appended for an append, and
                    ' otherwise replaces the body, followed by scrolling to the top, focus and a
                    ' repaint.
                    If isInsertMessage Then
                        InsertHtml(viewLogObj.GetLogList())
                    ElseIf isAppendMessage Then
                        AppendHtmlToHtmlDocument(viewLogObj.GetLogList())
                    Else
                        _htmlDocument.title = "OuputMessenger Log"
                        _htmlDocument.body.innerHTML = viewLogObj.GetLogList()
                        webViewLog.Document.Window.ScrollTo(0, 0)
                        webViewLog.Document.Focus()
                        MyBase.Invalidate()
                    End If
                    If CanAutoLoad() Then
                        ' `dayCnt` counts days back from today. The link key combines that count
                        ' with the first message id, for example "1_" followed by the id.
                        dayCnt = CShort(dayCnt + 1)
                        Dim messageKey As String = String.Format("{0}_{1}", dayCnt, viewLogObj.FirstMessageID)
                        DisplayShowPreviousMessageLink(userID, dayCnt, messageKey, chatRoomKey)
                        ' When the builder reports no first message id, the day before is tried
                        ' automatically. Its date is today minus `dayCnt` days.
                        If String.IsNullOrEmpty(CStr(viewLogObj.FirstMessageID)) Then
                            Dim prevDate As DateTime
                            Dim firstTableName As String
                            Dim prevTableName As String
                            Dim firstDate As DateTime
                            Dim canLoad As Boolean
                            prevDate = DateTime.Today.Date.AddDays(dayCnt * -1)
                            firstTableName = OMLOGDB.GetFirstMonthTableName()
                            prevTableName = OMLOGDB.CTableName(prevDate)
                            firstDate = OM.Common.Modcommon.CTableNameToDate(firstTableName)
                            canLoad = True
                            ' Loading stops when that date comes before the month of the first log
                            ' table. Inside the first table's month, it also stops when the date
                            ' is before the first message's creation date, or when that date's
                            ' year is 1900 or earlier.
                            If prevDate < firstDate Then
                                canLoad = False
                            ElseIf firstTableName = prevTableName Then
                                firstDate = OM.Common.Modcommon.ToDateTime(OMLOGDB.GetFirstMessageCreatedDate(firstTableName))
                                If prevDate < firstDate OrElse firstDate.Year <= 1900 Then
                                    canLoad = False
                                End If
                            End If
                            If canLoad Then
                                ' Recurses for that single day as an append and passes the key
                                ' forward. Further empty days keep recursing, one day further back
                                ' each time, until a day with messages is found or the start of
                                ' the log is reached.
                                ShowLogforDays(prevDate, prevDate, userID, False, chatRoomKey, True, False, dayCnt, messageKey)
                            Else
                                HidePrevMessageLoader(messageKey)
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                LogData(ex)
            Finally
                ' The wait cursor is restored whether or not building the log failed.
                Cursor.Current = Cursors.Default
            End Try
            Return viewLogObj
        End If
    End Function

End Class
