<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FreeVersion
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
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.lblOk = New System.Windows.Forms.Label()
        Me.lblFreeVersion = New System.Windows.Forms.Label()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Size = New System.Drawing.Size(182, 25)
        '
        'lblMin
        '
        Me.lblMin.Visible = false
        '
        'lblMax
        '
        Me.lblMax.Visible = false
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.OM_icon
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.Controls.Add(Me.lblOk)
        Me.Panel1.Controls.Add(Me.lblFreeVersion)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(5, 25)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(322, 102)
        Me.Panel1.TabIndex = 3
        '
        'lblOk
        '
        Me.lblOk.AutoSize = true
        Me.lblOk.BackColor = System.Drawing.Color.FromArgb(CType(CType(221,Byte),Integer), CType(CType(221,Byte),Integer), CType(CType(221,Byte),Integer))
        Me.lblOk.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lblOk.Location = New System.Drawing.Point(124, 61)
        Me.lblOk.Name = "lblOk"
        Me.lblOk.Padding = New System.Windows.Forms.Padding(8, 3, 8, 3)
        Me.lblOk.Size = New System.Drawing.Size(40, 23)
        Me.lblOk.TabIndex = 42
        Me.lblOk.Text = "Ok"
        Me.lblOk.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblFreeVersion
        '
        Me.lblFreeVersion.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lblFreeVersion.Location = New System.Drawing.Point(12, 20)
        Me.lblFreeVersion.Name = "lblFreeVersion"
        Me.lblFreeVersion.Size = New System.Drawing.Size(283, 41)
        Me.lblFreeVersion.TabIndex = 0
        Me.lblFreeVersion.Text = "Please upgrade to Paid version to avail this feature"
        '
        'FreeVersion
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(332, 132)
        Me.Controls.Add(Me.Panel1)
        Me.Name = "FreeVersion"
        Me.Padding = New System.Windows.Forms.Padding(5, 0, 5, 5)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "FreeVersion"
        Me.Controls.SetChildIndex(Me.Panel1, 0)
        Me.Panel1.ResumeLayout(false)
        Me.Panel1.PerformLayout
        Me.ResumeLayout(false)

End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lblOk As System.Windows.Forms.Label
    Friend WithEvents lblFreeVersion As System.Windows.Forms.Label
End Class
