' Helpers for images (fitting sizes, resizing photos), double buffering of controls and the caret of chat text boxes.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Reflection

Namespace Global.OM.Common

    Public NotInheritable Class ImageHelper

        Private Sub New()
        End Sub

        ''' <summary>Fits an image of width x height into the box maxWidth x maxHeight keeping its proportions (never enlarged); the box gets the result.</summary>
        Public Shared Sub GetAvgSize(ByVal width As Integer, ByVal height As Integer, ByRef maxWidth As Integer, ByRef maxHeight As Integer)
            If width <= 0 OrElse height <= 0 Then Return
            Dim scale As Double = Math.Min(1.0, Math.Min(maxWidth / width, maxHeight / height))
            maxWidth = Math.Max(1, CInt(Math.Round(width * scale)))
            maxHeight = Math.Max(1, CInt(Math.Round(height * scale)))
        End Sub

        ''' <summary>As above, with the size read from an image file.</summary>
        Public Shared Sub GetAvgSize(ByVal filePath As String, ByRef maxWidth As Integer, ByRef maxHeight As Integer)
            Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), img As Image = Image.FromStream(fs, False, False)
                GetAvgSize(img.Width, img.Height, maxWidth, maxHeight)
            End Using
        End Sub

        ''' <summary>Saves the image as width x height (centre cut to that proportion); the format follows the file extension (JPEG otherwise).</summary>
        Public Shared Sub Resize(ByVal source As Image, ByVal width As Integer, ByVal height As Integer, ByVal destPath As String)
            Dim scale As Double = Math.Max(width / source.Width, height / source.Height)
            Dim w As Integer = CInt(Math.Ceiling(source.Width * scale)), h As Integer = CInt(Math.Ceiling(source.Height * scale))
            Using bmp As New Bitmap(width, height)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.InterpolationMode = InterpolationMode.HighQualityBicubic
                    g.SmoothingMode = SmoothingMode.HighQuality
                    g.DrawImage(source, (width - w) \ 2, (height - h) \ 2, w, h)
                End Using
                Dim format As ImageFormat = ImageFormat.Jpeg
                Select Case Path.GetExtension(destPath).ToLower
                    Case ".png" : format = ImageFormat.Png
                    Case ".gif" : format = ImageFormat.Gif
                    Case ".bmp" : format = ImageFormat.Bmp
                End Select
                bmp.Save(destPath, format)
            End Using
        End Sub

        Public Shared Sub Resize(ByVal sourcePath As String, ByVal width As Integer, ByVal height As Integer, ByVal destPath As String)
            Using img As Image = Modcommon.ImageFromFile(sourcePath)
                Resize(img, width, height, destPath)
            End Using
        End Sub

    End Class

    Public Module Moddoublebuffer

        Private ReadOnly DoubleBufferedProperty As PropertyInfo = GetType(Control).GetProperty("DoubleBuffered", BindingFlags.Instance Or BindingFlags.NonPublic)

        ''' <summary>Turns on double buffering of a control (a protected property of Control).</summary>
        Public Sub DoubleBuffered(ByVal ctrl As Control)
            If ctrl Is Nothing Then Return
            DoubleBufferedProperty.SetValue(ctrl, True, Nothing)
        End Sub

        ''' <summary>Turns on double buffering of the control and of all controls inside it.</summary>
        Public Sub DoubleBufferedToAllControls(ByVal ctrl As Control)
            If ctrl Is Nothing Then Return
            DoubleBuffered(ctrl)
            For Each c As Control In ctrl.Controls
                DoubleBufferedToAllControls(c)
            Next
        End Sub

    End Module

    ''' <summary>The caret of a chat text box and the text before it (chat commands and @mentions).</summary>
    Public NotInheritable Class ChatCommandStringHelper

        Private Sub New()
        End Sub

        Public Shared Sub SetCurPosition(ByVal tBox As TextBoxBase, ByVal start As Integer, ByVal length As Integer)
            tBox.Select(Math.Max(0, Math.Min(start, tBox.TextLength)), length)
        End Sub

        Public Shared Function GetCurPosition(ByVal tBox As TextBoxBase) As Integer
            Return tBox.SelectionStart
        End Function

        Public Shared Function GetTextUntilCurPosition(ByVal tBox As TextBoxBase) As String
            Return tBox.Text.Substring(0, Math.Min(tBox.SelectionStart, tBox.TextLength))
        End Function

        ''' <summary>The word that ends at the position (from the last space or line break before it).</summary>
        Public Shared Function BeforeCurPosition(ByVal text As String, ByVal position As Integer) As String
            If String.IsNullOrEmpty(text) Then Return String.Empty
            Dim before As String = text.Substring(0, Math.Max(0, Math.Min(position, text.Length)))
            Dim start As Integer = before.LastIndexOfAny({" "c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab}) + 1
            Return before.Substring(start)
        End Function

    End Class

End Namespace
