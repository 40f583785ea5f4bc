' Builds the "show previous messages" link and its loader in the chat browser, and loads earlier
' chat history one page at a time from the local log database, falling back to the server when no
' local page exists. LoadSmoothChatLogs fetches a page and inserts its HTML. It then places a link
' keyed by the oldest shown message ID and stores that message's date and ID on xArg, so
' LoadChatRoomHistoryLogs continues from there. Every helper rebuilds the element ID as "prevmsg_"
' or "gprevmsg_" plus the message ID, so the page scripts they invoke find the same div. The click
' and double-click handlers share _isDoubleClicked, _doubleClickTime and _mousePosition to select
' a whole element's text.
Imports System.Media
Imports System.ServiceModel
Imports System.Drawing.Imaging
Imports mshtml
Imports NHunspell
Imports OM.Common
Imports OM.Client
Imports OM.Plugin
Imports OM.Packet
Imports System.Security
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.User
Imports System.Runtime.InteropServices.Marshal
Imports OM.ChatCommands
Imports OM.Notification
Imports OM.RD.dialogs.chat
Imports OM.Common.CustomElements
Imports System.Net.Http
Imports System.Globalization
Imports TortaTro.GalleryHelper
Imports System.Text.RegularExpressions.Regex

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details


#Region "decl"

#End Region

