' Splitter painted flat in its BackColor, without the sunken border of the standard splitter.
Public Class SplitterBorderlessEx
    Inherits Splitter

    Public Sub New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        BorderStyle = BorderStyle.None
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Using b As New SolidBrush(BackColor)
            e.Graphics.FillRectangle(b, ClientRectangle)
        End Using
    End Sub

End Class
