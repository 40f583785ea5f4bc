' The program's local log database OMLog.db3: one table of messages per month ("M" + yyyyMM),
' group chat users and exits, offline messages and read receipts kept for sending later.
Imports System.Globalization
Imports OM.OMDB.DTO

Namespace Global.OM.OMDB

    Public Class OMLogRepository
        Implements IDisposable

        Private ReadOnly _db As SqliteDb

        ' The columns of a month table are the properties of UserLog.
        Private Shared ReadOnly LogProps() As Reflection.PropertyInfo = GetType(UserLog).GetProperties()
        Private Shared ReadOnly LogColumns As String = String.Join(", ", LogProps.Select(Function(p) p.Name & If(p.PropertyType Is GetType(String), " TEXT", " INTEGER")))
        Private Const OneToOne As String = "IFNULL(IsGroupChat,0)=0 AND IFNULL(IsChatRoom,0)=0"

        Private Shared ReadOnly Schema() As String = {
            "CREATE TABLE IF NOT EXISTS om_groupchat_user (ID INTEGER PRIMARY KEY AUTOINCREMENT, GroupChatKey TEXT, DisplayName TEXT, CreatedDate TEXT)",
            "CREATE TABLE IF NOT EXISTS om_groupchat_exit (GroupChatKey TEXT PRIMARY KEY, IsExit INTEGER)",
            "CREATE TABLE IF NOT EXISTS om_offline_message (ID INTEGER PRIMARY KEY AUTOINCREMENT, FromID INTEGER, UserID INTEGER, MessageID TEXT, Data TEXT)",
            "CREATE TABLE IF NOT EXISTS om_offline_read_message_ids (ID INTEGER PRIMARY KEY AUTOINCREMENT, UserID INTEGER, MessageID TEXT, MessageReadDate TEXT, TableName TEXT, GroupChatKey TEXT, Type TEXT, IsChatRoom INTEGER, IsAcknowledge INTEGER, IsAcknowledged INTEGER)"}

        ' The database file and its tables are made at the first use.
        Public Sub New(dbPath As String)
            _db = New SqliteDb(dbPath, Sub(isNew)
                                           For Each sql As String In Schema
                                               _db.Execute(sql)
                                           Next
                                           ' A new log holds nothing yet, so the server must send the history from the start.
                                           If isNew Then OMRepository.RaiseClearSyncMessageID()
                                       End Sub)
        End Sub

#Region "Tables and dates"
        ' Name of the month table that holds messages of the given date, e.g. M202612.
        Public Function CTableName(dt As Date) As String
            Return "M" & dt.ToString("yyyyMM", CultureInfo.InvariantCulture)
        End Function

        Public Function ConvertDate(dt As Date) As String
            Return dt.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        End Function

        Private Function MonthTables() As List(Of String)
            Return _db.Query("SELECT name FROM sqlite_master WHERE type='table' AND name GLOB 'M[0-9][0-9][0-9][0-9][0-9][0-9]' ORDER BY name DESC").Select(Function(r) CStr(r("name"))).ToList()
        End Function

        Private Shared Function IsMonthTable(name As String) As Boolean
            Return name IsNot Nothing AndAlso Text.RegularExpressions.Regex.IsMatch(name, "^M[0-9]{6}$")
        End Function

        Private Sub EnsureMonthTable(tableName As String)
            If Not IsMonthTable(tableName) Then Throw New ArgumentException("Not a log table: " & tableName)
            _db.Execute("CREATE TABLE IF NOT EXISTS " & tableName & " (ID INTEGER PRIMARY KEY AUTOINCREMENT, " & LogColumns & ")")
        End Sub

        Public Function GetAllMonthTablesDescendingOrder() As List(Of TableLog)
            Return MonthTables().Select(Function(n) New TableLog With {.MonthTableName = n}).ToList()
        End Function

        Public Function GetLastTwoMonthTables() As List(Of TableLog)
            Return GetAllMonthTablesDescendingOrder().Take(2).ToList()
        End Function

        Public Function GetFirstMonthTableName() As String
            Return MonthTables().LastOrDefault()
        End Function

        Public Function GetFirstMessageCreatedDate(tableName As String) As String
            If Not IsMonthTable(tableName) OrElse Not _db.TableExists(tableName) Then Return Nothing
            Return CStr(_db.Scalar("SELECT MIN(CreatedTime) FROM " & tableName))
        End Function

        ' Drops the month tables that hold no message.
        Public Sub ClearTable()
            For Each t As String In MonthTables()
                If CLng(_db.Scalar("SELECT COUNT(*) FROM " & t)) = 0 Then _db.Execute("DROP TABLE " & t)
            Next
        End Sub

        Public Sub DeleteLogTable(tableName As String)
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
            For Each t As String In MonthTables()
                _db.Execute("DROP TABLE " & t)
            Next
        End Sub

        ' Deletes the messages of the table from fromDate on.
        Public Sub DeleteLogbetweenDates(tableName As String, fromDate As Date)
            If IsMonthTable(tableName) AndAlso _db.TableExists(tableName) Then _db.Execute("DELETE FROM " & tableName & " WHERE CreatedTime>=@p0", ToDbDate(fromDate))
        End Sub
