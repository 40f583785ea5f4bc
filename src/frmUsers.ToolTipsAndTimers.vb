' Partial form logic for the users list that keeps recent-tab rows, grid tooltips and custom group
' menu actions in step with the data, and runs three WinForms timers. The recent-refresh timer
' repeats until stopped. The grid-row timer fires once. The scrollbar timer fades lblHideScrollbar
' in or out in four alpha steps. Mouse events on dgvUsers, dgvFilterUsers and the label feed
' ToggleHideScrollbarControl, which either sets the label's visibility at once or hands off to
' StartScrollbarTimer. The fade shares _scrollbarToggleValue and the timer's Tag with
' ScrollbarTimerElapsed. EndScrollbarTimer must reset the counter to -1 before the next fade
' starts. Most handlers act on whichever grid is visible, and dgvUsers wins when both are.
Imports OM.Common
Imports OM.OMDB.DTO

Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Refreshes the preview text and flags of one recent-tab entry and does nothing unless the
    ''' recent tab is selected. An empty lastmsg means "reload": the newest chat log for
    ''' UserID(kkey) supplies the text and its direction and delivery flags. A supplied lastmsg is
    ''' treated as the user's own edited message.
    ''' </summary>
    Public Sub ChangeEditMessageinRecentTab(ByVal kkey As String, ByVal lastmsg As String, ByVal sname As String)
        Dim log As RecentLog = Nothing
        Try
            If Not RECENT_TAB_SELECTED Then Exit Sub
            If String.IsNullOrEmpty(lastmsg) Then
                log = OMLOGDB.GetRecentSingleChat(UserID(kkey))
                If log IsNot Nothing Then
                    ' A file message with no text shows its file name as the preview.
                    If log.IsFile AndAlso String.IsNullOrEmpty(log.Message) Then log.Message = log.FileName
                    lastmsg = log.Message
                    ' For a reply, the preview is narrowed to the reply part by
                    ' HtmlHelper.GetChildReplyMessage using the stored ReplyMessageID.
                    If Not String.IsNullOrEmpty(log.ReplyMessageID) Then
                        lastmsg = HtmlHelper.GetChildReplyMessage(lastmsg, log.ReplyMessageID)
                    End If
                End If
            End If
            Dim info = RecentCollection.GetRecent(kkey)
            If info Is Nothing Then Exit Sub

            ' Only the last line is kept. For "hi" & vbCrLf & "there", splitting on CR gives vbLf
            ' & "there" as the last piece, and dropping LF leaves "there". Trim runs first, so a
            ' trailing newline never leaves an empty last line.
            Dim msg = lastmsg.Trim()
            If msg.Contains(vbNewLine) Then
                msg = msg.Split(Chr(13)).Last().Replace(vbLf, "")
            End If

            ' Emoji are turned into codes only on systems where IS_WINDOWS_10 is false.
            If Not IS_WINDOWS_10 Then msg = Emojicss.ReplaceEmojiToCode(msg)
            If log IsNot Nothing Then
                ' A log Type of "R" marks the message as incoming; any other type counts as sent.
                info.incoming = IIf(log.Type = "R", True, False)
                info.FromName = log.FromName
                info.IsEdit = log.IsEdit
                info.lastmsg = msg
                info.IsUnread = log.IsUnread
                info.IsServerDelivered = log.IsServerDelivered
                info.IsDelivered = log.IsDelivered
            Else
                ' No log was loaded, so the caller supplied the text: the entry shows as outgoing,
                ' from the signed-in client's display name, marked as edited and not yet
                ' delivered.
                info.incoming = False
                info.FromName = ExClient.Client().Displayname
                info.IsEdit = True
                info.lastmsg = msg
                info.IsUnread = True
                info.IsServerDelivered = False
                info.IsDelivered = False
            End If
            ' Repaints the row so the new preview and flags appear.
            UpdateCellValue(kkey)
        Catch ex As Exception
            LogData("mnuDeleteChatRoom_Click", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Flags only move one way here. isDelivered and isServerDelivered are applied only when True,
    ''' and isUnread is applied only when False, to clear unread. With the recent tab hidden, the
    ''' key is dropped from the new-recent list and the counter is recomputed instead.
    ''' </summary>
    Public Sub UpdateMessageDeliveryStatus(ByVal key As String, Optional ByVal isUnread As Boolean = True,
                                           Optional ByVal isDelivered As Boolean = False,
                                           Optional ByVal isServerDelivered As Boolean = False,
                                           Optional isEdit As Boolean = False)
        Try
            If Not RECENT_TAB_SELECTED Then
                NewRecentUsersHelper.RemoveRecentUser(key)
                SetMessageCountforRecentTab()
                Exit Sub
            End If

            Dim r As RecentInfo = RecentCollection.GetRecent(key)
            If r IsNot Nothing Then
                If isDelivered Then r.IsDelivered = isDelivered
                If Not isUnread Then
                    r.IsUnread = isUnread
                    ' Acknowledgement entries keep their NewMessage flag and orange highlight even
                    ' after being marked read.
                    If Not r.IsAcknowledgement Then
                        r.NewMessage = isUnread
                        ClearRecentTabOrangecolor(key, False, False)
                    End If
                End If
                If isServerDelivered Then r.IsServerDelivered = isServerDelivered
            End If
            ' The row is repainted even when no RecentInfo matched the key, as long as the grid
            ' still has a row for it.
            Dim row = GetDataGridViewRow(key)
            If row IsNot Nothing Then
                dgvUsers.UpdateCellValue(0, row.Index)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by both grids. The tooltip is always hidden, but the row-state reset below runs only
    ''' while the filter grid is hidden.
    ''' </summary>
    Private Sub dgvUsers_CellMouseLeave(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles dgvUsers.CellMouseLeave, dgvFilterUsers.CellMouseLeave
        Try
            HideToolTip(sender)

            If dgvFilterUsers.Visible Then Exit Sub

            ' mrow is kept when Ctrl or the right button is held, so a multi-select or
            ' context-menu row stays marked as the mouse leaves it.
            If sender(0, e.RowIndex).mrow = True AndAlso _ctrlkeyheld = False AndAlso _rightbutton = False Then
                sender(0, e.RowIndex).mrow = False
            End If
            dgvUsers.UpdateCellValue(0, e.RowIndex)
            tip.Active = False
            tip.Hide(Me)

            Me.Cursor = Cursors.Default

            ' Cleared after use, so a right click protects mrow through only one cell leave.
            _rightbutton = False
        Catch ex As Exception

            LogData(ex)
        End Try
    End Sub

    Private Sub dgvUsers_CellMouseEnter(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles dgvUsers.CellMouseEnter, dgvFilterUsers.CellMouseEnter
        Try
            ' _rindex records the row under the mouse for other handlers in the form.
            _rindex = e.RowIndex

            ChangeToolTip(sender, e.RowIndex)
        Catch ex As Exception

            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Public entry point that targets whichever grid is visible.
    ''' </summary>
    Public Sub HideToolTip()
        HideToolTip(If(dgvUsers.Visible, dgvUsers, dgvFilterUsers))
    End Sub
    ''' <summary>
    ''' Hides the tooltip and removes every tooltip association on the shared UserToolTip. Failures
    ''' are ignored.
    ''' </summary>
    Private Sub HideToolTip(ByVal dgv As DataGridView)
        Try

            UserToolTip.Hide(dgv)
            UserToolTip.RemoveAll()
        Catch ex As Exception

        End Try
    End Sub

    Public Sub ChangeToolTip(ByVal dgv As DataGridView, ByVal rindex As Integer)
        Try

            Dim item As TextAndImageCell = dgv(0, rindex)
            ' No tooltips in the grouped All Users view, unless the filter grid is showing.
            If ALL_USERS_TAB_SELECTED AndAlso SORT_VIEW = SortType.Groups AndAlso Not dgvFilterUsers.Visible Then Exit Sub
            ' Only user rows (tag "OU" or "U") whose key does not contain "Conference" get a
            ' tooltip. The old one is hidden first so the text never carries over from another
            ' row.
            If (item.Tag = "OU" OrElse item.Tag = "U") AndAlso Not item.Key.ToString.Contains("Conference") Then
                Dim Information = GetToolTipText(UserCollection.GetUser(UserID(item.Key)))
                HideToolTip(dgv)
                UserToolTip.SetToolTip(dgv, Information)
            Else
                HideToolTip(dgv)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub ToggleUserToolTip()

    End Sub

    Public Sub DisableToolTip()

    End Sub

    Private Sub dgvUsers_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvUsers.DragLeave
        FILEDRAG_PATH = ""
    End Sub

    Private Sub mnuSendClipboardImage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSendClipboardImage.Click
        Try

            If dgvUsers.Visible Then
                SendClipBoardImage(dgvUsers)
            Else
                SendClipBoardImage(dgvFilterUsers)
            End If
        Catch ex As Exception

            LogData(ex)
        End Try
    End Sub

    Private Sub dgvUsers_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs) Handles dgvUsers.MouseWheel

    End Sub
    ''' <summary>
    ''' Builds frmCustomGroupsNew when frmMain.IsMaxUsers is set, otherwise frmCustomGroups, with
    ''' the same arguments. It shows the dialog centred and opens the given group for editing only
    ''' when the id is positive, so 0 means create. The field is cleared straight after, so the next
    ''' call always builds a new dialog.
    ''' </summary>
    Public Sub OpenCustomGroupPopup(ByVal customGroupId As Long)
        Try

            If FrmCusgroup Is Nothing Then
                If frmMain.IsMaxUsers Then
                    FrmCusgroup = New frmCustomGroupsNew(True, False, "", "", 0, False, True, False)
                Else
                    FrmCusgroup = New frmCustomGroups(True, False, "", "", 0, False, True, False)
                End If
            End If
            CType(FrmCusgroup, Form).StartPosition = FormStartPosition.CenterScreen
            CType(FrmCusgroup, Form).Show()
            If customGroupId > 0 Then
                FrmCusgroup.EditCusGroup(customGroupId)
            End If
            FrmCusgroup = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuEditGroup_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuEditGroup.Click
        Try
            Dim dgv As DataGridView = GetDataGridVisible()
            ' SelIndex is the row the menu acts on. It is re-selected so the highlight matches the
            ' action.
            If SelIndex <> -1 Then dgv(0, SelIndex).Selected = True
            ' Only group rows (tags "G", "CG", "CGU") that carry a CustomGroupId can be edited.
            If (CType(dgv(0, SelIndex), TextAndImageCell).Tag = "G" OrElse CType(dgv(0, SelIndex), TextAndImageCell).Tag = "CG" OrElse CType(dgv(0, SelIndex), TextAndImageCell).Tag = "CGU") AndAlso Not String.IsNullOrEmpty(CType(dgv(0, SelIndex), TextAndImageCell).CustomGroupId) Then
                Dim intCustomGroupId As Long
                ' TryParse leaves 0 on non-numeric text, so the > 0 check below skips unparsable
                ' ids.
                Long.TryParse(CType(dgv(0, SelIndex), TextAndImageCell).CustomGroupId, intCustomGroupId)
                If intCustomGroupId > 0 Then
                    OpenCustomGroupPopup(intCustomGroupId)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuDeleteGroup_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDeleteGroup.Click
        Try
            Dim dgv As DataGridView = GetDataGridVisible()
            If SelIndex <> -1 Then dgv(0, SelIndex).Selected = True
            ' Same row filtering and id parsing as editing. The group must also exist in OMDB
            ' before the user is asked to confirm.
            If (CType(dgv(0, SelIndex), TextAndImageCell).Tag = "G" OrElse CType(dgv(0, SelIndex), TextAndImageCell).Tag = "CG" OrElse CType(dgv(0, SelIndex), TextAndImageCell).Tag = "CGU") AndAlso Not String.IsNullOrEmpty(CType(dgv(0, SelIndex), TextAndImageCell).CustomGroupId) Then
                Dim intCustomGroupId As Long
                Long.TryParse(CType(dgv(0, SelIndex), TextAndImageCell).CustomGroupId, intCustomGroupId)
                If intCustomGroupId > 0 Then
                    Dim customGroup As OM.OMDB.DTO.CustomGroup = OMDB.GetCustomGroup(intCustomGroupId)
                    If customGroup Is Nothing Then Exit Sub
                    If MessageBox.Show(ChangeLanguageForText("Are you sure to delete the selected") & " '" & customGroup.CustomGroupName & "' " & ChangeLanguageForText("group") & "?", PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                        Dim taskid = GetUniqueAlphaNumericID()
                        ' The new task id links the ShowFavouriteUsers delegate registered here to
                        ' the server request sent on the next line, under that same id.
                        ToDoDelegateArgTask.Add(taskid, AddressOf ShowFavouriteUsers)
                        ' The request carries the group's server id with blank name fields and
                        ' False.
                        CustomGroupHelper.AddCustomGroupToServer(taskid, customGroup.ServerCustomGroupID, "", False, "", "", "")
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuNewGroup_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuNewGroup.Click
        Try

            OpenCustomGroupPopup(0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblCreateGroup_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblCreateGroup.Click
        ' The new-group handler ignores its arguments, so passing Nothing is fine.
        mnuNewGroup_Click(Nothing, Nothing)
    End Sub

    Private Sub AssignCreateGroupLocation()
        Try
            If lblCreateGroup.Visible = False Then Exit Sub
            ' Centres the label horizontally and keeps its Y. With a 300-wide form and a 100-wide
            ' label, X = 150 - 50 = 100.
            lblCreateGroup.Location = New Point((Me.Width / 2) - (lblCreateGroup.Width / 2), lblCreateGroup.Location.Y)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub frmUsers_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.SizeChanged
        AssignCreateGroupLocation()

    End Sub

    Private Sub dgvUsers_ClientSizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles dgvUsers.ClientSizeChanged
        Try
            ' Re-applies Fill docking each time the grid's client area changes size.
            dgvUsers.Dock = DockStyle.Fill
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing while a refresh timer is already running. The config value is read as minutes,
    ''' defaulting to 60. A value of zero, a negative value or an unparsable value (TryParse gives
    ''' 0) leaves auto-refresh off.
    ''' </summary>
    Public Sub StartRecentRefreshTimer()
        Try
            If (_recentRefreshTimer IsNot Nothing AndAlso _recentRefreshTimer.Enabled) Then Exit Sub
            Dim refresh As Decimal
            Decimal.TryParse(ConfigMaster.ReadByName("RecentRefreshInterval", 60), refresh)
            If refresh <= 0 Then Exit Sub
            _recentRefreshTimer = New Timer
            _recentRefreshTimer.Enabled = True
            ' Minutes to milliseconds: 2 gives 120000 and 0.5 gives 30000.
            _recentRefreshTimer.Interval = (60 * 1000) * refresh
            AddHandler _recentRefreshTimer.Tick, New EventHandler(AddressOf RecentRefreshTimerElapsed)
        Catch ex As Exception
            LogData("FullStatusStartTimer", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Disables and drops the timer. A later Start call creates a new one.
    ''' </summary>
    Public Sub StopRecentRefreshTimer()
        Try
            If _recentRefreshTimer Is Nothing Then Exit Sub
            _recentRefreshTimer.Enabled = False
            _recentRefreshTimer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RecentRefreshTimerElapsed()
        Try
            ' The timer stops itself once the client is no longer authenticated, so it never
            ' refreshes a signed-out session.
            If Not ExClient.Client.Authenticated Then StopRecentRefreshTimer() : Exit Sub
            AutoRefreshRecentTab()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuCollapseall_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCollapseall.Click
        Try
            CollapseAllUserInDataTable()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuExpandall_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuExpandall.Click
        Try
            ExpandAllUserInDataTable()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Subscribes to photo, theme and scrollbar events. The code treats each grid's Controls(1)
    ''' visibility as whether that grid's scroll bar is showing. RemoveHandlers mirrors every
    ''' subscription here.
    ''' </summary>
    Private Sub AddHandlers()
        Try

            AddHandler EventHandlers.SetUserPhoto, New EventHandlers.SetUserPhotoEventHandler(AddressOf ThreadSetUserPhoto)
            AddHandler EventHandlers.SetRoomPhoto, New EventHandlers.SetRoomPhotoEventHandler(AddressOf ThreadSetChatRoomPhoto)
            AddHandler Template.OnThemeChange, AddressOf Me.SetTemplateColor
            AddHandler dgvUsers.Controls(1).VisibleChanged, AddressOf ShowScrollBars
            AddHandler dgvFilterUsers.Controls(1).VisibleChanged, AddressOf ShowScrollBars
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub RemoveHandlers()
        Try

            RemoveHandler EventHandlers.SetUserPhoto, New EventHandlers.SetUserPhotoEventHandler(AddressOf ThreadSetUserPhoto)
            RemoveHandler EventHandlers.SetRoomPhoto, New EventHandlers.SetRoomPhotoEventHandler(AddressOf ThreadSetChatRoomPhoto)
            RemoveHandler Template.OnThemeChange, AddressOf Me.SetTemplateColor
            ' The Count check avoids an index error when a grid has fewer child controls at
            ' teardown.
            If dgvUsers.Controls.Count > 1 Then RemoveHandler dgvUsers.Controls(1).VisibleChanged, AddressOf ShowScrollBars
            If dgvFilterUsers.Controls.Count > 1 Then RemoveHandler dgvFilterUsers.Controls(1).VisibleChanged, AddressOf ShowScrollBars

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub dgvUsers_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles dgvUsers.MouseHover, dgvFilterUsers.MouseHover, lblHideScrollbar.MouseHover
        Try
            ' Hovering over either grid or the label hides the label (faded by timer), uncovering
            ' the scroll bar.
            ToggleHideScrollbarControl(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub dgvUsers_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles dgvUsers.MouseLeave, dgvFilterUsers.MouseLeave, lblHideScrollbar.MouseLeave
        Try
            Dim visiblegrid As DataGridView = GetVisibleGrid()
            Dim pt = visiblegrid.PointToClient(Cursor.Position)
            Dim w = visiblegrid.Width
            Dim h = visiblegrid.Height
            ' MouseLeave also fires when the pointer moves onto a child control or the label. The
            ' overlay is restored only when the cursor is truly outside the grid, and the edges
            ' count as outside.
            If pt.X <= 0 OrElse pt.X >= w OrElse pt.Y <= 0 OrElse pt.Y >= h Then
                ToggleHideScrollbarControl(True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' One-shot delay. ModifyGridRowCount runs once, 1500 ms after the first call. Calls while it
    ''' is pending neither restart nor extend it.
    ''' </summary>
    Public Sub StartGridRowTimer()
        Try
            Dim interval As Int16 = 1500
            If _gridrowTimer IsNot Nothing Then Exit Sub
            _gridrowTimer = New Timer
            _gridrowTimer.Enabled = True
            _gridrowTimer.Interval = interval
            AddHandler _gridrowTimer.Tick, New EventHandler(AddressOf ThreadGridRowTimerElapsed)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub EndGridRowTimer()
        Try
            If _gridrowTimer Is Nothing Then Exit Sub
            _gridrowTimer.Enabled = False
            _gridrowTimer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ThreadGridRowTimerElapsed()
        Try
            ' BeginInvoke queues the work on the form's UI thread and returns at once.
            Me.BeginInvoke(DirectCast(Sub() GridRowTimerElapsed(), MethodInvoker))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub GridRowTimerElapsed()
        Try
            ModifyGridRowCount()
            ' Ending the timer after the work makes it fire only once.
            EndGridRowTimer()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Starts or redirects the label fade. A hide starting from rest waits 150 ms before its first
    ''' step, and all other steps take 50 ms. Showing a label that is already visible just sets it
    ''' opaque and stops any fade.
    ''' </summary>
    Public Sub StartScrollbarTimer(ByVal isShow As Boolean)
        Try
            Dim interval As Int16 = 50
            If Not isShow AndAlso _scrollbarToggleValue = -1 Then
                interval = 150
            ElseIf isShow AndAlso lblHideScrollbar.Visible Then
                lblHideScrollbar.BackColor = Template.LEFT_BG_COLOR
                EndScrollbarTimer()
                Exit Sub
            End If
            ' A running fade is redirected: only Tag and Interval change, and the step counter
            ' carries on from where it is.
            If _scrollbarTimer IsNot Nothing AndAlso _scrollbarTimer.Enabled Then
                _scrollbarTimer.Interval = interval
                _scrollbarTimer.Tag = isShow
                Exit Sub
            End If
            _scrollbarTimer = New Timer
            _scrollbarTimer.Tag = isShow
            _scrollbarTimer.Enabled = True
            _scrollbarTimer.Interval = interval
            AddHandler _scrollbarTimer.Tick, New EventHandler(AddressOf ScrollbarTimerElapsed)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub EndScrollbarTimer()
        Try
            ' Reset before the null check, so the counter is back at -1 even when no timer exists
            ' and the next fade begins at step 0.
            _scrollbarToggleValue = -1
            If _scrollbarTimer Is Nothing Then Exit Sub
            _scrollbarTimer.Enabled = False
            _scrollbarTimer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ThreadScrollbarTimerElapsed()
        Try
            Me.BeginInvoke(DirectCast(Sub() ScrollbarTimerElapsed(), MethodInvoker))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each tick advances the counter and picks an alpha from the table. Showing goes 0, 85, 170,
    ''' 255 and hiding goes 255, 170, 85, 0. On the tick where the counter reaches 3 (count - 1),
    ''' the final visibility is set and the timer ends. A show takes four ticks of about 50 ms. A
    ''' hide takes 150 ms for its first step, then 50 ms for each later one.
    ''' </summary>
    Private Sub ScrollbarTimerElapsed()
        Try
            ' Any longer first delay set by StartScrollbarTimer applies to the first step only.
            _scrollbarTimer.Interval = 50
            Dim isShow = CBool(_scrollbarTimer.Tag)
            Dim alphaValues As Int16() = {0, 85, 170, 255}
            Dim count As Int16 = alphaValues.Length
            _scrollbarToggleValue += 1
            If isShow Then
                lblHideScrollbar.Visible = True
                lblHideScrollbar.BackColor = Color.FromArgb(alphaValues(_scrollbarToggleValue), Template.LEFT_BG_COLOR)
            Else
                lblHideScrollbar.BackColor = Color.FromArgb(alphaValues(count - _scrollbarToggleValue - 1), Template.LEFT_BG_COLOR)
            End If
            If _scrollbarToggleValue >= count - 1 Then
                lblHideScrollbar.Visible = isShow
                EndScrollbarTimer()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Function GetVisibleGrid() As DataGridView
        If dgvUsers.Visible Then
            Return dgvUsers
        Else
            Return dgvFilterUsers
        End If
    End Function

    Private Sub ToggleHideScrollbarControl(ByVal val As Boolean, Optional ByVal useTimer As Boolean = True)
        Try
            Dim visibleGrid As DataGridView = GetVisibleGrid()
            ' Showing the label makes no sense when the scroll bar is hidden, so the label is
            ' hidden instead.
            If val AndAlso Not visibleGrid.Controls(1).Visible Then
                lblHideScrollbar.Visible = False
            ElseIf Not useTimer OrElse frmMain.SearchFocusExists Then
                lblHideScrollbar.Visible = val
            Else
                StartScrollbarTimer(val)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when either grid's scroll bar changes visibility and syncs the label through
    ''' CheckMouseInsideGrid.
    ''' </summary>
    Private Sub ShowScrollBars(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim grid As DataGridView = GetVisibleGrid()
            CheckMouseInsideGrid()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Outside the grid, the label follows the scroll bar: it is shown over a visible bar and
    ''' hidden when the bar disappears. Inside the grid, the label is hidden so the bar can be used.
    ''' Every change here is immediate, with no fade.
    ''' </summary>
    Private Sub CheckMouseInsideGrid()
        Try
            Dim grid As DataGridView = GetVisibleGrid()
            Dim pt = grid.PointToClient(Cursor.Position)
            Dim w = grid.Width
            Dim h = grid.Height
            If pt.X <= 0 OrElse pt.X >= w OrElse pt.Y <= 0 OrElse pt.Y >= h Then
                If grid.Controls(1).Visible AndAlso Not lblHideScrollbar.Visible Then
                    ToggleHideScrollbarControl(True, False)
                ElseIf Not grid.Controls(1).Visible AndAlso lblHideScrollbar.Visible Then
                    ToggleHideScrollbarControl(False, False)
                End If
            Else
                If lblHideScrollbar.Visible Then ToggleHideScrollbarControl(False, False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
