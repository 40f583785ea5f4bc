' Pop-up notice of a new chat message, call request, mail, note, task or plugin message: photo, title and text;
' a click raises MessageClicked with the notice's key and closes it; a call request shows accept/decline buttons.
Imports OM.Packet

Public Class MessageNotification
    Inherits Notification

    Public Event MessageClicked(key As String)
    Public Event accept(xArg As ExtendsChatArgs, str As String, chan As String, sendername As String)
    Public Event cancel(xArg As ExtendsChatArgs, str As String, sendername As String)

    Private _key As String
    Private ReadOnly _defaultMessage As OM.Packet.protocol.client.Message
    Private ReadOnly _sname As String
    Private ReadOnly _chan As String
    Private ReadOnly _video As Boolean
    Private ReadOnly _picPhoto As PictureBox
    Private ReadOnly _lblTitle As Label
    Private ReadOnly _lblMessage As Label
    Private ReadOnly _pnlCall As FlowLayoutPanel

    ' key: chat key, mail date, note id or task count handed to MessageClicked. caption: title (group name);
    ' otherwise the user of key, else the program. pluginName becomes NotificationKey.
    Public Sub New(message As String, key As String, alertKey As String, defaultMessage As OM.Packet.protocol.client.Message, photo As Image,
                   mail As Boolean, unreadMail As Boolean, notes As Boolean, callrequest As Boolean, sname As String, chan As String,
                   video As Boolean, caption As String, pluginName As String, task As Boolean)
        MyBase.New(alertKey)
        _key = If(key, String.Empty)
        _defaultMessage = defaultMessage
        _sname = sname
        _chan = chan
        _video = video
        _callrequest = callrequest
        Me.Notes = notes
        Mmail = mail OrElse notes OrElse task
        UnReadmails = unreadMail
        NotificationKey = If(pluginName, String.Empty)
        Size = New Size(300, If(callrequest, 110, 80))
        Padding = New Padding(1)
        BackColor = OM.Common.Template.POPUP_BORDER_COLOR
        Dim body As New Panel With {.Dock = DockStyle.Fill, .BackColor = OM.Common.Template.POPUP_BG_COLOR, .Cursor = Cursors.Hand}
        _picPhoto = New PictureBox With {.Location = New Point(10, 12), .Size = New Size(40, 40), .SizeMode = PictureBoxSizeMode.Zoom,
                                         .Image = If(photo, My.Resources.om_icon32.ToBitmap())}
        Dim lblClose As New Label With {.Text = "×", .Size = New Size(20, 20), .Location = New Point(276, 2), .TextAlign = ContentAlignment.MiddleCenter,
                                        .ForeColor = Color.Gray}
        _lblTitle = New Label With {.Location = New Point(60, 8), .Size = New Size(212, 20), .AutoEllipsis = True,
                                    .Font = New Font("Segoe UI", 9.75F, FontStyle.Bold), .ForeColor = OM.Common.Template.FORE_COLOR,
                                    .Text = GetTitle(caption, callrequest)}
        _lblMessage = New Label With {.Location = New Point(60, 30), .Size = New Size(230, 40), .AutoEllipsis = True,
                                      .Font = New Font("Segoe UI", 9.0F), .ForeColor = OM.Common.Template.FORE_COLOR}
        body.Controls.AddRange(New Control() {_picPhoto, lblClose, _lblTitle, _lblMessage})
        If callrequest Then
            _pnlCall = New FlowLayoutPanel With {.Location = New Point(60, 72), .Size = New Size(230, 32), .FlowDirection = FlowDirection.LeftToRight}
            Dim lblAccept As New Label With {.Size = New Size(30, 30), .Image = If(video, My.Resources.video_call_accept_25_green, My.Resources.voice_call_accept_green_25)}
            Dim lblDecline As New Label With {.Size = New Size(30, 30), .Image = My.Resources.voice_call_close_25}
            AddHandler lblAccept.Click, AddressOf Accept_Click
            AddHandler lblDecline.Click, AddressOf Decline_Click
            _pnlCall.Controls.AddRange(New Control() {lblAccept, lblDecline})
            body.Controls.Add(_pnlCall)
        End If
        Controls.Add(body)
        ChangeMessage(message)
        For Each c As Control In New Control() {body, _picPhoto, _lblTitle, _lblMessage}
            AddHandler c.Click, AddressOf Body_Click
        Next
        AddHandler lblClose.Click, Sub() Close()
    End Sub

    Private Function GetTitle(caption As String, callrequest As Boolean) As String
        If Not String.IsNullOrEmpty(caption) Then Return caption
        If callrequest AndAlso Not String.IsNullOrEmpty(_sname) Then Return _sname
        Try
            If Not String.IsNullOrEmpty(_key) AndAlso _key.Contains("@") AndAlso Not _key.Contains("conference") Then
                Dim u = OM.User.UserCollection.GetUser(UserID(_key))
                If u IsNot Nothing Then Return u.Name
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return My.Application.Info.Title
    End Function

    Public Sub ChangeMessage(message As String)
        _lblMessage.Text = If(message, String.Empty).Replace("&", "&&")
    End Sub

    ' Reuses the pop-up for a new mail/note/task: new text and key (mail date, note id, task count).
    Public Sub ChangeMessage(message As String, key As String, unreadMail As Boolean)
        _key = If(key, String.Empty)
        UnReadmails = unreadMail
        ChangeMessage(message)
    End Sub

    ' Shows the count of unread mails left; the pop-up closes when none is left.
    Public Sub ChangeUnreadMailcount()
        If UNREAD_MAIL <= 0 Then
            Close()
        Else
            ChangeMessage(String.Format("{0} ({1})", ChangeLanguageForText("New Mail Message"), UNREAD_MAIL))
        End If
    End Sub

    Private Sub Body_Click(sender As Object, e As EventArgs)
        If _callrequest Then Exit Sub
        RaiseEvent MessageClicked(_key)
        Close()
    End Sub

    Private Function CallType() As String
        Return If(_video, "video", "voice")
    End Function

    Private Sub Accept_Click(sender As Object, e As EventArgs)
        Try
            RaiseEvent accept(ICHAT_TABS.GetExtendsArg(_key), CallType(), _chan, _sname)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Close()
    End Sub

    Private Sub Decline_Click(sender As Object, e As EventArgs)
        Try
            RaiseEvent cancel(ICHAT_TABS.GetExtendsArg(_key), CallType(), _sname)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Close()
    End Sub

    ' Opens the chat of key: a chat room, a group chat or a one-to-one chat (with the message that raised the notice).
    Public Sub OpenChatWindow(key As String)
        Try
            frmMain.ShowMainWindow()
            Dim room As OM.OMDB.DTO.ChatRoom = OMDB.GetChatRoom(key)
            If room IsNot Nothing Then
                ICHAT_TABS.OpenChatRoom(room, Nothing, False, True)
            ElseIf key.Contains("conference") Then
                ICHAT_TABS.OpenGroupChat(New Jid(key), True, True, False, True)
            Else
                Dim u = OM.User.UserCollection.GetUser(UserID(key))
                If u IsNot Nothing Then ICHAT_TABS.OpenChatWindow(u, _defaultMessage, True, False, False, True, False, False, False)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ' Opens the mail of maildate in the mail plugin's detail window.
    Public Sub Opennewmail(maildate As String)
        Opennewmail(maildate, False)
    End Sub

    ' newMailPopup: opened by the ismailpopup setting rather than by a click (the main window is then not brought up).
    Public Sub Opennewmail(maildate As String, newMailPopup As Boolean)
        Try
            Dim info As PluginInfo = frmMain.GetPluginInfo("OM.Mail.frmAddMail")
            If info Is Nothing Then Exit Sub
            If Not newMailPopup Then frmMain.ShowMainWindow()
            frmMain.ShowDetailScreen(info, "", maildate, maildate)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ' Opens the note noteID in the notes plugin, unless it was deleted.
    Public Sub opennewnote(noteID As String)
        Try
            If OMDB.GetNoteByMessageID(noteID).IsDeleted Then Exit Sub
            Dim info As PluginInfo = frmMain.GetPluginInfo("OM.Notes.frmAddNote")
            If info IsNot Nothing Then frmMain.ShowDetailScreen(info, "", "", noteID)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

End Class
