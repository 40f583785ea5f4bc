' A small window for replying to one earlier message: the user types text and it is sent as a chat
' packet. Init must run before the window is used. It stores the target Jid and the room, group
' and private flags, fills parentMessageCtrl with the quoted message, and lets SetFromNameImage
' choose the sender caption and picture. Clicking the send picture runs Send, which wraps the text
' with the quoted message, passes the packet to an open or newly opened chat form, and sends it
' through ExClient. The window then closes. The text box's right-to-left direction follows its
' text and the input language.
Imports OM.Common

Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Plugin
Imports OM.OMDB.DTO
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Web

Public Class frmReplyMessage
    ''' <summary>
    ''' Conversation the reply belongs to (user, chat room or group chat). Send uses it as the
    ''' recipient and tab key unless this is a private reply.
    ''' </summary>
    Private _key As Jid
    Private _isChatRoom As Boolean
    Private _isGroupChat As Boolean
    ''' <summary>
    ''' When set, the reply goes one-to-one to _ReplyPrivatekey instead of to the room or group in
    ''' _key, and the packet is sent as chat rather than groupchat.
    ''' </summary>
    Private _isReplyPrivate As Boolean
    Public _ReplyPrivatekey As Jid

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        DoubleBuffered = True
        Moddoublebuffer.DoubleBufferedToAllControls(Me)
        Moddoublebuffer.DoubleBuffered(parentMessageCtrl)
        Moddoublebuffer.DoubleBuffered(pnlTitlebar)
        Moddoublebuffer.DoubleBuffered(lblClose)
        Moddoublebuffer.DoubleBuffered(lblMax)
        Moddoublebuffer.DoubleBuffered(lblMin)
        Moddoublebuffer.DoubleBuffered(txtMessage)
        ' The form paints itself in WM_PAINT through an off-screen buffer and repaints fully on
        ' resize, matching the double buffering applied to the child controls above.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor _
            Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint, True)
    End Sub

    Private Sub ChangeLanguage()
        Try
            ' English text is already in the designer, so only other languages replace the send
            ' tooltip through ChangeLanguageForText.
            If OM_LANGUAGE.Equals("English") Then Return

            ToolTip1.SetToolTip(picSend, ChangeLanguageForText("Send"))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub frmReplyMessage_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ChangeLanguage()
            parentMessageCtrl.SetColor(ICHAT_DESIGN.GetReplyMessageColor(False))
            CheckSendBoxRTL()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Send reads _key, the flags and parentMessageCtrl.Tag, so this must be called before the user
    ''' can press send. Errors are only logged, which can leave the form partly filled.
    ''' </summary>
    Public Sub Init(key As Jid, replyMessageID As String, displayName As String, message As String, messageDate As String, Optional isFile As Boolean = False,
                    Optional isChatRoom As Boolean = False, Optional isGroupChat As Boolean = False, Optional isreplyprivate As Boolean = False, Optional replyprivatekey As Jid = Nothing)
        Try
            _key = key
            _isChatRoom = isChatRoom
            _isGroupChat = isGroupChat
            _isReplyPrivate = isreplyprivate
            _ReplyPrivatekey = replyprivatekey
            ' The file view starts hidden and is filled only when isFile is set, further down.
            parentMessageCtrl.HideFile()
            ' The reply ID lives in Tag. Send treats any non-empty Tag as a reply, adds it as the
            ' "rid" attribute and wraps the body in reply JSON.
            parentMessageCtrl.Tag = replyMessageID
            parentMessageCtrl.lblName.Text = displayName
            parentMessageCtrl.lblMessage.Text = message
            parentMessageCtrl.MessageDate = messageDate
            If (_isReplyPrivate) Then
                ' This stores the bare Jid of the original conversation, not replyprivatekey.
                ' GetReplyJsonMessage passes it on through ReplyPrivateKey.
                parentMessageCtrl.ReplyPrivateKey = key.Bare
            End If

            If isFile Then parentMessageCtrl.AssignFile(message)

            'Load Icon & Name
            If (_isReplyPrivate) Then
                ' Only private replies pass displayName. It becomes the prefix of the caption for
                ' rooms and groups.
                SetFromNameImage(key.Bare, isGroupChat, isChatRoom, True, displayName)
            Else
                SetFromNameImage(key.Bare, isGroupChat, isChatRoom, False)
            End If
            If (_isReplyPrivate) Then
                lblTitle.Text = ChangeLanguageForText("Reply Private Message")
            Else
                lblTitle.Text = ChangeLanguageForText("Reply  Message")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Picks the caption and small picture shown above the reply box. For a private reply in group
    ''' "Team" from displayname "Ann", the caption is "Ann . Team". The room and group branches of a
    ''' private reply never set an image, so the final check hides both the label and the picture in
    ''' those cases.
    ''' </summary>
    Private Sub SetFromNameImage(key As String, isGroupChat As Boolean, isChatRoom As Boolean, isprivatereply As Boolean, Optional displayname As String = "")
        Try
            Dim fromImage As Image = Nothing
            Dim fromName As String = String.Empty

            If (isprivatereply) Then
                If isChatRoom Then
                    Dim chatRoomInfo As OM.OMDB.DTO.ChatRoom = OMDB.GetChatRoom(key)
                    If chatRoomInfo IsNot Nothing Then
                        fromName = displayname + " . " + chatRoomInfo.NewChatRoomName
                    End If
                ElseIf isGroupChat Then
                    fromName = BrowserHelper.CreateGroupChatTitleFromDB(key)
                    fromName = displayname + " . " + fromName

                    ' Plugin group chats replace the title with "tab name - header", but only when
                    ' the plugin reports a non-empty tab name.
                    If PluginServices.IsPluginGroupChat(key) Then
                        Dim tabInfo As PluginTabInfo = PluginServices.GetPluginTabInfo(PluginServices.GetPluginNameFromKey(key), key)

                        If tabInfo IsNot Nothing AndAlso Not String.IsNullOrEmpty(tabInfo.ChatTabName) Then
                            fromName = displayname + " . " + $"{tabInfo.ChatTabName} - {tabInfo.ChatHeader}"
                        End If
                    End If

                    If String.IsNullOrEmpty(fromName) Then fromName = displayname + " . " + ChangeLanguageForText("Groupchat")
                Else
                    ' One-to-one case. An unknown user leaves both name and image empty, which
                    ' hides the header.
                    Dim user As LUser = UserCollection.GetUser(UserID(key))
                    If user IsNot Nothing Then
                        fromName = user.Name
                        fromImage = CropToCircle(GetUserPhoto(user.UserId, user.UserStatus, True), 21)
                    End If
                End If
            Else
                If isChatRoom Then
                    Dim chatRoomInfo As OM.OMDB.DTO.ChatRoom = OMDB.GetChatRoom(key)
                    If chatRoomInfo IsNot Nothing Then
                        fromName = chatRoomInfo.NewChatRoomName
                        ' A room with a stored profile photo uses the small photo cropped to a
                        ' 21-pixel circle. Otherwise it uses the hash icon. An unknown room falls
                        ' back to the hash icon and the fixed caption "ChatRoom".
                        If Not RoomProfileHelper.ProfileExists(chatRoomInfo.PhotoKey) Then
                            fromImage = My.Resources.c_hash
                        Else
                            fromImage = CropToCircle(ImageFromFile(IO.Path.Combine(CHATROOM_PHOTO_SMALL_PATH, chatRoomInfo.PhotoKey)), 21)
                        End If
                    Else
                        fromImage = My.Resources.c_hash
                        fromName = "ChatRoom"
                    End If
                ElseIf isGroupChat Then
                    fromName = BrowserHelper.CreateGroupChatTitleFromDB(key)
                    ' The group photo comes from the file name logged with the group subject in
                    ' TEMP_PATH and is loaded at 26x26. Without it, a plugin group uses
                    ' "<plugin>.png" at 36x36. The plugin tab title is applied only when that file
                    ' exists.
                    Dim photoFile As UserLog = OMLOGDB.GetGroupChatSubject(key)
                    fromImage = My.Resources.c_gc

                    'Chat Room Profile
                    If photoFile IsNot Nothing AndAlso Not String.IsNullOrEmpty(photoFile.FileName) Then
                        Dim fPath As String = IO.Path.Combine(TEMP_PATH, photoFile.FileName)
                        If IO.File.Exists(fPath) Then
                            fromImage = ImageHandler.GetProfileImage(fPath, 26, 26)
                        End If
                    ElseIf PluginServices.IsPluginGroupChat(key) Then
                        Dim pluginName As String = PluginServices.GetPluginNameFromKey(key)

                        Dim fPath As String = IO.Path.Combine(TEMP_PATH, $"{pluginName}.png")
                        If IO.File.Exists(fPath) Then
                            fromImage = ImageHandler.GetProfileImage(fPath, 36, 36)

                            Dim tabInfo As PluginTabInfo = PluginServices.GetPluginTabInfo(pluginName, key)

                            If tabInfo IsNot Nothing AndAlso Not String.IsNullOrEmpty(tabInfo.ChatTabName) Then
                                fromName = $"{tabInfo.ChatTabName} - {tabInfo.ChatHeader}"
                            End If
                        End If
                    End If

                    If String.IsNullOrEmpty(fromName) Then fromName = ChangeLanguageForText("Groupchat")
                Else
                    Dim user As LUser = UserCollection.GetUser(UserID(key))
                    If user IsNot Nothing Then
                        fromName = user.Name
                        fromImage = CropToCircle(GetUserPhoto(user.UserId, user.UserStatus, True), 21)
                    End If
                End If
            End If
            ' Both a caption and an image are required. Either one missing hides the whole header
            ' rather than showing half of it.
            If Not String.IsNullOrEmpty(fromName) AndAlso fromImage IsNot Nothing Then
                lblFromUser.Text = fromName
                picFromUser.Image = fromImage
            Else
                lblFromUser.Visible = False
                picFromUser.Visible = False
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Two stages. The first builds the body and logs its errors as "Send2". The second still runs
    ''' after such an error, using whatever newMessage holds at that point, then addresses, displays
    ''' and sends the packet.
    ''' </summary>
    Private Sub Send()
        Dim msgPacket As New client.Message()
        Dim newMessage As String = txtMessage.Text
        Try
            ' Emoji codes are turned into Unicode only when not on Windows 10.
            If Not IS_WINDOWS_10 Then newMessage = ReplaceEmojiCodeToUniCode(newMessage)
            If (_isChatRoom OrElse _isGroupChat) AndAlso Not _isReplyPrivate Then
                msgPacket.Type = MessageType.groupchat
            Else
                msgPacket.Type = MessageType.chat
            End If
            msgPacket.Body = newMessage

            'Check Reply Message
            If Not String.IsNullOrEmpty(parentMessageCtrl.Tag) Then
                msgPacket.SetAttribute("rid", parentMessageCtrl.Tag)
                msgPacket.Body = GetReplyJsonMessage(newMessage)
            End If
            ' The emptiness check uses the typed text, not the JSON-wrapped body. A blank reply is
            ' therefore dropped even though the wrapped body would not be empty.
            If String.IsNullOrWhiteSpace(newMessage) Then Exit Sub

            ' From here newMessage is the trimmed final body, including the JSON wrapper when
            ' replying.
            newMessage = msgPacket.Body.Trim
            If newMessage Is Nothing Then Exit Sub

            newMessage = ReplaceAmpLT(newMessage)
            newMessage = ReplaceAmpGT(newMessage)
            If CONVERT_TO_NETWORK_PATH Then newMessage = Pathing.ConvertUNCPath(newMessage)
        Catch ex As Exception
            LogData("Send2", ex)
        End Try

        Try
            ' Re-checked because an exception in the first stage can leave newMessage as the raw,
            ' unprocessed text.
            If newMessage Is Nothing OrElse String.IsNullOrEmpty(newMessage.Trim) Then Exit Sub
            ExClient.Client().IsActive = True
            msgPacket.From = ExClient.Client().MyJid
            If _isReplyPrivate Then
                msgPacket.To = _ReplyPrivatekey
            Else
                msgPacket.To = _key
            End If

            msgPacket.Body = newMessage
            ' Each send gets a fresh alphanumeric ID.
            msgPacket.Id = GetUniqueAlphaNumericID()
            msgPacket.Namespace = String.Empty
            If msgPacket.FirstChild IsNot Nothing Then msgPacket.FirstChild.Namespace = String.Empty
            ' The chatroom marker is added only for room replies that stay in the room.
            If _isChatRoom AndAlso Not _isReplyPrivate Then msgPacket.SetAttribute("chatroom", "1")
            Dim barejid As String
            ' The tab lookup key follows the real recipient: the private target for private
            ' replies, otherwise the conversation.
            If (_isReplyPrivate) Then
                barejid = _ReplyPrivatekey.Bare
            Else
                barejid = _key.Bare
            End If
            Dim chatform As ChatMaster
            ' If a tab is already open, the message is processed there with its extra arguments
            ' and the window is brought forward. Otherwise the matching room, group or user tab is
            ' opened first and given the bare Jid.
            If ICHAT_TABS.IsChatFormExsits(barejid) Then
                chatform = ICHAT_TABS.GetChatForm(barejid)
                Dim exarg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(barejid)
                chatform.ProcessMessage(msgPacket, String.Empty, exarg)
                ActivateChatWindow(chatform, exarg)
            Else
                If _isChatRoom AndAlso Not _isReplyPrivate Then
                    Dim chatRoomInfo As OM.OMDB.DTO.ChatRoom = OMDB.GetChatRoom(barejid)
                    chatform = ICHAT_TABS.OpenChatRoom(chatRoomInfo)
                ElseIf _isGroupChat AndAlso Not _isReplyPrivate Then
                    chatform = ICHAT_TABS.OpenGroupChat(_key, True, True)
                ElseIf Not _isReplyPrivate Then
                    chatform = ICHAT_TABS.OpenChatWindow(UserCollection.GetUser(UserID(_key)))
                Else
                    chatform = ICHAT_TABS.OpenChatWindow(UserCollection.GetUser(UserID(barejid)))
                End If
                chatform.ProcessMessage(msgPacket, barejid)
            End If

            ' The network send comes after local display and is in the same Try block. If opening
            ' or processing the chat form throws, nothing is sent.
            ExClient.Client().Send(msgPacket)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' On any error the typed text is returned unwrapped. The packet then still carries the "rid"
    ''' attribute, but its body has no quoted message.
    ''' </summary>
    Private Function GetReplyJsonMessage(newMessage As String) As String
        Try
            Dim messageBody As String = ReplaceEmojiCodeToUniCode(parentMessageCtrl.lblMessage.Text)
            ' The quoted text is converted from emoji codes to Unicode on every platform, unlike
            ' the typed text in Send.
            newMessage = StringHelper.GetReplyJsonMessage(newMessage, parentMessageCtrl.lblName.Text, parentMessageCtrl.MessageDate, messageBody, parentMessageCtrl.IsFile, "", "", "", False, parentMessageCtrl.ReplyPrivateKey)
        Catch ex As Exception
        End Try
        Return newMessage
    End Function

    ''' <summary>
    ''' The send picture is disabled while sending, and the form closes afterwards even when Send
    ''' dropped an empty message.
    ''' </summary>
    Private Sub picSend_Click(sender As Object, e As EventArgs) Handles picSend.Click
        Me.Cursor = Cursors.WaitCursor
        picSend.Enabled = False
        Try
            Send()
        Catch ex As Exception
            LogData(ex)
        End Try
        Me.Cursor = Cursors.Default
        picSend.Enabled = True
        CloseForm()
    End Sub

    Private Sub CloseForm()
        Me.Close()
    End Sub

    Private Sub frmReplyMessage_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Escape
                    CloseForm()
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtMessage_TextChanged(sender As Object, e As EventArgs) Handles txtMessage.TextChanged
        CheckSendBoxRTL()
    End Sub
    Private Sub frmReplyMessage_InputLanguageChanged(sender As Object, e As InputLanguageChangedEventArgs) Handles MyBase.InputLanguageChanged
        ' A change of keyboard language forces a full right-to-left check instead of one based
        ' only on the text.
        CheckSendBoxRTL(True)
    End Sub
    ''' <summary>
    ''' Switching RightToLeft on a text box can leave text selected. If nothing was selected before
    ''' the switch, the selection is cleared again so the next keystroke does not overwrite text.
    ''' </summary>
    Private Sub CheckSendBoxRTL(Optional isFullRTL As Boolean = False)
        Try
            Dim align As System.Windows.Forms.RightToLeft = CheckRTL(txtMessage.Text, isFullRTL)
            If Not (txtMessage.RightToLeft = align) Then
                Dim selLen As Int16 = txtMessage.SelectionLength
                txtMessage.RightToLeft = align

                If (selLen = 0) AndAlso (txtMessage.SelectionLength > 0) Then
                    txtMessage.SelectionLength = 0
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
