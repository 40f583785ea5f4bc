' Forgot-password page shown inside the sign-in screen: asks the server's web API (type=forgotpassword) to send
' a new password to the mail address of the given user name, and shows the answer.
Imports System.Net.Http
Imports Newtonsoft.Json

Public Class ForgotPassword
    Inherits Form

    ''' <summary>
    ''' Server address given at sign-in; each send resolves it through IPRangeHelper.GetValidIP
    ''' before building the web API URL.
    ''' </summary>
    Private ReadOnly _server As String
    Private ReadOnly _txtUserName As FlatTextBox
    Private ReadOnly _lblStatus As Label
    Private WithEvents _btnSend As Button
    Private WithEvents _lnkBack As LinkLabel

    Public Sub New(server As String)
        _server = server
        FormBorderStyle = FormBorderStyle.None
        Text = "ForgotPassword"
        BackColor = OM.Common.Template.LEFT_BG_COLOR
        ForeColor = OM.Common.Template.FORE_COLOR
        Font = New Font("Segoe UI", 9.0F)
        Dim lblTitle As New Label With {.Text = ChangeLanguageForText("Forgot Password"), .Location = New Point(10, 20), .AutoSize = True,
                                        .Font = New Font("Segoe UI", 12.0F)}
        Dim lblInfo As New Label With {.Text = ChangeLanguageForText("Enter your user name. A new password will be sent to your email address."),
                                       .Location = New Point(10, 56), .Size = New Size(260, 40)}
        ' The watermark lives in TBox.Text of this box, which the send handler has to check for.
        _txtUserName = New FlatTextBox With {.Location = New Point(10, 100), .Size = New Size(260, 28), .BackColor = Color.LightGray,
                                             .WaterMarkText = ChangeLanguageForText("User Name")}
        _btnSend = New Button With {.Text = ChangeLanguageForText("Send"), .Location = New Point(10, 140), .Size = New Size(260, 30),
                                    .FlatStyle = FlatStyle.Flat}
        _lblStatus = New Label With {.Location = New Point(10, 180), .Size = New Size(260, 40)}
        _lnkBack = New LinkLabel With {.Text = ChangeLanguageForText("Back to Sign In"), .Location = New Point(10, 226), .AutoSize = True}
        Controls.AddRange(New Control() {lblTitle, lblInfo, _txtUserName, _btnSend, _lblStatus, _lnkBack})
        ' Enter in the user name box triggers the send button.
        AcceptButton = _btnSend
    End Sub

    Private Sub ShowStatus(text As String, clr As Color)
        _lblStatus.ForeColor = clr
        _lblStatus.Text = text
    End Sub

    Private Sub _btnSend_Click(sender As Object, e As EventArgs) Handles _btnSend.Click
        Dim userName As String = _txtUserName.TBox.Text.Trim()
        ' An unfocused empty box holds the watermark in TBox.Text, so text equal to the watermark
        ' counts as no user name, like an empty one.
        If String.IsNullOrEmpty(userName) OrElse userName = _txtUserName.WaterMarkText Then
            ShowStatus(ChangeLanguageForText("Enter User Name"), OM.Common.Template.ALERT_COLOR)
            _txtUserName.Focus()
            Exit Sub
        End If
        Cursor = Cursors.WaitCursor
        ' The wait cursor and disabled button cover the whole request; Finally restores both on
        ' every path, including errors.
        _btnSend.Enabled = False
        Try
            ' The user name is escaped into arg1 so spaces or & cannot break the query; example: a
            ' b gives ...?type=forgotpassword&arg1=a%20b.
            Dim url As String = String.Format("{0}?type=forgotpassword&arg1={1}", GetWebApiUrl(IPRangeHelper.GetValidIP(_server)), Uri.EscapeDataString(userName))
            Using client As New HttpClient()
                ' Waiting on .Result keeps the whole exchange on the UI thread, so the status
                ' label can be set directly.
                Dim response As HttpResponseMessage = client.GetAsync(url).Result
                If Not response.IsSuccessStatusCode Then
                    ' A non-success HTTP status shows its reason phrase as the status text.
                    ShowStatus(response.ReasonPhrase, OM.Common.Template.ALERT_COLOR)
                Else
                    Dim obj As ForgotPasswordResponse = JsonConvert.DeserializeObject(Of ForgotPasswordResponse)(response.Content.ReadAsStringAsync().Result)
                    ' An empty body or the JSON null deserializes to Nothing.
                    If obj Is Nothing Then
                        ShowStatus(ChangeLanguageForText("No answer from the server"), OM.Common.Template.ALERT_COLOR)
                    ElseIf obj.success Then
                        ' The server's own message wins when present; otherwise a localized
                        ' default is shown, in the normal colour on success and the alert colour
                        ' on failure.
                        ShowStatus(If(String.IsNullOrEmpty(obj.message), ChangeLanguageForText("A new password has been sent to your email address."), obj.message), OM.Common.Template.FORE_COLOR)
                    Else
                        ShowStatus(If(String.IsNullOrEmpty(obj.message), ChangeLanguageForText("Invalid User Name"), obj.message), OM.Common.Template.ALERT_COLOR)
                    End If
                End If
            End Using
        Catch ex As Exception
            ' Connection errors, bad JSON and the AggregateException that .Result wraps failures
            ' in all end here with one generic message.
            OM.Common.Func.LogData(ex)
            ShowStatus(ChangeLanguageForText("Unable to connect to the server"), OM.Common.Template.ALERT_COLOR)
        Finally
            Cursor = Cursors.Default
            _btnSend.Enabled = True
        End Try
    End Sub

    Private Sub _lnkBack_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles _lnkBack.LinkClicked
        ' Closing the page returns to the sign-in screen it is shown in.
        Close()
    End Sub

End Class

' Answer of the server's web API to the sign-in page's requests (forgot password, directory sign-in check).
Public Class ForgotPasswordResponse
    ''' <summary>
    ''' Names match the JSON keys success and message; a key missing from the answer leaves False or
    ''' Nothing.
    ''' </summary>
    Public Property success As Boolean
    Public Property message As String
End Class
