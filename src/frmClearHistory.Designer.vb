<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmClearHistory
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
        Me.lblClearHistory = New System.Windows.Forms.Label()
        Me.ShapeContainer1 = New Microsoft.VisualBasic.PowerPacks.ShapeContainer()
        Me.LineShape2 = New Microsoft.VisualBasic.PowerPacks.LineShape()
        Me.LineShape1 = New Microsoft.VisualBasic.PowerPacks.LineShape()
        Me.pnlClear = New System.Windows.Forms.Panel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.lblOkClearHistory = New System.Windows.Forms.Label()
        Me.lblCancelClearHistory = New System.Windows.Forms.Label()
        Me.rdbClearAll = New System.Windows.Forms.RadioButton()
        Me.rdbClearMonth = New System.Windows.Forms.RadioButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cboMonths = New OM.Common.FlatDropDown()
        Me.ShapeContainer2 = New Microsoft.VisualBasic.PowerPacks.ShapeContainer()
        Me.LineShape3 = New Microsoft.VisualBasic.PowerPacks.LineShape()
        Me.LineShape4 = New Microsoft.VisualBasic.PowerPacks.LineShape()
        Me.pnlTitlebar.SuspendLayout()
        Me.pnlClear.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.lblTitle.Size = New System.Drawing.Size(204, 31)
        Me.lblTitle.Text = "Clear History - LANVELIN Live Help"
        '
        'lblMin
        '
        Me.lblMin.Location = New System.Drawing.Point(257, 0)
        Me.lblMin.Visible = False
        '
        'lblMax
        '
        Me.lblMax.Location = New System.Drawing.Point(290, 0)
        Me.lblMax.Visible = False
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = Global.TortaTro.My.Resources.Resources.OM_icon
        '
        'lblClose
        '
        Me.lblClose.Location = New System.Drawing.Point(323, 0)
        '
        'pnlTitlebar
        '
        Me.pnlTitlebar.Location = New System.Drawing.Point(7, 6)
        Me.pnlTitlebar.Size = New System.Drawing.Size(390, 31)
        '
        'lblClearHistory
        '
        Me.lblClearHistory.AutoSize = True
        Me.lblClearHistory.Location = New System.Drawing.Point(16, 11)
        Me.lblClearHistory.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblClearHistory.Name = "lblClearHistory"
        Me.lblClearHistory.Size = New System.Drawing.Size(89, 17)
        Me.lblClearHistory.TabIndex = 0
        Me.lblClearHistory.Text = "Clear History"
        '
        'ShapeContainer1
        '
        Me.ShapeContainer1.Location = New System.Drawing.Point(0, 0)
        Me.ShapeContainer1.Margin = New System.Windows.Forms.Padding(0)
        Me.ShapeContainer1.Name = "ShapeContainer1"
        Me.ShapeContainer1.Shapes.AddRange(New Microsoft.VisualBasic.PowerPacks.Shape() {Me.LineShape2, Me.LineShape1})
        Me.ShapeContainer1.Size = New System.Drawing.Size(390, 154)
        Me.ShapeContainer1.TabIndex = 1
        Me.ShapeContainer1.TabStop = False
        '
        'LineShape2
        '
        Me.LineShape2.BorderColor = System.Drawing.Color.DarkGray
        Me.LineShape2.Name = "LineShape2"
        Me.LineShape2.X1 = 10
        Me.LineShape2.X2 = 287
        Me.LineShape2.Y1 = 86
        Me.LineShape2.Y2 = 86
        '
        'LineShape1
        '
        Me.LineShape1.BorderColor = System.Drawing.Color.DarkGray
        Me.LineShape1.Name = "LineShape1"
        Me.LineShape1.X1 = 79
        Me.LineShape1.X2 = 287
        Me.LineShape1.Y1 = 17
        Me.LineShape1.Y2 = 17
        '
        'pnlClear
        '
        Me.pnlClear.BackColor = System.Drawing.Color.White
        Me.pnlClear.Controls.Add(Me.Panel1)
        Me.pnlClear.Controls.Add(Me.lblClearHistory)
        Me.pnlClear.Controls.Add(Me.ShapeContainer1)
        Me.pnlClear.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlClear.Location = New System.Drawing.Point(7, 37)
        Me.pnlClear.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlClear.Name = "pnlClear"
        Me.pnlClear.Size = New System.Drawing.Size(390, 154)
        Me.pnlClear.TabIndex = 4
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.Controls.Add(Me.TableLayoutPanel1)
        Me.Panel1.Controls.Add(Me.rdbClearAll)
        Me.Panel1.Controls.Add(Me.rdbClearMonth)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.cboMonths)
        Me.Panel1.Controls.Add(Me.ShapeContainer2)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(4)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(390, 154)
        Me.Panel1.TabIndex = 7
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.Controls.Add(Me.lblOkClearHistory, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblCancelClearHistory, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(240, 119)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(4)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(144, 31)
        Me.TableLayoutPanel1.TabIndex = 44
        '
        'lblOkClearHistory
        '
        Me.lblOkClearHistory.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblOkClearHistory.AutoSize = True
        Me.lblOkClearHistory.BackColor = System.Drawing.Color.FromArgb(CType(CType(92, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(92, Byte), Integer))
        Me.lblOkClearHistory.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOkClearHistory.ForeColor = System.Drawing.Color.White
        Me.lblOkClearHistory.Location = New System.Drawing.Point(4, 0)
        Me.lblOkClearHistory.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblOkClearHistory.Name = "lblOkClearHistory"
        Me.lblOkClearHistory.Padding = New System.Windows.Forms.Padding(11, 4, 11, 4)
        Me.lblOkClearHistory.Size = New System.Drawing.Size(53, 31)
        Me.lblOkClearHistory.TabIndex = 5
        Me.lblOkClearHistory.Text = "Ok"
        Me.lblOkClearHistory.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblCancelClearHistory
        '
        Me.lblCancelClearHistory.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCancelClearHistory.AutoSize = True
        Me.lblCancelClearHistory.BackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer))
        Me.lblCancelClearHistory.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCancelClearHistory.Location = New System.Drawing.Point(65, 0)
        Me.lblCancelClearHistory.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCancelClearHistory.Name = "lblCancelClearHistory"
        Me.lblCancelClearHistory.Padding = New System.Windows.Forms.Padding(7, 4, 7, 4)
        Me.lblCancelClearHistory.Size = New System.Drawing.Size(75, 31)
        Me.lblCancelClearHistory.TabIndex = 6
        Me.lblCancelClearHistory.Text = "Cancel"
        Me.lblCancelClearHistory.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'rdbClearAll
        '
        Me.rdbClearAll.AutoSize = True
        Me.rdbClearAll.Location = New System.Drawing.Point(20, 76)
        Me.rdbClearAll.Margin = New System.Windows.Forms.Padding(4)
        Me.rdbClearAll.Name = "rdbClearAll"
        Me.rdbClearAll.Size = New System.Drawing.Size(149, 21)
        Me.rdbClearAll.TabIndex = 4
        Me.rdbClearAll.Text = "Clear All Messages"
        Me.rdbClearAll.UseVisualStyleBackColor = True
        '
        'rdbClearMonth
        '
        Me.rdbClearMonth.AutoSize = True
        Me.rdbClearMonth.Checked = True
        Me.rdbClearMonth.Location = New System.Drawing.Point(20, 48)
        Me.rdbClearMonth.Margin = New System.Windows.Forms.Padding(4)
        Me.rdbClearMonth.Name = "rdbClearMonth"
        Me.rdbClearMonth.Size = New System.Drawing.Size(222, 21)
        Me.rdbClearMonth.TabIndex = 2
        Me.rdbClearMonth.TabStop = True
        Me.rdbClearMonth.Text = "Clear Messages posted before"
        Me.rdbClearMonth.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 11)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(89, 17)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Clear History"
        '
        'cboMonths
        '
        Me.cboMonths.BackColor = System.Drawing.Color.LightGray
        Me.cboMonths.ComboBoxEnabled = True
        Me.cboMonths.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboMonths.FlatBackColor = System.Drawing.Color.LightGray
        Me.cboMonths.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboMonths.Location = New System.Drawing.Point(257, 44)
        Me.cboMonths.Margin = New System.Windows.Forms.Padding(5, 6, 5, 6)
        Me.cboMonths.Name = "cboMonths"
        Me.cboMonths.Padding = New System.Windows.Forms.Padding(1)
        Me.cboMonths.Size = New System.Drawing.Size(119, 31)
        Me.cboMonths.TabIndex = 3
        '
        'ShapeContainer2
        '
        Me.ShapeContainer2.Location = New System.Drawing.Point(0, 0)
        Me.ShapeContainer2.Margin = New System.Windows.Forms.Padding(0)
        Me.ShapeContainer2.Name = "ShapeContainer2"
        Me.ShapeContainer2.Shapes.AddRange(New Microsoft.VisualBasic.PowerPacks.Shape() {Me.LineShape3, Me.LineShape4})
        Me.ShapeContainer2.Size = New System.Drawing.Size(390, 154)
        Me.ShapeContainer2.TabIndex = 1
        Me.ShapeContainer2.TabStop = False
        '
        'LineShape3
        '
        Me.LineShape3.BorderColor = System.Drawing.Color.DarkGray
        Me.LineShape3.Name = "LineShape2"
        Me.LineShape3.X1 = 10
        Me.LineShape3.X2 = 287
        Me.LineShape3.Y1 = 86
        Me.LineShape3.Y2 = 86
        '
        'LineShape4
        '
        Me.LineShape4.BorderColor = System.Drawing.Color.DarkGray
        Me.LineShape4.Name = "LineShape1"
        Me.LineShape4.X1 = 79
        Me.LineShape4.X2 = 287
        Me.LineShape4.Y1 = 17
        Me.LineShape4.Y2 = 17
        '
        'frmClearHistory
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(404, 197)
        Me.Controls.Add(Me.pnlClear)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Margin = New System.Windows.Forms.Padding(5)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmClearHistory"
        Me.Padding = New System.Windows.Forms.Padding(7, 6, 7, 6)
        Me.ShowInTaskbar = False
        Me.Text = "Clear History - LANVELIN Live Help"
        Me.Controls.SetChildIndex(Me.pnlTitlebar, 0)
        Me.Controls.SetChildIndex(Me.pnlClear, 0)
        Me.pnlTitlebar.ResumeLayout(False)
        Me.pnlClear.ResumeLayout(False)
        Me.pnlClear.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblClearHistory As System.Windows.Forms.Label
    Friend WithEvents cboMonths As OM.Common.FlatDropDown
    Friend WithEvents pnlClear As System.Windows.Forms.Panel
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents rdbClearAll As System.Windows.Forms.RadioButton
    Friend WithEvents rdbClearMonth As System.Windows.Forms.RadioButton
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblCancelClearHistory As System.Windows.Forms.Label
    Friend WithEvents lblOkClearHistory As System.Windows.Forms.Label
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Private WithEvents ShapeContainer1 As Microsoft.VisualBasic.PowerPacks.ShapeContainer
    Private WithEvents LineShape2 As Microsoft.VisualBasic.PowerPacks.LineShape
    Private WithEvents LineShape1 As Microsoft.VisualBasic.PowerPacks.LineShape
    Private WithEvents ShapeContainer2 As Microsoft.VisualBasic.PowerPacks.ShapeContainer
    Private WithEvents LineShape3 As Microsoft.VisualBasic.PowerPacks.LineShape
    Private WithEvents LineShape4 As Microsoft.VisualBasic.PowerPacks.LineShape
End Class