#End Region

#Region "Messages"
        Private Shared Function ToDbDate(v As Object) As String
            If v Is Nothing OrElse TypeOf v Is String AndAlso String.IsNullOrEmpty(CStr(v)) Then Return Nothing
            Return CDate(v).ToString("s", CultureInfo.InvariantCulture)
        End Function

        Private Shared Function FromRow(Of T As New)(r As Dictionary(Of String, Object)) As T
            Dim o As New T
            For Each p As Reflection.PropertyInfo In GetType(T).GetProperties()
                Dim v As Object = Nothing
                If Not p.CanWrite OrElse Not r.TryGetValue(p.Name, v) OrElse v Is Nothing Then Continue For
                Dim target As Type = If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType)
                If target Is GetType(Boolean) Then
                    v = CLng(v) <> 0
                ElseIf target Is GetType(Date) Then
                    v = Date.Parse(CStr(v), CultureInfo.InvariantCulture)
                Else
                    v = Convert.ChangeType(v, target, CultureInfo.InvariantCulture)
                End If
                p.SetValue(o, v)
            Next
            Return o
        End Function

        ' Rows of one month table; a table not made yet has none.
        Private Function ReadLogs(Of T As {UserLog, New})(tableName As String, where As String, ParamArray args() As Object) As List(Of T)
            If Not IsMonthTable(tableName) OrElse Not _db.TableExists(tableName) Then Return New List(Of T)
            Return _db.Query("SELECT * FROM " & tableName & " WHERE " & where, args).Select(Function(r) FromRow(Of T)(r)).ToList()
        End Function

        Private Function Exists(tableName As String, where As String, ParamArray args() As Object) As Boolean
            If Not IsMonthTable(tableName) OrElse Not _db.TableExists(tableName) Then Return False
            Return CLng(_db.Scalar("SELECT COUNT(*) FROM " & tableName & " WHERE " & where, args)) > 0
        End Function

        Private Sub Update(tableName As String, sql As String, ParamArray args() As Object)
            If IsMonthTable(tableName) AndAlso _db.TableExists(tableName) Then _db.Execute("UPDATE " & tableName & " SET " & sql, args)
        End Sub

        Private Shared Function InList(ids() As String, first As Integer) As String
            Return String.Join(",", Enumerable.Range(first, ids.Length).Select(Function(i) "@p" & i))
        End Function

        Public Sub InsertUserLogTable(tableName As String, log As UserLog)
            EnsureMonthTable(tableName)
            Dim values() As Object = LogProps.Select(Function(p) If(p.Name = "CreatedTime", ToDbDate(log.CreatedTime), p.GetValue(log))).ToArray()
            _db.Execute("INSERT INTO " & tableName & " (" & String.Join(", ", LogProps.Select(Function(p) p.Name)) & ") VALUES (" & String.Join(", ", Enumerable.Range(0, values.Length).Select(Function(i) "@p" & i)) & ")", values)
        End Sub

        ' Each log goes to the month table of its own time.
        Public Sub InsertUserLogTable(logs As List(Of UserLog))
            _db.RunInTransaction(Sub()
                                     For Each l As UserLog In logs
                                         InsertUserLogTable(CTableName(CDate(l.CreatedTime)), l)
                                     Next
                                 End Sub)
        End Sub

        ' With a message given, the stored text must be that message too.
        Public Function CheckLogExists(tableName As String, userID As Long, messageID As String, createdTime As Date, Optional message As String = Nothing) As Boolean
            If message Is Nothing Then Return Exists(tableName, "UserID=@p0 AND MessageID=@p1 AND " & OneToOne, userID, messageID)
            Return Exists(tableName, "UserID=@p0 AND MessageID=@p1 AND Message=@p2 AND " & OneToOne, userID, messageID, message)
        End Function

        Public Function CheckGroupChatFileLogTable(tableName As String, groupChatKey As String, messageID As String, createdTime As Date) As Boolean
            Return Exists(tableName, "GroupChatKey=@p0 AND MessageID=@p1", groupChatKey, messageID)
        End Function

        ' True when the message is stored with this very text.
        Public Function CheckChatMessageAlreadyExists(tableName As String, messageID As String, message As String) As Boolean
            Return Exists(tableName, "MessageID=@p0 AND Message=@p1", messageID, message)
        End Function

        Public Function CheckGroupchatMessageAlreadyExists(tableName As String, groupChatKey As String, messageID As String, message As String, messageDate As Date) As Boolean
            Return Exists(tableName, "GroupChatKey=@p0 AND MessageID=@p1 AND Message=@p2", groupChatKey, messageID, message)
        End Function

        Public Function GetLogMessage(tableName As String, userID As Long, messageID As String, groupChatKey As String, isDelivered As Boolean, isServerDelivered As Boolean, isFile As Boolean, currentUserID As Long) As UserLog
            Throw New NotImplementedException()
        End Function

        ' An edit: the text changes and the row is marked edited with the given states.
        Public Sub UpdateLogMessage(tableName As String, userID As Integer, messageID As String, message As String, isUnread As Boolean, isDelivered As Boolean, isServerDelivered As Boolean, messageDate As Date, isAcknowledgement As Boolean)
            Update(tableName, "Message=@p2, IsEdit=1, IsUnread=@p3, IsDelivered=@p4, IsServerDelivered=@p5, IsAcknowledgement=@p6 WHERE UserID=@p0 AND MessageID=@p1 AND " & OneToOne,
                   userID, messageID, message, If(isUnread, 1, 0), If(isDelivered, 1, 0), If(isServerDelivered, 1, 0), If(isAcknowledgement, 1, 0))
        End Sub

        ' userID is the group chat key here, as the callers pass it.
        Public Sub UpdateGroupchatMessage(tableName As String, userID As String, messageID As String, message As String, isUnread As Boolean, messageDate As Date, isAcknowledgement As Boolean)
            Update(tableName, "Message=@p2, IsEdit=1, IsUnread=@p3, IsAcknowledgement=@p4 WHERE GroupChatKey=@p0 AND MessageID=@p1", userID, messageID, message, If(isUnread, 1, 0), If(isAcknowledgement, 1, 0))
        End Sub

        Public Sub UpdateFileLogMessage(tableName As String, createdTime As Date, messageID As String, type As String, isUnread As Boolean)
            Throw New NotImplementedException()
        End Sub

        Public Sub UpdateGroupFileLogMessage(tableName As String, createdTime As Date, groupChatKey As String, messageID As String, isUnread As Boolean)
            Throw New NotImplementedException()
        End Sub

        Public Sub UpdateUnreadMessage(logID As Long, isUnread As Boolean)
            Throw New NotImplementedException()
        End Sub

        ' userID 0 matches the message in any one-to-one chat.
        Public Sub UpdateUnreadMessage(tableName As String, userID As Long, messageID As String, isUnread As Boolean)
            Update(tableName, "IsUnread=@p2 WHERE (@p0=0 OR UserID=@p0) AND MessageID=@p1", userID, messageID, If(isUnread, 1, 0))
        End Sub

        Public Sub UpdateUnreadMessages(messageIDs() As String, type As String)
            Throw New NotImplementedException()
        End Sub

        Public Sub UpdateUnreadMessages(tableName As String, userID As Long, messageIDs() As String, isUnread As Boolean, Optional isAcknowledgement As Boolean = False, Optional isAcknowledged As Boolean = False)
            Throw New NotImplementedException()
        End Sub

        Public Sub UpdateDeliveredMessage(tableName As String, userID As Long, messageID As String, isDelivered As Boolean)
            Update(tableName, "IsDelivered=@p2 WHERE UserID=@p0 AND MessageID=@p1", userID, messageID, If(isDelivered, 1, 0))
        End Sub

        Public Sub UpdateServerDeliveredMessage(tableName As String, userID As Long, messageID As String, isServerDelivered As Boolean)
            Update(tableName, "IsServerDelivered=@p2 WHERE UserID=@p0 AND MessageID=@p1", userID, messageID, If(isServerDelivered, 1, 0))
        End Sub

        Public Sub UpdateAcknowledgementMessage(tableName As String, userID As Long, messageID As String, isUnread As Boolean, isAcknowledged As Boolean)
            Throw New NotImplementedException()
        End Sub

        Public Sub UpdateGroupChatAcknowledgementMessage(tableName As String, groupChatKey As String, messageID As String, isUnread As Boolean)
            Throw New NotImplementedException()
        End Sub

        Public Sub UpdateGroupChatUnreadMessages(tableName As String, groupChatKey As String, messageIDs() As String, isUnread As Boolean)
            If messageIDs Is Nothing OrElse messageIDs.Length = 0 Then Return
            Dim args As New List(Of Object) From {groupChatKey, If(isUnread, 1, 0)}
            args.AddRange(messageIDs)
            Update(tableName, "IsUnread=@p1 WHERE GroupChatKey=@p0 AND MessageID IN (" & InList(messageIDs, 2) & ")", args.ToArray())
        End Sub

        Public Sub UpdateGroupChatAcknowledgedUsers(tableName As String, groupChatKey As String, messageID As String, displayName As String)
            Throw New NotImplementedException()
        End Sub

        Public Sub UpdateGroupChatAcknowledgedUsers(displayName As String, logs As List(Of LastChatRoomLog))
            Throw New NotImplementedException()
        End Sub

        Public Sub UpdateChatRoomAcknowledgedUsers(displayName As String, logs As List(Of LastChatRoomLog))
            Throw New NotImplementedException()
        End Sub

        Public Sub UpdateSingleChatAcknowledgedUser(tableName As String, userID As Long, messageID As String, displayName As String)
            Throw New NotImplementedException()
        End Sub

        Public Sub UpdateSingleChatAcknowledgedUsers(logs As List(Of LastSingleChatAckLog))
            Throw New NotImplementedException()
        End Sub

        Public Sub UpdateViewedAcknowledgeMessage(userID As Long, messageID As String)
            Throw New NotImplementedException()
        End Sub

        Public Sub UpdateGroupChatViewedAcknowledgeMessage(groupChatKey As String, messageID As String)
            Throw New NotImplementedException()
        End Sub

        Public Function GetFromName(messageID As String, createdTime As Date) As String
            Dim log As UserLog = ReadLogs(Of UserLog)(CTableName(createdTime), "MessageID=@p0 LIMIT 1", messageID).FirstOrDefault()
            Return If(log Is Nothing, Nothing, log.FromName)
        End Function
