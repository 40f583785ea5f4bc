' Handles the events raised by the embedded chat browser (right-click, scroll, text selection,
' keys and drag start) and tears the chat window down when it closes. A right-click resets the
' context menu to a base state and asks ICHAT_DESIGN.ShowCURDMenu for a message ID.
' SetActiveElement then stores the matching element in _activeElement, which the menu and forward
' actions work on. Scrolling to the top loads older history, and during a text search it repeats
' through _roomMessageLoadCount and _isTextSearch. Closing the form runs ClearAll, which stops
' timers, sends call and remote-desktop cancel commands, removes the handlers that
' AddControlsHandler attached and disposes the browser.
#Region "Imports"

Imports System.ComponentModel
Imports System.ComponentModel.Design.ObjectSelectorEditor
Imports System.Deployment.Application
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Permissions

Imports System.Web
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Web.UI
Imports OM
Imports OM.Common
Imports OM.ChatCommands
Imports OM.Client
Imports OM.Core
Imports OM.Core.Classes
Imports OM.Packet
Imports OM.User
Imports GalriTec
Imports TortaTro.XMPP
Imports TortaTro.MyAcceptForm
Imports OM.DragDrop
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports System.Data.SQLite
Imports TortaTro.ChatRoom
Imports mshtml
Imports System.Web.Script.Serialization


#End Region

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