#Region "DisplayShowPreviousMessageLink"


    ''' <summary>
    ''' Adds the previous-messages link only once per message ID. If a div with that ID already
    ''' exists, it is re-shown through ShowPrevMessageLink instead of being inserted again. The
    ''' onclick calls window.external.ShowMorelog with the key, month count, escaped message ID and
    ''' history type, and passes 'false' where the gallery variant passes 'true'.
    ''' </summary>
    Private Sub DisplayShowPreviousMessageLink(ByVal xArg As ExtendsChatArgs, ByVal monthCnt As Int16, ByVal lastMessageID As String)
        Try
            If IsWebBrowserDisposed(True) Then Return
            ' Plain group chats get no link: for example, IsGroupChat True with IsChatRoom and
            ' IsPluginGroupChat both False returns here.
            If xArg.IsGroupChat AndAlso Not xArg.IsChatRoom AndAlso Not xArg.IsPluginGroupChat Then Return
            ' This ID must match the one built in ShowPrevMessageLink, ClickPrevMessageLink and
            ' the loader helpers, or their scripts will not find this div.
            Dim prevlinkid As String = String.Format("prevmsg_{0}", lastMessageID)
            If Not CBool(ICHAT_TABS.HasElement(Me, xArg, prevlinkid)) Then
                Dim loadImage = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("load_20", "load_20_2"), GetTemplateValue("load_20.gif", "load_20_2.gif"))
                ' monthCnt goes in as a bare number, while the message ID is escaped because it
                ' sits inside a single-quoted script string within a double-quoted HTML attribute.
                Dim script As String = "window.external.ShowMorelog('" & xArg.Key & "', " & monthCnt & ",'" & EscapeScriptArg(lastMessageID) & "','" & xArg.ChatHistoryType & "','false')"
                Dim message = ChangeLanguageForText("Show Previous Messages")
                ' The markup is a div carrying the link ID, a loading image, and an ellipsis span
                ' that runs the script on click, followed by a separator div.
                Dim str As String = "<div id='" & System.Net.WebUtility.HtmlEncode(prevlinkid) & "' class='previous_message'>" & _
                                  "<img class='load' src=""" & loadImage & """ />" & _
                                  "<span class='info' onclick=""" & script & """ title='" & message & "'>. . .</span>" & _
                                  "</div><div class='sep'></div>"

                InsertHtml(xArg.Key, str)
            Else
                ShowPrevMessageLink(xArg, lastMessageID)
            End If
        Catch ex As Exception
            LogData("DisplayShowPreviousMessageLink", ex)

        End Try
    End Sub

    ''' <summary>
    ''' Backslashes are escaped first so the backslashes added for quotes and CR/LF are not doubled.
    ''' The result is then HTML-encoded because it lands inside an attribute, where the browser
    ''' decodes it back before running the script. For example, a'b becomes a\'b and then has its
    ''' apostrophe entity-encoded. Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function EscapeScriptArg(ByVal value As String) As String
        If value Is Nothing Then Return String.Empty
        Return System.Net.WebUtility.HtmlEncode(value.Replace("\", "\\").Replace("'", "\'").Replace(vbCr, "\r").Replace(vbLf, "\n"))
    End Function

    ''' <summary>
    ''' Gallery counterpart of DisplayShowPreviousMessageLink: it uses the "gprevmsg_" prefix,
    ''' HasGalleryElement, GalleryChatHistoryType and 'true', and it appends through
    ''' AppendGalleryHtmlEnd. It also wires mouseover and mouseout to mouseoveroutprevcolor with "T"
    ''' and "F".
    ''' </summary>
    Private Sub DisplayGalleryShowPreviousMessageLink(ByVal xArg As ExtendsChatArgs, ByVal monthCnt As Int16, ByVal lastMessageID As String)
        Try
            If IsWebBrowserDisposed(True) Then Return
            If xArg.IsGroupChat AndAlso Not xArg.IsChatRoom AndAlso Not xArg.IsPluginGroupChat Then Return
            Dim prevlinkid As String = String.Format("gprevmsg_{0}", lastMessageID)
            If Not CBool(ICHAT_TABS.HasGalleryElement(Me, xArg, prevlinkid)) Then
                Dim loadImage = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("load_20", "load_20_2"), GetTemplateValue("load_20.gif", "load_20_2.gif"))
                Dim script As String = "window.external.ShowMorelog('" & xArg.Key & "', " & monthCnt & ",'" & EscapeScriptArg(lastMessageID) & "','" & xArg.GalleryChatHistoryType & "','true')"
                Dim message = ChangeLanguageForText("Show Previous Messages")
                Dim str As String = "<div id='" & System.Net.WebUtility.HtmlEncode(prevlinkid) & "' class='galleryprevious_message'>" & _
                                    "<img class='load' src=""" & loadImage & """ />" & _
                                    "<span class='info'   onmouseover='javascript:mouseoveroutprevcolor(this,""T"");' onmouseout ='javascript:mouseoveroutprevcolor(this,""F"");' " & _
                                    " onclick=""" & script & """ title='" & message & "'>. . .</span>" & _
                                    "</div><div class='sep'></div>"

                AppendGalleryHtmlEnd(xArg.Key, str, "")
            Else
                ShowGalleryPrevMessageLink(xArg, lastMessageID)
            End If
        Catch ex As Exception
            LogData("DisplayGalleryShowPreviousMessageLink", ex)

        End Try
    End Sub


    ''' <summary>
    ''' The form's disposal is checked before the image is built, and the browser's disposal is
    ''' checked just before the script call that uses it.
    ''' </summary>
    Public Sub InsertTopLoadingImage(ByVal xArg As ExtendsChatArgs)
        Try
            If IsDisposed Then Return

            Dim loadImage = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("load_20", "load_20_2"), GetTemplateValue("load_20.gif", "load_20_2.gif"))
            If IsWebBrowserDisposed(True) Then Return
            ICHAT_TABS.InsertTopLoadingImage(Me, xArg.Key, loadImage)
        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Returns the same link markup as DisplayShowPreviousMessageLink without inserting it. It does
    ''' no existence or chat-type check and uses an untranslated title. If an exception occurs, it
    ''' logs and returns Nothing.
    ''' </summary>
    Private Function GetShowPreviousMessageLink(ByVal xArg As ExtendsChatArgs, ByVal monthCnt As Int16, ByVal lastMessageID As String) As String
        Try
            Dim prevlinkid As String = String.Format("prevmsg_{0}", lastMessageID)
            Dim loadImage = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("load_20", "load_20_2"), GetTemplateValue("load_20.gif", "load_20_2.gif"))

            Dim script As String = "window.external.ShowMorelog('" & xArg.Key & "', " & monthCnt & ",'" & EscapeScriptArg(lastMessageID) & "','" & xArg.ChatHistoryType & "','false')"

            Dim str As String = "<div id='" & System.Net.WebUtility.HtmlEncode(prevlinkid) & "' class='previous_message'>" & _
                               "<img class='load' src=""" & loadImage & """ />" & _
                               "<span class='info' onclick=""" & script & """ title='Show Previous Messages'>. . .</span>" & _
                               "</div><div class='sep'></div>"
            Return str
        Catch ex As Exception
            LogData("DisplayShowPreviousMessageLink", ex)

        End Try
    End Function
    ''' <summary>
    ''' If the link exists and no text search is active, the page's clickprevmsg script handles the
    ''' click. Otherwise the history is reloaded through ChatLog for the bare send key.
    ''' SetPrevHighlightsLength runs first in both cases.
    ''' </summary>
    Private Sub ClickPrevMessageLink(ByVal xArg As ExtendsChatArgs, ByVal lastMessageId As String)
        Try
            If IsDisposed Then Return
            SetPrevHighlightsLength()
            Dim prevlinkid As String = String.Format("prevmsg_{0}", lastMessageId)
            If CBool(ICHAT_TABS.HasElement(Me, xArg, prevlinkid)) AndAlso Not _isTextSearch Then

                webChat.Document.InvokeScript("clickprevmsg", New String() {xArg.Key, prevlinkid})
            Else
                ChatLog(_sendKey.Bare, xArg.ChatHistoryType, True)
            End If
        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub


    ''' <summary>
    ''' Re-displays an existing link through the page's showprevmsg script, using the same ID
    ''' pattern as DisplayShowPreviousMessageLink.
    ''' </summary>
    Private Sub ShowPrevMessageLink(ByVal xArg As ExtendsChatArgs, ByVal lastMessageId As String)
        Try
            If IsDisposed OrElse IsWebBrowserDisposed(True) Then Return
            Dim prevlinkid As String = String.Format("prevmsg_{0}", lastMessageId)
            If Not IsWebBrowserDisposed(True) Then
                webChat.Document.InvokeScript("showprevmsg", New String() {xArg.Key, prevlinkid})
            End If
        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub
    Private Sub ShowGalleryPrevMessageLink(ByVal xArg As ExtendsChatArgs, ByVal lastMessageId As String)
        Try
            If IsDisposed OrElse IsWebBrowserDisposed(True) Then Return
            Dim prevlinkid As String = String.Format("gprevmsg_{0}", lastMessageId)
            If Not IsWebBrowserDisposed(True) Then
                webChat.Document.InvokeScript("showgalleryprevmsg", New String() {xArg.Key, prevlinkid})
            End If
        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub
    ''' <summary>
    ''' Application.DoEvents runs even when the browser is disposed. It lets pending window
    ''' messages, such as the repaint of the loader, run before the caller continues on the UI
    ''' thread.
    ''' </summary>
    Private Sub ShowGalleryPrevMessageLoader(ByVal xArg As ExtendsChatArgs, ByVal lastMessageId As String)
        Try
            If IsDisposed Then Return
            Dim prevlinkid As String = String.Format("gprevmsg_{0}", lastMessageId)
            If Not IsWebBrowserDisposed(True) Then
                webChat.Document.InvokeScript("showgalleryprevmsgloader", New String() {xArg.Key, prevlinkid})
            End If
            Application.DoEvents()
        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub
    ''' <summary>
    ''' Counterpart of ShowGalleryPrevMessageLoader; it calls hidegalleryprevmsgloader on the same
    ''' "gprevmsg_" ID and then pumps messages.
    ''' </summary>
    Private Sub HideGalleryPrevMessageLoader(ByVal xArg As ExtendsChatArgs, ByVal lastMessageId As String)
        Try
            If IsDisposed Then Return
            Dim prevlinkid As String = String.Format("gprevmsg_{0}", lastMessageId)
            If Not IsWebBrowserDisposed(True) Then
                webChat.Document.InvokeScript("hidegalleryprevmsgloader", New String() {xArg.Key, prevlinkid})
            End If
            Application.DoEvents()
        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub
    ''' <summary>
    ''' Shows the loader for the "prevmsg_" link before a history query, and pumps messages so it
    ''' becomes visible during the query.
    ''' </summary>
    Private Sub ShowPrevMessageLoader(ByVal xArg As ExtendsChatArgs, ByVal lastMessageId As String)
        Try
            If IsDisposed Then Return
            Dim prevlinkid As String = String.Format("prevmsg_{0}", lastMessageId)
            If Not IsWebBrowserDisposed(True) Then
                webChat.Document.InvokeScript("showprevmsgloader", New String() {xArg.Key, prevlinkid})
            End If
            Application.DoEvents()
        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub


    ''' <summary>
    ''' Hides the loader shown by ShowPrevMessageLoader; LoadSmoothChatLogs calls it once local logs
    ''' arrive, or when the server fallback declines.
    ''' </summary>
    Private Sub HidePrevMessageLoader(ByVal xArg As ExtendsChatArgs, ByVal lastMessageId As String)
        Try
            If IsDisposed Then Return
            Dim prevlinkid As String = String.Format("prevmsg_{0}", lastMessageId)
            If Not IsWebBrowserDisposed(True) Then
                webChat.Document.InvokeScript("hideprevmsgloader", New String() {xArg.Key, prevlinkid})
            End If
            Application.DoEvents()
        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Returns True only after a local page has been shown. It returns False when the server path
    ''' is used or when an exception occurs, because False is the default return value. For an
    ''' initial plugin group chat load with no logs, it returns Nothing, which reads as False.
    ''' </summary>
    Public Function LoadSmoothChatLogs(ByVal xArg As ExtendsChatArgs, ByVal fromDate As DateTime, ByVal lastMessageID As String, Optional ByVal isInitialLoad As Boolean = False, Optional ByVal isFromSearch As Boolean = False) As Boolean
        Dim xCurrentDate As Date
        ' Captured before lastMessageID may be replaced from DefaultMessage, so the first-load and
        ' paging branches below follow what the caller passed.
        Dim isLastMessageIdNotAvailable = String.IsNullOrEmpty(lastMessageID)
        Try
            Try
                ' With local chat logs off, history comes only from the server, and the result is
                ' always False.
                If Not CHATLOG_SAVE Then
                    LoadChatRoomLogsFromServer(xArg, fromDate, lastMessageID)
                    Return False
                Else
                    SetPrevHighlightsLength()
                    ' A year at or before 1900 is treated as an unset date and replaced with the
                    ' current time.
                    If fromDate.Year <= 1900 Then fromDate = Now
                    ' The document and stylesheet are created first if the browser has no document
                    ' yet, so the DOM cast below has something to work on.
                    If webChat.Document Is Nothing Then
                        BrowserControlDocumentWrite()
                        LoadStyleSheet()
                    End If

                    _htmlDocument = TryCast(webChat.Document.DomDocument, IHTMLDocument2)
                    ' Read before ClearPrevData(xArg) is called; the date-header check below uses
                    ' this value.
                    xCurrentDate = xArg.PrevDate
                    ClearPrevData(xArg)

                End If
            Catch ex As Exception
                ' Setup failures are only logged, and loading continues with the query.
                LogData("LoadChatRoomLogs", ex)

            End Try

            ShowPrevMessageLoader(xArg, lastMessageID)
            ' Keys containing "conference." are queried as-is, and other keys through UserID. The
            ' page size is _noOfMessage.
            Dim dbuserlogs = OMLOGDB.GetEarlierChatLog(IIf(xArg.Key.Contains("conference."), xArg.Key, UserID(xArg.Key)), fromDate, lastMessageID, _noOfMessage)

            Dim containsGroupChatSubject = False
            ' A pending plugin group chat subject is put at index 0 as a synthetic log entry. It
            ' is then cleared from xArg so it appears only once. The flag later moves the
            ' first-message index to 1.
            If dbuserlogs IsNot Nothing AndAlso dbuserlogs.Count > 0 AndAlso xArg.IsPluginGroupChat AndAlso Not String.IsNullOrEmpty(xArg.GroupChatSubject) Then
                dbuserlogs.Insert(0, New UserLog With {.IsGroupchatSubject = True, .Message = xArg.GroupChatSubject})
                xArg.GroupChatSubject = Nothing
                containsGroupChatSubject = True
            End If

            ' With no local logs, the default message's ID stands in for a missing lastMessageID
            ' before asking the server. The loader is hidden here only when the server path
            ' returns False; otherwise it stays visible.
            If dbuserlogs Is Nothing OrElse dbuserlogs.Count = 0 Then
                If isInitialLoad AndAlso xArg.IsPluginGroupChat Then
                    Return Nothing
                Else
                    If String.IsNullOrEmpty(lastMessageID) AndAlso xArg.DefaultMessage IsNot Nothing Then
                        lastMessageID = GetMessageID(xArg.DefaultMessage)
                    End If
                    If Not LoadChatRoomLogsFromServer(xArg, fromDate, lastMessageID) Then HidePrevMessageLoader(xArg, lastMessageID)
                    Return False
                End If
            End If
            HidePrevMessageLoader(xArg, lastMessageID)

            Dim firstMessageDate As DateTime
            Dim firstMessageId As String

            If dbuserlogs IsNot Nothing AndAlso dbuserlogs.Count > 0 Then
                ' dtMessageDate comes from the last entry. A header for xCurrentDate is added only
                ' when xCurrentDate is a real date on a different calendar day, for example the
                ' 5th against a last entry on the 4th.
                Dim dtMessageDate As DateTime = ToDateTime(dbuserlogs.Item(dbuserlogs.Count - 1).CreatedTime)
                If xCurrentDate.Year > 1900 AndAlso Date.Compare(xCurrentDate.Date, dtMessageDate.Date) <> 0 Then
                    DisplayDateHeader(xArg.Key, xCurrentDate, True)
                End If
                ' When paging from a message ID, a duplicate header for dtMessageDate is hidden.
                ' On a first load, the body is cleared and a top loading image is inserted
                ' instead.
                If Not isLastMessageIdNotAvailable Then
                    RemoveSameHeader(xArg, dtMessageDate)
                Else
                    ICHAT_TABS.ClearBody(Me, xArg)
                    InsertTopLoadingImage(xArg)
                End If

                InsertHtml(xArg.Key, AppendChatLogs(xArg, dbuserlogs, False, False))

                ' When a subject entry was inserted, it sits at index 0, so the oldest real
                ' message is at index 1.
                If containsGroupChatSubject Then
                    If dbuserlogs.Count > 1 Then
                        firstMessageDate = ToDateTime(dbuserlogs.Item(1).CreatedTime)
                        firstMessageId = dbuserlogs.Item(1).MessageID
                    End If
                Else
                    firstMessageDate = ToDateTime(dbuserlogs.Item(0).CreatedTime)
                    firstMessageId = dbuserlogs.Item(0).MessageID
                End If

                If dbuserlogs.Count >= _noOfMessage Then
                End If
            Else
                If isLastMessageIdNotAvailable Then

                    If xArg.DefaultMessage Is Nothing Then
                        Return False
                    Else
                        If xArg.DefaultMessage.HasAttribute("dt") Then
                            firstMessageDate = StringHelper.UTCFormatDate(xArg.DefaultMessage.GetAttribute("dt")).ToLocalTime
                            firstMessageId = xArg.DefaultMessage.Id
                            DisplayShowPreviousMessageLink(xArg, 0, firstMessageId)
                        End If
                        Return False
                    End If
                Else
                    firstMessageDate = fromDate
                    firstMessageId = lastMessageID
                End If
            End If
            ' The new link is keyed by the oldest shown message, so the next click pages further
            ' back from it.
            DisplayShowPreviousMessageLink(xArg, 0, firstMessageId)

            ' A first load scrolls to the bottom and hides the header when the first entry's date
            ' is today. Paging instead keeps the view at the previously oldest message, unless the
            ' call came from a search.
            If isLastMessageIdNotAvailable Then
                ScrollToBottom(xArg, False)
                Dim dt As DateTime = ToDateTime(dbuserlogs.Item(0).CreatedTime)
                If DateDiff(DateInterval.Day, dt.Date, Now.Date) = 0 Then
                    RemoveSameHeader(xArg, dt)
                End If
            Else
                If Not isFromSearch Then
                    ScrollMessage(xArg, lastMessageID)
                    ScrollForSmoothLoad(xArg)
                End If
            End If
            ' These two values are the paging cursor that LoadChatRoomHistoryLogs reads next time.
            xArg.HistoryFromDate = firstMessageDate
            xArg.HistoryFirstMessageID = firstMessageId
            Return True
        Catch ex As Exception
            LogData("LoadSmoothChatLogs", ex)

        End Try
    End Function
    ''' <summary>
    ''' Reads xArg.ScrollTop after SetScrollTopToXrg and sets the tab's scroll 65 pixels less; for
    ''' example, 400 becomes 335.
    ''' </summary>
    Private Sub ScrollForSmoothLoad(xArg As ExtendsChatArgs)
        Try
            SetScrollTopToXrg(xArg)
            BrowserHelper.SetTabScrollTop(Me, xArg.Key, xArg.ScrollTop - 65)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Continues paging from the cursor stored by the last successful LoadSmoothChatLogs.
    ''' </summary>
    Public Function LoadChatRoomHistoryLogs(ByVal xArg As ExtendsChatArgs, Optional ByVal isInitialLoad As Boolean = False) As Boolean
        Return LoadChatRoomLogs(xArg, xArg.HistoryFromDate, xArg.HistoryFirstMessageID, isInitialLoad)
    End Function

    ''' <summary>
    ''' Passes isFromSearch as False, so the view is always scrolled to lastMessageID after paging.
    ''' </summary>
    Public Function LoadChatRoomLogs(ByVal xArg As ExtendsChatArgs, ByVal fromDate As DateTime, ByVal lastMessageID As String, Optional ByVal isInitialLoad As Boolean = False) As Boolean
        Return LoadSmoothChatLogs(xArg, fromDate, lastMessageID, isInitialLoad)
    End Function
    ''' <summary>
    ''' Message elements have IDs of the form "c_" plus the message ID. If none is found, the view
    ''' scrolls to the top. Nothing happens during a text search.
    ''' </summary>
    Public Sub ScrollMessage(ByVal xArg As ExtendsChatArgs, ByVal lastID As String)
        Try

            If _isTextSearch Then Return
            Dim messageId As String = lastID
            If Not IsWebBrowserDisposed(True) Then
                Dim element As HtmlElement = webChat.Document.GetElementById(String.Format("c_{0}", messageId))
                If element IsNot Nothing Then
                    ScrollToElement(xArg, element, 0)
                Else
                    ScrollToTop(xArg)
                End If
            End If
        Catch ex As Exception
            LogData("ScrollMessage", ex)

        End Try
    End Sub
    ''' <summary>
    ''' Unlike ScrollMessage, there is no text-search guard, and the scroll itself is done by the
    ''' gallery scripts on the "gallery_" plus key container.
    ''' </summary>
    Public Sub GalleryScrollMessage(ByVal xArg As ExtendsChatArgs, ByVal lastID As String)
        Try

            Dim messageId As String = lastID
            If Not IsWebBrowserDisposed(True) Then

                Dim element As HtmlElement = webChat.Document.GetElementById(String.Format("c_{0}", messageId))
                If element IsNot Nothing Then
                    ' The element lookup only chooses between the two gallery scripts.
                    webChat.Document.InvokeScript("galleryscrolltoelement", New String() {"gallery_" & xArg.Key, xArg.Key})
                Else
                    webChat.Document.InvokeScript("galleryscrolltotop", New String() {"gallery_" & xArg.Key})
                End If
            End If
        Catch ex As Exception
            LogData("ScrollMessage", ex)

        End Try
    End Sub

    ''' <summary>
    ''' Takes the first "dashedline" element in the body as the latest date header. The first line
    ''' of its text is "today", "yesterday" or a day number, and the second line is a month
    ''' abbreviation. It hides that header when its day and invariant three-letter month equal dt's
    ''' day and month.
    ''' </summary>
    Private Sub RemoveSameHeader(ByVal xArg As ExtendsChatArgs, ByVal dt As DateTime)
        Try
            Dim bodyEle As HtmlElement
            Dim lastdate As HtmlElement
            bodyEle = ICHAT_TABS.GetDocumentBody(Me, xArg)
            If bodyEle Is Nothing Then Exit Sub
            lastdate = ElementByClass(bodyEle, "dashedline")
            If lastdate IsNot Nothing Then
                Dim arr() As String
                arr = lastdate.InnerText.Trim.Split(vbNewLine)
                Dim day As Int16
                Dim month As String
                Select Case arr(0).Trim.ToLower
                    Case "today"
                        day = Now.Day
                        month = (Now.ToString("MMM", CultureInfo.InvariantCulture))
                    ' "Yesterday" maps to the day and month of today minus one day, so at a month
                    ' boundary the month changes too.
                    Case "yesterday"
                        day = DateAdd(DateInterval.Day, -1, Now.Date).Day
                        month = (DateAdd(DateInterval.Day, -1, Now.Date).ToString("MMM", CultureInfo.InvariantCulture))
                    Case Else
                        ' Text that does not parse leaves day at 0, and a missing second line
                        ' leaves month unset, so neither case can match dt and nothing is hidden.
                        Int16.TryParse(arr(0), day)
                        If arr.Length > 1 Then
                            month = arr(1).Trim
                        End If
                End Select
                With dt
                    Dim day1 As Int16 = .Day
                    Dim month1 As String = .ToString("MMM", CultureInfo.InvariantCulture)
                    If day = day1 AndAlso month = month1 Then
                        lastdate.Style = "display:none;"
                    End If
                End With
            End If
        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub
    ''' <summary>
    ''' Returns False when server logs are off or an exception occurs. One-to-one chats are loaded
    ''' through LoadUserLogsFromServer and return True. Chat rooms and plugin group chats send a
    ''' request of _noOfMessage messages and return True.
    ''' </summary>
    Public Function LoadChatRoomLogsFromServer(ByVal xArg As ExtendsChatArgs, ByVal fromDate As DateTime, ByVal lastMessageID As String) As Boolean
        Try
            If Not SAVE_LOG_ON_SERVER Then Return False
            If Not xArg.IsChatRoom AndAlso Not xArg.IsPluginGroupChat Then
                LoadUserLogsFromServer(fromDate, lastMessageID)
                Return True
            End If
            If fromDate.Year = 1900 Then
                fromDate = Now
            End If
            ' Chat rooms send "key|id" (key K and ID M give "K|M"), while plugin group chats send
            ' the message ID alone.
            Dim lastId As String = If(xArg.IsChatRoom, String.Format("{0}|{1}", xArg.Key, lastMessageID), lastMessageID)

            ChatRoom.RequestChatroomMessage(xArg, lastId, fromDate, _noOfMessage)
            Return True
        Catch ex As Exception
            LogData("LoadChatRoomLogsFromServer", ex)

        End Try
    End Function

    ''' <summary>
    ''' Walks every descendant of ele in order and returns the first one whose className equals the
    ''' given value exactly. It returns Nothing when none matches or an exception is logged.
    ''' </summary>
    Private Shared Function ElementByClass(ByVal ele As HtmlElement, ByVal className As String) As HtmlElement
        Try
            For Each element As HtmlElement In ele.All
                If element.GetAttribute("className") = className Then
                    Return element
                End If
            Next
        Catch ex As Exception
            LogData(ex)

        End Try
    End Function

    ''' <summary>
    ''' Only a target that GetWebLinkTarget accepts is started; otherwise the click does nothing.
    ''' </summary>
    Private Sub ClickLinkInWebChat(ByVal linkk As String)
        Try
            Dim target As String = GetWebLinkTarget(linkk)
            If target Is Nothing Then Return
            Process.Start(target)
        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub

    Private Shared Function GetWebLinkTarget(ByVal linkk As String) As String
        If String.IsNullOrWhiteSpace(linkk) Then Return Nothing
        Dim text As String = linkk.Trim()
        Dim uri As Uri = Nothing
        If Not Uri.TryCreate(text, UriKind.Absolute, uri) OrElse uri.IsFile OrElse uri.IsUnc Then
            If text.IndexOf(":"c) >= 0 OrElse text.StartsWith("\") OrElse text.StartsWith("/") Then Return Nothing
            text = "http://" & text
            If Not Uri.TryCreate(text, UriKind.Absolute, uri) Then Return Nothing
        End If
        ' Any other scheme returns Nothing, for example a javascript: link.
        Select Case uri.Scheme
            Case Uri.UriSchemeHttp, Uri.UriSchemeHttps, Uri.UriSchemeFtp, Uri.UriSchemeMailto
                Return uri.AbsoluteUri
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' While the chat shows its inactive background in the default view, a click makes this tab
    ''' active and whitens the background. Otherwise, a click less than 600 ms after a double-click
    ''' at the same client point selects the whole element's text. _isDoubleClicked is reset on
    ''' every click in that branch.
    ''' </summary>
    Private Function WebChat_mouseclick(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Try
            If Not IsWebBrowserDisposed(True) AndAlso webChat.Document.BackColor = _chatBackColor AndAlso DEFAULTVIEW Then

                ICHAT_TABS.ChangeActiveTab(_sendKey.BareJid.ToString, False, False)

                ChangeBackgroundforChat(Color.White)

            Else
                If _isDoubleClicked Then

                    Dim timeDiff As TimeSpan = Now - _doubleClickTime
                    ' The whole element's text is selected only when this click comes less than
                    ' 600 ms after the double-click at the exact same client point.
                    If timeDiff.TotalMilliseconds < 600 AndAlso _mousePosition.Equals(New Point(pEvtObj.clientX, pEvtObj.clientY)) Then SelectElemntText(pEvtObj)

                End If
                _isDoubleClicked = False

            End If
        Catch ex As Exception
            LogData(ex)

        End Try

    End Function

    ''' <summary>
    ''' Records the time and point for WebChat_mouseclick, then expands the current selection to a
    ''' word and selects it. When nothing is selected, the range is first moved to the clicked
    ''' point. Errors are swallowed.
    ''' </summary>
    Private Function WebChat_mousedoubleclick(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Try
            _isDoubleClicked = True
            _doubleClickTime = Now
            _mousePosition = New Point(pEvtObj.clientX, pEvtObj.clientY)
            Dim txtr As IHTMLTxtRange = DirectCast(((DirectCast(webChat.Document.DomDocument, IHTMLDocument2)).selection).createRange(), IHTMLTxtRange)
            If txtr.text Is Nothing Then
                txtr.moveToPoint(pEvtObj.clientX, pEvtObj.clientY)
            End If
            txtr.expand("word")
            txtr.select()
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' The event's source element is passed to the private overload, which selects exactly that
    ''' element's text.
    ''' </summary>
    Public Sub SelectElemntText(ByVal pEvtObj As IHTMLEventObj)
        Try
            Dim ele As IHTMLElement = pEvtObj.srcElement
            If ele Is Nothing Then Exit Sub
            SelectElemntText(ele)
        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub
    Private Sub SelectElemntText(ByVal element As IHTMLElement)
        Try
            Dim range As IHTMLTxtRange = DirectCast(((DirectCast(webChat.Document.DomDocument, IHTMLDocument2)).selection).createRange(), IHTMLTxtRange)
            range.moveToElementText(element)
            range.select()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Switches the star menu item between "Unstar" with a cross icon and "Star" with a star icon,
    ''' depending on whether the message is already starred.
    ''' </summary>
    Public Sub CheckFavoriteMessage(messageID As String)
        Try
            If StarredMessagesHelper.CheckMessageExists(messageID) Then
                mnustarredmsg.Text = ChangeLanguageForText("Unstar this Message")
                mnustarredmsg.Image = My.Resources.grey_cross
            Else
                mnustarredmsg.Text = ChangeLanguageForText("Star this Message")
                mnustarredmsg.Image = My.Resources.stary
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
