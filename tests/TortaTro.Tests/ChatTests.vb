Imports System.Reflection
Imports System.Windows.Forms
Imports TortaTro
Imports OM.User
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.iq

' Chatting: chat windows and tabs, messages, commands, group chats, emoji. The page has no engine here, so the
' HTML the program hands to the page (ICHAT_TABS.AppendHtml) is what the tests read, and what the client
' writes to its server connection (a socket of the test) is what the other side would get.
Public Class ChatTests
    Implements IDisposable

    ' Each test's chat windows, emoji picker and connection are closed after it.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Forms are gathered from three places, because a chat form can be open and also
        ' registered in one of the dictionaries. Distinct disposes each one only once, and the
        ' IsDisposed check skips forms that closing an earlier one has already disposed.
        Dim forms As New List(Of Form)(Application.OpenForms.OfType(Of Form)().Where(Function(f) TypeOf f Is ChatMaster OrElse TypeOf f Is Emoji))
        forms.AddRange(Util.ChatForms.Values.OfType(Of Form)())
        forms.AddRange(Util.GroupChatForms.Values.OfType(Of Form)())
        For Each f In forms.Distinct()
            If Not f.IsDisposed Then f.Dispose()
        Next
        ' SignIn clears ChatForms but never GroupChatForms, so this is the only place the group
        ' chat registry is emptied between tests.
        Util.ChatForms.Clear() : Util.GroupChatForms.Clear()
        ' The preset test saves a preset through the settings form. Clearing it here keeps that
        ' preset away from later tests.
        Modcommon.CHAT_PRESET_MESSAGES = Nothing
        ' SignIn makes a new client and Wire for each test, so both are closed here. The bullet
        ' test calls this between its two sign-ins for the same reason.
        If ExClient.Client IsNot Nothing Then ExClient.Client.Close()
        If _wire IsNot Nothing Then _wire.Close()
    End Sub

    ' The program's chat tabs with the page's entry for new messages recorded ("key|html" per call).
    Private Class PageTabs
        Inherits BrowserChatTabs
        Implements IChatTabs
        ''' <summary>
        ''' Each AppendHtml call adds one entry, so a count taken before an action shows whether the
        ''' action drew anything on the page.
        ''' </summary>
        Public ReadOnly Html As New List(Of String)
        ''' <summary>
        ''' Because this re-implements IChatTabs.AppendHtml, calls made through the interface land
        ''' here instead of in the base class. The page therefore never needs an engine.
        ''' </summary>
        Public Shadows Sub AppendHtml(cMaster As ChatMaster, key As String, msg As String) Implements IChatTabs.AppendHtml
            Html.Add(key & "|" & msg)
        End Sub
        ''' <summary>
        ''' Joining with line feeds lets one Contains check cover every call. The "key|" prefixes
        ''' keep track of which chat each piece of HTML went to.
        ''' </summary>
        Public ReadOnly Property Text As String
            Get
                Return String.Join(vbLf, Html)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Shared, so the shared helpers can set it and the instance Dispose can close it. Each SignIn
    ''' replaces it with a fresh connection.
    ''' </summary>
    Private Shared _wire As Wire

    ' Signs "Me" (id 1) in with Ann (2) and Bob (3) in the roster, connected to a Wire, in the chosen design and view.
    Private Shared Function SignIn(Optional compact As Boolean = True, Optional tabbed As Boolean = False) As PageTabs
        TempDatabases("chat")
        ' ReceivedPresense and IsRosterEnd start as True, so incoming messages are handled at
        ' once. The waiting-message test sets ReceivedPresense to False to take the other path.
        Dim client As New OM.Client.XMPPClient() With {.UserId = 1, .Displayname = "Me", .MyJid = New Jid("1@chat.local/pc"), .ReceivedPresense = True, .IsRosterEnd = True}
        ExClient.Init(client)
        _wire = New Wire(client)
        Roster("chat.local/pc", "2|Ann", "3|Bob")
        Modcommon.COMPACT_CHAT_VIEW = compact
        Modcommon.DEFAULTVIEW = tabbed
        ' The design is cleared before SetChatView, so the view is chosen again from the compact
        ' and tabbed flags. The acknowledge test uses ICHAT_DESIGN right after sign-in.
        Modcommon.ICHAT_DESIGN = Nothing
        Modcommon.SetChatView()
        Dim tabs As New PageTabs()
        ' The tabs are installed before BrowserChatCollection.Init, so the collection starts with
        ' this recording object.
        Modcommon.ICHAT_TABS = tabs
        BrowserChatCollection.Init()
        Util.ChatForms.Clear()
        ' Acknowledgement and buzz are switched on for the /ack and buzz-icon tests.
        Modcommon.ENABLED_ACKNOWLEDGEMENT_MESSAGE = True : Modcommon.ENABLE_BUZZ = True
        ' The command registry is emptied and then filled again by SystemCommands.Init. That way
        ' /h, /n, /ack, /i and /remind are registered the same way in every test.
        OM.ChatCommands.CommandFactory.Clear()
        SystemCommands.Init()
        Return tabs
    End Function

    Private Shared Function OpenChat(userId As Integer) As ChatMaster
        ' In the tabbed view this returns the same ChatMaster for every partner, as the tabbed
        ' test checks with Assert.Same.
        Return Actions.OpenChatWindow(UserCollection.GetUser(userId), True, False)
    End Function

    ' Types text into the send box and presses a key, as the send box's key handler gets it.
    Private Shared Sub Press(chat As ChatMaster, text As String, key As Keys)
        chat.txtSend.Text = text
        ' The caret is put at the end of the text, as it is after typing. The command-key test
        ' sets it by hand for the same reason.
        chat.txtSend.SelectionStart = text.Length
        ' The handler is private, so it is reached by reflection. GetMethod matches names
        ' case-sensitively by default, so "txtsend_KeyDown" must keep exactly this casing. The
        ' preview handler later is named "txtSend_PreviewKeyDown".
        GetType(ChatMaster).GetMethod("txtsend_KeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(chat, {chat.txtSend, New KeyEventArgs(key)})
    End Sub

    ' A chat message from Ann handed to the program as the connection does.
    Private Shared Sub FromAnn(body As String, ParamArray attrs As String())
        ' A new id on each message keeps repeated messages apart, as in the auto-reply test, which
        ' sends two.
        Dim m As New OM.Packet.protocol.client.Message With {.Type = MessageType.chat, .From = New Jid("2@chat.local/pc"), .To = New Jid("1@chat.local/pc"), .Body = body, .Id = Guid.NewGuid().ToString("N")}
        ' attrs holds name/value pairs. An odd count makes attrs(i + 1) go past the end of the
        ' array.
        For i As Integer = 0 To attrs.Length - 1 Step 2
            m.SetAttribute(attrs(i), attrs(i + 1))
        Next
        Actions.ProcessMessage(ExClient.Client, m)
        ' Work the program posts to the message loop runs here, before the caller's asserts.
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub EnterSendsTheMessageAndThePageShowsItWithMyNameAndTime()
        Dim tabs = SignIn()
        Dim chat = OpenChat(2)
        ' The time is read both before and after sending. If the minute turns during the send
        ' (sent at 10:59:59, shown as 11:00), one of the two strings still matches.
        Dim sentAt As Date = Now
        Press(chat, "Hello <b>Ann</b>", Keys.Enter)
        Assert.Contains("2@chat.local|", tabs.Text)
        Assert.Contains(">Me <", tabs.Text)
        Assert.True(tabs.Text.Contains(sentAt.ToString("HH:mm")) OrElse tabs.Text.Contains(Now.ToString("HH:mm")))
        ' The page gets the text HTML-escaped: "<b>" appears as "&lt;b&gt;".
        Assert.Contains("Hello &lt;b&gt;Ann&lt;/b&gt;", tabs.Text)
        Assert.Equal("", chat.txtSend.Text)
        Dim sent As String = _wire.Sent()
        Assert.Contains("to=""2@chat.local", sent)
        ' The body goes out already HTML-escaped, and the XML escapes the ampersands again. So "<"
        ' travels as "&amp;lt;", not as "&lt;".
        Assert.Contains("<body>Hello &amp;lt;b&amp;gt;Ann&amp;lt;/b&amp;gt;</body>", sent)
    End Sub

    <Fact>
    Public Sub BlankMessageIsNeitherShownNorSent()
        Dim tabs = SignIn()
        Dim chat = OpenChat(2)
        ' The number of HTML entries before pressing Enter. An unchanged count means the blank
        ' text drew nothing.
        Dim shown As Integer = tabs.Html.Count
        Press(chat, "   ", Keys.Enter)
        Assert.Equal(shown, tabs.Html.Count)
        ' Only a body is ruled out. Other stanzas may still have been written.
        Assert.DoesNotContain("<body>", _wire.Sent())
    End Sub

    <Fact>
    Public Sub ReceivedMessageOpensTheChatAndTheBubbleViewShowsIt()
        Dim tabs = SignIn(compact:=False)
        FromAnn("Lunch at 12?")
        ' The chat for Ann exists now, although the test never opened it: receiving the message
        ' was enough.
        Assert.True(Modcommon.ICHAT_TABS.IsChatFormExsits("2@chat.local"))
        Assert.Contains("2@chat.local|", tabs.Text)
        Assert.Contains("Lunch at 12?", tabs.Text)
    End Sub

    ' The sound device as the program's player interface gets it: the files played.
    Friend Class HeardSound
        Implements IPlaySound
        Public ReadOnly Played As New List(Of String)
        Public Property IsTemp As Boolean Implements IPlaySound.IsTemp
        Public Sub PlaySound(fileName As String) Implements IPlaySound.PlaySound
            Played.Add(fileName)
        End Sub
        Public Sub PlaySound(deviceName As String, fileName As String) Implements IPlaySound.PlaySound
            Played.Add(fileName)
        End Sub
        Public Sub ClearSound() Implements IPlaySound.ClearSound
        End Sub
    End Class

    ' With "show new messages at the right bottom" on, a message to a closed chat pops up with its text and plays the message sound.
    <Fact>
    Public Sub MessageToAClosedChatShowsThePopupAndPlaysTheMessageSound()
        SignIn()
        Dim heard As New HeardSound()
        ' The player and flags are global, so the old player is kept and put back in Finally.
        Dim player As IPlaySound = Modcommon.IPLAY_SOUND
        Modcommon.IPLAY_SOUND = heard : Modcommon.IS_MESSAGE_SOUND = True : Modcommon.CHAT_BOTTOM = True
        Modcommon.MESSAGE_SOUND = Path.Combine(Modcommon.PROFILE_PATH, "message.wav")
        ' A one-byte file is written, so the sound setting names a file that exists. HeardSound
        ' only records the name and never reads it.
        File.WriteAllBytes(Modcommon.MESSAGE_SOUND, {0})
        Try
            FromAnn("Lunch at 12?")
            ' Single requires exactly one popup to be open.
            Dim popup As MessageNotification = Application.OpenForms.OfType(Of MessageNotification)().Single()
            ' The message text is in a label inside the popup's first child control.
            Assert.Contains(popup.Controls(0).Controls.OfType(Of Label)(), Function(l) l.Text = "Lunch at 12?")
            ' Exactly one file was played, and it is the message sound.
            Assert.Equal({Modcommon.MESSAGE_SOUND}, heard.Played)
        Finally
            ' ToList copies the forms first, because closing a form changes OpenForms while it is
            ' being looped over.
            For Each f In Application.OpenForms.OfType(Of MessageNotification)().ToList()
                f.Close()
            Next
            Modcommon.IPLAY_SOUND = player : Modcommon.IS_MESSAGE_SOUND = False : Modcommon.CHAT_BOTTOM = False
        End Try
    End Sub

    ' With a custom status that has a reply message on, a user's one-to-one messages get "Auto Reply : ..." back once.
    <Fact>
    Public Sub ACustomStatusWithAReplyAnswersAUsersMessagesOnce()
        SignIn()
        ' The custom status is stored and then read in again by CustomStatusHelper.Init. Setting
        ' the personal message to the same status text makes it the active one.
        Modcommon.OMDB.AddCustomStatus(New OM.OMDB.DTO.CustomStatus With {.Status = "In a workshop", .ReplyMessage = "Back at 3 pm", .ChatWindow = "Open Normal"})
        CustomStatusHelper.Init()
        ExClient.Client.PersonalMessage = "In a workshop"
        Try
            FromAnn("Are you there?")
            FromAnn("Hello?")
            ' Two messages came in, but the pattern must match exactly one auto reply to Ann.
            Assert.Single(Text.RegularExpressions.Regex.Matches(_wire.Sent(), "<message[^>]*to=""2@chat.local[^>]*><body>Auto Reply : Back at 3 pm</body>"))
        Finally
            ' The status is removed and the helper reinitialised, so no auto reply stays active
            ' for later tests.
            Modcommon.OMDB.DeleteCustomStatus() : CustomStatusHelper.Init()
        End Try
    End Sub

    <Fact>
    Public Sub TabbedViewOpensEachChatAsATabOfTheOneChatWindow()
        SignIn(tabbed:=True)
        Dim ann = OpenChat(2)
        Dim bob = OpenChat(3)
        ' Both chats are the one window. Each partner is a tab inside it.
        Assert.Same(ann, bob)
        Assert.True(Modcommon.ICHAT_TABS.IsChatFormExsits("2@chat.local") AndAlso Modcommon.ICHAT_TABS.IsChatFormExsits("3@chat.local"))
        ' User 4 is not in the roster and has no tab, so the lookup returns Nothing.
        Assert.Null(Modcommon.ICHAT_TABS.GetChatForm("4@chat.local"))
    End Sub

    <Fact>
    Public Sub TypingIsToldBothWaysAndTheBuzzIconSendsABuzz()
        SignIn()
        Dim chat = OpenChat(2)
        Press(chat, "h", Keys.H)
        ' A single keystroke sends a bodiless chat message to Ann's full jid. That is the typing
        ' notice.
        Assert.Contains("<message type=""chat"" to=""2@chat.local/pc""/>", _wire.Sent())
        ' Here the reverse direction is shown: a message from Ann with no Body makes the chat show
        ' her as typing. The key is her bare jid.
        chat.ProcessMessage(New OM.Packet.protocol.client.Message With {.Type = MessageType.chat, .From = New Jid("2@chat.local/pc"), .To = New Jid("1@chat.local/pc")}, "2@chat.local")
        Assert.Equal("Ann is typing message", chat.lblChatStatus.Text)
        ' OnClick is protected, so it is reached through Control by reflection. It raises Click as
        ' a real click on the buzz icon would.
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(chat.picBuzz, {EventArgs.Empty})
        Assert.Contains("buzz=""1""", _wire.Sent())
    End Sub

    <Fact>
    Public Sub ReadReceiptClearsTheUnreadMarkOfTheSentMessage()
        SignIn()
        Dim chat = OpenChat(2)
        Press(chat, "Hi", Keys.Enter)
        ' Each sent message is kept in UnreadMessages until a receipt with its id arrives.
        Dim xArg As ExtendsChatArgs = chat.GetExtendsArg()
        Dim id As String = xArg.UnreadMessages.Single().MessageID
        ' A receipt for another id leaves the mark in place. Only the message's own id removes it.
        Modcommon.ICHAT_TABS.UpdateUnreadMessageToAllChats(New List(Of String) From {"other"})
        Assert.Single(xArg.UnreadMessages)
        Modcommon.ICHAT_TABS.UpdateUnreadMessageToAllChats(New List(Of String) From {id})
        Assert.Empty(xArg.UnreadMessages)
    End Sub

    <Fact>
    Public Sub ReplyFromThePartnerShowsTheQuotedMessageAboveTheAnswer()
        Dim tabs = SignIn()
        OpenChat(2)
        ' The reply comes as the JSON body built by StringHelper, with the replied message's id in
        ' the "rid" attribute.
        FromAnn(StringHelper.GetReplyJsonMessage("Yes, 12 is fine", "Me", "2026-12-15 10:00", "Lunch at 12?", "0", "", "", "", False, ""), "rid", "m1")
        Dim html As String = tabs.Html.Last()
        Assert.Contains("Lunch at 12?", html)
        Assert.Contains("Yes, 12 is fine", html)
        ' The quote is drawn before the answer within the same HTML entry.
        Assert.True(html.IndexOf("Lunch at 12?") < html.IndexOf("Yes, 12 is fine"))
    End Sub

    ' The partner's edit and delete change the log row of the message (the page has no engine here to take the edit); neither is a new message.
    <Fact>
    Public Sub PartnersEditAndDeleteChangeTheLoggedMessageAndAddNone()
        Dim tabs = SignIn()
        Dim send = Sub(body As String, id As String, replaceId As String)
                       Dim m As New OM.Packet.protocol.client.Message With {.Type = MessageType.chat, .From = New Jid("2@chat.local/pc"), .To = New Jid("1@chat.local/pc"), .Body = body, .Id = id}
                       ' A replace element pointing at an earlier id turns the message into an
                       ' edit of that message, or a deletion when the body is empty.
                       If replaceId IsNot Nothing Then m.XReplace = New OM.Packet.protocol.advanced.MessageReplace With {.Id = replaceId}
                       Actions.ProcessMessage(ExClient.Client, m)
                       Application.DoEvents()
                   End Sub
        ' The log rows for user 2 are read from the table CTableName gives for the current time.
        Dim logged = Function() Modcommon.OMLOGDB.GetLogofUser(Modcommon.OMLOGDB.CTableName(Now), 2)
        send("Lunch at 12?", "m9", Nothing)
        Dim shown As Integer = tabs.Html.Count
        ' The edit has an empty id of its own and replaces "m9". Single shows the log row was
        ' changed, not added, and the unchanged count shows nothing new was drawn.
        send("Lunch at 1?", "", "m9")
        Assert.Equal("Lunch at 1?", logged().Single().Message)
        Assert.Equal(shown, tabs.Html.Count)
        ' An empty body with a replace is a delete. The row keeps an empty message, and the page
        ' gets a removal notice instead of a new message.
        send("", "", "m9")
        Assert.Equal("", logged().Single().Message)
        Assert.Contains("This message has been removed", tabs.Html.Last())
    End Sub

    ' What the page's edit (menu, Up arrow) and delete end with: a replacement of the message's id, with the new text or none.
    <Fact>
    Public Sub MyEditAndDeleteGoOutAsReplacementsOfTheMessageId()
        SignIn()
        Dim chat = OpenChat(2)
        ' The page's ids carry a "c_" prefix. The sent replace id is "m7", so the prefix is
        ' removed before sending.
        chat.SendEditMessage("Lunch at 1?", "c_m7")
        chat.SendEditMessage("", "c_m7")
        Dim sent As String = _wire.Sent()
        Assert.Matches("<message[^>]*to=""2@chat.local[^>]*><replace[^>]*id=""m7""[^>]*/><body>Lunch at 1\?</body>", sent)
        ' The delete goes out as the same replace with an empty body or none, so the pattern
        ' allows either.
        Assert.Matches("<message[^>]*to=""2@chat.local[^>]*><replace[^>]*id=""m7""[^>]*/>(<body ?/>)?</message>", sent)
    End Sub

    <Fact>
    Public Sub NotificationCommandInAChatRoomIsKeptAndToldToTheServer()
        SignIn()
        Dim roomId As Long = Modcommon.OMDB.AddChatRoom(New OM.OMDB.DTO.ChatRoom With {.ChatRoomKey = "r1@conference.chat.local", .ChatRoomName = "Sales room", .ChatRoomNotification = True})
        ' The room is opened from the stored record, which starts with notifications on.
        Dim chat = Modcommon.ICHAT_TABS.OpenChatRoom(Modcommon.OMDB.GetChatRoom("r1@conference.chat.local"))
        Assert.NotNull(chat)
        ' /n turns notifications off in two places, the tab's arguments and the stored room, and
        ' tells the server with the command attribute checked below.
        Press(chat, "/n", Keys.Enter)
        Assert.False(Modcommon.ICHAT_TABS.GetExtendsArg("r1@conference.chat.local").IsNotification)
        Assert.False(Modcommon.OMDB.GetChatRoom("r1@conference.chat.local").ChatRoomNotification)
        Assert.Contains("cmd=""83""", _wire.Sent())
    End Sub

    <Fact>
    Public Sub HelpCommandListsTheCommandsAndIsNotSent()
        Dim tabs = SignIn()
        Dim chat = OpenChat(2)
        Press(chat, "/h", Keys.Enter)
        ' The help text is drawn in the chat under the c_help id and lists the registered
        ' commands.
        Assert.Contains("c_help", tabs.Text)
        Assert.Contains("/q", tabs.Text)
        Assert.Contains("/remind", tabs.Text)
        ' Help is local only: no message body goes out.
        Assert.DoesNotContain("<body>", _wire.Sent())
    End Sub

    <Fact>
    Public Sub UnknownCommandGoesOutAsAnOrdinaryMessage()
        Dim tabs = SignIn()
        Dim chat = OpenChat(2)
        Press(chat, "/zz now", Keys.Enter)
        Assert.Contains("/zz now", tabs.Text)
        ' A slash word that is not a registered command is sent unchanged, like any other text.
        Assert.Contains("<body>/zz now</body>", _wire.Sent())
    End Sub

    <Fact>
    Public Sub AckCommandSendsTheMessageForAcknowledgement()
        SignIn()
        Dim chat = OpenChat(2)
        ' The text to acknowledge is given in quotes after the command.
        Press(chat, "/ack ""Read the plan""", Keys.Enter)
        Dim sent As String = _wire.Sent()
        Assert.Contains("ack=""1""", sent)
        Assert.Contains("Read the plan", sent)
    End Sub

    <Fact>
    Public Sub PresetSavedInSettingsForInstantSendGoesOutOnItsShortcutAndKeepsTheDraft()
        SignIn()
        ' The language file's entry (its keys are kept in lower case), as the program loads it beside the exe.
        Util.LanguageText("yes") = "Yes"
        Dim settings As New frmSettings()
        Try
            settings.Show() : Application.DoEvents()
            settings.txtPremsg1.TBox.Text = "On my way"
            settings.cboPreKeys.CBox.Text = "Ctrl+K"
            ' The preset is added first and the settings saved after it, so the saved settings
            ' include the new preset.
            For Each l As Label In {settings.lblPresetAdd, settings.lblSaveSettings}
                GetType(Label).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(l, {EventArgs.Empty})
            Next
        Finally
            Util.LanguageText.Remove("yes")
            ' The check covers the case where the save click has already disposed the form.
            If Not settings.IsDisposed Then settings.Close()
        End Try
        Dim chat = OpenChat(2)
        chat.txtSend.Text = "draft"
        ' Ctrl+K reaches the preview handler as a real key press would. The preset is sent
        ' straight away and the draft in the send box is left untouched.
        GetType(ChatMaster).GetMethod("txtSend_PreviewKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(chat, {chat.txtSend, New PreviewKeyDownEventArgs(Keys.Control Or Keys.K)})
        Assert.Contains("<body>On my way</body>", _wire.Sent())
        Assert.Equal("draft", chat.txtSend.Text)
    End Sub

    <Fact>
    Public Sub NewGroupChatJoinsItsRoomAndInvitesThePartnerAndAUserNamedByInvite()
        Dim tabs = SignIn()
        Dim room As New Jid("g1@conference.chat.local")
        ' A new group chat room is opened with Ann as the partner.
        Dim chat = Modcommon.ICHAT_TABS.OpenGroupChat(room, UserCollection.GetUser(2).JKey, True)
        Assert.NotNull(chat)
        Press(chat, "/i Bob", Keys.Enter)
        Dim sent As String = _wire.Sent()
        ' Joining is a presence to the room with my display name as the nick, carrying the MUC
        ' namespace.
        Assert.Contains("to=""g1@conference.chat.local/Me""", sent)
        Assert.Contains("http://jabber.org/protocol/muc", sent)
        Assert.Contains("<invite to=""2@chat.local""", sent)
        Assert.Contains("<invite to=""3@chat.local""", sent)
        Dim m As New OM.Packet.protocol.client.Message With {.Type = MessageType.groupchat, .From = New Jid("g1@conference.chat.local/Ann"), .Body = "Hi all", .Id = "gm1"}
        ' A groupchat message from room/Ann is handled under the room's bare jid and drawn in the
        ' room's tab.
        chat.ProcessMessage(m, room.Bare)
        Application.DoEvents()
        Assert.Contains("g1@conference.chat.local|", tabs.Text)
        Assert.Contains("Hi all", tabs.Text)
    End Sub

    ' Ann dropped on Bob's chat while a file dragged from Ann's chat is pending: a group chat with Bob invites Ann.
    <Fact>
    Public Sub UserDroppedOnAChatWithAFileFromAnotherChatPendingStartsAGroupChatWithThisPartner()
        SignIn()
        OpenChat(2)
        Dim bob = OpenChat(3)
        ' A uniquely named temp file stands as the file dragged from Ann's chat.
        Dim file = Path.Combine(Path.GetTempPath(), "drop" & Guid.NewGuid().ToString("N") & ".txt")
        IO.File.WriteAllText(file, "x")
        ' These globals are what a drag from Ann's chat leaves behind. The drop itself carries
        ' only the name "Ann".
        Modcommon.FILEDRAG_PATH = file : Modcommon.CHATDRAG = "2@chat.local"
        ' OnDragDrop is protected on Form, so it is invoked by reflection. The args are no key
        ' state, point (0,0), and Copy as both the allowed and the chosen effect.
        GetType(Form).GetMethod("OnDragDrop", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(bob, {New DragEventArgs(New DataObject(DataFormats.StringFormat, "Ann"), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)})
        Application.DoEvents()
        Dim sent As String = _wire.Sent()
        Assert.Contains("<invite to=""2@chat.local""", sent)
        Assert.Contains("<invite to=""3@chat.local""", sent)
    End Sub

    <Fact>
    Public Sub RemovingAMemberAndLeavingTellTheRoom()
        SignIn()
        Dim room As New Jid("g2@conference.chat.local")
        Dim chat = Modcommon.ICHAT_TABS.OpenGroupChat(room, UserCollection.GetUser(2).JKey, True)
        Dim xArg As ExtendsChatArgs = Modcommon.ICHAT_TABS.GetExtendsArg(room.Bare)
        ' Removing Bob sends a stanza naming him by nick.
        OM.ChatCommands.ExtendsGroupChat.RemoveUser(chat, xArg, "3@chat.local")
        ' Leaving sends an unavailable presence to the room and records the exit in the log
        ' database.
        Modcommon.ICHAT_TABS.GroupChatExit(chat, xArg)
        Dim sent As String = _wire.Sent()
        Assert.Contains("nick=""Bob""", sent)
        ' The lookaheads let "to" and "type" appear in either order inside the presence tag.
        Assert.Matches("<presence(?=[^>]*to=""g2@conference.chat.local/Me"")(?=[^>]*type=""unavailable"")", sent)
        Assert.True(Modcommon.OMLOGDB.IsExitGroupChat(room.Bare))
    End Sub

    ' The page (no engine here) counts nobody else in the group chat, so closing its tab (the page's close button) leaves the room.
    <Fact>
    Public Sub ClosingAGroupChatWithNobodyElseInItLeavesTheRoom()
        SignIn()
        Dim chat = Modcommon.ICHAT_TABS.OpenGroupChat(New Jid("g9@conference.chat.local"), UserCollection.GetUser(2).JKey, True)
        ' The page's close button ends in CloseWebChat with the room's key.
        chat.CloseWebChat("g9@conference.chat.local")
        Assert.Matches("<presence(?=[^>]*to=""g9@conference.chat.local/Me"")(?=[^>]*type=""unavailable"")", _wire.Sent())
    End Sub

    <Fact>
    Public Sub InTheTabbedViewTheNewTabIsTheActiveOneAndShowsItsPartnerTyping()
        SignIn(tabbed:=True)
        OpenChat(2)
        Dim chat = OpenChat(3)
        ' The tab opened last is the active one.
        Assert.Equal("3@chat.local", Modcommon.ICHAT_TABS.GetActiveChatKey())
        chat.ProcessMessage(New OM.Packet.protocol.client.Message With {.Type = MessageType.chat, .From = New Jid("3@chat.local/pc"), .To = New Jid("1@chat.local/pc")}, "3@chat.local")
        Assert.Equal("Bob is typing message", chat.lblChatStatus.Text)
    End Sub

    <Fact>
    Public Sub MessageThatComesBeforeTheUserListWaitsAndIsShownOnceTheListIsThere()
        Dim tabs = SignIn()
        ' With the handler in place, a message the client raises again through OnMessage reaches
        ' ProcessMessage, as the connection would pass it.
        Dim handler As OM.Client.XMPPClient.OnMessageEventHandler = Sub(s, m) Actions.ProcessMessage(ExClient.Client, m)
        AddHandler ExClient.Client.OnMessage, handler
        Try
            ' With ReceivedPresense off, the incoming message is held back and not drawn.
            ExClient.Client.ReceivedPresense = False
            FromAnn("Sent while you were away")
            Assert.DoesNotContain("Sent while you were away", tabs.Text)
            ExClient.Client.ReceivedPresense = True
            ' Running the "Message" task after presence is marked received lets the held message
            ' through to the page.
            OM.Common.ToDoTask.DoTask("Message")
            Application.DoEvents()
            Assert.Contains("Sent while you were away", tabs.Text)
        Finally
            ' The handler is removed so the client is left without the test's handler.
            RemoveHandler ExClient.Client.OnMessage, handler
        End Try
    End Sub

    <Fact>
    Public Sub KeysTypedIntoTheMessageOfACommandAreNotSwallowed()
        SignIn()
        Dim chat = OpenChat(2)
        chat.txtSend.Text = "/ack p"
        ' Caret 6 is the end of "/ack p", which is six characters long. The key is typed into the
        ' command's message text.
        chat.txtSend.SelectionStart = 6
        Dim e As New KeyEventArgs(Keys.P)
        GetType(ChatMaster).GetMethod("txtsend_KeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(chat, {chat.txtSend, e})
        ' The P key must reach the box: the handler may not set SuppressKeyPress for it.
        Assert.False(e.SuppressKeyPress)
    End Sub

    <Fact>
    Public Sub GroupMessageGoesToTheRoomAndIsShownWhenTheRoomHandsItBack()
        Dim tabs = SignIn()
        Dim room As New Jid("g3@conference.chat.local")
        Dim chat = Modcommon.ICHAT_TABS.OpenGroupChat(room, UserCollection.GetUser(2).JKey, True)
        Press(chat, "Hi team", Keys.Enter)
        ' The message goes to room/Me as a groupchat, but it is not drawn locally yet.
        Assert.Matches("<message(?=[^>]*type=""groupchat"")(?=[^>]*to=""g3@conference.chat.local/Me"")[^>]*><body>Hi team</body>", _wire.Sent())
        Assert.DoesNotContain("Hi team", tabs.Text)
        ' The room echoes the message back from room/Me, and only this echo puts it on the page.
        chat.ProcessMessage(New OM.Packet.protocol.client.Message With {.Type = MessageType.groupchat, .From = New Jid("g3@conference.chat.local/Me"), .Body = "Hi team", .Id = "gm3"}, room.Bare)
        Application.DoEvents()
        Assert.Contains("g3@conference.chat.local|", tabs.Html.Last())
        Assert.Contains("Hi team", tabs.Html.Last())
    End Sub

    <Fact>
    Public Sub EmojiPickerPutsTheChosenEmojiAtTheCaret()
        SignIn()
        Dim chat = OpenChat(2)
        chat.txtSend.Text = "Hi !"
        ' The caret sits at index 3, between "Hi " and "!", so the chosen character is inserted
        ' there.
        chat.txtSend.SelectionStart = 3
        chat.ShowSmiley()
        Dim picker As Emoji = Application.OpenForms.OfType(Of Emoji)().Last()
        picker.EmojiScript.ConvertEmoji(ChrW(&H263A), "2@chat.local")
        Assert.Equal("Hi " & ChrW(&H263A) & "!", chat.txtSend.Text)
        ' Choosing an emoji also closes the picker.
        Assert.True(picker.IsDisposed)
    End Sub

    ' The bullet's height reaches the page as one style attribute, in both designs, for sent and received messages.
    <Fact>
    Public Sub MessageBulletsCarryOneStyleAttribute()
        ' Both designs are checked. Dispose at the end of each round closes the first round's chat
        ' and connection before the second SignIn.
        For Each compact In {True, False}
            Dim tabs = SignIn(compact)
            Press(OpenChat(2), "Hi", Keys.Enter)
            FromAnn("Hello")
            ' "style='style=" would mean a style attribute had been nested inside another.
            Assert.DoesNotContain("style='style=", tabs.Text)
            ' Exactly two bullets must match, one for the sent message and one for Ann's. The "."
            ' around the id accepts either quote character.
            Assert.Equal(2, Text.RegularExpressions.Regex.Matches(tabs.Text, "id=.b_\w+.[^>]*style='height:12pt'").Count)
            Dispose()
        Next
    End Sub

    ' The page's buttons: Acknowledge calls the script function the page defines, which hands the message to the program,
    ' and the room's leave button (exitgroupchat) ends in the same handler object.
    <Fact>
    Public Sub PageButtonsAcknowledgeAndLeaveReachTheirHandlers()
        SignIn()
        Dim chat = OpenChat(2)
        ' The button's markup calls sendacknowledgement with the chat key, the message id and the
        ' table name.
        Dim button As String = CStr(Modcommon.ICHAT_DESIGN.GetAckButton(chat.GetExtendsArg(), "m5", "M202612"))
        Assert.Contains("sendacknowledgement('2@chat.local','m5','M202612')", button)
        ' The page's script forwards that call to window.external.
        Assert.Contains("function sendacknowledgement(key, id, table) { window.external.SendAcknowledgement(key, id, table); }", HtmlHelper.GetJavascript())
        ' ChatScriptHelper is the object the page sees as window.external, so calling it directly
        ' does what the button's click would.
        Dim page As New ChatScriptHelper(chat)
        page.SendAcknowledgement("2@chat.local", "m5", "M202612")
        Dim room As New Jid("g5@conference.chat.local")
        Dim group = Modcommon.ICHAT_TABS.OpenGroupChat(room, UserCollection.GetUser(2).JKey, True)
        Assert.Contains("exitgroupchat(", Modcommon.ICHAT_TABS.GetChatTabsJS())
        ' A VB statement cannot begin with New, so Call is needed to invoke a method on a new
        ' object.
        Call New ChatScriptHelper(group).ExitGroupChat(room.Bare)
        Dim sent As String = _wire.Sent()
        ' The acknowledgement goes to Ann with the table in "mtable". The lookaheads allow any
        ' order of attributes.
        Assert.Matches("<message(?=[^>]*to=""2@chat.local"")(?=[^>]*mtable=""M202612"")[^>]*>", sent)
        Assert.Contains("m5", sent)
        Assert.Matches("<presence(?=[^>]*to=""g5@conference.chat.local/Me"")(?=[^>]*type=""unavailable"")", sent)
    End Sub

    ' A reply bar (the page's Reply, or a plugin's request) makes the next message a reply: the quote goes with it.
    <Fact>
    Public Sub MessageSentWithTheReplyBarQuotesTheRepliedMessage()
        SignIn()
        ChatMaster.InvokeAppendReplyMessage(2, "m3", "Lunch at 12?", "2026-12-15 10:00")
        ' No chat was opened before this line, so the lookup relies on the reply call having
        ' opened Ann's chat.
        Dim chat = Modcommon.ICHAT_TABS.GetChatForm("2@chat.local")
        Press(chat, "Yes", Keys.Enter)
        Dim sent As String = _wire.Sent()
        ' The sent message names the replied id in "rid" and carries the quoted text with the
        ' answer.
        Assert.Matches("<message[^>]*rid=""m3""", sent)
        Assert.Contains("Lunch at 12?", sent)
        Assert.Contains("Yes", sent)
    End Sub

    ' The font and colour chosen under picText go with the next message (its "ft" format).
    <Fact>
    Public Sub ChosenFontAndColourGoWithTheMessage()
        SignIn()
        Dim chat = OpenChat(2)
        Dim before() As String = {Modcommon.CHAT_FONT_BOLD, Modcommon.CHAT_FONT_COLOR}
        Try
            Modcommon.CHAT_FONT_BOLD = "Bold" : Modcommon.CHAT_FONT_COLOR = "#FF0000"
            ' The style is built again after the globals change, so the next message carries the
            ' new font and colour.
            chat.GetRTFHtmlHeaderStyle()
            Press(chat, "Red and bold", Keys.Enter)
            ' The colour goes out in lower case ("#FF0000" becomes "#ff0000"), and bold as a
            ' trailing "B".
            Assert.Matches("<message[^>]*ft=""[^""]*\|#ff0000\|B""", _wire.Sent())
        Finally
            Modcommon.CHAT_FONT_BOLD = before(0) : Modcommon.CHAT_FONT_COLOR = before(1)
        End Try
    End Sub

    ' The saved font and colour (as the start reads them) are on the send box of a chat as it opens.
    <Fact>
    Public Sub SavedFontAndColourAreOnTheSendBoxOfAChatThatOpens()
        SignIn()
        Dim before() As String = {Modcommon.CHAT_FONT_ITALIC, Modcommon.CHAT_FONT_COLOR}
        Try
            Modcommon.CHAT_FONT_ITALIC = "Italic" : Modcommon.CHAT_FONT_COLOR = "#FF0000"
            ' The chat is opened only after the globals are set, because the send box takes them
            ' when the chat opens.
            Dim chat = OpenChat(2)
            Assert.True(chat.txtSend.Font.Italic)
            ' ToArgb is compared because Color equality also compares names, so Color.Red differs
            ' from an equal colour parsed from hex.
            Assert.Equal(System.Drawing.Color.Red.ToArgb(), chat.txtSend.ForeColor.ToArgb())
        Finally
            Modcommon.CHAT_FONT_ITALIC = before(0) : Modcommon.CHAT_FONT_COLOR = before(1)
        End Try
    End Sub

    ' The forward form as the chat's Forward fills it: the chosen user gets the message quoted, with the comment.
    <Fact>
    Public Sub ForwardFormSendsTheQuotedMessageToTheChosenUser()
        SignIn()
        Using frm As New ForwardMessage
            frm.ParentKey = "2"
            frm.Init("Ann", "Lunch at 12?", Now.ToString("yyyy-MM-dd HH:mm:ss"), False, 2, "m4", False, "")
            frm.txtMessage.Text = "See below"
            ' Bob is added as the recipient in the form's user box.
            frm.ToUserBox.AddUserBox("Bob", "3@chat.local", False, False, "", True)
            ' picSend_Click is private and is invoked by reflection.
            GetType(ForwardMessage).GetMethod("picSend_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, {frm.picSend, EventArgs.Empty})
        End Using
        ' The lazy ".*?" stops at the first closing tag. Without the Singleline option, "." does
        ' not cross a line break, so the message must be on one line.
        Dim forwarded As String = Text.RegularExpressions.Regex.Match(_wire.Sent(), "<message[^>]*to=""3@chat.local""[^>]*>.*?</message>").Value
        ' The forwarded message carries rid="1", the quoted text and the comment.
        Assert.Contains("rid=""1""", forwarded)
        Assert.Contains("Lunch at 12?", forwarded)
        Assert.Contains("See below", forwarded)
    End Sub

    ' Star this Message keeps the star of the chosen message; a second time takes it away.
    <Fact>
    Public Sub StarringAMessageKeepsItAndASecondTimeTakesItAway()
        SignIn()
        StarredMessagesHelper.Init()
        Dim chat = OpenChat(2)
        Dim toggle = GetType(ChatMaster).GetMethod("ToggleStarredMessage", BindingFlags.NonPublic Or BindingFlags.Instance)
        ' The arguments are the message id, the current log table, the sender's name and False.
        ' The second identical call undoes the first.
        toggle.Invoke(chat, {"m6", Modcommon.OMLOGDB.CTableName(Now), "Ann", False})
        ' The star is checked in two places: the helper's cache and the log database.
        Assert.True(StarredMessagesHelper.CheckMessageExists("m6"))
        Assert.Contains("m6", Modcommon.OMLOGDB.GetStarredMessageIDs())
        toggle.Invoke(chat, {"m6", Modcommon.OMLOGDB.CTableName(Now), "Ann", False})
        Assert.False(StarredMessagesHelper.CheckMessageExists("m6"))
        Assert.DoesNotContain("m6", Modcommon.OMLOGDB.GetStarredMessageIDs())
    End Sub

    ' A reminder whose time the command does not read is answered in the chat, not sent.
    <Fact>
    Public Sub ReminderWithoutATimeIsAnsweredAsInvalid()
        Dim tabs = SignIn()
        Dim chat = OpenChat(2)
        ' "later" is not a time the command reads, so it answers in the chat instead of setting a
        ' reminder.
        Press(chat, "/remind me ""call Bob"" later", Keys.Enter)
        Assert.Contains("Invalid Reminder", tabs.Text)
        Assert.DoesNotContain("<body>", _wire.Sent())
    End Sub

    ' A reminder for me is shown as set, and with its text in the chat when its time comes; nothing is sent.
    <Fact>
    Public Sub ReminderForMeIsShownInTheChatWhenItIsDue()
        Dim tabs = SignIn()
        Dim chat = OpenChat(2)
        ' 0.03 minutes is 1.8 seconds.
        Press(chat, "/remind me ""call Bob"" in 0.03 mins", Keys.Enter)
        Assert.Contains("Reminder set for", tabs.Text)
        Assert.DoesNotContain("Reminder: call Bob", tabs.Text)
        ' The loop pumps messages for up to five seconds, so the due reminder can be drawn on the
        ' UI thread well after 1.8 seconds.
        Dim until As Date = Now.AddSeconds(5)
        While Not tabs.Text.Contains("Reminder: call Bob") AndAlso Now < until
            Application.DoEvents()
        End While
        Assert.Contains("Reminder: call Bob", tabs.Text)
        Assert.DoesNotContain("<body>", _wire.Sent())
    End Sub

    ' Create a Chat Room: the room is joined with its name, and once the room answers, its settings go out with the chosen member.
    <Fact>
    Public Sub NewChatRoomIsJoinedAndItsMembersGoOutOnceTheRoomAnswers()
        SignIn()
        Dim meItem As New RosterItem With {.Jid = New Jid("1@chat.local/pc"), .Name = "Me"}
        meItem.AddGroup("Sales")
        ' My own roster entry is processed with the group "Sales" before the form opens.
        Actions.ProcessRoster(ExClient.Client, meItem, True, False, False)
        Using f As New frmCustomGroupsNew(False, True)
            f.Show()
            f.txtCusGroup.TBox.Text = "Sales room"
            f.SearchUserBox.AddUserBox("Bob", "3@chat.local", False, False, "", True)
            GetType(frmCustomGroupsNew).GetMethod("lblSaveSettings_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {f.lblSaveSettings, EventArgs.Empty})
            ' The join presence is found by its chatroomname attribute, and the room's bare jid is
            ' cut from its "to" value at the "/".
            Dim join As String = Text.RegularExpressions.Regex.Match(_wire.Sent(), "<presence[^>]*chatroomname=""Sales room""[^>]*>").Value
            Dim room As String = Text.RegularExpressions.Regex.Match(join, "to=""([^""/]+)").Groups(1).Value
            Assert.Contains("conference.", room)
            ' A presence from room/Me carrying the join's id is handed to the PresenceGrabber, as
            ' the room's answer would be.
            ExClient.Client.PresenceGrabber.Handle(New Presence With {.Id = Text.RegularExpressions.Regex.Match(join, " id=""([^""]+)""").Groups(1).Value, .From = New Jid(room & "/Me")})
            ' After that answer, an owner-namespace iq goes to the room with its name and Bob. The
            ' ".*" parts do not cross line breaks.
            Assert.Matches("<iq[^>]*to=""" & room & """[^>]*>.*muc#owner.*Sales room.*3@chat.local", _wire.Sent())
        End Using
    End Sub

End Class
