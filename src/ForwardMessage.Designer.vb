<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ForwardMessage
	Inherits OM.Plugin.frmBorder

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
		Me.pnlCenter = New System.Windows.Forms.Panel()
		Me.txtMessage = New System.Windows.Forms.TextBox()
		Me.parentMessageCtrl = New TortaTro.ReplyMessage()
		Me.sepTo = New OM.Common.Separator()
		Me.pnlToUser = New System.Windows.Forms.Panel()
		Me.Panel1 = New System.Windows.Forms.Panel()
		Me.ToUserBox = New OM.Common.UserSelectionTextBox()
		Me.picSend = New System.Windows.Forms.PictureBox()
		Me.lblTo = New System.Windows.Forms.Label()
		Me.mnuMail = New System.Windows.Forms.ContextMenuStrip(Me.components)
		Me.mnuAllusers = New System.Windows.Forms.ToolStripMenuItem()
		Me.mnuToGroup = New System.Windows.Forms.ToolStripMenuItem()
		Me.mnuChatGroups = New System.Windows.Forms.ToolStripMenuItem()
		Me.mnuSelectUsers = New System.Windows.Forms.ToolStripMenuItem()
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.pnlTitlebar.SuspendLayout()
		Me.pnlCenter.SuspendLayout()
		Me.pnlToUser.SuspendLayout()
		Me.Panel1.SuspendLayout()
		CType(Me.picSend, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.mnuMail.SuspendLayout()
		Me.SuspendLayout()
		'
		'lblTitle
		'
		Me.lblTitle.ContainerForm = Me
		Me.lblTitle.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.lblTitle.Size = New System.Drawing.Size(370, 25)
		Me.lblTitle.Text = "Forward Message"
		'
		'lblMin
		'
		Me.lblMin.Location = New System.Drawing.Point(410, 0)
		Me.lblMin.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		'
		'lblMax
		'
		Me.lblMax.Location = New System.Drawing.Point(435, 0)
		Me.lblMax.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		'
		'lblOMicon
		'
		Me.lblOMicon.Image = My.Resources.Resources.OM_icon
		'
		'lblClose
		'
		Me.lblClose.Location = New System.Drawing.Point(460, 0)
		Me.lblClose.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		'
		'pnlTitlebar
		'
		Me.pnlTitlebar.Location = New System.Drawing.Point(5, 5)
		Me.pnlTitlebar.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.pnlTitlebar.Size = New System.Drawing.Size(510, 25)
		'
		'pnlCenter
		'
		Me.pnlCenter.BackColor = System.Drawing.Color.White
		Me.pnlCenter.Controls.Add(Me.txtMessage)
		Me.pnlCenter.Controls.Add(Me.parentMessageCtrl)
		Me.pnlCenter.Controls.Add(Me.sepTo)
		Me.pnlCenter.Controls.Add(Me.pnlToUser)
		Me.pnlCenter.Dock = System.Windows.Forms.DockStyle.Fill
		Me.pnlCenter.Location = New System.Drawing.Point(5, 30)
		Me.pnlCenter.Name = "pnlCenter"
		Me.pnlCenter.Padding = New System.Windows.Forms.Padding(5)
		Me.pnlCenter.Size = New System.Drawing.Size(510, 192)
		Me.pnlCenter.TabIndex = 6
		'
		'txtMessage
		'
		Me.txtMessage.BorderStyle = System.Windows.Forms.BorderStyle.None
		Me.txtMessage.Dock = System.Windows.Forms.DockStyle.Fill
		Me.txtMessage.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtMessage.Location = New System.Drawing.Point(5, 42)
		Me.txtMessage.Multiline = True
		Me.txtMessage.Name = "txtMessage"
		Me.txtMessage.Size = New System.Drawing.Size(500, 88)
		Me.txtMessage.TabIndex = 11
		'
		'parentMessageCtrl
		'
		Me.parentMessageCtrl.BackColor = System.Drawing.Color.WhiteSmoke
		Me.parentMessageCtrl.Dock = System.Windows.Forms.DockStyle.Bottom
		Me.parentMessageCtrl.FileFullPath = Nothing
		Me.parentMessageCtrl.IsForwardMessage = True
		Me.parentMessageCtrl.LeftColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer))
		Me.parentMessageCtrl.Location = New System.Drawing.Point(5, 130)
		Me.parentMessageCtrl.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.parentMessageCtrl.MessageDate = Nothing
		Me.parentMessageCtrl.Name = "parentMessageCtrl"
		Me.parentMessageCtrl.ReplyPrivateKey = ""
		Me.parentMessageCtrl.ShowCancelButton = False
		Me.parentMessageCtrl.Size = New System.Drawing.Size(500, 57)
		Me.parentMessageCtrl.TabIndex = 60
		'
		'sepTo
		'
		Me.sepTo.Dock = System.Windows.Forms.DockStyle.Top
		Me.sepTo.Location = New System.Drawing.Point(5, 40)
		Me.sepTo.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.sepTo.Name = "sepTo"
		Me.sepTo.Size = New System.Drawing.Size(500, 2)
		Me.sepTo.TabIndex = 50
		'
		'pnlToUser
		'
		Me.pnlToUser.Controls.Add(Me.Panel1)
		Me.pnlToUser.Controls.Add(Me.lblTo)
		Me.pnlToUser.Dock = System.Windows.Forms.DockStyle.Top
		Me.pnlToUser.Location = New System.Drawing.Point(5, 5)
		Me.pnlToUser.Name = "pnlToUser"
		Me.pnlToUser.Size = New System.Drawing.Size(500, 35)
		Me.pnlToUser.TabIndex = 7
		'
		'Panel1
		'
		Me.Panel1.Controls.Add(Me.ToUserBox)
		Me.Panel1.Controls.Add(Me.picSend)
		Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
		Me.Panel1.Location = New System.Drawing.Point(37, 0)
		Me.Panel1.Name = "Panel1"
		Me.Panel1.Size = New System.Drawing.Size(463, 35)
		Me.Panel1.TabIndex = 30
		'
		'ToUserBox
		'
		Me.ToUserBox.BackColor = System.Drawing.Color.White
		Me.ToUserBox.CustomGroup = True
		Me.ToUserBox.Dock = System.Windows.Forms.DockStyle.Fill
		Me.ToUserBox.Location = New System.Drawing.Point(0, 0)
		Me.ToUserBox.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.ToUserBox.Name = "ToUserBox"
		Me.ToUserBox.ParentControl = Me
		Me.ToUserBox.ParentHeightIncreaseControl = Me.pnlToUser
		Me.ToUserBox.ParentXLocation = CType(0, Short)
		Me.ToUserBox.Size = New System.Drawing.Size(441, 35)
		Me.ToUserBox.TabIndex = 20
		Me.ToUserBox.WaterMarkText = "Search People"
		'
		'picSend
		'
		Me.picSend.Cursor = System.Windows.Forms.Cursors.Hand
		Me.picSend.Dock = System.Windows.Forms.DockStyle.Right
		Me.picSend.Image = My.Resources.Resources.send_arrow2
		Me.picSend.Location = New System.Drawing.Point(441, 0)
		Me.picSend.Name = "picSend"
		Me.picSend.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
		Me.picSend.Size = New System.Drawing.Size(22, 35)
		Me.picSend.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
		Me.picSend.TabIndex = 3
		Me.picSend.TabStop = False
		Me.ToolTip1.SetToolTip(Me.picSend, "Send")
		'
		'lblTo
		'
		Me.lblTo.BackColor = System.Drawing.Color.Transparent
		Me.lblTo.Cursor = System.Windows.Forms.Cursors.Hand
		Me.lblTo.Dock = System.Windows.Forms.DockStyle.Left
		Me.lblTo.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblTo.ForeColor = System.Drawing.Color.FromArgb(CType(CType(95, Byte), Integer), CType(CType(94, Byte), Integer), CType(CType(94, Byte), Integer))
		Me.lblTo.Location = New System.Drawing.Point(0, 0)
		Me.lblTo.Name = "lblTo"
		Me.lblTo.Size = New System.Drawing.Size(37, 35)
		Me.lblTo.TabIndex = 21
		Me.lblTo.Text = "To :"
		Me.lblTo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'mnuMail
		'
		Me.mnuMail.ImageScalingSize = New System.Drawing.Size(24, 24)
		Me.mnuMail.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAllusers, Me.mnuToGroup, Me.mnuChatGroups, Me.mnuSelectUsers})
		Me.mnuMail.Name = "mnuMail"
		Me.mnuMail.Size = New System.Drawing.Size(159, 92)
		'
		'mnuAllusers
		'
		Me.mnuAllusers.Name = "mnuAllusers"
		Me.mnuAllusers.Size = New System.Drawing.Size(158, 22)
		Me.mnuAllusers.Text = "All Users"
		'
		'mnuToGroup
		'
		Me.mnuToGroup.Name = "mnuToGroup"
		Me.mnuToGroup.Size = New System.Drawing.Size(158, 22)
		Me.mnuToGroup.Text = "Departments"
		'
		'mnuChatGroups
		'
		Me.mnuChatGroups.Name = "mnuChatGroups"
		Me.mnuChatGroups.Size = New System.Drawing.Size(158, 22)
		Me.mnuChatGroups.Text = "Groups"
		'
		'mnuSelectUsers
		'
		Me.mnuSelectUsers.Name = "mnuSelectUsers"
		Me.mnuSelectUsers.Size = New System.Drawing.Size(158, 22)
		Me.mnuSelectUsers.Text = "Selected Users..."
		'
		'ForwardMessage
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(520, 227)
		Me.Controls.Add(Me.pnlCenter)
		Me.KeyPreview = True
		Me.Location = New System.Drawing.Point(0, 0)
		Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.Name = "ForwardMessage"
		Me.Padding = New System.Windows.Forms.Padding(5)
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = "ForwardMessage"
		Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
		Me.Controls.SetChildIndex(Me.pnlCenter, 0)
		Me.pnlTitlebar.ResumeLayout(False)
		Me.pnlCenter.ResumeLayout(False)
		Me.pnlCenter.PerformLayout()
		Me.pnlToUser.ResumeLayout(False)
		Me.Panel1.ResumeLayout(False)
		Me.Panel1.PerformLayout()
		CType(Me.picSend, System.ComponentModel.ISupportInitialize).EndInit()
		Me.mnuMail.ResumeLayout(False)
		Me.ResumeLayout(False)

	End Sub
	Friend WithEvents pnlCenter As System.Windows.Forms.Panel
    Friend WithEvents pnlToUser As System.Windows.Forms.Panel
    Friend WithEvents ToUserBox As OM.Common.UserSelectionTextBox
    Friend WithEvents sepTo As OM.Common.Separator
	Friend WithEvents parentMessageCtrl As TortaTro.ReplyMessage
	Friend WithEvents Panel1 As System.Windows.Forms.Panel
	Friend WithEvents mnuMail As System.Windows.Forms.ContextMenuStrip
	Friend WithEvents mnuAllusers As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuToGroup As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuChatGroups As System.Windows.Forms.ToolStripMenuItem
	Friend WithEvents mnuSelectUsers As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblTo As System.Windows.Forms.Label
    Friend WithEvents picSend As System.Windows.Forms.PictureBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents txtMessage As System.Windows.Forms.TextBox
End Class
