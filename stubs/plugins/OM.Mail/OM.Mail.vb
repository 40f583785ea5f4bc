' Stand-in for the maker's mail plugin (OM.Mail, not to be had here): only what the program calls by class
' name. frmAddMail writes a mail or an announcement to a user or a department and sends it through the
' host, one message per recipient stamped with this plugin's id; MailModule receives those messages
' (the host's MessageGrabber hands them over), keeps them while the program runs and alerts the user;
' frmMail lists the mails received. Nothing is stored on disk.
Imports OM.Packet
Imports OM.Packet.protocol.client

Namespace Global.OM.Mail
    Public Class MailItem
        Public Property Id As String
        Public Property From As String
        Public Property Subject As String
        Public Property Body As String
        Public Property MailDate As String
        Public Property IsAnnouncement As Boolean
        Public Property IsRead As Boolean

        Public Overrides Function ToString() As String
            Return String.Format("{0}{1}  {2}  ({3})", If(IsRead, "", "* "), From, Subject, MailDate)
        End Function
    End Class

    Public Class MailModule
        Inherits StandInModule

        Friend Shared Host As IPluginHost
        Friend Shared PluginID As String
        Friend Shared ReadOnly Items As New List(Of MailItem)
        Friend Shared Event ItemsChanged()

        ' Mails are kept in memory only: signing in opens no database, and nothing waits for later.
        Public Overrides Sub Init(host As IPluginHost, pluginID As String, arg1 As String, arg2 As String)
            MailModule.Host = host
            MailModule.PluginID = pluginID
        End Sub

        Public Overrides Sub Close()
            SyncLock Items
                Items.Clear()
            End SyncLock
        End Sub

        ''' <summary>A mail ("mail" attribute empty) alerts the Mail icon; an announcement ("A") opens at once.</summary>
        Public Sub OnReceived(msg As protocol.Element)
            Dim m = TryCast(msg, Message)
            If m Is Nothing OrElse Not m.HasAttribute("mail") Then Return
            Dim from As String = If(m.From?.User, "")
            Dim u = OM.User.UserCollection.GetUsers().FirstOrDefault(Function(x) x.UserId.ToString() = from)
            Dim item As New MailItem With {.Id = If(m.GetAttribute("messageid"), m.Id), .From = If(u?.Name, from),
                .Subject = m.GetAttribute("sub"), .Body = m.Body, .MailDate = m.GetAttribute("mdate"),
                .IsAnnouncement = m.GetAttribute("mail") = "A"}
            SyncLock Items
                Items.Add(item)
            End SyncLock
            RaiseEvent ItemsChanged()
            DirectCast(Host, Control).BeginInvoke(New MethodInvoker(
                Sub()
                    If item.IsAnnouncement Then
                        Host.ShowDetailForm(New frmAddMail(item.Id))
                    Else
                        Host.ShowMailAlert(item.Id) ' the popup's click opens frmAddMail(Id)
                        Host.SetAlertIcon("Mail")
                    End If
                End Sub))
        End Sub

        Friend Shared Function Find(id As String) As MailItem
            SyncLock Items
                Return Items.FirstOrDefault(Function(i) i.Id = id)
            End SyncLock
        End Function

        ''' <summary>Users of a list row key other than oneself: a user's key, or a department / "Online Users" row ("Name (count)").</summary>
        Friend Shared Function Recipients(rowKey As String) As List(Of OM.User.UserInfo)
            Dim users = OM.User.UserCollection.GetUsers().Where(Function(u) u.UserId <> Global.TortaTro.ExClient.Client().UserId)
            Dim one = users.Where(Function(u) u.Key = rowKey).ToList()
            If one.Count > 0 Then Return one
            Dim group As String = Text.RegularExpressions.Regex.Replace(If(rowKey, ""), " \(\d+\)$", "")
            If group = "Online Users" Then
                Return users.Where(Function(u) u.UserStatus <> OM.User.UserStatus.Offline AndAlso u.UserStatus <> OM.User.UserStatus.OfflineMobile).ToList()
            End If
            Return users.Where(Function(u) u.Groupname = group).ToList()
        End Function

        Friend Shared Sub Send(recipients As List(Of OM.User.UserInfo), subject As String, body As String, announcement As Boolean)
            Dim mdate As String = DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")
            Dim id As String = Guid.NewGuid().ToString("N")
            Dim q As New Queue(Of Message)
            For Each u In recipients
                Dim m As New Message()
                m.Type = MessageType.headline
                m.To = New Jid(u.Key)
                m.Body = body
                m.SetAttribute("pluginid", PluginID)
                m.SetAttribute("messageid", id)
                m.SetAttribute("mail", If(announcement, "A", ""))
                m.SetAttribute("sub", subject)
                m.SetAttribute("mdate", mdate)
                q.Enqueue(m)
            Next
            Host.SendMessage(q)
        End Sub
    End Class

    ''' <summary>Mail / announcement window: tag "M" writes a mail, "A" an announcement to the row key; New(id) shows a received one.</summary>
    Public Class frmAddMail
        Inherits Details

        Private ReadOnly _viewId As String
        Private ReadOnly lblTo As New Label With {.Dock = DockStyle.Top, .AutoEllipsis = True, .Height = 22}
        Private ReadOnly txtSubject As New TextBox With {.Dock = DockStyle.Top}
        Private ReadOnly txtBody As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Vertical}
        Private WithEvents btnSend As New Button With {.Dock = DockStyle.Bottom, .Text = "Send"}
        Private _recipients As List(Of OM.User.UserInfo)

        Public Sub New()
            Key = "M" & Guid.NewGuid().ToString("N")
            Text = "Mail"
            PluginName = "Mail"
            Dim pnl As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(4)}
            pnl.Controls.AddRange(New Control() {txtBody, txtSubject, lblTo, btnSend})
            Controls.Add(pnl)
        End Sub

        Public Sub New(id As String)
            Me.New()
            _viewId = id
            Key = "A" & id
        End Sub

        Public Overrides Sub Init(host As IPluginHost, list As List, defaultView As Boolean, filePath As String, userKey As String)
            If _viewId IsNot Nothing Then
                Dim item = MailModule.Find(_viewId)
                Text = If(item IsNot Nothing AndAlso Not item.IsAnnouncement, "Mail", "Announcement")
                lblTo.Text = If(item Is Nothing, "This message is no longer available.", "From: " & item.From & "   " & item.MailDate)
                txtSubject.Text = item?.Subject
                txtBody.Text = item?.Body
                txtSubject.ReadOnly = True
                txtBody.ReadOnly = True
                btnSend.Visible = False
                If item IsNot Nothing AndAlso Not item.IsRead Then
                    item.IsRead = True
                    If Not item.IsAnnouncement Then host.ChangeUnreadMailCount()
                End If
                If Not host.AnnouncementCollection().ContainsKey(Key) Then host.AnnouncementCollection().Add(Key, Me)
            Else
                Dim announcement As Boolean = CStr(Tag) = "A"
                Text = If(announcement, "Announcement", "Mail")
                _recipients = MailModule.Recipients(userKey)
                lblTo.Text = "To: " & String.Join(", ", _recipients.Select(Function(u) u.Name))
                host.MailCollection()(Key) = Me
            End If
            If Not defaultView Then showborder(False, Text) ' the host titled the window before the tag chose the kind
            MyBase.Init(host, list, defaultView, filePath, userKey)
        End Sub

        Private Sub btnSend_Click(sender As Object, e As EventArgs) Handles btnSend.Click
            If _recipients Is Nothing OrElse _recipients.Count = 0 Then
                MessageBox.Show("No recipients.", Text)
                Return
            End If
            If txtBody.Text.Trim() = "" Then Return
            MailModule.Send(_recipients, txtSubject.Text.Trim(), txtBody.Text, CStr(Tag) = "A")
            Close()
        End Sub

        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            If _host IsNot Nothing Then
                _host.MailCollection().Remove(Key)
                _host.AnnouncementCollection().Remove(Key)
                _host.CloseTab(Key)
            End If
            MyBase.OnFormClosed(e)
        End Sub
    End Class

    ''' <summary>The Mail icon's list: the mails received while the program runs; double-click opens one.</summary>
    Public Class frmMail
        Inherits List

        Private WithEvents lstMail As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}

        Public Sub New()
            PluginName = "Mail"
            ToolTipText = "Mail"
            Text = "Mail"
            Icon = DrawIcon(Color.SeaGreen)
            SelectedIcon = DrawIcon(Color.DarkOrange)
            Controls.Add(lstMail)
            AddHandler MailModule.ItemsChanged, AddressOf Fill
        End Sub

        Public Overrides Sub Init(host As IPluginHost, defaultView As Boolean, filePath As String)
            MyBase.Init(host, defaultView, filePath)
            Fill()
            host.RemoveAlertIcon("Mail")
        End Sub

        Private Sub Fill()
            ShowItems(lstMail, MailModule.Items, Function() MailModule.Items.Where(Function(i) Not i.IsAnnouncement).Reverse().ToArray())
        End Sub

        Private Sub lstMail_DoubleClick(sender As Object, e As EventArgs) Handles lstMail.DoubleClick
            Dim item = TryCast(lstMail.SelectedItem, MailItem)
            If item IsNot Nothing Then _host.ShowDetailForm(New frmAddMail(item.Id))
            Fill()
        End Sub

        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            RemoveHandler MailModule.ItemsChanged, AddressOf Fill
            MyBase.OnFormClosed(e)
        End Sub

        Private Shared Function DrawIcon(c As Color) As Image
            Dim b As New Bitmap(24, 24)
            Using g = Graphics.FromImage(b), p As New Pen(Color.White, 2)
                g.FillRectangle(New SolidBrush(c), 1, 4, 22, 16)
                g.DrawLines(p, New Point() {New Point(2, 5), New Point(12, 13), New Point(22, 5)})
            End Using
            Return b
        End Function
    End Class
End Namespace
