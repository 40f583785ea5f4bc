Imports OM.Plugin

Partial Class ChatMaster
    Inherits Details

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ChatMaster))
        Me.mnuCloseTabs = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuCloseTab = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuCloseOtherTab = New System.Windows.Forms.ToolStripMenuItem
        Me.ChatPanel = New System.Windows.Forms.Panel()
        Me.lstUserArg = New System.Windows.Forms.DataGridView()
        Me.pnlReceive = New System.Windows.Forms.Panel()
        Me.pnlPluginContainer = New OM.PanelEx()
        Me.lblSearchStatus = New System.Windows.Forms.Label()
        Me.lblnotifyRemind = New System.Windows.Forms.Label()
        Me.picArrowBlink = New System.Windows.Forms.PictureBox()
        Me.picReplyMsgArrow = New System.Windows.Forms.PictureBox()
        Me.pnlViewLog = New System.Windows.Forms.Panel()
        Me.webChat = New OM.WebBrowserEx()
        Me.pnlChatTool = New System.Windows.Forms.Panel()
        Me.pnlSearch = New System.Windows.Forms.Panel()
        Me.txtSearchLog = New System.Windows.Forms.TextBox()
        Me.lblCloseSearch = New System.Windows.Forms.Label()
        Me.lblSearchUp = New System.Windows.Forms.Label()
        Me.lblSearchDown = New System.Windows.Forms.Label()
        Me.lblViewLog = New System.Windows.Forms.Label()
        Me.lblStarredMsg = New System.Windows.Forms.Label()
        Me.lblSearchLog = New System.Windows.Forms.Label()
        Me.pnlChatToolContainer = New System.Windows.Forms.Panel()
        Me.picSmiley = New System.Windows.Forms.PictureBox()
        Me.picVoiceChat = New System.Windows.Forms.PictureBox()
        Me.picMore = New System.Windows.Forms.PictureBox()
        Me.reqPanel = New System.Windows.Forms.Panel()
        Me.pnlMoreIcons = New System.Windows.Forms.Panel()
        Me.picScreenClipper = New System.Windows.Forms.PictureBox()
        Me.picSeal = New System.Windows.Forms.PictureBox()
        Me.picPresetMessage = New System.Windows.Forms.PictureBox()
        Me.picBuzz = New System.Windows.Forms.PictureBox()
        Me.picText = New System.Windows.Forms.PictureBox()
        Me.picFileSend = New System.Windows.Forms.PictureBox()
        Me.picViewDesktop = New System.Windows.Forms.PictureBox()
        Me.picVideoChat = New System.Windows.Forms.PictureBox()
        Me.picAudioRec = New System.Windows.Forms.PictureBox()
        Me.picAcknowledgment = New System.Windows.Forms.PictureBox()
        Me.lblChatStatus = New System.Windows.Forms.Label()
        Me.SplitterEX1 = New OM.SplitterEX()
        Me.pnlSendContainer = New System.Windows.Forms.Panel()
        Me.txtSend = New OM.UndoTextBox()
        Me.PnlCancelEdit = New System.Windows.Forms.Panel()
        Me.CancelEdit = New System.Windows.Forms.LinkLabel()
        Me.lstBooleanArg = New System.Windows.Forms.ListBox()
        Me.txtCmdArgTooltip = New System.Windows.Forms.TextBox()
        Me.picVideoconference = New System.Windows.Forms.PictureBox()
        Me.GallerySeparator = New System.Windows.Forms.ToolStripSeparator()
        Me.picSnip = New System.Windows.Forms.PictureBox()
        Me.picMicMute = New System.Windows.Forms.PictureBox()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.mnuChatSend = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuCutSend = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuCopySend = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuPasteSend = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSendClipboard = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAllowEnter = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuPresetMessages = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSendAsTable = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuDeleteSend = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSelectAllSend = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuChatReceive = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuCopyReceive = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuCopyLastMessage = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSendClipboardImage = New System.Windows.Forms.ToolStripMenuItem
        Me.mnustarredmsg = New System.Windows.Forms.ToolStripMenuItem
        Me.tsSepEditMessage = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuEditMessage = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuDeleteMessage = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuReplyMessage = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuReplyPrivately = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuForwardMessage = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuOpenFileFolder = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuMoveFile = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuAcknowledgeMessage = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSendAcknowledgedMessage = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuCreateAsTask = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSelectAllChat = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewLog = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuToday = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuYesterday = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuLast3Days = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuLast7Days = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuLast1Month = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuLast3Months = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuAllLog = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuPrint = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHistory = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuToday1 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuYesterday1 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuLast3Days1 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuLast7Days1 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuLast1Month1 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuLast3Months1 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuAllHistory = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.TmrAutoCopy = New System.Windows.Forms.Timer(Me.components)
        Me.TmrArrowBlink = New System.Windows.Forms.Timer(Me.components)
        Me.mnuMoreHistory = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuEarlierMessage = New System.Windows.Forms.ToolStripMenuItem
        Me.NHunspellTextBoxExtender1 = New NHunspellExtender.NHunspellTextBoxExtender
        Me.mnuShowToolbars = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuShowToolbar = New System.Windows.Forms.ToolStripMenuItem
        Me.TmrChatclose = New System.Windows.Forms.Timer(Me.components)
        Me.mnuGroupChat = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuUsers = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuGroups = New System.Windows.Forms.ToolStripMenuItem
        Me.tssDeparments = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuChatGroups = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAllgcusers = New System.Windows.Forms.ToolStripMenuItem
        Me.pnlTitlebar.SuspendLayout()
        Me.mnuCloseTabs.SuspendLayout()
        Me.ChatPanel.SuspendLayout()
        CType(Me.lstUserArg, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlReceive.SuspendLayout()
        CType(Me.picArrowBlink, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlChatTool.SuspendLayout()
        Me.pnlSearch.SuspendLayout()
        Me.pnlChatToolContainer.SuspendLayout()
        CType(Me.picSmiley, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picVoiceChat, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picMore, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlMoreIcons.SuspendLayout()
        CType(Me.picScreenClipper, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picSeal, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picPresetMessage, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picBuzz, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picText, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picFileSend, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picViewDesktop, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picVideoChat, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picAudioRec, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picAcknowledgment, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlSendContainer.SuspendLayout()
        Me.PnlCancelEdit.SuspendLayout()
        CType(Me.picVideoconference, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picSnip, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picMicMute, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuChatSend.SuspendLayout()
        Me.mnuChatReceive.SuspendLayout()
        Me.mnuHistory.SuspendLayout()
        Me.mnuMoreHistory.SuspendLayout()
        CType(Me.NHunspellTextBoxExtender1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuShowToolbars.SuspendLayout()
        Me.mnuGroupChat.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        CType(Me.lblTitle, System.Windows.Forms.Control).Size = New System.Drawing.Size(428, 25)
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(468, 0)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(493, 0)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.OM_icon
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(518, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(5, 0)
        Me.pnlTitlebar.Size = New System.Drawing.Size(568, 25)
        '
        'mnuCloseTabs
        '
        Me.mnuCloseTabs.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCloseTab, Me.mnuCloseOtherTab})
        Me.mnuCloseTabs.Name = "mnuCloseTabs"
        Me.mnuCloseTabs.ShowImageMargin = False
        Me.mnuCloseTabs.Size = New System.Drawing.Size(138, 48)
        '
        'mnuCloseTab
        '
        Me.mnuCloseTab.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuCloseTab.Name = "mnuCloseTab"
        Me.mnuCloseTab.Size = New System.Drawing.Size(137, 22)
        Me.mnuCloseTab.Text = "Close Tab"
        '
        'mnuCloseOtherTab
        '
        Me.mnuCloseOtherTab.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuCloseOtherTab.Name = "mnuCloseOtherTab"
        Me.mnuCloseOtherTab.Size = New System.Drawing.Size(137, 22)
        Me.mnuCloseOtherTab.Text = "Close Other Tabs"
        '
        'ChatPanel
        '
        Me.ChatPanel.Controls.Add(Me.lstUserArg)
        Me.ChatPanel.Controls.Add(Me.pnlReceive)
        Me.ChatPanel.Controls.Add(Me.pnlChatTool)
        Me.ChatPanel.Controls.Add(Me.SplitterEX1)
        Me.ChatPanel.Controls.Add(Me.pnlSendContainer)
        Me.ChatPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ChatPanel.Location = New System.Drawing.Point(5, 25)
        Me.ChatPanel.Name = "ChatPanel"
        Me.ChatPanel.Size = New System.Drawing.Size(568, 390)
        Me.ChatPanel.TabIndex = 0
        '
        'lstUserArg
        '
        Me.lstUserArg.AllowUserToAddRows = False
        Me.lstUserArg.AllowUserToDeleteRows = False
        Me.lstUserArg.AllowUserToResizeColumns = False
        Me.lstUserArg.AllowUserToResizeRows = False
        Me.lstUserArg.BackgroundColor = System.Drawing.Color.White
        Me.lstUserArg.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.lstUserArg.ColumnHeadersVisible = False
        Me.lstUserArg.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lstUserArg.GridColor = System.Drawing.Color.White
        Me.lstUserArg.Location = New System.Drawing.Point(23, 164)
        Me.lstUserArg.MultiSelect = False
        Me.lstUserArg.Name = "lstUserArg"
        Me.lstUserArg.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.lstUserArg.RowHeadersVisible = False
        Me.lstUserArg.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.lstUserArg.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.lstUserArg.ShowCellErrors = False
        Me.lstUserArg.ShowCellToolTips = False
        Me.lstUserArg.ShowEditingIcon = False
        Me.lstUserArg.ShowRowErrors = False
        Me.lstUserArg.Size = New System.Drawing.Size(119, 77)
        Me.lstUserArg.TabIndex = 16
        Me.lstUserArg.Visible = False
        '
        'pnlReceive
        '
        Me.pnlReceive.BackColor = System.Drawing.Color.White
        Me.pnlReceive.Controls.Add(Me.pnlPluginContainer)
        Me.pnlReceive.Controls.Add(Me.lblSearchStatus)
        Me.pnlReceive.Controls.Add(Me.lblnotifyRemind)
        Me.pnlReceive.Controls.Add(Me.picReplyMsgArrow)
        Me.pnlReceive.Controls.Add(Me.picArrowBlink)
        Me.pnlReceive.Controls.Add(Me.pnlViewLog)
        Me.pnlReceive.Controls.Add(Me.webChat)
        Me.pnlReceive.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlReceive.Location = New System.Drawing.Point(0, 0)
        Me.pnlReceive.Name = "pnlReceive"
        Me.pnlReceive.Size = New System.Drawing.Size(568, 262)
        Me.pnlReceive.TabIndex = 11
        '
        'pnlPluginContainer
        '
        Me.pnlPluginContainer.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(247, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.pnlPluginContainer.Location = New System.Drawing.Point(63, 27)
        Me.pnlPluginContainer.Name = "pnlPluginContainer"
        Me.pnlPluginContainer.Size = New System.Drawing.Size(200, 100)
        Me.pnlPluginContainer.TabIndex = 8
        Me.pnlPluginContainer.Visible = False
        '
        'lblSearchStatus
        '
        Me.lblSearchStatus.AutoSize = True
        Me.lblSearchStatus.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSearchStatus.Location = New System.Drawing.Point(457, 203)
        Me.lblSearchStatus.Name = "lblSearchStatus"
        Me.lblSearchStatus.Padding = New System.Windows.Forms.Padding(0, 0, 10, 0)
        Me.lblSearchStatus.Size = New System.Drawing.Size(133, 17)
        Me.lblSearchStatus.TabIndex = 7
        Me.lblSearchStatus.Text = "No Matches Found!"
        Me.lblSearchStatus.Visible = False
        '
        'lblnotifyRemind
        '
        Me.lblnotifyRemind.AutoSize = True
        Me.lblnotifyRemind.BackColor = System.Drawing.Color.Transparent
        Me.lblnotifyRemind.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblnotifyRemind.ForeColor = System.Drawing.Color.Transparent
        Me.lblnotifyRemind.Location = New System.Drawing.Point(568, 2)
        Me.lblnotifyRemind.Name = "lblnotifyRemind"
        Me.lblnotifyRemind.Size = New System.Drawing.Size(0, 15)
        Me.lblnotifyRemind.TabIndex = 17
        Me.lblnotifyRemind.Visible = False
        '
        'picReplyMsgArrow
        '
        Me.picReplyMsgArrow.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
        Me.picReplyMsgArrow.BackColor = System.Drawing.Color.Transparent
        Me.picReplyMsgArrow.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picReplyMsgArrow.Image = My.Resources.Resources.replymsgarrow
        Me.picReplyMsgArrow.Location = New System.Drawing.Point(565, 208)
        Me.picReplyMsgArrow.Name = "picReplyMsgArrow"
        Me.picReplyMsgArrow.Size = New System.Drawing.Size(17, 18)
        Me.picReplyMsgArrow.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picReplyMsgArrow.TabIndex = 13
        Me.picReplyMsgArrow.TabStop = False
        Me.picReplyMsgArrow.Visible = False
        '
        'picArrowBlink
        '
        Me.picArrowBlink.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
        Me.picArrowBlink.BackColor = System.Drawing.Color.Transparent
        Me.picArrowBlink.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picArrowBlink.Image = My.Resources.Resources.arrow_blink_orange
        Me.picArrowBlink.Location = New System.Drawing.Point(565, 208)
        Me.picArrowBlink.Name = "picArrowBlink"
        Me.picArrowBlink.Size = New System.Drawing.Size(17, 18)
        Me.picArrowBlink.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picArrowBlink.TabIndex = 13
        Me.picArrowBlink.TabStop = False
        Me.picArrowBlink.Visible = False
        '
        'pnlViewLog
        '
        Me.pnlViewLog.BackColor = System.Drawing.Color.FromArgb(CType(CType(246, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.pnlViewLog.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlViewLog.Location = New System.Drawing.Point(0, 0)
        Me.pnlViewLog.Name = "pnlViewLog"
        Me.pnlViewLog.Size = New System.Drawing.Size(568, 2)
        Me.pnlViewLog.TabIndex = 9
        Me.pnlViewLog.Visible = False
        '
        'webChat
        '
        Me.webChat.AllowWebBrowserDrop = False
        Me.webChat.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webChat.IsWebBrowserContextMenuEnabled = False
        Me.webChat.Location = New System.Drawing.Point(0, 0)
        Me.webChat.MinimumSize = New System.Drawing.Size(23, 23)
        Me.webChat.Name = "webChat"
        Me.webChat.ScriptErrorsSuppressed = False
        Me.webChat.Size = New System.Drawing.Size(568, 262)
        Me.webChat.TabIndex = 12
        Me.webChat.WebBrowserShortcutsEnabled = False
        '
        'pnlChatTool
        '
        Me.pnlChatTool.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(247, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.pnlChatTool.Controls.Add(Me.pnlSearch)
        Me.pnlChatTool.Controls.Add(Me.pnlChatToolContainer)
        Me.pnlChatTool.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlChatTool.Location = New System.Drawing.Point(0, 262)
        Me.pnlChatTool.Name = "pnlChatTool"
        Me.pnlChatTool.Padding = New System.Windows.Forms.Padding(2, 3, 3, 0)
        Me.pnlChatTool.Size = New System.Drawing.Size(568, 24)
        Me.pnlChatTool.TabIndex = 8
        '
        'pnlSearch
        '
        Me.pnlSearch.BackColor = System.Drawing.Color.White
        Me.pnlSearch.Controls.Add(Me.txtSearchLog)
        Me.pnlSearch.Controls.Add(Me.lblCloseSearch)
        Me.pnlSearch.Controls.Add(Me.lblSearchUp)
        Me.pnlSearch.Controls.Add(Me.lblSearchDown)
        Me.pnlSearch.Controls.Add(Me.lblViewLog)
        Me.pnlSearch.Controls.Add(Me.lblStarredMsg)
        Me.pnlSearch.Controls.Add(Me.lblSearchLog)
        Me.pnlSearch.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlSearch.Location = New System.Drawing.Point(277, 3)
        Me.pnlSearch.Name = "pnlSearch"
        Me.pnlSearch.Padding = New System.Windows.Forms.Padding(1)
        Me.pnlSearch.Size = New System.Drawing.Size(288, 21)
        Me.pnlSearch.TabIndex = 10
        Me.pnlSearch.Visible = False
        '
        'txtSearchLog
        '
        Me.txtSearchLog.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtSearchLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtSearchLog.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSearchLog.ForeColor = System.Drawing.Color.FromArgb(CType(CType(148, Byte), Integer), CType(CType(148, Byte), Integer), CType(CType(147, Byte), Integer))
        Me.txtSearchLog.Location = New System.Drawing.Point(31, 1)
        Me.txtSearchLog.Name = "txtSearchLog"
        Me.txtSearchLog.Size = New System.Drawing.Size(123, 18)
        Me.txtSearchLog.TabIndex = 4
        Me.txtSearchLog.Text = "Search"
        '
        'lblCloseSearch
        '
        Me.lblCloseSearch.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lblCloseSearch.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblCloseSearch.Image = My.Resources.Resources.closegc
        Me.lblCloseSearch.Location = New System.Drawing.Point(154, 1)
        Me.lblCloseSearch.Name = "lblCloseSearch"
        Me.lblCloseSearch.Size = New System.Drawing.Size(26, 19)
        Me.lblCloseSearch.TabIndex = 2
        '
        'lblSearchUp
        '
        Me.lblSearchUp.BackColor = System.Drawing.Color.FromArgb(CType(CType(232, Byte), Integer), CType(CType(232, Byte), Integer), CType(CType(233, Byte), Integer))
        Me.lblSearchUp.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSearchUp.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblSearchUp.Image = My.Resources.Resources.uparrow2
        Me.lblSearchUp.Location = New System.Drawing.Point(180, 1)
        Me.lblSearchUp.Name = "lblSearchUp"
        Me.lblSearchUp.Size = New System.Drawing.Size(26, 19)
        Me.lblSearchUp.TabIndex = 2
        '
        'lblSearchDown
        '
        Me.lblSearchDown.BackColor = System.Drawing.Color.FromArgb(CType(CType(232, Byte), Integer), CType(CType(232, Byte), Integer), CType(CType(233, Byte), Integer))
        Me.lblSearchDown.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSearchDown.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblSearchDown.Image = My.Resources.Resources.downarrow2
        Me.lblSearchDown.Location = New System.Drawing.Point(206, 1)
        Me.lblSearchDown.Name = "lblSearchDown"
        Me.lblSearchDown.Size = New System.Drawing.Size(29, 19)
        Me.lblSearchDown.TabIndex = 1
        '
        'lblViewLog
        '
        Me.lblViewLog.BackColor = System.Drawing.Color.FromArgb(CType(CType(232, Byte), Integer), CType(CType(232, Byte), Integer), CType(CType(233, Byte), Integer))
        Me.lblViewLog.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblViewLog.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblViewLog.Image = My.Resources.Resources.searcharrow3
        Me.lblViewLog.Location = New System.Drawing.Point(235, 1)
        Me.lblViewLog.Name = "lblViewLog"
        Me.lblViewLog.Size = New System.Drawing.Size(26, 19)
        Me.lblViewLog.TabIndex = 2
        '
        'lblStarredMsg
        '
        Me.lblStarredMsg.BackColor = System.Drawing.Color.FromArgb(CType(CType(232, Byte), Integer), CType(CType(232, Byte), Integer), CType(CType(233, Byte), Integer))
        Me.lblStarredMsg.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblStarredMsg.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblStarredMsg.Image = My.Resources.Resources.star1
        Me.lblStarredMsg.Location = New System.Drawing.Point(261, 1)
        Me.lblStarredMsg.Name = "lblStarredMsg"
        Me.lblStarredMsg.Size = New System.Drawing.Size(26, 19)
        Me.lblStarredMsg.TabIndex = 2
        '
        'lblSearchLog
        '
        Me.lblSearchLog.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblSearchLog.Image = CType(resources.GetObject("lblSearchLog.Image"), System.Drawing.Image)
        Me.lblSearchLog.Location = New System.Drawing.Point(1, 1)
        Me.lblSearchLog.Name = "lblSearchLog"
        Me.lblSearchLog.Size = New System.Drawing.Size(30, 19)
        Me.lblSearchLog.TabIndex = 0
        '
        'pnlChatToolContainer
        '
        Me.pnlChatToolContainer.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(247, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.pnlChatToolContainer.Controls.Add(Me.picSmiley)
        Me.pnlChatToolContainer.Controls.Add(Me.picVoiceChat)
        Me.pnlChatToolContainer.Controls.Add(Me.picMore)
        Me.pnlChatToolContainer.Controls.Add(Me.reqPanel)
        Me.pnlChatToolContainer.Controls.Add(Me.pnlMoreIcons)
        Me.pnlChatToolContainer.Controls.Add(Me.picAcknowledgment)
        Me.pnlChatToolContainer.Controls.Add(Me.lblChatStatus)
        Me.pnlChatToolContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlChatToolContainer.Location = New System.Drawing.Point(2, 3)
        Me.pnlChatToolContainer.Name = "pnlChatToolContainer"
        Me.pnlChatToolContainer.Size = New System.Drawing.Size(563, 21)
        Me.pnlChatToolContainer.TabIndex = 14
        '
        'picSmiley
        '
        Me.picSmiley.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picSmiley.Dock = System.Windows.Forms.DockStyle.Right
        Me.picSmiley.Image = My.Resources.Resources.Emotion2
        Me.picSmiley.ImageLocation = ""
        Me.picSmiley.Location = New System.Drawing.Point(273, 0)
        Me.picSmiley.Name = "picSmiley"
        Me.picSmiley.Size = New System.Drawing.Size(25, 21)
        Me.picSmiley.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picSmiley.TabIndex = 15
        Me.picSmiley.TabStop = False
        Me.picSmiley.Tag = ""
        Me.ToolTip1.SetToolTip(Me.picSmiley, "Smiley")
        '
        'picVoiceChat
        '
        Me.picVoiceChat.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picVoiceChat.Dock = System.Windows.Forms.DockStyle.Right
        Me.picVoiceChat.Image = My.Resources.Resources.voice_chat
        Me.picVoiceChat.ImageLocation = ""
        Me.picVoiceChat.Location = New System.Drawing.Point(298, 0)
        Me.picVoiceChat.Name = "picVoiceChat"
        Me.picVoiceChat.Size = New System.Drawing.Size(25, 21)
        Me.picVoiceChat.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picVoiceChat.TabIndex = 16
        Me.picVoiceChat.TabStop = False
        Me.picVoiceChat.Tag = ""
        Me.ToolTip1.SetToolTip(Me.picVoiceChat, "Voice Call")
        '
        'picMore
        '
        Me.picMore.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picMore.Dock = System.Windows.Forms.DockStyle.Right
        Me.picMore.Image = My.Resources.Resources.chat_right_arrow2
        Me.picMore.ImageLocation = ""
        Me.picMore.Location = New System.Drawing.Point(323, 0)
        Me.picMore.Name = "picMore"
        Me.picMore.Size = New System.Drawing.Size(25, 21)
        Me.picMore.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picMore.TabIndex = 19
        Me.picMore.TabStop = False
        Me.picMore.Tag = ""
        '
        'reqPanel
        '
        Me.reqPanel.BackColor = System.Drawing.Color.White
        Me.reqPanel.Location = New System.Drawing.Point(205, 3)
        Me.reqPanel.Name = "reqPanel"
        Me.reqPanel.Size = New System.Drawing.Size(72, 21)
        Me.reqPanel.TabIndex = 0
        Me.reqPanel.Visible = False
        '
        'pnlMoreIcons
        '
        Me.pnlMoreIcons.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(247, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.pnlMoreIcons.Controls.Add(Me.picScreenClipper)
        Me.pnlMoreIcons.Controls.Add(Me.picSeal)
        Me.pnlMoreIcons.Controls.Add(Me.picPresetMessage)
        Me.pnlMoreIcons.Controls.Add(Me.picBuzz)
        Me.pnlMoreIcons.Controls.Add(Me.picText)
        Me.pnlMoreIcons.Controls.Add(Me.picFileSend)
        Me.pnlMoreIcons.Controls.Add(Me.picViewDesktop)
        Me.pnlMoreIcons.Controls.Add(Me.picVideoChat)
        Me.pnlMoreIcons.Controls.Add(Me.picAudioRec)
        Me.pnlMoreIcons.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlMoreIcons.Location = New System.Drawing.Point(348, 0)
        Me.pnlMoreIcons.Name = "pnlMoreIcons"
        Me.pnlMoreIcons.Size = New System.Drawing.Size(190, 21)
        Me.pnlMoreIcons.TabIndex = 13
        Me.pnlMoreIcons.Visible = False
        '
        'picScreenClipper
        '
        Me.picScreenClipper.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picScreenClipper.Dock = System.Windows.Forms.DockStyle.Right
        Me.picScreenClipper.Image = My.Resources.Resources.snip2
        Me.picScreenClipper.ImageLocation = ""
        Me.picScreenClipper.Location = New System.Drawing.Point(-30, 0)
        Me.picScreenClipper.Name = "picScreenClipper"
        Me.picScreenClipper.Size = New System.Drawing.Size(25, 21)
        Me.picScreenClipper.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picScreenClipper.TabIndex = 24
        Me.picScreenClipper.TabStop = False
        Me.picScreenClipper.Tag = "Screen Clipper"
        Me.ToolTip1.SetToolTip(Me.picScreenClipper, "Screen Clipper (Ctrl+S)")
        '
        'picSeal
        '
        Me.picSeal.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picSeal.Dock = System.Windows.Forms.DockStyle.Right
        Me.picSeal.Image = My.Resources.Resources.locksettings
        Me.picSeal.ImageLocation = ""
        Me.picSeal.Location = New System.Drawing.Point(-5, 0)
        Me.picSeal.Name = "picSeal"
        Me.picSeal.Size = New System.Drawing.Size(25, 21)
        Me.picSeal.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picSeal.TabIndex = 17
        Me.picSeal.TabStop = False
        Me.picSeal.Tag = "Confidencial Chat"
        Me.ToolTip1.SetToolTip(Me.picSeal, "Off-the-Record")
        '
        'picPresetMessage
        '
        Me.picPresetMessage.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picPresetMessage.Dock = System.Windows.Forms.DockStyle.Right
        Me.picPresetMessage.Image = My.Resources.Resources.preset2
        Me.picPresetMessage.ImageLocation = ""
        Me.picPresetMessage.Location = New System.Drawing.Point(20, 0)
        Me.picPresetMessage.Name = "picPresetMessage"
        Me.picPresetMessage.Size = New System.Drawing.Size(25, 21)
        Me.picPresetMessage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picPresetMessage.TabIndex = 18
        Me.picPresetMessage.TabStop = False
        Me.picPresetMessage.Tag = ""
        Me.ToolTip1.SetToolTip(Me.picPresetMessage, "Preset Messages")
        '
        'picBuzz
        '
        Me.picBuzz.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picBuzz.Dock = System.Windows.Forms.DockStyle.Right
        Me.picBuzz.Image = My.Resources.Resources.buzz4
        Me.picBuzz.ImageLocation = ""
        Me.picBuzz.Location = New System.Drawing.Point(45, 0)
        Me.picBuzz.Name = "picBuzz"
        Me.picBuzz.Size = New System.Drawing.Size(25, 21)
        Me.picBuzz.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picBuzz.TabIndex = 18
        Me.picBuzz.TabStop = False
        Me.picBuzz.Tag = ""
        Me.ToolTip1.SetToolTip(Me.picBuzz, "Buzz")
        '
        'picText
        '
        Me.picText.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picText.Dock = System.Windows.Forms.DockStyle.Right
        Me.picText.Image = My.Resources.Resources.text1
        Me.picText.ImageLocation = ""
        Me.picText.Location = New System.Drawing.Point(70, 0)
        Me.picText.Name = "picText"
        Me.picText.Size = New System.Drawing.Size(25, 21)
        Me.picText.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picText.TabIndex = 21
        Me.picText.TabStop = False
        Me.picText.Tag = ""
        Me.ToolTip1.SetToolTip(Me.picText, "Font")
        '
        'picFileSend
        '
        Me.picFileSend.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picFileSend.Dock = System.Windows.Forms.DockStyle.Right
        Me.picFileSend.Image = My.Resources.Resources.file_send_s
        Me.picFileSend.ImageLocation = ""
        Me.picFileSend.Location = New System.Drawing.Point(95, 0)
        Me.picFileSend.Name = "picFileSend"
        Me.picFileSend.Size = New System.Drawing.Size(25, 21)
        Me.picFileSend.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picFileSend.TabIndex = 22
        Me.picFileSend.TabStop = False
        Me.picFileSend.Tag = ""
        Me.ToolTip1.SetToolTip(Me.picFileSend, "Send File")
        '
        'picViewDesktop
        '
        Me.picViewDesktop.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picViewDesktop.Dock = System.Windows.Forms.DockStyle.Right
        Me.picViewDesktop.Image = My.Resources.Resources.remote_desktop_grey
        Me.picViewDesktop.ImageLocation = ""
        Me.picViewDesktop.Location = New System.Drawing.Point(120, 0)
        Me.picViewDesktop.Name = "picViewDesktop"
        Me.picViewDesktop.Size = New System.Drawing.Size(25, 21)
        Me.picViewDesktop.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picViewDesktop.TabIndex = 23
        Me.picViewDesktop.TabStop = False
        Me.picViewDesktop.Tag = ""
        Me.ToolTip1.SetToolTip(Me.picViewDesktop, "Share Desktop/Screen")
        '
        'picVideoChat
        '
        Me.picVideoChat.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picVideoChat.Dock = System.Windows.Forms.DockStyle.Right
        Me.picVideoChat.Image = My.Resources.Resources.video
        Me.picVideoChat.ImageLocation = ""
        Me.picVideoChat.Location = New System.Drawing.Point(145, 0)
        Me.picVideoChat.Name = "picVideoChat"
        Me.picVideoChat.Size = New System.Drawing.Size(25, 21)
        Me.picVideoChat.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picVideoChat.TabIndex = 14
        Me.picVideoChat.TabStop = False
        Me.picVideoChat.Tag = ""
        Me.ToolTip1.SetToolTip(Me.picVideoChat, "Video Call")
        '
        'picAudioRec
        '
        Me.picAudioRec.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picAudioRec.Dock = System.Windows.Forms.DockStyle.Right
        Me.picAudioRec.Image = My.Resources.Resources.add_rec_g4
        Me.picAudioRec.ImageLocation = ""
        Me.picAudioRec.Location = New System.Drawing.Point(170, 0)
        Me.picAudioRec.Name = "picAudioRec"
        Me.picAudioRec.Size = New System.Drawing.Size(20, 21)
        Me.picAudioRec.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picAudioRec.TabIndex = 16
        Me.picAudioRec.TabStop = False
        Me.picAudioRec.Tag = ""
        Me.ToolTip1.SetToolTip(Me.picAudioRec, "Voice Record")
        '
        'picAcknowledgment
        '
        Me.picAcknowledgment.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picAcknowledgment.Dock = System.Windows.Forms.DockStyle.Right
        Me.picAcknowledgment.Image = My.Resources.Resources.ack_20_grey
        Me.picAcknowledgment.ImageLocation = ""
        Me.picAcknowledgment.Location = New System.Drawing.Point(538, 0)
        Me.picAcknowledgment.Name = "picAcknowledgment"
        Me.picAcknowledgment.Size = New System.Drawing.Size(25, 21)
        Me.picAcknowledgment.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picAcknowledgment.TabIndex = 23
        Me.picAcknowledgment.TabStop = False
        Me.picAcknowledgment.Tag = ""
        Me.ToolTip1.SetToolTip(Me.picAcknowledgment, "Request Acknowledgement")
        '
        'lblChatStatus
        '
        Me.lblChatStatus.AutoEllipsis = True
        Me.lblChatStatus.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(247, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.lblChatStatus.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblChatStatus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(161, Byte), Integer), CType(CType(161, Byte), Integer), CType(CType(161, Byte), Integer))
        Me.lblChatStatus.Location = New System.Drawing.Point(0, 0)
        Me.lblChatStatus.MaximumSize = New System.Drawing.Size(423, 21)
        Me.lblChatStatus.Name = "lblChatStatus"
        Me.lblChatStatus.Padding = New System.Windows.Forms.Padding(0, 0, 20, 0)
        Me.lblChatStatus.Size = New System.Drawing.Size(423, 21)
        Me.lblChatStatus.TabIndex = 9
        Me.lblChatStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblChatStatus.Visible = False
        '
        'SplitterEX1
        '
        Me.SplitterEX1.BackColor = System.Drawing.Color.FromArgb(CType(CType(228, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.SplitterEX1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.SplitterEX1.Location = New System.Drawing.Point(0, 286)
        Me.SplitterEX1.MainColor = System.Drawing.Color.White
        Me.SplitterEX1.Margin = New System.Windows.Forms.Padding(0)
        Me.SplitterEX1.MinExtra = 50
        Me.SplitterEX1.MinSize = 99
        Me.SplitterEX1.Name = "SplitterEX1"
        Me.SplitterEX1.Size = New System.Drawing.Size(568, 5)
        Me.SplitterEX1.TabIndex = 10
        Me.SplitterEX1.TabStop = False
        '
        'pnlSendContainer
        '
        Me.pnlSendContainer.BackColor = System.Drawing.Color.White
        Me.pnlSendContainer.Controls.Add(Me.txtSend)
        Me.pnlSendContainer.Controls.Add(Me.PnlCancelEdit)
        Me.pnlSendContainer.Controls.Add(Me.lstBooleanArg)
        Me.pnlSendContainer.Controls.Add(Me.txtCmdArgTooltip)
        Me.pnlSendContainer.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlSendContainer.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlSendContainer.Location = New System.Drawing.Point(0, 291)
        Me.pnlSendContainer.MinimumSize = New System.Drawing.Size(25, 99)
        Me.pnlSendContainer.Name = "pnlSendContainer"
        Me.pnlSendContainer.Padding = New System.Windows.Forms.Padding(5, 0, 5, 5)
        Me.pnlSendContainer.Size = New System.Drawing.Size(568, 99)
        Me.pnlSendContainer.TabIndex = 9
        '
        'txtSend
        '
        Me.txtSend.BackColor = System.Drawing.Color.White
        Me.txtSend.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtSend.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtSend.Location = New System.Drawing.Point(5, 0)
        Me.txtSend.MaxLength = 0
        Me.txtSend.Name = "txtSend"
        Me.txtSend.Size = New System.Drawing.Size(558, 18)
        Me.txtSend.TabIndex = 17
        '
        'PnlCancelEdit
        '
        Me.PnlCancelEdit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PnlCancelEdit.BackColor = System.Drawing.Color.Transparent
        Me.PnlCancelEdit.Controls.Add(Me.CancelEdit)
        Me.PnlCancelEdit.Location = New System.Drawing.Point(494, 73)
        Me.PnlCancelEdit.Margin = New System.Windows.Forms.Padding(0)
        Me.PnlCancelEdit.Name = "PnlCancelEdit"
        Me.PnlCancelEdit.Size = New System.Drawing.Size(37, 13)
        Me.PnlCancelEdit.TabIndex = 13
        Me.PnlCancelEdit.Visible = False
        '
        'CancelEdit
        '
        Me.CancelEdit.ActiveLinkColor = System.Drawing.Color.Gray
        Me.CancelEdit.AutoSize = True
        Me.CancelEdit.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(243, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.CancelEdit.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CancelEdit.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CancelEdit.LinkColor = System.Drawing.Color.Gray
        Me.CancelEdit.Location = New System.Drawing.Point(0, 0)
        Me.CancelEdit.Margin = New System.Windows.Forms.Padding(0)
        Me.CancelEdit.Name = "CancelEdit"
        Me.CancelEdit.Size = New System.Drawing.Size(41, 13)
        Me.CancelEdit.TabIndex = 4
        Me.CancelEdit.TabStop = True
        Me.CancelEdit.Text = "Cancel"
        '
        'lstBooleanArg
        '
        Me.lstBooleanArg.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lstBooleanArg.FormattingEnabled = True
        Me.lstBooleanArg.ItemHeight = 17
        Me.lstBooleanArg.Items.AddRange(New Object() {"True", "False"})
        Me.lstBooleanArg.Location = New System.Drawing.Point(216, 20)
        Me.lstBooleanArg.Name = "lstBooleanArg"
        Me.lstBooleanArg.Size = New System.Drawing.Size(63, 2)
        Me.lstBooleanArg.TabIndex = 15
        Me.lstBooleanArg.Visible = False
        '
        'txtCmdArgTooltip
        '
        Me.txtCmdArgTooltip.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.txtCmdArgTooltip.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtCmdArgTooltip.Location = New System.Drawing.Point(285, 19)
        Me.txtCmdArgTooltip.Multiline = True
        Me.txtCmdArgTooltip.Name = "txtCmdArgTooltip"
        Me.txtCmdArgTooltip.ReadOnly = True
        Me.txtCmdArgTooltip.Size = New System.Drawing.Size(100, 20)
        Me.txtCmdArgTooltip.TabIndex = 14
        Me.txtCmdArgTooltip.Visible = False
        '
        'picVideoconference
        '
        Me.picVideoconference.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picVideoconference.Dock = System.Windows.Forms.DockStyle.Right
        Me.picVideoconference.Image = My.Resources.Resources.video_con_n
        Me.picVideoconference.ImageLocation = ""
        Me.picVideoconference.Location = New System.Drawing.Point(540, 0)
        Me.picVideoconference.Name = "picVideoconference"
        Me.picVideoconference.Size = New System.Drawing.Size(25, 21)
        Me.picVideoconference.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picVideoconference.TabIndex = 23
        Me.picVideoconference.TabStop = False
        Me.picVideoconference.Tag = ""
        Me.ToolTip1.SetToolTip(Me.picVideoconference, "Video Conference")
        '
        'GallerySeparator
        '
        Me.GallerySeparator.Name = "GallerySeparator"
        Me.GallerySeparator.Size = New System.Drawing.Size(188, 6)
        '
        'picSnip
        '
        Me.picSnip.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picSnip.Dock = System.Windows.Forms.DockStyle.Right
        Me.picSnip.Image = My.Resources.Resources.snipping_sel
        Me.picSnip.ImageLocation = ""
        Me.picSnip.Location = New System.Drawing.Point(81, 0)
        Me.picSnip.Name = "picSnip"
        Me.picSnip.Size = New System.Drawing.Size(25, 21)
        Me.picSnip.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picSnip.TabIndex = 22
        Me.picSnip.TabStop = False
        Me.picSnip.Tag = ""
        Me.ToolTip1.SetToolTip(Me.picSnip, "Snip")
        '
        'picMicMute
        '
        Me.picMicMute.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picMicMute.Dock = System.Windows.Forms.DockStyle.Right
        Me.picMicMute.Image = My.Resources.Resources.miconc
        Me.picMicMute.ImageLocation = ""
        Me.picMicMute.Location = New System.Drawing.Point(127, 0)
        Me.picMicMute.Name = "picMicMute"
        Me.picMicMute.Size = New System.Drawing.Size(25, 21)
        Me.picMicMute.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picMicMute.TabIndex = 14
        Me.picMicMute.TabStop = False
        Me.picMicMute.Tag = ""
        Me.ToolTip1.SetToolTip(Me.picMicMute, "Mic Mute")
        '
        'mnuChatSend
        '
        Me.mnuChatSend.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCutSend, Me.mnuCopySend, Me.mnuPasteSend, Me.mnuSendClipboard, Me.ToolStripSeparator1, Me.mnuAllowEnter, Me.ToolStripSeparator3, Me.mnuPresetMessages, Me.ToolStripSeparator5, Me.mnuSendAsTable})
        Me.mnuChatSend.Name = "mnuChatSend"
        Me.mnuChatSend.Size = New System.Drawing.Size(192, 176)
        '
        'mnuCutSend
        '
        Me.mnuCutSend.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuCutSend.Enabled = False
        Me.mnuCutSend.Name = "mnuCutSend"
        Me.mnuCutSend.Size = New System.Drawing.Size(191, 22)
        Me.mnuCutSend.Text = "Cut"
        '
        'mnuCopySend
        '
        Me.mnuCopySend.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuCopySend.Enabled = False
        Me.mnuCopySend.Name = "mnuCopySend"
        Me.mnuCopySend.Size = New System.Drawing.Size(191, 22)
        Me.mnuCopySend.Text = "Copy"
        '
        'mnuPasteSend
        '
        Me.mnuPasteSend.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuPasteSend.Name = "mnuPasteSend"
        Me.mnuPasteSend.Size = New System.Drawing.Size(191, 22)
        Me.mnuPasteSend.Text = "Paste"
        '
        'mnuSendClipboard
        '
        Me.mnuSendClipboard.Name = "mnuSendClipboard"
        Me.mnuSendClipboard.Size = New System.Drawing.Size(191, 22)
        Me.mnuSendClipboard.Text = "Send ClipBoard Image"
        Me.mnuSendClipboard.Visible = False
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(188, 6)
        '
        'mnuAllowEnter
        '
        Me.mnuAllowEnter.Name = "mnuAllowEnter"
        Me.mnuAllowEnter.Size = New System.Drawing.Size(191, 22)
        Me.mnuAllowEnter.Text = "Allow Enter"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(188, 6)
        '
        'mnuPresetMessages
        '
        Me.mnuPresetMessages.Name = "mnuPresetMessages"
        Me.mnuPresetMessages.Size = New System.Drawing.Size(191, 22)
        Me.mnuPresetMessages.Text = "Preset Messages"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(188, 6)
        Me.ToolStripSeparator5.Visible = False
        '
        'mnuSendAsTable
        '
        Me.mnuSendAsTable.Name = "mnuSendAsTable"
        Me.mnuSendAsTable.Size = New System.Drawing.Size(191, 22)
        Me.mnuSendAsTable.Text = "Send As Table"
        Me.mnuSendAsTable.Visible = False
        '
        'mnuDeleteSend
        '
        Me.mnuDeleteSend.Enabled = False
        Me.mnuDeleteSend.Name = "mnuDeleteSend"
        Me.mnuDeleteSend.Size = New System.Drawing.Size(191, 22)
        Me.mnuDeleteSend.Text = "Delete"
        '
        'mnuSelectAllSend
        '
        Me.mnuSelectAllSend.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuSelectAllSend.Name = "mnuSelectAllSend"
        Me.mnuSelectAllSend.Size = New System.Drawing.Size(191, 22)
        Me.mnuSelectAllSend.Text = "SelectAll"
        '
        'mnuChatReceive
        '
        Me.mnuChatReceive.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCopyReceive, Me.mnuCopyLastMessage, Me.mnuSendClipboardImage, Me.mnustarredmsg, Me.tsSepEditMessage, Me.mnuEditMessage, Me.mnuDeleteMessage, Me.mnuReplyMessage, Me.mnuReplyPrivately, Me.mnuForwardMessage, Me.mnuOpenFileFolder, Me.mnuMoveFile, Me.mnuAcknowledgeMessage, Me.mnuSendAcknowledgedMessage, Me.mnuCreateAsTask, Me.ToolStripSeparator2, Me.mnuSelectAllChat, Me.mnuViewLog, Me.mnuPrint})
        Me.mnuChatReceive.Name = "mnuChatSend"
        Me.mnuChatReceive.Size = New System.Drawing.Size(220, 390)
        '
        'mnuCopyReceive
        '
        Me.mnuCopyReceive.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuCopyReceive.Name = "mnuCopyReceive"
        Me.mnuCopyReceive.Size = New System.Drawing.Size(219, 22)
        Me.mnuCopyReceive.Text = "Copy"
        '
        'mnuCopyLastMessage
        '
        Me.mnuCopyLastMessage.Name = "mnuCopyLastMessage"
        Me.mnuCopyLastMessage.Size = New System.Drawing.Size(219, 22)
        Me.mnuCopyLastMessage.Text = "Copy Last Message"
        Me.mnuCopyLastMessage.Visible = False
        '
        'mnuSendClipboardImage
        '
        Me.mnuSendClipboardImage.Name = "mnuSendClipboardImage"
        Me.mnuSendClipboardImage.Size = New System.Drawing.Size(219, 22)
        Me.mnuSendClipboardImage.Text = "Send Clipboard Image"
        '
        'mnustarredmsg
        '
        Me.mnustarredmsg.Image = My.Resources.Resources.starg
        Me.mnustarredmsg.Name = "mnustarredmsg"
        Me.mnustarredmsg.Size = New System.Drawing.Size(219, 22)
        Me.mnustarredmsg.Text = "Starred Message"
        '
        'tsSepEditMessage
        '
        Me.tsSepEditMessage.Name = "tsSepEditMessage"
        Me.tsSepEditMessage.Size = New System.Drawing.Size(216, 6)
        '
        'mnuEditMessage
        '
        Me.mnuEditMessage.Image = My.Resources.Resources.editmenu
        Me.mnuEditMessage.Name = "mnuEditMessage"
        Me.mnuEditMessage.Size = New System.Drawing.Size(219, 22)
        Me.mnuEditMessage.Text = "Edit Message"
        Me.mnuEditMessage.Visible = False
        '
        'mnuDeleteMessage
        '
        Me.mnuDeleteMessage.Image = My.Resources.Resources.deletemenu
        Me.mnuDeleteMessage.Name = "mnuDeleteMessage"
        Me.mnuDeleteMessage.Size = New System.Drawing.Size(219, 22)
        Me.mnuDeleteMessage.Text = "Delete Message"
        Me.mnuDeleteMessage.Visible = False
        '
        'mnuReplyMessage
        '
        Me.mnuReplyMessage.Name = "mnuReplyMessage"
        Me.mnuReplyMessage.Size = New System.Drawing.Size(219, 22)
        Me.mnuReplyMessage.Text = "Reply"
        '
        'mnuReplyPrivately
        '
        Me.mnuReplyPrivately.Name = "mnuReplyPrivately"
        Me.mnuReplyPrivately.Size = New System.Drawing.Size(219, 22)
        Me.mnuReplyPrivately.Text = "Reply Privately"
        '
        'mnuForwardMessage
        '
        Me.mnuForwardMessage.Name = "mnuForwardMessage"
        Me.mnuForwardMessage.Size = New System.Drawing.Size(219, 22)
        Me.mnuForwardMessage.Text = "Forward..."
        '
        'mnuOpenFileFolder
        '
        Me.mnuOpenFileFolder.Name = "mnuOpenFileFolder"
        Me.mnuOpenFileFolder.Size = New System.Drawing.Size(219, 22)
        Me.mnuOpenFileFolder.Text = "Open Folder"
        Me.mnuOpenFileFolder.Visible = False
        '
        'mnuMoveFile
        '
        Me.mnuMoveFile.Name = "mnuMoveFile"
        Me.mnuMoveFile.Size = New System.Drawing.Size(219, 22)
        Me.mnuMoveFile.Text = "Move File"
        Me.mnuMoveFile.Visible = False
        '
        'mnuAcknowledgeMessage
        '
        Me.mnuAcknowledgeMessage.Image = My.Resources.Resources.ack_icons_send
        Me.mnuAcknowledgeMessage.Name = "mnuAcknowledgeMessage"
        Me.mnuAcknowledgeMessage.Size = New System.Drawing.Size(219, 22)
        Me.mnuAcknowledgeMessage.Text = "Request Acknowledgement"
        '
        'mnuSendAcknowledgedMessage
        '
        Me.mnuSendAcknowledgedMessage.Image = My.Resources.Resources.ack_20_grey
        Me.mnuSendAcknowledgedMessage.Name = "mnuSendAcknowledgedMessage"
        Me.mnuSendAcknowledgedMessage.Size = New System.Drawing.Size(219, 22)
        Me.mnuSendAcknowledgedMessage.Text = "Send Acknowledgement"
        '
        'mnuCreateAsTask
        '
        Me.mnuCreateAsTask.Name = "mnuCreateAsTask"
        Me.mnuCreateAsTask.Size = New System.Drawing.Size(219, 22)
        Me.mnuCreateAsTask.Text = "Create as Task..."
        Me.mnuCreateAsTask.Visible = False
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(216, 6)
        '
        'mnuSelectAllChat
        '
        Me.mnuSelectAllChat.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuSelectAllChat.Name = "mnuSelectAllChat"
        Me.mnuSelectAllChat.Size = New System.Drawing.Size(219, 22)
        Me.mnuSelectAllChat.Text = "Select All"
        Me.mnuSelectAllChat.Visible = False
        '
        'mnuViewLog
        '
        Me.mnuViewLog.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuToday, Me.mnuYesterday, Me.mnuLast3Days, Me.mnuLast7Days, Me.mnuLast1Month, Me.mnuLast3Months, Me.mnuAllLog})
        Me.mnuViewLog.Name = "mnuViewLog"
        Me.mnuViewLog.Size = New System.Drawing.Size(219, 22)
        Me.mnuViewLog.Text = "View Log"
        '
        'mnuToday
        '
        Me.mnuToday.Name = "mnuToday"
        Me.mnuToday.Size = New System.Drawing.Size(155, 22)
        Me.mnuToday.Text = "Today"
        '
        'mnuYesterday
        '
        Me.mnuYesterday.Name = "mnuYesterday"
        Me.mnuYesterday.Size = New System.Drawing.Size(155, 22)
        Me.mnuYesterday.Text = "From Yesterday"
        '
        'mnuLast3Days
        '
        Me.mnuLast3Days.Name = "mnuLast3Days"
        Me.mnuLast3Days.Size = New System.Drawing.Size(155, 22)
        Me.mnuLast3Days.Text = "Last 3 Days"
        '
        'mnuLast7Days
        '
        Me.mnuLast7Days.Name = "mnuLast7Days"
        Me.mnuLast7Days.Size = New System.Drawing.Size(155, 22)
        Me.mnuLast7Days.Text = "Last 7 Days"
        '
        'mnuLast1Month
        '
        Me.mnuLast1Month.Name = "mnuLast1Month"
        Me.mnuLast1Month.Size = New System.Drawing.Size(155, 22)
        Me.mnuLast1Month.Text = "Last 1 Month"
        '
        'mnuLast3Months
        '
        Me.mnuLast3Months.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuLast3Months.Name = "mnuLast3Months"
        Me.mnuLast3Months.Size = New System.Drawing.Size(155, 22)
        Me.mnuLast3Months.Text = "Last 3 Months"
        '
        'mnuAllLog
        '
        Me.mnuAllLog.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuAllLog.Name = "mnuAllLog"
        Me.mnuAllLog.Size = New System.Drawing.Size(155, 22)
        Me.mnuAllLog.Text = "All"
        '
        'mnuPrint
        '
        Me.mnuPrint.Name = "mnuPrint"
        Me.mnuPrint.Size = New System.Drawing.Size(219, 22)
        Me.mnuPrint.Text = "Print"
        '
        'mnuHistory
        '
        Me.mnuHistory.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuHistory.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuToday1, Me.mnuYesterday1, Me.mnuLast3Days1, Me.mnuLast7Days1, Me.mnuLast1Month1, Me.mnuLast3Months1, Me.mnuAllHistory})
        Me.mnuHistory.Name = "mnuHistory"
        Me.mnuHistory.ShowCheckMargin = True
        Me.mnuHistory.ShowImageMargin = False
        Me.mnuHistory.Size = New System.Drawing.Size(156, 158)
        '
        'mnuToday1
        '
        Me.mnuToday1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuToday1.Name = "mnuToday1"
        Me.mnuToday1.Size = New System.Drawing.Size(155, 22)
        Me.mnuToday1.Text = "Today"
        '
        'mnuYesterday1
        '
        Me.mnuYesterday1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuYesterday1.Name = "mnuYesterday1"
        Me.mnuYesterday1.Size = New System.Drawing.Size(155, 22)
        Me.mnuYesterday1.Text = "From Yesterday"
        '
        'mnuLast3Days1
        '
        Me.mnuLast3Days1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuLast3Days1.Name = "mnuLast3Days1"
        Me.mnuLast3Days1.Size = New System.Drawing.Size(155, 22)
        Me.mnuLast3Days1.Text = "Last 3 Days"
        '
        'mnuLast7Days1
        '
        Me.mnuLast7Days1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuLast7Days1.Name = "mnuLast7Days1"
        Me.mnuLast7Days1.Size = New System.Drawing.Size(155, 22)
        Me.mnuLast7Days1.Text = "Last 7 Days"
        '
        'mnuLast1Month1
        '
        Me.mnuLast1Month1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuLast1Month1.Name = "mnuLast1Month1"
        Me.mnuLast1Month1.Size = New System.Drawing.Size(155, 22)
        Me.mnuLast1Month1.Text = "Last 1 Month"
        '
        'mnuLast3Months1
        '
        Me.mnuLast3Months1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuLast3Months1.Name = "mnuLast3Months1"
        Me.mnuLast3Months1.Size = New System.Drawing.Size(155, 22)
        Me.mnuLast3Months1.Text = "Last 3 Months"
        '
        'mnuAllHistory
        '
        Me.mnuAllHistory.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuAllHistory.Name = "mnuAllHistory"
        Me.mnuAllHistory.Size = New System.Drawing.Size(155, 22)
        Me.mnuAllHistory.Text = "All"
        '
        'ToolTip1
        '
        Me.ToolTip1.AutoPopDelay = 5000
        Me.ToolTip1.InitialDelay = 500
        Me.ToolTip1.ReshowDelay = 100
        '
        'TmrAutoCopy
        '
        Me.TmrAutoCopy.Interval = 2000
        '
        'TmrArrowBlink
        '
        Me.TmrArrowBlink.Interval = 500
        '
        'mnuMoreHistory
        '
        Me.mnuMoreHistory.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuMoreHistory.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEarlierMessage})
        Me.mnuMoreHistory.Name = "mnuHistory"
        Me.mnuMoreHistory.ShowCheckMargin = True
        Me.mnuMoreHistory.ShowImageMargin = False
        Me.mnuMoreHistory.Size = New System.Drawing.Size(190, 26)
        '
        'mnuEarlierMessage
        '
        Me.mnuEarlierMessage.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuEarlierMessage.Name = "mnuEarlierMessage"
        Me.mnuEarlierMessage.Size = New System.Drawing.Size(189, 22)
        Me.mnuEarlierMessage.Text = "Load Earlier Messages"
        '
        'NHunspellTextBoxExtender1
        '
        Me.NHunspellTextBoxExtender1.MaintainUserChoice = True
        Me.NHunspellTextBoxExtender1.ShortcutKey = System.Windows.Forms.Shortcut.F7
        Me.NHunspellTextBoxExtender1.SpellAsYouType = True
        '
        'mnuShowToolbars
        '
        Me.mnuShowToolbars.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuShowToolbars.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuShowToolbar})
        Me.mnuShowToolbars.Name = "mnuHistory"
        Me.mnuShowToolbars.ShowCheckMargin = True
        Me.mnuShowToolbars.ShowImageMargin = False
        Me.mnuShowToolbars.Size = New System.Drawing.Size(146, 26)
        '
        'mnuShowToolbar
        '
        Me.mnuShowToolbar.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuShowToolbar.Name = "mnuShowToolbar"
        Me.mnuShowToolbar.Size = New System.Drawing.Size(145, 22)
        Me.mnuShowToolbar.Text = "Show Toolbar"
        '
        'TmrChatclose
        '
        Me.TmrChatclose.Interval = 60000
        '
        'mnuGroupChat
        '
        Me.mnuGroupChat.BackColor = System.Drawing.Color.White
        Me.mnuGroupChat.DropShadowEnabled = False
        Me.mnuGroupChat.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuUsers, Me.ToolStripSeparator4, Me.mnuGroups, Me.tssDeparments, Me.mnuChatGroups, Me.ToolStripSeparator6, Me.mnuAllgcusers})
        Me.mnuGroupChat.Name = "mnuGroupChat"
        Me.mnuGroupChat.ShowImageMargin = False
        Me.mnuGroupChat.Size = New System.Drawing.Size(118, 110)
        '
        'mnuUsers
        '
        Me.mnuUsers.BackColor = System.Drawing.Color.White
        Me.mnuUsers.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.mnuUsers.ForeColor = System.Drawing.Color.Black
        Me.mnuUsers.Name = "mnuUsers"
        Me.mnuUsers.Size = New System.Drawing.Size(117, 22)
        Me.mnuUsers.Text = "Users..."
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(114, 6)
        '
        'mnuGroups
        '
        Me.mnuGroups.BackColor = System.Drawing.Color.White
        Me.mnuGroups.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.mnuGroups.ForeColor = System.Drawing.Color.Black
        Me.mnuGroups.Name = "mnuGroups"
        Me.mnuGroups.Size = New System.Drawing.Size(117, 22)
        Me.mnuGroups.Text = "Departments"
        '
        'tssDeparments
        '
        Me.tssDeparments.Name = "tssDeparments"
        Me.tssDeparments.Size = New System.Drawing.Size(114, 6)
        '
        'mnuChatGroups
        '
        Me.mnuChatGroups.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.mnuChatGroups.ForeColor = System.Drawing.Color.Black
        Me.mnuChatGroups.Name = "mnuChatGroups"
        Me.mnuChatGroups.Size = New System.Drawing.Size(117, 22)
        Me.mnuChatGroups.Text = "Groups"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(114, 6)
        Me.ToolStripSeparator6.Visible = False
        '
        'mnuAllgcusers
        '
        Me.mnuAllgcusers.Name = "mnuAllgcusers"
        Me.mnuAllgcusers.Size = New System.Drawing.Size(117, 22)
        Me.mnuAllgcusers.Text = "All Users"
        Me.mnuAllgcusers.Visible = False
        '
        'ChatMaster
        '
        Me.AllowDrop = True
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(578, 420)
        Me.Controls.Add(Me.ChatPanel)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Name = "ChatMaster"
        Me.Padding = New System.Windows.Forms.Padding(5, 0, 5, 5)
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.ChatPanel, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.mnuCloseTabs.ResumeLayout(False)
        Me.ChatPanel.ResumeLayout(False)
        CType(Me.lstUserArg, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlReceive.ResumeLayout(False)
        Me.pnlReceive.PerformLayout()
        CType(Me.picReplyMsgArrow, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picArrowBlink, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlChatTool.ResumeLayout(False)
        Me.pnlSearch.ResumeLayout(False)
        Me.pnlSearch.PerformLayout()
        Me.pnlChatToolContainer.ResumeLayout(False)
        CType(Me.picSmiley, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picVoiceChat, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picMore, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlMoreIcons.ResumeLayout(False)
        CType(Me.picScreenClipper, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picSeal, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picPresetMessage, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picBuzz, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picText, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picFileSend, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picViewDesktop, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picVideoChat, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picAudioRec, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picAcknowledgment, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlSendContainer.ResumeLayout(False)
        Me.pnlSendContainer.PerformLayout()
        Me.PnlCancelEdit.ResumeLayout(False)
        Me.PnlCancelEdit.PerformLayout()
        CType(Me.picVideoconference, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picSnip, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picMicMute, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuChatSend.ResumeLayout(False)
        Me.mnuChatReceive.ResumeLayout(False)
        Me.mnuHistory.ResumeLayout(False)
        Me.mnuMoreHistory.ResumeLayout(False)
        CType(Me.NHunspellTextBoxExtender1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuShowToolbars.ResumeLayout(False)
        Me.mnuGroupChat.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
