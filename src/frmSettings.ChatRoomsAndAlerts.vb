' Handles the settings form's pages for chat rooms, remote desktop, video and voice devices, alert
' sounds and the received-files folder. Most handlers record an edit by setting a page panel's Tag
' to "1", and skip that while the form's own Tag is "L". Device lists load on a thread pool thread
' and are marshalled back to the UI thread through BeginInvoke, guarded by IsHandleCreated. The
' volume and voice-activation trackbars apply each Scroll at once through RDHelper, but write to
' the database only when a scroll happened between a mouse or key press and its release.
Imports System.IO
Imports System.Security.AccessControl
Imports NHunspell
Imports NHunspellExtender
Imports OM.Common.Func
Imports OM.Common.Func.ListViewSorter
Imports OM.Common.Security
Imports OM.DragDrop
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.Plugin
Imports OM.RD
Imports OM.User
Imports TortaTro.Modcommon
Imports System.Threading
Imports OM.Common
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Management
Partial Public Class frmSettings
    Inherits OM.Plugin.frmBorder

    ''' <summary>
    ''' Deletes the selected chat room after a permission check and a Yes/No confirmation. With no
    ''' row selected, indexing SelectedItems(0) throws and the Catch logs it.
    ''' </summary>
    Private Sub lblDeleteCRoom_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblDeleteCRoom.Click

        Try

            Dim SelectedRoom As ListViewItem = lsvChatRooms.SelectedItems(0)

            If SelectedRoom Is Nothing Then Return
            Dim roomId As Long

            ' The room id comes from the second column. If that text is not numeric, TryParse
            ' leaves roomId at 0 and the permission check receives 0.
            Long.TryParse(SelectedRoom.SubItems(1).Text, roomId)

            If Not OMDB.CanLeaveChatRoom(roomId) Then
                MessageBox.Show(ChangeLanguageForText("No permission to delete chatroom!"), PRODUCT_NAME)
                Return
            End If

            Dim Reply As Integer

            Reply = MessageBox.Show(ChangeLanguageForText("Are you sure to remove") + " ' " + SelectedRoom.Text.Trim() + " ' " + ChangeLanguageForText("ChatRoom") + "?", PRODUCT_NAME, MessageBoxButtons.YesNo)

            If Reply = DialogResult.Yes Then
                ' The delete request takes the raw column text, not the parsed roomId. The row
                ' leaves the list only after the user answers Yes.
                ChatRoom.RequestDeleteChatRoom(SelectedRoom.SubItems(1).Text)
                lsvChatRooms.Items.Remove(SelectedRoom)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the selected room for editing, passing its name and the id text from the second
    ''' column. With no selection it does nothing.
    ''' </summary>
    Private Sub lblEditCRoom_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblEditCRoom.Click
        If lsvChatRooms.SelectedItems.Count <> 0 Then
            AddChatRoomclick(lsvChatRooms.SelectedItems(0).Text, lsvChatRooms.SelectedItems(0).SubItems(1).Text)
        End If
    End Sub

    Private Sub lblAddCRoom_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblAddCRoom.Click
        Try
            If ENABLED_CREATE_CHATROOM Then
                ' Passes an empty name and id 0, where editing passes the values of an existing
                ' row.
                AddChatRoomclick("", 0)
            Else
                MessageBox.Show(ChangeLanguageForText("No permission to add chatroom!"), PRODUCT_NAME)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Has no selection-count check and no Try. A double-click that leaves nothing selected makes
    ''' SelectedItems(0) throw.
    ''' </summary>
    Private Sub lsvChatRooms_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles lsvChatRooms.MouseDoubleClick
        AddChatRoomclick(lsvChatRooms.SelectedItems(0).Text, lsvChatRooms.SelectedItems(0).SubItems(1).Text)
    End Sub
