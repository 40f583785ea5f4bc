' Saves the settings form's pages. Applysettings checks each panel's Tag and, where it is "1",
' runs that page's save step. Each save step built here reads the controls into an options object
' and persists it through UserSettings, Modcommon.OMDB or the registry. It then copies the same
' values into shared globals such as SHOW_RECENT_USERS, WINDOW_VIEW and the CHAT_* flags, and asks
' frmUsers, frmMain, Actions or RDHelper to refresh. The save methods in this file catch and log
' their own exceptions, so one page failing does not stop Applysettings from running the later
' pages.
Imports System
Imports System.Text.RegularExpressions
Imports System.Text
Imports OM.OMDB.DTO
Imports OM.User
Imports OM.RD
Imports System.Runtime.InteropServices
Imports System.IO
Imports OM.Common
Imports OM.File
Imports OM.ChatCommands
Imports OM.Client

Partial Public Class frmSettings
    Inherits OM.Plugin.frmBorder

    ''' <summary>
    ''' Writes the text box value as the "email" setting, then mirrors it onto the in-memory user.
    ''' If the user is not in UserCollection, only the stored setting changes. A UserId too large
    ''' for CInt throws, and the error is only logged.
    ''' </summary>
    Private Sub SaveEmailToDB()

        Try
            Modcommon.OMDB.SaveSettings(New Settings() With {.Type = "email", .Value = txtEmail.TBox.Text})
            'update in the user collection also
            Dim user As LUser = UserCollection.GetUser(CInt(_currentUser.UserId))
            If user IsNot Nothing Then
                user.Email = txtEmail.TBox.Text
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub SaveDisplayOptions()
        Try
            Dim b_RECENT_USERS As Boolean = SHOW_RECENT_USERS
            ' Becomes True only when the favourite or recent checkbox Tag is "1". It gates the tab
            ' rebuild further down.
            Dim flag As Boolean
            ' Clearing the Tag marks the page as saved. The Catch sets it back to "1", so a failed
            ' save is retried on the next Applysettings.
            pnldisplayoptions.Tag = String.Empty

            'Photo Option
            Dim strEmail As String = Modcommon.OMDB.GetSettingsValue("email", "", False)
            Dim option_ As New DisplayOptions With {.Email = strEmail,
                                                     .Phone = txtPhone.TBox.Text,
                                                     .HidePhoto = Not chkShowPhoto.Checked,
                                                     .FavouriteUsers = chkFavouriteUsers.Checked,
                                                     .RecentUsers = chkRecentUsers.Checked}

            ' Equals is a case-sensitive match on the untranslated word "Compact", so any other
            ' combo text means the non-compact view.
            COMPACT_CHAT_VIEW = cboChatView.CBox.Text.Equals("Compact")
            option_.CompactView = COMPACT_CHAT_VIEW
            option_.WindowView = ChangeEnglishText(cboWindowView.CBox.Text)
            option_.RecentTab = RECENT_TAB_SELECTED

            ' The globals are updated before the frmUsers, SetChatView and Actions calls that
            ' follow.
            HIDE_PHOTO = option_.HidePhoto
            SHOW_FAVOURITE_USERS = option_.FavouriteUsers
            SHOW_RECENT_USERS = option_.RecentUsers

            'photo Option
            frmUsers.ShowProfilePicture()
            SetChatView()

            Actions.CheckShowAllUserTab()

            ' The recent tab cannot stay recorded as selected once recent users are hidden.
            ' AllUsersTab is read after Actions.CheckShowAllUserTab has run.
            If SHOW_RECENT_USERS = False Then
                option_.RecentTab = False
            End If

            option_.AllUsersTab = ALL_USERS_TAB_SELECTED

            ' The options are persisted before the UI refresh. An exception after this point still
            ' sets the panel Tag back to "1", although the options were already saved.
            UserSettings.SetDisplayOptions(option_)

            ' A Tag of "1" on a control is what triggers its follow-up work here.
            If chkShowPhoto.Tag = "1" Then
                frmUsers.Refresh()
            End If

            'Favorite Option
            If chkFavouriteUsers.Tag = "1" Then
                flag = True
                If SHOW_FAVOURITE_USERS = True Then
                    frmUsers.ShowFavoriteLabel()
                    frmUsers.ShowFavouriteUsers(False)
                Else
                    frmUsers.HideFavoriteLabel()
                End If
            End If

            'Recent Option
            If chkRecentUsers.Tag = "1" Then
                flag = True
                If SHOW_RECENT_USERS = True Then
                    frmUsers.ShowRecentLabel()
                    frmUsers.ShowRecentUsers("")
                Else
                    frmUsers.HideRecentLabel()
                End If
            ElseIf b_RECENT_USERS AndAlso SHOW_RECENT_USERS = False Then
                frmUsers.HideRecentLabel()
            ElseIf b_RECENT_USERS = False AndAlso SHOW_RECENT_USERS Then
                frmUsers.ShowRecentLabel()
            End If

            If flag Then
                ' With both the favourite and recent lists off, the favourite tab strip is hidden
                ' and the all-users list is shown.
                If SHOW_FAVOURITE_USERS = False AndAlso SHOW_RECENT_USERS = False Then
                    frmUsers.PnlFavouriteTab.Visible = False
                    frmUsers.ShowAllUsers()
                Else
                    frmUsers.PnlFavouriteTab.Visible = True

                    ' This fires when the current tab points at a list that is now hidden. That
                    ' means either the recent tab is selected with recent off, or neither the
                    ' all-users nor the recent tab is selected while favourites are off. The
                    ' fallback order is all users, then favourites, then recent. Example: recent
                    ' tab selected, recent off, DISPLAY_ALL_USERS_TAB False and favourites on
                    ' gives ShowFavouriteUsers(False).
                    If (RECENT_TAB_SELECTED AndAlso SHOW_RECENT_USERS = False) OrElse (ALL_USERS_TAB_SELECTED = False AndAlso Not SHOW_FAVOURITE_USERS AndAlso RECENT_TAB_SELECTED = False) Then
                        If DISPLAY_ALL_USERS_TAB = True Then
                            frmUsers.ShowAllUsers()
                        ElseIf SHOW_FAVOURITE_USERS = True Then
                            frmUsers.ShowFavouriteUsers(False)
                        ElseIf SHOW_RECENT_USERS = True Then
                            frmUsers.ShowRecentUsers("")
                        End If
                    End If
                End If

                frmUsers.Refresh()
                frmUsers.RaiseTabChangedEvent()
            End If

            'Window View
            If cboWindowView.CBox.Tag = "1" Then
                ' The Tag is cleared first so that a second Apply does not switch the view again.
                cboWindowView.CBox.Tag = String.Empty
                ' The combo text is compared with the translated "Popup"; any other text means
                ' Tabbed. ChangeDefaultView runs for Popup only when DEFAULTVIEW is True, and for
                ' Tabbed only when it is False. Otherwise Tabbed just sets ChangeDisplay.
                If cboWindowView.CBox.Text = ChangeLanguageForText("Popup") Then
                    WINDOW_VIEW = WindowViewType.Popup
                    If DEFAULTVIEW Then
                        frmMain.ChangeDefaultView()
                    End If
                Else
                    WINDOW_VIEW = WindowViewType.Tabbed
                    If DEFAULTVIEW = False Then
                        frmMain.ChangeDefaultView()
                    Else
                        frmMain.ChangeDisplay = True
                    End If
                End If
                frmUsers.CheckedWindowview(WINDOW_VIEW.ToString)
            End If

            'Update user table
            Dim user As LUser = UserCollection.GetUser(CInt(_currentUser.UserId))
            If user IsNot Nothing Then
                user.Phone = txtPhone.TBox.Text
            End If

            PublishUserProfile()
            pctPhoto.Tag = String.Empty

            'Chat Theme
            If COMPACT_CHAT_VIEW Then
                Template.TEMPLATE_FILE_NAME = String.Empty
            Else
                Dim themes As ChatThemeOptions = UserSettings.GetChatTheme
                If themes IsNot Nothing Then
                    Template.TEMPLATE_FILE_NAME = themes.ChatThemeFile
                End If
            End If

            Template.SetChatToolbarColor()
        Catch ex As Exception
            pnldisplayoptions.Tag = "1"
            LogData(ex)
        End Try
    End Sub

    Public Function IsValidEmailFormat(ByVal s As String) As Boolean
        Return Regex.IsMatch(s, "^([0-9a-zA-Z]([-\.\w]*[0-9a-zA-Z])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9})$")
    End Function

    ''' <summary>
    ''' Pages are saved in a fixed order. The preset, escape and custom-status tables are emptied
    ''' before their rows are re-added, so the lists replace the stored rows rather than being
    ''' appended to them. An exception escaping one step skips every later page.
    ''' </summary>
    Private Sub Applysettings()
        Try
            If pnlLinkserver.Tag = "1" Then
                SaveLinkServerSettings()
            End If

            If pnlHideUser.Tag = "1" Then
                SaveHideUserSettings()
            End If

            If pnldisplayoptions.Tag = "1" Then
                SaveDisplayOptions()
            End If

            If pnlPreset.Tag = "1" Then
                Modcommon.OMDB.DeletePresetMessages()
                AddPresetMessageToDB()
                frmUsers.ShowPresetMsgInMenu()
            End If

            If pnlEscape.Tag = "1" Then
                Modcommon.OMDB.DeleteEscapeMessages()
                AddEscapeMessageToDB()
            End If

            If PnlCustomStatus.Tag = "1" Then
                Modcommon.OMDB.DeleteCustomStatus()
                AddCustomStatusToDB()
                frmUsers.LoadCustomStatus()
            End If

            If pnlGeneral.Tag = "1" Then
                SaveGeneralSettings()
            End If

            If pnlchat.Tag = "1" Then
                SaveChatSettings()
            End If

            If pnlRemoteDesktop.Tag = "1" Then
                SaveRemoteDesktopSettings()
            End If

            If pnlVideochat.Tag = "1" Then
                SaveVideoChatSettings()
            End If

            If pnlVoiceChat.Tag = "1" Then
                SaveVoiceChatSettings()
            End If

        Catch ex As Exception
            LogData("Applysettings", ex)
        End Try
    End Sub

    Public Sub SaveHideUserSettings()
        Try
            ' The in-memory HIDE_USER_GROUPS is reset and the table emptied, then rows are
            ' re-added from both list views. SubItems(1) holds the id and SubItems(2) the group
            ' name. A non-numeric id makes CInt throw, which stops the loop and skips
            ' Hideuserandgroups.
            HIDE_USER_GROUPS = Nothing
            Modcommon.OMDB.DeleteHideUserGroup()

            For Each lvi As ListViewItem In lsvHideGroups.Items
                AddHideUserGroupToDB(CInt(lvi.SubItems(1).Text), lvi.SubItems(2).Text)
            Next

            For Each lvi As ListViewItem In lsvHideuser.Items
                AddHideUserGroupToDB(CInt(lvi.SubItems(1).Text), lvi.SubItems(2).Text)
            Next

            frmUsers.Hideuserandgroups()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each row is inserted in its own Try, so a failed insert is logged and the caller's loop goes
    ''' on.
    ''' </summary>
    Private Sub AddHideUserGroupToDB(ByVal userid As Integer, ByVal groupname As String)
        Try
            Dim huser As New HideUserGroup
            huser.UserId = CLng(userid)
            huser.GroupName = groupname
            Modcommon.OMDB.AddHideUserGroup(huser)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Copies only the top-level files of the source folder. It returns True once the copy loop
    ''' runs, even if single files fail. If the user declines the prompt or an exception is caught,
    ''' it ends without a Return and gives False.
    ''' </summary>
    Private Function DirectoryCopy(ByVal sourceDirName As String, ByVal destDirName As String, ByVal copySubDirs As Boolean) As Boolean

        ' The DirectoryInfo is built outside the Try, so an invalid path such as an empty string
        ' throws to the caller.
        Dim dir As DirectoryInfo = New DirectoryInfo(sourceDirName)

        Try
            ' If the source directory does not exist, throw an exception.
            If Not dir.Exists Then
                Throw New DirectoryNotFoundException _
                    (Convert.ToString("Source directory does not exist or could not be found: ") _
                    & sourceDirName)
            End If
            Dim dirs() As DirectoryInfo = dir.GetDirectories()

            Dim isCopy As Boolean = True
            ' If the destination directory does not exist, create it.
            If Not Directory.Exists(destDirName) Then
                Directory.CreateDirectory(destDirName)
            Else
                ' The prompt appears only when the destination already exists and a file "OM.db3"
                ' is found under ToDbPath of it.
                If System.IO.File.Exists(Path.Combine(ToDbPath(destDirName), "OM.db3")) Then
                    If MessageBox.Show(ChangeLanguageForText("Storage Folder is not empty. Do you want to continue?"), PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.No Then
                        isCopy = False
                    End If
                End If
            End If

            ' Get the file contents of the directory to copy.
            If isCopy Then
                Dim files() As FileInfo = dir.GetFiles()

                For Each file As FileInfo In files
                    ' Create the path to the new copy of the file.
                    Dim temppath As String = Path.Combine(destDirName, file.Name)

                    ' OnClick Change application file to a shared drive with runas account with chat history
                    ' Copy the file.

                    Try
                        ' DeleteFile runs on the target first. CopyTo with overwrite False throws
                        ' if a file is still there, and that error is logged for this file alone.
                        Call DeleteFile(temppath)
                        file.CopyTo(temppath, False)
                    Catch ex As Exception
                        LogData(ex)
                    End Try

                Next

                Return True
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' Copies the FILE_PATH folder to the folder typed in the text box and passes the result
    ''' through. Exceptions that escape DirectoryCopy are shown to the user with their inner
    ''' exception and stack trace, logged, and give False.
    ''' </summary>
    Private Function ChangeFilePath() As Boolean
        Try
            Dim flag As Boolean = DirectoryCopy(FILE_PATH, txtReceivedFolderPath.TBox.Text, True)
            ' Copy the files and overwrite destination files if they already exist.
            ' OnClick Change application file to a shared drive with runas account with chat history
            Return flag
        Catch ex As Exception
            Dim sb As New StringBuilder()
            sb.Append(ex.Message)
            If ex.InnerException IsNot Nothing Then
                sb.Append(vbNewLine).Append(ex.InnerException)
            End If
            If ex.StackTrace IsNot Nothing Then
                sb.Append(vbNewLine).Append(ex.StackTrace)
            End If
            MsgBox(sb.ToString())
            LogData(ex)
        End Try
    End Function

    Private Sub SaveChatSettings()
        Try
            Dim option_ As New ChatOptions() With {
                                                    .ChatIdle = chkChatidle.Checked, .AutoCopy = chkAutocopy.Checked, .Bottom = chkBottom.Checked,
                                                    .LeaveGC = ChkLeaveGC.Checked, .AddOffline = chkAddOffline.Checked,
                                                    .AutoSwitchNewTab = chkAutoSwitchNewTab.Checked
                                                  }
            IS_AUTO_SWITCH_NEW_TAB = option_.AutoSwitchNewTab
            ' The first = assigns and the second compares, so SaveLog is the inverse of the
            ' checkbox. A checked box gives SaveLog and CHATLOG_SAVE both False.
            option_.SaveLog = chkSaveLog.Checked = False
            option_.ChatClose = chkChatclose.Checked
            option_.Popup = ChangeEnglishText(cboPopup.CBox.Text)
            option_.ChatHistory = ChangeEnglishText(cboChatHistory.CBox.Text)
            option_.NetworkPath = chkPath.Checked
            option_.ChatCloseMinute = cbochatclose.CBox.Text

            ' Download history through a path in the desktop version
            CHATLOG_SAVE = option_.SaveLog
            Actions.SetChatLogSaveRelatedSettings()

            CHAT_IDLE = chkChatidle.Checked
            CHAT_AUTOCOPY = chkAutocopy.Checked
            CHAT_BOTTOM = chkBottom.Checked
            CHAT_POPUP = ChangeEnglishText(cboPopup.CBox.Text)
            ' Only CHAT_POPUP is guarded against Nothing; CHAT_HISTORY keeps whatever
            ' ChangeEnglishText returns.
            If (CHAT_POPUP Is Nothing) Then
                CHAT_POPUP = String.Empty
            End If
            CHAT_HISTORY = ChangeEnglishText(cboChatHistory.CBox.Text)
            CONVERT_TO_NETWORK_PATH = chkPath.Checked
            Integer.TryParse(cbochatclose.CBox.SelectedItem.ToString, CLOSE_INACTIVE_CHAT_MIN)

            UserSettings.SetChatOptions(option_)
            SaveStoragePath()

            ' The leave-group request is sent only when the value actually changes.
            If ChkLeaveGC.Checked <> LEAVE_GROUP_CHAT Then
                LEAVE_GROUP_CHAT = ChkLeaveGC.Checked
                Actions.RequestLeaveGroupChat()
            End If
            If chkAddOffline.Checked <> ADD_OFFLINEUSER_GROUP_CHAT Then
                ADD_OFFLINEUSER_GROUP_CHAT = chkAddOffline.Checked
            End If
            If chkChatclose.Checked <> CLOSE_INACTIVE_CHAT Then
                CLOSE_INACTIVE_CHAT = chkChatclose.Checked
            End If


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ShowDownloadHistory(ByVal val As Boolean)
        Try
            lnkDownloadLogs.Visible = val
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SaveStoragePath()
        Try
            ' Only the typed folder path is written to the registry under "Settings"; no files are
            ' moved here.
            RegistryHelper.SetValue("Settings", FOLDER_PATH, txtReceivedFolderPath.TBox.Text)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SaveRemoteDesktopSettings()
        Try
            ' The color mode is stored as the combo's index and the interval as the numeric box
            ' value. RDHelper is then told to apply all remote-desktop settings.
            UserSettings.SetRemoteDesktopOptions(New RemoteDesktopOptions() With {
                                                    .colormode = cbocolormode.CBox.SelectedIndex,
                                                    .updateinterval = cbointerval.Nbox.Value,
                                                    .sharecursor = chksharecursor.Checked,
                                                    .controldesktop = chkcontrol.Checked
                                            })
            RDHelper.UpdateRemoteDesktopSettings(UpdateRDType.All, "")

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SaveVideoChatSettings()
        Try
            Dim opt As New VideochatOptions() With {
                        .camera = cbovdev.CBox.SelectedIndex
                        }
            ' The selected item is cast to ItemData, and its text and id are stored as the capture
            ' format name and key.
            Dim item As ItemData = CType(cbovcap.CBox.SelectedItem, ItemData)
            opt.captureformat = item.text
            opt.captureformatkey = item.id
            UserSettings.SetvideochatOptions(opt)
            RDHelper.UpdateVideoSettings(UpdateRDType.All, "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SaveVoiceChatSettings()
        Try
            Dim opt As New VoiceChatOptions()
            ' Loads the last device setup that worked. Its ids and duplex flag are stored as
            ' strings and parsed here; a failed parse leaves 0 or False.
            Dim sucopt As VoiceChatSuccessDeviceOptions = UserSettings.GetVoiceChatSuccessDeviceOptions()

            Dim successInputDeviceID As Short
            Dim successOutputDeviceID As Short
            Dim successduplex As Boolean
            Dim ssoundSystem As OM.RD.UpdateSoundSystem
            Integer.TryParse(sucopt.successInputDeviceID, successInputDeviceID)
            Integer.TryParse(sucopt.successOutputDeviceID, successOutputDeviceID)
            Boolean.TryParse(sucopt.successduplex, successduplex)
            ' Null names become empty so that the Equals calls below cannot throw.
            If String.IsNullOrEmpty(sucopt.successInputDeviceName) Then sucopt.successInputDeviceName = String.Empty
            If String.IsNullOrEmpty(sucopt.successOutputDeviceName) Then sucopt.successOutputDeviceName = String.Empty


            ssoundSystem = UpdateSoundSystem.Manual
            opt.soundsystem = ssoundSystem
            opt.echocancel = chkechocancel.Checked
            Dim input As ItemData = CType(cboSndinput.CBox.SelectedItem, ItemData)
            opt.inputdeviceid = input.id
            opt.inputdevicename = input.text
            ' If the chosen input has the same name as the last working input, that device's id is
            ' used instead of the list id. An id of -1 or lower skips this step.
            If opt.inputdeviceid > -1 AndAlso sucopt.successInputDeviceName.Equals(opt.inputdevicename) Then
                opt.inputdeviceid = successInputDeviceID
            End If
            Dim output As ItemData = CType(cboSndoutput.CBox.SelectedItem, ItemData)
            opt.outputdeviceid = output.id
            opt.outputdevicename = output.text
            If opt.outputdeviceid > -1 AndAlso sucopt.successOutputDeviceName.Equals(opt.outputdevicename) Then
                opt.outputdeviceid = successOutputDeviceID
            End If
            opt.mastervolume = trbvolume.Value
            opt.voiceactivationlevel = trbvoiceact.Value

            UserSettings.SetVoiceChatOptions(opt)
            ' Devices are revalidated only when an id above -1 differs from the last working id,
            ' or the duplex flag differs. Example: input 2 against a working input of 2, with
            ' output -1, skips the check unless duplex changed.
            If opt.inputdeviceid > -1 OrElse opt.outputdeviceid > -1 Then
                If (opt.inputdeviceid > -1 AndAlso opt.inputdeviceid <> successInputDeviceID) OrElse (opt.outputdeviceid > -1 AndAlso opt.outputdeviceid <> successOutputDeviceID) OrElse opt.duplex <> successduplex Then
                    ValidateDevice.SetValidDevice(opt.duplex, opt.echocancel, opt.inputdeviceid, opt.outputdeviceid)
                End If
            End If

            RDHelper.UpdateSoundSettings(UpdateRDType.All, 0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SaveGeneralSettings()
        Try
            'Save options for sound tab
            Dim opt As New SoundOptions() With {.LoginSound = txtLogin.TBox.Text, .LogoutSound = txtLogout.TBox.Text, .MessageSound = txtMessage.TBox.Text,
                                                    .RingSound = txtRing.TBox.Text, .BuzzSound = txtBuzz.TBox.Text
                                               }
            ' The selected output device name is set globally before InitPlaySoundDevice is
            ' called.
            Dim mdevice As ItemData = CType(cboMessageOutputDevices.CBox.SelectedItem, ItemData)
            MESSAGE_SOUND_DEVICE = mdevice.text
            opt.MessageSoundDevice = MESSAGE_SOUND_DEVICE
            InitPlaySoundDevice()
            MESSAGE_SOUND = opt.MessageSound
            BUZZ_SOUND = opt.BuzzSound
            LOGIN_SOUND = opt.LoginSound
            LOGOUT_SOUND = opt.LogoutSound
            RING_SOUND = opt.RingSound
            UserSettings.SetSoundOptions(opt)

            ' A checked startup box calls Actions.SetStartUpValue; an unchecked one removes the
            ' registry value.
            If chkStartup.Checked Then
                Actions.SetStartUpValue()
            Else
                RegistryHelper.DeleteValue(RegistryEnum.CurrentVersion, RegistryKeyword.TORTATRO, False)
            End If

            'General tab
            Dim goption As New GeneralOptions()
            goption.ConfirmationExit = chkGenexit.Checked
            goption.SpellCheck = chkSpellCheck.Checked
            goption.ClickChat = chkClickChat.Checked
            goption.ShowPopupMessage = chkGenpopup.Checked
            goption.StatusPopup = chkStatusPopup.Checked
            goption.IsLoginSound = chkSlogin.Checked
            goption.IsLogoutSound = chkSLogout.Checked
            goption.IsMessageSound = chkMessage.Checked
            goption.IsRingSound = chkRing.Checked
            goption.IsBuzzSound = chkBuzz.Checked
            goption.LoadStartup = chkStartup.Checked
            goption.ShowIdle = chkIdle.Checked
            goption.IdleMinute = cboIdle.CBox.Text
            ' IIf evaluates both branches, so CInt of the idle text runs even when idle is
            ' unchecked. Checked with "10" gives 10; unchecked gives 0. Non-numeric text throws
            ' either way and skips the rest of the method.
            SystemIdleTimer.SetIdleInterval(CShort(IIf(chkIdle.Checked, CInt(goption.IdleMinute), 0)))
            goption.Language = cboLanguage.CBox.Text
            goption.OfflineUser = chkOfflineUser.Checked
            goption.SignOut = chkSignOut.Checked
            OFFLINEUSER_SEPARATEGROUP = goption.OfflineUser
            ' The sign-out request to all devices is sent only when the setting changes.
            If (goption.SignOut <> SIGN_OUT) Then
                SIGN_OUT = goption.SignOut
                Actions.RequestAllDeviceSignout()
            End If
            ' Offline users are regrouped only when that checkbox's Tag is "1".
            If chkOfflineUser.Tag = "1" Then
                ShowOfflineusersinSameGroup()
            End If
            OM_LANGUAGE = cboLanguage.CBox.Text

            UserSettings.SetGeneralOptions(goption)

            SHOW_POPUP_MESSAGE = chkGenpopup.Checked
            ' The status popup refresh and the spell-check toggle run only when their values
            ' change.
            If (SHOW_STATUS_POPUP <> chkStatusPopup.Checked) Then
                SHOW_STATUS_POPUP = chkStatusPopup.Checked
                frmMain.ShowPopupStatus()
            End If
            IS_LOGIN_SOUND = chkSlogin.Checked
            IS_LOGOUT_SOUND = chkSLogout.Checked
            IS_MESSAGE_SOUND = chkMessage.Checked
            IS_RING_SOUND = chkRing.Checked
            IS_BUZZ_SOUND = chkBuzz.Checked
            CLICK_CHAT = chkClickChat.Checked
            If SPELL_CHECK <> chkSpellCheck.Checked Then
                SPELL_CHECK = chkSpellCheck.Checked
                Actions.DoggleSpellCheck()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
