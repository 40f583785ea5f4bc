' frmSettings' designer part that the first commit lacks: it creates every declared control and lays it out (left category bar, one panel per page).
Partial Class frmSettings

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.pnlLinkserver = New System.Windows.Forms.Panel()
        Me.txtLinkserver = New TortaTro.FlatTextBox()
        Me.lblLinkserver4 = New System.Windows.Forms.Label()
        Me.lblLS2 = New System.Windows.Forms.Label()
        Me.stcSettings = New TortaTro.SplitContainerEx()
        Me.pctPhoto = New System.Windows.Forms.PictureBox()
        Me.lbldispPhoto = New System.Windows.Forms.Label()
        Me.lblClearPhoto = New System.Windows.Forms.Label()
        Me.lblChangePhoto = New System.Windows.Forms.Label()
        Me.ofdPhoto = New System.Windows.Forms.OpenFileDialog()
        Me.lblCustomGroup = New System.Windows.Forms.Label()
        Me.PnlCustomGroup = New System.Windows.Forms.Panel()
        Me.PnlleftSettings = New System.Windows.Forms.Panel()
        Me.PnlBorder = New System.Windows.Forms.Panel()
        Me.lblCustomGroup1 = New Label()
        Me.lsvCustomGroup = New ListView()
        Me.lblCustomGroup2 = New System.Windows.Forms.Label()
        Me.lblAddCusGroup = New Label()
        Me.lblDelCusGroup = New Label()
        Me.lblEditCusGroup = New Label()
        Me.ColumnHeader1 = New ColumnHeader()
        Me.lblPresetMsg1 = New Label()
        Me.lblPresetTitle = New Label()
        Me.lblPresetDelete = New Label()
        Me.lblPresetAdd = New Label()
        Me.lblChatTitle = New Label()
        Me.lblDisplay3 = New Label()
        Me.lblDisplayTitle = New Label()
        Me.lblFilterTitle = New Label()
        Me.lblHideUserDelete = New Label()
        Me.lblHideUserAdd = New Label()
        Me.lblEscapeTitle = New Label()
        Me.lblEscapeDelete = New Label()
        Me.lblEscapeAdd = New Label()
        Me.lblGeneralTitle = New Label()
        Me.lblLSTitle = New Label()
        Me.dgvPremsg = New DataGridView()
        Me.lblHideGroupDelete = New Label()
        Me.lblHideGroupAdd = New Label()
        Me.lsvHideGroups = New ListView()
        Me.lblHide2 = New Label()
        Me.ColumnHeader4 = New ColumnHeader()
        Me.cboWindowView = New OM.Common.FlatDropDown()
        Me.chkBottom = New CheckBox()
        Me.cboChatHistory = New OM.Common.FlatDropDown()
        Me.lblChatHistory1 = New Label()
        Me.PnlCustomStatus = New Panel()
        Me.txtReplyMsg = New FlatTextBox()
        Me.lblCus3 = New System.Windows.Forms.Label()
        Me.cboChat = New OM.Common.FlatDropDown()
        Me.lblCus2 = New System.Windows.Forms.Label()
        Me.txtStatus = New FlatTextBox()
        Me.lblcus1 = New System.Windows.Forms.Label()
        Me.dgvStatus = New System.Windows.Forms.DataGridView()
        Me.lblCusDelete = New System.Windows.Forms.Label()
        Me.lblCusAdd = New System.Windows.Forms.Label()
        Me.lblCustomStatus = New System.Windows.Forms.Label()
        Me.lblCusStatus = New System.Windows.Forms.Label()
        Me.ColumnHeader5 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblChatRooms = New System.Windows.Forms.Label()
        Me.PnlChatRooms = New System.Windows.Forms.Panel()
        Me.lblDeleteCRoom = New System.Windows.Forms.Label()
        Me.lblEditCRoom = New System.Windows.Forms.Label()
        Me.lblAddCRoom = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lsvChatRooms = New System.Windows.Forms.ListView()
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader()
        Me.lblCRoom1 = New System.Windows.Forms.Label()
        Me.lblvoicechat = New System.Windows.Forms.Label()
        Me.lblVideochat = New System.Windows.Forms.Label()
        Me.lblRemoteDesktop = New System.Windows.Forms.Label()
        Me.pnlRemoteDesktop = New System.Windows.Forms.Panel()
        Me.lblmsec = New System.Windows.Forms.Label()
        Me.chksharecursor = New System.Windows.Forms.CheckBox()
        Me.cbointerval = New TortaTro.FlatNumericupDown()
        Me.cbocolormode = New OM.Common.FlatDropDown()
        Me.lblcolormode = New System.Windows.Forms.Label()
        Me.lblRemoteDesktop1 = New System.Windows.Forms.Label()
        Me.pnlVideochat = New System.Windows.Forms.Panel()
        Me.gbxvideocode = New System.Windows.Forms.GroupBox()
        Me.lblvbit2 = New System.Windows.Forms.Label()
        Me.lblvbit = New System.Windows.Forms.Label()
        Me.cbovbit = New System.Windows.Forms.NumericUpDown()
        Me.lblvquality = New System.Windows.Forms.Label()
        Me.trcQuality = New System.Windows.Forms.TrackBar()
        Me.cbovidcodec = New OM.Common.FlatDropDown()
        Me.lblvcode = New System.Windows.Forms.Label()
        Me.gbxvideodev = New System.Windows.Forms.GroupBox()
        Me.lblvcap = New System.Windows.Forms.Label()
        Me.lblvdev = New System.Windows.Forms.Label()
        Me.lblVideochat1 = New System.Windows.Forms.Label()
        Me.pnlVoiceChat = New System.Windows.Forms.Panel()
        Me.rbtWASAPI = New System.Windows.Forms.RadioButton()
        Me.chkechocancel = New System.Windows.Forms.CheckBox()
        Me.rdbwinmm = New System.Windows.Forms.RadioButton()
        Me.rdbdsound = New System.Windows.Forms.RadioButton()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cboSndinput = New OM.Common.FlatDropDown()
        Me.cboSndoutput = New OM.Common.FlatDropDown()
        Me.lblVoiceChat1 = New System.Windows.Forms.Label()
        Me.grbInput = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.label2 = New System.Windows.Forms.Label()
        Me.trbinputgain = New System.Windows.Forms.TrackBar()
        Me.trbvoiceact = New System.Windows.Forms.TrackBar()
        Me.grbOutput = New System.Windows.Forms.GroupBox()
        Me.label5 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.trboutputgain = New System.Windows.Forms.TrackBar()
        Me.trbvolume = New System.Windows.Forms.TrackBar()
        Me.lblUpdateinterval = New System.Windows.Forms.Label()
        Me.chkcontrol = New System.Windows.Forms.CheckBox()
        Me.lblVDisplayname = New System.Windows.Forms.Label()
        Me.lblVGroup = New System.Windows.Forms.Label()
        Me.chkPath = New System.Windows.Forms.CheckBox()
        Me.grbSound = New System.Windows.Forms.GroupBox()
        Me.lblMessageBrowse = New System.Windows.Forms.Label()
        Me.lblLogoutBrowse = New System.Windows.Forms.Label()
        Me.lblLoginBrowse = New System.Windows.Forms.Label()
        Me.lblMessagePlay = New System.Windows.Forms.Label()
        Me.lblLogoutPlay = New System.Windows.Forms.Label()
        Me.lblLoginPlay = New System.Windows.Forms.Label()
        Me.txtMessage = New FlatTextBox()
        Me.lblRestoreDefault = New System.Windows.Forms.LinkLabel()
        Me.txtLogout = New FlatTextBox()
        Me.txtLogin = New FlatTextBox()
        Me.chkMessage = New System.Windows.Forms.CheckBox()
        Me.chkSLogout = New System.Windows.Forms.CheckBox()
        Me.chkSlogin = New System.Windows.Forms.CheckBox()
        Me.chkRing = New System.Windows.Forms.CheckBox()
        Me.lblRingBrowse = New System.Windows.Forms.Label()
        Me.lblRingPlay = New System.Windows.Forms.Label()
        Me.txtRing = New FlatTextBox()
        Me.OFDSound = New System.Windows.Forms.OpenFileDialog()
        Me.lblChangePassword = New System.Windows.Forms.LinkLabel()
        Me.PresetMessage = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Shortcut2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Instant2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cbovcap = New OM.Common.FlatDropDown()
        Me.cbovdev = New OM.Common.FlatDropDown()
        Me.chkSpellCheck = New System.Windows.Forms.CheckBox()
        Me.chkGenpopup = New System.Windows.Forms.CheckBox()
        Me.chkIdle = New System.Windows.Forms.CheckBox()
        Me.chkShowPhoto = New System.Windows.Forms.CheckBox()
        Me.lblWindowView = New System.Windows.Forms.Label()
        Me.chkClickChat = New System.Windows.Forms.CheckBox()
        Me.lblRefreshSound = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.chkOfflineUser = New System.Windows.Forms.CheckBox()
        Me.chkFavouriteUsers = New System.Windows.Forms.CheckBox()
        Me.chkStatusPopup = New System.Windows.Forms.CheckBox()
        Me.PnlButton = New System.Windows.Forms.Panel()
        Me.lblCancelSettings = New System.Windows.Forms.Label()
        Me.lblSaveSettings = New System.Windows.Forms.Label()
        Me.tblButtons = New System.Windows.Forms.TableLayoutPanel()
        Me.txtBuzz = New FlatTextBox()
        Me.chkBuzz = New System.Windows.Forms.CheckBox()
        Me.lblBuzzBrowse = New System.Windows.Forms.Label()
        Me.lblBuzzPlay = New System.Windows.Forms.Label()
        Me.chkSignOut = New System.Windows.Forms.CheckBox()
        Me.chkRecentUsers = New System.Windows.Forms.CheckBox()
        Me.lblRecFolderPath = New System.Windows.Forms.Label()
        Me.txtReceivedFolderPath = New FlatTextBox()
        Me.lblResetFolder = New System.Windows.Forms.LinkLabel()
        Me.lblOpenFolder = New System.Windows.Forms.LinkLabel()
        Me.lblChangeFolder = New System.Windows.Forms.LinkLabel()
        Me.lblStoragefolder = New System.Windows.Forms.Label()
        Me.ChkLeaveGC = New System.Windows.Forms.CheckBox()
        Me.lblChatView = New System.Windows.Forms.Label()
        Me.chkAddOffline = New System.Windows.Forms.CheckBox()
        Me.chkChatclose = New System.Windows.Forms.CheckBox()
        Me.cbochatclose = New OM.Common.FlatDropDown()
        Me.lblchatclosemin = New System.Windows.Forms.Label()
        Me.lnkDownloadLogs = New System.Windows.Forms.LinkLabel()
        Me.chkSaveLog = New System.Windows.Forms.CheckBox()
        Me.picCustomGroupLoad = New System.Windows.Forms.PictureBox()
        Me.lblRefreshCusGroup = New System.Windows.Forms.Label()
        Me.lblChooseTheme = New System.Windows.Forms.Label()
        Me.lblSaveLogNote = New System.Windows.Forms.Label()
        Me.chkAutoSwitchNewTab = New System.Windows.Forms.CheckBox()
        Me.chkDarkTheme = New System.Windows.Forms.CheckBox()
        Me.cboChatView = New OM.Common.FlatDropDown()
        Me.lnkChatBackground = New System.Windows.Forms.LinkLabel()
        Me.lblVideoRefresh = New System.Windows.Forms.Label()
        Me.cboMessageOutputDevices = New OM.Common.FlatDropDown()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.lblTestVoiceChat = New System.Windows.Forms.Label()
        Me.lblTextVoiceChatStatus = New System.Windows.Forms.Label()
        Me.PanelEx1 = New PanelEx()
        Me.picvideo = New OM.Common.PictureBoxEx()
        Me.DataGridViewTextBoxColumn4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn5 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn6 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.lbltestvideo = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.pnlOther = New System.Windows.Forms.Panel()
        Me.lblOther = New System.Windows.Forms.Label()
        Me.pnldisp1 = New System.Windows.Forms.Panel()
        Me.lblFilter = New System.Windows.Forms.Label()
        Me.lblName = New System.Windows.Forms.Label()
        Me.lblDisplay = New System.Windows.Forms.Label()
        Me.pnlMsg1 = New System.Windows.Forms.Panel()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.pnlNetworkk = New System.Windows.Forms.Panel()
        Me.lblnetwork = New System.Windows.Forms.Label()
        Me.lblPremsg = New System.Windows.Forms.Label()
        Me.tmrIncrease = New System.Windows.Forms.Timer(Me.components)
        Me.tmrDecrease = New System.Windows.Forms.Timer(Me.components)
        Me.pnldisplayoptions = New System.Windows.Forms.Panel()
        Me.txtEmail = New FlatTextBox()
        Me.lblPhone = New System.Windows.Forms.Label()
        Me.lblEmail = New System.Windows.Forms.Label()
        Me.lblGroup = New System.Windows.Forms.Label()
        Me.lblDisplayname = New System.Windows.Forms.Label()
        Me.pnlHideUser = New System.Windows.Forms.Panel()
        Me.lsvHideuser = New System.Windows.Forms.ListView()
        Me.lblHide1 = New System.Windows.Forms.Label()
        Me.pnlPreset = New System.Windows.Forms.Panel()
        Me.lblPremsg3 = New System.Windows.Forms.Label()
        Me.lblPremsg2 = New System.Windows.Forms.Label()
        Me.lblPremsg1 = New System.Windows.Forms.Label()
        Me.cboPreSend = New OM.Common.FlatDropDown()
        Me.cboPreKeys = New OM.Common.FlatDropDown()
        Me.txtPremsg1 = New FlatTextBox()
        Me.lblEscmsg = New System.Windows.Forms.Label()
        Me.txtPhone = New FlatTextBox()
        Me.lblGeneral = New System.Windows.Forms.Label()
        Me.lblChat = New System.Windows.Forms.Label()
        Me.lblLinkserver = New System.Windows.Forms.Label()
        Me.pnlEscape = New System.Windows.Forms.Panel()
        Me.lsvEscape = New System.Windows.Forms.ListView()
        Me.txtEscape = New FlatTextBox()
        Me.lblEscape3 = New System.Windows.Forms.Label()
        Me.lblEscape2 = New System.Windows.Forms.Label()
        Me.pnlchat = New System.Windows.Forms.Panel()
        Me.chkChatidle = New System.Windows.Forms.CheckBox()
        Me.cboPopup = New OM.Common.FlatDropDown()
        Me.lblPopup = New System.Windows.Forms.Label()
        Me.chkAutocopy = New System.Windows.Forms.CheckBox()
        Me.pnlGeneral = New System.Windows.Forms.Panel()
        Me.lblIdlemin = New System.Windows.Forms.Label()
        Me.cboIdle = New OM.Common.FlatDropDown()
        Me.chkStartup = New System.Windows.Forms.CheckBox()
        Me.chkGenexit = New System.Windows.Forms.CheckBox()
        Me.lblLanguage = New System.Windows.Forms.Label()
        Me.cboLanguage = New OM.Common.FlatDropDown()
        Me.SuspendLayout()
        ' Form: title bar (frmBorder), the split container with the category bar and the pages, the Save/Cancel bar.
        Me.ClientSize = New System.Drawing.Size(780, 600)
        Me.Name = "frmSettings"
        Me.Text = "Preferences"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.stcSettings.Name = "stcSettings"
        Me.stcSettings.Dock = DockStyle.Fill
        Me.stcSettings.FixedPanel = FixedPanel.Panel1
        Me.stcSettings.Size = New Size(780, 535)
        Me.stcSettings.SplitterDistance = 200
        Me.stcSettings.SplitterWidth = 2
        Me.Controls.Add(Me.stcSettings)
        Me.PnlButton.Name = "PnlButton"
        Me.PnlButton.Dock = DockStyle.Bottom
        Me.PnlButton.Height = 40
        Me.Controls.Add(Me.PnlButton)
        Me.tblButtons.Name = "tblButtons"
        Me.tblButtons.Dock = DockStyle.Right
        Me.tblButtons.Width = 190
        Me.tblButtons.ColumnCount = 2
        Me.tblButtons.RowCount = 1
        Me.tblButtons.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0!))
        Me.tblButtons.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0!))
        Me.tblButtons.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        Me.PnlButton.Controls.Add(Me.tblButtons)
        For Each b As Label In New Label() {Me.lblSaveSettings, Me.lblCancelSettings}
            b.Dock = DockStyle.Fill
            b.Margin = New Padding(6)
            b.TextAlign = ContentAlignment.MiddleCenter
            b.BorderStyle = BorderStyle.FixedSingle
            b.Cursor = Cursors.Hand
        Next
        Me.lblSaveSettings.Name = "lblSaveSettings"
        Me.lblSaveSettings.Text = "Save"
        Me.lblCancelSettings.Name = "lblCancelSettings"
        Me.lblCancelSettings.Text = "Cancel"
        Me.tblButtons.Controls.Add(Me.lblSaveSettings, 0, 0)
        Me.tblButtons.Controls.Add(Me.lblCancelSettings, 1, 0)

        ' Left category bar: TableLayoutPanel1 holds only the four category panels (ButtonClick casts each to Panel);
        ' in each, control 0 is the lowest page label and the category header is added last (the Paint frames read it so).
        Me.PnlleftSettings.Name = "PnlleftSettings"
        Me.PnlleftSettings.Dock = DockStyle.Fill
        Me.PnlleftSettings.AutoScroll = True
        Me.PnlleftSettings.BackColor = Color.FromArgb(248, 248, 248)
        Me.stcSettings.Panel1.Controls.Add(Me.PnlleftSettings)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.Dock = DockStyle.Top
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.RowCount = 4
        Me.TableLayoutPanel1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        Me.PnlleftSettings.Controls.Add(Me.TableLayoutPanel1)
        Dim row As Integer = 0
        For Each p As Panel In New Panel() {Me.pnldisp1, Me.pnlMsg1, Me.pnlNetworkk, Me.pnlOther}
            Me.TableLayoutPanel1.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            p.Size = New Size(190, 25)
            p.Margin = New Padding(3, 3, 3, 3)
            p.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top
            Me.TableLayoutPanel1.Controls.Add(p, 0, row)
            row += 1
        Next
        Me.pnldisp1.Name = "pnldisp1"
        Me.pnlMsg1.Name = "pnlMsg1"
        Me.pnlNetworkk.Name = "pnlNetworkk"
        Me.pnlOther.Name = "pnlOther"
        Place(Me.pnldisp1, Me.lblChatRooms, "lblChatRooms", "       Chat Rooms", 0, 140, 190, 30)
        Place(Me.pnldisp1, Me.lblCustomGroup, "lblCustomGroup", "       Groups", 0, 105, 190, 30)
        Place(Me.pnldisp1, Me.lblFilter, "lblFilter", "       Hide Users/Departments", 0, 70, 190, 30)
        Place(Me.pnldisp1, Me.lblName, "lblName", "       Display Options", 0, 35, 190, 30)
        Place(Me.pnldisp1, Me.lblDisplay, "lblDisplay", "       Display Details", 0, 0, 190, 30)
        Place(Me.pnlMsg1, Me.lblCustomStatus, "lblCustomStatus", "       Custom Status", 0, 105, 190, 30)
        Place(Me.pnlMsg1, Me.lblEscmsg, "lblEscmsg", "       Escape Messages", 0, 70, 190, 30)
        Place(Me.pnlMsg1, Me.lblPremsg, "lblPremsg", "       Preset Messages", 0, 35, 190, 30)
        Place(Me.pnlMsg1, Me.lblMessage, "lblMessage", "       Messages", 0, 0, 190, 30)
        Place(Me.pnlNetworkk, Me.lblLinkserver, "lblLinkserver", "       Server Service", 0, 35, 190, 30)
        Place(Me.pnlNetworkk, Me.lblnetwork, "lblnetwork", "       Network", 0, 0, 190, 30)
        Place(Me.pnlOther, Me.lblvoicechat, "lblvoicechat", "       Audio", 0, 180, 190, 30)
        Place(Me.pnlOther, Me.lblVideochat, "lblVideochat", "       Video", 0, 145, 190, 30)
        Place(Me.pnlOther, Me.lblRemoteDesktop, "lblRemoteDesktop", "       Remote Desktop", 0, 110, 190, 30)
        Place(Me.pnlOther, Me.lblChat, "lblChat", "       Chat", 0, 75, 190, 30)
        Place(Me.pnlOther, Me.lblGeneral, "lblGeneral", "       General", 0, 40, 190, 30)
        Place(Me.pnlOther, Me.lblOther, "lblOther", "       Other Options", 0, 0, 190, 30)
        For Each p As Panel In New Panel() {Me.pnldisp1, Me.pnlMsg1, Me.pnlNetworkk, Me.pnlOther}
            For Each l As Label In p.Controls
                l.ImageAlign = ContentAlignment.MiddleLeft
                l.TextAlign = ContentAlignment.MiddleLeft
                l.Cursor = Cursors.Hand
                l.ForeColor = Color.FromArgb(85, 85, 85)
            Next
        Next
        For Each l As Label In New Label() {Me.lblDisplay, Me.lblMessage, Me.lblnetwork, Me.lblOther}
            l.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top
            l.BackColor = Color.FromArgb(248, 248, 248)
            l.Image = My.Resources.add_n
        Next
        ' Display Details opens first (Load sets flag = lblDisplay and sizes pnldisp1).
        Me.lblDisplay.BackColor = Color.FromArgb(217, 217, 217)
        Me.lblDisplay.Image = My.Resources.minus

        ' Pages: one panel each, filling the right side; showpanel brings the chosen one to the front.
        Me.PnlBorder.Name = "PnlBorder"
        Me.PnlBorder.Dock = DockStyle.Left
        Me.PnlBorder.Width = 1
        Me.PnlBorder.BackColor = Color.Silver
        Me.stcSettings.Panel2.Controls.Add(Me.PnlBorder)
        For Each p As Panel In New Panel() {Me.pnldisplayoptions, Me.pnlHideUser, Me.PnlCustomGroup, Me.PnlChatRooms, Me.pnlPreset, Me.pnlEscape,
                                            Me.PnlCustomStatus, Me.pnlLinkserver, Me.pnlGeneral, Me.pnlchat, Me.pnlRemoteDesktop, Me.pnlVideochat, Me.pnlVoiceChat}
            p.Dock = DockStyle.Fill
            p.AutoScroll = True
            p.BackColor = Color.White
            Me.stcSettings.Panel2.Controls.Add(p)
        Next
        Me.pnldisplayoptions.Name = "pnldisplayoptions"
        Me.pnlHideUser.Name = "pnlHideUser"
        Me.PnlCustomGroup.Name = "PnlCustomGroup"
        Me.PnlChatRooms.Name = "PnlChatRooms"
        Me.pnlPreset.Name = "pnlPreset"
        Me.pnlEscape.Name = "pnlEscape"
        Me.PnlCustomStatus.Name = "PnlCustomStatus"
        Me.pnlLinkserver.Name = "pnlLinkserver"
        Me.pnlGeneral.Name = "pnlGeneral"
        Me.pnlchat.Name = "pnlchat"
        Me.pnlRemoteDesktop.Name = "pnlRemoteDesktop"
        Me.pnlVideochat.Name = "pnlVideochat"
        Me.pnlVoiceChat.Name = "pnlVoiceChat"
        Me.pnldisplayoptions.BringToFront()

        ' Display Options
        Dim pg As Panel = Me.pnldisplayoptions
        Place(pg, Me.lblDisplayTitle, "lblDisplayTitle", "Display Options", 15, 10, 400, 25)
        Place(pg, Me.lblDisplay3, "lblDisplay3", "Specify your details.", 15, 38, 400, 20)
        Place(pg, Me.lblDisplayname, "lblDisplayname", "Display Name:", 15, 64, 110, 20)
        Place(pg, Me.lblVDisplayname, "lblVDisplayname", "", 130, 64, 280, 20)
        Place(pg, Me.lblGroup, "lblGroup", "Department:", 15, 88, 110, 20)
        Place(pg, Me.lblVGroup, "lblVGroup", "", 130, 88, 280, 20)
        Place(pg, Me.lblEmail, "lblEmail", "Email:", 15, 114, 110, 20)
        Place(pg, Me.txtEmail, "txtEmail", Nothing, 130, 112, 250, 24)
        Place(pg, Me.lblPhone, "lblPhone", "Phone:", 15, 142, 110, 20)
        Place(pg, Me.txtPhone, "txtPhone", Nothing, 130, 140, 250, 24)
        Place(pg, Me.lblChangePassword, "lblChangePassword", "Change Password", 390, 142, 140, 20)
        Place(pg, Me.lbldispPhoto, "lbldispPhoto", "Photo:", 15, 172, 110, 20)
        Place(pg, Me.pctPhoto, "pctPhoto", Nothing, 130, 170, 96, 96)
        Me.pctPhoto.SizeMode = PictureBoxSizeMode.Zoom
        Me.pctPhoto.BorderStyle = BorderStyle.FixedSingle
        Place(pg, Me.lblChangePhoto, "lblChangePhoto", "Change", 232, 170, 70, 20)
        Place(pg, Me.lblClearPhoto, "lblClearPhoto", "Clear", 232, 194, 70, 20)
        Place(pg, Me.lblWindowView, "lblWindowView", "Window View:", 15, 278, 110, 20)
        Place(pg, Me.cboWindowView, "cboWindowView", Nothing, 130, 276, 160, 24)
        Place(pg, Me.lblChatView, "lblChatView", "Chat View", 15, 306, 110, 20)
        Place(pg, Me.cboChatView, "cboChatView", Nothing, 130, 304, 160, 24)
        Place(pg, Me.lnkChatBackground, "lnkChatBackground", "Background", 300, 306, 90, 20)
        Place(pg, Me.lblChooseTheme, "lblChooseTheme", "...", 395, 306, 30, 20)
        Place(pg, Me.chkShowPhoto, "chkShowPhoto", "Show Profile Picture in Contacts List", 15, 334, 500, 22)
        Place(pg, Me.chkFavouriteUsers, "chkFavouriteUsers", "Show My User List Tab", 15, 358, 500, 22)
        Place(pg, Me.chkRecentUsers, "chkRecentUsers", "Show Recent User List Tab", 15, 382, 500, 22)
        Place(pg, Me.chkDarkTheme, "chkDarkTheme", "Dark Mode", 15, 406, 500, 22)

        ' Hide Users/Departments
        pg = Me.pnlHideUser
        Place(pg, Me.lblFilterTitle, "lblFilterTitle", "Hide Users", 15, 10, 400, 25)
        Place(pg, Me.lblHide1, "lblHide1", "List Of users you wish To hide In your display list.", 15, 38, 500, 20)
        Place(pg, Me.lsvHideuser, "lsvHideuser", Nothing, 15, 62, 420, 140)
        Place(pg, Me.lblHideUserAdd, "lblHideUserAdd", "Add", 445, 62, 80, 20)
        Place(pg, Me.lblHideUserDelete, "lblHideUserDelete", "Delete", 445, 86, 80, 20)
        Place(pg, Me.Label3, "Label3", "Hide Departments", 15, 215, 400, 25)
        Place(pg, Me.lblHide2, "lblHide2", "List of departments you wish to hide in your display list.", 15, 243, 500, 20)
        Place(pg, Me.lsvHideGroups, "lsvHideGroups", Nothing, 15, 267, 420, 140)
        Place(pg, Me.lblHideGroupAdd, "lblHideGroupAdd", "Add", 445, 267, 80, 20)
        Place(pg, Me.lblHideGroupDelete, "lblHideGroupDelete", "Delete", 445, 291, 80, 20)

        ' Groups
        pg = Me.PnlCustomGroup
        Place(pg, Me.lblCustomGroup1, "lblCustomGroup1", "Groups", 15, 10, 400, 25)
        Place(pg, Me.lblCustomGroup2, "lblCustomGroup2", "         Manage your own group Of users For communication", 15, 38, 500, 20)
        Place(pg, Me.lsvCustomGroup, "lsvCustomGroup", Nothing, 15, 62, 420, 300)
        Place(pg, Me.lblAddCusGroup, "lblAddCusGroup", "Add", 445, 62, 80, 20)
        Place(pg, Me.lblEditCusGroup, "lblEditCusGroup", "Edit", 445, 86, 80, 20)
        Place(pg, Me.lblDelCusGroup, "lblDelCusGroup", "Delete", 445, 110, 80, 20)
        Place(pg, Me.lblRefreshCusGroup, "lblRefreshCusGroup", "Sync", 445, 134, 80, 20)
        Place(pg, Me.picCustomGroupLoad, "picCustomGroupLoad", Nothing, 445, 160, 20, 20)
        Me.picCustomGroupLoad.Visible = False

        ' Chat Rooms
        pg = Me.PnlChatRooms
        Place(pg, Me.Label4, "Label4", "Chat Rooms", 15, 10, 400, 25)
        Place(pg, Me.lblCRoom1, "lblCRoom1", "           Manage Chat Rooms For communication", 15, 38, 500, 20)
        Place(pg, Me.lsvChatRooms, "lsvChatRooms", Nothing, 15, 62, 420, 300)
        Place(pg, Me.lblAddCRoom, "lblAddCRoom", "Add", 445, 62, 80, 20)
        Place(pg, Me.lblEditCRoom, "lblEditCRoom", "Edit", 445, 86, 80, 20)
        Place(pg, Me.lblDeleteCRoom, "lblDeleteCRoom", "Delete", 445, 110, 80, 20)

        ' Preset Messages
        pg = Me.pnlPreset
        Place(pg, Me.lblPresetTitle, "lblPresetTitle", "Preset Messages", 15, 10, 400, 25)
        Place(pg, Me.lblPresetMsg1, "lblPresetMsg1", "Preset Messages are the user defined messages For Chatting. Build your own preset messages And its relevant shortcut Keys.", 15, 38, 520, 34)
        Place(pg, Me.lblPremsg1, "lblPremsg1", "Preset Message", 15, 78, 250, 20)
        Place(pg, Me.lblPremsg2, "lblPremsg2", "Shortcut", 275, 78, 100, 20)
        Place(pg, Me.lblPremsg3, "lblPremsg3", "Instant Send", 385, 78, 90, 20)
        Place(pg, Me.txtPremsg1, "txtPremsg1", Nothing, 15, 100, 250, 24)
        Place(pg, Me.cboPreKeys, "cboPreKeys", Nothing, 275, 100, 100, 24)
        Place(pg, Me.cboPreSend, "cboPreSend", Nothing, 385, 100, 70, 24)
        Place(pg, Me.lblPresetAdd, "lblPresetAdd", "Add", 465, 102, 60, 20)
        Place(pg, Me.lblPresetDelete, "lblPresetDelete", "Delete", 465, 126, 60, 20)
        Place(pg, Me.dgvPremsg, "dgvPremsg", Nothing, 15, 150, 510, 260)
        Me.PresetMessage.HeaderText = "Preset Message"
        Me.Shortcut2.HeaderText = "Shortcut"
        Me.Instant2.HeaderText = "Instant Send"
        Me.dgvPremsg.Columns.AddRange(New DataGridViewColumn() {Me.PresetMessage, Me.Shortcut2, Me.Instant2})

        ' Escape Messages
        pg = Me.pnlEscape
        Place(pg, Me.lblEscapeTitle, "lblEscapeTitle", "Escape Messages", 15, 10, 400, 25)
        Place(pg, Me.lblEscape2, "lblEscape2", "IM Chat window will not open for the below defined messages. Instead, they will be displayed at right bottom screen.", 15, 38, 520, 34)
        Place(pg, Me.lblEscape3, "lblEscape3", "Message:", 15, 80, 70, 20)
        Place(pg, Me.txtEscape, "txtEscape", Nothing, 90, 78, 340, 24)
        Place(pg, Me.lblEscapeAdd, "lblEscapeAdd", "Add", 445, 80, 80, 20)
        Place(pg, Me.lblEscapeDelete, "lblEscapeDelete", "Delete", 445, 104, 80, 20)
        Place(pg, Me.lsvEscape, "lsvEscape", Nothing, 15, 130, 420, 280)

        ' Custom Status
        pg = Me.PnlCustomStatus
        Place(pg, Me.lblCusStatus, "lblCusStatus", "Custom Status", 15, 10, 400, 25)
        Place(pg, Me.lblcus1, "lblcus1", "Enter Custom Status:", 15, 40, 200, 20)
        Place(pg, Me.txtStatus, "txtStatus", Nothing, 220, 38, 220, 24)
        Place(pg, Me.lblCus3, "lblCus3", "Reply Message for this Status:", 15, 68, 200, 20)
        Place(pg, Me.txtReplyMsg, "txtReplyMsg", Nothing, 220, 66, 220, 24)
        Place(pg, Me.lblCus2, "lblCus2", "Chat Window", 15, 96, 200, 20)
        Place(pg, Me.cboChat, "cboChat", Nothing, 220, 94, 140, 24)
        Place(pg, Me.lblCusAdd, "lblCusAdd", "Add", 450, 40, 75, 20)
        Place(pg, Me.lblCusDelete, "lblCusDelete", "Delete", 450, 64, 75, 20)
        Place(pg, Me.dgvStatus, "dgvStatus", Nothing, 15, 128, 510, 280)
        Me.DataGridViewTextBoxColumn1.HeaderText = "Status"
        Me.DataGridViewTextBoxColumn2.HeaderText = "Reply Message"
        Me.DataGridViewTextBoxColumn3.HeaderText = "Chat Window"
        Me.dgvStatus.Columns.AddRange(New DataGridViewColumn() {Me.DataGridViewTextBoxColumn1, Me.DataGridViewTextBoxColumn2, Me.DataGridViewTextBoxColumn3})

        ' Server Service
        pg = Me.pnlLinkserver
        Place(pg, Me.lblLSTitle, "lblLSTitle", "Server Service", 15, 10, 400, 25)
        Place(pg, Me.lblLS2, "lblLS2", "Provide the IP Address where the Server Service is running.", 15, 38, 520, 20)
        Place(pg, Me.lblLinkserver4, "lblLinkserver4", "Server IP Address/Host Name", 15, 70, 200, 20)
        Place(pg, Me.txtLinkserver, "txtLinkserver", Nothing, 220, 68, 250, 24)

        ' General
        pg = Me.pnlGeneral
        Place(pg, Me.lblGeneralTitle, "lblGeneralTitle", "General", 15, 10, 400, 25)
        Place(pg, Me.chkGenexit, "chkGenexit", "Always ask me confirmation, when exit out of Messenger.", 15, 40, 520, 22)
        Place(pg, Me.chkGenpopup, "chkGenpopup", "Show popup message when a user enters or exits.", 15, 64, 520, 22)
        Place(pg, Me.chkStatusPopup, "chkStatusPopup", "Show notification pop-up message for status other than online.", 15, 88, 520, 22)
        Place(pg, Me.chkStartup, "chkStartup", "Load at Windows startup (recommended).", 15, 112, 520, 22)
        Place(pg, Me.chkSpellCheck, "chkSpellCheck", "Enable Spell Checker", 15, 136, 520, 22)
        Place(pg, Me.chkClickChat, "chkClickChat", "Single click on the user to chat", 15, 160, 520, 22)
        Place(pg, Me.chkOfflineUser, "chkOfflineUser", "Show offline users in a separate department", 15, 184, 520, 22)
        Place(pg, Me.chkSignOut, "chkSignOut", "Sign out of all devices", 15, 208, 520, 22)
        Place(pg, Me.chkIdle, "chkIdle", "Show my Status as 'Idle' if I'm inactive for", 15, 232, 330, 22)
        Place(pg, Me.cboIdle, "cboIdle", Nothing, 350, 231, 60, 24)
        Place(pg, Me.lblIdlemin, "lblIdlemin", "minutes", 415, 234, 60, 20)
        Place(pg, Me.lblLanguage, "lblLanguage", "Language:", 15, 262, 100, 20)
        Place(pg, Me.cboLanguage, "cboLanguage", Nothing, 120, 260, 160, 24)
        Place(pg, Me.Label9, "Label9", "Sound device:", 15, 292, 100, 20)
        Place(pg, Me.cboMessageOutputDevices, "cboMessageOutputDevices", Nothing, 120, 290, 250, 24)
        Place(pg, Me.grbSound, "grbSound", "Sound Files", 15, 320, 520, 165)
        Dim y As Integer = 20
        For Each s In {({Me.chkSlogin, Me.txtLogin, Me.lblLoginPlay, Me.lblLoginBrowse}), ({Me.chkSLogout, Me.txtLogout, Me.lblLogoutPlay, Me.lblLogoutBrowse}),
                       ({Me.chkMessage, Me.txtMessage, Me.lblMessagePlay, Me.lblMessageBrowse}), ({Me.chkRing, Me.txtRing, Me.lblRingPlay, Me.lblRingBrowse}),
                       ({Me.chkBuzz, Me.txtBuzz, Me.lblBuzzPlay, Me.lblBuzzBrowse})}
            Place(Me.grbSound, s(0), Nothing, Nothing, 10, y, 90, 22)
            Place(Me.grbSound, s(1), Nothing, Nothing, 105, y, 300, 22)
            Place(Me.grbSound, s(2), Nothing, "Play", 410, y + 2, 40, 20)
            Place(Me.grbSound, s(3), Nothing, "Browse", 455, y + 2, 55, 20)
            y += 24
        Next
        Me.chkSlogin.Name = "chkSlogin" : Me.chkSlogin.Text = "Login"
        Me.chkSLogout.Name = "chkSLogout" : Me.chkSLogout.Text = "Logout"
        Me.chkMessage.Name = "chkMessage" : Me.chkMessage.Text = "Message"
        Me.chkRing.Name = "chkRing" : Me.chkRing.Text = "Ring"
        Me.chkBuzz.Name = "chkBuzz" : Me.chkBuzz.Text = "Buzz"
        Me.txtLogin.Name = "txtLogin" : Me.txtLogout.Name = "txtLogout" : Me.txtMessage.Name = "txtMessage" : Me.txtRing.Name = "txtRing" : Me.txtBuzz.Name = "txtBuzz"
        Me.lblLoginPlay.Name = "lblLoginPlay" : Me.lblLogoutPlay.Name = "lblLogoutPlay" : Me.lblMessagePlay.Name = "lblMessagePlay" : Me.lblRingPlay.Name = "lblRingPlay" : Me.lblBuzzPlay.Name = "lblBuzzPlay"
        Me.lblLoginBrowse.Name = "lblLoginBrowse" : Me.lblLogoutBrowse.Name = "lblLogoutBrowse" : Me.lblMessageBrowse.Name = "lblMessageBrowse" : Me.lblRingBrowse.Name = "lblRingBrowse" : Me.lblBuzzBrowse.Name = "lblBuzzBrowse"
        Place(Me.grbSound, Me.lblRestoreDefault, "lblRestoreDefault", "Restore Default", 10, 140, 150, 20)

        ' Chat
        pg = Me.pnlchat
        Place(pg, Me.lblChatTitle, "lblChatTitle", "Chat", 15, 10, 400, 25)
        Place(pg, Me.chkAutocopy, "chkAutocopy", "AutoCopy the selected text in received box to clipboard.", 15, 40, 520, 22)
        Place(pg, Me.chkChatidle, "chkChatidle", "Minimize chat window while I'm 'Idle'", 15, 64, 520, 22)
        Place(pg, Me.lblPopup, "lblPopup", "New Chat window should popup", 15, 90, 230, 20)
        Place(pg, Me.cboPopup, "cboPopup", Nothing, 250, 88, 180, 24)
        Place(pg, Me.chkBottom, "chkBottom", "Show new messages at the right bottom of the screen.", 15, 114, 520, 22)
        Place(pg, Me.ChkLeaveGC, "ChkLeaveGC", "Leave from all Group Chat, while exiting messenger.", 15, 138, 520, 22)
        Place(pg, Me.chkAddOffline, "chkAddOffline", "Include Offline Users while starting a Group chat", 15, 162, 520, 22)
        Place(pg, Me.chkAutoSwitchNewTab, "chkAutoSwitchNewTab", "Auto switch to unread chat tab on focus", 15, 186, 520, 22)
        Place(pg, Me.chkPath, "chkPath", "Convert Local path to Network path while Sending messages.", 15, 210, 520, 22)
        Place(pg, Me.chkChatclose, "chkChatclose", "Automatically close the chat window, if inactive for", 15, 234, 380, 22)
        Place(pg, Me.cbochatclose, "cbochatclose", Nothing, 400, 233, 60, 24)
        Place(pg, Me.lblchatclosemin, "lblchatclosemin", "minutes", 465, 236, 60, 20)
        Place(pg, Me.lblChatHistory1, "lblChatHistory1", "Chat History default days", 15, 264, 230, 20)
        Place(pg, Me.cboChatHistory, "cboChatHistory", Nothing, 250, 262, 180, 24)
        Place(pg, Me.chkSaveLog, "chkSaveLog", "Don't store chat logs in local", 15, 290, 250, 22)
        Place(pg, Me.lnkDownloadLogs, "lnkDownloadLogs", "Download History", 270, 292, 150, 20)
        Place(pg, Me.lblSaveLogNote, "lblSaveLogNote", "(Note: Enabling this, will affect performance & some workings)", 15, 314, 520, 20)
        Place(pg, Me.lblStoragefolder, "lblStoragefolder", "Storage Folder", 15, 342, 200, 20)
        Place(pg, Me.lblRecFolderPath, "lblRecFolderPath", "Your chat history, settings and received files are stored In this folder.", 15, 366, 520, 20)
        Place(pg, Me.txtReceivedFolderPath, "txtReceivedFolderPath", Nothing, 15, 390, 400, 24)
        Place(pg, Me.lblChangeFolder, "lblChangeFolder", "Change", 15, 418, 60, 20)
        Place(pg, Me.lblOpenFolder, "lblOpenFolder", "Open", 80, 418, 60, 20)
        Place(pg, Me.lblResetFolder, "lblResetFolder", "Reset", 145, 418, 60, 20)

        ' Remote Desktop
        pg = Me.pnlRemoteDesktop
        Place(pg, Me.lblRemoteDesktop1, "lblRemoteDesktop1", "Remote Desktop", 15, 10, 400, 25)
        Place(pg, Me.lblcolormode, "lblcolormode", "Color mode", 15, 42, 120, 20)
        Place(pg, Me.cbocolormode, "cbocolormode", Nothing, 140, 40, 150, 24)
        Place(pg, Me.lblUpdateinterval, "lblUpdateinterval", "Update Interval", 15, 72, 120, 20)
        Place(pg, Me.cbointerval, "cbointerval", Nothing, 140, 70, 100, 24)
        Me.cbointerval.Nbox.Maximum = 10000
        Place(pg, Me.lblmsec, "lblmsec", "msec", 245, 72, 50, 20)
        Place(pg, Me.chksharecursor, "chksharecursor", "Share desktop cursor", 15, 100, 450, 22)
        Place(pg, Me.chkcontrol, "chkcontrol", "Allow remote users To control my desktop", 15, 124, 450, 22)

        ' Video
        pg = Me.pnlVideochat
        Place(pg, Me.lblVideochat1, "lblVideochat1", "Video Call", 15, 10, 400, 25)
        Place(pg, Me.gbxvideodev, "gbxvideodev", "Video Devices", 15, 40, 520, 90)
        Place(Me.gbxvideodev, Me.lblvdev, "lblvdev", "Video Capture Device", 10, 22, 150, 20)
        Place(Me.gbxvideodev, Me.cbovdev, "cbovdev", Nothing, 165, 20, 290, 24)
        Place(Me.gbxvideodev, Me.lblVideoRefresh, "lblVideoRefresh", "Reload", 460, 22, 55, 20)
        Place(Me.gbxvideodev, Me.lblvcap, "lblvcap", "Capture Format", 10, 52, 150, 20)
        Place(Me.gbxvideodev, Me.cbovcap, "cbovcap", Nothing, 165, 50, 290, 24)
        Place(pg, Me.gbxvideocode, "gbxvideocode", "Video Codec", 15, 136, 520, 120)
        Place(Me.gbxvideocode, Me.lblvcode, "lblvcode", "Codec", 10, 22, 150, 20)
        Place(Me.gbxvideocode, Me.cbovidcodec, "cbovidcodec", Nothing, 165, 20, 150, 24)
        Place(Me.gbxvideocode, Me.lblvquality, "lblvquality", "Quality", 10, 52, 150, 20)
        Place(Me.gbxvideocode, Me.trcQuality, "trcQuality", Nothing, 165, 48, 200, 30)
        Me.trcQuality.Maximum = 100
        Me.trcQuality.TickFrequency = 10
        Place(Me.gbxvideocode, Me.lblvbit, "lblvbit", "Bit Rate (KBits)", 10, 88, 150, 20)
        Place(Me.gbxvideocode, Me.cbovbit, "cbovbit", Nothing, 165, 86, 80, 22)
        Me.cbovbit.Maximum = 10000
        Place(Me.gbxvideocode, Me.lblvbit2, "lblvbit2", "0 = VBR", 250, 88, 80, 20)
        Place(pg, Me.PanelEx1, "PanelEx1", Nothing, 15, 264, 200, 150)
        Me.PanelEx1.BorderStyle = BorderStyle.FixedSingle
        Me.picvideo.Name = "picvideo"
        Me.picvideo.Dock = DockStyle.Fill
        Me.PanelEx1.Controls.Add(Me.picvideo)
        Place(pg, Me.lbltestvideo, "lbltestvideo", "Test Video", 225, 264, 110, 20)
        Me.lbltestvideo.Tag = "T"

        ' Audio
        pg = Me.pnlVoiceChat
        Place(pg, Me.lblVoiceChat1, "lblVoiceChat1", "Voice Call", 15, 10, 400, 25)
        Place(pg, Me.rbtWASAPI, "rbtWASAPI", "Windows Audio Session", 15, 40, 170, 22)
        Place(pg, Me.rdbdsound, "rdbdsound", "DirectSound", 190, 40, 120, 22)
        Place(pg, Me.rdbwinmm, "rdbwinmm", "Windows Standard", 315, 40, 150, 22)
        Place(pg, Me.chkechocancel, "chkechocancel", "Enable echo cancellation (remove echo from speakers)", 15, 66, 500, 22)
        Place(pg, Me.Label6, "Label6", "Input devices", 15, 96, 120, 20)
        Place(pg, Me.cboSndinput, "cboSndinput", Nothing, 140, 94, 300, 24)
        Place(pg, Me.lblRefreshSound, "lblRefreshSound", "Reload", 450, 96, 60, 20)
        Place(pg, Me.Label7, "Label7", "Output devices", 15, 126, 120, 20)
        Place(pg, Me.cboSndoutput, "cboSndoutput", Nothing, 140, 124, 300, 24)
        Place(pg, Me.grbInput, "grbInput", "Sound Input Control", 15, 156, 255, 130)
        Place(Me.grbInput, Me.Label1, "Label1", "Gain Input", 10, 20, 230, 18)
        Place(Me.grbInput, Me.trbinputgain, "trbinputgain", Nothing, 10, 38, 230, 30)
        Place(Me.grbInput, Me.label2, "label2", "Voice Activation Level", 10, 72, 230, 18)
        Place(Me.grbInput, Me.trbvoiceact, "trbvoiceact", Nothing, 10, 90, 230, 30)
        Place(pg, Me.grbOutput, "grbOutput", "Sound Output Control", 280, 156, 255, 130)
        Place(Me.grbOutput, Me.label5, "label5", "Gain Output", 10, 20, 230, 18)
        Place(Me.grbOutput, Me.trboutputgain, "trboutputgain", Nothing, 10, 38, 230, 30)
        Place(Me.grbOutput, Me.Label8, "Label8", "Master Volume", 10, 72, 230, 18)
        Place(Me.grbOutput, Me.trbvolume, "trbvolume", Nothing, 10, 90, 230, 30)
        ' The stored master volume (default 6000) and activation level (default 1) are track bar values.
        Me.trbvolume.Maximum = 32000
        Me.trbvolume.TickFrequency = 4000
        Me.trbvoiceact.Maximum = 100
        Me.trbvoiceact.TickFrequency = 10
        Place(pg, Me.lblTestVoiceChat, "lblTestVoiceChat", "Test Voice", 15, 296, 110, 20)
        Place(pg, Me.lblTextVoiceChatStatus, "lblTextVoiceChatStatus", "", 130, 296, 400, 20)
        Me.lblTextVoiceChatStatus.Visible = False

        ' Common looks: page titles, clickable labels, lists, grids and drop-downs.
        Dim titleFont As New Font("Segoe UI", 11.25!, FontStyle.Bold)
        For Each l As Label In New Label() {Me.lblDisplayTitle, Me.lblFilterTitle, Me.Label3, Me.lblCustomGroup1, Me.Label4, Me.lblPresetTitle, Me.lblEscapeTitle,
                                            Me.lblCusStatus, Me.lblLSTitle, Me.lblGeneralTitle, Me.lblChatTitle, Me.lblRemoteDesktop1, Me.lblVideochat1, Me.lblVoiceChat1}
            l.Font = titleFont
        Next
        For Each l As Label In New Label() {Me.lblChangePhoto, Me.lblClearPhoto, Me.lblChooseTheme, Me.lblHideUserAdd, Me.lblHideUserDelete, Me.lblHideGroupAdd,
                                            Me.lblHideGroupDelete, Me.lblAddCusGroup, Me.lblEditCusGroup, Me.lblDelCusGroup, Me.lblRefreshCusGroup, Me.lblAddCRoom,
                                            Me.lblEditCRoom, Me.lblDeleteCRoom, Me.lblPresetAdd, Me.lblPresetDelete, Me.lblEscapeAdd, Me.lblEscapeDelete, Me.lblCusAdd,
                                            Me.lblCusDelete, Me.lblLoginPlay, Me.lblLogoutPlay, Me.lblMessagePlay, Me.lblRingPlay, Me.lblBuzzPlay, Me.lblLoginBrowse,
                                            Me.lblLogoutBrowse, Me.lblMessageBrowse, Me.lblRingBrowse, Me.lblBuzzBrowse, Me.lblVideoRefresh, Me.lbltestvideo,
                                            Me.lblRefreshSound, Me.lblTestVoiceChat}
            l.ForeColor = Color.FromArgb(20, 99, 158)
            l.Cursor = Cursors.Hand
            l.ImageAlign = ContentAlignment.MiddleLeft
        Next
        For Each l In {New KeyValuePair(Of ListView, ColumnHeader)(Me.lsvHideuser, Me.ColumnHeader5), New KeyValuePair(Of ListView, ColumnHeader)(Me.lsvHideGroups, Me.ColumnHeader4),
                       New KeyValuePair(Of ListView, ColumnHeader)(Me.lsvCustomGroup, Me.ColumnHeader1), New KeyValuePair(Of ListView, ColumnHeader)(Me.lsvChatRooms, Me.ColumnHeader3),
                       New KeyValuePair(Of ListView, ColumnHeader)(Me.lsvEscape, Me.ColumnHeader2)}
            l.Key.View = View.Details
            l.Key.HeaderStyle = ColumnHeaderStyle.None
            l.Key.FullRowSelect = True
            l.Key.HideSelection = False
            l.Key.MultiSelect = False
            l.Value.Width = l.Key.Width - 25
            l.Key.Columns.Add(l.Value)
        Next
        ' A flat text box's BackColor is its border; the input inside stays white.
        For Each t As FlatTextBox In New FlatTextBox() {Me.txtEmail, Me.txtPhone, Me.txtPremsg1, Me.txtEscape, Me.txtStatus, Me.txtReplyMsg, Me.txtLinkserver, Me.txtLogin,
                                                       Me.txtLogout, Me.txtMessage, Me.txtRing, Me.txtBuzz, Me.txtReceivedFolderPath}
            t.BackColor = Color.Silver
            t.TBox.BackColor = Color.White
        Next
        Me.lblSaveLogNote.UseMnemonic = False
        For Each g As DataGridView In New DataGridView() {Me.dgvPremsg, Me.dgvStatus}
            g.AllowUserToAddRows = False
            g.AllowUserToDeleteRows = False
            g.AllowUserToResizeRows = False
            g.ReadOnly = True
            g.RowHeadersVisible = False
            g.MultiSelect = False
            g.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            g.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            g.BackgroundColor = Color.White
        Next
        For Each c As OM.Common.FlatDropDown In New OM.Common.FlatDropDown() {Me.cboWindowView, Me.cboChatView, Me.cboPreKeys, Me.cboPreSend, Me.cboChat, Me.cboIdle,
                                                                             Me.cboLanguage, Me.cboMessageOutputDevices, Me.cboPopup, Me.cbochatclose, Me.cboChatHistory,
                                                                             Me.cbocolormode, Me.cbovdev, Me.cbovcap, Me.cbovidcodec, Me.cboSndinput, Me.cboSndoutput}
            c.DropDownStyle = ComboBoxStyle.DropDownList
        Next
        Me.tmrIncrease.Interval = 10
        Me.tmrDecrease.Interval = 10
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>Names a control, gives it its text (Nothing keeps it) and bounds, and puts it on its parent.</summary>
    Private Shared Sub Place(parent As Control, c As Control, name As String, text As String, x As Integer, y As Integer, w As Integer, h As Integer)
        ' Nothing leaves the name or text unchanged; the sound-file rows rely on this and set both
        ' after their loop.
        If name IsNot Nothing Then c.Name = name
        If text IsNot Nothing Then c.Text = text
        c.SetBounds(x, y, w, h)
        ' Children are appended in call order, which fixes their indexes in the parent.
        parent.Controls.Add(c)
    End Sub
End Class
