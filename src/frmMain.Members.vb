' Members of the main window that its own files and the other forms call (search box, tool panel, caption
' buttons, status menus, personal message, taskbar title, window showing), and the handlers of its controls.

Partial Public Class frmMain

    ''' <summary>Forms that LoadForms shows; the values are the FrmType numbers it switches on.</summary>
    Private Enum DisplayLoads
        Login = FrmType.Login
        Users = FrmType.Users
    End Enum

#Region "Search"
    ' True while the user list's empty label stands for a search that matched nothing.
    Private _searchEmptyShown As Boolean

    ''' <summary>Opens the search box with the given text and, on the user list, filters the users by it.</summary>
    Public Sub ShowSearch(ByVal searchText As String)
        Try
            ' The text is set while the box counts as closed, so TextChanged does not filter twice.
            _hidesearch = True
            txtSearch.Text = If(searchText, String.Empty)
            _hidesearch = False
            lblSearch.Visible = False
            txtSearch.Visible = True
            lblCloseSearch.Visible = True
            txtSearch.Focus()
            MoveCursorToEnd()
            SetSearchBGColor()
            If txtSearch.Text.Trim.Length > 0 AndAlso IsUserForm() Then FilterUsersByName(txtSearch.Text.Trim)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the search box and shows its placeholder again. focusList gives the focus back to the shown list,
    ''' hideFilter closes the filtered user grid, keepText leaves the typed text in the box and keepSearchPlugin
    ''' keeps the plugin that the search was meant for.
    ''' </summary>
    Public Sub HideSearch(Optional ByVal focusList As Boolean = False, Optional ByVal hideFilter As Boolean = True, Optional ByVal keepText As Boolean = False, Optional ByVal keepSearchPlugin As Boolean = False)
        Try
            _hidesearch = True
            If Not keepText Then txtSearch.Text = String.Empty
            txtSearch.Visible = False
            lblCloseSearch.Visible = False
            lblSearch.Visible = True
            If Not keepSearchPlugin Then _searchPluginName = String.Empty
            SetSearchBGColor()
            Dim users As frmUsers = TryCast(CURRENTMAIN_FORM, frmUsers)
            If users IsNot Nothing AndAlso _searchEmptyShown Then
                _searchEmptyShown = False
                users.lblNouser.Visible = False
            End If
            ' HideFilterUsers hides the grid before it calls back here, so the callback ends at this test.
            If hideFilter AndAlso users IsNot Nothing AndAlso users.dgvFilterUsers.Visible Then users.HideFilterUsers()
            If focusList Then
                If _pluginList IsNot Nothing Then
                    _pluginList.RaiseEvent_FocusList()
                ElseIf users IsNot Nothing Then
                    users.FocusUserGrid("")
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>True when the text is a part of the name, case ignored (the search rule for users, groups and rooms).</summary>
    Public Shared Function MatchesSearch(ByVal name As String, ByVal searchText As String) As Boolean
        Return Not String.IsNullOrEmpty(name) AndAlso Not String.IsNullOrWhiteSpace(searchText) AndAlso
            name.IndexOf(searchText.Trim, StringComparison.CurrentCultureIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Fills the filter grid of the user list with the users, departments, chat rooms and own groups whose name
    ''' holds the text; with no match the list shows its empty label. An empty text closes the filter grid.
    ''' </summary>
    Public Sub FilterUsersByName(ByVal searchText As String)
        Try
            Dim users As frmUsers = My.Forms.frmUsers
            If _searchEmptyShown Then
                _searchEmptyShown = False
                users.lblNouser.Visible = False
            End If
            If String.IsNullOrEmpty(searchText) Then
                users.HideFilterGrid()
                Exit Sub
            End If
            users.ShowFilterUsers()
            For Each header As String In {ConstGroupChatRooms, ConstGroupGroups}
                users.AddUserGroup(header & "F")
                GroupCollection.GetGroup(header & "F").UsersListCount = 0
            Next
            Dim all As UserInfo() = UserCollection.GetUsers()
            For Each u As UserInfo In all.Where(Function(x) x IsNot Nothing AndAlso MatchesSearch(x.Name, searchText)).OrderBy(Function(x) x.Name)
                If Actions.CheckHideUser(CInt(u.UserId), u.Groupname) Then Continue For
                Dim lu As LUser = UserCollection.GetUser(u.UserId)
                If lu IsNot Nothing Then users.AddFilterUsersToGrid(lu)
            Next
            For Each dept As String In all.Where(Function(x) x IsNot Nothing).Select(Function(x) x.Groupname).Distinct().Where(Function(g) MatchesSearch(g, searchText))
                users.AddFilterDepartmentsToGrid(dept)
            Next
            If OMDB IsNot Nothing Then
                For Each room As OM.OMDB.DTO.ChatRoom In OMDB.GetChatRooms().Where(Function(r) Not (r.IsRemoteServer AndAlso Not r.IsActive) AndAlso MatchesSearch(r.GetRoomName, searchText))
                    Dim members As List(Of OM.OMDB.DTO.ChatRoomUser) = OMDB.GetChatRoomUsers(room.ChatRoomID)
                    Dim own As OM.OMDB.DTO.ChatRoomUser = members.FirstOrDefault(Function(m) m.ServerUserID = _xClient.UserId)
                    users.AddFilterChatRoomsToGrid(room.GetRoomKey, room.GetRoomName, room.ChatRoomID, If(own Is Nothing, String.Empty, own.Role), CStr(members.Count),
                                                   room.ChatRoomNotification.GetValueOrDefault(True), room.LeaveRoom.GetValueOrDefault(False), room.PhotoKey)
                Next
                For Each grp As OM.OMDB.DTO.CustomGroup In OMDB.GetCustomGroups().Where(Function(g) MatchesSearch(g.CustomGroupName, searchText))
                    users.AddFilterCustomGroupsToGrid(CStr(grp.CustomGroupID), grp.CustomGroupName, CStr(OMDB.GetCustomGroupUsers(grp.CustomGroupID).Count))
                Next
            End If
            If users.dgvFilterUsers.Rows.Count = 0 Then
                _searchEmptyShown = True
                users.lblNouser.Text = ChangeLanguageForText("No match found")
                users.lblNouser.Visible = True
                users.lblNouser.BringToFront()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Window"
    ''' <summary>Brings the main window up: shown, restored from minimized and in front.</summary>
    Public Sub ShowMainWindow()
        Try
            If InvokeRequired Then
                BeginInvoke(New MethodInvoker(AddressOf ShowMainWindow))
                Exit Sub
            End If
            If Not Visible Then Show()
            If WindowState = FormWindowState.Minimized Then
                WindowState = If(String.Equals(CStr(lblMax.Tag), "Max"), FormWindowState.Maximized, FormWindowState.Normal)
            End If
            BringToFront()
            Activate()
            WinMod.MakeWindowTop(Handle)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Puts the number of chats with unseen messages in front of the product name in the window (taskbar) title
    ''' and in the tray icon's tip.
    ''' isAsync posts the change to the window's thread instead of waiting for it.
    ''' </summary>
    Public Sub ChangeTitleInTaskBar(ByVal isAsync As Boolean)
        Dim change As New MethodInvoker(Sub()
                                            Try
                                                Dim count As Integer = TitlebarChatCount.GetCount()
                                                Dim title As String = If(count > 0, String.Format("({0}) {1}", count, PRODUCT_NAME), PRODUCT_NAME)
                                                If Not String.Equals(Me.Text, title) Then Me.Text = title
                                                NotifyIcon1.Text = title
                                            Catch ex As Exception
                                                LogData(ex)
                                            End Try
                                        End Sub)
        Try
            If Not IsHandleCreated OrElse Not InvokeRequired Then
                change()
            ElseIf isAsync Then
                BeginInvoke(change)
            Else
                Invoke(change)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Maximize button image: restore while maximized, maximize otherwise (ChangeRestoreImage handler).</summary>
    Private Sub ChangeResizeImage()
        Try
            lblMax.Image = If(WindowState = FormWindowState.Maximized, GetRestoreImg(), GetMaxImg())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>After the window edges were dragged, lays out the user name, personal message and title strip again.</summary>
    Private Sub OnFormResize(ByVal sender As Object, ByVal e As EventArgs)
        AdjustUsernameSize()
    End Sub

    ''' <summary>The caption buttons take the colour of what lies under them: the chat side when it is open, else the header.</summary>
    Private Sub ChangeCloseMinMaxBg()
        Try
            Dim clr As Color = If(stcMain.Panel2Collapsed, LEFT_HEADER_COLOR, RIGHT_BG_COLOR)
            lblMin.BackColor = clr
            lblMax.BackColor = clr
            lblClose.BackColor = clr
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Tools panel"
    ''' <summary>Shows or hides the left panel of plugin icons; the arrow label follows it.</summary>
    Public Sub ShowToolsBox(ByVal show As Boolean)
        Try
            pnlTools.Visible = show
            lblArrow.Tag = If(show, "RightArrow", "LeftArrow")
            ToggleArrowColor(show)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Shows or hides the plugin icons inside the tools panel and the tray's signed-in items (hidden while signed out).</summary>
    Private Sub ShowHideToolsIcons(ByVal show As Boolean)
        Try
            For Each ctrl As Control In pnlTools.Controls
                If TypeOf ctrl Is PluginImage Then ctrl.Visible = show
            Next
            For Each item As ToolStripItem In {mnuStatusT, mnuViewLog, mnuMyProfile, mnuSignout}
                item.Visible = show
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>The arrow label takes the tools panel colour while the panel is open, the header colour otherwise.</summary>
    Private Sub ToggleArrowColor(ByVal isOpen As Boolean)
        Try
            Dim clr As Color = If(isOpen, LEFT_MENU_COLOR, USER_NAME_BG_COLOR)
            lblArrow.BackColor = clr
            lblArrow.OrgBackColor = clr
            lblArrow.OpacityColor = clr
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>A plugin asks (from its tray icon) to be shown: the main window comes up with the plugin's list.</summary>
    Private Sub OpenPluginFromTrayIcon(ByVal invokeKey As String)
        Try
            If String.IsNullOrEmpty(invokeKey) Then Exit Sub
            ShowMainWindow()
            ' The key is a plugin icon name or the listing class name itself.
            Dim listClassName As String = invokeKey
            Dim tool As Control = GetControlFromPluginTools(invokeKey)
            If tool IsNot Nothing AndAlso TypeOf tool.Tag Is PluginInfo Then listClassName = DirectCast(tool.Tag, PluginInfo).ListingClassName
            OpenListForm(listClassName)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Status and personal message"
    ' Tag of the status item chosen last: Lunch and Meeting share their status with Stepped out and Busy.
    Private _statusMenuTag As String

    ''' <summary>Signed in: shows the tools icons and tray items, and ticks the status menu items (main and tray menu) that match the user's status.</summary>
    Private Sub SelectMenuStatus()
        Try
            DeSelectMenuStatus()
            ShowHideToolsIcons(True)
            Dim u As LUser = UserCollection.GetUser(_xClient.UserId)
            If u Is Nothing Then Exit Sub
            Dim items As ToolStripMenuItem() = Nothing
            Select Case u.UserStatus
                Case OM.User.UserStatus.Online, OM.User.UserStatus.Mobile, OM.User.UserStatus.OnlyMobile, OM.User.UserStatus.MobileActive
                    items = {mnuOnline, mnuOnlineT}
                Case OM.User.UserStatus.Away
                    items = {mnuIdle, mnuIdleT}
                Case OM.User.UserStatus.NotHere
                    items = If(_statusMenuTag = "lunch", {mnuLunch, mnuLunchT}, {mnuSteppedOut, mnuSteppedOutT})
                Case OM.User.UserStatus.Busy, OM.User.UserStatus.NonDisturb
                    items = If(_statusMenuTag = "meet", {mnuMeeting, mnuMeetingT}, {mnuBusy, mnuBusyT})
            End Select
            If items IsNot Nothing Then
                For Each item As ToolStripMenuItem In items
                    item.Checked = True
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Unticks every status menu item of the main and the tray menu.</summary>
    Public Sub DeSelectMenuStatus()
        Try
            For Each item As ToolStripMenuItem In {mnuOnline, mnuIdle, mnuSteppedOut, mnuLunch, mnuMeeting, mnuBusy,
                                                   mnuOnlineT, mnuIdleT, mnuSteppedOutT, mnuLunchT, mnuMeetingT, mnuBusyT}
                item.Checked = False
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Ends editing of the personal message: the edit box goes and the label shows again.</summary>
    Private Sub HidePersonalMsg()
        Try
            txtPersonalmsg.Visible = False
            lblPersonalMsgBottom.Visible = False
            lblPersonalmsg.Visible = lblUsername.Visible
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Sets the personal message (sent to the server when it changed) and leaves the edit mode.</summary>
    Public Sub ChangePersonalMessage(ByVal message As String)
        Try
            HidePersonalMsg()
            If message Is Nothing OrElse _xClient Is Nothing Then Exit Sub
            If String.Equals(message, _xClient.PersonalMessage) Then Exit Sub
            SetAndSendPersonalMessage(message)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Chats"
    ''' <summary>True when the send box of the active chat holds text that is not sent yet.</summary>
    Private Function CheckActiveChatHaveTypingMessage() As Boolean
        Try
            If ICHAT_TABS Is Nothing Then Return False
            Dim frm As ChatMaster = GetChatForm(ICHAT_TABS.GetActiveChatKey())
            Return frm IsNot Nothing AndAlso Not frm.txtSend.IsDisposed AndAlso frm.txtSend.Text.Trim.Length > 0
        Catch ex As Exception
            LogData(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' "/remind" chat command. The reminder list is a plugin of its own, so the reminder is kept here until its
    ''' time: "in N mins", or the date/time after "at" or "on" ("at 3 pm", "on 12/24 at 3pm"; an "at" time already
    ''' past is tomorrow's). The chat shows that it is set, and the reminder when it is due.
    ''' </summary>
    Public Sub AddReminderinchat(ByVal username As String, ByVal message As String, ByVal buzzRequest As String, ByVal chatKey As String)
        Try
            Dim whenText As String = message.Substring(buzzRequest.Length).Trim()
            Dim words As String() = whenText.Split(" "c)
            Dim remindAt As Date, minutes As Double
            If words(0).ToLower = "in" AndAlso words.Length > 1 AndAlso Double.TryParse(words(1), minutes) Then
                remindAt = Now.AddMinutes(minutes)
            ElseIf Date.TryParse(whenText.Substring(words(0).Length).Replace(" at ", " "), remindAt) Then
                If words(0).ToLower = "at" AndAlso remindAt < Now Then remindAt = remindAt.AddDays(1)
            Else
                ShowReminderNotification(chatKey, "Invalid Reminder") : Return
            End If
            ShowReminderNotification(chatKey, ChangeLanguageForText("Reminder set for") & " " & ToFullDateTimeFormat(remindAt))
            Dim due As New System.Windows.Forms.Timer With {.Interval = CInt(Math.Max(1, (remindAt - Now).TotalMilliseconds))}
            AddHandler due.Tick, Sub()
                                     due.Dispose()
                                     RemindInChat(username, ChangeLanguageForText("Reminder") & ": " & buzzRequest, chatKey)
                                 End Sub
            due.Start()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>A due reminder is shown in its chat; "me" hears the buzz sound, anyone else ("all", @user) gets it as a buzz through that user's chat or this one.</summary>
    Private Sub RemindInChat(ByVal username As String, ByVal reminder As String, ByVal chatKey As String)
        Try
            ShowReminderNotification(chatKey, reminder)
            Dim chat As ChatMaster = If(ICHAT_TABS.IsChatFormExsits(chatKey), ICHAT_TABS.GetChatForm(chatKey), ICHAT_TABS.GetGroupChatForm(chatKey))
            If username.ToLower = "me" Then
                If chat IsNot Nothing Then chat.PlayBuzzSound()
                Return
            End If
            Dim u As LUser = UserCollection.GetUserByName(username.TrimStart("@"c))
            If u IsNot Nothing Then chat = ICHAT_TABS.OpenChatWindow(u, False)
            If chat Is Nothing Then Return
            Dim buzz As New OM.Packet.protocol.client.Message With {.Type = chat.GetExtendsArg().MessageType, .Body = reminder}
            buzz.SetAttribute("buzz", "1")
            chat.Send(buzz)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Window and tray events"
    ' The window is shown on its screen: its maximum size becomes that screen's working area.
    Private Sub frmMain_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        SetMaxSize()
    End Sub

    Private Sub lblMin_Click(sender As Object, e As EventArgs) Handles lblMin.Click
        WindowState = FormWindowState.Minimized
    End Sub

    ' Maximizes within the working area of the window's screen, or restores; frmMain_Resize keeps lblMax.Tag.
    Private Sub lblMax_Click(sender As Object, e As EventArgs) Handles lblMax.Click
        Try
            If WindowState = FormWindowState.Maximized Then
                WindowState = FormWindowState.Normal
            Else
                SetMaxSize()
                WindowState = FormWindowState.Maximized
            End If
            ChangeResizeImage()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblTopRest_DoubleClick(sender As Object, e As EventArgs) Handles lblTopRest.DoubleClick, lblCmpname.DoubleClick
        lblMax_Click(sender, e)
    End Sub

    ' Closing with the button only hides the window to the tray (FormClosing cancels a user close).
    Private Sub lblClose_Click(sender As Object, e As EventArgs) Handles lblClose.Click
        MAIN_CLOSE = True
        Close()
    End Sub

    ' Hover: the light glyph on the highlight colour (red for close); leave: the theme's own image and colour.
    Private Sub CaptionButton_MouseEnter(sender As Object, e As EventArgs) Handles lblMin.MouseEnter, lblMax.MouseEnter, lblClose.MouseEnter
        Try
            Dim lbl As Label = DirectCast(sender, Label)
            If lbl Is lblClose Then
                lbl.Image = My.Resources.close2
                lbl.BackColor = ALERT_COLOR
            Else
                lbl.Image = If(lbl Is lblMin, My.Resources.min2, If(WindowState = FormWindowState.Maximized, My.Resources.restore2, My.Resources.max2))
                lbl.BackColor = ACTIVE_BG_COLOR
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub CaptionButton_MouseLeave(sender As Object, e As EventArgs) Handles lblMin.MouseLeave, lblMax.MouseLeave, lblClose.MouseLeave
        Try
            lblMin.Image = If(IS_DARK_THEME, My.Resources.min2, My.Resources.min3)
            lblClose.Image = If(IS_DARK_THEME, My.Resources.close2, My.Resources.close3)
            ChangeResizeImage()
            ChangeCloseMinMaxBg()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ' A left click or a double click on the tray icon, or its Open item, brings the window back.
    Private Sub NotifyIcon1_MouseClick(sender As Object, e As EventArgs) Handles NotifyIcon1.MouseClick, NotifyIcon1.MouseDoubleClick, mnuOpen.Click
        Dim me1 As MouseEventArgs = TryCast(e, MouseEventArgs)
        If me1 IsNot Nothing AndAlso me1.Button <> MouseButtons.Left Then Exit Sub
        ShowMainWindow()
    End Sub

    Private Sub stcMain_SplitterMoving(sender As Object, e As SplitterCancelEventArgs) Handles stcMain.SplitterMoving
        _isSplitterMoving = True
    End Sub

    ' Only a drag by the user (SplitterMoving came first) saves the width of the list.
    Private Sub stcMain_SplitterMoved(sender As Object, e As SplitterEventArgs) Handles stcMain.SplitterMoved
        Try
            If Visible AndAlso _isSplitterMoving Then
                SaveSplitterDistance()
                AdjustCompanyNameSize(False)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        _isSplitterMoving = False
    End Sub

    Private Sub lblArrow_Click(sender As Object, e As EventArgs) Handles lblArrow.Click
        ShowToolsBox(Not pnlTools.Visible)
    End Sub

    ' The status strip has a separator line along its top.
    Private Sub pnlStatus_Paint(sender As Object, e As PaintEventArgs) Handles pnlStatus.Paint
        Using pen As New Pen(LINE_SEP_COLOR)
            e.Graphics.DrawLine(pen, 0, 0, pnlStatus.Width, 0)
        End Using
    End Sub
#End Region

#Region "Status and personal message events"
    ' The status label or its arrow opens the status menu above the status strip.
    Private Sub lblStatus_Click(sender As Object, e As EventArgs) Handles lblStatus.Click, lblImgstatus.Click
        Try
            SelectMenuStatus()
            mnuStatus.Show(pnlStatus, New Point(0, 0), ToolStripDropDownDirection.AboveRight)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>Show value that a status menu item's Tag stands for: none is Online, lunch counts as stepped out (xa), a meeting as busy (dnd).</summary>
    Public Shared Function StatusFromMenuTag(ByVal tag As String) As OM.Packet.protocol.client.ShowType
        Select Case If(tag, String.Empty).Trim.ToLowerInvariant
            Case "away" : Return OM.Packet.protocol.client.ShowType.away
            Case "xa", "lunch" : Return OM.Packet.protocol.client.ShowType.xa
            Case "dnd", "meet" : Return OM.Packet.protocol.client.ShowType.dnd
            Case Else : Return OM.Packet.protocol.client.ShowType.Online
        End Select
    End Function

    ' A status item of the status menu or of the tray's My Status menu: the status is sent and shown.
    Private Sub StatusMenuItem_Click(sender As Object, e As EventArgs) Handles mnuOnline.Click, mnuIdle.Click, mnuSteppedOut.Click, mnuLunch.Click, mnuMeeting.Click, mnuBusy.Click,
                                                                         mnuOnlineT.Click, mnuIdleT.Click, mnuSteppedOutT.Click, mnuLunchT.Click, mnuMeetingT.Click, mnuBusyT.Click
        Try
            If _xClient Is Nothing Then Exit Sub
            _statusMenuTag = CStr(DirectCast(sender, ToolStripItem).Tag)
            _xClient.UserStatus = StatusFromMenuTag(_statusMenuTag)
            Dim u As LUser = UserCollection.GetUser(_xClient.UserId)
            If u IsNot Nothing Then
                Dim oldStatus As OM.User.UserStatus = u.UserStatus
                u.Status = _xClient.UserStatus.ToString()
                _xClient.Status = u.Status
                frmUsers.ChangePersonalMessageAndStatus(u, oldStatus)
            End If
            Actions.SendPresence()
            ChangeStatus()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ' A click on the personal message opens it for editing.
    Private Sub lblPersonalmsg_Click(sender As Object, e As EventArgs) Handles lblPersonalmsg.Click
        Try
            If _xClient Is Nothing Then Exit Sub
            txtPersonalmsg.Text = If(CStr(txtPersonalmsg.Tag), _xClient.PersonalMessage)
            lblPersonalmsg.Visible = False
            txtPersonalmsg.Visible = True
            txtPersonalmsg.BringToFront()
            lblPersonalMsgBottom.Visible = True
            txtPersonalmsg.Focus()
            txtPersonalmsg.SelectAll()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ' Hovering the personal message underlines it and shows the whole text as a tip.
    Private Sub lblPersonalmsg_MouseMove(sender As Object, e As MouseEventArgs) Handles lblPersonalmsg.MouseMove
        If Not lblPersonalMsgBottom.Visible Then
            lblPersonalMsgBottom.Visible = True
            ToolTip1.SetToolTip(lblPersonalmsg, lblPersonalmsg.Text.Replace("&&", "&"))
        End If
    End Sub

    Private Sub lblPersonalmsg_MouseLeave(sender As Object, e As EventArgs) Handles lblPersonalmsg.MouseLeave, pnltxtPersonalMsg.MouseLeave
        If Not txtPersonalmsg.Visible Then lblPersonalMsgBottom.Visible = False
    End Sub

    ' Enter sends the typed message, Escape keeps the old one.
    Private Sub txtPersonalmsg_KeyDown(sender As Object, e As KeyEventArgs) Handles txtPersonalmsg.KeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Enter
                    e.SuppressKeyPress = True
                    ChangePersonalMessage(txtPersonalmsg.Text.Trim)
                Case Keys.Escape
                    e.SuppressKeyPress = True
                    txtPersonalmsg.Text = CStr(txtPersonalmsg.Tag)
                    HidePersonalMsg()
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ' Leaving the box ends editing without sending; the box keeps the message last sent.
    Private Sub txtPersonalmsg_LostFocus(sender As Object, e As EventArgs) Handles txtPersonalmsg.LostFocus
        If Not txtPersonalmsg.Visible Then Exit Sub
        txtPersonalmsg.Text = CStr(txtPersonalmsg.Tag)
        HidePersonalMsg()
    End Sub
#End Region

#Region "Search events"
    Private Sub lblSearch_MouseClick(sender As Object, e As MouseEventArgs) Handles lblSearch.MouseClick
        ShowSearch(String.Empty)
    End Sub

    Private Sub lblCloseSearch_Click(sender As Object, e As EventArgs) Handles lblCloseSearch.Click
        HideSearch(True, True)
    End Sub

    Private Sub txtSearch_GotFocus(sender As Object, e As EventArgs) Handles txtSearch.GotFocus
        SetSearchBGColor()
    End Sub

    ' An empty box that loses the focus closes again; a typed search stays open.
    Private Sub txtSearch_LostFocus(sender As Object, e As EventArgs) Handles txtSearch.LostFocus
        SetSearchBGColor()
        If txtSearch.Visible AndAlso txtSearch.Text.Trim.Length = 0 Then HideSearch(False, True)
    End Sub

    Private Sub txtSearch_TextChanged(sender As Object, e As EventArgs) Handles txtSearch.TextChanged
        Try
            If _hidesearch Then Exit Sub
            ChecktextboxRTL(txtSearch)
            If IsUserForm() Then FilterUsersByName(txtSearch.Text.Trim)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ' Escape ends the search; Down or Enter go on into the results.
    Private Sub txtSearch_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSearch.KeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Escape
                    e.SuppressKeyPress = True
                    HideSearch(True, True)
                Case Keys.Down, Keys.Enter
                    Dim users As frmUsers = TryCast(CURRENTMAIN_FORM, frmUsers)
                    If users IsNot Nothing AndAlso users.dgvFilterUsers.Visible AndAlso users.dgvFilterUsers.Rows.Count > 0 Then
                        e.SuppressKeyPress = True
                        users.dgvFilterUsers.Focus()
                    End If
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ' Enter and Escape are keys, not text: no beep and no character.
    Private Sub txtSearch_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtSearch.KeyPress
        If e.KeyChar = ChrW(Keys.Enter) OrElse e.KeyChar = ChrW(Keys.Escape) Then e.Handled = True
    End Sub
#End Region

End Class
