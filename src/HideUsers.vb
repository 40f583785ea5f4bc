' A pop-up picker lets the user choose either a user or a department to hide, and adds the choice
' to a list on the settings screen. The constructor flag picks which panel is shown. Load fills
' both combo boxes and wires typed-ahead completion. Ok copies the selection into the matching
' settings list view and closes. The form also goes away when it loses focus or Escape is pressed.
Imports OM.Common
Imports OM.User

Public Class HideUsers : Inherits OM.Plugin.frmBorder

    ''' <summary>
    ''' While True, Deactivate leaves the form alive; Ok sets it around its message boxes so the box
    ''' taking focus does not dispose the form.
    ''' </summary>
    Private _close As Boolean = False
    ''' <summary>
    ''' True in department mode; Ok reads it to choose which combo and list view to use.
    ''' </summary>
    Private _Group As Boolean = False
    ''' <summary>
    ''' One row type serves both combos. DisplayMember set in Load picks username or groupname as
    ''' the shown text.
    ''' </summary>
    Public Class HideUser
        Public Property username As String
        Public Property userid As Integer
        Public Property groupname As String
    End Class
    ''' <summary>
    ''' Passing True shows the user panel, False the department panel; _Group is kept as the inverse
    ''' of the argument.
    ''' </summary>
    Public Sub New(HideUser As Boolean)
        InitializeComponent()
        If HideUser = True Then
            Me.pnlHideuser.Visible = True
            Me.PnlHideGroup.Visible = False
            _Group = False
            Me.lblTitle.Text = Modcommon.ChangeLanguageForText("Hide Users") + " - " + Modcommon.PRODUCT_NAME
        Else
            Me.pnlHideuser.Visible = False
            Me.PnlHideGroup.Visible = True
            Me.lblTitle.Text = Modcommon.ChangeLanguageForText("Hide Departments") + " - " + Modcommon.PRODUCT_NAME
            _Group = True
        End If
        Me.Text = Me.lblTitle.Text
    End Sub
    Private Sub ChangeLanguage()
        Try
            Label1.Text = Modcommon.ChangeLanguageForText("Specify the Department name:")
            lblOkHideGroup.Text = Modcommon.ChangeLanguageForText("Ok")
            lblCancelHideGroup.Text = Modcommon.ChangeLanguageForText("Cancel")
            Me.lblHideUser.Text = Modcommon.ChangeLanguageForText("Specify the User name:")
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Losing focus to any other window disposes the form outright, so it acts like a transient
    ''' pop-up.
    ''' </summary>
    Private Sub HideUsers_Deactivate(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        If _close = False Then
            Me.Dispose(True)
        End If
    End Sub

    ''' <summary>
    ''' Detaches the KeyUp handlers that Load attached to the inner combo boxes, keeping the two in
    ''' pairs.
    ''' </summary>
    Private Sub HideUsers_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        RemoveHandler Me.cboHideGroups.CBox.KeyUp, AddressOf cboHideGroups_KeyUp
        RemoveHandler Me.cboHideUser.CBox.KeyUp, AddressOf cboHideUser_KeyUp
    End Sub
    Private Sub HideUsers_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = System.Windows.Forms.Keys.Escape Then
            e.Handled = True
            Me.Dispose(True)
        End If
    End Sub

    ''' <summary>
    ''' Completes the typed prefix with the first matching item and selects the added tail, so
    ''' typing on replaces it. Navigation and deletion keys are skipped, or Backspace would just
    ''' restore the removed text.
    ''' </summary>
    Public Sub AutoCompleteCombo_KeyUp(ByVal cbo As OM.Common.FlatDropDown, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            Select Case e.KeyCode
                Case Keys.Back, Keys.Right, Keys.Left, Keys.Up, Keys.Down, Keys.Delete : Exit Sub
            End Select
            Dim input As String = cbo.CBox.Text

            ' FindString does a case-insensitive prefix match, so input keeps the user's own
            ' casing for the typed part.
            Dim foundIndex As Integer = cbo.CBox.FindString(input)
            If foundIndex >= 0 Then
                Dim item = cbo.CBox.Items(foundIndex)
                ' Example: typing "jo" finds "john", the completion is "hn", the text becomes
                ' "john" and selection covers characters 2 to 3.
                Dim completion As String = cbo.CBox.GetItemText(item).Substring(input.Length)

                cbo.CBox.Text = input & completion
                cbo.CBox.SelectionStart = input.Length
                cbo.CBox.SelectionLength = completion.Length
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub
    Private Sub HideUsers_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ChangeLanguage()
            AddHandler Me.cboHideGroups.CBox.KeyUp, AddressOf cboHideGroups_KeyUp
            AddHandler Me.cboHideUser.CBox.KeyUp, AddressOf cboHideUser_KeyUp

            ' Every user except the current one, matched by name, is offered unless
            ' Actions.CheckHideUser returns True for that user id and group.
            Dim u As UserInfo = UserServices.GetCurrentUser()
            Me.cboHideUser.CBox.DisplayMember = "username"
            Dim ghideuser As User
            For Each ghideuser In UserCollection.GetUsers

                If Not ghideuser.Name.Equals(u.Name) Then
                    If Actions.CheckHideUser(ghideuser.UserId, ghideuser.Groupname) = False Then

                        Dim userItem As New HideUser
                        userItem.username = ghideuser.Name
                        userItem.userid = ghideuser.UserId
                        userItem.groupname = ghideuser.Groupname
                        Me.cboHideUser.CBox.Items.Add(userItem)
                    End If
                End If

            Next

            Me.cboHideGroups.CBox.DisplayMember = "groupname"
            Dim gr = GroupCollection.GetGroups.ToList

            For Each gchk In gr
                ' The four built-in online and offline group names are never offered as
                ' departments.
                If Not (gchk.Groupname.Equals("Offline Users") OrElse gchk.Groupname.Equals("Online Users") OrElse _
                    gchk.Groupname.Equals("Offline UsersF") OrElse gchk.Groupname.Equals("Online UsersF")) Then

                    ' For groups, -1 is passed as the user id to Actions.CheckHideUser.
                    If Not Actions.CheckHideUser(-1, gchk.Groupname) = True Then
                        Dim groupItem As New HideUser
                        groupItem.username = String.Empty
                        ' Department rows carry no user, so user id 0 ends up in the settings
                        ' list's second column.
                        groupItem.userid = 0

                        groupItem.groupname = gchk.Groupname
                        Me.cboHideGroups.CBox.Items.Add(groupItem)
                    End If
                End If
            Next
        Catch ex As Exception
            Func.LogData(ex)

        End Try

    End Sub
    ''' <summary>
    ''' With no selection it warns and keeps the form open. If the name is already in the target
    ''' list it closes without adding. Otherwise it adds a row of name, user id and group name.
    ''' </summary>
    Private Sub Ok()
        Dim frmS As frmSettings = frmMain.GetSettingsScreen
        Try
            If _Group = True Then
                If (Me.cboHideGroups.CBox.SelectedItem Is Nothing) Then
                    _close = True
                    MsgBox(Modcommon.ChangeLanguageForText("Please Select Departments"), MsgBoxStyle.OkOnly, Modcommon.PRODUCT_NAME)
                    Me.cboHideGroups.Focus()
                    _close = False
                    Exit Sub
                End If
                Dim selected As HideUser
                selected = CType(Me.cboHideGroups.CBox.SelectedItem, HideUser)


                If Not Me.FinditemInListview(frmS.lsvHideGroups, selected.groupname) Is Nothing Then
                    Me.Close()
                    Exit Sub
                End If
                Dim li As New ListViewItem
                li.Text = selected.groupname
                li.SubItems.Add(selected.userid)
                li.SubItems.Add(selected.groupname)
                frmS.lsvHideGroups.Items.Add(li)
                ' Both branches set this Tag on the settings screen's panel to "1" after adding a
                ' row.
                frmS.pnlHideUser.Tag = "1"
                frmS.AdjustListViewWidth(frmS.lsvHideGroups)
            Else


                If Me.cboHideUser.CBox.SelectedItem Is Nothing Then
                    _close = True
                    MsgBox(Modcommon.ChangeLanguageForText("Please Select User"), MsgBoxStyle.OkOnly, Modcommon.PRODUCT_NAME)
                    Me.cboHideUser.Focus()
                    _close = False
                    Exit Sub
                End If

                Dim selected As HideUser
                selected = CType(Me.cboHideUser.CBox.SelectedItem, HideUser)


                ' Duplicates are detected by display text only, so two users with the same name
                ' cannot both be listed.
                If Not Me.FinditemInListview(frmS.lsvHideuser, selected.username) Is Nothing Then

                    Me.Close()
                    Exit Sub
                End If
                Dim li As New ListViewItem
                li.Text = selected.username
                li.SubItems.Add(selected.userid)
                li.SubItems.Add(selected.groupname)
                frmS.lsvHideuser.Items.Add(li)
                frmS.pnlHideUser.Tag = "1"
                frmS.AdjustListViewWidth(frmS.lsvHideuser)
            End If


            Me.Close()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the first item whose text equals str exactly, with case counting, or Nothing when
    ''' there is none or enumeration throws.
    ''' </summary>
    Private Function FinditemInListview(ByVal lsv As ListView, ByVal str As String) As ListViewItem
        Try
            Dim li As ListViewItem
            For Each li In lsv.Items
                If li.Text.Equals(str) Then
                    Return li
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    Private Sub lblOkHideGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblOkHideGroup.Click
        Ok()
    End Sub

    Private Sub lblCancelHideGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCancelHideGroup.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Both KeyUp wrappers pass their own FlatDropDown rather than the sender, since the sender is
    ''' the inner CBox.
    ''' </summary>
    Private Sub cboHideUser_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        AutoCompleteCombo_KeyUp(Me.cboHideUser, e)
    End Sub

    Private Sub cboHideGroups_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        AutoCompleteCombo_KeyUp(Me.cboHideGroups, e)
    End Sub
End Class
