' Label whose image is drawn faded until the mouse is over it (NeedOpacity); while hovered the back colour is
' OpacityColor and afterwards OrgBackColor (a transparent setting leaves BackColor as it is).
Public Class LabelEx
    Inherits Label

    Private _hover As Boolean

    Public Property NeedOpacity As Boolean
    Public Property OpacityColor As Color = Color.Transparent
    Public Property OrgBackColor As Color = Color.Transparent

    Public Sub New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.SupportsTransparentBackColor, True)
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        _hover = True
        If NeedOpacity Then
            If OpacityColor <> Color.Transparent Then BackColor = OpacityColor
            Invalidate()
        End If
        MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        _hover = False
        If NeedOpacity Then
            If OrgBackColor <> Color.Transparent Then BackColor = OrgBackColor
            Invalidate()
        End If
        MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        If Not NeedOpacity OrElse _hover OrElse Image Is Nothing Then
            MyBase.OnPaint(e)
            Exit Sub
        End If
        ' The image is drawn at 60% opacity while the mouse is away; the text is drawn as usual.
        Dim img As Image = Image
        Try
            Dim r As Rectangle = ClientRectangle
            Dim x As Integer = r.X + (r.Width - img.Width) \ 2
            Dim y As Integer = r.Y + (r.Height - img.Height) \ 2
            Using attr As New Imaging.ImageAttributes()
                Dim cm As New Imaging.ColorMatrix() With {.Matrix33 = 0.6F}
                attr.SetColorMatrix(cm)
                e.Graphics.DrawImage(img, New Rectangle(x, y, img.Width, img.Height), 0, 0, img.Width, img.Height, GraphicsUnit.Pixel, attr)
            End Using
            If Not String.IsNullOrEmpty(Text) Then TextRenderer.DrawText(e.Graphics, Text, Font, r, ForeColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.HorizontalCenter)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

End Class
