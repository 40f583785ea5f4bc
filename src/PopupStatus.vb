' Small always-on-top box at the top right of the screen showing the user's own status; it appears when made,
' never takes the focus, and is moved down by the given offset (to clear the video call icon).
Public Class PopupStatus
    Inherits Form

    Private ReadOnly _lblStatus As Label
    Private ReadOnly _offset As Integer

    Public Sub New(status As String, offset As Integer)
        _offset = offset
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        TopMost = True
        StartPosition = FormStartPosition.Manual
        Padding = New Padding(1)
        BackColor = OM.Common.Template.POPUP_BORDER_COLOR
        _lblStatus = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .AutoEllipsis = True,
                                     .Font = New Font("Segoe UI", 9.0F), .BackColor = OM.Common.Template.POPUP_BG_COLOR,
                                     .ForeColor = OM.Common.Template.FORE_COLOR}
        Controls.Add(_lblStatus)
        Changestatus(status)
        Show()
    End Sub

    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    Public Sub Changestatus(status As String)
        Try
            _lblStatus.Text = status
            Dim w As Integer = Math.Max(80, TextRenderer.MeasureText(status, _lblStatus.Font).Width + 24)
            Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
            Bounds = New Rectangle(area.Right - w - 10, area.Top + 10 + _offset, w, 26)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

End Class