#End Region

#Region "Reading logs"
        Public Function GetLogofUser(tableName As String, userID As Long) As List(Of UserLog)
            Return ReadLogs(Of UserLog)(tableName, "UserID=@p0 AND " & OneToOne & " ORDER BY CreatedTime, ID", userID)
        End Function

        Public Function GetLogofUserBetweenDates(tableName As String, fromDate As Date, toDate As Date, userID As Long) As List(Of UserLog)
            Return ReadLogs(Of UserLog)(tableName, "UserID=@p0 AND " & OneToOne & " AND CreatedTime>=@p1 AND CreatedTime<@p2 ORDER BY CreatedTime, ID", userID, ToDbDate(fromDate.Date), ToDbDate(toDate.Date.AddDays(1)))
        End Function

        Public Function GetGroupChatLog(tableName As String, groupChatKey As String) As List(Of UserLog)
            Return ReadLogs(Of UserLog)(tableName, "GroupChatKey=@p0 ORDER BY CreatedTime, ID", groupChatKey)
        End Function

        Public Function GetGroupChatLogbetweenDates(tableName As String, fromDate As Date, toDate As Date, groupChatKey As String) As List(Of UserLog)
            Return ReadLogs(Of UserLog)(tableName, "GroupChatKey=@p0 AND CreatedTime>=@p1 AND CreatedTime<@p2 ORDER BY CreatedTime, ID", groupChatKey, ToDbDate(fromDate.Date), ToDbDate(toDate.Date.AddDays(1)))
        End Function

        Public Function GetGalleryLogofUserBetweenDates(tableName As String, fromDate As Date, toDate As Date, userID As Long, galleryView As Object) As List(Of UserLog)
            Throw New NotImplementedException()
        End Function

        Public Function GetGalleryGroupChatLog(tableName As String, groupChatKey As String, galleryView As Object) As List(Of UserLog)
            Throw New NotImplementedException()
        End Function

        Public Function GetGalleryGroupChatLogbetweenDates(tableName As String, fromDate As Date, toDate As Date, groupChatKey As String, galleryView As Object) As List(Of UserLog)
            Throw New NotImplementedException()
        End Function

        ' Up to count messages older than lastMessageID (at or before fromDate), walking back through the month tables; oldest first.
        Private Function EarlierLogs(where As String, key As Object, fromDate As Date, lastMessageID As String, count As Integer) As List(Of UserLog)
            Dim found As New List(Of UserLog)
            Dim until As String = ToDbDate(fromDate)
            For Each t As String In MonthTables().Where(Function(n) String.CompareOrdinal(n, CTableName(fromDate)) <= 0)
                found.AddRange(ReadLogs(Of UserLog)(t, where & " AND CreatedTime<=@p1 AND IFNULL(MessageID,'')<>@p2 ORDER BY CreatedTime DESC, ID DESC LIMIT " & (count - found.Count), key, until, If(lastMessageID, String.Empty)))
                If found.Count >= count Then Exit For
            Next
            found.Reverse()
            Return found
        End Function

        Public Function GetEarlierChatLog(groupChatKey As String, fromDate As Date, lastMessageID As String, count As Integer) As List(Of UserLog)
            Return EarlierLogs("GroupChatKey=@p0", groupChatKey, fromDate, lastMessageID, count)
        End Function

        Public Function GetEarlierChatLog(userID As Long, fromDate As Date, lastMessageID As String, count As Integer) As List(Of UserLog)
            Return EarlierLogs("UserID=@p0 AND " & OneToOne, userID, fromDate, lastMessageID, count)
        End Function

        Public Function GetLogAnnforDate(tableName As String, startDate As Date, endDate As Date, searchText As String, userID As Long, userName As String, isFileSearch As Boolean, isAnnouncementSearch As Boolean, isGroupChatSearch As Boolean, msgType As String, isStarSearch As Boolean, isLinkOnly As Boolean, isMediaOnly As Boolean, isFileOnly As Boolean, isStarOnly As Boolean, isVideoOnly As Boolean) As List(Of UserViewLog)
            Throw New NotImplementedException()
        End Function

        Public Function GetLogRoomforDate(tableName As String, startDate As Date, endDate As Date, searchText As String, chatRoomKey As String, isFileSearch As Boolean, isAnnouncementSearch As Boolean, isGroupChatSearch As Boolean, msgType As String, isStarSearch As Boolean, isStarOnly As Boolean, isVideoOnly As Boolean) As List(Of UserViewLog)
            Throw New NotImplementedException()
        End Function

        ' Empty flags become False, empty texts "", sizes 0, so the log can be shown as it is.
        Public Sub ReplaceUserLogNullValues(log As UserLog)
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
                Dim r = _db.Query("SELECT * FROM " & t & " WHERE UserID=@p0 AND " & OneToOne & " ORDER BY CreatedTime DESC, ID DESC LIMIT 1", userID).FirstOrDefault()
                If r IsNot Nothing Then Return FromRow(Of RecentLog)(r)
            Next
            Return Nothing
        End Function

        Public Function GetGroupChatLogforRecentTab(groupChatKey As String) As List(Of UserLog)
            Throw New NotImplementedException()
        End Function

        Public Sub GetGroupChatRecentLogAndSubject(groupChatKey As String, ByRef logs As List(Of UserLog), ByRef subjectLog As UserLog)
            Throw New NotImplementedException()
        End Sub

        Private Function NewestGroupLog(where As String, ParamArray args() As Object) As UserLog
            For Each t As String In MonthTables()
                Dim l As UserLog = ReadLogs(Of UserLog)(t, where & " ORDER BY CreatedTime DESC, ID DESC LIMIT 1", args).FirstOrDefault()
                If l IsNot Nothing Then Return l
            Next
            Return Nothing
        End Function

        Public Function GetGroupChatSubject(groupChatKey As String) As UserLog
            Return NewestGroupLog("GroupChatKey=@p0 AND IsGroupchatSubject=1", groupChatKey)
        End Function

        Public Function GetLastMessagIDInGroupChat(groupChatKey As String) As String
            Dim l As UserLog = NewestGroupLog("GroupChatKey=@p0 AND IFNULL(MessageID,'')<>''", groupChatKey)
            Return If(l Is Nothing, Nothing, l.MessageID)
        End Function

        Public Function GetGroupChatMessageIDs(tableName As String, groupChatKey As String, messageIDs() As String) As List(Of String)
            Throw New NotImplementedException()
        End Function

        Public Function GetGroupChatEditOrFileMessageIDs(tableName As String, groupChatKey As String, logs() As UserLog) As List(Of String)
            Throw New NotImplementedException()
        End Function

        Public Function GetStarredMessageKey(messageID As String, tableName As String) As StarredMsgUserLog
            Throw New NotImplementedException()
        End Function

        Public Sub DeleteStarredMessage(messageID As String)
            Throw New NotImplementedException()
        End Sub

        Public Function GetUnreadMailCount() As Integer
            Throw New NotImplementedException()
        End Function

        Public Function GetUsersRank() As List(Of UserRankLog)
            Throw New NotImplementedException()
        End Function
