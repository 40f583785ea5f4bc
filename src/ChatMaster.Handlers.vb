' ChatMaster event handlers the window's controls had none for: the message menu (edit, delete, reply), the tool
' icons that start their tool, font and mute, the search bar labels, the send box and the page's document events.
Imports OM.Common
Imports OM.Packet

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    ''' <summary>The page document (_htmlDoc); setting it moves the document event handlers from the old page to the new one.
    ''' The handlers are Functions on Sub events, so each delegate is made once and kept: RemoveHandler with a new AddressOf would remove nothing.</summary>
    Private Property _htmlDocument As mshtml.IHTMLDocument2
        Get
            Return _htmlDoc
        End Get
        Set(value As mshtml.IHTMLDocument2)
            ' The old document's handlers come off before _htmlDoc changes, since afterwards
            ' nothing refers to that page and its handlers would keep firing. If the old value is
            ' Nothing or lacks this event interface, TryCast gives Nothing and the removal is
            ' skipped.
            Dim ev As mshtml.HTMLDocumentEvents2_Event = TryCast(_htmlDoc, mshtml.HTMLDocumentEvents2_Event)
            ' _docClick being Nothing means no delegate has been made yet, so nothing was ever
            ' attached and there is nothing to remove.
            If ev IsNot Nothing AndAlso _docClick IsNot Nothing Then
                RemoveHandler ev.onclick, _docClick
                RemoveHandler ev.ondblclick, _docDblClick
                RemoveHandler ev.onmousedown, AddressOf WebChat_mousedown
                RemoveHandler ev.onselectionchange, _docSelection
                RemoveHandler ev.onkeypress, _docKeyPress
                RemoveHandler ev.onkeyup, _docKeyUp
                RemoveHandler ev.ondragstart, _docDragStart
            End If
            ' Setting Nothing is allowed. The field is cleared, the second TryCast gives Nothing,
            ' and no handlers are attached.
            _htmlDoc = value
            ev = TryCast(value, mshtml.HTMLDocumentEvents2_Event)
            If ev IsNot Nothing Then
                ' The delegates are created only on the first attach. Later page changes reuse
                ' these same instances, which is what lets the removal above find them.
                If _docClick Is Nothing Then
                    _docClick = AddressOf WebChat_mouseclick : _docDblClick = AddressOf WebChat_mousedoubleclick : _docSelection = AddressOf WebChat_onselectionchange
                    _docKeyPress = AddressOf WebChat_keypress : _docKeyUp = AddressOf WebChat_keyup : _docDragStart = AddressOf WebChat_Dragstart
                End If
                ' Setting the same document twice removes and then re-adds each handler, so it
                ' still fires once per event rather than twice.
                AddHandler ev.onclick, _docClick
                AddHandler ev.ondblclick, _docDblClick
                AddHandler ev.onmousedown, AddressOf WebChat_mousedown
                AddHandler ev.onselectionchange, _docSelection
                AddHandler ev.onkeypress, _docKeyPress
                AddHandler ev.onkeyup, _docKeyUp
                AddHandler ev.ondragstart, _docDragStart
            End If
        End Set
    End Property
    ''' <summary>
    ''' These fields hold the delegate instances shared by the add and remove steps of the setter.
    ''' They are assigned only inside it.
    ''' </summary>
    Private _docClick As mshtml.HTMLDocumentEvents2_onclickEventHandler, _docDblClick As mshtml.HTMLDocumentEvents2_ondblclickEventHandler
    Private _docSelection As mshtml.HTMLDocumentEvents2_onselectionchangeEventHandler, _docKeyPress As mshtml.HTMLDocumentEvents2_onkeypressEventHandler
    Private _docKeyUp As mshtml.HTMLDocumentEvents2_onkeyupEventHandler, _docDragStart As mshtml.HTMLDocumentEvents2_ondragstartEventHandler

