' The program's local log database OMLog.db3: one table of messages per month ("M" + yyyyMM),
' group chat users and exits, starred messages, offline messages and read receipts kept for sending later.
Imports System.Globalization
Imports OM.OMDB.DTO

Namespace Global.OM.OMDB

    Public Class OMLogRepository
        Implements IDisposable

        ''' <summary>
        ''' Owned by this repository and released in Dispose.
        ''' </summary>
        Private ReadOnly _db As SqliteDb

        ' The columns of a month table are the properties of UserLog.
        Private Shared ReadOnly LogProps() As Reflection.PropertyInfo = GetType(UserLog).GetProperties()
        ''' <summary>
        ''' One column definition per UserLog property: a String property named Message becomes
        ''' "Message TEXT", and a property of any other type, flags included, becomes INTEGER.
        ''' EnsureMonthTable and the upgrade in the constructor share this rule.
        ''' </summary>
        Private Shared ReadOnly LogColumns As String = String.Join(", ", LogProps.Select(Function(p) p.Name & If(p.PropertyType Is GetType(String), " TEXT", " INTEGER")))
        ''' <summary>
        ''' IFNULL treats a missing flag as 0, so a row whose IsGroupChat and IsChatRoom were never
        ''' set still counts as a one-to-one message. Every one-to-one query and GetRecentChatKeys
        ''' use this same test.
        ''' </summary>
        Private Const OneToOne As String = "IFNULL(IsGroupChat,0)=0 AND IFNULL(IsChatRoom,0)=0"

        ''' <summary>
        ''' IF NOT EXISTS lets this list run on every open without error. The primary keys on
        ''' om_groupchat_exit.GroupChatKey and om_starred_message.MessageID are what make the INSERT
        ''' OR REPLACE calls below overwrite a row instead of adding a second one.
        ''' </summary>
        Private Shared ReadOnly Schema() As String = {
            "CREATE TABLE IF NOT EXISTS om_groupchat_user (ID INTEGER PRIMARY KEY AUTOINCREMENT, GroupChatKey TEXT, DisplayName TEXT, CreatedDate TEXT)",
            "CREATE TABLE IF NOT EXISTS om_groupchat_exit (GroupChatKey TEXT PRIMARY KEY, IsExit INTEGER)",
            "CREATE TABLE IF NOT EXISTS om_offline_message (ID INTEGER PRIMARY KEY AUTOINCREMENT, FromID INTEGER, UserID INTEGER, MessageID TEXT, Data TEXT)",
            "CREATE TABLE IF NOT EXISTS om_offline_read_message_ids (ID INTEGER PRIMARY KEY AUTOINCREMENT, UserID INTEGER, MessageID TEXT, MessageReadDate TEXT, TableName TEXT, GroupChatKey TEXT, Type TEXT, IsChatRoom INTEGER, IsAcknowledge INTEGER, IsAcknowledged INTEGER)",
            "CREATE TABLE IF NOT EXISTS om_starred_message (MessageID TEXT PRIMARY KEY, TableName TEXT, UserID INTEGER, GroupChatKey TEXT, DisplayName TEXT, CreatedDate TEXT)"}

        ' The database file and its tables are made at the first use.
        Public Sub New(dbPath As String)
            ' SqliteDb passes isNew to the callback. The fixed tables are created first, then
            ' existing month tables are brought up to date, and only then does a new file trigger
            ' the sync reset.
            _db = New SqliteDb(dbPath, Sub(isNew)
                                           For Each sql As String In Schema
                                               _db.Execute(sql)
                                           Next
                                           ' Month tables made before a UserLog column existed get it now.
                                           For Each t As String In MonthTables()
                                               Dim have As New HashSet(Of String)(_db.Query("PRAGMA table_info(" & t & ")").Select(Function(r) CStr(r("name"))), StringComparer.OrdinalIgnoreCase)
                                               For Each p As Reflection.PropertyInfo In LogProps.Where(Function(x) Not have.Contains(x.Name))
                                                   ' The type rule matches LogColumns, so an upgraded
                                                   ' table gets the same column types as one made later
                                                   ' by EnsureMonthTable. Rows already stored get NULL
                                                   ' in the new column.
                                                   _db.Execute("ALTER TABLE " & t & " ADD COLUMN " & p.Name & If(p.PropertyType Is GetType(String), " TEXT", " INTEGER"))
                                               Next
                                           Next
                                           ' A new log holds nothing yet, so the server must send the history from the start.
                                           If isNew Then OMRepository.RaiseClearSyncMessageID()
                                       End Sub)
        End Sub

