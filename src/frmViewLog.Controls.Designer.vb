Partial Class frmViewLog
    Inherits OM.Plugin.frmBorder

    Friend WithEvents PnlCenter As System.Windows.Forms.Panel
    Friend WithEvents pnlTab As System.Windows.Forms.Panel
    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents pnlTop1 As System.Windows.Forms.Panel
    Friend WithEvents pnlTop2 As System.Windows.Forms.Panel
    Friend WithEvents pnlTop3 As System.Windows.Forms.Panel
    Friend WithEvents lblDeleteLog As System.Windows.Forms.Label
    Friend WithEvents lblPrintLog As System.Windows.Forms.Label
    Friend WithEvents lblGallery As System.Windows.Forms.Label
    Friend WithEvents PnlView As System.Windows.Forms.Panel
    Friend WithEvents ToolTipLog As System.Windows.Forms.ToolTip
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Panelw As System.Windows.Forms.Panel
    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
    Friend WithEvents pnlSearch As System.Windows.Forms.Panel
    Friend WithEvents txtSearchLog As System.Windows.Forms.TextBox
    Friend WithEvents lblSearchUp As System.Windows.Forms.Label
    Friend WithEvents lblCloseSearch As System.Windows.Forms.Label
    Friend WithEvents lblSearchDown As System.Windows.Forms.Label
    Friend WithEvents lblSearchLog As System.Windows.Forms.Label
    Friend WithEvents pnlEdge As System.Windows.Forms.Panel
    Friend WithEvents lblSearchCount As System.Windows.Forms.Label
    Friend WithEvents webViewLog As WebBrowserEx
    Friend WithEvents mnuGallery As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuViewLog1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuCopyViewLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMedia As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLinks As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStarred As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuVideo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFiles As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPrint As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSelectAllViewLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents FilterImageList As System.Windows.Forms.ImageList
    Friend WithEvents spl As TortaTro.SplitterBorderlessEx
    Friend WithEvents Time As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Toname As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FromUsername As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Message As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents messageid As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents userid As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents txtFilterSearch As TortaTro.FlatTextBox
    Friend WithEvents TmrAutoCopy As System.Windows.Forms.Timer
    Friend WithEvents WebFilterText As WebBrowserEx
    Friend WithEvents lblarrow As System.Windows.Forms.Label
    Friend WithEvents lblSearchIcon As System.Windows.Forms.Label
    Friend WithEvents NHunspellTextBoxExtender1 As NHunspellExtender.NHunspellTextBoxExtender
    Friend WithEvents mnustarredmessage As System.Windows.Forms.ToolStripMenuItem

End Class
