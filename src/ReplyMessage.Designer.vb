<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReplyMessage
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.lblName = New System.Windows.Forms.Label()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.picClose = New System.Windows.Forms.PictureBox()
        Me.lblLeftColor = New System.Windows.Forms.Label()
        Me.picFile = New System.Windows.Forms.PictureBox()
        Me.lblLeftSupport = New System.Windows.Forms.Label()
        CType(Me.picClose, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picFile, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblName
        '
        Me.lblName.AutoEllipsis = True
        Me.lblName.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblName.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblName.ForeColor = System.Drawing.Color.Green
        Me.lblName.Location = New System.Drawing.Point(41, 0)
        Me.lblName.Name = "lblName"
        Me.lblName.Padding = New System.Windows.Forms.Padding(0, 0, 30, 0)
        Me.lblName.Size = New System.Drawing.Size(534, 18)
        Me.lblName.TabIndex = 1
        '
        'lblMessage
        '
        Me.lblMessage.AutoEllipsis = True
        Me.lblMessage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblMessage.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMessage.Location = New System.Drawing.Point(41, 18)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Padding = New System.Windows.Forms.Padding(0, 0, 30, 0)
        Me.lblMessage.Size = New System.Drawing.Size(534, 17)
        Me.lblMessage.TabIndex = 2
        '
        'picClose
        '
        Me.picClose.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picClose.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picClose.Image = My.Resources.Resources.closegc
        Me.picClose.ImageLocation = ""
        Me.picClose.Location = New System.Drawing.Point(547, 0)
        Me.picClose.Name = "picClose"
        Me.picClose.Size = New System.Drawing.Size(28, 18)
        Me.picClose.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picClose.TabIndex = 3
        Me.picClose.TabStop = False
        '
        'lblLeftColor
        '
        Me.lblLeftColor.BackColor = System.Drawing.Color.Green
        Me.lblLeftColor.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblLeftColor.Location = New System.Drawing.Point(0, 0)
        Me.lblLeftColor.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.lblLeftColor.Name = "lblLeftColor"
        Me.lblLeftColor.Size = New System.Drawing.Size(3, 35)
        Me.lblLeftColor.TabIndex = 4
        '
        'picFile
        '
        Me.picFile.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picFile.Dock = System.Windows.Forms.DockStyle.Left
        Me.picFile.Location = New System.Drawing.Point(6, 0)
        Me.picFile.Name = "picFile"
        Me.picFile.Size = New System.Drawing.Size(35, 35)
        Me.picFile.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picFile.TabIndex = 5
        Me.picFile.TabStop = False
        Me.picFile.Visible = False
        '
        'lblLeftSupport
        '
        Me.lblLeftSupport.BackColor = System.Drawing.Color.WhiteSmoke
        Me.lblLeftSupport.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblLeftSupport.Location = New System.Drawing.Point(3, 0)
        Me.lblLeftSupport.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.lblLeftSupport.Name = "lblLeftSupport"
        Me.lblLeftSupport.Padding = New System.Windows.Forms.Padding(0, 0, 15, 0)
        Me.lblLeftSupport.Size = New System.Drawing.Size(3, 35)
        Me.lblLeftSupport.TabIndex = 6
        '
        'ReplyMessage
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.Controls.Add(Me.picClose)
        Me.Controls.Add(Me.lblMessage)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.picFile)
        Me.Controls.Add(Me.lblLeftSupport)
        Me.Controls.Add(Me.lblLeftColor)
        Me.Name = "ReplyMessage"
        Me.Size = New System.Drawing.Size(575, 35)
        CType(Me.picClose, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picFile, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents picClose As System.Windows.Forms.PictureBox
    Friend WithEvents lblLeftColor As Label
    Friend WithEvents picFile As PictureBox
    Friend WithEvents lblLeftSupport As Label
End Class
