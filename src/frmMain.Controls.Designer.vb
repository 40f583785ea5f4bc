Partial Class frmMain
    Inherits frmResize

    Friend WithEvents tmrTools As System.Windows.Forms.Timer
    Friend WithEvents pnlTitlebar As System.Windows.Forms.Panel
    Friend WithEvents lblOMicon As System.Windows.Forms.Label
    Friend WithEvents lblClose As System.Windows.Forms.Label
    Friend WithEvents lblMax As System.Windows.Forms.Label
    Friend WithEvents lblMin As System.Windows.Forms.Label
    Friend WithEvents mnuStatus As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuOnline As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuIdle As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSteppedOut As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLunch As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMeeting As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBusy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStatusSep As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents pnlRightfrm As System.Windows.Forms.Panel
    Friend WithEvents pnlRightcenter As System.Windows.Forms.Panel
    Friend WithEvents pnlTools As System.Windows.Forms.Panel
    Friend WithEvents pnlStatus As System.Windows.Forms.Panel
    Friend WithEvents lblImgstatus As System.Windows.Forms.Label
    Friend WithEvents lblPMArrow As System.Windows.Forms.Label
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents lblServer As System.Windows.Forms.Label
    Friend WithEvents pnlcmptop As System.Windows.Forms.Panel
    Friend WithEvents pnlPersonalMsg As System.Windows.Forms.Panel
    Friend WithEvents lblPersonalmsg As System.Windows.Forms.Label
    Friend WithEvents txtPersonalmsg As System.Windows.Forms.TextBox
    Friend WithEvents lblUsername As System.Windows.Forms.Label
    Friend WithEvents pnlSearch As System.Windows.Forms.Panel
    Friend WithEvents lblSearch As System.Windows.Forms.Label
    Friend WithEvents txtSearch As System.Windows.Forms.TextBox
    Friend WithEvents stcMain As SplitContainerEx
    Friend WithEvents stcCenter As SplitContainerEx
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents picSearchL As System.Windows.Forms.PictureBox
    Friend WithEvents picSearchR As System.Windows.Forms.PictureBox
    Friend WithEvents picSearchC As System.Windows.Forms.PictureBox
    Friend WithEvents lblCloseSearch As System.Windows.Forms.Label
    Friend WithEvents lblCmpname As DragLabel
    Public WithEvents pnltxtPersonalMsg As System.Windows.Forms.Panel
    Friend WithEvents mnuReceivedFiles As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSettingsT As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NotifyToolStripSeparator As System.Windows.Forms.ToolStripSeparator
End Class
