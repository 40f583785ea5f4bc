Partial Class frmViewLog
    Inherits OM.Plugin.frmBorder

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmViewLog))
        Me.PnlCenter = New System.Windows.Forms.Panel()
        Me.PnlView = New System.Windows.Forms.Panel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.lblnotifyRemind = New System.Windows.Forms.Label()
        Me.lblLoading = New System.Windows.Forms.Label()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Panelw = New System.Windows.Forms.Panel()
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.pnlSearch = New System.Windows.Forms.Panel()
        Me.lblSearchCount = New System.Windows.Forms.Label()
        Me.txtSearchLog = New System.Windows.Forms.TextBox()
        Me.lblCloseSearch = New System.Windows.Forms.Label()
        Me.lblSearchUp = New System.Windows.Forms.Label()
        Me.lblSearchDown = New System.Windows.Forms.Label()
        Me.lblSearchLog = New System.Windows.Forms.Label()
        Me.pnlTab = New System.Windows.Forms.Panel()
        Me.lblCentralLog = New System.Windows.Forms.Label()
        Me.lblMyLog = New System.Windows.Forms.Label()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.pnlTop1 = New System.Windows.Forms.Panel()
        Me.pnlTop2 = New System.Windows.Forms.Panel()
        Me.lblGallery = New System.Windows.Forms.Label()
        Me.lblPrintLog = New System.Windows.Forms.Label()
        Me.lblDeleteLog = New System.Windows.Forms.Label()
        Me.pnlTop3 = New System.Windows.Forms.Panel()
        Me.lblarrow = New System.Windows.Forms.Label()
        Me.lblSearchIcon = New System.Windows.Forms.Label()
        Me.pnlEdge = New System.Windows.Forms.Panel()
        Me.GallerySeparator = New System.Windows.Forms.ToolStripSeparator()
        Me.Time = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Toname = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FromUsername = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Message = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.messageid = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.userid = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ToolTipLog = New System.Windows.Forms.ToolTip(Me.components)
        Me.mnuViewLog1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuCopyViewLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnustarredmessage = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPrint = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSelectAllViewLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSepForward = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuReplyMessage = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuReplyPrivateMessage = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuForward = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOpenFileFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMoveFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGallery = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMedia = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVideo = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFiles = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStarred = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLinks = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuReplyPrivately = New System.Windows.Forms.ToolStripMenuItem()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.FilterImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.TmrAutoCopy = New System.Windows.Forms.Timer(Me.components)
        Me.NHunspellTextBoxExtender1 = New NHunspellExtender.NHunspellTextBoxExtender()
        Me.cboSearchUser = New OMControls.UserSearchListDropdown()
        Me.txtFilterSearch = New OMControls.FlatTextBox()
        Me.webViewLog = New OM.CustomClass.WebBrowserEx()
        Me.spl = New OMControls.SplitterBorderlessEx()
        Me.WebFilterText = New OM.CustomClass.WebBrowserEx()
        Me.pnlTitlebar.SuspendLayout()
        Me.PnlCenter.SuspendLayout()
        Me.PnlView.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.pnlBottom.SuspendLayout()
        Me.pnlSearch.SuspendLayout()
        Me.pnlTab.SuspendLayout()
        Me.pnlTop.SuspendLayout()
        Me.pnlTop1.SuspendLayout()
        Me.pnlTop2.SuspendLayout()
        Me.pnlTop3.SuspendLayout()
        Me.mnuViewLog1.SuspendLayout()
        Me.mnuGallery.SuspendLayout()
        CType(Me.NHunspellTextBoxExtender1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Size = New System.Drawing.Size(689, 25)
        Me.lblTitle.Text = "View Log - LANVELIN Live Help"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(729, 0)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(754, 0)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = CType(resources.GetObject("lblOMicon.Image"), System.Drawing.Image)
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(779, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(5, 5)
        Me.pnlTitlebar.Size = New System.Drawing.Size(829, 25)
        '
        'PnlCenter
        '
        Me.PnlCenter.BackColor = System.Drawing.Color.Transparent
        Me.PnlCenter.Controls.Add(Me.PnlView)
        Me.PnlCenter.Controls.Add(Me.pnlTab)
        Me.PnlCenter.Controls.Add(Me.pnlTop)
        Me.PnlCenter.Controls.Add(Me.pnlEdge)
        Me.PnlCenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlCenter.Location = New System.Drawing.Point(5, 30)
        Me.PnlCenter.Name = "PnlCenter"
        Me.PnlCenter.Size = New System.Drawing.Size(829, 543)
        Me.PnlCenter.TabIndex = 2
        '
        'PnlView
        '
        Me.PnlView.BackColor = System.Drawing.Color.White
        Me.PnlView.Controls.Add(Me.Panel1)
        Me.PnlView.Controls.Add(Me.Panel2)
        Me.PnlView.Controls.Add(Me.pnlBottom)
        Me.PnlView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlView.Location = New System.Drawing.Point(0, 86)
        Me.PnlView.Name = "PnlView"
        Me.PnlView.Size = New System.Drawing.Size(829, 446)
        Me.PnlView.TabIndex = 1
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.Controls.Add(Me.cboSearchUser)
        Me.Panel1.Controls.Add(Me.lblnotifyRemind)
        Me.Panel1.Controls.Add(Me.lblLoading)
        Me.Panel1.Controls.Add(Me.webViewLog)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(390, 406)
        Me.Panel1.TabIndex = 14
        '
        'lblnotifyRemind
        '
        Me.lblnotifyRemind.AutoSize = True
        Me.lblnotifyRemind.BackColor = System.Drawing.Color.Transparent
        Me.lblnotifyRemind.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblnotifyRemind.ForeColor = System.Drawing.Color.Transparent
        Me.lblnotifyRemind.Location = New System.Drawing.Point(390, 0)
        Me.lblnotifyRemind.Name = "lblnotifyRemind"
        Me.lblnotifyRemind.Size = New System.Drawing.Size(0, 13)
        Me.lblnotifyRemind.TabIndex = 18
        Me.lblnotifyRemind.Visible = False
        '
        'lblLoading
        '
        Me.lblLoading.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLoading.Location = New System.Drawing.Point(5, -3)
        Me.lblLoading.Name = "lblLoading"
        Me.lblLoading.Size = New System.Drawing.Size(100, 20)
        Me.lblLoading.TabIndex = 15
        Me.lblLoading.Text = "Searching..."
        Me.lblLoading.Visible = False
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.Color.White
        Me.Panel2.Controls.Add(Me.Panelw)
        Me.Panel2.Controls.Add(Me.spl)
        Me.Panel2.Controls.Add(Me.WebFilterText)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel2.Location = New System.Drawing.Point(390, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(439, 406)
        Me.Panel2.TabIndex = 14
        Me.Panel2.Visible = False
        '
        'Panelw
        '
        Me.Panelw.BackColor = System.Drawing.Color.White
        Me.Panelw.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panelw.Location = New System.Drawing.Point(191, 0)
        Me.Panelw.Name = "Panelw"
        Me.Panelw.Padding = New System.Windows.Forms.Padding(0, 5, 0, 0)
        Me.Panelw.Size = New System.Drawing.Size(248, 406)
        Me.Panelw.TabIndex = 14
        Me.Panelw.Visible = False
        '
        'pnlBottom
        '
        Me.pnlBottom.BackColor = System.Drawing.Color.White
        Me.pnlBottom.Controls.Add(Me.pnlSearch)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 406)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Padding = New System.Windows.Forms.Padding(3, 3, 3, 12)
        Me.pnlBottom.Size = New System.Drawing.Size(829, 40)
        Me.pnlBottom.TabIndex = 13
        Me.pnlBottom.Visible = False
        '
        'pnlSearch
        '
        Me.pnlSearch.BackColor = System.Drawing.Color.White
        Me.pnlSearch.Controls.Add(Me.lblSearchCount)
        Me.pnlSearch.Controls.Add(Me.txtSearchLog)
        Me.pnlSearch.Controls.Add(Me.lblCloseSearch)
        Me.pnlSearch.Controls.Add(Me.lblSearchUp)
        Me.pnlSearch.Controls.Add(Me.lblSearchDown)
        Me.pnlSearch.Controls.Add(Me.lblSearchLog)
        Me.pnlSearch.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlSearch.Location = New System.Drawing.Point(538, 3)
        Me.pnlSearch.Margin = New System.Windows.Forms.Padding(3, 3, 3, 10)
        Me.pnlSearch.Name = "pnlSearch"
        Me.pnlSearch.Padding = New System.Windows.Forms.Padding(1)
        Me.pnlSearch.Size = New System.Drawing.Size(288, 25)
        Me.pnlSearch.TabIndex = 14
        '
        'lblSearchCount
        '
        Me.lblSearchCount.AutoSize = True
        Me.lblSearchCount.BackColor = System.Drawing.Color.White
        Me.lblSearchCount.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblSearchCount.Location = New System.Drawing.Point(206, 1)
        Me.lblSearchCount.Name = "lblSearchCount"
        Me.lblSearchCount.Padding = New System.Windows.Forms.Padding(0, 4, 0, 0)
        Me.lblSearchCount.Size = New System.Drawing.Size(0, 17)
        Me.lblSearchCount.TabIndex = 5
        Me.lblSearchCount.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtSearchLog
        '
        Me.txtSearchLog.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSearchLog.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtSearchLog.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSearchLog.ForeColor = System.Drawing.Color.FromArgb(CType(CType(148, Byte), Integer), CType(CType(148, Byte), Integer), CType(CType(147, Byte), Integer))
        Me.txtSearchLog.Location = New System.Drawing.Point(31, 3)
        Me.txtSearchLog.Name = "txtSearchLog"
        Me.txtSearchLog.Size = New System.Drawing.Size(174, 18)
        Me.txtSearchLog.TabIndex = 4
        Me.txtSearchLog.Text = "Search"
        '
        'lblCloseSearch
        '
        Me.lblCloseSearch.BackColor = System.Drawing.Color.White
        Me.lblCloseSearch.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblCloseSearch.Image = CType(resources.GetObject("lblCloseSearch.Image"), System.Drawing.Image)
        Me.lblCloseSearch.Location = New System.Drawing.Point(206, 1)
        Me.lblCloseSearch.Name = "lblCloseSearch"
        Me.lblCloseSearch.Size = New System.Drawing.Size(26, 23)
        Me.lblCloseSearch.TabIndex = 2
        '
        'lblSearchUp
        '
        Me.lblSearchUp.BackColor = System.Drawing.Color.FromArgb(CType(CType(232, Byte), Integer), CType(CType(232, Byte), Integer), CType(CType(233, Byte), Integer))
        Me.lblSearchUp.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSearchUp.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblSearchUp.Image = CType(resources.GetObject("lblSearchUp.Image"), System.Drawing.Image)
        Me.lblSearchUp.Location = New System.Drawing.Point(232, 1)
        Me.lblSearchUp.Name = "lblSearchUp"
        Me.lblSearchUp.Size = New System.Drawing.Size(26, 23)
        Me.lblSearchUp.TabIndex = 2
        '
        'lblSearchDown
        '
        Me.lblSearchDown.BackColor = System.Drawing.Color.FromArgb(CType(CType(232, Byte), Integer), CType(CType(232, Byte), Integer), CType(CType(233, Byte), Integer))
        Me.lblSearchDown.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSearchDown.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblSearchDown.Image = CType(resources.GetObject("lblSearchDown.Image"), System.Drawing.Image)
        Me.lblSearchDown.Location = New System.Drawing.Point(258, 1)
        Me.lblSearchDown.Name = "lblSearchDown"
        Me.lblSearchDown.Size = New System.Drawing.Size(29, 23)
        Me.lblSearchDown.TabIndex = 1
        '
        'lblSearchLog
        '
        Me.lblSearchLog.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblSearchLog.Image = CType(resources.GetObject("lblSearchLog.Image"), System.Drawing.Image)
        Me.lblSearchLog.Location = New System.Drawing.Point(1, 1)
        Me.lblSearchLog.Name = "lblSearchLog"
        Me.lblSearchLog.Size = New System.Drawing.Size(30, 23)
        Me.lblSearchLog.TabIndex = 0
        '
        'pnlTab
        '
        Me.pnlTab.BackColor = System.Drawing.Color.White
        Me.pnlTab.Controls.Add(Me.lblCentralLog)
        Me.pnlTab.Controls.Add(Me.lblMyLog)
        Me.pnlTab.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTab.Location = New System.Drawing.Point(0, 40)
        Me.pnlTab.Name = "pnlTab"
        Me.pnlTab.Padding = New System.Windows.Forms.Padding(0, 0, 0, 5)
        Me.pnlTab.Size = New System.Drawing.Size(829, 46)
        Me.pnlTab.TabIndex = 0
        Me.pnlTab.Visible = False
        '
        'lblCentralLog
        '
        Me.lblCentralLog.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblCentralLog.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblCentralLog.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCentralLog.ForeColor = System.Drawing.Color.Gray
        Me.lblCentralLog.Location = New System.Drawing.Point(85, 0)
        Me.lblCentralLog.Name = "lblCentralLog"
        Me.lblCentralLog.Padding = New System.Windows.Forms.Padding(0, 0, 1, 3)
        Me.lblCentralLog.Size = New System.Drawing.Size(85, 41)
        Me.lblCentralLog.TabIndex = 0
        Me.lblCentralLog.Text = "Central Log"
        Me.lblCentralLog.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblMyLog
        '
        Me.lblMyLog.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblMyLog.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblMyLog.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMyLog.ForeColor = System.Drawing.Color.Gray
        Me.lblMyLog.Location = New System.Drawing.Point(0, 0)
        Me.lblMyLog.Name = "lblMyLog"
        Me.lblMyLog.Padding = New System.Windows.Forms.Padding(0, 0, 1, 3)
        Me.lblMyLog.Size = New System.Drawing.Size(85, 41)
        Me.lblMyLog.TabIndex = 0
        Me.lblMyLog.Text = "My Log"
        Me.lblMyLog.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlTop
        '
        Me.pnlTop.BackColor = System.Drawing.Color.White
        Me.pnlTop.Controls.Add(Me.pnlTop1)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Padding = New System.Windows.Forms.Padding(0, 0, 0, 5)
        Me.pnlTop.Size = New System.Drawing.Size(829, 40)
        Me.pnlTop.TabIndex = 0
        '
        'pnlTop1
        '
        Me.pnlTop1.BackColor = System.Drawing.Color.FromArgb(CType(CType(207, Byte), Integer), CType(CType(228, Byte), Integer), CType(CType(242, Byte), Integer))
        Me.pnlTop1.Controls.Add(Me.pnlTop2)
        Me.pnlTop1.Controls.Add(Me.pnlTop3)
        Me.pnlTop1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlTop1.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop1.Name = "pnlTop1"
        Me.pnlTop1.Padding = New System.Windows.Forms.Padding(7, 3, 3, 3)
        Me.pnlTop1.Size = New System.Drawing.Size(829, 35)
        Me.pnlTop1.TabIndex = 0
        '
        'pnlTop2
        '
        Me.pnlTop2.BackColor = System.Drawing.Color.FromArgb(CType(CType(207, Byte), Integer), CType(CType(228, Byte), Integer), CType(CType(242, Byte), Integer))
        Me.pnlTop2.Controls.Add(Me.lblGallery)
        Me.pnlTop2.Controls.Add(Me.lblPrintLog)
        Me.pnlTop2.Controls.Add(Me.lblDeleteLog)
        Me.pnlTop2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlTop2.Location = New System.Drawing.Point(394, 3)
        Me.pnlTop2.Name = "pnlTop2"
        Me.pnlTop2.Size = New System.Drawing.Size(432, 29)
        Me.pnlTop2.TabIndex = 0
        '
        'lblGallery
        '
        Me.lblGallery.BackColor = System.Drawing.Color.Transparent
        Me.lblGallery.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblGallery.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblGallery.Image = My.Resources.Resources.gallery3
        Me.lblGallery.Location = New System.Drawing.Point(357, 0)
        Me.lblGallery.Name = "lblGallery"
        Me.lblGallery.Padding = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.lblGallery.Size = New System.Drawing.Size(25, 29)
        Me.lblGallery.TabIndex = 5
        '
        'lblPrintLog
        '
        Me.lblPrintLog.BackColor = System.Drawing.Color.Transparent
        Me.lblPrintLog.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblPrintLog.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblPrintLog.Image = My.Resources.Resources.print_grey
        Me.lblPrintLog.Location = New System.Drawing.Point(382, 0)
        Me.lblPrintLog.Name = "lblPrintLog"
        Me.lblPrintLog.Padding = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.lblPrintLog.Size = New System.Drawing.Size(25, 29)
        Me.lblPrintLog.TabIndex = 5
        '
        'lblDeleteLog
        '
        Me.lblDeleteLog.BackColor = System.Drawing.Color.Transparent
        Me.lblDeleteLog.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblDeleteLog.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblDeleteLog.Image = My.Resources.Resources.delete2
        Me.lblDeleteLog.Location = New System.Drawing.Point(407, 0)
        Me.lblDeleteLog.Name = "lblDeleteLog"
        Me.lblDeleteLog.Size = New System.Drawing.Size(25, 29)
        Me.lblDeleteLog.TabIndex = 6
        '
        'pnlTop3
        '
        Me.pnlTop3.BackColor = System.Drawing.Color.LightGray
        Me.pnlTop3.Controls.Add(Me.txtFilterSearch)
        Me.pnlTop3.Controls.Add(Me.lblarrow)
        Me.pnlTop3.Controls.Add(Me.lblSearchIcon)
        Me.pnlTop3.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlTop3.Location = New System.Drawing.Point(7, 3)
        Me.pnlTop3.Name = "pnlTop3"
        Me.pnlTop3.Padding = New System.Windows.Forms.Padding(1)
        Me.pnlTop3.Size = New System.Drawing.Size(387, 29)
        Me.pnlTop3.TabIndex = 0
        '
        'lblarrow
        '
        Me.lblarrow.BackColor = System.Drawing.Color.White
        Me.lblarrow.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblarrow.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblarrow.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblarrow.ForeColor = System.Drawing.Color.White
        Me.lblarrow.Image = CType(resources.GetObject("lblarrow.Image"), System.Drawing.Image)
        Me.lblarrow.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lblarrow.Location = New System.Drawing.Point(363, 1)
        Me.lblarrow.Margin = New System.Windows.Forms.Padding(0)
        Me.lblarrow.Name = "lblarrow"
        Me.lblarrow.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
        Me.lblarrow.Size = New System.Drawing.Size(23, 27)
        Me.lblarrow.TabIndex = 18
        Me.lblarrow.Text = "Search"
        '
        'lblSearchIcon
        '
        Me.lblSearchIcon.BackColor = System.Drawing.Color.White
        Me.lblSearchIcon.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSearchIcon.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblSearchIcon.Image = My.Resources.Resources.search_icon_3
        Me.lblSearchIcon.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lblSearchIcon.Location = New System.Drawing.Point(1, 1)
        Me.lblSearchIcon.Margin = New System.Windows.Forms.Padding(0)
        Me.lblSearchIcon.Name = "lblSearchIcon"
        Me.lblSearchIcon.Padding = New System.Windows.Forms.Padding(0, 4, 0, 0)
        Me.lblSearchIcon.Size = New System.Drawing.Size(23, 27)
        Me.lblSearchIcon.TabIndex = 18
        '
        'pnlEdge
        '
        Me.pnlEdge.BackColor = System.Drawing.Color.FromArgb(CType(CType(232, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.pnlEdge.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlEdge.Location = New System.Drawing.Point(0, 532)
        Me.pnlEdge.Name = "pnlEdge"
        Me.pnlEdge.Size = New System.Drawing.Size(829, 11)
        Me.pnlEdge.TabIndex = 17
        '
        'GallerySeparator
        '
        Me.GallerySeparator.Name = "GallerySeparator"
        Me.GallerySeparator.Size = New System.Drawing.Size(143, 6)
        '
        'Time
        '
        Me.Time.HeaderText = "Time"
        Me.Time.Name = "Time"
        Me.Time.ReadOnly = True
        Me.Time.Width = 70
        '
        'Toname
        '
        Me.Toname.HeaderText = "To"
        Me.Toname.Name = "Toname"
        Me.Toname.ReadOnly = True
        Me.Toname.Width = 70
        '
        'FromUsername
        '
        Me.FromUsername.HeaderText = "From"
        Me.FromUsername.Name = "FromUsername"
        Me.FromUsername.ReadOnly = True
        Me.FromUsername.Width = 70
        '
        'Message
        '
        Me.Message.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.Message.HeaderText = "Message"
        Me.Message.Name = "Message"
        Me.Message.ReadOnly = True
        '
        'messageid
        '
        Me.messageid.HeaderText = "messageid"
        Me.messageid.Name = "messageid"
        Me.messageid.ReadOnly = True
        Me.messageid.Visible = False
        '
        'userid
        '
        Me.userid.HeaderText = "userid"
        Me.userid.Name = "userid"
        Me.userid.ReadOnly = True
        Me.userid.Visible = False
        '
        'mnuViewLog1
        '
        Me.mnuViewLog1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCopyViewLog, Me.mnustarredmessage, Me.mnuPrint, Me.ToolStripSeparator2, Me.mnuSelectAllViewLog, Me.mnuSepForward, Me.mnuReplyMessage, Me.mnuReplyPrivateMessage, Me.mnuForward, Me.mnuOpenFileFolder, Me.mnuMoveFile})
        Me.mnuViewLog1.Name = "mnuChatSend"
        Me.mnuViewLog1.Size = New System.Drawing.Size(152, 214)
        '
        'mnuCopyViewLog
        '
        Me.mnuCopyViewLog.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuCopyViewLog.Name = "mnuCopyViewLog"
        Me.mnuCopyViewLog.Size = New System.Drawing.Size(151, 22)
        Me.mnuCopyViewLog.Text = "Copy"
        '
        'mnustarredmessage
        '
        Me.mnustarredmessage.Image = My.Resources.Resources.stary
        Me.mnustarredmessage.Name = "mnustarredmessage"
        Me.mnustarredmessage.Size = New System.Drawing.Size(151, 22)
        Me.mnustarredmessage.Text = "Star"
        Me.mnustarredmessage.Visible = False
        '
        'mnuPrint
        '
        Me.mnuPrint.Name = "mnuPrint"
        Me.mnuPrint.Size = New System.Drawing.Size(151, 22)
        Me.mnuPrint.Text = "Print"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(148, 6)
        '
        'mnuSelectAllViewLog
        '
        Me.mnuSelectAllViewLog.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuSelectAllViewLog.Name = "mnuSelectAllViewLog"
        Me.mnuSelectAllViewLog.Size = New System.Drawing.Size(151, 22)
        Me.mnuSelectAllViewLog.Text = "Select All"
        '
        'mnuSepForward
        '
        Me.mnuSepForward.Name = "mnuSepForward"
        Me.mnuSepForward.Size = New System.Drawing.Size(148, 6)
        '
        'mnuReplyMessage
        '
        Me.mnuReplyMessage.Name = "mnuReplyMessage"
        Me.mnuReplyMessage.Size = New System.Drawing.Size(151, 22)
        Me.mnuReplyMessage.Text = "Reply..."
        '
        'mnuReplyPrivateMessage
        '
        Me.mnuReplyPrivateMessage.Name = "mnuReplyPrivateMessage"
        Me.mnuReplyPrivateMessage.Size = New System.Drawing.Size(151, 22)
        Me.mnuReplyPrivateMessage.Text = "Reply Private..."
        '
        'mnuForward
        '
        Me.mnuForward.Name = "mnuForward"
        Me.mnuForward.Size = New System.Drawing.Size(151, 22)
        Me.mnuForward.Text = "Forward..."
        '
        'mnuOpenFileFolder
        '
        Me.mnuOpenFileFolder.Name = "mnuOpenFileFolder"
        Me.mnuOpenFileFolder.Size = New System.Drawing.Size(151, 22)
        Me.mnuOpenFileFolder.Text = "Open Folder"
        '
        'mnuMoveFile
        '
        Me.mnuMoveFile.Name = "mnuMoveFile"
        Me.mnuMoveFile.Size = New System.Drawing.Size(151, 22)
        Me.mnuMoveFile.Text = "Move File"
        '
        'mnuGallery
        '
        Me.mnuGallery.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAll, Me.mnuMedia, Me.mnuVideo, Me.mnuFiles, Me.GallerySeparator, Me.mnuStarred, Me.mnuLinks})
        Me.mnuGallery.Name = "mnuGallery"
        Me.mnuGallery.Size = New System.Drawing.Size(147, 142)
        '
        'mnuAll
        '
        Me.mnuAll.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuAll.Name = "mnuAll"
        Me.mnuAll.Size = New System.Drawing.Size(146, 22)
        Me.mnuAll.Text = "All Files"
        '
        'mnuMedia
        '
        Me.mnuMedia.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuMedia.Name = "mnuMedia"
        Me.mnuMedia.Size = New System.Drawing.Size(146, 22)
        Me.mnuMedia.Text = "Images"
        '
        'mnuVideo
        '
        Me.mnuVideo.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuVideo.Name = "mnuVideo"
        Me.mnuVideo.Size = New System.Drawing.Size(146, 22)
        Me.mnuVideo.Text = "Audio/Videos"
        '
        'mnuFiles
        '
        Me.mnuFiles.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuFiles.Name = "mnuFiles"
        Me.mnuFiles.Size = New System.Drawing.Size(146, 22)
        Me.mnuFiles.Text = "Files"
        '
        'mnuStarred
        '
        Me.mnuStarred.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuStarred.Name = "mnuStarred"
        Me.mnuStarred.Size = New System.Drawing.Size(146, 22)
        Me.mnuStarred.Text = "Starred"
        '
        'mnuLinks
        '
        Me.mnuLinks.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuLinks.Name = "mnuLinks"
        Me.mnuLinks.Size = New System.Drawing.Size(146, 22)
        Me.mnuLinks.Text = "Links"
        '
        'mnuReplyPrivately
        '
        Me.mnuReplyPrivately.Name = "mnuReplyPrivately"
        Me.mnuReplyPrivately.Size = New System.Drawing.Size(32, 19)
        '
        'BackgroundWorker1
        '
        Me.BackgroundWorker1.WorkerSupportsCancellation = True
        '
        'FilterImageList
        '
        Me.FilterImageList.ImageStream = CType(resources.GetObject("FilterImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.FilterImageList.TransparentColor = System.Drawing.Color.Transparent
        Me.FilterImageList.Images.SetKeyName(0, "log_filter.png")
        Me.FilterImageList.Images.SetKeyName(1, "log_text_filter.png")
        '
        'TmrAutoCopy
        '
        Me.TmrAutoCopy.Interval = 2000
        '
        'NHunspellTextBoxExtender1
        '
        Me.NHunspellTextBoxExtender1.MaintainUserChoice = True
        Me.NHunspellTextBoxExtender1.ShortcutKey = System.Windows.Forms.Shortcut.F7
        Me.NHunspellTextBoxExtender1.SpellAsYouType = True
        '
        'cboSearchUser
        '
        Me.cboSearchUser.CustomLeft = 0
        Me.cboSearchUser.CustomTop = 0
        Me.cboSearchUser.AppendAt = False
        Me.cboSearchUser.BackColor = System.Drawing.Color.DarkRed
        Me.cboSearchUser.Location = New System.Drawing.Point(11, 40)
        Me.cboSearchUser.Name = "cboSearchUser"
        Me.cboSearchUser.ParentControl = Me.txtFilterSearch
        Me.cboSearchUser.Size = New System.Drawing.Size(312, 24)
        Me.cboSearchUser.TabIndex = 19
        Me.cboSearchUser.Visible = False
        '
        'txtFilterSearch
        '
        Me.txtFilterSearch.BackColor = System.Drawing.Color.White
        Me.txtFilterSearch.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtFilterSearch.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtFilterSearch.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFilterSearch.ForeColor = System.Drawing.Color.Black
        Me.txtFilterSearch.Location = New System.Drawing.Point(24, 1)
        Me.txtFilterSearch.Name = "txtFilterSearch"
        Me.txtFilterSearch.Padding = New System.Windows.Forms.Padding(1)
        Me.txtFilterSearch.ReadOnly = False
        Me.txtFilterSearch.ShowCloseIcon = False
        Me.txtFilterSearch.Size = New System.Drawing.Size(339, 27)
        Me.txtFilterSearch.TabIndex = 17
        Me.txtFilterSearch.WaterMarkText = "Keyword..."
        '
        'webViewLog
        '
        Me.webViewLog.AllowNavigation = False
        Me.webViewLog.AllowWebBrowserDrop = False
        Me.webViewLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webViewLog.IsWebBrowserContextMenuEnabled = False
        Me.webViewLog.Location = New System.Drawing.Point(0, 0)
        Me.webViewLog.MinimumSize = New System.Drawing.Size(20, 20)
        Me.webViewLog.Name = "webViewLog"
        Me.webViewLog.ScriptErrorsSuppressed = True
        Me.webViewLog.ScrollBarsEnabled = False
        Me.webViewLog.Size = New System.Drawing.Size(390, 406)
        Me.webViewLog.TabIndex = 14
        Me.webViewLog.WebBrowserShortcutsEnabled = False
        '
        'spl
        '
        Me.spl.BackColor = System.Drawing.Color.FromArgb(CType(CType(207, Byte), Integer), CType(CType(228, Byte), Integer), CType(CType(242, Byte), Integer))
        Me.spl.Cursor = System.Windows.Forms.Cursors.VSplit
        Me.spl.Location = New System.Drawing.Point(186, 0)
        Me.spl.MinExtra = 300
        Me.spl.MinSize = 300
        Me.spl.Name = "spl"
        Me.spl.Size = New System.Drawing.Size(5, 406)
        Me.spl.TabIndex = 15
        Me.spl.TabStop = False
        Me.spl.Visible = False
        '
        'WebFilterText
        '
        Me.WebFilterText.AllowNavigation = False
        Me.WebFilterText.AllowWebBrowserDrop = False
        Me.WebFilterText.Dock = System.Windows.Forms.DockStyle.Left
        Me.WebFilterText.IsWebBrowserContextMenuEnabled = False
        Me.WebFilterText.Location = New System.Drawing.Point(0, 0)
        Me.WebFilterText.Name = "WebFilterText"
        Me.WebFilterText.Size = New System.Drawing.Size(186, 406)
        Me.WebFilterText.TabIndex = 19
        Me.WebFilterText.WebBrowserShortcutsEnabled = False
        '
        'frmViewLog
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(140, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(839, 578)
        Me.Controls.Add(Me.PnlCenter)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.MinimumSize = New System.Drawing.Size(565, 400)
        Me.Name = "frmViewLog"
        Me.Padding = New System.Windows.Forms.Padding(5)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "View Log"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.PnlCenter, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.PnlCenter.ResumeLayout(False)
        Me.PnlView.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.pnlBottom.ResumeLayout(False)
        Me.pnlSearch.ResumeLayout(False)
        Me.pnlSearch.PerformLayout()
        Me.pnlTab.ResumeLayout(False)
        Me.pnlTop.ResumeLayout(False)
        Me.pnlTop1.ResumeLayout(False)
        Me.pnlTop2.ResumeLayout(False)
        Me.pnlTop3.ResumeLayout(False)
        Me.mnuViewLog1.ResumeLayout(False)
        Me.mnuGallery.ResumeLayout(False)
        CType(Me.NHunspellTextBoxExtender1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
