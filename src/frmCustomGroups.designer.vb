<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCustomGroups
    Inherits CustomGroupMaster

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCustomGroups))
        Me.lblGroupName = New System.Windows.Forms.Label()
        Me.imgCusGroup = New System.Windows.Forms.ImageList(Me.components)
        Me.pnlCenter = New System.Windows.Forms.Panel()
        Me.txtSearchSelectedUser = New TortaTro.FlatTextBox()
        Me.txtSearchAvailableUser = New TortaTro.FlatTextBox()
        Me.lblRemoveAllUsers = New System.Windows.Forms.Label()
        Me.lblAddAllUsers = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.lblCancelSettings = New System.Windows.Forms.Label()
        Me.lblSaveSettings = New System.Windows.Forms.Label()
        Me.picLoad = New System.Windows.Forms.PictureBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.dgvGroupusers = New System.Windows.Forms.DataGridView()
        Me.dgvGUsers = New System.Windows.Forms.DataGridView()
        Me.lblRemove = New System.Windows.Forms.Label()
        Me.lblAdd = New System.Windows.Forms.Label()
        Me.pnlCenter1 = New System.Windows.Forms.Panel()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.pnlNameTop = New System.Windows.Forms.Panel()
        Me.txtCusGroup = New TortaTro.FlatTextBox()
        Me.pnlPhotoTop = New System.Windows.Forms.Panel()
        Me.pctPhoto = New System.Windows.Forms.PictureBox()
        Me.lblClearPhoto = New System.Windows.Forms.Label()
        Me.lblChangePhoto = New System.Windows.Forms.Label()
        Me.lbldispPhoto = New System.Windows.Forms.Label()
        Me.mnuSetAdmin = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuAdmin = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuremoveadmin = New System.Windows.Forms.ToolStripMenuItem()
        Me.ofdPhoto = New System.Windows.Forms.OpenFileDialog()
        Me.pnlTitlebar.SuspendLayout()
        Me.pnlCenter.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.picLoad, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvGroupusers, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvGUsers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlCenter1.SuspendLayout()
        Me.pnlTop.SuspendLayout()
        Me.pnlNameTop.SuspendLayout()
        Me.pnlPhotoTop.SuspendLayout()
        CType(Me.pctPhoto, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuSetAdmin.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Size = New System.Drawing.Size(202, 25)
        Me.lblTitle.Text = "Groups - LANVELIN Live Help"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(262, 0)
        Me.lblMin.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblMin.Size = New System.Drawing.Size(38, 25)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(300, 0)
        Me.lblMax.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblMax.Size = New System.Drawing.Size(38, 25)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.cgc
        Me.lblOMicon.Size = New System.Drawing.Size(60, 25)
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(338, 0)
        Me.lblClose.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblClose.Size = New System.Drawing.Size(75, 25)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(5, 0)
        Me.pnlTitlebar.Margin = New System.Windows.Forms.Padding(2)
        Me.pnlTitlebar.Size = New System.Drawing.Size(413, 25)
        '
        'lblGroupName
        '
        Me.lblGroupName.AutoEllipsis = True
        Me.lblGroupName.Font = New System.Drawing.Font("Segoe UI", 12.0!)
        Me.lblGroupName.ForeColor = System.Drawing.Color.FromArgb(CType(CType(95, Byte), Integer), CType(CType(94, Byte), Integer), CType(CType(94, Byte), Integer))
        Me.lblGroupName.Location = New System.Drawing.Point(6, 5)
        Me.lblGroupName.Name = "lblGroupName"
        Me.lblGroupName.Size = New System.Drawing.Size(167, 23)
        Me.lblGroupName.TabIndex = 0
        Me.lblGroupName.Text = "Custom Group Name"
        '
        'imgCusGroup
        '
        Me.imgCusGroup.ImageStream = CType(resources.GetObject("imgCusGroup.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgCusGroup.TransparentColor = System.Drawing.Color.White
        Me.imgCusGroup.Images.SetKeyName(0, "idle.png")
        Me.imgCusGroup.Images.SetKeyName(1, "offline.png")
        Me.imgCusGroup.Images.SetKeyName(2, "online.png")
        Me.imgCusGroup.Images.SetKeyName(3, "group.png")
        Me.imgCusGroup.Images.SetKeyName(4, "mobile.png")
        '
        'pnlCenter
        '
        Me.pnlCenter.BackColor = System.Drawing.Color.White
        Me.pnlCenter.Controls.Add(Me.txtSearchSelectedUser)
        Me.pnlCenter.Controls.Add(Me.txtSearchAvailableUser)
        Me.pnlCenter.Controls.Add(Me.lblRemoveAllUsers)
        Me.pnlCenter.Controls.Add(Me.lblAddAllUsers)
        Me.pnlCenter.Controls.Add(Me.TableLayoutPanel1)
        Me.pnlCenter.Controls.Add(Me.Label2)
        Me.pnlCenter.Controls.Add(Me.Label1)
        Me.pnlCenter.Controls.Add(Me.dgvGroupusers)
        Me.pnlCenter.Controls.Add(Me.dgvGUsers)
        Me.pnlCenter.Controls.Add(Me.lblRemove)
        Me.pnlCenter.Controls.Add(Me.lblAdd)
        Me.pnlCenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlCenter.Location = New System.Drawing.Point(0, 169)
        Me.pnlCenter.Name = "pnlCenter"
        Me.pnlCenter.Size = New System.Drawing.Size(413, 317)
        Me.pnlCenter.TabIndex = 4
        '
        'txtSearchSelectedUser
        '
        Me.txtSearchSelectedUser.BackColor = System.Drawing.Color.LightGray
        Me.txtSearchSelectedUser.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtSearchSelectedUser.Location = New System.Drawing.Point(231, 27)
        Me.txtSearchSelectedUser.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.txtSearchSelectedUser.Name = "txtSearchSelectedUser"
        Me.txtSearchSelectedUser.Padding = New System.Windows.Forms.Padding(1)
        Me.txtSearchSelectedUser.ReadOnly = False
        Me.txtSearchSelectedUser.ShowCloseIcon = True
        Me.txtSearchSelectedUser.Size = New System.Drawing.Size(171, 23)
        Me.txtSearchSelectedUser.TabIndex = 54
        Me.txtSearchSelectedUser.WaterMarkText = "Search"
        '
        'txtSearchAvailableUser
        '
        Me.txtSearchAvailableUser.BackColor = System.Drawing.Color.LightGray
        Me.txtSearchAvailableUser.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtSearchAvailableUser.Location = New System.Drawing.Point(11, 27)
        Me.txtSearchAvailableUser.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.txtSearchAvailableUser.Name = "txtSearchAvailableUser"
        Me.txtSearchAvailableUser.Padding = New System.Windows.Forms.Padding(1)
        Me.txtSearchAvailableUser.ReadOnly = False
        Me.txtSearchAvailableUser.ShowCloseIcon = True
        Me.txtSearchAvailableUser.Size = New System.Drawing.Size(171, 23)
        Me.txtSearchAvailableUser.TabIndex = 53
        Me.txtSearchAvailableUser.WaterMarkText = "Search"
        '
        'lblRemoveAllUsers
        '
        Me.lblRemoveAllUsers.BackColor = System.Drawing.Color.FromArgb(CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.lblRemoveAllUsers.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblRemoveAllUsers.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRemoveAllUsers.Location = New System.Drawing.Point(191, 199)
        Me.lblRemoveAllUsers.Name = "lblRemoveAllUsers"
        Me.lblRemoveAllUsers.Size = New System.Drawing.Size(32, 30)
        Me.lblRemoveAllUsers.TabIndex = 51
        Me.lblRemoveAllUsers.Text = "<<"
        Me.lblRemoveAllUsers.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblAddAllUsers
        '
        Me.lblAddAllUsers.BackColor = System.Drawing.Color.FromArgb(CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.lblAddAllUsers.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblAddAllUsers.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAddAllUsers.Location = New System.Drawing.Point(191, 70)
        Me.lblAddAllUsers.Name = "lblAddAllUsers"
        Me.lblAddAllUsers.Size = New System.Drawing.Size(32, 30)
        Me.lblAddAllUsers.TabIndex = 50
        Me.lblAddAllUsers.Text = ">>"
        Me.lblAddAllUsers.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.Controls.Add(Me.lblCancelSettings, 2, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblSaveSettings, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.picLoad, 0, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(223, 276)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(182, 32)
        Me.TableLayoutPanel1.TabIndex = 49
        '
        'lblCancelSettings
        '
        Me.lblCancelSettings.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCancelSettings.AutoSize = True
        Me.lblCancelSettings.BackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer))
        Me.lblCancelSettings.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCancelSettings.Location = New System.Drawing.Point(100, 0)
        Me.lblCancelSettings.Name = "lblCancelSettings"
        Me.lblCancelSettings.Padding = New System.Windows.Forms.Padding(5, 2, 5, 2)
        Me.lblCancelSettings.Size = New System.Drawing.Size(79, 32)
        Me.lblCancelSettings.TabIndex = 41
        Me.lblCancelSettings.Text = "Cancel"
        Me.lblCancelSettings.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblSaveSettings
        '
        Me.lblSaveSettings.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSaveSettings.AutoSize = True
        Me.lblSaveSettings.BackColor = System.Drawing.Color.FromArgb(CType(CType(92, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(92, Byte), Integer))
        Me.lblSaveSettings.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSaveSettings.ForeColor = System.Drawing.Color.White
        Me.lblSaveSettings.Location = New System.Drawing.Point(29, 0)
        Me.lblSaveSettings.Name = "lblSaveSettings"
        Me.lblSaveSettings.Padding = New System.Windows.Forms.Padding(6, 2, 6, 2)
        Me.lblSaveSettings.Size = New System.Drawing.Size(65, 32)
        Me.lblSaveSettings.TabIndex = 40
        Me.lblSaveSettings.Text = "Save"
        Me.lblSaveSettings.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'picLoad
        '
        Me.picLoad.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.picLoad.Image = My.Resources.Resources.load_20
        Me.picLoad.Location = New System.Drawing.Point(3, 9)
        Me.picLoad.Name = "picLoad"
        Me.picLoad.Size = New System.Drawing.Size(20, 20)
        Me.picLoad.TabIndex = 44
        Me.picLoad.TabStop = False
        Me.picLoad.Visible = False
        '
        'Label2
        '
        Me.Label2.AutoEllipsis = True
        Me.Label2.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.Label2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(95, Byte), Integer), CType(CType(94, Byte), Integer), CType(CType(94, Byte), Integer))
        Me.Label2.Location = New System.Drawing.Point(227, 3)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(167, 20)
        Me.Label2.TabIndex = 48
        Me.Label2.Text = "Selected Users"
        '
        'Label1
        '
        Me.Label1.AutoEllipsis = True
        Me.Label1.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.Label1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(95, Byte), Integer), CType(CType(94, Byte), Integer), CType(CType(94, Byte), Integer))
        Me.Label1.Location = New System.Drawing.Point(8, 3)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(167, 20)
        Me.Label1.TabIndex = 47
        Me.Label1.Text = "Available Users"
        '
        'dgvGroupusers
        '
        Me.dgvGroupusers.AllowDrop = True
        Me.dgvGroupusers.AllowUserToResizeColumns = False
        Me.dgvGroupusers.AllowUserToResizeRows = False
        Me.dgvGroupusers.BackgroundColor = System.Drawing.Color.White
        Me.dgvGroupusers.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgvGroupusers.ColumnHeadersVisible = False
        Me.dgvGroupusers.GridColor = System.Drawing.Color.White
        Me.dgvGroupusers.Location = New System.Drawing.Point(231, 52)
        Me.dgvGroupusers.Name = "dgvGroupusers"
        Me.dgvGroupusers.RowHeadersVisible = False
        Me.dgvGroupusers.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvGroupusers.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvGroupusers.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvGroupusers.Size = New System.Drawing.Size(171, 223)
        Me.dgvGroupusers.TabIndex = 46
        '
        'dgvGUsers
        '
        Me.dgvGUsers.AllowDrop = True
        Me.dgvGUsers.AllowUserToResizeColumns = False
        Me.dgvGUsers.AllowUserToResizeRows = False
        Me.dgvGUsers.BackgroundColor = System.Drawing.Color.White
        Me.dgvGUsers.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgvGUsers.ColumnHeadersVisible = False
        Me.dgvGUsers.GridColor = System.Drawing.Color.White
        Me.dgvGUsers.Location = New System.Drawing.Point(11, 52)
        Me.dgvGUsers.Name = "dgvGUsers"
        Me.dgvGUsers.RowHeadersVisible = False
        Me.dgvGUsers.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvGUsers.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgvGUsers.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvGUsers.Size = New System.Drawing.Size(171, 223)
        Me.dgvGUsers.TabIndex = 45
        '
        'lblRemove
        '
        Me.lblRemove.BackColor = System.Drawing.Color.FromArgb(CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.lblRemove.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblRemove.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRemove.Location = New System.Drawing.Point(191, 157)
        Me.lblRemove.Name = "lblRemove"
        Me.lblRemove.Size = New System.Drawing.Size(32, 30)
        Me.lblRemove.TabIndex = 43
        Me.lblRemove.Text = "<"
        Me.lblRemove.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblAdd
        '
        Me.lblAdd.BackColor = System.Drawing.Color.FromArgb(CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.lblAdd.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblAdd.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAdd.Location = New System.Drawing.Point(191, 114)
        Me.lblAdd.Name = "lblAdd"
        Me.lblAdd.Size = New System.Drawing.Size(32, 30)
        Me.lblAdd.TabIndex = 42
        Me.lblAdd.Text = ">"
        Me.lblAdd.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlCenter1
        '
        Me.pnlCenter1.BackColor = System.Drawing.Color.White
        Me.pnlCenter1.Controls.Add(Me.pnlCenter)
        Me.pnlCenter1.Controls.Add(Me.pnlTop)
        Me.pnlCenter1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlCenter1.Location = New System.Drawing.Point(5, 25)
        Me.pnlCenter1.Name = "pnlCenter1"
        Me.pnlCenter1.Size = New System.Drawing.Size(413, 486)
        Me.pnlCenter1.TabIndex = 4
        '
        'pnlTop
        '
        Me.pnlTop.BackColor = System.Drawing.Color.White
        Me.pnlTop.Controls.Add(Me.pnlNameTop)
        Me.pnlTop.Controls.Add(Me.pnlPhotoTop)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(413, 169)
        Me.pnlTop.TabIndex = 4
        '
        'pnlNameTop
        '
        Me.pnlNameTop.BackColor = System.Drawing.Color.White
        Me.pnlNameTop.Controls.Add(Me.txtCusGroup)
        Me.pnlNameTop.Controls.Add(Me.lblGroupName)
        Me.pnlNameTop.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlNameTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlNameTop.Name = "pnlNameTop"
        Me.pnlNameTop.Size = New System.Drawing.Size(413, 36)
        Me.pnlNameTop.TabIndex = 4
        '
        'txtCusGroup
        '
        Me.txtCusGroup.BackColor = System.Drawing.Color.LightGray
        Me.txtCusGroup.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtCusGroup.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCusGroup.Location = New System.Drawing.Point(180, 4)
        Me.txtCusGroup.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtCusGroup.Name = "txtCusGroup"
        Me.txtCusGroup.Padding = New System.Windows.Forms.Padding(1)
        Me.txtCusGroup.ReadOnly = False
        Me.txtCusGroup.ShowCloseIcon = False
        Me.txtCusGroup.Size = New System.Drawing.Size(222, 25)
        Me.txtCusGroup.TabIndex = 1
        Me.txtCusGroup.WaterMarkText = ""
        '
        'pnlPhotoTop
        '
        Me.pnlPhotoTop.BackColor = System.Drawing.Color.White
        Me.pnlPhotoTop.Controls.Add(Me.pctPhoto)
        Me.pnlPhotoTop.Controls.Add(Me.lblClearPhoto)
        Me.pnlPhotoTop.Controls.Add(Me.lblChangePhoto)
        Me.pnlPhotoTop.Controls.Add(Me.lbldispPhoto)
        Me.pnlPhotoTop.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlPhotoTop.Location = New System.Drawing.Point(0, 36)
        Me.pnlPhotoTop.Name = "pnlPhotoTop"
        Me.pnlPhotoTop.Size = New System.Drawing.Size(413, 133)
        Me.pnlPhotoTop.TabIndex = 5
        '
        'pctPhoto
        '
        Me.pctPhoto.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pctPhoto.Location = New System.Drawing.Point(111, 7)
        Me.pctPhoto.Name = "pctPhoto"
        Me.pctPhoto.Size = New System.Drawing.Size(120, 120)
        Me.pctPhoto.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pctPhoto.TabIndex = 15
        Me.pctPhoto.TabStop = False
        '
        'lblClearPhoto
        '
        Me.lblClearPhoto.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblClearPhoto.Image = My.Resources.Resources.photo2
        Me.lblClearPhoto.Location = New System.Drawing.Point(260, 4)
        Me.lblClearPhoto.Name = "lblClearPhoto"
        Me.lblClearPhoto.Size = New System.Drawing.Size(17, 21)
        Me.lblClearPhoto.TabIndex = 18
        '
        'lblChangePhoto
        '
        Me.lblChangePhoto.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblChangePhoto.Image = My.Resources.Resources.photo1
        Me.lblChangePhoto.Location = New System.Drawing.Point(237, 0)
        Me.lblChangePhoto.Name = "lblChangePhoto"
        Me.lblChangePhoto.Size = New System.Drawing.Size(19, 29)
        Me.lblChangePhoto.TabIndex = 17
        '
        'lbldispPhoto
        '
        Me.lbldispPhoto.AutoSize = True
        Me.lbldispPhoto.Font = New System.Drawing.Font("Segoe UI", 12.0!)
        Me.lbldispPhoto.ForeColor = System.Drawing.Color.FromArgb(CType(CType(95, Byte), Integer), CType(CType(94, Byte), Integer), CType(CType(94, Byte), Integer))
        Me.lbldispPhoto.Location = New System.Drawing.Point(7, 6)
        Me.lbldispPhoto.Name = "lbldispPhoto"
        Me.lbldispPhoto.Size = New System.Drawing.Size(83, 32)
        Me.lbldispPhoto.TabIndex = 16
        Me.lbldispPhoto.Text = "Photo:"
        '
        'mnuSetAdmin
        '
        Me.mnuSetAdmin.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuSetAdmin.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAdmin, Me.mnuremoveadmin})
        Me.mnuSetAdmin.Name = "mnuSetAdmin"
        Me.mnuSetAdmin.Size = New System.Drawing.Size(246, 64)
        '
        'mnuAdmin
        '
        Me.mnuAdmin.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuAdmin.Name = "mnuAdmin"
        Me.mnuAdmin.Size = New System.Drawing.Size(245, 30)
        Me.mnuAdmin.Text = "Set Admin Role"
        '
        'mnuremoveadmin
        '
        Me.mnuremoveadmin.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuremoveadmin.Name = "mnuremoveadmin"
        Me.mnuremoveadmin.Size = New System.Drawing.Size(245, 30)
        Me.mnuremoveadmin.Text = "Remove Admin Role"
        '
        'ofdPhoto
        '
        Me.ofdPhoto.FileName = "OpenFileDialog1"
        '
        'frmCustomGroups
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(423, 516)
        Me.Controls.Add(Me.pnlCenter1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmCustomGroups"
        Me.Padding = New System.Windows.Forms.Padding(5, 0, 5, 5)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Custom Groups"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.pnlCenter1, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.pnlCenter.ResumeLayout(False)
        Me.pnlCenter.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        CType(Me.picLoad, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvGroupusers, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvGUsers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlCenter1.ResumeLayout(False)
        Me.pnlTop.ResumeLayout(False)
        Me.pnlNameTop.ResumeLayout(False)
        Me.pnlPhotoTop.ResumeLayout(False)
        Me.pnlPhotoTop.PerformLayout()
        CType(Me.pctPhoto, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuSetAdmin.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lblGroupName As System.Windows.Forms.Label
    Friend WithEvents txtCusGroup As FlatTextBox
    Friend WithEvents imgCusGroup As System.Windows.Forms.ImageList
    Friend WithEvents pnlCenter As System.Windows.Forms.Panel
    Friend WithEvents pnlCenter1 As System.Windows.Forms.Panel
    Friend WithEvents pnlNameTop As System.Windows.Forms.Panel
    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents lblCancelSettings As System.Windows.Forms.Label
    Friend WithEvents mnuSetAdmin As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuAdmin As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuremoveadmin As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblRemove As System.Windows.Forms.Label
    Friend WithEvents lblAdd As System.Windows.Forms.Label
    Friend WithEvents picLoad As System.Windows.Forms.PictureBox
    Friend WithEvents dgvGUsers As System.Windows.Forms.DataGridView
    Friend WithEvents dgvGroupusers As System.Windows.Forms.DataGridView
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lblSaveSettings As System.Windows.Forms.Label
    Friend WithEvents lblRemoveAllUsers As System.Windows.Forms.Label
    Friend WithEvents lblAddAllUsers As System.Windows.Forms.Label
    Friend WithEvents txtSearchAvailableUser As FlatTextBox
    Friend WithEvents txtSearchSelectedUser As FlatTextBox
    Friend WithEvents pnlPhotoTop As Panel
    Friend WithEvents pctPhoto As PictureBox
    Friend WithEvents lblClearPhoto As Label
    Friend WithEvents lblChangePhoto As Label
    Friend WithEvents lbldispPhoto As Label
    Friend WithEvents ofdPhoto As OpenFileDialog
End Class
