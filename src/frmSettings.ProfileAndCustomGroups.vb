' Handles the profile and custom-group parts of the settings form: it publishes the user's phone,
' email and photo to the server as a vCard set request, lets the user pick, crop or clear the
' profile photo, checks email input, deletes escape and preset messages, and deletes custom groups
' through a server round trip. Photo state lives in pctPhoto.Tag: "1" means a newly cropped image
' and "2" means a cleared photo, and PublishUserProfile reads that tag to decide what to send.
' Edits set pnldisplayoptions.Tag to "1", which lblSaveSettings_Click reads to decide whether the
' form closes after saving. Custom-group deletion registers its reply handler under a unique
' request id before the request goes out, and the list row is removed only when the reply arrives.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports OM.Plugin
Imports System.Windows.Forms
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports OM.Common
Imports OM.File
Imports LinksServer.DB
Imports System.Management
Imports System.Linq
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Security.Cryptography
Imports OM.Packet.protocol
Imports OM.Common.Modcommon
Imports OM.User


Partial Public Class frmSettings
    Inherits frmBorder

#Region "ChangePhoto"

    ''' <summary>
    ''' Builds one vCard set IQ holding phone, email and any photo change, then sends it with
    ''' VCardIQCallback as the reply handler. Any exception before Send is logged, and in that case
    ''' nothing is sent.
    ''' </summary>
    Private Sub PublishUserProfile()
        Dim iq As protocol.iq.VcardIq
        Dim elem As Element
        Dim profilefile As String
        Dim profileSmallFile As String

        Try
            iq = New protocol.iq.VcardIq
            iq.Type = OM.Packet.protocol.client.IqType.set
            ' IqGrabber later matches the server reply to VCardIQCallback through this id.
            iq.Id = Id.GetNextId()

            ' Phone and email are always added, even when blank, whatever the photo tag holds.
            elem = New Element("MOBILE_PHONE")
            elem.Value = txtPhone.TBox.Text
            iq.Vcard.AddChild(elem)
            elem = New Element("EMAIL")
            elem.Value = txtEmail.TBox.Text
            iq.Vcard.AddChild(elem)

            ' Photo work runs only when the tag is set. An empty tag, left by a cancelled file
            ' dialog, passes the Nothing check but matches neither case below.
            If pctPhoto.Tag IsNot Nothing Then
                If Not String.IsNullOrEmpty(pctPhoto.Tag) Then
                    ' Gets the key of the currently stored photo so that its large and small
                    ' cached files can be deleted once the new photo or the clearing has been
                    ' handled.
                    Dim photo As OM.OMDB.DTO.Photo = Modcommon.OMDB.GetPhoto(ExClient.Client.UserId)
                    If photo IsNot Nothing Then
                        profilefile = IO.Path.Combine(Modcommon.PROFILE_PATH, photo.PhotoKey)
                        profileSmallFile = IO.Path.Combine(Modcommon.PROFILE_SMALL_PATH, photo.PhotoKey)
                    End If
                End If
                ' Temporary working file that is deleted before it is written and again after the
                ' photo has been saved under its final name.
                Dim lpath As String = IO.Path.Combine(Modcommon.PROFILE_PATH, "UserPhoto.jpeg")
                Select Case pctPhoto.Tag
                    Case "1"
                        OM.Common.Func.DeleteFile(lpath)
                        ' Resizes only when both sides of the image exceed PROFILE_SIZE.
                        If (pctPhoto.Image.Width > PROFILE_SIZE And pctPhoto.Image.Height > PROFILE_SIZE) Then
                            Dim bmp As New Bitmap(pctPhoto.Image)
                            ImageHelper.Resize(bmp, CInt(PROFILE_SIZE), CInt(PROFILE_SIZE), lpath)
                        Else
                            pctPhoto.Image.Save(lpath)
                        End If
                        Dim photoImage As Image = OM.Common.Modcommon.ImageFromFile(lpath)
                        ' The final name is "U", then the user id, then a ten-digit MMddhhmmss
                        ' stamp. "hh" is the 12-hour clock, and the name has no file extension.
                        Dim name As String = $"U{ExClient.Client.UserId}{Now.ToString("MMddhhmmss", System.Globalization.CultureInfo.InvariantCulture)}"
                        Dim bigProfilePath = IO.Path.Combine(Modcommon.PROFILE_PATH, name)
                        ' This copy in PROFILE_PATH is the file that the new photo key stored in
                        ' the database points to.
                        photoImage.Save(bigProfilePath)
                        ' Newer servers receive the photo as a file transfer. Older servers
                        ' receive it embedded in the vCard as JPEG.
                        If Is_Above_1_8_1_Server() Then

                            SendProfileAsFile(bigProfilePath)
                        Else

                            Dim p As New protocol.iq.Photo
                            p.SetImage(photoImage, ImageFormat.Jpeg)
                            iq.Vcard.AddChild(p)
                        End If
                        ' Removes any small copy stored under the new name before the photo is
                        ' loaded again by key for the user list.
                        OM.Common.Func.DeleteFile(IO.Path.Combine(Modcommon.PROFILE_SMALL_PATH, name))
                        Dim imageNew As Image = Modcommon.GetUserPhotofromkey(name, ExClient.Client.UserId)
                        frmUsers.SetUserPhoto(ExClient.Client.UserId, imageNew)
                        Actions.AddPhotoToDB(ExClient.Client.UserId, name, ImageFormat.Jpeg.ToString())

                        OM.Common.Func.DeleteFile(lpath)

                    ' Clearing adds an empty Photo element to the vCard, shows the placeholder
                    ' already in pctPhoto (set by lblClearPhoto_Click) in the user list, and
                    ' deletes the database photo row.
                    Case "2"
                        Dim photo As New protocol.iq.Photo()
                        iq.Vcard.AddChild(photo)
                        Dim image = pctPhoto.Image
                        frmUsers.SetUserPhoto(ExClient.Client().UserId, image)
                        Modcommon.OMDB.DeletePhoto(ExClient.Client.UserId)
                End Select
                ' Runs after either case and also for an empty tag, deleting the cached files of
                ' the photo found earlier.
                OM.Common.Func.DeleteFile(profilefile)
                OM.Common.Func.DeleteFile(profileSmallFile)
            End If
            ' The callback is registered before Send so that a fast reply still finds its handler.
            ExClient.Client().IqGrabber.Add(iq.Id, New OM.Client.IqCB(AddressOf VCardIQCallback), Nothing)
            ExClient.Client.Send(iq)
        Catch ex As Exception
            Func.LogData("PublishUserProfile", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The IQ contents are not inspected. BeginInvoke queues Show on the form's UI thread, so this
    ''' works whichever thread delivers the reply.
    ''' </summary>
    Private Sub VCardIQCallback(sender As Object, iq As OM.Packet.protocol.client.IQ, data As Object)
        Try
            BeginInvoke(New MethodInvoker(Sub() Show()))

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a file transfer of the saved photo to the user's own JID. Failures are only logged,
    ''' so PublishUserProfile still sends its vCard.
    ''' </summary>
    Private Sub SendProfileAsFile(profilePath As String)
        Try
            Dim sendFile As New FileTransfer()
            sendFile.Init(ExClient.Client.MyJid, profilePath, "", True, "", False, "", "", 1, "", True, "", False, "", "", "", "", False, False, False, False, False, False, False, False, #1/1/1900#, "", "", "", True, "", False, False)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "Change text on textbox when entering is left"

    ''' <summary>
    ''' Warns and returns focus only when the text is non-blank, has an invalid format, and Tag is
    ''' not "V". Save and Cancel set "V" first, so clicking them does not trigger a second prompt
    ''' here.
    ''' </summary>
    Private Sub txtEmail_LostFocus(sender As Object, e As EventArgs)
        If Not IsValidEmailFormat(txtEmail.TBox.Text) AndAlso Not txtEmail.TBox.Text.Trim.Equals("") AndAlso Not txtEmail.Tag = "V" Then
            MessageBox.Show(Modcommon.ChangeLanguageForText("Please enter a valid email id"), Modcommon.PRODUCT_NAME)
            txtEmail.TBox.Focus()
            Exit Sub
        End If
    End Sub

    Private Sub txtemail_TextChanged(sender As Object, e As EventArgs)
        Try
            ' While the form's Tag is "L", text changes are not recorded as edits.
            If Tag = "L" Then Exit Sub
            ' Marks pending profile edits. lblSaveSettings_Click reads this mark to decide whether
            ' the form closes.
            pnldisplayoptions.Tag = "1"
            If txtEmail.Equals("") Then
                CheckSettingsRTL(txtEmail, False)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The status, reply, preset and escape handlers follow the same RTL check as
    ''' txtemail_TextChanged, but they have no "L" guard and do not mark an edit.
    ''' </summary>
    Private Sub txtStatus_TextChanged(sender As Object, e As EventArgs)
        Try

            If txtStatus.Equals("") Then
                CheckSettingsRTL(txtStatus, False)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub txtReplyMsg_TextChanged(sender As Object, e As EventArgs)
        Try
            If txtReplyMsg.Equals("") Then
                CheckSettingsRTL(txtReplyMsg, False)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub txtPremsg1_TextChanged(sender As Object, e As EventArgs)
        Try
            If txtPremsg1.Equals("") Then
                CheckSettingsRTL(txtPremsg1, False)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub txtescape_TextChanged(sender As Object, e As EventArgs)
        Try
            If txtEscape.Equals("") Then
                CheckSettingsRTL(txtEscape, False)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The phone box marks an edit in the same way as the email box, because both values go into
    ''' the published vCard.
    ''' </summary>
    Private Sub txtphone_TextChanged(sender As Object, e As EventArgs)
        Try
            If Tag = "L" Then Exit Sub
            pnldisplayoptions.Tag = "1"
            If txtPhone.Equals("") Then
                CheckSettingsRTL(txtPhone, False)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region

