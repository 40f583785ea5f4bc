' Fills the settings form's controls from stored user settings and the local database, and copies
' several loaded values into shared globals such as the sound flags, offline grouping, sign-out,
' compact view, photo hiding and tab selection. The general, chat, preset and escape loaders set a
' label's Tag to "Load" on their first run, so later calls return at once; the other loaders
' refill their controls on every call. The Load methods catch and log exceptions instead of
' throwing, so a failure part-way leaves the remaining controls unfilled. LoadGeneralOptions can
' also write settings back through SaveGeneralSettings.
Imports OM
Imports OM.Common
Imports OM.User
Imports Microsoft.Win32

Partial Public Class frmSettings
    Inherits OM.Plugin.frmBorder

    ''' <summary>
    ''' Builds one row per chat room holding the room name, its ID and the current user's role in
    ''' that room. Members are queried once per room, so the number of database calls grows with the
    ''' number of rooms.
    ''' </summary>
    Private Sub LoadChatRooms()
        Dim myChatRoomUsers As List(Of OMDB.DTO.ChatRoomUser)
        Dim ChatRoomUser As OMDB.DTO.ChatRoomUser
        Dim myChatRooms As List(Of OMDB.DTO.ChatRoom)
        Dim ChatRoom As OMDB.DTO.ChatRoom
        Dim lsv As ListViewItem
        Dim myRole As String = "M"
        lsvChatRooms.SuspendLayout()
        Try
            lsvChatRooms.Items.Clear()

            ''refresh chat rooms
            myChatRooms = Modcommon.OMDB.GetChatRooms()

            For Each ChatRoom In myChatRooms
                ' Resets the role to "M" for each room, so a role found in the previous room never
                ' carries over to a room where the user is not listed.
                myRole = "M"
                myChatRoomUsers = Modcommon.OMDB.GetChatRoomUsers(ChatRoom.ChatRoomID)
                For Each ChatRoomUser In myChatRoomUsers
                    ' Both IDs are compared as strings, so they match even when their types
                    ' differ. If several memberships match, the last one's Role wins.
                    If CStr(ChatRoomUser.ServerUserID).Equals(CStr(ExClient.Client.UserId)) Then
                        myRole = ChatRoomUser.Role
                    End If
                Next
                lsv = New ListViewItem
                lsv.Text = ChatRoom.GetRoomName
                lsv.SubItems.Add(ChatRoom.ChatRoomID)
                lsv.SubItems.Add(myRole)
                lsvChatRooms.Items.Add(lsv)

                Dim formatlastmessage As String = String.Empty
            Next

        Catch ex As Exception
            LogData(ex)
        End Try
        ' Sits outside the Try, and the Catch swallows the error, so layout resumes even after a
        ' failed load.
        lsvChatRooms.ResumeLayout()

    End Sub
    Private Sub LoadCustomGroups()
        Dim myCustomGroup As List(Of OMDB.DTO.CustomGroup)
        Dim myCustomGroupUsers As List(Of OMDB.DTO.CustomGroupUser)
        Dim lsv As ListViewItem

        lsvCustomGroup.SuspendLayout()
        Try
            lsvCustomGroup.Items.Clear()

            ''refresh custom groups
            myCustomGroup = Modcommon.OMDB.GetCustomGroups()
            ' Fetches every group membership in one query and filters it in memory per group,
            ' instead of querying once per group.
            myCustomGroupUsers = Modcommon.OMDB.GetCustomGroupUsers()
            For Each CustomGroup As OMDB.DTO.CustomGroup In myCustomGroup
                Dim myGroupUsers As List(Of OMDB.DTO.CustomGroupUser) = (From groupUser In myCustomGroupUsers Where groupUser.CustomGroupID = CustomGroup.CustomGroupID).ToList
                lsv = New ListViewItem
                lsv.Text = CustomGroup.CustomGroupName
                lsv.SubItems.Add(CustomGroup.CustomGroupID)
                lsvCustomGroup.Items.Add(lsv)
            Next
            AdjustListViewWidth(lsvCustomGroup)
        Catch ex As Exception
            LogData(ex)
        End Try
        lsvCustomGroup.ResumeLayout()
    End Sub
    Private Sub LoadGeneralOptions()

        ' The first call marks the label's Tag. Later calls return without re-reading settings, so
        ' any edits already made in the controls are kept.
        If lblGeneral.Tag = "Load" Then Return
        lblGeneral.Tag = "Load"
        Try
            Dim Generaloptions As GeneralOptions = UserSettings.GetGeneralOptions

            chkGenexit.Checked = Generaloptions.ConfirmationExit
            chkSpellCheck.Checked = Generaloptions.SpellCheck
            chkClickChat.Checked = Generaloptions.ClickChat
            chkGenpopup.Checked = Generaloptions.ShowPopupMessage
            chkStatusPopup.Checked = Generaloptions.StatusPopup
            chkSlogin.Checked = Generaloptions.IsLoginSound
            chkSLogout.Checked = Generaloptions.IsLogoutSound

            chkMessage.Checked = Generaloptions.IsMessageSound
            chkRing.Checked = Generaloptions.IsRingSound
            chkBuzz.Checked = Generaloptions.IsBuzzSound

            chkStartup.Checked = Generaloptions.LoadStartup
            chkIdle.Checked = Generaloptions.ShowIdle
            cboIdle.CBox.Text = Generaloptions.IdleMinute
            chkOfflineUser.Checked = Generaloptions.OfflineUser
            ' The global is updated together with the checkbox, so the rest of the program sees
            ' the stored value even before the user saves.
            OFFLINEUSER_SEPARATEGROUP = Generaloptions.OfflineUser

            chkSignOut.Checked = Generaloptions.SignOut
            SIGN_OUT = Generaloptions.SignOut

            ' A non-empty IDLE_MIN overrides the stored idle minutes and locks both idle controls,
            ' forcing idle detection on.
            If Not IDLE_MIN.Equals("") Then
                cboIdle.CBox.Text = IDLE_MIN
                cboIdle.ComboBoxEnabled = False
                chkIdle.Checked = True
                chkIdle.Enabled = False
            End If

            ' When sign-out is disabled, launching at startup is forced on. If it was off, it is
            ' saved at once, and then it is locked so it cannot be turned off.
            If DISABLE_SIGNOUT Then
                If Not chkStartup.Checked Then
                    chkStartup.Checked = True
                    SaveGeneralSettings()
                End If
                chkStartup.Enabled = False
            End If

            cboLanguage.CBox.Text = Generaloptions.Language
            IS_MESSAGE_SOUND = Generaloptions.IsMessageSound
            IS_LOGIN_SOUND = Generaloptions.IsLoginSound
            IS_LOGOUT_SOUND = Generaloptions.IsLogoutSound
            IS_RING_SOUND = Generaloptions.IsRingSound
            IS_BUZZ_SOUND = Generaloptions.IsBuzzSound

            Dim soundoption As SoundOptions = UserSettings.GetSoundOptions
            ' Tag keeps the stored path exactly as read, possibly empty, while Text may be
            ' replaced with a default path below.
            txtLogin.TBox.Tag = soundoption.LoginSound
            txtLogout.TBox.Tag = soundoption.LogoutSound
            txtMessage.TBox.Tag = soundoption.MessageSound
            txtRing.TBox.Tag = soundoption.RingSound
            txtBuzz.TBox.Tag = soundoption.BuzzSound

            txtLogin.TBox.Text = soundoption.LoginSound
            txtLogout.TBox.Text = soundoption.LogoutSound
            txtMessage.TBox.Text = soundoption.MessageSound
            txtRing.TBox.Text = soundoption.RingSound
            txtBuzz.TBox.Text = soundoption.BuzzSound

            ' check if path provided, else set to default directory
            Dim appPath As String = IO.Path.GetDirectoryName(Application.ExecutablePath)
            ' An empty path falls back to a file beside the executable. For an application folder
            ' X, the login sound becomes X\login.wav.
            If String.IsNullOrEmpty(txtLogin.TBox.Text) Then txtLogin.TBox.Text = IO.Path.Combine(appPath, "login.wav")
            If String.IsNullOrEmpty(txtLogout.TBox.Text) Then txtLogout.TBox.Text = IO.Path.Combine(appPath, "logout.wav")
            If String.IsNullOrEmpty(txtMessage.TBox.Text) Then txtMessage.TBox.Text = IO.Path.Combine(appPath, "message.wav")
            If String.IsNullOrEmpty(txtRing.TBox.Text) Then txtRing.TBox.Text = IO.Path.Combine(appPath, "RING.wav")
            If String.IsNullOrEmpty(txtBuzz.TBox.Text) Then txtBuzz.TBox.Text = IO.Path.Combine(appPath, "Buzz.wav")

            MESSAGE_SOUND_DEVICE = soundoption.MessageSoundDevice

            LoadRDInit(False)

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub
    Private Sub LoadChatOptions()

        If lblChat.Tag = "Load" Then Return
        lblChat.Tag = "Load"

        Try
            Dim chatoptions As ChatOptions = UserSettings.GetChatOptions

            chkAutocopy.Checked = chatoptions.AutoCopy
            chkChatidle.Checked = chatoptions.ChatIdle
            chkBottom.Checked = chatoptions.Bottom
            ChkLeaveGC.Checked = chatoptions.LeaveGC
            chkPath.Checked = chatoptions.NetworkPath
            chkAddOffline.Checked = chatoptions.AddOffline
            chkAutoSwitchNewTab.Checked = chatoptions.AutoSwitchNewTab
            ' The checkbox shows the inverse of SaveLog, so it is checked when logs are not saved.
            chkSaveLog.Checked = Not chatoptions.SaveLog
            chkChatclose.Checked = chatoptions.ChatClose
            cboPopup.CBox.Text = ChangeLanguageForText(chatoptions.Popup)
            cbochatclose.CBox.Text = chatoptions.ChatCloseMinute

            ' Reads the received-files folder from the "Settings" registry value named by
            ' FOLDER_PATH. An empty result falls back to FILE_PATH.
            txtReceivedFolderPath.TBox.Text = RegistryHelper.GetValue("Settings", FOLDER_PATH)
            If txtReceivedFolderPath.TBox.Text.Equals("") Then
                txtReceivedFolderPath.TBox.Text = FILE_PATH
            End If

            ' Both sides pass through ChangeLanguageForText, so the comparison matches the text
            ' shown in the popup box. The bottom option appears only for the minimized-state
            ' popup.
            If cboPopup.CBox.Text = ChangeLanguageForText("In Minimized State") Then
                chkBottom.Visible = True
            Else
                chkBottom.Visible = False
            End If

            cboChatHistory.CBox.Text = ChangeLanguageForText(chatoptions.ChatHistory)
            ShowDownloadHistory(CHATLOG_SAVE)


            ' The auto-switch-to-new-tab option is shown only when DEFAULTVIEW is true.
            chkAutoSwitchNewTab.Visible = DEFAULTVIEW

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub
    Private Sub LoadRemoteDesktop()
        Try
            Dim remoteDesktop As RemoteDesktopOptions = UserSettings.GetRemoteDesktopOptions

            ' The stored color mode is used directly as a list index. A value out of range throws,
            ' and because the exception is caught, the cursor, interval and control settings below
            ' it stay unset.
            cbocolormode.CBox.SelectedIndex = remoteDesktop.colormode
            chksharecursor.Checked = remoteDesktop.sharecursor
            cbointerval.Nbox.Value = remoteDesktop.updateinterval
            chkcontrol.Checked = remoteDesktop.controldesktop

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub LoadVoiceChat()
        Try
            Dim vc As VoiceChatOptions = UserSettings.GetVoiceChatOptions

            chkechocancel.Checked = vc.echocancel
            ' WASAPI is always selected, whatever was stored.
            rbtWASAPI.Checked = True
            trbvolume.Value = vc.mastervolume
            trbvoiceact.Value = vc.voiceactivationlevel

            ' Device names are applied only when an input device name was stored. The output name
            ' is applied only in that case too.
            If vc.inputdevicename.Equals("") = False Then
                cboSndinput.Text = vc.inputdevicename
                cboSndoutput.Text = vc.outputdevicename
                ' FindStringExact returns -1 when no item matches. In that case the selection is
                ' left as it was, while the box's Text still holds the stored name.
                If Not cboSndinput.CBox.FindStringExact(cboSndinput.Text) < 0 Then cboSndinput.CBox.SelectedIndex = cboSndinput.CBox.FindStringExact(cboSndinput.Text)
                If Not cboSndoutput.CBox.FindStringExact(cboSndoutput.Text) < 0 Then cboSndoutput.CBox.SelectedIndex = cboSndoutput.CBox.FindStringExact(cboSndoutput.Text)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub
    Private Sub LoadVideoChat()
        Try
            Dim vc As VideochatOptions = UserSettings.GetVideoChatOptions

            If Not String.IsNullOrEmpty(vc.camera) Then
                If cbovdev.CBox.Items.Count > 0 Then
                    ' The stored camera value is converted implicitly to a list index. The check
                    ' only ensures that the list has items, not that the index is in range.
                    cbovdev.CBox.SelectedIndex = vc.camera
                End If
            End If
            cbovcap.Text = vc.captureformat

            If cbovcap.CBox.Items.Count > 0 Then
                ' If the stored capture format matches no item, FindStringExact gives -1, which
                ' clears the selection.
                cbovcap.CBox.SelectedIndex = cbovcap.CBox.FindStringExact(cbovcap.Text)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub LoadDisplayOptions()
        ' Without a current user there is nothing to show, so every display control is left as it
        ' is.
        If _currentUser Is Nothing Then
            Exit Sub
        End If

        Try
            Dim xLuser As User.LUser = User.UserCollection.GetUser(_currentUser.UserId)
            Dim userid As Integer
            ' If reading the user's name or group throws, for example when the lookup returns
            ' Nothing, the error is logged and the photo uses frmMain's login user ID. userid is
            ' assigned last in the Try, so any earlier failure reaches this fallback.
            Try
                lblVDisplayname.Text = xLuser.Name
                lblVGroup.Text = xLuser.Groupname
                userid = _currentUser.UserId
            Catch ex As Exception
                LogData("LoadDisplayOptions1", ex)
                userid = My.Forms.frmMain.loginuserid
            End Try

            Dim displayoption As DisplayOptions = UserSettings.GetDisplayOptions

            txtEmail.TBox.Text = displayoption.Email
            txtPhone.TBox.Text = displayoption.Phone
            pctPhoto.Image = GetUserPhoto(userid, _currentUser.UserStatus, True, True, True)

            cboWindowView.CBox.Text = ChangeLanguageForText(displayoption.WindowView)
            ' Shows the inverse of HidePhoto.
            chkShowPhoto.Checked = Not displayoption.HidePhoto
            chkFavouriteUsers.Checked = displayoption.FavouriteUsers
            chkRecentUsers.Checked = displayoption.RecentUsers

            chkDarkTheme.Checked = OM.Common.Template.IS_DARK_THEME

            ' The global is set first. The chat-view box then shows the translated "Compact" or
            ' "Bubble" to match it.
            COMPACT_CHAT_VIEW = displayoption.CompactView
            If COMPACT_CHAT_VIEW Then
                cboChatView.CBox.Text = ChangeLanguageForText("Compact")
            Else
                cboChatView.CBox.Text = ChangeLanguageForText("Bubble")
            End If

            HIDE_PHOTO = displayoption.HidePhoto
            ALL_USERS_TAB_SELECTED = displayoption.AllUsersTab
            RECENT_TAB_SELECTED = displayoption.RecentTab
            SHOW_FAVOURITE_USERS = displayoption.FavouriteUsers

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the chat-background link and the theme label only when CAN_CHANGE_CHAT_BACKGROUND is
    ''' true and the chat view is not Compact. For example, true with "Compact" selected hides both.
    ''' </summary>
    Private Sub SetChatWindowBackgroundSettings()
        Try
            Dim newValue As Boolean = CAN_CHANGE_CHAT_BACKGROUND
            If cboChatView.CBox.Text = ChangeLanguageForText("Compact") AndAlso CAN_CHANGE_CHAT_BACKGROUND Then
                'force disabled if compactview
                newValue = False
            End If
            lnkChatBackground.Visible = newValue
            lblChooseTheme.Visible = newValue
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub LoadPresetMessages()
        If lblPremsg.Tag = "Load" Then Return

        lblPremsg.Tag = "Load"
        dgvPremsg.SuspendLayout()
        Try
            dgvPremsg.Rows.Clear()
            Dim premsg As List(Of OMDB.DTO.PresetMessage) = Actions.GetPresetMessages()
            ' Returning here still runs Finally, so layout resumes. The Tag is already set,
            ' though, so a later call will not retry the load.
            If premsg Is Nothing Then Return
            For Each pre As OMDB.DTO.PresetMessage In premsg
                ' Columns 0 to 2 hold the message text, its shortcut key and the instant-send
                ' flag, in that order.
                Dim newrow As Integer = dgvPremsg.Rows.Add()
                dgvPremsg.Rows(newrow).Cells(0).Value = pre.PresetMsg
                dgvPremsg.Rows(newrow).Cells(1).Value = pre.ShortcutKey
                dgvPremsg.Rows(newrow).Cells(2).Value = pre.InstantSend
            Next
            dgvPremsg.ClearSelection()
            ' Runs only after a successful fill. An empty combo would throw here, and the
            ' exception is logged.
            cboPreSend.CBox.SelectedIndex = 0
        Catch ex As Exception
            LogData(ex)
        Finally
            dgvPremsg.ResumeLayout()
        End Try

    End Sub
    Private Sub LoadEscapeMessages()
        If lblEscmsg.Tag = "Load" Then Return

        lblEscmsg.Tag = "Load"
        lsvEscape.SuspendLayout()
        Try
            lsvEscape.Items.Clear()
            Dim escapeMsgs As List(Of OMDB.DTO.EscapeMessage) = Actions.GetEscapeMessages()
            ' As with the preset list, Finally resumes layout and the Tag stays set, so a Nothing
            ' result is not retried.
            If escapeMsgs Is Nothing Then Return
            Dim lsv As ListViewItem
            For Each esc As OMDB.DTO.EscapeMessage In escapeMsgs
                lsv = New ListViewItem
                lsv.Text = esc.EscapeMsg
                lsvEscape.Items.Add(lsv)
            Next
            AdjustListViewWidth(lsvEscape)
        Catch ex As Exception
            LogData(ex)
        Finally
            lsvEscape.ResumeLayout()
        End Try

    End Sub
    ''' <summary>
    ''' Shortens text to fit Width less a 15-pixel margin, returning it with a trailing "..." when
    ''' it does not fit. ModifyString lets TextRenderer rewrite the measured string in place, so
    ''' String.Copy gives it a separate instance and the caller's string is not altered.
    ''' </summary>
    Private Function CompactString(ByVal MyString As String, ByVal Width As Integer, ByVal Font As Font) As String
        Dim Original As String = String.Copy(MyString)
        TextRenderer.MeasureText(Original, Font, New Size(Width - 15, 0), TextFormatFlags.WordEllipsis Or TextFormatFlags.ModifyString)
        ' Mid keeps everything up to and including the last ellipsis: InStrRev gives the position
        ' of its first dot, and adding 2 reaches its final dot. If the ellipsis starts at position
        ' 6, the first 8 characters are kept.
        If Original.Contains("...") Then
            Return Mid(Original, 1, InStrRev(Original, "...") + 2)
        End If
        Return Original
    End Function

End Class
