<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PluginImage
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
        Me.picPlugin = New System.Windows.Forms.PictureBox()
        Me.lblBottomNotification = New System.Windows.Forms.Label()
        Me.picTopNotification = New System.Windows.Forms.PictureBox()
        CType(Me.picPlugin, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picTopNotification, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'picPlugin
        '
        Me.picPlugin.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picPlugin.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picPlugin.Location = New System.Drawing.Point(3, 3)
        Me.picPlugin.Name = "picPlugin"
        Me.picPlugin.Size = New System.Drawing.Size(20, 20)
        Me.picPlugin.TabIndex = 0
        Me.picPlugin.TabStop = False
        '
        'lblBottomNotification
        '
        Me.lblBottomNotification.Font = New System.Drawing.Font("Segoe UI", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBottomNotification.ForeColor = System.Drawing.Color.FromArgb(CType(CType(160, Byte), Integer), CType(CType(160, Byte), Integer), CType(CType(160, Byte), Integer))
        Me.lblBottomNotification.Location = New System.Drawing.Point(6, 25)
        Me.lblBottomNotification.Name = "lblBottomNotification"
        Me.lblBottomNotification.Size = New System.Drawing.Size(13, 10)
        Me.lblBottomNotification.TabIndex = 1
        Me.lblBottomNotification.Text = "1"
        Me.lblBottomNotification.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lblBottomNotification.Visible = False
        '
        'picTopNotification
        '
        Me.picTopNotification.Image = Global.TortaTro.My.Resources.Resources.notification_8
        Me.picTopNotification.Location = New System.Drawing.Point(24, 8)
        Me.picTopNotification.Name = "picTopNotification"
        Me.picTopNotification.Size = New System.Drawing.Size(8, 8)
        Me.picTopNotification.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picTopNotification.TabIndex = 3
        Me.picTopNotification.TabStop = False
        Me.picTopNotification.Visible = False
        '
        'PluginImage
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.picTopNotification)
        Me.Controls.Add(Me.lblBottomNotification)
        Me.Controls.Add(Me.picPlugin)
        Me.Name = "PluginImage"
        Me.Padding = New System.Windows.Forms.Padding(0, 0, 0, 10)
        Me.Size = New System.Drawing.Size(26, 44)
        CType(Me.picPlugin, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picTopNotification, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents picPlugin As System.Windows.Forms.PictureBox
    Friend WithEvents lblBottomNotification As System.Windows.Forms.Label
    Friend WithEvents picTopNotification As System.Windows.Forms.PictureBox

End Class
