' Update window: asks the server for a newer version of the program and, when the server reports one, offers to
' download it; the downloaded patch is installed by AutoUpdateClient.Update.
Public Class UpdateVersion
    Inherits Form

    Private ReadOnly lblInfo As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}
    Private ReadOnly pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(4)}
    Private ReadOnly btnClose As New Button With {.AutoSize = True}
    Private ReadOnly btnUpdate As New Button With {.AutoSize = True, .Visible = False}

    Public Sub New()
        Text = PRODUCT_NAME
        Icon = My.Resources.om_icon32
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(380, 160)
        btnClose.Text = ChangeLanguageForText("Close")
        btnUpdate.Text = ChangeLanguageForText("Update Now")
        pnlButtons.Controls.Add(btnClose)
        pnlButtons.Controls.Add(btnUpdate)
        Controls.Add(lblInfo)
        Controls.Add(pnlButtons)
        AddHandler btnClose.Click, Sub() Close()
        AddHandler btnUpdate.Click, AddressOf btnUpdate_Click
    End Sub

    ''' <summary>Asks the server for its latest version; its answer comes back through AutoUpdateClient.CheckLatestVersion.</summary>
    Public Sub CheckUpdateVersion()
        Try
            btnUpdate.Visible = False
            lblInfo.Text = ChangeLanguageForText("Checking for updates...")
            AutoUpdateClient.RequestLatestVersionNumber()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>Shows the newer version that the server has; isOffline marks a patch kept on the server itself.</summary>
    Public Sub SetVersionInfo(ByVal version As String, ByVal isOffline As Boolean)
        Try
            lblInfo.Text = String.Format(ChangeLanguageForText(If(isOffline, "Version {0} is available on the server.", "Version {0} is available.")), version)
            btnUpdate.Enabled = True
            btnUpdate.Visible = True
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As EventArgs)
        Try
            btnUpdate.Enabled = False
            lblInfo.Text = ChangeLanguageForText("Downloading the update...")
            AutoUpdateClient.RequestLatestVersion()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

End Class
