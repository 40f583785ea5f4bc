' Runs one dialog in three modes chosen by constructor flags: editing a custom group, creating or
' editing a chat room, or choosing users to invite into or remove from an open group chat tab.
' Selected users live in SearchUserBox and are read back through GetSelectedUserIDs or
' SelectedUsers. A custom group save goes SaveGroup, then AddCustomGroupToDB or
' EditCustomGroupInDB, then AddCustomGroupToServer, whose reply arrives in
' AddCustomGroupResponseFromServer. A chat room save goes SaveChatRoom, CreateRoom,
' PresenceCallback, SubmitChatRoomForm and finally SubmitChatRoomFormResult, which writes the
' local database, updates the grids and saves the photo. Those steps share _roomKey, _chatroomid,
' _lvwEdit and the photo state kept in pctPhoto.Tag.
Imports System.Text
Imports OM.Common
Imports OM.OMDB.DTO
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports OM.User
Imports OM.Common.ImageHelper
Imports System.IO
Imports OM.Plugin
Imports System.Globalization

''' <summary>
''' The mode comes from _cgroups and _chattroom; when both are False the form is in choose-users
''' mode for the group chat tab keyed by _chattkey.
''' </summary>
Public Class frmCustomGroupsNew
    Inherits CustomGroupMaster

    Private _removeuser As Boolean

    ''' <summary>
    ''' customgroup and chatrooms select the mode. A non-empty EditRoomName together with chatroomid
    ''' makes Load open an existing room for editing. addofflineusergc lets busy and mobile users be
    ''' prefilled in choose-users mode.
    ''' </summary>
    Public Sub New(ByVal customgroup As Boolean, ByVal chatrooms As Boolean, Optional ByVal chatkey As String = "",
                   Optional ByVal EditRoomName As String = "", Optional ByVal chatroomid As Integer = 0,
                   Optional mnuchatroom As Boolean = False,
                   Optional addofflineusergc As Boolean = True, Optional ByVal removeuser As Boolean = False)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Me.DoubleBuffered = True
        DoubleBufferedToAllControls(Me)
        _removeuser = removeuser
        _cgroups = customgroup
        _chattroom = chatrooms
        ' Only chat rooms have a photo, so other modes hide the photo panel and shrink pnlTop to
        ' the height of the name row.
        If chatrooms = False Then
            pnlPhotoTop.Visible = False
            pnlTop.Height = pnlNameTop.Height
        End If
        _chattkey = chatkey
        _editroomname = EditRoomName
        _mnuchatroom = mnuchatroom
        _chatroomid = chatroomid
        _addofflineuseringc = addofflineusergc

        Icon = My.Resources.GCicon1
        SearchUserBox.ShowUsersCountInGroup = False
        SearchUserBox.ShowGroupInSearch = False
        SearchUserBox.IsShowRole = _chattroom

        ' Only choose-users mode tracks removed users, because lblCancelSettings_Click later turns
        ' each removed user into a RemoveUser call on the chat tab.
        If Not _chattroom AndAlso Not _cgroups Then SearchUserBox.WantRemovedUsers = True

        ' The height starts from the designer value and loses the hidden panels. In choose-users
        ' mode pnlTop already has the name row height (set above), so that height and
        ' pnlPhotoTop's height are both subtracted. A custom group loses only pnlPhotoTop.
        Dim h As Short = CShort(Height)

        If Not _cgroups AndAlso Not _chattroom Then
            lblTitle.Text = ChangeLanguageForText("Choose Users - " & PRODUCT_NAME)
            pnlTop.Visible = False
            lblSaveSettings.Visible = False
            ' In this mode the label reads Ok because clicking it commits the invitations and
            ' removals before closing.
            lblCancelSettings.Text = ChangeLanguageForText("Ok")
            pnlCenter.Padding = New Padding(pnlCenter.Padding.Left, pnlCenter.Padding.Top + 5, pnlCenter.Padding.Right, pnlCenter.Padding.Bottom)
            h -= CShort(pnlTop.Height)

        End If

        If Not _chattroom Then
            h -= CShort(pnlPhotoTop.Height)
        End If

        Height = h
        ' Chat room mode replaces the title, label text and icons, and gives the window its own
        ' taskbar entry.
        If _chattroom Then

            lblOMicon.Image = My.Resources.hash_dark_18
            lblTitle.Text = ChangeLanguageForText("Chat Room - " & PRODUCT_NAME)
            lblGroupName.Text = ChangeLanguageForText("Chat Room") & " "
            ShowInTaskbar = True
            Icon = My.Resources.hash_16
        End If
        If _cgroups Then
            lblGroupName.Text = ChangeLanguageForText("Group Name") & " "
        End If
    End Sub

    ''' <summary>
    ''' Leaves the designer text in place for English. For other languages it relabels the controls,
    ''' and because Load runs after the constructor, the title set in the constructor is replaced
    ''' here.
    ''' </summary>
    Private Sub ChangeLanguage()
        Try
            If OM_LANGUAGE.Equals("English") = True Then
                Return
            Else
                lbldispPhoto.Text = ChangeLanguageForText("Photo") & ":"
                lblTitle.Text = ChangeLanguageForText("Groups") & " - " & "LANVELIN Live Help"
                lblSelectedUsers.Text = ChangeLanguageForText("Users")
                lblSaveSettings.Text = ChangeLanguageForText("Save")
                If _cgroups = False AndAlso _chattroom = False Then
                    lblCancelSettings.Text = ChangeLanguageForText("Ok")
                Else
                    lblCancelSettings.Text = ChangeLanguageForText("Cancel")
                End If
                SearchUserBox.WaterMarkText = ChangeLanguageForText("Add User")
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#Region "Load"

    ''' <summary>
    ''' The signed-in user, read in Load; SaveChatRoom and SubmitChatRoomForm need it to be set
    ''' first.
    ''' </summary>
    Private _currentUser As UserInfo

    ''' <summary>
    ''' The settings-screen list row being edited. A successful save removes it and adds a rebuilt
    ''' row that copies its id columns.
    ''' </summary>
    Private _lvwEdit As ListViewItem

    ''' <summary>
    ''' Set to True only for as long as a validation message box is open.
    ''' </summary>
    Private _close As Boolean
    Private _cgroups As Boolean = False
    Private _chattroom As Boolean = False
    Private _mnuchatroom As Boolean = False
    Private _chattkey As String
    Private _editroomname As String = String.Empty
    Private _chatroomid As Integer = 0
    ''' <summary>
    ''' The local custom group id. A value above zero makes SaveGroup edit an existing group instead
    ''' of adding one.
    ''' </summary>
    Private _editID As Long


    ''' <summary>
    ''' The room's bare JID. It is loaded from the database when editing, or generated by CreateRoom
    ''' for a new room, and every later step addresses the room by it.
    ''' </summary>
    Private _roomKey As String
    ''' <summary>
    ''' The room name before editing, which frmUsers.EditChatRoomsInGrid needs to find the existing
    ''' grid row.
    ''' </summary>
    Private _oldchatroom As String
    ''' <summary>
    ''' Defaults to True and falls back to True when the stored value is null. It is sent as the
    ''' notify attribute of the configuration IQ.
    ''' </summary>
    Private _isNotificationEnabled As Boolean? = True

    Private _addofflineuseringc As Boolean = False

    Private _removedUsers As List(Of String) = New List(Of String)

    Private Sub frmCustomGroups_Deactivate(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Deactivate

    End Sub

    ''' <summary>
    ''' In chat room mode this clears frmUsers' reference to the form, so frmUsers no longer points
    ''' at a disposed window.
    ''' </summary>
    Private Sub frmCustomGroups_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles MyBase.FormClosed
        If _chattroom Then frmUsers.FrmCusgroup = Nothing
        Hide()
        Dispose(True)
    End Sub
    ''' <summary>
    ''' This works only because Load sets KeyPreview, which lets the form see Escape before the
    ''' focused control does.
    ''' </summary>
    Private Sub frmCustomGroups_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = Keys.Escape Then
            Close()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Busy users get the offline image, and every status other than online, mobile and busy gets
    ''' the idle image.
    ''' </summary>
    Private Function GetStatusImage(ByVal guser As LUser) As Image

        Dim img As Image

        If guser.UserStatus = UserStatus.Online_A Then
            img = My.Resources.user_online_new
        ElseIf guser.UserStatus = UserStatus.Mobile Then
            img = GetMobileStatusImage()
        ElseIf guser.UserStatus = UserStatus.Busy Then
            img = My.Resources.useroffline1
        Else
            img = My.Resources.useridle2
        End If

        Return img

    End Function


    Private Sub LoadCurrentUserName()

    End Sub
    ''' <summary>
    ''' Load runs the language pass and the layout setup first, then fills the user box according to
    ''' the mode.
    ''' </summary>
    Private Sub frmCustomGroups_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Try
            ChangeLanguage()
            Me.KeyPreview = True
            pctPhoto.Size = New Size(120, 120)

            AddHandler SearchUserBox.UsersCount, AddressOf SetUsersCount
            ' The user snapshot is sorted by name, so prefilled users appear alphabetically.
            Dim l As List(Of UserInfo) = (From u In UserCollection.GetUsers() Order By u.Name Select u).ToList()


            _currentUser = UserServices.GetCurrentUser()

            Me.HideMinMaxButton()

            ' Positions the search popup below the title, users label and padding. It adds
            ' pnlTop's height when that panel is visible, otherwise pnlCenter's top padding, which
            ' choose-users mode raised by 5 in the constructor.
            SearchUserBox.ParentXLocation = CShort(lblTitle.Height + lblSelectedUsers.Height + pnlSelectedUsers.Padding.Top - 8 +
                                                   CInt(IIf(pnlTop.Visible, pnlTop.Height, pnlCenter.Padding.Top)))

            If _chattroom Then
                LoadCurrentUserName()
                ' A non-empty room name means edit. The room key is read before EditChatRoom,
                ' which loads it again together with the name, photo and members.
                If _editroomname IsNot Nothing AndAlso (_editroomname.Trim.Equals("") = False) Then

                    Dim c As OM.OMDB.DTO.ChatRoom = OMDB.GetChatRoom(Me._chatroomid)

                    If c IsNot Nothing Then
                        _roomKey = c.GetRoomKey
                    End If

                    EditChatRoom()
                End If
                txtCusGroup.Focus()
            Else
                txtCusGroup.Focus()
#Region "Adding user to the Form from Chat TABS"
                ' Choose-users mode prefills the box with users who are already members of the
                ' open group chat tab.
                If _cgroups = False Then
                    Dim ChatForm As ChatMaster
                    Dim Arg As ExtendsChatArgs
                    If ICHAT_TABS.IsGroupChatFormExsits(_chattkey) Then
                        ChatForm = ICHAT_TABS.GetGroupChatForm(_chattkey)
                        Arg = ICHAT_TABS.GetExtendsArg(ChatForm, _chattkey)
                    End If
                    Dim Body As Boolean = ICHAT_TABS.CheckBodyChat(ChatForm, Arg.Key)
                    For Each listUser In l
                        ' The current user and hidden users are skipped. If offline users are not
                        ' allowed, busy users are skipped too, and so are mobile users unless
                        ' mobile counts as online. For example, a Mobile user is left out when
                        ' both DISPLAY_MOBILE_STATUS_ONLINE and _addofflineuseringc are False.
                        If Not ExClient.Client.UserId = listUser.UserId AndAlso
                            CheckHideUser(listUser.UserId, listUser.Groupname) <> True AndAlso
                            (_addofflineuseringc OrElse
                            (listUser.UserStatus <> UserStatus.Busy AndAlso (DISPLAY_MOBILE_STATUS_ONLINE OrElse listUser.UserStatus <> UserStatus.Mobile))) Then

                            ' Only users that the tab already lists are added, and Body is passed
                            ' as canDelete, so it decides whether they can be removed from the
                            ' box.
                            If ICHAT_TABS.FindGroupUserIndex(ChatForm, Arg, listUser.Name) > -1 Then
                                AddUserToGrid(listUser.UserId, , Body)
                            End If

                        End If
                    Next

                    SearchUserBox.Focus()
                    SetUsersCount()
#End Region

                End If
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub



    ''' <summary>
    ''' Passes the name and optional id straight to OMDB.CheckChatRoom. New rooms use the default id
    ''' of -1.
    ''' </summary>
    Private Function ChatRoomExists(ByVal gname As String, Optional ByVal gid As Integer = -1) As Boolean
        If OMDB.CheckChatRoom(gname, gid) Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Checks, in order, that the name is not empty, that it is not a duplicate, and that at least
    ''' one individual user is selected. CreateRoom then starts the asynchronous server exchange;
    ''' nothing is written locally until SubmitChatRoomFormResult runs.
    ''' </summary>
    Private Sub SaveChatRoom()
        Try
            If txtCusGroup.TBox.Text.Trim.Equals("") Then
                _close = True
                MsgBox(ChangeLanguageForText("Please enter chat room name"), , PRODUCT_NAME)
                txtCusGroup.Focus()
                _close = False
                Exit Sub
            End If

            ' A new room checks the name alone. An edit also passes _chatroomid to the existence
            ' check.
            If _editroomname.Trim.Equals("") Then
                If ChatRoomExists(txtCusGroup.TBox.Text) Then
                    _close = True
                    MsgBox(ChangeLanguageForText("Chat Room already exists in server"), , PRODUCT_NAME)
                    txtCusGroup.Focus()
                    _close = False
                    Exit Sub
                End If
            Else
                If ChatRoomExists(txtCusGroup.TBox.Text, _chatroomid) Then
                    _close = True
                    MsgBox(ChangeLanguageForText("Chat Room already exists in server"), , PRODUCT_NAME)
                    txtCusGroup.Focus()
                    _close = False
                    Exit Sub
                End If
            End If

            ' Only individual users count here, so a selection made up only of groups is rejected
            ' with the same message as an empty one.
            Dim userids As List(Of Long) = GetSelectedUserIDs()
            If userids.Count = 0 Then
                _close = True
                MsgBox(ChangeLanguageForText("Please add users"), , PRODUCT_NAME)
                _close = False
                Exit Sub
            End If

            CreateRoom()

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' pctPhoto.Tag drives this method: "1" means a new photo was chosen, "2" means the photo was
    ''' cleared, and empty or Nothing means no change. It must run after AddChatRoomToDB, because it
    ''' reads and updates the room's photo record through _roomKey.
    ''' </summary>
    Private Sub SaveChatRoomPhoto()
        Try
            If pctPhoto.Tag IsNot Nothing Then

                Dim OriginalFile As String
                Dim SmallImagePath As String

                ' The previous photo's full and small paths are captured only when a change was
                ' made and a photo exists, so that the files can be deleted at the end.
                If Not String.IsNullOrEmpty(CStr(pctPhoto.Tag)) Then

                    Dim OldFilePath As String = Modcommon.OMDB.GetChatRoomPhoto(_roomKey)

                    If OldFilePath IsNot Nothing Then
                        OriginalFile = Path.Combine(Modcommon.CHATROOM_PHOTO_PATH, OldFilePath)
                        SmallImagePath = Path.Combine(Modcommon.CHATROOM_PHOTO_SMALL_PATH, OldFilePath)
                    End If
                End If


                Dim ChatroomPhotoPath As String = Path.Combine(Modcommon.CHATROOM_PHOTO_PATH, "ChatroomPhoto.jpg")

                If pctPhoto.Tag = "1" Then

                    ' Save original photo.
                    DeleteFile(ChatroomPhotoPath)

                    ' The image is resized to PROFILE_SIZE only when both its width and height
                    ' exceed it; otherwise it is saved at its own size.
                    If pctPhoto.Image.Width > PROFILE_SIZE And pctPhoto.Image.Height > PROFILE_SIZE Then
                        Dim bmap As New Bitmap(pctPhoto.Image)
                        ImageHelper.Resize(bmap, CInt(PROFILE_SIZE), CInt(PROFILE_SIZE), ChatroomPhotoPath)
                    Else
                        pctPhoto.Image.Save(ChatroomPhotoPath)
                    End If

                    ' The name is "C", then the user id, then month, day, 12-hour hour, minute and
                    ' second. File.Copy does not overwrite, so an existing name throws, and the
                    ' catch logs it and ends the save.
                    Dim filename As String = String.Format("C{0}{1}.jpg", ExClient.Client.UserId, Now.ToString("MMddhhmmss", CultureInfo.InvariantCulture))
                    Dim fileNamePath As String = Path.Combine(Modcommon.CHATROOM_PHOTO_PATH, filename)
                    File.Copy(ChatroomPhotoPath, fileNamePath)

                    ' Save small photo
                    Dim photoPath1 As String = Path.Combine(Modcommon.CHATROOM_PHOTO_SMALL_PATH, filename)
                    DeleteFile(photoPath1)
                    ' The small copy is built from the new file name, and the database and the
                    ' SetRoomPhoto event both refer to that same name.
                    Dim img = RoomProfileHelper.SaveRoomSmallPhoto(filename)

                    Modcommon.OMDB.UpdateChatRoomPhoto(_roomKey, filename)

                    EventHandlers.RaiseSetRoomPhoto(_roomKey, img, photoPath1)
                    RoomProfileHelper.SendProfileAsFile(_roomKey, fileNamePath)

                ElseIf pctPhoto.Tag = "2" Then
                    Dim r = RecentCollection.GetRecent(_roomKey)
                    If r IsNot Nothing Then
                        r.cellImg = My.Resources.c_hash
                    End If
                    Modcommon.OMDB.UpdateChatRoomPhoto(_roomKey, String.Empty)
                    EventHandlers.RaiseSetRoomPhoto(_roomKey, Nothing, HtmlHelper.EmbedImageToSourcePath(My.Resources.c_hash, "c_hash.png"))
                End If

                ' Removes the temporary working file and, when they were captured above, the
                ' previous room photo and its small copy.
                DeleteFile(ChatroomPhotoPath)
                DeleteFile(OriginalFile)
                DeleteFile(SmallImagePath)

            End If

        Catch ex As Exception
            LogData("SaveChatRoomPhoto", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks that the name is not empty and that at least one individual user is selected, then
    ''' sends the save to the server. The form stays open until AddCustomGroupResponseFromServer
    ''' receives the reply.
    ''' </summary>
    Private Sub SaveGroup()
        Try

            frmMain.GetSettingsScreen()

            If txtCusGroup.TBox.Text.Trim.Equals("") Then
                _close = True
                MsgBox(ChangeLanguageForText("Please enter group name"), , PRODUCT_NAME)
                txtCusGroup.Focus()
                _close = False
                Exit Sub
            End If

            Dim userids As List(Of Long) = GetSelectedUserIDs()
            If userids.Count = 0 Then
                _close = True
                MsgBox(ChangeLanguageForText("Please add users"), , PRODUCT_NAME)
                SearchUserBox.txtUser.Focus()
                _close = False
                Exit Sub
            End If

            ' Ids are joined with "|", so users 5 and 9 become "5|9".
            Dim selectedUserIDs As String = String.Join(Of Long)("|", userids.ToArray())

            ' Disables the save label until the server replies, so a second click cannot send a
            ' duplicate request.
            ShowLoadPic()

            If _editID > 0 Then EditCustomGroupInDB(txtCusGroup.TBox.Text, selectedUserIDs, _editID) _
            Else AddCustomGroupToDB(txtCusGroup.TBox.Text, selectedUserIDs)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first row whose text matches exactly (case-sensitive), or Nothing.
    ''' </summary>
    Private Function FinditemInListview(ByVal lsv As ListView, ByVal str As String) As ListViewItem
        Try
            For Each lvwItem As ListViewItem In lsv.Items
                If lvwItem.Text.Equals(str) Then Return lvwItem
            Next
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

#Region "Chat Room"

    ''' <summary>
    ''' Writes the room and its member list to the local database and returns the room DTO, or
    ''' Nothing if an exception is logged. The room id returned by AddChatRoom replaces _chatroomid.
    ''' </summary>
    Private Function AddChatRoomToDB(ByVal cgroupname As String) As OM.OMDB.DTO.ChatRoom

        Dim newRoom As New OM.OMDB.DTO.ChatRoom

        Try


            Dim sb As New StringBuilder
            Dim chatroomnotification As Boolean = True
            Dim leaveroom As Boolean = True
            Dim photokey As String = String.Empty

            ' A new room lists the current user as owner "O". An edit keeps their stored role and
            ' carries over the stored notification, leave-room and photo settings, so saving does
            ' not reset them.
            If _chatroomid = 0 Then ' Add
                sb.AppendFormat("{0}|{1};", _currentUser.UserId, "O")
            Else

                Dim c As OM.OMDB.DTO.ChatRoom = OMDB.GetChatRoom(Me._chatroomid)

                If c IsNot Nothing Then
                    chatroomnotification = c.ChatRoomNotification.GetValueOrDefault(chatroomnotification)
                    leaveroom = c.LeaveRoom.GetValueOrDefault(leaveroom)
                    photokey = c.PhotoKey
                End If

                Dim cu As ChatRoomUser = OMDB.GetChatRoomUser(_chatroomid, _currentUser.UserId)
                sb.AppendFormat("{0}|{1};", _currentUser.UserId, cu.Role)
            End If

            newRoom = New OM.OMDB.DTO.ChatRoom With {
                .ChatRoomID = _chatroomid,
                .ChatRoomName = cgroupname,
                .ChatRoomKey = _roomKey,
                .NewChatRoomName = cgroupname,
                .NewChatRoomKey = _roomKey,
                .UpdatedDate = Now,
                .ChatRoomNotification = chatroomnotification,
                .LeaveRoom = leaveroom,
                .PhotoKey = photokey
            }

            _chatroomid = OMDB.AddChatRoom(newRoom)

            Dim l As List(Of SearchUser) = SearchUserBox.SelectedUsers.ToList()
            If l IsNot Nothing Then
                ' The current user is skipped because they are already first in the list. With
                ' current user 7 and selected users 12 (M) and 15 (A), the text becomes
                ' "7|O;12|M;15|A;" before the trim below.
                For Each selectedUser As SearchUser In l
                    If Modcommon.UserID(selectedUser.UserKey) <> _currentUser.UserId Then ' prevent to add the same user again : probably added when he created the room
                        sb.AppendFormat("{0}|{1};", UserID(selectedUser.UserKey), selectedUser.Role)
                    End If
                Next
            End If

            ' Drops the trailing semicolon left by the last entry.
            If sb.Length > 1 Then sb.Remove(sb.Length - 1, 1)

            OMDB.AddChatRoomUsers(_chatroomid, sb.ToString(), False)

            Return newRoom

        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' An empty body means success; any other body is the server's error text and is shown while
    ''' the form stays open. On success the settings list is updated and the form closes.
    ''' </summary>
    Public Sub AddCustomGroupResponseFromServer(ByVal m As protocol.client.Message)
        Try

            HideLoadPic()

            If String.IsNullOrEmpty(m.Body) = True Then

                Dim f As frmSettings = frmMain.GetSettingsScreen()

                If f IsNot Nothing Then
                    Dim item As New ListViewItem
                    item.Text = txtCusGroup.TBox.Text
                    ' An edit replaces the old row and keeps its id column. A new group's id is
                    ' looked up by name, so the local database must already contain the group when
                    ' the reply arrives.
                    If _lvwEdit IsNot Nothing Then
                        item.SubItems.Add(_lvwEdit.SubItems(1).Text)
                        f.lsvCustomGroup.Items.Remove(_lvwEdit)
                        f.lsvCustomGroup.Items.Add(item)
                    Else
                        Dim gserverid As Long = OMDB.GetCustomGroupIDByName(txtCusGroup.TBox.Text)
                        f.lsvCustomGroup.Items.Add(item)
                        item.SubItems.Add(gserverid)
                    End If
                    f.AdjustListViewWidth(f.lsvCustomGroup)
                End If

                ' The favourites view is refreshed only when it is the view currently shown.
                If SHOW_FAVOURITE_USERS AndAlso Not RECENT_TAB_SELECTED AndAlso Not ALL_USERS_TAB_SELECTED Then
                    frmUsers.ShowFavouriteUsers(True)
                End If

                Me.Close()
                Return

            Else

                MessageBox.Show(Me, m.Body, PRODUCT_NAME)

            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The callback is registered under a unique task id before sending, so the reply can be routed
    ''' back. Entries are split into numeric and non-numeric lists: "5|9|Sales" gives "5,9" and
    ''' "Sales". SaveGroup passes only user ids, so its second list is always empty.
    ''' </summary>
    Private Sub AddCustomGroupToServer(ByVal serverCustomGroupID As Long, ByVal cGroupName As String, ByVal cUsers As String)
        Try
            Dim asktaskid As String = GetUniqueAlphaNumericID()
            ToDoDelegateArgTask.Add(asktaskid, New TaskArgDelegate(AddressOf AddCustomGroupResponseFromServer))

            Dim sbUsers As New StringBuilder
            Dim sbUsers1 As New StringBuilder
            Dim tokens As String() = cUsers.Split("|"c)
            For Each item As String In tokens
                If IsNumeric(item) = True Then
                    sbUsers.AppendFormat("{0},", item)
                Else
                    sbUsers1.AppendFormat("{0},", item)
                End If
            Next

            If sbUsers.Length > 0 Then
                sbUsers.Remove(sbUsers.Length - 1, 1)
            End If

            If sbUsers1.Length > 0 Then
                sbUsers1.Remove(sbUsers1.Length - 1, 1)
            End If


            CustomGroupHelper.AddCustomGroupToServer(asktaskid, serverCustomGroupID, cGroupName, False, sbUsers.ToString(), sbUsers1.ToString(), "")

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AddCustomGroupToDB(ByVal cGroupName As String, ByVal cUsers As String)
        Try
            ' A server id of 0 marks the group as new.
            AddCustomGroupToServer(0, cGroupName, cUsers)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub EditCustomGroupInDB(ByVal cGroupName As String, ByVal cUsers As String, ByVal cGroupID As Long)
        Try
            ' Edits are sent under the server's id for the group, which is looked up from the
            ' local id.
            Dim serverCustomGroupID = OMDB.GetServerCustomGroupID(cGroupID)
            AddCustomGroupToServer(serverCustomGroupID, cGroupName, cUsers)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads an existing room into the form: name, photo (when the file exists), notification flag
    ''' and every member except the current user, each with their stored role. If no settings row is
    ''' selected, the failure is ignored and _lvwEdit keeps its value.
    ''' </summary>
    Public Sub EditChatRoom()

        Dim f As frmSettings = frmMain.GetSettingsScreen()

        Try
            Try
                _lvwEdit = f.lsvChatRooms.SelectedItems(0)
            Catch ex As Exception
            End Try


            Dim room As OM.OMDB.DTO.ChatRoom = OMDB.GetChatRoom(Me._chatroomid)

            If room IsNot Nothing Then
                _roomKey = room.GetRoomKey
                _oldchatroom = room.GetRoomName
                txtCusGroup.TBox.Text = room.GetRoomName
                If File.Exists(Path.Combine(Modcommon.CHATROOM_PHOTO_PATH, room.PhotoKey)) Then pctPhoto.Image = OM.Common.Modcommon.ImageFromFile(Path.Combine(Modcommon.CHATROOM_PHOTO_PATH, room.PhotoKey))
                _isNotificationEnabled = room.ChatRoomNotification
                If Not _isNotificationEnabled.HasValue Then _isNotificationEnabled = True
            End If

            Dim chatroomusers As List(Of ChatRoomUser) = OMDB.GetChatRoomUsers(Me._chatroomid)

            For Each roomUser As ChatRoomUser In chatroomusers
                If roomUser.ServerUserID <> ExClient.Client.UserId Then
                    AddUserToGrid(roomUser.ServerUserID, roomUser.Role, True) ' Set canDelete as true for chatroom page
                End If
            Next

            Me.BringToFront()
            SetUsersCount()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Lets the base class's OnEditCusGroup event open a group for editing.
    ''' </summary>
    Private Sub frmCustomGroups_OnEditCusGroup(ByVal customGroupId As Long, ByVal customGroupName As String) Handles Me.OnEditCusGroup
        Try
            EditCusGroup(customGroupId, customGroupName)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the group from the selected settings row: its text is the name and its second column
    ''' is the id. With no selection, the exception is logged and nothing is loaded.
    ''' </summary>
    Public Sub EditCusGroup()
        Dim f As frmSettings = frmMain.GetSettingsScreen()
        Try

            _lvwEdit = f.lsvCustomGroup.SelectedItems(0)
            Long.TryParse(CType(_lvwEdit.SubItems(1).Text, Integer), Me._editID)
            EditCusGroup(Me._editID, _lvwEdit.Text.Trim)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Entries with a group name are added as group boxes and the rest as users, all removable. Any
    ''' users already in the box stay there.
    ''' </summary>
    Public Sub EditCusGroup(ByVal customGroupId As Long, ByVal customGroupName As String)
        Dim f As frmSettings = frmMain.GetSettingsScreen()
        Try
            If f IsNot Nothing AndAlso f.lsvCustomGroup.SelectedItems.Count > 0 Then _lvwEdit = f.lsvCustomGroup.SelectedItems(0)
            Me._editID = customGroupId
            txtCusGroup.TBox.Text = customGroupName
            'DB
            Dim cgUsers = OMDB.GetCustomGroupUsers(CInt(Me._editID))

            For Each cgu In cgUsers
                If String.IsNullOrEmpty(cgu.GroupName) Then
                    AddUserToGrid(cgu.ServerUserID, , True)
                Else
                    AddGroupToGrid(cgu.GroupName)
                End If
            Next

            Me.BringToFront()
            SetUsersCount()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Save dispatches by mode. Choose-users mode hides this label and commits through
    ''' lblCancelSettings_Click instead.
    ''' </summary>
    Private Sub lblSaveSettings_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblSaveSettings.Click
        If _chattroom Then
            SaveChatRoom()
        Else
            SaveGroup()
        End If
    End Sub

    ''' <summary>
    ''' In choose-users mode, each selected user not yet in the chat tab is invited and each user
    ''' removed from the box is removed from the tab. In every mode the form closes, even if those
    ''' steps throw.
    ''' </summary>
    Private Sub lblCancelSettings_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblCancelSettings.Click
        Try
            If _cgroups = False AndAlso _chattroom = False Then
                Dim ChatTABS As ChatMaster = ICHAT_TABS.GetGroupChatForm(_chattkey)
                Dim Arg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(ChatTABS, _chattkey)
                Dim l As List(Of SearchUser) = SearchUserBox.SelectedUsers.ToList()
                If l IsNot Nothing Then
                    For Each s As SearchUser In l
                        Dim chatUser As OM.User.User = UserCollection.GetUser(CInt(UserID(s.UserKey)))
                        If chatUser IsNot Nothing AndAlso ICHAT_TABS.FindGroupUserIndex(ChatTABS, Arg, chatUser.Name) < 0 Then
                            ExtendsGroupChat.InviteUser(ChatTABS, Arg, chatUser.JKey, False)
                        End If
                    Next
                End If
                If SearchUserBox.RemovedUsers.Count > 0 Then
                    For Each removedUser As String In SearchUserBox.RemovedUsers
                        ExtendsGroupChat.RemoveUser(ChatTABS, Arg, removedUser)
                    Next
                End If
            End If
        Catch ex As Exception
        End Try
        Me.Close()
    End Sub

    ''' <summary>
    ''' An existing room reuses _roomKey. A new room gets a fresh key, stored before sending,
    ''' because SubmitChatRoomForm and the photo save address the room by it.
    ''' </summary>
    Private Sub CreateRoom()
        Try
            Dim roomPresence As Presence = New protocol.client.Presence()
            roomPresence.Id = OM.Packet.Id.GetNextId()

            Dim roomjid As Jid
            If _chatroomid > 0 Then
                roomjid = New Jid(_roomKey)
            Else
                roomjid = CreateRoomKey()
                _roomKey = roomjid.Bare
            End If

            ' The display name is used as the resource, which is the occupant nickname in
            ' multi-user chat presence.
            roomjid.Resource = ExClient.Client.Displayname
            roomPresence.To = roomjid
            roomPresence.SetAttribute("chatroom", "1")
            roomPresence.SetAttribute("chatroomname", txtCusGroup.TBox.Text)
            roomPresence.AddChild(New protocol.Element("x") With {.Namespace = "http://jabber.org/protocol/muc"})

            Me.ShowLoadPic()
            ' The grabber is keyed by the presence id, so the server's reply to this presence is
            ' routed to PresenceCallback.
            ExClient.Client.PresenceGrabber.Add(roomPresence.Id, AddressOf PresenceCallback, Nothing)
            ExClient.Client.Send(roomPresence)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the grabber entry so that later presences with the same id are not routed here. Any
    ''' error child is reported as a name conflict; otherwise the room configuration is submitted.
    ''' </summary>
    Private Sub PresenceCallback(ByVal sender As Object, ByVal pres As protocol.client.Presence, ByVal data As Object)
        Try
            pres.SetAttribute("received", "1")
            ExClient.Client.PresenceGrabber.Remove(pres.Id)

            If pres.SelectSingleElement("error") IsNot Nothing Then
                'Hide Loading pic and enable the save button.
                Me.HideLoadPic()
                MessageBox.Show(Me, ChangeLanguageForText("Chat Room already exists in server"), PRODUCT_NAME)
            Else
                SubmitChatRoomForm()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends an owner configuration form of type set for the room, listing the name, owners, admins
    ''' and members, and routes the reply to SubmitChatRoomFormResult.
    ''' </summary>
    Private Sub SubmitChatRoomForm()

        Try
            Dim roomIq As protocol.client.IQ = New protocol.client.IQ()
            roomIq.Id = OM.Packet.Id.GetNextId()
            roomIq.From = _currentUser.JKey
            roomIq.To = New Jid(_roomKey)
            roomIq.Type = OM.Packet.protocol.client.IqType.set
            roomIq.SetAttribute("dt", StringHelper.UTCFormatDate(Now))
            ' The notify flag goes out as a bit. A cleared photo sends an empty pkey so that the
            ' server drops the room photo.
            roomIq.SetAttribute("notify", Func.CBit(_isNotificationEnabled))

            If pctPhoto.Tag = "2" Then
                roomIq.SetAttribute("pkey", "")
            End If

            roomIq.Query = New protocol.Element("query") With {.Namespace = "http://jabber.org/protocol/muc#owner"}

            Dim xdata = New OM.Packet.protocol.x.Data()
            xdata.Type = OM.Packet.protocol.x.XDataFormType.submit

            Dim field = New OM.Packet.protocol.x.Field()
            field.Var = "FORM_TYPE"
            field.AddValue("http://jabber.org/protocol/muc#roomconfig")
            xdata.AddField(field)

            field = New OM.Packet.protocol.x.Field()
            field.Var = "muc#roomconfig_roomname"
            field.AddValue(txtCusGroup.TBox.Text)
            xdata.AddField(field)

            Dim cu As ChatRoomUser = OMDB.GetChatRoomUser(CInt(_chatroomid), _currentUser.UserId)

            ' The owner is the stored owner of an existing room. When none is found, or the room
            ' is new, the current user becomes the owner.
            Dim roomownerid As Long
            If Me._chatroomid > 0 Then
                roomownerid = OMDB.GetChatRoomOwnerUser(Me._chatroomid)
            End If

            If roomownerid = 0 Then
                roomownerid = ExClient.Client.UserId
            End If

            field = New OM.Packet.protocol.x.Field()
            field.Var = "muc#roomconfig_roomowners"
            field.AddValue(UserCollection.GetUser(CInt(roomownerid)).Key)
            xdata.AddField(field)

            field = New OM.Packet.protocol.x.Field()
            field.Var = "muc#roomconfig_roomadmins"
            ' Admins are the selected users with role "A". The current user is added from their
            ' stored role, because the selection box never contains them.
            Dim l = (From u In SearchUserBox.SelectedUsers Where u.Role = "A" Select u).ToList()
            If l IsNot Nothing Then
                For Each admin As SearchUser In l
                    field.AddValue(UserCollection.GetUser(CInt(UserID(admin.UserKey))).Key)
                Next
            End If
            If cu IsNot Nothing AndAlso cu.Role = "A" Then field.AddValue(UserCollection.GetUser(CInt(cu.ServerUserID)).Key)
            xdata.AddField(field)

            field = New OM.Packet.protocol.x.Field()
            field.Var = "muc#roomconfig_roommembers"
            ' Members are the selected users with role "M" or no role. A selected user with any
            ' other role appears in neither list.
            Dim m = (From u In SearchUserBox.SelectedUsers Where String.IsNullOrEmpty(u.Role) OrElse u.Role = "M" Select u).ToList()
            If m IsNot Nothing Then
                For Each member As SearchUser In m
                    field.AddValue(UserCollection.GetUser(CInt(UserID(member.UserKey))).Key)
                Next
            End If
            If cu IsNot Nothing AndAlso cu.Role = "M" Then field.AddValue(UserCollection.GetUser(CInt(cu.ServerUserID)).Key)
            xdata.AddField(field)

            roomIq.Query.AddChild(xdata)

            ExClient.Client.IqGrabber.SendIq(roomIq, AddressOf SubmitChatRoomFormResult, Nothing)

        Catch ex As Exception
            LogData("SubmitChatRoomForm", ex)
        End Try

    End Sub


    Public Delegate Sub DelegateSubmitChatRoomForm(ByVal sender As Object, ByVal pres As protocol.client.IQ, ByVal data As Object)

    ''' <summary>
    ''' Network replies are moved onto the UI thread with the same arguments. Only a result reply
    ''' continues; any other reply just re-enables saving and leaves the form open.
    ''' </summary>
    Private Sub SubmitChatRoomFormResult(ByVal sender As Object, ByVal resultIq As protocol.client.IQ, ByVal data As Object)
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New DelegateSubmitChatRoomForm(AddressOf SubmitChatRoomFormResult), sender, resultIq, data)
            Else

                Dim f As frmSettings = frmMain.GetSettingsScreen()

                Me.HideLoadPic()

                If resultIq.Type = OM.Packet.protocol.client.IqType.result Then

                    Dim room As OM.OMDB.DTO.ChatRoom

                    Dim item As New ListViewItem
                    item.Text = txtCusGroup.TBox.Text

                    If Me._chatroomid > 0 Then

                        ' A row is replaced only when the form was opened from the settings list
                        ' rather than from a menu. The replacement keeps the old id and role
                        ' columns.
                        If Me._mnuchatroom = False AndAlso _lvwEdit IsNot Nothing Then
                            item.SubItems.Add(_lvwEdit.SubItems(1).Text)
                            item.SubItems.Add(_lvwEdit.SubItems(2).Text)
                            If f IsNot Nothing Then
                                f.lsvChatRooms.Items.Remove(_lvwEdit)
                                f.lsvChatRooms.Items.Add(item)
                            End If
                        End If

                        room = AddChatRoomToDB(txtCusGroup.TBox.Text)

                        ' The member count shown is the selected users plus one for the current
                        ' user; 3 selected users show "4".
                        frmUsers.EditChatRoomsInGrid(_roomKey, _oldchatroom, txtCusGroup.TBox.Text, If(RecentCollection.GetRecent(_roomKey)?.role, ""),
                                                     CStr(SearchUserBox.SelectedUsers.Count + 1), True, room.LeaveRoom.Value, room.PhotoKey)

                        frmUsers.UpdateCellValue(_roomKey)

                        'Check userinfo lsv item and update it if open.
                        ChatRoom.UpdateChatRoomWindow(_roomKey)

                    Else

                        ' The database write comes first, because it sets _chatroomid, which is
                        ' used for the new grid row and the settings row.
                        room = AddChatRoomToDB(txtCusGroup.TBox.Text)

                        ' The Chat Rooms group is created in the grid if it has no rows yet.
                        If GroupCollection.GetGroup("Chat Rooms").UsersListCount = 0 Then frmUsers.AddChatRoomGroup()

                        frmUsers.AddChatRoomsToGrid(_roomKey, txtCusGroup.TBox.Text, _chatroomid, "O",
                                                    CStr(SearchUserBox.SelectedUsers.Count + 1), True, True, room.LeaveRoom.Value, room.PhotoKey)

                        item.SubItems.Add(_chatroomid)
                        item.SubItems.Add("O")
                        If f IsNot Nothing Then f.lsvChatRooms.Items.Add(item)

                    End If

                    ' The photo is saved after the database row exists and _roomKey is final. The
                    ' room cache is then cleared so that later reads reload from the database.
                    SaveChatRoomPhoto()

                    ChatRoom.ClearChatRoomsInMemory()

                    Close()

                End If

            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A disabled label does not raise Click, so saving is blocked while a request is pending.
    ''' </summary>
    Private Sub ShowLoadPic()
        lblSaveSettings.Enabled = False
        picLoad.Visible = True
    End Sub

    Private Sub HideLoadPic()
        lblSaveSettings.Enabled = True
        picLoad.Visible = False
    End Sub

    ''' <summary>
    ''' Group and custom-group entries are skipped, and each user key is converted to its numeric
    ''' id. On an exception the function returns Nothing.
    ''' </summary>
    Private Function GetSelectedUserIDs() As List(Of Long)
        Try
            Dim ids As New List(Of Long)()
            Dim selectedUser As SearchUser
            For i = 0 To SearchUserBox.SelectedUsers.Count - 1
                selectedUser = SearchUserBox.SelectedUsers(i)
                If selectedUser.IsCustomGroup = False AndAlso selectedUser.IsGroup = False Then
                    ids.Add(UserID(selectedUser.UserKey))
                End If
            Next
            Return ids
        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function


    Private Sub AddGroupToGrid(ByVal groupname As String)
        Try
            SearchUserBox.AddUserBox(groupname, "", True, False, "", True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Fetches the vCard of a user missing from the local collection. The user id and role go into
    ''' the task id after a unique prefix and an underscore; for user 42 with role "A" it ends
    ''' "42_A".
    ''' </summary>
    Private Sub RequestDeniedUser(ByVal userID As Long, Optional ByVal role As String = "")
        Try
            Dim taskid As String = String.Format("{0}{1}_{2}", GetUniqueAlphaNumericID(), userID, role)
            ToDoDelegateArgTask.Add(taskid, New TaskArgDelegate(AddressOf ResponseDeniedUser))
            RequestFilterVCard(String.Format("{0}@{1}", userID, ServerKey(ExClient.Client.UserKey)), False, False, False, False, False, True, False, False, False, False, taskid, "", False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The user id is taken from the sender and the role from the token after the first underscore
    ''' in the reply's Id. The user is then added through AddUserToGrid.
    ''' </summary>
    Public Sub ResponseDeniedUser(ByVal m As protocol.client.Message)
        Try
            Dim tokens As String() = Split(m.Id, "_")
            Dim role As String = String.Empty
            If tokens.Length > 1 Then role = tokens(1)
            AddUserToGrid(UserID(m.From), role, True)
            Me.SetUsersCount()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An unknown user is not added now: the vCard request adds them later through
    ''' ResponseDeniedUser. In chat room mode an empty role defaults to "M".
    ''' </summary>
    Private Sub AddUserToGrid(ByVal userID As Long, Optional ByVal role As String = "", Optional ByVal canDelete As Boolean = True)
        Try

            Dim guser As LUser = UserCollection.GetUser(CInt(userID))

            If guser Is Nothing Then
                RequestDeniedUser(userID, role)
                Return
            End If

            If _chattroom Then role = CStr(IIf(String.IsNullOrEmpty(role), "M", role))

            SearchUserBox.AddUserBox(guser.Name, guser.Key, False, False, role, canDelete)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub SetUsersCount()
        SetUsersCount(CShort(SearchUserBox.SelectedUsers.Count))
    End Sub

    ''' <summary>
    ''' Zero shows an empty label; 3 shows "( 3 )".
    ''' </summary>
    Private Sub SetUsersCount(ByVal count As Short)
        lblUsersCount.Text = CStr(IIf(count > 0, String.Format("( {0} )", count), ""))
    End Sub

    ''' <summary>
    ''' Marks a new photo with Tag "1", then opens frmPhoto with the image resized to 413 by 423 and
    ''' centred in its panel. The handlers added here are removed when frmPhoto closes, so repeated
    ''' picks do not stack them.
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
                    Dim pictureWidth As Integer = 413
                    Dim pictureHeight As Integer = 423
                    Dim orignialImage As Image = OM.Common.Modcommon.ImageFromFile(.FileName)
                    Dim resizedImage As Image = frmPhoto.ResizeImage(.FileName, orignialImage, New Size(pictureWidth, pictureHeight), True, False)
                    frmPhoto.picSelectPhoto.Width = pictureWidth
                    frmPhoto.picSelectPhoto.Height = pictureHeight
                    frmPhoto.picSelectPhoto.Image = resizedImage
                    frmPhoto.picSelectPhoto.Location = New Point(CInt((frmPhoto.pnlPhoto.Width - frmPhoto.picSelectPhoto.Width) / 2),
                                                                 CInt((frmPhoto.pnlPhoto.Height - frmPhoto.picSelectPhoto.Height) / 2))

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
    ''' Receives the image chosen in frmPhoto and shows it in the preview.
    ''' </summary>
    Private Sub OnSetImage(ByVal bmap As Bitmap)
        Try
            pctPhoto.Image = bmap
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnRemovePhotoHandler(ByVal sender As Object, ByVal e As FormClosedEventArgs)
        Try
            RemoveHandler frmPhoto.SetImage, AddressOf OnSetImage
            RemoveHandler frmPhoto.FormClosed, AddressOf OnRemovePhotoHandler
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Tag "2" tells SaveChatRoomPhoto and SubmitChatRoomForm that the photo was removed.
    ''' </summary>
    Private Sub lblClearPhoto_Click(sender As Object, e As EventArgs) Handles lblClearPhoto.Click
        Try
            pctPhoto.Tag = "2"
            pctPhoto.Image = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

End Class
