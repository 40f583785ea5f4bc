' Placeholder shown in the main window's content panel while signing in: a loader image and "Loading...".
Public Class LoadingScreen
    Inherits Form

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        Text = "Loading"
        BackColor = OM.Common.Template.LEFT_BG_COLOR
        ' The image follows the dark-theme flag, matching the background colour; CenterImage
        ' leaves it unscaled in its 40-pixel strip.
        Dim pic As New PictureBox With {.Dock = DockStyle.Top, .Height = 40, .SizeMode = PictureBoxSizeMode.CenterImage,
                                        .Image = If(OM.Common.Template.IS_DARK_THEME, My.Resources.load_20_2, My.Resources.loader_20)}
        Dim lbl As New Label With {.Dock = DockStyle.Top, .Height = 24, .TextAlign = ContentAlignment.MiddleCenter,
                                   .Text = ChangeLanguageForText("Loading..."), .Font = New Font("Segoe UI", 9.75F),
                                   .ForeColor = OM.Common.Template.HEADER_FORE_COLOR2}
        Dim spacer As New Panel With {.Dock = DockStyle.Top, .Height = 120}
        ' Top-docked controls are laid out from the last one added, so this order puts the spacer
        ' at 0–120 pixels, the image at 120–160 and the label at 160–184.
        Controls.Add(lbl)
        Controls.Add(pic)
        Controls.Add(spacer)
    End Sub

End Class
