' Chat background chooser: lists the images in the theme folder, applies the one clicked, adds a new one from
' a file (SelectImage) or goes back to the plain background (RemoveThemeImage); the choice is saved and the
' theme change event tells the open chats.
Imports System.IO

Public Class ChooseTheme
    Inherits Form

    Private ReadOnly _pnlImages As FlowLayoutPanel
    Private ReadOnly _toolTip As New ToolTip()

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        Text = ChangeLanguageForText("Background")
        Size = New Size(340, 260)
        BackColor = OM.Common.Template.BACKGROUND_COLOR
        ForeColor = OM.Common.Template.FORE_COLOR
        _pnlImages = New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .Padding = New Padding(4)}
        Dim pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 34, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(2)}
        Dim btnClose As New Button With {.Text = ChangeLanguageForText("Close"), .AutoSize = True, .FlatStyle = FlatStyle.Flat}
        Dim btnRemove As New Button With {.Text = ChangeLanguageForText("Remove"), .AutoSize = True, .FlatStyle = FlatStyle.Flat}
        Dim btnSelect As New Button With {.Text = ChangeLanguageForText("Select Image"), .AutoSize = True, .FlatStyle = FlatStyle.Flat}
        AddHandler btnClose.Click, Sub() CloseForm()
        AddHandler btnRemove.Click, Sub() RemoveThemeImage()
        AddHandler btnSelect.Click, Sub() SelectImage()
        pnlButtons.Controls.AddRange(New Control() {btnClose, btnRemove, btnSelect})
        Controls.Add(_pnlImages)
        Controls.Add(pnlButtons)
        LoadImages()
    End Sub

    Private Sub LoadImages()
        Try
            _pnlImages.Controls.Clear()
            If String.IsNullOrEmpty(THEME_PATH) OrElse Not Directory.Exists(THEME_PATH) Then Exit Sub
            For Each file As String In Directory.GetFiles(THEME_PATH)
                Dim ext As String = Path.GetExtension(file).ToLower()
                If Not {".jpg", ".jpeg", ".jpe", ".jfif", ".png", ".bmp", ".gif"}.Contains(ext) Then Continue For
                Dim name As String = Path.GetFileName(file)
                Dim pic As New PictureBox With {.Size = New Size(96, 72), .SizeMode = PictureBoxSizeMode.Zoom, .Cursor = Cursors.Hand,
                                                .Margin = New Padding(3), .Tag = name, .Image = OM.Common.Modcommon.ImageFromFile(file)}
                If name.Equals(OM.Common.Template.TEMPLATE_FILE_NAME, StringComparison.OrdinalIgnoreCase) Then pic.BorderStyle = BorderStyle.FixedSingle
                AddHandler pic.Click, Sub(s, e) ApplyTheme(CStr(CType(s, PictureBox).Tag))
                _toolTip.SetToolTip(pic, name)
                _pnlImages.Controls.Add(pic)
            Next
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub ApplyTheme(fileName As String)
        Try
            OM.Common.Template.TEMPLATE_FILE_NAME = fileName
            Modcommon.OMDB.SaveSettingstoDB("ChatThemeFile", fileName)
            OM.Common.Template.RaiseEvent_OnThemeChange()
            LoadImages()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ' Copies a picked image into the theme folder and makes it the chat background.
    Public Sub SelectImage()
        Try
            Using ofd As New OpenFileDialog With {.Filter = "Image files (*.jpg, *.jpeg, *.jpe, *.jfif, *.png) | *.jpg; *.jpeg; *.jpe; *.jfif; *.png",
                                                   .Title = ChangeLanguageForText("Select Image"), .RestoreDirectory = True}
                If ofd.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                OM.Common.Func.CreateDir(THEME_PATH)
                Dim name As String = Path.GetFileName(ofd.FileName)
                Dim target As String = Path.Combine(THEME_PATH, name)
                If Not String.Equals(Path.GetFullPath(ofd.FileName), Path.GetFullPath(target), StringComparison.OrdinalIgnoreCase) Then
                    File.Copy(ofd.FileName, target, True)
                End If
                ApplyTheme(name)
            End Using
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub RemoveThemeImage()
        ApplyTheme(String.Empty)
    End Sub

    Public Sub CloseForm()
        Close()
    End Sub

End Class
