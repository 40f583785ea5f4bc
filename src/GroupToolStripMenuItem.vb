' Builds a menu item named by value and tagged with tagValue when one is given, else with value,
' and keeps an optional chat window string in chatwin. Clicks don't toggle the check, an item
' labelled "None" is disabled, and the given handler is attached to Click.
Imports System.Windows.Forms


Public Class GroupToolStripMenuItem : Inherits ToolStripMenuItem
    Public chatwin As String

    Public Sub New(ByVal value As String, ByVal [text] As String, ByVal [checked] As Boolean, ByVal handler As System.EventHandler, Optional ByVal chatw As String = "", Optional ByVal tagValue As String = "")
        Me.Text = [text]
        Me.Visible = True
        Me.Name = value
        Me.Tag = value
        If Not String.IsNullOrEmpty(tagValue) Then Me.Tag = tagValue
        Me.BackColor = System.Drawing.Color.White
        Me.ForeColor = System.Drawing.Color.Black
        Me.Checked = [checked]
        Me.CheckOnClick = False
        chatwin = chatw
        If Me.Text = "None" Then Me.Enabled = False
        AddHandler Me.Click, handler
    End Sub
End Class
