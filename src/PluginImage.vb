Imports System.Drawing.Drawing2D
Imports OM
Imports OM.Common.Modcommon

Public Class PluginImage
    ''' <summary>
    ''' Normal, selected, alert and selected-alert images; GetImage chooses among them from
    ''' _selected and whether the top badge is visible, falling back to the non-alert image when an
    ''' alert image is Nothing.
    ''' </summary>
    Dim _image, _selectedImage, _alertImage, _selectedAlertImage As Image
    Dim _selected As Boolean
    ''' <summary>
    ''' Running top count that IncreaseTopCount adds to; the bottom count is kept only in the label
    ''' text.
    ''' </summary>
    Dim _totTopCount As Short
    Dim _pluginName As String
    Dim Tooltip1 As ToolTip
    ''' <summary>
    ''' Faded copy made on mouse down; this control owns it and disposes it on the next mouse down
    ''' or mouse up.
    ''' </summary>
    Dim _fadedImage As Image

    Public Title, ToolTipText, PluginName As String

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        Me.Tooltip1 = New System.Windows.Forms.ToolTip

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' pic must not be Nothing, because SetImage reads its Width and Height.
    ''' </summary>
    Public Sub New(ByVal pic As Image, ByVal selectedPic As Image, Optional ByVal alertPic As Image = Nothing, Optional ByVal selectedAlertPic As Image = Nothing, Optional ByVal pName As String = "")

        ' This call is required by the designer.
        InitializeComponent()

        Me.Tooltip1 = New System.Windows.Forms.ToolTip
        Me.DoubleBuffered = True

        _image = pic
        _selectedImage = selectedPic
        _alertImage = alertPic
        _selectedAlertImage = selectedAlertPic

        PluginName = pName

        SetImage(pic)

        AdjustBottomNotificationPosition()


        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Switches on the PluginName field, so the argument is returned only for names not listed; if
    ''' an exception is logged the function returns Nothing.
    ''' </summary>
    Public Function GetToolTipPlugin(ByVal pname As String) As String
        Try
            Select Case PluginName


                Case "OutputWall"
                    Return ChangeLanguageForText("Output Wall") + " Ctrl+W"

                Case "OutputDesk"
                    Return ChangeLanguageForText("Ouput Desk") + " Ctrl+D"

                Case "Task"
                    Return ChangeLanguageForText("Task") + " Ctrl+T"

                Case "Information"
                    Return ChangeLanguageForText("Information") + " Ctrl+I"

                Case "Settings"
                    Return ChangeLanguageForText("Settings") + " Ctrl+S"

                Case "Mail"
                    Return ChangeLanguageForText("Mail") + " Ctrl+M"

                Case "Notes"
                    Return ChangeLanguageForText("Notes") + " Ctrl+N"

                Case "User"
                    Return ChangeLanguageForText("User") + " Ctrl+U"

                Case "Reminder"
                    Return ChangeLanguageForText("Reminder") + " Ctrl+R"

                Case Else
                    Return pname
            End Select

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function


    Public Sub SetImage(ByVal pic As Image)
        picPlugin.Image = pic

        Me.Tooltip1.SetToolTip(Me.picPlugin, GetToolTipPlugin(PluginName))

        ' Centres the image on x = 18 and on the control's vertical middle, e.g. a 32x32 image in
        ' a 50-high control lands at (2, 9).
        picPlugin.Location = New Point(18 - (pic.Width / 2), CInt(Me.Height / 2) - pic.Height / 2)
    End Sub

    Public Sub SetNormalImage()
        ' The alert image is used only while the top badge is visible.
        If IsAlertNotification() AndAlso _alertImage IsNot Nothing Then
            SetImage(_alertImage)
        Else
            SetImage(_image)
        End If
        _selected = False
    End Sub

  

    ''' <summary>
    ''' Unlike SetNormalImage, this shows the alert image even when no badge is visible.
    ''' </summary>
    Public Sub SetAlertImage()
        If _alertImage Is Nothing Then
            SetNormalImage()
        Else
            SetImage(_alertImage)
        End If

        _selected = False


    End Sub

    ''' <summary>
    ''' Only swaps the stored images; nothing is redrawn until the next Set call or mouse event.
    ''' </summary>
    Public Sub ChangeSelectedImage(ByVal pic As Image, ByVal npic As Image)
        _selectedImage = pic
        _image = npic
    End Sub

    Public Sub SetSelectedImage(Optional ByVal pic As Image = Nothing)

        ' When there is no selected image, SetNormalImage below resets _selected to False, so the
        ' control ends up unselected.
        _selected = True

        If _selectedImage Is Nothing Then
            SetNormalImage()
        Else
            If IsAlertNotification() AndAlso _selectedAlertImage IsNot Nothing Then
                SetImage(_selectedAlertImage)
            Else
                SetImage(_selectedImage)
            End If

        End If

    End Sub

    Public Sub SetSelectedAlertImage()
        _selected = True

        If _selectedAlertImage Is Nothing Then
            ' Falls back through SetSelectedImage, which may in turn fall back to the normal
            ' image.
            SetSelectedImage()
        Else
            SetImage(_selectedAlertImage)
        End If
    End Sub

    Public Sub SetBottomCount(ByVal cnt As Short)
        Try
            ' Zero hides the label and resets its text to "0", so IncreaseBottomCount and
            ' HaveBottomNotification read it as zero; any other value, including a negative one,
            ' is shown.
            If cnt = 0 Then
                lblBottomNotification.Text = "0"
                lblBottomNotification.Visible = False
            Else
                If lblBottomNotification.Visible = False Then lblBottomNotification.Visible = True

                lblBottomNotification.Text = cnt
                AdjustBottomNotificationPosition()
            End If

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Function IncreaseBottomCount(ByVal cnt As Short) As Short
        ' Reads the current total back from the label, e.g. text "3" plus 2 gives 5; a sum outside
        ' the Short range throws here, outside any Try.
        Dim tot As Short = Val(lblBottomNotification.Text) + cnt
        SetBottomCount(tot)
        Return tot
    End Function

    Public Sub AdjustBottomNotificationPosition()
        Try
            Dim n As SizeF = OM.Common.Modcommon.GetTextSize(lblBottomNotification.Text, lblBottomNotification.Font)
            ' Sizes the label to its text plus 2 pixels before centring it.
            lblBottomNotification.Width = n.Width + 2

            ' Centres horizontally and sits 3 pixels above the bottom, e.g. width 36 and label 20
            ' gives x = 8; negative positions are clamped to 10.
            Dim loca As Short = (Me.Width / 2) - ((lblBottomNotification.Width) / 2)
            Dim loca2 As Short = Me.Height - lblBottomNotification.Height - 3
            If loca < 0 Then loca = 10
            If loca2 < 0 Then loca2 = 10
            lblBottomNotification.Location = New Point(loca, loca2)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Function HaveBottomNotification() As Boolean
        Return Val(lblBottomNotification.Text) > 0
    End Function

    ''' <summary>
    ''' Alert state is the visibility of the top badge, so the Show and Hide methods change which
    ''' image GetImage picks, but the shown image changes only on the next Set call or mouse event.
    ''' </summary>
    Public Function IsAlertNotification() As Boolean
        Return picTopNotification.Visible
    End Function

    Public Sub ShowNotification()
        picTopNotification.Image = My.Resources.notification_8
        picTopNotification.Visible = True
    End Sub

    ''' <summary>
    ''' Uses a different badge image but still counts as an alert for image selection.
    ''' </summary>
    Public Sub ShowNotificationWithoutAttention()
        picTopNotification.Image = My.Resources.notification_withoutfill
        picTopNotification.Visible = True
    End Sub

    Public Sub HideNotification()

        picTopNotification.Visible = False

    End Sub

    Public Sub SetTopCount(ByVal cnt As Short)
        Try

            ' Any non-zero count, including a negative one, shows the badge.
            If cnt = 0 Then
                HideNotification()
            Else
                ShowNotification()
            End If
            _totTopCount = cnt

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Function IncreaseTopCount(ByVal cnt As Short) As Short
        Dim tot As Short = _totTopCount + cnt
        SetTopCount(tot)
        Return tot
    End Function

  

    ''' <summary>
    ''' While hovering, the selected variant is shown whatever _selected is; MouseLeave restores the
    ''' image for the current state.
    ''' </summary>
    Private Sub PluginImage_MouseMove(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseMove, lblBottomNotification.MouseMove, picPlugin.MouseMove, picTopNotification.MouseMove
        picPlugin.Image = GetSelectedImage()

    End Sub

    Private Sub PluginImage_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave, lblBottomNotification.MouseLeave, picPlugin.MouseLeave, picTopNotification.MouseLeave
        picPlugin.Image = GetImage()

    End Sub

    Private Sub picPlugin_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picPlugin.MouseDown
        Try
            ' The old faded copy is disposed only after picPlugin points to the new one, so the
            ' control never holds a disposed image.
            Dim oldFaded As Image = _fadedImage
            ' Uses 70% opacity as pressed feedback.
            _fadedImage = ChangeOpacity(GetImage(), 0.7)
            picPlugin.Image = _fadedImage
            If oldFaded IsNot Nothing Then oldFaded.Dispose()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try

    End Sub


    Private Sub picPlugin_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picPlugin.MouseUp
        Try
            ' Restores the state image before disposing the faded copy the control was showing.
            picPlugin.Image = GetImage()
            If _fadedImage IsNot Nothing Then
                _fadedImage.Dispose()
                _fadedImage = Nothing
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Function GetImage() As Image
        If _selected Then
            If IsAlertNotification() AndAlso _selectedAlertImage IsNot Nothing Then
                Return _selectedAlertImage
            Else
                ' Can be Nothing if no selected image was supplied.
                Return _selectedImage
            End If
        Else
            If IsAlertNotification() AndAlso _alertImage IsNot Nothing Then
                Return _alertImage
            Else
                Return _image
            End If
        End If
    End Function

    ''' <summary>
    ''' Ignores _selected; used only for hover.
    ''' </summary>
    Private Function GetSelectedImage() As Image
        If IsAlertNotification() AndAlso _selectedAlertImage IsNot Nothing Then
            Return _selectedAlertImage
        Else
            Return _selectedImage
        End If
    End Function


End Class
