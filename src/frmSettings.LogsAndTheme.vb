' Settings-form handlers for downloading logs, refreshing custom groups from the server, choosing
' a theme, hover styling of the navigation and action labels, listing sound output devices, and
' starting or stopping voice and video tests. A custom-group refresh registers a callback under a
' fresh id, then sends the request with that id, and the callback ends the loading state and
' reloads the groups. The theme chooser, the voice-test object and the video-test object are each
' held in a field so that a later click can reuse, stop or dispose them. The voice test uses its
' button's caption as its running flag, and the video test uses the button's Tag ("T" when idle,
' "S" when running). Hover handlers compare against _selectedlabelname so that the selected
' section keeps its highlight when the pointer leaves.
Option Explicit On

Imports System.CodeDom.Compiler
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Threading
Imports OM
Imports OM.Packet.protocol
Imports OM.RD
Imports OM.Common
Imports Message = OM.Packet.protocol.client.Message

Partial Public Class frmSettings
    Inherits OM.Plugin.frmBorder

#Region "Download Logs"

    ''' <summary>
    ''' Opens the log-download form through DownloadLogsHelper; any exception is logged rather than
    ''' shown to the user.
    ''' </summary>
    Private Sub lnkDownloadLog_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkDownloadLogs.LinkClicked
        Try
            DownloadLogsHelper.ShowDownloadLogsForm()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Starts an asynchronous refresh of the custom groups. The loading icon is shown first, and it
    ''' is switched off again in RefreshCustomGroupResponseFromServer when the response arrives.
    ''' </summary>
    Private Sub lblRefreshCusGroup_Click(sender As Object, e As EventArgs) Handles lblRefreshCusGroup.Click
        Try
            ToggleCustomGroupLoadIcon(True)
            Dim uniqueId As String = GetUniqueAlphaNumericID()
            ' The callback is stored under the same unique id that is passed to the request, and
            ' it is stored before the request is sent, so the handler is in place by the time the
            ' request goes out.
            ToDoDelegateArgTask.Add(uniqueId, AddressOf RefreshCustomGroupResponseFromServer)
            CustomGroupHelper.RequestCustomGroups(uniqueId, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the server's answer to a custom-group refresh. An empty body counts as success and
    ''' triggers a reload; any other body is treated as a message to the user.
    ''' </summary>
    Public Sub RefreshCustomGroupResponseFromServer(m As Message)
        Try
            ' The load icon is cleared before the body is checked, so it stops on both success and
            ' error replies.
            ToggleCustomGroupLoadIcon(False)
            If String.IsNullOrEmpty(m.Body) Then
                LoadCustomGroups()

                If Modcommon.SHOW_FAVOURITE_USERS AndAlso Not Modcommon.RECENT_TAB_SELECTED AndAlso Not Modcommon.ALL_USERS_TAB_SELECTED Then
                    'don't show it in recent users or show all users
                    frmUsers.ShowFavouriteUsers(True)
                End If
            Else
                ' A non-empty body is shown as-is in a message box owned by this form, and the
                ' group list is left untouched.
                MessageBox.Show(Me, m.Body, PRODUCT_NAME)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Chat Background"

    ''' <summary>
    ''' The link reuses the theme button's handler by calling it with Nothing arguments; that
    ''' handler never reads sender or e.
    ''' </summary>
    Private Sub lnkChatBackground_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkChatBackground.LinkClicked
        lblChooseTheme_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Shows a single theme-chooser window. A second click restores and raises the existing window
    ''' instead of creating another one.
    ''' </summary>
    Private Sub lblChooseTheme_Click(sender As Object, e As EventArgs) Handles lblChooseTheme.Click
        Try
            If _chooseTheme IsNot Nothing Then
                ' A minimized chooser would stay hidden when brought to front, so it is first
                ' restored to its normal state.
                If _chooseTheme.WindowState = FormWindowState.Minimized Then _chooseTheme.WindowState = FormWindowState.Normal
                _chooseTheme.BringToFront()
                ' Exiting here also skips AddHandler, so FormClosed is wired only once for each
                ' chooser instance.
                Exit Sub
            Else
                _chooseTheme = New ChooseTheme()
            End If

            Dim workingArea = Screen.FromHandle(Me.Handle).WorkingArea
            Dim frmSettingsPoint = Me.Location
            ' Places the chooser horizontally centred on the label's screen position, shifted
            ' right by 20, and vertically so that its bottom edge sits at the label. Example: form
            ' at (100,50), panel width 200, label at (30,400), title height 40, chooser 300x250
            ' gives X = 100+200+30-150+20 = 200 and Y = 50+40+400-250 = 240. Width / 2 is a
            ' Double, which is converted back to Integer for the Point.
            Dim chooseThemePoint = New Drawing.Point(frmSettingsPoint.X + TableLayoutPanel1.Width + lblChooseTheme.Location.X - (_chooseTheme.Width / 2) + 20, frmSettingsPoint.Y + lblTitle.Height + lblChooseTheme.Location.Y - _chooseTheme.Height)
            _chooseTheme.Location = chooseThemePoint

            ' The field must be cleared when the window closes, otherwise the next click would
            ' call BringToFront on a disposed form.
            AddHandler _chooseTheme.FormClosed, AddressOf CloseChooseTheme

            _chooseTheme.Show()
            _chooseTheme.BringToFront()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the chooser closes, through a relaxed delegate that takes no arguments. It unhooks
    ''' the handler, disposes the form and clears the field so that the next click creates a fresh
    ''' chooser.
    ''' </summary>
    Private Sub CloseChooseTheme()
        Try
            If _chooseTheme IsNot Nothing Then
                RemoveHandler _chooseTheme.FormClosed, AddressOf CloseChooseTheme
                _chooseTheme.Dispose()
            End If

            ' Cleared outside the If so that the field ends up Nothing even if it was already
            ' Nothing.
            _chooseTheme = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the theme only when the box disagrees with IS_DARK_THEME, so setting the box to the
    ''' value it already represents does not re-apply the theme.
    ''' </summary>
    Private Sub chkDarkTheme_CheckedChanged(sender As Object, e As EventArgs) Handles chkDarkTheme.CheckedChanged
        Try
            If IS_DARK_THEME <> chkDarkTheme.Checked Then _
                ChangeTheme(chkDarkTheme.Checked)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "mouse over cursor"

    ''' <summary>
    ''' Hover handlers swap in the blue icon and the blue text colour (20,99,158); the matching
    ''' leave handlers restore the grey colour (85,85,85) and the plain icon.
    ''' </summary>
    Private Sub lblName_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblName.MouseHover
        lblName.Image = My.Resources.Resources.Display_Details_blue
        lblName.ForeColor = System.Drawing.Color.FromArgb(20, 99, 158)
    End Sub

    ''' <summary>
    ''' Also wired to ForeColorChanged, so it runs whenever lblName's fore colour changes, not only
    ''' when the pointer leaves.
    ''' </summary>
    Private Sub lblName_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblName.MouseLeave, lblName.ForeColorChanged
        ' The label whose Name equals _selectedlabelname keeps its blue styling on leave, so the
        ' current section stays highlighted; every leave handler in this region applies the same
        ' check.
        If Not _selectedlabelname.Equals(lblName.Name) Then
            lblName.Image = My.Resources.Resources.DisplayDetails
            lblName.ForeColor = System.Drawing.Color.FromArgb(85, 85, 85)
        End If
    End Sub

    Private Sub lblFilter_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblFilter.MouseHover
        lblFilter.Image = My.Resources.Resources.Filters_bluse_1_
        lblFilter.ForeColor = System.Drawing.Color.FromArgb(20, 99, 158)
    End Sub

    Private Sub lblFilter_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblFilter.MouseLeave
        If Not _selectedlabelname.Equals(lblFilter.Name) Then
            lblFilter.Image = My.Resources.Resources.Filters
            lblFilter.ForeColor = System.Drawing.Color.FromArgb(85, 85, 85)
        End If
    End Sub

    Private Sub lblCustomGroup_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCustomGroup.MouseHover
        lblCustomGroup.Image = My.Resources.Resources.GC1_blue
        lblCustomGroup.ForeColor = System.Drawing.Color.FromArgb(20, 99, 158)
    End Sub

    Private Sub lblCustomGroup_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCustomGroup.MouseLeave
        If Not _selectedlabelname.Equals(lblCustomGroup.Name) Then
            lblCustomGroup.Image = My.Resources.Resources.GC2
            lblCustomGroup.ForeColor = System.Drawing.Color.FromArgb(85, 85, 85)
        End If
    End Sub

    Private Sub lblChatRooms_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblChatRooms.MouseHover
        lblChatRooms.Image = My.Resources.Resources.hash_dark_20_blue
        lblChatRooms.ForeColor = System.Drawing.Color.FromArgb(20, 99, 158)
    End Sub

    Private Sub lblChatRooms_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblChatRooms.MouseLeave
        If Not _selectedlabelname.Equals(lblChatRooms.Name) Then
            lblChatRooms.Image = My.Resources.Resources.hash_dark_20
            lblChatRooms.ForeColor = System.Drawing.Color.FromArgb(85, 85, 85)
        End If
    End Sub

    Private Sub lblPremsg_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblPremsg.MouseHover
        lblPremsg.Image = My.Resources.Resources.Preset_blue
        lblPremsg.ForeColor = System.Drawing.Color.FromArgb(20, 99, 158)
    End Sub

    Private Sub lblPremsg_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblPremsg.MouseLeave
        If Not _selectedlabelname.Equals(lblPremsg.Name) Then
            lblPremsg.Image = My.Resources.Resources.Preset
            lblPremsg.ForeColor = System.Drawing.Color.FromArgb(85, 85, 85)
        End If
    End Sub

    Private Sub lblEscmsg_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblEscmsg.MouseHover
        lblEscmsg.Image = My.Resources.Resources.Escape_blue
        lblEscmsg.ForeColor = System.Drawing.Color.FromArgb(20, 99, 158)
    End Sub

    Private Sub lblEscmsg_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblEscmsg.MouseLeave
        If Not _selectedlabelname.Equals(lblEscmsg.Name) Then
            lblEscmsg.Image = My.Resources.Resources.Escape
            lblEscmsg.ForeColor = System.Drawing.Color.FromArgb(85, 85, 85)
        End If
    End Sub

    Private Sub lblCustomStatus_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCustomStatus.MouseHover
        lblCustomStatus.Image = My.Resources.Resources.status1_blue
        lblCustomStatus.ForeColor = System.Drawing.Color.FromArgb(20, 99, 158)
    End Sub

    Private Sub lblCustomStatus_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCustomStatus.MouseLeave
        If Not _selectedlabelname.Equals(lblCustomStatus.Name) Then
            lblCustomStatus.Image = My.Resources.Resources.status1
            lblCustomStatus.ForeColor = System.Drawing.Color.FromArgb(85, 85, 85)
        End If
    End Sub

    Private Sub lblGeneral_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblGeneral.MouseHover
        lblGeneral.Image = My.Resources.Resources.General_blue_1_
        lblGeneral.ForeColor = System.Drawing.Color.FromArgb(20, 99, 158)
    End Sub

    Private Sub lblGeneral_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblGeneral.MouseLeave
        If Not _selectedlabelname.Equals(lblGeneral.Name) Then
            lblGeneral.Image = My.Resources.Resources.General
            lblGeneral.ForeColor = System.Drawing.Color.FromArgb(85, 85, 85)
        End If
    End Sub

    Private Sub lblChat_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblChat.MouseHover
        lblChat.Image = My.Resources.Resources.chat_blue
        lblChat.ForeColor = System.Drawing.Color.FromArgb(20, 99, 158)
    End Sub

    Private Sub lblChat_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblChat.MouseLeave
        If Not _selectedlabelname.Equals(lblChat.Name) Then
            lblChat.Image = My.Resources.Resources.chat
            lblChat.ForeColor = System.Drawing.Color.FromArgb(85, 85, 85)
        End If
    End Sub

    Private Sub lblRemoteDesktop_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblRemoteDesktop.MouseHover
        lblRemoteDesktop.Image = My.Resources.Resources.view_desktop_s_blue
        lblRemoteDesktop.ForeColor = System.Drawing.Color.FromArgb(20, 99, 158)
    End Sub

    Private Sub lblRemoteDesktop_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblRemoteDesktop.MouseLeave
        If Not _selectedlabelname.Equals(lblRemoteDesktop.Name) Then
            lblRemoteDesktop.Image = My.Resources.Resources.view_desktop_s
            lblRemoteDesktop.ForeColor = System.Drawing.Color.FromArgb(85, 85, 85)
        End If
    End Sub

    Private Sub lblVideochat_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblVideochat.MouseHover
        lblVideochat.Image = My.Resources.Resources.video_unsel_blue
        lblVideochat.ForeColor = System.Drawing.Color.FromArgb(20, 99, 158)
    End Sub

    Private Sub lblVideochat_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblVideochat.MouseLeave
        If Not _selectedlabelname.Equals(lblVideochat.Name) Then
            lblVideochat.Image = My.Resources.Resources.video_unsel
            lblVideochat.ForeColor = System.Drawing.Color.FromArgb(85, 85, 85)
        End If
    End Sub

    Private Sub lblvoicechat_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblvoicechat.MouseHover
        lblvoicechat.Image = My.Resources.Resources.voice_chat1_blue
        lblvoicechat.ForeColor = System.Drawing.Color.FromArgb(20, 99, 158)
    End Sub

    Private Sub lblvoicechat_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblvoicechat.MouseLeave
        If Not _selectedlabelname.Equals(lblvoicechat.Name) Then
            lblvoicechat.Image = My.Resources.Resources.voice_chat1
            lblvoicechat.ForeColor = System.Drawing.Color.FromArgb(85, 85, 85)
        End If
    End Sub

    Private Sub lblLinkserver_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblLinkserver.MouseHover
        lblLinkserver.Image = My.Resources.Resources.ls_1__blue
        lblLinkserver.ForeColor = System.Drawing.Color.FromArgb(20, 99, 158)
    End Sub

    Private Sub lblLinkserver_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblLinkserver.MouseLeave
        If Not _selectedlabelname.Equals(lblLinkserver.Name) Then
            lblLinkserver.Image = My.Resources.Resources.ls_s
            lblLinkserver.ForeColor = System.Drawing.Color.FromArgb(85, 85, 85)
        End If
    End Sub

    ''' <summary>
    ''' Shared by four header labels, with sender giving the label. Only the icon changes here; text
    ''' colour is not touched.
    ''' </summary>
    Private Sub lblOther_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblOther.MouseHover, lblnetwork.MouseHover, lblMessage.MouseHover, lblDisplay.MouseHover
        With DirectCast(sender, System.Windows.Forms.Label)
            ' The grey back colour (217,217,217) selects the minus icon and any other back colour
            ' selects the add icon. The leave handler repeats the same test, so hover and leave
            ' always use the same pair.
            If .BackColor = System.Drawing.Color.FromArgb(217, 217, 217) Then
                .Image = My.Resources.Resources.minus_blue_1_
            Else
                .Image = My.Resources.Resources.add_n_blue
            End If
        End With
    End Sub

    Private Sub lblOther_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblOther.MouseLeave, lblnetwork.MouseLeave, lblMessage.MouseLeave, lblDisplay.MouseLeave
        With DirectCast(sender, System.Windows.Forms.Label)
            If .BackColor = System.Drawing.Color.FromArgb(217, 217, 217) Then
                .Image = My.Resources.Resources.minus
            Else
                .Image = My.Resources.Resources.add_n
            End If
        End With
    End Sub

    ''' <summary>
    ''' The add, edit, delete and refresh action labels below swap between a blue and a plain icon
    ''' with no selection check, because they are never the selected section.
    ''' </summary>
    Private Sub lblAddCusGroup_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblAddCusGroup.MouseHover
        lblAddCusGroup.Image = My.Resources.Resources.add_n_blue
    End Sub

    Private Sub lblAddCusGroup_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblAddCusGroup.MouseLeave
        lblAddCusGroup.Image = My.Resources.Resources.add_n
    End Sub

    Private Sub lblEditCusGroup_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblEditCusGroup.MouseHover
        lblEditCusGroup.Image = My.Resources.Resources.edit_blue
    End Sub

    Private Sub lblEditCusGroup_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblEditCusGroup.MouseLeave
        lblEditCusGroup.Image = My.Resources.Resources.edit
    End Sub

    Private Sub lblDelCusGroup_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblDelCusGroup.MouseHover
        lblDelCusGroup.Image = My.Resources.Resources.delete_blue
    End Sub

    Private Sub lblDelCusGroup_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblDelCusGroup.MouseLeave
        lblDelCusGroup.Image = My.Resources.Resources.delete
    End Sub

    Private Sub lblRefreshCusGroup_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblRefreshCusGroup.MouseHover
        lblRefreshCusGroup.Image = My.Resources.Resources.refresh_blue
    End Sub

    Private Sub lblRefreshCusGroup_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblRefreshCusGroup.MouseLeave
        lblRefreshCusGroup.Image = My.Resources.Resources.refresh
    End Sub

    ''' <summary>
    ''' One handler serves all five sound "play" labels; sender identifies which one to restyle.
    ''' </summary>
    Private Sub lblLoginPlay_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblLoginPlay.MouseHover, lblLogoutPlay.MouseHover, lblMessagePlay.MouseHover, lblBuzzPlay.MouseHover, lblRingPlay.MouseHover
        DirectCast(sender, System.Windows.Forms.Label).Image = My.Resources.Resources.play1_blue
    End Sub

    Private Sub lblLoginPlay_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblLoginPlay.MouseLeave, lblLogoutPlay.MouseLeave, lblMessagePlay.MouseLeave, lblBuzzPlay.MouseLeave, lblRingPlay.MouseLeave
        DirectCast(sender, System.Windows.Forms.Label).Image = My.Resources.Resources.play1
    End Sub

    ''' <summary>
    ''' One handler serves all five sound "browse" labels; hover shows the blue icon and leave
    ''' restores the plain one.
    ''' </summary>
    Private Sub lblLogoutBrowse_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblLogoutBrowse.MouseHover, lblLoginBrowse.MouseHover, lblMessageBrowse.MouseHover, lblBuzzBrowse.MouseHover, lblRingBrowse.MouseHover
        DirectCast(sender, System.Windows.Forms.Label).Image = My.Resources.Resources.more_blue
    End Sub

    Private Sub lblLogoutBrowse_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblLogoutBrowse.MouseLeave, lblLoginBrowse.MouseLeave, lblMessageBrowse.MouseLeave, lblBuzzBrowse.MouseLeave, lblRingBrowse.MouseLeave
        DirectCast(sender, System.Windows.Forms.Label).Image = My.Resources.Resources.more
    End Sub

    Private Sub lblPresetAdd_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblPresetAdd.MouseHover
        lblPresetAdd.Image = My.Resources.Resources.add_n_blue
    End Sub

    Private Sub lblPresetAdd_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblPresetAdd.MouseLeave
        lblPresetAdd.Image = My.Resources.Resources.add_n
    End Sub

    Private Sub lblPresetDelete_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblPresetDelete.MouseHover
        lblPresetDelete.Image = My.Resources.Resources.delete_blue
    End Sub

    Private Sub lblPresetDelete_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblPresetDelete.MouseLeave
        lblPresetDelete.Image = My.Resources.Resources.delete
    End Sub

    Private Sub lblHideUserAdd_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHideUserAdd.MouseHover
        lblHideUserAdd.Image = My.Resources.Resources.add_n_blue
    End Sub

    Private Sub lblHideUserAdd_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHideUserAdd.MouseLeave
        lblHideUserAdd.Image = My.Resources.Resources.add_n
    End Sub

    Private Sub lblHideUserDelete_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHideUserDelete.MouseHover
        lblHideUserDelete.Image = My.Resources.Resources.delete_blue
    End Sub

    Private Sub lblHideUserDelete_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHideUserDelete.MouseLeave
        lblHideUserDelete.Image = My.Resources.Resources.delete
    End Sub

    Private Sub lblHideGroupAdd_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHideGroupAdd.MouseHover
        lblHideGroupAdd.Image = My.Resources.Resources.add_n_blue
    End Sub

    Private Sub lblHideGroupAdd_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHideGroupAdd.MouseLeave
        lblHideGroupAdd.Image = My.Resources.Resources.add_n
    End Sub

    Private Sub lblHideGroupDelete_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHideGroupDelete.MouseHover
        lblHideGroupDelete.Image = My.Resources.Resources.delete_blue
    End Sub

    Private Sub lblHideGroupDelete_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHideGroupDelete.MouseLeave
        lblHideGroupDelete.Image = My.Resources.Resources.delete
    End Sub

    Private Sub lblEscapeAdd_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblEscapeAdd.MouseHover
        lblEscapeAdd.Image = My.Resources.Resources.add_n_blue
    End Sub

    Private Sub lblEscapeAdd_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblEscapeAdd.MouseLeave
        lblEscapeAdd.Image = My.Resources.Resources.add_n
    End Sub

    Private Sub lblEscapeDelete_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblEscapeDelete.MouseHover
        lblEscapeDelete.Image = My.Resources.Resources.delete_blue
    End Sub

    Private Sub lblEscapeDelete_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblEscapeDelete.MouseLeave
        lblEscapeDelete.Image = My.Resources.Resources.delete
    End Sub

    Private Sub lblCusAdd_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCusAdd.MouseHover
        lblCusAdd.Image = My.Resources.Resources.add_n_blue
    End Sub

    Private Sub lblCusAdd_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCusAdd.MouseLeave
        lblCusAdd.Image = My.Resources.Resources.add_n
    End Sub

    Private Sub lblCusDelete_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCusDelete.MouseHover
        lblCusDelete.Image = My.Resources.Resources.delete_blue
    End Sub

    Private Sub lblCusDelete_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCusDelete.MouseLeave
        lblCusDelete.Image = My.Resources.Resources.delete
    End Sub

    Private Sub lblAddCRoom_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblAddCRoom.MouseHover
        lblAddCRoom.Image = My.Resources.Resources.add_n_blue
    End Sub

    Private Sub lblAddCRoom_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblAddCRoom.MouseLeave
        lblAddCRoom.Image = My.Resources.Resources.add_n
    End Sub

    Private Sub lblEditCRoom_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblEditCRoom.MouseHover
        lblEditCRoom.Image = My.Resources.Resources.edit_blue
    End Sub

    Private Sub lblEditCRoom_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblEditCRoom.MouseLeave
        lblEditCRoom.Image = My.Resources.Resources.edit
    End Sub

    Private Sub lblDeleteCRoom_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblDeleteCRoom.MouseHover
        lblDeleteCRoom.Image = My.Resources.Resources.delete_blue
    End Sub

    Private Sub lblDeleteCRoom_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblDeleteCRoom.MouseLeave
        lblDeleteCRoom.Image = My.Resources.Resources.delete
    End Sub

    Private Sub lblVideoRefresh_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblVideoRefresh.MouseHover
        lblVideoRefresh.Image = My.Resources.Resources.refreshvideo_blue
    End Sub

    Private Sub lblVideoRefresh_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblVideoRefresh.MouseLeave
        lblVideoRefresh.Image = My.Resources.Resources.refreshvideo
    End Sub
#End Region

#Region "Other Events"

    ''' <summary>
    ''' Combo-box item that pairs display text with an id. ToString returns the text, so the combo
    ''' displays it and FindStringExact matches against it.
    ''' </summary>
    Public Structure ItemData
        Public text As String
        Public id As String

        Public Sub New(text As String, id As String)
            Me.text = text
            Me.id = id
        End Sub

        Public Overrides Function ToString() As String
            Return Me.text
        End Function
    End Structure

#End Region

#Region "Audio"

    ''' <summary>
    ''' Fills the message-sound output combo from RemoteDesktop.SoundoutputDev1 and selects the
    ''' device named by MESSAGE_SOUND_DEVICE, or the first device if that name is not found.
    ''' </summary>
    Private Sub LoadOutputDevices()
        Try
            cboMessageOutputDevices.SuspendLayout()
            ' Cleared first so that repeated calls do not add duplicate entries.
            cboMessageOutputDevices.CBox.Items.Clear()

            For Each key As Integer In RemoteDesktop.SoundoutputDev1.Keys
                ' The device name becomes the display text; the Integer key is converted to a
                ' string to fill ItemData.id.
                cboMessageOutputDevices.CBox.Items.Add(New ItemData(RemoteDesktop.SoundoutputDev1(key), key))
            Next

            ' FindStringExact returns -1 when no item text matches, and that case falls back to
            ' index 0. Example: with devices "A" and "B" and a saved name "C", the first device
            ' "A" is selected.
            Dim selectedOP As Int16 = cboMessageOutputDevices.CBox.FindStringExact(MESSAGE_SOUND_DEVICE)
            If selectedOP < 0 Then selectedOP = 0
            ' Skipped on an empty list, because setting SelectedIndex to 0 with no items would
            ' throw.
            If cboMessageOutputDevices.CBox.Items.Count > 0 Then cboMessageOutputDevices.CBox.SelectedIndex = selectedOP
        Catch ex As Exception
            LogData(ex)
        End Try
        ' Placed outside the Try so that layout resumes even when filling the list fails.
        cboMessageOutputDevices.ResumeLayout()
    End Sub

#End Region

#Region "Test Voice Chat"
    ''' <summary>
    ''' Toggles the voice test. If a test is running, the click stops it and returns; otherwise it
    ''' starts a test with the selected input and output devices.
    ''' </summary>
    Private Sub lblTestVoiceChat_Click(sender As Object, e As EventArgs) Handles lblTestVoiceChat.Click
        Try
            If CloseTestVoiceChat() Then Exit Sub

            Dim sendad As ItemData = CType(cboSndinput.CBox.SelectedItem, ItemData)
            Dim recvad As ItemData = CType(cboSndoutput.CBox.SelectedItem, ItemData)
            Dim reason As String = String.Empty

            ' The button is switched to its red "Stop" state before the test starts, because
            ' CloseTestVoiceChat later recognises a running test by this caption.
            lblTestVoiceChat.Text = ChangeLanguageForText("Stop Test Voice")
            lblTestVoiceChat.BackColor = ToColor("#FC4136")
            lblTextVoiceChatStatus.Visible = False
            lblTextVoiceChatStatus.Text = String.Empty

            ' The voice-test RemoteDesktop is created and initialised once, then reused by later
            ' tests.
            If _voiceTestRd Is Nothing Then
                _voiceTestRd = New RemoteDesktop()
                _voiceTestRd.Init()
            End If

            ' When the test does not start, the status label shows whatever reason holds after the
            ' call, and the button returns to its green "Test Voice" state.
            If Not _voiceTestRd.TestVoiceChat(sendad.id, recvad.id, chkechocancel.Checked, reason) Then
                lblTextVoiceChatStatus.Visible = True
                lblTextVoiceChatStatus.Text = reason

                ResetTestVoiceChat()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Restores the video-test button's localized caption and green colour; the Tag is left for the
    ''' caller to set.
    ''' </summary>
    Private Sub ResetTestVideoChat()
        lbltestvideo.Text = ChangeLanguageForText("Test Video")
        lbltestvideo.BackColor = ToColor("#5CB85C")
    End Sub

    Private Sub ResetTestVoiceChat()
        lblTestVoiceChat.Text = ChangeLanguageForText("Test Voice")
        lblTestVoiceChat.BackColor = ToColor("#5CB85C")
    End Sub

    ''' <summary>
    ''' Stops a running video test only when Tag is "S": it resets Tag to "T", clears the shared
    ''' VideoBmp and the preview, closes the video and drops _rd.
    ''' </summary>
    Private Sub closeTestvideochat()
        Try
            If lbltestvideo.Tag = "S" Then
                lbltestvideo.Tag = "T"
                RemoteDesktop.VideoBmp = Nothing
                picvideo.Image = Nothing
                If _rd IsNot Nothing Then
                    _rd.closeVideo()
                End If
                ResetTestVideoChat()
                _rd = Nothing
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True when a running voice test was stopped. It returns False when the caption shows
    ''' no test is running, and also after a logged exception, because the Boolean return value
    ''' defaults to False.
    ''' </summary>
    Private Function CloseTestVoiceChat() As Boolean
        Try
            ' Compared with the localized caption, so this check matches only captions set through
            ' ChangeLanguageForText.
            If lblTestVoiceChat.Text <> ChangeLanguageForText("Stop Test Voice") Then Return False

            _voiceTestRd.CloseTestVoiceChat()

            ResetTestVoiceChat()

            Return True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#End Region

#Region "Test Video Chat"

    ''' <summary>
    ''' Runs ThreadLoadRDInit on a thread-pool thread so that the UI thread is not blocked. The Try
    ''' covers only the queueing, not exceptions raised inside the work item.
    ''' </summary>
    Private Sub lblVideoRefresh_Click(sender As Object, e As EventArgs) Handles lblVideoRefresh.Click
        Try
            ThreadPool.QueueUserWorkItem(
               Sub()
                   ThreadLoadRDInit()
               End Sub)
        Catch ex As Exception
            LogData("lblVideoRefresh_Click", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts or stops the video test based on Tag: "T" starts a test and "S" stops it. Any other
    ''' value, including Nothing, only resets Tag to "T" and the button, so a second click is then
    ''' needed to start.
    ''' </summary>
    Private Sub lbltestvideo_Click(sender As Object, e As EventArgs) Handles lbltestvideo.Click
        Try
            If lbltestvideo.Tag = "T" Then
                lbltestvideo.Text = ChangeLanguageForText("Stop Test Video")
                lbltestvideo.BackColor = ToColor("#FC4136")
                ' A new RemoteDesktop is created for each test and dropped when the test ends,
                ' unlike the voice-test object, which is reused.
                _rd = New OM.RD.RemoteDesktop
                _rd.Init()
                ' Only a successful TestVideo marks the test as running and subscribes
                ' SendLocalVideo to SendLocalVideoImg. On failure the video is closed and the
                ' button is reset at once.
                If _rd.TestVideo Then
                    lbltestvideo.Tag = "S"
                    AddHandler _rd.SendLocalVideo, AddressOf SendLocalVideoImg
                Else
                    lbltestvideo.Tag = "T"
                    _rd.closeVideo()
                    ResetTestVideoChat()
                    _rd = Nothing
                End If
            ElseIf lbltestvideo.Tag = "S" Then
                lbltestvideo.Tag = "T"
                ' Clears the shared VideoBmp and the preview before closing, so no stale frame
                ' stays on screen after the test stops.
                RemoteDesktop.VideoBmp = Nothing
                picvideo.Image = Nothing
                _rd.closeVideo()
                ResetTestVideoChat()
                _rd = Nothing
            Else
                lbltestvideo.Tag = "T"
                ResetTestVideoChat()
            End If
        Catch ex As Exception
            LogData("lblVideoRefresh_Click", ex)
        End Try
    End Sub

#End Region

End Class