#End Region

#Region "Sync positions"
        Public Function GetLastMessageID(offlineFileIDs() As String) As RequestLogDetails()
            Throw New NotImplementedException()
        End Function

        Public Function GetLastReadMessageID(type As String) As String()
            Throw New NotImplementedException()
        End Function

        Public Function GetAcknowledgementLastReadMessageID(userID As Long) As String()
            Throw New NotImplementedException()
        End Function

        Public Function GetAcknowledgementGroupChatLastReadMessageID() As LastChatRoomLog
            Throw New NotImplementedException()
        End Function

        Public Function GetAcknowledgementChatRoomLastMessageIDs(roomKeys() As String) As List(Of LastChatRoomLog)
            Throw New NotImplementedException()
        End Function

        Public Function GetChatRoomLastMessageIDs(roomKeys() As String, offlineFileIDs() As String, chatRooms As List(Of ChatRoom)) As List(Of LastChatRoomLog)
            Throw New NotImplementedException()
        End Function

        Public Function GetChatRoomLastMessageDates(roomKeys() As String) As List(Of LastChatRoomLog)
            Throw New NotImplementedException()
        End Function

        Public Function GetLastActivityMessageID(Optional lastMessageID As String = "") As ActivityLog
            Throw New NotImplementedException()
        End Function
