<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Advanced_Search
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Advanced_Search))
        Me.lblFrom = New System.Windows.Forms.Label()
        Me.pnlsearch = New System.Windows.Forms.Panel()
        Me.pnlCustomRange = New System.Windows.Forms.Panel()
        Me.lblTo = New System.Windows.Forms.Label()
        Me.dtpStart = New System.Windows.Forms.DateTimePicker()
        Me.dtpEnd = New System.Windows.Forms.DateTimePicker()
        Me.lblstarredmsg = New System.Windows.Forms.Label()
        Me.txtkeyword = New TortaTro.FlatTextBox()
        Me.lblkeyword = New System.Windows.Forms.Label()
        Me.dgvusers = New System.Windows.Forms.DataGridView()
        Me.txtUsers = New TortaTro.FlatTextBox()
        Me.lblAnnouncement = New System.Windows.Forms.Label()
        Me.lblfile = New System.Windows.Forms.Label()
        Me.lblSearch = New System.Windows.Forms.Label()
        Me.lblDays = New System.Windows.Forms.Label()
        Me.cboMonth = New OM.Common.FlatDropDown()
        Me.lblGroupChat = New System.Windows.Forms.Label()
        Me.FilterImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.mnulog = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuFromTo = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFrom = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTo = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.pnlsearch.SuspendLayout()
        Me.pnlCustomRange.SuspendLayout()
        CType(Me.dgvusers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnulog.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblFrom
        '
        Me.lblFrom.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblFrom.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFrom.Image = My.Resources.Resources.arrow2s
        Me.lblFrom.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblFrom.Location = New System.Drawing.Point(6, 12)
        Me.lblFrom.Name = "lblFrom"
        Me.lblFrom.Size = New System.Drawing.Size(58, 18)
        Me.lblFrom.TabIndex = 0
        Me.lblFrom.Text = "From/To"
        Me.lblFrom.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlsearch
        '
        Me.pnlsearch.Controls.Add(Me.pnlCustomRange)
        Me.pnlsearch.Controls.Add(Me.lblstarredmsg)
        Me.pnlsearch.Controls.Add(Me.txtkeyword)
        Me.pnlsearch.Controls.Add(Me.lblkeyword)
        Me.pnlsearch.Controls.Add(Me.dgvusers)
        Me.pnlsearch.Controls.Add(Me.txtUsers)
        Me.pnlsearch.Controls.Add(Me.lblAnnouncement)
        Me.pnlsearch.Controls.Add(Me.lblfile)
        Me.pnlsearch.Controls.Add(Me.lblSearch)
        Me.pnlsearch.Controls.Add(Me.lblDays)
        Me.pnlsearch.Controls.Add(Me.cboMonth)
        Me.pnlsearch.Controls.Add(Me.lblFrom)
        Me.pnlsearch.Controls.Add(Me.lblGroupChat)
        Me.pnlsearch.Cursor = System.Windows.Forms.Cursors.Default
        Me.pnlsearch.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlsearch.Location = New System.Drawing.Point(0, 0)
        Me.pnlsearch.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlsearch.Name = "pnlsearch"
        Me.pnlsearch.Padding = New System.Windows.Forms.Padding(1, 0, 2, 1)
        Me.pnlsearch.Size = New System.Drawing.Size(387, 159)
        Me.pnlsearch.TabIndex = 0
        '
        'pnlCustomRange
        '
        Me.pnlCustomRange.Controls.Add(Me.lblTo)
        Me.pnlCustomRange.Controls.Add(Me.dtpStart)
        Me.pnlCustomRange.Controls.Add(Me.dtpEnd)
        Me.pnlCustomRange.Location = New System.Drawing.Point(172, 85)
        Me.pnlCustomRange.Name = "pnlCustomRange"
        Me.pnlCustomRange.Size = New System.Drawing.Size(204, 26)
        Me.pnlCustomRange.TabIndex = 37
        Me.pnlCustomRange.Visible = False
        '
        'lblTo
        '
        Me.lblTo.AutoSize = True
        Me.lblTo.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblTo.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTo.Location = New System.Drawing.Point(94, 4)
        Me.lblTo.Name = "lblTo"
        Me.lblTo.Size = New System.Drawing.Size(18, 13)
        Me.lblTo.TabIndex = 37
        Me.lblTo.Text = "to"
        '
        'dtpStart
        '
        Me.dtpStart.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtpStart.Location = New System.Drawing.Point(1, 1)
        Me.dtpStart.Name = "dtpStart"
        Me.dtpStart.Size = New System.Drawing.Size(89, 20)
        Me.dtpStart.TabIndex = 35
        Me.dtpStart.Value = New Date(2020, 6, 17, 0, 0, 0, 0)
        '
        'dtpEnd
        '
        Me.dtpEnd.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtpEnd.Location = New System.Drawing.Point(113, 1)
        Me.dtpEnd.Name = "dtpEnd"
        Me.dtpEnd.Size = New System.Drawing.Size(89, 20)
        Me.dtpEnd.TabIndex = 36
        Me.dtpEnd.Value = New Date(2020, 6, 17, 0, 0, 0, 0)
        '
        'lblstarredmsg
        '
        Me.lblstarredmsg.BackColor = System.Drawing.Color.Transparent
        Me.lblstarredmsg.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblstarredmsg.Image = My.Resources.Resources.star_n5
        Me.lblstarredmsg.Location = New System.Drawing.Point(203, 118)
        Me.lblstarredmsg.Name = "lblstarredmsg"
        Me.lblstarredmsg.Padding = New System.Windows.Forms.Padding(1, 1, 1, 0)
        Me.lblstarredmsg.Size = New System.Drawing.Size(23, 24)
        Me.lblstarredmsg.TabIndex = 34
        '
        'txtkeyword
        '
        Me.txtkeyword.BackColor = System.Drawing.Color.LightGray
        Me.txtkeyword.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtkeyword.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtkeyword.ForeColor = System.Drawing.Color.Black
        Me.txtkeyword.Location = New System.Drawing.Point(73, 45)
        Me.txtkeyword.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.txtkeyword.Name = "txtkeyword"
        Me.txtkeyword.Padding = New System.Windows.Forms.Padding(1)
        Me.txtkeyword.ReadOnly = False
        Me.txtkeyword.ShowCloseIcon = False
        Me.txtkeyword.Size = New System.Drawing.Size(302, 24)
        Me.txtkeyword.TabIndex = 33
        Me.txtkeyword.WaterMarkText = ""
        '
        'lblkeyword
        '
        Me.lblkeyword.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblkeyword.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblkeyword.Location = New System.Drawing.Point(6, 50)
        Me.lblkeyword.Name = "lblkeyword"
        Me.lblkeyword.Size = New System.Drawing.Size(58, 19)
        Me.lblkeyword.TabIndex = 32
        Me.lblkeyword.Text = "Keyword"
        '
        'dgvusers
        '
        Me.dgvusers.AllowUserToAddRows = False
        Me.dgvusers.AllowUserToDeleteRows = False
        Me.dgvusers.AllowUserToResizeColumns = False
        Me.dgvusers.AllowUserToResizeRows = False
        Me.dgvusers.BackgroundColor = System.Drawing.Color.White
        Me.dgvusers.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.dgvusers.ColumnHeadersVisible = False
        Me.dgvusers.GridColor = System.Drawing.Color.White
        Me.dgvusers.Location = New System.Drawing.Point(73, 36)
        Me.dgvusers.MultiSelect = False
        Me.dgvusers.Name = "dgvusers"
        Me.dgvusers.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.dgvusers.RowHeadersVisible = False
        Me.dgvusers.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.dgvusers.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvusers.ShowCellErrors = False
        Me.dgvusers.ShowCellToolTips = False
        Me.dgvusers.ShowEditingIcon = False
        Me.dgvusers.ShowRowErrors = False
        Me.dgvusers.Size = New System.Drawing.Size(111, 11)
        Me.dgvusers.TabIndex = 30
        Me.dgvusers.Visible = False
        '
        'txtUsers
        '
        Me.txtUsers.BackColor = System.Drawing.Color.LightGray
        Me.txtUsers.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtUsers.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtUsers.ForeColor = System.Drawing.Color.Black
        Me.txtUsers.Location = New System.Drawing.Point(73, 9)
        Me.txtUsers.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.txtUsers.Name = "txtUsers"
        Me.txtUsers.Padding = New System.Windows.Forms.Padding(1)
        Me.txtUsers.ReadOnly = False
        Me.txtUsers.ShowCloseIcon = False
        Me.txtUsers.Size = New System.Drawing.Size(302, 24)
        Me.txtUsers.TabIndex = 29
        Me.txtUsers.WaterMarkText = ""
        '
        'lblAnnouncement
        '
        Me.lblAnnouncement.BackColor = System.Drawing.Color.Transparent
        Me.lblAnnouncement.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblAnnouncement.Image = My.Resources.Resources.announ
        Me.lblAnnouncement.Location = New System.Drawing.Point(115, 118)
        Me.lblAnnouncement.Name = "lblAnnouncement"
        Me.lblAnnouncement.Padding = New System.Windows.Forms.Padding(1, 1, 0, 0)
        Me.lblAnnouncement.Size = New System.Drawing.Size(23, 24)
        Me.lblAnnouncement.TabIndex = 27
        '
        'lblfile
        '
        Me.lblfile.BackColor = System.Drawing.Color.Transparent
        Me.lblfile.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblfile.Image = CType(resources.GetObject("lblfile.Image"), System.Drawing.Image)
        Me.lblfile.Location = New System.Drawing.Point(73, 118)
        Me.lblfile.Name = "lblfile"
        Me.lblfile.Size = New System.Drawing.Size(23, 24)
        Me.lblfile.TabIndex = 26
        '
        'lblSearch
        '
        Me.lblSearch.BackColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(140, Byte), Integer), CType(CType(231, Byte), Integer))
        Me.lblSearch.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSearch.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSearch.ForeColor = System.Drawing.Color.White
        Me.lblSearch.Location = New System.Drawing.Point(323, 118)
        Me.lblSearch.Name = "lblSearch"
        Me.lblSearch.Padding = New System.Windows.Forms.Padding(3, 2, 0, 0)
        Me.lblSearch.Size = New System.Drawing.Size(52, 24)
        Me.lblSearch.TabIndex = 24
        Me.lblSearch.Text = "Search"
        '
        'lblDays
        '
        Me.lblDays.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDays.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDays.Location = New System.Drawing.Point(6, 88)
        Me.lblDays.Name = "lblDays"
        Me.lblDays.Size = New System.Drawing.Size(46, 16)
        Me.lblDays.TabIndex = 21
        Me.lblDays.Text = "Days"
        '
        'cboMonth
        '
        Me.cboMonth.BackColor = System.Drawing.Color.LightGray
        Me.cboMonth.ComboBoxEnabled = True
        Me.cboMonth.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboMonth.FlatBackColor = System.Drawing.Color.LightGray
        Me.cboMonth.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboMonth.Location = New System.Drawing.Point(73, 83)
        Me.cboMonth.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.cboMonth.Name = "cboMonth"
        Me.cboMonth.Padding = New System.Windows.Forms.Padding(1)
        Me.cboMonth.Size = New System.Drawing.Size(302, 25)
        Me.cboMonth.TabIndex = 18
        '
        'lblGroupChat
        '
        Me.lblGroupChat.BackColor = System.Drawing.Color.Transparent
        Me.lblGroupChat.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblGroupChat.Image = My.Resources.Resources.gc_new
        Me.lblGroupChat.Location = New System.Drawing.Point(161, 118)
        Me.lblGroupChat.Name = "lblGroupChat"
        Me.lblGroupChat.Padding = New System.Windows.Forms.Padding(1, 1, 1, 0)
        Me.lblGroupChat.Size = New System.Drawing.Size(23, 24)
        Me.lblGroupChat.TabIndex = 31
        '
        'FilterImageList
        '
        Me.FilterImageList.ImageStream = CType(resources.GetObject("FilterImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.FilterImageList.TransparentColor = System.Drawing.Color.Transparent
        Me.FilterImageList.Images.SetKeyName(0, "log_filter.png")
        Me.FilterImageList.Images.SetKeyName(1, "log_text_filter.png")
        '
        'mnulog
        '
        Me.mnulog.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.mnulog.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFromTo, Me.mnuFrom, Me.mnuTo})
        Me.mnulog.Name = "mnuChatSend"
        Me.mnulog.ShowImageMargin = False
        Me.mnulog.Size = New System.Drawing.Size(95, 70)
        '
        'mnuFromTo
        '
        Me.mnuFromTo.Name = "mnuFromTo"
        Me.mnuFromTo.Size = New System.Drawing.Size(94, 22)
        Me.mnuFromTo.Text = "From/To"
        '
        'mnuFrom
        '
        Me.mnuFrom.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuFrom.Name = "mnuFrom"
        Me.mnuFrom.Size = New System.Drawing.Size(94, 22)
        Me.mnuFrom.Text = "From"
        '
        'mnuTo
        '
        Me.mnuTo.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuTo.Name = "mnuTo"
        Me.mnuTo.Size = New System.Drawing.Size(94, 22)
        Me.mnuTo.Text = "To"
        '
        'ToolTip1
        '
        Me.ToolTip1.AutoPopDelay = 5000
        Me.ToolTip1.InitialDelay = 500
        Me.ToolTip1.ReshowDelay = 100
        '
        'Advanced_Search
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(387, 159)
        Me.Controls.Add(Me.pnlsearch)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "Advanced_Search"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Advanced_Search"
        Me.pnlsearch.ResumeLayout(False)
        Me.pnlCustomRange.ResumeLayout(False)
        Me.pnlCustomRange.PerformLayout()
        CType(Me.dgvusers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnulog.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblFrom As System.Windows.Forms.Label
    Friend WithEvents cboMonth As OM.Common.FlatDropDown
    Friend WithEvents pnlsearch As System.Windows.Forms.Panel
    Friend WithEvents lblDays As System.Windows.Forms.Label
    Friend WithEvents FilterImageList As System.Windows.Forms.ImageList
    Friend WithEvents lblSearch As System.Windows.Forms.Label
    Friend WithEvents lblAnnouncement As System.Windows.Forms.Label
    Friend WithEvents lblfile As System.Windows.Forms.Label
    Friend WithEvents txtUsers As TortaTro.FlatTextBox
    Friend WithEvents dgvusers As System.Windows.Forms.DataGridView
    Friend WithEvents lblGroupChat As System.Windows.Forms.Label
    Friend WithEvents txtkeyword As TortaTro.FlatTextBox
    Friend WithEvents lblkeyword As System.Windows.Forms.Label
    Friend WithEvents mnulog As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuFrom As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFromTo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblstarredmsg As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents dtpStart As System.Windows.Forms.DateTimePicker
    Friend WithEvents dtpEnd As System.Windows.Forms.DateTimePicker
    Friend WithEvents pnlCustomRange As System.Windows.Forms.Panel
    Friend WithEvents lblTo As System.Windows.Forms.Label
End Class