#Region "Tables and dates"
        ' Name of the month table that holds messages of the given date, e.g. M202612.
        Public Function CTableName(dt As Date) As String
            ' Invariant culture keeps the Gregorian calendar and ASCII digits, so the name always
            ' fits the M-plus-six-digits pattern that MonthTables and IsMonthTable accept.
            Return "M" & dt.ToString("yyyyMM", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Used for group chat user dates, starred dates and acknowledgement entries. The
        ''' fixed-width, year-first form sorts as text in time order, which the date comparisons in
        ''' DeleteGroupChatUsers and DeleteGroupChatBeforeTwoMonths depend on.
        ''' </summary>
        Public Function ConvertDate(dt As Date) As String
            Return dt.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        End Function

        Private Function MonthTables() As List(Of String)
            ' GLOB admits only M followed by exactly six digits. Because yyyyMM sorts as text in
            ' time order, DESC puts the newest month first: M202612, then M202611, then M202512.
            ' The walkers below rely on this order to stop at the newest match.
            Return _db.Query("SELECT name FROM sqlite_master WHERE type='table' AND name GLOB 'M[0-9][0-9][0-9][0-9][0-9][0-9]' ORDER BY name DESC").Select(Function(r) CStr(r("name"))).ToList()
        End Function

        Private Shared Function IsMonthTable(name As String) As Boolean
            ' The anchored pattern applies the same test as the GLOB in MonthTables to names that
            ' callers pass in; Nothing is refused.
            Return name IsNot Nothing AndAlso Text.RegularExpressions.Regex.IsMatch(name, "^M[0-9]{6}$")
        End Function

        Private Sub EnsureMonthTable(tableName As String)
            ' Any other name is refused before it can become part of the CREATE statement.
            If Not IsMonthTable(tableName) Then Throw New ArgumentException("Not a log table: " & tableName)
            ' The table gets its own ID plus one column per UserLog property. Because of IF NOT
            ' EXISTS, calling this before every insert does nothing once the month table exists.
            _db.Execute("CREATE TABLE IF NOT EXISTS " & tableName & " (ID INTEGER PRIMARY KEY AUTOINCREMENT, " & LogColumns & ")")
        End Sub

        Public Function GetAllMonthTablesDescendingOrder() As List(Of TableLog)
            Return MonthTables().Select(Function(n) New TableLog With {.MonthTableName = n}).ToList()
        End Function

        Public Function GetLastTwoMonthTables() As List(Of TableLog)
            ' These are the two newest tables that exist, not always adjacent months. With only
            ' December, September and older tables of one year, December and September form the
            ' pair. One table or none gives fewer items.
            Return GetAllMonthTablesDescendingOrder().Take(2).ToList()
        End Function

        Public Function GetFirstMonthTableName() As String
            ' The last item of the newest-first list is the oldest month. The result is Nothing
            ' when no month table exists.
            Return MonthTables().LastOrDefault()
        End Function

        Public Function GetFirstMessageCreatedDate(tableName As String) As String
            If Not IsMonthTable(tableName) OrElse Not _db.TableExists(tableName) Then Return Nothing
            ' CreatedTime is stored by ToDbDate in sortable text, so MIN returns the earliest
            ' time. An empty table yields NULL.
            Return CStr(_db.Scalar("SELECT MIN(CreatedTime) FROM " & tableName))
        End Function

        ' Drops the month tables that hold no message.
        Public Sub ClearTable()
            For Each t As String In MonthTables()
                ' Only tables whose count is exactly zero are dropped; tables with rows are left
                ' as they are.
                If CLng(_db.Scalar("SELECT COUNT(*) FROM " & t)) = 0 Then _db.Execute("DROP TABLE " & t)
            Next
        End Sub

        Public Sub DeleteLogTable(tableName As String)
            ' A month table is dropped whole. om_groupchat_user is only emptied and keeps its
            ' structure. Any other name throws.
            If IsMonthTable(tableName) Then
                _db.Execute("DROP TABLE IF EXISTS " & tableName)
            ElseIf tableName = "om_groupchat_user" Then
                _db.Execute("DELETE FROM om_groupchat_user")
            Else
                Throw New ArgumentException("Not a log table: " & tableName)
            End If
        End Sub

        ' Removes every month table (history is not kept).
        Public Sub DeleteTables()
            ' The names come straight from sqlite_master in this same call, so each DROP targets a
            ' table that exists.
            For Each t As String In MonthTables()
                _db.Execute("DROP TABLE " & t)
            Next
        End Sub

        ' Deletes the messages of the table from fromDate on.
        Public Sub DeleteLogbetweenDates(tableName As String, fromDate As Date)
            ' fromDate is written by ToDbDate in the same sortable form as the stored CreatedTime,
            ' so the text comparison follows time order. A name that is not a month table, or a
            ' table not yet made, is left alone.
            If IsMonthTable(tableName) AndAlso _db.TableExists(tableName) Then _db.Execute("DELETE FROM " & tableName & " WHERE CreatedTime<@p0", ToDbDate(fromDate))
        End Sub
#End Region

#Region "Messages"
        Private Shared Function ToDbDate(v As Object) As String
            ' Nothing and empty strings become NULL. Any other value goes through CDate and is
            ' written as "yyyy-MM-ddTHH:mm:ss", fixed width, so stored times compare correctly as
            ' text.
            If v Is Nothing OrElse TypeOf v Is String AndAlso String.IsNullOrEmpty(CStr(v)) Then Return Nothing
            Return CDate(v).ToString("s", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Builds a T by matching its property names to column names. Read-only properties, absent
        ''' columns and NULL values are skipped and keep their defaults.
        ''' </summary>
        Private Shared Function FromRow(Of T As New)(r As Dictionary(Of String, Object)) As T
            Dim o As New T
            For Each p As Reflection.PropertyInfo In GetType(T).GetProperties()
                Dim v As Object = Nothing
                If Not p.CanWrite OrElse Not r.TryGetValue(p.Name, v) OrElse v Is Nothing Then Continue For
                ' A Nullable(Of X) property is filled as X. GetUnderlyingType returns Nothing for
                ' a plain type, so the property type itself is used.
                Dim target As Type = If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType)
                If target Is GetType(Boolean) Then
                    ' Flags are stored as integers; any nonzero value becomes True.
                    v = CLng(v) <> 0
                ElseIf target Is GetType(Date) Then
                    ' Date text is parsed with the invariant culture, which reads both the
                    ' ToDbDate form and the ConvertDate form.
                    v = Date.Parse(CStr(v), CultureInfo.InvariantCulture)
                Else
                    ' Handles the remaining numbers and strings, for example an INTEGER value read
                    ' as Long going into an Integer property.
                    v = Convert.ChangeType(v, target, CultureInfo.InvariantCulture)
                End If
                p.SetValue(o, v)
            Next
            Return o
        End Function

        ' Rows of one month table; a table not made yet has none.
        Private Function ReadLogs(Of T As {UserLog, New})(tableName As String, where As String, ParamArray args() As Object) As List(Of T)
            ' where is appended as it stands, so callers put their ORDER BY and LIMIT into it. A
            ' missing table returns an empty list instead of raising a SQL error.
            If Not IsMonthTable(tableName) OrElse Not _db.TableExists(tableName) Then Return New List(Of T)
            Return _db.Query("SELECT * FROM " & tableName & " WHERE " & where, args).Select(Function(r) FromRow(Of T)(r)).ToList()
        End Function

        Private Function Exists(tableName As String, where As String, ParamArray args() As Object) As Boolean
            If Not IsMonthTable(tableName) OrElse Not _db.TableExists(tableName) Then Return False
            ' When the table is missing the answer is False, not an error.
            Return CLng(_db.Scalar("SELECT COUNT(*) FROM " & tableName & " WHERE " & where, args)) > 0
        End Function

        Private Sub Update(tableName As String, sql As String, ParamArray args() As Object)
            ' sql carries both the SET list and the WHERE clause. When the table is missing,
            ' nothing is written and no error is raised.
            If IsMonthTable(tableName) AndAlso _db.TableExists(tableName) Then _db.Execute("UPDATE " & tableName & " SET " & sql, args)
        End Sub

        Private Shared Function InList(ids() As String, first As Integer) As String
            ' The placeholders continue the numbering after the fixed arguments. Three IDs with
            ' first = 2 give "@p2,@p3,@p4", and the IDs must follow those two fixed values in the
            ' argument array.
            Return String.Join(",", Enumerable.Range(first, ids.Length).Select(Function(i) "@p" & i))
        End Function

        Private Shared Function Bit(v As Boolean) As Integer
            ' Flags are written as 1 or 0 to match how FromRow reads them back.
            Return If(v, 1, 0)
        End Function

        Private Shared Function FromDbDate(v As String) As Date
            ' Parses CreatedTime text read from a month table. Rows where it is empty would not
            ' parse, so callers take it only from rows they selected by time.
            Return Date.Parse(v, CultureInfo.InvariantCulture)
        End Function

        ' The IDs of entries "id" or "id|...", blanks left out.
        Private Shared Function BareIDs(entries() As String) As String()
            ' Entries {"a1|x", " a1 ", "", Nothing, "b2"} give {"a1", "b2"}. Nothing counts as
            ' empty, only the part before the first "|" is kept and trimmed, blanks are dropped
            ' and repeats are removed.
            Return If(entries, New String() {}).Select(Function(e) If(e, "").Split("|"c)(0).Trim()).Where(Function(e) e.Length > 0).Distinct().ToArray()
        End Function

        ' The named month table, or every month table when none is named.
        Private Function Tables(tableName As String) As List(Of String)
            If String.IsNullOrEmpty(tableName) Then Return MonthTables()
            ' A name that is not a month table, or a table not yet made, yields no tables at all.
            ' An empty name, by contrast, yields every month table.
            Return If(IsMonthTable(tableName) AndAlso _db.TableExists(tableName), New List(Of String) From {tableName}, New List(Of String))
        End Function

        Public Sub InsertUserLogTable(tableName As String, log As UserLog)
            ' The month table is created on demand, so the first message of a new month makes its
            ' table.
            EnsureMonthTable(tableName)
            ' Values follow LogProps order. Only CreatedTime is rewritten through ToDbDate, so the
            ' month tables always hold it in the sortable form that every date filter compares
            ' against.
            Dim values() As Object = LogProps.Select(Function(p) If(p.Name = "CreatedTime", ToDbDate(log.CreatedTime), p.GetValue(log))).ToArray()
            ' Column names and placeholders are built from the same LogProps order, so @pN lines
            ' up with values(N).
            _db.Execute("INSERT INTO " & tableName & " (" & String.Join(", ", LogProps.Select(Function(p) p.Name)) & ") VALUES (" & String.Join(", ", Enumerable.Range(0, values.Length).Select(Function(i) "@p" & i)) & ")", values)
        End Sub

        ' Each log goes to the month table of its own time.
        Public Sub InsertUserLogTable(logs As List(Of UserLog))
            ' All logs are written in one transaction. Each log goes to the table computed from
            ' its own CreatedTime, so a batch that spans two months fills two tables.
            _db.RunInTransaction(Sub()
                                     For Each l As UserLog In logs
                                         ' CreatedTime must convert with CDate; a value of the
                                         ' 15th of some March lands in that year's "M....03"
                                         ' table.
                                         InsertUserLogTable(CTableName(CDate(l.CreatedTime)), l)
                                     Next
                                 End Sub)
        End Sub

        ' With a message given, the stored text must be that message too.
        Public Function CheckLogExists(tableName As String, userID As Long, messageID As String, createdTime As Date, Optional message As String = Nothing) As Boolean
            ' Only Nothing skips the text test. An empty string still requires the stored Message
            ' to equal "". Both forms keep to one-to-one rows.
            If message Is Nothing Then Return Exists(tableName, "UserID=@p0 AND MessageID=@p1 AND " & OneToOne, userID, messageID)
            Return Exists(tableName, "UserID=@p0 AND MessageID=@p1 AND Message=@p2 AND " & OneToOne, userID, messageID, message)
        End Function

        Public Function CheckGroupChatFileLogTable(tableName As String, groupChatKey As String, messageID As String, createdTime As Date) As Boolean
            ' The match uses key and ID only; the file flag is not tested.
            Return Exists(tableName, "GroupChatKey=@p0 AND MessageID=@p1", groupChatKey, messageID)
        End Function

        ' True when the message is stored with this very text.
        Public Function CheckChatMessageAlreadyExists(tableName As String, messageID As String, message As String) As Boolean
            ' No user or group test is applied, so a match in any chat counts.
            Return Exists(tableName, "MessageID=@p0 AND Message=@p1", messageID, message)
        End Function

        Public Function CheckGroupchatMessageAlreadyExists(tableName As String, groupChatKey As String, messageID As String, message As String, messageDate As Date) As Boolean
            Return Exists(tableName, "GroupChatKey=@p0 AND MessageID=@p1 AND Message=@p2", groupChatKey, messageID, message)
        End Function

        ' The stored message: in the group chat when a key is given, else with the user (or the current user) when one is given; each True flag must hold too.
        Public Function GetLogMessage(tableName As String, userID As Long, messageID As String, groupChatKey As String, isDelivered As Boolean, isServerDelivered As Boolean, isFile As Boolean, currentUserID As Long) As UserLog
            Dim where As String = "MessageID=@p0"
            ' A group chat key takes precedence over the user. With no key and userID of 0 or
            ' less, only MessageID and the flags below narrow the search.
            If Not String.IsNullOrEmpty(groupChatKey) Then
                where &= " AND GroupChatKey=@p1"
            ElseIf userID > 0 Then
                where &= " AND UserID IN (@p2, @p3)"
            End If
            ' Each True flag adds a condition; a False flag adds none. It does not require the
            ' flag to be 0.
            If isDelivered Then where &= " AND IsDelivered=1"
            If isServerDelivered Then where &= " AND IsServerDelivered=1"
            If isFile Then where &= " AND IsFile=1"
            ' All four values are always passed, so @p1 to @p3 keep their meaning whatever
            ' conditions were added. ID DESC returns the row inserted last when the same message
            ' appears more than once.
            Return ReadLogs(Of UserLog)(tableName, where & " ORDER BY ID DESC LIMIT 1", messageID, groupChatKey, userID, currentUserID).FirstOrDefault()
        End Function

        ' An edit: the text changes and the row is marked edited with the given states.
        Public Sub UpdateLogMessage(tableName As String, userID As Integer, messageID As String, message As String, isUnread As Boolean, isDelivered As Boolean, isServerDelivered As Boolean, messageDate As Date, isAcknowledgement As Boolean)
            ' @p0 user, @p1 ID, @p2 new text, @p3 to @p6 the flags as 1 or 0. Only one-to-one rows
            ' change, and IsEdit is always set.
            Update(tableName, "Message=@p2, IsEdit=1, IsUnread=@p3, IsDelivered=@p4, IsServerDelivered=@p5, IsAcknowledgement=@p6 WHERE UserID=@p0 AND MessageID=@p1 AND " & OneToOne,
                   userID, messageID, message, If(isUnread, 1, 0), If(isDelivered, 1, 0), If(isServerDelivered, 1, 0), If(isAcknowledgement, 1, 0))
        End Sub

        ' userID is the group chat key here, as the callers pass it.
        Public Sub UpdateGroupchatMessage(tableName As String, userID As String, messageID As String, message As String, isUnread As Boolean, messageDate As Date, isAcknowledgement As Boolean)
            ' Rows match on group chat key and ID alone.
            Update(tableName, "Message=@p2, IsEdit=1, IsUnread=@p3, IsAcknowledgement=@p4 WHERE GroupChatKey=@p0 AND MessageID=@p1", userID, messageID, message, If(isUnread, 1, 0), If(isAcknowledgement, 1, 0))
        End Sub

        Public Sub UpdateFileLogMessage(tableName As String, createdTime As Date, messageID As String, type As String, isUnread As Boolean)
            ' Type separates the sent and received copies that share a MessageID, and only file
            ' rows are touched.
            Update(tableName, "IsUnread=@p2 WHERE MessageID=@p0 AND Type=@p1 AND IsFile=1", messageID, type, Bit(isUnread))
        End Sub

        Public Sub UpdateGroupFileLogMessage(tableName As String, createdTime As Date, groupChatKey As String, messageID As String, isUnread As Boolean)
            ' The file flag is not tested here, so any row with that key and ID changes.
            Update(tableName, "IsUnread=@p2 WHERE GroupChatKey=@p0 AND MessageID=@p1", groupChatKey, messageID, Bit(isUnread))
        End Sub

        ' A mail row by its ID, in the newest month table that holds it.
        Public Sub UpdateUnreadMessage(logID As Long, isUnread As Boolean)
            For Each t As String In MonthTables()
                ' Execute's affected-row count ends the walk at the first, newest, table where a
                ' mail row changed.
                If _db.Execute("UPDATE " & t & " SET IsUnread=@p1 WHERE ID=@p0 AND IsMail=1", logID, Bit(isUnread)) > 0 Then Exit For
            Next
        End Sub

        ' userID 0 matches the message in any one-to-one chat.
        Public Sub UpdateUnreadMessage(tableName As String, userID As Long, messageID As String, isUnread As Boolean)
            ' @p0 is used twice, so a userID of 0 makes the first test true for every row. Group
            ' rows carrying the ID are not excluded.
            Update(tableName, "IsUnread=@p2 WHERE (@p0=0 OR UserID=@p0) AND MessageID=@p1", userID, messageID, If(isUnread, 1, 0))
        End Sub

        ' Reads synced from the server: entries "id|..." of messages of the given type (S sent, R received), in any month.
        Public Sub UpdateUnreadMessages(messageIDs() As String, type As String)
            ' IDs are cleaned first. With none left, no statement runs, which also avoids an empty
            ' IN list.
            Dim ids() As String = BareIDs(messageIDs)
            If ids.Length = 0 Then Return
            For Each t As String In MonthTables()
                ' @p0 is the type, so the IDs start at @p1. IDs {"a","b"} give "IN (@p1,@p2)" with
                ' arguments {type, "a", "b"}. Every month table is updated.
                _db.Execute("UPDATE " & t & " SET IsUnread=0 WHERE Type=@p0 AND MessageID IN (" & InList(ids, 1) & ")", {CObj(type)}.Concat(ids).ToArray())
            Next
        End Sub

        ' userID 0 matches the messages in any chat; with isAcknowledgement the acknowledged state is written too.
        Public Sub UpdateUnreadMessages(tableName As String, userID As Long, messageIDs() As String, isUnread As Boolean, Optional isAcknowledgement As Boolean = False, Optional isAcknowledged As Boolean = False)
            ' Cleaned the same way; no IDs means no update.
            Dim ids() As String = BareIDs(messageIDs)
            If ids.Length = 0 Then Return
            ' @p2 is always bound but only written when isAcknowledgement is True, so the IDs
            ' always start at @p3. IDs {"x"} give "IN (@p3)".
            Update(tableName, "IsUnread=@p1" & If(isAcknowledgement, ", IsAcknowledged=@p2", "") & " WHERE (@p0=0 OR UserID=@p0) AND MessageID IN (" & InList(ids, 3) & ")", {CObj(userID), Bit(isUnread), Bit(isAcknowledged)}.Concat(ids).ToArray())
        End Sub

        Public Sub UpdateDeliveredMessage(tableName As String, userID As Long, messageID As String, isDelivered As Boolean)
            ' No one-to-one test is applied, so a group row with the same UserID and MessageID
            ' changes too.
            Update(tableName, "IsDelivered=@p2 WHERE UserID=@p0 AND MessageID=@p1", userID, messageID, If(isDelivered, 1, 0))
        End Sub

        Public Sub UpdateServerDeliveredMessage(tableName As String, userID As Long, messageID As String, isServerDelivered As Boolean)
            ' Matched like UpdateDeliveredMessage.
            Update(tableName, "IsServerDelivered=@p2 WHERE UserID=@p0 AND MessageID=@p1", userID, messageID, If(isServerDelivered, 1, 0))
        End Sub

        Public Sub UpdateAcknowledgementMessage(tableName As String, userID As Long, messageID As String, isUnread As Boolean, isAcknowledged As Boolean)
            ' Marks the row as one asking for acknowledgement and writes both states in the same
            ' statement.
            Update(tableName, "IsAcknowledgement=1, IsUnread=@p2, IsAcknowledged=@p3 WHERE UserID=@p0 AND MessageID=@p1", userID, messageID, Bit(isUnread), Bit(isAcknowledged))
        End Sub

        Public Sub UpdateGroupChatAcknowledgementMessage(tableName As String, groupChatKey As String, messageID As String, isUnread As Boolean)
            ' IsAcknowledged is not touched; only the request flag and the unread state change.
            Update(tableName, "IsAcknowledgement=1, IsUnread=@p2 WHERE GroupChatKey=@p0 AND MessageID=@p1", groupChatKey, messageID, Bit(isUnread))
        End Sub

        Public Sub UpdateGroupChatUnreadMessages(tableName As String, groupChatKey As String, messageIDs() As String, isUnread As Boolean)
            ' Unlike the one-to-one version, the IDs are used as given: they are not trimmed,
            ' split at "|" or deduplicated.
            If messageIDs Is Nothing OrElse messageIDs.Length = 0 Then Return
            Dim args As New List(Of Object) From {groupChatKey, If(isUnread, 1, 0)}
            args.AddRange(messageIDs)
            ' @p0 key, @p1 flag, IDs from @p2.
            Update(tableName, "IsUnread=@p1 WHERE GroupChatKey=@p0 AND MessageID IN (" & InList(messageIDs, 2) & ")", args.ToArray())
        End Sub

        ' messageID may list several IDs joined by ",".
        Public Sub UpdateGroupChatAcknowledgedUsers(tableName As String, groupChatKey As String, messageID As String, displayName As String)
            ' "a1,b2|x,,a1" gives "a1" and "b2". Each ID is recorded with the current time as its
            ' read date and does not count as this user's own acknowledgement.
            For Each id As String In BareIDs(messageID.Split(","c))
                AddAckUser(tableName, "GroupChatKey=@p0", groupChatKey, id, displayName, Now, False)
            Next
        End Sub

        ' Acknowledgements synced from the server; displayName is this user's, whose own acknowledgements mark the message done.
        Private Sub AddAckUsers(displayName As String, logs As List(Of LastChatRoomLog))
            _db.RunInTransaction(Sub()
                                     For Each l As LastChatRoomLog In logs
                                         ' A missing key becomes '' and then the key test matches
                                         ' any group. A missing read date becomes now. An entry
                                         ' counts as this user's own when its DisplayName equals
                                         ' displayName.
                                         AddAckUser(l.TableName, "(@p0='' OR GroupChatKey=@p0)", If(l.GroupChatKey, ""), l.MessageID, l.DisplayName, If(l.ReadDate, Now), l.DisplayName = displayName)
                                     Next
                                 End Sub)
        End Sub

        Public Sub UpdateGroupChatAcknowledgedUsers(displayName As String, logs As List(Of LastChatRoomLog))
            AddAckUsers(displayName, logs)
        End Sub

        Public Sub UpdateChatRoomAcknowledgedUsers(displayName As String, logs As List(Of LastChatRoomLog))
            AddAckUsers(displayName, logs)
        End Sub

        Public Sub UpdateSingleChatAcknowledgedUser(tableName As String, userID As Long, messageID As String, displayName As String)
            For Each id As String In BareIDs(messageID.Split(","c))
                AddAckUser(tableName, "UserID=@p0", userID, id, displayName, Now, False)
            Next
        End Sub

        ' A user ID of 0 (not known) matches the message in any one-to-one chat.
        Public Sub UpdateSingleChatAcknowledgedUsers(logs As List(Of LastSingleChatAckLog))
            _db.RunInTransaction(Sub()
                                     For Each l As LastSingleChatAckLog In logs
                                         ' Each entry is applied with its own read date, or now
                                         ' when it has none, inside one transaction.
                                         AddAckUser(l.TableName, "(@p0=0 OR UserID=@p0)", l.UserID, l.MessageID, l.DisplayName, If(l.ReadDate, Now), False)
                                     Next
                                 End Sub)
        End Sub

        ' Adds "name||date" once to the acknowledgers of the message in the table (every month table when none is named). A message
        ' this user sent is acknowledged by the first one; a received one when byMe (this user acknowledged it elsewhere), which also reads it.
        Private Sub AddAckUser(tableName As String, where As String, key As Object, messageID As String, displayName As String, readDate As Date, byMe As Boolean)
            ' An empty table name searches every month table; a name that is not a month table, or
            ' a table not yet made, searches none.
            For Each t As String In Tables(tableName)
                ' The caller's where uses @p0 for key and @p1 for the message ID, so those two
                ' values are bound in that order.
                For Each r In _db.Query("SELECT ID, AckUsers, Type FROM " & t & " WHERE " & where & " AND MessageID=@p1", key, messageID)
                    ' A NULL list counts as empty.
                    Dim users As String = If(CStr(r("AckUsers")), "")
                    ' The ";" prefix makes the test match whole names. "Ann" is added to
                    ' "JoAnn||..." because ";JoAnn||" does not contain ";Ann||". A blank
                    ' displayName leaves the list unchanged.
                    If Not String.IsNullOrEmpty(displayName) AndAlso Not (";" & users).Contains(";" & displayName & "||") Then users = If(users = "", "", users & ";") & displayName & "||" & ConvertDate(readDate)
                    ' @p2 is 1 when the acknowledgement is this user's own or the row was sent
                    ' (Type S); otherwise the stored IsAcknowledged stays. The UPDATE runs even
                    ' when the name was already listed, so the flags are still applied.
                    _db.Execute("UPDATE " & t & " SET AckUsers=@p1, IsAcknowledged=CASE WHEN @p2=1 THEN 1 ELSE IsAcknowledged END" & If(byMe, ", IsUnread=0", "") & " WHERE ID=@p0", r("ID"), users, Bit(byMe OrElse CStr(r("Type")) = "S"))
                Next
            Next
        End Sub

        ' The acknowledgement request was seen: it no longer waits (last two months).
        Public Sub UpdateViewedAcknowledgeMessage(userID As Long, messageID As String)
            ' Only the two newest month tables are searched. A request stored in an older table
            ' stays unread.
            For Each t As TableLog In GetLastTwoMonthTables()
                Update(t.MonthTableName, "IsUnread=0 WHERE UserID=@p0 AND MessageID=@p1 AND IsAcknowledgement=1", userID, messageID)
            Next
        End Sub

        Public Sub UpdateGroupChatViewedAcknowledgeMessage(groupChatKey As String, messageID As String)
            For Each t As TableLog In GetLastTwoMonthTables()
                Update(t.MonthTableName, "IsUnread=0 WHERE GroupChatKey=@p0 AND MessageID=@p1 AND IsAcknowledgement=1", groupChatKey, messageID)
            Next
        End Sub

        Public Function GetFromName(messageID As String, createdTime As Date) As String
            ' The month table comes from createdTime, so a wrong month finds nothing. LIMIT goes
            ' inside where because ReadLogs appends where as it stands.
            Dim log As UserLog = ReadLogs(Of UserLog)(CTableName(createdTime), "MessageID=@p0 LIMIT 1", messageID).FirstOrDefault()
            Return If(log Is Nothing, Nothing, log.FromName)
        End Function
#End Region

#Region "Reading logs"
        Public Function GetLogofUser(tableName As String, userID As Long) As List(Of UserLog)
            ' ID breaks ties between rows stored within the same second, keeping them in insert
            ' order.
            Return ReadLogs(Of UserLog)(tableName, "UserID=@p0 AND " & OneToOne & " ORDER BY CreatedTime, ID", userID)
        End Function

        Public Function GetLogofUserBetweenDates(tableName As String, fromDate As Date, toDate As Date, userID As Long) As List(Of UserLog)
            ' The range covers whole days and ends just before midnight after toDate. A from date
            ' of the 1st at 10:00 and a to date of the 5th select times from the 1st at 00:00:00
            ' up to, but not including, the 6th at 00:00:00.
            Return ReadLogs(Of UserLog)(tableName, "UserID=@p0 AND " & OneToOne & " AND CreatedTime>=@p1 AND CreatedTime<@p2 ORDER BY CreatedTime, ID", userID, ToDbDate(fromDate.Date), ToDbDate(toDate.Date.AddDays(1)))
        End Function

        Public Function GetGroupChatLog(tableName As String, groupChatKey As String) As List(Of UserLog)
            Return ReadLogs(Of UserLog)(tableName, "GroupChatKey=@p0 ORDER BY CreatedTime, ID", groupChatKey)
        End Function

        Public Function GetGroupChatLogbetweenDates(tableName As String, fromDate As Date, toDate As Date, groupChatKey As String) As List(Of UserLog)
            Return ReadLogs(Of UserLog)(tableName, "GroupChatKey=@p0 AND CreatedTime>=@p1 AND CreatedTime<@p2 ORDER BY CreatedTime, ID", groupChatKey, ToDbDate(fromDate.Date), ToDbDate(toDate.Date.AddDays(1)))
        End Function

        Public Function GetGalleryLogofUserBetweenDates(tableName As String, fromDate As Date, toDate As Date, userID As Long, galleryView As Object) As List(Of UserLog)
            ' Same day range as GetLogofUserBetweenDates, with the gallery filter applied
            ' afterwards.
            Return Gallery(tableName, galleryView, "UserID=@p0 AND " & OneToOne & " AND CreatedTime>=@p1 AND CreatedTime<@p2", userID, ToDbDate(fromDate.Date), ToDbDate(toDate.Date.AddDays(1)))
        End Function

        Public Function GetGalleryGroupChatLog(tableName As String, groupChatKey As String, galleryView As Object) As List(Of UserLog)
            Return Gallery(tableName, galleryView, "GroupChatKey=@p0", groupChatKey)
        End Function

        Public Function GetGalleryGroupChatLogbetweenDates(tableName As String, fromDate As Date, toDate As Date, groupChatKey As String, galleryView As Object) As List(Of UserLog)
            Return Gallery(tableName, galleryView, "GroupChatKey=@p0 AND CreatedTime>=@p1 AND CreatedTime<@p2", groupChatKey, ToDbDate(fromDate.Date), ToDbDate(toDate.Date.AddDays(1)))
        End Function

        ' Gallery items of one month table, newest first: galleryView is the program's GalleryType (0 all, 1 files, 2 images,
        ' 3 documents, 4 links, 5 audio and video, 6 starred).
        Private Function Gallery(tableName As String, galleryView As Object, where As String, ParamArray args() As Object) As List(Of UserLog)
            ' CInt turns the enum value passed in as Object into the number the Select Case tests.
            Dim view As Integer = CInt(galleryView)
            ' The starred IDs are loaded once and only for the starred view, instead of once per
            ' row.
            Dim starred As HashSet(Of String) = If(view = 6, New HashSet(Of String)(GetStarredMessageIDs()), Nothing)
            ' All rows of the range are read first, then filtered in memory.
            Return ReadLogs(Of UserLog)(tableName, where & " ORDER BY CreatedTime DESC, ID DESC", args).Where(
                Function(l)
                    Dim isFile As Boolean = l.IsFile.GetValueOrDefault()
                    Select Case view
                        Case 1 : Return isFile
                        Case 2 : Return isFile AndAlso FileKind(l) = "image"
                        ' An empty kind means the file is neither an image nor audio or video.
                        Case 3 : Return isFile AndAlso FileKind(l) = ""
                        ' Links are looked for only in text messages, not in file rows.
                        Case 4 : Return Not isFile AndAlso IsLink(l.Message)
                        Case 5 : Return isFile AndAlso FileKind(l) = "media"
                        Case 6 : Return starred.Contains(If(l.MessageID, ""))
                        Case Else : Return True
                    End Select
                End Function).ToList()
        End Function

        ''' <summary>
        ''' Both sets ignore case, so ".PNG" counts as ".png".
        ''' </summary>
        Private Shared ReadOnly ImageExts As New HashSet(Of String)({".jpg", ".jpeg", ".gif", ".png", ".bmp", ".tif", ".tiff", ".ico", ".webp"}, StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly MediaExts As New HashSet(Of String)({".mp3", ".wav", ".wma", ".m4a", ".aac", ".ogg", ".flac", ".mp4", ".avi", ".mov", ".wmv", ".mkv", ".flv", ".mpg", ".mpeg", ".webm", ".3gp"}, StringComparer.OrdinalIgnoreCase)

        ' "image", "media" (audio or video) or "" (any other file), by the extension of the file's name.
        Private Shared Function FileKind(l As UserLog) As String
            Dim ext As String = ""
            Try
                ' The file name is used when present, otherwise the message text. "photo.PNG"
                ' gives ".PNG", an image; "clip.mp4" is media; "report.pdf" gives "". A name
                ' GetExtension rejects with ArgumentException leaves ext empty.
                ext = IO.Path.GetExtension(If(String.IsNullOrEmpty(l.FileName), If(l.Message, ""), l.FileName).Trim())
            Catch ex As ArgumentException
            End Try
            Return If(ImageExts.Contains(ext), "image", If(MediaExts.Contains(ext), "media", ""))
        End Function

        Private Shared Function IsLink(message As String) As Boolean
            Return message IsNot Nothing AndAlso Text.RegularExpressions.Regex.IsMatch(message, "(https?://|ftp://|www\.)\S", Text.RegularExpressions.RegexOptions.IgnoreCase)
        End Function

        ' Up to count messages older than lastMessageID (at or before fromDate), walking back through the month tables; oldest first.
        Private Function EarlierLogs(where As String, key As Object, fromDate As Date, lastMessageID As String, count As Integer) As List(Of UserLog)
            Dim found As New List(Of UserLog)
            ' Written in the stored form so "<=" compares like times.
            Dim until As String = ToDbDate(fromDate)
            ' An ordinal name comparison against fromDate's own table keeps that month and every
            ' older one. Newer tables are skipped without a query.
            For Each t As String In MonthTables().Where(Function(n) String.CompareOrdinal(n, CTableName(fromDate)) <= 0)
                ' The LIMIT shrinks by what was already found: with count 20 and 12 rows from the
                ' first table, the next table is asked for 8. A missing lastMessageID binds '' and
                ' then rows without an ID are excluded.
                found.AddRange(ReadLogs(Of UserLog)(t, where & " AND CreatedTime<=@p1 AND IFNULL(MessageID,'')<>@p2 ORDER BY CreatedTime DESC, ID DESC LIMIT " & (count - found.Count), key, until, If(lastMessageID, String.Empty)))
                ' Stops once enough rows are gathered, so older tables are not queried.
                If found.Count >= count Then Exit For
            Next
            ' Rows were gathered newest first across tables; reversing gives the oldest-first
            ' order the caller gets.
            found.Reverse()
            Return found
        End Function

        Public Function GetEarlierChatLog(groupChatKey As String, fromDate As Date, lastMessageID As String, count As Integer) As List(Of UserLog)
            Return EarlierLogs("GroupChatKey=@p0", groupChatKey, fromDate, lastMessageID, count)
        End Function

        Public Function GetEarlierChatLog(userID As Long, fromDate As Date, lastMessageID As String, count As Integer) As List(Of UserLog)
            Return EarlierLogs("UserID=@p0 AND " & OneToOne, userID, fromDate, lastMessageID, count)
        End Function

        ' The log viewer's rows with a user (one-to-one, and the group chat messages of userName), or all rows when userID is 0.
        Public Function GetLogAnnforDate(tableName As String, startDate As Date, endDate As Date, searchText As String, userID As Long, userName As String, isFileSearch As Boolean, isAnnouncementSearch As Boolean, isGroupChatSearch As Boolean, msgType As String, isStarSearch As Boolean, isLinkOnly As Boolean, isMediaOnly As Boolean, isFileOnly As Boolean, isStarOnly As Boolean, isVideoOnly As Boolean) As List(Of UserViewLog)
            ' With a user, @p2 selects one-to-one rows and @p3 selects group chat rows sent under
            ' userName. An empty name adds no group rows. A userID of 0 or less puts no limit on
            ' the chat.
            Return SearchLogs(tableName, startDate, endDate, If(userID > 0, "((UserID=@p2 AND " & OneToOne & ") OR (IsGroupChat=1 AND @p3<>'' AND FromName=@p3))", "1=1"), userID, If(userName, ""),
                              searchText, isFileSearch, isAnnouncementSearch, isGroupChatSearch, msgType, isStarSearch, isLinkOnly, isMediaOnly, isFileOnly, isStarOnly, isVideoOnly)
        End Function

        Public Function GetLogRoomforDate(tableName As String, startDate As Date, endDate As Date, searchText As String, chatRoomKey As String, isFileSearch As Boolean, isAnnouncementSearch As Boolean, isGroupChatSearch As Boolean, msgType As String, isStarSearch As Boolean, isStarOnly As Boolean, isVideoOnly As Boolean) As List(Of UserViewLog)
            ' In a room the link, image and other-file flags are always off, so only the star and
            ' audio/video flags can turn on the in-memory filter.
            Return SearchLogs(tableName, startDate, endDate, "GroupChatKey=@p2", chatRoomKey, "", searchText, isFileSearch, isAnnouncementSearch, isGroupChatSearch, msgType, isStarSearch, False, False, False, isStarOnly, isVideoOnly)
        End Function

        ' Rows of one month table between two dates (whole days), oldest first, filtered as the log viewer asks: the text in the
        ' message or file name, files, announcements, group chats, a message type, starred; the "only" flags keep the rows that
        ' fit any of them (links, images, other files, starred, audio/video), and then stand in for the plain file filter, which
        ' with links keeps the files too (the gallery's "All Files").
        Private Function SearchLogs(tableName As String, startDate As Date, endDate As Date, where As String, key As Object, name As String, searchText As String, isFileSearch As Boolean, isAnnouncementSearch As Boolean, isGroupChatSearch As Boolean, msgType As String, isStarSearch As Boolean, isLinkOnly As Boolean, isMediaOnly As Boolean, isFileOnly As Boolean, isStarOnly As Boolean, isVideoOnly As Boolean) As List(Of UserViewLog)
            ' A name that is not a month table, or a table not yet made, returns an empty list.
            If Not IsMonthTable(tableName) OrElse Not _db.TableExists(tableName) Then Return New List(Of UserViewLog)
            ' Set when any of the in-memory filters is asked for.
            Dim anyOnly As Boolean = isLinkOnly OrElse isMediaOnly OrElse isFileOnly OrElse isStarOnly OrElse isVideoOnly
            ' The two aliases give UserViewLog the full time and the first ten characters, the
            ' yyyy-MM-dd part, through FromRow's match by name.
            Dim sql As New Text.StringBuilder("SELECT *, CreatedTime AS CreatedDate, substr(CreatedTime,1,10) AS CreatedDateOnly FROM " & tableName & " WHERE CreatedTime>=@p0 AND CreatedTime<@p1 AND " & where)
            ' Both fields use the escaped pattern in @p4, with backslash as the escape character.
            If Not String.IsNullOrEmpty(searchText) Then sql.Append(" AND (Message LIKE @p4 ESCAPE '\' OR FileName LIKE @p4 ESCAPE '\')")
            ' With any in-memory filter on, the file test moves into that filter instead of the
            ' SQL.
            If isFileSearch AndAlso Not anyOnly Then sql.Append(" AND IsFile=1")
            If isAnnouncementSearch Then sql.Append(" AND IsAnnouncement=1")
            If isGroupChatSearch Then sql.Append(" AND IsGroupChat=1")
            If Not String.IsNullOrEmpty(msgType) Then sql.Append(" AND Type=@p5")
            ' Starred means listed in om_starred_message by MessageID, from any chat.
            If isStarSearch Then sql.Append(" AND MessageID IN (SELECT MessageID FROM om_starred_message)")
            ' "50%_off" becomes "%50\%\_off%", so % and _ typed by the user are matched as
            ' themselves.
            Dim pattern As String = "%" & If(searchText, "").Replace("\", "\\").Replace("%", "\%").Replace("_", "\_") & "%"
            ' The arguments follow the fixed numbering @p0 start, @p1 end, @p2 key, @p3 name, @p4
            ' pattern, @p5 type, whether or not each is used.
            Dim logs As List(Of UserViewLog) = _db.Query(sql.Append(" ORDER BY CreatedTime, ID").ToString(), ToDbDate(startDate.Date), ToDbDate(endDate.Date.AddDays(1)), key, name, pattern, If(msgType, "")).Select(Function(r) FromRow(Of UserViewLog)(r)).ToList()
            If Not anyOnly Then Return logs
            ' The starred IDs are read only when the star filter is on.
            Dim starred As New HashSet(Of String)(If(isStarOnly, GetStarredMessageIDs(), New List(Of String)))
            ' A row is kept if any selected filter fits. Links keep file rows only when
            ' isFileSearch is set, and text rows with a link. isMediaOnly keeps image files,
            ' isVideoOnly audio and video, isFileOnly other files.
            Return logs.Where(Function(l) (isLinkOnly AndAlso If(l.IsFile.GetValueOrDefault(), isFileSearch, IsLink(l.Message))) OrElse (isStarOnly AndAlso starred.Contains(If(l.MessageID, ""))) OrElse
                                  (l.IsFile.GetValueOrDefault() AndAlso ((isMediaOnly AndAlso FileKind(l) = "image") OrElse (isVideoOnly AndAlso FileKind(l) = "media") OrElse (isFileOnly AndAlso FileKind(l) = "")))).ToList()
        End Function

        ' Empty flags become False, empty texts "", sizes 0, so the log can be shown as it is.
        Public Sub ReplaceUserLogNullValues(log As UserLog)
            ' Only properties that are Nothing are filled, and only those typed String, Boolean?
            ' or Integer?; properties of any other type stay Nothing.
            For Each p As Reflection.PropertyInfo In LogProps
                If p.GetValue(log) IsNot Nothing Then Continue For
                If p.PropertyType Is GetType(String) Then
                    p.SetValue(log, String.Empty)
                ElseIf p.PropertyType Is GetType(Boolean?) Then
                    p.SetValue(log, False)
                ElseIf p.PropertyType Is GetType(Integer?) Then
                    p.SetValue(log, 0)
                End If
            Next
        End Sub

        ' Newest one-to-one message with the user, from the newest month that has one.
        Public Function GetRecentSingleChat(userID As Long) As RecentLog
            For Each t As String In MonthTables()
                ' The newest table with a row ends the search, so older months are read only when
                ' newer ones hold no message with the user.
                Dim r = _db.Query("SELECT * FROM " & t & " WHERE UserID=@p0 AND " & OneToOne & " ORDER BY CreatedTime DESC, ID DESC LIMIT 1", userID).FirstOrDefault()
                If r IsNot Nothing Then Return FromRow(Of RecentLog)(r)
            Next
            Return Nothing
        End Function

        ' The chats of the two newest month tables, newest first: a user's id, or the group chat's or room's key.
        Public Function GetRecentChatKeys() As List(Of String)
            ' Maps each chat key to its latest stored time.
            Dim newest As New Dictionary(Of String, String)
            For Each t As TableLog In GetLastTwoMonthTables()
                ' One-to-one rows give the user ID as text; other rows give their group or room
                ' key. Rows matching neither side are excluded, so every key is non-empty.
                For Each r In _db.Query("SELECT CASE WHEN " & OneToOne & " THEN CAST(UserID AS TEXT) ELSE GroupChatKey END AS K, MAX(CreatedTime) AS T FROM " & t.MonthTableName & " WHERE (UserID>0 AND " & OneToOne & ") OR IFNULL(GroupChatKey,'')<>'' GROUP BY K")
                    ' Merges the two tables by keeping the later time. A user last seen at the end
                    ' of November and again in December keeps the December time.
                    If Not newest.ContainsKey(CStr(r("K"))) OrElse String.CompareOrdinal(CStr(r("T")), newest(CStr(r("K")))) > 0 Then newest(CStr(r("K"))) = CStr(r("T"))
                Next
            Next
            ' Ordinal text order of the stored times is time order, so the chat with the latest
            ' message comes first.
            Return newest.OrderByDescending(Function(kv) kv.Value, StringComparer.Ordinal).Select(Function(kv) kv.Key).ToList()
        End Function

        ' The group chat's messages in the two newest month tables, oldest first, without its subject rows.
        Public Function GetGroupChatLogforRecentTab(groupChatKey As String) As List(Of UserLog)
            Dim logs As New List(Of UserLog)
            ' AsEnumerable picks LINQ's Reverse, which returns the reversed sequence; List's own
            ' Reverse is a Sub that reorders the list in place. The older table is read first, so
            ' the whole list runs oldest first.
            For Each t As TableLog In GetLastTwoMonthTables().AsEnumerable().Reverse()
                logs.AddRange(ReadLogs(Of UserLog)(t.MonthTableName, "GroupChatKey=@p0 AND IFNULL(IsGroupchatSubject,0)=0 ORDER BY CreatedTime, ID", groupChatKey))
            Next
            Return logs
        End Function

        Public Sub GetGroupChatRecentLogAndSubject(groupChatKey As String, ByRef logs As List(Of UserLog), ByRef subjectLog As UserLog)
            ' Both results come back through the ByRef parameters.
            logs = GetGroupChatLogforRecentTab(groupChatKey)
            subjectLog = GetGroupChatSubject(groupChatKey)
        End Sub

        Private Function NewestGroupLog(where As String, ParamArray args() As Object) As UserLog
            ' Month tables are searched newest first, and the first table with a match returns its
            ' newest row. The filter comes entirely from where, so no group chat test is implied.
            For Each t As String In MonthTables()
                Dim l As UserLog = ReadLogs(Of UserLog)(t, where & " ORDER BY CreatedTime DESC, ID DESC LIMIT 1", args).FirstOrDefault()
                If l IsNot Nothing Then Return l
            Next
            Return Nothing
        End Function

        Public Function GetGroupChatSubject(groupChatKey As String) As UserLog
            ' Returns the newest subject row across every month, or Nothing.
            Return NewestGroupLog("GroupChatKey=@p0 AND IsGroupchatSubject=1", groupChatKey)
        End Function

        Public Function GetLastMessagIDInGroupChat(groupChatKey As String) As String
            ' Rows with no MessageID are passed over.
            Dim l As UserLog = NewestGroupLog("GroupChatKey=@p0 AND IFNULL(MessageID,'')<>''", groupChatKey)
            Return If(l Is Nothing, Nothing, l.MessageID)
        End Function

        ' Which of the IDs the group chat already holds in the table.
        Public Function GetGroupChatMessageIDs(tableName As String, groupChatKey As String, messageIDs() As String) As List(Of String)
            ' An empty ID list, a name that is not a month table, or a table not yet made gives an
            ' empty list without a query.
            If messageIDs Is Nothing OrElse messageIDs.Length = 0 OrElse Not IsMonthTable(tableName) OrElse Not _db.TableExists(tableName) Then Return New List(Of String)
            ' The key is @p0 and the IDs follow from @p1. DISTINCT returns each held ID once.
            Return _db.Query("SELECT DISTINCT MessageID FROM " & tableName & " WHERE GroupChatKey=@p0 AND MessageID IN (" & InList(messageIDs, 1) & ")", {CObj(groupChatKey)}.Concat(messageIDs).ToArray()).Select(Function(r) CStr(r("MessageID"))).ToList()
        End Function

        ' IDs of the edits and files already held as they are: the same text, or for a file the same file name.
        Public Function GetGroupChatEditOrFileMessageIDs(tableName As String, groupChatKey As String, logs() As UserLog) As List(Of String)
            If logs Is Nothing Then Return New List(Of String)
            ' Runs one query per log. Stored text matches when equal, with NULL read as "". For an
            ' incoming file (@p4 = 1) a stored file row with the same FileName also matches.
            Return logs.Where(Function(l) Exists(tableName, "GroupChatKey=@p0 AND MessageID=@p1 AND (IFNULL(Message,'')=@p2 OR (@p4=1 AND IsFile=1 AND FileName=@p3))", groupChatKey, l.MessageID, If(l.Message, ""), If(l.FileName, ""), Bit(l.IsFile.GetValueOrDefault()))).
                Select(Function(l) l.MessageID).Distinct().ToList()
        End Function

        ' Whose chat the message in the table belongs to: the user of a one-to-one message, else the group chat or room key.
        Public Function GetStarredMessageKey(messageID As String, tableName As String) As StarredMsgUserLog
            ' The newest row carrying the ID in that table is used.
            Dim l As UserLog = ReadLogs(Of UserLog)(tableName, "MessageID=@p0 ORDER BY ID DESC LIMIT 1", messageID).FirstOrDefault()
            If l Is Nothing Then Return Nothing
            ' UserID is 0 whenever the row has a group chat key, so callers can tell the two kinds
            ' apart by which field is set.
            Return New StarredMsgUserLog With {.UserID = If(String.IsNullOrEmpty(l.GroupChatKey), l.UserID.GetValueOrDefault(), 0), .GroupchatKey = l.GroupChatKey}
        End Function

        Public Sub AddStarredMessage(tableName As String, userID As Long, groupChatKey As String, messageID As String, displayName As String)
            ' Starring again replaces the row of that MessageID and refreshes its date.
            _db.Execute("INSERT OR REPLACE INTO om_starred_message (MessageID, TableName, UserID, GroupChatKey, DisplayName, CreatedDate) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", messageID, tableName, userID, groupChatKey, displayName, ConvertDate(Now))
        End Sub

        Public Function GetStarredMessageIDs() As List(Of String)
            Return _db.Query("SELECT MessageID FROM om_starred_message").Select(Function(r) CStr(r("MessageID"))).ToList()
        End Function

        Public Function GetStarredMessage(messageID As String) As LimitedStarredMessages
            Dim r = _db.Query("SELECT UserID, GroupChatKey FROM om_starred_message WHERE MessageID=@p0", messageID).FirstOrDefault()
            ' A NULL UserID reads as 0.
            Return If(r Is Nothing, Nothing, New LimitedStarredMessages With {.UserID = CLng(If(r("UserID"), 0L)), .GroupchatKey = CStr(r("GroupChatKey"))})
        End Function

        Public Sub DeleteStarredMessage(messageID As String)
            _db.Execute("DELETE FROM om_starred_message WHERE MessageID=@p0", messageID)
        End Sub

        ' Received mails not read yet, in every month.
        Public Function GetUnreadMailCount() As Integer
            ' The per-table counts are added; with no month tables the total is 0.
            Return MonthTables().Sum(Function(t) CInt(_db.Scalar("SELECT COUNT(*) FROM " & t & " WHERE IsMail=1 AND IsUnread=1 AND Type='R'")))
        End Function

        ' Each user's rank is the number of one-to-one messages with them in the two newest month tables.
        Public Function GetUsersRank() As List(Of UserRankLog)
            Dim counts As New Dictionary(Of Long, Long)
            For Each t As TableLog In GetLastTwoMonthTables()
                ' Only one-to-one rows with a positive UserID are counted.
                For Each r In _db.Query("SELECT UserID, COUNT(*) AS n FROM " & t.MonthTableName & " WHERE UserID>0 AND " & OneToOne & " GROUP BY UserID")
                    Dim id As Long = CLng(r("UserID"))
                    ' Counts from both tables are added per user.
                    counts(id) = If(counts.ContainsKey(id), counts(id), 0L) + CLng(r("n"))
                Next
            Next
            ' Rank holds the raw count, a higher count meaning more messages; the list itself is
            ' not sorted.
            Return counts.Select(Function(kv) New UserRankLog With {.UserID = kv.Key, .Rank = kv.Value}).ToList()
        End Function

        ' Received messages of the two newest month tables that still wait for this user's acknowledgement.
        Public Function GetPendingAcknowledgements() As List(Of PendingAckLog)
            Dim found As New List(Of PendingAckLog)
            For Each t As TableLog In GetLastTwoMonthTables()
                ' Requests this user has not acknowledged: received, asking for acknowledgement,
                ' unread and not acknowledged, with NULL read as not acknowledged.
                found.AddRange(ReadLogs(Of UserLog)(t.MonthTableName, "Type='R' AND IsAcknowledgement=1 AND IsUnread=1 AND IFNULL(IsAcknowledged,0)=0 ORDER BY CreatedTime, ID").
                               Select(Function(l) New PendingAckLog With {.UserID = l.UserID.GetValueOrDefault(), .GroupChatKey = l.GroupChatKey, .MessageID = l.MessageID, .TableName = t.MonthTableName}))
            Next
            Return found
        End Function
#End Region

#Region "Sync positions"
        ''' <summary>
        ''' Number of message IDs each sync request carries.
        ''' </summary>
        Private Const SyncIDCount As Integer = 10

        ' The newest stored messages outside chat rooms (offline files still to fetch left out), newest first: where the history sync resumes.
        Public Function GetLastMessageID(offlineFileIDs() As String) As RequestLogDetails()
            ' A Nothing list skips nothing.
            Dim skip As New HashSet(Of String)(If(offlineFileIDs, New String() {}))
            Dim found As New List(Of RequestLogDetails)
            For Each t As String In MonthTables()
                ' The LIMIT asks for as many extra rows as there are IDs to skip, so up to ten
                ' remain in each table after skipping: 3 skipped IDs give LIMIT 13.
                For Each l As UserLog In ReadLogs(Of UserLog)(t, "IFNULL(IsChatRoom,0)=0 AND IFNULL(MessageID,'')<>'' ORDER BY CreatedTime DESC, ID DESC LIMIT " & (SyncIDCount + skip.Count))
                    ' An ID seen in a newer table is not added again.
                    If skip.Contains(l.MessageID) OrElse found.Any(Function(f) f.MessageID = l.MessageID) Then Continue For
                    found.Add(New RequestLogDetails With {.MessageID = l.MessageID, .CreatedDate = FromDbDate(l.CreatedTime)})
                    ' Returns as soon as ten are found, so older tables are not read.
                    If found.Count = SyncIDCount Then Return found.ToArray()
                Next
            Next
            Return found.ToArray()
        End Function

        ' Rows of the two newest month tables that have an ID, newest first.
        Private Function NewestLogs(where As String, ParamArray args() As Object) As List(Of UserLog)
            Dim logs As New List(Of UserLog)
            For Each t As TableLog In GetLastTwoMonthTables()
                ' Tables come newest first and rows newest first within each, so the combined list
                ' starts with the newest row.
                logs.AddRange(ReadLogs(Of UserLog)(t.MonthTableName, where & " AND IFNULL(MessageID,'')<>'' ORDER BY CreatedTime DESC, ID DESC", args))
            Next
            Return logs
        End Function

        Private Shared Function IDs(logs As IEnumerable(Of UserLog)) As String()
            ' Repeated IDs, such as a message stored in both tables, appear once.
            Return logs.Select(Function(l) l.MessageID).Distinct().ToArray()
        End Function

        ' One-to-one messages of the type (S sent, R received) still unread, newest first: the server tells which were read since.
        Public Function GetLastReadMessageID(type As String) As String()
            ' type is bound as @p0.
            Return IDs(NewestLogs("Type=@p0 AND IsUnread=1 AND " & OneToOne, type))
        End Function

        ' Sent one-to-one messages still waiting for an acknowledgement, newest first; userID becomes the receiver of the newest.
        Public Function GetAcknowledgementLastReadMessageID(ByRef userID As Long) As String()
            Dim logs As List(Of UserLog) = NewestLogs("Type='S' AND IsAcknowledgement=1 AND IFNULL(IsAcknowledged,0)=0 AND " & OneToOne)
            ' With no row, userID is set to 0.
            userID = If(logs.Count = 0, 0, logs(0).UserID.GetValueOrDefault())
            Return IDs(logs)
        End Function

        ' Messages asking for acknowledgement that may get more: sent ones, and received ones this user has not acknowledged.
        Private Const AckOpen As String = "IsAcknowledgement=1 AND (Type='S' OR IFNULL(IsUnread,0)=1)"

        ' The group chats' open acknowledgement requests: the newest (with its sender) and all their IDs; Nothing when none.
        Public Function GetAcknowledgementGroupChatLastReadMessageID() As LastChatRoomLog
            ' Open requests are sent ones and received ones still unread. Room rows are excluded.
            Dim logs As List(Of UserLog) = NewestLogs("IsGroupChat=1 AND IFNULL(IsChatRoom,0)=0 AND " & AckOpen)
            If logs.Count = 0 Then Return Nothing
            ' MessageIDs joins the IDs with ",", the form UpdateGroupChatAcknowledgedUsers splits.
            ' ReadDate is the creation time of the oldest open request, the last row in the list.
            Return New LastChatRoomLog With {.GroupChatKey = logs(0).GroupChatKey, .MessageID = logs(0).MessageID, .MessageIDs = String.Join(",", IDs(logs)), .DisplayName = logs(0).FromName, .ReadDate = FromDbDate(logs.Last().CreatedTime)}
        End Function

        ' Per room with open acknowledgement requests: the newest (with its sender), all their IDs, and the oldest one's date to fetch acknowledgements from.
        Public Function GetAcknowledgementChatRoomLastMessageIDs(roomKeys() As String) As List(Of LastChatRoomLog)
            Dim found As New List(Of LastChatRoomLog)
            ' A Nothing list gives no rooms.
            For Each key As String In If(roomKeys, New String() {})
                Dim logs As List(Of UserLog) = NewestLogs("GroupChatKey=@p0 AND IsChatRoom=1 AND " & AckOpen, key)
                ' Rooms with no open request are left out of the result. Type "A" marks each
                ' entry.
                If logs.Count > 0 Then found.Add(New LastChatRoomLog With {.GroupChatKey = key, .Type = "A", .MessageID = logs(0).MessageID, .MessageIDs = String.Join(",", IDs(logs)), .DisplayName = logs(0).FromName, .ReadDate = FromDbDate(logs.Last().CreatedTime)})
            Next
            Return found
        End Function

        ' The keys a room's messages may be stored under: the key asked for and the room's first and new keys.
        Private Shared Function KeysOfRoom(key As String, chatRooms As List(Of ChatRoom)) As String()
            Dim keys As New List(Of String) From {key}
            ' Rooms whose first or new key equals the asked key add both their keys.
            For Each c As ChatRoom In If(chatRooms, New List(Of ChatRoom)).Where(Function(r) key = r.ChatRoomKey OrElse key = r.NewChatRoomKey)
                keys.AddRange({c.ChatRoomKey, c.NewChatRoomKey}.Where(Function(k) Not String.IsNullOrEmpty(k)))
            Next
            ' Asking for "k1" of a room with first key "k1" and new key "k2" gives {"k1", "k2"};
            ' asking for "k2" gives {"k2", "k1"}. Empty keys are left out.
            Return keys.Distinct().ToArray()
        End Function

        ' Per room: its newest stored messages (offline files still to fetch left out), newest first, and the newest one's date.
        Public Function GetChatRoomLastMessageIDs(roomKeys() As String, offlineFileIDs() As String, chatRooms As List(Of ChatRoom)) As List(Of LastChatRoomLog)
            Dim skip As New HashSet(Of String)(If(offlineFileIDs, New String() {}))
            Dim found As New List(Of LastChatRoomLog)
            For Each key As String In If(roomKeys, New String() {})
                Dim keys() As String = KeysOfRoom(key, chatRooms)
                Dim logs As New List(Of UserLog)
                For Each t As String In MonthTables()
                    ' The keys are the only arguments, so their placeholders start at @p0. Each
                    ' table is asked for ten rows plus the skip count, and offline files still to
                    ' fetch are removed after reading.
                    logs.AddRange(ReadLogs(Of UserLog)(t, "IsChatRoom=1 AND GroupChatKey IN (" & InList(keys, 0) & ") AND IFNULL(MessageID,'')<>'' ORDER BY CreatedTime DESC, ID DESC LIMIT " & (SyncIDCount + skip.Count), keys).Where(Function(l) Not skip.Contains(l.MessageID)))
                    ' Once ten rows are gathered, older tables are not read.
                    If logs.Count >= SyncIDCount Then Exit For
                Next
                ' Only the first ten IDs are sent. TillDate is the time of the newest row, and a
                ' room with no rows is left out.
                If logs.Count > 0 Then found.Add(New LastChatRoomLog With {.GroupChatKey = key, .MessageID = logs(0).MessageID, .MessageIDs = String.Join(",", IDs(logs.Take(SyncIDCount))), .TillDate = FromDbDate(logs(0).CreatedTime)})
            Next
            Return found
        End Function

        ' Per room with stored messages: the date of its newest one.
        Public Function GetChatRoomLastMessageDates(roomKeys() As String) As List(Of LastChatRoomLog)
            Dim found As New List(Of LastChatRoomLog)
            For Each key As String In If(roomKeys, New String() {})
                ' Searches every month table, newest first.
                Dim l As UserLog = NewestGroupLog("GroupChatKey=@p0 AND IsChatRoom=1", key)
                If l IsNot Nothing Then found.Add(New LastChatRoomLog With {.GroupChatKey = key, .MessageID = l.MessageID, .TillDate = FromDbDate(l.CreatedTime)})
            Next
            Return found
        End Function

        ' Where the activity sync resumes: the stored message with lastMessageID (Nothing when not held), or the newest message.
        Public Function GetLastActivityMessageID(Optional lastMessageID As String = "") As ActivityLog
            ' An empty lastMessageID takes the newest row with any ID. Otherwise the newest row
            ' carrying that ID is taken, and the result is Nothing when it is not stored.
            Dim l As UserLog = If(String.IsNullOrEmpty(lastMessageID), NewestGroupLog("IFNULL(MessageID,'')<>''"), NewestGroupLog("MessageID=@p0", lastMessageID))
            Return If(l Is Nothing, Nothing, New ActivityLog With {.MessageID = l.MessageID, .DisplayName = l.FromName})
        End Function
#End Region

#Region "Group chats"
        Public Function IsExitGroupChat(Optional groupChatKey As String = "") As Boolean
            ' A NULL result counts as 0. The default "" matches only a row stored under an empty
            ' key.
            Return CLng(If(_db.Scalar("SELECT COUNT(*) FROM om_groupchat_exit WHERE GroupChatKey=@p0 AND IsExit=1", groupChatKey), 0)) > 0
        End Function

        Public Sub UpdateGroupChatExit(groupChatKey As String, isExit As Boolean)
            ' Replaces any earlier state of the same key.
            _db.Execute("INSERT OR REPLACE INTO om_groupchat_exit (GroupChatKey, IsExit) VALUES (@p0, @p1)", groupChatKey, If(isExit, 1, 0))
        End Sub

        Public Sub UpdateGroupChatExit(groupChatKeys() As String, isExit As Boolean)
            _db.RunInTransaction(Sub()
                                     ' All keys are written in one transaction.
                                     For Each k As String In groupChatKeys
                                         UpdateGroupChatExit(k, isExit)
                                     Next
                                 End Sub)
        End Sub

        ' Marks every known group chat exited or not.
        Public Sub UpdateGroupChatExit(isExit As Boolean)
            ' Only rows already present change; a chat never recorded gets no row.
            _db.Execute("UPDATE om_groupchat_exit SET IsExit=@p0", If(isExit, 1, 0))
        End Sub

        Public Sub AddGroupChatUser(user As GroupChatUser)
            ' Wraps the single user in a list so both overloads share the duplicate check.
            AddGroupChatUser(New List(Of GroupChatUser) From {user})
        End Sub

        ' A display name is kept once per group chat.
        Public Sub AddGroupChatUser(users As List(Of GroupChatUser))
            _db.RunInTransaction(Sub()
                                     For Each u As GroupChatUser In users
                                         ' The existence check and the insert run in the same
                                         ' transaction, so a name repeated within one batch is
                                         ' stored once.
                                         If CLng(_db.Scalar("SELECT COUNT(*) FROM om_groupchat_user WHERE GroupChatKey=@p0 AND DisplayName=@p1", u.GroupChatKey, u.DisplayName)) = 0 Then
                                             ' A missing CreatedDate becomes now, written in
                                             ' ConvertDate form.
                                             _db.Execute("INSERT INTO om_groupchat_user (GroupChatKey, DisplayName, CreatedDate) VALUES (@p0, @p1, @p2)", u.GroupChatKey, u.DisplayName, ConvertDate(If(u.CreatedDate, Now)))
                                         End If
                                     Next
                                 End Sub)
        End Sub

        Public Function GetGroupChatUsers(groupChatKey As String) As List(Of GroupChatUser)
            ' ORDER BY ID returns users in the order they were added. Dates that fail to parse
            ' come back as Nothing.
            Return _db.Query("SELECT GroupChatKey, DisplayName, CreatedDate FROM om_groupchat_user WHERE GroupChatKey=@p0 ORDER BY ID", groupChatKey).
                Select(Function(r) New GroupChatUser With {.GroupChatKey = CStr(r("GroupChatKey")), .DisplayName = CStr(r("DisplayName")), .CreatedDate = ToDate(r("CreatedDate"))}).ToList()
        End Function

        Public Sub DeleteGroupChatUsers(fromDate As Date, toDate As Date)
            ' Both ends are inclusive. The text comparison matches time order because both the
            ' stored dates and the bounds use ConvertDate.
            _db.Execute("DELETE FROM om_groupchat_user WHERE CreatedDate>=@p0 AND CreatedDate<=@p1", ConvertDate(fromDate), ConvertDate(toDate))
        End Sub

        Public Sub DeleteGroupChatBeforeTwoMonths()
            ' Rows dated before this same time of day two months earlier are removed.
            _db.Execute("DELETE FROM om_groupchat_user WHERE CreatedDate<@p0", ConvertDate(Now.AddMonths(-2)))
        End Sub

        Private Shared Function ToDate(v As Object) As Date?
            Dim d As Date
            ' Parsing uses the invariant culture; anything unparseable, or Nothing, gives Nothing.
            If v IsNot Nothing AndAlso Date.TryParse(CStr(v), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            Return Nothing
        End Function
#End Region

#Region "Offline messages and read receipts"
        ' Messages written while the receiver (UserID) was offline, queued by the sender (FromID).
        Public Sub AddOfflineMsg(message As OfflineMessage)
            ' The whole message is kept as JSON in Data. FromID, UserID and MessageID are copied
            ' into columns only so queries can filter on them.
            _db.Execute("INSERT INTO om_offline_message (FromID, UserID, MessageID, Data) VALUES (@p0, @p1, @p2, @p3)", message.FromID, message.UserID, message.MessageID, Newtonsoft.Json.JsonConvert.SerializeObject(message))
        End Sub

        Public Function GetOfflineMsg(userID As Long) As List(Of OfflineMessage)
            ' The filter is on FromID, the sender. Messages come back in the order they were
            ' queued.
            Return _db.Query("SELECT Data FROM om_offline_message WHERE FromID=@p0 ORDER BY ID", userID).Select(Function(r) Newtonsoft.Json.JsonConvert.DeserializeObject(Of OfflineMessage)(CStr(r("Data")))).ToList()
        End Function

        ' An edit of a queued message before it was sent.
        Public Sub UpdateOfflineMessage(userID As Long, messageID As String, message As String)
            ' Matched by receiver and ID. Each match is read, changed and written back as a whole
            ' JSON object.
            For Each r In _db.Query("SELECT ID, Data FROM om_offline_message WHERE UserID=@p0 AND MessageID=@p1", userID, messageID)
                Dim m As OfflineMessage = Newtonsoft.Json.JsonConvert.DeserializeObject(Of OfflineMessage)(CStr(r("Data")))
                m.Message = message
                ' The queued copy is marked edited so it is sent as an edit.
                m.IsEdit = True
                _db.Execute("UPDATE om_offline_message SET Data=@p1 WHERE ID=@p0", r("ID"), Newtonsoft.Json.JsonConvert.SerializeObject(m))
            Next
        End Sub

        Public Sub DeleteOfflineMsg()
            ' Empties the queue for every user.
            _db.Execute("DELETE FROM om_offline_message")
        End Sub

        Public Sub AddOfflineReadMessageIds(item As OfflineReadMessageIds)
            ' Wraps the single item so both overloads share one transaction path.
            AddOfflineReadMessageIds(New List(Of OfflineReadMessageIds) From {item})
        End Sub

        ' Read receipts that could not be sent, kept to be sent at the next sign-in.
        Public Sub AddOfflineReadMessageIds(items As List(Of OfflineReadMessageIds))
            _db.RunInTransaction(Sub()
                                     For Each i As OfflineReadMessageIds In items
                                         ' Nullable values that are Nothing are stored as NULL.
                                         ' Set flags become 1 or 0 and the read date takes the
                                         ' sortable ToDbDate form.
                                         _db.Execute("INSERT INTO om_offline_read_message_ids (UserID, MessageID, MessageReadDate, TableName, GroupChatKey, Type, IsChatRoom, IsAcknowledge, IsAcknowledged) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
                                                     i.UserID, i.MessageID, If(i.MessageReadDate Is Nothing, Nothing, ToDbDate(i.MessageReadDate.Value)), i.TableName, i.GroupChatKey, i.Type,
                                                     If(i.IsChatRoom Is Nothing, Nothing, CObj(If(i.IsChatRoom.Value, 1, 0))), If(i.IsAcknowledge Is Nothing, Nothing, CObj(If(i.IsAcknowledge.Value, 1, 0))), If(i.IsAcknowledged Is Nothing, Nothing, CObj(If(i.IsAcknowledged.Value, 1, 0))))
                                     Next
                                 End Sub)
        End Sub

        Public Function GetOfflineReadMessageIds() As List(Of OfflineReadMessageIds)
            ' FromRow fills properties by column name: integer flags become Booleans and the read
            ' date is parsed back, in the order the rows were added.
            Return _db.Query("SELECT * FROM om_offline_read_message_ids ORDER BY ID").Select(Function(r) FromRow(Of OfflineReadMessageIds)(r)).ToList()
        End Function

        Public Sub DeleteOfflineReadMessageIds()
            _db.Execute("DELETE FROM om_offline_read_message_ids")
        End Sub
#End Region

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Releases the SqliteDb; the repository cannot be used afterwards.
            _db.Dispose()
        End Sub

    End Class

End Namespace
