' Implements the chat window's clipboard, print, preset-message, audio-recording, search-bar and
' window-layout handlers, and converts chat HTML to plain text. Most handlers read the active
' conversation through GetExtendsArg and delegate rendering to ICHAT_TABS, ICHAT_DESIGN and the
' embedded webChat document. Per-chat flags on ExtendsChatArgs, such as chatshown, Open and
' audiorec, carry state between events. Resize only re-positions the scroll after Shown has set
' chatshown. Window geometry is mirrored into Modcommon globals, and SaveChatSize writes only the
' values that changed. Every exception is caught locally and either logged or ignored.
Imports System.Runtime.InteropServices

Imports Microsoft.Win32

Imports NAudio.CoreAudioApi
Imports NAudio.Wave

Imports NHunspell

Imports OM.ChatCommands
Imports OM.Client
Imports OM.Common
Imports OM.OMDB.BLL
Imports OM.Packet
Imports OM.Plugin
Imports OM.User
Imports OM.OMDB.DTO

Imports R = TortaTro.My.Resources
Imports S = Microsoft.VisualBasic.Strings
Imports ICSharpCode.SharpZipLib.Zip

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "Copy, Cut, Delete, Select All, Create shortcut"

    Private Sub mnuCopySend_Click(sender As System.Object, e As System.EventArgs) Handles mnuCopySend.Click
        Try
            ' Only the selected part of the send box is copied; an empty selection puts an empty
            ' text item on the clipboard.
            Clipboard.SetData(DataFormats.Text, txtSend.SelectedText)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub mnuPasteSend_Click(sender As System.Object, e As System.EventArgs) Handles mnuPasteSend.Click
        Try

            ' A clipboard holding only an image is sent as a screenshot instead of being pasted;
            ' if both image and text are present, the text is pasted.
            If Clipboard.ContainsImage() AndAlso Not Clipboard.ContainsText() Then
                Me.SendPrintScreen()
                Exit Sub
            End If
            Dim currentText As String = Me.txtSend.Text

            txtSend.Paste()
            Me.txtSend.Focus()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub CopyReceive()
        Try
            Dim showMsgBox As Boolean = False

            ' Takes the current selection in the chat browser as an MSHTML text range; its text is
            ' Nothing when nothing is selected.
            Dim htmlrange As mshtml.IHTMLTxtRange = DirectCast(DirectCast(webChat.Document.DomDocument, mshtml.IHTMLDocument2).selection.createRange(), mshtml.IHTMLTxtRange)
            If htmlrange.text Is Nothing Then
                ' With no selection, it falls back to the element the context menu was opened on,
                ' and it does nothing if there is none.
                If _activeElement Is Nothing Then Exit Sub
                Dim ClassValue As String = _activeElement.GetAttribute("classname").ToLower()
                ' Copies only from message bodies, file names, notification containers, or links
                ' whose grandparent is a message body; clicks elsewhere copy nothing.
                If ICHAT_DESIGN.IsMatchCss(ClassValue) OrElse ClassValue = "filename" OrElse ClassValue.Contains("notify_container") OrElse (_activeElement.TagName.Equals("A") AndAlso ICHAT_DESIGN.IsMatchCss(_activeElement.Parent.Parent.GetAttribute("classname").ToLower())) Then


                    ' The text comes from the message's first pre element, and that element is
                    ' also highlighted so the user sees what was copied.
                    Dim message As HtmlElement = StringHelper.GetFirstPreTag(_activeElement)
                    Dim CopyText As String = message.InnerText.Trim()
                    If Not String.IsNullOrEmpty(CopyText) Then
                        Clipboard.Clear()
                        If Not showMsgBox Then
                            Clipboard.SetText(CopyText, TextDataFormat.UnicodeText)
                            SelectElemntText(message.DomElement)
                        Else
                            SelectElemntText(message.DomElement)
                            Clipboard.SetText(CopyText, TextDataFormat.UnicodeText)
                        End If

                    End If
                End If

            Else

                ' A real selection is passed as both HTML and trimmed text to
                ' ICHAT_DESIGN.FormatCopyMessage, and nothing is copied if the result is empty.
                Dim CopyText As String = ICHAT_DESIGN.FormatCopyMessage(htmlrange.htmlText, htmlrange.text.Trim())
                If Not String.IsNullOrEmpty(CopyText) Then
                    Clipboard.Clear()
                    Clipboard.SetText(CopyText, TextDataFormat.UnicodeText)

                End If

            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub mnuCopyReceive_Click(sender As System.Object, e As System.EventArgs) Handles mnuCopyReceive.Click
        CopyReceive()

    End Sub

    Private Sub mnuCutSend_Click(sender As System.Object, e As System.EventArgs) Handles mnuCutSend.Click
        txtSend.Cut()

    End Sub

    Private Sub mnuSelectAllSend_Click(sender As System.Object, e As System.EventArgs) Handles mnuSelectAllSend.Click
        txtSend.SelectAll()
    End Sub
    Private Sub mnuSelectAllChat_Click(sender As System.Object, e As System.EventArgs) Handles mnuSelectAllChat.Click
        ' Uses the browser's own SelectAll command, so the whole chat document is selected, not
        ' only the visible messages.
        webChat.Document.ExecCommand("SelectAll", False, Nothing)
    End Sub
    Private Sub mnuDeleteSend_Click(sender As System.Object, e As System.EventArgs) Handles mnuDeleteSend.Click
        txtSend.SelectedText = String.Empty
    End Sub

