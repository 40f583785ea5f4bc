<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class VoipNotification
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
        Me.webNotification = New TortaTro.WebBrowserEx()
        Me.SuspendLayout()
        '
        'webNotification
        '
        Me.webNotification.Dock = System.Windows.Forms.DockStyle.Fill
        Me.webNotification.Location = New System.Drawing.Point(0, 0)
        Me.webNotification.MinimumSize = New System.Drawing.Size(20, 20)
        Me.webNotification.Name = "webNotification"
        Me.webNotification.Size = New System.Drawing.Size(220, 270)
        Me.webNotification.TabIndex = 0
        '
        'VoipNotification
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(220, 270)
        Me.Controls.Add(Me.webNotification)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "VoipNotification"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "VoipNotification"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents webNotification As TortaTro.WebBrowserEx
End Class
