' Drives the user list form's reactions to user actions and status changes. Clicks on grid rows
' are routed by the first cell's Tag string: they open or focus a person, group, custom group,
' chat room or announcement, and they can send a clipboard screenshot to a person. Status and key
' changes rewrite the encoded row strings that JoinValuesOfDataTable builds, and they keep the
' recent list, the filter grid and the tray icon in step. Much of the code shares form-level
' state: SelIndex, the visibility of dgvUsers and dgvFilterUsers, and the RECENT_TAB_SELECTED and
' SHOW_* flags. Toggling between the two grids therefore goes through ShowFilterUsers and
' HideFilterUsers, which both reset SelIndex to -1.
Imports OM.Packet
Imports OM.common
Imports OM
Imports OM.Packet.protocol.client
Imports OM.User
Imports OM.OMDB
Imports System.Runtime.Serialization.Formatters.Binary
Imports OM.File
Imports OM.OMDB.GetAllUsers
Partial Public Class frmUsers
    Inherits System.Windows.Forms.Form

#Region "Variable Declaration"

#End Region


#Region "Ctx_menu"

    ''' <summary>
    ''' Sends the clip board image.
    ''' </summary>
    ''' <param name="dgv">The DGV.</param>
    Public Sub SendClipBoardImage(ByVal dgv As DataGridView)
        Dim ChatWin As frmChat = Nothing
        Try
            Dim msg = New protocol.client.Message()

            ' SelIndex is a row index kept by the form, with -1 meaning no row is remembered. The
            ' user is still read from the grid's current cell, not from SelIndex.
            If SelIndex <> -1 Then
                dgv(0, SelIndex).Selected = True
            End If

            Dim U As LUser
            U = UserCollection.GetUser(CType(dgv(0, dgv.CurrentCell.RowIndex), TextAndImageCell).UserId)

            ' check if user itself clicked
            If (U.JKey.Bare.Equals(ExClient.Client.UserKey)) Then
                Return
            End If
            If (ICHAT_TABS.IsChatFormExsits(U.Key)) Then ChatWin = CType(ICHAT_TABS.GetChatForm(U.Key), frmChat)
            ' When no chat window is open for the user, a new one is opened and then sends the
            ' screenshot. An open window sends it first and is then made the active chat window.
            If ChatWin Is Nothing Then
                ChatWin = CType(ICHAT_TABS.OpenChatWindow(U, Nothing, True, True, False, True, False, False, False), frmChat)
                ChatWin.SendPrintScreen()
            Else
                ChatWin.SendPrintScreen()
                SetActiveChatWindow(U.Key, False)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        Finally
            ' This runs whether or not the send succeeded, so a search that was open while the
            ' filter grid showed is always closed after a screenshot attempt.
            If dgvFilterUsers.Visible = True Then
                frmMain.HideSearch(False, True, False, False)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Shows the properties.
    ''' </summary>
    Public Sub ShowProperties()
        Try
            ' The user is read from the current row of whichever grid GetDataGridVisible returns,
            ' so properties open for the filtered list or for the main list.
            Dim duser As DataGridView = GetDataGridVisible()
            If SelIndex <> -1 Then
                duser(0, SelIndex).Selected = True
            End If

            Dim RUser As LUser
            RUser = UserCollection.GetUser(CType(duser(0, duser.CurrentCell.RowIndex), TextAndImageCell).UserId)
            ' The search is closed before the properties window opens, not after it.
            If dgvFilterUsers.Visible Then
                frmMain.HideSearch(False, True, False, False)
            End If
            OpenUserProperties(RUser)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Show Chat"

    ''' <summary>
    ''' Shows the chat.
    ''' </summary>
    ''' <param name="dgv">The DGV.</param>
    ''' <param name="rowindex">The rowindex.</param>
    Public Sub ShowChat(ByVal dgv As DataGridView, Optional rowindex As Integer = -1)
        ' Ucell_tag starts as an empty string rather than Nothing. An exception thrown before the
        ' tag is read therefore still lets the Finally block restore focus and selection.
        Dim Ucell_tag As String = String.Empty
        Dim dt As TextAndImageCell
        Dim windowform As ChatMaster = Nothing
        Dim RUser As LUser

        Try

            If Not dgv.CurrentCell Is Nothing Then
                ' A rowindex of -1 means "use the grid's current row". Callers can pass an
                ' explicit row instead. Nothing happens when the grid has no current cell.
                If rowindex = (-1) Then rowindex = dgv.CurrentCell.RowIndex
                If (rowindex > -1) Then dgv(0, rowindex).Selected = True
                dt = CType(dgv(0, rowindex), TextAndImageCell)
                If dt Is Nothing Then Return
                ' The Tag string on the first cell sets the row's kind, and the checks below
                ' branch on it. G, O and C rows are not openable and return at once. CU, A, CG and
                ' GC each take their own route, and any other tag is treated as a user row.
                Ucell_tag = CType(dt, DataGridViewCell).Tag
                ' ckey is set to an empty string so the later key lookups and the Finally block
                ' never receive Nothing for a row without a key.
                If dt.ckey Is Nothing Then
                    dt.ckey = String.Empty
                End If

                ' Recentcount marks a row that was counted in the recent tab's unread total. It is
                ' cleared once and the total is recomputed, so opening the same row again does not
                ' recount it.
                If dt.Recentcount Then
                    dt.Recentcount = False
                    SetMessageCountforRecentTab()
                End If

                If (Ucell_tag Is Nothing OrElse Ucell_tag.Equals("G") OrElse Ucell_tag.Equals("O") OrElse Ucell_tag.Equals("C")) Then
                    Return
                End If
                If (Ucell_tag.Equals("CU")) Then
                    ' For CU rows, the chat room is created first. When the recent tab is filtered
                    ' to opened chats and the filter grid shows without this room in it, the room
                    ' is also added to the recent grid. The room's form then gets send focus.
                    CreateChatRoomForm(ExClient.Client, CLng(dt.chatroomid))
                    If (RECENT_TAB_SELECTED AndAlso SHOWONLY_OPENEDCHATS) AndAlso (dgvFilterUsers.Visible AndAlso GetDataGridViewRow(dt.ckey) Is Nothing) Then
                        AddChatRoomToRecentGrid(dt.ckey, False, "", False, True, Nothing, Nothing, Nothing)
                    End If
                    If (ICHAT_TABS.IsGroupChatFormExsits(dt.ckey)) Then
                        windowform = ICHAT_TABS.GetGroupChatForm(dt.ckey)
                    End If
                    If (windowform IsNot Nothing) Then
                        windowform.SetSendFocus(True)
                    End If
                    Return
                End If
                If (Ucell_tag.Equals("A") AndAlso RECENT_TAB_SELECTED) Then
                    ' Announcement keys are split on "/" and only the part before the first slash
                    ' is passed on; for example "abc/def" opens "abc". This only happens on the
                    ' recent tab. On other tabs an A row falls through to the user branch below.
                    OpenAnnouncementInRecentTab(CStr(dt.ckey).Split("/"c)(0))
                Else

                    If Ucell_tag.Equals("CG") Then
                        CustomGroupChat(CInt(dt.CustomGroupId))
                    ElseIf Ucell_tag.Equals("GC") Then
                        ' An existing group chat window is made active and focused. Without one, a
                        ' new group chat is opened only when the recent tab is selected.
                        If (ICHAT_TABS.IsGroupChatFormExsits(CStr(dt.chatroomid))) Then
                            SetActiveChatWindow(CStr(dt.chatroomid), False)
                            windowform = ICHAT_TABS.GetGroupChatForm(CStr(dt.chatroomid))
                        End If
                        If (windowform IsNot Nothing) Then
                            windowform.SetSendFocus(False)

                        Else
                            If (RECENT_TAB_SELECTED) Then
                                OpenGroupChatforRecentTab(True)
                            End If
                        End If
                    Else
                        ' A user row whose UserId matches no known user ends the method quietly.
                        RUser = UserCollection.GetUser(dt.UserId)
                        If (RUser Is Nothing) Then Return
                        windowform = OpenChatWindow(RUser, True, False)
                        ' NewMessage rows load the history covering the unread message's date
                        ' before the active device is requested.
                        If dt.NewMessage Then
                            LoadNewMessageHistory(windowform, RUser, dt.MessageUpdatedDate)
                        End If
                        RequestActiveDevice(RUser)
                    End If
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        Finally
            ' The Finally block runs even after the early Returns above. It skips only G and O
            ' rows, so C and CU rows still get their selection and focus restored.
            If Ucell_tag IsNot Nothing AndAlso Not Ucell_tag.Equals("G") AndAlso Not Ucell_tag.Equals("O") Then
                If dgvFilterUsers.Visible Then
                    frmMain.HideSearch(True, False, False, False)

                    If Not dt Is Nothing Then
                        Dim CKey1 As String = dt.ckey
                        ' A positive UserId identifies a user row, whose bare key is used for
                        ' reselection. Other rows fall back to ckey.
                        If dt.UserId > 0 Then

                            CKey1 = dt.Key.Bare
                        End If
                        ChangeUserSelection(CKey1, False)
                    End If

                    ' Focus goes to the chat window that was opened or found. If none was, it goes
                    ' back to the main user grid.
                    If Not windowform Is Nothing Then
                        windowform.SetSendFocus(True)
                    Else
                        dgvUsers.Focus()
                    End If
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Decides how far back to load chat history so that an unread message is shown even when it is
    ''' older than the range set in CHAT_HISTORY.
    ''' </summary>
    Private Sub LoadNewMessageHistory(ByVal cMaster As ChatMaster, U As LUser, msgDate As Date)
        Try

            Dim difference As Long
            ' Dates with a year of 1900 or earlier are treated as unset. difference then stays 0,
            ' which never exceeds selecteddate, so no history is loaded.
            If msgDate.Year > 1900 Then
                ' difference counts calendar days inclusively. A message from today gives 0 + 1 =
                ' 1, and one from yesterday gives 1 + 1 = 2.
                difference = DateAndTime.DateDiff(DateInterval.Day, msgDate.Date, DateAndTime.Now.Date, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1
            End If
            Dim selecteddate As Integer = 0

            ' The setting is compared case-insensitively and mapped onto the same 1 to 4 scale as
            ' difference. An unrecognised setting leaves selecteddate at 0.
            Select Case CHAT_HISTORY.ToLower()
                Case "Today".ToLower()
                    selecteddate = 1
                Case "From Yesterday".ToLower()
                    selecteddate = 2
                Case "Last 3 Days".ToLower()
                    selecteddate = 3
                Case "Last 7 Days".ToLower()
                    selecteddate = 4
            End Select
            ' History is only loaded when the message is older than the configured range. For
            ' example, with "Today" (1) and a message from yesterday (2), 2 > 1 loads ChatLog
            ' range 2. A difference above 4 matches no Case, so nothing is loaded. Case <= 1 can
            ' only be reached when selecteddate is 0.
            If difference > selecteddate Then
                Select Case difference
                    Case Is <= 1
                        cMaster.ChatLog(U.Key, 1, True)
                    Case Is <= 2
                        cMaster.ChatLog(U.Key, 2, True)
                    Case Is <= 3
                        cMaster.ChatLog(U.Key, 3, True)
                    Case Is <= 4
                        cMaster.ChatLog(U.Key, 4, True)
                End Select
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Shows the chatonsingleclick.
    ''' </summary>
    ''' <param name="dgv">The DGV.</param>
    ''' <param name="rowindexx">The rowindexx.</param>
    Public Sub ShowChatonSingleclick(ByVal dgv As DataGridView, ByVal rowindexx As Integer)
        ' Single-click counterpart of ShowChat for an explicit row. It shares the tag routing but
        ' differs in several branches.
        Dim Ucell_tag As String = String.Empty
        Dim dt As TextAndImageCell
        Dim rUser As LUser
        Dim mWindow As ChatMaster = Nothing
        Dim mGroup As ChatMaster = Nothing
        Try
            ' Unlike ShowChat, no row is selected first, and the row index is used as given
            ' without checking the current cell.
            dt = CType(dgv(0, rowindexx), TextAndImageCell)
            If dt Is Nothing Then Return

            ' As in ShowChat, a null tag returns before the Equals calls.
            Ucell_tag = CType(dt, DataGridViewCell).Tag

            If (dt.Recentcount) Then
                dt.Recentcount = False
                SetMessageCountforRecentTab()
            End If

            If Ucell_tag Is Nothing OrElse Ucell_tag.Equals("G") OrElse Ucell_tag.Equals("O") OrElse Ucell_tag.Equals("C") Then
                Return
            End If
            ' CU rows only create the chat room form here. There is no recent-grid insert and no
            ' focus step.
            If Ucell_tag.Equals("CU") Then
                CreateChatRoomForm(ExClient.Client, CLng(dt.chatroomid))
                Return
            End If
            ' A and GC rows do not return after their branch. They continue to the user lookup
            ' below, which returns when no user has the cell's UserId.
            If (Ucell_tag.Equals("A")) Then
                If (RECENT_TAB_SELECTED) Then
                    OpenAnnouncementInRecentTab(CStr(dt.ckey).Split("/"c)(0))
                End If
            End If
            If Ucell_tag.Equals("GC") Then
                ' The group window is activated before the existence check. When no window exists,
                ' a new one is opened from the clicked row, and only on the recent tab.
                SetActiveChatWindow(CStr(dt.chatroomid), False)
                If (ICHAT_TABS.IsGroupChatFormExsits(CStr(dt.chatroomid))) Then
                    mGroup = ICHAT_TABS.GetGroupChatForm(CStr(dt.chatroomid))
                End If

                If (mGroup IsNot Nothing) Then
                    mGroup.SetSendFocus(False)

                Else
                    If (RECENT_TAB_SELECTED) Then
                        OpenGroupChatforRecentTabonSingleClick(rowindexx)
                    End If
                End If

            End If
            rUser = UserCollection.GetUser(dt.UserId)
            If rUser Is Nothing Then
                Return
            End If

            ' A new chat window is opened without taking send focus. An existing one is activated
            ' and given send focus instead.
            If (Not ICHAT_TABS.IsChatFormExsits(rUser.Key)) Then
                ICHAT_TABS.OpenChatWindow(rUser, Nothing, True, True, False, True, False, False, False)
            Else
                SetActiveChatWindow(rUser.Key, False)
                mWindow = ICHAT_TABS.GetChatForm(rUser.Key)
                If mWindow IsNot Nothing Then
                    mWindow.SetSendFocus(False)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        Finally
            ' As in ShowChat, this runs after early Returns too. Here the search is closed with
            ' different HideSearch arguments, and focus is not moved afterwards.
            If Ucell_tag IsNot Nothing AndAlso Not Ucell_tag.Equals("G") AndAlso Not Ucell_tag.Equals("O") Then
                If dgvFilterUsers.Visible Then
                    frmMain.HideSearch(False, True, False, False)
                    If Not dt Is Nothing Then
                        Dim CKey1 As String = dt.ckey
                        If dt.UserId > 0 Then
                            CKey1 = dt.Key.Bare
                        End If
                        ChangeUserSelection(CKey1, False)
                    End If
                End If
            End If

        End Try
    End Sub

#End Region

#Region "Show AllUser Tab"
    Public Sub ShowAllUserTab()
        Try
            ' The All Users tab label follows the DISPLAY_ALL_USERS_TAB setting.
            lblAllUser.Visible = DISPLAY_ALL_USERS_TAB
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "ChangeUserKey"

    ''' <summary>
    ''' 1. 'Does the actions to be done on change of user key.
    ''' 2. Used for Pending Reassignment Chats in Recent List'
    ''' Shows the actions ChangeUserKey.
    ''' </summary>
    ''' <param name="rUser">The ruser.</param>
    ''' <param name="newKey">The new key.</param>
    Public Sub ChangeUserKey(ByVal rUser As LUser, ByVal newKey As String)
        Try

            'Change in user tab
            Dim fromrecent As Boolean = False
            ' The recent list is updated only when the recent tab is both selected and enabled.
            ' The same flag is stored in the encoded row string.
            If (RECENT_TAB_SELECTED = True AndAlso SHOW_RECENT_USERS = True) Then
                fromrecent = True
            End If
            ' The user is encoded as an online row ("U") unless they are Offline, or
            ' Offline_Mobile while mobile users are not shown as online. In those cases the row
            ' type becomes "OU". In both cases the row is stored under the new key.
            If Not rUser.UserStatus = UserStatus.Offline AndAlso Not (rUser.UserStatus = UserStatus.Offline_Mobile AndAlso Not DISPLAY_MOBILE_STATUS_ONLINE) Then
                ChangeUserKeyTable(rUser.Key, JoinValuesOfDataTable(rUser.Name, "U", ToFullString(rUser.UserStatus), newKey, rUser.Groupname, "", "", False, fromrecent))
            Else
                ChangeUserKeyTable(rUser.Key, JoinValuesOfDataTable(rUser.Name, "OU", ToFullString(rUser.UserStatus), newKey, rUser.Groupname, "", "", False, fromrecent))
            End If
            If fromrecent Then
                RecentCollection.ChangeKey(rUser.Key, newKey)
            End If
            If dgvFilterUsers.Visible Then
                ' The filter grid row is found by the first row whose first cell value equals the
                ' user's name. Its status and display string are rewritten so the string carries
                ' newKey instead of the old key.
                Dim row1 As DataGridViewRow = dgvFilterUsers.Rows.Cast(Of DataGridViewRow)().Where(Function(r1) r1.Cells(0).Value = rUser.Name).FirstOrDefault()
                If Not row1 Is Nothing Then
                    CType(row1.Cells(0), TextAndImageCell).status = rUser.UserStatus
                    ' PersonalMessage is normalised to an empty string so the concatenated display
                    ' string keeps all its separator positions.
                    If String.IsNullOrEmpty(rUser.PersonalMessage) Then rUser.PersonalMessage = ""
                    row1.Cells(0).Value = rUser.Name + TEXT_SEPARATOR + rUser.UserStatus.ToString() & TEXT_SEPARATOR & rUser.PersonalMessage & TEXT_SEPARATOR & newKey & TEXT_SEPARATOR
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Changes the s tatus for favorite user.
    ''' </summary>
    ''' <param name="prevStatus">The prev status.</param>
    ''' <param name="ruser">The ruser.</param>
    Public Sub ChangeStatusForFavoriteUser(ByVal ruser As LUser, Optional prevStatus As OM.User.UserStatus = CType(-1, OM.User.UserStatus))
        Try
            If ruser Is Nothing Then Return
            ' When prevStatus is omitted it is the enum value -1, so the alert fires whenever the
            ' current status is not -1.
            If prevStatus <> ruser.UserStatus Then
                AlertOnStatusChange(ruser)
            End If
            ' On the recent tab, only the status alert runs. Cell, filter row and tray icon
            ' updates are skipped.
            If RECENT_TAB_SELECTED Then
                Return
            End If
            UpdateCellValue(ruser.Key)
            If dgvFilterUsers.Visible Then
                Dim row1 As DataGridViewRow = dgvFilterUsers.Rows.Cast(Of DataGridViewRow)().Where(Function(r1) r1.Cells(0).Value = ruser.Name).FirstOrDefault()
                If Not row1 Is Nothing Then
                    CType(row1.Cells(0), TextAndImageCell).status = ruser.UserStatus
                    If String.IsNullOrEmpty(ruser.PersonalMessage) Then ruser.PersonalMessage = ""
                    row1.Cells(0).Value = ruser.Name + TEXT_SEPARATOR + ruser.UserStatus.ToString() & TEXT_SEPARATOR & ruser.PersonalMessage & TEXT_SEPARATOR & ruser.Key & TEXT_SEPARATOR
                End If
            End If

            ' The tray icon changes only for the signed-in user's own entry. Idle takes priority
            ' over unread mail, which in turn takes priority over the default icon.
            If Not UserServices.GetCurrentUser() Is Nothing AndAlso ruser.UserId = Modcommon.UserID(UserServices.GetCurrentUser().Key) Then
                If (ruser.UserStatus = UserStatus.Idle) Then
                    frmMain.NotifyIcon1.Icon = My.Resources.om_idle
                ElseIf UNREAD_MAIL > 0 Then
                    frmMain.NotifyIcon1.Icon = My.Resources.om_mail
                Else
                    frmMain.NotifyIcon1.Icon = My.Resources.om_icon1
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Group Row Data"

    ''' <summary>
    ''' Joins the values of data table.
    ''' </summary>
    ''' <param name="name">The name.</param>
    ''' <param name="celltype">The celltype.</param>
    ''' <param name="userstatus1">The userstatus.</param>
    ''' <param name="userkey">The userkey.</param>
    ''' <param name="groupname">The groupname.</param>
    ''' <param name="customgroupid">The customgroupid.</param>
    ''' <param name="customgroupname">The customgroupname.</param>
    ''' <param name="isdefaultgroup">The isdefaultgroup.</param>
    ''' <param name="isfromrecenttab">The is from recent tab.</param>
    ''' <returns>The string.</returns>
    Public Function JoinValuesOfDataTable(ByVal name As String, ByVal celltype As String, ByVal userstatus1 As String, Optional ByVal userkey As String = "", Optional ByVal groupname As String = "", Optional customgroupid As String = "", Optional customgroupname As String = "", Optional isdefaultgroup As Boolean = False, Optional isfromrecenttab As Boolean = False) As String
        Dim join As String = ""
        Try
            ' The nine fields always come out in a fixed order: name, cell type, status, key,
            ' group name, custom group id, custom group name, default flag and recent flag. Each
            ' pair is separated by TXTSEPARATOR, and the booleans are rendered as "True" or
            ' "False". For example, empty optional values still leave their separators, so field
            ' positions stay stable for any reader that splits on TXTSEPARATOR.
            join = name & TXTSEPARATOR & celltype & TXTSEPARATOR & userstatus1 & TXTSEPARATOR & userkey & TXTSEPARATOR & groupname + TXTSEPARATOR & customgroupid & TXTSEPARATOR & customgroupname & TXTSEPARATOR & isdefaultgroup & TXTSEPARATOR & isfromrecenttab
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        Return join
    End Function

    ''' <summary>
    ''' Changes the personal message and status.
    ''' </summary>
    ''' <param name="prevStatus">The prev status.</param>
    ''' <param name="ruser">The ruser.</param>
    Public Sub ChangePersonalMessageAndStatus(ByVal ruser As LUser, Optional prevStatus As OM.User.UserStatus = CType(-1, OM.User.UserStatus))
        Try
            If ruser Is Nothing Then Return

            If prevStatus <> ruser.UserStatus Then
                AlertOnStatusChange(ruser)
            End If
            If dgvUsers.Visible Then
                If RECENT_TAB_SELECTED Then
                    ' On the recent tab, the cached photo is rebuilt only when the user goes
                    ' offline or comes back from Offline. It is cropped to a 21-pixel circle so
                    ' the recent row matches the new status.
                    If ruser.UserStatus = UserStatus.Offline OrElse (ruser.UserStatus = UserStatus.Offline_Mobile AndAlso Not DISPLAY_MOBILE_STATUS_ONLINE) OrElse prevStatus = UserStatus.Offline Then
                        Dim recent1 = RecentCollection.GetRecent(ruser.Key)
                        If Not recent1 Is Nothing Then

                            recent1.cellImg = CropToCircle(GetUserPhoto(CInt(ruser.UserId), ruser.UserStatus, True, False, True), 21)
                        End If

                    End If
                End If
                ' The main grid cell is refreshed whenever the main grid is visible, on any tab.
                UpdateCellValue(ruser.Key)
            End If

            ' The recent tab stops here, so the filter row and tray icon are not touched. This
            ' matches ChangeStatusForFavoriteUser.
            If RECENT_TAB_SELECTED Then
                Return
            End If
            If dgvFilterUsers.Visible Then
                Dim row1 As DataGridViewRow = dgvFilterUsers.Rows.Cast(Of DataGridViewRow)().Where(Function(r1) r1.Cells(0).Value = ruser.Name).FirstOrDefault()
                If Not row1 Is Nothing Then
                    CType(row1.Cells(0), TextAndImageCell).status = ruser.UserStatus
                    If String.IsNullOrEmpty(ruser.PersonalMessage) Then ruser.PersonalMessage = ""
                    row1.Cells(0).Value = ruser.Name + TEXT_SEPARATOR + ruser.UserStatus.ToString() & TEXT_SEPARATOR & ruser.PersonalMessage & TEXT_SEPARATOR & ruser.Key & TEXT_SEPARATOR
                End If

            End If

            If Not UserServices.GetCurrentUser() Is Nothing AndAlso ruser.UserId = Modcommon.UserID(UserServices.GetCurrentUser().Key) Then
                If (ruser.UserStatus = UserStatus.Idle) Then
                    frmMain.NotifyIcon1.Icon = My.Resources.om_idle
                ElseIf UNREAD_MAIL > 0 Then
                    frmMain.NotifyIcon1.Icon = My.Resources.om_mail
                Else
                    frmMain.NotifyIcon1.Icon = My.Resources.om_icon1
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Hide SearchGrid"

    ''' <summary>
    ''' Hides the filter grid.
    ''' </summary>
    Public Sub HideFilterGrid()
        Try

            ' Returns at once when the filter grid is already hidden, so repeated calls do not
            ' re-show the favourites panel.
            If Not dgvFilterUsers.Visible Then Return
            ' The favourites and recent tab strip comes back only when at least one of those lists
            ' is enabled.
            If SHOW_FAVOURITE_USERS OrElse SHOW_RECENT_USERS Then
                PnlFavouriteTab.Visible = True
            End If
            dgvUsers.Visible = True
            dgvFilterUsers.Visible = False
            CheckMouseInsideGrid()
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

#End Region

#Region "Hide Filter Users"

    ''' <summary>
    ''' Hides the filter users.
    ''' </summary>
    Public Sub HideFilterUsers()
        Try
            HideFilterGrid()
            ' The search box is collapsed and focus returned to the user grid only when the search
            ' text box does not have focus. This avoids pulling focus away while the user is still
            ' typing.
            If (frmMain.txtSearch.Focused = False) Then
                frmMain.HideSearch(False, True, False, False)
                dgvUsers.Focus()
            End If
            ' A stale SelIndex past the row count is discarded. The bounds check that follows also
            ' guards the equal-to-count case before the mrow highlight flag is cleared on that
            ' row.
            If SelIndex > dgvUsers.Rows.Count Then SelIndex = -1
            If (SelIndex <> -1 AndAlso dgvUsers.Rows.Count > 0 AndAlso SelIndex < dgvUsers.Rows.Count) Then
                CType(dgvUsers(0, SelIndex), TextAndImageCell).mrow = False
            End If
            SelIndex = (-1)
            dgvUsers.BringToFront()
            dgvUsers.Invalidate()
            lblHideScrollbar.BringToFront()
            CheckMouseInsideGrid()

            ' The empty-state label is shown for an empty favourites view, or for the recent tab
            ' when the recent collection is empty. It is made visible before SetNoUserText, which
            ' needs that visibility to decide whether to show the create group label.
            If (SHOW_FAVOURITE_USERS AndAlso Not ALL_USERS_TAB_SELECTED AndAlso Not RECENT_TAB_SELECTED AndAlso (dgvUsers.Rows.Count = 0)) Then
                lblNouser.Visible = True
                SetNoUserText()
            ElseIf RECENT_TAB_SELECTED Then
                If RecentCollection.GetRecentCount() = 0 Then
                    lblNouser.Visible = True
                    SetNoUserText()
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the no user text.
    ''' </summary>
    Private Sub SetNoUserText()
        Try
            ' The create group label is hidden first and shown again only in favourites mode while
            ' the empty-state label is visible. Callers must set lblNouser.Visible before calling.
            lblCreateGroup.Visible = False

            lblNouser.BringToFront()
            If (SHOW_FAVOURITE_USERS AndAlso Not ALL_USERS_TAB_SELECTED AndAlso Not RECENT_TAB_SELECTED) Then
                lblNouser.Text = ChangeLanguageForText("My Groups, where you can list users under Favorite or your own group.")
                If lblNouser.Visible = True Then
                    lblCreateGroup.Visible = True
                    lblCreateGroup.BringToFront()
                    AssignCreateGroupLocation()
                End If
            ElseIf RECENT_TAB_SELECTED Then
                lblNouser.Text = ChangeLanguageForText("No Recent")
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hides the no user control.
    ''' </summary>
    Private Sub HideNoUserControl()
        Try
            lblNouser.Visible = False
            lblCreateGroup.Visible = False
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Focus User Grid"

    ''' <summary>
    ''' Focuses the user grid.
    ''' </summary>
    Public Sub FocusUserGrid(Optional ByVal uname As String = "")
        Try
            ' Focus is only moved while the main window is active and the grid still exists.
            If Not IsActiveMainWindow() Then Return
            If dgvUsers.IsDisposed Then Return

            If (dgvUsers.Visible) Then
                ' Focus errors on the main grid are swallowed without logging. The filter grid
                ' branch lets errors reach the outer handler, which logs them.
                Try
                    dgvUsers.Focus()
                Catch ex As Exception
                End Try
            ElseIf (dgvFilterUsers.Visible) Then
                dgvFilterUsers.Focus()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "UserGroup Level"

    ''' <summary>
    ''' Sorts the users list.
    ''' </summary>
    Private Sub SortUsersList()
        Try
            ' Favourites mode outside the All Users tab keeps its own list, so no rebuild is done.
            If (SHOW_FAVOURITE_USERS AndAlso Not ALL_USERS_TAB_SELECTED) Then
                Return
            End If
            ToggleUserToolTip() '' quick fix
            Cleargridcolumn()
            ClearUsers()
            ' A grid without columns is initialised again and the signed-in user reloaded when the
            ' client is authenticated. This happens after the rows are cleared.
            If (dgvUsers.ColumnCount = 0) Then
                InitializeUserGrid(True)
                If ExClient.Client.Authenticated Then LoadCurrentUser()
            End If
            ' The Online Users count is reset before every user is added again. The count is then
            ' rebuilt by the re-adds instead of growing on each sort.
            GroupCollection.GetGroup("Online Users").UsersCount = 0
            Dim olist = UserCollection.GetUsers().ToList()
            If olist Is Nothing OrElse olist.Count = 0 Then
                Return
            End If
            For Each U As OM.User.User In olist
                AddUsersToGrid(U, True, True)
            Next
            ' Chat rooms are appended after all users, so they come after user rows in the rebuilt
            ' grid.
            AddChatRooms()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Select Item"


#End Region

#Region "Open Filter Users"

    ''' <summary>
    ''' Shows the filter users.
    ''' </summary>
    Public Sub ShowFilterUsers()
        Try
            ' The filter grid is cleared before it is shown, so no rows from an earlier search
            ' remain.
            dgvFilterUsers.Rows.Clear()
            dgvUsers.Visible = False
            PnlFavouriteTab.Visible = False

            ' An out-of-range or empty-grid SelIndex is reset before it is used as an index. The
            ' highlight flag is then cleared on the remembered row, and the index is reset to -1.
            If SelIndex >= dgvUsers.Rows.Count OrElse dgvUsers.Rows.Count = 0 Then
                SelIndex = -1
            End If
            Try
                If SelIndex <> -1 Then
                    CType(dgvUsers(0, SelIndex), TextAndImageCell).mrow = False
                End If
            Catch ex As Exception
                Func.LogData(ex)
            End Try

            SelIndex = (-1)

            dgvFilterUsers.Visible = True
            dgvFilterUsers.BringToFront()
            lblHideScrollbar.BringToFront()
            CheckMouseInsideGrid()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "MailKey Trim"
    ''' <summary>
    ''' Returns the group label for the selected row of whichever grid is visible. A custom group
    ''' row gives its trimmed cell text, and any other row gives the group name with its user count
    ''' in brackets.
    ''' </summary>
    Private Function GetSelectedGroupMailKey() As String

        Dim GroupMailKey As String
        Try
            If dgvFilterUsers.Visible Then
                If SelIndex <> -1 Then
                    dgvFilterUsers(0, SelIndex).Selected = True
                End If
                GroupMailKey = CType(dgvFilterUsers.Item(0, dgvFilterUsers.CurrentRow.Index), TextAndImageCell).GroupName

                If Not CType(dgvFilterUsers.Item(0, dgvFilterUsers.CurrentRow.Index), TextAndImageCell).CustomGroupId.Equals("") Then
                    GroupMailKey = dgvFilterUsers.Item(0, dgvFilterUsers.CurrentRow.Index).Value.trim
                    Return GroupMailKey
                Else

                    ' The Online Users count is first copied from its list count. For example,
                    ' with 7 listed users the result is "Online Users (7)".
                    If GroupMailKey.Equals("Online Users") Then
                        GroupCollection.GetGroup("Online Users").UsersCount = GroupCollection.GetGroup("Online Users").UsersListCount
                    End If
                    GroupMailKey = GroupMailKey & " (" + CStr(GroupCollection.GetGroup(GroupMailKey).UsersCount) + ")"
                    Return GroupMailKey

                End If

            Else
                If SelIndex <> -1 Then
                    dgvUsers(0, SelIndex).Selected = True
                End If
                ' Same steps as the filter branch, applied to the main user grid.
                GroupMailKey = CType(dgvUsers.Item(0, dgvUsers.CurrentRow.Index), TextAndImageCell).GroupName

                If Not CType(dgvUsers.Item(0, dgvUsers.CurrentRow.Index), TextAndImageCell).CustomGroupId.Equals("") Then
                    GroupMailKey = dgvUsers.Item(0, dgvUsers.CurrentRow.Index).Value.trim
                    Return GroupMailKey
                Else
                    If GroupMailKey.Equals("Online Users") Then
                        GroupCollection.GetGroup("Online Users").UsersCount = GroupCollection.GetGroup("Online Users").UsersListCount
                    End If
                    GroupMailKey = GroupMailKey & " (" + CStr(GroupCollection.GetGroup(GroupMailKey).UsersCount) + ")"
                    Return GroupMailKey

                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function
#End Region


End Class
