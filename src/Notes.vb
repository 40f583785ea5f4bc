' Alert window of a note received from another user: who sent it and its title; "Open" shows the note in the
' notes plugin. Kept in Util.NotesForms under the note id while open.
Public Class Notes
    Inherits OM.Plugin.Details

    Private ReadOnly _noteID As String

    Public Sub New(noteID As String, noteTitle As String, userID As Long)
        _noteID = noteID
        Key = noteID
        PluginName = "Notes"
        Text = ChangeLanguageForText("Note")
        ClientSize = New Size(320, 150)
        Font = New Font("Segoe UI", 9.0F)
        BackColor = OM.Common.Template.BACKGROUND_COLOR
        ForeColor = OM.Common.Template.FORE_COLOR
        Dim fromName As String = String.Empty
        Try
            Dim u = OM.User.UserCollection.GetUser(userID)
            If u IsNot Nothing Then fromName = u.Name
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Dim lblFrom As New Label With {.Dock = DockStyle.Top, .Height = 24, .Text = String.Format("{0}: {1}", ChangeLanguageForText("From"), fromName).Replace("&", "&&")}
        Dim lblTitle As New Label With {.Dock = DockStyle.Top, .Height = 48, .AutoEllipsis = True, .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold),
                                        .Text = If(noteTitle, String.Empty).Replace("&", "&&")}
        Dim lnkOpen As New LinkLabel With {.Dock = DockStyle.Top, .Height = 24, .Text = ChangeLanguageForText("Open")}
        AddHandler lnkOpen.LinkClicked, AddressOf OpenNote
        Controls.Add(lnkOpen)
        Controls.Add(lblTitle)
        Controls.Add(lblFrom)
        Padding = New Padding(10)
    End Sub

    ' The note is already open: remind the user with the message sound and the taskbar.
    Public Sub StartSound()
        Try
            PlayMessageSound()
            JumpTaskBar()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub OpenNote(sender As Object, e As EventArgs)
        Try
            Dim info As PluginInfo = frmMain.GetPluginInfo("OM.Notes.frmAddNote")
            If info IsNot Nothing Then frmMain.ShowDetailScreen(info, "", "", _noteID)
            Close()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        If Util.NotesForms.ContainsKey(_noteID) AndAlso Util.NotesForms(_noteID) Is Me Then Util.NotesForms.Remove(_noteID)
        MyBase.OnFormClosed(e)
    End Sub

End Class
