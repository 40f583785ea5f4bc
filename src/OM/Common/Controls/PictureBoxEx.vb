' PictureBox that paints double buffered (used for the video preview).
Namespace Global.OM.Common

    Public Class PictureBoxEx
        Inherits PictureBox

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)
        End Sub

    End Class

End Namespace
