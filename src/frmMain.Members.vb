' Members of the main window that its own files and the other forms call: search box, tool panel, caption
' buttons, status menus, personal message, taskbar title and window showing.

Partial Public Class frmMain

    ''' <summary>Forms that LoadForms shows; the values are the FrmType numbers it switches on.</summary>
    Private Enum DisplayLoads
        Login = FrmType.Login
        Users = FrmType.Users
    End Enum

#Region "Search"
    ''' <summary>Opens the search box with the given text and, on the user list, filters the users by it.</summary>
    Public Sub ShowSearch(ByVal searchText As String)
        Try
            _hidesearch = False
            lblSearch.Visible = False
            txtSearch.Visible = True
            lblCloseSearch.Visible = True
            txtSearch.Text = If(searchText, String.Empty)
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

    ''' <summary>Fills the filter grid of the user list with the users whose name starts with the text (case ignored).</summary>
    Public Sub FilterUsersByName(ByVal searchText As String)
        Try
            Dim users As frmUsers = My.Forms.frmUsers
            If String.IsNullOrEmpty(searchText) Then
                users.HideFilterGrid()
                Exit Sub
            End If
            users.ShowFilterUsers()
            Dim found = From u In UserCollection.GetUsers()
                        Where u IsNot Nothing AndAlso u.Name IsNot Nothing AndAlso u.Name.StartsWith(searchText, StringComparison.CurrentCultureIgnoreCase)
                        Order By u.Name
                        Select u
            For Each u As UserInfo In found
                If Actions.CheckHideUser(CInt(u.UserId), u.Groupname) Then Continue For
                Dim lu As LUser = UserCollection.GetUser(u.UserId)
                If lu IsNot Nothing Then users.AddFilterUsersToGrid(lu)
            Next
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
    ''' Puts the number of chats with unseen messages in front of the product name in the window (taskbar) title.
    ''' isAsync posts the change to the window's thread instead of waiting for it.
    ''' </summary>
    Public Sub ChangeTitleInTaskBar(ByVal isAsync As Boolean)
        Dim change As New MethodInvoker(Sub()
                                            Try
                                                Dim count As Integer = TitlebarChatCount.GetCount()
                                                Dim title As String = If(count > 0, String.Format("({0}) {1}", count, PRODUCT_NAME), PRODUCT_NAME)
                                                If Not String.Equals(Me.Text, title) Then Me.Text = title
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

    ''' <summary>Shows or hides the plugin icons inside the tools panel (hidden while signed out).</summary>
    Private Sub ShowHideToolsIcons(ByVal show As Boolean)
        Try
            For Each ctrl As Control In pnlTools.Controls
                If TypeOf ctrl Is PluginImage Then ctrl.Visible = show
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
    ''' <summary>Ticks the status menu items (main and tray menu) that match the signed-in user's status.</summary>
    Private Sub SelectMenuStatus()
        Try
            DeSelectMenuStatus()
            Dim u As LUser = UserCollection.GetUser(_xClient.UserId)
            If u Is Nothing Then Exit Sub
            Select Case u.UserStatus
                Case OM.User.UserStatus.Online, OM.User.UserStatus.Mobile, OM.User.UserStatus.OnlyMobile, OM.User.UserStatus.MobileActive
                    mnuOnline.Checked = True
                    mnuOnlineT.Checked = True
                Case OM.User.UserStatus.Away
                    mnuIdle.Checked = True
                    mnuIdleT.Checked = True
                Case OM.User.UserStatus.NotHere
                    mnuSteppedOut.Checked = True
                    mnuSteppedOutT.Checked = True
                Case OM.User.UserStatus.Busy, OM.User.UserStatus.NonDisturb
                    mnuBusy.Checked = True
                    mnuBusyT.Checked = True
            End Select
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

    ''' <summary>"/remind" chat command: sets a reminder for the user at the time given in the text.</summary>
    Public Sub AddReminderinchat(ByVal username As String, ByVal message As String, ByVal buzzRequest As String, ByVal chatKey As String)
        Throw New NotImplementedException("Reminders from the chat command are not available yet.")
    End Sub
#End Region

End Class
