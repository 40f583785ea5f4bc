' Shared helpers of the framework: product names, paths, colours, dates, images and screen sizes.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO
Imports System.Runtime.CompilerServices

Namespace Global.OM.Common

    Public Module Modcommon

        Public Const PRODUCT_NAME As String = "TortaTro"
        Public Const PRODUCT_FOLDER_NAME As String = "TortaTro"

        ' Codec settings of voice and video calls as the server sends them.
        Public VOICE_CODEC_SETTINGS As String = String.Empty

        Private ReadOnly DATE_FORMATS As String() = {"s", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-ddTHH:mm:ss.fff",
            "yyyy-MM-dd", "yyyy-M-d", "yyyy-M-d H:m:s", "dd/MM/yyyy HH:mm:ss", "dd/MM/yyyy", "yyyyMMddHHmmss", "o"}

        ' The program's own folders (set when the user signs in).
        Public ReadOnly Property TEMP_PATH As String
            Get
                Return Global.TortaTro.Modcommon.TEMP_PATH
            End Get
        End Property

        Public ReadOnly Property TEMP_LETTER_PROFILE_PATH As String
            Get
                Return Global.TortaTro.Modcommon.TEMP_LETTER_PROFILE_PATH
            End Get
        End Property

        Public Function ChangeLanguageForText(ByVal text As String) As String
            Return Global.TortaTro.Modcommon.ChangeLanguageForText(text)
        End Function

        Public ReadOnly Property SystemVirtualScreenWidth As Integer
            Get
                Return SystemInformation.VirtualScreen.Width
            End Get
        End Property

        Public ReadOnly Property SystemVirtualScreenHeight As Integer
            Get
                Return SystemInformation.VirtualScreen.Height
            End Get
        End Property

        ''' <summary>The largest working area of the screens, used as a form's maximum size.</summary>
        Public Function SystemScreenWorkingAreaSize() As Size
            Dim w As Integer = 0, h As Integer = 0
            For Each s As Screen In Screen.AllScreens
                w = Math.Max(w, s.WorkingArea.Width)
                h = Math.Max(h, s.WorkingArea.Height)
            Next
            Return New Size(w, h)
        End Function

        ''' <summary>Working area size of the screen that holds most of the window.</summary>
        Public Function CurrentScreenWorkingAreaSize(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer) As Size
            Return Screen.FromRectangle(New Rectangle(x, y, width, height)).WorkingArea.Size
        End Function

        ''' <summary>True when a top corner of the window lies in the working area of a screen.</summary>
        Public Function IsValidWindowPosition(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer) As Boolean
            For Each s As Screen In Screen.AllScreens
                If s.WorkingArea.Contains(x, y) OrElse s.WorkingArea.Contains(x + Math.Max(width, 1) - 1, y) Then Return True
            Next
            Return False
        End Function

        Public Function GetTextSize(ByVal text As String, ByVal font As Font) As SizeF
            Using bmp As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(bmp)
                Return g.MeasureString(If(text, String.Empty), font)
            End Using
        End Function

        Public Function FromColor(ByVal c As Color) As String
            Return String.Format("#{0:X2}{1:X2}{2:X2}", c.R, c.G, c.B)
        End Function

        ''' <summary>CSS colour with opacity: "rgba(r, g, b, a)".</summary>
        Public Function ToRGB(ByVal c As Color, ByVal alpha As Decimal) As String
            Return String.Format(CultureInfo.InvariantCulture, "rgba({0}, {1}, {2}, {3})", c.R, c.G, c.B, alpha)
        End Function

        ''' <summary>Colour from "#RRGGBB", "#RGB", a colour name or "r,g,b".</summary>
        <Extension>
        Public Function ToColor(ByVal value As String) As Color
            If String.IsNullOrWhiteSpace(value) Then Return Color.Empty
            Dim v As String = value.Trim
            If v.Contains(",") Then
                Dim p As Integer() = v.Split(","c).Select(Function(s) CInt(s.Trim)).ToArray()
                Return If(p.Length = 4, Color.FromArgb(p(0), p(1), p(2), p(3)), Color.FromArgb(p(0), p(1), p(2)))
            End If
            Return ColorTranslator.FromHtml(v)
        End Function

        ''' <summary>Date from a Date or from a text in one of the formats the program stores; Date.MinValue when empty or unreadable.</summary>
        <Extension>
        Public Function ToDateTime(ByVal value As String) As DateTime
            Return ToDateTime(CObj(value))
        End Function

        Public Function ToDateTime(ByVal value As Object) As DateTime
            If value Is Nothing OrElse IsDBNull(value) Then Return DateTime.MinValue
            If TypeOf value Is DateTime Then Return CType(value, DateTime)
            Dim s As String = value.ToString.Trim
            Dim dt As DateTime
            If DateTime.TryParseExact(s, DATE_FORMATS, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then Return dt
            If DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then Return dt
            If DateTime.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, dt) Then Return dt
            Return DateTime.MinValue
        End Function

        ''' <summary>Full date and time as stored in settings ("yyyy-MM-dd HH:mm:ss.fff").</summary>
        Public Function ConvertFullDate(ByVal dt As DateTime) As String
            Return dt.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>First day of the month of a log table name "MyyyyMM".</summary>
        Public Function CTableNameToDate(ByVal tableName As String) As DateTime
            Dim ym As String = tableName.Trim.TrimStart("M"c, "m"c)
            Return New DateTime(CInt(ym.Substring(0, 4)), CInt(ym.Substring(4, 2)), 1)
        End Function

        ''' <summary>Loads an image without keeping its file open.</summary>
        Public Function ImageFromFile(ByVal path As String) As Image
            Using ms As New MemoryStream(IO.File.ReadAllBytes(path)), img As Image = Image.FromStream(ms)
                Return New Bitmap(img)
            End Using
        End Function

        ''' <summary>File extension (without dot) of an image's format; "png" when unknown.</summary>
        Public Function GetImageFormat(ByVal img As Image) As String
            Dim f As Guid = img.RawFormat.Guid
            If f = ImageFormat.Jpeg.Guid Then Return "jpg"
            If f = ImageFormat.Gif.Guid Then Return "gif"
            If f = ImageFormat.Bmp.Guid OrElse f = ImageFormat.MemoryBmp.Guid Then Return "bmp"
            If f = ImageFormat.Icon.Guid Then Return "ico"
            If f = ImageFormat.Tiff.Guid Then Return "tiff"
            Return "png"
        End Function

        Public Function ChangeOpacity(ByVal img As Image, ByVal opacity As Single) As Image
            If img Is Nothing Then Return Nothing
            Dim bmp As New Bitmap(img.Width, img.Height)
            Using g As Graphics = Graphics.FromImage(bmp), attr As New ImageAttributes
                attr.SetColorMatrix(New ColorMatrix With {.Matrix33 = opacity}, ColorMatrixFlag.Default, ColorAdjustType.Bitmap)
                g.DrawImage(img, New Rectangle(0, 0, bmp.Width, bmp.Height), 0, 0, img.Width, img.Height, GraphicsUnit.Pixel, attr)
            End Using
            Return bmp
        End Function

        ''' <summary>The image scaled to size x size and cut to a circle.</summary>
        <Extension>
        Public Function CropToCircle(ByVal img As Image, ByVal size As Integer) As Image
            If img Is Nothing Then Return Nothing
            Dim bmp As New Bitmap(size, size)
            Using g As Graphics = Graphics.FromImage(bmp), path As New GraphicsPath
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.InterpolationMode = InterpolationMode.HighQualityBicubic
                path.AddEllipse(0, 0, size - 1, size - 1)
                g.SetClip(path)
                g.DrawImage(img, 0, 0, size, size)
            End Using
            Return bmp
        End Function

    End Module

End Namespace