#Region "Message menu"

    Private Sub CancelEdit_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles CancelEdit.LinkClicked
        CancelEditMessage()
    End Sub

    Private Sub mnuEditMessage_Click(sender As Object, e As EventArgs) Handles mnuEditMessage.Click
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            ' Both the chat arguments and the message element under the menu (_activeElement) are
            ' required. Without either, no edit starts.
            If xArg Is Nothing OrElse _activeElement Is Nothing Then Exit Sub
            ' IsEdit is set before EditLastMessage runs, so the flag is already on during that
            ' call.
            xArg.IsEdit = True
            EditLastMessage(_activeElement)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>The view marks the message removed; an empty replace tells the other side, and the log
    ''' entry goes where the server keeps no log of it.</summary>
    Private Sub mnuDeleteMessage_Click(sender As Object, e As EventArgs) Handles mnuDeleteMessage.Click
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Exit Sub
            Dim messageID As String = String.Empty
            Dim deleteID As String = String.Empty
            Dim deleteInDb As Boolean
            ' When DeleteMessage returns False nothing is sent and no log is touched. Otherwise it
            ' supplies the IDs and the deleteInDb flag used below.
            If Not ICHAT_DESIGN.DeleteMessage(xArg, Me, _activeElement, messageID, deleteID, deleteInDb) Then Exit Sub
            SendEditMessage(String.Empty, deleteID)
            If Not deleteInDb Then Exit Sub
            ' Rooms and group chats keep their log under the chat key, one-to-one chats under the
            ' other user's ID. A chat with neither a group flag nor a ToUser deletes no log.
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                Actions.DeleteGroupChatLog(xArg.Key, messageID)
            ElseIf xArg.ToUser IsNot Nothing Then
                Actions.DeleteLog(xArg.ToUser.UserId, messageID)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuReplyMessage_Click(sender As Object, e As EventArgs) Handles mnuReplyMessage.Click
        ReplyMessage()
    End Sub

    Private Sub mnuReplyPrivately_Click(sender As Object, e As EventArgs) Handles mnuReplyPrivately.Click
        ReplyPrivatelyMessage()
    End Sub

#End Region

#Region "Chat tools"

    ''' <summary>ChatToolOptionsClick records the tool as the recent one; these start it.</summary>
    Private Sub ChatToolStartClick(sender As Object, e As EventArgs) Handles picVoiceChat.Click, picVideoChat.Click, picBuzz.Click, picSeal.Click, picScreenClipper.Click, picAcknowledgment.Click
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Exit Sub
            ' The sender is matched by reference. A picture box added to Handles without a branch
            ' here does nothing.
            If sender Is picVoiceChat Then
                Voicechat_click(xArg)
            ElseIf sender Is picVideoChat Then
                Video_click(xArg)
            ElseIf sender Is picBuzz Then
                SendBuzzMessage()
            ElseIf sender Is picSeal Then
                ToggleSeal(xArg)
            ElseIf sender Is picScreenClipper Then
                ' The screen clipper does not start while FILE_BLOCK is set. It receives the bare
                ' form of the send key.
                If Not FILE_BLOCK Then ScreenClipper(_sendKey.Bare)
            ElseIf sender Is picAcknowledgment Then
                ToggleAcknowledgementMessage()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub picViewDesktop_MouseDown(sender As Object, e As MouseEventArgs) Handles picViewDesktop.MouseDown
        Try
            ' Only the left button opens remote desktop. Other buttons fall through silently.
            If e.Button <> MouseButtons.Left Then Exit Sub
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg IsNot Nothing Then RemoteDesktop_click(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Mutes or unmutes the microphone of the call in this chat.</summary>
    Private Sub picMicMute_Click(sender As Object, e As EventArgs) Handles picMicMute.Click
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Exit Sub
            ' The two-argument If prefers RDVC and uses RDV only when RDVC is Nothing.
            Dim rd As OM.RD.RemoteDesktop = If(xArg.RDVC, xArg.RDV)
            If rd Is Nothing Then Exit Sub
            ' "S" marks the muted state and the tag flips each click. A current tag of "S" gives
            ' "" (unmute); any other value, empty included, gives "S" (mute).
            Dim tag As String = If(xArg.MuteChatTag = "S", "", "S")
            ' The call object, the voice chat popup and the icon are updated from the same tag, so
            ' they stay in step.
            rd.IsMuted = (tag = "S")
            rd.ChangeVoicechatPopup(tag, xArg.VoiceChatTag)
            ChangeMuteImage(xArg, tag)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Font and colour of the messages I send; kept in the settings and applied to the send box.</summary>
    Private Sub picText_Click(sender As Object, e As EventArgs) Handles picText.Click
        Try
            ' The dialog opens on the send box's current font and colour, so OK without changes
            ' stores the current look.
            Using dlg As New FontDialog With {.ShowColor = True, .Font = txtSend.Font, .Color = txtSend.ForeColor}
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                CHAT_FONT_NAME = dlg.Font.Name
                ' CInt rounds half to even: 10.5 points is stored as "10" and 11.5 as "12".
                CHAT_FONT_SIZE = CInt(dlg.Font.SizeInPoints).ToString()
                CHAT_FONT_BOLD = If(dlg.Font.Bold, "Bold", "Normal")
                CHAT_FONT_ITALIC = If(dlg.Font.Italic, "Italic", "Normal")
                CHAT_FONT_UNDERLINE = If(dlg.Font.Underline, "underline", "none")
                ' ToHtml gives an HTML colour string, a name for known colours or a hex value
                ' otherwise.
                CHAT_FONT_COLOR = ColorTranslator.ToHtml(dlg.Color)
            End Using
            ' Saving is reached only after OK. Cancel exits inside the Using block, so neither the
            ' globals nor the settings change.
            OMDB.SaveSettingstoDB("ChatFontName", CHAT_FONT_NAME)
            OMDB.SaveSettingstoDB("ChatFontSize", CHAT_FONT_SIZE)
            OMDB.SaveSettingstoDB("ChatFontBold", CHAT_FONT_BOLD)
            OMDB.SaveSettingstoDB("ChatFontItalic", CHAT_FONT_ITALIC)
            OMDB.SaveSettingstoDB("ChatFontUnderline", CHAT_FONT_UNDERLINE)
            OMDB.SaveSettingstoDB("ChatFontColor", CHAT_FONT_COLOR)
            ' This runs after the globals are updated, so it reads the new font values.
            GetRTFHtmlHeaderStyle()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>A right click on the tool bar offers "Show Toolbar" (all icons or the More icon).</summary>
    Private Sub pnlChatToolContainer_MouseClick(sender As Object, e As MouseEventArgs) Handles pnlChatToolContainer.MouseClick
        If e.Button <> MouseButtons.Right Then Exit Sub
        ' The check mark is refreshed from the setting each time the menu opens, so it reflects
        ' changes made elsewhere.
        mnuShowToolbar.Checked = SHOW_TOOLBAR
        mnuShowToolbars.Show(pnlChatToolContainer, e.Location)
    End Sub

    Private Sub mnuShowToolbar_Click(sender As Object, e As EventArgs) Handles mnuShowToolbar.Click
        Try
            SHOW_TOOLBAR = Not SHOW_TOOLBAR
            OMDB.SaveSettingstoDB("ShowToolBar", SHOW_TOOLBAR.ToString())
            ' picMore and pnlMoreIcons are always set opposite to each other, so exactly one of
            ' them is visible.
            picMore.Visible = Not SHOW_TOOLBAR
            pnlMoreIcons.Visible = SHOW_TOOLBAR
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Search bar, send box, panels"

    Private Sub lblCloseSearch_Click(sender As Object, e As EventArgs) Handles lblCloseSearch.Click
        CloseSearchPanel()
    End Sub

    Private Sub lblViewLog_Click(sender As Object, e As EventArgs) Handles lblViewLog.Click
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Exit Sub
            ' The log form is shown and restored from minimised before the query runs. The search
            ' box text is passed as the filter, and rooms and group chats are flagged as such.
            frmViewLog.Show()
            If frmViewLog.WindowState = FormWindowState.Minimized Then frmViewLog.WindowState = FormWindowState.Normal
            frmViewLog.ShowLogforUserChat(xArg.Key, txtSearchLog.Text, xArg.IsChatRoom OrElse xArg.IsGroupChat)
            frmViewLog.BringToFront()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblViewLog_MouseEnter(sender As Object, e As EventArgs) Handles lblViewLog.MouseEnter
        ' The tooltip text is set on every hover, so it follows the current interface language.
        ToolTip1.SetToolTip(lblViewLog, ChangeLanguageForText("View Log"))
    End Sub

    Private Sub lblStarredMsg_MouseEnter(sender As Object, e As EventArgs) Handles lblStarredMsg.MouseEnter
        ToolTip1.SetToolTip(lblStarredMsg, ChangeLanguageForText("Starred Messages"))
    End Sub

    ''' <summary>While its Tag holds "Reminder" the label is drawn as a faint rounded box with grey text.</summary>
    Private Sub lblnotifyRemind_Paint(sender As Object, e As PaintEventArgs) Handles lblnotifyRemind.Paint
        Try
            ' Appending "" turns a Nothing Tag into an empty string, so Contains never sees
            ' Nothing and untagged labels keep normal painting.
            If Not CStr(lblnotifyRemind.Tag & "").Contains("Reminder") Then Exit Sub
            ' The label's own back and text colours are made transparent, so the box and text
            ' drawn below are what shows.
            lblnotifyRemind.BackColor = Color.Transparent
            lblnotifyRemind.ForeColor = Color.Transparent
            ' Alpha 75 of 255 keeps the box faint. The text is drawn fully opaque, inset 6 pixels
            ' left and 1 from the top.
            Using boxBrush As New SolidBrush(Color.FromArgb(75, 215, 215, 215)), textBrush As New SolidBrush(Color.FromArgb(255, 170, 170, 170))
                GraphicsHelper.FillRoundedRectangle(e.Graphics, lblnotifyRemind.ClientRectangle, boxBrush, 10)
                e.Graphics.DrawString(lblnotifyRemind.Text, lblnotifyRemind.Font, textBrush, New RectangleF(6, 1, lblnotifyRemind.Width, lblnotifyRemind.Height))
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>A click on the chat area of a tinted tab activates it, as a click on the tool area does.</summary>
    Private Sub ChatPanel_MouseDown(sender As Object, e As EventArgs) Handles ChatPanel.MouseDown, pnlChatTool.Click
        ' This forwards to the tool area's click handler with the original sender and arguments.
        pnlChatToolContainer_Click(sender, e)
    End Sub

    Private Sub ChatMaster_InputLanguageChanged(sender As Object, e As InputLanguageChangedEventArgs) Handles Me.InputLanguageChanged
        ' The send box direction is rechecked whenever the keyboard input language changes.
        CheckSendBoxRTL(True)
    End Sub

    ''' <summary>The draft stays with the chat (auto close keeps chats with unsent text).</summary>
    Private Sub txtSend_LostFocus(sender As Object, e As EventArgs) Handles txtSend.LostFocus
        Try
            ' The flag is set even when no chat arguments are found.
            _sendLostfocus = True
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            ' The watermark placeholder is stored as an empty draft, so it is never kept as unsent
            ' text.
            If xArg IsNot Nothing Then xArg.SendBox = If(txtSend.Text = _waterMarkText, String.Empty, txtSend.Text)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
