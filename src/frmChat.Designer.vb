<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmChat
    Inherits TortaTro.ChatMaster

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmChat))
        Me.imglistclose = New System.Windows.Forms.ImageList()
        Me.pnlReceive.SuspendLayout()
        Me.pnlChatTool.SuspendLayout()
        Me.ChatPanel.SuspendLayout()
        CType(Me.picFileSend, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picSnip, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlReceive
        '
        Me.pnlReceive.Size = New System.Drawing.Size(603, 224)
        '
        'pnlChatTool
        '
        Me.pnlChatTool.Location = New System.Drawing.Point(0, 224)
        Me.pnlChatTool.Size = New System.Drawing.Size(603, 24)
        '
        'ChatPanel
        '
        Me.ChatPanel.Location = New System.Drawing.Point(5, 77)
        Me.ChatPanel.Size = New System.Drawing.Size(603, 342)
        '
        'picFileSend
        '
        Me.picFileSend.Image = CType(resources.GetObject("picFileSend.Image"), System.Drawing.Image)
        Me.picFileSend.Location = New System.Drawing.Point(69, 0)
        '
        'pnlSendContainer
        '
        Me.pnlSendContainer.Location = New System.Drawing.Point(0, 253)
        Me.pnlSendContainer.Size = New System.Drawing.Size(603, 89)
        '
        'pnlChatToolContainer
        '
        Me.pnlChatToolContainer.Size = New System.Drawing.Size(598, 21)
        '
        'SplitterEX1
        '
        Me.SplitterEX1.Location = New System.Drawing.Point(0, 248)
        Me.SplitterEX1.Size = New System.Drawing.Size(603, 5)
        '
        'lblnotifyRemind
        '
        Me.lblnotifyRemind.Location = New System.Drawing.Point(603, 2)
        '
        'lblTitle
        '
        Me.lblTitle.Size = New System.Drawing.Size(463, 25)
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = CType(resources.GetObject("lblOMicon.Image"), System.Drawing.Image)
        '
        'imglistclose
        '
        Me.imglistclose.ImageStream = CType(resources.GetObject("imglistclose.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imglistclose.TransparentColor = System.Drawing.Color.Transparent
        Me.imglistclose.Images.SetKeyName(0, "close.png")
        '
        'frmChat
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(136, Byte), Integer), CType(CType(206, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(613, 424)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.MaximumSize = New System.Drawing.Size(1366, 728)
        Me.Name = "frmChat"
        Me.Text = "frmC"
        Me.pnlReceive.ResumeLayout(False)
        Me.pnlReceive.PerformLayout()
        Me.pnlChatTool.ResumeLayout(False)
        Me.ChatPanel.ResumeLayout(False)
        CType(Me.picFileSend, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picSnip, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents imglistclose As System.Windows.Forms.ImageList
End Class
