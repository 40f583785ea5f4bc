' Handles message actions, transient status displays and chat-tab switching for the chat window:
' starring or unstarring a message, turning a message into a task, a search status label that
' hides itself about five seconds after it appears, the inactive-chat auto-close timer, and
' activating a tab. Most methods begin from GetExtendsArg, which resolves the current tab's
' ExtendsChatArgs from _sendKey. ActiveChatTab must read the previous key before SetSendKey
' replaces _sendKey. It then either takes a plugin path and returns early, or restores the chat
' view, voice and remote-desktop popups, and auto-close tracking. The search timer fires on a
' worker thread and marshals back to the UI thread through BeginInvoke.
Imports System.Drawing.Drawing2D
Imports System.Text
Imports System.Threading
Imports System.Web
Imports Newtonsoft.Json
Imports NHunspell
Imports NHunspellExtender
Imports OM.Chat
Imports OM.Chat.Obj
Imports OM.Chat.Obj.ChatAppendType
Imports OM.Common
Imports OM.Common.Const
Imports OM.Common.Func
Imports OM.Common.Template
Imports OM.DragDrop
Imports OM.File
Imports OM.JsonLibrary
Imports OM.JsonLibrary.JsonDoc
Imports OM.OMDB
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Plugin
Imports OM.RD
Imports OM.Snip
Imports TortaTro.ChatCommand
Imports TortaTro.Commands

