Partial Class frmSettings
    Inherits OM.Plugin.frmBorder

    Friend WithEvents chkStatusPopup As System.Windows.Forms.CheckBox
    Friend WithEvents PnlButton As System.Windows.Forms.Panel
    Friend WithEvents lblCancelSettings As System.Windows.Forms.Label
    Friend WithEvents lblSaveSettings As System.Windows.Forms.Label
    Friend WithEvents tblButtons As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents txtBuzz As FlatTextBox
    Friend WithEvents chkBuzz As System.Windows.Forms.CheckBox
    Friend WithEvents lblBuzzBrowse As System.Windows.Forms.Label
    Friend WithEvents lblBuzzPlay As System.Windows.Forms.Label
    Friend WithEvents chkSignOut As System.Windows.Forms.CheckBox
    Friend WithEvents chkRecentUsers As System.Windows.Forms.CheckBox
    Friend WithEvents lblRecFolderPath As System.Windows.Forms.Label
    Friend WithEvents txtReceivedFolderPath As FlatTextBox
    Friend WithEvents lblResetFolder As System.Windows.Forms.LinkLabel
    Friend WithEvents lblOpenFolder As System.Windows.Forms.LinkLabel
    Friend WithEvents lblChangeFolder As System.Windows.Forms.LinkLabel
    Friend WithEvents lblStoragefolder As System.Windows.Forms.Label
    Friend WithEvents ChkLeaveGC As System.Windows.Forms.CheckBox
    Friend WithEvents lblChatView As System.Windows.Forms.Label
    Friend WithEvents chkAddOffline As System.Windows.Forms.CheckBox
    Friend WithEvents chkChatclose As System.Windows.Forms.CheckBox
    Friend WithEvents cbochatclose As OM.Common.FlatDropDown
    Friend WithEvents lblchatclosemin As System.Windows.Forms.Label
    Friend WithEvents lnkDownloadLogs As System.Windows.Forms.LinkLabel
    Friend WithEvents chkSaveLog As System.Windows.Forms.CheckBox
    Friend WithEvents picCustomGroupLoad As System.Windows.Forms.PictureBox
    Friend WithEvents lblRefreshCusGroup As System.Windows.Forms.Label
    Friend WithEvents lblChooseTheme As System.Windows.Forms.Label
    Friend WithEvents lblSaveLogNote As System.Windows.Forms.Label
    Friend WithEvents chkAutoSwitchNewTab As System.Windows.Forms.CheckBox
    Friend WithEvents chkDarkTheme As System.Windows.Forms.CheckBox
    Friend WithEvents cboChatView As OM.Common.FlatDropDown
    Friend WithEvents lnkChatBackground As System.Windows.Forms.LinkLabel
    Friend WithEvents lblVideoRefresh As System.Windows.Forms.Label
    Private WithEvents cboMessageOutputDevices As OM.Common.FlatDropDown
    Private WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents lblTestVoiceChat As System.Windows.Forms.Label
    Private WithEvents lblTextVoiceChatStatus As System.Windows.Forms.Label
    Friend WithEvents PanelEx1 As PanelEx
    Friend WithEvents picvideo As OM.Common.PictureBoxEx
    Friend WithEvents DataGridViewTextBoxColumn4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn5 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn6 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents lbltestvideo As System.Windows.Forms.Label
End Class
