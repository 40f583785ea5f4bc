' Window shown once when the local database provider cannot be used because of this computer's .NET configuration (machine.config).
Public Class MachingConfigFixMessage
    Inherits Form

    Private WithEvents _btnOK As Button

    Public Sub New()
        Text = PRODUCT_NAME
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ' TopMost keeps the notice above other windows that are not topmost themselves.
        TopMost = True
        ClientSize = New Size(380, 130)
        ' The label spans 12–368 pixels across and 12–82 down, leaving the 92–120 band of the
        ' 130-pixel client area for the button.
        Dim lblInfo As New Label With {.Location = New Point(12, 12), .Size = New Size(356, 70),
                                       .Text = ChangeLanguageForText("The local database cannot be opened because the database provider is not registered in this computer's .NET configuration (machine.config). Please ask your administrator to repair it, then restart the program.")}
        _btnOK = New Button With {.Text = ChangeLanguageForText("OK"), .Location = New Point(288, 92), .Size = New Size(80, 28)}
        Controls.AddRange(New Control() {lblInfo, _btnOK})
        ' Enter presses OK, and the click handler only closes the window; nothing about the
        ' configuration is changed here.
        AcceptButton = _btnOK
    End Sub

    Private Sub _btnOK_Click(sender As Object, e As EventArgs) Handles _btnOK.Click
        Close()
    End Sub
End Class
