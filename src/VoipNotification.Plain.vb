' The call popup where the web browser host shows no page: the caller, the call text and the Accept/Decline choices
' as plain controls, calling the same script object that the page's buttons call.
Partial Public Class VoipNotification

    Private Sub ShowPlainNotification(key As String, name As String, channel As String, isVoice As Boolean, msg As String)
        Dim type As String = IIf(isVoice, "voice", "video")
        Dim body As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(10)}
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft}
        Dim decline As New Button With {.Name = "btnDecline", .Text = ChangeLanguageForText("Decline"), .AutoSize = True}
        Dim accept As New Button With {.Name = "btnAccept", .Text = ChangeLanguageForText("Accept"), .AutoSize = True}
        AddHandler accept.Click, Sub() _notificationScript.AcceptVideoVoiceRequest(key, name, channel, type)
        AddHandler decline.Click, Sub() _notificationScript.CancelVideoVoiceRequest(key, name, type)
        buttons.Controls.AddRange({decline, accept})
        body.Controls.Add(New Label With {.Text = msg, .Dock = DockStyle.Top, .Height = 24})
        body.Controls.Add(New Label With {.Text = name, .Dock = DockStyle.Top, .Height = 24, .Font = New Font(Font, FontStyle.Bold)})
        body.Controls.Add(buttons)
        webNotification.Visible = False
        Controls.Add(body)
        TopMost = True
    End Sub
End Class