#Region "Remotedesktop"
    Private Sub lblRemoteDesktop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblRemoteDesktop.Click
        showpanel(pnlRemoteDesktop, lblRemoteDesktop)

        _selectedlabelimg = My.Resources.view_desktop_s

        LoadRDInit()

    End Sub
    Private Sub lblVideochat_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblVideochat.Click
        showpanel(pnlVideochat, lblVideochat)

        _selectedlabelimg = My.Resources.video_unsel

        LoadRDInit()
    End Sub

    Private Sub lblVoiceChat_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblvoicechat.Click
        showpanel(pnlVoiceChat, lblvoicechat)

        _selectedlabelimg = My.Resources.voice_chat1

        LoadRDInit()
    End Sub

    ''' <summary>
    ''' _isLoadRDSettings limits device loading to one queued run unless isLoadAlways is True. The
    ''' flag is set before queueing, so a second page click while a load is pending queues nothing.
    ''' </summary>
    Public Sub LoadRDInit(Optional ByVal isLoadAlways As Boolean = False)
        If _isLoadRDSettings = False OrElse isLoadAlways Then
            _isLoadRDSettings = True
            Try
                Threading.ThreadPool.QueueUserWorkItem(Sub() ThreadLoadRDInit())
            Catch ex As Exception
                LogData("frmSettings_Load1", ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs on a thread pool thread. Each run replaces _deviceListRd with a new RemoteDesktop. The
    ''' UpdateVideoDevice handler is attached only after Init returns, so events raised during Init
    ''' do not reach VideoDeviceRec.
    ''' </summary>
    Private Sub ThreadLoadRDInit()
        Try
            _deviceListRd = New OM.RD.RemoteDesktop
            _deviceListRd.Init()

            AddHandler _deviceListRd.UpdateVideoDevice, AddressOf VideoDeviceRec
            ' Runs after the handler is attached, so devices reported by this call reach
            ' VideoDeviceRec.
            ThreadGetVideoDevice()
        Catch ex As Exception
            LogData("ThreadLoadRDInit", ex)
        End Try
    End Sub

    Private Sub ThreadGetVideoDevice()
        Try
            ' BeginInvoke needs a window handle. Before the handle exists, the device query is
            ' skipped rather than queued.
            If Me.IsHandleCreated Then Me.BeginInvoke(DirectCast(Sub() _deviceListRd.GetVideodevices(), System.Windows.Forms.MethodInvoker))
        Catch ex As Exception
            LogData("ThreadGetVideoDevice", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same handle guard and BeginInvoke marshalling as ThreadGetVideoDevice, so
    ''' VideoDeviceRec runs on the UI thread.
    ''' </summary>
    Private Sub ThreadVideoDeviceRec()
        Try
            If Me.IsHandleCreated Then Me.BeginInvoke(DirectCast(Sub() VideoDeviceRec(), MethodInvoker))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the capture-format list for the chosen video device. A captureformats key is kept
    ''' when it contains the selected device's text as a substring, and an entry whose text is
    ''' already listed is skipped. This marks the video page edited even while the form's Tag is
    ''' "L".
    ''' </summary>
    Private Sub cbovdev_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Layout stays suspended while the list is rebuilt. ResumeLayout sits after the Try, and
        ' the Catch swallows errors, so layout always resumes.
        cbovcap.SuspendLayout()
        Try
            cbovcap.CBox.Items.Clear()
            pnlVideochat.Tag = "1"
            Dim itm As String
            For Each itm In RemoteDesktop.captureformats.Keys
                Dim it As ItemData = New ItemData(RemoteDesktop.captureformats.Item(itm), itm)
                If itm.ToString.Contains(cbovdev.CBox.Items.Item(cbovdev.CBox.SelectedIndex).ToString) Then
                    If cbovcap.CBox.FindStringExact(it.text) < 0 Then
                        cbovcap.CBox.Items.Add(New ItemData(RemoteDesktop.captureformats.Item(itm), itm))
                    End If
                End If
            Next

            ' Tries to keep the previously shown format. If that text is no longer listed,
            ' FindStringExact returns -1 and the block below falls back to the first item.
            If cbovcap.text <> "" Then
                cbovcap.CBox.SelectedIndex = cbovcap.CBox.FindStringExact(cbovcap.text)
            End If

            ' Stays at -1 only when no key matched the device, which leaves the list empty.
            If cbovcap.CBox.SelectedIndex < 0 Then
                If cbovcap.CBox.Items.Count > 0 Then
                    cbovcap.CBox.SelectedIndex = 0
                End If
            End If
        Catch ex As Exception
            LogData("cbovdev_SelectedIndexChanged", ex)
        End Try
        cbovcap.ResumeLayout()
    End Sub

    Private Sub cbovcap_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' While the form's Tag is "L", selection changes are not recorded as edits to the video
        ' page.
        If Me.Tag <> "L" Then
            pnlVideochat.Tag = "1"
        End If
    End Sub

    Private Sub chkechocancel_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkechocancel.CheckedChanged
        If Me.Tag <> "L" Then
            pnlVoiceChat.Tag = "1"
        End If
    End Sub

    Private Sub trbvoiceact_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles trbvoiceact.ValueChanged
        If Me.Tag <> "L" Then
            pnlVoiceChat.Tag = "1"
        End If
    End Sub

    Private Sub trbvolume_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles trbvolume.ValueChanged
        If Me.Tag <> "L" Then
            pnlVoiceChat.Tag = "1"
        End If
    End Sub


    ''' <summary>
    ''' Serves both the share-cursor and control checkboxes. Unlike most handlers here, it has no
    ''' "L" check.
    ''' </summary>
    Private Sub chksharecursor_Click(sender As Object, e As EventArgs) Handles chksharecursor.Click, chkcontrol.Click
        pnlRemoteDesktop.Tag = "1"
    End Sub

    ''' <summary>
    ''' Applies the new master volume immediately. It only flags that a scroll happened and leaves
    ''' the database write to SaveMasterVolumn on release.
    ''' </summary>
    Private Sub trbvolume_Scroll(sender As Object, e As EventArgs) Handles trbvolume.Scroll
        _masterVolumnTrackbarScrolling = True
        RDHelper.UpdateSoundSettings(UpdateRDType.MasterVolumn, trbvolume.Value)
    End Sub

    ''' <summary>
    ''' A mouse press arms the save. Whether anything is written depends on a Scroll arriving before
    ''' the release.
    ''' </summary>
    Private Sub trbvolume_MouseDown(sender As Object, e As MouseEventArgs) Handles trbvolume.MouseDown
        _masterVolumnTrackbarMouseDown = True
    End Sub

    Private Sub trbvolume_MouseUp(sender As Object, e As MouseEventArgs) Handles trbvolume.MouseUp
        SaveMasterVolumn()

    End Sub

    ''' <summary>
    ''' Key presses arm the save too, so keyboard changes persist on key up just like drags.
    ''' </summary>
    Private Sub trbvolume_KeyDown(sender As Object, e As KeyEventArgs) Handles trbvolume.KeyDown
        _masterVolumnTrackbarMouseDown = True
    End Sub

    Private Sub trbvolume_KeyUp(sender As Object, e As KeyEventArgs) Handles trbvolume.KeyUp
        SaveMasterVolumn()
    End Sub

    ''' <summary>
    ''' Writes the master volume only when both a press and a scroll occurred. For example, pressing
    ''' a key that does not move the slider sets the down flag but not the scrolling flag, so
    ''' nothing is saved. Both flags are cleared on every release, so each gesture is judged on its
    ''' own.
    ''' </summary>
    Private Sub SaveMasterVolumn()
        Try
            If _masterVolumnTrackbarScrolling AndAlso _masterVolumnTrackbarMouseDown Then
                Dim setting As New List(Of Settings)
                setting.Add(New Settings() With {.Type = "mastervolume", .Value = CStr(trbvolume.Value)})
                OMDB.SaveSettings(setting)
            End If

            _masterVolumnTrackbarMouseDown = False
            _masterVolumnTrackbarScrolling = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the master-volume scroll handling for the voice activation level, through its own
    ''' pair of flags.
    ''' </summary>
    Private Sub trbvoiceact_Scroll(sender As Object, e As EventArgs) Handles trbvoiceact.Scroll
        _activationLevelTrackbarScrolling = True
        RDHelper.UpdateSoundSettings(UpdateRDType.ActivationLevel, trbvoiceact.Value)
    End Sub

    Private Sub trbvoiceact_MouseDown(sender As Object, e As MouseEventArgs) Handles trbvoiceact.MouseDown
        _activationLevelTrackbarMouseDown = True
    End Sub

    Private Sub trbvoiceact_MouseUp(sender As Object, e As MouseEventArgs) Handles trbvoiceact.MouseUp
        SaveActivationLevel()

    End Sub

    Private Sub trbvoiceact_KeyDown(sender As Object, e As KeyEventArgs) Handles trbvoiceact.KeyDown
        _activationLevelTrackbarMouseDown = True
    End Sub

    Private Sub trbvoiceact_KeyUp(sender As Object, e As KeyEventArgs) Handles trbvoiceact.KeyUp
        SaveActivationLevel()
    End Sub

    ''' <summary>
    ''' Follows the same rule as SaveMasterVolumn: "voiceactivationlevel" is saved only after a
    ''' press followed by a scroll, and both flags then reset.
    ''' </summary>
    Private Sub SaveActivationLevel()
        Try
            If _activationLevelTrackbarScrolling AndAlso _activationLevelTrackbarMouseDown Then
                Dim setting As New List(Of Settings)
                setting.Add(New Settings() With {.Type = "voiceactivationlevel", .Value = CStr(trbvoiceact.Value)})
                OMDB.SaveSettings(setting)
            End If

            _activationLevelTrackbarMouseDown = False
            _activationLevelTrackbarScrolling = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region
#Region "chatalert"
    ''' <summary>
    ''' Points all five alert-sound boxes at fixed .wav names in the executable's directory. Whether
    ''' those files exist is not checked.
    ''' </summary>
    Private Sub lblRestoreDefault_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles lblRestoreDefault.LinkClicked
        Dim pth As String = System.IO.Path.GetDirectoryName(Application.ExecutablePath)
        txtLogin.TBox.Text = System.IO.Path.Combine(pth, "login.wav")
        txtLogout.TBox.Text = System.IO.Path.Combine(pth, "logout.wav")
        txtMessage.TBox.Text = System.IO.Path.Combine(pth, "message.wav")
        txtRing.TBox.Text = System.IO.Path.Combine(pth, "RING.wav")
        txtBuzz.TBox.Text = System.IO.Path.Combine(pth, "Buzz.wav")
    End Sub
    ''' <summary>
    ''' Plays a file on the device picked in the message-output combo, marked as temporary through
    ''' IsTemp before playback. With no device selected, the cast yields Nothing, reading .text
    ''' throws, and the error is logged.
    ''' </summary>
    Private Sub TempPlaySound(ByVal fileName As String)
        Try
            Dim deviceName As String = CType(cboMessageOutputDevices.CBox.SelectedItem, ItemData).text
            Dim player As IPlaySound = GetSoundDeviceInterface(deviceName)
            player.IsTemp = True
            player.PlaySound(deviceName, fileName)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' TempPlaySound catches its own errors, so StartRingingForVoiceCall still runs when playback
    ''' fails.
    ''' </summary>
    Private Sub lblLoginPlay_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblLoginPlay.Click
        Try
            TempPlaySound(txtLogin.TBox.Text)
            StartRingingForVoiceCall()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub lblLogoutPlay_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblLogoutPlay.Click
        Try
            TempPlaySound(txtLogout.TBox.Text)
            StartRingingForVoiceCall()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub lblMessagePlay_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblMessagePlay.Click
        Try
            TempPlaySound(txtMessage.TBox.Text)
            StartRingingForVoiceCall()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Every Browse handler reuses the shared OFDSound dialog and sets its filter and title again
    ''' each time. Cancelling leaves the text box unchanged.
    ''' </summary>
    Private Sub lblLoginBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblLoginBrowse.Click
        With OFDSound
            .Filter = "Files (*.wav)|*.wav"
            .Title = "Select Sound file"
            .RestoreDirectory = True
            If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                txtLogin.TBox.Text = .FileName
            End If
        End With

    End Sub
    Private Sub lblLogoutBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblLogoutBrowse.Click
        With OFDSound
            .Filter = "Files (*.wav)|*.wav"
            .Title = "Select Sound file"
            .RestoreDirectory = True
            If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                txtLogout.TBox.Text = .FileName
            End If
        End With
    End Sub
    Private Sub lblMessageBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblMessageBrowse.Click
        With OFDSound
            .Filter = "Files (*.wav)|*.wav"
            .Title = "Select Sound file"
            .RestoreDirectory = True
            If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                txtMessage.TBox.Text = .FileName
            End If
        End With
    End Sub

    ''' <summary>
    ''' Follows the same play-then-StartRingingForVoiceCall order as the other preview handlers.
    ''' </summary>
    Private Sub lblRingPlay_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblRingPlay.Click
        Try
            TempPlaySound(txtRing.TBox.Text)
            StartRingingForVoiceCall()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblBuzzPlay_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblBuzzPlay.Click
        Try
            TempPlaySound(txtBuzz.TBox.Text)
            StartRingingForVoiceCall()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblRingBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblRingBrowse.Click
        With OFDSound
            .Filter = "Files (*.wav)|*.wav"
            .Title = "Select Sound file"
            .RestoreDirectory = True
            If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                txtRing.TBox.Text = .FileName
            End If
        End With
    End Sub
    Private Sub lblBuzzBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblBuzzBrowse.Click
        With OFDSound
            .Filter = "Files (*.wav)|*.wav"
            .Title = "Select Sound file"
            .RestoreDirectory = True
            If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                txtBuzz.TBox.Text = .FileName
            End If
        End With
    End Sub
#End Region
    Private Sub stcSettings_SplitterMoved(ByVal sender As Object, ByVal e As SplitterEventArgs) Handles stcSettings.SplitterMoved
        RefreshControlHeight()
    End Sub
    ''' <summary>
    ''' Repaints the panel whose name matches flag's text after trimming and lower-casing. For
    ''' example, " Messages " becomes "messages" and invalidates pnlMsg1. Any other text, or a null
    ''' flag, repaints nothing.
    ''' </summary>
    Private Sub RefreshControlHeight()
        If flag Is Nothing Then Return
        Dim check As String = flag.Text.Trim().ToLower
        Select Case check
            Case "display details"
                pnldisp1.Invalidate()
            Case "messages"
                pnlMsg1.Invalidate()
            Case "other options"
                pnlOther.Invalidate()
            Case "network"
                pnlNetworkk.Invalidate()
        End Select
    End Sub

    ''' <summary>
    ''' SelectionChangeCommitted is raised for user picks in the list, not when code sets
    ''' SelectedIndex. Together with the "L" check, this limits the marking to user choices.
    ''' </summary>
    Private Sub cbocolormode_SelectionChangeCommitted(ByVal sender As Object, ByVal e As EventArgs)
        If Me.Tag <> "L" Then
            pnlRemoteDesktop.Tag = "1"
        End If
    End Sub

    Private Sub cboSndinput_SelectionChangeCommitted(ByVal sender As Object, ByVal e As EventArgs)
        If Me.Tag <> "L" Then
            pnlVoiceChat.Tag = "1"
        End If
    End Sub

    Private Sub cboSndoutput_SelectionChangeCommitted(ByVal sender As Object, ByVal e As EventArgs)
        If Me.Tag <> "L" Then
            pnlVoiceChat.Tag = "1"
        End If
    End Sub

    Private Sub cboMessageOutputDevices_SelectionChangeCommitted(ByVal sender As Object, ByVal e As EventArgs)
        If Me.Tag <> "L" Then
            pnlGeneral.Tag = "1"
        End If
    End Sub

    ''' <summary>
    ''' Marks the remote desktop page on any value change, without the "L" check that the combo
    ''' handlers use.
    ''' </summary>
    Private Sub cbointerval_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        pnlRemoteDesktop.Tag = "1"
    End Sub

    ''' <summary>
    ''' Only digit keys mark the page. Other keys typed into the interval box leave it unmarked.
    ''' </summary>
    Private Sub cbointerval_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        If IsNumeric(e.KeyChar) Then
            pnlRemoteDesktop.Tag = "1"
        End If
    End Sub

    ''' <summary>
    ''' Each sound box's Tag is compared with its current text. The general page is marked only when
    ''' they differ, and a box whose Tag is Nothing never marks it.
    ''' </summary>
    Private Sub SoundFiles_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim tbox As TextBox = DirectCast(sender, TextBox)
        If tbox IsNot Nothing AndAlso tbox.Tag IsNot Nothing AndAlso tbox.Tag.Equals(tbox.Text) = False Then pnlGeneral.Tag = "1"

    End Sub


    ''' <summary>
    ''' ShowDialog blocks until the password dialog closes, so BringToFront runs only after it
    ''' returns.
    ''' </summary>
    Private Sub lblChangePassword_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles lblChangePassword.LinkClicked
        ChangePassword.ShowDialog()
        ChangePassword.BringToFront()
    End Sub

    ''' <summary>
    ''' Queues ThreadLoadRDInit directly and bypasses the _isLoadRDSettings guard in LoadRDInit, so
    ''' each click reloads the devices.
    ''' </summary>
    Private Sub lblRefreshSound_Click_1(ByVal sender As Object, ByVal e As EventArgs) Handles lblRefreshSound.Click
        Try
            Threading.ThreadPool.QueueUserWorkItem(Sub() ThreadLoadRDInit())
        Catch ex As Exception
            LogData("frmSettings_Load1", ex)
        End Try
    End Sub
    Private Sub lblRefreshSound_MouseHover(ByVal sender As Object, ByVal e As EventArgs) Handles lblRefreshSound.MouseHover
        lblRefreshSound.Image = My.Resources.refreshsound_blue
    End Sub
    Private Sub lblRefreshSound_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles lblRefreshSound.MouseLeave
        lblRefreshSound.Image = My.Resources.refreshsound_grey
    End Sub
    ''' <summary>
    ''' Marks both the checkbox itself and the display-options page, so each checkbox's own edit can
    ''' be told apart.
    ''' </summary>
    Private Sub chkFavouriteUsers_CheckedChanged(sender As Object, e As EventArgs) Handles chkFavouriteUsers.CheckedChanged
        If Tag = "L" Then Return
        chkFavouriteUsers.Tag = "1"
        pnldisplayoptions.Tag = "1"
    End Sub
    Private Sub chkRecentUsers_CheckedChanged(sender As Object, e As EventArgs) Handles chkRecentUsers.CheckedChanged
        If Tag = "L" Then Return
        chkRecentUsers.Tag = "1"
        pnldisplayoptions.Tag = "1"
    End Sub
    ''' <summary>
    ''' Sets IsInputKey so Tab is handled here, moving focus from cboPreKeys to cboPreSend. The
    ''' chain starts at txtPremsg1 in the handler below.
    ''' </summary>
    Private Sub cboPreKeys_PreviewKeyDown(ByVal sender As Object, ByVal e As PreviewKeyDownEventArgs)
        If e.KeyCode = Keys.Tab Then
            cboPreSend.Focus()
            e.IsInputKey = True
        End If
    End Sub
    Private Sub txtPremsg1_PreviewKeyDown(ByVal sender As Object, ByVal e As PreviewKeyDownEventArgs)
        If e.KeyCode = Keys.Tab Then
            cboPreKeys.Focus()
            e.IsInputKey = True
        End If
    End Sub


    ''' <summary>
    ''' Returns True only when at least one Allow rule, explicit or inherited, grants every bit of
    ''' FileSystemRights.Write and no Deny rule covers all of them. Rules for every identity count,
    ''' not just the current user. For example, an Allow Write rule for one group plus a Deny Write
    ''' rule for another gives False.
    ''' </summary>
    Private Function CheckFolderPermission(path As String) As Boolean
        Dim rulesAllow As Boolean = False
        Dim rulesDeny As Boolean = False

        Try
            Dim accessControl As DirectorySecurity = Nothing
            Try
                ' A missing folder is rethrown as a plain Exception, so it escapes this function
                ' and reaches the caller's Catch rather than returning False.
                accessControl = Directory.GetAccessControl(path)
            Catch ex As DirectoryNotFoundException
                Throw New Exception("DirectoryNotFoundException")
            End Try

            If accessControl Is Nothing Then Return False

            Dim accessRules As AuthorizationRuleCollection = accessControl.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))

            If accessRules Is Nothing Then Return False

            For Each rule As FileSystemAccessRule In accessRules
                ' Write is a combined flag, so a rule must hold all of its bits to count.
                ' FullControl includes them, while a rule granting only AppendData does not.
                If (FileSystemRights.Write And rule.FileSystemRights) = FileSystemRights.Write Then

                    If rule.AccessControlType = AccessControlType.Allow Then
                        rulesAllow = True
                    ElseIf rule.AccessControlType = AccessControlType.Deny Then
                        rulesDeny = True
                    End If
                End If
            Next
            Return (rulesAllow AndAlso Not rulesDeny)
        Catch ex As UnauthorizedAccessException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Does nothing if the dialog is cancelled or the chosen folder equals FILE_PATH. Otherwise the
    ''' folder must pass CheckFolderPermission before the path is applied.
    ''' </summary>
    Private Sub lblChangeFolder_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblChangeFolder.LinkClicked
        Try
            Using fld As New FolderBrowserDialog()
                fld.Description = ChangeLanguageForText("Select a folder")
                If fld.ShowDialog() = DialogResult.OK _
                AndAlso FILE_PATH <> fld.SelectedPath Then
                    If CheckFolderPermission(fld.SelectedPath) Then
                        txtReceivedFolderPath.TBox.Text = fld.SelectedPath
                        ChangeStoragePath()
                    Else
                        MessageBox.Show(ChangeLanguageForText("No Permission for Folder"), PRODUCT_NAME)
                    End If
                End If
            End Using
        Catch ex As Exception
            LogData("lblChangeFolder_LinkClicked", ex)
        End Try
    End Sub

    ''' <summary>
    ''' When the box differs from FILE_PATH and ChangeFilePath reports success, the method clears
    ''' pnlchat's Tag, saves chat settings, resets the unread mail count to 0 in the database, and
    ''' offers a restart. If ChangeFilePath fails, the box reverts to FILE_PATH. An unchanged path
    ''' only calls SaveStoragePath.
    ''' </summary>
    Private Sub ChangeStoragePath()
        Try
            If FILE_PATH <> txtReceivedFolderPath.TBox.Text Then
                If ChangeFilePath() Then

                    pnlchat.Tag = String.Empty

                    SaveChatSettings()

                    UNREAD_MAIL = 0
                    OMDB.SaveSettingstoDB("unreadmailcount", UNREAD_MAIL)
                    If (MessageBox.Show(ChangeLanguageForText("Need to restart for this change to take effect. Are you sure to continue?"), PRODUCT_NAME, MessageBoxButtons.YesNo) = DialogResult.Yes) Then
                        ' Starts a new copy with the application directory as its argument and
                        ' then exits this one. Answering No keeps the app running with the new
                        ' path already saved.
                        Process.Start(PRODUCT_EXE_NAME & ".exe", System.IO.Path.GetDirectoryName(Application.ExecutablePath))
                        Application.Exit()
                    End If
                Else
                    txtReceivedFolderPath.TBox.Text = FILE_PATH
                End If
            Else
                SaveStoragePath()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblOpenFolder_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblOpenFolder.LinkClicked
        Try
            Dim directory As String = txtReceivedFolderPath.TBox.Text
            ' The path is wrapped in quotes so a folder name containing spaces reaches explorer as
            ' one argument.
            Process.Start("explorer.exe", """" & directory & """")
        Catch ex As Exception
            LogData("lblOpenFolder_LinkClicked", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Rebuilds the default received-files folder as Downloads, then PRODUCT_FOLDER_NAME, then
    ''' Number2String of the stored user id times 1000. A missing or non-numeric id parses to 0 and
    ''' returns early. Integer multiplication is checked, so an id above 2147483 overflows, and the
    ''' Catch logs it.
    ''' </summary>
    Public Sub ResetFolder()
        Try
            Dim tempPath As String
            Dim uid As Integer
            Integer.TryParse(RegistryHelper.GetValue("Settings", RegistryKeyword.UserID), uid)
            If uid = 0 Then Return
            Dim folder As String = KnownFolders.GetPath(KnownFolder.Downloads)
            Dim userFolderName = Number2String(uid * 1000)
            tempPath = Path.Combine(Path.Combine(folder, PRODUCT_FOLDER_NAME), userFolderName)
            ' Creates the folder before it is compared with the current path, so it exists even
            ' when no change is applied.
            CreateDir(tempPath)
            ' ChangeStoragePath, with its restart prompt, runs only when the rebuilt path differs
            ' from the one shown.
            If tempPath <> txtReceivedFolderPath.TBox.Text Then
                txtReceivedFolderPath.TBox.Text = tempPath
                ChangeStoragePath()
            End If
        Catch ex As Exception
            LogData("ResetFolder", ex)
        End Try
    End Sub

    Private Sub lblResetFolder_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblResetFolder.LinkClicked
        ResetFolder()
    End Sub

End Class
