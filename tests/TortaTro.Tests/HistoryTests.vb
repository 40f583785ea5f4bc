Imports System.Reflection
Imports System.Windows.Forms
Imports TortaTro
Imports OM.User
Imports OM.Packet
Imports OM.Packet.protocol.iq

' History: View Log, search, gallery filters, clear history, download history, log sync. The log page has no engine
' here, so the HTML that View Log builds (ViewLog.GetLogList / GetSearchLogList) is what the tests read.
Public Class HistoryTests
    Implements IDisposable

    ''' <summary>
    ''' The field initializer runs before the constructor body. Each test therefore gets its own
    ''' temp folder with a fresh OM.db3 and OMLog.db3 before the client is set up, and Dispose drops
    ''' them afterwards.
    ''' </summary>
    Private ReadOnly _dir As String = TempDatabases("tt-hist-")
    ''' <summary>
    ''' These are the forms a test opened. Dispose closes and disposes the ones not yet disposed, so
    ''' no window stays open after its test.
    ''' </summary>
    Private ReadOnly _forms As New List(Of Form)

    ' Signs "Me" (1) in, with Ann (2) and Bob (3) in the roster, on databases of a temp folder.
    Public Sub New()
        ' Modcommon is shared by every test class, so the flag is set again in each test's
        ' constructor rather than relied on from an earlier test.
        Modcommon.CHATLOG_SAVE = True
        ' The client is built but never connected. ExClient keeps it as the program's current
        ' client, and Roster hands it to Actions.ProcessRoster.
        ExClient.Init(New OM.Client.XMPPClient() With {.UserId = 1, .Displayname = "Me", .MyJid = New Jid("1@chat.local/pc")})
        Roster("chat.local/pc", "1|Me", "2|Ann", "3|Bob")
        ' ICHAT_DESIGN is cleared before SetChatView, the same reset that LogSyncTests.Dispose
        ' does, so the chat view is set up again for this test.
        Modcommon.ICHAT_DESIGN = Nothing
        Modcommon.SetChatView()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each f As Form In _forms
            ' In a single-line If, both statements after Then are conditional. A form that is
            ' already disposed (for example, one the code under test closed) is skipped entirely.
            If Not f.IsDisposed Then f.Close() : f.Dispose()
        Next
        ' The databases are dropped only after the forms are gone. DropDatabases leaves the folder
        ' behind if something still holds it.
        DropDatabases(_dir)
    End Sub

    ' A one-to-one message stored through the program's own save path.
    Private Shared Sub Save(time As Date, userId As Long, type As String, text As String, Optional isFile As Boolean = False, Optional fileName As String = "", Optional id As String = Nothing)
        ' The two name arguments swap with the direction. For "S", the user's name comes first and
        ' "Me" second; for "R", it is the other way round. For example, Save(t, 3, "S", ...)
        ' passes "Bob", "Me". Without an id, a new 32-hex-digit GUID makes each call a distinct
        ' message; the sync and download tests pass a fixed id to make a duplicate.
        Actions.SaveLog(time, userId, type, If(type = "S", UserCollection.GetUser(userId).Name, "Me"), If(type = "S", "Me", UserCollection.GetUser(userId).Name),
                        If(id, Guid.NewGuid().ToString("N")), text, isFile:=isFile, fileName:=fileName, isthreadsave:=False)
    End Sub

    ' Runs act (which opens a confirmation box) and answers the box with Yes; a box still open after 5 s is closed.
    Private Shared Sub AnswerYes(act As Action)
        ' The deadline is fixed once, before the timer starts. After it passes, every open form
        ' without a Yes button is closed, including forms the test itself opened.
        Dim until As Date = Now.AddSeconds(5)
        ' This is the Windows Forms timer. It ticks from the message loop, which the modal
        ' confirmation box keeps running while act is blocked.
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               ' OpenForms is copied with ToList, because clicking Yes or closing
                               ' a form changes the collection during the loop.
                               For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                   ' A button counts as Yes either by its DialogResult or by its
                                   ' text with the mnemonic "&" removed, so "&Yes" matches.
                                   Dim yes As Button = f.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.DialogResult = DialogResult.Yes OrElse b.Text.Replace("&", "") = "Yes")
                                   ' This single-line If...Else If clicks Yes when it is found.
                                   ' Otherwise, after the deadline, it closes the form so a stray
                                   ' box cannot hang the test.
                                   If yes IsNot Nothing Then yes.PerformClick() Else If Now > until Then f.Close()
                               Next
                           End Sub
        t.Start()
        Try
            act()
        Finally
            ' The timer is disposed in Finally, so it stops even if act throws and cannot click
            ' into later tests.
            t.Dispose()
        End Try
    End Sub

    Private Shared Sub Invoke(target As Object, method As String)
        ' The private handler is called by name with (Nothing, EventArgs.Empty), as a click would
        ' call it. If the handler is renamed, GetMethod returns Nothing and the call throws
        ' NullReferenceException.
        target.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, {Nothing, EventArgs.Empty})
    End Sub

    Private Shared Function Logs() As List(Of String)
        ' This collects Ann's (user 2) message texts from every month table, newest table first.
        ' Callers that need a fixed order sort the result.
        Return Modcommon.OMLOGDB.GetAllMonthTablesDescendingOrder().SelectMany(Function(t) Modcommon.OMLOGDB.GetLogofUser(t.MonthTableName, 2)).Select(Function(l) l.Message).ToList()
    End Function

    Private Function OpenViewLog() As frmViewLog
        Dim f As New frmViewLog()
        _forms.Add(f)
        f.Show()
        ' DoEvents lets whatever showing the form queued run before the test reads or drives the
        ' form.
        Application.DoEvents()
        Return f
    End Function

    <Fact>
    Public Sub ViewLogShowsEachDaysConversationsWithTheirUsers()
        ' These are today at 09:00, received from Ann, and yesterday at 15:00, sent to Bob.
        Save(Date.Today.AddHours(9), 2, "R", "morning from Ann")
        Save(Date.Today.AddDays(-1).AddHours(15), 3, "S", "yesterday to Bob")
        Dim v As New ViewLog(1, "Me", OpenViewLog())
        ' Except on the first of a month, today and yesterday map to the same month table.
        ' Distinct keeps AppendLogforDate from reading that table twice; on the first, two tables
        ' are read.
        For Each t As String In {Date.Today, Date.Today.AddDays(-1)}.Select(AddressOf Modcommon.OMLOGDB.CTableName).Distinct()
            v.AppendLogforDate(t, Date.Today.AddDays(-1), Date.Today)
        Next
        Dim html As String = v.GetLogList()
        Assert.Contains("Ann</div>", html)
        Assert.Contains("Bob</div>", html)
        Assert.Contains(">Today<", html)
        Assert.Contains(">Yesterday<", html)
        Assert.Contains("morning from Ann", html)
        Assert.Contains("yesterday to Bob", html)
        ' Today's message must come before yesterday's, so the newest day is listed first.
        Assert.True(html.IndexOf("morning from Ann") < html.IndexOf("yesterday to Bob"))
    End Sub

    <Fact>
    Public Sub SearchWithTheQuerySyntaxListsOnlyTheMatchingMessagesOfThatUser()
        Save(Date.Today.AddHours(9), 2, "R", "the report is ready")
        Save(Date.Today.AddHours(10), 3, "R", "report from Bob")
        Save(Date.Today.AddHours(11), 2, "R", "lunch?")
        Dim f As frmViewLog = OpenViewLog()
        ' In the query syntax, bare words are the text, @name picks the user and days:N is the
        ' span. LogDays keeps "7", and the @Ann part sets UserKey, which is read below.
        f.AssignSearchKeyword("report @Ann days:7")
        Assert.Equal("7", f.LogDays)
        ' The range runs from six days ago to today inclusive, which is the seven days the query
        ' asked for.
        Dim html As String = f.ShowLogforDays(Date.Today.AddDays(-6), Date.Today, Modcommon.UserID(f.UserKey), isAppendMessage:=True).GetSearchLogList()
        Assert.Contains("the report is ready", html)
        Assert.DoesNotContain("report from Bob", html)
        Assert.DoesNotContain("lunch?", html)
        f.AssignSearchKeyword("nothing like this")
        ' This call passes no user. A query that matches nothing must give an empty string, not an
        ' empty page shell.
        Assert.Equal("", f.ShowLogforDays(Date.Today.AddDays(-6), Date.Today, isAppendMessage:=True).GetSearchLogList())
    End Sub

    <Fact>
    Public Sub ASearchOverACustomRangeReadsEachMonthTableOfTheRangeOnly()
        Dim first As New Date(Date.Today.Year, Date.Today.Month, 1)
        ' Four messages are saved, one in each of four months: three, two and one month back (each
        ' on the 3rd), and today. Only the first falls before the range start,
        ' first.AddMonths(-2).
        Save(first.AddMonths(-3).AddDays(2), 2, "R", "report too old")
        Save(first.AddMonths(-2).AddDays(2), 2, "R", "report one")
        Save(first.AddMonths(-1).AddDays(2), 2, "R", "report two")
        Save(Date.Today, 2, "R", "report three")
        Dim fmt As Globalization.DateTimeFormatInfo = Globalization.CultureInfo.CurrentCulture.DateTimeFormat
        ' The range is written as "(from-to)" using the culture's short date pattern. The
        ' separator between the two dates is "/" when the culture separates date parts with "-",
        ' and "-" otherwise, so it never clashes with the separator inside a date.
        Dim range As String = "(" & first.AddMonths(-2).ToString(fmt.ShortDatePattern) & If(fmt.DateSeparator = "-", "/", "-") & Date.Today.ToString(fmt.ShortDatePattern) & ")"
        Dim f As frmViewLog = OpenViewLog()
        f.AssignSearchKeyword("report days:" & range)
        Dim fromDate, toDate As Date
        ' GetCustomDateRange turns the range text kept in LogDays back into fromDate and toDate,
        ' which it fills by reference.
        StringHelper.GetCustomDateRange(f.LogDays, fromDate, toDate)
        Dim html As String = f.ShowLogforDays(fromDate, toDate, isAppendMessage:=True).GetSearchLogList()
        ' All three messages dated inside the range must appear, so each month table from the
        ' range start to today was read.
        Assert.Equal(3, {"report one", "report two", "report three"}.Count(Function(m) html.Contains(m)))
        Assert.DoesNotContain("report too old", html)
    End Sub

    <Fact>
    Public Sub AdvancedSearchPanelPutsItsChoicesIntoTheSearchBoxAsAQuery()
        Dim f As frmViewLog = OpenViewLog()
        Dim ads As New Advanced_Search(f)
        _forms.Add(ads)
        ads.Show()
        ads.txtUsers.TBox.Text = "Ann"
        ads.txtkeyword.TBox.Text = "lunch"
        ads.AssignSearchAndClose()
        ' Only a user and a keyword were filled in, yet the query ends with days:1, and LogDays
        ' takes the same "1".
        Assert.Equal("lunch @Ann days:1", f.txtFilterSearch.TBox.Text)
        Assert.Equal("1", f.LogDays)
    End Sub

    <Fact>
    Public Sub TheSearchParserTakesNamesInParenthesesDirectionsDaysAndKinds()
        ' Parentheses let a name contain a space. From: sets Type "R" and to: sets "S". The words
        ' left over, "budget" and "plan", are joined with one space into Message.
        Dim a As AdvancedSearchAttributes = StringHelper.GetAdvancedSearchAttributes("budget From:(Ann Lee) days:30 is:Starred plan", False)
        Assert.Equal("Ann Lee", a.DisplayName)
        Assert.Equal("R", a.Type)
        Assert.Equal("30", a.Days)
        Assert.True(a.IsStarredMsg)
        Assert.False(a.IsFile)
        Assert.Equal("budget plan", a.Message)
        Assert.Equal("S", StringHelper.GetAdvancedSearchAttributes("to:Bob", False).Type)
        ' @Bob still resolves to user 3's key when it is followed by another token such as
        ' is:File.
        Assert.Equal(UserCollection.GetUser(3).Key, StringHelper.GetAdvancedSearchAttributes("@Bob is:File", False).UserKey)
    End Sub

    <Fact>
    Public Sub GalleryFiltersKeepFilesLinksOrBoth()
        ' The three messages are a file, a text with a link and plain text. Each filter below is
        ' checked against this mix.
        Save(Date.Today.AddHours(9), 2, "R", "plan.pdf", isFile:=True, fileName:="plan.pdf")
        Save(Date.Today.AddHours(10), 2, "R", "see https://example.org/x")
        Save(Date.Today.AddHours(11), 2, "R", "plain words")
        Dim f As frmViewLog = OpenViewLog()
        ' Each menu handler is invoked as a click and changes the filter used by the next
        ' ShowLogforDays, so the list is rebuilt after each one.
        Invoke(f, "mnuFiles_Click")
        Dim html As String = f.ShowLogforDays(Date.Today, Date.Today, isAppendMessage:=True).GetLogList()
        Assert.Contains("plan.pdf", html)
        Assert.DoesNotContain("example.org", html)
        Assert.DoesNotContain("plain words", html)
        Invoke(f, "mnuLinks_Click")
        html = f.ShowLogforDays(Date.Today, Date.Today, isAppendMessage:=True).GetLogList()
        Assert.Contains("example.org", html)
        Assert.DoesNotContain("plan.pdf", html)
        Invoke(f, "mnuAll_Click")
        html = f.ShowLogforDays(Date.Today, Date.Today, isAppendMessage:=True).GetLogList()
        ' "All" keeps both files and links, but plain text still stays out.
        Assert.True(html.Contains("example.org") AndAlso html.Contains("plan.pdf") AndAlso Not html.Contains("plain words"))
    End Sub

    ' A month of central log whose rows leave columns blank: the words of a search and the file filters keep only the rows they fit.
    <Fact>
    Public Sub SearchAndFileFilterOnTheCentralLogKeepTheRowsTheyFit()
        Dim f As frmViewLog = OpenViewLog()
        Dim file As String = Path.Combine(_dir, "central.csv"), t As String = StringHelper.UTCFormatDate(Date.Today.AddHours(9))
        ' The CSV has a header and three rows, joined with vbLf. c1 and c2 leave IsFile and
        ' FileName blank; c3 has an empty Message, IsFile 1 and the file name mango.pdf.
        IO.File.WriteAllText(file, "MessageID,CreatedTime,UserID,Type,Message,IsFile,FileName" & vbLf & "c1," & t & ",2,R,mango time,," & vbLf & "c2," & t & ",2,R,pear,," & vbLf & "c3," & t & ",2,R,,1,mango.pdf")
        Dim logs = ViewCentralLog.ConvertFileToList(file, "Bob", False, Date.Today, Date.Today)
        ' ApplyFilterInServerLog is private, so it is called by reflection with the rows, today's
        ' range, user 3 and "Bob". Because it sits in a lambda, each call applies the form's
        ' search state as it stands at that moment.
        Dim filter = Function() CType(GetType(frmViewLog).GetMethod("ApplyFilterInServerLog", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {logs, Date.Today, Date.Today, 3, "Bob"}), List(Of OM.OMDB.DTO.UserViewLog)).Select(Function(l) l.MessageID)
        f.AssignSearchKeyword("mango @Bob")
        ' "mango" matches c1 through its text and c3 through its file name, so c2 ("pear") is
        ' dropped.
        Assert.Equal({"c1", "c3"}, filter())
        f.AssignSearchKeyword("")
        ' With the search words cleared and file-only set, only the row with IsFile 1 is kept.
        f.IsFileSearch = True : f.IsFileOnly = True
        Assert.Equal({"c3"}, filter())
    End Sub

    <Fact>
    Public Sub ClearingHistoryOlderThanAMonthKeepsTheLastMonth()
        Save(Date.Today.AddMonths(-2), 2, "R", "two months ago")
        ' AddMonths(-1).AddDays(1) sits one day inside the month that must be kept, and
        ' AddMonths(-2) sits outside it.
        Save(Date.Today.AddMonths(-1).AddDays(1), 2, "R", "within the month")
        Save(Date.Today, 2, "R", "today")
        For Each d As Date In {Date.Today.AddMonths(-2), Date.Now}
            ' One group chat user is dated two months back and one is dated now. DisplayName uses
            ' the sortable "s" format only to make the two distinct.
            Modcommon.OMLOGDB.AddGroupChatUser(New OM.OMDB.DTO.GroupChatUser With {.GroupChatKey = "g@conference.chat.local", .DisplayName = d.ToString("s"), .CreatedDate = d})
        Next
        Dim f As New frmClearHistory()
        _forms.Add(f)
        f.Show()
        ' The month option must be chosen before OkClearHistory runs, since that is the span it
        ' clears.
        f.rdbClearMonth.Checked = True
        ' OkClearHistory is private and asks for confirmation, so it runs inside AnswerYes, which
        ' clicks Yes.
        AnswerYes(Sub() f.GetType().GetMethod("OkClearHistory", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, Nothing))
        ' The messages are sorted ordinally by text ("today" before "within the month"), so the
        ' order they were stored in does not matter.
        Assert.Equal({"today", "within the month"}, Logs().OrderBy(Function(m) m).ToArray())
        ' The group chat's users from the last month stay with its messages.
        Assert.Equal(Date.Now.Date, Modcommon.OMLOGDB.GetGroupChatUsers("g@conference.chat.local").Single().CreatedDate.Value.Date)
    End Sub

    <Fact>
    Public Sub MessagesSyncedAtSignInAreStoredUnreadOnceTheAnnouncedCountArrived()
        ' The queue is reset so that a count announced in an earlier test does not carry over.
        ChatLogHelper.InitQueue()
        Dim count As New OM.Packet.protocol.client.Message With {.Id = "c1"}
        ' With mt 15, this packet only announces a count: lcnt 2 tells the sync to expect two
        ' messages.
        count.SetAttribute("mt", "15") : count.SetAttribute("lcnt", "2")
        ChatLogHelper.ProcessSyncMessage(count)
        For Each t As String In {"first while away", "second while away"}
            Dim m As New OM.Packet.protocol.client.Message With {.Type = OM.Packet.protocol.client.MessageType.chat, .From = New Jid("2@chat.local/pc"), .To = New Jid("1@chat.local/pc"), .Body = t, .Id = Guid.NewGuid().ToString("N")}
            m.SetAttribute("mt", "15") : m.SetAttribute("unread", "1")
            ' dt is five minutes back, so the read below uses the month table of that time. Just
            ' after midnight on the first of a month, that table differs from the one for now.
            m.SetAttribute("dt", StringHelper.UTCFormatDate(Date.Now.AddMinutes(-5)))
            ChatLogHelper.ProcessSyncMessage(m)
        Next
        ' The queue is empty again once both announced messages have arrived, so both were handled
        ' rather than left waiting.
        Assert.Equal(0, ChatLogHelper.QueueCount())
        Dim stored = Modcommon.OMLOGDB.GetLogofUser(Modcommon.OMLOGDB.CTableName(Date.Now.AddMinutes(-5)), 2)
        Assert.Equal({"first while away", "second while away"}, stored.Select(Function(l) l.Message).ToArray())
        Assert.True(stored.All(Function(l) l.IsUnread AndAlso l.Type = "R"))
    End Sub

    <Fact>
    Public Sub AMessageSavedAsItCameIsNotSavedAgainWhenTheSyncBringsIt()
        Dim sent As Date = Date.Now.AddMinutes(-5)
        ' The message is saved as if it had arrived live, with id L1, five minutes ago.
        Save(sent, 2, "R", "live and synced", id:="L1")
        ChatLogHelper.InitQueue()
        Dim count As New OM.Packet.protocol.client.Message With {.Id = "c2"}
        count.SetAttribute("mt", "15") : count.SetAttribute("lcnt", "1")
        ChatLogHelper.ProcessSyncMessage(count)
        ' The synced copy has the same id and body as the saved row and carries no unread
        ' attribute.
        Dim m As New OM.Packet.protocol.client.Message With {.Type = OM.Packet.protocol.client.MessageType.chat, .From = New Jid("2@chat.local/pc"), .To = New Jid("1@chat.local/pc"), .Body = "live and synced", .Id = "L1"}
        m.SetAttribute("mt", "15") : m.SetAttribute("dt", StringHelper.UTCFormatDate(sent))
        ChatLogHelper.ProcessSyncMessage(m)
        Assert.Equal(0, ChatLogHelper.QueueCount())
        ' A single row proves the synced copy was recognised by its id and not stored again.
        Assert.Equal({"live and synced"}, Logs().ToArray())
    End Sub

    <Fact>
    Public Sub DownloadedHistoryIsImportedOnceAndTheWindowSaysSo()
        ' k1 is stored locally with the same id as the first CSV row, so the import must skip it.
        Save(Date.Today.AddHours(8), 2, "R", "already here", id:="k1")
        Dim zipPath As String = Path.Combine(_dir, "logs.zip")
        Using zip As New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(File.Create(zipPath))
            zip.PutNextEntry(New ICSharpCode.SharpZipLib.Zip.ZipEntry("2.csv"))
            ' k2 is dated 40 days back, and its quoted field contains a comma, doubled quotes and
            ' a line feed. Read back, it is: from the server, "quoted", then a new line, then: on
            ' two lines.
            Dim csv As Byte() = Text.Encoding.UTF8.GetBytes("MessageID,CreatedTime,UserID,Type,FromName,Message,IsUnread" & vbCrLf &
                "k1," & StringHelper.UTCFormatDate(Date.Today.AddHours(8)) & ",2,R,Ann,already here,0" & vbCrLf &
                "k2," & StringHelper.UTCFormatDate(Date.Today.AddDays(-40)) & ",2,R,Ann,""from the server, """"quoted""""" & vbLf & "on two lines"",0" & vbCrLf)
            zip.Write(csv, 0, csv.Length)
        End Using
        DownloadLogsHelper.ShowDownloadLogsForm()
        ' Single fails unless exactly one download window is open.
        Dim f As DownloadLogs = Application.OpenForms.OfType(Of DownloadLogs)().Single()
        _forms.Add(f)
        DownloadLogsHelper.ProcessDownloadLogs(zipPath)
        ' The same file is processed twice. The assertion below shows each message stored once, so
        ' repeated imports do not add rows.
        DownloadLogsHelper.ProcessDownloadLogs(zipPath)
        Application.DoEvents()
        ' The messages are sorted ordinally, so "already here" comes first.
        Assert.Equal({"already here", "from the server, ""quoted""" & vbLf & "on two lines"}, Logs().OrderBy(Function(m) m).ToArray())
        Assert.Equal("Successfully Downloaded Logs!", f.lblProgressTitle.Text)
    End Sub

    <Fact>
    Public Sub CentralLogMonthFromTheServerIsKeptAndReadBackForTheDay()
        ' The month key uses yyyyMM in the invariant culture so the file name does not depend on
        ' the machine's calendar or digits.
        Dim month As String = Date.Today.ToString("yyyyMM", Globalization.CultureInfo.InvariantCulture)
        Dim f As frmViewLog = OpenViewLog()
        ' The central log tab flag is set directly, so the request below (for user 3, today) is
        ' made as a central log request.
        f._isCentralLogTabSelected = True
        f.ShowLogforDays(Date.Today, Date.Today, 3)
        Dim answer As New OM.Packet.protocol.client.Message With {.Body = "MessageID,CreatedTime,UserID,Type,FromName,Message" & vbLf &
            "c1," & StringHelper.UTCFormatDate(Date.Today.AddHours(9)) & ",2,R,Ann,hi Bob" & vbLf & "c0," & StringHelper.UTCFormatDate(Date.Today.AddDays(-1)) & ",2,S,,earlier"}
        ' mt 15 with clog 1 marks the packet as a central log answer; uid and month say whose log
        ' it is and which month.
        For Each a As String In {"mt|15", "clog|1", "uid|3", "month|" & month}
            answer.SetAttribute(a.Split("|"c)(0), a.Split("|"c)(1))
        Next
        ChatLogHelper.ProcessSyncMessage(answer)
        ' The answer is written under CentralRootPath, in the user's folder, as month.csv. Reading
        ' it back for today only must drop c0.
        Dim logs = ViewCentralLog.ConvertFileToList(Path.Combine(ViewCentralLog.CentralRootPath, "3", month & ".csv"), "Bob", False, Date.Today, Date.Today)
        Assert.Equal("hi Bob", logs.Single().Message)
        ' ToName is asserted to be the name passed to ConvertFileToList.
        Assert.Equal("Bob", logs.Single().ToName)
        Assert.Equal(Date.Today.AddHours(9), logs.Single().CreatedDate)
    End Sub

End Class
