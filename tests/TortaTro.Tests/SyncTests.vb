Imports System.Reflection
Imports System.Text.RegularExpressions
Imports TortaTro
Imports OM.User
Imports OM.Packet
Imports OM.Packet.protocol.client
Imports OM.Packet.protocol.iq

' Sync and forwarding: the offline file's log row, the log sync asked once the offline files are in, the read-state (activity) sync after sign-in, forwarding a message
' or a file to many users, the star deletion kept while signed out. What the client writes to its connection (a
' socket of the test) is what the server would get.
Public Class SyncTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder of databases, and Dispose drops it, so one test's log
    ''' rows and settings never reach another.
    ''' </summary>
    Private ReadOnly _dir As String = TempDatabases("tt-sync-")
    ''' <summary>
    ''' Stays Nothing until Connect runs; Dispose closes it only when set, so tests that never
    ''' connect, like the offline-file row test, need no socket.
    ''' </summary>
    Private _wire As Wire

    ' Signs "Me" (1) in with Ann (2) and Bob (3) in the roster, on databases of a temp folder.
    Public Sub New()
        ' Chat logging is switched on before the client and roster are set up, because every test
        ' reads its results back from the log database through Row.
        Modcommon.CHATLOG_SAVE = True
        ExClient.Init(New OM.Client.XMPPClient() With {.UserId = 1, .Displayname = "Me", .MyJid = New Jid("1@chat.local/pc"), .ReceivedPresense = True})
        Roster("chat.local/pc", "1|Me", "2|Ann", "3|Bob")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        System.Windows.Forms.Application.DoEvents() ' what a main window queued from this class' events runs while this client is signed in
        ' ToList copies the open transfers first, so closing one while looping does not change the
        ' sequence being walked; the forwarded-file test is one that opens such a transfer.
        For Each ft In OM.File.Util.FileForms.Values.OfType(Of OM.File.FileTransfer)().ToList()
            ft.CloseFile(False)
        Next
        ' The star-deletion test queues work under this task name, so it is removed here too and
        ' does not outlive the test.
        OM.Common.ToDoIntervalTask.RemoveTask("RECENTTAB")
        ExClient.Client.Close()
        If _wire IsNot Nothing Then _wire.Close()
        ' These are shared statics that a test may change, for example the server version set by
        ' the activity sync test, so they are put back before the next test.
        OM.Client.Constants.IS_FULL_SSL = True
        Modcommon.SERVER_VERSION = Nothing
        DropDatabases(_dir)
    End Sub

    ' Connects the client to a socket of the test that keeps what the client writes; marks it signed in.
    Private Sub Connect()
        _wire = New Wire(ExClient.Client)
        ' The private _authenticated flag is set by reflection so the client acts as signed in
        ' without a login exchange; Wire only supplies the socket.
        GetType(OM.Client.XMPPClient).GetField("_authenticated", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(ExClient.Client, True)
    End Sub

    ' What the client wrote so far, once the pattern is found there (count times; at most 5 s).
    Private Function Sent(pattern As String, Optional count As Integer = 1) As String
        ' Polls until the pattern occurs count times or 5 seconds pass, then returns whatever was
        ' sent either way, so a failing assertion shows the text that was seen instead of the wait
        ' throwing.
        Dim until As Date = Now.AddSeconds(5), s As String
        Do
            s = _wire.Sent(20)
        Loop Until Regex.Matches(s, pattern).Count >= count OrElse Now >= until
        Return s
    End Function

    Private Shared Function Row(userId As Long, messageId As String, Optional isFile As Boolean = False) As OM.OMDB.DTO.UserLog
        ' Reads from the log table named for the current time, so the row must have been saved
        ' into that same table during this test.
        Return Modcommon.OMLOGDB.GetLogMessage(Modcommon.OMLOGDB.CTableName(Now), userId, messageId, "", False, False, isFile, 1)
    End Function

    <Fact>
    Public Sub DownloadedOfflineFileIsKeptOnceAsAnUnreadReceivedFileOfTheSender()
        ' SaveLog is private and static, so it is called by reflection; the array follows its
        ' parameter order, with size 12L and message id "h1".
        Dim save = GetType(DownloadOfflineFileHelper).GetMethod("SaveLog", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim args() As Object = {Path.Combine(_dir, "plan.txt"), New Jid("2@chat.local/pc"), New Jid("1@chat.local/pc"), 12L, False, False, "h1", Now, "the plan", True}
        ' The same arguments are saved twice on purpose: the single-row assertion below means a
        ' repeated save of message "h1" must not add a second row.
        save.Invoke(Nothing, args)
        save.Invoke(Nothing, args)
        Dim log = Row(2, "h1", True)
        ' A received row from user 2, with the file name taken from the last part of the path and
        ' the size stored as the text "12".
        Assert.Equal({"R", "Ann", "plan.txt", "12", "the plan"}, {log.Type, log.FromName, log.FileName, log.FileSize, log.FileDescription})
        Assert.True(log.IsUnread)
        Assert.Single(Modcommon.OMLOGDB.GetLogofUser(Modcommon.OMLOGDB.CTableName(Now), 2))
    End Sub

    <Fact>
    Public Sub ActivitySyncAsksFromTheNewestMessageAndMarksTheReadsItGetsBack()
        Connect()
        Modcommon.SERVER_VERSION = New System.Version(2, 0, 0)
        ' Two unread rows for user 2, with m1 one minute older than m2; the request must start
        ' from the newer one, which appears as "m2|2", message id then user id.
        Actions.SaveLog(Now.AddMinutes(-1), 2, "S", "Ann", "Me", "m1", "Hi Ann", isunread:=True, isthreadsave:=False)
        Actions.SaveLog(Now, 2, "R", "Me", "Ann", "m2", "Hi Me", isunread:=True, isthreadsave:=False)
        ChatLogHelper.InitQueue()
        ChatLogHelper.ProcessQueue()
        ' Keeps only the opening tag of the outgoing message with rmtype "X", so the attribute
        ' check looks at that one element.
        Dim request As String = Regex.Match(Sent("rmtype=""X"""), "<message[^>]*rmtype=""X""[^>]*>").Value
        Assert.Contains("mid=""m2|2""", request)
        ' The reply copies the request's id, and its body holds one line per message separated by
        ' a line feed, each line made of a type, a message id, the user id, an empty field and a
        ' time.
        Dim answer As New Message With {.Id = Regex.Match(request, "id=""([^""]+)""").Groups(1).Value, .Body = "S,m1,2,,2026-01-01 10:00:00," & vbLf & "R,m2,2,,2026-01-01 10:01:00,"}
        answer.SetAttribute("mt", "5") : answer.SetAttribute("cmd", "74") : answer.SetAttribute("rmtype", "X")
        Actions.ProcessMessage(ExClient.Client, answer)
        Assert.False(Row(2, "m1").IsUnread)
        Assert.False(Row(2, "m2").IsUnread)
        ' The setting key has a trailing space and is read as it stands; after the sync it holds
        ' m2, the newest message synced.
        Assert.Equal("m2", Modcommon.OMDB.GetSettingsValue("LastSyncActivityMessageID ",, True))
    End Sub

    <Fact>
    Public Sub FinishedOfflineFileDownloadAsksTheServerForTheLogSync()
        Connect()
        ' The handler feeds the finished-download message back into ProcessMessage; the Finally
        ' removes it even when the call throws, so later tests never see it.
        Dim route As EventHandlers.FinishedDownloadFileEventHandler = Sub(m) Actions.ProcessMessage(ExClient.Client, m)
        AddHandler EventHandlers.FinishedDownloadFile, route
        Try
            DownloadOfflineFileHelper.ProcessDownloadOfflineFile(Path.Combine(_dir, "offlinefile.zip"))
        Finally
            RemoveHandler EventHandlers.FinishedDownloadFile, route
        End Try
        Assert.Matches("<message[^>]*mt=""15""", Sent("mt=""15"""))
    End Sub

    <Fact>
    Public Sub ForwardedMessageGoesToEveryUserOfEachServerOnceAndIsLoggedAsSent()
        Connect()
        ' Servers are keyed by name, and user 2 is listed under both; the assertion below requires
        ' user 2 to get the message only once.
        Dim servers As New Collection
        servers.Add(New Collection From {"2@chat.local", "3@chat.local"}, "chat.local")
        servers.Add(New Collection From {"2@chat.local"}, "other")
        Dim m As New Message With {.Type = MessageType.chat, .From = ExClient.Client.MyJid, .Body = "fwd"}
        OM.Common.ToDoFileTask.SendForwardMessage(New OM.Common.TaskFileInfo With {.CurrentUserKey = "1@chat.local", .ServerList = servers, .UserMessage = m})
        Dim wire As String = Sent("<body>fwd</body>", 2)
        Assert.Equal(1, Regex.Matches(wire, "to=""2@chat.local""").Count)
        Assert.Contains("to=""3@chat.local""", wire)
        ' The message was built with no Id, so the sent log row for user 3 can be found by m.Id
        ' only if forwarding assigned one.
        Assert.Equal("fwd", Row(3, m.Id).Message)
    End Sub

    <Fact>
    Public Sub ForwardedFileIsOfferedToEachUserUnderItsFileKey()
        Connect()
        ' The file layer is given the same client, so its file offers are written to this test's
        ' wire.
        OM.File.Settings.Client = ExClient.Client
        Dim file As String = Path.Combine(_dir, "a.txt")
        IO.File.WriteAllText(file, "abc")
        Dim servers As New Collection
        servers.Add(New Collection From {"2@chat.local", "3@chat.local"}, "chat.local")
        Dim m As New Message With {.Type = MessageType.chat, .From = ExClient.Client.MyJid, .Id = "f1",
            .Body = StringHelper.GetReplyJsonMessage("", "Ann", "", "a.txt", "1", "K1", "", "", False, "")}
        OM.Common.ToDoFileTask.Add("1@chat.local", servers, file, m)
        Dim wire As String = Sent("<iq[^>]*orghash=""K1""", 2)
        For Each u In {"2", "3"}
            ' The lookahead lets to= appear anywhere in the same opening tag, before or after
            ' orghash.
            Assert.Matches("<iq(?=[^>]*to=""" & u & "@chat.local"")[^>]*orghash=""K1""", wire)
        Next
        ' Besides the two offers, the test expects two chat messages whose bodies carry K1, one
        ' for each user.
        Assert.Equal(2, Regex.Matches(Sent("K1[^<]*</body>", 2), "<message[^>]*><body>[^<]*K1").Count)
    End Sub

    <Fact>
    Public Sub StarDeletionWhileSignedOutIsSentAtTheNextSignIn()
        OM.Common.ToDoIntervalTask.RemoveTask("RECENTTAB")
        StarredMessagesHelper.SendDeleteStarredMessage("s1", 2, "", New Date(2026, 1, 1, 9, 0, 0))
        ' While signed out, the deletion is kept as exactly one offline row of type "SR".
        Assert.Equal("SR", Modcommon.OMLOGDB.GetOfflineReadMessageIds().Single().Type)
        ' Acknowledgements kept while signed out; user 9 is no longer in the roster.
        For Each a In {"2|a1", "9|a2", "3|a3"}
            MessageAcknowledgement.SaveOfflineMessageIDs(a.Split("|"c)(0), a.Split("|"c)(1), "", isAcknowledge:=True)
        Next
        Connect()
        Actions.SendOfflineMsgFromDB(1)
        Assert.Matches("<message[^>]*rmtype=""SR""[^>]*mid=""s1""[^>]*uid=""2""", Sent("rmtype=""SR"""))
        ' Waiting for a3, the last acknowledgement kept, gives the others time to be written
        ' before the test checks that a2 is absent.
        Dim wire As String = Sent("a3")
        ' a1 must go to user 2's address; a2, kept for user 9, who is not in the roster, must not
        ' be sent at all.
        Assert.Matches("to=""2@chat.local[^>]*>.*a1", wire)
        Assert.DoesNotContain("a2", wire)
    End Sub

End Class
