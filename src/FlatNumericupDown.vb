' Flat numeric up-down: a borderless NumericUpDown (Nbox) inside a padded panel whose BackColor is the border.
Public Class FlatNumericupDown
    Inherits UserControl

    Public WithEvents Nbox As NumericUpDown

    Public Sub New()
        Nbox = New NumericUpDown With {.BorderStyle = BorderStyle.None, .Dock = DockStyle.Fill, .Name = "Nbox"}
        Controls.Add(Nbox)
        Padding = New Padding(1)
        Size = New Size(120, 22)
    End Sub

End Class
