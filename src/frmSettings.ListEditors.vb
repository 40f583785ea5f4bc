' Edits the settings form's list-based options: preset messages bound to shortcut keys, escape
' messages, custom statuses with auto-replies, and hidden users and groups, plus handlers that
' mark option panels as changed. Shared state lives in control Tag strings. Me.Tag "L" means
' values are being loaded, so change handlers must not flag anything. A panel Tag of "1" marks
' that panel as modified. An add button's Tag of "E" means edit mode. A double-click on a grid row
' or list item copies it into the editor fields and sets "E", so the next add click overwrites
' that entry instead of appending, then switches the button back to add.
Imports OM.Common.Func
Imports TortaTro.Modcommon
Imports TortaTro.Modcommon.enuShowhidepnl
Imports System.Media
Imports TortaTro.XamlService
Imports OM.Snip
Imports NHunspell

Partial Public Class frmSettings
    Inherits OM.Plugin.frmBorder
    ''' <summary>
    ''' Rebuilds the shortcut choices from scratch, so calling it again does not duplicate entries.
    ''' It yields 14 Ctrl+letter keys (26 letters minus the 12 excluded), 10 plain function keys, 11
    ''' Ctrl+F keys, 11 Shift+F keys and Alt+Bksp, 47 items in all.
    ''' </summary>
    Private Sub LoadShortCutKeys()
        ' Layout is resumed after the Try block, so it resumes even when filling the list throws.
        cboPreKeys.SuspendLayout()
        Try
            cboPreKeys.CBox.Items.Clear()
            For PLPar1 As Integer = 65 To 90
                ' Codes 65 to 90 are the letters A to Z. For example, 68 gives "D" and is added as
                ' "Ctrl+D", while 65 gives "A", which is in the excluded set and is skipped.
                If Chr(PLPar1) <> "S" AndAlso Chr(PLPar1) <> "F" AndAlso Chr(PLPar1) <> "C" AndAlso Chr(PLPar1) <> "Z" AndAlso Chr(PLPar1) <> "X" AndAlso Chr(PLPar1) <> "V" AndAlso Chr(PLPar1) <> "A" AndAlso Chr(PLPar1) <> "B" AndAlso Chr(PLPar1) <> "I" AndAlso Chr(PLPar1) <> "U" AndAlso Chr(PLPar1) <> "G" AndAlso Chr(PLPar1) <> "W" Then
                    cboPreKeys.CBox.Items.Add(String.Concat("Ctrl+", Chr(PLPar1)))
                End If
            Next

            ' Only the plain F4 is skipped; Ctrl+F4 and Shift+F4 are still offered by the loops
            ' below.
            For PLPar1 As Integer = 2 To 12
                If PLPar1 <> 4 Then
                    cboPreKeys.CBox.Items.Add(String.Concat("F", PLPar1))
                End If
            Next

            For PLPar1 As Integer = 2 To 12
                cboPreKeys.CBox.Items.Add(String.Concat("Ctrl+F", PLPar1))
            Next

            For PLPar1 As Integer = 2 To 12
                cboPreKeys.CBox.Items.Add(String.Concat("Shift+F", PLPar1))
            Next

            cboPreKeys.CBox.Items.Add(String.Concat("Alt+Bksp"))
        Catch ex As Exception
            LogData(ex)
        End Try
        cboPreKeys.ResumeLayout()
    End Sub

    Private Sub lblPresetAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblPresetAdd.Click
        Try
            AddPresetMesssage()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Validation runs in order: message text, then key, then key uniqueness through IsKeyExist. On
    ''' failure it shows a message and exits without marking the panel. In edit mode with a selected
    ''' row, it rewrites that row's message, key and send cells. Otherwise it appends a row and
    ''' selects it. In both cases the editors are then cleared, with the send option reset to its
    ''' first entry.
    ''' </summary>
    Private Sub AddPresetMesssage()
        Try
            If txtPremsg1.TBox.Text.Trim.Equals("") Then
                MsgBox(ChangeLanguageForText("Please enter preset message"), MsgBoxStyle.OkOnly, PRODUCT_NAME)
                txtPremsg1.Focus()
                Exit Sub
            ElseIf cboPreKeys.CBox.Text.Trim.Equals("") Then
                MsgBox(ChangeLanguageForText("Please Select Short Cut Key"), MsgBoxStyle.OkOnly, PRODUCT_NAME)
                cboPreKeys.Focus()
                Exit Sub
            ElseIf Not IsKeyExist(cboPreKeys.CBox.Text) Then
                If lblPresetAdd.Tag = "E" AndAlso dgvPremsg.SelectedRows.Count > 0 Then
                    Dim drRow As DataGridViewRow = dgvPremsg.SelectedRows(0)
                    drRow.Cells(0).Value = txtPremsg1.TBox.Text
                    drRow.Cells(1).Value = cboPreKeys.CBox.Text
                    drRow.Cells(2).Value = cboPreSend.CBox.Text
                    lblPresetAdd.Image = My.Resources.add
                    lblPresetAdd.Tag = "A"
                Else
                    Dim I As Integer = dgvPremsg.Rows.Add
                    dgvPremsg.Rows(I).Cells(0).Value = txtPremsg1.TBox.Text
                    dgvPremsg.Rows(I).Cells(1).Value = cboPreKeys.CBox.Text
                    dgvPremsg.Rows(I).Cells(2).Value = cboPreSend.CBox.Text
                    dgvPremsg.Rows(I).Selected = True
                End If
                txtPremsg1.TBox.Text = String.Empty
                ' An index of -1 leaves the key combo with no selection, so the next add needs a
                ' fresh key choice.
                cboPreKeys.CBox.SelectedIndex = -1
                cboPreSend.CBox.SelectedIndex = 0
            Else
                MsgBox(String.Concat(ChangeLanguageForText("Shortcut"), " [", cboPreKeys.CBox.Text, "] ", ChangeLanguageForText("already exists!Please specify another shortcut.")), MsgBoxStyle.Information, PRODUCT_NAME)
                Exit Sub
            End If

            ' The panel is flagged only after a successful add or update, because every failure
            ' branch exits before this line.
            pnlPreset.Tag = "1"

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Scans the key column of every grid row for an exact match with pKey. A match on the row
    ''' currently being edited is not a conflict, so re-saving a preset with its own key is allowed.
    ''' Any other match returns True. If an exception is caught, the function falls through and
    ''' returns False, the default for Boolean.
    ''' </summary>
    Private Function IsKeyExist(ByVal pKey As String) As Boolean
        Try
            Dim idx As Int16 = -1
            ' idx stays -1 when no row is selected, so no row index can match it below.
            If dgvPremsg.SelectedRows.Count > 0 Then idx = CShort(dgvPremsg.SelectedRows(0).Index)
            For Each row As DataGridViewRow In dgvPremsg.Rows
                If row.Cells(1).Value IsNot Nothing Then
                    If row.Cells(1).Value.Equals(pKey) Then
                        ' This only applies in edit mode: the selected row owning the key means
                        ' the key is unchanged rather than duplicated.
                        If lblPresetAdd.Tag.Equals("E") AndAlso row.Index = idx Then Return False
                        Return True
                    End If
                End If
            Next
            Return False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the first item whose text equals str exactly, with case counting. It returns Nothing
    ''' when no item matches or when enumeration throws.
    ''' </summary>
    Private Function FinditemInListview(ByVal lsv As ListView, ByVal str As String) As ListViewItem
        Try
            For Each dItem As ListViewItem In lsv.Items
                If dItem.Text.Equals(str) Then
                    Return dItem
                End If
            Next
            Return Nothing
        Catch ex As Exception
            LogData(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Blank input is ignored silently. In edit mode the selected item's text is replaced without a
    ''' duplicate check, and the button Tag is cleared to empty rather than "A". In add mode, text
    ''' already present in the list is rejected. New text is appended and the column width is
    ''' readjusted.
    ''' </summary>
    Private Sub AddEscapeMesssage()
        Try
            If txtEscape.TBox.Text.Trim.Equals("") Then
                Exit Sub
            End If
            ' The lookup runs before the mode check. In edit mode its result is replaced by the
            ' selected item, so it only matters when adding.
            Dim item As ListViewItem = FinditemInListview(lsvEscape, txtEscape.TBox.Text)
            If lblEscapeAdd.Tag = "E" AndAlso lsvEscape.SelectedItems.Count > 0 Then
                item = lsvEscape.SelectedItems(0)
                item.Text = txtEscape.TBox.Text
                lblEscapeAdd.Image = My.Resources.add
                lblEscapeAdd.Tag = String.Empty
            Else
                If item Is Nothing Then
                    item = New ListViewItem()
                    item.Text = txtEscape.TBox.Text
                    lsvEscape.Items.Add(item)
                    AdjustListViewWidth(lsvEscape)
                Else
                    MsgBox(ChangeLanguageForText("This message is already exists."), MsgBoxStyle.Information, PRODUCT_NAME)
                    Exit Sub
                End If
            End If
            txtEscape.TBox.Text = String.Empty
            pnlEscape.Tag = "1"
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblPresetDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblPresetDelete.Click
        DeletePresetMessage()
    End Sub

    ''' <summary>
    ''' Loads the selected preset row into the editors and puts the add button into edit mode. The
    ''' next AddPresetMesssage call then updates this row in place.
    ''' </summary>
    Private Sub dgvPremsg_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dgvPremsg.DoubleClick
        Dim drRow As DataGridViewRow = Nothing
        If dgvPremsg.SelectedRows.Count > 0 Then drRow = dgvPremsg.SelectedRows(0)
        If drRow Is Nothing Then
            Exit Sub
        Else
            txtPremsg1.TBox.Text = drRow.Cells(0).Value
            cboPreKeys.CBox.Text = drRow.Cells(1).Value
            cboPreSend.CBox.Text = drRow.Cells(2).Value
            lblPresetAdd.Image = My.Resources.save
            lblPresetAdd.Tag = "E"
        End If
    End Sub

    ''' <summary>
    ''' While the form is loading (Tag "L"), filling the text box must not count as a user change.
    ''' </summary>
    Private Sub txtLinkserver_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not Me.Tag = "L" Then pnlLinkserver.Tag = "1"
    End Sub

    Private Sub txtReceivedFolderPath_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not Me.Tag = "L" Then pnlchat.Tag = "1"
    End Sub

    Private Sub pnlLinkserver_VisibleChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pnlLinkserver.VisibleChanged
        txtLinkserver.Focus()
    End Sub

    ''' <summary>
    ''' One handler serves nine chat checkboxes. It identifies the save-log box by comparing the
    ''' sender's Name, and passes the inverse of its checked state to ShowDownloadHistory.
    ''' </summary>
    Private Sub ChatCheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkBottom.CheckedChanged, chkChatidle.CheckedChanged,
        chkPath.CheckedChanged, chkAutocopy.CheckedChanged, ChkLeaveGC.CheckedChanged, chkChatclose.CheckedChanged, chkSaveLog.CheckedChanged, chkAddOffline.CheckedChanged, chkAutoSwitchNewTab.CheckedChanged
        Try
            If Me.Tag = "L" Then
                Exit Sub
            End If
            pnlchat.Tag = "1"

            If CType(sender, CheckBox).Name = chkSaveLog.Name Then
                ShowDownloadHistory(Not chkSaveLog.Checked)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' One handler serves twelve general checkboxes; any of them marks only the general panel as
    ''' changed.
    ''' </summary>
    Private Sub GeneralCheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkStartup.CheckedChanged,
        chkGenexit.CheckedChanged, chkMessage.CheckedChanged, chkSLogout.CheckedChanged, chkSlogin.CheckedChanged, chkRing.CheckedChanged, chkSpellCheck.CheckedChanged, chkGenpopup.CheckedChanged, chkIdle.CheckedChanged, chkClickChat.CheckedChanged, chkStatusPopup.CheckedChanged, chkBuzz.CheckedChanged
        If Not Me.Tag = "L" Then pnlGeneral.Tag = "1"
    End Sub

    Private Sub cboIdle_SelectionChangeCommitted(sender As Object, e As EventArgs)
        If Not Me.Tag = "L" Then pnlGeneral.Tag = "1"
    End Sub

    Private Sub cboChatClose_SelectionChangeCommitted(sender As Object, e As EventArgs)
        If Not Me.Tag = "L" Then pnlchat.Tag = "1"
    End Sub

    ''' <summary>
    ''' The checkbox's own Tag is flagged as well as the panel's, so this specific setting's change
    ''' can be told apart from other general changes.
    ''' </summary>
    Private Sub chkOfflineUser_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOfflineUser.CheckedChanged
        If Not Me.Tag = "L" Then
            chkOfflineUser.Tag = "1"
            pnlGeneral.Tag = "1"
        End If
    End Sub

    Private Sub chkSignOut_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSignOut.CheckedChanged
        If Not Me.Tag = "L" Then
            chkSignOut.Tag = "1"
            pnlGeneral.Tag = "1"
        End If
    End Sub

    ''' <summary>
    ''' Reacts to chkShowPhoto, flagging both the checkbox and the display options panel.
    ''' </summary>
    Private Sub chkHidePhoto_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowPhoto.CheckedChanged
        If Not Me.Tag = "L" Then
            chkShowPhoto.Tag = "1"
            pnldisplayoptions.Tag = "1"
        End If
    End Sub

    ''' <summary>
    ''' Only popup option index 1 makes the bottom checkbox available. Any other choice hides it and
    ''' unchecks it, so a hidden option cannot stay enabled.
    ''' </summary>
    Private Sub cboPopup_SelectionChangeCommitted(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not Me.Tag = "L" Then
            pnlchat.Tag = "1"
            If cboPopup.CBox.SelectedIndex = 1 Then
                chkBottom.Visible = True
            Else
                chkBottom.Visible = False
                chkBottom.Checked = False
            End If
        End If
    End Sub

    Private Sub cboChatHistory_SelectionChangeCommitted(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not Me.Tag = "L" Then pnlchat.Tag = "1"
    End Sub

    ''' <summary>
    ''' HideUsers is opened with True here and with False for groups below; both are shown
    ''' non-modally, centred on the screen.
    ''' </summary>
    Private Sub lblHideUserAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHideUserAdd.Click
        Dim frm As New HideUsers(True)
        frm.StartPosition = FormStartPosition.CenterScreen
        frm.Show()
    End Sub

    Private Sub lblHideGroupAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHideGroupAdd.Click
        Dim frm As New HideUsers(False)
        frm.StartPosition = FormStartPosition.CenterScreen
        frm.Show()
    End Sub

    ''' <summary>
    ''' Asks for confirmation, then removes the first selected item and flags the hidden-user panel.
    ''' </summary>
    Private Sub lblHideUserDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHideUserDelete.Click
        Try
            If lsvHideuser.SelectedItems.Count > 0 AndAlso Not lsvHideuser.SelectedItems(0) Is Nothing Then
                If MessageBox.Show(String.Concat(ChangeLanguageForText("Are you sure to delete the selected item(s)"), "?"), PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                    pnlHideUser.Tag = "1"
                    lsvHideuser.SelectedItems(0).Remove()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Group removals flag pnlHideUser as well, the same panel used for hidden users.
    ''' </summary>
    Private Sub lblHideGroupDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHideGroupDelete.Click
        Try
            If lsvHideGroups.SelectedItems.Count > 0 AndAlso Not lsvHideGroups.SelectedItems(0) Is Nothing Then
                If MessageBox.Show(String.Concat(ChangeLanguageForText("Are you sure to delete the selected item(s)?"), ""), PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                    pnlHideUser.Tag = "1"
                    lsvHideGroups.SelectedItems(0).Remove()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblEscapeAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblEscapeAdd.Click
        Try
            AddEscapeMesssage()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblEscapeDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblEscapeDelete.Click
        DeleteEscapeMessage()
    End Sub

    Private Sub lsvEscape_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lsvEscape.DoubleClick
        Dim item As ListViewItem = Nothing
        If lsvEscape.SelectedItems.Count > 0 Then
            item = lsvEscape.SelectedItems(0)
        End If
        If item Is Nothing Then
            Exit Sub
        Else
            txtEscape.TBox.Text = item.Text
            lblEscapeAdd.Image = My.Resources.save
            lblEscapeAdd.Tag = "E"
        End If
    End Sub

    ''' <summary>
    ''' Enter adds the typed escape message through the same path as the add button. Both Enter and
    ''' Esc are marked handled so the text box does not process them further.
    ''' </summary>
    Private Sub txtEscape_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If e.KeyChar = Convert.ToChar(13) Then
            AddEscapeMesssage()
            e.Handled = True
        ElseIf e.KeyChar = Convert.ToChar(27) Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' The combo's inner box gets its own change flag alongside the display options panel flag.
    ''' </summary>
    Private Sub cboWindowView_SelectionChangeCommitted(sender As Object, e As EventArgs)
        If Not Me.Tag = "L" Then
            cboWindowView.CBox.Tag = "1"
            pnldisplayoptions.Tag = "1"
        End If
    End Sub

    ''' <summary>
    ''' Unlike the other handlers, this one also applies the chat background settings immediately
    ''' after flagging the panel.
    ''' </summary>
    Private Sub cboChatView_SelectionChangeCommitted(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            If Me.Tag = "L" Then
                Exit Sub
            End If
            pnldisplayoptions.Tag = "1"
            SetChatWindowBackgroundSettings()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lsvCustomGroup_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles lsvCustomGroup.MouseDoubleClick
        AddCustomGroup()
    End Sub

    ''' <summary>
    ''' Needs non-blank status text. A Nothing Tag is treated as add mode. Outside edit mode, status
    ''' text already in the grid is rejected. Edit mode rewrites the selected row; otherwise a row
    ''' is appended and selected. Afterwards the editors are reset and the chat-window choice
    ''' returns to the translated "Open Normal".
    ''' </summary>
    Private Sub lblCusAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCusAdd.Click
        Try
            If txtStatus.TBox.Text.Trim.Equals("") Then
                MsgBox(ChangeLanguageForText("Please enter status."), MsgBoxStyle.Information, PRODUCT_NAME)
                txtStatus.TBox.Focus()
                Exit Sub
            End If

            If lblCusAdd.Tag Is Nothing Then
                lblCusAdd.Tag = "A"
            End If

            If Not lblCusAdd.Tag.Equals("E") Then
                For Each row As DataGridViewRow In Me.dgvStatus.Rows
                    ' The typed text is trimmed before comparing. For example, with "Away" in the
                    ' grid, entering "Away " trims to "Away" and is rejected as a duplicate.
                    If row.Cells(0).Value.Equals(txtStatus.TBox.Text.Trim) Then
                        MsgBox(ChangeLanguageForText("This message is already exists."), MsgBoxStyle.Information, PRODUCT_NAME)
                        txtStatus.TBox.Focus()
                        Exit Sub
                    End If
                Next
            End If

            If lblCusAdd.Tag = "E" AndAlso dgvStatus.SelectedRows.Count > 0 Then
                Dim drRow As DataGridViewRow = dgvStatus.SelectedRows(0)
                drRow.Cells(0).Value = txtStatus.TBox.Text
                drRow.Cells(1).Value = txtReplyMsg.TBox.Text
                drRow.Cells(2).Value = cboChat.CBox.Text
                lblCusAdd.Image = My.Resources.add
                lblCusAdd.Tag = "A"
            Else
                Dim I As Integer = dgvStatus.Rows.Add
                dgvStatus.Rows(I).Cells(0).Value = txtStatus.TBox.Text
                dgvStatus.Rows(I).Cells(1).Value = txtReplyMsg.TBox.Text
                dgvStatus.Rows(I).Cells(2).Value = cboChat.CBox.Text
                dgvStatus.Rows(I).Selected = True
            End If
            PnlCustomStatus.Tag = "1"
            txtStatus.TBox.Text = String.Empty
            txtReplyMsg.TBox.Text = String.Empty
            cboChat.CBox.Text = ChangeLanguageForText("Open Normal")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The "Load" Tag ensures rows are read from the database only once per form instance. It is
    ''' set before the Try, so a failed load is not retried. The chat-window value is translated for
    ''' display; each row is selected as it is added, leaving the last one selected.
    ''' </summary>
    Private Sub LoadCustomStatus()
        If Not lblCustomStatus.Tag = "Load" Then
            lblCustomStatus.Tag = "Load"
            Try

                Dim list As List(Of OM.OMDB.DTO.CustomStatus) = OMDB.GetCustomStatus()
                For Each dto As OM.OMDB.DTO.CustomStatus In list
                    Dim Index As Integer = dgvStatus.Rows.Add
                    dgvStatus.Rows(Index).Cells(0).Value = dto.Status
                    dgvStatus.Rows(Index).Cells(1).Value = dto.ReplyMessage
                    dgvStatus.Rows(Index).Cells(2).Value = ChangeLanguageForText(dto.ChatWindow)
                    dgvStatus.Rows(Index).Selected = True
                Next
            Catch ex As Exception
                LogData(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reverses the display translation. Each grid row's chat-window text is turned back into
    ''' English with ChangeEnglishText before being passed to OMDB.AddCustomStatus.
    ''' CustomStatusHelper.Init is called once, after all rows have been written.
    ''' </summary>
    Private Sub AddCustomStatusToDB()
        Try
            Dim dto As OM.OMDB.DTO.CustomStatus
            For Each row In dgvStatus.Rows
                dto = New OM.OMDB.DTO.CustomStatus
                dto.Status = row.Cells(0).Value
                dto.ReplyMessage = row.Cells(1).Value
                dto.ChatWindow = ChangeEnglishText(row.Cells(2).Value)
                OMDB.AddCustomStatus(dto)
                dto = Nothing
            Next
            CustomStatusHelper.Init()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Expects a selected row. With none, indexing SelectedRows throws, and the exception is logged
    ''' by the Catch. After confirmation, the trimmed status is shown in the prompt, the row is
    ''' removed and the panel is flagged.
    ''' </summary>
    Private Sub lblCusDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCusDelete.Click
        Try
            Dim rw As DataGridViewRow = dgvStatus.SelectedRows(0)
            If rw Is Nothing Then Exit Sub
            If MessageBox.Show(ChangeLanguageForText("Are you sure to delete the selected item(s)") & " ' " & rw.Cells(0).Value.Trim & " ' ?", PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                PnlCustomStatus.Tag = "1"
                dgvStatus.Rows.Remove(rw)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the selected status row into the editors and switches the add button to edit mode, so
    ''' lblCusAdd_Click updates this row.
    ''' </summary>
    Private Sub dgvStatus_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dgvStatus.DoubleClick
        Dim drRow As DataGridViewRow = Nothing
        If dgvStatus.SelectedRows.Count > 0 Then drRow = dgvStatus.SelectedRows(0)
        If drRow Is Nothing Then
            Exit Sub
        Else
            txtStatus.TBox.Text = drRow.Cells(0).Value
            txtReplyMsg.TBox.Text = drRow.Cells(1).Value
            cboChat.CBox.Text = drRow.Cells(2).Value
            lblCusAdd.Image = My.Resources.save
            lblCusAdd.Tag = "E"
        End If
    End Sub

    ''' <summary>
    ''' Rooms are loaded before the panel is shown, so it opens already populated. The dark hash
    ''' icon is then recorded as the selected label image.
    ''' </summary>
    Private Sub lblChatRooms_Click(sender As Object, e As EventArgs) Handles lblChatRooms.Click
        LoadChatRooms()
        showpanel(PnlChatRooms, lblChatRooms)
        _selectedlabelimg = My.Resources.hash_dark_20
    End Sub
End Class
