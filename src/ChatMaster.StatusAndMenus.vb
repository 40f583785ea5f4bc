Imports NAudio.Wave
Imports System.Security.Cryptography
Imports OM.Common
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports OM.Packet
Imports OM.Snip
Imports OM.User
Imports OM.RD
Imports System.Runtime.InteropServices
Imports NHunspell
Imports System.Xml
Imports OM.File
Imports System.Linq
Imports System.Threading
Imports System.Threading.Thread
Imports OM.ChatCommands
Imports System.Drawing.Imaging
Imports OM.DragDrop
Imports System.Security.Permissions
Imports OM.Plugin
Imports System.Globalization
Imports TortaTro.Modcommon

Partial Public Class ChatMaster : Inherits OM.Plugin.Details

#Region "Method"
    ''' <summary>
    ''' Shows the chat status.
    ''' </summary>
    ''' <param name="xArg">The extends argument.</param>
    ''' <param name="displayName">The Display name.</param>
    ''' <param name="mType">The message type.</param>
    Private Sub ShowChatStatus(ByVal xArg As ExtendsChatArgs, ByVal displayName As String, ByVal mType As OM.Packet.protocol.client.MessageType)
        ' Returns early while the notification timer is running or a calling message is present,
        ' so a typing notice never replaces either of them in the status label.
        Try
            If _notificationTimer IsNot Nothing AndAlso _notificationTimer.Enabled Then Exit Sub
            If ContainsCallingMessage() Then
                Exit Sub
            End If

            ' Presence and acknowledgement packets carry no typing state, so they only clear a
            ' visible status label and never show one.
            If mType = OM.Packet.protocol.client.MessageType.ALIVE_OR_BUSY OrElse mType = OM.Packet.protocol.client.MessageType.ACKNOWLEDGEMENT_MESSAGE Then
                If lblChatStatus.Visible = True Then
                    HideChatStatus(True)
                End If
                Exit Sub
            End If

            ' The label text holds the running list of people typing. For TYPING it is stripped of
            ' its suffix, extended with the new name and given the suffix again.
            Dim _lblStatus As String = lblChatStatus.Text
            If mType = OM.Packet.protocol.client.MessageType.TYPING Then
                ' Removes both the singular and the plural suffix so only the comma-separated
                ' names remain. For example, "Ann is typing message" becomes "Ann".
                _lblStatus = _lblStatus.Replace(" " + ChangeLanguageForText("is typing message"), "").Replace(" " + ChangeLanguageForText("are typing message"), "")
                ' Wrapping both sides in ", {0}," matches whole names only, so "Ann" is not found
                ' inside "Anna". A name that is already listed leaves the label and the timer
                ' untouched.
                If Not String.Format(", {0},", _lblStatus).Contains(String.Format(", {0},", displayName)) Then
                    ' Any non-empty text splits into at least one part, so this branch means
                    ' someone else is already typing. For example, "Ann" plus "Bob" gives "Ann,
                    ' Bob are typing message".
                    If Not String.IsNullOrEmpty(_lblStatus) AndAlso _lblStatus.Split(","c).Count > 0 Then
                        _lblStatus = String.Format("{0}, {1} " + ChangeLanguageForText("are typing message"), _lblStatus, displayName)
                    Else
                        _lblStatus = String.Format("{0} " + ChangeLanguageForText("is typing message"), displayName)
                    End If
                Else
                    Exit Sub
                End If
            Else
                ' Any other message type replaces the whole list with just this sender, dropping
                ' the names shown before.
                _lblStatus = String.Format("{0} " + ChangeLanguageForText("is typing message"), displayName)
            End If

            SetChatStatus(_lblStatus)
            ' The shown-interval count is zeroed before the chat state timer starts, so each new
            ' status begins its count from the start.
            _chatStatusShowingInterval = 0
            StartChatStateTimer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Empties and hides the status label. When checkCallingMessage is True and a calling message
    ''' is present, the label is kept as it is. Errors here are swallowed without logging.
    ''' </summary>
    Private Sub HideChatStatus(Optional ByVal checkCallingMessage As Boolean = False)
        Try
            If checkCallingMessage AndAlso ContainsCallingMessage() Then Exit Sub

            lblChatStatus.Text = String.Empty
            If lblChatStatus.Visible Then lblChatStatus.Visible = False
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Enables the copy paste.
    ''' </summary>
    Private Sub EnableCopyPaste()
        ' The copy items always become visible. Paste on the send box follows the DISALLOW_PASTE
        ' setting.
        Try
            mnuCopySend.Visible = True
            mnuCopyReceive.Visible = True
            If DISALLOW_PASTE Then
                mnuPasteSend.Visible = False
            Else
                mnuPasteSend.Visible = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copy, Cut and Delete on the send box menu are enabled only while txtSend holds text, since
    ''' otherwise there is nothing for them to act on.
    ''' </summary>
    Private Sub ShowHideMenu()
        Try
            If String.IsNullOrEmpty(txtSend.Text) Then
                mnuCopySend.Enabled = False
                mnuCutSend.Enabled = False
                mnuDeleteSend.Enabled = False
            Else
                mnuCopySend.Enabled = True
                mnuCutSend.Enabled = True
                mnuDeleteSend.Enabled = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the Keys values of F2 (113) through F12 (123) to their names; for example, 117 gives
    ''' "F6". Any other code returns Nothing. The callers in this class pass only codes in that
    ''' range.
    ''' </summary>
    Private Function BuildFunctionKey(ByVal pkeycode As Integer) As String
        Select Case pkeycode
            Case 113
                Return "F2"
            Case 114
                Return "F3"
            Case 115
                Return "F4"
            Case 116
                Return "F5"
            Case 117
                Return "F6"
            Case 118
                Return "F7"
            Case 119
                Return "F8"
            Case 120
                Return "F9"
            Case 121
                Return "F10"
            Case 122
                Return "F11"
            Case 123
                Return "F12"
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Closes the chat.
    ''' </summary>
    ''' <param name="xArg">The extends argument.</param>
    ''' <param name="escape">if set to <c>true</c> it close using escape key.</param>
    Public Sub CloseChat(ByVal xArg As ExtendsChatArgs, Optional escape As Boolean = False)
        ' The chat is removed from the auto-close helper before the tab manager closes it, so the
        ' helper no longer holds a chat that is being closed.
        AutoCloseChatHelper.RemoveChat(xArg.Key)
        ICHAT_TABS.CloseChat(Me, xArg, escape)
    End Sub

    ''' <summary>
    ''' Handles the Paint event of the pnlSearch.
    ''' </summary>
    ''' <param name="sender">The <see cref="System.Object" /> instance containing the event data.</param>
    ''' <param name="e">The <see cref="System.Windows.Forms.PaintEventArgs" /> instance containing the event data.</param>
    Private Sub pnlSearch_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlSearch.Paint
        Try
            ' With a one-pixel pen, DrawRectangle paints the right and bottom edges at X+Width and
            ' Y+Height. Width and height are therefore reduced by one to keep the light gray
            ' border inside the client area. Using disposes the pen after each paint.
            Using _customPen As New Pen(ColorTranslator.FromHtml("#e0e0e0"))
                'a rectangle; 1 px less than the panel size
                Dim panelRectangle As Rectangle = New Rectangle(pnlSearch.ClientRectangle.X, pnlSearch.ClientRectangle.Y, pnlSearch.ClientRectangle.Width - 1, pnlSearch.ClientRectangle.Height - 1)

                'draw the rectangle of the given dimensions..
                e.Graphics.DrawRectangle(_customPen, panelRectangle)

            End Using
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Handles the PreviewKeyDown event of the webChat.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.Windows.Forms.PreviewKeyDownEventArgs" /> instance containing the event data.</param>
    Private Sub webChat_PreviewKeyDown(sender As System.Object, e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles webChat.PreviewKeyDown
        Try
            ' Ctrl is tested before Alt and Shift, so any combination that includes Ctrl is
            ' handled in the Ctrl branch. For example, Ctrl+Shift+F2 is sent as "Ctrl+F2".
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If e.Control Then
                ' Select Case takes the first matching case. Ctrl+F4 (115) closes the chat before
                ' the 113 To 123 range is reached, and A, C, F, S and W are caught before 65 To
                ' 90. Only the other letters send a preset; for example, Ctrl+B sends "Ctrl+B".
                Select Case e.KeyCode
                    Case Keys.F4
                        CloseChat(xArg)
                    Case Keys.A
                        webChat.Document.ExecCommand("SelectAll", False, Nothing)
                    Case Keys.C
                        CopyReceive()
                    Case Keys.F
                        SearchChat(True)
                    Case Keys.S
                        ' Screen clipping needs file transfer to be allowed and a plain Ctrl+S.
                        ' With Alt or Shift added nothing happens, because the key has already
                        ' matched this case and never reaches the letter range.
                        If Not FILE_BLOCK AndAlso Not e.Alt AndAlso Not e.Shift Then ScreenClipper(_sendKey.Bare)
                    Case Keys.W
                        CloseChat(xArg)
                    Case 113 To 123
                        SendPresetMessage("Ctrl+" & BuildFunctionKey(e.KeyCode))
                    Case 65 To 90
                        ' Chr of the key code gives the uppercase letter, since Keys.A through
                        ' Keys.Z are 65 through 90.
                        SendPresetMessage("Ctrl+" & Chr(e.KeyCode))
                End Select
            ElseIf e.Alt Then
                ' With Alt, Backspace sends the "Alt+Bksp" preset, while Keys.None and F4 both
                ' close the chat.
                Select Case e.KeyCode
                    Case Keys.Back
                        SendPresetMessage("Alt+Bksp")

                    Case Keys.None
                        CloseChat(xArg)
                    Case Keys.F4
                        CloseChat(xArg)
                End Select
            ElseIf e.Shift Then
                Select Case e.KeyCode
                    Case 113 To 123
                        ' Shift with a function key sends a preset such as "Shift+F5". Other Shift
                        ' keys are ignored.
                        SendPresetMessage("Shift+" & BuildFunctionKey(e.KeyCode))

                End Select
            Else
                ' With no modifier, a bare function key sends its name as the preset, for example
                ' "F2", and Escape closes the search panel.
                Select Case e.KeyCode
                    Case 113 To 123
                        SendPresetMessage(BuildFunctionKey(e.KeyCode))
                    Case Keys.Escape
                        CloseSearchPanel()
                End Select
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the GotFocus event of the txtSearchLog.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
    Private Sub txtSearchLog_GotFocus(sender As Object, e As System.EventArgs) Handles txtSearchLog.GotFocus
        ' Clears the "Search" placeholder when the box gains focus, so typing starts on an empty
        ' box. Any other text is kept.
        If txtSearchLog.Text = "Search" Then txtSearchLog.Text = String.Empty
    End Sub

    ''' <summary>
    ''' Handles the KeyDown event of the txtSearchLog.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.Windows.Forms.KeyEventArgs" /> instance containing the event data.</param>
    Private Sub txtSearchLog_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles txtSearchLog.KeyDown
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            ' Every key press in the search box resets the room message load count, whatever the
            ' key.
            _roomMessageLoadCount = 0
            ' Alt+F4 and Ctrl+F4 also close the chat from here, because the search box receives
            ' these keys while it has focus.
            If e.Alt AndAlso e.KeyCode = Keys.F4 Then
                CloseChat(xArg)
            End If
            If e.Control AndAlso e.KeyCode = Keys.F4 Then
                CloseChat(xArg)
            End If
            If e.KeyCode = Keys.Enter Then

                ' _nextFind holds the search direction: True searches forward and False searches
                ' backward. ClearHighlightText sets it to False, so a fresh search goes backward
                ' first.
                If _nextFind = True Then
                    ' A forward search with no further match falls back to a backward search. If
                    ' that finds something, the direction switches to backward for later Enter
                    ' presses.
                    If Not FindNext(txtSearchLog.Text) Then
                        If FindPrevious(txtSearchLog.Text) Then
                            FindPrevious(txtSearchLog.Text)
                            _nextFind = False
                        End If
                    End If
                ElseIf _nextFind = False Then
                    If Not FindPrevious(txtSearchLog.Text) Then
                        ' In a chat room, a backward miss sets _isTextSearch and hands over to
                        ' WebChat_OnScroll with True instead of reporting no match.
                        If xArg.IsChatRoom = True Then
                            _isTextSearch = True
                            WebChat_OnScroll(xArg, True)
                        ElseIf xArg.IsGroupChat = True Then
                            ' A group chat turns to a forward search after a backward miss. If
                            ' that also misses, the search text turns orange-red; otherwise the
                            ' direction switches to forward.
                            If Not FindNext(txtSearchLog.Text) Then
                                txtSearchLog.ForeColor = Color.OrangeRed
                            Else
                                FindNext(txtSearchLog.Text)
                                _nextFind = True
                            End If
                        Else
                            Select Case xArg.ChatHistoryType
                                ' For these history ranges the log is searched forward, as in a
                                ' group chat. Any other history type hands over to
                                ' WebChat_OnScroll, as a chat room does.
                                Case ChatHistoryType.Last7Days, ChatHistoryType.Last1Month, ChatHistoryType.Last3Months, ChatHistoryType.All
                                    If Not FindNext(txtSearchLog.Text) Then
                                        txtSearchLog.ForeColor = Color.OrangeRed
                                    Else
                                        FindNext(txtSearchLog.Text)
                                        _nextFind = True
                                    End If
                                Case Else
                                    _isTextSearch = True
                                    WebChat_OnScroll(xArg, True)
                            End Select
                        End If
                    End If
                End If

                ' Orange-red text is the no-match signal and starts the search status timer.
                ' Otherwise the page script onscrollwindow is run.
                If txtSearchLog.ForeColor = Color.OrangeRed Then
                    StartSearchStatusTimer()
                Else
                    webChat.Document.InvokeScript("onscrollwindow")
                End If

                ''' to disable 'ding' sound
                e.SuppressKeyPress = True
            End If
            ' Escape closes the search panel, and the key press is suppressed like Enter above.
            If e.KeyCode = Keys.Escape Then
                CloseSearchPanel()
                ''' to disable 'ding' sound
                e.SuppressKeyPress = True
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Closes the search panel.
    ''' </summary>
    Private Sub CloseSearchPanel()
        Try
            ' Returns at once on a disposed form, since the steps below touch its controls and
            ' webChat.Document.
            If IsDisposed Then Exit Sub

            txtSearchLog.Text = String.Empty
            ' Visibility is read before the panel is hidden, so focus returns to the send box only
            ' when the panel was actually open. A second call leaves focus where it is.
            Dim pnlSearchVisible As Boolean = pnlSearch.Visible
            pnlSearch.Visible = False
            _isTextSearch = False
            _roomMessageLoadCount = 0
            ' ClearHighlightText also sets the direction back to backward, so the next search
            ' after closing starts with FindPrevious.
            ClearHighlightText()
            SearchStatusTimerElapsed()
            webChat.Document.InvokeScript("resetprevhighlightslength")

            If pnlSearchVisible Then SetSendFocus(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetPrevHighlightsLength()
        Try
            ' Updates the page's stored highlight count only while the search panel is shown.
            ' Script errors are swallowed.
            If Not pnlSearch.Visible Then Exit Sub
            webChat.Document.InvokeScript("setprevhighlightslength")
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Clears the highlighted text.
    ''' </summary>
    Private Sub ClearHighlightText(Optional ByVal isSuspand As Boolean = False)
        Try
            If IsDisposed Then Exit Sub

            ' Clearing the Tag and setting _nextFind to False means the next Enter in the search
            ' box searches backward first.
            txtSearchLog.Tag = Nothing
            _nextFind = False
            webChat.Document.InvokeScript("unhighlight")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Searches the text.
    ''' </summary>
    ''' <param name="text">The text.</param>
    Public Sub SearchText(ByVal text As String)
        Try
            ' Shows the panel and runs one forward search with the given text before the search
            ' box receives focus.
            pnlSearch.Visible = True
            txtSearchLog.Text = text

            FindNext(txtSearchLog.Text)

            txtSearchLog.Focus()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Handles the Click event of the lblSearchDown control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Private Sub lblSearchDown_Click(sender As System.Object, e As System.EventArgs) Handles lblSearchDown.Click
        Try
            ' The down arrow searches forward with the current box text.
            FindNext(txtSearchLog.Text)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Handles the Click event of the lblSearchUp control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Private Sub lblSearchUp_Click(sender As System.Object, e As System.EventArgs) Handles lblSearchUp.Click
        Try
            ' The up arrow searches backward with the current box text.
            FindPrevious(txtSearchLog.Text)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Handles the Click event of the pnlViewLog control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
    Private Sub pnlViewLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pnlViewLog.Click
        Try
            ' Acts only in the tabbed default view and only while the page background equals
            ' _chatBackColor. It then activates this chat's tab and sets the page background to
            ' white.
            If webChat.Document.BackColor = _chatBackColor AndAlso DEFAULTVIEW Then
                ICHAT_TABS.ChangeActiveTab(_sendKey.BareJid.ToString(), False, False)
                ChangeBackgroundforChat(Color.White)
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Alerts the on status message.
    ''' </summary>
    ''' <param name="xArg">The extends argument.</param>
    Public Sub AlertOnStatusMessage(ByVal xArg As ExtendsChatArgs)
        Try
            ' The unique ID becomes the span id "c_" plus the ID, so each alert element in the
            ' page has its own id.
            Dim UniqueID As String = GetUniqueAlphaNumericID()
            ' The date header is written first, so the alert appears under the current day's
            ' header.
            DisplayDateHeader(xArg.Key, Now, False)
            ' With a personal message the line reads, for example, "Bob's Status: (Away) - At
            ' lunch"; without one it reads "Bob's Status: Away". The name and the message are
            ' HTML-encoded. The status text is produced by ToFullString and then passed through
            ' ChangeLanguageForText.
            If Not xArg.ToUser.PersonalMessage.Equals("") Then
                AppendHtml(xArg.Key, "<br /><div class=""msg_alertstatus_main""><div class='radius_box'><span id=""c_" & UniqueID & """  class=""msg_alertstatus"">" & System.Net.WebUtility.HtmlEncode(xArg.ToUser.Name) & "'s Status: (" & ChangeLanguageForText(ToFullString(xArg.ToUser.UserStatus)) & ") - " & System.Net.WebUtility.HtmlEncode(xArg.ToUser.PersonalMessage) & "</span></div></div><div id=""newmsg""  class=""msg_time"">" & ToFullDateTimeFormat(Now) & "</div><br /><br />", "")
            Else
                AppendHtml(xArg.Key, "<br /><div class=""msg_alertstatus_main""><div class='radius_box'><span id=""c_" & UniqueID & """  class=""msg_alertstatus"">" & System.Net.WebUtility.HtmlEncode(xArg.ToUser.Name) & "'s Status: " & ChangeLanguageForText(ToFullString(xArg.ToUser.UserStatus)) & "</span></div></div><div id=""newmsg""  class=""msg_time"">" & ToFullDateTimeFormat(Now) & "</div><br /><br />", "")
            End If
            ' The window is brought forward after the alert is appended, so the alert is in view.
            ActivateMyWindow(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Displays a notification message.
    ''' </summary>
    ''' <param name="xArg">The extends argument.</param>
    ''' <param name="msg">The message.</param>
    Public Sub DisplayNotificationMessage(ByVal xArg As ExtendsChatArgs, ByVal msg As String)
        Try
            DisplayDateHeader(xArg.Key, Now, False)

            ' The markup comes from ICHAT_DESIGN.GetNotificationMessage, called with an empty
            ' first argument and the current time. Unlike the status and note alerts, this does
            ' not activate the window.
            AppendHtml(xArg.Key, ICHAT_DESIGN.GetNotificationMessage("", msg, Now), "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub NewNoteAlert(ByVal xArg As ExtendsChatArgs, ByVal noteID As String, ByVal noteTitle As String)
        Try
            DisplayDateHeader(xArg.Key, Now, False)
            ' The clickable span calls window.external.OpenNewNote with the note ID, which reaches
            ' the host object that the browser control exposes to page script. The title is
            ' formatted into the sentence before translation and encoding, so the whole sentence,
            ' title included, passes through ChangeLanguageForText and HtmlEncode.
            AppendHtml(xArg.Key, "<br /><div class=""msg_alertstatus_main""><div class='radius_box'><span style='cursor: pointer;color:#0078ca;' class=""msg_alertstatus"" onmouseover=""this.style.textDecoration='underline'"" onmouseout=""this.style.textDecoration='none'"" onclick='window.external.OpenNewNote(""" & noteID & """)'>" & System.Net.WebUtility.HtmlEncode(ChangeLanguageForText(String.Format("Note : {0} has been shared with you", noteTitle))) & "</span></div></div><div id=""newmsg""  class=""msg_time"" style='padding-bottom:5px;'>" & ToFullDateTimeFormat(Now) & "</div>", "")
            ActivateMyWindow(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Activates my window.
    ''' </summary>
    Public Sub ActivateMyWindow(ByVal xArg As ExtendsChatArgs)
        Try
            ' Scrolls to the latest message first, then raises whichever window hosts this chat.
            ScrollToBottom(xArg, False)


            ' In the tabbed default view the main form is shown, restored if minimized and brought
            ' forward. A frmMain.Tag of "M" restores it maximized; any other tag restores it to
            ' normal size.
            If DEFAULTVIEW Then
                If Not frmMain.Visible Then frmMain.Visible = True
                If frmMain.WindowState = FormWindowState.Minimized Then
                    If frmMain.Tag = "M" Then
                        frmMain.WindowState = FormWindowState.Maximized
                    Else
                        frmMain.WindowState = FormWindowState.Normal
                    End If

                End If

                ' Switches the main form to this contact's tab, found by the bare JID of _sendKey.
                ICHAT_TABS.ChangeActiveTab(_sendKey.BareJid.ToString, True, False)
                frmMain.Activate()
                frmMain.BringToFront()
            Else
                ' Outside the default view the chat has its own form, which is restored and
                ' activated instead.
                ChangeMinimizedWindowState()
                Me.Activate()
            End If

            ' Focus goes back to the send box, then the window is flashed through FlashBeginChat
            ' with this form's handle.
            SetSendFocus(False)
            FlashBeginChat(Me.Handle)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub ChatMaster_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Dim xArg As ExtendsChatArgs
        Try
            txtSend.AllowDrop = True
            xArg = GetExtendsArg()
            ' ClearCachedData drops the culture and time zone data cached by the process, so later
            ' formatting uses the current system settings.
            System.Globalization.CultureInfo.CurrentCulture.ClearCachedData()
            ' The form's maximum size is taken from the screen working area size helper, so the
            ' form cannot grow past that size.
            Me.MaximumSize = OM.Common.Modcommon.SystemScreenWorkingAreaSize()
            lblChatStatus.Text = String.Empty

            Try
                ' Assigning a new, empty ContextMenuStrip replaces the text box's built-in menu.
                ' The inner Try keeps a failure here from stopping the rest of the load.
                txtSend.ContextMenuStrip = New ContextMenuStrip
                txtSend.Multiline = True
            Catch ex As Exception
            End Try

            ' A read-only image-and-text column that fills the width and shows the online icon is
            ' inserted at index 0 of the user list.
            Dim linkColumn As New TextAndImageColumn(TextAndImageType.Text)
            linkColumn.Image = My.Resources.user_online_new
            linkColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            linkColumn.ReadOnly = True
            linkColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            lstUserArg.Columns.Insert(0, linkColumn)
            lstUserArg.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
            xArg.ChatFormat = True
            GetRTFHtmlHeaderStyle()
            Me.AllowDrop = True
            ' The toolbar icons are redrawn at 70 percent opacity.
            picVideoconference.Image = OM.Common.Modcommon.ChangeOpacity(My.Resources.video_con_n, 0.7F)
            picSmiley.Image = OM.Common.Modcommon.ChangeOpacity(My.Resources.Emotion2, 0.7F)
            picViewDesktop.Image = OM.Common.Modcommon.ChangeOpacity(picViewDesktop.Image, 0.7F)
            picMicMute.Image = OM.Common.Modcommon.ChangeOpacity(picMicMute.Image, 0.7F)
            picVideoChat.Image = OM.Common.Modcommon.ChangeOpacity(picVideoChat.Image, 0.7F)
            ChangeVoicechatImage(xArg, "", False)
            picSeal.Image = OM.Common.Modcommon.ChangeOpacity(picSeal.Image, 0.7F)
            picText.Image = OM.Common.Modcommon.ChangeOpacity(picText.Image, 0.7F)
            picPresetMessage.Image = OM.Common.Modcommon.ChangeOpacity(picPresetMessage.Image, 0.7F)
            picBuzz.Image = OM.Common.Modcommon.ChangeOpacity(picBuzz.Image, 0.7F)
            picScreenClipper.Image = OM.Common.Modcommon.ChangeOpacity(picScreenClipper.Image, 0.7F)
            picFileSend.Image = OM.Common.Modcommon.ChangeOpacity(My.Resources.file_send_s, 0.7F)
            picAcknowledgment.Image = OM.Common.Modcommon.ChangeOpacity(picAcknowledgment.Image, 0.7F)
            picAudioRec.Image = OM.Common.Modcommon.ChangeOpacity(My.Resources.add_rec_g4, 0.7F)

            Dim IsAcknowledgmentMsg As Boolean = False
            ' Records whether the chat opened with an acknowledgement message, for the seal step
            ' below.
            If xArg.DefaultMessage IsNot Nothing Then
                If xArg.DefaultMessage.Type = OM.Packet.protocol.client.MessageType.ACKNOWLEDGEMENT_MESSAGE Then
                    IsAcknowledgmentMsg = True
                End If

            End If
            ' Plugin chats load no history here. One-to-one chats and plugin group chats show
            ' their initial messages, while other group chats load the group log for the recent
            ' tab.
            If Not xArg.IsPlugin Then
                If Not xArg.IsGroupChat OrElse xArg.IsPluginGroupChat Then
                    DisplayInitialMessage(xArg, True)
                ElseIf xArg.IsGroupChat = True Then
                    GetGroupChatLogforRecentTab(xArg)
                End If
            End If

            ' Starts the 300 ms load delay timer, tagged with this chat's key.
            StartLoadDelayTimer(xArg.Key)

            If xArg.IsSeal = True Then
                ' Seal mode is switched off when the contact is offline. Otherwise the OTR starter
                ' flag comes from SealHelper for the contact's user ID, and the seal icon is
                ' updated.
                If xArg.ToUser IsNot Nothing AndAlso xArg.ToUser.UserStatus = OM.User.UserStatus.OFFLINE Then
                    xArg.IsSeal = False
                Else
                    If Not IsAcknowledgmentMsg Then xArg.IsSeal = True
                    If xArg.ToUser IsNot Nothing Then xArg.IsOTRStarter = SealHelper.IsOTRUser(xArg.ToUser.UserId)
                    ChangeSealImage(xArg)
                End If
            End If
            ' The tool icons are laid out here only outside the tabbed default view.
            If Not DEFAULTVIEW Then
                DisplayChatToolIcons(xArg, False)
                DisplayChatToolMoreIcons(xArg)
            End If

            ' When _AlertOnStatus is set, the contact's status line is appended;
            ' AlertOnStatusMessage also activates the window.
            If _AlertOnStatus = True Then
                AlertOnStatusMessage(xArg)
            End If


            SetScrollPosition(xArg)
            StartScrollTimer()

            InsertTopLoadingImage(xArg)

            ' Stops before the page scripts if the form was disposed during the steps above, since
            ' webChat.Document is used next.
            If Me.IsDisposed Then Exit Sub

            ' Registers the page scroll listener, then applies colors, panel height and theme.
            ' Group chats and chat rooms also have their user list resized by script, which is
            ' passed the chat key.
            webChat.Document.InvokeScript("setScrollListener")
            SetActiveColor(xArg)
            AdjustPanelBodyHeight(xArg)
            SetThemeImage()
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then webChat.Document.InvokeScript("resizegchatuserlist", New String() {xArg.Key})

        Catch ex As Exception
            LogData(ex)
        Finally
            ' These steps run in Finally, so the loaded flags are set and queued messages are
            ' processed even when a step above throws. Holding _lock keeps them from interleaving
            ' with other code that takes the same lock.
            SyncLock _lock
                _loaded = True
                xArg.IsLoaded = True
                ExtendsArgs.IsLoaded = True
                ProcessMessageFromQueue(xArg)
                ' The task registered under "FILE_" plus this chat's Key runs only after the
                ' loaded flags are set.
                ToDoTask.DoTask(String.Format("FILE_{0}", Key))
            End SyncLock
        End Try

        ' This is registered after the Try block, so it still happens when load logged an
        ' exception. ThreadUpdateOfflineFiles is added under the name "UpdateOfflineFiles" with 1
        ' as its last argument.
        ToDoIntervalTask.Add("UpdateOfflineFiles", AddressOf ThreadUpdateOfflineFiles, 1)

    End Sub

    ''' <summary>
    ''' Starts the load delay timer.
    ''' </summary>
    Public Sub StartLoadDelayTimer(ByVal key As String)
        Try
            ' A running timer is left alone, so repeated calls during the 300 ms wait do not
            ' create a second timer. The key is carried in the timer's Tag.
            If _loadDelayTimer IsNot Nothing AndAlso _loadDelayTimer.Enabled Then Exit Sub

            _loadDelayTimer = New System.Windows.Forms.Timer()
            _loadDelayTimer.Tag = key
            _loadDelayTimer.Enabled = True
            _loadDelayTimer.Interval = 300
            AddHandler _loadDelayTimer.Tick, AddressOf LoadDelayTimerElapsed
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stops the load delay timer.
    ''' </summary>
    Public Sub StopLoadDelayTimer()
        Try
            ' Does nothing when no timer exists. Otherwise it disables the timer and clears the
            ' field, so StartLoadDelayTimer creates a new one next time.
            If _loadDelayTimer Is Nothing Then Exit Sub

            _loadDelayTimer.Enabled = False
            _loadDelayTimer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the delay timer elapsed.
    ''' </summary>
    Private Sub LoadDelayTimerElapsed()
        Try
            Dim key As String = String.Empty
            ' The key is read from Tag before StopLoadDelayTimer clears the field. An empty string
            ' is kept when no timer exists.
            If _loadDelayTimer IsNot Nothing Then key = _loadDelayTimer.Tag
            StopLoadDelayTimer()
            If Not Me.IsDisposed Then Me.BeginInvoke(New MethodInvoker(Sub()

                                                                       End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts the RefreshWebbrowser timer.
    ''' </summary>
    Public Sub StartRefreshWebbrowserTimer(ByVal key As String)
        Try
            ' Uses the same single-instance guard as the load delay timer, but with a 6 second
            ' interval.
            If _RefreshWebbrowserTimer IsNot Nothing AndAlso _RefreshWebbrowserTimer.Enabled Then Exit Sub

            _RefreshWebbrowserTimer = New System.Windows.Forms.Timer()
            _RefreshWebbrowserTimer.Tag = key
            _RefreshWebbrowserTimer.Enabled = True
            _RefreshWebbrowserTimer.Interval = 6000
            AddHandler _RefreshWebbrowserTimer.Tick, AddressOf RefreshWebbrowserTimerElapsed
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stops the RefreshWebbrowser timer.
    ''' </summary>
    Public Sub StopRefreshWebbrowserTimer()
        Try
            If _RefreshWebbrowserTimer Is Nothing Then Exit Sub

            _RefreshWebbrowserTimer.Enabled = False
            _RefreshWebbrowserTimer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Refresh Webbrowser timer elapsed.
    ''' </summary>
    Private Sub RefreshWebbrowserTimerElapsed()
        Try
            ' Invalidates the browser control once and then stops the timer, so each start
            ' produces one repaint.
            webChat.Invalidate()
            StopRefreshWebbrowserTimer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub SetTemplateColor()
        Me.SuspendLayout()
        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Last status of the user.
    ''' </summary>
    ''' <param name="user">The user.</param>
    ''' <param name="statusMessage">The status message.</param>
    Private Sub LastStatus(ByVal user As LUser, ByVal statusMessage As String)
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing OrElse xArg.ToUser Is Nothing Then Exit Sub
            ' The handler removes itself on its first call, so it runs once per subscription.
            ' Removal comes before the empty check, so an empty status also ends the subscription.
            RemoveHandler xArg.ToUser.OnLastStatus, AddressOf LastStatus
            If String.IsNullOrEmpty(statusMessage) Then Exit Sub
            ' A non-empty status message is passed with the contact to
            ' Actions.UpdateUserStatusTime.
            Actions.UpdateUserStatusTime(xArg.ToUser, statusMessage)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