Partial Public Class ChatMaster
    Inherits Details

    ''' <summary>
    ''' Reads the status from the class name of the first img inside the element with id "b_" plus
    ''' the message id. The values read, lock and edit map to their "-delivered" forms, and any
    ''' other value passes through unchanged. For example, class "Lock" is lowercased to "lock" and
    ''' returns "lock-delivered". The result is empty when the element is missing, when the class
    ''' contains "delete", or when any step throws. orgClassName receives the lowercased raw class
    ''' only when it is not a deleted one.
    ''' </summary>
    Public Function GetMessageStatusClass(messageID As String, Optional ByRef orgClassName As String = "") As String
        Dim statusClass As String = String.Empty
        Try
            Dim element As HtmlElement = webChat.Document.GetElementById(String.Format("b_" & messageID))
            If element Is Nothing Then Return statusClass
            ' If the element has no img child, the index throws, the exception is logged, and the
            ' empty status is returned.
            Dim className As String = element.GetElementsByTagName("img")(0).GetAttribute("className").ToLower()
            If className.Contains("delete") Then Return statusClass
            orgClassName = className
            Select Case className
                Case "read"
                    statusClass = "delivered"
                Case "lock"
                    statusClass = "lock-delivered"
                Case "edit"
                    statusClass = "edit-delivered"
                Case Else
                    statusClass = className
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
        Return statusClass
    End Function

    ''' <summary>
    ''' Passing deleteOnly as True means a message that is not starred stays unstarred instead of
    ''' being added.
    ''' </summary>
    Public Sub RemoveStarredMessage(messageID As String)
        Try
            ToggleStarredMessage(messageID, , , True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Decides between removing and adding from whether the message id is already stored, then
    ''' updates the context-menu caption and icon to offer the opposite action. The table and
    ''' display name matter only when adding.
    ''' </summary>
    Private Sub ToggleStarredMessage(messageID As String, Optional tableName As String = "", Optional displayName As String = "", Optional deleteOnly As Boolean = False)
        Try
            Dim xArg = GetExtendsArg()
            Dim userId As Long
            Dim key As String

            ' Only one identifier is filled in. One-to-one chats pass the peer's user id with key
            ' left as Nothing. Group chats pass the key with userId left at 0.
            If xArg.MessageType <> MessageType.groupchat Then
                userId = xArg.ToUser.UserId
            Else
                key = xArg.Key
            End If

            Dim messageExists = StarredMessagesHelper.CheckMessageExists(messageID)
            If messageExists Then
                StarredMessagesHelper.DeleteMessage(userId, key, messageID, False, Nothing)
                mnustarredmsg.Text = ChangeLanguageForText("Star this Message")
                mnustarredmsg.Image = My.Resources.stary
            Else
                If Not deleteOnly Then
                    StarredMessagesHelper.AddMessage(tableName, userId, key, messageID, displayName, False, Nothing)
                    mnustarredmsg.Text = ChangeLanguageForText("Unstar this Message")
                    mnustarredmsg.Image = My.Resources.grey_cross
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The log table name is derived from the message date, so a new star record points at the
    ''' table holding that day's log.
    ''' </summary>
    Private Sub mnustarredmsg_Click(sender As Object, e As EventArgs) Handles mnustarredmsg.Click
        Try
            Dim selectMsg As SelectMessageArg = GetSelectMessageDetails()
            If Not selectMsg.IsValid Then Exit Sub
            Dim tableName As String = OMLOGDB.CTableName(ToDateTime(selectMsg.MessageDate))
            ToggleStarredMessage(selectMsg.OrgMessageID, tableName, selectMsg.DisplayName, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a task from the selected message. Both jids default to our own, which is what chat
    ''' rooms and group chats use. In a one-to-one chat they are set by authorship: our own message
    ''' gives user as us and selfjid as the peer, and the peer's message gives the reverse. The
    ''' content is normalised with FullReplaceMessage before being passed on.
    ''' </summary>
    Private Sub mnuCreateAsTask_Click(sender As Object, e As EventArgs) Handles mnuCreateAsTask.Click
        Try
            Dim selectMsg = GetSelectMessageDetails()
            If Not selectMsg.IsValid Then Exit Sub
            Dim xArg = GetExtendsArg()
            Dim user As Jid = ExClient.Client().MyJid
            Dim selfjid As Jid = ExClient.Client().MyJid
            Dim roomKey = String.Empty
            ' Only chat rooms supply a room key; group chats leave it empty and keep both jids as
            ' our own.
            If xArg.IsChatRoom Then
                roomKey = xArg.Key
            ElseIf Not xArg.IsGroupChat Then
                If selectMsg.DisplayName = ExClient.Client().Displayname Then
                    user = ExClient.Client.MyJid
                    selfjid = xArg.SendKey
                Else
                    user = xArg.SendKey
                    selfjid = ExClient.Client.MyJid
                End If
            End If
            selectMsg.Content = StringHelper.FullReplaceMessage(selectMsg.Content)
            Actions.CreateMessageAsTask(user, selfjid, selectMsg.Content, roomKey, xArg.Key, xArg.IsChatRoom)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the log viewer in non-today mode and restores it if minimised. It then loads the log
    ''' for the current key, filtered by the text in txtSearchLog. The third argument is True for
    ''' rooms and group chats.
    ''' </summary>
    Private Sub lblStarredMsg_Click(sender As Object, e As EventArgs) Handles lblStarredMsg.Click
        Try
            frmViewLog.ChangeIsTodayLogLoad(False)
            frmViewLog.Show()

            If frmViewLog.WindowState = FormWindowState.Minimized Then
                frmViewLog.WindowState = FormWindowState.Normal
            End If
            Dim xArg = GetExtendsArg()

            frmViewLog.ShowLogforUserChat(xArg.Key, txtSearchLog.Text, xArg.IsChatRoom OrElse xArg.IsGroupChat, True)
            frmViewLog.BringToFront()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Search Status Timer"
    ''' <summary>
    ''' Does nothing while a timer already exists, so calling it again while the label is shown does
    ''' not extend the five-second window. The label is shown before the timer starts.
    ''' </summary>
    Private Sub StartSearchStatusTimer()
        Try
            If Not _notificationTimer Is Nothing Then Exit Sub
            ToggleSearchStatus(True)
            _notificationTimer = New Timers.Timer
            _notificationTimer.Enabled = True
            _notificationTimer.Interval = 5000
            AddHandler _notificationTimer.Elapsed, AddressOf ThreadSearchStatusTimerElapsed
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Detaches the handler and clears the field so the next StartSearchStatusTimer builds a fresh
    ''' timer.
    ''' </summary>
    Private Sub StopSearchStatusTimer()
        Try
            If _notificationTimer Is Nothing Then Exit Sub
            _notificationTimer.Stop()
            _notificationTimer.Enabled = False
            RemoveHandler _notificationTimer.Elapsed, AddressOf ThreadSearchStatusTimerElapsed
            _notificationTimer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A System.Timers.Timer without a synchronizing object raises Elapsed on a thread-pool thread,
    ''' so UI work is posted to the form's thread. The disposed check avoids posting to a closed
    ''' form.
    ''' </summary>
    Private Sub ThreadSearchStatusTimerElapsed()
        Try
            If Me.IsDisposed Then Exit Sub
            Me.BeginInvoke(New MethodInvoker(AddressOf SearchStatusTimerElapsed))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread and works as a one-shot: it stops and discards the timer, then hides
    ''' the label.
    ''' </summary>
    Private Sub SearchStatusTimerElapsed()
        Try
            StopSearchStatusTimer()
            ToggleSearchStatus(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Pins the label to the bottom-right of the chat area. For example, a 600-wide tool panel, a
    ''' 400-high browser and a 120×20 label give the location (480, 380). Hidden labels are left
    ''' where they are.
    ''' </summary>
    Private Sub SetSearchStatusLocation()
        Try
            If Not lblSearchStatus.Visible Then Exit Sub
            lblSearchStatus.BringToFront()
            lblSearchStatus.Location = New Point(pnlChatTool.Width - lblSearchStatus.Width, webChat.Height - lblSearchStatus.Height)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only when the visibility actually changes; showing the label also repositions it.
    ''' </summary>
    Private Sub ToggleSearchStatus(val As Boolean)
        Try
            If lblSearchStatus.Visible = val Then Exit Sub
            lblSearchStatus.Visible = val
            SetSearchStatusLocation()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Owner-draws the label as a rounded rectangle with radius 10, filled in light grey at alpha
    ''' 75. The text is drawn in mid grey, offset 6 px right and 1 px down, and left-aligned.
    ''' </summary>
    Private Sub lblSearchStatus_Paint(sender As Object, e As PaintEventArgs) Handles lblSearchStatus.Paint
        Try
            lblSearchStatus.BackColor = Color.Transparent
            lblSearchStatus.ForeColor = BACKGROUND_COLOR
            Dim rect As RectangleF = New RectangleF(6, 1, lblSearchStatus.Width, lblSearchStatus.Height)
            Using brush As SolidBrush = New SolidBrush(Color.FromArgb(75, 215, 215, 215)),
                  sBrush As SolidBrush = New SolidBrush(Color.FromArgb(255, 170, 170, 170)),
                  format As New StringFormat,
                  smallerFont As New Font(lblSearchStatus.Font.Name, lblSearchStatus.Font.Size, FontStyle.Regular)
                format.Alignment = StringAlignment.Near
                Using myPen As New Pen(Color.LightYellow, 1)
                    GraphicsHelper.FillRoundedRectangle(e.Graphics, New Rectangle(lblSearchStatus.ClientRectangle.X, lblSearchStatus.ClientRectangle.Y, lblSearchStatus.Width, lblSearchStatus.ClientRectangle.Height), brush, 10)
                    e.Graphics.DrawString(lblSearchStatus.Text, lblSearchStatus.Font, sBrush, rect, format)
                End Using
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the status label anchored to the bottom-right corner after the chat area is resized.
    ''' </summary>
    Private Sub SplitterEX1_SplitterMoved(sender As Object, e As SplitterEventArgs) Handles SplitterEX1.SplitterMoved
        SetSearchStatusLocation()
    End Sub

#End Region

#Region "AutoClose Timer"

    ''' <summary>
    ''' Registers the chat key with AutoCloseChatHelper every time. The tick timer is enabled only
    ''' when CLOSE_INACTIVE_CHAT is set. Null arguments are ignored.
    ''' </summary>
    Public Sub StartAutoCloseTimer(xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Exit Sub
            AutoCloseChatHelper.AddChat(xArg.Key)
            If CLOSE_INACTIVE_CHAT Then
                TmrChatclose.Enabled = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns immediately if the timer is already off. Otherwise it clears every tracked chat, not
    ''' only this one, disables the timer, and resets the given chat's close interval when one is
    ''' passed.
    ''' </summary>
    Public Sub StopAutoCloseTimer(xArg As ExtendsChatArgs)
        Try
            If Not TmrChatclose.Enabled Then Exit Sub
            AutoCloseChatHelper.ClearAll()
            TmrChatclose.Enabled = False
            If xArg Is Nothing Then Exit Sub
            xArg.ChatCloseInterval = 0
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The tick hands the current tab's arguments to ICHAT_TABS, which performs the inactivity
    ''' check.
    ''' </summary>
    Private Sub TmrChatclose_Tick(sender As Object, e As EventArgs) Handles TmrChatclose.Tick
        Dim xArg = GetExtendsArg()
        ICHAT_TABS.AutoCloseTimerElapsed(Me, xArg)
    End Sub
#End Region

    Public Sub SetUserActiveDevice()
        Try

            Dim xArg = GetExtendsArg()
            If xArg.IsChatRoom Then
            ElseIf xArg.IsGroupChat Then
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the browser control is disposed, and by default also clears the form. If
    ''' the check throws, the function falls through and returns the default False.
    ''' </summary>
    Public Function IsWebBrowserDisposed(Optional closeForm As Boolean = True) As Boolean
        Try
            If webChat.IsDisposed Then
                If closeForm Then
                    ClearForm()
                End If
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#Region "Download Auto Forward Files"
    ''' <summary>
    ''' Passes the pending forward-file list to the page's autodownloadfile script only when
    ''' SAVE_FILE_ON_SERVER is set. The list is cleared in both cases, so each pending list is
    ''' handled at most once.
    ''' </summary>
    Private Sub DownloadForwardAutoFiles()
        Try
            Dim xArg = GetExtendsArg()
            If xArg Is Nothing OrElse String.IsNullOrEmpty(xArg.AutoDownloadForwardFiles) Then Exit Sub
            If SAVE_FILE_ON_SERVER Then
                webChat.Document.InvokeScript("autodownloadfile", New String() {xArg.AutoDownloadForwardFiles})
            End If
            xArg.AutoDownloadForwardFiles = String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Picks a closed or open lock icon according to IsSeal and embeds it as an inline image. The
    ''' image is prefixed to the localised on or off text, and the result is raised as a
    ''' notification event.
    ''' </summary>
    Public Sub OTRNotification(xArg As ExtendsChatArgs)
        Try
            Dim msg As String
            Dim imgLock As String
            Dim imgAlt As String

            If xArg.IsSeal Then
                imgLock = EmbedImageToSourcePath(My.Resources.lock_20, "lock_20.png")
                msg = ChangeLanguageForText("Off-the-Record mode is ON")
            Else
                imgLock = EmbedImageToSourcePath(My.Resources.lock_open_20, "lock_open_20_new.png")
                msg = ChangeLanguageForText("Off-the-Record mode is OFF")
            End If

            imgAlt = EmbedImageToHtmlImage(imgLock, "", "", "", 0, 0)
            msg = imgAlt & msg
            RaiseNotificationMessage(xArg, msg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RaiseNotificationMessage(xArg As ExtendsChatArgs, message As String)
        RaiseEvent NotificationMessage(xArg, message)
    End Sub

    ''' <summary>
    ''' Ensures today's date header exists, wraps the message in the alert-status markup, appends it
    ''' to the chat for that key, and scrolls to the bottom. A disposed browser is skipped.
    ''' </summary>
    Private Sub OnNotificationMessage(xArg As ExtendsChatArgs, message As String)
        Try
            If webChat.IsDisposed Then Exit Sub
            DisplayDateHeader(xArg.Key, Now(), False)
            Dim htmlString As New StringBuilder
            htmlString.AppendFormat("<div class='msg_alertstatus_main'><div class='radius_box'><span class='msg_alertstatus'>{0}</span></div></div><br />", message)
            AppendHtml(xArg.Key, htmlString.ToString, "")
            ScrollToBottom(xArg, False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the tab by the bare jid first, then by the user part. The result is Nothing before
    ''' any send key is set, or when neither lookup matches.
    ''' </summary>
    Public Function GetExtendsArg() As ExtendsChatArgs
        If _sendKey IsNot Nothing Then
            Dim xArg = ICHAT_TABS.GetExtendsArg(Me, _sendKey.Bare)
            If xArg Is Nothing Then xArg = ICHAT_TABS.GetExtendsArg(Me, _sendKey.User)
            Return xArg
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Saves the unsent text of the tab being left so it can be restored later. The watermark
    ''' placeholder is stored as empty text, not as real input.
    ''' </summary>
    Private Sub BackupPrevChatValues(prevKey As String)
        Try
            If String.IsNullOrEmpty(prevKey) Then Exit Sub
            Dim xArg = ICHAT_TABS.GetExtendsArg(prevKey)
            If xArg Is Nothing Then Exit Sub
            xArg.SendBox = txtSend.Text
            If xArg.SendBox = _waterMarkText Then xArg.SendBox = String.Empty
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears all history items, then checks the matching pair across the two menus. An unlisted
    ''' history type leaves every item unchecked.
    ''' </summary>
    Public Sub SelectChatHistoryContextMenu(xArg As ExtendsChatArgs)
        Try
            UnCheckHistoryMenu()
            Select Case xArg.ChatHistoryType
                Case ChatHistoryType.Today
                    mnuToday.Checked = True
                    mnuToday1.Checked = True
                Case ChatHistoryType.FromYesterday
                    mnuYesterday.Checked = True
                    mnuYesterday1.Checked = True
                Case ChatHistoryType.Last3Days
                    mnuLast3Days.Checked = True
                    mnuLast3Days1.Checked = True
                Case ChatHistoryType.Last7Days
                    mnuLast7Days.Checked = True
                    mnuLast7Days1.Checked = True
                Case ChatHistoryType.Last1Month
                    mnuLast1Month.Checked = True
                    mnuLast1Month1.Checked = True
                Case ChatHistoryType.Last3Months
                    mnuLast3Months.Checked = True
                    mnuLast3Months1.Checked = True
                Case ChatHistoryType.All
                    mnuAllLog.Checked = True
                    mnuAllHistory.Checked = True
            End Select

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Restores per-tab view state only in the default view. A ScrollTop of 0 means stay at the
    ''' bottom and a positive value restores the saved offset. The blinking arrow and the reply
    ''' arrow follow the tab's saved flags.
    ''' </summary>
    Private Sub AssignChatValues(xArg As ExtendsChatArgs)
        Try
            SelectChatHistoryContextMenu(xArg)
            AssignChatToolValues(xArg)
            CloseSearchPanel()
            If DEFAULTVIEW Then
                If xArg.ScrollTop = 0 Then
                    ScrollToBottom(xArg, False)
                ElseIf xArg.ScrollTop > 0 Then
                    BrowserHelper.SetTabScrollTop(Me, xArg.Key, xArg.ScrollTop)
                End If

                If xArg.IsBlinkingArrow Then
                    StartBlinkingArrow(xArg)
                Else
                    StopBlinkingArrow(xArg, False)
                End If
                If xArg.IsReplyMsgArrow Then
                    picReplyMsgArrow.Visible = True
                Else
                    picReplyMsgArrow.Visible = False
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AssignChatToolValues(xArg As ExtendsChatArgs)
        Try
            ChangeSealImage(xArg)
            SetAcknowledgementMessage(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ignores arguments for tabs other than the current one. The current tab gets a green or a
    ''' plain lock at 70% opacity according to its seal state.
    ''' </summary>
    Public Sub ChangeSealImage(xArg As ExtendsChatArgs)
        Try
            If Not xArg.Key = _sendKey.Bare() Then Exit Sub
            If Not xArg.IsSeal Then
                picSeal.Image = ChangeOpacity(My.Resources.locksettings, 0.7F)
            Else
                picSeal.Image = ChangeOpacity(My.Resources.lockgreen, 0.7F)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the form's send key and the shared CHAT_KEY in step; CHAT_KEY always holds the bare
    ''' form of the jid.
    ''' </summary>
    Public Sub SetSendKey(jKey As Jid)
        Try
            _sendKey = jKey
            CHAT_KEY = jKey.Bare
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When a voice call is active and this tab owns it, the call's popup is deactivated. When it
    ''' belongs to another tab, a popup is activated for that tab instead. That popup is the
    ''' remote-desktop one if remote desktop runs on the same tab as sender or on a different tab,
    ''' and the voice one otherwise. Separately, a remote-desktop session on another tab where we
    ''' are sender gets its popup shown in the default view.
    ''' </summary>
    Private Sub ChangeVoicePopup(xArg As ExtendsChatArgs)
        Try
            If VOICECALL Then
                If VOICECALL_KEY.Equals(xArg.Key) Then
                    If xArg IsNot Nothing AndAlso xArg.RDVC IsNot Nothing AndAlso xArg.RDVC.Voicechat AndAlso xArg.VoiceChatTag.Equals("G") Then
                        xArg.RDVC.DeActivatePopup()
                    End If
                Else
                    Dim xArg1 = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
                    If xArg1 IsNot Nothing AndAlso xArg1.RDVC IsNot Nothing AndAlso xArg1.RDVC.Voicechat AndAlso xArg1.VoiceChatTag.Equals("G") Then
                        If REMOTEDESK AndAlso VOICECALL_KEY.Equals(REMOTEDESK_KEY) AndAlso xArg1.RD.Senderr Then
                            xArg1.RDVC.ActivatePopup(xArg1.MuteChatTag, False, True, REMOTEDESK, "")
                        ElseIf REMOTEDESK AndAlso Not VOICECALL_KEY.Equals(REMOTEDESK_KEY) Then
                            Dim xArg2 = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                            If xArg2 IsNot Nothing Then xArg2.RD.ActivatePopup(xArg2.MuteChatTag, False, True, REMOTEDESK, "")
                        Else
                            xArg1.RDVC.ActivatePopup(xArg1.MuteChatTag, False, True, False, "")
                        End If
                    End If
                End If
            End If
            If _defaultView AndAlso REMOTEDESK AndAlso Not xArg.Key.Equals(REMOTEDESK_KEY) Then
                Dim xArg3 = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                If xArg3 IsNot Nothing AndAlso xArg3.RD IsNot Nothing AndAlso xArg3.RD.RemoteDesktop AndAlso xArg3.RD.Senderr AndAlso xArg3.remotedesktopTag.Equals("G") Then
                    xArg3.RD.ActivatePopup(xArg3.MuteChatTag, False, VOICECALL, True, "")
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The previous key must be read before SetSendKey overwrites _sendKey, because the plugin
    ''' deactivation, send-box backup, icon changes and auto-close tracking all depend on it. Plugin
    ''' tabs take a shorter path and return early.
    ''' </summary>
    Public Sub ActiveChatTab(xArg As ExtendsChatArgs)
        Try
            If xArg Is Nothing Then Exit Sub
            ClearAutoSwitchNewTabKey()
            Dim prevKey As String = String.Empty
            Dim pXargs As ExtendsChatArgs
            prevKey = _sendKey.Bare()

            SetSendKey(xArg.SendKey)
            StartRefreshWebbrowserTimer(xArg.Key)

            Dim pKey = Modcommon.PluginKey(prevKey)
            If Not String.IsNullOrEmpty(pKey) AndAlso Not xArg.Key.Equals(pKey) Then
                RaisePluginDeactivateEvent(pKey)
            End If

            If xArg.IsPlugin Then
                ShowPlugin(xArg, False)

                If RECENT_TAB_SELECTED Then
                    ' Drops the first character of the tab key to get the user-list key. For
                    ' example, a key of "Xnews" becomes "news", and for the Announcement plugin it
                    ' becomes "news/Announce".
                    Dim recentTabKey = xArg.Key.Substring(1)

                    If xArg.PluginName = "Announcement" Then recentTabKey += "/Announce"

                    frmUsers.ChangeUserSelection(recentTabKey, False)
                End If

                BackupPrevChatValues(prevKey)
                ' Among plugins, only OutputDesk takes part in auto-close. Any other plugin stops
                ' the timer, which also clears every tracked chat.
                If CLOSE_INACTIVE_CHAT AndAlso xArg.PluginName = "OutputDesk" Then
                    xArg.ChatCloseInterval = 0
                    AutoCloseChatHelper.RemoveChat(xArg.Key)
                    If Not String.IsNullOrEmpty(prevKey) AndAlso Not xArg.Key.Equals(prevKey) Then
                        pXargs = ICHAT_TABS.GetExtendsArg(prevKey)
                        ' Falls back to the browser collection through the plugin form of the key
                        ' when the tab lookup finds nothing.
                        If pXargs Is Nothing Then pXargs = BrowserChatCollection.GetExtendsChatArg(Modcommon.PluginKey(prevKey))
                        StartAutoCloseTimer(pXargs)
                    End If
                Else
                    StopAutoCloseTimer(xArg)
                End If
                Exit Sub
            End If

            ShowPluginContainer(False)
            HideChatStatus(False)

            ChangeRDIcons(xArg, prevKey, False)
            AssignChatValues(xArg)

            ICHAT_TABS.GroupChatDisableSend(Me, xArg)
            frmUsers.ChangeUserSelection(xArg.Key, False)
            DisableSend(xArg)
            ChangeVoicePopup(xArg)

            ' Moves focus to the send box only while the main window is active, so a background
            ' tab switch does not steal focus.
            If WinMod.IsActiveMainWindow() Then SetSendFocus(True)

            ' The newly active chat is removed from inactivity tracking and its interval reset,
            ' while the tab just left starts being tracked.
            If CLOSE_INACTIVE_CHAT Then
                xArg.ChatCloseInterval = 0
                AutoCloseChatHelper.RemoveChat(xArg.Key)
                If Not String.IsNullOrEmpty(prevKey) AndAlso Not xArg.Key.Equals(prevKey) Then
                    pXargs = ICHAT_TABS.GetExtendsArg(prevKey)
                    If pXargs Is Nothing Then pXargs = BrowserChatCollection.GetExtendsChatArg(Modcommon.PluginKey(prevKey))
                    StartAutoCloseTimer(pXargs)
                End If
            Else
                StopAutoCloseTimer(xArg)
            End If
            ClearShortCutCommandUsers(xArg)
            BrowserHelper.RemoveTitleInTaskBar(xArg.Key)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the key to its plugin form and stops unless it belongs to a plugin tab with a Details
    ''' object. That object then raises its deactivation event.
    ''' </summary>
    Private Sub RaisePluginDeactivateEvent(preKey As String)
        Try
            If String.IsNullOrEmpty(preKey) Then Exit Sub
            Dim pKey = Modcommon.PluginKey(preKey)
            Dim xArg = ICHAT_TABS.GetExtendsArg(pKey)
            If xArg Is Nothing OrElse Not xArg.IsPlugin Then Exit Sub
            Dim detailObj = CType(BrowserHelper.GetPluginDetail(xArg), Details)
            If detailObj Is Nothing Then Exit Sub
            detailObj.RaiseDeactivePluginForm(pKey)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards the user's key to the string overload of ActiveChatTab.
    ''' </summary>
    Public Sub ActiveChatTab(U As LUser)
        Try
            ActiveChatTab(U.Key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub RemoveUserChat(chatKey As String, name As String)
        Try
            Actions.RemoveUserChat(chatKey, name)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Drag Drop"
    ''' <summary>
    ''' Disables the receive panel of the chat window found for the current bare key; nothing
    ''' happens when no window is found.
    ''' </summary>
    Public Sub DragEnterNavTab()
        Try
            Dim cht As ChatMaster = GetActiveChatWindow(_sendKey.Bare)
            If cht IsNot Nothing Then
                cht.pnlReceive.Enabled = False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
