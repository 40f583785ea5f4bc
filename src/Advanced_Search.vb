' Provides a popup that builds a structured search string for the owning log viewer's filter box
' out of a keyword, a person or chat room with a From/To/@ denotation, a day range and one "is:"
' category. On load it gathers users and chat rooms into the autocomplete list and parses the
' viewer's current filter text back into the controls through
' StringHelper.GetAdvancedSearchAttributes. Typing in the user box filters that list into the
' dgvusers dropdown. Each toggle, menu choice or date change goes through AppendToSearchTextBox,
' which rebuilds the whole string in AssignSearchAndClose and hands it to the viewer's
' AssignSearchKeyword. The form disposes itself in CloseAdvancedSearch when it is deactivated or
' loses focus.
Imports System.ComponentModel
Imports OM.Common
Imports OM.OMDB.DTO
Imports OM.User
Imports System.Text
Imports OM.Common.Modcommon
Imports System.Globalization


Public Class Advanced_Search
    ''' <summary>
    ''' Owning viewer. It supplies the current filter text and the central-log flag, receives the
    ''' rebuilt string, and has its arrow image reset on close. It must be set in the constructor
    ''' before Load runs.
    ''' </summary>
    Private _fviewlog As frmViewLog
    Private Const IMG_SIZE As Integer = 26

    Private _currentPos As Point
    Private _selectedPos As Point

    ''' <summary>
    ''' Autocomplete source. It holds a blank placeholder with key "A", then valid users, chat rooms
    ''' and an optional "sep" separator, and is sorted by Person.CompareTo.
    ''' </summary>
    Dim people As New List(Of Person)

    Private _currentUser As UserInfo

    ''' <summary>
    ''' These four category flags are kept mutually exclusive: each click routine toggles its own
    ''' flag and clears the other three. The paint handlers draw the highlight from them, and
    ''' AssignSearchAndClose emits at most one "is:" term.
    ''' </summary>
    Private _fileclick As Boolean = False
    Private _gcclick As Boolean = False
    Private _starredmsgclick As Boolean = False
    Private _announcementclick As Boolean = False
    ''' <summary>
    ''' One-shot guard set by LoadSearchValues before it writes a display name. The next txtUsers
    ''' TextChanged then resets it instead of opening the dropdown.
    ''' </summary>
    Private _isassign As Boolean = False
    Private _keyword As String = String.Empty

    ''' <summary>
    ''' Becomes True only at the end of Load, so date pickers set while restoring a custom range do
    ''' not push a search mid-load.
    ''' </summary>
    Private _isLoaded As Boolean

    ''' <summary>
    ''' Shared by every dropdown row built in TtextChanged and disposed in CloseAdvancedSearch.
    ''' </summary>
    Private ReadOnly _rowFont As New Font("Segoe UI", 11.0F, FontStyle.Regular)

    ''' <summary>
    ''' Order matters. Handlers are attached and the people list is built first. LoadDays must run
    ''' before LoadSearchValues, because the latter selects combo indices 0 and 1 that only exist
    ''' once the day items are added.
    ''' </summary>
    Private Sub Advanced_Search_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            Me.ToolTip1.SetToolTip(Me.lblAnnouncement, ChangeLanguageForText("Announcement"))
            Me.ToolTip1.SetToolTip(Me.lblstarredmsg, ChangeLanguageForText("Starred Messages"))
            Me.ToolTip1.SetToolTip(Me.lblfile, ChangeLanguageForText("File"))
            Me.ToolTip1.SetToolTip(Me.lblGroupChat, ChangeLanguageForText("Group Chat"))

            ' Both pickers show the culture's short date pattern, which ReplaceTextToDays reuses,
            ' so the custom range text matches what the user sees.
            dtpStart.Format = DateTimePickerFormat.Custom
            dtpStart.CustomFormat = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
            dtpEnd.Format = DateTimePickerFormat.Custom
            dtpEnd.CustomFormat = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern

            ' The wrapper controls expose their inner TextBox and ComboBox, so events are attached
            ' there. FormClosed removes the text and selection handlers.
            AddHandler txtUsers.TBox.TextChanged, AddressOf txtUsers_TextChanged
            AddHandler txtUsers.TBox.KeyDown, AddressOf txtUsers_KeyDown

            AddHandler cboMonth.CBox.SelectionChangeCommitted, AddressOf cbomonth_SelectionChangeCommitted
            AddHandler cboMonth.CBox.KeyDown, AddressOf cboMonth_KeyDown
            AddHandler txtkeyword.TBox.LostFocus, AddressOf txtkeyword_LostFocus
            AddHandler txtkeyword.TBox.KeyDown, AddressOf txtKeyword_KeyDown


            people.Add(New Person(" ", "A"))
            Dim lgc = New List(Of OM.OMDB.DTO.ChatRoom)()

            ' On the central log tab no chat rooms are loaded and the starred-message toggle is
            ' hidden.
            If _fviewlog.IsCentralLogTabSelected = False Then
                lgc = OMDB.GetChatRooms()
            Else
                lblstarredmsg.Visible = False
            End If


            Dim lpc = OM.User.UserServices.GetUserList

            ' A client with role "M" on the central log sees only users from its own group, unless
            ' Modcommon.IS_ALL_USERS_CENTRAL_LOG is set.
            If _fviewlog.IsCentralLogTabSelected AndAlso ExClient.Client().Role = "M" AndAlso Not Modcommon.IS_ALL_USERS_CENTRAL_LOG Then
                lpc = lpc.Where(Function(u) u.Groupname = ExClient.Client().Groupname).ToList()
            End If
            _currentUser = OM.User.UserServices.GetCurrentUser()

            For Each m In lpc
                ' Entries without a name or key are dropped, because keys are later tested with
                ' Contains and resolved to user IDs.
                If m IsNot Nothing AndAlso Not String.IsNullOrEmpty(m.Name) AndAlso Not String.IsNullOrEmpty(m.Key) Then
                    people.Add(New Person(m.Name, m.Key, m.Rank))
                End If
            Next
            For Each c As OM.OMDB.DTO.ChatRoom In lgc
                people.Add(New Person(c.GetRoomName, c.GetRoomKey))
            Next


            ' The separator is added only when both users and rooms are present. Its key "sep"
            ' makes CompareTo place it between them.
            If lgc.Count > 0 AndAlso lpc.Count > 0 Then
                people.Add(New Person("---------------------------", "sep"))
            End If
            ' The sort result is users by name, then the separator, then chat rooms by name.
            people.Sort()

            ' The single display column is inserted at index 0. Cells in column 0 are later cast
            ' to PlainTextAndImageCell for their Tag and Image.
            Dim imgcolumn As New TextAndImageColumn(TextAndImageType.Image)
            imgcolumn.Image = My.Resources.user_online_new
            imgcolumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            imgcolumn.ReadOnly = True
            imgcolumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

            dgvusers.SuspendLayout()

            dgvusers.Columns.Insert(0, imgcolumn)

            dgvusers.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
            dgvusers.BorderStyle = BorderStyle.Fixed3D
            dgvusers.GridColor = "#D3D3D3".ToColor()

            ' The dropdown matches the user box's width and is 90 px tall. Its top sits on the
            ' box's bottom edge with a 1 px overlap, so it reads as a list hanging from the box.
            dgvusers.Size = New Size(txtUsers.Width, 90)
            dgvusers.Location = New Point(txtUsers.Location.X, txtUsers.Location.Y + txtUsers.Height - 1)
            dgvusers.ResumeLayout()
            _currentUser = OM.User.UserServices.GetCurrentUser()
            ChangeLanguage()
            LoadDays()
            Me.LoadSearchValues()
            _isLoaded = True

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Background, selection, focus and border are painted by the grid, then RenderCellText draws
    ''' the icon and text itself. Handled stops the grid from painting the content again over them.
    ''' </summary>
    Private Sub dgvusers_CellPainting(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles dgvusers.CellPainting
        e.Paint(e.CellBounds, DataGridViewPaintParts.ContentBackground Or DataGridViewPaintParts.SelectionBackground Or DataGridViewPaintParts.Background Or DataGridViewPaintParts.Focus Or DataGridViewPaintParts.Border Or DataGridViewPaintParts.ErrorIcon)
        RenderCellText(e, dgvusers)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Draws the row icon at the cell's left and the name 30 px to its right. Chat rooms, whose Tag
    ''' contains "conference", get an 18x18 icon lowered to y+8, and users get a 24x24 photo at y+2.
    ''' Text is white on selected rows so it stays readable on the selection colour, and black
    ''' otherwise. Exceptions are logged, not rethrown.
    ''' </summary>
    Private Sub RenderCellText(ByVal e As DataGridViewCellPaintingEventArgs, ByVal dgv As DataGridView)
        Try
            Dim model As String = e.FormattedValue.ToString()
            Dim _textLen As Integer = model.Length
            Dim textPoint As New Point(e.CellBounds.X + 30, e.CellBounds.Y + 9)
            Using modelfont As New Font("Segoe UI", 9.0F, FontStyle.Regular)
            Dim TextWidth As Integer = TextRenderer.MeasureText(dgv(e.ColumnIndex, e.RowIndex).Value, modelfont).Width
            If CType(dgv(0, e.RowIndex), PlainTextAndImageCell).Tag.contains("conference") Then
                e.Graphics.DrawImage(CType(dgv(0, e.RowIndex), PlainTextAndImageCell).Image, e.CellBounds.X + 2, e.CellBounds.Y + 8, 18, 18)
            Else
                e.Graphics.DrawImage(CType(dgv(0, e.RowIndex), PlainTextAndImageCell).Image, e.CellBounds.X + 2, e.CellBounds.Y + 2, 24, 24)
            End If

            If dgv(e.ColumnIndex, e.RowIndex).Selected Then
                TextRenderer.DrawText(e.Graphics, dgv(e.ColumnIndex, e.RowIndex).Value.ToString(), modelfont, textPoint, Color.White)
            Else
                TextRenderer.DrawText(e.Graphics, dgv(e.ColumnIndex, e.RowIndex).Value.ToString(), modelfont, textPoint, Color.Black)
            End If
            End Using

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Restores the controls from the viewer's current filter. It returns early when the filter is
    ''' empty or still shows the localized "Keyword..." placeholder.
    ''' </summary>
    Private Sub LoadSearchValues()
        Try

            Dim keyword As String = _fviewlog.txtFilterSearch.TBox.Text
            If String.IsNullOrEmpty(keyword) OrElse keyword = ChangeLanguageForText("Keyword...") Then
                Exit Sub
            End If

            Dim attrib As AdvancedSearchAttributes = StringHelper.GetAdvancedSearchAttributes(_fviewlog.txtFilterSearch.TBox.Text, _fviewlog.IsCentralLogTabSelected)


            If attrib IsNot Nothing Then
                ' A days attribute is mapped back to combo text, and a custom range also opens the
                ' date panel. With no days but a message, index 0, the blank item, is chosen so no
                ' day limit is added. Otherwise index 1, "Today", is chosen.
                If Not String.IsNullOrEmpty(attrib.Days) Then

                    cboMonth.CBox.Text = ReplaceDaysToText(attrib.Days)

                ElseIf Not String.IsNullOrEmpty(attrib.Message) Then
                    cboMonth.CBox.SelectedIndex = 0
                Else

                    cboMonth.CBox.SelectedIndex = 1

                End If

                _fileclick = attrib.IsFile
                _announcementclick = attrib.IsAnnoucement
                _gcclick = attrib.IsGroupChat
                _starredmsgclick = attrib.IsStarredMsg

                If Not String.IsNullOrEmpty(attrib.DisplayName) Then
                    _isassign = True
                    txtUsers.TBox.Text = attrib.DisplayName
                    FocusDisplaynameTextBox()

                End If

            End If
            ' 58 px fits "From/To". Type "R" switches the label to "From" at 42 px and "S" to "To"
            ' at 30 px, the same widths the menu handlers use.
            lblFrom.Width = 58
            If attrib IsNot Nothing AndAlso Not String.IsNullOrEmpty(attrib.Type) Then
                If attrib.Type.Equals("R") Then
                    lblFrom.Text = ChangeLanguageForText("From")
                    lblFrom.Width = 42
                ElseIf attrib.Type.Equals("S") Then
                    lblFrom.Text = ChangeLanguageForText("To")
                    lblFrom.Width = 30
                End If
            End If
            ' Passes add=True so restoring the name does not immediately push a new search back to
            ' the viewer.
            If _isassign Then
                AppendNameToTextbox(txtUsers.TBox.Text, True)
            End If
            If attrib IsNot Nothing Then txtkeyword.TBox.Text = attrib.Message


        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Puts the caret after the last character so further typing appends to the names already
    ''' entered.
    ''' </summary>
    Private Sub FocusDisplaynameTextBox()
        txtUsers.TBox.SelectionStart = txtUsers.TBox.Text.Length
        txtUsers.TBox.SelectionLength = 0
        txtUsers.TBox.Focus()
    End Sub

    Private Sub lblfile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblfile.Click
        FileClick()
    End Sub
    ''' <summary>
    ''' Toggles the file category and clears the others. All four labels are repainted so the
    ''' highlight moves, then the rebuilt search is pushed. The announcement, group chat and starred
    ''' routines follow the same pattern.
    ''' </summary>
    Private Sub FileClick()
        Try
            _fileclick = Not (_fileclick)
            _announcementclick = False
            _gcclick = False
            _starredmsgclick = False
            lblfile.Refresh()
            lblAnnouncement.Refresh()
            lblGroupChat.Refresh()
            lblstarredmsg.Refresh()
            AppendToSearchTextBox()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When selected, the label gets a 1 px #319AFF border and a solid #BDDFFF fill (both gradient
    ''' ends are the same colour). The current image is redrawn on top, because the fill covers what
    ''' the label painted.
    ''' </summary>
    Private Sub lblgroupchat_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles lblGroupChat.Paint

        If _gcclick Then


            Using p As New Pen(ColorTranslator.FromHtml("#319AFF"))
                p.DashStyle = Drawing2D.DashStyle.Solid
                Using b As Brush = New Drawing2D.LinearGradientBrush( _
                                   lblGroupChat.ClientRectangle, _
                                   ColorTranslator.FromHtml("#BDDFFF"), _
                                   ColorTranslator.FromHtml("#BDDFFF"), _
                                   Drawing2D.LinearGradientMode.Vertical)


                    e.Graphics.DrawRectangle(p, New Rectangle(0, 0, lblGroupChat.Width - 1, lblGroupChat.Height - 1))
                    e.Graphics.FillRectangle(b, New Rectangle(1, 1, lblGroupChat.Width - 2, lblGroupChat.Height - 2))
                    e.Graphics.DrawImage(lblGroupChat.Image, 2, 3, 18, 18)

                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Same highlight as the group chat label, but the attachment icon is drawn smaller, at 14x14,
    ''' offset to (4,5).
    ''' </summary>
    Private Sub lblfile_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles lblfile.Paint
        If _fileclick Then

            Using p As New Pen(ColorTranslator.FromHtml("#319AFF"))
                p.DashStyle = Drawing2D.DashStyle.Solid
                Using b As Brush = New Drawing2D.LinearGradientBrush( _
                                   lblfile.ClientRectangle, _
                                   ColorTranslator.FromHtml("#BDDFFF"), _
                                   ColorTranslator.FromHtml("#BDDFFF"), _
                                   Drawing2D.LinearGradientMode.Vertical)


                    e.Graphics.DrawRectangle(p, New Rectangle(0, 0, lblfile.Width - 1, lblfile.Height - 1))
                    e.Graphics.FillRectangle(b, New Rectangle(1, 1, lblfile.Width - 2, lblfile.Height - 2))
                    e.Graphics.DrawImage(lblfile.Image, 4, 5, 14, 14)
                End Using
            End Using
        End If

    End Sub

    Private Sub lblAnnouncement_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblAnnouncement.Click

        AnnouncementClick()

    End Sub
    Private Sub AnnouncementClick()
        Try
            _announcementclick = Not (_announcementclick)
            _fileclick = False
            _gcclick = False
            _starredmsgclick = False
            lblAnnouncement.Refresh()
            lblfile.Refresh()
            lblGroupChat.Refresh()
            lblstarredmsg.Refresh()
            AppendToSearchTextBox()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same highlight drawing as the other category labels, with the icon at 18x18 offset to (3,3).
    ''' </summary>
    Private Sub lblAnnouncement_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles lblAnnouncement.Paint
        If _announcementclick Then


            Using p As New Pen(ColorTranslator.FromHtml("#319AFF"))
                p.DashStyle = Drawing2D.DashStyle.Solid
                Using b As Brush = New Drawing2D.LinearGradientBrush( _
                                   lblAnnouncement.ClientRectangle, _
                                   ColorTranslator.FromHtml("#BDDFFF"), _
                                   ColorTranslator.FromHtml("#BDDFFF"), _
                                   Drawing2D.LinearGradientMode.Vertical)


                    e.Graphics.DrawRectangle(p, New Rectangle(0, 0, lblAnnouncement.Width - 1, lblAnnouncement.Height - 1))
                    e.Graphics.FillRectangle(b, New Rectangle(1, 1, lblAnnouncement.Width - 2, lblAnnouncement.Height - 2))
                    e.Graphics.DrawImage(lblAnnouncement.Image, 3, 3, 18, 18)
                End Using
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Builds "keyword [denotation name] [days:X] [is:Y]" and hands it to the viewer;
    ''' assignTextOnly is passed through unchanged. Example: keyword "invoice", denotation "To",
    ''' person "Ann Lee", "7 Days" and the file toggle give "invoice To:(Ann Lee) days:7 is:File".
    ''' </summary>
    Public Sub AssignSearchAndClose(Optional ByVal assignTextOnly As Boolean = False)
        Try
            Dim searchBuilder As New StringBuilder
            Dim p As Person
            ' The highlighted dropdown row wins. Otherwise the typed text is matched exactly,
            ' ignoring case, against the people list. Those matches are ordered by rank descending
            ' and the loop keeps the last one, so p ends as the lowest-ranked match.
            If dgvusers.CurrentRow IsNot Nothing Then

                p = New Person(dgvusers(0, dgvusers.CurrentRow.Index).Value.ToString, dgvusers(0, dgvusers.CurrentRow.Index).Tag.ToString)
            ElseIf Not txtUsers.TBox.Text.Equals("") Then
                Dim matchperson = From c In people
                                  Where c.Name.ToLower.Equals(txtUsers.TBox.Text.ToLower, StringComparison.OrdinalIgnoreCase)
                                  Select c
                                  Order By c.Rank Descending

                For Each xPerson In matchperson
                    p = New Person(xPerson.Name, xPerson.Key)
                Next


            End If



            Dim keyword As String = _fviewlog.txtFilterSearch.TBox.Text
            Dim attrib As AdvancedSearchAttributes
            If Not String.IsNullOrEmpty(keyword) AndAlso keyword <> ChangeLanguageForText("Keyword...") Then
                attrib = StringHelper.GetAdvancedSearchAttributes(keyword, _fviewlog.IsCentralLogTabSelected)
            End If

            If Not String.IsNullOrEmpty(txtkeyword.TBox.Text) Then
                searchBuilder.Append(txtkeyword.TBox.Text)
            End If

            If p IsNot Nothing Then
                ' The placeholder key "A" and blank keys produce no person term.
                If Not String.IsNullOrEmpty(p.Key.Trim()) AndAlso Not p.Key.Trim().Equals("A") Then
                    ' Display name
                    Dim chatwith = p.Name

                    ' Denotation (To, From)
                    Dim denotation = ChangeEnglishText(lblFrom.Text)
                    ' The label is converted back to English and title-cased so the checks below
                    ' work in any UI language. Multi-word names are parenthesised: "From/To" with
                    ' "Bob" gives " @Bob", and "To" with "Ann Lee" gives " To:(Ann Lee)".
                    denotation = CultureInfo.CurrentCulture.TextInfo.ToTitleCase(denotation)

                    If chatwith.Split(" ").Count > 1 Then
                        chatwith = String.Format("({0})", chatwith)
                    End If

                    If denotation = "From/To" Then
                        denotation = "@"
                    Else
                        denotation = String.Format("{0}:", denotation)
                    End If

                    searchBuilder.AppendFormat(" {0}{1}", denotation, chatwith)
                End If
            End If


            ' The blank first item is skipped by the empty check. Other items go back to English,
            ' then to a day code: "7 Days" gives " days:7", and "Custom" gives "
            ' days:(start-end)".
            If cboMonth.CBox.SelectedItem IsNot Nothing AndAlso Not String.IsNullOrEmpty(cboMonth.CBox.SelectedItem.ToString()) Then
                ' Days
                searchBuilder.AppendFormat(" days:{0}", ReplaceTextToDays(ChangeEnglishText(cboMonth.CBox.SelectedItem.ToString())))
            End If

            ' Is
            If _fileclick Then
                searchBuilder.AppendFormat(" is:{0}", "File")
            ElseIf _announcementclick Then
                searchBuilder.AppendFormat(" is:{0}", "Announcement")
            ElseIf _gcclick Then
                searchBuilder.AppendFormat(" is:{0}", "Groupchat")
            ElseIf _starredmsgclick Then
                searchBuilder.AppendFormat(" is:{0}", "Starred")
            End If
            ' Trim removes the leading space left when no keyword was typed.
            _fviewlog.AssignSearchKeyword(searchBuilder.ToString().Trim(), assignTextOnly)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the viewer's arrow icon, hides and disposes the form, then disposes the shared row
    ''' font. Both LostFocus and Deactivate route here, so clicking anywhere outside the popup
    ''' closes it.
    ''' </summary>
    Public Sub CloseAdvancedSearch()

        Try

            _fviewlog.lblarrow.Image = My.Resources.arrow2s
            Me.Hide()

            Me.Dispose(True)
            _rowFont.Dispose()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Initializes a new instance of the <see cref="Advanced_Search" /> class.
    ''' </summary>
    ''' <param name="frm">The FRM.</param>
    Public Sub New(ByVal frm As frmViewLog)
        InitializeComponent()
        _fviewlog = frm
        ' Places the popup just under the viewer's top panel and title. x = viewer X + pnlTop1
        ' left padding + viewer left padding, and y = viewer Y + pnlTop1 height + lblTitle height
        ' + 1.
        Me.Location = New Point(_fviewlog.Location.X + _fviewlog.pnlTop1.Padding.Left + _fviewlog.Padding.Left, _fviewlog.Location.Y + _fviewlog.pnlTop1.Height + _fviewlog.lblTitle.Height + 1)
    End Sub
    ''' <summary>
    ''' Keyboard handling while the dropdown has focus. SuppressKeyPress keeps the grid from also
    ''' acting on the key, for example Enter moving to the next row.
    ''' </summary>
    Private Sub dgvUsers_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles dgvusers.KeyDown
        Try
            Select Case e.KeyCode
                Case Keys.[Escape]

                    dgvusers.Visible = False
                    e.SuppressKeyPress = True
                    FocusDisplaynameTextBox()
                Case Keys.[Enter], Keys.Space
                    ' Setting the text fires TextChanged, which refilters the dropdown on the full
                    ' name before it is hidden below. AppendNameToTextbox then pushes the search.
                    txtUsers.TBox.Text = CStr(dgvusers(0, dgvusers.CurrentRow.Index).Value)

                    AppendNameToTextbox(txtUsers.TBox.Text)

                    FocusDisplaynameTextBox()
                    dgvusers.Visible = False
                    e.SuppressKeyPress = True
                Case Keys.Up
                    ' With two or fewer rows, Up is left to the grid's default handling.
                    If dgvusers.Rows.Count <= 2 Then
                        Exit Sub
                    End If

                    If dgvusers.CurrentRow.Index - 1 > -1 Then
                        dgvusers.CurrentCell = dgvusers(0, dgvusers.CurrentCell.RowIndex - 1)
                        dgvusers.Focus()
                    End If

                    e.SuppressKeyPress = True
                Case Keys.Down
                    If dgvusers.CurrentCell.RowIndex + 1 < dgvusers.RowCount Then
                        dgvusers.CurrentCell = dgvusers(0, dgvusers.CurrentCell.RowIndex + 1)
                        dgvusers.Focus()
                    End If

                    e.SuppressKeyPress = True
            End Select

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the dropdown from the text after the last ";". For example, "Ann; bo" searches for
    ''' "bo". Empty text clears and hides the list. The method also exits while no column exists
    ''' yet, that is, before Load has inserted it.
    ''' </summary>
    Private Sub TtextChanged(ByVal txtb As FlatTextBox)

        Try
            Dim lngLoop As Integer
            Dim str As String = Trim(txtb.TBox.Text)
            If str.IndexOf(";") > -1 Then
                Dim pos As Int16 = str.LastIndexOf(";")
                str = Trim(str.Substring(pos + 1))
            End If

            If String.IsNullOrEmpty(str) Then
                dgvusers.Rows.Clear()
                dgvusers.Visible = False

                Exit Sub
            End If
            If dgvusers.ColumnCount = 0 Then
                Exit Sub
            End If


            ' A name matches when it starts with the text, or when a later word does. " LEE" is
            ' found inside "ANN LEE", so typing "lee" lists "Ann Lee". Results come highest rank
            ' first.
            Dim searchstr As String = " " & UCase(str)
            Dim groups = From c In people
                         Where c.Name.StartsWith(UCase(str), StringComparison.OrdinalIgnoreCase) OrElse UCase(c.Name).Contains(searchstr)
                         Select c
                         Order By c.Rank Descending
            dgvusers.AllowUserToAddRows = False

            ' With AllowUserToAddRows off, RowCount after Clear is 0, so lngLoop tracks the index
            ' of each row just added.
            dgvUsers.Rows.Clear()
            lngLoop = dgvUsers.RowCount
            For Each g As Person In groups

                dgvUsers.Rows.Add(New String() {g.Name})
                Dim _newfont = _rowFont
                dgvUsers.Rows(lngLoop).Height = 30

                dgvUsers(0, lngLoop).ReadOnly = True
                dgvUsers(0, lngLoop).Style.ForeColor = Color.FromArgb(64, 108, 191)
                dgvUsers(0, lngLoop).Style.Font = _newfont
                ' The Tag carries the person key that AssignSearchAndClose and RenderCellText read
                ' back. Rooms get the hash icon. Users get their status photo, cropped to a 21 px
                ' circle, after the key is resolved through Modcommon.UserID and UserCollection.
                CType(dgvUsers(0, lngLoop), PlainTextAndImageCell).Tag = g.Key
                If g.Key.Contains("conference") Then
                    CType(dgvUsers(0, lngLoop), PlainTextAndImageCell).Image = My.Resources.hash
                Else
                    Dim _currentUser = UserCollection.GetUser(CInt(Modcommon.UserID(g.Key)))
                    CType(dgvUsers(0, lngLoop), PlainTextAndImageCell).Image = Modcommon.GetUserPhoto(_currentUser.UserId, _currentUser.UserStatus, True, False, True).CropToCircle(21)
                End If

                lngLoop = lngLoop + 1
            Next
            If dgvUsers.RowCount > 0 Then
                dgvUsers.Visible = True
            Else
                dgvUsers.Visible = False
            End If


            If dgvUsers.RowCount > 0 Then
                ' Focus is called on the text box. When it returns True, the first row is selected
                ' and the grid is brought to the front so it draws over the controls beneath it.
                If txtb.TBox.Focus Then
                    dgvUsers(0, 0).Selected = True
                    dgvUsers.BringToFront()
                End If

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub pnlsearch_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlsearch.Paint
        Using p As New Pen(Color.LightGray, 1)
            e.Graphics.DrawRectangle(p, New Rectangle(pnlsearch.Left, 0, pnlsearch.Width - 1, pnlsearch.Height - 1))
        End Using
    End Sub
    Private Sub pnlsearch_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlsearch.MouseMove
        _currentPos = e.Location
    End Sub
    ''' <summary>
    ''' The designer texts are English, so only other languages need relabeling. lblFrom's text is
    ''' later compared against the localized "From/To".
    ''' </summary>
    Private Sub ChangeLanguage()
        Try

            If OM_LANGUAGE.Equals("English") Then
                Exit Sub
            End If

            lblFrom.Text = ChangeLanguageForText("From/To")
            lblDays.Text = ChangeLanguageForText("Days")
            lblkeyword.Text = ChangeLanguageForText("Keyword")
            lblSearch.Text = ChangeLanguageForText("Search")
            lblTo.Text = ChangeLanguageForText("to")
            mnuFromTo.Text = ChangeLanguageForText("From/To")
            mnuTo.Text = ChangeLanguageForText("To")
            mnuFrom.Text = ChangeLanguageForText("From")

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Sizes owner-drawn items to the filter image list's image dimensions.
    ''' </summary>
    Private Sub cboFilterType_MeasureItem(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MeasureItemEventArgs)
        e.ItemHeight = Me.FilterImageList.ImageSize.Height
        e.ItemWidth = Me.FilterImageList.ImageSize.Width
    End Sub
    ''' <summary>
    ''' Index 0 is a blank "no day limit" item and index 1, "Today", is the default.
    ''' LoadSearchValues selects these by index, so their order must not change. Items are stored
    ''' localized.
    ''' </summary>
    Private Sub LoadDays()

        Dim ncollection = cboMonth.CBox.Items

        ncollection.Add("")
        ncollection.Add(ChangeLanguageForText("Today"))
        ncollection.Add(ChangeLanguageForText("3 Days"))
        ncollection.Add(ChangeLanguageForText("7 Days"))
        ncollection.Add(ChangeLanguageForText("1 Month"))
        ncollection.Add(ChangeLanguageForText("3 Months"))
        ncollection.Add(ChangeLanguageForText("All"))
        ncollection.Add(ChangeLanguageForText("Custom"))
        cboMonth.CBox.SelectedIndex = 1


    End Sub

    ''' <summary>
    ''' Maps a parsed days code to combo text: "1" Today, "3", "7", "30" 1 Month, "90" 3 Months,
    ''' "all" All. Any value with parentheses is treated as a custom range, which opens the date
    ''' panel and loads the pickers. Unrecognized codes leave displayText empty.
    ''' </summary>
    Private Function ReplaceDaysToText(ByVal days As String) As String
        Dim daysText As String
        Try
            Dim displayText As String = String.Empty
            Select Case days
                Case "1"
                    displayText = "Today"
                Case "3"
                    displayText = "3 Days"
                Case "7"
                    displayText = "7 Days"
                Case "30"
                    displayText = "1 Month"
                Case "90"
                    displayText = "3 Months"
                Case "all"
                    displayText = "All"
                Case Else
                    If days.Contains("(") AndAlso days.Contains(")") Then
                        displayText = "Custom"
                        ShowCustomRange(ChangeLanguageForText(displayText))
                        SetCustomDate(days)
                    End If
            End Select
            daysText = ChangeLanguageForText(displayText)
        Catch ex As Exception
            LogData(ex)
        End Try
        Return daysText
    End Function

    ''' <summary>
    ''' Inverse of ReplaceDaysToText on English text. Title-casing lets "3 days" match "3 Days".
    ''' </summary>
    Private Function ReplaceTextToDays(ByVal dayText As String) As String
        Dim days As String
        Try
            Dim displayDays As String = String.Empty
            dayText = CultureInfo.CurrentCulture.TextInfo.ToTitleCase(dayText)

            Select Case dayText
                Case "Today"
                    displayDays = "1"
                Case "3 Days"
                    displayDays = "3"
                Case "7 Days"
                    displayDays = "7"
                Case "1 Month"
                    displayDays = "30"
                Case "3 Months"
                    displayDays = "90"
                Case "All"
                    displayDays = "all"
                Case "Custom"
                    ' A custom range is written as "(start-end)" in the pickers' short-date
                    ' format. When the culture already uses "-" between date parts, "/" joins the
                    ' two dates instead, so the boundary between them stays unambiguous.
                    Dim separatorDash As String = "-"
                    Dim dateSeparator As String = CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator
                    If dateSeparator = "-" Then separatorDash = "/"
                    displayDays = String.Format("({0}{2}{1})", _
                                                dtpStart.Value.ToString(dtpStart.CustomFormat), _
                                                dtpEnd.Value.ToString(dtpEnd.CustomFormat), _
                                                separatorDash)
            End Select
            days = displayDays
        Catch ex As Exception
            LogData(ex)
        End Try
        Return days
    End Function


    ''' <summary>
    ''' Losing focus or activation closes the popup, the same as choosing Search.
    ''' </summary>
    Private Sub Advanced_Search_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.LostFocus
        CloseAdvancedSearch()
    End Sub

    Private Sub Advanced_Search_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        CloseAdvancedSearch()

    End Sub
    ''' <summary>
    ''' Uses the default assignTextOnly of False.
    ''' </summary>
    Private Sub lblSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSearch.Click
        AssignSearchAndClose()
    End Sub

    Private Sub lblclose_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        CloseAdvancedSearch()
    End Sub

    ''' <summary>
    ''' Skips filtering exactly once after LoadSearchValues has written a name, so restoring a
    ''' filter does not pop up the dropdown.
    ''' </summary>
    Private Sub txtUsers_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If _isassign = False Then
            TtextChanged(txtUsers)
        Else
            _isassign = False
        End If
    End Sub

    ''' <summary>
    ''' Detaches the inner-control handlers attached in Load.
    ''' </summary>
    Private Sub Advanced_Search_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            RemoveHandler txtUsers.TBox.TextChanged, AddressOf txtUsers_TextChanged
            RemoveHandler txtUsers.TBox.KeyDown, AddressOf txtUsers_KeyDown
            RemoveHandler cboMonth.CBox.SelectionChangeCommitted, AddressOf cbomonth_SelectionChangeCommitted
            RemoveHandler txtkeyword.TBox.LostFocus, AddressOf txtkeyword_LostFocus
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Acts like Enter in the dropdown: it copies the row's name, pushes the search, returns focus
    ''' and hides the list.
    ''' </summary>
    Private Sub dgvusers_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvusers.DoubleClick

        Try

            txtUsers.TBox.Text = CStr(dgvusers(0, dgvusers.CurrentRow.Index).Value)
            AppendNameToTextbox(txtUsers.TBox.Text)

            FocusDisplaynameTextBox()

            dgvusers.Visible = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub GroupChatClick()
        Try
            _gcclick = Not (_gcclick)
            _announcementclick = False
            _fileclick = False
            _starredmsgclick = False
            lblfile.Refresh()
            lblAnnouncement.Refresh()
            lblGroupChat.Refresh()
            lblstarredmsg.Refresh()
            AppendToSearchTextBox()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub lblGroupChat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblGroupChat.Click

        GroupChatClick()
    End Sub
    ''' <summary>
    ''' Unless add is True, re-pushes the whole search string after the name or denotation changed.
    ''' LoadSearchValues passes True so it does not push while restoring.
    ''' </summary>
    Private Sub AppendNameToTextbox(ByVal dname As String, Optional ByVal add As Boolean = False)
        Try


            Dim string1 As String = dname
            Dim Denotation = lblFrom.Text
            If string1.Split(" ").Count > 1 Then
                string1 = String.Format("({0})", string1)
            End If

            If Denotation = ChangeLanguageForText("From/To") Then
                Denotation = "@"
            Else
                Denotation = String.Format("{0}:", Denotation)
            End If
            If Not add Then AppendToSearchTextBox()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Every time the popup is activated the caret goes back to the user box.
    ''' </summary>
    Private Sub Advanced_Search_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        FocusDisplaynameTextBox()
    End Sub

    ''' <summary>
    ''' Ctrl shortcuts, also handled in the days combo and user box: T opens the From/To menu, F, A,
    ''' G and R toggle file, announcement, group chat and starred, and S searches.
    ''' </summary>
    Private Sub txtKeyword_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            If e.Control Then
                Select Case e.KeyCode
                    Case Keys.T

                        mnulog.Show(lblFrom, New Point(lblFrom.Location.X, lblFrom.Location.Y + 5))
                    Case Keys.F

                        FileClick()
                    Case Keys.A

                        AnnouncementClick()
                    Case Keys.G

                        GroupChatClick()
                    Case Keys.R

                        starredmsgClick()
                    Case Keys.S
                        AssignSearchAndClose()
                End Select
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub cboMonth_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            If e.Control Then
                Select Case e.KeyCode
                    Case Keys.T

                        mnulog.Show(lblFrom, New Point(lblFrom.Location.X, lblFrom.Location.Y + 5))
                    Case Keys.F
                        FileClick()
                    Case Keys.A

                        AnnouncementClick()
                    Case Keys.G

                        GroupChatClick()

                    Case Keys.R
                        starredmsgClick()
                    Case Keys.S
                        AssignSearchAndClose()
                End Select
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Besides the Ctrl shortcuts, this lets the arrow keys and Enter drive the dropdown while
    ''' typing. Up and Down move focus into the grid, so later keys go to dgvUsers_KeyDown.
    ''' </summary>
    Private Sub txtUsers_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            If e.Control Then
                Select Case e.KeyCode
                    Case Keys.T

                        mnulog.Show(lblFrom, New Point(lblFrom.Location.X, lblFrom.Location.Y + 5))
                    Case Keys.F
                        FileClick()
                    Case Keys.A
                        AnnouncementClick()
                    Case Keys.G
                        GroupChatClick()
                    Case Keys.R
                        starredmsgClick()
                    Case Keys.S
                        AssignSearchAndClose()
                End Select
            End If
            ' With no current cell, for example when the dropdown was never filled, navigation
            ' keys are left to the text box.
            If dgvusers.CurrentCell Is Nothing Then
                Exit Sub
            End If
            Select Case e.KeyCode

                ' Unlike the grid's Enter handler, this copies the name without calling
                ' AppendNameToTextbox.
                Case Keys.[Enter], Keys.Space
                    txtUsers.TBox.Text = CStr(dgvusers(0, dgvusers.CurrentRow.Index).Value)

                    FocusDisplaynameTextBox()
                    dgvusers.Visible = False

                    e.SuppressKeyPress = True
                Case Keys.Up
                    If dgvusers.Rows.Count <= 2 Then
                        Exit Sub
                    End If
                    If dgvusers.CurrentRow.Index - 1 > -1 Then
                        dgvusers.CurrentCell = dgvusers(0, dgvusers.CurrentCell.RowIndex - 1)
                        dgvusers.Focus()
                    End If

                    e.SuppressKeyPress = True
                Case Keys.Down
                    If dgvusers.CurrentCell.RowIndex + 1 < dgvusers.RowCount Then
                        dgvusers.CurrentCell = dgvusers(0, dgvusers.CurrentCell.RowIndex + 1)
                        dgvusers.Focus()
                    End If

                    e.SuppressKeyPress = True

            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    Private Sub lblFrom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblFrom.Click
        mnulog.Show(lblFrom, New Point(lblFrom.Location.X, lblFrom.Location.Y + 5))
    End Sub
    ''' <summary>
    ''' Label widths 42, 30 and 58 fit "From", "To" and "From/To". Each choice pushes the rebuilt
    ''' search.
    ''' </summary>
    Private Sub mnufrom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFrom.Click
        lblFrom.Text = ChangeLanguageForText("From")
        lblFrom.Width = 42
        AppendNameToTextbox(txtUsers.TBox.Text)
    End Sub
    Private Sub mnuto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTo.Click
        lblFrom.Text = ChangeLanguageForText("To")
        lblFrom.Width = 30
        AppendNameToTextbox(txtUsers.TBox.Text)
    End Sub
    ''' <summary>
    ''' SelectionChangeCommitted fires only on user selection, not when code sets the index during
    ''' load. That keeps restoring from pushing a search.
    ''' </summary>
    Private Sub cbomonth_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs)
        Try


            ShowCustomRange(cboMonth.CBox.SelectedItem.ToString())
            AppendToSearchTextBox()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Expects localized text. "Custom" shows the date panel and narrows the combo to 90 px to make
    ''' room, while any other choice restores the 302 px width. DoEvents lets the layout change
    ''' paint right away.
    ''' </summary>
    Private Sub ShowCustomRange(ByVal dateText As String)
        Try
            pnlCustomRange.Visible = False
            If dateText = ChangeLanguageForText("Custom") Then
                pnlCustomRange.Visible = True
                cboMonth.Width = 90
            Else
                cboMonth.Width = 302
            End If
            Application.DoEvents()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub mnuFromTo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFromTo.Click
        lblFrom.Text = ChangeLanguageForText("From/To")
        lblFrom.Width = 58
        AppendNameToTextbox(txtUsers.TBox.Text)
    End Sub

    ''' <summary>
    ''' Same highlight drawing as the other category labels, wrapped in a handler that logs
    ''' exceptions.
    ''' </summary>
    Private Sub lblfavoritemsg_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles lblstarredmsg.Paint
        Try


            If _starredmsgclick Then

                Using p As New Pen(ColorTranslator.FromHtml("#319AFF"))
                    p.DashStyle = Drawing2D.DashStyle.Solid
                    Using b As Brush = New Drawing2D.LinearGradientBrush( _
                                        lblstarredmsg.ClientRectangle, _
                                        ColorTranslator.FromHtml("#BDDFFF"), _
                                        ColorTranslator.FromHtml("#BDDFFF"), _
                                        Drawing2D.LinearGradientMode.Vertical)
                        e.Graphics.DrawRectangle(p, New Rectangle(0, 0, lblstarredmsg.Width - 1, lblstarredmsg.Height - 1))
                        e.Graphics.FillRectangle(b, New Rectangle(1, 1, lblstarredmsg.Width - 2, lblstarredmsg.Height - 2))
                        e.Graphics.DrawImage(lblstarredmsg.Image, 2, 3, 18, 18)
                    End Using
                End Using
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblstarredmsg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblstarredmsg.Click
        starredmsgClick()
    End Sub
    Private Sub starredmsgClick()
        Try


            _starredmsgclick = Not (_starredmsgclick)
            _announcementclick = False
            _fileclick = False
            _gcclick = False
            lblfile.Refresh()
            lblAnnouncement.Refresh()
            lblGroupChat.Refresh()
            lblstarredmsg.Refresh()
            AppendToSearchTextBox()
        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Every control change funnels through here, passing assignTextOnly = True to
    ''' AssignSearchAndClose.
    ''' </summary>
    Private Sub AppendToSearchTextBox()
        Try
            AssignSearchAndClose(True)
        Catch ex As Exception
            LogData(ex)

        End Try

    End Sub

    ''' <summary>
    ''' A printable key typed in the dropdown restarts the user box with that character and returns
    ''' focus there, which refilters the list.
    ''' </summary>
    Private Sub dgvusers_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles dgvusers.KeyPress
        If Not Char.IsControl(e.KeyChar) Then

            txtUsers.TBox.Text = e.KeyChar

            FocusDisplaynameTextBox()

        End If
    End Sub
    ''' <summary>
    ''' Leaving the keyword box pushes the keyword into the viewer's search.
    ''' </summary>
    Private Sub txtkeyword_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        AppendToSearchTextBox()
    End Sub
    ''' <summary>
    ''' Hover swaps in the blue icon and leave restores it. The highlight paint handlers redraw
    ''' label.Image, so the current icon is the one shown.
    ''' </summary>
    Private Sub lblFrom_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblFrom.MouseHover
        lblFrom.Image = My.Resources.arrow2s_blue

    End Sub

    Private Sub lblFrom_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblFrom.MouseLeave
        lblFrom.Image = My.Resources.arrow2s

    End Sub

    Private Sub lblfile_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblfile.MouseHover
        lblfile.Image = My.Resources.attachment_blue
    End Sub

    Private Sub lblfile_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblfile.MouseLeave
        lblfile.Image = My.Resources.attachment
    End Sub

    Private Sub lblAnnouncement_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblAnnouncement.MouseHover
        lblAnnouncement.Image = My.Resources.announ_blue2
    End Sub

    Private Sub lblAnnouncement_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblAnnouncement.MouseLeave
        lblAnnouncement.Image = My.Resources.announ
    End Sub

    Private Sub lblGroupChat_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblGroupChat.MouseHover
        lblGroupChat.Image = My.Resources.gc_new_blue_1_
    End Sub

    Private Sub lblGroupChat_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblGroupChat.MouseLeave
        lblGroupChat.Image = My.Resources.gc_new
    End Sub

    Private Sub lblstarredmsg_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblstarredmsg.MouseHover
        lblstarredmsg.Image = My.Resources.star_n5_blue_1_
    End Sub

    Private Sub lblstarredmsg_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblstarredmsg.MouseLeave
        lblstarredmsg.Image = My.Resources.star_n5
    End Sub
    
    ''' <summary>
    ''' Handles both pickers. It is ignored until Load finishes, because SetCustomDate writes the
    ''' pickers while the filter is being restored.
    ''' </summary>
    Private Sub dtpStart_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtpStart.ValueChanged, dtpEnd.ValueChanged
        Try
            If Not _isLoaded Then Return
            AppendToSearchTextBox()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads both pickers from a "(start-end)" days value using the dates returned by
    ''' StringHelper.GetCustomDateRange.
    ''' </summary>
    Private Sub SetCustomDate(ByVal content As String)
        Try
            Dim sDate As Date
            Dim eDate As Date
            StringHelper.GetCustomDateRange(content, sDate, eDate)
            dtpStart.Value = sDate
            dtpEnd.Value = eDate
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Autocomplete entry. A key containing "conference" marks a chat room, "sep" marks the
    ''' separator and "A" the blank placeholder, and other keys are user keys. Rank orders the
    ''' dropdown and is 0 unless given.
    ''' </summary>
    Public Class Person
        Implements IComparable(Of Person)

        Public Sub New(ByVal name As String, ByVal id As String)
            Me.Name = name
            Me.Key = id
        End Sub

        Public Sub New(ByVal name As String, ByVal id As String, ByVal uRank As Long)
            Me.New(name, id)
            Me.Rank = uRank
        End Sub

        Public Property Name() As String

        Public Property Key() As String

        Public Property Rank() As Long

        ''' <summary>
        ''' Orders users by name, then the separator, then rooms by name. For example, a user versus
        ''' "sep" returns -1, "sep" versus a room returns -1, and a room versus a user returns 1.
        ''' </summary>
        Public Function CompareTo(ByVal other As Person) As Integer Implements IComparable(Of Person).CompareTo
            If other.Key.Contains("conference") AndAlso Key.Contains("sep") Then
                Return -1
            ElseIf other.Key.Contains("sep") AndAlso Key.Contains("conference") Then
                Return 1
            ElseIf other.Key.Contains("sep") AndAlso Key.Contains("sep") Then
                Return 0
            ElseIf other.Key.Contains("sep") AndAlso Not Key.Contains("conference") Then
                Return -1
            ElseIf Not other.Key.Contains("conference") AndAlso Key.Contains("sep") Then
                Return 1
            ElseIf other.Key.Contains("conference") AndAlso Key.Contains("conference") Then
                Return (Name.CompareTo(other.Name))
            ElseIf other.Key.Contains("conference") AndAlso Not Key.Contains("conference") Then
                Return -1
            ElseIf Not other.Key.Contains("conference") AndAlso Key.Contains("conference") Then
                Return 1
            Else
                Return (Name.CompareTo(other.Name))
            End If
        End Function
    End Class
End Class
