' User selection box: typing shows matching users (and departments / custom groups) in a list under the box;
' picked entries become removable boxes in front of the text field.
Namespace Global.OM.Common

    ''' <summary>
    ''' Keeps picked entries in _selectedUsers and shows each one as a Panel in _flow whose Tag is
    ''' that same SearchUser. txtUser stays the last control of _flow, so new boxes go in front of
    ''' it. Typing runs Search, which fills _list, and Enter or a click picks the highlighted entry.
    ''' Every change to the picked set ends in SelectionChanged.
    ''' </summary>
    Public Class UserSelectionTextBox
        Inherits UserControl

        ''' <summary>
        ''' Raised with the number of picked entries after each selection change, cast to Short, and
        ''' with 0 by ClearUsers.
        ''' </summary>
        Public Event UsersCount(ByVal count As Short)

        Public WithEvents txtUser As New TextBox
        Private WithEvents _flow As New FlowLayoutPanel
        Private WithEvents _list As New ListBox

        ''' <summary>
        ''' Picked entries in the order they were added; SelectedUsers returns this same list
        ''' instance.
        ''' </summary>
        Private ReadOnly _selectedUsers As New List(Of SearchUser)
        ''' <summary>
        ''' Keys of removed boxes, collected only while WantRemovedUsers is set; nothing here clears
        ''' it.
        ''' </summary>
        Private ReadOnly _removedUsers As New List(Of String)
        ''' <summary>
        ''' User ids left out of search results; AddFilterUser adds each id only once.
        ''' </summary>
        Private ReadOnly _filterUsers As New List(Of Long)
        Private _waterMarkText As String = String.Empty
        ''' <summary>
        ''' Height of ParentHeightIncreaseControl taken on the first AdjustParentHeight call; -1
        ''' means it has not been taken yet.
        ''' </summary>
        Private _baseParentHeight As Integer = -1

        ''' <summary>
        ''' Control that hosts the result list; when Nothing, the direct Parent hosts it.
        ''' </summary>
        Public Property ParentControl As Control
        Public Property ParentHeightIncreaseControl As Control
        ' Vertical offset of this box's container inside ParentControl; the result list opens below it.
        Public Property ParentXLocation As Short
        Public Property ShowGroupInSearch As Boolean = True
        Public Property ShowUsersCountInGroup As Boolean = True
        Public Property CustomGroup As Boolean
        Public Property IsShowRole As Boolean
        Public Property WantRemovedUsers As Boolean

        ''' <summary>
        ''' The list is only built here; ShowList adds it to a host on first use. IntegralHeight
        ''' keeps its height to whole rows.
        ''' </summary>
        Public Sub New()
            _flow.Dock = DockStyle.Fill
            _flow.AutoScroll = True
            _flow.WrapContents = True
            _flow.Padding = New Padding(2)
            txtUser.BorderStyle = BorderStyle.None
            txtUser.Width = 150
            txtUser.Margin = New Padding(3, 6, 3, 3)
            ' txtUser is the first child of _flow; AddUserBox keeps it last by inserting each box
            ' before it.
            _flow.Controls.Add(txtUser)
            Controls.Add(_flow)
            _list.Visible = False
            _list.IntegralHeight = True
            _list.BorderStyle = BorderStyle.FixedSingle
        End Sub

        Public ReadOnly Property SelectedUsers As List(Of SearchUser)
            Get
                Return _selectedUsers
            End Get
        End Property

        Public ReadOnly Property RemovedUsers As List(Of String)
            Get
                Return _removedUsers
            End Get
        End Property

        Public Property WaterMarkText As String
            Get
                Return _waterMarkText
            End Get
            Set(value As String)
                ' A shown water mark is cleared first so the old mark is not left behind as typed
                ' text; UpdateWaterMark then shows the new mark if the box qualifies.
                If IsShowingWaterMark() Then txtUser.Text = String.Empty
                _waterMarkText = If(value, String.Empty)
                UpdateWaterMark(txtUser.Focused)
            End Set
        End Property

