''' <summary>
''' Shows a reply or forward preview strip with a name label, a message label, an optional file
''' thumbnail, a coloured left bar and a close button. AssignFile fills in the file preview. The two
''' SetColor overloads restyle the strip. IsForwardMessage must be set before AssignFile, because
''' AssignFile reads it to re-dock the controls. A Tag of "3" switches to a layout showing the file
''' name and its size. Clicking close may delete a recorded audio clip, then raises CloseReply so
''' the host can remove the strip.
''' </summary>
Public Class ReplyMessage

    Event CloseReply()

    Public Property ReplyPrivateKey As String = String.Empty

    Public Property MessageDate As String
    Public Property FileFullPath As String

    <System.ComponentModel.Category("Appearance")> _
    Public Property ShowCancelButton As Boolean
        Get
            ' There is no backing field, so the value always matches the close picture's current
            ' visibility.
            Return picClose.Visible
        End Get
        Set(value As Boolean)
            picClose.Visible = value
        End Set
    End Property

    <System.ComponentModel.Category("Appearance")> _
    Public Property LeftColor As Color
        Get
            Return lblLeftColor.BackColor
        End Get
        Set(value As Color)
            lblLeftColor.BackColor = value
        End Set
    End Property

    <System.ComponentModel.Category("Appearance")>
    Public Property IsForwardMessage As Boolean

    Public ReadOnly Property IsFile As String
        Get
            ' IIf boxes 1 or 0, which is returned as the string "1" or "0". It is "1" only between
            ' AssignFile and HideFile.
            Return IIf(picFile.Visible, 1, 0)
        End Get
    End Property

    Public Sub AssignFile(filePath As String)
        Try
            FileFullPath = filePath
            lblMessage.Text = IO.Path.GetFileName(filePath)
            Dim fullPath As String = filePath
            ' The preview starts as the file itself only for image extensions. It falls back to
            ' the extension's icon string if the file is not an image or is not on disk.
            Dim isUrlApplicable As Boolean = ImageHandler.IsValidImageExtension(filePath)
            Dim extensionImgStr = ImageHandler.GetExtensionImgString(filePath)
            'Using URI.LocalPath since GetLocalFileName is asked to be obsolete in the future
            Try
                ' This turns a file URI into a local path and leaves an absolute path unchanged. A
                ' relative path throws, and filePath is then kept.
                fullPath = New Uri(filePath).LocalPath
            Catch ex As Exception

            End Try
            If Not IO.File.Exists(fullPath) Then
                isUrlApplicable = False
            End If
            If Not isUrlApplicable Then
                fullPath = extensionImgStr
            End If
            picFile.Visible = True
            picFile.ImageLocation = fullPath

            ' The size mode depends only on the extension, so a missing image file shows its
            ' fallback icon zoomed.
            If ImageHandler.IsValidImageExtension(filePath) Then
                picFile.SizeMode = PictureBoxSizeMode.Zoom
            Else
                picFile.SizeMode = PictureBoxSizeMode.CenterImage
            End If

            If IsForwardMessage Then
                AlterControls()
            End If
            lblLeftColor.Visible = True
            ' FileInfo.Length throws for a missing file. The exception is logged, but the picture
            ' has already been set by then.
            If Me.Tag = "3" Then
                lblLeftColor.Visible = False
                lblName.Text = lblMessage.Text
                lblMessage.Text = OM.Common.Func.HRSize(New System.IO.FileInfo(filePath).Length)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub HideFile()
        picFile.Visible = False
        picFile.ImageLocation = Nothing
    End Sub
    Public Sub SetColor(ByVal isGroupChat As Boolean, Optional clr As String = "")
        Try
            ' In a one-to-one chat, clr is overridden: blue for your own display name, grey for
            ' anyone else. In a group chat, the caller's clr is used, and an empty clr leaves the
            ' colour unchanged.
            If Not isGroupChat Then
                If lblName.Text = ExClient.Client.Displayname Then
                    clr = "#319aff"
                Else
                    clr = "#A1A1A1"
                End If
            End If
            If Not String.IsNullOrEmpty(clr) Then
                lblName.ForeColor = ColorTranslator.FromHtml(clr)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub SetColor(colorArgument As TortaTro.ReplyMessageColorArguments)
        Try
            ' Each colour is applied only when it is supplied. Errors are swallowed without
            ' logging.
            If colorArgument Is Nothing Then Exit Sub
            If Not String.IsNullOrEmpty(colorArgument.LeftColor) Then
                lblLeftColor.BackColor = OM.Common.Modcommon.ToColor(colorArgument.LeftColor)
            End If
            If Not String.IsNullOrEmpty(colorArgument.DisplayNameColor) Then
                lblName.ForeColor = OM.Common.Modcommon.ToColor(colorArgument.DisplayNameColor)
            End If
            If Not String.IsNullOrEmpty(colorArgument.MessageColor) Then
                lblMessage.ForeColor = OM.Common.Modcommon.ToColor(colorArgument.MessageColor)
            End If
            If Not String.IsNullOrEmpty(colorArgument.BgColor) Then
                BackColor = OM.Common.Modcommon.ToColor(colorArgument.BgColor)
                ' The support label copies the new background so the two do not show as separate
                ' blocks.
                lblLeftSupport.BackColor = BackColor
            End If
            If colorArgument.CloseImage IsNot Nothing Then
                picClose.Image = colorArgument.CloseImage
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub AlterControls()
        Try
            lblName.Dock = DockStyle.None
            picFile.Dock = DockStyle.None
            lblMessage.Dock = DockStyle.None

            ' WinForms docks controls in reverse z-order. Bringing lblMessage to the front docks
            ' it last, so Fill takes only the space left by the name on top and the picture on the
            ' left.
            lblName.Dock = DockStyle.Top
            picFile.Dock = DockStyle.Left
            picFile.BringToFront()
            lblMessage.Dock = DockStyle.Fill
            lblMessage.BringToFront()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub picClose_Click(sender As Object, e As EventArgs) Handles picClose.Click
        Try

            ' Only paths with both "\Audios\" and "\Audio_" are deleted, so other attached files
            ' stay on disk.
            If Not String.IsNullOrEmpty(FileFullPath) AndAlso FileFullPath.Contains("\Audios\") _
                AndAlso FileFullPath.Contains("\Audio_") Then
                OM.Common.Func.DeleteFile(FileFullPath)
            End If

            RaiseEvent CloseReply()

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblMessage_TextChanged(sender As Object, e As EventArgs) Handles lblMessage.TextChanged
        Try
            If String.IsNullOrEmpty(lblMessage.Text) Then Exit Sub
            ' The direction is recalculated on every text change. Empty text keeps the previous
            ' setting.
            If Modcommon.IsRTL(lblMessage.Text, False) Then
                lblMessage.RightToLeft = Windows.Forms.RightToLeft.Yes
            Else
                lblMessage.RightToLeft = Windows.Forms.RightToLeft.No
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try

    End Sub

    Private Sub picFile_Click(sender As Object, e As EventArgs) Handles picFile.Click
        Try
            ' FileFullPath is still empty if AssignFile was never called.
            HtmlHelper.OpenFile(FileFullPath, False)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub picClose_MouseHover(sender As Object, e As EventArgs) Handles picClose.MouseHover
        ' The hover icons replace any CloseImage set through SetColor.
        picClose.Image = My.Resources.closegc1
    End Sub

    Private Sub picClose_MouseLeave(sender As Object, e As EventArgs) Handles picClose.MouseLeave
        picClose.Image = My.Resources.closegc
    End Sub
End Class
