' Stand-in for the maker's help desk plugin (OM.Desk, not to be had here): only what the program calls by class name.
' DeskModule receives the messages stamped with this plugin's id (a ticket each: subject and body), Main lists them
' under the OutputDesk icon (shown when the server offers "Output Desk"), TicketDetail shows one. In memory only.
Imports OM.Packet.protocol.client

Namespace Global.OM.Desk
    Public Class DeskModule
        Inherits StandInModule

        Friend Shared Host As IPluginHost
        Friend Shared ReadOnly Tickets As New List(Of String)
        Friend Shared Event TicketsChanged()

        ' The stand-in keeps its tickets in memory: no paths, database or deferred work; desk keys never name a group
        ' chat tab, and the desk has no information entries.
        Public Overrides Sub Init(host As IPluginHost, pluginID As String, arg1 As String, arg2 As String)
            DeskModule.Host = host
        End Sub

        Public Overrides Sub Close()
            SyncLock Tickets
                Tickets.Clear()
            End SyncLock
        End Sub

        Public Sub OnReceived(msg As OM.Packet.protocol.Element)
            Dim m = TryCast(msg, Message)
            If m Is Nothing OrElse String.IsNullOrEmpty(m.Body) Then Return
            SyncLock Tickets
                Tickets.Add(String.Format("#{0} {1}: {2}", Tickets.Count + 1, If(m.Subject, ""), m.Body))
            End SyncLock
            RaiseEvent TicketsChanged()
            If Host IsNot Nothing Then Host.SetAlertIcon("OutputDesk")
        End Sub
    End Class

    Public Class Main
        Inherits List

        Private WithEvents lstTickets As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}

        Public Sub New()
            PluginName = "OutputDesk"
            ToolTipText = "Output Desk"
            Text = "Output Desk"
            Icon = Badge(Color.SlateGray, "D")
            SelectedIcon = Badge(Color.DarkOrange, "D")
            Controls.Add(lstTickets)
            AddHandler DeskModule.TicketsChanged, AddressOf Fill
            Fill()
        End Sub

        Private Sub Fill()
            ShowItems(lstTickets, DeskModule.Tickets, Function() DeskModule.Tickets.ToArray())
        End Sub

        Private Sub lstTickets_DoubleClick(sender As Object, e As EventArgs) Handles lstTickets.DoubleClick
            If lstTickets.SelectedItem IsNot Nothing Then _host.ShowDetailForm(New TicketDetail(CStr(lstTickets.SelectedItem)))
        End Sub

        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            RemoveHandler DeskModule.TicketsChanged, AddressOf Fill
            MyBase.OnFormClosed(e)
        End Sub
    End Class

    Public Class TicketDetail
        Inherits Details

        Public Sub New()
            Me.New(String.Empty)
        End Sub

        Public Sub New(ticket As String)
            Text = "Ticket"
            Key = "DESK" & Guid.NewGuid().ToString("N")
            Controls.Add(New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .Text = ticket})
        End Sub
    End Class
End Namespace