#Region "Methods"
    ''' <summary>
    ''' Handles right-clicks only, since button 2 is the right mouse button in the IHTMLEventObj
    ''' model. _activeElement is cleared first so a message picked by an earlier click is never
    ''' acted on when no new message is found.
    ''' </summary>
    Private Sub WebChat_mousedown(pEvtObj As IHTMLEventObj)
        Try
            _activeElement = Nothing
            If pEvtObj.button = 2 Then
                Dim targetElement As IHTMLElement = pEvtObj.srcElement
                If targetElement Is Nothing Then Exit Sub
                ' Elements whose innerHTML is Nothing stop the handler unless they are images, so
                ' a right-click on an image can still open the menu.
                If targetElement.innerHTML Is Nothing Then If targetElement.tagName.ToUpper <> "IMG" Then Exit Sub
                Dim strName As String = targetElement.tagName.ToUpper
                If strName = "P" Or strName = "PRE" Then
                    targetElement = targetElement.parentElement
                End If

                ' View Log is hidden for one-to-one (chat type) conversations and shown for every
                ' other message type.
                If GetExtendsArg.MessageType = Packet.protocol.client.MessageType.chat Then
                    mnuViewLog.Visible = False
                Else
                    mnuViewLog.Visible = True
                End If

                ' Every per-message item is hidden here, so the menu starts from a base state.
                ' Each one stays hidden unless something turns it on before the menu is shown, for
                ' example ShowEditMessageMenu.
                mnuCopyLastMessage.Visible = False
                ' Send Clipboard Image is offered only when the clipboard holds an image and
                ' FILE_BLOCK is off.
                If Clipboard.ContainsImage AndAlso Not FILE_BLOCK Then
                    mnuSendClipboardImage.Visible = True
                Else
                    mnuSendClipboardImage.Visible = False
                End If
                EnableCopyPaste()
                mnuEditMessage.Visible = False
                mnuDeleteMessage.Visible = False
                tsSepEditMessage.Visible = False
                mnuReplyMessage.Visible = False
                mnuReplyPrivately.Visible = False
                mnuForwardMessage.Visible = False
                mnuOpenFileFolder.Visible = False
                mnuMoveFile.Visible = False
                mnuAcknowledgeMessage.Visible = False
                mnuSendAcknowledgedMessage.Visible = False
                mnustarredmsg.Visible = False
                mnuCreateAsTask.Visible = False
                Dim messageID As String
                ' The menu opens only when ShowCURDMenu returns True and messageID is no longer
                ' Nothing afterwards. Otherwise _activeElement stays Nothing from the reset above.
                If ICHAT_DESIGN.ShowCURDMenu(Me, pEvtObj, messageID) AndAlso messageID IsNot Nothing Then

                    SetActiveElement(messageID)
                    CheckFavoriteMessage(messageID)
                    ' The menu is placed at the event's client coordinates relative to the webChat
                    ' control.
                    mnuChatReceive.Show(webChat, New Point(pEvtObj.clientX, pEvtObj.clientY))

                End If
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves a message ID to its DOM element by the "c_" prefix, so ID "123" looks up "c_123". A
    ''' null or empty ID, or an ID with no matching element, leaves _activeElement as Nothing.
    ''' </summary>
    Private Sub SetActiveElement(messageID As String)
        Try
            _activeElement = Nothing
            If Not String.IsNullOrEmpty(messageID) Then
                _activeElement = webChat.Document.GetElementById($"c_{messageID}")
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards a message without going through the context menu. The active element is set first,
    ''' and then the forward click handler runs with Nothing as its sender and event args.
    ''' </summary>
    Public Sub QuickForward(messageID As String)
        Try
            SetActiveElement(messageID)
            mnuForwardMessage_Click(Nothing, Nothing)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hides the reply arrow once the view is at the bottom. Three cases count: top equals scroll
    ''' height minus client height, top equals scroll height minus the control height, or the
    ''' content is shorter than the viewport. Example: height 1200, client 400, top 800 gives 800 =
    ''' 800, so the arrow is hidden. DoEvents lets the hide repaint at once.
    ''' </summary>
    Public Sub HideReplyArrowOnScroll(xArg As ExtendsChatArgs)
        Try
            Dim docRect As Rectangle = ICHAT_TABS.GetBodyScrollRectangle(Me, xArg)
            Dim clientRect As Rectangle = ICHAT_TABS.GetBodyClientRectangle(Me, xArg)
            Dim iTop = docRect.Top
            Dim height = docRect.Height
            Dim clientHeight = clientRect.Height
            If (iTop = height - clientHeight OrElse iTop = height - webChat.Height OrElse height - clientHeight < 0) Then
                picReplyMsgArrow.Visible = False
                xArg.IsReplyMsgArrow = False
                Application.DoEvents()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads older history when the transcript is scrolled to the top. AndAlso binds tighter than
    ''' OrElse, so the early True return covers (group chat that is not a plugin group chat) OR any
    ''' plugin chat.
    ''' </summary>
    Public Function WebChat_OnScroll(xArg As ExtendsChatArgs, Optional isFromSearch As Boolean = False) As Boolean
        Try
            If xArg.IsGroupChat AndAlso Not xArg.IsPluginGroupChat OrElse xArg.IsPlugin Then
                Return True
            End If

            Dim start As Integer = ICHAT_TABS.GetBodyScrollTop(Me, xArg)

            ' Reads as (scrolled to top AndAlso the body has content) OrElse isFromSearch. A
            ' search-driven call therefore loads regardless of the scroll position.
            If start = 0 AndAlso Not String.IsNullOrEmpty(webChat.Document.Body.InnerHtml) OrElse isFromSearch Then

                ' A real user scroll ends text-search mode, which stops the recursive loading
                ' below from running.
                If Not isFromSearch AndAlso _isTextSearch Then
                    _isTextSearch = False
                End If

                Dim status As Boolean
                ' Chat rooms, plugin group chats and every history type except All load through
                ' LoadSmoothChatLogs, whose result drives the recursion. With All history the
                ' previous-messages link is clicked instead and status stays False.
                If xArg.IsChatRoom OrElse xArg.IsPluginGroupChat Then
                    status = LoadSmoothChatLogs(xArg, xArg.HistoryFromDate, xArg.HistoryFirstMessageID, False, isFromSearch)
                ElseIf xArg.ChatHistoryType = ChatHistoryType.All Then
                    ClickPrevMessageLink(xArg, xArg.HistoryFirstMessageID)
                Else
                    status = LoadSmoothChatLogs(xArg, xArg.HistoryFromDate, xArg.HistoryFirstMessageID, False, isFromSearch)
                End If

                ' While searching, each pass increments _roomMessageLoadCount. When the page
                ' script reports "1" for the highlight comparison and the load succeeded, another
                ' batch is loaded recursively until the counter reaches 5. Example: the count goes
                ' from 4 to 5, 5 < 5 is False, and loading stops. This method never resets the
                ' counter.
                If _isTextSearch Then
                    _roomMessageLoadCount += 1

                    If webChat.Document.InvokeScript("isequalprevhighlightslength").ToString() = "1" Then
                        If xArg.IsChatRoom OrElse xArg.IsPluginGroupChat Then
                            If status AndAlso _roomMessageLoadCount < 5 Then
                                WebChat_OnScroll(xArg, isFromSearch)
                            End If
                        Else
                            If xArg.ChatHistoryType <> ChatHistoryType.All Then
                                If status AndAlso _roomMessageLoadCount < 5 Then
                                    WebChat_OnScroll(xArg, isFromSearch)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' On an exception the error is logged and the function falls through, returning the
            ' Boolean default False.
            Return True
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' Clears highlights only while the search panel is visible. It pairs with ResumeHighlightText,
    ''' which re-runs FindPrevious with the current search box text.
    ''' </summary>
    Public Sub SuspendHighlightText()
        Try

            If pnlSearch.Visible Then
                ClearHighlightText(True)
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ResumeHighlightText()
        Try

            If pnlSearch.Visible Then
                FindPrevious(txtSearchLog.Text)
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns on the per-message menu items for one message. Reply and Forward are always shown,
    ''' Reply Privately only in group chats and rooms, and Starred only for non-OTR messages. File
    ''' messages get Open Folder and Move, and other messages get Create As Task when the task
    ''' plugin is enabled. The message time and sender then decide edit, delete and acknowledge.
    ''' </summary>
    Public Sub ShowEditMessageMenu(messageID As String, msgTime As String, displayName As String, rread As String, _
                                   Optional isFile As Boolean = False, Optional isotr As Boolean = False, Optional isVideoConference As Boolean = False, Optional isApiNotify As Boolean = False)
        Try
            Dim tspan As TimeSpan
            Dim xArg = GetExtendsArg
            tsSepEditMessage.Visible = True

            mnuReplyMessage.Visible = True
            mnuReplyPrivately.Visible = False
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                mnuReplyPrivately.Visible = True
            End If

            mnuForwardMessage.Visible = True
            If Not isotr Then
                mnustarredmsg.Visible = True
            Else
                mnustarredmsg.Visible = False
            End If

            If isFile Then
                mnuOpenFileFolder.Visible = True
                mnuMoveFile.Visible = True
            Else
                mnuCreateAsTask.Visible = PluginServices.IsTaskPluginEnabled
            End If

            ' When msgTime is not a date, the method stops here. Edit, delete and acknowledge stay
            ' hidden, and the isApiNotify overrides at the end are skipped.
            If Not IsDate(msgTime) Then Exit Sub

            tspan = Now() - Date.Parse(msgTime)
            ' Acknowledge items are offered only when the page has no element with the ID "a_"
            ' plus the message ID.
            Dim e As HtmlElement = webChat.Document.GetElementById(String.Format("a_{0}", messageID))

            ' The message counts as the user's own when its decoded display name equals the
            ' client's display name.
            If StringHelper.DecodeEscapeSingleQuotes(displayName).Equals(ExClient.Client.Displayname) Then


                If Not isFile Then
                    If ENABLED_ACKNOWLEDGEMENT_MESSAGE AndAlso e Is Nothing Then
                        mnuAcknowledgeMessage.Visible = True
                    End If
                End If


                ' Edit and delete are allowed only within 3 minutes of the message time. Example:
                ' 2.5 minutes old is allowed, 3.1 is not. Files and video conferences can be
                ' deleted but not edited.
                If tspan.TotalMinutes <= 3 AndAlso ENABLED_EDIT_DELETE_MESSAGES Then
                    If Not isFile AndAlso Not isVideoConference Then
                        mnuEditMessage.Visible = True
                    End If
                    mnuDeleteMessage.Visible = True
                    tsSepEditMessage.Visible = True
                End If
            Else
                ' Someone else's file message returns here, so the isApiNotify block below is not
                ' reached for it.
                If isFile Then
                    Exit Sub
                Else
                    If ENABLED_ACKNOWLEDGEMENT_MESSAGE Then
                        ' The condition reduces to "not a group chat, or a chat room", so plain
                        ' group chats never offer Send Acknowledged.
                        If (Not xArg.IsChatRoom AndAlso Not xArg.IsGroupChat) OrElse xArg.IsChatRoom Then
                            If e Is Nothing Then
                                mnuSendAcknowledgedMessage.Visible = True
                            End If
                        End If
                    End If
                End If
            End If

            ' API notification messages never offer a private reply or either acknowledgement
            ' item.
            If isApiNotify Then
                mnuReplyPrivately.Visible = False
                mnuAcknowledgeMessage.Visible = False
                mnuSendAcknowledgedMessage.Visible = False
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When CHAT_AUTOCOPY is on, every selection change copies the selected range. The range is
    ''' formatted by FormatCopyMessage from its HTML and trimmed text and placed on the clipboard as
    ''' Unicode text. The body title shows a copied hint, and TmrAutoCopy is started. An empty
    ''' formatted result leaves the clipboard untouched.
    ''' </summary>
    Public Function WebChat_onselectionchange(pEvtObj As IHTMLEventObj) As Boolean
        Try
            If CHAT_AUTOCOPY Then
                Dim objSel As IHTMLTxtRange = DirectCast(DirectCast(webChat.Document.DomDocument, IHTMLDocument2).selection.createRange, IHTMLTxtRange)
                If objSel.text IsNot Nothing Then
                    Dim formattedSelection = ICHAT_DESIGN.FormatCopyMessage(objSel.htmlText, objSel.text.Trim)

                    If Not String.IsNullOrEmpty(formattedSelection) Then
                        webChat.Document.Body.SetAttribute("title", "Copied the selected text")
                        TmrAutoCopy.Enabled = True

                        Clipboard.Clear()
                        Clipboard.SetText(formattedSelection, TextDataFormat.UnicodeText)

                    End If

                End If
            End If
            Return True
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Keys typed while the transcript has focus are handled here. Ctrl+G (keyCode 71) sends a
    ''' buzz. Escape (27) first closes an open reply preview, then closes the chat when no edit is
    ''' in progress (_editmsgid empty), and otherwise cancels the edit. Every path returns False.
    ''' </summary>
    Private Function WebChat_keypress(pEvtObj As IHTMLEventObj) As Boolean
        Try
            Dim xArg = GetExtendsArg()
            If xArg Is Nothing Then Return False
            If pEvtObj.ctrlKey AndAlso pEvtObj.keyCode = 71 Then 'Ctrl + G
                SendBuzzMessage()
                Return False
            End If

            If pEvtObj.keyCode = 27 Then
                If _replyControl IsNot Nothing Then
                    HideReplyMessage()
                ElseIf xArg._editmsgid.Equals("") Then
                    CloseChat(xArg, True)
                Else
                    CancelEditMessage()
                End If
                Return False
            End If

            If Not txtSend.ReadOnly Then
                ' The key code becomes a character directly, so 97 appends "a". This sends typing
                ' in the transcript into the send box, unless the send box is read-only.
                txtSend.AppendText(Convert.ToChar(pEvtObj.keyCode))
            End If
            SetSendFocus(False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Ctrl+Tab (keyCode 9) moves to the next chat tab. Exceptions here are swallowed without
    ''' logging.
    ''' </summary>
    Private Function WebChat_keyup(pEvtObj As IHTMLEventObj) As Boolean
        Try

            If pEvtObj.ctrlKey AndAlso pEvtObj.keyCode = 9 Then           'Ctrl + Tab
                ICHAT_TABS.MoveToNextTab(Me, GetExtendsArg)
                Return False
            End If

        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Resets the shared drag state so no file from an earlier drag is dropped again.
    ''' </summary>
    Public Sub ClearDroppingFiles()
        Try
            dropFiles = Nothing
            FILEDRAG_PATH = String.Empty
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a Windows Forms drag from the browser. The parent's lower-cased classname decides the
    ''' case: "bullet" elements are not draggable, and a non-empty class is treated as a file link.
    ''' An empty class drags the message text, which the page script getchatmessage returns for the
    ''' element's ID. Both drags call DisableDragControls first, and the handler always returns
    ''' False after starting the drag.
    ''' </summary>
    Private Function WebChat_Dragstart(pEvtObj As IHTMLEventObj) As Boolean
        Try
            Dim classname = ""
            If pEvtObj.srcElement.parentElement.getAttribute("classname", 0) IsNot Nothing Then
                classname = pEvtObj.srcElement.parentElement.getAttribute("classname", 0).ToLower
            End If

            If classname.Contains("bullet") Then
                Return False
            End If

            If Not classname.Equals("") Then
                Dim href = HtmlHelper.GetSentFileName(pEvtObj.srcElement.outerHTML)
                ' CHATDRAG records the bare send key of this chat as the source of the drag.
                CHATDRAG = _sendKey.Bare

                ' If GetSentFileName returns its input unchanged, no sent-file link was found. The
                ' HTML is then read as a received file and passed through GetSentFileName again.
                If href.Equals(pEvtObj.srcElement.outerHTML) Then
                    href = HtmlHelper.GetSentFileName(HtmlHelper.GetReceivedFileName(pEvtObj.srcElement.outerHTML, pEvtObj.srcElement))
                End If

                If href IsNot Nothing Then
                    ClearDroppingFiles()
                    Dim uri As Uri = New Uri(href)
                    FILEDRAG_PATH = uri.LocalPath
                    If Not File.Exists(FILEDRAG_PATH) Then
                        FILEDRAG_PATH = String.Empty
                        Return False
                    End If
                    DisableDragControls(GetExtendsArg(), False)
                    DoDragDrop(FILEDRAG_PATH, DragDropEffects.All)
                End If

            Else
                Dim msg As String = webChat.Document.InvokeScript("getchatmessage", New String() {pEvtObj.srcElement.getAttribute("id", 0)})
                MSGDRAG = msg
                ' The dragged message element becomes _activeElement, the same state that the
                ' context menu actions use.
                _activeElement = webChat.Document.GetElementById(pEvtObj.srcElement.getAttribute("id", 0))
                DisableDragControls(GetExtendsArg(), False)
                DoDragDrop(msg, DragDropEffects.All)
            End If
            Return False
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Repaints the chat surfaces with a colour. White is replaced by #F8F7FD, records CHAT_KEY and
    ''' re-enables the drag controls. In tile view, a chat whose document background is #fdfafa and
    ''' which is not the active chat key returns before any repaint.
    ''' </summary>
    Public Sub ChangeBackgroundforChat(clr As Color)
        Try

            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            Dim isWhite As Boolean = (clr = Color.White)
            If isWhite Then
                clr = ColorTranslator.FromHtml("#F8F7FD")
                CHAT_KEY = xArg.Key

                DisableDragControls(xArg, True)

                Try
                    If WINDOW_VIEW = WindowViewType.Tiles Then
                        If webChat.Document.BackColor = ColorTranslator.FromHtml("#fdfafa") Then 'If Tab color is white, don't call this function.
                            If Not ICHAT_TABS.IsActiveChatKey(xArg) Then
                                Return
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try

            End If

            ' No repaint happens while a message is being edited (_editmsgid is not empty).
            If Not xArg._editmsgid.Equals("") Then Exit Sub

            pnlChatTool.BackColor = clr
            pnlChatToolContainer.BackColor = clr
            pnlViewLog.BackColor = clr
            lblChatStatus.BackColor = clr

            ' Group chats and rooms also recolour through the group chat form returned by
            ' ICHAT_TABS.
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                Dim groupChat As ChatMaster = ICHAT_TABS.GetGroupChatForm(xArg.Key)
                ICHAT_TABS.ChangeBGColor(groupChat, xArg, clr)
            End If

            Try
                ' A missing document is written and styled first, so the background style below
                ' has a body to apply to.
                If webChat.Document Is Nothing Then
                    BrowserControlDocumentWrite()
                    LoadStyleSheet()
                End If
            Catch ex As Exception
                Func.LogData("ChangeBackgroundforChat", ex)
            End Try

            Try

                ' Appends a CSS background colour in lower-case hex with two digits per channel.
                ' Example: RGB(248, 247, 253) gives "#f8f7fd".
                If webChat.Document IsNot Nothing Then webChat.Document.Body.Style = webChat.Document.Body.Style & ";background-color:" & $"#{clr.R:x2}{clr.G:x2}{clr.B:x2}"

            Catch ex As Exception
                Func.LogData("ChangeBackgroundforChat", ex)
            End Try

            ' A read-only send box keeps its own colour.
            If txtSend.ReadOnly Then
            Else
                txtSend.BackColor = clr
            End If

            ' For white, the send box gets focus only when this window is active and the main
            ' window's active tab text contains "Chat". Otherwise ActiveControl is cleared so no
            ' control keeps focus.
            If isWhite Then
                If WinMod.IsActiveWindow(Handle) AndAlso frmMain.GetActiveTabText().Contains("Chat") Then
                    SetSendFocus(False)
                Else
                    ActiveControl = Nothing
                End If

            End If


        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Invites one user to a group call with an iq message sent to the user's JKey. A str of
    ''' "voice" sends the start-voice command, and any other value sends start-video. G=1 and gkey
    ''' carry the group's bare key. Afterwards the video channel and sender are cleared and the call
    ''' tooltips are reset.
    ''' </summary>
    Public Sub GreyIconCmd(xArg As ExtendsChatArgs, ukey As Integer, str As String)
        Try
            Dim m As New Packet.protocol.client.Message
            m.Type = Packet.protocol.client.MessageType.iq
            m.To = UserCollection.GetUser(ukey).JKey

            If str.Equals("voice") Then
                m.SetAttribute("cmd", Commands.CAD.StartVoiceCall)
            Else
                m.SetAttribute("cmd", Commands.CAD.StartVideoChatcmd)
            End If

            m.SetAttribute("sname", ExClient.Client.Displayname)
            m.SetAttribute("G", "1")
            m.SetAttribute("gkey", xArg.SendKey.Bare)

            ExClient.Client.Send(m)
            xArg.Vchannel = String.Empty
            xArg.Vsender = String.Empty
            ToolTip1.SetToolTip(picVideoChat, ChangeLanguageForText("Video Call"))
            ToolTip1.SetToolTip(picVoiceChat, ChangeLanguageForText("Voice Call"))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Cancels pending call requests and active sharing sessions when a chat closes. Each step has
    ''' its own Try, so a failure in one step (for example a member that is Nothing) does not stop
    ''' the steps after it.
    ''' </summary>
    Private Sub SendCancelcmd(xArg As ExtendsChatArgs)
        Try
            If xArg.VoiceChatTag.Equals("R") AndAlso xArg.reqPanel Then
                CancelVideoVoiceRequest(xArg, "voice", "")
            ElseIf xArg.VideoChatTag.Equals("R") AndAlso xArg.reqPanel Then
                CancelVideoVoiceRequest(xArg, "video", "")
            End If
        Catch ex As Exception
        End Try

        Try
            ' When both voice and video are pending ("R") with the request panel open, one more
            ' video cancel is sent after the voice cancel above.
            If xArg.VoiceChatTag.Equals("R") AndAlso xArg.VideoChatTag.Equals("R") AndAlso xArg.reqPanel Then CancelVideoVoiceRequest(xArg, "video", "")
        Catch ex As Exception
        End Try

        Try
            If xArg.VoiceChatTag.Equals("R") Then Voicechat_click(xArg)
        Catch ex As Exception
        End Try

        Try
            If xArg.VideoChatTag.Equals("R") Then Video_click(xArg)
        Catch ex As Exception
        End Try

        ' Each block below reads its own member inside a Try. If that member is Nothing, the
        ' exception simply skips the block.
        If xArg.RD IsNot Nothing OrElse xArg.RDV IsNot Nothing OrElse xArg.RDVC IsNot Nothing OrElse xArg.RDB IsNot Nothing Then
            Dim m As New Packet.protocol.client.Message

            Try
                ' A sender sharing a desktop in a group chat or room sends a chat-type cancel
                ' (C=1) to the group key, with chatroom=1 for rooms. It then closes the session
                ' and exits, so the video and voice cleanup below does not run.
                If xArg.RD.RemoteDesktop AndAlso xArg.RD.Senderr Then
                    If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                        m.Type = Packet.protocol.client.MessageType.chat
                        m.To = xArg.SendKey
                        If xArg.IsChatRoom Then
                            m.SetAttribute("chatroom", "1")
                        End If
                        m.SetAttribute("cmd", Commands.CAD.desktopshare)
                        m.SetAttribute("C", "1")
                        ExClient.Client.Send(m)
                        CloseRD(xArg, "RD", "", False, False)
                        Exit Sub
                    End If
                ElseIf xArg.RD.RemoteDesktop Then
                    CloseRD(xArg, "RD", "", False, xArg.RD.RDBoth)
                End If
            Catch ex As Exception
            End Try

            ' One-to-one cancels go out as iq messages with mt=2 to the peer's key.
            If Not (xArg.IsGroupChat OrElse xArg.IsChatRoom) Then
                m.Type = Packet.protocol.client.MessageType.iq
                m.To = xArg.SendKey
                m.SetAttribute("mt", 2)
            End If

            ' The same message object is reused: each block overwrites cmd and C before sending,
            ' so the desktop, video and voice cancels go out as separate sends.
            Try
                If xArg.RD.RemoteDesktop Then
                    m.SetAttribute("cmd", Commands.CAD.desktopshare)
                    m.SetAttribute("C", "1")
                    ExClient.Client.Send(m)
                End If
            Catch ex As Exception
            End Try

            Try
                If xArg.RDV.Videochat Then
                    m.SetAttribute("cmd", Commands.CAD.StartVideoChatcmd)
                    m.SetAttribute("C", "1")
                    ExClient.Client.Send(m)
                    CloseRD(xArg, "E", "", False, False)
                End If
            Catch ex As Exception
            End Try

            Try
                If xArg.RDVC.Voicechat Then
                    m.SetAttribute("cmd", Commands.CAD.StartVoiceCall)
                    m.SetAttribute("C", "1")
                    ExClient.Client.Send(m)
                    CloseRD(xArg, "V", "", False, False)
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Closing the form always runs the full cleanup.
    ''' </summary>
    Private Sub Chat_FormClosed(sender As System.Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ClearAll()
    End Sub

    ''' <summary>
    ''' Timers and ringing stop even when no chat args exist. The per-chat cleanup runs only when
    ''' GetExtendsArg returns a value.
    ''' </summary>
    Private Sub ClearAll()
        Try
            StopCaretTimer()
            StopLoadDelayTimer()
            StopRinging()
            Dim xArg As ExtendsChatArgs = GetExtendsArg()
            If xArg Is Nothing Then Exit Sub

            StopRefreshWebbrowserTimer()
            ClearAll(xArg)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The per-chat teardown runs in this order: timers, remote desktop or the open-chat lists,
    ''' mouse-wheel redirection, sealed-chat notice, cancel commands, handler removal, browser
    ''' disposal, then popup size saving. Under SHOWONLY_OPENEDCHATS an Announcement chat's recent
    ''' key drops its first character and gains "/Announce", so "a123" becomes "123/Announce".
    ''' </summary>
    Private Sub ClearAll(xArg As ExtendsChatArgs)
        Try

            StopAutoCloseTimer(xArg)
            StopChatStateTimer(True)
            ThreadEndOrangeTimer()

            EndScrollTimer()
            If Not SHOWONLY_OPENEDCHATS Then
                If xArg.RD IsNot Nothing Then
                    If xArg.RD.RemoteDesktop Then
                        REMOTEDESK = False
                        xArg.RD.DeActivatePopup()
                        xArg.RD.CloseClient("RD")
                    End If
                End If
            Else
                If Util.ChatForms.Contains(xArg.Key) Then
                    Util.ChatForms.Remove(xArg.Key)
                End If
                If RECENT_TAB_SELECTED Then
                    Dim chatkey = xArg.Key
                    If xArg.PluginName = "Announcement" Then
                        chatkey = xArg.Key.Substring(1)
                        chatkey = chatkey + "/Announce"
                    End If

                    frmUsers.RemoveRecentUser(chatkey, False)
                End If
            End If

            MouseWheelRedirector.Detach(Key, webChat)

            ' A manager who started a sealed OTR chat unseals it and sends the sealed-chat
            ' notification on close.
            If xArg.IsSeal AndAlso ExClient.Client.IsManager AndAlso xArg.IsOTRStarter Then
                xArg.IsSeal = False
                SendSealedChatNotification(xArg)
            End If
            ' Cancel commands are sent while the handlers are still attached and before the
            ' browser is disposed.
            SendCancelcmd(xArg)
            xArg.chatshown = False
            RemoveControlsHandler(xArg)
            ' The browser is disposed only if it is not already disposed.
            If Not IsWebBrowserDisposed(False) Then webChat.Dispose(True)

            If WINDOW_VIEW = WindowViewType.Popup Then
                SaveChatSize()
                ICHAT_TABS.RemoveBrowserChatCollection(xArg.Key)
            End If


        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#Region "User Status"

    ''' <summary>
    ''' Subscribes this form to the status, sign-off, network-ID, notification and theme events,
    ''' plus the peer's last-status event when a peer exists. AddHandler adds a new entry on each
    ''' call, so calling this twice runs each handler twice. Without RemoveControlsHandler, the form
    ''' would keep receiving these events after it closes.
    ''' </summary>
    Public Sub AddControlsHandler(xArg As ExtendsChatArgs)
        Try
            AddHandler UserServices.OnStatusChange, AddressOf OnUserStatusChange
            AddHandler UserServices.OnSignOff, AddressOf OnUserSignOff
            AddHandler UserServices.OnNetworkIDChange, AddressOf OnNetworkIDChange
            AddHandler NotificationMessage, AddressOf OnNotificationMessage
            If xArg IsNot Nothing AndAlso xArg.ToUser IsNot Nothing Then AddHandler xArg.ToUser.OnLastStatus, AddressOf LastStatus

            AddHandler Common.Template.OnThemeChange, AddressOf OnThemeChange

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The shared event handlers are removed even when xArg is Nothing. The browser, request and
    ''' remote-desktop handlers are removed only when chat args exist.
    ''' </summary>
    Private Sub RemoveControlsHandler(xArg As ExtendsChatArgs)
        Try
            RemoveHandler UserServices.OnStatusChange, AddressOf OnUserStatusChange
            RemoveHandler UserServices.OnSignOff, AddressOf OnUserSignOff
            RemoveHandler UserServices.OnNetworkIDChange, AddressOf OnNetworkIDChange
            RemoveHandler NotificationMessage, AddressOf OnNotificationMessage
            RemoveHandler Common.Template.OnThemeChange, AddressOf OnThemeChange

            If xArg Is Nothing Then Return

            RemoveWebbrowserControlHandler()

            If _req IsNot Nothing Then
                RemoveHandler _req.accept, AddressOf AcceptVideoVoiceRequest
                RemoveHandler _req.cancel, AddressOf CancelVideoVoiceRequest
            End If

            RemoveRDhandler(xArg)
            RemoveRDBhandler(xArg)
            RemoveRDVhandler(xArg)
            RemoveRDVChandler(xArg)
        Catch ex As Exception
            Func.LogData("RemoveControlHandler", ex)
        End Try
    End Sub
#End Region

#End Region

End Class
