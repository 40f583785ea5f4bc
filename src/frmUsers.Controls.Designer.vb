Partial Class frmUsers
    Inherits System.Windows.Forms.Form

    Friend WithEvents dgvUsers As System.Windows.Forms.DataGridView
    Friend WithEvents mnuUser As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuChat As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGroupChat As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSetting As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuSetttings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSsettings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSignout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents dgvFilterUsers As System.Windows.Forms.DataGridView
    Friend WithEvents mnuGroupAnnouncement As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGroupMail As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenReceivedFolder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCustomStatus As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuPresetMsg As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSendClipboardText As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuUserProperties As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAlertOnStatusChange As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSortBy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSortGroups As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSortName As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSortGender As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuFavoriteGroup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAddChatRooms As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditChatRoom As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDeleteChatRoom As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSend As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMailS As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAnnouncementS As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileS As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTabbed As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTiles As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuviewsep1 As System.Windows.Forms.ToolStripSeparator
End Class
