' Double-buffered SplitContainer whose splitter bar is painted flat in BackColor, never with a focus rectangle.
Public Class SplitContainerEx
    Inherits SplitContainer

    Public Sub New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Using b As New SolidBrush(BackColor)
            e.Graphics.FillRectangle(b, SplitterRectangle)
        End Using
    End Sub

End Class
