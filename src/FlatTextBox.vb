' Flat single-border text box: a borderless inner TextBox (TBox) inside a padded panel whose BackColor is the
' border, with a grey watermark kept in TBox.Text while empty and unfocused, and an optional clear icon.
Public Class FlatTextBox
    Inherits UserControl

    Public WithEvents TBox As TextBox
    Private WithEvents _lblClose As Label
    Private _waterMarkText As String = String.Empty
    ''' <summary>
    ''' ChrW(0) means no masking; the chosen mask is kept here because TBox.PasswordChar is cleared
    ''' while the watermark shows.
    ''' </summary>
    Private _passwordChar As Char = ChrW(0)
    Private _textColor As Color = Color.Black
    ''' <summary>
    ''' True while TBox.Text holds the watermark instead of user text; TBox's Text, ForeColor and
    ''' PasswordChar then belong to the watermark.
    ''' </summary>
    Private _showingWaterMark As Boolean

    Public Sub New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw, True)
        TBox = New TextBox With {.BorderStyle = BorderStyle.None, .Name = "TBox"}
        _lblClose = New Label With {.Width = 16, .Text = "×", .TextAlign = ContentAlignment.MiddleCenter,
                                    .Cursor = Cursors.Hand, .Visible = False, .BackColor = Color.Transparent, .ForeColor = Color.Gray}
        Controls.Add(TBox)
        Controls.Add(_lblClose)
        Padding = New Padding(1)
        Size = New Size(150, 24)
    End Sub

    Public Property WaterMarkText As String
        Get
            Return _waterMarkText
        End Get
        Set(value As String)
            If value Is Nothing Then value = String.Empty
            Dim wasShowing As Boolean = _showingWaterMark
            _waterMarkText = value
            ' An already showing watermark is redrawn with the new text, and an empty unfocused
            ' box starts showing it.
            If wasShowing OrElse (TBox.Text.Length = 0 AndAlso Not TBox.Focused) Then ShowWaterMark()
        End Set
    End Property

    Public Property FlatPasswordChar As Char
        Get
            Return _passwordChar
        End Get
        Set(value As Char)
            _passwordChar = value
            ' While the watermark shows, the mask is only stored; the code that hides the
            ' watermark applies it.
            If Not _showingWaterMark Then TBox.PasswordChar = value
        End Set
    End Property

    Public Property [ReadOnly] As Boolean
        Get
            Return TBox.ReadOnly
        End Get
        Set(value As Boolean)
            TBox.ReadOnly = value
        End Set
    End Property

    Public Property ShowCloseIcon As Boolean

    Public Overrides Property ForeColor As Color
        Get
            Return _textColor
        End Get
        Set(value As Color)
            _textColor = value
            ' While the watermark shows, the colour is only stored and TBox stays grey until real
            ' text returns.
            If Not _showingWaterMark Then TBox.ForeColor = value
        End Set
    End Property

    Public Overrides Property Font As Font
        Get
            Return MyBase.Font
        End Get
        Set(value As Font)
            MyBase.Font = value
            ' TBox gets the font as well, since its height drives the vertical centring in
            ' OnLayout.
            TBox.Font = value
        End Set
    End Property

    ''' <summary>
    ''' Focus goes to the inner TBox, whose GotFocus hides the watermark.
    ''' </summary>
    Public Shadows Function Focus() As Boolean
        Return TBox.Focus()
    End Function

    Private Sub ShowWaterMark()
        ' An empty watermark text means none: if one was showing, the box goes back to empty with
        ' the real colour and mask; otherwise nothing changes.
        If String.IsNullOrEmpty(_waterMarkText) Then
            If _showingWaterMark Then
                _showingWaterMark = False
                TBox.Text = String.Empty
                TBox.ForeColor = _textColor
                TBox.PasswordChar = _passwordChar
            End If
            Exit Sub
        End If
        _showingWaterMark = True
        ' The mask is removed so the watermark reads as plain text; Text is set last, so the
        ' TextChanged it raises sees the flag already set and keeps the watermark state.
        TBox.PasswordChar = ChrW(0)
        TBox.ForeColor = Color.Gray
        TBox.Text = _waterMarkText
    End Sub

    Private Sub HideWaterMark()
        If Not _showingWaterMark Then Exit Sub
        _showingWaterMark = False
        ' Text is cleared only when it still equals the watermark, so text set by code in the
        ' meantime is kept.
        If TBox.Text.Equals(_waterMarkText) Then TBox.Text = String.Empty
        TBox.ForeColor = _textColor
        TBox.PasswordChar = _passwordChar
    End Sub

    Private Sub TBox_GotFocus(sender As Object, e As EventArgs) Handles TBox.GotFocus
        HideWaterMark()
    End Sub

    Private Sub TBox_LostFocus(sender As Object, e As EventArgs) Handles TBox.LostFocus
        ' Leaving the box shows the watermark only when it is empty; typed text stays.
        If TBox.Text.Length = 0 Then ShowWaterMark()
    End Sub

    Private Sub TBox_TextChanged(sender As Object, e As EventArgs) Handles TBox.TextChanged
        ' Text set from code while the watermark shows replaces it.
        If _showingWaterMark AndAlso Not TBox.Text.Equals(_waterMarkText) Then
            _showingWaterMark = False
            TBox.ForeColor = _textColor
            TBox.PasswordChar = _passwordChar
        End If
        ' The clear icon shows only with ShowCloseIcon on and real text present; a layout pass
        ' runs only when its visibility flips, so TBox is narrowed or widened to match.
        Dim showClose As Boolean = ShowCloseIcon AndAlso Not _showingWaterMark AndAlso TBox.Text.Length > 0
        If _lblClose.Visible <> showClose Then
            _lblClose.Visible = showClose
            PerformLayout()
        End If
        ' Forwarded as this control's TextChanged for every change, including showing or hiding
        ' the watermark, so subscribers may read the watermark in TBox.Text.
        OnTextChanged(e)
    End Sub

    Private Sub TBox_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TBox.KeyPress
        OnKeyPress(e)
    End Sub

    Private Sub _lblClose_Click(sender As Object, e As EventArgs) Handles _lblClose.Click
        ' Clearing raises TextChanged, which hides the icon; the box keeps focus, so no watermark
        ' appears.
        TBox.Text = String.Empty
        TBox.Focus()
    End Sub

    Protected Overrides Sub OnLayout(e As LayoutEventArgs)
        MyBase.OnLayout(e)
        ' A single-line TBox keeps its font height, so it is centred vertically inside the padding.
        If TBox.Multiline Then
            TBox.Dock = DockStyle.Fill
            Exit Sub
        End If
        Dim inner As Rectangle = DisplayRectangle
        Dim closeWidth As Integer = If(_lblClose.Visible, _lblClose.Width, 0)
        TBox.Dock = DockStyle.None
        ' Example: a 150 by 24 control with Padding 1 has a DisplayRectangle of (1, 1, 148, 22); a
        ' TBox 16 high with the icon visible gets bounds (3, 4, 128, 16).
        TBox.SetBounds(inner.X + 2, inner.Y + Math.Max(0, (inner.Height - TBox.Height) \ 2), Math.Max(0, inner.Width - 4 - closeWidth), TBox.Height)
        ' The clear icon fills the right end of the inner area at full height.
        _lblClose.SetBounds(inner.Right - _lblClose.Width, inner.Y, _lblClose.Width, inner.Height)
    End Sub

    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        ' BackColor shows as the border around the padded input area, which takes TBox's colour.
        MyBase.OnPaintBackground(e)
        Using b As New SolidBrush(TBox.BackColor)
            ' With Padding 1 the fill stops one pixel short of each edge, so only that ring keeps
            ' BackColor, and the gap around TBox takes TBox's colour.
            e.Graphics.FillRectangle(b, DisplayRectangle)
        End Using
    End Sub

End Class