#End Region

    ''' <summary>
    ''' Strips HTML down to readable text in a fixed order: collapse whitespace, drop head and
    ''' script blocks, turn separator divs into line breaks, remove other divs, decode a few
    ''' entities, mark line breaks, then strip the remaining tags. For example,
    ''' "&lt;div&gt;a&amp;amp;b&lt;/div&gt;" loses its div tags and becomes "a&amp;b". If any step
    ''' throws, the error is logged and Nothing is returned.
    ''' </summary>
    Public Function HTMLToText(ByVal HTMLCode As String) As String
        Dim DecodedString As String
        Try
            HTMLCode = HTMLCode.Replace("\n", " ")
            HTMLCode = HTMLCode.Replace("\t", " ")
            'Remove new lines since they are not visible in HTML
            HTMLCode = HTMLCode.Replace(ControlChars.Cr, "")
            HTMLCode = HTMLCode.Replace(ControlChars.Lf, "")
            ' Collapsing all whitespace runs to one space here means later patterns can rely on
            ' single spaces between tag parts.
            HTMLCode = System.Text.RegularExpressions.Regex.Replace(HTMLCode, "\s+", " ")
            HTMLCode = System.Text.RegularExpressions.Regex.Replace(HTMLCode, "<head.*?</head>", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            HTMLCode = System.Text.RegularExpressions.Regex.Replace(HTMLCode, "<script.*?</script>", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            ' Only the exact separator div becomes a line break; it must run before the two
            ' div-stripping patterns below, which would otherwise remove it.
            HTMLCode = System.Text.RegularExpressions.Regex.Replace(HTMLCode, "<DIV class=sep></DIV>", Environment.NewLine, System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            HTMLCode = System.Text.RegularExpressions.Regex.Replace(HTMLCode, "</( )*div([^>])*>", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            HTMLCode = System.Text.RegularExpressions.Regex.Replace(HTMLCode, "<( )*div([^>])*>", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)

            'Replace special characters like &, <, >, " etc.
            Dim sBuilder As New System.Text.StringBuilder(HTMLCode)
            Dim aryRegExPattern As String() = New String() {"&nbsp;", "&amp;", "&quot;", "&lt;", "&gt;", "&reg;", "&copy;", "&bull;", "&trade;"}
            Dim aryReplaceString As String() = New String() {" ", "&", """", "<", ">", "Â®", "Â©", "â€¢", "â„¢"}

            ' The two arrays are paired by index, so an entity added to one array needs its
            ' replacement at the same position in the other.
            For i As Integer = 0 To aryRegExPattern.Length - 1
                sBuilder.Replace(aryRegExPattern(i), aryReplaceString(i))
            Next
            sBuilder.Replace("<br>", "\n<br>")
            sBuilder.Replace("<br ", "\n<br ")
            sBuilder.Replace("<p ", "\n<p ")

            ' Line-break tags are turned into newlines before the general tag strip below, so the
            ' breaks they stand for are not lost.
            HTMLCode = StringHelper.ReplaceBRToNewline(sBuilder.ToString())
            'Remove HTML tags like <br>, <p>, <span>, <div> etc.
            HTMLCode = System.Text.RegularExpressions.Regex.Replace(HTMLCode, "<\/?(?=i|b|u|sup|sub|ol|ul|li|br|h2|h3|h4|h5|span|div|p|a|img|blockquote|I|B|U|SUP|SUB|OL|UL|LI|BR|H2|H3|H4|H5|SPAN|DIV|P|A|IMG|BLOCKQUOTE)[^>]*\>", "", System.Text.RegularExpressions.RegexOptions.Compiled)
            DecodedString = HTMLCode
        Catch ex As Exception
            LogData(ex)
        End Try
        Return DecodedString
    End Function

#Region "Context menu"

    Private Sub mnuCopyLastMessage_Click(sender As System.Object, e As System.EventArgs) Handles mnuCopyLastMessage.Click

        Try
            ' The last message is located by ICHAT_DESIGN for the active chat; when none is found
            ' or it has no text, nothing is copied. Errors here are ignored without logging.
            Dim ExtendsArg = GetExtendsArg()
            Dim lastMsgElement = ICHAT_DESIGN.GetLastMessageElement(Me, ExtendsArg)
            If lastMsgElement Is Nothing Then Exit Sub
            Dim lastMsg = lastMsgElement.InnerText

            If String.IsNullOrEmpty(lastMsg) Then Exit Sub
            Clipboard.SetText(lastMsg)
            SelectElemntText(lastMsgElement.DomElement)
        Catch ex As Exception
        End Try

    End Sub
    Private Function GetFirstMessageDiv(ByVal xArg As ExtendsChatArgs) As HtmlElement
        Return ICHAT_TABS.GetFirstMessageDiv(Me, xArg)

    End Function
    Private Function GetGalleryFirstMessageDiv(ByVal xArg As ExtendsChatArgs) As HtmlElement
        Return ICHAT_TABS.GetGalleryFirstMessageDiv(Me, xArg)

    End Function

    Private Sub mnuPrintSelected_Click(sender As System.Object, e As System.EventArgs) Handles mnuPrint.Click

        Try

            ' With no selection, the browser's full print dialog opens; otherwise only the
            ' selected HTML goes to frmMain.PrintMessage.
            Dim htmlrange As mshtml.IHTMLTxtRange = DirectCast(DirectCast(webChat.Document.DomDocument, mshtml.IHTMLDocument2).selection.createRange(), mshtml.IHTMLTxtRange)
            If htmlrange.text Is Nothing Then
                webChat.ShowPrintDialog()
            Else
                frmMain.PrintMessage(htmlrange.htmlText)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

#End Region
#Region "Event"

    Private Sub ChatMaster_KeyDown(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Ctrl+W closes the active conversation.
        If e.Control AndAlso e.KeyCode = Keys.W Then

            CloseChat(GetExtendsArg, False)
        End If
    End Sub

#End Region
#Region "History Menu"
    ''' <summary>
    ''' Clears the check marks in both copies of the history period menu (the items ending in 1 form
    ''' the second set), so that the caller can check a single entry afterwards.
    ''' </summary>
    Private Sub UnCheckHistoryMenu()
        mnuAllLog.Checked = False
        mnuYesterday.Checked = False
        mnuToday.Checked = False
        mnuLast1Month.Checked = False
        mnuLast3Days.Checked = False
        mnuLast7Days.Checked = False
        mnuLast3Months.Checked = False

        mnuAllHistory.Checked = False
        mnuYesterday1.Checked = False
        mnuToday1.Checked = False
        mnuLast1Month1.Checked = False
        mnuLast3Days1.Checked = False
        mnuLast7Days1.Checked = False
        mnuLast3Months1.Checked = False
    End Sub
#End Region
    Public Sub CloseChatBottomForms()
        Try
            If Util.ChatBottomForms IsNot Nothing Then
                ' Each pass takes whatever key is first, removes it from Util.ChatBottomForms and
                ' then closes that notification, so the loop runs until the collection is empty;
                ' any exception ends the loop and is ignored.
                While Util.ChatBottomForms.Keys.Count > 0
                    Dim key As String = CStr(Util.ChatBottomForms.Keys.Cast(Of Object)().ElementAtOrDefault(0))
                    Dim notification As MessageNotification = CType(Util.ChatBottomForms(key), MessageNotification)
                    Util.ChatBottomForms.Remove(key)
                    notification.Close()
                End While
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub MoveScroll(ByVal xArg As ExtendsChatArgs)
        Try

            ' The page script returns "n" when the chat view is not at its bottom; in that case
            ' the saved position xArg.ScrollBot is restored instead of jumping to the end.
            Dim res As String = CStr(webChat.Document.InvokeScript("checkscrollwindowatbottom", New String() {xArg.Key}))
            If res = "n" Then
                SetScrollTopToXrg(xArg, xArg.ScrollBot)
            Else
                ScrollToBottom(xArg, False)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Private Sub ChatMaster_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            ' When the splitter has moved above the form's top while the send panel is taller than
            ' 100 pixels, the split is reset to 90 so the chat view stays reachable.
            If SplitterEX1.Location.Y < 0 AndAlso pnlSendContainer.Height > 100 Then SplitterEX1.SplitPosition = 90

            If xArg IsNot Nothing AndAlso Not xArg.IsBlinkingArrow Then SetScrollPosition(xArg)
            SetSearchStatusLocation()
            ' ChatPanel.Tag records the last state: "Max", "Min", or empty for normal. Going from
            ' minimized to normal with CHAT_BOTTOM set closes the bottom notification forms.
            If WindowState = FormWindowState.Maximized Then
                ChatPanel.Tag = "Max"
                Try

                    ' chatshown is set only in ChatMaster_Shown, so the scroll is not moved before
                    ' the window has first appeared.
                    If _loaded AndAlso xArg.chatshown AndAlso Not xArg.IsBlinkingArrow Then MoveScroll(xArg)
                Catch ex As Exception


                End Try
            ElseIf WindowState = System.Windows.Forms.FormWindowState.Normal Then
                If ChatPanel.Tag = "Min" AndAlso CHAT_BOTTOM Then
                    Me.CloseChatBottomForms()
                End If
                Try
                    If _loaded AndAlso xArg.chatshown AndAlso Not xArg.IsBlinkingArrow Then MoveScroll(xArg)
                Catch ex As Exception
                End Try
                ChatPanel.Tag = String.Empty
                ChatPanel.Invalidate()
            ElseIf WindowState = System.Windows.Forms.FormWindowState.Minimized Then
                ' A window minimized from maximized keeps "Max", so restoring it does not count as
                ' a return from "Min" and the notifications stay open.
                If ChatPanel.Tag <> "Max" Then ChatPanel.Tag = "Min"
            End If
            Try
                If VIDEOCALL Then
                    If xArg.vpnl Is Nothing Then Exit Sub
                    ' Splits the width beyond 200 pixels evenly between left and right padding; a
                    ' 1000-pixel form gives 400 on each side.
                    xArg.vpnl.Padding = New System.Windows.Forms.Padding(((Me.Width - 200) / 2), 5, ((Me.Width - 200) / 2), 5)

                End If
            Catch ex As Exception
            End Try
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#Region "Message Presets"
    Public Sub SendPresetMessage(ByVal shortcutkey As String)
        Try
            ' An unknown shortcut key yields no preset and nothing happens.
            Dim presetmsg As PresetMessage = Actions.GetPresetMessage(shortcutkey)
            If presetmsg Is Nothing Then Exit Sub
            ' InstantSend is "Yes" in any case (Settings stores it as ChangeEnglishText gives it, lower case).
            If Not String.IsNullOrEmpty(presetmsg.InstantSend) AndAlso presetmsg.InstantSend.Equals("Yes", StringComparison.OrdinalIgnoreCase) Then
                If txtSend.ReadOnly Then Exit Sub

                ' The user's draft is saved before the instant send and restored afterwards, with
                ' the caret at its end, so the preset is sent without losing what was typed.
                Dim currMsg As String = txtSend.Text
                Send(presetmsg.PresetMsg, "", False)
                txtSend.Text = currMsg
                txtSend.SelectionStart = txtSend.Text.Length
            Else
                If Not txtSend.ReadOnly Then

                    ' A non-instant preset is appended to the draft rather than replacing it, and
                    ' a read-only send box is left unchanged.
                    txtSend.AppendText(presetmsg.PresetMsg)
                End If
                Me.SetSendFocus()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ShowPresetMsgInMenu()
        Try
            ' The submenu is rebuilt from stored presets on every call. If the preset list is
            ' Nothing, the method exits before adding the settings entry and the submenu stays
            ' empty.
            mnuPresetMessages.DropDownItems.Clear()
            Dim msgs As List(Of PresetMessage) = Actions.GetPresetMessages()
            If msgs Is Nothing Then
                Exit Sub
            End If
            For Each msg As PresetMessage In msgs
                mnuPresetMessages.DropDownItems.Add(New DynamicToolStripMenuItem(msg.ShortcutKey, msg.PresetMsg, msg.InstantSend, AddressOf PresetMsg_click))
            Next
            ' The separator is added only when at least one preset exists; the settings entry is
            ' always the last item.
            If mnuPresetMessages.DropDownItems.Count > 0 Then mnuPresetMessages.DropDownItems.Add(New System.Windows.Forms.ToolStripSeparator)
            mnuPresetMessages.DropDownItems.Add(New DynamicToolStripMenuItem("", ChangeLanguageForText("Preset Settings"), "", AddressOf Settings_click))

        Catch ex As Exception
            LogData("ShowPresetMsgInMenu", ex)
        End Try
    End Sub

#End Region
#Region "Audio record"
    Private Function GetAudioFileName() As String
        Dim filename As String
        Try
            ' HH is the 24-hour clock. A clip saved at 14:05:09 ends in _140509.wav. The invariant
            ' culture keeps ':' as the separator that Replace removes.
            filename = "Audio_" & Now.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "_" & Now.ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture).Replace(":", "") & ".wav"
        Catch ex As Exception
            LogData("GetAudioFileName", ex)
        End Try
        Return filename
    End Function
    Private Sub AudioRec_click(ByVal xArg As ExtendsChatArgs)
        Try
            Dim SaveToPath As String = System.IO.Path.Combine(FILE_PATH, "Audios")
            ' xArg.audiorec toggles per chat between start and stop; both branches use the same
            ' MCI alias recsound, so only one recording can be open at a time.
            If Not xArg.audiorec Then
                xArg.audiorec = True
                ' The MCI device is opened and then told to record; the button image turns green
                ' to show recording.
                mciSendString("open new Type waveaudio Alias recsound", "", 0, Nothing)
                mciSendString("record recsound", "", 0, Nothing)
                picAudioRec.Image = My.Resources.add_rec_green3
            Else
                ' Stopping pauses the device, saves it under FILE_PATH\Audios with a time-stamped
                ' name, and only then closes it, since closing the alias discards the unsaved
                ' recording.
                mciSendString("pause recsound ", "", 0, Nothing)
                picAudioRec.Image = My.Resources.add_rec_g4
                Filez = SaveToPath & "\" & GetAudioFileName()
                mciSendString("save recsound """ & Filez & """", "", 0, Nothing)
                mciSendString("close recsound ", "", 0, Nothing)
                ' The saved file is handed to WaitFileWithCaptionAndSend before the flag is
                ' cleared for the next recording.
                WaitFileWithCaptionAndSend(Filez)
                xArg.audiorec = False

            End If
            ' The tool icons are redrawn after both branches so the record button matches the new
            ' state.
            DisplayChatToolIcons(xArg, False)
            DisplayChatToolMoreIcons(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub


    Private Sub PresetMsg_click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim item As DynamicToolStripMenuItem = sender
        Try
            ' The clicked item's Tag is passed on as the preset's shortcut key.
            SendPresetMessage(item.Tag)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub Settings_click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            frmMain.ShowSettingsForm("Display", True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Icons"
    Public Sub ShowHidePhoto()
        ICHAT_TABS.ShowHidePhoto(Me)
    End Sub
#End Region

    Private Sub SearchChat(ByVal hide As Boolean)

        Try
            ' hide only enables or disables the up, down and view-log labels; the search panel
            ' itself is not hidden here.
            If hide Then
                lblSearchUp.Enabled = False
                lblSearchDown.Enabled = False
                lblViewLog.Enabled = False
            Else
                lblSearchUp.Enabled = True
                lblSearchDown.Enabled = True
                lblViewLog.Enabled = True
            End If

            If Not pnlSearch.Visible Then
                pnlSearch.Visible = True
                ' In gallery view the view-log and starred-message labels are taken off the panel;
                ' in normal view they are added back if missing. This check runs only when the
                ' panel is first made visible.
                If Not GetExtendsArg.GalleryView = GalleryType.None Then
                    pnlSearch.Controls.Remove(lblViewLog)
                    pnlSearch.Controls.Remove(lblStarredMsg)
                Else
                    If Not pnlSearch.Contains(lblViewLog) Then
                        pnlSearch.Controls.Add(lblViewLog)
                        pnlSearch.Controls.Add(lblStarredMsg)
                    End If
                End If

                pnlSearch.BringToFront()
            End If
            If pnlSearch.Visible Then txtSearchLog.Focus()

        Catch ex As Exception
            LogData("HideSearchIcons" & ex.Message)
        End Try
    End Sub

    Private Sub txtSearchLog_KeyUp(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles txtSearchLog.KeyUp
        Try
            ' Escape is ignored here and handled elsewhere.
            If e.KeyCode = Keys.Escape Then Exit Sub
            ' lblSearchUp.Enabled acts as the current state, so the buttons change only when the
            ' box goes from empty to non-empty or back; emptying it also clears highlights.
            If txtSearchLog.Text.Equals("") AndAlso lblSearchUp.Enabled Then
                SearchChat(True)
                ClearHighlightText(False)
            ElseIf Not txtSearchLog.Text.Equals("") AndAlso Not lblSearchUp.Enabled Then
                SearchChat(False)

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtSearchLog_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtSearchLog.TextChanged
        If String.IsNullOrEmpty(txtSearchLog.Text) Then
            ' Shows the grey placeholder colour while the box is empty; the colour is not reset
            ' here when text is typed.
            txtSearchLog.ForeColor = System.Drawing.Color.FromArgb(148, 148, 147)
        End If
    End Sub


    Private Sub SplitterEX1_MouseMove(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles SplitterEX1.MouseMove
        HideMoreIcon()
    End Sub

    Private Sub pnlChatTool_MouseLeave(sender As Object, e As System.EventArgs) Handles pnlChatTool.MouseLeave
        HideMoreIcon()
    End Sub
    Private Sub HideMoreIcon()
        ' Only applies when the toolbar is hidden and the expanded icon panel is open; it
        ' collapses back to the More button.
        If Not SHOW_TOOLBAR AndAlso pnlMoreIcons.Visible Then
            pnlMoreIcons.Visible = False
            picMore.Visible = True
            ' During a voice call or call request the voice-chat icon is redrawn from the chat's
            ' current VoiceChatTag.
            If VOICECALL OrElse CALLREQUEST Then
                Dim xArg = GetExtendsArg()
                ChangeVoicechatImage(xArg, xArg.VoiceChatTag, False)

            End If
        End If
    End Sub
    Public Sub ShowHistoryMenu(ByVal xArg As ExtendsChatArgs)
        ICHAT_TABS.ShowHistoryMenu(Me, xArg)
    End Sub
    Private Sub TmrAutoCopy_Tick(sender As System.Object, e As System.EventArgs) Handles TmrAutoCopy.Tick
        Try

            ' Works as a one-shot timer: it clears the chat body's tooltip if the browser still
            ' exists, then disables itself.
            If Not IsWebBrowserDisposed(True) Then
                webChat.Document.Body.SetAttribute("title", "")
            End If
            TmrAutoCopy.Enabled = False
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Public Sub SetSendFocus(Optional ByVal isFocus As Boolean = False)

        Try
            ' Focus moves to the send box unless the main window's search box has focus; isFocus
            ' set to True forces it anyway.
            If Not frmMain.SearchFocusExists() Or isFocus Then
                txtSend.Focus()
            End If
        Catch ex As Exception

            LogData(ex)
        End Try
    End Sub

    Private Sub ChatMaster_Shown(sender As Object, e As System.EventArgs) Handles Me.Shown
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            ' Marks the chat as shown so Resize can begin adjusting its scroll position.
            xArg.chatshown = True
            ' Turns a Nothing CHAT_POPUP into an empty string so the ToUpper call below cannot
            ' fail.
            If String.IsNullOrEmpty(Modcommon.CHAT_POPUP) Then Modcommon.CHAT_POPUP = String.Empty
            ScrollToBottom(xArg, False)
            ' The Open flag is consumed once: focus is taken only on the first showing of a newly
            ' opened chat and only while the client is active.
            If xArg.Open AndAlso ExClient.Client().IsActive Then SetSendFocus()
            xArg.Open = False

            ' In "Non-Disturb Display" mode without the default view, the send box colour is left
            ' unchanged.
            If Modcommon.CHAT_POPUP.ToUpper() = "Non-Disturb Display".ToUpper() AndAlso Not DEFAULTVIEW Then
                Exit Sub
            End If
            If Not Me._txtSend.Text.Equals("") AndAlso Me.webChat.Document.BackColor = ColorTranslator.FromHtml("#fdfafa") Then
                ' Builds a hex colour from the chat background; R=253, G=250, B=250 gives
                ' "#fdfafa".
                Me._txtSend.BackColor = ColorTranslator.FromHtml(String.Format("#{0:x2}{1:x2}{2:x2}", _chatBackColor.R, _chatBackColor.G, _chatBackColor.B))
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub pnlChatToolContainer_Click(sender As System.Object, e As System.EventArgs) Handles pnlChatToolContainer.Click
        Try

            ' Only when the document still shows the chat's highlight colour in default view does
            ' a click make this tab active and reset the background to white.
            If Me.webChat.Document IsNot Nothing AndAlso Me.webChat.Document.BackColor = _chatBackColor AndAlso DEFAULTVIEW Then
                ICHAT_TABS.ChangeActiveTab(Me._sendKey.BareJid.ToString, False, False)
                ChangeBackgroundforChat(Color.White)
            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub SaveChatSize()
        Try
            ' Sizes are not saved while minimized, because the form's bounds at that moment do not
            ' reflect a usable window.
            If WindowState = FormWindowState.Minimized Then Exit Sub
            Dim settingList As New List(Of Settings)
            Dim maxStatus As String = "N"
            If WindowState = System.Windows.Forms.FormWindowState.Maximized Then
                maxStatus = "M"
            End If

            ' Every global is compared with its string form and updated only on change, so only
            ' changed values are written; a width of 800 against a stored "780" adds one ChatWidth
            ' entry.
            If Not Modcommon.CHAT_MAX.Equals(maxStatus) Then
                Modcommon.CHAT_MAX = maxStatus
                settingList.Add(New Settings With {.Type = "ChatMax", .Value = maxStatus})
            End If

            ' Position and size are recorded only in the normal state, so a maximized window keeps
            ' the last restored bounds for later use.
            If Not Modcommon.CHAT_TOP.Equals(CStr(Me.Top)) AndAlso maxStatus = "N" Then
                Modcommon.CHAT_TOP = Me.Top
                settingList.Add(New Settings With {.Type = "ChatTop", .Value = Modcommon.CHAT_TOP})
            End If

            If Not Modcommon.CHAT_LEFT.Equals(CStr(Me.Left)) AndAlso maxStatus = "N" Then
                Modcommon.CHAT_LEFT = Me.Left
                settingList.Add(New Settings With {.Type = "ChatLeft", .Value = Modcommon.CHAT_LEFT})
            End If


            If Not Modcommon.CHAT_WIDTH.Equals(CStr(Me.Width)) AndAlso maxStatus = "N" Then
                Modcommon.CHAT_WIDTH = Me.Width
                settingList.Add(New Settings With {.Type = "ChatWidth", .Value = Modcommon.CHAT_WIDTH})
            End If


            If Not Modcommon.CHAT_HEIGHT.Equals(CStr(Me.Height)) AndAlso maxStatus = "N" Then
                Modcommon.CHAT_HEIGHT = Me.Height
                settingList.Add(New Settings With {.Type = "ChatHeight", .Value = Modcommon.CHAT_HEIGHT})
            End If

            If settingList.Count > 0 Then
                Modcommon.OMDB.SaveSettings(settingList)

            End If
            ' The maximize button image and tag are updated only while the form is visible, after
            ' the settings have already been saved.
            If Not Me.Visible Then Exit Sub
            If WindowState = System.Windows.Forms.FormWindowState.Maximized Then
                Me.lblMax.Image = My.Resources.restore
                Me.lblMax.Tag = "Max"
            Else
                Me.lblMax.Image = My.Resources.max1
                Me.lblMax.Tag = "Restore"
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    Private Sub CheckWindowLocation()
        Try

            ' A maximized chat skips the check. Otherwise, if the current location fails
            ' IsValidWinLocation, the check runs again on the saved CHAT_LEFT and CHAT_TOP with
            ' the flag set to True.
            If CHAT_MAX = "M" Then Exit Sub
            If Not IsValidWinLocation(Me.Location, False) Then IsValidWinLocation(New Point(CHAT_LEFT, CHAT_TOP), True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
