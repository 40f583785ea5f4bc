' Stand-in for the maker's notes plugin (OM.Notes, not to be had here): only what the program calls by class name.
' frmNotes is the Notes icon's list: notes written in it are kept in memory while the program runs.
Namespace Global.OM.Notes
    Public Class frmNotes
        Inherits List

        Private Shared ReadOnly Notes As New List(Of String)
        Private ReadOnly lstNotes As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
        Private ReadOnly txtNote As New TextBox With {.Dock = DockStyle.Bottom}
        Private WithEvents btnAdd As New Button With {.Dock = DockStyle.Bottom, .Text = "Add note"}

        Public Sub New()
            PluginName = "Notes"
            ToolTipText = "Notes"
            Text = "Notes"
            Icon = Badge(Color.SlateGray, "N")
            SelectedIcon = Badge(Color.DarkOrange, "N")
            Controls.AddRange(New Control() {lstNotes, txtNote, btnAdd})
            lstNotes.DataSource = Notes.ToArray()
        End Sub

        Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
            If txtNote.Text.Trim() = "" Then Return
            Notes.Add(String.Format("{0:g}  {1}", Now, txtNote.Text.Trim()))
            txtNote.Clear()
            lstNotes.DataSource = Notes.ToArray()
        End Sub
    End Class
End Namespace
