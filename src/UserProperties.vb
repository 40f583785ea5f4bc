' Profile window of a user: photo, name, department, status and personal message from the list, and the details
' (gender, mail, phone, computer) asked from the server and filled in when they arrive. One window per user key,
' registered in Util.PropertyForms while open.
Public Class UserProperties
    Inherits Form

    ''' <summary>
    ''' The list entry shown here. The form subscribes to its OnReadInfo event and unsubscribes on
    ''' close, so the entry does not keep a closed window alive.
    ''' </summary>
    Private ReadOnly _user As OM.User.LUser
    Private ReadOnly _grid As TableLayoutPanel
    Private ReadOnly _picPhoto As PictureBox

    Public Sub New(client As OM.Client.XMPPClient, u As OM.User.LUser)
        _user = u
        Text = u.Name
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(380, 300)
        BackColor = OM.Common.Template.BACKGROUND_COLOR
        ForeColor = OM.Common.Template.FORE_COLOR
        Font = New Font("Segoe UI", 9.0F)
        _picPhoto = New PictureBox With {.Location = New Point(12, 12), .Size = New Size(80, 80), .SizeMode = PictureBoxSizeMode.Zoom}
        _grid = New TableLayoutPanel With {.Location = New Point(104, 12), .Size = New Size(264, 276), .ColumnCount = 2, .AutoScroll = True}
        _grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 96))
        _grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        Controls.Add(_picPhoto)
        Controls.Add(_grid)
        ' Assigning by key replaces any window already registered for this user; OnFormClosed
        ' removes the entry only while it still points to this form.
        Util.PropertyForms(u.Key) = Me
        ' Subscribing before the details request means an answer that comes back quickly still
        ' redraws the window; ShowDetails first shows what the list already holds.
        AddHandler _user.OnReadInfo, AddressOf OnReadInfo
        ShowDetails()
        Try
            ' Hidden profiles show only what the list holds.
            If Not HIDE_USER_PROFILE Then Actions.RequestFilterVCard(u.Key, gender:=True, mobilephone:=True, email:=True, systemUsername:=True, hostname:=True, hostip:=True)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from nothing on each call (controls cleared, RowCount 0), so repeated
    ''' calls from OnReadInfo replace rows instead of adding duplicates.
    ''' </summary>
    Private Sub ShowDetails()
        Try
            _picPhoto.Image = Modcommon.GetUserPhotofromkey(_user.PhotoKey, CInt(_user.UserId))
            _grid.SuspendLayout()
            _grid.Controls.Clear()
            _grid.RowCount = 0
            AddRow("Name", _user.Name)
            AddRow("Department", _user.Groupname)
            AddRow("Status", ChangeLanguageForText(Modcommon.ToFullString(_user.UserStatus)))
            AddRow("Message", _user.PersonalMessage)
            If Not HIDE_USER_PROFILE Then
                AddRow("Gender", _user.Gender)
                AddRow("Email", _user.Email)
                AddRow("Mobile", _user.Phone)
                AddRow("User Name", _user.SystemUserName)
                AddRow("Computer", _user.HostName)
                ' The IPv4 address is preferred; HostIP is shown only when HostIP4 is empty.
                AddRow("IP Address", If(String.IsNullOrEmpty(_user.HostIP4), _user.HostIP, _user.HostIP4))
            End If
            _grid.ResumeLayout()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one auto-sized row: the translated caption in grey in column 0 and the value in
    ''' column 1. A null value shows as empty. Doubling "&amp;" stops the label reading it as a
    ''' mnemonic, so "R&amp;D" shows literally. The 160-pixel maximum width wraps long values.
    ''' </summary>
    Private Sub AddRow(caption As String, value As String)
        _grid.RowCount += 1
        _grid.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        _grid.Controls.Add(New Label With {.Text = ChangeLanguageForText(caption), .AutoSize = True, .ForeColor = Color.Gray, .Margin = New Padding(0, 4, 0, 4)}, 0, _grid.RowCount - 1)
        _grid.Controls.Add(New Label With {.Text = If(value, String.Empty).Replace("&", "&&"), .AutoSize = True, .MaximumSize = New Size(160, 0), .Margin = New Padding(0, 4, 0, 4)}, 1, _grid.RowCount - 1)
    End Sub

    ''' <summary>
    ''' The event may be raised off the UI thread, so BeginInvoke queues the redraw on it. The
    ''' argument is ignored; the redraw reads _user.
    ''' </summary>
    Private Sub OnReadInfo(u As OM.User.User)
        Try
            If IsDisposed Then Exit Sub
            If InvokeRequired Then
                BeginInvoke(New Action(AddressOf ShowDetails))
            Else
                ShowDetails()
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' The handler is removed first, so a late answer cannot redraw a closing form.
        RemoveHandler _user.OnReadInfo, AddressOf OnReadInfo
        If Util.PropertyForms.ContainsKey(_user.Key) AndAlso Util.PropertyForms(_user.Key) Is Me Then Util.PropertyForms.Remove(_user.Key)
        MyBase.OnFormClosed(e)
    End Sub

End Class
