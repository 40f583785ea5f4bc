' Handles chat-tab events for the ChatMaster form and keeps the shared send area in step with
' whichever tab is selected. The drag, drop and mouse handlers enable or disable the receive panel
' and restore the caret. They also record the target tab in the shared FILECHAT_KEY and send
' dropped files to that tab. ChangeRDIcons loads a tab's saved state from its ExtendsChatArgs into
' the send box, the reply and edit panels, and the tool icons. CloseWebChat tears a tab down and
' selects the next tab, using CLOSETAB_CANCEL to avoid a second discard prompt. The
' shortcut-command user grid and the plugin panel are rebuilt or resized as tabs and sizes change.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Sockets
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Linq
Imports TortaTro.NoSupport
Imports System.Net.Http
Imports OM.Common
Imports OM.Packet
Imports OM.File
Imports OM.Plugin
Imports OM.Rd
Imports OM.Snip
Imports TortaTro.GetLanguage
Imports System.Net.Mail
Imports TortaTro.OMSocket

Partial Public Class ChatMaster
    Inherits Details

#Region "Properties"
#End Region

    Public Sub DragLeaveNavTab()
        Try
            ' Uses the chat recorded in ACTIVECHAT_KEY, unlike the two nav-chat handlers below,
            ' which use the form's current _sendKey.
            Dim frm As ChatMaster = GetActiveChatWindow(ACTIVECHAT_KEY)
            If frm IsNot Nothing Then
                frm.pnlReceive.Enabled = True
                frm.CreateAndShowCaret()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    Public Sub DragEnterNavChatTab()
        Try

            Dim frm As ChatMaster = GetActiveChatWindow(_sendKey.Bare)
            If frm IsNot Nothing Then
                frm.pnlReceive.Enabled = True
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub DragLeaveNavChatTab()
        Try
            Dim frm As ChatMaster = GetActiveChatWindow(_sendKey.Bare)
            If frm IsNot Nothing Then
                frm.pnlReceive.Enabled = True
                frm.CreateAndShowCaret()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Remembers the tab the pointer left in FILECHAT_KEY and turns off the receive panel of that
    ''' chat's window.
    ''' </summary>
    Public Sub MouseLeaveChatTab(ByVal chatKey As String)
        Try

            Dim frm As ChatMaster = GetActiveChatWindow(chatKey)
            If frm IsNot Nothing Then
                FILECHAT_KEY = chatKey
                frm.pnlReceive.Enabled = False
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    'For chatroom drag and drop support
    Public Sub DropGroupChatUser(ByVal chatKey As String, ByVal data As String)
        Try

            Dim frm As ChatMaster = GetActiveChatWindow(chatKey)
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
            Dim r As LUser = UserCollection.GetUserByName(data)
            If frm IsNot Nothing AndAlso r IsNot Nothing Then
                ExtendsGroupChat.InviteUser(frm, xArg, r.JKey, False)


            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Re-enables receiving and the caret for the tab that was dragged off, and records it as the
    ''' file-chat target.
    ''' </summary>
    Public Sub DragLeaveChatTab(ByVal chatKey As String)
        Try

            Dim frm As ChatMaster = GetActiveChatWindow(chatKey)
            If frm IsNot Nothing Then
                Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
                frm.pnlReceive.Enabled = True
                frm.CreateAndShowCaret()
                FILECHAT_KEY = chatKey

            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Dropping onto the tab that is already active does nothing; any other tab is first selected
    ''' in the page so the files go to the chat the user sees.
    ''' </summary>
    Public Sub DropChatTab(ByVal chatKey As String)
        Try
            If chatKey.Equals(_sendKey.Bare) Then
                Exit Sub
            End If
            If Not chatKey.Equals(_sendKey.Bare) Then
                webChat.Document.InvokeScript("selectchattab", New String() {chatKey})
            End If

            Dim frm As ChatMaster = GetActiveChatWindow(chatKey)
            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
            ' A multi-file drop stored on the target window takes priority and is cleared after
            ' sending; paths that no longer exist are skipped. Otherwise the single FILEDRAG_PATH,
            ' if non-empty, is sent.
            If frm IsNot Nothing AndAlso frm.dropFiles IsNot Nothing Then
                For Each file As String In frm.dropFiles
                    If System.IO.File.Exists(file) Then
                        frm.SendDropFile(file, "")
                    End If
                Next
                frm.dropFiles = Nothing
                frm.DisableDragControls(xArg, True)

            ElseIf frm IsNot Nothing AndAlso FILEDRAG_PATH.Equals("") = False Then
                frm.SendDropFile(FILEDRAG_PATH, "")
                frm.DisableDragControls(xArg, True)
            End If

            CreateAndShowCaret()
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    Public Sub MouseEnterChatTab(ByVal chatKey As String)
        Try
            Dim frm As ChatMaster = GetActiveChatWindow(chatKey)
            If frm IsNot Nothing Then
                frm.pnlReceive.Enabled = True
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the key to its chat arguments and hands off to the ExtendsChatArgs overload; an
    ''' unknown key is ignored.
    ''' </summary>
    Public Sub ActiveChatTab(ByVal chatKey As String)
        Try


            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
            If xArg Is Nothing Then Exit Sub
            ActiveChatTab(xArg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' True switches the send box, its container and the splitter to the edit colour and shows the
    ''' cancel-edit strip; False restores the template colours and hides the strip.
    ''' </summary>
    Public Sub ChangeSendBoxBGForEdit(ByVal val As Boolean)
        Try
            If val Then
                Dim c As Color = Template.EDIT_BG_COLOR

                txtSend.BackColor = c
                CancelEdit.BackColor = c
                pnlSendContainer.BackColor = c
                SplitterEX1.MainColor = c
                PnlCancelEdit.Visible = True
                PnlCancelEdit.BringToFront()

            Else
                txtSend.BackColor = Template.BACKGROUND_COLOR
                pnlSendContainer.BackColor = Template.CHAT_SENDBOX_COLOR
                SplitterEX1.MainColor = Template.BACKGROUND_COLOR
                PnlCancelEdit.Visible = False
            End If
            ' Repaints the splitter so the new MainColor shows at once.
            SplitterEX1.Refresh()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads one tab's saved state into the shared send area when that tab becomes current.
    ''' </summary>
    Public Sub ChangeRDIcons(ByVal xArg As ExtendsChatArgs, Optional ByVal prevsendkey As String = "", Optional ByVal newchat As Boolean = False)
        Try
            If xArg Is Nothing Then Exit Sub
            ' Saves the previous tab's values before txtSend is overwritten below, so its draft is
            ' not lost.
            BackupPrevChatValues(prevsendkey)

            ' Edit mode is keyed on a non-empty EditMsgID.
            ChangeSendBoxBGForEdit(Not String.IsNullOrEmpty(xArg.EditMsgID))
            If xArg.isreply = True Then
                ShowReplyMessage(xArg.replymessageID, xArg.replydisplayName, xArg.replycontent, xArg.replymessageDate, xArg.replyisFile, False, "", "")
                If xArg.isFiledrop = True Then
                    txtSend.SelectionStart = 0

                    If txtSend.Text = _waterMarkText Then
                        txtSend.Tag = "W"
                    End If
                End If
            Else
                HideReplyMessage()
            End If

            ' For a new chat the send box text is left as it is; otherwise the tab's saved draft
            ' is restored with the cursor at its end.
            If newchat = False Then
                txtSend.Text = xArg.SendBox
                txtSend.SelectionStart = txtSend.TextLength
            End If

            If CALLREQUEST AndAlso xArg.reqPanel = False Then
                reqPanel.Visible = False
            End If

            ' Each tool icon is redrawn from the tab's own tags, so voice, video and
            ' remote-desktop state follow the selected tab.
            ChangeGalleryMenu(xArg)
            ChangeVoicechatImage(xArg, xArg.VoiceChatTag, False)
            ChangeVideochatImage(xArg, xArg.VideoChatTag, False)
            ChangeRemoteDesktopImage(xArg, xArg.remotedesktopTag, False)
            DisplayChatToolIcons(xArg, False)
            DisplayChatToolMoreIcons(xArg)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub ChangeGalleryMenu(ByVal xArg As ExtendsChatArgs)
        Try

            UnCheckGalleryMenu(xArg, True)

        Catch ex As Exception
            Func.LogData("ChangeGalleryView", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Returns True when the close should be stopped, i.e. the user answered No to discarding an
    ''' unsent message.
    ''' </summary>
    Public Function CloseCancel(ByVal xArg As ExtendsChatArgs) As Boolean
        Try
            Dim message As String

            ' The active tab's draft lives in txtSend; any other tab's draft is the copy kept in
            ' xArg.SendBox.
            If IsActiveChatKey(xArg) Then
                message = txtSend.Text

            Else
                message = xArg.SendBox
            End If
            If message IsNot Nothing Then message = message.Trim
            ' A blank or whitespace-only draft, or one that is exactly "/q", closes without
            ' asking. A Nothing draft counts as empty.
            If Not String.IsNullOrEmpty(message) AndAlso Not message.Equals("/q") AndAlso MessageBox.Show(ChangeLanguageForText("There is an unsent message. Discard it?"), PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.No Then
                Return True
            End If
            Return False

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Function
    Public Sub CloseWebChat(ByVal cKey As String, Optional ByVal isEscape As Boolean = False, Optional ByVal nextKey As String = "")

        Try
            Dim xArg As ExtendsChatArgs = BrowserChatCollection.GetExtendsChatArg(cKey)
            If IsDisposed OrElse xArg Is Nothing Then Exit Sub
            ' The discard prompt is skipped while CLOSETAB_CANCEL is already True.
            If CLOSETAB_CANCEL = False AndAlso CloseCancel(xArg) = True Then
                Exit Sub

            End If
            ' A group chat is left when this user is the last one in it (counted on the page before its tab goes).
            If xArg.IsGroupChat Then Modcommon.ICHAT_TABS.GroupChatFormClosed(Me, xArg)
            If webChat.Document IsNot Nothing Then webChat.Document.InvokeScript("closechattabheader", New String() {xArg.Key})
            'For videocall take out
            If VIDEOCALL OrElse VOICECALL Then
                If VOICECALL_KEY.Equals(cKey) Then
                    If VIDEOCALL Then
                        Video_click(xArg)
                    End If
                    If VOICECALL Then
                        Voicechat_click(xArg)
                    End If
                End If

            End If
            If xArg.RD IsNot Nothing AndAlso xArg.RD.RemoteDesktop Then
                REMOTEDESK = False
                xArg.RD.CloseClient("RD")
            End If
            If _snipImageEditor IsNot Nothing Then
                _snipImageEditor.OpenChat(xArg.Key)
            End If
            ' Held True until the end of this close, so a close reached during the steps below
            ' does not ask again; an Escape close leaves it unchanged.
            If Not isEscape Then CLOSETAB_CANCEL = True
            Try
                If TitlebarChatCount.CheckUserExists(cKey) Then
                    TitlebarChatCount.ReplaceUser(cKey)

                    frmMain.ChangeTitleInTaskBar(True)
                End If
            Catch ex As Exception
                Func.LogData("CloseWebChat", ex)
            End Try

            ' The tab leaves the collection here, so the count checks below already exclude it: a
            ' count of 0 means it was the last chat.
            Modcommon.ICHAT_TABS.RemoveBrowserChatCollection(cKey)

            If xArg.IsPlugin Then
                ClosePlugin(xArg)
                If IsActiveChatTab(cKey) Then ShowPluginContainer(False)

            End If
            ' Outside the default view the form serves this one chat and is simply closed.
            If DEFAULTVIEW = False Then
                Me.Close()
            ElseIf BrowserChatCollection.GetChatsCount = 0 Then

                ClearForm(xArg)
                frmMain.CloseTab("Chat")
                frmUsers.ClearSelectedUser()

            Else
                If IsActiveChatTab(cKey) Then
                    ' Next tab: the caller's nextKey, else the page's "getnexttab" answer, else
                    ' the collection's next chat.
                    If String.IsNullOrEmpty(nextKey) Then
                        nextKey = CStr(webChat.Document.InvokeScript("getnexttab", New String() {cKey}))

                        If String.IsNullOrEmpty(nextKey) Then
                            nextKey = BrowserChatCollection.GetNextChat.Key
                        End If
                    End If

                    webChat.Document.InvokeScript("selectchattab", New String() {nextKey})
                    Dim xArg2 As ExtendsChatArgs
                    xArg2 = BrowserChatCollection.GetExtendsChatArg(nextKey)
                    If xArg2 IsNot Nothing Then
                        ChangeRDIcons(xArg2)

                        If xArg2.IsPlugin Then
                            ShowPluginContainer(True)
                        End If
                    End If
                End If
                If RECENT_TAB_SELECTED AndAlso BrowserChatCollection.GetChatsCount = 0 Then
                    frmUsers.ClearSelectedUser()
                ElseIf RECENT_TAB_SELECTED Then
                    ' Announcement tabs are listed in recents under a different key, e.g. key
                    ' "Xabc" becomes "abc/Announce".
                    If xArg.PluginName = "Announcement" Then
                        cKey = xArg.Key.Substring(1)
                        cKey = cKey & "/Announce"
                    End If
                    frmUsers.RemoveRecentUser(cKey, False)
                End If
            End If
            CLOSETAB_CANCEL = False
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Matches the key in either its Bare or User form; returns False when no chat is current.
    ''' </summary>
    Public Function IsActiveChatTab(ByVal cKey As String) As Boolean
        Try
            If _sendKey IsNot Nothing Then
                Return cKey = _sendKey.Bare OrElse cKey = _sendKey.User

            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Hides the groups and departments entries when the all-users tab is turned off, then lets
    ''' ICHAT_TABS fill the menu.
    ''' </summary>
    Public Sub ShowAddUserMenu(ByVal xArg As ExtendsChatArgs)
        Try
            If DISPLAY_ALL_USERS_TAB = False Then
                mnuGroups.Visible = False
                tssDeparments.Visible = False
            End If
            ICHAT_TABS.ShowAddUserMenu(Me, xArg)


        Catch ex As Exception
            Func.LogData(ex)
        End Try


    End Sub
    Private Sub mnuUsers_Click(sender As Object, e As EventArgs) Handles mnuUsers.Click
        Try
            ExtendsGroupChat.OpenCustomGroups(False, False, _sendKey.Bare, "", 0, False, ADD_OFFLINEUSER_GROUP_CHAT)
        Catch ex As Exception
            Func.LogData(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Adds one user row to the shortcut-command grid. Own name, an unknown name, an empty grid and
    ''' a name already in column 0 are all ignored.
    ''' </summary>
    Public Sub AddShortCutCommandUser(ByVal xArg As ExtendsChatArgs, ByVal displayName As String)
        Try
            If displayName = ExClient.Client.Displayname OrElse lstUserArg.Rows.Count = 0 Then
                Exit Sub
            End If

            If xArg Is Nothing Then Exit Sub
            Dim u As LUser = UserCollection.GetUserByName(displayName)

            If u Is Nothing Then Exit Sub
            If lstUserArg.Rows.Count > 0 Then
                For Each dgRow As DataGridViewRow In lstUserArg.Rows
                    If dgRow.Cells(0).Value = displayName Then

                        Exit Sub
                    End If

                Next
            End If

            Dim user() As String = {displayName}
            Dim rowId As Int16
            lstUserArg.Rows.Add(user)
            rowId = lstUserArg.RowCount - 1

            Dim font As New Font("Segoe UI", 11, FontStyle.Regular)
            lstUserArg.Rows(rowId).Height = 35
            lstUserArg.Item(0, rowId).ReadOnly = True
            lstUserArg.Item(0, rowId).Style.ForeColor = Color.FromArgb(64, 108, 191)
            lstUserArg.Item(0, rowId).Style.Font = font
            ' The user id goes in the cell Tag, which UpdateUserPhotoInShortCutUserGrid later
            ' reads back to refresh the photo.
            CType(lstUserArg.Item(0, rowId), PlainTextAndImageCell).Tag = u.UserId
            CType(lstUserArg.Item(0, rowId), PlainTextAndImageCell).Image = CropToCircle(GetUserPhoto(u.UserId, u.UserStatus, True, False, True), 21)
            lstUserArg.Rows.Item(rowId).DefaultCellStyle.SelectionBackColor = ToColor("#EAEAEA")
            ' Resizes the command list box to fit the new row count.
            SetShortCutCommandUserHeight()
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Hides the grid and clears it, unless both the previous and the new chat are single chats. A
    ''' single chat always lists every user but yourself, so its rows can be reused.
    ''' </summary>
    Public Sub ClearShortCutCommandUsers(ByVal xArg As ExtendsChatArgs)
        Try
            If Not IsLoaded Then Exit Sub
            ' In the default view only the active tab's grid is touched.
            If DEFAULTVIEW AndAlso ICHAT_TABS.GetActiveChatKey <> xArg.Key Then Exit Sub
            Dim chatType As String = "S"
            If xArg.IsChatRoom Then
                chatType = "C"
            ElseIf xArg.IsGroupChat Then
                chatType = "G"
            Else
                chatType = "S"
            End If
            lstUserArg.Visible = False
            If _prevChatType = chatType AndAlso chatType = "S" Then
                Exit Sub
            End If
            lstUserArg.Rows.Clear()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Set shortcutcommandlist height
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetShortCutCommandUserHeight()
        Try
            If _iChatArgType Is Nothing Then Exit Sub
            For Each ArgType As IChatCommandArgType In _iChatArgType
                ' Exact type match, so a subclass of ChatCommandListBoxArgType would not be
                ' resized; stops at the first match.
                If ArgType.GetType.Equals(GetType(ChatCommandListBoxArgType)) Then
                    CType(ArgType, ChatCommandListBoxArgType).SetHeight()
                    Exit For
                End If
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the grid for the chat type and stores that type in _prevChatType for
    ''' ClearShortCutCommandUsers.
    ''' </summary>
    Public Sub LoadShortCutCommandUsers(ByVal xArg As ExtendsChatArgs)
        Try

            If Not IsLoaded Then Exit Sub
            If DEFAULTVIEW AndAlso ICHAT_TABS.GetActiveChatKey <> xArg.Key Then Exit Sub

            Dim chatType As String = "S"
            If xArg.IsChatRoom Then
                chatType = "C"
            ElseIf xArg.IsGroupChat Then
                chatType = "G"
            Else
                chatType = "S"
            End If

            _prevChatType = chatType
            lstUserArg.Visible = False
            lstUserArg.Rows.Clear()
            Dim mainColor As Color = ToColor("#EAEAEA")
            Dim sPrevCol As String = lstUserArg.Rows.Count
            Dim users As OM.User.UserInfo()

            ' Room and group chats list only their members, matched by name; a single chat lists
            ' everyone except the signed-in user. Both lists are sorted by name.
            If xArg.IsChatRoom OrElse xArg.IsGroupChat Then
                Dim grpUsers = ICHAT_TABS.GetGroupChatUsers(Me, xArg)
                ' Leaves the grid hidden and empty when the member list cannot be got.
                If grpUsers Is Nothing Then Exit Sub

                users = UserCollection.GetUsers.OrderBy(Function(us) us.Name).Where(Function(us) grpUsers.Contains(us.Name)).ToArray
            Else
                users = UserCollection.GetUsers.OrderBy(Function(us) us.Name).Where(Function(us) us.Name <> ExClient.Client.Displayname).ToArray
            End If

            Dim currentFont As New Font("Segoe UI", 11, FontStyle.Regular)
            Dim cellStyle As New DataGridViewCellStyle()
            cellStyle.ForeColor = Color.FromArgb(64, 108, 191)
            cellStyle.Font = currentFont
            ' Rows are built first and added in one AddRange; photos are set afterwards by a pass
            ' over the added rows.
            Dim items As DataGridViewRow() = (From u In users _
                                              Select UpateShortCutUserDataGridRow(New DataGridViewRow With {.Height = 35}, u, currentFont, mainColor)).ToArray

            lstUserArg.Rows.AddRange(items)
            SetShortCutCommandUserHeight()
            UpdateUserPhotoInShortCutUserGrid()
            lstUserArg.Visible = True
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets each row's round photo from the user id held in its first cell's Tag, using the user's
    ''' current status; rows whose user is not found keep their image.
    ''' </summary>
    Private Sub UpdateUserPhotoInShortCutUserGrid()
        Try

            Dim dgrRow As DataGridViewRow
            Dim uid As Long
            Dim userData As LUser
            For i As Int16 = 0 To lstUserArg.Rows.Count - 1 Step 1
                dgrRow = lstUserArg.Rows(i)

                Long.TryParse((CType(dgrRow.Cells(0).Tag, String)), uid)

                userData = UserCollection.GetUser(uid)
                If userData IsNot Nothing Then
                    CType(dgrRow.Cells(0), PlainTextAndImageCell).Image = CropToCircle(GetUserPhoto(uid, userData.UserStatus, True, False, True), 21)
                End If
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Builds one read-only name cell with the user id in its Tag and the given selection colour;
    ''' the row passed in is returned with the cell added.
    ''' </summary>
    Private Function UpateShortCutUserDataGridRow(ByVal dgrRow As DataGridViewRow, ByVal u As OM.User.UserInfo, ByVal cellFont As Font, ByVal selectionBackColor As Color) As DataGridViewRow
        Dim cell As New PlainTextAndImageCell
        cell.Value = u.Name
        cell.Style.ForeColor = Color.FromArgb(64, 108, 191)
        cell.Style.Font = cellFont
        cell.Tag = u.UserId
        dgrRow.Cells.Add(cell)
        cell.ReadOnly = True
        dgrRow.DefaultCellStyle.SelectionBackColor = selectionBackColor
        Return dgrRow
    End Function


    Private Function GetXArg() As ExtendsChatArgs
        Return Modcommon.ICHAT_TABS.GetExtendsArg(Me, _sendKey.Bare)
    End Function


    ''' <summary>
    ''' On resize, ICHAT_TABS is told first, then the page body height and the plugin panel are
    ''' adjusted.
    ''' </summary>
    Private Sub webChat_SizeChanged(sender As Object, e As EventArgs) Handles webChat.SizeChanged
        Try
            If IsDisposed Then Exit Sub
            Dim xArg As ExtendsChatArgs = GetExtendsArg()

            Modcommon.ICHAT_TABS.WebBrowserSizeChanged(Me, xArg)
            AdjustPanelBodyHeight(xArg)
            ResizePluginContainer()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub AdjustPanelBodyHeight(ByVal xArg As ExtendsChatArgs)
        Try
            ' Only pages in an IE version before 9 need the script to adjust the body height.
            If IE_VERSION >= 9 Then Exit Sub

            If webChat.Document IsNot Nothing Then
                webChat.Document.InvokeScript("adjustpanelbodyheight", New String() {xArg.Key})

            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' All three send-area controls take one visibility value so they always show or hide together.
    ''' </summary>
    Public Sub DisableSend(ByVal xArg As ExtendsChatArgs)
        Try
            Dim vis As Boolean = True
            pnlChatTool.Visible = vis
            pnlSendContainer.Visible = vis
            SplitterEX1.Visible = vis
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Visible is only written when it changes; hiding also removes the hosted plugin controls.
    ''' </summary>
    Private Sub ShowPluginContainer(ByVal val As Boolean)
        Try
            If pnlPluginContainer.Visible <> val Then
                pnlPluginContainer.Visible = val

            End If
            If Not val Then
                ClearPluginContainer()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ClearPluginContainer()
        Try
            pnlPluginContainer.Controls.Clear()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Places the panel under a 60-pixel top strip over the rest of the form, e.g. a 700-high form
    ''' gives a 640-high panel at y = 60. alwaysSet allows sizing while it is hidden.
    ''' </summary>
    Private Sub ResizePluginContainer(Optional ByVal alwaysSet As Boolean = False)
        Try
            If pnlPluginContainer.Visible = False AndAlso alwaysSet = False Then Exit Sub
            pnlPluginContainer.Location = New System.Drawing.Point(0, 60)
            pnlPluginContainer.Height = Me.Height - 60
            pnlPluginContainer.Width = Me.Width
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class
