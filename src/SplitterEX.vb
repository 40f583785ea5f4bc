' Splitter filled with MainColor and edged with a one-pixel line in BackColor on the side facing its docked neighbour.
Public Class SplitterEX
    Inherits Splitter

    ''' <summary>
    ''' White is the fill until MainColor is set.
    ''' </summary>
    Private _mainColor As Color = Color.White

    Public Property MainColor As Color
        Get
            Return _mainColor
        End Get
        Set(value As Color)
            _mainColor = value
            ' Invalidate makes a change show at once instead of at the next paint.
            Invalidate()
        End Set
    End Property

    Public Sub New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim r As Rectangle = ClientRectangle
        Using b As New SolidBrush(_mainColor)
            e.Graphics.FillRectangle(b, r)
        End Using
        Using p As New Pen(BackColor)
            Select Case Dock
                ' Rectangle.Bottom and Right are one past the last pixel, hence the -1. For a
                ' height of 5, a Top-docked splitter draws its edge at y = 4. A Right-docked
                ' splitter, whose neighbour is on its left, draws at x = 0. With Fill or None,
                ' only the fill is painted.
                Case DockStyle.Bottom : e.Graphics.DrawLine(p, r.Left, r.Top, r.Right, r.Top)
                Case DockStyle.Top : e.Graphics.DrawLine(p, r.Left, r.Bottom - 1, r.Right, r.Bottom - 1)
                Case DockStyle.Right : e.Graphics.DrawLine(p, r.Left, r.Top, r.Left, r.Bottom)
                Case DockStyle.Left : e.Graphics.DrawLine(p, r.Right - 1, r.Top, r.Right - 1, r.Bottom)
            End Select
        End Using
    End Sub

End Class
