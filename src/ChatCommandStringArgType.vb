' Text argument of a chat command being typed in the send box: shows the argument's name in the hint box
' above the caret while it is typed; the keys go on to the send box.
Public Class ChatCommandStringArgType : Implements IChatCommandArgType
    Private ReadOnly _tBox As TextBox
    Private ReadOnly _tooltip As TextBox
    Private ReadOnly _argName As String

    Public Sub New(ByVal tBox As TextBox, ByVal tooltip As TextBox, ByVal argName As String, ByVal curPosition As Int16)
        _tBox = tBox
        _tooltip = tooltip
        _argName = argName
    End Sub

    ' Always True: the key is not consumed here.
    Public Function TextBoxKeyDown(ByVal e As KeyEventArgs) As Boolean Implements IChatCommandArgType.TextBoxKeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Enter, Keys.Escape
                    If _tooltip.Visible Then _tooltip.Hide()
                Case Else
                    ShowTooltip()
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return True
    End Function

    Private Sub ShowTooltip()
        _tooltip.Text = _argName
        Dim size As Size = TextRenderer.MeasureText(_argName, _tooltip.Font)
        _tooltip.Size = New Size(size.Width + 10, size.Height + 6)
        Dim caret As Point = _tBox.GetPositionFromCharIndex(Math.Max(0, _tBox.SelectionStart - 1))
        Dim x As Integer = Math.Max(0, Math.Min(_tBox.Left + caret.X, _tooltip.Parent.ClientSize.Width - _tooltip.Width))
        Dim y As Integer = Math.Max(0, _tBox.Top + caret.Y - _tooltip.Height - 2)
        _tooltip.Location = New Point(x, y)
        If Not _tooltip.Visible Then _tooltip.Show()
        _tooltip.BringToFront()
    End Sub

End Class
