Imports System.Net.Http
Imports Newtonsoft.Json
Imports OM.Client
Imports OM.Common

''' <summary>
''' Sign-in form that works in two stages. When no server address is stored, it shows a server
''' panel, listens for a UDP reply and lets the user test an address with a separate XMPPClient; an
''' authenticated test or a UDP reply switches it to the user panel. On the user panel, the name,
''' remembered password and server addresses come from the registry and config. ServerConnect copies
''' them into the shared ExClient.Client() and calls Connect, and Load does this itself when a
''' password is saved and frmMain's server tag is empty or "SS". Background callbacks are moved onto
''' the UI thread with BeginInvoke, and the handlers attached in Load are detached when the form
''' closes or is disposed.
''' </summary>
Public Class frmLogin

    ''' <summary>
    ''' Single tooltip reused by all three help pictures in picHelp_MouseMove; it is disposed in
    ''' frmLogin_FormClosed.
    ''' </summary>
    Private toolLink As New ToolTip

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        DoubleBuffered = True
        ' Applies double buffering to the child controls as well as the form, since the form swaps
        ' whole panels in and out.
        Moddoublebuffer.DoubleBufferedToAllControls(Me)
    End Sub

    Private Sub ChangeLanguage()
        Try
            ' The literals below are already the English captions, so English needs no work.
            ' Watermarks are translated together with Text so an empty box shows the placeholder
            ' in the same language.
            If OM_LANGUAGE.Equals("English") Then : Return : End If
            lblTitle.Text = ChangeLanguageForText("Sign In")
            lblLogin.Text = ChangeLanguageForText("Sign in")
            stxtUsername.Text = ChangeLanguageForText("User Name")
            stxtUsername.WaterMarkText = ChangeLanguageForText("User Name")
            stxtShadowPassw.Text = ChangeLanguageForText("Password")
            stxtShadowPassw.WaterMarkText = ChangeLanguageForText("Password")
            stxtServerIP2.Text = ChangeLanguageForText("Server IP Address/Host Name")
            stxtServerIP2.WaterMarkText = ChangeLanguageForText("Server IP Address/Host Name")
            chkPassword.Text = ChangeLanguageForText("Keep me signed in")
            lblContinue.Text = ChangeLanguageForText("Continue")
            lblIPDescription.Text = ChangeLanguageForText("Provide the IP Address where the Server Service is running.")
            lnkForgotPassword.Text = ChangeLanguageForText("Forgot Password")
            lblOR.Text = ChangeLanguageForText("OR")
            lblWindowsLogin.Text = ChangeLanguageForText("Windows Authentication")
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub frmViewLog_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        If e.KeyCode = Keys.Escape Then
            e.Handled = True
            ' Disposing rather than closing still raises Disposed, which frmLogin_FormClosed also
            ' handles, so handler removal runs either way.
            Dispose(True)
        End If
    End Sub

    ''' <summary>
    ''' Handles both FormClosed and Disposed so cleanup runs whether the form is closed normally or
    ''' disposed directly by the Escape key.
    ''' </summary>
    Private Sub frmLogin_FormClosed(sender As Object, e As EventArgs) Handles Me.FormClosed, Me.Disposed
        RemoveHandlers()
        toolLink.Dispose()
    End Sub

    Private Sub frmLogin_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' The server-panel help icon is kept only when HaveProductName is true; ReplaceStatus
            ' applies the same condition to the other help icons.
            If Not HaveProductName() Then
                picTestServerHelp.Visible = False
            End If
            ChangeLanguage()
            AddHandlers()

            SetTemplateColor()

            ' The second server box starts collapsed; picServer toggles it and IsValidServerIP
            ' reopens it when it is empty.
            ToggleServerIP2(False)

            Dim toolServer As New ToolTip
            toolServer.SetToolTip(picServer, ChangeLanguageForText("Server IP Address/Host Name"))
            Dim config As ConfigOpt = ConfigHelper.Read()
            ' An empty LinkserverIP means no server has been chosen yet, so a UDP search starts
            ' and the server-entry panel is shown instead of the user panel.
            If String.IsNullOrEmpty(config.LinkserverIP) Then
                FindServerIP()

                ToggleUserPanel(False)

                stxtServerIP.TBox.Focus()
            Else
                ChangeServerImage()
                ' The user panel's server box gets LinkserverIPs, the full address text, while
                ' LinkserverIP only decides which branch runs.
                SetServerIP2(config.LinkserverIPs)
                Dim username As String = RegistryHelper.GetValue("Security", RegistryKeyword.LinkserverUsername)
                If Not String.IsNullOrEmpty(username) Then
                    stxtUsername.TBox.Text = username
                    ' Real text is present, so the box is switched from the watermark color to the
                    ' normal text color.
                    stxtUsername.TBox.ForeColor = Template.STYLE_CONTROL_FORE_COLOR
                End If
                ' A missing registry value reads as False, so the box starts unchecked.
                If RegistryHelper.GetValue("Security", RegistryKeyword.SavePassword, False) Then
                    chkPassword.Checked = True
                    Dim password As String = RegistryHelper.GetValue("Security", RegistryKeyword.LinkserverPassword)
                    If Not String.IsNullOrEmpty(password) Then
                        ' The stored value is unprotected for the current user before being placed
                        ' in the real password box.
                        stxtPassw.TBox.Text = Func.UnprotectForUser(password, "ENCRYPTION_KEY_PLACEHOLDER")
                        ' Auto-connect happens only when frmMain's server label tag is empty or
                        ' "SS"; the Return skips hiding the password box and focusing the name box
                        ' below.
                        If frmMain.lblServer.Tag = "" OrElse frmMain.lblServer.Tag = "SS" Then
                            ExClient.Client().ManualConnect = True
                            ServerConnect()
                            Return
                        End If
                    End If
                Else
                    chkPassword.Checked = False
                End If

                lnkForgotPassword.Visible = RegistryHelper.GetShowForgotPassword()
                ' Hiding the real password box leaves the shadow box with its watermark;
                ' txtShadowPassw_GotFocus swaps them back when the user clicks in.
                stxtPassw.Visible = False
                stxtUsername.TBox.Focus()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub SetTemplateColor()
        Me.SuspendLayout()
        Try
            Me.BackColor = Template.LEFT_BG_COLOR

            pnlForgotPassword.BackColor = Template.LEFT_BG_COLOR
            pnlLogin.BackColor = Template.LEFT_BG_COLOR
            pnlServerIP.BackColor = Template.LEFT_BG_COLOR
            pnlSignin.BackColor = Template.LEFT_BG_COLOR
            pnlSigninTop.BackColor = Template.LEFT_BG_COLOR
            pnlUserDetail.BackColor = Template.LEFT_BG_COLOR

            chkPassword.ForeColor = Template.CONTROL_CAPTION_COLOR
            lnkForgotPassword.LinkColor = Template.LINK_FORE_COLOR
            lblTitle.ForeColor = Template.HEADER_FORE_COLOR3
            lblLogin.BackColor = Template.STYLE_CONTROL_LEFT_BG_COLOR
            lblOR.ForeColor = Template.HEADER_FORE_COLOR3

            stxtUsername.SetThemeColor()
            stxtPassw.SetThemeColor()
            stxtShadowPassw.SetThemeColor()
            stxtServerIP.SetThemeColor()
            stxtServerIP2.SetThemeColor()

            lblIPDescription.ForeColor = Template.LIGHT_COLOR
            lblLinkserver.ForeColor = Template.HEADER_FORE_COLOR3
            stxtServerIP.SetThemeColor()
            lblContinue.BackColor = Template.STYLE_CONTROL_LEFT_BG_COLOR
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        ' ResumeLayout sits outside the Try so layout resumes even if a color assignment throws.
        Me.ResumeLayout()
    End Sub

    Private Sub SetServerIP2(ip As String)
        stxtServerIP2.TBox.Text = ip
        ' An empty ip leaves the fore color unchanged, so the watermark color stays.
        If Not String.IsNullOrEmpty(ip) Then
            stxtServerIP2.TBox.ForeColor = Template.STYLE_CONTROL_FORE_COLOR
        End If
    End Sub

    ''' <summary>
    ''' Validates the input, disables the inputs and resolves the final name, password and server
    ''' details through ConfigHelper.Read. It then pushes those values into the shared client and
    ''' calls Connect. Nothing in this method re-enables the controls; EnableControls is public for
    ''' that.
    ''' </summary>
    Public Sub ServerConnect()
        Try
            picHelp.Visible = False
            If ValideteLogin() Then
                EnableControls(False)
                Dim config As ConfigOpt = ConfigHelper.Read(stxtUsername.TBox.Text, stxtPassw.TBox.Text, stxtServerIP2.TBox.Text)
                ' The boxes are overwritten with what ConfigHelper.Read returned, so those values
                ' are both shown and sent to the client.
                stxtUsername.TBox.Text = config.UserName
                stxtPassw.TBox.Text = config.Password
                ' The address is saved to the registry and config before connecting, so it is kept
                ' even if the connection then fails.
                RegistryHelper.SetValue("Security", RegistryKeyword.LinkserverIP, stxtServerIP2.TBox.Text)
                ConfigHelper.Save(stxtServerIP2.TBox.Text)
                ' The save-password flag is written on every attempt. Only this path sets it True,
                ' while unchecking the box clears it at once in chkPassword_CheckedChanged.
                If chkPassword.Checked Then
                    RegistryHelper.SetValue("Security", RegistryKeyword.SavePassword, True)
                Else
                    RegistryHelper.SetValue("Security", RegistryKeyword.SavePassword, False)
                End If
                ExClient.Client().ServerIPs = config.LinkserverIPs
                ExClient.Client().ServerIP = config.LinkserverIP
                ExClient.Client().ServerPort = config.LinkserverPort
                ExClient.Client().Username = stxtUsername.TBox.Text
                ' IsWinAuth was set just before by lblLogin_Click or lblWindowsLogin_Click, so the
                ' mode actually used is recorded.
                RegistryHelper.SetValue("Security", RegistryKeyword.WinAuth, ExClient.Client().IsWinAuth)
                ' Without a display name, the user name is shown on the main form instead.
                If String.IsNullOrEmpty(ExClient.Client().Displayname) Then
                    ExClient.Client().Displayname = ExClient.Client().Username
                    frmMain.lblUsername.Text = ExClient.Client().Displayname
                End If
                ExClient.Client().Password = stxtPassw.TBox.Text
                ExClient.Client().Connect()
                ' The status is set after Connect returns.
                ChangeStatus(ChangeLanguageForText("Connecting") & "...")
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try



    End Sub

    ''' <summary>
    ''' Windows authentication skips the name and password checks, while the server address is
    ''' checked in every mode. The checks stop at the first failure so only one alert is shown. A
    ''' name equal to the literal "User Name", the English watermark, counts as empty.
    ''' </summary>
    Private Function ValideteLogin() As Boolean
        Dim result As Boolean = True
        If Not ExClient.Client().IsWinAuth Then
            If stxtUsername.TBox.Text.Trim().Equals("") OrElse stxtUsername.TBox.Text.Equals("User Name") Then
                ChangeStatus(ChangeLanguageForText("User Name is required!"), Template.ALERT_COLOR)
                stxtUsername.TBox.Focus()
                result = False
            End If
            If result AndAlso String.IsNullOrEmpty(stxtPassw.TBox.Text.Trim()) Then
                ChangeStatus(ChangeLanguageForText("Password is required!"), Template.ALERT_COLOR)
                ' Focusing the shadow box fires its GotFocus swap, which reveals the real password
                ' box; that box is then focused directly.
                stxtShadowPassw.TBox.Focus()
                stxtPassw.TBox.Focus()
                result = False
            End If
        End If
        If result AndAlso (Not IsValidServerIP()) Then : result = False : End If
        Return result
    End Function

    ''' <summary>
    ''' Also used by the forgot-password link. Empty text or the English watermark fails, and the
    ''' collapsed box is expanded so the user sees which field to fill.
    ''' </summary>
    Private Function IsValidServerIP() As Boolean
        Dim result As Boolean = True
        If stxtServerIP2.TBox.Text.Trim().Equals("") OrElse stxtServerIP2.TBox.Text.Equals("Server IP Address/Host Name") Then
            ChangeStatus(ChangeLanguageForText("Server IP Address/Host Name!"), Template.ALERT_COLOR)
            If Not stxtServerIP2.Visible Then
                ToggleServerIP2(True)
            End If
            stxtServerIP2.TBox.Focus()
            result = False
        End If
        Return result
    End Function

    Private Sub lblLogin_Click(sender As Object, e As EventArgs) Handles lblLogin.Click
        ' Selects name-and-password mode before the shared login path; lblWindowsLogin_Click sets
        ' the opposite.
        ExClient.Client().IsWinAuth = False
        OnLogin()
    End Sub

    Private Sub OnLogin()
        Try
            frmMain.ShowRetryIcon(False)
            ' ManualConnect is set on the shared client for sign-ins started from this form, as
            ' Load does for its automatic sign-in.
            ExClient.Client().ManualConnect = True
            ServerConnect()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Status defaults to empty, so a call with only the flag clears the status label.
    ''' </summary>
    Public Sub EnableControls(isEnable As Boolean, Optional status As String = "", Optional isAlertColor As Boolean = False)
        stxtUsername.TBox.Enabled = isEnable
        stxtPassw.TBox.Enabled = isEnable
        stxtShadowPassw.TBox.Enabled = isEnable
        stxtServerIP2.TBox.Enabled = isEnable
        chkPassword.Enabled = isEnable
        lblLogin.Enabled = isEnable
        lnkForgotPassword.Enabled = isEnable
        lblWindowsLogin.Enabled = isEnable
        If isAlertColor Then
            ChangeStatus(status, Template.ALERT_COLOR)
        Else
            ChangeStatus(status)
        End If
    End Sub

    Public Sub ChangeStatus(status As String)
        ChangeStatus(status, Template.STATUS_COLOR)
    End Sub

    Public Sub ChangeStatus(status As String, clr As Color)
        lblStatus.Text = ReplaceStatus(status)
        lblStatus.ForeColor = clr
    End Sub

    ''' <summary>
    ''' Only the text "connectionrefused", in any letter case, is replaced. For example
    ''' "ConnectionRefused" becomes the translated failure message and, when HaveProductName is
    ''' true, shows picHelp on the user panel or picTestHelp on the server panel. Any other text,
    ''' including empty, passes through unchanged.
    ''' </summary>
    Private Function ReplaceStatus(status As String) As String
        If Not String.IsNullOrEmpty(status) AndAlso status.ToLower().Equals("connectionrefused") Then
            status = ChangeLanguageForText("Connection to Server has failed")
            If HaveProductName() Then
                If pnlUserDetail.Visible Then
                    picHelp.Visible = True
                Else
                    picTestHelp.Visible = True
                End If

            End If
        End If
        Return status
    End Function

    ''' <summary>
    ''' The shadow box only shows the watermark; focusing it hides it and moves the caret into the
    ''' real password box.
    ''' </summary>
    Private Sub txtShadowPassw_GotFocus(sender As Object, e As EventArgs)
        stxtPassw.Visible = True
        stxtShadowPassw.Visible = False
        stxtPassw.TBox.Focus()
    End Sub

    Private Sub txtPassword_LostFocus(sender As Object, e As EventArgs)
        ' The shadow box comes back only if the real box was left empty, so a typed password stays
        ' visible as entered.
        If String.IsNullOrEmpty(stxtPassw.TBox.Text) Then
            stxtPassw.Visible = False
            stxtShadowPassw.Visible = True
        End If
    End Sub

    Private Sub TextBox_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs)
        ' Enter starts the plain sign-in; Escape is only marked handled.
        If e.KeyChar = Convert.ToChar(Keys.Enter) Then
            lblLogin_Click(Nothing, Nothing)
            e.Handled = True
        ElseIf e.KeyChar = Convert.ToChar(Keys.Escape) Then
            e.Handled = True
        End If
    End Sub

    Private Sub chkPassword_CheckedChanged(sender As Object, e As EventArgs) Handles chkPassword.CheckedChanged
        ' Only unchecking is saved immediately; a checked box is saved by ServerConnect on the
        ' next sign-in.
        If Not chkPassword.Checked Then
            RegistryHelper.SetValue("Security", RegistryKeyword.SavePassword, chkPassword.Checked)
        End If
    End Sub

    Private Sub lblContinue_Click(sender As Object, e As EventArgs) Handles lblContinue.Click
        CheckServerConnection()
    End Sub

    Private Sub CheckServerConnection()
        Try
            picTestHelp.Visible = False
            Dim serverIP As String = stxtServerIP.TBox.Text
            Dim serverWOPort As String = String.Empty
            Dim serverPort As Integer = 14121
            Dim items As String() = serverIP.Split(":"c)
            serverWOPort = items(0)
            If items.Length = 2 Then
                serverPort = items(1)
            ElseIf items.Length > 2 Then
                If serverIP.Contains("]") Then
                    serverPort = items(items.Length - 1)
                    serverWOPort = String.Join(":", items, 0, items.Length - 1)
                Else
                    serverWOPort = serverIP
                End If
            End If
            ' A separate test client is used here, not the shared ExClient. Its results return
            ' through OnServerStatusChange, and Continue stays disabled until a state re-enables
            ' it.
            Dim client As New OM.Client.XMPPClient
            client.IsTestConnection = True
            client.ServerIPs = serverIP
            client.ServerIP = serverWOPort
            client.ServerPort = serverPort
            AddHandler client.ServerStatusChange, AddressOf OnServerStatusChange
            ShowTextConnectionStatus("")
            ToggleNextButton(False)
            client.Connect()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnServerStatusChange(sender As Object, s As ConnectionState, details As String)
        Try
            ' BeginInvoke queues the handling onto the form's UI thread before any control is
            ' touched, without blocking the client that raised the event.
            BeginInvoke(New MethodInvoker(Sub() ServerStatusChange(sender, s, details)))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ServerStatusChange(sender As Object, s As ConnectionState, details As String)
        Try
            ' Refused re-enables Continue and shows the translated failure. Authenticated saves
            ' the address to the registry and config and switches to the user panel. Closed leaves
            ' Continue disabled, and every other state re-enables it.
            Select Case s
                Case ConnectionState.ConnectionRefused
                    ToggleNextButton(True)
                    ShowTextConnectionStatus(details)
                Case ConnectionState.Authenticated
                    RegistryHelper.SetValue("Security", RegistryKeyword.LinkserverIP, stxtServerIP.TBox.Text)
                    ConfigHelper.Save(stxtServerIP.TBox.Text)
                    ToggleNextButton(True)
                    ToggleUserPanel(True)
                Case ConnectionState.Closed
                Case Else
                    ToggleNextButton(True)
            End Select
        Catch ex As Exception
            ShowTextConnectionStatus(ex.Message)
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ShowTextConnectionStatus(details As String)
        lblTestStatus.Text = ReplaceStatus(details)
    End Sub

    Private Sub ToggleNextButton(val As Boolean)
        lblContinue.Enabled = val
    End Sub

    ''' <summary>
    ''' The server panel and the user panel are always opposite. When the user panel is shown, the
    ''' tested address is copied into the sign-in server box and that box is collapsed. The main
    ''' form's server image then follows the visible panel.
    ''' </summary>
    Private Sub ToggleUserPanel(val As Boolean)
        pnlServerIP.Visible = Not val
        pnlUserDetail.Visible = val
        If val Then
            SetServerIP2(stxtServerIP.TBox.Text)
            ToggleServerIP2(False)
        End If
        ChangeServerImage()
    End Sub

    Private Sub ChangeServerImage()
        ' The main form shows the authenticated image while the user panel is visible and the
        ' offline image otherwise.
        If pnlUserDetail.Visible Then
            frmMain.ChangeServerImage(ConnectionState.Authenticated)
        Else
            frmMain.ChangeServerImage(ConnectionState.OFFLINE)
        End If
    End Sub

    Private Sub txtServerIP_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            lblContinue_Click(Nothing, Nothing)
            ' SuppressKeyPress keeps the Enter key from reaching the text box after Continue runs.
            e.SuppressKeyPress = True
        End If
    End Sub

    ''' <summary>
    ''' Shared by the name, both password boxes, the second server box and the checkbox, so Enter in
    ''' any of them signs in with a name and password.
    ''' </summary>
    Private Sub ServerConnect_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            lblLogin_Click(Nothing, Nothing)
            e.SuppressKeyPress = True
        End If
    End Sub

    Private Sub chkPassword_KeyDown(sender As Object, e As KeyEventArgs) Handles chkPassword.KeyDown
        ServerConnect_KeyDown(sender, e)
    End Sub

    Private Sub picServer_Click(sender As Object, e As EventArgs) Handles picServer.Click
        ' Toggles the collapsible server box and focuses it only when it has just been opened.
        ToggleServerIP2(Not stxtServerIP2.Visible)
        If stxtServerIP2.Visible Then
            stxtServerIP2.Focus()
        End If
    End Sub

    Private Sub ToggleServerIP2(val As Boolean)
        ' Visible gives a panel height of 156; hidden gives 156 minus the box height minus 7, so a
        ' 30-pixel box gives 119.
        stxtServerIP2.Visible = val
        If val Then
            pnlSigninTop.Height = 156
        Else
            pnlSigninTop.Height = 156 - stxtServerIP2.Height - 7
        End If
    End Sub

    Private Sub picTestServerHelp_Click(sender As Object, e As EventArgs) Handles picTestServerHelp.Click
        ' Opens the help page with the system's default handler.
        System.Diagnostics.Process.Start("https://help.example/")
    End Sub

    Private Sub picHelp_Click(sender As Object, e As EventArgs) Handles picHelp.Click, picTestHelp.Click
        System.Diagnostics.Process.Start("https://help.example/")
    End Sub

    Private Sub picHelp_MouseMove(sender As Object, e As MouseEventArgs) Handles picHelp.MouseMove, picTestHelp.MouseMove, picTestServerHelp.MouseMove
        Try
            ' The tooltip is set on whichever help picture raised the event, so one ToolTip serves
            ' all three.
            toolLink.SetToolTip(sender, ChangeLanguageForText("Help"))
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Hands UDPConnection the IAMLINKSERVER message type and a callback; received data comes back
    ''' through ProcessUDPMessage.
    ''' </summary>
    Private Sub FindServerIP()
        Try
            Dim udpc As New UDPConnection
            udpc.Connect(MessageType.IAMLINKSERVER, AddressOf ProcessUDPMessage)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ProcessUDPMessage(sender As UDPConnection, dataArgs As UDPReceivedDataArgs)
        Try
            ' Moves handling to the UI thread before touching controls, using the overload below.
            BeginInvoke(New MethodInvoker(Sub() ProcessUDPMessage(dataArgs)))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub ProcessUDPMessage(dataArgs As UDPReceivedDataArgs)
        Try
            If dataArgs.RemoteIpEndPoint IsNot Nothing Then
                ' Once the server panel is hidden, after an earlier reply or a successful test,
                ' further replies are ignored, so the first one handled wins.
                If Not pnlServerIP.Visible Then : Return : End If
                ' Only the sender's address is used; no port is taken from the reply.
                stxtServerIP.TBox.Text = dataArgs.RemoteIpEndPoint.Address.ToString()
                RegistryHelper.SetValue("Security", RegistryKeyword.LinkserverIP, stxtServerIP.TBox.Text)
                ConfigHelper.Save(stxtServerIP.TBox.Text)
                ToggleUserPanel(True)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblForgotPassword_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkForgotPassword.LinkClicked
        ' Needs a valid server address first. The user panel is then swapped for the
        ' forgot-password panel, and any earlier embedded form is removed before a new one is
        ' made.
        If Not IsValidServerIP() Then : Return : End If
        ToggleForgotPasswrodPanel(True)
        DisposeForgotPassword()
        Dim f As New ForgotPassword(stxtServerIP2.TBox.Text)
        Try
            ' TopLevel must be False before the form can be added to a panel as a child control
            ' filling it.
            f.TopLevel = False
            f.Dock = DockStyle.Fill
            f.Show()
            ' Closing the embedded form empties the panel and restores the user panel.
            AddHandler f.FormClosed, Sub() OnForgotPasswordClosed()
            pnlForgotPassword.Controls.Add(f)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub OnForgotPasswordClosed()
        pnlForgotPassword.Controls.Clear()
        ToggleForgotPasswrodPanel(False)
    End Sub

    ''' <summary>
    ''' Closes any embedded ForgotPassword form, disposes each child and then empties the panel's
    ''' control collection.
    ''' </summary>
    Private Sub DisposeForgotPassword()
        For Each ctrl As Control In pnlForgotPassword.Controls
            If ctrl.GetType().Equals(GetType(ForgotPassword)) Then
                CType(ctrl, ForgotPassword).Close()
            End If
            ctrl.Dispose()
        Next
        pnlForgotPassword.Controls.Clear()
    End Sub

    Private Sub ToggleForgotPasswrodPanel(val As Boolean)
        pnlForgotPassword.Visible = val
        ' The forgot-password panel and the user panel are always opposite.
        pnlUserDetail.Visible = Not val
    End Sub

    ''' <summary>
    ''' Queries the server's web API with type=adenabled and shows the Windows sign-in panel only
    ''' when the call succeeds and the JSON reports success. A failed response, a false flag or any
    ''' exception leaves result False, which hides the panel. The requests wait synchronously
    ''' through .Result.
    ''' </summary>
    Private Sub CheckAdEnabled()
        Dim result As Boolean
        Try
            Dim requestUrl As String = GetWebApiUrl(IPRangeHelper.GetValidIP(stxtServerIP2.TBox.Text))
            Using client As New HttpClient()
                Dim url As String = [String].Format("{0}?type=adenabled&arg1=", requestUrl)
                Dim respone As HttpResponseMessage = client.GetAsync(url).Result
                If respone.IsSuccessStatusCode Then
                    Dim json As String = respone.Content.ReadAsStringAsync().Result
                    Dim obj As ForgotPasswordResponse = JsonConvert.DeserializeObject(Of ForgotPasswordResponse)(json)
                    If obj.success Then
                        result = True
                    End If
                Else
                    ' A non-success HTTP response shows its reason phrase as an alert; the panel
                    ' is still hidden.
                    ChangeStatus(respone.ReasonPhrase, Template.ALERT_COLOR)
                End If
            End Using
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        ToggleWindowsLoginPanel(result)
    End Sub

    Private Sub ToggleWindowsLoginPanel(val As Boolean)
        Try
            pnlWindowsAuthentication.Visible = val
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblWindowsLogin_Click(sender As Object, e As EventArgs) Handles lblWindowsLogin.Click
        Try
            ' Selects Windows authentication, which makes ValideteLogin skip the name and password
            ' checks.
            ExClient.Client().IsWinAuth = True
            OnLogin()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Attached in code because they target the inner TBox of the custom boxes. Each one is
    ''' mirrored in RemoveHandlers, which matters most for Template.OnThemeChange: that event
    ''' belongs to Template rather than to this form's controls.
    ''' </summary>
    Private Sub AddHandlers()
        Try
            AddHandler stxtServerIP.TBox.KeyDown, AddressOf txtServerIP_KeyDown
            AddHandler stxtShadowPassw.TBox.GotFocus, AddressOf txtShadowPassw_GotFocus
            AddHandler stxtPassw.TBox.LostFocus, AddressOf txtPassword_LostFocus
            AddHandler stxtUsername.TBox.KeyDown, AddressOf ServerConnect_KeyDown
            AddHandler stxtShadowPassw.TBox.KeyDown, AddressOf ServerConnect_KeyDown
            AddHandler stxtPassw.TBox.KeyDown, AddressOf ServerConnect_KeyDown
            AddHandler stxtServerIP2.TBox.KeyDown, AddressOf ServerConnect_KeyDown

            AddHandler Template.OnThemeChange, AddressOf OnThemeChange
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub RemoveHandlers()
        Try
            RemoveHandler stxtServerIP.TBox.KeyDown, AddressOf txtServerIP_KeyDown
            RemoveHandler stxtShadowPassw.TBox.GotFocus, AddressOf txtShadowPassw_GotFocus
            RemoveHandler stxtPassw.TBox.LostFocus, AddressOf txtPassword_LostFocus
            RemoveHandler stxtUsername.TBox.KeyDown, AddressOf ServerConnect_KeyDown
            RemoveHandler stxtShadowPassw.TBox.KeyDown, AddressOf ServerConnect_KeyDown
            RemoveHandler stxtPassw.TBox.KeyDown, AddressOf ServerConnect_KeyDown
            RemoveHandler stxtServerIP2.TBox.KeyDown, AddressOf ServerConnect_KeyDown

            RemoveHandler Template.OnThemeChange, AddressOf OnThemeChange
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Re-applies all theme colors when Template raises its theme change.
    ''' </summary>
    Private Sub OnThemeChange()
        Try
            SetTemplateColor()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class
