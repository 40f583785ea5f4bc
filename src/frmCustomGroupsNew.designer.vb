<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCustomGroupsNew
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCustomGroupsNew))
        Me.lblGroupName = New System.Windows.Forms.Label()
        Me.imgCusGroup = New System.Windows.Forms.ImageList(Me.components)
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.pnlNameTop = New System.Windows.Forms.Panel()
        Me.txtCusGroup = New FlatTextBox()
        Me.pnlPhotoTop = New System.Windows.Forms.Panel()
        Me.pctPhoto = New System.Windows.Forms.PictureBox()
        Me.lblClearPhoto = New System.Windows.Forms.Label()
        Me.lblChangePhoto = New System.Windows.Forms.Label()
        Me.lbldispPhoto = New System.Windows.Forms.Label()
        Me.mnuSetAdmin = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuAdmin = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuremoveadmin = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlCenter = New PanelEx()
        Me.lblUsersCount = New System.Windows.Forms.Label()
        Me.pnlSelectedUsers = New PanelEx()
        Me.SearchUserBox = New OM.Common.UserSelectionTextBox()
        Me.lblSelectedUsers = New System.Windows.Forms.Label()
        Me.pnlBottom = New PanelEx()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.lblCancelSettings = New System.Windows.Forms.Label()
        Me.lblSaveSettings = New System.Windows.Forms.Label()
        Me.picLoad = New System.Windows.Forms.PictureBox()
        Me.ofdPhoto = New System.Windows.Forms.OpenFileDialog()
        Me.pnlTitlebar.SuspendLayout()
        Me.pnlTop.SuspendLayout()
        Me.pnlNameTop.SuspendLayout()
        Me.pnlPhotoTop.SuspendLayout()
        CType(Me.pctPhoto, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuSetAdmin.SuspendLayout()
        Me.pnlCenter.SuspendLayout()
        Me.pnlSelectedUsers.SuspendLayout()
        Me.pnlBottom.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.picLoad, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblTitle.Size = New System.Drawing.Size(409, 38)
        Me.lblTitle.Text = "Groups - LANVELIN Live Help"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(469, 0)
        Me.lblMin.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(507, 0)
        Me.lblMax.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.cgc
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(545, 0)
        Me.lblClose.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(8, 0)
        Me.pnlTitlebar.Margin = New System.Windows.Forms.Padding(3)
        Me.pnlTitlebar.Size = New System.Drawing.Size(620, 38)
        '
        'lblGroupName
        '
        Me.lblGroupName.AutoEllipsis = True
        Me.lblGroupName.Font = New System.Drawing.Font("Segoe UI", 12.0!)
        Me.lblGroupName.ForeColor = System.Drawing.Color.FromArgb(CType(CType(95, Byte), Integer), CType(CType(94, Byte), Integer), CType(CType(94, Byte), Integer))
        Me.lblGroupName.Location = New System.Drawing.Point(9, 8)
        Me.lblGroupName.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblGroupName.Name = "lblGroupName"
        Me.lblGroupName.Size = New System.Drawing.Size(160, 35)
        Me.lblGroupName.TabIndex = 1
        Me.lblGroupName.Text = "Group Name"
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
        'pnlTop
        '
        Me.pnlTop.BackColor = System.Drawing.Color.White
        Me.pnlTop.Controls.Add(Me.pnlNameTop)
        Me.pnlTop.Controls.Add(Me.pnlPhotoTop)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(8, 38)
        Me.pnlTop.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(620, 260)
        Me.pnlTop.TabIndex = 1
        '
        'pnlNameTop
        '
        Me.pnlNameTop.BackColor = System.Drawing.Color.White
        Me.pnlNameTop.Controls.Add(Me.txtCusGroup)
        Me.pnlNameTop.Controls.Add(Me.lblGroupName)
        Me.pnlNameTop.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlNameTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlNameTop.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlNameTop.Name = "pnlNameTop"
        Me.pnlNameTop.Size = New System.Drawing.Size(620, 55)
        Me.pnlNameTop.TabIndex = 1
        '
        'txtCusGroup
        '
        Me.txtCusGroup.BackColor = System.Drawing.Color.LightGray
        Me.txtCusGroup.FlatPasswordChar = Global.Microsoft.VisualBasic.ChrW(0)
        Me.txtCusGroup.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCusGroup.Location = New System.Drawing.Point(178, 6)
        Me.txtCusGroup.Margin = New System.Windows.Forms.Padding(4, 6, 4, 6)
        Me.txtCusGroup.Name = "txtCusGroup"
        Me.txtCusGroup.Padding = New System.Windows.Forms.Padding(2)
        Me.txtCusGroup.ReadOnly = False
        Me.txtCusGroup.ShowCloseIcon = False
        Me.txtCusGroup.Size = New System.Drawing.Size(424, 38)
        Me.txtCusGroup.TabIndex = 0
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
        Me.pnlPhotoTop.Location = New System.Drawing.Point(0, 55)
        Me.pnlPhotoTop.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlPhotoTop.Name = "pnlPhotoTop"
        Me.pnlPhotoTop.Size = New System.Drawing.Size(620, 205)
        Me.pnlPhotoTop.TabIndex = 1
        '
        'pctPhoto
        '
        Me.pctPhoto.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pctPhoto.Location = New System.Drawing.Point(178, 10)
        Me.pctPhoto.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pctPhoto.Name = "pctPhoto"
        Me.pctPhoto.Size = New System.Drawing.Size(179, 184)
        Me.pctPhoto.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pctPhoto.TabIndex = 15
        Me.pctPhoto.TabStop = False
        '
        'lblClearPhoto
        '
        Me.lblClearPhoto.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblClearPhoto.Image = My.Resources.photo2
        Me.lblClearPhoto.Location = New System.Drawing.Point(400, 5)
        Me.lblClearPhoto.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblClearPhoto.Name = "lblClearPhoto"
        Me.lblClearPhoto.Size = New System.Drawing.Size(26, 32)
        Me.lblClearPhoto.TabIndex = 18
        '
        'lblChangePhoto
        '
        Me.lblChangePhoto.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblChangePhoto.Image = My.Resources.photo1
        Me.lblChangePhoto.Location = New System.Drawing.Point(365, 0)
        Me.lblChangePhoto.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblChangePhoto.Name = "lblChangePhoto"
        Me.lblChangePhoto.Size = New System.Drawing.Size(28, 44)
        Me.lblChangePhoto.TabIndex = 17
        '
        'lbldispPhoto
        '
        Me.lbldispPhoto.AutoSize = True
        Me.lbldispPhoto.Font = New System.Drawing.Font("Segoe UI", 12.0!)
        Me.lbldispPhoto.ForeColor = System.Drawing.Color.FromArgb(CType(CType(95, Byte), Integer), CType(CType(94, Byte), Integer), CType(CType(94, Byte), Integer))
        Me.lbldispPhoto.Location = New System.Drawing.Point(10, 10)
        Me.lbldispPhoto.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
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
        'pnlCenter
        '
        Me.pnlCenter.BackColor = System.Drawing.Color.White
        Me.pnlCenter.Controls.Add(Me.lblUsersCount)
        Me.pnlCenter.Controls.Add(Me.pnlSelectedUsers)
        Me.pnlCenter.Controls.Add(Me.lblSelectedUsers)
        Me.pnlCenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlCenter.Location = New System.Drawing.Point(8, 298)
        Me.pnlCenter.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlCenter.Name = "pnlCenter"
        Me.pnlCenter.Padding = New System.Windows.Forms.Padding(2, 8, 4, 0)
        Me.pnlCenter.Size = New System.Drawing.Size(620, 495)
        Me.pnlCenter.TabIndex = 1
        '
        'lblUsersCount
        '
        Me.lblUsersCount.AutoSize = True
        Me.lblUsersCount.ForeColor = System.Drawing.SystemColors.ControlDark
        Me.lblUsersCount.Location = New System.Drawing.Point(82, 17)
        Me.lblUsersCount.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblUsersCount.Name = "lblUsersCount"
        Me.lblUsersCount.Size = New System.Drawing.Size(0, 20)
        Me.lblUsersCount.TabIndex = 4
        '
        'pnlSelectedUsers
        '
        Me.pnlSelectedUsers.BackColor = System.Drawing.Color.White
        Me.pnlSelectedUsers.Controls.Add(Me.SearchUserBox)
        Me.pnlSelectedUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlSelectedUsers.Location = New System.Drawing.Point(2, 43)
        Me.pnlSelectedUsers.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlSelectedUsers.Name = "pnlSelectedUsers"
        Me.pnlSelectedUsers.Padding = New System.Windows.Forms.Padding(14, 8, 12, 3)
        Me.pnlSelectedUsers.Size = New System.Drawing.Size(614, 452)
        Me.pnlSelectedUsers.TabIndex = 3
        '
        'SearchUserBox
        '
        Me.SearchUserBox.BackColor = System.Drawing.Color.White
        Me.SearchUserBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.SearchUserBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SearchUserBox.Location = New System.Drawing.Point(14, 8)
        Me.SearchUserBox.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.SearchUserBox.Name = "SearchUserBox"
        Me.SearchUserBox.ParentControl = Me
        Me.SearchUserBox.ParentHeightIncreaseControl = Nothing
        Me.SearchUserBox.ParentXLocation = CType(0, Short)
        Me.SearchUserBox.Size = New System.Drawing.Size(588, 441)
        Me.SearchUserBox.TabIndex = 1
        Me.SearchUserBox.WaterMarkText = "Add User"
        '
        'lblSelectedUsers
        '
        Me.lblSelectedUsers.AutoEllipsis = True
        Me.lblSelectedUsers.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblSelectedUsers.Font = New System.Drawing.Font("Segoe UI", 12.0!)
        Me.lblSelectedUsers.ForeColor = System.Drawing.Color.FromArgb(CType(CType(95, Byte), Integer), CType(CType(94, Byte), Integer), CType(CType(94, Byte), Integer))
        Me.lblSelectedUsers.Location = New System.Drawing.Point(2, 8)
        Me.lblSelectedUsers.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblSelectedUsers.Name = "lblSelectedUsers"
        Me.lblSelectedUsers.Padding = New System.Windows.Forms.Padding(8, 0, 0, 0)
        Me.lblSelectedUsers.Size = New System.Drawing.Size(614, 35)
        Me.lblSelectedUsers.TabIndex = 2
        Me.lblSelectedUsers.Text = "Users"
        '
        'pnlBottom
        '
        Me.pnlBottom.BackColor = System.Drawing.Color.White
        Me.pnlBottom.Controls.Add(Me.TableLayoutPanel1)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(8, 793)
        Me.pnlBottom.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(620, 63)
        Me.pnlBottom.TabIndex = 0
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
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(400, 11)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(210, 41)
        Me.TableLayoutPanel1.TabIndex = 1
        '
        'lblCancelSettings
        '
        Me.lblCancelSettings.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCancelSettings.AutoSize = True
        Me.lblCancelSettings.BackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer))
        Me.lblCancelSettings.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCancelSettings.Location = New System.Drawing.Point(121, 7)
        Me.lblCancelSettings.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCancelSettings.Name = "lblCancelSettings"
        Me.lblCancelSettings.Padding = New System.Windows.Forms.Padding(8, 3, 8, 3)
        Me.lblCancelSettings.Size = New System.Drawing.Size(85, 34)
        Me.lblCancelSettings.TabIndex = 0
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
        Me.lblSaveSettings.Location = New System.Drawing.Point(42, 7)
        Me.lblSaveSettings.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblSaveSettings.Name = "lblSaveSettings"
        Me.lblSaveSettings.Padding = New System.Windows.Forms.Padding(9, 3, 9, 3)
        Me.lblSaveSettings.Size = New System.Drawing.Size(71, 34)
        Me.lblSaveSettings.TabIndex = 1
        Me.lblSaveSettings.Text = "Save"
        Me.lblSaveSettings.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'picLoad
        '
        Me.picLoad.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.picLoad.Image = My.Resources.load_20
        Me.picLoad.Location = New System.Drawing.Point(4, 5)
        Me.picLoad.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.picLoad.Name = "picLoad"
        Me.picLoad.Size = New System.Drawing.Size(30, 31)
        Me.picLoad.TabIndex = 2
        Me.picLoad.TabStop = False
        Me.picLoad.Visible = False
        '
        'ofdPhoto
        '
        Me.ofdPhoto.FileName = "OpenFileDialog1"
        '
        'frmCustomGroupsNew
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(636, 864)
        Me.Controls.Add(Me.pnlCenter)
        Me.Controls.Add(Me.pnlTop)
        Me.Controls.Add(Me.pnlBottom)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Margin = New System.Windows.Forms.Padding(6)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmCustomGroupsNew"
        Me.Padding = New System.Windows.Forms.Padding(8, 0, 8, 8)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Custom Groups"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.pnlBottom, 0)
        Me.Controls.SetChildIndex(Me.pnlTop, 0)
        Me.Controls.SetChildIndex(Me.pnlCenter, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.pnlTop.ResumeLayout(False)
        Me.pnlNameTop.ResumeLayout(False)
        Me.pnlPhotoTop.ResumeLayout(False)
        Me.pnlPhotoTop.PerformLayout()
        CType(Me.pctPhoto, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuSetAdmin.ResumeLayout(False)
        Me.pnlCenter.ResumeLayout(False)
        Me.pnlCenter.PerformLayout()
        Me.pnlSelectedUsers.ResumeLayout(False)
        Me.pnlBottom.ResumeLayout(False)
        Me.pnlBottom.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        CType(Me.picLoad, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblGroupName As System.Windows.Forms.Label
    Friend WithEvents txtCusGroup As FlatTextBox
    Friend WithEvents imgCusGroup As System.Windows.Forms.ImageList
    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents pnlNameTop As System.Windows.Forms.Panel
    Friend WithEvents pnlPhotoTop As System.Windows.Forms.Panel
    Friend WithEvents lblCancelSettings As System.Windows.Forms.Label
    Friend WithEvents mnuSetAdmin As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuAdmin As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuremoveadmin As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents picLoad As System.Windows.Forms.PictureBox
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lblSaveSettings As System.Windows.Forms.Label
    Friend WithEvents pnlBottom As PanelEx
    Friend WithEvents pnlCenter As PanelEx
    Friend WithEvents SearchUserBox As OM.Common.UserSelectionTextBox
    Friend WithEvents lblSelectedUsers As System.Windows.Forms.Label
    Friend WithEvents pnlSelectedUsers As PanelEx
    Friend WithEvents lblUsersCount As System.Windows.Forms.Label
    Friend WithEvents pctPhoto As System.Windows.Forms.PictureBox
    Friend WithEvents lblClearPhoto As System.Windows.Forms.Label
    Friend WithEvents lblChangePhoto As System.Windows.Forms.Label
    Friend WithEvents lbldispPhoto As System.Windows.Forms.Label
    Friend WithEvents ofdPhoto As System.Windows.Forms.OpenFileDialog
End Class
