<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ChangePassword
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
        Me.PnlCenter = New System.Windows.Forms.Panel()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.lblOkPassword = New System.Windows.Forms.Label()
        Me.lblCancelPassword = New System.Windows.Forms.Label()
        Me.txtConfirmPassword = New TortaTro.FlatTextBox()
        Me.lblConfirmPassword = New System.Windows.Forms.Label()
        Me.txtNewPassword = New TortaTro.FlatTextBox()
        Me.lblNewPassword = New System.Windows.Forms.Label()
        Me.txtOldPassword = New TortaTro.FlatTextBox()
        Me.lblOldPassword = New System.Windows.Forms.Label()
        Me.PnlCenter.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Size = New System.Drawing.Size(183, 25)
        Me.lblTitle.Text = "Change Password - LANVELIN Live Help"
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.OM_icon
        '
        'PnlCenter
        '
        Me.PnlCenter.BackColor = System.Drawing.Color.White
        Me.PnlCenter.Controls.Add(Me.TableLayoutPanel1)
        Me.PnlCenter.Controls.Add(Me.txtConfirmPassword)
        Me.PnlCenter.Controls.Add(Me.lblConfirmPassword)
        Me.PnlCenter.Controls.Add(Me.txtNewPassword)
        Me.PnlCenter.Controls.Add(Me.lblNewPassword)
        Me.PnlCenter.Controls.Add(Me.txtOldPassword)
        Me.PnlCenter.Controls.Add(Me.lblOldPassword)
        Me.PnlCenter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PnlCenter.Location = New System.Drawing.Point(5, 30)
        Me.PnlCenter.Name = "PnlCenter"
        Me.PnlCenter.Size = New System.Drawing.Size(323, 130)
        Me.PnlCenter.TabIndex = 2
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.Controls.Add(Me.lblOkPassword, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblCancelPassword, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(212, 104)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(108, 23)
        Me.TableLayoutPanel1.TabIndex = 44
        '
        'lblOkPassword
        '
        Me.lblOkPassword.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblOkPassword.AutoSize = True
        Me.lblOkPassword.BackColor = System.Drawing.Color.FromArgb(CType(CType(92, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(92, Byte), Integer))
        Me.lblOkPassword.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOkPassword.ForeColor = System.Drawing.Color.White
        Me.lblOkPassword.Location = New System.Drawing.Point(3, 0)
        Me.lblOkPassword.Name = "lblOkPassword"
        Me.lblOkPassword.Padding = New System.Windows.Forms.Padding(8, 3, 8, 3)
        Me.lblOkPassword.Size = New System.Drawing.Size(40, 23)
        Me.lblOkPassword.TabIndex = 42
        Me.lblOkPassword.Text = "Ok"
        Me.lblOkPassword.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblCancelPassword
        '
        Me.lblCancelPassword.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCancelPassword.AutoSize = True
        Me.lblCancelPassword.BackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer))
        Me.lblCancelPassword.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCancelPassword.Location = New System.Drawing.Point(49, 0)
        Me.lblCancelPassword.Name = "lblCancelPassword"
        Me.lblCancelPassword.Padding = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.lblCancelPassword.Size = New System.Drawing.Size(56, 23)
        Me.lblCancelPassword.TabIndex = 43
        Me.lblCancelPassword.Text = "Cancel"
        Me.lblCancelPassword.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtConfirmPassword
        '
        Me.txtConfirmPassword.BackColor = System.Drawing.Color.LightGray
        Me.txtConfirmPassword.FlatPasswordChar = "*"
        Me.txtConfirmPassword.Location = New System.Drawing.Point(115, 66)
        Me.txtConfirmPassword.Name = "txtConfirmPassword"
        Me.txtConfirmPassword.Padding = New System.Windows.Forms.Padding(1)
        Me.txtConfirmPassword.ReadOnly = False
        Me.txtConfirmPassword.Size = New System.Drawing.Size(199, 22)
        Me.txtConfirmPassword.TabIndex = 5
        Me.txtConfirmPassword.WaterMarkText = ""
        '
        'lblConfirmPassword
        '
        Me.lblConfirmPassword.AutoSize = True
        Me.lblConfirmPassword.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblConfirmPassword.Location = New System.Drawing.Point(5, 68)
        Me.lblConfirmPassword.Name = "lblConfirmPassword"
        Me.lblConfirmPassword.Size = New System.Drawing.Size(104, 15)
        Me.lblConfirmPassword.TabIndex = 4
        Me.lblConfirmPassword.Text = "Confirm Password"
        '
        'txtNewPassword
        '
        Me.txtNewPassword.BackColor = System.Drawing.Color.LightGray
        Me.txtNewPassword.FlatPasswordChar = "*"
        Me.txtNewPassword.Location = New System.Drawing.Point(115, 40)
        Me.txtNewPassword.Name = "txtNewPassword"
        Me.txtNewPassword.Padding = New System.Windows.Forms.Padding(1)
        Me.txtNewPassword.ReadOnly = False
        Me.txtNewPassword.Size = New System.Drawing.Size(199, 22)
        Me.txtNewPassword.TabIndex = 3
        Me.txtNewPassword.WaterMarkText = ""
        '
        'lblNewPassword
        '
        Me.lblNewPassword.AutoSize = True
        Me.lblNewPassword.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNewPassword.Location = New System.Drawing.Point(5, 43)
        Me.lblNewPassword.Name = "lblNewPassword"
        Me.lblNewPassword.Size = New System.Drawing.Size(84, 15)
        Me.lblNewPassword.TabIndex = 2
        Me.lblNewPassword.Text = "New Password"
        '
        'txtOldPassword
        '
        Me.txtOldPassword.BackColor = System.Drawing.Color.LightGray
        Me.txtOldPassword.FlatPasswordChar = "*"
        Me.txtOldPassword.Location = New System.Drawing.Point(115, 14)
        Me.txtOldPassword.Name = "txtOldPassword"
        Me.txtOldPassword.Padding = New System.Windows.Forms.Padding(1)
        Me.txtOldPassword.ReadOnly = False
        Me.txtOldPassword.Size = New System.Drawing.Size(199, 22)
        Me.txtOldPassword.TabIndex = 1
        Me.txtOldPassword.WaterMarkText = ""
        '
        'lblOldPassword
        '
        Me.lblOldPassword.AutoSize = True
        Me.lblOldPassword.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOldPassword.Location = New System.Drawing.Point(5, 16)
        Me.lblOldPassword.Name = "lblOldPassword"
        Me.lblOldPassword.Size = New System.Drawing.Size(79, 15)
        Me.lblOldPassword.TabIndex = 0
        Me.lblOldPassword.Text = "Old Password"
        '
        'ChangePassword
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(333, 165)
        Me.Controls.Add(Me.PnlCenter)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ChangePassword"
        Me.Padding = New System.Windows.Forms.Padding(5)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "ChangePassword"
        Me.Controls.SetChildIndex(Me.PnlCenter, 0)
        Me.PnlCenter.ResumeLayout(False)
        Me.PnlCenter.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PnlCenter As System.Windows.Forms.Panel
    Friend WithEvents txtConfirmPassword As TortaTro.FlatTextBox
    Friend WithEvents lblConfirmPassword As System.Windows.Forms.Label
    Friend WithEvents txtNewPassword As TortaTro.FlatTextBox
    Friend WithEvents lblNewPassword As System.Windows.Forms.Label
    Friend WithEvents txtOldPassword As TortaTro.FlatTextBox
    Friend WithEvents lblOldPassword As System.Windows.Forms.Label
    Friend WithEvents lblOkPassword As System.Windows.Forms.Label
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lblCancelPassword As System.Windows.Forms.Label
End Class
