Imports System.Collections.Concurrent
Imports System.Diagnostics
Imports OM.Client
Imports OM.Common
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports OM.User
Imports System.Reflection
Imports TortaTro

' History from the chat server stand-in (started here): the log sync at sign-in (Actions.RequestCentralLogOnly and
' ChatLogHelper), earlier messages of a chat ("show more"), the central log and the history download. What a client gets
' is handed to the program's router (Actions.ProcessMessage/ProcessIQ) on the test's thread, as frmMain does on its own.
Public Class LogSyncTests
    Implements IDisposable

    Private ReadOnly _dir As String = TempDatabases("tt-ls-")
    ''' <summary>
    ''' Only StartServer sets this; Dispose kills the process if it is still running.
    ''' </summary>
    Private _server As Process
    ''' <summary>
    ''' This holds every client that SignIn made, and Dispose closes each one. AliceWritesToBob
    ''' removes its own client after closing it.
    ''' </summary>
    Private ReadOnly _clients As New List(Of XMPPClient)

    Public Sub New()
        Modcommon.CHATLOG_SAVE = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' This disposes the open chat, view log and download windows plus the forms kept in
        ' Util.ChatForms. Distinct disposes a form in both lists once, and ToList copies OpenForms
        ' because disposing changes it.
        For Each f In System.Windows.Forms.Application.OpenForms.OfType(Of System.Windows.Forms.Form)().Where(Function(x) TypeOf x Is ChatMaster OrElse TypeOf x Is frmViewLog OrElse TypeOf x Is DownloadLogs).Concat(Util.ChatForms.Values.OfType(Of System.Windows.Forms.Form)()).Distinct().ToList()
            f.Dispose()
        Next
        Util.ChatForms.Clear()
        ' These are shared settings that the tests change, so they are put back for the next test.
        Modcommon.SAVE_LOG_ON_SERVER = False
        Modcommon.ICHAT_DESIGN = Nothing : Modcommon.SetChatView()
        For Each c In _clients
            c.Close()
        Next
        If _server IsNot Nothing AndAlso Not _server.HasExited Then _server.Kill()
        ' The interval tasks named here are removed so that none keeps running into the next test.
        OM.Common.ToDoIntervalTask.RemoveTask("CHATLOGPROCESSQUEUE")
        OM.Common.ToDoIntervalTask.RemoveTask("RECENTTAB")
        ExClient.Init(Nothing)
        Modcommon.SERVER_VERSION = Nothing
        ' The databases are dropped last, after the clients are closed and the server is stopped.
        DropDatabases(_dir)
    End Sub

    Private Function StartServer() As Integer
        Dim port = LoopbackPort()
        _server = StandInServer(Path.Combine(_dir, "users.txt"), port)
        Return port
    End Function

    ' Signs user in as the program's client (roster of the other users, file settings) and returns what it gets.
    Private Function SignInAsMe(port As Integer, user As String) As BlockingCollection(Of OM.Packet.protocol.Element)
        ' Messages and IQs share one inbox in arrival order. Pump later hands them to the router
        ' on the test's thread.
        Dim inbox As New BlockingCollection(Of OM.Packet.protocol.Element)
        Dim c = SignIn(port, user, Sub(x, m) inbox.Add(m))
        AddHandler c.OnIq, Sub(x, iq) inbox.Add(iq)
        c.ReceivedPresense = True
        ExClient.Init(c)
        ' The current client and server version set here are cleared again in Dispose.
        Modcommon.SERVER_VERSION = New System.Version(2, 0, 0)
        Dim fileSettings As New OM.File.Settings(c, "127.0.0.1", 0, _dir, _dir, Path.Combine(_dir, "OMLog.db3"), _dir, New System.Version(2, 0))
        ' The roster domain "office/om" makes the jids "1@office/om" and "2@office/om".
        Roster("office/om", "1|Alice Adams", "2|Bob Brown")
        Return inbox
    End Function

    ' Hands what came to the router until done holds (at most 5 s).
    Private Shared Sub Pump(inbox As BlockingCollection(Of OM.Packet.protocol.Element), done As Func(Of Boolean))
        Dim until = Date.Now.AddSeconds(5), el As OM.Packet.protocol.Element = Nothing
        While Not done() AndAlso Date.Now < until
            ' TryTake waits at most 50 ms, so done and the deadline are checked again often.
            If inbox.TryTake(el, 50) Then
                ' IQs go to ProcessIQ; anything else is cast to Message and goes to
                ' ProcessMessage.
                If TypeOf el Is IQ Then Actions.ProcessIQ(ExClient.Client, CType(el, IQ)) Else Actions.ProcessMessage(ExClient.Client, CType(el, Message))
            End If
            ' DoEvents lets forms and Windows Forms timers run on this thread between packets.
            System.Windows.Forms.Application.DoEvents()
        End While
    End Sub

    ' alice (1) writes to bob (2), who is signed out: the server says it keeps each message.
    Private Sub AliceWritesToBob(port As Integer, ParamArray bodies As String())
        Dim kept As New BlockingCollection(Of Message)
        ' Only the server's answers whose text contains "serverdelivered" are collected, and there
        ' is one per message kept.
        Dim alice = SignIn(port, "alice", Sub(c, m) If m.ToString().Contains("serverdelivered") Then kept.Add(m))
        For Each body In bodies
            alice.Send(New Message With {.Type = MessageType.chat, .To = New Jid("2@office"), .Id = Func.GetUniqueAlphaNumericID(), .Body = body})
            ' Each body waits for its confirmation before the next is sent, so the server keeps
            ' them in the order given.
            Assert.True(kept.TryTake(Nothing, 5000), "the server did not keep the message within 5 s")
        Next
        alice.Close() : _clients.Remove(alice)
    End Sub

    Private Function SignIn(port As Integer, user As String, onMessage As Action(Of XMPPClient, Message)) As XMPPClient
        ' The password is the user name followed by "1", so "alice" signs in with "alice1".
        Dim c As New XMPPClient With {.Username = user, .Password = user & "1"}
        AddHandler c.OnMessage, Sub(s, m) onMessage(c, m)
        _clients.Add(c)
        ' SignInTo blocks for up to 10 s and fails the test if the client is not authenticated by
        ' then.
        SignInTo(c, port)
        Return c
    End Function

    <Fact>
    Public Sub MessagesSentWhileSignedOutComeThroughTheSignInSyncAndAreReadInTheirOpenedChatAndTheSenderGetsTheReceipts()
        Dim port = StartServer()
        AliceWritesToBob(port, "first while away", "second while away")
        Dim receipts As New BlockingCollection(Of String)
        ' Alice signs in again, this time to collect the delivery receipts' ids that Bob sends
        ' back.
        SignIn(port, "alice", Sub(c, m) If m.XEvent IsNot Nothing AndAlso m.XEvent.Delivered Then receipts.Add(m.XEvent.Id))
        Dim inbox = SignInAsMe(port, "bob")
        Modcommon.DEFAULTVIEW = False : Modcommon.ICHAT_DESIGN = Nothing : Modcommon.SetChatView()
        Modcommon.ICHAT_TABS = New BrowserChatTabs() : BrowserChatCollection.Init()
        ' This starts the sign-in log sync. Pump then routes what arrives until Alice has a
        ' receipt.
        Actions.RequestCentralLogOnly()
        Pump(inbox, Function() receipts.Count > 0)
        Dim logs = Modcommon.OMLOGDB.GetLogofUser(Modcommon.OMLOGDB.CTableName(Now), 1)
        ' Both messages are stored as received ("R") and read (IsUnread False), because their chat
        ' was opened.
        Assert.Equal({"R first while away False", "R second while away False"}, logs.OrderBy(Function(x) x.Message).Select(Function(x) String.Join(" ", x.Type, x.Message, x.IsUnread)))
        Assert.True(ICHAT_TABS.IsChatFormExsits("1@office"))
        ' A single receipt carries every stored message id, comma-separated; the comparison
        ' ignores order.
        Assert.Equal(logs.Select(Function(l) l.MessageID).OrderBy(Function(x) x), receipts.Single().Split(","c).OrderBy(Function(x) x))
    End Sub

    ' The chat's tabs with what is put above the page's messages recorded.
    Private Class PageTabs
        Inherits BrowserChatTabs
        Implements IChatTabs
        Public ReadOnly Inserted As New List(Of String)
        ''' <summary>
        ''' Shadows together with Implements maps IChatTabs.InsertHtml to this method, so calls made
        ''' through the interface are recorded instead of reaching the base class.
        ''' </summary>
        Public Shadows Sub InsertHtml(cMaster As ChatMaster, key As String, html As String) Implements IChatTabs.InsertHtml
            Inserted.Add(html)
        End Sub
    End Class

    <Fact>
    Public Sub ShowMoreInAChatWithNoLocalHistoryBringsTheEarlierPageFromTheServer()
        Dim port = StartServer()
        AliceWritesToBob(port, "older one", "older two")
        Dim inbox = SignInAsMe(port, "bob")
        Modcommon.DEFAULTVIEW = False : Modcommon.ICHAT_DESIGN = Nothing : Modcommon.SetChatView()
        Dim tabs As New PageTabs()
        Modcommon.ICHAT_TABS = tabs
        BrowserChatCollection.Init()
        ChatLogHelper.InitQueue()
        Dim chat As ChatMaster = Actions.OpenChatWindow(UserCollection.GetUser(1), True, False)
        Modcommon.SAVE_LOG_ON_SERVER = True ' only now: the window opened above asks the server on its own when it is on
        ' The tab's extended arguments for Alice's chat supply the key and history type that
        ' ShowMorelog needs. HistoryFirstMessageID is checked on the same object afterwards.
        Dim xArg = ICHAT_TABS.GetExtendsArg(chat, "1@office")
        chat.ChatScript.ShowMorelog(xArg.Key, "0", "", CInt(xArg.ChatHistoryType).ToString(), "false")
        Pump(inbox, Function() tabs.Inserted.Any(Function(h) h.Contains("older two")))
        Dim page As String = tabs.Inserted.Single(Function(h) h.Contains("older two"))
        ' On the page, the older message comes first.
        Assert.True(page.IndexOf("older one") >= 0 AndAlso page.IndexOf("older one") < page.IndexOf("older two"))
        Dim logs = Modcommon.OMLOGDB.GetLogofUser(Modcommon.OMLOGDB.CTableName(Now), 1)
        Assert.Equal({"older one", "older two"}, logs.Select(Function(l) l.Message).OrderBy(Function(m) m))
        ' After the page is shown, HistoryFirstMessageID holds the id of the earliest stored
        ' message, which is where the next "show more" starts.
        Assert.Equal(logs.OrderBy(Function(l) l.CreatedTime).First().MessageID, xArg.HistoryFirstMessageID)
    End Sub

    <Fact>
    Public Sub CentralLogOfAnotherUserComesFromTheServerToAnAdministrator()
        Dim port = StartServer()
        AliceWritesToBob(port, "hi Bob", "are you there?")
        Dim inbox = SignInAsMe(port, "alice")
        Modcommon.TEMP_PATH = _dir
        Dim f As New frmViewLog()
        f.Show()
        ' Building the request for user 2 over today's range is what sends it; the test then only
        ' waits for the file.
        Dim request As New ViewCentralLog(f, Date.Today, Date.Today, 2, False, "", False, False, 0, "", False)
        Dim file = Path.Combine(ViewCentralLog.CentralRootPath, "2", Date.Today.ToString("yyyyMM", Globalization.CultureInfo.InvariantCulture) & ".csv")
        Pump(inbox, Function() IO.File.Exists(file))
        Dim logs = ViewCentralLog.ConvertFileToList(file, "Bob Brown", False, Date.Today, Date.Today)
        ' Both rows are expected in the order Alice wrote them, from Alice Adams to Bob Brown.
        Assert.Equal({"R hi Bob Alice Adams>Bob Brown", "R are you there? Alice Adams>Bob Brown"}, logs.Select(Function(l) String.Format("{0} {1} {2}>{3}", l.Type, l.Message, l.FromName, l.ToName)))
    End Sub

    <Fact>
    Public Sub DownloadHistoryBringsTheServersLogsIntoTheLogDatabase()
        Dim port = StartServer()
        AliceWritesToBob(port, "kept on the server")
        Dim inbox = SignInAsMe(port, "alice")
        DownloadLogsHelper.ShowDownloadLogsForm()
        Dim f As DownloadLogs = System.Windows.Forms.Application.OpenForms.OfType(Of DownloadLogs)().Single()
        ' The private click handler is invoked as a click and starts the download.
        f.GetType().GetMethod("lblProcess_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {Nothing, EventArgs.Empty})
        Pump(inbox, Function() f.lblProgressTitle.Text = "Successfully Downloaded Logs!")
        Dim log = Modcommon.OMLOGDB.GetLogofUser(Modcommon.OMLOGDB.CTableName(Now), 2).Single()
        ' Alice is the program's user here, so her message comes back as sent ("S") in Bob's log.
        Assert.Equal({"S", "kept on the server", "Alice Adams", "Bob Brown"}, {log.Type, log.Message, log.FromName, log.ToName})
    End Sub
End Class
