' Drop-down list under a search box (ParentControl): typing "@name" (or "from:"/"to:" name) lists the matching
' users - all users or only the user's own team - and picking one writes the name into the box as one term.
Imports System.Text.RegularExpressions

''' <summary>
''' While the list is open, _termStart holds where the typed term begins in the box.
''' ParentBox_TextChanged sets it, HideMe clears it, and PickSelected replaces the text from there
''' up to the caret.
''' </summary>
Public Class UserSearchListDropdown
    Inherits UserControl

    Public Enum SearchTypeEnum
        AllUsers
        Team
    End Enum

    ' A user was picked and written into the search box.
    Public Event SelectedValue(name As String)

    Private WithEvents _list As ListBox
    Private _parentBox As TextBox
    ''' <summary>
    ''' Index in the box text of the current term's marker, or -1 when no term is open. PickSelected
    ''' does nothing while it is -1.
    ''' </summary>
    Private _termStart As Integer = -1

    Public Property SearchType As SearchTypeEnum = SearchTypeEnum.Team
    Public Property ParentControl As Control
    Public Property CustomTop As Integer
    Public Property CustomLeft As Integer
    Public Property CustomWidth As Integer
    ' When True the picked name is written with its "@" marker (a "from:"/"to:" marker is kept as typed).
    Public Property AppendAt As Boolean

    Public Sub New()
        _list = New ListBox With {.Dock = DockStyle.Fill, .BorderStyle = BorderStyle.FixedSingle, .IntegralHeight = False,
                                  .Font = New Font("Segoe UI", 9.0F)}
        Controls.Add(_list)
        Visible = False
        Size = New Size(200, 120)
    End Sub

    ' Hooks the search box; called once the drop-down and ParentControl are placed on the form.
    Public Sub Init()
        Try
            ' Handlers left on a box hooked by an earlier call are removed first, so calling Init
            ' again never hooks a box twice.
            If _parentBox IsNot Nothing Then
                RemoveHandler _parentBox.TextChanged, AddressOf ParentBox_TextChanged
                RemoveHandler _parentBox.KeyDown, AddressOf ParentBox_KeyDown
                RemoveHandler _parentBox.LostFocus, AddressOf ParentBox_LostFocus
            End If
            Dim flat As FlatTextBox = TryCast(ParentControl, FlatTextBox)
            ' A FlatTextBox gives its inner TBox and a plain TextBox is used itself. Any other
            ' ParentControl leaves the drop-down unhooked.
            _parentBox = If(flat IsNot Nothing, flat.TBox, TryCast(ParentControl, TextBox))
            If _parentBox Is Nothing Then Exit Sub
            AddHandler _parentBox.TextChanged, AddressOf ParentBox_TextChanged
            AddHandler _parentBox.KeyDown, AddressOf ParentBox_KeyDown
            AddHandler _parentBox.LostFocus, AddressOf ParentBox_LostFocus
            If CustomWidth > 0 Then Width = CustomWidth
            Location = New Point(CustomLeft, CustomTop)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub HideMe()
        Visible = False
        _termStart = -1
    End Sub

    Private Function GetUsers(prefix As String) As List(Of String)
        Dim users As IEnumerable(Of OM.User.UserInfo) = OM.User.UserCollection.GetUsers()
        If users Is Nothing Then Return New List(Of String)
        ' The team filter keeps users whose Groupname equals the current user's. When no current
        ' user is found, all users are listed.
        If SearchType = SearchTypeEnum.Team Then
            Dim me1 As OM.User.UserInfo = OM.User.UserServices.GetCurrentUser()
            If me1 IsNot Nothing Then users = users.Where(Function(u) String.Equals(u.Groupname, me1.Groupname))
        End If
        ' Names match by case-insensitive prefix, so an empty prefix (just "@") matches every
        ' name. Duplicates are dropped, and the rest are sorted and cut to the first 50.
        Return users.Where(Function(u) Not String.IsNullOrEmpty(u.Name) AndAlso u.Name.StartsWith(prefix, StringComparison.OrdinalIgnoreCase)) _
                    .Select(Function(u) u.Name).Distinct().OrderBy(Function(n) n).Take(50).ToList()
    End Function

    Private Sub ParentBox_TextChanged(sender As Object, e As EventArgs)
        Try
            ' The term being typed runs from its marker up to the caret: "@jo", "from:jo" or "@(jo".
            Dim text As String = _parentBox.Text.Substring(0, Math.Min(_parentBox.SelectionStart, _parentBox.Text.Length))
            ' Only the text before the caret counts. It must end in a marker at the start or after
            ' whitespace, then an optional "(", then name characters with no spaces or
            ' parentheses. "hi @jo" gives p "@" and n "jo", while "a@jo" or "@jo bob" do not match
            ' and close the list.
            Dim m As Match = Regex.Match(text, "(^|\s)(?<p>@|from:|to:)\(?(?<n>[^\s()]*)$", RegexOptions.IgnoreCase)
            If Not m.Success Then
                HideMe()
                Exit Sub
            End If
            Dim names As List(Of String) = GetUsers(m.Groups("n").Value)
            If names.Count = 0 Then
                HideMe()
                Exit Sub
            End If
            ' The marker's index is kept only once there are names to show. On "hi @jo" it is 3.
            _termStart = m.Groups("p").Index
            _list.BeginUpdate()
            _list.Items.Clear()
            _list.Items.AddRange(names.Cast(Of Object).ToArray())
            _list.SelectedIndex = 0
            _list.EndUpdate()
            ' At most eight rows show, plus 4 pixels. With an ItemHeight of 15, three names give
            ' 49 and twenty names give 124.
            Height = Math.Min(names.Count, 8) * _list.ItemHeight + 4
            Visible = True
            BringToFront()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub ParentBox_KeyDown(sender As Object, e As KeyEventArgs)
        If Not Visible OrElse _list.Items.Count = 0 Then Exit Sub
        Select Case e.KeyCode
            Case Keys.Down
                ' Down stops at the last row and Up at the first. Handled keeps the box from
                ' acting on these keys as well.
                _list.SelectedIndex = Math.Min(_list.Items.Count - 1, _list.SelectedIndex + 1)
                e.Handled = True
            Case Keys.Up
                _list.SelectedIndex = Math.Max(0, _list.SelectedIndex - 1)
                e.Handled = True
            Case Keys.Enter, Keys.Tab
                ' Picked after the box's other key handlers ran, so they still see the list open.
                BeginInvoke(New Action(AddressOf PickSelected))
                e.Handled = True
                e.SuppressKeyPress = True
        End Select
    End Sub

    Private Sub ParentBox_LostFocus(sender As Object, e As EventArgs)
        ' When focus moves into the list, the list stays open, so a mouse click on a row can still
        ' pick it.
        If Not _list.Focused Then HideMe()
    End Sub

    Private Sub _list_MouseClick(sender As Object, e As MouseEventArgs) Handles _list.MouseClick
        PickSelected()
    End Sub

    Private Sub PickSelected()
        Try
            If _termStart < 0 OrElse _list.SelectedItem Is Nothing Then Exit Sub
            Dim picked As String = _list.SelectedItem.ToString()
            ' A name containing a space is wrapped in parentheses so it stays one term: "Ann Lee"
            ' becomes "(Ann Lee)".
            Dim name As String = If(picked.Contains(" "), String.Format("({0})", picked), picked)
            Dim text As String = _parentBox.Text
            Dim caret As Integer = Math.Min(_parentBox.SelectionStart, text.Length)
            Dim marker As String = Regex.Match(text.Substring(_termStart), "^(@|from:|to:)", RegexOptions.IgnoreCase).Value
            If marker = "@" AndAlso Not AppendAt Then marker = String.Empty
            Dim term As String = marker & name & " "
            Dim start As Integer = _termStart
            HideMe()
            ' Text from the marker to the caret is replaced, and text after the caret is kept. "hi
            ' @jo there" with the caret at 6, "Ann Lee" picked and AppendAt False becomes "hi (Ann
            ' Lee)  there" with the caret at 13.
            _parentBox.Text = text.Substring(0, start) & term & text.Substring(caret)
            _parentBox.SelectionStart = start + term.Length
            _parentBox.Focus()
            RaiseEvent SelectedValue(picked)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

End Class