#Region "clickevents"
    ''' <summary>
    ''' Lets the user pick an image file, scales it to the 413x423 crop area, centres that area in
    ''' frmPhoto's panel and shows the crop dialog modally. OnSetImage receives the result.
    ''' </summary>
    Private Sub lblChangePhoto_Click(sender As Object, e As EventArgs) Handles lblChangePhoto.Click
        Try
            With ofdPhoto
                .FileName = String.Empty
                .Filter = "Image files (*.jpg, *.jpeg, *.jpe, *.jfif, *.png) | *.jpg; *.jpeg; *.jpe; *.jfif; *.png"
                .Title = "Select Photo"
                .RestoreDirectory = True


                Dim result As DialogResult = .ShowDialog()
                ' An untouched Tag becomes empty. A cancel, here or in the crop dialog, keeps an
                ' earlier "1" or "2"; OnSetImage sets "1".
                If pctPhoto.Tag Is Nothing Then pctPhoto.Tag = String.Empty
                ' Nothing happens after a cancelled dialog except the tag reset above.
                If result = System.Windows.Forms.DialogResult.OK Then
                    Dim width As Integer = 413
                    Dim height As Integer = 423
                    Dim image As Image = OM.Common.Modcommon.ImageFromFile(.FileName)
                    Dim resizedImage As Image = frmPhoto.ResizeImage(.FileName, image, New Drawing.Size(width, height), True, True)
                    frmPhoto.picSelectPhoto.Width = width
                    frmPhoto.picSelectPhoto.Height = height

                    frmPhoto.picSelectPhoto.Image = resizedImage
                    ' Centring halves the spare space. For example, with a hypothetical
                    ' 500-pixel-wide panel, (500 - 413) / 2 = 43.5, which the implicit Integer
                    ' conversion rounds to 44.
                    frmPhoto.picSelectPhoto.Location = New Point((frmPhoto.pnlPhoto.Width - frmPhoto.picSelectPhoto.Width) / 2, (frmPhoto.pnlPhoto.Height - frmPhoto.picSelectPhoto.Height) / 2)
                    ' Handlers are attached on every opening and detached in OnRemovePhotoHandler
                    ' when the dialog closes, so repeated openings do not stack subscriptions.
                    AddHandler frmPhoto.SetImage, AddressOf OnSetImage
                    AddHandler frmPhoto.FormClosed, AddressOf OnRemovePhotoHandler
                    frmPhoto.ShowDialog()
                    frmPhoto.BringToFront()
                End If
            End With
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Receives the cropped bitmap from frmPhoto and sets tag "1", so the next PublishUserProfile
    ''' saves and sends it.
    ''' </summary>
    Private Sub OnSetImage(bmap As Bitmap)
        Try
            pnldisplayoptions.Tag = "1"
            pctPhoto.Tag = "1"
            pctPhoto.Image = bmap
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnRemovePhotoHandler(sender As Object, e As FormClosedEventArgs)
        Try
            RemoveHandler frmPhoto.SetImage, AddressOf OnSetImage
            RemoveHandler frmPhoto.FormClosed, AddressOf OnRemovePhotoHandler
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sets tag "2" so that publishing sends an empty photo. It clears PhotoKey on the current user
    ''' object before asking GetUserPhoto for the image to preview.
    ''' </summary>
    Private Sub lblClearPhoto_Click(sender As Object, e As EventArgs) Handles lblClearPhoto.Click
        If Tag = "L" Then Exit Sub
        pnldisplayoptions.Tag = "1"
        pctPhoto.Tag = "2"
        Dim user As LUser = DirectCast(OM.User.UserServices.GetCurrentUser(), LUser)
        user.PhotoKey = String.Empty
        pctPhoto.Image = Modcommon.GetUserPhoto(CInt(user.UserId), user.UserStatus, True, True, True)
    End Sub

    ''' <summary>
    ''' On Yes, marks the link-server and general panels as changed so SaveGeneralSettings writes
    ''' them, then starts a new instance of the executable and exits. On No, the combo box goes back
    ''' to the current language.
    ''' </summary>
    Private Sub cboLanguage_SelectionChangeCommitted(sender As Object, e As EventArgs)
        Try
            If Tag = "L" Then Exit Sub
            If MessageBox.Show(Modcommon.ChangeLanguageForText("Need to restart for this change to take effect. Are you sure to continue?"), Modcommon.PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                pnlLinkserver.Tag = "1"
                pnlGeneral.Tag = "1"
                SaveGeneralSettings()
                Process.Start(IO.Path.Combine(IO.Path.GetDirectoryName(Application.ExecutablePath), $"{Modcommon.PRODUCT_EXE_NAME}.exe"))
                Application.Exit()
            Else
                cboLanguage.CBox.Text = OM_LANGUAGE
            End If


        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The custom-group list is reloaded each time the panel is opened.
    ''' </summary>
    Private Sub lblCustomGroup_Click(sender As Object, e As EventArgs) Handles lblCustomGroup.Click
        LoadCustomGroups()
        showpanel(PnlCustomGroup, lblCustomGroup)
        _selectedlabelimg = My.Resources.Resources.GC2
    End Sub

