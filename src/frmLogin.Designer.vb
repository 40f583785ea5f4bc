<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLogin
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnlLogin = New System.Windows.Forms.Panel()
        Me.pnlUserDetail = New System.Windows.Forms.Panel()
        Me.pnlSignin = New System.Windows.Forms.Panel()
        Me.lnkForgotPassword = New System.Windows.Forms.LinkLabel()
        Me.picHelp = New System.Windows.Forms.PictureBox()
        Me.chkPassword = New System.Windows.Forms.CheckBox()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.picServer = New System.Windows.Forms.PictureBox()
        Me.lblLogin = New System.Windows.Forms.Label()
        Me.pnlSigninTop = New System.Windows.Forms.Panel()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.pnlForgotPassword = New System.Windows.Forms.Panel()
        Me.pnlServerIP = New System.Windows.Forms.Panel()
        Me.picTestServerHelp = New System.Windows.Forms.PictureBox()
        Me.picTestHelp = New System.Windows.Forms.PictureBox()
        Me.lblContinue = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.lblIPDescription = New System.Windows.Forms.Label()
        Me.lblTestStatus = New System.Windows.Forms.Label()
        Me.lblLinkserver = New System.Windows.Forms.Label()
        Me.pnlWindowsAuthentication = New System.Windows.Forms.Panel()
        Me.lblOR = New System.Windows.Forms.Label()
        Me.lblWindowsLogin = New System.Windows.Forms.Label()
        Me.pnlStatus = New System.Windows.Forms.Panel()
        Me.pnlSigninButton = New System.Windows.Forms.Panel()
        Me.stxtServerIP2 = New OM.Common.StyleTextBox()
        Me.stxtUsername = New OM.Common.StyleTextBox()
        Me.stxtShadowPassw = New OM.Common.StyleTextBox()
        Me.stxtPassw = New OM.Common.StyleTextBox()
        Me.stxtServerIP = New OM.Common.StyleTextBox()
        Me.pnlLogin.SuspendLayout()
        Me.pnlUserDetail.SuspendLayout()
        Me.pnlSignin.SuspendLayout()
        CType(Me.picHelp, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picServer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlSigninTop.SuspendLayout()
        Me.pnlServerIP.SuspendLayout()
        CType(Me.picTestServerHelp, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picTestHelp, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlWindowsAuthentication.SuspendLayout()
        Me.pnlStatus.SuspendLayout()
        Me.pnlSigninButton.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlLogin
        '
        Me.pnlLogin.BackColor = System.Drawing.Color.White
        Me.pnlLogin.Controls.Add(Me.pnlUserDetail)
        Me.pnlLogin.Controls.Add(Me.pnlForgotPassword)
        Me.pnlLogin.Controls.Add(Me.pnlServerIP)
        Me.pnlLogin.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlLogin.Location = New System.Drawing.Point(0, 0)
        Me.pnlLogin.Name = "pnlLogin"
        Me.pnlLogin.Size = New System.Drawing.Size(290, 480)
        Me.pnlLogin.TabIndex = 0
        '
        'pnlUserDetail
        '
        Me.pnlUserDetail.BackColor = System.Drawing.Color.White
        Me.pnlUserDetail.Controls.Add(Me.pnlSignin)
        Me.pnlUserDetail.Controls.Add(Me.pnlSigninTop)
        Me.pnlUserDetail.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlUserDetail.Location = New System.Drawing.Point(0, 0)
        Me.pnlUserDetail.Name = "pnlUserDetail"
        Me.pnlUserDetail.Size = New System.Drawing.Size(290, 480)
        Me.pnlUserDetail.TabIndex = 1
        '
        'pnlSignin
        '
        Me.pnlSignin.BackColor = System.Drawing.Color.White
        Me.pnlSignin.Controls.Add(Me.pnlStatus)
        Me.pnlSignin.Controls.Add(Me.pnlWindowsAuthentication)
        Me.pnlSignin.Controls.Add(Me.pnlSigninButton)
        Me.pnlSignin.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlSignin.Location = New System.Drawing.Point(0, 156)
        Me.pnlSignin.Name = "pnlSignin"
        Me.pnlSignin.Size = New System.Drawing.Size(290, 257)
        Me.pnlSignin.TabIndex = 97
        '
        'lnkForgotPassword
        '
        Me.lnkForgotPassword.AutoSize = True
        Me.lnkForgotPassword.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkForgotPassword.Location = New System.Drawing.Point(11, 42)
        Me.lnkForgotPassword.Name = "lnkForgotPassword"
        Me.lnkForgotPassword.Size = New System.Drawing.Size(94, 13)
        Me.lnkForgotPassword.TabIndex = 95
        Me.lnkForgotPassword.TabStop = True
        Me.lnkForgotPassword.Text = "Forgot Password"
        '
        'picHelp
        '
        Me.picHelp.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picHelp.Image = My.Resources.Resources.help_16_2
        Me.picHelp.Location = New System.Drawing.Point(13, 34)
        Me.picHelp.Name = "picHelp"
        Me.picHelp.Size = New System.Drawing.Size(16, 16)
        Me.picHelp.TabIndex = 94
        Me.picHelp.TabStop = False
        Me.picHelp.Tag = ""
        Me.picHelp.Visible = False
        '
        'chkPassword
        '
        Me.chkPassword.AutoSize = True
        Me.chkPassword.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkPassword.Location = New System.Drawing.Point(13, 5)
        Me.chkPassword.Name = "chkPassword"
        Me.chkPassword.Size = New System.Drawing.Size(136, 21)
        Me.chkPassword.TabIndex = 5
        Me.chkPassword.Text = "Keep me signed in"
        Me.chkPassword.UseVisualStyleBackColor = True
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.ForeColor = System.Drawing.Color.DimGray
        Me.lblStatus.Location = New System.Drawing.Point(10, 7)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(0, 15)
        Me.lblStatus.TabIndex = 13
        '
        'picServer
        '
        Me.picServer.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picServer.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picServer.Image = My.Resources.Resources.ls_s
        Me.picServer.Location = New System.Drawing.Point(259, 8)
        Me.picServer.Name = "picServer"
        Me.picServer.Size = New System.Drawing.Size(18, 18)
        Me.picServer.TabIndex = 93
        Me.picServer.TabStop = False
        Me.picServer.Tag = ""
        '
        'lblLogin
        '
        Me.lblLogin.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblLogin.AutoSize = True
        Me.lblLogin.BackColor = System.Drawing.Color.FromArgb(CType(CType(66, Byte), Integer), CType(CType(139, Byte), Integer), CType(CType(202, Byte), Integer))
        Me.lblLogin.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLogin.ForeColor = System.Drawing.Color.White
        Me.lblLogin.Location = New System.Drawing.Point(213, 42)
        Me.lblLogin.Name = "lblLogin"
        Me.lblLogin.Padding = New System.Windows.Forms.Padding(7)
        Me.lblLogin.Size = New System.Drawing.Size(61, 31)
        Me.lblLogin.TabIndex = 6
        Me.lblLogin.Text = "Sign in"
        Me.lblLogin.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlSigninTop
        '
        Me.pnlSigninTop.Controls.Add(Me.lblTitle)
        Me.pnlSigninTop.Controls.Add(Me.stxtServerIP2)
        Me.pnlSigninTop.Controls.Add(Me.stxtUsername)
        Me.pnlSigninTop.Controls.Add(Me.stxtShadowPassw)
        Me.pnlSigninTop.Controls.Add(Me.stxtPassw)
        Me.pnlSigninTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlSigninTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlSigninTop.Name = "pnlSigninTop"
        Me.pnlSigninTop.Size = New System.Drawing.Size(290, 156)
        Me.pnlSigninTop.TabIndex = 15
        '
        'lblTitle
        '
        Me.lblTitle.AutoEllipsis = True
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font("Segoe UI", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.lblTitle.Location = New System.Drawing.Point(10, 13)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(70, 25)
        Me.lblTitle.TabIndex = 14
        Me.lblTitle.Text = "Sign In"
        '
        'pnlForgotPassword
        '
        Me.pnlForgotPassword.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlForgotPassword.Location = New System.Drawing.Point(0, 0)
        Me.pnlForgotPassword.Name = "pnlForgotPassword"
        Me.pnlForgotPassword.Padding = New System.Windows.Forms.Padding(8, 7, 6, 7)
        Me.pnlForgotPassword.Size = New System.Drawing.Size(290, 480)
        Me.pnlForgotPassword.TabIndex = 98
        Me.pnlForgotPassword.Visible = False
        '
        'pnlServerIP
        '
        Me.pnlServerIP.Controls.Add(Me.picTestServerHelp)
        Me.pnlServerIP.Controls.Add(Me.picTestHelp)
        Me.pnlServerIP.Controls.Add(Me.lblContinue)
        Me.pnlServerIP.Controls.Add(Me.stxtServerIP)
        Me.pnlServerIP.Controls.Add(Me.PictureBox1)
        Me.pnlServerIP.Controls.Add(Me.lblIPDescription)
        Me.pnlServerIP.Controls.Add(Me.lblTestStatus)
        Me.pnlServerIP.Controls.Add(Me.lblLinkserver)
        Me.pnlServerIP.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlServerIP.Location = New System.Drawing.Point(0, 0)
        Me.pnlServerIP.Name = "pnlServerIP"
        Me.pnlServerIP.Size = New System.Drawing.Size(290, 480)
        Me.pnlServerIP.TabIndex = 15
        Me.pnlServerIP.Visible = False
        '
        'picTestServerHelp
        '
        Me.picTestServerHelp.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picTestServerHelp.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picTestServerHelp.Image = My.Resources.Resources.help_16_2
        Me.picTestServerHelp.Location = New System.Drawing.Point(239, 149)
        Me.picTestServerHelp.Name = "picTestServerHelp"
        Me.picTestServerHelp.Size = New System.Drawing.Size(16, 16)
        Me.picTestServerHelp.TabIndex = 93
        Me.picTestServerHelp.TabStop = False
        Me.picTestServerHelp.Tag = ""
        '
        'picTestHelp
        '
        Me.picTestHelp.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picTestHelp.Image = My.Resources.Resources.help_16_2
        Me.picTestHelp.Location = New System.Drawing.Point(17, 319)
        Me.picTestHelp.Name = "picTestHelp"
        Me.picTestHelp.Size = New System.Drawing.Size(16, 16)
        Me.picTestHelp.TabIndex = 92
        Me.picTestHelp.TabStop = False
        Me.picTestHelp.Tag = ""
        Me.picTestHelp.Visible = False
        '
        'lblContinue
        '
        Me.lblContinue.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblContinue.AutoSize = True
        Me.lblContinue.BackColor = System.Drawing.Color.FromArgb(CType(CType(66, Byte), Integer), CType(CType(139, Byte), Integer), CType(CType(202, Byte), Integer))
        Me.lblContinue.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblContinue.ForeColor = System.Drawing.Color.White
        Me.lblContinue.Location = New System.Drawing.Point(202, 237)
        Me.lblContinue.Name = "lblContinue"
        Me.lblContinue.Padding = New System.Windows.Forms.Padding(7)
        Me.lblContinue.Size = New System.Drawing.Size(73, 31)
        Me.lblContinue.TabIndex = 88
        Me.lblContinue.Text = "Continue"
        Me.lblContinue.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'PictureBox1
        '
        Me.PictureBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PictureBox1.Image = My.Resources.Resources.ls_38
        Me.PictureBox1.Location = New System.Drawing.Point(119, 76)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(41, 38)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.PictureBox1.TabIndex = 16
        Me.PictureBox1.TabStop = False
        '
        'lblIPDescription
        '
        Me.lblIPDescription.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblIPDescription.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblIPDescription.ForeColor = System.Drawing.Color.DimGray
        Me.lblIPDescription.Location = New System.Drawing.Point(15, 122)
        Me.lblIPDescription.Name = "lblIPDescription"
        Me.lblIPDescription.Size = New System.Drawing.Size(260, 46)
        Me.lblIPDescription.TabIndex = 15
        Me.lblIPDescription.Text = "Provide the IP Address where the Server Service is running. "
        Me.lblIPDescription.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblTestStatus
        '
        Me.lblTestStatus.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTestStatus.AutoSize = True
        Me.lblTestStatus.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTestStatus.ForeColor = System.Drawing.Color.Red
        Me.lblTestStatus.Location = New System.Drawing.Point(14, 294)
        Me.lblTestStatus.Name = "lblTestStatus"
        Me.lblTestStatus.Size = New System.Drawing.Size(0, 17)
        Me.lblTestStatus.TabIndex = 14
        '
        'lblLinkserver
        '
        Me.lblLinkserver.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblLinkserver.BackColor = System.Drawing.Color.Transparent
        Me.lblLinkserver.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblLinkserver.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLinkserver.ForeColor = System.Drawing.Color.Black
        Me.lblLinkserver.Location = New System.Drawing.Point(34, 177)
        Me.lblLinkserver.Name = "lblLinkserver"
        Me.lblLinkserver.Size = New System.Drawing.Size(226, 18)
        Me.lblLinkserver.TabIndex = 11
        Me.lblLinkserver.Text = "Server IP Address/Host Name"
        Me.lblLinkserver.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlWindowsAuthentication
        '
        Me.pnlWindowsAuthentication.Controls.Add(Me.lblWindowsLogin)
        Me.pnlWindowsAuthentication.Controls.Add(Me.lblOR)
        Me.pnlWindowsAuthentication.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlWindowsAuthentication.Location = New System.Drawing.Point(0, 91)
        Me.pnlWindowsAuthentication.Name = "pnlWindowsAuthentication"
        Me.pnlWindowsAuthentication.Size = New System.Drawing.Size(290, 77)
        Me.pnlWindowsAuthentication.TabIndex = 98
        Me.pnlWindowsAuthentication.Visible = False
        '
        'lblOR
        '
        Me.lblOR.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblOR.AutoSize = True
        Me.lblOR.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOR.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.lblOR.Location = New System.Drawing.Point(123, 1)
        Me.lblOR.Name = "lblOR"
        Me.lblOR.Size = New System.Drawing.Size(32, 21)
        Me.lblOR.TabIndex = 0
        Me.lblOR.Text = "OR"
        '
        'lblWindowsLogin
        '
        Me.lblWindowsLogin.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblWindowsLogin.AutoSize = True
        Me.lblWindowsLogin.BackColor = System.Drawing.Color.FromArgb(CType(CType(92, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(92, Byte), Integer))
        Me.lblWindowsLogin.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWindowsLogin.ForeColor = System.Drawing.Color.White
        Me.lblWindowsLogin.Location = New System.Drawing.Point(64, 33)
        Me.lblWindowsLogin.Name = "lblWindowsLogin"
        Me.lblWindowsLogin.Padding = New System.Windows.Forms.Padding(7)
        Me.lblWindowsLogin.Size = New System.Drawing.Size(161, 31)
        Me.lblWindowsLogin.TabIndex = 7
        Me.lblWindowsLogin.Text = "Windows Authentication"
        Me.lblWindowsLogin.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlStatus
        '
        Me.pnlStatus.Controls.Add(Me.lblStatus)
        Me.pnlStatus.Controls.Add(Me.picHelp)
        Me.pnlStatus.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlStatus.Location = New System.Drawing.Point(0, 168)
        Me.pnlStatus.Name = "pnlStatus"
        Me.pnlStatus.Size = New System.Drawing.Size(290, 69)
        Me.pnlStatus.TabIndex = 96
        '
        'pnlSigninButton
        '
        Me.pnlSigninButton.Controls.Add(Me.chkPassword)
        Me.pnlSigninButton.Controls.Add(Me.lblLogin)
        Me.pnlSigninButton.Controls.Add(Me.lnkForgotPassword)
        Me.pnlSigninButton.Controls.Add(Me.picServer)
        Me.pnlSigninButton.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlSigninButton.Location = New System.Drawing.Point(0, 0)
        Me.pnlSigninButton.Name = "pnlSigninButton"
        Me.pnlSigninButton.Size = New System.Drawing.Size(290, 91)
        Me.pnlSigninButton.TabIndex = 97
        '
        'stxtServerIP2
        '
        Me.stxtServerIP2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.stxtServerIP2.BackColor = System.Drawing.Color.WhiteSmoke
        Me.stxtServerIP2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.stxtServerIP2.Location = New System.Drawing.Point(14, 122)
        Me.stxtServerIP2.Name = "stxtServerIP2"
        Me.stxtServerIP2.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.stxtServerIP2.Size = New System.Drawing.Size(261, 29)
        Me.stxtServerIP2.TabIndex = 4
        Me.stxtServerIP2.Visible = False
        Me.stxtServerIP2.WaterMarkText = "Server IP Address/Host Name"
        '
        'stxtUsername
        '
        Me.stxtUsername.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.stxtUsername.BackColor = System.Drawing.Color.WhiteSmoke
        Me.stxtUsername.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.stxtUsername.Location = New System.Drawing.Point(14, 50)
        Me.stxtUsername.Name = "stxtUsername"
        Me.stxtUsername.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.stxtUsername.Size = New System.Drawing.Size(261, 29)
        Me.stxtUsername.TabIndex = 1
        Me.stxtUsername.WaterMarkText = "User Name"
        '
        'stxtShadowPassw
        '
        Me.stxtShadowPassw.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.stxtShadowPassw.BackColor = System.Drawing.Color.WhiteSmoke
        Me.stxtShadowPassw.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.stxtShadowPassw.Location = New System.Drawing.Point(14, 86)
        Me.stxtShadowPassw.Name = "stxtShadowPassw"
        Me.stxtShadowPassw.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.stxtShadowPassw.Size = New System.Drawing.Size(261, 29)
        Me.stxtShadowPassw.TabIndex = 2
        Me.stxtShadowPassw.WaterMarkText = "Password"
        '
        'stxtPassw
        '
        Me.stxtPassw.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.stxtPassw.BackColor = System.Drawing.Color.WhiteSmoke
        Me.stxtPassw.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.stxtPassw.Location = New System.Drawing.Point(14, 86)
        Me.stxtPassw.Name = "stxtPassw"
        Me.stxtPassw.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.stxtPassw.Size = New System.Drawing.Size(261, 29)
        Me.stxtPassw.TabIndex = 3
        Me.stxtPassw.WaterMarkText = ""
        '
        'stxtServerIP
        '
        Me.stxtServerIP.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.stxtServerIP.BackColor = System.Drawing.Color.WhiteSmoke
        Me.stxtServerIP.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.stxtServerIP.Location = New System.Drawing.Point(14, 203)
        Me.stxtServerIP.Name = "stxtServerIP"
        Me.stxtServerIP.PasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.stxtServerIP.Size = New System.Drawing.Size(261, 29)
        Me.stxtServerIP.TabIndex = 91
        Me.stxtServerIP.WaterMarkText = ""
        '
        'frmLogin
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(290, 480)
        Me.Controls.Add(Me.pnlLogin)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmLogin"
        Me.Text = "Login"
        Me.pnlLogin.ResumeLayout(False)
        Me.pnlUserDetail.ResumeLayout(False)
        Me.pnlSignin.ResumeLayout(False)
        CType(Me.picHelp, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picServer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlSigninTop.ResumeLayout(False)
        Me.pnlSigninTop.PerformLayout()
        Me.pnlServerIP.ResumeLayout(False)
        Me.pnlServerIP.PerformLayout()
        CType(Me.picTestServerHelp, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picTestHelp, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlWindowsAuthentication.ResumeLayout(False)
        Me.pnlWindowsAuthentication.PerformLayout()
        Me.pnlStatus.ResumeLayout(False)
        Me.pnlStatus.PerformLayout()
        Me.pnlSigninButton.ResumeLayout(False)
        Me.pnlSigninButton.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents pnlLogin As System.Windows.Forms.Panel
    Friend WithEvents lblStatus As Label
    Friend WithEvents lblTitle As Label
    Friend WithEvents chkPassword As CheckBox
    Friend WithEvents pnlUserDetail As Panel
    Friend WithEvents pnlServerIP As Panel
    Friend WithEvents lblLinkserver As Label
    Friend WithEvents lblTestStatus As Label
    Friend WithEvents lblIPDescription As Label
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents lblContinue As Label
    Friend WithEvents lblLogin As Label
    Friend WithEvents picServer As PictureBox
    Friend WithEvents stxtServerIP As OM.Common.StyleTextBox
    Friend WithEvents stxtUsername As OM.Common.StyleTextBox
    Friend WithEvents stxtShadowPassw As OM.Common.StyleTextBox
    Friend WithEvents stxtPassw As OM.Common.StyleTextBox
    Friend WithEvents stxtServerIP2 As OM.Common.StyleTextBox
    Friend WithEvents pnlSignin As Panel
    Friend WithEvents picTestHelp As PictureBox
    Friend WithEvents picHelp As PictureBox
    Friend WithEvents picTestServerHelp As PictureBox
    Friend WithEvents lnkForgotPassword As LinkLabel
    Friend WithEvents pnlForgotPassword As Panel
    Friend WithEvents pnlSigninTop As Panel
    Friend WithEvents pnlWindowsAuthentication As Panel
    Friend WithEvents lblOR As Label
    Friend WithEvents lblWindowsLogin As Label
    Friend WithEvents pnlStatus As Panel
    Friend WithEvents pnlSigninButton As Panel
End Class
