' Handles drag and drop onto a chat tab, inline chat-command input and send-box key handling for
' the ChatMaster form. Drops are sorted by data format. Files are sent through SendDropFile.
' Dropped user or group names are invited into a group chat, or start one. During a drag,
' DragEnter disables the receive panel and splitter, and DragLeave, DragDrop or AdduserToGroupChat
' enable them again through DisableDragControls. Command typing relies on shared state
' (_iChatArgType, _chatCommand, _validCommand): AssignChatArgType fills one handler per command
' argument, and KeyDownProcess picks a handler from the caret position.
Imports OM
Imports OM.ChatCommands
Imports OM.Common
Imports OM.Common.Class
Imports OM.Common.PInvoke
Imports OM.Common.win32
Imports OM.Common.XMPP
Imports OM.File
Imports OM.Packet
Imports OM.Plugin
Imports OM.SEChat
Imports OM.SEChat.History
Imports OM.User
Imports OM.UserCollection
Imports TortaTro.XMPP
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class ChatMaster
    Inherits OM.Plugin.Details

    ''' <summary>
    ''' Invites everyone in the user list except the signed-in user: all of them when gname is
    ''' "Online Users", otherwise only users whose Groupname equals gname exactly. The chat
    ''' arguments are fetched once and reused for every invite.
    ''' </summary>
    Private Sub GetGroupkey(ByVal gname As String, ByVal gChat As ChatMaster)
        Try
            Dim workUserCol As List(Of UserInfo)
            workUserCol = UserServices.GetUserList
            Dim tmpArg = ICHAT_TABS.GetExtendsArg(gChat, _sendKey.Bare)
            If gname.Equals("Online Users") Then
                For Each C As UserInfo In workUserCol
                    If Not C.UserId.Equals(ExClient.Client.UserId) Then
                        ExtendsGroupChat.InviteUser(gChat, tmpArg, C.JKey, True)
                    End If
                Next C
            Else
                For Each C As UserInfo In workUserCol
                    If C.Groupname = gname Then
                        If Not C.UserId.Equals(ExClient.Client.UserId) Then
                            ExtendsGroupChat.InviteUser(gChat, tmpArg, C.JKey, True)
                        End If
                    End If
                Next C
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the JKey of the first user whose Name matches exactly, so with duplicate names the
    ''' earlier list entry wins. Returns Nothing when there is no match or the lookup throws.
    ''' </summary>
    Private Function GetUserKey(ByVal name As String) As Jid
        Try
            Dim workUserCol As List(Of UserInfo)
            workUserCol = UserServices.GetUserList
            For Each c As UserInfo In workUserCol
                If c.Name = name Then
                    Return c.JKey
                End If
            Next c
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Does nothing while FILE_BLOCK is set. Before the transfer starts, the recent-tab grid shows
    ''' the file name as the tab's latest item.
    ''' </summary>
    Public Sub SendDropFile(theFile As String, Optional description As String = "")
        Try
            If FILE_BLOCK Then
                Return
            End If
            Dim xArg = GetExtendsArg()
            Dim toJkey As OM.Packet.Jid
            ' Group chats address the bare Jid of the room; one-to-one chats keep the full
            ' _sendKey.
            If xArg.MessageType = OM.Packet.protocol.client.MessageType.groupchat Then
                toJkey = New Jid(_sendKey.Bare)
            Else
                toJkey = _sendKey
            End If
            frmUsers.ChangeRecentTabUserGrid(xArg.Key, True, Path.GetFileName(theFile), xArg.IsGroupChat, xArg.IsChatRoom, True, False, ExClient.Client.Displayname, False, "", False, "", False, False, Nothing)
            Dim xFileTransfer = New OM.File.FileTransfer
            ' Secure-chat and remote-server flags come from the tab's arguments; the description
            ' is forwarded for the receiver.
            xFileTransfer.Init(toJkey, theFile, "", False, "", xArg.IsChatRoom, "", "", 1, "", False, "", False, "", "", "", "", False, IsSecureChat(xArg), False, False, False, False, False, False, #1/1/1900#, "", "", description, False, "", False, xArg.IsRemoteServer)
            Dim worker = New FileWorker(Me, xArg, xFileTransfer, "", False, #1/1/1900#)
        Catch ex As Exception
            Func.LogData(NameOf(SendDropFile), ex)
        End Try
    End Sub

    ''' <summary>
    ''' isEnable drives only the receive panel and splitter: False greys them out while a drag is
    ''' over the tab, True restores them. The send container is always left enabled. Outside the
    ''' default view, with CLOSE_INACTIVE_CHAT on, every call also starts the auto-close timer.
    ''' </summary>
    Public Sub DisableDragControls(xArg As ExtendsChatArgs, isEnable As Boolean)
        Try
            pnlReceive.Enabled = isEnable
            SplitterEX1.Enabled = isEnable
            pnlSendContainer.Enabled = True
            If Not _defaultView Then
                If CLOSE_INACTIVE_CHAT Then
                    StartAutoCloseTimer(xArg)
                End If
            End If
        Catch ex As Exception
            Func.LogData(NameOf(DisableDragControls), ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only acts in the default (tabbed) view. When the voice-call or remote-desktop tab itself
    ''' becomes visible (isEnable with a matching key), its floating popup is deactivated. In every
    ''' other case the popup of the call's tab is activated, so the call stays reachable from other
    ''' tabs.
    ''' </summary>
    Public Sub RDpopupTabbedView(xArg As ExtendsChatArgs, isEnable As Boolean)
        Try
            If _defaultView Then
                If VOICECALL Then
                    If isEnable AndAlso xArg.Key.Equals(VOICECALL_KEY) Then
                        ' Only popups whose tag is "G" are toggled.
                        If xArg IsNot Nothing AndAlso xArg.RDVC.Voicechat AndAlso xArg.VoiceChatTag.Equals("G") Then
                            xArg.RDVC.DeActivatePopup()
                        End If
                    Else
                        Dim argvoice = ICHAT_TABS.GetExtendsArg(VOICECALL_KEY)
                        If argvoice IsNot Nothing AndAlso argvoice.RDVC.Voicechat AndAlso argvoice.VoiceChatTag.Equals("G") Then
                            ' If remote desktop runs on the same tab as the voice call and this
                            ' side is sending, the voice popup is raised with the remote-desktop
                            ' flag. If it runs on another tab, that tab's remote-desktop popup is
                            ' raised instead. Otherwise a plain voice popup is shown.
                            If REMOTEDESK AndAlso VOICECALL_KEY.Equals(REMOTEDESK_KEY) AndAlso argvoice.RD.Senderr Then
                                argvoice.RDVC.ActivatePopup(argvoice.MuteChatTag, False, True, REMOTEDESK, "")
                            ElseIf REMOTEDESK AndAlso Not VOICECALL_KEY.Equals(REMOTEDESK_KEY) Then
                                Dim rdsc = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                                If rdsc.RD.Senderr Then
                                    rdsc.RD.ActivatePopup(rdsc.MuteChatTag, False, True, REMOTEDESK, "")
                                End If
                            Else
                                argvoice.RDVC.ActivatePopup(argvoice.MuteChatTag, False, True, False, "")
                            End If
                        End If
                    End If
                End If

                If _defaultView AndAlso REMOTEDESK Then
                    If isEnable AndAlso xArg.Key.Equals(REMOTEDESK_KEY) Then
                        ' The remote-desktop popup is hidden only when no video call is active and
                        ' voice is on a different tab, since those cases are covered by a combined
                        ' popup.
                        If xArg IsNot Nothing AndAlso xArg.RD.RemoteDesktop AndAlso xArg.RD.Senderr AndAlso xArg.remotedesktopTag.Equals("G") AndAlso
                            Not VIDEOCALL AndAlso Not VOICECALL_KEY.Equals(REMOTEDESK_KEY) Then
                            xArg.RD.DeActivatePopup()
                        End If
                    Else
                        Dim argRD = ICHAT_TABS.GetExtendsArg(REMOTEDESK_KEY)
                        If argRD IsNot Nothing AndAlso argRD.RD.RemoteDesktop AndAlso argRD.RD.Senderr AndAlso argRD.remotedesktopTag.Equals("G") Then
                            ' Picks which combined popup to show when the remote-desktop tab also
                            ' hosts the call: video first, then voice, else remote desktop alone.
                            If VIDEOCALL AndAlso argRD.Key.Equals(VOICECALL_KEY) Then
                                argRD.RDV.ActivatePopup(argRD.MuteChatTag, VIDEOCALL, False, True, "")
                            ElseIf VOICECALL AndAlso argRD.Key.Equals(VOICECALL_KEY) Then
                                argRD.RDVC.ActivatePopup(argRD.MuteChatTag, False, VOICECALL, True, "")
                            Else
                                argRD.RD.ActivatePopup(argRD.MuteChatTag, False, False, True, "")
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Func.LogData(NameOf(RDpopupTabbedView), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses a Move effect and lets the tab container react to the drag hovering over this chat.
    ''' </summary>
    Private Sub ChatMaster_DragOver(ByVal sender As Object, ByVal e As DragEventArgs) Handles Me.DragOver
        Try
            ClearAutoSwitchNewTabKey()
            e.Effect = DragDropEffects.Move
            ICHAT_TABS.EnableDragOver(_sendKey.Bare, e)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Undoes what DragEnter did: re-enables the panels and restores the text caret.
    ''' </summary>
    Private Sub ChatMaster_DragLeave(ByVal sender As Object, ByVal e As EventArgs) Handles Me.DragLeave
        Try
            Dim xArg = GetExtendsArg()
            DisableDragControls(xArg, True)
            CreateAndShowCaret()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' user is split on TEXT_SEPARATOR and only the first piece is used as a name. Chat rooms and
    ''' tabs without a group chat form are ignored.
    ''' </summary>
    Private Sub AdduserToGroupChat(ByVal user As String)
        Try
            Dim Spl() As String
            Spl = user.Split(TEXT_SEPARATOR)
            Dim oJid As Jid = Nothing
            Dim groupChat As ChatMaster = Nothing
            If ICHAT_TABS.IsGroupChatFormExsits(_sendKey.Bare) Then
                groupChat = ICHAT_TABS.GetGroupChatForm(_sendKey.Bare)
            End If
            If groupChat Is Nothing Then
                Return
            End If
            Dim tmpArg = ICHAT_TABS.GetExtendsArg(groupChat, _sendKey.Bare)
            If tmpArg.IsChatRoom Then
                Return
            End If
            Dim U1 As LUser = UserCollection.GetUserByName(Spl(0))
            ' A name without " (" is treated as a person; so is any name that matches a known
            ' user. Anything else, for example "Team (3)" with no user of that name, is converted
            ' with Func.ConvertToGroupName and invited as a whole group.
            If Not Spl(0).Contains(" (") OrElse U1 IsNot Nothing Then
                oJid = GetUserKey(Spl(0).ToString)
                If oJid IsNot Nothing Then
                    ExtendsGroupChat.InviteUser(groupChat, tmpArg, oJid, False)
                End If
            Else
                ExtendsGroupChat.InviteGroup(groupChat, tmpArg, Func.ConvertToGroupName(Spl(0).ToString))
            End If

            ' Users multi-selected in the user grid are invited as well, and the selection is then
            ' cleared so a later drop does not invite them again.
            For Each o In frmUsers.GetcontrolSelectionUsers()
                ExtendsGroupChat.InviteUser(groupChat, tmpArg, CType(o, Jid), False)
            Next
            frmUsers.ClearSelectedUsers()

            USER_GRIDVIEW_DRAG_OVER = String.Empty
            DisableDragControls(tmpArg, True)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ChatMaster_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles Me.DragDrop
        Try
            ClearAutoSwitchNewTabKey()
            ' After a drag from another tab, a drop within 34 pixels of the receive panel's top
            ' edge asks the page script to select that source tab. FILECHAT_KEY is always cleared
            ' afterwards.
            If Not FILECHAT_KEY.Equals("") AndAlso Not FILECHAT_KEY.Equals(_sendKey.Bare) Then
                If pnlReceive.PointToClient(Cursor.Position).Y < 34 Then
                    webChat.Document.InvokeScript("selectchattab", New [String]() {FILECHAT_KEY})
                End If
                FILECHAT_KEY = ""
            End If
            Dim xArg = GetExtendsArg()
            ' Plugin tabs ignore every drop.
            If xArg.IsPlugin Then
                Return
            End If
            Dim X As String
            ' Formats are tested in order: file list, HTML, plain string, then anything else goes
            ' to SendOutlookFile.
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                If FILE_BLOCK Then
                    Return
                End If
                Dim filelist As String() = DirectCast(e.Data.GetData(DataFormats.FileDrop), String())
                SendDropFiles(filelist)
            ElseIf e.Data.GetDataPresent(DataFormats.Html) Then
                X = CStr(e.Data.GetData(DataFormats.Html, True))
                Dim Str As Integer
                ' The "<html>" tag is searched case-insensitively. IndexOf gives -1 when absent,
                ' and only a position above zero is processed, so markup starting at index 0 is
                ' also skipped.
                Str = X.ToString.IndexOf("<html>", System.StringComparison.InvariantCultureIgnoreCase)
                If Str > 0 Then
                    Dim content = X.ToString.Substring(Str)
                    FILEDRAG_PATH = DD_GetHtmlImages(content)
                    If Not FILEDRAG_PATH.Equals("") Then
                        WaitFileWithCaptionAndSend(FILEDRAG_PATH)
                    End If

                End If
            ElseIf e.Data.GetDataPresent(DataFormats.StringFormat) Then
                ' A string drop may carry a file path staged by dragging from another chat tab
                ' (CHATDRAG). When it differs from this tab, the file is sent here and the source
                ' tab's controls are re-enabled. Otherwise the staged path and source are simply
                ' discarded.
                If Not FILEDRAG_PATH.Equals("") AndAlso Not CHATDRAG.Equals(_sendKey.Bare) Then
                    SendDropFile(FILEDRAG_PATH)
                    FILEDRAG_PATH = String.Empty
                    Dim chatForm As ChatMaster = Nothing
                    If ICHAT_TABS.IsChatFormExsits(CHATDRAG) Then
                        chatForm = ICHAT_TABS.GetChatForm(CHATDRAG)
                    End If
                    If chatForm IsNot Nothing Then
                        chatForm.DisableDragControls(ICHAT_TABS.GetExtendsArg(chatForm, CHATDRAG), True)
                    End If
                    CHATDRAG = String.Empty
                Else
                    FILEDRAG_PATH = String.Empty
                    CHATDRAG = String.Empty
                    DisableDragControls(xArg, True)
                End If
                Dim _text As String = CStr(e.Data.GetData(DataFormats.StringFormat))
                ' The dropped text is then taken as a user or group name: it extends an existing
                ' group chat or creates a new one from this tab.
                If xArg.IsGroupChat Then
                    AdduserToGroupChat(CStr(e.Data.GetData(DataFormats.StringFormat)))
                Else
                    CreateGroupChatByDragDrop(xArg, CStr(e.Data.GetData(DataFormats.StringFormat)))
                End If
            Else
                SendOutlookFile(e)
            End If
            ' Controls are re-enabled only if this window is active; in tiles view the main form's
            ' file drop panel is also shown.
            If WinMod.IsActiveWindow(Handle) Then
                DisableDragControls(xArg, True)
                If WINDOW_VIEW = WindowViewType.Tiles Then
                    frmMain.DragDropFilePanelTilesView(True)
                End If
            End If
            ICHAT_TABS.EnableDragDrop(CHAT_KEY)
            CreateAndShowCaret()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Group chats with at most one participant refuse drops (effect None) and stay enabled. Every
    ''' other tab accepts a Copy and disables the receive panel and splitter for the duration of the
    ''' drag.
    ''' </summary>
    Private Sub ChatMaster_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles Me.DragEnter
        Try
            ClearAutoSwitchNewTabKey()
            Dim xArg = GetExtendsArg()
            If xArg.IsGroupChat Then
                Dim groupChat = ICHAT_TABS.GetGroupChatForm(xArg.Key)
                Dim iCount = ICHAT_TABS.GetGroupUserCount(groupChat, xArg)
                If iCount <= 1 Then
                    e.Effect = DragDropEffects.None
                    DisableDragControls(xArg, True)
                    Return
                End If
            End If
            e.Effect = DragDropEffects.Copy
            DisableDragControls(xArg, False)
        Catch ex As Exception

        End Try
    End Sub

#Region "ChatCommand"

    ''' <summary>
    ''' A command is any non-blank send text whose trimmed form starts with "/".
    ''' </summary>
    Private Function IsValidChatCommand() As Boolean
        Return IsValidChatCommand("/")
    End Function

    ''' <summary>
    ''' Leading spaces are ignored, so "  /task x" matches cmd "/task". Blank text never matches.
    ''' </summary>
    Private Function IsValidChatCommand(cmd As String) As Boolean
        If txtSend.Text.Trim.Equals("") Then
            Return False
        End If
        Return txtSend.Text.Trim.StartsWith(cmd)
    End Function

    ''' <summary>
    ''' @-mentions apply only to chat rooms and group chats. The check looks at the text left of the
    ''' caret, so "hi @" with the caret at the end qualifies even if more text follows the caret.
    ''' </summary>
    Private Function IsValidAtCommand() As Boolean
        Dim xArg = GetExtendsArg()
        If Not xArg.IsChatRoom AndAlso Not xArg.IsGroupChat Then
            Return False
        End If
        If txtSend.Text.Trim.Equals("") Then
            Return False
        End If
        Dim text = Strings.Left(txtSend.Text, txtSend.SelectionStart)
        Return IsValidEndWithAtCommand(text) OrElse StringHelper.IsValidAtCommand(text)
    End Function

    Private Function IsValidEndWithAtCommand(ByVal msg) As Boolean
        Return msg.EndsWith("@")
    End Function

    ''' <summary>
    ''' Same test, limited to the text before the caret; blank text returns False.
    ''' </summary>
    Private Function IsValidEndWithAtCommand() As Boolean
        If txtSend.Text.Trim.Equals("") Then
            Return False
        End If
        Dim text = Strings.Left(txtSend.Text, txtSend.SelectionStart)
        Return IsValidEndWithAtCommand(text)
    End Function

    Private Sub lstUserArg_CellPainting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles lstUserArg.CellPainting
        ' Paints every part except the content foreground (Xor removes that one flag).
        ' RenderCellText then draws the icon and text, and Handled stops the grid's default
        ' painting from overwriting them.
        e.Paint(e.CellBounds, DataGridViewPaintParts.All Xor DataGridViewPaintParts.ContentForeground)
        RenderCellText(e, lstUserArg)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Draws the row's image from column 0 as a 24x24 icon at (X+2, Y+6) and the cell's value at
    ''' (X+30, Y+9), so the text sits just right of the icon.
    ''' </summary>
    Private Sub RenderCellText(ByVal e As DataGridViewCellPaintingEventArgs, ByVal dgv As DataGridView)
        Try
            Dim Max_Length As Integer = e.FormattedValue.ToString.Length
            Dim imagePos As New Point(e.CellBounds.X + 30, e.CellBounds.Y + 9)
            Dim tmpFont As New Font("Segoe UI", 10, FontStyle.Regular)
            e.Graphics.DrawImage(DirectCast(dgv(0, e.RowIndex), PlainTextAndImageCell).Image, e.CellBounds.X + 2, e.CellBounds.Y + 6, 24, 24)

            Dim tmpColor As Color
            If dgv(e.ColumnIndex, e.RowIndex).Selected Then
                tmpColor = Color.Black
            Else
                tmpColor = Color.Black
            End If
            TextRenderer.DrawText(e.Graphics, dgv(e.ColumnIndex, e.RowIndex).Value.ToString, tmpFont, imagePos, tmpColor)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds _iChatArgType with one slot per command argument, indexed like argLit. Bool
    ''' arguments leave their slot Nothing. User arguments get a list-box handler tied to
    ''' lstUserArg. Text arguments get a string handler that shows its name in txtCmdArgTooltip.
    ''' </summary>
    Private Sub AssignChatArgType(ByVal argLit As ChatCommandArgs())
        Try
            ReDim _iChatArgType(argLit.Length - 1)
            Dim chatArg As ChatCommandArgs
            For i = 0 To argLit.Count - 1
                chatArg = argLit(i)
                Select Case chatArg.Type
                    Case ChatCommandArgsType.Bool
                    Case ChatCommandArgsType.User
                        _iChatArgType(i) = New ChatCommandListBoxArgType(txtSend, lstUserArg, CShort(i), True, False)
                    Case ChatCommandArgsType.Text
                        _iChatArgType(i) = New ChatCommandStringArgType(txtSend, txtCmdArgTooltip, chatArg.Name, CShort(i))
                End Select
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Routes a send-box key press to the handler of the argument under the caret. Navigation keys
    ''' return True without further work. On an exception the result is Nothing, which a Boolean
    ''' reads as False.
    ''' </summary>
    Private Function KeyDownProcess(ByVal e As KeyEventArgs) As Boolean
        Try
            Dim searchText = "/c"
            Dim text = ChatCommandStringHelper.BeforeCurPosition(txtSend.Text, ChatCommandStringHelper.GetCurPosition(txtSend))
            Dim isAt As Boolean
            Dim symbol As String
            ' Key data matching either listed value switches to @-mention mode, as does a valid @
            ' command before the caret.
            Dim lstkey As String() = {"65586", "393297"}
            If Not String.IsNullOrEmpty(text) Then
                symbol = text(0)
                If lstkey.Contains(CStr(e.KeyData)) OrElse IsValidAtCommand() Then
                    isAt = True
                End If
                ' The recognised prefix is stripped before splitting into arguments; the default
                ' "/c" removes two characters, so "/c hello" leaves " hello". Text no longer than
                ' the prefix becomes empty.
                If isAt Then
                    searchText = "@"
                ElseIf text.StartsWith("/ack") Then
                    searchText = "/ack"
                ElseIf text.StartsWith("/remind") Then
                    searchText = "/remind"
                ElseIf text.StartsWith("/task") Then
                    searchText = "/task"
                End If
            End If
            If Not String.IsNullOrEmpty(text) AndAlso text.Length > searchText.Length Then
                text = text.Substring(searchText.Length)
            Else
                text = String.Empty
            End If

            Dim textArray() As String
            Dim curTextBox As Short = 0
            If Not String.IsNullOrEmpty(text) Then
                textArray = ChatCommandFunc.ConvertToArray(text)
                If textArray IsNot Nothing Then
                    ' The last split element is the argument being typed. If the text splits into
                    ' two parts, curTextBox is 1. Space then moves to index 2 when no list is
                    ' open, or when one is open and the text already ends with a space.
                    curTextBox = CShort(textArray.Length - 1)
                    Dim lastText = Split(text, """").Count
                    lastText = lastText Mod 2
                    Select Case e.KeyCode
                        Case Keys.Space
                            If Not (lstUserArg.Visible OrElse lstBooleanArg.Visible) Then
                                curTextBox += 1
                            ElseIf text.EndsWith(" ") Then
                                curTextBox += 1
                            End If
                    End Select
                End If
            End If
            Select Case e.KeyCode
                Case Keys.ShiftKey, Keys.PageUp, Keys.PageDown, Keys.End, Keys.Home, Keys.Print, Keys.Insert
                    Return True
                Case Keys.Delete
                    ' Deleting with the whole text selected empties the command, so its helper
                    ' controls are hidden.
                    If txtSend.SelectionLength = txtSend.Text.Length Then
                        HideChatCommandControls()
                    End If
                    Return True
                Case Else
                    If curTextBox < 0 Then curTextBox = 0
                    ' In @ mode the first handler is always used, whatever the argument count.
                    If isAt Then curTextBox = 0
                    If curTextBox < _iChatArgType.Length OrElse isAt Then
                        HideListBoxes(_iChatArgType(curTextBox))
                        Dim isHandled = _iChatArgType(curTextBox).TextBoxKeyDown(e)
                        ' If the first handler leaves Tab unhandled in @ mode, the key moves on to
                        ' the second handler. If it leaves Enter unhandled, the full text is run
                        ' as a command; on success the key is suppressed and the box and all
                        ' command state are reset.
                        If Not isHandled AndAlso isAt AndAlso curTextBox = 0 Then
                            Select Case e.KeyCode
                                Case Keys.Tab
                                    curTextBox += 1
                                    _iChatArgType(curTextBox).TextBoxKeyDown(e)
                                Case Keys.Enter
                                    If CommandService.ProcessChatCommand(GetExtendsArg.Key, txtSend.Text) Then
                                        e.SuppressKeyPress = True
                                        txtSend.Text = String.Empty
                                        _chatCommand = String.Empty
                                        _iChatArgType = Nothing
                                        _validCommand = Nothing
                                    End If
                            End Select
                        End If
                        Return isHandled
                    Else
                        ' A caret past the last known argument hides the helpers and consumes the
                        ' key.
                        HideChatCommandControls()
                        Return True
                    End If
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Hides the user list, boolean list and argument tooltip if they are showing.
    ''' </summary>
    Private Sub HideChatCommandControls()
        Try
            If lstUserArg.Visible Then lstUserArg.Hide()
            If lstBooleanArg.Visible Then lstBooleanArg.Hide()
            If txtCmdArgTooltip.Visible Then txtCmdArgTooltip.Hide()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A text argument hides every helper. A list-box argument hides only the list it does not own,
    ''' so its own grid stays open.
    ''' </summary>
    Private Sub HideListBoxes(ByVal iChatArgType As IChatCommandArgType)
        Try
            If iChatArgType.GetType.Equals(GetType(ChatCommandStringArgType)) Then
                HideChatCommandControls()
            ElseIf iChatArgType.GetType.Equals(GetType(ChatCommandListBoxArgType)) Then
                If DirectCast(iChatArgType, ChatCommandListBoxArgType).dgvAutoComplete.Name.Equals(lstUserArg.Name) Then
                    If lstBooleanArg.Visible Then lstBooleanArg.Hide()
                Else
                    If lstUserArg.Visible Then lstUserArg.Hide()
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Handles edits, send-and-close and menu updates after each key release in the send box.
    ''' </summary>
    Private Sub txtsend_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtSend.KeyUp

        Try
            Dim xArg = GetExtendsArg()
            If xArg Is Nothing Then Return

            If e.Control AndAlso e.KeyCode = Keys.Tab Then
                e.SuppressKeyPress = True
                Return
            End If
            ' Up in an empty box edits the last message, but only when editing is enabled and no
            ' edit is already in progress.
            If e.KeyCode = Keys.Up AndAlso ENABLED_EDIT_DELETE_MESSAGES AndAlso xArg._editmsgid.Equals("") Then
                If txtSend.Text.Equals("") Then
                    SystemCommands.EditLastMessage(xArg, Nothing)
                End If
            End If

            ' While a valid command is still at the start of the text, the menu and send logic are
            ' skipped so typing arguments is not interrupted.
            If _validCommand Then
                If IsValidChatCommand(_chatCommand) Then
                    Return
                End If
            End If

            ShowHideMenu()
            'Key ALT+ENTER
            If e.Alt AndAlso e.KeyCode = 13 Then
                If txtSend.Text.Equals("") Then
                    CloseChat(xArg, False)
                    Return
                End If
                If Not txtSend.Text.Equals("") Then

                    Dim tmpText As String = txtSend.Text
                    If Not xArg._editmsgid.Equals("") Then

                        ' The part after the first "_" in the edit id names the "b_" bullet
                        ' element of that message.
                        Dim tmpId As String = xArg._editmsgid.Split("_")(1)
                        Dim CurElemB As HtmlElement = webChat.Document.GetElementById($"b_{tmpId}")

                        tmpText = StringHelper.ReplaceNewlineToBR(tmpText)
                        tmpText = Pathing.ConvertUrlsToLinks(tmpText)
                        tmpText = Pathing.ConvertLocalPath(tmpText)
                        tmpText = PluginReplaceMessage.ReplaceMessage(tmpText)

                        ' The edited text is converted the same way as displayed content before it
                        ' is compared with the stored version. If nothing changed, the first such
                        ' release only clears IsEdit; a later one cancels the edit.
                        If xArg._editcontent.Equals(tmpText) Then
                            If xArg.IsEdit Then
                                xArg.IsEdit = False
                                Exit Sub
                            Else
                                CancelEditMessage()
                                Exit Sub
                            End If
                        End If

                        If CurElemB IsNot Nothing Then
                            ' Marks the bullet as edited and not yet delivered until the edit is
                            ' acknowledged.
                            CurElemB.SetAttribute("className", "bullet edit_bullet")
                            CurElemB.GetElementsByTagName("img")(0).SetAttribute("className", "edit-non-delivered")
                        End If

                        webChat.Document.GetElementById(xArg._editmsgid).Style = webChat.Document.GetElementById(xArg._editmsgid).Style & ";background-color:" & xArg._ccolor & ";border-style:none"
                        ChangeSendBoxBGForEdit(False)
                        webChat.Document.GetElementById(xArg._editmsgid).InnerHtml = String.Empty
                        tmpText = ReplaceEmojiSymbolToImage(tmpText)
                        webChat.Document.GetElementById(xArg._editmsgid).InnerHtml = tmpText

                        If xArg.MessageType = OM.Packet.protocol.client.MessageType.groupchat Then
                            ' Logs store the raw send-box text, not the HTML-converted version
                            ' shown in the page.
                            Actions.EditGroupChatLog(_sendKey.ToString(), tmpId, txtSend.Text)
                        Else
                            Actions.EditLog(xArg.ToUser.UserId, tmpId, txtSend.Text, True, False, False, False)
                        End If

                        SendEditMessage(txtSend.Text, xArg._editmsgid, False)
                        txtSend.Text = String.Empty
                        webChat.Invalidate()
                        xArg._editmsgid = String.Empty
                        PnlCancelEdit.Visible = False
                    Else
                        ' Without an edit in progress the text is sent normally, as a reply to the
                        ' message stored in the reply control's Tag when one is open.
                        Dim replyTo As String = String.Empty
                        If _replyControl IsNot Nothing Then
                            replyTo = CStr(_replyControl.Tag)
                        End If
                        Send("", replyTo, False)
                        If _replyControl IsNot Nothing Then
                            HideReplyMessage()
                        End If
                    End If
                    ' After sending, the chat closes; an empty box closes it straight away.
                    CloseChat(xArg, False)
                    txtSend.Invalidate()
                End If
            End If
            ' Clearing the box during an edit cancels the edit.
            If Not xArg._editmsgid.Equals("") Then
                If txtSend.Text.Trim.Equals("") Then
                    CancelEditMessage()
                End If
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A carriage return is inserted when ALLOW_ENTER equals keyenter (both True or both False);
    ''' otherwise the message is sent. For example, with ALLOW_ENTER off and keyenter True the
    ''' message is sent.
    ''' </summary>
    Sub HandleAllowEnter(xArg As ExtendsChatArgs, keyenter As Boolean)
        Try
            If ALLOW_ENTER AndAlso Not keyenter = False Then
                txtSend.SelectedText = Chr(13)
            ElseIf Not ALLOW_ENTER AndAlso Not keyenter = True Then
                txtSend.SelectedText = Chr(13)
            Else
                SendChatMessage(xArg)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A double click picks the highlighted user by sending a synthetic Space press through the
    ''' send box's key-down handler, the same path as typing a space.
    ''' </summary>
    Private Sub lstUserArg_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles lstUserArg.DoubleClick
        txtsend_KeyDown(txtSend, New KeyEventArgs(Keys.Space))
    End Sub

End Class