#End Region

#Region "Group chats"
        Public Function IsExitGroupChat(Optional groupChatKey As String = "") As Boolean
            Return CLng(If(_db.Scalar("SELECT COUNT(*) FROM om_groupchat_exit WHERE GroupChatKey=@p0 AND IsExit=1", groupChatKey), 0)) > 0
        End Function

        Public Sub UpdateGroupChatExit(groupChatKey As String, isExit As Boolean)
            _db.Execute("INSERT OR REPLACE INTO om_groupchat_exit (GroupChatKey, IsExit) VALUES (@p0, @p1)", groupChatKey, If(isExit, 1, 0))
        End Sub

        Public Sub UpdateGroupChatExit(groupChatKeys() As String, isExit As Boolean)
            _db.RunInTransaction(Sub()
                                     For Each k As String In groupChatKeys
                                         UpdateGroupChatExit(k, isExit)
                                     Next
                                 End Sub)
        End Sub

        ' Marks every known group chat exited or not.
        Public Sub UpdateGroupChatExit(isExit As Boolean)
            _db.Execute("UPDATE om_groupchat_exit SET IsExit=@p0", If(isExit, 1, 0))
        End Sub

        Public Sub AddGroupChatUser(user As GroupChatUser)
            AddGroupChatUser(New List(Of GroupChatUser) From {user})
        End Sub

        ' A display name is kept once per group chat.
        Public Sub AddGroupChatUser(users As List(Of GroupChatUser))
            _db.RunInTransaction(Sub()
                                     For Each u As GroupChatUser In users
                                         If CLng(_db.Scalar("SELECT COUNT(*) FROM om_groupchat_user WHERE GroupChatKey=@p0 AND DisplayName=@p1", u.GroupChatKey, u.DisplayName)) = 0 Then
                                             _db.Execute("INSERT INTO om_groupchat_user (GroupChatKey, DisplayName, CreatedDate) VALUES (@p0, @p1, @p2)", u.GroupChatKey, u.DisplayName, ConvertDate(If(u.CreatedDate, Now)))
                                         End If
                                     Next
                                 End Sub)
        End Sub

        Public Function GetGroupChatUsers(groupChatKey As String) As List(Of GroupChatUser)
            Return _db.Query("SELECT GroupChatKey, DisplayName, CreatedDate FROM om_groupchat_user WHERE GroupChatKey=@p0 ORDER BY ID", groupChatKey).
                Select(Function(r) New GroupChatUser With {.GroupChatKey = CStr(r("GroupChatKey")), .DisplayName = CStr(r("DisplayName")), .CreatedDate = ToDate(r("CreatedDate"))}).ToList()
        End Function

        Public Sub DeleteGroupChatUsers(fromDate As Date, toDate As Date)
            _db.Execute("DELETE FROM om_groupchat_user WHERE CreatedDate>=@p0 AND CreatedDate<=@p1", ConvertDate(fromDate), ConvertDate(toDate))
        End Sub

        Public Sub DeleteGroupChatBeforeTwoMonths()
            _db.Execute("DELETE FROM om_groupchat_user WHERE CreatedDate<@p0", ConvertDate(Now.AddMonths(-2)))
        End Sub

        Private Shared Function ToDate(v As Object) As Date?
            Dim d As Date
            If v IsNot Nothing AndAlso Date.TryParse(CStr(v), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            Return Nothing
        End Function
#End Region

#Region "Offline messages and read receipts"
        ' Messages written while the receiver (UserID) was offline, queued by the sender (FromID).
        Public Sub AddOfflineMsg(message As OfflineMessage)
            _db.Execute("INSERT INTO om_offline_message (FromID, UserID, MessageID, Data) VALUES (@p0, @p1, @p2, @p3)", message.FromID, message.UserID, message.MessageID, Newtonsoft.Json.JsonConvert.SerializeObject(message))
        End Sub

        Public Function GetOfflineMsg(userID As Long) As List(Of OfflineMessage)
            Return _db.Query("SELECT Data FROM om_offline_message WHERE FromID=@p0 ORDER BY ID", userID).Select(Function(r) Newtonsoft.Json.JsonConvert.DeserializeObject(Of OfflineMessage)(CStr(r("Data")))).ToList()
        End Function

        ' An edit of a queued message before it was sent.
        Public Sub UpdateOfflineMessage(userID As Long, messageID As String, message As String)
            For Each r In _db.Query("SELECT ID, Data FROM om_offline_message WHERE UserID=@p0 AND MessageID=@p1", userID, messageID)
                Dim m As OfflineMessage = Newtonsoft.Json.JsonConvert.DeserializeObject(Of OfflineMessage)(CStr(r("Data")))
                m.Message = message
                m.IsEdit = True
                _db.Execute("UPDATE om_offline_message SET Data=@p1 WHERE ID=@p0", r("ID"), Newtonsoft.Json.JsonConvert.SerializeObject(m))
            Next
        End Sub

        Public Sub DeleteOfflineMsg()
            _db.Execute("DELETE FROM om_offline_message")
        End Sub

        Public Sub AddOfflineReadMessageIds(item As OfflineReadMessageIds)
            AddOfflineReadMessageIds(New List(Of OfflineReadMessageIds) From {item})
        End Sub

        ' Read receipts that could not be sent, kept to be sent at the next sign-in.
        Public Sub AddOfflineReadMessageIds(items As List(Of OfflineReadMessageIds))
            _db.RunInTransaction(Sub()
                                     For Each i As OfflineReadMessageIds In items
                                         _db.Execute("INSERT INTO om_offline_read_message_ids (UserID, MessageID, MessageReadDate, TableName, GroupChatKey, Type, IsChatRoom, IsAcknowledge, IsAcknowledged) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
                                                     i.UserID, i.MessageID, If(i.MessageReadDate Is Nothing, Nothing, ToDbDate(i.MessageReadDate.Value)), i.TableName, i.GroupChatKey, i.Type,
                                                     If(i.IsChatRoom Is Nothing, Nothing, CObj(If(i.IsChatRoom.Value, 1, 0))), If(i.IsAcknowledge Is Nothing, Nothing, CObj(If(i.IsAcknowledge.Value, 1, 0))), If(i.IsAcknowledged Is Nothing, Nothing, CObj(If(i.IsAcknowledged.Value, 1, 0))))
                                     Next
                                 End Sub)
        End Sub

        Public Function GetOfflineReadMessageIds() As List(Of OfflineReadMessageIds)
            Return _db.Query("SELECT * FROM om_offline_read_message_ids ORDER BY ID").Select(Function(r) FromRow(Of OfflineReadMessageIds)(r)).ToList()
        End Function

        Public Sub DeleteOfflineReadMessageIds()
            _db.Execute("DELETE FROM om_offline_read_message_ids")
        End Sub
#End Region

        Public Sub Dispose() Implements IDisposable.Dispose
            _db.Dispose()
        End Sub

    End Class

End Namespace
