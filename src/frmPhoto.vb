' Photo crop dialog: the picked image (picSelectPhoto inside pnlPhoto) gets a square frame that the user drags;
' OK raises SetImage with the framed part as a bitmap.
Public Class frmPhoto
    Inherits Form

    ''' <summary>
    ''' Raised only from _btnOk_Click, and only when an image is shown and the frame is not empty.
    ''' Each raise passes a new Bitmap built there.
    ''' </summary>
    Public Event SetImage(bmap As Bitmap)

    Friend WithEvents pnlPhoto As Panel
    ''' <summary>
    ''' The frame is placed only in VisibleChanged from this control's Image and size, so the Image
    ''' must be set before the form becomes visible.
    ''' </summary>
    Friend WithEvents picSelectPhoto As PictureBox
    Private WithEvents _btnOk As Button
    Private WithEvents _btnCancel As Button
    ''' <summary>
    ''' The crop square in picSelectPhoto client coordinates. When it is Rectangle.Empty (no image),
    ''' painting and cropping are both skipped.
    ''' </summary>
    Private _frame As Rectangle
    ''' <summary>
    ''' The cursor position relative to the frame's top-left corner at MouseDown, so the frame keeps
    ''' its grip point instead of jumping to the cursor.
    ''' </summary>
    Private _dragOffset As Point
    Private _dragging As Boolean

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        Text = ChangeLanguageForText("Select Photo")
        ClientSize = New Size(460, 510)
        pnlPhoto = New Panel With {.Location = New Point(10, 10), .Size = New Size(440, 440), .BackColor = Color.FromArgb(64, 64, 64)}
        ' Zoom keeps the aspect ratio and centres the image. ImageBounds repeats that layout to
        ' map between displayed and real pixels.
        picSelectPhoto = New PictureBox With {.SizeMode = PictureBoxSizeMode.Zoom, .Cursor = Cursors.SizeAll}
        pnlPhoto.Controls.Add(picSelectPhoto)
        _btnOk = New Button With {.Text = ChangeLanguageForText("OK"), .Location = New Point(284, 466), .Size = New Size(80, 30), .FlatStyle = FlatStyle.Flat}
        _btnCancel = New Button With {.Text = ChangeLanguageForText("Cancel"), .Location = New Point(370, 466), .Size = New Size(80, 30), .FlatStyle = FlatStyle.Flat}
        Controls.AddRange(New Control() {pnlPhoto, _btnOk, _btnCancel})
        AcceptButton = _btnOk
        CancelButton = _btnCancel
    End Sub

    ' Scales img to fit size (keeping its proportions when preserveAspectRatio), turned upright by the EXIF
    ' orientation of fileName; a smaller image is enlarged only when allowEnlarge.
    Public Function ResizeImage(fileName As String, img As Image, size As Size, preserveAspectRatio As Boolean, allowEnlarge As Boolean) As Image
        Try
            If img Is Nothing Then Return Nothing
            ' Works on a clone so that rotating never changes the caller's img. The clone is
            ' disposed once drawn.
            Dim src As Image = CType(img.Clone(), Image)
            Try
                If src.PropertyIdList.Contains(&H112) Then
                    ' Values other than 3, 6 and 8, including the mirrored orientations, leave the
                    ' image unrotated.
                    Select Case BitConverter.ToUInt16(src.GetPropertyItem(&H112).Value, 0)
                        Case 3 : src.RotateFlip(RotateFlipType.Rotate180FlipNone)
                        Case 6 : src.RotateFlip(RotateFlipType.Rotate90FlipNone)
                        Case 8 : src.RotateFlip(RotateFlipType.Rotate270FlipNone)
                    End Select
                End If
            Catch ex As Exception
                ' A failed orientation read is only logged. Scaling goes on with the unrotated
                ' clone.
                OM.Common.Func.LogData("ResizeImage orientation " & fileName, ex)
            End Try
            Dim w As Integer = size.Width
            Dim h As Integer = size.Height
            If preserveAspectRatio Then
                ' Example: a 1000x500 source into 200x200 gives scale Min(0.2, 0.4) = 0.2, so the
                ' output is 200x100.
                Dim scale As Double = Math.Min(size.Width / src.Width, size.Height / src.Height)
                ' Example: a 100x50 source into 200x200 would get scale 2. This caps it at 1, so
                ' the output stays 100x50.
                If Not allowEnlarge Then scale = Math.Min(1.0, scale)
                ' Max(1, ...) keeps a very thin image at least one pixel on each side.
                w = Math.Max(1, CInt(src.Width * scale))
                h = Math.Max(1, CInt(src.Height * scale))
            ElseIf Not allowEnlarge Then
                ' Without aspect ratio, each side is clamped on its own, so the result may be
                ' stretched.
                w = Math.Min(w, src.Width)
                h = Math.Min(h, src.Height)
            End If
            Dim bmp As New Bitmap(w, h)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                g.DrawImage(src, 0, 0, w, h)
            End Using
            src.Dispose()
            Return bmp
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
            ' On any failure the caller gets back the same img instance, unscaled.
            Return img
        End Try
    End Function

    ' Where the image is drawn inside picSelectPhoto (Zoom mode centres it).
    Private Function ImageBounds() As Rectangle
        Dim img As Image = picSelectPhoto.Image
        If img Is Nothing Then Return Rectangle.Empty
        ' Example: a 400x400 box with an 800x400 image gives scale 0.5, so the image is drawn
        ' 400x200 at (0, 100).
        Dim scale As Double = Math.Min(picSelectPhoto.Width / img.Width, picSelectPhoto.Height / img.Height)
        Dim w As Integer = CInt(img.Width * scale)
        Dim h As Integer = CInt(img.Height * scale)
        Return New Rectangle((picSelectPhoto.Width - w) \ 2, (picSelectPhoto.Height - h) \ 2, w, h)
    End Function

    Private Sub frmPhoto_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        If Not Visible Then Exit Sub
        Dim r As Rectangle = ImageBounds()
        Dim side As Integer = Math.Min(r.Width, r.Height)
        ' The largest square that fits the drawn image, centred. Example: bounds (0,100,400,200)
        ' give side 200 and frame (100,100,200,200). This runs on each show, so earlier dragging
        ' is discarded.
        _frame = New Rectangle(r.X + (r.Width - side) \ 2, r.Y + (r.Height - side) \ 2, side, side)
        picSelectPhoto.Invalidate()
    End Sub

    Private Sub picSelectPhoto_Paint(sender As Object, e As PaintEventArgs) Handles picSelectPhoto.Paint
        If _frame.IsEmpty Then Exit Sub
        Using shade As New Region(picSelectPhoto.ClientRectangle), b As New SolidBrush(Color.FromArgb(120, Color.Black)), p As New Pen(Color.White, 2)
            ' Everything outside the frame is darkened with alpha 120. The frame itself then gets
            ' a white 2-pixel border.
            shade.Exclude(_frame)
            e.Graphics.FillRegion(b, shade)
            e.Graphics.DrawRectangle(p, _frame)
        End Using
    End Sub

    Private Sub picSelectPhoto_MouseDown(sender As Object, e As MouseEventArgs) Handles picSelectPhoto.MouseDown
        ' Only a left press inside the frame starts a drag. The frame can be moved but never
        ' resized.
        If e.Button = MouseButtons.Left AndAlso _frame.Contains(e.Location) Then
            _dragging = True
            _dragOffset = New Point(e.X - _frame.X, e.Y - _frame.Y)
        End If
    End Sub

    Private Sub picSelectPhoto_MouseMove(sender As Object, e As MouseEventArgs) Handles picSelectPhoto.MouseMove
        If Not _dragging Then Exit Sub
        Dim r As Rectangle = ImageBounds()
        ' The clamp keeps the frame inside the drawn image. Example: with r = (0,100,400,200) and
        ' side 200, a wanted x of 300 becomes Min(200, 300) = 200.
        Dim x As Integer = Math.Max(r.Left, Math.Min(r.Right - _frame.Width, e.X - _dragOffset.X))
        Dim y As Integer = Math.Max(r.Top, Math.Min(r.Bottom - _frame.Height, e.Y - _dragOffset.Y))
        _frame.Location = New Point(x, y)
        picSelectPhoto.Invalidate()
    End Sub

    Private Sub picSelectPhoto_MouseUp(sender As Object, e As MouseEventArgs) Handles picSelectPhoto.MouseUp
        _dragging = False
    End Sub

    Private Sub _btnOk_Click(sender As Object, e As EventArgs) Handles _btnOk.Click
        Try
            Dim img As Image = picSelectPhoto.Image
            If img IsNot Nothing AndAlso Not _frame.IsEmpty Then
                Dim r As Rectangle = ImageBounds()
                ' Zoom keeps proportions, so the width ratio serves both axes. Example: an 800x400
                ' image drawn at (0,100,400,200) gives scale 2, and frame (100,100,200,200) maps
                ' to source (200,0,400,400).
                Dim scale As Double = img.Width / r.Width
                Dim src As New Rectangle(CInt((_frame.X - r.X) * scale), CInt((_frame.Y - r.Y) * scale), CInt(_frame.Width * scale), CInt(_frame.Height * scale))
                ' Trims any rounding overshoot past the image edges.
                src.Intersect(New Rectangle(0, 0, img.Width, img.Height))
                ' Max(1, ...) keeps the bitmap valid if the intersection came out empty.
                Dim bmp As New Bitmap(Math.Max(1, src.Width), Math.Max(1, src.Height))
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.DrawImage(img, New Rectangle(0, 0, bmp.Width, bmp.Height), src, GraphicsUnit.Pixel)
                End Using
                RaiseEvent SetImage(bmp)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        ' The form closes whether or not SetImage was raised. Cancel closes without raising it.
        Close()
    End Sub

    Private Sub _btnCancel_Click(sender As Object, e As EventArgs) Handles _btnCancel.Click
        Close()
    End Sub

End Class
