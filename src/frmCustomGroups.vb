' Runs one dialog in three modes chosen by the constructor flags: custom group editing, chat room
' creation or editing, and, when both flags are False, picking users for an open group chat. Two
' grids hold the available and the selected users, and the move, sort, search and paint routines
' all work on the first column's GroupsTextAndImageCell, whose Tag, UserId, role and RemoveGCUser
' values carry each row's state. Saving a custom group packs the selected rows into a pipe list
' and sends it to the server, and the work finishes in AddCustomGroupResponseFromServer. Saving a
' chat room sends a join presence, then a room configuration form. Only when that form gets a
' result reply is the room written to the local database, the settings list and the user grid
' before the form closes. In group chat mode the Ok label invites newly selected users and removes
' the ones collected in usersList.
Imports System.Text
Imports OM
Imports OM.Common
Imports OM.User
Imports OM.Packet
Imports OM.Client
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.x
Imports System.IO

''' <summary>
''' Inherits CustomGroupMaster, and its OnEditCusGroup event is handled further down by forwarding
''' it to EditCusGroup.
''' </summary>
Public Class frmCustomGroups
    Inherits CustomGroupMaster

    ''' <summary>
    ''' Copied onto RemoveGCUser for rows that are already in the group chat when the form loads. In
    ''' group chat mode only rows with that flag can be moved back out, and only they are drawn in
    ''' normal colour.
    ''' </summary>
    Private _removeuser As Boolean
    ''' <summary>
    ''' Filled in Load from UserServices. LoadCurrentUserName, AddChatRoomToDB and
    ''' SubmitChatRoomForm read it, so they depend on Load having run first.
    ''' </summary>
    Private _currentUser As UserInfo
    ''' <summary>
    ''' The settings-screen list item being edited, for either a chat room or a custom group. A
    ''' fresh item replaces it after a successful save, and GroupsExists uses it so a group does not
    ''' clash with its own name.
    ''' </summary>
    Private _lvwEdit As ListViewItem
    ''' <summary>
    ''' Set to True only while a validation message box is open, and reset to False right after the
    ''' box closes.
    ''' </summary>
    Private _close As Boolean
    ''' <summary>
    ''' Together with _chattroom this picks the mode. When both are False the form is the group chat
    ''' user picker.
    ''' </summary>
    Private _cgroups As Boolean = False ' means custom groups
    Private _chattroom As Boolean = False
    Private _mnuchatroom As Boolean = False
    ''' <summary>
    ''' Key of the group chat tab. In group chat mode ICHAT_TABS uses it to look up that chat's form
    ''' and arguments.
    ''' </summary>
    Private _chattkey As String
    ''' <summary>
    ''' A non-blank value makes Load open the room given by _chatroomid for editing. It also makes
    ''' SaveChatRoom pass that id to the existence check.
    ''' </summary>
    Private _editroomname As String = String.Empty
    ''' <summary>
    ''' Zero for a new room. AddChatRoomToDB overwrites it with the id returned by AddChatRoom, and
    ''' CreateRoom, SubmitChatRoomForm and SubmitChatRoomFormResult branch on whether it is above
    ''' zero.
    ''' </summary>
    Private _chatroomid As Integer = 0
    ''' <summary>
    ''' Local custom group id. A value above zero makes SaveGroup edit that group; otherwise
    ''' SaveGroup adds a new one.
    ''' </summary>
    Private _editID As Long
    ''' <summary>
    ''' Bare room address. It comes from the database when editing, or from CreateRoom for a new
    ''' room, and it keys the configuration IQ, the photo updates and the grid updates.
    ''' </summary>
    Private _roomKey As String
    ''' <summary>
    ''' The room name as it was before editing. It is passed to frmUsers.EditChatRoomsInGrid along
    ''' with the new name.
    ''' </summary>
    Private _oldchatroom As String
    ''' <summary>
    ''' Sent as the notify attribute of the configuration IQ. EditChatRoom loads it from the stored
    ''' room and falls back to True when the stored value is null.
    ''' </summary>
    Private _isNotificationEnabled As Boolean? = True
    ''' <summary>
    ''' When False, group chat mode leaves offline users out of the available list. Mobile users are
    ''' left out too, unless mobile counts as online.
    ''' </summary>
    Private _addofflineuseringc As Boolean = False
    ''' <summary>
    ''' Used in group chat mode only. It holds the names of users moved from the selected grid back
    ''' to available, each stored with its own name as key so Contains can test membership. The Ok
    ''' label removes each of these users from the chat.
    ''' </summary>
    Dim usersList As Collection

    ''' <summary>
    ''' Has the same signature as SubmitChatRoomFormResult, so a reply that arrives off the UI
    ''' thread can be re-posted to it with BeginInvoke.
    ''' </summary>
    Public Delegate Sub DelegateSubmitChatRoomForm(ByVal sender As Object, ByVal pres As IQ, ByVal data As Object)

    ''' <summary>
    ''' Comparer passed to DataGridView.Sort that compares rows by their first cell. Rows with equal
    ''' tags are ordered by lowercase text. When the tags differ, a G-tagged first argument sorts
    ''' before the other row and a U-tagged first argument sorts after it.
    ''' </summary>
    Public Class ListViewSorter
        Implements IComparer

        Private sortt As Boolean
        Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
            Try

                Dim xListViewItem As DataGridViewRow = DirectCast(x, DataGridViewRow)
                Dim yListViewItem As DataGridViewRow = DirectCast(y, DataGridViewRow)
                ' A missing Tag is treated as an empty string, so the Equals calls below do not
                ' fail on Nothing.
                Dim xListViewSubItemTag As String = DirectCast(xListViewItem.Cells(0), GroupsTextAndImageCell).Tag
                Dim yListViewSubItemTag As String = DirectCast(yListViewItem.Cells(0), GroupsTextAndImageCell).Tag
                If xListViewSubItemTag Is Nothing Then
                    xListViewSubItemTag = String.Empty
                End If
                If yListViewSubItemTag Is Nothing Then
                    yListViewSubItemTag = String.Empty
                End If
                ' Both texts are lowercased so the ordering ignores case. For example, alice and
                ' Bob compare as alice and bob, which puts alice first.
                Dim xListViewSubItemText As String = DirectCast(xListViewItem.Cells(0), GroupsTextAndImageCell).Value.ToString().ToLower()
                Dim yListViewSubItemText As String = DirectCast(yListViewItem.Cells(0), GroupsTextAndImageCell).Value.ToString().ToLower()

                If xListViewSubItemTag.Equals(yListViewSubItemTag) Then
                    If xListViewSubItemText = yListViewSubItemText Then
                        Return 0
                    ElseIf xListViewSubItemText > yListViewSubItemText Then
                        Return 1
                    ElseIf xListViewSubItemText >= yListViewSubItemText Then
                    Else
                        Return -1
                    End If
                ElseIf xListViewSubItemTag.Equals("G") Then
                    Return -1
                ElseIf xListViewSubItemTag.Equals("U") Then
                    Return 1
                End If

            Catch ex As Exception
                ' A failed cast or a null value is logged, and the function then returns its
                ' default of zero, so the two rows count as equal.
                LogData(ex)
            End Try

        End Function

    End Class

    ''' <summary>
    ''' customgroup and chatrooms choose the mode. The optional values carry the group chat key, the
    ''' room to edit and its id, and the flags copied into the fields below.
    ''' </summary>
    Public Sub New(ByVal customgroup As Boolean, ByVal chatrooms As Boolean, _
                   Optional ByVal chatkey As String = "", Optional ByVal EditRoomName As String = "", _
                   Optional ByVal chatroomid As Integer = 0, Optional ByVal mnuchatroom As Boolean = False, Optional ByVal addofflineusergc As Boolean = True, Optional ByVal removeuser As Boolean = False)
        InitializeComponent()
        ' Double buffering is turned on for the form, its children and both grids to reduce
        ' flicker while rows are moved and repainted.
        Me.DoubleBuffered = True
        DoubleBufferedToAllControls(Me)
        Moddoublebuffer.DoubleBuffered(dgvGUsers)
        Moddoublebuffer.DoubleBuffered(dgvGroupusers)

        _removeuser = removeuser
        _cgroups = customgroup
        _chattroom = chatrooms
        ' The photo strip is used only for chat rooms. Without it, the top panel shrinks to the
        ' height of the name row.
        If Not chatrooms Then

            pnlPhotoTop.Visible = False
            pnlTop.Height = pnlNameTop.Height

        Else
            pnlTop.Height = pnlNameTop.Height + pnlPhotoTop.Height
        End If

        _chattkey = chatkey
        _editroomname = EditRoomName
        _mnuchatroom = mnuchatroom
        _chatroomid = chatroomid
        _addofflineuseringc = addofflineusergc
        Me.Icon = My.Resources.GCicon1
        ' The height is rebuilt from the designer value by subtracting the panels this mode hides.
        ' In group chat mode both the top panel and the photo strip are subtracted.
        Dim chgHeight As Int16 = Me.Height
        ' The group chat picker has no name box and no Save, so the cancel label becomes Ok and
        ' does the invite work.
        If Not _cgroups AndAlso Not _chattroom Then
            lblTitle.Text = ChangeLanguageForText("Choose Users - " & PRODUCT_NAME)
            pnlTop.Visible = False
            lblSaveSettings.Visible = False
            lblCancelSettings.Text = ChangeLanguageForText("Ok")
            lblTitle.Size = New Size(160, 26)
            txtCusGroup.Location = New Point(180, 5)
            chgHeight = chgHeight - pnlTop.Height
        End If
        If Not _chattroom Then
            chgHeight = chgHeight - pnlPhotoTop.Height
        End If
        Me.Height = chgHeight

        ' Chat room mode swaps in the hash icon, widens the name box and shows the window in the
        ' taskbar.
        If _chattroom Then
            Me.lblOMicon.Image = My.Resources.hash_dark_18
            lblTitle.Text = ChangeLanguageForText("Chat Room - " & PRODUCT_NAME)
            Me.lblGroupName.Text = ChangeLanguageForText("Chat Room:") & " "
            lblTitle.Size = New Size(90, 26)
            txtCusGroup.Size = New Size(292, 25)
            txtCusGroup.Location = New Point(106, 5)
            ShowInTaskbar = True
            Me.Icon = My.Resources.hash_16
        End If
        If _cgroups Then
            lblGroupName.Text = ChangeLanguageForText("Group Name") & ": "
        End If
    End Sub

    ''' <summary>
    ''' Skips translation when the language is English. Otherwise it relabels the controls, and the
    ''' cancel label becomes Ok in group chat mode, matching the constructor.
    ''' </summary>
    Private Sub ChangeLanguage()
        Try

            If OM_LANGUAGE.Equals("English") Then Return

            If _cgroups Then Me.lblTitle.Text = ChangeLanguageForText("Groups") & " - LANVELIN Live Help"
            Me.Label1.Text = ChangeLanguageForText("Available Users")
            Me.Label2.Text = ChangeLanguageForText("Selected Users")
            Me.lblSaveSettings.Text = ChangeLanguageForText("Save")
            Me.lbldispPhoto.Text = ChangeLanguageForText("Photo") & ":"

            If Not _cgroups AndAlso Not _chattroom Then
                Me.lblCancelSettings.Text = ChangeLanguageForText("Ok")
            Else
                Me.lblCancelSettings.Text = ChangeLanguageForText("Cancel")
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Orders the available grid with ListViewSorter. The selected grid is sorted by the callers
    ''' that move rows into it.
    ''' </summary>
    Public Sub Sort()
        Me.dgvGUsers.Sort(CType(New ListViewSorter(), System.Collections.IComparer))
    End Sub

    Private Sub frmCustomGroups_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
    End Sub

    ''' <summary>
    ''' In chat room mode this clears the frmUsers reference. It then detaches the three handlers
    ''' that Load attached with AddHandler, and hides and disposes the form.
    ''' </summary>
    Private Sub frmCustomGroups_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            If _chattroom Then
                frmUsers.FrmCusgroup = Nothing
            End If
            RemoveHandler Me.txtCusGroup.TBox.KeyDown, AddressOf txtCusGroup_KeyDown
            RemoveHandler txtSearchAvailableUser.TBox.TextChanged, AddressOf txtSearchAvailableUser_TextChanged
            RemoveHandler txtSearchSelectedUser.TBox.TextChanged, AddressOf txtSearchSelectedUser_TextChanged
            Me.Hide()
            Dispose(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Escape closes the form. Every key is marked as handled, including keys this handler does
    ''' nothing with.
    ''' </summary>
    Private Sub frmCustomGroups_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Online, mobile and offline users each get their own image. Any other status falls through to
    ''' the idle image.
    ''' </summary>
    Private Function GetStatusImage(ByVal guser As LUser) As Image

        If guser.UserStatus = UserStatus.Online Then
            Return My.Resources.user_online_new
        ElseIf guser.UserStatus = UserStatus.Mobile Then
            Return GetMobileStatusImage()
        ElseIf guser.UserStatus = UserStatus.Offline Then
            Return My.Resources.useroffline1
        Else
            Return My.Resources.useridle2
        End If

    End Function

    ''' <summary>
    ''' In chat room mode the current user becomes the first selected row, with role O, read-only
    ''' and not selected. MoveItemsToUsers and MoveAllItemsToUsers refuse to move this user back.
    ''' </summary>
    Private Sub LoadCurrentUserName()
        Try
            If _chattroom Then

                Dim items(0) As String
                items(0) = _currentUser.Name
                dgvGroupusers.Rows.Add(items)
                dgvGroupusers.Rows(0).Height = 20
                dgvGroupusers.RowTemplate.Height = 20
                dgvGroupusers.Item(0, 0).ReadOnly = True
                Dim imgCell As GroupsTextAndImageCell = dgvGroupusers.Item(0, 0)
                imgCell.Image = GetStatusImage(_currentUser)
                imgCell.UserId = UserID(_currentUser.Key)
                imgCell.status = _currentUser.UserStatus
                imgCell.role = "O"
                imgCell.Tag = "U"
                dgvGroupusers.Item(0, 0).Selected = False

            End If
        Catch ex As Exception
            OM.Common.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the first column of both grids, wires up the search boxes and then fills the grids
    ''' according to the mode. Every later routine reads column 0 as inserted here.
    ''' </summary>
    Private Sub frmCustomGroups_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try

            ChangeLanguage()
            pctPhoto.Size = New Size(120, 120)

            AddHandler Me.txtCusGroup.TBox.KeyDown, AddressOf txtCusGroup_KeyDown
            dgvGUsers.CellBorderStyle = DataGridViewCellBorderStyle.None

            usersList = New Collection
            dgvGUsers.ShowCellToolTips = False
            MouseWheelRedirector.Attach(dgvGUsers)
            dgvGUsers.AllowUserToAddRows = False
            ' Sorting is set to programmatic, so rows are reordered only by the Sort calls with
            ' ListViewSorter and not by header clicks.
            Dim imgCol As TextAndImageColumn = New TextAndImageColumn(TextAndImageType.Left)
            imgCol.Image = My.Resources.arrow_new_down2
            imgCol.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            imgCol.ReadOnly = True
            imgCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            imgCol.SortMode = DataGridViewColumnSortMode.Programmatic
            dgvGUsers.Columns.Insert(0, imgCol)
            dgvGroupusers.CellBorderStyle = DataGridViewCellBorderStyle.None
            dgvGroupusers.ShowCellToolTips = False
            MouseWheelRedirector.Attach(dgvGroupusers)
            dgvGroupusers.AllowUserToAddRows = False
            Dim imgCol2 As TextAndImageColumn = New TextAndImageColumn(TextAndImageType.Left)
            imgCol2.Image = My.Resources.arrow_new_down2
            imgCol2.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            imgCol2.ReadOnly = True
            imgCol2.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            imgCol2.SortMode = DataGridViewColumnSortMode.Programmatic
            dgvGroupusers.Columns.Insert(0, imgCol2)

            ' These two handlers, together with the name box handler, are removed again in
            ' FormClosed.
            AddHandler Me.txtSearchAvailableUser.TBox.TextChanged, AddressOf txtSearchAvailableUser_TextChanged
            AddHandler Me.txtSearchSelectedUser.TBox.TextChanged, AddressOf txtSearchSelectedUser_TextChanged

            Dim userlist As List(Of UserInfo) = UserCollection.GetUsers.ToList()
            Dim lstGroups As List(Of GroupInfo) = GroupCollection.GetGroups.ToList
            _currentUser = UserServices.GetCurrentUser()
            HideMinMaxButton()
            ' Everyone except hidden users and the signed-in client is offered as available. The
            ' current user is added to the selected grid by LoadCurrentUserName.
            If _chattroom Then
                For Each u As UserInfo In userlist
                    If Not CBool(Actions.CheckHideUser(CInt(u.UserId), u.Groupname)) AndAlso _
                        ExClient.Client().UserId <> u.UserId Then

                        ' The new row's index is the row count before Add, so the lines that
                        ' follow style the row just added.
                        Dim ind As Integer = dgvGUsers.Rows.Count
                        Dim items(0) As String
                        items(0) = u.Name
                        dgvGUsers.Rows.Add(items)
                        dgvGUsers.Rows(ind).Height = 20
                        dgvGUsers.RowTemplate.Height = 20
                        dgvGUsers.Item(0, ind).ReadOnly = True
                        Dim imgCell As GroupsTextAndImageCell = dgvGUsers.Item(0, ind)
                        imgCell.Image = GetStatusImage(u)
                        imgCell.UserId = UserID(u.Key)
                        imgCell.status = u.UserStatus
                        imgCell.Tag = "U"

                    End If
                Next

                LoadCurrentUserName()

                ' In edit mode the room key is read first. EditChatRoom then loads the room's name
                ' and photo and moves its members across.
                If _editroomname IsNot Nothing AndAlso Not _editroomname.Trim().Equals("") Then
                    Dim iChatRoom As OMDB.DTO.ChatRoom = Modcommon.OMDB.GetChatRoom(_chatroomid)
                    If iChatRoom IsNot Nothing Then
                        _roomKey = iChatRoom.GetRoomKey
                    End If
                    EditChatRoom()

                End If

                dgvGUsers.Sort(CType(New ListViewSorter(), System.Collections.IComparer))
                dgvGroupusers.Sort(CType(New ListViewSorter(), System.Collections.IComparer))
                txtCusGroup.Focus()

            ElseIf _cgroups Then


                ' Custom groups have no add-all or remove-all labels.
                lblAddAllUsers.Visible = False
                lblRemoveAllUsers.Visible = False

                For Each u As UserInfo In userlist

                    ' The current user and hidden users are left out of the custom group lists.
                    If _currentUser.UserId = u.UserId OrElse CBool(Actions.CheckHideUser(CInt(u.UserId), u.Groupname)) Then
                        Continue For
                    End If

                    Dim ind As Integer = dgvGUsers.Rows.Count
                    Dim items(0) As String
                    items(0) = u.Name
                    dgvGUsers.Rows.Add(items)
                    dgvGUsers.Rows(ind).Height = 20
                    dgvGUsers.RowTemplate.Height = 20
                    dgvGUsers.Item(0, ind).ReadOnly = True
                    Dim imgCell As GroupsTextAndImageCell = dgvGUsers.Item(0, ind)
                    imgCell.Image = GetStatusImage(u)
                    imgCell.UserId = UserID(u.Key)
                    imgCell.status = u.UserStatus
                    imgCell.Tag = "U"

                Next

            Else
                ' In group chat picker mode the add-all and remove-all labels are shown.
                lblAddAllUsers.Visible = True
                lblRemoveAllUsers.Visible = True

                ' The open group chat's form and arguments are fetched so each user can be checked
                ' against the chat's current member list.
                Dim m As ChatMaster = Nothing
                Dim ext As ExtendsChatArgs = Nothing
                If ICHAT_TABS.IsGroupChatFormExsits(_chattkey) Then
                    m = ICHAT_TABS.GetGroupChatForm(_chattkey)
                    ext = ICHAT_TABS.GetExtendsArg(m, _chattkey)
                End If

                For Each u As UserInfo In userlist

                    If ExClient.Client().UserId = u.UserId OrElse Actions.CheckHideUser(CInt(u.UserId), u.Groupname) = True Then
                        Continue For
                    End If

                    ' Example: with _addofflineuseringc False and DISPLAY_MOBILE_STATUS_ONLINE
                    ' False, both offline and mobile users are skipped. With the display flag
                    ' True, mobile users stay in the list.
                    If Not _addofflineuseringc Then
                        If u.UserStatus = UserStatus.Offline OrElse (Not DISPLAY_MOBILE_STATUS_ONLINE AndAlso u.UserStatus = UserStatus.Mobile) Then
                            Continue For
                        End If
                    End If

                    ' Users already found in the chat go straight into the selected grid, and
                    ' everyone else goes into the available grid.
                    Dim ind As Integer
                    'loading user exists in group chat
                    If ICHAT_TABS.FindGroupUserIndex(m, ext, u.Name) < 0 Then
                        ind = dgvGUsers.Rows.Count
                        Dim items(0) As String
                        items(0) = u.Name
                        dgvGUsers.Rows.Add(items)
                        dgvGUsers.Rows(ind).Height = 20
                        dgvGUsers.RowTemplate.Height = 20
                        dgvGUsers.Item(0, ind).ReadOnly = True
                        Dim imgCell As GroupsTextAndImageCell = dgvGUsers.Item(0, ind)
                        imgCell.Image = GetStatusImage(u)
                        imgCell.UserId = UserID(u.Key)
                        imgCell.status = u.UserStatus
                        imgCell.Tag = "U"
                    Else
                        ind = dgvGroupusers.Rows.Count
                        Dim items(0) As String
                        items(0) = u.Name
                        dgvGroupusers.Rows.Add(items)
                        dgvGroupusers.Rows(ind).Height = 20
                        dgvGroupusers.RowTemplate.Height = 20
                        dgvGroupusers.Item(0, ind).ReadOnly = True
                        Dim imgCell As GroupsTextAndImageCell = dgvGroupusers.Item(0, ind)
                        imgCell.Image = GetStatusImage(u)
                        imgCell.UserId = UserID(u.Key)
                        imgCell.status = u.UserStatus
                        ' Whether an existing chat member may be moved back out comes from the
                        ' constructor's removeuser flag.
                        imgCell.RemoveGCUser = _removeuser
                        imgCell.Tag = "U"
                    End If

                Next
                ' Clears the selection so that no row starts out selected in the selected grid.
                dgvGroupusers.ClearSelection()

                dgvGUsers.Sort(CType(New ListViewSorter(), System.Collections.IComparer))
                dgvGroupusers.Sort(CType(New ListViewSorter(), System.Collections.IComparer))
                txtCusGroup.Focus()
            End If
        Catch ex As Exception
            OM.Common.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the rows selected in the available grid into the selected grid. The row objects
    ''' themselves move, so their cell values and tags travel with them. In group chat mode a
    ''' returning name is dropped from usersList so it is not removed on Ok. In chat room mode each
    ''' moved user becomes a member (M).
    ''' </summary>
    Private Sub MoveItemsToGroupUsers()

        Try
            For Each row As DataGridViewRow In dgvGUsers.SelectedRows
                ' The row is deselected before removal so it does not arrive selected in the other
                ' grid.
                row.Selected = False
                dgvGUsers.Rows.Remove(row)
                dgvGroupusers.Rows.Add(row)
                If (Not _cgroups AndAlso Not _chattroom) Then
                    Dim img2cell As GroupsTextAndImageCell = dgvGroupusers.Item(0, row.Index)
                    If usersList.Contains(img2cell.Value) Then
                        usersList.Remove(img2cell.Value)
                    End If
                End If
                If _chattroom Then
                    SetRoleToListItem(row.Index, "M")
                End If
            Next
            dgvGroupusers.Invalidate()
            dgvGroupusers.ClearSelection()

        Catch ex As Exception
            OM.Common.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the rows selected in the selected grid back to the available grid. In chat room mode
    ''' each moved user's role is reset to member. In group chat mode each moved name is recorded in
    ''' usersList for removal on Ok.
    ''' </summary>
    Private Sub MoveItemsToUsers()

        Try
            For Each row As DataGridViewRow In dgvGroupusers.SelectedRows
                Dim imgCell As GroupsTextAndImageCell = dgvGroupusers.Item(0, row.Index)
                ' The signed-in user, who owns the room being built, cannot leave the selected
                ' list.
                If _chattroom AndAlso imgCell.UserId = ExClient.Client().UserId Then
                    MsgBox(ChangeLanguageForText("Unable to move current user!"))
                    Continue For
                End If

                ' In group chat mode an existing member whose row lacks RemoveGCUser stays where
                ' it is.
                If Not _chattroom AndAlso Not _cgroups AndAlso Not imgCell.RemoveGCUser Then
                    Continue For
                End If

                dgvGroupusers.Rows.RemoveAt(row.Index)
                If Not _chattroom AndAlso Not _cgroups Then
                    ' The name serves as both item and key in usersList. The Contains check keeps
                    ' Add from throwing on a duplicate key.
                    If Not usersList.Contains(imgCell.Value) Then
                        usersList.Add(imgCell.Value, imgCell.Value)
                    End If
                End If
                dgvGUsers.Rows.Add(row)

                If _chattroom Then
                    SetRoleToListItem(dgvGUsers, row.Index, "M")
                End If

            Next
            dgvGroupusers.ClearSelection()
            ' In group and chat room modes the first remaining row is selected afterwards. Group
            ' chat mode leaves nothing selected.
            If dgvGroupusers.Rows.Count > 0 Then
                If _cgroups OrElse _chattroom Then
                    dgvGroupusers.Rows(0).Selected = True
                End If
            End If

        Catch ex As Exception
            OM.Common.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Walks backwards so that RemoveAt does not shift rows not yet visited. The same rules as
    ''' MoveItemsToUsers keep the current user and non-removable chat members in place. Each row has
    ''' its own try block, so a failing row is logged and the remaining rows still move.
    ''' </summary>
    Private Sub MoveAllItemsToUsers()
        Try
            For rc As Integer = dgvGroupusers.Rows.Count - 1 To 0 Step -1
                Try
                    Dim cell2 As GroupsTextAndImageCell = dgvGroupusers.Item(0, rc)
                    If _chattroom AndAlso cell2.UserId = ExClient.Client().UserId Then
                        Continue For
                    End If

                    If Not _chattroom AndAlso Not _cgroups AndAlso Not cell2.RemoveGCUser Then
                        Continue For
                    End If

                    ' The row object is taken before RemoveAt, because afterwards the index no
                    ' longer points to it.
                    Dim dr As DataGridViewRow = dgvGroupusers.Item(0, rc).OwningRow
                    dgvGroupusers.Rows.RemoveAt(rc)
                    If Not _chattroom AndAlso Not _cgroups Then
                        If Not usersList.Contains(cell2.Value) Then
                            usersList.Add(cell2.Value, cell2.Value)
                        End If
                    End If
                    dgvGUsers.Rows.Add(dr)

                    If _chattroom Then
                        SetRoleToListItem(dgvGUsers, dr.Index, "M")
                    End If

                Catch ex As Exception
                    OM.Common.LogData("MoveAllItemsToUsers-Inner", ex)
                End Try
            Next
            dgvGroupusers.ClearSelection()

        Catch ex As Exception
            OM.Common.LogData(ex)
        End Try
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As EventArgs)
        MoveItemsToGroupUsers()
    End Sub


    Private Sub btnRemove_Click(sender As Object, e As EventArgs)
        MoveItemsToUsers()
    End Sub

    ''' <summary>
    ''' Returns True when the name is an existing contact group or matches another entry in the
    ''' settings custom group list. A match with the entry being edited does not count, so saving a
    ''' group under its own name passes.
    ''' </summary>
    Private Function GroupsExists(ByVal gname As String) As Boolean

        Dim setScreen As frmSettings = frmMain.GetSettingsScreen()
        Dim gp As GroupInfo = GroupCollection.GetGroup(gname)
        If gp IsNot Nothing Then
            Return True
        End If
        Dim lview As ListViewItem = FinditemInListview(setScreen.lsvCustomGroup, gname)
        If lview IsNot Nothing Then
            If _lvwEdit IsNot Nothing AndAlso lview.Equals(_lvwEdit) Then
                Return False
            Else
                Return True
            End If


        End If
        Return False
    End Function

    ''' <summary>
    ''' Passes the name and id to the database check. gid stays -1 for a new room and is the room's
    ''' id when editing.
    ''' </summary>
    Private Function ChatRoomExists(ByVal gname As String, Optional gid As Integer = -1) As Boolean
        If Modcommon.OMDB.CheckChatRoom(gname, gid) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Validates before any network traffic: the name must be non-blank, must not clash in the
    ''' database, and at least one row must be selected. CreateRoom then starts the two-step
    ''' exchange with the server.
    ''' </summary>
    Private Sub SaveChatRoom()
        Try
            If Me.txtCusGroup.TBox.Text.Trim().Equals("") Then
                _close = True
                MsgBox(ChangeLanguageForText("Please enter chat room name"), , PRODUCT_NAME)
                txtCusGroup.Focus()
                _close = False
                Exit Sub
            End If

            ' _editroomname decides which existence check runs: the plain check for a new room, or
            ' the check with _chatroomid when editing.
            If _editroomname.Trim.Equals("") Then
                If ChatRoomExists(Me.txtCusGroup.TBox.Text) Then
                    _close = True
                    MsgBox(ChangeLanguageForText("Chat Room already exists in server"), , PRODUCT_NAME)
                    txtCusGroup.Focus()
                    _close = False
                    Exit Sub
                End If
            Else
                If ChatRoomExists(Me.txtCusGroup.TBox.Text, _chatroomid) Then
                    _close = True
                    MsgBox(ChangeLanguageForText("Chat Room already exists in server"), , PRODUCT_NAME)
                    txtCusGroup.Focus()
                    _close = False
                    Exit Sub
                End If
            End If


            ' In chat room mode the current user's row, added in Load and never movable, keeps
            ' this count at one or more.
            If dgvGroupusers.Rows.Count = 0 Then
                _close = True
                MsgBox(ChangeLanguageForText("Please select users"), , PRODUCT_NAME)
                _close = False
                Exit Sub
            End If

            CreateRoom()

        Catch ex As Exception
            OM.Common.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the photo choice recorded in pctPhoto.Tag after the room has been saved. A Tag of 1
    ''' means a new picture and 2 means the photo was cleared. Nothing means the photo was never
    ''' touched, and the method returns at once. The paths of the previous photo files are worked
    ''' out before any change and those files are deleted at the end.
    ''' </summary>
    Private Sub SaveChatRoomPhoto()
        Try
            If pctPhoto.Tag Is Nothing Then Exit Sub
            Dim oldDpSourcePath As String
            Dim oldDpSmallSourcePath As String
            ' Old file paths are gathered only when a choice was made. With an empty Tag, left by
            ' a cancelled dialog, they stay unset.
            If Not String.IsNullOrEmpty(pctPhoto.Tag) Then
                Dim photoname As String = Modcommon.OMDB.GetChatRoomPhoto(_roomKey)
                If photoname IsNot Nothing AndAlso Not photoname.Equals("") Then
                    oldDpSourcePath = Path.Combine(CHATROOM_PHOTO_PATH, photoname)
                    oldDpSmallSourcePath = Path.Combine(CHATROOM_PHOTO_SMALL_PATH, photoname)
                End If
            End If

            ' Temporary file the picture is written to before being copied under its final name.
            ' It is deleted again at the end.
            Dim srcio As String = Path.Combine(CHATROOM_PHOTO_PATH, "ChatroomPhoto.jpg")

            If pctPhoto.Tag = "1" Then
                DeleteFile(srcio)
                ' Only pictures larger than PROFILE_SIZE in both width and height are resized to
                ' PROFILE_SIZE square. Smaller pictures are saved as they are.
                If pctPhoto.Image.Width > PROFILE_SIZE And pctPhoto.Image.Height > PROFILE_SIZE Then
                    ImageHelper.Resize(New Bitmap(pctPhoto.Image),
                                                PROFILE_SIZE,
                                                PROFILE_SIZE, srcio)
                Else
                    pctPhoto.Image.Save(srcio)
                End If
                ' The final name is C, then the client's user id, then month, day, 12-hour hour,
                ' minute and second. For example, user 42 gives C42 followed by ten digits, then
                ' .jpg.
                Dim dpname As String = [String].Format("C{0}{1}.jpg", ExClient.Client().UserId, Now.ToString("MMddhhmmss", Globalization.CultureInfo.InvariantCulture))
                Dim bpath As String = Path.Combine(CHATROOM_PHOTO_PATH, dpname)
                IO.File.Copy(srcio, bpath)
                Dim dpSmallPath As String = Path.Combine(CHATROOM_PHOTO_SMALL_PATH, dpname)
                DeleteFile(dpSmallPath)
                ' The small copy, the database key, the room photo event and the file upload all
                ' use this same name, in that order.
                Dim img As Image = RoomProfileHelper.SaveRoomSmallPhoto(dpname)
                Modcommon.OMDB.UpdateChatRoomPhoto(_roomKey, dpname)
                EventHandlers.RaiseSetRoomPhoto(_roomKey, img, dpSmallPath)
                RoomProfileHelper.SendProfileAsFile(_roomKey, bpath)

            ElseIf pctPhoto.Tag = "2" Then
                Dim recent As RecentInfo = RecentCollection.GetRecent(_roomKey)
                If recent IsNot Nothing Then
                    recent.cellImg = My.Resources.c_hash
                End If
                Modcommon.OMDB.UpdateChatRoomPhoto(_roomKey, String.Empty)
                EventHandlers.RaiseSetRoomPhoto(_roomKey, Nothing, HtmlHelper.EmbedImageToSourcePath(My.Resources.c_hash, "c_hash.png"))

            End If
            ' The temporary file and the room's previous photo files are removed.
            DeleteFile(srcio)
            DeleteFile(oldDpSourcePath)
            DeleteFile(oldDpSmallSourcePath)
        Catch ex As Exception
            OM.Common.LogData("SaveChatRoomPhoto", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Validates the name and the selection, then packs the selected rows into a pipe list. Each
    ''' user row adds its server user id, and each row with UserId 0 adds its trimmed text. Example:
    ''' rows for users 12 and 7 around a row Sales with id 0 give 12|Sales|7|, which the Mid call
    ''' trims to 12|Sales|7. _editID then chooses between edit and add, and the reply arrives later
    ''' in AddCustomGroupResponseFromServer.
    ''' </summary>
    Private Sub SaveGroup()
        Try
            Dim setScreen As frmSettings = frmMain.GetSettingsScreen()
            Dim customGpName As String

            If (Me.txtCusGroup.TBox.Text.Trim().Equals("")) Then
                _close = True
                MsgBox(ChangeLanguageForText("Please enter chat group name"), , PRODUCT_NAME)
                txtCusGroup.Focus()
                _close = False
                Exit Sub
            End If
            If dgvGroupusers.Rows.Count = 0 Then
                _close = True
                MsgBox(ChangeLanguageForText("Please select users"), , PRODUCT_NAME)
                _close = False
                Exit Sub
            End If

            For Each row As DataGridViewRow In dgvGroupusers.Rows
                Dim cell2 As GroupsTextAndImageCell = dgvGroupusers.Item(0, row.Index)
                If cell2.UserId = 0 Then
                    customGpName &= cell2.Value.trim & "|"
                Else
                    customGpName &= cell2.UserId & "|"
                End If
            Next

            ' Drops the trailing pipe. The row-count check above ensures the string is not empty
            ' at this point.
            customGpName = Mid(customGpName, 1, Len(customGpName) - 1)
            ' Save stays disabled until the reply handler calls HideLoadPic.
            ShowLoadPic()
            If _editID > 0 Then
                EditCustomGroupInDB(txtCusGroup.TBox.Text, customGpName, _editID)
            Else
                AddCustomGroupToDB(txtCusGroup.TBox.Text, customGpName)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first item whose Text matches exactly, case included. Returns Nothing when no
    ''' item matches or when the walk throws.
    ''' </summary>
    Private Function FinditemInListview(lsv As ListView, ByVal str As String) As ListViewItem
        Try
            For Each li As ListViewItem In lsv.Items
                If li.Text.Equals(str) Then
                    Return li
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes the room and its user roles to the local database after the server has accepted the
    ''' configuration. The roles string is id|role pairs joined by semicolons: a new room owned by
    ''' user 5, with member 9 (M) and admin 12 (A), gives 5|O;9|M;12|A. For an edited room, the
    ''' stored notification, leave-room and photo settings are kept, and the current user keeps the
    ''' stored role.
    ''' </summary>
    Private Function AddChatRoomToDB(ByVal cgroupname As String) As OMDB.DTO.ChatRoom
        Try
            Dim newRoom As New OMDB.DTO.ChatRoom()
            Dim strAdmin As New StringBuilder()
            Dim notification As Boolean = True
            Dim leaveroom As Boolean = True
            Dim roomPhoto As String = String.Empty
            If _chatroomid = 0 Then
                strAdmin.AppendFormat("{0}|{1};", _currentUser.UserId, "O")
            Else

                Dim rm As OMDB.DTO.ChatRoom = Modcommon.OMDB.GetChatRoom(_chatroomid)
                If rm IsNot Nothing Then
                    ' GetValueOrDefault keeps the default of True when the stored flag is null.
                    notification = rm.ChatRoomNotification.GetValueOrDefault(notification)
                    leaveroom = rm.LeaveRoom.GetValueOrDefault(leaveroom)
                    roomPhoto = rm.PhotoKey
                End If
                Dim ro As OMDB.DTO.ChatRoomUser = Modcommon.OMDB.GetChatRoomUser(_chatroomid, _currentUser.UserId)
                strAdmin.AppendFormat("{0}|{1};", _currentUser.UserId, ro.Role)

            End If
            newRoom = New OMDB.DTO.ChatRoom() With {.ChatRoomID = _chatroomid,
                                            .ChatRoomName = cgroupname, .ChatRoomKey = _roomKey, .NewChatRoomName = cgroupname, .NewChatRoomKey = _roomKey,
                                            .UpdatedDate = Now,
                                            .ChatRoomNotification = notification,
                                            .LeaveRoom = leaveroom, .PhotoKey = roomPhoto}
            ' The id returned by AddChatRoom replaces _chatroomid. A new room therefore has its
            ' real id when the users are written here and when SubmitChatRoomFormResult adds the
            ' room to the lists.
            _chatroomid = Modcommon.OMDB.AddChatRoom(newRoom)
            For Each row As DataGridViewRow In dgvGroupusers.Rows
                ' The current user's row is matched by display name and skipped, because that
                ' user's pair is already first in the string.
                If Not (CType(dgvGroupusers.Item(0, row.Index), GroupsTextAndImageCell).Value.Equals(_currentUser.Name)) Then
                    strAdmin.AppendFormat("{0}|{1};", CType(dgvGroupusers.Item(0, row.Index), GroupsTextAndImageCell).UserId, CType(dgvGroupusers.Item(0, row.Index), GroupsTextAndImageCell).role)
                End If
            Next
            ' Removes the final semicolon. At this point the string holds at least the current
            ' user's pair.
            If strAdmin.Length > 1 Then
                strAdmin.Remove(strAdmin.Length - 1, 1)
            End If
            Modcommon.OMDB.AddChatRoomUsers(_chatroomid, strAdmin.ToString, False)
            Return newRoom
        Catch ex As Exception
            OM.Common.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Reply handler that AddCustomGroupToServer registers under a unique id; an empty body means
    ''' success. On success the settings list gets a new item carrying the group id, replacing the
    ''' edited item when there is one. The favourites view is refreshed when it is showing, and the
    ''' form closes. Any other body is shown to the user as the error text.
    ''' </summary>
    Public Sub AddCustomGroupResponseFromServer(ByVal m As OM.Packet.protocol.client.Message)
        Try
            HideLoadPic()
            If String.IsNullOrEmpty(m.Body) Then

                Dim setScreen As frmSettings = frmMain.GetSettingsScreen()
                If setScreen IsNot Nothing Then
                    Dim lsi As New ListViewItem()
                    lsi.Text = txtCusGroup.TBox.Text

                    ' When editing, the new item keeps the id from the old item's second column
                    ' and is added at the end of the list.
                    If _lvwEdit IsNot Nothing Then
                        lsi.SubItems.Add(_lvwEdit.SubItems(1).Text)
                        setScreen.lsvCustomGroup.Items.Remove(_lvwEdit)
                        setScreen.lsvCustomGroup.Items.Add(lsi)


                    Else
                        ' A new group's id is looked up by name in the local database.
                        Dim newCGID As Long = Modcommon.OMDB.GetCustomGroupIDByName(txtCusGroup.TBox.Text)
                        setScreen.lsvCustomGroup.Items.Add(lsi)
                        lsi.SubItems.Add(newCGID)
                    End If
                    setScreen.AdjustListViewWidth(setScreen.lsvCustomGroup)
                End If
                ' Favourites are redrawn only when they are shown and neither the recent tab nor
                ' the all-users tab is selected.
                If SHOW_FAVOURITE_USERS AndAlso Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED Then
                    frmUsers.ShowFavouriteUsers(True)
                End If
                Me.Close()
            Else
                MessageBox.Show(Me, m.Body, PRODUCT_NAME)
            End If

        Catch ex As Exception
            OM.Common.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Registers the reply handler under a fresh id. It then splits the pipe list into numeric ids
    ''' and other names, each joined with commas. Example: 12|Sales|7 gives the ids 12,7 and the
    ''' names Sales. A serverCustomGroupID of 0 is sent for a new group.
    ''' </summary>
    Private Sub AddCustomGroupToServer(ByVal serverCustomGroupID As Long, ByVal cGroupName As String, ByVal cUsers As String)
        Try

            Dim uniqueId As String = Func.GetUniqueAlphaNumericID()
            ' The handler is registered before the request goes out, so even a fast reply finds
            ' it.
            ToDoDelegateArgTask.Add(uniqueId, AddressOf AddCustomGroupResponseFromServer)

            Dim uids As New StringBuilder()
            Dim unames As New StringBuilder()
            Dim arUsers() As String = cUsers.Split("|")
            For Each userData As String In arUsers
                If IsNumeric(userData) Then
                    uids.AppendFormat("{0},", userData)
                Else
                    unames.AppendFormat("{0},", userData)
                End If
            Next

            ' Trailing commas are removed, and an empty builder stays empty.
            If uids.Length > 0 Then
                uids.Remove(uids.Length - 1, 1)
            End If
            If unames.Length > 0 Then
                unames.Remove(unames.Length - 1, 1)
            End If

            CustomGroupHelper.AddCustomGroupToServer(uniqueId, serverCustomGroupID, cGroupName, False, uids.ToString(), unames.ToString(), "")

        Catch ex As Exception
            OM.Common.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' New groups are sent to the server with id 0. The local list is updated only when the reply
    ''' arrives.
    ''' </summary>
    Private Sub AddCustomGroupToDB(ByVal cGroupName As String, ByVal cUsers As String)
        Try
            AddCustomGroupToServer(0, cGroupName, cUsers)
        Catch ex As Exception
            OM.Common.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the local id to the server's id, then sends the same request as for a new group.
    ''' </summary>
    Private Sub EditCustomGroupInDB(ByVal cGroupName As String, ByVal cUsers As String, ByVal cGroupID As Long)
        Try
            Dim serverCustomGroupID As Long = Modcommon.OMDB.GetServerCustomGroupID(cGroupID)
            AddCustomGroupToServer(serverCustomGroupID, cGroupName, cUsers)

        Catch ex As Exception
            OM.Common.LogData(ex)
        End Try
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs)
        SaveGroup()
    End Sub

    ''' <summary>
    ''' Fills the form from the stored room: its name, notification flag, photo and members. Members
    ''' found in the available grid are moved across with their stored roles. Members not listed
    ''' there, other than the signed-in user, are added from UserCollection. Load calls this after
    ''' it has filled the available grid.
    ''' </summary>
    Public Sub EditChatRoom()

        Dim setScreen As frmSettings = frmMain.GetSettingsScreen()

        Try
            ' When the settings list has no selection, _lvwEdit is left unchanged. The save path
            ' checks it for Nothing.
            Try
                _lvwEdit = setScreen.lsvChatRooms.SelectedItems(0)
            Catch ex As Exception

            End Try

            Dim rm As OMDB.DTO.ChatRoom = Modcommon.OMDB.GetChatRoom(_chatroomid)
            If rm IsNot Nothing Then
                _roomKey = rm.GetRoomKey
                _oldchatroom = rm.GetRoomName
                txtCusGroup.TBox.Text = rm.GetRoomName
                _isNotificationEnabled = rm.ChatRoomNotification
                If Not _isNotificationEnabled.HasValue Then
                    _isNotificationEnabled = True
                End If
                ' The photo is shown only when the file for its key exists locally.
                Dim photoPath As String = Path.Combine(CHATROOM_PHOTO_PATH, rm.PhotoKey)
                If (System.IO.File.Exists(photoPath)) Then
                    pctPhoto.Image = OM.Common.Modcommon.ImageFromFile(photoPath)
                End If
            End If

            Dim lstUsers As List(Of OMDB.DTO.ChatRoomUser) = Modcommon.OMDB.GetChatRoomUsers(_chatroomid)
            Dim lstured As New List(Of Long)()
            ' Walks backwards so RemoveAt leaves the indexes of rows not yet visited intact.
            For rc As Integer = dgvGUsers.Rows.Count - 1 To 0 Step -1
                Dim ru As OMDB.DTO.ChatRoomUser = Nothing
                Try
                    ' If the lookup throws, ru stays Nothing and the row stays in the available
                    ' grid.
                    ru = lstUsers.Where(Function(u) u.ServerUserID = DirectCast(dgvGUsers.Item(0, rc), GroupsTextAndImageCell).UserId).FirstOrDefault()
                Catch ex As Exception

                End Try
                If ru IsNot Nothing Then

                    lstured.Add(ru.ServerUserID)

                    Dim dr As DataGridViewRow = dgvGUsers.Rows(rc)
                    dgvGUsers.Rows.RemoveAt(rc)
                    dgvGroupusers.Rows.Add(dr)

                    SetRoleToListItem(dr.Index, ru.Role)

                    ru = Nothing

                End If
            Next
            ' Room members that were not moved, such as hidden users, are looked up by id and
            ' added directly. The signed-in user is skipped, since LoadCurrentUserName already
            ' added that row.
            If lstured.Count <> lstUsers.Count Then
                Dim li As List(Of OMDB.DTO.ChatRoomUser) = lstUsers.Where(Function(u) Not lstured.Contains(u.ServerUserID)).ToList()
                If li IsNot Nothing Then
                    For Each ru As OMDB.DTO.ChatRoomUser In li
                        If ru.ServerUserID <> ExClient.Client().UserId Then
                            Dim ind As Integer = dgvGroupusers.Rows.Count
                            Dim u As LUser = UserCollection.GetUser(CInt(ru.ServerUserID))
                            If u IsNot Nothing Then
                                Dim items(0) As String
                                items(0) = u.Name
                                dgvGroupusers.Rows.Add(items)
                                dgvGroupusers.Rows(ind).Height = 20
                                dgvGroupusers.RowTemplate.Height = 20
                                dgvGroupusers.Item(0, ind).ReadOnly = True
                                Dim imgCell As GroupsTextAndImageCell = dgvGroupusers.Item(0, ind)
                                imgCell.Image = GetStatusImage(u)
                                imgCell.UserId = UserID(u.Key)
                                imgCell.status = u.UserStatus
                                imgCell.Tag = "U"
                                SetRoleToListItem(ind, ru.Role)
                            End If
                        End If
                    Next
                End If
            End If

            BringToFront()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Forwards the base form's OnEditCusGroup event to the EditCusGroup overload that takes an id
    ''' and a name.
    ''' </summary>
    Private Sub frmCustomGroups_OnEditCusGroup(customGroupId As Long, customGroupName As String) Handles Me.OnEditCusGroup
        Try
            EditCusGroup(customGroupId, customGroupName)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the group to edit from the settings list selection. A non-numeric id column leaves
    ''' _editID at 0, and SaveGroup then adds a new group instead of editing.
    ''' </summary>
    Public Sub EditCusGroup()

        Dim setScreen As frmSettings = frmMain.GetSettingsScreen()
        Try
            _lvwEdit = setScreen.lsvCustomGroup.SelectedItems(0)
            Long.TryParse(_lvwEdit.SubItems(1).Text, _editID)
            EditCusGroup(_editID, _lvwEdit.Text.Trim)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Loads the stored members and moves the matching rows into the selected grid. Members are
    ''' wrapped in pipes so each match is exact: user 12 and group Sales give |12|Sales||, which
    ''' Replace turns into |12|Sales|. A row with id 12 then matches |12|, while a row with id 123
    ''' does not.
    ''' </summary>
    Public Sub EditCusGroup(customGroupId As Long, customGroupName As String)
        Dim setScreen As frmSettings = frmMain.GetSettingsScreen()
        Try
            If setScreen IsNot Nothing Then
                If setScreen.lsvCustomGroup.SelectedItems.Count > 0 Then
                    _lvwEdit = setScreen.lsvCustomGroup.SelectedItems(0)
                End If
            End If

            _editID = customGroupId
            txtCusGroup.TBox.Text = customGroupName

            Dim userlist As List(Of OMDB.DTO.CustomGroupUser) = Modcommon.OMDB.GetCustomGroupUsers(CInt(customGroupId))
            Dim strGuserids As String
            For Each cu As OMDB.DTO.CustomGroupUser In userlist
                If String.IsNullOrEmpty(cu.GroupName) Then
                    strGuserids &= cu.ServerUserID & "|"
                Else
                    strGuserids &= cu.GroupName & "|"
                End If
            Next

            Dim strCustGrp As String = [String].Format("|{0}|", strGuserids)

            ' Collapses the doubled pipe that the trailing separator leaves inside the wrapper.
            strCustGrp = strCustGrp.Replace("||", "|")

            ' A row matches either by user id or by its trimmed text. The text match covers
            ' entries that were stored by group name.
            For rc As Int16 = dgvGUsers.Rows.Count - 1 To 0 Step -1
                If strCustGrp.Contains([String].Format("|{0}|", DirectCast(dgvGUsers.Item(0, rc), GroupsTextAndImageCell).UserId)) OrElse
                        strCustGrp.Contains([String].Format("|{0}|", DirectCast(dgvGUsers.Item(0, rc), GroupsTextAndImageCell).Value.trim)) Then

                    Dim dr As DataGridViewRow = dgvGUsers.Rows(rc)
                    dgvGUsers.Rows.RemoveAt(rc)
                    dgvGroupusers.Rows.Add(dr)

                End If
            Next

            dgvGroupusers.Sort(CType(New ListViewSorter(), System.Collections.IComparer))
            BringToFront()

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Dispatches by mode. In group chat mode this label is hidden.
    ''' </summary>
    Private Sub lblSaveSettings_Click(sender As Object, e As EventArgs) Handles lblSaveSettings.Click
        If _chattroom Then
            SaveChatRoom()
        Else
            SaveGroup()
        End If
    End Sub

    ''' <summary>
    ''' In group chat mode this label is Ok. Each selected user not yet in the chat is invited, and
    ''' each name in usersList is removed from the chat, last first. In the other modes it only
    ''' closes the form. Exceptions are swallowed, so the form closes either way.
    ''' </summary>
    Private Sub lblCancelSettings_Click(sender As Object, e As EventArgs) Handles lblCancelSettings.Click
        Try
            If Not _cgroups AndAlso Not _chattroom Then
                Dim m As ChatMaster = ICHAT_TABS.GetGroupChatForm(_chattkey)
                Dim ext As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(m, _chattkey)

                For Each row As DataGridViewRow In dgvGroupusers.Rows
                    Dim u As LUser = UserCollection.GetUser(DirectCast(dgvGroupusers.Item(0, row.Index), GroupsTextAndImageCell).UserId)
                    If ICHAT_TABS.FindGroupUserIndex(m, ext, u.Name) < 0 Then
                        ExtendsGroupChat.InviteUser(m, ext, UserCollection.GetUser(DirectCast(dgvGroupusers.Item(0, row.Index), GroupsTextAndImageCell).UserId).JKey, False)
                    End If
                Next
                If usersList.Count > 0 Then
                    ' usersList is a one-based VB Collection, so the loop runs from Count down to
                    ' 1.
                    For rc As Integer = usersList.Count To 1 Step -1
                        ExtendsGroupChat.RemoveUser(m, ext, usersList(rc).ToString())
                    Next
                End If
            End If

        Catch ex As Exception

        End Try
        Me.Close()
    End Sub

    ''' <summary>
    ''' Marks each selected row as admin (A). The role is sent with the room form when the room is
    ''' saved.
    ''' </summary>
    Private Sub mnuAdmin_Click(sender As Object, e As EventArgs) Handles mnuAdmin.Click
        For Each row As DataGridViewRow In dgvGroupusers.SelectedRows
            SetRoleToListItem(row.Index, "A")
        Next
    End Sub

    ''' <summary>
    ''' Stores the role letter on the row's first cell and repaints the grid, so the bold rendering
    ''' for non-member roles updates immediately.
    ''' </summary>
    Private Sub SetRoleToListItem(ByVal dgv As DataGridView, ByVal row As Integer, ByVal role As String)
        DirectCast((dgv.Item(0, row)), GroupsTextAndImageCell).role = role
        dgv.Refresh()
    End Sub

    ''' <summary>
    ''' Shortcut that applies the role in the selected users grid.
    ''' </summary>
    Private Sub SetRoleToListItem(ByVal row As Integer, ByVal role As String)
        SetRoleToListItem(dgvGroupusers, row, role)
    End Sub


    Private Sub mnuremoveadmin_Click(sender As Object, e As EventArgs) Handles mnuremoveadmin.Click
        For Each row As DataGridViewRow In dgvGroupusers.SelectedRows
            SetRoleToListItem(row.Index, "M")
        Next
    End Sub

    ''' <summary>
    ''' Adds the selected users, then re-sorts, because Rows.Add appends at the end of the grid.
    ''' </summary>
    Private Sub lblAdd_Click(sender As Object, e As EventArgs) Handles lblAdd.Click
        MoveItemsToGroupUsers()
        dgvGroupusers.Sort(CType(New ListViewSorter(), System.Collections.IComparer))
        dgvGroupusers.Refresh()
    End Sub

    ''' <summary>
    ''' Moves every available row except G-tagged ones, walking backwards so removals do not skip
    ''' any rows. In group chat mode each name is dropped from usersList, and in chat room mode each
    ''' user becomes a member.
    ''' </summary>
    Private Sub MoveAllItemsToGroupUsers()
        Try
            For rc As Integer = dgvGUsers.Rows.Count - 1 To 0 Step -1
                Dim cell2 As GroupsTextAndImageCell = dgvGUsers.Item(0, rc)
                If DirectCast(cell2, GroupsTextAndImageCell).Tag = "G" Then
                    Continue For
                End If
                Dim dr As DataGridViewRow = dgvGUsers.Item(0, rc).OwningRow
                dr.Selected = False
                dgvGUsers.Rows.Remove(dr)
                dgvGroupusers.Rows.Add(dr)
                If (Not _cgroups AndAlso Not _chattroom AndAlso usersList.Contains(cell2.Value)) Then
                    usersList.Remove(cell2.Value)
                End If

                If _chattroom Then
                    SetRoleToListItem(dr.Index, "M")
                End If

            Next
            dgvGroupusers.Invalidate()
            dgvGroupusers.ClearSelection()

        Catch ex As Exception
            OM.Common.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' After the move the available grid is re-sorted, because returned rows are appended at its
    ''' end.
    ''' </summary>
    Private Sub lblRemove_Click(sender As Object, e As EventArgs) Handles lblRemove.Click
        MoveItemsToUsers()
        dgvGUsers.Sort(CType(New ListViewSorter(), System.Collections.IComparer))

    End Sub

    ''' <summary>
    ''' First step of saving a room: sends a join presence to the room address, marked with the
    ''' chatroom attributes and the multi-user chat child. An existing room reuses its key. A new
    ''' room gets a key from CreateRoomKey, and the bare address is stored for the later steps.
    ''' </summary>
    Private Sub CreateRoom()
        Try

            Dim roomPresence As New Presence()
            roomPresence.Id = OM.Packet.Id.GetNextId()
            Dim rmjid As OM.Packet.Jid
            If _chatroomid > 0 Then
                rmjid = New OM.Packet.Jid(_roomKey)
            Else
                rmjid = Modcommon.CreateRoomKey()
                _roomKey = rmjid.Bare
            End If
            ' The resource on the room address is the occupant nickname the presence joins with,
            ' here the client's display name.
            rmjid.Resource = ExClient.Client().Displayname
            roomPresence.To = rmjid
            roomPresence.SetAttribute("chatroom", "1")
            roomPresence.SetAttribute("chatroomname", txtCusGroup.TBox.Text)
            roomPresence.AddChild(New protocol.Element("x") With {.Namespace = "http://jabber.org/protocol/muc"})
            ShowLoadPic()
            ' The callback is registered by id before sending, so the reply cannot arrive before
            ' its handler exists.
            ExClient.Client().PresenceGrabber.Add(roomPresence.Id, New OM.Client.PresenceCB(AddressOf PresenceCallback), Nothing)
            ExClient.Client().Send(roomPresence)
        Catch ex As Exception
            OM.Common.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the presence reply that carries CreateRoom's id. The grabber entry is removed so
    ''' that later presences with the same id are not routed here again. An error child is reported
    ''' as an existing room and ends the save; otherwise the configuration form is submitted.
    ''' </summary>
    Private Sub PresenceCallback(ByVal sender As Object, ByVal pres As Presence, ByVal state As Object)
        Try
            pres.SetAttribute("received", "1")
            ExClient.Client().PresenceGrabber.Remove(pres.Id)
            If pres.SelectSingleElement("error") IsNot Nothing Then
                HideLoadPic()
                MessageBox.Show(Me, ChangeLanguageForText("Chat Room already exists in server"), PRODUCT_NAME)
                Return
            End If
            SubmitChatRoomForm()
        Catch ex As Exception
            OM.Common.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Second step of saving a room. It sends an IQ set in the multi-user chat owner namespace,
    ''' containing a submitted data form that names the room, its owner, its admins and its members.
    ''' The send time and the notification flag go along as attributes. The reply is handled by
    ''' SubmitChatRoomFormResult.
    ''' </summary>
    Private Sub SubmitChatRoomForm()
        Try
            Dim roomIq As New IQ

            roomIq.Id = OM.Packet.Id.GetNextId()
            roomIq.From = _currentUser.JKey
            roomIq.To = New OM.Packet.Jid(_roomKey)
            roomIq.Type = IqType.set
            roomIq.SetAttribute("dt", StringHelper.UTCFormatDate(Now))
            roomIq.SetAttribute("notify", CBit(_isNotificationEnabled))

            ' Only a cleared photo, with Tag 2, adds the empty pkey attribute.
            If pctPhoto.Tag = "2" Then
                roomIq.SetAttribute("pkey", "")
            End If

            roomIq.Query = New protocol.Element("query") With {.Namespace = "http://jabber.org/protocol/muc#owner"}

            Dim dta As New Data() With {.Type = XDataFormType.submit}
            Dim fld As New Field() With {.Var = "FORM_TYPE"}
            fld.AddValue("http://jabber.org/protocol/muc#roomconfig")
            dta.AddField(fld)

            fld = New Field() With {.Var = "muc#roomconfig_roomname"}
            fld.AddValue(txtCusGroup.TBox.Text)
            dta.AddField(fld)

            Dim ro As OMDB.DTO.ChatRoomUser = Modcommon.OMDB.GetChatRoomUser(_chatroomid, _currentUser.UserId)
            Dim ownerID As Long
            ' For an existing room the stored owner is used. A new room, or a lookup that returns
            ' zero, falls back to this client, so a new room lists the signed-in user as owner.
            If _chatroomid > 0 Then
                ownerID = Modcommon.OMDB.GetChatRoomOwnerUser(_chatroomid)
            End If
            If ownerID = 0 Then
                ownerID = ExClient.Client().UserId
            End If
            fld = New Field() With {.Var = "muc#roomconfig_roomowners"}
            fld.AddValue(UserCollection.GetUser(CInt(ownerID)).Key)
            dta.AddField(fld)

            fld = New Field() With {.Var = "muc#roomconfig_roomadmins"}
            ' Rows with role A, other than the current user's, go to the admin list. A row with
            ' role O joins neither this list nor the member list.
            For Each row As DataGridViewRow In dgvGroupusers.Rows
                If Not (CType(dgvGroupusers.Item(0, row.Index), GroupsTextAndImageCell).Value.Equals(_currentUser.Name)) Then
                    If CType(dgvGroupusers.Item(0, row.Index), GroupsTextAndImageCell).role.Equals("A") Then
                        fld.AddValue(UserCollection.GetUser(CType(dgvGroupusers.Item(0, row.Index), GroupsTextAndImageCell).UserId).Key)
                    End If
                End If
            Next
            ' When the current user has a stored record, their stored role adds them to the
            ' matching list.
            If ro IsNot Nothing AndAlso ro.Role = "A" Then
                fld.AddValue(UserCollection.GetUser(CInt(ro.ServerUserID)).Key)
            End If
            dta.AddField(fld)

            fld = New Field() With {.Var = "muc#roomconfig_roommembers"}
            For Each row As DataGridViewRow In dgvGroupusers.Rows
                If Not (CType(dgvGroupusers.Item(0, row.Index), GroupsTextAndImageCell).Value.Equals(_currentUser.Name)) Then
                    If CType(dgvGroupusers.Item(0, row.Index), GroupsTextAndImageCell).role.Equals("M") Then
                        fld.AddValue(UserCollection.GetUser(CType(dgvGroupusers.Item(0, row.Index), GroupsTextAndImageCell).UserId).Key)
                    End If
                End If
            Next
            If ro IsNot Nothing AndAlso ro.Role = "M" Then
                fld.AddValue(UserCollection.GetUser(CInt(ro.ServerUserID)).Key)
            End If
            dta.AddField(fld)

            roomIq.Query.AddChild(dta)

            ExClient.Client().IqGrabber.SendIq(roomIq, New OM.Client.IqCB(AddressOf SubmitChatRoomFormResult), Nothing)
        Catch ex As Exception
            OM.Common.LogData("SubmitChatRoomForm", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Final step of saving a room, run on the UI thread. On a result reply it writes the room to
    ''' the local database, updates the settings list and the user grid, saves the photo, clears the
    ''' in-memory room cache and closes the form. Any other reply type only re-enables Save and
    ''' leaves the form open.
    ''' </summary>
    Private Sub SubmitChatRoomFormResult(sender As Object, resultIq As IQ, state As Object)
        Try
            ' Replies can arrive off the UI thread; BeginInvoke re-runs this method on the UI
            ' thread with the same arguments.
            If Me.InvokeRequired Then
                BeginInvoke(New DelegateSubmitChatRoomForm(AddressOf SubmitChatRoomFormResult), {sender, resultIq, state})
                Return
            End If
            Dim setScreen As frmSettings = frmMain.GetSettingsScreen()
            HideLoadPic()
            If (resultIq.Type = IqType.result) Then
                Dim lsi As New ListViewItem()
                lsi.Text = txtCusGroup.TBox.Text
                If _chatroomid > 0 Then

                    ' When the form was opened from the settings screen with a selection, the list
                    ' item is rebuilt and keeps its id and role columns. When it was opened from
                    ' the menu, the list is left alone.
                    If Not _mnuchatroom AndAlso _lvwEdit IsNot Nothing Then
                        lsi.SubItems.Add(_lvwEdit.SubItems(1).Text)
                        lsi.SubItems.Add(_lvwEdit.SubItems(2).Text)

                        setScreen.lsvChatRooms.Items.Remove(_lvwEdit)
                        setScreen.lsvChatRooms.Items.Add(lsi)
                    End If
                    ' The database write comes before the grid updates, because those updates read
                    ' LeaveRoom and PhotoKey from the returned record.
                    Dim gr As OMDB.DTO.ChatRoom = AddChatRoomToDB(txtCusGroup.TBox.Text)
                    frmUsers.EditChatRoomsInGrid(_roomKey, _oldchatroom, txtCusGroup.TBox.Text, "", Me.dgvGroupusers.Rows.Count.ToString(), True, gr.LeaveRoom.Value, gr.PhotoKey)
                    frmUsers.UpdateCellValue(_roomKey)
                    ChatRoom.UpdateChatRoomWindow(_roomKey)


                Else

                    Dim gr As OMDB.DTO.ChatRoom = AddChatRoomToDB(txtCusGroup.TBox.Text)
                    ' When the Chat Rooms group in the user grid has no users yet, the group is
                    ' created before the new room is added to it.
                    If GroupCollection.GetGroup("Chat Rooms").UsersListCount = 0 Then
                        frmUsers.AddChatRoomGroup()
                    End If

                    ' A new room is added with this client as owner (O).
                    frmUsers.AddChatRoomsToGrid(_roomKey, txtCusGroup.TBox.Text, _chatroomid, "O", Me.dgvGroupusers.Rows.Count.ToString(), True, True, gr.LeaveRoom.Value, gr.PhotoKey)

                    lsi.SubItems.Add(_chatroomid)
                    lsi.SubItems.Add("O")

                    If setScreen IsNot Nothing Then
                        setScreen.lsvChatRooms.Items.Add(lsi)
                    End If

                End If


                ' The photo is saved after the room has been written to the database, using the
                ' same _roomKey.
                SaveChatRoomPhoto()
                ChatRoom.ClearChatRoomsInMemory()

                Me.Close()
            End If


        Catch ex As Exception
            OM.Common.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Disables Save and shows the spinner while a server request is pending. HideLoadPic reverses
    ''' both.
    ''' </summary>
    Private Sub ShowLoadPic()
        lblSaveSettings.Enabled = False
        picLoad.Visible = True
    End Sub

    Private Sub HideLoadPic()
        lblSaveSettings.Enabled = True
        picLoad.Visible = False
    End Sub

    Private Sub dgvGroupusers_CellMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvGroupusers.CellMouseDoubleClick
        MoveItemsToUsers()
        dgvGUsers.Sort(CType(New ListViewSorter(), System.Collections.IComparer))
    End Sub

    ''' <summary>
    ''' Right-clicking in chat room mode opens the role menu beside the clicked cell. Admin and
    ''' owner rows get the remove-admin item, and member rows get the make-admin item. Rows with any
    ''' other role get no menu.
    ''' </summary>
    Private Sub dgvGroupusers_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvGroupusers.CellMouseDown
        If e.Button = Windows.Forms.MouseButtons.Right AndAlso _chattroom Then
            Dim rec As Rectangle = dgvGroupusers.GetCellDisplayRectangle(0, e.RowIndex, True)
            If Not dgvGroupusers.Item(0, e.RowIndex).Value.ToString().Equals("") Then

                Dim role As String = CType(dgvGroupusers.Item(0, e.RowIndex), GroupsTextAndImageCell).role
                If role = "A" OrElse role = "O" Then
                    mnuAdmin.Visible = False
                    mnuremoveadmin.Visible = True

                    mnuSetAdmin.Show(Me.dgvGroupusers, rec.Left + 40, rec.Top)
                ElseIf role = "M" Then
                    mnuAdmin.Visible = True
                    mnuremoveadmin.Visible = False

                    mnuSetAdmin.Show(Me.dgvGroupusers, rec.Left + 40, rec.Top)
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Draws the first column's content after the grid has painted the background, border and
    ''' selection: a status icon, then the text at x+12. Mobile icons are drawn scaled to 8x8 at
    ''' (+3,+5), other icons unscaled at (+4,+7). In custom group mode, rows tagged G get a 16x16
    ''' image with their text at x+17. Non-removable group chat members are drawn grey, and chat
    ''' room rows whose role is set and is not M are drawn bold.
    ''' </summary>
    Private Sub RenderCellText(ByVal color1 As System.Drawing.Color, ByVal color2 As System.Drawing.Color, ByVal e As DataGridViewCellPaintingEventArgs, ByVal dgv As DataGridView, ByVal search As Boolean)
        Try

            Dim cellText As String = e.FormattedValue.ToString
            Dim textLength As Integer = cellText.Length

            Dim fcolor As System.Drawing.Color = System.Drawing.Color.Black

            Try
                Using fntB As System.Drawing.Font = New System.Drawing.Font(dgvGUsers.Font, Drawing.FontStyle.Bold)
                Dim img As GroupsTextAndImageCell = dgv.Item(e.ColumnIndex, e.RowIndex)

                ' Selected rows use white text so they stand out against the selection background.
                If img.Selected Then fcolor = System.Drawing.Color.White
                If Not img.Tag = "G" Then
                    If img.status = UserStatus.Mobile Then
                        e.Graphics.DrawImage(img.Image, e.CellBounds.X + 3, e.CellBounds.Y + 5, 8, 8)
                    Else
                        e.Graphics.DrawImageUnscaled(img.Image, e.CellBounds.X + 4, e.CellBounds.Y + 7)
                    End If
                End If

                Dim p As New Point(e.CellBounds.X + 12, e.CellBounds.Y + 2)
                If _cgroups Then
                    If img.Tag = "G" Then
                        p = New Drawing.Point(e.CellBounds.X + 17, e.CellBounds.Y + 4)
                        e.Graphics.DrawImage(img.Image, e.CellBounds.X + 4, e.CellBounds.Y + 3, 16, 16)
                        System.Windows.Forms.TextRenderer.DrawText(e.Graphics, cellText, dgvGUsers.Font, p, fcolor)
                    Else
                        p = New Drawing.Point(e.CellBounds.X + 12, e.CellBounds.Y + 4)
                        System.Windows.Forms.TextRenderer.DrawText(e.Graphics, cellText, dgvGUsers.Font, p, fcolor)

                    End If
                ElseIf Not _chattroom Then
                    ' The grid is identified by its name, so the grey style applies only in the
                    ' selected users grid.
                    If (dgv.Name.ToLower().Equals("dgvgroupusers") AndAlso Not img.RemoveGCUser) Then
                        System.Windows.Forms.TextRenderer.DrawText(e.Graphics, cellText, dgvGUsers.Font, p, Drawing.Color.Gray)
                    Else
                        System.Windows.Forms.TextRenderer.DrawText(e.Graphics, cellText, dgvGUsers.Font, p, fcolor)
                    End If
                Else
                    Try
                        Dim r As String = img.role
                        If Not String.IsNullOrEmpty(r) AndAlso Not r.Equals("M") Then
                            System.Windows.Forms.TextRenderer.DrawText(e.Graphics, cellText, fntB, p, fcolor)
                            ' Returning inside the Using block still disposes the bold font.
                            Return
                        End If
                    Catch ex As Exception

                    End Try

                    System.Windows.Forms.TextRenderer.DrawText(e.Graphics, cellText, dgvGUsers.Font, p, fcolor)

                End If
                End Using
            Catch ex As Exception
                LogData("RenderCellText1", ex)
            End Try

        Catch ex As Exception
            LogData("RenderCellText", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Paints every part except the content foreground, then draws the text itself. Setting Handled
    ''' stops the grid from painting the cell again.
    ''' </summary>
    Private Sub dgvGroupusers_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dgvGroupusers.CellPainting
        e.Paint(e.CellBounds, (DataGridViewPaintParts.ContentBackground Or (DataGridViewPaintParts.Background Or (DataGridViewPaintParts.Focus _
          Or (DataGridViewPaintParts.SelectionBackground Or (DataGridViewPaintParts.Border Or DataGridViewPaintParts.ErrorIcon))))))
        Try
            RenderCellText(Color.Black, Color.Gray, e, sender, False)
            e.Handled = True

        Catch ex As Exception
        End Try
    End Sub
    Private Sub dgvGUsers_CellMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvGUsers.CellMouseDoubleClick
        MoveItemsToGroupUsers()
        dgvGroupusers.Sort(CType(New ListViewSorter(), System.Collections.IComparer))
        dgvGroupusers.Refresh()
    End Sub

    Private Sub dgvGUsers_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dgvGUsers.CellPainting
        e.Paint(e.CellBounds, (DataGridViewPaintParts.ContentBackground Or (DataGridViewPaintParts.Background Or (DataGridViewPaintParts.Focus _
          Or (DataGridViewPaintParts.SelectionBackground Or (DataGridViewPaintParts.Border Or DataGridViewPaintParts.ErrorIcon))))))
        Try
            RenderCellText(Color.Black, Color.Gray, e, sender, False)
            e.Handled = True
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Up and Down move the selection by one row and scroll it into view, and Escape closes the
    ''' form. Any other key clears the selection and jumps to the first row that starts with that
    ''' key's letter; for example, pressing K selects the first name beginning with k or K. Any
    ''' exception is swallowed.
    ''' </summary>
    Private Sub dgvGUsers_KeyDown(sender As Object, e As KeyEventArgs) Handles dgvGUsers.KeyDown
        Try
            If (e.KeyCode <> Keys.ControlKey) Then
                Dim idx As Integer
                Select Case e.KeyCode
                    Case Keys.Escape
                        Me.Close()
                    Case Keys.Down
                        If (dgvGUsers.SelectedRows(0).Index < dgvGUsers.RowCount - 1) Then
                            idx = dgvGUsers.SelectedRows(0).Index
                            dgvGUsers(0, idx + 1).Selected = True
                            dgvGUsers(0, idx).Selected = False
                        End If
                        If Not dgvGUsers(0, idx + 1).Displayed Then
                            dgvGUsers.FirstDisplayedScrollingRowIndex = idx
                            dgvGUsers.Refresh()
                        End If
                        e.Handled = True
                        Return
                    Case Keys.Up
                        If (dgvGUsers.SelectedRows(0).Index > 0) Then
                            idx = dgvGUsers.SelectedRows(0).Index
                            dgvGUsers(0, idx - 1).Selected = True
                            dgvGUsers(0, idx).Selected = False
                        End If
                        If Not dgvGUsers(0, idx - 1).Displayed Then
                            dgvGUsers.FirstDisplayedScrollingRowIndex = idx - 1
                            dgvGUsers.Refresh()
                        End If
                        e.Handled = True
                        Return
                End Select

                dgvGUsers.Focus()
                dgvGUsers.ClearSelection()

                ' For the A to Z keys, Chr of the key code gives the letter, and the comparison
                ' ignores case.
                Dim ilhs As DataGridViewRow = _
                    (From r As DataGridViewRow In dgvGUsers.Rows.Cast(Of DataGridViewRow)()
                     Where r.Cells(0).Value.ToString().StartsWith(UCase(Chr(e.KeyCode)),
                                                                 StringComparison.OrdinalIgnoreCase)).FirstOrDefault()
                ' With no match, nothing is left selected.
                If ilhs Is Nothing Then
                    Return
                End If
                ilhs.Selected = True
                dgvGUsers.FirstDisplayedScrollingRowIndex = ilhs.Index
                dgvGUsers.Refresh()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same keyboard behaviour as the available grid, except that Up and Down do not scroll.
    ''' </summary>
    Private Sub dgvGroupusers_KeyDown(sender As Object, e As KeyEventArgs) Handles dgvGroupusers.KeyDown
        Try
            If (e.KeyCode <> Keys.ControlKey) Then
                Select e.KeyCode
                    Case Keys.Escape
                        Me.Close()
                    Case Keys.Down
                        If (Me.dgvGroupusers.SelectedRows(0).Index < Me.dgvGroupusers.RowCount - 1) Then
                            Dim idx As Integer = Me.dgvGroupusers.SelectedRows(0).Index
                            Me.dgvGroupusers(0, idx + 1).Selected = True
                            Me.dgvGroupusers(0, idx).Selected = False
                        End If
                        e.Handled = True
                        Return
                    Case Keys.Up
                        If (Me.dgvGroupusers.CurrentRow.Index > 0) Then
                            Dim idx As Integer = Me.dgvGroupusers.SelectedRows(0).Index
                            Me.dgvGroupusers(0, idx - 1).Selected = True
                            Me.dgvGroupusers(0, idx).Selected = False
                        End If
                        e.Handled = True
                        Return
                End Select

                Me.dgvGroupusers.Focus()

                Me.dgvGroupusers.ClearSelection()
                Dim ilhs2 As DataGridViewRow = _
                    (From r As DataGridViewRow In Me.dgvGroupusers.Rows.Cast(Of DataGridViewRow)()
                     Where r.Cells(0).Value.ToString().StartsWith(UCase(Chr(e.KeyCode)),
                                                                 StringComparison.OrdinalIgnoreCase)).FirstOrDefault()
                ilhs2.Selected = True
                Me.dgvGroupusers.FirstDisplayedScrollingRowIndex = ilhs2.Index
                Me.dgvGroupusers.Refresh()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Attached in Load and detached in FormClosed. Escape in the name box closes the form.
    ''' </summary>
    Private Sub txtCusGroup_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Moves every available row, then re-sorts the selected grid, because the moved rows were
    ''' appended at its end.
    ''' </summary>
    Private Sub lblAddAllUsers_Click(sender As Object, e As EventArgs) Handles lblAddAllUsers.Click
        MoveAllItemsToGroupUsers()
        dgvGroupusers.Sort(CType(New ListViewSorter(), System.Collections.IComparer))
        dgvGroupusers.Refresh()
    End Sub

    ''' <summary>
    ''' Moves back every row that may leave, then re-sorts the available grid.
    ''' </summary>
    Private Sub lblRemoveAllUsers_Click(sender As Object, e As EventArgs) Handles lblRemoveAllUsers.Click
        MoveAllItemsToUsers()
        dgvGUsers.Sort(CType(New ListViewSorter(), System.Collections.IComparer))
        dgvGroupusers.Refresh()

    End Sub

    Private Sub lblCancelSettings_CursorChanged(sender As Object, e As EventArgs) Handles lblCancelSettings.CursorChanged

    End Sub

    ''' <summary>
    ''' Sets every row of the grid to the given visibility. SelectList uses it to hide all rows
    ''' before showing the matches.
    ''' </summary>
    Private Sub ResetVisibleRows(ByVal dgv As DataGridView, ByVal visible As Boolean)
        Try
            For rc As Integer = 0 To dgv.Rows.Count - 1
                dgv.Rows(rc).Visible = visible
            Next

        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub
    ''' <summary>
    ''' Filters the grid to rows whose lowercase text starts with the query or contains a word
    ''' starting with it. Example: the query an shows Anna Lee and Mary Ann but not Joanna. An empty
    ''' query matches every row, since every string starts with the empty string.
    ''' </summary>
    Private Sub SelectList(ByVal dgv As DataGridView, ByVal matched As String)
        Try

            ResetVisibleRows(dgv, False)
            matched = LCase(matched)
            Dim matchWord As String = " " & matched

            For i As Integer = 0 To dgv.Rows.Count - 1
                Dim rowText As String = dgv(0, i).Value.ToString().ToLower()

                If rowText.StartsWith(matched) OrElse rowText.Contains(matchWord) Then
                    dgv.Rows(i).Visible = True
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The watermark is the box's placeholder text, so it is not treated as a search.
    ''' </summary>
    Private Sub txtSearchAvailableUser_TextChanged(sender As Object, e As EventArgs)
        Try

            If txtSearchAvailableUser.TBox.Text = txtSearchAvailableUser.WaterMarkText Then
                Exit Sub
            End If
            SelectList(dgvGUsers, txtSearchAvailableUser.TBox.Text)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub txtSearchSelectedUser_TextChanged(sender As Object, e As EventArgs)
        Try

            If txtSearchSelectedUser.TBox.Text = txtSearchSelectedUser.WaterMarkText Then
                Exit Sub
            End If
            SelectList(dgvGroupusers, txtSearchSelectedUser.TBox.Text)
        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Lets the user pick an image and previews it in frmPhoto, resized to fit 413 by 423 and
    ''' centred in its panel. The final bitmap comes back through frmPhoto.SetImage. A Tag of 1
    ''' marks a new picture for SaveChatRoomPhoto.
    ''' </summary>
    Private Sub lblChangePhoto_Click(sender As Object, e As EventArgs) Handles lblChangePhoto.Click
        Try
            With ofdPhoto
                .FileName = String.Empty
                .Filter = "Image files (*.jpg, *.jpeg, *.jpe, *.jfif, *.png) | *.jpg; *.jpeg; *.jpe; *.jfif; *.png"
                .Title = "Select Photo"
                .RestoreDirectory = True
                Dim result As DialogResult = .ShowDialog()
                ' An untouched Tag becomes empty. A cancel keeps an earlier pick or clear.
                If pctPhoto.Tag Is Nothing Then pctPhoto.Tag = String.Empty
                If result = DialogResult.OK Then
                    pctPhoto.Tag = "1"
                    Dim intWidth As Integer = 413
                    Dim intHeight As Integer = 423
                    Dim myImage As Image = OM.Common.Modcommon.ImageFromFile(.FileName)
                    Dim bmap As Image = frmPhoto.ResizeImage(.FileName, myImage, New Size(intWidth, intHeight), True, False)

                    frmPhoto.picSelectPhoto.Width = intWidth
                    frmPhoto.picSelectPhoto.Height = intHeight
                    frmPhoto.picSelectPhoto.Image = bmap

                    frmPhoto.picSelectPhoto.Location = New Point((frmPhoto.pnlPhoto.Width - frmPhoto.picSelectPhoto.Width) / 2,
                                             (frmPhoto.pnlPhoto.Height - frmPhoto.picSelectPhoto.Height) / 2)
                    ' The handlers are attached just before the modal dialog opens and removed
                    ' when it closes, so each pick has exactly one of each.
                    AddHandler frmPhoto.SetImage, AddressOf OnSetImage
                    AddHandler frmPhoto.FormClosed, AddressOf OnRemovePhotoHandler
                    frmPhoto.ShowDialog()
                    frmPhoto.BringToFront()
                End If
            End With
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Receives the bitmap from frmPhoto. The image file itself is written only when the room is
    ''' saved.
    ''' </summary>
    Private Sub OnSetImage(bmap As Bitmap)
        Try
            pctPhoto.Image = bmap
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Detaches both frmPhoto handlers once the dialog closes.
    ''' </summary>
    Private Sub OnRemovePhotoHandler(sender As Object, e As FormClosedEventArgs)
        Try
            RemoveHandler frmPhoto.SetImage, AddressOf OnSetImage
            RemoveHandler frmPhoto.FormClosed, AddressOf OnRemovePhotoHandler
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A Tag of 2 tells SaveChatRoomPhoto and SubmitChatRoomForm that the photo was cleared.
    ''' </summary>
    Private Sub lblClearPhoto_Click(sender As Object, e As EventArgs) Handles lblClearPhoto.Click
        Try
            pctPhoto.Tag = "2"
            pctPhoto.Image = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The four add and remove labels turn blue on hover and back to black when the mouse leaves.
    ''' </summary>
    Private Sub lblAddAllUsers_MouseHover(sender As Object, e As EventArgs) Handles lblRemoveAllUsers.MouseHover,
        lblRemove.MouseHover, lblAddAllUsers.MouseHover, lblAdd.MouseHover
        DirectCast(sender, Label).ForeColor = Color.Blue
    End Sub

    Private Sub lblAddAllUsers_MouseLeave(sender As Object, e As EventArgs) Handles lblRemoveAllUsers.MouseLeave,
        lblRemove.MouseLeave, lblAddAllUsers.MouseLeave, lblAdd.MouseLeave
        DirectCast(sender, Label).ForeColor = Color.Black
    End Sub

End Class
