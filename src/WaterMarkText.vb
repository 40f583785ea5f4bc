' Shows gray placeholder text in TBox: setting bgi fills the box with it, gaining focus clears it
' while it still matches, and leaving focus with an empty box restores it.
Imports System.ComponentModel

Public Class WaterMarkText

    Private _waterMarkText As String

    <Category("Appearance")>
    Public Property bgi() As String
        Get
            Return _waterMarkText
        End Get
        Set(value As String)
            TBox.Text = value
            _waterMarkText = value
            If Not String.IsNullOrEmpty(value) Then TBox.ForeColor = Color.Gray
        End Set
    End Property

    Private Sub TBox_GotFocus(sender As Object, e As System.EventArgs) Handles TBox.GotFocus
        ' Only the text is compared, so user input identical to bgi is cleared too.
        If Not String.IsNullOrEmpty(bgi) AndAlso TBox.Text.Equals(bgi) Then
            TBox.Text = String.Empty
            TBox.ForeColor = Color.Black
        End If
    End Sub

    Private Sub TBox_LostFocus(sender As Object, e As System.EventArgs) Handles TBox.LostFocus
        If Not String.IsNullOrEmpty(bgi) AndAlso String.IsNullOrEmpty(TBox.Text) Then
            TBox.Text = bgi
            TBox.ForeColor = Color.Gray
        End If
    End Sub
End Class
