' Handles the chat send box. SendChatMessage works in one of two modes. When the argument holds an
' edit message id, it rewrites that message's HTML in the chat browser, logs the edit, and either
' sends it live or stores it offline. Otherwise it passes the text to Send as a new message.
' txtsend_KeyDown routes each keystroke to a Ctrl shortcut, a paste rule, chat command or
' @-mention handling, Enter-to-send, Escape, or a throttled "composing" notification. Handlers
' shared across calls include txtSend, _replyControl, _chatCommand, _iChatArgType, _validCommand
' and _chatInterval. The remaining methods delete the word before the caret, build channel names,
' wire RDVC events and reset the voice and video call UI.
Imports System.Text.RegularExpressions
Imports System.Text.RegularExpressions.RegexOptions
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.advanced.chatstates
Imports OM.ChatCommands
Imports OM.Common
Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "Declarations"
#End Region

    ''' <summary>
    ''' Send Chat Message
    ''' </summary>
    ''' <param name="xArg">Accepts all types of chatargs</param>
    ''' <remarks></remarks>
    Public Sub SendChatMessage(ByVal xArg As Object)
        Try

            ' Only a Nothing text stops here; an empty string still continues, so an empty edit or
            ' an empty new send reaches the code below.
            If txtSend.Text Is Nothing Then
                Exit Sub
            End If

            Dim content As String = txtSend.Text
            ' xArg is late-bound, so every member access is resolved at run time. A non-empty
            ' _editmsgid selects the edit path. A Nothing id makes Equals throw, and the outer
            ' Catch logs it.
            If Not xArg._editmsgid.Equals("") Then
                Dim LAsttatus As Boolean = False
                ' If the text is unchanged from the message being edited, nothing is resent; the
                ' edit is simply cancelled.
                If xArg._editcontent.Equals(txtSend.Text) Then
                    If xArg.IsEdit = True Then
                        xArg.IsEdit = False
                    End If
                    CancelEditMessage()
                    Exit Sub
                End If

                ' The element id must contain "_", and the part after the first one is the message
                ' id. For example, "m_123" gives "123". An id with no underscore throws
                ' IndexOutOfRange into the Catch.
                Dim originalid As String = xArg._editmsgid.Split("_")(1)
                Dim doc As HtmlElement = webChat.Document.GetElementById(xArg._editmsgid)
                ' The bubble's current inline style gets the color from _ccolor appended and its
                ' border removed, before the design styles are applied at the styling step.
                Dim ostyle As String = doc.Style + "; background-color:" & xArg._ccolor & "; border-style:none"
                If Modcommon.IsRTL(content, False) Then
                    LAsttatus = True
                End If
                ' The delivery bullet of the message lives under a separate element, for example
                ' "b_123".
                Dim status As HtmlElement = webChat.Document.GetElementById(String.Format("b_{0}", originalid))
                content = StringHelper.ReplaceAmpLT(content)
                content = StringHelper.ReplaceAmpGT(content)
                content = StringHelper.ReplaceAMP(content)
                'Convert SMILEY ICONS
                content = Modcommon.ReplaceEmojiSymbolToImage(content)
                'Added for forwarding message without script tag and modifications
                Dim finalcontent As String = content
                ostyle = Modcommon.ICHAT_DESIGN.GetChatStyles(ostyle)
                'This method is used only for verifying key words and styles are fromatted
                content = StringHelper.ReplaceToPRE(content, ostyle, LAsttatus)
                'Convert Links
                content = Pathing.ConvertUrlsToLinks(content)

                'Convert internal links
                content = Pathing.ConvertLocalPath(content)

                ' Process replaceing words in chat box and send
                content = PluginReplaceMessage.ReplaceMessage(content)
                content = StringHelper.ReplaceRegisteredSign(content)


                ' The first img inside the bullet is switched to the edited, not-yet-delivered
                ' look.
                If Not status Is Nothing Then
                    status.SetAttribute("className", "bullet edit_bullet")
                    status.GetElementsByTagName("img")(0).SetAttribute("className", "edit-non-delivered")
                End If
                doc.Style = ostyle
                ' Removes the selection highlight class that marked the bubble as being edited.
                doc.SetAttribute("classname", doc.GetAttribute("classname").Replace("select-message", ""))
                ChangeSendBoxBGForEdit(False)
                Dim chatname As String = ""
                ' The sender name must be read from the old inner HTML here, because the next line
                ' empties it.
                chatname = StringHelper.GetNameHtml(doc.InnerHtml)

                doc.InnerHtml = String.Empty
                Dim replyPresence As String = ""
                ' Reply text is normalised to symbols so its details can be parsed, then turned
                ' back into emoji images for display.
                If Not String.IsNullOrEmpty(xArg._replyMessage) Then
                    'For Unordered List Of Items in ICELL History Lookup case
                    xArg._replyMessage = StringHelper.ReplaceEmojiImgToSymbol(StringHelper.GetHtmlDocument(xArg._replyMessage))
                    Dim xReply As JsonMessageDetails = StringHelper.GetReplyMessageDetails(xArg._replyMessage, replyPresence)
                    If Not xReply Is Nothing Then
                        finalcontent = StringHelper.GetReplyJsonMessage(finalcontent, xReply.Displayname, xReply.Date, xReply.Message, xReply.IsFile, "", "", "", False, "")
                    End If
                    xArg._replyMessage = Modcommon.ReplaceEmojiSymbolToImage(xArg._replyMessage)
                End If
                Dim rmsg As String = xArg._replyMessage
                Dim imgSrc As String = xArg._replyMessage
                ' When replyPresence is "1", the reply is placed after the content as imgSrc.
                ' Otherwise it is placed before the content as rmsg. In both cases exactly one of
                ' the two stays non-empty.
                If replyPresence = "1" Then
                    rmsg = String.Empty
                Else
                    imgSrc = String.Empty
                End If
                Dim btspan As String = Modcommon.ICHAT_DESIGN.GetBubbleBulletMessage("", "edit_bullet", "", HtmlHelper.GetBulletImage("", "edit"), "edit-bubble-emotion")
                Dim nstatus As String = Modcommon.ICHAT_DESIGN.GetBubbleBulletMessage(originalid, "", "", HtmlHelper.GetBulletImage("", "non-delivered"), "")
                ' Bubble order: name, edit marker, reply text, new content, reply image, then a
                ' non-delivered bullet carrying the original id.
                doc.InnerHtml = chatname + btspan + rmsg + content + imgSrc + nstatus
                ' The acknowledgement status is inserted only once, guarded by the absence of an
                ' element such as "a_123".
                If xArg.IsActiveAcknowledgement AndAlso webChat.Document.GetElementById(String.Format("a_{0}", originalid)) Is Nothing Then
                    InsertAckStatus(xArg, "s-inactive", originalid, Modcommon.OMLOGDB.CTableName(Now), "ack-s-status", "", ExClient.Client().Displayname)
                End If
                ' Group chat edits are logged under the bare send key; every other type is logged
                ' under the recipient's user id.
                If xArg.MessageType = MessageType.groupchat Then
                    Actions.EditGroupChatLog(_sendKey.Bare, originalid, finalcontent, Now, False, xArg.IsActiveAcknowledgement)
                Else
                    Actions.EditLog(xArg.ToUser.UserId, originalid, finalcontent, True, False, False, xArg.IsActiveAcknowledgement)
                End If
                'Sending edit message when peer client login
                If (ExClient.Client().Authenticated AndAlso (Not (xArg.IsChatRoom AndAlso ExClient.Client().IsPeerClient))) Then
                    SendEditMessage(txtSend.Text, xArg._editmsgid, False)
                Else
                    If Not _replyControl Is Nothing Then
                        ' For the offline copy, replyPresence is taken from the reply control's
                        ' Tag, overriding the value produced while parsing the reply above.
                        replyPresence = CStr(_replyControl.Tag)
                    End If
                    ' Only one-to-one chats and chat rooms get an offline copy; other message
                    ' types are logged but not stored.
                    If xArg.MessageType = MessageType.chat Then
                        Actions.SaveOfflineMessage(Now, ExClient.Client().UserId, xArg.ToUser.UserId, xArg.ToUser.Name.ToString(), ExClient.Client().Displayname, originalid, finalcontent, "", "", "", "", True, False, False, False, "", "", "", "", "", 0L, "", True, "", "", "", False, "", True, False, replyPresence, False, False)
                    ElseIf xArg.IsChatRoom Then
                        Actions.SaveOfflineMessage(Now, ExClient.Client().UserId, 0L, xArg.Key, ExClient.Client().Displayname, originalid, finalcontent, "", "", "", "", True, False, False, False, "", "", "", "", "", 0L, "", True, "", "", "", True, "", True, False, replyPresence, False, False)
                    End If
                End If
                If xArg.IsGroupChat = False AndAlso xArg.IsChatRoom = False Then
                    ' Reads txtSend.Text before it is cleared below, so the recent tab shows the
                    ' edited text.
                    frmUsers.ChangeEditMessageinRecentTab(xArg.Key, txtSend.Text, ExClient.Client().Displayname)
                End If
                txtSend.Text = txtSend.Text.Replace(vbCrLf, "")
                txtSend.Clear()
                webChat.Invalidate()
                ' Emptying the edit id makes the next call take the new-message path.
                xArg._editmsgid = String.Empty
                PnlCancelEdit.Visible = False

            Else
                ' New-message path: the reply control's Tag carries the reply mode that is handed
                ' to Send.
                Dim replyPresence As String = String.Empty
                If Not _replyControl Is Nothing Then
                    replyPresence = CStr(_replyControl.Tag)
                End If
                ' The watermark placeholder must never be sent as message text.
                If txtSend.Text = _waterMarkText Then
                    txtSend.Text = ""
                End If
                Send("", replyPresence, False)
                If xArg.isFiledrop = True Then
                    xArg.isFiledrop = False
                    ClearWaterText()
                End If

                ' The reply preview is hidden only after Send has consumed its Tag.
                If Not _replyControl Is Nothing Then
                    HideReplyMessage()
                End If
                txtSend.Invalidate()
            End If


        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Evaluates to the text box ,to decide the necessary action to be taken
    ''' </summary>
    ''' <param name="sender">sender object </param>
    ''' <param name="e">KeyEventArgs e</param>
    ''' <remarks>Here, we handles the keys for various events</remarks>
    Private Sub txtsend_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtSend.KeyDown
        Try
            ' Ctrl-only shortcuts. Cases that Exit Sub consume the key; Exit Select and the V/C
            ' cases fall through to the command and typing logic below.
            If e.Control AndAlso Not e.Alt AndAlso Not e.Shift Then
                Select Case e.KeyCode
                    Case Keys.S
                        ' When FILE_BLOCK is set, Ctrl+S does not clip the screen and continues as
                        ' an ordinary key.
                        If FILE_BLOCK Then Exit Select
                        ScreenClipper(_sendKey.Bare)
                        Exit Sub
                    Case Keys.Tab
                        e.SuppressKeyPress = True
                        Exit Sub
                    Case Keys.G
                        If IsRemoteSharingRunning() Then
                            Exit Sub
                        End If
                        SendBuzzMessage()
                        e.SuppressKeyPress = True
                        Exit Sub

                    Case Keys.V
                        'Added for block paste option
                        If DISALLOW_PASTE Then
                            e.SuppressKeyPress = True
                            Exit Sub
                        ElseIf Clipboard.ContainsImage() AndAlso Not Clipboard.ContainsText Then
                            SendPrintScreen()
                            Exit Sub
                        ElseIf Clipboard.ContainsText Then
                            Dim txt As String = Clipboard.GetText(TextDataFormat.UnicodeText)
                            If Pathing.IsLocalPath(txt) Then
                                txt = Pathing.CopyLocalPath(txt)
                                Clipboard.SetText(txt, TextDataFormat.UnicodeText)
                            End If
                            Exit Select
                        End If
                    Case Keys.C
                        Clipboard.SetData(DataFormats.Text, txtSend.SelectedText)
                    ' Ctrl+Backspace deletes the whole word before the caret instead of one
                    ' character.
                    Case Keys.Back
                        RemoveWord(txtSend)
                        e.SuppressKeyPress = True
                        Exit Sub
                End Select
            End If

            If e.Shift AndAlso e.KeyCode = Keys.Insert Then
                'Added for block paste option
                If DISALLOW_PASTE Then
                    e.SuppressKeyPress = True
                    Exit Sub
                End If
            End If

            Dim txt_Message As String = txtSend.Text

            Dim chatWithAtCommand As Boolean

            ' Shift+2 and Ctrl+Alt+Q are the mention triggers. The Keys sums become numeric
            ' strings, and KeyData is converted the same way at the mention check so both sides
            ' compare as numeric text.
            Dim controlKeysChatAt As String() = {Keys.Shift + Keys.D2, Keys.Control + Keys.Alt + Keys.Q}

            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then
                Exit Sub
            End If
            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                Dim isAtCommand As Boolean = IsValidAtCommand()

                If controlKeysChatAt.Contains(CType(e.KeyData, String)) Then
                    Dim selTextUPToCursor As String = Strings.Left(txt_Message, txtSend.SelectionStart)
                    ' A mention starts only at the very start of the text or right after a space,
                    ' so a "@" inside a word such as an e-mail address does not open the user
                    ' list.
                    If String.IsNullOrEmpty(selTextUPToCursor) OrElse selTextUPToCursor.EndsWith(" ") Then
                        chatWithAtCommand = True
                    End If
                End If

                'If we are deleting @ symbol..at that time this value is assigned to FALSE
                If isAtCommand AndAlso e.KeyCode = Keys.Back AndAlso txt_Message.EndsWith("@") Then
                    isAtCommand = False
                End If

                'IF this condition is TRUE, we are going to show the UserList for at command
                If chatWithAtCommand OrElse (isAtCommand AndAlso (e.KeyCode <> Keys.Space OrElse
                                                (lstUserArg.Visible AndAlso e.KeyCode = Keys.Space))) Then
                    chatWithAtCommand = True

                    ' An empty box is treated as "@" locally so the command parser sees a mention
                    ' trigger; the text box itself is unchanged.
                    If String.IsNullOrEmpty(txt_Message) Then txt_Message = "@"

                End If
            End If
            ACTIVECHAT_KEY = CType(xArg.Key, String)

            If IsValidChatCommand() OrElse chatWithAtCommand Then

                If e.Control AndAlso e.KeyCode = Keys.Return Then
                    HandleAllowEnter(xArg, False)
                    Exit Sub
                ElseIf e.KeyCode = Keys.Return AndAlso Not lstUserArg.Visible _
              AndAlso Not lstBooleanArg.Visible Then
                    Dim iMessage As String = txtSend.Text

                    If CommandService.ProcessChatCommand(xArg.Key, iMessage) Then
                        If Not iMessage.Equals("/e") Then
                            txtSend.Text = String.Empty
                            xArg.SendBox = String.Empty
                        End If
                        _chatCommand = String.Empty
                        _iChatArgType = Nothing
                        _validCommand = False
                        HideChatCommandControls()
                        e.SuppressKeyPress = True
                        Exit Sub
                    End If
                Else

                    Dim commandName As String

                    Dim iChatArgType() As ChatCommandArgs

                    If CommandService.IsValidCmd(xArg.Key, txt_Message, chatWithAtCommand, commandName, iChatArgType) Then
                        _validCommand = True
                        ' Argument types are reset and reassigned only when the command name
                        ' changes, so repeated keystrokes within one command keep the chosen
                        ' state.
                        If Not _chatCommand.Equals(commandName) Then
                            _chatCommand = commandName
                            _iChatArgType = Nothing

                            If Not iChatArgType Is Nothing Then
                                AssignChatArgType(iChatArgType)
                            End If
                        End If

                        ' Commands with arguments hand the key to KeyDownProcess; a False result
                        ' suppresses the keypress.
                        If Not _iChatArgType Is Nothing AndAlso _iChatArgType.Count > 0 Then
                            If Not KeyDownProcess(e) Then
                                e.SuppressKeyPress = True
                            End If
                            Exit Sub
                        End If
                    End If

                End If

            End If
            ' Reaching here means no argument-driven command owns this key.
            _validCommand = False
            Dim isCommand As String = String.Empty
            ' Ctrl+Enter and Shift+Enter call HandleAllowEnter with False, while plain Enter
            ' passes True.
            If e.Control Then
                Select Case e.KeyCode
                    Case Keys.Enter
                        HandleAllowEnter(xArg, False)
                        Exit Sub
                    Case Keys.NumPad6

                        SearchChat(True)
                        Exit Sub
                End Select
            ElseIf e.Shift Then
                Select Case e.KeyCode
                    Case Keys.Enter
                        HandleAllowEnter(xArg, False)
                        Exit Sub
                End Select
            Else
                Select Case e.KeyCode
                    ' Escape priority: first close an open reply preview, then close the chat if
                    ' no edit is in progress, otherwise cancel the edit.
                    Case Keys.Escape
                        If Not _replyControl Is Nothing Then
                            HideReplyMessage()
                        ElseIf xArg._editmsgid.Equals("") Then
                            CloseChat(xArg, True)
                        Else
                            CancelEditMessage()
                        End If
                    Case Keys.Back
                        If Not _validCommand Then
                            If IsValidEndWithAtCommand() OrElse Not StringHelper.IsValidAtCommand(txtSend.Text) Then
                                HideChatCommandControls()
                            End If

                        End If

                    Case Keys.Delete
                        ' Delete with the whole text selected empties the box, so the command
                        ' controls are hidden.
                        If txtSend.SelectionLength = txtSend.Text.Length Then
                            HideChatCommandControls()
                        End If

                    Case Keys.Enter
                        HandleAllowEnter(xArg, True)

                    Case Else
                        If e.KeyCode = Keys.Escape Then
                            Exit Sub
                        End If
                        ' Composing throttle: -1 is treated as 0. A notification is sent only when
                        ' the counter is 0 or above 4, and the counter is then set to 1, so values
                        ' 1 to 4 suppress further notifications. The timer is restarted on every
                        ' key.
                        If _chatInterval = -1 Then
                            _chatInterval = 0
                        End If
                        If _chatInterval = 0 OrElse _chatInterval > 4 Then
                            _chatInterval = 1
                            SendChatNotification(xArg, Chatstate.composing)
                        End If
                        StartChatStateTimer()

                End Select
            End If


        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub
    Private Sub RemoveWord(ByVal box As TextBox)
        Try
            ' Finds, within the text up to the caret, the last word together with any trailing
            ' non-word characters. For "hello world  " with the caret at 13, the match starts at 6
            ' with length 7, leaving "hello ". Text after the caret is kept.
            Dim rex As New Regex("(^\W)?\w*\W*$", Compiled)
            Dim m As Match = rex.Match(box.Text, 0, box.SelectionStart)
            If m.Success Then
                box.Text = box.Text.Remove(m.Index, m.Length)
                ' Setting Text moves the caret, so it is put back at the start of the removed
                ' span.
                box.SelectionStart = m.Index
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Group chats and rooms use "key^id"; one-to-one chats use "ownId^peerId^id". The unique
    ''' suffix keeps repeated calls distinct.
    ''' </summary>
    Public Function GetUniqueChannelname() As String
        Dim channelName As String
        Dim xArg As ExtendsChatArgs = GetExtendsArg()
        If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
            channelName = xArg.Key & "^" & OM.Common.Func.GetUniqueAlphaNumericID()
        Else
            channelName = ExClient.Client().UserId & "^" & xArg.ToUser.UserId & "^" & OM.Common.Func.GetUniqueAlphaNumericID()
        End If
        Return channelName

    End Function
    ''' <summary>
    ''' Each call adds another subscription for all six RDVC events. RemoveRDVChandler removes one
    ''' subscription per event, so the two calls must be paired.
    ''' </summary>
    Public Sub ADDRDVChandler(ByVal xArg As ExtendsChatArgs)

        Try
            AddHandler xArg.RDVC.OnMuteMic, AddressOf OnMuteMicIcon
            AddHandler xArg.RDVC.OnVoiceChatCall, AddressOf OnVoiceChatcall
            AddHandler xArg.RDVC.VoiceOrVideoTerminate, AddressOf OnVoiceVideoTerminate
            AddHandler xArg.RDVC.UserJoinVoicechat, AddressOf OnUserJoinedVoiceChat
            AddHandler xArg.RDVC.UserLeftVoicechat, AddressOf OnUserLeftVoicechat
            AddHandler xArg.RDVC.rdclose, AddressOf OnRemoteDesktopClose
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Does nothing when RDVC is Nothing, and swallows any exception without logging it.
    ''' </summary>
    Private Sub RemoveRDVChandler(ByVal xArg As ExtendsChatArgs)
        Try
            If xArg.RDVC Is Nothing Then Exit Sub
            RemoveHandler xArg.RDVC.OnMuteMic, AddressOf OnMuteMicIcon
            RemoveHandler xArg.RDVC.OnVoiceChatCall, AddressOf OnVoiceChatcall
            RemoveHandler xArg.RDVC.VoiceOrVideoTerminate, AddressOf OnVoiceVideoTerminate
            RemoveHandler xArg.RDVC.UserJoinVoicechat, AddressOf OnUserJoinedVoiceChat
            RemoveHandler xArg.RDVC.UserLeftVoicechat, AddressOf OnUserLeftVoicechat
            RemoveHandler xArg.RDVC.rdclose, AddressOf OnRemoteDesktopClose
        Catch ex As Exception

        End Try
    End Sub
    Public Sub CloseVoicechatinGC(ByVal xArg As ExtendsChatArgs)

        Try


            ' Only the "RE", "G" and "R" voice chat tags are handled. Without an RDVC only the
            ' icon is reset. With one, the popup is closed and VOICECALL is cleared only when
            ' CheckUsersInChannel(True) returns False.
            If xArg.VoiceChatTag.Equals("RE") OrElse xArg.VoiceChatTag.Equals("G") _
                    OrElse xArg.VoiceChatTag.Equals("R") Then
                If xArg.RDVC Is Nothing Then
                    ChangeVoicechatImage(xArg, "", False)
                End If

                If Not xArg.RDVC Is Nothing AndAlso Not xArg.RDVC.CheckUsersInChannel(True) Then
                    ChangeVoicechatImage(xArg, "", False)
                    xArg.RDVC.DeActivatePopup()
                    VOICECALL = False
                    ToolTip1.SetToolTip(picVoiceChat, ChangeLanguageForText("Voice Call"))
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the voice case, the video icon, VIDEOCALL flag and tooltip are reset unconditionally.
    ''' </summary>
    Public Sub CloseVideochatinGC(ByVal xArg As ExtendsChatArgs)
        Try
            ChangeVideochatImage(xArg, "", False)
            VIDEOCALL = False
            ToolTip1.SetToolTip(picVideoChat, ChangeLanguageForText("Video Call"))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub OnVoiceVideoTerminate()
        Try
            ' BeginInvoke queues VoiceVideoTerminate on the form's UI thread and returns
            ' immediately; any exception from the queuing is swallowed.
            Me.BeginInvoke(New MethodInvoker(AddressOf Me.VoiceVideoTerminate))
        Catch ex As Exception

        End Try
    End Sub
End Class
