' Incoming voice/video call request bar with accept and decline buttons, raising accept/cancel with the request.
Public Class Requestvideo
    Inherits UserControl

    ''' <summary>
    ''' Both events hand back the constructor's arguments unchanged. Cancel leaves out the channel.
    ''' </summary>
    Public Event accept(xArg As ExtendsChatArgs, str As String, chan As String, sendername As String)
    Public Event cancel(xArg As ExtendsChatArgs, str As String, sendername As String)

    Private ReadOnly _xArg As ExtendsChatArgs
    Private ReadOnly _type As String
    Private ReadOnly _chan As String
    Private ReadOnly _sender As String
    ''' <summary>
    ''' WithEvents is required for the Handles clauses of the two click handlers below.
    ''' </summary>
    Private WithEvents _lblAccept As Label
    Private WithEvents _lblCancel As Label

    Public Sub New(xArg As ExtendsChatArgs, str As String, chan As String, sendername As String)
        _xArg = xArg
        _type = str
        _chan = chan
        _sender = sendername
        _lblAccept = New Label With {.Dock = DockStyle.Left, .Width = 40, .Cursor = Cursors.Hand}
        _lblCancel = New Label With {.Dock = DockStyle.Left, .Width = 40, .Cursor = Cursors.Hand, .Image = My.Resources.voice_call_close_32}
        ' Docked controls are laid out starting from the one added last, so _lblAccept takes the
        ' left edge and _lblCancel sits to its right. Each label is 40 wide, which gives the
        ' 80-wide control.
        Controls.Add(_lblCancel)
        Controls.Add(_lblAccept)
        Size = New Size(80, 40)
        SetAcceptImage()
    End Sub

    ' Sets the accept image of the request type and the colours of the current theme.
    Public Sub SetAcceptImage()
        Try
            ' String.Equals here is an exact, case-sensitive match. Only "voice" gets the voice
            ' image; any other type, including Nothing, gets the video image.
            _lblAccept.Image = If(String.Equals(_type, "voice"), My.Resources.voice_call_accept_32_green, My.Resources.video_call_accept_32_green)
            ' The colour is read from the template on each call, so calling again after a theme
            ' change refreshes it.
            BackColor = OM.Common.Template.BACKGROUND_COLOR
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub _lblAccept_Click(sender As Object, e As EventArgs) Handles _lblAccept.Click
        RaiseEvent accept(_xArg, _type, _chan, _sender)
    End Sub

    Private Sub _lblCancel_Click(sender As Object, e As EventArgs) Handles _lblCancel.Click
        RaiseEvent cancel(_xArg, _type, _sender)
    End Sub

End Class
