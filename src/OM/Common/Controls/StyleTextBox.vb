' Styled text box: a borderless TextBox in a padded control; an empty box shows its water mark text in a light colour.
Namespace Global.OM.Common

    ''' <summary>
    ''' The water mark is not an overlay: it is written into the TextBox as real text in a light
    ''' colour, and it is recognised later by comparing the box's text with it.
    ''' </summary>
    Public Class StyleTextBox
        Inherits UserControl

        Public WithEvents TBox As New TextBox

        Private _waterMarkText As String = String.Empty
        ''' <summary>
        ''' ChrW(0) means no masking. The wanted mask is kept here rather than only in the TextBox,
        ''' because the box must stay unmasked while the water mark shows.
        ''' </summary>
        Private _passwordChar As Char = ChrW(0)

        Public Sub New()
            TBox.BorderStyle = BorderStyle.None
            TBox.Dock = DockStyle.Fill
            ' The padding of 6 keeps the borderless TextBox clear of the border drawn in OnPaint
            ' and gives it an inner margin.
            Padding = New Padding(6)
            Controls.Add(TBox)
        End Sub

        Public Property WaterMarkText As String
            Get
                Return _waterMarkText
            End Get
            Set(value As String)
                ' This is read before the field changes, because IsShowingWaterMark compares with
                ' the current water mark; afterwards the old water mark text in the box would no
                ' longer be recognised and would stay as ordinary text.
                Dim showing As Boolean = IsShowingWaterMark()
                _waterMarkText = If(value, String.Empty)
                ' A focused box is left alone because the user is editing it.
                If (showing OrElse TBox.Text.Length = 0) AndAlso Not TBox.Focused Then ShowWaterMark()
            End Set
        End Property

        Public Property PasswordChar As Char
            Get
                Return _passwordChar
            End Get
            Set(value As Char)
                _passwordChar = value
                ' While the water mark shows, the mask stays off; ApplyTextColor puts the stored
                ' character in place once real text appears.
                If Not IsShowingWaterMark() Then TBox.PasswordChar = value
            End Set
        End Property

        <System.ComponentModel.Browsable(True)>
        Public Overrides Property Text As String
            Get
                ' While the water mark shows, this returns the water mark text itself, since that
                ' text lives in the TextBox.
                Return TBox.Text
            End Get
            Set(value As String)
                TBox.Text = value
                ApplyTextColor()
            End Set
        End Property

        Public Overrides Property Font As Font
            Get
                Return MyBase.Font
            End Get
            Set(value As Font)
                MyBase.Font = value
                TBox.Font = value
            End Set
        End Property

        ''' <summary>Takes the colours of the current theme.</summary>
        Public Sub SetThemeColor()
            BackColor = Template.SEARCH_BOX_COLOR
            TBox.BackColor = Template.SEARCH_BOX_COLOR
            ApplyTextColor()
            Invalidate()
        End Sub

        Private Function IsShowingWaterMark() As Boolean
            ' An empty water mark never counts as showing, so with no water mark set an empty box
            ' keeps its normal colour and mask.
            Return _waterMarkText.Length > 0 AndAlso TBox.Text = _waterMarkText
        End Function

        Private Sub ShowWaterMark()
            If _waterMarkText.Length = 0 Then Return
            TBox.Text = _waterMarkText
            ApplyTextColor()
        End Sub

        Private Sub ApplyTextColor()
            If IsShowingWaterMark() Then
                ' The water mark text is shown unmasked, even for a password box.
                TBox.PasswordChar = ChrW(0)
                TBox.ForeColor = Template.LIGHT_COLOR
            Else
                TBox.PasswordChar = _passwordChar
                TBox.ForeColor = Template.STYLE_CONTROL_FORE_COLOR
            End If
        End Sub

        Private Sub TBox_GotFocus(sender As Object, e As EventArgs) Handles TBox.GotFocus
            If IsShowingWaterMark() Then
                ' The box is emptied on focus so the user types into a clean box; the normal
                ' colour and mask return.
                TBox.Text = String.Empty
                ApplyTextColor()
            End If
        End Sub

        Private Sub TBox_LostFocus(sender As Object, e As EventArgs) Handles TBox.LostFocus
            ' Only an empty box gets the water mark back, and ShowWaterMark does nothing when no
            ' water mark is set.
            If TBox.Text.Length = 0 Then ShowWaterMark()
        End Sub

        Private Sub TBox_TextChanged(sender As Object, e As EventArgs) Handles TBox.TextChanged
            ' When TBox.Text is replaced while the box still has the light colour, this restores
            ' the normal colour and mask. The colour check avoids calling ApplyTextColor again on
            ' every keystroke.
            If Not IsShowingWaterMark() AndAlso TBox.ForeColor <> Template.STYLE_CONTROL_FORE_COLOR Then ApplyTextColor()
        End Sub

        Protected Overrides Sub OnGotFocus(e As EventArgs)
            MyBase.OnGotFocus(e)
            TBox.Focus()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Using p As New Pen(Template.CONTROL_SEP_COLOR)
                ' The border is one pixel inside Width and Height so its right and bottom edges
                ' stay visible.
                e.Graphics.DrawRectangle(p, 0, 0, Width - 1, Height - 1)
            End Using
        End Sub

    End Class

End Namespace
