' Text box with a multi-step undo: every text change is remembered until ClearUndo.
Namespace Global.OM
    Public Class UndoTextBox
        Inherits TextBox

        ''' <summary>
        ''' Each entry is the text before a change paired with a caret position, kept newest first.
        ''' </summary>
        Private ReadOnly _history As New Stack(Of KeyValuePair(Of String, Integer))
        Private _last As String = String.Empty
        Private _undoing As Boolean

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            ' While Undo assigns Text nothing is pushed, and a TextChanged that leaves the text
            ' equal to _last adds no entry.
            If Not _undoing AndAlso Text <> _last Then
                ' The caret after the change is clamped to the old text's length; for example,
                ' typing "c" at the end of "ab" pushes ("ab", 2), since Min(3, 2) = 2.
                _history.Push(New KeyValuePair(Of String, Integer)(_last, Math.Min(SelectionStart, _last.Length)))
            End If
            _last = Text
            MyBase.OnTextChanged(e)
        End Sub

        ''' <summary>Goes back to the text before the last change.</summary>
        Public Shadows Sub Undo()
            If _history.Count = 0 Then Return
            Dim prev = _history.Pop()
            _undoing = True
            Try
                Text = prev.Key
                SelectionStart = Math.Min(prev.Value, TextLength)
            Finally
                ' The flag is cleared in Finally, so a failing assignment cannot leave history
                ' recording switched off.
                _undoing = False
            End Try
        End Sub

        Public Shadows ReadOnly Property CanUndo As Boolean
            Get
                Return _history.Count > 0
            End Get
        End Property

        Public Shadows Sub ClearUndo()
            _history.Clear()
            ' _last is reset so the next change records the current text as its before-state, not
            ' the text from before the clear.
            _last = Text
            MyBase.ClearUndo()
        End Sub
    End Class
End Namespace

