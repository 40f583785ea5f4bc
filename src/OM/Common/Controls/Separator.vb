' Separator: a thin control that draws one horizontal line across its middle.
Namespace Global.OM.Common

    Public Class Separator
        Inherits Control

        Private _lineColor As Color = Color.LightGray

        Public Sub New()
            ' ResizeRedraw repaints the whole control after a resize, so the line moves to the new
            ' middle; double buffering avoids flicker while it is redrawn.
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        End Sub

        Public Property LineColor As Color
            Get
                Return _lineColor
            End Get
            Set(value As Color)
                _lineColor = value
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Using p As New Pen(_lineColor)
                ' Integer division: a height of 5 draws the line at y = 2, and a height of 1 at y
                ' = 0.
                Dim y As Integer = Height \ 2
                e.Graphics.DrawLine(p, 0, y, Width, y)
            End Using
        End Sub

    End Class

End Namespace
