' frmSettings' designer part that the first commit lacks: it creates every control that the other parts declare.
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
        Me.pnlLinkserver.Name = "pnlLinkserver"
        Me.Controls.Add(Me.pnlLinkserver)
        Me.txtLinkserver.Name = "txtLinkserver"
        Me.Controls.Add(Me.txtLinkserver)
        Me.lblLinkserver4.Name = "lblLinkserver4"
        Me.Controls.Add(Me.lblLinkserver4)
        Me.lblLS2.Name = "lblLS2"
        Me.Controls.Add(Me.lblLS2)
        Me.stcSettings.Name = "stcSettings"
        Me.Controls.Add(Me.stcSettings)
        Me.pctPhoto.Name = "pctPhoto"
        Me.Controls.Add(Me.pctPhoto)
        Me.lbldispPhoto.Name = "lbldispPhoto"
        Me.Controls.Add(Me.lbldispPhoto)
        Me.lblClearPhoto.Name = "lblClearPhoto"
        Me.Controls.Add(Me.lblClearPhoto)
        Me.lblChangePhoto.Name = "lblChangePhoto"
        Me.Controls.Add(Me.lblChangePhoto)
        Me.lblCustomGroup.Name = "lblCustomGroup"
        Me.Controls.Add(Me.lblCustomGroup)
        Me.PnlCustomGroup.Name = "PnlCustomGroup"
        Me.Controls.Add(Me.PnlCustomGroup)
        Me.PnlleftSettings.Name = "PnlleftSettings"
        Me.Controls.Add(Me.PnlleftSettings)
        Me.PnlBorder.Name = "PnlBorder"
        Me.Controls.Add(Me.PnlBorder)
        Me.lblCustomGroup1.Name = "lblCustomGroup1"
        Me.Controls.Add(Me.lblCustomGroup1)
        Me.lsvCustomGroup.Name = "lsvCustomGroup"
        Me.Controls.Add(Me.lsvCustomGroup)
        Me.lblCustomGroup2.Name = "lblCustomGroup2"
        Me.Controls.Add(Me.lblCustomGroup2)
        Me.lblAddCusGroup.Name = "lblAddCusGroup"
        Me.Controls.Add(Me.lblAddCusGroup)
        Me.lblDelCusGroup.Name = "lblDelCusGroup"
        Me.Controls.Add(Me.lblDelCusGroup)
        Me.lblEditCusGroup.Name = "lblEditCusGroup"
        Me.Controls.Add(Me.lblEditCusGroup)
        Me.lblPresetMsg1.Name = "lblPresetMsg1"
        Me.Controls.Add(Me.lblPresetMsg1)
        Me.lblPresetTitle.Name = "lblPresetTitle"
        Me.Controls.Add(Me.lblPresetTitle)
        Me.lblPresetDelete.Name = "lblPresetDelete"
        Me.Controls.Add(Me.lblPresetDelete)
        Me.lblPresetAdd.Name = "lblPresetAdd"
        Me.Controls.Add(Me.lblPresetAdd)
        Me.lblChatTitle.Name = "lblChatTitle"
        Me.Controls.Add(Me.lblChatTitle)
        Me.lblDisplay3.Name = "lblDisplay3"
        Me.Controls.Add(Me.lblDisplay3)
        Me.lblDisplayTitle.Name = "lblDisplayTitle"
        Me.Controls.Add(Me.lblDisplayTitle)
        Me.lblFilterTitle.Name = "lblFilterTitle"
        Me.Controls.Add(Me.lblFilterTitle)
        Me.lblHideUserDelete.Name = "lblHideUserDelete"
        Me.Controls.Add(Me.lblHideUserDelete)
        Me.lblHideUserAdd.Name = "lblHideUserAdd"
        Me.Controls.Add(Me.lblHideUserAdd)
        Me.lblEscapeTitle.Name = "lblEscapeTitle"
        Me.Controls.Add(Me.lblEscapeTitle)
        Me.lblEscapeDelete.Name = "lblEscapeDelete"
        Me.Controls.Add(Me.lblEscapeDelete)
        Me.lblEscapeAdd.Name = "lblEscapeAdd"
        Me.Controls.Add(Me.lblEscapeAdd)
        Me.lblGeneralTitle.Name = "lblGeneralTitle"
        Me.Controls.Add(Me.lblGeneralTitle)
        Me.lblLSTitle.Name = "lblLSTitle"
        Me.Controls.Add(Me.lblLSTitle)
        Me.dgvPremsg.Name = "dgvPremsg"
        Me.Controls.Add(Me.dgvPremsg)
        Me.lblHideGroupDelete.Name = "lblHideGroupDelete"
        Me.Controls.Add(Me.lblHideGroupDelete)
        Me.lblHideGroupAdd.Name = "lblHideGroupAdd"
        Me.Controls.Add(Me.lblHideGroupAdd)
        Me.lsvHideGroups.Name = "lsvHideGroups"
        Me.Controls.Add(Me.lsvHideGroups)
        Me.lblHide2.Name = "lblHide2"
        Me.Controls.Add(Me.lblHide2)
        Me.cboWindowView.Name = "cboWindowView"
        Me.Controls.Add(Me.cboWindowView)
        Me.chkBottom.Name = "chkBottom"
        Me.Controls.Add(Me.chkBottom)
        Me.cboChatHistory.Name = "cboChatHistory"
        Me.Controls.Add(Me.cboChatHistory)
        Me.lblChatHistory1.Name = "lblChatHistory1"
        Me.Controls.Add(Me.lblChatHistory1)
        Me.PnlCustomStatus.Name = "PnlCustomStatus"
        Me.Controls.Add(Me.PnlCustomStatus)
        Me.txtReplyMsg.Name = "txtReplyMsg"
        Me.Controls.Add(Me.txtReplyMsg)
        Me.lblCus3.Name = "lblCus3"
        Me.Controls.Add(Me.lblCus3)
        Me.cboChat.Name = "cboChat"
        Me.Controls.Add(Me.cboChat)
        Me.lblCus2.Name = "lblCus2"
        Me.Controls.Add(Me.lblCus2)
        Me.txtStatus.Name = "txtStatus"
        Me.Controls.Add(Me.txtStatus)
        Me.lblcus1.Name = "lblcus1"
        Me.Controls.Add(Me.lblcus1)
        Me.dgvStatus.Name = "dgvStatus"
        Me.Controls.Add(Me.dgvStatus)
        Me.lblCusDelete.Name = "lblCusDelete"
        Me.Controls.Add(Me.lblCusDelete)
        Me.lblCusAdd.Name = "lblCusAdd"
        Me.Controls.Add(Me.lblCusAdd)
        Me.lblCustomStatus.Name = "lblCustomStatus"
        Me.Controls.Add(Me.lblCustomStatus)
        Me.lblCusStatus.Name = "lblCusStatus"
        Me.Controls.Add(Me.lblCusStatus)
        Me.lblChatRooms.Name = "lblChatRooms"
        Me.Controls.Add(Me.lblChatRooms)
        Me.PnlChatRooms.Name = "PnlChatRooms"
        Me.Controls.Add(Me.PnlChatRooms)
        Me.lblDeleteCRoom.Name = "lblDeleteCRoom"
        Me.Controls.Add(Me.lblDeleteCRoom)
        Me.lblEditCRoom.Name = "lblEditCRoom"
        Me.Controls.Add(Me.lblEditCRoom)
        Me.lblAddCRoom.Name = "lblAddCRoom"
        Me.Controls.Add(Me.lblAddCRoom)
        Me.Label4.Name = "Label4"
        Me.Controls.Add(Me.Label4)
        Me.lsvChatRooms.Name = "lsvChatRooms"
        Me.Controls.Add(Me.lsvChatRooms)
        Me.lblCRoom1.Name = "lblCRoom1"
        Me.Controls.Add(Me.lblCRoom1)
        Me.lblvoicechat.Name = "lblvoicechat"
        Me.Controls.Add(Me.lblvoicechat)
        Me.lblVideochat.Name = "lblVideochat"
        Me.Controls.Add(Me.lblVideochat)
        Me.lblRemoteDesktop.Name = "lblRemoteDesktop"
        Me.Controls.Add(Me.lblRemoteDesktop)
        Me.pnlRemoteDesktop.Name = "pnlRemoteDesktop"
        Me.Controls.Add(Me.pnlRemoteDesktop)
        Me.lblmsec.Name = "lblmsec"
        Me.Controls.Add(Me.lblmsec)
        Me.chksharecursor.Name = "chksharecursor"
        Me.Controls.Add(Me.chksharecursor)
        Me.cbointerval.Name = "cbointerval"
        Me.Controls.Add(Me.cbointerval)
        Me.cbocolormode.Name = "cbocolormode"
        Me.Controls.Add(Me.cbocolormode)
        Me.lblcolormode.Name = "lblcolormode"
        Me.Controls.Add(Me.lblcolormode)
        Me.lblRemoteDesktop1.Name = "lblRemoteDesktop1"
        Me.Controls.Add(Me.lblRemoteDesktop1)
        Me.pnlVideochat.Name = "pnlVideochat"
        Me.Controls.Add(Me.pnlVideochat)
        Me.gbxvideocode.Name = "gbxvideocode"
        Me.Controls.Add(Me.gbxvideocode)
        Me.lblvbit2.Name = "lblvbit2"
        Me.Controls.Add(Me.lblvbit2)
        Me.lblvbit.Name = "lblvbit"
        Me.Controls.Add(Me.lblvbit)
        Me.cbovbit.Name = "cbovbit"
        Me.Controls.Add(Me.cbovbit)
        Me.lblvquality.Name = "lblvquality"
        Me.Controls.Add(Me.lblvquality)
        Me.trcQuality.Name = "trcQuality"
        Me.Controls.Add(Me.trcQuality)
        Me.cbovidcodec.Name = "cbovidcodec"
        Me.Controls.Add(Me.cbovidcodec)
        Me.lblvcode.Name = "lblvcode"
        Me.Controls.Add(Me.lblvcode)
        Me.gbxvideodev.Name = "gbxvideodev"
        Me.Controls.Add(Me.gbxvideodev)
        Me.lblvcap.Name = "lblvcap"
        Me.Controls.Add(Me.lblvcap)
        Me.lblvdev.Name = "lblvdev"
        Me.Controls.Add(Me.lblvdev)
        Me.lblVideochat1.Name = "lblVideochat1"
        Me.Controls.Add(Me.lblVideochat1)
        Me.pnlVoiceChat.Name = "pnlVoiceChat"
        Me.Controls.Add(Me.pnlVoiceChat)
        Me.rbtWASAPI.Name = "rbtWASAPI"
        Me.Controls.Add(Me.rbtWASAPI)
        Me.chkechocancel.Name = "chkechocancel"
        Me.Controls.Add(Me.chkechocancel)
        Me.rdbwinmm.Name = "rdbwinmm"
        Me.Controls.Add(Me.rdbwinmm)
        Me.rdbdsound.Name = "rdbdsound"
        Me.Controls.Add(Me.rdbdsound)
        Me.Label6.Name = "Label6"
        Me.Controls.Add(Me.Label6)
        Me.Label7.Name = "Label7"
        Me.Controls.Add(Me.Label7)
        Me.cboSndinput.Name = "cboSndinput"
        Me.Controls.Add(Me.cboSndinput)
        Me.cboSndoutput.Name = "cboSndoutput"
        Me.Controls.Add(Me.cboSndoutput)
        Me.lblVoiceChat1.Name = "lblVoiceChat1"
        Me.Controls.Add(Me.lblVoiceChat1)
        Me.grbInput.Name = "grbInput"
        Me.Controls.Add(Me.grbInput)
        Me.Label1.Name = "Label1"
        Me.Controls.Add(Me.Label1)
        Me.label2.Name = "label2"
        Me.Controls.Add(Me.label2)
        Me.trbinputgain.Name = "trbinputgain"
        Me.Controls.Add(Me.trbinputgain)
        Me.trbvoiceact.Name = "trbvoiceact"
        Me.Controls.Add(Me.trbvoiceact)
        Me.grbOutput.Name = "grbOutput"
        Me.Controls.Add(Me.grbOutput)
        Me.label5.Name = "label5"
        Me.Controls.Add(Me.label5)
        Me.Label8.Name = "Label8"
        Me.Controls.Add(Me.Label8)
        Me.trboutputgain.Name = "trboutputgain"
        Me.Controls.Add(Me.trboutputgain)
        Me.trbvolume.Name = "trbvolume"
        Me.Controls.Add(Me.trbvolume)
        Me.lblUpdateinterval.Name = "lblUpdateinterval"
        Me.Controls.Add(Me.lblUpdateinterval)
        Me.chkcontrol.Name = "chkcontrol"
        Me.Controls.Add(Me.chkcontrol)
        Me.lblVDisplayname.Name = "lblVDisplayname"
        Me.Controls.Add(Me.lblVDisplayname)
        Me.lblVGroup.Name = "lblVGroup"
        Me.Controls.Add(Me.lblVGroup)
        Me.chkPath.Name = "chkPath"
        Me.Controls.Add(Me.chkPath)
        Me.grbSound.Name = "grbSound"
        Me.Controls.Add(Me.grbSound)
        Me.lblMessageBrowse.Name = "lblMessageBrowse"
        Me.Controls.Add(Me.lblMessageBrowse)
        Me.lblLogoutBrowse.Name = "lblLogoutBrowse"
        Me.Controls.Add(Me.lblLogoutBrowse)
        Me.lblLoginBrowse.Name = "lblLoginBrowse"
        Me.Controls.Add(Me.lblLoginBrowse)
        Me.lblMessagePlay.Name = "lblMessagePlay"
        Me.Controls.Add(Me.lblMessagePlay)
        Me.lblLogoutPlay.Name = "lblLogoutPlay"
        Me.Controls.Add(Me.lblLogoutPlay)
        Me.lblLoginPlay.Name = "lblLoginPlay"
        Me.Controls.Add(Me.lblLoginPlay)
        Me.txtMessage.Name = "txtMessage"
        Me.Controls.Add(Me.txtMessage)
        Me.lblRestoreDefault.Name = "lblRestoreDefault"
        Me.Controls.Add(Me.lblRestoreDefault)
        Me.txtLogout.Name = "txtLogout"
        Me.Controls.Add(Me.txtLogout)
        Me.txtLogin.Name = "txtLogin"
        Me.Controls.Add(Me.txtLogin)
        Me.chkMessage.Name = "chkMessage"
        Me.Controls.Add(Me.chkMessage)
        Me.chkSLogout.Name = "chkSLogout"
        Me.Controls.Add(Me.chkSLogout)
        Me.chkSlogin.Name = "chkSlogin"
        Me.Controls.Add(Me.chkSlogin)
        Me.chkRing.Name = "chkRing"
        Me.Controls.Add(Me.chkRing)
        Me.lblRingBrowse.Name = "lblRingBrowse"
        Me.Controls.Add(Me.lblRingBrowse)
        Me.lblRingPlay.Name = "lblRingPlay"
        Me.Controls.Add(Me.lblRingPlay)
        Me.txtRing.Name = "txtRing"
        Me.Controls.Add(Me.txtRing)
        Me.lblChangePassword.Name = "lblChangePassword"
        Me.Controls.Add(Me.lblChangePassword)
        Me.cbovcap.Name = "cbovcap"
        Me.Controls.Add(Me.cbovcap)
        Me.cbovdev.Name = "cbovdev"
        Me.Controls.Add(Me.cbovdev)
        Me.chkSpellCheck.Name = "chkSpellCheck"
        Me.Controls.Add(Me.chkSpellCheck)
        Me.chkGenpopup.Name = "chkGenpopup"
        Me.Controls.Add(Me.chkGenpopup)
        Me.chkIdle.Name = "chkIdle"
        Me.Controls.Add(Me.chkIdle)
        Me.chkShowPhoto.Name = "chkShowPhoto"
        Me.Controls.Add(Me.chkShowPhoto)
        Me.lblWindowView.Name = "lblWindowView"
        Me.Controls.Add(Me.lblWindowView)
        Me.chkClickChat.Name = "chkClickChat"
        Me.Controls.Add(Me.chkClickChat)
        Me.lblRefreshSound.Name = "lblRefreshSound"
        Me.Controls.Add(Me.lblRefreshSound)
        Me.Label3.Name = "Label3"
        Me.Controls.Add(Me.Label3)
        Me.chkOfflineUser.Name = "chkOfflineUser"
        Me.Controls.Add(Me.chkOfflineUser)
        Me.chkFavouriteUsers.Name = "chkFavouriteUsers"
        Me.Controls.Add(Me.chkFavouriteUsers)
        Me.chkStatusPopup.Name = "chkStatusPopup"
        Me.Controls.Add(Me.chkStatusPopup)
        Me.PnlButton.Name = "PnlButton"
        Me.Controls.Add(Me.PnlButton)
        Me.lblCancelSettings.Name = "lblCancelSettings"
        Me.Controls.Add(Me.lblCancelSettings)
        Me.lblSaveSettings.Name = "lblSaveSettings"
        Me.Controls.Add(Me.lblSaveSettings)
        Me.tblButtons.Name = "tblButtons"
        Me.Controls.Add(Me.tblButtons)
        Me.txtBuzz.Name = "txtBuzz"
        Me.Controls.Add(Me.txtBuzz)
        Me.chkBuzz.Name = "chkBuzz"
        Me.Controls.Add(Me.chkBuzz)
        Me.lblBuzzBrowse.Name = "lblBuzzBrowse"
        Me.Controls.Add(Me.lblBuzzBrowse)
        Me.lblBuzzPlay.Name = "lblBuzzPlay"
        Me.Controls.Add(Me.lblBuzzPlay)
        Me.chkSignOut.Name = "chkSignOut"
        Me.Controls.Add(Me.chkSignOut)
        Me.chkRecentUsers.Name = "chkRecentUsers"
        Me.Controls.Add(Me.chkRecentUsers)
        Me.lblRecFolderPath.Name = "lblRecFolderPath"
        Me.Controls.Add(Me.lblRecFolderPath)
        Me.txtReceivedFolderPath.Name = "txtReceivedFolderPath"
        Me.Controls.Add(Me.txtReceivedFolderPath)
        Me.lblResetFolder.Name = "lblResetFolder"
        Me.Controls.Add(Me.lblResetFolder)
        Me.lblOpenFolder.Name = "lblOpenFolder"
        Me.Controls.Add(Me.lblOpenFolder)
        Me.lblChangeFolder.Name = "lblChangeFolder"
        Me.Controls.Add(Me.lblChangeFolder)
        Me.lblStoragefolder.Name = "lblStoragefolder"
        Me.Controls.Add(Me.lblStoragefolder)
        Me.ChkLeaveGC.Name = "ChkLeaveGC"
        Me.Controls.Add(Me.ChkLeaveGC)
        Me.lblChatView.Name = "lblChatView"
        Me.Controls.Add(Me.lblChatView)
        Me.chkAddOffline.Name = "chkAddOffline"
        Me.Controls.Add(Me.chkAddOffline)
        Me.chkChatclose.Name = "chkChatclose"
        Me.Controls.Add(Me.chkChatclose)
        Me.cbochatclose.Name = "cbochatclose"
        Me.Controls.Add(Me.cbochatclose)
        Me.lblchatclosemin.Name = "lblchatclosemin"
        Me.Controls.Add(Me.lblchatclosemin)
        Me.lnkDownloadLogs.Name = "lnkDownloadLogs"
        Me.Controls.Add(Me.lnkDownloadLogs)
        Me.chkSaveLog.Name = "chkSaveLog"
        Me.Controls.Add(Me.chkSaveLog)
        Me.picCustomGroupLoad.Name = "picCustomGroupLoad"
        Me.Controls.Add(Me.picCustomGroupLoad)
        Me.lblRefreshCusGroup.Name = "lblRefreshCusGroup"
        Me.Controls.Add(Me.lblRefreshCusGroup)
        Me.lblChooseTheme.Name = "lblChooseTheme"
        Me.Controls.Add(Me.lblChooseTheme)
        Me.lblSaveLogNote.Name = "lblSaveLogNote"
        Me.Controls.Add(Me.lblSaveLogNote)
        Me.chkAutoSwitchNewTab.Name = "chkAutoSwitchNewTab"
        Me.Controls.Add(Me.chkAutoSwitchNewTab)
        Me.chkDarkTheme.Name = "chkDarkTheme"
        Me.Controls.Add(Me.chkDarkTheme)
        Me.cboChatView.Name = "cboChatView"
        Me.Controls.Add(Me.cboChatView)
        Me.lnkChatBackground.Name = "lnkChatBackground"
        Me.Controls.Add(Me.lnkChatBackground)
        Me.lblVideoRefresh.Name = "lblVideoRefresh"
        Me.Controls.Add(Me.lblVideoRefresh)
        Me.cboMessageOutputDevices.Name = "cboMessageOutputDevices"
        Me.Controls.Add(Me.cboMessageOutputDevices)
        Me.Label9.Name = "Label9"
        Me.Controls.Add(Me.Label9)
        Me.lblTestVoiceChat.Name = "lblTestVoiceChat"
        Me.Controls.Add(Me.lblTestVoiceChat)
        Me.lblTextVoiceChatStatus.Name = "lblTextVoiceChatStatus"
        Me.Controls.Add(Me.lblTextVoiceChatStatus)
        Me.PanelEx1.Name = "PanelEx1"
        Me.Controls.Add(Me.PanelEx1)
        Me.picvideo.Name = "picvideo"
        Me.Controls.Add(Me.picvideo)
        Me.lbltestvideo.Name = "lbltestvideo"
        Me.Controls.Add(Me.lbltestvideo)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.pnlOther.Name = "pnlOther"
        Me.Controls.Add(Me.pnlOther)
        Me.lblOther.Name = "lblOther"
        Me.Controls.Add(Me.lblOther)
        Me.pnldisp1.Name = "pnldisp1"
        Me.Controls.Add(Me.pnldisp1)
        Me.lblFilter.Name = "lblFilter"
        Me.Controls.Add(Me.lblFilter)
        Me.lblName.Name = "lblName"
        Me.Controls.Add(Me.lblName)
        Me.lblDisplay.Name = "lblDisplay"
        Me.Controls.Add(Me.lblDisplay)
        Me.pnlMsg1.Name = "pnlMsg1"
        Me.Controls.Add(Me.pnlMsg1)
        Me.lblMessage.Name = "lblMessage"
        Me.Controls.Add(Me.lblMessage)
        Me.pnlNetworkk.Name = "pnlNetworkk"
        Me.Controls.Add(Me.pnlNetworkk)
        Me.lblnetwork.Name = "lblnetwork"
        Me.Controls.Add(Me.lblnetwork)
        Me.lblPremsg.Name = "lblPremsg"
        Me.Controls.Add(Me.lblPremsg)
        Me.pnldisplayoptions.Name = "pnldisplayoptions"
        Me.Controls.Add(Me.pnldisplayoptions)
        Me.txtEmail.Name = "txtEmail"
        Me.Controls.Add(Me.txtEmail)
        Me.lblPhone.Name = "lblPhone"
        Me.Controls.Add(Me.lblPhone)
        Me.lblEmail.Name = "lblEmail"
        Me.Controls.Add(Me.lblEmail)
        Me.lblGroup.Name = "lblGroup"
        Me.Controls.Add(Me.lblGroup)
        Me.lblDisplayname.Name = "lblDisplayname"
        Me.Controls.Add(Me.lblDisplayname)
        Me.pnlHideUser.Name = "pnlHideUser"
        Me.Controls.Add(Me.pnlHideUser)
        Me.lsvHideuser.Name = "lsvHideuser"
        Me.Controls.Add(Me.lsvHideuser)
        Me.lblHide1.Name = "lblHide1"
        Me.Controls.Add(Me.lblHide1)
        Me.pnlPreset.Name = "pnlPreset"
        Me.Controls.Add(Me.pnlPreset)
        Me.lblPremsg3.Name = "lblPremsg3"
        Me.Controls.Add(Me.lblPremsg3)
        Me.lblPremsg2.Name = "lblPremsg2"
        Me.Controls.Add(Me.lblPremsg2)
        Me.lblPremsg1.Name = "lblPremsg1"
        Me.Controls.Add(Me.lblPremsg1)
        Me.cboPreSend.Name = "cboPreSend"
        Me.Controls.Add(Me.cboPreSend)
        Me.cboPreKeys.Name = "cboPreKeys"
        Me.Controls.Add(Me.cboPreKeys)
        Me.txtPremsg1.Name = "txtPremsg1"
        Me.Controls.Add(Me.txtPremsg1)
        Me.lblEscmsg.Name = "lblEscmsg"
        Me.Controls.Add(Me.lblEscmsg)
        Me.txtPhone.Name = "txtPhone"
        Me.Controls.Add(Me.txtPhone)
        Me.lblGeneral.Name = "lblGeneral"
        Me.Controls.Add(Me.lblGeneral)
        Me.lblChat.Name = "lblChat"
        Me.Controls.Add(Me.lblChat)
        Me.lblLinkserver.Name = "lblLinkserver"
        Me.Controls.Add(Me.lblLinkserver)
        Me.pnlEscape.Name = "pnlEscape"
        Me.Controls.Add(Me.pnlEscape)
        Me.lsvEscape.Name = "lsvEscape"
        Me.Controls.Add(Me.lsvEscape)
        Me.txtEscape.Name = "txtEscape"
        Me.Controls.Add(Me.txtEscape)
        Me.lblEscape3.Name = "lblEscape3"
        Me.Controls.Add(Me.lblEscape3)
        Me.lblEscape2.Name = "lblEscape2"
        Me.Controls.Add(Me.lblEscape2)
        Me.pnlchat.Name = "pnlchat"
        Me.Controls.Add(Me.pnlchat)
        Me.chkChatidle.Name = "chkChatidle"
        Me.Controls.Add(Me.chkChatidle)
        Me.cboPopup.Name = "cboPopup"
        Me.Controls.Add(Me.cboPopup)
        Me.lblPopup.Name = "lblPopup"
        Me.Controls.Add(Me.lblPopup)
        Me.chkAutocopy.Name = "chkAutocopy"
        Me.Controls.Add(Me.chkAutocopy)
        Me.pnlGeneral.Name = "pnlGeneral"
        Me.Controls.Add(Me.pnlGeneral)
        Me.lblIdlemin.Name = "lblIdlemin"
        Me.Controls.Add(Me.lblIdlemin)
        Me.cboIdle.Name = "cboIdle"
        Me.Controls.Add(Me.cboIdle)
        Me.chkStartup.Name = "chkStartup"
        Me.Controls.Add(Me.chkStartup)
        Me.chkGenexit.Name = "chkGenexit"
        Me.Controls.Add(Me.chkGenexit)
        Me.lblLanguage.Name = "lblLanguage"
        Me.Controls.Add(Me.lblLanguage)
        Me.cboLanguage.Name = "cboLanguage"
        Me.Controls.Add(Me.cboLanguage)
        Me.Name = "frmSettings"
        Me.ResumeLayout(False)
    End Sub
End Class
