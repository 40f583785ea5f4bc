<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class OutputPlugin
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
        Me.OutputNotifyIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.mnuTray = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.webOutputPlugin = New TortaTro.WebBrowserEx()
        Me.mnuTray.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Size = New System.Drawing.Size(165, 25)
        '
        'OutputNotifyIcon
        '
        Me.OutputNotifyIcon.ContextMenuStrip = Me.mnuTray
        Me.OutputNotifyIcon.Text = "OutputNotifyIcon"
        Me.OutputNotifyIcon.Visible = True
        '
        'mnuTray
        '
        Me.mnuTray.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOpen, Me.mnuExit})
        Me.mnuTray.Name = "mnuChatSend"
        Me.mnuTray.ShowCheckMargin = True
        Me.mnuTray.ShowImageMargin = False
        Me.mnuTray.Size = New System.Drawing.Size(104, 48)
        '
        'mnuOpen
        '
        Me.mnuOpen.Name = "mnuOpen"
        Me.mnuOpen.Size = New System.Drawing.Size(103, 22)
        Me.mnuOpen.Text = "Open"
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(103, 22)
        Me.mnuExit.Text = "Exit"
        '
        'webOutputPlugin
        '
        Me.webOutputPlugin.AllowWebBrowserDrop = False
        Me.webOutputPlugin.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webOutputPlugin.IsWebBrowserContextMenuEnabled = False
        Me.webOutputPlugin.Location = New System.Drawing.Point(5, 30)
        Me.webOutputPlugin.MinimumSize = New System.Drawing.Size(23, 23)
        Me.webOutputPlugin.Name = "webOutputPlugin"
        Me.webOutputPlugin.ScriptErrorsSuppressed = True
        Me.webOutputPlugin.Size = New System.Drawing.Size(305, 267)
        Me.webOutputPlugin.TabIndex = 17
        Me.webOutputPlugin.WebBrowserShortcutsEnabled = False
        '
        'OutputPlugin
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(315, 302)
        Me.Controls.Add(Me.webOutputPlugin)
        Me.Name = "OutputPlugin"
        Me.Padding = New System.Windows.Forms.Padding(5)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "FullScreenPlugin"
        Me.Controls.SetChildIndex(Me.webOutputPlugin, 0)
        Me.mnuTray.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents webOutputPlugin As WebBrowserEx
    Friend WithEvents OutputNotifyIcon As System.Windows.Forms.NotifyIcon
    Friend WithEvents mnuTray As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
End Class
