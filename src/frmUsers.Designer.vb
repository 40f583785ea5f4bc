Partial Class frmUsers
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Dim dataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim dataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.dgvUsers = New System.Windows.Forms.DataGridView()
        Me.dgvFilterUsers = New System.Windows.Forms.DataGridView()
        Me.mnuUser = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuChat = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSendClipboardText = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSendClipboardImage = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSend = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAnnouncementS = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMailS = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileS = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparatorU = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuGroupChat = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGroupAnnouncement = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGroupMail = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuChatGroups = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAlertOnStatusChange = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFavoriteGroup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFavoriteUser = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMyGroup = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuNewGroup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEditGroup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDeleteGroup = New System.Windows.Forms.ToolStripMenuItem()
        Me.sepMnuGroup = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuShowOnlyOpenedChats = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSortBy = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSortGroups = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSortName = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSortGender = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuView = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPopup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTabbed = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTiles = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuDarkMode = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuviewsep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuShowProfilePicture = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuExpandall = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCollapseall = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuviewsep = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuEditChatRoom = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDeleteChatRoom = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFavoriteChatRoom = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMyFavoriteRoom = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRoomSep = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuOpenReceivedFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSsettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuViewLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserProperties = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSignout = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAddChatRooms = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSetting = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuSetttings = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCustomStatus = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuPresetMsg = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.PnlFavouriteTab = New System.Windows.Forms.Panel()
        Me.lblRecent = New System.Windows.Forms.Label()
        Me.lblFavouriteUser = New System.Windows.Forms.Label()
        Me.lblAllUser = New System.Windows.Forms.Label()
        Me.lblNouser = New System.Windows.Forms.Label()
        Me.mnuShowOpenedChats = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuShowOpenedChat = New System.Windows.Forms.ToolStripMenuItem()
        Me.UserToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblCreateGroup = New System.Windows.Forms.Label()
        Me.lblHideScrollbar = New System.Windows.Forms.Label()
        CType(Me.dgvUsers, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvFilterUsers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuUser.SuspendLayout()
        Me.mnuSetting.SuspendLayout()
        Me.PnlFavouriteTab.SuspendLayout()
        Me.mnuShowOpenedChats.SuspendLayout()
        Me.SuspendLayout()
        '
        'dgvUsers
        '
        Me.dgvUsers.AllowDrop = True
        Me.dgvUsers.AllowUserToResizeColumns = False
        Me.dgvUsers.AllowUserToResizeRows = False
        Me.dgvUsers.BackgroundColor = System.Drawing.Color.White
        Me.dgvUsers.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgvUsers.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.dgvUsers.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgvUsers.ColumnHeadersVisible = False
        dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        dataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Window
        dataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        dataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.ControlText
        dataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.HighlightText
        dataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        dataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvUsers.DefaultCellStyle = dataGridViewCellStyle1
        Me.dgvUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvUsers.GridColor = System.Drawing.Color.White
        Me.dgvUsers.Location = New System.Drawing.Point(0, 30)
        Me.dgvUsers.MultiSelect = False
        Me.dgvUsers.Name = "dgvUsers"
        Me.dgvUsers.ReadOnly = True
        Me.dgvUsers.RowHeadersVisible = False
        Me.dgvUsers.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvUsers.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvUsers.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvUsers.ShowCellToolTips = False
        Me.dgvUsers.Size = New System.Drawing.Size(260, 320)
        Me.dgvUsers.TabIndex = 3
        Me.dgvUsers.Tag = "U"
        '
        'dgvFilterUsers
        '
        Me.dgvFilterUsers.AllowDrop = True
        Me.dgvFilterUsers.AllowUserToAddRows = False
        Me.dgvFilterUsers.AllowUserToResizeColumns = False
        Me.dgvFilterUsers.AllowUserToResizeRows = False
        Me.dgvFilterUsers.BackgroundColor = System.Drawing.Color.White
        Me.dgvFilterUsers.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgvFilterUsers.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.dgvFilterUsers.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgvFilterUsers.ColumnHeadersVisible = False
        dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        dataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        dataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        dataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        dataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.HighlightText
        dataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvFilterUsers.DefaultCellStyle = dataGridViewCellStyle2
        Me.dgvFilterUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvFilterUsers.GridColor = System.Drawing.Color.White
        Me.dgvFilterUsers.Location = New System.Drawing.Point(0, 0)
        Me.dgvFilterUsers.MultiSelect = False
        Me.dgvFilterUsers.Name = "dgvFilterUsers"
        Me.dgvFilterUsers.RowHeadersVisible = False
        Me.dgvFilterUsers.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvFilterUsers.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvFilterUsers.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvFilterUsers.Size = New System.Drawing.Size(260, 350)
        Me.dgvFilterUsers.TabIndex = 4
        Me.dgvFilterUsers.Tag = "U"
        Me.dgvFilterUsers.Visible = False
        '
        'mnuUser
        '
        Me.mnuUser.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuUser.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuChat, Me.mnuSendClipboardText, Me.mnuSendClipboardImage, Me.mnuSend, Me.ToolStripSeparatorU, Me.mnuGroupChat, Me.mnuGroupAnnouncement, Me.mnuGroupMail, Me.mnuChatGroups, Me.ToolStripSeparator2, Me.mnuAlertOnStatusChange, Me.mnuFavoriteGroup, Me.mnuFavoriteUser, Me.mnuMyGroup, Me.ToolStripSeparator4, Me.mnuNewGroup, Me.mnuEditGroup, Me.mnuDeleteGroup, Me.sepMnuGroup, Me.mnuShowOnlyOpenedChats, Me.mnuSortBy, Me.mnuView, Me.mnuviewsep, Me.mnuEditChatRoom, Me.mnuDeleteChatRoom, Me.mnuFavoriteChatRoom, Me.mnuMyFavoriteRoom, Me.mnuRoomSep, Me.mnuOpenReceivedFolder, Me.mnuSsettings, Me.mnuViewLog, Me.mnuUserProperties, Me.ToolStripSeparator1, Me.mnuSignout, Me.mnuAddChatRooms})
        Me.mnuUser.Name = "mnuStatus"
        Me.mnuUser.Size = New System.Drawing.Size(212, 662)
        '
        'mnuChat
        '
        Me.mnuChat.Name = "mnuChat"
        Me.mnuChat.Size = New System.Drawing.Size(211, 22)
        Me.mnuChat.Text = "Chat"
        '
        'mnuSendClipboardText
        '
        Me.mnuSendClipboardText.Name = "mnuSendClipboardText"
        Me.mnuSendClipboardText.Size = New System.Drawing.Size(211, 22)
        Me.mnuSendClipboardText.Text = "Send Clipboard Text"
        '
        'mnuSendClipboardImage
        '
        Me.mnuSendClipboardImage.Name = "mnuSendClipboardImage"
        Me.mnuSendClipboardImage.Size = New System.Drawing.Size(211, 22)
        Me.mnuSendClipboardImage.Text = "Send Clipboard Image"
        '
        'mnuSend
        '
        Me.mnuSend.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAnnouncementS, Me.mnuMailS, Me.mnuFileS})
        Me.mnuSend.Name = "mnuSend"
        Me.mnuSend.Size = New System.Drawing.Size(211, 22)
        Me.mnuSend.Text = "Send"
        '
        'mnuAnnouncementS
        '
        Me.mnuAnnouncementS.Name = "mnuAnnouncementS"
        Me.mnuAnnouncementS.Size = New System.Drawing.Size(157, 22)
        Me.mnuAnnouncementS.Text = "Announcement"
        '
        'mnuMailS
        '
        Me.mnuMailS.Name = "mnuMailS"
        Me.mnuMailS.Size = New System.Drawing.Size(157, 22)
        Me.mnuMailS.Text = "Mail"
        '
        'mnuFileS
        '
        Me.mnuFileS.Name = "mnuFileS"
        Me.mnuFileS.Size = New System.Drawing.Size(157, 22)
        Me.mnuFileS.Text = "File"
        '
        'ToolStripSeparatorU
        '
        Me.ToolStripSeparatorU.Name = "ToolStripSeparatorU"
        Me.ToolStripSeparatorU.Size = New System.Drawing.Size(208, 6)
        '
        'mnuGroupChat
        '
        Me.mnuGroupChat.Name = "mnuGroupChat"
        Me.mnuGroupChat.Size = New System.Drawing.Size(211, 22)
        Me.mnuGroupChat.Text = "Group Chat"
        '
        'mnuGroupAnnouncement
        '
        Me.mnuGroupAnnouncement.Name = "mnuGroupAnnouncement"
        Me.mnuGroupAnnouncement.Size = New System.Drawing.Size(211, 22)
        Me.mnuGroupAnnouncement.Text = "Group Announcement"
        Me.mnuGroupAnnouncement.Visible = False
        '
        'mnuGroupMail
        '
        Me.mnuGroupMail.Name = "mnuGroupMail"
        Me.mnuGroupMail.Size = New System.Drawing.Size(211, 22)
        Me.mnuGroupMail.Text = "Group Mail"
        Me.mnuGroupMail.Visible = False
        '
        'mnuChatGroups
        '
        Me.mnuChatGroups.Name = "mnuChatGroups"
        Me.mnuChatGroups.Size = New System.Drawing.Size(211, 22)
        Me.mnuChatGroups.Text = "Groups"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(208, 6)
        '
        'mnuAlertOnStatusChange
        '
        Me.mnuAlertOnStatusChange.CheckOnClick = True
        Me.mnuAlertOnStatusChange.Name = "mnuAlertOnStatusChange"
        Me.mnuAlertOnStatusChange.Size = New System.Drawing.Size(211, 22)
        Me.mnuAlertOnStatusChange.Text = "Alert On Status Change"
        Me.mnuAlertOnStatusChange.Visible = False
        '
        'mnuFavoriteGroup
        '
        Me.mnuFavoriteGroup.CheckOnClick = True
        Me.mnuFavoriteGroup.Name = "mnuFavoriteGroup"
        Me.mnuFavoriteGroup.Size = New System.Drawing.Size(211, 22)
        Me.mnuFavoriteGroup.Text = "Favorite Department"
        '
        'mnuFavoriteUser
        '
        Me.mnuFavoriteUser.CheckOnClick = True
        Me.mnuFavoriteUser.Name = "mnuFavoriteUser"
        Me.mnuFavoriteUser.Size = New System.Drawing.Size(211, 22)
        Me.mnuFavoriteUser.Text = "Favorite User"
        Me.mnuFavoriteUser.Visible = False
        '
        'mnuMyGroup
        '
        Me.mnuMyGroup.Name = "mnuMyGroup"
        Me.mnuMyGroup.Size = New System.Drawing.Size(211, 22)
        Me.mnuMyGroup.Text = "Add to..."
        Me.mnuMyGroup.Visible = False
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(208, 6)
        '
        'mnuNewGroup
        '
        Me.mnuNewGroup.Name = "mnuNewGroup"
        Me.mnuNewGroup.Size = New System.Drawing.Size(211, 22)
        Me.mnuNewGroup.Text = "New Group"
        Me.mnuNewGroup.Visible = False
        '
        'mnuEditGroup
        '
        Me.mnuEditGroup.Name = "mnuEditGroup"
        Me.mnuEditGroup.Size = New System.Drawing.Size(211, 22)
        Me.mnuEditGroup.Text = "Edit Group"
        Me.mnuEditGroup.Visible = False
        '
        'mnuDeleteGroup
        '
        Me.mnuDeleteGroup.Name = "mnuDeleteGroup"
        Me.mnuDeleteGroup.Size = New System.Drawing.Size(211, 22)
        Me.mnuDeleteGroup.Text = "Delete Group"
        Me.mnuDeleteGroup.Visible = False
        '
        'sepMnuGroup
        '
        Me.sepMnuGroup.Name = "sepMnuGroup"
        Me.sepMnuGroup.Size = New System.Drawing.Size(208, 6)
        '
        'mnuShowOnlyOpenedChats
        '
        Me.mnuShowOnlyOpenedChats.Name = "mnuShowOnlyOpenedChats"
        Me.mnuShowOnlyOpenedChats.Size = New System.Drawing.Size(211, 22)
        Me.mnuShowOnlyOpenedChats.Text = "Show Only Opened Chats"
        '
        'mnuSortBy
        '
        Me.mnuSortBy.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSortGroups, Me.mnuSortName, Me.mnuSortGender})
        Me.mnuSortBy.Name = "mnuSortBy"
        Me.mnuSortBy.Size = New System.Drawing.Size(211, 22)
        Me.mnuSortBy.Text = "Sort By"
        '
        'mnuSortGroups
        '
        Me.mnuSortGroups.Name = "mnuSortGroups"
        Me.mnuSortGroups.Size = New System.Drawing.Size(142, 22)
        Me.mnuSortGroups.Text = "Departments"
        '
        'mnuSortName
        '
        Me.mnuSortName.Name = "mnuSortName"
        Me.mnuSortName.Size = New System.Drawing.Size(142, 22)
        Me.mnuSortName.Text = "Name"
        '
        'mnuSortGender
        '
        Me.mnuSortGender.Name = "mnuSortGender"
        Me.mnuSortGender.Size = New System.Drawing.Size(142, 22)
        Me.mnuSortGender.Text = "Gender"
        Me.mnuSortGender.Visible = False
        '
        'mnuView
        '
        Me.mnuView.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuPopup, Me.mnuTabbed, Me.mnuTiles, Me.ToolStripSeparator5, Me.mnuDarkMode, Me.mnuviewsep1, Me.mnuShowProfilePicture, Me.ToolStripSeparator3, Me.mnuExpandall, Me.mnuCollapseall})
        Me.mnuView.Name = "mnuView"
        Me.mnuView.Size = New System.Drawing.Size(211, 22)
        Me.mnuView.Text = "View"
        '
        'mnuPopup
        '
        Me.mnuPopup.CheckOnClick = True
        Me.mnuPopup.Name = "mnuPopup"
        Me.mnuPopup.Size = New System.Drawing.Size(180, 22)
        Me.mnuPopup.Text = "Popup"
        '
        'mnuTabbed
        '
        Me.mnuTabbed.CheckOnClick = True
        Me.mnuTabbed.Name = "mnuTabbed"
        Me.mnuTabbed.Size = New System.Drawing.Size(180, 22)
        Me.mnuTabbed.Text = "Tabbed"
        '
        'mnuTiles
        '
        Me.mnuTiles.CheckOnClick = True
        Me.mnuTiles.Name = "mnuTiles"
        Me.mnuTiles.Size = New System.Drawing.Size(180, 22)
        Me.mnuTiles.Text = "Tiles"
        Me.mnuTiles.Visible = False
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(177, 6)
        '
        'mnuDarkMode
        '
        Me.mnuDarkMode.Name = "mnuDarkMode"
        Me.mnuDarkMode.Size = New System.Drawing.Size(180, 22)
        Me.mnuDarkMode.Text = "Dark Mode"
        '
        'mnuviewsep1
        '
        Me.mnuviewsep1.Name = "mnuviewsep1"
        Me.mnuviewsep1.Size = New System.Drawing.Size(177, 6)
        '
        'mnuShowProfilePicture
        '
        Me.mnuShowProfilePicture.CheckOnClick = True
        Me.mnuShowProfilePicture.Name = "mnuShowProfilePicture"
        Me.mnuShowProfilePicture.Size = New System.Drawing.Size(180, 22)
        Me.mnuShowProfilePicture.Text = "Show Profile Picture"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(177, 6)
        '
        'mnuExpandall
        '
        Me.mnuExpandall.Name = "mnuExpandall"
        Me.mnuExpandall.Size = New System.Drawing.Size(180, 22)
        Me.mnuExpandall.Text = "Expand All"
        '
        'mnuCollapseall
        '
        Me.mnuCollapseall.Name = "mnuCollapseall"
        Me.mnuCollapseall.Size = New System.Drawing.Size(180, 22)
        Me.mnuCollapseall.Text = "Collapse All"
        '
        'mnuviewsep
        '
        Me.mnuviewsep.Name = "mnuviewsep"
        Me.mnuviewsep.Size = New System.Drawing.Size(208, 6)
        '
        'mnuEditChatRoom
        '
        Me.mnuEditChatRoom.Name = "mnuEditChatRoom"
        Me.mnuEditChatRoom.Size = New System.Drawing.Size(211, 22)
        Me.mnuEditChatRoom.Text = "Edit Chat Room"
        '
        'mnuDeleteChatRoom
        '
        Me.mnuDeleteChatRoom.Name = "mnuDeleteChatRoom"
        Me.mnuDeleteChatRoom.Size = New System.Drawing.Size(211, 22)
        Me.mnuDeleteChatRoom.Text = "Remove From Chat Room"
        '
        'mnuFavoriteChatRoom
        '
        Me.mnuFavoriteChatRoom.Name = "mnuFavoriteChatRoom"
        Me.mnuFavoriteChatRoom.Size = New System.Drawing.Size(211, 22)
        Me.mnuFavoriteChatRoom.Text = "Favorite Chat Room"
        Me.mnuFavoriteChatRoom.Visible = False
        '
        'mnuMyFavoriteRoom
        '
        Me.mnuMyFavoriteRoom.Name = "mnuMyFavoriteRoom"
        Me.mnuMyFavoriteRoom.Size = New System.Drawing.Size(211, 22)
        Me.mnuMyFavoriteRoom.Text = "Add to..."
        Me.mnuMyFavoriteRoom.Visible = False
        '
        'mnuRoomSep
        '
        Me.mnuRoomSep.Name = "mnuRoomSep"
        Me.mnuRoomSep.Size = New System.Drawing.Size(208, 6)
        Me.mnuRoomSep.Visible = False
        '
        'mnuOpenReceivedFolder
        '
        Me.mnuOpenReceivedFolder.Name = "mnuOpenReceivedFolder"
        Me.mnuOpenReceivedFolder.Size = New System.Drawing.Size(211, 22)
        Me.mnuOpenReceivedFolder.Text = "Open Received Folder"
        '
        'mnuSsettings
        '
        Me.mnuSsettings.Name = "mnuSsettings"
        Me.mnuSsettings.Size = New System.Drawing.Size(211, 22)
        Me.mnuSsettings.Text = "Settings"
        '
        'mnuViewLog
        '
        Me.mnuViewLog.Name = "mnuViewLog"
        Me.mnuViewLog.Size = New System.Drawing.Size(211, 22)
        Me.mnuViewLog.Text = "View Log"
        '
        'mnuUserProperties
        '
        Me.mnuUserProperties.Name = "mnuUserProperties"
        Me.mnuUserProperties.Size = New System.Drawing.Size(211, 22)
        Me.mnuUserProperties.Text = "View Profile"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(208, 6)
        '
        'mnuSignout
        '
        Me.mnuSignout.Name = "mnuSignout"
        Me.mnuSignout.Size = New System.Drawing.Size(211, 22)
        Me.mnuSignout.Text = "Signout"
        '
        'mnuAddChatRooms
        '
        Me.mnuAddChatRooms.Name = "mnuAddChatRooms"
        Me.mnuAddChatRooms.Size = New System.Drawing.Size(211, 22)
        Me.mnuAddChatRooms.Text = "Create a Chat Room"
        '
        'mnuSetting
        '
        Me.mnuSetting.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuSetting.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSetttings})
        Me.mnuSetting.Name = "mnuSettings"
        Me.mnuSetting.Size = New System.Drawing.Size(117, 26)
        '
        'mnuSetttings
        '
        Me.mnuSetttings.Name = "mnuSetttings"
        Me.mnuSetttings.Size = New System.Drawing.Size(116, 22)
        Me.mnuSetttings.Text = "Settings"
        '
        'mnuCustomStatus
        '
        Me.mnuCustomStatus.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuCustomStatus.Name = "mnuStatus"
        Me.mnuCustomStatus.ShowImageMargin = False
        Me.mnuCustomStatus.Size = New System.Drawing.Size(36, 4)
        '
        'mnuPresetMsg
        '
        Me.mnuPresetMsg.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuPresetMsg.Name = "mnuChatSend"
        Me.mnuPresetMsg.ShowImageMargin = False
        Me.mnuPresetMsg.Size = New System.Drawing.Size(36, 4)
        '
        'PnlFavouriteTab
        '
        Me.PnlFavouriteTab.Controls.Add(Me.lblRecent)
        Me.PnlFavouriteTab.Controls.Add(Me.lblFavouriteUser)
        Me.PnlFavouriteTab.Controls.Add(Me.lblAllUser)
        Me.PnlFavouriteTab.Dock = System.Windows.Forms.DockStyle.Top
        Me.PnlFavouriteTab.Location = New System.Drawing.Point(0, 0)
        Me.PnlFavouriteTab.Name = "PnlFavouriteTab"
        Me.PnlFavouriteTab.Padding = New System.Windows.Forms.Padding(0, 0, 0, 6)
        Me.PnlFavouriteTab.Size = New System.Drawing.Size(260, 30)
        Me.PnlFavouriteTab.TabIndex = 5
        Me.PnlFavouriteTab.Visible = False
        '
        'lblRecent
        '
        Me.lblRecent.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblRecent.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRecent.ForeColor = System.Drawing.Color.Gray
        Me.lblRecent.Location = New System.Drawing.Point(170, 0)
        Me.lblRecent.Name = "lblRecent"
        Me.lblRecent.Padding = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.lblRecent.Size = New System.Drawing.Size(85, 24)
        Me.lblRecent.TabIndex = 1
        Me.lblRecent.Text = "Recent"
        Me.lblRecent.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblFavouriteUser
        '
        Me.lblFavouriteUser.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblFavouriteUser.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFavouriteUser.ForeColor = System.Drawing.Color.Gray
        Me.lblFavouriteUser.Location = New System.Drawing.Point(85, 0)
        Me.lblFavouriteUser.Name = "lblFavouriteUser"
        Me.lblFavouriteUser.Padding = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.lblFavouriteUser.Size = New System.Drawing.Size(85, 24)
        Me.lblFavouriteUser.TabIndex = 1
        Me.lblFavouriteUser.Text = "My"
        Me.lblFavouriteUser.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblAllUser
        '
        Me.lblAllUser.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblAllUser.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAllUser.ForeColor = System.Drawing.Color.Gray
        Me.lblAllUser.Location = New System.Drawing.Point(0, 0)
        Me.lblAllUser.Name = "lblAllUser"
        Me.lblAllUser.Padding = New System.Windows.Forms.Padding(0, 0, 1, 3)
        Me.lblAllUser.Size = New System.Drawing.Size(85, 24)
        Me.lblAllUser.TabIndex = 0
        Me.lblAllUser.Text = "All"
        Me.lblAllUser.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblNouser
        '
        Me.lblNouser.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblNouser.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNouser.ForeColor = System.Drawing.SystemColors.GrayText
        Me.lblNouser.Location = New System.Drawing.Point(0, 0)
        Me.lblNouser.Name = "lblNouser"
        Me.lblNouser.Padding = New System.Windows.Forms.Padding(15, 10, 10, 0)
        Me.lblNouser.Size = New System.Drawing.Size(260, 350)
        Me.lblNouser.TabIndex = 6
        Me.lblNouser.Text = "My Groups, where you can list users under Favorite or your own group."
        Me.lblNouser.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lblNouser.Visible = False
        '
        'mnuShowOpenedChats
        '
        Me.mnuShowOpenedChats.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuShowOpenedChats.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuShowOpenedChats.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuShowOpenedChat})
        Me.mnuShowOpenedChats.Name = "mnuHistory"
        Me.mnuShowOpenedChats.ShowCheckMargin = True
        Me.mnuShowOpenedChats.ShowImageMargin = False
        Me.mnuShowOpenedChats.Size = New System.Drawing.Size(210, 26)
        '
        'mnuShowOpenedChat
        '
        Me.mnuShowOpenedChat.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuShowOpenedChat.Name = "mnuShowOpenedChat"
        Me.mnuShowOpenedChat.Size = New System.Drawing.Size(209, 22)
        Me.mnuShowOpenedChat.Text = "Show Only Opened Chats"
        '
        'lblCreateGroup
        '
        Me.lblCreateGroup.BackColor = System.Drawing.Color.FromArgb(CType(CType(66, Byte), Integer), CType(CType(139, Byte), Integer), CType(CType(202, Byte), Integer))
        Me.lblCreateGroup.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblCreateGroup.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCreateGroup.ForeColor = System.Drawing.Color.White
        Me.lblCreateGroup.Location = New System.Drawing.Point(69, 83)
        Me.lblCreateGroup.Name = "lblCreateGroup"
        Me.lblCreateGroup.Padding = New System.Windows.Forms.Padding(3)
        Me.lblCreateGroup.Size = New System.Drawing.Size(93, 23)
        Me.lblCreateGroup.TabIndex = 7
        Me.lblCreateGroup.Text = "Create Group"
        Me.lblCreateGroup.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblCreateGroup.Visible = False
        '
        'lblHideScrollbar
        '
        Me.lblHideScrollbar.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblHideScrollbar.Location = New System.Drawing.Point(243, 30)
        Me.lblHideScrollbar.Name = "lblHideScrollbar"
        Me.lblHideScrollbar.Size = New System.Drawing.Size(17, 320)
        Me.lblHideScrollbar.TabIndex = 9
        Me.lblHideScrollbar.Visible = False
        '
        'frmUsers
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScrollMargin = New System.Drawing.Size(15, 0)
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(260, 350)
        Me.Controls.Add(Me.lblHideScrollbar)
        Me.Controls.Add(Me.dgvUsers)
        Me.Controls.Add(Me.lblCreateGroup)
        Me.Controls.Add(Me.PnlFavouriteTab)
        Me.Controls.Add(Me.lblNouser)
        Me.Controls.Add(Me.dgvFilterUsers)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmUsers"
        Me.Text = "frmUsers"
        CType(Me.dgvUsers, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvFilterUsers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuUser.ResumeLayout(False)
        Me.mnuSetting.ResumeLayout(False)
        Me.PnlFavouriteTab.ResumeLayout(False)
        Me.mnuShowOpenedChats.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
