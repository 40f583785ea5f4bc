<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WaterMarkText
    Inherits System.Windows.Forms.UserControl

    'UserControl Substitutes Dispose to Clean Up Component List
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
        Me.TBox = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'TBox
        '
        Me.TBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TBox.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TBox.Location = New System.Drawing.Point(0, 0)
        Me.TBox.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.TBox.Name = "TBox"
        Me.TBox.Size = New System.Drawing.Size(344, 24)
        Me.TBox.TabIndex = 0
        '
        'WaterMarkText
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.TBox)
        Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
        Me.Name = "WaterMarkText"
        Me.Size = New System.Drawing.Size(344, 25)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TBox As System.Windows.Forms.TextBox

End Class
