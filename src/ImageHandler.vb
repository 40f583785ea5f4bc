' File-type checks (image, audio), the icon of a file type, and round profile photos.
Imports System.Drawing.Drawing2D
Imports OM.Common

Public NotInheritable Class ImageHandler
    ''' <summary>
    ''' Entries are lowercase with a leading dot to match Extension's output. Enumerable.Contains
    ''' compares case-sensitively here, so a new entry must follow the same form.
    ''' </summary>
    Private Shared ReadOnly ImageExtensions As String() = {".jpg", ".jpeg", ".png", ".gif", ".bmp", ".tif", ".tiff", ".ico"}
    Private Shared ReadOnly AudioExtensions As String() = {".wav", ".mp3", ".wma", ".m4a", ".aac", ".ogg"}

    ''' <summary>
    ''' Any query text after "?" is cut off before the extension is taken. For example,
    ''' "C:\a\Photo.JPG?v=2" gives ".jpg". A null or empty path, or one GetExtension rejects with an
    ''' ArgumentException, yields "".
    ''' </summary>
    Private Shared Function Extension(path As String) As String
        If String.IsNullOrEmpty(path) Then Return String.Empty
        Try
            Return IO.Path.GetExtension(path.Split("?"c)(0)).ToLowerInvariant()
        Catch ex As ArgumentException
            Return String.Empty
        End Try
    End Function

    Public Shared Function IsValidImageExtension(path As String) As Boolean
        Return ImageExtensions.Contains(Extension(path))
    End Function

    Public Shared Function IsAudioFile(path As String) As Boolean
        Return AudioExtensions.Contains(Extension(path))
    End Function

    ''' <summary>File URI of the icon of the file's type (the resource named ext_&lt;extension&gt;, else the generic file icon).</summary>
    Public Shared Function GetExtensionImgString(path As String) As String
        ' The leading dot is trimmed, so ".png" becomes "png" and the resource looked up is
        ' "ext_png". An empty extension skips the lookup entirely.
        Dim ext As String = Extension(path).TrimStart("."c)
        Dim img As Image = Nothing
        If ext.Length > 0 Then img = TryCast(My.Resources.ResourceManager.GetObject("ext_" & ext), Image)
        ' The generic openfile icon is used when the resource is missing or is not an Image.
        If img Is Nothing Then Return HtmlHelper.EmbedImageToSourcePath(My.Resources.openfile, "openfile.png")
        Return HtmlHelper.EmbedImageToSourcePath(img, "ext_" & ext & ".png")
    End Function

    ''' <summary>The photo file scaled to width x height and cut to a circle.</summary>
    Public Shared Function GetProfileImage(path As String, width As Integer, height As Integer) As Image
        ' Using disposes the loaded photo once drawing ends. The returned Bitmap is not disposed
        ' here, so it belongs to the caller.
        Using source As Image = OM.Common.Modcommon.ImageFromFile(path)
            Dim result As New Bitmap(width, height)
            Using g As Graphics = Graphics.FromImage(result), clip As New GraphicsPath()
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.InterpolationMode = InterpolationMode.HighQualityBicubic
                ' The ellipse spans width-1 by height-1 so its edge stays inside the bitmap's last
                ' pixel row and column.
                clip.AddEllipse(0, 0, width - 1, height - 1)
                g.SetClip(clip)
                g.DrawImage(source, 0, 0, width, height)
            End Using
            Return result
        End Using
    End Function

    ''' <summary>GetProfileImage saved beside the photo (name_WxH.png); returns that file's path.</summary>
    Public Shared Function GetProfileImagePath(path As String, width As Integer, height As Integer) As String
        ' For example, "C:\p\me.jpg" at 32 by 32 gives "C:\p\me_32x32.png".
        Dim target As String = IO.Path.Combine(IO.Path.GetDirectoryName(path), String.Format("{0}_{1}x{2}.png", IO.Path.GetFileNameWithoutExtension(path), width, height))
        ' An existing target file is returned as is, without reading or redrawing the photo.
        If Not IO.File.Exists(target) Then
            Using img As Image = GetProfileImage(path, width, height)
                img.Save(target, Imaging.ImageFormat.Png)
            End Using
        End If
        Return target
    End Function
End Class
