' Drives a drop-down suggestion grid for chat command arguments typed into a text box. The host
' passes each KeyDown to TextBoxKeyDown. That method opens the grid on Space or @, collects the
' characters typed since then in _typed, and calls SelectList to show only the rows whose first
' cell starts with that prefix. Choosing a row goes through SelectItem, which splits the text with
' ConvertToArray and writes the value into the argument token at _currentPosition + 1, or after an
' @. SetHeight and SetLocation size the grid to its visible rows and keep it just above the text
' box's parent. Most methods catch errors and log them through Func.LogData.
Imports OM.Common
Imports System.Text.RegularExpressions

Public Class ChatCommandListBoxArgType : Implements IChatCommandArgType
    ''' <summary>
    ''' Holds the suggestions, with the candidate text in column 0 of each row. The constructor may
    ''' supply it, or ShowListBoxAutoComplete builds it on first use. Its Tag is "1" after a filter
    ''' matched nothing, which lets typing keep filtering while the grid is hidden.
    ''' </summary>
    Public dgvAutoComplete As DataGridView
    Private _tBox As TextBox
    ''' <summary>
    ''' Holds the prefix typed since the grid opened. It is cleared after every selection and
    ''' rebuilt from the text on Backspace.
    ''' </summary>
    Private _typed As String = String.Empty
    ''' <summary>
    ''' Set to a double quote when the inserted value had to be quoted because it contains a space.
    ''' </summary>
    Private _currentCharacter As String = String.Empty
    ''' <summary>
    ''' Holds the key that opened the grid (" " or "@"), or on Backspace the last character of
    ''' _typed. ShowListBoxAutoComplete and ChangeLocation branch on it.
    ''' </summary>
    Private _lastCharacter As String
    ''' <summary>
    ''' Token index of the command word; the word being completed is always token _currentPosition +
    ''' 1.
    ''' </summary>
    Private _currentPosition As Int16
    ''' <summary>
    ''' Holds the value last written by SelectItem, quotes and any trailing space included.
    ''' Backspace compares the retyped word against it.
    ''' </summary>
    Private _selectedText As String
    Private _displayColor As Boolean
    ''' <summary>
    ''' When True, SetHeight leaves the grid's height untouched.
    ''' </summary>
    Private _fixedHeight As Boolean

    Private Const MaxHeight As Int16 = 200

    ''' <summary>
    ''' Only stores the collaborators; nothing is shown until a trigger key arrives.
    ''' </summary>
    Public Sub New(ByVal tBox As TextBox, ByVal userListBox As DataGridView, ByVal curPosition As Int16, ByVal displayColor As Boolean, ByVal fixedHeight As Boolean)
        _tBox = tBox
        dgvAutoComplete = userListBox
        _currentPosition = curPosition
        _displayColor = displayColor
        _fixedHeight = fixedHeight
    End Sub

    ''' <summary>
    ''' Opens the grid with every row visible and the first row current. It is called when Space or
    ''' @ is pressed while the grid is hidden.
    ''' </summary>
    Private Sub ShowListBoxAutoComplete()
        Try

            ' A grid is built only when none was passed in, so the DoubleClick handler is attached
            ' only to a grid created here.
            If dgvAutoComplete Is Nothing Then
                dgvAutoComplete = New DataGridView
                dgvAutoComplete.AllowUserToAddRows = False
                dgvAutoComplete.AllowUserToDeleteRows = False
                dgvAutoComplete.AllowUserToResizeColumns = False
                dgvAutoComplete.AllowUserToResizeRows = False
                dgvAutoComplete.BackgroundColor = Color.White
                dgvAutoComplete.CellBorderStyle = DataGridViewCellBorderStyle.None
                dgvAutoComplete.ColumnHeadersVisible = False
                dgvAutoComplete.GridColor = Color.White
                dgvAutoComplete.Location = New System.Drawing.Point(0, 0)
                dgvAutoComplete.MultiSelect = False
                dgvAutoComplete.Name = "dgvAutoComplete"
                dgvAutoComplete.RowHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
                dgvAutoComplete.RowHeadersVisible = False
                dgvAutoComplete.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing
                dgvAutoComplete.ScrollBars = ScrollBars.Vertical
                dgvAutoComplete.ShowCellErrors = False
                dgvAutoComplete.ShowCellToolTips = False
                dgvAutoComplete.ShowEditingIcon = False
                dgvAutoComplete.ShowRowErrors = False
                dgvAutoComplete.TabIndex = 15
                AddHandler dgvAutoComplete.DoubleClick, AddressOf ListBoxAutoComplete_DoubleClick
            End If

            ' The size is reset on every opening, so SetHeight always starts from 250x60 before it
            ' shrinks to the visible rows.
            dgvAutoComplete.Size = New System.Drawing.Size(250, 60)
            dgvAutoComplete.BorderStyle = BorderStyle.Fixed3D
            dgvAutoComplete.GridColor = "#D3D3D3".ToColor()

            ' Undoes any filtering left over from the previous session before the height is
            ' computed.
            ResetVisibleRows(True)

            ' Passing "@" makes ChangeLocation keep the caret where it is. Otherwise no caret
            ' change happens.
            If _lastCharacter = "@" Then
                ChangeLocation(_lastCharacter)
            Else
                ChangeLocation()
            End If

            dgvAutoComplete.BringToFront()

            ' Row (0, 0) is made current so that Space, Enter or Tab pick something straight away.
            If dgvAutoComplete.RowCount > 0 Then
                dgvAutoComplete.CurrentCell = dgvAutoComplete(0, 0)
            End If

            dgvAutoComplete.Show()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the caret when startText is non-empty: for an @ trigger it collapses the selection at
    ''' the current caret, otherwise it moves to the end of the text. Then it resizes and
    ''' repositions the grid.
    ''' </summary>
    Private Sub ChangeLocation(Optional ByVal startText As String = "")
        Try
            Dim isAtCmd As Boolean = _lastCharacter.Equals("@")
            If Not String.IsNullOrEmpty(startText) Then
                If isAtCmd Then
                    OM.Common.ChatCommandStringHelper.SetCurPosition(_tBox, _tBox.SelectionStart, 0)
                Else
                    OM.Common.ChatCommandStringHelper.SetCurPosition(_tBox, _tBox.TextLength, 0)
                End If
            End If

            ' SetLocation is called again after SetHeight because, with _fixedHeight, SetHeight
            ' returns before it positions anything.
            SetHeight()
            SetLocation()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub SetLocation()
        Dim curPosition As Point = CurrentCharacterPosition()

        If curPosition.Equals(dgvAutoComplete.Location) = False Then
            dgvAutoComplete.Location = curPosition
        End If
    End Sub

    ''' <summary>
    ''' Takes its position from the text box's parent rather than the caret. For example, a parent
    ''' at (10, 400) and a grid 63 high give (10, 332): the grid's bottom edge sits 5 pixels above
    ''' the parent's top.
    ''' </summary>
    Public Function CurrentCharacterPosition() As Point
        Return New Point(_tBox.Parent.Location.X, _tBox.Parent.Location.Y - dgvAutoComplete.Height - 5)
    End Function

    ''' <summary>
    ''' Compares the trimmed, lower-cased text against these prefixes. "/c" and "/l" also match any
    ''' longer command starting with those letters, such as "/close". Any exception yields False.
    ''' </summary>
    Private Function CheckAutoCompleteCommands() As Boolean
        Dim isCheck As Boolean = False
        Try
            Dim msg As String = String.Empty

            If _tBox.Text IsNot Nothing Then
                msg = Convert.ToString(_tBox.Text).Trim().ToLower()
            End If

            If msg.StartsWith("/c") OrElse msg.StartsWith("/l") OrElse msg.StartsWith("/remind") OrElse msg.StartsWith("/task") Then
                isCheck = True
            End If

        Catch
            'Ignore
        End Try

        Return isCheck
    End Function

    ''' <summary>
    ''' For empty text ConvertToArray returns Nothing, so .Length throws. The error is logged and 0
    ''' is returned, which the Backspace branch treats as a reason to hide the grid.
    ''' </summary>
    Private Function GetWordArrayLength() As Int16
        Try
            Dim msg As String = _tBox.Text.Trim()
            Dim words = ConvertToArray(msg)
            Return words.Length
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the argument token, not the final one. With _currentPosition 0, "/task abc def"
    ''' gives "abc". Fewer than two tokens gives "".
    ''' </summary>
    Private Function GetLastWord() As String
        Try
            Dim msg As String = _tBox.Text.Trim()
            Dim words = ConvertToArray(msg)
            If words.Length > _currentPosition + 1 Then
                Return words(_currentPosition + 1)
            Else
                Return ""
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' True only right after SelectItem inserted a quoted value, or after Backspace found a
    ''' trailing quote.
    ''' </summary>
    Private Function IsDoubleQuote() As Boolean
        Try
            Return _currentCharacter.Equals("""")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Private Function ReplaceDoubleQuote(ByVal msg As String) As String
        Try
            Return Convert.ToString(msg).Replace("""", "")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Removes only the exact lowercase and uppercase forms of the paragraph tags; mixed case or
    ''' tags with attributes stay.
    ''' </summary>
    Private Function ReplaceParagraphTag(ByVal msg As String) As String
        Try
            ReplaceParagraphTag = msg.Replace("<p>", "").Replace("</p>", "").Replace("<P>", "").Replace("</P>", "")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Private Function GetLastCharacter() As String
        Try
            Return GetLastCharacter(_typed)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the final character of text, or "" for null or empty text.
    ''' </summary>
    Private Function GetLastCharacter(ByVal text As String) As String
        Try
            If String.IsNullOrEmpty(text) Then Return ""
            Return text.Substring(text.Length - 1, 1)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Splits a message into tokens and keeps anchor elements and quoted phrases whole. For
    ''' example, '@/task "buy milk" now' gives "@", "/task", '"buy milk"', "now". A message with no
    ''' matches and no leading @ returns Nothing.
    ''' </summary>
    Private Function ConvertToArray(ByVal message As String) As String()
        Try
            If String.IsNullOrEmpty(message) Then Return Nothing 'WARNING: May throw error elsewhere

            Dim words() As String = Nothing
            Dim isAtCmd As Boolean
            ' A leading @ is removed before matching and later put back as a separate first token,
            ' so the token indexes after it shift by one.
            If message.StartsWith("@"c) Then
                message = message.Substring(1)
                isAtCmd = True
            End If
            message = ReplaceParagraphTag(message)

            ' The alternatives are tried in order: a whole <a ...>text</a> element, a
            ' double-quoted run without quote, pipe, caret or < inside, then any run of
            ' non-whitespace.
            Dim rgx As New Regex("(<a[^>]*>([^<]+)</a>)|(""[^""|^<]*"")|([^\s]+)", RegexOptions.IgnoreCase + RegexOptions.Multiline + RegexOptions.Compiled + RegexOptions.IgnorePatternWhitespace)
            Dim mc As MatchCollection = rgx.Matches(message)
            Dim word As String = String.Empty

            If mc.Count > 0 Then
                Dim shift As Int16 = 0

                ReDim words(mc.Count - 1)

                ' The array is enlarged by one so that slot 0 can hold the "@" token.
                If isAtCmd Then
                    shift = 1
                    ReDim words(mc.Count)
                    words(0) = "@"c
                End If

                For i As Int16 = 0 To mc.Count - 1 'This does not consider @Lil cry@
                    words(i + shift) = mc(i).Value
                Next
            Else
                If isAtCmd Then
                    ReDim words(0)
                    words(0) = "@"c
                End If
            End If

            Return words
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' Joins every token except the last with single spaces. Empty text makes ConvertToArray return
    ''' Nothing, so the join throws and the error is logged.
    ''' </summary>
    Private Function GetWordExceptLast() As String
        Try
            Dim message As String = _tBox.Text
            Dim words = ConvertToArray(message)
            Return String.Join(" ", words, 0, words.Length - 1)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Writes the current grid value into the text and places the caret after it. Returns False
    ''' when no row is current or the text is empty.
    ''' </summary>
    Private Function SelectItem() As Boolean
        Try
            If dgvAutoComplete.CurrentRow Is Nothing Then
                Return False
            End If

            Dim msg As String = ReplaceParagraphTag(_tBox.Text)

            If String.IsNullOrEmpty(msg) Then Return False

            Dim words() As String = ConvertToArray(msg)
            Dim str As String = String.Empty
            Dim list As String = dgvAutoComplete.CurrentCell.Value
            Dim isAtCmd As Boolean = IsValidAtCommand()

            ' Values containing a space are quoted so that ConvertToArray's quoted-phrase rule
            ' later keeps them as a single token.
            If list.Contains(" "c) Then
                list = String.Format("""{0}""", list)
                _currentCharacter = """"
            Else
                _currentCharacter = String.Empty
            End If

            ' After a trailing @ a space is appended, so the next word starts a new token.
            If isAtCmd Then
                list += " "
            End If

            _selectedText = list
            _lastCharacter = String.Empty

            Dim curPosition As Int16

            ' Appends when the argument token does not exist yet. For example, with
            ' _currentPosition 0 and "/task " there is one token, and 1 - 2 < 0. It also appends
            ' whenever the text ends with @.
            If words.Length - 2 < _currentPosition OrElse isAtCmd Then 'Last word
                str = msg & list
                curPosition = str.Length
            Else
                'Make sure text after cursor still presents (this is different than the below "Else" condition which still has text after cursor)
                If StringHelper.IsValidAtCommand(ChatCommandStringHelper.GetTextUntilCurPosition(_tBox)) Then
                    'Move text after cursor behind cursor
                    list &= " "
                    'Get current position of last word, since we are inserting this word in a different positon
                    Dim arrayIndexOfCurrentCharacter As Int16 = GetArrayPositionOfCurrectCharacter() - 1
                    'Split the whole message into substrings based on the @ character
                    Dim arr() = msg.Split("@"c)

                    'If last word is not complete, then need to skip characters entered so far
                    'for example, "story@abc def@" where user intended "story@abc def@Janitor" but at this point "J" is not yet typed yet
                    Dim skipCharCount As Int16 = GetSkipCharactersCount()
                    ' The characters typed after the @ are replaced rather than kept. For
                    ' "story@abc def@Ja" with the caret at the end and "Janitor" chosen: index 2,
                    ' skip 2, the segment becomes "Janitor ", and the caret is placed at 13 + 8 +
                    ' 1 = 22.
                    arr(arrayIndexOfCurrentCharacter) = list & arr(arrayIndexOfCurrentCharacter).Substring(skipCharCount)
                    str = String.Join("@"c, arr)

                    'We have position of current character, Position of currect character is length of the string before it
                    curPosition = String.Join("@"c, arr, 0, arrayIndexOfCurrentCharacter).Length + list.Length + 1 'One more add for @ symbol
                Else
                    ' Overwrites the argument token in place. Any quoting or spacing of the other
                    ' tokens is normalised to single spaces by the join.
                    words(_currentPosition + 1) = list
                    ' A leading "@" token is rejoined without a space, so "@" and the next word
                    ' stay adjacent.
                    If words(0).Equals("@"c) Then
                        str = words(0) + String.Join(" ", words, 1, words.Length - 1)
                    Else
                        str = String.Join(" ", words, 0, words.Length)
                    End If
                    curPosition = str.Length
                End If
            End If

            ' Setting Text resets the caret, so it is restored afterwards to the position computed
            ' above.
            _tBox.Text = str
            ChatCommandStringHelper.SetCurPosition(_tBox, curPosition, 0)
        Catch ex As Exception
            Func.LogData(ex)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Counts the characters between the caret and the nearest @ before it, or the start of the
    ''' text. For "ab@Ja" with the caret at the end this gives 2.
    ''' </summary>
    Private Function GetSkipCharactersCount() As Int16
        Dim msg As String = _tBox.Text
        Dim position As Int16
        Dim index As Integer

        For index = _tBox.SelectionStart - 1 To 0 Step -1
            If msg(index) = "@" Then
                Exit For
            End If
            position += 1
        Next

        Return position
    End Function

    ''' <summary>
    ''' Returns the number of @-separated segments before the caret, which is the count of @ plus
    ''' one. SelectItem subtracts one to get the segment index.
    ''' </summary>
    Private Function GetArrayPositionOfCurrectCharacter() As Int16
        Return ChatCommandStringHelper.GetTextUntilCurPosition(_tBox).Split("@").Length
    End Function

    ''' <summary>
    ''' Returns what was typed after the last @ before the caret; with no @ it returns the whole
    ''' text before the caret.
    ''' </summary>
    Private Function GetTextAfterAtCmd() As String
        Dim words() As String = ChatCommandStringHelper.GetTextUntilCurPosition(_tBox).Split("@")
        Return words(words.Length - 1)
    End Function

    ''' <summary>
    ''' True when the trimmed text ends with @, meaning a value is being inserted right after the @.
    ''' </summary>
    Private Function IsValidAtCommand() As Boolean
        If _tBox.Text.Trim.Equals("") Then
            Return False
        End If
        Return _tBox.Text.Trim.EndsWith("@")
    End Function

    ''' <summary>
    ''' Filtering is case-insensitive and ignores double quotes in _typed. The first matching row
    ''' becomes current. With no match the grid is hidden and Tag is set to "1".
    ''' </summary>
    Private Sub SelectList()
        Try
            Dim hasSelected As Boolean
            Dim text As String

            ResetVisibleRows(False)
            text = ReplaceDoubleQuote(_typed).ToString.ToLower
            For i As int32 = 0 To dgvAutoComplete.Rows.Count - 1
                If dgvAutoComplete(0, i).Value.ToString.ToLower.StartsWith(text) Then
                    dgvAutoComplete.Rows(i).Visible = True
                    If Not hasSelected Then
                        dgvAutoComplete.CurrentCell = dgvAutoComplete(0, i)
                        hasSelected = True
                    End If
                End If
            Next
            If hasSelected Then
                dgvAutoComplete.Tag = String.Empty
            Else
                dgvAutoComplete.Tag = "1"
            End If
            dgvAutoComplete.Visible = hasSelected
            SetHeight()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows (True) or hides (False) every row. SelectList hides them all first and then reveals
    ''' only the matches.
    ''' </summary>
    Private Sub ResetVisibleRows(ByVal val As Boolean)
        Try
            For i As int32 = 0 To dgvAutoComplete.Rows.Count - 1
                dgvAutoComplete.Rows(i).Visible = val
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Function GetVisibleRowsCount() As Int16
        Dim counter As Int16
        Try
            For i As int32 = 0 To dgvAutoComplete.Rows.Count - 1
                If dgvAutoComplete.Rows(i).Visible Then
                    counter += 1
                End If
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return counter
    End Function

    ''' <summary>
    ''' Fits the height to at most 5 visible rows. Two rows get a fixed 70 pixels with no scrollbar.
    ''' Otherwise the height is row height times count, less 25 when the count is above 2. For
    ''' example, with rows 22 high, 4 visible give 88 - 25 = 63, and 8 visible are capped at 5,
    ''' giving 110 - 25 = 85.
    ''' </summary>
    Public Sub SetHeight()
        Try
            If _fixedHeight Then Return

            Dim counter As Int16 = GetVisibleRowsCount()

            If counter > 5 Then
                counter = 5
            End If

            dgvAutoComplete.ScrollBars = ScrollBars.Vertical

            If counter = 2 Then
                dgvAutoComplete.Height = 70
                dgvAutoComplete.ScrollBars = ScrollBars.None
            ElseIf dgvAutoComplete.Rows.Count > 0 Then
                dgvAutoComplete.Height = dgvAutoComplete.Rows(0).Height * counter
            End If

            If counter > 2 Then
                dgvAutoComplete.Height -= 25
            End If

            ' Repositioning is needed because the grid's top is computed from its new height.
            SetLocation()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only when the grid has exactly one row in total, regardless of how many are visible.
    ''' </summary>
    Private Sub ListBoxAutoComplete_DoubleClick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If dgvAutoComplete.Rows.Count = 1 Then
                SelectItem()
                dgvAutoComplete.Hide()
                _typed = String.Empty
                _tBox.Focus()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when the grid acted on the key (selection, navigation, Control, or closing the
    ''' grid), True otherwise.
    ''' </summary>
    Public Function TextBoxKeyDown(ByVal e As KeyEventArgs) As Boolean Implements IChatCommandArgType.TextBoxKeyDown
        Try
            Dim forStr As String
            Dim keyCode As Int16
            Dim keyAt As Boolean
            Dim list As String()
            ' Shift+2 and Ctrl+Alt+Q are compared with KeyData, which includes the modifiers, and
            ' are handled as typing @.
            list = {Keys.Shift + Keys.D2, Keys.Control + Keys.Alt + Keys.Q}
            Dim retVal As Boolean
            keyCode = e.KeyCode
            retVal = True
            If list.Contains(e.KeyData) Then
                keyAt = True
            End If

            ' Space opens a hidden grid, or commits the current row of a visible one.
            If keyCode = Keys.Space Then
                If dgvAutoComplete.Visible = False Then 'ListBoxKnockout
                    _lastCharacter = " "
                    ShowListBoxAutoComplete()
                Else
                    SelectItem()
                    _typed = String.Empty
                    dgvAutoComplete.Hide()
                    retVal = False
                End If
            ElseIf keyAt Then
                If dgvAutoComplete.Visible = False Then
                    _lastCharacter = "@"
                    ShowListBoxAutoComplete()
                Else
                    SelectItem()
                    _typed = String.Empty
                    dgvAutoComplete.Hide()
                    retVal = False
                End If
            ElseIf keyCode = Keys.Back Then
                ' KeyDown runs before the character is deleted, so _typed is rebuilt from the
                ' current text and its last character dropped to match the text after the
                ' deletion.
                If _typed.Length > 0 Then
                    _lastCharacter = GetLastCharacter()
                    _typed = GetLastWord()
                    If StringHelper.IsValidAtCommand(ChatCommandStringHelper.GetTextUntilCurPosition(_tBox)) = True Then
                        _typed = GetTextAfterAtCmd()
                    End If
                    _typed = _typed.Substring(0, _typed.Length - 1)
                    SelectList()
                    If dgvAutoComplete.Visible = False Then
                        ChangeLocation(_typed)
                        dgvAutoComplete.Show()
                    End If
                Else
                    ' With nothing typed, the grid is reopened for the argument token, provided
                    ' the text has more than one token.
                    If GetWordArrayLength() > 1 Then 'top one for old command
                        ' The previous key was the trigger space, so this Backspace removes it.
                        ' The grid is hidden and repositioned for the word before it.
                        If Not String.IsNullOrEmpty(_lastCharacter) AndAlso AscW(_lastCharacter) = 32 Then 'Space
                            _lastCharacter = String.Empty
                            dgvAutoComplete.Hide()
                            ChangeLocation(GetLastWord())
                            If GetLastCharacter.Equals("""") Then
                                _currentCharacter = """"
                            End If
                            retVal = True
                        End If

                        _typed = GetLastWord()

                        If _selectedText Is Nothing Then
                            _selectedText = String.Empty
                        End If

                        ' If the word equals the last inserted value, or is not a prefix of it,
                        ' the grid is repositioned around that value before filtering.
                        If _typed.Equals(_selectedText) OrElse (_typed.Length > 0 AndAlso _selectedText.StartsWith(_typed) = False) Then
                            ChangeLocation(_selectedText)
                        ElseIf _typed.Contains(" "c) Then
                            _typed = GetLastWord()
                        End If

                        SelectList()

                        If dgvAutoComplete.Visible = False Then
                            dgvAutoComplete.Show()
                        End If
                    Else
                        dgvAutoComplete.Hide()
                    End If
                    retVal = True
                End If
            ElseIf e.KeyCode = Keys.Up Then
                ' Moves only to the adjacent row, and only if it is visible, so the selection
                ' stays inside the filtered set.
                If dgvAutoComplete.Visible AndAlso dgvAutoComplete.CurrentRow IsNot Nothing Then
                    If dgvAutoComplete.CurrentRow.Index > 0 AndAlso dgvAutoComplete.Rows(dgvAutoComplete.CurrentRow.Index - 1).Visible Then
                        dgvAutoComplete.CurrentCell = dgvAutoComplete(0, dgvAutoComplete.CurrentRow.Index - 1)
                    End If
                    retVal = False
                End If
            ElseIf e.KeyCode = Keys.Down Then
                If dgvAutoComplete.Visible AndAlso dgvAutoComplete.CurrentRow IsNot Nothing Then
                    If dgvAutoComplete.CurrentRow.Index < dgvAutoComplete.Rows.Count - 1 AndAlso dgvAutoComplete.Rows(dgvAutoComplete.CurrentRow.Index + 1).Visible Then
                        dgvAutoComplete.CurrentCell = dgvAutoComplete(0, dgvAutoComplete.CurrentRow.Index + 1)
                    End If
                    retVal = False
                End If
            ElseIf e.KeyCode = Keys.ControlKey Then
                ' Swallowing the Control key keeps Ctrl+Space from reaching the Space handling
                ' above.
                retVal = False
            ElseIf e.KeyCode = Keys.Space Then
                'Preent ctrl+spacebar to be perform listbox shake action.
            ElseIf (keyCode < Keys.D0 OrElse _
                    (keyCode >= Keys.D0 + 10 AndAlso keyCode <= Keys.D0 + 16) OrElse _
                    (keyCode >= Keys.D0 + 43 AndAlso keyCode < Keys.NumPad0) OrElse _
                    keyCode > Keys.NumPad9) Then

                ' Reached for keys that are not letters, top-row digits or keypad digits, such as
                ' Enter, Tab, arrows, punctuation and function keys. Enter or Tab commits the
                ' current row first, and any of these keys closes the grid.
                If dgvAutoComplete.Visible Then
                    If keyCode = 13 OrElse (keyCode = 9) OrElse keyCode = 32 Then 'newline or Tab or space
                        SelectItem()
                        _typed = String.Empty
                    End If
                    dgvAutoComplete.Hide()
                    retVal = False
                End If
            Else
                ' Letters and digits extend the filter while the grid is open, or while it is
                ' hidden only because the last filter matched nothing (Tag "1").
                If dgvAutoComplete.Visible OrElse dgvAutoComplete.Tag = "1" Then
                    ' Keypad codes are mapped to top-row digits; for example NumPad3 (99) gives 99
                    ' - 96 + 48 = 51, which is "3". Letters arrive as uppercase, which
                    ' SelectList's lower-casing absorbs.
                    forStr = If(keyCode >= Keys.NumPad0 AndAlso keyCode <= Keys.NumPad9, ChrW(keyCode - Keys.NumPad0 + Keys.D0), ChrW(keyCode))
                    _typed += forStr
                    If StringHelper.IsValidAtCommand(ChatCommandStringHelper.GetTextUntilCurPosition(_tBox)) = True Then
                        _typed = GetTextAfterAtCmd() & forStr
                    End If

                    SelectList()
                Else
                    _typed = String.Empty
                End If
            End If
            Return retVal
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

End Class
