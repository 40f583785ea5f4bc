' Example plugin (written for this project to show the plugin host at work; not a plugin of the maker).
' ExampleList is its listing in the main window's panel (the host makes a left-panel icon from it),
' ExampleDetail its detail window, ExampleModule the module that the host initialises and hands the
' messages stamped with this plugin's id ("pluginid"); the detail window sends such a message to a user.
Imports OM.Packet
Imports OM.Packet.protocol.client

Namespace Global.ExamplePlugin
    Public Class ExampleModule
        Inherits StandInModule

        Friend Shared Host As IPluginHost
        Friend Shared PluginID As String
        Friend Shared ReadOnly Entries As New List(Of String)
        Friend Shared Event EntriesChanged()

        Public Overrides Sub Init(host As IPluginHost, pluginID As String, arg1 As String, arg2 As String)
            ExampleModule.Host = host
            ExampleModule.PluginID = pluginID
            AddEntry("Loaded by the host")
        End Sub

        Public Overrides Sub Init(filePath As String, dbPath As String, logDbPath As String, emojiPath As String, saveChatLog As Boolean, isLoggedIn As Boolean)
            AddEntry(String.Format("Signed in; databases {0} and {1}", IO.Path.GetFileName(dbPath), IO.Path.GetFileName(logDbPath)))
        End Sub

        Public Overrides Sub DelayExecute()
            AddEntry("DelayExecute")
        End Sub

        Public Overrides Sub MoreDelayExecute()
            AddEntry("MoreDelayExecute")
        End Sub

        Public Overrides Sub Close()
            SyncLock Entries
                Entries.Clear()
            End SyncLock
        End Sub

        ''' <summary>Called by the host's MessageGrabber for each element carrying this plugin's id.</summary>
        Public Sub OnReceived(msg As protocol.Element)
            Dim m = TryCast(msg, Message)
            Dim id As Long
            Long.TryParse(m?.From?.User, id)
            AddEntry(String.Format("From {0}: {1}", If(OM.User.UserCollection.GetUser(id)?.Name, m?.From?.User), If(m?.Body, msg.ToString())))
            If Host IsNot Nothing Then Host.SetAlertIcon(ExampleList.NAME)
        End Sub

        Friend Shared Sub AddEntry(text As String)
            SyncLock Entries
                Entries.Add(String.Format("{0:HH:mm:ss} {1}", Now, text))
            End SyncLock
            RaiseEvent EntriesChanged()
        End Sub

        Friend Shared Sub Send(toKey As String, text As String)
            Dim m As New Message()
            m.Type = MessageType.headline
            m.To = New Jid(toKey)
            m.Body = text
            m.SetAttribute("pluginid", PluginID)
            Host.SendMessage(m)
            AddEntry(String.Format("To {0}: {1}", m.To.User, text))
        End Sub
    End Class

    Public Class ExampleList
        Inherits List

        Friend Const NAME As String = "Example"
        Private WithEvents lstEntries As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
        Private WithEvents btnOpen As New Button With {.Dock = DockStyle.Bottom, .Text = "Open / send a message"}

        Public Sub New()
            PluginName = NAME
            ToolTipText = "Example plugin"
            Text = NAME
            Icon = Badge(Color.SteelBlue, "E")
            SelectedIcon = Badge(Color.DarkOrange, "E")
            AlertIcon = Badge(Color.Crimson, "E")
            SelectedAlertIcon = AlertIcon
            Controls.Add(lstEntries)
            Controls.Add(btnOpen)
            AddHandler ExampleModule.EntriesChanged, AddressOf Fill
        End Sub

        Public Overrides Sub Init(host As IPluginHost, defaultView As Boolean, filePath As String)
            MyBase.Init(host, defaultView, filePath)
            Fill()
            host.RemoveAlertIcon(NAME)
        End Sub

        Private Sub Fill()
            ShowItems(lstEntries, ExampleModule.Entries, Function() ExampleModule.Entries.ToArray())
        End Sub

        ' A click in the list, which stays open on the right while messages come, reads them: the alert goes.
        Private Sub lstEntries_Click(sender As Object, e As EventArgs) Handles lstEntries.Click
            _host.RemoveAlertIcon(NAME)
        End Sub

        Private Sub Open(sender As Object, e As EventArgs) Handles btnOpen.Click, lstEntries.DoubleClick
            _host.ShowDetailForm(New ExampleDetail(CStr(lstEntries.SelectedItem)))
        End Sub

        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            RemoveHandler ExampleModule.EntriesChanged, AddressOf Fill
            MyBase.OnFormClosed(e)
        End Sub
    End Class

    Public Class ExampleDetail
        Inherits Details

        Private ReadOnly txtEntry As New TextBox With {.Dock = DockStyle.Top, .ReadOnly = True}
        Private ReadOnly cboUser As New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList}
        Private ReadOnly txtMessage As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True}
        Private WithEvents btnSend As New Button With {.Dock = DockStyle.Bottom, .Text = "Send to the user with this plugin's id"}

        Public Sub New()
            Me.New(Nothing)
        End Sub

        Public Sub New(entry As String)
            Text = "Example"
            PluginName = ExampleList.NAME
            Key = "EXAMPLE" & Guid.NewGuid().ToString("N")
            txtEntry.Text = If(entry, String.Empty)
            Dim pnl As New Panel With {.Dock = DockStyle.Fill}
            pnl.Controls.AddRange(New Control() {txtMessage, cboUser, txtEntry, btnSend})
            Controls.Add(pnl)
        End Sub

        Public Overrides Sub Init(host As IPluginHost, list As List, defaultView As Boolean, filePath As String, userKey As String)
            MyBase.Init(host, list, defaultView, filePath, userKey)
            cboUser.Items.Clear()
            For Each u In OM.User.UserCollection.GetUsers().OrderBy(Function(x) x.Name)
                cboUser.Items.Add(u.Key)
            Next
            If cboUser.Items.Count > 0 Then cboUser.SelectedIndex = 0
        End Sub

        Private Sub btnSend_Click(sender As Object, e As EventArgs) Handles btnSend.Click
            If cboUser.SelectedItem Is Nothing OrElse txtMessage.Text.Trim() = "" Then Return
            ExampleModule.Send(CStr(cboUser.SelectedItem), txtMessage.Text.Trim())
            txtMessage.Clear()
        End Sub
    End Class
End Namespace
