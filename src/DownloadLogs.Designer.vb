<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DownloadLogs
    Inherits OM.Plugin.frmBorder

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

    Private components As System.ComponentModel.IContainer

    Friend WithEvents pnlMain As System.Windows.Forms.Panel
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lblDownload As System.Windows.Forms.Label
    Friend WithEvents lblCancel As System.Windows.Forms.Label
    Friend WithEvents lblDays As System.Windows.Forms.Label
    Friend WithEvents cboMonth As OM.Common.FlatDropDown
    Friend WithEvents lblOk As System.Windows.Forms.Label
    Friend WithEvents pnlDaysSelection As System.Windows.Forms.Panel
    Friend WithEvents pnlProgress As System.Windows.Forms.Panel
    Friend WithEvents lblProgressTitle As System.Windows.Forms.Label
    Friend WithEvents pbarDownloadLogs As System.Windows.Forms.ProgressBar

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DownloadLogs))
        Me.pnlMain = New System.Windows.Forms.Panel
        Me.pnlProgress = New System.Windows.Forms.Panel
        Me.pbarDownloadLogs = New System.Windows.Forms.ProgressBar
        Me.lblProgressTitle = New System.Windows.Forms.Label
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel
        Me.lblCancel = New System.Windows.Forms.Label
        Me.lblDownload = New System.Windows.Forms.Label
        Me.lblOk = New System.Windows.Forms.Label
        Me.pnlDaysSelection = New System.Windows.Forms.Panel
        Me.cboMonth = New OM.Common.FlatDropDown
        Me.lblDays = New System.Windows.Forms.Label
        Me.pnlMain.SuspendLayout()
        Me.pnlProgress.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.pnlDaysSelection.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.ContainerForm = Me
        Me.lblTitle.Size = New System.Drawing.Size(187, 25)
        Me.lblTitle.Text = "Download History From Server - LANVELIN Live Help"
        '
        'lblOMicon
        '
        Me.lblOMicon.Image = My.Resources.Resources.download1
        '
        'pnlMain
        '
        Me.pnlMain.BackColor = System.Drawing.Color.White
        Me.pnlMain.Controls.Add(Me.pnlProgress)
        Me.pnlMain.Controls.Add(Me.TableLayoutPanel1)
        Me.pnlMain.Controls.Add(Me.pnlDaysSelection)
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain.Location = New System.Drawing.Point(5, 30)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(327, 95)
        Me.pnlMain.TabIndex = 3
        '
        'pnlProgress
        '
        Me.pnlProgress.BackColor = System.Drawing.Color.White
        Me.pnlProgress.Controls.Add(Me.pbarDownloadLogs)
        Me.pnlProgress.Controls.Add(Me.lblProgressTitle)
        Me.pnlProgress.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlProgress.Location = New System.Drawing.Point(0, 57)
        Me.pnlProgress.Name = "pnlProgress"
        Me.pnlProgress.Size = New System.Drawing.Size(327, 57)
        Me.pnlProgress.TabIndex = 47
        Me.pnlProgress.Visible = False
        '
        'pbarDownloadLogs
        '
        Me.pbarDownloadLogs.BackColor = System.Drawing.Color.White
        Me.pbarDownloadLogs.Location = New System.Drawing.Point(13, 31)
        Me.pbarDownloadLogs.Name = "pbarDownloadLogs"
        Me.pbarDownloadLogs.Size = New System.Drawing.Size(305, 10)
        Me.pbarDownloadLogs.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.pbarDownloadLogs.TabIndex = 29
        Me.pbarDownloadLogs.Visible = False
        '
        'lblProgressTitle
        '
        Me.lblProgressTitle.AutoSize = True
        Me.lblProgressTitle.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProgressTitle.Location = New System.Drawing.Point(10, 10)
        Me.lblProgressTitle.Name = "lblProgressTitle"
        Me.lblProgressTitle.Size = New System.Drawing.Size(115, 15)
        Me.lblProgressTitle.TabIndex = 1
        Me.lblProgressTitle.Text = "Logs Downloading..."
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle)
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle)
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle)
        Me.TableLayoutPanel1.Controls.Add(Me.lblCancel, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblDownload, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblOk, 2, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(125, 66)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(197, 23)
        Me.TableLayoutPanel1.TabIndex = 44
        '
        'lblCancel
        '
        Me.lblCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCancel.AutoSize = True
        Me.lblCancel.BackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer))
        Me.lblCancel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblCancel.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCancel.Location = New System.Drawing.Point(92, 0)
        Me.lblCancel.Name = "lblCancel"
        Me.lblCancel.Padding = New System.Windows.Forms.Padding(5, 3, 5, 3)
        Me.lblCancel.Size = New System.Drawing.Size(56, 23)
        Me.lblCancel.TabIndex = 43
        Me.lblCancel.Text = "Cancel"
        Me.lblCancel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblCancel.Visible = False
        '
        'lblDownload
        '
        Me.lblDownload.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblDownload.AutoSize = True
        Me.lblDownload.BackColor = System.Drawing.Color.FromArgb(CType(CType(92, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(92, Byte), Integer))
        Me.lblDownload.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblDownload.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDownload.ForeColor = System.Drawing.Color.White
        Me.lblDownload.Location = New System.Drawing.Point(3, 0)
        Me.lblDownload.Name = "lblDownload"
        Me.lblDownload.Padding = New System.Windows.Forms.Padding(8, 3, 8, 3)
        Me.lblDownload.Size = New System.Drawing.Size(83, 23)
        Me.lblDownload.TabIndex = 42
        Me.lblDownload.Text = "Download"
        Me.lblDownload.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblOk
        '
        Me.lblOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblOk.AutoSize = True
        Me.lblOk.BackColor = System.Drawing.Color.FromArgb(CType(CType(92, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(92, Byte), Integer))
        Me.lblOk.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblOk.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOk.ForeColor = System.Drawing.Color.White
        Me.lblOk.Location = New System.Drawing.Point(154, 0)
        Me.lblOk.Name = "lblOk"
        Me.lblOk.Padding = New System.Windows.Forms.Padding(8, 3, 8, 3)
        Me.lblOk.Size = New System.Drawing.Size(40, 23)
        Me.lblOk.TabIndex = 46
        Me.lblOk.Text = "Ok"
        Me.lblOk.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblOk.Visible = False
        '
        'pnlDaysSelection
        '
        Me.pnlDaysSelection.BackColor = System.Drawing.Color.White
        Me.pnlDaysSelection.Controls.Add(Me.cboMonth)
        Me.pnlDaysSelection.Controls.Add(Me.lblDays)
        Me.pnlDaysSelection.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlDaysSelection.Location = New System.Drawing.Point(0, 0)
        Me.pnlDaysSelection.Name = "pnlDaysSelection"
        Me.pnlDaysSelection.Size = New System.Drawing.Size(327, 57)
        Me.pnlDaysSelection.TabIndex = 46
        '
        'cboMonth
        '
        Me.cboMonth.BackColor = System.Drawing.Color.LightGray
        Me.cboMonth.ComboBoxEnabled = True
        Me.cboMonth.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboMonth.FlatBackColor = System.Drawing.Color.LightGray
        Me.cboMonth.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboMonth.Location = New System.Drawing.Point(48, 12)
        Me.cboMonth.Name = "cboMonth"
        Me.cboMonth.Padding = New System.Windows.Forms.Padding(1)
        Me.cboMonth.Size = New System.Drawing.Size(270, 25)
        Me.cboMonth.TabIndex = 45
        '
        'lblDays
        '
        Me.lblDays.AutoSize = True
        Me.lblDays.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDays.Location = New System.Drawing.Point(10, 17)
        Me.lblDays.Name = "lblDays"
        Me.lblDays.Size = New System.Drawing.Size(32, 15)
        Me.lblDays.TabIndex = 0
        Me.lblDays.Text = "Days"
        '
        'DownloadLogs
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(337, 130)
        Me.Controls.Add(Me.pnlMain)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "DownloadLogs"
        Me.Padding = New System.Windows.Forms.Padding(5)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Download Logs"
        Me.Controls.SetChildIndex(Me.pnlMain, 0)
        Me.pnlMain.ResumeLayout(False)
        Me.pnlMain.PerformLayout()
        Me.pnlProgress.ResumeLayout(False)
        Me.pnlProgress.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.pnlDaysSelection.ResumeLayout(False)
        Me.pnlDaysSelection.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
