<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
<Global.System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1726")>
Partial Class WallImagePopup
    Inherits OM.Plugin.frmBorder

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(WallImagePopup))
        Me.mnuImage = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuCopyImage = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSaveImage = New System.Windows.Forms.ToolStripMenuItem()
        Me.saveImageDialog = New System.Windows.Forms.SaveFileDialog()
        Me.webImage = New TortaTro.WebBrowserEx()
        Me.mnuImage.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Size = New System.Drawing.Size(552, 25)
        Me.lblTitle.Text = "Wall - Image Preview"
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.wallnew_16
        '
        'mnuImage
        '
        Me.mnuImage.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCopyImage, Me.mnuSaveImage})
        Me.mnuImage.Name = "mnuChatSend"
        Me.mnuImage.Size = New System.Drawing.Size(139, 48)
        '
        'mnuCopyImage
        '
        Me.mnuCopyImage.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuCopyImage.Name = "mnuCopyImage"
        Me.mnuCopyImage.Size = New System.Drawing.Size(138, 22)
        Me.mnuCopyImage.Text = "Copy Image"
        Me.mnuCopyImage.Visible = False
        '
        'mnuSaveImage
        '
        Me.mnuSaveImage.Name = "mnuSaveImage"
        Me.mnuSaveImage.Size = New System.Drawing.Size(138, 22)
        Me.mnuSaveImage.Text = "Save Image"
        '
        'webImage
        '
        Me.webImage.AllowWebBrowserDrop = False
        Me.webImage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webImage.IsWebBrowserContextMenuEnabled = False
        Me.webImage.Location = New System.Drawing.Point(5, 30)
        Me.webImage.MinimumSize = New System.Drawing.Size(23, 23)
        Me.webImage.Name = "webImage"
        Me.webImage.ScriptErrorsSuppressed = True
        Me.webImage.Size = New System.Drawing.Size(692, 519)
        Me.webImage.TabIndex = 18
        Me.webImage.WebBrowserShortcutsEnabled = False
        '
        'WallImagePopup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(702, 554)
        Me.Controls.Add(Me.webImage)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "WallImagePopup"
        Me.Padding = New System.Windows.Forms.Padding(5)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Wall - Image Preview"
        Me.Controls.SetChildIndex(Me.webImage, 0)
        Me.mnuImage.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents webImage As WebBrowserEx
    Friend WithEvents mnuImage As ContextMenuStrip
    Friend WithEvents mnuCopyImage As ToolStripMenuItem
    Friend WithEvents mnuSaveImage As ToolStripMenuItem
    Friend WithEvents saveImageDialog As SaveFileDialog
End Class
