Imports OM.OMDB
Imports OM.OMDB.DTO

' The local databases' rules, on database files made in a temp folder, through the repositories as the program calls them.
Public Class DatabaseTests
    Implements IDisposable

    ''' <summary>
    ''' A separate folder for each test; Dispose deletes it with everything in it.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "tt-db-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _log As OMLogRepository

    Public Sub New()
        _log = New OMLogRepository(Path.Combine(_dir, "OMLog.db3"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _log.Dispose()
        Directory.Delete(_dir, True)
    End Sub

    ''' <summary>
    ''' The defaults give an unread message of type R for user 7, so each test sets only the fields
    ''' it checks.
    ''' </summary>
    Private Shared Function Msg(id As String, time As String, Optional userID As Long = 7, Optional type As String = "R", Optional text As String = "hi") As UserLog
        Return New UserLog With {.MessageID = id, .CreatedTime = time, .UserID = userID, .Type = type, .Message = text, .FromName = "Ann", .IsUnread = True}
    End Function

    <Fact>
    Public Sub EachMessageGoesToTheTableOfItsMonth()
        ' A message goes to the M-year-month table of its created time, so the last minute of one
        ' month and the first minute of the month after next land in two tables, listed newest
        ' first.
        _log.InsertUserLogTable(New List(Of UserLog) From {Msg("a", "2026-01-31 23:59:00"), Msg("b", "2026-03-01 00:00:00")})
        Assert.Equal("M202603", _log.CTableName(#3/1/2026#))
        Assert.Equal({"M202603", "M202601"}, _log.GetAllMonthTablesDescendingOrder().Select(Function(t) t.MonthTableName))
        Assert.Equal("M202601", _log.GetFirstMonthTableName())
        Assert.Equal("b", _log.GetLogofUser("M202603", 7).Single().MessageID)
    End Sub

    <Fact>
    Public Sub AStoredMessageIsReadBackWithItsStates()
        Dim m As UserLog = Msg("m1", "2026-02-10 09:30:00", text:="it's 50% done")
        m.IsFile = True : m.FileName = "plan.pdf" : m.IsAcknowledgement = True
        _log.InsertUserLogTable("M202602", m)
        ' The message is found by table, user and id; the same id under user 8 finds nothing.
        Dim back As UserLog = _log.GetLogMessage("M202602", 7, "m1", "", False, False, True, 1)
        Assert.Equal("it's 50% done", back.Message)
        Assert.Equal("plan.pdf", back.FileName)
        Assert.True(back.IsUnread AndAlso back.IsAcknowledgement)
        Assert.Equal(#2/10/2026 9:30:00 AM#, CDate(back.CreatedTime))
        Assert.Null(_log.GetLogMessage("M202602", 8, "m1", "", False, False, False, 1))
    End Sub

    <Fact>
    Public Sub ReadsSyncedFromTheServerMarkOnlyMessagesOfTheirType()
        _log.InsertUserLogTable(New List(Of UserLog) From {Msg("s1", "2026-04-01 10:00:00", type:="S"), Msg("r1", "2026-04-01 10:01:00")})
        Assert.Equal({"s1"}, _log.GetLastReadMessageID("S"))
        ' Each entry is an id, a bar and other text. Only ids of type S are marked read, so r1
        ' stays listed, and the empty entry changes nothing.
        _log.UpdateUnreadMessages({"s1|2026-04-01", "r1|x", ""}, "S")
        Assert.Empty(_log.GetLastReadMessageID("S"))
        Assert.Equal({"r1"}, _log.GetLastReadMessageID("R"))
    End Sub

    <Fact>
    Public Sub AnAcknowledgementRequestWaitsUntilThisUserAcknowledgesIt()
        _log.InsertUserLogTable("M202605", Msg("k1", "2026-05-02 08:00:00"))
        ' The flags mark k1 as waiting for this user's acknowledgement, so it stays pending until
        ' UpdateUnreadMessages acknowledges it.
        _log.UpdateAcknowledgementMessage("M202605", 7, "k1", True, False)
        Assert.Equal("k1", _log.GetPendingAcknowledgements().Single().MessageID)
        _log.UpdateUnreadMessages("M202605", 7, {"k1"}, False, True, True)
        Assert.Empty(_log.GetPendingAcknowledgements())
        Assert.True(_log.GetLogofUser("M202605", 7).Single().IsAcknowledged)
    End Sub

    <Fact>
    Public Sub ASentRequestIsAcknowledgedByTheReceiverOnce()
        _log.InsertUserLogTable("M202605", Msg("q1", "2026-05-02 08:00:00", type:="S"))
        _log.UpdateAcknowledgementMessage("M202605", 7, "q1", False, False)
        Dim uid As Long
        ' The ByRef argument receives the user of the pending request, here 7.
        Assert.Equal({"q1"}, _log.GetAcknowledgementLastReadMessageID(uid))
        Assert.Equal(7L, uid)
        Dim ack As New LastSingleChatAckLog With {.MessageID = "q1", .UserID = 7, .DisplayName = "Bob", .ReadDate = #5/2/2026 9:00:00 AM#}
        ' The same acknowledgement passed twice is stored once, as the display name, two bars and
        ' the read time.
        _log.UpdateSingleChatAcknowledgedUsers(New List(Of LastSingleChatAckLog) From {ack, ack})
        Assert.Equal("Bob||2026-05-02 09:00:00", _log.GetLogofUser("M202605", 7).Single().AckUsers)
        Assert.Empty(_log.GetAcknowledgementLastReadMessageID(uid))
    End Sub

    <Fact>
    Public Sub TheLogSearchMatchesTextLiterallyWithinTheDays()
        _log.InsertUserLogTable(New List(Of UserLog) From {Msg("a", "2026-07-01 10:00:00", text:="100% sure"), Msg("b", "2026-07-01 11:00:00", text:="1000 sure"), Msg("c", "2026-07-03 10:00:00", text:="100% sure")})
        ' "0%" is matched literally, so % is no wildcard. "1000 sure" contains no "0%", and the
        ' message two days later falls outside the day range, which leaves only message a.
        Dim found = _log.GetLogAnnforDate("M202607", #7/1/2026#, #7/2/2026#, "0%", 7, "Ann", False, False, False, "", False, False, False, False, False, False)
        Assert.Equal("a", found.Single().MessageID)
        Assert.Equal(#7/1/2026#, found.Single().CreatedDateOnly)
    End Sub

    <Fact>
    Public Sub ASettingGivesItsDefaultUntilSavedAndIsKeptInTheFile()
        Dim file As String = Path.Combine(_dir, "OM.db3")
        ' Settings are cached in memory across repositories; clearing the cache makes the second
        ' read come from the file.
        OMRepository.ClearSettingsFromMemory()
        Using db As New OMRepository(file)
            Assert.Equal("dflt", db.GetSettingsValue("Theme", "dflt"))
            db.SaveSettingstoDB("Theme", "dark")
        End Using
        OMRepository.ClearSettingsFromMemory()
        Using db As New OMRepository(file)
            Assert.Equal("dark", db.GetSettingsValue("Theme", "dflt"))
        End Using
    End Sub
End Class