#Region "Selection"

        ''' <summary>
        ''' Does not check for duplicates; FindEntries already skips names that are picked, and
        ''' other callers can use CheckSelectedUserExists.
        ''' </summary>
        Public Sub AddUserBox(ByVal name As String, ByVal userKey As String, ByVal isGroup As Boolean, ByVal isCustomGroup As Boolean, ByVal role As String, ByVal canDelete As Boolean)
            Dim su As New SearchUser With {.Name = name, .UserKey = userKey, .IsGroup = isGroup, .IsCustomGroup = isCustomGroup, .Role = role, .CanDelete = canDelete}
            _selectedUsers.Add(su)
            ' The Tag links the box back to its SearchUser; RemoveUserBox, RefilterUser,
            ' RemoveAllUserBoxes and the Back key read it.
            Dim box As New Panel With {.AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Tag = su, .Margin = New Padding(2), .Padding = New Padding(2), .BackColor = Template.ROW_SEL_BG_COLOR}
            Dim lbl As New Label With {.AutoSize = True, .Text = BoxText(su), .ForeColor = Template.FORE_COLOR, .Margin = New Padding(0)}
            box.Controls.Add(lbl)
            ' Only single users get the role toggle. A click sets the role to "A" unless it is
            ' already "A", which becomes "M"; for example, "M" turns into "Name (Admin)".
            If IsShowRole AndAlso Not isGroup AndAlso Not isCustomGroup Then
                lbl.Cursor = Cursors.Hand
                AddHandler lbl.Click, Sub()
                                          su.Role = If(su.Role = "A", "M", "A")
                                          lbl.Text = BoxText(su)
                                      End Sub
            End If
            If canDelete Then
                Dim x As New Label With {.AutoSize = True, .Text = "x", .Cursor = Cursors.Hand, .ForeColor = Template.LIGHT_COLOR, .Left = lbl.Right + 2}
                ' The Panel does not lay out its children, so the x label is placed by hand and
                ' follows the name label when a role toggle changes its width.
                AddHandler lbl.SizeChanged, Sub() x.Left = lbl.Right + 2
                AddHandler x.Click, Sub() RemoveUserBox(box)
                box.Controls.Add(x)
            End If
            _flow.Controls.Add(box)
            ' For example, with two boxes and txtUser, the new box is added at index 3 and then
            ' moved to index 2, so txtUser stays last.
            _flow.Controls.SetChildIndex(box, _flow.Controls.Count - 2)
            ' Clearing the text raises TextChanged; Search then gets empty text and hides the
            ' list.
            txtUser.Text = String.Empty
            SelectionChanged()
        End Sub

        Private Function BoxText(su As SearchUser) As String
            Return If(IsShowRole AndAlso su.Role = "A", su.Name & " (Admin)", su.Name)
        End Function

        ''' <summary>
        ''' Groups found by search carry an empty key, so they are never recorded in _removedUsers.
        ''' </summary>
        Private Sub RemoveUserBox(ByVal box As Control)
            Dim su As SearchUser = CType(box.Tag, SearchUser)
            _selectedUsers.Remove(su)
            If WantRemovedUsers AndAlso Not String.IsNullOrEmpty(su.UserKey) Then _removedUsers.Add(su.UserKey)
            _flow.Controls.Remove(box)
            box.Dispose()
            SelectionChanged()
            txtUser.Focus()
        End Sub

        Public Function CheckSelectedUserExists(ByVal name As String) As Boolean
            ' Compares display names ignoring case, so two users with the same name cannot both be
            ' picked; group labels are compared with their "(n)" suffix.
            Return _selectedUsers.Any(Function(u) String.Equals(u.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetSelectedDisplaynames() As String
            Return String.Join(";", _selectedUsers.Select(Function(u) u.Name))
        End Function

        ''' <summary>Forgets the picked entries (the boxes stay until RemoveAllUserBoxes).</summary>
        Public Sub ClearUsers()
            _selectedUsers.Clear()
            ' Unlike SelectionChanged, this does not refresh the water mark or the parent height.
            RaiseEvent UsersCount(0)
        End Sub

        Public Sub RemoveAllUserBoxes()
            ' ToList takes a snapshot because the loop removes from _flow.Controls. txtUser is not
            ' a Panel and stays. Boxes are removed even when CanDelete is False.
            For Each box As Control In _flow.Controls.OfType(Of Panel)().ToList()
                _selectedUsers.Remove(CType(box.Tag, SearchUser))
                _flow.Controls.Remove(box)
                box.Dispose()
            Next
            SelectionChanged()
        End Sub

        ''' <summary>The user is left out of the search results.</summary>
        Public Sub AddFilterUser(ByVal userId As Long)
            If Not _filterUsers.Contains(userId) Then _filterUsers.Add(userId)
        End Sub

        ''' <summary>Removes boxes of filtered users and searches again.</summary>
        Public Sub RefilterUser()
            ' Snapshot taken for the same reason; each RemoveUserBox call runs SelectionChanged.
            For Each box As Control In _flow.Controls.OfType(Of Panel)().ToList()
                Dim su As SearchUser = CType(box.Tag, SearchUser)
                ' Groups and custom groups are never filtered, and CanDelete is not checked here.
                If Not su.IsGroup AndAlso Not su.IsCustomGroup AndAlso IsFiltered(su.UserKey) Then RemoveUserBox(box)
            Next
            ' Searching again also drops filtered users from an open result list.
            Search()
        End Sub

        Private Function IsFiltered(userKey As String) As Boolean
            ' Empty keys, as groups carry, never count as filtered.
            If String.IsNullOrEmpty(userKey) Then Return False
            Return _filterUsers.Contains(Global.TortaTro.Modcommon.UserID(userKey))
        End Function

        ''' <summary>
        ''' Common tail of every selection change: water mark, then parent height, then UsersCount.
        ''' </summary>
        Private Sub SelectionChanged()
            UpdateWaterMark(txtUser.Focused)
            AdjustParentHeight()
            RaiseEvent UsersCount(CShort(_selectedUsers.Count))
        End Sub

#End Region

#Region "Search"

        ''' <summary>
        ''' Builds users first, then departments when ShowGroupInSearch is set, then custom groups
        ''' when CustomGroup is set. Matching is a lower-cased substring test on the trimmed text;
        ''' for example, "an" matches "Anna" and "Dan". Blank text gives an empty list.
        ''' </summary>
        Private Function FindEntries(ByVal text As String) As List(Of SearchUser)
            Dim result As New List(Of SearchUser)
            Dim t As String = text.Trim.ToLower
            If t.Length = 0 Then Return result
            For Each u In OM.User.UserCollection.GetUsers().Where(Function(x) x.Name IsNot Nothing AndAlso x.Name.ToLower.Contains(t)).OrderBy(Function(x) x.Name)
                ' Users are skipped when their id is filtered or their name is already picked.
                If Not _filterUsers.Contains(u.UserId) AndAlso Not CheckSelectedUserExists(u.Name) Then result.Add(New SearchUser With {.Name = u.Name, .UserKey = u.Key})
            Next
            If ShowGroupInSearch Then
                Dim groups = OM.User.GroupCollection.GetUserGroupsOnly
                If groups IsNot Nothing Then
                    ' Groups without members are left out. With ShowUsersCountInGroup the label
                    ' is, for example, "Sales (12)", and that label is the name that
                    ' CheckSelectedUserExists compares.
                    For Each g In groups.Where(Function(x) x.UsersCount > 0 AndAlso x.Groupname.ToLower.Contains(t)).OrderBy(Function(x) x.Groupname)
                        Dim label As String = If(ShowUsersCountInGroup, g.Groupname & " (" & g.UsersCount & ")", g.Groupname)
                        If Not CheckSelectedUserExists(label) Then result.Add(New SearchUser With {.Name = label, .UserKey = "", .IsGroup = True})
                    Next
                End If
            End If
            If CustomGroup Then
                Dim cgs = Global.TortaTro.Modcommon.OMDB.GetCustomGroups
                If cgs IsNot Nothing Then
                    Dim cgUsers = Global.TortaTro.Modcommon.OMDB.GetCustomGroupUsers
                    For Each cg In cgs.Where(Function(x) x.CustomGroupName.ToLower.Contains(t))
                        ' The count is the number of custom-group user rows with the same
                        ' CustomGroupID, or 0 when that list is Nothing; custom group labels
                        ' always carry it.
                        Dim count As Integer = If(cgUsers Is Nothing, 0, cgUsers.Where(Function(x) x.CustomGroupID = cg.CustomGroupID).Count())
                        Dim label As String = cg.CustomGroupName & " (" & count & ")"
                        If Not CheckSelectedUserExists(label) Then result.Add(New SearchUser With {.Name = label, .UserKey = "", .IsCustomGroup = True})
                    Next
                End If
            End If
            Return result
        End Function

        Private Sub Search()
            ' While the water mark shows, empty text is searched, so the mark itself never matches
            ' anything.
            Dim entries = FindEntries(If(IsShowingWaterMark(), String.Empty, txtUser.Text))
            If entries.Count = 0 Then
                HideList()
                Return
            End If
            ' The refill is batched, and the first entry is preselected so Enter picks it at once.
            _list.BeginUpdate()
            _list.Items.Clear()
            _list.Items.AddRange(entries.ToArray())
            _list.SelectedIndex = 0
            _list.EndUpdate()
            ShowList()
        End Sub

        Private Sub ShowList()
            Dim host As Control = If(ParentControl, Parent)
            If host Is Nothing Then Return
            ' The list lives in the host so it can reach below this control's bounds; it is moved
            ' there the first time it shows.
            If _list.Parent IsNot host Then host.Controls.Add(_list)
            Dim container As Control = If(Parent, Me)
            _list.Font = Font
            _list.Width = Math.Max(200, Width - 10)
            ' At most 8 rows plus 4 pixels; for example, 3 entries with 15-pixel rows give 49.
            _list.Height = Math.Min(8, _list.Items.Count) * _list.ItemHeight + 4
            ' X adds the container's left, this control's left and the text box's left. Y adds
            ' ParentXLocation, this control's top, the flow panel's top and the text box's bottom,
            ' plus a 2-pixel gap.
            _list.Location = New Point(container.Left + Left + txtUser.Left, ParentXLocation + Top + _flow.Top + txtUser.Bottom + 2)
            _list.Visible = True
            ' Keeps the list above the host's other children.
            _list.BringToFront()
        End Sub

        Private Sub HideList()
            _list.Visible = False
        End Sub

        Private Sub PickSelected()
            Dim su As SearchUser = TryCast(_list.SelectedItem, SearchUser)
            If su Is Nothing Then Return
            HideList()
            ' Single users get role "M" when IsShowRole is set, and every entry picked from the
            ' list can be deleted.
            AddUserBox(su.Name, su.UserKey, su.IsGroup, su.IsCustomGroup, If(IsShowRole, "M", ""), True)
            txtUser.Focus()
        End Sub

        Private Sub txtUser_TextChanged(sender As Object, e As EventArgs) Handles txtUser.TextChanged
            If Not IsShowingWaterMark() Then Search()
        End Sub

        ''' <summary>
        ''' Up and Down move the highlight and are marked handled so they never move the caret.
        ''' Enter picks only while the list shows, and SuppressKeyPress keeps the key from reaching
        ''' the text box.
        ''' </summary>
        Private Sub txtUser_KeyDown(sender As Object, e As KeyEventArgs) Handles txtUser.KeyDown
            Select Case e.KeyCode
                Case Keys.Down
                    If _list.Visible AndAlso _list.SelectedIndex < _list.Items.Count - 1 Then _list.SelectedIndex += 1
                    e.Handled = True
                Case Keys.Up
                    If _list.Visible AndAlso _list.SelectedIndex > 0 Then _list.SelectedIndex -= 1
                    e.Handled = True
                Case Keys.Enter
                    If _list.Visible Then
                        PickSelected()
                        e.Handled = True
                        e.SuppressKeyPress = True
                    End If
                Case Keys.Escape
                    HideList()
                Case Keys.Back
                    If txtUser.TextLength = 0 Then
                        ' The last Panel in flow order is the box just before txtUser.
                        Dim last = _flow.Controls.OfType(Of Panel)().LastOrDefault()
                        ' If the last box cannot be deleted, nothing is removed; earlier boxes are
                        ' not tried.
                        If last IsNot Nothing AndAlso CType(last.Tag, SearchUser).CanDelete Then RemoveUserBox(last)
                    End If
            End Select
        End Sub

        Private Sub _list_MouseClick(sender As Object, e As MouseEventArgs) Handles _list.MouseClick
            ' The ListBox moves its selection to the clicked row before MouseClick, so the clicked
            ' entry is the one picked.
            PickSelected()
        End Sub

        Private Sub txtUser_Leave(sender As Object, e As EventArgs) Handles txtUser.Leave
            ' A click on the result list moves the focus away first; the list stays for that click.
            If _list.Parent Is Nothing OrElse Not _list.Bounds.Contains(_list.Parent.PointToClient(Cursor.Position)) Then HideList()
            ' After leaving, an empty box with no picked entries shows the mark again.
            UpdateWaterMark(False)
        End Sub

#End Region

#Region "Look"

        Private Function IsShowingWaterMark() As Boolean
            ' The mark is recognised by its text and the light colour together, so typed text that
            ' equals the mark, in normal colour, is not taken for the mark.
            Return _waterMarkText.Length > 0 AndAlso txtUser.Text = _waterMarkText AndAlso txtUser.ForeColor = Template.LIGHT_COLOR
        End Function

        ''' <summary>The water mark shows only in an empty box without focus and without picked entries.</summary>
        Private Sub UpdateWaterMark(ByVal hasFocus As Boolean)
            If IsShowingWaterMark() Then
                ' Focus or any picked entry removes a shown mark.
                If hasFocus OrElse _selectedUsers.Count > 0 Then
                    txtUser.ForeColor = Template.FORE_COLOR
                    txtUser.Text = String.Empty
                End If
            ElseIf Not hasFocus AndAlso _selectedUsers.Count = 0 AndAlso txtUser.TextLength = 0 AndAlso _waterMarkText.Length > 0 Then
                txtUser.ForeColor = Template.LIGHT_COLOR
                txtUser.Text = _waterMarkText
            End If
        End Sub

        Private Sub txtUser_Enter(sender As Object, e As EventArgs) Handles txtUser.Enter
            UpdateWaterMark(True)
        End Sub

        Public Sub SetFocus()
            txtUser.Focus()
        End Sub

        Protected Overrides Sub OnGotFocus(e As EventArgs)
            MyBase.OnGotFocus(e)
            ' Focus given to the control is passed on to the text field.
            txtUser.Focus()
        End Sub

        Private Sub _flow_Click(sender As Object, e As EventArgs) Handles _flow.Click
            txtUser.Focus()
        End Sub

        Public Sub SetThemeColor()
            _flow.BackColor = BackColor
            txtUser.BackColor = BackColor
            txtUser.ForeColor = If(IsShowingWaterMark(), Template.LIGHT_COLOR, Template.FORE_COLOR)
            _list.BackColor = Template.BACKGROUND_COLOR
            _list.ForeColor = Template.FORE_COLOR
            For Each box As Control In _flow.Controls.OfType(Of Panel)()
                box.BackColor = Template.ROW_SEL_BG_COLOR
                ' Controls(0) is the name label; the x label keeps LIGHT_COLOR.
                box.Controls(0).ForeColor = Template.FORE_COLOR
            Next
        End Sub

        ''' <summary>Grows (or shrinks back) ParentHeightIncreaseControl so that all rows of boxes are visible.</summary>
        Private Sub AdjustParentHeight()
            If ParentHeightIncreaseControl Is Nothing Then Return
            If _baseParentHeight < 0 Then _baseParentHeight = ParentHeightIncreaseControl.Height
            ' The preferred height at the current width counts wrapped rows; extra is how far it
            ' exceeds the visible height.
            Dim needed As Integer = _flow.GetPreferredSize(New Size(_flow.ClientSize.Width, 0)).Height
            Dim extra As Integer = Math.Max(0, needed - _flow.ClientSize.Height)
            ' For example, with base 40, current height 40 and extra 25, the target is 65. With no
            ' picked entries it goes back to base, and the result is capped at three times base,
            ' for example 120.
            Dim target As Integer = If(_selectedUsers.Count = 0, _baseParentHeight, Math.Max(_baseParentHeight, ParentHeightIncreaseControl.Height + extra))
            ParentHeightIncreaseControl.Height = Math.Min(target, _baseParentHeight * 3)
        End Sub

#End Region

    End Class

End Namespace
