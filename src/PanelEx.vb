' Double-buffered panel that repaints fully on resize (no flicker behind docked children).
Public Class PanelEx
    Inherits Panel

    Public Sub New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
    End Sub

End Class
