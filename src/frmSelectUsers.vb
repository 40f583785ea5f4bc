' User pickers: a searchable check list of the users, sorted by department (sortType 2) or by name, with the
' already chosen names checked; OK reports the checked users as names and keys joined with ";".
' frmSelectUsersNew is the picker for large directories: it lists only the users matching the search text.
Imports OM.User

Public Class frmSelectUsers
    Inherits OM.Common.SelectedUsersMaster

    Private ReadOnly _txtSearch As TextBox
    Private ReadOnly _lstUsers As CheckedListBox
    ''' <summary>
    ''' The selection itself, kept apart from the check boxes so that it survives refilling the list
    ''' on each search.
    ''' </summary>
    Private ReadOnly _selectedKeys As New List(Of String)
    Private ReadOnly _sortType As Integer
    Private ReadOnly _displayMobileOnline As Boolean
    Private ReadOnly _singleSelection As Boolean
    Private ReadOnly _includeCurrentUser As Boolean
    ''' <summary>
    ''' A user id left out of the list. The public constructor passes 0, which excludes any user
    ''' whose id is 0.
    ''' </summary>
    Private ReadOnly _filterUser As Long
    ''' <summary>
    ''' When true and the search box is empty, only the selected users are listed.
    ''' </summary>
    Private ReadOnly _searchOnly As Boolean
    ''' <summary>
    ''' Set while FillList adds items, so the check states it sets do not reach OnItemCheck.
    ''' </summary>
    Private _filling As Boolean

    Private Class UserItem
        Public User As UserInfo
        Public Text As String
        ''' <summary>
        ''' The CheckedListBox shows this caption for the item.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    ' selectedNames: display names joined with ";". sortType: 2 by department, else by name.
    Public Sub New(selectedNames As String, sortType As Integer, displayMobileOnline As Boolean, singleSelection As Boolean, includeCurrentUser As Boolean)
        ' The public constructor uses no filtered user and lists all users when the search is
        ' empty.
        Me.New(selectedNames, sortType, displayMobileOnline, singleSelection, includeCurrentUser, 0, False)
    End Sub

    Protected Sub New(selectedNames As String, sortType As Integer, displayMobileOnline As Boolean, singleSelection As Boolean,
                      includeCurrentUser As Boolean, filterUser As Long, searchOnly As Boolean)
        _sortType = sortType
        _displayMobileOnline = displayMobileOnline
        _singleSelection = singleSelection
        _includeCurrentUser = includeCurrentUser
        _filterUser = filterUser
        _searchOnly = searchOnly
        Text = ChangeLanguageForText("Select Users")
        FormBorderStyle = FormBorderStyle.SizableToolWindow
        StartPosition = FormStartPosition.CenterScreen
        ShowInTaskbar = False
        ClientSize = New Size(300, 420)
        Font = New Font("Segoe UI", 9.0F)
        BackColor = OM.Common.Template.BACKGROUND_COLOR
        ForeColor = OM.Common.Template.FORE_COLOR
        _txtSearch = New TextBox With {.Dock = DockStyle.Top}
        _lstUsers = New CheckedListBox With {.Dock = DockStyle.Fill, .CheckOnClick = True, .IntegralHeight = False}
        Dim pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
        Dim btnCancel As New Button With {.Text = ChangeLanguageForText("Cancel"), .AutoSize = True, .FlatStyle = FlatStyle.Flat}
        Dim btnOk As New Button With {.Text = ChangeLanguageForText("OK"), .AutoSize = True, .FlatStyle = FlatStyle.Flat}
        pnlButtons.Controls.AddRange(New Control() {btnCancel, btnOk})
        Controls.Add(_lstUsers)
        Controls.Add(_txtSearch)
        Controls.Add(pnlButtons)
        AcceptButton = btnOk
        CancelButton = btnCancel
        ' Every keystroke rebuilds the list from AllUsers.
        AddHandler _txtSearch.TextChanged, Sub() FillList()
        AddHandler _lstUsers.ItemCheck, AddressOf OnItemCheck
        AddHandler btnOk.Click, AddressOf OnOk
        AddHandler btnCancel.Click, Sub() Close()
        Try
            ' Example: "Ann; Bob;;" gives {Ann, Bob}. Names match u.Name exactly and
            ' case-sensitively, so every user named Ann is preselected.
            Dim names As New HashSet(Of String)(If(selectedNames, String.Empty).Split(";"c).Select(Function(n) n.Trim()).Where(Function(n) n.Length > 0))
            ' Users left out by AllUsers, such as the current user or the filtered user, cannot be
            ' preselected.
            _selectedKeys.AddRange(AllUsers().Where(Function(u) names.Contains(u.Name)).Select(Function(u) u.Key))
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        FillList()
    End Sub

    Private Function AllUsers() As IEnumerable(Of UserInfo)
        Dim users As IEnumerable(Of UserInfo) = UserCollection.GetUsers()
        If users Is Nothing Then Return New List(Of UserInfo)
        Dim myId As Long = -1
        If Not _includeCurrentUser AndAlso ExClient.Client() IsNot Nothing Then myId = ExClient.Client().UserId
        ' Evaluated lazily, so each enumeration reads UserCollection.GetUsers again.
        Return users.Where(Function(u) u.UserId <> myId AndAlso u.UserId <> _filterUser)
    End Function

    Private Function StatusText(u As UserInfo) As String
        Dim st As UserStatus = u.UserStatus
        ' With displayMobileOnline, mobile users are shown as Online.
        If _displayMobileOnline AndAlso st = UserStatus.Mobile Then st = UserStatus.Online
        Return ChangeLanguageForText(Modcommon.ToFullString(st))
    End Function

    Private Sub FillList()
        Try
            Dim search As String = _txtSearch.Text.Trim()
            Dim users As IEnumerable(Of UserInfo) = AllUsers()
            If search.Length > 0 Then
                ' A case-insensitive substring match on the name. Users with no name never match.
                users = users.Where(Function(u) u.Name IsNot Nothing AndAlso u.Name.IndexOf(search, StringComparison.OrdinalIgnoreCase) >= 0)
            ElseIf _searchOnly Then
                users = users.Where(Function(u) _selectedKeys.Contains(u.Key))
            End If
            If _sortType = 2 Then
                users = users.OrderBy(Function(u) u.Groupname).ThenBy(Function(u) u.Name)
            Else
                users = users.OrderBy(Function(u) u.Name)
            End If
            _filling = True
            _lstUsers.BeginUpdate()
            _lstUsers.Items.Clear()
            For Each u As UserInfo In users
                ' Example captions: "Sales - Ann (Online)" when sorted by department, "Ann
                ' (Online)" otherwise.
                Dim caption As String = If(_sortType = 2, String.Format("{0} - {1} ({2})", u.Groupname, u.Name, StatusText(u)), String.Format("{0} ({1})", u.Name, StatusText(u)))
                _lstUsers.Items.Add(New UserItem With {.User = u, .Text = caption}, _selectedKeys.Contains(u.Key))
            Next
            _lstUsers.EndUpdate()
            _filling = False
        Catch ex As Exception
            ' The flag is reset on failure so that later checks are still tracked.
            _filling = False
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnItemCheck(sender As Object, e As ItemCheckEventArgs)
        If _filling Then Exit Sub
        Dim key As String = CType(_lstUsers.Items(e.Index), UserItem).User.Key
        If e.NewValue = CheckState.Checked Then
            If _singleSelection Then
                ' Clear also drops selected users hidden by the current search. Other checked rows
                ' are unchecked later through BeginInvoke, and their own ItemCheck then removes
                ' keys already cleared.
                _selectedKeys.Clear()
                For i As Integer = 0 To _lstUsers.Items.Count - 1
                    If i <> e.Index AndAlso _lstUsers.GetItemChecked(i) Then BeginInvoke(New Action(Of Integer, Boolean)(AddressOf _lstUsers.SetItemChecked), i, False)
                Next
            End If
            ' Keeps the key list free of duplicates.
            If Not _selectedKeys.Contains(key) Then _selectedKeys.Add(key)
        Else
            _selectedKeys.Remove(key)
        End If
    End Sub

    Private Sub OnOk(sender As Object, e As EventArgs)
        Try
            ' Names and keys come out in GetUsers order, not list order, and match index by index.
            ' Users no longer returned are dropped.
            Dim users As List(Of UserInfo) = AllUsers().Where(Function(u) _selectedKeys.Contains(u.Key)).ToList()
            RaiseSelectedUsers(String.Join(";", users.Select(Function(u) u.Name)), String.Join(";", users.Select(Function(u) u.Key)))
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        ' The picker closes even if reporting failed.
        Close()
    End Sub

End Class

Public Class frmSelectUsersNew
    Inherits frmSelectUsers

    ' filterUser: a user id left out of the list.
    Public Sub New(selectedNames As String, sortView As SortType, filterUser As Long, displayMobileOnline As Boolean, singleSelection As Boolean)
        ' Groups maps to department sort (2). The current user is always left out, and the list
        ' starts with only the selected users.
        MyBase.New(selectedNames, If(sortView = SortType.Groups, 2, 0), displayMobileOnline, singleSelection, False, filterUser, True)
    End Sub

End Class
