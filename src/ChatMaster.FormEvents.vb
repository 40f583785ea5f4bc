' Sets up a chat window either for a group room or for one user, shows the first message of a new
' chat, and reacts to the form's life-cycle events (initiate, activate, deactivate, normal state,
' closing). Each constructor fills ExtendsArgs with the chat's keys, message type and flags.
' ICHAT_TABS gets that object through AddControlsHandler: the room constructor hands it over
' directly, and DisplayInitialMessage hands it over after rendering history and the default
' message. ChatMaster_Initiate must create the browser document before reading its DOM and
' registering the web tab. HideRDPopup and RDPopupInPopupView choose which voice, video or
' remote-desktop popup to show, using the global VOICECALL, VIDEOCALL and REMOTEDESK flags and
' their keys.
Imports System.Threading
Imports OM.Common
Imports System.Web
Imports System.Media
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    ''' <summary>
    ''' Built with a reference to this form; ChatMaster_Initiate assigns it as the browser's
    ''' ObjectForScripting, but only when no scripting object is set yet.
    ''' </summary>
    Public ChatScript As New ChatScriptHelper(Me)
    Dim _defaultlang As String = "en"
    Dim userloglistcount As Integer = 0
    ''' <summary>
    ''' Per-chat state (keys, message type, default message, flags) that the constructors fill and
    ''' that is passed to ICHAT_TABS and the display methods.
    ''' </summary>
    Public ExtendsArgs As New ExtendsChatArgs
    Dim sendmousedown As Boolean = False
    Public Chatwindow As String = String.Empty
    Dim _sendLostfocus As Boolean = False
    Dim _chatInterval As Int16 = -1
    Dim _chatStatusShowingInterval As Int16 = -1
    Dim _nextFind As Boolean = False
    ''' <summary>
    ''' Parsed once from an HTML hex colour when the form is created.
    ''' </summary>
    Public _chatBackColor As Color = ColorTranslator.FromHtml("#fdfafa")
    Dim _chatCommand As String = String.Empty
    Dim _noOfMessage As Int16 = 10
    Dim _prevChatType As String = String.Empty
    Dim _waterMarkText As String = "Add Caption.... (press enter to send)"
    Private ReadOnly _lock As New Object

    Private Filez As String = ""
    Dim isrecording As Boolean = False
    ''' <summary>
    ''' Values of the Win32 mouse_event flags for pressing (&amp;H2) and releasing (&amp;H4) the
    ''' left button.
    ''' </summary>
    Dim MOUSEEVENTF_LEFTDOWN As Integer = &H2
    Dim MOUSEEVENTF_LEFTUP As Integer = &H4
    ''' <summary>
    ''' Only builds the designer controls and swallows any failure, so ExtendsArgs stays unfilled on
    ''' this path.
    ''' </summary>
    Public Sub New()
        Try
            ' This call is required by the designer. 
            InitializeComponent()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Group-chat constructor: the tab key is the room's bare JID and the message type is
    ''' groupchat. Exceptions are swallowed without logging.
    ''' </summary>
    Public Sub New(ByVal roomKey As OM.Packet.Jid)
        Try
            ' This call is required by the designer.
            InitializeComponent()
            DoubleBuffered = True
            DoubleBufferedToAllControls(Me)
            Key = roomKey.Bare
            ExtendsArgs.Key = Key
            ImageKey = "GChat"
            ' The send key is the room's bare JID plus "/" and the local display name. For
            ' example, room "team@conf" and display name "Ann" give "team@conf/Ann".
            _sendKey = New OM.Packet.Jid(String.Format("{0}/{1}", roomKey.Bare, ExClient.Client.Displayname))
            ExtendsArgs.SendKey = _sendKey
            ExtendsArgs.MessageType = OM.Packet.protocol.client.MessageType.groupchat
            Text = "Group Chat"
            Icon = My.Resources.chat_bubble1
            ExtendsArgs.IsGroupChat = True
            ' Group chats register with ICHAT_TABS right here. The one-user constructor leaves
            ' registration to DisplayInitialMessage.
            ICHAT_TABS.AddControlsHandler(Me, ExtendsArgs)
            webChat.AllowWebBrowserDrop = False
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' One-to-one constructor. The optional flags are stored for later use: AutoSend makes
    ''' DisplayInitialMessage send msg at once, Notes stops the chat being marked new, and
    ''' AlertOnStatus is kept in _AlertOnStatus.
    ''' </summary>
    Public Sub New(ByVal toU As OM.User.User, ByVal msg As OM.Packet.protocol.client.Message, Optional ByVal autoSend As Boolean = False, Optional ByVal Open As Boolean = False, Optional ByVal Notes As Boolean = False, Optional ByVal AlertOnStatus As Boolean = False)
        Try
            ' This call is required by the designer.
            InitializeComponent()
            ExtendsArgs.ToUser = toU
            ' The send key keeps the user's full JKey, while Key and ExtendsArgs.Key use only its
            ' bare part.
            _sendKey = toU.JKey
            Key = toU.JKey.Bare
            ExtendsArgs.Key = Key
            ExtendsArgs.SendKey = _sendKey
            ExtendsArgs.ToUser = toU
            ExtendsArgs.Open = Open
            ImageKey = "Chat"
            Icon = My.Resources.chat_bubble1
            Text = ExtendsArgs.ToUser.Name + " - Chat"
            Tag = "Chat"
            ExtendsArgs.MessageType = OM.Packet.protocol.client.MessageType.chat
            ExtendsArgs.AutoSend = autoSend
            _AlertOnStatus = AlertOnStatus

            ExtendsArgs.DefaultMessage = msg
            ' LastMessage is seeded only when a message was passed; with msg Nothing it keeps
            ' whatever value it already had.
            If ExtendsArgs.DefaultMessage IsNot Nothing Then ExtendsArgs.LastMessage = ExtendsArgs.DefaultMessage.Body
            ExtendsArgs.IsNotes = Notes

        Catch ex As Exception
            ' Unlike the other two constructors, failures here are logged.
            LogData(ex)

        End Try
    End Sub
    ''' <summary>
    ''' Resets the gallery state: the view becomes None and userloglistcount returns to 0. The
    ''' search-panel labels change only while pnlSearch is visible.
    ''' </summary>
    Public Sub UnCheckGalleryMenu(xArg As ExtendsChatArgs, Optional gallerydisplay As Boolean = True)
        Try
            userloglistcount = 0
            xArg.GalleryView = GalleryType.None
            If pnlSearch.Visible Then
                ' True removes both the log and starred-message labels. False puts them back, but
                ' only when lblViewLog is missing, so repeated calls do not add duplicates.
                If gallerydisplay Then
                    pnlSearch.Controls.Remove(lblViewLog)
                    pnlSearch.Controls.Remove(lblStarredMsg)

                Else
                    If Not pnlSearch.Contains(lblViewLog) Then
                        pnlSearch.Controls.Add(lblViewLog)
                        pnlSearch.Controls.Add(lblStarredMsg)
                    End If

                End If
            End If

        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Informs start of chat with new user with its first message
    ''' </summary>
    Public Sub DisplayInitialMessage(ByVal xArg As ExtendsChatArgs, Optional ByVal isActive As Boolean = True)
        Try
            ' History is loaded first so that the first message is rendered after the earlier log
            ' entries.
            LoadSmoothChatLogs(xArg, xArg.HistoryFirstMessageDate, xArg.HistoryFirstMessageID, True, False)
            ' AutoSend path: the browser document must exist before OutgoingMessage renders into
            ' it. The message is then shown locally and sent through the client.
            If xArg.AutoSend Then
                BrowserControlDocumentWrite()
                OutgoingMessage(xArg, xArg.DefaultMessage, False)
                ExClient.Client.Send(xArg.DefaultMessage)
            ElseIf xArg.DefaultMessage IsNot Nothing Then
                ' A default message whose sender is the local account is shown as outgoing. A
                ' message carrying a "task" attribute is rendered as incoming even when the local
                ' account sent it.
                If xArg.DefaultMessage.From IsNot Nothing AndAlso _
                            xArg.DefaultMessage.From.Bare = ExClient.Client.UserKey Then
                    ' Seal mode is switched on only if the chat is not already sealed and the
                    ' message has a seal chat or seal group-chat type.
                    If Not xArg.IsSeal Then
                        If xArg.DefaultMessage.Type = OM.Packet.protocol.client.MessageType.sealchat OrElse xArg.DefaultMessage.Type = OM.Packet.protocol.client.MessageType.sealgroupchat Then
                            ToggleSeal(xArg, True)
                        End If
                    End If
                    If xArg.DefaultMessage.HasAttribute("task") Then
                        IncomingMessage(xArg, xArg.DefaultMessage, False, False)
                    Else
                        OutgoingMessage(xArg, xArg.DefaultMessage, True)
                    End If
                Else
                    ' For an incoming seal chat, SetSeal's third argument is True when the
                    ' sender's user ID equals the local user ID.
                    If xArg.DefaultMessage.Type = OM.Packet.protocol.client.MessageType.sealchat Then
                        SetSeal(xArg, True, UserID(xArg.DefaultMessage.From).Equals(ExClient.Client.UserId))
                    End If
                    IncomingMessage(xArg, xArg.DefaultMessage, False, False)

                    ''' View chat instantly. If message from default view of user.x.Event
                    If DEFAULTVIEW AndAlso xArg.DefaultMessage.SelectSingleElement(GetType(OM.Packet.protocol.x.Event)) IsNot Nothing AndAlso DirectCast(xArg.DefaultMessage.SelectSingleElement(GetType(OM.Packet.protocol.x.Event)), OM.Packet.protocol.x.Event).Acknowledge Then
                        ' This runs in addition to IncomingMessage, and only in default view when
                        ' the x.Event element has Acknowledge set.
                        ChangeEmojiMsgToCodeIntab(xArg, xArg.DefaultMessage, False)
                    End If
                End If
            End If

            ' Notes chats are never flagged as new, even when they carry a default message.
            If xArg.DefaultMessage IsNot Nothing AndAlso Not xArg.IsNotes Then
                xArg.NewChat = True
            End If

            ' The default message is cleared so a later call does not render or send it again; the
            ' tab is then registered with the updated args.
            xArg.DefaultMessage = Nothing
            ICHAT_TABS.AddControlsHandler(Me, xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the page only when the browser has no document yet, so later calls leave existing
    ''' chat content alone. The same HTML is set as DocumentText and also written into the document.
    ''' </summary>
    Public Sub BrowserControlDocumentWrite()
        Try
            If webChat.Document Is Nothing Then
                Dim html As String = GetBrowserDocumentText()
                webChat.DocumentText = html
                webChat.Document.Write(html)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub DisplayNewChatLog(ByVal xArg As ExtendsChatArgs)
        ICHAT_TABS.DisplayNewChatLog(Me, xArg)
    End Sub

    '''<summary>
    ''' Chat Tabs working Methods
    ''' </summary>

#Region "Chat tab controls"

    ''' <summary>
    ''' Refreshes the stored scroll position only when both the document and its body exist. Errors
    ''' are ignored.
    ''' </summary>
    Public Overridable Sub Init()

        Try
            If webChat.Document IsNot Nothing AndAlso webChat.Document.Body IsNot Nothing Then
                SetScrollPosition(GetExtendsArg)
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Saves the bottom scroll offset, computed by ICHAT_TABS, into xArg.ScrollBot.
    ''' </summary>
    Public Sub SetScrollPosition(ByVal xArg As ExtendsChatArgs)
        Try
            If webChat.Document Is Nothing Then Exit Sub
            xArg.ScrollBot = ICHAT_TABS.GetBodyScrollBottom(Me, xArg)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Applies only in popup view. The 450x400 minimum is set when the minimum width is not already
    ''' 450, and CheckWindowLocation then runs.
    ''' </summary>
    Private Sub SetMinSize()

        Try
            If WINDOW_VIEW <> WindowViewType.Popup Then Return
            If Not MinimumSize.Width = 450 Then
                MinimumSize = New Size(450, 400)

            End If
            CheckWindowLocation()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Closing runs in order: clear the user popup selection, tell any open snip editor about this
    ''' chat, honour CLOSETAB_CANCEL, skip the local account's own chat, then ask about unsent text.
    ''' </summary>
    Private Sub ChatMaster_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Return
            frmUsers.ClearSelectedUserPopupview()
            If _snipImageEditor IsNot Nothing Then _snipImageEditor.OpenChat(xArg.Key)
            If CLOSETAB_CANCEL Then Return

            If xArg.Key = ExClient.Client.UserKey Then Return
            Dim strTemp As String = txtSend.Text.Trim

            ' Text that is empty after Trim, or exactly "/q", does not count as an unsent message.
            If strTemp.Equals("") = False AndAlso strTemp.Equals("/q") = False Then

                Dim RT As DialogResult = MessageBox.Show(ChangeLanguageForText("There is an unsent message. Discard it?"), PRODUCT_NAME, MessageBoxButtons.YesNo)
                If RT = DialogResult.No Then
                    ' CLOSE_CANCEL records the user's answer for other code; answering No also
                    ' cancels this close.
                    CLOSE_CANCEL = True
                    e.Cancel = True
                Else
                    CLOSE_CANCEL = False
                End If
            End If


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' For each active session (voice, video, remote desktop) whose key matches this chat and whose
    ''' tag is "G", hides this chat's popup. It may then show another session's popup instead.
    ''' </summary>
    Private Sub HideRDPopup(xArg As ExtendsChatArgs, Optional isrdclose As Boolean = False)
        Try
            If VOICECALL Then
                If xArg.Key.Equals(VOICECALL_KEY) AndAlso xArg.RDVC.Voicechat AndAlso xArg.VoiceChatTag.Equals("G") Then
                    xArg.RDVC.DeActivatePopup()
                    ' xArg.Key already equals VOICECALL_KEY here, so this lookup returns the voice
                    ' chat's args again. The voice popup is re-shown with REMOTEDESK passed as the
                    ' fourth argument.
                    If isrdclose AndAlso VOICECALL Then
                        Dim extvoicecall As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
                        If extvoicecall.RDVC.Voicechat AndAlso extvoicecall.VoiceChatTag.Equals("G") Then
                            extvoicecall.RDVC.ActivatePopup(xArg.MuteChatTag, False, True, REMOTEDESK, "")
                        End If
                    End If
                    ' When remote desktop runs in a different chat and this side is the sender,
                    ' that chat's remote-desktop popup is shown in place of the hidden one.
                    If REMOTEDESK AndAlso Not xArg.Key.Equals(REMOTEDESK_KEY) Then
                        Dim extRemotedesktop As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                        If extRemotedesktop.RD.RemoteDesktop = True AndAlso extRemotedesktop.RD.Senderr AndAlso extRemotedesktop.remotedesktopTag.Equals("G") Then
                            extRemotedesktop.RD.ActivatePopup(xArg.MuteChatTag, False, False, True, "")
                        End If
                    End If
                End If
            End If
            If VIDEOCALL Then
                ' The video branch mirrors the voice one with RDV and VideoChatTag, and it also
                ' matches on VOICECALL_KEY.
                If xArg.Key.Equals(VOICECALL_KEY) AndAlso xArg.RDV.Videochat AndAlso xArg.VideoChatTag.Equals("G") Then

                    xArg.RDV.DeActivatePopup()
                    If isrdclose AndAlso VIDEOCALL Then
                        Dim extvoicecall As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
                        If extvoicecall.RDV.Videochat AndAlso extvoicecall.VideoChatTag.Equals("G") Then
                            extvoicecall.RDV.ActivatePopup(xArg.MuteChatTag, False, True, REMOTEDESK, "")
                        End If
                    End If
                    If REMOTEDESK AndAlso Not xArg.Key.Equals(REMOTEDESK_KEY) Then
                        Dim extRemotedesktop As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                        If extRemotedesktop.RD.RemoteDesktop = True AndAlso extRemotedesktop.RD.Senderr AndAlso extRemotedesktop.remotedesktopTag.Equals("G") Then
                            extRemotedesktop.RD.ActivatePopup(xArg.MuteChatTag, False, False, True, "")
                        End If
                    End If
                End If

            End If
            If REMOTEDESK Then
                ' Only the sending side of a remote-desktop chat tagged "G" hides its popup. A
                ' voice popup running in another chat is then shown.
                If xArg.Key.Equals(REMOTEDESK_KEY) AndAlso xArg.RD IsNot Nothing AndAlso xArg.RD.Senderr AndAlso xArg.RD.RemoteDesktop = True AndAlso xArg.RD.Senderr AndAlso xArg.remotedesktopTag.Equals("G") Then
                    xArg.RD.DeActivatePopup()
                    If VOICECALL AndAlso Not xArg.Key.Equals(VOICECALL_KEY) Then
                        Dim extvoicecallarg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
                        If extvoicecallarg.RDVC.Voicechat AndAlso extvoicecallarg.VoiceChatTag.Equals("G") Then
                            extvoicecallarg.RDVC.ActivatePopup(xArg.MuteChatTag, False, True, False, "")
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' On activation: start the browser refresh timer, stop any auto-close timer, stop window
    ''' flashing, then update selection, size, drag state, new-message checks and focus.
    ''' </summary>
    Private Sub ChatMaster_Activated() Handles Me.OnFormActivated

        Try
            If IsDisposed Then Exit Sub
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Return
            StartRefreshWebbrowserTimer(xArg.Key)
            If TmrChatclose.Enabled Then
                StopAutoCloseTimer(xArg)
            End If

            FlashWin.StopWin(Me.Handle)


            ' Outside default view, activating the window selects the user in the list and records
            ' this chat as CHAT_KEY.
            If Not DEFAULTVIEW Then
                frmUsers.ChangeUserSelection(xArg.Key, False)
                CHAT_KEY = xArg.Key
            End If


            SetMinSize()

            ' Popup windows mark the title label with "M" and turn off resizing.
            If WINDOW_VIEW = WindowViewType.Popup Then
                lblTitle.Tag = "M"
                ENABLE_RESIZE = False
            End If

            DisableDragControls(xArg, True)

            CheckNewMessageExists()

            If Not DEFAULTVIEW Then ChangeMinimizedWindowState()
            'Check if for activate mail window focused?
            If Not DEFAULTVIEW AndAlso Not frmMain.CheckWindowActive("") Then SetSendFocus(True)
        Catch ex As Exception
            LogData("ChatMaster_Activated", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Chooses which call popup to show when a popup-view chat holds the voice, video or
    ''' remote-desktop session.
    ''' </summary>
    Public Sub RDPopupInPopupView(ByVal xArg2 As ExtendsChatArgs)
        Try

            If VOICECALL AndAlso xArg2.Key.Equals(VOICECALL_KEY) Then
                Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)

                If xArg.RDVC.Voicechat AndAlso xArg.VoiceChatTag.Equals("G") Then
                    ' If the same chat also sends remote desktop, the remote-desktop popup is
                    ' hidden and the voice popup is shown with the remote-desktop flag.
                    If REMOTEDESK AndAlso REMOTEDESK_KEY.Equals(VOICECALL_KEY) AndAlso xArg.RD.Senderr Then
                        xArg.RD.DeActivatePopup()
                        xArg.RDVC.ActivatePopup(xArg.MuteChatTag, False, True, REMOTEDESK, xArg.VoiceChatTag)
                    ElseIf REMOTEDESK AndAlso Not REMOTEDESK_KEY.Equals(VOICECALL_KEY) Then
                        Dim xArgrd As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                        If xArgrd.RD.Senderr Then xArgrd.RD.ActivatePopup(xArgrd.MuteChatTag, False, True, REMOTEDESK, xArg.VoiceChatTag)
                    Else
                        xArg.RDVC.ActivatePopup(xArg.MuteChatTag, False, True, False, xArg.VoiceChatTag)
                    End If
                End If
            ElseIf VIDEOCALL AndAlso xArg2.Key.Equals(VOICECALL_KEY) Then
                Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
                ' Unlike the voice branch, the video branch first checks that RDV exists.
                If xArg.RDV IsNot Nothing Then
                    If xArg.RDV.Videochat AndAlso xArg.VideoChatTag.Equals("G") Then
                        If REMOTEDESK AndAlso REMOTEDESK_KEY.Equals(VOICECALL_KEY) AndAlso xArg.RD.Senderr Then
                            xArg.RDV.ActivatePopup(xArg.MuteChatTag, True, False, REMOTEDESK, xArg.VoiceChatTag)
                        ElseIf REMOTEDESK AndAlso Not REMOTEDESK_KEY.Equals(VOICECALL_KEY) Then
                            Dim xArgrd As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                            If xArgrd.RD.Senderr Then xArgrd.RD.ActivatePopup(xArgrd.MuteChatTag, True, False, REMOTEDESK, xArg.VoiceChatTag)

                        Else
                            xArg.RDV.ActivatePopup(xArg.MuteChatTag, False, True, False, xArg.VoiceChatTag)
                        End If
                    End If
                End If
            ElseIf REMOTEDESK AndAlso xArg2.Key.Equals(REMOTEDESK_KEY) Then
                ' A remote-desktop-only chat shows its popup and passes the current VIDEOCALL and
                ' VOICECALL flags through.
                Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                If xArg.RD.RemoteDesktop AndAlso xArg.RD.Senderr AndAlso xArg.remotedesktopTag.Equals("G") Then
                    xArg.RD.ActivatePopup(xArg.MuteChatTag, VIDEOCALL, VOICECALL, True, xArg.VoiceChatTag)
                End If
            End If
        Catch ex As Exception
            LogData("RDPopupInPopupView", ex)
        End Try

    End Sub


    ''' <summary>
    ''' Outside default view, restores the saved CHAT_LEFT, CHAT_TOP, CHAT_WIDTH and CHAT_HEIGHT
    ''' bounds, converted to integers.
    ''' </summary>
    Private Sub Normalwindowstate() Handles Me.NormalState
        Try
            If Not _defaultView Then
                Me.Location = New Point(CInt(CHAT_LEFT), CInt(CHAT_TOP))
                Me.Left = CInt(CHAT_LEFT)
                Me.Top = CInt(CHAT_TOP)
                Me.Width = CInt(CHAT_WIDTH)
                Me.Height = CInt(CHAT_HEIGHT)
            End If
        Catch ex As Exception
            LogData("Normalwindowstate", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Reverses the activation step by calling DisableDragControls with False, only outside default
    ''' view.
    ''' </summary>
    Private Sub ChatMaster_Deactivate() Handles Me.OnFormDeactivated
        Try
            If Not _defaultView Then
                Dim xArg As ExtendsChatArgs = GetExtendsArg()
                DisableDragControls(xArg, False)
            End If

        Catch ex As Exception
            LogData("ChatMaster_Deactivate", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The order matters: the document is written before DomDocument is read, because without it
    ''' webChat.Document is Nothing and the rest is skipped after logging. Styles and the scripting
    ''' object come next, and the tab is registered last.
    ''' </summary>
    Private Sub ChatMaster_Initiate() Handles Me.Initiate
        Try
            RemoveWebbrowserControlHandler()
            BrowserControlDocumentWrite()
            _htmlDocument = TryCast(webChat.Document.DomDocument, mshtml.IHTMLDocument2)
            LoadStyleSheet(webChat)
            If webChat.ObjectForScripting Is Nothing Then webChat.ObjectForScripting = ChatScript
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(Me.Key)
            ICHAT_TABS.AddWebChatTab(Me, xArg, True)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing for Nothing args or sealed chats; otherwise the extra tool icons are shown.
    ''' </summary>
    Public Sub AddChatToolIcons(ByVal xArg As ExtendsChatArgs)
        Try
            If xArg IsNot Nothing AndAlso Not xArg.IsSeal Then
                DisplayChatToolMoreIcons(xArg)

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region
End Class