#End Region

#Region "Addcustomgroup"

    ''' <summary>
    ''' Only one custom-group window exists, shared through frmUsers.FrmCusgroup, and an open one is
    ''' simply brought forward. When editroom is non-empty, a row must be selected, and an "M" in
    ''' its third column blocks editing.
    ''' </summary>
    Private Sub AddChatRoomclick(Optional editroom As String = "", Optional cid As Integer = 0)
        Try
            If frmUsers.FrmCusgroup IsNot Nothing Then
                frmUsers.FrmCusgroup.Show()
                frmUsers.FrmCusgroup.BringToFront()
            Else
                If Not editroom.Equals("") AndAlso lsvChatRooms.SelectedItems(0).SubItems(2).Text.Equals("M") Then
                    MessageBox.Show(Modcommon.ChangeLanguageForText("No permission to edit"), Modcommon.PRODUCT_NAME)
                    Exit Sub
                End If
                frmUsers.FrmCusgroup = New frmCustomGroupsNew(False, True, "", editroom, cid, False, True, False)
                frmUsers.FrmCusgroup.StartPosition = FormStartPosition.CenterScreen
                frmUsers.FrmCusgroup.Show()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Number stays 0 when nothing is selected, which lblAddCusGroup_Click ensures by clearing the
    ''' selection. Otherwise it takes the id from the selected row's second column.
    ''' </summary>
    Private Sub AddCustomGroup()
        Dim Number As Long
        Try
            If lsvCustomGroup.SelectedItems.Count > 0 Then
                Long.TryParse(CInt(lsvCustomGroup.SelectedItems(0).SubItems(1).Text), Number)
            End If
            frmUsers.OpenCustomGroupPopup(Number)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Deletecustomgroups"

    ''' <summary>
    ''' The first column fills the list width minus 25 pixels when a vertical scrollbar shows, and
    ''' minus 10 otherwise. For example, a 300-pixel list gives 275 or 290.
    ''' </summary>
    Public Sub AdjustListViewWidth(lsv As ListView)
        Try
            If Modcommon.IsVScrollVisible(lsv.Handle) Then
                lsv.Columns(0).Width = lsv.Width - 25
            Else
                lsv.Columns(0).Width = lsv.Width - 10
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the first selected row from the list only. With no selection, the indexer throws and
    ''' the exception is logged.
    ''' </summary>
    Private Sub DeleteCusGroup()
        Try
            lsvCustomGroup.SelectedItems(0).Remove()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' After confirmation, removes the selected items, marks pnlEscape as changed, and puts the add
    ''' button and text box back into their add state.
    ''' </summary>
    Private Sub DeleteEscapeMessage()
        Try
            If lsvEscape.SelectedItems.Count = 0 Then Exit Sub
            If MessageBox.Show(Modcommon.ChangeLanguageForText("Are you sure to delete the selected item(s)?"), Modcommon.PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                For Each lis As ListViewItem In lsvEscape.SelectedItems
                    If lis Is Nothing Then Exit Sub
                    lsvEscape.Items.Remove(lis)
                    pnlEscape.Tag = "1"
                    lblEscapeAdd.Image = My.Resources.add
                    lblEscapeAdd.Tag = String.Empty
                    txtEscape.TBox.Text = String.Empty
                Next lis
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Works on the first selected row and shows its trimmed first cell in the prompt. On Yes, the
    ''' editor is reset with no key chosen and the first send option selected. The selection is
    ''' cleared whatever the answer.
    ''' </summary>
    Private Sub DeletePresetMessage()
        Try
            Dim dgvrow As DataGridViewRow = dgvPremsg.SelectedRows(0)
            If dgvrow Is Nothing Then Exit Sub
            If MessageBox.Show(Modcommon.ChangeLanguageForText("Are you sure to delete the selected item(s)") & " ' " & dgvrow.Cells(0).Value.Trim & " ' ?", Modcommon.PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                dgvPremsg.Rows.Remove(dgvrow)
                pnlPreset.Tag = "1"
                lblPresetAdd.Image = My.Resources.add
                lblPresetAdd.Tag = "A"
                txtPremsg1.TBox.Text = String.Empty
                cboPreKeys.CBox.SelectedIndex = -1
                cboPreSend.CBox.SelectedIndex = 0
            End If
            dgvPremsg.ClearSelection()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "ClickEvents_customgroup"

    Private Sub lblAddCusGroup_Click(sender As Object, e As EventArgs) Handles lblAddCusGroup.Click
        lsvCustomGroup.SelectedItems.Clear()
        AddCustomGroup()
    End Sub
    Private Sub lblEditCusGroup_Click(sender As Object, e As EventArgs) Handles lblEditCusGroup.Click
        If lsvCustomGroup.SelectedItems.Count = 0 Then Exit Sub
        AddCustomGroup()
    End Sub

    ''' <summary>
    ''' After confirmation, disables the buttons and shows the load icon, maps the local group id to
    ''' the server's id, and sends the request. The row stays in the list until the reply arrives.
    ''' </summary>
    Private Sub lblDelCusGroup_Click(sender As Object, e As EventArgs) Handles lblDelCusGroup.Click
        Try
            If lsvCustomGroup.SelectedItems.Count = 0 Then Exit Sub
            Dim row As ListViewItem = lsvCustomGroup.SelectedItems(0)
            If row Is Nothing Then Exit Sub
            If MessageBox.Show(Modcommon.ChangeLanguageForText("Are you sure to delete the selected item") & " ' " & row.Text.Trim & " ' ?", Modcommon.PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                ToggleCustomGroupLoadIcon(True)
                Dim request As String = Func.GetUniqueAlphaNumericID()
                Dim customGroupId As Long
                Long.TryParse(row.SubItems(1).Text, customGroupId)
                ' Fix for call #2308 (Deleting a custom group does not delete the group at server level)
                Dim serverCustomGroupID As Long = Modcommon.OMDB.GetServerCustomGroupID(customGroupId)
                ' The callback is registered under the request id before sending, so the reply can
                ' be routed back to AddCustomGroupResponseFromServer.
                ToDoDelegateArgTask.Add(request, AddressOf AddCustomGroupResponseFromServer)
                CustomGroupHelper.AddCustomGroupToServer(request, serverCustomGroupID, "", False, "", "", "")
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An empty body means success: the row selected when the reply arrives is removed, and
    ''' favourites are refreshed only when they are shown and neither the recent tab nor the
    ''' all-users tab is active. A non-empty body is shown to the user as an error message.
    ''' </summary>
    Public Sub AddCustomGroupResponseFromServer(m As OM.Packet.protocol.client.Message)
        Try
            ToggleCustomGroupLoadIcon(False)
            If String.IsNullOrEmpty(m.Body) Then
                If lsvCustomGroup.SelectedItems.Count > 0 Then
                    Dim row As ListViewItem = lsvCustomGroup.SelectedItems(0)
                    If row IsNot Nothing Then
                        lsvCustomGroup.Items.Remove(row)
                    End If
                End If
                If Modcommon.SHOW_FAVOURITE_USERS AndAlso Not Modcommon.RECENT_TAB_SELECTED AndAlso Not Modcommon.ALL_USERS_TAB_SELECTED Then
                    frmUsers.ShowFavouriteUsers(True)
                End If
            Else
                MessageBox.Show(Me, m.Body, PRODUCT_NAME)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' True disables refresh and delete and shows the load image. False reverses all three.
    ''' </summary>
    Private Sub ToggleCustomGroupLoadIcon(val As Boolean)
        lblRefreshCusGroup.Enabled = Not val
        lblDelCusGroup.Enabled = Not val
        picCustomGroupLoad.Visible = val
    End Sub

#End Region

#Region "Clickevents_Save/cancel/panels"

    ''' <summary>
    ''' Tag "V" is set first so that focus leaving the email box does not prompt as well. On a
    ''' failed check it is cleared so that LostFocus validation resumes. The edit mark is read
    ''' before Applysettings runs, and the form closes only when that mark was not "1".
    ''' </summary>
    Private Sub lblSaveSettings_Click(sender As Object, e As EventArgs) Handles lblSaveSettings.Click
        Try
            txtEmail.Tag = "V"
            If Not IsValidEmailFormat(txtEmail.TBox.Text) AndAlso Not txtEmail.TBox.Text.Trim.Equals("") Then
                MessageBox.Show(Modcommon.ChangeLanguageForText("Please enter a valid email id"), Modcommon.PRODUCT_NAME)
                txtEmail.TBox.Focus()
                txtEmail.Tag = String.Empty
                Exit Sub
            End If
            SaveEmailToDB()
            Dim previoustab As String = pnldisplayoptions.Tag
            OM.OMDB.OMRepository.ClearSettingsFromMemory()
            Applysettings()
            If Not previoustab = "1" Then Me.Close()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblCancelSettings_Click(sender As Object, e As EventArgs) Handles lblCancelSettings.Click
        txtEmail.Tag = "V"
        Me.Close()
    End Sub

#End Region

#Region "Group_boxes_paints"

    ''' <summary>
    ''' Draws a dotted box starting 30 pixels below the panel's top. Its height is the control count
    ''' times control 0's height plus twice the gap between control 1's bottom and control 0's top.
    ''' For example, height 20, control 0 at Y 60 and control 1 at Y 35 give a gap of 5, so six
    ''' controls give 130. The panel needs at least two controls.
    ''' </summary>
    Private Sub pnldisp1_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles pnldisp1.Paint
        Using pen__1 As New System.Drawing.Pen(Color.Black)
            pen__1.DashStyle = System.Drawing.Drawing2D.DashStyle.Dot
            Dim cheight As Integer = pnldisp1.Controls.Item(0).Height
            Dim diff As Integer = pnldisp1.Controls.Item(0).Location.Y - (pnldisp1.Controls.Item(1).Location.Y + cheight)
            Dim count As Integer = pnldisp1.Controls.Count
            e.Graphics.DrawRectangle(pen__1, New Rectangle(pnldisp1.ClientRectangle.X,
            pnldisp1.ClientRectangle.Y + 30, pnldisp1.ClientRectangle.Width - 1,
            count * cheight + diff * 2))

        End Using
    End Sub

    ''' <summary>
    ''' Same as pnldisp1_Paint except that the gap is added only once.
    ''' </summary>
    Private Sub pnlMsg1_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles pnlMsg1.Paint
        Using pen__1 As New System.Drawing.Pen(Color.Black)
            pen__1.DashStyle = System.Drawing.Drawing2D.DashStyle.Dot
            Dim cheight As Integer = pnlMsg1.Controls.Item(0).Height
            Dim diff As Integer = pnlMsg1.Controls.Item(0).Location.Y - (pnlMsg1.Controls.Item(1).Location.Y + cheight)

            Dim count As Integer = pnlMsg1.Controls.Count
            e.Graphics.DrawRectangle(pen__1, New Rectangle(pnlMsg1.ClientRectangle.X,
            pnlMsg1.ClientRectangle.Y + 30, pnlMsg1.ClientRectangle.Width - 1,
            count * cheight + diff))

        End Using
    End Sub

    ''' <summary>
    ''' No gap term is used: the height is the control count times control 0's height minus 15. For
    ''' example, five controls of height 25 give 110.
    ''' </summary>
    Private Sub pnlNetworkk_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles pnlNetworkk.Paint
        Using pen__1 As New System.Drawing.Pen(Color.Black)
            pen__1.DashStyle = System.Drawing.Drawing2D.DashStyle.Dot
            Dim cheight As Integer = pnlNetworkk.Controls.Item(0).Height
            Dim count As Integer = pnlNetworkk.Controls.Count
            e.Graphics.DrawRectangle(pen__1, New Rectangle(pnlNetworkk.ClientRectangle.X,
            pnlNetworkk.ClientRectangle.Y + 30, pnlNetworkk.ClientRectangle.Width - 1,
            count * cheight - 15))

        End Using
    End Sub

    ''' <summary>
    ''' When lblServer's tag is "C", the count drops by one for each of remote desktop, voice chat
    ''' and video chat that is disabled, so the box shrinks. Eight controls with two such features
    ''' disabled give 6 times the height plus twice the gap plus 7. The width is taken from
    ''' pnldisp1.
    ''' </summary>
    Private Sub pnlOther_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles pnlOther.Paint
        Dim cnt As Int16 = pnlOther.Controls.Count
        If Not ENABLE_REMOTE_DESKTOP AndAlso frmMain.lblServer.Tag = "C" Then cnt -= 1
        If Not ENABLE_VOICE_CHAT AndAlso frmMain.lblServer.Tag = "C" Then cnt -= 1
        If Not ENABLE_VIDEO_CHAT AndAlso frmMain.lblServer.Tag = "C" Then cnt -= 1
        Using pen__1 As New System.Drawing.Pen(Color.Black)
            pen__1.DashStyle = System.Drawing.Drawing2D.DashStyle.Dot
            Dim cheight As Integer = pnlOther.Controls.Item(0).Height
            Dim diff As Integer = pnlOther.Controls.Item(0).Location.Y - (pnlOther.Controls.Item(1).Location.Y + cheight)
            e.Graphics.DrawRectangle(pen__1, New Rectangle(pnlOther.ClientRectangle.X,
            pnlOther.ClientRectangle.Y + 30, pnldisp1.ClientRectangle.Width - 1,
            cnt * cheight + diff * 2 + 7))
        End Using
    End Sub


#End Region


End Class
