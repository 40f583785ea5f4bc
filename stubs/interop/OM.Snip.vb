' Stand-in for the screen clipper library OM.Snip: captures the screen, lets the user drag a region, and a plain
' editor window that saves the clip and hands it to the chat (no drawing tools).
Namespace Global.OM.Snip
    ''' <summary>The editor's last pen, colours and font (saved by the program between clips).</summary>
    Public NotInheritable Class SnipLanguageSettings
        Public Shared Property LineWidth As String
        Public Shared Property ForeColor As String
        Public Shared Property FillColor As String
        Public Shared Property TextColor As String
        Public Shared Property FontName As String
        Public Shared Property FontSize As String
        Public Shared Property FontBold As Boolean
        Public Shared Property FontItalic As Boolean
        Public Shared Property FontUnderline As Boolean
        Public Shared Property SelectedControl As String

        Public Shared Sub Init(lineWidth As String, foreColor As String, fillColor As String, textColor As String, fontName As String,
                               fontSize As String, fontBold As Boolean, fontItalic As Boolean, fontUnderline As Boolean, selectedControl As String)
            SnipLanguageSettings.LineWidth = lineWidth
            SnipLanguageSettings.ForeColor = foreColor
            SnipLanguageSettings.FillColor = fillColor
            SnipLanguageSettings.TextColor = textColor
            SnipLanguageSettings.FontName = fontName
            SnipLanguageSettings.FontSize = fontSize
            SnipLanguageSettings.FontBold = fontBold
            SnipLanguageSettings.FontItalic = fontItalic
            SnipLanguageSettings.FontUnderline = fontUnderline
            SnipLanguageSettings.SelectedControl = selectedControl
        End Sub
    End Class

    ''' <summary>Full-screen picture of the screen on which the user drags the region to clip; Escape cancels.</summary>
    Public Class ScreenClipper
        Inherits Form
        Private ReadOnly _shot As Bitmap
        Private _start As Point
        Private _region As Rectangle
        Private _dragging As Boolean

        Private Sub New(shot As Bitmap, bounds As Rectangle)
            _shot = shot
            FormBorderStyle = FormBorderStyle.None
            StartPosition = FormStartPosition.Manual
            Me.Bounds = bounds
            TopMost = True
            Cursor = Cursors.Cross
            DoubleBuffered = True
            KeyPreview = True
        End Sub

        ''' <summary>The region the user selects on the given screen, or Nothing when cancelled.</summary>
        Public Shared Function Snip(scr As Screen) As Image
            Dim shot As New Bitmap(scr.Bounds.Width, scr.Bounds.Height)
            Using g As Graphics = Graphics.FromImage(shot)
                Try
                    g.CopyFromScreen(scr.Bounds.Location, Point.Empty, scr.Bounds.Size)
                Catch ex As Exception
                    ' no readable screen (no display server): a plain picture of the screen's size stands in
                    OM.Common.Func.LogData(ex)
                    g.Clear(SystemColors.Desktop)
                End Try
            End Using
            Using f As New ScreenClipper(shot, scr.Bounds)
                If f.ShowDialog() <> DialogResult.OK OrElse f._region.Width < 2 OrElse f._region.Height < 2 Then Return Nothing
                Return shot.Clone(f._region, shot.PixelFormat)
            End Using
        End Function

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            e.Graphics.DrawImage(_shot, Point.Empty)
            If _region.Width > 0 Then
                Using p As New Pen(Color.Red, 2)
                    e.Graphics.DrawRectangle(p, _region)
                End Using
            End If
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            _start = e.Location
            _dragging = True
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            If Not _dragging Then Exit Sub
            _region = Rectangle.FromLTRB(Math.Min(_start.X, e.X), Math.Min(_start.Y, e.Y), Math.Max(_start.X, e.X), Math.Max(_start.Y, e.Y))
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            _dragging = False
            DialogResult = DialogResult.OK
        End Sub

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            If e.KeyCode = Keys.Escape Then DialogResult = DialogResult.Cancel
        End Sub
    End Class

    ''' <summary>Shows a clip with Send, Send with caption and New clip; both sends write it as PNG into the given folder and hand it to the chat, which closes the editor.</summary>
    Public Class ImageEditor
        Inherits Form
        Public Event SendImage(fileName As String, chatKey As String, send As Boolean)
        Public Event NewScreenClipper(chatKey As String)
        Public Event SaveFontColor(lineWidth As String, foreColor As String, fillColor As String, textColor As String, fontName As String,
                                   fontSize As String, fontBold As Boolean, fontItalic As Boolean, fontUnderline As Boolean, selectedControl As String)

        Private ReadOnly _picture As New PictureBox With {.Dock = DockStyle.Fill, .SizeMode = PictureBoxSizeMode.Zoom}
        Private _chatKey As String
        Private _folder As String

        ''' <summary>Set while the program asks whether to leave the editor.</summary>
        Public Property formclose As Boolean

        Public Sub New(owner As Form, chatKey As String)
            _chatKey = chatKey
            Text = OM.Common.Modcommon.ChangeLanguageForText("Screen Clipper")
            Size = New Size(640, 480)
            StartPosition = FormStartPosition.CenterScreen
            Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 34, .FlowDirection = FlowDirection.RightToLeft}
            bar.Controls.Add(MakeButton("btnSend", "Send", Sub() SaveClip(True)))
            bar.Controls.Add(MakeButton("btnCaption", "Send with caption", Sub() SaveClip(False)))
            bar.Controls.Add(MakeButton("btnNew", "New", Sub() RaiseEvent NewScreenClipper(_chatKey)))
            Controls.Add(_picture)
            Controls.Add(bar)
        End Sub

        Private Shared Function MakeButton(name As String, caption As String, action As Action) As Button
            Dim b As New Button With {.Name = name, .Text = OM.Common.Modcommon.ChangeLanguageForText(caption), .AutoSize = True}
            AddHandler b.Click, Sub() action()
            Return b
        End Function

        Public Sub LoadImage(img As Image, folder As String)
            _picture.Image = img
            _folder = folder
            Show()
        End Sub

        ''' <summary>The chat the clip will be sent to.</summary>
        Public Sub OpenChat(chatKey As String)
            _chatKey = chatKey
        End Sub

        Private Sub SaveClip(send As Boolean)
            If _picture.Image Is Nothing Then Exit Sub
            IO.Directory.CreateDirectory(_folder)
            Dim file As String = IO.Path.Combine(_folder, "Clip_" & Now.ToString("yyyyMMdd_HHmmss", Globalization.CultureInfo.InvariantCulture) & ".png")
            _picture.Image.Save(file, Imaging.ImageFormat.Png)
            RaiseEvent SaveFontColor(SnipLanguageSettings.LineWidth, SnipLanguageSettings.ForeColor, SnipLanguageSettings.FillColor, SnipLanguageSettings.TextColor,
                                     SnipLanguageSettings.FontName, SnipLanguageSettings.FontSize, SnipLanguageSettings.FontBold, SnipLanguageSettings.FontItalic,
                                     SnipLanguageSettings.FontUnderline, SnipLanguageSettings.SelectedControl)
            RaiseEvent SendImage(file, _chatKey, send)
        End Sub
    End Class
End Namespace
